// Stand-in for the e-shop's SOAP client types (outside the tree): the request/response members the 036 adapter reads.
namespace SummerCart.SynchronizationService.SummerCartService
{
    public enum scSoapApiOperationType { Add, Update, Delete }
    public class scSoapApiImage { public string ImageUri { get; set; } public string ImageEncoded { get; set; } }
    public class scSoapApiManufacturer { public scSoapApiImage ManufacturerImage { get; set; } }
    public class scSoapApiCategory { public scSoapApiImage CategoryImage { get; set; } }
    public class scSoapApiProductImageSyncInfo { public string ProductImageSyncId { get; set; } }
    public class scSoapApiProductImage { public scSoapApiProductImageSyncInfo ProductImageSyncInfo { get; set; } public scSoapApiImage ProductImageOriginal { get; set; } }
    public class scSoapApiProductVariantSyncInfo { public string ProductVariantSyncId { get; set; } }
    public class scSoapApiProductVariant { public scSoapApiProductVariantSyncInfo ProductVariantSyncInfo { get; set; } public scSoapApiImage ProductVariantImageOriginal { get; set; } }
    public class scSoapApiManufacturerOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiManufacturer Manufacturer { get; set; } }
    public class scSoapApiCategoryOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiCategory Category { get; set; } }
    public class scSoapApiProductImageOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiProductImage ProductImage { get; set; } }
    public class scSoapApiProductVariantOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiProductVariant ProductVariant { get; set; } }
    public class scSoapApiModifyRequest
    {
        public scSoapApiManufacturerOperation[] ManufacturerOperation { get; set; } public scSoapApiCategoryOperation[] CategoryOperation { get; set; }
        public scSoapApiProductImageOperation[] ProductImageOperation { get; set; } public scSoapApiProductVariantOperation[] ProductVariantOperation { get; set; }
    }
    public class scSoapApiModifyResponse
    {
        public object[] ManufacturerOperationResult { get; set; } public object[] CategoryOperationResult { get; set; }
        public object[] ProductImageOperationResult { get; set; } public object[] ProductVariantOperationResult { get; set; }
    }
}

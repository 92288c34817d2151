// Stand-in for the e-shop's SOAP client (outside the tree): the request/response types the 036 adapter reads, with the
// data fields the synchronisation sends (names and texts as plain strings in the synchronisation language), and a small
// client posting them as XML (XmlSerializer) over HTTP to the e-shop service, user and password as HTTP basic
// authentication. The stand-in e-shop is stubs/SummerCartShop/summercart_shop.py.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using SummerCart.SynchronizationService.Entities;

namespace SummerCart.SynchronizationService.SummerCartService
{
    public enum scSoapApiOperationType { Add, Update, Delete }
    public class scSoapApiImage { public string ImageUri { get; set; } public string ImageEncoded { get; set; } }
    public class scSoapApiManufacturer { public string SyncId { get; set; } public string Name { get; set; } public int? SortIndex { get; set; } public scSoapApiImage ManufacturerImage { get; set; } }
    public class scSoapApiCategory { public string SyncId { get; set; } public string ParentSyncId { get; set; } public string Name { get; set; } public int? SortIndex { get; set; } public scSoapApiImage CategoryImage { get; set; } }
    public class scSoapApiProductClass { public string SyncId { get; set; } public string Name { get; set; } }
    public class scSoapApiAttribute { public string SyncId { get; set; } public string Code { get; set; } public string Name { get; set; } }
    public class scSoapApiProduct
    {
        public string SyncId { get; set; } public string Code { get; set; } public string Name { get; set; } public string ProductClassSyncId { get; set; }
        public string CategorySyncId { get; set; } public string ManufacturerSyncId { get; set; } public bool IsActive { get; set; } public decimal Price { get; set; }
        public decimal Weight { get; set; } public int Quantity { get; set; } public string Description { get; set; } public string DetailedDescription { get; set; }
    }
    public class scSoapApiProductAttributeValue { public string SyncId { get; set; } public string ProductSyncId { get; set; } public string AttributeSyncId { get; set; } public string Value { get; set; } }
    public class scSoapApiProductImageSyncInfo { public string ProductImageSyncId { get; set; } }
    public class scSoapApiProductImage { public scSoapApiProductImageSyncInfo ProductImageSyncInfo { get; set; } public string ProductSyncId { get; set; } public bool IsDefaultImage { get; set; } public scSoapApiImage ProductImageOriginal { get; set; } }
    public class scSoapApiProductVariantSyncInfo { public string ProductVariantSyncId { get; set; } }
    public class scSoapApiProductVariant
    {
        public scSoapApiProductVariantSyncInfo ProductVariantSyncInfo { get; set; } public string ProductSyncId { get; set; } public string Code { get; set; }
        public decimal Price { get; set; } public int Quantity { get; set; } public scSoapApiImage ProductVariantImageOriginal { get; set; }
    }
    public class scSoapApiManufacturerOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiManufacturer Manufacturer { get; set; } }
    public class scSoapApiCategoryOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiCategory Category { get; set; } }
    public class scSoapApiProductClassOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiProductClass ProductClass { get; set; } }
    public class scSoapApiAttributeOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiAttribute Attribute { get; set; } }
    public class scSoapApiProductOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiProduct Product { get; set; } }
    public class scSoapApiProductAttributeValueOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiProductAttributeValue ProductAttributeValue { get; set; } }
    public class scSoapApiProductImageOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiProductImage ProductImage { get; set; } }
    public class scSoapApiProductVariantOperation { public scSoapApiOperationType Operation { get; set; } public scSoapApiProductVariant ProductVariant { get; set; } }
    public class scSoapApiModifyRequest
    {
        public scSoapApiManufacturerOperation[] ManufacturerOperation { get; set; } public scSoapApiCategoryOperation[] CategoryOperation { get; set; }
        public scSoapApiProductClassOperation[] ProductClassOperation { get; set; } public scSoapApiAttributeOperation[] AttributeOperation { get; set; }
        public scSoapApiProductOperation[] ProductOperation { get; set; } public scSoapApiProductAttributeValueOperation[] ProductAttributeValueOperation { get; set; }
        public scSoapApiProductImageOperation[] ProductImageOperation { get; set; } public scSoapApiProductVariantOperation[] ProductVariantOperation { get; set; }
    }
    // The shop's answer per operation ("Added"/"Updated"), under <KindOperationResult> for the kind the request carried.
    public class scSoapApiModifyResponse
    {
        public string[] ManufacturerOperationResult { get; set; } public string[] CategoryOperationResult { get; set; }
        public string[] ProductClassOperationResult { get; set; } public string[] AttributeOperationResult { get; set; }
        public string[] ProductOperationResult { get; set; } public string[] ProductAttributeValueOperationResult { get; set; }
        public string[] ProductImageOperationResult { get; set; } public string[] ProductVariantOperationResult { get; set; }
    }
    [XmlRoot("Customers")] public class scSoapApiCustomers { [XmlElement("Customer")] public List<Customer> Customers = new List<Customer>(); [XmlElement("CustomerAddress")] public List<CustomerAddress> CustomerAddresses = new List<CustomerAddress>(); }
    [XmlRoot("Orders")] public class scSoapApiOrders { [XmlElement("Order")] public List<Order> Orders = new List<Order>(); }

    /// <summary>The e-shop service at url: POST url/&lt;call&gt; with the request as XML; a refused user/password (401) throws.</summary>
    public class SummerCartServiceClient
    {
        private readonly string url;
        private readonly string authorization;

        public SummerCartServiceClient(string url, string user, string password)
        {
            this.url = url.TrimEnd('/');
            authorization = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
        }

        public scSoapApiModifyResponse Modify(scSoapApiModifyRequest request) { return Call<scSoapApiModifyResponse>("Modify", request); }
        public scSoapApiCustomers GetCustomers() { return Call<scSoapApiCustomers>("GetCustomers", null); }
        public scSoapApiOrders GetOrders() { return Call<scSoapApiOrders>("GetOrders", null); }
        public scSoapApiOrders ConfirmOrders(scSoapApiOrders orders) { return Call<scSoapApiOrders>("ConfirmOrders", orders); }

        private T Call<T>(string call, object request)
        {
            var body = new MemoryStream();
            if (request != null)
                using (XmlWriter writer = XmlWriter.Create(body, new XmlWriterSettings { Encoding = new UTF8Encoding(false) }))
                    new XmlSerializer(request.GetType()).Serialize(writer, request);
            using (var web = new WebClient())
            {
                web.Headers[HttpRequestHeader.Authorization] = authorization;
                web.Headers[HttpRequestHeader.ContentType] = "text/xml; charset=utf-8";
                byte[] answer = web.UploadData(url + "/" + call, "POST", body.ToArray());
                return (T)new XmlSerializer(typeof(T)).Deserialize(new MemoryStream(answer));
            }
        }
    }
}

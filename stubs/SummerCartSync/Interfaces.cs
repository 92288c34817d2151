// Stand-in for the e-shop synchronisation framework (outside the tree): the adapter interfaces 036 implements.
using System.Data.Common;
using SummerCart.SynchronizationService.Entities;

namespace SummerCart.SynchronizationService
{
    public interface IDataAdapter
    {
        Catalog LoadCatalog();
        void SaveCatalog(Catalog catalog);
        void UpdateProductImageData(ProductImage productImage);
        void UpdateProductVariantImageData(ProductVariant productVariant);
        void UpdateManufacturerImageData(Manufacturer manufacturer);
        void UpdateCategoryImageData(Category category);
        IEntityFactory EntityFactory { get; set; }
        IDataProvider DataProvider { get; set; }
    }

    public interface IDataProvider
    {
        DbDataReader GetCategories(); DbDataReader GetManufacturers(); DbDataReader GetCustomerGroups(); DbDataReader GetCustomers(); DbDataReader GetCustomerAddresses();
        DbDataReader GetOptionGroups(); DbDataReader GetOptions(); DbDataReader GetProductClasses(); DbDataReader GetAttributes(); DbDataReader GetAttributeOptions();
        DbDataReader GetAttributeIntervals(); DbDataReader GetProductClassXAttributes(); DbDataReader GetProducts(); DbDataReader GetProductWholesalePrices();
        DbDataReader GetProductAttributeValues(); DbDataReader GetProductImages(); DbDataReader GetProductImageData(ProductImage productImage); DbDataReader GetProductFiles();
        DbDataReader GetProductVariants(); DbDataReader GetProductVariantLocalOptions(); DbDataReader GetProductVariantWholesalePrices();
        DbDataReader GetProductVariantImageData(ProductVariant productVariant); DbDataReader GetRelatedProducts(); DbDataReader GetBundleProducts();
        DbDataReader GetLocalOptionGroups(); DbDataReader GetLocalOptions(); DbDataReader GetNotSynchronizedOrders();
        void SaveCustomer(Customer customer); void SaveCustomerAddress(CustomerAddress customerAddress); void SaveOrder(Order order);
        void UpdateOrderStatus(Order order); void SetOrderSynchronized(Order order);
    }

    public interface IEntityFactory
    {
        Category CreateCategory(DbDataReader reader); Manufacturer CreateManufacturer(DbDataReader reader); CustomerGroup CreateCustomerGroup(DbDataReader reader);
        Customer CreateCustomer(DbDataReader reader); CustomerAddress CreateCustomerAddress(DbDataReader reader); OptionGroup CreateOptionGroup(DbDataReader reader);
        Option CreateOption(DbDataReader reader); ProductClass CreateProductClass(DbDataReader reader); Attribute CreateAttribute(DbDataReader reader);
        AttributeOption CreateAttributeOption(DbDataReader reader); AttributeInterval CreateAttributeInterval(DbDataReader reader);
        ProductClassXAttribute CreateProductClassXAttribute(DbDataReader reader); Product CreateProduct(DbDataReader reader);
        void UpdateProductWholesalePrices(DbDataReader reader, Catalog catalog); ProductAttributeValue CreateProductAttributeValue(DbDataReader reader);
        ProductFile CreateProductFile(DbDataReader reader); ProductVariant CreateProductVariant(DbDataReader reader);
        void UpdateProductVariantLocalOptions(DbDataReader reader, Catalog catalog); void UpdateProductVariantWholesalePrices(DbDataReader reader, Catalog catalog);
        RelatedProduct CreateRelatedProduct(DbDataReader reader); BundleProduct CreateBundleProduct(DbDataReader reader);
        LocalOptionGroup CreateLocalOptionGroup(DbDataReader reader); LocalOption CreateLocalOption(DbDataReader reader); Order CreateOrder(DbDataReader reader);
        void UpdateProductImageData(ProductImage productImage, DbDataReader reader); void UpdateProductVariantImageData(ProductVariant productVariant, DbDataReader reader);
        void UpdateManufacturerImageData(Manufacturer manufacturer, DbDataReader reader); void UpdateCategoryImageData(Category category, DbDataReader reader);
    }
}

namespace SummerCart.SynchronizationService.Adapters
{
    using SummerCart.SynchronizationService.SummerCartService;

    public class SummerCartAdapterBase
    {
        public IDataAdapter DataAdapter { get; set; }
        protected virtual void OnBeforeModify(Catalog catalog, scSoapApiModifyRequest request) { }
        protected virtual void OnAfterModify(Catalog catalog, scSoapApiModifyRequest request, scSoapApiModifyResponse response) { }
    }
}

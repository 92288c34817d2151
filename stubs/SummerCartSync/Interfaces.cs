// Stand-in for the e-shop synchronisation framework (outside the tree): the adapter interfaces 036 implements and the
// adapter base class whose Synchronize drives one synchronisation with the e-shop service (SummerCartService.cs).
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
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using SummerCart.SynchronizationService.SummerCartService;

    public class SummerCartAdapterBase
    {
        public IDataAdapter DataAdapter { get; set; }
        protected virtual void OnBeforeModify(Catalog catalog, scSoapApiModifyRequest request) { }
        protected virtual void OnAfterModify(Catalog catalog, scSoapApiModifyRequest request, scSoapApiModifyResponse response) { }

        /// <summary>
        /// One synchronisation with the e-shop at url: sends the catalogue DataAdapter loads, one modify request per kind of
        /// entity (names and texts in language); takes the shop's customers (known e-mail: CHANGED, else INSERTED) and orders
        /// (INSERTED, or CHANGED where the shop says so) into the catalogue, saves it through DataAdapter and confirms the saved
        /// orders to the shop, which then no longer serves them.
        /// </summary>
        public void Synchronize(string url, string user, string password, string language)
        {
            var shop = new SummerCartServiceClient(url, user, password);
            Catalog catalog = DataAdapter.LoadCatalog();
            Func<LocalizableString, string> text = s => s == null ? null : s[language];
            const scSoapApiOperationType add = scSoapApiOperationType.Add;
            var request = new scSoapApiModifyRequest { ManufacturerOperation = catalog.Manufacturers.Select(e => new scSoapApiManufacturerOperation { Operation = add,
                Manufacturer = new scSoapApiManufacturer { SyncId = e.Id, Name = text(e.Name), SortIndex = e.SortIndex, ManufacturerImage = Image(e.Image) } }).ToArray() };
            Modify(shop, catalog, request, request.ManufacturerOperation);
            request = new scSoapApiModifyRequest { CategoryOperation = catalog.Categories.Select(e => new scSoapApiCategoryOperation { Operation = add,
                Category = new scSoapApiCategory { SyncId = e.Id, ParentSyncId = e.ParentCategoryId, Name = text(e.Name), SortIndex = e.SortIndex, CategoryImage = Image(e.Image) } }).ToArray() };
            Modify(shop, catalog, request, request.CategoryOperation);
            request = new scSoapApiModifyRequest { ProductClassOperation = catalog.ProductClasses.Select(e => new scSoapApiProductClassOperation { Operation = add,
                ProductClass = new scSoapApiProductClass { SyncId = e.Id, Name = text(e.Name) } }).ToArray() };
            Modify(shop, catalog, request, request.ProductClassOperation);
            request = new scSoapApiModifyRequest { AttributeOperation = catalog.Attributes.Select(e => new scSoapApiAttributeOperation { Operation = add,
                Attribute = new scSoapApiAttribute { SyncId = e.Id, Code = e.Code, Name = text(e.Name) } }).ToArray() };
            Modify(shop, catalog, request, request.AttributeOperation);
            request = new scSoapApiModifyRequest { ProductOperation = catalog.Products.Select(e => new scSoapApiProductOperation { Operation = add,
                Product = new scSoapApiProduct { SyncId = e.Id, Code = e.Code, Name = text(e.Name), ProductClassSyncId = e.ProductClassId, CategorySyncId = e.CategoryId,
                    ManufacturerSyncId = e.ManufacturerId, IsActive = e.IsActive ?? true, Price = e.Price ?? 0, Weight = e.Weight ?? 0, Quantity = e.Quantity ?? 0,
                    Description = text(e.Description), DetailedDescription = text(e.DetailedDescription) } }).ToArray() };
            Modify(shop, catalog, request, request.ProductOperation);
            request = new scSoapApiModifyRequest { ProductAttributeValueOperation = catalog.ProductAttributeValues.Select(e => new scSoapApiProductAttributeValueOperation { Operation = add,
                ProductAttributeValue = new scSoapApiProductAttributeValue { SyncId = e.Id, ProductSyncId = e.ProductId, AttributeSyncId = e.AttributeId, Value = e.Value } }).ToArray() };
            Modify(shop, catalog, request, request.ProductAttributeValueOperation);
            request = new scSoapApiModifyRequest { ProductImageOperation = catalog.ProductImages.Select(e => new scSoapApiProductImageOperation { Operation = add,
                ProductImage = new scSoapApiProductImage { ProductImageSyncInfo = new scSoapApiProductImageSyncInfo { ProductImageSyncId = e.Id }, ProductSyncId = e.ProductId,
                    IsDefaultImage = e.IsDefaultImage, ProductImageOriginal = Image(e.OriginalImage) ?? new scSoapApiImage() } }).ToArray() };
            Modify(shop, catalog, request, request.ProductImageOperation);
            request = new scSoapApiModifyRequest { ProductVariantOperation = catalog.ProductVariants.Select(e => new scSoapApiProductVariantOperation { Operation = add,
                ProductVariant = new scSoapApiProductVariant { ProductVariantSyncInfo = new scSoapApiProductVariantSyncInfo { ProductVariantSyncId = e.Id }, ProductSyncId = e.ProductId,
                    Code = e.Code, Price = e.Price ?? 0, Quantity = e.Quantity ?? 0, ProductVariantImageOriginal = Image(e.OriginalImage) ?? new scSoapApiImage() } }).ToArray() };
            Modify(shop, catalog, request, request.ProductVariantOperation);

            scSoapApiCustomers customers = shop.GetCustomers();
            var knownIds = new Dictionary<string, string>();
            foreach (Customer customer in customers.Customers)
            {
                Customer known = catalog.Customers.FirstOrDefault(e => string.Equals(e.Email, customer.Email, StringComparison.OrdinalIgnoreCase));
                if (known == null) { customer.State = EntityState.INSERTED; catalog.Customers.Add(customer); continue; }
                knownIds[customer.Id] = known.Id;
                known.Password = customer.Password;
                known.CustomData = customer.CustomData;
                known.State = EntityState.CHANGED;
            }
            foreach (CustomerAddress address in customers.CustomerAddresses)
            {
                string id;
                if (address.CustomerId != null && knownIds.TryGetValue(address.CustomerId, out id)) address.CustomerId = id;
                address.State = EntityState.INSERTED;
                catalog.CustomerAddresses.Add(address);
            }
            foreach (Order order in shop.GetOrders().Orders)
            {
                if (order.State != EntityState.CHANGED) order.State = EntityState.INSERTED;
                catalog.Orders.Add(order);
            }

            DataAdapter.SaveCatalog(catalog);
            var saved = new scSoapApiOrders { Orders = catalog.Orders.Where(e => (e.State & EntityState.SAVED) != 0).ToList() };
            if (saved.Orders.Count > 0) shop.ConfirmOrders(saved);
        }

        private void Modify(SummerCartServiceClient shop, Catalog catalog, scSoapApiModifyRequest request, Array operations)
        {
            if (operations.Length == 0) return;
            OnBeforeModify(catalog, request);
            scSoapApiModifyResponse response = shop.Modify(request);
            OnAfterModify(catalog, request, response);
        }

        private static scSoapApiImage Image(ImageInfo image)
        {
            if (image == null) return null;
            return new scSoapApiImage { ImageUri = image.ImageUri, ImageEncoded = image.ImageData == null ? null : Convert.ToBase64String(image.ImageData) };
        }
    }
}

/*
 * Connects the warehouse data source to the SummerCart synchronization service. It reads rows from
 * an IDataProvider, turns each row into catalog entities through an IEntityFactory, and writes
 * customer, address and order changes back. LoadCatalog builds one Catalog per adapter instance
 * and caches it in a field. It fills only the section chosen by Program.CatalogContents, or every
 * section in a fixed order for ALL. SaveCatalog goes through the customers, customer addresses and
 * orders of a given catalog and saves those whose state calls for it, ORing the SAVED flag into
 * each so that a repeated save skips it. The image update methods fill in image data for a single
 * entity on demand.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;

using NLog;
using SCI = SummerCart.SynchronizationService;

namespace Warehouse.SummerCartSynchronization.Data.Adapters
{
    /// <summary>
    /// Implements the SynchronizationService data adapter contract: database reads and writes go
    /// through DataProvider, and almost all row-to-entity mapping goes through EntityFactory.
    /// </summary>
    public class WarehouseDataAdapter
        : SCI.IDataAdapter
    {
        /// <summary>
        /// Shared by every instance; it records unresolved attribute references, duplicate values
        /// for single-value attributes, and per-entity save failures.
        /// </summary>
        private static Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Cache for LoadCatalog: null until the first call, then the same object is returned by
        /// every later call on this instance.
        /// </summary>
        private SCI.Catalog catalog;

        /// <summary>
        /// Wires the warehouse-specific factory and provider; the casts only select the
        /// interface-typed constructor overload.
        /// </summary>
        public WarehouseDataAdapter()
            : this(new WarehouseEntityFactory() as SCI.IEntityFactory, new WarehouseDataProvider() as SCI.IDataProvider)
        {
        }

        /// <summary>
        /// Lets callers supply another factory or provider; neither argument is checked here, so a
        /// null only shows up when a method first uses it.
        /// </summary>
        public WarehouseDataAdapter(SCI.IEntityFactory dataFactory, SCI.IDataProvider dataProvider)
        {
            this.EntityFactory = dataFactory;
            this.DataProvider = dataProvider;
        }

        /// <summary>
        /// Program.CatalogContents is read only on the first call; later calls return the cached
        /// catalog even if that setting has changed since. The field is assigned before any
        /// filling, so an exception thrown by a Fill method leaves a partly filled catalog cached,
        /// and a later call returns it without filling again.
        /// </summary>
        public SCI.Catalog LoadCatalog()
        {
            if (catalog == null)
            {
                catalog = new SCI.Catalog();
            }
            else
            {
                return catalog;
            }

            // Each single-section case fills just that section into an otherwise empty catalog.
            // NONE and any unlisted value leave the catalog empty, and that empty catalog is what
            // stays cached.
            switch (Program.CatalogContents)
            {
                case SCI.CatalogContents.NONE:
                    break;
                case SCI.CatalogContents.MANUFACTURERS:
                    this.FillManufacturers(catalog);
                    break;
                case SCI.CatalogContents.CATEGORIES:
                    this.FillCategories(catalog);
                    break;
                case SCI.CatalogContents.CUSTOMER_GROUPS:
                    this.FillCustomerGroups(catalog);
                    break;
                case SCI.CatalogContents.CUSTOMERS:
                    this.FillCustomers(catalog);
                    break;
                case SCI.CatalogContents.CUSTOMER_ADDRESSES:
                    this.FillCustomerAddresses(catalog);
                    break;
                case SCI.CatalogContents.OPTION_GROUPS:
                    this.FillOptionGroups(catalog);
                    break;
                case SCI.CatalogContents.OPTIONS:
                    this.FillOptions(catalog);
                    break;
                case SCI.CatalogContents.PRODUCT_CLASSES:
                    this.FillProductClasses(catalog);
                    break;
                case SCI.CatalogContents.ATTRIBUTES:
                    this.FillAttributes(catalog);
                    break;
                case SCI.CatalogContents.ATTRIBUTE_OPTIONS:
                    this.FillAttributeOptions(catalog);
                    break;
                case SCI.CatalogContents.ATTRIBUTE_INTERVALS:
                    this.FillAttributeIntervals(catalog);
                    break;
                case SCI.CatalogContents.PRODUCTS:
                    this.FillProducts(catalog);
                    break;
                case SCI.CatalogContents.PRODUCT_ATTRIBUTE_VALUES:
                    this.FillProductAttributeValues(catalog);
                    break;
                case SCI.CatalogContents.PRODUCT_IMAGES:
                    this.FillProductImages(catalog);
                    break;
                case SCI.CatalogContents.PRODUCT_FILES:
                    this.FillProductFiles(catalog);
                    break;
                case SCI.CatalogContents.PRODUCT_VARIANTS:
                    this.FillProductVariants(catalog);
                    break;
                case SCI.CatalogContents.RELATED_PRODUCTS:
                    this.FillRelatedProducts(catalog);
                    break;
                case SCI.CatalogContents.BUNDLE_PRODUCTS:
                    this.FillBundleProducts(catalog);
                    break;
                case SCI.CatalogContents.LOCAL_OPTION_GROUPS:
                    this.FillLocalOptionGroups(catalog);
                    break;
                case SCI.CatalogContents.LOCAL_OPTIONS:
                    this.FillLocalOptions(catalog);
                    break;
                case SCI.CatalogContents.ORDERS:
                    this.FillOrders(catalog);
                    break;
                case SCI.CatalogContents.PRODUCT_CLASSES_ATTRIBUTES:
                    this.FillProductClassXAttributes(catalog);
                    break;
                // Order matters here: FillProductAttributeValues resolves each row against
                // catalog.Attributes, so attributes are loaded before it. The variant local option
                // and wholesale price updates also run after products, local option groups and
                // local options are in the catalog.
                case SCI.CatalogContents.ALL:
                    this.FillManufacturers(catalog);
                    this.FillCategories(catalog);
                    this.FillCustomerGroups(catalog);
                    this.FillCustomers(catalog);
                    this.FillCustomerAddresses(catalog);
                    this.FillOptionGroups(catalog);
                    this.FillOptions(catalog);
                    this.FillProductClasses(catalog);
                    this.FillAttributes(catalog);
                    this.FillAttributeOptions(catalog);
                    this.FillAttributeIntervals(catalog);
                    this.FillProductClassXAttributes(catalog);
                    this.FillProducts(catalog);
                    this.FillProductAttributeValues(catalog);
                    this.FillProductImages(catalog);
                    this.FillProductFiles(catalog);
                    this.FillRelatedProducts(catalog);
                    this.FillBundleProducts(catalog);
                    this.FillLocalOptionGroups(catalog);
                    this.FillLocalOptions(catalog);
                    this.FillProductVariants(catalog);
                    this.FillOrders(catalog);
                    break;
                default:
                    break;
            }

            return catalog;
        }

        /// <summary>
        /// Uses the catalog passed in, which shadows the cached field. Customers are saved before
        /// their addresses, and both before orders; a failure on one entity is logged and does not
        /// stop the rest.
        /// </summary>
        public void SaveCatalog(SCI.Catalog catalog)
        {
            this.SaveCustomers(catalog);
            this.SaveCustomerAddresses(catalog);
            this.SaveOrders(catalog);
        }
        
        /// <summary>
        /// The reader goes to the factory without a Read call here, so advancing it is up to
        /// UpdateProductImageData; the using block disposes the reader either way.
        /// </summary>
        public void UpdateProductImageData(SCI.Entities.ProductImage productImage)
        {
            using (var reader = DataProvider.GetProductImageData(productImage))
            {
                EntityFactory.UpdateProductImageData(productImage, reader);
            }
        }

        /// <summary>
        /// Only the first row is used; when the reader has no rows the variant is left as it was.
        /// </summary>
        public void UpdateProductVariantImageData(SCI.Entities.ProductVariant productVariant)
        {
            using (var reader = DataProvider.GetProductVariantImageData(productVariant))
            {
                if (reader.Read())
                {
                    EntityFactory.UpdateProductVariantImageData(productVariant, reader);
                }
            }
        }

        /// <summary>
        /// No provider query is made for manufacturers; the factory is called with a null reader.
        /// </summary>
        public void UpdateManufacturerImageData(SCI.Entities.Manufacturer manufacturer)
        {
            EntityFactory.UpdateManufacturerImageData(manufacturer, null);
        }

        /// <summary>
        /// As with manufacturers, no query is made and the factory receives a null reader.
        /// </summary>
        public void UpdateCategoryImageData(SCI.Entities.Category category)
        {
            EntityFactory.UpdateCategoryImageData(category, null);
        }

        /// <summary>
        /// Like the other Fill methods, it streams every row of the provider's reader, maps it with
        /// the factory and appends it in reader order, with no deduplication; the reader is
        /// disposed when the loop ends or throws.
        /// </summary>
        private void FillCategories(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetCategories())
            {
                while (reader.Read())
                {
                    SCI.Entities.Category category = EntityFactory.CreateCategory(reader);

                    catalog.Categories.Add(category);
                }
            }
        }

        /// <summary>
        /// After loading, manufacturers are sorted by their name in Program.parameters.SyncLanguage
        /// and numbered from 1. For example, names C, A, B in reader order become A, B, C with
        /// SortIndex 1, 2, 3.
        /// </summary>
        private void FillManufacturers(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetManufacturers())
            {
                while (reader.Read())
                {
                    SCI.Entities.Manufacturer manufacturer = EntityFactory.CreateManufacturer(reader);

                    catalog.Manufacturers.Add(manufacturer);
                }
            }
            catalog.Manufacturers.Sort((a,b) => a.Name[Program.parameters.SyncLanguage].CompareTo(b.Name[Program.parameters.SyncLanguage]));
            // SortIndex is 1-based and overwrites any value the factory set.
            for (int i = 0; i < catalog.Manufacturers.Count; i++) catalog.Manufacturers[i].SortIndex = i + 1;
        }

        private void FillCustomerGroups(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetCustomerGroups())
            {
                while (reader.Read())
                {
                    SCI.Entities.CustomerGroup customerGroup = EntityFactory.CreateCustomerGroup(reader);

                    catalog.CustomerGroups.Add(customerGroup);
                }
            }
        }

        private void FillCustomers(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetCustomers())
            {
                while (reader.Read())
                {
                    SCI.Entities.Customer customer = EntityFactory.CreateCustomer(reader);

                    catalog.Customers.Add(customer);
                }
            }
        }

        private void FillCustomerAddresses(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetCustomerAddresses())
            {
                while (reader.Read())
                {
                    SCI.Entities.CustomerAddress customerAddress = EntityFactory.CreateCustomerAddress(reader);

                    catalog.CustomerAddresses.Add(customerAddress);
                }
            }
        }

        private void FillOptionGroups(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetOptionGroups())
            {
                while (reader.Read())
                {
                    SCI.Entities.OptionGroup optionGroup = EntityFactory.CreateOptionGroup(reader);

                    catalog.OptionGroups.Add(optionGroup);
                }
            }
        }

        private void FillOptions(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetOptions())
            {
                while (reader.Read())
                {
                    SCI.Entities.Option option = EntityFactory.CreateOption(reader);

                    catalog.Options.Add(option);
                }
            }
        }

        private void FillProductClasses(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetProductClasses())
            {
                while (reader.Read())
                {
                    SCI.Entities.ProductClass productClass = EntityFactory.CreateProductClass(reader);

                    catalog.ProductClasses.Add(productClass);
                }
            }
        }

        private void FillAttributes(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetAttributes())
            {
                while (reader.Read())
                {
                    SCI.Entities.Attribute attribute = EntityFactory.CreateAttribute(reader);

                    catalog.Attributes.Add(attribute);
                }
            }
        }

        private void FillAttributeOptions(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetAttributeOptions())
            {
                while (reader.Read())
                {
                    SCI.Entities.AttributeOption attributeOption = EntityFactory.CreateAttributeOption(reader);

                    catalog.AttributeOptions.Add(attributeOption);
                }
            }
        }

        private void FillAttributeIntervals(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetAttributeIntervals())
            {
                while (reader.Read())
                {
                    SCI.Entities.AttributeInterval attributeInterval = EntityFactory.CreateAttributeInterval(reader);

                    catalog.AttributeIntervals.Add(attributeInterval);
                }
            }
        }

        /// <summary>
        /// Loads the links between product classes and attributes; in the ALL sequence this runs
        /// after both product classes and attributes.
        /// </summary>
        private void FillProductClassXAttributes(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetProductClassXAttributes())
            {
                while (reader.Read())
                {
                    SCI.Entities.ProductClassXAttribute pcxa = EntityFactory.CreateProductClassXAttribute(reader);

                    catalog.ProductClassXAttributes.Add(pcxa);
                }
            }
        }

        /// <summary>
        /// Reads GetAttributes and appends to catalog.Attributes exactly as FillAttributes does, so
        /// running both on one catalog adds each attribute twice.
        /// </summary>
        private void FillProductClassAttributes(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetAttributes())
            {
                while (reader.Read())
                {
                    SCI.Entities.Attribute attribute = EntityFactory.CreateAttribute(reader);

                    catalog.Attributes.Add(attribute);
                }
            }
        }

        /// <summary>
        /// Same query and mapping as FillAttributeOptions, appending into catalog.AttributeOptions.
        /// </summary>
        private void FillProductClassAttributeValues(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetAttributeOptions())
            {
                while (reader.Read())
                {
                    SCI.Entities.AttributeOption attributeOption = EntityFactory.CreateAttributeOption(reader);

                    catalog.AttributeOptions.Add(attributeOption);
                }
            }
        }

        /// <summary>
        /// Same query and mapping as FillAttributeIntervals, appending into
        /// catalog.AttributeIntervals.
        /// </summary>
        private void FillProductClassAttributeIntervals(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetAttributeIntervals())
            {
                while (reader.Read())
                {
                    SCI.Entities.AttributeInterval attributeInterval = EntityFactory.CreateAttributeInterval(reader);

                    catalog.AttributeIntervals.Add(attributeInterval);
                }
            }
        }

        /// <summary>
        /// All products are added before any wholesale price is read, because the factory applies
        /// each price row against the whole catalog rather than a single product.
        /// </summary>
        private void FillProducts(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetProducts())
            {
                while (reader.Read())
                {
                    SCI.Entities.Product product = EntityFactory.CreateProduct(reader);

                    catalog.Products.Add(product);
                }
            }
            // When AlternativUnload is set, wholesale prices are not loaded at all; the products
            // themselves are still kept.
            if (Program.parameters.AlternativUnload) return;
            using (var reader = this.DataProvider.GetProductWholesalePrices())
            {
                while (reader.Read()) EntityFactory.UpdateProductWholesalePrices(reader, catalog);
            }
        }

        /// <summary>
        /// Several rows for the same product and attribute collapse into one ProductAttributeValue
        /// whose MultiValues lists every option id. Example: rows (product 7, attribute 3, option
        /// 10) and (7, 3, option 11), with attribute 3 of type MULTIPLE, give one value with
        /// MultiValues [10, 11]. If attribute 3 has any other type, the second row is logged and
        /// dropped.
        /// </summary>
        private void FillProductAttributeValues(SCI.Catalog catalog)
        {
            using (var reader = DataProvider.GetProductAttributeValues())
            {
                while (reader.Read())
                {
                    SCI.Entities.ProductAttributeValue productAttributeValue = EntityFactory.CreateProductAttributeValue(reader);
                    // Seeds the list with the row's own option, so a value that has only one row
                    // still carries its option in MultiValues.
                    productAttributeValue.MultiValues.Add(productAttributeValue.AttributeOptionId);

                    // Linear lookup; a row whose attribute is not in catalog.Attributes is logged
                    // and skipped. When this section is loaded alone, the fresh catalog has no
                    // attributes, so every row takes this path.
                    var sciAttribute = catalog.Attributes.FirstOrDefault(e => e.Id == productAttributeValue.AttributeId);
                    if (sciAttribute == null)
                    {
                        Log.Error("Attribute with Id='{0}' not found for ProductAttributeValue with Id='{1}'", productAttributeValue.AttributeId, productAttributeValue.Id);
                        continue;
                    }
                    // Linear search over the values already kept, so the cost grows with rows
                    // times kept values. The first row seen for a product-attribute pair becomes
                    // the kept instance.
                    var sciProductAttributeValue = catalog.ProductAttributeValues.FirstOrDefault(e => e.ProductId == productAttributeValue.ProductId && e.AttributeId == productAttributeValue.AttributeId);
                    if (sciProductAttributeValue == null)
                    {
                        catalog.ProductAttributeValues.Add(productAttributeValue);
                        continue;
                    }
                    // Only MULTIPLE attributes accept more than one value per product; for any
                    // other type the first value stays as it is and the later row is discarded
                    // after logging.
                    if (sciAttribute.Type.Value != SCI.AttributeType.MULTIPLE)
                    {
                        Log.Error("Attribute with Id='{0}' is of type {1}, but two different values for the attribute are set for product with Id='{2}': one ProductAttributeValue with Id='{3}' and another ProductAttributeValue with Id='{4}'.",
                            sciAttribute.Id, sciAttribute.Type, productAttributeValue.ProductId, sciProductAttributeValue.Id, productAttributeValue.Id);
                    }
                    else
                    {
                        sciProductAttributeValue.MultiValues.Add(productAttributeValue.AttributeOptionId);
                    }
                }
            }
        }

        /// <summary>
        /// One reader row can yield several images, so each row is expanded into a list. The static
        /// WarehouseEntityFactory method is called directly, so replacing the EntityFactory
        /// property does not change how images are built.
        /// </summary>
        private void FillProductImages(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetProductImages())
            {
                while (reader.Read())
                {
                    List<SCI.Entities.ProductImage> productImages = WarehouseEntityFactory.CreateProductImages(reader);
                    foreach (var productImage in productImages)
                    {
                        catalog.ProductImages.Add(productImage);
                    }
                }
            }
        }

        private void FillProductFiles(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetProductFiles())
            {
                while (reader.Read())
                {
                    SCI.Entities.ProductFile productFile = EntityFactory.CreateProductFile(reader);

                    catalog.ProductFiles.Add(productFile);
                }
            }
        }

        /// <summary>
        /// Every variant is added first, so the variants are already in the catalog when the
        /// factory applies the local option rows and the wholesale price rows that follow.
        /// </summary>
        private void FillProductVariants(SCI.Catalog catalog)
        {
            using (var reader = DataProvider.GetProductVariants())
            {
                while (reader.Read())
                {
                    SCI.Entities.ProductVariant productVariant = EntityFactory.CreateProductVariant(reader);

                    catalog.ProductVariants.Add(productVariant);
                }
            }
            using (var reader = DataProvider.GetProductVariantLocalOptions())
            {
                while (reader.Read()) EntityFactory.UpdateProductVariantLocalOptions(reader, catalog);
            }
            using (var reader = DataProvider.GetProductVariantWholesalePrices())
            {
                while (reader.Read()) EntityFactory.UpdateProductVariantWholesalePrices(reader, catalog);
            }
        }

        private void FillRelatedProducts(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetRelatedProducts())
            {
                while (reader.Read())
                {
                    SCI.Entities.RelatedProduct relatedProduct = EntityFactory.CreateRelatedProduct(reader);

                    catalog.RelatedProducts.Add(relatedProduct);
                }
            }
        }

        private void FillBundleProducts(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetBundleProducts())
            {
                while (reader.Read())
                {
                    SCI.Entities.BundleProduct bundleProduct = EntityFactory.CreateBundleProduct(reader);

                    catalog.BundleProducts.Add(bundleProduct);
                }
            }
        }

        private void FillLocalOptionGroups(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetLocalOptionGroups())
            {
                while (reader.Read())
                {
                    SCI.Entities.LocalOptionGroup localOptionGroup = EntityFactory.CreateLocalOptionGroup(reader);

                    catalog.LocalOptionGroups.Add(localOptionGroup);
                }
            }
        }

        private void FillLocalOptions(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetLocalOptions())
            {
                while (reader.Read())
                {
                    SCI.Entities.LocalOption localOption = EntityFactory.CreateLocalOption(reader);

                    catalog.LocalOptions.Add(localOption);
                }
            }
        }

        /// <summary>
        /// Only orders the provider reports as not yet synchronized are loaded.
        /// </summary>
        private void FillOrders(SCI.Catalog catalog)
        {
            using (var reader = this.DataProvider.GetNotSynchronizedOrders())
            {
                while (reader.Read())
                {
                    SCI.Entities.Order order = EntityFactory.CreateOrder(reader);
                    // Marked UNCHANGED so that SaveOrders does not write them back as new or
                    // changed orders. Unless their state is changed afterwards, SaveOrders reaches
                    // them only through its default branch.
                    order.State = SCI.EntityState.UNCHANGED;

                    catalog.Orders.Add(order);
                }
            }
        }
        
        /// <summary>
        /// The switch matches whole state values, so only a state exactly equal to INSERTED or
        /// CHANGED is saved. ORing in SAVED makes the value differ from both, so a repeated
        /// SaveCatalog skips it. On an exception SAVED is not set, so a later save retries that
        /// customer.
        /// </summary>
        private void SaveCustomers(SCI.Catalog catalog)
        {
            foreach (var customer in catalog.Customers)
            {
                try
                {
                    switch (customer.State)
                    {
                        case SCI.EntityState.INSERTED:
                        case SCI.EntityState.CHANGED:
                            DataProvider.SaveCustomer(customer);
                            customer.State |= SCI.EntityState.SAVED;
                            break;
                    }
                }
                catch (Exception ex)
                {
                    // The formatted text carries only the customer id and the exception message;
                    // the full exception is passed to the logger as well.
                    Log.ErrorException(String.Format("Exception occured while trying to insert or update customer {0}: {1}",
                        customer.Id, ex.Message), ex);
                }
            }
        }

        /// <summary>
        /// Same rules as SaveCustomers, applied to customer addresses: an exact INSERTED or CHANGED
        /// state is saved and then flagged SAVED, and failures are logged per address.
        /// </summary>
        private void SaveCustomerAddresses(SCI.Catalog catalog)
        {
            foreach (var customerAddress in catalog.CustomerAddresses)
            {
                try
                {
                    switch (customerAddress.State)
                    {
                        case SCI.EntityState.INSERTED:
                        case SCI.EntityState.CHANGED:
                            DataProvider.SaveCustomerAddress(customerAddress);
                            customerAddress.State |= SCI.EntityState.SAVED;
                            break;
                    }
                }
                catch (Exception ex)
                {
                    Log.ErrorException(String.Format("Exception occured while trying to insert or update customer address {0}: {1}",
                        customerAddress.Id, ex.Message), ex);
                }
            }
        }

        /// <summary>
        /// An INSERTED order is saved in full through SaveOrder, while a CHANGED order only has its
        /// status written through UpdateOrderStatus.
        /// </summary>
        private void SaveOrders(SCI.Catalog catalog)
        {
            foreach (var order in catalog.Orders)
            {
                try
                {
                    switch (order.State)
                    {
                        case SCI.EntityState.INSERTED:
                            DataProvider.SaveOrder(order);
                            order.State |= SCI.EntityState.SAVED;
                            break;
                        case SCI.EntityState.CHANGED:
                            DataProvider.UpdateOrderStatus(order);
                            order.State |= SCI.EntityState.SAVED;
                            break;
                        default:
                            // Reached for every other state value, including combinations such as
                            // INSERTED with SAVED. It requires the SYNCHRONIZED bit set and the
                            // SAVED bit clear. A state of SYNCHRONIZED alone triggers it;
                            // SYNCHRONIZED with SAVED does not, so the SAVED bit set here stops a
                            // repeat on the next save.
                            if ((order.State & SCI.EntityState.SYNCHRONIZED) > 0 && (order.State & SCI.EntityState.SAVED) == 0)
                            {
                                DataProvider.SetOrderSynchronized(order);
                                order.State |= SCI.EntityState.SAVED;
                            }
                            break;
                    }
                }
                catch (Exception ex)
                {
                    // The catch covers all three provider calls, so a failed order keeps its state
                    // without SAVED and is tried again by a later SaveCatalog.
                    Log.ErrorException(String.Format("Exception occured while trying to insert or update order {0}: {1}",
                        order.Id, ex.Message), ex);
                }
            }
        }

        /// <summary>
        /// The public setter allows swapping the factory after construction; each Fill and Update
        /// method reads the current value when it runs, except FillProductImages, which calls the
        /// static warehouse method.
        /// </summary>
        public SCI.IEntityFactory EntityFactory { get; set; }

        /// <summary>
        /// Also read at each call; every query and save in this class goes through it.
        /// </summary>
        public SCI.IDataProvider DataProvider { get; set; }
    }
}

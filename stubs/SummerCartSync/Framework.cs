// Stand-in for the e-shop vendor's synchronisation framework (SummerCart.SynchronizationService), which is outside the
// tree: the interfaces, entities and SOAP request types the 036 adapters use, written from their callers.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using SummerCart.SynchronizationService.Entities;
using SummerCart.SynchronizationService.SummerCartService;

namespace SummerCart.SynchronizationService
{
    public enum CatalogContents { NONE, MANUFACTURERS, CATEGORIES, CUSTOMER_GROUPS, CUSTOMERS, CUSTOMER_ADDRESSES, OPTION_GROUPS, OPTIONS, PRODUCT_CLASSES, ATTRIBUTES, ATTRIBUTE_OPTIONS, ATTRIBUTE_INTERVALS, PRODUCTS, PRODUCT_ATTRIBUTE_VALUES, PRODUCT_IMAGES, PRODUCT_FILES, PRODUCT_VARIANTS, RELATED_PRODUCTS, BUNDLE_PRODUCTS, LOCAL_OPTION_GROUPS, LOCAL_OPTIONS, ORDERS, PRODUCT_CLASSES_ATTRIBUTES, ALL }
    [Flags] public enum EntityState { UNCHANGED = 0, INSERTED = 1, CHANGED = 2, SAVED = 4, SYNCHRONIZED = 8 }
    public enum AttributeType { TEXT, NUMBER, SINGLE, MULTIPLE }
    public enum CustomerStatus { ACTIVE, INACTIVE }
    public enum OptionGroupType { SELECT, RADIO }
    public enum OptionPriceModifierType { FIXED, PERCENT }
    public enum AttributeValidator { NONE, NUMBER }
    public enum AttributeFilterWidget { NONE, LIST, SLIDER }

    public class LocalizableString : Dictionary<string, string>
    {
        public LocalizableString() { }
        public LocalizableString(string lang, string value) { this[lang] = value; }
        public new void Add(string lang, string value) { base[lang] = value; }
        public new string this[string lang] { get { string v; return TryGetValue(lang, out v) ? v : null; } set { base[lang] = value; } }
    }

    public class ImageInfo
    {
        public string ImageUri { get; set; }
        public byte[] ImageData { get; set; }
        public bool HasImageData { get; set; }
    }

    public class EntityList<T> : List<T> where T : class
    {
        public T FindById(string id) { return this.FirstOrDefault(e => (string)typeof(T).GetProperty("Id").GetValue(e, null) == id); }
    }

    public class Catalog
    {
        public EntityList<Category> Categories = new EntityList<Category>();
        public EntityList<Manufacturer> Manufacturers = new EntityList<Manufacturer>();
        public EntityList<CustomerGroup> CustomerGroups = new EntityList<CustomerGroup>();
        public EntityList<Customer> Customers = new EntityList<Customer>();
        public EntityList<CustomerAddress> CustomerAddresses = new EntityList<CustomerAddress>();
        public EntityList<OptionGroup> OptionGroups = new EntityList<OptionGroup>();
        public EntityList<Option> Options = new EntityList<Option>();
        public EntityList<ProductClass> ProductClasses = new EntityList<ProductClass>();
        public EntityList<Entities.Attribute> Attributes = new EntityList<Entities.Attribute>();
        public EntityList<AttributeOption> AttributeOptions = new EntityList<AttributeOption>();
        public EntityList<AttributeInterval> AttributeIntervals = new EntityList<AttributeInterval>();
        public EntityList<ProductClassXAttribute> ProductClassXAttributes = new EntityList<ProductClassXAttribute>();
        public EntityList<Product> Products = new EntityList<Product>();
        public EntityList<ProductAttributeValue> ProductAttributeValues = new EntityList<ProductAttributeValue>();
        public EntityList<ProductImage> ProductImages = new EntityList<ProductImage>();
        public EntityList<ProductFile> ProductFiles = new EntityList<ProductFile>();
        public EntityList<ProductVariant> ProductVariants = new EntityList<ProductVariant>();
        public EntityList<RelatedProduct> RelatedProducts = new EntityList<RelatedProduct>();
        public EntityList<BundleProduct> BundleProducts = new EntityList<BundleProduct>();
        public EntityList<LocalOptionGroup> LocalOptionGroups = new EntityList<LocalOptionGroup>();
        public EntityList<LocalOption> LocalOptions = new EntityList<LocalOption>();
        public EntityList<Order> Orders = new EntityList<Order>();
    }
}

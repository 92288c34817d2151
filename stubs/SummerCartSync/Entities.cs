// Stand-in for the e-shop synchronisation framework (outside the tree): the entities the 036 adapters fill and read.
using System.Collections.Generic;

namespace SummerCart.SynchronizationService.Entities
{
    public abstract class Entity
    {
        public string Id { get; set; }
        public EntityState State { get; set; }
        public int GenerateStaticHashCode() { return (GetType().Name + Id).GetHashCode(); }
    }
    public class Category : Entity { public string ParentCategoryId { get; set; } public LocalizableString Name { get; set; } public int? SortIndex { get; set; } public ImageInfo Image { get; set; } }
    public class Manufacturer : Entity { public LocalizableString Name { get; set; } public int? SortIndex { get; set; } public ImageInfo Image { get; set; } }
    public class CustomerGroup : Entity { public LocalizableString Name { get; set; } public int? SortIndex { get; set; } }
    public class Customer : Entity { public string CustomerGroupId { get; set; } public string Email { get; set; } public string Password { get; set; } public CustomerStatus? Status { get; set; } public string CustomData { get; set; } }
    public class CustomerAddress : Entity
    {
        public string CustomerId { get; set; } public string FirstName { get; set; } public string LastName { get; set; } public string Phone { get; set; } public string Fax { get; set; }
        public string Company { get; set; } public string AddressLine1 { get; set; } public string AddressLine2 { get; set; } public string City { get; set; } public string StateCode { get; set; }
        public string StateName { get; set; } public string CountryCode { get; set; } public string CountryName { get; set; } public string VatNumber { get; set; }
        public bool IsDefaultBillingAddress { get; set; } public bool IsDefaultShippingAddress { get; set; } public string CustomData { get; set; }
    }
    public class OptionGroup : Entity { public LocalizableString Name { get; set; } public OptionGroupType Type { get; set; } }
    public class Option : Entity { public string OptionGroupId { get; set; } public LocalizableString Name { get; set; } public OptionPriceModifierType PriceModifierType { get; set; } public decimal? PriceModifierValue { get; set; } public bool IsRequired { get; set; } public int? SortIndex { get; set; } }
    public class ProductClass : Entity { public LocalizableString Name { get; set; } }
    public class Attribute : Entity
    {
        public string Code { get; set; } public LocalizableString Name { get; set; } public LocalizableString Unit { get; set; } public AttributeType? Type { get; set; } public AttributeValidator? Validator { get; set; }
        public bool IsFilterable { get; set; } public AttributeFilterWidget? FilterWidget { get; set; } public bool FilterWidgetShowCounts { get; set; } public bool FilterWidgetHideIrrelevant { get; set; }
        public bool IsSearchable { get; set; } public bool IsComparable { get; set; } public bool ApplyToAllProducts { get; set; } public bool ShowAfterDescription { get; set; } public bool ShowInTab { get; set; } public int? SortIndex { get; set; }
    }
    public class AttributeOption : Entity { public string AttributeId { get; set; } public LocalizableString DisplayText { get; set; } public string Color { get; set; } public int? SortIndex { get; set; } }
    public class AttributeInterval : Entity { public string AttributeId { get; set; } public LocalizableString Name { get; set; } public int From { get; set; } public int To { get; set; } public int? SortIndex { get; set; } }
    public class ProductClassXAttribute : Entity { public string ProductClassId { get; set; } public string AttributeId { get; set; } }
    public class CustomerGroupPrice { public string CustomerGroupId { get; set; } public decimal Price { get; set; } }
    public class ProductWholesalePrices { public int Quantity { get; set; } public List<CustomerGroupPrice> CustomerGroupPrices { get; set; } = new List<CustomerGroupPrice>(); }
    public class ProductVariantWholesalePrices { public int Quantity { get; set; } public List<CustomerGroupPrice> CustomerGroupPrices { get; set; } = new List<CustomerGroupPrice>(); }
    public class Product : Entity
    {
        public string ProductClassId { get; set; } public string Code { get; set; } public LocalizableString Name { get; set; } public string CategoryId { get; set; } public string ManufacturerId { get; set; }
        public bool? IsActive { get; set; } public decimal? Price { get; set; } public decimal? Weight { get; set; } public int? Quantity { get; set; } public LocalizableString Description { get; set; }
        public System.DateTime EntryDate { get; set; } public LocalizableString DetailedDescription { get; set; }
        public List<ProductWholesalePrices> WholesalePrices { get; set; } = new List<ProductWholesalePrices>();
        public List<string> OptionGroups { get; set; } = new List<string>();
    }
    public class ProductAttributeValue : Entity { public string ProductId { get; set; } public string AttributeId { get; set; } public string AttributeOptionId { get; set; } public string Value { get; set; } public List<string> MultiValues { get; set; } = new List<string>(); }
    public class ProductImage : Entity { public string ProductId { get; set; } public ImageInfo OriginalImage { get; set; } public bool IsDefaultImage { get; set; } public int? SortIndex { get; set; } }
    public class ProductFile : Entity { public string ProductId { get; set; } public string FileUri { get; set; } public string OriginalName { get; set; } public string DisplayName { get; set; } public int FileSize { get; set; } public string Extension { get; set; } public int? SortIndex { get; set; } }
    public class ProductVariant : Entity
    {
        public string ProductId { get; set; } public string Code { get; set; } public decimal? Price { get; set; } public decimal? Weight { get; set; } public int? Quantity { get; set; } public bool IsDefault { get; set; }
        public ImageInfo OriginalImage { get; set; } public List<string> Options { get; set; } = new List<string>(); public List<string> LocalOptions { get; set; } = new List<string>();
        public List<ProductVariantWholesalePrices> WholesalePrices { get; set; } = new List<ProductVariantWholesalePrices>();
    }
    public class RelatedProduct : Entity { public string ProductId { get; set; } public string RelatedProductId { get; set; } public int? SortIndex { get; set; } }
    public class BundleProduct : Entity { public string ProductId { get; set; } public string SubProductId { get; set; } public int Quantity { get; set; } }
    public class LocalOptionGroup : Entity { public string ProductId { get; set; } public LocalizableString Name { get; set; } public OptionGroupType Type { get; set; } public int? SortIndex { get; set; } }
    public class LocalOption : Entity { public string LocalOptionGroupId { get; set; } public LocalizableString Name { get; set; } public OptionPriceModifierType PriceModifierType { get; set; } public decimal? PriceModifierValue { get; set; } public bool IsRequired { get; set; } public int? SortIndex { get; set; } }
    public class OrderItemOption { public string Name { get; set; } }
    public class OrderItem { public decimal Price { get; set; } public int Quantity { get; set; } public string ProductCode { get; set; } public OrderItemOption[] LocalOptions { get; set; } = new OrderItemOption[0]; }
    public class Order : Entity
    {
        public int SummerCartId { get; set; } public int OrderStatusId { get; set; } public decimal Total { get; set; } public List<OrderItem> Items { get; set; } = new List<OrderItem>();
        public string CustomerEmail { get; set; } public string CustomerInstructions { get; set; } public string BillingCompany { get; set; } public string BillingVatNumber { get; set; }
        public string BillingAddress1 { get; set; } public string BillingPhone { get; set; } public string BillingFax { get; set; } public string BillingFirstName { get; set; } public string BillingLastName { get; set; }
        public string BillingCity { get; set; } public int ShipToBillingAddress { get; set; } public string ShippingAddress1 { get; set; } public string ShippingCompany { get; set; } public string ShippingCity { get; set; }
        public string ShippingPhone { get; set; } public string ShippingFirstName { get; set; } public string ShippingLastName { get; set; }
    }
}

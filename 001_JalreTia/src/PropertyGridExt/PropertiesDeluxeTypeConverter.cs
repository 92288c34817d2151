using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Expands a component in the PropertyGrid with dynamic attributes: for each property that carries
    /// [PropertyAttributesProvider("M")] the component's method M(PropertyAttributes) is called with the property's
    /// own Category, DisplayName, ReadOnly and Browsable; the changed values are applied, properties that end up not
    /// browsable are left out, and the rest is sorted by [PropertyOrder].
    /// </summary>
    public class PropertiesDeluxeTypeConverter : ExpandableObjectConverter
    {
        public override bool GetPropertiesSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
        {
            if (value == null) return new PropertyDescriptorCollection(null);

            List<PropertyDescriptor> result = new List<PropertyDescriptor>();
            List<int> orders = new List<int>();
            foreach (PropertyDescriptor property in TypeDescriptor.GetProperties(value, true))
            {
                // members of the framework's configuration classes (CurrentConfiguration ...) are no settings
                if (property.ComponentType.Assembly == typeof(System.Configuration.ConfigurationElement).Assembly) continue;

                PropertyAttributes propertyAttributes = new PropertyAttributes(property.Name)
                {
                    Category = property.Category,
                    DisplayName = property.DisplayName,
                    IsReadOnly = property.IsReadOnly,
                    IsBrowsable = property.IsBrowsable
                };

                PropertyAttributesProviderAttribute providerAttribute =
                    (PropertyAttributesProviderAttribute)property.Attributes[typeof(PropertyAttributesProviderAttribute)];
                if (providerAttribute != null)
                {
                    try
                    {
                        PropertyAttributesProvider provider = providerAttribute.GetProvider(value);
                        if (provider != null) provider(propertyAttributes);
                    }
                    catch (Exception)
                    {
                        // the provider failed part way: what it had set so far stands
                    }
                }

                if (!propertyAttributes.IsBrowsable) continue;

                PropertyOrderAttribute orderAttribute = (PropertyOrderAttribute)property.Attributes[typeof(PropertyOrderAttribute)];
                result.Add(new DeluxePropertyDescriptor(property, propertyAttributes));
                orders.Add(orderAttribute == null ? Int32.MaxValue : orderAttribute.Order);
            }

            PropertyDescriptor[] sorted = Enumerable.Range(0, result.Count)
                .OrderBy(i => orders[i])
                .Select(i => result[i])
                .ToArray();
            return new PropertyDescriptorCollection(sorted);
        }

        /// <summary>
        /// The original property with the attributes the provider chose.
        /// </summary>
        private sealed class DeluxePropertyDescriptor : PropertyDescriptor
        {
            private readonly PropertyDescriptor _inner;
            private readonly bool _readOnly;
            private readonly string _category;
            private readonly string _displayName;

            public DeluxePropertyDescriptor(PropertyDescriptor inner, PropertyAttributes attributes)
                : base(inner.Name, ChangedAttributes(inner, attributes))
            {
                _inner = inner;
                _readOnly = attributes.IsReadOnly;
                _category = attributes.Category ?? "";
                _displayName = attributes.DisplayName ?? inner.Name;
            }

            private static Attribute[] ChangedAttributes(PropertyDescriptor inner, PropertyAttributes attributes)
            {
                List<Attribute> list = new List<Attribute>();
                foreach (Attribute attribute in inner.Attributes)
                {
                    if (attribute is CategoryAttribute || attribute is DisplayNameAttribute ||
                        attribute is ReadOnlyAttribute || attribute is BrowsableAttribute) continue;
                    list.Add(attribute);
                }
                list.Add(new CategoryAttribute(attributes.Category ?? ""));
                list.Add(new DisplayNameAttribute(attributes.DisplayName ?? inner.Name));
                list.Add(attributes.IsReadOnly ? ReadOnlyAttribute.Yes : ReadOnlyAttribute.No);
                list.Add(BrowsableAttribute.Yes);
                return list.ToArray();
            }

            public override string Category
            {
                get { return _category; }
            }

            public override string DisplayName
            {
                get { return _displayName; }
            }

            public override Type ComponentType
            {
                get { return _inner.ComponentType; }
            }

            public override Type PropertyType
            {
                get { return _inner.PropertyType; }
            }

            public override bool IsReadOnly
            {
                get { return _readOnly; }
            }

            public override TypeConverter Converter
            {
                get { return _inner.Converter; }
            }

            public override string Description
            {
                get { return _inner.Description; }
            }

            public override object GetEditor(Type editorBaseType)
            {
                return _inner.GetEditor(editorBaseType);
            }

            public override bool CanResetValue(object component)
            {
                return !_readOnly && _inner.CanResetValue(component);
            }

            public override object GetValue(object component)
            {
                return _inner.GetValue(component);
            }

            public override void ResetValue(object component)
            {
                _inner.ResetValue(component);
            }

            public override void SetValue(object component, object value)
            {
                _inner.SetValue(component, value);
                OnValueChanged(component, EventArgs.Empty);
            }

            public override bool ShouldSerializeValue(object component)
            {
                return _inner.ShouldSerializeValue(component);
            }
        }
    }
}

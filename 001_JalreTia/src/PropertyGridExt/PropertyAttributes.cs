using System;
using System.Reflection;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// The attributes of one property as the PropertyGrid shows it. PropertiesDeluxeTypeConverter fills it from the
    /// property's own attributes and hands it to the component's provider method, which may change it.
    /// </summary>
    public class PropertyAttributes
    {
        private readonly string _name;

        public PropertyAttributes(string name)
        {
            _name = name;
        }

        public string Name
        {
            get { return _name; }
        }

        public string Category { get; set; }

        public string DisplayName { get; set; }

        public bool IsReadOnly { get; set; }

        public bool IsBrowsable { get; set; }
    }

    /// <summary>
    /// Names the instance method void M(PropertyAttributes) of the component that adjusts this property's attributes.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false, Inherited = true)]
    public class PropertyAttributesProviderAttribute : Attribute
    {
        private readonly string _methodName;

        public PropertyAttributesProviderAttribute(string methodName)
        {
            _methodName = methodName;
        }

        public string MethodName
        {
            get { return _methodName; }
        }

        /// <summary>
        /// The provider method bound to the component, or null when the component has no such method.
        /// </summary>
        public PropertyAttributesProvider GetProvider(object component)
        {
            if (component == null || String.IsNullOrEmpty(_methodName)) return null;
            MethodInfo method = component.GetType().GetMethod(_methodName,
                BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic,
                null, new Type[] { typeof(PropertyAttributes) }, null);
            if (method == null || method.ReturnType != typeof(void)) return null;
            return (PropertyAttributesProvider)Delegate.CreateDelegate(typeof(PropertyAttributesProvider), component, method, false);
        }
    }

    /// <summary>
    /// Position of the property in the PropertyGrid (ascending).
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false, Inherited = true)]
    public class PropertyOrderAttribute : Attribute
    {
        private readonly int _order;

        public PropertyOrderAttribute(int order)
        {
            _order = order;
        }

        public int Order
        {
            get { return _order; }
        }
    }
}

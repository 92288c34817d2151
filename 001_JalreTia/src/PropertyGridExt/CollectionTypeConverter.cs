using System;
using System.Collections;
using System.ComponentModel;
using System.Globalization;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Device list (List&lt;Client&gt;) shown as "Collection (n)"; it is edited with ExtendedPropertiesCollectionEditor.
    /// </summary>
    public class CollectionTypeConverter : CollectionConverter
    {
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value is ICollection)
            {
                return GridText.Localize("Collection") + " (" + ((ICollection)value).Count.ToString(CultureInfo.InvariantCulture) + ")";
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }
}

using System;
using System.ComponentModel;
using System.Globalization;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// bool shown as the translated "Yes"/"No"; stored as "True"/"False". From a string it accepts True/False
    /// (any case) and Yes/No in any of the dictionary's languages.
    /// </summary>
    public class BooleanTypeConverter : BooleanConverter
    {
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value is bool)
            {
                bool flag = (bool)value;
                if (GridText.IsStorage(context, culture)) return flag ? Boolean.TrueString : Boolean.FalseString;
                return GridText.Localize(flag ? "Yes" : "No");
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string text = value as string;
            if (text != null)
            {
                text = text.Trim();
                bool flag;
                if (Boolean.TryParse(text, out flag)) return flag;
                if (GridText.IsTextOf("Yes", text)) return true;
                if (GridText.IsTextOf("No", text)) return false;
                throw new FormatException(String.Format("'{0}' is not a yes/no value.", value));
            }
            return base.ConvertFrom(context, culture, value);
        }
    }
}

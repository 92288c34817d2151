using System;
using System.Collections;
using System.ComponentModel;
using System.Globalization;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Enum converter of the settings grid. Stored text (no context, invariant culture) is the member name; the grid
    /// shows the member translated. From a string it accepts the member name (any case), any translation of it, or its
    /// number. Standard values: GetValues (all members unless a subclass narrows them), exclusive.
    /// </summary>
    public class LocalizedEnumConverter : EnumConverter
    {
        public LocalizedEnumConverter(Type type)
            : base(type)
        {
        }

        /// <summary>
        /// The enum being converted: the edited property's type when the grid gives it, else the converter's.
        /// </summary>
        protected Type TargetType(ITypeDescriptorContext context)
        {
            if (context != null && context.PropertyDescriptor != null && context.PropertyDescriptor.PropertyType.IsEnum)
                return context.PropertyDescriptor.PropertyType;
            return EnumType;
        }

        /// <summary>
        /// Text shown for a member.
        /// </summary>
        protected virtual string GetText(ITypeDescriptorContext context, object value)
        {
            return GridText.Localize(value.ToString());
        }

        /// <summary>
        /// True when text names the member otherwise than by its name.
        /// </summary>
        protected virtual bool IsText(ITypeDescriptorContext context, object value, string text)
        {
            return GridText.IsTextOf(value.ToString(), text);
        }

        /// <summary>
        /// Members offered in the drop-down list.
        /// </summary>
        protected virtual ICollection GetValues(ITypeDescriptorContext context)
        {
            return Enum.GetValues(TargetType(context));
        }

        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        }

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
        {
            return destinationType == typeof(string) || base.CanConvertTo(context, destinationType);
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value is Enum)
            {
                if (GridText.IsStorage(context, culture) || Enum.GetName(value.GetType(), value) == null)
                    return value.ToString();
                return GetText(context, value);
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string text = value as string;
            if (text != null)
            {
                object result = Parse(context, TargetType(context), text.Trim());
                if (result != null) return result;
                throw new FormatException(String.Format("'{0}' is not a value of {1}.", text, TargetType(context).Name));
            }
            return base.ConvertFrom(context, culture, value);
        }

        /// <summary>
        /// The member of enumType named by text, or null.
        /// </summary>
        protected object Parse(ITypeDescriptorContext context, Type enumType, string text)
        {
            Array values = Enum.GetValues(enumType);
            foreach (object item in values)
            {
                if (String.Equals(item.ToString(), text, StringComparison.OrdinalIgnoreCase)) return item;
            }
            foreach (object item in values)
            {
                if (IsText(context, item, text)) return item;
            }
            long number;
            if (Long(text, out number)) return Enum.ToObject(enumType, number);
            return null;
        }

        private static bool Long(string text, out long number)
        {
            return Int64.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out number);
        }

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return true;
        }

        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            return new StandardValuesCollection(new ArrayList(GetValues(context)));
        }

        public override bool IsValid(ITypeDescriptorContext context, object value)
        {
            if (value is string) return Parse(context, TargetType(context), ((string)value).Trim()) != null;
            return value != null && value.GetType().IsEnum && Enum.IsDefined(value.GetType(), value);
        }
    }
}

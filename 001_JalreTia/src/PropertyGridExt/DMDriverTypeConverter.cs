using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Driver number (int) chosen by name from the plug-in's DriversList (id -> name). Stored text is the number;
    /// from a string it takes a driver name or a number.
    /// </summary>
    public class DMDriverTypeConverter : TypeConverter
    {
        private static Dictionary<int, string> Drivers(ITypeDescriptorContext context)
        {
            DeviceServer server = GridText.CurrentServer(context);
            return server == null ? null : server.DriversList;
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
            if (destinationType == typeof(string) && value is int)
            {
                int id = (int)value;
                string name;
                Dictionary<int, string> drivers = GridText.IsStorage(context, culture) ? null : Drivers(context);
                if (drivers != null && drivers.TryGetValue(id, out name) && !String.IsNullOrEmpty(name)) return name;
                return id.ToString(CultureInfo.InvariantCulture);
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string text = value as string;
            if (text != null)
            {
                text = text.Trim();
                int id;
                bool isNumber = Int32.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out id);
                if (isNumber && GridText.IsStorage(context, culture)) return id;
                Dictionary<int, string> drivers = Drivers(context);
                if (drivers != null)
                {
                    foreach (KeyValuePair<int, string> driver in drivers)
                    {
                        if (String.Equals(driver.Value, text, StringComparison.CurrentCultureIgnoreCase)) return driver.Key;
                    }
                }
                if (isNumber) return id;
                throw new FormatException(String.Format("'{0}' is no driver.", value));
            }
            return base.ConvertFrom(context, culture, value);
        }

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            Dictionary<int, string> drivers = Drivers(context);
            return drivers != null && drivers.Count > 0;
        }

        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            Dictionary<int, string> drivers = Drivers(context);
            return new StandardValuesCollection(drivers == null ? new int[0] : drivers.Keys.OrderBy(id => id).ToArray());
        }
    }
}

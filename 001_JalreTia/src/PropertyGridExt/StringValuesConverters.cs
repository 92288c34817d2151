using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// String property with a drop-down list of values. Strings pass through unchanged both ways (so the stored text
    /// is the value itself); subclasses give the list and whether only its values may be chosen.
    /// </summary>
    public abstract class StringValuesConverter : StringConverter
    {
        protected abstract IEnumerable<string> GetValues(ITypeDescriptorContext context);

        protected virtual bool Exclusive
        {
            get { return false; }
        }

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }

        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return Exclusive;
        }

        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            IEnumerable<string> values = null;
            try
            {
                values = GetValues(context);
            }
            catch (Exception)
            {
            }
            return new StandardValuesCollection((values ?? new string[0]).Where(value => value != null).Distinct().ToArray());
        }
    }

    /// <summary>
    /// Server type: the names of the loaded plug-ins (GlobalData.ServerDictionary keys), chosen from the list only.
    /// </summary>
    public class ServerTypeConverter : StringValuesConverter
    {
        protected override bool Exclusive
        {
            get { return true; }
        }

        protected override IEnumerable<string> GetValues(ITypeDescriptorContext context)
        {
            return GlobalData.ServerDictionary == null ? null : GlobalData.ServerDictionary.Keys;
        }
    }

    /// <summary>
    /// Serial port number: the numbers of the machine's COM ports (GlobalData.SerialList); any other number may be typed.
    /// </summary>
    public class PortNumberConverter : StringValuesConverter
    {
        protected override IEnumerable<string> GetValues(ITypeDescriptorContext context)
        {
            return GlobalData.SerialList;
        }
    }

    /// <summary>
    /// Prefix/suffix/replacement text: offers the token "&lt;Default&gt;" that plug-ins read as "nothing"; free text otherwise.
    /// </summary>
    public class DefaultStringConverter : StringValuesConverter
    {
        public const string DefaultText = "<Default>";

        protected override IEnumerable<string> GetValues(ITypeDescriptorContext context)
        {
            return new string[] { DefaultText };
        }
    }

    /// <summary>
    /// Goods group: the group names of the warehouse database (GlobalData.WHGroups).
    /// </summary>
    public class GroupTypeConverter : StringValuesConverter
    {
        protected override IEnumerable<string> GetValues(ITypeDescriptorContext context)
        {
            return GlobalData.WHGroups;
        }
    }

    /// <summary>
    /// Object (shop/warehouse): the object names of the warehouse database (GlobalData.WHObjects).
    /// </summary>
    public class ObjectTypeConverter : StringValuesConverter
    {
        protected override IEnumerable<string> GetValues(ITypeDescriptorContext context)
        {
            return GlobalData.WHObjects;
        }
    }

    /// <summary>
    /// Partner: the partner names of the warehouse database (GlobalData.WHPartners).
    /// </summary>
    public class PartnerTypeConverter : StringValuesConverter
    {
        protected override IEnumerable<string> GetValues(ITypeDescriptorContext context)
        {
            return GlobalData.WHPartners;
        }
    }

    /// <summary>
    /// Code page: the names of the runtime's encodings (GlobalData.EncodingDictionary keys), chosen from the list only.
    /// </summary>
    public class EncodingTypeConverter : StringValuesConverter
    {
        protected override bool Exclusive
        {
            get { return true; }
        }

        protected override IEnumerable<string> GetValues(ITypeDescriptorContext context)
        {
            return GlobalData.EncodingDictionary == null ? null : GlobalData.EncodingDictionary.Keys.OrderBy(name => name);
        }
    }

    /// <summary>
    /// IP address or host name. Text typed in the grid must be empty, an IP address or a valid host name
    /// (else "WrongIPFormat"); the stored text is taken as it is.
    /// </summary>
    public class IPValidator : StringConverter
    {
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string text = value as string;
            if (text != null && !GridText.IsStorage(context, culture) && text.Length > 0)
            {
                System.Net.IPAddress address;
                if (!System.Net.IPAddress.TryParse(text, out address) && Uri.CheckHostName(text) == UriHostNameType.Unknown)
                    throw new FormatException(GridText.Localize("WrongIPFormat"));
            }
            return base.ConvertFrom(context, culture, value);
        }
    }
}

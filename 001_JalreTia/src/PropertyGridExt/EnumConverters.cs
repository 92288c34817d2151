using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Reflection;

namespace JalreTia.PropertyGridExt
{
    /// <summary>
    /// Interface of the server: the interfaces its plug-in supports (all when unknown), shown translated.
    /// </summary>
    public class InterfaceTypeConverter : LocalizedEnumConverter
    {
        public InterfaceTypeConverter()
            : base(typeof(Interfaces))
        {
        }

        public InterfaceTypeConverter(Type type)
            : base(type)
        {
        }

        protected override ICollection GetValues(ITypeDescriptorContext context)
        {
            DeviceServer server = GridText.CurrentServer(context);
            if (server != null && server.SupportedInterfaces != null && server.SupportedInterfaces.Count > 0)
                return server.SupportedInterfaces.ToArray();
            return base.GetValues(context);
        }
    }

    /// <summary>
    /// Enum shown by its [Description] text (e.g. BaudRates "9600"), else by its translated name.
    /// The parameterless form is for BaudRates, the host's one use of it.
    /// </summary>
    public class EnumTypeConverter : LocalizedEnumConverter
    {
        public EnumTypeConverter()
            : base(typeof(BaudRates))
        {
        }

        public EnumTypeConverter(Type type)
            : base(type)
        {
        }

        private static string Description(object value)
        {
            FieldInfo field = value.GetType().GetField(value.ToString());
            if (field == null) return null;
            DescriptionAttribute description = (DescriptionAttribute)Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute));
            return description == null ? null : description.Description;
        }

        protected override string GetText(ITypeDescriptorContext context, object value)
        {
            return Description(value) ?? base.GetText(context, value);
        }

        protected override bool IsText(ITypeDescriptorContext context, object value, string text)
        {
            return String.Equals(Description(value), text, StringComparison.OrdinalIgnoreCase) || base.IsText(context, value, text);
        }
    }

    /// <summary>
    /// Symbol filter of the reader, shown translated.
    /// </summary>
    public class SymbolFilterTypesConverter : LocalizedEnumConverter
    {
        public SymbolFilterTypesConverter()
            : base(typeof(SymbolFilterTypes))
        {
        }

        public SymbolFilterTypesConverter(Type type)
            : base(type)
        {
        }
    }

    /// <summary>
    /// File type of the exchange: the types the plug-in lists in FileTypes (all when unknown).
    /// </summary>
    public class FileTypesConverter : LocalizedEnumConverter
    {
        public FileTypesConverter()
            : base(typeof(FileTypes))
        {
        }

        public FileTypesConverter(Type type)
            : base(type)
        {
        }

        protected override ICollection GetValues(ITypeDescriptorContext context)
        {
            DeviceServer server = GridText.CurrentServer(context);
            if (server != null && server.FileTypes != null && server.FileTypes.Count > 0)
                return server.FileTypes.ToArray();
            return base.GetValues(context);
        }
    }

    /// <summary>
    /// Document type: the types the plug-in lists in DocumentTypes (all when unknown), translated by the
    /// plug-in's dictionary first.
    /// </summary>
    public class DocumentTypeConverter : LocalizedEnumConverter
    {
        public DocumentTypeConverter()
            : base(typeof(MIOperation))
        {
        }

        public DocumentTypeConverter(Type type)
            : base(type)
        {
        }

        protected override ICollection GetValues(ITypeDescriptorContext context)
        {
            DeviceServer server = GridText.CurrentServer(context);
            if (server != null && server.DocumentTypes != null && server.DocumentTypes.Count > 0)
                return server.DocumentTypes.ToArray();
            return base.GetValues(context);
        }

        protected override string GetText(ITypeDescriptorContext context, object value)
        {
            return GridText.Localize(GridText.CurrentServer(context), value.ToString());
        }

        protected override bool IsText(ITypeDescriptorContext context, object value, string text)
        {
            return GridText.IsTextOf(value.ToString(), text, GridText.CurrentServer(context));
        }
    }

    /// <summary>
    /// Start type of a job (StartTypes), shown translated.
    /// </summary>
    public class StartTypesConverter : LocalizedEnumConverter
    {
        public StartTypesConverter()
            : base(typeof(StartTypes))
        {
        }

        public StartTypesConverter(Type type)
            : base(type)
        {
        }
    }

    /// <summary>
    /// Price group (MIPrices) or goods visibility (Usability), shown translated. The grid gives the property's type;
    /// without it, text that is no MIPrices member is tried as Usability.
    /// </summary>
    public class PriceTypeConverter : LocalizedEnumConverter
    {
        public PriceTypeConverter()
            : base(typeof(MIPrices))
        {
        }

        public PriceTypeConverter(Type type)
            : base(type)
        {
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string text = value as string;
            if (text != null && TargetType(context) == typeof(MIPrices) && Parse(context, typeof(MIPrices), text.Trim()) == null)
            {
                object usability = Parse(context, typeof(Usability), text.Trim());
                if (usability != null) return usability;
            }
            return base.ConvertFrom(context, culture, value);
        }
    }
}

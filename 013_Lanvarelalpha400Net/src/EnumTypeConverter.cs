using System.Globalization;
using System.Reflection;
using System.ComponentModel;
using System;
using System.Runtime.CompilerServices;
using System.Collections.Generic;
using System.Collections;

namespace Lanvarel.alpha400Net
{
    public class EnumTypeConverter : EnumConverter
    {
        private class HashEntry
        {
            public string[] names;
            public ulong[] values;

            public HashEntry(string[] names, ulong[] values)
            {
                this.names = names;
                this.values = values;
            }
        }

        private Type _enumType;
        private static Hashtable fieldInfoHash;

        public EnumTypeConverter(Type type) : base(type)
        {
            _enumType = type;
        }

        [MethodImpl(MethodImplOptions.InternalCall)]
        private static extern void InternalGetEnumValues(Type enumType, ref ulong[] values, ref string[] names);

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destType)
        {
            return destType == typeof(string);
        }

        private static ulong ToUInt64(object value)
        {
            switch (Convert.GetTypeCode(value))
            {
                case TypeCode.SByte:
                case TypeCode.Int16:
                case TypeCode.Int32:
                case TypeCode.Int64:
                    return (ulong)Convert.ToInt64(value, CultureInfo.InvariantCulture);

                case TypeCode.Byte:
                case TypeCode.UInt16:
                case TypeCode.UInt32:
                case TypeCode.UInt64:
                    return Convert.ToUInt64(value, CultureInfo.InvariantCulture);
            }

            throw new InvalidOperationException("InvalidOperation_UnknownEnumType");
        }

        static EnumTypeConverter()
        {
            fieldInfoHash = Hashtable.Synchronized(new Hashtable());
        }

        private static HashEntry GetHashEntry(Type enumType)
        {
            HashEntry entry = (HashEntry)fieldInfoHash[enumType];

            // We only retrieve the enum values once since that is the expensive operation
            //
            if (entry == null)
            {
                if (fieldInfoHash.Count > 100)
                    fieldInfoHash.Clear();

                ulong[] values = null;
                string[] names = null;

                if (enumType.BaseType == typeof(System.Enum))
                {
                    // Check to see whether any of the enum fields have description attributes and 
                    // should thus display customized values
                    //
                    List<string> fieldNames = new List<string>();
                    foreach (FieldInfo fieldInf in enumType.GetFields(BindingFlags.Static | BindingFlags.Public))
                    {
                        DescriptionAttribute attribute = (DescriptionAttribute)Attribute.GetCustomAttribute(fieldInf, typeof(DescriptionAttribute));
                        if (attribute != null)
                        {
                            fieldNames.Add(attribute.Description);
                        }
                        else
                        {
                            fieldNames.Add(fieldInf.Name);
                        }
                    }
                    names = fieldNames.ToArray();

                    // Get the option values
                    List<ulong> valuesList = new List<ulong>();
                    foreach (FieldInfo fieldInf in enumType.GetFields(BindingFlags.Static | BindingFlags.Public))
                    {
                        valuesList.Add(ToUInt64(fieldInf.GetValue(null)));
                    }
                    values = valuesList.ToArray();
                    Array.Sort(values, names);
                }
                else
                {
                    // Enums defined the way we want them.

                    FieldInfo[] fi = enumType.GetFields(BindingFlags.Static | BindingFlags.Public);
                    values = new ulong[fi.Length];
                    names = new string[fi.Length];

                    // Store the ulongs and strings into arrays
                    for (int i = 0; i < fi.Length; i++)
                    {
                        names[i] = fi[i].Name;
                        values[i] = ToUInt64(fi[i].GetValue(null));
                    }

                    // Sort the values (insertion sort)
                    for (int i = 1; i < values.Length; i++)
                    {
                        int j = i;
                        string name = names[i];
                        ulong val = values[i];
                        bool swapped = false;
                        while (values[j - 1] > val)
                        {
                            names[j] = names[j - 1];
                            values[j] = values[j - 1];
                            j = j - 1;
                            swapped = true;
                            if (j == 0) break;
                        }
                        if (swapped)
                        {
                            names[j] = name;
                            values[j] = val;
                        }
                    }
                }

                // Cache the entry
                //
                entry = new HashEntry(names, values);
                fieldInfoHash[enumType] = entry;
            }

            return entry;
        }

        private static string InternalFlagsFormat(Type eT, object value)
        {
            ulong result = ToUInt64(value);
            HashEntry hashEntry = GetHashEntry(eT);
            string[] names = hashEntry.names;
            ulong[] values = hashEntry.values;

            int index = values.Length - 1;
            System.Text.StringBuilder retval = new System.Text.StringBuilder();
            bool firstTime = true;
            ulong saveResult = result;

            // We will not optimize this code further to keep it maintainable. There are some
            // boundary checks that can be applied to minimize the comparsions required. This code
            // works the same for the best/worst case. In general the number of items in an 
            // enum are sufficiently small and not worth the optimization.
            while (index >= 0)
            {
                if ((index == 0) && (values[index] == 0))
                    break;

                if ((result & values[index]) == values[index])
                {
                    result -= values[index];
                    if (!firstTime)
                        retval.Insert(0, ", ");
                    retval.Insert(0, names[index]);
                    firstTime = false;
                }

                index--;
            }

            // We were unable to represent this number as a bitwise or of valid flags 
            if (result != 0)
                return value.ToString();

            // For the case when we have zero
            if (saveResult == 0)
            {
                if (values[0] == 0)
                    return names[0];		// Zero was one of the enum values.
                else
                    return "0";
            }
            else
                return retval.ToString();
        }

        public override object ConvertTo(ITypeDescriptorContext context,
                    CultureInfo culture, object value, Type destType)
        {
            string valueStr = Enum.GetName(_enumType, value);

            if (valueStr != null)
            {
                FieldInfo myInfo = _enumType.GetField(valueStr);
                DescriptionAttribute dna = (DescriptionAttribute)Attribute.GetCustomAttribute(myInfo, typeof(DescriptionAttribute));
                if (dna != null)
                {
                    return dna.Description;
                }
                else
                {
                    return value.ToString();
                }
            }
            else
            {
                return InternalFlagsFormat(_enumType, value);
            }
        }

        public override bool CanConvertFrom(ITypeDescriptorContext context,
                    Type srcType)
        {
            return (srcType == typeof(string));
        }

        public override object ConvertFrom(ITypeDescriptorContext context,
                       CultureInfo culture, object value)
        {
            // The value is either an enum name or a description string from the attributes used on the enum.
            // Loop over the fields of the enum to find a field whose description matches.
            foreach (FieldInfo info in _enumType.GetFields())
            {
                DescriptionAttribute dna = (DescriptionAttribute)Attribute.GetCustomAttribute(info, typeof(DescriptionAttribute));

                // If this value is a description - we've found it... Parse the name of its field.
                //
                if (dna != null && (string)value == dna.Description)
                    return Enum.Parse(_enumType, info.Name);
            }

            return Enum.Parse(_enumType, (string)value);
        }
    }
}

/*
 * Holds cashier records and the property-grid converters that edit them, plus a one-byte packing
 * of a password-expiry setting. USER is a sequential, 1-byte-packed struct whose password and name
 * marshal as fixed inline strings, and both its constructor and its Password setter reject a
 * password that starts with '0'. USERConverter shows a user as its name and rebuilds USER values
 * from edited properties. CTO_USERConverter rebuilds CTO_USER values and recomputes the expiry
 * date when the period changes. ToType keeps an enable flag in bit 0x04 and a period in the low
 * two bits of one byte.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Collections;
using System.Collections.Generic;
using Lanvarel.alpha400Net.Editors;
using Lanvarel.alpha400Net.Properties;
using System.Runtime.InteropServices;


namespace Lanvarel.alpha400Net
{
	public class USERConverter : PropertySorter
	{
		public override object CreateInstance(ITypeDescriptorContext context, IDictionary propertyValues)
		{
			// Goes through the USER constructor, so a grid edit whose password begins with '0'
			// throws here instead of producing a value.
			return new USER((ACCESS_RIGHT)propertyValues["Access"], (string)propertyValues["Password"], (string)propertyValues["Name"]);
		}
		public override bool GetCreateInstanceSupported(ITypeDescriptorContext context)
		{
			return true;
		}
		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
		{
			return (sourceType == typeof(string));
		}
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{
			return (destinationType == typeof(string));
		}
		public override object ConvertTo(ITypeDescriptorContext context,
				CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string))
			{
				// The grid row for a user shows only the name.
				return ((USER)value).Name;
			}
			else
				return null;
		}
		public override object ConvertFrom(ITypeDescriptorContext context,
			CultureInfo culture, object value)
		{
			if (value.GetType() == typeof(string))
			{
				string n = (string)value;
				// Typing a string renames the user: access and password are taken from the value
				// the edited property currently holds, so context and its PropertyDescriptor must
				// be present.
				USER u=(USER)context.PropertyDescriptor.GetValue(context.Instance);
				return new USER(u.Access, u.Password, n);
			}
			else
				return null;
		}
	}
    /// <summary> Класс данных о пользователе </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
    [TypeConverter(typeof(USERConverter))]
	public struct USER
	{
		/// <summary>
		///     <para>Число пользователей в таблице ККМ.</para>
		/// </summary>
        public const int OPT_MAX_USERS_COUNT = 10;
		private ACCESS_RIGHT access;    	// Код доступа к системным кнопкам
        /// <summary>
        /// ByValTStr with SizeConst 7 keeps room for the terminating null, so at most 6 password
        /// characters fit when marshalled; the name below likewise fits 16.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
        private string password;     	// Пароль пользователя
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 17)]
        private string name;      			// Фамилия Имя Отчество
        /// <summary>   
        ///     <para>Конструктор</para>
        /// </summary>                        
        public USER(ACCESS_RIGHT access, string password, string name)
        {
            this.access = access;
            // Only the first character is checked. An empty string makes password[0] throw
            // IndexOutOfRangeException and null throws NullReferenceException; the same holds in
            // the Password setter.
            if (password[0] == '0')
            {
                throw new Exception(Resources.IDS_INVALID_USER_PASSWORD);
            }
            this.password = password;
            this.name = name;
        }

        [PropertyOrder(20)]
		public ACCESS_RIGHT Access
		{
			get
			{
				return access;
			}
			set
			{
				access = value;
			}
		}
        /// <summary>   
        ///     <para>Пароль пользователя</para>
        /// </summary>                        
        [DisplayName("Пароль")]
		[PasswordPropertyText(true)]
        [Description("Пароль кассира (не должен начинаться с 0, 6 символов)")]
        [PropertyOrder(30)]
		public string Password
		{
			get
			{
				return password;
			}
			set
			{
				if (value[0] == '0')
					throw new Exception(Resources.IDS_INVALID_USER_PASSWORD);
				password = value;
			}
		}
        /// <summary>   
        ///     <para>Имя пользователя</para>
        /// </summary>                        
        [PropertyOrder(10)]
        [DisplayName("Ф.И.О. Кассира")]
        [Description("Фамилия Имя Отчество кассира (16 символов)")]
        public string Name
		{
			get
			{
				return name;
			}
			set
			{
				name = value;
			}
		}
	}

    public class CTO_USERConverter : PropertySorter
    {
        public override object CreateInstance(ITypeDescriptorContext context, IDictionary propertyValues)
        {
			// The value before editing, used only to see whether the period was changed.
			CTO_USER cto = (CTO_USER)context.PropertyDescriptor.GetValue(context.Instance);
			
			DateTime d = (DateTime)propertyValues["ToDate"];
			TO_PERIOD p=(TO_PERIOD)propertyValues["Period"];
			// A changed period discards the edited date and sets it to now plus as many months as
			// the period's numeric value; e.g. a value of 3 gives three months from today. An
			// unchanged period keeps the date from the grid.
			if (cto.Period!=p)
			{
				d=DateTime.Now.AddMonths((byte)p);
			}

            return new CTO_USER(
				(ACCESS_RIGHT)propertyValues["Access"], (string)propertyValues["Password"], d,
				(TO_PERIOD)propertyValues["Period"],
				(bool)propertyValues["Enabled"]);
        }

        public override bool GetCreateInstanceSupported(ITypeDescriptorContext context)
        {
            return true;
        }
        public override bool CanConvertTo(ITypeDescriptorContext context, Type sourceType)
        {
            return (sourceType == typeof(string));
        }

        public override object ConvertTo(ITypeDescriptorContext context,
                CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string))
            {
                // An empty string keeps the collapsed grid row blank; other target types go to the
                // base converter.
                return String.Empty;
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }

    [Serializable]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
	public class ToType
	{
		/// <summary> Флаг включения контроля срока действия пароля </summary>
        public const byte CTO_TO_ENABLED = 0x04;		// Аутентификация по истечении срока включена
		/// <summary> Маска для выделения периода </summary>
		public const byte CTO_TO_PERIOD_MASK = 0x03;
		
        /// <summary>
        /// Bit 0x04 is the enable flag and bits 0x03 hold the period; the setters never change bits
        /// 0x08 and above.
        /// </summary>
        private byte value;              	// Срок для пароля пользователя 

		public ToType(bool enabled, TO_PERIOD period)
		{
			value = 0;
			// Starts from zero, so the arguments alone decide the byte; e.g. enabled with a period
			// of value 2 gives 0x04 | 0x02 = 0x06.
			if (enabled) value |= CTO_TO_ENABLED;
			value |= (byte)period;
		}

		public byte Value { get { return value; }} 

		public bool Enabled 
		{ 
			get { return ((value & CTO_TO_ENABLED) != 0); }
			set { 
				// Here value is the bool parameter and this.value is the stored byte. Clearing
				// uses the complement 0xFB, which needs unchecked because ~ on the constant yields
				// a negative int.
				if (value) 
					this.value |= CTO_TO_ENABLED; 
				else this.value &= unchecked((byte)~CTO_TO_ENABLED);
			}
		}
		public TO_PERIOD Period 
		{ 
			get { return (TO_PERIOD)(value & CTO_TO_PERIOD_MASK); }
			set { 
				// Clears the two period bits first, then ORs in the new period masked to them;
				// e.g. 0x05 set to period 2 becomes 0x04 and then 0x06, and a period value of 5
				// would store only 1.
				this.value &= unchecked((byte)~CTO_TO_PERIOD_MASK);
				this.value |= (byte)((byte)value & CTO_TO_PERIOD_MASK);
			}
		}
	}
}

/*
 * Defines byte-packed records for device settings: a service-engineer user, four receipt header
 * lines, tax rates, departments, a department amount limit and adjustment types. Sequential layout
 * with Pack = 1 and fixed ByValTStr lengths makes each record marshal to a fixed byte image.
 * DEPARTMENT_TYPE, DEPARTMENT_NALOG and ADJ_TYPE each wrap one flag byte, with implicit byte
 * conversions and a bool property per bit. The TypeConverter classes turn records and flags into
 * display strings and parse them back. The editable converters rebuild records through
 * CreateInstance from a property-name dictionary, so the record constructors receive whole values
 * rather than single fields.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing.Design;
using System.Drawing;
using System.Globalization;
using System.Runtime.InteropServices;

namespace Lanvarel.alpha400Net
{
	#region Внутренние структуры данных указанной длины

	/// <summary>
	/// CTO_USER структура внутреннего представления пользователя ЦТО
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	[TypeConverter (typeof(CTO_USERConverter))]
	public struct CTO_USER
	{
		/// <summary>
		/// Access-rights byte; the constructor and the Access setter always force bit 0x01 on.
		/// </summary>
		private ACCESS_RIGHT access;
		
		/// <summary>
		/// With ByValTStr the last of the 7 bytes holds the terminating null, so at most 6 password
		/// characters reach the unmanaged image.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=7)]
		private string password;

		private RTC_DATE to_date;
		
		private ToType to_type;
		/// <summary>
		/// Filler that keeps the record at its fixed length; nothing reads it.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=13)]
		private string dummy;

		public CTO_USER(ACCESS_RIGHT access, 
		                string password, 
		                DateTime date,
		                TO_PERIOD to_period,
		                bool enabled)
		{
			// OR with 0x01 keeps the low bit set whatever is passed, e.g. 0x04 becomes 0x05 and
			// 0x01 stays 0x01.
			this.access = (ACCESS_RIGHT)(byte)(0x01 | (byte)access);
			// Only the first character is checked: it must be '0'. An empty string fails on the
			// index and a null string fails on the dereference, before the resource message can be
			// thrown.
			if (password[0] != '0')
				throw new Exception(Properties.Resources.IDS_INVALID_CTO_PASSWORD);
			this.password = password;
			// The date goes through RTC_DATE's Date property, which owns the device date encoding.
			to_date = new RTC_DATE();
			to_date.Date = date;
			to_type = new ToType(enabled, to_period);
			// A struct constructor must assign every field before it returns, so the filler is
			// given an empty string here.
			dummy = "";
		}
		[Editors.PropertyOrder(20)]
		public ACCESS_RIGHT Access
		{
			get { return access; }
			set 
			{
				// Applies the same forced low bit as the constructor, so setting 0x00 stores 0x01.
				access = (ACCESS_RIGHT)(byte)(0x01 | (byte)value);
			}
		}

		
		[DisplayName("Пароль")]
		[Editors.PropertyOrder(30)]
		[Description("Пароль доступа (должен начинаться с 0, 6 символов).")]
		[PasswordPropertyText(true)]
		public string Password
		{
			get { return password; }
			set
			{
				// Same first-character rule as the constructor. A rejected value leaves the stored
				// password unchanged.
				if (value[0] != '0')
					throw new Exception(Properties.Resources.IDS_INVALID_CTO_PASSWORD);
				password = value;
			}
		}
		[DisplayName("Дата ТО")]
		[Editors.PropertyOrder(40)]
		[Description("Дата следующего технического обслуживания. При явной установке можно использовать для увеличения/уменьшения периода до ТО. Автоматически изменяется на установленный период при входе в режим программирования по паролю ЦТО.")]
		public DateTime ToDate
		{
			get { return to_date.Date; }
			set { to_date.Date = value; }
		}
		[TypeConverter(typeof(Editors.BooleanTypeConverter))]
		[DisplayName("Блокировка кассы")]
		[Description("Установка значения приводит к блокировке кассы при наступлении даты следующего ТО.")]
		[Editors.PropertyOrder(10)]
		public bool Enabled
		{
			get { return to_type.Enabled; }
			set { to_type.Enabled = value; }
		}
		[Description("Период автоматической пролонгации даты следующего ТО, при вводе пароля ЦТО.")]
		[DisplayName("Период ТО")]
		[Editors.PropertyOrder(50)]
		public TO_PERIOD Period
		{
			get { return to_type.Period; }
			set { to_type.Period = value; }
		}
		/// <summary>
		/// Returns an empty string, so anything that displays the struct through ToString shows no
		/// text.
		/// </summary>
		public override string ToString()
		{
			return string.Empty;
		}
	}

	/// <summary>
	/// HEADER_LINES: структура используется для хранения заголовка чеков.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	public class HEADER_LINES
	{
		/// <summary>
		/// Each header line takes 37 bytes; because of the null terminator, at most 36 characters
		/// survive marshaling.
		/// </summary>
		public const int OPT_HEADER_LENGTH = 37;
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = OPT_HEADER_LENGTH)]
		private string line1;
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = OPT_HEADER_LENGTH)]
		private string line2;
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = OPT_HEADER_LENGTH)]
		private string line3;
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = OPT_HEADER_LENGTH)]
		private string line4;

		/// <summary>
		/// The four fixed fields are exposed as one collection, ordered line1 to line4.
		/// </summary>
		public StringCollection Value
		{
			get 
			{ 
				// A new collection is built on every read, so editing the returned collection does
				// not change this object; changes must be written back through the setter.
				StringCollection res = new StringCollection();
				res.Add(line1);
				res.Add(line2);
				res.Add(line3);
				res.Add(line4);
				return res;
			}
			set
			{
				StringCollection str = value;
				// A null collection leaves all four lines as they were. A non-null one must hold
				// at least four entries, or the indexer throws. Entries after the fourth are
				// ignored.
				if (str != null)
				{
					line1 = str[0];
					line2 = str[1];
					line3 = str[2];
					line4 = str[3];
				}
			}
		}
	}

	#endregion

	public class NALOGConverter : Editors.PropertySorter
	{
		public override object CreateInstance(ITypeDescriptorContext context, IDictionary propertyValues)
		{
			// Keys must match the NALOG property names. Value is in percent and is converted again
			// by the NALOG constructor.
			return new NALOG((string)propertyValues["Name"], (decimal)propertyValues["Value"], (NALOG_TYPE)propertyValues["Type"]);
		}

		public override bool GetCreateInstanceSupported(ITypeDescriptorContext context) 
		{
			return true;
		}

		public override bool CanConvertTo(ITypeDescriptorContext context, Type sourceType)
		{
			// Only string is reported as a conversion target; the NALOG is rendered as a one-line
			// summary.
			return (sourceType == typeof(string));
		}
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string))
			{
				NALOG t = (NALOG)value;
				EnumTypeConverter cnv = new EnumTypeConverter(t.Type.GetType());
				// For Name "VAT", Value 18 and a type the enum converter renders as T, the result
				// is "VAT (18%) T". Value.ToString() formats with the current culture.
				return t.Name + " (" + t.Value.ToString() + "%) " + (string)cnv.ConvertTo(t.Type, typeof(string));
			}
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}

	/// <summary>
	/// Size = 28 pins the marshaled record length, whatever the managed field sizes add up to.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, Size = 28, CharSet = CharSet.Ansi)]
	[TypeConverter(typeof(NALOGConverter))]
	public struct NALOG 
	{
		/// <summary>
		/// Matches the eight per-tax flags in DEPARTMENT_NALOG.
		/// </summary>
		public const int OPT_MAX_NALOG_COUNT = 8;

		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=11)]
		private string mnem;
		private bcd_float proc;
		private bcd_float factor;
		private byte nalog_type;

		public NALOG(string Name, decimal proc, NALOG_TYPE type)
		{
			this.mnem = Name;
			// The BCD fields are set to null first because a struct constructor cannot call the
			// Value setter until every field has been assigned. Value then replaces both.
			this.proc = null;
			this.factor = null;
			nalog_type = (byte)type;
			Value = proc;
		}
		/// <summary>
		/// Takes a rate as a fraction r and returns r/(1+r), the share of tax inside an amount that
		/// already includes it. For r = 0.18 that is 0.18/1.18 ≈ 0.152542. r = -1 throws
		/// DivideByZeroException.
		/// </summary>
		private static decimal GetFactor(decimal proc)
		{
			return proc / (proc + 1);
		}
		[Description("Наименование налоговой ставки.")]
		[DisplayName("Наименование")]
		[Editors.PropertyOrder(10)]
		public string Name
		{
			get { return mnem; }
			set { mnem = value; }
		}

		[Editors.PropertyOrder(20)]
		[Description("Значение налоговой ставки.")]
		[DisplayName("Ставка")]
		public decimal Value
		{
			// proc holds the rate as a fraction, so it is scaled back to percent and rounded to 2
			// places: stored 0.18 reads as 18.00.
			get { return Math.Round(proc.ToDecimal() * 100m, 2);}
			set 
			{ 
				// The percent is divided by 100 before storing. Setting 18 stores proc from 0.18
				// with precision argument 4, and factor from GetFactor(0.18) with argument 6.
				// Setting 0 gives a factor of 0.
				proc = new bcd_float(value / 100, 4);
				factor = new bcd_float(GetFactor(value / 100), 6);
			}
		}

		[Editors.PropertyOrder(10)]
		[DisplayName("Тип налога")]
		[Description("Включенный/начисляемый налог.")]
		public NALOG_TYPE Type
		{
			get { return (NALOG_TYPE)nalog_type; }
			set { nalog_type = (byte) value; }
		}
	}

	/// <summary>
	/// Содержит статические методы для преобразования
	/// структуры DEPARTMENT
	/// </summary>
	public class DEPARTMENTConverter : Editors.PropertySorter 
	{
		public override object CreateInstance(ITypeDescriptorContext context, IDictionary propertyValues)
		{
			// Keys must match the DEPARTMENT property names. Price and Halo are passed as decimals
			// and re-encoded by the constructor; Halo can throw there.
			return new DEPARTMENT((string)propertyValues["Name"],
				                  (DEPARTMENT_NALOG)propertyValues["Nalogs"],
								  (DEPARTMENT_TYPE)propertyValues["Type"],
								  (decimal)propertyValues["Price"],
								  (decimal)propertyValues["Halo"]);
		}

		public override bool GetCreateInstanceSupported(ITypeDescriptorContext context) 
		{
			return true;
		}

		public override bool CanConvertTo(ITypeDescriptorContext context, Type sourceType)
		{
			return (sourceType == typeof(string));
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, System.Type sourceType)
		{

			if (sourceType == typeof(string))
			{
				return true;
			}
			return base.CanConvertFrom(context, sourceType);
		}


		/// <summary>
		/// A typed string is treated only as a new department name. Nalogs, Price and Halo are
		/// copied from the department currently held by the edited property, and a closed
		/// department is reopened.
		/// </summary>
		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, Object value) 
		{
			if (value.GetType() == typeof(string)) 
			{ 
				string str = (string)value;
				// Needs a context with a PropertyDescriptor and an Instance, because the other
				// fields come from the existing value.
				DEPARTMENT tmp = (DEPARTMENT)context.PropertyDescriptor.GetValue(context.Instance);
				return new DEPARTMENT(str, 
					                  tmp.Nalogs, 
									  tmp.Type.IsClosed ? tmp.Type.Open(): tmp.Type, 
									  tmp.Price, 
									  tmp.Halo);
			}
			return base.ConvertFrom(context, culture, value);
		}

		/// <summary>
		/// A closed department displays as the closed label instead of its name, so the name cannot
		/// be seen while the closed bit is set.
		/// </summary>
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string))
			{
				DEPARTMENT dpt = (DEPARTMENT)value;
				if (dpt.Type.IsClosed == false)
					return dpt.Name;
				else
					return Properties.Resources.IDS_DPT_CLOSED;

			}
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}

	public class DEPARTMENT_TYPE_Converter : TypeConverter
	{
		public override bool CanConvertTo(ITypeDescriptorContext context, Type sourceType)
		{
			if (sourceType == typeof(int) ||
				sourceType == typeof(string))
			{
				return true;
			}
			return base.CanConvertTo(context, sourceType);
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, System.Type sourceType)
		{
			if (sourceType == typeof(int)||
				sourceType == typeof(string))
			{
				return true;
			}
			return base.CanConvertFrom(context, sourceType);
		}

		/// <summary>
		/// Parsing starts from 0 and sets each flag when its resource label appears anywhere in the
		/// string.
		/// </summary>
		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, Object value) 
		{
			DEPARTMENT_TYPE opt = (byte)0;
			if (value.GetType() == typeof(string)) 
			{ 
				string str = (string)value;
				opt.IsClosed = str.Contains(Properties.Resources.IDS_DPT_CLOSED);
				// If both price labels are present, the fixed-price check runs second and wins. If
				// neither is present, the open-price bit stays clear.
				if (str.Contains(Properties.Resources.IDS_DPT_OPEN_PRICE))
					opt.IsOpenPrice = true;
				if (str.Contains(Properties.Resources.IDS_DPT_FIXED_PRICE))
					opt.IsOpenPrice = false;
				opt.IsAuth = str.Contains(Properties.Resources.IDS_DPT_AUTHORIZE);
				opt.IsDocColse = str.Contains(Properties.Resources.IDS_DPT_DOC_CLOSE);
				opt.IsNotNull = str.Contains(Properties.Resources.IDS_DPT_NOT_NULL);
				opt.IsInputX = str.Contains(Properties.Resources.IDS_DPT_INPUT_X);
				return opt;
			}
			else if (value.GetType() == typeof(int))
			{
				// An int is cut to its low byte: 0x121 becomes 0x21.
				opt = (DEPARTMENT_TYPE)(byte)(int)value;
				return opt;
			}
			return base.ConvertFrom(context, culture, value);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			// The cast runs before the destination type is checked, so value must be a
			// DEPARTMENT_TYPE for any target.
			DEPARTMENT_TYPE opt = (DEPARTMENT_TYPE)value;
			if (destinationType == typeof(string))
			{
				string str = string.Empty;
				// A closed type renders as the closed label alone and its other bits are not
				// shown. For 0x21 the output is the closed label, and parsing that string back
				// gives 0x20.
				if (opt.IsClosed == true)
				{
					str = Properties.Resources.IDS_DPT_CLOSED;
				}
				else
				{
					// Exactly one price label always comes first, then the optional labels in
					// fixed order, each followed by a space.
					if (opt.IsOpenPrice == true)
						str = Properties.Resources.IDS_DPT_OPEN_PRICE + " ";
					else
						str = Properties.Resources.IDS_DPT_FIXED_PRICE + " ";
					if (opt.IsAuth == true)
						str = str + Properties.Resources.IDS_DPT_AUTHORIZE + " ";
					if (opt.IsDocColse == true)
						str = str + Properties.Resources.IDS_DPT_DOC_CLOSE + " ";
					if (opt.IsNotNull == true)
						str = str + Properties.Resources.IDS_DPT_NOT_NULL + " ";
					if (opt.IsInputX == true)
						str = str + Properties.Resources.IDS_DPT_INPUT_X + " ";
				}
				return str;
			}
			else if (destinationType == typeof(int))
			{
				return (int)(byte)opt;
			}
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}

	#region DEPARTMENT_TYPE
	/// <summary>
	/// A class wrapping one flag byte. Each implicit conversion from byte creates a new instance,
	/// while the property setters change the instance they are called on.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	[TypeConverter(typeof(DEPARTMENT_TYPE_Converter))]
	[DisplayName("Тип отдела")]
	[Description("Открытый/закрытый, с открытой ценой/с фиксированной ценой, с авторизацией/без авторизации, с запретом нулевых продаж/без запрета нулевых продаж")]
	[Editor(typeof(Editors.DepartmentTypeControlEditor), typeof(UITypeEditor))]
	public class DEPARTMENT_TYPE
	{
		public const byte OPT_DPT_TYPE_CLOSED = 0x20; /* закрытый */
		public const byte OPT_DPT_TYPE_AUTHORIZE = 0x10; /* требуется авторизация */
		public const byte OPT_DPT_TYPE_X = 0x08; /* опция для "X" - отчета */
		public const byte OPT_DPT_TYPE_NOT_NULL = 0x04; /* запрет продаж на 0 */
		public const byte OPT_DPT_TYPE_DOC_CLOSE = 0x02; /* закрытие документа обязательно */
		public const byte OPT_DPT_TYPE_OPEN = 0x01; /* отдел с программированной ценой */
		/// <summary>
		/// A new department defaults to a programmed price with no other flags.
		/// </summary>
		public const byte OPT_DPT_TYPE_DEFAULT = OPT_DPT_TYPE_OPEN;
		public const byte INACTIVE = 0x00; /* без признаков: открытый, с фиксированной ценой */
		private byte value;
		private DEPARTMENT_TYPE(byte value)
		{
			this.value = value;
		}

		/// <summary>
		/// Converting a null DEPARTMENT_TYPE to byte throws NullReferenceException.
		/// </summary>
		public static implicit operator byte(DEPARTMENT_TYPE value)
		{
			return value.value;
		}

		public static implicit operator DEPARTMENT_TYPE(byte value)
		{
			return new DEPARTMENT_TYPE(value);
		}


		/// <summary>
		/// Each flag property reads one bit and its setter sets or clears only that bit; the other
		/// bits are kept.
		/// </summary>
		public bool IsClosed
		{
			get
			{
				return (((value & OPT_DPT_TYPE_CLOSED) != 0));
			}
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_TYPE_CLOSED);
				else
					this.value = (byte)(this.value & (~OPT_DPT_TYPE_CLOSED));
			}
		}
		
		public bool IsAuth
		{
			get
			{
				return (((value & OPT_DPT_TYPE_AUTHORIZE) != 0));
			}
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_TYPE_AUTHORIZE);
				else
					this.value = (byte)(this.value & (~OPT_DPT_TYPE_AUTHORIZE));
			}
		}
		public bool IsDocColse
		{
			get
			{
				return (((value & OPT_DPT_TYPE_DOC_CLOSE) != 0));
			}
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_TYPE_DOC_CLOSE);
				else
					this.value = (byte)(this.value & (~OPT_DPT_TYPE_DOC_CLOSE));
			}
		}
		public bool IsNotNull
		{
			get
			{
				return (((value & OPT_DPT_TYPE_NOT_NULL) != 0));
			}
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_TYPE_NOT_NULL);
				else
					this.value = (byte)(this.value & (~OPT_DPT_TYPE_NOT_NULL));
			}
		}
		public bool IsOpenPrice
		{
			get
			{
				return (((value & OPT_DPT_TYPE_OPEN) != 0));
			}
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_TYPE_OPEN);
				else
					this.value = (byte)(this.value & (~OPT_DPT_TYPE_OPEN));
			}

		}
		public bool IsInputX
		{
			get
			{
				return (((value & OPT_DPT_TYPE_X) != 0));
			}
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_TYPE_X);
				else
					this.value = (byte)(this.value & (~OPT_DPT_TYPE_X));
			}

		}

		/// <summary>
		/// Clears the closed bit on this instance and returns a new wrapper with the result. Any
		/// record that holds this same object also becomes open.
		/// </summary>
		public DEPARTMENT_TYPE Open()
		{
			// The mask is built in an int variable: ~0x20 is -33. Casting that variable to byte
			// wraps it to 0xDF, while casting the constant expression directly would not compile.
			// For 0x21 the result is 0x01.
			int dpt_type_closed_mask = OPT_DPT_TYPE_CLOSED;
			dpt_type_closed_mask = ~dpt_type_closed_mask; 
			return (value &= (byte)dpt_type_closed_mask);
		}
	}
	#endregion
	
	#region DEPARTMENT_NALOG
	public class DEPARTMENT_NALOG_Converter : TypeConverter
	{
		public override bool CanConvertTo(ITypeDescriptorContext context, Type sourceType)
		{
			if (sourceType == typeof(int) ||
				sourceType == typeof(string))
			{
				return true;
			}
			return base.CanConvertTo(context, sourceType);
		}

		public override bool CanConvertFrom(ITypeDescriptorContext context, System.Type sourceType)
		{
			if (sourceType == typeof(int) ||
				sourceType == typeof(string))
			{
				return true;
			}
			return base.CanConvertFrom(context, sourceType);
		}

		/// <summary>
		/// Converts the text shown in the grid back into the tax byte, starting from 0.
		/// </summary>
		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, Object value) 
		{
			DEPARTMENT_NALOG opt = (byte)0;
			if (value.GetType() == typeof(string)) 
			{ 
				string str = (string)value;
				// An empty string and the no-taxes label both mean "no tax applies".
				if (str == string.Empty || str == Properties.Resources.IDS_DPT_NO_NALOGS)
				{
					opt = (byte)0;
				}
				else
				{
					// Each "[n]" marker sets bit n-1: "[1] [3] " gives 0x05. Text without markers
					// also gives 0.
					opt.IsNalog1  = str.Contains("[1]");
					opt.IsNalog2  = str.Contains("[2]");
					opt.IsNalog3  = str.Contains("[3]");
					opt.IsNalog4  = str.Contains("[4]");
					opt.IsNalog5  = str.Contains("[5]");
					opt.IsNalog6  = str.Contains("[6]");
					opt.IsNalog7  = str.Contains("[7]");
					opt.IsNalog8  = str.Contains("[8]");
				}
				return opt;
			}
			else if (value.GetType() == typeof(int))
			{
				// An int is cut to its low byte, as in the department type converter.
				opt = (DEPARTMENT_NALOG)(byte)(int)value;
				return opt;
			}
			return base.ConvertFrom(context, culture, value);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			DEPARTMENT_NALOG opt = (DEPARTMENT_NALOG)value;
			if (destinationType == typeof(string))
			{
				string str = string.Empty;
				// A zero byte renders as the no-taxes label. Otherwise each set bit renders as
				// "[n] " in ascending order, so 0x05 gives "[1] [3] ", which ConvertFrom parses
				// back to 0x05.
				if ((byte)opt == 0)
				{
					str = Properties.Resources.IDS_DPT_NO_NALOGS;
				}
				else
				{
					if (opt.IsNalog1 == true)
						str += "[1] ";
					if (opt.IsNalog2 == true)
						str += "[2] ";
					if (opt.IsNalog3 == true)
						str += "[3] ";
					if (opt.IsNalog4 == true)
						str += "[4] ";
					if (opt.IsNalog5 == true)
						str += "[5] ";
					if (opt.IsNalog6 == true)
						str += "[6] ";
					if (opt.IsNalog7 == true)
						str += "[7] ";
					if (opt.IsNalog8 == true)
						str += "[8] ";
				}
				return str;
			}
			else if (destinationType == typeof(int))
			{
				return (int)(byte)opt;
			}
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}

	/// <summary>
	/// One bit per tax rate: bit n-1 set means tax n is charged in the department. The class holds
	/// a single byte.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	[DisplayName("Налоги")]
	[TypeConverter(typeof(DEPARTMENT_NALOG_Converter))]
	[Editor(typeof(Editors.NalogControlEditor), typeof(UITypeEditor))]
	[Description("Начисляемые налоги.")]
	public class DEPARTMENT_NALOG
	{
		public const byte OPT_DPT_N1 = 0x01;
		public const byte OPT_DPT_N2 = 0x02;
		public const byte OPT_DPT_N3 = 0x04;
		public const byte OPT_DPT_N4 = 0x08;
		public const byte OPT_DPT_N5 = 0x10;
		public const byte OPT_DPT_N6 = 0x20;
		public const byte OPT_DPT_N7 = 0x40;
		public const byte OPT_DPT_N8 = 0x80;
		private byte value;

		private DEPARTMENT_NALOG(byte value)
		{
			this.value = value;
		}
		public static implicit operator byte(DEPARTMENT_NALOG value)
		{
			return value.value;
		}
		public static implicit operator DEPARTMENT_NALOG(byte value)
		{
			return new DEPARTMENT_NALOG(value);
		}

		public bool IsNalog1
		{
			get { return ((value & OPT_DPT_N1) != 0); }
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_N1);
				else
					this.value = (byte)(this.value & (~OPT_DPT_N1));
			}
		}
		public bool IsNalog2
		{
			get { return ((value & OPT_DPT_N2) != 0); }
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_N2);
				else
					this.value = (byte)(this.value & (~OPT_DPT_N2));
			}
		}

		public bool IsNalog3
		{
			get { return ((value & OPT_DPT_N3) != 0); }
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_N3);
				else
					this.value = (byte)(this.value & (~OPT_DPT_N3));
			}
		}
		public bool IsNalog4
		{
			get { return ((value & OPT_DPT_N4) != 0); }
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_N4);
				else
					this.value = (byte)(this.value & (~OPT_DPT_N4));
			}
		}
		public bool IsNalog5
		{
			get { return ((value & OPT_DPT_N5) != 0); }
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_N5);
				else
					this.value = (byte)(this.value & (~OPT_DPT_N5));
			}
		}
		public bool IsNalog6
		{
			get { return ((value & OPT_DPT_N6) != 0); }
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_N6);
				else
					this.value = (byte)(this.value & (~OPT_DPT_N6));
			}
		}
		public bool IsNalog7
		{
			get { return ((value & OPT_DPT_N7) != 0); }
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_N7);
				else
					this.value = (byte)(this.value & (~OPT_DPT_N7));
			}
		}
		public bool IsNalog8
		{
			get { return ((value & OPT_DPT_N8) != 0); }
			set
			{
				if (value == true)
					this.value = (byte)(this.value | OPT_DPT_N8);
				else
					this.value = (byte)(this.value & (~OPT_DPT_N8));
			}
		}
	}
	#endregion

	#region bcd_halo
	/// <summary>
	/// Packs an amount into one byte as a single digit and a power of ten, applied to the amount in
	/// hundredths.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	public class bcd_halo
	{
		private byte value;

		private bcd_halo(decimal value)
		{
			byte exp = 0;
			byte frac = 0;
			bool has_frac = false;


			// The amount is scaled by 100 first, so 50 is processed as 5000.
			value *= 100;
			// Trailing zeros are stripped and counted in exp. The first non-zero digit becomes
			// frac and is subtracted, and a second non-zero digit throws. So 50 → 5000 → exp 3,
			// frac 5. For 15 → 1500, the 5 is taken first, then the 1 throws. Zero skips the loop
			// and packs 0.
			while (value != 0)
			{
				if (value % 10 != 0)
				{
					if (has_frac == true)
					{
						throw new Exception();
					}
					frac = (byte)(value % 10);
					value -= value % 10;
					has_frac = true;
				}
				else
				{
					value /= 10;
					exp++;
				}
			}
			// The digit goes in the high nibble and the exponent in the low nibble (0x53 for 50),
			// then passes through bcd_hex.ToHex before storing.
			this.value = bcd_hex.ToHex((byte)((frac << 4) | exp));
		}

		public static implicit operator decimal(bcd_halo value)
		{
			// Reverses the packing after bcd_hex.ToBcd: digit × 10^exp / 100. For 0x53 that is 5 ×
			// 1000 / 100 = 50.
			byte bcd = bcd_hex.ToBcd(value.value);
			decimal dec = (decimal)(bcd >> 4);
			dec *= (decimal)Math.Pow(10, (bcd & 0x0F));
			dec /= 100;
			return dec;
		}

		public static implicit operator bcd_halo(decimal value)
		{
			return new bcd_halo(value);
		}
	}
	#endregion

	/// <summary>
	/// DEPARTMENT: структура, описывающая отдел.
	/// Параметры: название, налоги, цена (0 - открытая цена, любая цена больше 0 -  фиксированная ), тип отдела, HALO, принадлежность бланку автопечати.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	[TypeConverter(typeof(DEPARTMENTConverter))]
	public struct DEPARTMENT
	{
		/// <summary>
		/// Upper bound on the number of department records.
		/// </summary>
		public const int OPT_MAX_DPT_COUNT = 100;
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
		private string dpt_name;
		private DEPARTMENT_NALOG dpt_nalogs;
		private DEPARTMENT_TYPE dpt_type;
		/// <summary>
		/// Price is kept as bcd_uint with argument 2, and the Price property reads it back with the
		/// same argument.
		/// </summary>
		private bcd_uint dpt_price;
		private bcd_halo dpt_halo;
		/// <summary>
		/// The slip-form index starts at 0 in the constructor and is hidden from the property grid.
		/// </summary>
		private byte dpt_slip_index;

		public DEPARTMENT(string dpt_name, 
						  DEPARTMENT_NALOG dpt_nalogs, 
						  DEPARTMENT_TYPE dpt_type, 
						  decimal dpt_price,
						  decimal dpt_halo)
		{
			this.dpt_name = dpt_name;
			this.dpt_nalogs = dpt_nalogs;
			this.dpt_type = dpt_type;
			this.dpt_price = new bcd_uint(dpt_price, 2);
			// Goes through the bcd_halo packing, so a Halo that is not one significant digit times
			// a power of ten throws here.
			this.dpt_halo = (bcd_halo)dpt_halo;
			dpt_slip_index = 0;
		}

		[DisplayName("Наименование")]
		[Editors.PropertyOrder(10)]
		[Description("Наименование отдела.")]
		public string Name
		{
			get { return dpt_name; }
			set { dpt_name = value; }
		}

		[Editors.PropertyOrder(30)]
		public DEPARTMENT_NALOG Nalogs
		{
			get { return dpt_nalogs; }
			set { dpt_nalogs = value; }
		}

		[Editors.PropertyOrder(40)]
		public DEPARTMENT_TYPE Type
		{
			get { return dpt_type; }
			set { dpt_type = value; }
		}

		[Editors.PropertyOrder(50)]
		[DisplayName("Цена отдела")]
		[Description("Стоимость, пробиваемая в отдел по-умолчанию.")]
		public decimal Price
		{
			get { return dpt_price.ToDecimal(2); }
			set { dpt_price = new bcd_uint(value, 2); }
		}

		[Editors.PropertyOrder(60)]
		[Description("Макисимальная стоимость. Сумма, кратная 10, большую или равную которой нельзя пробить в отдел.")]
		[DisplayName("HALO")]
		public decimal Halo
		{
			// A read rebuilds the decimal from the packed byte, so it returns the normalized
			// value, e.g. 50 rather than 50.00.
			get { return (decimal)dpt_halo; }
			set { dpt_halo = (bcd_halo)value; }
		}
		[Description("Номер бланка подкладной печати (зарезервировано).")]
		[DisplayName("Подкладная печать")]
		[Editors.PropertyOrder(70)]
		[Browsable(false)]
		public byte Slip
		{
			get { return dpt_slip_index; }
			set { dpt_slip_index = value; }
		}
	}


	public class ADJUSTMENTConverter : Editors.PropertySorter
	{
		public override object CreateInstance(ITypeDescriptorContext context, IDictionary propertyValues)
		{
			// Keys must match the Type and Value property names of ADJUSTMENT.
			return new ADJUSTMENT((ADJ_TYPE)propertyValues["Type"],
								  (decimal)propertyValues["Value"]);
		}
		public override bool GetCreateInstanceSupported(ITypeDescriptorContext context) 
		{
			return true;
		}
		public override bool CanConvertTo(ITypeDescriptorContext context, Type sourceType)
		{
			return (sourceType == typeof(string));
		}
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string))
			{
				ADJUSTMENT adj = (ADJUSTMENT)value;
				// ADJ_TYPE.ToString ends with a space, so the number follows it directly, and a
				// "%" is added only for percent types: a percent discount of 5 renders as the
				// discount and percent labels, then "5%".
				return (adj.Type.ToString() + adj.Value.ToString() + (adj.Type.IsPercent ? "%" : ""));
			}
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}

	#region ADJ_TYPE
	/// <summary>
	/// Read-only view of the adjustment flag byte; unlike the department flags, it has no setters.
	/// </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	[Editor(typeof(Editors.AdjustmentControlEditor), typeof(UITypeEditor))]
	[DisplayName("Тип скидки/наценки")]
	[Description("Суммовая/процентная, скидка/наценка, фиксированная/не фиксированная, с авторизацией/без авторизации")]
	public class ADJ_TYPE
	{
		public const byte OPT_DSC_TYPE = 0x01; 
		public const byte OPT_DSC_FIXED = 0x02; 
		public const byte OPT_DSC_PERCENT = 0x04; 
		public const byte OPT_DSC_AUTORIZE = 0x08; 

		private byte value;

		private ADJ_TYPE(byte value)
		{
			this.value = value;
		}
		public static implicit operator byte(ADJ_TYPE value)
		{
			return value.value;
		}
		public static implicit operator ADJ_TYPE(byte value)
		{
			return new ADJ_TYPE(value);
		}
		public bool IsPercent
		{
			get { return ((value & OPT_DSC_PERCENT) != 0); }
		}
		/// <summary>
		/// Bit 0x01 set means a discount and clear means a markup.
		/// </summary>
		public bool IsDiscount
		{
			get { return ((value & OPT_DSC_TYPE) != 0); }
		}
		public bool IsAuth
		{
			get { return ((value & OPT_DSC_AUTORIZE) != 0); }
		}
		public bool IsFixed
		{
			get { return ((value & OPT_DSC_FIXED) != 0); }
		}
		/// <summary>
		/// Always emits one label for discount or markup and one for percent or amount, then the
		/// fixed and authorization labels only when those bits are set. Each label is followed by a
		/// space.
		/// </summary>
		public override string ToString()
		{
			string str = string.Empty;
			if (IsDiscount)
				str += Properties.Resources.IDS_OPT_ADJ_TYPE_DISCOUNT + " ";
			else
				str += Properties.Resources.IDS_OPT_ADJ_TYPE_MARKUP + " ";
			if (IsPercent)
				str += Properties.Resources.IDS_OPT_ADJ_TYPE_PERCENT + " ";
			else
				str += Properties.Resources.IDS_OPT_ADJ_TYPE_AMOUNT + " ";
			if (IsFixed)
				str += Properties.Resources.IDS_OPT_ADJ_TYPE_FIXED + " ";
			if (IsAuth)
				str += Properties.Resources.IDS_OPT_ADJ_TYPE_AUTH + " ";
			return str;
		}
	}
	#endregion
}

using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Soap;

namespace Lanvarel.alpha400Net
{
	#region Options
	/// <summary>
	/// Настройки кассы (блок 8 КБ), показываемые в PropertyGrid. Хранилище — структура версии ПО.
	/// </summary>
	public abstract class Options : INotifyPropertyChanged
	{
		/// <summary> Уровень доступа к группе настроек </summary>
		public enum AccessLevel
		{
			level1 = 1,
			level2 = 2,
			READ_SYS_ADM = level2,
			Super = level2,
			SUPERVISOR = level2,
			level3 = 3,
			READ_SRV_ADM = level3,
			Advanced = level3,
			ADMIN = level3
		}

		[AttributeUsage(AttributeTargets.Property)]
		public sealed class AccessLevelAttribute : Attribute
		{
			public AccessLevelAttribute(AccessLevel level)
			{
				Level = level;
			}

			public AccessLevel Level { get; private set; }
		}

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary> Структура настроек в том виде, в каком она пишется в кассу </summary>
		public abstract object GetStorage();

		[Browsable(false)]
		public virtual USER[] Users { get; set; }

		[Browsable(false)]
		public virtual CTO_USER CtoUser { get; set; }

		/// <summary> Сохраняет настройки в файл </summary>
		public virtual void Save(string file_path)
		{
			XmlUtil.ToSoap(GetStorage(), file_path);
		}

		/// <summary>
		/// Завершает восстановление из файла: пароль ЦТО восстановленных настроек заменяется паролем,
		/// по которому открыта касса, чтобы после записи касса была доступна по нему.
		/// </summary>
		public virtual void Restore(string file_path, string password)
		{
			if (!string.IsNullOrEmpty(password))
			{
				CTO_USER cto = CtoUser;
				cto.Password = password;
				CtoUser = cto;
			}
		}

		protected void NotifyPropertyChanged(string name)
		{
			if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(name));
		}
	}

	/// <summary>
	/// Сопоставляет типы файла настроек типам библиотеки без учета версии сборки.
	/// </summary>
	public class OptionsBinder : SerializationBinder
	{
		public override Type BindToType(string assemblyName, string typeName)
		{
			string name = new AssemblyName(assemblyName).Name;
			foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
				if (assembly.GetName().Name == name)
					return assembly.GetType(typeName, false);
			return null;
		}
	}

	/// <summary> Сериализация настроек в файлы SOAP </summary>
	public static class XmlUtil
	{
		public static void ToSoap(object value, string path)
		{
			using (FileStream fs = File.Create(path))
				new SoapFormatter().Serialize(fs, value);
		}

		public static object SoapToFromFile(string path, SerializationBinder binder)
		{
			using (FileStream fs = File.OpenRead(path))
			{
				SoapFormatter formatter = new SoapFormatter();
				formatter.Binder = binder;
				return formatter.Deserialize(fs);
			}
		}
	}
	#endregion

	#region Data types
	/// <summary> Права доступа пользователя </summary>
	[Flags]
	[TypeConverter(typeof(EnumTypeConverter))]
	public enum ACCESS_RIGHT : byte
	{
		[Description("Нет")]
		NONE = 0x00,
		[Description("Регистрация")]
		REGISTRATION = 0x01,
		[Description("X-отчет")]
		REPORT_X = 0x02,
		[Description("Z-отчет")]
		REPORT_Z = 0x04,
		[Description("Программирование")]
		PROGRAMMING = 0x08,
		[Description("Авторизация")]
		AUTHORIZE = 0x10,
		[Description("Сервис")]
		SERVICE = 0x20
	}

	/// <summary> Период ТО (месяцев) </summary>
	[TypeConverter(typeof(EnumTypeConverter))]
	public enum TO_PERIOD : byte
	{
		[Description("Не задан")]
		NONE = 0,
		[Description("1 месяц")]
		MONTH_1 = 1,
		[Description("2 месяца")]
		MONTH_2 = 2,
		[Description("3 месяца")]
		MONTH_3 = 3
	}

	[TypeConverter(typeof(EnumTypeConverter))]
	public enum NALOG_TYPE : byte
	{
		[Description("Включенный")]
		INCLUDED = 0,
		[Description("Начисляемый")]
		ADDED = 1
	}

	/// <summary> Тип COM-порта кассы: подключенное устройство и четность </summary>
	[Flags]
	[TypeConverter(typeof(EnumTypeConverter))]
	public enum UART_TYPE : byte
	{
		NONE = 0x00,
		SCALES = 0x01,
		SCANER = 0x02,
		DCONNECT = 0x04,
		PARITY_EVEN = 0x10,
		PARITY_ODD = 0x20
	}

	/// <summary> Преобразование упакованного BCD-байта и двоичного значения </summary>
	public static class bcd_hex
	{
		/// <summary> 0x25 -> 25 </summary>
		public static byte ToHex(byte bcd)
		{
			return (byte)((bcd >> 4) * 10 + (bcd & 0x0F));
		}

		/// <summary> 25 -> 0x25 </summary>
		public static byte ToBcd(byte value)
		{
			return (byte)(((value / 10) << 4) | (value % 10));
		}
	}

	/// <summary> Дата часов реального времени: день, месяц, год (BCD) </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public class RTC_DATE
	{
		private byte day;
		private byte month;
		private byte year;

		public DateTime Date
		{
			get
			{
				try
				{
					return new DateTime(2000 + bcd_hex.ToHex(year), bcd_hex.ToHex(month), bcd_hex.ToHex(day));
				}
				catch (ArgumentException)
				{
					return DateTime.MinValue;
				}
			}
			set
			{
				day = bcd_hex.ToBcd((byte)value.Day);
				month = bcd_hex.ToBcd((byte)value.Month);
				year = bcd_hex.ToBcd((byte)(value.Year % 100));
			}
		}
	}

	/// <summary> Целое без знака в BCD, 10 цифр (младшие цифры первыми) </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public class bcd_uint
	{
		public const int SIZE = 5;

		[MarshalAs(UnmanagedType.ByValArray, SizeConst = SIZE)]
		private byte[] value = new byte[SIZE];

		public bcd_uint(int value) : this((decimal)value, 0)
		{
		}

		/// <summary> Хранит value * 10^digits </summary>
		public bcd_uint(decimal value, int digits)
		{
			ulong v = (ulong)Math.Round(Math.Abs(value) * Pow10(digits));
			for (int i = 0; i < SIZE; i++, v /= 100)
				this.value[i] = bcd_hex.ToBcd((byte)(v % 100));
		}

		public decimal ToDecimal(int digits)
		{
			decimal v = 0;
			for (int i = SIZE - 1; i >= 0; i--)
				v = v * 100 + bcd_hex.ToHex(value[i]);
			return v / Pow10(digits);
		}

		internal static decimal Pow10(int digits)
		{
			decimal p = 1;
			for (int i = 0; i < digits; i++) p *= 10;
			return p;
		}
	}

	/// <summary> Число с фиксированной точкой: 7 байт BCD и число знаков после точки </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public class bcd_float
	{
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 7)]
		private byte[] mantissa = new byte[7];
		private byte digits;

		public bcd_float(decimal value, int digits)
		{
			this.digits = (byte)digits;
			ulong v = (ulong)Math.Round(Math.Abs(value) * bcd_uint.Pow10(digits));
			for (int i = 0; i < mantissa.Length; i++, v /= 100)
				mantissa[i] = bcd_hex.ToBcd((byte)(v % 100));
		}

		public decimal ToDecimal()
		{
			decimal v = 0;
			for (int i = mantissa.Length - 1; i >= 0; i--)
				v = v * 100 + bcd_hex.ToHex(mantissa[i]);
			return v / bcd_uint.Pow10(digits);
		}
	}

	/// <summary> Фиксированная скидка/наценка </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	[TypeConverter(typeof(ADJUSTMENTConverter))]
	public struct ADJUSTMENT
	{
		private ADJ_TYPE type;
		private bcd_uint value;

		public ADJUSTMENT(ADJ_TYPE type, decimal value)
		{
			this.type = type;
			this.value = new bcd_uint(value, 2);
		}

		[Editors.PropertyOrder(10)]
		public ADJ_TYPE Type
		{
			get { return type; }
			set { type = value; }
		}

		[Editors.PropertyOrder(20)]
		[DisplayName("Значение")]
		public decimal Value
		{
			get { return value == null ? 0 : value.ToDecimal(2); }
			set { this.value = new bcd_uint(value, 2); }
		}
	}

	/// <summary> Настройка COM-порта кассы </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	[TypeConverter(typeof(ExpandableObjectConverter))]
	public struct UART
	{
		private UART_TYPE type;
		private byte baud;

		[DisplayName("Тип")]
		[Editor(typeof(Editors.UartOptControlEditor), typeof(UITypeEditor))]
		public UART_TYPE Type
		{
			get { return type; }
			set { type = value; }
		}

		[DisplayName("Скорость (x1200)")]
		public byte Baud
		{
			get { return baud; }
			set { baud = value; }
		}
	}

	/// <summary> Вид оплаты </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
	[TypeConverter(typeof(ExpandableObjectConverter))]
	public struct PAY
	{
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 11)]
		private string name;
		private byte flags;

		[DisplayName("Наименование")]
		public string Name
		{
			get { return name; }
			set { name = value; }
		}

		[DisplayName("Разрешена сдача")]
		public bool Change
		{
			get { return (flags & 1) != 0; }
			set { flags = (byte)(value ? flags | 1 : flags & ~1); }
		}
	}
	#endregion
}

/*
 * Holds the device's system switches as one block of 100 bytes, laid out sequentially with 1-byte
 * packing so the class can be marshalled as a flat buffer. Each public property maps to a fixed
 * byte index and bit mask in that block, and reads or writes it through the four protected
 * helpers: GetBool and SetBool for single flags, GetInt and SetInt for small numeric fields. Bytes
 * 1, 12, 20, 25 and 26 each carry more than one flag, so each writer must change only its own mask
 * bits. The highest index any property uses is 29, so the array must hold at least 30 bytes before
 * a property is read or written. The component-model attributes set how each option is labelled,
 * ordered and edited in a property grid.
 */
using System;
using System.ComponentModel;
using Lanvarel.alpha400Net.Editors;
using System.Runtime.InteropServices;

namespace Lanvarel.alpha400Net
{
	/// <summary> Класс системных опций </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	[TypeConverter(typeof(ExpandableObjectToEmptyStringConverter))]
	public class SYSTEM_OPTIONS
	{
		/// <summary>
		///     <para>Число системных переключателей.</para>
		/// </summary>
		public const int OPT_OPTION_COUNT = 100;

		/// <summary>
		/// Marshalled as an in-place run of OPT_OPTION_COUNT unsigned bytes rather than as a
		/// pointer; protected, so subclasses can reach the raw bytes directly.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValArray, ArraySubType = UnmanagedType.U1, SizeConst = OPT_OPTION_COUNT)]
		protected byte[] value;

		/// <summary>
		///     <para>Возвращает массив, в котором хранятся значения системных переключателей.</para>
		/// </summary> 
		public byte[] GetValue()
		{
			// Returns the array reference itself, not a copy, so writes through the result change
			// these options directly and bypass the masks and range checks of the setters.
			return value;
		}

		/// <summary>
		///     <para>Получить значение переключателя</para>
		/// </summary>  
		/// <param name="index">Индекс переключателя</param>
		/// <param name="mask">Маска для выделения значения</param>
		protected bool GetBool(int index, byte mask)
		{
			// True when any bit of the mask is set in the byte; with a multi-bit mask such as 3, a
			// byte of 2 would still give true. Every call below passes a single-bit mask.
			return ((value[index] & mask) != 0);
		}

		/// <summary>
		///     <para>Установить значение переключателя</para>
		/// </summary>  
		/// <param name="index">Индекс переключателя</param>
		/// <param name="mask">Маска для установки значения</param>
		/// <param name="value">Новое значение</param>
		protected void SetBool(int index, byte mask, bool value)
		{
			// Inside this method value is the bool parameter and this.value is the option array.
			// The mask bits are cleared first, and the byte's other flags are left as they are;
			// the complement is computed as an int, hence the cast back to byte. Example: byte
			// 0x03 with mask 0x02 becomes 0x01.
			this.value[index] = (byte)(this.value[index] & ~mask);
			if (value)
			{
				// The bits are set again only for true; e.g. byte 0x01, mask 0x02, true gives
				// 0x03.
				this.value[index] |= mask;
			}
		}

		/// <summary>
		///     <para>Получить значение переключателя</para>
		/// </summary>  
		/// <param name="index">Индекс переключателя</param>
		/// <param name="mask">Маска для выделения значения</param>
		protected int GetInt(int index, byte mask)
		{
			// Returns the masked bits without shifting, so a field must start at bit 0 to read as
			// a plain number; every mask used here (3, 7, 15, 63, 255) does.
			return (value[index] & mask);
		}

		/// <summary>
		///     <para>Установить значение переключателя</para>
		/// </summary>  
		/// <param name="index">Индекс переключателя</param>
		/// <param name="mask">Маска для установки значения</param>
		/// <param name="value">Новое значение</param>
		protected void SetInt(int index, byte mask, int value)
		{
			// Rejects any value with bits outside the mask, negatives included. With mask 7, the
			// value 9 gives 9 & 7 = 1, which is not 9, so it throws; -1 gives 7, which is not -1,
			// so it also throws; 5 passes.
			if (((mask & value) != value))
				throw new Exception();
			// Stores value & mask as the whole byte, so any other bits in that byte end up
			// cleared; with mask 0 only a value of 0 gets here, and the byte becomes 0. Example:
			// mask 7 and value 5 turn a byte of 0x48 into 0x05.
			this.value[index] = !(mask != 0) ? (byte)0 : (byte)(value & mask);
		}

		/// <summary>   
		///     <para>Кол-во знаков после запятой (0-3)</para>
		/// </summary>  
		[DisplayName("Знаков после запятой")]
		[Description("Положение десятичной точки в суммах.")]
		[PropertyOrder(10)]
		public int DecimalDotCount
		{
			get
			{
				// Read-only, from the low two bits of byte 0, so 0 to 3 digits; e.g. a byte of
				// 0x06 gives 2. The other six bits of byte 0 are ignored.
				return (value[0] & 3);
			}
		}
		/// <summary>   
		///     <para>Включены ли налоги в цену</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[PropertyOrder(10)]
		[DisplayName("Налоги")]
		[BooleanYesNo("Включены в цену", "Не включены в цену")]
		[Description("Определяет порядок начисления налогов.")]
		public bool NalogsIncluded
		{
			get
			{
				// Bit 0x01 of byte 1, which it shares with the bit 0x02 used by NalogsEnabled;
				// SetBool leaves each property's bit alone when the other is written.
				return GetBool(1, 1);
			}
			set
			{
				SetBool(1, 1, value);
			}
		}
		/// <summary>   
		///     <para>Облагается ли предприятие налогами</para>
		/// </summary>                        
		// Запрет налогов
		[TypeConverter(typeof(BooleanTypeConverter))]
		[DisplayName("Облагается налогами")]
		[Description("Да - предприятие облагается налогами. Нет - не облагается (выключает начисление налогов).")]
		[PropertyOrder(20)]
		public bool NalogsEnabled
		{
			get
			{
				// Inverted: the stored bit 0x02 of byte 1 marks taxes as switched off, so a set
				// bit reads as false and true is written as a cleared bit.
				return !GetBool(1, 2);
			}
			set
			{
				SetBool(1, 2, !value);
			}
		}
		/// <summary>   
		///     <para>Способ ввода сумм</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[PropertyOrder(30)]
		[DisplayName("Ввод сумм")]
		[BooleanYesNo("В рублях", "В копейках")]
		[Description("Определяет порядок ввода сумм.")]
		public bool InputMode
		{
			get
			{
				return GetBool(10, 1);
			}
			set
			{
				SetBool(10, 1, value);
			}
		}
		/// <summary>   
		///     <para>Межстрочный интервал (pixels)</para>
		/// </summary>                        
		[DisplayName("Межстрочный интервал")]
		[Description("Расстояние в точках между строками.")]
		[PropertyOrder(40)]
		public int InterStringSpacing
		{
			get
			{
				// Low three bits of byte 11, giving 0 to 7 dots; SetInt throws for anything else
				// and rewrites all of byte 11.
				return GetInt(11, 7);
			}
			set
			{
				SetInt(11, 7, value);
			}
		}

		/// <summary>   
		///     <para>Обязательность ввода суммы внесения наличных</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[DisplayName("Ввод наличных от покупателя")]
		[Description("Определяет необходимость ввода суммы от покупателя перед нажатием кнопки Итог/наличные.")]
		[BooleanYesNo("Обязателен", "Не обязателен")]
		[PropertyOrder(50)]
		public bool ForceCustomerPay
		{
			get
			{
				// Byte 12 holds two flags: this one in bit 0x01 and BlockNegativeDrawer in bit
				// 0x02.
				return GetBool(12, 1);
			}
			set
			{
				SetBool(12, 1, value);
			}
		}

		/// <summary>   
		///     <para>Запрет выплаты при дефиците наличных в выручке</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[DisplayName("Отрицательная сумма в ящике")]
		[Description("Если установлено Блокировать, то при получении отрицательной суммы наличных в денежном ящике операция будет блокирована.")]
		[BooleanYesNo("Блокировать", "Не блокировать")]
		[PropertyOrder(60)]
		public bool BlockNegativeDrawer
		{
			get
			{
				return GetBool(12, 2);
			}
			set
			{
				SetBool(12, 2, value);
			}
		}
		/// <summary>   
		///     <para>Обязательность декларации при закрытии смены</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[Description("Определяет необходимость декларирования наличных перед снятием Z-отчета.")]
		[DisplayName("Декларация перед Z-отчетом")]
		[BooleanYesNo("Обязательна", "Не обязательна")]
		[PropertyOrder(70)]
		public bool ForceDeclareOnZ
		{
			get
			{
				return GetBool(15, 1);
			}
			set
			{
				SetBool(15, 1, value);
			}
		}

		/// <summary>   
		///     <para>Обязательность авторизации чека</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[Description("Определяет необходимость авторизации каждого чека.")]
		[BooleanYesNo("Обязательна", "Не обязательна")]
		[DisplayName("Авторизация чека")]
		[PropertyOrder(80)]
		public bool ForceAuthReceipt
		{
			get
			{
				return GetBool(16, 1);
			}
			set
			{
				SetBool(16, 1, value);
			}
		}

		/// <summary>   
		///     <para>Включение часов при простое</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[Description("Если установлено Включить, то через установленный интервал простоя кассы на экран будут выводиться показания часов.")]
		[BooleanYesNo("Включить", "Не включать")]
		[DisplayName("Часы при простое")]
		[PropertyOrder(90)]
		public bool ShowScreenSaver
		{
			get
			{
				return GetBool(17, 1);
			}
			set
			{
				SetBool(17, 1, value);
			}
		}

		/// <summary>   
		///     <para>Печать нулевых значений в Z-отчете</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[Description("Если установлено Не печатать, то значения счетчиков, равные 0.00 не будут выводиться в Z-отчете.")]
		[BooleanYesNo("Печатать", "Не печатать")]
		[DisplayName("Нулевые значения в Z-отчете")]
		[PropertyOrder(100)]
		public bool ShowNULLValZReport
		{
			get
			{
				// Inverted like NalogsEnabled: a set bit 0x01 in byte 19 suppresses zero counters,
				// so it reads as false.
				return !GetBool(19, 1);
			}
			set
			{
				SetBool(19, 1, !value);
			}
		}

		/// <summary>   
		///     <para>Печать отчета по кассирам в Z-отчете</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[Description("Если установлено Включать, то в Z-отчет будет включен отчет по кассирам.")]
		[BooleanYesNo("Включать", "Не включать")]
		[DisplayName("Отчет по кассирам в Z-отчете")]
		[PropertyOrder(110)]
		public bool ShowZReportUsers
		{
			get
			{
				// Byte 20 carries three independent report flags: users in 0x01, departments in
				// 0x02 and the product list in 0x04.
				return GetBool(20, 1);
			}
			set
			{
				SetBool(20, 1, value);
			}
		}
		/// <summary>   
		///     <para>Печать отчета по отделам в Z-отчете</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[Description("Если установлено Включать, то в Z-отчет будет включен отчет по отделам.")]
		[BooleanYesNo("Включать", "Не включать")]
		[DisplayName("Отчет по отделам в Z-отчете")]
		[PropertyOrder(111)]
		public bool ShowZReportDepartments
		{
			get
			{
				return GetBool(20, 2);
			}
			set
			{
				SetBool(20, 2, value);
			}
		}
		/// <summary>   
		///     <para>Печать отчета по Справочнику товаров в Z-отчете</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[Description("Если установлено Включать, то в Z-отчет будет включен отчет по Справочнику товаров.")]
		[BooleanYesNo("Включать", "Не включать")]
		[DisplayName("Отчет по Справочнику товаров в Z-отчете")]
		[PropertyOrder(112)]
		public bool ShowZReportPLU
		{
			get
			{
				return GetBool(20, 4);
			}
			set
			{
				SetBool(20, 4, value);
			}
		}

		/// <summary>   
		///     <para>Печать нижнего трейлера</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[DisplayName("Нижний трейлер")]
		[Description("Определяет печать нижнего трейлера.")]
		[PropertyOrder(120)]
		[BooleanYesNo("Печатать", "Не печатать")]
		public bool ShowTraler
		{
			get
			{
				return GetBool(21, 1);
			}
			set
			{
				SetBool(21, 1, value);
			}
		}

		/// <summary>   
		///     <para>Пользователь по умолчанию</para>
		/// </summary>                        
		[DisplayName("Пользователь по-умолчанию")]
		[Description("Если установлено отличное от нуля значение, то пользователь с этим номером будет регистрироваться без пароля. (0 - вход всех по паролю.)")]
		[PropertyOrder(130)]
		public int DefaultUser
		{
			get
			{
				// Low four bits of byte 22, so 0 to 15; SetInt rejects 16 and above as well as
				// negatives.
				return GetInt(22, 15);
			}
			set
			{
				SetInt(22, 15, value);
			}
		}
		/// <summary>   
		///     <para>Клавиша SHIFT</para>
		/// </summary>                        
		[DisplayName("Клавиша SHIFT")]
		[Description("Код клавиши, которая будет использоваться для перехода к верхнему регистру.")]
		[PropertyOrder(140)]
		public KEYBOARD.SHIFT_KEYS ShiftKey
		{
			get
			{
				// The whole of byte 23 is the key code, cast to SHIFT_KEYS without a check, so a
				// byte that matches no member still comes back as that number.
				return (KEYBOARD.SHIFT_KEYS)GetInt(23, 255);
			}
			set
			{
				// Convert.ToByte yields the enum member's underlying number, e.g. KEY_F0 gives 17;
				// with the full 255 mask, any member passes SetInt.
				SetInt(23, 255, Convert.ToByte(value));
			}
		}

		/// <summary>   
		///     <para>Нулевые чеки</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[BooleanYesNo("Запретить", "Разрешить")]
		[DisplayName("Нулевые чеки")]
		[Description("Определяет возможность оформления нулевых чеков.")]
		[PropertyOrder(150)]
		public bool NULLReceipt
		{
			get
			{
				return GetBool(24, 1);
			}
			set
			{
				SetBool(24, 1, value);
			}
		}
		/// <summary>   
		///     <para>Наличие датчика конца бумаги</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[DisplayName("Датчик конца бумаги")]
		[Description("Отключает или включает датчик конца бумаги.")]
		[BooleanYesNo("Включен", "Отключен")]
		[PropertyOrder(160)]
		public bool PaperEndEnabled
		{
			get
			{
				// Inverted: bit 0x02 of byte 25 set means the paper-end sensor is off.
				return !GetBool(25, 2);
			}
			set
			{
				SetBool(25, 2, !value);
				// Switching the sensor off also clears the polarity bit 0x01 in the same byte, so
				// byte 25 is left with bit 0x02 set and bit 0x01 clear; switching it on does not
				// touch the polarity.
				if (!value) PaperEndPolarity = false;
			}
		}
		/// <summary>   
		///     <para>Тип датчика конца бумаги</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[Description("Определяет полярность датчика конца бумаги (Прямая - механический датчик, Инверсная - оптический датчик).")]
		[DisplayName("Полярность датчика конца бумаги")]
		[BooleanYesNo("Прямая", "Инверсная")]
		[PropertyOrder(170)]
		public bool PaperEndPolarity
		{
			get
			{
				// Shares byte 25 with the enable flag of PaperEndEnabled, but uses bit 0x01.
				return GetBool(25, 1);
			}
			set
			{
				SetBool(25, 1, value);
			}
		}
		/// <summary>   
		///     <para>Печать ЭЖ перед Z-отчетом</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[DisplayName("ЭЖ перед Z-отчетом")]
		[Description("Определяет печать Электронного Журнала ККМ перед печатью Z-отчета.")]
		[BooleanYesNo("Печатать", "Не печатать")]
		[PropertyOrder(180)]
		public bool EJBeforeZReport
		{
			get
			{
				// Byte 26 holds three flags for printing before the Z-report: journal in 0x01,
				// control tape in 0x02 and full/short mode in 0x04.
				return GetBool(26, 1);
			}
			set
			{
				SetBool(26, 1, value);
			}
		}
		/// <summary>   
		///     <para>Печать КЛ из ЭКЛЗ перед Z-отчетом</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[DisplayName("КЛ перед Z-отчетом")]
		[Description("Определяет печать Контрольной Ленты из ЭКЛЗ перед печатью Z-отчета.")]
		[BooleanYesNo("Печатать", "Не печатать")]
		[PropertyOrder(181)]
		public bool EKLZKLBeforeZReport
		{
			get
			{
				return GetBool(26, 2);
			}
			set
			{
				SetBool(26, 2, value);
			}
		}
		/// <summary>   
		///     <para>Печать КЛ перед Z-отчетом полная/сокращенная</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[DisplayName("Полная/Сокращенная КЛ перед Z-отчетом")]
		[Description("Определяет режим печати Электронного Журнала ККМ перед печатью Z-отчета.")]
		[BooleanYesNo("Полная", "Сокращенная")]
		[PropertyOrder(182)]
		public bool EKLZKLShortBeforeZReport
		{
			get
			{
				return GetBool(26, 4);
			}
			set
			{
				SetBool(26, 4, value);
			}
		}
		/// <summary>   
		///     <para>Калибровка часов</para>
		/// </summary>                        
		[DisplayName("Калибровка часов")]
		[PropertyOrder(190)]
		[Description("Значение, которым калибруются часы ККМ.")]
		public int RTCCalibrate
		{
			get
			{
				// Low six bits of byte 27, so 0 to 63.
				return GetInt(27, 63);
			}
			set
			{
				SetInt(27, 63, value);
			}
		}

		/// <summary>   
		///     <para>Печатать Z-отчет по Справочнику товаров</para>
		/// </summary>                        
		[TypeConverter(typeof(BooleanTypeConverter))]
		[DisplayName("Z-отчет по Справочнику товаров")]
		[Description("Определяет формирование Z-отчета по Справочнику товаров.")]
		[BooleanYesNo("Формировать", "Не формировать")]
		[PropertyOrder(200)]
		public bool PLUZReportEnabled
		{
			get
			{
				return GetBool(28, 1);
			}
			set
			{
				SetBool(28, 1, value);
			}
		}

		/// <summary>   
		///     <para>Скорость шины I2C</para>
		/// </summary>                        
		[PropertyOrder(210)]
		[Description("Позволяет изменить скорость шины I2C.")]
		[DisplayName("Скорость шины I2C")]
		public int IICBUSSpeed
		{
			get
			{
				// Low two bits of byte 29, so 0 to 3; this is the highest index any property uses.
				return GetInt(29, 3);
			}
			set
			{
				SetInt(29, 3, value);
			}
		}
	}
}

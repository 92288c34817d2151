using System;
using System.ComponentModel;
using Lanvarel.alpha400Net.Editors;
using System.Runtime.InteropServices;

namespace Lanvarel.alpha400Net
{
	/// <summary> Класс клавиатуры </summary>
	[Serializable]
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	[TypeConverter(typeof(ExpandableObjectToEmptyStringConverter))]
	public class KEYBOARD
	{
		public const int MAX_NUM_KEYS = 55;

		//Описание FN - клавиш
		// FN
		public const byte KEY_FEED = 0x36;		// FEED
		public const byte KEY_MINUS_PROC = 0x2; 	//-%
		public const byte KEY_STORNO = 0x4; 		//СТОРНО
		/// <summary>
		///     <para>Сброс</para>
		/// </summary> 
		public const byte KEY_CLEAR = 0x05; 		//СБРОС
		/// <summary>
		///     <para>Возврат</para>
		/// </summary>      
		public const byte KEY_RET = 0x1; 		//ВОЗВРАТ
		public const byte KEY_PLUS_PROC = 0x3; 	//+%
		/// <summary>
		///     <para>Полное сторно в режиме регистрации</para>
		/// </summary> 
		public const byte KEY_STORNO_ALL = 0x0B; 	//АННУЛИРОВАНИЕ ЧЕКА			
		public const byte KEY_F0 = 0x11; 		//Ф0

		//Цифровая клавиатура
		public const byte KEY_7 = 7;
		public const byte KEY_4 = 8;
		public const byte KEY_1 = 9;
		public const byte KEY_0 = 10;
		public const byte KEY_8 = 13;
		public const byte KEY_5 = 14;
		public const byte KEY_2 = 15;
		public const byte KEY_00 = 16;
		public const byte KEY_9 = 19;
		public const byte KEY_6 = 20;
		public const byte KEY_3 = 21;
		public const byte KEY_DOT = 22;

		/// <summary>
		///     <para>Х (кол-во, вес)</para>
		/// </summary>                                           
		public const byte KEY_X = 0x19; 		//х
		/// <summary>
		///     <para>О4</para>
		/// </summary> 
		public const byte KEY_4_20 = 0x1A; 		//Op4
		/// <summary>
		///     <para>О3</para>
		/// </summary> 
		public const byte KEY_3_19 = 0x1B; 		//Op3
		/// <summary>
		///     <para>О2</para>
		/// </summary> 
		public const byte KEY_2_18 = 0x1C; 		//Op2
		/// <summary>
		///     <para>О1</para>
		/// </summary>                                              
		public const byte KEY_1_17 = 0x1D; 		//Op1

		/// <summary>
		///     <para>Код товара</para>
		/// </summary> 
		public const byte KEY_PLU = 0x1F; 		//КОД
		/// <summary>
		///     <para>О5</para>
		/// </summary> 
		public const byte KEY_8_24 = 0x20; 		//Op5
		/// <summary>
		///     <para>О6</para>
		/// </summary> 
		public const byte KEY_7_23 = 0x21; 		//Op6
		/// <summary>
		///     <para>О7</para>
		/// </summary> 
		public const byte KEY_6_22 = 0x22; 		//Op7
		/// <summary>
		///     <para>О8</para>
		/// </summary> 
		public const byte KEY_5_21 = 0x23; 		//Op8
		/// <summary>
		///     <para>Номер/пароль</para>
		/// </summary>                                             
		public const byte KEY_PASS = 0x25; 		//ПАРОЛЬ
		/// <summary>
		///     <para>ОПЛАТА картой/талоном</para>
		/// </summary> 
		public const byte KEY_CHECK = 0x26; 		//КАРТА
		/// <summary>
		///     <para>ОПЛАТА кредит/др.</para>
		/// </summary> 
		public const byte KEY_CREDIT = 0x27; 		//КРЕДИТ
		/// <summary>
		///     <para>Подитог</para>
		/// </summary> 
		public const byte KEY_SUB_TOTAL = 0x28; 	//ПОД. ИТОГ
		/// <summary>
		///     <para>Итого/наличные</para>
		/// </summary> 
		public const byte KEY_TOTAL = 0x29; 		//НАЛИЧН.
		public const byte KEY_F1 = 0x2B; 		//Ф1
		public const byte KEY_F2 = 0x2C; 		//Ф2
		public const byte KEY_F3 = 0x2D; 		//Ф3
		public const byte KEY_F4 = 0x2E; 		//Ф4

		public const byte KEY_ERROR = 0xFF;

		/// <summary>
		///     <para>Возвращает код функциональной клавиши Oтдел</para>
		/// </summary> 
		/// <param name="x">Номер отдела</param>
		public static byte KKM_DPT_F(int x) { return (byte)(101 + x - 1); }
		/// <summary>
		///     <para>Определяет, является ли аргумент кодом Oтдела</para>
		/// </summary>  
		/// <param name="x">Код клавиши</param>
		public static bool KKM_IS_DPT(byte x) { return x >= 101 && x < 101 + 100; }
		/// <summary>
		///     <para>Возвращает индекс Oтдела</para>
		/// </summary> 
		/// <param name="f">Код клавиши</param>
		public static int KKM_DPT_INDEX(byte f) { return f - 101 + 1; }
		/// <summary>
		///     <para>Возвращает код функциональной клавиши платежа (1-6)</para>
		/// </summary> 
		/// <param name="index">Номер клавиши (1-6)</param>
		public static byte KKM_PAY_F(int index) { return (byte)(201 + index - 1); }
		/// <summary>
		///     <para>Определяет, является ли аргумент кодом функциональной клавиши платежа</para>
		/// </summary>  
		/// <param name="key">Код клавиши</param>
		public static bool KKM_IS_PAY(byte key) { return key >= 201 && key < 207; }
		/// <summary>
		///     <para>Возвращает индекс функциональной клавиши платежа (1-6)</para>
		/// </summary> 
		/// <param name="key">Код клавиши</param>
		public static int KKM_PAY_INDEX(byte key) { return key - 201 + 1; }
		/// <summary>
		///     <para>Возвращает код функциональной клавиши скидки/надбавки</para>
		/// </summary> 
		/// <param name="index">Номер клавиши</param>
		/// <param name="adj_base">Базовый код группы</param>
		public static byte KKM_DSC_F(byte index, byte adj_base) { return (byte)(adj_base + index - 1); }
		/// <summary>
		///     <para>Определяет, является ли аргумент кодом функциональной клавиши скидки/надбавки</para>
		/// </summary>  
		/// <param name="key">Код клавиши</param>
		/// <param name="adj_base">Базовый код группы</param>
		public static bool KKM_IS_DSC(byte key, byte adj_base) { return key >= adj_base && key < adj_base + 8; }
		/// <summary>
		///     <para>Возвращает индекс функциональной клавиши скидки/надбавки</para>
		/// </summary> 
		/// <param name="key">Код клавиши</param>
		/// <param name="adj_base">Базовый код группы</param>
		public static int KKM_DSC_INDEX(byte key, byte adj_base) { return key - adj_base + 1; }


		#region KKM_FUNC_CODES
		public const byte KKM_F_X = 25;

		/// <summary>
		///     <para>Номер/пароль</para>
		/// </summary>
		public const byte KKM_F_PSW = 37;
		public const byte KKM_F_TTL = 41;
		public const byte KKM_F_STL = 64;
		/// <summary>
		///     <para>Внесение наличных</para>
		/// </summary>
		public const byte KKM_F_INM = 65;
		/// <summary>
		///     <para>Выплата</para>
		/// </summary>
		public const byte KKM_F_OUT = 66;
		/// <summary>
		///     <para>Декларация наличных</para>
		/// </summary>
		public const byte KKM_F_DCL = 67;
		public const byte KKM_F_STR = 68;
		public const byte KKM_F_STA = 69;
		public const byte KKM_F_BCK = 70;
		public const byte KKM_F_BUY = 71;
		public const byte KKM_F_PLU = 72;
		public const byte KKM_F_ENT = 73;
		public const byte KKM_F_TMR = 74;
		public const byte KKM_F_CPY = 75;
		public const byte KKM_F_DPN = 100;
		/// <summary>
		///     <para>Первый код функции отдела</para>
		/// </summary>
		public const byte KKM_F_DPT = 101;
		/// <summary>
		///     <para>Первый код функции платежа</para>
		/// </summary>
		public const byte KKM_F_PAY = 201;

		/// <summary>
		///     <para>Скидка / надбавка</para>
		/// </summary>
		public const byte KKM_F_DSC = 211;
		public const byte KKM_F_DSC_INM = 221;
		public const byte KKM_F_DSC_OUT = 231;

		public const byte KKM_F_FF = 255;

		/// <summary>
		///     <para>Отсутствие команды</para>
		/// </summary>
		public const byte KKM_F_0 = 0;
		#endregion



		[MarshalAs(UnmanagedType.ByValArray, ArraySubType = UnmanagedType.U1, SizeConst = MAX_NUM_KEYS)]
		byte[] key_codes;			// Коды обычных клавиш
		[MarshalAs(UnmanagedType.ByValArray, ArraySubType = UnmanagedType.U1, SizeConst = MAX_NUM_KEYS)]
		byte[] key_codes_shift;		// Коды клавиш со включенным SHIFT

		/// <summary>
		///     <para>Считать функцию из настроек указанной клавиши</para>
		/// </summary>  
		/// <param name="key">Код клавиши</param>
		public byte GetFuncByKey(byte key) { return key_codes[key]; }
		/// <summary>
		///     <para>Считать функцию из настроек указанной клавиши со SHIFT</para>
		/// </summary>  
		/// <param name="key">Код клавиши</param>
		public byte GetFuncByShiftKey(byte key) { return key_codes_shift[key]; }
		/// <summary>
		///     <para>Записать функцию в настройки указанной клавиши</para>
		/// </summary>  
		/// <param name="func">Код функции</param>
		/// <param name="key">Код клавиши</param>
		public void SetFuncToKey(byte func, byte key) { key_codes[key] = func; }
		/// <summary>
		///     <para>Записать функцию в настройки указанной клавиши со SHIFT</para>
		/// </summary>  
		/// <param name="func">Код функции</param>
		/// <param name="key">Код клавиши</param>
		public void SetFuncToShiftKey(byte func, byte key) { key_codes_shift[key] = func; }

		/// <summary> Список доступных для клавиши SHIFT кодов </summary>
		[TypeConverter(typeof(EnumTypeConverter))]
		public enum SHIFT_KEYS : byte
		{
			[Description("-%/внесение")]
			KEY_MINUS_PROC = 2,
			[Description("СТОРНО")]
			KEY_STORNO = 4,
			[Description("ВОЗВРАТ")]
			KEY_RET = 1,
			[Description("+%/выплата")]
			KEY_PLUS_PROC = 3,
			[Description("Полное сторно")]
			KEY_STORNO_ALL = 11,
			[Description("Ф0")]
			KEY_F0 = 17,
			[Description("Х(кол-во, вес)")]
			KEY_X = 25,
			[Description("О4")]
			KEY_4_20 = 26,
			[Description("О3")]
			KEY_3_19 = 27,
			[Description("О2")]
			KEY_2_18 = 28,
			[Description("О1")]
			KEY_1_17 = 29,
			[Description("Код товара")]
			KEY_PLU = 31,
			[Description("О5")]
			KEY_8_24 = 32,
			[Description("О6")]
			KEY_7_23 = 33,
			[Description("О7")]
			KEY_6_22 = 34,
			[Description("О8")]
			KEY_5_21 = 35,
			[Description("Номер/пароль")]
			KEY_PASS = 37,
			[Description("ОПЛАТА картой/талоном")]
			KEY_CHECK = 38,
			[Description("ОПЛАТА кредит/др.")]
			KEY_CREDIT = 39,
			[Description("Подитог")]
			KEY_SUB_TOTAL = 40,
			[Description("Итого/наличные")]
			KEY_TOTAL = 41,
			[Description("Ф1")]
			KEY_F1 = 43,
			[Description("Ф2")]
			KEY_F2 = 44,
			[Description("Ф3")]
			KEY_F3 = 45,
			[Description("Ф4")]
			KEY_F4 = 46,
			[Description("Не установлено")]
			KEY_0 = 0

		}
	}
}

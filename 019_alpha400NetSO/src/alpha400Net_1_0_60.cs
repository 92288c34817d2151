/*
 * Extends the earlier service object with an options layout whose system options add a
 * refund-authorisation flag, and reads and writes that layout to the device. GetOptions sends a
 * read command sized by the marshalled size of OptionsStorage_1_0_60, unmarshals the reply into
 * that struct and wraps it in OptionsBase_1_0_60. The wrapper's properties edit the struct held in
 * its private field and raise change notifications. SetOptions sends whatever GetStorage returns
 * with a write command of the same length. Restore loads a SOAP file and upgrades older storage
 * layouts to the current one through implicit conversions.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Resources;
using System.Runtime.InteropServices;

using ListViewItem = System.Windows.Forms.ListViewItem;
using ComboBox = System.Windows.Forms.ComboBox;
using Keys = System.Windows.Forms.Keys;
using Control = System.Windows.Forms.Control;

using Lanvarel.alpha400Net;
using static Lanvarel.alpha400Net.EcrDevice;
using Lanvarel.alpha400Net.Devices.MS115;
using Lanvarel.alpha400Net.Editors;

namespace alpha400NetSO
{
    /// <summary>
    /// Служебный обьект ККМ alpha400, в полном объеме (с ФЗ54).
    /// </summary>
    [ServiceObject("Alpha-400K Service Object", "1.0.060")]
    [HardwareId(@"HID\Vid_0c70&Pid_0000&Rev_0100")]
    public class alpha400Net_1_0_60 : alpha400Net_1_0_58
    {
        /// <summary>
        /// Служебный класс для хранения и конвертирования опции ЕДИ из xml.
        /// </summary>
        [Serializable, StructLayout(LayoutKind.Sequential, Pack = 1)]
        [TypeConverter(typeof(ExpandableObjectToEmptyStringConverter))]
        public class SYSTEM_OPTIONS_1_0_60 : SYSTEM_OPTIONS_1_0_43
        {
            /// <summary>
            /// Every conversion from older storage goes through this constructor, so the refund
            /// flag starts as false whatever the older options held at that position.
            /// </summary>
            public SYSTEM_OPTIONS_1_0_60(SYSTEM_OPTIONS system_options) : base(system_options) { AutorizeRefund = false; }

            /// <summary>
            /// The getter and setter pass the same pair of arguments to GetBool and SetBool, so
            /// both must be changed together. Because the property is declared with new rather than
            /// override, a caller that holds the object as a base type reaches the inherited member
            /// instead of this one.
            /// </summary>
            [PropertyOrder(280)]
            [DisplayName("Авторизация документов возврата")]
            [Description("Если установлена, то документы возврата должны быть авторизованы пользователем, имеющим права авторизации.")]
            [TypeConverter(typeof(BooleanTypeConverter)), BooleanYesNo("Да", "Нет")]
            public new bool AutorizeRefund { get { return GetBool(37, 1); } set { SetBool(37, 1, value); } }

        }

        /// <summary>
        /// Служебный класс для сериализации опций ЕДИ из xml.
        /// </summary>
        [Serializable, StructLayout(LayoutKind.Sequential, Pack = 1, Size = 8192)]
        public struct OptionsStorage_1_0_60
        {
            /// <summary>
            /// Sequential layout with Pack = 1 places the fields in declaration order without
            /// padding, and Size = 8192 makes Marshal.SizeOf report at least 8192 bytes. The device
            /// command length is taken from this size, so reordering or resizing a field shifts
            /// every later field in the transferred block.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 9, ArraySubType = UnmanagedType.U1)]
            public byte[] system_data;
            public KEYBOARD keyboard;
            /// <summary>
            /// Declared as the 1.0.60 options type, which adds the refund flag to what the property
            /// grid shows.
            /// </summary>
            public SYSTEM_OPTIONS_1_0_60 system_options;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public USER[] users;
            public CTO_USER cto_user;
            public HEADER_LINES header_lines;
            public HEADER_LINES trailer_lines;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public NALOG[] nalogs;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 100)]
            public DEPARTMENT[] departments;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
            public ADJUSTMENT[] adjustments;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
            public UART[] uarts;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
            public PAY[] pays;
            /// <summary>
            /// The default copies of keyboard, system options, users and CTO user follow the
            /// working copies, and their order is part of the byte layout.
            /// </summary>
            public KEYBOARD keyboard_default;
            /// <summary>
            /// Unlike system_options, the default block keeps the plain SYSTEM_OPTIONS type, so the
            /// refund flag is not exposed through the defaults.
            /// </summary>
            public SYSTEM_OPTIONS system_options_default;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public USER[] users_default;
            public CTO_USER cto_user_default;


            /// <summary>
            /// Converts 1.0.35 storage by copying each field into the new struct. Array fields are
            /// assigned by reference, so the source and the result share the same array instances.
            /// Only system_options is rebuilt, through the constructor that clears the refund flag.
            /// </summary>
            public static implicit operator alpha400Net_1_0_60.OptionsStorage_1_0_60(alpha400Net_1_0_35.OptionsStorage storage)
            {
                // The initializer sets all sixteen fields of the struct, so none keeps its default
                // value after conversion.
                alpha400Net_1_0_60.OptionsStorage_1_0_60 tmp = new alpha400Net_1_0_60.OptionsStorage_1_0_60
                {
                    adjustments = storage.adjustments,
                    cto_user = storage.cto_user,
                    cto_user_default = storage.cto_user_default,
                    departments = storage.departments,
                    header_lines = storage.header_lines,
                    keyboard = storage.keyboard,
                    keyboard_default = storage.keyboard_default,
                    nalogs = storage.nalogs,
                    pays = storage.pays,
                    system_data = storage.system_data,
                    system_options = new alpha400Net_1_0_60.SYSTEM_OPTIONS_1_0_60(storage.system_options),
                    system_options_default = storage.system_options_default,
                    trailer_lines = storage.trailer_lines,
                    uarts = storage.uarts,
                    users = storage.users,
                    users_default = storage.users_default
                };
                return (tmp);
            }

            /// <summary>
            /// Same field-by-field conversion for 1.0.43 storage. Restore also reaches this
            /// operator for 1.0.42 files, after first casting them to the 1.0.43 type.
            /// </summary>
            public static implicit operator alpha400Net_1_0_60.OptionsStorage_1_0_60(alpha400Net_1_0_43.OptionsStorage_1_0_43 storage)
            {
                alpha400Net_1_0_60.OptionsStorage_1_0_60 tmp = new alpha400Net_1_0_60.OptionsStorage_1_0_60
                {
                    adjustments = storage.adjustments,
                    cto_user = storage.cto_user,
                    cto_user_default = storage.cto_user_default,
                    departments = storage.departments,
                    header_lines = storage.header_lines,
                    keyboard = storage.keyboard,
                    keyboard_default = storage.keyboard_default,
                    nalogs = storage.nalogs,
                    pays = storage.pays,
                    system_data = storage.system_data,
                    system_options = new alpha400Net_1_0_60.SYSTEM_OPTIONS_1_0_60(storage.system_options),
                    system_options_default = storage.system_options_default,
                    trailer_lines = storage.trailer_lines,
                    uarts = storage.uarts,
                    users = storage.users,
                    users_default = storage.users_default
                };
                return (tmp);
            }

        }

        /// <summary>
        /// Служебный класс для хранения и конвертирования опций ЕДИ из xml.
        /// </summary>
        public class OptionsBase_1_0_60 : Options
        {

            /// <summary>
            /// Every property getter and setter below reads or writes this single struct, and
            /// GetStorage hands it out for saving and for writing to the device.
            /// </summary>
            private OptionsStorage_1_0_60 storage;

            /// <summary>
            /// The struct is stored by value, but its arrays and reference-type fields still point
            /// to the caller's instances.
            /// </summary>
            public OptionsBase_1_0_60(OptionsStorage_1_0_60 storage) { this.storage = storage; }

            /// <summary>
            /// Returning the struct as Object boxes a copy, so later edits through the properties
            /// do not change an object that has already been returned.
            /// </summary>
            public override Object GetStorage() { return (storage); }

            [Description("Редактирование системных опций ККМ.")]
            [DisplayName("10. Системные опции")]
            [PropertyOrder(100)]
            [Options.AccessLevel(Options.AccessLevel.level2)]
            public SYSTEM_OPTIONS_1_0_60 SystemOptions { get { return (storage.system_options); } set { storage.system_options = value; NotifyPropertyChanged("SystemOptions"); } }

            [Description("Программирование функций клавиатуры.")]
            [DisplayName("11. Клавиатура")]
            [PropertyOrder(110)]
            [Editor(typeof(KeyboardEditor), typeof(System.Drawing.Design.UITypeEditor)), TypeConverter(typeof(ObjectToEmptyStringConverter))]
            [Options.AccessLevel(Options.AccessLevel.level3)]
            public KEYBOARD Keyboard { get { return (storage.keyboard); } set { storage.keyboard = value; NotifyPropertyChanged("Keyboard"); } }

            /// <summary>
            /// Users and CtoUser override members of Options, so code that holds only the base type
            /// still reads them from this storage.
            /// </summary>
            [Description("Редактирование свойств пользователей ККМ.")]
            [DisplayName("2. Пользователи")]
            [PropertyOrder(20), Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor)), TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Options.AccessLevel(Options.AccessLevel.level2)]
            public override USER[] Users { get { return (storage.users); } set { storage.users = value; NotifyPropertyChanged("Users"); } }

            [Description("Редактирование свойств сотрудника ЦТО.")]
            [DisplayName("14. Сотрудник ЦТО")]
            [PropertyOrder(140)]
            [Options.AccessLevel(Options.AccessLevel.level3)]
            public override CTO_USER CtoUser { get { return (storage.cto_user); } set { storage.cto_user = value; NotifyPropertyChanged("CtoUser"); } }

            [Description("Редактирование заголовка.")]
            [DisplayName("8. Заголовок чека")]
            [PropertyOrder(80)]
            [Editor(typeof(HeaderLinesEditor), typeof(System.Drawing.Design.UITypeEditor)), TypeConverter(typeof(ObjectToEmptyStringConverter))]
            [Options.AccessLevel(Options.AccessLevel.level2)]
            public HEADER_LINES Header { get { return (storage.header_lines); } set { storage.header_lines = value; NotifyPropertyChanged("Header"); } }

            /// <summary>
            /// Shares the "8." display prefix with Header, and PropertyOrder 81 places it directly
            /// after Header at 80.
            /// </summary>
            [Description("Редактирование рекламного текста.")]
            [DisplayName("8. Трейлер чека")]
            [PropertyOrder(81)]
            [Editor(typeof(HeaderLinesEditor), typeof(System.Drawing.Design.UITypeEditor)), TypeConverter(typeof(ObjectToEmptyStringConverter))]
            [Options.AccessLevel(Options.AccessLevel.level2)]
            public HEADER_LINES Trailer { get { return (storage.trailer_lines); } set { storage.trailer_lines = value; NotifyPropertyChanged("Trailer"); } }

            [Description("Редактирование налоговых ставок.")]
            [DisplayName("4. Налоги")]
            [PropertyOrder(40)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor)), TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Options.AccessLevel(Options.AccessLevel.level2)]
            public NALOG[] Nalogs { get { return (storage.nalogs); } set { storage.nalogs = value; NotifyPropertyChanged("Nalogs"); } }

            [Description("Редактирование свойств отделов.")]
            [DisplayName("5. Отделы")]
            [PropertyOrder(50)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor)), TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Options.AccessLevel(Options.AccessLevel.level2)]
            public DEPARTMENT[] Departments { get { return (storage.departments); } set { storage.departments = value; NotifyPropertyChanged("Departments"); } }

            [Description("Редактирование фиксированных скидок/наценок.")]
            [DisplayName("3. Скидки/Наценки")]
            [PropertyOrder(30)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor)), TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Options.AccessLevel(Options.AccessLevel.level2)]
            public ADJUSTMENT[] Adjustments { get { return (storage.adjustments); } set { storage.adjustments = value; NotifyPropertyChanged("Adjustments"); } }

            [Description("Редактирование настроек COM портов.")]
            [DisplayName("12. COM-порты")]
            [PropertyOrder(120)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor)), TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Options.AccessLevel(Options.AccessLevel.level3)]
            public UART[] Uarts { get { return (storage.uarts); } set { storage.uarts = value; NotifyPropertyChanged("Uarts"); } }

            [Description("Редактирование типов оплат.")]
            [DisplayName("9. Виды оплат")]
            [PropertyOrder(90)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor)), TypeConverter(typeof(ArrayToEmptyStringConverter))]
            [Options.AccessLevel(Options.AccessLevel.level2)]
            public PAY[] PayTypes { get { return (storage.pays); } set { storage.pays = value; NotifyPropertyChanged("PayTypes"); } }

            /// <summary>
            /// Serializes the current struct as SOAP; Restore recognises files written in this
            /// format and in the older storage formats.
            /// </summary>
            public override void Save(string file_path) { XmlUtil.ToSoap(storage, file_path); }

            /// <summary>
            /// Picks a conversion by the exact runtime type of the deserialized object. For older
            /// types the user is asked first, and answering No leaves storage unchanged.
            /// base.Restore and the change notification run in every branch that does not return
            /// early.
            /// </summary>
            public override void Restore(string file_path, string password)
            {
                object tmp;
                try
                {
                    // Any exception while reading or deserializing shows an error and returns
                    // before storage is touched or base.Restore is called.
                    tmp = XmlUtil.SoapToFromFile(file_path, new GenericOptionsBinder());
                }
                catch
                {
                    MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    return;
                }
                // The comparison uses GetType() ==, so only these exact types match; a subclass of
                // a listed type falls through to the unsupported-version branch.
                if (tmp.GetType() == typeof(alpha400Net_1_0_35.OptionsStorage))
                {
                    if (MessageBox.Show("Загружаемый файл более ранней версии.\nНекоторые поля будут выставлены в значения по-умолчанию.\nПродолжить?", "Предупреждение.", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Warning) == DialogResult.Yes)
                    {
                        // Assignment applies the implicit operator from 1.0.35 storage, which
                        // clears the refund flag.
                        storage = (alpha400Net_1_0_35.OptionsStorage)tmp;
                    }
                }
                else if (tmp.GetType() == typeof(alpha400Net_1_0_42.OptionsStorage_1_0_42))
                {
                    if (MessageBox.Show("Загружаемый файл более ранней версии.\nНекоторые поля будут выставлены в значения по-умолчанию.\nПродолжить?", "Предупреждение.", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Warning) == DialogResult.Yes)
                    {
                        // Two steps: an explicit cast from 1.0.42 to 1.0.43 storage, then the
                        // implicit operator from 1.0.43 to 1.0.60.
                        storage = (alpha400Net_1_0_43.OptionsStorage_1_0_43)(alpha400Net_1_0_42.OptionsStorage_1_0_42)tmp;
                    }
                }
                else if (tmp.GetType() == typeof(alpha400Net_1_0_43.OptionsStorage_1_0_43))
                {
                    if (MessageBox.Show("Загружаемый файл более ранней версии.\nНекоторые поля будут выставлены в значения по-умолчанию.\nПродолжить?", "Предупреждение.", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Warning) == DialogResult.Yes)
                    {
                        storage = (alpha400Net_1_0_43.OptionsStorage_1_0_43)tmp;
                    }
                }
                else if (tmp.GetType() == typeof(alpha400Net_1_0_60.OptionsStorage_1_0_60))
                {
                        // A file of the current layout is taken as is, without a prompt.
                        storage = (OptionsStorage_1_0_60)tmp;
                }
                else
                {
                    // Storage stays unchanged here, but execution still continues to base.Restore
                    // below.
                    MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                }
                base.Restore(file_path, password);
                NotifyPropertyChanged("");
            }
        }

        /// <summary>
        /// Возвращает заводские настройки ККМ.
        /// </summary>
        /// <returns>Настройки.</returns>
        protected override Options GetOptions()
        {
            // The read length is the marshalled struct size cast to ushort. With Size = 8192 that
            // is at least 8192, which fits in ushort's range of 0 to 65535. Request is given
            // typeof(OptionsStorage_1_0_60) for the reply, the result is unboxed into that struct,
            // and IDS_READING_OPTIONS is passed as the text for the operation.
            return (new OptionsBase_1_0_60((OptionsStorage_1_0_60)Request(new EcrCMD_READ(0x07, 0x8000, (ushort)System.Runtime.InteropServices.Marshal.SizeOf(typeof(OptionsStorage_1_0_60))), typeof(OptionsStorage_1_0_60), Resources.IDS_READING_OPTIONS)));
        }

        /// <summary>
        /// Устанавливает настройки ККМ.
        /// </summary>
        /// <param name="options">Настройки.</param>
        protected override void SetOptions(Options options)
        {
            // Uses the same struct size as GetOptions, so the written block matches the layout
            // that was read. The payload is whatever options.GetStorage() returns, which for
            // OptionsBase_1_0_60 is the boxed storage struct.
            this.Request(new EcrCMD_OPTIONS_WRITE((ushort)System.Runtime.InteropServices.Marshal.SizeOf(typeof(OptionsStorage_1_0_60))), options.GetStorage(), Resources.IDS_WRITING_OPTIONS);
        }

        /// <summary>
        /// Тест написания описательного класса. Отображает информационное сообщение.
        /// </summary>
        public override void Test()
        {
            // Shows this class's version string; each later service object overrides Test with its
            // own.
            MessageBox.Show("1.0.60");
        }
    }    
}

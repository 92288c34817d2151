/*
 * Reads and writes the device's options as one fixed-size, byte-packed block and exposes it to a
 * property editor through OptionsBase_1_0_42. GetOptions sends a read sized to
 * OptionsStorage_1_0_42 and wraps the reply; SetOptions sends back the struct returned by
 * Options.GetStorage. SYSTEM_OPTIONS_1_0_42 adds bit-level accessors over the system options value
 * and fills defaults when it is built from another type. Restore loads a SOAP file holding 1.0.35,
 * 1.0.42 or 1.0.43 storage and converts the other two through implicit operators on the storage
 * struct.
 */
using System;
using Lanvarel.alpha400Net;
using static Lanvarel.alpha400Net.EcrDevice;
using Lanvarel.alpha400Net.Editors;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.ComponentModel;

namespace alpha400NetSO
{
    [HardwareId("HID\\Vid_0c70&Pid_0000&Rev_0100"), ServiceObject("Alpha-400K Service Object", "1.0.042")]
    public class alpha400Net_1_0_42 : alpha400Net_1_0_41
    {
        #region Options
        /// <summary>
        /// The cast on Request's result unboxes, so Request must return exactly
        /// OptionsStorage_1_0_42 or an InvalidCastException follows.
        /// </summary>
        protected override Options GetOptions()
        {
            // Marshal.SizeOf yields at least 8192 here because StructLayout sets Size = 8192; if
            // the fields outgrow that, the read length grows with them.
            EcrCMD_READ cmd_read_options = new EcrCMD_READ(0x07, 0x8000, (ushort)Marshal.SizeOf(typeof(OptionsStorage_1_0_42)));
            OptionsStorage_1_0_42 storage = (OptionsStorage_1_0_42)Request(cmd_read_options, typeof(OptionsStorage_1_0_42), Resources.IDS_READING_OPTIONS);
            return new OptionsBase_1_0_42(storage);
        }
        /// <summary>
        /// The write length comes from the same struct, so read and write agree on size. The
        /// payload is whatever options.GetStorage returns; for OptionsBase_1_0_42 that is a boxed
        /// copy of its struct.
        /// </summary>
        protected override void SetOptions(Options options)
        {
            EcrCMD_OPTIONS_WRITE request = new EcrCMD_OPTIONS_WRITE((ushort)Marshal.SizeOf(typeof(OptionsStorage_1_0_42)));
            Request(request, options.GetStorage(), Resources.IDS_WRITING_OPTIONS);
        }
        /// <summary>
        /// Sequential layout with Pack = 1 means field order and field sizes fix every offset, so
        /// inserting, removing or resizing a field shifts all later fields. Each ByValArray field
        /// marshals as a fixed block of SizeConst elements, for example 100 departments and 8
        /// adjustments.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 8192)]
        public struct OptionsStorage_1_0_42
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = (int)9, ArraySubType = UnmanagedType.U1)]
            public byte[] system_data;

            public KEYBOARD keyboard;
            /// <summary>
            /// Only the live system options use the 1.0.42 subclass; system_options_default keeps
            /// the base SYSTEM_OPTIONS type, and both operators copy it without wrapping.
            /// </summary>
            public SYSTEM_OPTIONS_1_0_42 system_options;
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

            public KEYBOARD keyboard_default;
            public SYSTEM_OPTIONS system_options_default;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public USER[] users_default;
            public CTO_USER cto_user_default;

            /// <summary>
            /// Copies each field from a 1.0.35 storage; array fields are assigned by reference, so
            /// the result shares them with the source. Only system_options is rebuilt, through the
            /// SYSTEM_OPTIONS_1_0_42 constructor, which fills 1.0.42 defaults unless the source
            /// object is already that type.
            /// </summary>
            public static implicit operator OptionsStorage_1_0_42(alpha400Net_1_0_35.OptionsStorage storage)
            {
                return new OptionsStorage_1_0_42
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
                    system_options = new SYSTEM_OPTIONS_1_0_42(storage.system_options),
                    system_options_default = storage.system_options_default,
                    trailer_lines = storage.trailer_lines,
                    uarts = storage.uarts,
                    users = storage.users,
                    users_default = storage.users_default
                };
            }
            /// <summary>
            /// Copies only the fields this struct declares, so anything else the 1.0.43 struct
            /// holds is dropped. Whether system_options gets defaults depends on the runtime type
            /// of storage.system_options, which the constructor checks.
            /// </summary>
            public static implicit operator OptionsStorage_1_0_42(alpha400Net_1_0_43.OptionsStorage_1_0_43 storage)
            {
                return new OptionsStorage_1_0_42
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
                    system_options = new SYSTEM_OPTIONS_1_0_42(storage.system_options),
                    system_options_default = storage.system_options_default,
                    trailer_lines = storage.trailer_lines,
                    uarts = storage.uarts,
                    users = storage.users,
                    users_default = storage.users_default
                };
            }
        }

        /// <summary>
        /// Each property reads or writes part of the inherited value through GetBool/SetBool or
        /// GetInt/SetInt, passing the same argument pair in its getter and its setter.
        /// </summary>
        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        [TypeConverter(typeof(ExpandableObjectToEmptyStringConverter))]
        public class SYSTEM_OPTIONS_1_0_42 : SYSTEM_OPTIONS
        {
            /// <summary>
            /// Members are stored as their integer values through GetInt/SetInt, so renumbering
            /// them changes how existing device data and saved files are read.
            /// </summary>
            [TypeConverter(typeof(EnumTypeConverter))]
            public enum SCALES_PROTOCOL
            {
                [Description("Не установлен")]
                ScalesVoid = 0,
                [Description("Протокол МЕРА")]
                ScalesMERA = 1,
                [Description("Протокол МАССА-К (№2)")]
                ScalesMASSA_K = 2
            }
            /// <summary>
            /// Takes the source's value first so every setting it holds carries over. When the
            /// source is not a SYSTEM_OPTIONS_1_0_42, the setters below then overwrite the 1.0.42
            /// settings with defaults, for example PrinterContrast 3 and ScalesProtocol ScalesVoid.
            /// </summary>
            public SYSTEM_OPTIONS_1_0_42(SYSTEM_OPTIONS system_options
)
            {
                this.value = system_options.GetValue();
                // A source that is already 1.0.42 keeps its own values, so converting one 1.0.42
                // storage into another never resets settings.
                if (system_options is SYSTEM_OPTIONS_1_0_42)
                    return;

                // These run after the value copy; placing them before it would let the copied
                // value overwrite them.
                BeepFunctionKeys = true;
                BeepNumericKeys = false;
                BeepVolumme = false;
                PrinterContrast = 3;
                ShowZReportGross = true; // По умолчанию в Z-отчет включается значение ГРОСС
                GrossFromReg = true; // По умолчанию ГРОСС подсчитывается с последней регистрации

                BeepFunctionKeys = true; // по умолчанию бип для функциональных клавиш включен
                BeepNumericKeys = false; // по умолчанию бип для цифровых клавиш выключен
                BeepVolumme = false;
                ScalesProtocol = SCALES_PROTOCOL.ScalesVoid; // по умолчанию протокол весов - не установлен
                AuthorizeTimerAccess = (ACCESS_RIGHT)0x1F;
                DefaultDocType = false;
            }

            [TypeConverter(typeof(BooleanTypeConverter))]
            [DisplayName("Гросс в Z-отчете")]
            [Description("Если установлено Включать, то в Z-отчет будет включен гросс.")]
            [BooleanYesNo("Показывать", "Не показывать")]
            [PropertyOrder(114)]
            public bool ShowZReportGross
            {
                get { return GetBool(20, 8); }
                set { SetBool(20, 8, value); }
            }

            [TypeConverter(typeof(BooleanTypeConverter))]
            [DisplayName("Датчик конца бумаги")]
            [Description("Отключает или включает датчик конца бумаги.")]
            [BooleanYesNo("Включен", "Отключен")]
            [PropertyOrder(160)]
            public bool PaperEndEnabled
            {
                // The stored flag is the negation of the property: PaperEndEnabled = true writes
                // false. The constructor sets no default for it, so it keeps the copied value.
                get { return !GetBool(25, 2); }
                set { SetBool(25, 2, !value); }
            }

            [DisplayName("Контраст принтера")]
            [Description("Позволяет изменить контрастность принтера.")]
            [PropertyOrder(220)]
            public int PrinterContrast
            {
                get { return GetInt(30, 3); }
                set { SetInt(30, 3, value); }
            }

            [TypeConverter(typeof(BooleanTypeConverter))]
            [DisplayName("Подсчет ГРОСС")]
            [Description("Позволяет изменить способ подсчета ГРОСС.")]
            [BooleanYesNo("С последней регистрации", "С фискализации")]
            [PropertyOrder(230)]
            public bool GrossFromReg
            {
                get { return GetBool(31, 1); }
                set { SetBool(31, 1, value); }
            }

            [TypeConverter(typeof(BooleanTypeConverter))]
            [DisplayName("Звуковой сигнал функций")]
            [Description("Включает звуковой сигнал при нажатии на функциональную клавишу.")]
            [BooleanYesNo("Включить", "Выключить")]
            [PropertyOrder(240)]
            public bool BeepFunctionKeys
            {
                // BeepFunctionKeys, BeepNumericKeys and BeepVolumme all pass 32 first and differ
                // only in the second argument (1, 2, 4). Giving two of them the same pair would
                // make them read and write the same setting.
                get { return GetBool(32, 1); }
                set { SetBool(32, 1, value); }
            }

            [TypeConverter(typeof(BooleanTypeConverter))]
            [DisplayName("Звуковой сигнал клавиш")]
            [Description("Включает звуковой сигнал при нажатии на цифровую клавишу.")]
            [BooleanYesNo("Включить", "Выключить")]
            [PropertyOrder(242)]
            public bool BeepNumericKeys
            {
                get { return GetBool(32, 2); }
                set { SetBool(32, 2, value); }
            }

            [TypeConverter(typeof(BooleanTypeConverter))]
            [DisplayName("Громкость звукового сигнала")]
            [Description("Позволяет изменить громкость звукового сигнала.")]
            [BooleanYesNo("Громче", "Тише")]
            [PropertyOrder(243)]
            public bool BeepVolumme
            {
                get { return GetBool(32, 4); }
                set { SetBool(32, 4, value); }
            }

            [DisplayName("Протокол весов")]
            [Description("Позволяет изменить протокол, по которому работают весы.")]
            [PropertyOrder(250)]
            public SCALES_PROTOCOL ScalesProtocol
            {
                // The stored integer is cast straight to SCALES_PROTOCOL, so a number with no
                // named member, such as 3, becomes an unnamed enum value rather than an error.
                get { return (SCALES_PROTOCOL)GetInt(33, 3); }
                set { SetInt(33, 3, (int)value); }
            }

            [DisplayName("Права при корректировке времени")]
            [Description("Устанавливает права доступа, необходимые для корректировки времени в режимах REG1, REG2.")]
            [PropertyOrder(260)]
            public ACCESS_RIGHT AuthorizeTimerAccess
            {
                // The integer is cast to and from ACCESS_RIGHT with no range check.
                get { return (ACCESS_RIGHT)GetInt(34, 63); }
                set { SetInt(34, 63, (int)value); }
            }

            [TypeConverter(typeof(BooleanTypeConverter))]
            [DisplayName("Тип документа по-умолчанию")]
            [Description("Устанавливает тип документа, который оформляется по-умолчанию.")]
            [BooleanYesNo("Предприятию", "Частному лицу")]
            [PropertyOrder(270)]
            public bool DefaultDocType
            {
                get { return GetBool(35, 1); }
                set { SetBool(35, 1, value); }
            }
        }

        /// <summary>
        /// Each property forwards to one storage field and calls NotifyPropertyChanged with its own
        /// name after a write. The component-model attributes set each entry's display name, order,
        /// access level, editor and converter.
        /// </summary>
        public class OptionsBase_1_0_42 : Options
        {
            /// <summary>
            /// Held by value, but its array fields are references. Changes made through an array
            /// returned by a getter, such as Users, alter this storage without a setter call or a
            /// notification.
            /// </summary>
            OptionsStorage_1_0_42 storage;

            public OptionsBase_1_0_42(OptionsStorage_1_0_42 storage)
            {
                this.storage = storage;
            }

            /// <summary>
            /// Goes through the implicit conversion, so older data gets 1.0.42 system-option
            /// defaults.
            /// </summary>
            public OptionsBase_1_0_42(alpha400Net_1_0_35.OptionsStorage storage)
            {
                this.storage = (OptionsStorage_1_0_42)storage;
            }

            /// <summary>
            /// Returning the struct as object boxes a copy, which is what SetOptions sends.
            /// </summary>
            public override object GetStorage() { return storage; }

            [DisplayName("10. Системные опции")]
            [Description("Редактирование системных опций ККМ.")]
            [PropertyOrder(100)]
            [AccessLevel(AccessLevel.Super)]
            public SYSTEM_OPTIONS SystemOptions
            {
                get { return storage.system_options; }
                // The getter hands out the stored SYSTEM_OPTIONS_1_0_42 instance. The setter casts
                // back, so assigning a SYSTEM_OPTIONS that is not that subclass throws
                // InvalidCastException.
                set { storage.system_options = (SYSTEM_OPTIONS_1_0_42)value; NotifyPropertyChanged("SystemOptions"); }
            }

            [DisplayName("11. Клавиатура")]
            [Description("Программирование функций клавиатуры.")]
            [PropertyOrder(110)]
            [AccessLevel(AccessLevel.Advanced)]
            [Editor(typeof(KeyboardEditor), typeof(System.Drawing.Design.UITypeEditor))]
            [TypeConverter(typeof(ObjectToEmptyStringConverter))]
            public KEYBOARD Keyboard
            {
                get { return storage.keyboard; }
                set { storage.keyboard = value; NotifyPropertyChanged("Keyboard"); }
            }


            [DisplayName("2. Пользователи")]
            [Description("Редактирование свойств пользователей ККМ.")]
            [PropertyOrder(20)]
            [AccessLevel(AccessLevel.Super)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public override USER[] Users
            {
                get { return storage.users; }
                set { storage.users = value; NotifyPropertyChanged("Users"); }
            }

            [DisplayName("14. Сотрудник ЦТО")]
            [Description("Редактирование свойств сотрудника ЦТО.")]
            [PropertyOrder(140)]
            [AccessLevel(AccessLevel.Advanced)]
            public override CTO_USER CtoUser
            {
                get { return storage.cto_user; }
                set { storage.cto_user = value; NotifyPropertyChanged("CtoUser"); }
            }

            [DisplayName("8. Заголовок чека")]
            [Description("Редактирование заголовка.")]
            [PropertyOrder(80)]
            [AccessLevel(AccessLevel.Super)]
            [Editor(typeof(HeaderLinesEditor), typeof(System.Drawing.Design.UITypeEditor))]
            [TypeConverter(typeof(ObjectToEmptyStringConverter))]
            public HEADER_LINES Header
            {
                get { return storage.header_lines; }
                set { storage.header_lines = value; NotifyPropertyChanged("Header"); }
            }

            [DisplayName("8. Трейлер чека")]
            [Description("Редактирование рекламного текста.")]
            [PropertyOrder(81)]
            [AccessLevel(AccessLevel.Super)]
            [Editor(typeof(HeaderLinesEditor), typeof(System.Drawing.Design.UITypeEditor))]
            [TypeConverter(typeof(ObjectToEmptyStringConverter))]
            public HEADER_LINES Trailer
            {
                get { return storage.trailer_lines; }
                set { storage.trailer_lines = value; NotifyPropertyChanged("Trailer"); }
            }

            [DisplayName("4. Налоги")]
            [Description("Редактирование налоговых ставок.")]
            [PropertyOrder(40)]
            [AccessLevel(AccessLevel.Super)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public NALOG[] Nalogs
            {
                get { return storage.nalogs; }
                set { storage.nalogs = value; NotifyPropertyChanged("Nalogs"); }
            }

            [DisplayName("5. Отделы")]
            [Description("Редактирование свойств отделов.")]
            [PropertyOrder(50)]
            [AccessLevel(AccessLevel.Super)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public DEPARTMENT[] Departments
            {
                get { return storage.departments; }
                set { storage.departments = value; NotifyPropertyChanged("Departments"); }
            }

            [DisplayName("3. Скидки/Наценки")]
            [Description("Редактирование фиксированных скидок/наценок.")]
            [PropertyOrder(30)]
            [AccessLevel(AccessLevel.Super)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public ADJUSTMENT[] Adjustments
            {
                get { return storage.adjustments; }
                set { storage.adjustments = value; NotifyPropertyChanged("Adjustments"); }
            }

            [DisplayName("12. COM-порты")]
            [Description("Редактирование настроек COM портов.")]
            [PropertyOrder(120)]
            [AccessLevel(AccessLevel.Advanced)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public UART[] Uarts
            {
                get { return storage.uarts; }
                set { storage.uarts = value; NotifyPropertyChanged("Uarts"); }
            }

            [DisplayName("9. Виды оплат")]
            [Description("Редактирование типов оплат.")]
            [PropertyOrder(90)]
            [AccessLevel(AccessLevel.Super)]
            [Editor(typeof(ArrayEditor), typeof(System.Drawing.Design.UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public PAY[] PayTypes
            {
                get { return storage.pays; }
                set { storage.pays = value; NotifyPropertyChanged("PayTypes"); }
            }

            /// <summary>
            /// Serialises the current storage struct to the given path through XmlUtil.ToSoap.
            /// </summary>
            public override void Save(string file_path) { XmlUtil.ToSoap(storage, file_path); }
            /// <summary>
            /// Replaces storage according to the exact type loaded. A 1.0.42 file is taken as is; a
            /// 1.0.35 or 1.0.43 file is converted only after the user answers Yes; anything else
            /// shows an error. base.Restore and a blanket notification then run even when storage
            /// was left unchanged.
            /// </summary>
            public override void Restore(string file_path, string password)
            {
                object storage = null;
                // chk version is supported
                try
                {
                    // GenericOptionsBinder resolves names by simple class name and rejects types
                    // outside its known set, so a file naming any other type fails in this call.
                    storage = XmlUtil.SoapToFromFile(file_path, new GenericOptionsBinder());
                }
                catch
                {
                    // Any deserialisation failure ends here, before base.Restore, so nothing is
                    // changed or notified.
                    MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                // Compared with == on the exact runtime type, so a subclass of a listed storage
                // type falls through to the unsupported branch.
                if (storage.GetType() == typeof(alpha400Net_1_0_35.OptionsStorage))
                {
                    if (MessageBox.Show("Загружаемый файл более ранней версии.\n" +
                            "Некоторые поля будут выставлены в значения по-умолчанию.\n" +
                            "Продолжить?", "Предупреждение.", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
                    {
                        // Unboxes the 1.0.35 struct; the implicit operator then converts it and
                        // fills 1.0.42 system-option defaults when the loaded system options are
                        // not already 1.0.42.
                        this.storage = (alpha400Net_1_0_35.OptionsStorage)storage;
                    }
                }
                else if (storage.GetType() == typeof(OptionsStorage_1_0_42))
                {
                    this.storage = (OptionsStorage_1_0_42)storage;
                }
                else if (storage.GetType() == typeof(alpha400Net_1_0_43.OptionsStorage_1_0_43))
                {
                    if (MessageBox.Show("Загружаемый файл более поздней версии.\n" +
                            "Некоторые поля будут проигнорированы.\n" +
                            "Продолжить?", "Предупреждение.", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) == DialogResult.Yes)
                    {
                        // Unboxes the 1.0.43 struct and converts it, discarding fields this layout
                        // lacks.
                        this.storage = (alpha400Net_1_0_43.OptionsStorage_1_0_43)storage;
                    }
                }
                else
                {
                    MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                // Reached on every path past deserialisation, including declined prompts and
                // unsupported types.
                base.Restore(file_path, password);
                // An empty name is passed instead of a single property, since the whole storage
                // may have been replaced.
                NotifyPropertyChanged("");
            }
        }
        #endregion
        /// <summary>
        /// Shows this class's version text in a message box.
        /// </summary>
        public override void Test()
        {
            MessageBox.Show("1.0.042");
        }
    }
}

/*
 * Adds the 1.0.43 device class, which extends the 1.0.42 class with a scales protocol system
 * option and a matching options layout. GetOptions reads the whole options block from the device
 * in one Request and wraps the returned OptionsStorage_1_0_43 in OptionsBase_1_0_43, whose
 * properties read and replace the fields of that struct for property-grid editing. SetOptions
 * writes the struct from GetStorage back in one request. Save and Restore move the same struct to
 * and from a SOAP file. Restore also accepts 1.0.35 and 1.0.42 files by converting them through
 * the struct's implicit operators, which reset the scales protocol to not set.
 */
using System;
using System.Drawing.Design;
using System.Runtime.InteropServices;
using System.ComponentModel;

using Lanvarel.alpha400Net;
using static Lanvarel.alpha400Net.EcrDevice;
using Lanvarel.alpha400Net.Editors;

namespace alpha400NetSO
{
    #region alpha400Net v1.0.43
    /// <summary>
    /// Registers the class under a hardware id string and the service object version 1.0.043; the
    /// later version classes repeat the same hardware id and change only the version text.
    /// </summary>
    [HardwareId("HID\\Vid_0c70&Pid_0000&Rev_0100")]
    [ServiceObject("Alpha-400K Service Object", "1.0.043")]
    public class alpha400Net_1_0_43 : alpha400Net_1_0_42
    {
        #region Overrides
        /// <summary>
        /// Reads the options block with a read command and passes the response, typed as
        /// OptionsStorage_1_0_43, straight into a new OptionsBase_1_0_43.
        /// </summary>
        protected override Options GetOptions()
        {
            // The length requested is the marshalled size of the storage struct, which its
            // StructLayout Size makes at least 8192 bytes, so the read and the later write always
            // cover the same span; the numeric arguments 7 and 32768 are passed as given.
            return new OptionsBase_1_0_43((OptionsStorage_1_0_43)Request(new EcrCMD_READ((byte)7, (ushort)32768, (ushort)Marshal.SizeOf(typeof(OptionsStorage_1_0_43))), typeof(OptionsStorage_1_0_43), Resources.IDS_READING_OPTIONS));
        }

        /// <summary>
        /// Sends whatever GetStorage returns with a write command sized to the same marshalled
        /// struct size as GetOptions reads, so a changed layout changes both together.
        /// </summary>
        protected override void SetOptions(Options options)
        {
            Request(new EcrCMD_OPTIONS_WRITE((ushort)Marshal.SizeOf(typeof(OptionsStorage_1_0_43))), options.GetStorage(), Resources.IDS_WRITING_OPTIONS);
        }

        /// <summary>
        /// Builds the PLU collection on this device's ReadPage and WritePage methods, so all page
        /// input and output of the collection goes through this object.
        /// </summary>
        protected override PluCollection CreatePluCollection()
        {
            return new PluCollection_1_0_43(new PluCollection_1_0_35.ReadPageDelegate(this.ReadPage), new PluCollection_1_0_35.WritePageDelegate(this.WritePage));
        }
        #endregion

        #region Classes
        /// <summary>
        /// Pack = 1 and sequential layout keep this class at an exact byte layout, since it is a
        /// field of the marshalled storage struct.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        [Serializable]
        [TypeConverter(typeof(ExpandableObjectToEmptyStringConverter))]
        public class SYSTEM_OPTIONS_1_0_43 : SYSTEM_OPTIONS_1_0_42
        {
            /// <summary>
            /// Copies the given system options through the base constructor and then sets the
            /// scales protocol to ScalesVoid, so every instance starts with no protocol set.
            /// </summary>
            public SYSTEM_OPTIONS_1_0_43(Lanvarel.alpha400Net.SYSTEM_OPTIONS system_options):
                base(system_options)
            {
                // This is the only place the protocol gets a value when older storage is
                // converted, so files from earlier versions load with "not set".
                ScalesProtocol = SCALES_PROTOCOL.ScalesVoid;
            }

            [DisplayName("Протокол весов")]
            [PropertyOrder(250)]
            [Description("Позволяет изменить протокол, по которому работают весы.")]
            public SCALES_PROTOCOL ScalesProtocol
            {
                // Reading and writing both go through GetInt and SetInt with the same arguments 33
                // and 3, so changing one requires changing the other; a stored number outside 0 to
                // 3 casts to an enum value with no name.
                get { return (SCALES_PROTOCOL)GetInt(33, 3); }
                set { SetInt(33, 3, (int)value); }
            }

            #region Enums
            /// <summary>
            /// The numeric values are what SetInt stores, so they must not be renumbered without
            /// matching device data.
            /// </summary>
            [TypeConverter(typeof(EnumTypeConverter))]
            public enum SCALES_PROTOCOL
            {
                [Description("Не установлен")] ScalesVoid = 0,
                [Description("Протокол МЕРА")] ScalesMERA = 1,
                [Description("Протокол МАССА-К (№2)")] ScalesMASSA_K = 2,
                [Description("Протокол CAS (AP)")] ScalesCAS_AP = 3
            }
            #endregion
        }

        /// <summary>
        /// Exposes an OptionsStorage_1_0_43 to the property grid: each property returns one field
        /// of the struct, and each setter replaces that field and raises NotifyPropertyChanged with
        /// the property's own name.
        /// </summary>
        public class OptionsBase_1_0_43 : Options
        {
            /// <summary>
            /// A struct held in a field, so the setters below change this copy in place and nothing
            /// else sees the change until GetStorage is called.
            /// </summary>
            private OptionsStorage_1_0_43 storage;
            public OptionsBase_1_0_43(OptionsStorage_1_0_43 storage)
            {
                this.storage = storage;
            }

            /// <summary>
            /// Returns the struct boxed as object, which copies it, so edits made after this call
            /// do not reach the returned value.
            /// </summary>
            public override object GetStorage()
            {
                return storage;
            }

            /// <summary>
            /// DisplayName numbers and PropertyOrder values set where each group shows in the grid,
            /// and AccessLevel limits who may edit it.
            /// </summary>
            [DisplayName("10. Системные опции")]
            [AccessLevel(AccessLevel.SUPERVISOR)]
            [Description("Редактирование системных опций ККМ.")]
            [PropertyOrder(100)]
            public SYSTEM_OPTIONS_1_0_43 SystemOptions
            {
                get 
                {
                    return storage.system_options; 
                }
                set
                {
                    storage.system_options = value;
                    NotifyPropertyChanged("SystemOptions");
                }
            }

            [DisplayName("11. Клавиатура")]
            [AccessLevel(AccessLevel.ADMIN)]
            [Description("Программирование функций клавиатуры.")]
            [PropertyOrder(110)]
            [Editor(typeof(KeyboardEditor), typeof(UITypeEditor))]
            [TypeConverter(typeof(ObjectToEmptyStringConverter))]
            public KEYBOARD Keyboard
            {
                get
                {
                    return storage.keyboard;
                }
                set
                {
                    storage.keyboard = value;
                    NotifyPropertyChanged("Keyboard");
                }
            }

            /// <summary>
            /// Overrides Users from Options so the base class reads and writes users through this
            /// storage.
            /// </summary>
            [DisplayName("2. Пользователи")]
            [AccessLevel(AccessLevel.SUPERVISOR)]
            [Description("Редактирование свойств пользователей ККМ.")]
            [PropertyOrder(20)]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public override USER[] Users
            {
                get
                {
                    return storage.users;
                }
                set
                {
                    storage.users = value;
                    NotifyPropertyChanged("Users");
                }
            }

            /// <summary>
            /// Overrides CtoUser so the base class works on this storage's cto_user field.
            /// </summary>
            [DisplayName("14. Сотрудник ЦТО")]
            [AccessLevel(AccessLevel.ADMIN)]
            [Description("Редактирование свойств сотрудника ЦТО.")]
            [PropertyOrder(140)]
            public override CTO_USER CtoUser
            {
                get
                {
                    return storage.cto_user;
                }
                set
                {
                    storage.cto_user = value;
                    NotifyPropertyChanged("CtoUser");
                }
            }

            /// <summary>
            /// Header and Trailer both show the number 8 and are kept apart by PropertyOrder 80 and
            /// 81.
            /// </summary>
            [DisplayName("8. Заголовок чека")]
            [AccessLevel(AccessLevel.SUPERVISOR)]
            [Description("Редактирование заголовка.")]
            [PropertyOrder(80)]
            [Editor(typeof(HeaderLinesEditor), typeof(UITypeEditor))]
            [TypeConverter(typeof(ObjectToEmptyStringConverter))]
            public HEADER_LINES Header
            {
                get
                {
                    return storage.header_lines;
                }
                set
                {
                    storage.header_lines = value;
                    NotifyPropertyChanged("Header");
                }
            }

            [DisplayName("8. Трейлер чека")]
            [AccessLevel(AccessLevel.SUPERVISOR)]
            [Description("Редактирование рекламного текста.")]
            [PropertyOrder(81)]
            [Editor(typeof(HeaderLinesEditor), typeof(UITypeEditor))]
            [TypeConverter(typeof(ObjectToEmptyStringConverter))]
            public HEADER_LINES Trailer
            {
                get
                {
                    return storage.trailer_lines;
                }
                set
                {
                    storage.trailer_lines = value;
                    NotifyPropertyChanged("Trailer");
                }
            }

            [DisplayName("4. Налоги")]
            [AccessLevel(AccessLevel.SUPERVISOR)]
            [Description("Редактирование налоговых ставок.")]
            [PropertyOrder(40)]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public NALOG[] Nalogs
            {
                get
                {
                    return storage.nalogs;
                }
                set
                {
                    storage.nalogs = value;
                    NotifyPropertyChanged("Nalogs");
                }
            }

            [DisplayName("5. Отделы")]
            [AccessLevel(AccessLevel.SUPERVISOR)]
            [Description("Редактирование свойств отделов.")]
            [PropertyOrder(50)]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public DEPARTMENT[] Departments
            {
                get
                {
                    return storage.departments;
                }
                set
                {
                    storage.departments = value;
                    NotifyPropertyChanged("Departments");
                }
            }

            [DisplayName("3. Скидки/Наценки")]
            [AccessLevel(AccessLevel.SUPERVISOR)]
            [Description("Редактирование фиксированных скидок/наценок.")]
            [PropertyOrder(30)]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public ADJUSTMENT[] Adjustments
            {
                get
                {
                    return storage.adjustments;
                }
                set
                {
                    storage.adjustments = value;
                    NotifyPropertyChanged("Adjustments");
                }
            }

            [DisplayName("12. COM-порты")]
            [AccessLevel(AccessLevel.ADMIN)]
            [Description("Редактирование настроек COM портов.")]
            [PropertyOrder(120)]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public UART[] Uarts
            {
                get { return storage.uarts; }
                set 
                {
                    storage.uarts = value;
                    NotifyPropertyChanged("Uarts");
                }
            }

            [DisplayName("9. Виды оплат")]
            [AccessLevel(AccessLevel.SUPERVISOR)]
            [Description("Редактирование типов оплат.")]
            [PropertyOrder(90)]
            [Editor(typeof(ArrayEditor), typeof(UITypeEditor))]
            [TypeConverter(typeof(ArrayToEmptyStringConverter))]
            public PAY[] PayTypes
            {
                get
                {
                    return storage.pays;
                }
                set
                {
                    storage.pays = value;
                    NotifyPropertyChanged("PayTypes");
                }
            }

            /// <summary>
            /// Writes the whole storage struct to the file as SOAP, including the default fields
            /// that no property shows.
            /// </summary>
            public override void Save(String file_path)
            {
                XmlUtil.ToSoap(storage, file_path);
            }

            /// <summary>
            /// Loads a SOAP file and takes it over as the new storage by its exact type. Older
            /// 1.0.35 and 1.0.42 files are converted after the user agrees, and a 1.0.43 file is
            /// taken as is. Any other type only shows an error.
            /// </summary>
            public override void Restore(string file_path, string password)
            {
                object x;
                // A file that cannot be read as SOAP shows an error and returns before
                // base.Restore, leaving storage unchanged.
                try
                {
                    x = XmlUtil.SoapToFromFile(file_path, new GenericOptionsBinder());
                }
                catch
                {
                    System.Windows.Forms.MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    return;
                }

                // The checks compare exact types, so a subclass of a listed storage type falls to
                // the error branch.
                if (x.GetType() == typeof(alpha400Net_1_0_35.OptionsStorage))
                {
                    // Answering No keeps the current storage; Yes converts through the implicit
                    // operator, which resets the scales protocol.
                    if (System.Windows.Forms.MessageBox.Show("Загружаемый файл более ранней версии.\nНекоторые поля будут выставлены в значения по-умолчанию.\nПродолжить?", "Предупреждение.", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Warning) == System.Windows.Forms.DialogResult.Yes)
                        storage = (alpha400Net_1_0_35.OptionsStorage)x;
                }
                else if (x.GetType() == typeof(OptionsStorage_1_0_42))
                {
                    if (System.Windows.Forms.MessageBox.Show("Загружаемый файл более ранней версии.\nНекоторые поля будут выставлены в значения по-умолчанию.\nПродолжить?", "Предупреждение.", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Warning) == System.Windows.Forms.DialogResult.Yes)
                        storage = (OptionsStorage_1_0_42)x;
                }
                else if (x.GetType() == typeof(OptionsStorage_1_0_43))
                    storage = (OptionsStorage_1_0_43)x;
                else
                    System.Windows.Forms.MessageBox.Show("Версия файла не поддерживается.", "Ошибка.", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);

                // Runs after every branch that does not return early, including a declined
                // conversion and an unsupported type.
                base.Restore(file_path, password);
                NotifyPropertyChanged("");
            }
        }

        /// <summary>
        /// The byte layout the device reads and writes: with Pack = 1 the fields lie end to end in
        /// the order declared, and Size sets the block to at least 8192 bytes. Reordering or
        /// resizing fields moves every later field in the block.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1, Size = 8192)]
        [Serializable]
        public struct OptionsStorage_1_0_43
        {
            #region Fields
            /// <summary>
            /// Each SizeConst fixes how many elements of that array take up room in the marshalled
            /// block.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 9, ArraySubType = UnmanagedType.U1)]
            public byte[] system_data;
            public KEYBOARD keyboard;
            public SYSTEM_OPTIONS_1_0_43 system_options;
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
            /// Default copies that no OptionsBase_1_0_43 property shows, but they are still saved,
            /// written back and carried over by the conversions.
            /// </summary>
            public KEYBOARD keyboard_default;
            public SYSTEM_OPTIONS system_options_default;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
            public USER[] users_default;
            public CTO_USER cto_user_default;
            #endregion

            #region Conversions
            /// <summary>
            /// Builds 1.0.43 storage from 1.0.35 storage field by field. Array and class fields are
            /// copied as references, so the result shares them with the source.
            /// </summary>
            public static implicit operator OptionsStorage_1_0_43(alpha400Net_1_0_35.OptionsStorage storage)
            {
                // ret is a struct local, so every field must be assigned before return; a field
                // added to the struct needs an assignment in both operators or the code will not
                // compile.
                OptionsStorage_1_0_43 ret;
                ret.adjustments = storage.adjustments;
                ret.cto_user = storage.cto_user;
                ret.cto_user_default = storage.cto_user_default;
                ret.departments = storage.departments;
                ret.header_lines = storage.header_lines;
                ret.keyboard = storage.keyboard;
                ret.keyboard_default = storage.keyboard_default;
                ret.nalogs = storage.nalogs;
                ret.pays = storage.pays;
                ret.system_data = storage.system_data;
                // Wrapping in a new SYSTEM_OPTIONS_1_0_43 keeps the older system options and sets
                // ScalesProtocol to ScalesVoid.
                ret.system_options = new SYSTEM_OPTIONS_1_0_43(storage.system_options);
                ret.system_options_default = storage.system_options_default;
                ret.trailer_lines = storage.trailer_lines;
                ret.uarts = storage.uarts;
                ret.users = storage.users;
                ret.users_default = storage.users_default;
                return ret;
            }

            /// <summary>
            /// Same field-by-field copy from 1.0.42 storage, with the same sharing of array and
            /// class references.
            /// </summary>
            public static implicit operator OptionsStorage_1_0_43(OptionsStorage_1_0_42 storage)
            {
                OptionsStorage_1_0_43 ret;
                ret.adjustments = storage.adjustments;
                ret.cto_user = storage.cto_user;
                ret.cto_user_default = storage.cto_user_default;
                ret.departments = storage.departments;
                ret.header_lines = storage.header_lines;
                ret.keyboard = storage.keyboard;
                ret.keyboard_default = storage.keyboard_default;
                ret.nalogs = storage.nalogs;
                ret.pays = storage.pays;
                ret.system_data = storage.system_data;
                // Here too the scales protocol starts as ScalesVoid after conversion.
                ret.system_options = new SYSTEM_OPTIONS_1_0_43(storage.system_options);
                ret.system_options_default = storage.system_options_default;
                ret.trailer_lines = storage.trailer_lines;
                ret.uarts = storage.uarts;
                ret.users = storage.users;
                ret.users_default = storage.users_default;
                return ret;
            }
            #endregion
        }

        /// <summary>
        /// PLU collection for this version. It inherits the 1.0.35 behaviour and passes the page
        /// delegates from CreatePluCollection to the base constructor.
        /// </summary>
        protected class PluCollection_1_0_43 : PluCollection_1_0_35
        {
            public PluCollection_1_0_43(ReadPageDelegate ReadPage, WritePageDelegate WritePage) :
                base(ReadPage, WritePage)
            {
            }

            /// <summary>
            /// Passes the list to the 1.0.35 implementation unchanged.
            /// </summary>
            protected override void SetZReportPageList(System.Collections.Generic.List<RecordsPageDescriptor> pdList)
            {
                base.SetZReportPageList(pdList);
            }
        }
        #endregion

        /// <summary>
        /// Shows this class's version text in a message box.
        /// </summary>
        public override void Test()
        {
            System.Windows.Forms.MessageBox.Show("1.0.43");
        }
    }
    #endregion
}

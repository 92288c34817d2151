/*
 * Exports warehouse data from the GlobalData.WHPro database into a 1C ФайлОбмена XML file on a
 * WinForms timer schedule. It also holds helpers for SFTP transfer and zip archiving, and for
 * creating partners and objects in the warehouse. StartWorking builds three timers. The send timer
 * calls SendDataToERP, which opens one XmlWriter, copies in the exchange rules file and runs the
 * Select methods in a fixed order. Each Select method writes its catalogue objects and fills a
 * DictionaryW that maps a local code to a ready-made <Ссылка Нпп> reference fragment. Later
 * writers, WriteDocument above all, paste those fragments in raw, so every catalogue must be
 * exported before anything that refers to it. LinkNumber numbers every object and reference in one
 * running sequence, and deviceBusy keeps the send and get ticks from overlapping while
 * Application.DoEvents lets other window messages run.
 */
using System;
using System.Data;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using SharpSsh;
using System.Windows.Forms;
using System.Text;
using System.Security.Cryptography;
using System.Collections.Generic;
using Telbebex.Data;
using Telbebex.Nomenclatures;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using Client = JalreTia.Client;
using Zip = Ionic.Zip;

namespace OneSDataExchange81
{
    /// <summary>
    /// All state lives on this one DeviceServer instance and is used from StartWorking, StopWorking
    /// and the WinForms timer ticks, which all run on the thread that owns the timers. The fields
    /// are the hand-off between the Select methods, which fill the lookups, and WriteDocument,
    /// which reads them.
    /// </summary>
    public class OneSDataExchange81 : DeviceServer
    {
        #region Server Type

        /// <summary>
        /// Returned by ToString.
        /// </summary>
        public const string SERVER_TYPE_NAME = "1C v8.1(1.6) Data Exchange";
        /// <summary>
        /// Set to UTF-8 in the constructor; used as the export XmlWriter's encoding and to turn
        /// file text back into bytes in the MD5 helpers.
        /// </summary>
        private Encoding defaultEncoding;
        #endregion

        #region Operations Variables
        private string _Customers;
        private string _POAs;
        private string _Orders;

        private string matchString;
        private double matchValue;

        /// <summary>
        /// Списък с всички файлове, които образуват архив
        /// </summary>
        private List<String> filesList;

        /// <summary>
        /// Операция за заявка
        /// </summary>
        private OrderOperation _orderOperation;

        /// <summary>
        /// Операция за продажба
        /// </summary>
        private SaleOperation _saleOperation;

        /// <summary>
        /// Операция за връщане на стоки
        /// </summary>
        private RefundOperation _refundOperation;

        /// <summary>
        /// Операция за брак
        /// </summary>
        private WasteOperation _wasteOperation;

        /// <summary>
        /// Операция по изписване на стоки
        /// </summary>
        private WriteOffOperation _writeOffOperation;

        /// <summary>
        /// Операция по инвентаризация
        /// </summary>
        private RevisionOperation _revisionOperation;

        /// <summary>
        /// Операция по доставка на стоки
        /// </summary>
        private DeliveryOperation _deliveryOperation;

        /// <summary>
        /// Операция по вътрешен трансфер на стоки
        /// </summary>
        private TransferOperation _transferOperation;

        /// <summary>
        /// Обект за работа с интерфейса без същото да се показва
        /// </summary>
        private WarehouseProOperation _warehouseProOperation;

        #endregion Operations Variables

        #region Variables...

        /// <summary>
        /// Папкa за писане
        /// </summary>
        private string folderToWrite;

        /// <summary>
        /// Папкa за наблюдение
        /// </summary>
        private string folderToWatch;

        /// <summary>
        /// sequenceNumber
        /// </summary>
        private string sequenceNumber;

        /// <summary>
        /// List of actual clients
        /// </summary>
        private List<Client> actualClients;

        /// <summary>
        /// Tag holds a bool. It is false while more send runs are due and true once no more will
        /// run, either after a one-shot run or when sending is set not to start. ThreadTimerTick
        /// stops the server when it turns true.
        /// </summary>
        private Timer SendDataTimer;

        /// <summary>
        /// Tag follows the same false/true rule as SendDataTimer.Tag, driven by StartTypeGetData.
        /// </summary>
        private Timer GetDataTimer;

        /// <summary>
        /// One-second watchdog started in StartWorking; on each tick it checks SendDataTimer.Tag.
        /// </summary>
        private Timer ThreadTimer;

        /// <summary>
        /// Shared by both data ticks and set while a send or get run is in progress. A tick raised
        /// re-entrantly through Application.DoEvents, or by the other timer, sees it and backs off.
        /// </summary>
        private bool deviceBusy;

        /// <summary>
        /// Subfolder name under GlobalExchangeFolder where MakeArchive stores its zips, giving
        /// paths like
        /// &lt;GlobalExchangeFolder&gt;\Archive\&lt;folder&gt;\&lt;sequenceNumber&gt;.zip.
        /// </summary>
        private const string ARCHIVE_DIRECTORY = "Archive";

        private string ArchiveDirectory;

        /// <summary>
        /// Created lazily by CheckSFTP and kept between calls so later transfers reuse the same
        /// session; StopWorking closes it but leaves the object for CheckSFTP to reconnect.
        /// </summary>
        private Sftp sshCp;

        /// <summary>
        /// Raised by zip_SaveProgress on every progress event of a zip save and lowered on
        /// Saving_Completed; WaitForZip polls it.
        /// </summary>
        private bool zipIsWorking;

        /// <summary>
        /// Set in StartWorking when DocumentTypesList contains the localized "CDR" text. In that
        /// mode SelectOperations leaves out OperType 2 and 34 operations whose Acct appears in
        /// ecrreceipts and instead groups them per device into point-of-sale documents.
        /// </summary>
        private bool CDR;
        /// <summary>
        /// Running Нпп counter for every object and reference written to the export. Each writer
        /// does ++LinkNumber first, so after a start the first object gets 1. It is reset only in
        /// StartWorking, so a second send in the same run continues from where the first stopped.
        /// </summary>
        private int LinkNumber;

        /// <summary>
        /// Open only during SendDataToERP. Every Write method of the catalogues writes straight
        /// into it, and WriteDocument appends each finished document to it in one raw write.
        /// </summary>
        private XmlWriter __xmlWriter;

        /// <summary>
        /// Each lookup below maps an exported code, usually Prefix plus a local ID or Code, to the
        /// &lt;Ссылка Нпп=...&gt; fragment that identifies that object in the file. Each starts
        /// with an "" → "" entry, so an empty code yields an empty reference, which
        /// WritePropertyRaw writes as &lt;Пусто/&gt;. DictVAT instead maps to an enumeration value
        /// name, and DictContracts is keyed by partner plus contract id.
        /// </summary>
        private DictionaryW<string, string> DictVAT;
        private DictionaryW<string, string> DictCurrency;
        private DictionaryW<string, string> DictItemGroups;
        private DictionaryW<string, string> DictPartnerGroups;
        private DictionaryW<string, string> DictPartners;
        private DictionaryW<string, string> DictObjects;
        private DictionaryW<string, string> DictItems;
        private DictionaryW<string, string> DictOperations;
        private DictionaryW<string, string> DictMeasures;
        private DictionaryW<string, string> DictVATCalculationMode;
        private DictionaryW<string, string> DictPriceType;
        private DictionaryW<string, string> DictCountry;
        private DictionaryW<string, string> DictFirm;
        private DictionaryW<string, string> DictOtherInOut;
        private DictionaryW<string, string> DictMoneyFlowStates;
        /// <summary>
        /// Reset at the start of each SendDataToERP and filled lazily by GetContract, keyed by
        /// partner code plus contract id.
        /// </summary>
        private DictionaryW<string, string> DictContracts;

        /// <summary>
        /// The application's own Exchange folder, created in the constructor; SendDataToERP reads
        /// ExchangeRules8.1.xml from it.
        /// </summary>
        private string ApplicationExchangeFolder;

        /// <summary>
        /// Maps a 1C reference type to the rule name written in each object's ИмяПравила attribute.
        /// Most rule names equal the type's last part, but a few carry a suffix, such as
        /// РеализацияТоваровУслуг2.
        /// </summary>
        public DictionaryW<string, string> ExchangeRules;
        /// <summary>
        /// Maps an operation kind to the 1C document type written for it. WriteDocument cannot
        /// write a kind that has no entry here.
        /// </summary>
        private DictionaryW<MIOperation, string> OperationLink;
        /// <summary>
        /// Short English keys for 1C reference types. The value is used both as a property's Тип
        /// and, through ExchangeRules, to find the object's rule name.
        /// </summary>
        private DictionaryW<string, string> Guides;
        #endregion

        #region Constructor, Destructor

        /// <summary>
        /// Sets the base-class settings flags, the defaults, the lookup tables and the Exchange
        /// folder. No timers, connections or files are opened until StartWorking.
        /// </summary>
        public OneSDataExchange81()
        {
            // ArchiveDirectory starts from the constant; MakeArchive joins it under
            // GlobalExchangeFolder.
            ArchiveDirectory = ARCHIVE_DIRECTORY;
            zipIsWorking = false;
            CDR = false;
            #region Determine Visibility

            _Enabled = true;
            _Clients = true;

            _AutoStart = true;
            _Started = true;

            _Interface = true;
            _SupportedInterfaces = false;
            //Fields
            _BaudRate = false;
            _DatabasePath = false;
            _DataBits = false;
            _ExchangeFileIn = false;
            _ExchangeFileOut = false;
            _ExchangeFolderInbox = false;
            _ExchangeFolderOutbox = false;
            _IPAddress = false;
            _IPPort = false;
            _MACAddress = false;
            _MultiDevice = true;
            _Parity = false;
            _Permission = false;
            _PortNumber = false;
            _Prefix = true;
            _Suffix = false;
            _TerminatorKey = false;
            _UseEnter = false;
            _UseExtraSymbols = false;
            _UsePrefixes = true;
            _UseSuffixes = false;
            _UseTerminatorKey = false;
            _UseDriver = false;
            _ECRSerialNumber = false;
            _Partner = false;
            _Object = false;
            _RecordId = false;
            _StartTypeSendData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _StartTime = false;
            _StartDate = true;
            _EndDate = true;
            _StopBit = false;
            _DocumentTypesList = true;

            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;

            _GlobalExchangeFolder = true;
            _FTPServerAddress = true;
            _FTPServerPort = true;

            #endregion Determine Visibility

            // Only FTP is offered as an interface. StartWorking still handles Interface == File by
            // pointing GlobalExchangeFolder at the application's Exchange folder.
            MultiDevice = false;
            _UseInternalID = true;
            SupportedInterfaces = new List<Interfaces> {Interfaces.FTP};

            // GetEncoding("utf-8") gives the same encoding as Encoding.UTF8, which has a byte
            // order mark preamble, so the export file written with it begins with one.
            defaultEncoding = Encoding.GetEncoding("utf-8");
            // AssemblyName.ToString gives the full display name (name, Version, Culture and
            // PublicKeyToken), not just the version number.
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();

            // Must run before any Select method, since every writer looks up ExchangeRules, Guides
            // or OperationLink.
            InitRules();

            // string.Concat adds no separator, so this relies on AppWorkingFolder ending with a
            // backslash. Without one the path becomes a sibling folder whose name ends in
            // "Exchange".
            ApplicationExchangeFolder = string.Concat(GlobalData.AppWorkingFolder, "Exchange");

            // Created once here. SendDataToERP later reads ExchangeRules8.1.xml from this folder,
            // and File.ReadAllText throws if the file is absent.
            if (!Directory.Exists(ApplicationExchangeFolder))
                Directory.CreateDirectory(ApplicationExchangeFolder);
        }
        #endregion Constructor


        /// <summary>
        /// Builds the three fixed lookup tables. Because they are DictionaryW, a repeated key in an
        /// initializer is logged and the later pair kept instead of throwing.
        /// </summary>
        private void InitRules()
        {

            ExchangeRules = new DictionaryW<string, string> {
                {"СправочникСсылка.Валюты", "Валюты"},
                {"СправочникСсылка.ДоговорыКонтрагентов", "ДоговорыКонтрагентов"},
                {"СправочникСсылка.ВидыНоменклатуры", "ВидыНоменклатуры"},
                {"СправочникСсылка.Сотрудники", "Сотрудники"},
                {"СправочникСсылка.Контрагенты", "Контрагенты"},
                {"СправочникСсылка.Склады", "Склады"},
                {"ПеречислениеСсылка.СтавкиНДС", "СтавкиНДС"},
                {"СправочникСсылка.Цены", "Цены"},
                {"СправочникСсылка.ВариантыРасчетаНалогов", "ВариантыРасчетаНалогов"},
                {"СправочникСсылка.КлассификаторЕдиницИзмерения", "КлассификаторЕдиницИзмерения"},
                {"СправочникСсылка.ТипыЦенНоменклатуры", "ТипыЦенНоменклатуры"},
                {"СправочникСсылка.ДвиженияДенежныхСредств", "ДвиженияДенежныхСредств"},
                {"СправочникСсылка.Номенклатура", "Номенклатура"},
                {"СправочникСсылка.НомераГТД", "НомераГТД"},
                {"СправочникСсылка.БанковскиеСчета", "БанковскиеСчета"},
                {"СправочникСсылка.Банки", "Банки"},
                {"СправочникСсылка.РасчетныеСчета", "РасчетныеСчета"},
                {"ДокументСсылка.ОтчетОРозничныхПродажах", "ОтчетОРозничныхПродажах"},
                {"ДокументСсылка.ОказаниеУслуг", "ОказаниеУслуг"},
                {"ДокументСсылка.ПоступлениеТоваровУслуг", "ПоступлениеТоваровУслуг"},
                {"ДокументСсылка.РеализацияТоваровУслуг", "РеализацияТоваровУслуг2"},
                {"ДокументСсылка.ПеремещениеТоваров", "ПеремещениеТоваров"},
                {"ДокументСсылка.ПлатежноеПоручение", "ПлатежноеПоручение"},
                {"ДокументСсылка.ПриходныйКассовыйОрдер", "ПриходныйКассовыйОрдер"},
                {"ДокументСсылка.РасходныйКассовыйОрдер", "РасходныйКассовыйОрдер"},
                {"ДокументСсылка.Выписка", "Выписка"},
                {"ДокументСсылка.ИнвентаризацияТоваровНаСкладе", "ИнвентаризацияТоваровНаСкладе"},
                {"ДокументСсылка.БухгалтерскаяСправка", "БухгалтерскаяСправка"},
                {"ПеречислениеСсылка.ЮрФизЛицо", "ЮрФизЛицо"},
                {"ПеречислениеСсылка.ВидыСкладов", "ВидыСкладов"},
                {"ПеречислениеСсылка.ТипыБанковскихСчетов", "ТипыБанковскихСчетов"},
                {"ПеречислениеСсылка.ВидыПлатежа", "ВидыПлатежа"},
                {"ПеречислениеСсылка.ПодстановкаСуммыНДС", "ПодстановкаСуммыНДС"},
                {"СправочникСсылка.КлассификаторСтранМира", "КлассификаторСтранМира"},
                {"СправочникСсылка.НоменклатурныеГруппы", "НоменклатурныеГруппы"},
                {"СправочникСсылка.Организации", "Организации"},
                {"ДокументСсылка.ВозвратТоваровОтПокупателя", "ВозвратТоваровОтПокупателя"},
                {"ДокументСсылка.ВозвратТоваровПоставщику", "ВозвратТоваровПоставщику"},
                {"СправочникСсылка.ПрочиеДоходыИРасходы", "ПрочиеДоходыИРасходы"},
                {"ДокументСсылка.СписаниеТоваров", "СписаниеТоваров"},
                {"СправочникСсылка.СтатьиДвиженияДенежныхСредств", "СтатьиДвиженияДенежныхСредств00001"},
                {"ДокументСсылка.КомплектацияНоменклатуры", "КомплектацияНоменклатуры"},
                {"ДокументСсылка.ПлатежноеПоручениеИсходящее", "ПлатежноеПоручениеИсходящее"},
                {"ДокументСсылка.ПлатежноеПоручениеВходящее", "ПлатежноеПоручениеВходящее"},
                {"ДокументСсылка.СчетФактураПолученный", "СчетФактураПолученный"},
                {"ДокументСсылка.СчетФактураВыданный", "СчетФактураВыданный"}

            };

            // Every 1C type used here is also a key in ExchangeRules, so
            // ExchangeRules[OperationLink[kind]] finds a rule name for each listed kind. Waste and
            // RefundToSupplier share ВозвратТоваровПоставщику. ComplexProduction2 is renamed to
            // Production2 by WriteDocument before it is looked up here.
            OperationLink = new DictionaryW<MIOperation, string>
            {
                { MIOperation.Purchase, "ДокументСсылка.ПоступлениеТоваровУслуг" },
                { MIOperation.Sale, "ДокументСсылка.РеализацияТоваровУслуг" },
                { MIOperation.StockTaking, "ДокументСсылка.ИнвентаризацияТоваровНаСкладе" },
                { MIOperation.Transfer, "ДокументСсылка.ПеремещениеТоваров" },
                { MIOperation.PointOfSale, "ДокументСсылка.ОтчетОРозничныхПродажах" },
                { MIOperation.WriteOff, "ДокументСсылка.СписаниеТоваров" },
                { MIOperation.Refund, "ДокументСсылка.ВозвратТоваровОтПокупателя" },
                { MIOperation.RefundToSupplier, "ДокументСсылка.ВозвратТоваровПоставщику" },
                { MIOperation.Waste, "ДокументСсылка.ВозвратТоваровПоставщику" },
                { MIOperation.MoneyIn, "ДокументСсылка.ПриходныйКассовыйОрдер" },
                { MIOperation.MoneyOut, "ДокументСсылка.РасходныйКассовыйОрдер" },
                { MIOperation.Production2, "ДокументСсылка.КомплектацияНоменклатуры" },
                { MIOperation.MoneyOutBank, "ДокументСсылка.ПлатежноеПоручениеИсходящее" },
                { MIOperation.MoneyInBank, "ДокументСсылка.ПлатежноеПоручениеВходящее" },
                { MIOperation.ComplexInvoiceSale, "ДокументСсылка.СчетФактураВыданный" },
                { MIOperation.ComplexInvoicePurchase, "ДокументСсылка.СчетФактураПолученный" }
            };

            // Every value here is also a key in ExchangeRules, so ExchangeRules[Guides[key]]
            // always finds a rule name for these keys.
            Guides = new DictionaryW<string, string>
            {
                {"Currency", "СправочникСсылка.Валюты"},
                {"Contract", "СправочникСсылка.ДоговорыКонтрагентов"},
                {"NomenclatureType", "СправочникСсылка.ВидыНоменклатуры"},
                {"User", "СправочникСсылка.Сотрудники"},
                {"Partner", "СправочникСсылка.Контрагенты"},
                {"Object", "СправочникСсылка.Склады"},
                {"VAT", "ПеречислениеСсылка.СтавкиНДС"},
                {"Price", "СправочникСсылка.Цены"},
                {"VATCalculationType", "СправочникСсылка.ВариантыРасчетаНалогов"},
                {"Measure", "СправочникСсылка.КлассификаторЕдиницИзмерения"},
                {"PriceType", "СправочникСсылка.ТипыЦенНоменклатуры"},
                {"CashFlow", "СправочникСсылка.ДвиженияДенежныхСредств"},
                {"Nomenclature", "СправочникСсылка.Номенклатура"},
                {"CustomDocument", "СправочникСсылка.НомераГТД"},
                {"BankAccount", "СправочникСсылка.БанковскиеСчета"},
                {"Bank", "СправочникСсылка.Банки"},
                {"Account", "СправочникСсылка.РасчетныеСчета"},
                {"PartnerType", "ПеречислениеСсылка.ЮрФизЛицо"},
                {"ObjectType", "ПеречислениеСсылка.ВидыСкладов"},
                {"AccountType", "ПеречислениеСсылка.ТипыБанковскихСчетов"},
                {"PaymentType", "ПеречислениеСсылка.ВидыПлатежа"},
                {"VATSubstitution", "ПеречислениеСсылка.ПодстановкаСуммыНДС"},
                {"Country", "СправочникСсылка.КлассификаторСтранМира"},
                {"NomenclatureGroups", "СправочникСсылка.НоменклатурныеГруппы"},
                {"Firm", "СправочникСсылка.Организации"},
                {"OtherInOut", "СправочникСсылка.ПрочиеДоходыИРасходы"},
                {"MoneyFlow", "СправочникСсылка.СтатьиДвиженияДенежныхСредств"}

            };
        }

        #region Start, Stop, Init

        /// <summary>
        /// Starts the server once. It resolves the exchange folders, sets up the warehouse data
        /// layer and creates the watchdog and the two data timers, then reads the prefix, suffix
        /// and CDR settings. Any exception is logged, and StopWorking undoes what was started.
        /// </summary>
        public override void StartWorking()
        {
            // The base call comes before the Started check, so it runs even when this server is
            // already started.
            base.StartWorking();
            try
            {
                // Started keeps a second start from creating another set of timers and handlers.
                if (!Started)
                {
                    // For the File interface the configured folder is replaced by the
                    // application's Exchange folder; other interfaces keep GlobalExchangeFolder as
                    // configured.
                    if (Interface == Interfaces.File)
                    {
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";

                        if (!Directory.Exists(GlobalExchangeFolder))
                            Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    // IN and OUT are subfolders of the exchange folder. PreProcessFTP downloads
                    // into folderToWatch (OUT), and zip_SaveProgress and PostProcessFTP delete
                    // files from it.
                    folderToWrite = GlobalExchangeFolder + "\\IN";
                    folderToWatch = GlobalExchangeFolder + "\\OUT";

                    // If WHPro is still null after initialisation, the method returns with Started
                    // false and no timers, so nothing is scheduled.
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null) return;
                    // Set only once WHPro is available, so a failed data-layer initialisation
                    // leaves the server stopped.
                    Started = true;

                    //-----------------------------------
                    ThreadTimer = new Timer();
                    // The watchdog ticks every second to see whether the send timer has finished
                    // its last run.
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

                    InitializeConnection();
                    // The get timer is created first. The short sleep offsets the two timers' tick
                    // schedules by about 100 ms, which separates their first ticks when both use
                    // WithServerStart.
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();
                    
                    Logger.RegisterMessage(this, "Started");

                    // LinkNumber restarts at 0 here only, so numbering runs on across every send
                    // until the next start.
                    LinkNumber = 0;
                    // Resolves <Default> and <CHRnnn> tokens in Prefix and Suffix before any code
                    // is built, since every exported code begins with Prefix.
                    GetSpecialSymbols();
                    // CDR mode is on when the document types setting contains the localized text
                    // for "CDR". It is read once per start, so a settings change needs a restart.
                    CDR = DocumentTypesList.Contains(LocaleString("CDR"));

                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                // Stops and clears anything already started, so a failed start leaves no timers
                // running.
                StopWorking();
            }

            GC.Collect();
        }

        /// <summary>
        /// Stops the timers, closes the SFTP session and marks the server stopped. Exceptions are
        /// logged, not rethrown, so it can be called from the catch blocks of StartWorking and the
        /// ticks without throwing again.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    // Cleared first so a nested call finds the server already stopped and does
                    // nothing.
                    Started = false;

                    // A tick that threw leaves deviceBusy true; clearing it here lets the next
                    // start run.
                    deviceBusy = false;
                    base.StopWorking();

                    // Only an open session is closed; sshCp itself is kept, so CheckSFTP reuses
                    // the object and reconnects it.
                    if (sshCp != null && sshCp.Connected) 
                        sshCp.Close();
                    
                    // The timers are stopped and released. StartWorking builds fresh ones with
                    // fresh handlers on the next start.
                    ThreadTimer.Stop();

                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    
                    ThreadTimer = null;

                    SendDataTimer = null;
                    GetDataTimer = null;
                   

                    Started = false;
                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }

            GC.Collect();
        }

        public override void Init()
        {
            base.Init();
        }

        #endregion Start, Stop, Init

        #region Functions

        /// <summary>
        /// Create Connection
        /// </summary>
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        #region Create Timers

        /// <summary>
        /// Create Timer
        /// </summary>
        private void InitializeSendTimer()
        {
            // Cycle uses SendDataInterval as minutes, so 15 gives 900000 ms. Every other mode
            // ticks once a minute, which is what the HH:mm comparisons in SendDataTimerTick rely
            // on.
            SendDataTimer = new Timer();
            SendDataTimer.Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval * 60000 : 60000;
            // False means more runs are due; ThreadTimerTick stops the server once it becomes
            // true.
            SendDataTimer.Tag = false;

            // WithServerStart overrides the interval to one second, so its single run happens
            // right after start.
            if (StartTypeSendData == StartTypes.WithServerStart)
                SendDataTimer.Interval = 1000; //1sec
            SendDataTimer.Tick += SendDataTimerTick;
            // DoNotStart never starts the timer and marks it finished at once, so the watchdog
            // stops the server on its first tick about a second later.
            if (StartTypeSendData != StartTypes.DoNotStart)
                SendDataTimer.Start();
            else 
                SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Create Timer
        /// </summary>
        private void InitializeGetTimer()
        {
            // Mirrors InitializeSendTimer, using GetDataInterval and StartTypeGetData.
            GetDataTimer = new Timer();
            GetDataTimer.Interval = StartTypeGetData == StartTypes.Cycle ? GetDataInterval * 60000 : 60000;
            GetDataTimer.Tag = false;

            if (StartTypeGetData == StartTypes.WithServerStart)
                GetDataTimer.Interval = 1000; //1sec
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.DoNotStart)
                GetDataTimer.Start();
            else 
                GetDataTimer.Tag = true;
        }

        #endregion Create Timers

        /// <summary>
        /// Runs one send according to StartTypeSendData. The timer is stopped during the run and
        /// restarted only by modes that repeat, so a slow export never overlaps itself.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Returning here leaves the timer running, so a tick that finds the other job busy
                // is simply retried on the next interval.
                if (deviceBusy) return;
                deviceBusy = true;
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    // One run, then Tag true marks the timer finished, and within a second the
                    // watchdog stops the server.
                    case StartTypes.WithServerStart:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    // Restarting after the run makes the interval count from the end of the
                    // export, not from its start.
                    case StartTypes.Cycle:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Compares hour and minute only. After each restart the next tick is at least
                    // a minute away, so the same minute cannot match twice.
                    case StartTypes.EveryDayAtExactTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Matches date and minute against the setting. After the matching run the
                    // timer stays stopped and Tag true hands over to the watchdog; otherwise it
                    // ticks again a minute later.
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                }
                // Not reached on an exception; the catch calls StopWorking, which clears
                // deviceBusy.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Same scheduling as SendDataTimerTick, driven by StartTypeGetData and TimeToGetData and
        /// calling GetDataFromERP.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Shares deviceBusy with the send tick, so a get never starts while a send is
                // running, and the reverse.
                if (deviceBusy) return;
                deviceBusy = true;
                GetDataTimer.Stop();

                switch (StartTypeGetData)
                {
                    case StartTypes.WithServerStart:
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.EveryDayAtExactTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else
                            GetDataTimer.Start();
                        break;
                }
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Watchdog: stops the whole server once the send timer reports it has no more runs, and
        /// until then re-arms itself every second. The get timer's Tag is not consulted, so a
        /// repeating get schedule does not keep the server running after a one-shot send.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            if ((bool)SendDataTimer.Tag)
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }
        }

        
        /// <summary>
        /// Polls zipIsWorking up to 1000 times with 10 ms sleeps, roughly ten seconds plus message
        /// processing. If the flag never clears it logs a TimeoutException and returns without
        /// throwing.
        /// </summary>
        private void WaitForZip()
        {
            int tackt = 0;

            while (tackt < 1000)
            {
                // Keeps window messages, timer ticks included, flowing during the wait; deviceBusy
                // stops those ticks from starting another run.
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
                if (!zipIsWorking) return;
                tackt++;
            }

            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }


        /// <summary>
        /// Convert Prefix Suffix
        /// </summary>
        private void GetSpecialSymbols()
        {
            // Turns the configured Prefix and Suffix into literal text. Disabled ones become
            // empty, and <Default> clears the whole prefix but is only cut out of the suffix. Each
            // <CHRn> token with one to three digits becomes the character with that code.
            System.Text.RegularExpressions.Regex sRegex;
            System.Text.RegularExpressions.Match sMatch;

            if (UsePrefixes)
            {
                // Any <Default> in Prefix discards the whole prefix, including text around the
                // token.
                if (Prefix.Contains("<Default>"))
                {
                    Prefix = "";
                }

                if (Prefix.Contains("<CHR"))
                {
                    sRegex = new System.Text.RegularExpressions.Regex(@"<CHR(?<code>\d{1,3})>");
                    sMatch = sRegex.Match(Prefix);
                    // Each pass replaces the leftmost remaining token using the code from the next
                    // match in the original text. Matches come left to right, so they line up:
                    // "<CHR65><CHR66>" becomes "A<CHR66>" and then "AB".
                    while (sMatch.Success)
                    {
                        Prefix = sRegex.Replace(Prefix, ((char)(Convert.ToInt32(sMatch.Groups["code"].Value))).ToString(), 1);
                        sMatch = sMatch.NextMatch();
                    }
                }
            }
            else
            {
                Prefix = "";
            }

            if (UseSuffixes)
            {
                if (Suffix.Contains("<Default>"))
                {
                    // Unlike the prefix, only the token is removed, so "<Default>;" becomes ";".
                    Suffix = Suffix.Replace("<Default>", "");
                }

                if (Suffix.Contains("<CHR"))
                {
                    sRegex = new System.Text.RegularExpressions.Regex(@"<CHR(?<code>\d{1,3})>");
                    sMatch = sRegex.Match(Suffix);
                    while (sMatch.Success)
                    {
                        // Same left-to-right replacement as for the prefix.
                        Suffix = sRegex.Replace(Suffix, ((char)(Convert.ToInt32(sMatch.Groups["code"].Value))).ToString(), 1);
                        sMatch = sMatch.NextMatch();
                    }
                }
            }
            else
            {
                Suffix = "";
            }
        }


        /// <summary>
        /// Hashes the file's text re-encoded as UTF-8, not its raw bytes. Each of the 16 MD5 bytes
        /// is written as a decimal number followed by a space, so bytes 12 and 255 give "12 255 ".
        /// </summary>
        private string FormattedMD5(string filePath)
        {
            var md5String = "";
            using (var cryptoServiceProvider = MD5.Create())
            {
                var hash = cryptoServiceProvider.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
                foreach (var item in hash)
                {
                    md5String = md5String + item + " ";
                }
            }
            return md5String;
        }

        /// <summary>
        /// Builds the same decimal digits as FormattedMD5 but with no separators, so bytes 12 and
        /// 255 give "12255". It compares exactly with the given string, so the caller must supply
        /// that unspaced form.
        /// </summary>
        private bool CompareMD5(string filePath, string decimalStringMD5)
        {
            var md5String = "";
            using (var cryptoServiceProvider = MD5.Create())
            {
                var hash = cryptoServiceProvider.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
                foreach (var item in hash)
                {
                    md5String += item;
                }
            }
            return decimalStringMD5 == md5String;
        }

        /// <summary>
        /// Добаваме CR 
        /// поради липсата на такива в отговорите от 1С
        /// </summary>
        /// <param name="filePath">Файл за търсене</param>
        private void AddCR(string filePath)
        {
            // четене на файла
            char[] text;
            // Rewrites the file in place so that every bare \n becomes \r\n while existing \r\n
            // pairs stay as they are, e.g. "a\nb\r\nc" becomes "a\r\nb\r\nc". The whole file is
            // read into memory and the reader closed before the writer reopens and truncates it.
            using (StreamReader sr = new StreamReader(filePath))
            {
                text = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }

            List<char> newText = new List<char>();

            // търсене и заместване
            for (int i = 0; i < text.Length; i++)
            {
                // i == 0 guards the look-back, so a \n at the very start of the file also gets its
                // \r.
                if (text[i] == '\n' && (i == 0 || text[i - 1] != '\r')) newText.Add('\r');
                newText.Add(text[i]);
            }

            // запис на файла
            using (TextWriter tw = new StreamWriter(filePath, false))
            {
                tw.Write(newText.ToArray());
                tw.Flush();
                tw.Close();
            }
        }


        #region Make Archive

        /// <summary>
        /// Създаване на архив с наличните файлове в определена папка.
        /// </summary>
        /// <param name="folderToArchive"></param>
        private void MakeArchive(string folderToArchive)
        {
            // Zips every file directly in GlobalExchangeFolder\folderToArchive into
            // Archive\folderToArchive\<sequenceNumber>.zip under the same exchange folder. A
            // folder with no files still gets its archive folder created, but no zip is written.
            string pArchiveFileName = "";

            using (Zip.ZipFile zip = new Zip.ZipFile())
            {
                zip.SaveProgress += zip_SaveProgress;
                var exampleFilesNames = Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                foreach (var fileAddress in exampleFilesNames)
                {
                    pArchiveFileName = Path.GetFileName(fileAddress);
                    // FileName is reset to the bare name, so entries sit at the zip's root rather
                    // than under their source path.
                    zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive+"\\"+pArchiveFileName).FileName = pArchiveFileName;
                }
              
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                    Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);

                if (zip.Count > 0)
                {
                    zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + sequenceNumber + ".zip");
                }
            }

            // Save has already returned here; the wait ends early once zip_SaveProgress has seen
            // Saving_Completed and cleared zipIsWorking.
            WaitForZip();
        }

        #endregion Make Archive

        /// <summary>
        /// Progress handler for MakeArchive's save. It marks the zip busy on every event. On
        /// Saving_Completed it clears the flag and deletes from folderToWatch each name in the
        /// filesList field, except names containing "status".
        /// </summary>
        private void zip_SaveProgress(object sender, Zip.SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType != Zip.ZipProgressEventType.Saving_Completed)
                return;
            zipIsWorking = false;

            foreach (string s in filesList)
            {
                if (s.Contains("status"))
                    continue;
                File.Delete(folderToWatch + "\\" + s);
            }
        }

        /// <summary>
        /// Returns true once the shared session is connected. On first use it creates the session
        /// from FTPServerAddress and the user credentials, and it connects on FTPServerPort when
        /// not connected. It then waits up to about ten seconds (1000 × 10 ms) before giving up
        /// with false.
        /// </summary>
        private bool CheckSFTP()
        {
            if (sshCp == null)
            {
                sshCp = new Sftp(FTPServerAddress, UserLogin, UserPassword);
            }

            if (!sshCp.Connected)
            {
                // Convert.ToInt32 throws on a port that is not a whole number, and the exception
                // goes to the caller.
                sshCp.Connect(Convert.ToInt32(FTPServerPort));
            }

            int cnt = 0;
            while (cnt < 1000)
            {
                // Set on every pass, so the state shows FTPConnecting for as long as the wait
                // lasts.
                ServerActiveState = ServerActiveState.FTPConnecting;
                Application.DoEvents();
                if (sshCp.Connected) return true;
                System.Threading.Thread.Sleep(10);
                cnt++;
            }

            return false;
        }

        /// <summary>
        /// Downloads the remote out folder's files into folderToWatch in one Get call. Names of
        /// three characters or fewer, such as "." and "..", and names containing "status" are
        /// skipped.
        /// </summary>
        private bool PreProcessFTP()
        {
            if (!CheckSFTP()) return false;

            var hashtable = sshCp.GetFileList("out");

            // Get download file list
            List<String> filesList = new List<string>();
            foreach (var element in hashtable)
            {
                if (element.ToString().Length <= 3 || element.ToString().Contains("status")) continue;
                // The listing gives bare names, while Get needs paths relative to the login
                // folder, hence the out/ prefix.
                filesList.Add("out/" + element);
            }
            sshCp.Get(filesList.ToArray(), folderToWatch);

            return true;
        }

        /// <summary>
        /// Makes sure a remote archive folder exists. It then uploads each local *.status file from
        /// folderToWatch to the remote out folder and deletes the local copy once Put returns.
        /// </summary>
        private bool PostProcessFTP()
        {
            if (!CheckSFTP()) return false;

            var hashtable = sshCp.GetFileList(".");
            if (!hashtable.Contains("archive"))
                sshCp.Mkdir("archive");
            
            hashtable = sshCp.GetFileList("out");
            // Upload & Delete status files
            foreach (String file in Directory.GetFiles(folderToWatch, "*.status"))
            {
                sshCp.Put(file, "out");
                File.Delete(file);
            }
            return true;
        }


        #region To 1C Scheme

        /// <summary>
        /// Writes one complete exchange file: the header attributes, the rules file copied
        /// verbatim, then catalogues and documents. The Select calls must stay in this order
        /// because each writer looks up references made by earlier ones. For example, SelectItems
        /// needs the groups, measures, country and VAT entries, and SelectOperations needs every
        /// catalogue.
        /// </summary>
        private void SendDataToERP()
        {
            ServerActiveState = ServerActiveState.DataExchange;
            // Contracts are rebuilt for each file; the other lookups are recreated inside their
            // own Select methods.
            DictContracts = new DictionaryW<string, string>();


            XmlWriterSettings xset = new XmlWriterSettings();
            xset.Encoding = defaultEncoding;
            xset.ConformanceLevel = ConformanceLevel.Auto;
            xset.Indent = true;
            xset.IndentChars = "\t";
            
            // The name carries the local time to the second, so two sends within one second target
            // the same file. It is written in GlobalExchangeFolder itself, the folder
            // GetDataFromERP scans for *.xml.
            __xmlWriter = XmlWriter.Create(GlobalExchangeFolder + "\\TelbebexUCTo1C8_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml", xset);
            __xmlWriter.WriteStartElement("ФайлОбмена");
            __xmlWriter.WriteAttributeString("ВерсияФормата", "2.0");
            __xmlWriter.WriteAttributeString("ДатаВыгрузки", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"));
            // The period start is written at 00:00:00 and the end at 23:59:00 of their days, the
            // same bounds the SQL in SelectOperations uses.
            __xmlWriter.WriteAttributeString("НачалоПериодаВыгрузки", StartDate.ToString("yyyy-MM-ddT00:00:00"));
            __xmlWriter.WriteAttributeString("ОкончаниеПериодаВыгрузки", EndDate.ToString("yyyy-MM-ddT23:59:00"));
            __xmlWriter.WriteAttributeString("ИмяКонфигурацииИсточника", @"&quot;Торговля 24h&quot;, версия 3.2");
            __xmlWriter.WriteAttributeString("ИмяКонфигурацииПриемника", @"Бухгалтерский учет, редакция 1.6");
            __xmlWriter.WriteAttributeString("ИдПравилКонвертации", @"7e141fea-4399-48a2-9e3e-f1994f3acd0e");
            __xmlWriter.WriteAttributeString("Комментарий", @"");
            __xmlWriter.Flush();

            // The rules file is pasted raw right after the root's attributes, unchecked by the
            // writer, so it must already be a well-formed run of elements. It is read whole into
            // memory.
            __xmlWriter.WriteRaw(File.ReadAllText(ApplicationExchangeFolder+"\\ExchangeRules8.1.xml"));
            __xmlWriter.Flush();

            // The fixed enumerations come first. WriteDocument picks them by name for Waste and
            // payment documents.
            SelectInOutTypes();
            SelectMoneyFlowStates();
            SelectCountry();
            SelectPriceType();
            // Writes no objects; it only fills DictVAT with the enumeration value names used
            // inside later properties.
            SelectVATs();
            SelectMeasures();
            SelectCurrencies();
            
            // Groups come before partners and items, because WritePartner and WriteItem look up
            // their parents in the group lookups.
            SelectGroups();
            SelectPartners();
            SelectFirm();
            SelectObjects();
            SelectItems();
            // Documents come last; they refer to firms, objects, partners, items, currency, price
            // type, VAT, money-flow and income/expense entries made above.
            SelectOperations();

            // Closes the root ФайлОбмена element; Close flushes and releases the file.
            __xmlWriter.WriteEndElement();
            __xmlWriter.Flush();
            __xmlWriter.Close();
            // Not reached if a Select method throws. The exception goes up to SendDataTimerTick,
            // which logs it and stops the server.
            ServerActiveState = ServerActiveState.Idle;
        }

        /// <summary>
        /// Recreates the money-flow lookup and writes its two fixed entries.
        /// </summary>
        private void SelectMoneyFlowStates()
        {
            DictMoneyFlowStates = new DictionaryW<string, string>();
            DictMoneyFlowStates.Add("", ""); // empty value is to be used at multi combobox
            WritemoneyFlow();
        }

        /// <summary>
        /// Writes two fixed СтатьиДвиженияДенежныхСредств objects, each identified only by its
        /// ВидДвиженияДенежныхСредств value, and stores matching references under those value
        /// names. The stored reference text must match the link element, property for property, or
        /// 1C cannot match them.
        /// </summary>
        private void WritemoneyFlow()
        {

            XMLObject xmlObj = new XMLObject(__xmlWriter);

            // ++LinkNumber numbers the object and is reused without another increment for its link
            // and its stored reference. If LinkNumber was 1, this object and its reference both
            // get Нпп 2.
            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["MoneyFlow"], ExchangeRules[Guides["MoneyFlow"]]);

            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("ВидДвиженияДенежныхСредств", "ПеречислениеСсылка.ВидыДвиженийДенежныхСредств", "СредстваПолученныеОтПокупателейИЗаказчиков");
            xmlObj.WriteLinkEndElement();


            xmlObj.WriteObjectEndElement();

            DictMoneyFlowStates.Add(
                "СредстваПолученныеОтПокупателейИЗаказчиков",
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"ВидДвиженияДенежныхСредств\" Тип=\"ПеречислениеСсылка.ВидыДвиженийДенежныхСредств\">"
                +"<Значение>СредстваПолученныеОтПокупателейИЗаказчиков</Значение>"
                +"</Свойство>"
                +"</Ссылка>"
                );



            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["MoneyFlow"], ExchangeRules[Guides["MoneyFlow"]]);
            
            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("ВидДвиженияДенежныхСредств", "ПеречислениеСсылка.ВидыДвиженийДенежныхСредств", "ОплатаОборотныхАктивов");
            xmlObj.WriteLinkEndElement();


            xmlObj.WriteObjectEndElement();

            DictMoneyFlowStates.Add(
                "ОплатаОборотныхАктивов",
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"ВидДвиженияДенежныхСредств\" Тип=\"ПеречислениеСсылка.ВидыДвиженийДенежныхСредств\">"
                + "<Значение>ОплатаОборотныхАктивов</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );
        }

        /// <summary>
        /// Recreates the income/expense lookup and writes its single fixed entry.
        /// </summary>
        private void SelectInOutTypes()
        {
            DictOtherInOut = new DictionaryW<string, string>();
            DictOtherInOut.Add("", ""); // empty value is to be used at multi combobox
            WriteInOutType();
        }

        /// <summary>
        /// Writes the one ПрочиеДоходыИРасходы object that Waste documents refer to as
        /// СтатьяДоходовИРасходов, and stores its reference under the enumeration value name.
        /// </summary>
        private void WriteInOutType()
        {

            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["OtherInOut"], ExchangeRules[Guides["OtherInOut"]]);

            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("ВидПрочихДоходовИРасходов", "ПеречислениеСсылка.ВидыПрочихДоходовИРасходов", "ПрочиеВнереализационныеДоходыРасходы");
            xmlObj.WriteLinkEndElement();


            xmlObj.WriteObjectEndElement();

            DictOtherInOut.Add(
                "ПрочиеВнереализационныеДоходыРасходы",
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"ВидПрочихДоходовИРасходов\" Тип=\"ПеречислениеСсылка.ВидыПрочихДоходовИРасходов\">"
                + "<Значение>ПрочиеВнереализационныеДоходыРасходы</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );
        }


        /// <summary>
        /// Exports every row of the registration table as an Организации object keyed Prefix +
        /// GetMyID(ID, Code). That is the same form RegistrationFirm returns, so documents can find
        /// their firm.
        /// </summary>
        private void SelectFirm()
        {
            DictFirm = new DictionaryW<string, string>();
            DictFirm.Add("", ""); // empty value is to be used at multi combobox
            Firm firm;
            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,MOL,City,Address,Phone,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATAcct,UserID,UserRealTime,IsDefault,Deleted,Note1,Note2 FROM registration", "registration");
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                firm = new Firm();
                firm.Code = Prefix + GetMyID(tableRow["ID"], tableRow["Code"]);
                firm.FullName = tableRow["Company"].ToString();
                // TaxNo goes into KPP and Bulstat into INN; Note2 supplies the OKPO code.
                firm.KPP = tableRow["TaxNo"].ToString();
                firm.INN = tableRow["Bulstat"].ToString();
                firm.Name = tableRow["Company"].ToString();
                firm.PartnerKind = "ЮрЛицо";
                firm.OKPO = tableRow["Note2"].ToString();

                WriteFirm(firm);
            }
        }

        /// <summary>
        /// Identifies the firm in 1C by its name alone, since the link holds only Наименование. The
        /// stored reference repeats the name XML-escaped because that text is later pasted in raw.
        /// </summary>
        private void WriteFirm(Firm firm)
        {
            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Firm"], ExchangeRules[Guides["Firm"]]);

            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("Наименование", "Строка", firm.Name);
            xmlObj.WriteLinkEndElement();


            // Fields SelectFirm does not set are null, and WriteProperty writes them as <Пусто/>.
            xmlObj.WriteProperty("ДатаРегистрации", "Дата", firm.RegistrationDate);
            xmlObj.WriteProperty("ОсновнойБанковскийСчет", "СправочникСсылка.БанковскиеСчета", firm.MainBankAccount);
            xmlObj.WriteProperty("Префикс", "Строка", firm.Prefix);
            xmlObj.WriteProperty("КодПоОКПО", "Строка", firm.OKPO);
            xmlObj.WriteProperty("СвидетельствоНаименованиеОргана", "Строка", firm.NameApprovementDocument);
            xmlObj.WriteProperty("ИНН", "Строка", firm.INN);
            xmlObj.WriteProperty("КПП", "Строка", firm.KPP);
            xmlObj.WriteProperty("ПометкаУдаления", "Булево", firm.Deleted);
            xmlObj.WriteProperty("Код", "Строка", firm.Code);
            xmlObj.WriteProperty("ЮрФизЛицо", Guides["PartnerType"], firm.PartnerKind);
            xmlObj.WriteProperty("КодОКОНХ", "Строка", firm.OKONH);
            xmlObj.WriteProperty("НаименованиеПолное", "Строка", firm.FullName);
            xmlObj.WriteProperty("ПометкаУдаления", "Булево", firm.Deleted);


            xmlObj.WriteObjectEndElement();

            DictFirm.Add(
                firm.Code, 
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"Наименование\" Тип=\"Строка\">"
                + "<Значение>" + System.Security.SecurityElement.Escape(firm.Name) + "</Значение>"
                + "</Свойство>"
                +"</Ссылка>"
                );
        }


        /// <summary>
        /// Exports one fixed country under code Prefix + "1". SelectItems gives every item that
        /// same country code, so the lookup always hits.
        /// </summary>
        private void SelectCountry()
        {

            DictCountry = new DictionaryW<string, string>();
            DictCountry.Add("", ""); // empty value is to be used at multi combobox
            Country country;

            country = new Country();
            country.Code = Prefix + "1";
            country.Name = "Российская Федерация";
            country.Deleted = "";


            WriteCountry(country);

        }


        /// <summary>
        /// The link and the stored reference both identify the country by name and code, in the
        /// same order.
        /// </summary>
        private void WriteCountry(Country c)
        {

            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Country"], ExchangeRules[Guides["Country"]]);

            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("Наименование", "Строка", c.Name);
            xmlObj.WriteProperty("Код", "Строка", c.Code);
            xmlObj.WriteLinkEndElement();


            xmlObj.WriteProperty("ПометкаУдаления", "Булево", c.Deleted);
            xmlObj.WriteObjectEndElement();

            DictCountry.Add(
                c.Code,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"Наименование\" Тип=\"Строка\">"
                + "<Значение>" + c.Name + "</Значение>"
                + "</Свойство>"
                    
                + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                + "<Значение>" + c.Code + "</Значение>"
                + "</Свойство>"

                + "</Ссылка>"
                );
        }


        /// <summary>
        /// Exports a single price type with code "1" and no Prefix. Objects and Sale documents use
        /// PriceType "1" to look it up.
        /// </summary>
        private void SelectPriceType()
        {
            DictPriceType = new DictionaryW<string, string>();
            DictPriceType.Add("", ""); // empty value is to be used at multi combobox
            PriceType pt;

            pt = new PriceType();
            pt.Code = "1";
            pt.Name = "Розничная цена";
            pt.Comment = ".";


            WritePriceType(pt);

        }


        /// <summary>
        /// Writes the price type whose stored reference holds only its code.
        /// </summary>
        private void WritePriceType(PriceType pt)
        {

            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["PriceType"], ExchangeRules[Guides["PriceType"]]);

            // Passing LinkNumber as the ordinal makes WriteProperty wrap this one property in
            // <Ссылка Нпп>, so the link holds only the code.
            xmlObj.WriteProperty("Код", "Строка", pt.Code, LinkNumber.ToString());
            xmlObj.WriteProperty("Наименование", "Строка", pt.Name);


            xmlObj.WriteProperty("ПометкаУдаления", "Булево", pt.Deleted);
            xmlObj.WriteProperty("Комментарий", "Строка", pt.Comment);
            xmlObj.WriteObjectEndElement();

            DictPriceType.Add(
                pt.Code,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                + "<Значение>" + pt.Code + "</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );

        }




        /// <summary>
        /// Builds and writes a single VAT calculation mode with an empty VAT rate and VAT-included
        /// set to "1".
        /// </summary>
        private void SelectVATCalculationMode()
        {

            DictVATCalculationMode = new DictionaryW<string, string>();
            DictVATCalculationMode.Add("", ""); // empty value is to be used at multi combobox
            VATCalculationMode vcm;

            vcm = new VATCalculationMode();
            vcm.Code = "1";
            vcm.Name = "НДС в сумме";
            vcm.VAT = "";
            vcm.VATIncluded = "1";


            WriteVATCalculationMode(vcm);

        }


        /// <summary>
        /// Writes the mode with a link of rate and VAT-included flag, and stores a reference
        /// repeating both.
        /// </summary>
        private void WriteVATCalculationMode(VATCalculationMode vcm)
        {

            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["VATCalculationType"], ExchangeRules[Guides["VATCalculationType"]]);

            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            // A null value is written as <Пусто/>; the stored reference repeats that empty rate.
            xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], null);
            xmlObj.WriteProperty("СуммаВключаетНДС", "Число", vcm.VATIncluded);
            xmlObj.WriteLinkEndElement();


            xmlObj.WriteProperty("Код", "Число", vcm.Code);
            xmlObj.WriteProperty("Наименование", "Строка", vcm.Name);
            xmlObj.WriteObjectEndElement();



            DictVATCalculationMode.Add(
                vcm.Code,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"СтавкаНДС\" Тип=\"СправочникСсылка.СтавкиНДС\">"
                + "<Пусто/>"
                + "</Свойство>"
                + "<Свойство Имя=\"СуммаВключаетНДС\" Тип=\"Число\">"
                + "<Значение>" + vcm.VATIncluded + "</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );

        }



        /// <summary>
        /// Exports every partners row as a Контрагенты object keyed Prefix + GetMyID(ID, Code). The
        /// group ID is shifted the same way as in SelectPartnerGroups, so Parent matches a key
        /// already in DictPartnerGroups.
        /// </summary>
        private void SelectPartners()
        {
            DictPartners = new DictionaryW<string, string>();
            DictPartners.Add("", ""); // empty value is to be used at multi combobox
            Partner partner;
            // ABS(GroupID) + 100000 mirrors ID + 100000 in the group query. A partner with GroupID
            // -5 or 5 gets Parent Prefix + "100005", which is the key of group 5.
            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,Company2,MOL,MOL2,City,City2,Address,Address2,Phone,Phone2,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATName,BankVATCode,BankVATAcct,PriceGroup,Discount,Type,IsVeryUsed,UserID,ABS(GroupID) + 100000 as GroupID,UserRealTime,Deleted,CardNumber,Note1,Note2,PaymentDays FROM partners", "partners");
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                partner = new Partner();
                partner.Code = Prefix + GetMyID(tableRow["ID"], tableRow["Code"]);
                // Company2 becomes the full name and Company the short name.
                partner.FullName = tableRow["Company2"].ToString();
                partner.KPP = tableRow["TaxNo"].ToString();
                partner.IDDoc = "";
                partner.INN = tableRow["Bulstat"].ToString();
                partner.MainContact = tableRow["MOL"].ToString();
                partner.Name = tableRow["Company"].ToString();
                partner.Parent = Prefix + tableRow["GroupID"].ToString();
                partner.PartnerKind = "ЮрЛицо";
                partner.OKPO = tableRow["Note2"].ToString();
                // NEXT INFO IS IN COMMENTS

                partner.ContragentType = tableRow["Type"].ToString();
                partner.ContactPerson = tableRow["MOL"].ToString();
                partner.City = tableRow["City"].ToString();
                partner.Address = tableRow["Address"].ToString();
                partner.Phone = tableRow["Phone"].ToString();
                partner.AccountNumber = tableRow["BankAcct"].ToString();
                partner.BankName = tableRow["BankName"].ToString();
                partner.BIK = tableRow["BankCode"].ToString();

                WritePartner(partner);
            }
        }

        /// <summary>
        /// Writes one partner whose link is code, parent group and group flag; details without
        /// their own 1C property go into Комментарий.
        /// </summary>
        private void WritePartner(Partner partner)
        {
            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Partner"], ExchangeRules[Guides["Partner"]]);

            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("Код", "Строка", partner.Code);
            // The parent must already be in DictPartnerGroups. An unknown group throws
            // KeyNotFoundException, which ends the send, and the tick's catch then stops the
            // server.
            xmlObj.WritePropertyRaw("Родитель", Guides["Partner"], DictPartnerGroups[partner.Parent]);
            // IsGroup is not set for partners, so it is null and written as <Пусто/>.
            xmlObj.WriteProperty("ЭтоГруппа", "Булево", partner.IsGroup);
            xmlObj.WriteLinkEndElement();


            xmlObj.WriteProperty("ИНН", "Строка", partner.INN);
            xmlObj.WriteProperty("КодПоОКПО", "Строка", partner.OKPO);
            xmlObj.WriteProperty("НаименованиеПолное", "Строка", partner.FullName);
            xmlObj.WriteProperty("ДокументУдостоверяющийЛичность", "Строка", partner.IDDoc);
            xmlObj.WriteProperty("КПП", "Строка", partner.KPP);
            xmlObj.WriteProperty("ЮрФизЛицо", Guides["PartnerType"], partner.PartnerKind);
            xmlObj.WriteProperty("Наименование", "Строка", partner.Name);
            xmlObj.WriteProperty("ПометкаУдаления", "Булево", partner.Deleted);
            xmlObj.WriteProperty("ОсновноеКонтактноеЛицо", "СправочникСсылка.КонтактныеЛица", "");
            
            // ЗАЕМА НА АТРИБУТИ
            string comment = "|";
            // The remaining details are packed into Комментарий as "|Key:value|" pairs in a fixed
            // order, such as "|КонтактноеЛицо:X|Телефон:Y|...". An empty value keeps its key, as
            // in "Телефон:|".
            comment += string.Format("КонтактноеЛицо:{0}|", partner.ContactPerson);
            comment += string.Format("Телефон:{0}|"       , partner.Phone);
            comment += string.Format("Адрес:{0}|"         , partner.Address);
            comment += string.Format("Город:{0}|"         , partner.City);
            comment += string.Format("НомерСчета:{0}|"    , partner.AccountNumber);
            comment += string.Format("Банк:{0}|"          , partner.BankName);
            comment += string.Format("БИК:{0}|"           , partner.BIK);
            comment += string.Format("ТипКонтрагента:{0}|", partner.ContragentType);


            xmlObj.WriteProperty("Комментарий", "Строка", comment);
            xmlObj.WriteObjectEndElement();

            // Partners are referenced by code only, so a repeated code is logged by DictionaryW
            // and the later reference kept.
            DictPartners.Add(
                partner.Code,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                + "<Значение>" + partner.Code + "</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );
        }

        /// <summary>
        /// Fills DictVAT from vatgroups plus a fixed zero-rate group, writing nothing to the file.
        /// </summary>
        private void SelectVATs()
        {
            DictVAT = new DictionaryW<string, string>();
            DictVAT.Add("", ""); // empty value is to be used at multi combobox
            VAT vat;

            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code, Name, VATValue FROM vatgroups", "vatgroups");
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                vat = new VAT();
                // The group ID without Prefix is the code; items store their TaxGroup the same
                // way, so DictVAT[item.VATValue] finds it.
                vat.Code = tableRow["ID"].ToString();
                vat.Name = tableRow["Name"].ToString();
                vat.VATValue = tableRow["VATValue"].ToString();

                WriteVAT(vat);
            }

            // Add Non VAT group
            vat = new VAT();
            // The extra group makes sure DictVAT["0"], used by cash and POS documents, exists,
            // unless a vatgroups row already claimed key "0".
            vat.Code = "0";
            vat.Name = "БезНДС";
            vat.VATValue = "0";

            WriteVAT(vat);
        }

        /// <summary>
        /// Maps the rate text to an enumeration value: "0" gives БезНДС, "10" gives НДС10, and any
        /// other text, including "20" or "10.00", gives НДС18. The result is stored under both the
        /// group ID and the rate text. IDs and rates share one key space, and the first entry for a
        /// key wins.
        /// </summary>
        private void WriteVAT(VAT vat)
        {
            string vatNameKey, vatName;
            switch (vat.VATValue)
            { 
                case "0":
                    vatName = "БезНДС";
                    break;
                case "10":
                    vatName = "НДС10";
                    break;
                default:
                    vatName = "НДС18";
                    break;
            }
            // TryGetValue is used rather than DictionaryW.Add, so a repeated key keeps its first
            // value instead of being logged and replaced.
            bool exists = DictVAT.TryGetValue(vat.Code, out vatNameKey);
            if (!exists) DictVAT.Add(vat.Code, vatName);

            exists = DictVAT.TryGetValue(vat.VATValue, out vatNameKey);
            if (!exists) DictVAT.Add(vat.VATValue, vatName);
        }

        /// <summary>
        /// Exports every goods row as a Номенклатура object keyed Prefix + GetMyID(ID, Code).
        /// Parent, measure, country and VAT are keys into lookups filled earlier.
        /// </summary>
        private void SelectItems()
        {
            DictItems = new DictionaryW<string, string>();
            DictItems.Add("", ""); // empty value is to be used at multi combobox
            Item item;
            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code, Name, Name2, ABS(GroupID) + 100000 as GroupID, TaxGroup, Measure1, IsRecipe FROM goods", "goods");
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                item = new Item();
                item.Code = Prefix + GetMyID(tableRow["ID"], tableRow["Code"]);
                item.FullName = tableRow["Name2"].ToString();
                item.IsGroup = "";
                // An IsRecipe value other than "0" gives Собственный; "0" gives ПокупныеИзделия.
                item.ItemType = tableRow["IsRecipe"].ToString() != "0" ? "Собственный" : "ПокупныеИзделия";
                // Upper-cased to match the keys SelectMeasures builds, so "kg" finds "KG".
                item.MeasureCode = tableRow["Measure1"].ToString().ToUpper();
                item.Name = tableRow["Name"].ToString();
                item.NomenclatureGroup = "";
                // Same ABS(GroupID) + 100000 shift as the goodsgroups query, so GroupID -7 gives
                // Parent Prefix + "100007".
                item.Parent = Prefix + tableRow["GroupID"].ToString();
                // TaxGroup is a vatgroups ID, which WriteVAT also stored as a key.
                item.VATValue = tableRow["TaxGroup"].ToString();
                item.Country = Prefix + "1";
                item.CustomDeclarationNumber = "";
                item.IsService = "";
       
                WriteItem(item);
            }
        }



        /// <summary>
        /// Writes a non-group Номенклатура object whose link is group flag, parent reference and
        /// code. Any lookup key not exported earlier throws KeyNotFoundException and ends the send.
        /// </summary>
        private void WriteItem(Item item)
        {

            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Nomenclature"], ExchangeRules[Guides["Nomenclature"]]);

            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("ЭтоГруппа", "Булево", item.IsGroup);
            xmlObj.WritePropertyRaw("Родитель", Guides["Nomenclature"], DictItemGroups[item.Parent]);
            xmlObj.WriteProperty("Код", "Строка", item.Code);
            xmlObj.WriteLinkEndElement();


            xmlObj.WritePropertyRaw("БазоваяЕдиницаИзмерения", Guides["Measure"], DictMeasures[item.MeasureCode]);
            xmlObj.WritePropertyRaw("СтранаПроисхождения", Guides["Country"], DictCountry[item.Country]);
            xmlObj.WriteProperty("Услуга", "Булево", item.IsService);
            xmlObj.WriteProperty("НаименованиеПолное", "Строка", item.FullName);
            xmlObj.WriteProperty("НоменклатурнаяГруппа", Guides["NomenclatureGroups"], item.NomenclatureGroup);
            xmlObj.WriteProperty("Комментарий", "Строка", item.Comment);
            xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[item.VATValue]);
            xmlObj.WriteProperty("НомерГТД", Guides["CustomDocument"], item.CustomDeclarationNumber);
            xmlObj.WriteProperty("Наименование", "Строка", item.FullName);
            xmlObj.WriteProperty("ПометкаУдаления", "Булево", item.Deleted);
            xmlObj.WriteObjectEndElement();

            // Items are referenced by code only; DocumentItem codes built with GetMyGoodID use the
            // same form.
            DictItems.Add(
                item.Code,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                + "<Значение>" + item.Code + "</Значение>"
                + "</Свойство>"
                +"</Ссылка>" );
        }


        /// <summary>
        /// Exports every objects row as a retail warehouse with price type "1".
        /// </summary>
        private void SelectObjects()
        {
            DictObjects = new DictionaryW<string, string>();
            DictObjects.Add("", ""); // empty value is to be used at multi combobox

            // Object here resolves to the nested struct of this class, not System.Object.
            Object __object;
            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name, GroupID, Pricegroup FROM objects", "objects");
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                __object = new Object();
                __object.Code = Prefix + GetMyID(tableRow["ID"], tableRow["Code"]);
                __object.Name = tableRow["Name"].ToString();
                __object.Type = "Розничный";
                __object.PriceType = "1";

                WriteObject(__object);
            }
        }

        /// <summary>
        /// Identifies a warehouse by group flag and code. ЭтоГруппа is not set, so the object and
        /// the stored reference both carry &lt;Пусто/&gt; for it and must stay in step.
        /// </summary>
        private void WriteObject(Object objecT)
        {

            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Object"], ExchangeRules[Guides["Object"]]);

            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("ЭтоГруппа", "Булево", objecT.IsGroup);
            xmlObj.WriteProperty("Код", "Строка", objecT.Code);
            xmlObj.WriteLinkEndElement();

            xmlObj.WriteProperty("ВидСклада", Guides["ObjectType"], objecT.Type);
            xmlObj.WriteProperty("Комментарий", "Строка", objecT.Comment);
            xmlObj.WriteProperty("Наименование", "Строка", objecT.Name);
            xmlObj.WriteProperty("ПометкаУдаления", "Булево", objecT.Deleted);
            // PriceType "1" must match the code SelectPriceType stored, without Prefix.
            xmlObj.WritePropertyRaw("ТипЦенРозничнойТорговли", Guides["PriceType"], DictPriceType[objecT.PriceType]);
            xmlObj.WriteObjectEndElement();

            DictObjects.Add(
                objecT.Code,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\">"
                + "<Пусто/>"
                + "</Свойство>"
                + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                + "<Значение>" + objecT.Code + "</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );
        }


        /// <summary>
        /// Writes one measure per distinct Measure1 text, upper-cased for code, name and full name.
        /// If the query returns values that differ only in case, such as "kg" and "Kg", both become
        /// key "KG". Both objects are written, DictionaryW logs the repeat, and the later reference
        /// wins.
        /// </summary>
        private void SelectMeasures()
        {
            
            DictMeasures = new DictionaryW<string, string>();
            DictMeasures.Add("", ""); // empty value is to be used at multi combobox
            Measure measure;
            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Measure1 FROM goods", "goods");
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                measure = new Measure();
                measure.Code = tableRow["Measure1"].ToString().ToUpper();
                measure.Name = tableRow["Measure1"].ToString().ToUpper();
                measure.FullName = tableRow["Measure1"].ToString().ToUpper();
                measure.Deleted = "";

                WriteMeasure(measure);
            }
        }

        /// <summary>
        /// Writes one measure whose reference is its code alone.
        /// </summary>
        private void WriteMeasure(Measure measure)
        {
            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Measure"], ExchangeRules[Guides["Measure"]]);

            // The ordinal argument wraps only the code property in <Ссылка Нпп>, as in
            // WritePriceType.
            xmlObj.WriteProperty("Код", "Строка", measure.Code, LinkNumber.ToString());

            xmlObj.WriteProperty("Наименование", "Строка", measure.Name);
            xmlObj.WriteProperty("ПометкаУдаления", "Булево", measure.Deleted);
            xmlObj.WriteProperty("НаименованиеПолное", "Строка", measure.FullName);
            xmlObj.WriteObjectEndElement();

            DictMeasures.Add(
                measure.Code,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                + "<Значение>" + measure.Code+ "</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );
        }


        /// <summary>
        /// Item groups first, then partner groups; both must come before SelectPartners and
        /// SelectItems.
        /// </summary>
        private void SelectGroups()
        {
            SelectItemGroups();
            SelectPartnerGroups();
        }



        /// <summary>
        /// Writes the goods group tree. Group codes are hierarchical in three-character steps.
        /// ORDER BY Code puts each parent before its children, because a parent's code is a prefix
        /// of its child's. The first pass maps each Code to the exported key Prefix + (ID +
        /// 100000), so the second pass can turn a parent code into its key.
        /// </summary>
        private void SelectItemGroups()
        {

            DictItemGroups = new DictionaryW<string, string>();
            DictItemGroups.Add("", ""); // empty value is to be used at multi combobox
            Group group;
            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID+100000 AS ID,Name,Code FROM goodsgroups ORDER BY CODE ASC", "goodsgroups");
            Dictionary<string, string> ids = new Dictionary<string, string>();
            // Maps the root's empty parent code to the empty key, so top-level groups look up
            // DictItemGroups[""] and get an empty parent.
            ids.Add("", "");
            // Add product groups to ids dictionary
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                // A plain Dictionary, so two groups with the same Code throw ArgumentException
                // here.
                ids.Add(
                    tableRow["Code"].ToString(),
                    Prefix + tableRow["ID"].ToString());
            }

            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                group = new Group();
                group.Code = Prefix + tableRow["ID"].ToString();
                group.Name = tableRow["Name"].ToString();
                group.IsGroup = "true";
                // Code "001004" has parent code "001", whose key was stored in the first pass.
                group.Parent = ids[ParentCode(tableRow["Code"].ToString())];

                WriteItemGroup(group);
            }
        }

        /// <summary>
        /// Writes a group as a Номенклатура object with ЭтоГруппа true and a reference to its
        /// parent. The stored reference embeds the parent's full reference, so a group three levels
        /// deep carries three nested &lt;Ссылка&gt; elements and its parent must be written first.
        /// </summary>
        private void WriteItemGroup(Group group)
        {
            var xmlObj = new XMLObject(__xmlWriter);
            
            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Nomenclature"], ExchangeRules[Guides["Nomenclature"]]);
        
            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("ЭтоГруппа", "Булево", group.IsGroup);

            xmlObj.WritePropertyRaw("Родитель", Guides["Nomenclature"], DictItemGroups[group.Parent]);
            xmlObj.WriteProperty("Код", "Строка", group.Code);
            xmlObj.WriteLinkEndElement();


            xmlObj.WriteProperty("Наименование", "Строка", group.Name);
            xmlObj.WriteProperty("ПометкаУдаления", "Булево", group.Deleted);
            
            xmlObj.WriteObjectEndElement();

            // An empty parent reference becomes <Пусто/> inside the stored reference, matching
            // what WritePropertyRaw wrote in the object.
            string key = DictItemGroups[group.Parent];
            if (string.IsNullOrEmpty(key))
            {
                key = "<Пусто/>";
            }

            DictItemGroups.Add(
                group.Code,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\">"
                + "<Значение>" + group.IsGroup + "</Значение>"
                + "</Свойство>"
                + "<Свойство Имя=\"Родитель\" Тип=\"СправочникСсылка.Номенклатура\">"
                + key
                + "</Свойство>"


                + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                + "<Значение>" + group.Code + "</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );
        }

        /// <summary>
        /// Builds each goods group's full path "Top;Middle;Name" by walking ParentCode upward, one
        /// query per level. It then writes one "goodsID;path" line per goods row to c:\groups.txt.
        /// Every parent code must exist in goodsgroups, and each goods GroupID is matched by
        /// absolute value to a group ID.
        /// </summary>
        private void ExportGroups()
        {
            List<string> lstIdName = new List<string>();

            Dictionary<int, string> dctIdName = new Dictionary<int, string>();
            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goodsgroups.ID,goodsgroups.Name,goodsgroups.Code FROM goodsgroups", "goodsgroups");
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                string fullName = tableRow["Name"].ToString();
                string code = tableRow["Code"].ToString();
                // Code "001002003" prepends the name of "001002" and then that of "001".
                while (!string.IsNullOrEmpty(ParentCode(code)))
                {
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Name FROM goodsgroups where Code = ?", "goodsgroups", ParentCode(code));
                    fullName = ds.Tables[0].Rows[0]["Name"].ToString() + ";" + fullName;
                    code = ParentCode(code);
                }
                lstIdName.Add(tableRow["ID"].ToString() + ";" + fullName);
                dctIdName.Add(Convert.ToInt32(tableRow["ID"]), fullName);
            }
            ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goods.ID,goods.GroupID FROM goods", "goodsgroups");
            // The list is refilled with one line per goods row; the group lines built above are
            // not written.
            lstIdName.Clear();
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                string fullName = dctIdName[Math.Abs(Convert.ToInt32(tableRow["GroupID"]))];
                lstIdName.Add(tableRow["ID"].ToString() + ";" + fullName);
            }
            using (TextWriter tw = File.CreateText("c:\\groups.txt"))
            {
                foreach (string fullName in lstIdName)
                {
                    tw.WriteLine(fullName);
                }
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// Same two-pass build as SelectItemGroups for partnersgroups, with the same ordering and
        /// ID + 100000 key rule.
        /// </summary>
        private void SelectPartnerGroups()
        {

            DictPartnerGroups = new DictionaryW<string, string>();
            DictPartnerGroups.Add("", ""); // empty value is to be used at multi combobox
            Group group;
            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID+100000 AS ID,Name,Code FROM partnersgroups ORDER BY CODE ASC", "goodsgroups");
            Dictionary<string, string> ids = new Dictionary<string, string>();
            ids.Add("", "");
            // Add partner groups to ids dictionary
            foreach (DataRow r1 in ds.Tables[0].Rows)
            {
                ids.Add(
                    r1["Code"].ToString(),
                    Prefix + r1["ID"].ToString());
            }

            foreach (DataRow r1 in ds.Tables[0].Rows)
            {
                group = new Group();
                group.Code = Prefix + r1["ID"].ToString();
                group.Name = r1["Name"].ToString();
                group.IsGroup = "true";
                group.Parent = ids[ParentCode(r1["Code"].ToString())];

                WritePartnerGroup(group);
            }
        }

        /// <summary>
        /// Same shape as WriteItemGroup, but as a Контрагенты group whose parent reference is typed
        /// with the partner type.
        /// </summary>
        private void WritePartnerGroup(Group group)
        {
            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Partner"], ExchangeRules[Guides["Partner"]]);

            xmlObj.WriteLinkStartElement(LinkNumber.ToString());
            xmlObj.WriteProperty("ЭтоГруппа", "Булево", group.IsGroup);

            xmlObj.WritePropertyRaw("Родитель", Guides["Partner"], DictPartnerGroups[group.Parent]);
            xmlObj.WriteProperty("Код", "Строка", group.Code);
            xmlObj.WriteLinkEndElement();


            xmlObj.WriteProperty("Наименование", "Строка", group.Name);
            xmlObj.WriteProperty("ПометкаУдаления", "Булево", group.Deleted);

            xmlObj.WriteObjectEndElement();

            string key = DictPartnerGroups[group.Parent];
            if (string.IsNullOrEmpty(key))
            {
                key = "<Пусто/>";
            }

            DictPartnerGroups.Add(
                group.Code,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\">"
                + "<Значение>" + group.IsGroup + "</Значение>"
                + "</Свойство>"
                + "<Свойство Имя=\"Родитель\" Тип=\"" + Guides["Partner"] + "\">"
                + key
                + "</Свойство>"


                + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                + "<Значение>" + group.Code + "</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );
        }

        
        /// <summary>
        /// Exports currencies not marked deleted, keyed Prefix + ID. Documents always use Prefix +
        /// "1", so the currency with ID 1 must be among them.
        /// </summary>
        private void SelectCurrencies()
        {

            DictCurrency = new DictionaryW<string, string>();
            DictCurrency.Add("", ""); // empty value is to be used at multi combobox
            Currency currency;
            var ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Currency,Description,ExchangeRate FROM currencies WHERE Deleted = 0", "currencies");
            foreach (DataRow tableRow in ds.Tables[0].Rows)
            {
                currency = new Currency();
                currency.Code = Prefix + tableRow["ID"].ToString();
                currency.Name = tableRow["Currency"].ToString();
                currency.FullName = tableRow["Description"].ToString();


                WriteCurrency(currency);
            }
        }

        /// <summary>
        /// RUB and USD are rewritten to numeric codes and names before writing. AltCode keeps the
        /// original key, so DictCurrency stays keyed by Prefix + ID while the reference carries the
        /// new code. ID 1 named "RUB" is stored under Prefix + "1" with Код "643".
        /// </summary>
        private void WriteCurrency(Currency currency)
        {
            XMLObject xmlObj = new XMLObject(__xmlWriter);

            xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Currency"], ExchangeRules[Guides["Currency"]]);
            currency.AltCode = currency.Code;
            switch (currency.Name)
            {
                case "RUB":
                    currency.Code = "643";
                    currency.Name = "руб.";
                    currency.FullName = "Российский рубль";
                    break;
                case "USD":
                    currency.Code = "840";
                    currency.Name = "USD";
                    break;
            }
            // The ordinal wraps only the code in <Ссылка Нпп>, matching the reference stored
            // below.
            xmlObj.WriteProperty("Код", "Строка", currency.Code, LinkNumber.ToString());

            xmlObj.WriteProperty("Наименование", "Строка", currency.Name);
            xmlObj.WriteProperty("ПометкаУдаления", "Булево", currency.Deleted);
            xmlObj.WriteProperty("НаименованиеПолное", "Строка", currency.FullName);
            xmlObj.WriteObjectEndElement();

            DictCurrency.Add(
                currency.AltCode,
                "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                + "<Значение>" + currency.Code + "</Значение>"
                + "</Свойство>"
                + "</Ссылка>"
                );
        }

        /// <summary>
        /// Drops the last three characters: "001002" gives "001". Any code of three characters or
        /// fewer, and "", gives "" for the root.
        /// </summary>
        private string ParentCode(string code)
        {
            if (code.Length <= 3)
                return "";
            return code.Substring(0, code.Length - 3);
        }



        /// <summary>
        /// Exports every document kind for StartDate to EndDate in a fixed order: stock operations,
        /// per-device point-of-sale groups (CDR only), payments, cash book, production, complex
        /// production, then received and issued invoices. DictOperations is reset first and filled
        /// by WriteDocument. The invoices come last because they refer back to operation documents
        /// by number.
        /// </summary>
        private void SelectOperations()
        {
            DictOperations = new DictionaryW<string, string>(); 
            DictOperations.Add("", "");

            DataSet ds;
            string sql = "";

            
            // With CDR, types 2 and 34 are taken only when their Acct has no ecrreceipts row;
            // those with one are grouped per device further down.
            if (CDR)
            {
                sql = 

                @"SELECT DISTINCT Acct, OperType, UserID, [Date], PartnerID FROM operations WHERE (operations.OperType IN (1,4,7,3,11) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'  AND PartnerID > 0 AND ObjectID > 0) OR "
                + "(operations.OperType = 2 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'  AND PartnerID > 0 AND ObjectID > 0) OR " +
                //формиране на документи от бележки за бързи продажби
                "(operations.OperType = 34 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'  AND PartnerID > 0 AND ObjectID > 0)";
            }
            else 
            { 
                // Without CDR, all listed types are taken by date with a positive PartnerID and
                // ObjectID.
                sql =    
                @"SELECT DISTINCT Acct, OperType, UserID, [Date], PartnerID FROM operations WHERE (operations.OperType IN (1,2,4,7,3,11,34) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "') AND PartnerID > 0 AND ObjectID > 0";
            }
            ds = GlobalData.WHPro.dbApp.ExecuteDataset(sql, "operations");
            DataProcessing(ds);

            if (CDR)
            {
                DataSet dataset;
                // Each device with at least one ReceiptType 6 row in the period is handled on its
                // own.
                dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ECRID from ecrreceipts WHERE ReceiptType = 6 AND ReceiptDate BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'", "ecrreceipts");
                var ECRIDOfFiscalMemoryArr = new List<string>();
                foreach (DataRow tableRow in dataset.Tables[0].Rows)
                {
                    ECRIDOfFiscalMemoryArr.Add(tableRow["ECRID"].ToString());
                }
                foreach (var ECRID in ECRIDOfFiscalMemoryArr)
                {
                    dataset = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID from ecrreceipts WHERE ECRID = ? AND ReceiptType = 6 AND ReceiptDate BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "' ORDER BY ID", "ecrreceipts", ECRID);
                    var ReceiptFileDayNumbersOfFiscalMemory = new List<string>();

                    // На нулев индекс се слага 0, ще ни служи по-нататък но няма реалната стойност.
                    ReceiptFileDayNumbersOfFiscalMemory.Add("0");

                    foreach (DataRow tableRow in dataset.Tables[0].Rows)
                    {
                        ReceiptFileDayNumbersOfFiscalMemory.Add(tableRow["ID"].ToString());
                    }
                    if (ReceiptFileDayNumbersOfFiscalMemory.Count == 1)
                        return;

                    int receiptFileDayNumberStartRange;
                    object receiptFileDayNumberStartRangeObj;

                    //Връща номерацията преди първият ред от двойка обхват
                    receiptFileDayNumberStartRangeObj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MAX(ID) from ecrreceipts WHERE ECRID = ? AND ReceiptType = 6 AND ID < " + ReceiptFileDayNumbersOfFiscalMemory[1], ECRID);
                    // Index 0 gets the largest ReceiptType 6 ID of this device below the first one
                    // in the period, or 0 when there is none. MAX over no rows gives DBNull, whose
                    // ToString is "", and TryParse then leaves 0.
                    receiptFileDayNumberStartRange = 0;
                    Int32.TryParse(receiptFileDayNumberStartRangeObj.ToString(), out receiptFileDayNumberStartRange);
                    ReceiptFileDayNumbersOfFiscalMemory[0] = receiptFileDayNumberStartRange.ToString();

                    // Consecutive IDs bound the ranges, both ends exclusive. With an earlier 20
                    // and period IDs 50 and 80 the list is [20, 50, 80]. That gives one
                    // point-of-sale document for receipts with IDs 21–49 and one for 51–79.
                    for (int i = 0; i < ReceiptFileDayNumbersOfFiscalMemory.Count - 1; i++)
                    {
                        // Sorted by PartnerID descending, so the header DataProcessingPointOfSale
                        // keeps from its last row belongs to the smallest PartnerID in the range.
                        ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.Acct, a.OperType, a.UserID, a.PartnerID, a.[Date] FROM operations AS a, ecrreceipts AS b WHERE a.Acct=b.Acct AND a.OperType=b.OperType AND a.OperType IN (2,34) AND b.ECRID = ? AND b.ID > " + ReceiptFileDayNumbersOfFiscalMemory[i] + " AND b.ID < " + ReceiptFileDayNumbersOfFiscalMemory[i + 1] + " AND a.PartnerID > 0 AND a.ObjectID > 0 ORDER BY a.PartnerID Desc", "operations", ECRID);
                        DataProcessingPointOfSale(ds, ECRID);
                    }
                }
            }

            if (CDR)
            {
                // Payments use the same CDR split. Only Mode 1 rows with a non-zero amount are
                // taken, and Qtty is read as the amount.
                sql = "SELECT ID, [Date], OperType, Sign, PartnerID, Qtty AS [Sum], UserID, UserRealtime, ObjectID, [Type], TransactionNumber, EndDate from payments WHERE [Mode] = 1 AND Qtty <> 0 AND ((OperType IN (1,4,7,3,11)) OR "
                    + " (OperType = 2 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts)) OR " +
                //филтър за касови бележки
                " (OperType = 34 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts))) AND [Date] BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'";
            }
            else 
            {
                sql = "SELECT ID, [Date], OperType, Sign, PartnerID, Qtty AS [Sum], UserID, UserRealtime, ObjectID, [Type], TransactionNumber, EndDate  from payments WHERE [Mode] = 1 AND Qtty <> 0 AND [Date] BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'";
            }
            // Each payment row becomes its own cash or bank document in DataProcessingPayments.
            ds = GlobalData.WHPro.dbApp.ExecuteDataset(sql, "payments");
            
            DataProcessingPayments(ds);



            // Cash-book rows of the period; DataProcessingCashBook drops those for which IsReceipt
            // returns true.
            sql = "SELECT ID, [Date], [Desc] as Description,OperType,Sign,Profit,UserID,UserRealtime,ObjectID from cashbook WHERE [Date] BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'";
            ds = GlobalData.WHPro.dbApp.ExecuteDataset(sql, "cashbook");
            DataProcessingCashBook(ds);

            // Each OperType 6 row gives the produced goods and quantity for
            // DataProcessingProduction, which reads components from OperType 5 rows of the same
            // Acct.
            sql = "SELECT DISTINCT Acct, OperType,UserRealtime, [Date], GoodID, Qtty, ObjectID, Note, UserID  FROM operations WHERE (operations.OperType IN (6) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "')";
            ds = GlobalData.WHPro.dbApp.ExecuteDataset(sql, "operations");
            DataProcessingProduction(ds);


            // ID is selected too, so DISTINCT keeps every OperType 25 row, and each becomes its
            // own document.
            sql = "SELECT DISTINCT Acct, OperType,UserRealtime, [Date], GoodID, Qtty, ObjectID, Note, UserID, [ID]  FROM operations WHERE (operations.OperType IN (25) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "')";
            ds = GlobalData.WHPro.dbApp.ExecuteDataset(sql, "operations");
            DataProcessingComplexProduction(ds);

            // The subquery adds a UserID from one matching operation, which RegistrationFirm needs
            // to pick the firm. InvoiceDate is compared with the raw StartDate and EndDate values,
            // not with day bounds.
            ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.InvoiceNumber,(SELECT TOP 1 UserID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS UserID FROM documents a WHERE a.OperType = 1 AND a.InvoiceDate BETWEEN ? AND ?", "documents", StartDate, EndDate);
            DataProcessingReceivedInvoices(ds);

            ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.InvoiceNumber,(SELECT TOP 1 UserID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS UserID FROM documents a WHERE a.OperType = 2 AND a.InvoiceDate BETWEEN ? AND ?", "documents", StartDate, EndDate);
            DataProcessingIssuedInvoices(ds);
        }

        /// <summary>
        /// Finds the firm code for a row's user. It first takes the registration ID stored under
        /// configuration key configkey49 for that UserID, then the registration marked IsDefault =
        /// -1, then the first registration row. The result goes through GetMyID like SelectFirm's
        /// keys, and the caller adds Prefix. An empty registration table makes Rows[0] throw.
        /// </summary>
        private string RegistrationFirm(DataRow dataRow)
        {

            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Value AS Wanted FROM configuration WHERE [Key] = 'configkey49' AND UserID = " + dataRow["UserID"].ToString(), "configuration");
            if (ds.Tables[0].Rows.Count < 1)
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
            }
            else
            {
                // A configured ID that no longer exists gives no rows and falls through to the
                // default and then to any row below.
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE ID = " + ds.Tables[0].Rows[0]["Wanted"].ToString(), "registration");
            }
            if (ds.Tables[0].Rows.Count < 1)
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
            }
            if (ds.Tables[0].Rows.Count < 1)
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration", "registration");
            }
            
            return GetMyID(ds.Tables[0].Rows[0]["Wanted"], ds.Tables[0].Rows[0]["Code"]);
        }


        /// <summary>
        /// Payment Type 1 is treated as cash and every other type as bank; Sign 1 makes it incoming
        /// and any other sign outgoing. The type's name comes back through description for the
        /// document comment. A Type with no paymenttypes row makes Rows[0] throw.
        /// </summary>
        private MIOperation GetPaymentDocType(DataRow dataRow, out string description)
        {
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Name, PaymentMethod FROM paymenttypes WHERE ID = " + dataRow[("Type")], "paymenttypes");
            description = ds.Tables[0].Rows[0]["Name"].ToString();

            int paymentType = Convert.ToInt32(dataRow["Type"]);

            switch (paymentType)
            {
                case 1: return Convert.ToInt32(dataRow["Sign"]) == 1 ? MIOperation.MoneyIn : MIOperation.MoneyOut;
                default: return Convert.ToInt32(dataRow["Sign"]) == 1 ? MIOperation.MoneyInBank : MIOperation.MoneyOutBank;
            }
        }

        /// <summary>
        /// Turns each payment row into a cash or bank document against the row's partner and
        /// object, with the amount in Sum and the firm taken from the row's user.
        /// </summary>
        private void DataProcessingPayments(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                Document document = new Document();
                document.Items = new List<DocumentItem>();
                // The out argument writes straight into document.Comments; the transaction number
                // is appended a few lines down.
                MIOperation kind = GetPaymentDocType(dataRow, out document.Comments);
                int docNumber = Convert.ToInt32(dataRow["ID"]);
                // Number is Prefix, then the kind as two digits, then the payment ID as six. Kind
                // value 7 and ID 345 give "07000345"; IDs above 999999 simply make it longer.
                document.Number = Prefix + ((int)kind).ToString("00") + docNumber.ToString("000000");
                document.Firm = Prefix + RegistrationFirm(dataRow);
                // The date comes from the Date column and the time of day from UserRealTime, as
                // "yyyy-MM-ddTHH:mm:ss".
                document.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                document.Comments = document.Comments + " " + dataRow["TransactionNumber"].ToString();
                // A PartnerID that is not a number, including DBNull's empty text, gives partner
                // code "1" from GetMyPartnerID.
                document.Consignee = Prefix + GetMyPartnerID(dataRow[("PartnerID")].ToString());
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(dataRow[("ObjectID")].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = Prefix + GetMyPartnerID(dataRow[("PartnerID")].ToString());
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = kind;
                // Every document uses currency Prefix + "1" and rate 1.
                document.Currency = Prefix + "1";
                document.Sum = dataRow[("Sum")].ToString();

                // GetContract needs the partner, firm and currency already in their lookups. On
                // first use of a contract it takes its Нпп before the document's own.
                document.Contract = GetContract(document.PartnerID, document.Firm, kind, document.Currency);

                WriteDocument(document);
            }
        }
        
        /// <summary>
        /// Turns cash-book rows into MoneyIn or MoneyOut documents by Sign, skipping rows for which
        /// IsReceipt returns true.
        /// </summary>
        private void DataProcessingCashBook(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {

                string[] partialKey;
                // IsReceipt fills only index 1 of partialKey; index 2 is read below as the
                // partner, and a null or empty value there falls back to Prefix + "1".
                if (IsReceipt(dataRow, out partialKey)) continue;

                Document document = new Document();
                document.Items = new List<DocumentItem>();
                int sign = Convert.ToInt32(dataRow["Sign"]);
                MIOperation kind = sign == 1 ? MIOperation.MoneyIn : MIOperation.MoneyOut;
                int docNumber = Convert.ToInt32(dataRow["ID"]);
                // Same number shape as payments, but with the cash-book ID.
                document.Number = Prefix + ((int)kind).ToString("00") + docNumber.ToString("000000");
                document.Firm = Prefix + RegistrationFirm(dataRow);
                document.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                document.Comments = dataRow[("Description")].ToString();
                document.Consignee = Prefix + GetMyPartnerID(partialKey[2]);
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(dataRow[("ObjectID")].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = string.IsNullOrEmpty(partialKey[2]) ? Prefix + "1" : Prefix + GetMyPartnerID(partialKey[2]);
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = kind;
                document.Currency = Prefix + "1";
                // The Profit column holds the amount.
                document.Sum = dataRow[("Profit")].ToString();

                document.Contract = GetContract(document.PartnerID, document.Firm, kind, document.Currency);

                WriteDocument(document);
            }
        }


        /// <summary>
        /// Returns true when the part after the first comma of the description matches a
        /// partners.Company. It also returns true when a word whose digits form a ten-digit int
        /// matches an operation's Acct, or, failing that, when the last such word is itself ten
        /// characters long. Otherwise, and on any exception, it returns false.
        /// </summary>
        private bool IsReceipt(DataRow dataRow, out string[] partialKey)
        {
            partialKey = new string[3];

            try
            {
                // Lets pending window messages run once per cash-book row.
                Application.DoEvents();
                string Description = dataRow["Description"].ToString();

                // A description "X, Y" tests "Y" against partners.Company.
                if (Description.Split(',').Length > 1 && !string.IsNullOrEmpty(Description.Split(',')[1].Trim()))
                {
                    if (
                        GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Company = ?", "partners", Description.Split(',')[1].Trim())
                        .Tables[0].Rows.Count > 0)
                        return true;
                }

                foreach (string item in Description.Split(' '))
                {
                    int acct = 0;
                    // Only the digits GlobalData.DigitsOnly keeps from the word are parsed.
                    string strAccount = GlobalData.DigitsOnly(item);
                    // int.TryParse caps the value at 2147483647, so ten-digit strings from
                    // "2147483648" up never parse and are skipped.
                    if (!string.IsNullOrEmpty(strAccount) && int.TryParse(strAccount, out acct) &&
                        strAccount.Length == 10)
                    {
                        object number = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM operations WHERE Acct = ?", acct);
                        if (number != null)
                            return true;
                        partialKey[1] = item;
                    }
                }

                if (partialKey[1].Length == 10)
                    return true;

            }

            catch (Exception)
            {
                return false;
            }

            return false;
        }

        /// <summary>
        /// Builds one document per distinct operation (Acct, OperType) from its lines: prices by
        /// the operation's sign, quantities, VAT and totals, with partner, object and contract
        /// turned into exported codes. Transfers point to the receiving object instead of a
        /// partner. Operations with no lines are skipped.
        /// </summary>
        private void DataProcessing(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                double sum = 0, sumIn = 0, sumOut = 0;

                MIOperation operType = (MIOperation)dataRow[("OperType")];
                int acct = Convert.ToInt32(dataRow[("Acct")]);
                // The DISTINCT rows carry only the Date, so the time of day comes from the first
                // matching row's UserRealTime.
                DateTime operationTime = (DateTime)GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?", new object[] { dataRow[("Acct")], dataRow[("OperType")] });

                Document document = new Document();
                // The SaleOperation is used only as a loader; its baseOperation reports the sign
                // and loads the note and object for the given type and Acct.
                SaleOperation warehouseProOperation = new SaleOperation(GlobalData.WHPro);

                int operSign = warehouseProOperation.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)(byte)operType, acct);

                // Sign 1 takes PriceIn for Price and Sum, anything else PriceOut. Both price sets
                // and their sums are also kept, because WriteDocument picks one set per document
                // kind.
                string fieldPrice = operSign == 1 ? "PriceIn" : "PriceOut";
                string fieldVAT = operSign == 1 ? "VATIn" : "VATOut";

                warehouseProOperation.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)(byte)operType, acct);

                document.Items = new List<DocumentItem>();
                // Type 2 and Acct 1234 give Prefix + "02001234". This is also the key
                // DictOperations stores and the invoices look up.
                document.Number = Prefix + ((int)operType).ToString("00") + acct.ToString("000000");
                document.Firm = Prefix + RegistrationFirm(dataRow);
                document.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + operationTime.ToString("THH:mm:ss");
                document.Comments = warehouseProOperation.Note;
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(warehouseProOperation.baseOperation.ObjectID.ToString());
                document.OutgoingOperationType = "11";
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = Prefix + "1";
                // For a transfer the other side is the ObjectID of the OperType 8 row with the
                // same Acct. WriteDocument writes it as СкладПолучатель through
                // DictObjects[PartnerID]. Transfers get no contract.
                if (operType == MIOperation.Transfer || operType == MIOperation.Transfer2)
                {
                    string object1 = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ObjectID FROM Operations WHERE Acct = ? AND OperType = 8", Convert.ToInt32(dataRow["Acct"])).ToString();
                    document.Consignee = Prefix + GetMyObjectID(object1);
                    document.PartnerID = Prefix + GetMyObjectID(object1);
                }
                else
                {
                    document.Consignee = Prefix + GetMyPartnerID(dataRow[("PartnerID")].ToString());
                    document.PartnerID = Prefix + GetMyPartnerID(dataRow[("PartnerID")].ToString());
                    document.Contract = GetContract(document.PartnerID, document.Firm, operType, document.Currency);
                }

                DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = " + (int)operType + " AND Acct = " + acct, "operations").Tables[0];
                foreach (DataRow row in dt.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = Prefix + GetMyGoodID(row[("GoodID")].ToString());
                    item.CustomDeclaration = "";
                    // Each value is rounded to four places through its text form before
                    // multiplying: price 1.23456 gives "1.2346", which times quantity 3 gives Sum
                    // "3.7038".
                    item.Price = Convert.ToDouble(row[(fieldPrice)].ToString()).ToString("0.0000");
                    item.PriceIn = Convert.ToDouble(row["PriceIn"].ToString()).ToString("0.0000");
                    item.PriceOut = Convert.ToDouble(row["PriceOut"].ToString()).ToString("0.0000");
                    item.Qtty = Convert.ToDouble(row[("Quantity")].ToString()).ToString("0.0000");
                    item.Sum = (Convert.ToDouble(item.Price) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.SumIn = (Convert.ToDouble(item.PriceIn) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.SumOut = (Convert.ToDouble(item.PriceOut) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    // VAT holds the goods' rate text from vatgroups, which is a key into DictVAT.
                    item.VAT = GoodVAT(row[("GoodID")].ToString());
                    // The stored VAT columns are multiplied by quantity, so 0.2 with quantity 3
                    // gives "0.6000".
                    item.VATIn = (Convert.ToDouble(row[("VATIn")].ToString()) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.VATOut = (Convert.ToDouble(row[("VATOut")].ToString()) * Convert.ToDouble(item.Qtty)).ToString("0.0000");

                    document.Items.Add(item);
                    sum = sum + Convert.ToDouble(item.Sum);
                    sumIn = sumIn + Convert.ToDouble(item.SumIn);
                    sumOut = sumOut + Convert.ToDouble(item.SumOut);
                }
                document.Sum = Math.Round(sum, 4).ToString("0.0000");
                document.SumIn = Math.Round(sumIn, 4).ToString("0.0000");
                document.SumOut = Math.Round(sumOut, 4).ToString("0.0000");

                // An operation with no lines writes nothing, and its number never reaches
                // DictOperations.
                if (document.Items.Count > 0)WriteDocument(document);

            }
        }

        /// <summary>
        /// Returns the rate text of the goods' VAT group, or "0" when the goods or its group is not
        /// found.
        /// </summary>
        private string GoodVAT(string goodID)
        {
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT VATValue FROM goods, vatgroups WHERE goods.TaxGroup = vatgroups.ID AND goods.ID = " + goodID, "goods");
            if (ds.Tables[0].Rows.Count > 0) return ds.Tables[0].Rows[0]["VATValue"].ToString();
            else return "0";
        }


        /// <summary>
        /// Merges every operation in one receipt range into a single PointOfSale document for the
        /// device. Lines and totals accumulate across operations, but header fields are overwritten
        /// on each pass, so the header comes from the last operation. Non-sale operations enter
        /// with negative quantities.
        /// </summary>
        private void DataProcessingPointOfSale(DataSet ds, string ECRID)
        {
            // Declared outside the loop, so Sum, SumIn and SumOut become running totals over the
            // whole range.
            double sum = 0, sumIn = 0, sumOut = 0;
            Document document = new Document();
            document.Items = new List<DocumentItem>();

            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                MIOperation operType = (MIOperation)dataRow[("OperType")];
                int acct = Convert.ToInt32(dataRow[("Acct")]);
                DateTime operationTime = (DateTime)GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?", new object[] { dataRow["Acct"], dataRow["OperType"] });

                SaleOperation warehouseProOperation = new SaleOperation(GlobalData.WHPro);

                int operSign = warehouseProOperation.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)(byte)operType, acct);

                // fieldPrice follows the stored operation sign, but the quantity sign is then
                // forced to +1 for Sale and -1 for anything else.
                string fieldPrice = operSign == 1 ? "PriceIn" : "PriceOut";
                string fieldVAT = operSign == 1 ? "VATIn" : "VATOut";

                //Реалните стойности от базата данни.
                operSign = operType == MIOperation.Sale ? 1 : -1;

                warehouseProOperation.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)(byte)operType, acct);

                //За маркетинг бюлетина добави контрагента
                document.PartnerID = Prefix + warehouseProOperation.baseOperation.PartnerID.ToString();

                // Same number shape as DataProcessing; only the last operation's number survives
                // as the POS number.
                document.Number = Prefix + ((int)operType).ToString("00") + acct.ToString("000000");
                document.Firm = Prefix + RegistrationFirm(dataRow);
                document.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + operationTime.ToString("THH:mm:ss");
                
                // The comment names the device; the money document WriteDocument adds after a POS
                // document copies it.
                document.Comments = "ECR ID: " + ECRID;
                
                document.Consignee = Prefix + GetMyPartnerID(warehouseProOperation.baseOperation.PartnerID.ToString());
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(warehouseProOperation.baseOperation.ObjectID.ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = Prefix + GetMyPartnerID(warehouseProOperation.baseOperation.PartnerID.ToString());
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = MIOperation.PointOfSale;
                document.Currency = Prefix + "1";

                // The contract uses the operation's own type, not PointOfSale, so a Sale gives a
                // buyer contract.
                document.Contract = GetContract(document.PartnerID, document.Firm, operType, document.Currency);

                DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations WHERE Acct = ? AND OperType = ?", new object[] { dataRow["Acct"], dataRow["OperType"] }).Tables[0];
                foreach (DataRow row in dt.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = Prefix + GetMyGoodID(row[("GoodID")].ToString());
                    item.CustomDeclaration = "";
                    item.Price = Convert.ToDouble(row[(fieldPrice)].ToString()).ToString("0.0000");
                    item.PriceIn = Convert.ToDouble(row["PriceIn"].ToString()).ToString("0.0000");
                    item.PriceOut = Convert.ToDouble(row["PriceOut"].ToString()).ToString("0.0000");
                    // A refund line of 2 at price 5 becomes Qtty "-2.0000" and Sum "-10.0000",
                    // while its VAT stays positive through Math.Abs.
                    item.Qtty = (Convert.ToDouble(row[("Quantity")].ToString()) * operSign).ToString("0.0000");
                    item.Sum = (Convert.ToDouble(item.Price) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.SumIn = (Convert.ToDouble(item.PriceIn) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.SumOut = (Convert.ToDouble(item.PriceOut) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.VAT = GoodVAT(row[("GoodID")].ToString());
                    item.VATIn = (Convert.ToDouble(row[("VATIn")].ToString()) * Math.Abs(Convert.ToDouble(item.Qtty))).ToString("0.0000");
                    item.VATOut = (Convert.ToDouble(row[("VATOut")].ToString()) * Math.Abs(Convert.ToDouble(item.Qtty))).ToString("0.0000");

                    document.Items.Add(item);
                    sum = sum + Convert.ToDouble(item.Sum);
                    sumIn = sumIn + Convert.ToDouble(item.SumIn);
                    sumOut = sumOut + Convert.ToDouble(item.SumOut);

                    // Lets window messages run after each line, since a range can hold many
                    // operations.
                    Application.DoEvents();
                }
                document.Sum = sum.ToString("0.0000");
                document.SumIn = sumIn.ToString("0.0000");
                document.SumOut = sumOut.ToString("0.0000");
            }

            // Written only when at least one line was found, with the header of the last operation
            // processed.
            if (document.Items.Count > 0) WriteDocument(document);
        }

        /// <summary>
        /// Makes one Production document per OperType 6 row. The row's goods and quantity form the
        /// header, and the OperType 5 lines with the same Acct become components with code and
        /// quantity only. Partner and consignee are fixed to Prefix + "1".
        /// </summary>
        private void DataProcessingProduction(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {

                MIOperation operType = (MIOperation)dataRow[("OperType")];
                int acct = Convert.ToInt32(dataRow[("Acct")]);

                Document document = new Document();
                document.Items = new List<DocumentItem>();
                // Same Prefix + type(2) + Acct(6) number as the other operations.
                document.Number = Prefix + ((int)operType).ToString("00") + acct.ToString("000000");
                document.Firm = Prefix + RegistrationFirm(dataRow);
                document.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                document.Comments = dataRow[("Note")].ToString();
                document.Consignee = Prefix + "1";
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(dataRow[("ObjectID")].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = Prefix + "1";
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = Prefix + "1";
                document.GoodID = Prefix + GetMyGoodID(dataRow[("GoodID")].ToString());
                document.GoodQtty = Convert.ToDouble(dataRow[("Qtty")].ToString()).ToString("0.0000");

                // Components carry only code and quantity; no price or VAT is exported for them.
                DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 5 AND Acct = " + acct, "operations").Tables[0];
                foreach (DataRow row in dt.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = Prefix + GetMyGoodID(row[("GoodID")].ToString());
                    item.CustomDeclaration = "";
                    item.Qtty = Convert.ToDouble(row[("Quantity")].ToString()).ToString("0.0000");

                    document.Items.Add(item);
                }

                if (document.Items.Count > 0) WriteDocument(document);
            }
        }

        /// <summary>
        /// Makes one document per OperType 25 row; each shares its Acct's OperType 24 components in
        /// proportion. K is this row's quantity over the sum of all rows of that Acct. Outputs 3
        /// and 1 give K 0.75 and 0.25, so a component line of 8 splits into 6.000000 and 2.000000.
        /// </summary>
        private void DataProcessingComplexProduction(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                MIOperation operType = (MIOperation)dataRow[("OperType")];
                int acct = Convert.ToInt32(dataRow[("Acct")]);

                // The sum covers every OperType 25 row of the Acct, so the K values of one Acct
                // add up to 1.
                double SummForComplectRelation = Convert.ToDouble(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM operations WHERE Acct = " + acct + " AND OperType = " + ((int)operType).ToString()));

                Document document = new Document();
                document.Items = new List<DocumentItem>();
                string docNumber = Convert.ToInt32(dataRow[("ID")]).ToString();
                // The last two digits of the row ID, zero-padded, keep documents of one Acct
                // apart: ID 1234 adds "34" and ID 7 adds "07". Two rows of one Acct whose IDs end
                // in the same two digits get the same number.
                docNumber = docNumber.Length >= 2 ? docNumber.Substring(docNumber.Length - 2, 2) : docNumber.PadLeft(2, '0');

                document.Number = Prefix + ((int)operType).ToString("00") + acct.ToString("000000") + docNumber;
                document.Firm = Prefix + RegistrationFirm(dataRow);
                document.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                document.Comments = dataRow[("Note")].ToString();
                document.Consignee = Prefix + "1";
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(dataRow[("ObjectID")].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = Prefix + "1";
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = Prefix + "1";
                document.GoodID = Prefix + GetMyGoodID(dataRow[("GoodID")].ToString());
                document.GoodQtty = Convert.ToDouble(dataRow[("Qtty")].ToString()).ToString("0.0000");
                document.K = Convert.ToDouble(dataRow[("Qtty")].ToString()) / SummForComplectRelation;

                DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 24 AND Acct = " + acct, "operations").Tables[0];
                foreach (DataRow row in dt.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = Prefix + GetMyGoodID(row[("GoodID")].ToString());
                    item.CustomDeclaration = "";
                    item.Qtty = (Convert.ToDouble(row[("Quantity")].ToString()) * document.K).ToString("0.000000");

                    document.Items.Add(item);
                }

                if (document.Items.Count > 0) WriteDocument(document);
            }
        }

        /// <summary>
        /// Makes one issued-invoice document per invoice number. The first documents row gives
        /// date, comment and base operation. Every distinct (Acct, OperType) under that number
        /// becomes a line pointing to its operation document, and SumIn adds up their PriceOut ×
        /// Qtty totals.
        /// </summary>
        private void DataProcessingIssuedInvoices(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                // Rows[0] of all documents rows with that number, so with several rows the first
                // one returned is used.
                var documents = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents a WHERE InvoiceNumber = ?", dataRow[("InvoiceNumber")]).Tables[0].Rows[0];

                MIOperation invoiceKind = MIOperation.ComplexInvoiceSale;
                long invoiceNumber = Convert.ToInt64(dataRow[("InvoiceNumber")]);
                string invNumFull = dataRow[("InvoiceNumber")].ToString();
                Document document = new Document();
                document.Items = new List<DocumentItem>();
                // Ten digits, zero-padded, so invoice 123 gives Prefix + "0000000123".
                document.Number = Prefix + invoiceNumber.ToString("0000000000");
                document.Firm = Prefix + RegistrationFirm(dataRow);
                document.Date = ((DateTime)documents["InvoiceDate"]).ToString("yyyy-MM-ddT00:00:00");
                document.Comments = documents["Description"].ToString();
                document.Consignee = Prefix + "1";
                // Built in the same Prefix + type(2) + Acct(6) form as operation numbers, so it
                // finds the operation in DictOperations.
                document.BaseDocument = Prefix + Convert.ToInt32(documents["OperType"]).ToString("00") + Convert.ToInt32(documents["Acct"]).ToString("000000");
                document.SumIn = "0";

                // The partner is the first PartnerID ExecuteScalar returns for the base operation.
                document.PartnerID = Prefix + GetMyPartnerID(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT DISTINCT PartnerID FROM Operations WHERE Acct = ? AND OperType = ?", Convert.ToInt32(documents["Acct"]), Convert.ToInt32(documents["OperType"])).ToString());
                document.DocType = invoiceKind;

                document.Currency = Prefix + "1";
                document.Contract = GetContract(document.PartnerID, document.Firm, invoiceKind, document.Currency);

                DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType FROM Documents WHERE InvoiceNumber = ?", new object[] { invNumFull }).Tables[0];
                foreach (DataRow row in dt.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    // Line codes are operation numbers that WriteDocument looks up in
                    // DictOperations. An operation not exported earlier in this file makes the
                    // whole invoice fail there and be logged.
                    item.Code = Prefix + Convert.ToInt32(row["OperType"]).ToString("00") + Convert.ToInt32(row["Acct"]).ToString("000000");
                    // Each operation's SUM(Round(PriceOut,4) × Round(Qtty,4)) is rounded to four
                    // places and added, so 100.5 and 20 give "120.5000".
                    document.SumIn = (Convert.ToDouble(document.SumIn) + Math.Round(Convert.ToDouble(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Round(PriceOut,4)*Round(Qtty,4)) FROM Operations WHERE OperType = ? AND Acct = ?", Convert.ToInt32(row["OperType"]), Convert.ToInt32(row["Acct"]))), 4)).ToString("0.0000");

                    document.Items.Add(item);
                }

                WriteDocument(document);
            }
        }

        /// <summary>
        /// Same as DataProcessingIssuedInvoices, but for OperType 1 documents, with PriceIn totals
        /// and the purchase-side invoice kind.
        /// </summary>
        private void DataProcessingReceivedInvoices(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                var documents = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE InvoiceNumber = ?", dataRow[("InvoiceNumber")]).Tables[0].Rows[0];

                MIOperation invoiceKind = MIOperation.ComplexInvoicePurchase;
                long invoiceNumber = Convert.ToInt64(dataRow[("InvoiceNumber")]);
                string invNumFull = dataRow[("InvoiceNumber")].ToString();
                Document document = new Document();
                document.Items = new List<DocumentItem>();
                document.Number = Prefix + invoiceNumber.ToString("0000000000");
                document.Firm = Prefix + RegistrationFirm(dataRow);
                document.Date = ((DateTime)documents["InvoiceDate"]).ToString("yyyy-MM-ddT00:00:00");
                document.Comments = documents["Description"].ToString();
                document.Consignee = Prefix + "1";
                document.BaseDocument = Prefix + Convert.ToInt32(documents["OperType"]).ToString("00") + Convert.ToInt32(documents["Acct"]).ToString("000000");
                document.SumIn = "0";

                document.PartnerID = Prefix + GetMyPartnerID(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT DISTINCT PartnerID FROM Operations WHERE Acct = ? AND OperType = ?", Convert.ToInt32(documents["Acct"]), Convert.ToInt32(documents["OperType"])).ToString());
                document.DocType = invoiceKind;

                document.Currency = Prefix + "1";
                document.Contract = GetContract(document.PartnerID, document.Firm, invoiceKind, document.Currency);

                DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType FROM Documents WHERE InvoiceNumber = ?", new object[] { invNumFull }).Tables[0];
                foreach (DataRow row in dt.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = Prefix + Convert.ToInt32(row["OperType"]).ToString("00") + Convert.ToInt32(row["Acct"]).ToString("000000");
                    // Received invoices total purchase prices, PriceIn × Qtty, per base operation.
                    document.SumIn = (Convert.ToDouble(document.SumIn) + Math.Round(Convert.ToDouble(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Round(PriceIn,4)*Round(Qtty,4)) FROM Operations WHERE OperType = ? AND Acct = ?", Convert.ToInt32(row["OperType"]), Convert.ToInt32(row["Acct"]))), 4)).ToString("0.0000");

                    document.Items.Add(item);
                }

                WriteDocument(document);
            }
        }

        

        /// <summary>
        /// Writes one document, plus a cash receipt after a PointOfSale one, unless
        /// DocumentTypesList excludes its kind. The XML goes to a separate fragment writer and
        /// reaches the file only at the end. Any exception is logged by message and the document
        /// dropped, while LinkNumber keeps the numbers it already used.
        /// </summary>
        private void WriteDocument(Document document)
        {
            // An empty DocumentTypesList lets every kind through; with a list, a kind not named in
            // the switch below is let through too.
            if (!string.IsNullOrEmpty(DocumentTypesList))
            {
                switch (document.DocType)
                {
                    case MIOperation.Purchase:      if (!DocumentTypesList.Contains(LocaleString("Purchase")))      return; break;
                    case MIOperation.Sale:          if (!DocumentTypesList.Contains(LocaleString("Sale")))          return; break;
                    case MIOperation.StockTaking:   if (!DocumentTypesList.Contains(LocaleString("StockTaking")))   return; break;
                    case MIOperation.Transfer:      if (!DocumentTypesList.Contains(LocaleString("Transfer")))      return; break;
                    case MIOperation.Waste:         if (!DocumentTypesList.Contains(LocaleString("Waste")))         return; break;
                    case MIOperation.PointOfSale:           if (!DocumentTypesList.Contains(LocaleString("POS")))           return; break;
                    case MIOperation.WriteOff:      if (!DocumentTypesList.Contains(LocaleString("WriteOff")))      return; break;
                    case MIOperation.Production2:    if (!DocumentTypesList.Contains(LocaleString("Production")))    return; break;
                    // Complex production is filtered under the same "Production" setting and then
                    // exported as Production2.
                    case MIOperation.ComplexProduction2:  if (!DocumentTypesList.Contains(LocaleString("Production")))    return;
                                                    document.DocType = MIOperation.Production2;                      break;

                   
                    case MIOperation.ComplexInvoicePurchase:     if (!DocumentTypesList.Contains(LocaleString("ReceivedInvoices")))      return; break;
                    case MIOperation.ComplexInvoiceSale:    if (!DocumentTypesList.Contains(LocaleString("IssuedInvoices")))      return; break;
                    case MIOperation.Refund      :  if (!DocumentTypesList.Contains(LocaleString("Refund")))      return; break;
                    // All four money kinds share the "CashRegister" setting.
                    case MIOperation.MoneyIn      :  if (!DocumentTypesList.Contains(LocaleString("CashRegister")))      return; break;
                    case MIOperation.MoneyOut     :  if (!DocumentTypesList.Contains(LocaleString("CashRegister")))      return; break;
                    case MIOperation.MoneyInBank   :  if (!DocumentTypesList.Contains(LocaleString("CashRegister")))      return; break;
                    case MIOperation.MoneyOutBank  :  if (!DocumentTypesList.Contains(LocaleString("CashRegister")))      return; break;

                       
                }
            }

            
            // Renames ComplexProduction2 also when no filter is set, since the switch above runs
            // only with a non-empty list.
            if (document.DocType == MIOperation.ComplexProduction2) document.DocType = MIOperation.Production2; // За производство.




            // The document is written apart and copied to the file only once whole, so a document
            // that fails part-way leaves no open element behind it.
            var documentText = new StringBuilder();
            // Fragment conformance allows several top-level Объект elements, which PointOfSale
            // needs for its second document.
            XmlWriter documentWriter = XmlWriter.Create(documentText, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment, Indent = true, IndentChars = "\t" });
            XMLObject xmlObj = new XMLObject(documentWriter);

            try
            {
                // Throws, and so drops the document, for a kind with no OperationLink entry.
                xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), OperationLink[document.DocType], ExchangeRules[OperationLink[document.DocType]]);

                xmlObj.WriteLinkStartElement(LinkNumber.ToString());
                // Date and number identify the document in 1C; DictOperations stores the same pair
                // as its reference.
                xmlObj.WriteProperty("Дата", "Дата", document.Date);
                xmlObj.WriteProperty("Номер", "Строка", document.Number);
                xmlObj.WriteLinkEndElement();

                switch (document.DocType)
                {
                    #region Purchase
                    case MIOperation.Purchase:

                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        // Each WritePropertyRaw of a lookup throws KeyNotFoundException if the
                        // code was not exported earlier, e.g. a firm missing from DictFirm.
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПоступлениеТоваровУслуг", "ПокупкаКомиссия");
                        xmlObj.WriteProperty("ДатаВходящегоДокумента", "Дата", document.Date);
                        xmlObj.WriteProperty("НомерВходящегоДокумента", "Строка", document.Number);
                        xmlObj.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObj.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        // Purchase totals use purchase prices (SumIn); Sale, Refund and POS use
                        // SumOut.
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        xmlObj.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПоставщиками");
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        xmlObj.WriteProperty("НДСВключенВСтоимость", "Булево", "true");
                        xmlObj.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);

                        break;
                    #endregion Purchase
                    #region Sale
                    case MIOperation.Sale:

                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРеализацияТоваров", "ПродажаКомиссия");
                        xmlObj.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObj.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        xmlObj.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        xmlObj.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        xmlObj.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        break;
                    #endregion Sale
                    #region StockTaking
                    case MIOperation.StockTaking:

                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        break;
                    #endregion StockTaking
                    #region Transfer
                    case MIOperation.Transfer:
                    case MIOperation.Transfer2:

                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПеремещениеТоваров", "ТоварыПродукция");
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        // The sender is the operation's object and the receiver the object
                        // DataProcessing placed in PartnerID.
                        xmlObj.WritePropertyRaw("СкладОтправитель", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObj.WritePropertyRaw("СкладПолучатель", Guides["Object"], DictObjects[document.PartnerID]);
                        break;
                    #endregion Transfer
                    #region Refund
                    case MIOperation.Refund:

                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийВозвратТоваровОтПокупателя", "ПродажаКомиссия");
                        xmlObj.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObj.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        xmlObj.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        xmlObj.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "НДСпоПриобретеннымМПЗ");
                        xmlObj.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        xmlObj.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        break;
                    #endregion Refund
                    #region Waste
                    case MIOperation.Waste:

                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийВозвратТоваровПоставщику", "ПокупкаКомиссия");
                        xmlObj.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObj.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("НДСВключенВСтоимость", "Булево", "true");
                        xmlObj.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WriteProperty("Проведен", "Булево", "");
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        // Uses the single income/expense entry written by WriteInOutType.
                        xmlObj.WritePropertyRaw("СтатьяДоходовИРасходов", Guides["OtherInOut"], DictOtherInOut["ПрочиеВнереализационныеДоходыРасходы"]);
                        xmlObj.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObj.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПоставщиками");
                        xmlObj.WriteProperty("СчетУчетаДоходовБУ", "ПланСчетовСсылка.Хозрасчетный", "ПрочиеДоходы");
                        xmlObj.WriteProperty("СчетУчетаДоходовНУ", "ПланСчетовСсылка.Налоговый", "ВнереализационныеДоходы");
                        xmlObj.WriteProperty("СчетУчетаРасходовБУ", "ПланСчетовСсылка.Хозрасчетный", "ПрочиеРасходы");
                        xmlObj.WriteProperty("СчетУчетаРасходовНУ", "ПланСчетовСсылка.Налоговый", "ВнереализационныеРасходы");
                        xmlObj.WriteProperty("СчетУчетаРасчетовПоПретензиям", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоПретензиям");
                        break;
                    #endregion Waste
                    #region POS
                    case MIOperation.PointOfSale:

                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("УчитыватьНДС", "Булево", "true");
                        xmlObj.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        xmlObj.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WriteProperty("КратностьДокумента", "Число", "1");
                        xmlObj.WriteProperty("КурсДокумента", "Число", "1");
                        xmlObj.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "КассаОрганизации");
                        break;
                    #endregion POS
                    #region WriteOff
                    case MIOperation.WriteOff:

                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WriteProperty("Основание", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийСписаниеТоваров", "ТоварыПродукция");
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        xmlObj.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        break;
                    #endregion WriteOff
                    #region Production
                    case MIOperation.Production2:
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийКомплектацияНоменклатуры", "Комплектация");
                        xmlObj.WriteProperty("НДСвСтоимостиТоваров", "ПеречислениеСсылка.ДействиеНДСВСтоимостиТоваров", "НеИзменять");
                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);

                        // The produced goods and its quantity; components follow in the
                        // Комплектующие table part.
                        xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[document.GoodID]);
                        xmlObj.WriteProperty("Количество", "Число", document.GoodQtty);
                        xmlObj.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "ГотоваяПродукция");
                        break;
                    #endregion Production
                    #region InInvoice
                    case MIOperation.ComplexInvoicePurchase:
                        // The base purchase operation must already be in DictOperations.
                        xmlObj.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[document.BaseDocument]);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
                        xmlObj.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.SumIn);

                        break;
                    #endregion InInvoice
                    #region OutInvoice
                    case MIOperation.ComplexInvoiceSale:
                        xmlObj.WritePropertyRaw("ДокументОснование", "ДокументСсылка.РеализацияТоваровУслуг", DictOperations[document.BaseDocument]);
                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObj.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        xmlObj.WriteProperty("СформированПриВводеНачальныхОстатковНДС", "Булево", "false");
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObj.WriteProperty("Проведен", "Булево", "false");
                        break;
                    #endregion OutInvoice
                    #region CashIn
                    case MIOperation.MoneyIn:
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WriteProperty("Основание", "Строка", document.Comments);
                        xmlObj.WriteProperty("Приложение", "Строка", "");
                        xmlObj.WriteProperty("ПринятоОт", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ОплатаПокупателя");
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        xmlObj.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "КассаОрганизации");

                        xmlObj.WriteTablePartStartElement("РасшифровкаПлатежа");
                        xmlObj.WriteRecordStartElement();

                        // Incoming cash uses the СредстваПолученныеОтПокупателейИЗаказчиков entry;
                        // outgoing cash and bank use the ОплатаОборотныхАктивов one.
                        xmlObj.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", Guides["MoneyFlow"], DictMoneyFlowStates["СредстваПолученныеОтПокупателейИЗаказчиков"]);
                        xmlObj.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        // DictVAT["0"] gives the zero-rate value from the extra group SelectVATs
                        // adds.
                        xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
                        xmlObj.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        xmlObj.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        xmlObj.WriteProperty("СуммаНДС", "Число", "");
                        xmlObj.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        xmlObj.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        xmlObj.WriteRecordEndElement();
                        xmlObj.WriteTablePartEndElement();

                        break;
                    #endregion CashIn
                    #region CashOut
                    case MIOperation.MoneyOut:
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WriteProperty("Выдать", "Строка", "");
                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObj.WriteProperty("Основание", "Строка", document.Comments);
                        xmlObj.WriteProperty("ПоДокументу", "Строка", "");
                        xmlObj.WriteProperty("Приложение", "Строка", "");
                        xmlObj.WriteProperty("ПометкаУдаления", "Булево", "");
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРКО", "ОплатаПоставщику");
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        xmlObj.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "КассаОрганизации");

                        xmlObj.WriteTablePartStartElement("РасшифровкаПлатежа");
                        xmlObj.WriteRecordStartElement();
                        xmlObj.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", Guides["MoneyFlow"], DictMoneyFlowStates["ОплатаОборотныхАктивов"]);
                        xmlObj.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
                        xmlObj.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        xmlObj.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        xmlObj.WriteProperty("СуммаНДС", "Число", "");
                        xmlObj.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        xmlObj.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        xmlObj.WriteRecordEndElement();
                        xmlObj.WriteTablePartEndElement();
                        break;
                    #endregion  CashOut
                    #region PaymentIn
                    case MIOperation.MoneyInBank:
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WriteProperty("НазначениеПлатежа", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObj.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", Guides["MoneyFlow"], DictMoneyFlowStates["СредстваПолученныеОтПокупателейИЗаказчиков"]);
                        xmlObj.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПоступлениеБезналичныхДенежныхСредств", "ОплатаПокупателя");
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.Sum);

                        xmlObj.WriteTablePartStartElement("РасшифровкаПлатежа");
                        xmlObj.WriteRecordStartElement();
                        xmlObj.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        xmlObj.WriteProperty("СуммаНДС", "Число", "");
                        xmlObj.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        xmlObj.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        xmlObj.WriteRecordEndElement();
                        xmlObj.WriteTablePartEndElement();
                        break;
                    #endregion PaymentIn
                    #region PaymentOut
                    case MIOperation.MoneyOutBank:
                        xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                        xmlObj.WriteProperty("НазначениеПлатежа", "Строка", document.Comments);
                        xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийППИсходящее", "ОплатаПоставщику");
                        xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                        xmlObj.WriteProperty("СуммаДокумента", "Число", document.Sum);

                        xmlObj.WriteTablePartStartElement("РасшифровкаПлатежа");
                        xmlObj.WriteRecordStartElement();
                        xmlObj.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", Guides["MoneyFlow"], DictMoneyFlowStates["ОплатаОборотныхАктивов"]);
                        xmlObj.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        xmlObj.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        xmlObj.WriteProperty("СуммаНДС", "Число", "");
                        xmlObj.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        xmlObj.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        xmlObj.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        xmlObj.WriteRecordEndElement();
                        xmlObj.WriteTablePartEndElement();
                        break;
                    #endregion PaymentOut
                }
                // Without braces this if governs only the switch that follows. A table part is
                // opened only when there are lines, and the close further down repeats the same
                // test.
                if (document.Items.Count > 0)

                switch (document.DocType)
                {
                    case MIOperation.ComplexInvoicePurchase:
                        xmlObj.WriteTablePartStartElement("ДокументыОснования"); break;
                    case MIOperation.ComplexInvoiceSale:
                        xmlObj.WriteTablePartStartElement("ДокументыОснования"); break;
                    case MIOperation.Production2:
                        xmlObj.WriteTablePartStartElement("Комплектующие"); break;
                    default:
                        // Other kinds use the default table part name Товары.
                        xmlObj.WriteTablePartStartElement(); break;
                }
                   

                string Key;
                // The first document with a number wins; a later one with the same number keeps
                // the earlier reference. The entry is made before the lines are written.
                if (!DictOperations.TryGetValue(document.Number, out Key))
                {
                    DictOperations.Add(
                        document.Number,
                        "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">"
                        + "<Свойство Имя=\"Номер\" Тип=\"Строка\">"
                        + "<Значение>" + document.Number + "</Значение>"
                        + "</Свойство>"
                        + "<Свойство Имя=\"Дата\" Тип=\"Дата\">"
                        + "<Значение>" + document.Date + "</Значение>"
                        + "</Свойство>"
                        + "</Ссылка>"
                        );
                }

                foreach (DocumentItem row in document.Items)
                {
                    switch (document.DocType)
                    {
                        #region Documents Body
                        case MIOperation.ComplexInvoicePurchase:
                            xmlObj.WriteRecordStartElement();
                            xmlObj.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[row.Code]);
                            xmlObj.WriteRecordEndElement();
                            break;                        
                        case MIOperation.ComplexInvoiceSale:
                            xmlObj.WriteRecordStartElement();
                            xmlObj.WritePropertyRaw("ДокументОснование", "ДокументСсылка.РеализацияТоваровУслуг", DictOperations[row.Code]);
                            xmlObj.WriteRecordEndElement();
                            break;
                        case MIOperation.Production2:
                            xmlObj.WriteRecordStartElement();
                            xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[row.Code]);
                            xmlObj.WriteProperty("Количество", "Число", row.Qtty);
                            xmlObj.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "СырьеИМатериалы");
                            xmlObj.WriteRecordEndElement();
                            break;
                        #endregion Documents Body
                        #region Purchase Body
                        case MIOperation.Purchase:
                            xmlObj.WriteRecordStartElement();

                            xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[row.Code]);
                            // Purchase lines use the In values; Sale, Refund and POS lines use the
                            // Out values.
                            xmlObj.WriteProperty("СуммаНДС", "Число", row.VATIn);
                            xmlObj.WriteProperty("Количество", "Число", row.Qtty);
                            xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[row.VAT]);
                            xmlObj.WriteProperty("Сумма", "Число", row.SumIn);
                            xmlObj.WriteProperty("Цена", "Число", row.PriceIn);
                            xmlObj.WriteProperty("НомерГТД", Guides["CustomDocument"], null);
                            xmlObj.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "НДСпоПриобретеннымМПЗ");
                            xmlObj.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteRecordEndElement();
                            break;
                        #endregion Purchase Body
                        #region Sale Body
                        case MIOperation.Sale:
                            xmlObj.WriteRecordStartElement();
                            xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[row.Code]);
                            xmlObj.WriteProperty("СуммаНДС", "Число", row.VATOut);
                            xmlObj.WriteProperty("Количество", "Число", row.Qtty);
                            xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[row.VAT]);
                            xmlObj.WriteProperty("Сумма", "Число", row.SumOut);
                            xmlObj.WriteProperty("Цена", "Число", row.PriceOut);
                            xmlObj.WriteProperty("СчетДоходовБУ", "ПланСчетовСсылка.Хозрасчетный", "ВыручкаНеЕНВД");
                            xmlObj.WriteProperty("СчетДоходовНУ", "ПланСчетовСсылка.Налоговый", "ВыручкаОтРеализацииПокупныхТоваров");
                            xmlObj.WriteProperty("СчетРасходовБУ", "ПланСчетовСсылка.Хозрасчетный", "СебестоимостьПродажНеЕНВД");
                            xmlObj.WriteProperty("СчетРасходовНУ", "ПланСчетовСсылка.Налоговый", "СебестоимостьПродаж");
                            xmlObj.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Хозрасчетный", "НДС");
                            xmlObj.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteRecordEndElement();
                            break;                       
                        #endregion Sale Body
                        #region StockTaking Body
                        case MIOperation.StockTaking:
                            xmlObj.WriteRecordStartElement();
                            xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[row.Code]);
                            // A positive quantity is written as the counted amount against a book
                            // amount of 0. A negative one becomes the book amount with its leading
                            // sign cut off, so "-3.0000" gives КоличествоУчет "3.0000" and
                            // Количество "0".
                            if (Convert.ToDouble(row.Qtty) > 0)
                            {
                                xmlObj.WriteProperty("КоличествоУчет", "Число", "0");
                                xmlObj.WriteProperty("Количество", "Число", row.Qtty);
                            }                                
                            else
                            {
                                xmlObj.WriteProperty("КоличествоУчет", "Число", row.Qtty.Substring(1));
                                xmlObj.WriteProperty("Количество", "Число", "0");
                            }
                                
                            xmlObj.WriteProperty("Сумма", "Число", row.SumIn);
                            xmlObj.WriteProperty("Цена", "Число", row.PriceIn);
                            xmlObj.WriteRecordEndElement();
                            break;
                        #endregion StockTaking Body
                        #region Transfer Body
                        case MIOperation.Transfer:
                        case MIOperation.Transfer2:
                            xmlObj.WriteRecordStartElement();
                            xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[row.Code]);
                            xmlObj.WriteProperty("Количество", "Число", row.Qtty);
                            xmlObj.WriteProperty("Цена", "Число", row.PriceIn);
                            xmlObj.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("НовыйСчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("НовыйСчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteRecordEndElement();
                            break;
                        #endregion Transfer Body
                        #region Refund Body
                        case MIOperation.Refund:
                            xmlObj.WriteRecordStartElement();


                            xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[row.Code]);
                            xmlObj.WriteProperty("СуммаНДС", "Число", row.VATOut);
                            xmlObj.WriteProperty("НомерГТД", Guides["CustomDocument"], null);
                            // Себестоимость takes the purchase-price sum, while Сумма and Цена
                            // take sale values.
                            xmlObj.WriteProperty("Себестоимость", "Число", row.SumIn);
                            xmlObj.WriteProperty("Количество", "Число", row.Qtty);
                            xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[row.VAT]);
                            xmlObj.WriteProperty("Сумма", "Число", row.SumOut);
                            xmlObj.WriteProperty("Цена", "Число", row.PriceOut);
                            xmlObj.WriteProperty("СчетДоходовБУ", "ПланСчетовСсылка.Хозрасчетный", "ПрочиеДоходы");
                            xmlObj.WriteProperty("СчетДоходовНУ", "ПланСчетовСсылка.Налоговый", "ВнереализационныеДоходы");
                            xmlObj.WriteProperty("СчетРасходовБУ", "ПланСчетовСсылка.Хозрасчетный", "ПрочиеРасходы");
                            xmlObj.WriteProperty("СчетРасходовНУ", "ПланСчетовСсылка.Налоговый", "ВнереализационныеРасходы");
                            xmlObj.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Хозрасчетный", "НДС");
                            xmlObj.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteRecordEndElement();

                            break;
                        #endregion Refund Body
                        #region Waste Body
                        case MIOperation.Waste:
                            xmlObj.WriteRecordStartElement();
                            xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[row.Code]);
                            xmlObj.WriteProperty("СуммаНДС", "Число", row.VATIn);
                            xmlObj.WriteProperty("Количество", "Число", row.Qtty);
                            xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[row.VAT]);
                            xmlObj.WriteProperty("Сумма", "Число", row.SumIn);
                            xmlObj.WriteProperty("Цена", "Число", row.PriceIn);
                            xmlObj.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "НДСпоПриобретеннымМПЗ");
                            xmlObj.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteRecordEndElement();
                            break;
                        #endregion Waste Body
                        #region POS Body
                        case MIOperation.PointOfSale:
                            xmlObj.WriteRecordStartElement();
                            xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[row.Code]);
                            xmlObj.WriteProperty("СуммаНДС", "Число", row.VATOut);
                            xmlObj.WriteProperty("Количество", "Число", row.Qtty);
                            xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[row.VAT]);
                            xmlObj.WriteProperty("Сумма", "Число", row.SumOut);
                            xmlObj.WriteProperty("Цена", "Число", row.PriceOut);
                            xmlObj.WriteProperty("НомерГТД", Guides["CustomDocument"], null);
                            xmlObj.WriteProperty("СчетДоходовБУ", "ПланСчетовСсылка.Хозрасчетный", "ВыручкаНеЕНВД");
                            xmlObj.WriteProperty("СчетДоходовНУ", "ПланСчетовСсылка.Налоговый", "ВыручкаОтРеализацииПокупныхТоваров");
                            xmlObj.WriteProperty("СчетРасходовБУ", "ПланСчетовСсылка.Хозрасчетный", "СебестоимостьПродажНеЕНВД");
                            xmlObj.WriteProperty("СчетРасходовНУ", "ПланСчетовСсылка.Налоговый", "СебестоимостьПродаж");
                            xmlObj.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Хозрасчетный", "НДС");
                            xmlObj.WriteRecordEndElement();
                            break;
                        #endregion POS Body
                        #region WriteOff Body
                        case MIOperation.WriteOff:
                            xmlObj.WriteRecordStartElement();
                            xmlObj.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[row.Code]);
                            xmlObj.WriteProperty("Количество", "Число", row.Qtty);
                            xmlObj.WriteProperty("НомерГТД", Guides["CustomDocument"], null);
                            xmlObj.WriteProperty("СчетУчетаБУ", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteProperty("СчетУчетаНУ", "ПланСчетовСсылка.Налоговый", "ТоварыВРозничнойТорговле");
                            xmlObj.WriteRecordEndElement();
                            break;
                        #endregion WriteOff Body
                        #region Payments Body
                        case MIOperation.MoneyIn:
                        case MIOperation.MoneyOut:
                        case MIOperation.MoneyInBank:
                        case MIOperation.MoneyOutBank:
                            // Payment kinds carry no lines; their single payment row was already
                            // written in the header switch.
                            break;
                        #endregion Payments Body
                    }

                }

                // Closes the table part opened under the same Items test above.
                if (document.Items.Count > 0) xmlObj.WriteTablePartEndElement();
                xmlObj.WriteObjectEndElement();

                //Добавено отделно да се възстанови целия документ!!!
                if (document.DocType == MIOperation.PointOfSale)
                {
                    // A PointOfSale document is followed by a MoneyIn document for the same total.
                    // It reuses the POS date, comment, partner and contract, with number "C" + the
                    // POS number and amount SumOut.
                    xmlObj.WriteObjectStartElement((++LinkNumber).ToString(), OperationLink[MIOperation.MoneyIn], ExchangeRules[OperationLink[MIOperation.MoneyIn]]);

                    xmlObj.WriteLinkStartElement(LinkNumber.ToString());
                    xmlObj.WriteProperty("Дата", "Дата", document.Date);
                    // The "C" keeps this number apart from the POS number it repeats.
                    xmlObj.WriteProperty("Номер", "Строка", "C" + document.Number);
                    xmlObj.WriteLinkEndElement();
                    xmlObj.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                    xmlObj.WriteProperty("Комментарий", "Строка", document.Comments);
                    xmlObj.WriteProperty("Основание", "Строка", document.Comments);
                    xmlObj.WriteProperty("Приложение", "Строка", "");
                    xmlObj.WriteProperty("ПринятоОт", "Строка", document.Comments);
                    xmlObj.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                    xmlObj.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ОплатаПокупателя");
                    xmlObj.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                    xmlObj.WriteProperty("ОтражатьВНалоговомУчете", "Булево", "true");
                    xmlObj.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                    xmlObj.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "КассаОрганизации");

                    xmlObj.WriteTablePartStartElement("РасшифровкаПлатежа");
                    xmlObj.WriteRecordStartElement();

                    xmlObj.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", Guides["MoneyFlow"], DictMoneyFlowStates["СредстваПолученныеОтПокупателейИЗаказчиков"]);
                    xmlObj.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                    xmlObj.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
                    xmlObj.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                    xmlObj.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                    xmlObj.WriteProperty("СуммаНДС", "Число", "");
                    xmlObj.WriteProperty("СуммаПлатежа", "Число", document.SumOut);
                    xmlObj.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                    xmlObj.WriteProperty("СуммаВзаиморасчетов", "Число", document.SumOut);
                    xmlObj.WriteRecordEndElement();
                    xmlObj.WriteTablePartEndElement();

                    xmlObj.WriteObjectEndElement();
                }
                // Only after everything above succeeded is the fragment flushed and pasted into
                // the export file in one WriteRaw.
                documentWriter.Flush();
                __xmlWriter.WriteRaw(documentText.ToString());
            }
            catch (Exception ex)
            {
                // Only the message is logged. Nothing of the failed document is in the file, but a
                // DictOperations entry made above stays.
                Logger.RegisterMessage(this, ex.Message);
            }
        }

        /// <summary>
        /// Turns a partner ID into its export code through GetMyID. A non-numeric ID, including
        /// null or empty, gives "1" directly. A failed lookup is logged and leaves code null, so
        /// GetMyID falls back to "I" + ID unless UseInternalID is on.
        /// </summary>
        private string GetMyPartnerID(string id)
        {
            int v = 0;
            if (!Int32.TryParse(id, out v)) return "1";

            // The ID is put into the SQL only after TryParse has shown it is an integer.
            string sql = "SELECT Code FROM partners WHERE ID = " + id;
            object code = null;

            try
            {
                code = GlobalData.WHPro.dbApp.ExecuteScalar(sql);
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message + " PartnerID:" + id);
            }
            return GetMyID(id, code);
        }

        /// <summary>
        /// Unlike GetMyPartnerID, the ID is neither checked nor caught, so a bad ID throws to the
        /// caller.
        /// </summary>
        private string GetMyObjectID(string id)
        {
            object code = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM objects WHERE ID = " + id);
            return GetMyID(id, code);
        }

        /// <summary>
        /// Same as GetMyObjectID, for goods; the result matches the keys SelectItems stored.
        /// </summary>
        private string GetMyGoodID(string id)
        {
            object code = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM goods WHERE ID = " + id);
            return GetMyID(id, code);
        }

        /// <summary>
        /// Chooses the export code: the raw ID when UseInternalID is on, otherwise the trimmed Code
        /// if it is not blank, else "I" + ID. ID 42 with Code " A7 " gives "A7", and with Code ""
        /// gives "I42".
        /// </summary>
        private string GetMyID(object id, object code)
        {
            if (UseInternalID) return id.ToString();
            if (code != null &&!string.IsNullOrEmpty(code.ToString().Trim())) return code.ToString().Trim();
            else return "I" + id.ToString();
        }

        /// <summary>
        /// Returns the reference text for the contract between a partner and a firm for one kind of
        /// operation, building it on first use and caching it in DictContracts. The contract is not
        /// written as its own object; its full description travels inside each reference. The
        /// partner, currency and firm must already be in their lookups.
        /// </summary>
        private string GetContract(string contrAgent, string firm, MIOperation operType, string currency)
        {
            if (DictContracts == null) DictContracts = new DictionaryW<string, string>();

            string operTypeName = "Прочее"; //{СПоставщиком, СПокупателем, Прочее}
            // The name uses the kind as passed, before the switch below remaps it, so a MoneyIn
            // contract is named "... MoneyIn" though it shares its code with Sale.
            string contractName = "Договор " + contrAgent + " " + operType.ToString();
            string contractId = "";

            int operTypeNum = 0;
            // Cash and invoice kinds fold into Purchase or Sale, so they share one contract code
            // with the goods documents. Other kinds keep their own type and the Прочее contract
            // kind.
            switch (operType)
            {
                case MIOperation.Purchase:
                    operTypeName = "СПоставщиком"; break;
                case MIOperation.Sale:
                    operTypeName = "СПокупателем"; break;
                case MIOperation.MoneyIn:
                    operType = MIOperation.Sale;
                    operTypeName = "СПокупателем"; break;
                case MIOperation.MoneyOut:
                    operType = MIOperation.Purchase;
                    operTypeName = "СПоставщиком"; break;
                case MIOperation.ComplexInvoicePurchase:
                    operType = MIOperation.Purchase;
                    operTypeName = "СПоставщиком"; break;
                case MIOperation.ComplexInvoiceSale:
                    operType = MIOperation.Sale;
                    operTypeName = "СПокупателем"; break;
            }

            string yourPartnerId =  contrAgent;
            // Replace removes every occurrence of Prefix, not just a leading one, before the
            // numeric test.
            if (!string.IsNullOrEmpty(Prefix)) yourPartnerId = contrAgent.Replace(Prefix, "");

            // A numeric partner n gives 10000000 + n as eight digits, then the kind as two:
            // partner 15 with kind 2 gives "1000001502", and the Код written is "000001502" after
            // Substring(1). A non-numeric partner gives 1000000000 + kind, e.g. "1000000002".
            contractId = (Int32.TryParse(yourPartnerId.Trim(), out operTypeNum)) ?
            (10000000 + operTypeNum).ToString("00000000") + ((int)operType).ToString("00") :
            (1000000000 + (int)operType).ToString("0000000000");
            string contract = "";
            // A partner without a numeric code shares the contract code with the others, so the partner keys its contract too.
            bool exists = DictContracts.TryGetValue(contrAgent + contractId, out contract);
            if (!exists)
            {
                // The contract reference gets its own Нпп, taken before that of the document that
                // first uses it.
                LinkNumber++;
                int linkNumber = LinkNumber;
                contract =
                    "<Ссылка Нпп=\"" + linkNumber + "\">"
                    + "<Свойство Имя=\"Код\" Тип=\"Строка\">"
                    + "<Значение>" + contractId.Substring(1) + "</Значение>"
                    + "</Свойство>"

                    + " <Свойство Имя=\"Наименование\" Тип=\"Строка\">"
                    + "<Значение>" + contractName + "</Значение>"
                    + "</Свойство>"

                    + "<Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\">"
                    + "<Значение>false</Значение>"
                    + "</Свойство>"


                    + "<Свойство Имя=\"Владелец\" Тип=\"СправочникСсылка.Контрагенты\">"
                    + DictPartners[contrAgent]
                    + "</Свойство>"

                    + "<Свойство Имя=\"ВалютаВзаиморасчетов\" Тип=\"СправочникСсылка.Валюты\">"
                    + DictCurrency[currency]
                    + "</Свойство>"

                    + "<Свойство Имя=\"Организация\" Тип=\"СправочникСсылка.Организации\">"
                    + DictFirm[firm]
                    + "</Свойство>"


                    + "<Свойство Имя=\"ВидДоговора\" Тип=\"ПеречислениеСсылка.ВидыДоговоровКонтрагентов\">"
                    + "<Значение>" + operTypeName + "</Значение>"
                    + "</Свойство>"
                    + "</Ссылка>";
                // Cached under the same partner-plus-id key the lookup uses, so the first call
                // fixes the name and owner for every later use.
                DictContracts.Add(contrAgent + contractId, contract);
            }
            return contract;
        }

        /// <summary>
        /// Passes the English key through the application's translation manager, so
        /// DocumentTypesList is compared against translated texts.
        /// </summary>
        private string LocaleString(string stringToLocalize)
        {
            return (GlobalData.TranslateManager.Localize(stringToLocalize));
        }

        #endregion

        #region From 1C Schome

        /// <summary>
        /// Hands each *.xml file directly in GlobalExchangeFolder, subfolders excluded, to
        /// ParseDocument, then sets the state to Idle. The export files from SendDataToERP are
        /// written to that same folder and match the pattern.
        /// </summary>
        private void GetDataFromERP()
        {
            string[] inFileNames = Directory.GetFiles(GlobalExchangeFolder, "*.xml");
            foreach (var FileName in inFileNames)
            {
                ParseDocument(FileName);
            }
            ServerActiveState = ServerActiveState.Idle;
        }

        private void ParseDocument(string fileName)
        {
        }

        /// <summary>
        /// Looks up a goods ID by the column named in GoodsIDField, whose name is put into the SQL,
        /// with the code passed as a parameter. Returns 0 when no row or a NULL ID is found.
        /// </summary>
        private int GetGoodID(string code)
        {
            int goodID = 0;
            DataSet ods = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 goods.ID as ID FROM goods WHERE " + GoodsIDField + " = ?", "goods", code);
            if (ods.Tables[0].Rows.Count > 0)
            {
                if (ods.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 0;
                goodID = Convert.ToInt32(ods.Tables[0].Rows[0]["ID"]);
            }
            return goodID;
        }

        /// <summary>
        /// Returns the objects manager's current object after selecting it. ID 0 selects object 1;
        /// otherwise a search by name runs, and the object is created when the search reports
        /// successNotFound.
        /// </summary>
        private Telbebex.Common.CommonModule.TObject SetObject(int objectID, string objectName)
        {
            if (objectID == 0)
            {
                GlobalData.WHPro.objects.Find(1);
            }
            else if (GlobalData.WHPro.objects.Find(objectName) == INomenclature.SearchResultsType.successNotFound)
                CreateObject(objectID, objectName);

            return GlobalData.WHPro.objects.Object;
        }


        /// <summary>
        /// Adds an enabled object whose code is the given ID, with no group (-1) and the first
        /// price group. A failed Add shows the name in a message box and carries on.
        /// </summary>
        private void CreateObject(int objectID, string objectName)
        {
            Telbebex.Common.CommonModule.TObject objectClient = new Telbebex.Common.CommonModule.TObject();
            objectClient.Code = objectID.ToString();
            objectClient.Disabled = false;
            objectClient.DisplayName = objectName;
            objectClient.GroupID = -1;
            objectClient.IsVeryUsed = false;
            objectClient.Name = objectName;
            objectClient.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.Price1;

            GlobalData.WHPro.objects.Object = objectClient;
            if (!GlobalData.WHPro.objects.Add()) MessageBox.Show(objectName);
        }

        /// <summary>
        /// Same pattern as SetObject for partners: ID 0 selects partner 1, otherwise a search by
        /// name, creating the partner when not found.
        /// </summary>
        private Telbebex.Common.CommonModule.TPartner SetPartner(int partnerID, string partnerName)
        {
            if (partnerID == 0)
            {
                GlobalData.WHPro.partners.Find(1);
            }
            else if (GlobalData.WHPro.partners.Find(partnerName) == INomenclature.SearchResultsType.successNotFound)
                CreatePartner(partnerID, partnerName);

            return GlobalData.WHPro.partners.Partner;
        }

        /// <summary>
        /// Adds a customer partner whose text fields are all a single space rather than empty. The
        /// ID becomes the code, and the name fills the company, search and display-company fields.
        /// A failed Add shows the name in a message box.
        /// </summary>
        private void CreatePartner(int partnerID, string partnerName)
        {
            Telbebex.Common.CommonModule.TPartner partner = new Telbebex.Common.CommonModule.TPartner();
            partner.Code = partnerID.ToString();
            partner.Company = partnerName;
            partner.Bulstat = " ";
            partner.Address = " ";
            partner.Phone = " ";
            partner.Fax = " ";
            partner.email = " ";
            partner.TaxNo = " ";
            partner.MOL = " ";
            partner.City = " ";
            partner.Search = partner.Company;
            partner.DisplayAddress = " ";
            partner.DisplayCompany = partnerName;
            partner.DisplayCity = " ";
            partner.DisplayPhone = " ";
            partner.DisplayMOL = " ";
            partner.GroupID = -1;
            partner.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.Price1;
            partner.Discount = 0;
            partner.BankAcct = " ";
            partner.BankCode = " ";
            partner.BankName = " ";
            partner.BankVATAcct = " ";
            partner.Type = Telbebex.Common.CommonModule.PartnerType.Customer;
            partner.Note1 = " ";
            partner.Note2 = " ";
            partner.IsVeryUsed = false;
            partner.Disabled = false;

            GlobalData.WHPro.partners.Partner = partner;
            if (!GlobalData.WHPro.partners.Add()) MessageBox.Show(partnerName);
        }
        #endregion
        #endregion Functions

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        /// <summary>
        /// Речник с елементите на XML експорта.
        /// </summary>
        internal class XMLObject
        {
            /// <summary>
            /// Имена на елементитите от експорт файла.
            /// </summary>
            private const string PROPERTY = "Свойство";
            /// <summary>
            /// Element and attribute names of the 1C exchange format; every element this class
            /// writes uses them.
            /// </summary>
            private const string NAME = "Имя";
            private const string TYPE = "Тип";
            private const string VALUE = "Значение";
            private const string EMPTY = "Пусто";
            private const string LINK = "Ссылка";
            private const string ORDINAL = "Нпп";
            private const string OBJECT = "Объект";
            private const string RULENAME = "ИмяПравила";
            private const string TABLEPART = "ТабличнаяЧасть";
            private const string RECORD = "Запись";

            /// <summary>
            /// Table part name used when WriteTablePartStartElement is called without one.
            /// </summary>
            private const string GOODS = "Товары";

            /// <summary>
            /// Променлива за инициализиране на XmlWriter-a.
            /// </summary>
            private XmlWriter  _xmlWriter;

            #region Properties
            /// <summary>
            /// Read only by the parameterless WriteProperty, which writes whatever these hold.
            /// </summary>
            public string  Name, Type, Value, Ordinal, RuleName;
            #endregion Properties

            /// <summary>
            /// Wraps whichever writer it is given: the export file in the catalogue writers, or
            /// WriteDocument's fragment writer. Every Start call must be matched by its End call on
            /// the same writer.
            /// </summary>
            public XMLObject(XmlWriter xmlWriter)
            {
                _xmlWriter = xmlWriter;
            }
            /// <summary>
            /// Добавя таблична част в нашия XML Експорт.
            /// </summary>
            public void WriteTablePartStartElement()
            {
                _xmlWriter.WriteStartElement(TABLEPART);
                _xmlWriter.WriteAttributeString(NAME, GOODS);
            }

            public void WriteTablePartStartElement(string tablePartName)
            {
                _xmlWriter.WriteStartElement(TABLEPART);
                _xmlWriter.WriteAttributeString(NAME, tablePartName);
            }

            public void WriteTablePartEndElement()
            {
                _xmlWriter.WriteEndElement();
            }

            public void WriteRecordStartElement()
            {
                _xmlWriter.WriteStartElement(RECORD);
            }

            public void WriteRecordEndElement()
            {
                _xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// Opens &lt;Объект Нпп Тип ИмяПравила&gt;; the caller closes it with
            /// WriteObjectEndElement after the link and properties.
            /// </summary>
            public void WriteObjectStartElement(string ordinal, string type, string rule)
            {
                _xmlWriter.WriteStartElement(OBJECT);
                _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
                _xmlWriter.WriteAttributeString(TYPE, type);
                _xmlWriter.WriteAttributeString(RULENAME, rule);
            }

            /// <summary>
            /// Flushes after each object and processes window messages, timer ticks included,
            /// between objects; deviceBusy keeps those ticks from starting another run.
            /// </summary>
            public void WriteObjectEndElement()
            {
                _xmlWriter.WriteEndElement();
                _xmlWriter.Flush();
                Application.DoEvents();
            }

            public void WriteProperty()
            {
                WriteProperty(Name, Type, Value);
            }

            public void WriteProperty(string name, string type, string value)
            {
                WriteProperty(name, type, value, null);
            }

            /// <summary>
            /// Trims the value; an empty or blank value writes &lt;Пусто/&gt;, anything else
            /// &lt;Значение&gt;. With both an ordinal and a value the property gets its own
            /// &lt;Ссылка Нпп&gt; wrapper. ("Код","Строка","KG","7") writes &lt;Ссылка
            /// Нпп="7"&gt;&lt;Свойство Имя="Код"
            /// Тип="Строка"&gt;&lt;Значение&gt;KG&lt;/Значение&gt;&lt;/Свойство&gt;&lt;/Ссылка&gt;;
            /// an empty value drops the wrapper.
            /// </summary>
            public void WriteProperty(string name, string type, string value, string ordinal)
            {
                if (value != null) value = value.Trim();
                if (!string.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(LINK);
                    _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
                }

                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);

                if (string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(EMPTY);
                    _xmlWriter.WriteEndElement();
                }
                else
                {
                    _xmlWriter.WriteStartElement(VALUE);
                    // WriteString escapes markup characters in the value, unlike WritePropertyRaw.
                    _xmlWriter.WriteString(value);
                    _xmlWriter.WriteEndElement();
                }

                _xmlWriter.WriteEndElement();
                if (!string.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteEndElement();
                 }

            }

            /// <summary>
            /// Pastes the value as raw markup inside the Свойство, unchecked and unescaped, so it
            /// must be a well-formed fragment such as a stored &lt;Ссылка&gt;. Null or empty writes
            /// &lt;Пусто/&gt;.
            /// </summary>
            public void WritePropertyRaw(string name, string type, string value)
            {
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);
                if (!string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteRaw(value);
                }
                else
                {
                    _xmlWriter.WriteStartElement(EMPTY);
                    _xmlWriter.WriteEndElement();
                }

                _xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// Opens a Свойство for content the caller writes itself; close it with
            /// WritePropertyEndElement.
            /// </summary>
            public void WritePropertyStartElement(string name, string type)
            {
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);
            }

            public void WritePropertyEndElement()
            {
                _xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// Opens the &lt;Ссылка&gt; whose properties identify the object; WriteLinkEndElement
            /// closes it.
            /// </summary>
            public void WriteLinkStartElement(string ordinal)
            {
                _xmlWriter.WriteStartElement(LINK);
                _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
            }

            public void WriteLinkEndElement()
            {
                _xmlWriter.WriteEndElement();
            }
        }

        /// <summary>
        /// A Dictionary whose Add replaces a duplicate key instead of throwing, logging key and
        /// value; the later value wins. The method hides Dictionary.Add rather than overriding it.
        /// The rule therefore applies only to calls through a DictionaryW-typed reference, such as
        /// the collection initializers in InitRules, and not through a plain Dictionary reference.
        /// </summary>
        public class DictionaryW<TKey, TValue> : Dictionary<TKey, TValue>
        {
            new public void Add(TKey key, TValue value)
            {
                if (this.ContainsKey(key))
                {
                    Logger.RegisterMessage(this,
                                           String.Format(
                                               "Duplicate record: Key - {0}, Value - {1}. Possible wrong references in export file.",
                                               key.ToString(), value.ToString()));
                    this.Remove(key);
                }
                base.Add(key, value);
            }
        }

        private struct Country
        {
            public string Name;
            public string Code;
            public string Deleted;
            public string AltCode;
        }

        /// <summary>
        /// AltCode keeps the Prefix + ID lookup key, while Code may be rewritten to a numeric
        /// currency code.
        /// </summary>
        private struct Currency
        {
            public string Code;
            public string Deleted;

            public string Name;
            public string FullName;

            public string AltCode;
        }

        /// <summary>
        /// Carries one export document from a DataProcessing method to WriteDocument. As a struct
        /// it is copied into WriteDocument, so a DocType change there stays local, while Items is a
        /// shared list reference. Amounts are text already formatted with four decimals.
        /// </summary>
        private struct Document
        {
            public string Date;
            public string Number;
            public string Firm;
            public string OperationKind;
            public List<DocumentItem> Items;

            public string Mod;
            public string Rate;
            public string IsVATUsed;
            public string IsVATIncluded;
            public string Sum;
            public string PartnerPaymentsAccount;
            public string Deleted;
            public string IsUsedByTaxAccounting;
            public string IsVATIncludedInSum;
            public string IncomingInvoiceNumber;
            public string IncomingInvoivceDate;
            public string ObjectID;
            public string Currency;
            public string Contract;
            public string PartnerID;
            public string PriceType;
            public string Comments;
            public string OutgoingOperationType;
            public string Consignee;
            /// <summary>
            /// Chooses the 1C type through OperationLink and the filter and layout in
            /// WriteDocument.
            /// </summary>
            public MIOperation DocType;
            public string SumIn;
            public string SumOut;
            /// <summary>
            /// Code of the produced goods for production documents, a DictItems key.
            /// </summary>
            public string GoodID;
            /// <summary>
            /// Produced quantity as text with four decimals.
            /// </summary>
            public string GoodQtty;
            /// <summary>
            /// Share of this complex production row in the total output of its Acct; components are
            /// scaled by it.
            /// </summary>
            public double K;
            /// <summary>
            /// Number of the operation document an invoice is based on, a DictOperations key.
            /// </summary>
            public string BaseDocument;
        }

        /// <summary>
        /// One line of a document. For invoices, Code holds an operation number rather than a goods
        /// code. Values are text formatted by the DataProcessing methods, with four decimals except
        /// the six of complex production quantities.
        /// </summary>
        private struct DocumentItem
        {
            public string Code;
            public string Qtty;
            public string Price;
            public string Sum;
            public string VATSum;
            public string CustomDeclaration;
            public string VATAccount;
            public string TaxAccount;
            public string K;
            public string ContAccount;
            /// <summary>
            /// Rate text from vatgroups, used as a DictVAT key.
            /// </summary>
            public string VAT;

            public string PriceIn;
            public string PriceOut;
            public string VATIn;
            public string VATOut;
            public string SumIn;
            public string SumOut;
        }

        private struct Firm
        {
            public string Name;
            public string RegistrationDate;
            public string MainBankAccount;
            public string Prefix;
            public string OKPO;
            public string NameApprovementDocument;
            public string INN;
            public string KPP;
            public string Deleted;
            public string Code;
            public string PartnerKind;
            public string OKONH;
            public string FullName;
            public string AltCode;
        }

        /// <summary>
        /// Parent holds the parent's exported key, "" for a root; IsGroup is the text "true".
        /// </summary>
        private struct Group
        {
            public string Code;
            public string Name;
            public string IsGroup;
            public string Parent;
            public string Deleted;
            public string FullGroupPath;
            public string AltCode;
        }

        /// <summary>
        /// MeasureCode, Parent, Country and VATValue are keys into DictMeasures, DictItemGroups,
        /// DictCountry and DictVAT.
        /// </summary>
        private struct Item
        {
            public string Code;
            public string Name;
            public string IsGroup;
            public string Parent;
            public string ItemType;
            public string VATValue;
            public string FullName;
            public string MeasureCode;
            public string Country;
            public string IsService;
            public string NomenclatureGroup;
            public string Comment;
            public string CustomDeclarationNumber;
            public string Deleted;
            public string AltCode;
        }

        private struct Measure
        {
            public string Code;
            public string Name;
            public string Deleted;
            public string FullName;
            public string AltCode;
        }

        /// <summary>
        /// Inside this class the name Object resolves to this struct, hiding System.Object.
        /// </summary>
        private struct Object
        {
            public string Code;
            public string Name;
            public string Type;
            public string MOL;
            public string PriceType;
            public string IsGroup;
            public string Comment;
            public string Deleted;
            public string AltCode;
        }

        /// <summary>
        /// The fields after KPP are only packed into the Комментарий text by WritePartner.
        /// </summary>
        private struct Partner
        {
            public string Code;
            public string PartnerKind;
            public string IDDoc;
            public string MainContact;
            public string FullName;
            public string INN;
            public string OKPO;
            public string Name;
            public string IsGroup;
            public string Parent;
            public string Comment;
            public string Deleted;
            public string KPP;

            public string ContragentType;
            public string ContactPerson;
            public string City;
            public string Address;
            public string Phone;
            public string AccountNumber;
            public string BankName;
            public string BIK;
            public string AltCode;
        }

        private struct PriceType
        {
            public string Code;
            public string Name;
            public string Deleted;
            public string Comment;
            public string AltCode;
        }

        /// <summary>
        /// Code is the vatgroups ID and VATValue the rate text; WriteVAT makes both DictVAT keys.
        /// </summary>
        private struct VAT
        {
            public string VATValue;
            public string Code;
            public string Name;
            public string AltCode;
        }

        private struct VATCalculationMode
        {
            public string VAT;
            public string VATIncluded;
            public string Code;
            public string Name;
            public string AltCode;
        }
    }
}

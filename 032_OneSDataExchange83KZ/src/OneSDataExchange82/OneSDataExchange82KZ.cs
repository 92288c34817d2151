/*
 * Runs a scheduled data exchange between this server and a 1C v8.2 ERP through an exchange folder.
 * The constructor sets the base option flags, creates the application Exchange folder and calls
 * InitRules. InitRules builds default maps from operations and short keys to ERP reference type
 * names, then overlays them and loads document modifiers from dictionary.xml. StartWorking builds
 * the IN/OUT paths and starts three WinForms timers. The get and send timers call GetDataFromERP
 * and SendDataToERP by their start type and share the deviceBusy guard, while the third timer
 * stops the server once the send timer marks itself done through its Tag.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Data;
using System.Data.OleDb;
using Microsoft.Win32;
using System.Text;
using System.Text.RegularExpressions;
using System.Security.Cryptography;
using System.Threading;
using System.Xml;
using JalreTia;
using JalreTia.Managers;
using Ionic.Zip;
using JalreTia.Operations;
using Timer = System.Windows.Forms.Timer;

namespace OneSDataExchange82
{
    public partial class OneSDataExchange82KZ : DeviceServer
    {
        #region Variables

        public const string SERVER_TYPE_NAME = "1C v8.2(2.0) Data Exchange KZ";
        /// <summary>
        /// Default account code string; Initialize gives the StringOption1 setting the label
        /// СчетУчетаБУ.
        /// </summary>
        string СчетУчетаБУ = "1330";
        /// <summary>
        /// Set to UTF-8 in the constructor; FormattedMD5 and CompareMD5 use it to turn file text
        /// back into bytes before hashing.
        /// </summary>
        System.Text.Encoding defaultEncoding;
        string _Customers = "";
        string _POAs = "";
        string _Orders = "";
        string matchString = null;
        double matchValue = 0;

        /// <summary>
        /// Keys are ERP reference type names; InitRules seeds them with empty values, and
        /// dictionary.xml can fill them, add new keys, or add an overridden name pointing back to
        /// its default name.
        /// </summary>
        public DictionaryW<string, string> ExchangeRules;
        /// <summary>
        /// Maps each operation to an ERP document reference name; InitRules' default branch treats
        /// an XML section as a document modifier section only if its name is one of these values.
        /// </summary>
        DictionaryW<MIOperation, string> OperationLink;
        DictionaryW<string, string> Guides;
        /// <summary>
        /// Static, so every instance shares one map, and each InitRules call replaces it;
        /// GetFieldName reads it.
        /// </summary>
        static DictionaryW<string, string> Fields;
        DocumentObjectValues _modifiersValues;
        /// <summary>
        /// Filled from dictionary.xml with one entry per document field or table-part field;
        /// _modifiersValues above starts empty.
        /// </summary>
        DocumentObjects _documentModifiers;
        List<string> filesList = null;
        bool useVAT = false;
        bool isVATIncluded = false;
        string partnerGroupList = "";
        string partnerFilter = null;
        int retailPartnerID = 0;

        private OrderOperation _orderOperation;
        private SaleOperation _saleOperation;
        private RefundOperation _refundOperation;
        private WasteOperation _wasteOperation;
        private WriteOffOperation _writeOffOperation;
        private RevisionOperation _revisionOperation;
        private DeliveryOperation _deliveryOperation;
        private TransferOperation _transferOperation;
        private WarehouseProOperation _warehouseProOperation;

        DictionaryW<string, string> DictVAT;
        DictionaryW<string, string> DictCurrency;
        DictionaryW<string, string> DictItemGroups;
        DictionaryW<string, string> DictPartnerGroups;
        DictionaryW<string, string> DictPartners;
        DictionaryW<string, string> DictObjects;
        DictionaryW<string, string> DictItems;
        DictionaryW<string, string> DictOperations;
        DictionaryW<string, string> DictMeasures;
        DictionaryW<string, string> DictVATCalculationMode;
        DictionaryW<string, string> DictPriceType;
        DictionaryW<string, string> DictCountry;
        DictionaryW<string, string> DictFirm;
        DictionaryW<string, string> DictOtherInOut;
        DictionaryW<string, string> DictMoneyFlowStates;
        DictionaryW<string, string> DictContracts;
        private string _prefix;
        private string ApplicationExchangeFolder = "";
        string folderToWrite = null;
        string folderToWatch = null;
        string sequenceNumber = null;

        DataSet firmDataSet;
        Dictionary<string, string> ObjectFirm;
        List<JalreTia.Client> actualClients;

        /// <summary>
        /// Interval depends on StartTypeSendData; a Tag of true marks the send schedule as
        /// finished, which ThreadTimerTick turns into a full stop.
        /// </summary>
        Timer SendDataTimer = null;
        Timer GetDataTimer = null;
        /// <summary>
        /// Polls once a second for the send timer's finished Tag.
        /// </summary>
        Timer ThreadTimer = null;
        /// <summary>
        /// Shared by both data timers so that a get and a send never overlap, including when
        /// WaitForZip pumps messages with DoEvents during a run.
        /// </summary>
        bool deviceBusy = false;
        /// <summary>
        /// Subfolder of GlobalExchangeFolder under which MakeArchive stores zips, one subfolder per
        /// archived folder.
        /// </summary>
        string ArchiveDirectory = "Archive";

        SharpSsh.Sftp sftpClient = null;
        /// <summary>
        /// WaitForZip polls this and returns as soon as it is false.
        /// </summary>
        bool zipIsWorking = false;
        /// <summary>
        /// Set in StartWorking to whether DocumentTypesList contains the localized "CDR" string.
        /// </summary>
        bool IsCdrMode = false;
        int LinkNumber = 0;
        int ServerTypeID;
        System.Xml.XmlWriter __xmlWriter = null;

        #endregion Variables

        #region Initialization

        /// <summary>
        /// Sets the base option flags before anything else runs. It then fixes the supported
        /// interfaces to Network, sets the hashing encoding to UTF-8 and records the assembly name.
        /// The Exchange folder is created before InitRules because InitRules reads dictionary.xml
        /// from it.
        /// </summary>
        public OneSDataExchange82KZ()
            : base()
        {
            this.ServerTypeID = 204;
            base._AutoStart = true;
            base._BaudRate = false;
            base._Clients = true;
            base._DatabasePath = false;
            
            base._DataBits = false;
            base._Enabled = true;
            base._ExchangeFileIn = false;
            base._ExchangeFileOut = false;
            base._ExchangeFolderInbox = false;
            base._ExchangeFolderOutbox = false;
            base._Interface = true;
            base._IPAddress = false;
            base._IPPort = false;
            base._MACAddress = false;
            base._MultiDevice = true;
            base._Parity = false;
            base._Permission = false;
            base._PortNumber = false;
            base._Prefix = true;
            base._ServerId = true;
            base._ServerName = true;
            base._ServerType = true;
            base._Started = true;
            base._StartTime = false;
            base._StopBit = false;
            base._Suffix = false;
            base._SupportedInterfaces = false;
            base._TerminatorKey = false;
            base._UseEnter = false;
            base._UseExtraSymbols = false;
            base._UsePrefixes = true;
            base._UseSuffixes = false;
            base._UseTerminatorKey = false;
            base._UseDriver = false;
            base._ECRSerialNumber = false;
            base._Partner = false;
            base._Object = false;
            base._RecordId = false;

            base._StartTypeSendData = true;
            base._TimeToSendData = true;
            base._SendDataInterval = true;
            base._GlobalExchangeFolder = true;
            base._FTPServerAddress = true;
            base._FTPServerPort = true;
            base._StartDate = true;
            base._EndDate = true;

            base._DocumentTypesList = true;
            base._PartnersGroupsList = true;

            base._OnlyTimeToGetData = true;
            base._OnlyTimeToSendData = true;
            base._BoolOption1 = true;

            base._StringOption0 = true;
            base._StringOption1 = true;
            
            // This is the MultiDevice property, set separately from the _MultiDevice flag above.
            base.MultiDevice = false;
            base._UseInternalID = true;
            base.SupportedInterfaces = new List<Interfaces>() { Interfaces.Network };
            defaultEncoding = System.Text.Encoding.GetEncoding("utf-8");
            base.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();

            // Built by plain concatenation, so AppWorkingFolder must already end with a path
            // separator for Exchange to be a subfolder of it.
            ApplicationExchangeFolder = GlobalData.AppWorkingFolder + @"Exchange";

            if (!Directory.Exists(ApplicationExchangeFolder))
                Directory.CreateDirectory(ApplicationExchangeFolder);

            InitRules();
        }

        /// <summary>
        /// Rebuilds ExchangeRules, OperationLink, Guides and Fields from defaults, then applies
        /// dictionary.xml if it exists. Without the file, the defaults stand, Fields stays empty
        /// and no document modifiers exist. Any exception while loading is logged and stops the
        /// pass, so entries applied before the failing element remain.
        /// </summary>
        private void InitRules()
        {
            ExchangeRules = new DictionaryW<string, string>()
            {
                {"СправочникСсылка.Валюты", ""},
                {"СправочникСсылка.ДоговорыКонтрагентов", ""},
                {"СправочникСсылка.ВидыНоменклатуры", ""},
                {"СправочникСсылка.ФизическиеЛица", ""},
                {"СправочникСсылка.Контрагенты", ""},
                {"СправочникСсылка.Склады", ""},
                {"СправочникСсылка.СтавкиНДС", ""},
                {"СправочникСсылка.ТипыЦенНоменклатуры", ""},
                {"СправочникСсылка.КлассификаторЕдиницИзмерения", ""},
                {"СправочникСсылка.ДвиженияДенежныхСредств", ""},
                {"СправочникСсылка.Номенклатура", ""},
                {"СправочникСсылка.НомераГТД", ""},
                {"СправочникСсылка.БанковскиеСчета", ""},
                {"СправочникСсылка.Банки", ""},
                {"ДокументСсылка.ПоступлениеТоваровУслуг", ""},
                {"ДокументСсылка.РеализацияТоваровУслуг", ""},
                {"ДокументСсылка.ПеремещениеТоваров", ""},
                {"ДокументСсылка.ПриходныйКассовыйОрдер", ""},
                {"ДокументСсылка.РасходныйКассовыйОрдер", ""},
                {"ДокументСсылка.ИнвентаризацияТоваровНаСкладе", ""},
                {"ПеречислениеСсылка.ЮрФизЛицо", ""},
                {"ПеречислениеСсылка.ВидыСкладов", ""},
                {"СправочникСсылка.КлассификаторСтранМира", ""},
                {"СправочникСсылка.НоменклатурныеГруппы", ""},
                {"СправочникСсылка.Организации", ""},
                {"ДокументСсылка.ВозвратТоваровОтПокупателя", ""},
                {"ДокументСсылка.ВозвратТоваровПоставщику", ""},
                {"СправочникСсылка.РегистрацияПрочихДоходовВЦеляхНалогообложения", ""},
                {"ДокументСсылка.СписаниеТоваров", ""},
                {"СправочникСсылка.СтатьиДвиженияДенежныхСредств", ""},
                {"ДокументСсылка.КомплектацияНоменклатуры", ""},
                {"ДокументСсылка.ПлатежноеПоручениеВходящее", ""},
                {"ДокументСсылка.ПлатежноеПоручениеИсходящее", ""},
                {"ДокументСсылка.СчетФактураПолученный", ""},
                {"ДокументСсылка.СчетФактураВыданный", ""},
            };

            // Keys built as Transfer+1000 and Transfer+1001 are enum values past Transfer that act
            // as extra operation keys for the two invoice document types.
            OperationLink = new DictionaryW<MIOperation, string>()
            {
                {MIOperation.Purchase, "ДокументСсылка.ПоступлениеТоваровУслуг"},
                {MIOperation.Sale, "ДокументСсылка.РеализацияТоваровУслуг"},
                {MIOperation.StockTaking, "ДокументСсылка.ИнвентаризацияТоваровНаСкладе"},
                {MIOperation.Transfer, "ДокументСсылка.ПеремещениеТоваров"},
                {MIOperation.PointOfSale, "ДокументСсылка.ОтчетОРозничныхПродажах"},
                {MIOperation.WriteOff, "ДокументСсылка.СписаниеТоваров"},
                {MIOperation.Refund, "ДокументСсылка.ВозвратТоваровОтПокупателя"},
                {MIOperation.Waste, "ДокументСсылка.ВозвратТоваровПоставщику" },
                {MIOperation.Waste, "ДокументСсылка.ВозвратТоваровПоставщику" },
                {MIOperation.MoneyIn, "ДокументСсылка.ПриходныйКассовыйОрдер"},
                {MIOperation.MoneyOut, "ДокументСсылка.РасходныйКассовыйОрдер"},
                {MIOperation.Production2, "ДокументСсылка.КомплектацияНоменклатуры"},
                {MIOperation.MoneyInBank, "ДокументСсылка.ПлатежноеПоручениеВходящее"},
                {MIOperation.MoneyOutBank, "ДокументСсылка.ПлатежноеПоручениеИсходящее"},
                {MIOperation.Transfer+1001, "ДокументСсылка.СчетФактураВыданный"},
                {MIOperation.Transfer+1000, "ДокументСсылка.СчетФактураПолученный"},
            };

            // Short English keys mapped to ERP reference names; Price and PriceType both point to
            // the same price type reference.
            Guides = new DictionaryW<string, string>()
            {
                {"Currency", "СправочникСсылка.Валюты"},
                {"Contract", "СправочникСсылка.ДоговорыКонтрагентов"},
                {"NomenclatureType", "СправочникСсылка.ВидыНоменклатуры"},
                {"User", "СправочникСсылка.ФизическиеЛица"},
                {"Partner", "СправочникСсылка.Контрагенты"},
                {"Object", "СправочникСсылка.Склады"},
                {"VAT", "СправочникСсылка.СтавкиНДС"},
                {"Price", "СправочникСсылка.ТипыЦенНоменклатуры"},
                {"Measure", "СправочникСсылка.КлассификаторЕдиницИзмерения"},
                {"PriceType", "СправочникСсылка.ТипыЦенНоменклатуры"},
                {"CashFlow", "СправочникСсылка.ДвиженияДенежныхСредств"},
                {"Nomenclature", "СправочникСсылка.Номенклатура"},
                {"CustomDocument", "СправочникСсылка.НомераГТД"},
                {"BankAccount", "СправочникСсылка.БанковскиеСчета"},
                {"Bank", "СправочникСсылка.Банки"},
                {"PartnerType", "ПеречислениеСсылка.ЮрФизЛицо"},
                {"ObjectType", "ПеречислениеСсылка.ВидыСкладов"},
                {"Country", "СправочникСсылка.КлассификаторСтранМира"},
                {"NomenclatureGroups", "СправочникСсылка.НоменклатурныеГруппы"},
                {"Firm", "СправочникСсылка.Организации"},
                {"OtherInOut", "СправочникСсылка.РегистрацияПрочихДоходовВЦеляхНалогообложения"},
                {"MoneyFlow", "СправочникСсылка.СтатьиДвиженияДенежныхСредств"},
            };

            Fields = new DictionaryW<string, string>();

            // dictionary.xml is read only from the application Exchange folder, not from the
            // configured GlobalExchangeFolder.
            string path = ApplicationExchangeFolder + "\\dictionary.xml";
            _documentModifiers = new DocumentObjects();
            _modifiersValues = new DocumentObjectValues();

            if (File.Exists(path))
            {
                XmlDocument doc = new XmlDocument();
                try
                {
                    doc.Load(path);
                    string valueTemp = "";

                    // Only a top-level element named Dictionary is processed; inside it, children
                    // named "xml" are skipped.
                    foreach (XmlNode xnCategory in doc.ChildNodes)
                    {
                        if (xnCategory.Name == "Dictionary")
                        {
                            foreach (XmlNode xn2 in xnCategory.ChildNodes)
                            {
                                if (xn2.Name == "xml")
                                    continue;
                                switch (xn2.Name)
                                {
                                    case "ExchangeRules":
                                        foreach (XmlNode xnSubject in xn2.ChildNodes)
                                        {

                                            // A known key is overwritten only by non-empty text,
                                            // so an empty element never clears a default; unknown
                                            // keys are added only when their text is non-empty.
                                            if (ExchangeRules.TryGetValue(xnSubject.Name, out valueTemp))
                                            {
                                                if (!(string.IsNullOrEmpty(xnSubject.InnerText)))
                                                {
                                                    ExchangeRules[xnSubject.Name] = xnSubject.InnerText.ToString();
                                                }
                                            }
                                            else
                                                if (!(string.IsNullOrEmpty(xnSubject.InnerText)))
                                                {
                                                    ExchangeRules.Add(xnSubject.Name.ToString(), xnSubject.InnerText.ToString());
                                                }
                                        }
                                        break;
                                    case "OperationLink":
                                        foreach (XmlNode xnSubject in xn2.ChildNodes)
                                        {
                                            // Names other than the ten listed leave operation at
                                            // NoOperation, and that value is then looked up and
                                            // stored like any other key.
                                            MIOperation operation = MIOperation.NoOperation;
                                            switch (xnSubject.Name)
                                            {
                                                case "MIOperation.Purchase":
                                                    operation = MIOperation.Purchase;
                                                    break;
                                                case "MIOperation.Sale":
                                                    operation = MIOperation.Sale;
                                                    break;
                                                case "MIOperation.StockTaking":
                                                    operation = MIOperation.StockTaking;
                                                    break;
                                                case "MIOperation.Transfer":
                                                    operation = MIOperation.Transfer;
                                                    break;
                                                case "MIOperation.Refund":
                                                    operation = MIOperation.Refund;
                                                    break;
                                                case "MIOperation.Waste":
                                                    operation = MIOperation.Waste;
                                                    break;
                                                case "MIOperation.PointOfSale":
                                                    operation = MIOperation.PointOfSale;
                                                    break;
                                                case "MIOperation.WriteOff":
                                                    operation = MIOperation.WriteOff;
                                                    break;
                                                case "MIOperation.MoneyIn":
                                                    operation = MIOperation.MoneyIn;
                                                    break;
                                                case "MIOperation.MoneyOut":
                                                    operation = MIOperation.MoneyOut;
                                                    break;
                                            }

                                            // On an override, the new document name replaces the
                                            // default and is also added to ExchangeRules with the
                                            // default name as its value. For example,
                                            // <MIOperation.Sale>X</MIOperation.Sale> makes
                                            // OperationLink[Sale] "X" and adds "X" →
                                            // "ДокументСсылка.РеализацияТоваровУслуг". An
                                            // exception from that Add is swallowed so the override
                                            // still stands.
                                            if (OperationLink.TryGetValue(operation, out valueTemp))
                                            {
                                                if (!(string.IsNullOrEmpty(xnSubject.InnerText)))
                                                {
                                                    OperationLink[operation] = xnSubject.InnerText.ToString();
                                                    try
                                                    {
                                                        ExchangeRules.Add(xnSubject.InnerText, valueTemp);
                                                    }
                                                    catch (Exception)
                                                    { }
                                                }
                                            }
                                            else
                                                if (!(string.IsNullOrEmpty(xnSubject.InnerText)))
                                                {
                                                    OperationLink.Add(operation, xnSubject.InnerText.ToString());
                                                }
                                        }
                                        break;
                                    case "Guides":
                                        foreach (XmlNode xnSubject in xn2.ChildNodes)
                                        {

                                            // Same override pattern as OperationLink: overriding a
                                            // known key also adds a reverse ExchangeRules entry,
                                            // while a new key is only added to Guides.
                                            if (Guides.TryGetValue(xnSubject.Name, out valueTemp))
                                            {
                                                if (!(string.IsNullOrEmpty(xnSubject.InnerText)))
                                                {
                                                    Guides[xnSubject.Name] = xnSubject.InnerText.ToString();
                                                    try
                                                    {
                                                        ExchangeRules.Add(xnSubject.InnerText, valueTemp);
                                                    }
                                                    catch (Exception)
                                                    { }
                                                }
                                            }
                                            else
                                                if (!(string.IsNullOrEmpty(xnSubject.InnerText)))
                                                {
                                                    Guides.Add(xnSubject.Name.ToString(), xnSubject.InnerText.ToString());
                                                }
                                        }
                                        break;
                                    case "Fields":
                                        foreach (XmlNode xnSubject in xn2.ChildNodes)
                                        {

                                            // Fields has no defaults, so every non-empty element
                                            // here adds or replaces a mapping that GetFieldName
                                            // will return.
                                            if (Fields.TryGetValue(xnSubject.Name, out valueTemp))
                                            {
                                                if (!(string.IsNullOrEmpty(xnSubject.InnerText)))
                                                {
                                                    Fields[xnSubject.Name] = xnSubject.InnerText.ToString();
                                                }
                                            }
                                            else
                                                if (!(string.IsNullOrEmpty(xnSubject.InnerText)))
                                                {
                                                    Fields.Add(xnSubject.Name.ToString(), xnSubject.InnerText.ToString());
                                                }
                                        }
                                        break;
                                    // A section counts as a document section only if its name
                                    // matches an OperationLink value at the moment it is reached.
                                    // An overridden name is therefore recognized only when the
                                    // OperationLink section appears earlier in the file.
                                    default:
                                        if (OperationLink.ContainsValue(xn2.Name))
                                        {
                                            foreach (XmlNode xnSubject in xn2.ChildNodes)
                                            {
                                                // Children of ТабличнаяЧасть become table-part
                                                // modifiers; every other child is a header-level
                                                // modifier of the same document.
                                                if (xnSubject.Name == "ТабличнаяЧасть")
                                                {
                                                    foreach (XmlNode xnTable in xnSubject.ChildNodes)
                                                    {
                                                        DocumentObject doj = new DocumentObject();
                                                        doj.Name = xnTable.Name;
                                                        doj.DocumentName = xn2.Name;
                                                        doj.Expression = xnTable.InnerText;
                                                        // The type comes from the element's first attribute,
                                                        // so an element without attributes throws here and
                                                        // ends the whole load through the outer catch.
                                                        doj.Type = xnTable.Attributes[0].InnerText;
                                                        doj.TablePart = true;
                                                        _documentModifiers.Add(doj);
                                                    }
                                                }
                                                else
                                                {
                                                    DocumentObject doj = new DocumentObject();
                                                    doj.Name = xnSubject.Name;
                                                    doj.DocumentName = xn2.Name;
                                                    doj.Expression = xnSubject.InnerText;
                                                    doj.Type = xnSubject.Attributes[0].InnerText;
                                                    _documentModifiers.Add(doj);
                                                }
                                            }
                                        }
                                        break;
                                }
                            }
                        }
                    }
                }
                catch (Exception exp)
                {
                    Logger.RegisterMessage(this, exp);
                }
            }
        }

        /// <summary>
        /// Returns the mapped name when Fields has the key, otherwise the input unchanged. For
        /// example, with &lt;Fields&gt;&lt;Code&gt;Код&lt;/Code&gt;&lt;/Fields&gt;,
        /// GetFieldName("Code") gives "Код" and GetFieldName("Name") gives "Name".
        /// </summary>
        public static string GetFieldName(string fieldName)
        {
            string fieldValue = "";
            if (!Fields.TryGetValue(fieldName, out fieldValue))
                return fieldName;
            return fieldValue;
        }

        #endregion Initialization

        #region JalreTia.DeviceServer region

        /// <summary>
        /// The base StartWorking always runs first; the setup below runs only when the server is
        /// not yet Started. If WHPro is null after initialization, it returns before Started is set
        /// and before any timer exists. Any exception is logged and followed by StopWorking.
        /// </summary>
        public override void StartWorking()
        {
           

            base.StartWorking();
            

            try
            {
                if (!base.Started)
                {
                    if (base.Interface == Interfaces.File)
                    {
                        // The File interface forces the exchange folder to the application
                        // Exchange folder, replacing any configured GlobalExchangeFolder.
                        base.GlobalExchangeFolder = GlobalData.AppWorkingFolder + @"Exchange";
                        if (!Directory.Exists(base.GlobalExchangeFolder))
                            Directory.CreateDirectory(base.GlobalExchangeFolder);
                    }

                    // Files are written to IN and read from OUT under the exchange folder.
                    folderToWrite = base.GlobalExchangeFolder + @"\IN";
                    folderToWatch = base.GlobalExchangeFolder + @"\OUT";

                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null)
                        return; // EN: Return if warehouse does not exist

                    // Started is set before the timers are created, so a failure further on still
                    // leaves StopWorking something to stop.
                    base.Started = true;

                    ThreadTimer = new Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();

                    InitializeConnection();
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();
                    Logger.RegisterMessage(this, "Started");
                    LinkNumber = 0;

                    // Prefix and suffix tokens are resolved only once, at start, into their final
                    // characters.
                    GetSpecialSymbols();

                    IsCdrMode = base.DocumentTypesList.Contains(LocaleString("CDR"));
                }
            }
            catch (Exception exp)
            {
                Logger.RegisterMessage(this, exp);
                this.StopWorking();
            }

            GC.Collect();
        }

        /// <summary>
        /// Acts only when Started. Started and deviceBusy are cleared first, so even if a later
        /// step throws and is only logged, the server is marked stopped and a later start is not
        /// blocked by a stale busy flag.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (base.Started)
                {
                    base.Started = false;
                    deviceBusy = false;
                    base.StopWorking();

                    if (sftpClient != null)
                        if (sftpClient.Connected)
                            sftpClient.Close();

                    // The three timers are stopped and released; a new start creates fresh timers
                    // and handlers.
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();

                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;
                    base.Started = false;
                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception exp)
            {
                Logger.RegisterMessage(this, exp);
            }

            GC.Collect();
        }

        public override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Each label is removed before it is added so the Add does not collide with an existing
        /// entry. BoolOption1 is relabelled in four languages; the two string options only in
        /// Russian.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].bg.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].en.Remove("BoolOption1");
            GlobalData.GlobalTranslateManager[ToString()].ro.Remove("BoolOption1");

            GlobalData.GlobalTranslateManager[ToString()].ru.Add("BoolOption1", "Без товарной номенклатуры");
            GlobalData.GlobalTranslateManager[ToString()].bg.Add("BoolOption1", "Без номенклатура");
            GlobalData.GlobalTranslateManager[ToString()].en.Add("BoolOption1", "Without items");
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("StringOption0");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("StringOption0", "Сопоставление\r\nКодОбъекта-КодОбъектаРегистрации");
            GlobalData.GlobalTranslateManager[ToString()].ru.Remove("StringOption1");
            GlobalData.GlobalTranslateManager[ToString()].ru.Add("StringOption1", "СчетУчетаБУ");
        }

        #endregion JalreTia.DeviceServer region

        #region My functions

        #region Connections

        /// <summary>
        /// Re-runs the warehouse initialization that StartWorking has already done just before
        /// calling this.
        /// </summary>
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        #endregion Connections

        #region Timers

        /// <summary>
        /// Cycle uses SendDataInterval minutes: for example, 15 gives 15 × 60000 = 900000 ms.
        /// WithServerStart fires after 1000 ms, and the other types tick every 60000 ms to check
        /// the clock. With DoNotStart the timer never starts and its Tag is true at once, so
        /// ThreadTimerTick stops the server on its first tick.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer();
            SendDataTimer.Interval = (StartTypeSendData == StartTypes.Cycle ? SendDataInterval * 60000 : 60000);
            SendDataTimer.Tag = false;

            if (StartTypeSendData == StartTypes.WithServerStart)
            {
                SendDataTimer.Interval = 1000;
            }

            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);

            if (StartTypeSendData != StartTypes.DoNotStart)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Mirrors InitializeSendTimer with the get settings; ThreadTimerTick reads only the send
        /// timer's Tag, so this Tag has no effect there.
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer();
            GetDataTimer.Interval = (StartTypeGetData == StartTypes.Cycle ? GetDataInterval * 60000 : 60000);
            GetDataTimer.Tag = false;

            if (StartTypeGetData == StartTypes.WithServerStart)
            {
                GetDataTimer.Interval = 1000;
            }

            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);

            if (StartTypeGetData != StartTypes.DoNotStart)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true;
        }

        /// <summary>
        /// The timer is stopped during the run so that slow exchanges do not queue further ticks.
        /// Each branch restarts it unless the schedule is finished. For EveryDayAtExactTime with
        /// TimeToSendData 14:30, the 60-second ticks compare "HH:mm" strings and send only on a
        /// tick that falls within 14:30. An exception leaves deviceBusy true and stops the server,
        /// and StopWorking then clears the flag.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy)
                    return;

                deviceBusy = true;
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    case StartTypes.WithServerStart:
                        SendDataToERP();
                        // A one-shot schedule marks itself done instead of restarting; ThreadTimer
                        // then stops the server.
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.EveryDayAtExactTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        // Compares date and minute as formatted strings, so the send runs only if
                        // a tick lands in that exact minute; it then finishes like
                        // WithServerStart.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                }

                deviceBusy = false;
            }
            catch (Exception exp)
            {
                Logger.RegisterMessage(this, exp);
                this.StopWorking();
            }
        }

        /// <summary>
        /// Same scheduling as SendDataTimerTick, using the get settings and calling GetDataFromERP.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy)
                    return;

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
            catch (Exception exp)
            {
                Logger.RegisterMessage(this, exp);
                this.StopWorking();
            }
        }

        /// <summary>
        /// Stopped while it checks, then restarted, so it ticks about once a second until the send
        /// timer's Tag becomes true.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();

            if ((bool)SendDataTimer.Tag)
            {
                StopWorking();
                return;
            }

            ThreadTimer.Start();
        }

        /// <summary>
        /// Returns as soon as zipIsWorking is false, checking up to 1000 times with a 10 ms sleep
        /// each. DoEvents lets queued UI messages run between checks. On timeout it only logs a
        /// TimeoutException and returns, so the caller goes on as if the zip were done.
        /// </summary>
        private void WaitForZip()
        {
            // Timeout for long operations

            const Int32 statusTimeout = 1000; // this is for how long the check should be done
            const Int32 sleepingTime = 10;

            // Lets try to check if the Status is still Processing every 10 ms
            // for the next 10 seconds

            for (Int32 i = 0; i < statusTimeout; ++i)
            {
                System.Windows.Forms.Application.DoEvents();
                Thread.Sleep(sleepingTime);

                // Check if Compession is done
                if (zipIsWorking == false)
                    return;
            }

            // Overstepped timeout
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        private void GetSpecialSymbols()
        {
            int a = 0;
            _prefix = "";

            if (base.UsePrefixes)
            {
                if (base.Prefix.Contains("<Default>"))
                    base.Prefix = "";

                if (base.Prefix.Contains("<CHR"))
                {
                    Regex searchterm = new Regex(@"<CHR(?<code>\d{1,3})>");

                    for (Match match = searchterm.Match(base.Prefix); match.Success; match = match.NextMatch())
                    {
                        // Replace with count 1 swaps the first token still left in the string.
                        // Matches are taken in the same left-to-right order, so each token gets
                        // its own code.
                        base.Prefix = searchterm.Replace(base.Prefix, Convert.ToChar(Convert.ToInt32(match.Groups["code"].Value)).ToString(), 1);
                    }
                }

                if (base.Prefix.Length > 0 && int.TryParse(base.Prefix.Substring(0, 1), out a))
                    _prefix = a.ToString("0");
            }
            else
                base.Prefix = "";

            if (base.UseSuffixes)
            {
                if (base.Suffix.Contains("<Default>"))
                    base.Suffix = base.Suffix.Replace("<Default>", "");

                if (base.Suffix.Contains("<CHR"))
                {
                    Regex searchterm = new Regex(@"<CHR(?<code>\d{1,3})>");

                    for (Match match = searchterm.Match(base.Suffix); match.Success; match = match.NextMatch())
                    {
                        base.Suffix = searchterm.Replace(base.Suffix, Convert.ToChar(Convert.ToInt32(match.Groups["code"].Value)).ToString(), 1);
                    }
                    return;
                }
            }
            else
                base.Suffix = "";
        }

        /// <summary>
        /// Reads the file as text and re-encodes it in UTF-8 before hashing, so the hash is of the
        /// decoded text rather than the raw bytes. Each hash byte is written in decimal followed by
        /// a space: bytes 0 and 255 give "0 255 ".
        /// </summary>
        private string FormattedMD5(string filePath)
        {
            string str = "";

            using (MD5 md5 = MD5.Create())
            {
                foreach (var item in md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd())))
                {
                    str += item.ToString() + " ";
                }
            }

            return str;
        }

        /// <summary>
        /// Builds the same decimal byte string as FormattedMD5 but without spaces ("0255" for bytes
        /// 0 and 255) and compares it exactly with the given string.
        /// </summary>
        private bool CompareMD5(string filePath, string decimalStringMD5)
        {
            string str = "";

            using (MD5 md5 = MD5.Create())
            {
                foreach (var item in md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd())))
                {
                    str += item.ToString();
                }
            }

            return decimalStringMD5 == str;
        }

        /// <summary>
        /// Inserts CR before every LF that has no CR in front, leaving existing CRLF pairs alone:
        /// "a\nb\r\nc" becomes "a\r\nb\r\nc". The whole file is read and closed before being
        /// rewritten in place by a StreamWriter using its default UTF-8 encoding.
        /// </summary>
        private void AddCR(string filePath)
        {
            char[] ch;

            using (StreamReader sr = new StreamReader(filePath))
            {
                ch = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }

            List<char> cl = new List<char>();

            for (int i = 0; i < ch.Length; i++)
            {
                if (ch[i] == '\n' && (i == 0 || ch[i - 1] != '\r'))
                    cl.Add('\r');

                cl.Add(ch[i]);
            }

            using (TextWriter tw = new StreamWriter(filePath, false))
            {
                tw.Write(cl.ToArray());
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// Zips every file directly inside GlobalExchangeFolder\folderToArchive into
        /// Archive\folderToArchive, creating that folder if needed. The zip is named after the
        /// current sequenceNumber, so the caller must set it first. No zip is written when the
        /// folder has no files, but WaitForZip runs either way.
        /// </summary>
        private void MakeArchive(string folderToArchive)
        {
            string fileName = "";

            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);

                foreach (var item in Directory.GetFiles(base.GlobalExchangeFolder + @"\" + folderToArchive))
                {
                    fileName = Path.GetFileName(item);
                    // Setting FileName to the bare name puts each entry at the root of the archive
                    // instead of under its full source path.
                    zip.AddFile(base.GlobalExchangeFolder + @"\" + folderToArchive + @"\" + fileName).FileName = fileName;
                }

                if (!Directory.Exists(base.GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive))
                    Directory.CreateDirectory(base.GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive);

                if (zip.Count > 0)
                    zip.Save(base.GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive + @"\" + sequenceNumber + ".zip");
            }

            WaitForZip();
        }

        #endregion Timers

        #endregion My functions
    }
}

/*
 * Exports warehouse data from the JalreTia database into an XML exchange file rooted at
 * ФайлОбмена, and runs that export from Windows Forms timers. The constructor fixes the settings
 * flags, and InitRules builds the maps of rule names, target document types and reference types,
 * which a dictionary.xml in the exchange folder may override or extend. StartWorking arms a send
 * timer, a get timer and a watchdog; the two data timers share the deviceBusy flag. SendDataToERP
 * writes the header, then the reference books in dependency order, then the documents. Each
 * written object takes the next LinkNumber, and its reference snippet is kept in a Dict* map by
 * export code so that later objects can embed it; XMLObject wraps the XmlWriter calls and
 * DictionaryW logs and replaces duplicate keys.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml;
using Telbebex.Common;
using Telbebex.Data;
using Telbebex.Nomenclatures;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using SharpSsh;
using String = System.String;
using Zip = Ionic.Zip;

namespace OneSDataExchange82
{
    /// <summary>
    /// Properties read in this class but not declared in it, such as Prefix, StartDate, EndDate,
    /// DocumentTypesList, UseInternalID and the schedule settings, come from the DeviceServer base
    /// class.
    /// </summary>
    public class OneSDataExchange82 : JalreTia.DeviceServer
    {
        #region Public section

        /// <summary>
        /// Constant equal to server type name. Not language sensitive.
        /// </summary>
        public const string SERVER_TYPE_NAME = "1C v8.2(2.0) Data Exchange";

        /// <summary>
        /// Initializes a new instance of the OneSDataExchange82 class.
        /// </summary>
        public OneSDataExchange82()
        {
            // These underscore flags are base-class fields. They are given fixed true or false
            // values for every instance, and nothing else in this class changes them afterwards.
            _AutoStart = true;
            _BaudRate = false;
            _Clients = true;
            _DatabasePath = false;
            _DataBits = false;
            _Enabled = true;
            _ExchangeFileIn = false;
            _ExchangeFileOut = false;
            _ExchangeFolderInbox = false;
            _ExchangeFolderOutbox = false;
            _Interface = true;
            _IPAddress = false;
            _IPPort = false;
            _MACAddress = false;
            _MultiDevice = true;
            _Parity = false;
            _Permission = false;
            _PortNumber = false;
            _Prefix = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTime = false;
            _StopBit = false;
            _Suffix = false;
            _SupportedInterfaces = false;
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
            _GlobalExchangeFolder = true;
            _FTPServerAddress = true;
            _FTPServerPort = true;
            _StartDate = true;
            _EndDate = true;
            _DocumentTypesList = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            // MultiDevice is set through the property to false, separately from the _MultiDevice
            // flag set to true just above.
            MultiDevice = false;
            _UseInternalID = true;
            _AlternativeUnload = true;
            // Network is the only entry in SupportedInterfaces, although StartWorking still has a
            // branch for the FTP interface.
            SupportedInterfaces = new List<Interfaces> { Interfaces.Network };
            //выставляем кодировку по умолчанию
            defaultEncoding = Encoding.GetEncoding("utf-8");
            //получаем версию сервера пакета обмена с 1С
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
            //каталог обмена с 1С
            ApplicationExchangeFolder = JalreTia.GlobalData.AppWorkingFolder + "Exchange";
            // InitRules runs after ApplicationExchangeFolder is assigned, because it looks for
            // dictionary.xml in that folder. The folder is created only after InitRules returns,
            // so on a first run the file check simply finds nothing and the built-in maps stay as
            // they are.
            InitRules();
            //если каталог обмена не существует создать его
            if (!Directory.Exists(ApplicationExchangeFolder))
                Directory.CreateDirectory(ApplicationExchangeFolder);
        }

        /// <summary>
        /// Builds the built-in maps, then lets dictionary.xml overwrite or extend them.
        /// ExchangeRules maps a target type name to the rule name written in each object's
        /// ИмяПравила attribute, OperationLink maps an operation to a target document type, and
        /// Guides maps a short key to a target reference type. Any exception while the file is read
        /// is logged, and the maps keep every change applied up to that point.
        /// </summary>
        private void InitRules()
        {
            // Each value held in Guides or OperationLink needs a key here, or ExchangeRules[...]
            // throws KeyNotFoundException while an object is written. Most rule names repeat the
            // last part of the type name, but the sale document and the cash-flow article carry
            // rule names of their own, so a rule name cannot be derived from its type.
            ExchangeRules = new DictionaryW<string, string>()
            {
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
                {"ДокументСсылка.ПлатежноеПоручение", "ПлатежноеПоручение"},
                {"ДокументСсылка.ПлатежноеТребование", "ПлатежноеТребование"},
                {"ДокументСсылка.СчетФактураПолученный", "СчетФактураПолученный"},
                {"ДокументСсылка.СчетФактураВыданный", "СчетФактураВыданный"},

            };

            // This map decides which target document type each MIOperation becomes. WriteDocument,
            // ModifierExpression and the modifier section of dictionary.xml all key on these
            // values. ComplexProduction2 has no entry here, and WriteDocument turns it into
            // Production2 before the lookup.
            OperationLink = new DictionaryW<MIOperation, string>()
            {
                {MIOperation.Purchase, "ДокументСсылка.ПоступлениеТоваровУслуг"},
                {MIOperation.Sale, "ДокументСсылка.РеализацияТоваровУслуг"},
                {MIOperation.StockTaking, "ДокументСсылка.ИнвентаризацияТоваровНаСкладе"},
                {MIOperation.Transfer, "ДокументСсылка.ПеремещениеТоваров"},
                {MIOperation.PointOfSale, "ДокументСсылка.ОтчетОРозничныхПродажах"},
                {MIOperation.WriteOff, "ДокументСсылка.СписаниеТоваров"},
                {MIOperation.Refund, "ДокументСсылка.ВозвратТоваровОтПокупателя"},
                {MIOperation.Waste, "ДокументСсылка.ВозвратТоваровПоставщику"},
                {MIOperation.MoneyIn, "ДокументСсылка.ПриходныйКассовыйОрдер"},
                {MIOperation.MoneyOut, "ДокументСсылка.РасходныйКассовыйОрдер"},
                {MIOperation.Production2, "ДокументСсылка.КомплектацияНоменклатуры"},
                {MIOperation.MoneyOutBank, "ДокументСсылка.ПлатежноеПоручение"},
                {MIOperation.MoneyInBank, "ДокументСсылка.ПлатежноеТребование"},
                {MIOperation.ComplexInvoiceSale, "ДокументСсылка.СчетФактураВыданный"},
                {MIOperation.ReceivedInvoice, "ДокументСсылка.СчетФактураПолученный"},
            };
            // The values here are written into Тип attributes and used as keys into ExchangeRules.
            // The keys are the names the writer methods pass, so renaming a key breaks every
            // lookup of that key.
            Guides = new DictionaryW<string, string>()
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
                {"MoneyFlow", "СправочникСсылка.СтатьиДвиженияДенежныхСредств"},
            };
            // Fields starts empty and is filled only from the Fields section of dictionary.xml.
            // Because it is static, every new instance's InitRules replaces it for all instances,
            // and GetFieldName reads it.
            Fields = new DictionaryW<string, string>()
            {

            };
            // The override file sits in ApplicationExchangeFolder, which is why the constructor
            // assigns that folder before calling InitRules.
            var exchangeRules = ApplicationExchangeFolder + "\\dictionary.xml";
            // Both modifier lists are created before the file check, so later code can iterate
            // them even when no dictionary.xml exists.
            _documentModifiers = new DocumentObjects();
            _modifiersValues = new DocumentObjectValues();
            if (File.Exists(exchangeRules))
            {
                var doc = new XmlDocument();
                // With a null XmlResolver the loader does not fetch external DTDs or entities that
                // the file refers to.
                doc.XmlResolver = null;
                try
                {
                    doc.Load(exchangeRules);

                    var temp = "";
                    // Only a top-level element named Dictionary is read; any other top-level node,
                    // such as the XML declaration, is passed over.
                    foreach (XmlNode nodeFromDoc in doc.ChildNodes)
                    {
                        if (nodeFromDoc.Name != "Dictionary") continue;
                        foreach (XmlNode node in nodeFromDoc.ChildNodes)
                        {
                            if (node.Name == "xml") continue;
                            switch (node.Name)
                            {
                                // In this section an element's name is the type and its text the
                                // rule name. A known type is overwritten and a new one added,
                                // while an element with empty text changes nothing. For example,
                                // an element named СправочникСсылка.Валюты with text X makes X the
                                // rule name for that type.
                                case "ExchangeRules":
                                    foreach (XmlNode innerNode in node.ChildNodes)
                                    {
                                        if (ExchangeRules.TryGetValue(innerNode.Name, out temp))
                                        {
                                            if (!String.IsNullOrEmpty(innerNode.InnerText))
                                                ExchangeRules[innerNode.Name] = innerNode.InnerText.ToString();
                                        }
                                        else
                                        {
                                            if (!String.IsNullOrEmpty(innerNode.InnerText))
                                                ExchangeRules.Add(innerNode.Name.ToString(), innerNode.InnerText.ToString());
                                        }
                                    }
                                    // continue moves on to the next section node, so a recognised
                                    // section never reaches the document-modifier check below the
                                    // switch.
                                    continue;
                                // Each element here names an operation in the form
                                // MIOperation.Name, and its text gives a replacement target
                                // document type for that operation.
                                case "OperationLink":
                                    foreach (XmlNode innerNode in node.ChildNodes)
                                    {
                                        // Only the ten names in the switch are recognised; any
                                        // other element name leaves opType at NoOperation.
                                        var opType = MIOperation.NoOperation;
                                        switch (innerNode.Name)
                                        {
                                            case "MIOperation.Purchase":
                                                opType = MIOperation.Purchase;
                                                break;
                                            case "MIOperation.Sale":
                                                opType = MIOperation.Sale;
                                                break;
                                            case "MIOperation.StockTaking":
                                                opType = MIOperation.StockTaking;
                                                break;
                                            case "MIOperation.Transfer":
                                                opType = MIOperation.Transfer;
                                                break;
                                            case "MIOperation.Refund":
                                                opType = MIOperation.Refund;
                                                break;
                                            case "MIOperation.Waste":
                                                opType = MIOperation.Waste;
                                                break;
                                            case "MIOperation.PointOfSale":
                                                opType = MIOperation.PointOfSale;
                                                break;
                                            case "MIOperation.WriteOff":
                                                opType = MIOperation.WriteOff;
                                                break;
                                            case "MIOperation.MoneyIn":
                                                opType = MIOperation.MoneyIn;
                                                break;
                                            case "MIOperation.MoneyOut":
                                                opType = MIOperation.MoneyOut;
                                                break;
                                        }

                                        // When the operation is already mapped, the new type
                                        // replaces the old one, and the new type is also added to
                                        // ExchangeRules with the replaced type string as its
                                        // value. Because ExchangeRules is a DictionaryW, a key
                                        // that already exists is logged and replaced instead of
                                        // throwing.
                                        if (OperationLink.TryGetValue(opType, out temp))
                                        {
                                            if (!String.IsNullOrEmpty(innerNode.InnerText))
                                            {
                                                OperationLink[opType] = innerNode.InnerText.ToString();
                                                try
                                                {
                                                    ExchangeRules.Add(innerNode.InnerText, temp);
                                                }
                                                catch (Exception e)
                                                {
                                                    
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (!String.IsNullOrEmpty(innerNode.InnerText))
                                                OperationLink.Add(opType, innerNode.InnerText.ToString());
                                        }

                                    }
                                    continue;

                                // A known Guides key gets the new reference type, and that type is
                                // added to ExchangeRules with the replaced type string as its
                                // value. An unknown key is added to Guides alone, with no
                                // ExchangeRules entry.
                                case "Guides":
                                    foreach (XmlNode innerNode in node.ChildNodes)
                                    {
                                        if (Guides.TryGetValue(innerNode.Name, out temp))
                                        {
                                            if (!String.IsNullOrEmpty(innerNode.InnerText))
                                            {
                                                Guides[innerNode.Name] = innerNode.InnerText.ToString();
                                                try
                                                {
                                                    ExchangeRules.Add(innerNode.InnerText, temp);
                                                }
                                                catch (Exception e)
                                                {
                                                    
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (!String.IsNullOrEmpty(innerNode.InnerText))
                                                Guides.Add(innerNode.Name.ToString(), innerNode.InnerText.ToString());
                                        }
                                    }
                                    continue;
                                // Fields entries are plain name-to-name pairs, and only
                                // GetFieldName reads them later.
                                case "Fields":
                                    foreach (XmlNode innerNode in node.ChildNodes)
                                    {
                                        if (Fields.TryGetValue(innerNode.Name, out temp))
                                        {
                                            if (!String.IsNullOrEmpty(innerNode.InnerText))
                                                Fields[innerNode.Name] = innerNode.InnerText.ToString();
                                        }
                                        else
                                        {
                                            if (!String.IsNullOrEmpty(innerNode.InnerText))
                                                Fields.Add(innerNode.Name.ToString(), innerNode.InnerText.ToString());
                                        }
                                    }
                                    continue;

                            }
                            // Any other element whose name is a current OperationLink value, that
                            // is a target document type, holds document modifiers. Each child
                            // becomes a DocumentObject whose text is a scalar SQL expression and
                            // whose first attribute is the written type. This check reads
                            // OperationLink as it stands at this point, so a remapped document
                            // type is recognised only if its OperationLink section appears earlier
                            // in the file.
                            if (OperationLink.ContainsValue(node.Name))
                            {
                                foreach (XmlNode innerNode in node.ChildNodes)
                                {
                                    // Children of a ТабличнаяЧасть element become row modifiers
                                    // (TablePart true), evaluated once per goods line. Other
                                    // children are header modifiers, evaluated once per document.
                                    if (innerNode.Name == "ТабличнаяЧасть")
                                    {
                                        foreach (XmlNode xmlnode in innerNode.ChildNodes)
                                        {
                                            var item = new DocumentObject();
                                            item.Name = xmlnode.Name;
                                            item.DocumentName = node.Name;
                                            item.Expression = xmlnode.InnerText;
                                            // Each modifier element needs at least one attribute.
                                            // An element without one makes this line throw, and
                                            // the outer catch logs the exception and abandons the
                                            // rest of the file, keeping whatever was already
                                            // applied.
                                            item.Type = xmlnode.Attributes[0].InnerText;
                                            item.TablePart = true;
                                            _documentModifiers.Add(item);
                                        }
                                    }
                                    else
                                    {
                                        var item = new DocumentObject();
                                        item.Name = innerNode.Name;
                                        item.DocumentName = node.Name;
                                        item.Expression = innerNode.InnerText;
                                        item.Type = innerNode.Attributes[0].InnerText;
                                        _documentModifiers.Add(item);
                                    }

                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    Logger.RegisterMessage(this, e);
                }
            }
        }

        /// <summary>
        /// Makes some initialization.
        /// </summary>
        public override void StartWorking()
        {
            // base.StartWorking runs first, even when this server is already started; the guard
            // below applies only to this class's own setup.
            base.StartWorking();
            try
            {
                // The body runs only while not Started, so a repeated call does not create a
                // second set of timers.
                if (!Started)
                {
                    //устанавливаем папку обмена по умолчанию
                    if (Interface == Interfaces.FTP)
                    {
                        // With the FTP interface the global folder is forced to the application's
                        // Exchange folder, the same path as ApplicationExchangeFolder, and any
                        // configured value is replaced.
                        GlobalExchangeFolder = JalreTia.GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    // folderToWatch, the OUT folder under the global folder, receives the files
                    // downloaded by PreProcessFTP and is searched for .status files by
                    // PostProcessFTP.
                    folderToWrite = GlobalExchangeFolder + "\\IN";
                    folderToWatch = GlobalExchangeFolder + "\\OUT";

                    // If the database object is still null after initialisation, the method
                    // returns with Started false and no timers, so the server stays stopped and
                    // nothing is logged.
                    JalreTia.GlobalData.WHProInit(true);
                    if (JalreTia.GlobalData.WHPro == null) return;

                    // Started is set before any timer exists; StopWorking relies on it to decide
                    // whether there is anything to stop.
                    Started = true;
                    // The watchdog ticks once a second. When the send timer's Tag becomes true it
                    // stops the whole server, so a one-shot send schedule ends the server after
                    // its single run.
                    ThreadTimer = new Timer { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

                    // InitializeConnection calls WHProInit(true) again.
                    InitializeConnection();
                    // Windows Forms timer ticks arrive through the message loop, and nothing here
                    // pumps messages, so no timer can tick before this method returns. By then
                    // SendDataTimer, whose Tag the watchdog reads, exists. The 100 ms sleep only
                    // delays creating the send timer.
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();

                    Logger.RegisterMessage(this, "Started");

                    // LinkNumber restarts at 0 only here. SendDataToERP does not reset it, so Нпп
                    // numbers keep rising across exports until the server is started again.
                    LinkNumber = 0;
                    // Prefix and Suffix are rewritten in place, so every later use of Prefix sees
                    // the decoded characters.
                    GetSpecialSymbols();
                    // CDR is true when the localized CDR name occurs in DocumentTypesList.
                    // Contains is a substring test on that string, as it is in every
                    // DocumentTypesList check in this class.
                    CDR = DocumentTypesList.Contains(LocaleString("CDR"));
                }
            }
            catch (Exception ex)
            {
                // Any failure during start is logged, and StopWorking is called to undo the part
                // already set up.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Stops working.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                // Only a started server is stopped, so a second call does nothing.
                if (Started)
                {
                    Started = false;
                    // deviceBusy is cleared so that, after a later StartWorking, the timer
                    // handlers can run again even if a handler was interrupted in the middle of a
                    // run.
                    deviceBusy = false;
                    base.StopWorking();
                    if (sshCp != null)
                        if (sshCp.Connected)
                            sshCp.Close();
                    // The three timers are stopped and released. If one was never created, this
                    // line throws, the catch logs the exception, and Started is already false.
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

        /// <summary>
        /// Initializes object before usage.
        /// Called after Server object creation and server
        /// parameters setting.
        /// </summary>
        public override void Init() { base.Init(); }

        /// <summary>
        /// Initializes object before usage.
        /// Called after Server object creation and server
        /// parameters setting.
        /// </summary>
        public override void Initialize()
        {
            // The AlternativeUnload translation entry is removed and added again, so the ru label
            // ЕНВД replaces whatever the base Initialize registered under the key returned by
            // ToString.
            base.Initialize();
            GlobalData.GlobalTranslateManager[this.ToString()].ru.Remove("AlternativeUnload");
            GlobalData.GlobalTranslateManager[this.ToString()].ru.Add("AlternativeUnload", "ЕНВД");
        }

        #endregion

        #region Private section

        private void InitializeConnection()
        {
            JalreTia.GlobalData.WHProInit(true);
        }

        /// <summary>
        /// Schedules the send timer. The interval is SendDataInterval minutes for Cycle and one
        /// second for WithServerStart; the exact-time schedules poll every minute. For DoNotStart
        /// the timer is never started and Tag is set to true at once, which makes ThreadTimerTick
        /// stop the server on its first tick.
        /// </summary>
        private void InitializeSendTimer()
        {
            // Example: a Cycle schedule with an interval of 5 gives 5 × 60000 = 300000 ms. Every
            // other schedule starts from 60000 ms, and the next line shortens WithServerStart to
            // 1000 ms.
            SendDataTimer = new Timer { Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval * 60000 : 60000, Tag = false };
            if (this.StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            if (this.StartTypeSendData != StartTypes.DoNotStart)
                SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Mirrors InitializeSendTimer with the get settings. ThreadTimerTick does not read this
        /// timer's Tag, so a DoNotStart get schedule leaves the server running.
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer { Interval = StartTypeGetData == StartTypes.Cycle ? GetDataInterval * 60000 : 60000, Tag = false };
            if (this.StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (this.StartTypeGetData != StartTypes.DoNotStart)
                GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        /// <summary>
        /// Runs one send according to StartTypeSendData. The timer is stopped while the export runs
        /// and restarted only for the repeating schedules, so its exports never overlap. A one-shot
        /// schedule sets Tag true instead, which ThreadTimerTick turns into a server stop.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Ticks run on the UI thread, but the export calls Application.DoEvents, so a tick
                // of the other data timer can arrive in the middle of a run. deviceBusy, shared
                // with GetDataTimerTick, turns such a tick away until the next interval.
                if (deviceBusy) return;
                deviceBusy = true;

                // The timer is stopped before the export, so its own ticks cannot pile up while
                // the export pumps messages.
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    // WithServerStart exports once, then marks the timer finished without
                    // restarting it.
                    case StartTypes.WithServerStart:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;

                    case StartTypes.Cycle:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;

                    case StartTypes.EveryDayAtExactTime:

                        // The comparison is at minute precision: TimeToSendData 18:30 matches any
                        // tick whose clock reads 18:30:00 through 18:30:59. The timer restarts
                        // only after the export, so two ticks in a row are at least a minute apart
                        // and cannot both fall in that minute.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;

                    case StartTypes.ExactDateTime:

                        // ExactDateTime compares the date and the minute. On a match the export
                        // runs once and Tag true ends the server; otherwise the timer keeps
                        // polling every minute, indefinitely if that moment has already passed.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                }

                // deviceBusy is cleared only on the normal path. After an exception the catch
                // calls StopWorking, which clears it.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                // An exception in the export is logged, and the whole server stops, including the
                // other data timer.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Follows the same schedule logic as SendDataTimerTick, using the get settings and
        /// GetDataFromERP. Setting this timer's Tag to true does not stop the server.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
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
        /// Watchdog: it stops itself, then either stops the server once SendDataTimer.Tag is true
        /// or starts again for another second.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            // Tag always holds a boxed bool set by InitializeSendTimer or by the send handler, so
            // the cast holds while the send timer exists.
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
        /// Waits up to 1000 rounds of 10 ms, about ten seconds, for zip_SaveProgress to clear
        /// zipIsWorking, pumping messages each round. On timeout it only logs a TimeoutException
        /// and returns normally.
        /// </summary>
        private void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
                if (!zipIsWorking) return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Turns the configured Prefix and Suffix into literal text. A token of the form
        /// &lt;CHRn&gt;, with a decimal code of one to three digits, becomes the character with
        /// that code; for example A&lt;CHR66&gt; becomes AB.
        /// </summary>
        private void GetSpecialSymbols()
        {
            if (UsePrefixes)
            {
                // For the prefix, any occurrence of <Default> empties the whole prefix, while for
                // the suffix only the token itself is removed from the text.
                if (Prefix.Contains("<Default>")) { Prefix = ""; }
                if (Prefix.Contains("<CHR"))
                {
                    var r = new Regex("<CHR(?<code>\\d{1,3})>");
                    var m = r.Match(Prefix);
                    while (m.Success)
                    {
                        // Replace with a count of 1 replaces the first remaining token. The loop
                        // runs once for each match found in the original text, so every token is
                        // replaced; for example <CHR65><CHR66> becomes AB after two rounds.
                        Prefix = r.Replace(Prefix, Convert.ToChar(Convert.ToInt32(m.Groups["code"].Value)).ToString(), 1);
                        m = m.NextMatch();
                    }
                }
            }
            else Prefix = "";
            if (UseSuffixes)
            {
                // Same decoding as for the prefix, applied to the suffix.
                if (Suffix.Contains("<Default>")) { Suffix = Suffix.Replace("<Default>", ""); }
                if (Suffix.Contains("<CHR"))
                {
                    var r = new Regex("<CHR(?<code>\\d{1,3})>");
                    var m = r.Match(Suffix);
                    while (m.Success)
                    {
                        Suffix = r.Replace(Suffix, Convert.ToChar(Convert.ToInt32(m.Groups["code"].Value)).ToString(), 1);
                        m = m.NextMatch();
                    }
                }
            }
            else Suffix = "";
        }

        /// <summary>
        /// Hashes the file's text re-encoded with defaultEncoding, not its raw bytes, and writes
        /// each hash byte as a decimal number followed by a space. For example, bytes 0x0A and 0xFF
        /// give "10 255 ".
        /// </summary>
        private string FormattedMD5(string filePath)
        {
            string result = "";
            using (var md5 = System.Security.Cryptography.MD5.Create())
            {
                var hash = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
                foreach (var b in hash)
                    result += b.ToString() + " ";
            }
            return result;
        }

        /// <summary>
        /// Builds the same decimal form as FormattedMD5 but joins the bytes without spaces, so
        /// bytes 10 and 255 give "10255". The result is true only when decimalStringMD5 is in this
        /// joined form.
        /// </summary>
        private bool CompareMD5(string filePath, string decimalStringMD5)
        {
            string result = "";
            using (var md5 = System.Security.Cryptography.MD5.Create())
            {
                var hash = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
                foreach (var b in hash)
                    result += b.ToString();
            }
            return decimalStringMD5 == result;
        }

        /// <summary>
        /// Rewrites the file so that each LF not already preceded by CR becomes CRLF while existing
        /// CRLF pairs are kept; "a\nb\r\nc" becomes "a\r\nb\r\nc". The whole text is read and the
        /// reader closed before the writer opens the file, because the writer truncates it.
        /// </summary>
        private void AddCR(string filePath)
        {
            char[] file;
            using (var sr = new StreamReader(filePath))
            {
                file = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }
            var chars = new List<char>();
            for (int i = 0; i < file.Length; i++)
            {
                // The i == 0 test covers an LF at the very start of the file, which has no
                // previous character to look at.
                if (file[i] == '\n' && (i == 0 || file[i - 1] != '\r'))
                    chars.Add('\r');
                chars.Add(file[i]);
            }

            // The text is written back through StreamWriter with its default encoding.
            using (TextWriter tw = new StreamWriter(filePath, false))
            {
                tw.Write(chars.ToArray());
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// Zips the files lying directly in GlobalExchangeFolder\folderToArchive into
        /// Archive\folderToArchive\sequenceNumber.zip under the global folder. No archive is saved
        /// when the folder is empty, and deleting source files is left to zip_SaveProgress.
        /// </summary>
        private void MakeArchive(string folderToArchive)
        {
            var currentFile = "";
            using (var zip = new Zip.ZipFile())
            {
                zip.SaveProgress += zip_SaveProgress;
                foreach (var file in Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
                {
                    currentFile = Path.GetFileName(file);
                    // The entry name is reset to the bare file name, so entries in the archive
                    // carry no directory path.
                    zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + currentFile).FileName = currentFile;
                }
                // The archive folder is created even when there is nothing to save.
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                    Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                if (zip.Count > 0)
                {
                    zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + sequenceNumber + ".zip");
                }
            }
            // WaitForZip runs after the using block has disposed of the ZipFile.
            WaitForZip();
        }

        /// <summary>
        /// zip.Save raises these events while it writes. zipIsWorking stays true until
        /// Saving_Completed arrives; then every name in filesList that does not contain "status" is
        /// deleted from folderToWatch, so status files survive archiving.
        /// </summary>
        private void zip_SaveProgress(object sender, Zip.SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            // Intermediate progress events only pump messages and leave the flag set.
            if (e.EventType != Zip.ZipProgressEventType.Saving_Completed) return;
            zipIsWorking = false;

            foreach (var file in filesList)
            {
                if (file.Contains("status")) continue;
                else File.Delete(this.folderToWatch + "\\" + file);
            }
        }

        /// <summary>
        /// Creates the Sftp client on first use with FTPServerAddress and the user credentials, and
        /// connects on FTPServerPort if not yet connected. It then polls Connected for up to 1000
        /// rounds of 10 ms while pumping messages, returning true as soon as it is connected and
        /// false after about ten seconds.
        /// </summary>
        private bool CheckSFTP()
        {
            if (sshCp == null)
                sshCp = new Sftp(FTPServerAddress, UserLogin, UserPassword);
            // FTPServerPort goes through Convert.ToInt32, so a non-numeric port throws here.
            if (sshCp == null || sshCp.Connected == false)
                sshCp.Connect(Convert.ToInt32(FTPServerPort));

            for (int i = 0; i < 1000; i++)
            {
                // The state is set to FTPConnecting on every round and is not reset by this
                // method, whatever the outcome.
                ServerActiveState = ServerActiveState.FTPConnecting;
                Application.DoEvents();
                if (sshCp.Connected) return true;
                System.Threading.Thread.Sleep(10);
            }
            return false;
        }

        /// <summary>
        /// Downloads the remote out directory into folderToWatch. It returns false without
        /// downloading when no connection can be made.
        /// </summary>
        private bool PreProcessFTP()
        {
            if (!CheckSFTP())
                return false;
            //если соединение не установлено завершить работу
            var tempList = sshCp.GetFileList("out");
            var list = new List<string>();
            foreach (var file in tempList)
            {
                // Names of three characters or fewer, which include . and .., and any name
                // containing "status" are skipped.
                if (file.ToString().Length > 3 && !file.ToString().Contains("status"))
                {
                    list.Add("out/" + file);
                }
            }
            // Get receives remote paths prefixed with out/ and the local target folder.
            sshCp.Get(list.ToArray(), this.folderToWatch);
            return true;
        }

        /// <summary>
        /// Makes sure a remote archive directory exists, then uploads every *.status file in
        /// folderToWatch to the remote out directory and deletes each local copy after its upload.
        /// If Put throws, that local file stays and the files after it are not sent.
        /// </summary>
        private bool PostProcessFTP()
        {
            if (!CheckSFTP())
                return false;

            var tempList = sshCp.GetFileList(".");
            if (!tempList.Contains("archive"))
                sshCp.Mkdir("archive");
            tempList = sshCp.GetFileList("out");
            //загрузить статусы обмена
            var results = System.IO.Directory.GetFiles(this.folderToWatch, "*.status");
            foreach (var file in results)
            {
                sshCp.Put(file, "out");
                System.IO.File.Delete(file);
            }
            return true;
        }

        /// <summary>
        /// Writes one complete exchange file in GlobalExchangeFolder, named with the current time
        /// in the form yyyy_MM_dd_HHmmss. The file holds the root element with its header
        /// attributes, the verbatim rules block, the reference books in dependency order and then
        /// the documents.
        /// </summary>
        private void SendDataToERP()
        {
            JalreTia.GlobalData.WHProInit(true);
            ServerActiveState = ServerActiveState.DataExchange;
            // DictContracts is recreated for every export, so each file carries its own contract
            // snippets.
            DictContracts = new DictionaryW<string, string>();
            var settings = new XmlWriterSettings();
            settings.Encoding = defaultEncoding;
            settings.ConformanceLevel = ConformanceLevel.Auto;
            settings.Indent = true;
            settings.IndentChars = "\t";

            // The file name has one-second precision, and XmlWriter.Create replaces an existing
            // file of the same name.
            __xmlWriter = XmlWriter.Create(GlobalExchangeFolder + "\\TelbebexUCTo1C8_" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml", settings);
            __xmlWriter.WriteStartElement("ФайлОбмена");
            __xmlWriter.WriteAttributeString("ВерсияФормата", "2.0");
            __xmlWriter.WriteAttributeString("ДатаВыгрузки", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"));
            // The period runs from midnight of StartDate to 23:59:00 of EndDate; the SQL queries
            // below use the same two bounds.
            __xmlWriter.WriteAttributeString("НачалоПериодаВыгрузки", StartDate.ToString("yyyy-MM-ddT00:00:00"));
            __xmlWriter.WriteAttributeString("ОкончаниеПериодаВыгрузки", EndDate.ToString("yyyy-MM-ddT23:59:00"));
            __xmlWriter.WriteAttributeString("ИмяКонфигурацииИсточника", "&quot;Торговля 24h&quot;, версия 3.2");
            __xmlWriter.WriteAttributeString("ИмяКонфигурацииПриемника", "Бухгалтерский учет, редакция 2.0");
            __xmlWriter.WriteAttributeString("ИдПравилКонвертации", "7e141fea-4399-48a2-9e3e-f1994f3acd0e");
            __xmlWriter.WriteAttributeString("Комментарий", "");

            // The writer is flushed before WriteRaw, so the header is in the stream first. The
            // contents of ExchangeRules8.2.xml from ApplicationExchangeFolder then follow the
            // header verbatim, and a missing file makes this method throw.
            __xmlWriter.Flush();
            __xmlWriter.WriteRaw(File.ReadAllText(ApplicationExchangeFolder + "\\ExchangeRules8.2.xml"));
            __xmlWriter.Flush();

            // Order matters. Each Select* call fills the Dict* map that later writers look up:
            // groups come before partners and items; measures, VATs and the country come before
            // items; and every book comes before SelectOperations. Moving a call after one of its
            // consumers makes the indexer throw KeyNotFoundException.
            SelectInOutTypes();
            SelectMoneyFlowStates();
            SelectCountry();
            SelectPriceType();
            SelectVATs();
            SelectMeasures();
            SelectCurrencies();
            SelectGroups();
            SelectPartners();
            SelectFirm();
            SelectObjects();
            SelectItems();
            SelectOperations();

            // Closes the ФайлОбмена root element opened at the start of this method.
            __xmlWriter.WriteEndElement();
            __xmlWriter.Flush();
            __xmlWriter.Close();
            ServerActiveState = ServerActiveState.Idle;
        }


        /// <summary>
        /// Resets the cash-flow map and writes its two fixed entries. The empty key maps to an
        /// empty value, so a lookup of an empty code resolves to the empty marker.
        /// </summary>
        private void SelectMoneyFlowStates()
        {
            DictMoneyFlowStates = new DictionaryW<string, string>();
            DictMoneyFlowStates.Add("", "");
            WritemoneyFlow();
        }

        /// <summary>
        /// Writes two fixed cash-flow article objects and stores their link snippets under the
        /// enumeration value names. MoneyIn, MoneyOut and the payment added after a point-of-sale
        /// document embed these snippets by exactly these keys.
        /// </summary>
        private void WritemoneyFlow()
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            // LinkNumber += 1 inside the argument gives this object the next Нпп, and the Ссылка
            // that follows reuses the same number, so the stored snippet refers to this object.
            // Every writer below follows this pattern.
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["MoneyFlow"], ExchangeRules[Guides["MoneyFlow"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("ВидДвиженияДенежныхСредств", "ПеречислениеСсылка.ВидыДвиженийДенежныхСредств", "СредстваПолученныеОтПокупателейИЗаказчиков");
            object1C.WriteLinkEndElement();
            object1C.WriteObjectEndElement();
            // The stored snippet repeats the Ссылка just written, so documents refer to this
            // object by the same Нпп and identifying property.
            DictMoneyFlowStates.Add("СредстваПолученныеОтПокупателейИЗаказчиков", "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ВидДвиженияДенежныхСредств\" Тип=\"ПеречислениеСсылка.ВидыДвиженийДенежныхСредств\"><Значение>СредстваПолученныеОтПокупателейИЗаказчиков</Значение></Свойство></Ссылка>");
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["MoneyFlow"], ExchangeRules[Guides["MoneyFlow"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("ВидДвиженияДенежныхСредств", "ПеречислениеСсылка.ВидыДвиженийДенежныхСредств", "ОплатаОборотныхАктивов");
            object1C.WriteLinkEndElement();
            object1C.WriteObjectEndElement();
            DictMoneyFlowStates.Add("ОплатаОборотныхАктивов", "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ВидДвиженияДенежныхСредств\" Тип=\"ПеречислениеСсылка.ВидыДвиженийДенежныхСредств\"><Значение>ОплатаОборотныхАктивов</Значение></Свойство></Ссылка>");
        }
        /// <summary>
        /// One fixed ПрочиеДоходыИРасходы object is written, and only Waste documents embed its
        /// snippet.
        /// </summary>
        private void SelectInOutTypes()
        {
            DictOtherInOut = new DictionaryW<string, string>();
            DictOtherInOut.Add("", "");
            WriteInOutType();
        }

        private void WriteInOutType()
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["OtherInOut"], ExchangeRules[Guides["OtherInOut"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("ВидПрочихДоходовИРасходов", "ПеречислениеСсылка.ВидыПрочихДоходовИРасходов", "ПрочиеВнереализационныеДоходыРасходы");
            object1C.WriteLinkEndElement();
            object1C.WriteObjectEndElement();
            DictOtherInOut.Add("ПрочиеВнереализационныеДоходыРасходы", "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ВидПрочихДоходовИРасходов\" Тип=\"ПеречислениеСсылка.ВидыПрочихДоходовИРасходов\"><Значение>ПрочиеВнереализационныеДоходыРасходы</Значение></Свойство></Ссылка>");
        }
        /// <summary>
        /// Writes one Организации object per registration row. Firm codes are Prefix plus GetMyID;
        /// RegistrationFirm returns GetMyID and its callers add Prefix, so the DictFirm lookups in
        /// documents match these codes.
        /// </summary>
        private void SelectFirm()
        {
            DictFirm = new DictionaryW<string, string>();
            DictFirm.Add("", "");
            string str = "SELECT ID,Code,Company,MOL,City,Address,Phone,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATAcct,UserID,UserRealTime,IsDefault,Deleted,Note1,Note2 FROM registration";
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(str, "registration");

            Firm item;
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                item = new Firm();
                item.Code = this.Prefix + GetMyID(dataRow["ID"], dataRow["Code"]);
                item.FullName = dataRow["Company"].ToString();
                item.KPP = dataRow["TaxNo"].ToString();
                item.INN = dataRow["Bulstat"].ToString();
                item.Name = dataRow["Company"].ToString();
                item.PartnerKind = "ЮрЛицо";
                item.OKPO = dataRow["Note2"].ToString();
                WriteFirm(item);
            }
        }
        /// <summary>
        /// Only Наименование sits inside the Ссылка block, so the stored snippet identifies a firm
        /// by its name alone. Struct fields never assigned here, such as RegistrationDate, are
        /// null, and WriteProperty writes them as the empty marker.
        /// </summary>
        private void WriteFirm(Firm firm)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["Firm"], ExchangeRules[Guides["Firm"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("Наименование", "Строка", firm.Name);
            object1C.WriteLinkEndElement();
            object1C.WriteProperty("ДатаРегистрации", "Дата", firm.RegistrationDate);
            object1C.WriteProperty("ОсновнойБанковскийСчет", "СправочникСсылка.БанковскиеСчета", firm.MainBankAccount);
            object1C.WriteProperty("Префикс", "Строка", firm.Prefix);
            object1C.WriteProperty("КодПоОКПО", "Строка", firm.OKPO);
            object1C.WriteProperty("СвидетельствоНаименованиеОргана", "Строка", firm.NameApprovementDocument);
            object1C.WriteProperty("ИНН", "Строка", firm.INN);
            object1C.WriteProperty("КПП", "Строка", firm.KPP);
            object1C.WriteProperty("ПометкаУдаления", "Булево", firm.Deleted);
            object1C.WriteProperty("Код", "Строка", firm.Code);
            object1C.WriteProperty("ЮрФизЛицо", Guides["PartnerType"], firm.PartnerKind);
            object1C.WriteProperty("КодОКОНХ", "Строка", firm.OKONH);
            object1C.WriteProperty("НаименованиеПолное", "Строка", firm.FullName);
            object1C.WriteProperty("ПометкаУдаления", "Булево", firm.Deleted);
            object1C.WriteObjectEndElement();

            // The name is XML-escaped because the snippet is later written raw into the file by
            // WritePropertyRaw.
            DictFirm.Add(firm.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>" + System.Security.SecurityElement.Escape(firm.Name) + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Exactly one country is written, with code Prefix + 1. SelectItems gives every item that
        /// same country code, so the DictCountry lookup in WriteItem finds it.
        /// </summary>
        private void SelectCountry()
        {
            DictCountry = new DictionaryW<string, string>();
            DictCountry.Add("", "");
            Country item;
            item = new Country();
            item.Code = this.Prefix + "1";
            item.Name = "Российская Федерация";
            item.Deleted = "";
            WriteCountry(item);
        }
        /// <summary>
        /// The Ссылка carries both the name and the code of the country, and the stored snippet
        /// repeats both.
        /// </summary>
        private void WriteCountry(Country c)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["Country"], ExchangeRules[Guides["Country"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("Наименование", "Строка", c.Name);
            object1C.WriteProperty("Код", "Строка", c.Code);
            object1C.WriteLinkEndElement();
            object1C.WriteProperty("ПометкаУдаления", "Булево", c.Deleted);
            object1C.WriteObjectEndElement();
            DictCountry.Add(c.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>" + c.Name + "</Значение></Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + c.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Holds one country's values; any field not assigned stays null and is exported as the
        /// empty marker.
        /// </summary>
        private struct Country
        {
            public String Name;
            public String Code;
            public String Deleted;
            public String AltCode;
        }

        /// <summary>
        /// Writes one fixed price type with code 1, without prefix. SelectObjects and Sale
        /// documents both refer to it by that literal code, so the key here and the value there
        /// have to stay equal.
        /// </summary>
        private void SelectPriceType()
        {
            DictPriceType = new DictionaryW<string, string>();
            DictPriceType.Add("", "");
            PriceType item;
            item = new PriceType();
            item.Code = "1";
            item.Name = "Розничная цена";
            item.Comment = ".";
            WritePriceType(item);
        }
        private void WritePriceType(PriceType pt)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["PriceType"], ExchangeRules[Guides["PriceType"]]);
            // Passing LinkNumber as the ordinal makes WriteProperty wrap this property in its own
            // Ссылка element, because the code is not empty.
            object1C.WriteProperty("Код", "Строка", pt.Code, LinkNumber.ToString());
            object1C.WriteProperty("Наименование", "Строка", pt.Name);
            object1C.WriteProperty("ПометкаУдаления", "Булево", pt.Deleted);
            object1C.WriteProperty("Комментарий", "Строка", pt.Comment);
            object1C.WriteObjectEndElement();
            DictPriceType.Add(pt.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + pt.Code + "</Значение></Свойство></Ссылка>");

        }
        /// <summary>
        /// Writes one fixed ВариантыРасчетаНалогов object. Its snippet has an empty СтавкаНДС and
        /// the VATIncluded value 1 in СуммаВключаетНДС.
        /// </summary>
        private void SelectVATCalculationMode()
        {
            DictVATCalculationMode = new DictionaryW<string, string>();
            DictVATCalculationMode.Add("", "");
            VATCalculationMode item;
            item = new VATCalculationMode();
            item.Code = "1";
            item.Name = "НДС в сумме";
            item.VAT = "";
            item.VATIncluded = "1";
            WriteVATCalculationMode(item);
        }

        private void WriteVATCalculationMode(VATCalculationMode vcm)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["VATCalculationType"], ExchangeRules[Guides["VATCalculationType"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            // A null value is written as the empty marker.
            object1C.WriteProperty("СтавкаНДС", Guides["VAT"], null);
            object1C.WriteProperty("СуммаВключаетНДС", "Число", vcm.VATIncluded);
            object1C.WriteLinkEndElement();
            object1C.WriteProperty("Код", "Число", vcm.Code);
            object1C.WriteProperty("Наименование", "Строка", vcm.Name);
            object1C.WriteObjectEndElement();
            DictVATCalculationMode.Add(vcm.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"СтавкаНДС\" Тип=\"СправочникСсылка.СтавкиНДС\"><Пусто/></Свойство><Свойство Имя=\"СуммаВключаетНДС\" Тип=\"Число\"><Значение>" + vcm.VATIncluded + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Writes one Контрагенты object per partners row, with its parent set to the partner group
        /// whose key is Prefix plus GroupID shifted by 100000.
        /// </summary>
        private void SelectPartners()
        {
            DictPartners = new DictionaryW<string, string>();
            DictPartners.Add("", "");
            Partner item;
            // ABS(GroupID) + 100000 builds the same key that SelectPartnerGroups gives a group (ID
            // + 100000), so a partner with GroupID 7 or -7 points at the group keyed Prefix +
            // 100007. Every partner's group must therefore exist in partnersgroups, or the
            // DictPartnerGroups lookup in WritePartner throws.
            DataSet dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,Company2,MOL,MOL2,City,City2,Address,Address2,Phone,Phone2,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATName,BankVATCode,BankVATAcct,PriceGroup,Discount,Type,IsVeryUsed,UserID,ABS(GroupID) + 100000 as GroupID,UserRealTime,Deleted,CardNumber,Note1,Note2,PaymentDays FROM partners", "partners");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                item = new Partner();
                item.Code = this.Prefix + GetMyID(dataRow["ID"], dataRow["Code"]);
                item.FullName = dataRow["Company2"].ToString();
                item.KPP = dataRow["TaxNo"].ToString();
                item.IDDoc = "";
                item.INN = dataRow["Bulstat"].ToString();
                item.MainContact = dataRow["MOL"].ToString();
                item.Name = dataRow["Company"].ToString();
                item.Parent = this.Prefix + dataRow["GroupID"].ToString();
                // Every partner is written as ЮрЛицо; its Type value goes into the comment only.
                item.PartnerKind = "ЮрЛицо";
                item.OKPO = dataRow["Note2"].ToString();
                item.ContragentType = dataRow["Type"].ToString();
                item.ContactPerson = dataRow["MOL"].ToString();
                item.City = dataRow["City"].ToString();
                item.Address = dataRow["Address"].ToString();
                item.Phone = dataRow["Phone"].ToString();
                item.AccountNumber = dataRow["BankAcct"].ToString();
                item.BankName = dataRow["BankName"].ToString();
                item.BIK = dataRow["BankCode"].ToString();
                this.WritePartner(item);
            }
        }

        /// <summary>
        /// The Ссылка block carries code, parent and group flag, but the stored snippet keeps only
        /// the code, and documents and contracts embed that snippet.
        /// </summary>
        private void WritePartner(Partner partner)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["Partner"], ExchangeRules[Guides["Partner"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("Код", "Строка", partner.Code);
            // The parent is embedded raw from DictPartnerGroups; a partner in a root-level group
            // gets that group's full snippet, chain included.
            object1C.WritePropertyRaw("Родитель", Guides["Partner"], DictPartnerGroups[partner.Parent]);
            object1C.WriteProperty("ЭтоГруппа", "Булево", partner.IsGroup);
            object1C.WriteLinkEndElement();
            object1C.WriteProperty("ИНН", "Строка", partner.INN);
            object1C.WriteProperty("КодПоОКПО", "Строка", partner.OKPO);
            object1C.WriteProperty("НаименованиеПолное", "Строка", partner.FullName);
            object1C.WriteProperty("ДокументУдостоверяющийЛичность", "Строка", partner.IDDoc);
            object1C.WriteProperty("КПП", "Строка", partner.KPP);
            object1C.WriteProperty("ЮрФизЛицо", Guides["PartnerType"], partner.PartnerKind);
            object1C.WriteProperty("Наименование", "Строка", partner.Name);
            object1C.WriteProperty("ПометкаУдаления", "Булево", partner.Deleted);
            object1C.WriteProperty("ОсновноеКонтактноеЛицо", "СправочникСсылка.КонтактныеЛица", "");
            // Contact and bank details have no property of their own here, so they are packed into
            // the comment as pipe-separated Key:value pairs, for example
            // |КонтактноеЛицо:X|Телефон:Y| and so on to ТипКонтрагента.
            var temp = "|";
            temp += String.Format("КонтактноеЛицо:{0}|", partner.ContactPerson);
            temp += String.Format("Телефон:{0}|", partner.Phone);
            temp += String.Format("Адрес:{0}|", partner.Address);
            temp += String.Format("Город:{0}|", partner.City);
            temp += String.Format("НомерСчета:{0}|", partner.AccountNumber);
            temp += String.Format("Банк:{0}|", partner.BankName);
            temp += String.Format("БИК:{0}|", partner.BIK);
            temp += String.Format("ТипКонтрагента:{0}|", partner.ContragentType);
            object1C.WriteProperty("Комментарий", "Строка", temp);
            object1C.WriteObjectEndElement();
            // A second partner with the same code replaces the earlier snippet through
            // DictionaryW.Add, which logs the duplicate first.
            DictPartners.Add(partner.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + partner.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Writes nothing to the file; it only fills DictVAT with the rate value names, keyed both
        /// by vatgroups ID and by the rate value. The final БезНДС entry with code 0 provides the
        /// key 0 that cash documents look up.
        /// </summary>
        private void SelectVATs()
        {
            DictVAT = new DictionaryW<string, string>();
            DictVAT.Add("", "");
            VAT item;
            DataSet dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code, Name, VATValue FROM vatgroups", "vatgroups");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                item = new VAT();
                item.Code = dataRow["ID"].ToString();
                item.Name = dataRow["Name"].ToString();
                item.VATValue = dataRow["VATValue"].ToString();
                WriteVAT(item);
            }
            // This fixed entry is added after all database rows, so the keys 0 exist even when
            // vatgroups is empty.
            item = new VAT();
            item.Code = "0";
            item.Name = "БезНДС";
            item.VATValue = "0";
            WriteVAT(item);
        }
        private void WriteVAT(VAT vat)
        {
            string vatName, temp;
            // The rate text chooses the name: 0 gives БезНДС, 10 gives НДС10, and any other text,
            // including 18 or 10.5, gives НДС18.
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

            // Keys are added only when absent, so the first row to claim a key keeps it. Items
            // look up DictVAT by their TaxGroup ID, while document lines look it up by the rate
            // value returned by GoodVAT.
            if (!DictVAT.TryGetValue(vat.Code, out temp))
                DictVAT.Add(vat.Code, vatName);
            if (!DictVAT.TryGetValue(vat.VATValue, out temp))
                DictVAT.Add(vat.VATValue, vatName);
        }
        /// <summary>
        /// Writes only goods that occur in an operation dated inside the export period, which are
        /// the goods the document lines written later can refer to.
        /// </summary>
        private void SelectItems()
        {
            DictItems = new DictionaryW<string, string>();
            DictItems.Add("", "");
            Item item;
            // The group key is ABS(GroupID) + 100000, the same shift SelectItemGroups applies to
            // group IDs.
            var dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code, Name, Name2, ABS(GroupID) + 100000 as GroupID, TaxGroup, Measure1, IsRecipe FROM goods WHERE ID IN (SELECT DISTINCT GoodID FROM Operations WHERE operations.Date BETWEEN '" + this.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + this.EndDate.ToString("yyyy-MM-dd 23:59:00") + "')", "goods");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                item = new Item();
                item.Code = this.Prefix + GetMyID(dataRow["ID"], dataRow["Code"]);
                item.FullName = dataRow["Name2"].ToString();
                item.IsGroup = "";
                // Any IsRecipe text other than 0 gives Собственный, and 0 gives ПокупныеИзделия.
                item.ItemType = dataRow["IsRecipe"].ToString() != "0" ? "Собственный" : "ПокупныеИзделия";
                // Measure1 is upper-cased here as in SelectMeasures, so the DictMeasures lookup in
                // WriteItem matches whatever case the goods row uses.
                item.MeasureCode = dataRow["Measure1"].ToString().ToUpper();
                item.Name = dataRow["Name"].ToString();
                item.NomenclatureGroup = "";
                item.Parent = this.Prefix + dataRow["GroupID"].ToString();
                // VATValue here holds the TaxGroup ID, which DictVAT also has as a key, not the
                // rate itself.
                item.VATValue = dataRow["TaxGroup"].ToString();
                // Every item gets the single country code written by SelectCountry.
                item.Country = this.Prefix + "1";
                item.CustomDeclarationNumber = "";
                item.IsService = "";
                this.WriteItem(item);
            }
        }

        /// <summary>
        /// The lookups into DictItemGroups, DictMeasures, DictCountry and DictVAT throw
        /// KeyNotFoundException when the referenced entry was not written, for example a TaxGroup
        /// with no vatgroups row.
        /// </summary>
        private void WriteItem(Item item)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["Nomenclature"], ExchangeRules[Guides["Nomenclature"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("ЭтоГруппа", "Булево", item.IsGroup);
            object1C.WritePropertyRaw("Родитель", Guides["Nomenclature"], DictItemGroups[item.Parent]);
            object1C.WriteProperty("Код", "Строка", item.Code);
            object1C.WriteLinkEndElement();
            object1C.WritePropertyRaw("БазоваяЕдиницаИзмерения", Guides["Measure"], DictMeasures[item.MeasureCode]);
            object1C.WritePropertyRaw("СтранаПроисхождения", Guides["Country"], DictCountry[item.Country]);
            object1C.WriteProperty("Услуга", "Булево", item.IsService);
            object1C.WriteProperty("НаименованиеПолное", "Строка", item.FullName);
            object1C.WriteProperty("НоменклатурнаяГруппа", Guides["NomenclatureGroups"], item.NomenclatureGroup);
            object1C.WriteProperty("Комментарий", "Строка", item.Comment);
            // СтавкаНДС is written as a plain value, the rate name from DictVAT, not as a raw
            // snippet.
            object1C.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[item.VATValue]);
            object1C.WriteProperty("НомерГТД", Guides["CustomDocument"], item.CustomDeclarationNumber);
            object1C.WriteProperty("Наименование", "Строка", item.FullName);
            object1C.WriteProperty("ПометкаУдаления", "Булево", item.Deleted);
            object1C.WriteObjectEndElement();
            DictItems.Add(item.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + item.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Writes every objects row as a Розничный warehouse that uses price type 1.
        /// </summary>
        private void SelectObjects()
        {
            DictObjects = new DictionaryW<string, string>();
            DictObjects.Add("", "");
            Object item;
            DataSet dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name, GroupID, Pricegroup FROM objects", "objects");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                item = new Object();
                item.Code = this.Prefix + GetMyID(dataRow["ID"], dataRow["Code"]);
                item.Name = dataRow["Name"].ToString();
                item.Type = "Розничный";
                item.PriceType = "1";
                this.WriteObject(item);
            }
        }

        /// <summary>
        /// IsGroup is never assigned here, so ЭтоГруппа is written empty. That is why the stored
        /// snippet also has the empty marker for ЭтоГруппа next to the code, matching the Ссылка
        /// written in the file.
        /// </summary>
        private void WriteObject(Object objecT)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["Object"], ExchangeRules[Guides["Object"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("ЭтоГруппа", "Булево", objecT.IsGroup);
            object1C.WriteProperty("Код", "Строка", objecT.Code);
            object1C.WriteLinkEndElement();
            object1C.WriteProperty("ВидСклада", Guides["ObjectType"], objecT.Type);
            object1C.WriteProperty("Комментарий", "Строка", objecT.Comment);
            object1C.WriteProperty("Наименование", "Строка", objecT.Name);
            object1C.WriteProperty("ПометкаУдаления", "Булево", objecT.Deleted);
            // The price type snippet is looked up by the literal code 1 set in SelectObjects.
            object1C.WritePropertyRaw("ТипЦенРозничнойТорговли", Guides["PriceType"], DictPriceType[objecT.PriceType]);
            object1C.WriteObjectEndElement();
            DictObjects.Add(objecT.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Пусто/></Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + objecT.Code + "</Значение></Свойство></Ссылка>");
        }
        /// <summary>
        /// Writes one measure per distinct Measure1 text across all goods, upper-cased. DISTINCT is
        /// applied before ToUpper, so kg and KG both become KG; both objects are written, and the
        /// second snippet replaces the first in DictMeasures after a duplicate log.
        /// </summary>
        private void SelectMeasures()
        {
            DictMeasures = new DictionaryW<string, string>();
            DictMeasures.Add("", "");
            Measure item;
            DataSet dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Measure1 FROM goods", "goods");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                item = new Measure();
                item.Code = dataRow["Measure1"].ToString().ToUpper();
                item.Name = dataRow["Measure1"].ToString().ToUpper();
                item.FullName = dataRow["Measure1"].ToString().ToUpper();
                item.Deleted = "";
                this.WriteMeasure(item);
            }
        }
        private void WriteMeasure(Measure measure)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["Measure"], ExchangeRules[Guides["Measure"]]);
            // The code is wrapped in its own Ссылка. An empty Measure1 gives an empty code,
            // WriteProperty then writes no Ссылка at all, and the snippet for the empty key
            // replaces the initial empty entry.
            object1C.WriteProperty("Код", "Строка", measure.Code, LinkNumber.ToString());
            object1C.WriteProperty("Наименование", "Строка", measure.Name);
            object1C.WriteProperty("ПометкаУдаления", "Булево", measure.Deleted);
            object1C.WriteProperty("НаименованиеПолное", "Строка", measure.FullName);
            object1C.WriteObjectEndElement();
            DictMeasures.Add(measure.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + measure.Code + "</Значение></Свойство></Ссылка>");
        }
        /// <summary>
        /// Item groups come first, then partner groups; both must be written before SelectItems and
        /// SelectPartners look them up.
        /// </summary>
        private void SelectGroups()
        {
            SelectItemGroups();
            SelectPartnerGroups();
        }

        /// <summary>
        /// Group codes form a hierarchy in steps of three characters, so ParentCode maps 001002 to
        /// 001 and 001 to no parent. codesDict maps every code to its export key, Prefix + (ID +
        /// 100000), before any group is written.
        /// </summary>
        private void SelectItemGroups()
        {
            DictItemGroups = new DictionaryW<string, string>();
            DictItemGroups.Add("", "");
            Group item;
            // ORDER BY Code writes a parent before its children, because a parent's code is a
            // prefix of the child's and sorts first; WriteItemGroup needs the parent to be in
            // DictItemGroups already.
            string str = "SELECT ID+100000 AS ID,Name,Code FROM goodsgroups ORDER BY CODE ASC";
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(str, "goodsgroups");
            var codesDict = new Dictionary<string, string>();
            codesDict.Add("", "");
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                // codesDict is a plain Dictionary, so a duplicate Code makes Add throw
                // ArgumentException.
                codesDict.Add(dataRow["Code"].ToString(), this.Prefix + dataRow["ID"].ToString());
            }
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                item = new Group();
                item.Code = this.Prefix + dataRow["ID"].ToString();
                item.Name = dataRow["Name"].ToString();
                item.IsGroup = "true";
                // A group whose parent code is missing from goodsgroups makes this lookup throw
                // KeyNotFoundException.
                item.Parent = codesDict[ParentCode(dataRow["Code"].ToString())];
                WriteItemGroup(item);
            }
        }
        /// <summary>
        /// The stored snippet nests the parent's snippet, so a reference to a deep group carries
        /// its whole chain of parents. For example, group 001002 embeds the snippet of 001, whose
        /// Родитель is the empty marker.
        /// </summary>
        private void WriteItemGroup(Group group)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["Nomenclature"], ExchangeRules[Guides["Nomenclature"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("ЭтоГруппа", "Булево", group.IsGroup);
            var parentGroup = "";
            // A root group's parent key is empty and maps to an empty value, so WritePropertyRaw
            // writes the empty marker.
            object1C.WritePropertyRaw("Родитель", Guides["Nomenclature"], DictItemGroups[group.Parent]);
            object1C.WriteProperty("Код", "Строка", group.Code);
            object1C.WriteLinkEndElement();
            object1C.WriteProperty("Наименование", "Строка", group.Name);
            object1C.WriteProperty("ПометкаУдаления", "Булево", group.Deleted);
            object1C.WriteObjectEndElement();
            // An empty parent value is replaced by the empty marker, so the nested Родитель in the
            // snippet stays well-formed.
            parentGroup = DictItemGroups[group.Parent];
            if (String.IsNullOrEmpty(parentGroup))
            {
                parentGroup = "<Пусто/>";
            }
            // The group snippet carries ЭтоГруппа, Родитель and Код, the same three properties
            // written inside the Ссылка above.
            DictItemGroups.Add(group.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Значение>" + group.IsGroup + "</Значение></Свойство><Свойство Имя=\"Родитель\" Тип=\"СправочникСсылка.Номенклатура\">" + parentGroup + "</Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + group.Code + "</Значение></Свойство></Ссылка>");
        }
        /// <summary>
        /// используется только для выборки группы товаров в одну строку
        /// </summary>
        private void ExportGroups()
        {
            // For each goods row, builds a line "ID;path" where path is the chain of group names
            // from the root down to the good's group, joined by semicolons, and writes the lines
            // to a fixed text file. The path is resolved by walking ParentCode with one query per
            // level.
            var resultList = new List<string>();
            var resultDict = new Dictionary<int, string>();
            DataSet dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goodsgroups.ID,goodsgroups.Name,goodsgroups.Code FROM goodsgroups", "goodsgroups");
            foreach (DataRow row in dataSet.Tables[0].Rows)
            {
                var temp = row["Name"].ToString();
                var temp1 = row["Code"].ToString();

                // Example: a group with code 001002003 named C, under B (001002) and A (001),
                // yields the path A;B;C.
                while (!String.IsNullOrEmpty(ParentCode(temp1)))
                {
                    var ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Name FROM goodsgroups where Code = ?", "goodsgroups", ParentCode(temp1));
                    temp = ds.Tables[0].Rows[0]["Name"].ToString() + ";" + temp;
                    temp1 = ParentCode(temp1);
                }
                resultList.Add(row["ID"].ToString() + ";" + temp);
                // resultDict is keyed by the plain group ID, so the same path is found whatever
                // the sign of a good's GroupID.
                resultDict.Add(Convert.ToInt32(row["ID"]), temp);
            }
            dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goods.ID,goods.GroupID FROM goods", "goodsgroups");
            resultList.Clear();
            foreach (DataRow row in dataSet.Tables[0].Rows)
            {
                // The goods GroupID is taken by absolute value, so a negative GroupID maps to the
                // same group path.
                string tempSring = resultDict[Math.Abs(Convert.ToInt32(row["GroupID"]))];
                resultList.Add(row["ID"].ToString() + ";" + tempSring);
            }

            using (TextWriter tw = File.CreateText("c:\\groups.txt"))
            {
                foreach (var item in resultList)
                {
                    var temp = item;
                    tw.WriteLine(temp);
                }
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// Follows the same scheme as SelectItemGroups on partnersgroups. The group keys Prefix +
        /// (ID + 100000) match the Parent that SelectPartners builds.
        /// </summary>
        private void SelectPartnerGroups()
        {
            DictPartnerGroups = new DictionaryW<string, string>();
            DictPartnerGroups.Add("", "");
            Group item;
            // ORDER BY Code writes parents before children, as in SelectItemGroups.
            var dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID+100000 AS ID,Name,Code FROM partnersgroups ORDER BY CODE ASC", "goodsgroups");
            var codesDict = new Dictionary<string, string>();
            codesDict.Add("", "");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                codesDict.Add(dataRow["Code"].ToString(), this.Prefix + dataRow["ID"].ToString());
            }
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                item = new Group();
                item.Code = this.Prefix + dataRow["ID"].ToString();
                item.Name = dataRow["Name"].ToString();
                item.IsGroup = "true";
                item.Parent = codesDict[ParentCode(dataRow["Code"].ToString())];
                this.WritePartnerGroup(item);
            }
        }

        /// <summary>
        /// Partner groups are written as objects of the same type as partners, with ЭтоГруппа set,
        /// and their parent is embedded from DictPartnerGroups.
        /// </summary>
        private void WritePartnerGroup(Group group)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["Partner"], ExchangeRules[Guides["Partner"]]);
            object1C.WriteLinkStartElement(LinkNumber.ToString());
            object1C.WriteProperty("ЭтоГруппа", "Булево", group.IsGroup);
            object1C.WritePropertyRaw("Родитель", Guides["Partner"], DictPartnerGroups[group.Parent]);
            object1C.WriteProperty("Код", "Строка", group.Code);
            object1C.WriteLinkEndElement();
            object1C.WriteProperty("Наименование", "Строка", group.Name);
            object1C.WriteProperty("ПометкаУдаления", "Булево", group.Deleted);
            object1C.WriteObjectEndElement();
            var value = DictPartnerGroups[group.Parent];
            if (String.IsNullOrEmpty(value))
            {
                value = "<Пусто/>";
            }
            // The Родитель type in the snippet comes from Guides, so it follows a remapped partner
            // type.
            DictPartnerGroups.Add(group.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Значение>" + group.IsGroup + "</Значение></Свойство><Свойство Имя=\"Родитель\" Тип=\"" + Guides["Partner"] + "\">" + value + "</Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + group.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Writes every non-deleted currency and keys it in DictCurrency by Prefix + ID. Documents
        /// always use Prefix + 1, so the currency with ID 1 must exist and be non-deleted, or every
        /// document lookup of it throws.
        /// </summary>
        private void SelectCurrencies()
        {
            DictCurrency = new DictionaryW<string, string>();
            DictCurrency.Add("", "");
            Currency item;
            var dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Currency,Description,ExchangeRate FROM currencies WHERE Deleted = 0", "currencies");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                item = new Currency();
                // Code starts as the prefixed database ID; WriteCurrency keeps it as the map key.
                item.Code = this.Prefix + dataRow["ID"].ToString();
                item.Name = dataRow["Currency"].ToString();
                item.FullName = dataRow["Description"].ToString();
                this.WriteCurrency(item);
            }
        }

        private void WriteCurrency(Currency currency)
        {
            XMLObject object1C = new XMLObject(__xmlWriter);
            object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), Guides["Currency"], ExchangeRules[Guides["Currency"]]);
            // AltCode keeps the database key before Code is replaced by a classifier code. For
            // example, RUB with ID 1 is written with Код 643 but stored under Prefix + 1.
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
            // The classifier code is wrapped in its own Ссылка through the ordinal argument.
            object1C.WriteProperty("Код", "Строка", currency.Code, LinkNumber.ToString());
            object1C.WriteProperty("Наименование", "Строка", currency.Name);
            object1C.WriteProperty("ПометкаУдаления", "Булево", currency.Deleted);
            object1C.WriteProperty("НаименованиеПолное", "Строка", currency.FullName);
            object1C.WriteObjectEndElement();
            // The snippet holds the written code, 643 or 840 for the two named currencies, while
            // the key stays the database form.
            DictCurrency.Add(currency.AltCode, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + currency.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Codes of up to three characters are roots and have an empty parent; longer codes lose
        /// their last three characters, for example 001002 gives 001 and 0010023 gives 0010.
        /// </summary>
        private string ParentCode(string code)
        {
            if (code.Length <= 3)
                return "";
            else return code.Substring(0, code.Length - 3);
        }

        /// <summary>
        /// Selects and writes every document for the period, in this order: goods operations,
        /// point-of-sale documents per ECRID when CDR is on, payments, cash-book entries,
        /// production, received invoices and issued invoices. Invoices come last because they embed
        /// the DictOperations snippets of the documents they are based on.
        /// </summary>
        private void SelectOperations()
        {
            DictOperations = new DictionaryW<string, string>();
            DictOperations.Add("", "");
            DataSet ds;
            string str = "";
            // With CDR, sales and refunds whose Acct occurs in ecrreceipts are left out here,
            // because the point-of-sale branch below groups them. The other operation types are
            // taken as in the plain query, and both queries count only rows with a positive
            // PartnerID and ObjectID.
            if (CDR)
            {
                str = "SELECT DISTINCT Acct, OperType, UserID, [Date], PartnerID FROM operations WHERE (operations.OperType IN (" + (int)MIOperation.Purchase
                    + ", " + (int)MIOperation.StockTaking + ", " + (int)MIOperation.Transfer + ", " + (int)MIOperation.Waste + ", " + (int)MIOperation.WriteOff
                    + ") AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00")
                    + "'  AND PartnerID > 0 AND ObjectID > 0) OR (operations.OperType = " + (int)MIOperation.Sale
                    + " AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts)"
                    + " AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00")
                    + "'  AND PartnerID > 0 AND ObjectID > 0) OR (operations.OperType = " + (int)MIOperation.Refund
                    + " AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts)"
                    + " AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00")
                    + "'  AND PartnerID > 0 AND ObjectID > 0)";

            }
            else str = "SELECT DISTINCT Acct, OperType, UserID, [Date], PartnerID FROM operations WHERE (operations.OperType IN (" +
                        (int)MIOperation.Purchase + ", " + (int)MIOperation.Sale + ", " + (int)MIOperation.StockTaking + ", " + (int)MIOperation.Transfer + ", " + (int)MIOperation.Waste + ", "
                        + (int)MIOperation.WriteOff + ", " + (int)MIOperation.Refund + ") AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00")
                        + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "') AND PartnerID > 0 AND ObjectID > 0";
            // DataProcessing turns each distinct Acct and OperType pair into one document.
            ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(str, "operations");
            DataProcessing(ds);

            if (CDR)
            {
                // Each distinct ECRID with receipts of ReceiptType 6 in the period is processed
                // separately.
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ECRID from ecrreceipts WHERE ReceiptType = 6 AND ReceiptDate BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'", "ecrreceipts");
                List<string> list = new List<string>();
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    list.Add(dr["ECRID"].ToString());
                }

                foreach (var item in list)
                {
                    // The IDs of that ECRID's type-6 receipts in the period, in ID order, become
                    // interval boundaries. Slot 0 is a placeholder filled below.
                    ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID from ecrreceipts WHERE ECRID = ? AND ReceiptType = 6 AND ReceiptDate BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "' ORDER BY ID", "ecrreceipts", item);
                    List<string> receipts = new List<string>();
                    receipts.Add("0");
                    foreach (DataRow dr in ds.Tables[0].Rows)
                    {
                        receipts.Add(dr["ID"].ToString());
                    }
                    if (receipts.Count == 1) return;
                    // receipts[0] becomes the largest type-6 receipt ID of this ECRID below the
                    // first boundary in the period, or 0 when the query gives no number, so the
                    // first interval also starts at a boundary. Example: an earlier boundary of 40
                    // and period boundaries 55 and 70 give the intervals 40 to 55 and 55 to 70.
                    object o = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MAX(ID) from ecrreceipts WHERE ECRID = ? AND ReceiptType = 6 AND ID < " + receipts[1], item);
                    int tempI = 0;
                    Int32.TryParse(o.ToString(), out tempI);
                    receipts[0] = tempI.ToString();
                    // Each interval between consecutive boundaries, exclusive at both ends,
                    // becomes one point-of-sale document made of the sales and refunds whose
                    // receipts fall inside it.
                    for (int i = 0; i < receipts.Count - 1; i++)
                    {
                        str = "SELECT DISTINCT a.Acct, a.OperType, a.UserID, a.PartnerID, a.[Date] FROM operations AS a, ecrreceipts AS b"
                        + " WHERE a.Acct=b.Acct AND a.OperType=b.OperType AND a.OperType IN (" + (int)MIOperation.Sale + "," + (int)MIOperation.Refund
                        + ") AND b.ECRID = ? AND b.ID > " + receipts[i] + " AND b.ID < " + receipts[i + 1] + " AND a.PartnerID > 0 AND a.ObjectID > 0 ORDER BY a.PartnerID Desc";
                        // The msAccess variant differs only in writing a.Date without square
                        // brackets.
                        if (JalreTia.GlobalData.WHPro.dbApp.DatabaseType == Telbebex.Data.Database.DatabaseTypes.msAccess)
                            str = "SELECT DISTINCT a.Acct, a.OperType, a.UserID, a.PartnerID, a.Date FROM operations AS a, ecrreceipts AS b"
                            + " WHERE a.Acct=b.Acct AND a.OperType=b.OperType AND a.OperType IN (" + (int)MIOperation.Sale + "," + (int)MIOperation.Refund
                            + ") AND b.ECRID = ? AND b.ID > " + receipts[i] + " AND b.ID < " + receipts[i + 1] + " AND a.PartnerID > 0 AND a.ObjectID > 0 ORDER BY a.PartnerID Desc";
                        ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(str, "operations", item);
                        DataProcessingPointOfSale(ds, item);
                    }
                }
            }
            // With CDR, payments of sales and refunds that went through ecrreceipts are left out;
            // the point-of-sale branch of WriteDocument writes a cash order of its own after each
            // such document. Without CDR, every payment with Mode 1 and a non-zero amount in the
            // period is taken.
            if (CDR)
                str = "SELECT ID, [Date], OperType, Sign, PartnerID, Qtty AS [Sum], UserID, UserRealtime, ObjectID, " +
                        "[Type], TransactionNumber, EndDate from payments WHERE [Mode] = 1 AND Qtty <> 0 " +
                        "AND ((OperType IN (" + (int)MIOperation.Purchase + "," + (int)MIOperation.StockTaking + "," + (int)MIOperation.Transfer + "," + (int)MIOperation.Waste + "," + (int)MIOperation.WriteOff + ")) OR " +
                       " (OperType = " + (int)MIOperation.Sale + " AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts)) OR " +
                       " (OperType = " + (int)MIOperation.Refund + " AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts))) " +
                       "AND [Date] BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'";
            else
                str = "SELECT ID, [Date], OperType, Sign, PartnerID, Qtty AS [Sum], UserID, UserRealtime, ObjectID, " +
                        "[Type], TransactionNumber, EndDate  from payments WHERE [Mode] = 1 AND Qtty <> 0 " +
                        "AND [Date] BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'";
            ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(str, "payments");
            DataProcessingPayments(ds);
            // Cash-book, production and invoice documents are read only when their localized names
            // occur in DocumentTypesList; the earlier types are read anyway and filtered later in
            // WriteDocument.
            if (DocumentTypesList.Contains(LocaleString("CashRegister")))
            {
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, [Date], [Desc] as Description,OperType,Sign,Profit,UserID,UserRealtime,ObjectID from cashbook WHERE [Date] BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'", "cashbook");
                DataProcessingCashBook(ds);
            }

            if (DocumentTypesList.Contains(LocaleString("Production")))
            {
                // Production2 header rows carry the produced good and its quantity;
                // DataProcessingProduction reads the component lines separately.
                str = "SELECT DISTINCT Acct, OperType,UserRealtime, [Date], GoodID, Qtty, ObjectID, Note, UserID  "
                    + "FROM operations WHERE (operations.OperType IN (" + (int)MIOperation.Production2
                    + ") AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "')";
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(str, "operations");
                DataProcessingProduction(ds);
                // ComplexProduction2 rows also select ID, which DataProcessingComplexProduction
                // uses to give each produced good its own document number.
                str = "SELECT DISTINCT Acct, OperType,UserRealtime, [Date], GoodID, Qtty, ObjectID, Note, UserID, [ID]  "
                    + "FROM operations WHERE (operations.OperType IN (" + (int)MIOperation.ComplexProduction2
                    + ") AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "')";
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(str, "operations");
                DataProcessingComplexProduction(ds);
            }

            if (DocumentTypesList.Contains(LocaleString("ReceivedInvoices")))
            {
                // Invoices are selected by InvoiceDate with bound parameters, and DISTINCT leaves
                // one row per invoice number. The subquery supplies a UserID from the invoice's
                // operations, which RegistrationFirm needs.
                str = "SELECT DISTINCT a.InvoiceNumber,(SELECT TOP 1 UserID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS UserID"
                    + " FROM documents a WHERE a.OperType = " + (int)MIOperation.Purchase + " AND a.InvoiceDate BETWEEN ? AND ?";
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(str, "documents", StartDate, EndDate);
                DataProcessingReceivedInvoices(ds);
            }

            if (DocumentTypesList.Contains(LocaleString("IssuedInvoices")))
            {
                str = "SELECT DISTINCT a.InvoiceNumber,(SELECT TOP 1 UserID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS UserID"
                    + " FROM documents a WHERE a.OperType = " + (int)MIOperation.Sale + " AND a.InvoiceDate BETWEEN ? AND ?";
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(str, "documents", StartDate, EndDate);
                DataProcessingIssuedInvoices(ds);
            }
        }

        /// <summary>
        /// Resolves the firm for a row from its UserID. It uses the per-user configkey49 value when
        /// that parses as an integer and names an existing registration; otherwise the registration
        /// with IsDefault = -1; otherwise the first registration row. It returns GetMyID of the
        /// chosen row, without prefix.
        /// </summary>
        private string RegistrationFirm(DataRow dataRow)
        {
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Value AS Wanted FROM configuration WHERE [Key] = 'configkey49' AND UserID = ?", "configuration", dataRow["UserID"]);
            int firmID;
            // A missing configuration row or a non-integer value goes straight to the IsDefault =
            // -1 query.
            if (ds.Tables[0].Rows.Count < 1 || !Int32.TryParse(ds.Tables[0].Rows[0]["Wanted"].ToString(), out firmID))
            {
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
            }
            else
            {
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE ID = ?", "registration", firmID);
            }
            // Also covers a configured firm ID with no registration row.
            if (ds.Tables[0].Rows.Count < 1)
            {
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
            }
            if (ds.Tables[0].Rows.Count < 1)
            {
                ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration", "registration");
            }
            // With no registration rows at all, Rows[0] throws here.
            return GetMyID(ds.Tables[0].Rows[0]["Wanted"], ds.Tables[0].Rows[0]["Code"]);
        }

        /// <summary>
        /// Type 1 becomes MoneyIn or MoneyOut and every other type becomes MoneyInBank or
        /// MoneyOutBank; Sign 1 picks the incoming variant, so Type 3 with Sign -1 gives
        /// MoneyOutBank. The payment type's name comes back through description, and a Type with no
        /// paymenttypes row makes Rows[0] throw.
        /// </summary>
        private MIOperation GetPaymentDocType(DataRow dataRow, out string description)
        {
            MIOperation docType;
            DataSet dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Name, PaymentMethod FROM paymenttypes WHERE ID = " + dataRow["Type"], "paymenttypes");
            description = dataSet.Tables[0].Rows[0]["Name"].ToString();
            // Sign is compared with 1 only; every other sign gives the outgoing variant.
            switch (Convert.ToInt32(dataRow["Type"]))
            {
                case 1:
                    docType = (Convert.ToInt32(dataRow["Sign"]) == 1 ? MIOperation.MoneyIn : MIOperation.MoneyOut);
                    break;
                default:
                    docType = (Convert.ToInt32(dataRow["Sign"]) == 1 ? MIOperation.MoneyInBank : MIOperation.MoneyOutBank);
                    break;
            }
            return docType;
        }

        /// <summary>
        /// Writes one document per payment row, with the amount taken from the Sum alias of Qtty.
        /// </summary>
        private void DataProcessingPayments(DataSet ds)
        {
            Document doc;
            MIOperation docType;
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                doc = new Document();
                doc.Items = new List<DocumentItem>();
                // doc is a local struct variable, so its Comments field can be passed as an out
                // argument and filled in place.
                docType = this.GetPaymentDocType(dataRow, out doc.Comments);
                int id = Convert.ToInt32(dataRow["ID"]);
                // The number is Prefix, the operation type as two digits and the ID as six digits.
                // Example: ID 123 with an operation whose integer value is 7 gives Prefix +
                // 07000123; IDs above 999999 simply make the number longer.
                doc.Number = this.Prefix + ((int)docType).ToString("00") + id.ToString("000000");
                doc.Firm = this.Prefix + this.RegistrationFirm(dataRow);
                // The day comes from Date and the time of day from UserRealTime, joined in the
                // form yyyy-MM-ddTHH:mm:ss.
                doc.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                doc.Comments += " " + dataRow["TransactionNumber"].ToString();
                // GetMyPartnerID returns 1 for text that is not an integer, so a payment without a
                // usable partner refers to the partner code Prefix + 1.
                doc.Consignee = this.Prefix + this.GetMyPartnerID(dataRow["PartnerID"].ToString());
                doc.Contract = "";
                doc.ObjectID = this.Prefix + this.GetMyObjectID(dataRow["ObjectID"].ToString());
                doc.OutgoingOperationType = "11";
                doc.PartnerID = this.Prefix + this.GetMyPartnerID(dataRow["PartnerID"].ToString());
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = docType;
                doc.Currency = this.Prefix + "1";
                doc.Sum = dataRow["Sum"].ToString();
                // The contract is built after PartnerID, Firm and Currency are set, because its
                // snippet embeds their DictPartners, DictFirm and DictCurrency entries.
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);
                WriteDocument(doc);
            }
        }

        /// <summary>
        /// Writes cash orders for cash-book entries that IsReceipt does not link to a partner name
        /// or to a ten-digit operation number. Sign 1 gives MoneyIn and any other sign MoneyOut,
        /// and the amount is Profit.
        /// </summary>
        private void DataProcessingCashBook(DataSet ds)
        {
            String[] fields;
            Document doc;
            MIOperation docType; int id;
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                // fields is filled by IsReceipt and read below for the partner.
                if (IsReceipt(dataRow, out fields))
                    continue;
                doc = new Document();
                doc.Items = new List<DocumentItem>();
                int sign = Convert.ToInt32(dataRow["Sign"]);
                // Like the payments, the number is Prefix, the two-digit type and the six-digit
                // ID.
                docType = (sign == 1 ? MIOperation.MoneyIn : MIOperation.MoneyOut);

                id = Convert.ToInt32(dataRow["ID"]);
                doc.Number = this.Prefix + ((int)docType).ToString("00")
                    + id.ToString("000000");
                doc.Firm = this.Prefix + this.RegistrationFirm(dataRow);
                doc.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd")
                    + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                doc.Comments = dataRow["Description"].ToString();
                doc.Consignee = this.Prefix + this.GetMyPartnerID(fields[2]);
                doc.Contract = "";
                doc.ObjectID = this.Prefix + this.GetMyObjectID(dataRow["ObjectID"].ToString());
                doc.OutgoingOperationType = "11";
                // An empty fields[2] gives the partner code Prefix + 1, the same code
                // GetMyPartnerID returns for text that is not an integer.
                doc.PartnerID = String.IsNullOrEmpty(fields[2]) ? this.Prefix + "1" : this.Prefix + this.GetMyPartnerID(fields[2]);
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = docType;
                doc.Currency = this.Prefix + "1";
                doc.Sum = dataRow["Profit"].ToString();

                doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);
                WriteDocument(doc);
            }

        }

        /// <summary>
        /// Returns true, so the entry is skipped, when the text after the first comma of
        /// Description equals some partner's Company, or when a space-separated word reduces to ten
        /// digits that parse as an Int32 and match an operation Acct. A ten-digit word with no
        /// matching operation is kept in partialKey[1].
        /// </summary>
        private bool IsReceipt(DataRow dataRow, out String[] partialKey)
        {
            partialKey = new String[3];
            try
            {
                Application.DoEvents();
                int acct;
                string dispString;
                String description = dataRow["Description"].ToString();
                // Only the second comma-separated part is compared, trimmed, and only when it is
                // not empty.
                if (!String.IsNullOrEmpty(description.Split(',').Length > 1 ? description.Split(',')[1].Trim() : ""))
                {
                    var dataSet = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Company = ?", "partners", description.Split(',')[1].Trim());
                    if (dataSet.Tables[0].Rows.Count > 0) return true;
                }
                string[] sArray;
                sArray = description.Split(' ');
                for (int i = 0; i < sArray.Length; i++)
                {
                    acct = 0;
                    // The word reduced by DigitsOnly must be exactly ten characters long and parse
                    // as an Int32. Int32 stops at 2147483647, so larger ten-digit values fail
                    // TryParse and are passed over.
                    dispString = JalreTia.GlobalData.DigitsOnly(sArray[i]);
                    if (!String.IsNullOrEmpty(dispString) && Int32.TryParse(dispString, out acct) && dispString.Length == 10)
                    {
                        object o = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM operations WHERE Acct = ?", acct);
                        if (o != null) return true;
                        partialKey[1] = sArray[i];
                    }
                }

                // A kept ten-digit word also counts as a receipt. When no such word was kept,
                // partialKey[1] is null, this line throws, and the catch returns false.
                if (partialKey[1].Length == 10) return true;

            }
            catch (Exception e)
            {
                return false;
            }
            return false;
        }

        /// <summary>
        /// Turns each distinct Acct and OperType pair into one document whose lines are all
        /// operations rows of that pair. Prices and VAT are taken from the In or Out columns
        /// according to the sign GetOperationSign reports, header sums are the totals of the
        /// rounded line values, and a document with no lines is not written.
        /// </summary>
        private void DataProcessing(DataSet ds)
        {
            double Sum, SumIn, SumOut;
            MIOperation operType;
            int acct;
            DateTime dDate;
            Document doc;
            WarehouseProOperation baseOperation;
            int sign;
            string priceType;
            string vatType;
            DataTable dataTable;

            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                Sum = 0; SumIn = 0; SumOut = 0;
                // The unboxing cast needs OperType to come back from the database boxed as the
                // enum's underlying integer type.
                operType = (MIOperation)dataRow["OperType"];
                acct = Convert.ToInt32(dataRow["Acct"]);
                // The time of day comes from the first UserRealTime of the pair; the pair was just
                // selected from operations, so a row exists.
                dDate = (DateTime)JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?",
                    dataRow["Acct"], dataRow["OperType"]);
                // Header modifiers are evaluated before the document is built, so WriteDocument
                // can find their values by the same document number.
                ModifierExpression(operType, acct);
                doc = new Document();
                // A new SaleOperation is made for each row and used only through baseOperation to
                // read the sign and load this pair, whatever its type.
                baseOperation = new SaleOperation(JalreTia.GlobalData.WHPro);
                sign = baseOperation.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)operType, acct);
                // Sign 1 takes PriceIn as the line price, and any other sign takes PriceOut.
                priceType = sign == 1 ? "PriceIn" : "PriceOut";
                vatType = sign == 1 ? "VATIn" : "VATOut";
                baseOperation.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)operType, acct);
                doc.Items = new List<DocumentItem>();
                // Example: Acct 4567 with an operation whose integer value is 2 gives the number
                // Prefix + 02004567.
                doc.Number = this.Prefix + ((int)operType).ToString("00") + acct.ToString("000000");
                doc.Firm = this.Prefix + this.RegistrationFirm(dataRow);
                doc.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + dDate.ToString("THH:mm:ss");
                // Note and ObjectID come from the operation loaded above, so the load has to come
                // before these reads.
                doc.Comments = baseOperation.Note;
                doc.Contract = "";
                doc.ObjectID = this.Prefix + this.GetMyObjectID(baseOperation.baseOperation.ObjectID.ToString());
                doc.OutgoingOperationType = "11";
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = operType;
                doc.Currency = this.Prefix + "1";
                // A transfer has no partner. The receiving object is looked up from the Transfer2
                // row with the same Acct and stored in both Consignee and PartnerID; WriteDocument
                // reads PartnerID as the receiving warehouse, and no contract is built.
                if (operType == MIOperation.Transfer || operType == MIOperation.Transfer2)
                {
                    object objectTo = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ObjectID FROM Operations WHERE Acct = ? AND OperType = " + (int)MIOperation.Transfer2, Convert.ToInt32(dataRow["Acct"]));
                    doc.Consignee = this.Prefix + this.GetMyObjectID(objectTo.ToString());
                    doc.PartnerID = this.Prefix + this.GetMyObjectID(objectTo.ToString());
                }
                else
                {
                    doc.Consignee = this.Prefix + this.GetMyPartnerID(dataRow["PartnerID"].ToString());
                    doc.PartnerID = this.Prefix + this.GetMyPartnerID(dataRow["PartnerID"].ToString());
                    doc.Contract = GetContract(doc.PartnerID, doc.Firm, operType, doc.Currency);
                }
                // SrcDocID is read so that a stock-taking can split its lines into the two kinds
                // WriteDocument pairs up.
                dataTable = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, SrcDocID FROM operations a WHERE OperType = " + (int)operType + " AND Acct = " + acct, "operations").Tables[0];
                foreach (DataRow row in dataTable.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.SourceDocId = row["SrcDocID"].ToString();
                    item.Code = this.Prefix + this.GetMyGoodID(row["GoodID"].ToString());
                    item.CustomDeclaration = "";
                    // Values are rounded to four places as text, and sums are computed from those
                    // rounded texts; a price of 1.23456 and a quantity of 2 give 1.2346 and
                    // 2.4692. Formatting and parsing both use the current culture, so the round
                    // trip holds.
                    item.Price = Convert.ToDouble(row[priceType].ToString()).ToString("0.0000");
                    item.PriceIn = Convert.ToDouble(row["PriceIn"].ToString()).ToString("0.0000");
                    item.PriceOut = Convert.ToDouble(row["PriceOut"].ToString()).ToString("0.0000");
                    item.Qtty = Convert.ToDouble(row["Quantity"].ToString()).ToString("0.0000");
                    item.Sum = (Convert.ToDouble(item.Price) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.SumIn = (Convert.ToDouble(item.PriceIn) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.SumOut = (Convert.ToDouble(item.PriceOut) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.VAT = GoodVAT(row["GoodID"].ToString());
                    // The stored VAT value is multiplied by the line quantity.
                    item.VATIn = (Convert.ToDouble(row["VATIn"].ToString()) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.VATOut = (Convert.ToDouble(row["VATOut"].ToString()) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    doc.Items.Add(item);
                    Sum += Convert.ToDouble(item.Sum);
                    SumIn += Convert.ToDouble(item.SumIn);
                    SumOut += Convert.ToDouble(item.SumOut);
                    // Row modifiers are keyed by document number plus item code, so two lines of
                    // the same good in one document share one value.
                    ModifierExpressionItem(operType, acct, Convert.ToInt32(row["GoodID"]), item.Code);
                }
                // Header totals are sums of the already rounded line values, rounded again to four
                // places.
                doc.Sum = Math.Round(Sum, 4).ToString("0.0000");
                doc.SumIn = Math.Round(SumIn, 4).ToString("0.0000");
                doc.SumOut = Math.Round(SumOut, 4).ToString("0.0000");
                // A pair whose lines all vanished produces no document and no DictOperations
                // entry.
                if (doc.Items.Count > 0)
                    WriteDocument(doc);
            }
        }

        /// <summary>
        /// Returns the rate value of the good's VAT group as text, or 0 when the good has no
        /// matching group. Document lines use this value as their DictVAT key.
        /// </summary>
        private string GoodVAT(string goodID)
        {
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT VATValue FROM goods, vatgroups WHERE goods.TaxGroup = vatgroups.ID AND goods.ID = " + goodID, "goods");
            if (ds.Tables[0].Rows.Count > 0)
                return ds.Tables[0].Rows[0]["VATValue"].ToString();
            else return "0";
        }

        /// <summary>
        /// Gathers every sale and refund in one receipt interval into a single PointOfSale
        /// document. One Document value is reused for all rows, so the header fields end up as
        /// those of the last row, while lines and running sums accumulate across rows.
        /// </summary>
        private void DataProcessingPointOfSale(DataSet ds, string ECRID)
        {
            double Sum = 0, SumIn = 0, SumOut = 0;
            MIOperation operType;
            int acct;
            DateTime dDate;
            String description;
            Document doc;
            // The document is created once, outside the loop, so that its Items list collects the
            // lines of every row.
            doc = new Document();
            doc.Items = new List<DocumentItem>();
            WarehouseProOperation baseOperation;
            int sign;
            string priceType;
            string vatType;

            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                operType = (MIOperation)dataRow["OperType"];
                acct = Convert.ToInt32(dataRow["Acct"]);
                dDate = (DateTime)JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?",
                    dataRow["Acct"], dataRow["OperType"]);
                baseOperation = new SaleOperation(JalreTia.GlobalData.WHPro);
                sign = baseOperation.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)operType, acct);
                priceType = sign == 1 ? "PriceIn" : "PriceOut";
                vatType = sign == 1 ? "VATIn" : "VATOut";
                // After the price column has been chosen, sign is reused as a quantity factor: +1
                // for Sale and -1 for anything else. A refund of 2 at 5.0000 thus gives quantity
                // -2.0000 and sum -10.0000, lowering the document totals.
                sign = operType == MIOperation.Sale ? 1 : -1;
                baseOperation.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)operType, acct);
                doc.PartnerID = this.Prefix + baseOperation.baseOperation.PartnerID.ToString();
                doc.Number = this.Prefix + ((int)operType).ToString("00") + acct.ToString("000000");
                doc.Firm = this.Prefix + this.RegistrationFirm(dataRow);
                doc.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + dDate.ToString("THH:mm:ss");
                doc.Comments = "ECR ID: " + ECRID;
                doc.Consignee = this.Prefix + this.GetMyPartnerID(baseOperation.baseOperation.PartnerID.ToString());
                doc.Contract = "";
                doc.ObjectID = this.Prefix + this.GetMyObjectID(baseOperation.baseOperation.ObjectID.ToString());
                doc.OutgoingOperationType = "11";
                doc.PartnerID = this.Prefix + this.GetMyPartnerID(baseOperation.baseOperation.PartnerID.ToString());
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = MIOperation.PointOfSale;
                doc.Currency = this.Prefix + "1";
                // The contract is built from each row's own operation type, Sale or Refund, and
                // rebuilt for every row, so the last row's contract is the one written.
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, operType, doc.Currency);
                DataTable dataTable = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations WHERE Acct = ? AND OperType = ?",
                    dataRow["Acct"], dataRow["OperType"]).Tables[0];
                foreach (DataRow row in dataTable.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = this.Prefix + this.GetMyGoodID(row["GoodID"].ToString());
                    item.CustomDeclaration = "";
                    item.Price = Convert.ToDouble(row[priceType].ToString()).ToString("0.0000");
                    item.PriceIn = Convert.ToDouble(row["PriceIn"].ToString()).ToString("0.0000");
                    item.PriceOut = Convert.ToDouble(row["PriceOut"].ToString()).ToString("0.0000");
                    // The quantity is negated before the sums are computed, so refund sums come
                    // out negative as well.
                    item.Qtty = (Convert.ToDouble(row["Quantity"].ToString()) * sign).ToString("0.0000");
                    item.Sum = (Convert.ToDouble(item.Price) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.SumIn = (Convert.ToDouble(item.PriceIn) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.SumOut = (Convert.ToDouble(item.PriceOut) * Convert.ToDouble(item.Qtty)).ToString("0.0000");
                    item.VAT = GoodVAT(row["GoodID"].ToString());
                    // VAT uses the absolute quantity, so a refund line's VAT stays positive while
                    // its sums are negative.
                    item.VATIn = (Convert.ToDouble(row["VATIn"].ToString()) * Math.Abs(Convert.ToDouble(item.Qtty))).ToString("0.0000");
                    item.VATOut = (Convert.ToDouble(row["VATOut"].ToString()) * Math.Abs(Convert.ToDouble(item.Qtty))).ToString("0.0000");
                    doc.Items.Add(item);
                    Sum += Convert.ToDouble(item.Sum);
                    SumIn += Convert.ToDouble(item.SumIn);
                    SumOut += Convert.ToDouble(item.SumOut);
                    Application.DoEvents();
                }
                doc.Sum = Sum.ToString("0.0000");                
                doc.SumIn = SumIn.ToString("0.0000");
                doc.SumOut = SumOut.ToString("0.0000");
            }
            // The document is written once after all rows, so an interval with no matching rows
            // produces nothing.
            if (doc.Items.Count > 0)
                WriteDocument(doc);
        }

        /// <summary>
        /// Writes one Комплектация document per distinct header row. The produced good and its
        /// quantity come from the header, and the components are the OperType 5 rows with the same
        /// Acct, of which only the quantities are used.
        /// </summary>
        private void DataProcessingProduction(DataSet ds)
        {
            MIOperation operType;
            int acct;
            Document doc;
            DataTable dataTable;
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                operType = (MIOperation)dataRow["OperType"];
                acct = Convert.ToInt32(dataRow["Acct"]);
                doc = new Document();
                doc.Items = new List<DocumentItem>();
                doc.Number = this.Prefix + ((int)operType).ToString("00") + acct.ToString("000000");
                doc.Firm = this.Prefix + this.RegistrationFirm(dataRow);
                doc.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                doc.Comments = dataRow["Note"].ToString();
                doc.Consignee = this.Prefix + "1";
                doc.Contract = "";
                doc.ObjectID = this.Prefix + this.GetMyObjectID(dataRow["ObjectID"].ToString());
                doc.OutgoingOperationType = "11";
                // Production has no partner, so partner and consignee are the fixed code Prefix +
                // 1.
                doc.PartnerID = this.Prefix + "1";
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = operType;
                doc.Currency = this.Prefix + "1";
                doc.GoodID = this.Prefix + this.GetMyGoodID(dataRow["GoodID"].ToString());
                doc.GoodQtty = Convert.ToDouble(dataRow["Qtty"].ToString()).ToString("0.0000");
                // The component query takes every OperType 5 row of this Acct, whichever header
                // row selected it.
                dataTable = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 5 AND Acct = " + acct, "operations").Tables[0];
                foreach (DataRow row in dataTable.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = this.Prefix + this.GetMyGoodID(row["GoodID"].ToString());
                    item.CustomDeclaration = "";
                    item.Qtty = Convert.ToDouble(row["Quantity"].ToString()).ToString("0.0000");
                    doc.Items.Add(item);
                }
                if (doc.Items.Count > 0)
                    WriteDocument(doc);
            }
        }

        /// <summary>
        /// Handles acts that produce several goods. Each produced row gets its own document, and
        /// the shared component rows (OperType 24) are scaled by that row's share of the total
        /// produced quantity.
        /// </summary>
        private void DataProcessingComplexProduction(DataSet ds)
        {
            MIOperation operType;
            int acct;
            double sumGoodQtty;
            Document doc;
            string sub;
            DataTable dataTable;
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                operType = (MIOperation)dataRow["OperType"];
                acct = Convert.ToInt32(dataRow["Acct"]);
                // sumGoodQtty is the total produced quantity of the act, summed over all its rows
                // of this operation type.
                sumGoodQtty = Convert.ToDouble(JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM operations WHERE Acct = " + acct + " AND OperType = " + ((int)operType).ToString()));
                // An act whose produced quantities add up to zero is skipped, which also keeps the
                // division below from dividing by zero.
                if (sumGoodQtty == 0) continue;
                doc = new Document();
                doc.Items = new List<DocumentItem>();
                // The last two digits of the row ID are appended to the number, so the produced
                // goods of one act get separate numbers; ID 7 gives 07 and ID 1234 gives 34.
                sub = (Convert.ToInt32(dataRow["ID"])).ToString().PadLeft(2, '0');
                sub = sub.Substring(sub.Length - 2, 2);
                doc.Number = this.Prefix + ((int)operType).ToString("00") + acct.ToString("000000") + sub;
                doc.Firm = this.Prefix + this.RegistrationFirm(dataRow);
                doc.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                doc.Comments = dataRow["Note"].ToString();
                doc.Consignee = this.Prefix + "1";
                doc.Contract = "";
                doc.ObjectID = this.Prefix + this.GetMyObjectID(dataRow["ObjectID"].ToString());
                doc.OutgoingOperationType = "11";
                doc.PartnerID = this.Prefix + "1";
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = operType;
                doc.Currency = this.Prefix + "1";
                doc.GoodID = this.Prefix + this.GetMyGoodID(dataRow["GoodID"].ToString());
                doc.GoodQtty = Convert.ToDouble(dataRow["Qtty"].ToString()).ToString("0.0000");
                // Example: produced quantities of 3 and 1 give ratios 0.75 and 0.25, so a
                // component line of 8 becomes 6.000000 in the first document and 2.000000 in the
                // second.
                doc.QuantityRatio = Convert.ToDouble(dataRow["Qtty"].ToString()) / sumGoodQtty;
                dataTable = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 24 AND Acct = " + acct, "operations").Tables[0];
                foreach (DataRow row in dataTable.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = this.Prefix + this.GetMyGoodID(row["GoodID"].ToString());
                    item.CustomDeclaration = "";
                    // Scaled component quantities keep six decimal places, where other lines keep
                    // four.
                    item.Qtty = (Convert.ToDouble(row["Quantity"].ToString()) * doc.QuantityRatio).ToString("0.000000");
                    doc.Items.Add(item);
                }
                if (doc.Items.Count > 0)
                    WriteDocument(doc);
            }
        }

        /// <summary>
        /// Writes one СчетФактураВыданный per invoice number. Each distinct Acct and OperType
        /// sharing that number becomes a line that points to the document already written for it,
        /// and SumIn adds up PriceOut × Qtty of those operations.
        /// </summary>
        private void DataProcessingIssuedInvoices(DataSet ds)
        {

            DataRow dataRow;
            MIOperation docType;
            long invoiceNumber;
            string number;
            Document doc;
            DataTable dataTable;
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                // Rows[0] is the first documents row returned for the number; the base document,
                // date and comment come from it.
                dataRow = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents a WHERE InvoiceNumber = ?",
                    row["InvoiceNumber"]).Tables[0].Rows[0];
                docType = MIOperation.ComplexInvoiceSale;
                invoiceNumber = Convert.ToInt64(row["InvoiceNumber"]);
                number = row["InvoiceNumber"].ToString();
                doc = new Document();
                doc.Items = new List<DocumentItem>();
                // The number is the invoice number padded to ten digits, for example 42 gives
                // Prefix + 0000000042; longer numbers keep all their digits.
                doc.Number = this.Prefix + invoiceNumber.ToString("0000000000");
                // RegistrationFirm receives the query row, whose UserID column the subquery
                // supplied.
                doc.Firm = this.Prefix + this.RegistrationFirm(row);
                doc.Date = ((DateTime)dataRow["InvoiceDate"]).ToString("yyyy-MM-ddT00:00:00");
                doc.Comments = dataRow["Description"].ToString();
                doc.Consignee = this.Prefix + "1";
                // BaseDocument repeats DataProcessing's number format so that DictOperations can
                // find the written document. If that document was not written in this export, the
                // lookup in WriteDocument throws, and the invoice is dropped after a log entry.
                doc.BaseDocument = this.Prefix + Convert.ToInt32(dataRow["OperType"]).ToString("00") + Convert.ToInt32(dataRow["Acct"]).ToString("000000");
                doc.SumIn = "0";
                doc.PartnerID = this.Prefix + this.GetMyPartnerID(JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT DISTINCT PartnerID FROM Operations WHERE Acct = ? AND OperType = ?",
                    Convert.ToInt32(dataRow["Acct"]), Convert.ToInt32(dataRow["OperType"])).ToString());
                doc.DocType = docType;
                doc.Currency = this.Prefix + "1";
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);

                // Every operation that carries this invoice number becomes one line, whose code is
                // that operation's document number.
                dataTable = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType FROM Documents WHERE InvoiceNumber = ?", new object[] { number }).Tables[0];
                foreach (DataRow dat in dataTable.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = this.Prefix + Convert.ToInt32(dat["OperType"]).ToString("00") + Convert.ToInt32(dat["Acct"]).ToString("000000");
                    // Each operation's total is summed in SQL from price and quantity each rounded
                    // to four places, rounded again, and added to the running total kept as text.
                    doc.SumIn = (Convert.ToDouble(doc.SumIn) + Math.Round(Convert.ToDouble(JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Round(PriceOut,4)*Round(Qtty,4)) FROM Operations WHERE OperType = ? AND Acct = ?", Convert.ToInt32(dat["OperType"]), Convert.ToInt32(dat["Acct"]))), 4)).ToString("0.0000");
                    doc.Items.Add(item);
                }
                this.WriteDocument(doc);
            }
        }

        /// <summary>
        /// Mirrors DataProcessingIssuedInvoices for purchase invoices: it writes ReceivedInvoice
        /// documents and sums PriceIn instead of PriceOut.
        /// </summary>
        private void DataProcessingReceivedInvoices(DataSet ds)
        {

            DataRow dataRow;
            MIOperation docType;
            long invoiceNumber;
            string number;
            Document doc;
            DataTable dataTable;
            foreach (DataRow row in ds.Tables[0].Rows)
            {
                dataRow = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE InvoiceNumber = ?",
                    row["InvoiceNumber"]).Tables[0].Rows[0];
                docType = MIOperation.ReceivedInvoice;
                invoiceNumber = Convert.ToInt64(row["InvoiceNumber"]);
                number = row["InvoiceNumber"].ToString();
                doc = new Document();
                doc.Items = new List<DocumentItem>();
                doc.Number = this.Prefix + invoiceNumber.ToString("0000000000");
                doc.Firm = this.Prefix + this.RegistrationFirm(row);
                doc.Date = ((DateTime)dataRow["InvoiceDate"]).ToString("yyyy-MM-ddT00:00:00");
                doc.Comments = dataRow["Description"].ToString();
                doc.Consignee = this.Prefix + "1";
                doc.BaseDocument = this.Prefix + Convert.ToInt32(dataRow["OperType"]).ToString("00") + Convert.ToInt32(dataRow["Acct"]).ToString("000000");
                doc.SumIn = "0";
                doc.PartnerID = this.Prefix + this.GetMyPartnerID(JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT DISTINCT PartnerID FROM Operations WHERE Acct = ? AND OperType = ?",
                    Convert.ToInt32(dataRow["Acct"]), Convert.ToInt32(dataRow["OperType"])).ToString());
                doc.DocType = docType;
                doc.Currency = this.Prefix + "1";
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);

                dataTable = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType FROM Documents WHERE InvoiceNumber = ?", new object[] { number }).Tables[0];
                foreach (DataRow dat in dataTable.Rows)
                {
                    DocumentItem item = new DocumentItem();
                    item.Code = this.Prefix + Convert.ToInt32(dat["OperType"]).ToString("00") + Convert.ToInt32(dat["Acct"]).ToString("000000");
                    // The received total is built from PriceIn, the price side of a purchase.
                    doc.SumIn = (Convert.ToDouble(doc.SumIn) + Math.Round(Convert.ToDouble(JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Round(PriceIn,4)*Round(Qtty,4)) FROM Operations WHERE OperType = ? AND Acct = ?", Convert.ToInt32(dat["OperType"]), Convert.ToInt32(dat["Acct"]))), 4)).ToString("0.0000");
                    doc.Items.Add(item);
                }
                this.WriteDocument(doc);
            }
        }
        #region Documents writing
        /// <summary>
        /// Filters the document by DocumentTypesList, then writes its header, the type-specific
        /// properties, the header modifiers and the table part with row modifiers, plus a cash
        /// order after point-of-sale documents, and registers its snippet in DictOperations. Any
        /// exception, such as a missing Dict* key, is logged with its message only, and the
        /// document is skipped.
        /// </summary>
        private void WriteDocument(Document document)
        {
            // An empty DocumentTypesList lets every type through. Otherwise a type is written only
            // if its localized name occurs in the list (a substring test), and types not named in
            // the switch pass unfiltered.
            if (!String.IsNullOrEmpty(DocumentTypesList))
            {
                switch (document.DocType)
                {
                    case MIOperation.Purchase:
                        if (!DocumentTypesList.Contains(LocaleString("Purchase"))) return;
                        break;
                    case MIOperation.Sale:
                        if (!DocumentTypesList.Contains(LocaleString("Sale"))) return;
                        break;
                    case MIOperation.StockTaking:
                        if (!DocumentTypesList.Contains(LocaleString("StockTaking"))) return;
                        break;
                    case MIOperation.Transfer:
                        if (!DocumentTypesList.Contains(LocaleString("Transfer"))) return;
                        break;
                    case MIOperation.Waste:
                        if (!DocumentTypesList.Contains(LocaleString("Waste"))) return;
                        break;
                    case MIOperation.Refund:
                        if (!DocumentTypesList.Contains(LocaleString("Refund"))) return;
                        break;
                    case MIOperation.PointOfSale:
                        if (!DocumentTypesList.Contains(LocaleString("POS"))) return;
                        break;
                    case MIOperation.WriteOff:
                        if (!DocumentTypesList.Contains(LocaleString("WriteOff"))) return;
                        break;
                    case MIOperation.MoneyIn:
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister"))) return;
                        break;
                    case MIOperation.MoneyOut:
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister"))) return;
                        break;
                    case MIOperation.Production2:
                        if (!DocumentTypesList.Contains(LocaleString("Production"))) return;
                        break;
                    // ComplexProduction2 is filtered with the Production name and then written as
                    // an ordinary Production2 document.
                    case MIOperation.ComplexProduction2:
                        if (!DocumentTypesList.Contains(LocaleString("Production"))) return;
                        document.DocType = MIOperation.Production2;
                        break;
                    case MIOperation.MoneyOutBank:
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister"))) return;
                        break;
                    case MIOperation.MoneyInBank:
                        if (!DocumentTypesList.Contains(LocaleString("CashRegister"))) return;
                        break;
                    case MIOperation.ComplexInvoiceSale:
                        if (!DocumentTypesList.Contains(LocaleString("IssuedInvoices"))) return;
                        break;
                    case MIOperation.ReceivedInvoice:
                        if (!DocumentTypesList.Contains(LocaleString("ReceivedInvoices"))) return;
                        break;

                }
            }
            // Repeats the conversion for the case where the filter above was skipped because
            // DocumentTypesList is empty.
            if (document.DocType == MIOperation.ComplexProduction2) document.DocType = MIOperation.Production2;
            // The document is written apart and copied to the file only once whole, so a document
            // that fails part-way leaves no open element behind it.
            var documentText = new StringBuilder();
            // ConformanceLevel.Fragment lets the buffer hold two sibling objects, which a
            // point-of-sale document needs for the cash order written after it.
            XmlWriter documentWriter = XmlWriter.Create(documentText, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment, Indent = true, IndentChars = "\t" });
            XMLObject object1C = new XMLObject(documentWriter);

            try
            {
                // OperationLink gives the target type and ExchangeRules its rule name. An
                // operation without an entry throws here, and nothing is written for it.
                object1C.WriteObjectStartElement((LinkNumber += 1).ToString(),
                OperationLink[document.DocType], ExchangeRules[OperationLink[document.DocType]]);
                object1C.WriteLinkStartElement(LinkNumber.ToString());
                object1C.WriteProperty("Дата", "Дата", document.Date);
                object1C.WriteProperty("Номер", "Строка", document.Number);
                object1C.WriteLinkEndElement();
                // Each branch writes the header properties of one target document type; branches
                // refer to books through their Dict* snippets.
                switch (document.DocType)
                {
                    case MIOperation.Purchase:
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        // doc.Firm is Prefix plus the registration code, the same form as the
                        // DictFirm keys written by SelectFirm.
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПоступлениеТоваровУслуг", "ПокупкаКомиссия");
                        object1C.WriteProperty("ДатаВходящегоДокумента", "Дата", document.Date);
                        object1C.WriteProperty("НомерВходящегоДокумента", "Строка", document.Number);
                        object1C.WriteProperty("УчитыватьНДС", "Булево", "true");
                        object1C.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        object1C.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        object1C.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        // Purchase documents carry SumIn, the total at PriceIn.
                        object1C.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        object1C.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПоставщиками");
                        object1C.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WriteProperty("НДСВключенВСтоимость", "Булево", "true");
                        object1C.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        object1C.WriteProperty("СпособЗачетаАвансов", "ПеречислениеСсылка.СпособыЗачетаАвансов", "Автоматически");
                        break;

                    case MIOperation.ReceivedInvoice:
                        // ДокументОснование needs the base document's snippet, so the purchase it
                        // points to must have been written earlier in this export.
                        object1C.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[document.BaseDocument]);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
                        object1C.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        object1C.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        break;

                    case MIOperation.Sale:
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРеализацияТоваров", "ПродажаКомиссия");
                        object1C.WriteProperty("УчитыватьНДС", "Булево", "true");
                        object1C.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        // Sale documents carry SumOut, the total at PriceOut.
                        object1C.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        object1C.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        object1C.WriteProperty("СпособЗачетаАвансов", "ПеречислениеСсылка.СпособыЗачетаАвансов", "Автоматически");
                        object1C.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                        object1C.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        break;

                    case MIOperation.ComplexInvoiceSale:
                        // As with received invoices, the base sale must already be in
                        // DictOperations.
                        object1C.WritePropertyRaw("ДокументОснование", "ДокументСсылка.РеализацияТоваровУслуг", DictOperations[document.BaseDocument]);
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        object1C.WriteProperty("Ответственный", "СправочникСсылка.Пользователи", "");
                        object1C.WriteProperty("СуммаДокумента", "Число", document.SumIn);
                        object1C.WriteProperty("СформированПриВводеНачальныхОстатковНДС", "Булево", "false");
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        object1C.WriteProperty("Проведен", "Булево", "false");
                        break;

                    case MIOperation.MoneyIn:
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WriteProperty("Основание", "Строка", document.Comments);
                        object1C.WriteProperty("Приложение", "Строка", "");
                        object1C.WriteProperty("ПринятоОт", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ОплатаПокупателя");
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        object1C.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "КассаОрганизации");
                        // Cash orders hold one РасшифровкаПлатежа record covering the whole
                        // amount.
                        object1C.WriteTablePartStartElement("РасшифровкаПлатежа");
                        object1C.WriteRecordStartElement();
                        object1C.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", Guides["MoneyFlow"], DictMoneyFlowStates["СредстваПолученныеОтПокупателейИЗаказчиков"]);
                        object1C.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        // Cash orders use the DictVAT entry for key 0, the БезНДС entry that
                        // SelectVATs adds last.
                        object1C.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
                        object1C.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        object1C.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        object1C.WriteProperty("СпособПогашенияЗадолженности", "ПеречислениеСсылка.СпособыПогашенияЗадолженности", "Автоматически");
                        object1C.WriteProperty("СуммаНДС", "Число", "");
                        object1C.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        object1C.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        object1C.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        object1C.WriteRecordEndElement();
                        object1C.WriteTablePartEndElement();
                        break;

                    case MIOperation.MoneyInBank:
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WriteProperty("НазначениеПлатежа", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        object1C.WriteProperty("СуммаНДС", "Число", "");
                        break;

                    case MIOperation.MoneyOut:
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WriteProperty("Выдать", "Строка", "");
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        object1C.WriteProperty("Основание", "Строка", document.Comments);
                        object1C.WriteProperty("ПоДокументу", "Строка", "");
                        object1C.WriteProperty("Приложение", "Строка", "");
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийРКО", "ОплатаПоставщику");
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        object1C.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "КассаОрганизации");
                        object1C.WriteTablePartStartElement("РасшифровкаПлатежа");
                        object1C.WriteRecordStartElement();
                        object1C.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", Guides["MoneyFlow"], DictMoneyFlowStates["ОплатаОборотныхАктивов"]);
                        object1C.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        object1C.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
                        object1C.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        object1C.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        object1C.WriteProperty("СпособПогашенияЗадолженности", "ПеречислениеСсылка.СпособыПогашенияЗадолженности", "Автоматически");
                        object1C.WriteProperty("СуммаНДС", "Число", "");
                        object1C.WriteProperty("СуммаПлатежа", "Число", document.Sum);
                        object1C.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        object1C.WriteProperty("СуммаВзаиморасчетов", "Число", document.Sum);
                        object1C.WriteRecordEndElement();
                        object1C.WriteTablePartEndElement();
                        break;

                    case MIOperation.Waste:
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийВозвратТоваровПоставщику", "ПокупкаКомиссия");
                        object1C.WriteProperty("УчитыватьНДС", "Булево", "true");
                        object1C.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        object1C.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        object1C.WriteProperty("НДСВключенВСтоимость", "Булево", "true");
                        object1C.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WriteProperty("Проведен", "Булево", "");
                        // The income and expense article is the fixed object written by
                        // SelectInOutTypes.
                        object1C.WritePropertyRaw("СтатьяДоходовИРасходов", Guides["OtherInOut"], DictOtherInOut["ПрочиеВнереализационныеДоходыРасходы"]);
                        object1C.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        object1C.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПоставщиками");
                        object1C.WriteProperty("СчетУчетаДоходов", "ПланСчетовСсылка.Хозрасчетный", "ПрочиеДоходы");
                        object1C.WriteProperty("СчетУчетаРасходов", "ПланСчетовСсылка.Хозрасчетный", "ПрочиеРасходы");
                        object1C.WriteProperty("СчетУчетаРасчетовПоПретензиям", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоПретензиям");
                        break;

                    case MIOperation.Refund:
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийВозвратТоваровОтПокупателя", "ПродажаКомиссия");
                        object1C.WriteProperty("УчитыватьНДС", "Булево", "true");
                        object1C.WriteProperty("КратностьВзаиморасчетов", "Число", "1");
                        object1C.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                        object1C.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        object1C.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        object1C.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "НДСпоПриобретеннымМПЗ");
                        object1C.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                        object1C.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        break;

                    case MIOperation.Transfer:
                    case MIOperation.Transfer2:
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПеремещениеТоваров", "ТоварыПродукция");
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WritePropertyRaw("СкладОтправитель", Guides["Object"], DictObjects[document.ObjectID]);
                        // For transfers PartnerID holds the receiving object's code, so it is
                        // looked up in DictObjects, not DictPartners.
                        object1C.WritePropertyRaw("СкладПолучатель", Guides["Object"], DictObjects[document.PartnerID]);
                        break;

                    case MIOperation.StockTaking:
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        // Stock-taking lines come in two kinds by SrcDocID. For each kind-1 line,
                        // the kind-2 line with the same item code is kept and its ContAccount
                        // receives the kind-1 quantity; lines of either kind without a counterpart
                        // are dropped.
                        List<DocumentItem> itemsStockTaking = document.Items.FindAll(delegate (DocumentItem item) { return item.SourceDocId == "1"; });
                        List<DocumentItem> items = new List<DocumentItem>();
                        for (int i = 0; i < itemsStockTaking.Count; i++)
                        {
                            DocumentItem item2 = document.Items.Find(delegate (DocumentItem item) { return item.SourceDocId == "2" && item.Code == itemsStockTaking[i].Code; });
                            // Find on a list of structs returns a default value with a null Code
                            // when nothing matches.
                            if (item2.Code != null)
                            {
                                item2.ContAccount = itemsStockTaking[i].Qtty;
                                items.Add(item2);
                            }
                        }
                        // The lines are replaced before the table part is written, so only the
                        // paired lines are exported.
                        document.Items = items;
                        break;

                    case MIOperation.PointOfSale:
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("УчитыватьНДС", "Булево", "true");
                        object1C.WriteProperty("СуммаВключаетНДС", "Булево", "true");
                        object1C.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WriteProperty("КратностьДокумента", "Число", "1");
                        object1C.WriteProperty("КурсДокумента", "Число", "1");
                        object1C.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "КассаОрганизации");

                        break;

                    case MIOperation.WriteOff:
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WriteProperty("Основание", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийСписаниеТоваров", "ТоварыПродукция");
                        object1C.WriteProperty("ПометкаУдаления", "Булево", "");
                        object1C.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        break;

                    case MIOperation.Production2:
                        object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийКомплектацияНоменклатуры", "Комплектация");
                        object1C.WriteProperty("НДСвСтоимостиТоваров", "ПеречислениеСсылка.ДействиеНДСВСтоимостиТоваров", "НеИзменять");
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[document.GoodID]);
                        object1C.WriteProperty("Количество", "Число", document.GoodQtty);
                        object1C.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("СчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                        break;

                    case MIOperation.MoneyOutBank:
                        object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                        object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                        object1C.WriteProperty("НазначениеПлатежа", "Строка", document.Comments);
                        object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                        object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                        object1C.WriteProperty("СуммаДокумента", "Число", document.Sum);
                        break;

                }
                // Header modifier values are matched by document number, so ModifierExpression
                // must have run with the same Prefix, operation type and Acct. Only the header
                // modifiers belonging to this document's target type are written.
                var temp = _modifiersValues.FindAll(item => item.ID == document.Number);
                for (int i = 0; i < temp.Count; i++)
                {
                    DocumentObjectValue item = temp[i];
                    DocumentObject obj = item.Modifier;
                    if (obj.DocumentName != OperationLink[document.DocType] || obj.TablePart) continue;
                    if (obj.Type.ToLower().Contains("ссылка"))
                    {
                        object1C.WriteProperty(obj.Name, obj.Type, item.Value);
                    }
                    else
                    {
                        object1C.WriteProperty(obj.Name, obj.Type, item.Value);
                    }
                }
                // A table part is opened only when there are lines and closed under the same
                // condition after the loop. Invoices name it ДокументыОснования, production
                // Комплектующие, and the remaining types Товары.
                if (document.Items.Count > 0)
                {
                    switch (document.DocType)
                    {
                        case MIOperation.ComplexInvoiceSale:
                            object1C.WriteTablePartStartElement("ДокументыОснования");
                            break;

                        case MIOperation.ReceivedInvoice:
                            object1C.WriteTablePartStartElement("ДокументыОснования");
                            break;

                        case MIOperation.Production2:
                            object1C.WriteTablePartStartElement("Комплектующие");
                            break;

                        default:
                            object1C.WriteTablePartStartElement();
                            break;
                    }
                }
                string value = "";
                // The first document with a given number keeps its snippet; a later document with
                // the same number does not replace it.
                if (!DictOperations.TryGetValue(document.Number, out value))
                    DictOperations.Add(document.Number, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Номер\" Тип=\"Строка\"><Значение>" + document.Number + "</Значение></Свойство><Свойство Имя=\"Дата\" Тип=\"Дата\"><Значение>" + document.Date + "</Значение></Свойство></Ссылка>");
                // Each line becomes one Запись record whose properties depend on the document
                // type; a type with no case here writes no record for its lines.
                foreach (DocumentItem docItem in document.Items)
                {
                    switch (document.DocType)
                    {
                        case MIOperation.ComplexInvoiceSale:
                            object1C.WriteRecordStartElement();
                            // Each invoice line refers to a document written earlier in this
                            // export through that document's DictOperations snippet.
                            object1C.WritePropertyRaw("ДокументОснование", "ДокументСсылка.РеализацияТоваровУслуг", DictOperations[docItem.Code]);
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();
                            break;

                        case MIOperation.ReceivedInvoice:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("ДокументОснование", "ДокументСсылка.ПоступлениеТоваровУслуг", DictOperations[docItem.Code]);
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();
                            break;

                        case MIOperation.Production2:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            object1C.WriteProperty("Количество", "Число", docItem.Qtty);
                            object1C.WriteProperty("СчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();
                            break;

                        // Purchase and Waste lines use the In columns, while Sale, Refund and
                        // point-of-sale lines use the Out columns.
                        case MIOperation.Purchase:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            object1C.WriteProperty("СуммаНДС", "Число", docItem.VATIn);
                            object1C.WriteProperty("Количество", "Число", docItem.Qtty);
                            object1C.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            object1C.WriteProperty("Сумма", "Число", docItem.SumIn);
                            object1C.WriteProperty("Цена", "Число", docItem.PriceIn);
                            object1C.WriteProperty("НомерГТД", Guides["CustomDocument"], null);
                            object1C.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "НДСпоПриобретеннымМПЗ");
                            object1C.WriteProperty("СчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();
                            break;
                        case MIOperation.Sale:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            object1C.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
                            object1C.WriteProperty("Количество", "Число", docItem.Qtty);
                            object1C.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            object1C.WriteProperty("Сумма", "Число", docItem.SumOut);
                            object1C.WriteProperty("Цена", "Число", docItem.PriceOut);
                            // AlternativeUnload picks the ЕНВД or НеЕНВД revenue and cost
                            // accounts, for sale and point-of-sale lines alike.
                            object1C.WriteProperty("СчетДоходов", "ПланСчетовСсылка.Хозрасчетный", base.AlternativeUnload ? "ВыручкаЕНВД" : "ВыручкаНеЕНВД");
                            object1C.WriteProperty("СчетРасходов", "ПланСчетовСсылка.Хозрасчетный", base.AlternativeUnload ? "СебестоимостьПродажЕНВД" : "СебестоимостьПродажНеЕНВД");
                            object1C.WriteProperty("СчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            object1C.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Хозрасчетный", "НДС");
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();
                            break;

                        case MIOperation.StockTaking:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            // КоличествоУчет is the kind-1 quantity stored in ContAccount,
                            // negated, so -3.5 is written as 3.5000; Количество is the kind-2
                            // quantity.
                            object1C.WriteProperty("КоличествоУчет", "Число", (System.Convert.ToDouble(docItem.ContAccount) * -1).ToString("0.0000"));
                            object1C.WriteProperty("Количество", "Число", docItem.Qtty);
                            object1C.WriteProperty("Цена", "Число", docItem.PriceIn);
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();
                            break;

                        case MIOperation.Transfer:
                        case MIOperation.Transfer2:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            object1C.WriteProperty("Количество", "Число", docItem.Qtty);
                            // Transfer lines are priced at PriceIn.
                            object1C.WriteProperty("Цена", "Число", docItem.PriceIn);
                            object1C.WriteProperty("СчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            object1C.WriteProperty("НовыйСчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();
                            break;

                        case MIOperation.Waste:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            object1C.WriteProperty("СуммаНДС", "Число", docItem.VATIn);
                            object1C.WriteProperty("Количество", "Число", docItem.Qtty);
                            object1C.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            object1C.WriteProperty("Сумма", "Число", docItem.SumIn);
                            object1C.WriteProperty("Цена", "Число", docItem.PriceIn);
                            object1C.WriteProperty("СчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            object1C.WriteProperty("СчетУчетаНДС", "ПланСчетовСсылка.Хозрасчетный", "НДСпоПриобретеннымМПЗ");
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();

                            break;

                        case MIOperation.Refund:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            object1C.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
                            object1C.WriteProperty("НомерГТД", Guides["CustomDocument"], null);
                            // Refund lines carry Себестоимость from SumIn next to the sums at sale
                            // prices.
                            object1C.WriteProperty("Себестоимость", "Число", docItem.SumIn);
                            object1C.WriteProperty("Количество", "Число", docItem.Qtty);
                            object1C.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            object1C.WriteProperty("Сумма", "Число", docItem.SumOut);
                            object1C.WriteProperty("Цена", "Число", docItem.PriceOut);
                            object1C.WriteProperty("СчетДоходов", "ПланСчетовСсылка.Хозрасчетный", "ПрочиеДоходы");
                            object1C.WriteProperty("СчетРасходов", "ПланСчетовСсылка.Хозрасчетный", "ПрочиеРасходы");
                            object1C.WriteProperty("СчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            object1C.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Хозрасчетный", "НДС");
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();
                            break;

                        case MIOperation.PointOfSale:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            object1C.WriteProperty("СуммаНДС", "Число", docItem.VATOut);
                            object1C.WriteProperty("Количество", "Число", docItem.Qtty);
                            object1C.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT[docItem.VAT]);
                            object1C.WriteProperty("Сумма", "Число", docItem.SumOut);
                            object1C.WriteProperty("Цена", "Число", docItem.PriceOut);
                            object1C.WriteProperty("НомерГТД", Guides["CustomDocument"], null);
                            object1C.WriteProperty("СчетДоходов", "ПланСчетовСсылка.Хозрасчетный", base.AlternativeUnload ? "ВыручкаЕНВД" : "ВыручкаНеЕНВД");
                            object1C.WriteProperty("СчетРасходов", "ПланСчетовСсылка.Хозрасчетный", base.AlternativeUnload ? "СебестоимостьПродажЕНВД" : "СебестоимостьПродажНеЕНВД");
                            object1C.WriteProperty("СчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            object1C.WriteProperty("СчетУчетаНДСПоРеализации", "ПланСчетовСсылка.Хозрасчетный", "НДС");
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();
                            break;

                        case MIOperation.WriteOff:
                            object1C.WriteRecordStartElement();
                            object1C.WritePropertyRaw("Номенклатура", Guides["Nomenclature"], DictItems[docItem.Code]);
                            object1C.WriteProperty("Количество", "Число", docItem.Qtty);
                            object1C.WriteProperty("НомерГТД", Guides["CustomDocument"], null);
                            object1C.WriteProperty("СчетУчета", "ПланСчетовСсылка.Хозрасчетный", "ТоварыВРозничнойТорговле");
                            WriteRowProperties();
                            object1C.WriteRecordEndElement();

                            break;

                    }
                    // Dynamical row properties, written into the line's record before it ends
                    void WriteRowProperties()
                    {
                    // This reuses temp, the list that held the header modifiers, and fills it per
                    // line. Row modifier IDs are the document number followed by the item code,
                    // the key ModifierExpressionItem built.
                    temp = _modifiersValues.FindAll(item => item.ID == document.Number + docItem.Code);
                    for (int i = 0; i < temp.Count; i++)
                    {
                        DocumentObjectValue item = temp[i];
                        DocumentObject obj = item.Modifier;
                        // Only row modifiers that belong to this document's target type are
                        // written.
                        if (obj.DocumentName != OperationLink[document.DocType] || !obj.TablePart) continue;
                        if (obj.Type.ToLower().Contains("ссылка"))
                        {
                            object1C.WriteProperty(obj.Name, obj.Type, item.Value);
                        }
                        else
                        {
                            object1C.WriteProperty(obj.Name, obj.Type, item.Value);
                        }
                    }
                    }
                }
                // Closes the table part only when one was opened above.
                if (document.Items.Count > 0) object1C.WriteTablePartEndElement();
                object1C.WriteObjectEndElement();
                #region Payments for PointOfSale-documents

                // A point-of-sale document is followed by a MoneyIn cash order for SumOut,
                // numbered "C" plus the document number and using the same partner, firm, currency
                // and contract.
                if (document.DocType == MIOperation.PointOfSale)
                {
                    object1C.WriteObjectStartElement((LinkNumber += 1).ToString(), OperationLink[MIOperation.MoneyIn], ExchangeRules[OperationLink[MIOperation.MoneyIn]]);
                    object1C.WriteLinkStartElement(LinkNumber.ToString());
                    object1C.WriteProperty("Дата", "Дата", document.Date);
                    // The C prefix keeps the cash order's number apart from the point-of-sale
                    // document's number.
                    object1C.WriteProperty("Номер", "Строка", "C" + document.Number);
                    object1C.WriteLinkEndElement();
                    object1C.WritePropertyRaw("ВалютаДокумента", Guides["Currency"], DictCurrency[document.Currency]);
                    object1C.WriteProperty("Комментарий", "Строка", document.Comments);
                    object1C.WriteProperty("Основание", "Строка", document.Comments);
                    object1C.WriteProperty("Приложение", "Строка", "");
                    object1C.WriteProperty("ПринятоОт", "Строка", document.Comments);
                    object1C.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                    object1C.WriteProperty("ВидОперации", "ПеречислениеСсылка.ВидыОперацийПКО", "ОплатаПокупателя");
                    object1C.WritePropertyRaw("Организация", Guides["Firm"], DictFirm[document.Firm]);
                    object1C.WriteProperty("СуммаДокумента", "Число", document.SumOut);
                    object1C.WriteProperty("СчетКасса", "ПланСчетовСсылка.Хозрасчетный", "КассаОрганизации");
                    object1C.WriteTablePartStartElement("РасшифровкаПлатежа");
                    object1C.WriteRecordStartElement();
                    object1C.WritePropertyRaw("СтатьяДвиженияДенежныхСредств", Guides["MoneyFlow"], DictMoneyFlowStates["СредстваПолученныеОтПокупателейИЗаказчиков"]);
                    object1C.WritePropertyRaw("ДоговорКонтрагента", Guides["Contract"], document.Contract);
                    object1C.WriteProperty("СтавкаНДС", Guides["VAT"], DictVAT["0"]);
                    object1C.WriteProperty("СчетУчетаРасчетовСКонтрагентом", "ПланСчетовСсылка.Хозрасчетный", "РасчетыСПокупателями");
                    object1C.WriteProperty("СчетУчетаРасчетовПоАвансам", "ПланСчетовСсылка.Хозрасчетный", "РасчетыПоАвансамПолученным");
                    object1C.WriteProperty("СуммаНДС", "Число", "");
                    object1C.WriteProperty("СуммаПлатежа", "Число", document.SumOut);
                    object1C.WriteProperty("КурсВзаиморасчетов", "Число", "1");
                    object1C.WriteProperty("СуммаВзаиморасчетов", "Число", document.SumOut);
                    object1C.WriteRecordEndElement();
                    object1C.WriteTablePartEndElement();
                    object1C.WriteObjectEndElement();
                }

                #endregion
                // The buffered writer holds output until it is flushed, so Flush comes before the
                // StringBuilder is read.
                documentWriter.Flush();
                __xmlWriter.WriteRaw(documentText.ToString());
            }
            catch (Exception ex)
            {
                // Only the message is logged, without the stack trace. The LinkNumber values taken
                // by the dropped document are not given back.
                Logger.RegisterMessage(this, ex.Message);
            }
        }
        #endregion

        /// <summary>
        /// Text that is not an integer returns 1, so an empty partner maps to code 1. A query
        /// failure is logged with the ID, and GetMyID then works with a null code.
        /// </summary>
        private string GetMyPartnerID(string id)
        {
            int temp = 0;
            // The numeric check also keeps text that is not a number out of the SQL below.
            if (!Int32.TryParse(id, out temp)) return "1";
            string str = "SELECT Code FROM partners WHERE ID = " + id;
            object o = null;
            try
            {
                o = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar(str);
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e.Message + " PartnerID:" + id);
            }
            return GetMyID(id, o);
        }

        /// <summary>
        /// There is no numeric check here, so a query failure goes to the caller.
        /// </summary>
        private string GetMyObjectID(string id)
        {
            object o = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM objects WHERE ID = " + id);
            return GetMyID(id, o);
        }
        private string GetMyGoodID(string id)
        {
            object o = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM goods WHERE ID = " + id);
            return GetMyID(id, o);
        }

        private string GetMyID(object id, object code)
        {
            if (this.UseInternalID)
                return id.ToString();
            else
                if (code != null && !String.IsNullOrEmpty(code.ToString().Trim()))
                return code.ToString().Trim();
            else
                return "I" + id.ToString();
        }

        /// <summary>
        /// Returns a contract snippet for a partner, firm, operation type and currency, creating it
        /// once per partner and key within an export. The money and invoice types fold into Sale or
        /// Purchase, so a payment or invoice shares the contract of the goods documents of the same
        /// direction.
        /// </summary>
        private string GetContract(string contrAgent, string firm, MIOperation operType, string currency)
        {
            if (DictContracts == null) DictContracts = new DictionaryW<string, string>();
            string contrType = "Прочее";
            // contractName is built from the operation type before the switch folds it, so a
            // cached contract carries the type of the call that created it first.
            string contractName = "Договор " + contrAgent + " " + operType.ToString();
            string newKey = "";
            int intColdKey = 0;
            // Types not listed keep their own value and the contract kind Прочее.
            switch (operType)
            {
                case MIOperation.NoOperation:
                    break;
                case MIOperation.Purchase:
                    contrType = "СПоставщиком";
                    break;
                case MIOperation.Sale:
                    contrType = "СПокупателем";
                    break;
                case MIOperation.MoneyIn:
                    operType = MIOperation.Sale;
                    contrType = "СПокупателем";
                    break;
                case MIOperation.MoneyOut:
                    operType = MIOperation.Purchase;
                    contrType = "СПоставщиком";
                    break;
                case MIOperation.ReceivedInvoice:
                    operType = MIOperation.Purchase;
                    contrType = "СПоставщиком";
                    break;
                case MIOperation.ComplexInvoiceSale:
                    operType = MIOperation.Sale;
                    contrType = "СПокупателем";
                    break;
            }
            string partnerID = contrAgent;
            // The prefix is stripped before parsing, so with prefix AB the code AB42 parses as 42.
            // Replace removes every occurrence of the prefix, not only the leading one.
            if (!String.IsNullOrEmpty(Prefix)) partnerID = contrAgent.Replace(Prefix, "");
            // A numeric partner gives 10000000 + ID padded to eight digits, followed by the
            // two-digit type. Partner 42 with a type whose integer value is 3 gives 1000004203,
            // and the written code drops the first character: 000004203. A partner that is not
            // numeric gives 1000000003 for the same type.
            newKey = Int32.TryParse(partnerID.Trim(), out intColdKey) ? (10000000 + intColdKey).ToString("00000000") + ((int)operType).ToString("00") : (1000000000 + (int)operType).ToString("0000000000");
            string str = "";
            try
            {
                // A partner without a numeric code shares the contract code with the others, so the partner keys its contract too.
                if (!DictContracts.TryGetValue(contrAgent + newKey, out str))
                {
                    // The contract takes its own Нпп from LinkNumber, but it is written only
                    // inline inside the snippet, never as a separate object.
                    LinkNumber++;
                    intColdKey = LinkNumber;
                    // A partner, currency or firm that was not written makes these indexers throw.
                    // The exception is rethrown to the DataProcessing caller, outside
                    // WriteDocument's catch, and ends the export.
                    str = "<Ссылка Нпп=\"" + intColdKey + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" +
                            newKey.Substring(1) + "</Значение></Свойство> <Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>" +
                            contractName + "</Значение></Свойство><Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Значение>false</Значение></Свойство>" +
                            "<Свойство Имя=\"Владелец\" Тип=\"СправочникСсылка.Контрагенты\">" + DictPartners[contrAgent] + "</Свойство>" +
                            "<Свойство Имя=\"ВалютаВзаиморасчетов\" Тип=\"СправочникСсылка.Валюты\">" + DictCurrency[currency] + "</Свойство>" +
                            "<Свойство Имя=\"Организация\" Тип=\"СправочникСсылка.Организации\">" + DictFirm[firm] + "</Свойство><Свойство " +
                            "Имя=\"ВидДоговора\" Тип=\"ПеречислениеСсылка.ВидыДоговоровКонтрагентов\"><Значение>" + contrType +
                            "</Значение></Свойство></Ссылка>";
                    DictContracts.Add(contrAgent + newKey, str);
                }
            }
            catch (Exception e)
            {
                string a = e.Message;
                throw;
            }

            return str;
        }

        /// <summary>
        /// Every DocumentTypesList check compares against names localized by TranslateManager, so
        /// the list has to hold names in that same language.
        /// </summary>
        private string LocaleString(string stringToLocalize)
        {
            return JalreTia.GlobalData.TranslateManager.Localize(stringToLocalize);
        }

        /// <summary>
        /// Runs each header modifier registered for this operation's target type as a scalar SQL
        /// query with the operation type and Acct as its two parameters, in that order, and stores
        /// the result under the document number.
        /// </summary>
        private void ModifierExpression(MIOperation operType, int acct)
        {
            for (int i = 0; i < _documentModifiers.Count; i++)
            {
                DocumentObject item = _documentModifiers[i];
                if (item.DocumentName != OperationLink[operType] || item.TablePart) continue;
                if (String.IsNullOrEmpty(item.Expression)) continue;
                // A query returning null is skipped, and no value is stored for that modifier.
                object o = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar(item.Expression, (int)operType, acct);
                if (o == null) continue;
                DocumentObjectValue temp = new DocumentObjectValue();
                temp.Modifier = item;
                temp.ID = Prefix + ((int)operType).ToString("00") + acct.ToString("000000");
                double d;
                // Whole numbers are formatted without decimals and other numbers with two, so 5.0
                // gives 5 and 2.5 gives 2.50; text that is not numeric is kept as returned.
                temp.Value = Double.TryParse(o.ToString(), out d) ? d.ToString((int)d == d ? "0" : "0.00") : o.ToString();
                // An earlier value for the same document and modifier is removed first, so a
                // document processed twice keeps one value.
                _modifiersValues.RemoveAll(x => x.ID == temp.ID && x.Modifier == item);
                _modifiersValues.Add(temp);
            }
        }
        /// <summary>
        /// Row-level counterpart of ModifierExpression: the query receives goodID, the operation
        /// type and Acct, in that order, and the value is stored under the document number plus the
        /// item code.
        /// </summary>
        private void ModifierExpressionItem(MIOperation operType, int acct, int goodID, string goodCode)
        {
            for (int i = 0; i < _documentModifiers.Count; i++)
            {
                DocumentObject item = _documentModifiers[i];
                if (item.DocumentName != OperationLink[operType] || !item.TablePart) continue;
                if (String.IsNullOrEmpty(item.Expression)) continue;
                // The parameter order differs from the header variant, so a row expression must
                // expect the good ID first.
                object o = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar(item.Expression, goodID, (int)operType, acct);
                if (o == null) continue;
                DocumentObjectValue temp = new DocumentObjectValue();
                temp.Modifier = item;
                // goodCode already carries the prefix, matching document.Number + docItem.Code in
                // WriteDocument.
                temp.ID = Prefix + ((int)operType).ToString("00") + acct.ToString("000000") + goodCode;
                double d;
                temp.Value = Double.TryParse(o.ToString(), out d) ? d.ToString((int)d == d ? "0" : "0.00") : o.ToString();
                _modifiersValues.RemoveAll(x => x.ID == temp.ID && x.Modifier == item);
                _modifiersValues.Add(temp);
            }
        }

        /// <summary>
        /// Passes every *.xml file lying directly in GlobalExchangeFolder, without subfolders, to
        /// ParseDocument, then sets the state to Idle.
        /// </summary>
        private void GetDataFromERP()
        {
            String[] files = Directory.GetFiles(GlobalExchangeFolder, "*.xml");
            foreach (String file in files)
                ParseDocument(file);
            ServerActiveState = ServerActiveState.Idle;
        }

        private void ParseDocument(string fileName)
        {
        }

        /// <summary>
        /// Looks up a goods ID by the column named in GoodsIDField. It returns 0 when nothing
        /// matches or the ID is null, and with several matches the first row returned wins.
        /// </summary>
        private int GetGoodID(string code)
        {
            int goodID = 0;
            // Only the value goes in as a parameter; the column name is taken from GoodsIDField as
            // it stands.
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 goods.ID as ID FROM goods WHERE " + this.GoodsIDField + " = ?", "goods", code);
            if ((ds.Tables[0].Rows.Count > 0))
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 0;
                goodID = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return goodID;
        }

        /// <summary>
        /// Object ID 0 calls Find with 1. Otherwise the object is searched by name and created with
        /// Code equal to objectID when it is not found. Either way the result is the nomenclature's
        /// current Object after those calls.
        /// </summary>
        private Telbebex.Common.CommonModule.TObject SetObject(int objectID, String objectName)
        {
            if (objectID == 0)
            {
                JalreTia.GlobalData.WHPro.objects.Find(1);
                return JalreTia.GlobalData.WHPro.objects.Object;
            }
            if (JalreTia.GlobalData.WHPro.objects.Find(objectName) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.NotFound)
                CreateObject(objectID, objectName);
            return JalreTia.GlobalData.WHPro.objects.Object;
        }

        /// <summary>
        /// Builds a new object in group -1 with price group Price1 and adds it. A failed Add only
        /// shows the object's name in a message box.
        /// </summary>
        private void CreateObject(int objectID, String objectName)
        {
            Telbebex.Common.CommonModule.TObject temp = new Telbebex.Common.CommonModule.TObject();
            temp.Code = objectID.ToString();
            temp.Disabled = false;
            temp.DisplayName = objectName;
            temp.GroupID = -1;
            temp.IsVeryUsed = false;
            temp.Name = objectName;
            temp.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.Price1;
            JalreTia.GlobalData.WHPro.objects.Object = temp;
            if (!JalreTia.GlobalData.WHPro.objects.Add())
                MessageBox.Show(objectName);
        }

        /// <summary>
        /// Partner ID 0 calls Find with 1. Otherwise the partner is searched by name and created
        /// when it is not found; the result is the nomenclature's current Partner.
        /// </summary>
        private Telbebex.Common.CommonModule.TPartner SetPartner(int partnerID, String partnerName)
        {
            if (partnerID == 0)
            {
                JalreTia.GlobalData.WHPro.partners.Find(1);
                return JalreTia.GlobalData.WHPro.partners.Partner;
            }
            if (JalreTia.GlobalData.WHPro.partners.Find(partnerName) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.NotFound)
                CreatePartner(partnerID, partnerName);
            return JalreTia.GlobalData.WHPro.partners.Partner;
        }

        /// <summary>
        /// Builds a new partner in group -1 with price group Price1, no discount and Type 0, then
        /// adds it. A failed Add only shows the name in a message box.
        /// </summary>
        private void CreatePartner(int partnerID, String partnerName)
        {
            Telbebex.Common.CommonModule.TPartner temp = new Telbebex.Common.CommonModule.TPartner();
            temp.Code = partnerID.ToString();
            temp.Company = partnerName;
            // The text fields receive a single space instead of being left empty.
            temp.Bulstat = " ";
            temp.Address = " ";
            temp.Phone = " ";
            temp.Fax = " ";
            temp.email = " ";
            temp.TaxNo = " ";
            temp.MOL = " ";
            temp.City = " ";
            temp.Search = temp.Company;
            temp.DisplayAddress = " ";
            temp.DisplayCompany = partnerName;
            temp.DisplayCity = " ";
            temp.DisplayPhone = " ";
            temp.DisplayMOL = " ";
            temp.GroupID = -1;
            temp.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.Price1;
            temp.Discount = 0;
            temp.BankAcct = " ";
            temp.BankCode = " ";
            temp.BankName = " ";
            temp.BankVATAcct = " ";
            temp.Type = 0;
            temp.Note1 = " ";
            temp.Note2 = " ";
            temp.IsVeryUsed = false;
            temp.Disabled = false;
            JalreTia.GlobalData.WHPro.partners.Partner = temp;
            if (!JalreTia.GlobalData.WHPro.partners.Add())
                MessageBox.Show(partnerName);
        }

        /// <summary>
        /// Initialize passes this string to GlobalTranslateManager as the key for this server's
        /// translations.
        /// </summary>
        public override string ToString() { return SERVER_TYPE_NAME; }

        // xml Node
        internal class XMLObject
        {
            /// <summary>
            /// Element and attribute names of the exchange format, used by every write method
            /// below.
            /// </summary>
            private const string PROPERTY = "Свойство";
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
            private const string GOODS = "Товары";

            /// <summary>
            /// These fields are read only by the parameterless WriteProperty.
            /// </summary>
            public string Name;
            public string Type;
            public string Value;
            public string Ordinal;
            public string RuleName;
            /// <summary>
            /// Each XMLObject writes through the writer it is given. WriteDocument passes a buffer
            /// writer; the other writers pass the main file writer.
            /// </summary>
            private XmlWriter _xmlWriter;

            public XMLObject(XmlWriter xmlWriter)
            {
                this._xmlWriter = xmlWriter;
            }

            /// <summary>
            /// The parameterless form names the table part Товары, the name used for goods
            /// documents.
            /// </summary>
            public void WriteTablePartStartElement()
            {
                this._xmlWriter.WriteStartElement(XMLObject.TABLEPART);
                this._xmlWriter.WriteAttributeString(XMLObject.NAME, XMLObject.GOODS);
            }

            public void WriteTablePartStartElement(string tablePartName)
            {
                this._xmlWriter.WriteStartElement(XMLObject.TABLEPART);
                this._xmlWriter.WriteAttributeString(XMLObject.NAME, tablePartName);
            }

            public void WriteTablePartEndElement()
            {
                this._xmlWriter.WriteEndElement();
            }

            public void WriteRecordStartElement()
            {
                this._xmlWriter.WriteStartElement(XMLObject.RECORD);
            }

            public void WriteRecordEndElement()
            {
                this._xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// Opens an Объект element with its Нпп, type and rule name. The caller closes it with
            /// WriteObjectEndElement after any Ссылка and properties.
            /// </summary>
            public void WriteObjectStartElement(string ordinal, string type, string rule)
            {
                this._xmlWriter.WriteStartElement(XMLObject.OBJECT);
                this._xmlWriter.WriteAttributeString(XMLObject.ORDINAL, ordinal);
                this._xmlWriter.WriteAttributeString(XMLObject.TYPE, type);
                this._xmlWriter.WriteAttributeString(XMLObject.RULENAME, rule);
            }

            /// <summary>
            /// Each object end flushes the writer and pumps the message loop; this is where timer
            /// ticks and UI events can run in the middle of an export.
            /// </summary>
            public void WriteObjectEndElement()
            {
                this._xmlWriter.WriteEndElement();
                this._xmlWriter.Flush();
                System.Windows.Forms.Application.DoEvents();
            }

            public void WriteProperty()
            {
                WriteProperty(Name, Type, Value);
            }

            public void WriteProperty(String name, String type, String value)
            {
                WriteProperty(name, type, value, null);
            }

            /// <summary>
            /// Trims the value and writes a null or empty value as the empty marker instead of a
            /// Значение element. With a non-empty ordinal and a non-empty value the property is
            /// wrapped in its own Ссылка; (Код, Строка, 643, 12) gives a Ссылка with Нпп 12 around
            /// a Свойство holding Значение 643.
            /// </summary>
            public void WriteProperty(String name, String type, String value, String ordinal)
            {
                if (value != null)
                    value = value.Trim();
                // The wrapping needs both a non-empty ordinal and a non-empty value; the same test
                // closes the wrapper below.
                if ((!String.IsNullOrEmpty(ordinal)) && (!String.IsNullOrEmpty(value)))
                {
                    this._xmlWriter.WriteStartElement(XMLObject.LINK);
                    this._xmlWriter.WriteAttributeString(XMLObject.ORDINAL, ordinal);
                }
                _xmlWriter.WriteStartElement(XMLObject.PROPERTY);
                _xmlWriter.WriteAttributeString(XMLObject.NAME, name);
                _xmlWriter.WriteAttributeString(XMLObject.TYPE, type);

                // The test runs on the trimmed value, so a value of spaces only is written as
                // empty.
                if (String.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(XMLObject.EMPTY);
                    _xmlWriter.WriteEndElement();
                }
                else
                {
                    _xmlWriter.WriteStartElement(XMLObject.VALUE);
                    // WriteString escapes the text, unlike WritePropertyRaw.
                    _xmlWriter.WriteString(value);
                    _xmlWriter.WriteEndElement();
                }

                _xmlWriter.WriteEndElement();
                if ((!String.IsNullOrEmpty(ordinal)) && (!String.IsNullOrEmpty(value)))
                {
                    this._xmlWriter.WriteEndElement();
                }
            }

            /// <summary>
            /// Writes value unescaped as the property's content, so it must already be well-formed
            /// XML, such as a stored Ссылка snippet. A null or empty value gives the empty marker.
            /// </summary>
            public void WritePropertyRaw(string name, string type, string value)
            {
                this._xmlWriter.WriteStartElement(XMLObject.PROPERTY);
                this._xmlWriter.WriteAttributeString(XMLObject.NAME, name);
                this._xmlWriter.WriteAttributeString(XMLObject.TYPE, type);
                if (!String.IsNullOrEmpty(value))
                {
                    this._xmlWriter.WriteRaw(value);
                }
                else
                {
                    this._xmlWriter.WriteStartElement(XMLObject.EMPTY);
                    this._xmlWriter.WriteEndElement();
                }
                this._xmlWriter.WriteEndElement();
            }

            public void WritePropertyStartElement(string name, string type)
            {
                this._xmlWriter.WriteStartElement(XMLObject.PROPERTY);
                this._xmlWriter.WriteAttributeString(XMLObject.NAME, name);
                this._xmlWriter.WriteAttributeString(XMLObject.TYPE, type);
            }

            public void WritePropertyEndElement()
            {
                this._xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// WriteLinkStartElement and WriteLinkEndElement bracket the properties that identify
            /// an object; the stored Dict* snippets repeat what is written between them.
            /// </summary>
            public void WriteLinkStartElement(string ordinal)
            {
                this._xmlWriter.WriteStartElement(XMLObject.LINK);
                this._xmlWriter.WriteAttributeString(XMLObject.ORDINAL, ordinal);
            }

            public void WriteLinkEndElement()
            {
                this._xmlWriter.WriteEndElement();
            }
        }

        //typed dictionary with replace
        public class DictionaryW<TKey, TValue> : Dictionary<TKey, TValue>
        {
            /// <summary>
            /// Add hides the base method instead of overriding it: a duplicate key is logged and
            /// its value replaced instead of throwing. This applies only where the static type is
            /// DictionaryW, which includes collection initializers of a DictionaryW; code that sees
            /// it as a Dictionary gets the throwing base Add.
            /// </summary>
            public void Add(TKey key, TValue value)
            {
                // The log message builds its text with key.ToString() and value.ToString().
                if (ContainsKey(key))
                {
                    Logger.RegisterMessage(this, string.Format("Duplicate record: Key - {0}, Value - {1}. Possible wrong references in export file.",
                                                           key.ToString(), value.ToString()));
                    this.Remove(key);
                }
                base.Add(key, value);
            }
        }

        /// <summary>
        /// Holds one firm's exported values; fields never assigned stay null and are exported as
        /// the empty marker.
        /// </summary>
        private struct Firm
        {
            public String Name;
            public String RegistrationDate;
            public String MainBankAccount; //ОсновнойБанковскийСчет
            public String Prefix;//Префикс 
            public String OKPO;//КодПоОКПО
            public String NameApprovementDocument; //СвидетельствоНаименованиеОргана
            public String INN;//ИНН
            public String KPP;//КПП
            public String Deleted;//ПометкаУдаления
            public String Code;//Код
            public String PartnerKind;//ЮрФизЛицо
            public String OKONH;//КодОКОНХ
            public String FullName;//НаименованиеПолное
            public String AltCode;
        }

        /// <summary>
        /// Holds one goods row's exported values; Parent is the group's export key and VATValue the
        /// TaxGroup ID.
        /// </summary>
        private struct Item
        {
            public String Code;//Код
            public String Name;//Наименование
            public String IsGroup;//ЭтоГруппа
            public String Parent;//Родитель
            public String ItemType;//ТипНоменклатуры
            public String VATValue;//СтавкаНДС
            public String FullName;//НаименованиеПолное
            public String MeasureCode;//БазоваяЕдиницаИзмерения
            public String Country;//СтранаПроисхождения
            public String IsService;//Услуга
            public String NomenclatureGroup;//НоменклатурнаяГруппа
            public String Comment;//Комментарий
            public String CustomDeclarationNumber; //НомерГТД
            public String Deleted;//ПометкаУдаления
            public String AltCode;
        }

        /// <summary>
        /// Holds one partner's exported values; the contact and bank fields end up only in the
        /// comment built by WritePartner.
        /// </summary>
        private struct Partner
        {
            public String Code;//Код
            public String PartnerKind;//ЮрФизЛицо
            public String IDDoc;//ДокументУдостоверяющийЛичность
            public String MainContact;//ОсновноеКонтактноеЛицо
            public String FullName;//НаименованиеПолное
            public String INN;//ИНН
            public String OKPO;//КодПоОКПО
            public String Name;//Наименование
            public String IsGroup;//ЭтоГруппа
            public String Parent;//Родитель
            public String Comment;//Комментарий
            public String Deleted;//ПометкаУдаления
            public String KPP;//КПП
            public String ContragentType;
            public String ContactPerson;//Контактное лицо
            public String City;//Город
            public String Address;//Адрес
            public String Phone;//Телефон
            public String AccountNumber;//НомерСчета
            public String BankName;//Банк
            public String BIK;//БИК

            public String AltCode;
        }

        /// <summary>
        /// This struct is named Object, so inside this class Object means the struct, while
        /// lowercase object still means System.Object.
        /// </summary>
        private struct Object
        {
            public String Code;//Код
            public String Name;//Наименование
            public String Type;//ВидСклада
            public String MOL;//Ответственный
            public String PriceType;//ТипЦенРозничнойТорговли
            public String IsGroup;//ЭтоГруппа
            public String Comment;//Комментарий
            public String Deleted;//ПометкаУдаления
            public String AltCode;
        }

        /// <summary>
        /// Shared by item and partner groups; Parent holds the parent's export key, empty for a
        /// root group.
        /// </summary>
        private struct Group
        {
            public String Code; //Код
            public String Name; //Наименование
            public String IsGroup; //ЭтоГруппа
            public String Parent; //Родитель
            public String Deleted; //ПометкаУдаления
            public String FullGroupPath;
            public String AltCode;
        }

        /// <summary>
        /// Holds one measure; Code, Name and FullName all receive the same upper-cased Measure1
        /// text.
        /// </summary>
        private struct Measure
        {
            public String Code; //Код
            public String Name; //Наименование
            public String Deleted; //ПометкаУдаления
            public String FullName; //НаименованиеПолное
            public String AltCode;
        }

        /// <summary>
        /// Holds one currency; AltCode keeps the database key after Code is replaced by a
        /// classifier code.
        /// </summary>
        private struct Currency
        {
            public String Code; //- Строка(9) Код валюты по классификатору валют ОКВ (обязательный) 
            public String Deleted; //ПометкаУдаления
            public String Name; //Наименование
            public String FullName;
            public String AltCode;
        }

        /// <summary>
        /// Holds the single price type written by SelectPriceType.
        /// </summary>
        private struct PriceType
        {
            public String Code; //Код
            public String Name; //Наименование
            public String Deleted; //ПометкаУдаления
            public String Comment; //Комментарий
            public String AltCode;
        }

        /// <summary>
        /// Holds the values written by WriteVATCalculationMode.
        /// </summary>
        private struct VATCalculationMode
        {
            public String VAT; //СтавкаНДС
            public String VATIncluded; //СуммаВключаетНДС
            public String Code; //Код
            public String Name; //Наименование
            public String AltCode;
        }

        /// <summary>
        /// Holds one VAT group: ID in Code, rate text in VATValue.
        /// </summary>
        private struct VAT
        {
            public String VATValue; //СтавкаНДС
            public String Code; //Код
            public String Name; //Наименование
            public String AltCode;
        }

        /// <summary>
        /// Mutable value type: WriteDocument receives its own copy, so its changes to DocType or
        /// Items stay in that copy and do not reach the caller's variable.
        /// </summary>
        private struct Document
        {
            public string Date;
            public string Number;
            public string Firm;

            public string OperationKind;
            public List<DocumentItem> Items;

            public String Mod;
            public String Rate;
            public String IsVATUsed;
            public String IsVATIncluded;
            public String Sum;
            public String PartnerPaymentsAccount;
            public String Deleted;
            public String IsUsedByTaxAccounting;
            public String IsVATIncludedInSum;
            public String IncomingInvoiceNumber;
            public String IncomingInvoivceDate;

            public string ObjectID;
            public String Currency;
            public String Contract;
            public string PartnerID;
            public string PriceType;
            public String Comments;
            public string OutgoingOperationType;
            public string Consignee;
            public MIOperation DocType;
            public string SumIn;
            public string SumOut;
            public string GoodID;
            public string GoodQtty;
            public double QuantityRatio;
            public string BaseDocument;
        }

        /// <summary>
        /// Value type, so items taken from a list are copies; in the stock-taking branch
        /// ContAccount is set on the copy that goes into the new list.
        /// </summary>
        private struct DocumentItem
        {
            public String Code;
            public String Qtty;
            public String Price;
            public String Sum;
            public String VATSum;
            public String CustomDeclaration;
            public String VATAccount;
            public String TaxAccount;
            public String SourceDocId;
            public String ContAccount;

            public String VAT;
            public String PriceIn;
            public String PriceOut;
            public String VATIn;
            public String VATOut;
            public String SumIn;
            public String SumOut;


        }

        /// <summary>
        /// One modifier from dictionary.xml: Name and Type are the property written, DocumentName
        /// the target type it belongs to, Expression the scalar SQL and TablePart whether it
        /// applies per line.
        /// </summary>
        internal class DocumentObject
        {
            public string Name;
            public bool TablePart;
            public string DocumentName;
            public string Expression;
            public string Type;
            public string Value;
        }

        /// <summary>
        /// Named list types for the modifier definitions and for their evaluated values.
        /// </summary>
        internal class DocumentObjects : List<DocumentObject> { }

        /// <summary>
        /// One evaluated modifier: ID is the document number, or the document number plus the item
        /// code for a row modifier.
        /// </summary>
        internal class DocumentObjectValue
        {
            public string ID;
            public string Value;
            public DocumentObject Modifier;
        }

        internal class DocumentObjectValues : List<DocumentObjectValue> { }

        /// <summary>
        /// UTF-8, set in the constructor; used for the exported XML and by the MD5 helpers.
        /// </summary>
        private Encoding defaultEncoding;

        private String _Customers;
        private String _POAs;
        private String _Orders;

        private String matchString;
        private Double matchValue;
        /// <summary>
        /// Names deleted from folderToWatch by zip_SaveProgress once a ZIP save completes.
        /// </summary>
        private List<String> filesList;
        private JalreTia.Operations.OrderOperation _orderOperation;
        private JalreTia.Operations.SaleOperation _saleOperation;
        private JalreTia.Operations.RefundOperation _refundOperation;
        private JalreTia.Operations.WasteOperation _wasteOperation;
        private JalreTia.Operations.WriteOffOperation _writeOffOperation;
        private JalreTia.Operations.RevisionOperation _revisionOperation;
        private JalreTia.Operations.DeliveryOperation _deliveryOperation;
        private JalreTia.Operations.TransferOperation _transferOperation;
        private JalreTia.Operations.WarehouseProOperation _warehouseProOperation;
        private String folderToWrite;
        private String folderToWatch;
        /// <summary>
        /// Used as the archive file name by MakeArchive.
        /// </summary>
        private String sequenceNumber;
        private List<JalreTia.Client> actualClients;
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// Shared by both data timer handlers; true while one of them is running.
        /// </summary>
        private bool deviceBusy;
        /// <summary>
        /// Name of the archive subfolder under GlobalExchangeFolder.
        /// </summary>
        private String ArchiveDirectory = "Archive";
        private Sftp sshCp;

        /// <summary>
        /// Set during zip saving and cleared on Saving_Completed; WaitForZip polls it.
        /// </summary>
        private bool zipIsWorking = false;
        /// <summary>
        /// Set at start from DocumentTypesList; it switches SelectOperations to grouping sales and
        /// refunds by ECRID.
        /// </summary>
        private Boolean CDR = false;
        /// <summary>
        /// Running Нпп counter. Each object and contract takes the next value, and each Dict*
        /// snippet embeds the value that was current when its object was written.
        /// </summary>
        private int LinkNumber;
        /// <summary>
        /// Writer of the main exchange file, open only during SendDataToERP; the writer methods
        /// build their XMLObject on it.
        /// </summary>
        private XmlWriter __xmlWriter;

        /// <summary>
        /// Each map goes from an export code to the raw Ссылка snippet of the written object,
        /// except DictVAT, which holds rate names. Each is recreated by its Select method with an
        /// empty key mapped to an empty value.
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
        /// Contract snippets keyed by partner code plus contract key, recreated per export by
        /// SendDataToERP.
        /// </summary>
        private DictionaryW<string, string> DictContracts;

        private String ApplicationExchangeFolder;
        /// <summary>
        /// Target type to rule name; written into the ИмяПравила attribute of each object.
        /// </summary>
        public DictionaryW<string, string> ExchangeRules;
        private DictionaryW<MIOperation, string> OperationLink;
        private DictionaryW<string, string> Guides;
        /// <summary>
        /// Static, so one instance's InitRules replaces it for all instances.
        /// </summary>
        private static DictionaryW<string, string> Fields;
        /// <summary>
        /// Evaluated modifier values, filled by the ModifierExpression methods and read by
        /// WriteDocument; entries persist across exports, replaced per document and modifier.
        /// </summary>
        private DocumentObjectValues _modifiersValues;
        /// <summary>
        /// Modifier definitions read from dictionary.xml by InitRules.
        /// </summary>
        private DocumentObjects _documentModifiers;
        #endregion

        /// <summary>
        /// Returns the configured name for fieldName from Fields, or fieldName itself when there is
        /// no mapping. Fields is created by InitRules, so calling this before any instance exists
        /// throws.
        /// </summary>
        public static String GetFieldName(String fieldName)
        {
            string value = "";
            if (Fields.TryGetValue(fieldName, out value))
                return value;
            else
                return fieldName;
        }

    }
}

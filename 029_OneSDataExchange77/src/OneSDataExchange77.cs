/*
 * Exports warehouse data from the database reached through GlobalData.WHPro into an XML exchange
 * file in the ФайлОбмена format, and runs that export as a DeviceServer driven by Windows Forms
 * timers. StartWorking sets up folders and timers; each send tick calls SendDataToERP, which
 * writes the file header, copies a conversion-rules file in raw, then writes reference catalogs,
 * groups, partners, storage places and goods before the documents. Each Write* method takes the
 * next LinkNumber as the object's Нпп and stores a ready-made Ссылка fragment in one of the Dict*
 * tables, keyed by the source code, so later objects embed it through WritePropertyRaw; the
 * Select* calls therefore depend on the order SendDataToERP uses. The names of 1C types, rules and
 * fields start as defaults in InitRules, and dictionary.xml in the application Exchange folder can
 * override them and add SQL-driven extra document properties. SFTP transfer, zip archiving and
 * checksum helpers work on the same exchange folders.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Data;
using System.Security.Cryptography;
using System.Reflection;
using System.Threading;
using Telbebex.Common;
using Telbebex.Data;
using Telbebex.Nomenclatures;
using SharpSsh;
using Ssh;

using JalreTia;
using JalreTia.Operations;
using JalreTia.Managers;

using Ionic.Zip;

namespace OneSDataExchange77
{
    /// <summary>
    /// Server for data exchange with 1C v7.7 ERP
    /// </summary>
	public class OneSDataExchange77 : DeviceServer
	{
		#region Variable Declarations
        /// <summary>
        /// Server name
        /// </summary>
        public const string SERVER_TYPE_NAME = "1C v7.7 Data Exchange";
        /// <summary>
        /// Encoding for temporary string processing
        /// </summary>
        private Encoding defaultEncoding;

        /// <summary>
        /// Name of table for client data
        /// </summary>
        private string _Customers;
        /// <summary>
        /// Name of table for poa data
        /// </summary>
        private string _POAs;
        /// <summary>
        /// Name of table for orders data
        /// </summary>
        private string _Orders;

        private string matchString;
        private double matchValue;

        /// <summary>
        /// Names of files under folderToWatch that zip_SaveProgress deletes once an archive save
        /// completes; entries whose name contains "status" are left in place.
        /// </summary>
        private List<string> filesList;

        // Wareghouse agents
        private OrderOperation _orderOperation;
        private SaleOperation _saleOperation;
        private RefundOperation _refundOperation;
        private WasteOperation _wasteOperation;
        private WriteOffOperation _writeOffOperation;
        private RevisionOperation _revisionOperation;
        private DeliveryOperation _deliveryOperation;
        private TransferOperation _transferOperation;
        private WarehouseProOperation _warehouseProOperation;

        /// <summary>
        /// Set by StartWorking to the IN and OUT subfolders of GlobalExchangeFolder; folderToWatch
        /// is where PreProcessFTP downloads remote files and where PostProcessFTP looks for
        /// *.status files to upload.
        /// </summary>
        private string folderToWrite;
        private string folderToWatch;
        /// <summary>
        /// Used as the archive file name in MakeArchive, giving "&lt;sequenceNumber&gt;.zip" under
        /// the Archive folder.
        /// </summary>
        private string sequenceNumber;

        private List<JalreTia.Client> actualClients;

        /// <summary>
        /// All three are Windows Forms timers, so their Tick handlers run on the UI thread; they
        /// are created in StartWorking and set to null in StopWorking.
        /// </summary>
        private System.Windows.Forms.Timer SendDataTimer;
        private System.Windows.Forms.Timer GetDataTimer;
        /// <summary>
        /// ThreadTimer checks every second whether SendDataTimer.Tag has turned true and then stops
        /// the whole server.
        /// </summary>
        private System.Windows.Forms.Timer ThreadTimer;

        /// <summary>
        /// Set while a send or get tick is working; a tick of the other timer returns at once while
        /// it is true, because the Application.DoEvents calls inside the export let further timer
        /// messages run in the middle of it.
        /// </summary>
        private bool deviceBusy;

        /// <summary>
        /// Folder name under GlobalExchangeFolder where MakeArchive stores zip files, with one
        /// subfolder per archived folder.
        /// </summary>
        private string ArchiveDirectory = "Archive";

        /// <summary>
        /// Created on first use by CheckSFTP from FTPServerAddress, UserLogin and UserPassword and
        /// then kept; StopWorking closes the session when it is connected.
        /// </summary>
        private Sftp sshCp = null;

        /// <summary>
        /// Raised by every zip_SaveProgress event and cleared on Saving_Completed; WaitForZip polls
        /// it.
        /// </summary>
        private bool zipIsWorking = false;

        // Link Number
        private int LinkNumber;

        // XMLWriter
        private System.Xml.XmlWriter __xmlWriter;

        /// <summary>
        /// Each Dict* table maps a source key (a code, ID or measure text) to a ready-made Ссылка
        /// fragment that points, by Нпп, at the object already written for it, and WritePropertyRaw
        /// copies that fragment into later objects unescaped. Every table is created with an "" key
        /// mapped to "", so an empty key yields an empty value and the property comes out as Пусто.
        /// A key that is missing throws KeyNotFoundException at the lookup.
        /// </summary>
        private DictionaryW<string, string> DictVAT;
        private DictionaryW<string, string> DictCurrency;
        /// <summary>
        /// Keyed by Prefix plus the goods group ID shifted by 100000, the same form SelectItems
        /// builds from ABS(GroupID) + 100000, so goods find their parent group.
        /// </summary>
        private DictionaryW<string, string> DictItemGroups;
        private DictionaryW<string, string> DictPartnerGroups;
        /// <summary>
        /// Keyed by the exported partner code, Prefix + GetMyID, which is the form every
        /// DataProcessing* method puts into Document.PartnerID.
        /// </summary>
        private DictionaryW<string, string> DictPartners;
        /// <summary>
        /// Keyed by Prefix + GetMyID of the storage place; transfer documents also look up their
        /// receiving place here through PartnerID.
        /// </summary>
        private DictionaryW<string, string> DictObjects;
        /// <summary>
        /// Keyed by Prefix + GetMyID of the good, the form DocumentItem.Code takes in every
        /// DataProcessing* method.
        /// </summary>
        private DictionaryW<string, string> DictItems;
        private DictionaryW<string, string> DictOperations;
        /// <summary>
        /// Keyed by the upper-cased Measure1 text, not by the numeric code written into the object,
        /// so goods find their unit by the same text they carry.
        /// </summary>
        private DictionaryW<string, string> DictMeasures;
        private DictionaryW<string, string> DictVATCalculationMode;
        /// <summary>
        /// Holds the single price type with key "1" that storage places and sale-like documents
        /// refer to.
        /// </summary>
        private DictionaryW<string, string> DictPriceType;
        private DictionaryW<string, string> DictNomType;

        // Structures
        private struct Measure
        {
            public string Code;
            public string Name;
            public string FullName;
        }

        /// <summary>
        /// Rate record for one VAT group; an empty VATValue marks the extra "БезНДС" entry that
        /// SelectVATs adds with code "100".
        /// </summary>
        private struct VAT
        {
            public string VATValue;
            public string Code;
            public string Name;
        }

        /// <summary>
        /// Deleted and FileName are not filled by SelectCurrencies, so those two properties are
        /// written as Пусто.
        /// </summary>
        private struct Currency
        {
            public string Code;
            public string Deleted;
            public string Name;
            public string FileName;
            public string FullName;
        }

        private struct Group
        {
            public string Code;
            public string Name;
            public string IsGroup;
            public string Parent;
        }

        /// <summary>
        /// Parent, VATValue, CurrencyCode and MeasureCode hold keys into DictItemGroups, DictVAT,
        /// DictCurrency and DictMeasures, resolved to reference fragments in WriteItem.
        /// </summary>
        private struct Item
        {
            public string Code;
            public string Name;
            public string IsGroup;
            public string Parent;
            public string ItemType;
            public string NomenclatureType;
            public string VATValue;
            public string FullName;
            public string CurrencyCode;
            public string MeasureCode;
            public string NomenclatureKind;
        }

        /// <summary>
        /// The VAT member is not read by WriteVATCalculationMode, which writes the rate property as
        /// empty in every case.
        /// </summary>
        private struct VATCalculationMode
        {
            public string VAT;
            public string VATIncluded;
            public string Code;
            public string Name;
        }

        private struct PriceType
        {
            public string Code;
            public string Name;
            public string Comment;
        }

        private struct NomanclatureType
        {
            public string Code;
            public string Name;
            public string NomanclatureKind;
        }

        /// <summary>
        /// IsGroup is not filled for partners, so ЭтоГруппа is written as Пусто; Parent is a key
        /// into DictPartnerGroups.
        /// </summary>
        private struct Partner
        {
            public string Code;
            public string Address;
            public string PartnerKind;
            public string IDDOCDate;
            public string IDDOCSource;
            public string IDDOCNumber;
            public string IDDOCSerial;
            public string MainContract;
            public string FullName;
            public string Phone;
            public string PostAddress;
            public string INN;
            public string Name;
            public string IsGroup;
            public string Parent;
        }

        /// <summary>
        /// Collects one document before WriteDocument writes it; string values are already
        /// formatted for the XML, and PartnerID and ObjectID are keys into DictPartners and
        /// DictObjects, with transfers looking PartnerID up in DictObjects instead.
        /// </summary>
        private struct Document
        {
            public string Date;
            private string Nothing;
            public string Number;
            public List<DocumentItem> Items;
            public string Contract;
            public string Rate;
            public string VATCalculationMode;
            public string PriceType;
            public string IncomingNumber;
            public string IncomingInvoivceDateAndNumber;
            public string XMLObjectVersion;
            public string Comments;
            public string ObjectID;
            public string IncomingOperationType;
            public string OutgoingOperationType;
            public string PartnerID;
            public string Consignee;
            /// <summary>
            /// Chooses the OperationLink entry, the header and row layout in WriteDocument and the
            /// DocumentTypesList entry that lets the document through.
            /// </summary>
            public MIOperation DocType;
            public string Sum;
            public string SumIn;
            public string SumOut;
            public string Currency;
            private double d;
            /// <summary>
            /// Share of a product row's quantity in the total quantity of its production operation;
            /// material quantities are multiplied by it.
            /// </summary>
            public double K
            {
                get
                {
                    return d;
                }
                set
                {
                    d = value;
                }
            }
        }

        /// <summary>
        /// MOL is not filled, so МОЛ is written as Пусто; PriceType is a key into DictPriceType.
        /// </summary>
        private struct Object
        {
            public string Code;
            public string Name;
            public string Type;
            public string MOL;
            public string PriceType;
        }

        /// <summary>
        /// One line of a document. For production documents CustomDeclaration marks the line as
        /// product "G" or material "M", and PriceIn then holds the line's total cost instead of a
        /// unit price.
        /// </summary>
        private struct DocumentItem
        {
            public string Code;
            public string Qtty;
            public string Price;
            public string Sum;
            public string VAT;
            public string Total;
            public string CustomDeclaration;
            public string SumIn;
            public string SumOut;
            public string VATIn;
            public string VATOut;
            public string PriceIn;
            public string PriceOut;
            /// <summary>
            /// True when the material good has any operation of type 21 or 23; WriteDocument uses
            /// it to pick the credit account of the material record.
            /// </summary>
            public bool HasReceipt;
        }
        /// <summary>
        /// XML Object class
        /// </summary>
        internal class XMLObject
        {
            /// <summary>
            /// All output goes to the writer passed to the constructor; WriteDocument passes a
            /// fragment writer over a StringBuilder, while the catalog writers pass the export file
            /// writer directly.
            /// </summary>
            private System.Xml.XmlWriter _xmlWriter;

            /// <summary>
            /// Element and attribute names of the exchange format: PROPERTY, NAME, TYPE, VALUE and
            /// EMPTY build every property, LINK and ORDINAL build references.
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

            /// <summary>
            /// Read only by the parameterless WriteProperty overload.
            /// </summary>
            public string Name;
            public string Type;
            public string Value;
            public string Ordinal;
            public string RuleName;

            public XMLObject(System.Xml.XmlWriter xmlWriter)
            {
                _xmlWriter = xmlWriter;
            }

            /// <summary>
            /// The Имя attribute repeats the element name; every call must be matched by
            /// WriteTablePartEndElement, because each end method just closes the innermost open
            /// element.
            /// </summary>
            public void WriteTablePartStartElement()
            {
                _xmlWriter.WriteStartElement(TABLEPART);
                _xmlWriter.WriteAttributeString(NAME, TABLEPART);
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
            /// Opens an Объект element whose Нпп is the ordinal later quoted in Ссылка fragments;
            /// the caller closes it with WriteObjectEndElement.
            /// </summary>
            public void WriteObjectStartElement(string ordinal, string type, string rule)
            {
                _xmlWriter.WriteStartElement(OBJECT);
                _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
                _xmlWriter.WriteAttributeString(TYPE, type);
                _xmlWriter.WriteAttributeString(RULENAME, rule);
            }

            /// <summary>
            /// Flushing after each object pushes it to the underlying output, and DoEvents keeps
            /// the window responsive during a long export.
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
            /// When both an ordinal and a value are present, the property is wrapped in a Ссылка
            /// with that Нпп, marking it as the key the object is matched by. For example name
            /// "Код", type "Строка", value " 42 " and ordinal "7" give &lt;Ссылка
            /// Нпп="7"&gt;&lt;Свойство Имя="Код"
            /// Тип="Строка"&gt;&lt;Значение&gt;42&lt;/Значение&gt;&lt;/Свойство&gt;&lt;/Ссылка&gt;.
            /// </summary>
            public void WriteProperty(string name, string type, string value, string ordinal)
            {
                // The name passes through GetFieldName first, so a Fields mapping loaded from
                // dictionary.xml can rename any property written by this class.
                name = OneSDataExchange77.GetFieldName(name);
                if (value != null)
                    value = value.Trim();

                if (!string.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(LINK);
                    _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
                }
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);
                // Null, empty and, after trimming, whitespace-only values all become an empty
                // Пусто element instead of a Значение.
                if (string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(EMPTY);
                    // <Свойство Имя="Родитель" Тип="ОбъектСсылкаНоменклатура"><Пусто/></Свойство>
                    _xmlWriter.WriteEndElement();
                }
                else
                {
                    _xmlWriter.WriteStartElement(VALUE);
                    _xmlWriter.WriteString(value);
                    _xmlWriter.WriteEndElement();
                }
                _xmlWriter.WriteEndElement();
                // Closes the Ссылка only when the same test opened it, so the elements stay
                // balanced.
                if (!string.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteEndElement();
                }
            }

            /// <summary>
            /// Unlike the four-argument form, always wraps the property in a Ссылка, even when the
            /// value is empty; WriteVAT relies on this for the entry that has no rate. The last
            /// argument is not read.
            /// </summary>
            public void WriteProperty(string name, string type, string value, string ordinal, bool requred)
            {
                name = OneSDataExchange77.GetFieldName(name);
                if (value != null)
                    value = value.Trim();

                _xmlWriter.WriteStartElement(LINK);
                _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);
                if (string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(EMPTY);
                    // <Свойство Имя="Родитель" Тип="ОбъектСсылкаНоменклатура"><Пусто/></Свойство>
                    _xmlWriter.WriteEndElement();
                }
                else
                {
                    _xmlWriter.WriteStartElement(VALUE);
                    _xmlWriter.WriteString(value);
                    _xmlWriter.WriteEndElement();
                }
                _xmlWriter.WriteEndElement();
                _xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// The value is copied as raw markup without escaping, so it must be well-formed XML,
            /// such as a fragment from one of the Dict* tables; a null or empty value gives Пусто.
            /// </summary>
            public void WritePropertyRaw(string name, string type, string value)
            {
                name = OneSDataExchange77.GetFieldName(name);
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
                    // <Свойство Имя="Родитель" Тип="ОбъектСсылкаНоменклатура"><Пусто/></Свойство>
                    _xmlWriter.WriteEndElement();
                }

                _xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// Opens a property whose content the caller writes itself and then closes with
            /// WritePropertyEndElement.
            /// </summary>
            public void WritePropertyStartElement(string name, string type)
            {
                name = OneSDataExchange77.GetFieldName(name);
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);
            }

            public void WritePropertyEndElement()
            {
                _xmlWriter.WriteEndElement();
            }

            /// <summary>
            /// Lets a caller group several properties under one Ссылка, as WriteVATCalculationMode
            /// and WriteDocument do for their matching keys.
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

        // Струкура дополнительного плагина обмена с 1С
        public DictionaryW<string, string> ExchangeRules;

        /// <summary>
        /// Maps each operation to the 1C document type it is exported as; several operations share
        /// a type, and WriteDocument, ModifierExpression and ModifierExpressionItem look the
        /// document's type up here.
        /// </summary>
        private DictionaryW<MIOperation, string> OperationLink;

        /// <summary>
        /// Maps neutral names such as "Partner" or "VAT" to the 1C reference or enumeration type
        /// written in the Тип attribute; each default value is also an ExchangeRules key.
        /// </summary>
        private DictionaryW<string, string> Guides;

        /// <summary>
        /// Static, so it is shared by every instance and read by the static GetFieldName; InitRules
        /// replaces it on each construction.
        /// </summary>
        private static DictionaryW<string, string> Fields;

        /// <summary>
        /// The application's own Exchange folder, holding dictionary.xml and the
        /// ExchangeRules7.7.xml that SendDataToERP copies into every export.
        /// </summary>
        private string ApplicationExchangeFolder;

        // Dunamic properties
        internal class DocumentObject
        {
            /// <summary>
            /// Describes one extra property read from dictionary.xml: its name, the document type
            /// section it came from, the SQL expression that yields its value, its 1C type, and
            /// whether it belongs to the table part.
            /// </summary>
            public string Name;
            public bool TablePart;
            public string DocumentName;
            public string Expression;
            public string Type;
            public string Value;
        }

        internal class DocumentObjectValue
        {
            /// <summary>
            /// ID is the document number for header values, or the document number followed by the
            /// item code for table-part values; WriteDocument selects values by comparing it.
            /// </summary>
            public string ID;
            public string Value;
            public DocumentObject Modifier;
        }

        internal class DocumentObjects : List<DocumentObject>
        {
        }

        internal class DocumentObjectValues : List<DocumentObjectValue>
        {
        }

        /// <summary>
        /// Values computed by ModifierExpression and ModifierExpressionItem; kept across documents
        /// and export runs, with at most one value per ID and modifier.
        /// </summary>
        private DocumentObjectValues _modifiersValues;

        /// <summary>
        /// Filled by InitRules from the document-type sections of dictionary.xml.
        /// </summary>
        private DocumentObjects _documentModifiers;
        #endregion
        /// <summary>
        /// Returns the field name for serialization
        /// </summary>
        /// <param name="fieldName"></param>
        /// <returns></returns>
        public static string GetFieldName(string fieldName)
        {
            // Returns the replacement from Fields when one was loaded for the name, otherwise the
            // name unchanged; with no Fields section "Код" stays "Код".
            string oneSFieldName = "";
            if (Fields.TryGetValue(fieldName, out oneSFieldName))
                return oneSFieldName; 
            else
                return fieldName;
        }

        #region Class Constructor

        /// <summary>
        /// Class constructor
        /// </summary>
        public OneSDataExchange77()
            : base()
        {
            /// Defines the properties, avaliable in Company Properties panel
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
            
            /// Multidevice flag is set to false
            MultiDevice = false;

            /// Supported interface types
            SupportedInterfaces = new List<Interfaces>() { Interfaces.Serial, Interfaces.File };

            // UTF-8 is used for the export file and for turning file text back into bytes in the
            // MD5 helpers.
            defaultEncoding = Encoding.GetEncoding("utf-8");

            #region Assembly Version
            /// Get executable assembly version
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
            #endregion
            // Formed by plain concatenation, so AppWorkingFolder is expected to end with a path
            // separator; the folder is created when missing because InitRules reads dictionary.xml
            // from it next.
            ApplicationExchangeFolder = JalreTia.GlobalData.AppWorkingFolder + "Exchange";
            if (!Directory.Exists(ApplicationExchangeFolder)) Directory.CreateDirectory(ApplicationExchangeFolder);
            // Runs after the folder exists; it resets ExchangeRules, OperationLink, Guides, Fields
            // and both modifier lists before reading dictionary.xml.
            InitRules();
        }

        private void InitRules()
        {
            #region Rules Init
            // Локальные значения правил обмена
            ExchangeRules = new DictionaryW<string, string>()
            {
                {"СправочникСсылка.Валюты", "Валюты"},
                {"СправочникСсылка.Договоры", "Договоры"},
                {"СправочникСсылка.ВидыНоменклатуры", "ВидыНоменклатуры"},
                {"СправочникСсылка.Сотрудники", "Сотрудники"},
                {"СправочникСсылка.Контрагенты", "Контрагенты"},
                {"СправочникСсылка.МестаХранения", "МестаХранения"},
                {"СправочникСсылка.СтавкиНДС", "СтавкиНДС"},
                {"СправочникСсылка.Цены", "Цены"},
                {"СправочникСсылка.ВариантыРасчетаНалогов", "ВариантыРасчетаНалогов"},
                {"СправочникСсылка.ЕдиницыИзмерений", "ЕдиницыИзмерений"},
                {"СправочникСсылка.ТипыЦен", "ТипыЦен"},
                {"СправочникСсылка.ДвиженияДенежныхСредств", "ДвиженияДенежныхСредств"},
                {"СправочникСсылка.Номенклатура", "Номенклатура"},
                {"СправочникСсылка.ГТД", "ГТД"},
                {"СправочникСсылка.БанковскиеСчета", "БанковскиеСчета"},
                {"СправочникСсылка.Банки", "Банки"},
                {"СправочникСсылка.РасчетныеСчета", "РасчетныеСчета"},
                {"ДокументСсылка.ПродажаВРозницу", "ПродажаВРозницу"},
                {"ДокументСсылка.ОказаниеУслуг", "ОказаниеУслуг"},
                {"ДокументСсылка.ПоступлениеТоваров", "ПоступлениеТоваров"},
                {"ДокументСсылка.РасходнаяНакладная", "РасходнаяНакладная"},
                {"ДокументСсылка.ПеремещениеТоваров", "ПеремещениеТоваров"},
                {"ДокументСсылка.ПлатежноеПоручение", "ПлатежноеПоручение"},
                {"ДокументСсылка.ПриходныйОрдер", "ПриходныйОрдер"},
                {"ДокументСсылка.РасходныйОрдер", "РасходныйОрдер"},
                {"ДокументСсылка.Выписка", "Выписка"},
                {"ДокументСсылка.ИнвентаризацияТМЦ", "ИнвентаризацияТМЦ"},
                {"ДокументСсылка.БухгалтерскаяСправка", "БухгалтерскаяСправка"},

                {"ПеречислениеСсылка.ВидыКонтрагентов", "ВидыКонтрагентов"},
                {"ПеречислениеСсылка.ТипыСкладов", "ТипыСкладов"},
                {"ПеречислениеСсылка.ТипыБанковскихСчетов", "ТипыБанковскихСчетов"},
                {"ПеречислениеСсылка.ВидыПлатежа", "ВидыПлатежа"},
                {"ПеречислениеСсылка.ПодстановкаСуммыНДС", "ПодстановкаСуммыНДС"},
            };

            // A document whose DocType has no entry here throws KeyNotFoundException at the
            // lookups in WriteDocument and in the modifier methods.
            OperationLink = new DictionaryW<MIOperation, string>()
            {
                {MIOperation.Purchase, "ДокументСсылка.ПоступлениеТоваров"},
                {MIOperation.Sale, "ДокументСсылка.РасходнаяНакладная"},
                {MIOperation.Waste, "ДокументСсылка.РасходнаяНакладная"},
                {MIOperation.StockTaking, "ДокументСсылка.ИнвентаризацияТМЦ"},
                {MIOperation.Transfer, "ДокументСсылка.ПеремещениеТоваров"},
                {MIOperation.PointOfSale, "ДокументСсылка.ПродажаВРозницу"},
                {MIOperation.WriteOff, "ДокументСсылка.БухгалтерскаяСправка"},

                {MIOperation.Refund, "ДокументСсылка.ПоступлениеТоваров"},
                {MIOperation.DebitNote, "ДокументСсылка.РасходнаяНакладная"},

                {MIOperation.MoneyIn, "ДокументСсылка.ПриходныйОрдер"},
                {MIOperation.MoneyOut, "ДокументСсылка.РасходныйОрдер"},

                {MIOperation.Production2, "ДокументСсылка.БухгалтерскаяСправка"}
            };

            // Every default value is also a key of ExchangeRules, so ExchangeRules[Guides[name]]
            // finds a rule name for each catalog writer.
            Guides = new DictionaryW<string, string>()
            {
                {"Currency", "СправочникСсылка.Валюты"},
                {"Contract", "СправочникСсылка.Договоры"},
                {"NomenclatureType", "СправочникСсылка.ВидыНоменклатуры"},
                {"User", "СправочникСсылка.Сотрудники"},
                {"Partner", "СправочникСсылка.Контрагенты"},
                {"Object", "СправочникСсылка.МестаХранения"},
                {"VAT", "СправочникСсылка.СтавкиНДС"},
                {"Price", "СправочникСсылка.Цены"},
                {"VATCalculationType", "СправочникСсылка.ВариантыРасчетаНалогов"},
                {"Measure", "СправочникСсылка.ЕдиницыИзмерений"},
                {"PriceType", "СправочникСсылка.ТипыЦен"},
                {"CashFlow", "СправочникСсылка.ДвиженияДенежныхСредств"},
                {"Nomenclature", "СправочникСсылка.Номенклатура"},
                {"CustomDocument", "СправочникСсылка.ГТД"},
                {"BankAccount", "СправочникСсылка.БанковскиеСчета"},
                {"Bank", "СправочникСсылка.Банки"},
                {"Account", "СправочникСсылка.РасчетныеСчета"},
                {"PartnerType", "ПеречислениеСсылка.ВидыКонтрагентов"},
                {"ObjectType", "ПеречислениеСсылка.ТипыСкладов"},
                {"AccountType", "ПеречислениеСсылка.ТипыБанковскихСчетов"},
                {"PaymentType", "ПеречислениеСсылка.ВидыПлатежа"},
                {"VATSubstitution", "ПеречислениеСсылка.ПодстановкаСуммыНДС"}
            };

            // Starts empty, so field names pass through GetFieldName unchanged unless
            // dictionary.xml has a Fields section.
            Fields = new DictionaryW<string, string>();
            #endregion

            // Optional file; without it the defaults above stay as they are and no dynamic
            // properties exist.
            string path = ApplicationExchangeFolder + "\\dictionary.xml";

            // Recreated on each call, so modifiers read by an earlier InitRules are dropped.
            _documentModifiers = new DocumentObjects();
            _modifiersValues = new DocumentObjectValues();

            // A missing file leaves everything at the built-in defaults.
            if (File.Exists(path))
            {
                XmlDocument xmlDocument = new XmlDocument();
                try
                {
                    #region XML Load
                    xmlDocument.Load(path);
                    string ruleName = "";
                    string link = "";

                    // Only top-level nodes named Dictionary are read; the XML declaration and any
                    // other root content are skipped.
                    foreach (XmlNode propertyNode in xmlDocument.ChildNodes)
                    {
                        if (propertyNode.Name != "Dictionary")
                            continue;

                        foreach (XmlNode guide in propertyNode)
                        {
                            if (guide.Name == "xml")
                                continue;

                            // Данные обмена
                            switch (guide.Name)
                            {
                                // Each child's element name is a type name and its text the rule
                                // name; non-empty text replaces an existing rule or adds a new
                                // one, and empty text is ignored.
                                case "ExchangeRules":
                                    foreach (XmlNode exchangeRule in guide)
                                    {
                                        if (ExchangeRules.TryGetValue(exchangeRule.Name, out ruleName))
                                        {
                                            if (!string.IsNullOrEmpty(exchangeRule.InnerText))
                                                ExchangeRules[exchangeRule.Name] =
                                                    exchangeRule.InnerText.ToString();
                                        }
                                        else
                                        {
                                            if (!string.IsNullOrEmpty(exchangeRule.InnerText))
                                                ExchangeRules.Add(exchangeRule.Name.ToString(),
                                                                  exchangeRule.InnerText.ToString());
                                        }
                                    }
                                    break;

                                // Child elements are named like "MIOperation.Sale" and carry a 1C
                                // document type name as their text.
                                case "OperationLink":
                                    foreach (XmlNode operationLink in guide)
                                    {
                                        // A name not listed below leaves the value 0, so its text
                                        // is stored under the operation whose value is 0.
                                        MIOperation miOperation = 0;

                                        switch (operationLink.Name)
                                        {
                                            case "MIOperation.Purchase":
                                                miOperation = MIOperation.Purchase;
                                                break;
                                            case "MIOperation.Sale":
                                                miOperation = MIOperation.Sale;
                                                break;
                                            case "MIOperation.StockTaking":
                                                miOperation = MIOperation.StockTaking;
                                                break;
                                            case "MIOperation.Transfer":
                                                miOperation = MIOperation.Transfer;
                                                break;
                                            case "MIOperation.Refund":
                                                miOperation = MIOperation.Refund;
                                                break;
                                            case "MIOperation.Waste":
                                                miOperation = MIOperation.Waste;
                                                break;
                                            case "MIOperation.PointOfSale":
                                                miOperation = MIOperation.PointOfSale;
                                                break;
                                            case "MIOperation.WriteOff":
                                                miOperation = MIOperation.WriteOff;
                                                break;
                                            case "MIOperation.MoneyIn":
                                                miOperation = MIOperation.MoneyIn;
                                                break;
                                            case "MIOperation.MoneyOut":
                                                miOperation = MIOperation.MoneyOut;
                                                break;
                                        }
                                        // On success link holds the type name that is about to be
                                        // replaced.
                                        if (OperationLink.TryGetValue(miOperation, out link))
                                        {
                                            if (!string.IsNullOrEmpty(operationLink.InnerText))
                                            {
                                                // After the override, ExchangeRules gets an entry
                                                // keyed by the new type name whose value is the
                                                // replaced type name; DictionaryW.Add logs and
                                                // replaces a duplicate key instead of throwing.
                                                OperationLink[miOperation] = operationLink.InnerText.ToString();
                                                try
                                                {
                                                    ExchangeRules.Add(operationLink.InnerText, link);
                                                }
                                                catch (Exception ex)
                                                {
                                                    Logger.RegisterMessage(this, ex.Message);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (!string.IsNullOrEmpty(operationLink.InnerText))
                                                OperationLink.Add(miOperation, operationLink.InnerText.ToString());
                                        }
                                    }
                                    break;

                                // Same scheme as the OperationLink section, keyed by neutral names
                                // such as "Partner"; a name not yet known is added when its text
                                // is not empty.
                                case "Guides":
                                    foreach (XmlNode guidesItem in guide)
                                    {
                                        if (Guides.TryGetValue(guidesItem.Name, out link))
                                        {
                                            if (!string.IsNullOrEmpty(guidesItem.InnerText))
                                            {
                                                Guides[guidesItem.Name] = guidesItem.InnerText.ToString();
                                                try
                                                {
                                                    ExchangeRules.Add(guidesItem.InnerText, link);
                                                }
                                                catch (Exception ex)
                                                {
                                                    Logger.RegisterMessage(this, ex.Message);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (!string.IsNullOrEmpty(guidesItem.InnerText))
                                                Guides.Add(guidesItem.Name.ToString(), guidesItem.InnerText.ToString());
                                        }
                                    }
                                    break;

                                // Field renames that GetFieldName applies to every property
                                // written through XMLObject; non-empty text replaces or adds a
                                // mapping.
                                case "Fields":
                                    foreach (XmlNode fieldsItem in guide)
                                    {
                                        if (Fields.TryGetValue(fieldsItem.Name, out link))
                                        {
                                            if (!string.IsNullOrEmpty(fieldsItem.InnerText))
                                                Fields[fieldsItem.Name] = fieldsItem.InnerText.ToString();
                                        }
                                        else
                                        {
                                            if (!string.IsNullOrEmpty(fieldsItem.InnerText))
                                                Fields.Add(fieldsItem.Name.ToString(), fieldsItem.InnerText.ToString());
                                        }
                                    }
                                    break;

                                // Any other section named like a current OperationLink value lists
                                // dynamic properties for that document type; because the test uses
                                // OperationLink as read so far, an OperationLink override must
                                // come earlier in the file for a section under the new name to be
                                // recognized.
                                default:
                                    if (OperationLink.ContainsValue(guide.Name))
                                    {
                                        foreach (XmlNode value in guide)
                                        {
                                            // Children of a ТабличнаяЧасть element become row
                                            // properties; every other child becomes a header
                                            // property.
                                            if (value.Name == "ТабличнаяЧасть")
                                            {
                                                foreach (XmlNode tpValue in value.ChildNodes)
                                                {
                                                    DocumentObject dOT = new DocumentObject();
                                                    dOT.Name = tpValue.Name;
                                                    dOT.DocumentName = guide.Name;
                                                    // The element text is the SQL that
                                                    // ModifierExpressionItem runs with the good ID, the
                                                    // operation type and the account number as
                                                    // parameters, in that order.
                                                    dOT.Expression = tpValue.InnerText;
                                                    // Each property element needs at least one
                                                    // attribute, whose text is taken as the 1C type; an
                                                    // element without attributes throws, and the catch
                                                    // below ends the reading of the rest of the file.
                                                    dOT.Type = tpValue.Attributes[0].InnerText;
                                                    dOT.TablePart = true;
                                                    _documentModifiers.Add(dOT);
                                                }
                                            }
                                            else
                                            {
                                                DocumentObject dOT = new DocumentObject();
                                                dOT.Name = value.Name;
                                                dOT.DocumentName = guide.Name;
                                                // The element text is the SQL that
                                                // ModifierExpression runs with the operation type
                                                // and the account number as parameters, in that
                                                // order.
                                                dOT.Expression = value.InnerText;
                                                dOT.Type = value.Attributes[0].InnerText;
                                                _documentModifiers.Add(dOT);
                                            }
                                        }
                                    }
                                    break;
                            }
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // Values read before the error stay applied; the rest of the file is not read.
                    Logger.RegisterMessage(this, ex);
                }
            }
        }
        #endregion

        #region Server Control Methods

        /// <summary>
        /// Starts the data exchange service. If server is off, device properties will be initialized and data will be processed
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();
            try
            {
                // Setup runs only when not started; a repeated call while running does no more
                // than the base call and the GC.Collect.
                if (!Started)
                {
                    // For the File interface the exchange folder is always the application's own
                    // Exchange folder, whatever was configured.
                    if (Interface == Interfaces.File)
                    {
                        GlobalExchangeFolder = JalreTia.GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder))
                            Directory.CreateDirectory(GlobalExchangeFolder);
                    }
                    // Plain concatenation, so IN and OUT become subfolders of the exchange folder;
                    // they are not created here.
                    folderToWrite = GlobalExchangeFolder + "\\IN";
                    folderToWatch = GlobalExchangeFolder + "\\OUT";

                    GlobalData.WHProInit(true);
                    
                    // Without a database object the method returns with Started still false and no
                    // timers created.
                    if (GlobalData.WHPro == null)
                        return;

                    // Set before the timers start, so StopWorking, when called from a failing
                    // tick, finds the server started and cleans up.
                    Started = true;

                    // Checks every second whether the send timer has finished for good.
                    ThreadTimer = new System.Windows.Forms.Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();

                    // The get timer is set up before the send timer; when both start with the
                    // server they first fire about one second later, and deviceBusy keeps their
                    // work from overlapping.
                    InitializeConnection();
                    InitializeGetTimer();
                    Thread.Sleep(100);
                    InitializeSendTimer();
                    Logger.RegisterMessage(this, "Started");
                    // Нпп numbering restarts at each start and then keeps counting across every
                    // export run until the next start.
                    LinkNumber = 0;
                    // Converts the configured prefix and suffix once; Prefix is then prepended to
                    // every exported code.
                    GetSpecialSymbols();
                }
            }
            catch (Exception ex)
            {
                // Any setup failure is logged and the partly started server is stopped again.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Stops the data exchange service
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                // Does nothing when already stopped, so a second call only runs GC.Collect.
                if (Started)
                {
                    Started = false;
                    // Cleared so that a later start is not blocked by a tick that ended in
                    // StopWorking.
                    deviceBusy = false;
                    base.StopWorking();
                    // The SFTP session is closed only if it exists and is connected; the object
                    // itself is kept for the next CheckSFTP.
                    if (sshCp != null && sshCp.Connected)
                        sshCp.Close();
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
        /// Initializes the data exchange processing
        /// </summary>
        public override void Init()
        {
            base.Init();
        }
        /// <summary>
        /// Initialize the connection with device
        /// </summary>
        private void InitializeConnection()
        {
            // Reinitializes the database access object; StartWorking has already called WHProInit
            // once before this.
            GlobalData.WHProInit(true);
        }
        #endregion
        #region Timers
        /// <summary>
        /// Initializes the timer, that begins export
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new System.Windows.Forms.Timer();
            // Cycle mode waits SendDataInterval minutes between runs, for example 15 gives 900000
            // ms; the exact-time modes poll once a minute.
            SendDataTimer.Interval = (StartTypeSendData == StartTypes.Cycle) ? SendDataInterval * 60000 : 60000;
            // Tag false means the timer is still in use; true means it is finished and will not be
            // restarted.
            SendDataTimer.Tag = false;
            // Starting with the server means a single run about one second after the start.
            if (StartTypeSendData == StartTypes.WithServerStart)
                SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);
            // In DoNotStart mode the timer never runs and Tag is true at once, so ThreadTimerTick
            // stops the server on its first check, about a second after start.
            if (StartTypeSendData != StartTypes.DoNotStart)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true; // Force stop on Tick
        }

        /// <summary>
        /// Initializes the timer, that begins import
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new System.Windows.Forms.Timer();
            // Same scheme as the send timer, using GetDataInterval and StartTypeGetData;
            // ThreadTimerTick does not look at this timer's Tag.
            GetDataTimer.Interval = (StartTypeGetData == StartTypes.Cycle) ? GetDataInterval * 60000 : 60000;
            GetDataTimer.Tag = false;
            if (StartTypeGetData == StartTypes.WithServerStart)
                GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);
            if (StartTypeGetData != StartTypes.DoNotStart)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true; // Force stop on Tick
        }

        /// <summary>
        /// Timer with data export at preselected time
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // While the other timer's work is in progress this tick returns without stopping
                // the timer, so it tries again on its next tick.
                if (deviceBusy)
                    return;

                deviceBusy = true;
                // Stopped during the work so a long run does not queue further ticks; each branch
                // below decides whether to restart it.
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    // One-shot: after the export the timer is marked finished and not restarted,
                    // which lets ThreadTimerTick stop the server.
                    case StartTypes.WithServerStart:
                        SendDataToERP();
                        SendDataTimer.Tag = true; // Force stop on Tick
                        break;
                    case StartTypes.Cycle:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Compares only hours and minutes, so with the one-minute interval the export
                    // runs on the tick that falls inside the configured minute, once per day.
                    case StartTypes.EveryDayAtExactTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Runs once in the configured minute of the configured date and then marks the
                    // timer finished; before that it keeps checking every minute.
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") ==
                            TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true; // Force stop on Tick
                        }
                        else
                            SendDataTimer.Start();
                        break;
                }
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                // A failed export is logged and stops the server; StopWorking also clears
                // deviceBusy.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Timer with data import at preselected time
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy)
                    return;

                deviceBusy = true;
                GetDataTimer.Stop();

                // Same scheduling as the send tick, calling GetDataFromERP; marking this timer
                // finished does not stop the server, since only the send timer's Tag is watched.
                switch (StartTypeGetData)
                {
                    case StartTypes.WithServerStart:
                        GetDataFromERP();
                        GetDataTimer.Tag = true; // Force stop on Tick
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
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") ==
                            TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true; // Force stop on Tick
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

        private void ThreadTimerTick(object sender, EventArgs e)
        {
            // Stopped while checking so checks cannot pile up; when the send timer has marked
            // itself finished the server stops, otherwise the check is rescheduled.
            ThreadTimer.Stop();
            if ((bool)SendDataTimer.Tag)
                StopWorking();
            else
            {
                ThreadTimer.Start();
            }
        }
        #endregion

        private void WaitForZip()
        {
            // Polls up to 1000 times with a 10 ms sleep, about ten seconds plus event processing,
            // and returns as soon as zipIsWorking is false.
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
                if (!zipIsWorking)
                    return;
            }
            // A timeout is only logged; the caller carries on as if the save had finished.
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
            return;
        }

        private void GetSpecialSymbols()
        {
            #region Prefix
            if (UsePrefixes)
            {
                // Any "<Default>" in the prefix clears the whole prefix, whereas for the suffix
                // only the marker itself is removed.
                if (Prefix.Contains("<Default>"))
                {
                    Prefix = "";
                }
                // Each "<CHRn>" with one to three digits becomes the character with that code, for
                // example "<CHR65>X" becomes "AX".
                if (Prefix.Contains("<CHR"))
                {
                    System.Text.RegularExpressions.Regex r =
                        new System.Text.RegularExpressions.Regex(@"<CHR(?<code>\d{1,3})>");
                    System.Text.RegularExpressions.Match m = r.Match(Prefix);
                    while (m.Success)
                    {
                        // Replace with a count of 1 swaps only the first remaining marker per
                        // pass; the loop runs once per marker found in the original text, in the
                        // same order, so every marker is replaced by its own code.
                        Prefix = r.Replace(Prefix, ((Char) System.Convert.ToInt32(m.Groups["code"].Value)).ToString(), 1);
                        m = m.NextMatch();
                    }
                }
            }
            else
            {
                // With prefixes turned off, exported codes are the bare IDs or codes from GetMyID.
                Prefix = "";
            }
            #endregion

            #region Suffix
            if (UseSuffixes)
            {
                if (Suffix.Contains("<Default>"))
                {
                    Suffix = Suffix.Replace("<Default>", "");
                }

                if (Suffix.Contains("<CHR"))
                {
                    System.Text.RegularExpressions.Regex r =
                        new System.Text.RegularExpressions.Regex(@"<CHR(?<code>\d{1,3})>");
                    System.Text.RegularExpressions.Match m = r.Match(Suffix);
                    while (m.Success)
                    {
                        Suffix = r.Replace(Suffix, ((Char) System.Convert.ToInt32(m.Groups["code"].Value)).ToString(), 1);
                        m = m.NextMatch();
                    }
                }
            }
            else
            {
                Suffix = "";
            }
            #endregion
        }

        #region File Utility Methods
        /// <summary>
        /// Hashes the file's text re-encoded as UTF-8 and returns each hash byte as a decimal
        /// number followed by a space, for example bytes 12 and 5 give "12 5 ".
        /// </summary>
        private string FormattedMD5(string filePath)
        {
            string sf = "";
            // Create the MD5 hash object
            using (MD5 md5 = MD5.Create())
            {
                // Generate a decimal array of bytes
                byte[] decimalArr = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));

                // Form accessible string
                foreach (byte b in decimalArr)
                    sf += b + " ";
            }

            return sf;
        }

        /// <summary>
        /// Builds the decimal form without separators, for example bytes 12 and 5 give "125", and
        /// compares it with the given string, so the expected value must be in that unseparated
        /// form.
        /// </summary>
        private bool CompareMD5(string filePath, string decimalStringMD5)
        {
            string sf = "";
            // Create the MD5 hash object
            using (MD5 md5 = MD5.Create())
            {
                // Generate a decimal array of bytes
                byte[] decimalArr = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));

                // Form accessible string
                foreach (byte b in decimalArr)
                    sf += b;
            }

            return (decimalStringMD5 == sf);
        }

        /// <summary>
        /// Rewrites the file with every "\n" not already preceded by "\r" turned into "\r\n", for
        /// example "a\nb\r\nc" becomes "a\r\nb\r\nc"; existing pairs are left alone.
        /// </summary>
        private void AddCR(string filePath)
        {
            char[] fileArray;
            using (StreamReader sr = new StreamReader(filePath))
            {
                fileArray = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }
            List<char> outputList = new List<char>();
            for (int index = 0; index < fileArray.Length; index++)
            {
                // index 0 is tested first so a newline at the very start does not read before the
                // array.
                if (fileArray[index] == '\n' && (index == 0 || fileArray[index - 1] != '\r'))
                    outputList.Add('\r');
                outputList.Add(fileArray[index]);
            }

            // The file is overwritten in place with StreamWriter's default encoding.
            using (TextWriter sw = new StreamWriter(filePath, false))
            {
                sw.Write(outputList.ToArray());
                sw.Flush();
                sw.Close();
            }
        }

        /// <summary>
        /// Zips every file directly inside GlobalExchangeFolder\folderToArchive, each under its
        /// bare name, into Archive\folderToArchive\&lt;sequenceNumber&gt;.zip; subfolders are not
        /// included.
        /// </summary>
        private void MakeArchive(string folderToArchive)
        {
            string fileName = "";

            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);
                foreach (string zipFile in Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
                {
                    fileName = Path.GetFileName(zipFile);
                    zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + fileName).FileName = fileName;
                }
                
                // The archive folder is created even when there is nothing to zip.
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                    Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);

                // An empty folder produces no zip file and therefore no save events.
                if (zip.Count > 0)
                    zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + sequenceNumber + ".zip");
            }
            // Waits until the save-progress handler reports completion or about ten seconds pass.
            WaitForZip();
        }

        /// <summary>
        /// Called for every save event; only Saving_Completed clears the flag and deletes the
        /// listed files from folderToWatch, skipping names that contain "status".
        /// </summary>
        void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType != ZipProgressEventType.Saving_Completed)
                return;
            zipIsWorking = false;
            foreach (string file in filesList)
            {
                if (file.Contains("status")) continue;

                File.Delete(folderToWatch + "\\" + file);
            }
        }

        #endregion

        #region FTP

        /// <summary>
        /// Returns true once the session reports Connected, polling up to 1000 times with 10 ms
        /// pauses, and false after that; Connect is called only when not already connected.
        /// </summary>
        private bool CheckSFTP()
        {
            if (sshCp == null)
                sshCp = new Sftp(FTPServerAddress, UserLogin, UserPassword);

            if (!sshCp.Connected)
                sshCp.Connect(Convert.ToInt32(FTPServerPort));

            for (int i = 0; i < 1000; i++)
            {
                // The state is set on each poll so the UI shows the connection attempt while
                // DoEvents runs.
                ServerActiveState = ServerActiveState.FTPConnecting;
                Application.DoEvents();
                if (sshCp.Connected)
                    return true;

                Thread.Sleep(10);
            }
            return false;
        }

        /// <summary>
        /// Returns false without downloading when no connection is made; otherwise downloads files
        /// from the remote "out" folder into folderToWatch.
        /// </summary>
        private bool PreProcessFTP()
        {
            if (!CheckSFTP()) return false;

            var lst = (sshCp.GetFileList(@"out"));

            List<string> listGetLst = new List<string>();

            foreach (var item in lst)
            {
                // The length test drops short names such as "." and "..", and status files are
                // left on the server.
                if (item.ToString().Length > 3 && !item.ToString().Contains("status"))
                {
                    listGetLst.Add(@"out/" + item);
                }
            }

            sshCp.Get(listGetLst.ToArray(), folderToWatch);

            return true;
        }

        /// <summary>
        /// Makes sure a remote "archive" folder exists, then uploads each local *.status file from
        /// folderToWatch to the remote "out" folder and deletes the local copy after its upload.
        /// </summary>
        private bool PostProcessFTP()
        {
            if (!CheckSFTP()) return false;

            var lst =(sshCp.GetFileList(".")); 
            if (!lst.Contains("archive"))
                sshCp.Mkdir("archive");

            lst = (sshCp.GetFileList(@"out"));

            string[] fileComplete = Directory.GetFiles(folderToWatch, "*.status");

            foreach (string file in fileComplete)
            {
                sshCp.Put(file, "out");
                File.Delete(file);
            }

            return true;
        }

        #endregion

        #region Export to 1C
        /// <summary>
        /// Writes one complete export file per call; the catalogs come first because documents
        /// refer to them through the Dict* tables filled here.
        /// </summary>
        private void SendDataToERP()
        {
            GlobalData.WHProInit(true);

            ServerActiveState = ServerActiveState.DataExchange;

             // Indented UTF-8 output; ConformanceLevel.Auto lets the raw rules block and the
             // documents' raw fragments sit inside the root element.
             XmlWriterSettings settings = new XmlWriterSettings();
             settings.Encoding = defaultEncoding;
             settings.ConformanceLevel = ConformanceLevel.Auto;
             settings.Indent = true;
             settings.IndentChars = "\t";
             // A new file per run, named by the current time to the second, in the root of the
             // exchange folder rather than in IN or OUT.
             __xmlWriter = XmlWriter.Create(GlobalExchangeFolder + "\\" + 
                 @"TelbebexUCTo1C7.7_" + System.DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml", settings);
             // 1. Заголовок объекта
            __xmlWriter.WriteStartElement("ФайлОбмена");
             __xmlWriter.WriteAttributeString("ВерсияФормата", "2.0");
             __xmlWriter.WriteAttributeString("ДатаВыгрузки", System.DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"));
             // The period runs from midnight of StartDate to 23:59:59 of EndDate, the same days
             // the operation queries select.
             __xmlWriter.WriteAttributeString("НачалоПериодаВыгрузки", StartDate.ToString("yyyy-MM-ddT00:00:00"));
             __xmlWriter.WriteAttributeString("ОкончаниеПериодаВыгрузки", EndDate.ToString("yyyy-MM-ddT23:59:59"));
             __xmlWriter.WriteAttributeString("ИмяКонфигурацииИсточника", "&quot;Торговля 24h&quot;, версия 3.2");
             __xmlWriter.WriteAttributeString("ИмяКонфигурацииПриемника", "Бухгалтерский учет, редакция 4.5");
             __xmlWriter.WriteAttributeString("ИдПравилКонвертации", "7e141fea-4399-48a2-9e3e-f1994f3acd0e");
             __xmlWriter.WriteAttributeString("Комментарий", "");
             
             __xmlWriter.Flush();

             //- Правила Конвертации ---
             __xmlWriter.WriteRaw(File.ReadAllText(ApplicationExchangeFolder + "\\" + "ExchangeRules7.7.xml"));
             // The Select* calls below must keep their order: storage places need the price type,
             // partners need partner groups, goods need goods groups, VAT, currency and measures,
             // and documents need all of these, because each writer reads tables filled by the
             // earlier ones.
             __xmlWriter.Flush();
             
             ///**** Exchanges *****///

             #region ValueTypes
             //PriceType
             SelectPriceType();
             //VAT
             SelectVATs();
             //VAT calc
             SelectVATCalculationMode();
             //Measure
             SelectMeasures();
             //Currency
             SelectCurrencies();
             #endregion

             #region Groups
             // ItemGroups PartnerGroups
             SelectGroups();
             #endregion

             #region Data Types
             //Partners
             SelectPartners();
             //Objects
             SelectObjects();
             // Nomenclature
             SelectItems();
             #endregion

             // Documents
             SelectOperations();

             // End: Заголовок Объекта
             __xmlWriter.WriteEndElement();
             //
             __xmlWriter.Flush();
             __xmlWriter.Close();
             //
             ServerActiveState = ServerActiveState.Idle;
        }
        #region SelectPriceType
        /// <summary>
        /// Writes one fixed price type with code "1" instead of reading a table; storage places and
        /// sale-like documents refer to it by that key.
        /// </summary>
        private void SelectPriceType()
        {
            DictPriceType = new DictionaryW<string, string>();
            // The empty key lets an empty price type resolve to Пусто.
            DictPriceType.Add("", "");

            PriceType priceType;

                priceType = new PriceType();
                priceType.Code = "1";
                priceType.Name = "Розничная цена";
                priceType.Comment = ".";

                WritePriceType(priceType);
                return;
        }

        /// <summary>
        /// Like every catalog writer, takes the next Нпп, marks the code as the matching key, and
        /// stores a Ссылка fragment with the same Нпп and code for later references; the stored
        /// fragments spell property names literally and do not pass through GetFieldName.
        /// </summary>
        private void WritePriceType(PriceType pt)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);

            // LinkNumber is incremented here and read again in the following lines, so the object,
            // its key and its stored fragment all share one number.
            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["PriceType"], ExchangeRules[Guides["PriceType"]]);
            xoBody.WriteProperty("Код", "Строка", pt.Code, LinkNumber.ToString());
            xoBody.WriteProperty("Наименование", "Строка", pt.Name);
            xoBody.WriteProperty("Комментарий", "Строка", pt.Comment);
            xoBody.WriteObjectEndElement();
            //
            DictPriceType.Add(pt.Code,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" +
                pt.Code + "</Значение></Свойство></Ссылка>");
        }

        #endregion

        #region SelectNomType
        private void SelectNomType()
        {
            DictNomType = new DictionaryW<string, string>();
            DictNomType.Add("", "");

            NomanclatureType ntService;
            NomanclatureType ntProduction;
            NomanclatureType ntGoods;

            ntGoods = new NomanclatureType();
            ntGoods.Name = "Товар";
            ntGoods.NomanclatureKind = "Товар";

            WriteNomType(ntGoods);

            ntProduction = new NomanclatureType();
            ntProduction.Name = "Продукция";
            ntProduction.NomanclatureKind = "Продукция";

            WriteNomType(ntProduction);

            ntService = new NomanclatureType();
            ntService.Name = "Услуга";
            ntService.NomanclatureKind = "Услуга";

            WriteNomType(ntService);
        }

        private void WriteNomType(NomanclatureType pt)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);

            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["NomenclatureType"], ExchangeRules[Guides["NomenclatureType"]]);
            xoBody.WriteProperty("Наименование", "Строка", pt.Name, LinkNumber.ToString());
            xoBody.WriteProperty("ТипНоменклатуры", "ПеречислениеСсылка.ТипыНоменклатуры", pt.NomanclatureKind);
            xoBody.WriteObjectEndElement();
            //
            DictNomType.Add(pt.Name,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""Наименование"" Тип=""Строка""><Значение>" +
                pt.Name + "</Значение></Свойство></Ссылка>");
        }
        #endregion

        #region SelectVATCalculationMode

        /// <summary>
        /// One fixed variant with code "1" whose sums include VAT; every document that writes
        /// ВариантРасчетаНалогов uses key "1".
        /// </summary>
        private void SelectVATCalculationMode()
        {
            DictVATCalculationMode = new DictionaryW<string, string>();
            DictVATCalculationMode.Add("", "");

            VATCalculationMode vatcm;

            vatcm = new VATCalculationMode();
            vatcm.Code = "1";
            vatcm.Name = "НДС в сумме";
            vatcm.VAT = "";
            vatcm.VATIncluded = "1";

            WriteVATCalculationMode(vatcm);
        }

        /// <summary>
        /// The variant is matched by the pair of an empty VAT rate and the VAT-included flag, so
        /// both go under one Ссылка with the object's Нпп and the stored fragment repeats that
        /// pair; Код and Наименование are written outside it.
        /// </summary>
        private void WriteVATCalculationMode(VATCalculationMode vcm)
        {
            XMLObject xoBody = new XMLObject(__xmlWriter);

            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["VATCalculationType"], ExchangeRules[Guides["VATCalculationType"]]);
            xoBody.WriteLinkStartElement(LinkNumber.ToString());
            xoBody.WriteProperty("СтавкаНДС", Guides["VAT"], null);
            xoBody.WriteProperty("СуммаВключаетНДС", "Число", vcm.VATIncluded);
            xoBody.WriteLinkEndElement();
            xoBody.WriteProperty("Код", "Число", vcm.Code);
            xoBody.WriteProperty("Наименование", "Строка", vcm.Name);
            xoBody.WriteObjectEndElement();
            //
            DictVATCalculationMode.Add(vcm.Code,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""СтавкаНДС"" Тип=""СправочникСсылка.СтавкиНДС""><Пусто/></Свойство>" +
                @"<Свойство Имя=""СуммаВключаетНДС"" Тип=""Число""><Значение>" +
                vcm.VATIncluded + "</Значение></Свойство></Ссылка>");
        }
        #endregion

        #region SelectPartners
        /// <summary>
        /// One catalog object per partners row; every partner gets the kind "Организация" and empty
        /// identity-document fields, which are written as Пусто.
        /// </summary>
        private void SelectPartners()
        {
            DictPartners = new DictionaryW<string, string>();
            DictPartners.Add("", "");

            Partner partner;
            // GroupID is read as ABS(GroupID) + 100000 to match the shifted IDs used as partner
            // group codes, for example a GroupID of -3 or 3 becomes 100003.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT ID,Code,Company,Company2,MOL,MOL2,City,City2,Address,Address2,Phone,Phone2,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATName,BankVATCode,BankVATAcct,PriceGroup,Discount,Type,IsVeryUsed,UserID,ABS(GroupID) + 100000 as GroupID,UserRealTime,Deleted,CardNumber,Note1,Note2,PaymentDays FROM partners", "partners");
            
            foreach (DataRow rs in ds.Tables[0].Rows)
            {
                partner = new Partner();

                // City and street are joined by a space; when either is empty the stray space is
                // trimmed at the ends by WriteProperty.
                partner.Address = rs["City"].ToString() + " " + rs["Address"].ToString();
                // The code is Prefix plus either the internal ID or the stored code, as GetMyID
                // decides.
                partner.Code = Prefix + GetMyID(rs["ID"], rs["Code"]);
                partner.FullName = rs["Company2"].ToString();
                partner.IDDOCDate = "";
                partner.IDDOCNumber = "";
                partner.IDDOCSerial = "";
                partner.IDDOCSource = "";
                partner.INN = rs["Bulstat"].ToString();
                partner.MainContract = "";
                partner.Name = rs["Company"].ToString();
                // Must already be a key of DictPartnerGroups, which SelectGroups fills before
                // SelectPartners runs.
                partner.Parent = Prefix + rs["GroupID"].ToString();
                partner.PartnerKind = "Организация";
                partner.Phone = rs["Phone"].ToString();
                partner.PostAddress = rs["City2"].ToString() + " " + rs["Address2"].ToString();

                WritePartner(partner);
            }
        }

        /// <summary>
        /// A parent group key missing from DictPartnerGroups throws KeyNotFoundException out of
        /// SendDataToERP, and the send tick then stops the server.
        /// </summary>
        private void WritePartner(Partner partner)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);

            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["Partner"], ExchangeRules[Guides["Partner"]]);
            xoBody.WriteProperty("Код", "Строка", partner.Code, LinkNumber.ToString());
            xoBody.WriteProperty("ЮридическийАдрес", "Строка", partner.Address);
            xoBody.WriteProperty("ВидКонтрагента", Guides["PartnerType"], partner.PartnerKind);
            xoBody.WriteProperty("ДокументДатаВыдачи", "Дата", partner.IDDOCDate);
            xoBody.WriteProperty("ДокументКемВыдан", "Строка", partner.IDDOCSource);
            xoBody.WriteProperty("ДокументНомер", "Строка", partner.IDDOCNumber);
            xoBody.WriteProperty("ДокументСерия", "Строка", partner.IDDOCSerial);
            xoBody.WriteProperty("ОсновнойДоговор", Guides["Contract"], partner.MainContract);
            xoBody.WriteProperty("ПолнНаименование", "Строка", partner.FullName);
            xoBody.WriteProperty("Телефоны", "Строка", partner.Phone);
            xoBody.WriteProperty("ПочтовыйАдрес", "Строка", partner.PostAddress);
            xoBody.WriteProperty("Наименование", "Строка", partner.Name);
            xoBody.WriteProperty("ЭтоГруппа", "Число", partner.IsGroup);
            xoBody.WritePropertyRaw("Родитель", Guides["Partner"], DictPartnerGroups[partner.Parent]);
            
            xoBody.WriteObjectEndElement();
            //
            DictPartners.Add(partner.Code,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" +
                partner.Code + "</Значение></Свойство></Ссылка>");
        }           
        #endregion

        #region SelectVATs
        /// <summary>
        /// One object per vatgroups row keyed by its ID, then a fixed "БезНДС" entry keyed "100"
        /// with no rate, which cash receipts and the payment part of retail sales refer to.
        /// </summary>
        private void SelectVATs()
        {
            DictVAT = new DictionaryW<string, string>();
            DictVAT.Add("", "");
  
            VAT vat;

            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT ID, Name, VATValue FROM vatgroups", "vatgroups");

            foreach (DataRow rs in ds.Tables[0].Rows)
            {
                vat = new VAT();
                vat.Code = rs["ID"].ToString();
                vat.Name = rs["Name"].ToString();
                vat.VATValue = rs["VATValue"].ToString();
                WriteVAT(vat);
            }

            vat = new VAT();
            // A vatgroups row with ID 100 would share this key; DictionaryW.Add logs the duplicate
            // and this fixed entry replaces it.
            vat.Code = "100";
            vat.Name = "БезНДС";
            vat.VATValue = "";

            WriteVAT(vat);
        }

        /// <summary>
        /// The rate is the matching key and is always wrapped in a Ссылка, so the empty rate gives
        /// &lt;Ссылка Нпп="n"&gt;&lt;Свойство Имя="Ставка"
        /// Тип="Число"&gt;&lt;Пусто/&gt;&lt;/Свойство&gt;&lt;/Ссылка&gt;, which the stored fragment
        /// repeats.
        /// </summary>
        private void WriteVAT(VAT vat)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);

            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["VAT"], ExchangeRules[Guides["VAT"]]);
            xoBody.WriteProperty("Ставка", "Число", vat.VATValue, LinkNumber.ToString(), true);
            xoBody.WriteProperty("Код", "Число", vat.Code);
            xoBody.WriteProperty("Наименование", "Строка", vat.Name);
            xoBody.WriteObjectEndElement();
            //
            if(vat.VATValue == "")
                DictVAT.Add(vat.Code,
                    @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                    @"""><Свойство Имя=""Ставка"" Тип=""Число""><Пусто/></Свойство></Ссылка>");
            else
                DictVAT.Add(vat.Code,
                    @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                    @"""><Свойство Имя=""Ставка"" Тип=""Число""><Значение>" + vat.VATValue +
                    "</Значение></Свойство></Ссылка>");
        }

        #endregion

        #region SelectItems
        /// <summary>
        /// One Номенклатура object per goods row, all written as non-groups of type "Собственный".
        /// </summary>
        private void SelectItems()
        {
            DictItems = new DictionaryW<string, string>();
            DictItems.Add("", "");

            Item item;

            // GroupID is shifted the same way as in SelectPartners, so a goods GroupID of -5 or 5
            // becomes 100005, matching the goods group written for ID 5.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT ID, Code, Name, Name2, ABS(GroupID) + 100000 as GroupID, TaxGroup, Measure1, IsRecipe " +
                "FROM goods", "goods");
            //
            foreach (DataRow rs in ds.Tables[0].Rows)
            {
                item = new Item();
                item.Code = Prefix + GetMyID(rs["ID"], rs["Code"]);
                // Every good refers to currency key "1", so a non-deleted currency with ID 1 must
                // exist or WriteItem throws KeyNotFoundException.
                item.CurrencyCode = "1";
                item.FullName = rs["Name2"].ToString();
                item.IsGroup = "0";
                item.ItemType = "Собственный";
                // Upper-cased like the keys SelectMeasures stores, so "kg" and "KG" both become
                // "KG".
                item.MeasureCode = rs["Measure1"].ToString().ToUpper();
                item.Name = rs["Name"].ToString();
                item.NomenclatureKind = "";
                // Any IsRecipe text other than "0" marks the good as produced, including the empty
                // text a null value gives.
                item.NomenclatureType = (rs["IsRecipe"].ToString() != "0") ? "Продукция" : "Товар";
                item.Parent = Prefix + rs["GroupID"].ToString();
                // TaxGroup is used as a key into DictVAT, which holds vatgroups IDs.
                item.VATValue = rs["TaxGroup"].ToString();

                WriteItem(item);
            }
        }

        /// <summary>
        /// Each reference property looks up a table filled earlier in the run; a missing key throws
        /// KeyNotFoundException out of SendDataToERP, and the send tick then stops the server.
        /// </summary>
        private void WriteItem(Item item)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);

            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["Nomenclature"], ExchangeRules[Guides["Nomenclature"]]);
            xoBody.WriteProperty("Код", "Строка", item.Code, LinkNumber.ToString());
            xoBody.WriteProperty("Наименование", "Строка", item.FullName);
            xoBody.WriteProperty("ЭтоГруппа", "Число", item.IsGroup);
            xoBody.WritePropertyRaw("Родитель", Guides["Nomenclature"], DictItemGroups[item.Parent]);
            xoBody.WriteProperty("ТипНоменклатуры", "ПеречислениеСсылка.ТипыНоменклатуры", item.NomenclatureType);
            xoBody.WriteProperty("ТипТовара", "ПеречислениеСсылка.ТипыТоваров", item.ItemType);
            xoBody.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[item.VATValue]);
            xoBody.WriteProperty("ПолнНаименование", "Строка", item.FullName);
            xoBody.WritePropertyRaw("Валюта", Guides["Currency"], DictCurrency[item.CurrencyCode]);
            xoBody.WritePropertyRaw("ЕдиницаИзмерения", Guides["Measure"], DictMeasures[item.MeasureCode]);            
            xoBody.WriteProperty("ВидНоменклатуры", "СправочникСсылка.ВидыНоменклатуры", item.NomenclatureKind);
            xoBody.WriteObjectEndElement();
            //
            DictItems.Add(item.Code,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" +
                item.Code + "</Значение></Свойство></Ссылка>");
        }
        #endregion

        #region SelectObjects
        /// <summary>
        /// One storage place per objects row, each written as "Розничный" with price type "1".
        /// </summary>
        private void SelectObjects()
        {
            DictObjects = new DictionaryW<string, string>();
            DictObjects.Add("", "");

            Object objecT;

            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT ID, Code, Name, GroupID, Pricegroup FROM objects", "objects");
            //
            foreach (DataRow rs in ds.Tables[0].Rows)
            {
                objecT = new Object();
                objecT.Code = Prefix + GetMyID(rs["ID"], rs["Code"]);
                objecT.Name = rs["Name"].ToString();
                objecT.Type = "Розничный";
                objecT.PriceType = "1";

                WriteObject(objecT);
            }
        }

        /// <summary>
        /// МОЛ is written from an unfilled field and therefore as Пусто; the price type reference
        /// comes from DictPriceType.
        /// </summary>
        private void WriteObject(Object objecT)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);

            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["Object"], ExchangeRules[Guides["Object"]]);
            xoBody.WriteProperty("Код", "Строка", objecT.Code, LinkNumber.ToString());
            xoBody.WriteProperty("Наименование", "Строка", objecT.Name);
            xoBody.WriteProperty("ТипСклада", Guides["ObjectType"], objecT.Type);
            xoBody.WriteProperty("МОЛ", Guides["User"], objecT.MOL);
            xoBody.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[objecT.PriceType]);
            xoBody.WriteObjectEndElement();
            //
            DictObjects.Add(objecT.Code,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" +
                objecT.Code + "</Значение></Свойство></Ссылка>");
        }
        #endregion

        #region SelectMeasures
        /// <summary>
        /// One unit per distinct Measure1 text; name, full name and default code all start as the
        /// upper-cased text.
        /// </summary>
        private void SelectMeasures()
        {
            DictMeasures = new DictionaryW<string, string>();
            DictMeasures.Add("", "");

            Measure measure;

            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT DISTINCT Measure1 FROM goods", "goods");
            //
            foreach (DataRow rs in ds.Tables[0].Rows)
            {
                measure = new Measure();
                measure.Code = rs["Measure1"].ToString().ToUpper();
                measure.Name = rs["Measure1"].ToString().ToUpper();
                measure.FullName = rs["Measure1"].ToString().ToUpper();
                // The checks run in sequence and a later match overwrites an earlier one, so the
                // last fragment found decides; for example "м2" first matches "м" and then "м2",
                // ending with code "055" and name "м2".
                if (measure.FullName.ToLower().Contains("шт"))
                {
                    measure.Code = "796";
                    measure.Name = "шт";
                }
                if (measure.FullName.ToLower().Contains("л"))
                {
                    measure.Code = "112";
                    measure.Name = "л";
                }
                if (measure.FullName.ToLower().Contains("м"))
                {
                    measure.Code = "006";
                    measure.Name = "м";
                }
                if (measure.FullName.ToLower().Contains("м2"))
                {
                    measure.Code = "055";
                    measure.Name = "м2";
                }
                if (measure.FullName.ToLower().Contains("м3"))
                {
                    measure.Code = "113";
                    measure.Name = "м3";
                }
                if (measure.FullName.ToLower().Contains("рул"))
                {
                    measure.Code = "736";
                    measure.Name = "рул";
                }
                if (measure.FullName.ToLower().Contains("уп"))
                {
                    measure.Code = "778";
                    measure.Name = "уп";
                }
                if (measure.FullName.ToLower().Contains("ящ"))
                {
                    measure.Code = "812";
                    measure.Name = "ящ";
                }
                if (measure.FullName.ToLower().Contains("кг"))
                {
                    measure.Code = "166";
                    measure.Name = "кг";
                }
                if (measure.FullName.ToLower().Contains("бут"))
                {
                    measure.Code = "868";
                    measure.Name = "бут";
                }
                // Distinct texts that differ only in case, such as "шт" and "ШТ", give the same
                // key; the second is logged as a duplicate and replaces the first in DictMeasures.
                WriteMeasure(measure);
            }
        }

        /// <summary>
        /// Stored under the upper-cased full text so WriteItem finds it through item.MeasureCode,
        /// while the fragment refers to the code actually written.
        /// </summary>
        private void WriteMeasure(Measure measure)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);

            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["Measure"], ExchangeRules[Guides["Measure"]]);
            xoBody.WriteProperty("Код", "Строка", measure.Code, LinkNumber.ToString());
            xoBody.WriteProperty("Наименование", "Строка", measure.Name);
            xoBody.WriteProperty("ПолнНаименование", "Строка", measure.FullName);
            xoBody.WriteObjectEndElement();
            //
            DictMeasures.Add(measure.FullName,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" +
                measure.Code + "</Значение></Свойство></Ссылка>");
        }
        #endregion

        #region SelectGroups
        /// <summary>
        /// Goods groups first, then partner groups; both must exist before SelectPartners and
        /// SelectItems run.
        /// </summary>
        private void SelectGroups()
        {
            SelectItemGroups();
            SelectPartnerGroups();
        } 

        /// <summary>
        /// Writes goods groups as Номенклатура objects with ЭтоГруппа "1", each pointing at its
        /// parent group.
        /// </summary>
        private void SelectItemGroups()
        {
            DictItemGroups = new DictionaryW<string, string>();
            DictItemGroups.Add("", "");

            Group grp;

            // IDs are shifted by 100000 here as GroupID values are in the goods and partner
            // queries, so both sides produce the same key. Ordering by Code writes each parent
            // before its children, since a parent's code is a prefix of theirs and sorts first;
            // WriteItemGroup needs the parent's fragment already stored.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT ID+100000 AS ID,Name,Code FROM goodsgroups ORDER BY CODE ASC", "goodsgroups");

            // Maps each group code to its exported key, so a child can find its parent's key from
            // the parent's code.
            Dictionary<string, string> dict = new Dictionary<string, string>();
            dict.Add("", "");

            foreach (DataRow rs in ds.Tables[0].Rows)
                dict.Add(rs["Code"].ToString(), Prefix + rs["ID"].ToString());

            foreach (DataRow rs in ds.Tables[0].Rows)
            {
                grp = new Group();
                grp.Code = Prefix + rs["ID"].ToString();
                grp.Name = rs["Name"].ToString();
                grp.IsGroup = "1";
                // A code of three characters or fewer is top-level: ParentCode gives "", which
                // maps to "" and the parent is written as Пусто. For example code "001004" has
                // parent code "001". A parent code with no group row throws KeyNotFoundException.
                grp.Parent = dict[ParentCode(rs["Code"].ToString())];

                WriteItemGroup(grp);
            }
        }

        private void WriteItemGroup(Group group)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);

            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["Nomenclature"], ExchangeRules[Guides["Nomenclature"]]);
            xoBody.WriteProperty("Код", "Строка", group.Code, LinkNumber.ToString());
            xoBody.WriteProperty("Наименование", "Строка", group.Name);
            xoBody.WriteProperty("ЭтоГруппа", "Число", group.IsGroup);
            xoBody.WritePropertyRaw("Родитель", Guides["Nomenclature"], DictItemGroups[group.Parent]);
            xoBody.WriteObjectEndElement();
            //
            DictItemGroups.Add(group.Code,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" +
                group.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Same scheme as SelectItemGroups for partnersgroups.
        /// </summary>
        private void SelectPartnerGroups()
        {
            DictPartnerGroups = new DictionaryW<string, string>();
            DictPartnerGroups.Add("", "");

            Group grp;

            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT ID+100000 AS ID,Name,Code FROM partnersgroups ORDER BY CODE ASC", "goodsgroups");

            Dictionary<string, string> dict = new Dictionary<string, string>();
            dict.Add("", "");

            foreach (DataRow rs in ds.Tables[0].Rows)
                dict.Add(rs["Code"].ToString(), Prefix + rs["ID"].ToString());

            foreach (DataRow rs in ds.Tables[0].Rows)
            {
                grp = new Group();
                grp.Code = Prefix + rs["ID"].ToString();
                grp.Name = rs["Name"].ToString();
                grp.IsGroup = "1";
                grp.Parent = dict[ParentCode(rs["Code"].ToString())];

                WritePartnerGroup(grp);
            }
        }

        /// <summary>
        /// Written as partner catalog objects with ЭтоГруппа "1", referring to the parent's
        /// fragment from DictPartnerGroups.
        /// </summary>
        private void WritePartnerGroup(Group grp)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);

            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["Partner"], ExchangeRules[Guides["Partner"]]);
            xoBody.WriteProperty("Код", "Строка", grp.Code, LinkNumber.ToString());
            xoBody.WriteProperty("Наименование", "Строка", grp.Name);
            xoBody.WriteProperty("ЭтоГруппа", "Число", grp.IsGroup);
            xoBody.WritePropertyRaw("Родитель", Guides["Partner"], DictPartnerGroups[grp.Parent]);
            xoBody.WriteObjectEndElement();
            //
            DictPartnerGroups.Add(grp.Code,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" +
                grp.Code + "</Значение></Свойство></Ссылка>");
        }
        #endregion

        #region SelectCurrencies
        /// <summary>
        /// Only currencies not marked deleted are written, each keyed by its database ID.
        /// </summary>
        private void SelectCurrencies()
        {
            DictCurrency = new DictionaryW<string, string>();
            DictCurrency.Add("", "");

            Currency currency;
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT ID,Currency,Description,ExchangeRate FROM currencies WHERE Deleted = 0", "currencies");

            foreach (DataRow rs in ds.Tables[0].Rows)
            {
                currency = new Currency();
                currency.Code = rs["ID"].ToString();
                currency.Name = rs["Currency"].ToString();
                currency.FullName = rs["Description"].ToString();

                WriteCurrency(currency);
            }
        }

        /// <summary>
        /// The key stays the database ID saved before remapping, while the object and its fragment
        /// use the mapped code; for example ID "1" named "RUB" is written with code "810" and name
        /// "руб", and DictCurrency["1"] refers to "810". Names other than RUB and USD keep their ID
        /// as the code.
        /// </summary>
        private void WriteCurrency(Currency currency)
        {
            XMLObject xoBody = new XMLObject(this.__xmlWriter);
            string code = currency.Code;
            switch (currency.Name)
            {
                case "RUB":
                    currency.Code = "810";
                    currency.Name = "руб";
                    currency.FullName = "Российский рубль";
                    break;
                case "USD":
                    currency.Code = "840";
                    currency.Name = "USD";
                    break;
            }
            xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                Guides["Currency"], ExchangeRules[Guides["Currency"]]);
            xoBody.WriteProperty("Код", "Строка", currency.Code, LinkNumber.ToString());
            xoBody.WriteProperty("ПометкаУдаления", "Число", currency.Deleted);
            xoBody.WriteProperty("Наименование", "Строка", currency.Name);
            xoBody.WriteProperty("ИмяФайлаПрописи", "Строка", currency.FileName);
            xoBody.WriteProperty("ПолнНаименование", "Строка", currency.FullName);
            xoBody.WriteObjectEndElement();
            //
            DictCurrency.Add(code,
                @"<Ссылка Нпп=""" + LinkNumber.ToString() +
                @"""><Свойство Имя=""Код"" Тип=""Строка""><Значение>" +
                currency.Code + "</Значение></Свойство></Ссылка>");
        }

        #endregion

        /// <summary>
        /// Drops the last three characters, treating each group level as three characters of the
        /// code; codes of three or fewer characters have parent "".
        /// </summary>
        private string ParentCode(string code)
        {
            if (code.Length <= 3)
                return "";

            return code.Substring(0, code.Length - 3);
        }

        private void SelectOperations()
        {
            DictOperations = new DictionaryW<string, string>();
            DictOperations.Add("", "");
            DataSet ds = null;
            // When retail sales are exported, operations of types 2 and 34 that have an ECR
            // receipt are left out here and exported later grouped per ECR; the other listed types
            // and unreceipted 2 and 34 rows become one document each. Rows need a positive
            // PartnerID and ObjectID.
            if (DocumentTypesList.Contains(LocaleString("POS")))
            {
            //Purchase, Sale, StockTaking, Transfer, Refund, Waste, PointOfSale, WriteOff
            ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT DISTINCT Acct, OperType, [Date], ObjectID,PartnerID FROM operations " +
                "WHERE ((operations.OperType IN (1,4,7,3,11) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd") +
                "' AND '" + EndDate.ToString("yyyy-MM-dd") + "') OR " +
                "(operations.OperType = 2 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd") +
                "' AND '" + EndDate.ToString("yyyy-MM-dd") + "') OR " +
                "(operations.OperType = 34 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd") +
                "' AND '" + EndDate.ToString("yyyy-MM-dd") + "')) AND PartnerID > 0 AND ObjectID > 0", "operations");
            DataProcessing(ds);
            }
            else
            {
                // Without retail export, types 1, 2, 3, 4, 7, 11 and 34 in the period all become
                // individual documents; rows need a positive PartnerID and ObjectID.
                ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT DISTINCT Acct, OperType, UserID, [Date], ObjectID,PartnerID FROM operations " +
                "WHERE (operations.OperType IN (1,2,4,7,3,11,34) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "') AND PartnerID > 0 AND ObjectID > 0", "operations");
                DataProcessing(ds);
            }

            if (DocumentTypesList.Contains(LocaleString("POS")))
            {
                // Collects every ECR that printed a receipt of type 6 in the period.
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ECRID from ecrreceipts WHERE ReceiptType = 6 AND ReceiptDate BETWEEN '" 
                    + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'", "ecrreceipts");
                List<string> Ecr = new List<string>();
                foreach(DataRow dr in ds.Tables[0].Rows)
                Ecr.Add(dr["ECRID"].ToString());
                foreach (string Ecrd in Ecr)
                {
                    // IDs of this ECR's type-6 receipts in the period, in ascending order; they
                    // split the ECR's receipts into windows.
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID from ecrreceipts WHERE ECRID = '" + Ecrd + "' AND ReceiptType = 6 AND ReceiptDate BETWEEN '" +
                    StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "' ORDER BY ID", "ecrreceipts");
                
            List<string> Receipts = new List<string>();
            // Slot 0 is later set to the ID of the last type-6 receipt before the first one found,
            // or 0 when there is none, so the first window starts there.
            Receipts.Add("0");
                foreach (DataRow dr in ds.Tables[0].Rows)
                    Receipts.Add(dr["ID"].ToString());
            if (Receipts.Count == 1)
                return;
            // If the result does not parse as an integer, _id stays 0 and the first window starts
            // at ID 0.
            object extraId = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MAX(ID) from ecrreceipts WHERE ECRID = '" + Ecrd + "' AND ReceiptType = 6 AND ID < " + Receipts[1], "ecrreceipts");
            int _id = 0;
            int.TryParse(extraId.ToString(), out _id);
            Receipts[0] = _id.ToString();
            // Each consecutive pair of IDs forms an open window; for example slot values 50, 120
            // and 180 give windows 50–120 and 120–180, and the operations whose receipts fall
            // strictly inside one window become one retail document.
            for (int i = 0; i < Receipts.Count - 1; i++)
                {
                    // Rows come ordered by PartnerID descending; DataProcessingPointOfSale keeps
                    // the header values of the last row, the one with the lowest PartnerID.
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT a.Acct, a.OperType, a.UserID, a.PartnerID, a.ObjectID, a.Date FROM operations AS a, ecrreceipts AS b WHERE a.Acct=b.Acct AND a.OperType=b.OperType AND a.OperType IN (2,34) AND b.ECRID = '" + Ecrd + "' AND b.ID > " +
                    Receipts[i] + " AND b.ID < " + Receipts[i+1] + " AND a.PartnerID > 0 AND a.ObjectID > 0 ORDER BY a.PartnerID Desc", "operations");
            DataProcessingPointOfSale(ds, Ecrd);
                }
            }
            }
            // Cash-book entries in the period become one cash document each, unless IsReceipt
            // matches them.
            if (DocumentTypesList.Contains(LocaleString("CashRegister")))
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, [Date], [Desc] as Description,OperType,Sign,Profit,UserID,UserRealtime,ObjectID from cashbook WHERE [Date] BETWEEN '"
                + StartDate.ToString("yyyy-MM-dd") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:59") + "'", "cashbook");
                DataProcessingCashBook(ds);
            }
            if (DocumentTypesList.Contains(LocaleString("Production")))
            {
                // Production is exported in two passes, operation type 6 with materials of type 5
                // and operation type 25 with materials of type 24; an error in either is logged
                // and ends only this section.
                try
                {
                //Just cost
                ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT Acct, OperType,UserRealtime, [Date], GoodID, Qtty, ObjectID, Note, UserID, PriceIn, [ID]  FROM operations " +
                    "WHERE (operations.OperType IN (6) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                    "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "')",
                    "operations");
                DataProcessingProduction(ds);
                //Cost with price
                ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT Acct, OperType,UserRealtime, [Date], GoodID, Qtty, ObjectID, Note, UserID, [ID], PriceIn  FROM operations " +
                    "WHERE (operations.OperType IN (25) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                    "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "')",
                    "operations");
                DataProcessingComplexProduction(ds);
                }
                catch(Exception ex)
                {
                    Logger.RegisterMessage(this, ex);
                }
            }
        }//---
        /// <summary>
        /// Turns each cash-book entry into a cash receipt or payment document with no lines.
        /// </summary>
        private void DataProcessingCashBook(DataSet ds)
        {
            string[] partialKey;
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                Application.DoEvents();
                // Entries that IsReceipt links to a known partner or a ten-digit account number
                // are skipped.
                if (IsReceipt(dr, out partialKey))
                {
                    continue;
                }
                //Creating document
                Document document = new Document();
                document.Items = new List<DocumentItem>();
                int sign = Convert.ToInt32(dr["Sign"]);
                // Sign 1 is money in; any other value is money out.
                MIOperation operType = (sign == 1) ? MIOperation.MoneyIn : MIOperation.MoneyOut;
                int acct = Convert.ToInt32(dr["ID"]);
                // The number is the operation value as two digits followed by the cash-book ID as
                // six, for example a value of 3 and ID 42 give "03000042".
                document.Number = ((int)operType).ToString("00") + acct.ToString("000000");
                // The day comes from Date and the time of day from UserRealtime.
                document.Date = ((DateTime)dr["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dr["UserRealtime"]).ToString("THH:mm:ss");
                document.Comments = dr["Description"].ToString();
                //Seting properies
                document.Consignee = Prefix + partialKey[2];
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(dr["ObjectID"].ToString());
                document.OutgoingOperationType = "11";
                // IsReceipt fills only index 1 of partialKey, so index 2 is null here: Consignee
                // is just Prefix and PartnerID takes the Prefix + "1" branch.
                document.PartnerID = string.IsNullOrEmpty(partialKey[2]) ? Prefix + "1" : Prefix + GetMyPartnerID(partialKey[2]);
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = "1";
                // Profit is written as the cash amount.
                document.Sum = dr["Profit"].ToString();
                //Exporting
                WriteDocument(document);
            }
        }
        /// <summary>
        /// Returns true when the description names a known partner after its first comma, or
        /// contains a ten-digit number; errors are logged and give false.
        /// </summary>
        private bool IsReceipt(DataRow dataRow, out string[] partialKey)
        {
            Application.DoEvents();
            partialKey = new string[3];

            try
            {
                string comments = dataRow["Description"].ToString();
                // For example "Payment, X" looks for a partner whose Company is exactly "X"; a
                // description without a comma skips this test.
                if (comments.Split(',').Length > 1 && !string.IsNullOrEmpty(comments.Split(',')[1].Trim()))
                {
                DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Company = ?", new object[] { comments.Split(',')[1].Trim() });

                if (ds.Tables[0].Rows.Count > 0)
                    {
                            return true;
                    }
                }
                comments = dataRow["Description"].ToString();
                string[] comm = comments.Split(' ');
                for (int i = 0; i < comm.Length; i++)
                {
                    int number = 0;
                    string output = JalreTia.GlobalData.DigitsOnly(comm[i]);
                    if (!string.IsNullOrEmpty(output))
                    {
                        // The int parse limits such tokens to values up to 2147483647; a ten-digit
                        // value that parses returns true at once when an operation has that Acct,
                        // and otherwise is remembered for the check after the loop.
                        if (int.TryParse(output, out number) && output.Length == 10)
                        {
                            object result = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM operations WHERE Acct = ?", number);
                            if (result != null)
                                return true;

                            partialKey[1] = comm[i];
                        }
                    }
                }

                // Any remembered ten-digit token is enough for true, even without a matching
                // operation.
                if (partialKey[1] != null && partialKey[1].Length == 10)
                    return true;

            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message);
            }

            return false;
        }
        // Post DataProcessing 
        // Operation and Total Sums calculation
        private void DataProcessing(DataSet ds)
        {
            // Each row is one account and type pair from SelectOperations and becomes one document
            // holding every row of that account and type as a line.
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                Application.DoEvents();
                //Creating document
                double endSum = 0;
                double endSumIn = 0;
                double endSumOut = 0;
                MIOperation operType = (MIOperation)dr["OperType"];
                int acct = Convert.ToInt32(dr["Acct"]);
                // Header-level dynamic values are computed before the document is built so
                // WriteDocument can find them by the document number.
                ModifierExpression(operType, acct);
                Document document = new Document();
                SaleOperation saleOp = new SaleOperation(GlobalData.WHPro);
                // A sign of 1 selects PriceIn as the line price; any other sign selects PriceOut.
                int type = saleOp.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)(int)(byte)(int)operType, acct);
                string price = (type == 1) ? "PriceIn" : "PriceOut";
                string tax = (type == 1) ? "VATIn" : "VATOut";
                saleOp.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)(int)(byte)(int)operType, acct);
                document.Items = new List<DocumentItem>();
                // The number is the operation type as two digits and the account as six, for
                // example type 2 and account 123 give "02000123"; dynamic values use the same form
                // as their key.
                document.Number = ((int)operType).ToString("00") + acct.ToString("000000");
                // The time of day comes from the first operation row's UserRealTime, the day from
                // the row's Date.
                DateTime UserRealTime = (DateTime)GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?", dr["Acct"], dr["OperType"]);
                document.Date = ((DateTime)dr["Date"]).ToString("yyyy-MM-dd") + UserRealTime.ToString("THH:mm:ss");
                //Seting properies
                document.Comments = saleOp.Note;
                document.Consignee = Prefix + saleOp.baseOperation.PartnerID.ToString();
                document.Contract = "";
                document.IncomingInvoivceDateAndNumber = ".";
                document.IncomingNumber = "";
                document.IncomingOperationType = (operType == MIOperation.Refund) ? "13" : "11";
                document.OutgoingOperationType = (operType == MIOperation.Waste) ? "13" : "11";
                document.ObjectID = Prefix + GetMyObjectID(dr["ObjectID"].ToString());
                // For transfers the receiving storage place is the ObjectID of the type 8 row with
                // the same account; it goes into both Consignee and PartnerID, and WriteDocument
                // looks PartnerID up in DictObjects for transfers.
                if (operType == MIOperation.Transfer || operType == MIOperation.Transfer2)
                {
                    object res = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ObjectID FROM Operations WHERE Acct = ? AND OperType = 8", Convert.ToInt32(dr["Acct"]));
                    document.Consignee = Prefix + GetMyObjectID(res.ToString());
                    document.PartnerID = Prefix + GetMyObjectID(res.ToString());
                }
                else
                {
                    document.Consignee = Prefix + GetMyPartnerID(dr["PartnerID"].ToString());
                    document.PartnerID = Prefix + GetMyPartnerID(dr["PartnerID"].ToString());
                }
                document.VATCalculationMode = "1";
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = "1";

                // Every row of the operation becomes a line.
                DataTable itemDT = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT * FROM operations a WHERE OperType = " + (int)operType + " AND Acct = " + acct, "operations").Tables[0];
                foreach (DataRow itemDR in itemDT.Rows)
                {
                    Application.DoEvents();
                    DocumentItem docItem = new DocumentItem();
                    docItem.Code = Prefix + GetMyGoodID(itemDR["GoodID"].ToString());
                    docItem.CustomDeclaration = "";
                    // Price and quantity are rounded to text first and sums are computed from
                    // those rounded texts, for example price 12.5 and quantity 3 give "12.50",
                    // "3.000" and sum "37.50".
                    docItem.Price = Convert.ToDouble(itemDR[price].ToString()).ToString("0.00");
                    docItem.PriceIn = Convert.ToDouble(itemDR["PriceIn"].ToString()).ToString("0.00");
                    docItem.PriceOut = Convert.ToDouble(itemDR["PriceOut"].ToString()).ToString("0.00");
                    docItem.Qtty = Convert.ToDouble(itemDR["Qtty"].ToString()).ToString("0.000");
                    docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    // The VAT columns hold the per-unit VAT times the quantity.
                    docItem.VATIn = (Convert.ToDouble(itemDR["VATIn"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    docItem.VATOut = (Convert.ToDouble(itemDR["VATOut"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    document.Items.Add(docItem);
                    // Summ Calc
                    endSum += Convert.ToDouble(docItem.Sum);
                    endSumIn += Convert.ToDouble(docItem.SumIn);
                    // After the totals, the line's row-level dynamic values are computed and
                    // stored under the document number followed by the item code.
                    endSumOut += Convert.ToDouble(docItem.SumOut);
                    // Dynamic properties
                    ModifierExpressionItem(operType, acct, Convert.ToInt32(itemDR["GoodID"]), docItem.Code);
                }
                // Insert Summ
                document.Sum = endSum.ToString("0.00");
                document.SumIn = endSumIn.ToString("0.00");
                // Document totals are sums of the rounded line sums; a document with no lines is
                // not written.
                document.SumOut = endSumOut.ToString("0.00");
                // Exporting
                if (document.Items.Count > 0)
                    WriteDocument(document);
            }
        }

        /// <summary>
        /// Merges every operation of one receipt window into a single retail document, with totals
        /// running across all rows.
        /// </summary>
        private void DataProcessingPointOfSale(DataSet ds, string ECRID)
        {
            double sum = 0;
            double sumIn = 0;
            double sumOut = 0;
            Document document;
            document = new Document();
            document.Items = new List<DocumentItem>();
            // Number, date, partner, storage place and the other header fields are reassigned by
            // each row, so the document keeps the values of the last row.
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                Application.DoEvents();
                //Creating document
                MIOperation operType = (MIOperation)dr["OperType"];
                int acct = Convert.ToInt32(dr["Acct"]);
                SaleOperation saleOp = new SaleOperation(GlobalData.WHPro);
                int type = saleOp.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)(int)(byte)(int)operType, acct);
                string price = (type == 1) ? "PriceIn" : "PriceOut";
                string tax = (type == 1) ? "VATIn" : "VATOut";
                // Sales keep their quantities and any other type, 34 in the calling query, is
                // negated, for example quantity 2 at price 5.00 gives "-2.000" and sum "-10.00".
                int sign = (operType == MIOperation.Sale) ? 1 : -1;
                saleOp.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)(int)(byte)(int)operType, acct);
                
                document.Number = ((int)operType).ToString("00") + acct.ToString("000000");
                DateTime UserRealTime = (DateTime)GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?", dr["Acct"], dr["OperType"]);
                document.Date = ((DateTime)dr["Date"]).ToString("yyyy-MM-dd") + UserRealTime.ToString("THH:mm:ss");
                //Seting properies
                document.Comments = "ECR ID: " + ECRID;
                document.Consignee = Prefix + saleOp.baseOperation.PartnerID.ToString();
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(dr["ObjectID"].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = Prefix + GetMyPartnerID(dr["PartnerID"].ToString());
                document.VATCalculationMode = "1";
                document.PriceType = "1";
                document.Rate = "1";
                // The type is always PointOfSale, whatever the row's own type, so WriteDocument
                // uses the retail layout and adds the payment object.
                document.DocType = MIOperation.PointOfSale;
                document.Currency = "1";

                DataTable itemDT = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations WHERE Acct = ? AND OperType = ?", dr["Acct"], dr["OperType"]).Tables[0];
                foreach (DataRow itemDR in itemDT.Rows)
                {
                    Application.DoEvents();
                    DocumentItem docItem = new DocumentItem();
                    docItem.Code = Prefix + GetMyGoodID(itemDR["GoodID"].ToString());
                    docItem.CustomDeclaration = "";
                    docItem.Price = Convert.ToDouble(itemDR[price].ToString()).ToString("0.00");
                    docItem.PriceIn = Convert.ToDouble(itemDR["PriceIn"].ToString()).ToString("0.00");
                    docItem.PriceOut = Convert.ToDouble(itemDR["PriceOut"].ToString()).ToString("0.00");
                    docItem.Qtty = (Convert.ToDouble(itemDR["Quantity"].ToString()) * sign).ToString("0.000");
                    docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    // The line's VAT rate comes from GoodVAT, which gives "0" when the good has no
                    // VAT group.
                    docItem.VAT = GoodVAT(itemDR["GoodID"].ToString());
                    // Abs keeps the VAT amounts positive even on negated lines.
                    docItem.VATIn = (Convert.ToDouble(itemDR["VATIn"].ToString()) * Math.Abs(Convert.ToDouble(docItem.Qtty))).ToString("0.00");
                    docItem.VATOut = (Convert.ToDouble(itemDR["VATOut"].ToString()) * Math.Abs(Convert.ToDouble(docItem.Qtty))).ToString("0.00");
                    document.Items.Add(docItem);
                    sum += Convert.ToDouble(docItem.Sum);
                    sumIn += Convert.ToDouble(docItem.SumIn);
                    sumOut += Convert.ToDouble(docItem.SumOut);
                    Application.DoEvents();
                }
                // The totals are rewritten after every row, so after the last row they hold the
                // whole window.
                document.Sum = sum.ToString("0.00");
                document.SumIn = sumIn.ToString("0.00");
                document.SumOut = sumOut.ToString("0.00");
            }
            // Exporting
            if (document.Items.Count > 0)
                WriteDocument(document);
        }

        /// Production
        private void DataProcessingProduction(DataSet ds)
        {
            // Each type 6 row is one produced good; its materials are the type 5 rows of the same
            // account, shared out by the good's share of the total produced quantity.
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                Application.DoEvents();
                //Creating document
                MIOperation operType = (MIOperation)dr["OperType"];
                int acct = Convert.ToInt32(dr["Acct"]);
                // Total quantity produced under this account and type.
                double docSum = Convert.ToDouble(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM operations WHERE Acct = " + acct + " AND OperType = " + ((int)operType).ToString()));
                // A zero total skips the row, which also keeps the division below from dividing by
                // zero.
                if (docSum == 0)
                    continue; // No resources to this product/material
                Document document = new Document();
                document.Items = new List<DocumentItem>();
                // The number is Prefix plus the row's own operation ID as eight digits, not the
                // account, so each product of a multi-product account gets its own document.
                string number = Convert.ToInt32(dr["ID"]).ToString("00000000");
                document.Number =  Prefix + number;
                document.Date = ((DateTime)dr["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dr["UserRealTime"]).ToString("THH:mm:ss");
                document.Comments = dr["Note"].ToString();
                //Seting properies
                document.Consignee = Prefix + "1";
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(dr["ObjectID"].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = Prefix + "1";
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = "1";
                //
                DocumentItem docItemPr = new DocumentItem();
                docItemPr.Code = Prefix + GetMyGoodID(dr["GoodID"].ToString());
                docItemPr.CustomDeclaration = "G";
                docItemPr.Qtty = Convert.ToDouble(dr["Qtty"].ToString()).ToString("0.0000");
                // For example products of 30 and 10 units give a total of 40, so the document for
                // the 30-unit row gets K = 0.75.
                document.K = Convert.ToDouble(dr["Qtty"].ToString()) / docSum;
                //
                DataTable itemDT = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 5 AND Acct = " + acct, "operations").Tables[0];
                double inSum = 0;
                foreach (DataRow itemDR in itemDT.Rows)
                {
                    Application.DoEvents();
                    DocumentItem docItem = new DocumentItem();
                    docItem.Code = Prefix + GetMyGoodID(itemDR["GoodID"].ToString());
                    docItem.CustomDeclaration = "M";
                    // A material of 8 units then gets 6.000000 units in that document, and PriceIn
                    // becomes its unit PriceIn times that quantity, for example 2.00 gives
                    // "12.00".
                    docItem.Qtty = (Convert.ToDouble(itemDR["Quantity"].ToString()) * document.K).ToString("0.000000");
                    docItem.PriceIn =  (Convert.ToDouble(itemDR["PriceIn"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    // Any type 21 or 23 operation for the material good sets HasReceipt.
                    object receiptID = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM operations WHERE OperType IN (21,23) AND GoodID = ?", itemDR["GoodID"]);
                    docItem.HasReceipt = receiptID != null;
                    document.Items.Add(docItem);
                    inSum += Convert.ToDouble(docItem.PriceIn);
                }
                // The product line's PriceIn is the sum of its material line costs, and the
                // product line is added after all materials.
                docItemPr.PriceIn = inSum.ToString("0.00");
                document.Items.Add(docItemPr);
                // Exporting
                if (document.Items.Count > 0)
                    WriteDocument(document);
            }
        }

        /// <summary>
        /// Same as DataProcessingProduction for operation type 25, with materials taken from type
        /// 24 rows of the same account.
        /// </summary>
        private void DataProcessingComplexProduction(DataSet ds)
        {
            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                Application.DoEvents();
                //Creating document
                MIOperation operType = (MIOperation)dr["OperType"];
                int acct = Convert.ToInt32(dr["Acct"]);
                double docSum = Convert.ToDouble(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM operations WHERE Acct = " + acct + " AND OperType = " + ((int)operType).ToString()));
                if (docSum == 0)
                    continue; // No resources to this product/material
                Document document = new Document();
                document.Items = new List<DocumentItem>();
                string number = Convert.ToInt32(dr["ID"]).ToString("00000000");
                document.Number = Prefix + number;
                document.Date = ((DateTime)dr["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dr["UserRealTime"]).ToString("THH:mm:ss");
                document.Comments = dr["Note"].ToString();
                //Seting properies
                document.Consignee = Prefix + "1";
                document.Contract = "";
                document.ObjectID = Prefix + GetMyObjectID(dr["ObjectID"].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = Prefix + "1";
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = "1";
                //
                DocumentItem docItemPr = new DocumentItem();
                docItemPr.Code = Prefix + GetMyGoodID(dr["GoodID"].ToString());
                docItemPr.CustomDeclaration = "G";
                docItemPr.Qtty = Convert.ToDouble(dr["Qtty"].ToString()).ToString("0.0000");
                document.K = Convert.ToDouble(dr["Qtty"].ToString()) / docSum;
                //
                DataTable itemDT = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 24 AND Acct = " + acct, "operations").Tables[0];
                double inSum = 0;
                foreach (DataRow itemDR in itemDT.Rows)
                {
                    Application.DoEvents();
                    DocumentItem docItem = new DocumentItem();
                    docItem.Code = Prefix + GetMyGoodID(itemDR["GoodID"].ToString());
                    docItem.CustomDeclaration = "M";
                    docItem.Qtty = (Convert.ToDouble(itemDR["Quantity"].ToString()) * document.K).ToString("0.000000");
                    docItem.PriceIn = (Convert.ToDouble(itemDR["PriceIn"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.00");
                    object receiptID = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM operations WHERE OperType IN (21,23) AND GoodID = ?", itemDR["GoodID"]);
                    docItem.HasReceipt = receiptID != null;
                    document.Items.Add(docItem);
                    inSum += Convert.ToDouble(docItem.PriceIn);
                }
                docItemPr.PriceIn = inSum.ToString("0.00");
                document.Items.Add(docItemPr);
                // Exporting
                if (document.Items.Count > 0)
                    WriteDocument(document);
            }
        }
        

        /// <summary>
        /// Create 1C: document
        /// </summary>
        /// <param name="document">Document</param>
        private void WriteDocument(Document document)
        {
            XMLObject xoBody;

             // When DocumentTypesList is empty every document passes; otherwise the type's
             // localized name must occur in the list text, matched as a substring.
             try
             {
                 // Check for document type
                 if (!string.IsNullOrEmpty(DocumentTypesList))
                 {
                     switch (document.DocType)
                     {
                         case MIOperation.Purchase:
                             if (!DocumentTypesList.Contains(LocaleString("Purchase")))
                                 return;
                             break;
                         case MIOperation.Sale:
                             if (!DocumentTypesList.Contains(LocaleString("Sale")))
                                 return;
                             break;
                         case MIOperation.StockTaking:
                             if (!DocumentTypesList.Contains(LocaleString("StockTaking")))
                                 return;
                             break;
                         case MIOperation.Transfer:
                             if (!DocumentTypesList.Contains(LocaleString("Transfer")))
                                 return;
                             break;
                         case MIOperation.Refund:
                             if (!DocumentTypesList.Contains(LocaleString("Refund")))
                                 return;
                             break;
                         case MIOperation.Waste:
                             if (!DocumentTypesList.Contains(LocaleString("Waste")))
                                 return;
                             break;
                         case MIOperation.PointOfSale:
                            if (!DocumentTypesList.Contains(LocaleString("POS")))
                                 return;
                             break;
                         case MIOperation.WriteOff:
                             if (!DocumentTypesList.Contains(LocaleString("WriteOff")))
                                 return;
                             break;
                         case MIOperation.MoneyIn:
                             //// Income memo order
                             if (!DocumentTypesList.Contains(LocaleString("CashRegister")))
                                 return;
                             break;
                         case MIOperation.MoneyOut:
                             //// Outcome memo order
                             if (!DocumentTypesList.Contains(LocaleString("CashRegister")))
                                 return;
                             break;
                         //Bookkeeping Reference
                         case MIOperation.Production2:
                             if (!DocumentTypesList.Contains(LocaleString("Production")))
                                 return;
                             break;
                         // Complex production passes under the same "Production" entry and is then
                         // relabelled, so it uses the Production2 document type, header and row
                         // layout.
                         case MIOperation.ComplexProduction2:
                             if (!DocumentTypesList.Contains(LocaleString("Production")))
                                 return;
                             document.DocType = MIOperation.Production2;
                             break;
                     }
                 }
            
             // The document is written apart and copied to the file only once whole, so a document
             // that fails part-way leaves no open element behind it.
             var documentText = new StringBuilder();
             // Fragment conformance allows several top-level objects, the document and for retail
             // sales its payment, in one buffer.
             XmlWriter documentWriter = XmlWriter.Create(documentText, new XmlWriterSettings { ConformanceLevel = ConformanceLevel.Fragment, Indent = true, IndentChars = "\t" });
             xoBody = new XMLObject(documentWriter);

             // The document's matching key is the pair of number and date under one Ссылка with
             // the object's Нпп.
             xoBody.WriteObjectStartElement((++LinkNumber).ToString(),
                 OperationLink[document.DocType], ExchangeRules[OperationLink[document.DocType]]);
             xoBody.WriteLinkStartElement(LinkNumber.ToString());
             xoBody.WriteProperty("НомерДок", "Строка", document.Number);
             xoBody.WriteProperty("ДатаДок", "Дата", document.Date);
             xoBody.WriteLinkEndElement();
             switch (document.DocType)
             {
                 case MIOperation.Production2:
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     break;
                 case MIOperation.Purchase:
                     xoBody.WriteProperty("Договор", Guides["Contract"], document.Contract);
                     xoBody.WriteProperty("Курс", "Число", document.Rate);
                     xoBody.WritePropertyRaw("ВариантРасчетаНалогов", Guides["VATCalculationType"], DictVATCalculationMode[document.VATCalculationMode]);
                     xoBody.WriteProperty("НомерДокВходящий", "Строка", document.IncomingNumber);
                     xoBody.WriteProperty("ДатаНомерСчетаФактуры", "Строка", document.IncomingInvoivceDateAndNumber); 
                     xoBody.WriteProperty("ВерсияОбъекта", "Строка", document.XMLObjectVersion);
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     // Header lookups in DictObjects, DictPartners and the other tables throw on a
                     // missing key; the catch at the end then drops the whole document.
                     xoBody.WritePropertyRaw("МестоХранения", Guides["Object"], DictObjects[document.ObjectID]);
                     xoBody.WriteProperty("ВидПоступления", "Число", document.IncomingOperationType);
                     xoBody.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                     break;
                 case MIOperation.Sale:
                     xoBody.WriteProperty("Договор", Guides["Contract"], document.Contract);
                     xoBody.WriteProperty("Курс", "Число", document.Rate);
                     xoBody.WritePropertyRaw("ВариантРасчетаНалогов", Guides["VATCalculationType"], DictVATCalculationMode[document.VATCalculationMode]);
                     xoBody.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     xoBody.WritePropertyRaw("МестоХранения", Guides["Object"], DictObjects[document.ObjectID]);
                     xoBody.WriteProperty("ВидОтгрузки", "Число", document.OutgoingOperationType);
                     xoBody.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                     xoBody.WritePropertyRaw("Грузополучатель", Guides["Partner"], DictPartners[document.PartnerID]);
                     break;
                 case MIOperation.StockTaking:
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     xoBody.WritePropertyRaw("МестоХранения", Guides["Object"], DictObjects[document.ObjectID]);
                     xoBody.WriteProperty("ВидТМЦ", "Число", "1");
                     xoBody.WriteProperty("ТМЦ_41_1", "Число", "1");
                     xoBody.WriteProperty("ТМЦ_41_2", "Число", "1");
                     xoBody.WriteProperty("ТМЦ_41_3", "Число", "1");
                     xoBody.WriteProperty("ТМЦ_41_4", "Число", "1");
                     break;
                 case MIOperation.Transfer:
                 case MIOperation.Transfer2:
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     xoBody.WritePropertyRaw("Склад", Guides["Object"], DictObjects[document.ObjectID]);
                     // The receiving storage place comes from PartnerID, which the transfer branch
                     // of DataProcessing filled with a storage place code.
                     xoBody.WritePropertyRaw("СкладПолучатель", Guides["Object"], DictObjects[document.PartnerID]);
                     xoBody.WriteProperty("ВидПеремещения", "Число", "9");
                     break;
                 case MIOperation.Refund:
                     xoBody.WriteProperty("Договор", Guides["Contract"], document.Contract);
                     xoBody.WriteProperty("Курс", "Число", document.Rate);
                     xoBody.WritePropertyRaw("ВариантРасчетаНалогов", Guides["VATCalculationType"], DictVATCalculationMode[document.VATCalculationMode]);
                     xoBody.WriteProperty("НомерДокВходящий", "Строка", document.IncomingNumber);
                     xoBody.WriteProperty("ДатаНомерСчетаФактуры", "Строка", document.IncomingInvoivceDateAndNumber);
                     xoBody.WriteProperty("ВерсияОбъекта", "Строка", document.XMLObjectVersion);
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     xoBody.WritePropertyRaw("МестоХранения", Guides["Object"], DictObjects[document.ObjectID]);
                     xoBody.WriteProperty("ВидПоступления", "Число", document.IncomingOperationType);
                     xoBody.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                     break;
                 case MIOperation.Waste:
                     xoBody.WriteProperty("Договор", Guides["Contract"], document.Contract);
                     xoBody.WriteProperty("Курс", "Число", document.Rate);
                     xoBody.WritePropertyRaw("ВариантРасчетаНалогов", Guides["VATCalculationType"], DictVATCalculationMode[document.VATCalculationMode]);
                     xoBody.WritePropertyRaw("ТипЦен", Guides["PriceType"], DictPriceType[document.PriceType]);
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     xoBody.WritePropertyRaw("МестоХранения", Guides["Object"], DictObjects[document.ObjectID]);
                     xoBody.WriteProperty("ВидОтгрузки", "Число", document.OutgoingOperationType);
                     xoBody.WritePropertyRaw("Контрагент", Guides["Partner"], DictPartners[document.PartnerID]);
                     xoBody.WritePropertyRaw("Грузополучатель", Guides["Partner"], DictPartners[document.PartnerID]);
                     break;
                 case MIOperation.PointOfSale:
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     xoBody.WritePropertyRaw("МестоХранения", Guides["Object"], DictObjects[document.ObjectID]);
                     break;
                 case MIOperation.WriteOff:
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);                         
                     break;
                 case MIOperation.MoneyIn:
                     xoBody.WritePropertyRaw("Валюта", Guides["Currency"], DictCurrency[document.Currency]);
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     xoBody.WriteProperty("Основание", "Строка", document.Comments);
                     xoBody.WriteProperty("Приложение", "Строка", "");
                     xoBody.WriteProperty("ПринятоОт", "Строка", document.Comments);
                     xoBody.WriteProperty("Сумма", "Число", document.Sum);
                     // Cash receipts always refer to the fixed "100" VAT entry from SelectVATs.
                     xoBody.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT["100"]);
                     xoBody.WriteProperty("НДС", "Число", "");
                     xoBody.WriteProperty("КурсОплаты", "Число", "1");
                     xoBody.WriteProperty("Валютный", "Число", "1");
                     xoBody.WriteProperty("УказатьНДС", "Число", "1");
                     break;
                 case MIOperation.MoneyOut:
                     xoBody.WritePropertyRaw("Валюта", Guides["Currency"], DictCurrency[document.Currency]);
                     xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                     xoBody.WriteProperty("Основание", "Строка", document.Comments);
                     xoBody.WriteProperty("Приложение", "Строка", "");
                     xoBody.WriteProperty("ПоДокументу", "Строка", "");
                     xoBody.WriteProperty("Выдать", "Строка", document.Comments);
                     xoBody.WriteProperty("Сумма", "Число", document.Sum);
                     xoBody.WriteProperty("КурсОплаты", "Число", "1");
                     xoBody.WriteProperty("Валютный", "Число", "1");
                     // Cash payments refer to the partner as Субконто1.
                     xoBody.WritePropertyRaw("Субконто1", Guides["Partner"], DictPartners[document.PartnerID]);
                     break;
             }
             
             /// Dynamical properties in docs
             List<DocumentObjectValue> dovs = _modifiersValues.FindAll(
                 delegate(DocumentObjectValue item)
                     {
                         // Header-level dynamic values match on the document number alone.
                         if (item.ID == document.Number)
                             return true;
                         return false;
                     });

                for (int i = 0; i < dovs.Count; i++)
                {
                    DocumentObjectValue dov = dovs[i];
                    DocumentObject dO = dov.Modifier;
                    // Only modifiers from this document type's section and outside the table part
                    // are written; both branches write the value the same way.
                    if (dO.DocumentName == OperationLink[document.DocType] && !dO.TablePart)
                    {
                        if (dO.Type.ToLower().Contains("ссылка"))
                        {
                            xoBody.WriteProperty(dO.Name, dO.Type, dov.Value);
                        }
                        else
                        {
                            xoBody.WriteProperty(dO.Name, dO.Type, dov.Value);
                        }
                    }
                }

             // The table part is opened only when the document has lines, and closed under the
             // same test below.
             if (document.Items.Count > 0)
                 xoBody.WriteTablePartStartElement();

             foreach (DocumentItem docItem in document.Items)
             {
                 Application.DoEvents();
                 switch (document.DocType)
                 {
                     //Production
                     case MIOperation.Production2:
                         // Declaration Fork
                         switch (docItem.CustomDeclaration)
                         {
                             //Product
                             case "G":
                                 // Product lines and material lines get fixed account pairs; the
                                 // product record carries the summed material cost as its Сумма.
                                 xoBody.WriteRecordStartElement();
                                 xoBody.WriteProperty("СчетДт", "ПланСчетовСсылка.Основной", "43");
                                 xoBody.WriteProperty("СчетКт", "ПланСчетовСсылка.Основной", "20");
                                 xoBody.WritePropertyRaw("СубконтоДт1", Guides["Nomenclature"], DictItems[docItem.Code]);
                                 xoBody.WritePropertyRaw("СубконтоДт2", Guides["Object"], DictObjects[document.ObjectID]);
                                 xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                                 xoBody.WriteProperty("Сумма", "Число", docItem.PriceIn);
                                 xoBody.WriteProperty("Содержание", "Строка", "");
                                 WriteRowProperties();
                                 xoBody.WriteRecordEndElement();
                                 break;
                             //Material
                             case "M":
                                 xoBody.WriteRecordStartElement();
                                 xoBody.WriteProperty("СчетДт", "ПланСчетовСсылка.Основной", "20");
                                 // The material's credit account depends on HasReceipt.
                                 xoBody.WriteProperty("СчетКт", "ПланСчетовСсылка.Основной", (docItem.HasReceipt) ? "43" : "41.2");
                                 xoBody.WritePropertyRaw("СубконтоКт1", Guides["Nomenclature"], DictItems[docItem.Code]);
                                 xoBody.WritePropertyRaw("СубконтоКт2", Guides["Object"], DictObjects[document.ObjectID]);
                                 xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                                 xoBody.WriteProperty("Сумма", "Число", docItem.PriceIn);
                                 xoBody.WriteProperty("Содержание", "Строка", "");
                                 WriteRowProperties();
                                 xoBody.WriteRecordEndElement();
                                 break;
                         }
                         break;
                     //Purchase
                     case MIOperation.Purchase:
                         xoBody.WriteRecordStartElement();
                         // Purchase lines use the incoming price, sum and VAT, with Всего
                         // repeating the sum.
                         xoBody.WritePropertyRaw("Товар", Guides["Nomenclature"], DictItems[docItem.Code]);
                         xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                         xoBody.WriteProperty("Цена", "Число", docItem.PriceIn);
                         xoBody.WriteProperty("Сумма", "Число", docItem.SumIn);
                         xoBody.WriteProperty("НДС", "Число", docItem.VATIn);
                         xoBody.WriteProperty("Всего", "Число", docItem.SumIn);
                         xoBody.WriteProperty("ГТД", Guides["CustomDocument"], null);                         
                         WriteRowProperties();
                         xoBody.WriteRecordEndElement();
                         break;
                     //Sale
                     case MIOperation.Sale:
                         xoBody.WriteRecordStartElement();
                         // Sale, refund and retail lines use the outgoing price, sum and VAT.
                         xoBody.WritePropertyRaw("Товар", Guides["Nomenclature"], DictItems[docItem.Code]);
                         xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                         xoBody.WriteProperty("Цена", "Число", docItem.PriceOut);
                         xoBody.WriteProperty("Сумма", "Число", docItem.SumOut);
                         xoBody.WriteProperty("НДС", "Число", docItem.VATOut);
                         xoBody.WriteProperty("Всего", "Число", docItem.SumOut);
                         xoBody.WriteProperty("ГТД", Guides["CustomDocument"], null);
                         WriteRowProperties();
                         xoBody.WriteRecordEndElement();
                         break;
                     //Stock Taking
                     case MIOperation.StockTaking:
                         xoBody.WriteRecordStartElement();
                         // Stock-taking lines carry the good, quantity and incoming sum with a
                         // fixed account.
                         xoBody.WritePropertyRaw("МПЗ", Guides["Nomenclature"], DictItems[docItem.Code]);
                         xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                         xoBody.WriteProperty("ВидМПЗ", "Строка", "Товар");
                         xoBody.WriteProperty("Сумма", "Число", docItem.SumIn);
                         xoBody.WriteProperty("Счет", "ПланСчетовСсылка.Основной", "41.2");
                         xoBody.WriteProperty("ФормироватьПроводку", "Строка", "Да");
                         WriteRowProperties();
                         xoBody.WriteRecordEndElement();
                         break;
                     //Transfer
                     case MIOperation.Transfer:
                     case MIOperation.Transfer2:
                         xoBody.WriteRecordStartElement();
                         // Transfer lines carry the good, quantity and incoming sum.
                         xoBody.WritePropertyRaw("Товар", Guides["Nomenclature"], DictItems[docItem.Code]);
                         xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                         xoBody.WriteProperty("Всего", "Число", docItem.SumIn);
                         WriteRowProperties();
                         xoBody.WriteRecordEndElement();
                         break;
                     //Refund
                     case MIOperation.Refund:
                         xoBody.WriteRecordStartElement();
                         xoBody.WritePropertyRaw("Товар", Guides["Nomenclature"], DictItems[docItem.Code]);
                         xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                         xoBody.WriteProperty("Цена", "Число", docItem.PriceOut);
                         xoBody.WriteProperty("Сумма", "Число", docItem.SumOut);
                         xoBody.WriteProperty("НДС", "Число", docItem.VATOut);
                         xoBody.WriteProperty("Всего", "Число", docItem.SumOut);
                         xoBody.WriteProperty("ГТД", Guides["CustomDocument"], null);
                         WriteRowProperties();
                         xoBody.WriteRecordEndElement();
                         break;
                     //Waste
                     case MIOperation.Waste:
                         xoBody.WriteRecordStartElement();
                         xoBody.WritePropertyRaw("Товар", Guides["Nomenclature"], DictItems[docItem.Code]);
                         xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                         // Waste lines use the incoming price, sum and VAT.
                         xoBody.WriteProperty("Цена", "Число", docItem.PriceIn);
                         xoBody.WriteProperty("Сумма", "Число", docItem.SumIn);
                         xoBody.WriteProperty("НДС", "Число", docItem.VATIn);
                         xoBody.WriteProperty("Всего", "Число", docItem.SumIn);
                         xoBody.WriteProperty("ГТД", Guides["CustomDocument"], null);
                         WriteRowProperties();
                         xoBody.WriteRecordEndElement();
                         break;
                     //POS
                     case MIOperation.PointOfSale:
                         xoBody.WriteRecordStartElement();
                         xoBody.WritePropertyRaw("Товар", Guides["Nomenclature"], DictItems[docItem.Code]);
                         xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                         xoBody.WriteProperty("Цена", "Число", docItem.PriceOut);
                         xoBody.WriteProperty("Сумма", "Число", docItem.SumOut);
                         xoBody.WriteProperty("НДС", "Число", docItem.VATOut);
                         xoBody.WriteProperty("Всего", "Число", docItem.SumOut);
                         xoBody.WriteProperty("ГТД", Guides["CustomDocument"], null);
                         WriteRowProperties();
                         xoBody.WriteRecordEndElement();
                         break;
                     //WriteOff
                     case MIOperation.WriteOff:
                         xoBody.WriteRecordStartElement();
                         // Each write-off line produces two records: the goods record with row
                         // dynamic values, and a second record with empty amounts and no dynamic
                         // values.
                         xoBody.WriteProperty("СчетДт", "ПланСчетовСсылка.Основной", "94");
                         xoBody.WriteProperty("СчетКт", "ПланСчетовСсылка.Основной", "41.2");
                         xoBody.WritePropertyRaw("СубконтоКт1", Guides["Nomenclature"], DictItems[docItem.Code]);
                         xoBody.WritePropertyRaw("СубконтоКт2", Guides["Object"], DictObjects[document.ObjectID]);
                         xoBody.WriteProperty("Количество", "Число", docItem.Qtty);
                         xoBody.WriteProperty("Сумма", "Число", docItem.SumIn);
                         xoBody.WriteProperty("Содержание", "Строка", "");
                         WriteRowProperties();
                         xoBody.WriteRecordEndElement();
                         xoBody.WriteRecordStartElement();
                         xoBody.WriteProperty("Количество", "Число", "");
                         xoBody.WriteProperty("Сумма", "Число", "");
                         xoBody.WriteProperty("СчетДт", "ПланСчетовСсылка.Основной", "94");
                         xoBody.WriteProperty("СчетКт", "ПланСчетовСсылка.Основной", "68.2");
                         xoBody.WriteProperty("СубконтоДт1", "Строка", "Налог");
                         xoBody.WriteProperty("Содержание", "Строка", "Восстановлен НДС");
                         xoBody.WriteRecordEndElement();
                         break;
                 }

                /// Dynamical row properties, written into the line's record before it ends
                void WriteRowProperties()
                {
                 // Row values match on the document number followed by the line's item code, as
                 // ModifierExpressionItem stores them; this reassigns the outer dovs list, which
                 // is no longer needed at that point.
                 dovs = _modifiersValues.FindAll(
                 delegate(DocumentObjectValue item)
                 { 
                     if(item.ID == document.Number + docItem.Code)
                        return true;
                     return false;
                 });

                for (int i = 0; i < dovs.Count; i++)
                {
                    DocumentObjectValue dov = dovs[i];
                    DocumentObject dO = dov.Modifier;
                    // Only table-part modifiers from this document type's section are written.
                    if (dO.DocumentName == OperationLink[document.DocType] && dO.TablePart)
                    {
                        if (dO.Type.ToLower().Contains("ссылка"))
                        {
                            xoBody.WriteProperty(dO.Name, dO.Type, dov.Value);
                        }
                        else
                        {
                            xoBody.WriteProperty(dO.Name, dO.Type, dov.Value);
                        }
                    }
                }
                }
             }

             if (document.Items.Count > 0)
                 xoBody.WriteTablePartEndElement();

             xoBody.WriteObjectEndElement();

             // A retail document is followed by a cash receipt object for its outgoing total; its
             // number is "C" plus the document number without its first character, for example
             // "02000123" gives "C2000123".
             if (document.DocType == MIOperation.PointOfSale)
             {
                 ///Start
                 ///Создание дополнительного документа на оплату

                 xoBody.WriteObjectStartElement((++LinkNumber).ToString(), 
                     OperationLink[MIOperation.MoneyIn],
                     ExchangeRules[OperationLink[MIOperation.MoneyIn]]);
                 xoBody.WriteLinkStartElement(LinkNumber.ToString());
                 //
                 xoBody.WriteProperty("ДатаДок", "Дата", document.Date);
                 xoBody.WriteProperty("НомерДок", "Строка", "C" + document.Number.Substring(1));
                 xoBody.WriteLinkEndElement();
                 //
                 xoBody.WritePropertyRaw("Валюта", Guides["Currency"], DictCurrency[document.Currency]);
                 xoBody.WriteProperty("Комментарий", "Строка", document.Comments);
                 xoBody.WriteProperty("Основание", "Строка", document.Comments);
                 xoBody.WriteProperty("Приложение", "Строка", "");
                 xoBody.WriteProperty("ПринятоОт", "Строка", document.Comments);
                 // The payment amount is the retail document's outgoing total.
                 xoBody.WriteProperty("Сумма", "Число", document.SumOut);
                 xoBody.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT["100"]);
                 xoBody.WriteProperty("НДС", "Число", "");
                 xoBody.WriteProperty("КурсОплаты", "Число", "1");
                 xoBody.WriteProperty("Валютный", "Число", "1");
                 xoBody.WriteProperty("УказатьНДС", "Число", "1");
                 //

                 xoBody.WriteObjectEndElement();
             }
             /// Stop
             documentWriter.Flush();
             // Only a fully written document is copied into the export file; after an exception
             // above the file gets nothing from this document, while the Нпп numbers already taken
             // are not reused.
             __xmlWriter.WriteRaw(documentText.ToString());
             }
                catch(Exception ex)
             {
                string s = ex.Message; 
                 // The failure is only logged and the export continues with the next document.
                 Logger.RegisterMessage(this, ex.Message);
             }
        }

        /// <summary>
        /// Data Processing: Get Patner ID from database (returns ERP ID)
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        private string GetMyPartnerID(string id)
        {
            // A non-numeric ID maps to "1" without a query; a failed lookup is logged and GetMyID
            // then falls back to the ID form.
            int val = 0;
            if (!int.TryParse(id, out val))
                return "1";

            string query = "SELECT Code FROM partners WHERE ID = " + id;
            object code = null;
            try
            {
                code = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar(query);
            }
            catch(Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message + " PartnerID:" + id);
            }

            return GetMyID(id, code);
        }

        private string GetMyObjectID(string id)
        {
            // Looks up the storage place's code and lets GetMyID choose between ID and code.
            object code = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM objects WHERE ID = " + id);
            return GetMyID(id, code);
        }

        private string GetMyGoodID(string id)
        {
            // Looks up the good's code and lets GetMyID choose between ID and code.
            object code = JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM goods WHERE ID = " + id);
            return GetMyID(id, code);
        }

        /// <summary>
        /// With UseInternalID the ID is returned as is; otherwise the trimmed code, or "I" plus the
        /// ID when the code is null, empty or blank, for example ID 42 with code "  " gives "I42".
        /// </summary>
        private string GetMyID(object id, object code)
        {
            if (UseInternalID)
                return id.ToString();
            if (code != null && !string.IsNullOrEmpty(code.ToString().Trim()))
                return code.ToString().Trim();

            return "I" + id.ToString();
        }

        /// <summary>
        /// Document type names are compared in translated form, so DocumentTypesList must hold the
        /// localized names.
        /// </summary>
        private string LocaleString(string stringToLocalize)
        {
            return JalreTia.GlobalData.TranslateManager.Localize(stringToLocalize);
        }

        #region Properties

        /// <summary>
        /// For each header modifier of this operation's document type that has an expression, runs
        /// it with the operation type and account as parameters and stores the result under the
        /// document number.
        /// </summary>
        private void ModifierExpression(MIOperation operType, int acct)
        {
            for (int i = 0; i < _documentModifiers.Count; i++)
            {
                DocumentObject dObj = _documentModifiers[i];
                if (dObj.DocumentName != OperationLink[operType] || dObj.TablePart)
                    continue;

                if (string.IsNullOrEmpty(dObj.Expression))
                    continue;

                object value = GlobalData.WHPro.dbApp.ExecuteScalar(dObj.Expression, (int)operType, acct);
                
                // A null result stores nothing, so a value stored earlier for this document and
                // modifier remains.
                if(value == null)
                    continue;

                DocumentObjectValue dov = new DocumentObjectValue();
                dov.Modifier = dObj;
                dov.ID = ((int)operType).ToString("00") + acct.ToString("000000");
                double result;
                
                // Numeric results are normalized: whole values lose their decimals and others keep
                // two, for example 5.0 gives "5" and 2.5 gives "2.50"; anything else is kept as
                // text.
                dov.Value = Double.TryParse(value.ToString(), out result) ?
                result.ToString(((int)result == result) ? "0" : "0.00") :
                value.ToString();

                // Removes any earlier value for the same document and modifier, so a document
                // exported again does not get two values.
                _modifiersValues.RemoveAll(x => x.ID == dov.ID && x.Modifier == dObj);
                _modifiersValues.Add(dov);
            }
        }

        /// <summary>
        /// Same as ModifierExpression for table-part modifiers, run with the good ID, operation
        /// type and account, and keyed by the document number followed by the item code.
        /// </summary>
        private void ModifierExpressionItem(MIOperation operType, int acct, int goodID, string goodCode)
        {
            for (int i = 0; i < _documentModifiers.Count; i++)
            {
                DocumentObject dObj = _documentModifiers[i];
                if (dObj.DocumentName != OperationLink[operType] || !dObj.TablePart)
                    continue;

                if (string.IsNullOrEmpty(dObj.Expression))
                    continue;

                object value = GlobalData.WHPro.dbApp.ExecuteScalar(dObj.Expression, goodID, (int)operType, acct);

                if (value == null)
                    continue;

                DocumentObjectValue dov = new DocumentObjectValue();
                dov.Modifier = dObj;
                dov.ID = ((int)operType).ToString("00") + acct.ToString("000000") + goodCode;
                double result;

                dov.Value = Double.TryParse(value.ToString(), out result) ?
                    result.ToString(((int)result == result) ? "0" : "0.00") :
                    value.ToString();

                _modifiersValues.RemoveAll(x => x.ID == dov.ID && x.Modifier == dObj);
                _modifiersValues.Add(dov);
            }
        }
        #endregion
 


        /// <summary>
        /// Returns the VATValue of the good's VAT group, or "0" when the good or its group is not
        /// found.
        /// </summary>
        private string GoodVAT(string goodID)
        {
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT VATValue FROM goods, vatgroups WHERE goods.TaxGroup = vatgroups.ID AND goods.ID = "
                + goodID, "goods");

            if (ds.Tables[0].Rows.Count > 0)
                return ds.Tables[0].Rows[0]["VATValue"].ToString();
            return "0";
        }
        #endregion
        #region Import from XML
        /// <summary>
        /// Parse import files from 1C: ERP
        /// </summary>
        private void GetDataFromERP()
        {
            // Each .xml file directly in the exchange folder is handed to ParseDocument;
            // subfolders such as IN and OUT are not searched.
            string[] files = Directory.GetFiles(GlobalExchangeFolder, "*.xml");
            foreach (string file in files)
            {
                ParseDocument(file);
            }
            ServerActiveState = ServerActiveState.Idle;
        }

        private void ParseDocument(string fileName)
        {

        }

        #region Every-day Document processing

        /// <summary>
        /// Looks up a good by the column named in GoodsIDField and returns its ID, or 0 when no row
        /// is found or the ID is null.
        /// </summary>
        private int GetGoodID(string code)
        {
            int goodID = 0;
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT TOP 1 goods.ID as ID FROM goods WHERE " + GoodsIDField.ToString() + " = ?",
                new object[] { code });

            if (ds.Tables[0].Rows.Count > 0)
            {
                Type value = ds.Tables[0].Rows[0]["ID"].GetType();
                if (value == typeof(System.DBNull))
                    return 0;
                goodID = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return goodID;
        }

        private Telbebex.Common.CommonModule.TObject SetObject(int objectID, string objectName)
        {
            
            // ID 0 selects storage place 1; otherwise the place is found by name and created when
            // not found, and the current object of the list is returned either way.
            if (objectID == 0)
            {
                GlobalData.WHPro.objects.Find(1);
            }
            else
            {
                if (GlobalData.WHPro.objects.Find(objectName) != INomenclature.SearchResultsType.Found)
                    CreateObject(objectID, objectName);
            }
            
            return GlobalData.WHPro.objects.Object;
        }

        /// <summary>
        /// Creates a storage place whose code is the given ID, with no group (-1) and price group
        /// A; if Add fails, the name is shown in a message box.
        /// </summary>
        private void CreateObject(int objectID, string objectName)
        {
            Telbebex.Common.CommonModule.TObject objecT = new Telbebex.Common.CommonModule.TObject();
            objecT.Code = objectID.ToString();
            objecT.Disabled = false;
            objecT.DisplayName = objectName;
            objecT.GroupID = -1;
            objecT.IsVeryUsed = false;
            objecT.Name = objectName;
            objecT.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.PriceGroupA;

            GlobalData.WHPro.objects.Object = objecT;

            if (!GlobalData.WHPro.objects.Add())
                MessageBox.Show(objectName);
        }

        /// <summary>
        /// Same scheme as SetObject for partners: ID 0 selects partner 1, otherwise a partner is
        /// found by name or created.
        /// </summary>
        private Telbebex.Common.CommonModule.TPartner SetPartner(int partnerID, string partnerName)
        {
            if (partnerID == 0)
            {
                GlobalData.WHPro.partners.Find(1);

            }
            else
            {
                if (GlobalData.WHPro.partners.Find(partnerName) != INomenclature.SearchResultsType.Found)
                    CreatePartner(partnerID, partnerName);
            }
            return GlobalData.WHPro.partners.Partner;
        }

        /// <summary>
        /// Text fields without data are filled with a single space; the new partner has no group
        /// (-1), price group A, no discount and the company type.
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
            partner.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.PriceGroupA;
            partner.Discount = 0;
            partner.BankAcct = " ";
            partner.BankCode = " ";
            partner.BankName = " ";
            partner.BankVATAcct = " ";
            partner.Type = Telbebex.Common.CommonModule.PartnerType.Company;
            partner.Note1 = " ";
            partner.Note2 = " ";
            partner.IsVeryUsed = false;
            partner.Disabled = false;

            GlobalData.WHPro.partners.Partner = partner;
            if (!GlobalData.WHPro.partners.Add())
                MessageBox.Show(partnerName);
        }
        #endregion
        #endregion
        /// <summary>
        /// Server type: used in choice
        /// </summary>
        /// <returns>Server type</returns>
        public override string ToString()
        {
            // The server type name shown where server types are chosen.
            return SERVER_TYPE_NAME;
        }

        #region Custom DictionWriter
        /// <summary>
        /// This Add hides Dictionary.Add: a duplicate key is logged and the old entry replaced
        /// instead of throwing ArgumentException, so the last value written for a key wins. Calls
        /// through a plain Dictionary reference reach the base Add.
        /// </summary>
        public class DictionaryW<TKey, TValue> : Dictionary<TKey, TValue>
        {
            public void Add(TKey key, TValue value)
            {
                if (ContainsKey(key))
                {
                    Logger.RegisterMessage(this, string.Format("Duplicate record: Key - {0}, Value - {1}. Possible wrong references in export file.", 
                        key.ToString(), value.ToString()));
                    Remove(key);
                }
                base.Add(key, value);
            }
        }
        #endregion
    }
}

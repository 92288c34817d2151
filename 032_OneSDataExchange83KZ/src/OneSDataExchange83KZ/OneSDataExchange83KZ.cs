/*
 * Hosts a DeviceServer that exchanges data with a 1C 8.3 database through IN and OUT subfolders of
 * an exchange folder. The constructor sets the base-class option flags and calls InitRules, which
 * builds default maps from operations and guide names to 1C reference type names and then overlays
 * them from dictionary.xml in the exchange folder. StartWorking derives the folders, initialises
 * GlobalData.WHPro and starts three Windows Forms timers. Two timers run SendDataToERP and
 * GetDataFromERP on their configured schedules and share the deviceBusy flag, so a tick is skipped
 * while the other job runs. The third timer stops the server once the send timer's Tag is true,
 * and small helpers expand prefix and suffix escapes, hash files and normalise line endings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using System.Data.OleDb;
using JalreTia;
using System.Threading;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using JalreTia.Managers;
using Ssh;
using Timer = System.Windows.Forms.Timer;

namespace OneSDataExchange83KZ
{
	public partial class OneSDataExchange83KZ : DeviceServer
	{
		public const string SERVER_TYPE_NAME = "1C v8.3(3.0) Data Exchange KZ";

		/// <summary>
		/// Set to "1330" by the constructor; Initialize gives the StringOption1 setting the same
		/// label.
		/// </summary>
		private string СчетУчетаБУ;

		private Encoding defaultEncoding;

		private string _Customers;

		private string _POAs;

		private string _Orders;

		private string matchString;

		private double matchValue;

		private List<string> filesList;

		private JalreTia.Operations.OrderOperation _orderOperation;

		private JalreTia.Operations.SaleOperation _saleOperation;

		private JalreTia.Operations.RefundOperation _refundOperation;

		private JalreTia.Operations.WasteOperation _wasteOperation;

		private JalreTia.Operations.WriteOffOperation _writeOffOperation;
		
		private JalreTia.Operations.RevisionOperation _revisionOperation;

		private JalreTia.Operations.DeliveryOperation _deliveryOperation;

		private JalreTia.Operations.TransferOperation _transferOperation;

		private JalreTia.Operations.WarehouseProOperation _warehouseProOperation;

		/// <summary>
		/// Set by StartWorking to the IN subfolder of GlobalExchangeFolder.
		/// </summary>
		private string folderToWrite;

		/// <summary>
		/// Set by StartWorking to the OUT subfolder of GlobalExchangeFolder.
		/// </summary>
		private string folderToWatch;

		private string sequenceNumber;

		private List<Client> actualClients;

		/// <summary>
		/// Its Tag holds a bool that becomes true once sending is finished for good (one-shot modes
		/// or DoNotStart); ThreadTimerTick polls it to stop the server.
		/// </summary>
		private Timer SendDataTimer;

		private Timer GetDataTimer;

		/// <summary>
		/// Watchdog timer that ticks every second and stops the server when SendDataTimer.Tag
		/// becomes true.
		/// </summary>
		private Timer ThreadTimer;

		/// <summary>
		/// Shared guard between SendDataTimerTick and GetDataTimerTick: a tick that finds it set
		/// does nothing, so a send and a get never overlap.
		/// </summary>
		private bool deviceBusy;

		private string ArchiveDirectory;

		private SharpSsh.Sftp sshClient;

		/// <summary>
		/// WaitForZip polls this flag and returns once it is false.
		/// </summary>
		private bool zipIsWorking;

		private bool cdrEnabled;

		private int LinkNumber;
		private int ServerTypeID;

		private XmlWriter __xmlWriter;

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

		private DictionaryW<string, string> DictContracts;

		/// <summary>
		/// Holds only the first character of Prefix, and only when that character is a digit, as
		/// set by GetSpecialSymbols; otherwise it is empty.
		/// </summary>
		private string _prefix;

		private string ApplicationExchangeFolder;

		/// <summary>
		/// Maps 1C reference type names to rule values, all empty by default; dictionary.xml can
		/// fill values, add new keys, and receives extra entries when OperationLink or Guides names
		/// are renamed.
		/// </summary>
		public DictionaryW<string, string> ExchangeRules;

		/// <summary>
		/// Maps each internal operation to the 1C document reference type used for it;
		/// dictionary.xml can replace these names, and its document sections are only recognised
		/// under the names held here.
		/// </summary>
		private DictionaryW<MIOperation, string> OperationLink;

		/// <summary>
		/// Maps internal guide names such as Partner or Object to 1C catalog or enumeration
		/// reference types, overridable from the Guides section of dictionary.xml.
		/// </summary>
		private DictionaryW<string, string> Guides;

		/// <summary>
		/// Static, so every instance shares it, and each constructor call replaces it with a fresh
		/// map filled only from the Fields section of dictionary.xml.
		/// </summary>
		private static DictionaryW<string, string> Fields;

		private DocumentObjectValues _modifiersValues;

		/// <summary>
		/// Per-document field expressions read from dictionary.xml sections whose element name
		/// matches an OperationLink value; entries under ТабличнаяЧасть are flagged as TablePart.
		/// </summary>
		private DocumentObjects _documentModifiers;

		private bool useVAT;

		private bool isVATIncluded;

		private string partnerGroupList;

		private string partnerFilter;

		private List<Item> items;

		private int retailPartnerID;

		private DataSet firmDataSet;

		private Dictionary<string, string> ObjectFirm;

		/// <summary>
		/// Translates a field name through the Fields map and returns the input unchanged when no
		/// mapping exists, so an empty or missing dictionary.xml leaves names as they are.
		/// </summary>
		public static string GetFieldName(string fieldName)
		{
			string text = "";
			if (!Fields.TryGetValue(fieldName, out text))
			{
				return fieldName;
			}
			return text;
		}

		public OneSDataExchange83KZ()
		{
			СчетУчетаБУ = "1330";
			ArchiveDirectory = "Archive";
			this.ServerTypeID = 207;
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
			base._OnlyTimeToGetData = true;
			base._OnlyTimeToSendData = true;
			base._BoolOption1 = true;
			base._PartnersGroupsList = true;
			base._StringOption0 = true;
			base._StringOption1 = true;
			// Sets the MultiDevice property itself, as distinct from the _MultiDevice flag set to
			// true above.
			MultiDevice = false;
			base._UseInternalID = true;
			base.SupportedInterfaces = new List<Interfaces> {
				Interfaces.SQLInterfaceDB
			};
			defaultEncoding = Encoding.GetEncoding("utf-8");
			base.AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
			// Plain concatenation with no separator, so AppWorkingFolder must already end with a
			// path separator; it is set before InitRules because InitRules reads dictionary.xml
			// from this folder.
			ApplicationExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
			InitRules();
			// Created only after InitRules has run, so on a first start dictionary.xml cannot
			// exist yet and all maps keep their built-in defaults.
			if (!Directory.Exists(ApplicationExchangeFolder))
			{
				Directory.CreateDirectory(ApplicationExchangeFolder);
			}
		}

		private void InitRules()
		{
			// Every key starts with an empty value; only a non-empty element in the ExchangeRules
			// section of dictionary.xml fills it.
			ExchangeRules = new DictionaryW<string, string>
			{
				{
					"СправочникСсылка.Валюты",
					""
				},
				{
					"СправочникСсылка.ДоговорыКонтрагентов",
					""
				},
				{
					"СправочникСсылка.ВидыНоменклатуры",
					""
				},
				{
					"СправочникСсылка.ФизическиеЛица",
					""
				},
				{
					"СправочникСсылка.Контрагенты",
					""
				},
				{
					"СправочникСсылка.Склады",
					""
				},
				{
					"СправочникСсылка.СтавкиНДС",
					""
				},
				{
					"СправочникСсылка.ТипыЦенНоменклатуры",
					""
				},
				{
					"СправочникСсылка.КлассификаторЕдиницИзмерения",
					""
				},
				{
					"СправочникСсылка.ДвиженияДенежныхСредств",
					""
				},
				{
					"СправочникСсылка.Номенклатура",
					""
				},
				{
					"СправочникСсылка.НомераГТД",
					""
				},
				{
					"СправочникСсылка.БанковскиеСчета",
					""
				},
				{
					"СправочникСсылка.Банки",
					""
				},
				{
					"ДокументСсылка.ПоступлениеТоваровУслуг",
					""
				},
				{
					"ДокументСсылка.РеализацияТоваровУслуг",
					""
				},
				{
					"ДокументСсылка.ПеремещениеТоваров",
					""
				},
				{
					"ДокументСсылка.ПриходныйКассовыйОрдер",
					""
				},
				{
					"ДокументСсылка.РасходныйКассовыйОрдер",
					""
				},
				{
					"ДокументСсылка.ИнвентаризацияТоваровНаСкладе",
					""
				},
				{
					"ПеречислениеСсылка.ЮрФизЛицо",
					""
				},
				{
					"ПеречислениеСсылка.ВидыСкладов",
					""
				},
				{
					"СправочникСсылка.КлассификаторСтранМира",
					""
				},
				{
					"СправочникСсылка.НоменклатурныеГруппы",
					""
				},
				{
					"СправочникСсылка.Организации",
					""
				},
				{
					"ДокументСсылка.ВозвратТоваровОтПокупателя",
					""
				},
				{
					"ДокументСсылка.ВозвратТоваровПоставщику",
					""
				},
				{
					"СправочникСсылка.РегистрацияПрочихДоходовВЦеляхНалогообложения",
					""
				},
				{
					"ДокументСсылка.СписаниеТоваров",
					""
				},
				{
					"СправочникСсылка.СтатьиДвиженияДенежныхСредств",
					""
				},
				{
					"ДокументСсылка.КомплектацияНоменклатуры",
					""
				},
				{
					"ДокументСсылка.ПлатежноеПоручениеВходящее",
					""
				},
				{
					"ДокументСсылка.ПлатежноеПоручениеИсходящее",
					""
				},
                {
                    "ДокументСсылка.СчетФактураПолученный",
                    ""
                },
                {
					"ДокументСсылка.СчетФактураВыданный", 
					""
				},
                {
					"ДокументСсылка.ОплатаОтПокупателяПлатежнойКартой", 
					""
				}
			};
			// Several operations may point at the same document type, for example MoneyInCard and
			// MoneyOutCard both map to ОплатаОтПокупателяПлатежнойКартой, so reverse lookups by
			// value are not unique.
			OperationLink = new DictionaryW<MIOperation, string>
			{
				{
					MIOperation.Purchase,
					"ДокументСсылка.ПоступлениеТоваровУслуг"
				},
				{
					MIOperation.Sale,
					"ДокументСсылка.РеализацияТоваровУслуг"
				},
				{
					MIOperation.StockTaking,
					"ДокументСсылка.ИнвентаризацияТоваровНаСкладе"
				},
				{
					MIOperation.Transfer,
					"ДокументСсылка.ПеремещениеТоваров"
				},
				{
					MIOperation.PointOfSale,
					"ДокументСсылка.ОтчетОРозничныхПродажах"
				},
				{
					MIOperation.WriteOff,
					"ДокументСсылка.СписаниеТоваров"
				},
				{
					MIOperation.Refund,
					"ДокументСсылка.ВозвратТоваровОтПокупателя"
				},
				{
					MIOperation.Waste,   
					"ДокументСсылка.ВозвратТоваровПоставщику"
                },
                {
					MIOperation.Waste,
					"ДокументСсылка.ВозвратТоваровПоставщику"
				},
				{
					MIOperation.MoneyIn,
					"ДокументСсылка.ПриходныйКассовыйОрдер"
				},
				{
					MIOperation.MoneyInCard,
					"ДокументСсылка.ОплатаОтПокупателяПлатежнойКартой"
				},
				{
					MIOperation.MoneyOut,
					"ДокументСсылка.РасходныйКассовыйОрдер"
				},
				{
					MIOperation.MoneyOutCard,
					"ДокументСсылка.ОплатаОтПокупателяПлатежнойКартой"
				},
				{
					MIOperation.Production2,
					"ДокументСсылка.КомплектацияНоменклатуры"
				},
				{
					MIOperation.MoneyInBank,
					"ДокументСсылка.ПлатежноеПоручениеВходящее"
				},
				{
					MIOperation.MoneyOutBank,
					"ДокументСсылка.ПлатежноеПоручениеИсходящее"
				},
				{
					MIOperation.ComplexInvoiceSale,
					"ДокументСсылка.СчетФактураВыданный"
				},
				{
					MIOperation.ComplexInvoicePurchase,
					"ДокументСсылка.СчетФактураПолученный"
				}
			};
			Guides = new DictionaryW<string, string>
			{
				{
					"Currency",
					"СправочникСсылка.Валюты"
				},
				{
					"Contract",
					"СправочникСсылка.ДоговорыКонтрагентов"
				},
				{
					"NomenclatureType",
					"СправочникСсылка.ВидыНоменклатуры"
				},
				{
					"User",
					"СправочникСсылка.ФизическиеЛица"
				},
				{
					"Partner",
					"СправочникСсылка.Контрагенты"
				},
				{
					"Object",
					"СправочникСсылка.Склады"
				},
				{
					"VAT",
					"СправочникСсылка.СтавкиНДС"
				},
				{
					"Price",
					"СправочникСсылка.ТипыЦенНоменклатуры"
				},
				{
					"Measure",
					"СправочникСсылка.КлассификаторЕдиницИзмерения"
				},
				{
					"PriceType",
					"СправочникСсылка.ТипыЦенНоменклатуры"
				},
				{
					"CashFlow",
					"СправочникСсылка.ДвиженияДенежныхСредств"
				},
				{
					"Nomenclature",
					"СправочникСсылка.Номенклатура"
				},
				{
					"CustomDocument",
					"СправочникСсылка.НомераГТД"
				},
				{
					"BankAccount",
					"СправочникСсылка.БанковскиеСчета"
				},
				{
					"Bank",
					"СправочникСсылка.Банки"
				},
				{
					"PartnerType",
					"ПеречислениеСсылка.ЮрФизЛицо"
				},
				{
					"ObjectType",
					"ПеречислениеСсылка.ВидыСкладов"
				},
				{
					"Country",
					"СправочникСсылка.КлассификаторСтранМира"
				},
				{
					"NomenclatureGroups",
					"СправочникСсылка.НоменклатурныеГруппы"
				},
				{
					"Firm",
					"СправочникСсылка.Организации"
				},
				{
					"OtherInOut",
					"СправочникСсылка.РегистрацияПрочихДоходовВЦеляхНалогообложения"
				},
				{
					"MoneyFlow",
					"СправочникСсылка.СтатьиДвиженияДенежныхСредств"
				}
			};
			// Reset before parsing, so a file that fails to load leaves Fields empty and
			// GetFieldName returns names unchanged.
			Fields = new DictionaryW<string, string>();
			string path = this.ApplicationExchangeFolder + "\\dictionary.xml";
			_documentModifiers = new DocumentObjects();
			_modifiersValues = new DocumentObjectValues();
			if (File.Exists(path))
			{
				XmlDocument xmlDocument = new XmlDocument();
				// With no resolver, XmlDocument does not fetch external DTDs or entities
				// referenced by the file.
				xmlDocument.XmlResolver = null;
				try
				{
					xmlDocument.Load(path);
					string ruleValue = "";
					XmlNodeList childNodes = xmlDocument.ChildNodes;
					foreach (XmlNode item in childNodes)
					{
						// Only the root element named Dictionary is processed; the XML declaration
						// and any other top-level nodes are skipped.
						if (item.Name != "Dictionary")
						{
							continue;
						}
						foreach (XmlNode childNode in item.ChildNodes)
						{
							if (childNode.Name == "xml")
							{
								continue;
							}
							string name = childNode.Name;
							switch (name)
							{
							case "ExchangeRules":
							{
								foreach (XmlNode childNode3 in childNode.ChildNodes)
								{
									// An existing key is updated only by non-empty text, and an
									// unknown key is added only with non-empty text, so blank
									// elements never clear a default.
									if (ExchangeRules.TryGetValue(childNode3.Name, out ruleValue))
									{
										if (!string.IsNullOrEmpty(childNode3.InnerText))
										{
											ExchangeRules[childNode3.Name] = childNode3.InnerText.ToString();
										}
									}
									else if (!string.IsNullOrEmpty(childNode3.InnerText))
									{
										ExchangeRules.Add(childNode3.Name.ToString(), childNode3.InnerText.ToString());
									}
								}
								break;
							}
							case "OperationLink":
							{
								foreach (XmlNode childNode5 in childNode.ChildNodes)
								{
									// An element name not in this switch leaves mIOperation at
									// default(MIOperation), so its text is applied to that enum
									// value; only the twelve operations listed here can be
									// remapped by name.
									MIOperation mIOperation = default(MIOperation);
									switch (childNode5.Name)
									{
									case "MIOperation.Purchase":
									{
										mIOperation = MIOperation.Purchase;
										break;
									}
									case "MIOperation.Sale":
									{
										mIOperation = MIOperation.Sale;
										break;
									}
									case "MIOperation.StockTaking":
									{
										mIOperation = MIOperation.StockTaking;
										break;
									}
									case "MIOperation.Transfer":
									{
										mIOperation = MIOperation.Transfer;
										break;
									}
									case "MIOperation.Refund":
									{
										mIOperation = MIOperation.Refund;
										break;
									}
									case "MIOperation.Waste":
									{
										mIOperation = MIOperation.Waste;
										break;
									}
									case "MIOperation.PointOfSale":
									{
										mIOperation = MIOperation.PointOfSale;
										break;
									}
									case "MIOperation.WriteOff":
									{
										mIOperation = MIOperation.WriteOff;
										break;
									}
									case "MIOperation.MoneyIn":
									{
										mIOperation = MIOperation.MoneyIn;
										break;
									}
									case "MIOperation.MoneyOut":
									{
										mIOperation = MIOperation.MoneyOut;
										break;
									}
									case "MIOperation.MoneyInCard":
									{
										mIOperation = MIOperation.MoneyInCard;
										break;
									}
									case "MIOperation.MoneyOutCard":
									{
										mIOperation = MIOperation.MoneyOutCard;
										break;
									}
									}
									// ruleValue receives the old document name; after the rename
									// the new name is added to ExchangeRules pointing at the old
									// one, and the catch swallows the failure when that key
									// already exists.
									if (OperationLink.TryGetValue(mIOperation, out ruleValue))
									{
										if (!string.IsNullOrEmpty(childNode5.InnerText))
										{
											OperationLink[mIOperation] = childNode5.InnerText.ToString();
											try
											{
												ExchangeRules.Add(childNode5.InnerText, ruleValue);
											}
											catch (Exception)
											{
											}
										}
									}
									else if (!string.IsNullOrEmpty(childNode5.InnerText))
									{
										OperationLink.Add(mIOperation, childNode5.InnerText.ToString());
									}
								}
								break;
							}
							case "Guides":
							{
								foreach (XmlNode childNode4 in childNode.ChildNodes)
								{
									// Same pattern as OperationLink: renaming a guide adds an
									// ExchangeRules entry from the new type name to the previous
									// one, ignoring keys that already exist.
									if (Guides.TryGetValue(childNode4.Name, out ruleValue))
									{
										if (!string.IsNullOrEmpty(childNode4.InnerText))
										{
											Guides[childNode4.Name] = childNode4.InnerText.ToString();
											try
											{
												ExchangeRules.Add(childNode4.InnerText, ruleValue);
											}
											catch (Exception)
											{
											}
										}
									}
									else if (!string.IsNullOrEmpty(childNode4.InnerText))
									{
										Guides.Add(childNode4.Name.ToString(), childNode4.InnerText.ToString());
									}
								}
								break;
							}
							case "Fields":
							{
								foreach (XmlNode childNode2 in childNode.ChildNodes)
								{
									if (Fields.TryGetValue(childNode2.Name, out ruleValue))
									{
										if (!string.IsNullOrEmpty(childNode2.InnerText))
										{
											Fields[childNode2.Name] = childNode2.InnerText.ToString();
										}
									}
									else if (!string.IsNullOrEmpty(childNode2.InnerText))
									{
										Fields.Add(childNode2.Name.ToString(), childNode2.InnerText.ToString());
									}
								}
								break;
							}
							default:
							{
								// Any other section is a document definition only if its element
								// name is currently an OperationLink value, so an OperationLink
								// section that renames documents must come earlier in the file
								// than the sections using the new names.
								if (!OperationLink.ContainsValue(childNode.Name))
								{
									break;
								}
								foreach (XmlNode childNode6 in childNode.ChildNodes)
								{
									if (childNode6.Name == "ТабличнаяЧасть")
									{
										foreach (XmlNode childNode7 in childNode6.ChildNodes)
										{
											DocumentObject documentObject = new DocumentObject();
											documentObject.Name = childNode7.Name;
											documentObject.DocumentName = childNode.Name;
											documentObject.Expression = childNode7.InnerText;
											// Each field element is expected to have at least one
											// attribute, whose first value becomes Type; a missing
											// attribute throws, and the outer catch then ends
											// parsing with the entries read so far kept.
											documentObject.Type = childNode7.Attributes[0].InnerText;
											documentObject.TablePart = true;
											_documentModifiers.Add(documentObject);
										}
										continue;
									}
									DocumentObject documentObject2 = new DocumentObject();
									documentObject2.Name = childNode6.Name;
									documentObject2.DocumentName = childNode.Name;
									documentObject2.Expression = childNode6.InnerText;
									documentObject2.Type = childNode6.Attributes[0].InnerText;
									_documentModifiers.Add(documentObject2);
								}
								break;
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

		public override void StartWorking()
		{
			base.StartWorking();
			try
			{
				// Guards against a second start; Started is set only after WHPro has initialised.
				if (!Started)
				{
					// For FolderExchange the configured global folder is replaced by the
					// application Exchange folder, which is created if missing.
					if (base.Interface == Interfaces.FolderExchange)
					{
						GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
						if (!Directory.Exists(GlobalExchangeFolder))
						{
							Directory.CreateDirectory(GlobalExchangeFolder);
						}
					}
					folderToWrite = base.GlobalExchangeFolder + "\\IN";
					folderToWatch = base.GlobalExchangeFolder + "\\OUT";
					GlobalData.WHProInit(true);
					// If initialisation leaves WHPro null, the method returns with Started still
					// false and no timers created.
					if (GlobalData.WHPro == null)
					{
						return;
					}
					Started = true;
					// Created before the send timer, but a Forms timer raises Tick on the UI
					// thread, so ThreadTimerTick cannot run and read SendDataTimer.Tag until this
					// method has returned.
					ThreadTimer = new Timer();
					ThreadTimer.Interval = 1000;
					ThreadTimer.Tick += ThreadTimerTick;
					ThreadTimer.Start();
					InitializeConnection();
					InitializeGetTimer();
					Thread.Sleep(100);
					InitializeSendTimer();
					Logger.RegisterMessage(this, "Started");
					LinkNumber = 0;
					GetSpecialSymbols();
					// CDR handling is enabled only when the localised "CDR" name appears in the
					// configured document type list.
					cdrEnabled = base.DocumentTypesList.Contains(LocaleString("CDR"));
				}
			}
			catch (Exception e)
			{
				Logger.RegisterMessage(this, e);
				StopWorking();
			}
			GC.Collect();
		}

		public override void StopWorking()
		{
			try
			{
				if (Started)
				{
					// Cleared first so the send and get timers stop doing work, and deviceBusy is
					// reset so a later start is not blocked.
					Started = false;
					deviceBusy = false;
					base.StopWorking();
					if (sshClient != null && sshClient.Connected)
					{
						sshClient.Close();
					}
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
			catch (Exception e)
			{
				Logger.RegisterMessage(this, e);
			}
			GC.Collect();
		}

		public override void Init()
		{
			base.Init();
		}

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

		private void InitializeConnection()
		{
			// Also called by StartWorking just before the null check on WHPro, so the connection
			// is initialised twice on each start.
			GlobalData.WHProInit(true);
		}

		private void InitializeSendTimer()
		{
			// Cycle uses the configured interval in minutes, e.g. 5 gives 300000 ms; every other
			// mode ticks once a minute so exact-time modes can compare the current minute.
			SendDataTimer = new Timer
			{
				Interval = ((base.StartTypeSendData != StartTypes.Cycle) ? 60000 : (base.SendDataInterval * 60000)),
				Tag = false
			};
			// WithServerStart fires after one second, runs once and then sets Tag to true.
			if (base.StartTypeSendData == StartTypes.WithServerStart)
			{
				SendDataTimer.Interval = 1000;
			}
			SendDataTimer.Tick += SendDataTimerTick;
			if (base.StartTypeSendData != StartTypes.DoNotStart)
			{
				SendDataTimer.Start();
			}
			else
			{
				// With DoNotStart the timer never runs, and Tag is set to true at once, so the
				// watchdog stops the server on its first tick.
				SendDataTimer.Tag = true;
			}
		}

		private void InitializeGetTimer()
		{
			// Same scheduling rules as the send timer, but its Tag is not read by ThreadTimerTick,
			// so finishing the get schedule never stops the server.
			GetDataTimer = new Timer
			{
				Interval = ((base.StartTypeGetData != StartTypes.Cycle) ? 60000 : (base.GetDataInterval * 60000)),
				Tag = false
			};
			if (base.StartTypeGetData == StartTypes.WithServerStart)
			{
				GetDataTimer.Interval = 1000;
			}
			GetDataTimer.Tick += GetDataTimerTick;
			if (base.StartTypeGetData != StartTypes.DoNotStart)
			{
				GetDataTimer.Start();
			}
			else
			{
				GetDataTimer.Tag = true;
			}
		}

		private void SendDataTimerTick(object sender, EventArgs e)
		{
			try
			{
				// The timer is stopped while SendDataToERP runs, so a long run does not queue
				// further ticks; each branch restarts it or marks it finished.
				if (!deviceBusy)
				{
					deviceBusy = true;
					SendDataTimer.Stop();
					switch (base.StartTypeSendData)
					{
					case StartTypes.WithServerStart:
						SendDataToERP();
						SendDataTimer.Tag = true;
						break;
					case StartTypes.Cycle:
						SendDataToERP();
						SendDataTimer.Start();
						break;
					// Compared at minute precision on a one-minute tick; because the timer
					// restarts only after the work finishes, the next tick falls in a later
					// minute.
					case StartTypes.EveryDayAtExactTime:
						if (DateTime.Now.ToString("HH:mm") == base.TimeToSendData.ToString("HH:mm"))
						{
							SendDataToERP();
						}
						SendDataTimer.Start();
						break;
					// Compares date and minute; if that minute has passed without a match, the
					// timer keeps ticking and never fires again.
					case StartTypes.ExactDateTime:
						if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == base.TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
						{
							SendDataToERP();
							SendDataTimer.Tag = true;
						}
						else
						{
							SendDataTimer.Start();
						}
						break;
					}
					// Skipped when SendDataToERP throws, but the catch calls StopWorking, which
					// clears the flag.
					deviceBusy = false;
				}
			}
			catch (Exception e2)
			{
				Logger.RegisterMessage(this, e2);
				StopWorking();
			}
		}

		/// <summary>
		/// Mirrors SendDataTimerTick for GetDataFromERP and its get schedule, sharing the same
		/// deviceBusy guard.
		/// </summary>
		private void GetDataTimerTick(object sender, EventArgs e)
		{
			try
			{
				if (!deviceBusy)
				{
					deviceBusy = true;
					GetDataTimer.Stop();
					switch (base.StartTypeGetData)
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
						if (DateTime.Now.ToString("HH:mm") == base.TimeToGetData.ToString("HH:mm"))
						{
							GetDataFromERP();
						}
						GetDataTimer.Start();
						break;
					case StartTypes.ExactDateTime:
						if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == base.TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
						{
							GetDataFromERP();
							GetDataTimer.Tag = true;
						}
						else
						{
							GetDataTimer.Start();
						}
						break;
					}
					deviceBusy = false;
				}
			}
			catch (Exception e2)
			{
				Logger.RegisterMessage(this, e2);
				StopWorking();
			}
		}

		private void ThreadTimerTick(object sender, EventArgs e)
		{
			ThreadTimer.Stop();
			// Stops the whole server once sending is complete; while Tag is false, it checks again
			// a second later.
			if ((bool)SendDataTimer.Tag)
			{
				StopWorking();
			}
			else
			{
				ThreadTimer.Start();
			}
		}

		private void WaitForZip()
		{
			// Polls up to 1000 times with a 10 ms sleep, about ten seconds plus message pumping;
			// DoEvents lets UI-thread work that clears zipIsWorking run.
			for (int i = 0; i < 1000; i++)
			{
				Application.DoEvents();
				Thread.Sleep(10);
				if (!zipIsWorking)
				{
					return;
				}
			}
			// On timeout the error is only logged and the method returns normally, so callers go
			// on as if the zip were finished.
			Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
		}

		private void GetSpecialSymbols()
		{
			int value = 0;
			_prefix = "";
			// With prefixes enabled, "<Default>" anywhere empties the prefix, and each <CHRn>
			// token, with n of up to three digits, becomes the character with code n.
			if (base.UsePrefixes)
			{
				if (base.Prefix.Contains("<Default>"))
				{
					base.Prefix = "";
				}
				if (base.Prefix.Contains("<CHR"))
				{
					Regex regex = new Regex("<CHR(?<code>\\d{1,3})>");
					// Each pass replaces only the first remaining token, and matches are visited
					// in order from the original string, so codes line up: "<CHR13><CHR10>"
					// becomes CR then LF.
					for (Match match = regex.Match(base.Prefix); match.Success; match = match.NextMatch())
					{
						base.Prefix = regex.Replace(base.Prefix, ((char)Convert.ToInt32(match.Groups["code"].Value)).ToString(), 1);
					}
				}
				// Only a leading digit is kept in _prefix: a prefix of "2<CHR9>" expands to "2"
				// plus a tab and gives _prefix "2".
				if (base.Prefix.Length > 0 && int.TryParse(base.Prefix.Substring(0, 1), out value))
				{
					_prefix = value.ToString("0");
				}
			}
			else
			{
				base.Prefix = "";
			}
			if (base.UseSuffixes)
			{
				// Unlike the prefix, only the "<Default>" text itself is removed, and the rest of
				// the suffix is kept.
				if (base.Suffix.Contains("<Default>"))
				{
					base.Suffix = base.Suffix.Replace("<Default>", "");
				}
				// When the suffix has no <CHR tokens the method ends here, which is safe because
				// suffix handling is its last step.
				if (!base.Suffix.Contains("<CHR"))
				{
					return;
				}
				Regex regex2 = new Regex("<CHR(?<code>\\d{1,3})>");
				for (Match match = regex2.Match(base.Suffix); match.Success; match = match.NextMatch())
				{
					base.Suffix = regex2.Replace(base.Suffix, ((char)Convert.ToInt32(match.Groups["code"].Value)).ToString(), 1);
				}
			}
			else
			{
				base.Suffix = "";
			}
		}

		/// <summary>
		/// Hashes the text as read and then re-encoded with defaultEncoding, not the raw file
		/// bytes, and writes each byte in decimal followed by a space: bytes 0 and 255 give "0 255
		/// ".
		/// </summary>
		private string FormattedMD5(string filePath)
		{
			string text = "";
			using (MD5 mD = MD5.Create())
			{
				byte[] array = mD.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
				byte[] array2 = array;
				foreach (byte b in array2)
				{
					text += b;
					text += " ";
				}
				return text;
			}
		}

		/// <summary>
		/// Builds the same decimal digest as FormattedMD5 but with no separators (bytes 0 and 255
		/// give "0255"), so the expected string must use that unseparated form to compare equal.
		/// </summary>
		private bool CompareMD5(string filePath, string decimalStringMD5)
		{
			string text2;
			using (MD5 mD = MD5.Create())
			{
				string text = "";
				byte[] array = mD.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
				foreach (byte b in array)
				{
					text += b;
				}
				text2 = text;
			}
			return decimalStringMD5 == text2;
		}

		/// <summary>
		/// Turns each bare LF into CRLF and leaves existing CRLF pairs alone: "a\nb\r\nc" becomes
		/// "a\r\nb\r\nc".
		/// </summary>
		private void AddCR(string filePath)
		{
			char[] array;
			using (StreamReader streamReader = new StreamReader(filePath))
			{
				// The reader is closed before the same path is opened for writing, so the two
				// streams never hold the file at the same time.
				array = streamReader.ReadToEnd().ToCharArray();
				streamReader.Close();
			}
			List<char> list = new List<char>();
			for (int i = 0; i < array.Length; i++)
			{
				if (array[i] == '\n' && (i == 0 || array[i - 1] != '\r'))
				{
					list.Add('\r');
				}
				list.Add(array[i]);
			}
			// The whole file is overwritten with StreamWriter's default UTF-8 encoding, whatever
			// encoding the reader detected.
			using (TextWriter textWriter = new StreamWriter(filePath, append: false))
			{
				textWriter.Write(list.ToArray());
				textWriter.Flush();
				textWriter.Close();
			}
		}
	}
}

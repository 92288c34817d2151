/*
 * Converts between warehouse records and an XML exchange format whose elements are Объект,
 * Свойство, Ссылка and ТабличнаяЧасть, and whose attributes include Нпп, Имя and Тип. XMLObject
 * wraps one XmlWriter, and its paired Start/End methods must be called in nesting order. The
 * utility methods turn internal database IDs into exported codes. They also build cached contract
 * link fragments and compute modifier values from configured SQL expressions into
 * _modifiersValues. On the import side, GetDataFromERP passes every XML file in the exchange
 * folder to ParseDocument. Set/Create helpers find objects and partners in the warehouse
 * nomenclatures, or add them when missing.
 */
namespace OneSDataExchange82 {
	using Telbebex.Common.CommonModule;
	using Telbebex.Nomenclatures;
	using JalreTia;
	using JalreTia.Managers;
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Data.OleDb;
	using System.Data.SqlClient;
	using System.IO;
	using System.IO.Compression;
	using System.Text.RegularExpressions;
	using System.Windows.Forms;
	using System.Xml;

	public partial class OneSDataExchange82KZ : DeviceServer {

		/// <summary>
		/// Every End method here just calls WriteEndElement, so it closes whatever element is
		/// innermost; callers must balance each Start call with its own End call, or the nesting of
		/// the output shifts.
		/// </summary>
		internal class XMLObject {

			private XmlWriter _xmlWriter;
			/// <summary>
			/// Name, Type and Value hold one property for the parameterless WriteProperty overload.
			/// </summary>
			public string Name;
			public string Type;
			public string Value;

			/// <summary>
			/// These constants are the element and attribute names of the exchange format; renaming
			/// any of them changes the schema that the receiving side reads.
			/// </summary>
			private const string PROPERTY = "Свойство";
			private const string NAME = "Имя";
			private const string TYPE = "Тип";
			private const string VALUE = "Значение";
			private const string EMPTY = "Пусто";
			private const string LINK = "Ссылка";
			private const string ORDINAL = "Нпп";
			public string Ordinal;
			private const string OBJECT = "Объект";
			private const string RULENAME = "ИмяПравила";
			public string RuleName;
			private const string TABLEPART = "ТабличнаяЧасть";
			private const string RECORD = "Запись";
			private const string GOODS = "Товары";


			public XMLObject(XmlWriter xmlWriter) {
				_xmlWriter = xmlWriter;
			}

			/// <summary>
			/// The table part's Имя attribute is fixed to the Товары constant; records written
			/// after this call belong to it until WriteTablePartEndElement.
			/// </summary>
			public void WriteTablePartStartElement() {
				_xmlWriter.WriteStartElement(TABLEPART);
				_xmlWriter.WriteAttributeString(NAME, GOODS);
			}

			public void WriteTablePartStartElement(string tablePartName) {
				_xmlWriter.WriteStartElement(TABLEPART);
				_xmlWriter.WriteAttributeString(NAME, tablePartName);
			}

			public void WriteTablePartEndElement() {
				_xmlWriter.WriteEndElement();
			}

			public void WriteRecordStartElement() {
				_xmlWriter.WriteStartElement(RECORD);
			}

			public void WriteRecordEndElement() {
				_xmlWriter.WriteEndElement();
			}

			public void WriteObjectStartElement(string ordinal, string type) {
				WriteObjectStartElement(ordinal, type, null);
			}

			/// <summary>
			/// Opens an Объект element with its Нпп and Тип attributes; properties and table parts
			/// written afterwards nest inside it until WriteObjectEndElement.
			/// </summary>
			public void WriteObjectStartElement(string ordinal, string type, string rule) {
				_xmlWriter.WriteStartElement(OBJECT);
				_xmlWriter.WriteAttributeString(ORDINAL, ordinal);
				_xmlWriter.WriteAttributeString(TYPE, type);
			}

			/// <summary>
			/// After closing the object, Flush pushes the finished object to the underlying output.
			/// Application.DoEvents lets the Windows Forms message loop process pending messages
			/// during a long export.
			/// </summary>
			public void WriteObjectEndElement() {
				_xmlWriter.WriteEndElement();
				_xmlWriter.Flush();
				Application.DoEvents();
			}

			public void WriteProperty() {
				WriteProperty(Name, Type, Value);
			}

			public void WriteProperty(string name, string type, string value) {
				WriteProperty(name, type, value, null);
			}

			/// <summary>
			/// The value is trimmed first, so a whitespace-only value counts as empty and yields an
			/// empty Пусто child instead of Значение. A non-empty ordinal with a non-empty value
			/// wraps the property in a Ссылка element. Example: ("Код", "Строка", " 12 ", "5")
			/// writes &lt;Ссылка Нпп="5"&gt;&lt;Свойство Имя="Код"
			/// Тип="Строка"&gt;&lt;Значение&gt;12&lt;/Значение&gt;&lt;/Свойство&gt;&lt;/Ссылка&gt;.
			/// </summary>
			public void WriteProperty(string name, string type, string value, string ordinal) {
				if (value != null) value = value.Trim();

				if (!string.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value)) {
					_xmlWriter.WriteStartElement(LINK);
					_xmlWriter.WriteAttributeString(ORDINAL, ordinal);
				}
				_xmlWriter.WriteStartElement(PROPERTY);
				_xmlWriter.WriteAttributeString(NAME, name);
				_xmlWriter.WriteAttributeString(TYPE, type);
				if (string.IsNullOrEmpty(value)) {
					_xmlWriter.WriteStartElement(EMPTY);
					_xmlWriter.WriteEndElement();
				} else {
					_xmlWriter.WriteStartElement(VALUE);
					_xmlWriter.WriteString(value);
					_xmlWriter.WriteEndElement();
				}
				_xmlWriter.WriteEndElement();

				// This repeats the opening test on the same trimmed value, so the Ссылка wrapper
				// is closed exactly when it was opened.
				if (!string.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value)) _xmlWriter.WriteEndElement();
			}

			/// <summary>
			/// The value goes through WriteRaw without escaping or trimming, so it must already be
			/// a well-formed markup fragment, such as the one GetContract returns; only null or
			/// empty gives Пусто.
			/// </summary>
			public void WritePropertyRaw(string name, string type, string value) {
				_xmlWriter.WriteStartElement(PROPERTY);
				_xmlWriter.WriteAttributeString(NAME, name);
				_xmlWriter.WriteAttributeString(TYPE, type);
				if (!string.IsNullOrEmpty(value)) {
					_xmlWriter.WriteRaw(value);
				} else {
					_xmlWriter.WriteStartElement(EMPTY);
					_xmlWriter.WriteEndElement();
				}
				_xmlWriter.WriteEndElement();
			}

			/// <summary>
			/// Leaves the property open so that nested content, such as a link, can be written
			/// inside it; close it with WritePropertyEndElement.
			/// </summary>
			public void WritePropertyStartElement(string name, string type) {
				_xmlWriter.WriteStartElement(PROPERTY);
				_xmlWriter.WriteAttributeString(NAME, name);
				_xmlWriter.WriteAttributeString(TYPE, type);
			}

			public void WritePropertyEndElement() {
				_xmlWriter.WriteEndElement();
			}

			/// <summary>
			/// Opens a Ссылка element carrying the given Нпп; the content written until
			/// WriteLinkEndElement forms the link's body.
			/// </summary>
			public void WriteLinkStartElement(string ordinal) {
				_xmlWriter.WriteStartElement(LINK);
				_xmlWriter.WriteAttributeString(ORDINAL, ordinal);
			}

			public void WriteLinkEndElement() {
				_xmlWriter.WriteEndElement();
			}
		}




		/// <summary>
		/// Plain value records whose fields are all strings, used to carry reference data between
		/// the database and the exchange file.
		/// </summary>
		private struct Country {
			public string Name;
			public string Code;
			public string Deleted;
			public string AltCode;
		}

		private struct Currency {
			public string Code;
			public string Deleted;
			public string Name;
			public string FullName;
			public string AltCode;
		}

		/// <summary>
		/// Header of one exchanged document, with its lines in Items; apart from DocType and K,
		/// every field is kept as text.
		/// </summary>
		public struct Document {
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
			public MIOperation DocType;
			public string SumIn;
			public string SumOut;
			public string GoodID;
			public string GoodQtty;
			public double K;
			public string BaseDocument;

		}

		public struct DocumentItem {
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
			public string VAT;
			public string PriceIn;
			public string PriceOut;
			public string VATIn;
			public string VATOut;
			public string SumIn;
			public string SumOut;
			public string BaseDocument;
			public string priceIn_vatIn;
			public string priceOut_vatOut;
		}

		private struct Firm {
			public string Name;
			public string RegistrationDate;
			public string MainBankAccount;
			public string _prefix;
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

		private struct Group {
			public string Code;
			public string Name;
			public string IsGroup;
			public string Parent;
			public string Deleted;
			public string FullGroupPath;
			public string AltCode;
		}

		private struct Item {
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

		private struct Measure {
			public string Code;
			public string Name;
			public string Deleted;
			public string FullName;
			public string AltCode;
		}

		private struct Object {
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

		private struct Partner {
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

		private struct PriceType {
			public string Code;
			public string Name;
			public string Deleted;
			public string Comment;
			public string AltCode;
		}

		private struct VatRecord {
			public string VATValue;
			public string Code;
			public string Name;
			public string AltCode;
		}

		private struct VATCalculationMode {
			public string VAT;
			public string VATIncluded;
			public string Code;
			public string Name;
			public string AltCode;
		}

		/// <summary>
		/// Add is hidden with new, so only calls made through a DictionaryW reference get this
		/// behaviour; calls through a Dictionary reference still throw on duplicates.
		/// </summary>
		public class DictionaryW<TKey, TValue> : Dictionary<TKey, TValue> {
			/// <summary>
			/// A duplicate key is logged, then the old entry is removed, so the last value added
			/// wins instead of an exception being thrown.
			/// </summary>
			public new void Add(TKey key, TValue value) {
				if (ContainsKey(key)) {
					Logger.RegisterMessage(this, string.Format("Duplicate record: Key - {0}, Value - {1}. Possible wrong references in export file.", key.ToString(), value.ToString()));
					Remove(key);
				}
				base.Add(key, value);
			}
		}

		#region Utils

		/// <summary>
		/// A non-numeric id returns "1" without querying. A query failure is logged and leaves
		/// myObj null, so GetMyID falls back to "I" plus the id.
		/// </summary>
		private string GetMyPartnerID(string id) {
			int partnerID = 0;
			if (!Int32.TryParse(id, out partnerID)) return "1";
			string myCode = "SELECT Code FROM partners WHERE ID = " + id;
			object myObj = null;
			try { myObj = GlobalData.WHPro.dbApp.ExecuteScalar(myCode); }
			catch (Exception e) { Logger.RegisterMessage(this, e.Message + " PartnerID:" + id); }

			return GetMyID(id, myObj);
		}

		/// <summary>
		/// A non-numeric id parses to 0 and is queried as ID = 0; unlike GetMyPartnerID, database
		/// exceptions propagate to the caller.
		/// </summary>
		private string GetMyObjectID(string id) {
			int objectID;
			Int32.TryParse(id, out objectID);
			string myCode = "SELECT Code FROM objects WHERE ID = " + objectID;
			object myObj = GlobalData.WHPro.dbApp.ExecuteScalar(myCode);

			return GetMyID(id, myObj);
		}

		/// <summary>
		/// With BoolOption1 set, the goods TaxGroup value is returned as is and GetMyID is skipped
		/// entirely, including its UseInternalID and "I" fallback.
		/// </summary>
		private string GetMyGoodID(string id) {
			object myObj = null;
			int goodID;
			Int32.TryParse(id, out goodID);
			if (BoolOption1) {
				myObj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TaxGroup AS [Code] FROM goods WHERE ID = " + goodID);
				return myObj.ToString();
			}
			myObj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM goods WHERE ID = " + goodID);

			return GetMyID(id, myObj);
		}

		/// <summary>
		/// With UseInternalID set, the id's own text is returned. Otherwise the trimmed code is
		/// used, with "I" plus the id when the code is null or blank. Example: id 42 with code " A7
		/// " gives "A7"; id 42 with code null gives "I42".
		/// </summary>
		private string GetMyID(object id, object code) {
			if (UseInternalID) {
				return id.ToString();
			} else {
				return code != null && !string.IsNullOrEmpty(code.ToString().Trim()) ? code.ToString().Trim() : "I" + id.ToString();
			}
		}

		/// <summary>
		/// Returns a Ссылка fragment for the contract between a partner and a firm. New fragments
		/// get the next LinkNumber and are cached in DictContracts, so repeated calls reuse the
		/// same Нпп.
		/// </summary>
		private string GetContract(string contrAgent, string firm, MIOperation operType, string currency) {
			if (DictContracts == null) DictContracts = new DictionaryW<string, string>();
			// With BoolOption0 set, the firm argument is ignored and replaced by Prefix plus the
			// result of RegistrationFirm(null).
			if (BoolOption0) firm = Prefix + RegistrationFirm(null);

			string s1 = "Прочее";
			string s2 = "Договор " + contrAgent + " " + operType.ToString();
			string id3 = "";
			int id2 = 0;
			// MoneyOut and ComplexInvoicePurchase fold into Purchase, and MoneyIn and
			// ComplexInvoiceSale into Sale. A partner therefore gets one contract code per
			// direction. s2 was built before this fold, so the cached name keeps the operation of
			// the first call. Operations not listed keep their own type and the kind Прочее.
			switch (operType) {
				case MIOperation.MoneyOut:
				case MIOperation.ComplexInvoicePurchase:
					operType = MIOperation.Purchase; s1 = "СПоставщиком"; break;
				case MIOperation.Purchase:
					s1 = "СПоставщиком"; break;
				case MIOperation.Sale:
					s1 = "СПокупателем"; break;
				case MIOperation.MoneyIn:
				case MIOperation.ComplexInvoiceSale:
					operType = MIOperation.Sale; s1 = "СПокупателем"; break;
			}

			// Replace removes every occurrence of _prefix, not only a leading one, before the
			// numeric parse.
			string prefixTrimedId = _prefix != null && _prefix != string.Empty ? contrAgent.Replace(_prefix, "") : contrAgent;

			// Example for partner "P125" with _prefix "P" and an operation whose numeric value is
			// 3: 10000000 + 125 gives "10000125", plus "03" makes "1000012503". A non-numeric code
			// gives "1000000003". Partner numbers above 89,999,999 add a ninth digit, so the code
			// lengths vary.
			id3 = Int32.TryParse(prefixTrimedId.Trim(), out id2) ? (10000000 + id2).ToString("00000000") + ((int)operType).ToString("00") :
				(1000000000 + (int)operType).ToString("0000000000");

			string s = "";
			try {
				// A partner without a numeric code shares the contract code with the others, so the partner keys its contract too.
				if (!DictContracts.TryGetValue(contrAgent + id3, out s)) {
					// LinkNumber is shared with the rest of the export's Нпп numbering, so it
					// rises only when a new fragment is created.
					LinkNumber++;
					id2 = LinkNumber;
					// The Код value drops the leading digit of id3. DictPartners, DictCurrency and
					// DictFirm must already hold contrAgent, currency and firm; a missing key
					// throws KeyNotFoundException before anything is cached.
					s = "<Ссылка Нпп=\"" + id2 +
							"\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + id3.Substring(1) + "</Значение></Свойство> <Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>" + s2 +
							"</Значение></Свойство> <Свойство Имя=\"НомерДоговора\" Тип=\"Строка\"><Значение>" + id3 +
							"</Значение></Свойство>" +
							"<Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Значение>false</Значение></Свойство>" +
							"<Свойство Имя=\"Владелец\" Тип=\"СправочникСсылка.Контрагенты\">" + DictPartners[contrAgent] + "</Свойство>" +
							"<Свойство Имя=\"ВалютаВзаиморасчетов\" Тип=\"СправочникСсылка.Валюты\">" + DictCurrency[currency] + "</Свойство>" +
							"<Свойство Имя=\"Организация\" Тип=\"СправочникСсылка.Организации\">" + DictFirm[firm] + "</Свойство>" +
							"<Свойство Имя=\"ВидДоговора\" Тип=\"ПеречислениеСсылка.ВидыДоговоровКонтрагентов\"><Значение>" + s1 + "</Значение></Свойство></Ссылка>";

					DictContracts.Add(contrAgent + id3, s);
				}
			}
			catch (Exception e) {
				string str = e.Message;
				throw;
			}

			return s;
		}


		/// <summary>
		/// Delegates to the global translate manager; the result depends on the current
		/// localization data.
		/// </summary>
		private string LocaleString(string stringToLocalize) {
			return GlobalData.TranslateManager.Localize(stringToLocalize);
		}


		/// <summary>
		/// Configured modifier. DocumentName is matched against OperationLink for the operation,
		/// TablePart selects header or line level, and Expression is SQL run with positional
		/// parameters.
		/// </summary>
		internal class DocumentObject {
			public string Name;
			public bool TablePart;
			public string DocumentName;
			public string Expression;
			public string Type;
			public string Value;
		}

		internal class DocumentObjects : List<DocumentObject> {
		}

		internal class DocumentObjectValue {
			public string ID;
			public string Value;
			public DocumentObject Modifier;
		}

		internal class DocumentObjectValues : List<DocumentObjectValue> {
		}

		/// <summary>
		/// For each header-level modifier of this operation type, Expression runs with (operation
		/// type, acct); a null result is skipped. ID joins a two-digit operation and a six-digit
		/// acct, e.g. 3 and 1234 give "03001234". Whole numbers format without decimals (5.0 gives
		/// "5"); other numbers get two decimals in the current culture (2.5 gives "2.50"). Any
		/// earlier value with the same ID and modifier is removed first, so one value per pair is
		/// kept.
		/// </summary>
		private void ModifierExpression(MIOperation operType, int acct) {
			DocumentObject modifier;
			for (int i = 0; i < _documentModifiers.Count; i++) {
				modifier = _documentModifiers[i];
				if (modifier.DocumentName != OperationLink[operType] || modifier.TablePart || string.IsNullOrEmpty(modifier.Expression)) continue;

				object obj = GlobalData.WHPro.dbApp.ExecuteScalar(modifier.Expression, new object[] { (int)operType, acct });
				if (obj == null) continue;

				DocumentObjectValue v = new DocumentObjectValue();
				v.Modifier = modifier;
				v.ID = ((int)operType).ToString("00") + acct.ToString("000000");

				double k;
				v.Value = double.TryParse(obj.ToString(), out k) ? k.ToString((int)k == k ? "0" : "0.00") : obj.ToString();
				_modifiersValues.RemoveAll(x => x.ID == v.ID && x.Modifier == modifier);
				_modifiersValues.Add(v);

			}
		}

		/// <summary>
		/// The line-level counterpart: the parameters are (goodID, operation type, acct), and
		/// goodCode is appended to the ID, e.g. "03001234A7". Only modifiers with TablePart set are
		/// run.
		/// </summary>
		private void ModifierExpressionItem(MIOperation operType, int acct, int goodID, string goodCode) {
			DocumentObject modifier;
			for (int i = 0; i < _documentModifiers.Count; i++) {
				modifier = _documentModifiers[i];
				if (modifier.DocumentName != OperationLink[operType] || !modifier.TablePart || string.IsNullOrEmpty(modifier.Expression)) continue;

				object obj = GlobalData.WHPro.dbApp.ExecuteScalar(modifier.Expression, new object[] { goodID, (int)operType, acct });
				if (obj == null) continue;

				DocumentObjectValue v = new DocumentObjectValue();
				v.Modifier = modifier;
				v.ID = ((int)operType).ToString("00") + acct.ToString("000000") + goodCode;
				double k;
				v.Value = double.TryParse(obj.ToString(), out k) ? k.ToString((int)k == k ? "0" : "0.00") : obj.ToString();

				_modifiersValues.RemoveAll(x => x.ID == v.ID && x.Modifier == modifier);
				_modifiersValues.Add(v);

			}
		}


		#endregion

		/// <summary>
		/// Directory.GetFiles searches only the top folder of GlobalExchangeFolder. The server is
		/// set to Idle only after every file is handled; an exception skips that step.
		/// </summary>
		private void GetDataFromERP() {
			var files = Directory.GetFiles(GlobalExchangeFolder, @"*.xml");
			foreach (var business in files) {
				ParseDocument(business);
			}
			ServerActiveState = ServerActiveState.Idle;
		}

		private void ParseDocument(string fileName) {
		}

		/// <summary>
		/// The column compared is named by GoodsIDField. Single quotes in the code are doubled, and
		/// null is treated as empty. TOP 1 takes the first match, and 0 is returned when no row is
		/// found or ID is DBNull.
		/// </summary>
		private int GetGoodID(string code) {
			int ID = 0;
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 goods.ID as ID FROM goods WHERE " + GoodsIDField.ToString() + " ='" + (code ?? string.Empty).Replace("'", "''") + "'", "goods");
			if (ds.Tables[0].Rows.Count > 0) {
				if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 0;
				ID = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
			}
			return ID;
		}

		/// <summary>
		/// For objectID 0, record 1 is selected and the Find result goes unchecked. Otherwise the
		/// object is searched by name and created on a miss. The returned value is whatever object
		/// the nomenclature currently holds after Find or Add.
		/// </summary>
		private TObject SetObject(int objectID, string objectName) {
			if (objectID == 0) {
				GlobalData.WHPro.objects.Find(1);
			} else {
				if (GlobalData.WHPro.objects.Find(objectName, false) != INomenclature.SearchResultsType.SUCCESS) {
					CreateObject(objectID, objectName);
				}
			}

			return GlobalData.WHPro.objects.Object;
		}

		/// <summary>
		/// The new object is placed in the nomenclature's Object property before Add(false). A
		/// failed Add only shows the name in a message box, so callers continue with no exception.
		/// </summary>
		private void CreateObject(int objectID, string objectName) {
			TObject Object = new TObject();
			Object.Code = objectID.ToString();
			Object.Disabled = false;
			Object.DisplayName = objectName;
			Object.GroupID = -1;
			Object.IsVeryUsed = false;
			Object.Name = objectName;
			Object.PriceGroup = GoodPriceGroup.ГруппаЦенING1;
			GlobalData.WHPro.objects.Object = Object;
			if (!GlobalData.WHPro.objects.Add(false)) {
				MessageBox.Show(objectName);
			}
		}

		/// <summary>
		/// Mirrors SetObject for partners: for ID 0, record 1 is selected; otherwise the partner is
		/// found by name or created, and the nomenclature's current partner is returned.
		/// </summary>
		private TPartner SetPartner(int partnerID, string partnerName) {
			if (partnerID == 0) {
				GlobalData.WHPro.partners.Find(1);
			} else {
				if (GlobalData.WHPro.partners.Find(partnerName, false) != INomenclature.SearchResultsType.SUCCESS) {
					CreatePartner(partnerID, partnerName);
				}
			}

			return GlobalData.WHPro.partners.Partner;
		}

		/// <summary>
		/// Text fields without data are filled with a single space rather than left empty. Search
		/// and DisplayCompany repeat the name. A failed Add shows the name in a message box and
		/// does not throw.
		/// </summary>
		private void CreatePartner(int partnerID, string partnerName) {
			TPartner partner = new TPartner();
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
			partner.PriceGroup = GoodPriceGroup.ГруппаЦенING1;
			partner.Discount = 0;
			partner.BankAcct = " ";
			partner.BankCode = " ";
			partner.BankName = " ";
			partner.BankVATAcct = " ";
			partner.Type = PartnerType.Клиент;
			partner.Note1 = " ";
			partner.Note2 = " ";
			partner.IsVeryUsed = false;
			partner.Disabled = false;
			GlobalData.WHPro.partners.Partner = partner;
			if (!GlobalData.WHPro.partners.Add(false)) {
				MessageBox.Show(partnerName);
			}
		}

		/// <summary>
		/// Reports the server type name rather than the object's state.
		/// </summary>
		public override string ToString() {
			return SERVER_TYPE_NAME;
		}

	}
}

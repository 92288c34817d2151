/*
 * Supplies the pieces this part of the exchange server uses to build an XML exchange file and
 * resolve codes. XMLObject writes property, link, record, table-part and object elements through
 * one caller-supplied XmlWriter. DictionaryW tolerates duplicate and missing keys. The modifier
 * methods cache query results in _modifiersValues. The GetMy…ID helpers turn local database IDs
 * into exported codes. GetContract builds and caches contract reference markup from fragments
 * already stored in DictPartners, DictCurrency and DictFirm, and numbers each new reference from
 * the shared LinkNumber counter. Helpers also find or create objects and partners in the
 * nomenclature, and plain structs hold exchanged records as strings.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.IO;
using JalreTia;
using JalreTia.Managers;
using System.Collections.Generic;
using Telbebex.Common.CommonModule;
using Telbebex.Nomenclatures;
using Newtonsoft.Json;

namespace OneSDataExchange83KZ
{
    /// <summary>
    /// Главный класс - описывает всю логику работы
    /// </summary>
    public partial class OneSDataExchange83KZ : JalreTia.DeviceServer
    {

        #region ImportObject class
        /// <summary>
        /// Keeps no element stack of its own, so every start call must be closed by the matching
        /// end call in reverse order; a missing end call makes later elements nest inside the wrong
        /// parent. The public Name, Type and Value fields feed the parameterless WriteProperty.
        /// </summary>
        internal class XMLObject
        {
            System.Xml.XmlWriter _xmlWriter;
            public string Name;
            public string Type;
            public string Value;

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

            public XMLObject(System.Xml.XmlWriter xmlWriter)
            {
                _xmlWriter = xmlWriter;
            }

            /// <summary>
            /// Opens a table-part element whose name attribute is the fixed GOODS value; the
            /// overload below takes the name from the caller. Both leave the element open until
            /// WriteTablePartEndElement.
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

            /// <summary>
            /// Closes whatever element is innermost, as do the record, property and link end
            /// methods; none of them checks that the element being closed is the expected kind.
            /// </summary>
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
            /// Opens an object element carrying the ordinal and type attributes, and leaves it open
            /// for its properties and table parts.
            /// </summary>
            public void WriteObjectStartElement(string ordinal, string type, string rule)
            {
                _xmlWriter.WriteStartElement(OBJECT);
                _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
                _xmlWriter.WriteAttributeString(TYPE, type);
            }

            /// <summary>
            /// Flushing after each object pushes the finished object to the underlying output.
            /// Application.DoEvents then lets the Windows Forms message loop handle pending events,
            /// so the window keeps responding during a long export.
            /// </summary>
            public void WriteObjectEndElement()
            {
                _xmlWriter.WriteEndElement();
                _xmlWriter.Flush();
                Application.DoEvents();
            }

            /// <summary>
            /// Writes the instance's Name, Type and Value fields, so they must be set before this
            /// call.
            /// </summary>
            public void WriteProperty()
            {
                WriteProperty(Name, Type, Value);
            }
            public void WriteProperty(string name, string type)
            {
                WriteProperty(name, type, null);
            }
            public void WriteProperty(string name, string type, string value)
            {
                WriteProperty(name, type, value, null);
            }

            /// <summary>
            /// Trims the value first. When both the ordinal and the trimmed value are non-empty,
            /// the property is wrapped in a LINK element carrying that ordinal. An empty or
            /// whitespace-only value writes an EMPTY child instead of VALUE, and it never gets the
            /// LINK wrapper. For example, ("Код", "Строка", " 12 ", "5") gives LINK Нпп=5 ›
            /// PROPERTY › VALUE "12", while a value of "  " gives PROPERTY › EMPTY with no link.
            /// </summary>
            public void WriteProperty(string name, string type, string value, string ordinal)
            {
                if (value != null)
                    value = value.Trim();
                if (!String.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(LINK);
                    _xmlWriter.WriteAttributeString(ORDINAL, ordinal);
                }
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);
                if (String.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteStartElement(EMPTY);
                    _xmlWriter.WriteEndElement();
                }
                else
                {
                    _xmlWriter.WriteStartElement(VALUE);
                    _xmlWriter.WriteString(value);
                    _xmlWriter.WriteEndElement();
                }
                _xmlWriter.WriteEndElement();
                // Repeats the opening test on the same trimmed value, so the extra end element is
                // written exactly when a LINK was opened above.
                if (!string.IsNullOrEmpty(ordinal) && !string.IsNullOrEmpty(value))
                {
                    _xmlWriter.WriteEndElement();
                }

            }

            /// <summary>
            /// Inserts the value unescaped as markup, for example a ready-made reference fragment
            /// such as the one GetContract returns. The value is not trimmed: only null or empty
            /// yields EMPTY, and whitespace is written as it is.
            /// </summary>
            public void WritePropertyRaw(string name, string type, string value)
            {
                _xmlWriter.WriteStartElement(PROPERTY);
                _xmlWriter.WriteAttributeString(NAME, name);
                _xmlWriter.WriteAttributeString(TYPE, type);

                if (!String.IsNullOrEmpty(value))
                    _xmlWriter.WriteRaw(value);
                else
                {
                    _xmlWriter.WriteStartElement(EMPTY);
                    _xmlWriter.WriteEndElement();
                }
                _xmlWriter.WriteEndElement();

            }

            /// <summary>
            /// Leaves the property open so the caller can write a nested body, such as a link,
            /// before calling WritePropertyEndElement.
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
            /// Opens a link with the given ordinal; the caller writes the properties inside it and
            /// closes it with WriteLinkEndElement.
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
        #endregion

        #region DictionaryW

        /// <summary>
        /// Hides Add and the indexer with new rather than overriding them. These behaviours apply
        /// only when the variable is typed as DictionaryW; calls made through Dictionary or
        /// IDictionary reach the base members and throw as usual.
        /// </summary>
        public class DictionaryW<TKey, TValue> : Dictionary<TKey, TValue>
        {
            new public void Add(TKey key, TValue value)
            {
                if (ContainsKey(key))
                {
                    // A duplicate key is logged and then replaced, so the last value added wins
                    // instead of Add throwing. The message calls ToString on both the key and the
                    // value, so neither may be null here.
                    Logger.RegisterMessage(this, String.Format("Duplicate record: Key - {0}, Value - {1}. Possible wrong references in export file.", key.ToString(), value.ToString()));
                    Remove(key);
                }
                base.Add(key, value);

            }

            new public TValue this[TKey key]
            {
                get
                {
                    // Any exception from the base indexer is swallowed, including one for a
                    // missing key. A missing key therefore reads as default(TValue), which is null
                    // for reference types such as string.
                    TValue theValue = default(TValue);
                    try
                    {
                        theValue = base[key];
                    }
                    catch (Exception) { };
                    return theValue;
                }
                set
                {
                    base[key] = value;
                }
            }

            public DictionaryW()
                : base()
            { }
        }

        #endregion

        #region DocumentObject class
        /// <summary>
        /// Describes one modifier. DocumentName is compared with OperationLink for an operation
        /// type, TablePart chooses between header use (false) and per-line use (true), and
        /// Expression is the query passed to ExecuteScalar.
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
        #endregion

        #region DocumentObjects class
        internal class DocumentObjects : List<DocumentObject>
        {

        }
        #endregion

        #region DocumentObjectValue class
        /// <summary>
        /// One computed modifier result. ID encodes the operation type and account, plus the good
        /// code for line-level values, and Modifier points back to the DocumentObject that produced
        /// it.
        /// </summary>
        internal class DocumentObjectValue
        {
            public string ID;
            public string Value;
            public DocumentObject Modifier;
        }
        #endregion

        #region DocumentObjectValues class
        internal class DocumentObjectValues : List<DocumentObjectValue>
        {

        }
        #endregion

        #region Classes

        /// <summary>
        /// Runs only header modifiers whose document name matches the operation and whose
        /// expression is non-empty, passing the operation type as int and then the account. A null
        /// result leaves any earlier cached value for that key untouched. A non-null result
        /// replaces the entry with the same ID and modifier, so these two methods keep at most one
        /// entry per pair.
        /// </summary>
        private void ModifierExpression(MIOperation operType, int acct)
        {
            for (int op = 0; op < _documentModifiers.Count; op++)
            {
                DocumentObject DocObj = _documentModifiers[op];
                if (DocObj.DocumentName == OperationLink[operType] && !DocObj.TablePart && !string.IsNullOrEmpty(DocObj.Expression))
                {
                    var value = GlobalData.WHPro.dbApp.ExecuteScalar(DocObj.Expression, (int)operType, acct);

                    if (value != null)
                    {
                        var docValue = new DocumentObjectValue();
                        docValue.Modifier = DocObj;
                        // Two-digit operation type followed by a six-digit account: operation 3
                        // and account 42 give "03000042". The padding is a minimum only, so
                        // account 1234567 keeps all seven digits.
                        docValue.ID = ((int)operType).ToString("00") + acct.ToString("000000");
                        double j = 0;
                        // Normalises numeric results: 5.0 becomes "5", 5.256 becomes "5.26"
                        // through "0.00" rounding, and a non-numeric result such as "abc" is kept
                        // as text. TryParse and ToString both use the current culture, so the
                        // decimal separator follows it.
                        docValue.Value = double.TryParse(value.ToString(), out j) ? j.ToString(((int)j == j) ? "0" : "0.00") : value.ToString();
                        _modifiersValues.RemoveAll(x => x.ID == docValue.ID && x.Modifier == DocObj);
                        _modifiersValues.Add(docValue);
                    }
                }
            }
        }

        /// <summary>
        /// The line-level counterpart uses only table-part modifiers and passes the good ID before
        /// the operation type and account. Appending goodCode to the ID keeps a separate value per
        /// line, for example "03000042" plus "A17" gives "03000042A17".
        /// </summary>
        private void ModifierExpressionItem(MIOperation operType, int acct, int goodID, string goodCode)
        {
            for (int op = 0; op < _documentModifiers.Count; op++)
            {
                DocumentObject DocObj = _documentModifiers[op];

                if (DocObj.DocumentName == OperationLink[operType] && DocObj.TablePart && !string.IsNullOrEmpty(DocObj.Expression))
                {
                    var value = GlobalData.WHPro.dbApp.ExecuteScalar(DocObj.Expression, goodID, (int)operType, acct);

                    if (value != null)
                    {
                        var docValue = new DocumentObjectValue();
                        docValue.Modifier = DocObj;
                        docValue.ID = ((int)operType).ToString("00") + acct.ToString("000000") + goodCode;
                        double j = 0;
                        docValue.Value = double.TryParse(value.ToString(), out j) ? j.ToString(((int)j == j) ? "0" : "0.00") : value.ToString();
                        _modifiersValues.RemoveAll(x => x.ID == docValue.ID && x.Modifier == DocObj);
                        _modifiersValues.Add(docValue);
                    }
                }
            }
        }

        #endregion

        #region Private functions

        /// <summary>
        /// A non-numeric id returns "1" without querying. A numeric id has its partner Code looked
        /// up; a query error is logged, ret stays null, and GetMyID then applies its fallback.
        /// </summary>
        private string GetMyPartnerID(string id)
        {
            var pCode = 0;
            if (!int.TryParse(id, out pCode))
                return "1";
            var cmd = $"SELECT Code FROM partners WHERE ID = {id}";
            object ret = null;
            try
            {
                ret = GlobalData.WHPro.dbApp.ExecuteScalar(cmd);
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e.Message + " PartnerID:" + id);
            }
            return GetMyID(id, ret);
        }

        /// <summary>
        /// A non-numeric id is queried as 0, but the original id text is still what GetMyID
        /// receives. Query exceptions are not caught here, unlike in the partner lookup.
        /// </summary>
        private string GetMyObjectID(string id)
        {
            var objectId = 0;
            int.TryParse(id, out objectId);
            var ret = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM objects WHERE ID = " + objectId);
            return GetMyID(id, ret);
        }

        /// <summary>
        /// When BoolOption1 is set, returns the good's TaxGroup as text and skips GetMyID, so
        /// neither UseInternalID nor the "I" fallback applies. That branch calls ToString on the
        /// result directly and so expects the row to exist.
        /// </summary>
        private string GetMyGoodID(string id)
        {
            object ret = null;
            var goodId = 0;
            int.TryParse(id, out goodId);
            if (BoolOption1)
            {
                ret = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TaxGroup AS [Code] FROM goods WHERE ID = " + goodId);
                return ret.ToString();
            }
            ret = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM goods WHERE ID = " + goodId);
            return GetMyID(id, ret);
        }

        /// <summary>
        /// Precedence: with UseInternalID the id is returned as it stands; otherwise a non-blank
        /// trimmed code is returned; otherwise "I" plus the id. For id "15", code " A-7 " gives
        /// "A-7", while a null or DBNull code gives "I15", because DBNull prints as an empty
        /// string.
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
        /// Returns reference markup for the contract between contrAgent and the firm, building it
        /// once per partner and code and reusing it afterwards. DictPartners, DictCurrency and
        /// DictFirm must already hold fragments for the given partner, currency and firm keys.
        /// </summary>
        private string GetContract(string contrAgent, string firm, MIOperation operType, string currency)
        {
            if (DictContracts == null)
                DictContracts = new DictionaryW<string, string>();

            // With BoolOption0 set, the caller's firm is ignored and the firm key comes from
            // Prefix plus RegistrationFirm(null).
            if (BoolOption0)
            {
                firm = Prefix + RegistrationFirm(null);
            }
            var opertypeDef = "Прочее";

            var defContractName = "Договор " + contrAgent + " " + operType.ToString();
            defContractName = "Без договора";

            var defContractCode = "";
            int intPartnerCode = 0;

            // Money and complex-invoice operations are folded into Purchase or Sale, so they share
            // the code and kind of the plain operation. MoneyIn and Sale for one partner therefore
            // hit the same cache entry. Any other operation keeps its own type with the "Прочее"
            // kind.
            switch (operType)
            {
                case MIOperation.Purchase:
                    opertypeDef = "СПоставщиком";
                    break;
                case MIOperation.Sale:
                    opertypeDef = "СПокупателем";
                    break;
                case MIOperation.MoneyIn:
                    operType = MIOperation.Sale;
                    opertypeDef = "СПокупателем";
                    break;
                case MIOperation.MoneyOut:
                    operType = MIOperation.Purchase;
                    opertypeDef = "СПоставщиком";
                    break;
                case MIOperation.ComplexInvoicePurchase:
                    operType = MIOperation.Purchase;
                    opertypeDef = "СПоставщиком";
                    break;
                case MIOperation.ComplexInvoiceSale:
                    operType = MIOperation.Sale;
                    opertypeDef = "СПокупателем";
                    break;
            }

            string partnerCodeWithoutPrefix = contrAgent;

            // Every occurrence of _prefix is removed, not only a leading one, before the partner
            // key is parsed as a number.
            if (!string.IsNullOrEmpty(_prefix))
            {
                partnerCodeWithoutPrefix = contrAgent.Replace(_prefix, "");
            }

            // A numeric partner gives 10000000 plus its code as eight digits, followed by the
            // operation type as two digits. If partner "P25" has _prefix "P" and the type is 2,
            // the result is "1000002502", and the Код property later drops the first digit to give
            // "000002502". A non-numeric partner gives 1000000000 plus the type, for example
            // "1000000002".
            defContractCode = int.TryParse(partnerCodeWithoutPrefix.Trim(), out intPartnerCode) ? (10000000 + intPartnerCode).ToString("00000000") + ((int)operType).ToString("00") : (1000000000 + (int)operType).ToString("0000000000");
            string contractXML = "";
            try
            {
                // A partner without a numeric code shares the contract code with the others, so the partner keys its contract too.
                if (!DictContracts.TryGetValue(contrAgent + defContractCode, out contractXML))
                {
                    // LinkNumber is the shared counter that gives each new reference a distinct
                    // ordinal. It advances only on a cache miss, so a reused contract keeps the
                    // ordinal it was built with; intPartnerCode is reused here to hold that
                    // ordinal.
                    LinkNumber++;
                    intPartnerCode = LinkNumber;
                    // The partner, currency and firm entries are inserted as raw markup inside
                    // their properties, and the contract code holds only digits.
                    contractXML = "<Ссылка Нпп=\"" + intPartnerCode + "\">"
                    + "<Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + defContractCode.Substring(1) + "</Значение></Свойство> "
                    + "<Свойство Имя=\"Наименование\" Тип=\"Строка\"><Значение>" + defContractName + "</Значение></Свойство> "
                    + "<Свойство Имя=\"НомерДоговора\" Тип=\"Строка\"><Значение>" + defContractCode + "</Значение></Свойство>"
                    + "<Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Значение>false</Значение></Свойство>"
                    + "<Свойство Имя=\"Владелец\" Тип=\"СправочникСсылка.Контрагенты\">" + DictPartners[contrAgent] + "</Свойство>"
                    + "<Свойство Имя=\"ВалютаВзаиморасчетов\" Тип=\"СправочникСсылка.Валюты\">" + DictCurrency[currency] + "</Свойство>"
                    + "<Свойство Имя=\"Организация\" Тип=\"СправочникСсылка.Организации\">" + DictFirm[firm] + "</Свойство>"
                    + "<Свойство Имя=\"ВидДоговора\" Тип=\"ПеречислениеСсылка.ВидыДоговоровКонтрагентов\"><Значение>" + opertypeDef + "</Значение></Свойство>"
                    + "</Ссылка>";
                    // Uses the same partner-plus-code key as the lookup above, so later calls for
                    // this pair return this fragment.
                    DictContracts.Add(contrAgent + defContractCode, contractXML);
                }
            }
            catch (Exception e)
            {
                // Logs the keys together with the three dictionaries serialised by
                // Newtonsoft.Json, then rethrows with throw; so the original stack trace is kept.
                // A LinkNumber increment made before the failure stays in place.
                string msg = e.Message + " - " + contrAgent + " - " + currency + " - " + firm;
               msg+=JsonConvert.SerializeObject(DictPartners);
                msg+=JsonConvert.SerializeObject(DictCurrency);
                msg+=JsonConvert.SerializeObject(DictFirm);
                Logger.RegisterMessage(this, msg);
                throw;
            }
            return contractXML;
        }

        private string LocaleString(string stringToLocalize)
        {
            // Delegates to the global TranslateManager.
            return GlobalData.TranslateManager.Localize(stringToLocalize);
        }

        private void GetDataFromERP()
        {
            // Reads only .xml files directly inside GlobalExchangeFolder, without searching
            // subfolders, and handles them in the order Directory.GetFiles returns them. The
            // server is set to Idle only after every file has been handled, so an exception from
            // ParseDocument skips that step.
            string[] files = Directory.GetFiles(GlobalExchangeFolder, "*.xml");
            foreach (string f in files)
            {
                ParseDocument(f);
            }
            ServerActiveState = JalreTia.ServerActiveState.Idle;
        }

        private void ParseDocument(string fileName)
        {
            return;
        }

        //  получает ID товара
        private int GetGoodID(string code)
        {
            int goodID = 0;
            // Matches on whichever column GoodsIDField names. Single quotes in the code are
            // doubled so the value stays inside the SQL literal, and a null code is searched as an
            // empty string. TOP 1 has no ORDER BY, so when several goods match, which one is
            // returned is not fixed.
            string strSql = "SELECT TOP 1 goods.ID as ID " +
                " FROM goods " +
                " WHERE " + GoodsIDField.ToString() + " ='" + (code ?? "").Replace("'", "''") + "'";
            DataSet goods = GlobalData.WHPro.dbApp.ExecuteDataset(strSql, "goods");

            // Returns 0 both when no row is found and when the ID column is DBNull.
            if (goods.Tables[0].Rows.Count > 0)
            {
                if (goods.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull))
                    return 0;

                goodID = Convert.ToInt32(goods.Tables[0].Rows[0]["ID"]);
            }
            return goodID;
        }

        /// <summary>
        /// An ID of 0 selects record 1; otherwise the object is searched by name and created only
        /// when the search comes back empty. The result is whatever Find or Add left as the current
        /// Object, and a match found by name is not checked against objectID.
        /// </summary>
        private TObject SetObject(int objectID, string objectName)
        {
            if (objectID == 0)
            {
                ((Nomenclature)GlobalData.WHPro.objects).Find(1);
            }
            else
            {
                if (((Nomenclature)GlobalData.WHPro.objects).Find(objectName, false) == INomenclature.SearchResultsType.srtEmpty)
                    CreateObject(objectID, objectName);

            }
            return GlobalData.WHPro.objects.Object;
        }

        /// <summary>
        /// Sets the new object as current and then adds it. A failed Add only shows a blocking
        /// message box with the name and does not throw, so the caller continues with whatever
        /// object is current.
        /// </summary>
        private void CreateObject(int objectID, string objectName)
        {
            TObject obj = new TObject
            {
                Code = objectID.ToString(),
                Disabled = false,
                DisplayName = objectName,
                GroupID = -1,
                IsVeryUsed = false,
                Name = objectName,
                PriceGroup = GoodPriceGroup.pg0
            };
            GlobalData.WHPro.objects.Object = obj;

            if (!((Nomenclature)GlobalData.WHPro.objects).Add(false))
            { MessageBox.Show(objectName); }
        }

        /// <summary>
        /// Same find-or-create pattern as SetObject, applied to partners: an ID of 0 selects record
        /// 1, otherwise the partner is searched by name and created only when not found.
        /// </summary>
        private TPartner SetPartner(int partnerID, string partnerName)
        {
            if (partnerID == 0)
            {
                ((Nomenclature)GlobalData.WHPro.partners).Find(1);
            }
            else
            {
                if (((Nomenclature)GlobalData.WHPro.partners).Find(partnerName, false) == INomenclature.SearchResultsType.srtEmpty)
                    CreatePartner(partnerID, partnerName);

            }
            return GlobalData.WHPro.partners.Partner;
        }

        /// <summary>
        /// Text fields are filled with a single space rather than left empty. As in CreateObject, a
        /// failed Add shows the name in a blocking message box and does not throw.
        /// </summary>
        private void CreatePartner(int partnerID, string partnerName)
        {
            TPartner part = new TPartner
            {
                Code = partnerID.ToString(),
                Company = partnerName,
                Bulstat = " ",
                Address = " ",
                Phone = " ",
                Fax = " ",
                email = " ",
                TaxNo = " ",
                MOL = " ",
                City = " ",
                Search = partnerName,
                DisplayAddress = " ",
                DisplayCompany = partnerName,
                DisplayCity = " ",
                DisplayPhone = " ",
                DisplayMOL = " ",
                GroupID = -1,
                PriceGroup = GoodPriceGroup.pg0,
                Discount = 0,
                BankAcct = " ",
                BankCode = " ",
                BankName = " ",
                BankVATAcct = " ",
                Type = PartnerType.ptCustomerSupplier,
                Note1 = " ",
                Note2 = " ",
                IsVeryUsed = false,
                Disabled = false
            };
            GlobalData.WHPro.partners.Partner = part;
            if (!((Nomenclature)GlobalData.WHPro.partners).Add(false))
            { MessageBox.Show(partnerName); }
        }

        #endregion Private functions

        #region Default functions

        /// <summary>
        /// Returns the SERVER_TYPE_NAME constant, so the server shows under that name wherever it
        /// is turned into text.
        /// </summary>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
        #endregion Default functions

        #region Structures
        #region DocumentItem
        /// <summary>
        /// One document line. Quantities, prices, sums and VAT are all held as strings.
        /// </summary>
        public struct DocumentItem
        {
            public string Code;
            public string Qtty;
            public string Price;
            public string Sum;
            public string VATSum;
            public string CustomDeclaration;
            public string VATAccount;
            public string TaxAccount;
            public string SourceDocId;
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
        #endregion

        #region Country
        /// <summary>
        /// This struct and the catalog structs after it, through VATCalculationMode, hold their
        /// records entirely as string fields, and each one has an AltCode.
        /// </summary>
        private struct Country
        {
            public string Name;
            public string Code;
            public string Deleted;
            public string AltCode;
        }
        #endregion

        #region Currency
        private struct Currency
        {
            public string Code;
            public string Deleted;
            public string Name;
            public string FullName;
            public string AltCode;
        }
        #endregion

        #region Document
        /// <summary>
        /// Document header. All values are strings except DocType and K. Being a struct field,
        /// Items is null until a list is assigned to it.
        /// </summary>
        public struct Document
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
            public MIOperation DocType;
            public string SumIn;
            public string SumOut;
            public string GoodID;
            public string GoodQtty;
            public double K;
            public string BaseDocument;
        }
        #endregion

        #region Firm
        private struct Firm
        {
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
        #endregion

        #region Group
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
        #endregion

        #region Item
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
        #endregion

        #region Measure
        private struct Measure
        {
            public string Code;
            public string Name;
            public string Deleted;
            public string FullName;
            public string AltCode;
        }
        #endregion

        #region Object

        /// <summary>
        /// Inside this class the name Object refers to this struct, so code here that means
        /// System.Object must use the keyword object or the full name.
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
        #endregion

        #region Partner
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
            public string KBE;
        }
        #endregion

        #region PriceType
        private struct PriceType
        {
            public string Code;
            public string Name;
            public string Deleted;
            public string Comment;
            public string AltCode;
        }
        #endregion

        #region VAT
        private struct VAT
        {
            public string VATValue;
            public string Code;
            public string Name;
            public string AltCode;
        }

        #endregion

        #region VATCalculationMode
        private struct VATCalculationMode
        {
            public string VAT;
            public string VATIncluded;
            public string Code;
            public string Name;
            public string AltCode;
        }
        #endregion
        #endregion Structures
    }
}

/*
 * Reads catalog and document data from the warehouse database through GlobalData.WHPro.dbApp and
 * writes it as numbered XML objects through XMLObject on the shared __xmlWriter. Each Write method
 * takes the next LinkNumber and emits one object. It then stores a ready-made XML reference
 * fragment for that object in a lookup dictionary (DictMeasures, DictItemGroups,
 * DictPartnerGroups, DictCurrency, DictObjects, DictItems), keyed by the code that other records
 * use. Later writers embed those fragments raw, so a catalog must be selected before anything that
 * refers to it; for example, WriteItem needs DictItemGroups, DictMeasures and DictVAT already
 * filled. SelectOperations then loops over objects and hands each query result to a DataProcessing
 * method, and RegistrationFirm works out which registration record a document row belongs to.
 */
using System;
using System.IO;
using System.Data;
using System.Windows.Forms;
using System.Collections.Generic;
using JalreTia;

namespace OneSDataExchange83KZ
{
    public partial class OneSDataExchange83KZ : DeviceServer
    {
        #region - Methods -

        /// <summary>
        /// Writes one nomenclature item and registers its reference. The parent, measure and VAT
        /// values are looked up as ready XML fragments. So item.Parent must be a key already added
        /// by SelectItemGroups (or "" for none), item.MeasureCode must be an uppercased unit text
        /// added by SelectMeasures, and item.VATValue must be a key of DictVAT.
        /// </summary>
        private void WriteItem(Item item)
        {
            XMLObject xmlElement = new XMLObject(__xmlWriter);
            // LinkNumber is incremented before use, so each written object gets a new number. The
            // link block below reuses that same number without incrementing, which ties the link,
            // and the reference stored at the end, to this object.
            xmlElement.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Nomenclature"], ExchangeRules[Guides["Nomenclature"]]);

            xmlElement.WriteLinkStartElement(LinkNumber.ToString());
            xmlElement.WriteProperty("ЭтоГруппа", "Булево", item.IsGroup);
            xmlElement.WritePropertyRaw("Родитель", Guides["Nomenclature"], DictItemGroups[item.Parent]);
            xmlElement.WriteProperty("Код", "Строка", item.Code);
            xmlElement.WriteLinkEndElement();

            xmlElement.WritePropertyRaw("БазоваяЕдиницаИзмерения", Guides["Measure"], DictMeasures[item.MeasureCode]);
            xmlElement.WriteProperty("Услуга", "Булево", item.IsService);
            xmlElement.WritePropertyRaw("НоменклатурнаяГруппа", Guides["NomenclatureGroups"], item.NomenclatureGroup);
            xmlElement.WritePropertyRaw("ВидНоменклатуры", "СправочникСсылка.ВидыНоменклатуры", item.ItemType);
            xmlElement.WriteProperty("Комментарий", "Строка", item.Comment);
            xmlElement.WritePropertyRaw("СтавкаНДС", Guides["VAT"], DictVAT[item.VATValue]);

            // Both the short and the full name properties take item.FullName.
            xmlElement.WriteProperty("Наименование", "Строка", item.FullName);
            xmlElement.WriteProperty("НаименованиеПолное", "Строка", item.FullName);

            xmlElement.WriteObjectEndElement();
            // The stored reference carries only the link number and the code, and it is keyed by
            // item.Code. The item is also appended to items.
            DictItems.Add(item.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + item.Code + "</Значение></Свойство></Ссылка>");
            items.Add(item);
        }

        /// <summary>
        /// Writes one object-catalog entry per row of the objects table. Each code is _prefix plus
        /// GetMyID of the row's ID and Code.
        /// </summary>
        private void SelectObjects()
        {
            DictObjects = new DictionaryW<string, string>();
            // The "" entry gives a blank object code an empty fragment rather than leaving it
            // without a key.
            DictObjects.Add("", "");

            DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name, GroupID, Pricegroup FROM objects", "objects").Tables[0];

            foreach (DataRow dataRow in dt.Rows)
            {
                Object objecT = new Object();
                objecT.Code = _prefix + GetMyID(dataRow["ID"], dataRow["Code"]);
                objecT.Name = dataRow["Name"].ToString();
                objecT.Type = "Розничный";
                objecT.PriceType = "1";
                WriteObject(objecT);
            }
        }

        /// <summary>
        /// Works like WriteItem but without a parent. The reference stored in DictObjects, keyed by
        /// the prefixed object code, holds an empty group flag (&lt;Пусто/&gt;) besides the code.
        /// </summary>
        private void WriteObject(Object objecT)
        {
            XMLObject xmlElement = new XMLObject(__xmlWriter);
            xmlElement.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Object"], ExchangeRules[Guides["Object"]]);

            xmlElement.WriteLinkStartElement(LinkNumber.ToString());
            xmlElement.WriteProperty("ЭтоГруппа", "Булево", objecT.IsGroup);
            xmlElement.WriteProperty("Код", "Строка", objecT.Code);
            xmlElement.WriteLinkEndElement();

            xmlElement.WriteProperty("Комментарий", "Строка", objecT.Comment);
            xmlElement.WriteProperty("Наименование", "Строка", objecT.Name);

            xmlElement.WriteObjectEndElement();
            DictObjects.Add(objecT.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Пусто/></Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + objecT.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Builds the measure catalog from the distinct unit texts in goods. The query unions in a
        /// literal 'шт' row when a good with ID 1 exists, and UNION drops it again if that text is
        /// already present. Each unit text is uppercased. A few spellings, with or without a
        /// trailing dot, get a fixed numeric code, while all others keep the uppercased text as
        /// their code.
        /// </summary>
        private void SelectMeasures()
        {
            DictMeasures = new DictionaryW<string, string>();
            DictMeasures.Add("", "");

            DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Measure1 FROM goods union SELECT 'шт' AS Measure1 FROM goods WHERE ID = 1", "goods").Tables[0];

            foreach (DataRow dataRow in dt.Rows)
            {
                Measure measure = new Measure();
                // Example: "кг." becomes "КГ." for Code, Name and FullName. Lowered back to "кг."
                // it matches the first case, so Code becomes "166" while FullName stays "КГ.", the
                // key WriteMeasure stores under. A unit such as "упак" stays "УПАК" in both.
                measure.Code = dataRow["Measure1"].ToString().ToUpper();
                measure.Name = dataRow["Measure1"].ToString().ToUpper();
                measure.FullName = measure.Code;
                switch (measure.Code.ToLower())
                {
                    case "кг.":
                    case "кг":
                        measure.Code = "166";
                        break;

                    case "шт.":
                    case "шт":
                        measure.Code = "796";
                        break;

                    case "бут.":
                    case "бут":
                        measure.Code = "868";
                        break;

                    case "л.":
                    case "л":
                        measure.Code = "112";
                        break;

                    case "м.":
                    case "м":
                        measure.Code = "006";
                        break;

                }
                measure.Deleted = "";

                WriteMeasure(measure);
            }
        }

        /// <summary>
        /// The code is written with LinkNumber as an extra argument instead of a link block with a
        /// group flag. The dictionary key is FullName, the uppercased original text, so goods must
        /// look up their unit by that text, not by the numeric code.
        /// </summary>
        private void WriteMeasure(Measure measure)
        {
            XMLObject xmlElement = new XMLObject(__xmlWriter);
            xmlElement.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Measure"], ExchangeRules[Guides["Measure"]]);

            xmlElement.WriteProperty("Код", "Строка", measure.Code, LinkNumber.ToString());

            xmlElement.WriteProperty("Наименование", "Строка", measure.Name);

            xmlElement.WriteObjectEndElement();
            DictMeasures.Add(measure.FullName, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + measure.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Item groups are selected before partner groups. Each kind fills its own dictionary in
        /// code order.
        /// </summary>
        private void SelectGroups()
        {
            SelectItemGroups();
            SelectPartnerGroups();
        }

        /// <summary>
        /// Writes the nomenclature group tree. The query offsets group IDs by 100000, so ID 7
        /// becomes _prefix + "100007". Group codes form the hierarchy in three-character steps,
        /// which ParentCode decodes. The first pass maps every raw code to its prefixed ID so that
        /// a parent can be found by code, and the second pass writes the groups.
        /// </summary>
        private void SelectItemGroups()
        {
            DictItemGroups = new DictionaryW<string, string>();
            DictItemGroups.Add("", "");

            // ORDER BY CODE sorts each parent code, a shorter prefix, before its children.
            // WriteItemGroup therefore finds the parent's fragment in DictItemGroups when it
            // writes a child.
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID+100000 AS ID,Name,Code FROM goodsgroups ORDER BY CODE ASC", "goodsgroups");
            Dictionary<string, string> dict = new Dictionary<string, string>();
            // "" maps to "", so a top-level group, whose ParentCode is "", gets the empty entry of
            // DictItemGroups as its parent. Dictionary.Add throws on a duplicate Code, and the
            // indexer below throws when a parent code has no row.
            dict.Add("", "");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                dict.Add(dataRow["Code"].ToString(), _prefix + dataRow["ID"].ToString());
            }

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Group group = new Group();
                group.Code = _prefix + dataRow["ID"].ToString();
                group.Name = dataRow["Name"].ToString();
                group.IsGroup = "true";
                // Example: code "001004" has parent code "001". If that row's ID is 3, Parent
                // becomes _prefix + "100003".
                group.Parent = dict[ParentCode(dataRow["Code"].ToString())];

                WriteItemGroup(group);
            }
        }

        /// <summary>
        /// Emits a group as a nomenclature object with the group flag set. It then stores a
        /// reference that nests the parent's whole reference inside its Родитель property, so a
        /// deep group's fragment carries the chain up to the root.
        /// </summary>
        private void WriteItemGroup(Group group)
        {
            XMLObject xmlElement = new XMLObject(__xmlWriter);
            xmlElement.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Nomenclature"], ExchangeRules[Guides["Nomenclature"]]);

            xmlElement.WriteLinkStartElement(LinkNumber.ToString());
            xmlElement.WriteProperty("ЭтоГруппа", "Булево", group.IsGroup);
            xmlElement.WritePropertyRaw("Родитель", Guides["Nomenclature"], DictItemGroups[group.Parent]);
            xmlElement.WriteProperty("Код", "Строка", group.Code);
            xmlElement.WriteLinkEndElement();

            xmlElement.WriteProperty("Наименование", "Строка", group.Name);

            xmlElement.WriteObjectEndElement();
            // The parent fragment is read again for the stored reference. An empty fragment, as
            // for a top-level group, becomes <Пусто/> so that the Родитель property is never
            // blank.
            string parentGroup = DictItemGroups[group.Parent];
            if (string.IsNullOrEmpty(parentGroup)) parentGroup = "<Пусто/>";
            DictItemGroups.Add(group.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Значение>" + group.IsGroup + "</Значение></Свойство><Свойство Имя=\"Родитель\" Тип=\"СправочникСсылка.Номенклатура\">" + parentGroup + "</Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + group.Code + "</Значение></Свойство></Ссылка>");

        }

        /// <summary>
        /// Writes c:\groups.txt with one line per good: the good's ID, a semicolon, then the names
        /// of its group and all its ancestors from the root down, separated by semicolons. Groups
        /// maps each group ID to that name path.
        /// </summary>
        private void ExportGroups()
        {
            List<string> list = new List<string>();
            Dictionary<int, string> Groups = new Dictionary<int, string>();
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goodsgroups.ID,goodsgroups.Name,goodsgroups.Code FROM goodsgroups", "goodsgroups");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                const string ulik = ";";
                string TreeLvl = dataRow["Name"].ToString();
                string Code = dataRow["Code"].ToString();
                // Each pass climbs one three-character level, queries the parent's name by code
                // and prepends it. Example: group "Juice" with code "002001" under "002" named
                // "Drinks" yields "Drinks;Juice". Each level costs one query, and a parent code
                // with no row makes Rows[0] throw.
                while (!string.IsNullOrEmpty(ParentCode(Code)))
                {
                    TreeLvl = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Name FROM goodsgroups where Code = ?", "goodsgroups", ParentCode(Code)).Tables[0].Rows[0]["Name"] + ulik + TreeLvl;
                    Code = ParentCode(Code);
                }
                list.Add(dataRow["ID"] + ";" + TreeLvl);
                Groups.Add(Convert.ToInt32(dataRow["ID"]), TreeLvl);
            }

            DataSet dataGoods = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goods.ID,goods.GroupID FROM goods", "goodsgroups");
            list.Clear();
            foreach (DataRow row in dataGoods.Tables[0].Rows)
            {
                // Math.Abs maps a negative GroupID to the group with the positive ID. A GroupID
                // with no matching group throws KeyNotFoundException.
                string TreeLvl = Groups[Math.Abs(Convert.ToInt32(row["GroupID"]))];
                list.Add(row["ID"] + ";" + TreeLvl);
            }

            // File.CreateText replaces any existing file, and the using block disposes the writer
            // even if writing throws.
            using (TextWriter tw = File.CreateText("c:\\groups.txt"))
            {
                foreach (string item in list)
                    tw.WriteLine(item);
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// Uses the same two-pass scheme as SelectItemGroups on partnersgroups, with the same
        /// 100000 offset and code ordering, and fills DictPartnerGroups.
        /// </summary>
        private void SelectPartnerGroups()
        {
            DictPartnerGroups = new DictionaryW<string, string>();
            DictPartnerGroups.Add("", "");

           DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID+100000 AS ID,Name,Code FROM partnersgroups ORDER BY CODE ASC", "goodsgroups");
            Dictionary<string, string> dict = new Dictionary<string, string>();
            dict.Add("", "");
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                dict.Add(dataRow["Code"].ToString(), _prefix + dataRow["ID"].ToString());
            }
            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Group group = new Group();
                group.Code = _prefix + dataRow["ID"].ToString();
                group.Name = dataRow["Name"].ToString();
                group.IsGroup = "true";
                group.Parent = dict[ParentCode(dataRow["Code"].ToString())];

                WritePartnerGroup(group);
            }
        }

        /// <summary>
        /// Mirrors WriteItemGroup for partner groups. Here the stored Родитель property type comes
        /// from Guides["Partner"].
        /// </summary>
        private void WritePartnerGroup(Group group)
        {
            XMLObject xmlElement = new XMLObject(__xmlWriter);
            xmlElement.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Partner"], ExchangeRules[Guides["Partner"]]);

            xmlElement.WriteLinkStartElement(LinkNumber.ToString());
            xmlElement.WriteProperty("ЭтоГруппа", "Булево", group.IsGroup);
            xmlElement.WritePropertyRaw("Родитель", Guides["Partner"], DictPartnerGroups[group.Parent]);
            xmlElement.WriteProperty("Код", "Строка", group.Code);
            xmlElement.WriteLinkEndElement();

            xmlElement.WriteProperty("Наименование", "Строка", group.Name);

            xmlElement.WriteObjectEndElement();
            string parentGroup = DictPartnerGroups[group.Parent];
            if (string.IsNullOrEmpty(parentGroup))
                parentGroup = "<Пусто/>";
            DictPartnerGroups.Add(group.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\"><Значение>" + group.IsGroup + "</Значение></Свойство><Свойство Имя=\"Родитель\" Тип=\"" + Guides["Partner"] + "\">" + parentGroup + "</Свойство><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + group.Code + "</Значение></Свойство></Ссылка>");
        }

        /// <summary>
        /// Writes one currency object for each currency row with Deleted = 0. The starting code is
        /// _prefix plus the row ID, and WriteCurrency may replace it.
        /// </summary>
        private void SelectCurrencies()
        {
            DictCurrency = new DictionaryW<string, string>();
            DictCurrency.Add("", "");

            DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Currency,Description,ExchangeRate FROM currencies WHERE Deleted = 0", "currencies").Tables[0];
            foreach (DataRow dataRow in dt.Rows)
            {
                Currency currency = new Currency();
                currency.Code = _prefix + dataRow["ID"].ToString();
                currency.Name = dataRow["Currency"].ToString();
                currency.FullName = dataRow["Description"].ToString();

                WriteCurrency(currency);
            }
        }

        private void WriteCash()
        {
        }


        /// <summary>
        /// AltCode keeps the prefixed ID, so DictCurrency stays keyed by the database ID even when
        /// the switch replaces Code with a fixed numeric code. Only RUB, USD and KZT are remapped,
        /// and RUB also gets a new short and full name. Any other currency is written with its
        /// prefixed ID as its code.
        /// </summary>
        private void WriteCurrency(Currency currency)
        {
            XMLObject xmlElement = new XMLObject(__xmlWriter);
            xmlElement.WriteObjectStartElement((++LinkNumber).ToString(), Guides["Currency"], ExchangeRules[Guides["Currency"]]);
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
                case "KZT":
                    currency.Code = "398";
                    currency.Name = "KZT";
                    break;
            }
            xmlElement.WriteProperty("Код", "Строка", currency.Code, LinkNumber.ToString());

            xmlElement.WriteProperty("Наименование", "Строка", currency.Name);

            xmlElement.WriteObjectEndElement();
            DictCurrency.Add(currency.AltCode, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\"><Свойство Имя=\"Код\" Тип=\"Строка\"><Значение>" + currency.Code + "</Значение></Свойство></Ссылка>");

            if (currency.Name == "KZT")
            {
                WriteCash();
            }
        }

        /// <summary>
        /// Group codes encode the tree in three-character segments, so the parent code is the code
        /// minus its last three characters. "001002" gives "001", and any code of three characters
        /// or fewer gives "", which means top level.
        /// </summary>
        private string ParentCode(string code)
        {
            if (code.Length <= 3) return "";

            return code.Substring(0, code.Length - 3);
        }

        /// <summary>
        /// Exports documents. For each object row it finds the retail partner, the partner whose
        /// Code equals the object's Code. It then runs the operation, cash-register, payment and
        /// retail-invoice queries for that object and hands each result set to its DataProcessing
        /// method. After the loop, cash book, production and invoice documents are exported once
        /// for the whole period, each only if its localized name is in DocumentTypesList. Date
        /// filters run from midnight of StartDate to 23:59:00 of EndDate.
        /// </summary>
        private void SelectOperations()
        {
            DictOperations = new DictionaryW<string, string>();
            DictOperations.Add("", "");

            DataSet dsWHP;

            DataTable table = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code FROM Objects").Tables[0];
            for (int i = 0; i < table.Rows.Count; i++)
            {
                string qstring = "";
                string poRetailPartner = "";
                string retailPartner = "";
                int obj = Convert.ToInt32(table.Rows[i]["ID"]);
                string objCode = table.Rows[i]["Code"].ToString();
                try
                {
                    // If the lookup or the cast throws, the catch sets retailPartnerID to 0 and
                    // builds the same filters with 0. poRetailPartner excludes that partner and
                    // retailPartner selects only it, and both are limited to the current object.
                    retailPartnerID = (int)GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM Partners WHERE Code = ?", objCode);
                    poRetailPartner = " AND PartnerID <> " + retailPartnerID.ToString("0") + " AND ObjectID = " + obj.ToString("0") + " ";
                    retailPartner = " AND PartnerID = " + retailPartnerID.ToString("0") + " AND ObjectID = " + obj.ToString("0") + " ";
                }
                catch (Exception)
                {
                    retailPartnerID = 0;
                    poRetailPartner = " AND PartnerID <> " + retailPartnerID.ToString("0") + " AND ObjectID = " + obj.ToString("0") + " ";
                    retailPartner = " AND PartnerID = " + retailPartnerID.ToString("0") + " AND ObjectID = " + obj.ToString("0") + " ";
                }

                // With cdrEnabled, operation types 2 and 34 are taken here only when their Acct
                // has no row in ecrreceipts; receipt-linked ones are exported per cash register
                // below. Without cdrEnabled, type 34 joins the first group, and type 2 takes every
                // partner but the retail one. partnerFilter is appended to each OR branch.
                if (cdrEnabled)
                    qstring = "SELECT DISTINCT Acct, OperType, UserID, operations.Date, PartnerID, ObjectID "
                            + "FROM operations WHERE (operations.OperType IN (1,4,7,3,11,27,38) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'  AND PartnerID > 0 AND ObjectID > 0) AND ObjectID = " + obj.ToString("0") + " AND " + partnerFilter + " "
                            + "OR (operations.OperType = 2 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'  AND PartnerID > 0 AND ObjectID > 0)" + poRetailPartner + " AND " + partnerFilter + " "
                            + "OR (operations.OperType = 34 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'  AND PartnerID > 0 AND ObjectID > 0)  AND ObjectID = " + obj.ToString("0") + " AND " + partnerFilter + "ORDER BY OperType ASC, Acct ASC";
                else
                    qstring = "SELECT DISTINCT Acct, OperType, UserID, operations.Date, PartnerID, ObjectID "
                            + "FROM operations WHERE (operations.OperType IN (1,4,7,3,11,34,27,38) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "') AND PartnerID > 0 AND ObjectID > 0  AND ObjectID = " + obj.ToString("0") + " AND " + partnerFilter + " "
                            + "OR (operations.OperType IN (2) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "') AND PartnerID > 0 AND ObjectID > 0 " + poRetailPartner + " AND " + partnerFilter + "ORDER BY OperType ASC, Acct ASC";

                dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset(qstring, "operations");
                DataProcessing(dsWHP);
 

                if (cdrEnabled)
                {
                    // Collects each ECRID that has a receipt of type 6 in the period.
                    dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ECRID from ecrreceipts " +
                                                   "WHERE ReceiptType = 6 AND ReceiptDate BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                                                   "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'", "ecrreceipts");
                    List<string> ECRID = new List<string>();
                    foreach (DataRow dataRow in dsWHP.Tables[0].Rows)
                    {
                        ECRID.Add(dataRow["ECRID"].ToString());
                    }

                    foreach (var element in ECRID)
                    {
                        // This register's type 6 receipt IDs, in ascending order, become batch
                        // boundaries. Slot 0 is then replaced by the last earlier type 6 receipt
                        // ID, or by 0 when there is none or the result does not parse.
                        dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID from ecrreceipts " +
                                                   "WHERE ECRID = ? AND ReceiptType = 6 AND ReceiptDate BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                                                   "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "' ORDER BY ID", "ecrreceipts", element);
                        List<string> InvoiceECR = new List<string>();
                        InvoiceECR.Add("0");

                        foreach (DataRow dataRow in dsWHP.Tables[0].Rows)
                        {
                            InvoiceECR.Add(dataRow["ID"].ToString());
                        }
                        if (InvoiceECR.Count == 1) return;
                        var rt = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MAX(ID) from ecrreceipts WHERE ECRID = ? AND ReceiptType = 6 AND ID < " + InvoiceECR[1], element, "ecrreceipts");
                        int intexg = 0;
                        Int32.TryParse(rt.ToString(), out intexg);
                        InvoiceECR[0] = intexg.ToString();
                       
                        // Each pass takes receipts strictly between two consecutive boundaries.
                        // Example: an earlier receipt 40 and period receipts 55 and 70 give
                        // boundaries [40, 55, 70], so receipts 41–54 and then 56–69 are exported
                        // as two batches.
                        for (int i1 = 0; i1 < InvoiceECR.Count - 1; i1++)
                        {
                            dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.Acct, a.OperType, a.UserID, a.PartnerID, a.Date, a.ObjectID FROM "
                                + "operations AS a, ecrreceipts AS b "
                                + "WHERE a.Acct=b.Acct AND a.OperType=b.OperType AND a.OperType IN (2,34) AND b.ECRID = ? AND b.ID > " + InvoiceECR[i1] + " AND b.ID < " + InvoiceECR[i1 + 1] + " AND a.PartnerID > 0 AND a.ObjectID > 0  AND a.ObjectID = " + obj.ToString("0") + " "
                                + "ORDER BY a.PartnerID Desc", "operations", element);
                            // Rows arrive ordered by PartnerID descending and are passed along
                            // with the register ID.
                            DataProcessingPointOfSale(dsWHP, element);
                        }
                    }
                }

                // The payment filter mirrors the operation filter. With cdrEnabled, type 2 and 34
                // payments are kept only when not tied to a receipt; otherwise type 2 payments use
                // poRetailPartner and other types are limited to the object.
                if (cdrEnabled)
                    qstring = "SELECT ID, payments.Date, OperType, Sign, PartnerID, Qtty AS [Sum], UserID, UserRealtime, ObjectID, [Type], TransactionNumber, EndDate " +
                              "from payments WHERE [Mode] = 1 AND Qtty <> 0 AND ((OperType IN (1,4,7,3,11)) OR " +
                              " (OperType = 2 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts)) OR " +
                              " (OperType = 34 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts))) AND payments.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                              "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "' AND ObjectID = " + obj.ToString("0") + " AND " + partnerFilter; 
                else
                    qstring = "SELECT ID, payments.Date, OperType, Sign, PartnerID, Qtty AS [Sum], UserID, UserRealtime, ObjectID, [Type], TransactionNumber, EndDate " +
                              " from payments WHERE [Mode] = 1 AND Qtty <> 0 AND " +
                              " ((OperType NOT IN (2) AND ObjectID = " + obj.ToString("0") + ") OR (OperType IN (2) " + poRetailPartner + ")) AND payments.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                              "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "' AND " + partnerFilter; 

                dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset(qstring, "payments");
                DataProcessingPayments(dsWHP);


                // A second pass limits type 2 payments to the retail partner. It orders them by
                // date, type, payment type and sign, the order in which
                // DataProcessingPaymentsGroup receives them.
                qstring = "SELECT ID, payments.Date, OperType, Sign, PartnerID, Qtty AS [Sum], UserID, UserRealtime, ObjectID, [Type], TransactionNumber, EndDate " +
                              " from payments WHERE [Mode] = 1 AND Qtty <> 0 AND " +
                              " ((OperType NOT IN (2) AND ObjectID = " + obj.ToString("0") + ") OR (OperType IN (2) " + retailPartner + ")) AND payments.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                              "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "' AND " + partnerFilter + " ORDER BY payments.Date, OperType, payments.Type, Sign ASC ";  


                dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset(qstring, "payments");
                DataProcessingPaymentsGroup(dsWHP);

                // Retail invoices are exported only when a retail partner was found. Each distinct
                // date of that partner's type 2 operations for this object becomes one row, with
                // UserID fixed to 1 and PartnerID set to the retail partner.
                if (retailPartnerID != 0) {
                    qstring = "SELECT DISTINCT operations.Date AS InvoiceDate, 1 AS UserID, " + retailPartnerID.ToString() + " AS PartnerID, ObjectID FROM operations " +
                    "WHERE (operations.OperType IN (2) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                    "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "')" + retailPartner + "ORDER BY operations.Date ASC"; 
                
                    dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset(qstring); 
                    DataProcessingIssuedInvoicesRetail(dsWHP); 
                }
            }

            // This block and the ones after it run once after the object loop, not once per
            // object.
            if (DocumentTypesList.Contains(LocaleString("CashRegister")))
            {
                dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, cashbook.Date, [Desc] as Description,OperType,Sign,Profit,UserID,UserRealtime,ObjectID from cashbook " +
                                                       "WHERE cashbook.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") +
                                                       "' AND '" + EndDate.ToString("yyyy-MM-dd 23:59:00") + "'", "cashbook");
                DataProcessingCashBook(dsWHP);
            }

            if (DocumentTypesList.Contains(LocaleString("Production")))
            {
                dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT Acct, OperType,UserRealtime, operations.Date, GoodID, Qtty, ObjectID, Note, UserID,[ID]  FROM operations " +
                    "WHERE (operations.OperType IN (6) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" +
                    EndDate.ToString("yyyy-MM-dd 23:59:00") + "') AND " + partnerFilter, "operations");
                DataProcessingProduction(dsWHP);

                dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT Acct, OperType,UserRealtime, operations.Date, GoodID, Qtty, ObjectID, Note, UserID, [ID]  FROM operations " +
                    "WHERE (operations.OperType IN (25) AND operations.Date BETWEEN '" + StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" +
                    EndDate.ToString("yyyy-MM-dd 23:59:00") + "') AND " + partnerFilter, "operations");
                DataProcessingComplexProduction(dsWHP);
            }


            // Invoices are selected by document InvoiceDate, with StartDate and EndDate passed as
            // parameters. User, partner and object come from the first operation row with the same
            // Acct and OperType.
            if (DocumentTypesList.Contains(LocaleString("ReceivedInvoices")))
            {
                dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.InvoiceNumber," +
                    "(SELECT TOP 1 UserID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS UserID, " +
                    "(SELECT TOP 1 PartnerID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS PartnerID, " +
                    "(SELECT TOP 1 ObjectID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS ObjectID " +
                    "FROM documents a WHERE a.OperType = 1 AND a.InvoiceDate BETWEEN ? AND ?", "documents", StartDate, EndDate);
                DataProcessingReceivedInvoices(dsWHP);
            }

            if (DocumentTypesList.Contains(LocaleString("IssuedInvoices")))
            {
                dsWHP = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.InvoiceNumber," +
                    "(SELECT TOP 1 UserID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS UserID, " +
                    "(SELECT TOP 1 PartnerID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS PartnerID, " +
                    "(SELECT TOP 1 ObjectID FROM operations b WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS ObjectID " +
                    "FROM documents a WHERE a.OperType = 2 AND a.InvoiceDate BETWEEN ? AND ?", "documents", StartDate, EndDate);
                DataProcessingIssuedInvoices(dsWHP);
            }
        }

        /// <summary>
        /// Returns, through GetMyID, the registration that a document row belongs to. If
        /// StringOption0 is set, it is parsed once into ObjectFirm from comma-separated
        /// "objectCode-firm" pairs keyed by object ID, and the row's ObjectID is looked up there.
        /// Otherwise, or on no match, the method falls back to the user's configkey49 registration,
        /// then the default registration, then the first registration row.
        /// </summary>
        private string RegistrationFirm(DataRow dataRow)
        {
            #region получение стуктуры

            if (!string.IsNullOrEmpty(StringOption0))
            {
                // Any exception here is swallowed and the registration lookup below decides
                // instead. Examples are a pair without '-', a duplicate object ID or a null
                // dataRow.
                try
                {
                    if (ObjectFirm == null)
                    {
                        ObjectFirm = new Dictionary<string, string>();
                        // Example: "01-5,02-7" maps the database ID of object "01" to "5" and that
                        // of "02" to "7". Once ObjectFirm is built it is reused, so changes to
                        // StringOption0 after the first call are not read.
                        string[] structure = StringOption0.Split(',');
                        if (structure.Length > 0)
                        {
                            foreach (var item in structure)
                            {
                                string[] values = item.Split('-');
                                string Code =
                                     Convert.ToString(
                                         GlobalData.WHPro.dbApp.ExecuteScalar("select id from objects where code = ?", values[0])); ;
                                string Firm = values[1];
                                ObjectFirm.Add(Code, Firm);
                            }
                        }
                    }

                    string ValueFirm;

                    if (ObjectFirm.TryGetValue(dataRow["ObjectID"].ToString(), out ValueFirm))
                    {
                        return ValueFirm;
                    }


                }
                catch
                {
                    // ignored
                }
            }

            #endregion

            DataSet ds = new DataSet();
            if (dataRow != null)
            {
                // The user's configkey49 value is taken as a registration ID. Without such a
                // setting, or when that ID has no row, the default registration (IsDefault = -1)
                // is used.
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Value AS Wanted FROM configuration WHERE [Key] = 'configkey49' AND UserID = " + dataRow["UserID"], "configuration");
                if (ds.Tables[0].Rows.Count < 1)
                {
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
                }
                else
                {
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE ID = " + ds.Tables[0].Rows[0]["Wanted"], "registration");
                }

                if (ds.Tables[0].Rows.Count < 1)
                {
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
                }
            }

            // Reached when dataRow is null, which leaves the empty new DataSet, or when no default
            // registration exists. The first registration row is then used, and an empty table
            // makes the Rows[0] access throw.
            if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count < 1)
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration", "registration");
            }
            return GetMyID(ds.Tables[0].Rows[0]["Wanted"], ds.Tables[0].Rows[0]["Code"]);
        }
        #endregion
    }


}

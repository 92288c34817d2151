/*
 * Builds catalog and document entries for a data-exchange XML stream from a warehouse database,
 * and also writes a goods-to-group-path text file. Item groups, partner groups and currencies are
 * written as catalog objects. Each one's reference markup is cached in a dictionary keyed by its
 * code, so later objects can embed it, for example as a parent. SelectOperations walks every
 * object row, queries operations, point-of-sale receipts and payments for the StartDate to EndDate
 * window, and hands each result set to a DataProcessing method. Payment and cash book rows become
 * Document instances passed to WriteDocument. Every object write increments the shared LinkNumber,
 * and the cached reference reuses that number, so write order matters.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;

using JalreTia;

namespace OneSDataExchange82
{
    public partial class OneSDataExchange82KZ : DeviceServer
    {
        /// <summary>
        /// Writes one item group as an object of Guides["Nomenclature"], then caches its reference
        /// under the group's code. The parent's reference is read from DictItemGroups, so a parent
        /// must be written, or otherwise be a key in the dictionary, before any of its children.
        /// </summary>
        private void WriteItemGroup(OneSDataExchange82KZ.Group group)
        {
            OneSDataExchange82KZ.XMLObject xMLObject = new OneSDataExchange82KZ.XMLObject(this.__xmlWriter);
            OneSDataExchange82KZ.XMLObject xMLObject2 = xMLObject;
            OneSDataExchange82KZ oneSDataExchange82 = this;
            string xMLParentGroup;
            // LinkNumber is incremented first and the new value serves as both the object number
            // and the link number. If it was 41, the object, its link and the cached reference all
            // carry 42.
            int num = oneSDataExchange82.LinkNumber + 1;
            oneSDataExchange82.LinkNumber = num;
            xMLObject2.WriteObjectStartElement(num.ToString(), this.Guides["Nomenclature"], this.ExchangeRules[this.Guides["Nomenclature"]]);
            xMLObject.WriteLinkStartElement(this.LinkNumber.ToString());
            xMLObject.WriteProperty("ЭтоГруппа", "Булево", group.IsGroup);
			// The parent goes in as the raw reference markup cached when the parent was written,
			// so the parent appears as a nested reference rather than a plain value.
			xMLObject.WritePropertyRaw("Родитель", this.Guides["Nomenclature"], this.DictItemGroups[group.Parent]);
            xMLObject.WriteProperty("Код", "Строка", group.Code);
            xMLObject.WriteLinkEndElement();
            xMLObject.WriteProperty("Наименование", "Строка", group.Name);
            xMLObject.WriteObjectEndElement();

            // A top-level group's parent entry is an empty string, which is swapped for the empty
            // marker element so the cached reference still has a value inside its parent property.
            xMLParentGroup = DictItemGroups[group.Parent];
            if (string.IsNullOrEmpty(xMLParentGroup))
            {
                xMLParentGroup = "<Пусто/>";
            }

            // The cached reference repeats the three link properties just written (group flag,
            // parent and code) under the same link number, so a child written later can embed this
            // group as its parent.
            DictItemGroups.Add(group.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">" +
                    "<Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\">" +
                    "<Значение>" + group.IsGroup + "</Значение>" +
                    "</Свойство>" +
                    "<Свойство Имя=\"Родитель\" Тип=\"СправочникСсылка.Номенклатура\">" +
                    xMLParentGroup + "</Свойство>" +
                    "<Свойство Имя=\"Код\" Тип=\"Строка\">" +
                    "<Значение>" + group.Code + "</Значение>" +
                    "</Свойство>" +
                    "</Ссылка>");
        }

        /// <summary>
        /// Writes one line per goods row, the goods ID followed by its group's names from root to
        /// leaf joined with semicolons, to c:\groups.txt. It uses only database queries and
        /// ParentCode and does not touch the XML writer.
        /// </summary>
        private void ExportGroups()
        {
            string fullTree;
            List<string> groups = new List<string>();
            Dictionary<int, string> DictGroups = new Dictionary<int, string>();

            DataSet dsGroups = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goodsgroups.ID,goodsgroups.Name,goodsgroups.Code FROM goodsgroups", "goodsgroups");
            foreach (DataRow rGroup in dsGroups.Tables[0].Rows)
            {
                    // находим все родиетельские группы
                    fullTree = rGroup["Name"].ToString();

                    string code = rGroup["Code"].ToString();
                    // Climbs the hierarchy through ParentCode until it returns empty. Code
                    // "001002003" steps to "001002", then "001", then "", and each step prepends
                    // the parent's name, giving "A;B;C". Each parent code must exist in
                    // goodsgroups, since Rows[0] is read directly.
                    while (!string.IsNullOrEmpty(ParentCode(code)))
                    {
                         fullTree = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Name FROM goodsgroups where Code = ?", "goodsgroups", new object[] { ParentCode(code) }).Tables[0].Rows[0]["Name"].ToString()+ ";" + fullTree;
                    code = ParentCode(code);
                    }

                    groups.Add(rGroup["ID"].ToString() + ";" + fullTree);
                    // Maps the numeric group ID to its full path for the goods loop below. A
                    // duplicate ID would make Dictionary.Add throw ArgumentException.
                    DictGroups.Add(Convert.ToInt32(rGroup["ID"]), fullTree);
            }
            DataSet dsGoods;
            dsGoods = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goods.ID,goods.GroupID FROM goods", "goodsgroups");
            // The per-group lines gathered above are dropped here, so the file holds only goods
            // lines. The group paths carry over only through DictGroups.
            groups.Clear();

            foreach (DataRow rGoodsData in dsGoods.Tables[0].Rows)
            {
                // перебираем все товары
                string treeItemGrup = DictGroups[Math.Abs(Convert.ToInt32(rGoodsData["GroupID"]))];
                // The GroupID lookup above uses its absolute value, so -7 and 7 resolve to the
                // same group. An ID absent from goodsgroups makes the dictionary indexer throw
                // KeyNotFoundException.
                groups.Add(rGoodsData["ID"].ToString() + ";" + treeItemGrup);
            }

            // File.CreateText replaces any existing file at that path. The using block disposes
            // the writer even if a write fails.
            using (TextWriter tw = File.CreateText("c:\\groups.txt"))
            {
                foreach (String s in groups)
                {
                    tw.WriteLine(s);
                }
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// Rebuilds DictPartnerGroups and writes every partner group. The empty key stands for "no
        /// parent", so top-level groups resolve to an empty parent reference. Database codes are
        /// first mapped to exported codes, and then each group is written with its parent resolved
        /// through that map.
        /// </summary>
        private void SelectPartnerGroups()
        {
            
                this.DictPartnerGroups = new OneSDataExchange82KZ.DictionaryW<string, string>();
                this.DictPartnerGroups.Add("", "");
                OneSDataExchange82KZ.Group groupsData;

                // Sorting by code ascending puts a parent before its children, because a code
                // sorts before any longer code it prefixes ("001" before "001004").
                // WritePartnerGroup depends on this, since it looks up the parent's cached
                // reference. The +100000 turns ID 5 into exported code _prefix + "100005".
                DataSet dsGroups = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID+100000 AS ID,Name,Code FROM partnersgroups ORDER BY CODE ASC", "goodsgroups");
                Dictionary<string, string> IdMap = new Dictionary<string, string>();
                // The empty entry matches what ParentCode returns for a top-level code, mapping it
                // to the empty parent key that was also added to DictPartnerGroups.
                IdMap.Add("", "");
                foreach (DataRow rGroup in dsGroups.Tables[0].Rows)
                {
                    // Maps each database code to the exported code built from the offset ID. Two
                    // rows with the same code would make Dictionary.Add throw ArgumentException.
                    IdMap.Add(rGroup["Code"].ToString(), _prefix + rGroup["ID"].ToString());
                }
                foreach (DataRow rGroup in dsGroups.Tables[0].Rows)
                {
                    groupsData = new OneSDataExchange82KZ.Group();
                    groupsData.Code = _prefix + rGroup["ID"].ToString();
                    groupsData.Name = rGroup["Name"].ToString();
                    groupsData.IsGroup = "true";
                    // A group whose parent code has no row, such as "001002" without "001", makes
                    // the IdMap indexer throw KeyNotFoundException.
                    groupsData.Parent =IdMap[ParentCode(rGroup["Code"].ToString())] ;
                    this.WritePartnerGroup(groupsData);
                
            }
             
        }

        /// <summary>
        /// Same steps as WriteItemGroup but for Guides["Partner"], with the parent's type in the
        /// cached reference also taken from Guides["Partner"]. The parent must already be cached in
        /// DictPartnerGroups.
        /// </summary>
        private void WritePartnerGroup(OneSDataExchange82KZ.Group group)
        {
            OneSDataExchange82KZ.XMLObject xMLObject = new OneSDataExchange82KZ.XMLObject(this.__xmlWriter);
            XMLObject xMLObject2 = xMLObject;
            OneSDataExchange82KZ oneSDataExchange82 = this;
            string xMLParentGroup;
            int num = oneSDataExchange82.LinkNumber + 1;
            oneSDataExchange82.LinkNumber = num;
            xMLObject2.WriteObjectStartElement(num.ToString(), this.Guides["Partner"], ExchangeRules[Guides["Partner"]]);
            xMLObject.WriteLinkStartElement(this.LinkNumber.ToString());
            xMLObject.WriteProperty("ЭтоГруппа", "Булево", group.IsGroup);
			xMLObject.WritePropertyRaw("Родитель", this.Guides["Partner"], this.DictPartnerGroups[group.Parent]);
            xMLObject.WriteProperty("Код", "Строка", group.Code);
            xMLObject.WriteLinkEndElement();
            xMLObject.WriteProperty("Наименование", "Строка", group.Name);
            xMLObject.WriteObjectEndElement();
            xMLParentGroup = DictPartnerGroups[group.Parent];
            if (string.IsNullOrEmpty(xMLParentGroup))
            {
                xMLParentGroup = "<Пусто/>";
            }

            DictPartnerGroups.Add(group.Code, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">" +
                    "<Свойство Имя=\"ЭтоГруппа\" Тип=\"Булево\">" +
                    "<Значение>" + group.IsGroup + "</Значение>" +
                    "</Свойство>" +
                    "<Свойство Имя=\"Родитель\" Тип=\"" + this.Guides["Partner"] + "\">" +
                    xMLParentGroup + "</Свойство>" +
                    "<Свойство Имя=\"Код\" Тип=\"Строка\">" +
                    "<Значение>" + group.Code + "</Значение>" +
                    "</Свойство>" +
                    "</Ссылка>");
        }

        /// <summary>
        /// Rebuilds DictCurrency with an empty-key entry, then writes every currency row not marked
        /// deleted. The code starts as _prefix + ID and the name as the Currency column;
        /// WriteCurrency may rewrite both.
        /// </summary>
        private void SelectCurrencies()
        {
            this.DictCurrency = new OneSDataExchange82KZ.DictionaryW<string, string>();
            this.DictCurrency.Add("", "");
            OneSDataExchange82KZ.Currency currencyData;
            DataSet dsCurrency = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Currency,Description,ExchangeRate FROM currencies WHERE Deleted = 0", "currencies");

            foreach (DataRow rCurrency in dsCurrency.Tables[0].Rows)
            {
                currencyData = new OneSDataExchange82KZ.Currency();
                currencyData.Code = _prefix + rCurrency["ID"].ToString();
                currencyData.Name = rCurrency["Currency"].ToString();
                currencyData.FullName = rCurrency["Description"].ToString();
                this.WriteCurrency(currencyData);
            }
        }

        private void WriteCash()
        {
        }

        /// <summary>
        /// Writes one currency object and caches its reference. The cache is keyed by the
        /// database-derived code kept in AltCode, while the written code may be replaced with a
        /// value from the switch below.
        /// </summary>
        private void WriteCurrency(OneSDataExchange82KZ.Currency currency)
        {
            OneSDataExchange82KZ.XMLObject xMLObject = new OneSDataExchange82KZ.XMLObject(this.__xmlWriter);
            OneSDataExchange82KZ.XMLObject xMLObject2 = xMLObject;
            OneSDataExchange82KZ oneSDataExchange82 = this;
            int num = oneSDataExchange82.LinkNumber + 1;
            oneSDataExchange82.LinkNumber = num;
            xMLObject2.WriteObjectStartElement(num.ToString(), this.Guides["Currency"], this.ExchangeRules[this.Guides["Currency"]]);

            // Saves the _prefix + ID code before the switch can overwrite Code, so lookups by
            // database ID still find this entry. For ID 3 named "USD", the key is _prefix + "3"
            // and the written code is "840".
            currency.AltCode = currency.Code;

            // Only the three listed letter codes get a replacement code, and RUB also gets a new
            // name and full name. Any other currency keeps _prefix + ID as its code and its name
            // unchanged.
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

                default:
                    break;
            }

            // The code property is written with the current link number passed along. The cached
            // reference below carries the same number.
            xMLObject.WriteProperty("Код", "Строка", currency.Code, LinkNumber.ToString());
            xMLObject.WriteProperty("Наименование", "Строка", currency.Name);
            xMLObject.WriteObjectEndElement();

            // The cached reference holds only the code property, and that is the possibly replaced
            // code, not AltCode.
            DictCurrency.Add(currency.AltCode, "<Ссылка Нпп=\"" + LinkNumber.ToString() + "\">" +
                    "<Свойство Имя=\"Код\" Тип=\"Строка\">" +
                    "<Значение>" + currency.Code + "</Значение>" +
                    "</Свойство>" +
                    "</Ссылка>");

            // The test uses the name after the switch, so only a row whose Currency column is
            // "KZT" reaches WriteCash.
            if (currency.Name == "KZT")
            {

                WriteCash();
            }

        }

        /// <summary>
        /// Treats a code as three-character segments and drops the last one. "001002" gives "001",
        /// and "001" or "01" give "". A null code throws NullReferenceException on Length.
        /// </summary>
        private string ParentCode(string code)
        {
            if(code.Length > 3)
            {
                return code.Substring(0, code.Length - 3);

            }
            else
            {
                return "";
            }

        }

        /// <summary>
        /// For each Objects row, finds a retail partner whose Code equals the object's code and
        /// builds partner/object filters from it. It then processes operations, point-of-sale
        /// receipt intervals (CDR mode only), payments and retail invoices for that object. After
        /// the loop, the cash book, production and invoice blocks run once for all objects, each
        /// only if its type is in DocumentTypesList.
        /// </summary>
        private void SelectOperations()
        {
            string sqlExpression;
            string sqlExpressionRetail;
            this.DictOperations = new OneSDataExchange82KZ.DictionaryW<string, string>();
            this.DictOperations.Add("", "");
            DataTable dtObjects = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code FROM Objects", new object[0]).Tables[0];

            for (int i = 0; i < dtObjects.Rows.Count; i++)
            {
                sqlExpression = "";
                string sqlExpressionRetailReceipt = "";
                string sqlExpressionRetailSalesOutcome = "";
                int objIdentifier = Convert.ToInt32(dtObjects.Rows[i]["ID"]);
                string objCode = dtObjects.Rows[i]["Code"].ToString();

                try
                {
                    // If the partner lookup or the int cast fails for any reason, the catch sets
                    // the ID to 0 and builds the same filters with 0. The receipt filter excludes
                    // the retail partner; the sales filter keeps only that partner. Both pin the
                    // object.
                    retailPartnerID = (int)GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM Partners WHERE Code = ?", new object[] { objCode });
                    sqlExpressionRetailReceipt = " AND PartnerID <> " + retailPartnerID.ToString("0") + " AND ObjectID = " + objIdentifier.ToString("0") + " ";
                    sqlExpressionRetailSalesOutcome = " AND PartnerID = " + retailPartnerID.ToString("0") + " AND ObjectID = " + objIdentifier.ToString("0") + " ";
                }
                catch (Exception)
                {
                    retailPartnerID = 0;
                    sqlExpressionRetailReceipt = " AND PartnerID <> " + retailPartnerID.ToString("0") + " AND ObjectID = " + objIdentifier.ToString("0") + " ";
                    sqlExpressionRetailSalesOutcome = " AND PartnerID = " + retailPartnerID.ToString("0") + " AND ObjectID = " + objIdentifier.ToString("0") + " ";
                }

                
                
                    // AND binds tighter than OR, so each OR branch carries its own date, ID and
                    // partnerFilter conditions. In CDR mode, types 2 and 34 are taken only when
                    // their Acct has no ecrreceipts row. Otherwise, type 34 joins the main list
                    // and type 2 gets the retail receipt filter. The window is 00:00:00 on
                    // StartDate to 23:59:00 on EndDate.
                    if (IsCdrMode)
                {
                    sqlExpression = "SELECT DISTINCT Acct, OperType, UserID, operations.Date, PartnerID, ObjectID " +
                    "FROM operations " +
                    "WHERE " +
                    "(operations.OperType IN (1,4,7,3,11,27,38) AND operations.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "' "
                    + " AND PartnerID > 0 AND ObjectID > 0) AND ObjectID = " + objIdentifier.ToString("0") + " AND " + partnerFilter +
                    " OR (operations.OperType = 2 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts) AND operations.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "' "
                    + " AND PartnerID > 0 AND ObjectID > 0)" + sqlExpressionRetailReceipt + " AND " + partnerFilter +
                    " OR (operations.OperType = 34 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts) AND operations.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "' "
                    + " AND PartnerID > 0 AND ObjectID > 0) " + " AND ObjectID = " + objIdentifier.ToString("0") + " AND " + partnerFilter + "ORDER BY OperType ASC, Acct ASC";
                    
                }
                else
		{
                    sqlExpression = "SELECT DISTINCT Acct, OperType, UserID, operations.Date, PartnerID, ObjectID " +
                    "FROM operations " +
                    "WHERE " +
                    "(operations.OperType IN (1,4,7,3,11,34,27,38) AND operations.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "') "
                    + "AND PartnerID > 0 AND ObjectID > 0 " + " AND ObjectID = " + objIdentifier.ToString("0") + " AND " + partnerFilter + " OR " +
                    "(operations.OperType IN (2) AND operations.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "') " +
                    "AND PartnerID > 0 AND ObjectID > 0 " + sqlExpressionRetailReceipt + " AND " + partnerFilter + "ORDER BY OperType ASC, Acct ASC";
                }
                DataSet newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset(sqlExpression, "operations");
                this.DataProcessing(newDataSet);

                if (IsCdrMode)
                {
                    // CDR mode only: collects each device ID that has type-6 receipts in the
                    // window. The device's operations are then cut into intervals between
                    // consecutive type-6 receipt IDs.
                    newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ECRID from ecrreceipts WHERE ReceiptType = 6 " +
                              "AND ReceiptDate BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "'", "ecrreceipts");
                    List<string> devIDs = new List<string>();
                    foreach (DataRow row in newDataSet.Tables[0].Rows)
                    {
                        devIDs.Add(row["ECRID"].ToString());
                    }

                    foreach (string devID in devIDs)
                    {
                        newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID from ecrreceipts WHERE ECRID = ? AND ReceiptType = 6 "
                            + "AND ReceiptDate BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") +
                            "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "' ORDER BY ID", "ecrreceipts", new object[] { devID });

                        // Slot 0 is a placeholder for the lower bound of the first interval,
                        // filled after the query of earlier receipts below.
                        List<string> receiptIDs = new List<string>();
                        receiptIDs.Add("0");
                        foreach (DataRow row in newDataSet.Tables[0].Rows)
                        {
                            receiptIDs.Add(row["ID"].ToString());
                        }
                        // Only the placeholder means the device had no type-6 receipts in the
                        // window. The return leaves SelectOperations entirely, so nothing after it
                        // runs, including later objects and the blocks after the loop.
                        if (receiptIDs.Count == 1)
                        {
                            return;
                        }
                        int intValue;
                        // Finds the nearest type-6 receipt before the window's first one. With
                        // none, MAX gives a database null whose text fails TryParse and leaves 0,
                        // so the first interval starts at 0.
                        object previousReceiptID = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT MAX(ID) from ecrreceipts WHERE ECRID = ? AND ReceiptType = 6 "
                            + "AND ID < " + receiptIDs[1], new object[] { devID });

                        int.TryParse(previousReceiptID.ToString(), out intValue);
                        receiptIDs[0] = intValue.ToString();
                        // Bounds are exclusive. With receipts 120 and 135 and an earlier one at
                        // 98, the list is [98, 120, 135]. Sales receipts with 98 < ID < 120 and
                        // 120 < ID < 135 each form one batch passed to DataProcessingPointOfSale
                        // with the device ID.
                        for (int i2 = 0; i2 < receiptIDs.Count - 1; i2++)
                        {
                            newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.Acct, a.OperType, a.UserID, a.PartnerID, a.Date, a.ObjectID "
                             + "FROM operations AS a, ecrreceipts AS b "
                             + "WHERE a.Acct=b.Acct AND a.OperType=b.OperType AND a.OperType IN (2,34) "
                             + "AND b.ECRID = ? AND b.ID > " + receiptIDs[i2] + " "
                             + "AND b.ID < " + receiptIDs[i2 + 1] + " "
                             + "AND a.PartnerID > 0 AND a.ObjectID > 0 " + " AND a.ObjectID = " + objIdentifier.ToString("0") + " ORDER BY a.PartnerID Desc", "operations", new object[] { devID });
                            this.DataProcessingPointOfSale(newDataSet, devID);

                        }
                    }
                }

                if(IsCdrMode)
                {
                    // In CDR mode the payments query uses the same rule as the operations query:
                    // types 2 and 34 count only without an ecrreceipts row. Qtty is aliased as
                    // Sum, which DataProcessingPayments reads.
                    sqlExpression = "SELECT ID, payments.Date, OperType, Sign, PartnerID, Qtty AS [Sum], UserID, UserRealtime, ObjectID, [Type], TransactionNumber, EndDate "
                  + "from payments WHERE [Mode] = 1 AND Qtty <> 0 "
                  + "AND ((OperType IN (1,4,7,3,11)) OR " 
                  + " (OperType = 2 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts)) OR "
                  + " (OperType = 34 AND Acct NOT IN (SELECT DISTINCT Acct FROM ecrreceipts))) "
                  + "AND payments.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "'"
                  + " AND ObjectID = " + objIdentifier.ToString("0") + " AND " + partnerFilter;
                }
                else
		{
                    // Outside CDR mode, non-type-2 payments are limited to this object, and type-2
                    // payments use the retail receipt filter, which also pins the object and
                    // excludes the retail partner.
                    sqlExpression = "SELECT ID, payments.Date, OperType, Sign, PartnerID, Qtty AS [Sum], UserID, UserRealtime, ObjectID, [Type], TransactionNumber, EndDate "
                            + " from payments WHERE [Mode] = 1 AND Qtty <> 0 AND  ((OperType NOT IN (2) AND ObjectID = " + objIdentifier.ToString("0") + ") OR (OperType IN (2) " + sqlExpressionRetailReceipt + "))"
                            +" AND payments.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "' AND "+partnerFilter;
                            
                }
                newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset(sqlExpression, "payments");
                this.DataProcessingPayments(newDataSet);

                // Runs only when a retail partner was found. It yields one row per distinct date
                // and object of that partner's type-2 operations, with a constant UserID of 1 and
                // the retail partner ID, ordered by date.
                if (retailPartnerID != 0)
                {
                    sqlExpressionRetail = "SELECT DISTINCT operations.Date AS InvoiceDate, 1 AS UserID, " + retailPartnerID.ToString() + " AS PartnerID, ObjectID "
                     + "FROM operations "
                    + "WHERE (operations.OperType IN (2) "
                    + "AND operations.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "')" + sqlExpressionRetailSalesOutcome
                    + "ORDER BY operations.Date ASC";
                    newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset(sqlExpressionRetail, new object[0]);
                    this.DataProcessingIssuedInvoicesRetail(newDataSet);
                }
            }

            // Касса
            if (base.DocumentTypesList.Contains(LocaleString("CashRegister")))
            {
                // Runs once after the object loop and takes every cashbook row in the window, with
                // no object or partner filter.
                DataSet newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, cashbook.Date, [Desc] as Description,OperType,Sign,Profit,UserID,UserRealtime,ObjectID "
                    + "from cashbook WHERE cashbook.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "'", "cashbook");
               this.DataProcessingCashBook(newDataSet);
            }

            // Производство
            if (base.DocumentTypesList.Contains(LocaleString("Production")))
            {
                // Type-6 operations go to DataProcessingProduction and type-25 operations go to
                // DataProcessingComplexProduction. Both use the same window and partnerFilter.
                DataSet newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType,UserRealtime, operations.Date, GoodID, Qtty, ObjectID, Note, UserID,[ID] " +
                    " FROM operations " +
                    " WHERE (operations.OperType IN (6) " +
                    " AND operations.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "') AND " + partnerFilter, "operations");
                this.DataProcessingProduction(newDataSet);
                newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType,UserRealtime, operations.Date, GoodID, Qtty, ObjectID, Note, UserID, [ID] " +
                    " FROM operations " +
                    " WHERE (operations.OperType IN (25) " +
                    " AND operations.Date BETWEEN '" + base.StartDate.ToString("yyyy-MM-dd 00:00:00") + "' AND '" + base.EndDate.ToString("yyyy-MM-dd 23:59:00") + "') AND " + partnerFilter, "operations");
                this.DataProcessingComplexProduction(newDataSet);
            }
            
            if (base.DocumentTypesList.Contains(LocaleString("ReceivedInvoices")))
            {
                // The dates are passed as parameters rather than formatted text, so the full
                // StartDate and EndDate values bound InvoiceDate. User, partner and object come
                // from the first operation row sharing the document's Acct and OperType.
                DataSet newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.InvoiceNumber,"
                    + "(SELECT TOP 1 UserID FROM operations b "
                    + "WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS UserID, "
                    + "(SELECT TOP 1 PartnerID FROM operations b "
                    + "WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS PartnerID, "
                    + "(SELECT TOP 1 ObjectID FROM operations b "
                    + "WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS ObjectID "
                    + "FROM documents a WHERE a.OperType = 1 "
                    + "AND a.InvoiceDate BETWEEN ? AND ?", "documents",
                    new object[]{
						base.StartDate,
						base.EndDate});
                this.DataProcessingReceivedInvoices(newDataSet);
            }
           
            if (base.DocumentTypesList.Contains(LocaleString("IssuedInvoices")))
            {
                // Same query shape as for received invoices, but for documents with OperType 2.
                DataSet newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.InvoiceNumber,"
                + "(SELECT TOP 1 UserID FROM operations b "
                + "WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS UserID, "
                + "(SELECT TOP 1 PartnerID FROM operations b "
                + "WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS PartnerID, "
                + "(SELECT TOP 1 ObjectID FROM operations b "
                + "WHERE b.Acct = a.Acct AND b.OperType = a.OperType) AS ObjectID "
                    + "FROM documents a WHERE a.OperType = 2 "
                    + "AND a.InvoiceDate BETWEEN ? AND ?", "documents",
                    new object[]{
						base.StartDate,
						base.EndDate});
                this.DataProcessingIssuedInvoices(newDataSet);
            }

        }
     
        /// <summary>
        /// Returns the firm registration for a row. A per-object mapping from StringOption0 wins
        /// when it has the row's object. Otherwise the user's configured registration is used, then
        /// the registration with IsDefault = -1, then any registration. The database path goes
        /// through GetMyID; the mapped value is returned as is.
        /// </summary>
        private string RegistrationFirm(DataRow dataRow)
        {
            string xDbID;
	    if (!string.IsNullOrEmpty(base.StringOption0))
            {
                try
                {
                    // The mapping is parsed only once. "01-5,02-7" maps the ID of the object with
                    // code 01 to "5". An unknown code becomes "" via Convert.ToString. An entry
                    // without '-' or a repeated key throws, leaving the entries added so far in
                    // place for later calls.
                    if (ObjectFirm == null)
                    {
                        ObjectFirm = new Dictionary<string, string>();
                        string[] options = base.StringOption0.Split(',');
                        if (options.Length > 0)
                        {
                            foreach (string option in options)
                            {
                                var sOption = option.Split(new[] { '-' });
                                string sCode = Convert.ToString(GlobalData.WHPro.dbApp.ExecuteScalar("select id from objects where code = ?", new object[] { sOption[0] }));
                                string sRegistration = sOption[1];
                                ObjectFirm.Add(sCode, sRegistration);
                                sRegistration = "";
                            }
                        }

                    }
                    // Any exception in this block is swallowed, and resolution continues with the
                    // database lookups below.
                    if(ObjectFirm.TryGetValue(dataRow["ObjectID"].ToString(), out xDbID))
                    {
                        return xDbID;
                    }
                }catch
                {

                }
                
            }

            // A new DataSet has no tables, so with a null row the check below sees zero tables and
            // falls back to the unfiltered registration query.
            DataSet newDataSet = new DataSet();
            if (dataRow != null)
            {
                newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Value AS Wanted FROM configuration WHERE [Key] = 'configkey49' AND UserID = " + dataRow["UserID"].ToString(), "configuration");
                if (newDataSet.Tables[0].Rows.Count < 1)
                {
                    newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
                }
                else
                {
                    newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE ID = " + newDataSet.Tables[0].Rows[0]["Wanted"].ToString(), "registration");
                }
                // Covers a configured ID that matches no registration row by falling back to the
                // IsDefault = -1 row.
                if (newDataSet.Tables[0].Rows.Count < 1)
                {
                    newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
                }
            }
            if ((((newDataSet == null) || (newDataSet.Tables.Count == 0)) || (newDataSet.Tables[0].Rows.Count < 1)))
            {
                newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration", "registration");
            }

            // Reads the first row; an empty registration table makes Rows[0] throw.
            return GetMyID(newDataSet.Tables[0].Rows[0]["Wanted"], newDataSet.Tables[0].Rows[0]["Code"]);
        }

        /// <summary>
        /// Sets description to the payment type's name and chooses the document kind. Type 1 maps
        /// to MoneyIn or MoneyOut, and any other type to the bank variants. Sign 1 gives the
        /// incoming kind, and any other sign the outgoing one. A type ID with no paymenttypes row
        /// makes Rows[0] throw.
        /// </summary>
        private MIOperation GetPaymentDocType(DataRow dataRow, out string description)
        {
            MIOperation type;
            DataSet newDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Name, PaymentMethod "
                + "FROM paymenttypes "
                + "WHERE ID = " + dataRow["Type"]?.ToString(), "paymenttypes");

            description = newDataSet.Tables[0].Rows[0]["Name"].ToString();

            if (Convert.ToInt32(dataRow["Type"]) == 1)
            {
                type = (Convert.ToInt32(dataRow["Sign"]) == 1) ? MIOperation.MoneyIn : MIOperation.MoneyOut;

            }
            else
            {
                type = (Convert.ToInt32(dataRow["Sign"]) == 1) ? MIOperation.MoneyInBank : MIOperation.MoneyOutBank;
            }
            return type;
        }

        /// <summary>
        /// Turns each payment row into a document and writes it. Consignee and PartnerID get the
        /// same mapped partner, and currency, rate and price type are fixed.
        /// </summary>
        private void DataProcessingPayments(DataSet ds)
        {
            foreach (DataRow rPayData in ds.Tables[0].Rows)
            {

              
                OneSDataExchange82KZ.Document tempDoc = new OneSDataExchange82KZ.Document();
                tempDoc.Items = new List<OneSDataExchange82KZ.DocumentItem>();

                MIOperation mIOperation = GetPaymentDocType(rPayData, out tempDoc.Comments);
                int id = Convert.ToInt32(rPayData["ID"]);
                // The number is the prefix, the enum value as two digits, then the ID as six
                // digits. If the enum value were 3 and the ID 42, it would be _prefix +
                // "03000042". IDs above 999999 simply add digits.
                tempDoc.Number = _prefix + ((int)mIOperation).ToString("00") + id.ToString("000000");
                tempDoc.Firm = _prefix + RegistrationFirm(rPayData);
                // The date part comes from Date and the time part from UserRealTime, forming
                // "yyyy-MM-ddTHH:mm:ss".
                tempDoc.Date = ((DateTime)rPayData["Date"]).ToString("yyyy-MM-dd") + ((DateTime)rPayData["UserRealTime"]).ToString("THH:mm:ss");
                tempDoc.Comments += " " + rPayData["TransactionNumber"].ToString();
                tempDoc.Consignee = _prefix + GetMyPartnerID(rPayData["PartnerID"].ToString());
                tempDoc.Contract = "";
                tempDoc.ObjectID = _prefix + GetMyObjectID(rPayData["ObjectID"].ToString());
                tempDoc.OutgoingOperationType = "11";
                tempDoc.PartnerID = _prefix + GetMyPartnerID(rPayData["PartnerID"].ToString());
                tempDoc.PriceType = "1";
                tempDoc.Rate = "1";


                tempDoc.DocType = mIOperation;
                tempDoc.Currency = _prefix + "1";
                tempDoc.Sum = rPayData["Sum"].ToString();


                // GetContract is called only after PartnerID, Firm and Currency are set, because
                // it takes them as arguments.
                tempDoc.Contract = GetContract(tempDoc.PartnerID, tempDoc.Firm, mIOperation, tempDoc.Currency);
                WriteDocument(tempDoc);
            }
        }

        /// <summary>
        /// Writes a MoneyIn (Sign 1) or MoneyOut document for each cashbook row that IsReceipt
        /// rejects, numbered like payments.
        /// </summary>
        private void DataProcessingCashBook(DataSet ds)
        {
            foreach (DataRow rCash in ds.Tables[0].Rows)
            {
                string[] partialKey;
                if (!IsReceipt(rCash, out partialKey))
                {
                    OneSDataExchange82KZ.Document tempDoc = new OneSDataExchange82KZ.Document();
                    tempDoc.Items = new List<OneSDataExchange82KZ.DocumentItem>();
                    MIOperation mIOperation = (Convert.ToInt32(rCash["Sign"]) == 1) ? MIOperation.MoneyIn : MIOperation.MoneyOut;
                    int id = Convert.ToInt32(rCash["ID"]);
                    tempDoc.Number = _prefix + ((int)mIOperation).ToString("00") + id.ToString("000000");
                    tempDoc.Firm = _prefix + RegistrationFirm(rCash);
                    tempDoc.Date = ((DateTime)rCash["Date"]).ToString("yyyy-MM-dd") + ((DateTime)rCash["UserRealTime"]).ToString("THH:mm:ss");
                    tempDoc.Comments = rCash["Description"].ToString();
                    tempDoc.Consignee = _prefix + GetMyPartnerID(partialKey[2]);
                    tempDoc.Contract = "";
                    tempDoc.ObjectID = _prefix + GetMyObjectID(rCash["ObjectID"].ToString());
                    tempDoc.OutgoingOperationType = "11";
                    // IsReceipt never fills partialKey[2], so PartnerID comes out as _prefix +
                    // "1".
                    tempDoc.PartnerID = string.IsNullOrEmpty(partialKey[2]) ? _prefix + "1" : _prefix + GetMyPartnerID(partialKey[2]);
                    tempDoc.PriceType = "1";
                    tempDoc.Rate = "1";
                    tempDoc.DocType = mIOperation;
                    tempDoc.Currency = _prefix + "1";
                    tempDoc.Sum = rCash["Profit"].ToString();

                    tempDoc.Contract = GetContract(tempDoc.PartnerID, tempDoc.Firm, mIOperation, tempDoc.Currency);
                    WriteDocument(tempDoc);
                }
            }
        }
        /// <summary>
        /// Returns true when the description's second comma-separated part matches a partner's
        /// Company, or when a space-separated part yields a ten-digit number found as an operations
        /// Acct, or when the last such part kept is itself ten characters long. Any exception
        /// returns false.
        /// </summary>
        private bool IsReceipt(DataRow dataRow, out string[] partialKey)
        {
            partialKey = new string[3];
            try
            {
                // Processes pending window messages, so the form stays responsive while cash book
                // rows are checked one by one.
                Application.DoEvents();
                string[] receiptDescription = dataRow["Description"].ToString().Split(',');
                if (receiptDescription.Length > 1 && !string.IsNullOrEmpty(receiptDescription[1].Trim())
                    && GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Company = ?", "partners", new object[] { receiptDescription[1].Trim() }).Tables[0].Rows.Count > 0)
                {
                    return true;
                }
                string[] tempDescription = dataRow["Description"].ToString().Split(' ');
                for (int j = 0; j < tempDescription.Length; j++)
                {
                    int phoneAcct = 0;
                    string descriptionPart = GlobalData.DigitsOnly(tempDescription[j]);
                    // A ten-digit value above 2147483647 fails int.TryParse and is skipped.
                    // "1234567890" parses, but "3000000000" does not.
                    if (!string.IsNullOrEmpty(descriptionPart) && int.TryParse(descriptionPart, out phoneAcct) && descriptionPart.Length == 10)
                    {
                        if (GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM operations WHERE Acct = ?", new object[] { phoneAcct }) != null)
                        {
                            return true;
                        }
                        // Keeps the original token, which may contain non-digit characters, so
                        // "1234567890," is eleven characters long and fails the length test below.
                        partialKey[1] = tempDescription[j];
                    }
                }
                // When no token was kept, partialKey[1] is null and reading Length throws, which
                // the catch turns into false.
                if (partialKey[1].Length == 10)
                {
                    return true;
                }
            }
            catch (Exception)
            {
                return false;
            }
            return false;
        }
    }
}

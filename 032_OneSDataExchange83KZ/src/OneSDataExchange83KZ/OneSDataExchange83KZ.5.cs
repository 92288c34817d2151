using System;
using System.Collections.Generic;
using System.Data;
using JalreTia;
namespace OneSDataExchange83KZ
{
    public partial class OneSDataExchange83KZ : DeviceServer
    {
        #region Производство
        /// <summary>
        /// Builds one production document per row and copies every component at its full recorded
        /// quantity. The number is _prefix, then the two-digit OperType, then the six-digit Acct,
        /// so OperType 7 with Acct 123 gives "07000123" after the prefix.
        /// </summary>
        private void DataProcessingProductionOld(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                MIOperation operType = (MIOperation)dataRow["OperType"];
                Int32 Acct = Convert.ToInt32(dataRow["Acct"]);

                // Document is used as a value type: default gives an instance whose fields are
                // then set one by one. Items must be created before anything is added to it.
                Document document = default(Document);
                document.Items = new List<DocumentItem>();
                document.Number = _prefix + ((int)operType).ToString("00") + Acct.ToString("000000");
                document.Firm = _prefix + RegistrationFirm(dataRow);
                // The calendar part comes from Date and the time of day from UserRealTime. The
                // letter T is not a format specifier and is copied as is, giving the form
                // yyyy-MM-ddTHH:mm:ss.
                document.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                document.Comments = dataRow["Note"].ToString();
                document.Consignee = _prefix + "1";
                document.Contract = "";
                document.ObjectID = _prefix + GetMyObjectID(dataRow["ObjectID"].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = _prefix + "1";
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = _prefix + "1";
                document.GoodID = _prefix + GetMyGoodID(dataRow["GoodID"].ToString());
                document.GoodQtty = Convert.ToDouble(dataRow["Qtty"].ToString()).ToString("0.0000");

                // Reads every OperType 5 row with the same Acct as a component. Only GoodID and
                // Quantity from this result are used below.
                DataSet _dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 5 AND Acct = " + Acct.ToString(), "operations");

                foreach (DataRow dataRow1 in _dataSet.Tables[0].Rows)
                {
                    DocumentItem docItem = default(DocumentItem);
                    docItem.Code = _prefix + GetMyGoodID(dataRow1["GoodID"].ToString());
                    docItem.CustomDeclaration = "";
                    docItem.Qtty = Convert.ToDouble(dataRow1["Quantity"].ToString()).ToString("0.0000");

                    // When no item has this Code, Find returns a default DocumentItem whose Code
                    // is null, so IsNullOrEmpty separates new goods from repeated ones.
                    DocumentItem item = document.Items.Find(i => i.Code.Equals(docItem.Code));
                    if (!String.IsNullOrEmpty(item.Code))
                    {
                        // item is a copy, so the old entry is removed and the updated copy is
                        // appended, which moves merged goods to the end of the list. For example,
                        // 2.0000 plus 1.5000 gives 3.5000.
                        document.Items.Remove(item);
                        item.Qtty = (Convert.ToDouble(item.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        document.Items.Add(item);
                    }
                    else
                    {
                        document.Items.Add(docItem);
                    }
                }

                // A row whose Acct has no component rows produces no document.
                if (document.Items.Count > 0) WriteDocument(document);
            }
        }

        /// <summary>
        /// Works like DataProcessingProductionOld, but each row gets only its share of the
        /// components. K is the row's quantity divided by the total quantity of all rows with the
        /// same Acct and OperType. The number also gets a two-digit suffix from the row ID.
        /// </summary>
        private void DataProcessingProduction(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                MIOperation operType = (MIOperation)dataRow["OperType"];
                Int32 Acct = Convert.ToInt32(dataRow["Acct"]);
                // The total covers every row of this Acct and OperType, not only the rows in ds.
                double _sum=Convert.ToDouble(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM operations WHERE Acct = "+Acct.ToString()+" AND OperType = "+((int)operType).ToString()));
// A zero total skips the row entirely, which also keeps the K division below from dividing by
// zero.
if (_sum!=0){
                Document document = default(Document);
                document.Items = new List<DocumentItem>();
                // Only the last two digits of ID are kept: 7 becomes "07" and 1234 becomes "34".
                // Rows under one Acct get distinct numbers only while their IDs differ in those
                // two digits.
                int _id=Convert.ToInt32(dataRow["ID"]);
                string _str=_id.ToString("00");
                _str=_str.Substring(_str.Length-2,2);
                document.Number = _prefix + ((int)operType).ToString("00") + Acct.ToString("000000")+_str;
                document.Firm = _prefix + RegistrationFirm(dataRow);
                document.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                document.Comments = dataRow["Note"].ToString();
                document.Consignee = _prefix + "1";
                document.Contract = "";
                document.ObjectID = _prefix + GetMyObjectID(dataRow["ObjectID"].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = _prefix + "1";
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = _prefix + "1";
                document.GoodID = _prefix + GetMyGoodID(dataRow["GoodID"].ToString());
                document.GoodQtty = Convert.ToDouble(dataRow["Qtty"].ToString()).ToString("0.0000");
                // For example, a row quantity of 30 against a total of 120 gives K = 0.25.
                document.K = Convert.ToDouble(dataRow["Qtty"].ToString()) / (_sum);

                DataSet _dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 5 AND Acct = " + Acct.ToString(), "operations");

                foreach (DataRow dataRow1 in _dataSet.Tables[0].Rows)
                {
                    DocumentItem docItem = default(DocumentItem);
                    docItem.Code = _prefix + GetMyGoodID(dataRow1["GoodID"].ToString());
                    docItem.CustomDeclaration = "";
                    // A component of 8 with K 0.25 becomes "2.000000". A single entry keeps six
                    // decimals, but a merged entry is reformatted below with four.
                    docItem.Qtty = (Convert.ToDouble(dataRow1["Quantity"].ToString())*document.K).ToString("0.000000");

                    DocumentItem item = document.Items.Find(i => i.Code.Equals(docItem.Code));
                    if (!String.IsNullOrEmpty(item.Code))
                    {
                        document.Items.Remove(item);
                        item.Qtty = (Convert.ToDouble(item.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        document.Items.Add(item);
                    }
                    else
                    {
                        document.Items.Add(docItem);
                    }
                }

                if (document.Items.Count > 0) WriteDocument(document);
              }
            }
        }

        /// <summary>
        /// Same flow and numbering as DataProcessingProduction, including the share factor K, but
        /// the components come from OperType 24 rows of the Acct instead of OperType 5.
        /// </summary>
        private void DataProcessingComplexProduction(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                MIOperation operType = (MIOperation)dataRow["OperType"];
                Int32 Acct = Convert.ToInt32(dataRow["Acct"]);
                double _sum=Convert.ToDouble(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM operations WHERE Acct = "+Acct.ToString()+" AND OperType = "+((int)operType).ToString()));
if (_sum!=0){
                Document document = default(Document);
                document.Items = new List<DocumentItem>();
                int _id=Convert.ToInt32(dataRow["ID"]);
                string _str=_id.ToString("00");
                _str=_str.Substring(_str.Length-2,2);
                document.Number = _prefix + ((int)operType).ToString("00") + Acct.ToString("000000")+_str;
                document.Firm = _prefix + RegistrationFirm(dataRow);
                document.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                document.Comments = dataRow["Note"].ToString();
                document.Consignee = _prefix + "1";
                document.Contract = "";
                document.ObjectID = _prefix + GetMyObjectID(dataRow["ObjectID"].ToString());
                document.OutgoingOperationType = "11";
                document.PartnerID = _prefix + "1";
                document.PriceType = "1";
                document.Rate = "1";
                document.DocType = operType;
                document.Currency = _prefix + "1";
                document.GoodID = _prefix + GetMyGoodID(dataRow["GoodID"].ToString());
                document.GoodQtty = Convert.ToDouble(dataRow["Qtty"].ToString()).ToString("0.0000");
                document.K = Convert.ToDouble(dataRow["Qtty"].ToString()) / (_sum);

        DataSet _dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 24 AND Acct = " + Acct.ToString(), "operations");

                foreach (DataRow dataRow1 in _dataSet.Tables[0].Rows)
                {
                    DocumentItem docItem = default(DocumentItem);
                    docItem.Code = _prefix + GetMyGoodID(dataRow1["GoodID"].ToString());
                    docItem.CustomDeclaration = "";
                    // Each component quantity is scaled by this row's share K, as in
                    // DataProcessingProduction.
                    docItem.Qtty = (Convert.ToDouble(dataRow1["Quantity"].ToString())*document.K).ToString("0.000000");
                    DocumentItem item = document.Items.Find(i => i.Code.Equals(docItem.Code));
                    if (!String.IsNullOrEmpty(item.Code))
                    {
                        document.Items.Remove(item);
                        item.Qtty = (Convert.ToDouble(item.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        document.Items.Add(item);
                    }
                    else
                    {
                        document.Items.Add(docItem);
                    }
                }

                if (document.Items.Count > 0) WriteDocument(document);
              }
            }
        }
        #endregion
        #region Расход
        #region Совместно с DataProcessing
        /// <summary>
        /// Builds one sale document per invoice row, covering all operations linked to that invoice
        /// number. Rows of retailPartnerID are skipped here; DataProcessingIssuedInvoicesRetail
        /// selects operations of that partner per object and day.
        /// </summary>
        private void DataProcessingIssuedInvoices(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {//Позиция накладной
                // The totals are reset for each invoice row and are only filled for rows that pass
                // the partner filter.
                double docSum = 0;
                double docSumIn = 0;
                double docSumOut = 0;
                //фильтр по партнёру
                if(!this.retailPartnerID.Equals(Convert.ToInt32(dataRow["PartnerID"]))){
                	
	                Int64 InvoiceNumber = Convert.ToInt64(dataRow["InvoiceNumber"]);//Номер накладной
	
	                // The invoice header is the first documents row with this InvoiceNumber,
	                // passed as a query parameter.
	                DataRow docInfo = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents a WHERE InvoiceNumber = ?", new object[] { dataRow["InvoiceNumber"] }).Tables[0].Rows[0];
	                MIOperation operType = MIOperation.ComplexInvoiceSale;
	                Document document = default(Document);
	                document.Items = new List<DocumentItem>();
	                // The invoice number is padded to ten digits, so 4521 becomes "0000004521".
	                document.Number = _prefix + InvoiceNumber.ToString("0000000000");
	                document.Firm = _prefix + RegistrationFirm(dataRow);
	                // The time is fixed at midnight: T, the zeros and the colons are not
	                // specifiers and are copied as is.
	                document.Date = ((DateTime)docInfo["InvoiceDate"]).ToString("yyyy-MM-ddT00:00:00");
	                document.Comments = docInfo["Description"].ToString();//примечание
	                document.Consignee = _prefix + "1";//грузополучатель - пустой реквизит
	                // Uses the same two-digit OperType plus six-digit Acct scheme as the
	                // production document numbers.
	                document.BaseDocument = _prefix + Convert.ToInt32(docInfo["OperType"]).ToString("00") + Convert.ToInt32(docInfo["Acct"]).ToString("000000");//Документ основания
	                document.SumIn = "0";//Сумма входящая в цене
	                document.ObjectID = _prefix + GetMyObjectID(dataRow["ObjectID"].ToString());//Объект
	                document.PartnerID = _prefix + GetMyPartnerID(Convert.ToInt32(dataRow["PartnerID"]).ToString());//Кунтрагент
	                document.PriceType = "1";//Тип цены
	                document.DocType = operType;//Вид выходной операции
	                document.Currency = _prefix + "1";//Валюта документа

                    // The partner must be readable from DictPartners. If that lookup throws,
                    // continue drops the whole invoice row and nothing is written for it.
                    try{
                    	string s=DictPartners[document.PartnerID];
                    }catch{
                    	continue;
                    }
                    
                    // The contract is looked up only after the partner check, using the prefixed
                    // partner, firm, operation type and currency.
                    document.Contract = GetContract(document.PartnerID, document.Firm, operType, document.Currency);

	                // Collects each distinct operation joined to the invoice, ordered by OperType
	                // and then Acct. This sets the order in which header items are added.
	                string query = "SELECT DISTINCT o.Acct, o.OperType, UserID, o.Date, o.PartnerID, ObjectID FROM operations o join documents d on d.acct = o.acct and d.opertype = o.opertype WHERE d.InvoiceNumber = ? ORDER BY o.OperType ASC, o.Acct ASC";
	                DataSet _dataSet = GlobalData.WHPro.dbApp.ExecuteDataset(query, "operations", new object[] { dataRow["InvoiceNumber"] });
	
	                // The same DataSet is passed to DataProcessing before this method iterates
	                // over its rows.
	                DataProcessing(_dataSet);

	                foreach (DataRow dataRow2 in _dataSet.Tables[0].Rows)
	                {
	                    // Adds one header item per operation. Its Code and BaseDocument are both
	                    // the operation's number, and it carries no quantity or sums.
	                    DocumentItem baseDocument = default(DocumentItem);//База документа
	                    baseDocument.Code = _prefix + Convert.ToInt32(dataRow2["OperType"]).ToString("00") + Convert.ToInt32(dataRow2["Acct"]).ToString("000000");
	
	                    baseDocument.BaseDocument = baseDocument.Code;
	                    document.Items.Add(baseDocument);
	                    string str = "SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut,SrcDocID FROM operations a WHERE OperType = " + dataRow2["OperType"] + " AND Acct = " + dataRow2["Acct"];
	
	                    foreach (DataRow dataRow3 in GlobalData.WHPro.dbApp.ExecuteDataset(str).Tables[0].Rows)
	                    {
	                        DocumentItem docItem = default(DocumentItem);//Товар
	                        // Every goods item gets the same constant BaseDocument, which differs
	                        // from the header items' values, so the sort below groups all goods
	                        // under one key.
	                        docItem.BaseDocument = String.Format("9999999999999");//Документ основания
	                        docItem.SourceDocId = dataRow3["SrcDocID"].ToString();
	                        docItem.Code = _prefix + GetMyGoodID(dataRow3["GoodID"].ToString());//Номенклатура
	                        docItem.CustomDeclaration = "";//грузовая таможенная декларация
	                        docItem.Price = Convert.ToDouble(dataRow3["PriceOut"].ToString()).ToString("0.0000");
	                        docItem.PriceIn = Convert.ToDouble(dataRow3["PriceIn"].ToString()).ToString("0.0000");
	                        docItem.PriceOut = Convert.ToDouble(dataRow3["PriceOut"].ToString()).ToString("0.0000");
	                        docItem.Qtty = Convert.ToDouble(dataRow3["Quantity"].ToString()).ToString("0.0000");
	                        // Sums are computed from the strings already rounded to four decimals,
	                        // so a price of 1.23456 enters the product as 1.2346.
	                        docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
	                        docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
	                        docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
	                        docItem.VAT = GoodVAT(dataRow3["GoodID"].ToString());
	                        // VATIn and VATOut in the row are per unit and are multiplied by the
	                        // quantity. VAT holds the result of GoodVAT for the good.
	                        docItem.VATIn = (Convert.ToDouble(dataRow3["VATIn"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
	                        docItem.VATOut = (Convert.ToDouble(dataRow3["VATOut"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
	
	                        // Find searches all items, header items included, by Code.
	                        DocumentItem item = document.Items.Find(i => i.Code.Equals(docItem.Code));
	                        if (!String.IsNullOrEmpty(item.Code))
	                        {
	                            document.Items.Remove(item);
	                            item.Qtty = (Convert.ToDouble(item.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
	                            item.Sum = (Convert.ToDouble(item.Sum) + Convert.ToDouble(docItem.Sum)).ToString("0.0000");
	                            item.SumIn = (Convert.ToDouble(item.SumIn) + Convert.ToDouble(docItem.SumIn)).ToString("0.0000");
	                            item.SumOut = (Convert.ToDouble(item.SumOut) + Convert.ToDouble(docItem.SumOut)).ToString("0.0000");
	                            item.VATIn = (Convert.ToDouble(item.VATIn) + Convert.ToDouble(docItem.VATIn)).ToString("0.0000");
	                            item.VATOut = (Convert.ToDouble(item.VATOut) + Convert.ToDouble(docItem.VATOut)).ToString("0.0000");
	
	                            // Prices of a merged item are averages, sum divided by quantity.
	                            // For example, 2 units at 10.0000 and 3 at 15.0000 give quantity
	                            // 5, sum 65.0000 and price 13.0000. VAT is kept from the first
	                            // entry.
	                            item.Price = (Convert.ToDouble(item.Sum) / Convert.ToDouble(item.Qtty)).ToString("0.0000");
	                            item.PriceIn = (Convert.ToDouble(item.SumIn) / Convert.ToDouble(item.Qtty)).ToString("0.0000");
	                            item.PriceOut = (Convert.ToDouble(item.SumOut) / Convert.ToDouble(item.Qtty)).ToString("0.0000");
	
	                            document.Items.Add(item);
	                        }
	                        else
	                        {
	                            document.Items.Add(docItem);
	                        }
	                        // The document totals add each operation line's own values, so merging
	                        // items does not change them.
	                        docSum += Convert.ToDouble(docItem.Sum);
	                        docSumIn += Convert.ToDouble(docItem.SumIn);
	                        docSumOut += Convert.ToDouble(docItem.SumOut);
	                    }
	                }
	
	                // The totals are rounded to four decimals once, after all lines are added.
	                docSum = Math.Round(docSum, 4);
	                document.Sum = docSum.ToString("0.0000");
	                docSumIn = Math.Round(docSumIn, 4);
	                document.SumIn = docSumIn.ToString("0.0000");
	                docSumOut = Math.Round(docSumOut, 4);
	                document.SumOut = docSumOut.ToString("0.0000");
	                // Sorts by BaseDocument with a culture-sensitive string comparison. List.Sort
	                // is not stable, so items with equal BaseDocument may change their relative
	                // order.
	                document.Items.Sort(delegate (DocumentItem item0, DocumentItem item1)
	                {
	                    return item0.BaseDocument.CompareTo(item1.BaseDocument);
	                });
	
	                // Any matched operation adds a header item, so a document is written whenever
	                // the invoice has linked operations.
	                if (document.Items.Count > 0) WriteDocument(document);
                }
            }            
        }

        /// <summary>
        /// Builds one sale document per object and day from the operations of retailPartnerID. The
        /// first column of each row is read as the day.
        /// </summary>
        private void DataProcessingIssuedInvoicesRetail(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {//Позиция выдачи
                double docSum = 0;
                double docSumIn = 0;
                double docSumOut = 0;
                //Для разделения на дни
                DateTime _date = Convert.ToDateTime(dataRow[0]);
                MIOperation operType = MIOperation.ComplexInvoiceSale;
                // Documents from this method are typed Sale, and that type is also passed to
                // GetContract.
                operType = MIOperation.Sale;
                // The number is the day as an eight-digit yyyyMMdd value times 100, plus ObjectID,
                // so ObjectID 7 fills the last two digits as "07". The day and the object stay
                // separate only while ObjectID is between 0 and 99. The product is computed in
                // Int32 before widening and fits for years before 2148.
                Int64 _id = Convert.ToInt32(dataRow["ObjectID"])+Convert.ToInt32(_date.ToString("yyyyMMdd"))*100;
                string Invoice = "INV"+_id.ToString("0");
                Document document = default(Document);
                document.Items = new List<DocumentItem>();
                document.Number = _prefix + _id.ToString("0000000000");
                document.Firm = _prefix + RegistrationFirm(dataRow);
                // The document is dated at 23:59:00 of its day.
                document.Date = _date.ToString("yyyy-MM-ddT23:59:00");
                document.Comments = Invoice;//примечание
                document.Consignee = _prefix + "1";//грузополучатель - пустой реквизит
                document.BaseDocument = "";//Документ основания
                document.SumIn = "0";//Сумма входящая в цене
                document.ObjectID = _prefix + GetMyObjectID(dataRow["ObjectID"].ToString());//Объект
                document.PartnerID = _prefix + GetMyPartnerID(dataRow["PartnerID"].ToString());//Кунтрагент
                document.PriceType = "1";//Тип цены
                document.DocType = operType;//Вид выходной операции
                document.Currency = _prefix + "1";//Валюта документа
                document.Contract = GetContract(document.PartnerID, document.Firm, operType, document.Currency);
                // Selects the OperType 2 operations of this object for retailPartnerID on this
                // day. The date is compared as yyyy-MM-dd text built into the query.
                DataSet _operations = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType, ObjectID FROM Operations WHERE operations.OperType = 2 AND ObjectID = "+Convert.ToInt32(dataRow["ObjectID"]).ToString()+" AND operations.PartnerID = "+retailPartnerID.ToString()+" AND operations.Date = '"+_date.ToString("yyyy-MM-dd")+"'");
                foreach (DataRow row in _operations.Tables[0].Rows)
                {
                	if(String.IsNullOrEmpty(document.ObjectID)) document.ObjectID = _prefix + GetMyObjectID(row["ObjectID"].ToString());
                    DocumentItem baseDocument = default(DocumentItem);//База документа
                    baseDocument.Code = _prefix + Convert.ToInt32(row["OperType"]).ToString("00") + Convert.ToInt32(row["Acct"]).ToString("000000");

                    baseDocument.BaseDocument = baseDocument.Code;
                    string str = "SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut,SrcDocID FROM operations a WHERE OperType = " + row["OperType"] + " AND Acct = " + row["Acct"];

                    foreach (DataRow dataRow3 in GlobalData.WHPro.dbApp.ExecuteDataset(str).Tables[0].Rows)
                    {
                        DocumentItem docItem = default(DocumentItem);//Товар
                        // As in DataProcessingIssuedInvoices, every goods item shares one constant
                        // BaseDocument.
                        docItem.BaseDocument = String.Format("9999999999999");//Документ основания
                        docItem.SourceDocId = dataRow3["SrcDocID"].ToString();
                        docItem.Code = _prefix + GetMyGoodID(dataRow3["GoodID"].ToString());//Номенклатура
                        docItem.CustomDeclaration = "";//грузовая таможенная декларация
                        docItem.Price = Convert.ToDouble(dataRow3["PriceOut"].ToString()).ToString("0.0000");
                        docItem.PriceIn = Convert.ToDouble(dataRow3["PriceIn"].ToString()).ToString("0.0000");
                        docItem.PriceOut = Convert.ToDouble(dataRow3["PriceOut"].ToString()).ToString("0.0000");
                        docItem.Qtty = Convert.ToDouble(dataRow3["Quantity"].ToString()).ToString("0.0000");
                        docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.VAT = GoodVAT(dataRow3["GoodID"].ToString());
                        docItem.VATIn = (Convert.ToDouble(dataRow3["VATIn"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.VATOut = (Convert.ToDouble(dataRow3["VATOut"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");

                        // Merging works as in DataProcessingIssuedInvoices: quantities, sums and
                        // VAT are added, and prices become sum divided by quantity.
                        DocumentItem item = document.Items.Find(i => i.Code.Equals(docItem.Code));
                        if (!String.IsNullOrEmpty(item.Code))
                        {
                            document.Items.Remove(item);
                            item.Qtty = (Convert.ToDouble(item.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                            item.Sum = (Convert.ToDouble(item.Sum) + Convert.ToDouble(docItem.Sum)).ToString("0.0000");
                            item.SumIn = (Convert.ToDouble(item.SumIn) + Convert.ToDouble(docItem.SumIn)).ToString("0.0000");
                            item.SumOut = (Convert.ToDouble(item.SumOut) + Convert.ToDouble(docItem.SumOut)).ToString("0.0000");
                            item.VATIn = (Convert.ToDouble(item.VATIn) + Convert.ToDouble(docItem.VATIn)).ToString("0.0000");
                            item.VATOut = (Convert.ToDouble(item.VATOut) + Convert.ToDouble(docItem.VATOut)).ToString("0.0000");

                            item.Price = (Convert.ToDouble(item.Sum) / Convert.ToDouble(item.Qtty)).ToString("0.0000");
                            item.PriceIn = (Convert.ToDouble(item.SumIn) / Convert.ToDouble(item.Qtty)).ToString("0.0000");
                            item.PriceOut = (Convert.ToDouble(item.SumOut) / Convert.ToDouble(item.Qtty)).ToString("0.0000");

                            document.Items.Add(item);
                        }
                        else
                        {
                            document.Items.Add(docItem);
                        }
                        // The totals add each operation line before merging and are rounded once
                        // after the loop.
                        docSum += Convert.ToDouble(docItem.Sum);
                        docSumIn += Convert.ToDouble(docItem.SumIn);
                        docSumOut += Convert.ToDouble(docItem.SumOut);
                    }
                }

                docSum = Math.Round(docSum, 4);
                document.Sum = docSum.ToString("0.0000");
                docSumIn = Math.Round(docSumIn, 4);
                document.SumIn = docSumIn.ToString("0.0000");
                docSumOut = Math.Round(docSumOut, 4);
                document.SumOut = docSumOut.ToString("0.0000");
                // Items are ordered by BaseDocument with the same unstable, culture-sensitive sort
                // as the invoice documents.
                document.Items.Sort(delegate (DocumentItem item0, DocumentItem item1)
                {
                    return item0.BaseDocument.CompareTo(item1.BaseDocument);
                });

                // A day and object with no matching operation lines produces no document.
                if (document.Items.Count > 0) WriteDocument(document);
            }
        }
        #endregion
        #endregion
    }
}

/*
 * Builds export documents from warehouse data: production runs, issued invoices, daily retail
 * sales per object, and received invoices. Each method walks the rows of the DataSet it is given
 * and runs more queries through GlobalData.WHPro.dbApp. It fills one Document with DocumentItem
 * lines and passes it to WriteDocument, but only when at least one line was produced. Every
 * exported ID is prefixed with _prefix. Operations are referenced by a code made of a two-digit
 * operation type and a six-digit Acct. Goods lines with the same code are merged into one line
 * within a document.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Telbebex.Data;
using JalreTia;

namespace OneSDataExchange82
{
    public partial class OneSDataExchange82KZ : DeviceServer
    {
        #region Функции выгрузки данных в 1С

        /// <summary>
        /// Emits one document per source row, with the row's good as the output and a share of the
        /// account's type-24 operation lines as its item list.
        /// </summary>
        private void DataProcessingComplexProduction(DataSet ds)
        {
            Document doc;
            DocumentItem docItem;
            double QuantitySum;
            // выгружаем только документы расхода в произаодство и выпуска продукции
            string query;
            foreach (DataRow srcRow in ds.Tables[0].Rows)
            {
                MIOperation OpType = (MIOperation)srcRow["OperType"];
                int Acct = Convert.ToInt32(srcRow["Acct"]);

                // Total quantity of all operations sharing this row's Acct and operation type; it
                // is the denominator for this row's share K.
                QuantitySum = Convert.ToDouble(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM operations WHERE Acct = "
                    + Acct.ToString() + " AND OperType = " + ((int)OpType)));
                // A zero total would make K a division by zero, so such accounts produce no
                // document.
                if (QuantitySum == 0)
                    continue;

                doc = new Document();

                doc.Items = new List<DocumentItem>();
                // The number is the two-digit type, the six-digit Acct and the last two digits of
                // ID. For example, type 7, Acct 42 and ID 1234 give prefix + "07" + "000042" +
                // "34". An ID below 10 is padded to two digits first.
                doc.Number = _prefix + ((int)OpType).ToString("00") + Acct.ToString("000000")
                    + String.Join(null, Convert.ToInt32(srcRow["ID"]).ToString("00").Substring(Convert.ToInt32(srcRow["ID"]).ToString("00").Length - 2, 2));
                doc.Firm = _prefix + RegistrationFirm(srcRow);
                // The calendar day comes from Date and the time of day from UserRealTime, joined
                // as yyyy-MM-ddTHH:mm:ss.
                doc.Date = ((DateTime)srcRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)srcRow["UserRealTime"]).ToString("THH:mm:ss");
                doc.Comments = srcRow["Note"].ToString();
                doc.Consignee = _prefix + "1";
                doc.Contract = "";
                doc.ObjectID = _prefix + GetMyObjectID(srcRow["ObjectID"].ToString());
                doc.OutgoingOperationType = "11";
                doc.PartnerID = _prefix + "1";
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = OpType;
                doc.Currency = _prefix + "1";

                doc.GoodID = _prefix + GetMyGoodID(srcRow["GoodID"].ToString());
                doc.GoodQtty = Convert.ToDouble(srcRow["Qtty"].ToString()).ToString("0.0000");

                // K is this row's fraction of the account total. For example, rows of 3 and 1
                // (total 4) get K = 0.75 and 0.25.
                doc.K = Convert.ToDouble(srcRow["Qtty"].ToString()) / QuantitySum;

                // Every row of the account reads the same type-24 lines. Each document gets them
                // scaled by its own K, so across all rows of the account the full quantities are
                // distributed.
                query = "SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = 24 AND Acct = "
                    + Acct.ToString();
                DataSet ds2 = GlobalData.WHPro.dbApp.ExecuteDataset(query, "operations");
                foreach (DataRow srcRow2 in ds2.Tables[0].Rows)
                {
                    docItem = new DocumentItem();
                    docItem.Code = _prefix + GetMyGoodID(srcRow2["GoodID"].ToString());
                    docItem.CustomDeclaration = "";
                    // The scaled quantity has six decimals. For example, a type-24 quantity of 8
                    // with K = 0.75 gives "6.000000".
                    docItem.Qtty = (Convert.ToDouble(srcRow2["Quantity"].ToString()) * doc.K).ToString("0.000000");

                    // List.Find returns default(DocumentItem) when nothing matches, and the empty
                    // Code check below treats that as a miss.
                    DocumentItem foundItem = doc.Items.Find(delegate(DocumentItem item) { return (item.Code.Equals(docItem.Code)); });

                    // A repeated good is folded into the existing line. The line is removed,
                    // updated and appended again, so merged lines end up at the end of the list.
                    // The merged quantity is reformatted to four decimals.
                    if (!String.IsNullOrEmpty(foundItem.Code))
                    {
                        doc.Items.Remove(foundItem);
                        foundItem.Qtty = (Convert.ToDouble(foundItem.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        doc.Items.Add(foundItem);
                    }
                    else
                        doc.Items.Add(docItem);
                }

                // When the account has no type-24 lines, nothing is written for this row.
                if (doc.Items.Count > 0)
                    WriteDocument(doc);
            }
        }

        /// <summary>
        /// Exports one sale document per invoice. Each operation on the invoice becomes a reference
        /// line, and its goods become priced lines merged by good code.
        /// </summary>
        private void DataProcessingIssuedInvoices(DataSet ds)
        {
            Document doc;
            DocumentItem docItem;
            string InvoiceNumber;

            double SumSum;
            double SumIn;
            double SumOut;
            foreach (DataRow srcRow in ds.Tables[0].Rows)
            {
                // Invoices for the retail partner are skipped here. Those sales are picked up per
                // object and day by DataProcessingIssuedInvoicesRetail.
                if (retailPartnerID.Equals(Convert.ToInt32(srcRow["PartnerID"])))
                    continue;

                // The totals are reset for each invoice, because they are declared outside the
                // loop.
                SumSum = 0;
                SumIn = 0;
                SumOut = 0;

                // The date, description, and base type and Acct are read from the first documents
                // row with this invoice number. The invoice must have at least one such row.
                DataTable OperationDataTable =
                GlobalData.WHPro.dbApp.ExecuteDataset(
                @"SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place
                    FROM documents a WHERE InvoiceNumber = ?", srcRow["InvoiceNumber"]).Tables[0];

                DataSet ds2;

                MIOperation docType = MIOperation.ComplexInvoiceSale;
                long docNumber;
                docNumber = Convert.ToInt64(srcRow["InvoiceNumber"]);
                InvoiceNumber = srcRow["InvoiceNumber"].ToString();

                doc = new Document();
                doc.Items = new List<DocumentItem>();

                // The invoice number is padded to ten digits. For example, 123 becomes prefix +
                // "0000000123".
                doc.Number = _prefix + docNumber.ToString("0000000000");
                doc.Firm = _prefix + RegistrationFirm(srcRow);
                doc.Date = ((DateTime)OperationDataTable.Rows[0]["InvoiceDate"]).ToString("yyyy-MM-ddT00:00:00");
                doc.Comments = OperationDataTable.Rows[0]["Description"].ToString();
                doc.Consignee = _prefix + "1";
                // The base document uses the same type-plus-Acct code as the reference lines
                // below. For example, type 2 and Acct 15 give prefix + "02000015".
                doc.BaseDocument = _prefix + Convert.ToInt32(OperationDataTable.Rows[0]["OperType"]).ToString("00") + Convert.ToInt32(OperationDataTable.Rows[0]["Acct"]).ToString("000000");
                doc.SumIn = "0";
                doc.ObjectID = _prefix + GetMyObjectID(srcRow["ObjectID"].ToString());
                doc.PartnerID = _prefix + GetMyPartnerID(Convert.ToInt32(srcRow["PartnerID"]).ToString());
                doc.PriceType = "1";
                doc.DocType = docType;
                doc.Currency = _prefix + "1";
                // Any exception from the partner lookup skips the whole invoice. As a result, only
                // partners present in DictPartners are exported, and GetContract is never reached
                // for the others.
                try
                { string _ = DictPartners[doc.PartnerID]; }
                catch
                {
                    continue;
                }
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);

                // Each distinct operation (Acct and type) listed under the invoice number
                // contributes one reference line and its goods.
                ds2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType FROM Documents WHERE InvoiceNumber = ?", new object[] { InvoiceNumber });

                DocumentItem tempItem;
                foreach (DataRow row in ds2.Tables[0].Rows)
                {
                    tempItem = new DocumentItem();

                    // The reference line carries only a code and BaseDocument, equal to each
                    // other. It has no quantity or prices.
                    tempItem.Code = _prefix + Convert.ToInt32(row["OperType"]).ToString("00") + Convert.ToInt32(row["Acct"]).ToString("000000");
                    tempItem.BaseDocument = tempItem.Code;
                    doc.Items.Add(tempItem);

                    DataSet ds3 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut,SrcDocID " +
                    "FROM operations a WHERE OperType = " + row["OperType"].ToString() + " AND Acct = " + row["Acct"].ToString());
                    foreach (DataRow srcRow2 in ds3.Tables[0].Rows)
                    {

                        docItem = new DocumentItem();
                        // All goods lines share this BaseDocument, which is what keeps them
                        // together when the list is sorted below.
                        docItem.BaseDocument = "9999999999999";
                        docItem.K = srcRow2["SrcDocID"].ToString();
                        docItem.Code = _prefix + GetMyGoodID(srcRow2["GoodID"].ToString());
                        docItem.CustomDeclaration = "";
                        // For a sale, the line price is the outgoing price, so Price and PriceOut
                        // hold the same value.
                        docItem.Price = Convert.ToDouble(srcRow2["PriceOut"].ToString()).ToString("0.0000");
                        docItem.PriceIn = Convert.ToDouble(srcRow2["PriceIn"].ToString()).ToString("0.0000");
                        docItem.PriceOut = Convert.ToDouble(srcRow2["PriceOut"].ToString()).ToString("0.0000");
                        docItem.Qtty = Convert.ToDouble(srcRow2["Quantity"].ToString()).ToString("0.0000");
                        // Sums are computed from the already rounded four-decimal strings. For
                        // example, a price of 2.5 and quantity 3 give "7.5000".
                        docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.VAT = GoodVAT(srcRow2["GoodID"].ToString());
                        // VATIn and VATOut are stored per unit in operations and multiplied by the
                        // quantity here.
                        docItem.VATIn = (Convert.ToDouble(srcRow2["VATIn"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.VATOut = (Convert.ToDouble(srcRow2["VATOut"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");

                        DocumentItem foundItem = doc.Items.Find(delegate(DocumentItem item) { return (item.Code.Equals(docItem.Code)); });

                        // A good repeated across the invoice's operations is merged. Quantities,
                        // sums and VAT are added, and the prices are rederived below.
                        if (!String.IsNullOrEmpty(foundItem.Code))
                        {
                            doc.Items.Remove(foundItem);
                            foundItem.Qtty = (Convert.ToDouble(foundItem.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                            foundItem.Sum = (Convert.ToDouble(foundItem.Sum) + Convert.ToDouble(docItem.Sum)).ToString("0.0000");
                            foundItem.SumIn = (Convert.ToDouble(foundItem.SumIn) + Convert.ToDouble(docItem.SumIn)).ToString("0.0000");
                            foundItem.SumOut = (Convert.ToDouble(foundItem.SumOut) + Convert.ToDouble(docItem.SumOut)).ToString("0.0000");
                            foundItem.VATIn = (Convert.ToDouble(foundItem.VATIn) + Convert.ToDouble(docItem.VATIn)).ToString("0.0000");
                            foundItem.VATOut = (Convert.ToDouble(foundItem.VATOut) + Convert.ToDouble(docItem.VATOut)).ToString("0.0000");
                            // The prices become weighted averages. For example, 2 at 10 plus 3 at
                            // 15 give a quantity of 5, a sum of 65 and a price of 13.0000. If the
                            // merged quantity is zero, the double division yields infinity or NaN
                            // instead of throwing.
                            foundItem.Price = (Convert.ToDouble(foundItem.Sum) / Convert.ToDouble(foundItem.Qtty)).ToString("0.0000");
                            foundItem.PriceIn = (Convert.ToDouble(foundItem.SumIn) / Convert.ToDouble(foundItem.Qtty)).ToString("0.0000");
                            foundItem.PriceOut = (Convert.ToDouble(foundItem.SumOut) / Convert.ToDouble(foundItem.Qtty)).ToString("0.0000");
                            doc.Items.Add(foundItem);
                        }
                        else
                            doc.Items.Add(docItem);

                        // Totals add each source line's own sums, not the merged line's, so a
                        // merged good is counted once per source line and never twice.
                        SumSum += Convert.ToDouble(docItem.Sum);
                        SumIn += Convert.ToDouble(docItem.SumIn);
                        SumOut += Convert.ToDouble(docItem.SumOut);
                    }
                }

                // Line sums already have four decimals, so rounding here only removes
                // floating-point residue from the addition.
                doc.Sum = Math.Round(SumSum, 4).ToString("0.0000");
                doc.SumIn = Math.Round(SumIn, 4).ToString("0.0000");
                doc.SumOut = Math.Round(SumOut, 4).ToString("0.0000");

                // Lines are ordered by a culture-aware string comparison on BaseDocument.
                // List.Sort is not stable, so lines with equal keys may change order.
                doc.Items.Sort((item0, item1) => item0.BaseDocument.CompareTo(item1.BaseDocument));

                if (doc.Items.Count > 0)
                    WriteDocument(doc);
            }
        }

        /// <summary>
        /// Exports one sale document per source row. It covers all sales to the retail partner at
        /// one object on one day.
        /// </summary>
        private void DataProcessingIssuedInvoicesRetail(DataSet ds)
        {
            Document doc;
            DocumentItem docItem;
            string InvName;

            double SumSum;
            double SumIn;
            double SumOut;
            foreach (DataRow srcRow in ds.Tables[0].Rows)
            {
                SumSum = 0;
                SumIn = 0;
                SumOut = 0;

                // The invoice day is taken from the first column of the source row.
                DateTime dateInvoice = Convert.ToDateTime(srcRow[0]);
                MIOperation docType = MIOperation.ComplexInvoiceSale;
                // The document type ends up as Sale; the earlier assignment is overwritten.
                docType = MIOperation.Sale;
                // The day's yyyyMMdd is multiplied by 100 and the ObjectID is added. For example,
                // 12345678 and object 7 give 1234567807. The product is computed in Int32 before
                // it is widened to long, so it fits only while yyyyMMdd stays below 21474837.
                // Object IDs of 100 or more overlap the next day's range.
                long DateQuery = Convert.ToInt32(srcRow["ObjectID"]) + Convert.ToInt32(dateInvoice.ToString("yyyyMMdd")) * 100;
                InvName = "INV" + DateQuery.ToString("0");

                doc = new Document();
                doc.Items = new List<DocumentItem>();

                doc.Number = _prefix + DateQuery.ToString("0000000000");
                doc.Firm = _prefix + RegistrationFirm(srcRow);
                // Each daily document is stamped at 23:59 of its day.
                doc.Date = dateInvoice.ToString("yyyy-MM-ddT23:59:00");
                doc.Comments = InvName;
                doc.Consignee = _prefix + "1";
                doc.BaseDocument = "";
                doc.SumIn = "0";
                doc.ObjectID = _prefix + GetMyObjectID(srcRow["ObjectID"].ToString());
                doc.PartnerID = _prefix + GetMyPartnerID(srcRow["PartnerID"].ToString());
                doc.PriceType = "1";
                doc.DocType = docType;
                doc.Currency = _prefix + "1";
                // Unlike the invoice methods, this one does not check DictPartners before asking
                // for the contract.
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);

                // Selects the distinct type-2 operations of the retail partner at this object on
                // the invoice day. The date is compared as a yyyy-MM-dd literal.
                DataSet ds2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType, ObjectID FROM Operations WHERE operations.OperType = 2 AND ObjectID = "
                     + Convert.ToInt32(srcRow["ObjectID"]).ToString() + " AND operations.PartnerID = "
                        + retailPartnerID.ToString() + " AND operations.Date = '" +
                        dateInvoice.ToString("yyyy-MM-dd") + "'");

                DocumentItem tempItem;
                foreach (DataRow row in ds2.Tables[0].Rows)
                {
                    // The object is taken from the operation only when the prefixed mapped ID from
                    // the source row is empty.
                    if (String.IsNullOrEmpty(doc.ObjectID))
                        doc.ObjectID = _prefix + GetMyObjectID(row["ObjectID"].ToString());

                    tempItem = new DocumentItem();
                    // This reference code is built but is not added to the item list, so the
                    // document holds only goods lines.
                    tempItem.Code = _prefix + Convert.ToInt32(row["OperType"]).ToString("00") + Convert.ToInt32(row["Acct"]).ToString("000000");
                    tempItem.BaseDocument = tempItem.Code;

                    DataSet ds3 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut,SrcDocID " +
                     "FROM operations a WHERE OperType = " + row["OperType"].ToString() + " AND Acct = " + row["Acct"].ToString());
                    foreach (DataRow srcRow2 in ds3.Tables[0].Rows)
                    {

                        docItem = new DocumentItem();
                        docItem.BaseDocument = "9999999999999";
                        docItem.K = srcRow2["SrcDocID"].ToString();
                        docItem.Code = _prefix + GetMyGoodID(srcRow2["GoodID"].ToString());
                        docItem.CustomDeclaration = "";
                        // As in the issued invoices, the line price is the outgoing price.
                        docItem.Price = Convert.ToDouble(srcRow2["PriceOut"].ToString()).ToString("0.0000");
                        docItem.PriceIn = Convert.ToDouble(srcRow2["PriceIn"].ToString()).ToString("0.0000");
                        docItem.PriceOut = Convert.ToDouble(srcRow2["PriceOut"].ToString()).ToString("0.0000");
                        docItem.Qtty = Convert.ToDouble(srcRow2["Quantity"].ToString()).ToString("0.0000");
                        docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.VAT = GoodVAT(srcRow2["GoodID"].ToString());
                        docItem.VATIn = (Convert.ToDouble(srcRow2["VATIn"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.VATOut = (Convert.ToDouble(srcRow2["VATOut"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");

                        DocumentItem foundItem = doc.Items.Find(delegate (DocumentItem item) { return (item.Code.Equals(docItem.Code)); });

                        // Goods repeated across the day's operations are merged. The quantities
                        // and sums are added, and the prices become averages of the sums over the
                        // quantity.
                        if (!String.IsNullOrEmpty(foundItem.Code))
                        {
                            doc.Items.Remove(foundItem);
                            foundItem.Qtty = (Convert.ToDouble(foundItem.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                            foundItem.Sum = (Convert.ToDouble(foundItem.Sum) + Convert.ToDouble(docItem.Sum)).ToString("0.0000");
                            foundItem.SumIn = (Convert.ToDouble(foundItem.SumIn) + Convert.ToDouble(docItem.SumIn)).ToString("0.0000");
                            foundItem.SumOut = (Convert.ToDouble(foundItem.SumOut) + Convert.ToDouble(docItem.SumOut)).ToString("0.0000");
                            foundItem.VATIn = (Convert.ToDouble(foundItem.VATIn) + Convert.ToDouble(docItem.VATIn)).ToString("0.0000");
                            foundItem.VATOut = (Convert.ToDouble(foundItem.VATOut) + Convert.ToDouble(docItem.VATOut)).ToString("0.0000");
                            foundItem.Price = (Convert.ToDouble(foundItem.Sum) / Convert.ToDouble(foundItem.Qtty)).ToString("0.0000");
                            foundItem.PriceIn = (Convert.ToDouble(foundItem.SumIn) / Convert.ToDouble(foundItem.Qtty)).ToString("0.0000");
                            foundItem.PriceOut = (Convert.ToDouble(foundItem.SumOut) / Convert.ToDouble(foundItem.Qtty)).ToString("0.0000");
                            doc.Items.Add(foundItem);
                        }
                        else
                            doc.Items.Add(docItem);

                        SumSum += Convert.ToDouble(docItem.Sum);
                        SumIn += Convert.ToDouble(docItem.SumIn);
                        SumOut += Convert.ToDouble(docItem.SumOut);
                    }
                }

                // The totals cover every source line of the day, rounded to four decimals.
                doc.Sum = Math.Round(SumSum, 4).ToString("0.0000");
                doc.SumIn = Math.Round(SumIn, 4).ToString("0.0000");
                doc.SumOut = Math.Round(SumOut, 4).ToString("0.0000");

                doc.Items.Sort((item0, item1) => item0.BaseDocument.CompareTo(item1.BaseDocument));

                // A day whose query finds no goods produces no document.
                if (doc.Items.Count > 0)
                    WriteDocument(doc);
            }
        }

        /// <summary>
        /// Exports one purchase document per invoice, with the same reference-line and goods-line
        /// layout as the issued invoices.
        /// </summary>
        private void DataProcessingReceivedInvoices(DataSet ds)
        {
            Document doc;
            DocumentItem docItem;
            string InvoiceNumber;
            double SumSum;
            double SumIn;
            double SumOut;
            foreach (DataRow srcRow in ds.Tables[0].Rows)
            {
                SumSum = 0;
                SumIn = 0;
                SumOut = 0;
                DataTable OperationDataTable =
                    GlobalData.WHPro.dbApp.ExecuteDataset(
                    @"SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place
                    FROM documents WHERE InvoiceNumber = ?", srcRow["InvoiceNumber"]).Tables[0];

                DataSet ds2;

                MIOperation docType = MIOperation.ComplexInvoicePurchase;

                long docNumber;
                docNumber = Convert.ToInt64(srcRow["InvoiceNumber"]);
                InvoiceNumber = srcRow["InvoiceNumber"].ToString();

                doc = new Document();
                doc.Items = new List<DocumentItem>();

                doc.Number = _prefix + docNumber.ToString("0000000000");
                doc.Firm = _prefix + RegistrationFirm(srcRow);
                doc.Date = ((DateTime)OperationDataTable.Rows[0]["InvoiceDate"]).ToString("yyyy-MM-ddT00:00:00");
                doc.Comments = OperationDataTable.Rows[0]["Description"].ToString();
                doc.Consignee = _prefix + "1";
                doc.BaseDocument = _prefix + Convert.ToInt32(OperationDataTable.Rows[0]["OperType"]).ToString("00") + Convert.ToInt32(OperationDataTable.Rows[0]["Acct"]).ToString("000000");
                doc.ObjectID = _prefix + GetMyObjectID(srcRow["ObjectID"].ToString());
                // The partner comes from the operations of the first documents row, matched on
                // Acct and type. ExecuteScalar returns the first value found, so only one partner
                // is used even if several match.
                doc.PartnerID = _prefix + GetMyPartnerID(((GlobalData.WHPro.dbApp.ExecuteScalar("SELECT DISTINCT PartnerID FROM Operations WHERE Acct = ? AND OperType = ?",
                    Convert.ToInt32(OperationDataTable.Rows[0]["Acct"]), Convert.ToInt32(OperationDataTable.Rows[0]["OperType"])))).ToString());
                doc.PriceType = "1";
                doc.DocType = docType;
                doc.Currency = _prefix + "1";
                // Invoices whose partner is missing from DictPartners are skipped before a
                // contract is requested.
                try
                { string _ = DictPartners[doc.PartnerID]; }
                catch
                {
                    continue;
                }
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);
                // The incoming invoice number and date copy the document's own number and date.
                doc.IncomingInvoiceNumber = doc.Number;
                doc.IncomingInvoivceDate = doc.Date;

                ds2 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT Acct, OperType FROM Documents WHERE InvoiceNumber = ?", new object[] { InvoiceNumber });

                DocumentItem tempItem;
                foreach (DataRow row in ds2.Tables[0].Rows)
                {
                    tempItem = new DocumentItem();

                    tempItem.Code = _prefix + Convert.ToInt32(row["OperType"]).ToString("00") + Convert.ToInt32(row["Acct"]).ToString("000000");
                    tempItem.BaseDocument = tempItem.Code;
                    doc.Items.Add(tempItem);

                    DataSet ds3 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut,SrcDocID " +
                    "FROM operations a WHERE OperType = " + row["OperType"].ToString() + " AND Acct = " + row["Acct"].ToString());
                    foreach (DataRow srcRow2 in ds3.Tables[0].Rows)
                    {
                        docItem = new DocumentItem();
                        docItem.BaseDocument = "9999999999999";
                        docItem.K = srcRow2["SrcDocID"].ToString();
                        docItem.Code = _prefix + GetMyGoodID(srcRow2["GoodID"].ToString());
                        docItem.CustomDeclaration = "";
                        // For a purchase, the line price is the incoming price, so Price and
                        // PriceIn hold the same value.
                        docItem.Price = Convert.ToDouble(srcRow2["PriceIn"].ToString()).ToString("0.0000");
                        docItem.PriceIn = Convert.ToDouble(srcRow2["PriceIn"].ToString()).ToString("0.0000");
                        docItem.PriceOut = Convert.ToDouble(srcRow2["PriceOut"].ToString()).ToString("0.0000");
                        docItem.Qtty = Convert.ToDouble(srcRow2["Quantity"].ToString()).ToString("0.0000");
                        docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.VAT = GoodVAT(srcRow2["GoodID"].ToString());
                        docItem.VATIn = (Convert.ToDouble(srcRow2["VATIn"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem.VATOut = (Convert.ToDouble(srcRow2["VATOut"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");

                        DocumentItem foundItem = doc.Items.Find(delegate(DocumentItem item) { return (item.Code.Equals(docItem.Code)); });

                        if (!String.IsNullOrEmpty(foundItem.Code))
                        {
                            doc.Items.Remove(foundItem);
                            foundItem.Qtty = (Convert.ToDouble(foundItem.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                            foundItem.Sum = (Convert.ToDouble(foundItem.Sum) + Convert.ToDouble(docItem.Sum)).ToString("0.0000");
                            foundItem.SumIn = (Convert.ToDouble(foundItem.SumIn) + Convert.ToDouble(docItem.SumIn)).ToString("0.0000");
                            foundItem.SumOut = (Convert.ToDouble(foundItem.SumOut) + Convert.ToDouble(docItem.SumOut)).ToString("0.0000");
                            foundItem.VATIn = (Convert.ToDouble(foundItem.VATIn) + Convert.ToDouble(docItem.VATIn)).ToString("0.0000");
                            foundItem.VATOut = (Convert.ToDouble(foundItem.VATOut) + Convert.ToDouble(docItem.VATOut)).ToString("0.0000");
                            // After a merge, each price is the merged sum divided by the merged
                            // quantity. The division does not throw on zero; it yields infinity or
                            // NaN.
                            foundItem.Price = (Convert.ToDouble(foundItem.Sum) / Convert.ToDouble(foundItem.Qtty)).ToString("0.0000");
                            foundItem.PriceIn = (Convert.ToDouble(foundItem.SumIn) / Convert.ToDouble(foundItem.Qtty)).ToString("0.0000");
                            foundItem.PriceOut = (Convert.ToDouble(foundItem.SumOut) / Convert.ToDouble(foundItem.Qtty)).ToString("0.0000");
                            doc.Items.Add(foundItem);
                        }
                        else
                            doc.Items.Add(docItem);

                        SumSum += Convert.ToDouble(docItem.Sum);
                        SumIn += Convert.ToDouble(docItem.SumIn);
                        SumOut += Convert.ToDouble(docItem.SumOut);
                    }
                }

                // The totals are built from the unmerged source lines and rounded to four
                // decimals.
                doc.Sum = Math.Round(SumSum, 4).ToString("0.0000");
                doc.SumIn = Math.Round(SumIn, 4).ToString("0.0000");
                doc.SumOut = Math.Round(SumOut, 4).ToString("0.0000");

                // The sort by BaseDocument separates the reference lines from the goods lines,
                // which all share one key.
                doc.Items.Sort((item0, item1) => item0.BaseDocument.CompareTo(item1.BaseDocument));

                // An invoice with no operations under its number produces no document.
                if (doc.Items.Count > 0)
                    WriteDocument(doc);
            }
        }
        #endregion
    }
}

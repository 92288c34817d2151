/*
 * Turns rows read from the local database into Document objects and passes each one to
 * WriteDocument. It handles four kinds of input: payment rows (one by one or grouped), cash book
 * rows, stored operations with their goods lines, and point-of-sale operations. Each path builds
 * the same header shape. The number is _prefix, the two-digit operation type and the six-digit ID
 * or Acct. The date joins a row's Date with a time of day. Partner, object and goods keys are
 * mapped through the GetMy… helpers with _prefix in front. GetPaymentDocType picks the type and
 * label for payment rows, IsReceipt filters cash book rows, and GoodVAT supplies the VAT rate of
 * each goods line.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using JalreTia;
using JalreTia.Operations;

namespace OneSDataExchange83KZ
{
    public partial class OneSDataExchange83KZ : DeviceServer
    {
        /// <summary>
        /// Picks the operation type for a payment row from the PaymentMethod of its payment type,
        /// and returns through description the payment type's Name. For method 3 it returns instead
        /// one of two fixed code strings. The row's Sign column decides direction: a Sign of 1
        /// gives the incoming variant, any other value the outgoing one.
        /// </summary>
        private MIOperation GetPaymentDocType(DataRow dataRow, out string description)
        {
            MIOperation result;
            // Looks up the payment type by the row's Type column; the result may hold no rows when
            // the type is unknown.
            DataSet paymentTypesByID = GlobalData.WHPro.dbApp
                .ExecuteDataset("SELECT ID, Name, PaymentMethod FROM paymenttypes WHERE ID = ?",
                    new object[] { dataRow["Type"] });

            try
            {
                // With no matching row, Rows[0] throws and the catch below supplies a fixed
                // fallback label instead.
                description = paymentTypesByID.Tables[0].Rows[0]["Name"].ToString();
            }
            catch (Exception)
            {
                description = "Другой тип платежа";
            }

            // An unknown type (no row) maps to 0 and so falls into the default, bank, branch. For
            // example, PaymentMethod 1 with Sign 1 gives MoneyIn, while PaymentMethod 7 with Sign
            // 0 gives MoneyOutBank.
            switch (paymentTypesByID.Tables[0].Rows.Count > 0 ? Convert.ToInt32(paymentTypesByID.Tables[0].Rows[0]["PaymentMethod"]) : 0)
            {
                case 1:
                    result = Convert.ToInt32(dataRow["Sign"]) == 1 ? MIOperation.MoneyIn : MIOperation.MoneyOut;
                    break;
                case 3:
                    result = Convert.ToInt32(dataRow["Sign"]) == 1 ? MIOperation.MoneyInCard : MIOperation.MoneyOutCard;

                    // For card payments the name is replaced: Type 3 gets one fixed code string,
                    // every other card type the other.
                    if (Convert.ToInt32(dataRow["Type"]) == 3)
                    {
                        description = "000000001";
                    }
                    else
                    {
                        description = "000000002";
                    }

                    break;
                default:
                    result = Convert.ToInt32(dataRow["Sign"]) == 1 ? MIOperation.MoneyInBank : MIOperation.MoneyOutBank;
                    break;
            }


            return result;
        }

        /// <summary>
        /// Writes one document per payment row, with no goods items; the sum is copied as the row's
        /// Sum text.
        /// </summary>
        private void DataProcessingPayments(DataSet ds)
        {
            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                string description;
                var doc = new Document();
                doc.Items = new List<DocumentItem>();

                MIOperation docType = GetPaymentDocType(dataRow, out description);

                var docNumber = Convert.ToInt32(dataRow["ID"]);

                // Example: a document type whose value is 5 and row ID 42 give _prefix + "05" +
                // "000042".
                doc.Number = _prefix + ((int)docType).ToString("00") + docNumber.ToString("000000");
                doc.Firm = _prefix + RegistrationFirm(dataRow);
                // The calendar day comes from Date and the time of day from UserRealTime, joined
                // with "T" into an ISO-like timestamp.
                doc.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                doc.Comments = description + " " + dataRow["TransactionNumber"];
                doc.Consignee = _prefix + GetMyPartnerID(dataRow["PartnerID"].ToString());
                doc.Contract = description;
                doc.ObjectID = _prefix + GetMyObjectID(dataRow["ObjectID"].ToString());
                doc.OutgoingOperationType = "11";
                doc.PartnerID = _prefix + GetMyPartnerID(dataRow["PartnerID"].ToString());
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = docType;
                doc.Currency = _prefix + "1";
                doc.Sum = dataRow["Sum"].ToString();
                // GetContract gets the already prefixed partner, firm and currency, so it must run
                // after those fields are set; it replaces the description placed in Contract
                // above.
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);

                WriteDocument(doc);
            }
        }

        /// <summary>
        /// Merges consecutive payment rows into one document while the date, document type and
        /// description stay the same. When any of them changes, it writes the current document and
        /// starts a new one. Only neighbouring rows merge, so the grouping follows the order of
        /// rows in the input set.
        /// </summary>
        private void DataProcessingPaymentsGroup(DataSet ds)
        {
            Document doc = new Document();
            doc.Sum = "0";

            string dt = "";
            string descr = "";

            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                // Lets the Windows Forms message loop run so the UI stays responsive during long
                // exports.
                Application.DoEvents();

                // Seeds the comparison date from the first row so the date test below has a value
                // to compare against.
                if (string.IsNullOrEmpty(dt)) 
                {
                    dt = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd");
                }

                MIOperation docType = GetPaymentDocType(dataRow, out descr);

                // doc.Mod holds the description of the rows gathered so far, so a change of
                // description starts a new document just like a change of date or type.
                if (!dt.Equals(((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd")) || !docType.Equals(doc.DocType) || !descr.Equals(doc.Mod))
                {
                    WriteDocument(doc);

                    doc = new Document();
                    doc.Sum = "0";
                }

                // Header fields below are overwritten by every row, so a written document carries
                // the number, partner and time of the last row merged into it.
                doc.Items = new List<DocumentItem>();

                var docNumber = Convert.ToInt32(dataRow["ID"]);

                doc.Number = _prefix + ((int)docType).ToString("00") + docNumber.ToString("000000");
                doc.Firm = _prefix + RegistrationFirm(dataRow);
                doc.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                dt = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd");
                doc.Comments = descr + ", " + dataRow["TransactionNumber"];
                doc.Consignee = _prefix + GetMyPartnerID(dataRow["PartnerID"].ToString());
                doc.Contract = descr;
                doc.ObjectID = _prefix + GetMyObjectID(dataRow["ObjectID"].ToString());
                doc.OutgoingOperationType = "11";
                doc.PartnerID = _prefix + GetMyPartnerID(dataRow["PartnerID"].ToString());
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = docType;
                doc.Currency = _prefix + "1";
                doc.Mod = descr;
                // Running total of the group, kept as text with two decimals; for example "10.50"
                // plus a row Sum of 4.25 becomes "14.75".
                doc.Sum = (Convert.ToDouble(doc.Sum) + Convert.ToDouble(dataRow["Sum"])).ToString("0.00");
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);
            }

            // Writes the last open group; this call also runs when the set has no rows, writing a
            // document whose Sum is "0".
            WriteDocument(doc);
        }

        /// <summary>
        /// Exports cash book rows that IsReceipt does not recognise as tied to a partner or an
        /// operation, as MoneyIn or MoneyOut documents by Sign. Profit is used as the amount and
        /// Description as the comment.
        /// </summary>
        private void DataProcessingCashBook(DataSet ds)
        {

            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                string[] partialKey;
                if (!this.IsReceipt(dataRow, out partialKey))
                {
                    Document doc = new Document();
                    doc.Items = new List<DocumentItem>();

                    MIOperation docType = Convert.ToInt32(dataRow["Sign"]) == 1 ? MIOperation.MoneyIn : MIOperation.MoneyOut;

                    var docNumber = Convert.ToInt32(dataRow["ID"]);

                    doc.Number = _prefix + ((int)docType).ToString("00") + docNumber.ToString("000000");
                    doc.Firm = _prefix + RegistrationFirm(dataRow);
                    doc.Date = ((DateTime)dataRow["Date"]).ToString("yyyy-MM-dd") + ((DateTime)dataRow["UserRealTime"]).ToString("THH:mm:ss");
                    doc.Comments = dataRow["Description"].ToString();
                    doc.Consignee = _prefix + GetMyPartnerID(partialKey[2]);
                    doc.Contract = "";
                    doc.ObjectID = _prefix + GetMyObjectID(dataRow["ObjectID"].ToString());
                    doc.OutgoingOperationType = "11";
                    // Falls back to partner _prefix + "1" when the key slot holds no partner ID.
                    doc.PartnerID = string.IsNullOrEmpty(partialKey[2]) ? _prefix + "1" : _prefix + GetMyPartnerID(partialKey[2]);
                    doc.PriceType = "1";
                    doc.Rate = "1";
                    doc.DocType = docType;
                    doc.Currency = _prefix + "1";
                    doc.Sum = dataRow["Profit"].ToString();
                    doc.Contract = GetContract(doc.PartnerID, doc.Firm, docType, doc.Currency);

                    WriteDocument(doc);
                }

            }
        }
        /// <summary>
        /// Decides whether a cash book row's Description points to something already known. It
        /// returns true when the text after the first comma names a partner company, or when a
        /// 10-digit number in the text matches an operation Acct. It also returns true when a
        /// 10-character word was stored in partialKey[1]. Any exception, including a database
        /// failure, makes it return false, so the row is then exported by DataProcessingCashBook.
        /// </summary>
        private bool IsReceipt(DataRow dataRow, out string[] partialKey)
        {
            partialKey = new string[3];
            try
            {
                
                Application.DoEvents();

                var descr = dataRow["Description"].ToString();

                // Example: for "cash, Some Partner" the second comma part "Some Partner" is looked
                // up against partners.Company; text without a comma skips this check.
                if (descr.Split(new[]{ ',' }).Length > 1 && !string.IsNullOrEmpty(descr.Split(new[] { ',' })[1].Trim()))
                {
                    DataSet partners = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Company = ?", new object[] { descr.Split(new[] { ',' })[1].Trim() });
                    if (partners.Tables[0].Rows.Count > 0)
                    {
                        return true;
                    }
                }

                // Splits on single spaces, so each word is tested on its own after DigitsOnly
                // keeps only its digits.
                var temp = descr.Split(new[]{' '});

                for (int i = 0; i < temp.Length; i++)
                {
                    int result = 0;
                    var word = GlobalData.DigitsOnly(temp[i]);
                    if (!string.IsNullOrEmpty(word))
                    {
                        // A number must have exactly 10 digits and still fit in an int, so only
                        // values up to 2147483647 pass TryParse.
                        if (int.TryParse(word, out result) && word.Length == 10)
                        {
                            if (GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM operations WHERE Acct = ?", new object[] { result }) != null)
                            {
                                return true;
                            }
                            else
                            {
                                // Stores the original word, not just its digits, when no operation
                                // has that Acct; a later match in the same loop still returns
                                // true.
                                partialKey[1] = temp[i];
                            }
                        }
                    }
                }

                // When no word was stored, partialKey[1] is null, the Length access throws, and
                // the catch returns false. Only a stored word of exactly 10 characters gives true
                // here.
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

        /// <summary>
        /// Exports each listed operation (OperType plus Acct) as a document with goods lines loaded
        /// from the operations table. The operation sign chooses whether PriceIn or PriceOut is the
        /// line price. Operations with no goods lines are not written.
        /// </summary>
        private void DataProcessing(DataSet ds)
        {

            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {
                double docSum = 0;
                double docSumIn = 0;
                double docSumOut = 0;
                var operType = (MIOperation)dataRow["OperType"];
                var acct = Convert.ToInt32(dataRow["Acct"]);
                // Takes the time of day from the first stored line of the operation, since the
                // listed row's Date gives only the day.
                var userRealTime = (DateTime)GlobalData.WHPro.dbApp
                    .ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?",
                        dataRow["Acct"], dataRow["OperType"]);

                ModifierExpression(operType, acct);

                var doc = new Document();

                var op = new SaleOperation(GlobalData.WHPro);
                var sign = op.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)operType, acct);

                var type = sign == 1 ? "PriceIn" : "PriceOut";

                // Loads the full operation so its note and object can fill the header.
                op.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)operType, acct);

                doc.Items = new List<DocumentItem>();

                // The number is built before credit notes are remapped below, so it keeps the
                // original operation type.
                doc.Number = _prefix + ((int)operType).ToString("00") + acct.ToString("000000");
                doc.Firm = _prefix + RegistrationFirm(dataRow);
                var date = (DateTime)dataRow["Date"];
                doc.Date = date.ToString("yyyy-MM-dd") + userRealTime.ToString("THH:mm:ss");
                doc.Comments = op.Note;
                doc.Contract = "";
                doc.ObjectID = _prefix + GetMyObjectID(op.baseOperation.ObjectID.ToString());
                doc.OutgoingOperationType = "11";
                doc.PriceType = "1";
                doc.Rate = "1";

                // Both credit note types are exported with document type RefundToSupplier, and
                // their contract is looked up with that type.
                if (dataRow["OperType"].ToString() == ((int)MIOperation.CreditNote).ToString() ||
                    dataRow["OperType"].ToString() == ((int)MIOperation.CreditNoteBySupplier).ToString())
                {
                    operType = MIOperation.RefundToSupplier;
                }

                doc.DocType = operType;
                doc.Currency = _prefix + "1";
                // Transfers have no partner; partner and consignee both become the object of the
                // operation's OperType 8 line with the same Acct, and Contract stays empty.
                if (operType == MIOperation.Transfer || operType == MIOperation.Transfer2)
                {
                    var objectID = GlobalData.WHPro.dbApp.ExecuteScalar(
                        "SELECT TOP 1 ObjectID FROM Operations WHERE Acct = ? AND OperType = 8", 
                        Convert.ToInt32(dataRow["Acct"]));
                    doc.Consignee = _prefix + GetMyObjectID(objectID.ToString());
                    doc.PartnerID = _prefix + GetMyObjectID(objectID.ToString());
                }
                else
                {
                    doc.Consignee = _prefix + GetMyPartnerID(dataRow["PartnerID"].ToString());
                    doc.PartnerID = _prefix + GetMyPartnerID(dataRow["PartnerID"].ToString());
                    doc.Contract = GetContract(doc.PartnerID, doc.Firm, operType, doc.Currency);
                }
                
                // Reads only lines with a positive GoodID for this operation.
                foreach (DataRow item in GlobalData.WHPro.dbApp
                    .ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut,SrcDocID FROM operations a WHERE GoodId > 0 AND OperType = ? AND Acct = ?", dataRow["OperType"], acct).Tables[0].Rows)
                {
                    DocumentItem docItem = new DocumentItem();

                    docItem.SourceDocId = item["SrcDocID"].ToString();
                    docItem.Code = _prefix + GetMyGoodID(item["GoodID"].ToString());
                    docItem.CustomDeclaration = "";
                    docItem.Price = (Convert.ToDouble(item[type].ToString())).ToString("0.0000");
                    docItem.PriceIn = (Convert.ToDouble(item["PriceIn"].ToString())).ToString("0.0000");
                    docItem.PriceOut = (Convert.ToDouble(item["PriceOut"].ToString())).ToString("0.0000");
                    docItem.Qtty = (Convert.ToDouble(item["Quantity"].ToString())).ToString("0.0000");
                    // Line sums are price times quantity; for example price 10 and quantity 3 give
                    // "30.0000".
                    docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                    docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                    docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                    docItem.VAT = GoodVAT(item["GoodID"].ToString());
                    docItem.VATIn = (Convert.ToDouble(item["VATIn"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                    docItem.VATOut = (Convert.ToDouble(item["VATOut"].ToString()) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                    // Net-of-VAT amount: (PriceIn − VATIn) × quantity, so PriceIn 12, VATIn 2 and
                    // quantity 3 give "30.0000".
                    docItem.priceIn_vatIn = ((Convert.ToDouble(item["PriceIn"]) - Convert.ToDouble(item["VATIn"])) * Convert.ToDouble(item["Quantity"])).ToString("0.0000");
                    docItem.priceOut_vatOut = ((Convert.ToDouble(item["PriceOut"]) - Convert.ToDouble(item["VATOut"])) * Convert.ToDouble(item["Quantity"])).ToString("0.0000");

                    // A line merges into an earlier one only when goods code, all three prices,
                    // VAT rate and source document all match; an empty Code on the result is
                    // treated as no match.
                    var docItem2 = doc.Items.Find(doi => doi.Code.Equals(docItem.Code) && doi.Price.Equals(docItem.Price) && doi.PriceIn.Equals(docItem.PriceIn) && doi.PriceOut.Equals(docItem.PriceOut) && doi.VAT.Equals(docItem.VAT) && doi.SourceDocId.Equals(docItem.SourceDocId));
                    // Production operations never merge lines, so each produced line stays
                    // separate.
                    if (operType != MIOperation.Production && !string.IsNullOrEmpty(docItem2.Code))
                    {
                        // The merged line is removed and added again, so it moves to the end of
                        // the item list.
                        doc.Items.Remove(docItem2);

                        docItem2.Qtty = (Convert.ToDouble(docItem2.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem2.Sum = (Convert.ToDouble(docItem2.Sum) + Convert.ToDouble(docItem.Sum)).ToString("0.0000");
                        docItem2.SumIn = (Convert.ToDouble(docItem2.SumIn) + Convert.ToDouble(docItem.SumIn)).ToString("0.0000");
                        docItem2.SumOut = (Convert.ToDouble(docItem2.SumOut) + Convert.ToDouble(docItem.SumOut)).ToString("0.0000");
                        docItem2.VATIn = (Convert.ToDouble(docItem2.VATIn) + Convert.ToDouble(docItem.VATIn)).ToString("0.0000");
                        docItem2.VATOut = (Convert.ToDouble(docItem2.VATOut) + Convert.ToDouble(docItem.VATOut)).ToString("0.0000");
                        docItem2.priceIn_vatIn = (Convert.ToDouble(docItem2.priceIn_vatIn) + Convert.ToDouble(docItem.priceIn_vatIn)).ToString("0.0000");
                        docItem2.priceOut_vatOut = (Convert.ToDouble(docItem2.priceOut_vatOut) + Convert.ToDouble(docItem.priceOut_vatOut)).ToString("0.0000");
                        // Prices are recomputed as sum over merged quantity; for example 2 and 3
                        // units at 10 give a sum of 50 and a price of 50 / 5 = 10.
                        docItem2.Price = (Convert.ToDouble(docItem2.Sum) / Convert.ToDouble(docItem2.Qtty)).ToString("0.0000");
                        docItem2.PriceIn = (Convert.ToDouble(docItem2.SumIn) / Convert.ToDouble(docItem2.Qtty)).ToString("0.0000");
                        docItem2.PriceOut = (Convert.ToDouble(docItem2.SumOut) / Convert.ToDouble(docItem2.Qtty)).ToString("0.0000");


                        doc.Items.Add(docItem2);
                    }
                    else
                    {
                        doc.Items.Add(docItem);
                    }

                    // Totals add each new line once, whether or not it was merged, so they equal
                    // the sum over all database lines.
                    docSum += Convert.ToDouble(docItem.Sum);
                    docSumIn += Convert.ToDouble(docItem.SumIn);
                    docSumOut += Convert.ToDouble(docItem.SumOut);
                }

                doc.Sum = Math.Round(docSum, 4).ToString("0.0000");
                doc.SumIn = Math.Round(docSumIn, 4).ToString("0.0000");
                doc.SumOut = Math.Round(docSumOut, 4).ToString("0.0000");

                if (doc.Items.Count > 0)
                {
                    WriteDocument(doc);
                }
            }
        }

        /// <summary>
        /// Returns the VAT rate of a good, found by joining goods.TaxGroup to vatgroups.ID. A good
        /// with no matching VAT group yields "0".
        /// </summary>
        private string GoodVAT(string goodID)
        {
            DataSet goodVAT;
            goodVAT = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT VATValue FROM goods, vatgroups WHERE goods.TaxGroup = vatgroups.ID" +
                                             " AND goods.ID = ?", new object[] { goodID });
            if (goodVAT.Tables[0].Rows.Count > 0)
            {
                return goodVAT.Tables[0].Rows[0]["VATValue"].ToString();
            }
            else
            {
                return "0"; 
            }
        }

        /// <summary>
        /// Builds a single PointOfSale document from all rows in the set. Header fields are
        /// overwritten by each row, so the last row's number, date and partner remain. Quantities
        /// are signed, so sales add and other operation types subtract within the same document.
        /// </summary>
        private void DataProcessingPointOfSale(DataSet ds, string ECRID)
        {
            double docSum = 0;
            double docSumIn = 0;
            double docSumOut = 0;

            var doc = new Document();

            doc.Items = new List<DocumentItem>();

            foreach (DataRow dataRow in ds.Tables[0].Rows)
            {

                var oper = (MIOperation)dataRow["OperType"];
                var acct = Convert.ToInt32(dataRow["Acct"]);
                var userRealTime =
                    (DateTime)GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 UserRealTime FROM operations WHERE Acct = ? AND OperType = ?", dataRow["Acct"], dataRow["OperType"]);
                
                var op = new SaleOperation(GlobalData.WHPro);
                var signOp = op.baseOperation.GetOperationSign((Telbebex.Common.CommonModule.TOperType)oper, acct);

                var type = signOp == 1 ? "PriceIn" : "PriceOut";

                // Sales keep positive quantities; any other type, such as a return, is negated so
                // its sums reduce the totals.
                var sign = oper == MIOperation.Sale ? 1 : -1;

                op.baseOperation.LoadOperationFromDatabase((Telbebex.Common.CommonModule.TOperType)oper, acct);

                doc.PartnerID = _prefix + op.baseOperation.PartnerID;

                doc.Number = _prefix + ((int)oper).ToString("00") + acct.ToString("000000");
                doc.Firm = _prefix + RegistrationFirm(dataRow);
                var date = (DateTime)dataRow["Date"];
                doc.Date = date.ToString("yyyy-MM-dd") + userRealTime.ToString("THH:mm:ss");
                doc.Comments = "ECR ID: " + ECRID;
                doc.Consignee = _prefix + GetMyPartnerID(op.baseOperation.PartnerID.ToString());
                doc.Contract = "";
                doc.ObjectID = _prefix + GetMyObjectID(op.baseOperation.ObjectID.ToString());
                doc.OutgoingOperationType = "11";
                doc.PartnerID = _prefix + GetMyPartnerID(op.baseOperation.PartnerID.ToString());
                doc.PriceType = "1";
                doc.Rate = "1";
                doc.DocType = MIOperation.PointOfSale;
                doc.Currency = _prefix + "1";
                doc.Contract = GetContract(doc.PartnerID, doc.Firm, oper, doc.Currency);

                foreach (DataRow item in GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations WHERE Acct = ? AND OperType = ?", dataRow["Acct"], dataRow["OperType"]).Tables[0].Rows)
                {
                    DocumentItem docItem = new DocumentItem();

                    docItem.Code = _prefix + GetMyGoodID(item["GoodID"].ToString());
                    docItem.CustomDeclaration = "";
                    docItem.Price = (Convert.ToDouble(item[type].ToString())).ToString("0.0000");
                    docItem.PriceIn = (Convert.ToDouble(item["PriceIn"].ToString())).ToString("0.0000");
                    docItem.PriceOut = (Convert.ToDouble(item["PriceOut"].ToString())).ToString("0.0000");
                    // Example: a return of 2 units becomes "-2.0000", and its Sum, SumIn and
                    // SumOut turn negative too.
                    docItem.Qtty = (Convert.ToDouble(item["Quantity"].ToString()) * sign).ToString("0.0000");
                    docItem.Sum = (Convert.ToDouble(docItem.Price) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                    docItem.SumIn = (Convert.ToDouble(docItem.PriceIn) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                    docItem.SumOut = (Convert.ToDouble(docItem.PriceOut) * Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                    docItem.VAT = GoodVAT(item["GoodID"].ToString());
                    // VAT amounts use the absolute quantity, so they stay positive even for
                    // negated lines.
                    docItem.VATIn = (Convert.ToDouble(item["VATIn"].ToString()) * Math.Abs(Convert.ToDouble(docItem.Qtty))).ToString("0.0000");
                    docItem.VATOut = (Convert.ToDouble(item["VATOut"].ToString()) * Math.Abs(Convert.ToDouble(docItem.Qtty))).ToString("0.0000");

                    // Unlike DataProcessing, lines here merge on goods code and the three prices
                    // only; VAT and source document are not compared.
                    var docItem2 = doc.Items.Find(doi => doi.Code.Equals(docItem.Code) && doi.Price.Equals(docItem.Price) && doi.PriceIn.Equals(docItem.PriceIn) && doi.PriceOut.Equals(docItem.PriceOut));
                    if (!string.IsNullOrEmpty(docItem2.Code))
                    {
                        doc.Items.Remove(docItem2);

                        docItem2.Qtty = (Convert.ToDouble(docItem2.Qtty) + Convert.ToDouble(docItem.Qtty)).ToString("0.0000");
                        docItem2.Sum = (Convert.ToDouble(docItem2.Sum) + Convert.ToDouble(docItem.Sum)).ToString("0.0000");
                        docItem2.SumIn = (Convert.ToDouble(docItem2.SumIn) + Convert.ToDouble(docItem.SumIn)).ToString("0.0000");
                        docItem2.SumOut = (Convert.ToDouble(docItem2.SumOut) + Convert.ToDouble(docItem.SumOut)).ToString("0.0000");
                        docItem2.VATIn = (Convert.ToDouble(docItem2.VATIn) + Convert.ToDouble(docItem.VATIn)).ToString("0.0000");
                        docItem2.VATOut = (Convert.ToDouble(docItem2.VATOut) + Convert.ToDouble(docItem.VATOut)).ToString("0.0000");
                        // Prices are recomputed only when the merged quantity is not zero. For
                        // example a sale of 2 and a return of 2 leave quantity 0 and sum 0, and
                        // the previous prices stay.
                        if (Convert.ToDouble(docItem2.Qtty) != 0.0)
                        {
                            docItem2.Price = (Convert.ToDouble(docItem2.Sum) / Convert.ToDouble(docItem2.Qtty)).ToString("0.0000");
                            docItem2.PriceIn = (Convert.ToDouble(docItem2.SumIn) / Convert.ToDouble(docItem2.Qtty)).ToString("0.0000");
                            docItem2.PriceOut = (Convert.ToDouble(docItem2.SumOut) / Convert.ToDouble(docItem2.Qtty)).ToString("0.0000");
                        }

                        doc.Items.Add(docItem2);
                    }
                    else
                    {
                        doc.Items.Add(docItem);
                    }

                    docSum += Convert.ToDouble(docItem.Sum);
                    docSumIn += Convert.ToDouble(docItem.SumIn);
                    docSumOut += Convert.ToDouble(docItem.SumOut);

                    Application.DoEvents();
                }

                // Totals accumulate across all rows, so after the last row they cover the whole
                // set.
                doc.Sum = docSum.ToString("0.0000");
                doc.SumIn = docSumIn.ToString("0.0000");
                doc.SumOut = docSumOut.ToString("0.0000");
            }

            // Nothing is written when no row contributed any lines.
            if (doc.Items.Count > 0)
            {
                WriteDocument(doc);
            }
        }
    }
}

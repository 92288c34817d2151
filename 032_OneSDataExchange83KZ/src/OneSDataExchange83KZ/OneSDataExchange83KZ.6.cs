/*
 * For each row of the incoming set's first table, reads the matching invoice header from the
 * documents table and builds a Document of type ComplexInvoicePurchase whose codes all carry
 * _prefix. The operations tied to the invoice number are first passed to DataProcessing. Each
 * operation then becomes a header line followed by its goods lines, and repeated goods are merged
 * into one line. Line sums add up into the document totals, lines are sorted by BaseDocument, and
 * the result goes to WriteDocument; invoices whose partner code is not in DictPartners are
 * skipped.
 */
using System;
using System.Data;
using System.Net.Sockets;
using System.Collections.Generic;

using JalreTia;

using Ionic.Zip;

namespace OneSDataExchange83KZ
{
    public partial class OneSDataExchange83KZ : DeviceServer
    {
        // Запис документи -----------------
        private void DataProcessingReceivedInvoices(DataSet ds)
        {
            foreach (DataRow drDoc in ds.Tables[0].Rows)
            {
                // Running totals for this invoice only; they collect every goods line as it is
                // read, before any merging.
                double totalSum = 0d;
                double totalSumIn = 0d;
                double totalSumOut = 0d;

                // Rows[0] takes the first documents row with this number; the header fields below
                // come from it, while the number and object ID come from the incoming row.
                DataRow drInvoice = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE InvoiceNumber = ?", new object[] { drDoc["InvoiceNumber"] }).Tables[0].Rows[0];
                string invoiceNumber = drDoc["InvoiceNumber"].ToString();

                Document doc = new Document();
                doc.Items = new List<DocumentItem>();

                // The number is padded to ten digits, e.g. 1234 gives _prefix + "0000001234".
                doc.Number = _prefix + System.Convert.ToInt64(drDoc["InvoiceNumber"]).ToString("0000000000");
                doc.Firm = _prefix + RegistrationFirm(drDoc);
                doc.Date = System.Convert.ToDateTime(drInvoice["InvoiceDate"]).ToString("yyyy-MM-ddT00:00:00");
                doc.Comments = drInvoice["Description"].ToString();
                doc.Consignee = _prefix + "1";
                // Two-digit OperType plus six-digit Acct, e.g. OperType 1 and Acct 42 give _prefix
                // + "01000042", the same pattern used for the operation header lines below.
                doc.BaseDocument = _prefix + System.Convert.ToInt32(drInvoice["OperType"]).ToString("00") + System.Convert.ToInt32(drInvoice["Acct"]).ToString("000000");
                doc.ObjectID = _prefix + GetMyObjectID(drDoc["ObjectID"].ToString());

                // The partner is taken from the operations with the invoice's Acct and OperType;
                // ExecuteScalar keeps only the first value returned.
                object partnerID = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT DISTINCT PartnerID FROM Operations WHERE Acct = ? AND OperType = ?", new object[] { System.Convert.ToInt32(drInvoice["Acct"]), System.Convert.ToInt32(drInvoice["OperType"]) });
                doc.PartnerID = _prefix + GetMyPartnerID(partnerID.ToString());

                doc.PriceType = "1";
                doc.DocType = MIOperation.ComplexInvoicePurchase;
                doc.Currency = _prefix + "1";

                // If the DictPartners lookup for the partner code throws, the catch drops this
                // invoice without writing anything.
                try
                {
                    string partner = DictPartners[doc.PartnerID];
                }
                catch
                {
                    continue;
                }

                doc.Contract = GetContract(doc.PartnerID, doc.Firm, doc.DocType, doc.Currency);

                // The incoming invoice number and date repeat the document's own values.
                doc.IncomingInvoiceNumber = doc.Number;
                doc.IncomingInvoivceDate = doc.Date;

                // Ordered by OperType then Acct, so header lines are added in that order before
                // the final sort.
                DataSet dsOperations = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT o.Acct, o.OperType, UserID, o.Date, o.PartnerID, ObjectID FROM operations o join documents d on d.acct = o.acct and d.opertype = o.opertype WHERE d.InvoiceNumber = ? ORDER BY o.OperType ASC, o.Acct ASC", new object[] { invoiceNumber });
                dsOperations.Tables[0].TableName = "operations";
                DataProcessing(dsOperations);

                foreach (DataRow drOper in dsOperations.Tables[0].Rows)
                {
                    // Each operation gets a header line whose Code and BaseDocument are its
                    // operation code, with no quantity or sums.
                    DocumentItem rowHeader = new DocumentItem();
                    rowHeader.Code = _prefix + System.Convert.ToInt32(drOper["OperType"]).ToString("00") + System.Convert.ToInt32(drOper["Acct"]).ToString("000000");
                    rowHeader.BaseDocument = rowHeader.Code;
                    doc.Items.Add(rowHeader);

                    DataTable dtItems = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut,SrcDocID FROM operations a WHERE OperType = ? AND Acct = ?", new object[] { System.Convert.ToInt32(drOper["OperType"]), System.Convert.ToInt32(drOper["Acct"]) }).Tables[0];

                    foreach (DataRow row in dtItems.Rows)
                    {
                        DocumentItem item = new DocumentItem();
                        // All goods lines share this constant BaseDocument, which keeps them apart
                        // from header lines when sorting.
                        item.BaseDocument = "9999999999999";
                        item.SourceDocId = row["SrcDocID"].ToString();
                        item.Code = _prefix + GetMyGoodID(row["GoodID"].ToString());
                        item.CustomDeclaration = "";
                        item.Price = System.Convert.ToDouble(row["PriceIn"].ToString()).ToString("0.0000");
                        item.PriceIn = System.Convert.ToDouble(row["PriceIn"].ToString()).ToString("0.0000");
                        item.PriceOut = System.Convert.ToDouble(row["PriceOut"].ToString()).ToString("0.0000");
                        item.Qtty = System.Convert.ToDouble(row["Quantity"].ToString()).ToString("0.0000");
                        item.Sum = (System.Convert.ToDouble(item.Price) * System.Convert.ToDouble(item.Qtty)).ToString("0.0000");
                        item.SumIn = (System.Convert.ToDouble(item.PriceIn) * System.Convert.ToDouble(item.Qtty)).ToString("0.0000");
                        item.SumOut = (System.Convert.ToDouble(item.PriceOut) * System.Convert.ToDouble(item.Qtty)).ToString("0.0000");
                        item.VAT = GoodVAT(row["GoodID"].ToString());
                        // VATIn and VATOut from the row are per unit and are multiplied by
                        // quantity here, while VAT comes from GoodVAT for the good.
                        item.VATIn = (System.Convert.ToDouble(row["VATIn"].ToString()) * System.Convert.ToDouble(item.Qtty)).ToString("0.0000");
                        item.VATOut = (System.Convert.ToDouble(row["VATOut"].ToString()) * System.Convert.ToDouble(item.Qtty)).ToString("0.0000");

                        string itemCode = item.Code;
                        // The search covers every line already in the document, including header
                        // lines and goods from earlier operations, so the same good across several
                        // operations of this invoice merges into one line.
                        DocumentItem existing = doc.Items.Find(delegate(DocumentItem x) { return x.Code.Equals(itemCode); });

                        // A match is recognized by a non-empty Code on the value Find returns.
                        if (!string.IsNullOrEmpty(existing.Code))
                        {
                            // The matched line is removed and re-added after updating, so it moves
                            // to the end of the list; the sort below sets the final order.
                            doc.Items.Remove(existing);
                            existing.Qtty = (System.Convert.ToDouble(existing.Qtty) + System.Convert.ToDouble(item.Qtty)).ToString("0.0000");
                            existing.Sum = (System.Convert.ToDouble(existing.Sum) + System.Convert.ToDouble(item.Sum)).ToString("0.0000");
                            existing.SumIn = (System.Convert.ToDouble(existing.SumIn) + System.Convert.ToDouble(item.SumIn)).ToString("0.0000");
                            existing.SumOut = (System.Convert.ToDouble(existing.SumOut) + System.Convert.ToDouble(item.SumOut)).ToString("0.0000");
                            existing.VATIn = (System.Convert.ToDouble(existing.VATIn) + System.Convert.ToDouble(item.VATIn)).ToString("0.0000");
                            existing.VATOut = (System.Convert.ToDouble(existing.VATOut) + System.Convert.ToDouble(item.VATOut)).ToString("0.0000");
                            // Prices are recomputed as weighted averages from the merged sums,
                            // e.g. 2 at 10.0000 plus 3 at 15.0000 give quantity 5, sum 65.0000 and
                            // price 13.0000.
                            existing.Price = (System.Convert.ToDouble(existing.Sum) / System.Convert.ToDouble(existing.Qtty)).ToString("0.0000");
                            existing.PriceIn = (System.Convert.ToDouble(existing.SumIn) / System.Convert.ToDouble(existing.Qtty)).ToString("0.0000");
                            existing.PriceOut = (System.Convert.ToDouble(existing.SumOut) / System.Convert.ToDouble(existing.Qtty)).ToString("0.0000");
                            doc.Items.Add(existing);
                        }
                        else
                        {
                            doc.Items.Add(item);
                        }

                        // The totals use the new line's own sums rather than the merged line's, so
                        // each goods line is counted once.
                        totalSum += System.Convert.ToDouble(item.Sum);
                        totalSumIn += System.Convert.ToDouble(item.SumIn);
                        totalSumOut += System.Convert.ToDouble(item.SumOut);
                    }
                }

                doc.Sum = Math.Round(totalSum, 4).ToString("0.0000");
                doc.SumIn = Math.Round(totalSumIn, 4).ToString("0.0000");
                doc.SumOut = Math.Round(totalSumOut, 4).ToString("0.0000");

                // List.Sort is not stable, so goods lines, which share one key, can come out in
                // any order among themselves, while header lines are ordered by their operation
                // codes.
                doc.Items.Sort(delegate(DocumentItem item0, DocumentItem item1) { return item0.BaseDocument.CompareTo(item1.BaseDocument); });

                // Header lines count here, so any invoice with at least one operation is written
                // even when it has no goods lines.
                if (doc.Items.Count > 0)
                {
                    WriteDocument(doc);
                }
            }
        }
    }
}

/*
 * Converts sale documents from the warehouse database into an XML e-invoice, and reads such XML
 * back to create order operations. For export, FillOperation loads one stored sale into the nested
 * _Invoice object tree. Export then walks that tree by reflection and writes each field as an
 * element. For import, LoadXML and Import copy matching XML elements into a fresh _Invoice, and
 * CreateOperation turns an "ORD" document into a saved order. Both directions share the Invoice
 * tree, the global partner and goods lookups (whose current record moves with each Find), and a
 * naming rule: a type name starting with "_" marks a complex node, and one starting with "__"
 * marks a list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

using System.Data;
using System.Windows.Forms;
using Telbebex.Data;
using Telbebex.Common;
using CommonModule = Telbebex.Common.CommonModule;
using Telbebex.Nomenclatures;

using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using System.Xml;
using System.Reflection;
using System.ComponentModel;
using System.IO;

namespace ImportExportEDIeFactura
{
    /// <summary>
    /// One instance describes one document. Invoice holds the data, and mainOperationType and
    /// mainDocType choose which fill, write or create routine runs.
    /// </summary>
    public class EDIDocument
    {
        /// <summary>
        /// This constructor leaves Invoice and mainDocType null, so Import (which allocates
        /// Invoice) must run before anything that reads them.
        /// </summary>
        public EDIDocument()
        {
            // Both VAT flags are captured once from the global configuration, so a configuration
            // change has no effect on an instance that already exists.
            IsVATRegistered = GlobalData.WHPro.config.VATRegistration;
            IsVATIncluded = GlobalData.WHPro.config.VATPrice;
            // DefaultCurrency is static, so every new instance overwrites the value for all
            // instances.
            DefaultCurrency = Currency();
        }

        /// <summary>
        /// This is the export-side constructor: DocType becomes mainDocType (the output file name
        /// prefix), and an empty _Invoice is allocated for FillOperation to populate.
        /// </summary>
        public EDIDocument(string DocType)
        {
            mainDocType = DocType;
            IsVATRegistered = GlobalData.WHPro.config.VATRegistration;
            IsVATIncluded = GlobalData.WHPro.config.VATPrice;
            DefaultCurrency = Currency();
            Invoice = new _Invoice();
        }

        #region Public Fields

        /// <summary>
        /// This is "ORD", "INV" and so on. After Import it holds the XML InvoiceTypeCode, which
        /// CreateOperation switches on; WriteDocumentToXml uses it as the file name prefix.
        /// </summary>
        public string mainDocType;
        /// <summary>
        /// Selects the fill routine in FillOperation and the write routine in WriteDocumentToXml.
        /// Import sets it from the type code; values outside the four handled cases make both
        /// switches do nothing.
        /// </summary>
        public MIOperation mainOperationType;
        /// <summary>
        /// FillInvoice overwrites this with the document's InvoiceNumber, and WriteDocumentToXml
        /// appends it to the output file name.
        /// </summary>
        public long mainOperationNumber;
        /// <summary>
        /// ID of the row in the documents table that FillInvoice reads. It must be set before
        /// FillOperation; an ID with no row leaves Invoice unfilled.
        /// </summary>
        public int mainDocumentID;
        
        #endregion

        #region Private Fields

        /// <summary>
        /// Created fresh in each WriteDocumentToXml call and closed at its end; WriteObjToXML
        /// writes through it, so WriteObjToXML is only valid during an export.
        /// </summary>
        private XmlWriter xmlWriter;

        /// <summary>
        /// Holds the order built by the most recent CreateOrder call.
        /// </summary>
        private OrderOperation _orderOperation;
        private SaleOperation _saleOperation;
        private WarehouseProOperation _operation;
        private string matchString;
        /// <summary>
        /// Path of the XML file passed to LoadXML; CreateOrder copies this exact file into
        /// XmlDatabaseFolder, so LoadXML must come before CreateOperation.
        /// </summary>
        private string processingFile;

        /// <summary>
        /// Archive folder for imported order files. CreateOrder copies the source file here and
        /// refuses any target path that resolves outside it.
        /// </summary>
        public string XmlDatabaseFolder;
        /// <summary>
        /// When true, stored PriceOut includes VAT, and FillInvoice subtracts VATOut to get net
        /// prices.
        /// </summary>
        private bool IsVATIncluded;
        private bool IsVATRegistered;

        /// <summary>
        /// Full path of the file produced by the most recent WriteDocumentToXml call.
        /// </summary>
        public string XmlFileName;
        public string FolderToWrite;

        public static string DefaultCurrency;

        #endregion

        #region Export

        /// <summary>
        /// Thin entry point; the folder must exist, because WriteDocumentToXml creates the file
        /// directly inside it.
        /// </summary>
        public void Export(string FolderToWrite)
        {
            WriteDocumentToXml(FolderToWrite); ;
        }

        #region Fill operations with xml data

        /// <summary>
        /// Dispatches on mainOperationType. Only the Sale case (FillInvoice) populates Invoice;
        /// mainDocumentID must already point at a documents row.
        /// </summary>
        public void FillOperation()
        {
            switch (mainOperationType)
            {
                case MIOperation.Order: FillOrder(); break;
                case MIOperation.Sale: FillInvoice(); break;
                case MIOperation.DespatchAdvice: FillDespatchAdvice(); break;
                case MIOperation.ReceivingAdvice: FillReceivingAdvice(); break;
            }
        }

        private void FillOrder()
        {
        }

        /// <summary>
        /// Builds the full invoice for document mainDocumentID in this order: header, payment due
        /// date, delivery party, recipient party, biller from the default registration, payment
        /// data, then one line per goods row with running VAT and gross totals. The order matters
        /// because partners.Find moves a shared cursor: delivery reads the sale's partner before
        /// the recipient lookup may switch to another partner.
        /// </summary>
        private void FillInvoice()
        {
            //-------------------MAIN PART--------------------------
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE ID = " + mainDocumentID, "documents");
            // No matching document leaves Invoice empty, and nothing is reported to the caller.
            if (ds.Tables[0].Rows.Count == 0) return;

            DataRow dr = ds.Tables[0].Rows[0];

            // OperType and Acct together key the goods rows read further down, and Acct also keys
            // the payment queries.
            int OperType = Convert.ToInt32(dr["OperType"]);
            int Account = Convert.ToInt32(dr["Acct"]);
            mainOperationNumber = Convert.ToInt64(dr["InvoiceNumber"]);

            // The sale operation is loaded by account only to obtain its partner ID and document
            // date; it is cleared at the end of the method.
            WarehouseProOperation saleOperation = new SaleOperation(GlobalData.WHPro);
            saleOperation.baseOperation.LoadOperationFromDatabase(CommonModule.TOperType.Sale, Account);


            // Dates are normalised to yyyy-MM-dd, and the type and origin codes are fixed, so this
            // path always produces an original invoice of type INV.
            Invoice.InvoiceHeader.InvoiceNumber = dr["InvoiceNumber"].ToString();
            Invoice.InvoiceHeader.InvoiceDate = DateTime.Parse(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
            Invoice.InvoiceHeader.InvoiceTypeCode = "INV";
            Invoice.InvoiceHeader.InvoiceTypeText = "ФАКТУРА";
            Invoice.InvoiceHeader.InvoiceOriginCode = "ORIG";
            Invoice.InvoiceHeader.InvoiceOriginText = "ОРГИНАЛ";
            Invoice.InvoiceHeader.TaxPointDate = DateTime.Parse(dr["TaxDate"].ToString()).ToString("yyyy-MM-dd");
            Invoice.InvoiceHeader.InvoiceCreatedBy = dr["Provider"].ToString();

            // The due date comes from the latest payments row with Mode -1 for this account. With
            // no such row, ExecuteScalar yields null, ToString throws, and the catch falls back to
            // the tax point date.
            try
            {
                Invoice.PaymentConditions.DueDate = DateTime.Parse(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 EndDate FROM payments WHERE Mode = -1 AND Acct = ? AND OperType = ? ORDER BY ID DESC", new object[] { Account, (int)CommonModule.TOperType.Sale }).ToString()).ToString("yyyy-MM-dd");
            }
            catch (Exception)
            {
                Invoice.PaymentConditions.DueDate = DateTime.Parse(dr["TaxDate"].ToString()).ToString("yyyy-MM-dd");
            }

            // The delivery block describes the partner attached to the sale itself.
            GlobalData.WHPro.partners.Find(saleOperation.baseOperation.PartnerID);
            Invoice.Delivery.Date = saleOperation.DocDate.ToString("yyyy-MM-dd");
            Invoice.Delivery.Address.Name = GlobalData.WHPro.partners.Partner.Company;
            Invoice.Delivery.Address.Phone = GlobalData.WHPro.partners.Partner.Phone;
            Invoice.Delivery.Address.Street = GlobalData.WHPro.partners.Partner.Address;
            Invoice.Delivery.Address.Email = GlobalData.WHPro.partners.Partner.email;
            Invoice.Delivery.Address.Fax = GlobalData.WHPro.partners.Partner.Fax;
            Invoice.Delivery.Address.Contact = GlobalData.WHPro.partners.Partner.MOL;

            // Records the sale partner's code as an EDI entry scoped to the Delivery party.
            Invoice.Custom.EDI.Add(new _Description{ID="Delivery", Value=GlobalData.WHPro.partners.Partner.Code, Party="Delivery"});
            // City is stored as "Town;ZIP;Country". Missing parts throw on indexing, and the catch
            // keeps whatever was already assigned: for "Sofia;1000", Town and ZIP are set and
            // Country keeps its " " default.
            try
            {
                Invoice.Delivery.Address.Town = GlobalData.WHPro.partners.Partner.City.Split(';')[0];
                Invoice.Delivery.Address.ZIP = GlobalData.WHPro.partners.Partner.City.Split(';')[1];
                Invoice.Delivery.Address.Country = GlobalData.WHPro.partners.Partner.City.Split(';')[2];
            }
            catch { }

            // If the sale partner has a card number, the partner whose Code equals that number
            // becomes the invoice recipient. GetPartnerID returns 1 when nothing matches, and the
            // > 1 test then keeps the sale partner.
            if (!string.IsNullOrEmpty(GlobalData.WHPro.partners.Partner.CardNumber))
            {
                long partnerID = GetPartnerID(GlobalData.WHPro.partners.Partner.CardNumber);
                if (partnerID > 1)
                    GlobalData.WHPro.partners.Find(partnerID);
            }

            // Recipient fields read whichever partner the cursor now points at, which may differ
            // from the delivery partner.
            Invoice.Recipient.VATIdentificationNumber = GlobalData.WHPro.partners.Partner.TaxNo;
            Invoice.Recipient.IdentificationNumber = GlobalData.WHPro.partners.Partner.Bulstat;
            Invoice.Recipient.BillersRecipientID = GlobalData.WHPro.partners.Partner.Code;
            Invoice.Recipient.Address.Name = GlobalData.WHPro.partners.Partner.Company;
            Invoice.Recipient.Address.Phone = GlobalData.WHPro.partners.Partner.Phone;
            Invoice.Recipient.Address.Street = GlobalData.WHPro.partners.Partner.Address;
            Invoice.Recipient.Address.Email = GlobalData.WHPro.partners.Partner.email;
            Invoice.Recipient.Address.Fax = GlobalData.WHPro.partners.Partner.Fax;
            Invoice.Recipient.Address.Contact = GlobalData.WHPro.partners.Partner.MOL;
            try
            {
                Invoice.Recipient.Address.Town = GlobalData.WHPro.partners.Partner.City.Split(';')[0];
                Invoice.Recipient.Address.ZIP = GlobalData.WHPro.partners.Partner.City.Split(';')[1];
                Invoice.Recipient.Address.Country = GlobalData.WHPro.partners.Partner.City.Split(';')[2];
            }
            catch { }

            // The registration row flagged IsDefault = -1 supplies the biller. Without one the
            // method returns here, so neither payment data nor goods lines are filled.
            DataSet dsRegistration = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Code,Company,MOL,City,Address,Phone,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATAcct,UserID,UserRealTime,IsDefault,Deleted,Note1,Note2 FROM registration WHERE IsDefault = -1", "registration");
            if (dsRegistration.Tables[0].Rows.Count == 0) return;
            DataRow drRegistration = dsRegistration.Tables[0].Rows[0];

            // The biller's Code is written both as RecipientsBillerID and as a BuyersSupplierID
            // EDI entry; CreateOrder later uses RecipientsBillerID to find the partner.
            Invoice.Biller.VATIdentificationNumber = drRegistration["TaxNo"].ToString();
            Invoice.Biller.IdentificationNumber = drRegistration["Bulstat"].ToString();
            Invoice.Biller.RecipientsBillerID = drRegistration["Code"].ToString();
            // This entry sets no Party. The writer leaves out null fields, so its Party element is
            // omitted from the output.
            Invoice.Custom.EDI.Add(new _Description { ID="BuyersSupplierID", Value= Invoice.Biller.RecipientsBillerID });
            Invoice.Biller.Address.Name = drRegistration["Company"].ToString();
            Invoice.Biller.Address.Street = drRegistration["Address"].ToString();
            Invoice.Biller.Address.Phone = drRegistration["Phone"].ToString();
            Invoice.Biller.Address.Fax = drRegistration["Fax"].ToString();
            Invoice.Biller.Address.Email = drRegistration["eMail"].ToString();
            Invoice.Biller.Address.Contact = drRegistration["MOL"].ToString();
            try
            {
                Invoice.Biller.Address.Town = drRegistration["City"].ToString().Split(';')[0];
                Invoice.Biller.Address.ZIP = drRegistration["City"].ToString().Split(';')[1];
                Invoice.Biller.Address.Country = drRegistration["City"].ToString().Split(';')[2];
            }
            catch { }
            // Assigns the same _Address instance rather than a copy, so Supplier always serialises
            // identically to Biller, and a change to one shows in both.
            Invoice.Supplier.Address = Invoice.Biller.Address;

            // Takes the payment type name of the latest Mode -1 payment for this sale.
            // Convert.ToString turns a missing row into an empty string, which the writer then
            // omits.
            Invoice.PaymentMethod.Comment = Convert.ToString(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 paymenttypes.Name FROM payments, paymenttypes WHERE payments.Type = paymenttypes.ID AND payments.Mode = -1 AND payments.Acct = ? AND payments.OperType = ? ORDER BY payments.ID DESC", new object[] { Account, (int)CommonModule.TOperType.Sale }));
            Invoice.PaymentMethod.BeneficiaryAccount.BankName = drRegistration["BankName"].ToString();
            Invoice.PaymentMethod.BeneficiaryAccount.BIC = drRegistration["BankCode"].ToString();
            Invoice.PaymentMethod.BeneficiaryAccount.Currency = "BGN";
            Invoice.PaymentMethod.BeneficiaryAccount.IBAN = drRegistration["BankAcct"].ToString();

            //------------------------GOODS PART----------------
            DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, Discount FROM operations a WHERE OperType = " + OperType + " AND Acct = " + Account, "operations").Tables[0];
            // Each operations row becomes one ListLineItem, numbered from 1 by the current list
            // size, and feeds three running totals: net amount, per-rate VAT buckets, and gross.
            foreach (DataRow row in dt.Rows)
            {
                _ListLineItem ListLine = new _ListLineItem();

                // Stays at 1, so multiplying UnitPrice by it leaves the rounded price unchanged.
                double quantity = 1;
                double vatams = 0;
                double acc = 0;
                GlobalData.WHPro.goods.Find(Convert.ToInt32(row["GoodID"]));

                double Discount = Convert.ToDouble(row["Discount"]);
                
                // A line's Number is the item count before the line is added, plus one.
                ListLine.Number = (Invoice.Details.ItemList.Count + 1).ToString();
                // The name is padded or cut to exactly 25 characters. The writer trims leaf
                // values, so the padding never appears in the XML; only the cut to 25 does.
                ListLine.Description = GlobalData.WHPro.goods.Good.DisplayName.PadRight(25, ' ').Substring(0,25);
                ListLine.CatalogueArticleNumber = GlobalData.WHPro.goods.Good.Code;

                ListLine.BarCode = GlobalData.WHPro.goods.Good.BarCode1;

                // VATOut is used as per-unit VAT. Example, VAT included: PriceOut 12.00, VATOut
                // 2.00, Qtty 3 gives UnitPrice "10.000", Amount "30.00", VATAmount "6.00", acc 30
                // and vatams 6, adding 36 to the gross total.
                if (IsVATIncluded==true)
                {
                    // The unit price is rounded to 3 decimals but the line Amount to 2. The totals
                    // use the unrounded acc and vatams, so sums of the printed lines may differ
                    // from the totals by a cent.
                    ListLine.UnitPrice =  (Math.Round(Convert.ToDouble(row["PriceOut"]) -  Convert.ToDouble(row["VATOut"]),3) * quantity).ToString("0.000");
                    ListLine.Amount = Math.Round((Convert.ToDouble(row["Quantity"])) * (Convert.ToDouble(Convert.ToDouble(row["PriceOut"]) - Convert.ToDouble(row["VATOut"]))),2).ToString("0.00");
                    ListLine.VATPercentage = (GlobalData.WHPro.goods.Good.VATValue * 100).ToString("0.00");
                    ListLine.VATAmount = (Math.Round(Convert.ToDouble(row["VATOut"]) * Convert.ToDouble(row["Quantity"]),2)).ToString("0.00");
                    vatams = Convert.ToDouble(row["VATOut"]) * Convert.ToDouble(row["Quantity"]);
                    acc = Convert.ToDouble(row["Quantity"]) * (Convert.ToDouble(Convert.ToDouble(row["PriceOut"])) - Convert.ToDouble(row["VATOut"]));
                }
                else
                {
                    // VAT is excluded: PriceOut is already net. PriceOut 10.00, VATOut 2.00, Qtty
                    // 3 gives Amount "30.00", with VAT still 6.00 added on top in the gross total.
                    ListLine.UnitPrice = (Math.Round(Convert.ToDouble(row["PriceOut"]),3) * quantity).ToString("0.000");
                    ListLine.Amount = Math.Round((Convert.ToDouble(row["Quantity"])) * (Convert.ToDouble(row["PriceOut"])),2).ToString("0.00");
                    ListLine.VATPercentage = (GlobalData.WHPro.goods.Good.VATValue * 100).ToString("0.00");
                    ListLine.VATAmount = (Math.Round(Convert.ToDouble(row["VATOut"]) * Convert.ToDouble(row["Quantity"]),2)).ToString("0.00");
                    vatams = Convert.ToDouble(row["VATOut"]) * Convert.ToDouble(row["Quantity"]);
                    acc = Convert.ToDouble(row["Quantity"]) * (Convert.ToDouble(Convert.ToDouble(row["PriceOut"])));
                }

                ListLine.Quantity = Convert.ToDouble(row["Quantity"]).ToString("0.000");
                // The partner test reads the current partner, which is the recipient. MQuantity is
                // the quantity divided by the goods Ratio, for example 24 / 6 gives "4.000".
                // CreateOrder multiplies Quantity by MQuantity when it reads this back.
                if (GlobalData.WHPro.partners.Partner.Type == CommonModule.PartnerType.Supplier)
                    if (GlobalData.WHPro.goods.Good.Ratio != 0)
                    {
                        ListLine.MQuantity = (Convert.ToDouble(row["Quantity"]) / GlobalData.WHPro.goods.Good.Ratio).ToString("0.000");
                    }

                Invoice.Details.ItemList.Add(ListLine);

                Invoice.Details.TotalVATExcludedAmount = (Convert.ToDouble(Invoice.Details.TotalVATExcludedAmount) + acc).ToString();

                // VAT is grouped by the formatted percentage string. The matching bucket is
                // removed, then re-added after its sums are updated, so a bucket moves to the end
                // of the list each time it is hit.
                _Item Item = Invoice.Tax.VAT.Find(delegate(_Item line) { return line.Percentage == ListLine.VATPercentage; });
                // Remove(null) simply returns false, so a rate with no bucket yet falls through to
                // creating a new _Item.
                Invoice.Tax.VAT.Remove(Item);
                if (Item == null) Item = new _Item();
                Item.Percentage = ListLine.VATPercentage;
                Item.Amount = (Convert.ToDouble(Item.Amount) + vatams).ToString();
                Item.TaxedAmount = (Convert.ToDouble(Item.TaxedAmount) + acc).ToString();
                Invoice.Tax.VAT.Add(Item);

                // Gross total accumulates the net plus VAT of every line: 36 for the example row
                // above.
                Invoice.TotalGrossAmount = (Convert.ToDouble(Invoice.TotalGrossAmount) + acc + vatams).ToString();
            }

            // Formatting to two decimals happens once after all rows, so rounding is applied to
            // the sums rather than to each addition.
            for (int i = 0; i < Invoice.Tax.VAT.Count; i++)
            {
                Invoice.Tax.VAT[i].Amount= Convert.ToDouble(Invoice.Tax.VAT[i].Amount).ToString("0.00");
                Invoice.Tax.VAT[i].TaxedAmount = Convert.ToDouble(Invoice.Tax.VAT[i].TaxedAmount).ToString("0.00");
            }
            Invoice.TotalGrossAmount = Convert.ToDouble(Invoice.TotalGrossAmount).ToString("0.00");
            Invoice.Details.TotalVATExcludedAmount=Convert.ToDouble(Invoice.Details.TotalVATExcludedAmount).ToString("0.00");
            saleOperation.Clear();


        }

        private void FillDespatchAdvice()
        {
        }

        private void FillReceivingAdvice()
        {
        }

        /// <summary>
        /// Returns the Code of the default registration row; it expects such a row to exist, since
        /// Rows[0] is read unconditionally.
        /// </summary>
        private string RegistrationFirm()
        {
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS Wanted FROM registration WHERE IsDefault = -1", "registration");
            return ds.Tables[0].Rows[0]["Wanted"].ToString();            
        }
        #endregion

        #endregion
        private Type[] types;
        /// <summary>
        /// The shared data tree: FillInvoice and ParseNode write into it, and WriteObjToXML reads
        /// it.
        /// </summary>
        public _Invoice Invoice;
        /// <summary>
        /// Wraps the same writer as xmlWriter; it is recreated for each export.
        /// </summary>
        private xmlObj _xmlObj;
        #region Import Methods

        /// <summary>
        /// Reads the application's default currency from the Currency nomenclature; the
        /// constructors store it in the static DefaultCurrency.
        /// </summary>
        string Currency()
        {
            return Telbebex.Nomenclatures.Currency.DefaultCurrency.Currency; 
        }

        

        #region Create Documents From Xml Data

        /// <summary>
        /// Acts only when mainDocType is "ORD", as set by Import from InvoiceTypeCode; every other
        /// code creates nothing.
        /// </summary>
        public void CreateOperation()
        {
            switch (mainDocType)
            {
                case "ORD":
                    CreateOrder();
                    break;
            }
        }

        /// <summary>
        /// Builds and saves an order from the imported Invoice: resolve the partner, resolve the
        /// object, reject duplicates and unsafe paths, add one line per item, archive the source
        /// file, then save. Each failed lookup returns silently.
        /// </summary>
        private void CreateOrder()
        {
            //Check for alternative BillerId
            long ReceipentID = GetAlternativePartnerID(Invoice.Biller.RecipientsBillerID, Invoice.Biller.RecipientsBillerID);
            // GetAlternativePartnerID receives RecipientsBillerID as both code and card number, so
            // it matches only a partner whose Code and CardNumber both equal that value; otherwise
            // the partner is looked up by Code alone.
            if (ReceipentID > 1)
            {
                if (GlobalData.WHPro.partners.Find(ReceipentID) != INomenclature.SearchResultsType.Success) return;
            }
            else
            {
                if (GlobalData.WHPro.partners.Find(GetPartnerID(Invoice.Biller.RecipientsBillerID)) != INomenclature.SearchResultsType.Success) return;
            }

            // The object is chosen by the code in Recipient.BillersRecipientID; if Find does not
            // succeed, no order is created.
            if (GlobalData.WHPro.objects.Find(GetObjectID(Invoice.Recipient.BillersRecipientID)) != INomenclature.SearchResultsType.Success) return;
            // The partner ID is zero-padded to four digits: partner 42 and invoice number "1234"
            // give "ORDER00421234". This string is both the archive file name and the order's
            // DocNote.
            string fileName = "ORDER" + (GlobalData.WHPro.partners.Partner.ID).ToString("0000") + Invoice.InvoiceHeader.InvoiceNumber;
            // Duplicate guard: an existing order operation whose Note equals this name means the
            // file was already imported.
            if (OrderExist(fileName)) return;
            string targetFile = XmlDatabaseFolder + "\\" + fileName + ".xml";
            // InvoiceNumber comes from the imported XML, so the combined path is resolved and must
            // stay under XmlDatabaseFolder before any file is written.
            if (!IsInsideFolder(XmlDatabaseFolder + "\\", targetFile)) return;
            _orderOperation = new OrderOperation(GlobalData.WHPro);
            _orderOperation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
            // The delivery date takes precedence; the invoice date is used only when Delivery.Date
            // is null or empty. Either must be parseable, or DateTime.Parse throws.
            _orderOperation.baseOperation.DocDate = DateTime.Parse(!string.IsNullOrEmpty(Invoice.Delivery.Date) ? Invoice.Delivery.Date : Invoice.InvoiceHeader.InvoiceDate);
            _orderOperation.baseOperation.DocNote = fileName;

            foreach (_ListLineItem item in Invoice.Details.ItemList)
            {
                // An empty or unknown barcode makes GetGoodID return 1, so the line is added
                // against goods ID 1.
                int goodID = GetGoodID(item.BarCode);
                GlobalData.WHPro.goods.Find(goodID);
                // MQuantity, when present, multiplies Quantity: Quantity 4 and MQuantity 6 order
                // 24 units.
                double quantity= !string.IsNullOrEmpty(item.MQuantity)? Convert.ToDouble(item.Quantity) * Convert.ToDouble(item.MQuantity) : Convert.ToDouble(item.Quantity);
                _orderOperation.AddByID(goodID, quantity);
            }
            // The source file is copied, overwriting any existing copy, before Save runs, so the
            // copy exists even when Save fails.
            System.IO.File.Copy(processingFile, targetFile,true);       
            // On a failed save, only the offending column name is shown when InvalidData carries
            // one; otherwise the failure passes without a message.
            if (!_orderOperation.Save())
            {
                if (_orderOperation.InvalidData.HasValue) MessageBox.Show(_orderOperation.InvalidData.Value.ColumnName);
            }
        }

        /// <summary>
        /// Both paths are made absolute, so relative segments such as ".." are resolved before the
        /// comparison.
        /// </summary>
        private static bool IsInsideFolder(string folder, string path)
        {
            string fullFolder = Path.GetFullPath(folder);
            string fullPath = Path.GetFullPath(path);
            // The caller appends a backslash to the folder, so "C:\db\" does not match a sibling
            // such as "C:\db2\x.xml". The comparison ignores case.
            return fullPath.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase);
        }

        private void CreateInvoice()
        {
        }

        private void CreateDespatchAdvice()
        {
        }

        private void CreateReceivingAdvice()
        {
        }

        /// <summary>
        /// Looks for an operation with OperType 19 whose Note equals id. CreateOrder stores the
        /// file name there, which makes this its duplicate check.
        /// </summary>
        private bool OrderExist(string id)
        {
            object acct = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note = ?", new object[] { id ?? "" });
            return acct != null;
        }

        /// <summary>
        /// Matches OperType 2 rows whose Note is "DespatchAdvice " followed by id.
        /// </summary>
        private bool SaleExist(string id)
        {
            object acct = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note = ?", new object[] { "DespatchAdvice " + id });
            return acct != null;
        }

        /// <summary>
        /// Returns 1 both for an empty barcode and for no match, so callers cannot tell those cases
        /// apart from a real goods ID of 1.
        /// </summary>
        private int GetGoodID(string parameter)
        {
            if (string.IsNullOrEmpty(parameter)) return 1;
            // Barcode1 and Barcode2 must match exactly, while Barcode3 only has to contain the
            // text, so a short value can match several goods; ExecuteScalar takes the first row
            // returned.
            object id = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT goods.ID as ID FROM goods WHERE Barcode1 = ? OR  Barcode2 = ? OR Barcode3 LIKE ?", new object[] { parameter ?? "", parameter ?? "", "%" + parameter + "%" });
            if (id == null || id is DBNull) return 1;
            return Convert.ToInt32(id);
        }

        /// <summary>
        /// Looks up a partner ID by its Code; not found returns 1. Callers test for a result
        /// greater than 1 to detect a real match.
        /// </summary>
        private long GetPartnerID(string parameter)
        {
            object id = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE Code = ?", new object[] { parameter ?? "" });
            if (id == null || id is DBNull) return 1;
            return Convert.ToInt32(id);
        }

        /// <summary>
        /// Both conditions must hold; either argument may be null and is then compared as an empty
        /// string.
        /// </summary>
        private long GetAlternativePartnerID(string code,string cardNumber)
        {
            object id = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE CardNumber = ? AND Code = ?", new object[] { cardNumber ?? "", code ?? "" });
            if (id == null || id is DBNull) return 1;
            return Convert.ToInt32(id);
        }

        /// <summary>
        /// Resolves an object ID by Code, with 1 as the not-found result.
        /// </summary>
        private long GetObjectID(string parameter)
        {
            object id = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM objects WHERE Code = ?", new object[] { parameter ?? "" });
            if (id == null || id is DBNull) return 1;
            return Convert.ToInt32(id);
        }

        /// <summary>
        /// Maps the listed local unit spellings to KGM or LTR. Anything else, including null, falls
        /// to the PCE default.
        /// </summary>
        private string GetUnifiedMeasure(string measure)
        {
            string res="PCE";
            switch (measure)
            {
                case "кг.":
                case "кг":
                    res = "KGM"; break;
                case "литър":
                case "л":
                case "л.":
                    res = "LTR"; break;
                default:
                    res = "PCE"; break;
            }
            return res;
        }
        #endregion
        #endregion

        #region Export Methods
        /// <summary>
        /// Creates the output file, serialises the Invoice tree for the current operation type,
        /// closes the writer, and then rewrites the file so the root Invoice tag carries namespace
        /// declarations.
        /// </summary>
        public void WriteDocumentToXml(string FolderToWrite)
        {
            XmlWriterSettings Xsettings = new XmlWriterSettings();
            Xsettings.Encoding = Encoding.UTF8;

            // The name is the doc type, a timestamp in the form _yyyy_MM_dd_HHmmss, an underscore,
            // then mainOperationNumber, so two exports of the same number within one second get
            // the same name.
            XmlFileName = Path.Combine(FolderToWrite, mainDocType + DateTime.Now.ToString("_yyyy_MM_dd_HHmmss") + "_" + mainOperationNumber + ".xml");

            // The writer targets the file directly; it must be closed before the file is read back
            // below.
            xmlWriter = XmlWriter.Create(XmlFileName);
            _xmlObj = new xmlObj(xmlWriter);

            // Only Sale has a writer that produces content; the other cases leave the file without
            // any elements.
            switch (mainOperationType)
            {
                case MIOperation.Order:
                    WriteOrder();
                    break;
                case MIOperation.Sale:
                    WriteInvoice();
                    break;
                case MIOperation.DespatchAdvice:
                    WriteDespatchAdvice();
                    break;
                case MIOperation.ReceivingAdvice:
                    WriteReceivingAdvice();
                    break;
            }
            // Flushing and closing release the file handle, which the ReadAllText and Delete that
            // follow depend on.
            if (xmlWriter != null)
            {
                xmlWriter.Flush();
                xmlWriter.Close();
            }

            // Replaces "<Invoice " (with its trailing space) by the same tag plus xmlns:xsi and
            // xmlns:ds declarations. InvoiceHeader is not affected because its tag has no space
            // after the name, and the root always has one because of its GeneratingSystem
            // attribute.
            string str = File.ReadAllText(XmlFileName, Encoding.UTF8);
            str = str.Replace("<Invoice ", "<Invoice xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:ds=\"http://www.w3.org/2000/09/xmldsig#\" ");            
            File.Delete(XmlFileName);
            File.WriteAllText(XmlFileName, str, Encoding.UTF8);

        }

        private void WriteOrder()
        {
        }

        private void WriteInvoice()
        {
            // Serialisation starts at the Invoice instance itself, so the first call takes the
            // "not a FieldInfo" path and writes the root element.
            WriteObjToXML(Invoice, this);
        }



        private void WriteDespatchAdvice()
        {
        }

        private void WriteReceivingAdvice()
        {
        }
        #endregion

        #region Common function



        /// <summary>
        /// Recursive writer. baseObject is either a FieldInfo reached by reflection or an actual
        /// object: the root, or an item inside a list. For a FieldInfo, the value is read from
        /// parentObject; for an object, the object itself is used. Complex types become elements
        /// named after the type with its underscores trimmed, lists become an element wrapping one
        /// child per item, and other fields become leaf elements.
        /// </summary>
        private void WriteObjToXML(object baseObject, object parentObject)
        {
            Type t;
            // Casting an ordinary object to FieldInfo throws, and that exception is how list items
            // and the root are told apart from fields.
            try
            {
                t = ((FieldInfo)baseObject).FieldType;
            }
            catch (Exception)
            {
                t = baseObject.GetType();
            }
                // Strings and other framework types fail this test and go to the leaf branch
                // below.
                if (IsMyType(t))
                {
                    try
                    {
                        // Each list type is named "__X" and produces an element "X": __ItemList
                        // gives ItemList, __VAT gives VAT, __EDI gives EDI.
                        if (IsMyTypeList(t))
                        {
                            xmlWriter.WriteStartElement(t.Name.Trim('_'));
                            if (t.Name.Trim('_').Trim('_') == "ItemList")
                            {
                                xmlWriter.WriteAttributeString("ListType", "structured");
                            }
                            try
                            {
                                // This resolves the field to its value on the parent. For a plain
                                // object the cast throws, the empty catch runs, and baseObject
                                // stays as it was.
                                baseObject = parentObject.GetType().GetField(((FieldInfo)baseObject).Name).GetValue(parentObject);
                            }
                            catch (Exception)
                            {
      
                            }

                            // Each item is passed as an object rather than a FieldInfo, so it is
                            // named by its own type: _ListLineItem items become ListLineItem
                            // elements, _Item items become Item, and _Description entries become
                            // Description.
                            foreach (object field in ((IList)baseObject))
                            {
                                object o = field;
                                // Pumps the Windows message loop between nodes so the UI keeps
                                // responding during a long export.
                                Application.DoEvents();
                                WriteObjToXML(o, baseObject);
                            }
                            xmlWriter.WriteEndElement();
                        }
                        else
                        {
                            if (t.Name.Trim('_') == "Invoice")
                            {
                                xmlWriter.WriteStartElement(t.Name.Trim('_'));
                                // The root records the application's company and product names
                                // plus the full name of the executing assembly.
                                xmlWriter.WriteAttributeString("GeneratingSystem", Application.CompanyName + " " + Application.ProductName + ", " + System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString());
                            }
                            else 
                            if(t.Name.Trim('_') == "PaymentMethod")
                            {
                                xmlWriter.WriteStartElement(t.Name.Trim('_'));
                                // Writes an xsi:type attribute in the XML Schema instance
                                // namespace, declaring PaymentMethod as a credit transfer.
                                xmlWriter.WriteAttributeString("xsi", "type", "http://www.w3.org/2001/XMLSchema-instance", "CreditTransferType");
                            }
                            else
                            if(t.Name.Trim('_').Trim('_') == "ItemList")
                            {
                                xmlWriter.WriteStartElement(t.Name.Trim('_'));
                                xmlWriter.WriteAttributeString("ListType", "structured");
                            }
                            else
                            {
                                xmlWriter.WriteStartElement(t.Name.Trim('_'));
                            }

                            try
                            {
                                baseObject = parentObject.GetType().GetField(((FieldInfo)baseObject).Name).GetValue(parentObject);
                            }
                            catch (Exception)
                            {
      
                            }


                            // Recursion passes each FieldInfo with the resolved object as parent,
                            // so nested fields read their values from the right instance.
                            foreach (var field in t.GetFields())
                            {
                                object o = field;
                                Application.DoEvents();
                                WriteObjToXML(o, baseObject);
                            }
                            

                            xmlWriter.WriteEndElement();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                    }
                }
                else
                {
                    try
                    {
                        // Leaf field. BarCode is renamed on output; other names pass through
                        // unchanged.
                        string name=((FieldInfo)baseObject).Name;
                        
                        // A null field makes ToString throw; the catch logs it and nothing is
                        // written, so null fields never appear in the output.
                        string value = ((FieldInfo)baseObject).GetValue(parentObject).ToString().Trim();
                        // Empty or whitespace-only values are skipped. This is why _Address
                        // defaults of " " produce no element.
                        if (string.IsNullOrEmpty(value)) return;
                        value = value.Trim();
                        if (name == "BarCode") name = "EAN.UCC";
                        Attribute attrib;
                        attrib = Attribute.GetCustomAttribute((FieldInfo)baseObject, typeof(DescriptionAttribute));
                        if (attrib != null)
                        {
                            // Fields marked ListElement are written as <ListElement Usage="field
                            // name" Type="category">value</ListElement>. A Description with any
                            // other text writes nothing at all.
                            if (((DescriptionAttribute)attrib).Description == "ListElement")
                            {
                                xmlWriter.WriteStartElement(((DescriptionAttribute)attrib).Description);
                                xmlWriter.WriteAttributeString("Usage", name);
                                attrib = Attribute.GetCustomAttribute((FieldInfo)baseObject, typeof(CategoryAttribute));
                                if (attrib != null)
                                    xmlWriter.WriteAttributeString("Type", ((CategoryAttribute)attrib).Category);
                                xmlWriter.WriteString(value);
                                xmlWriter.WriteEndElement();
                            }
                        }
                        else
                        {
                            // A DefaultValue on a field is written as a Currency attribute, so a
                            // BGN-tagged total becomes <TotalGrossAmount
                            // Currency="BGN">36.00</TotalGrossAmount>.
                            attrib= Attribute.GetCustomAttribute((FieldInfo)baseObject, typeof(DefaultValueAttribute));
                            if(attrib!=null)
                            {
                                xmlWriter.WriteStartElement(name);
                                xmlWriter.WriteAttributeString("Currency", ((DefaultValueAttribute)attrib).Value.ToString());
                                xmlWriter.WriteString(value);
                                xmlWriter.WriteEndElement();
                            }
                            else
                            {
                                xmlWriter.WriteElementString(name, value.Trim());
                                
                            }
                        }
                        // Flushing after each leaf keeps the file current if a later node throws.
                        xmlWriter.Flush();
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                    }
                }
        }

        /// <summary>
        /// The rule that decides between recursing into a node and writing a leaf; every type in
        /// the tree follows it.
        /// </summary>
        private bool IsMyType(Type type)
        {
            if (type.Name.Substring(0, 1) == "_")
                return true;
            else
                return false;
        }

        /// <summary>
        /// A "__" prefix marks a List-derived type. Any type passing this test also passes
        /// IsMyType.
        /// </summary>
        private bool IsMyTypeList(Type type)
        {
            if (type.Name.Substring(0, 2) == "__")
                return true;
            else
                return false;
        }

        #endregion

        #region Import From Xml Data

        /// <summary>
        /// Exceptions during load or import are logged, not rethrown, so a broken file leaves
        /// Invoice partly filled or unchanged and the caller is not told.
        /// </summary>
        public void LoadXML(string dataFile)
        {            
            processingFile = dataFile;
            XmlDocument doc = new XmlDocument();
            // With the resolver set to null, external DTDs and entities referenced by the file are
            // not fetched.
            doc.XmlResolver = null;
            try
            {
                doc.Load(dataFile);
                // Only top-level nodes whose name contains "Invoice" are imported; the XML
                // declaration and comments are skipped.
                foreach (XmlNode baseNode in doc.ChildNodes)
                {
                    if (baseNode.Name.Contains("Invoice")) Import(baseNode);
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            doc = null;
        }

        /// <summary>
        /// Always starts from a new _Invoice, so data from an earlier import is discarded.
        /// mainDocType is then replaced by the parsed InvoiceTypeCode.
        /// </summary>
        public void Import(XmlNode xmlNode)
        {
            mainDocType = xmlNode.Name;
            // Stores the nested type list on the instance.
            types = this.GetType().GetNestedTypes();

            Invoice = new _Invoice();

            ParseNode(Invoice, xmlNode);

            // Maps ORD to Order, INV to Sale, DTN to DespatchAdvice and CTN to ReceivingAdvice;
            // any other code leaves mainOperationType as it was.
            mainDocType = Invoice.InvoiceHeader.InvoiceTypeCode;
            switch (mainDocType)
            {
                case "ORD":
                    mainOperationType = MIOperation.Order;
                    break;
                case "INV":
                    mainOperationType = MIOperation.Sale;
                    break;
                case "DTN":
                    mainOperationType = MIOperation.DespatchAdvice;
                    break;
                case "CTN":
                    mainOperationType = MIOperation.ReceivingAdvice;
                    break;
            }
        }

        /// <summary>
        /// Mirror of WriteObjToXML: each child element is matched to a public field of the same
        /// name on baseObject. Unknown elements are skipped, and failures are logged per field so
        /// that parsing continues with the next sibling.
        /// </summary>
        private void ParseNode(object baseObject, XmlNode xmlNode)
        {
            string fieldname = "";
            try
            {
                foreach (XmlNode childNode in xmlNode.ChildNodes)
                {
                    fieldname = childNode.Name;
                    // ListElement nodes take their field name from the Usage attribute, and
                    // EAN.UCC maps back to BarCode, undoing the renaming done on export.
                    if (childNode.Name == "ListElement")
                    {
                        XmlAttribute usage = childNode.Attributes["Usage"];
                        if (usage == null) continue;
                        fieldname = usage.Value;
                        if (fieldname == "EAN.UCC") fieldname = "BarCode";
                    }
                    // Attributes such as Currency or Type are ignored here; only element names and
                    // inner text are used.
                    FieldInfo fi = baseObject.GetType().GetField(fieldname);
                    if (fi == null) continue;
                    Type t = fi.FieldType;

                    if (IsMyType(t))
                    {
                        try
                        {
                            if (IsMyTypeList(t))
                            {
                                // The item type comes from the List<T> indexer property "Item",
                                // and it must have a parameterless constructor.
                                Type listChildType = t.GetProperty("Item").PropertyType;
                                Type[] constructorsArr = new Type[0];
                                ConstructorInfo ci = listChildType.GetConstructor(constructorsArr);

                                foreach (XmlNode listElementNode in childNode.ChildNodes)
                                {
                                    // Every child element of the list node becomes one new item,
                                    // whatever its name; the item is appended and then filled from
                                    // that child.
                                    object listItem = ci.Invoke(null);

                                    int index = ((IList)baseObject.GetType().GetField(fieldname).GetValue(baseObject)).Add(listItem);

                                    object objectAtIndex = ((IList)baseObject.GetType().GetField(fieldname).GetValue(baseObject))[index];

                                    // Recursing into the item itself means its fields are set
                                    // directly on the object stored in the list.
                                    ParseNode(objectAtIndex, listElementNode);
                                }
                            }
                            else
                            {
                                // The nested instance must already exist. The constructors of the
                                // complex types allocate their children for this reason; a null
                                // child would make the recursion throw and log.
                                ParseNode(baseObject.GetType().GetField(fieldname).GetValue(baseObject), childNode);
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.RegisterMessage(this,ex.Message+":"+fieldname);
                        }
                    }
                    else
                    {
                        try
                        {
                            // Every leaf field is a string, so the raw inner text is assigned
                            // without conversion or trimming.
                            baseObject.GetType().GetField(fieldname).SetValue(baseObject, childNode.InnerText);
                        }
                        catch (Exception ex)
                        {
                            Logger.RegisterMessage(this, ex.Message + ":" + fieldname);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message + ":" + fieldname);
            }
        }
        #endregion

        #region Complex Types

        /// <summary>
        /// Root of the tree. The declaration order of these fields is the order the writer follows,
        /// and the constructor allocates every complex child so that writer and parser can descend
        /// without null checks.
        /// </summary>
        public class _Invoice
        {
            public _InvoiceHeader InvoiceHeader;
            public _Delivery Delivery;
            public _Biller Biller;
            public _Supplier Supplier;
            public _Recipient Recipient;
            public _Details Details;
            public _Tax Tax;
            /// <summary>
            /// The writer turns this DefaultValue into a Currency="BGN" attribute on the total.
            /// </summary>
            [System.ComponentModel.DefaultValueAttribute("BGN")]
            public string TotalGrossAmount;
            public _PaymentMethod PaymentMethod;
            public _PaymentConditions PaymentConditions;
            public _Custom Custom;

            public _Invoice()
            {
                InvoiceHeader = new _InvoiceHeader();
                Delivery = new _Delivery();
                Biller = new _Biller();
                Supplier = new _Supplier();
                Recipient = new _Recipient();
                Details = new _Details();
                Tax = new _Tax();
                PaymentMethod = new _PaymentMethod();
                PaymentConditions = new _PaymentConditions();
                Custom = new _Custom();
            }
        }

        /// <summary>
        /// Holds the EDI list, written as an EDI element containing one Description element per
        /// entry.
        /// </summary>
        public class _Custom
        {
            public __EDI EDI;
            public _Custom()
            {
                EDI = new __EDI();
            }
        }
        /// <summary> 
        /// ID 
        ///      BuyersContractID, BuyersOrderID, DeliveryLocationID, 
        ///      InvoicingLocationID, BuyersSupplierID,  
        ///      SuppliersSupplierID, BuyersRecipientID, SuppliersRecipientID 
        /// Party 
        ///      BillerID, RecipientID, ConsolidatorID, DeliveryID 
        ///  
        /// Party is in the context of which the Value is set. 
        /// For example, BuyersOrderID has no specific party, so it should be applied to every party. 
        /// On the other hand, BuyersSupplierID has a specific party for which it should be set - the Biller. 
        /// </summary> 
        /// 
        /// <example> 
        /// <code> 
        /// <![CDATA[ 
        /// <EDI ID="BuyersSupplierID" Value="Val1" Party="Biller" /> 
        /// <EDI ID="BuyersSupplierID" Value="Val2" Party="Delivery" /> 
        /// ]]> 
        /// </code> 
        ///</example>
        public class __EDI : List<_Description>
        {
            #region Serialization Support
            public __EDI()
            {
            }

            #endregion
        }



    /// <summary> 
    /// ID 
    ///      BuyersContractID, BuyersOrderID, DeliveryLocationID, 
    ///      InvoicingLocationID, BuyersSupplierID,  
    ///      SuppliersSupplierID, BuyersRecipientID, SuppliersRecipientID 
    /// Party 
    ///      BillerID, RecipientID, ConsolidatorID, DeliveryID 
    ///  
    /// Party is in the context of which the Value is set. 
    /// For example, BuyersOrderID has no specific party, so it should be applied to every party. 
    /// On the other hand, BuyersSupplierID has a specific party for which it should be set - the Biller. 
    /// </summary> 
    /// 
    /// <example> 
    /// <code> 
    /// <![CDATA[ 
    /// <Description ID="BuyersSupplierID" Value="Val1" Party="Biller" /> 
    /// <Description ID="BuyersSupplierID" Value="Val2" Party="Delivery" /> 
    /// ]]> 
    /// </code> 
    ///</example>
        public class _Description
        {
            /// <summary>
            /// ID, Value and Party are written as child elements of Description; a null Party is
            /// left out.
            /// </summary>
            public string ID;
            public string Value;
            public string Party;
        }




        /// <summary>
        /// All header fields are plain strings; dates are already formatted as yyyy-MM-dd when
        /// FillInvoice sets them.
        /// </summary>
        public class _InvoiceHeader
        {
            public string InvoiceNumber;
            public string InvoiceDate;
            public string InvoiceTypeCode;
            public string InvoiceTypeText;
            public string InvoiceOriginCode;
            public string InvoiceOriginText;
            public string TaxPointDate;
            public string InvoiceCreatedBy;
            public _InvoiceHeader()
            {
            }
        }

        /// <summary>
        /// Date feeds the order's DocDate on import in preference to InvoiceDate.
        /// </summary>
        public class _Delivery
        {
            public string Date;
            public _Address Address;
            public _Delivery()
            {
                Address = new _Address();
            }
        }

        /// <summary>
        /// The fields default to a single space rather than null. The writer trims that to empty
        /// and skips it, so unset address lines neither throw nor appear.
        /// </summary>
        public class _Address
        {
            public string Salutation = " ";
            public string Name = " ";
            public string Street = " ";
            public string POBox = " ";
            public string Town = " ";
            public string ZIP = " ";
            public string Country = " ";
            public string Phone = " ";
            public string Email = " ";
            public string Fax = " ";
            public string Web = " ";
            public string Contact = " ";
            public string AddressExtension = " ";
            #region Common Methods - Serialization

            public _Address()
            {
            }

            #endregion
        }

        /// <summary>
        /// RecipientsBillerID is the key CreateOrder uses to find the ordering partner.
        /// </summary>
        public class _Biller
        {
            public string VATIdentificationNumber;
            public string IdentificationNumber;
            public string ConsolidatorsBillerID;
            public string RecipientsBillerID;
            public _Address Address;
            public _Biller()
            {
                Address = new _Address();
            }
        }

        /// <summary>
        /// FillInvoice points Address at the biller's own instance.
        /// </summary>
        public class _Supplier
        {
            public _Address Address;
            public _Supplier()
            {
                Address = new _Address();
            }
        }

        /// <summary>
        /// BillersRecipientID selects the object in CreateOrder and carries the partner code on
        /// export.
        /// </summary>
        public class _Recipient
        {
            public string VATIdentificationNumber;
            public string IdentificationNumber;
            public string BillersRecipientID;
            public _Address Address;
            public _Recipient()
            {
                Address = new _Address();
            }
        }

        /// <summary>
        /// Each field marked ListElement is written as a ListElement node, with the field name in
        /// Usage and the Category text in Type; ParseNode reads them back through Usage.
        /// </summary>
        public class _ListLineItem
        {
            /// <summary>
            /// Number is categorised IdentifierType; the other fields use StringType, AmountType or
            /// DecimalType as declared.
            /// </summary>
            [Description("ListElement")]
            [Category("IdentifierType")]
            public string Number;
            [Category("StringType")]
            [Description("ListElement")]
            public string Description;
            [Category("StringType")]
            [Description("ListElement")]
            public string SerialNumber;
            [Description("ListElement")]
            [Category("StringType")]
            public string CatalogueArticleNumber;

            [Description("ListElement")]
            [Category("StringType")]
            public string MQuantity;
            [Category("StringType")]
            [Description("ListElement")]
            public string Quantity;
            [Description("ListElement")]
            [Category("AmountType")]
            public string UnitPrice;
            [Category("AmountType")]
            [Description("ListElement")]
            public string UnitPriceDiscounted;
            [Description("ListElement")]
            [Category("AmountType")]
            public string BeforeDiscountAmount;
            [Category("AmountType")]
            [Description("ListElement")]
            public string DiscountRate;
            [Description("ListElement")]
            [Category("AmountType")]
            public string DiscountAmount;
            [Description("ListElement")]
            [Category("AmountType")]
            public string Amount;
            [Description("ListElement")]
            [Category("DecimalType")]
            public string VATPercentage;
            [Description("ListElement")]
            [Category("AmountType")]
            public string VATAmount;
            [Category("AmountType")]
            [Description("ListElement")]
            public string GrossAmount;

            /// <summary>
            /// Written as Usage="EAN.UCC", and renamed back to BarCode on import.
            /// </summary>
            [Category("StringType")]
            [Description("ListElement")]
            public string BarCode;
            #region Common functions - Serialization

            public _ListLineItem()
            {
            }

            #endregion
        }

        /// <summary>
        /// Takes all of _ListLineItem's fields; the Invoice tree holds items as __ItemList, not
        /// through this type.
        /// </summary>
        public class _ItemList:_ListLineItem
        {
            #region Serialzation Support.

            public _ItemList()
            {
            }

            #endregion
        }

        /// <summary>
        /// The "__" prefix makes both the writer and the parser treat this as a list of
        /// _ListLineItem; it serialises as ItemList with ListType="structured".
        /// </summary>
        public class __ItemList : List<_ListLineItem>
        {
            public __ItemList()
            {
            }
        }

        /// <summary>
        /// ItemList is allocated in the constructor so that lines can be added and parsed straight
        /// away.
        /// </summary>
        public class _Details
        {
            public __ItemList ItemList;
            /// <summary>
            /// Net total, written with a Currency attribute taken from this DefaultValue.
            /// </summary>
            [System.ComponentModel.DefaultValueAttribute("BGN")]            
            public string TotalVATExcludedAmount;

            public _Details()
            {
                ItemList=new __ItemList();
            }
        }

        /// <summary>
        /// One VAT bucket per rate: Percentage is the key FillInvoice matches on, and the two
        /// amounts are summed across lines, each carrying a Currency attribute when written.
        /// </summary>
        public class _Item
        {            
            [System.ComponentModel.DefaultValueAttribute("BGN")]
            public string TaxedAmount;
            public string Percentage;
            [System.ComponentModel.DefaultValueAttribute("BGN")]            
            public string Amount;
            public _Item()
            {
            }
        }

        public class _VAT:_Item
        {
            #region Serialzation Support.

            public _VAT()
            {
            }
            #endregion
        }

        /// <summary>
        /// List of VAT buckets, written as a VAT element with one Item child per rate.
        /// </summary>
        public class __VAT : List<_Item>
        {
            public __VAT()
            {
            }
        }

        /// <summary>
        /// Wraps the VAT list so that it serialises inside a Tax element.
        /// </summary>
        public class _Tax
        {
            public __VAT VAT;

            public _Tax()
            {
                VAT = new __VAT();
            }
        }

        /// <summary>
        /// Filled from the default registration's bank fields; Currency is set to BGN by
        /// FillInvoice.
        /// </summary>
        public class _BeneficiaryAccount
        {
            public string BankName;
            public string BIC;
            public string IBAN;
            public string Currency;
            public _BeneficiaryAccount()
            {
            }
        }

        /// <summary>
        /// The writer gives this element an xsi:type of CreditTransferType; Comment holds the
        /// payment type name.
        /// </summary>
        public class _PaymentMethod
        {
            public string Comment;
            public _BeneficiaryAccount BeneficiaryAccount;
            public _PaymentMethod()
            {
                BeneficiaryAccount = new _BeneficiaryAccount();
            }
        }

        /// <summary>
        /// DueDate is the latest payment end date, or the tax point date when there is none.
        /// </summary>
        public class _PaymentConditions
        {
            public string DueDate;
            public _PaymentConditions()
            {
            }
        }
        #endregion
        /// <summary>
        /// Wraps an XmlWriter and writes single string elements, applying a length limit and
        /// optional skipping of empty values.
        /// </summary>
        internal class xmlObj
        {
            private XmlWriter _xmlWriter;
            public xmlObj(XmlWriter xmlWriter)
            {
                _xmlWriter = xmlWriter;
            }

            /// <summary>
            /// When dontWriteEmpty is true, null, empty and whitespace-only values produce no
            /// element.
            /// </summary>
            public void WriteElementString(string elementName, string elementValue, bool dontWriteEmpty)
            {
                if (string.IsNullOrEmpty(elementValue) && dontWriteEmpty) return;
                if ((elementValue == null || elementValue.Trim().Length == 0) && dontWriteEmpty) return;
                WriteElementString(elementName, elementValue);
            }
            public void WriteElementString(string elementName,string elementValue)
            {
                // Values longer than 35 characters are cut to their first 35, so a 40-character
                // name keeps only its first 35 characters.
                if (!string.IsNullOrEmpty(elementValue) && elementValue.Length > 35)
                {
                    elementValue = elementValue.Substring(0, 35);
                }
                _xmlWriter.WriteElementString(elementName, elementValue);
            }
        }
    }
}

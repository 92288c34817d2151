/*
 * Moves EDI documents between XML files and the warehouse database in both directions. For export,
 * the caller sets mainOperationType, mainOperationNumber and, for invoices, mainDocumentID. It
 * then calls FillOperation to copy database data into the public header fields and nested lists,
 * and then WriteDocumentToXml to serialize those same fields into a new file. For import, LoadXML
 * passes matching root elements to Import, whose ParseNode fills public fields named like the
 * elements by reflection; CreateOperation then builds an order or updates an earlier sale and
 * copies the source file beside the database. Values are held as text, and reflection walks the
 * nested classes named with leading underscores.
 */
using JalreTia.Managers;
using JalreTia.Operations;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;

namespace ImportExportEDIeXite
{
    public class EDIDocumenteXite
    {
        /// <summary>
        /// Name of the root element. It is set by the constructor for export, where it prefixes the
        /// output file name, or by Import from the parsed root, where CreateOperation switches on
        /// its exact text.
        /// </summary>
        public string mainDocType;
        /// <summary>
        /// Основен тип Оперция за експорт при експорт
        /// </summary>
        public JalreTia.MIOperation mainOperationType;
        /// <summary>
        /// Основен номер на операцията за експорт при експорт
        /// </summary>
        public long mainOperationNumber;
        /// <summary>
        /// Основен идентификационен номер на документа за експорт при експорт
        /// </summary>
        public int mainDocumentID;
        /// <summary>
        /// Created anew by each WriteDocumentToXml call and shared with _xmlObj and the Write
        /// methods, which all append to it; it is flushed and closed only at the end of
        /// WriteDocumentToXml.
        /// </summary>
        XmlWriter xmlWriter;
        #region объявление переменных
        #region for Documents
        /// <summary>
        /// Order built by CreateOrder; a new instance is created on each call.
        /// </summary>
        OrderOperation _orderOperation;
        /// <summary>
        /// Sale loaded, adjusted and saved again by CreateReceivingAdvice.
        /// </summary>
        SaleOperation _saleOperation;
        WarehouseProOperation _operation;
        string matchString;
        /// <summary>
        /// Path given to the last LoadXML call; CreateOrder and CreateReceivingAdvice copy this
        /// file, so LoadXML must run before CreateOperation.
        /// </summary>
        string processingFile;
        /// <summary>
        /// Folder that receives the copies of imported files; DatabaseCopyPath joins it to the file
        /// name with a backslash, so it must be set before CreateOperation.
        /// </summary>
        public string XmlDatabaseFolder;
        /// <summary>
        /// Full path of the file written by the latest WriteDocumentToXml call, left for the caller
        /// to read.
        /// </summary>
        public string XmlFileName;
        #endregion
        #region for Nomenclatures
        /// <summary>
        /// Масив от вложени типове
        /// </summary>
        private Type[] types;
        /// <summary>
        /// Флаг указващ дали цената е с ДДС
        /// </summary>
        bool IsVATIncluded;
        /// <summary>
        /// Всички подържани мерни единици
        /// </summary>
        List<string> Measures;
        #endregion

        #region Главните тагове на документите
        /// <summary>
        /// Header fields are named exactly like their XML elements: ParseNode fills them from
        /// imported files by matching the name, and the Fill methods set them for export, always as
        /// text. Fields never set stay null and are then left out or written empty, according to
        /// the optional flag used in the Write methods.
        /// </summary>
        public string DOCUMENTNAME;
        public string NUMBER;
        public string DATE;
        public string DELIVERYDATE;
        public string DELIVERYTIME;
        public string CAMPAIGNNUMBER;
        public string CURRENCY;
        public string TRANSPORTATIONCONDITION;
        public string TRANSPORTATIONPAYMENTTYPE;
        public string TRANSPORTATIONDELIVERYCONDITION;
        public string TRANSPORTATIONROUTE;
        public string BLANKETORDERNUMBER;
        public string INFOCODED;
        public string INFO;
        public string EARLIESTDELIVERYDATE;
        public string LATESTDELIVERYDATE;
        /// <summary>
        /// Written by WriteInvoice as one DISCOUNT wrapper per item; on import an element named
        /// DISCOUNTS adds _DISCOUNTS items here. Only the DocType constructor creates this list.
        /// </summary>
        public __DISCOUNTS DISCOUNTS;
        public _HEAD HEAD;
        public string EARLIESTDELIVERY;
        public string LATESTDELIVERY;
        public string ORDERNUMBER;
        public string ORDERDATE;
        public string DELIVERYNOTENUMBER;
        public string DELIVERYNOTEDATE;
        public string SUPPLIERORDERNUMBER;
        public string SUPPLIERORDERDATE;

        public string TRANSPORTATIONTYPES;
        public string TRANSPORTATIONMEANS;
        public string GROSSWEIGHT;
        public string GROSSVOLUME;
        //RECADVnn.xml
        public string VALUEDATE;
        public string REFERENCEINVOICENUMBER;
        public string REFERENCEINVOICEDATE;
        public string PAYMENTTIMEINDAYS;
        /// <summary>
        /// Second discount list, also created only by the DocType constructor; WriteInvoice reads
        /// DISCOUNTS, not this one.
        /// </summary>
        public __DISCOUNTS DISCOUNT;
        public string GOODSTOTALAMOUNT;
        public string RETURNABLEITEMSDEPOSIT;
        public string POSITIONSAMOUNT;
        public string VATSUM;
        public string DISCOUNTAMOUNT;
        /// <summary>
        /// Per VAT rate totals for the invoice; FillInvoice keeps one entry per distinct TAXRATE
        /// text and WriteInvoice writes one TAX element per entry after HEAD.
        /// </summary>
        public __TAX_HEAD TAX;
        /// <summary>
        /// Document level conditions that WriteInvoice writes after HEAD; FillInvoice adds none, so
        /// on export the list stays as the constructor made it.
        /// </summary>
        public __CONDITION_HEAD CONDITION;
        //DESADVnn.xml
        public string RECEPTIONDATE;     //->DELIVERYDATE
        public string DESADVNUMBER;      //->NUMBER
        public string DESADVDATE;        //->DELIVERYNOTEDATE
        public string SUPPLIERNUMBER;
        //RECADVnn.xml
        public string RECADVNUMBER;//->DELIVERYNOTENUMBER
        public string RECADVDATE;//->DELIVERYNOTEDATE
        public string INVOICETOTALAMOUNT;//->POSITIONSAMOUNT+VATSUM
        //INVOICEnn.xml
        public string DATETAXEVENT;      //->DELIVERYDATE
        public string INVOICESIGN;
        public string TAXABLEAMOUNT;
        public string CONDITIONSAMOUNT;
        #endregion
        /// <summary>
        /// Wraps the same xmlWriter to add the rule for leaving out blank optional elements;
        /// rebuilt together with the writer.
        /// </summary>
        xmlObj _xmlObj;
        #endregion
        #region Конструктори
        /// <summary>
        /// Leaves TAX, CONDITION, DISCOUNTS and DISCOUNT null and mainDocType empty, so code that
        /// touches those lists needs the DocType constructor instead. The VAT flag is copied from
        /// the global configuration once, here.
        /// </summary>
        public EDIDocumenteXite()
        {
            mainDocType = "";
            //Заглавни данни
            HEAD = new _HEAD();
            IsVATIncluded = JalreTia.GlobalData.WHPro.config.VATPrice;
        }
        /// <summary>
        /// Creates every list that the export and parse paths read, so it suits both directions.
        /// IsVATIncluded is a snapshot of the global price setting, so later changes to that
        /// setting do not reach this instance.
        /// </summary>
        public EDIDocumenteXite(string DocType)
        {
            mainDocType = DocType;
            //Заглавни данни
            HEAD = new _HEAD();
            TAX = new __TAX_HEAD();
            CONDITION = new __CONDITION_HEAD();
            DISCOUNTS = new __DISCOUNTS();
            DISCOUNT = new __DISCOUNTS();
            IsVATIncluded = JalreTia.GlobalData.WHPro.config.VATPrice;
        }
        #endregion
        #region Експорт на документи (за по-нататък)
        /// <summary>
        /// Oперация за експорт
        /// </summary>
        public void Export(string FolderToWrite)
        {
        }
        #endregion
        #region Експорт на документи
        /// <summary>
        /// Попълване на всички данни за експорт
        /// </summary>
        public void FillOperation()
        {
            // Only Invoice and Sale produce data; any other type leaves every field as it was, and
            // WriteDocumentToXml then writes no root element for Offer or Order.
            switch (mainOperationType)
            {
                case JalreTia.MIOperation.Invoice:
                    FillInvoice();
                    break;
                case JalreTia.MIOperation.Sale:
                    FillDespatchAdvice();
                    break;
                default:
                    break;
            }
        }
        /// <summary>
        /// Експорт на фактура
        /// </summary>
        void FillInvoice()
        {
            try
            {
                int currentMiOperation = 0;
                int acct = 0;
                // Reads the document header by mainDocumentID; if no row exists the method returns
                // with nothing filled, and any exception below is logged, leaving the fields
                // partly set.
                DataSet dsOperations = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place" +
                    " FROM documents WHERE ID = " + mainDocumentID,
                    "documents");

                if (dsOperations.Tables[0].Rows.Count < 1)
                    return;

                DataRow dr = dsOperations.Tables[0].Rows[0];
                // OperType and Acct of the document pick the operation rows that become positions
                // further down.
                currentMiOperation = Convert.ToInt32(dr["OperType"]);
                acct = Convert.ToInt32(dr["Acct"]);

                // The sale is loaded with the incoming mainOperationNumber, so that field must
                // hold the sale number here. The next step replaces it with the invoice number,
                // which WriteDocumentToXml then puts into the file name.
                WarehouseProOperation operation = new SaleOperation(JalreTia.GlobalData.WHPro);
                operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.operSale, (int)mainOperationNumber);

                mainOperationNumber = Convert.ToInt64(dr["InvoiceNumber"]);

                DOCUMENTNAME = "380";//Фактура
                NUMBER = dr["InvoiceNumber"].ToString();
                // Dates are parsed from their stored text in the current culture and written as
                // year-month-day.
                DATE = DateTime.Parse(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
                DELIVERYDATE = operation.DocDate.ToString("yyyy-MM-dd");
                CURRENCY = Currency();
                DATETAXEVENT = DateTime.Parse(dr["TaxDate"].ToString()).ToString("yyyy-MM-dd");
                //За да може да се пресметне платежния срок
                int days = Convert.ToDateTime(DATETAXEVENT).ToUniversalTime().Subtract(DateTime.Now.ToUniversalTime()).Days;
                PAYMENTTIMEINDAYS = (days < 0) ? "0" : days.ToString();
                INVOICESIGN = dr["Provider"].ToString();
                // Makes the operation's partner current; if that partner has a card number, a
                // partner whose Code equals it replaces it. GetPartnerID returns 1 when nothing
                // matches, so only results above 1 switch the partner.
                JalreTia.GlobalData.WHPro.partners.Find(operation.baseOperation.PartnerID);
                if (!String.IsNullOrEmpty(JalreTia.GlobalData.WHPro.partners.Partner.CardNumber))
                {
                    long id = GetPartnerID(JalreTia.GlobalData.WHPro.partners.Partner.CardNumber);
                    if (id > 1)
                        JalreTia.GlobalData.WHPro.partners.Find(id);
                }
                // BUYER comes from whichever partner is current after the switch, and the BY
                // fields below read the same current partner.
                HEAD.BUYER = JalreTia.GlobalData.WHPro.partners.Partner.Code;
                JalreTia.GlobalData.WHPro.objects.Find(operation.baseOperation.ObjectID);
                HEAD.SUPPLIER = JalreTia.GlobalData.WHPro.objects.Object.Code;
                // An object without a code falls back to the code of the default registration row.
                if (string.IsNullOrEmpty(HEAD.SUPPLIER.Trim()))
                    HEAD.SUPPLIER = RegistrationFirm();
                HEAD.EDIINTERCHANGEID = "";
                HEAD.EDIMESSAGE = "";
                HEAD.BYNAME = JalreTia.GlobalData.WHPro.partners.Partner.DisplayCompany;
                HEAD.BYSTREET = JalreTia.GlobalData.WHPro.partners.Partner.DisplayAddress;
                HEAD.BYEIK = JalreTia.GlobalData.WHPro.partners.Partner.Bulstat;
                HEAD.BYVATID = JalreTia.GlobalData.WHPro.partners.Partner.TaxNo;
                // City holds city, postal code and country separated by semicolons. With fewer
                // parts the index throws, the empty catch ends the block, and the parts already
                // read stay set: 'X;1000' sets city and postal code and leaves country null.
                try
                {
                    HEAD.BYCITY = JalreTia.GlobalData.WHPro.partners.Partner.City.Split(';')[0];
                    HEAD.BYZIP = JalreTia.GlobalData.WHPro.partners.Partner.City.Split(';')[1];
                    HEAD.BYCOUNTRY = JalreTia.GlobalData.WHPro.partners.Partner.City.Split(';')[2];
                }
                catch { }
                // Supplier details come from the registration row whose Code equals SUPPLIER. With
                // no such row, Rows[0] throws and the outer catch logs it, ending the fill before
                // any position is added.
                DataRow dr2 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT ID,Code,Company,MOL,City,Address,Phone,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATAcct,UserID,UserRealTime,IsDefault,Deleted,Note1,Note2 " +
                    "FROM registration WHERE Code = '" + EscapeSql(HEAD.SUPPLIER) + "'", "registration").Tables[0].Rows[0];
                HEAD.SUNAME = dr2["Company"].ToString();
                HEAD.SUSTREET = dr2["Address"].ToString();
                HEAD.SUEIK = dr2["Bulstat"].ToString();
                HEAD.SUVATID = dr2["TaxNo"].ToString();
                try
                {
                    // Same semicolon split as for the buyer, read from the registration row's
                    // City.
                    HEAD.SUCITY = dr2["City"].ToString().Split(';')[0];
                    HEAD.SUZIP = dr2["City"].ToString().Split(';')[1];
                    HEAD.SUCOUNTRY = dr2["City"].ToString().Split(';')[2];
                }
                catch { }
                // Each operation row of the document's type and account becomes one invoice
                // position; an empty result leaves the totals null.
                DataTable dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, Discount FROM operations a WHERE OperType = " + currentMiOperation + " AND Acct = " + acct,
                    "operations").Tables[0];
                foreach (DataRow row in dt.Rows)
                {
                    _TAX_POSITION taxPosition;
                    _POSITION myItem = new _POSITION();
                    JalreTia.GlobalData.WHPro.goods.Find(Convert.ToInt32(row["GoodID"]));
                    // Discount is a percentage from the row; a nonzero value also adds a
                    // GROSSPRICE and a price condition below.
                    double discount = Convert.ToDouble(row["Discount"]);
                    double VATOut = 0;
                    // Only when prices include VAT is VATOut subtracted to get the net price.
                    // Otherwise prices are used as stored, while the tax amounts below still use
                    // the row's VATOut.
                    if (IsVATIncluded)
                        VATOut = Convert.ToDouble(row["VATOut"]);
                    // Positions are numbered 1, 2, 3 in row order, from the list's current size.
                    myItem.POSITIONNUMBER = (HEAD.POSITION.Count + 1).ToString("0");
                    myItem.PRODUCT = JalreTia.GlobalData.WHPro.goods.Good.BarCode1;
                    myItem.PRODUCTIDSUPPLIER = JalreTia.GlobalData.WHPro.goods.Good.Code;
                    // Quantity is written with three decimals in current culture formatting, so
                    // 2.5 becomes 2.500.
                    myItem.INVOICEDQUANTITY = Convert.ToDouble(row["Quantity"]).ToString("0.000");
                    myItem.INVOICEUNIT = GetUnifiedMeasure(JalreTia.GlobalData.WHPro.goods.Good.Measure1);
                    myItem.FREESUM = "";
                    myItem.FREESUMUNIT = "";
                    // Unit price before discount: the net price divided by the share left after
                    // discount, rounded to cents. Example: PriceOut 12, VATOut 2 with VAT included
                    // and Discount 10 give 10 / 0.9 = 11.111, written 11.11.
                    myItem.UNITPRICE = Math.Round(((Convert.ToDouble(row["PriceOut"]) - VATOut) / (1 - discount / 100)), 2).ToString("0.00");
                    myItem.PRICEBASISUNIT = "1";
                    myItem.PRICEBASISUNITUNIT = "";
                    if (discount != 0)
                        myItem.GROSSPRICE = Math.Round(Convert.ToDouble(row["PriceOut"]) - VATOut, 2).ToString("0.00");
                    myItem.GROSSPRICEBASISUNIT = "";
                    myItem.GROSSPRICEBASISUNITUNIT = "";
                    // Line amount is quantity times the net price after discount; with quantity 3
                    // in the example it is 30.00.
                    myItem.AMOUNT = Math.Round(Convert.ToDouble(row["Quantity"]) * (Convert.ToDouble(row["PriceOut"]) - VATOut), 2).ToString("0.00");
                    myItem.BARRELVALUE = "";
                    myItem.DISCOUNTPAYMENT = "";
                    myItem.EMPTIESCODE = "";
                    myItem.ISDISPLAY = "";
                    myItem.SPECIALCOND = "";
                    myItem.AMOUNTTYPE = "203";
                    myItem.PDESCRIPTION = JalreTia.GlobalData.WHPro.goods.Good.DisplayName;
                    //Попълване на таг TAX
                    //Позиция
                    taxPosition = new _TAX_POSITION();
                    taxPosition.FUNCTION = "7";
                    taxPosition.TAXTYPECODE = "VAT";
                    taxPosition.TAXACCOUNTIDENTIFICATION = "";
                    // Rate text is looked up from the good's VAT group; the same text later groups
                    // the header totals, so rates compare as exact strings.
                    taxPosition.TAXRATE = GetDataByID(JalreTia.GlobalData.WHPro.goods.Good.VATGroupID.ToString(), "VATValue", "VATGroups");
                    // Tax per position is the row's VAT per unit times quantity: 2 × 3 gives 6.00.
                    taxPosition.PTAXAMOUNT = Math.Round(Convert.ToDouble(row["VATOut"]) * Convert.ToDouble(row["Quantity"]), 2).ToString("0.00");
                    myItem.TAX.Add(taxPosition);
                    ////Позиция
                    if (discount != 0)
                    {
                        _CONDITION_POSITION myCondition = new _CONDITION_POSITION();
                        myCondition.SPECIALSERVICES = "DI";
                        myCondition.CALCULATIONSEQUENCE = "";
                        // Positive discounts become type A and negative ones type C; the sign
                        // factor on the amount keeps that amount positive either way.
                        myCondition.TYPE = (discount > 0) ? "A" : "C";
                        // Discount amount is the undiscounted line value minus the charged line
                        // value: in the example 11.111 × 3.000 − 30 = 3.33. The quantity is read
                        // back from the formatted three decimal string, so it carries that
                        // rounding.
                        myCondition.AMOUNT = (((Convert.ToDouble((Convert.ToDouble(row["PriceOut"]) - VATOut) / (1 - discount / 100)) * Convert.ToDouble(myItem.INVOICEDQUANTITY)
                                            - Convert.ToDouble(Convert.ToDouble(row["Quantity"]) * (Convert.ToDouble(row["PriceOut"]) - VATOut)))
                                            * ((discount > 0) ? 1 : -1))).ToString("0.00");
                        myCondition.PERCENTAGE = discount.ToString("0.00");
                        myItem.CONDITION.Add(myCondition);
                    }
                    ////Прикачване към позиция
                    HEAD.POSITION.Add(myItem);
                    ////Общи данни
                    //Попълване на таг TAX
                    _TAX_HEAD ItemTax = TAX.Find(taxPos => taxPos.TAXRATE == taxPosition.TAXRATE);
                    TAX.Remove(ItemTax);
                    if (ItemTax == null)
                        ItemTax = new _TAX_HEAD();
                    ItemTax.FUNCTION = "7";
                    ItemTax.TAXTYPECODE = "VAT";
                    ItemTax.TAXRATE = taxPosition.TAXRATE;
                    ItemTax.TAXABLEAMOUNT = (Convert.ToDouble(ItemTax.TAXABLEAMOUNT) + Convert.ToDouble(Convert.ToDouble(row["Quantity"]) * (Convert.ToDouble(row["PriceOut"]) - VATOut))).ToString("0.0000");
                    ItemTax.TAXAMOUNT = (Convert.ToDouble(ItemTax.TAXAMOUNT) + Convert.ToDouble(Convert.ToDouble(row["VATOut"]) * Convert.ToDouble(row["Quantity"]))).ToString("0.0000"); ;
                    ItemTax.TAXACCOUNTIDENTIFICATION = "";
                    TAX.Add(ItemTax);
                    //Попълване на останали данни
                    GOODSTOTALAMOUNT = (Convert.ToDouble(GOODSTOTALAMOUNT) + Convert.ToDouble(Convert.ToDouble(row["Quantity"]) * (Convert.ToDouble(row["PriceOut"]) - VATOut))).ToString("0.0000");
                    RETURNABLEITEMSDEPOSIT = (Convert.ToDouble(RETURNABLEITEMSDEPOSIT) + Convert.ToDouble("0")).ToString("0.0000");
                    POSITIONSAMOUNT = (Convert.ToDouble(POSITIONSAMOUNT) + Convert.ToDouble(Convert.ToDouble(row["Quantity"]) * (Convert.ToDouble(row["PriceOut"]) - VATOut))).ToString("0.0000");
                    VATSUM = (Convert.ToDouble(VATSUM) + Convert.ToDouble(Convert.ToDouble(row["VATOut"]) * Convert.ToDouble(row["Quantity"]))).ToString("0.0000"); ;
                    TAXABLEAMOUNT = (Convert.ToDouble(TAXABLEAMOUNT) + Convert.ToDouble(Convert.ToDouble(row["Quantity"]) * (Convert.ToDouble(row["PriceOut"]) - VATOut))).ToString("0.0000");
                    // Recomputed on every row from the sums so far, then once more after rounding
                    // below.
                    INVOICETOTALAMOUNT = (Convert.ToDouble(VATSUM) + Convert.ToDouble(GOODSTOTALAMOUNT)).ToString("0.0000");
                    CONDITIONSAMOUNT = (Convert.ToDouble(CONDITIONSAMOUNT) + Convert.ToDouble("0")).ToString("0.0000");
                    DISCOUNTAMOUNT = "";
                }
                // Final totals are rounded to two decimals, and the invoice total is rebuilt from
                // the rounded VAT and goods sums so it equals their visible sum: 6.00 + 30.00 =
                // 36.00.
                GOODSTOTALAMOUNT = Convert.ToDouble(GOODSTOTALAMOUNT).ToString("0.00");//Сума без ДДС
                RETURNABLEITEMSDEPOSIT = Convert.ToDouble(RETURNABLEITEMSDEPOSIT).ToString("0.00");
                POSITIONSAMOUNT = Convert.ToDouble(POSITIONSAMOUNT).ToString("0.00");
                VATSUM = Convert.ToDouble(VATSUM).ToString("0.00");//ДДС сума
                TAXABLEAMOUNT = Convert.ToDouble(TAXABLEAMOUNT).ToString("0.00");//Данъчна сума
                INVOICETOTALAMOUNT = (Convert.ToDouble(VATSUM) + Convert.ToDouble(GOODSTOTALAMOUNT)).ToString("0.00");//Обща дан списка
                CONDITIONSAMOUNT = Convert.ToDouble(CONDITIONSAMOUNT).ToString("0.00");
                //Всички ТАГОВЕ TAX
                __TAX_HEAD taxAll = new __TAX_HEAD();
                // The per-rate entries are rounded to two decimals and moved, in their current
                // order, into a fresh list that then replaces TAX.
                foreach (_TAX_HEAD ItemTax in TAX)
                {
                    //Обработка на събрани стойности
                    _TAX_HEAD curTaxHead = ItemTax;
                    curTaxHead.TAXABLEAMOUNT = Convert.ToDouble(curTaxHead.TAXABLEAMOUNT).ToString("0.00");
                    curTaxHead.TAXAMOUNT = Convert.ToDouble(curTaxHead.TAXAMOUNT).ToString("0.00");
                    //Добавяне към ТАГОВЕ TAX
                    taxAll.Add(curTaxHead);
                }
                TAX = taxAll;
                operation.Clear();
            }
            catch (Exception ex)
            {

                // Failures are only logged, so a caller sees a partial fill only by inspecting the
                // fields.
                Logger.RegisterMessage(this, ex);
            }
        }
        /// <summary>
        /// Експорт на бележка
        /// </summary>
        void FillDespatchAdvice()
        {
            // Has no try block, unlike FillInvoice, so database and lookup exceptions reach the
            // caller. The sale is loaded from mainOperationNumber, which must be a sale number.
            WarehouseProOperation operation = new SaleOperation(JalreTia.GlobalData.WHPro);
            operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.operSale, (int)mainOperationNumber);

            // Number is zero padded to ten digits: 42 becomes 0000000042.
            NUMBER = mainOperationNumber.ToString("0000000000");
            // Document date is the operation's last edit time, or the current time when no row
            // exists.
            DATE = GetLastEditTime(JalreTia.MIOperation.Sale, mainOperationNumber).ToString("yyyy-MM-dd");
            DELIVERYDATE = operation.DocDate.ToString("yyyy-MM-dd");

            // The delivery note reuses the advice number and date.
            DELIVERYNOTENUMBER = NUMBER;
            DELIVERYNOTEDATE = DATE;
            // Same partner switch as in FillInvoice: a partner whose Code equals the card number
            // replaces the current one when GetPartnerID finds it.
            JalreTia.GlobalData.WHPro.partners.Find(operation.baseOperation.PartnerID);
            long id;
            if (!String.IsNullOrEmpty(JalreTia.GlobalData.WHPro.partners.Partner.CardNumber))
            {
                id = GetPartnerID(JalreTia.GlobalData.WHPro.partners.Partner.CardNumber);
                if (id > 1)
                    JalreTia.GlobalData.WHPro.partners.Find(id);
            }
            HEAD.BUYER = JalreTia.GlobalData.WHPro.partners.Partner.Code;
            JalreTia.GlobalData.WHPro.objects.Find(operation.baseOperation.ObjectID);
            HEAD.SUPPLIER = JalreTia.GlobalData.WHPro.objects.Object.Code;
            if (string.IsNullOrEmpty(HEAD.SUPPLIER.Trim()))
                HEAD.SUPPLIER = RegistrationFirm();

            // A single packing sequence with id 1 holds all positions; WriteDespatchAdvice reads
            // only index 0, so that entry must exist before writing.
            HEAD.PACKINGSEQUENCE.Add(new _PACKINGSEQUENCE());
            HEAD.PACKINGSEQUENCE[0].HIERARCHICALID = "1";
            // Rows are chosen by the operation type number and by the sale number used as account.
            DataTable dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut FROM operations a WHERE OperType = " +
                ((int)mainOperationType).ToString() + " AND Acct = " + mainOperationNumber.ToString(),
                "operations").Tables[0];
            foreach (DataRow row in dt.Rows)
            {
                _POSITION myItem = new _POSITION();
                JalreTia.GlobalData.WHPro.goods.Find(Convert.ToInt32(row["GoodID"]));

                // Positions are numbered from 1 within the packing sequence.
                myItem.POSITIONNUMBER = (HEAD.PACKINGSEQUENCE[0].POSITION.Count + 1).ToString();
                myItem.PRODUCT = JalreTia.GlobalData.WHPro.goods.Good.BarCode1;
                myItem.PRODUCTIDSUPPLIER = JalreTia.GlobalData.WHPro.goods.Good.Code;
                myItem.DELIVEREDQUANTITY = Convert.ToDouble(row["Quantity"]).ToString("0.000");
                // The good's first measure is turned into a unit code, so кг becomes KGM.
                myItem.DELIVEREDUNIT = GetUnifiedMeasure(JalreTia.GlobalData.WHPro.goods.Good.Measure1);
                myItem.CONSUMERUNITCOUNT = "1";
                //Прикачване към позиция
                HEAD.PACKINGSEQUENCE[0].POSITION.Add(myItem);
            }
            operation.Clear();
        }
        #endregion

        #region Запис в XML
        /// <summary>
        /// Code of the registration row flagged IsDefault = -1; with no such row Rows[0] throws.
        /// </summary>
        string RegistrationFirm()
        {
            DataSet dsResault = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS Wanted FROM registration WHERE IsDefault = -1", "registration");
            return dsResault.Tables[0].Rows[0]["Wanted"].ToString();
        }
        string Currency()
        {
            return Telbebex.Nomenclatures.Currency.DefaultCurrency.Currency;
        }
        /// <summary>
        /// Запис на документ в xml
        /// </summary>
        public void WriteDocumentToXml(string FolderToWrite)
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Encoding = Encoding.UTF8;
            // File name is the document type, a local timestamp to the second and the operation
            // number, such as DESADV_<timestamp>_42.xml. Two writes of the same type and number
            // within one second get the same name, and the later file replaces the earlier one.
            XmlFileName = Path.Combine(FolderToWrite, mainDocType + DateTime.Now.ToString("_yyyy_MM_dd_HHmmss") + "_" + mainOperationNumber + ".xml");
            // Fill must run first: the write methods only serialize fields and read nothing from
            // the database.
            xmlWriter = XmlWriter.Create(XmlFileName);
            _xmlObj = new xmlObj(xmlWriter);
            // Offer, Order and any unlisted type write no element.
            switch (mainOperationType)
            {
                case JalreTia.MIOperation.Offer:
                default:
                    break;
                case JalreTia.MIOperation.Invoice:
                    WriteInvoice();
                    break;
                case JalreTia.MIOperation.Sale:
                    WriteDespatchAdvice();
                    break;
                case JalreTia.MIOperation.Order:
                    break;
            }
            #region Затваряне на файла
            // The writer is flushed and closed here, so the file is complete only after this
            // method returns.
            if (xmlWriter != null)
            {
                xmlWriter.Flush();
                xmlWriter.Close();
            }
            #endregion
        }
        /// <summary>
        /// Запис на фактура xml
        /// </summary>
        void WriteInvoice()
        {
            #region Стартиращ таг(съществува само при този документ)
            //Със стартиращият таг започва съдаване на файла

            xmlWriter.WriteStartElement("INVOICE");
            #endregion
            #region Попълване на глобалните данни
            // Elements are written in call order, which fixes their order in the file. Calls
            // passing true leave out null or blank values; two argument calls always write the
            // element, empty when the value is null.
            _xmlObj.WriteElementString("DOCUMENTNAME", DOCUMENTNAME);
            _xmlObj.WriteElementString("NUMBER", NUMBER);
            _xmlObj.WriteElementString("DATE", DATE);
            _xmlObj.WriteElementString("DELIVERYDATE", DELIVERYDATE, true);
            _xmlObj.WriteElementString("CURRENCY", CURRENCY);
            _xmlObj.WriteElementString("VALUEDATE", VALUEDATE, true);
            _xmlObj.WriteElementString("ORDERNUMBER", ORDERNUMBER);
            _xmlObj.WriteElementString("ORDERDATE", ORDERDATE, true);
            _xmlObj.WriteElementString("DELIVERYNOTENUMBER", DELIVERYNOTENUMBER, true);
            _xmlObj.WriteElementString("DELIVERYNOTEDATE", DELIVERYNOTEDATE, true);
            _xmlObj.WriteElementString("RECADVNUMBER", RECADVNUMBER, true);//От RECADVnn.xml
            _xmlObj.WriteElementString("RECADVDATE", RECADVDATE, true);//От RECADVnn.xml
            _xmlObj.WriteElementString("REFERENCEINVOICENUMBER", REFERENCEINVOICENUMBER, true);
            _xmlObj.WriteElementString("REFERENCEINVOICEDATE", REFERENCEINVOICEDATE, true);
            _xmlObj.WriteElementString("PAYMENTTIMEINDAYS", PAYMENTTIMEINDAYS, true);

            _xmlObj.WriteElementString("GOODSTOTALAMOUNT", GOODSTOTALAMOUNT);
            _xmlObj.WriteElementString("RETURNABLEITEMSDEPOSIT", RETURNABLEITEMSDEPOSIT, true);
            _xmlObj.WriteElementString("POSITIONSAMOUNT", POSITIONSAMOUNT);
            _xmlObj.WriteElementString("VATSUM", VATSUM, true);
            _xmlObj.WriteElementString("INVOICETOTALAMOUNT", INVOICETOTALAMOUNT);
            _xmlObj.WriteElementString("TAXABLEAMOUNT", TAXABLEAMOUNT, true);
            _xmlObj.WriteElementString("CONDITIONSAMOUNT", CONDITIONSAMOUNT, true);
            _xmlObj.WriteElementString("DISCOUNTAMOUNT", DISCOUNTAMOUNT, true);
            //Попълване на масива DISCOUNTS
            foreach (_DISCOUNTS Item in DISCOUNTS)
            {
                //Започване запис на списъка с данни
                xmlWriter.WriteStartElement("DISCOUNT");
                // Each discount becomes a DISCOUNT wrapper holding its own DISCOUNT and DAYS
                // children.
                _xmlObj.WriteElementString("DISCOUNT", Item.DISCOUNT);
                _xmlObj.WriteElementString("DAYS", Item.DAYS);
                //Завършване запис на списъка с данни
                xmlWriter.WriteEndElement();
            }

            _xmlObj.WriteElementString("SUPPLIERNUMBER", SUPPLIERNUMBER, true);//От DESADVnn.xml
            _xmlObj.WriteElementString("DATETAXEVENT", DATETAXEVENT, true);
            _xmlObj.WriteElementString("INVOICESIGN", INVOICESIGN, true);

            #endregion
            #region Попълване на данните в TAG "HEAD"
            // HEAD holds the parties, then the positions with their TAX and CONDITION children; it
            // is closed before the document level totals.
            xmlWriter.WriteStartElement("HEAD");
            _xmlObj.WriteElementString("SUPPLIER", HEAD.SUPPLIER);
            _xmlObj.WriteElementString("BUYER", HEAD.BUYER);
            _xmlObj.WriteElementString("DELIVERYPLACE", HEAD.DELIVERYPLACE, true);
            _xmlObj.WriteElementString("ISSUEROFINVOICE", HEAD.ISSUEROFINVOICE, true);
            _xmlObj.WriteElementString("INVOICEPARTNER", HEAD.INVOICEPARTNER, true);
            _xmlObj.WriteElementString("FINALRECIPIENT", HEAD.FINALRECIPIENT, true);
            _xmlObj.WriteElementString("ORDERPARTNER", HEAD.ORDERPARTNER, true);
            _xmlObj.WriteElementString("SENDER", HEAD.SENDER, true);
            _xmlObj.WriteElementString("RECIPIENT", HEAD.RECIPIENT, true);
            _xmlObj.WriteElementString("EDIINTERCHANGEID", HEAD.EDIINTERCHANGEID, true);
            _xmlObj.WriteElementString("EDIMESSAGE", HEAD.EDIMESSAGE, true);
            _xmlObj.WriteElementString("BYNAME", HEAD.BYNAME);
            _xmlObj.WriteElementString("BYCITY", HEAD.BYCITY);
            _xmlObj.WriteElementString("BYSTREET", HEAD.BYSTREET);
            _xmlObj.WriteElementString("BYEIK", HEAD.BYEIK);
            _xmlObj.WriteElementString("BYVATID", HEAD.BYVATID);
            _xmlObj.WriteElementString("BYZIP", HEAD.BYZIP);
            _xmlObj.WriteElementString("BYCOUNTRY", HEAD.BYCOUNTRY);
            _xmlObj.WriteElementString("SUNAME", HEAD.SUNAME);
            _xmlObj.WriteElementString("SUCITY", HEAD.SUCITY);
            _xmlObj.WriteElementString("SUSTREET", HEAD.SUSTREET);
            _xmlObj.WriteElementString("SUEIK", HEAD.SUEIK);
            _xmlObj.WriteElementString("SUVATID", HEAD.SUVATID);
            _xmlObj.WriteElementString("SUZIP", HEAD.SUZIP);
            _xmlObj.WriteElementString("SUCOUNTRY", HEAD.SUCOUNTRY);
            //Запис на позициите
            foreach (_POSITION myItem in HEAD.POSITION)
            {
                // One POSITION per filled line, closed after its tax and condition children.
                xmlWriter.WriteStartElement("POSITION");
                _xmlObj.WriteElementString("POSITIONNUMBER", myItem.POSITIONNUMBER);
                _xmlObj.WriteElementString("PRODUCT", myItem.PRODUCT);
                _xmlObj.WriteElementString("PRODUCTIDSUPPLIER", myItem.PRODUCTIDSUPPLIER, true);
                _xmlObj.WriteElementString("PRODUCTIDBUYER", myItem.PRODUCTIDBUYER, true);
                _xmlObj.WriteElementString("INVOICEDQUANTITY", myItem.INVOICEDQUANTITY);
                _xmlObj.WriteElementString("INVOICEUNIT", myItem.INVOICEUNIT);
                _xmlObj.WriteElementString("FREESUM", myItem.FREESUM, true);
                _xmlObj.WriteElementString("FREESUMUNIT", myItem.FREESUMUNIT, true);
                _xmlObj.WriteElementString("UNITPRICE", myItem.UNITPRICE);
                _xmlObj.WriteElementString("PRICEBASISUNIT", myItem.PRICEBASISUNIT, true);
                _xmlObj.WriteElementString("PRICEBASISUNITUNIT", myItem.PRICEBASISUNITUNIT, true);
                _xmlObj.WriteElementString("GROSSPRICE", myItem.GROSSPRICE, true);
                _xmlObj.WriteElementString("GROSSPRICEBASISUNIT", myItem.GROSSPRICEBASISUNIT, true);
                _xmlObj.WriteElementString("GROSSPRICEBASISUNITUNIT", myItem.GROSSPRICEBASISUNITUNIT, true);
                _xmlObj.WriteElementString("AMOUNT", myItem.AMOUNT);
                _xmlObj.WriteElementString("BARRELVALUE", myItem.BARRELVALUE, true);
                _xmlObj.WriteElementString("DISCOUNTPAYMENT", myItem.DISCOUNTPAYMENT, true);
                _xmlObj.WriteElementString("EMPTIESCODE", myItem.EMPTIESCODE, true);
                _xmlObj.WriteElementString("ISDISPLAY", myItem.ISDISPLAY, true);
                _xmlObj.WriteElementString("SPECIALCOND", myItem.SPECIALCOND, true);
                _xmlObj.WriteElementString("AMOUNTTYPE", myItem.AMOUNTTYPE, true);
                _xmlObj.WriteElementString("PDESCRIPTION", myItem.PDESCRIPTION);
                _xmlObj.WriteElementString("POSITIONNUMBERSOURCE", myItem.POSITIONNUMBERSOURCE, true);
                // Per position tax entries; FillInvoice adds exactly one per position.
                foreach (_TAX_POSITION taxItem in myItem.TAX)
                {
                    xmlWriter.WriteStartElement("TAX");
                    _xmlObj.WriteElementString("FUNCTION", taxItem.FUNCTION);
                    _xmlObj.WriteElementString("TAXTYPECODE", taxItem.TAXTYPECODE);
                    _xmlObj.WriteElementString("TAXACCOUNTIDENTIFICATION", taxItem.TAXACCOUNTIDENTIFICATION, true);
                    _xmlObj.WriteElementString("TAXRATE", taxItem.TAXRATE, true);
                    _xmlObj.WriteElementString("PTAXAMOUNT", taxItem.PTAXAMOUNT, true);
                    xmlWriter.WriteEndElement();
                }
                // Condition entries exist only for discounted positions.
                foreach (_CONDITION_POSITION condItem in myItem.CONDITION)
                {
                    xmlWriter.WriteStartElement("CONDITION");
                    _xmlObj.WriteElementString("SPECIALSERVICES", condItem.SPECIALSERVICES);
                    _xmlObj.WriteElementString("CALCULATIONSEQUENCE", condItem.CALCULATIONSEQUENCE, true);
                    _xmlObj.WriteElementString("TYPE", condItem.TYPE);
                    _xmlObj.WriteElementString("AMOUNT", condItem.AMOUNT);
                    _xmlObj.WriteElementString("PERCENTAGE", condItem.PERCENTAGE);
                    xmlWriter.WriteEndElement();
                }
                xmlWriter.WriteEndElement();
            }
            //Завършване на TAG "HEAD"
            xmlWriter.WriteEndElement();
            //Запис на общи данни
            foreach (_CONDITION_HEAD condhItem in CONDITION)
            {
                // Document level CONDITION and TAX elements follow HEAD as direct children of
                // INVOICE.
                xmlWriter.WriteStartElement("CONDITION");
                _xmlObj.WriteElementString("SPECIALSERVICES", condhItem.SPECIALSERVICES);
                _xmlObj.WriteElementString("TYPE", condhItem.TYPE);
                _xmlObj.WriteElementString("AMOUNT", condhItem.AMOUNT);
                xmlWriter.WriteEndElement();
            }
            // One TAX element per VAT rate, carrying the totals built in FillInvoice.
            foreach (_TAX_HEAD taxhItem in TAX)
            {
                xmlWriter.WriteStartElement("TAX");
                _xmlObj.WriteElementString("FUNCTION", taxhItem.FUNCTION);
                _xmlObj.WriteElementString("TAXTYPECODE", taxhItem.TAXTYPECODE);
                _xmlObj.WriteElementString("TAXRATE", taxhItem.TAXRATE);
                _xmlObj.WriteElementString("TAXABLEAMOUNT", taxhItem.TAXABLEAMOUNT);
                _xmlObj.WriteElementString("TAXAMOUNT", taxhItem.TAXAMOUNT);
                _xmlObj.WriteElementString("TAXACCOUNTIDENTIFICATION", taxhItem.TAXACCOUNTIDENTIFICATION, true);
                xmlWriter.WriteEndElement();

            }
            #endregion
            #region Завършване на TAG главен тал
            // Closes INVOICE; each start element above has a matching end, which keeps the file
            // well formed.
            xmlWriter.WriteEndElement();
            #endregion
        }
        /// <summary>
        /// Запис на бележка в xml
        /// </summary>
        void WriteDespatchAdvice()
        {
            #region Попълване на глобалните данни
            // DESADV root with header fields first; NUMBER, DELIVERYDATE and ORDERNUMBER are
            // always written, the others only when non-blank.
            xmlWriter.WriteStartElement("DESADV");

            _xmlObj.WriteElementString("NUMBER", NUMBER);
            _xmlObj.WriteElementString("DATE", DATE, true);
            _xmlObj.WriteElementString("DELIVERYDATE", DELIVERYDATE);
            _xmlObj.WriteElementString("DELIVERYTIME", DELIVERYTIME, true);
            _xmlObj.WriteElementString("ORDERNUMBER", ORDERNUMBER);
            _xmlObj.WriteElementString("ORDERDATE", ORDERDATE, true);
            _xmlObj.WriteElementString("DELIVERYNOTENUMBER", DELIVERYNOTENUMBER, true);
            _xmlObj.WriteElementString("DELIVERYNOTEDATE", DELIVERYNOTEDATE, true);
            _xmlObj.WriteElementString("SUPPLIERNUMBER", SUPPLIERNUMBER, true);
            _xmlObj.WriteElementString("SUPPLIERORDERNUMBER", SUPPLIERORDERNUMBER, true);
            _xmlObj.WriteElementString("SUPPLIERORDERDATE", SUPPLIERORDERDATE, true);
            _xmlObj.WriteElementString("TRANSPORTATIONTYPES", TRANSPORTATIONTYPES, true);
            _xmlObj.WriteElementString("TRANSPORTATIONMEANS", TRANSPORTATIONMEANS, true);
            _xmlObj.WriteElementString("GROSSWEIGHT", GROSSWEIGHT, true);
            _xmlObj.WriteElementString("GROSSVOLUME", GROSSVOLUME, true);
            #endregion
            #region Попълване на заглавните данни TAG "HEAD"
            // Inside HEAD the parties come first, then one PACKINGSEQUENCE holding the positions.
            xmlWriter.WriteStartElement("HEAD");
            _xmlObj.WriteElementString("SUPPLIER", HEAD.SUPPLIER, true);
            _xmlObj.WriteElementString("SUPPLIERNUMBER", HEAD.SUPPLIERNUMBER, true);
            _xmlObj.WriteElementString("BUYER", HEAD.BUYER);
            _xmlObj.WriteElementString("DELIVERYPLACE", HEAD.DELIVERYPLACE, true);
            _xmlObj.WriteElementString("FINALRECIPIENT", HEAD.FINALRECIPIENT, true);
            _xmlObj.WriteElementString("ORDERPARTNER", HEAD.ORDERPARTNER, true);
            _xmlObj.WriteElementString("INVOICEPARTNER", HEAD.INVOICEPARTNER, true);
            _xmlObj.WriteElementString("LOGISTICPARTNER", HEAD.LOGISTICPARTNER, true);
            _xmlObj.WriteElementString("SENDER", HEAD.SENDER, true);
            _xmlObj.WriteElementString("RECIPIENT", HEAD.RECIPIENT, true);
            _xmlObj.WriteElementString("EDIINTERCHANGEID", HEAD.EDIINTERCHANGEID, true);
            _xmlObj.WriteElementString("EDIMESSAGE", HEAD.EDIMESSAGE, true);
            xmlWriter.WriteStartElement("PACKINGSEQUENCE");
            // Only the first packing sequence is written; an empty list throws here.
            _xmlObj.WriteElementString("HIERARCHICALID", HEAD.PACKINGSEQUENCE[0].HIERARCHICALID);
            // Each position carries number, product, delivered quantity and unit; the remaining
            // optional values are empty on export and so left out.
            foreach (_POSITION Item in HEAD.PACKINGSEQUENCE[0].POSITION)
            {
                xmlWriter.WriteStartElement("POSITION");
                _xmlObj.WriteElementString("POSITIONNUMBER", Item.POSITIONNUMBER);
                _xmlObj.WriteElementString("PRODUCT", Item.PRODUCT);
                _xmlObj.WriteElementString("DELIVEREDQUANTITY", Item.DELIVEREDQUANTITY);
                _xmlObj.WriteElementString("DELIVEREDUNIT", Item.DELIVEREDUNIT, true);
                _xmlObj.WriteElementString("ORDEREDQUANTITY", Item.ORDEREDQUANTITY, true);
                _xmlObj.WriteElementString("ORDERUNIT", Item.ORDERUNIT, true);
                _xmlObj.WriteElementString("INVOICEDQUANTITY", Item.INVOICEDQUANTITY, true);
                _xmlObj.WriteElementString("INVOICEUNIT", Item.INVOICEUNIT, true);
                _xmlObj.WriteElementString("CONSUMERUNITCOUNT", Item.CONSUMERUNITCOUNT, true);
                _xmlObj.WriteElementString("CONSUMERUNITCOUNTUNIT", Item.CONSUMERUNITCOUNTUNIT, true);
                _xmlObj.WriteElementString("BATCHNUMBER", Item.BATCHNUMBER, true);
                _xmlObj.WriteElementString("BESTBEFOREDATE", Item.BESTBEFOREDATE, true);
                _xmlObj.WriteElementString("EXPIRYDATE", Item.EXPIRYDATE, true);
                _xmlObj.WriteElementString("PRODUCTIDSUPPLIER", Item.PRODUCTIDSUPPLIER, true);
                _xmlObj.WriteElementString("PRODUCTIDBUYER", Item.PRODUCTIDBUYER, true);
                _xmlObj.WriteElementString("EMPTIESCODE", Item.EMPTIESCODE, true);
                xmlWriter.WriteEndElement();
            }
            xmlWriter.WriteEndElement();//End Tag PACKINGSEQUENCE
            xmlWriter.WriteEndElement();//End Tag HEAD
            #endregion
            #region Завършване на TAG главен тал
            xmlWriter.WriteEndElement();
            #endregion
        }
        #endregion
        #region Импорт на документи
        public void LoadXML(string dataFile)
        {
            // Remembered for CreateOperation, which copies this file next to the database.
            processingFile = dataFile;
            XmlDocument xmlDoc = new XmlDocument();
            // With no resolver, external entities and DTDs named in the file are not fetched.
            xmlDoc.XmlResolver = null;
            try
            {
                ////Зареждане на файла в структурата XmlDocument
                xmlDoc.Load(dataFile);

                // Top level nodes include the declaration and comments. Only nodes whose name
                // contains ORDER, RECADV or DESADV are imported, so a root named ORDERS also
                // passes while INVOICE does not.
                foreach (XmlNode node in xmlDoc.ChildNodes)
                {
                    if (node.Name.Contains("ORDER") || node.Name.Contains("RECADV") || node.Name.Contains("DESADV"))
                        Import(node);
                }
            }
            catch (Exception ex)
            {
                // Load and parse errors are logged, and the instance keeps whatever was parsed
                // before the error.
                Logger.RegisterMessage(this, ex);
            }
            xmlDoc = null;
        }
        /// <summary>
        /// Импорт на данни
        /// </summary>
        public void Import(XmlNode xmlNode)
        {
            // The root name becomes mainDocType, which CreateOperation matches exactly.
            mainDocType = xmlNode.Name;
            // Nested types are cached first because the list branch of ParseNode resolves item
            // types through MyType from this array.
            types = this.GetType().GetNestedTypes();
            //Инициализиране глобалните данни от EDIDocumenteXite и 
            //вложените types(__TAX_HEAD (__TAX_POSITION, __PACKAGE (__POSITION2PACKINGSEQUENCE), __CONDITION,__POSITION (__TAX_POSITION, __CHARACTERISTIC,__CONDITION) и т.н)
            ParseNode(this,xmlNode);
            // Only the exact name ORDER sets the operation type; other roots leave
            // mainOperationType unchanged.
            if (mainDocType == "ORDER") mainOperationType = JalreTia.MIOperation.Order;
        }
        /// <summary>
        /// Попълване на данните в полетата
        /// </summary>
        /// <param name="xmlNode">Xml тал</param>
        void ParseNode(object baseObject,XmlNode xmlNode)
        {
            //От xml файла се взимат таговете съответно ORDER( ListOfProductAtributes e оставен за по-нататък L4L... ) или бележката RECADVnn.xml до краен етап
            foreach(XmlNode xmlChildNode in xmlNode.ChildNodes)
            {
                //Дефиниране на тип из данните
                FieldInfo field = baseObject.GetType().GetField(xmlChildNode.Name);
                // GetField without binding flags sees only public fields and matches names
                // case-sensitively, so an element without a public field of the same name is
                // skipped.
                if (field == null)
                    continue;
                // A field type whose name starts with an underscore is a nested shape to descend
                // into; any other field takes the element's text.
                Type type = field.FieldType;
                //Проверка за потребителски тип
                if (IsMyType(type))
                {
                    //Проверка за възможно подтаг(тал във тал като например таговете HEAD и SUPPLIER)
                    //Само ако има подтаг може да има списък TAG POSITION(в списък от List<>)
                    try
                    {
                        //Проверка за списък
                        if (IsMyTypeList(type)) 
                        {
                            //Дефиниране на търсения тал
                            Type instanceTypeAlocate = MyType("_" + xmlChildNode.Name);
                            //Готовим конструктора от тали
                            Type[] objTypes = new Type[0];
                            // The item type comes from the element name, not the field type: a
                            // POSITION element over a __POSITION field creates _POSITION. When no
                            // nested type named underscore plus element exists, MyType returns
                            // null and the catch logs the exception, skipping that element. Item
                            // types need a public parameterless constructor.
                            ConstructorInfo constructorInfo = instanceTypeAlocate.GetConstructor(objTypes);
                            //Инициализиране на екземпляр от обект
                            object instance = constructorInfo.Invoke(null);

                            //Добавяне на екземпляр към списъка
                            int addIndex=((IList)baseObject.GetType().GetField(xmlChildNode.Name).GetValue(baseObject)).Add(instance);
                            // The new item is fetched back by its index and filled recursively, so
                            // each repeated element adds one item: three POSITION elements give
                            // three entries.
                            object ins = ((IList)baseObject.GetType().GetField(xmlChildNode.Name).GetValue(baseObject))[addIndex];
                            ParseNode(ins, xmlChildNode);
                        }
                        else
                        {
                            // Single objects such as HEAD are filled in place, so the field must
                            // already hold an instance; a null field makes the recursive GetType
                            // throw, which is logged.
                            ParseNode(baseObject.GetType().GetField(xmlChildNode.Name).GetValue(baseObject), xmlChildNode);
                        }
                    }
                    catch(Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                    }
                }
                else
                {
                    // Only string fields accept InnerText; for other types SetValue throws, the
                    // exception is logged, and parsing goes on with the next sibling. A repeated
                    // element overwrites the earlier value.
                    try //Просто ще се съхранят в определения thow, който е директно в типа EDIDocumenteXite или евентуално във вложен тип например като _POSITION
                    {
                        //Записване на данните в обекта baseObject
                        baseObject.GetType().GetField(xmlChildNode.Name).SetValue(baseObject, xmlChildNode.InnerText);
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                    }
                }
                
            }
        }
        /// <summary>
        /// Функция проверяваща типа на дадения type за валидност към EDIDocumenteXite
        /// </summary>
        /// <param name="type">Тип</param>
        /// <returns>при истинност функцията връща истина, а ако е грешно връща лъжа</returns>
        private bool IsMyType(Type type)
        {
            // One leading underscore marks every nested shape, lists included, since a __ name
            // also starts with an underscore.
            if (type.Name.Substring(0, 1) == "_")
                return true;
            else
                return false;
        }
        /// <summary>
        /// Функция проверяваща дали типа е списък от вложени елементи
        /// </summary>
        /// <param name="type">Тип</param>
        /// <returns>при истинност функцията връща истина, а ако е грешно връща лъжа</returns>
        private bool IsMyTypeList(Type type)
        {
            // Two leading underscores mark the list classes, each deriving from List of its single
            // underscore item; ParseNode checks this only after IsMyType.
            if (type.Name.Substring(0, 2) == "__")
                return true;
            else
                return false;
        }
        /// <summary>
        /// Търсене на тип в масива types[]
        /// </summary>
        /// <param name="typeName">Име на тип</param>
        /// <returns></returns>
        private Type MyType(string typeName)
        {
            // Linear search of the cached nested types by exact name, returning null when nothing
            // matches; Import must have filled types first.
            foreach (Type type in types)
                if (type.Name == typeName)
                    return type;
            return null;
        }
        #endregion
        #region Създаване на операции за обработка
        /// <summary>
        /// Създаваме операция 
        /// </summary>
        public void CreateOperation()
        {
            // Switches on the exact root name that Import stored; any other name does nothing.
            switch (mainDocType)
            {
                case "ORDER":
                    CreateOrder();
                    break;
                case "INVOICE":
                    CreateInvoice();
                    break;
                case "DESADV":
                    CreateDespatchAdvice();
                    break;
                case "RECADV":
                    CreateReceivingAdvice();
                    break;
                default:
                    break;
            }
        }
        /// <summary>
        /// Създаваме поръчка 
        /// </summary>
        void CreateOrder()
        {
            //Проверка за клиент
            long id = GetAlternativePartnerID(HEAD.DELIVERYPLACE, HEAD.BUYER);
            // First tries a partner whose Code equals DELIVERYPLACE and whose CardNumber equals
            // BUYER; 1 means no match, and the fallback looks up BUYER as a partner Code. The
            // supplier object is then found by the SUPPLIER code. A partner or object that cannot
            // be found ends the import silently.
            if (id > 1)
            {
                if (JalreTia.GlobalData.WHPro.partners.Find(id) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found)
                    return;
            }
            else
            {
                if (JalreTia.GlobalData.WHPro.partners.Find(GetPartnerID(HEAD.BUYER)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found)
                    return;
            }
            //Проверка първо за обект
            if (JalreTia.GlobalData.WHPro.objects.Find(GetObjectID(HEAD.SUPPLIER)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found)
                return;

            //Убеждаваме се, че поръчката не е обработвана
            string note = "ORDER";
            // The key is ORDER, the partner ID padded to at least four digits, and the document
            // number: partner 7 with number A12 gives ORDER0007A12, while partner 12345 keeps all
            // five digits. It becomes the note and the copy's file name.
            note = note + String.Format("{0:0###}", JalreTia.GlobalData.WHPro.partners.Partner.ID);
            note = note + this.NUMBER;
            // An operation that already carries this note ends the import before anything is
            // created or copied.
            if (OrderExist(note))
                return;

            // The order starts from the partner and object made current by the lookups above, so
            // those Find calls must stay before Init.
            _orderOperation = new OrderOperation(JalreTia.GlobalData.WHPro);
            _orderOperation.Init(JalreTia.GlobalData.WHPro.partners.Partner, JalreTia.GlobalData.WHPro.objects.Object);
            // Document date is the earliest delivery date when given, else the document date, both
            // parsed in the current culture.
            _orderOperation.baseOperation.DocDate = (!String.IsNullOrEmpty(EARLIESTDELIVERYDATE)) ? DateTime.Parse(EARLIESTDELIVERYDATE) : DateTime.Parse(DATE);
            _orderOperation.baseOperation.DocNote = note;
            //Добавяме позиции
            foreach (_POSITION myItem in HEAD.POSITION)
            {

                // Goods are matched by barcode; an unmatched barcode gives ID 1 from GetGoodID.
                int id2 = GetGoodID(myItem.PRODUCT);
                JalreTia.GlobalData.WHPro.goods.Find(id2);
                // Price comes from the file when present, otherwise from the good's sale price in
                // the application.
                double price = (!String.IsNullOrEmpty(myItem.ORDERPRICE)) ? Convert.ToDouble(myItem.ORDERPRICE) : JalreTia.GlobalData.WHPro.GetPriceOut(JalreTia.GlobalData.WHPro.goods.Good);
                double quantity = Convert.ToDouble(myItem.ORDEREDQUANTITY);
                // For production partners with a positive ratio the ordered quantity is scaled: 2
                // ordered with ratio 12 becomes 24.
                if ((JalreTia.GlobalData.WHPro.partners.Partner.Type == Telbebex.Common.CommonModule.PartnerType.ptProduction)
                    && (JalreTia.GlobalData.WHPro.goods.Good.Ratio > 0))
                    quantity *= JalreTia.GlobalData.WHPro.goods.Good.Ratio;
                // Once all positions are added, the source file is copied under the key name,
                // replacing an earlier copy, before Save runs. A failed save only shows the name
                // of the invalid column when one is reported.
                _orderOperation.AddByID(id2, quantity, price);
            }
            //Копирваме данните от настоящият xml
            File.Copy(processingFile, DatabaseCopyPath(note),true);
            //Записваме
            if (!_orderOperation.Save())
                if (_orderOperation.InvalidData.HasValue)
                    MessageBox.Show(_orderOperation.InvalidData.Value.ColumnName);
        }
        /// <summary>
        /// Създаваме фактура 
        /// </summary>
        void CreateInvoice()
        {
        }
        /// <summary>
        /// Създаваме Транспортно известие 
        /// </summary>
        void CreateDespatchAdvice()
        {
        }
        /// <summary>
        /// Създаваме бележка 
        /// </summary>
        void CreateReceivingAdvice()
        {

            #region edited 21.04.2014
            //Проверка за клиент
            JalreTia.GlobalData.WHPro.partners.Find(HEAD.DELIVERYPLACE);
            // Finds sales for the partner picked by DELIVERYPLACE whose note contains ORDERNUMBER
            // and does not yet contain RECADV, using operation type 2. With no match nothing
            // changes.
            DataTable dt = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT DISTINCT [Note], OperType, Acct " +
                "FROM operations " +
                "WHERE OperType = 2 " +
                "AND Note LIKE '%" + EscapeSql(ORDERNUMBER) + "%' " +
                "AND PartnerID = " + JalreTia.GlobalData.WHPro.partners.Partner.ID +" "+
                "AND Note NOT LIKE '%RECADV%'", //  Проверка, че операцията не е обработена по-рано.
                "operations").Tables[0];

            if (dt.Rows.Count < 1)
                return;

            // Only the first matching row is used, even when several accounts match.
            DataRow dr = dt.Rows[0];

            _saleOperation = new SaleOperation(JalreTia.GlobalData.WHPro);
            // The sale is loaded by its account number.
            _saleOperation.baseOperation.LoadOperationFromDatabase(Convert.ToInt32(dr["Acct"]));
            for (int i = 0; i < _saleOperation.RowCount; i++)
            {
                _POSITION myItem;

                Telbebex.Operations.OperationData myRow = _saleOperation.baseOperation.GetOperationRow(i);

                // Rows are matched to positions of the first packing sequence by PRODUCT equal to
                // the row's first barcode; HEAD must hold at least one packing sequence from the
                // file.
                myItem = HEAD.PACKINGSEQUENCE[0].POSITION.Find(myItem1 => myItem1.PRODUCT == myRow.Barcode1);
                if (myItem != null)
                {
                    // Accepted quantity replaces the row quantity; otherwise a delta is added. A
                    // row quantity of 10 with ACCEPTEDQUANTITY 9 becomes 9; with only
                    // DELTAQUANTITY -2 it becomes 8.
                    if (!String.IsNullOrEmpty(myItem.ACCEPTEDQUANTITY))
                    {
                        myRow.Quantity = Convert.ToDouble(myItem.ACCEPTEDQUANTITY);
                    }
                    else
                    {
                        if (!String.IsNullOrEmpty(myItem.DELTAQUANTITY))
                        {
                            myRow.Quantity += Convert.ToDouble(myItem.DELTAQUANTITY);
                        }
                    }
                }
                // Every row is written back, matched or not, so unmatched rows keep their values.
                _saleOperation.baseOperation.ModifyOperationRow(i, myRow);
            }
            if (_saleOperation.Save())
            {
                // After a successful save the note gets a prefix of RECADV, the partner ID as four
                // digits, NUMBER and a semicolon before the old note, such as RECADV0007R5;old
                // note. The query above excludes notes containing RECADV, so the same sale is not
                // adjusted again.
                JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = 'RECADV" + _saleOperation.baseOperation.PartnerID.ToString("0000") + EscapeSql(NUMBER) + ";" + EscapeSql(dr["Note"].ToString()) + "'" +
                    " WHERE OperType = 2" +
                    " AND Acct = " + dr["Acct"].ToString()); //  Индикация, че е обработена. За да не се обработи втори път тази операция.
                // The file copy uses the same RECADV key, with the partner ID padded to at least
                // four digits, and happens only after a successful save.
                string note = "RECADV";
                note = note + String.Format("{0:0###}", _saleOperation.baseOperation.PartnerID);
                note = note + NUMBER;
                File.Copy(processingFile, DatabaseCopyPath(note), true); // xml-а да е в същата директория, където е mdb-ката
            }
            #endregion
        }
        #endregion
        #region Хелпъри бази данни
        /// <summary>
        /// Път за копие на xml файла в директорията на базата данни
        /// </summary>
        /// <param name="note">Име на файла без разширение</param>
        /// <returns>Пълен път на копието</returns>
        private string DatabaseCopyPath(string note)
        {
            string fileName = note + ".xml";
            // Names with characters not allowed in file names, such as a slash in NUMBER, are
            // refused with ArgumentException before any copy is made.
            if (fileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                throw new ArgumentException("Invalid file name: " + fileName);
            return XmlDatabaseFolder + "\\" + fileName;
        }
        /// <summary>
        /// Удвояване на апострофите в стойност за SQL заявка
        /// </summary>
        /// <param name="value">Стойност</param>
        /// <returns>Стойност, годна за поставяне в кавички</returns>
        static string EscapeSql(string value)
        {
            // Doubles each apostrophe so the value can sit inside single quotes: a'b becomes a''b.
            // Null stays null, which concatenates as empty text.
            return (value == null) ? null : value.Replace("'", "''");
        }
        /// <summary>
        /// Проверка дали поръчката е обработена
        /// </summary>
        /// <param name="id">ID от Xml</param>
        /// <returns>Истина или Лъжа</returns>
        bool OrderExist(string id)
        {
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT a.Acct" +
                " FROM operations a" +
                " WHERE a.OperType = 19" +
                " AND a.Note = '" + EscapeSql(id) + "'",
                "operations");
            // True when an operation of type 19 already has exactly this note.
            return (ds.Tables[0].Rows.Count > 0);
        }
        /// <summary>
        /// Проверка дали операцията е обработена
        /// </summary>
        /// <param name="id">ID от Xml</param>
        /// <returns>Истина или Лъжа</returns>
        bool SaleExist(string id)
        {
            // Looks for type 2 operations whose note is 'DespatchAdvice ' followed by the id.
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT a.Acct" +
                " FROM operations a" +
                " WHERE a.OperType = 2" +
                " AND a.Note = 'DespatchAdvice " + EscapeSql(id) + "'",
                "operations");
            return (ds.Tables[0].Rows.Count > 0);
        }
        /// <summary>
        /// Получаване ID на артикул по баркод
        /// </summary>
        /// <param name="parameter">Баркод</param>
        /// <returns>ID на артикула или 1</returns>
        int GetGoodID(string parameter)
        {
            // 1 is the result for no match or a null ID, the same value each lookup here returns
            // in that case.
            int result = 1;
            // Barcode1 and Barcode2 must match exactly, while Barcode3 only has to contain the
            // value; an empty barcode therefore matches any Barcode3, and with several matches the
            // first row returned is used.
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT goods.ID as ID FROM goods WHERE Barcode1 ='" + EscapeSql(parameter) + "' OR  Barcode2 ='" + EscapeSql(parameter) + "' OR Barcode3 LIKE '%" + EscapeSql(parameter) + "%' ",
                "goods");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                result = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return result;
        }
        /// <summary>
        /// Получаване ID на контрагент по код
        /// </summary>
        /// <param name="parameter">Код</param>
        /// <returns>ID на контрагента или 1</returns>
        long GetPartnerID(string parameter)
        {
            // Exact Code match; 1 for no row or a null ID, which is why callers only accept IDs
            // above 1.
            int result = 1;
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Code ='" + EscapeSql(parameter) + "'", "partners");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                result = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return result;
        }
        /// <summary>
        /// Получаване ID на обект по код
        /// </summary>
        /// <param name="parameter">Код</param>
        /// <returns>ID на обекта или 1</returns>
        long GetObjectID(string parameter)
        {
            int result = 1;
            // Same pattern, by object Code.
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects WHERE Code ='" + EscapeSql(parameter) + "'", "objects");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                result = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return result;
        }

        /// <summary>
        /// Получаване ID на алтернативен контрагент по код и номер на карта
        /// </summary>
        /// <param name="code">Код</param>
        /// <param name="cardNumber">Номер на карта</param>
        /// <returns>ID на контрагента или 1</returns>
        long GetAlternativePartnerID(string code, string cardNumber)
        {
            int result = 1;
            // CardNumber and Code must both match exactly.
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE CardNumber ='" + EscapeSql(cardNumber) + "' AND Code ='" + EscapeSql(code) + "'", "partners");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                result = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return result;
        }
            #endregion

        #region Хелпъри конвертираща информация
        /// <summary>
        /// Получаване на датата на последната редакция на операцията
        /// </summary>
        /// <param name="operType">Типа на операцията</param>
        /// <param name="operationNumber">Номера на операцията</param>
        /// <returns>Дата и час</returns>
        DateTime GetLastEditTime(JalreTia.MIOperation operType, long operationNumber)
        {
            DateTime result = DateTime.Now;
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                "SELECT UserRealTime FROM operations a WHERE OperType = " + ((int)operType).ToString() + " AND Acct = " + operationNumber.ToString(),
                "operations");
            if (ds.Tables[0].Rows.Count > 0)
                result = (DateTime)ds.Tables[0].Rows[0]["UserRealTime"];
            return result;
        }
        /// <summary>
        /// Конвертира мерната единица в универсален формат
        /// </summary>
        /// <param name="measure">Мерна единица в базата данни</param>
        /// <returns>Конвертираната форма</returns>
        string GetUnifiedMeasure(string measure)
        {
            string result = "PCE";
            // Exact, case-sensitive match on the stored measure text: кг and кг. give KGM, литър,
            // л and л. give LTR, and anything else, null or other spellings included, gives PCE.
            switch (measure)
            {
                case "кг.":
                case "кг":
                    result = "KGM";
                    break;
                case "литър":
                case "л":
                case "л.":
                    result = "LTR";
                    break;
                default:
                    result = "PCE";
                    break;
            }
            return result;
        }
        /// <summary>
        /// Получаване на данни по основен индификатор
        /// </summary>
        /// <param name="ID">Основен индификатор</param>
        /// <param name="Field">Поле за търсената информация</param>
        /// <param name="Table">Таблица за информацията</param>
        /// <returns>Търсената информация в поле Field</returns>
        static string GetDataByID(string ID, string Field, string Table)
        {
            // Field, table and ID go into the SQL text as given, and the scalar result becomes
            // text; FillInvoice uses it to read VATValue from VATGroups.
            return JalreTia.GlobalData.WHPro.dbApp.ExecuteScalar("SELECT " + Field + " FROM " + Table + " WHERE ID = " + ID).ToString();
        }
        #endregion

        #region Внтрешни класове за преносимост на данните!
        /// <summary>
        /// Атрибутите на заглавната част
        /// </summary>
        public class _HEAD
        {
            ////Основни
            /// <summary>
            /// Наш контрагент
            /// </summary>
            public string SUPPLIER;
            /// <summary>
            /// Контрагент получател
            /// </summary>
            public string BUYER;           // Контра

            /// <summary>
            /// Party fields are plain strings; on import each takes the element of the same name
            /// inside HEAD, such as the DELIVERYPLACE and BUYER that CreateOrder uses to find the
            /// partner.
            /// </summary>
            public string DELIVERYPLACE;
            public string FINALRECIPIENT;
            public string ORDERPARTNER;
            public string LOGISTICPARTNER;
            public string SENDER;
            public string RECIPIENT;
            public string EDIINTERCHANGEID;
            public string EDIMESSAGE;
            public string SUPPLIERNUMBER;
            //RECADVnn.xml
            public string SUNAME;
            public string SUCITY;
            public string SUSTREET;
            public string SUEIK;
            public string SUVATID;
            public string SUZIP;
            public string SUCOUNTRY;
            //INVOICEnn.xml
            public string BYNAME;
            public string BYCITY;
            public string BYSTREET;
            public string BYEIK;
            public string BYVATID;
            public string BYZIP;
            public string BYCOUNTRY;
            public string ISSUEROFINVOICE;
            /// <summary>
            /// Packing sequences read from DESADV or RECADV files; CreateReceivingAdvice and
            /// WriteDespatchAdvice read only the first.
            /// </summary>
            public __PACKINGSEQUENCE PACKINGSEQUENCE;
            public string INVOICEPARTNER;
            /// <summary>
            /// Invoice and order positions; despatch advice positions sit under PACKINGSEQUENCE
            /// instead.
            /// </summary>
            public __POSITION POSITION;
            #region Конструктори
            /// <summary>
            /// Creates both lists so the Fill methods and ParseNode can add items without null
            /// checks.
            /// </summary>
            public _HEAD()
            {
                POSITION = new __POSITION();
                PACKINGSEQUENCE = new __PACKINGSEQUENCE();
            }
            #endregion
        }
        /// <summary>
        /// List wrapper whose double underscore name lets ParseNode treat the PACKINGSEQUENCE field
        /// as a list of _PACKINGSEQUENCE items.
        /// </summary>
        public class __PACKINGSEQUENCE : List<_PACKINGSEQUENCE>
        {
            public __PACKINGSEQUENCE() : base() { }
        }
        public class _PACKINGSEQUENCE //DESADVnn.xml
        {
            public string HIERARCHICALID;
            public string HIERARCHICALPARENTID;
            /// <summary>
            /// A single object, not a list: repeated PACKAGE elements overwrite the same instance's
            /// fields.
            /// </summary>
            public _PACKAGE PACKAGE;
            public _POSITION2PACKINGSEQUENCE POSITION2PACKINGSEQUENCE;
            public __POSITION POSITION;
            public _PACKAGE PACKAGES;
            #region Конструктори
            /// <summary>
            /// Every nested member is created up front, so ParseNode can descend into PACKAGE,
            /// POSITION2PACKINGSEQUENCE and PACKAGES as existing objects and add items to POSITION.
            /// </summary>
            public _PACKINGSEQUENCE()
            {
                PACKAGE = new _PACKAGE();
                POSITION2PACKINGSEQUENCE = new _POSITION2PACKINGSEQUENCE();
                POSITION = new __POSITION();
                PACKAGES = new _PACKAGE();
            }
            #endregion
        }
        public class __PACKAGE : List<_PACKAGE>
        {
            public __PACKAGE() : base() { }
        }
        public class _PACKAGE//DESADVnn.xml
        {
            public string SSCC;
            public string PACKAGETYPE;
            public string PACKAGECOUNT;
            public string TYPENUMBER;
            public string HANDLINGINFO;
            public string LENGTH;
            public string WIDTH;
            public string HEIGHT;
            public string GROSSWEIGHT;
            public string DELTAQUANTITYTYPE;
            public string DELTAQUANTITY;
        }
        public class __POSITION2PACKINGSEQUENCE : List<_POSITION2PACKINGSEQUENCE>
        {
            public __POSITION2PACKINGSEQUENCE() : base() { }
        }
        public class _POSITION2PACKINGSEQUENCE//DESADVnn.xml
        {
            public string POSITIONNUMBER;
            public string DELIVERQUANTITY;
            public string INVOICEDQUANTITY;
            public string BESTBEFOREDATE;
            public string EXPIRYDATE;
            public string BATCHNUMBER;
        }
        /// <summary>
        /// Атрибутите на DESCOUNT(ORDER,...nn.xml)
        /// </summary>
        public class __DISCOUNTS : List<_DISCOUNTS>
        {
            public __DISCOUNTS() : base() { }
        }
        /// <summary>
        /// Item type for DISCOUNTS; MyType finds it because its name is one underscore plus the
        /// list element name.
        /// </summary>
        public class _DISCOUNTS
        {
            public string DISCOUNT;
            public string DAYS;
        }
        /// <summary>
        /// Атрибутите на PACKINGSEQUENCE(ORDER,...nn.xml)
        /// </summary>
        public class __POSITION : List<_POSITION>
        {
            public __POSITION() : base() { }
        }
        /// <summary>
        /// One line item shared by orders, despatch advices, receiving advices and invoices; each
        /// flow sets or reads only some of these fields, and the rest stay null.
        /// </summary>
        public class _POSITION
        {
            public string POSITIONNUMBER;
            public string PRODUCT;
            public string DELIVEREDQUANTITY;//DESADVnn.xml
            public string DELIVERQUANTITY;//DESADVnn.xml
            public string DELIVEREDUNIT;
            public string ORDEREDQUANTITY;
            public string ORDERUNIT;
            public string INVOICEDQUANTITY;//INVOICEnn.xml
            public string INVOICEUNIT;//INVOICEnn.xml
            public string CONSUMERUNITCOUNT;
            public string CONSUMERUNITCOUNTUNIT;
            public string PRODUCTIDSUPPLIER;
            public string PRODUCTIDBUYER;//INVOICEnn.xml
            public string FREESUM;//INVOICEnn.xml
            public string FREESUMUNIT;//INVOICEnn.xml
            public string UNITPRICE;//INVOICEnn.xml
            public string PRICEBASISUNIT;//INVOICEnn.xml
            public string PRICEBASISUNITUNIT;//INVOICEnn.xml
            public string GROSSPRICE;//INVOICEnn.xml
            public string GROSSPRICEBASISUNIT;//INVOICEnn.xml
            public string GROSSPRICEBASISUNITUNIT;//INVOICEnn.xml
            public string AMOUNT;
            public string BARRELVALUE;//INVOICEnn.xml
            public string DISCOUNTPAYMENT;//INVOICEnn.xml
            public string EMPTIESCODE;
            public string ISDISPLAY;//INVOICEnn.xml
            public string SPECIALCOND;//INVOICEnn.xml
            public __TAX_POSITION TAX;//INVOICEnn.xml
            public __CONDITION_POSITION CONDITION;//INVOICEnn.xml
            /// <summary>
            /// ORDERPRICE and ORDEREDQUANTITY drive CreateOrder, where an empty price falls back to
            /// the good's own price.
            /// </summary>
            public string ORDERPRICE;
            public string ORDERPRICEBASIS;
            public string ORDERPRICEUNIT;
            public string CLAIMEDDELIVERYDATE;
            public string CLAIMEDDELIVERYTIME;
            public string DELIVERYPLACE;
            public string REMAININGDAYS;
            public string INFOCODED;
            public string INFO;
            public string CAMPAIGNNUMBER;
            public string EARLIESTDELIVERYDATE;
            public string LATESTDELIVERYDATE;
            public string LATESTDELIVERYTIME;
            /// <summary>
            /// Single object created by the constructor, so repeated CHARACTERISTIC elements
            /// overwrite each other.
            /// </summary>
            public _CHARACTERISTIC CHARACTERISTIC;
            /// <summary>
            /// ACCEPTEDQUANTITY and DELTAQUANTITY adjust sale rows in CreateReceivingAdvice; the
            /// accepted value wins when both are present.
            /// </summary>
            public string ACCEPTEDQUANTITY;
            public string DELTAQUANTITYTYPE;
            public string DELTAQUANTITY;
            public string ACCEPTEDUNIT;
            public string BATCHNUMBER;
            public string BESTBEFOREDATE;
            public string EXPIRYDATE;
            public string AMOUNTTYPE;
            public string PDESCRIPTION;//INVOICEnn.xml
            public string POSITIONNUMBERSOURCE;//INVOICEnn.xml
            #region Конструктори
            /// <summary>
            /// The tax and condition lists and the characteristic object are created so FillInvoice
            /// can add entries at once and ParseNode can descend into them.
            /// </summary>
            public _POSITION()
            {
                TAX = new __TAX_POSITION();
                CONDITION = new __CONDITION_POSITION();
                CHARACTERISTIC = new _CHARACTERISTIC();
            }
            #endregion
        }
        public class __CHARACTERISTIC : List<_CHARACTERISTIC>
        {
            public __CHARACTERISTIC() : base() { }
        }
        public class _CHARACTERISTIC
        {
            public string CODE;
            public string DESCRIPTION;
            public string DESCRIPTIONID;
            public string LISTAGENCY;
            public string LISTID;
        }
        public class __CONDITION_POSITION : List<_CONDITION_POSITION>
        {
            public __CONDITION_POSITION() : base() { }
        }
        /// <summary>
        /// Per position price condition; FillInvoice sets service DI, type A or C, the amount and
        /// the percentage, leaving the rate fields null.
        /// </summary>
        public class _CONDITION_POSITION
        {
            public string SPECIALSERVICES;
            public string TYPE;
            public string AMOUNT;
            public string PERCENTAGE;
            public string CALCULATIONSEQUENCE;
            public string RATETYPE;
            public string RATEPERUNIT;
            public string UNITPRICEBASE;
        }
        public class __CONDITION_HEAD : List<_CONDITION_HEAD>
        {
            public __CONDITION_HEAD() : base() { }
        }
        public class _CONDITION_HEAD
        {
            public string SPECIALSERVICES;
            public string TYPE;
            public string AMOUNT;
        }
        public class __TAX_HEAD : List<_TAX_HEAD>
        {
            public __TAX_HEAD() : base() { }
        }
        /// <summary>
        /// Per rate total; FillInvoice keeps its amounts as text with four decimals while summing
        /// and two once done.
        /// </summary>
        public class _TAX_HEAD
        {
            public string FUNCTION;
            public string TAXTYPECODE;
            public string TAXRATE;
            public string TAXABLEAMOUNT;
            public string TAXAMOUNT;
            public string TAXACCOUNTIDENTIFICATION;
        }
        public class __TAX_POSITION : List<_TAX_POSITION>
        {
            public __TAX_POSITION() : base() { }
        }
        /// <summary>
        /// Per position VAT entry, written inside its POSITION element.
        /// </summary>
        public class _TAX_POSITION
        {
            public string FUNCTION;
            public string TAXTYPECODE;
            public string TAXACCOUNTIDENTIFICATION;
            public string TAXRATE;
            public string PTAXAMOUNT;
        }
        #endregion

        /// <summary>
        /// Holds the writer given at construction and writes child elements to it, with an option
        /// to leave out blank values.
        /// </summary>
        internal class xmlObj
        {
            XmlWriter _xmlWriter;
            public xmlObj(XmlWriter xmlWriter)
            {
                this._xmlWriter = xmlWriter;
            }
            /// <summary>
            /// Функция за спецификация на таговете на xml записа
            /// </summary>
            /// <param name="elementName">Име на таг</param>
            /// <param name="elementValue">Стойености на таг</param>
            /// <param name="dontWriteEmpty">Не записва празни полета true или false</param>
            public void WriteElementString(string elementName, string elementValue,bool dontWriteEmpty)
            {
                // With dontWriteEmpty true, null, empty and whitespace-only values write nothing,
                // so '  ' is skipped; with false every value is written as it is.
                if (String.IsNullOrEmpty(elementValue) && dontWriteEmpty) return;
                if ((elementValue == null || elementValue.Trim().Length == 0) && dontWriteEmpty) return;
                WriteElementString(elementName, elementValue);
            }
            public void WriteElementString(string elementName, string elementValue)
            {
                // Writes a complete element with text content; a null value gives an empty
                // element, and the writer escapes special characters in the text.
                _xmlWriter.WriteElementString(elementName, elementValue);
            }
            
        }
    }
}

/*
 * Exports warehouse sales and stock to XML files and imports orders from XML files into the
 * warehouse system. For export, FillOperation first queries the database and fills the SendSales
 * or SendStock lists, then WriteDocumentToXml picks which of those public fields to write and
 * WriteObjToXML walks it by reflection. For import, LoadXML parses a file into ReceiveOrders
 * through ParseNode, and CreateOperation then turns each parsed order into a saved order
 * operation. Both directions rely on the naming scheme of the nested classes: a type whose name
 * starts with one underscore is a nested record, and one with two underscores is a list of
 * records. Lookups change the shared current partner, good and object held in GlobalData.WHPro, so
 * later lines read whatever the last Find selected.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Data;
using JalreTia;
using JalreTia.Operations;
using JalreTia.Managers;

namespace ImportExportEDIDisco
{
    public class EDIDocumentDisco
    {
        public string mainDocType = "";
        /// <summary>
        /// Chooses the work done by FillOperation and WriteDocumentToXml; CreateOrder sets it to
        /// Order for every imported order.
        /// </summary>
        public MIOperation mainOperationType;
        /// <summary>
        /// Used as the account number in FillInvoice's query when mainDocumentID is -1, and
        /// overwritten there with the invoice number that was read.
        /// </summary>
        public Int64 mainOperationNumber = 0;
        /// <summary>
        /// The value -1 makes FillInvoice read the sale directly from the operations table; any
        /// other value is looked up as a documents row ID.
        /// </summary>
        public int mainDocumentID = 0;
        private XmlWriter xmlWriter;
        private OrderOperation _orderOperation = null;
        private SaleOperation _saleOperation = null;
        string matchString;
        /// <summary>
        /// Set by LoadXML and read by CreateOrder, which builds order notes from its file name and
        /// copies the file afterwards, so LoadXML must run first.
        /// </summary>
        string processingFile = null;

        /// <summary>
        /// Destination folder for the copy of each processed import file.
        /// </summary>
        public string XmlDatabaseFolder;
        
        private bool IsVATIncluded;
        private bool IsVATRegistered;

        public string XmlFileName;
        /// <summary>
        /// Holds the name of the public field (SendSales or SendStock) that WriteToXML serializes;
        /// it must match a field name exactly because it is resolved with GetMember.
        /// </summary>
        string objectType;

        /// <summary>
        /// Filter by goods groups for getting sales documents
        /// </summary>
        public string GoodsGroups;
        /// <summary>
        /// Server inventory object
        /// </summary>
        public string ServerObject;

        /// <summary>
        /// Field for correlation of goods
        /// </summary>
        public string GoodIDField;
        /// <summary>
        /// Field for correlation of partners
        /// </summary>
        public string PartnerIDField;

        /// <summary>
        /// Field names here and in the nested classes double as XML element names: ParseNode and
        /// WriteObjToXML map elements to fields by exact name.
        /// </summary>
        public _ReceiveOrders ReceiveOrders;
        public _SendSales SendSales;
        public _SendStock SendStock;

        private xmlObj _xmlObj;

        /// <summary>
        /// Root for imported orders; an XML root element named ReceiveOrders is parsed into this
        /// field, with each Order and OrderLines element appending one entry.
        /// </summary>
        public class _ReceiveOrders
        {
            public __Order Order;
            public __OrderLines OrderLines;

            public _ReceiveOrders()
            {
                Order = new __Order();
                OrderLines = new __OrderLines();
            }
        }

        /// <summary>
        /// The double underscore prefix marks these as lists for IsMyTypeList, so each matching XML
        /// element adds a new item instead of filling a single object.
        /// </summary>
        public class __Order : List<_Order> { }
        public class __OrderLines : List<_OrderLines> { }

        //entry
        public class _Order
        {
            public string OrderNumber;
            public string OrderDate;
            public string DeliveryDate;

            //Client info
            public string OutletCode;
            public string OutletName;
            public string OutletPhone;
            public string DistributorOutletCode;
            public string DistributorOutletName;

            //Sales Rep info
            public string SalesRepresentative;
            public string SalesRepresentativePhone;
            public string SalesRepresentativeEmail;

            public string SalesDocument;

            public string DistributorNotes;
        }
        /// <summary>
        /// Order lines are linked to their order only by OrderNumber; CreateOrder gathers them with
        /// a match on that value.
        /// </summary>
        public class _OrderLines
        {
            //entry
            public string OrderNumber;
            public string OrderLineNumber;

            public string SKUCode;
            public string SKUName;
            public string SKUMeasureUnit;
            public string Quantity;

            public string DistributorItemCode;
            public string DistributorItemName;
            public string DistributorItemMeasureUnit;
            public string DistributorQuantity;

            public string Promotion;
        }

        /// <summary>
        /// Written under a SendSales element, holding every SalesDocument followed by every
        /// SalesDocumentLine with no extra wrapper around each list.
        /// </summary>
        public class _SendSales
        {
            public __SalesDocument SalesDocument;
            public __SalesDocumentLine SalesDocumentLine;

            public _SendSales()
            {
                SalesDocument = new __SalesDocument();
                SalesDocumentLine = new __SalesDocumentLine();
            }
            public string ToNameString()
            {
                return "SALES";
            }
        }

        public class __SalesDocument : List<_SalesDocument> { }
        public class __SalesDocumentLine : List<_SalesDocumentLine> { }

        //main docs
        public class _SalesDocument
        {
            public string DocumentID;
            public string DocumentNumber;
            public string DocumentDate;

            //Client info
            public string DistributorOutletCode;
            public string DistributorOutletName;
            public string DistributorOutletCity;
            public string DistributorOutletAddress;

            public string CompanyName;
            public string CompanyAddress;
            public string CompanyIDNumber;
        }
        //lines
        public class _SalesDocumentLine
        {
            //entry
            public string DocumentID;
            public string DocumentLine;

            public string InvoiceNumber;
            public string InvoiceDate;

            public string DistributorItemCode;
            public string DistributorItemName;
            public string MeasureUnit;
            public string BottleCount;
            public string DistributorQuantity;

            public string WarehouseCode;

            public string OrderNumber;
            public string OrderLineNumber;

            public string Promotion;
            
        }

        /// <summary>
        /// Written under a SendStock element, with one Stock element per stocked good.
        /// </summary>
        public class _SendStock
        {
            public __Stock Stock;

            public _SendStock()
            {
                Stock = new __Stock();
            }
            public string ToNameString()
            {
                return "STOCK";
            }
        }
        public class __Stock : List<_Stock> { }

        public class _Stock
        {
            public string StockDate;
            public string DistributorItemCode;
            public string DistributorItemName;
            public string MeasureUnit;
            public string BottleCount;
            public string WarehouseCode;
            public string DistributorQuantity;
        }

        /// <summary>
        /// Reads the VAT flags from global configuration and creates empty lists, so Fill and
        /// Import methods can add to them at once.
        /// </summary>
        public EDIDocumentDisco()
        {
            mainDocType = "";
            IsVATRegistered = GlobalData.WHPro.config.VATRegistration;
            IsVATIncluded = GlobalData.WHPro.config.VATPrice;
            //инициализирай класовете
            SendSales=new _SendSales();
            ReceiveOrders = new _ReceiveOrders();
            SendStock = new _SendStock();
        }

        /// <summary>
        /// DocType is kept in mainDocType, which FillStock later trims to get its goods group list.
        /// </summary>
        public EDIDocumentDisco(string DocType)
        {
            mainDocType = DocType;
            //инициализирай класовете
            SendSales = new _SendSales();
            ReceiveOrders = new _ReceiveOrders();
            SendStock = new _SendStock();
            IsVATIncluded = GlobalData.WHPro.config.VATPrice;
            IsVATRegistered = GlobalData.WHPro.config.VATRegistration;
        }

        public void Export(string FolderToWrite)
        {
            WriteDocumentToXml(FolderToWrite);
        }

        /// <summary>
        /// Dispatches on mainOperationType; CreditNote and any unlisted type leave the lists
        /// untouched.
        /// </summary>
        public void FillOperation()
        {
            switch (mainOperationType)
            {
                case MIOperation.Request:
                    FillOrder();
                    break;
                case MIOperation.Sale:
                    FillInvoice();
                    break;
                case MIOperation.DespatchAdvice:
                    FillDespatchAdvice();
                    break;
                case MIOperation.ReceivingAdvice:
                    FillReceivingAdvice();
                    break;
                case MIOperation.StockTaking:
                    FillStock();
                    break;
                case MIOperation.CreditNote:
                    break;
                default:
                    break;
            }
        }

        private void FillOrder()
        { }

        /// <summary>
        /// Builds one sales document with its lines from a stored sale, limited to goods whose
        /// group appears in GoodsGroups.
        /// </summary>
        private void FillInvoice()
        {
            string sqlString = "";
            // When mainDocumentID is -1, InvoiceNumber is taken from Acct, so the document and
            // invoice numbers are the same account number.
            if (mainDocumentID == -1)
            {
                sqlString = "SELECT TOP 1 Acct , Acct AS InvoiceNumber, 2 AS OperType, Date AS InvoiceDate FROM operations " + 
                            "WHERE Acct = " + mainOperationNumber + " AND OperType = 2";
            }
            else
            {
                sqlString = "SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType," +
                            "ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place " +
                            "FROM documents WHERE ID = " + mainDocumentID;
            }
            DataSet dsArticles = GlobalData.WHPro.dbApp.ExecuteDataset(sqlString, "documents");

            // No matching row leaves SendSales unchanged and writes nothing for this call.
            if (dsArticles.Tables[0].Rows.Count == 0) return;
            
            DataRow rArticle = dsArticles.Tables[0].Rows[0];
            int operType = Convert.ToInt32(rArticle["OperType"]);
            int acct=Convert.ToInt32(rArticle["Acct"]);
            mainOperationNumber = Convert.ToInt64(rArticle["InvoiceNumber"]);

            _SalesDocument _sales = new _SalesDocument();


            SaleOperation _tempSale = new SaleOperation(GlobalData.WHPro);
            // Loading the full sale supplies the partner ID and object ID that are used below.
            _tempSale.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.Sale, acct);
            
            _sales.DocumentID = rArticle["Acct"].ToString();
            _sales.DocumentNumber = rArticle["Acct"].ToString();
            // DateTime.Parse uses the current culture to read the stored date, which is then
            // rewritten as day.month.year.
            _sales.DocumentDate = DateTime.Parse(rArticle["InvoiceDate"].ToString()).ToString("dd.MM.yyyy");

            GlobalData.WHPro.partners.Find(_tempSale.baseOperation.PartnerID);
            
            // A partner with a card number may stand for another partner: the card number is
            // searched in PartnerIDField, and a result above 1 replaces the current partner;
            // GetPartnerID returns 1 on no match, so 1 counts as not found.
            if (!string.IsNullOrEmpty(GlobalData.WHPro.partners.Partner.CardNumber))
            {
                long subpartnerId = GetPartnerID(GlobalData.WHPro.partners.Partner.CardNumber);
                if(subpartnerId>1)
                    GlobalData.WHPro.partners.Find(subpartnerId);
            }

            _sales.DistributorOutletCode = GetPartnerIDFieldvalue(GlobalData.WHPro.partners.Partner.ID);
            _sales.DistributorOutletName = GlobalData.WHPro.partners.Partner.DisplayCompany;
            _sales.DistributorOutletCity = GlobalData.WHPro.partners.Partner.City;
            _sales.DistributorOutletAddress = GlobalData.WHPro.partners.Partner.DisplayAddress;

            _sales.CompanyAddress = GlobalData.WHPro.partners.Partner.DisplayAddress;
            _sales.CompanyName = GlobalData.WHPro.partners.Partner.DisplayCompany;
            _sales.CompanyIDNumber = GlobalData.WHPro.partners.Partner.Bulstat;
            

            SendSales.SalesDocument.Add(_sales);

            // Only operations of the same type and account are read, filtered by goods group
            // membership; GoodsGroups is inserted as given inside IN (...).
            DataTable dsDoc = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, Discount FROM operations " + 
                "WHERE OperType = " + operType + " AND Acct = " + acct + " AND GoodID IN (SELECT ID FROM goods WHERE GroupID IN (" + this.GoodsGroups + "))", "operations").Tables[0];

            foreach (DataRow rDoc in dsDoc.Rows)
            {
                _SalesDocumentLine _salesLine = new _SalesDocumentLine();
                // Selecting the good makes GlobalData.WHPro.goods.Good the source for the name,
                // measure, ratio and code set on this line.
                GlobalData.WHPro.goods.Find(Convert.ToInt32(rDoc["GoodID"]));

                double quantity = 1;
                double discount=Convert.ToDouble(rDoc["Discount"]);
                
                _salesLine.DocumentID = _sales.DocumentID;
                // Numbering comes from the list size before adding, so the first line gets "1",
                // the second "2", and so on.
                _salesLine.DocumentLine = (SendSales.SalesDocumentLine.Count + 1).ToString("0");

                // Sales read directly from operations carry empty invoice fields.
                _salesLine.InvoiceNumber = mainDocumentID == -1 ? "" : rArticle["InvoiceNumber"].ToString();
                _salesLine.InvoiceDate = mainDocumentID == -1 ? "" : _sales.DocumentDate;
                _salesLine.MeasureUnit = GetUnifiedMeasure(GlobalData.WHPro.goods.Good.Measure1);
                _salesLine.BottleCount = (GlobalData.WHPro.goods.Good.Ratio).ToString("0");
                _salesLine.DistributorItemCode = GetGoodIDFieldvalue(GlobalData.WHPro.goods.Good.ID);

                _salesLine.DistributorItemName = GlobalData.WHPro.goods.Good.DisplayName;
                // For client partners the stored quantity is converted into packs by dividing by
                // Ratio, e.g. 24 units with Ratio 6 gives "4.000"; a Ratio of 0 skips the division
                // and writes the raw quantity.
                if (GlobalData.WHPro.partners.Partner.Type == Telbebex.Common.CommonModule.PartnerType.Client && GlobalData.WHPro.goods.Good.Ratio != 0)
                {
                    _salesLine.DistributorQuantity =
                        (Convert.ToDouble(rDoc["Quantity"]) / GlobalData.WHPro.goods.Good.Ratio).ToString("0.000");
                }
                else
                {
                    _salesLine.DistributorQuantity = Convert.ToDouble(rDoc["Quantity"]).ToString("0.000");
                }

                // Every line gets the warehouse code of the sale's object, looked up again for
                // each line.
                GlobalData.WHPro.objects.Find(_tempSale.baseOperation.ObjectID);
                _salesLine.WarehouseCode = GlobalData.WHPro.objects.Object.Code;

                _salesLine.OrderLineNumber = "";
                _salesLine.OrderNumber = "";
                _salesLine.Promotion = "0";
                
                SendSales.SalesDocumentLine.Add(_salesLine);
                
            }
            _tempSale.Clear();
        }
        
        /// <summary>
        /// Fills SendStock with every good in the chosen groups that has a positive quantity in the
        /// server object, dated today.
        /// </summary>
        private void FillStock()
        {
            // Drops the first and last character of mainDocType and uses the rest as the goods
            // group list inside IN (...); Substring throws if mainDocType has fewer than two
            // characters.
            string temp = mainDocType.Substring(1, mainDocType.Length - 2);

            // The server object is found by name; no match or a null ID falls back to object 1.
            object obj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 Objects.ID FROM Objects WHERE Objects.Name = '" + EscapeSqlText(ServerObject) + "'");

            string ServerObjectID = obj != null && !(obj is DBNull) ? obj.ToString() : null;
            if (string.IsNullOrEmpty(ServerObjectID)) ServerObjectID = "1";

            GlobalData.WHPro.objects.Find(Convert.ToInt32(ServerObjectID)); 

            // The join with store limits rows to the selected object and skips goods with zero or
            // negative quantity.
            System.Data.DataSet dsDoc = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goods.ID, store.Qtty FROM goods,store WHERE " +
                "goods.GroupID IN (" + temp + ") AND store.Qtty>0 " +
                "AND store.GoodID = goods.ID AND store.ObjectID = " + GlobalData.WHPro.objects.Object.ID, "goods");
            string docDate = DateTime.Now.ToString("dd.MM.yyyy");

            foreach (DataRow rDoc in dsDoc.Tables[0].Rows)
            {
                GlobalData.WHPro.goods.Find(Convert.ToInt32(rDoc["ID"]));

                _Stock _stock = new _Stock();
                _stock.StockDate = docDate;
                _stock.DistributorItemCode = GetGoodIDFieldvalue(GlobalData.WHPro.goods.Good.ID);
                _stock.DistributorItemName = GlobalData.WHPro.goods.Good.DisplayName;
                _stock.MeasureUnit = GetUnifiedMeasure(GlobalData.WHPro.goods.Good.Measure1);
                // Ratio is written as a whole number, and DistributorQuantity below keeps three
                // decimals of the raw store quantity with no ratio division.
                _stock.BottleCount = GlobalData.WHPro.goods.Good.Ratio.ToString("0");
                _stock.WarehouseCode = GlobalData.WHPro.objects.Object.Code;
                _stock.DistributorQuantity = Convert.ToDouble(rDoc["Qtty"]).ToString("0.000");
                SendStock.Stock.Add(_stock);
            }
        }
        
        private void FillDespatchAdvice()
        { }

        private void FillReceivingAdvice()
        { }
        
        private string RegistrationFirm()
        {
            DataSet dsDoc = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS Wanted FROM registration WHERE IsDefault = -1", "registration");

            return dsDoc.Tables[0].Rows[0]["Wanted"].ToString();
        }

        private string Currency()
        {
            return Telbebex.Nomenclatures.Currency.DefaultCurrency.Currency;
        }

        //<---FILL AREA

        //WRITE AREA --->
        public void WriteDocumentToXml(string FolderToWrite)
        {
            switch (mainOperationType)
            {
                case MIOperation.StockTaking:
                    objectType = "SendStock";
                    break;
                case MIOperation.Sale:
                    objectType = "SendSales";
                    break;
                default:
                    break;
            }
            WriteToXML(FolderToWrite);
        }
        
        private void WriteOrder()
        { }

        private void WriteInvoice()
        { }

        private void WriteDespatchAdvice()
        { }

        private void WriteReceivingAdvice()
        { }
        //<---WRITE AREA

        //Import
        public void LoadXML(string dataFile)
        {
            processingFile = dataFile;
            XmlDocument xmlDoc = new XmlDocument();
            try
            {
                xmlDoc.Load(dataFile);
                // Top-level children include the XML declaration, whose node name is "xml" and
                // which ParseNode skips, and the root element that is matched to a field of this
                // class.
                foreach (XmlNode objNode in xmlDoc.ChildNodes)
                {
                    Import(objNode);
                }
            }
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
            }
            xmlDoc = null;
        }
        public void Import(XmlNode xmlNode)
        {
            ParseNode(this, xmlNode);
        }
        
        /// <summary>
        /// Always creates orders, because mainDocType is set to "Order" just before the switch.
        /// </summary>
        public void CreateOperation()
        {
            mainDocType = "Order";
            switch (mainDocType)
            {
                case "Order":
                    CreateOrder();
                    break;
                default:
                    
                    break;
            }
        }

        /// <summary>
        /// Create order from imported data
        /// <para/>instances: type + number + documentdate
        /// </summary>
        private void CreateOrder()
        {
            string orderId = "";
            foreach (_Order order in ReceiveOrders.Order)
            {
                mainOperationType = MIOperation.Order;
                //Проверка на справочник партньори
                long sub_id = GetAlternativePartnerID(order.OutletCode, order.DistributorOutletCode);
                if (sub_id > 1)
                {
                    if (GlobalData.WHPro.partners.Find(sub_id) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK) continue;
                }
                else
                {
                    // GetPartnerID returns 1 when no partner matches, so this Find then runs on
                    // partner ID 1.
                    if (GlobalData.WHPro.partners.Find(GetPartnerID(order.OutletCode)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK) continue;
                }
                
                Object obj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 Objects.ID FROM Objects WHERE Objects.Name = '" + EscapeSqlText(ServerObject) + "'");
                string ServerObjectID = obj != null && !(obj is DBNull) ? obj.ToString(): null;
                if (string.IsNullOrEmpty(ServerObjectID)) ServerObjectID = "1";
                
                GlobalData.WHPro.objects.Find(Convert.ToInt32(ServerObjectID)); 

                // The note key joins the file name and order number, e.g. file orders_5.xml with
                // order A17 gives "orders_5|A17|"; OrderExist matches it against notes of OperType
                // 19 operations to skip re-imports.
                orderId = Path.GetFileNameWithoutExtension(processingFile ) + "|" + order.OrderNumber + "|";
                if (OrderExist(orderId)) continue;

                _orderOperation = new OrderOperation(GlobalData.WHPro);
                _orderOperation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                // DeliveryDate is preferred over OrderDate; both are parsed with the current
                // culture.
                _orderOperation.baseOperation.DocDate = DateTime.Parse(string.IsNullOrEmpty(order.DeliveryDate) ? order.OrderDate : order.DeliveryDate);

                _orderOperation.baseOperation.DocNote = orderId;
                
                // Lines are matched to this order by OrderNumber across all parsed lines.
                List<_OrderLines> orderItems = ReceiveOrders.OrderLines.FindAll(orderItem => orderItem.OrderNumber == order.OrderNumber);
                foreach (_OrderLines orderItem in orderItems)
                {
                    //get prod id
                    int goodId = GetGoodID(orderItem.SKUCode);
                    
                    GlobalData.WHPro.goods.Find(goodId);

                    double qtty = Convert.ToDouble(orderItem.Quantity);
                    if (GlobalData.WHPro.partners.Partner.Type == Telbebex.Common.CommonModule.PartnerType.Client)
                    {
                        // For client partners the quantity in packs is multiplied by Ratio, the
                        // inverse of FillInvoice's division, e.g. 4 packs with Ratio 6 gives 24.
                        qtty = Convert.ToDouble(orderItem.Quantity) * GlobalData.WHPro.goods.Good.Ratio;
                    }
                    _orderOperation.AddByID(goodId, qtty);
                }

                // A failed save shows only the name of the offending column and moves on to the
                // next order.
                if (!_orderOperation.Save())
                {
                    if (_orderOperation.InvalidData != null)
                        MessageBox.Show(_orderOperation.InvalidData.Value.ColumnName);
                }
            }
            // After all orders are handled, the source file is copied into XmlDatabaseFolder under
            // its own name with an .xml extension, overwriting any earlier copy.
            File.Copy(processingFile, XmlDatabaseFolder + "\\" + Path.GetFileNameWithoutExtension(processingFile) + ".xml", true);
        }

        private bool OrderExist(string id)
        {
            DataSet dsOrder = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note = '" + EscapeSqlText(id) + "'", "operations");

            return dsOrder.Tables[0].Rows.Count > 0 ? true : false;
        }
        
        private bool SaleExist(string id)
        {
            DataSet dsOrder = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note = 'DespatchAdvice " + EscapeSqlText(id) + "'", "operations");

            return dsOrder.Tables[0].Rows.Count > 0 ? true : false;
        }

        /// <summary>
        /// Returns the ID of the first good whose GoodIDField column equals the given code, or 1
        /// when there is no row or the ID is null.
        /// </summary>
        private int GetGoodID(string parameter)
        {
            int id = 1;
            DataSet dsOrder = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods WHERE " + GoodIDField + " ='" + EscapeSqlText(parameter) + "'", "goods");

            if (dsOrder.Tables[0].Rows.Count > 0)
            {
                if (dsOrder.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                id = Convert.ToInt32(dsOrder.Tables[0].Rows[0]["ID"]);
            }
            return id;
        }

        /// <summary>
        /// Reverse of GetGoodID: returns the GoodIDField value for a good ID, or "0" when there is
        /// no row or the value is null.
        /// </summary>
        private string GetGoodIDFieldvalue(int id)
        {
            string returnValue = "0";
            DataSet dsOrder = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodIDField + " AS ItemID FROM goods WHERE ID =" + id, "goods");

            if (dsOrder.Tables[0].Rows.Count > 0)
            {
                if (dsOrder.Tables[0].Rows[0]["ItemID"] is DBNull) return returnValue;
                returnValue = dsOrder.Tables[0].Rows[0]["ItemID"].ToString();
            }
            return returnValue;
        }

        /// <summary>
        /// Returns the PartnerIDField value for a partner ID, with "0" for a missing row or a null
        /// value.
        /// </summary>
        private string GetPartnerIDFieldvalue(int id)
        {
            string returnValue = "0";
            DataSet dsOrder = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + PartnerIDField + " AS ItemID FROM partners WHERE ID =" + id, "partners");

            if (dsOrder.Tables[0].Rows.Count > 0)
            {
                if (dsOrder.Tables[0].Rows[0]["ItemID"] is DBNull) return returnValue;
                returnValue = dsOrder.Tables[0].Rows[0]["ItemID"].ToString();
            }
            return returnValue;
        }

        /// <summary>
        /// Returns the ID of the first partner whose PartnerIDField equals the code, or 1 when none
        /// is found; callers test for values above 1.
        /// </summary>
        private long GetPartnerID(string parameter)
        {
            int id = 1;
            DataSet dsOrder = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE " + PartnerIDField + " ='" + EscapeSqlText(parameter) + "'", "partners");

            if (dsOrder.Tables[0].Rows.Count > 0)
            {
                if (dsOrder.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                id = Convert.ToInt32(dsOrder.Tables[0].Rows[0]["ID"]);
            }
            return id;
        }
        
        /// <summary>
        /// Requires both the CardNumber and the PartnerIDField value to match; returns 1 when none
        /// is found.
        /// </summary>
        private long GetAlternativePartnerID(string code, string cardNumber)
        {
            int id = 1;
            DataSet dsOrder = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE CardNumber ='" + EscapeSqlText(cardNumber) + "' AND "+PartnerIDField+" ='" + EscapeSqlText(code) + "'", "partners");

            if (dsOrder.Tables[0].Rows.Count > 0)
            {
                if (dsOrder.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                id = Convert.ToInt32(dsOrder.Tables[0].Rows[0]["ID"]);
            }
            return id;
        }

        private long GetObjectID(string parameter)
        {
            int id = 1;
            DataSet dsOrder = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects WHERE Code ='" + EscapeSqlText(parameter) + "'", "objects");

            if (dsOrder.Tables[0].Rows.Count > 0)
            {
                if (dsOrder.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                id = Convert.ToInt32(dsOrder.Tables[0].Rows[0]["ID"]);
            }
            return id;
        }

        /// <summary>
        /// Doubles single quotes so text can sit inside a quoted SQL literal, e.g. O'Neil becomes
        /// O''Neil; null stays null.
        /// </summary>
        private static string EscapeSqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Maps local unit spellings to unit codes; anything not listed, including null, becomes
        /// PCE.
        /// </summary>
        private string GetUnifiedMeasure(string measure)
        {
            string temp = "PCE";
            switch (measure)
            {
                case "бр.":
                    temp = "PCE";
                    break;
                case "кг.":
                case "кг":
                    temp = "KGM";
                    break;
                case "литър":
                case "л":
                case "л.":
                    temp = "LTR";
                    break;
                default:
                    temp = "PCE";
                    break;
            }
            return temp;
        }

        //BASE IMPORT FUNCS
        private bool IsMyType(Type type)
        {
            if (type.Name.Substring(0, 1) == "_")
                return true;
            else
                return false;
        }
        /// <summary>
        /// Distinguishes list wrappers such as __Order from single records such as _Order.
        /// </summary>
        private bool IsMyTypeList(Type type)
        {
            if (type.Name.Substring(0, 2) == "__")
                return true;
            else
                return false;
        }

        /// <summary>
        /// Recursively maps an XML node onto the field of baseObject that has the same name: nested
        /// types recurse, lists get a new item per element, and any other field receives the
        /// element's InnerText as a string.
        /// </summary>
        private void ParseNode(object baseObject, XmlNode xmlNode)
        {
            XmlNode objNode = xmlNode;
            try
            {
                Type objType = null;
                if (objNode.Name == "xml") return;
                try
                {
                    // GetField returns null for an unknown name, so the FieldType access throws
                    // and the node is treated as a plain value below, where SetValue fails again
                    // and the exception is logged.
                    objType = baseObject.GetType().GetField(objNode.Name).FieldType;
                }
                catch (Exception)
                {
                    objType = null;
                }
                if (objType != null && IsMyType(objType))
                {
                    try
                    {
                        if (IsMyTypeList(objType))
                        { 
                            // The list's Item indexer property gives the element type, which is
                            // built with its parameterless constructor and appended before its
                            // children are parsed into it.
                            Type tempType = objType.GetProperty("Item").PropertyType;
                            Type[] tempTypesArray = new Type[0];
                            ConstructorInfo dataClassConstructor = tempType.GetConstructor(tempTypesArray);
                            object dataClass = dataClassConstructor.Invoke(null);
                            Int32 index = ((System.Collections.IList)baseObject.GetType().GetField(objNode.Name).GetValue(baseObject)).Add(dataClass);
                            object baseObjectTemp = ((System.Collections.IList)baseObject.GetType().GetField(objNode.Name).GetValue(baseObject))[index];
                            foreach (XmlNode node in objNode.ChildNodes)
                            {
                                ParseNode(baseObjectTemp, (XmlNode)node);
                            }
                        }
                        else
                        {
                            foreach (XmlNode node in objNode.ChildNodes)
                            {
                                // Single nested objects must already exist, as the constructors
                                // create them; children are parsed into that existing instance.
                                ParseNode(baseObject.GetType().GetField(objNode.Name).GetValue(baseObject), (XmlNode)node);
                            }
                        }
                    }
                    catch (Exception exc)
                    {
                        Logger.RegisterMessage(this, exc);
                    }
                }
                else
                {
                    try
                    {
                        // Leaf elements are not recursed into, so their text content, including
                        // any inner markup text, becomes the field value.
                        baseObject.GetType().GetField(objNode.Name).SetValue(baseObject, objNode.InnerText);
                    }
                    catch (Exception exc)
                    {
                        Logger.RegisterMessage(this, exc);
                    }
                }
            }
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
            }
        }

        /// <summary>
        /// XML write functions
        /// </summary>
        private void WriteObjToXML(object baseObject, object parentObject)
        {
            System.Windows.Forms.Application.DoEvents();
            Type objType;
            try
            {
                // List items are not FieldInfo instances, so the cast throws and the item's
                // runtime type is used instead.
                objType = ((System.Reflection.FieldInfo)baseObject).FieldType;
            }
            catch (Exception)
            {
                objType = baseObject.GetType();
            }
            
            if (IsMyType(objType))
            {
                try
                {
                    if (IsMyTypeList(objType))
                    {
                        try
                        {
                            // Replaces the FieldInfo with the list it points to; for a list item
                            // the cast fails and baseObject stays as it is.
                            baseObject = parentObject.GetType().GetField(((System.Reflection.FieldInfo)baseObject).Name).GetValue(parentObject);
                        }
                        catch (Exception)
                        {
                        }
                        
                        // List wrappers write no element of their own, so each item appears
                        // directly under the parent element.
                        foreach (object objTemp2d in (System.Collections.IList)baseObject)
                        {
                            object objTemp = objTemp2d;
                            System.Windows.Forms.Application.DoEvents();
                            WriteObjToXML(objTemp, baseObject);
                        }
                    }
                    else
                    {
                        // Trimming underscores turns _SalesDocument into SalesDocument and
                        // _SendSales into SendSales.
                        xmlWriter.WriteStartElement(objType.Name.Trim(new char[] { '_' }));
                        try
                        {
                            baseObject = parentObject.GetType().GetField(((System.Reflection.FieldInfo)baseObject).Name).GetValue(parentObject);
                        }
                        catch (Exception)
                        {
                        }
                        // Each public field is written in declaration order, so element order in
                        // the file follows the class layout.
                        foreach (System.Reflection.FieldInfo objTemp in objType.GetFields())
                        {
                            System.Windows.Forms.Application.DoEvents();
                            WriteObjToXML(objTemp, baseObject);
                        }
                        xmlWriter.WriteEndElement();
                    }

                }
                catch (Exception exc)
                {
                    Logger.RegisterMessage(this, exc);
                }
            }
            else
            {
                try
                {
                    System.Attribute checkAttribute =
                        Attribute.GetCustomAttribute((((System.Reflection.FieldInfo)baseObject)),
                        typeof(System.ComponentModel.CategoryAttribute));
                    string name = ((System.Reflection.FieldInfo)baseObject).Name;
                    // A null field value throws here and is logged, so that element is left out of
                    // the output.
                    string value = ((System.Reflection.FieldInfo)baseObject).GetValue(parentObject).ToString();
                    xmlWriter.WriteElementString(name, value.Trim());
                }
                catch (Exception exc)
                {
                    Logger.RegisterMessage(this, exc);
                }
            }
        }
        
        /// <summary>
        /// FolderToWrite is used as the full output file path and recorded in XmlFileName; the Fill
        /// step must already have populated the list selected by objectType.
        /// </summary>
        public void WriteToXML(string FolderToWrite)
        {
            XmlWriterSettings xmlSettings = new XmlWriterSettings();
            xmlSettings.Encoding = Encoding.UTF8;
            xmlSettings.Indent = true;
            xmlSettings.IndentChars = "\t";
            string temp = FolderToWrite;
            XmlFileName = temp;
            xmlWriter = XmlWriter.Create(temp, xmlSettings);
            // GetMember returns an array of MemberInfo; its first entry is the FieldInfo of
            // SendSales or SendStock, written with this instance as its parent.
            WriteObjToXML(GetType().GetMember(objectType).GetValue(0), this);
            xmlWriter.Flush();
            xmlWriter.Close();
        }

        /// <summary>
        /// Classes for XML write/read functions
        /// </summary>
        internal class xmlObj
        {
            private XmlWriter _xmlWriter;

            public xmlObj(XmlWriter xmlWriter)
            {
                _xmlWriter = xmlWriter;
            }

            public void WriteElementString(string elementName, string elementValue, bool dontWriteEmpty)
            {
                if (string.IsNullOrEmpty(elementValue) && dontWriteEmpty) return;
                if (!string.IsNullOrEmpty(elementValue) && elementValue.Trim().Length == 0 && dontWriteEmpty) return;
                WriteElementString(elementName, elementValue);
            }
            public void WriteElementString(string elementName, string elementValue)
            {
                if (!string.IsNullOrEmpty(elementValue))
                {
                    if (elementValue.Length > 35)
                    {
                        elementValue = elementValue.Substring(0, 35);
                    }
                }
                _xmlWriter.WriteElementString(elementName, elementValue);
            }
        }
    }
}

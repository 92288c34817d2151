/*
 * Drives one export or import run for a chosen table. Initialize builds the SQL for that table,
 * CreateDataTable runs it for a date range and keeps the dates and result in static fields that
 * the nested ExImStruct reads, and Export or Import dispatches on fileType to ExImStruct. The
 * class also holds the recipe helpers used by the production import, which reserve the next recipe
 * number and insert recipe rows. Initialize must run before CreateDataTable, and CreateDataTable
 * before Export, because export depends on the SQL, the static dates and the document list.
 */
using System;
using System.Data;
using System.Threading;
using JalreTia;

namespace WarehouseDataExchange
{
    partial class WhObject
    {
        /// <summary>
        /// Output and input folders shared with ExImStruct, which builds
        /// &lt;folder&gt;/&lt;table&gt;.&lt;ext&gt; from them.
        /// </summary>
        public static string FolderToWrite = String.Empty;
        public static string FolderToWatch = String.Empty;

        public DataTable DataTable;

        /// <summary>
        /// Static table shared across instances. CreateDataTable or an ExImStruct loader fills it,
        /// Assign renames its columns in place, and the import routines read it.
        /// </summary>
        public static DataTable DataTableLoad;
        public static WarehousePro whpro = GlobalData.WHPro;

        public string SQLString;
        public string SQLGeneralCondition = String.Empty;
        public FileTypes fileType = FileTypes.XML;
        private MITables ObjectType;
        /// <summary>
        /// Private, yet visible to the nested ExImStruct, which reads the dates and docList in
        /// FillStruct to re-query document headers.
        /// </summary>
        private static DateTime startDate;
        private static DateTime endDate;
        private static string docList;

        /// <summary>
        /// Initialize exportable/importable table and derived SQL string.
        /// </summary>
        public void Initialize(MITables objectType, string DocList)
        {
            // docList is placed directly inside IN (...) lists, so it must be a comma-separated
            // list of numbers, e.g. "1,2".
            docList = DocList;
            ObjectType = objectType;
            SQLString = "SELECT ";
            string ExportField = string.Empty;
            // The two-letter culture prefix, e.g. "EN", names the OperationType column that
            // supplies OperTypeDescription.
            string Culture = GlobalData.GetApplicationProperty("Culture", Thread.CurrentThread.CurrentCulture.Name).Substring(0, 2).ToUpper();
            switch (ObjectType)
            {
                // Exports goods used by a matching operation in the date range, plus OperTypes 5,
                // 6 and 20–25, joined to their VAT group and to their group through ABS(GroupID).
                case MITables.Goods:
                    //Text Goods
                    ExportField = "Goods";
                    //SQL string
                    SQLString =
@"SELECT x.ID,x.Code,BarCode1,BarCode2,BarCode3,Catalog1,Catalog2,Catalog3,x.Name,Name2,Measure1,Measure2,Ratio,PriceIn,PriceOut1,PriceOut2,PriceOut3,PriceOut4,PriceOut5,PriceOut6,PriceOut7,PriceOut8,PriceOut9,PriceOut10,MinQtty,NormalQtty,Description,Type,IsRecipe,TaxGroup,IsVeryUsed,GroupID,Deleted,a.Name AS VAT_Name, a.Code AS VAT_Code, a.VATValue AS VAT_Value, b.Code AS Group_Code, b.Name AS Group_Name FROM Goods x, GoodsGroups b, VatGroups a WHERE x.TaxGroup = a.ID AND ABS(x.GroupID) = b.ID  AND x.ID IN (SELECT DISTINCT GoodID FROM Operations WHERE Operations.OperType IN (" + docList + ",5,6,20,21,22,23,24,25) AND Operations.Date BETWEEN ? AND ?)";
                    break;
                case MITables.Partners:
                    // Text Partners
                    ExportField = "Partners";
                    // Exports partners that appear on matching operations in the date range, with
                    // their group code and name.
                    SQLString =
@"SELECT x.ID,x.Code,Company,Company2,MOL,MOL2,City,City2,Address,Address2,Phone,Phone2,Fax,eMail,TaxNo,Bulstat,BankName,BankCode,BankAcct,BankVATName,BankVATCode,BankVATAcct,PriceGroup,Discount,Type,IsVeryUsed,UserID,GroupID,UserRealTime,Deleted,CardNumber,Note1,Note2,PaymentDays, a.Code AS Group_Code, a.Name As Group_Name FROM Partners x, PartnersGroups a WHERE ABS(x.GroupID) = a.ID AND x.ID IN (SELECT DISTINCT PartnerID FROM Operations WHERE Operations.OperType IN (" + docList + ") AND Operations.Date BETWEEN ? AND ?)";                                        
                    break;
                // Exports stores used by matching operations in the date range; OperType 8 is also
                // included in this list.
                case MITables.Objects:
                    // Text STORES
                    ExportField = "Objects";
                    // SQL sring
                    SQLString =
@"SELECT x.ID, x.Code, x.Name, Name2, IsVeryUsed, GroupID, Deleted, PriceGroup, a.Code AS Group_Code, a.Name AS Group_Name FROM Objects x, ObjectsGroups a WHERE ABS(x.GroupID) = a.ID AND x.ID IN (SELECT DISTINCT ObjectID FROM Operations WHERE Operations.OperType IN (" + docList + ",5,6,8,20,21,22,23,24,25) AND Operations.Date BETWEEN ? AND ?)";
                    break;
                // The same UNION as in ExImStruct.FillStruct, but with line columns, so each row
                // is one line. OperType 7 rows take their partner from the OperType 8 row with the
                // same Acct.
                case MITables.Operations:
                    // Text Operations
                    ExportField = "Operations";
                    // SQL sring
                    SQLString =
@"SELECT DISTINCT x.ID,x.OperType,x.Acct,PartnerID,ObjectID,OperatorID,Date,x.GoodID,Qtty,Sign,x.PriceIn,x.PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,x.Discount,x.CurrencyID,x.CurrencyRate,x.Lot,x.LotID, e.Code AS Good_Code, Note,SrcDocID,x.UserID,Date AS UserRealTime, a.Code AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name, (SELECT " + Culture +
@" FROM OperationType WHERE OperationType.ID = x.OperType) AS OperTypeDescription FROM (((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) INNER JOIN Goods e ON x.GoodID = e.ID) WHERE x.OperType IN (" + docList +
@") AND x.OperType <> 7 AND x.Date BETWEEN ? AND ? UNION SELECT DISTINCT x.ID,x.OperType,x.Acct,(SELECT TOP 1 ObjectID FROM Operations WHERE Operations.Acct = x.Acct AND OperType = 8) AS PartnerID,ObjectID,OperatorID,Date,x.GoodID,Qtty,Sign,x.PriceIn,x.PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,x.Discount,x.CurrencyID,x.CurrencyRate,x.Lot,x.LotID, e.Code AS Good_Code, Note,SrcDocID,x.UserID,Date AS UserRealTime, (SELECT TOP 1 Code FROM Objects, Operations WHERE Operations.Acct = x.Acct AND OperType = 8 AND ObjectID = Objects.ID) AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name, (SELECT " + Culture +
@" FROM OperationType WHERE OperationType.ID = x.OperType) AS OperTypeDescription FROM (((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) INNER JOIN Goods e ON x.GoodID = e.ID) WHERE x.OperType = 7 AND x.Date BETWEEN ? AND ?";
                    break;
                // SQLGeneralCondition is appended verbatim, so it must begin with a space, e.g. "
                // WHERE x.Acct = 5".
                case MITables.OperationsItems:
                    // Text Operations
                    ExportField = "Operations";
                    // SQL sring
                    SQLString =
@"SELECT x.GoodID,Qtty,Sign,x.PriceIn,PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,Discount,CurrencyID,CurrencyRate,Lot,LotID FROM Operations x INNER JOIN Goods a ON x.GoodID = a.ID" + this.SQLGeneralCondition;
                    break;
                case MITables.VAT:
                    ExportField = "VATGroups";
                    break;
                case MITables.Users:
                    ExportField = "Users";
                    break;
                case MITables.Currencies:
                    ExportField = "Currencies";
                    break;
                case MITables.Invoices:
                    ExportField = "Documents";
                    SQLString =
@"SELECT ID,Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate AS ExtInvDate,ExternalInvoiceNumber AS ExtInvNumb,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM Documents x WHERE x.InvoiceDate BETWEEN ? AND ?";
                    break;
                case MITables.Payments:
                    ExportField = "Payments";
                    // Only payments with Mode = 1 in the date range are exported.
                    SQLString =
@"SELECT ID,Acct,OperType,PartnerID,Qtty,Mode,Sign,Payments.Date,UserID,ObjectID,UserRealTime,[Type],TransactionNumber,EndDate FROM Payments WHERE Mode = 1 AND Payments.Date BETWEEN ? AND ?";
                    break;

                case MITables.Productions:
                    // Adds the raw-material types 6, 20, 22 and 25 to docList and orders the lines
                    // by OperType and Acct.
                    ExportField = "Production";
                    // SQL sring
                    SQLString =@"SELECT DISTINCT x.ID,x.OperType,x.Acct,PartnerID,ObjectID,OperatorID,Date,x.GoodID,Qtty,Sign,x.PriceIn,x.PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,x.Discount,x.CurrencyID,x.CurrencyRate,x.Lot,x.LotID, e.Code AS Good_Code, Note,SrcDocID,x.UserID,Date AS UserRealTime, a.Code AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name, (SELECT " + Culture +
@" FROM OperationType WHERE OperationType.ID = x.OperType) AS OperTypeDescription FROM (((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) INNER JOIN Goods e ON x.GoodID = e.ID) WHERE x.OperType IN (" + docList +
@",6,20,22,25) AND x.Date BETWEEN ? AND ? ORDER BY x.OperType, x.Acct";
                    break;  
            }
        }


        /// <summary>
        /// Select exportable data from store by condition
        /// </summary>
        /// <param name="StartDate">Export start date</param>
        /// <param name="EndDate">Export end date</param>
        public void CreateDataTable(DateTime StartDate, DateTime EndDate)
        {
            // The range is kept for FillStruct, which reruns its own header queries with the same
            // dates.
            startDate = StartDate;
            endDate = EndDate;
            // The dates are passed twice to fill the four placeholders of the UNION queries.
            DataTable = whpro.dbApp.ExecuteDataset(this.SQLString, StartDate, EndDate, StartDate, EndDate).Tables[0];
            // The exported table also becomes the shared DataTableLoad.
            WhObject.DataTableLoad = DataTable;
        }

        public void Export()
        {
            switch (fileType)
            {
                case FileTypes.XML:
                    ExportXML();
                    break;
                case FileTypes.CSV:
                    ExportCSV();
                    break;
                case FileTypes.DBF:
                    ExportDBF();
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }


        /// <summary>
        /// FillStruct runs first because Fill reads ID, GroupID and TaxGroup from these rows; only
        /// afterwards are the internal key and bookkeeping columns removed, and the pruned table is
        /// written as DBF.
        /// </summary>
        private void ExportDBF()
        {
            ExImStruct exImStruct = new ExImStruct(fileType, ObjectType);
            exImStruct.FillStruct(DataTable);

            if (DataTable.Columns.Contains("ID")) DataTable.Columns.Remove("ID");
            if (DataTable.Columns.Contains("GroupID")) DataTable.Columns.Remove("GroupID");
            if (DataTable.Columns.Contains("TaxGroup")) DataTable.Columns.Remove("TaxGroup");
            if (DataTable.Columns.Contains("GoodID")) DataTable.Columns.Remove("GoodID");
            if (DataTable.Columns.Contains("PartnerID")) DataTable.Columns.Remove("PartnerID");
            if (DataTable.Columns.Contains("ObjectID")) DataTable.Columns.Remove("ObjectID");
            if (DataTable.Columns.Contains("OperatorID")) DataTable.Columns.Remove("OperatorID");
            if (DataTable.Columns.Contains("UserID")) DataTable.Columns.Remove("UserID");
            if (DataTable.Columns.Contains("CurrencyID")) DataTable.Columns.Remove("CurrencyID");
            if (DataTable.Columns.Contains("Lot")) DataTable.Columns.Remove("Lot");
            if (DataTable.Columns.Contains("LotID")) DataTable.Columns.Remove("LotID");
            if (DataTable.Columns.Contains("SrcDocID")) DataTable.Columns.Remove("SrcDocID");
            if (DataTable.Columns.Contains("Sign")) DataTable.Columns.Remove("Sign");

            exImStruct.Write();

        }

        /// <summary>
        /// Same order as ExportDBF: fill the structure while the key columns are present, then
        /// prune them, then write the CSV.
        /// </summary>
        private void ExportCSV()
        {
            ExImStruct exImStruct = new ExImStruct(fileType, ObjectType);
            exImStruct.FillStruct(DataTable);

            if (DataTable.Columns.Contains("ID")) DataTable.Columns.Remove("ID");
            if (DataTable.Columns.Contains("GroupID")) DataTable.Columns.Remove("GroupID");
            if (DataTable.Columns.Contains("TaxGroup")) DataTable.Columns.Remove("TaxGroup");
            if (DataTable.Columns.Contains("GoodID")) DataTable.Columns.Remove("GoodID");
            if (DataTable.Columns.Contains("PartnerID")) DataTable.Columns.Remove("PartnerID");
            if (DataTable.Columns.Contains("ObjectID")) DataTable.Columns.Remove("ObjectID");
            if (DataTable.Columns.Contains("OperatorID")) DataTable.Columns.Remove("OperatorID");
            if (DataTable.Columns.Contains("UserID")) DataTable.Columns.Remove("UserID");
            if (DataTable.Columns.Contains("CurrencyID")) DataTable.Columns.Remove("CurrencyID");
            if (DataTable.Columns.Contains("Lot")) DataTable.Columns.Remove("Lot");
            if (DataTable.Columns.Contains("LotID")) DataTable.Columns.Remove("LotID");
            if (DataTable.Columns.Contains("SrcDocID")) DataTable.Columns.Remove("SrcDocID");
            if (DataTable.Columns.Contains("Sign")) DataTable.Columns.Remove("Sign");

            exImStruct.Write();
        }

        /// <summary>
        /// No pruning here, because the XML writer emits only ExportValue fields.
        /// </summary>
        private void ExportXML()
        {
            ExImStruct exImStruct = new ExImStruct(fileType, ObjectType);
            exImStruct.FillStruct(DataTable);
            exImStruct.Write();
        }


        public void Import()
        {
            switch (fileType)
            {
                case FileTypes.XML:
                    ImportXML();
                    break;
                case FileTypes.CSV:
                    ImportCSV();
                    break;
                case FileTypes.DBF:
                    ImportDBF();
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Loads the DBF, then renames truncated column names back to the field names the import
        /// routines read, e.g. "PARTNER_CO" becomes "Partner_Code", before processing the rows.
        /// </summary>
        private void ImportDBF()
        {
            ExImStruct exImStruct = new ExImStruct(fileType, ObjectType);
            exImStruct.Load();
            
            //Documents
            Assign("DESCRIPTIO", "Description");
            Assign("INVOICENUM", "InvoiceNumber");
            Assign("INVOICEDAT", "InvoiceDate");
            Assign("DOCUMENTTY", "DocumentType");
            Assign("EXTINVDATE", "ExternalInvoiceDate");
            Assign("EXTINVNUM", "ExternalInvoiceNumber");
            Assign("PAYMENTTYP", "PaymentType");
            Assign("CURRENCYRA", "CurrencyRate");
            Assign("USERREALTI", "UserRealTime");

            //Operation           
            Assign("PARTNER_CO", "Partner_Code");
            Assign("OBJECT_COD", "Object_Code");
            Assign("OPERATOR_C", "Operator_Code");
            Assign("OPERATOR_N", "Operator_Name");
            Assign("OPERTYPEDE", "OperTypeDescription");
            
            //Partners
            Assign("BANKVATNAM", "BankVATName");
            Assign("BANKVATCOD", "BankVATCode");
            Assign("BANKVATACC", "BankVATAcct");
            Assign("PAYMENTDAY", "PaymentDays");

            //Payments
            Assign("TRANSACTIO", "TransactionNumber");

            exImStruct.ProcessDataTable();
        }

        /// <summary>
        /// Renames only when the source column exists; a missing column is ignored.
        /// </summary>
        private void Assign(string Source, string Dest)
        {
            // check if colmn must to be renamed
            if (DataTableLoad.Columns.Contains(Source))
            {
                DataTableLoad.Columns[Source].ColumnName = Dest;
            } 
        }

        private void ImportCSV()
        {
            ExImStruct exImStruct = new ExImStruct(fileType, ObjectType);
            exImStruct.Load();
            exImStruct.ProcessDataTable();
        }

        private void ImportXML()
        {
            ExImStruct exImStruct = new ExImStruct(fileType, ObjectType);

            exImStruct.Load();           
            exImStruct.ProcessDataTable();
        }

        /// <summary>
        /// Inserts one operations row per buffered recipe line, all under Acct nextReceipt.
        /// Partner, store, currency and LotID are 1, prices and VAT are 0, and the date, user and
        /// time come from today and the active user. OperType, GoodID, Qtty and Note come from the
        /// row, with quotes in the note doubled.
        /// </summary>
        private static void SaveRecipe(DataTable recipeTable, int nextReceipt)
        {
            int Acct = nextReceipt;
            double PriceIn = 0;
            double PriceOut = 0;
            string Note = " ";

            // save recipe's items products and materials
            string QueryString = "INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, [Date], Lot, LotID, [Note], SrcDocID, UserID, UserRealTime) ";

            foreach (DataRow row in recipeTable.Rows)
            {
                // The variable Note holds the VALUES clause; GoodID and Qtty are inserted as their
                // text.
                Note = "VALUES (" + row["OperType"].ToString() + ", " + Acct + ", " + row["GoodID"].ToString() + ", 1, 1, " + whpro.config.ActiveUserID + ", " + row["Qtty"].ToString() + 
                       ", 0, " + PriceIn + ", " + PriceOut + ", 0, 0, 0, 1, 1, '" + DateTime.Now.ToString("yyyy-MM-dd") + "', ' ', 1, '" +
                        row["Note"].ToString().Replace("'", "''") + "', 0, " + whpro.config.ActiveUserID + ", '" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "')";
                whpro.dbApp.ExecuteNonQuery(QueryString + Note);
            }
        }

        /// <summary>
        /// The next recipe number is MAX(Acct)+1 over Product2 operations, or 1 when that result
        /// does not parse as an integer. "RCI" plus the number is then recorded in nextacct, after
        /// deleting any existing entry so it appears only once, e.g. a maximum of 41 gives 42 and
        /// the entry "RCI42".
        /// </summary>
        private static int NextReceipt()
        {
            // get max doc number
            int NextNumber;
            string QueryString         = "SELECT MAX(Acct)+1 FROM operations WHERE OperType = " + (int)MIOperation.Product2;
            if (!int.TryParse(whpro.dbApp.ExecuteScalar(QueryString).ToString(), out NextNumber)) NextNumber = 1;
            
            string DocNamePrefix = "RCI";
            QueryString = "DELETE FROM nextacct WHERE NextAcct = '" + DocNamePrefix + NextNumber.ToString() + "'";
            whpro.dbApp.ExecuteNonQuery(QueryString);
            QueryString = "INSERT INTO nextacct (NextAcct) VALUES ('" + DocNamePrefix + NextNumber.ToString() + "')";
            whpro.dbApp.ExecuteNonQuery(QueryString);

            return NextNumber;
        }

        /// <summary>
        /// Same as NextReceipt for Product operations, with the prefix "RI", e.g. a maximum of 9
        /// gives 10 and the entry "RI10".
        /// </summary>
        private static int NextSimpleReceipt()
        {
            // get max doc number
            int NextNumber;
            string QueryString = "SELECT MAX(Acct)+1 FROM operations WHERE OperType = " + (int)MIOperation.Product;
            if (!int.TryParse(whpro.dbApp.ExecuteScalar(QueryString).ToString(), out NextNumber)) NextNumber = 1;

            string DocNamePrefix = "RI";
            QueryString = "DELETE FROM nextacct WHERE NextAcct = '" + DocNamePrefix + NextNumber.ToString() + "'";
            whpro.dbApp.ExecuteNonQuery(QueryString);
            QueryString = "INSERT INTO nextacct (NextAcct) VALUES ('" + DocNamePrefix + NextNumber.ToString() + "')";
            whpro.dbApp.ExecuteNonQuery(QueryString);

            return NextNumber;
        }
    }
}

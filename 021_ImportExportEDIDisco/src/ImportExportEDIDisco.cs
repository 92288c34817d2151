/*
 * Moves XML files between the GlobalData.WHPro database and an exchange folder that has IN and OUT
 * subfolders, running as a device server. StartWorking builds the folders and three WinForms
 * timers. The send and get timers run their work on the configured schedule, and a one-second
 * watcher stops the server once both of them have marked themselves finished through their Tag.
 * Send ticks write not-yet-exported sale operations and a stock snapshot to OUT, then zip OUT into
 * ARCHIVE. Get ticks turn every XML file in IN into operations, zip IN and delete the processed
 * files. The shared deviceBusy flag keeps the two ticks from running their work at the same time.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Reflection;
using System.Threading;
using Ionic.Zip;
using JalreTia;
using JalreTia.Managers;
using Timer = System.Windows.Forms.Timer;

namespace ImportExportEDIDisco
{
    public class ImportExportEDIDisco : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Import/Export EDI Disco";

        /// <summary>
        /// Built in StartWorking as AppWorkingFolder plus "XMLDatabaseDisco" and handed to every
        /// EDIDocumentDisco. Order XML files are looked up here by order number, and each written
        /// Sales file is copied here with an "INVOICE" prefix.
        /// </summary>
        public string XmlDatabaseFolder;

        /// <summary>
        /// Set to GlobalExchangeFolder\OUT in StartWorking; every outgoing Sales and Stock file is
        /// written under it.
        /// </summary>
        string folderToWrite;

        /// <summary>
        /// Set to GlobalExchangeFolder\IN in StartWorking; GetDataFromERP reads and then clears it.
        /// </summary>
        string folderToWatch;

        /// <summary>
        /// A WinForms timer ticks on the UI thread. The Tag of SendDataTimer and GetDataTimer holds
        /// a bool that is true once that schedule will not run again, and ThreadTimerTick reads it.
        /// </summary>
        Timer SendDataTimer, GetDataTimer, ThreadTimer;

        /// <summary>
        /// Application.DoEvents is called during zipping and file import, so a tick can fire while
        /// another tick's work is still running. A tick that finds this flag set returns without
        /// stopping its timer, so it simply tries again on its next interval.
        /// </summary>
        bool deviceBusy;

        /// <summary>
        /// Relative to GlobalExchangeFolder; MakeArchive keeps one subfolder per archived folder,
        /// such as ARCHIVE\OUT.
        /// </summary>
        string ArchiveDirectory = "ARCHIVE";

        /// <summary>
        /// Set by zip_SaveProgress and polled by WaitForZip.
        /// </summary>
        bool zipIsWorking = false;

        /// <summary>
        /// Running totals since the last StartWorking. They are not reset per tick, so every
        /// message line reports the total so far.
        /// </summary>
        int ordersCount;
        int invoicesCount;
        int despatchCount;
        int receivingCount;

        public ImportExportEDIDisco()
        {
            // Every underscore-prefixed base flag is set to true, while MultiDevice itself is set
            // to false and the File interface is the only one listed as supported.
            base._AutoStart = true;
            base._Clients = true;
            base._Enabled = true;
            base._Interface = true;
            base._MultiDevice = true;
            base._ServerId = true;
            base._ServerName = true;
            base._ServerType = true;
            base._Started = true;
            base._StartTypeSendData = true;
            base._StartTypeGetData = true;
            base._TimeToGetData = true;
            base._TimeToSendData = true;
            base._SendDataInterval = true;
            base._GetDataInterval = true;
            base._GlobalExchangeFolder = true;
            base._FTPServerAddress = true;
            base._FTPServerPort = true;
            base._GoodsIDField = true;
            base._PartnerIDField = true;
            base._GoodsGroupList = true;
            base._OnlyTimeToGetData = true;
            base._OnlyTimeToSendData = true;
            base._AlternativeUnload = true;
            base._ServerObject = true;

            base.LicenseRequired = true;
            base.MultiDevice = false;
            base.SupportedInterfaces = new List<Interfaces> { Interfaces.File };

            base.AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
        }

        #region Public methods
        /// <summary>
        /// The counters and base state are reset on every call, but the folders and timers are
        /// built only when the server is not already Started.
        /// </summary>
        public override void StartWorking()
        {
            ordersCount = 0;
            invoicesCount = 0;
            despatchCount = 0;
            receivingCount = 0;

            base.StartWorking();
            try
            {
                if (!Started)
                {
                    // With the FTP interface the configured exchange folder is replaced by a local
                    // ExchangeDisco folder, with the name appended directly to AppWorkingFolder.
                    if (Interface == Interfaces.FTP)
                    {
                        GlobalExchangeFolder = string.Format(@"{0}ExchangeDisco", GlobalData.AppWorkingFolder);
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    folderToWrite = string.Format(@"{0}\OUT", GlobalExchangeFolder);
                    folderToWatch = string.Format(@"{0}\IN", GlobalExchangeFolder);

                    XmlDatabaseFolder = string.Format(@"{0}XMLDatabaseDisco", GlobalData.AppWorkingFolder);
                    if (!Directory.Exists(XmlDatabaseFolder)) Directory.CreateDirectory(XmlDatabaseFolder);

                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);

                    GlobalData.WHProInit(true);

                    // If the connection could not be made, the method returns before Started is
                    // set, so no timers exist and StopWorking will do nothing.
                    if (GlobalData.WHPro == null) return;

                    Started = true;

                    // Watcher that checks once a second whether both schedules have finished.
                    ThreadTimer = new Timer {Interval = 1000};
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

                    InitializeConnection();

                    InitializeGetTimer();
                    Thread.Sleep(100);
                    InitializeSendTimer();

                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception exc)
            {
                // A failure here stops the server, but StopWorking acts only if Started had
                // already been set to true.
                Logger.RegisterMessage(this, exc);
                StopWorking();
            }

            GC.Collect();
        }

        /// <summary>
        /// Started is cleared first, and deviceBusy is reset so that a later StartWorking is not
        /// blocked by an interrupted tick. The timers are dropped so that the next start creates
        /// fresh ones.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    Started = false;
                    deviceBusy = false;

                    base.StopWorking();
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();

                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;

                    Started = false;

                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
            }
            GC.Collect();
        }

        public override void Init()
        {
            base.Init();
        }
        #endregion

        #region Private Methods

        void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        void InitializeSendTimer()
        {
            // Cycle uses the configured minutes, so an interval of 5 gives 300000 ms. The other
            // modes tick every minute, so the time-of-day and exact-time checks are made once per
            // minute.
            SendDataTimer = new Timer {Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval * 60000 : 60000};
            SendDataTimer.Tag = false;

            // WithServerStart ticks after one second, so the single run happens almost at once.
            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            
            SendDataTimer.Tick += SendDataTimerTick;

            // DoNotStart never ticks, so its Tag is set to true at once and the watcher counts it
            // as finished.
            if (StartTypeSendData != StartTypes.DoNotStart)
                SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        void InitializeGetTimer()
        {
            // Same interval rules as the send timer, using GetDataInterval.
            GetDataTimer = new Timer {Interval = StartTypeGetData == StartTypes.Cycle ? GetDataInterval * 60000 : 60000};
            GetDataTimer.Tag = false;

            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;

            GetDataTimer.Tick += GetDataTimerTick;

            if (StartTypeGetData != StartTypes.DoNotStart)
                GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        #endregion

        #region Events

        /// <summary>
        /// The timer is stopped before the work so that no further tick queues up during it. Each
        /// case restarts the timer only if more runs are due, and the one-shot cases set Tag to
        /// true instead.
        /// </summary>
        void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;
                deviceBusy = true;
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    #region OnStart
                    case StartTypes.WithServerStart:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    #endregion
                    #region Interval
                    case StartTypes.Cycle:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    #endregion
                    #region EveryDay
                    case StartTypes.EveryDayAtExactTime:
                        // The times are compared as "HH:mm" strings. With TimeToSendData at 14:30,
                        // the work runs on the one-minute tick that falls inside 14:30, on any
                        // day.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    #endregion
                    #region Once
                    case StartTypes.ExactDateTime:
                        // The full date and minute must match. After that single run Tag becomes
                        // true and the timer stays stopped.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") ==
                            TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                    #endregion
                }
                deviceBusy = false;
            }
            catch (Exception exc)
            {
                // Any failure in the send work stops the whole server; StopWorking also resets
                // deviceBusy.
                Logger.RegisterMessage(this, exc);
                StopWorking();
            }
        }

        /// <summary>
        /// Mirrors SendDataTimerTick for import, using TimeToGetData and GetDataTimer.
        /// </summary>
        void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;
                deviceBusy = true;
                GetDataTimer.Stop();

                switch (StartTypeGetData)
                {
                    #region OnStart
                    case StartTypes.WithServerStart:
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    #endregion
                    #region Interval
                    case StartTypes.Cycle:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    #endregion
                    #region EveryDay
                    case StartTypes.EveryDayAtExactTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    #endregion
                    #region Once
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") ==
                            TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else
                            GetDataTimer.Start();
                        break;
                    #endregion
                }
                deviceBusy = false;
            }
            catch (Exception exc)
            {
                Logger.RegisterMessage(this, exc);
                StopWorking();
            }
        }


        /// <summary>
        /// The watcher is stopped while it checks. Only WithServerStart, a completed ExactDateTime
        /// run or DoNotStart set Tag, so Cycle and EveryDayAtExactTime keep the server running. For
        /// example, a WithServerStart send with a DoNotStart get stops the server about a second
        /// after the first send finishes.
        /// </summary>
        void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            if ((bool) SendDataTimer.Tag && (bool) GetDataTimer.Tag)
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }

        }

        /// <summary>
        /// Polls up to 1000 times at 10 ms, about 10 seconds, pumping messages and returning as
        /// soon as zipIsWorking is false. If no save took place, the flag is already false, so it
        /// returns after the first pause. A timeout is logged, not thrown.
        /// </summary>
        void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                Thread.Sleep(10);
                if(zipIsWorking==false) return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }
        
        /// <summary>
        /// Every file directly under the given exchange subfolder is added under its bare file name
        /// to a zip named by the current second, such as ARCHIVE\OUT\yyyy_MM_dd_HHmmss.zip. The
        /// archive directory is created even when the folder is empty, but no zip is saved then.
        /// </summary>
        void MakeArchive(string folderToArchive, bool deleteAfterOperation)
        {
            string fileName = "";
            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += zip_SaveProgress;
                foreach (string sFile in Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
                {
                    fileName = Path.GetFileName(sFile);
                    zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + fileName).FileName = fileName;
                }
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                    Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                if (zip.Count > 0)
                    zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" +
                             DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
            }
            WaitForZip();
            // Both callers pass false. The OUT files are therefore kept, and GetDataFromERP
            // deletes its IN files itself.
            if (!deleteAfterOperation) return;
            foreach (string sFile in Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
            {
                File.Delete(sFile);
            }
        }

        /// <summary>
        /// Every progress event marks zipping as busy; only the Saving_Completed event clears the
        /// flag again.
        /// </summary>
        void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType != ZipProgressEventType.Saving_Completed) return;
            zipIsWorking = false;
        }
        #endregion

        #region SendDataToERP

        /// <summary>
        /// Invoices are written before the stock file and the archive is made after both, so each
        /// zip holds that run's files. OUT is never emptied here, so later zips also hold the
        /// earlier files.
        /// </summary>
        void SendDataToERP()
        {
            SelectOperations();
            MakeArchive("OUT", false);
            ServerActiveState = ServerActiveState.Working;
            ServerMessage += string.Format("\r\nФактури {0}", invoicesCount);
        }

        void SelectOperations()
        {
            SelectInvoices();
            SelectStock();
        }

        void SelectDespatchAdvices()
        { 
        }

        /// <summary>
        /// Exports sale operations (OperType 2) whose Note does not yet start with INVOICE and
        /// whose goods belong to the configured groups.
        /// </summary>
        void SelectInvoices()
        {
            string dataFile = "";
            string invoiceNumber = "";
            string partnerCode = "";
            // The first and last characters of the group list are dropped for use inside SQL IN
            // (...); a list "[3,7]" becomes "3,7".
            string goodsGroupIDs = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);

            // The first SELECT takes sale accounts that have a documents row. The UNION adds sale
            // accounts without one, with ID -1 and a blank description, and UNION removes
            // duplicate rows.
            DataSet ds =
                GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT DISTINCT documents.ID, documents.Acct, documents.OperType, documents.Description "+
                    "FROM documents, operations WHERE  operations.Note NOT LIKE 'INVOICE%' "+
                    "AND operations.OperType = 2 AND operations.Acct = documents.Acct AND operations.OperType = documents.OperType "+
                    "AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodsGroupIDs + ")))" +
                    "UNION " +
                    "SELECT DISTINCT -1 as ID, operations.Acct, operations.OperType, ' ' AS Description "+
                    "FROM operations WHERE  operations.Note NOT LIKE 'INVOICE%' " +
                    "AND operations.OperType = 2 AND operations.Acct NOT IN"+
                    "(SELECT documents.Acct FROM documents WHERE documents.OperType = 2) "+
                    "AND operations.[GoodID] IN (SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodsGroupIDs + ")))", "operations");

            // With nothing to export, no Sales file is written and nothing is copied to the XML
            // database.
            if (ds.Tables[0].Rows.Count < 1) return;

            string fileName = "Sales" + DateTime.Now.ToString("_yyyyMMdd_HHmmss") + ".xml";
            
            // Gathers the header and line lists of every invoice that is not written to its own
            // per-partner file.
            EDIDocumentDisco salesGlobal = new EDIDocumentDisco("Invoice");
            salesGlobal.mainOperationType = MIOperation.Sale;

            foreach (DataRow rw in ds.Tables[0].Rows)
            {                
                invoicesCount++;
                EDIDocumentDisco edi = new EDIDocumentDisco("Invoice");
                edi.GoodIDField = GoodsIDField.ToString();
                edi.PartnerIDField = PartnerIDField.ToString();
                edi.mainOperationNumber = Convert.ToInt32(rw["Acct"]); // Фактура No
                edi.mainOperationType = MIOperation.Sale;
                edi.mainDocumentID = Convert.ToInt32(rw["ID"]);    
                edi.XmlDatabaseFolder = XmlDatabaseFolder;
                edi.GoodsGroups = goodsGroupIDs;
                edi.FillOperation();

                // Read operations for invoice 
                DataSet ords =
                    GlobalData.WHPro.dbApp.ExecuteDataset(
                       "SELECT DISTINCT a.Note, a.PartnerID FROM operations a WHERE a.OperType = 2 AND a.Acct = "+Convert.ToInt32(rw["Acct"]).ToString(), "operations");

                DataRow ord = ords.Tables[0].Rows[0];


                try
                    {
                    // Note is split as "order|line", so "ORD1|5" gives order file ORD1.xml and
                    // line value 5. A Note without '|' throws here, and the empty catch skips the
                    // order matching, but the invoice is still exported and marked.
                    string ordNumber = ord["Note"].ToString().Split('|')[0];                    
                    string ordLine = ord["Note"].ToString().Split('|')[1];
                    dataFile = ordNumber;

                    EDIDocumentDisco orderDoc = new EDIDocumentDisco();
                    if (File.Exists(XmlDatabaseFolder + "\\" + ordNumber + ".xml"))
                    {                        
                        orderDoc.LoadXML(XmlDatabaseFolder + "\\" + ordNumber + ".xml");


                        foreach (EDIDocumentDisco._SalesDocumentLine saleLine in edi.SendSales.SalesDocumentLine)
                        {
                            // Every sale line takes the part of the Note after '|' as its
                            // OrderNumber, even when no order line matches.
                            saleLine.OrderNumber = ordLine;
                            foreach (EDIDocumentDisco._OrderLines ordLin in orderDoc.ReceiveOrders.OrderLines)
                            {
                                // An order line matches when its order number, SKU code and
                                // quantity (compared as decimals) equal the sale line's. The
                                // defaults " " and "0" are then replaced by the order's values
                                // when those are present, and if several order lines match, the
                                // last one wins.
                                if (ordLin.OrderNumber == saleLine.OrderNumber && ordLin.SKUCode == saleLine.DistributorItemCode && Convert.ToDecimal(ordLin.Quantity) == Convert.ToDecimal(saleLine.DistributorQuantity))
                                {
                                    saleLine.OrderLineNumber = " ";
                                    saleLine.Promotion = "0";
                                    if(!string.IsNullOrEmpty(ordLin.OrderLineNumber)) saleLine.OrderLineNumber = ordLin.OrderLineNumber;
                                    if(!string.IsNullOrEmpty(ordLin.Promotion)) saleLine.Promotion = ordLin.Promotion;
                                }
                            }
                        }
                    }
                }


                    catch (Exception)
                    {
                    }

                // The invoice's partner is looked up to find its partner group name. A non-empty
                // name sends the invoice to its own file,
                // OUT\<group>\<mainDocType>\Sales_<timestamp>_<Acct>.xml, and keeps it out of the
                // combined file. An empty name falls back to the combined file.
                if (AlternativeUnload)
                {
                    partnerCode = ((object)GlobalData.WHPro.dbApp.ExecuteScalar(
                        "SELECT a.Name FROM partnersgroups a, partners b WHERE a.ID = b.GroupID AND b.ID = "+ord["PartnerID"].ToString())).ToString();
                    if (!string.IsNullOrEmpty(partnerCode))
                    {
                        partnerCode = Path.Combine(folderToWrite, partnerCode + "\\"+ edi.mainDocType);
                        if (!Directory.Exists(partnerCode)) Directory.CreateDirectory(partnerCode);
                        edi.WriteDocumentToXml(Path.Combine(partnerCode, Path.GetFileNameWithoutExtension(fileName) + "_" + rw["Acct"] + ".xml"));
                    }
                    else
                    {
                        salesGlobal.SendSales.SalesDocument.AddRange(edi.SendSales.SalesDocument);
                        salesGlobal.SendSales.SalesDocumentLine.AddRange(edi.SendSales.SalesDocumentLine);
                    }
                } 
                else
                {
                    salesGlobal.SendSales.SalesDocument.AddRange(edi.SendSales.SalesDocument);
                    salesGlobal.SendSales.SalesDocumentLine.AddRange(edi.SendSales.SalesDocumentLine);
                }
                // Marking the Note as "INVOICE;" plus the old text, so "ORD1|5" becomes
                // "INVOICE;ORD1|5", makes the NOT LIKE 'INVOICE%' filter skip this account on
                // later runs. Quotes are doubled to keep the SQL literal valid.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'INVOICE;" + ord["Note"].ToString().Replace("'", "''") + "' WHERE operations.OperType = 2 AND operations.Acct = " + rw["Acct"].ToString());
                dataFile = edi.XmlFileName;
            }

            
            // The combined file is written whenever any row was found, even if every invoice went
            // to a per-partner file.
            salesGlobal.WriteDocumentToXml(Path.Combine(folderToWrite, fileName));

            dataFile = salesGlobal.XmlFileName;
            // The copy is named "INVOICE" plus the file name without its extension, so
            // Sales_<timestamp>.xml becomes INVOICESales_<timestamp>.xml, and an existing copy is
            // overwritten.
            File.Copy(dataFile, XmlDatabaseFolder + "\\INVOICE" + Path.GetFileNameWithoutExtension(dataFile) + ".xml", true);
        }

        /// <summary>
        /// A stock-taking document built from the full group list is written to OUT on every send
        /// run, with no check for empty data.
        /// </summary>
        void SelectStock()
        {
            string fileNameToWrite = "Stock" + DateTime.Now.ToString("_yyyyMMdd_HHmmss") + ".xml";
            EDIDocumentDisco edi = new EDIDocumentDisco(GoodsGroupsIDList);
            edi.GoodIDField = GoodsIDField.ToString();
            edi.PartnerIDField = PartnerIDField.ToString();
            edi.mainOperationType = MIOperation.StockTaking;
            edi.XmlDatabaseFolder = XmlDatabaseFolder;
            edi.ServerObject = ServerObject;
            edi.FillOperation();
            edi.WriteDocumentToXml(Path.Combine(folderToWrite, fileNameToWrite));
        }

        #endregion

        #region GetDataFromERP
        /// <summary>
        /// The list of all inbox files is read before processing, and only those files are deleted
        /// after archiving. A file that arrives meanwhile is zipped but stays in IN for the next
        /// run.
        /// </summary>
        void GetDataFromERP()
        {           
            string[] inboxFiles = new string[0];
            if (Directory.Exists(folderToWatch))
            {
                inboxFiles = Directory.GetFiles(folderToWatch);
                // Only .xml files are imported. A file that throws ends the loop, and the tick's
                // catch then stops the server with the files still in IN.
                string[] files = Directory.GetFiles(folderToWatch, "*.xml");
                EDIDocumentDisco edi;
                foreach (string file in files)
                {
                    edi = new EDIDocumentDisco("");
                    edi.XmlDatabaseFolder = XmlDatabaseFolder;
                    edi.GoodIDField = GoodsIDField.ToString();
                    edi.PartnerIDField = PartnerIDField.ToString();
                    edi.LoadXML(file);
                    edi.ServerObject = ServerObject;
                    edi.CreateOperation();
                    // Adds the number of orders read from this file to the running total shown in
                    // ServerMessage.
                    ordersCount += edi.ReceiveOrders.Order.Count; 
                    // Keeps the UI responsive between files; deviceBusy stops the timer ticks from
                    // starting new work meanwhile.
                    Application.DoEvents();
                }
            }
            MakeArchive("IN", false);
            foreach (string inboxFile in inboxFiles) File.Delete(inboxFile);
            ServerActiveState = ServerActiveState.Working;
            ServerMessage += string.Format("\r\nПоръчки {0}", ordersCount);
        }
        #endregion

        /// <summary>
        /// Shows the server type's display name wherever this object is turned into text.
        /// </summary>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}

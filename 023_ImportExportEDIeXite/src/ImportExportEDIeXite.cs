/*
 * Runs a timer-driven EDI exchange server with two passes. The outbound pass turns sale operations
 * into despatch-advice and invoice XML files in the OUT exchange folder. The inbound pass loads
 * XML files from IN and creates operations from them. Each pass has its own Windows Forms timer
 * scheduled by its configured start type, and the shared deviceBusy flag keeps the two passes from
 * overlapping. Progress along the document chain is recorded in the Note column of the operations
 * table with prefixes such as ORDER, DESADV and INVOICE, and generated XML is copied into
 * XmlDatabaseFolder so later passes can reload it by number. After each pass the exchange folder
 * is zipped into an ARCHIVE subfolder, and a watchdog timer stops the server once both data timers
 * have marked themselves finished.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

using JalreTia;
using JalreTia.Managers;
using Zip = Ionic.Zip;

namespace ImportExportEDIeXite
{
    /// <summary>
    /// Timers, counters and flags are instance state shared by the tick handlers; all handlers run
    /// on the thread that owns the Windows Forms timers.
    /// </summary>
    public class ImportExportEDIeXite : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Import/Export EDI eXite";

        /// <summary>
        /// OUT and IN subfolders of GlobalExchangeFolder, set in StartWorking; generated XML is
        /// written to folderToWrite and inbound XML is read from folderToWatch.
        /// </summary>
        private string folderToWrite;
        private string folderToWatch;
        /// <summary>
        /// Each data timer's Tag holds a bool that becomes true once that timer will not fire
        /// again; ThreadTimerTick stops the server when both are true.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// Set for the duration of a send or get pass, so a tick of the other timer returns at once
        /// instead of overlapping.
        /// </summary>
        private bool deviceBusy;
        /// <summary>
        /// Time of the previous daily-schedule check, passed by ref to DailyTimeReached so that a
        /// daily time fires once per crossing.
        /// </summary>
        private DateTime lastDailySendCheck;
        private DateTime lastDailyGetCheck;

        /// <summary>
        /// Folder from which order, despatch, receiving-advice and invoice XML are reloaded by
        /// number; this class copies each DESADV and INVOICE it writes into it.
        /// </summary>
        public string XmlDatabaseFolder;
        /// <summary>
        /// Subfolder of GlobalExchangeFolder where MakeArchive stores zips, with one folder per
        /// archived source (ARCHIVE\IN, ARCHIVE\OUT).
        /// </summary>
        private string ArchiveDirectory = "ARCHIVE";

        /// <summary>
        /// Closed in StopWorking when connected.
        /// </summary>
        private SharpSsh.Sftp sshCp;

        /// <summary>
        /// The underscore flags mark which configuration settings apply to this server type:
        /// schedule, exchange-folder and FTP login settings are on, while serial, IP-device and
        /// prefix settings are off.
        /// </summary>
        public ImportExportEDIeXite()
        {
            _AutoStart = true;
            _BaudRate = false;
            _Clients = true;
            _DatabasePath = false;
            _DataBits = false;
            _Enabled = true;
            _ExchangeFileIn = false;
            _ExchangeFileOut = false;
            _ExchangeFolderInbox = false;
            _ExchangeFolderOutbox = false;
            _Interface = true;
            _IPAddress = false;
            _IPPort = false;
            _MACAddress = false;
            _MultiDevice = true;
            _Parity = false;
            _Permission = false;
            _PortNumber = false;
            _Prefix = false;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTime = false;
            _StopBit = false;
            _Suffix = false;
            _SupportedInterfaces = false;
            _TerminatorKey = false;
            _UseEnter = false;
            _UseExtraSymbols = false;
            _UsePrefixes = false;
            _UseSuffixes = false;
            _UseTerminatorKey = false;
            _UseDriver = false;
            _ECRSerialNumber = false;
            _Partner = false;
            _Object = false;
            _RecordId = false;

            _StartTypeSendData = true;
            _StartTypeGetData = true;
            _TimeToGetData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _GetDataInterval = true;
            _GlobalExchangeFolder = true;

            _FTPServerAddress = true;
            _FTPServerPort = true;
            _UserLogin = true;
            _UserPassword = true;

            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;

            LicenseRequired = true;
            ExtendedLicenseRequired = true;
            MultiDevice = false;

            // Only file-folder and FTP exchange are offered; with FTP the exchange folder is
            // replaced in StartWorking.
            SupportedInterfaces = new List<Interfaces>() { Interfaces.File, Interfaces.FTP };

            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();

        }

        /// <summary>
        /// Set by zip_SaveProgress while a zip is being written and cleared on Saving_Completed;
        /// WaitForZip polls it.
        /// </summary>
        private bool zipIsWorking = false;

        /// <summary>
        /// Reset only in StartWorking, so across repeated runs the counts accumulate and each pass
        /// appends running totals to ServerMessage.
        /// </summary>
        private int ordersCount;
        private int invoicesCount;
        private int despatchCount;
        private int receivingCount;

        public override void StartWorking()
        {
            ordersCount = 0;
            invoicesCount = 0;
            despatchCount = 0;
            receivingCount = 0;

            base.StartWorking();
            try
            {
                // The Started guard makes a second call a no-op while the server is running.
                if (!Started)
                {
                    if (Interface == Interfaces.FTP)
                    {
                        // With FTP the configured folder is ignored and a fixed folder under the
                        // application working folder is used, created if missing.
                        GlobalExchangeFolder = JalreTia.GlobalData.AppWorkingFolder + "ExchangeeXite";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }
                    folderToWrite = GlobalExchangeFolder + "\\OUT";
                    folderToWatch = GlobalExchangeFolder + "\\IN";

                    XmlDatabaseFolder = JalreTia.GlobalData.AppWorkingFolder + "XMLDatabaseeXite";
                    if (!Directory.Exists(XmlDatabaseFolder)) Directory.CreateDirectory(XmlDatabaseFolder);

                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);

                    // If the database object cannot be created, the method returns with Started
                    // still false and no timers created, so nothing runs and Started is not
                    // logged.
                    JalreTia.GlobalData.WHProInit(true);
                    if (JalreTia.GlobalData.WHPro == null) return;

                    Started = true;
                    // Watchdog that ticks every second and shuts the server down once both data
                    // timers report finished.
                    ThreadTimer = new Timer() { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

                    InitializeConnection();
                    // The get timer is created before the send timer; both are Windows Forms
                    // timers, so their ticks are queued on this thread and run one after another.
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();


                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            GC.Collect();
        }

        public override void StopWorking()
        {
            // Started is cleared first, so a nested call (the tick handlers call StopWorking on
            // error) falls through the guard. deviceBusy is cleared so that a later restart is not
            // blocked by a pass that ended in an exception.
            try
            {
                if (Started)
                {
                    Started = false;
                    deviceBusy = false;
                    base.StopWorking();
                    if ((sshCp != null) && (sshCp.Connected)) sshCp.Close();
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    // The timers are discarded; StartWorking creates new ones on the next start.
                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;
                    Started = false;
                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            GC.Collect();
        }

        public override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Re-initialises the database object; each send and get pass also calls WHProInit again.
        /// </summary>
        private void InitializeConnection()
        {
            JalreTia.GlobalData.WHProInit(true);
        }

        /// <summary>
        /// In Cycle mode the interval is SendDataInterval minutes (5 gives 300000 ms). The daily
        /// and exact-time modes poll every 60000 ms, matching the minute resolution of their
        /// checks. Tag starts false, meaning the timer is still pending.
        /// </summary>
        private void InitializeSendTimer()
        {
            // Starting the daily window now means that a daily time already past today does not
            // run until the next day.
            lastDailySendCheck = DateTime.Now;
            SendDataTimer = new Timer()
            {
                Interval = (StartTypeSendData == StartTypes.Cycle) ? SendDataInterval * 1000 * 60 : 60000,
                Tag = false
            };

            // WithServerStart uses 1000 ms, so its single run comes about a second after start.
            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            // DoNotStart never starts the timer and marks it finished at once, so only the other
            // timer keeps the server alive.
            if (StartTypeSendData != StartTypes.DoNotStart) SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Mirrors InitializeSendTimer using the get-side settings.
        /// </summary>
        private void InitializeGetTimer()
        {
            lastDailyGetCheck = DateTime.Now;
            GetDataTimer = new Timer()
            {
                Interval = (StartTypeGetData == StartTypes.Cycle) ? GetDataInterval * 1000 * 60 : 60000,
                Tag = false
            };

            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.DoNotStart) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        /// <summary>
        /// The timer is stopped while the pass runs so a long pass does not queue more ticks; each
        /// branch either restarts it or sets Tag true to mark it finished.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Returns while a get pass is running; the timer is still running here, so the
                // send is retried on the next tick.
                if (deviceBusy) return;
                deviceBusy = true;

                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    case StartTypes.WithServerStart:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Polled every minute; the pass runs only in the tick where the daily time has
                    // passed since the previous check, and polling continues afterwards.
                    case StartTypes.EveryDayAtExactTime:
                        if (DailyTimeReached(TimeToSendData, ref lastDailySendCheck))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Compares to the minute as formatted text; only a tick that falls inside the
                    // configured minute runs the pass once and finishes, while any other tick
                    // keeps polling.
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                }
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Same scheduling as SendDataTimerTick, driving the inbound pass instead.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;
                deviceBusy = true;
                GetDataTimer.Stop();
                switch (StartTypeGetData)
                {
                    case StartTypes.WithServerStart:
                        GetDataFromERP();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:
                        GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.EveryDayAtExactTime:
                        if (DailyTimeReached(TimeToGetData, ref lastDailyGetCheck))
                            GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else GetDataTimer.Start();
                        break;
                }
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        private void ThreadTimerTick(object sender, EventArgs e)
        {
            // Logs a heartbeat during minutes 0, 15 and 30; because this runs every second, each
            // of those minutes produces about sixty log lines.
            if ((DateTime.Now.Minute == 15) || (DateTime.Now.Minute == 30) || (DateTime.Now.Minute == 0))
                Logger.RegisterMessage(this, string.Format("{0} - Working", DateTime.Now));

            // Stops the server once both data timers have marked themselves finished (one-shot
            // modes or DoNotStart); Cycle and daily modes never set Tag, so the server keeps
            // running.
            ThreadTimer.Stop();
            if ((((bool)SendDataTimer.Tag) && ((bool)GetDataTimer.Tag)))
            {
                StopWorking();
            }
            else ThreadTimer.Start();
        }

        /// <summary>
        /// Builds today's occurrence of the hour and minute of time, moves it back a day if it is
        /// still ahead, and reports whether the previous check came before it. With 08:30, a check
        /// at 08:29:40 followed by one at 08:30:40 gives true, because 08:29:40 &lt; 08:30.
        /// lastCheck then becomes 08:30:40, so the check at 08:31:40 gives false. At 07:00, the
        /// target becomes yesterday's 08:30.
        /// </summary>
        private bool DailyTimeReached(DateTime time, ref DateTime lastCheck)
        {
            DateTime now = DateTime.Now;
            DateTime at = now.Date.AddHours(time.Hour).AddMinutes(time.Minute);
            if (at > now) at = at.AddDays(-1);
            bool reached = lastCheck < at;
            lastCheck = now;
            return reached;
        }

        /// <summary>
        /// Pumps messages and sleeps 10 ms up to 1000 times (about ten seconds) until zipIsWorking
        /// is false; on timeout it only logs, so the caller continues either way.
        /// </summary>
        private void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
                if (!zipIsWorking) return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Zips every file directly inside GlobalExchangeFolder\folderToArchive into
        /// ARCHIVE\folderToArchive\yyyy_MM_dd_HHmmss.zip. Entry names are bare file names, so the
        /// zip is flat.
        /// </summary>
        private void MakeArchive(string folderToArchive, bool deleteAfterOperation)
        {
            string fname = "";
            using (Zip.ZipFile zip = new Zip.ZipFile())
            {
                zip.SaveProgress += zip_SaveProgress;
                string[] fileEntries = Directory.GetFiles(GlobalExchangeFolder + @"\" + folderToArchive);
                foreach (string fileName in fileEntries)
                {
                    fname = Path.GetFileName(fileName);
                    zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + fname).FileName = fname;
                }
                // The archive folder is created even when no files are found.
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                    Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);

                // An empty source folder produces no zip file.
                if (zip.Count > 0)
                    zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory +
                        "\\" + folderToArchive + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
            }
            WaitForZip();
            // Only with deleteAfterOperation are the source files removed after zipping; both
            // callers in this class pass false.
            if (!deleteAfterOperation) return;
            string[] fileEntriesDelete = Directory.GetFiles(GlobalExchangeFolder + @"\" + folderToArchive);
            foreach (string fileNameDelete in fileEntriesDelete)
            {
                File.Delete(fileNameDelete);
            }
        }

        /// <summary>
        /// Set true on every progress event and reset only on Saving_Completed.
        /// </summary>
        private void zip_SaveProgress(object sender, Zip.SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType == Zip.ZipProgressEventType.Saving_Completed) zipIsWorking = false;
        }

        /// <summary>
        /// Despatch advices are generated before invoices because invoices are selected from
        /// operations whose Note already carries an ADV entry. A despatch written in this pass can
        /// therefore be invoiced in the same pass. OUT is archived but not emptied.
        /// </summary>
        private void SendDataToERP()
        {
            JalreTia.GlobalData.WHProInit(true);
            SelectOperations();
            MakeArchive("OUT", false);
            // Marks the server inactive after the pass and appends the cumulative invoice and
            // despatch counts to ServerMessage.
            ServerActiveState = ServerActiveState.Stopped;

            ServerMessage += string.Format("\r\nФактури {0} \r\nПродажби {1}", invoicesCount, despatchCount);
        }

        private void SelectOperations()
        {
            SelectDespatchAdvices();
            SelectInvoices();
        }

        /// <summary>
        /// Picks sale operations (OperType 2) whose Note begins with ORDER. After writing, the Note
        /// is prefixed with DESADV, so the row no longer matches on later passes.
        /// </summary>
        private void SelectDespatchAdvices()
        {
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                        @"SELECT DISTINCT a.OperType, a.Acct, a.Note FROM operations a " +
                        "WHERE a.Note LIKE 'ORDER%' AND a.OperType = 2"
                         , "operations");

            if (ds.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                despatchCount++;
                // A Note of ORDER123 gives order number 123, which is used to load ORDER123.xml
                // from XmlDatabaseFolder.
                string numberOrder = dr["Note"].ToString().Replace("ORDER", "");

                EDIDocumenteXite enu = new EDIDocumenteXite("DespatchAdvice");
                enu.mainOperationNumber = Convert.ToInt32(dr["Acct"]);
                enu.mainOperationType = MIOperation.Sale;
                enu.XmlDatabaseFolder = XmlDatabaseFolder;

                EDIDocumenteXite enuOrder = new EDIDocumenteXite();
                enuOrder.LoadXML(XmlDatabaseFolder + @"\ORDER" + numberOrder + ".xml");

                enu.HEAD.SUPPLIER = enuOrder.HEAD.SUPPLIER;
                enu.HEAD.BUYER = enuOrder.HEAD.BUYER;
                enu.ORDERNUMBER = enuOrder.NUMBER;
                enu.ORDERDATE = enuOrder.DATE;
                enu.FillOperation();
                enu.SUPPLIERNUMBER = enuOrder.SUPPLIERNUMBER;
                enu.HEAD.SUPPLIERNUMBER = enuOrder.HEAD.SUPPLIERNUMBER;
                enu.HEAD.DELIVERYPLACE = enuOrder.HEAD.DELIVERYPLACE;
                enu.HEAD.INVOICEPARTNER = enuOrder.HEAD.INVOICEPARTNER;
                enu.HEAD.ORDERPARTNER = enuOrder.HEAD.ORDERPARTNER;
                // Keeps the order's delivery date when it has one, otherwise the value
                // FillOperation produced.
                enu.DELIVERYDATE = !string.IsNullOrEmpty(enuOrder.DELIVERYDATE) ? enuOrder.DELIVERYDATE : enu.DELIVERYDATE;

                // Positions of the first packing sequence are matched to order positions by
                // PRODUCT, copying the buyer product id, ordered quantity and unit, and empties
                // code. The delivered unit takes the order unit only when that unit is non-empty.
                // If the order lists a product more than once, the last matching line wins.
                foreach (EDIDocumenteXite._POSITION pd in enu.HEAD.PACKINGSEQUENCE[0].POSITION)
                {
                    foreach (EDIDocumenteXite._POSITION po in enuOrder.HEAD.POSITION)
                    {
                        if (po.PRODUCT == pd.PRODUCT)
                        {
                            pd.PRODUCTIDBUYER = po.PRODUCTIDBUYER;
                            pd.ORDEREDQUANTITY = po.ORDEREDQUANTITY;
                            pd.ORDERUNIT = po.ORDERUNIT;
                            if (!string.IsNullOrEmpty(pd.ORDERUNIT)) pd.DELIVEREDUNIT = pd.ORDERUNIT;
                            pd.EMPTIESCODE = po.EMPTIESCODE;
                        }
                    }
                }

                enu.WriteDocumentToXml(folderToWrite);

                // A Note of ORDER123 with despatch number 45 becomes DESADV45;ORDER123; single
                // quotes are doubled for the SQL literal.
                JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery(
                    "UPDATE operations SET operations.Note = '" + ("DESADV" + enu.NUMBER + ";" + dr["Note"].ToString()).Replace("'", "''") +
                    "' WHERE operations.OperType = 2 AND operations.Acct = " + dr["Acct"].ToString());

                // Keeps a copy as DESADV plus number .xml, overwriting any earlier one, so
                // SelectInvoices can reload it.
                File.Copy(enu.XmlFileName, XmlDatabaseFolder + @"\DESADV" + enu.NUMBER + ".xml", true);
            }
        }

        /// <summary>
        /// Selects documents of sale operations whose Note contains ADV but does not yet begin with
        /// INVOICE; each distinct document row becomes one invoice.
        /// </summary>
        private void SelectInvoices()
        {
            DataSet ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                        @"SELECT DISTINCT documents.ID, documents.Acct, documents.OperType, documents.Description " +
                        "FROM documents, operations WHERE operations.Note LIKE '%ADV%' " +
                        "AND operations.Note NOT LIKE 'INVOICE%' AND operations.OperType = 2 AND " +
                        "operations.Acct = documents.Acct AND operations.OperType = documents.OperType"
                        , "operations");

            if (ds.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dr in ds.Tables[0].Rows)
            {
                invoicesCount++;
                string numberOrder = "";
                string numberDesadv = "";
                string numberRec = "";

                string[] numbersADV = new string[0];
                string noteADV = "";
                EDIDocumenteXite enuOrder = new EDIDocumenteXite();
                EDIDocumenteXite enuDesadv = new EDIDocumenteXite();
                EDIDocumenteXite enuRec = new EDIDocumenteXite();

                EDIDocumenteXite enu = new EDIDocumenteXite("Invoice");
                enu.mainOperationNumber = Convert.ToInt64(dr["Acct"]);
                enu.mainOperationType = MIOperation.Invoice;
                enu.mainDocumentID = Convert.ToInt32(dr["ID"]);
                enu.XmlDatabaseFolder = XmlDatabaseFolder;

                // Re-reads the sale operation's Note to parse the chain of linked document
                // numbers.
                DataRow drADV = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset(
                                "SELECT a.Note FROM operations a WHERE a.OperType = 2 AND a.Acct = " +
                                enu.mainOperationNumber
                                , "operations").Tables[0].Rows[0];

                noteADV = drADV["Note"].ToString();

                // An empty Note skips the invoice entirely, although invoicesCount has already
                // been incremented.
                if (noteADV.Length > 0)
                {
                    numbersADV = noteADV.Split(';');

                    // RECADV7;DESADV45;ORDER123 gives receipt 7, despatch 45 and order 123.
                    // DESADV45;ORDER123 gives despatch 45 and order 123 with no receipt. Any other
                    // shape leaves all three empty, and the invoice is filled from the operation
                    // alone.
                    if (numbersADV[0].Contains("RECADV") && numbersADV.Length >= 3)
                    {
                        numberRec = numbersADV[0].Replace("RECADV", "");
                        numberDesadv = numbersADV[1].Replace("DESADV", "");
                        numberOrder = numbersADV[2].Replace("ORDER", "");
                    }
                    else
                        if (numbersADV[0].Contains("DESADV") && numbersADV.Length >= 2)
                        {
                            numberDesadv = numbersADV[0].Replace("DESADV", "");
                            numberOrder = numbersADV[1].Replace("ORDER", "");
                            numberRec = "";
                        }

                    // Header parties come from the stored order, with the order's supplier also
                    // set as the issuer of the invoice.
                    if (!string.IsNullOrEmpty(numberOrder))
                    {
                        enuOrder.LoadXML(XmlDatabaseFolder + @"\ORDER" + numberOrder + ".xml");
                        enu.ORDERNUMBER = enuOrder.NUMBER;
                        enu.ORDERDATE = enuOrder.DATE;

                        enu.HEAD.DELIVERYPLACE = enuOrder.HEAD.DELIVERYPLACE;
                        enu.HEAD.INVOICEPARTNER = enuOrder.HEAD.INVOICEPARTNER;
                        enu.HEAD.ORDERPARTNER = enuOrder.HEAD.ORDERPARTNER;
                        enu.HEAD.BUYER = enuOrder.HEAD.BUYER;
                        enu.HEAD.SUPPLIER = enuOrder.HEAD.SUPPLIER;
                        enu.HEAD.SUPPLIERNUMBER = enuOrder.HEAD.SUPPLIERNUMBER;
                        enu.SUPPLIERNUMBER = enuOrder.HEAD.SUPPLIERNUMBER;
                        enu.HEAD.ISSUEROFINVOICE = enuOrder.HEAD.SUPPLIER;
                    }

                    // Delivery note number and date and the delivery date come from the stored
                    // despatch advice.
                    if (!string.IsNullOrEmpty(numberDesadv))
                    {
                        enuDesadv.LoadXML(XmlDatabaseFolder + @"\DESADV" + numberDesadv + ".xml");
                        enu.DELIVERYNOTENUMBER = enuDesadv.DELIVERYNOTENUMBER;
                        enu.DELIVERYNOTEDATE = enuDesadv.DELIVERYNOTEDATE;
                        enu.DELIVERYDATE = enuDesadv.DELIVERYDATE;
                    }

                    if (!string.IsNullOrEmpty(numberRec))
                    {
                        enuRec.LoadXML(XmlDatabaseFolder + @"\RECADV" + numberRec + ".xml");
                        enu.RECADVNUMBER = enuRec.NUMBER;
                        enu.RECADVDATE = enuRec.DATE;
                    }
                    // Runs after the linked header data is set and before positions are matched to
                    // the order.
                    enu.FillOperation();

                    // Positions are matched by PRODUCT to copy the order's position number as
                    // POSITIONNUMBERSOURCE, plus the buyer product id and empties code.
                    if (!string.IsNullOrEmpty(numberOrder))
                    {
                        foreach (EDIDocumenteXite._POSITION pd in enu.HEAD.POSITION)
                        {
                            foreach (EDIDocumenteXite._POSITION po in enuOrder.HEAD.POSITION)
                            {
                                if (po.PRODUCT == pd.PRODUCT)
                                {
                                    pd.POSITIONNUMBERSOURCE = po.POSITIONNUMBER;
                                    pd.PRODUCTIDBUYER = po.PRODUCTIDBUYER;
                                    pd.EMPTIESCODE = po.EMPTIESCODE;
                                }
                            }
                        }
                    }
                    enu.WriteDocumentToXml(folderToWrite);

                    // The INVOICE prefix, as in INVOICE88;DESADV45;ORDER123, removes the operation
                    // from this query on later passes.
                    JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery(
                        "UPDATE operations SET operations.Note = '" + ("INVOICE" + enu.NUMBER + ";" + noteADV).Replace("'", "''") +
                        "' WHERE operations.OperType = 2 AND operations.Acct = " + dr["Acct"].ToString());

                    // Keeps a copy as INVOICE plus number .xml, overwriting any earlier one.
                    File.Copy(enu.XmlFileName, XmlDatabaseFolder + @"\INVOICE" + enu.NUMBER + ".xml", true);
                }
            }
        }

        /// <summary>
        /// Snapshots every file in IN, parses only the .xml ones and creates an operation from
        /// each, then archives IN and deletes the snapshot. Files arriving during the pass are
        /// zipped if present at archive time but stay in IN.
        /// </summary>
        private void GetDataFromERP()
        {
            JalreTia.GlobalData.WHProInit(true);
            string[] inboxFiles = new string[0];
            if (Directory.Exists(folderToWatch))
            {
                inboxFiles = Directory.GetFiles(folderToWatch);
                string[] fileEntries = Directory.GetFiles(folderToWatch, "*.xml");

                string fname = "";

                foreach (string fileName in fileEntries)
                {
                    EDIDocumenteXite enu = new EDIDocumenteXite("");
                    enu.XmlDatabaseFolder = XmlDatabaseFolder;
                    enu.LoadXML(fileName);
                    // Any document that is not an order is counted as receiving.
                    if (enu.mainOperationType == MIOperation.Order)
                        ordersCount++;
                    else receivingCount++;

                    enu.CreateOperation();
                }

            }
            MakeArchive("IN", false);
            // Deletes only the files seen at the start; if IN did not exist, the list is empty.
            foreach (string inboxFile in inboxFiles) File.Delete(inboxFile);
            ServerActiveState = ServerActiveState.Stopped;
            // Only the cumulative order count is appended; receivingCount is tracked but not
            // reported.
            ServerMessage += string.Format("\r\nПоръчки {0}", ordersCount);
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}

/*
 * Runs as a device server that exports warehouse records from the WHPro database to an ERP web
 * service on a schedule set by the base-class settings. Windows Forms timers drive the work: each
 * send tick calls SendDataToERP, which runs an optional start batch file, then for every enabled
 * document type writes one XML file per unexported record into the OUT folder, posts those files
 * through MagoNetServicesManager and zips them into the archive, then runs an optional finish
 * batch. Exported rows are marked with a "Processed" text so the next query skips them. The
 * deviceBusy flag is shared by the send and get handlers, and ThreadTimer stops the server once
 * both data timers report through their Tag that they will not fire again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using System.Windows.Forms;
using System.Data;
using System.Collections;
using System.IO;
using System.Reflection;
using JalreTia;
using JalreTia.Managers;
using SharpSsh;
using Ionic.Zip;

using MagoImporter.MagoServices;

namespace ImportExportMago
{
    /// <summary>
    /// Timers here are System.Windows.Forms timers, so every Tick runs on the message-loop thread;
    /// handlers only interleave when a running export calls Application.DoEvents and a pending Tick
    /// is pumped.
    /// </summary>
    public class ImportExportMago : JalreTia.DeviceServer
    {
        /// <summary>
        /// Returned by ToString, so it is the text shown for this server type.
        /// </summary>
        public const string SERVER_TYPE_NAME = "Import/Export Mago.Net";
        /// <summary>
        /// Set in StartWorking to the same path as GlobalExchangeFolder and handed to every
        /// DocumentMago before it fills its data.
        /// </summary>
        public string XmlDatabaseFolder;
        /// <summary>
        /// OUT subfolder of the exchange folder; the Select methods write XML here and SendToMago
        /// sends and then archives every *.xml file it finds.
        /// </summary>
        private string folderToWrite;
        /// <summary>
        /// IN subfolder of the exchange folder, which StartWorking creates if it is absent.
        /// </summary>
        private string folderToWatch;

        /// <summary>
        /// Tag holds a bool: false while the timer may still fire, true once it has finished its
        /// one-shot run or was never started.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        /// <summary>
        /// Polls every second and calls StopWorking when both data timers have set their Tag to
        /// true.
        /// </summary>
        private Timer ThreadTimer;

        /// <summary>
        /// Re-entry guard shared by both data timer handlers; because exports call
        /// Application.DoEvents, a Tick from the other timer could otherwise start a second export
        /// in the middle of the first.
        /// </summary>
        private bool deviceBusy;

        /// <summary>
        /// Subfolder of GlobalExchangeFolder holding the zip archives, one further subfolder per
        /// archive name.
        /// </summary>
        private string ArchiveDirectory = "ARCHIVE";

        /// <summary>
        /// SFTP client that StopWorking closes when it is connected.
        /// </summary>
        private SharpSsh.Sftp sshCp;

        /// <summary>
        /// Set by zip_SaveProgress while a zip is being written and cleared when saving completes;
        /// WaitForZip polls it.
        /// </summary>
        bool zipIsWorking = false;
        /// <summary>
        /// Replaced with a new list on each SendToMago call; holds the files handed to the service
        /// in that call, which are then zipped and deleted.
        /// </summary>
        private List<String> filesToArchive;
        /// <summary>
        /// True when StartDate is not DateTime.MinValue; SQLParameter then limits every export
        /// query to rows dated exactly StartDate.
        /// </summary>
        private bool UseDate;


        /// <summary>
        /// Turns on each underscore-prefixed base flag listed, requires both licenses, turns
        /// multi-device mode off and declares HTTP as the only supported interface.
        /// </summary>
        public ImportExportMago()
        {
            _AutoStart = true;
            _Clients = true;
            _Enabled = true;
            _Interface = true;
            _MultiDevice = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTypeSendData = true;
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
            _HTTPAddress = true;
            _HTTPPort = true;
            _InstallationPath = true;
            _Company = true;
            _MagoApplication = true;
            _ProducerKey = true;
            _StartDate = true;
            _DocumentTypesList = true;
            LicenseRequired = true;
            ExtendedLicenseRequired = true;

            MultiDevice = false;
            SupportedInterfaces = new List<Interfaces>() { Interfaces.HTTP };

            // AssemblyName.ToString gives the full display name, which carries the name, version,
            // culture and public key token.
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Does nothing when already started. Creates the exchange folders, opens the WHPro
        /// connection, and only if WHPro is not null sets Started and creates the three timers; any
        /// exception is logged and passed to StopWorking.
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();

            try
            {
                if (!Started)
                {
                    // The exchange folder is always rebuilt under AppWorkingFolder here, replacing
                    // whatever GlobalExchangeFolder held before.
                    GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange\\Mago.NET";

                    if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    folderToWrite = GlobalExchangeFolder + "\\OUT";
                    folderToWatch = GlobalExchangeFolder + "\\IN";
                    XmlDatabaseFolder = GlobalData.AppWorkingFolder + "Exchange\\Mago.NET";
                    // DateTime.MinValue is the marker for "no start date"; any other value turns
                    // on the date filter in SQLParameter.
                    UseDate = !(StartDate == Convert.ToDateTime("0001-01-01 00:00:00"));

                    if (!Directory.Exists(XmlDatabaseFolder)) Directory.CreateDirectory(XmlDatabaseFolder);
                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);

                    GlobalData.WHProInit(true);

                    // Returning here leaves Started false, so no timers exist and a later
                    // StopWorking call has nothing to undo.
                    if (GlobalData.WHPro == null)
                        return;

                    Started = true;
                    // ThreadTimer is started before the data timers are built, which works because
                    // its first Tick is pumped by the message loop only after StartWorking has
                    // returned.
                    ThreadTimer = new Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();

                    // Calls WHProInit(true) a second time.
                    InitializeConnection();

                    InitializeGetTimer();

                    System.Threading.Thread.Sleep(100);

                    InitializeSendTimer();

                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                // StopWorking only acts when Started is true, so a failure before Started was set
                // is logged and nothing else happens.
                Logger.RegisterMessage(this, ex);

                StopWorking();
            }

            System.GC.Collect();
        }

        /// <summary>
        /// Guarded by Started, so calling it twice is harmless. Clears the busy flag, calls the
        /// base stop, closes the SFTP client if connected, then stops and drops the three timers.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    Started = false;
                    // Clearing the flag here means a later StartWorking can tick straight away
                    // even if an export was interrupted by an exception.
                    deviceBusy = false;

                    base.StopWorking();

                    if (sshCp != null && sshCp.Connected) sshCp.Close();

                    // Each timer is stopped before its reference is dropped so no further Tick
                    // reaches a handler.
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
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }

            System.GC.Collect();
        }

        public override void Init()
        {
            base.Init();
        }


        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        /// <summary>
        /// Interval depends on the start type: Cycle uses SendDataInterval minutes (15 gives 900000
        /// ms), WithServerStart fires once after 1000 ms, and the exact-time modes poll every 60000
        /// ms to compare the clock minute. With DoNotStart the timer is never started and Tag is
        /// set to true at once.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer();
            // A Cycle interval of 0 minutes gives 0 ms, which the Forms timer rejects with an
            // exception that StartWorking catches and logs.
            SendDataTimer.Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval * 60000 : 60000;
            SendDataTimer.Tag = false;

            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;

            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);

            if (StartTypeSendData != StartTypes.DoNotStart) SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Same interval and Tag rules as InitializeSendTimer, driven by StartTypeGetData,
        /// GetDataInterval and TimeToGetData.
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer();
            GetDataTimer.Interval = StartTypeGetData == StartTypes.Cycle ? GetDataInterval * 60000 : 60000;
            GetDataTimer.Tag = false;

            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;

            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);

            if (StartTypeGetData != StartTypes.DoNotStart) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        /// <summary>
        /// Returns at once when another export is running; the timer keeps running, so the same
        /// check happens on the next tick. Otherwise stops the timer for the whole export and lets
        /// each case decide whether to restart it or mark it finished.
        /// </summary>
        private void SendDataTimerTick(Object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;

                deviceBusy = true;
                // Stopping first keeps the timer from firing again while the export pumps
                // messages, and makes the next interval count from the end of the export.
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    case StartTypes.WithServerStart:
                        {
                            SendDataToERP();

                            // One-shot mode: the timer is not restarted and Tag true lets
                            // ThreadTimer stop the server once the get timer has also finished.
                            SendDataTimer.Tag = true;
                            break;
                        }

                    case StartTypes.Cycle:
                        {
                            SendDataToERP();

                            SendDataTimer.Start();

                            break;
                        }

                    case StartTypes.EveryDayAtExactTime:
                        {
                            // Compared at minute resolution on each 60-second poll; a
                            // TimeToSendData of 18:30 matches only on a tick that falls within
                            // 18:30, and since the next tick comes at least 60 seconds after the
                            // restart, an export that ends within that minute is not repeated.
                            if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm")) SendDataToERP();

                            SendDataTimer.Start();

                            break;
                        }

                    case StartTypes.ExactDateTime:
                        {
                            // The full date and minute must match, so this mode exports at most
                            // once; until then the timer keeps polling every minute.
                            if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") ==
                                TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                            {
                                SendDataToERP();

                                SendDataTimer.Tag = true;
                            }
                            else
                                SendDataTimer.Start();

                            break;
                        }
                }

                // Reached only when the export did not throw; on an exception StopWorking clears
                // the flag instead.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                // Any exception in an export stops the whole server rather than waiting for the
                // next tick.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Same structure as SendDataTimerTick, using the get settings and GetDataFromERP; sharing
        /// deviceBusy keeps a get and a send from running at the same time.
        /// </summary>
        private void GetDataTimerTick(Object sender, EventArgs e)
        {
            try
            {
                if (deviceBusy) return;

                deviceBusy = true;
                GetDataTimer.Stop();

                switch (StartTypeGetData)
                {
                    case StartTypes.WithServerStart:
                        {
                            GetDataFromERP();

                            GetDataTimer.Tag = true;

                            break;
                        }

                    case StartTypes.Cycle:
                        {
                            GetDataFromERP();

                            GetDataTimer.Start();

                            break;
                        }

                    case StartTypes.EveryDayAtExactTime:
                        {
                            if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm")) GetDataFromERP();

                            GetDataTimer.Start();

                            break;
                        }

                    case StartTypes.ExactDateTime:
                        {
                            if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") ==
                                TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                            {
                                GetDataFromERP();

                                GetDataTimer.Tag = true;
                            }
                            else
                                GetDataTimer.Start();

                            break;
                        }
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
        /// Example: send WithServerStart and get DoNotStart. The get Tag is true from init, the
        /// send Tag turns true after its single run, and the next tick here stops the server. Cycle
        /// and EveryDayAtExactTime never set Tag to true, so in those modes the server runs until
        /// it is stopped elsewhere.
        /// </summary>
        private void ThreadTimerTick(Object sender, EventArgs e)
        {
            ThreadTimer.Stop();

            if ((!(bool)SendDataTimer.Tag || !(bool)GetDataTimer.Tag))
            {
                ThreadTimer.Start();
            }
            else
            {
                StopWorking();
            }
        }

        /// <summary>
        /// Polls every 10 ms, pumping messages, for up to 1000 rounds (about 10 seconds plus
        /// pumping time). It returns as soon as zipIsWorking is false; on timeout it only logs a
        /// TimeoutException and returns normally, so the caller still goes on to delete the files.
        /// </summary>
        private void WaitForZip()
        {
            int i = 0;
            while (true)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);

                if (!zipIsWorking) return;

                i++;

                if (i >= 1000) break;
            }

            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Zips every file directly in folderToArchive, storing only the file name without its
        /// path, into ARCHIVE\archiveFolderName\yyyy_MM_dd_HHmmss.zip. The archive folder is
        /// created even when there is nothing to zip, but no zip is saved when the folder is empty.
        /// Errors are logged by message only, so a failure part way through deletion leaves the
        /// remaining files in place.
        /// </summary>
        private void MakeArchive(string folderToArchive, string archiveFolderName, bool deleteAfterOperation)
        {
            string fileName = "";

            try
            {
                using (ZipFile zip = new ZipFile())
                {
                    zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);

                    string[] files = Directory.GetFiles(folderToArchive);
                    foreach (string file in files)
                    {
                        fileName = Path.GetFileName(file);
                        zip.AddFile(file).FileName = fileName;
                    }

                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + archiveFolderName))
                        Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + archiveFolderName);

                    if (zip.Count > 0)
                        zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + archiveFolderName + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
                }

                WaitForZip();

                if (!deleteAfterOperation) return;

                // The folder is listed again for deletion, so the files deleted are the ones
                // present after the save.
                string[] filesForDelete = Directory.GetFiles(folderToArchive);
                foreach (string file in filesForDelete)
                {
                    File.Delete(file);
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message);
            }

        }

        /// <summary>
        /// Same as the folder overload but for an explicit file list, deleting exactly those files
        /// afterwards. The name carries milliseconds, so two archives made within one second do not
        /// collide. Two paths with the same file name give two equal entry names, which DotNetZip
        /// rejects; the exception is logged and no zip is saved or file deleted.
        /// </summary>
        private void MakeArchive(IEnumerable<string> filesList, string archiveFolderName, bool deleteAfterOperation)
        {
            string fileName = "";

            try
            {
                using (ZipFile zip = new ZipFile())
                {
                    zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);


                    foreach (string file in filesList)
                    {
                        fileName = Path.GetFileName(file);
                        zip.AddFile(file).FileName = fileName;
                    }

                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + archiveFolderName))
                        Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + archiveFolderName);

                    if (zip.Count > 0)
                        zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + archiveFolderName + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss_fff") + ".zip");
                }

                WaitForZip();

                if (!deleteAfterOperation) return;

                foreach (string file in filesList)
                {
                    File.Delete(file);
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message);
            }

        }

        /// <summary>
        /// DotNetZip raises this repeatedly during Save; the flag is set on every event and cleared
        /// only by Saving_Completed, and DoEvents keeps the message loop moving during long saves.
        /// </summary>
        void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;

            Application.DoEvents();

            if (e.EventType != ZipProgressEventType.Saving_Completed) return;
            zipIsWorking = false;
        }

        /// <summary>
        /// Builds the start of a WHERE clause that always ends in "AND " so the caller can append
        /// its next condition. "invoice" filters documents on InvoiceDate and Description; any
        /// other argument (callers pass "operation") filters operations on Date and Note. With a
        /// date set, StartDate is written as yyyy-MM-dd inside quotes; in both cases rows whose
        /// text starts with "Processed" are excluded.
        /// </summary>
        private string SQLParameter(string table)
        {
            if (table == "invoice")
                return UseDate ? " a.InvoiceDate = '" + StartDate.ToString("yyyy-MM-dd") + "' AND  a.Description NOT LIKE 'Processed%' AND " : " a.Description NOT LIKE 'Processed%' AND ";
            else
                return UseDate ? " a.Date = '" + StartDate.ToString("yyyy-MM-dd") + "' AND  a.Note NOT LIKE 'Processed%' AND " : " a.Note NOT LIKE 'Processed%' AND ";
        }

        /// <summary>
        /// Null becomes an empty string; single quotes are doubled so the value can sit inside a
        /// quoted SQL literal, e.g. it's becomes it''s.
        /// </summary>
        private static string SqlText(object value)
        {
            return value == null ? "" : value.ToString().Replace("'", "''");
        }

        /// <summary>
        /// Looks for start.bat or finish.bat beside the executable and does nothing if the file is
        /// absent; any other type leaves the path as the directory itself, which File.Exists
        /// reports as false. The script runs hidden and this method pumps messages until it exits,
        /// so the export waits for it.
        /// </summary>
        private void StartBatch(string type)
        {
            string st = System.IO.Path.GetDirectoryName(Application.ExecutablePath);

            switch (type)
            {
                case "start":
                    st = st + "\\start.bat";
                    break;
                case "finish":
                    st = st + "\\finish.bat";
                    break;
            }

            if (!File.Exists(st))
            {
                return;
            }

            Process process = new Process();
            process.StartInfo.FileName = st;
            process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            process.StartInfo.CreateNoWindow = true;

            process.Start();
            while (!process.HasExited)
            {
                Application.DoEvents();
            }
        }

        /// <summary>
        /// The start batch runs before any data is selected and the finish batch after every
        /// document type has been sent and archived.
        /// </summary>
        private void SendDataToERP()
        {
            StartBatch("start");

            SelectOperations();

            StartBatch("finish");

            ServerActiveState = JalreTia.ServerActiveState.Idle;
        }

        /// <summary>
        /// Each enabled type is matched against the localized names in DocumentTypesList. A type's
        /// XML files are sent and archived before the next type is selected, so each call to
        /// SendToMago only sees that type's files plus anything left in OUT by an earlier failed
        /// send. Simple and combined invoices share one send; suppliers and customers are sent
        /// separately.
        /// </summary>
        private void SelectOperations()
        {
            if (DocumentTypesList.Contains(LocaleString("CustomersSuppliers")))
            {
                SelectSuppliers();
                SendToMago();
                SelectCustomers();
                SendToMago();
            }

            if (DocumentTypesList.Contains(LocaleString("InvoicePurchases")))
            {
                SelectInvoicePurchases();
                SelectInvoicePurchasesComplex();
                SendToMago();
            }

            if (DocumentTypesList.Contains(LocaleString("BillOfLading")))
            {
                SelectPurchases();
                SendToMago();
            }

            if (DocumentTypesList.Contains(LocaleString("InventoryEntries")))
            {
                SelectInventories();
                SendToMago();
            }

            if (DocumentTypesList.Contains(LocaleString("InvoiceSales")))
            {
                SelectInvoiceSales();
                SelectInvoiceSalesComplex();
                SendToMago();
            }

            if (DocumentTypesList.Contains(LocaleString("DeliveryNote")))
            {
                SelectSales();
                SendToMago();
            }

            if (DocumentTypesList.Contains(LocaleString("SaleOrder")))
            {
                SelectOrders();
                SendToMago();
            }
        }

        /// <summary>
        /// Sends every *.xml file in OUT, one call to the service per file, then zips and deletes
        /// the files that were sent. Returns without contacting the service when OUT has none. The
        /// manager is configured the same way for every document type, with Document fixed to
        /// "Invoice".
        /// </summary>
        private void SendToMago()
        {

            string[] filesList = Directory.GetFiles(folderToWrite, "*.xml");

            // Reset before the empty check, so filesToArchive never carries files over from an
            // earlier call.
            filesToArchive = new List<string>();

            if (filesList.Length < 1)
                return;

            string result = "";

            MagoNetServicesManager mago = new MagoNetServicesManager();
            mago.Company = Company;
            mago.Document = "Invoice";
            mago.InstallationPath = InstallationPath;
            mago.Library = "Documents";
            mago.MagoApplication = MagoApplication;
            mago.Module = "Accounting";
            // With no producer key configured, a fixed placeholder text is passed instead.
            mago.ProducerKey = string.IsNullOrEmpty(ProducerKey) ? "Insert Producer Key" : ProducerKey;
            mago.Profile = "Default";
            mago.ServerName = HTTPAddress;
            mago.ServerPort = HTTPPort.ToString();
            mago.UserName = UserLogin;
            mago.UserPassword = UserPassword;
            mago.UserType = "Standard";
            ServerActiveState = JalreTia.ServerActiveState.Idle;
            mago.Initialize();

            foreach (string file in filesList)
            {
                try
                {
                    ServerActiveState = JalreTia.ServerActiveState.DataExchange;
                    Application.DoEvents();

                    mago.DocumentPath = file;
                    // An empty or null result counts as success and is logged as True; a non-empty
                    // result is logged as an error, but the file is still added to the archive
                    // list and later deleted from OUT.
                    result = mago.InsertDocument();
                    Logger.RegisterMessage(this, string.Format("Import result: {0} - {1}", file, string.IsNullOrEmpty(result))); 
                    if (!string.IsNullOrEmpty(result)) 
                        Logger.RegisterMessage(this, new Exception(result));
                    filesToArchive.Add(file);

                    ServerActiveState = JalreTia.ServerActiveState.Idle;
                    Application.DoEvents();
                }
                catch (Exception ex)
                {
                    // On an exception the session is closed and the method returns before
                    // archiving, so every file in OUT, including ones already sent, stays there
                    // and is listed again by the next SendToMago call.
                    mago.LogOff();
                    Logger.RegisterMessage(this, ex.Message);
                    return;
                }
            }

            // A failure to log off is ignored so that the sent files are still archived.
            try
            {
                mago.LogOff();
            }
            catch
            {
            }

            // Archives into ARCHIVE\OUT and deletes the originals from OUT.
            MakeArchive(filesToArchive, "OUT", true);
        }

        /// <summary>
        /// Exports sale operations (OperType 2) whose Acct has no OperType 2 row in documents, one
        /// DeliveryNotes XML per row. After each file is written the Note gets the prefix
        /// "Processed;" with the old note kept, e.g. urgent becomes Processed;urgent, which makes
        /// SQLParameter skip it next time. If writing the XML throws, the row stays unmarked and
        /// the timer handler stops the server.
        /// </summary>
        private void SelectSales()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.OperType, a.Acct, a.Note FROM operations a WHERE " + SQLParameter("operation") + " a.OperType = 2 AND Acct NOT IN (SELECT Acct FROM documents WHERE OperType = 2)", "operations");

            if (dataSet.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Application.DoEvents();

                DocumentMago document = new DocumentMago("DeliveryNotes");
                document.mainOperationNumber = Convert.ToInt32(dataRow["Acct"]);
                document.mainOperationType = JalreTia.MIOperation.Sale;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);

                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'Processed;" + SqlText(dataRow["Note"]) + "' WHERE operations.OperType = 2 AND operations.Acct = " + dataRow["Acct"].ToString());
            }
        }

        /// <summary>
        /// Exports every unprocessed operation of type 19 as a SaleOrder document, with no check
        /// against the documents table, then marks its Note as processed.
        /// </summary>
        private void SelectOrders()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.OperType, a.Acct, a.Note FROM operations a WHERE " + SQLParameter("operation") + " a.OperType = 19", "operations");

            if (dataSet.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Application.DoEvents();

                DocumentMago document = new DocumentMago("SaleOrder");
                document.mainOperationNumber = Convert.ToInt32(dataRow["Acct"]);
                document.mainOperationType = JalreTia.MIOperation.Order;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);

                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'Processed;" + SqlText(dataRow["Note"]) + "' WHERE operations.OperType = 19 AND operations.Acct = " + dataRow["Acct"].ToString());
            }
        }

        /// <summary>
        /// Selects only type 7 operations but marks types 7 and 8 sharing the same Acct, so the
        /// type 8 rows are excluded from later runs along with them.
        /// </summary>
        private void SelectInventories()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.OperType, a.Acct, a.Note FROM operations a WHERE " + SQLParameter("operation") + " a.OperType = 7", "operations");

            if (dataSet.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Application.DoEvents();

                DocumentMago document = new DocumentMago("InventoryEntries");
                document.mainOperationNumber = Convert.ToInt32(dataRow["Acct"]);
                document.mainOperationType = JalreTia.MIOperation.Transfer;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);

                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'Processed;" + SqlText(dataRow["Note"]) + "' WHERE operations.OperType IN (7,8) AND operations.Acct = " + dataRow["Acct"].ToString());
            }
        }

        /// <summary>
        /// Reads every partner whose Code is neither empty nor a single space and skips ones whose
        /// Note1 is exactly "Processed" in code, not in SQL. A null Note1 reads as an empty string
        /// and is exported. The update overwrites Note1 entirely instead of adding a prefix.
        /// </summary>
        private void SelectCustomers()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Note1,UserRealTime FROM partners WHERE Code NOT IN ('',' ')", "partners");

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                if (dataRow["Note1"].ToString() == "Processed") continue;

                Application.DoEvents();

                DocumentMago document = new DocumentMago("Customer");
                document.mainOperationType = JalreTia.MIOperation.SyncCustomers;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.mainOperationNumber = Convert.ToInt32(dataRow["ID"]);
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);

                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE partners SET Note1 = 'Processed' WHERE ID = " + Convert.ToInt32(dataRow["ID"]));
            }
        }

        /// <summary>
        /// Uses the same query and skip rule as SelectCustomers but never updates Note1; since
        /// SelectOperations runs this first, an unmarked partner gets a Supplier document here and
        /// a Customer document before SelectCustomers marks it.
        /// </summary>
        private void SelectSuppliers()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID,Note1,UserRealTime FROM partners WHERE Code NOT IN ('',' ')", "partners");

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                if (dataRow["Note1"].ToString() == "Processed") continue;

                Application.DoEvents();

                DocumentMago document = new DocumentMago("Supplier");
                document.mainOperationType = JalreTia.MIOperation.SyncSuppliers;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.mainOperationNumber = Convert.ToInt32(dataRow["ID"]);
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);
            }
        }

        /// <summary>
        /// Exports sale documents (OperType 2) whose invoice number occurs on exactly one documents
        /// row of any type, counting rows with a non-null Acct; each becomes an InvoiceSales XML
        /// keyed by document ID, and its Description gets the "Processed;" prefix.
        /// </summary>
        private void SelectInvoiceSales()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.ID, a.InvoiceNumber, a.Description FROM documents a WHERE OperType = 2 AND " + SQLParameter("invoice") + " (SELECT COUNT(Acct) FROM documents b WHERE b.Invoicenumber = a.InvoiceNumber) = 1", "documents");

            if (dataSet.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Application.DoEvents();

                DocumentMago document = new DocumentMago("InvoiceSales");
                document.mainDocumentID = Convert.ToInt32(dataRow["ID"]);
                document.mainOperationType = JalreTia.MIOperation.Invoice;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);

                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE documents SET Description = 'Processed;" + SqlText(dataRow["Description"]) + "' WHERE ID = " + dataRow["ID"].ToString());
            }
        }

        /// <summary>
        /// Handles sale invoice numbers shared by more than one documents row, producing one
        /// InvoiceSalesComplex XML per invoice number.
        /// </summary>
        private void SelectInvoiceSalesComplex()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.InvoiceNumber FROM documents a WHERE OperType = 2 AND " + SQLParameter("invoice") + " (SELECT COUNT(*) FROM documents b WHERE b.Invoicenumber = a.InvoiceNumber) > 1", "documents");

            if (dataSet.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Application.DoEvents();

                DocumentMago document = new DocumentMago("InvoiceSalesComplex");
                // TOP 1 without ORDER BY returns any one matching row, and that ID is the one the
                // combined document is built from.
                document.mainDocumentID = Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM documents WHERE InvoiceNumber = '" + SqlText(dataRow["InvoiceNumber"]) + "'"));
                document.mainOperationType = JalreTia.MIOperation.ComplexInvoiceSale;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);

                // Marks every row with this invoice number and replaces its Description with just
                // "Processed;", dropping the previous text.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE documents SET Description = 'Processed;' WHERE InvoiceNumber = '" + SqlText(dataRow["InvoiceNumber"]) + "'");
            }
        }

        /// <summary>
        /// Purchase-side copy of SelectInvoiceSales: OperType 1 documents with a unique invoice
        /// number become InvoicePurchases XML files.
        /// </summary>
        private void SelectInvoicePurchases()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.ID, a.InvoiceNumber, a.Description FROM documents a WHERE OperType = 1 AND " + SQLParameter("invoice") + " (SELECT COUNT(Acct) FROM documents b WHERE b.Invoicenumber = a.InvoiceNumber) = 1", "documents");

            if (dataSet.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Application.DoEvents();

                DocumentMago document = new DocumentMago("InvoicePurchases");
                document.mainDocumentID = Convert.ToInt32(dataRow["ID"]);
                document.mainOperationType = JalreTia.MIOperation.ReceivedInvoice;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);

                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE documents SET Description = 'Processed;" + SqlText(dataRow["Description"]) + "' WHERE ID = " + dataRow["ID"].ToString());
            }
        }

        /// <summary>
        /// Purchase-side copy of SelectInvoiceSalesComplex: OperType 1 invoice numbers found on
        /// more than one row become one InvoicePurchasesComplex XML each, and all those rows are
        /// marked.
        /// </summary>
        private void SelectInvoicePurchasesComplex()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.InvoiceNumber FROM documents a WHERE OperType = 1 AND " + SQLParameter("invoice") + " (SELECT COUNT(Acct) FROM documents b WHERE b.Invoicenumber = a.InvoiceNumber) > 1", "documents");

            if (dataSet.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Application.DoEvents();

                DocumentMago document = new DocumentMago("InvoicePurchasesComplex");
                document.mainDocumentID = Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM documents WHERE InvoiceNumber = '" + SqlText(dataRow["InvoiceNumber"]) + "'"));
                document.mainOperationType = JalreTia.MIOperation.ComplexInvoicePurchase;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);

                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE documents SET Description = 'Processed;' WHERE InvoiceNumber = '" + SqlText(dataRow["InvoiceNumber"]) + "'");
            }
        }

        /// <summary>
        /// Exports purchase operations (OperType 1) whose Acct has no OperType 1 row in documents
        /// as BillOfLading XML files, then prefixes their Note with "Processed;".
        /// </summary>
        private void SelectPurchases()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.OperType, a.Acct, a.Note FROM operations a WHERE " + SQLParameter("operation") + " a.OperType = 1 AND Acct NOT IN (SELECT Acct FROM documents WHERE OperType = 1)", "operations");

            if (dataSet.Tables[0].Rows.Count < 1) return;

            foreach (DataRow dataRow in dataSet.Tables[0].Rows)
            {
                Application.DoEvents();

                DocumentMago document = new DocumentMago("BillOfLading");
                document.mainOperationNumber = Convert.ToInt32(dataRow["Acct"]);
                document.mainOperationType = JalreTia.MIOperation.Purchase;
                document.XmlDatabaseFolder = XmlDatabaseFolder;
                document.FillOperation();
                document.WriteDocumentToXml(folderToWrite);

                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'Processed;" + SqlText(dataRow["Note"]) + "' WHERE operations.OperType = 1 AND operations.Acct = " + dataRow["Acct"].ToString());
            }
        }

        private void GetDataFromERP()
        {
        }

        /// <summary>
        /// Localizes through TranslateManager, so SelectOperations compares DocumentTypesList with
        /// names in the current language.
        /// </summary>
        private string LocaleString(string stringToLocalize)
        {
            return GlobalData.TranslateManager.Localize(stringToLocalize);
        }

        /// <summary>
        /// The server shows up under its fixed type name, whatever its configured name.
        /// </summary>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}

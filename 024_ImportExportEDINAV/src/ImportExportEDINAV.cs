/*
 * Exchanges data between the local WHPro database and an ERP through semicolon CSV files in an
 * Exchange folder, optionally mirrored to an FTP server. StartWorking creates the IN and OUT
 * subfolders and starts a send timer, a get timer and a one-second watchdog that stops the server
 * once both scheduled timers have finished. A send run writes partners, goods and unprocessed
 * sales to IN, zips IN into the archive and uploads it over FTP. A get run downloads into OUT,
 * turns OO order CSVs into saved order operations, zips OUT and clears it. Both runs share the
 * deviceBusy flag and the filesList field.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.IO;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using Telbebex.Data;
using Telbebex.Nomenclatures;
using Ionic.Zip;

namespace ImportExportEDINAV
{
    /// <summary>
    /// All work runs from WinForms timer ticks on the UI thread; Application.DoEvents inside long
    /// steps lets other ticks fire mid-run, which is what deviceBusy guards against.
    /// </summary>
    public class ImportExportEDINAV : DeviceServer
    {
        #region const
        public const string SERVER_TYPE_NAME = "Import/Export ERP NAV";
        public const string COMPANY_CODE = "BG10"; 
        /// <summary>
        /// One row of the articles CSV; WriteListObject writes the fields in declaration order, so
        /// reordering them changes the file columns.
        /// </summary>
        private struct Article
        {
            public string DisributorNo;
            public string ItemNo;
            public string Name;
            public string Measure;
            public string CrossReferenceNo;
            public string QtyDistributor;

        }
        /// <summary>
        /// WriteListObject picks the file prefix and column layout from the runtime class name, so
        /// these list subclasses must keep their names.
        /// </summary>
        private class Articles: List<Article>
        {
            public Articles()
            {}
        }

        /// <summary>
        /// One partner row of the clients CSV, written in declaration order with a trailing
        /// semicolon.
        /// </summary>
        private struct Client
        {
            public string DisctributorNo;
            public string ContactNo;
            public string Name;
            public string Address;
            public string BULSTAT;
            public string Description;
            public string CrossReferenceNo ;
        }

        private class Clients : List<Client>
        {
            public Clients()
            {}
        }
				 
        /// <summary>
        /// One line of an incoming order file; ParseOrders fills the fields from columns 0 to 18 in
        /// declaration order, and OrderNo holds the NAVOrder marker rather than the raw number.
        /// </summary>
        private struct Order
        {
            public string DistributorNo;
            public string ContactNoDistr;
            public string ContactNoNAV;
            public string Name;
            public string Address;
            public string BULSTAT;
            public string OrderNo;
            public string OrderDate;
            public string RequestedShipmentDate;
            public string LineTotal;
            public string LineNo;
            public string ItemName;
            public string ItemNoDistr;
            public string QtyDistr;
            public string ItemNoNAV;
            public string QtyNAV;
            public string Status;
            public string ExportedOn;
            public string ExportedFileName;

        }

        private class Orders : List<Order>
        {
            public Orders()
            {}
        }

        /// <summary>
        /// One line of the sales CSV; the fifteen fields are written in declaration order,
        /// ForOrderNo last.
        /// </summary>
        private struct Sale
        {
            public string DistributorNo;
            public string ContactNoDistr;
            public string ContactNoNAV;
            public string DocumentNo;
            public string ActualShipmentDate;
            public string LineTotal;
            public string LineNo;
            public string ItemNoDistr;
            public string ItemNoNAV;
            public string Quantity;
            public string Amount;
            public string Status;
            public string ImportedOn;
            public string ImportedFileName;
            public string ForOrderNo;

        }

        private class Sales : List<Sale>
        {
            public Sales()
            {}
        }		
        #endregion
        #region variables
        /// <summary>
        /// Code page 1251; WriteListObject and ParseOrders create their own encoding with the same
        /// code page instead of reading this field.
        /// </summary>
        private Encoding defaultEncoding;
        /// <summary>
        /// Files handled by the current run: full paths of the CSVs written by WriteListObject, or
        /// names of the order files read by ParseOrders. It is replaced at the start of each send
        /// or get run and read by zip_SaveProgress when an archive completes.
        /// </summary>
        private List<string> filesList;
        private OrderOperation Operation;
        /// <summary>
        /// Local IN folder: outgoing CSVs are written here and, with FTP, uploaded to the remote in
        /// directory.
        /// </summary>
        private string folderToWrite;
        /// <summary>
        /// Local OUT folder: downloaded order files land here and are parsed from here.
        /// </summary>
        private string folderToWatch;
        private string sequenceNumber;
        /// <summary>
        /// A timer's Tag is true once it will not run again (one-shot done or DoNotStart);
        /// ThreadTimerTick stops the server when both timers are in that state.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// Set for the duration of a send or get run so a tick from the other timer, raised through
        /// DoEvents, returns without doing work.
        /// </summary>
        private bool deviceBusy;
        /// <summary>
        /// Subfolder of the exchange folder where MakeArchive stores zips, with one subfolder per
        /// archived folder name.
        /// </summary>
        private string ArchiveDirectory = "Archive";
        private JalreTia.Managers.FtpClient ftp;
        /// <summary>
        /// Raised by zip_SaveProgress while a save is in progress and cleared when it completes;
        /// WaitForZip polls it.
        /// </summary>
        private bool zipIsWorking = false;
        #endregion

        public ImportExportEDINAV()
            : base()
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
            _PartnerIDField = true;
            _GoodsGroupList = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            _ServerObject = true;

            // Requires both licences, supports the File and FTP interfaces and proposes port 21,
            // the standard FTP control port.
            base.LicenseRequired = true;
            base.ExtendedLicenseRequired = true;
            base.MultiDevice = false;            
            base.SupportedInterfaces = new List<Interfaces>(new Interfaces[] { Interfaces.File, Interfaces.FTP });
            base.DefaultPort = "21";
            defaultEncoding = Encoding.GetEncoding(1251);            
            base.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Does nothing when already started. Any exception is logged and StopWorking is called,
        /// which only tears anything down if the exception came after Started was set.
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();
            try
            {
                if (!Started)
                {

                    // With FTP the exchange folder is reset to the application's own Exchange
                    // folder, replacing any configured value.
                    if (Interface == Interfaces.FTP)
                    {
                        base.GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder))
                            Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    // IN holds files going to the ERP and OUT holds files coming from it; both are
                    // created if missing.
                    folderToWrite = GlobalExchangeFolder + @"\IN";
                    folderToWatch = GlobalExchangeFolder + @"\OUT";

                    if (!Directory.Exists(folderToWrite))
                        Directory.CreateDirectory(folderToWrite);

                    if (!Directory.Exists(folderToWatch))
                        Directory.CreateDirectory(folderToWatch);

                    // If the database could not be opened, return without setting Started, so no
                    // timers are created.
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null) return;

                    Started = true;

                    // Watchdog checked every second; see ThreadTimerTick.
                    ThreadTimer = new Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();


                    // The get timer is created before the send timer, and the 100 ms pause
                    // staggers their first ticks when both start with the server.
                    InitializeConnection();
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

        /// <summary>
        /// Only acts when Started; clears deviceBusy so a run interrupted by an exception does not
        /// block the next start, closes any FTP session, then stops and drops all three timers.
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

                    if (ftp != null)
                    {
                        ftp.Close();
                        ftp = null;
                    }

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
            GC.Collect();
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
        /// Cycle runs every SendDataInterval minutes, e.g. 15 gives 900000 ms; other start types
        /// poll once a minute so time matches can be checked, and WithServerStart fires after one
        /// second. DoNotStart never starts the timer and marks it finished at once.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer();
            SendDataTimer.Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval * 60000 : 60000;
            SendDataTimer.Tag = false;
            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);

            if (StartTypeSendData != StartTypes.DoNotStart) SendDataTimer.Start();
            else SendDataTimer.Tag = true;

        }

        /// <summary>
        /// Same scheduling rules as InitializeSendTimer, driven by the get settings.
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
        /// Returns at once while another run is busy, leaving the timer running so it retries on
        /// its next tick. The timer is stopped during the run so its own tick cannot re-enter, then
        /// restarted only for repeating schedules; one-shot schedules set Tag instead. Any
        /// exception logs and stops the whole server.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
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
                    case StartTypes.EveryDayAtExactTime:
                        // Checked once a minute against the configured hour and minute, e.g. 14:30
                        // runs during the 14:30 minute, then polling continues for the next day.
                        if ((DateTime.Now.ToString("HH:mm")) == TimeToSendData.ToString("HH:mm")) SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        // Matches the configured date and minute; after the single run the timer
                        // stays stopped and Tag lets the watchdog stop the server once the other
                        // timer is also done.
                        if ((DateTime.Now.ToString("dd/MM/yyyy HH:mm")) == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {

                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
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
        /// Mirror of SendDataTimerTick for the get schedule; both share deviceBusy, so send and get
        /// never run at the same time.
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
                        if ((DateTime.Now.ToString("HH:mm")) == TimeToGetData.ToString("HH:mm")) GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        if ((DateTime.Now.ToString("dd/MM/yyyy HH:mm")) == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else
                            GetDataTimer.Start();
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
        /// Stops itself before checking so it cannot re-enter; when both Tags are true no scheduled
        /// work remains and the server stops, otherwise it checks again in one second.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();

            if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag)
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }
        }

        /// <summary>
        /// Pumps messages and polls zipIsWorking every 10 ms for at most 1000 polls, roughly ten
        /// seconds plus message handling, then logs a timeout and returns without throwing.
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
                if (i >= 1000)
                {
                    Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
                    return;
                }
                
            }
        }

        /// <summary>
        /// Zips every file directly in the named exchange subfolder, storing entries by file name
        /// only, into Archive under a subfolder of the same name with a timestamp file name. No zip
        /// is written when the folder is empty, so zip_SaveProgress does not run and nothing is
        /// deleted.
        /// </summary>
        private void MakeArchive(string folderToArchive)
        {
            string fileName = "";

            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);
                foreach (string dbf in Directory.GetFiles(GlobalExchangeFolder + @"\" + folderToArchive))
                {
                    fileName = Path.GetFileName(dbf);
                    zip.AddFile(GlobalExchangeFolder + @"\" + folderToArchive + @"\" + fileName).FileName = fileName;
                }
                if (!Directory.Exists(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive))
                {
                    Directory.CreateDirectory(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive);
                }
                if (zip.Count > 0)
                {
                    zip.Save(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive + @"\" + DateTime.Now.ToString("yyyyMMdd_hhmmss") + ".zip");
                }  
            }
            WaitForZip();
        }

        /// <summary>
        /// Called repeatedly during zip.Save. On the completion event it deletes each name in
        /// filesList from OUT, skipping names containing "status" and ignoring files that cannot be
        /// deleted; files in IN are not removed here.
        /// </summary>
        private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType != ZipProgressEventType.Saving_Completed) return;
            zipIsWorking = false;
            foreach (string fi in filesList)
            {
                if (fi.Contains("status")) continue;
                try
                {
                    File.Delete(folderToWatch + @"\" + fi);
                }
                catch
                {
                    continue;
                }
            }
        }

        /// <summary>
        /// Discards any previous session and opens and logs in a fresh one each time; any failure
        /// is swallowed and reported as false.
        /// </summary>
        private bool CheckFTP()
        {
            try
            {
                if (ftp != null)
                {
                    ftp.Close();
                    ftp = null;
                }

                ftp = new FtpClient(FTPServerAddress, UserLogin, UserPassword);
                ftp.Login();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Downloads every remote file from the out directory into OUT, skipping names of three
        /// characters or fewer, which drops entries such as "." and "..". Per-file errors are
        /// logged and skipped and the method still returns true; only a failed login or an error
        /// outside the loop returns false.
        /// </summary>
        private bool PreProcessFTP()
        {
            string[] files;
            List<string> delList;
            try
            {

                if (!CheckFTP()) return false;

                if (ftp != null)
                {

                    ftp.ChangeDir("out");
                    files = ftp.GetFileList();
                    delList = new List<string>();
                    foreach (string file in files)
                    {
                        if (file.Length > 3)
                        {
                            try
                            {
                                string localPath = Path.Combine(folderToWatch, file);
                                // Rejects remote names that resolve outside OUT, such as ..\x.csv,
                                // before anything is written locally.
                                if (!IsInsideFolder(folderToWatch, localPath))
                                {
                                    Logger.RegisterMessage(this, "Error getting file:" + file + "\r\nInvalid file name.");
                                    continue;
                                }
                                ftp.Download(file, localPath);
                                Application.DoEvents();

                            }
                            catch (Exception ex)
                            {
                                Logger.RegisterMessage(this, "Error getting file:" + file + "\r\n" + ex.Message);
                            }
                        }
                    }
                    return true;
                }
                else
                {
                    Logger.RegisterMessage(this, new Exception("Error Connecting FTP-host!"));
                }

            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                return false;
            }
            return false;
        }

        /// <summary>
        /// Compares full paths case-insensitively against the folder with exactly one trailing
        /// separator, so a sibling such as OUT2 does not pass as inside OUT; e.g. folder C:\Ex\OUT
        /// and path C:\Ex\OUT\..\IN\a resolve to C:\Ex\IN\a and return false.
        /// </summary>
        private static bool IsInsideFolder(string folder, string path)
        {
            string baseFull = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(path);
            return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Reconnects and deletes every remote file in out whose name is longer than three
        /// characters, whether or not it was downloaded or parsed. Exceptions are not caught here
        /// and reach GetDataTimerTick.
        /// </summary>
        private bool PostProcessFTP()
        {
            string[] files;
            List<string> delList;
            if (!CheckFTP()) return false;
            ftp.ChangeDir("out");
            files = ftp.GetFileList();
            delList = new List<string>();
            foreach (string file in files)
            {
                if (file.Length > 3)
                {
                    ftp.DeleteFile(file);
                    Application.DoEvents();
                }
            }
            return true;
        }

        /// <summary>
        /// Writes the three CSVs into IN in the order clients, articles, sales, then archives and
        /// uploads them. filesList is reset first so only this run's files are tracked.
        /// </summary>
        private void SendDataToERP()
        {
            filesList = new List<string>();

            SelectClients();
            SelectArticles();
            SelectSales();

            FTPUpload();

            ServerActiveState = ServerActiveState.Idle;
        }

        /// <summary>
        /// Exports every partner; with no partners the method returns before writing a file.
        /// ContactNo is the value of the configured PartnerIDField column, fetched by one extra
        /// query per partner.
        /// </summary>
        private void SelectClients()
        {
            Clients clients = new Clients();
            string myID = DistributorNo();

            DataSet set = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Company2, Address2, City2, Bulstat FROM partners", "partners");
            if (set.Tables[0].Rows.Count < 1) return;

            foreach (DataRow row in set.Tables[0].Rows)
            {
                Client c = new Client();
                c.DisctributorNo = myID;
                c.ContactNo = GetPartnerCode(Convert.ToInt32(row["ID"]));
                c.Name = row["Company2"].ToString();
                // City comes first, e.g. City2 "X" and Address2 "Y 1" give "X, Y 1".
                c.Address = row["City2"].ToString() + ", " + row["Address2"].ToString();
                c.BULSTAT = row["Bulstat"].ToString();
                c.Description = "";
                c.CrossReferenceNo = "";

                clients.Add(c);

            }

            WriteListObject(clients);
        }

        private void SelectArticles()
        {
            // Drops the first and last character of GoodsGroupsIDList and splices the rest into
            // the IN clause, e.g. a value ",3,7," becomes "3,7". A value shorter than two
            // characters makes Substring throw, which the tick handler logs before stopping the
            // server.
            string ggids = base.GoodsGroupsIDList.Substring(1, base.GoodsGroupsIDList.Length - 2);

            Articles articles = new Articles();
            string myID = DistributorNo();

            // Only goods in the selected groups are exported; an empty result writes no file.
            DataSet set = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Name, Measure1, Ratio FROM goods WHERE GroupID IN (" + ggids + ")", "goods");
            if (set.Tables[0].Rows.Count < 1) return;

            foreach (DataRow row in set.Tables[0].Rows)
            {
                Article a = new Article();
                a.DisributorNo = myID;
                a.ItemNo = row["Code"].ToString();
                a.Name = row["Name"].ToString();
                a.Measure = row["Measure1"].ToString();
                a.CrossReferenceNo = "";
                a.QtyDistributor = "";

                articles.Add(a);

            }

            WriteListObject(articles);
        }
        
        /// <summary>
        /// Exports sales operations (OperType 2) in the selected goods groups whose Note does not
        /// yet contain ProcessedNAV, then stamps each exported row so it is not exported again.
        /// </summary>
        private void SelectSales()
        {
            string ggids = base.GoodsGroupsIDList.Substring(1, base.GoodsGroupsIDList.Length - 2);

            Sales sales = new Sales();
            string myID = DistributorNo();

            int lineNo = 0;
            string lastDocumentNumber = "0";

            // TotalRows counts every row sharing the document's Acct and OperType, regardless of
            // goods group, so it can exceed the number of lines written for that document.
            DataSet set = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.ID AS ID, b.ID AS PartnerCode, a.Acct AS DocumentNumber, a.Date AS DocumentDate, (SELECT Count(*) FROM operations x WHERE x.Acct = a.Acct AND x.OperType = a.OperType) AS TotalRows, c.Code AS ArticleCode, a.Qtty AS Quantity, a.Note AS OrderNumber, (a.PriceOut*a.Qtty + a.VATOut*a.Qtty) AS Amount FROM operations a, partners b, goods c WHERE a.OperType = 2 AND a.PartnerID = b.ID AND a.GoodID = c.ID AND c.GroupID IN (" + ggids + ") AND a.Note NOT LIKE '%ProcessedNAV%'", new object[0]);
            if (set.Tables[0].Rows.Count < 1) return;

            foreach (DataRow row in set.Tables[0].Rows)
            {
                Sale s = new Sale();
                s.DistributorNo = myID;
                s.ContactNoDistr = GetPartnerCode(Convert.ToInt32(row["PartnerCode"]));
                s.ContactNoNAV = "";
                s.DocumentNo = row["DocumentNumber"].ToString();
                if (lastDocumentNumber != s.DocumentNo)
                {
                    lineNo = 1;
                    lastDocumentNumber = s.DocumentNo;
                }
                else
                {
                    lineNo++;
                }
                // Shipment date is the operation date in dd.MM.yy form.
                s.ActualShipmentDate = Convert.ToDateTime(row["DocumentDate"].ToString()).ToString("dd.MM.yy");
                s.LineTotal = row["TotalRows"].ToString();
                s.LineNo = lineNo.ToString("0");
                s.ItemNoDistr = row["ArticleCode"].ToString();
                s.ItemNoNAV = "";
                s.Quantity = row["Quantity"].ToString();
                s.Amount = row["Amount"].ToString();
                s.Status = "";
                s.ImportedOn = "";
                s.ImportedFileName = "";

                // ForOrderNo defaults to the whole Note; if a ";"-separated part carries the
                // NAVOrder marker set by CreateOrders, the marker is removed and the rest trimmed,
                // so Note "NAVOrderSO100;" gives "SO100". The last such part wins.
                s.ForOrderNo = row["OrderNumber"].ToString();
                try
                {
                    foreach (string nav in row["OrderNumber"].ToString().Split(';'))
                    {
                        if (nav.Contains("NAVOrder"))
                        {
                            s.ForOrderNo = nav.Replace("NAVOrder", "").Trim();
                        }
                    }
                }
                catch (Exception)
                {
                }
                sales.Add(s);

                // Rows are stamped inside the loop, before the file is written. This branch
                // prepends "ProcessedNAV " followed by the current note text to Note.
                if(GlobalData.WHPro.config.DatabaseType == Telbebex.Common.TDBAccessType.MsMyAccess)
                {
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = CONCAT( ? , operations.Note) WHERE ID = ?", new object[]{ "ProcessedNAV " + row["OrderNumber"].ToString(), row["ID"]});
                }
                else
                {
                    // Here the prefix is padded with eleven spaces and cut to 20 characters,
                    // followed by the first 230 characters of Note, keeping Note within 250
                    // characters; e.g. Note "NAVOrderSO100;" becomes "ProcessedNAV NAVOrde" plus
                    // that note. The padding guarantees at least 24 characters, so Substring
                    // cannot fail on an empty note.
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = ? + Left([Note],230) WHERE ID = ?", new object[]{ ("ProcessedNAV " + row["OrderNumber"].ToString() + "           ").Substring(0,20) ,row["ID"]});
                }
            }

            WriteListObject(sales);
        }

        /// <summary>
        /// Writes one semicolon-separated CSV in code page 1251 for a Clients, Articles or Sales
        /// list, every line ending with a semicolon, and records the full path in filesList.
        /// </summary>
        private void WriteListObject(System.Collections.IList obj)
        {
            string objectType = obj.GetType().Name; Type objectInfo = obj.GetType();
            #region Clients to file
            switch (objectType)
            {
                case "Clients": objectType = "C"; break;
                case "Articles": objectType = "A"; break;
                case "Sales": objectType = "S"; break;
            }
            string fileToWriteFirst = Path.Combine(folderToWrite, objectType + "I" + DateTime.Now.ToString("yyyyMMdd"));
            for (int i = 1; i < 100; i++)
            {
                string fileToTryToWrite = fileToWriteFirst + "_" + i.ToString("00") + ".csv";

                if (File.Exists(fileToTryToWrite)) continue;

                fileToWriteFirst = fileToTryToWrite;
                break;
            }

            TextWriter tw = new StreamWriter(fileToWriteFirst, false, Encoding.GetEncoding(1251));



            // Reread because objectType was replaced by the one-letter prefix above.
            objectType = obj.GetType().Name;
            switch (objectType)
            {
                case "Clients":
                    #region clients
                    for (int i =0; i<((Clients)obj).Count; i++)
                    {
                        Client c = ((Clients)obj)[i];
                        tw.WriteLine(string.Format("{0};{1};{2};{3};{4};{5};{6};", c.DisctributorNo, c.ContactNo, c.Name, c.Address, c.BULSTAT, c.Description, c.CrossReferenceNo));
                    }
                    #endregion
                    break;
                case "Articles":
                    #region articles
                    for (int i = 0; i < ((Articles)obj).Count; i++)
                    {
                        Article a = ((Articles)obj)[i];
                        tw.WriteLine(string.Format("{0};{1};{2};{3};{4};{5};", a.DisributorNo, a.ItemNo, a.Name, a.Measure, a.CrossReferenceNo, a.QtyDistributor));
                    }
                    #endregion
                    break;
                case "Sales":
                    #region sales
                    for (int i = 0; i < ((Sales)obj).Count; i++)
                    {

                        Sale s = ((Sales)obj)[i];
                        tw.WriteLine(string.Format("{0};{1};{2};{3};{4};{5};{6};{7};{8};{9};{10};{11};{12};{13};{14};", s.DistributorNo, s.ContactNoDistr, s.ContactNoNAV, s.DocumentNo, s.ActualShipmentDate, s.LineTotal, s.LineNo, s.ItemNoDistr, s.ItemNoNAV, s.Quantity, s.Amount, s.Status, s.ImportedOn, s.ImportedFileName, s.ForOrderNo));


                    }
                    #endregion
                    break;
            }

            tw.Flush();
            tw.Close();
            tw.Dispose();
            filesList.Add(fileToWriteFirst);
            #endregion
        }

        /// <summary>
        /// Archives everything in IN first, including files left from earlier runs. With FTP, each
        /// file in IN is uploaded to the remote in directory and deleted locally after its upload;
        /// if login fails the files stay in IN and are archived again next time.
        /// </summary>
        private void FTPUpload()
        {
            MakeArchive("IN");

            if (Interface == Interfaces.FTP)
            {
                if (CheckFTP())
                {
                    ftp.ChangeDir("in");
                    foreach (string file in Directory.GetFiles(folderToWrite))
                    {
                        Application.DoEvents();
                        string filename = Path.GetFileName(file);
                        ftp.Upload(file);
                        File.Delete(file);
                    }
                }
            }

        }

        /// <summary>
        /// True for the File interface or after a successful FTP download.
        /// </summary>
        private bool DataExist()
        {
            if (Interface != Interfaces.FTP || PreProcessFTP()) return true;
            return false;
        }

        /// <summary>
        /// The result of DataExist is not checked, so parsing runs on whatever is already in OUT.
        /// OUT is archived after parsing, zip_SaveProgress then deletes the parsed files, and with
        /// FTP the remote out directory is emptied.
        /// </summary>
        private void GetDataFromERP()
        {
            filesList = new List<string>();

            DataExist();
            ParseOrders();
            MakeArchive("OUT");
            if (Interface == Interfaces.FTP) PostProcessFTP();
            ServerActiveState = ServerActiveState.Idle;
        }

        /// <summary>
        /// Reads every OO order file in OUT, skipping its first line as a header, and collects the
        /// lines of all files before creating any order.
        /// </summary>
        private void ParseOrders()
        {
            Orders orders = new Orders();
            string[] files = Directory.GetFiles(folderToWatch, "OO???????????.csv");
            bool end = false;
            foreach (string fileName in files)
            {
                StreamReader sr = new StreamReader(fileName, Encoding.GetEncoding(1251));
                string line = "";

                line = sr.ReadLine();
                while (true)
                {
                    Application.DoEvents();
                    try
                    {

                        line = sr.ReadLine();
                        // A file ends at the first empty line; a line with fewer than 19 fields
                        // throws on indexing and also ends that file, skipping its remaining
                        // lines.
                        end = string.IsNullOrEmpty(line);
                        if (end) break;

                        string[] values = line.Split(';');

                        Order o = new Order();
                        o.DistributorNo = values[0];
                        o.ContactNoDistr = values[1];
                        o.ContactNoNAV = values[2];
                        o.Name = values[3];
                        o.Address = values[4];
                        o.BULSTAT = values[5];
                        // The number is wrapped as NAVOrder plus number plus ";" so CreateOrders
                        // can group on it and SelectSales can later find it in the operation Note.
                        o.OrderNo = "NAVOrder" + values[6] + ";";
                        o.OrderDate = values[7];
                        o.RequestedShipmentDate = values[8];
                        o.LineTotal = values[9];
                        o.LineNo = values[10];
                        o.ItemName = values[11];
                        o.ItemNoDistr = values[12];
                        o.QtyDistr = values[13];
                        o.ItemNoNAV = values[14];
                        o.QtyNAV = values[15];
                        o.Status = values[16];
                        o.ExportedOn = values[17];
                        o.ExportedFileName = values[18];

                        orders.Add(o);
                    }
                    catch (Exception)
                    {
                        end = true;
                    }
                    if (end) break;
                }
                sr.Close();
                // Each read file is listed so zip_SaveProgress removes it from OUT after
                // archiving, even if parsing stopped early.
                filesList.Add(Path.GetFileName(fileName));


            }

            CreateOrders(orders);

        }

        /// <summary>
        /// Consecutive lines with the same OrderNo form one order operation; a new number saves the
        /// previous operation and starts another, so lines of one order must be adjacent, e.g. A,
        /// A, B, A yields three operations.
        /// </summary>
        private void CreateOrders(Orders orders)
        {
            string orderNo = "0";
            OrderOperation operation = null;
            Nomenclature nomenclature = GlobalData.WHPro.objects;
            nomenclature.Find((long)1);
            foreach (Order o in orders)
            {
                Application.DoEvents();
                if (orderNo != o.OrderNo)
                {
                    if (operation != null) operation.Save();
                    orderNo = o.OrderNo;

                    // The partner is the first one whose configured PartnerIDField column matches
                    // the distributor contact number; the object is the configured ServerObject.
                    GlobalData.WHPro.partners.Find((long)GetPartnerID(o.ContactNoDistr));
                    GlobalData.WHPro.objects.Find(ServerObject);
                    operation = new OrderOperation(GlobalData.WHPro);
                    operation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                    // DocDate comes from the requested shipment date, parsed with the current
                    // culture; Note keeps the NAVOrder marker.
                    operation.DocDate = DateTime.Parse(o.RequestedShipmentDate);
                    operation.Note = o.OrderNo;
                }
                // Each line adds the distributor item code with its distributor quantity, parsed
                // as a double in the current culture.
                if (operation != null) operation.AddByCode(o.ItemNoDistr, Convert.ToDouble(o.QtyDistr));
            }
            // Saves the last open order; nothing is saved when no lines were parsed.
            if (operation != null) operation.Save();

        }

        /// <summary>
        /// Uses the default registration row (IsDefault = -1); with no such row, Rows[0] throws.
        /// </summary>
        private string DistributorNo()
        {
            DataSet set = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
            return GetMyID(set.Tables[0].Rows[0]["Wanted"], set.Tables[0].Rows[0]["Code"]);
        }

        /// <summary>
        /// Returns the trimmed code when it is not blank, otherwise "I" plus the ID, e.g. ID 4 with
        /// an empty code gives "I4".
        /// </summary>
        private string GetMyID(object id, object code)
        {
            if (code != null && !string.IsNullOrEmpty((code).ToString().Trim()))
                return code.ToString().Trim();
            else
                return "I" + id.ToString();
        }   

        /// <summary>
        /// Returns the ID of the first partner whose PartnerIDField column equals the value, or 0
        /// when none matches or the ID is null.
        /// </summary>
        private int GetPartnerID(string parameter)
        {
            int id = 0;
            Database dbApp = GlobalData.WHPro.dbApp;
            DataSet ds = dbApp.ExecuteDataset("SELECT TOP 1 ID FROM partners WHERE " + PartnerIDField.ToString() + " = ?", new object[] { parameter });
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 0;
                id = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return id;
        }

        /// <summary>
        /// Reverse of GetPartnerID: returns the PartnerIDField value for a partner ID, or an empty
        /// string when the row is missing or the value is null.
        /// </summary>
        private string GetPartnerCode(int id)
        {
            string code = "";
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + PartnerIDField.ToString() + "  FROM partners WHERE  ID = " + id.ToString(), "partners");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0][PartnerIDField.ToString()].GetType() == typeof(DBNull)) return "";
                code = ds.Tables[0].Rows[0][PartnerIDField.ToString()].ToString();
            }
            return code;
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

    }
}

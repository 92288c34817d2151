/*
 * Runs a scheduled exchange between the warehouse database and cash registers that talk through
 * per-client folders. StartWorking creates the exchange and archive folders, opens the warehouse
 * data layer and starts three Windows Forms timers. The send timer calls SelectGoods, which writes
 * a goods.spr file and a flagGoods marker into each client's outbox. The get timer calls
 * GetDataFromERP, which drops a flagSales marker, waits for it to vanish, and passes each unmarked
 * .rep file to OperationData, which rebuilds receipts and saves them as warehouse operations and
 * ecrreceipts rows. The two timers share deviceBusy, and a watchdog timer stops the server once
 * both report they are finished.
 */
using JalreTia;
using JalreTia.Managers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Text;
using mmDatabase = Telbebex.Data;
using Operations = JalreTia.Operations;
using SharpSsh;
using Ionic.Zip;
using System.Security.Cryptography;
using System.Threading;
using Telbebex.Common.CommonModule;
using Timer = System.Windows.Forms.Timer;

namespace ShtrihMiniPOS
{
    public class ShtrihMiniPOS : DeviceServer
    {
        /// <summary>
        /// Returned by ToString as the text for this server type.
        /// </summary>
        public const string SERVER_TYPE_NAME = "Штрих-М Кассир";

        /// <summary>
        /// Set to code page 1251 (Windows Cyrillic) in the constructor; CompareMD5 uses it to turn
        /// file text back into bytes before hashing.
        /// </summary>
        private System.Text.Encoding defaultEncoding;
        private List<string> filesList;
        private string folderToWrite;
        /// <summary>
        /// Local folder that PreProcessFTP downloads remote files into and PostProcessFTP scans for
        /// .status files to upload.
        /// </summary>
        private string folderToWatch;
        private string sequenceNumber;
        private List<Client> actualClients;
        /// <summary>
        /// Runs SendDataToERP on the StartTypeSendData schedule. Its Tag always holds a bool, which
        /// becomes true once the timer will not fire again; ThreadTimerTick reads it.
        /// </summary>
        private Timer SendDataTimer;
        /// <summary>
        /// Same role as SendDataTimer for GetDataFromERP and StartTypeGetData, with the same bool
        /// Tag convention.
        /// </summary>
        private Timer GetDataTimer;
        /// <summary>
        /// One-second watchdog that stops the server once both data timers have set their Tag to
        /// true.
        /// </summary>
        private Timer ThreadTimer;
        /// <summary>
        /// Set while a send or get pass runs, so a tick from the other timer returns at once.
        /// StopWorking clears it, and so does each tick handler when its pass finishes.
        /// </summary>
        private bool deviceBusy;
        /// <summary>
        /// Name of the subfolder under GlobalExchangeFolder that MakeArchive saves zip files into.
        /// </summary>
        private string ArchiveDirectory;
        /// <summary>
        /// SFTP session that CheckSFTP creates on first use and StopWorking closes.
        /// </summary>
        Sftp sshCp;
        /// <summary>
        /// Set by zip_SaveProgress while a zip is being saved; WaitForZip polls it.
        /// </summary>
        private bool zipIsWorking;

        //Конструктор
        public ShtrihMiniPOS()
        {
            ArchiveDirectory = "ARCHIVE";
            zipIsWorking = false;
            // These flags are declared in DeviceServer. All of them are set true here except
            // _RecordId, which is set false.
            _AutoStart = _Clients = _Enabled = _Interface = _MultiDevice =
                        _ServerId = _ServerName = _ServerType = _Started = _Partner = _Object = true;
            _RecordId = false;
            _ExchangeFolderInbox = _ExchangeFolderOutbox = _StartTypeSendData = _StartTypeGetData = true;
            _TimeToGetData = _TimeToSendData = _SendDataInterval = _GetDataInterval = _GoodsGroupList =
                _OnlyTimeToGetData = _OnlyTimeToSendData = _StartDate = _EndDate = true;

            MultiDevice = true;
            LicenseRequired = true;

            // Serial is the only entry in the interface list.
            SupportedInterfaces = new List<Interfaces>() { Interfaces.Serial };

            // Code page 1251 is the Windows Cyrillic encoding. SelectGoods creates its own 1251
            // encoding for goods.spr.
            defaultEncoding = System.Text.Encoding.GetEncoding(1251);
            // Stores the full assembly name string, which includes the version.
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        //Стартует работу сервера
        public override void StartWorking()
        {
            // The base method is called before the Started check, so it runs even when the server
            // is already started.
            base.StartWorking();

            try
            {
                if (!Started)
                {
                    if (Interface == Interfaces.File)
                    {
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }
                   
                    // The Exchange folder and its ARCHIVE subfolder are created under the
                    // application working folder, whatever the interface. MakeArchive saves its
                    // zips there.
                    GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
                    if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory)) Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory);


                    // If the warehouse layer cannot be created, the method returns with Started
                    // still false and no timers created.
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null) return;

                    // Started is set before the timers are built, so a failure later in this block
                    // reaches StopWorking with the server treated as running.
                    Started = true;

                    

                    // The watchdog is created first; its handler casts the Tag of the other two
                    // timers, which are built just below.
                    ThreadTimer = new Timer() {Interval = 1000};
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

                    // Calls WHProInit again through InitializeConnection.
                    InitializeConnection();

                    // The get timer is created and started before the send timer, with a 100 ms
                    // pause between them on the calling thread.
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);

                    InitializeSendTimer();
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                // Any exception during start-up is logged, and StopWorking then tears down
                // whatever was already built.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            // A full garbage collection is forced after every start attempt, as it is after
            // StopWorking.
            GC.Collect();
        }

        //Останавливает работу сервера
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    // Clearing Started first means a second call, for example from the watchdog
                    // after a tick handler has failed, skips the whole block.
                    Started = false;
                    deviceBusy = false;
                    base.StopWorking();
                    // The SFTP session is closed only when one exists and is connected.
                    if (sshCp != null && (sshCp).Connected) (sshCp).Close();

                    // The timers are stopped and dropped; StartWorking builds new ones and
                    // attaches handlers again.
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
                // Errors during shutdown are logged only and are not rethrown.
                Logger.RegisterMessage(this, ex);
            }

            GC.Collect();
        }

        //Инициализация работы сервера
        public override void Init()
        {
            // Adds nothing to the base initialisation.
            base.Init();
        }

        private void InitializeConnection()
        {
            // Re-runs the warehouse initialisation that StartWorking has just performed.
            GlobalData.WHProInit(true);
        }

        

        //Задает настройки таймеров работы сервера
        private void InitializeSendTimer()
        {
            // In Cycle mode the interval is SendDataInterval minutes in milliseconds, e.g. 15
            // gives 900000 ms. Every other mode checks once a minute. Tag false marks the timer as
            // still scheduled.
            SendDataTimer = new Timer()
            {
                Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval*60000 : 60000,
                Tag = false
            };
            // WithServerStart fires once, one second after start.
            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            // In DoNotStart mode the timer is never started and is marked finished at once, so the
            // watchdog counts only the other timer.
            if (StartTypeSendData != StartTypes.DoNotStart) SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        private void InitializeGetTimer()
        {
            // Same interval rules as the send timer: Cycle uses GetDataInterval minutes, for
            // example 5 gives 300000 ms; other modes tick every 60000 ms.
            GetDataTimer = new Timer()
            {
                Interval = StartTypeGetData == StartTypes.Cycle ? GetDataInterval*60000 : 60000,
                Tag = false
            };
            // WithServerStart runs a single import one second after start.
            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            // DoNotStart leaves the timer stopped with Tag already true.
            if (StartTypeGetData != StartTypes.DoNotStart) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        /// <summary>
        /// The timer is stopped for the length of the pass and restarted only in the repeating
        /// modes, so a long pass cannot stack up ticks. One-shot modes set Tag true and leave it
        /// stopped.
        /// </summary>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // If a get pass is running, this tick is dropped without restarting the timer.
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
                        // Matches on any tick whose current hour and minute equal the configured
                        // time; for 18:30, any tick from 18:30:00 to 18:30:59 qualifies. The timer
                        // restarts either way.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        // Compares date, hour and minute. After a match the timer stays stopped
                        // and is marked finished; until then it keeps checking each minute.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                    // Any other mode leaves the timer stopped with its Tag unchanged.
                    default:
                        break;
                }

                // Only reached when the pass succeeds; after an exception, StopWorking clears the
                // flag instead.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                // A failed pass is logged and stops the whole server.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Mirrors SendDataTimerTick, running GetDataFromERP under StartTypeGetData and
        /// TimeToGetData, and sharing deviceBusy with it.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // If a send pass is running, this tick is dropped without restarting the timer.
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
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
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
                    default:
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
        /// Stops itself on every tick and restarts only while at least one data timer can still
        /// fire. The casts rely on both Tags having been set to bool in the Initialize methods.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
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
        /// Polls zipIsWorking every 10 ms for up to 1000 rounds, about 10 seconds, while pumping
        /// window messages. If the flag is still set after that, it logs a TimeoutException instead
        /// of throwing and the caller continues.
        /// </summary>
        private void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                Thread.Sleep(10);
                if (!zipIsWorking) return;
            }
            Logger.RegisterMessage(this, new System.TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// FileShare.ReadWrite lets the file be read while another process still has it open for
        /// writing.
        /// </summary>
        private static FileStream GetFileStream(string pathName)
        {
            return new FileStream(pathName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        }

        /// <summary>
        /// Returns the MD5 of the raw file bytes as decimal byte values separated by spaces; bytes
        /// 0x0A and 0xFF would give "10 255".
        /// </summary>
        string FormattedMD5(string filePath)
        {
            string result = "";
            FileStream fs = null;
            using (var md5 = MD5.Create())
            {
                fs = GetFileStream(filePath);
                var hash = md5.ComputeHash(fs);
                fs.Close();
                foreach (var b in hash)
                {
                    result = result + b.ToString() + " ";
                }
            }
            return result.Trim();
        }

        /// <summary>
        /// Hashes the file text as StreamReader decodes it, re-encoded as code page 1251. The
        /// decimal byte values are joined with no separator (10 and 255 give "10255") and compared
        /// with the argument as an exact string.
        /// </summary>
        private bool CompareMD5(string filePath, string decimalStringMD5)
        {
            string result = "";
            using (var md5 = MD5.Create())
            {
                var hash = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
                foreach (var b in hash)
                {
                    result = result + b.ToString();
                }
            }
            return decimalStringMD5 == result;
        }

        /// <summary>
        /// Inserts a CR before every LF that is not already preceded by one, so "a\nb\r\nc" becomes
        /// "a\r\nb\r\nc". The file is rewritten with StreamWriter's default UTF-8 encoding.
        /// </summary>
        private void AddCR(string filePath)
        {
            var data = new char[] { };
            using (StreamReader sr = new StreamReader(filePath))
            {
                data = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }
            
            var result = new List<char>();

            for (int i = 0; i < data.Length; i++)
            {
                // The i == 0 test keeps data[i-1] from being read when the file starts with an LF.
                if (data[i] == 0x0A && (i == 0 || data[i-1] != 0x0D)) result.Add((char)0x0D);
                result.Add(data[i]);
            }
            using (TextWriter writer = new StreamWriter(filePath, false))
            {
                writer.Write(result.ToArray());
                writer.Flush();
                writer.Close();
            }
        }

        /// <summary>
        /// Removes every CR, including lone ones, so "a\r\nb\rc" becomes "a\nbc". The file is
        /// rewritten in StreamWriter's default UTF-8.
        /// </summary>
        private void RemoveCR(string filePath)
        {

            var data = new char[] { };
            using (StreamReader sr = new StreamReader(filePath))
            {
                data = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }

            var result = new List<char>();

            for (int i = 0; i < data.Length; i++)
            {
                if (data[i] != 0x0D) result.Add(data[i]);
            }
            using (TextWriter writer = new StreamWriter(filePath, false))
            {
                writer.Write(result.ToArray());
                writer.Flush();
                writer.Close();
            }
        }

        /// <summary>
        /// Zips the top-level files of folderToArchive into
        /// GlobalExchangeFolder\ARCHIVE\archiveFolderName. The zip name is a timestamp plus the
        /// client's 1-based position in Clients, so the second client gives "..._2.zip". An empty
        /// folder produces no zip. Errors are logged by message only.
        /// </summary>
        private void MakeArchive(string folderToArchive, string archiveFolderName, bool deleteAfterOperation, Client client)
        {
            try
            {
                string file_name = "";
                string[] files;
                using (ZipFile zip = new ZipFile())
                {
                    zip.SaveProgress += zip_SaveProgress;
                    files = Directory.GetFiles(folderToArchive);
                    foreach (var file in files)
                    {
                        file_name = Path.GetFileName(file);
                        // Setting FileName to the bare name stores the entries flat, without their
                        // directory path.
                        zip.AddFile(file).FileName = file_name;
                    }
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + archiveFolderName))
                        Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + archiveFolderName);
                    // Save raises SaveProgress, which keeps zipIsWorking up to date while it runs.
                    if (zip.Count > 0) zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + archiveFolderName + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + "_" + (Clients.IndexOf(client) + 1) + ".zip");
                }
                WaitForZip();
                if (!deleteAfterOperation) return;
                // The folder is listed again after the save, so deletion covers every file present
                // at that moment, not only the ones that were zipped.
                files = Directory.GetFiles(folderToArchive);
                foreach (var file in files)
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
        /// Every progress event sets the flag, and only the Saving_Completed event clears it.
        /// DoEvents keeps the window responsive during long saves.
        /// </summary>
        private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType == ZipProgressEventType.Saving_Completed)
            {
                zipIsWorking = false;
            }
        }

        /// <summary>
        /// Creates the session once from the server's address, login and password, and connects if
        /// it is not connected. FTPServerPort must parse as an int. It then polls up to 1000 times,
        /// 10 ms apart, and returns true as soon as Connected is set.
        /// </summary>
        private bool CheckSFTP()
        {
            if (sshCp == null) sshCp = new Sftp(FTPServerAddress, UserLogin, UserPassword);
            if (!sshCp.Connected) (sshCp).Connect(Convert.ToInt32(FTPServerPort));
            for (int i = 0; i < 1000; i++)
            {
                ServerActiveState = ServerActiveState.FTPConnecting;
                Application.DoEvents();
                if (sshCp.Connected) return true;
                Thread.Sleep(10);
            }
            return false;
        }

        /// <summary>
        /// Lists the remote "out" folder and keeps names longer than three characters that contain
        /// ".export" or ".txt" anywhere, so "a.txt.bak" also qualifies. The matches are downloaded
        /// into folderToWatch.
        /// </summary>
        private bool PreProcessFTP()
        {
            if (!CheckSFTP()) return false;
            var dirList = (sshCp).GetFileList("out");
            var filesListLocal = new List<string>();
            foreach (var dirItem in dirList)
            {
                if (dirItem.ToString().Length > 3 && 
                    (dirItem.ToString().Contains(".export") || 
                    dirItem.ToString().Contains(".txt")))
                {
                    filesListLocal.Add(@"out/" + dirItem);
                }
            }
            (sshCp).Get(filesListLocal.ToArray(), folderToWatch);
            return true;
        }

        /// <summary>
        /// Uploads each local .status file to the remote "out" folder and deletes the local copy
        /// after its upload.
        /// </summary>
        private bool PostProcessFTP()
        {
            if (!CheckSFTP()) return false;
            var dirList = (sshCp).GetFileList(".");
            dirList = (sshCp).GetFileList("out");
            var statusFiles = Directory.GetFiles(folderToWatch, "*.status");
            foreach (var statusFile in statusFiles)
            {
                (sshCp).Put(statusFile, "out");
                File.Delete(statusFile);
            }
            return true;
        }

        /// <summary>
        /// After the goods export, the state is set back to Idle.
        /// </summary>
        private void SendDataToERP()
        {
            SelectGoods();
            ServerActiveState = ServerActiveState.Idle;
        }

        /// <summary>
        /// Truncates to at most length characters: Left("abcdef", 3) gives "abc", and shorter
        /// strings are returned unchanged.
        /// </summary>
        string Left(string str, int length)
        {
            if (str.Length > length) return str.Substring(0, length);
            else return str;
        }

        void SelectGoods()
        {
            // Drops the first and last characters of the setting and keeps only digits, commas,
            // minus signs and spaces, so "[3, 7, -2]" becomes "3, 7, -2". The result goes inside
            // the SQL IN lists below.
            var goodsGroupsIDList = new string(GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2)
                .Where(ch => char.IsDigit(ch) || ch == ',' || ch == '-' || ch == ' ').ToArray());
            TGood ware = new TGood();
            DataSet ds = new DataSet();
            foreach (var client in Clients)
            {
                // A client is skipped unless both its object and its partner are found by ID.
                // Later code reads GlobalData.WHPro.objects.Object for this client.
                if (GlobalData.WHPro.objects.Find(client.Object) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.FoundByID) continue;
                if (GlobalData.WHPro.partners.Find(client.Partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.FoundByID) continue;

                // Despite its name, folder is the full path of goods.spr in the outbox.
                string folder = client.ExchangeFolderOutbox + @"\goods.spr";
                if (!Directory.Exists(client.ExchangeFolderOutbox)) Directory.CreateDirectory(client.ExchangeFolderOutbox);

                if (Directory.Exists(client.ExchangeFolderOutbox))
                {
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE GroupID IN (" + goodsGroupsIDList + ")", "goods");
                    // If the selected groups hold no goods, the client is skipped, and its outbox
                    // is not archived either.
                    if (ds.Tables[0].Rows.Count < 1) continue;

                    // Creates or empties the file; it is reopened just below with code page 1251
                    // for the actual writing.
                    var xlsFile = File.CreateText(folder);
                    xlsFile.Flush();
                    xlsFile.Close();

                    var xlsWorker = new StreamWriter(folder, false, Encoding.GetEncoding(1251));
                    // Fixed header lines written exactly as given.
                    xlsWorker.WriteLine("##@@&&");
                    xlsWorker.WriteLine("#");
                    // Every partner whose CardNumber is longer than one character produces a
                    // discount line and a card line. The discount is written with two decimals,
                    // e.g. 5 as "5.00", using the current culture's decimal separator.
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Company, CardNumber, Discount FROM partners WHERE Len(CardNumber) > 1", "partners");
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        xlsWorker.WriteLine("!1;Discount by card;1;");
                        foreach (DataRow row in ds.Tables[0].Rows)
                        {
                            xlsWorker.WriteLine(string.Format("@1;{0};Скидка по карте;1;1;{1};Скидка по карте;;;;;;;;;;;", row["ID"], Convert.ToDouble(row["Discount"]).ToString("0.00")));
                            xlsWorker.WriteLine(string.Format("%{0};{1};{2};0.00;{3};0;1;;0;;;;0;;;;;;", row["CardNumber"], row["Company"], row["Company"], row["ID"]));
                        }
                    }
                    // Fixed line written as is, between the card section and the group lines.
                    xlsWorker.WriteLine("(28;1;5;0.001;1.00;");
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Name FROM goodsgroups WHERE ID IN (" + goodsGroupsIDList + ")", "goodsgroups");
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {
                        // Group codes are the group ID times 100000, so ID 7 gives 700000. The
                        // parent code is built the same way, or 0 when there is no parent. Format
                        // specifiers on the empty string arguments have no effect, so those fields
                        // stay empty.
                        var parentGroupID = GetParentGroupID(Convert.ToInt32(row["ID"])) * 100000;
                        xlsWorker.WriteLine(string.Format("{0};{1};{2};{3};{4:F2};{5:F3};{6};{7};{8};{9};{10};{11};{12};{13};{14};{15};{16};",
                            (Convert.ToInt32(row["ID"]) * 100000).ToString(), "", row["Name"].ToString(),
                            "", "", "", "", "", "", "", "", "", "", "", "", parentGroupID, 0));
                    }

                    // Limits goods to those with operations whose UserRealTime lies between the
                    // date parts of StartDate and EndDate.
                    var operFilter = " AND goods.ID IN (SELECT GoodID FROM Operations WHERE UserRealTime BETWEEN '" + StartDate.ToString("yyyy-MM-dd") + "' AND '" + EndDate.ToString("yyyy-MM-dd") + "')";
                    // If the current year is Y, a StartDate in Y-2 or earlier drops the filter and
                    // exports every good in the groups; a StartDate in Y-1 keeps it.
                    if (DateTime.Now.Year - 1 > StartDate.Year) operFilter = "";
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE GroupID IN (" + goodsGroupsIDList + ")" + operFilter, "goods");
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {
                        // A successful Find makes goods.Good the found item, which is read next.
                        if (GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"])) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.FoundByID) continue;
                        ware = GlobalData.WHPro.goods.Good;
                        // Goods without a Code are not exported.
                        if (string.IsNullOrEmpty(ware.Code)) continue;
                        // Department defaults to the VAT group. A numeric object Code replaces it,
                        // and a "Dep=" marker in the description replaces that.
                        var department = ware.VATGroupID;
                        var deptID = 0;
                        var codeType = GlobalData.WHPro.objects.Object.Code.GetTypeCode();

                        if (!string.IsNullOrEmpty(GlobalData.WHPro.objects.Object.Code) &&
                            int.TryParse(GlobalData.WHPro.objects.Object.Code, out deptID))
                        {
                            department = deptID;
                        }
                        if (!string.IsNullOrEmpty(ware.Description) && ware.Description.Contains("Dep="))
                        {
                            // Takes the character right after the last "Dep=" and subtracts 64, so
                            // "Dep=A" gives 1 and "Dep=C" gives 3.
                            department = ((byte) ware.Description[ware.Description.LastIndexOf("Dep=") + 4]) - 64;
                        }
                        var qttyData =
                            GlobalData.WHPro.dbApp.ExecuteScalar("SELECT SUM(Qtty) FROM Store WHERE GoodID = ? AND ObjectID = ?", ware.ID, GlobalData.WHPro.objects.Object.ID);
                       
                        double qty;
                        // A null-database or non-numeric stock sum becomes 0; negative stock is
                        // written as 0 below.
                        qty = double.TryParse(qttyData.ToString(), out qty) ? Convert.ToDouble(qttyData) : 0.0;

                        // Goods line: code, first barcode, name and display name cut to 100
                        // characters, price to two decimals, stock to three decimals, department,
                        // VAT group, and the group code as |GroupID| times 100000 to match the
                        // group lines. The last field is 1 here and 0 on group lines.
                        xlsWorker.WriteLine(string.Format("{0};{1};{2};{3};{4:F2};{5:F3};{6};{7};{8};{9};{10};{11};{12};{13};{14};{15};{16};",
                            ware.Code, ware.BarCode1.Replace("ww.wwwc", ""),
                            Left(ware.Name, 100), Left(ware.DisplayName, 100),
                            ware.PriceOut2, qty > 0 ? qty : 0.0, 0, "", department, "", ware.VATGroupID, "", "", "", "", Math.Abs(ware.GroupID) * 100000, 1));

                        // BarCode2 gets a trailing comma so it can be joined with BarCode3; both
                        // may already hold comma-separated lists. For example "111" and "222,333"
                        // give three barcode lines, while "111" with an empty BarCode3 splits into
                        // "111" and "", and the empty part is skipped.
                        var barcodes = "";
                        if (!string.IsNullOrEmpty(ware.BarCode2)) barcodes += ware.BarCode2.Replace("ww.wwwc", "") + ",";
                        if (!string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.BarCode3)) barcodes += GlobalData.WHPro.goods.Good.BarCode3.Replace("ww.wwwc", "");

                        string[] splittedBarcodes = barcodes.Split(',');
                        for (int j = 0; j < splittedBarcodes.Length; j++)
                        {
                            if (string.IsNullOrEmpty(splittedBarcodes[j])) continue;
                            xlsWorker.WriteLine(string.Format("#{0};{1};{2};{3};{4:F2};{5};{6};{7};{8};{9:F3};", ware.Code,
                                                              splittedBarcodes[j], ware.Name, ware.DisplayName, ware.PriceOut2, "", "", "", "", 1));
                        }
                    }

                    // End marker. The empty flagGoods file is created only after goods.spr has
                    // been fully written and closed.
                    xlsWorker.WriteLine("$$$CLR");
                    xlsWorker.Flush();
                    xlsWorker.Close();

                    xlsFile = File.CreateText(client.ExchangeFolderOutbox + @"\flagGoods");
                    xlsFile.Flush();
                    xlsFile.Close();
                }

                // The outbox is archived on every pass without deleting its contents.
                MakeArchive(client.ExchangeFolderOutbox, "out", false, client);
            }
        }

        /// <summary>
        /// Group codes nest in three-character steps: a group coded "001002" has the parent coded
        /// "001". Returns 0 when the group is missing, its code has three characters or fewer, or
        /// no group has the shortened code.
        /// </summary>
        private int GetParentGroupID(int groupID)
        {
            string code = "";
            var obj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Code FROM goodsgroups WHERE ID = ?", groupID);
            if (obj != null)
            {
                code = obj.ToString();
                if (code.Length <= 3) return 0;
            }
            else return 0;
            obj = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM goodsgroups WHERE Code = ?", code.Substring(0, code.Length - 3));
            return obj != null ? Convert.ToInt32(obj) : 0;
        }

        /// <summary>
        /// Waits for the file at path to disappear, checking every 10 ms while pumping messages.
        /// After 1000 checks it deletes the file itself and goes on. The state reads DataCollection
        /// during the wait and DataProcessing afterwards.
        /// </summary>
        void WaitForSales(string path)
        {
            var countF = 0;
            ServerActiveState = ServerActiveState.DataCollection;
            while (File.Exists(path))
            {
                Thread.Sleep(10);
                Application.DoEvents();
                countF++;
                if (countF != 1000) continue;
                File.Delete(path);
                break;
            }
            ServerActiveState = ServerActiveState.DataProcessing;
        }

        /// <summary>
        /// For each valid client: creates flagSales in the inbox and waits for it to go, then
        /// imports every .rep file not yet marked, and finally zips the inbox into ARCHIVE\in and
        /// deletes its files. A single OperationData instance is reused for all of a client's
        /// files.
        /// </summary>
        private void GetDataFromERP()
        {

            string lastChar = "";
            string[] files;
            OperationData od = null;
            foreach (var client in Clients)
            {
                if (GlobalData.WHPro.objects.Find(client.Object) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.FoundByID) continue;
                if (GlobalData.WHPro.partners.Find(client.Partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.FoundByID) continue;

                if (!Directory.Exists(client.ExchangeFolderInbox)) Directory.CreateDirectory(client.ExchangeFolderInbox);

                if (Directory.Exists(client.ExchangeFolderInbox))
                {
                    var xlsFile = File.CreateText(client.ExchangeFolderInbox + @"\flagSales");
                    xlsFile.Flush();
                    xlsFile.Close();
                    WaitForSales(client.ExchangeFolderInbox + @"\flagSales");
                    files = Directory.GetFiles(client.ExchangeFolderInbox, "*.rep");
                    od = new OperationData();
                    foreach (var fileName in files)
                    {
                        TextReader tr = File.OpenText(fileName);
                        // A file counts as already imported only when its whole first line is "@".
                        // The rewrite below replaces just the first character, so this holds when
                        // the first line is a single character.
                        lastChar = tr.ReadLine();
                        if (lastChar == "@")
                        {
                            tr.Close();
                            continue;
                        }

                        od.Reset();
                        // The second and third lines are the register number and description;
                        // every later line is one operation, parsed until Parse reports the end. A
                        // missing line yields null from ReadLine, which also ends parsing.
                        od.ECRNumber = tr.ReadLine();
                        od.Description = tr.ReadLine();
                        while (!od.ParsingFinished)
                        {
                            od.Parse(tr.ReadLine());
                        }

                        tr.Close();
                        var data = File.ReadAllText(fileName);
                        // Marks the file as processed by replacing its first character with "@";
                        // for example "#abc" becomes "@abc".
                        data = "@" + data.Remove(0, 1);

                        File.WriteAllText(fileName, data);
                    }
                }

                // Inbox files, marked ones included, are deleted once they have been archived.
                MakeArchive(client.ExchangeFolderInbox, "in", true, client);
            }

            ServerActiveState = ServerActiveState.Idle;
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        /// <summary>
        /// Values are the numeric operation codes read from field 3 of each report line. Codes
        /// outside this list still cast without error and fall through Parse's switch, only
        /// updating the header fields.
        /// </summary>
        internal enum ECROperationType
        {
            Sale = 1,
            SaleByCode = 11, //Продажа товара по коду
            Refund = 3,
            RefundByCode = 13, //Возврат по коду
            Storn = 2,
            StornBycode = 12, //Сторно по коду
            DiscountBySum = 15, //Скидка на товар по сумме
            SurchargeBySum = 16, //Надбавка на товар по сумме
            DiscountByPercent = 17, //Скидка на товар по проценту
            SurchargeByPercent = 18, //Надбавка на товар по проценту
            DiscountBySumTotal = 35, //Скидка на чек по сумме
            SurchargeBySumTotal = 36, //Надбавка на чек по сумме
            DiscountByPercentTotal = 37, //Скидка на чек по проценту
            SurchargeByPercentTotal = 38, //Надбавка на чек по проценту
            PayIn = 50, //Внесение
            PayOut = 51, //Выплата
            CloseReceipt = 55, //Закрытие чека любого типа
            XReport = 60, //X-отчет
            ZReport = 61, //Z-отчет
            CancelReceipt = 56, //Развернутая аннулирование чека любого типа
            Payment = 40, //Итог продажи
        }

        /// <summary>
        /// Accumulates one receipt across report lines. Every line refreshes the header fields,
        /// item lines build Items, discount lines adjust item percentages, and CloseReceipt turns
        /// the result into a warehouse operation before resetting. Cash and report lines write an
        /// ecrreceipts row directly.
        /// </summary>
        internal class OperationData
        {

            public int ID;
            public DateTime DateTime;
            public ECROperationType Type;
            public string ECRNumber;
            public int ReceiptNumber;
            public int OperatorNumber;
            public List<ItemData> Items;
            /// <summary>
            /// Scratch list used to rebuild Items when a whole-receipt discount or surcharge is
            /// applied.
            /// </summary>
            private List<ItemData> NewItems;
            public double PaymentSum;
            /// <summary>
            /// Whole-receipt discount in percent; it is negative for a surcharge.
            /// </summary>
            public double TotalDiscount;
            /// <summary>
            /// Warehouse operation kind and receipt kind chosen by the latest item or cash line;
            /// GenerateOperation and InsertReceiptData read them.
            /// </summary>
            private MIOperation WHOperation;
            private MIReceiptType WHReceiptType;
            public string Description;
            public bool ParsingFinished;
            /// <summary>
            /// Warehouse operation being built for the current receipt. It is non-null only inside
            /// GenerateOperation.
            /// </summary>
            private Operations.WarehouseProOperation operation;

            /// <summary>
            /// Running total of price times quantity over item, refund and storno lines.
            /// </summary>
            private double TotalSum;
            private double discSum;
            /// <summary>
            /// Payment type from the latest Payment line, 1 by default; a sale is saved with it.
            /// </summary>
            private int paymentType;

            public OperationData()
            {
                Items = new List<ItemData>();
            }

            /// <summary>
            /// Clears the per-receipt state after a close or cancel. The default type is
            /// CloseReceipt, and DateTime is set to now until a line supplies one.
            /// </summary>
            public void Reset()
            {
                Items.Clear();
                ID = 0;
                Type = ECROperationType.CloseReceipt;
                DateTime = DateTime.Now;
                ECRNumber = "";
                ReceiptNumber = 0;
                OperatorNumber = 0;
                WHOperation = 0;
                WHReceiptType = 0;
                PaymentSum = 0D;
                TotalDiscount = 0;
                Description = "";
                paymentType = 1;
                ParsingFinished = false;
            }

            /// <summary>
            /// A value type, so List.Find returns a copy; that is why the discount cases remove the
            /// item, change it and add it back.
            /// </summary>
            public struct ItemData
            {
                public int Code;
                public int Section;
                public double Price;
                public double Qtty;
                public double Sum;
                public double Discount;
            }

            /// <summary>
            /// Semicolon fields are read by position: 0 ID, 1 date, 2 time, 3 type, 4 register, 5
            /// receipt, 6 operator, 7 code, 8 section, 9 price, 10 quantity, 11 sum. Dates and
            /// numbers are parsed with the current culture.
            /// </summary>
            public void Parse(string operationLine)
            {
                // An empty or missing line, or one without a semicolon, ends parsing of the file.
                if (string.IsNullOrEmpty(operationLine))
                {
                    ParsingFinished = true;
                    return;
                }
                string[] splittedString = operationLine.Split(';');
                if (splittedString.Length < 2)
                {
                    ParsingFinished = true;
                    return;
                }
                // Header fields are overwritten by every line, so the receipt number and time
                // saved at close come from the closing line.
                ID = Convert.ToInt32(splittedString[0]);
                Type = (ECROperationType)(Convert.ToInt32(splittedString[3]));
                DateTime = Convert.ToDateTime(splittedString[1] + " " + splittedString[2]);
                ECRNumber = splittedString[4];
                ReceiptNumber = Convert.ToInt32(splittedString[5]);
                OperatorNumber = Convert.ToInt32(splittedString[6]);
                switch (Type)
                {
                    case ECROperationType.Sale:
                    case ECROperationType.SaleByCode:
                        WHOperation = MIOperation.Sale;
                        WHReceiptType = MIReceiptType.Sale;
                        ItemData item = new ItemData();
                        item.Code = Convert.ToInt32(splittedString[7]);
                        item.Section = Convert.ToInt32(splittedString[8]);
                        item.Price = Convert.ToDouble(splittedString[9]);
                        item.Qtty = Convert.ToDouble(splittedString[10]);
                        item.Sum = Convert.ToDouble(splittedString[11]);
                        Items.Add(item);
                        // For example, price 50 with quantity 2 adds 100.
                        TotalSum += item.Price*item.Qtty;
                        break;
                    case ECROperationType.Refund:
                    case ECROperationType.RefundByCode:
                        WHOperation = MIOperation.Refund;
                        WHReceiptType = MIReceiptType.Refund;
                        item = new ItemData();
                        item.Code = Convert.ToInt32(splittedString[7]);
                        item.Section = Convert.ToInt32(splittedString[8]);
                        item.Price = Convert.ToDouble(splittedString[9]);
                        // Refund quantity and sum are stored as positive values, so -2 becomes 2.
                        item.Qtty = Math.Abs(Convert.ToDouble(splittedString[10]));
                        item.Sum = Math.Abs(Convert.ToDouble(splittedString[11]));
                        Items.Add(item);
                        TotalSum += item.Price*item.Qtty;
                        break;
                    case ECROperationType.Storn:
                    case ECROperationType.StornBycode:
                        item = new ItemData();
                        item.Code = Convert.ToInt32(splittedString[7]);
                        item.Section = Convert.ToInt32(splittedString[8]);
                        item.Price = Convert.ToDouble(splittedString[9]);
                        item.Qtty = Convert.ToDouble(splittedString[10]);
                        item.Sum = Convert.ToDouble(splittedString[11]);
                        // Removes the first item with the same code whose quantity cancels this
                        // line's quantity: a stored 2 is matched by a storno of -2.
                        Items.Remove(Items.Find(myItem => myItem.Code == item.Code && myItem.Qtty + item.Qtty == 0));
                        TotalSum -= item.Price*item.Qtty;
                        break;
                    case ECROperationType.DiscountBySum:
                    case ECROperationType.DiscountByPercent:
                        item = Items.Find(myItem => myItem.Code == Convert.ToInt32(splittedString[7]));
                        Items.Remove(item);
                        discSum = Math.Abs(Convert.ToDouble(splittedString[11]));
                        // Turns the absolute discount sum in field 11 into a percentage, replacing
                        // any earlier item discount: price 100, quantity 2 and sum 20 give (1 -
                        // 180/200)*100 = 10.
                        item.Discount = (1 - (item.Price*item.Qtty - discSum)/(item.Price*item.Qtty))*100;
                        // The adjusted item goes to the end of the list.
                        Items.Add(item);
                        break;
                    case ECROperationType.SurchargeBySum:
                    case ECROperationType.SurchargeByPercent:
                        item = Items.Find(myItem => myItem.Code == Convert.ToInt32(splittedString[7]));
                        Items.Remove(item);
                        discSum = Convert.ToDouble(splittedString[11]);
                        // A surcharge gives a negative percentage: 200 plus 20 gives (1 -
                        // 220/200)*100 = -10.
                        item.Discount = (1 - (item.Price*item.Qtty + discSum)/(item.Price*item.Qtty))*100;
                        Items.Add(item);
                        break;
                    case ECROperationType.DiscountBySumTotal:
                    case ECROperationType.DiscountByPercentTotal:
                        discSum = Math.Abs(Convert.ToDouble(splittedString[11]));
                        double subTotal = 0;
                        foreach (ItemData x in Items)
                        {
                            var i = x;
                            // Subtotal after per-item discounts; for example, 200 at 10% counts as
                            // 180.
                            subTotal += i.Price*i.Qtty*(1 - i.Discount/100);
                        }
                        // A 9 discount on a subtotal of 180 gives 5%. When the subtotal is 0,
                        // TotalDiscount keeps its earlier value.
                        if (subTotal > 0) TotalDiscount = (1 - (subTotal - discSum)/subTotal)*100;
                        NewItems = new List<ItemData>();
                        foreach (ItemData x in Items)
                        {
                            var i = x;
                            item = i;
                            // Percentages combine multiplicatively: an item at 10% under a 5%
                            // receipt discount ends at (1 - 0.9*0.95)*100 = 14.5%.
                            item.Discount = (1 - (1 - item.Discount/100)*(1 - TotalDiscount/100))*100;
                            NewItems.Add(item);
                        }
                        Items = NewItems;
                        break;
                    case ECROperationType.SurchargeBySumTotal:
                    case ECROperationType.SurchargeByPercentTotal:
                        discSum = Convert.ToDouble(splittedString[11]);
                        subTotal = 0;
                        foreach (ItemData x in Items)
                        {
                            var i = x;
                            subTotal += i.Price*i.Qtty*(1 - i.Discount/100);
                        }
                        // A surcharge of 10 on a subtotal of 200 gives -5%, which is then combined
                        // with each item's own percentage in the same way.
                        if (subTotal > 0) TotalDiscount = (1 - (subTotal + discSum)/subTotal)*100;
                        NewItems = new List<ItemData>();
                        foreach (ItemData x in Items)
                        {
                            var i = x;
                            item = i;
                            item.Discount = (1 - (1 - item.Discount/100)*(1 - TotalDiscount/100))*100;
                            NewItems.Add(item);
                        }
                        Items = NewItems;
                        break;
                    case ECROperationType.CloseReceipt:
                        // The closing sum is kept for the ecrreceipts row, and GenerateOperation
                        // saves and resets the receipt.
                        PaymentSum = Convert.ToDouble(splittedString[11]);
                        GenerateOperation();
                        break;
                    case ECROperationType.PayIn:
                        // Cash movements and X or Z reports are recorded only as ecrreceipts rows,
                        // with no warehouse document.
                        WHOperation = MIOperation.PAYMENT;
                        WHReceiptType = MIReceiptType.PayIn;
                        PaymentSum = Convert.ToDouble(splittedString[11]);
                        InsertReceiptData();
                        break;
                    case ECROperationType.PayOut:
                        WHOperation = MIOperation.PAYMENT;
                        WHReceiptType = MIReceiptType.PayOut;
                        PaymentSum = Convert.ToDouble(splittedString[11]);
                        InsertReceiptData();
                        break;
                    case ECROperationType.XReport:
                        WHOperation = MIOperation.PAYMENT;
                        WHReceiptType = MIReceiptType.XReport;
                        PaymentSum = Convert.ToDouble(splittedString[11]);
                        InsertReceiptData();
                        break;
                    case ECROperationType.ZReport:
                        WHOperation = MIOperation.PAYMENT;
                        WHReceiptType = MIReceiptType.ZReport;
                        PaymentSum = Convert.ToDouble(splittedString[11]);
                        InsertReceiptData();
                        break;
                    case ECROperationType.CancelReceipt:
                        // Drops any operation under construction and all collected items.
                        if (operation != null)
                        {
                            operation.Clear();
                            operation = null;
                        }
                        Reset();
                        break;
                    case ECROperationType.Payment:
                        try
                        {
                            // A non-numeric or missing field 10 falls back to payment type 1.
                            paymentType = Convert.ToInt32(splittedString[10]);
                        }
                        catch (Exception)
                        {
                            paymentType = 1;
                        }
                        break;
                    
                }
            }

            /// <summary>
            /// Builds and saves a sale or refund for the current partner and object, unless an
            /// ecrreceipts row already exists for this receipt. When WHOperation is neither Sale
            /// nor Refund, nothing is saved and the method returns before Reset.
            /// </summary>
            void GenerateOperation()
            {
                if (!OperationExists())
                {
                    switch (WHOperation)
                    {
                        case MIOperation.Sale:
                            operation = new Operations.SaleOperation(GlobalData.WHPro);
                            ((Operations.SaleOperation) operation).Init(GlobalData.WHPro.partners.Partner,
                                                                        GlobalData.WHPro.objects.Object);
                            break;
                        case MIOperation.Refund:
                            operation = new Operations.RefundOperation(GlobalData.WHPro);
                            ((Operations.RefundOperation) operation).Init(GlobalData.WHPro.partners.Partner,
                                                                          GlobalData.WHPro.objects.Object);
                            break;
                    }
                    if (operation == null) return;
                    // The document date is taken from the receipt time, not from the import time.
                    operation.baseOperation.DocDate = DateTime;
                    foreach (ItemData x in Items)
                    {
                        var i = x;
                        // Items are added by code with their quantity, price and discount
                        // percentage. A failed item is logged with its details, and the rest of
                        // the document is still saved.
                        if (!operation.AddByCode(i.Code.ToString(), i.Qtty, i.Price, i.Discount))
                            Logger.RegisterMessage(this,
                                                   string.Format(
                                                       "\r\nAdding item error: ECR:{0}    Receipt:{1} Code:{2}    Qtty:{3}    Price:{4}   Sum:{5}",
                                                       ECRNumber, ReceiptNumber, i.Code, i.Qtty, i.Price, i.Sum));
                    }

                    // A sale with rows is saved with the payment type; refunds and sales with no
                    // rows use the plain Save. The receipt row is written only if the save reports
                    // success.
                    if ((operation.RowCount == 0 || WHOperation != MIOperation.Sale)
                            ? operation.Save()
                            : ((Operations.SaleOperation)operation).Save(paymentType))
                        InsertReceiptData();
                    // Clearing the operation means later cash or report lines record Acct as 0.
                    operation.Clear();
                    operation = null;
                }
                Reset();
            }

            /// <summary>
            /// Writes one ecrreceipts row unless one already exists for this receipt. The document
            /// number comes from the operation being saved, or 0 without one. The question marks
            /// are filled positionally from the arguments that follow.
            /// </summary>
            void InsertReceiptData()
            {
                if (OperationExists()) return;
                GlobalData.WHPro.dbApp.ExecuteScalar("INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) VALUES(?,?,?,?,?,?,?,?,?,?)",
                                     (int)WHOperation, operation == null ? 0 : operation.DocNumber, ReceiptNumber, DateTime, (int)WHReceiptType, ECRNumber, Description, PaymentSum,
                                     GlobalData.WHPro.activeUser.ID, DateTime.Now);
            }

            /// <summary>
            /// A receipt counts as existing when the receipt number, register and timestamp to the
            /// second all match a row, so re-reading a report does not duplicate receipts. DoEvents
            /// keeps the window responsive during long imports.
            /// </summary>
            bool OperationExists()
            {
                Application.DoEvents();
                return GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM ecrreceipts WHERE ReceiptID = ? AND ReceiptDate = '" + DateTime.ToString("yyyy-MM-dd HH:mm:ss") + "' AND ECRID = ? ", ReceiptNumber, ECRNumber) != null;

            }
        }
    }
}

/*
 * Exports warehouse data as files and imports order files back into the warehouse database, driven
 * by form timers. On the send side, partners, sales operations, stock, warehouses and users are
 * read with SQL and written as headerless CSV or XLS files into the OUT exchange folder, and
 * exported operations are marked so later runs skip them. On the receive side, each XML file in
 * the IN folder is parsed into order header and detail lists, which become order operations, and
 * the IN folder is then zipped into the archive and emptied. StartWorking must run first: it
 * creates the folders and timers that every tick handler and file writer relies on. The shared
 * deviceBusy flag keeps a send pass and a receive pass from running at the same time.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Telbebex.Common;
using Telbebex.CommonLibrary;
using Telbebex.Nomenclatures;
using Telbebex.Operations.Settings;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using Control = System.Windows.Forms.Control;
using Telbebex.Data;

using ExcelExport;
using System.IO;
using SharpSsh;
using Zip = Ionic.Zip;
using ImportExportMirotra.CSVHelper;



namespace ImportExportDMSTelnevex
{
    
    /// <summary>
    /// Overrides the start, stop, init and ToString hooks of DeviceServer; settings such as
    /// GlobalExchangeFolder, the start types, the intervals and the group ID lists are read from
    /// the base class.
    /// </summary>
    public class ImportExportDMSTelnevex : DeviceServer
    {
        #region Constant variables
        public const string SERVER_TYPE_NAME = "Import/Export DMS Telnevex";
        public const string COMPANY_CODE = "BG10";
        /// <summary>
        /// Set to UTF-8 in the constructor; CompareMD5 uses it to turn file text back into bytes
        /// before hashing.
        /// </summary>
        Encoding defaultEncoding;

        #region Structures

        #region CustomerRecord Structure
        private struct CustomerRecord
        {
            public string WS_OUTLET_NUMBER;

            public string SDO_NAME;

            public string SDO_VAT_NUMBER;

            public string SDO_TAX_OFFICE;

            public string SDO_CONTACT_PERSON;

            public string SDO_MESSAGE;

            public string SDO_ADDRESS1;

            public string SDO_ADDRESS2;

            public string SDO_POSTCODE;

            public string SDO_CITY;

            public string SDO_DEL_ADDRESS1;

            public string SDO_DEL_ADDRESS2;

            public string SDO_DEL_POSTCODE;

            public string SDO_DEL_CITY;

            public string SDO_PHONE1;

            public string SDO_PHONE2;

            public string SDO_FAX;

            public string SDO_MARKET_TYPE;

            public string SDO_GROUP_MARKET_TYPE;

            public string SDO_COUNTRY;

            public string SDO_CURRENCY;

            public string SDO_DEL_TYPE;

            public string SDO_FPA;

            public string SDO_PUBLICSERVICE;

            public string SDO_PERMISSION;

            public string SDO_SUPPRESION_CODE;

            public string SDO_EMAIL;

            public string SDO_TRADE_CHANNEL;

            public string ACCOUNT;

            public string PROFESSION_CODE;

            public string PROFESSION_DESC;

            public string LAST_CHARGE;

            public string STATISTIC_CODE;

            public string OTHER_COSTUMER;

            public string TARIC_CODE;

            public string MYF_PROFESSION;

            public string AUXILIARY_KEY;
        }
        #endregion CustomerRecord Structure

        #region ArticleRecord Structure
        private struct ArticleRecord
        {
            public string WS_ART_NUM;

            public string WS_ART_NAME;

            public string DESCRIPTION;

            public string REMARKS;

            public string AUXILIARY_KEY;

            public string PLANT_CODE;

            public string ORIGIN;

            public string COMBINATION;

            public string PURCHASE_ACCOUNT_G;

            public string SALES_ACCOUNT_G;

            public string PURCHASE_ACCOUNT_A;

            public string SALES_ACCOUNT_A;

            public string UNIT_QTY_A_CODE;

            public string UNIT_QTY_A_DESC;

            public string UNIT_QTY_A_TARIC;

            public string UNIT_QTY_B_CODE;

            public string UNIT_QTY_B_DESC;

            public string UNIT_QTY_B_TARIC;

            public string QTY_RELATIONSHIP;

            public string DIV_QTY_RELATIONSHIP;

            public string QTY_PACK_A;

            public string QTY_PACK_B;

            public string QTY_A_WEIGHT;

            public string QTY_B_WEIGHT;

            public string LAST_TARIC;

            public string MAX_DISCOUNT_PERC;

            public string ACCOUNT_CHR_CODE;

            public string ACCOUNT_CHR_DESC;

            public string PROPOSED_INV_VAL;

            public string WEIGTH_PER_UNIT;
        }
        #endregion ArticleRecord Structure

        #region OrderHeaderRecord Structure
        /// <summary>
        /// One ORDER element from an incoming XML file, filled by ParseOrderNode. Any child element
        /// that is absent leaves its field null.
        /// </summary>
        private struct OrderHeaderRecord
        {
            public string ID;

            public string SubID;

            public string CompanyCode;

            public string DepotID;

            public string DeliveryDate;

            public string CustomerID;
        }
        #endregion OrderHeaderRecord Structure

        #region OrderDetailRecord Structure
        /// <summary>
        /// One DETAIL element from an incoming XML file, filled by ParseDetailNode. OrderID is the
        /// only field used to tie a detail to its order header.
        /// </summary>
        private struct OrderDetailRecord
        {
            public string OrderID;

            public string SubID;

            public string FirstMeasureQtty;

            public string SecondMeasureQtty;

            public string FreeCaseQtty;

            public string HostArticulNumber;

            public string CustomerArticulNumber;
        }
        #endregion OrderDetailRecord Structure

        #region OrderFeedBack Structure
        private struct OrderFeedBack
        {
            public string WS_OUTLET;
            
            public string DOCUMENT_NUMBER;

            public string DOCUMENT_SEQUENCE;

            public string DOCUMENT_TYPE;

            public string MOVEMENT_CODE;

            public string MOV_DESC;

            public string TRANSACTION_DATE;

            public string EXTRACTION_DATE;

            public string DELIVERY_DATE;

            public string WS_TRA_NUM;

            public string QUANTITY;

            public string VALUE;

            public string FREE_CASE;

            public string ORDER_NUMBER;

            public string FLAG;
        }
        #endregion OrderFeedBack Structure

        #endregion Structures
        #endregion

        #region Private variables

        #region Private database variables
        private string _Customers;
        private string _POAs;
        private string _Orders;
        #endregion Private database variables

        #region Private general variables

        
        /// <summary>
        /// Holds the order ID that CurrentOrderDetailsMatch compares against, because the FindAll
        /// predicate cannot take an extra argument; ProcessOrders sets it before each FindAll call.
        /// </summary>
        private string matchString;
        private double matchValue;
        private List<CustomerRecord> customers;
        /// <summary>
        /// Both lists are reset to null for each XML file, so an order is only matched with detail
        /// lines from the same file.
        /// </summary>
        private List<OrderHeaderRecord> orders;
        private List<OrderDetailRecord> ordersDetails;
        private List<OrderFeedBack> orderFeedBackList;
        private List<ArticleRecord> articles;
        private List<string> filesList;
        private OrderOperation Operation;
        /// <summary>
        /// OUT subfolder of GlobalExchangeFolder; every CSV and XLS export is written here.
        /// </summary>
        private string folderToWrite;
        /// <summary>
        /// IN subfolder of GlobalExchangeFolder; XML orders are read from it, and the SFTP methods
        /// download into it and upload .status files from it.
        /// </summary>
        private string folderToWatch;
        private string sequenceNumber;
        private List<Client> actualClients;
        /// <summary>
        /// Each of the two data timers uses its Tag as a done flag: true means it will not run
        /// again, and ThreadTimerTick stops the server once both are done.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// Shared by both data timer ticks so that a send pass and a receive pass never overlap; a
        /// tick that finds it set simply returns.
        /// </summary>
        private bool deviceBusy;
        private string ArchiveDirectory = "ARCHIVE";
        private Sftp sshCp;
        /// <summary>
        /// Set by the zip library's save-progress handler and polled by WaitForZip.
        /// </summary>
        private bool zipIsWorking = false;
        private XmlWriter xmlWriter;
        private string tempExchangeOutFolder;
        /// <summary>
        /// Run counters reset in StartWorking; ordersCount and despatchCount are added to
        /// ServerMessage after each pass.
        /// </summary>
        private int ordersCount;
        private int invoicesCount;
        private int despatchCount;
        private int receivingCount;

        #region Dictionaries for transform
        /// <summary>
        /// Maps lower-case place names to two-digit region codes; SelectCustomers fills the Region
        /// column from it.
        /// </summary>
        private Dictionary<string, string> Regions;
        #endregion Dictionaries for transform

        #endregion Private general variables

        #endregion Private variables

        #region Constructors
        /// <summary>
        /// Sets the base-class flags for the settings this server exposes, allows only the File
        /// interface, and builds the region dictionary once per instance.
        /// </summary>
        public ImportExportDMSTelnevex()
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
            _GoodsGroupList = true;
            _PartnersGroupsList = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            LicenseRequired = true;
            ExtendedLicenseRequired = true;
            MultiDevice = false;
            SupportedInterfaces = new List<Interfaces>() { Interfaces.File };

            defaultEncoding = Encoding.GetEncoding("utf-8");
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();

            // FillRegions uses Dictionary.Add, so a repeated key would throw here and the
            // constructor would fail.
            FillDictionaries();
        }


        #endregion



        private void FillDictionaries()
        {            
            FillRegions();
        }


        /// <summary>
        /// Keys are stored in lower case because SelectCustomers lowers and trims the city text
        /// before lookup; "софия област" and "софия" are separate exact keys, so neither one
        /// matches the other.
        /// </summary>
        private void FillRegions()
        {
            Regions = new Dictionary<string, string>();
            Regions.Add("благоевград", "01");
            Regions.Add("бургас", "02");
            Regions.Add("варна", "03");
            Regions.Add("велико търново", "04");
            Regions.Add("видин", "05");
            Regions.Add("враца", "06");
            Regions.Add("габрово", "07");
            Regions.Add("добрич", "08");
            Regions.Add("кърджали", "09");
            Regions.Add("кюстендил", "10");
            Regions.Add("ловеч", "11");
            Regions.Add("монтана", "12");
            Regions.Add("пазарджик", "13");
            Regions.Add("перник", "14");
            Regions.Add("плевен", "15");            
            Regions.Add("пловдив", "16");
            Regions.Add("разград", "17");
            Regions.Add("русе", "18");
            Regions.Add("силистра", "19");
            Regions.Add("сливен", "20");
            Regions.Add("смолян", "21");
            Regions.Add("софия област", "22");
            Regions.Add("софия", "23");
            Regions.Add("стара загора", "24");
            Regions.Add("търговище", "25");
            Regions.Add("хасково", "26");
            Regions.Add("шумен", "27");
            Regions.Add("ямбол", "28");

           
        }

        /// <summary>
        /// Runs only when the server is not already started. It prepares the exchange folder tree,
        /// opens the warehouse database connection, then creates the watchdog timer and the two
        /// data timers. If the database object stays null, it returns without setting Started, so
        /// no timers exist.
        /// </summary>
        public override void StartWorking()
        {
            // The counters are reset before base.StartWorking and before the Started check, so
            // calling this on a running server still zeroes them.
            ordersCount = 0;
            invoicesCount = 0;
            despatchCount = 0;
            receivingCount = 0;
            base.StartWorking();

            try
            {
                if (!Started)
                {
                    // With the FTP interface, files are exchanged through a local folder named
                    // Exchange under the application folder instead of the configured folder; the
                    // SFTP methods move files between that folder and the server.
                    if (Interface == Interfaces.FTP)
                    {
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }
                    // The folders are created here and never rechecked later, so the writers and
                    // MakeArchive depend on this step having run.
                    folderToWrite = GlobalExchangeFolder + "\\OUT";
                    folderToWatch = GlobalExchangeFolder + "\\IN";
                    // Always under the application working folder, whatever GlobalExchangeFolder
                    // is set to.
                    tempExchangeOutFolder = GlobalData.AppWorkingFolder + "Exchange\\OUT";
                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);
                    if (!Directory.Exists(tempExchangeOutFolder)) Directory.CreateDirectory(tempExchangeOutFolder);
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT")) Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT");
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN")) Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN");

                    GlobalData.WHProInit(true);

                    // Nothing later checks for a null WHPro, so starting stops here rather than
                    // creating timers that would fail on every tick.
                    if (GlobalData.WHPro == null) return;


                    Started = true;
                    ThreadTimer = new Timer() { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();
                    InitializeConnection();    
                    InitializeGetTimer();
                    // The short pause separates the creation of the get and send timers; with
                    // WithServerStart both fire one second after they start.
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                // StopWorking only does anything when Started is true, so an exception thrown
                // before Started was set leaves no timers to clean up.
                StopWorking();
            }
            System.GC.Collect();
        }

        /// <summary>
        /// Closes the SFTP session if one is open, stops all three timers and drops them. Any
        /// exception is logged and not rethrown, so callers such as the tick handlers do not fail
        /// again.
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    // Started is cleared first so that a second call, for example from another
                    // tick's catch block, skips the cleanup.
                    Started = false;
                    deviceBusy = false;
                    base.StopWorking();
                    if (sshCp != null && sshCp.Connected) sshCp.Close();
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
        /// Sets the interval from the start type. Cycle uses the configured minutes, so a
        /// SendDataInterval of 5 gives 300000 ms. WithServerStart fires after 1 second. The
        /// exact-time modes poll every 60000 ms so the HH:mm comparison is checked once a minute.
        /// DoNotStart never starts the timer and marks it done at once.
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer() { Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval * 60000 : 60000, Tag = false };
            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            if (StartTypeSendData != StartTypes.DoNotStart) SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Same interval rules as InitializeSendTimer, applied to the get side with
        /// StartTypeGetData and GetDataInterval.
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer() { Interval = StartTypeGetData == StartTypes.Cycle ? GetDataInterval * 60000 : 60000, Tag = false };
            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;
           
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.DoNotStart) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        /// <summary>
        /// The timer is stopped while SendDataToERP runs, so a long export cannot trigger a second
        /// tick. Modes that run only once set Tag to true and leave the timer stopped; the
        /// repeating modes start it again.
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
                        // Compares the current time and the configured time as HH:mm text, so only
                        // the hour and minute must match, on any day.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        // Compares day, month, year, hour and minute as text. Until they match,
                        // the timer keeps being restarted; after the single run, Tag marks it
                        // done.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                }
               
                // If SendDataToERP throws, this line is skipped, deviceBusy stays true and the
                // catch block stops the server.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Receive-side twin of SendDataTimerTick: it calls GetDataFromERP, and uses the same busy
        /// flag, the same scheduling modes and the same Tag done flag.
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
        /// Ticks every second. It logs a heartbeat during minutes 0, 15 and 30, which means one
        /// message per tick within those minutes. Once both data timers report done through their
        /// Tags, it stops the server; otherwise it restarts itself.
        /// </summary>
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            if (DateTime.Now.Minute == 15 || DateTime.Now.Minute == 30 || DateTime.Now.Minute == 0) Logger.RegisterMessage(this, string.Format("{0} - Working", DateTime.Now));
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

        #region Zip operations
        /// <summary>
        /// Polls zipIsWorking up to 1000 times with a 10 ms sleep, about 10 seconds in total, and
        /// pumps window messages between checks. On timeout it only logs; the caller continues
        /// anyway.
        /// </summary>
        private void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
                if (!zipIsWorking) return;
            }
            Logger.RegisterMessage(this, new System.TimeoutException("Creating ZIP timeout!"));
        }

        private static FileStream GetFileStream(string pathName)
        {
            // FileShare.ReadWrite lets the file be read while another process still has it open
            // for writing.
            return new FileStream(pathName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        }

        /// <summary>
        /// Hashes the raw file bytes and writes each hash byte as a decimal number separated by
        /// spaces, so bytes 10 and 255 become "10 255".
        /// </summary>
        private string FormattedMD5(string filePath)
        {
            string hash = "";
            FileStream fs = null;
            using (MD5 md5 = MD5.Create())
            {
                fs = GetFileStream(filePath);
                byte[] fileHash = md5.ComputeHash(fs);
                fs.Close();
                foreach (byte b in fileHash)
                {
                    hash += b.ToString() + " ";
                }
            }

            return hash.Trim();
        }
        /// <summary>
        /// Reads the file as text, turns it back into UTF-8 bytes, hashes those bytes, and joins
        /// the decimal byte values with no separator, so bytes 10 and 255 become "10255". The
        /// result is compared with the given string exactly.
        /// </summary>
        private bool CompareMD5(string filePath, string decimalStringMD5)
        {
            string computedMD5 = "";




            using (MD5 md5 = MD5.Create())
            {
                byte[] hash = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
                foreach (byte b in hash)
                {
                    computedMD5 += b.ToString();
                }
            }

            return decimalStringMD5 == computedMD5;
        }

        /// <summary>
        /// Adds a carriage return before every line feed that does not already have one, so
        /// "a\nb\r\nc" becomes "a\r\nb\r\nc". The whole file is read into memory and then rewritten
        /// in place.
        /// </summary>
        private void AddCR(string filePath)
        {
            char[] chars;

            using (StreamReader sr = new StreamReader(filePath))
            {
                chars = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }

            List<char> list = new List<char>();
            for (int i = 0; i < chars.Length; i++)
            {
                // The i == 0 test keeps chars[i - 1] from reading before the start of the array
                // when the file begins with a line feed.
                if (chars[i] == '\n' && (i == 0 || chars[i - 1] != '\r')) list.Add('\r');
                list.Add(chars[i]);
            }
            using (TextWriter tw = new StreamWriter(filePath, false))
            {
                tw.Write(list.ToArray());
                tw.Flush();
                tw.Close();
            }

        }

        /// <summary>
        /// Removes every carriage return from the file, turning CRLF line endings into LF, and
        /// rewrites the file in place.
        /// </summary>
        private void RemoveCR(string filePath)
        {
            char[] chars;

            using (StreamReader sr = new StreamReader(filePath))
            {
                chars = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }

            List<char> list = new List<char>();
            for (int i = 0; i < chars.Length; i++)
            {
                if (chars[i] != '\r') list.Add(chars[i]);
            }
            using (TextWriter tw = new StreamWriter(filePath, false))
            {
                tw.Write(list.ToArray());
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// Zips every file in the given exchange subfolder into
        /// ARCHIVE\&lt;folder&gt;\yyyy_MM_dd_HHmmss.zip and can then delete the originals. Errors
        /// are logged with their message only and are not rethrown, so GetDataFromERP still
        /// completes.
        /// </summary>
        private void MakeArchive(string folderToArchive, bool deleteAfterOperation)
        {
            var bupFileName = "";
            try
            {
                string[] files;
                using (var zip = new Zip.ZipFile())
                {
                    zip.SaveProgress += zip_SaveProgress;
                    files = Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                    foreach (string file in files)
                    {
                        bupFileName = Path.GetFileName(file);
                        // Each entry is named by its file name alone, so the archive has no folder
                        // structure.
                        zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + bupFileName).FileName = bupFileName;
                    }
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive)) Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                    // An empty folder produces no zip file, but the archive directory is still
                    // created.
                    if (zip.Count > 0) zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
                }

                WaitForZip();
                if (deleteAfterOperation)
                {
                    // The folder is listed again here, and every file present at this point is
                    // deleted, whether or not it was added to the zip.
                    files = Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                    foreach (string file in files)
                    {
                        File.Delete(file);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message);
            }
        }

        /// <summary>
        /// Sets zipIsWorking on every progress event and clears it only on Saving_Completed; this
        /// is what WaitForZip polls.
        /// </summary>
        void zip_SaveProgress(object sender, Zip.SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType == Zip.ZipProgressEventType.Saving_Completed) zipIsWorking = false;
        }

        #endregion

        #region FTP methods

        /// <summary>
        /// Creates the Sftp client on first use from the configured address and credentials,
        /// connects it on FTPServerPort if needed, and then polls Connected for up to about 10
        /// seconds. Convert.ToInt32 throws if the port setting is not numeric.
        /// </summary>
        bool CheckSFTP()
        {
            if (sshCp == null) sshCp = new Sftp(FTPServerAddress, UserLogin, UserPassword);
            if (!sshCp.Connected) sshCp.Connect(Convert.ToInt32(FTPServerPort));
            for (int i = 0; i < 1000; i++)
            {
                ServerActiveState = ServerActiveState.Idle;
                Application.DoEvents();
                if (sshCp.Connected) return true;
                System.Threading.Thread.Sleep(10);
            }
            return false;
        }

        /// <summary>
        /// Downloads files from the remote "out" folder into folderToWatch. It returns false only
        /// when no connection can be made.
        /// </summary>
        bool PreProcessFTP()
        {
            if (!CheckSFTP()) return false;

            // Get files from FTP
            System.Collections.ArrayList fileList = sshCp.GetFileList("out");
            List<string> list = new List<string>();
            foreach (var file in fileList)
            {
                // The length check drops the "." and ".." directory entries (lengths 1 and 2);
                // only names containing ".export" or ".txt" are kept.
                if (file.ToString().Length > 3 &&
                    (file.ToString().Contains(".export") ||
                    file.ToString().Contains(".txt")))
                {
                    list.Add("out/" + file);
                }
            }

            sshCp.Get(list.ToArray(), folderToWatch);
            return true;
        }

        /// <summary>
        /// Uploads every local *.status file from folderToWatch to the remote "out" folder and
        /// deletes each local file after its upload.
        /// </summary>
        bool PostProcessFTP()
        {
            if (!CheckSFTP()) return false;

            var files = sshCp.GetFileList(".");
            files = sshCp.GetFileList("out");

            string[] localFiles = Directory.GetFiles(folderToWatch, "*.status");
            foreach (string filePath in localFiles)
            {
                sshCp.Put(filePath, "out");
                File.Delete(filePath);
            }

            return true;
        }

        #endregion
        #region Основни методи
        /// <summary>
        /// Runs the five exports in a fixed order: customers, operations, stock, warehouses, users.
        /// Each one skips writing its file when its query returns no rows, and each one reads the
        /// registration code again.
        /// </summary>
        private void SendDataToERP()
        {
            GlobalData.WHProInit(true);

            SelectCustomers();
            SelectOperations();
            SelectGoods();
            SelectObjects();
            SelectAgents();
           
            ServerActiveState = ServerActiveState.Working;
            ServerMessage += string.Format("\r\nПродажби {0}", despatchCount);
        }       

        /// <summary>
        /// Exports unprocessed sales-type operations to sell-out.csv and then marks them processed.
        /// Rows selected in SQL are fixed one by one: date, movement code, per-document row number,
        /// padded partner code and measure code are set in place. Promo goods are expanded into
        /// their component lines. After that, the helper columns are dropped so that only the CSV
        /// layout is left.
        /// </summary>
        private void SelectOperations()
        {
  
            despatchCount = 0;
            
            // Keys must match the OperType values listed in operTypes; a row with any other type
            // would make the dictionary lookup throw.
            Dictionary<string, string> dictMovementCode = new Dictionary<string, string>() {
                {"2", "FA"},
                {"34", "BR"},
                {"26", "BD"},
                {"27", "RL"}
            };

            // Drops the first and last character of the group list, so a value such as "(3,5)"
            // becomes "3,5" for the SQL IN clause. A list shorter than two characters makes
            // Substring throw.
            string objectIDs = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
            string partnerIDs = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
            string operTypes = "2,34,26,27";
            string registerFirm = RegistrationFirm();
            // The ID is selected as text so that it can be appended to the UPDATE conditions
            // later; the cast expression is chosen by database type.
            string sqlUpdateID = "CAST(operations.ID AS CHAR(10))";
            
            if (GlobalData.WHPro.dbApp.DatabaseType == Database.DatabaseTypes.Sybase)
            {
                sqlUpdateID = "cstr(operations.ID)";
            }
            
            

            // Columns aliased from partners.Code (OperationType, DocumentDate, RowNumber) are
            // placeholders that the loop overwrites. Since the CSV has no headers, the order of
            // the columns in this SELECT is the order of the file's columns.
            string sql = "SELECT DISTINCT '" + registerFirm + "', partners.Code AS PartnerCode, partners.Code AS OperationType, users.Code AS AgentCode, operations.Acct AS DocumentNumber, partners.Code AS DocumentDate, goods.Code AS ProductCode, Round(Qtty,3) AS ProductQuantity, goods.Measure1 AS Measure, operations.PriceOut AS ProductSum, operations.PriceOut AS ProductPrice, Round(operations.PriceOut*operations.Qtty*operations.Discount/100,2) AS ProductDiscountSum, partners.Code AS RowNumber, operations.PartnerID, operations.GoodID, operations.OperType, operations.Discount, operations.Acct, [Date], " + sqlUpdateID + " AS ID "
            + " FROM operations, goods, partners, users"
            + " WHERE goods.[GroupID] IN (" + objectIDs + ")"
            + " AND operations.[OperType] IN (" + operTypes + ")"
            + " AND [Note] NOT LIKE 'Processed%'"
            + " AND partners.ID = operations.PartnerID"
            + " AND goods.ID = operations.GoodID"
            + " AND operations.OperatorID = users.ID"
            + " ORDER BY operations.Date ASC, operations.Acct";

            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(sql, "operations");
            if (ds.Tables[0].Rows.Count < 1) return;

            List<string> sqlWHArray = new List<string>();
            // Seed condition that starts the update list; each exported row then adds its own "ID
            // = n" condition.
            sqlWHArray.Add(" (operations.OperType = 0 And operations.Acct = 0) ");
            
            int currentAcct = 0;
            int currentPosition = 0;

            DataTable resultTable = ds.Tables[0].Clone();
            resultTable.Rows.Clear();
            for(int i=0;i<resultTable.Columns.Count;i++)
            {
                resultTable.Columns[i].ReadOnly = false;
            }
            for (int currentRow=0; currentRow < ds.Tables[0].Rows.Count; currentRow++)
            {

                DataRow row = ds.Tables[0].Rows[currentRow];

                // A change of Acct starts a new document: it is counted, and its first row index
                // is stored. Because currentAcct starts at 0, a first row whose Acct is 0 is not
                // counted as a new document.
                if (currentAcct != Convert.ToInt32(row["Acct"]))
                {
                    currentPosition = currentRow;
                    currentAcct = Convert.ToInt32(row["Acct"]);
                    despatchCount += 1;
                }

                // Fix Values
                row["DocumentDate"] = DateTime.Parse(row["Date"].ToString()).ToString("yyyyMMdd");
                row["OperationType"] = dictMovementCode[row["OperType"].ToString()];
                // Numbers the lines inside each document starting from 1. For example, rows 0 and
                // 1 with Acct 100 and row 2 with Acct 101 get 1, 2 and then 1.
                row["RowNumber"] = (currentRow + 1 - currentPosition).ToString();
                try
                {
                    // Pads numeric partner codes to ten digits, so 123 becomes "0000000123". A
                    // code that is not numeric is logged and replaced with ten zeros.
                    row["PartnerCode"] = Convert.ToInt64(row["PartnerCode"]).ToString("0000000000");
                }
                catch (Exception exp)
                {
                    Logger.RegisterMessage(this, exp.Message + "\r\n Wrong Code, Partner ID = " + row["PartnerID"].ToString());
                    row["PartnerCode"] = "0000000000";
                }
                string measure = row["Measure"].ToString();
                // Any measure name that contains "кашон", in any letter case, is exported as CT;
                // every other measure is exported as PZ.
                row["Measure"] = (measure.ToLower().Contains("кашон")) ? "CT" : "PZ";

                sql = "SELECT DISTINCT '" + registerFirm + "', partners.Code AS PartnerCode, partners.Code AS OperationType, users.Code AS AgentCode,"
                    + " operations.Acct AS DocumentNumber, partners.Code AS DocumentDate, goods.Code AS ProductCode, operations.Qtty AS ProductQuantity,"
                    + " goods.Measure1 AS Measure, operations.PriceOut AS ProductSum, operations.PriceOut AS ProductPrice, "
                    + "Round(operations.PriceOut*operations.Qtty*operations.Discount/100,2) AS ProductDiscountSum, "
                    + "partners.Code AS RowNumber, operations.PartnerID, operations.GoodID, operations.OperType, operations.Discount, operations.Acct,"
                    + " [Date], " + sqlUpdateID + " AS ID "
                    + " FROM operations, goods, partners, users"
                    + " WHERE goods.[GroupID] IN (" + objectIDs + ")"
                    + " AND operations.[OperType] IN (" + operTypes + ")"
                    + " AND [Note] NOT LIKE 'Processed%'"
                    + " AND partners.ID = operations.PartnerID"
                    + " AND goods.ID = operations.GoodID"
                    + " AND operations.OperatorID = users.ID"
                    + " ORDER BY operations.Date ASC, operations.Acct";


                DataSet dsRow = GlobalData.WHPro.dbApp.ExecuteDataset(sql, "operations");

                for (int i = 0; i < dsRow.Tables[0].Columns.Count; i++)
                {
                    dsRow.Tables[0].Columns[i].ReadOnly = false;
                }
                // The row is queued for marking before any expansion, so a promo row is marked
                // once even if it produces several CSV lines.
                sqlWHArray.Add(" ID = " + row["ID"].ToString());
                if (row["ProductCode"].ToString().ToUpper().Contains("PROMO"))
                {
                    // The promo's composition is found through the first type 21 operation of the
                    // good; its Acct, or 0 if there is none, selects the type 20 lines whose goods
                    // make up the promo.
                    sql = "SELECT TOP 1 Acct FROM Operations WHERE OperType = 21 AND GoodID = " + row["GoodID"];
                    object result = GlobalData.WHPro.dbApp.ExecuteScalar(sql);
                    long acct = (result == null) ? 0 : Convert.ToInt64(result);
                    sql = "SELECT goods.Code AS ProductCode, Round(operations.Qtty,3) AS ProductQuantity, goods.Measure1 AS Measure, goods.PriceOut2 AS PriceOut FROM goods, operations WHERE goods.ID = operations.GoodID AND OperType = 20 AND Acct = " + acct;
                    DataTable budget = GlobalData.WHPro.dbApp.ExecuteDataset(sql, "operations").Tables[0];
                    for (int i = 0; i < budget.Columns.Count; i++)
                    {
                        budget.Columns[i].ReadOnly = false;
                    }
                   
                    foreach (var rowItem in budget.Rows)
                    {

                        DataRow newRow = resultTable.NewRow();
                        newRow.ItemArray = row.ItemArray;
                        newRow["ProductCode"] = ((DataRow)rowItem)["ProductCode"];
                        newRow["Measure"] = (((DataRow)rowItem)["Measure"].ToString().ToLower().Contains("кашон")) ? "CT" : "PZ";
                        // Component quantity is the promo quantity multiplied by the component's
                        // quantity, rounded to 3 places, so 2 promos with 3 items each give 6.
                        // Prices and discounts are set to zero.
                        newRow["ProductQuantity"] = Math.Round(Convert.ToDouble(row["ProductQuantity"]) * Convert.ToDouble(((DataRow)rowItem)["ProductQuantity"]), 3);
                        newRow["ProductSum"] = 0;
                        newRow["ProductPrice"] = 0;
                        newRow["ProductDiscountSum"] = 0;
                        
                        resultTable.Rows.Add(newRow);
                    }
                }
                else
                {
                    DataRow newRow = resultTable.NewRow();
                    // Non-promo rows are copied unchanged into the result table, which was cloned
                    // from the query schema and made writable.
                    newRow.ItemArray = row.ItemArray;
                    resultTable.Rows.Add(newRow);
                }


            }
            
            DataView dv = new DataView(resultTable);
            // dv.Table is resultTable itself, so these removals change the table that is then
            // written; what remains is the CSV column set.
            dv.Table.Columns.Remove("PartnerID");
            dv.Table.Columns.Remove("GoodID");
            dv.Table.Columns.Remove("OperType");
            dv.Table.Columns.Remove("Acct");
            dv.Table.Columns.Remove("Date");
            dv.Table.Columns.Remove("ID");
            dv.Table.Columns.Remove("Discount");
           
            ds.Tables.Remove(ds.Tables[0]);
            ds.Tables.Add(dv.Table);


            WriteOperations(ds);
            // Marking happens only after WriteOperations returns, so if writing the file throws,
            // the rows stay unmarked and are exported again on the next run.
            if (GlobalData.WHPro.config.DatabaseType == TDBAccessType.Sybase)
            {
                for (int ctr = 0; ctr < sqlWHArray.Count; ctr++)
                {
                    if (sqlWHArray[ctr] != "") GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = CONCAT('Processed ', operations.Note) WHERE " + sqlWHArray[ctr]);
                }
            }
            else
            {
                for (int ctr = 0; ctr < sqlWHArray.Count; ctr++)
                {
                    if (sqlWHArray[ctr] != "") GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = 'Processed ' + [Note] WHERE " + sqlWHArray[ctr]);
                }
            }
        }

        /// <summary>
        /// Writes a stock snapshot to stock.csv with one row per good and warehouse, limited to the
        /// configured goods groups. The ReportDate placeholder is filled with today's date as
        /// yyyyMMdd, and measures are mapped to CT or PZ as in SelectOperations.
        /// </summary>
        private void SelectGoods()
        {
            string objectIDs = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
            string registerFirm = RegistrationFirm();
            Database database = GlobalData.WHPro.dbApp;

            DataSet ds = database.ExecuteDataset("SELECT DISTINCT goods.Code AS ReportDate, '" + registerFirm + "', goods.Code, '001', objects.Code, store.Qtty, goods.Measure1 FROM goods, store, objects WHERE goods.ID = store.GoodID AND store.ObjectID = objects.ID AND goods.GroupID IN (" + objectIDs + ")", "store");
            if (ds.Tables[0].Rows.Count < 1) return;

            for (int ctr = 0; ctr < ds.Tables[0].Rows.Count; ctr++)
            {
                DataRow row = ds.Tables[0].Rows[ctr];
                row["ReportDate"] = DateTime.Now.ToString("yyyyMMdd");
                string measure = row["Measure1"].ToString();
                row["Measure1"] = (measure.ToLower().Contains("кашон")) ? "CT" : "PZ";
            }
            WriteGoods(ds);
        }

        /// <summary>
        /// Exports partners from the configured partner groups to indirect_customer.csv. Several
        /// columns are aliases of City that serve as placeholders: they are cleared, then filled
        /// from the parsed City text, the region dictionary and the partner's first operation. Info
        /// is always "V".
        /// </summary>
        private void SelectCustomers()
        {
            string partnerGroupIDs = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
            string registerFirm = RegistrationFirm();
            Database database = GlobalData.WHPro.dbApp;
            
            DataSet ds = database.ExecuteDataset("SELECT DISTINCT '" + registerFirm + "', Code, Bulstat, Company, Address, City AS ZIPCode, City, City AS Region, City AS StartDate, CardNumber AS ClassCode, City AS ClientStatus, City AS ClientState, City AS Info"
                + " FROM partners" 
                + " WHERE GroupID IN (" + partnerGroupIDs + ")", "partners");
            if (ds.Tables[0].Rows.Count < 1) return;
            
            for (int ctr = 0; ctr < ds.Tables[0].Rows.Count; ctr++)
            {
                DataRow row = ds.Tables[0].Rows[ctr];
                // The raw code is saved before padding because the StartDate query matches
                // partners.Code as stored, not the padded form.
                string partnerCode = row["Code"].ToString();

                string[] arrCity = row["City"].ToString().Split(',');

                row["ZIPCode"] = "";
                row["Region"] = "";
                row["StartDate"] = "";
                row["ClientStatus"] = "";
                row["ClientState"] = "";
                row["Info"] = "V";

                try
                {

                    row["Code"] = Convert.ToInt64(row["Code"]).ToString("0000000000");
                }
                catch (Exception exp)
                {
                    Logger.RegisterMessage(this, exp.Message + "\r\n Wrong Code, Partner ID = " + row["Company"].ToString());
                    row["Code"] = "0000000000";
                }


                // City text is split on commas. One part gives the city and a region lookup. Two
                // parts give the city and ZIP. Three parts give the city, a region looked up from
                // the second part, and ZIP from the third. For example, "пловдив, 4000" gives City
                // "пловдив", ZIP "4000" and Region "16". With four or more parts, City stays
                // unsplit and Region and ZIP stay empty.
                switch (arrCity.Length)
                {
                    case 1:

                        row["City"] = arrCity[0].Trim();
                        // The out argument reuses the array slot, which is safe only because
                        // arrCity is not read again after the lookup.
                        if (Regions.TryGetValue(arrCity[0].Trim().ToLower(), out arrCity[0]))
                        {
                            row["Region"] = arrCity[0];
                        }
                        break;
                    case 2:

                        row["City"] = arrCity[0].Trim();
                        row["ZIPCode"] = arrCity[1].Trim();
                        if (Regions.TryGetValue(arrCity[0].Trim().ToLower(), out arrCity[0]))
                        {
                            row["Region"] = arrCity[0];
                        }
                        break;
                    case 3:
                        row["City"] = arrCity[0].Trim();
                        row["ZIPCode"] = arrCity[2].Trim();
                        if (Regions.TryGetValue(arrCity[1].Trim().ToLower(), out arrCity[1]))
                        {
                            row["Region"] = arrCity[1];
                        }
                        break;
                }

                object result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 Date FROM operations, partners WHERE partners.ID = operations.PartnerID AND partners.Code = ? ORDER BY operations.Date ASC", new object[1] { partnerCode });
                // StartDate is the date of the partner's earliest operation in yyyyMMdd form, or
                // today's date if the partner has none.
                row["StartDate"] = (result == null) ? DateTime.Now.ToString("yyyyMMdd") : DateTime.Parse(result.ToString()).ToString("yyyyMMdd");


            }
            WriteCustomers(ds);
         }

        /// <summary>
        /// Exports warehouses that are not deleted and have a non-blank code as objects.xls. Unlike
        /// the CSV exports, no archive copy is made.
        /// </summary>
        private void SelectObjects()
        {
            string registerFirm = RegistrationFirm();
            Database database = GlobalData.WHPro.dbApp;

            DataSet ds = database.ExecuteDataset("SELECT DISTINCT '" + registerFirm + "' AS [Distributor code], Code AS [Warehouse code], Name AS [Warehouse description] FROM objects WHERE Deleted = 0  AND Code NOT IN('',' ')", "objects");
            if (ds.Tables[0].Rows.Count < 1) return;

            WriteObjects(ds);
        }

        /// <summary>
        /// Exporter.Export takes a DataGrid, so the table is wrapped in one that is never shown.
        /// </summary>
        private void WriteObjects(DataSet ds)
        {
            DataGrid dg = new DataGrid() { DataSource = ds.Tables[0] };
            Exporter.Export(dg, Path.Combine(folderToWrite, "objects.xls"));
        }

        /// <summary>
        /// Exports users with UserLevel 0 that are not deleted and have a non-blank code as
        /// agents.xls, with no archive copy.
        /// </summary>
        private void SelectAgents()
        {
            string registerFirm = RegistrationFirm();
            Database database = GlobalData.WHPro.dbApp;

            DataSet ds = database.ExecuteDataset("SELECT DISTINCT '" + registerFirm + "' AS [Distributor code], Code AS Salesman, Name FROM users WHERE Deleted = 0 AND UserLevel = 0 AND Code NOT IN('',' ')", "users");
            if (ds.Tables[0].Rows.Count < 1) return;

            WriteAgents(ds);
        }

        private void WriteAgents(DataSet ds)
        {
            DataGrid dg = new DataGrid() { DataSource = ds.Tables[0] };
            Exporter.Export(dg, Path.Combine(folderToWrite, "agents.xls"));
        }

        #endregion

        #region Методи за превръщане от varchar към необходимия тип данни
        /// <summary>
        /// Returns the partner's value in the configured PartnerIDField column. The query reads
        /// Rows[0] without checking, so an unknown ID throws.
        /// </summary>
        private string GetCustomerCode(string ID)
        {
           
                DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + PartnerIDField.ToString() + " AS IDField FROM partners WHERE ID = " + ID, "partners");            
                return ds.Tables[0].Rows[0]["IDField"].ToString();
            
        }

        /// <summary>
        /// Returns the warehouse code for an ID; like GetCustomerCode, an unknown ID throws on
        /// Rows[0].
        /// </summary>
        private string GetObjectCode(string ID)
        {
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS IDField FROM objects WHERE ID = " + ID, "objects");
            return ds.Tables[0].Rows[0]["IDField"].ToString();
        }

        private string GetGoodCode(string ID)
        {
            DataSet ds =  GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodsIDField.ToString() + " AS Code FROM goods WHERE ID = " + ID, "goods");            
            return ds.Tables[0].Rows[0]["Code"].ToString();
            
        }

        /// <summary>
        /// Returns the operation quantity divided by the good's Ratio, rounded to 2 places, so a
        /// Qtty of 24 with a Ratio of 12 gives "2". When the ratio is 0, the join returns no row,
        /// or the query fails, it falls back to the raw quantity rounded to 2 places.
        /// </summary>
        private string GetGoodQtty(string ID)
        {
            DataSet ds;
            try
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Round(a.Qtty/b.Ratio,2) AS Quantity FROM goods b, operations a WHERE b.Ratio<>0 AND " +
                        "a.GoodID = b.ID AND a.ID = " + ID, "operations");
                if(ds.Tables[0].Rows.Count < 1)
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Round(a.Qtty,2) AS Quantity FROM operations a WHERE a.ID = " + ID, "operations");
            }
            catch (Exception)
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Round(a.Qtty,2) AS Quantity FROM operations a WHERE a.ID = " + ID, "operations");
            }
            return ds.Tables[0].Rows[0]["Quantity"].ToString();
        }
        #endregion

        #region Записване във файл

        /// <summary>
        /// Writes the operations table to sell-out.csv without headers, then copies it to
        /// ARCHIVE\OUT under a yyyy_MM_dd_HHmmss prefix. File.Copy does not overwrite, so a second
        /// copy with the same name in the same second would throw.
        /// </summary>
        private void WriteOperations(DataSet ds)
        {

            string fileName = Path.Combine(folderToWrite, "sell-out.csv");

            using (CsvWriter writer = new CsvWriter())
            {
                writer.DoNotWriteHeaders = true;
                writer.WriteCsv(ds.Tables[0], fileName);

                File.Copy(fileName, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + Path.GetFileName(fileName));
            }  
        }

        /// <summary>
        /// Same write-and-archive steps as WriteOperations, for stock.csv.
        /// </summary>
        private void WriteGoods(DataSet ds)
        {
            string fileName = Path.Combine(folderToWrite, "stock.csv");

            using (CsvWriter writer = new CsvWriter())
            {
                writer.DoNotWriteHeaders = true;
                writer.WriteCsv(ds.Tables[0], fileName);

                File.Copy(fileName, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + Path.GetFileName(fileName));
            } 
        }

        /// <summary>
        /// Same write-and-archive steps as WriteOperations, for indirect_customer.csv.
        /// </summary>
        private void WriteCustomers(DataSet ds)
        {
            string fileName = Path.Combine(folderToWrite, "indirect_customer.csv");

            using (CsvWriter writer = new CsvWriter())
            {
                writer.DoNotWriteHeaders = true;
                writer.WriteCsv(ds.Tables[0], fileName);

                File.Copy(fileName, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT\\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + Path.GetFileName(fileName));
            } 
        }
     
        #region Записване на XML XDocument

        /// <summary>
        /// Writes obj as one element and each of its public fields as a child element named after
        /// the field. Values go through WriteRaw, so they are written exactly as their ToString
        /// text with no escaping, and a null field becomes an empty element.
        /// </summary>
        void WriteXmlObj(string nodeName, XmlWriter _xmlWriter, object obj)
        {
            _xmlWriter.WriteStartElement(nodeName);


            for (int i = 0; i < obj.GetType().GetFields().Length; i++)
            {
                FieldInfo field = obj.GetType().GetFields()[i];
                _xmlWriter.WriteRaw("<" + field.Name + ">");


                _xmlWriter.WriteRaw(field.GetValue(obj) == null ? "" : field.GetValue(obj).ToString());

                _xmlWriter.WriteRaw("</" + field.Name + ">");
            }


            _xmlWriter.WriteEndElement();
            _xmlWriter.Flush();

        }
        #endregion
        /// <summary>
        /// Returns the good's value in the configured GoodsIDField column. It returns "" when no
        /// row matches or the value is DBNull, and it assumes the column holds text because of the
        /// direct string cast.
        /// </summary>
        private string GetIDFieldValue(long goodID)
        {
            string result = "";
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodsIDField.ToString() + " FROM goods WHERE goods.ID =" + goodID, "goods");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0][GoodsIDField.ToString()].GetType() == typeof(DBNull)) return "";
                result = (string)ds.Tables[0].Rows[0][GoodsIDField.ToString()];
            }
            return result;
        }
        #endregion

        #region Четене от файл
         
        /// <summary>
        /// For each XML file in the watch folder, parses the children of the root element into
        /// order and detail lists and creates the orders. Afterwards it zips the whole IN folder
        /// into the archive and deletes its files, including any that are not XML.
        /// </summary>
        private void GetDataFromERP()
        {
            GlobalData.WHProInit(true);
            foreach (string workingFile in Directory.GetFiles(folderToWatch, "*.xml"))
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.Load(workingFile);
                // Clearing both lists per file means a file with no ORDER elements creates
                // nothing, and orders from earlier files are not processed again.
                orders = null; ordersDetails = null;
                foreach (XmlNode node in xmlDoc.DocumentElement.ChildNodes) ParseNode(node);
                if (orders != null) ProcessOrders();
            }
            MakeArchive("IN", true);

            ServerActiveState = ServerActiveState.Working;
            ServerMessage += string.Format("\r\nПоръчки {0}", ordersCount);
        }

        /// <summary>
        /// Only ORDER and DETAIL children are used; any other element name is ignored.
        /// </summary>
        private void ParseNode(XmlNode node)
        {
            switch (node.Name)
            {
                case ("ORDER"):
                    ParseOrderNode(node);
                    break;
                case ("DETAIL"):
                    ParseDetailNode(node);
                    break;
            }
        }

        /// <summary>
        /// Copies the known child elements into a new header record; unknown children are ignored.
        /// DELLOC goes to CompanyCode and ACTGRINUM goes to DepotID, which is later used to find
        /// the warehouse.
        /// </summary>
        private void ParseOrderNode(XmlNode node)
        {
            if (orders == null) orders = new List<OrderHeaderRecord>();
            OrderHeaderRecord order = new OrderHeaderRecord();

            foreach (XmlNode xmlNode in node.ChildNodes)
                switch (xmlNode.Name)
                {
                    case ("TRANUM"):
                        order.ID = xmlNode.InnerText;
                        break;
                    case ("TRANUMSUF"):
                        order.SubID = xmlNode.InnerText;
                        break;
                    case ("DELLOC"):
                        order.CompanyCode = xmlNode.InnerText;
                        break;
                    case ("DELDAT"):
                        order.DeliveryDate = xmlNode.InnerText;
                        break;
                    case ("ACTGRINUM"):
                        order.DepotID = xmlNode.InnerText;
                        break;
                    case ("WS_OUTLET_NUMBER"):
                        order.CustomerID = xmlNode.InnerText;
                        break;
                }

            orders.Add(order);
        }

        /// <summary>
        /// Copies the known child elements into a new detail record. UNI and SUU become the first
        /// and second measure quantities, and WS_ART_NUM is the article code later used to find the
        /// good.
        /// </summary>
        private void ParseDetailNode(XmlNode node)
        {
            if (ordersDetails == null) ordersDetails = new List<OrderDetailRecord>();
            OrderDetailRecord orderDetailRecord = new OrderDetailRecord();

            foreach (XmlNode xmlNode in node.ChildNodes)
                switch (xmlNode.Name)
                {
                    case ("TRANUM"):
                        orderDetailRecord.OrderID = xmlNode.InnerText;
                        break;
                    case ("TRANUMSUF"):
                        orderDetailRecord.SubID = xmlNode.InnerText;
                        break;
                    case ("UNI"):
                        orderDetailRecord.FirstMeasureQtty = xmlNode.InnerText;
                        break;
                    case ("SUU"):
                        orderDetailRecord.SecondMeasureQtty = xmlNode.InnerText;
                        break;
                    case ("FREE_CASE"):
                        orderDetailRecord.FreeCaseQtty = xmlNode.InnerText;
                        break;
                    case ("CCHBC_ARTNUM"):
                        orderDetailRecord.HostArticulNumber = xmlNode.InnerText;
                        break;
                    case ("WS_ART_NUM"):
                        orderDetailRecord.CustomerArticulNumber = xmlNode.InnerText;
                        break;
                }

            ordersDetails.Add(orderDetailRecord);

        }

        /// <summary>
        /// Turns each parsed order into a saved order operation. An order is skipped when it
        /// already exists, its partner is not found, or its warehouse is not found. ordersCount
        /// counts every order read, including skipped ones.
        /// </summary>
        private void ProcessOrders()
        {
            foreach (var order in orders)
            {
                ordersCount += 1;

                // Duplicate detection relies on the note text "Electronic Order <ID>" that is set
                // on DocNote further down; changing either text breaks the check.
                if (OrderExist(order.ID)) continue;
                matchString = order.ID;

                // Details are matched by OrderID only; TRANUMSUF is not compared.
                List<OrderDetailRecord> openOrdersDetails = ordersDetails.FindAll(CurrentOrderDetailsMatch); 
                if (GlobalData.WHPro.partners.Find((long)GetPartnerID(order.CustomerID)) != INomenclature.SearchResultsType.Found) continue;

                if (GlobalData.WHPro.objects.Find(order.DepotID) != INomenclature.SearchResultsType.Found) continue;

                Operation = new OrderOperation(GlobalData.WHPro);
                
                Operation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);

                // DeliveryDate is parsed with the current culture's rules, and text that cannot be
                // parsed throws out of the whole pass.
                Operation.baseOperation.DocDate = DateTime.Parse(order.DeliveryDate);
                Operation.baseOperation.DocNote = "Electronic Order " + order.ID;

                int goodID;
                foreach (OrderDetailRecord orderDetailsRecord in openOrdersDetails)
                {
                    goodID = GetGoodID(orderDetailsRecord.CustomerArticulNumber);
                    GlobalData.WHPro.goods.Find(goodID);
                    if (GlobalData.WHPro.goods.Good.Ratio > 0)
                    {
                        Operation.AddByID(goodID, Convert.ToDouble(orderDetailsRecord.FirstMeasureQtty) * GoodRatio(goodID) + Convert.ToDouble(orderDetailsRecord.SecondMeasureQtty));
                    }
                    else
                    {
                        Operation.AddByID(goodID, Convert.ToDouble(orderDetailsRecord.FirstMeasureQtty) * 1 + Convert.ToDouble(orderDetailsRecord.SecondMeasureQtty));
                    }
                }

                // A successful save moves on to the next order. A failed save is logged with the
                // name of the invalid column when the operation reports one.
                if (Operation.Save()) continue;

                if (Operation.InvalidData != null)
                    Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings") + " " + Operation.InvalidData.Value.ColumnName);
            }
        }

        /// <summary>
        /// Rows[0] is read without checking and unboxed straight to double, so the Ratio column has
        /// to come back as a double.
        /// </summary>
        private double GoodRatio(int goodID)
        {
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Ratio FROM goods WHERE ID = " + goodID, "goods");
            return (double)ds.Tables[0].Rows[0]["Ratio"];
        }

        /// <summary>
        /// An order counts as existing when any type 19 operation has the note "Electronic Order
        /// &lt;id&gt;".
        /// </summary>
        private bool OrderExist(string id)
        {
            object result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note = ?", new object[1] { "Electronic Order " + id });
            return (result != null);
        }

        private bool CurrentOrderDetailsMatch(OrderDetailRecord orderDetailRecord)
        {
            return orderDetailRecord.OrderID == matchString;
        }

        /// <summary>
        /// Finds the good whose GoodsIDField value equals the given code. It returns 0 for a DBNull
        /// ID, and stays at 1 when the scalar comes back null.
        /// </summary>
        private int GetGoodID(string skuLinkId)
        { 
            int result = 1;
          
                object value = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 goods.ID as ID FROM goods WHERE " + GoodsIDField.ToString() + " = ?", new object[1] { skuLinkId });
                if (value != null)
                {
                    if (value.GetType() == typeof(DBNull)) return 0;
                    result = Convert.ToInt32(value);
                }
            
            return result;
        }

        /// <summary>
        /// Finds the partner whose PartnerIDField value equals the given code. It returns 0 when
        /// the scalar is null or DBNull, and that 0 is what ProcessOrders passes to the partner
        /// lookup.
        /// </summary>
        private int GetPartnerID(string parameter)
        {
            int result = 0;

                object value = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE " + PartnerIDField.ToString() + " = ?", new object[1] { parameter });
                if (value != null)
                {
                    if (value.GetType() == typeof(DBNull)) return 0;
                    result = Convert.ToInt32(value);
                }
            
            return result;
        }

        #endregion

        #region Помощни методи
    
        /// <summary>
        /// Returns the code of the registration row with IsDefault = -1. It returns "-1" when there
        /// is no such row or its code is empty. The result is placed as a quoted literal in the
        /// first column of every export.
        /// </summary>
        private string RegistrationFirm()
        {
            DataSet dataSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID AS Wanted, Code FROM registration WHERE IsDefault = -1", "registration");
            if (dataSet.Tables[0].Rows.Count > 0)
            {
                if (string.IsNullOrEmpty(dataSet.Tables[0].Rows[0]["Code"].ToString())) return "-1";
                return dataSet.Tables[0].Rows[0]["Code"].ToString();
            }
            return "-1";
        }
#endregion

        /// <summary>
        /// The server's display name is the constant type name, not ServerName.
        /// </summary>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }
    }
}

/*
 * Moves data between the local warehouse database reached through GlobalData.WHPro and an ERP
 * system by exchanging files in a shared folder. On the send side it reads goods, partners and not
 * yet processed operations, writes each set as an XML file into the OUT folder and copies that
 * file into ARCHIVE\OUT. On the get side it reads every XML file in the IN folder, parses ORDER
 * and DETAIL nodes into header and detail records, and saves each new order as an OrderOperation.
 * Two WinForms timers drive the two sides, the shared deviceBusy flag keeps their ticks from
 * overlapping, and a one-second watchdog timer stops the server once both timers mark themselves
 * done through their Tag. StartWorking must run first, because it builds the folder paths,
 * initialises the database and creates the three timers that StopWorking and ThreadTimerTick later
 * use; SFTP and ZIP helpers fetch and upload remote files and archive the inbox.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Data;
using System.Linq;
using System.Text;
using System.Xml;
using System.Windows.Forms;
using System.IO;
using System.Security.Cryptography;
using SharpSsh;
using Zip = Ionic.Zip;
using JalreTia;
using Telbebex.Data;
using Telbebex.Common;
using JalreTia.Operations;
using JalreTia.Managers;

namespace ImportExportERPHellenic
{
    /// <summary>
    /// Server that runs inside the DeviceServer framework and is driven only by its own timers; all
    /// work happens on the UI thread, so the Application.DoEvents calls in long loops can let other
    /// timer ticks run in the middle of an exchange.
    /// </summary>
    public class ImportExportERPHellenic : DeviceServer
    {

        /// <summary>
        /// Set to UTF-8 in the constructor; used as the encoding of every XML file written and for
        /// the text-to-bytes step in CompareMD5.
        /// </summary>
        private System.Text.Encoding defaultEncoding;
        /// <summary>
        /// Display name returned by ToString.
        /// </summary>
        public const String SERVER_TYPE_NAME = "Import/Export ERP Hellenic";
        public const String COMPANY_CODE = "BG10";
        /// <summary>
        /// One ENTRY of the PRODUCTS file; WriteXmlObj writes every public field as a child element
        /// named after it, and SelectGoods fills only WS_ART_NUM and WS_ART_NAME, so all other
        /// fields are written as empty elements.
        /// </summary>
        private struct ArticleRecord 
        {
            public String WS_ART_NUM;
            public String WS_ART_NAME;
            public String DESCRIPTION;
            public String REMARKS;
            public String AUXILIARY_KEY;
            public String PLANT_CODE;
            public String ORIGIN;
            public String COMBINATION;
            public String PURCHASE_ACCOUNT_G;
            public String SALES_ACCOUNT_G;
            public String PURCHASE_ACCOUNT_A;
            public String SALES_ACCOUNT_A;
            public String UNIT_QTY_A_CODE;
            public String UNIT_QTY_A_DESC;
            public String UNIT_QTY_A_TARIC;
            public String UNIT_QTY_B_CODE;
            public String UNIT_QTY_B_DESC;
            public String UNIT_QTY_B_TARIC;
            public String QTY_RELATIONSHIP;
            public String DIV_QTY_RELATIONSHIP;
            public String QTY_PACK_A;
            public String QTY_PACK_B;
            public String QTY_A_WEIGHT;
            public String QTY_B_WEIGHT;
            public String LAST_TARIC;
            public String MAX_DISCOUNT_PERC;
            public String ACCOUNT_CHR_CODE;
            public String ACCOUNT_CHR_DESC;
            public String PROPOSED_INV_VAL;
            public String WEIGTH_PER_UNIT;
        };
        private struct CustomerRecord 
        {
            public String WS_OUTLET_NUMBER;
            public String SDO_NAME;
            public String SDO_VAT_NUMBER;
            public String SDO_TAX_OFFICE;
            public String SDO_CONTACT_PERSON;
            public String SDO_MESSAGE;
            public String SDO_ADDRESS1;
            public String SDO_ADDRESS2;
            public String SDO_POSTCODE;
            public String SDO_CITY;
            public String SDO_DEL_ADDRESS1;
            public String SDO_DEL_ADDRESS2;
            public String SDO_DEL_POSTCODE;
            public String SDO_DEL_CITY;
            public String SDO_PHONE1;
            public String SDO_PHONE2;
            public String SDO_FAX;
            public String SDO_MARKET_TYPE;
            public String SDO_GROUP_MARKET_TYPE;
            public String SDO_COUNTRY;
            public String SDO_CURRENCY;
            public String SDO_DEL_TYPE;
            public String SDO_FPA;
            public String SDO_PUBLICSERVICE;
            public String SDO_PERMISSION;
            public String SDO_SUPPRESION_CODE;
            public String SDO_EMAIL;
            public String SDO_TRADE_CHANNEL;
            public String ACCOUNT;
            public String PROFESSION_CODE;
            public String PROFESSION_DESC;
            public String LAST_CHARGE;
            public String STATISTIC_CODE;
            public String OTHER_COSTUMER;
            public String TARIC_CODE;
            public String MYF_PROFESSION;
            public String AUXILIARY_KEY;
        };
        /// <summary>
        /// One DETAIL line of an incoming order, filled by ParseDetailNode; OrderID holds TRANUM
        /// and is what links the line to its header's ID, and the quantities stay text until
        /// ProcessOrders converts them.
        /// </summary>
        private struct OrderDetailRecord 
        {
            public String OrderID;
            public String SubID;
            public String FirstMeasureQtty;
            public String SecondMeasureQtty;
            public String FreeCaseQtty;
            public String HostArticulNumber;
            public String CustomerArticulNumber;
        };
        /// <summary>
        /// One ENTRY of the SALES file built by SelectOperations per operation row; the three date
        /// fields use the day/month/two-digit-year form, and several fields are always written
        /// empty.
        /// </summary>
        private struct OrderFeedBack {
            public String WS_OUTLET;
            public String DOCUMENT_NUMBER;
            public String DOCUMENT_SEQUENCE;
            public String DOCUMENT_TYPE;
            public String MOVEMENT_CODE;
            public String MOV_DESC;
            public String TRANSACTION_DATE;
            public String EXTRACTION_DATE;
            public String DELIVERY_DATE;
            public String WS_TRA_NUM;
            public String QUANTITY; 
            public String VALUE;
            public String FREE_CASE;
            public String ORDER_NUMBER;
            public String FLAG;
        };

        /// <summary>
        /// One ORDER header of an incoming file, filled by ParseOrderNode; ProcessOrders uses ID,
        /// CustomerID, DepotID and DeliveryDate, while SubID and CompanyCode are only stored.
        /// </summary>
        private struct OrderHeaderRecord 
        {
            public String ID;
            public String SubID;
            public String CompanyCode;
            public String DepotID;
            public String DeliveryDate;
            public String CustomerID;
        };
        
        private String _Customers;
        private String _POAs;
        private String _Orders;

        //for compare objects
        String matchString;
        double matchValue;
        /// <summary>
        /// Rebuilt by SelectCustomers on each send; left as before when the partner query returns
        /// no rows, because the method returns before replacing it.
        /// </summary>
        List<CustomerRecord> customers;
        /// <summary>
        /// Set to null before each incoming file and created by ParseOrderNode on the first ORDER
        /// node, so null means the file had no headers and ProcessOrders does nothing for it.
        /// </summary>
        List<OrderHeaderRecord> orders;
        /// <summary>
        /// Detail lines of the current incoming file only; GetDataFromERP replaces the list before
        /// each file is parsed.
        /// </summary>
        List<OrderDetailRecord> ordersDetails;
        /// <summary>
        /// Sales entries of the current send, created only when the operations query returns rows.
        /// </summary>
        List<OrderFeedBack> orderFeedBackList;
        List<ArticleRecord> articles;
        /// <summary>
        /// Holds only the name of the incoming file being processed; GetDataFromERP replaces it for
        /// each file.
        /// </summary>
        List<String> filesList;

        //JalreTia.Operations
        OrderOperation Operation;

        //Shared
        string folderToWrite, folderToWatch;
        String sequenceNumber;
        private List<Client> actualClients;
        /// <summary>
        /// Timer.Tag is used as a bool: false while this side still has work to do, true once it
        /// has run for the last time or was never started; ThreadTimerTick reads it.
        /// </summary>
        Timer SendDataTimer;
        Timer GetDataTimer;
        private Timer ThreadTimer;
        /// <summary>
        /// Set while a send or get run is in progress so that a tick of the other timer, which can
        /// fire during DoEvents calls, returns at once instead of starting a second run.
        /// </summary>
        private bool deviceBusy;
        /// <summary>
        /// Name of the archive folder under GlobalExchangeFolder; ARCHIVE\IN and ARCHIVE\OUT must
        /// exist before any XML file is written or the inbox is zipped.
        /// </summary>
        string ArchiveDirectory = "ARCHIVE";
        /// <summary>
        /// Created on the first CheckSFTP call and kept for later calls; StopWorking closes the
        /// connection but keeps the object, so the next CheckSFTP reconnects it.
        /// </summary>
        SharpSsh.Sftp sshCp;
        /// <summary>
        /// True between the first save-progress event of a ZIP and its Saving_Completed event;
        /// WaitForZip polls it.
        /// </summary>
        bool zipIsWorking = false;
        /// <summary>
        /// Shared by the three Write methods, each of which creates it, writes one whole file and
        /// closes it before returning.
        /// </summary>
        XmlWriter xmlWriter;
        /// <summary>
        /// Always under the application working folder, whatever GlobalExchangeFolder is set to;
        /// StartWorking only makes sure it exists.
        /// </summary>
        string tempExchangeOutFolder;

        /// <summary>
        /// Running totals for the current session, reset in StartWorking; despatchCount counts
        /// written sales entries and ordersCount counts order headers read, including those skipped
        /// later.
        /// </summary>
        int ordersCount, invoicesCount, despatchCount, receivingCount;

        
        /// <summary>
        /// Fills the inherited underscore flags and the license, multi-device and interface
        /// settings; SupportedInterfaces lists only Interfaces.File.
        /// </summary>
        public ImportExportERPHellenic()
        {  
            this._AutoStart = true;
            this._BaudRate = false;
            this._Clients = true;
            this._DatabasePath = false;
            this._DataBits = false;
            this._Enabled = true;
            this._ExchangeFileIn = false;
            this._ExchangeFileOut = false;
            this._ExchangeFolderInbox = false;
            this._ExchangeFolderOutbox = false;
            this._Interface = true;
            this._IPAddress = false;
            this._IPPort = false;
            this._MACAddress = false;
            this._MultiDevice = true;
            this._Parity = false;
            this._Permission = false;
            this._PortNumber = false;
            this._Prefix = false;
            this._ServerId = true;
            this._ServerName = true;
            this._ServerType = true;
            this._Started = true;
            this._StartTime = false;
            this._StopBit = false;
            this._Suffix = false;
            this._SupportedInterfaces = false;
            this._TerminatorKey = false;
            this._UseEnter = false;
            this._UseExtraSymbols = false;
            this._UsePrefixes = false;
            this._UseSuffixes = false;
            this._UseTerminatorKey = false;
            this._UseDriver = false;
            this._ECRSerialNumber = false;
            this._Partner = false;
            this._Object = false;
            this._RecordId = false;
            this._StartTypeSendData = true;
            this._StartTypeGetData = true;
            this._TimeToGetData = true;
            this._TimeToSendData = true;
            this._SendDataInterval = true;
            this._GetDataInterval = true;
            this._GlobalExchangeFolder = true;
            this._FTPServerAddress = true;
            this._FTPServerPort = true;
            this._GoodsIDField = true;
            this._GoodsGroupList = true;
            this._PartnersGroupsList = true;
            this._OnlyTimeToGetData = true;
            this._OnlyTimeToSendData = true;
            this._AlternativeUnload = true;
            this._PartnerIDField = true;

            this.LicenseRequired = true;
            this.ExtendedLicenseRequired = true;
            this.MultiDevice = false;
            this.SupportedInterfaces = new List<Interfaces> { Interfaces.File };
            // UTF-8 is used for every XML file written by WriteOperations, WriteGoods and
            // WriteCustomers.
            defaultEncoding = System.Text.Encoding.GetEncoding("utf-8");
            // Stores the full assembly name string, which includes the version, culture and public
            // key token.
            this.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Start Work method  - Check is started, create the necessary directories, register debug output and start the timers
        /// </summary>
        public override void StartWorking()
        {
            // Cleared before anything else so that the counts appended to ServerMessage describe
            // only this session.
            ordersCount = invoicesCount = despatchCount = receivingCount = 0;

            base.StartWorking();
            try  
            {
                // A second call while already started does nothing apart from the garbage
                // collection at the end.
                if (!Started)
                {
                    // With folder exchange the configured folder is replaced by the Exchange
                    // folder under the application working folder; any other interface keeps the
                    // configured GlobalExchangeFolder.
                    if (Interface == Interfaces.FolderExchange)
                    {
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }
                    // OUT receives the generated XML files and IN is where incoming order files
                    // are read; both paths are built by plain concatenation with a backslash.
                    folderToWrite = GlobalExchangeFolder + "\\OUT";
                    folderToWatch = GlobalExchangeFolder + "\\IN";
                    tempExchangeOutFolder = GlobalData.AppWorkingFolder + "Exchange\\OUT";
                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);
                    if (!Directory.Exists(tempExchangeOutFolder)) Directory.CreateDirectory(tempExchangeOutFolder);
                    // The archive folders must exist here, because the Write methods copy into
                    // ARCHIVE\OUT with File.Copy, which throws if the folder is missing.
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT")) Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT");
                    if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN")) Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN");

                    // If the database cannot be initialised, the method returns before Started is
                    // set and before any timer exists, so the server stays stopped and StopWorking
                    // would do nothing.
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null) return;
                    Started = true;
                    // Watchdog that ticks once per second to log a heartbeat and to stop the
                    // server when both data timers are done.
                    ThreadTimer = new Timer() { Interval = 1000 };
                    ThreadTimer.Tick += new EventHandler(ThreadTimerTick);
                    ThreadTimer.Start();
                    InitializeConnection();
                    // The get timer is created before the send timer; with the WithServerStart
                    // start type both first fire after one second, and whichever finds deviceBusy
                    // set returns and tries again on its next tick.
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer(); 
                    Logger.RegisterMessage(this, "Started");     
                }
            }
            catch (Exception ex)
            {
                // Any failure during start-up is logged and the server is stopped; StopWorking
                // only acts when Started was already set.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Stop Work method - Check is stopped, close the SFTP connection and stop the timers
        /// </summary>
        public override void StopWorking()
        {
            try  
            {
                if (Started)
                {
                    // Started is cleared first, so later calls from a tick's catch block or from
                    // ThreadTimerTick find it false and return without touching the timers again.
                    Started = false;
                    deviceBusy = false;
                    base.StopWorking();
                    // Closes only a connected SFTP session; the Sftp object is kept for reuse by
                    // CheckSFTP.
                    if (sshCp != null && sshCp.Connected) sshCp.Close();                    
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    // The timers are discarded; StartWorking creates new ones, so stop and start
                    // can be repeated.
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

        /// <summary>
        /// Initialization method
        /// </summary>
        public override void Init()
        {
            base.Init();
        }
        
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        private void InitializeSendTimer()
        {
            // Cycle waits SendDataInterval minutes (15 gives 15 × 60000 = 900000 ms); every other
            // start type polls once a minute, which lets the exact-time types compare the clock at
            // minute resolution; Tag starts false.
            SendDataTimer = new Timer() { Interval = (StartTypeSendData == StartTypes.Cycle) ? SendDataInterval * 60000 : 60000, Tag = false };
            // WithServerStart overrides the interval so the single run happens one second after
            // start.
            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += new EventHandler(SendDataTimerTick);
            // A DoNotStart timer is never started and is marked done at once, so it cannot keep
            // the watchdog from stopping the server.
            if (StartTypeSendData != StartTypes.DoNotStart) SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        private void InitializeGetTimer()
        {
            // Same rules as InitializeSendTimer, using GetDataInterval and StartTypeGetData for
            // the incoming side.
            GetDataTimer = new Timer() { Interval = (StartTypeGetData == StartTypes.Cycle) ? GetDataInterval * 60000 : 60000, Tag = false };
            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += new EventHandler(GetDataTimerTick);
            if (StartTypeGetData != StartTypes.DoNotStart) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // While a run is in progress the tick returns without stopping the timer, so it
                // simply fires again one interval later.
                if (deviceBusy) return;
                deviceBusy = true;

                // The timer is stopped for the whole run so no further ticks queue up while work
                // is in progress, and each case decides whether to start it again.
                SendDataTimer.Stop();
                switch (StartTypeSendData)
                {
                    // Runs once and marks the side done without restarting the timer.
                    case StartTypes.WithServerStart:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Compares the current time with TimeToSendData as hours and minutes only, so
                    // with the one-minute polling interval the send happens in the matching minute
                    // each day, and the timer is always restarted.
                    case StartTypes.EveryDayAtExactTime:
                        if (System.DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Compares the full day, month, year, hour and minute; on a match the send
                    // runs once and the side is marked done, otherwise polling continues.
                    case StartTypes.ExactDateTime:
                        if (System.DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                    default:
                        break;
                }
                // Cleared only when the run ends normally; on an exception StopWorking clears it.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                // Any exception from a send run, including those from SelectGoods and
                // SelectCustomers, which have no handler of their own, stops the whole server.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }
        
        /// <summary>
        /// Mirror of SendDataTimerTick for the incoming side, calling GetDataFromERP and using
        /// TimeToGetData for the exact-time start types.
        /// </summary>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Returns while the send side is busy, leaving the timer running so the get run is
                // tried on the next tick.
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
                    // Runs when the current hour and minute equal those of TimeToGetData and then
                    // keeps polling every minute.
                    case StartTypes.EveryDayAtExactTime:
                        if (System.DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetDataFromERP();
                        GetDataTimer.Start();
                        break;
                    // One run at the exact date and minute, after which the get side is marked
                    // done.
                    case StartTypes.ExactDateTime:
                        if (System.DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }
                        else
                            GetDataTimer.Start();
                        break;
                    default:
                        break;
                }
                // Reached only after a normal run; the catch path relies on StopWorking to clear
                // the flag.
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
            // Because this timer ticks every second, the heartbeat message is logged about sixty
            // times during each of the minutes 0, 15 and 30 of every hour.
            if(System.DateTime.Now.Minute == 15 || 
               System.DateTime.Now.Minute == 30 || 
               System.DateTime.Now.Minute == 0)
                Logger.RegisterMessage(this, String.Format("{0} - Working", System.DateTime.Now));
            // The watchdog stops itself before checking, and either stops the server when both
            // sides are done or starts itself again.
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
        /// Waits for a running ZIP save to finish by polling zipIsWorking up to 1000 times with 10
        /// ms sleeps, about 10 seconds plus DoEvents time, and logs a TimeoutException if the flag
        /// never clears.
        /// </summary>
        private void WaitForZip()
        {
            for (int i = 0; i < 1000; i++)
            {
                System.Windows.Forms.Application.DoEvents();
                System.Threading.Thread.Sleep(10);
                // If no save-progress event ever set the flag, as when there was nothing to zip,
                // this returns on the first pass.
                if (!zipIsWorking) return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// Opens the file for reading while allowing other handles to read and write it, so a file
        /// still open elsewhere can be hashed.
        /// </summary>
        private static FileStream GetFileStream(string pathName)
        {
            return new FileStream(pathName, FileMode.Open,
                    FileAccess.Read, FileShare.ReadWrite);
        }

        /// <summary>
        /// Returns the MD5 of the file's raw bytes as decimal byte values separated by single
        /// spaces, so bytes 10 and 255 give "10 255".
        /// </summary>
        private string FormattedMD5(string filePath)
        {
            string md5_str = "";
            FileStream file = null;
            using (MD5 md5 = System.Security.Cryptography.MD5.Create())
            {
                file = GetFileStream(filePath);
                byte[] retVal = md5.ComputeHash(file);
                file.Close();
                foreach (byte b in retVal) md5_str = md5_str + b.ToString() + " ";
            }
            return md5_str.Trim();
        }

        /// <summary>
        /// Hashes the file's text after reading it with StreamReader and re-encoding it with
        /// defaultEncoding, not the raw bytes, and writes the byte values as decimal digits with no
        /// separator, so bytes 10 and 255 give "10255"; the expected string must be in this form,
        /// not the one FormattedMD5 returns.
        /// </summary>
        private bool CompareMD5(string filePath, string decimalStringMD5)
        {
            string md5_str = "";
            using (MD5 md5 = MD5.Create())
            {
                byte[] result1 = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
                foreach (byte item in result1)
                {
                    md5_str += item.ToString();
                }
            }
            return decimalStringMD5 == md5_str;
        }

        /// <summary>
        /// Rewrites the file in place with every bare line feed turned into CR LF, so "a\nb\r\nc"
        /// becomes "a\r\nb\r\nc"; existing CR LF pairs are left alone.
        /// </summary>
        private void AddCR(String filePath) 
        {
            char[] text;
            using (StreamReader reader = new StreamReader(filePath))
            {
                text = reader.ReadToEnd().ToCharArray();
                reader.Close();
            }
            List<char> chrs = new List<char>();
            for (int i = 0; i < text.Length; i++)
            {
                // The i == 0 test keeps a line feed at the very start from reading the character
                // before it, which would be index -1.
                if (text[i] == '\n' && (i == 0 || text[i - 1] != '\r')) chrs.Add('\r');
                chrs.Add(text[i]);
            }
            // The output is written with StreamWriter's default UTF-8 encoding, whatever encoding
            // the reader detected.
            using (TextWriter tw = new StreamWriter(filePath, false))
            {
                tw.Write(chrs.ToArray());
                tw.Flush();
                tw.Close();
            }          
        }

        /// <summary>
        /// Rewrites the file in place with every carriage return removed, including lone ones, so
        /// "a\r\nb" becomes "a\nb".
        /// </summary>
        private void RemoveCR(String filePath)
        {
            char[] text;
            using (StreamReader reader = new StreamReader(filePath))
            {
                text = reader.ReadToEnd().ToCharArray();
                reader.Close();
            }
            List<char> chrs = new List<char>();
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] != '\r') chrs.Add(text[i]);
            }
            using (TextWriter tw = new StreamWriter(filePath, false))
            {
                tw.Write(chrs.ToArray());
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// Zips every file directly inside GlobalExchangeFolder\folderToArchive into
        /// ARCHIVE\folderToArchive, named by the current time to the second, and optionally deletes
        /// the source files afterwards.
        /// </summary>
        private void MakeArchive(String folderToArchive, bool deleteAfterOperation)
        {
            String filename = "";
            try
            {
                using (Zip.ZipFile zip = new Zip.ZipFile())
                {
                    zip.SaveProgress += new EventHandler<Zip.SaveProgressEventArgs>(zip_SaveProgress);
                    String[] filesToZip = System.IO.Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                    for (int i = 0; i < filesToZip.Length; i++)
                    {
                        String actualFile = filesToZip[i];
                        filename = System.IO.Path.GetFileName(actualFile);
                        // Entries are stored under the bare file name, so the archive is flat.
                        zip.AddFile(GlobalExchangeFolder + "\\" + folderToArchive + "\\" + filename).FileName = filename;
                    }
                    if (!System.IO.Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive))
                        System.IO.Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                    // Nothing is saved when the folder is empty, so no empty archive is created.
                    if (zip.Count > 0) zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + System.DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
                }
                // Waits after the ZipFile is disposed, using the flag that zip_SaveProgress
                // maintains.
                WaitForZip();
                if (deleteAfterOperation)
                {
                    // The folder is listed again before deleting, so a file that arrived after the
                    // zip was built would be deleted without being archived.
                    String[] filesToZip = System.IO.Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive);
                    for (int i = 0; i < filesToZip.Length; i++)
                    {
                        String actualFile = filesToZip[i];
                        System.IO.File.Delete(actualFile);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are only logged by message and not rethrown, so callers carry on even if
                // archiving failed.
                Logger.RegisterMessage(this, ex.Message);
            }
        }

        /// <summary>
        /// Progress handler for ZipFile.Save: the first event marks the save as running, DoEvents
        /// keeps the UI responsive during a long save, and the completion event clears the flag for
        /// WaitForZip.
        /// </summary>
        private void zip_SaveProgress(object sender, Zip.SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType == Zip.ZipProgressEventType.Saving_Completed) zipIsWorking = false;
        }

        /// <summary>
        /// Creates the Sftp client on first use from FTPServerAddress, UserLogin and UserPassword,
        /// connects on FTPServerPort if needed, then polls up to 1000 times with 10 ms sleeps;
        /// returns true as soon as the client reports connected.
        /// </summary>
        private bool CheckSFTP()
        {
            if (sshCp == null) sshCp = new Sftp(FTPServerAddress, UserLogin, UserPassword);
            // FTPServerPort is converted with Convert.ToInt32, which throws on a value that is not
            // a whole number.
            if (!sshCp.Connected) sshCp.Connect(Convert.ToInt32(FTPServerPort));
            for (int i = 0; i < 1000; i++)
            {
                // The state is set to Working on every polling pass, even though the check
                // finishes once connected.
                ServerActiveState = ServerActiveState.Working;
                Application.DoEvents();
                if (sshCp.Connected) return true;
                System.Threading.Thread.Sleep(10);
            }
            return false;
        }

        /// <summary>
        /// Downloads matching files from the remote out directory into the local IN folder; returns
        /// false only when no connection could be made.
        /// </summary>
        private bool PreProcessFTP()
        {
            if (!CheckSFTP()) return false;
            ArrayList arrReturn = sshCp.GetFileList("out");
            List<String> filesToDownload = new List<string>();
            foreach (var fil in arrReturn)
            {
                // The length test drops short entries such as "." and ".."; the extension test is
                // a substring match, so a name like "a.txt.bak" is also downloaded.
                if (fil.ToString().Length > 3 && (fil.ToString().Contains(".export") || fil.ToString().Contains(".txt")))
                {
                    filesToDownload.Add("out/" + fil);
                }
            }
            // GetDataFromERP parses only *.xml files from IN but deletes every file it found
            // there, so downloaded files with other extensions are archived and removed without
            // being read.
            sshCp.Get(filesToDownload.ToArray(), folderToWatch);
            return true;
        }

        /// <summary>
        /// Uploads every *.status file from the local IN folder to the remote out directory and
        /// deletes each local copy right after its upload.
        /// </summary>
        private bool PostProcessFTP()
        {
            if (!CheckSFTP()) return false;
            ArrayList arrReturn = sshCp.GetFileList(".");
            arrReturn = sshCp.GetFileList("out");
            String[] filesToUpload = Directory.GetFiles(folderToWatch, "*.status");
            foreach (String file in filesToUpload)
            {
                sshCp.Put(file, "out");
                System.IO.File.Delete(file);
            }
            return true;
        }

        //Exchange methods
        private void SendDataToERP()
        {
            // Runs goods, then customers, then operations; each step writes its own file, so a
            // failure in a later step leaves the earlier files in place.
            GlobalData.WHProInit(true);
            SelectGoods();
            SelectCustomers();
            SelectOperations();            
            ServerActiveState = ServerActiveState.Idle;
            // despatchCount is cumulative since StartWorking, so each send appends the session
            // total so far.
            ServerMessage += String.Format("\r\nПродажби {0}", despatchCount);      

        }

        //Select the sended operations for prossecing
        private void SelectOperations()
        {
            try
            {
                // The configured group list loses its first and last character, so a value of
                // "[4,7]" becomes "4,7" and is placed inside the IN clause; a list shorter than
                // two characters makes Substring throw, which the catch below logs.
                String goodsList = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
                String partnersList = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
                String opTypesList = @"2";
                // With AlternativeUnload, operations of types 8 and 16 are exported as well as
                // type 2.
                if (AlternativeUnload) opTypesList = "2, 8, 16";
                // Selects operations on goods in the chosen groups whose Note lacks the
                // ProcessedHellenic marker; that marker, added below after the file is written, is
                // what keeps a row from being exported twice.
                DataSet dsOperations = GlobalData.WHPro.dbApp.ExecuteDataset(
                                        "SELECT DISTINCT [ID], [OperType], [Acct], [PartnerID], [UserRealTime], [Date], [Note], [GoodID], [Qtty], [ObjectID] FROM operations WHERE [GoodID] IN " +
                                        "(SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodsList + "))) AND [OperType] IN (" + opTypesList + ") AND [Note] NOT LIKE '%ProcessedHellenic%'", "operations");
                Logger.RegisterMessage(this,
                                        "SELECT DISTINCT [ID], [OperType], [Acct], [PartnerID], [UserRealTime], [Date], [Note], [GoodID], [Qtty], [ObjectID] FROM operations WHERE [GoodID] IN " +
                                        "(SELECT [ID] FROM goods WHERE ([GroupID] IN (" + goodsList + "))) AND [OperType] IN (" + opTypesList + ") AND [Note] NOT LIKE '%ProcessedHellenic%'"
                    );
                Logger.RegisterMessage(this, "Rows count:" + dsOperations.Tables[0].Rows.Count.ToString());
                // With no rows the method returns before creating the list or a file, so no empty
                // SALES file is written.
                if (dsOperations.Tables[0].Rows.Count <= 0) return;
                orderFeedBackList = new List<OrderFeedBack>();
                List<String> operationIDs = new List<String>();
                // The list starts with a fixed condition, so the marking loop below always runs
                // one UPDATE with it even when every row is skipped.
                operationIDs.Add(" (operations.OperType = 0 And operations.Acct = 0) ");
                foreach (DataRow row in dsOperations.Tables[0].Rows)
                {
                    System.Windows.Forms.Application.DoEvents();
                    // Rows whose object code is shorter than 10 characters are logged and skipped;
                    // they are not marked, so they are selected again on every send.
                    if (GetObjectCode(Convert.ToInt32(row["ObjectID"]).ToString()).Length < 10)
                    {
                        Logger.RegisterMessage(this, "Object code length less than 10:" + GetObjectCode(Convert.ToInt32(row["ObjectID"]).ToString()).Length);
                        continue; //Code object is less than 10 skip
                    }
                    // Takes the order number from the Note by removing the "Electronic Order "
                    // prefix that ProcessOrders writes into DocNote for imported orders.
                    String orderFullid = row["Note"].ToString().Replace("Electronic Order ", "");
                
                    OrderFeedBack orderFeedBack = new OrderFeedBack();
                    // Finds the object of the first type 7 operation with the same document
                    // number; it is read only for type 8 rows, and when no such row exists the
                    // ToString call below throws and the catch abandons the whole batch before
                    // anything is written or marked.
                    Object iObjId = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ObjectID FROM Operations WHERE Acct = " + row["Acct"].ToString() + " AND OperType = 7");
                    // The outlet is the partner code from PartnerIDField, except for type 8 rows,
                    // where it is the object code found above.
                    orderFeedBack.WS_OUTLET = Convert.ToInt32(row["OperType"]) != 8 ? GetCustomerCode((string)row["PartnerID"].ToString()) : GetObjectCode((string)iObjId.ToString());
                    orderFeedBack.DOCUMENT_NUMBER = "";
                    orderFeedBack.DOCUMENT_SEQUENCE = row["Acct"].ToString();
                    orderFeedBack.DOCUMENT_TYPE = "0";
                    orderFeedBack.MOVEMENT_CODE = "0";
                    orderFeedBack.MOV_DESC = "";
                    // Dates are day/month/year with the year minus 2000 padded to two digits, so
                    // years 2000 to 2099 become 00 to 99.
                    orderFeedBack.TRANSACTION_DATE = (Convert.ToDateTime(row["UserRealTime"].ToString()).Day).ToString("D2") + "/" + (Convert.ToDateTime(row["UserRealTime"].ToString()).Month).ToString("D2") + "/" + (Convert.ToDateTime(row["UserRealTime"].ToString()).Year - 2000).ToString("D2"); ;
                    orderFeedBack.EXTRACTION_DATE = (System.DateTime.Now.Day).ToString("D2") + "/" + (System.DateTime.Now.Month).ToString("D2") + "/" + (System.DateTime.Now.Year - 2000).ToString("D2");
                    orderFeedBack.DELIVERY_DATE = (Convert.ToDateTime(row["Date"].ToString()).Day).ToString("D2") + "/" + (Convert.ToDateTime(row["Date"].ToString()).Month).ToString("D2") + "/" + (Convert.ToDateTime(row["Date"].ToString()).Year - 2000).ToString("D2");
                    orderFeedBack.WS_TRA_NUM = GetGoodCode((string)row["GoodID"].ToString());
                    // Quantity as computed by GetGoodQtty, already converted to text.
                    orderFeedBack.QUANTITY = GetGoodQtty((string)row["ID"].ToString());
                    orderFeedBack.VALUE = "";
                    orderFeedBack.FREE_CASE = "";
                    orderFeedBack.ORDER_NUMBER = orderFullid;
                    orderFeedBack.FLAG = "";                    
                    orderFeedBackList.Add(orderFeedBack);
                    // Collects a WHERE condition per exported row for the marking step below.
                    operationIDs.Add(" ID = " + row["ID"].ToString());
                }
                // The file is written before any row is marked, so if writing fails the exception
                // reaches the catch, nothing is marked, and the rows are exported again next time.
                WriteOperations();

                // Mark as processed on that files created
                if (GlobalData.WHPro.config.DatabaseType == Telbebex.Common.TDBAccessType.MySQL)
                {
                    for (int index = 0; index < operationIDs.Count; index++)
                    {
                        // One UPDATE per collected condition, skipping any entry that is empty.
                        if (!String.IsNullOrEmpty(operationIDs[index])) GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = CONCAT('ProcessedHellenic ', operations.Note) WHERE " + operationIDs[index]);
                    }
                }
                else
                {
                    for (int index = 0; index < operationIDs.Count; index++)
                    {
                        if (!String.IsNullOrEmpty(operationIDs[index])) GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = 'ProcessedHellenic ' + [Note] WHERE " + operationIDs[index]);
                    }
                }
                
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
        }

        //Select the modified goods for uploading
        private void SelectGoods()
        {
            // Same first-and-last-character trimming of the group list as in SelectOperations;
            // there is no try block here, so a failure reaches the timer's catch and stops the
            // server.
            String goodsList = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
            // Selects distinct goods in the chosen groups whose Code is longer than one character;
            // with no rows, no PRODUCTS file is written.
            DataSet dsGoods = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ID, Code, Name FROM Goods WHERE GroupID IN (" + goodsList + ") AND Len(Code) > 1", "operations");
            if (dsGoods.Tables[0].Rows.Count <= 0) return;
            articles = new List<ArticleRecord>();
            foreach (DataRow row in dsGoods.Tables[0].Rows)
            {
                System.Windows.Forms.Application.DoEvents();
                ArticleRecord actualArticle = new ArticleRecord();
                // The article number comes from the GoodsIDField column through a separate query
                // per good, not from the Code column selected here.
                actualArticle.WS_ART_NUM = GetGoodCode(row["ID"].ToString());
                actualArticle.WS_ART_NAME = row["Name"].ToString();
                articles.Add(actualArticle);
            }
            WriteGoods();
        }

        //Select the modified customers for uploading
        private void SelectCustomers()
        {

            // Partners qualify when the PartnerIDField column is non-empty, is not a single space
            // and the partner is in one of the chosen groups.
            String partnersList = PartnersGroupsIDList.Substring(1, PartnersGroupsIDList.Length - 2);
            DataSet dsCustomers = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ID, Code, Company, Bulstat, City, Address, Phone, MOL  FROM partners WHERE Len(" + PartnerIDField.ToString() + ") > 0 AND " + PartnerIDField.ToString() + " <>' ' AND GroupID IN (" + partnersList + ")", "partners");
            // With no qualifying partners the method returns before the AlternativeUnload step, so
            // objects are not exported either.
            if (dsCustomers.Tables[0].Rows.Count <= 0) return;
            customers = new List<CustomerRecord>();
            foreach (DataRow row in dsCustomers.Tables[0].Rows)
            {
                System.Windows.Forms.Application.DoEvents();
                CustomerRecord actualCustomer = new CustomerRecord();
                actualCustomer.WS_OUTLET_NUMBER = GetCustomerCode(row["ID"].ToString());
                try {
                    // A partner whose code is blank after trimming is skipped; any exception from
                    // this check is logged and that partner is skipped too.
                    if (String.IsNullOrEmpty(actualCustomer.WS_OUTLET_NUMBER.Trim()))
                    {
                        continue;
                    }
                }
                catch (Exception ex) { 
                    Logger.RegisterMessage(this,ex);
                    continue;
                }
                
                actualCustomer.SDO_NAME = row["Company"].ToString();
                actualCustomer.SDO_VAT_NUMBER = row["Bulstat"].ToString();
                actualCustomer.SDO_DEL_ADDRESS1 = row["City"].ToString() + " " + row["Address"].ToString();
                actualCustomer.SDO_PHONE1 = row["Phone"].ToString();
                actualCustomer.SDO_CONTACT_PERSON = row["MOL"].ToString();
                customers.Add(actualCustomer);
            }
            // With AlternativeUnload every object is also exported as a customer; the query fills
            // the missing columns with single spaces so the same field mapping as for partners can
            // be used.
            if (AlternativeUnload)
            {
                dsCustomers = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT ID, Code, Name AS Company, ' ' AS Bulstat, ' ' AS City, ' ' AS Address, ' ' AS Phone, ' ' AS MOL  FROM objects");               
                foreach (DataRow row in dsCustomers.Tables[0].Rows)
                {
                    System.Windows.Forms.Application.DoEvents();
                    CustomerRecord actualCustomer = new CustomerRecord();
                    // The outlet number of an object is its Code column, the same value
                    // SelectOperations uses for type 8 rows.
                    actualCustomer.WS_OUTLET_NUMBER = GetObjectCode(row["ID"].ToString());
                    try
                    {
                        if (String.IsNullOrEmpty(actualCustomer.WS_OUTLET_NUMBER.Trim()))
                        {
                            continue;
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                        continue;
                    }

                    actualCustomer.SDO_NAME = row["Company"].ToString();
                    actualCustomer.SDO_VAT_NUMBER = row["Bulstat"].ToString();
                    actualCustomer.SDO_DEL_ADDRESS1 = row["City"].ToString() + " " + row["Address"].ToString();
                    actualCustomer.SDO_PHONE1 = row["Phone"].ToString();
                    actualCustomer.SDO_CONTACT_PERSON = row["MOL"].ToString();
                    customers.Add(actualCustomer);
                }
            }
            WriteCustomers();
        }

        /// <summary>
        /// Returns the PartnerIDField value of the partner with this ID; a DBNull value becomes an
        /// empty string, and an unknown ID throws because row 0 does not exist.
        /// </summary>
        private String GetCustomerCode(String ID)
        {
            DataSet dsCustomer = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + PartnerIDField.ToString() + " AS IDField FROM partners WHERE ID = " + ID, "partners");
            return dsCustomer.Tables[0].Rows[0]["IDField"].ToString();
        }

        /// <summary>
        /// Returns the Code of the object with this ID; an unknown ID throws for the same reason.
        /// </summary>
        private String GetObjectCode(String ID) 
        {
            DataSet dsCustomer = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS IDField FROM objects WHERE ID = " + ID, "objects");
            return dsCustomer.Tables[0].Rows[0]["IDField"].ToString();
        }

        /// <summary>
        /// Returns the GoodsIDField value of the good with this ID, aliased as Code; an unknown ID
        /// throws.
        /// </summary>
        private String GetGoodCode(String ID)
        {
            DataSet dsCustomer = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodsIDField.ToString() + " AS Code FROM goods WHERE ID = " + ID, "goods");
            return dsCustomer.Tables[0].Rows[0]["Code"].ToString();
        }

        /// <summary>
        /// Returns the operation's quantity in the good's larger unit when Ratio is not zero,
        /// rounded to two decimals, so Qtty 24 with Ratio 12 gives 2; otherwise the raw quantity
        /// rounded to two decimals.
        /// </summary>
        private String GetGoodQtty(String ID)
        {
            DataSet ds;
            try
            {
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Round(a.Qtty/b.Ratio,2) AS Quantity FROM goods b, operations a WHERE b.Ratio<>0 AND a.GoodID = b.ID AND a.ID = " + ID, "operations");
                // A zero Ratio filters out the joined row, which is why an empty result falls back
                // to the plain quantity.
                if(ds.Tables[0].Rows.Count < 1) ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Round(a.Qtty,2) AS Quantity FROM operations a WHERE a.ID = " + ID, "operations");
            }
            catch (Exception) 
            {
                // Any error in the ratio query also falls back to the plain quantity; an error
                // here is not caught.
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Round(a.Qtty,2) AS Quantity FROM operations a WHERE a.ID = " + ID, "operations");
            }
            // The number is turned into text with the current culture, so the decimal separator
            // follows the machine settings.
            return ds.Tables[0].Rows[0]["Quantity"].ToString();
        }

        //Writing to the "out" directory methods
        private void WriteOperations()
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Encoding = defaultEncoding;
            settings.ConformanceLevel = ConformanceLevel.Auto;
            // The file name carries the server name and the current time to the second; if that
            // name exists, a three-digit counter is appended, giving _001, _002 and so on, and the
            // clock is read again on each try.
            String filename = folderToWrite + "\\" + base.ServerName + "_SALES_" + System.DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml";
            Int32 seqNum = 1;
            while (File.Exists(filename))
            {
                filename = folderToWrite + "\\" + base.ServerName + "_SALES_" + System.DateTime.Now.ToString("yyyy_MM_dd_HHmmss_") + seqNum.ToString("000") + ".xml";
                seqNum++;
}
            xmlWriter = XmlWriter.Create(filename, settings);            
            xmlWriter.WriteStartElement("INVOICES");
            for (int index = 0; index < orderFeedBackList.Count; index++)
            {
                // Counts every written sales entry toward the total reported in ServerMessage.
                despatchCount++;
                OrderFeedBack actualOrderFeedBack = orderFeedBackList[index];
                System.Windows.Forms.Application.DoEvents();
                WriteXmlObj("ENTRY", xmlWriter, actualOrderFeedBack);
            }
            xmlWriter.WriteEndElement();
            xmlWriter.Flush();
            xmlWriter.Close();
            String source_file = filename;
            // Copies the finished file into ARCHIVE\OUT without overwrite, so an existing file of
            // the same name there makes File.Copy throw.
            File.Copy(source_file, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT\\" + System.IO.Path.GetFileName(filename));
        }

        /// <summary>
        /// Same file naming, writing and archiving steps as WriteOperations, producing a PRODUCTS
        /// file with one ENTRY per article.
        /// </summary>
        private void WriteGoods()
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Encoding = defaultEncoding;
            settings.ConformanceLevel = ConformanceLevel.Auto;
            String filename = folderToWrite + "\\" + base.ServerName + "_PRODUCTS_" + System.DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml";
            Int32 seqNum = 1;
            while (File.Exists(filename))
            {
                filename = folderToWrite + "\\" + base.ServerName + "_PRODUCTS_" + System.DateTime.Now.ToString("yyyy_MM_dd_HHmmss_") + seqNum.ToString("000") + ".xml";
                seqNum++;
            }
            xmlWriter = XmlWriter.Create(filename, settings);            
            xmlWriter.WriteStartElement("PRODUCTS");
            for (int index = 0; index < articles.Count; index++)
            {
                ArticleRecord actualArticle = articles[index];
                System.Windows.Forms.Application.DoEvents();
                WriteXmlObj("ENTRY", xmlWriter, actualArticle);
            }
            xmlWriter.WriteEndElement();
            xmlWriter.Flush();
            xmlWriter.Close();

            String source_file = filename;
            File.Copy(source_file, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT\\" + System.IO.Path.GetFileName(filename));
        }

        /// <summary>
        /// Same file naming, writing and archiving steps as WriteOperations, producing a CUSTOMERS
        /// file with one ENTRY per customer.
        /// </summary>
        private void WriteCustomers()
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Encoding = defaultEncoding;
            settings.ConformanceLevel = ConformanceLevel.Auto;
            String filename = folderToWrite + "\\" + base.ServerName + "_CUSTOMERS_" + System.DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".xml";
            Int32 seqNum = 1;
            while (File.Exists(filename))
            {
                filename = folderToWrite + "\\" + base.ServerName + "_CUSTOMERS_" + System.DateTime.Now.ToString("yyyy_MM_dd_HHmmss_") + seqNum.ToString("000") + ".xml";
                seqNum++;
            }

            xmlWriter = XmlWriter.Create(filename, settings);            
            xmlWriter.WriteStartElement("CUSTOMERS");
            for (int index = 0; index < customers.Count; index++)
            {
                CustomerRecord actualCustomer = customers[index];
                System.Windows.Forms.Application.DoEvents();
                WriteXmlObj("ENTRY", xmlWriter, actualCustomer);
            }
            xmlWriter.WriteEndElement();
            xmlWriter.Flush();
            xmlWriter.Close();

            String source_file = filename;
            File.Copy(source_file, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\OUT\\" + System.IO.Path.GetFileName(filename));
        }

        //Translations of the all outgoing objects
        // XML
        private void WriteXmlObj(String nodeName, XmlWriter _xmlWriter, Object obj)
        {
            // Writes one element named nodeName containing a child element for each public field
            // of obj, found by reflection, with null fields written as empty elements.
            _xmlWriter.WriteStartElement(nodeName);
            for (int index = 0; index < obj.GetType().GetFields().Length; index++)
            {
                System.Reflection.FieldInfo fi = obj.GetType().GetFields()[index];                
                // The field tags are written raw, outside the writer's element tracking, while
                // WriteString escapes characters such as < and & in the value.
                _xmlWriter.WriteRaw("<" +fi.Name + ">");
                _xmlWriter.WriteString((fi.GetValue(obj) == null) ? "" : fi.GetValue(obj).ToString());
                _xmlWriter.WriteRaw("</" + fi.Name + ">");
            }
            _xmlWriter.WriteEndElement();
            // Flushing after each entry pushes the data to the file as it is written.
            _xmlWriter.Flush();
        }

        //Get VELVENIX ID
        private String GetIDFieldValue(long goodID)
        {
            // Returns the GoodsIDField value for the good, or an empty string when the good is
            // missing or the value is DBNull; the cast to String throws if the column holds
            // another type.
            String retVal = "";
            DataSet dsGoods = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodsIDField.ToString() + " FROM goods WHERE goods.ID =" + goodID, "goods");
            if (dsGoods.Tables[0].Rows.Count > 0)
            {
                if (dsGoods.Tables[0].Rows[0][GoodsIDField.ToString()].GetType() == typeof(DBNull)) return "";
                retVal = (String)dsGoods.Tables[0].Rows[0][GoodsIDField.ToString()];
            }
            return retVal;
        }

        //Methods for parsing the incoming order XML files
        private void GetDataFromERP()
        {
            GlobalData.WHProInit(true);
            // Snapshot of every inbox file taken before processing; only these files are deleted
            // at the end, so a file that arrives during the run is zipped but stays for the next
            // run.
            String[] inboxFiles = new String[0];
            if(System.IO.Directory.Exists(folderToWatch))
            {
                inboxFiles = System.IO.Directory.GetFiles(folderToWatch);
                // Only *.xml files are parsed, one at a time, each with its own header and detail
                // lists.
                String[] txtFiles = System.IO.Directory.GetFiles(folderToWatch, @"*.xml");
                String line = "";
                foreach(String workingFile in txtFiles)
                {
                    filesList = new List<string>(); filesList.Add(System.IO.Path.GetFileName(workingFile));
                    XmlDocument xmlDoc = new XmlDocument();
                    // A malformed file makes Load throw, which stops the server through the
                    // timer's catch before the inbox is archived or cleared, so the files are
                    // still there next time.
                    xmlDoc.Load(workingFile);
                    orders = null; ordersDetails = new List<OrderDetailRecord>();
                    foreach (XmlNode node in xmlDoc.ChildNodes) 
                    {
                        // Visits the children of each top-level node, which for a normal file are
                        // the elements directly under the root element.
                        foreach (XmlNode node2 in node.ChildNodes) ParseNode(node2);
                    }
                    xmlDoc = null;
                    // Each file's orders are saved before the next file is read, because orders
                    // and ordersDetails are replaced per file.
                    ProcessOrders();
                }
            }
            // The inbox is zipped without deletion first, and the snapshot files are deleted only
            // afterwards.
            MakeArchive("IN", false);
            foreach (String inboxFile in inboxFiles) System.IO.File.Delete(inboxFile);
            ServerActiveState = ServerActiveState.Idle;
            ServerMessage += String.Format("\r\nПоръчки {0}", ordersCount);      
        }

        private void ParseNode(XmlNode node)
        {
            
            // Only ORDER and DETAIL nodes are used; any other node name is ignored.
            switch (node.Name)
            {
                case "ORDER" :
                    ParseOrderNode(node);
                    break;
                case "DETAIL" :
                    ParseDetailNode(node);
                    break;
            }                   
        }

        /// <summary>
        /// Builds a header from the known child elements; unknown children are ignored and missing
        /// ones leave their field null.
        /// </summary>
        private void ParseOrderNode(XmlNode node) 
        {
            if (orders == null) orders = new List<OrderHeaderRecord>();
            OrderHeaderRecord ohr = new OrderHeaderRecord();
            foreach (XmlNode node2 in node.ChildNodes)
            {
                switch(node2.Name)
                {
                    case "TRANUM":
                        ohr.ID = node2.InnerText;
                        break;
                    case "TRANUMSUF":
                        ohr.SubID = node2.InnerText;
                        break;
                    case "DELLOC":
                        ohr.CompanyCode = node2.InnerText;
                        break;
                    case "DELDAT":
                        ohr.DeliveryDate = node2.InnerText;
                        break;
                    case "ACTGRINUM":
                        ohr.DepotID = node2.InnerText;
                        break;
                    case "WS_OUTLET_NUMBER":
                        ohr.CustomerID = node2.InnerText;
                        break;
                    default:
                        break;
                }
            }
            orders.Add(ohr);
        }

        private void ParseDetailNode(XmlNode node)
        {
            if (ordersDetails == null) ordersDetails = new List<OrderDetailRecord>();
            OrderDetailRecord odr = new OrderDetailRecord();
            foreach (XmlNode node2 in node.ChildNodes)
            {
                switch (node2.Name)
                {                    
                    case "TRANUM":
                        odr.OrderID = node2.InnerText;
                        break;
                    case "TRANUMSUF":
                        odr.SubID = node2.InnerText;
                        break;
                    case "UNI" :
                        odr.FirstMeasureQtty = node2.InnerText;
                        break;
                    case "SUU" :
                        odr.SecondMeasureQtty = node2.InnerText;
                        break;
                    case "FREE_CASE" :
                        odr.FreeCaseQtty = node2.InnerText;
                        break;
                    case "VELVENIX_ARTNUM" :
                        odr.HostArticulNumber = node2.InnerText;
                        break;
                    case "WS_ART_NUM" :
                        odr.CustomerArticulNumber = node2.InnerText;
                        break;
                    default:
                        break;
                }
            }
            ordersDetails.Add(odr);
        }

        //Process to create the real Electronic Order
        private void ProcessOrders()
        {
            // A file with no ORDER node leaves orders null, so nothing is imported from it.
            if (orders == null) return;
            List<OrderDetailRecord> currentDetails;
            foreach (OrderHeaderRecord orderHeader in orders)
            {
                // Every header is counted, including those skipped below because they already
                // exist or their partner or depot is not found.
                ordersCount++;
                // An order whose ID is already in the Note of a saved operation is skipped, so the
                // same file can be read twice without duplicating orders.
                if (OrderExist(orderHeader.ID))
                {
                    continue;
                }
                // FindAll takes a predicate with no extra argument, so the ID to match is passed
                // through the matchString field that CurrentOrderDetailsMatch reads.
                matchString = orderHeader.ID;
                currentDetails = ordersDetails.FindAll(CurrentOrderDetailsMatch);
                //Партньор
                if (GlobalData.WHPro.partners.Find(GetPartnerID(orderHeader.CustomerID)) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found)
                {   //Не е намерен
                    continue;
                }                
                // DepotID is passed to objects.Find as text; a header whose partner or depot is
                // not found is skipped without a log entry.
                if (GlobalData.WHPro.objects.Find(orderHeader.DepotID) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found)
                {   //Не е намерен
                    continue;
                }
                Operation = new OrderOperation(GlobalData.WHPro);
                // Init must come after both Find calls, since it reads partners.Partner and
                // objects.Object right after those calls reported Found.
                Operation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                            
                // DeliveryDate is parsed with the current culture, and a value that does not parse
                // throws and ends the whole get run.
                Operation.baseOperation.DocDate = DateTime.Parse(orderHeader.DeliveryDate);
                // This exact Note text is what OrderExist searches for and what SelectOperations
                // strips to get the order number.
                Operation.baseOperation.DocNote = "Electronic Order " + orderHeader.ID;
                foreach (OrderDetailRecord detail in currentDetails)
                {
                    int goodID = GetGoodID(detail.CustomerArticulNumber);
                    GlobalData.WHPro.goods.Find(goodID);                    
                    if (GlobalData.WHPro.goods.Good.Ratio > 0)
                    {
                        // The quantity is the first-unit count times the good's ratio plus the
                        // second-unit count, so UNI 2, SUU 3 and Ratio 12 give 2 × 12 + 3 = 27; a
                        // ratio of zero or less counts UNI as single units.
                        Operation.AddByID(goodID, System.Convert.ToDouble(detail.FirstMeasureQtty) * GoodRatio(goodID) + System.Convert.ToDouble(detail.SecondMeasureQtty));
                    }
                    else
                    {
                        Operation.AddByID(goodID, System.Convert.ToDouble(detail.FirstMeasureQtty) * 1 + System.Convert.ToDouble(detail.SecondMeasureQtty));
                    }
                }
                // A failed save is logged only when InvalidData names the column at fault; the
                // header is not retried in this run.
                if (!Operation.Save())
                {                    
                    if (Operation.InvalidData != null) Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings")+" "+ Operation.InvalidData.Value.ColumnName);
                }
            }
            
        }
        // Get Actual Product Ratio
        private double GoodRatio(int goodID)
        {
            // Reads the good's Ratio and unboxes it directly as double, which throws if the column
            // is stored as another numeric type.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Ratio FROM goods WHERE ID = " + goodID, "goods");
            return (double)ds.Tables[0].Rows[0]["Ratio"];
        }
        //Check whether the order has already been imported
        private bool OrderExist(String id) {
            // Looks for an operation of type 19 whose Note equals exactly "Electronic Order " plus
            // the escaped ID.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note = 'Electronic Order " + SqlText(id) + "'", "operations");
            return (ds.Tables[0].Rows.Count > 0);
        }

        //Escape a text value for use inside a quoted SQL literal
        private String SqlText(String value)
        {
            // Doubles every single quote so the value stays inside its quoted literal, so O'Neil
            // becomes O''Neil; null becomes an empty string.
            String text = (value ?? "").Replace("'", "''");
            // MySQL treats backslash as an escape character inside string literals, so backslashes
            // are doubled there as well.
            if (GlobalData.WHPro.config.DatabaseType == Telbebex.Common.TDBAccessType.MySQL) text = text.Replace("\\", "\\\\");
            return text;
        }

        //Match the order details with the current order header
        private bool CurrentOrderDetailsMatch(OrderDetailRecord orderDetailRecord)
        {
            // Ordinal string comparison against the ID set by ProcessOrders just before FindAll.
            return (orderDetailRecord.OrderID == matchString);
        }

        //Get ID where id is GoodsIDField
        private int GetGoodID(string skuLinkId)
        {
            int retVal = 1;
            // Finds the first good whose GoodsIDField value equals the escaped SKU text; a DBNull
            // ID gives 0.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 goods.ID as ID FROM goods WHERE " + GoodsIDField.ToString() + " ='" + SqlText(skuLinkId) + "'", "goods");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 0;
                retVal = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return retVal;
        }

        private int GetPartnerID(String parameter)
        {
            int retVal = 0;
            // Finds the first partner whose PartnerIDField value equals the escaped code; returns
            // 0 when none matches or the ID is DBNull, and ProcessOrders hands the result to
            // partners.Find.
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 ID FROM partners WHERE " + PartnerIDField.ToString() + " ='" + SqlText(parameter) + "'", "partners");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 0;
                retVal = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return retVal;
        }

        public override string ToString()
        {
            // Shows the server by its type name rather than the class name.
            return SERVER_TYPE_NAME;
        }


    }
}

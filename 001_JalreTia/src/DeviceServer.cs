/*
 * Defines the base settings object that each device plugin server derives from, holding its
 * connection, scheduling, exchange-folder and lookup settings as plain properties. Setting
 * ServerActiveState or ServerMessage raises a change event, so subscribers are told of every state
 * or message update. StartWorking and StopWorking run an optional command script named after
 * ServerName before starting and after stopping. Two computed properties turn semicolon-separated
 * goods-group and partner-group names into comma-wrapped ID lists by querying the shared
 * GlobalData.WHPro.dbApp database. A BackgroundWorkerEx created in the constructor gives
 * subclasses a cancellable polling loop that reports progress every few milliseconds.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using System.ComponentModel;

using System.Web.Services;
using System.IO;

using System.Diagnostics;
using System.Threading;

using System.IO.Ports;
using Microsoft.Win32;

using System.Xml.Serialization;
using System.Management;

using JalreTia.Managers;

namespace JalreTia
{
    // Base class of pulgins
    public class DeviceServer
    {
        /// <summary>
        /// Public field rather than a property; the constructor sets it to true, so every plugin
        /// starts out requiring a warehouse unless a subclass changes it.
        /// </summary>
        public bool WarehouseRequired;

        #region Properties
        public string MifareAuthorizationKey { get; set; }
        public string MifareBlockNumber { get; set; }
        public string InstallationPath { get; set; }
        public string Company { get; set; }
        public string ProducerKey { get; set; }
        public string MagoApplication { get; set; }
        /// <summary>
        /// Bool flags carrying a setting's name with a leading underscore; this block and the
        /// larger one further down hold one flag per setting, stored separately from the setting's
        /// value.
        /// </summary>
        public bool _InstallationPath { get; set; }
        public bool _Company { get; set; }
        public bool _ProducerKey { get; set; }
        public bool _MagoApplication { get; set; }
        public string StringOption0 { get; set; }
        public string StringOption1 { get; set; }
        public string StringOption2 { get; set; }
        public string StringOption3 { get; set; }
        public string StringOption4 { get; set; }
        public string StringOption5 { get; set; }
        public string StringOption6 { get; set; }
        public string StringOption7 { get; set; }
        public string StringOption8 { get; set; }
        public string StringOption9 { get; set; }
        public string OptionList { get; set; }
        public string OptionList1 { get; set; }
        public string OptionList2 { get; set; }
        public bool BoolOption0 { get; set; }
        public bool BoolOption1 { get; set; }
        public bool BoolOption2 { get; set; }
        public bool BoolOption3 { get; set; }
        public bool BoolOption4 { get; set; }
        public bool BoolOption5 { get; set; }
        public bool BoolOption6 { get; set; }
        public bool BoolOption7 { get; set; }
        public bool BoolOption8 { get; set; }
        public bool BoolOption9 { get; set; }
        public string IDString { get; set; }
        public string MailTo { get; set; }
        public string MailFrom { get; set; }
        public string Option3 { get; set; }
        public string Option2 { get; set; }
        public string Option1 { get; set; }
        public string ServerPartner { get; set; }
        public string ReplacementString { get; set; }
        public string ReplacingString { get; set; }
        public List<FileTypes> FileTypes { get; set; }
        public FileTypes FileType { get; set; }
        public List<MIOperation> DocumentTypes { get; set; }
        public MIOperation DocumentType { get; set; }
        public Usability Usability { get; set; }
        public int DriverID { get; set; }
        public Dictionary<int, string> DriversList { get; set; }
        public bool AlternativeUnload { get; set; }
        public bool UsePricesWithVAT { get; set; }
        public MIPrices MIPrice { get; set; }
        public string ImageFolder { get; set; }
        public string TextFolder { get; set; }
        public DateTime LastUpdateTime { get; set; }
        public string ServerObject { get; set; }
        public string ServerObject1 { get; set; }
        public bool UseInternalID { get; set; }
        public string ServerEncoding { get; set; }
        public bool UsePredictorKey { get; set; }
        public Keys PredictorKey { get; set; }
        public int TerminatorKeyCount { get; set; }
        public int PredictorKeyCount { get; set; }
        public bool LicenseRequired { get; set; }
        public bool ExtendedLicenseRequired { get; set; }
        public int StringStartIndex { get; set; }
        public int StringLengthOut { get; set; }
        public string AssemblyVersion { get; set; }
        public string FileFilter { get; set; }
        public string ServerName { get; set; }
        public string ServerId { get; set; }
        public string ServerType { get; set; }
        public Interfaces Interface { get; set; }
        public int PortNumber { get; set; }
        public int BaudRate { get; set; }
        public int DataBits { get; set; }
        public Parity Parity { get; set; }
        public StopBits StopBit { get; set; }
        public bool Enabled { get; set; }
        public bool Started { get; set; }
        public bool AutoStart { get; set; }
        public string IPAddress { get; set; }
        public string IPPort { get; set; }
        public string MACAddress { get; set; }
        public int RequestInterval { get; set; }
        public Permissions Permission { get; set; }
        public List<Client> Clients { get; set; }
        public List<Interfaces> SupportedInterfaces { get; set; }
        public bool MultiDevice { get; set; }
        public bool UsePrefixes { get; set; }
        public bool UseSuffixes { get; set; }
        public bool UseTerminatorKey { get; set; }
        public string Prefix { get; set; }
        public string Suffix { get; set; }
        public Keys TerminatorKey { get; set; }
        public bool UseExtraSymbols { get; set; }
        public bool UseEnter { get; set; }
        public string ExchangeFolderInbox { get; set; }
        public string ExchangeFolderOutbox { get; set; }
        public string ExchangeFileIn { get; set; }
        public string ExchangeFileOut { get; set; }
        public string DatabasePath { get; set; }
        public string GlobalExchangeFolder { get; set; }
        public string GlobalExchangeFolderIn { get; set; }
        public string GlobalExchangeFolderOut { get; set; }
        public string StartTime { get; set; }
        public BaudRates DefaultBaudRate { get; set; }
        public int DefaultRequestInterval { get; set; }
        public string DefaultPort { get; set; }
        public StartTypes StartTypeSendData { get; set; }
        public StartTypes StartTypeGetData { get; set; }
        public DateTime TimeToSendData { get; set; }
        public DateTime TimeToGetData { get; set; }
        public DateTime OnlyTimeToSendData { get; set; }
        public DateTime OnlyTimeToGetData { get; set; }
        public int SendDataInterval { get; set; }
        public int GetDataInterval { get; set; }
        public SymbolFilterTypes SymbolFilterType { get; set; }
        /// <summary>
        /// The setter raises ServerActiveStateChanged on every assignment, even when the new value
        /// equals the old one, always with null event args. StartScript relies on this, because its
        /// reads of the state can see changes that handlers or other code make while it waits.
        /// </summary>
        public ServerActiveState ServerActiveState
        {
            get
            {
                return this.serverActiveState;
            }
            set
            {
                this.serverActiveState = value;
                this.InvokeServerActiveStateChanged(null);
            }
        }

        public string ServerDescription { get; set; }
        private string _serverMessage;
        /// <summary>
        /// Like ServerActiveState, every assignment raises ServerMessageChanged with null args, so
        /// StartWorking clearing the message to an empty string still notifies subscribers.
        /// </summary>
        public string ServerMessage
        {
            get
            {
                return this._serverMessage;
            }
            set
            {
                this._serverMessage = value;
                this.InvokeServerMessageChanged(null);
            }
        }
        public GoodIDFields GoodsIDField { get; set; }
        public PartnerIDFields PartnerIDField { get; set; }
        public KIDFields KIDField { get; set; }
        public GoodsUnits MeasureUnit { get; set; }
        public string GoodsGroup { get; set; }
        private string goodsGroupList;
        public string GoodsGroupList
        {
            get
            {
                return this.goodsGroupList;
            }
            set
            {
                this.goodsGroupList = value;
            }
        }


        /// <summary>
        /// Builds a comma-wrapped list of goods-group IDs. A leading and trailing comma around
        /// every ID means a substring test such as ",3," can only match the whole ID 3 and not 13
        /// or 31.
        /// </summary>
        public string GoodsGroupsIDList
        {
            get
            {
                // Starts as a lone comma, so each appended ID followed by a comma keeps the list
                // wrapped on both sides.
                string IDs = ",";
                DataSet ds = null;
                DataRow dr = null;

                // With names given, each name separated by ';' is looked up by exact Name. For
                // example "Fruit;Dairy" with IDs 3 and 7 yields ",3,7,". An empty piece, as from a
                // trailing ';', is still queried for the name ''.
                if (!string.IsNullOrEmpty(goodsGroupList))
                {
                    string[] splitText = goodsGroupList.Split(new char[] { ';' });
                    foreach (string cs in splitText)
                    {
                        // Single quotes in the name are doubled so a name such as O'Brien stays
                        // inside the SQL string literal.
                        ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Name FROM goodsgroups WHERE Name = '" + cs.Replace("'", "''") + "'", "goodsgrpoups");
                        if (ds != null)
                            foreach (DataRow drds in ds.Tables[0].Rows)
                            {
                                dr = drds;
                                // Groups whose name contains '@' are left out, but only on this
                                // named path; the all-groups branch below adds them.
                                if (!dr["Name"].ToString().Contains("@"))
                                    IDs += dr["ID"].ToString() + ",";
                            }
                    }
                }
                else
                {
                    // With no names configured, the list starts with -1 and then takes every
                    // group's ID, for example ",-1,1,2,5," when the table holds IDs 1, 2 and 5.
                    IDs = ",-1,";
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Name FROM goodsgroups", "goodsgrpoups");
                    if (ds != null)
                        foreach (DataRow drds in ds.Tables[0].Rows)
                        {
                            dr = drds;
                            IDs += dr["ID"].ToString() + ",";
                        }
                }
                // If no name matched, or the query returned null, the result would be just ","; it
                // becomes ",0," so the list always contains at least one ID.
                if (IDs == ",")
                    IDs = ",0,";
                return IDs;
            }
        }

        private string partnersGroupList;
        public string PartnersGroupsList
        {
            get
            {
                return this.partnersGroupList;
            }
            set
            {
                this.partnersGroupList = value;
            }
        }

        /// <summary>
        /// Builds the same comma-wrapped ID format for partner groups. A name that owns a
        /// three-character Code also pulls in every group whose Code starts with that code.
        /// </summary>
        public string PartnersGroupsIDList
        {
            get
            {
                // Same wrapping rule as GoodsGroupsIDList: each ID is followed by a comma after an
                // initial comma.
                string IDs = ",";
                DataSet ds = null;
                object partnerGroup;
                DataRow dr = null;

                if (!string.IsNullOrEmpty(partnersGroupList))
                {
                    string[] splitText = partnersGroupList.Split(new char[] { ';' });
                    foreach (string cs in splitText)
                    {
                        // Any exception for one name is swallowed, so that name adds no IDs and
                        // the loop moves on to the next name.
                        try
                        {
                            string safeName = cs.Replace("'", "''");
                            // Takes the first Code of length 3 belonging to this exact name. For
                            // example, a group named "Retail" with Code "R01" returns "R01".
                            partnerGroup = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 Code FROM partnersgroups WHERE Name = '" + safeName + "' AND LEN(Code) = 3");
                            // Without such a code, groups are matched by name only, with the raw
                            // name passed as an extra argument for the '?' placeholder. Otherwise
                            // the LIKE 'R01%' clause matches "R01", "R0105" and any other code
                            // with that prefix, plus the named group itself.
                            if (partnerGroup == null || partnerGroup == DBNull.Value)
                                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partnersgroups WHERE Name = ?", "partnersgroups", cs);
                            else
                                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partnersgroups WHERE Code LIKE  '" + partnerGroup.ToString().Replace("'", "''") + "%' OR Name = '" + safeName + "'", "partnersgroups");
                            // Duplicate IDs are not removed; a group matched both by its code
                            // prefix and by its name would only appear once per row returned, but
                            // the same ID can repeat across different names in the list.
                            if (ds != null)
                                foreach (DataRow drds in ds.Tables[0].Rows)
                                {
                                    dr = drds;
                                    IDs += dr["ID"].ToString() + ",";
                                }
                        }
                        catch (Exception) { }
                    }

                }
                else
                {
                    // An empty list gives ",-1," followed by every partner group's ID, mirroring
                    // the goods-group branch but with no '@' filter.
                    IDs = ",-1,";
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partnersgroups", "partnersgroups");
                    if (ds != null)
                        foreach (DataRow drds in ds.Tables[0].Rows)
                        {
                            dr = drds;
                            IDs += dr["ID"].ToString() + ",";
                        }
                }
                // A list with no IDs at all becomes ",0,", for example when every name failed or
                // matched nothing.
                if (IDs == ",")
                    IDs = ",0,";
                return IDs;
            }
        }

        public string DocumentTypesList { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public string HTTPAddress { get; set; }
        public int HTTPPort { get; set; }
        public int DecimalPlaces { get; set; }
        public string UserLogin { get; set; }
        public string UserPassword { get; set; }
        public string FTPServerAddress { get; set; }
        public string FTPServerPort { get; set; }
        public bool _MifareAuthorizationKey { get; set; }
        public bool _MifareBlockNumber { get; set; }
        public bool _StringOption0 { get; set; }
        public bool _StringOption1 { get; set; }
        public bool _StringOption2 { get; set; }
        public bool _StringOption3 { get; set; }
        public bool _StringOption4 { get; set; }
        public bool _StringOption5 { get; set; }
        public bool _StringOption6 { get; set; }
        public bool _StringOption7 { get; set; }
        public bool _StringOption8 { get; set; }
        public bool _StringOption9 { get; set; }
        public bool _BoolOption0 { get; set; }
        public bool _BoolOption1 { get; set; }
        public bool _BoolOption2 { get; set; }
        public bool _BoolOption3 { get; set; }
        public bool _BoolOption4 { get; set; }
        public bool _BoolOption5 { get; set; }
        public bool _BoolOption6 { get; set; }
        public bool _BoolOption7 { get; set; }
        public bool _BoolOption8 { get; set; }
        public bool _BoolOption9 { get; set; }
        public bool _OptionList { get; set; }
        public bool _OptionList1 { get; set; }
        public bool _OptionList2 { get; set; }
        public bool _IDString { get; set; }
        public bool _MailTo { get; set; }
        public bool _MailFrom { get; set; }
        public bool _Option3 { get; set; }
        public bool _Option2 { get; set; }
        public bool _Option1 { get; set; }
        public bool _ServerPartner { get; set; }
        public bool _ReplacementString { get; set; }
        public bool _ReplacingString { get; set; }
        public bool _FileType { get; set; }
        public bool _DocumentType { get; set; }
        public bool _Usability { get; set; }
        public bool _DriverID { get; set; }
        public bool _AlternativeUnload { get; set; }
        public bool _UsePricesWithVAT { get; set; }
        public bool _MIPrice { get; set; }
        public bool _ImageFolder { get; set; }
        public bool _TextFolder { get; set; }
        public bool _LastUpdateTime { get; set; }
        public bool _ServerObject { get; set; }
        public bool _ServerObject1 { get; set; }
        public bool _UseInternalID { get; set; }
        public bool _ServerEncoding { get; set; }
        public bool _UsePredictorKey { get; set; }
        public bool _PredictorKey { get; set; }
        public bool _TerminatorKeyCount { get; set; }
        public bool _PredictorKeyCount { get; set; }
        public bool _StringStartIndex { get; set; }
        public bool _StringLengthOut { get; set; }
        public bool _ServerName { get; set; }
        public bool _ServerId { get; set; }
        public bool _ServerType { get; set; }
        public bool _Interface { get; set; }
        public bool _PortNumber { get; set; }
        public bool _BaudRate { get; set; }
        public bool _DataBits { get; set; }
        public bool _Parity { get; set; }
        public bool _StopBit { get; set; }
        public bool _Enabled { get; set; }
        public bool _Started { get; set; }
        public bool _AutoStart { get; set; }
        public bool _IPAddress { get; set; }
        public bool _IPPort { get; set; }
        public bool _MACAddress { get; set; }
        public bool _RequestInterval { get; set; }
        public bool _Permission { get; set; }
        public bool _Clients { get; set; }
        public bool _SupportedInterfaces { get; set; }
        public bool _MultiDevice { get; set; }
        public bool _UsePrefixes { get; set; }
        public bool _UseSuffixes { get; set; }
        public bool _UseTerminatorKey { get; set; }
        public bool _Prefix { get; set; }
        public bool _Suffix { get; set; }
        public bool _TerminatorKey { get; set; }
        public bool _UseExtraSymbols { get; set; }
        public bool _UseEnter { get; set; }
        public bool _ExchangeFolderInbox { get; set; }
        public bool _ExchangeFolderOutbox { get; set; }
        public bool _ExchangeFileIn { get; set; }
        public bool _ExchangeFileOut { get; set; }
        public bool _DatabasePath { get; set; }
        public bool _GlobalExchangeFolder { get; set; }
        public bool _GlobalExchangeFolderIn { get; set; }
        public bool _GlobalExchangeFolderOut { get; set; }
        public bool _StartTime { get; set; }
        public bool _StartTypeSendData { get; set; }
        public bool _StartTypeGetData { get; set; }
        public bool _TimeToSendData { get; set; }
        public bool _TimeToGetData { get; set; }
        public bool _OnlyTimeToSendData { get; set; }
        public bool _OnlyTimeToGetData { get; set; }
        public bool _SendDataInterval { get; set; }
        public bool _GetDataInterval { get; set; }
        public bool _SymbolFilterType { get; set; }
        public bool _ServerActiveState { get; set; }
        public bool _ServerDescription { get; set; }
        public bool _ServerMessage { get; set; }
        public bool _GoodsIDField { get; set; }
        public bool _PartnerIDField { get; set; }
        public bool _KIDField { get; set; }
        public bool _MeasureUnit { get; set; }
        public bool _GoodsGroup { get; set; }
        public bool _StartDate { get; set; }
        public bool _EndDate { get; set; }
        public bool _FTPServerAddress { get; set; }
        public bool _FTPServerPort { get; set; }
        public bool _UserLogin { get; set; }
        public bool _UserPassword { get; set; }
        public bool _GoodsGroupList { get; set; }
        public bool _PartnersGroupsList { get; set; }
        public bool _DocumentTypesList { get; set; }
        public bool _HTTPAddress { get; set; }
        public bool _HTTPPort { get; set; }
        public bool _DecimalPlaces { get; set; }
        public bool _UseDriver { get; set; }
        public bool _ECRSerialNumber { get; set; }
        public bool _Liter { get; set; }
        public bool _Partner { get; set; }
        public bool _Object { get; set; }
        public bool _RecordId { get; set; }
        public string LastMessage { get; set; }
        public string LastErrorMessage { get; set; }
        #endregion

        #region Events
        /// <summary>
        /// Declared with the Handle delegate; nothing in this class raises it except the public
        /// InvokeServerStopped.
        /// </summary>
        public event Handle ServerStopped;

        // Raises the ServerStopped event, if anyone is subscribed.
        public void InvokeServerStopped(EventArgs args)
        {
            // The delegate is copied to a local first, so an unsubscribe from another thread
            // between the null check and the call cannot leave a null to invoke.
            Handle handler = ServerStopped;
            if (handler != null)
                handler(this, args);
        }

        public event Handle ServerActiveStateChanged;

        // Raises the ServerActiveStateChanged event, if anyone is subscribed.
        private void InvokeServerActiveStateChanged(EventArgs args)
        {
            Handle handler = ServerActiveStateChanged;
            if (handler != null)
                handler(this, args);
        }

        public event Handle ServerMessageChanged;

        // Raises the ServerMessageChanged event, if anyone is subscribed.
        public void InvokeServerMessageChanged(EventArgs args)
        {
            Handle handler = ServerMessageChanged;
            if (handler != null)
                handler(this, args);
        }
        #endregion

        /// <summary>
        /// Initialized directly on the field, so a new server reads Stopped without raising
        /// ServerActiveStateChanged; only later assignments through the property notify.
        /// </summary>
        private ServerActiveState serverActiveState = ServerActiveState.Stopped;

        // Start the plugin server
        public virtual void StartWorking()
        {
            // Marks the server Idle and clears the message before the script runs, each assignment
            // raising its change event.
            ServerActiveState = JalreTia.ServerActiveState.Idle;
            ServerMessage = "";
            // Start script before the server
            string beforeScript = "before" + this.ServerName + ".cmd";
            // The script name is relative, so File.Exists and Process resolve it against the
            // current working directory. For example, ServerName "Scale" looks for beforeScale.cmd
            // there.
            if (File.Exists(beforeScript))
                this.StartScript(beforeScript);
        }
        
        // Stop the working of plugin server
        public virtual void StopWorking()
        {
            // Started is cleared before the after-script runs; ServerActiveState only becomes
            // Stopped after the script finishes or is killed.
            Started = false;
            // Start script after the server
            string afterScript = "after" + this.ServerName + ".cmd";
            if (File.Exists(afterScript))
                this.StartScript(afterScript);
            // Assigned after StartScript returns, so the final state is Stopped even if
            // StartScript restored the earlier state.
            ServerActiveState = JalreTia.ServerActiveState.Stopped;
        }


        /// <summary>
        /// The base version returns an empty string; subclasses override it to supply their own log
        /// text.
        /// </summary>
        public virtual string ReportLog()
        {
            return "";
        }

        // Initialize the plugin device
        public virtual void Initialize()
        {

        }

        // Initialize the plugin server
        public virtual void Init()
        {

        }


        // Configuration of the plugin
        public virtual void ConfigServer()
        {

        }

        // Configuration of the driver
        public virtual bool OpenDriverSettings()
        {
            // The base version reports success without opening anything.
            return true;
        }

        public void SetCulture()
        {

        }

        /// <summary>
        /// Sets the defaults a plugin sees before its settings are loaded: 9600 baud, a request
        /// interval of 50, warehouse required and no license required.
        /// </summary>
        public DeviceServer()
        {
            this.DefaultBaudRate = BaudRates.bps9600;
            this.DefaultRequestInterval = 50;
            SetCulture();
            WarehouseRequired = true;
            LicenseRequired = false;
            // One worker per server instance, able to report progress and be cancelled through
            // CancelAsync.
            Worker = new BackgroundWorkerEx();
            Worker.WorkerReportsProgress = true;
            Worker.WorkerSupportsCancellation = true;

            // The handlers are virtual, so these delegates call a subclass's overrides even though
            // they are wired in the base constructor.
            Worker.DoWork += new DoWorkEventHandler(Worker_DoWork);
            Worker.ProgressChanged += new ProgressChangedEventHandler(Worker_ProgressChanged);
            Worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(Worker_RunWorkerCompleted);           
        }

        public BackgroundWorkerEx Worker;

        /// <summary>
        /// In the base version every branch ends without doing anything; subclasses override it to
        /// react to cancellation, errors or normal completion.
        /// </summary>
        public virtual void Worker_RunWorkerCompleted(object sender,
                   RunWorkerCompletedEventArgs e)
        {
            if (e.Cancelled)
            {

            }
            else if (e.Error != null)
            {
                return;
            }
        }

        public virtual void Worker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {

        }

        /// <summary>
        /// Runs on the worker thread until cancellation is requested, reporting progress value 1
        /// about every 10 ms so that ProgressChanged fires repeatedly; an override replaces this
        /// loop with real polling.
        /// </summary>
        public virtual void Worker_DoWork(object sender, DoWorkEventArgs e)
        {
            BackgroundWorkerEx worker = sender as BackgroundWorkerEx;
            
            // The only exit is a pending cancellation, which also marks the run as cancelled in
            // RunWorkerCompleted.
            while (true)
            {
                if (worker != null && worker.CancellationPending)
                {
                    e.Cancel = true;
                    break;
                }
                // The sleep keeps the loop from spinning the CPU, and DoEvents pumps queued window
                // messages on each pass.
                Thread.Sleep(10);
                Application.DoEvents();
                if (worker != null)
                    worker.ReportProgress(1);
            }
        }
        
        /// <summary>
        /// Runs a command script hidden and waits for it while pumping messages. It keeps the
        /// server state Idle for the whole run and uses that state as an abort signal.
        /// </summary>
        private void StartScript(string scriptPath)
        {
            // Remembers the caller's state so it can be put back once the script exits normally.
            ServerActiveState oldState = this.ServerActiveState;
            // Forces Idle, raising ServerActiveStateChanged, so any later change away from Idle
            // can be detected as a request to stop waiting.
            this.ServerActiveState = JalreTia.ServerActiveState.Idle;
            Process startScript = new Process();
            startScript.StartInfo.FileName = scriptPath;
            startScript.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            startScript.StartInfo.CreateNoWindow = true;
            startScript.Start();
            // Busy-waits with DoEvents instead of blocking, so the UI keeps handling messages
            // while the script runs.
            while (!startScript.HasExited)
            {
                // If anything sets another state while the script runs, for example a handler
                // reached through DoEvents, the script process is killed and the method returns
                // early without restoring the saved state.
                if (this.ServerActiveState != JalreTia.ServerActiveState.Idle)
                {
                    startScript.Kill();
                    return;
                }
                Application.DoEvents();
            }
            // Only reached when the script exited by itself; it restores the saved state and
            // raises the change event once more.
            this.ServerActiveState = oldState;
        }
    }    
}

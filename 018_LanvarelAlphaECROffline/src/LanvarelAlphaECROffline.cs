/*
 * Runs a device server on WinForms timers that pushes goods from the WHPro nomenclature to each
 * attached ECR as PLU records, and pulls sale and refund receipts from the ECR journals back into
 * sale or refund documents. StartWorking creates three timers. The send and get timers call
 * SendItems and GetOperations on the configured schedule, and a one-second watchdog stops the
 * server once both timers are marked finished through their Tag. Both transfers begin with
 * ConfigServer, which re-enumerates the attached devices, refills the serial-number-to-device
 * dictionary and rebuilds Clients. The shared deviceBusy flag keeps the two transfers apart,
 * because WaitForECR pumps Windows messages and so lets other timer ticks run in the middle of a
 * transfer.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;
using JalreTia;
using JalreTia.Managers;
using Lanvarel.alpha400Net;
using static Lanvarel.alpha400Net.Journal;
using JalreTia.Operations;

namespace LanvarelAlphaECROffline
{
    public class LanvarelAlphaECROffline : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Lanvarel Alpha ECR Offline";
        /// <summary>
        /// ConfigServer gives every enumerated device this password before calling Open.
        /// </summary>
        private const string defaultPassword = "000400";

        /// <summary>
        /// Rebuilt on each ConfigServer call from the clients whose ECR serial number matched an
        /// enumerated device, plus new clients for unmatched devices; it then replaces Clients.
        /// </summary>
        private List<Client> actualClients;
        /// <summary>
        /// Replaced for every journal receipt in GetOperations by a new sale or refund document.
        /// </summary>
        private WarehouseProOperation Operation;
        private Timer SendDataTimer;
        private Timer GetDataTimer;
        /// <summary>
        /// Polls once a second and calls StopWorking once both data timers have Tag set to true.
        /// </summary>
        private Timer ThreadTimer;
        private EcrExplorer _ecrManager;
        /// <summary>
        /// Keyed by ECR serial number and filled by the latest ConfigServer call; SendItems and
        /// GetOperations look up each client's device here through ECRSerialNumber.
        /// </summary>
        private Dictionary<string, EcrDevice> _ecrDictionary;
        /// <summary>
        /// Held by whichever data-timer tick is working, so the other tick returns at once.
        /// WaitForECR calls DoEvents, which is what lets a second tick fire while a transfer is
        /// still running.
        /// </summary>
        private bool deviceBusy;

        private enum OperationCodes
        {
            Sale = 1,
            Refund = 2,
            PayIn = 3,
            PayOut = 4,
            Annulment = 5,
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        public LanvarelAlphaECROffline()
        {

            // Base-class switches: serial-port, network, prefix/suffix and exchange-file flags are
            // false, while client, ECR serial number, partner, object, goods group and the
            // send/get scheduling flags are true.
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

            _UseDriver = true;
            _ECRSerialNumber = true;
            _Partner = true;
            _Object = true;
            _RecordId = true;
            _StartTypeSendData = true;
            _StartTypeGetData = true;
            _TimeToGetData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _GetDataInterval = true;
            _GoodsGroupList = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;

            MultiDevice = true;

            // USB is the only interface listed.
            List<Interfaces> supportedInterfaces = new List<Interfaces>();
            supportedInterfaces.Add(Interfaces.USB);
            SupportedInterfaces = supportedInterfaces;

            // AssemblyName.ToString gives the full display name, not only the version number.
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        public override void StartWorking()
        {
            base.StartWorking();

            try
            {
                if (!Started)
                {
                    // Leaves Started false and creates no timers when the WHPro instance is still
                    // null after initialisation.
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null) return;

                    // The watchdog starts before the data timers exist. Its first tick comes a
                    // second later, after this method has created them and set their Tags.
                    ThreadTimer = new Timer();
                    ThreadTimer.Interval = 1000;
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

                    InitializeConnection();
                    InitializeGetTimer();
                    // With WithServerStart both data intervals are one second, so the pause puts
                    // the get tick ahead of the send tick.
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();

                    Started = true;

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
            try
            {
                if (Started)
                {
                    // The timers are only stopped. StartWorking builds new ones on the next start.
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();

                    Started = false;

                    base.StopWorking();

                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }

            GC.Collect();
        }

        private void WaitForECR(EcrDevice ecrDevice)
        {
            // Spins on IsBusy while pumping the message loop, so the watchdog and the other data
            // timer can tick during the wait. Afterwards the state is always Working, whatever the
            // caller had set before.
            base.ServerActiveState = ServerActiveState.DataExchange;
            while (ecrDevice.IsBusy)
            {
                System.Windows.Forms.Application.DoEvents();
            }
            base.ServerActiveState = ServerActiveState.Working;
        }

        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        private void InitializeSendTimer()
        {
            SendDataTimer = new System.Windows.Forms.Timer();
            // Cycle repeats every SendDataInterval minutes, for example 15 gives 900000 ms. The
            // exact-time modes poll once a minute, and WithServerStart is overridden below to fire
            // once after one second.
            SendDataTimer.Interval =  StartTypeSendData == StartTypes.Cycle ? (SendDataInterval * 60000) : 60000;
            // Tag holds a boxed bool that the watchdog casts; true means the timer has finished
            // for good. DoNotStart counts as finished at once.
            SendDataTimer.Tag = false;

            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;

            if (StartTypeSendData != StartTypes.DoNotStart)
                SendDataTimer.Start();
            else SendDataTimer.Tag = true;
        }

        private void InitializeGetTimer()
        {
            GetDataTimer = new System.Windows.Forms.Timer();
            // Same scheme as the send timer, with GetDataInterval and StartTypeGetData.
            GetDataTimer.Interval = StartTypeGetData == StartTypes.Cycle ? (GetDataInterval * 60000) : 60000;
            GetDataTimer.Tag = false;

            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;

            if (StartTypeGetData != StartTypes.DoNotStart)
                GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Returns without stopping the timer, so the send is retried at the next tick, and
                // leaves deviceBusy to the tick that owns it.
                if (deviceBusy) return;
                base.ServerActiveState = ServerActiveState.Idle;

                deviceBusy = true;
                // Stopped for the length of the transfer so it can't tick again while WaitForECR
                // pumps messages. Each branch below either restarts it or sets Tag to finished.
                SendDataTimer.Stop();

                switch (StartTypeSendData)
                {
                    case StartTypes.WithServerStart: 
                        SendItems();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle: 
                        SendItems();
                        SendDataTimer.Start();    
                        break;
                    case StartTypes.EveryDayAtExactTime:
                        // Compares hours and minutes only, so with one-minute polling the send
                        // runs on the tick that lands in that minute, once a day.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm")) SendItems();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        // Once the minute matches, the send runs and the timer is marked finished;
                        // until then it keeps polling every minute.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendItems();
                            SendDataTimer.Tag = true;
                        }
                        else SendDataTimer.Start();
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }

            // Reached after the work is done or an exception is logged; the early busy return
            // above skips it.
            deviceBusy = false;
        }

        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Mirrors SendDataTimerTick, but calls GetOperations and uses the get schedule and
                // time.
                if (deviceBusy) return;
                deviceBusy = true;

                base.ServerActiveState = ServerActiveState.Idle;

                GetDataTimer.Stop();

                switch (StartTypeGetData)
                {
                    case StartTypes.WithServerStart:
                        GetOperations();
                        GetDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:
                        GetOperations();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.EveryDayAtExactTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm")) GetOperations();
                        GetDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetOperations();
                            GetDataTimer.Tag = true;
                        }
                        else GetDataTimer.Start();
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }

            deviceBusy = false;
        }

        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            // Stops the server only when both timers are finished, for example with
            // WithServerStart after each has run once, or with DoNotStart on one and the other
            // done.
            if ((bool)SendDataTimer.Tag == true && (bool)GetDataTimer.Tag == true)
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }
        }

        public override bool OpenDriverSettings()
        {
            // Shows nothing; it reports success straight away.
            return true;
        }

        public override void Init()
        {
            base.Init();
        }

        public override void ConfigServer()
        {
            bool FoundDevice = false;

            try
            {
                // A new explorer is made on every call, so each send or get sees the devices
                // attached at that moment.
                _ecrManager = new EcrExplorer();

                DeviceCollection col = _ecrManager.GetDevices();
                _ecrDictionary = new Dictionary<string, EcrDevice>();

                actualClients = new List<Client>();

                // Points the global collection at the current list so CreateSection in AddClient
                // runs against it; it is reassigned once the list is rebuilt.
                GlobalData.CurrentClientCollection = Clients;

                foreach (DeviceInfo info in col)
                {
                    EcrDevice device = this._ecrManager.CreateInstance(info);
                    device.Password = defaultPassword;

                    try
                    {
                        device.Open();

                        // Clients is not reassigned until after the loop. When it starts empty,
                        // every device takes this branch and gets a new client.
                        if (Clients.Count == 0)
                        {
                            AddClient(device.SerialNum);

                            device.Close();

                            // Dictionary.Add throws for a second device with the same serial
                            // number, and the catch below handles it.
                            _ecrDictionary.Add(device.SerialNum, device);
                            continue;
                        }
                        // Every client carrying this serial number is kept, so duplicate clients
                        // survive the rebuild.
                        foreach (Client client in Clients)
                        {
                            if (client.ECRSerialNumber != device.SerialNum)
                            {
                            }
                            else
                            {
                                FoundDevice = true;
                                actualClients.Add(client);
                            }
                        }
                        if (!FoundDevice)
                        {
                            AddClient(device.SerialNum);

                        }
                        // Reset so that the next device starts out unmatched.
                        FoundDevice = false;
                        device.Close();
                        _ecrDictionary.Add(device.SerialNum, device);
                    }
                    catch (Exception ex)
                    {
                        // A failure on any one device stops the server and returns before Clients
                        // is replaced, leaving the dictionary partly filled.
                        ServerActiveState = ServerActiveState.ServerError;
                        Logger.RegisterMessage(this, ex);
                        StopWorking();
                        return;
                    }
                }

                // Configured clients whose serial number matched no attached device drop out here.
                Clients = actualClients;
                GlobalData.CurrentClientCollection = this.Clients;
                GlobalData.SectionManager.RefreshConfig();

            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
        }

        private void AddClient(string clientName)
        {
            Client client = new Client();
            client.ECRSerialNumber = clientName;
            actualClients.Add(client);
            // Each new client gets its own section through the section manager.
            GlobalData.SectionManager.CreateSection(client);
        }

        /// <summary>
        /// Keeps only the characters '0' to '9' in order, for example "ab-12 3" gives "123". Input
        /// with no digits gives "0".
        /// </summary>
        string GetDigits(string argString)
        {
            string F = "";
            for (int I = 0; I < argString.Length; ++I)
                if (argString[I] >= '0' && argString[I] <= '9')
                    F = F + argString[I];
            if (F == "")
                F = "0";
            return F;
        }

        private void SendItems()
        {
            // Re-enumerates the devices and rebuilds Clients before every send.
            ConfigServer();

            string GoodGroupIDs = GoodsGroupsIDList;

            // Does nothing while the state is DataProcessing.
            if (ServerActiveState == ServerActiveState.DataProcessing) return;

            ServerActiveState = ServerActiveState.LoadDataToDevice;

            if (GlobalData.WHPro == null) return;

            foreach (Client client in Clients)
            {
                // A client is served only when both its Object and Partner are found; the empty
                // branch skips it.
                if (!(GlobalData.WHPro.objects.Find(client.Object) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found))
                { }
                else
                {
                    if (GlobalData.WHPro.partners.Find(client.Partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found) continue;

                    // Marks whether the current good's first barcode starts with 28 or 24, which
                    // suppresses the extra barcodes below.
                    bool isP = false;
                    EcrDevice ecrDevice = null;

                    try
                    {
                        // Throws when the serial number is not in the dictionary. The catch logs
                        // it and the loop moves to the next client.
                        ecrDevice = this._ecrDictionary[client.ECRSerialNumber];
                        ecrDevice.Open();

                        WaitForECR(ecrDevice);

                        // Loads the device's PLU list into EcrPLU. The list is edited in memory
                        // for all goods and written back once by WritePLU.
                        ecrDevice.ReadPLU();

                        WaitForECR(ecrDevice);

                        if (ecrDevice.EcrPLU != null)
                        {
                            foreach (System.Data.DataRow item in GlobalData.WHPro.goods.NomenclatureDataSet.Tables["goods"].Rows)
                            {
                                long result = 0;
                                // Rows whose Code is not a whole number are skipped.
                                if (!long.TryParse(item["Code"].ToString(), out result)) continue;

                                // The lines below read the found good through goods.Good, and an
                                // empty Code there causes a skip.
                                GlobalData.WHPro.goods.Find((string)item["Code"]);

                                if (string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.Code)) continue;

                                // The group ID must appear with a comma on each side, so
                                // GoodsGroupsIDList has to start and end with a comma for its
                                // first and last IDs to match.
                                if (!GoodGroupIDs.Contains("," + GlobalData.WHPro.goods.Good.GroupID + ",")) continue;

                                PluRecord plu = ecrDevice.AllocatePLURecord();
                                WaitForECR(ecrDevice);

                                plu.Name = GlobalData.WHPro.goods.Good.Name;
                                // Group IDs below 1, such as 0, go to department 1.
                                plu.Dept = GlobalData.WHPro.goods.Good.GroupID < 1 ? 1 : GlobalData.WHPro.goods.Good.GroupID;
                                plu.Type = DEPARTMENT_TYPE.INACTIVE;
                                plu.Price = (decimal)GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good);
                                // VAT group n sets bit n-1, for example group 3 gives 1 << 2 = 4,
                                // and zero or negative gives 0. The byte cast keeps only the low
                                // eight bits, so group 9 (256) also gives 0.
                                plu.Nalog = (DEPARTMENT_NALOG)(byte)(GlobalData.WHPro.goods.Good.VATGroupID > 0 ? 1 << (GlobalData.WHPro.goods.Good.VATGroupID - 1) : 0);

                                string barcode = GlobalData.WHPro.goods.Good.BarCode1;
                                if (!string.IsNullOrEmpty(barcode))
                                {
                                    barcode = GetDigits(barcode);
                                    // Cuts the digits to thirteen or pads them on the left with
                                    // zeros, for example "12345" becomes "0000000012345".
                                    barcode = barcode.Length >= 13 ? barcode.Substring(0, 13) : barcode.PadLeft(13, '0');

                                    if (barcode.Substring(0, 2) == "28" || barcode.Substring(0, 2) == "24")
                                    {
                                        isP = true;
                                    }else {
                                        isP = false;
                                    }

                                    plu.BarCode = barcode;
                                }

                                // Also catches a first barcode with no digits, since GetDigits
                                // then returns "0", which pads to thirteen zeros.
                                if (plu.BarCode == "0000000000000")
                                {
                                    // Builds a thirteen-digit barcode from the good's code. For
                                    // example, code 42 gives 10000000000042, and dropping the
                                    // leading 1 leaves "0000000000042"; this holds for codes below
                                    // 10^13.
                                    plu.BarCode = (10000000000000 + Convert.ToInt64(GlobalData.WHPro.goods.Good.Code)).ToString().Substring(1, 13);
                                }

                                // Any record already holding this barcode is removed before the
                                // add, so each barcode appears once in the list.
                                PluRecord record = ecrDevice.EcrPLU[plu.BarCode];

                                if (record != null)
                                {
                                    ecrDevice.EcrPLU.Remove(record);
                                    WaitForECR(ecrDevice);
                                }

                                ecrDevice.EcrPLU.Add(plu);

                                WaitForECR(ecrDevice);

                                // Only goods without the 28/24 prefix get extra records for
                                // BarCode2 and BarCode3, and those codes are used as stored,
                                // without the digit filter and padding applied to BarCode1.
                                if (!isP)
                                {
                                    if (!string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.BarCode2))
                                    {
                                        plu = CopyPLURecord(ecrDevice, plu);
                                        plu.BarCode = GlobalData.WHPro.goods.Good.BarCode2;

                                        record = ecrDevice.EcrPLU[plu.BarCode];

                                        if (record != null)
                                        {
                                            ecrDevice.EcrPLU.Remove(record);
                                            WaitForECR(ecrDevice);
                                        }

                                        ecrDevice.EcrPLU.Add(plu);
                                    }

                                    if (!string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.BarCode3))
                                    {
                                        plu = CopyPLURecord(ecrDevice, plu);
                                        plu.BarCode = GlobalData.WHPro.goods.Good.BarCode3;

                                        record = ecrDevice.EcrPLU[plu.BarCode];

                                        if (record != null)
                                        {
                                            ecrDevice.EcrPLU.Remove(record);
                                            WaitForECR(ecrDevice);
                                        }

                                        ecrDevice.EcrPLU.Add(plu);
                                    }
                                }
                            }

                            // Sends the whole edited list to the device in one write, after every
                            // good has been processed.
                            ecrDevice.WritePLU();
                            WaitForECR(ecrDevice);
                        }

                        ecrDevice.Close();


                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                        if (ecrDevice != null) ecrDevice.Close();
                    }
                }
            }

            ServerActiveState = ServerActiveState.Idle;
        }

        // Each alternative barcode gets a record of its own; the record added before keeps its barcode.
        private PluRecord CopyPLURecord(EcrDevice ecrDevice, PluRecord plu)
        {
            // Takes name, department, type, price and tax from the given record and leaves the
            // barcode for the caller to set.
            PluRecord copy = ecrDevice.AllocatePLURecord();
            WaitForECR(ecrDevice);
            copy.Name = plu.Name;
            copy.Dept = plu.Dept;
            copy.Type = plu.Type;
            copy.Price = plu.Price;
            copy.Nalog = plu.Nalog;
            return copy;
        }

        private void GetOperations()
        {
            // The device list and clients are refreshed before every read, as in SendItems.
            ConfigServer();

            if (ServerActiveState == ServerActiveState.DataProcessing) return;

            ServerActiveState = ServerActiveState.UnloadDataFromDevice;

            EcrDevice ecrDevice = null;

            if (GlobalData.WHPro == null) return;

            foreach (Client client in Clients)
            {

                if (!(GlobalData.WHPro.objects.Find(client.Object) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found))
                { }
                else
                {
                    if (GlobalData.WHPro.partners.Find(client.Partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found) continue; 

                    try
                    {
                        ecrDevice = this._ecrDictionary[client.ECRSerialNumber];

                        if (ecrDevice != null)
                        {
                            ecrDevice.Open();

                            WaitForECR(ecrDevice);

                            // The PLU list and journal are both read before any receipt is
                            // handled. When either is null the client is skipped, and the finally
                            // block still closes the device.
                            ecrDevice.ReadPLU();
                            WaitForECR(ecrDevice);

                            ecrDevice.ReadJournal();
                            WaitForECR(ecrDevice);

                            if (ecrDevice.EcrPLU == null || ecrDevice.EcrJournal == null) continue;

                            string ecrid = ecrDevice.SerialNum;

                            using (System.Collections.Generic.IEnumerator<Receipt> enumerator = ecrDevice.EcrJournal.Receipts.GetEnumerator())
                            {
                                while (enumerator.MoveNext())
                                {
                                    Receipt receipt = enumerator.Current;

                                    // Becomes the document number expected for the new sale or
                                    // refund, and is written into the receipt log row.
                                    int recordID = 0;
                                    int receiptId = receipt.Number;
                                    DateTime receiptdate = receipt.Date;
                                    string description = "";
                                    double totalec = 0;

                                    // Taken per receipt and written with the log row.
                                    int currentUserId = GlobalData.WHPro.activeUser.ID;
                                    DateTime currentDateTime = DateTime.Now;

                                    // Skips receipts already logged under the same number, date
                                    // and device serial, so reading the same journal again does
                                    // not post them twice.
                                    if (GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM ecrreceipts WHERE ReceiptID = ? AND ReceiptDate = ? AND ECRID = ? ", receiptId, receiptdate, ecrid) != null) continue;
                                    // Only receipts of the Sale type are imported; within them,
                                    // the flags decide between a sale and a refund.
                                    if (receipt.Type.Type != ReceiptTypeEnum.Sale) continue;


                                    int OperType;
                                    int ReceiptType;

                                    // Reversal becomes a refund document and Normal a sale. Any
                                    // other flag skips the receipt, so nothing is saved or logged
                                    // for it.
                                    switch (receipt.Type.Flags)
                                    {
                                        case ReceiptFlagsEnum.Reversal:

                                            Operation = new RefundOperation(GlobalData.WHPro);
                                            ((RefundOperation)Operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                                            OperType = (int)MIOperation.Refund;
                                            ReceiptType = (int)MIReceiptType.Refund;
                                            // Read before Save and stored with the receipt row.
                                            recordID = Operation.whPro.refund.GetSupposedNextAcct();
                                            break;
                                        case ReceiptFlagsEnum.Normal:

                                            Operation = new SaleOperation(GlobalData.WHPro);
                                            ((SaleOperation)Operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                                            OperType = (int)MIOperation.Sale;
                                            ReceiptType = (int)MIReceiptType.Sale;
                                            recordID = Operation.whPro.sale.GetSupposedNextAcct();
                                            break;
                                        default:
                                            continue;
                                    }

                                    // The document is dated with the receipt's date, not the
                                    // import time.
                                    Operation.DocDate = receiptdate;

                                    foreach (ReceiptItem item in receipt.Items)
                                    {

                                        string barcode = "";
                                        double quantity = 0;
                                        double price = 0;
                                        double disc_markup = 0;
                                        double cost = 0;

                                        bool GoodIsFinded = false;

                                        switch (item.Type.Type)
                                        {
                                            case ItemTypeEnum.Null:
                                                break;
                                            case ItemTypeEnum.PLU:
                                                // Returned and cancelled lines are left out of the
                                                // document and the total.
                                                if (item.Type.Flags == ItemFlagsEnum.RETURN || item.Type.Flags == ItemFlagsEnum.CANCEL) break;

                                                // Parsing through Int64 drops leading zeros, so
                                                // "0000000000042" becomes "42". When no good has
                                                // that barcode, the Find fallback below treats it as
                                                // a good code.
                                                barcode = Convert.ToInt64(((ReceiptItemSellPlu)item).PluRec.BarCode).ToString();
                                                if (GlobalData.WHPro.goods.FindByBarcode(barcode))
                                                {
                                                    GoodIsFinded = true;
                                                }
                                                else
                                                {

                                                    GoodIsFinded = GlobalData.WHPro.goods.Find(barcode) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found;
                                                }

                                                if (GoodIsFinded)
                                                {
                                                    // Per-unit amount actually charged. For example,
                                                    // Cost 18 for Count 2 gives 9.
                                                    cost = (double)((ReceiptItemCost)(ReceiptItemSellPlu)item).Cost / (double)((ReceiptItemSellPluCount)item).Count;
                                                    price = (double)((ReceiptItemSellPlu)item).PluRec.Price;
                                                    // Percentage below the PLU price, for example price
                                                    // 10 and unit cost 9 give 10, while unit cost 11
                                                    // gives -10. It stays 0 when the price is 0.
                                                    if (price != 0) disc_markup = Math.Round((1 - cost / price) * 100, 2);

                                                    quantity = (double)((ReceiptItemSellPluCount)item).Count;
                                                    // Sums the full line Cost of matched goods only;
                                                    // unmatched lines add nothing to the logged total.
                                                    totalec += (double)((ReceiptItemCost)(ReceiptItemSellPlu)item).Cost;
                                                }

                                                break;
                                            case ItemTypeEnum.Department:

                                                // Department lines are imported only when they carry
                                                // a PLU.
                                                if (item.Type.IsPLU)
                                                {

                                                    if (item.Type.Flags == ItemFlagsEnum.RETURN || item.Type.Flags == ItemFlagsEnum.CANCEL) break;

                                                    barcode = Convert.ToInt64(((ReceiptItemSellPlu)item).PluRec.BarCode).ToString();
                                                    if (GlobalData.WHPro.goods.FindByBarcode(barcode))
                                                    {
                                                        GoodIsFinded = true;
                                                    }
                                                    else
                                                    {

                                                        GoodIsFinded = GlobalData.WHPro.goods.Find(barcode) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found;
                                                    }

                                                    if (GoodIsFinded)
                                                    {
                                                        // A department line counts as one unit at its whole
                                                        // Cost.
                                                        cost = (double)((ReceiptItemSellPlu)item).Cost;
                                                        price = (double)((ReceiptItemSellPlu)item).PluRec.Price;
                                                        if (price != 0) disc_markup = Math.Round((1 - cost / price) * 100, 2);

                                                        quantity = 1;
                                                        totalec += (double)((ReceiptItemSellPlu)item).Cost;
                                                    }
                                                }
                                                break;
                                            // This and the remaining item types are ignored and
                                            // add nothing to the document or the total.
                                            case ItemTypeEnum.PLUBarcode:

                                                break;

                                            case ItemTypeEnum.Discount:
                                            case ItemTypeEnum.Markup:

                                                break;

                                            case ItemTypeEnum.Comment:

                                                break;

                                            case ItemTypeEnum.MoneyIn:

                                                break;

                                            case ItemTypeEnum.MoneyOut:

                                                break;

                                            case ItemTypeEnum.Cashless1:
                                            case ItemTypeEnum.Cashless2:

                                                break;

                                            case ItemTypeEnum.BarcodePrinted:

                                                break;

                                            case ItemTypeEnum.ZReset:

                                                break;

                                            case ItemTypeEnum.XReset:
                                            case ItemTypeEnum.FiscalMemoryReset:
                                            case ItemTypeEnum.ECRReset:
                                            case ItemTypeEnum.ECRAbort:

                                                break;

                                            case ItemTypeEnum.MoneyFromDevice:

                                                break;
                                        }

                                        // Lines whose good was not found are left out of the
                                        // document.
                                        if (GoodIsFinded) Operation.AddByBarcode(barcode, quantity, price, disc_markup);
                                    }


                                    // The receipt is logged only after a successful Save. A failed
                                    // save leaves it unlogged, so the next run tries it again.
                                    if (Operation.Save())
                                    {
                                        // This row is what the duplicate check above looks for on
                                        // later runs; Description is always empty.
                                        GlobalData.WHPro.dbApp.ExecuteScalar("INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) VALUES(?,?,?,?,?,?,?,?,?,?)",
                                            OperType,
                                            recordID,
                                            receiptId,
                                            receiptdate,
                                            ReceiptType,
                                            ecrid,
                                            description,
                                            totalec,
                                            currentUserId,
                                            currentDateTime);
                                    }

                                }
                            }

                            ecrDevice.Close();
                        }


                    }
                    catch (Exception ex)
                    {
                        if (ecrDevice != null) ecrDevice.Close();
                        Logger.RegisterMessage(this, ex);
                    }
                    finally
                    {
                        if (ecrDevice != null)
                        {
                            ecrDevice.Close();
                        }
                    }
                }
            }



            // Set after all clients are processed, whether or not any of them failed.
            ServerActiveState = ServerActiveState.Idle;
        }
    }
}

/*
 * Runs a device server that moves goods between the warehouse data held in GlobalData.WHPro and a
 * cash register driven through the Mini_OffOLE component over a serial port. StartWorking creates
 * the register object and three Windows Forms timers: a send timer that pushes the selected goods
 * groups to the register, a get timer that reads per-item sale and refund counters back and saves
 * them as sale and refund documents, and a one-second watchdog. Each timer's Tag turns true once
 * that timer will not run again, and the watchdog calls StopWorking when both tags are true. The
 * send and get handlers share the deviceBusy flag so that only one register session is open at a
 * time. Each transfer opens a session with the user and password taken from IDString, resolves the
 * configured object and partner, walks the goods table and closes the session.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using Telbebex.Common;
using JalreTia;
using JalreTia.Operations;
using JalreTia.Managers;
using Telbebex.Common.CommonModule;
using System.Windows.Forms;

namespace UnisystemMiniOffline
{
    /// <summary>
    /// X-Device server
    /// </summary>
    public class UnisystemECRMiniOffline : DeviceServer
    {
        #region Properties
        private enum OperationCodes
        {
            Sale = 1,
            Refund = 2,
            PayIn = 3,
            PayOut = 4,
            Annulment = 5
        }

        /// <summary>
        /// Returned by ToString, so this is the name under which the server is shown.
        /// </summary>
        public const string SERVER_TYPE_NAME = "Unisystem Mini ECR Offline";
        
        /// <summary>
        /// Together with Operation, this field is not read or written by the methods below.
        /// </summary>
        List<Client> actualClients;
        protected WarehouseProOperation Operation;
        System.Windows.Forms.Timer SendDataTimer;
        System.Windows.Forms.Timer GetDataTimer; 
        System.Windows.Forms.Timer ThreadTimer;
        
        /// <summary>
        /// Set by whichever transfer tick is running. Application.DoEvents inside the item loops
        /// can deliver other timer ticks before the running tick finishes, and this flag makes
        /// those ticks return at once.
        /// </summary>
        bool deviceBusy = false;

        /// <summary>
        /// Register driver object, created in StartWorking and used by both transfer methods for
        /// sessions and item calls.
        /// </summary>
        Mini_OffOLE.IOffLine _ecr;

        #endregion

        /// <summary>
        /// Return name of server
        /// </summary>
        /// <returns>string</returns>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        /// <summary>
        /// Initializes the server settings
        /// </summary>
        public UnisystemECRMiniOffline()
        {
            // Each underscore flag set to true enables the matching setting for this server type
            // in the base DeviceServer.
            _AutoStart = true;
            _Enabled = true;
            _Interface = true;
            _MultiDevice = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _ECRSerialNumber = true;
            _Partner = true;
            _Object = true;
            _RecordId = true;
            _PortNumber = true;
            _BaudRate = true;
            _IDString = true;
            _StartTypeSendData = true;
            _StartTypeGetData = true;
            _TimeToGetData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _GetDataInterval = true;
            _GoodsGroupList = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            _ServerObject = true;
            _ServerPartner = true;
            MultiDevice = true;

            // Only a serial connection is offered, which matches the PortNumber and BaudRate
            // passed to OpenSes_.
            SupportedInterfaces = new List<Interfaces>() { Interfaces.Serial};
            Encoding Codepage = Encoding.GetEncoding(866);

            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Start server
        /// </summary>
        public override void StartWorking()
        {
            // The base class runs first, even when the server is already started.
            base.StartWorking();
            try
            {
                if (!Started)
                {
                    GlobalData.WHProInit(true);
                    // When the warehouse data cannot be initialised, the method returns with
                    // Started still false, so a later call retries.
                    if (GlobalData.WHPro == null)
                        return;


                    _ecr = new Mini_OffOLE.OffLine();
                    // Started is set before the timers exist, so a StopWorking caused by an
                    // exception below still runs its stop logic.
                    Started = true;

                    //Timer for controling the operations and stopping the server with any errors in case
                    ThreadTimer = new System.Windows.Forms.Timer() { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

                    InitializeConnection();
                    // The get timer is created before the send timer, with a short pause between
                    // them. With both set to WithServerStart, the get tick is therefore due first.
                    InitializeGetTimer();
                    System.Threading.Thread.Sleep(100);
                    InitializeSendTimer();
                    
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                // A failure during startup shuts the server down again. Any further exception
                // inside StopWorking is logged there, and the state becomes ServerError.
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Stop the server
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    // Clearing Started first makes a second call, for example from the watchdog,
                    // skip the block.
                    Started = false;
                    base.StopWorking();
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;
                    ServerActiveState = ServerActiveState.Stopped;
                    Started = false;

                    Logger.RegisterMessage(this, "Stopped");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                ServerActiveState = ServerActiveState.ServerError;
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
            // The success flag is not used after it is set.
            Boolean success = false;
        }

        private void InitializeSendTimer()
        {
            // Timer for sending goods to ECR
            SendDataTimer = new Timer() { Interval = StartTypeSendData == StartTypes.Cycle ? this.SendDataInterval * 60000 : 60000, Tag = false };
            // WithServerStart fires once about a second after startup.
            if (StartTypeSendData == StartTypes.WithServerStart)
                SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            // For DoNotStart the timer never runs and is marked finished at once, so the watchdog
            // needs only the other timer to finish before it stops the server.
            if (StartTypeSendData != StartTypes.DoNotStart)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }

        private void InitializeGetTimer()
        {
            // Timer for getting from ECR
            GetDataTimer = new Timer() { Interval = StartTypeGetData == StartTypes.Cycle ? this.GetDataInterval * 60000 : 60000, Tag = false };
            if (StartTypeGetData == StartTypes.WithServerStart)
                GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.DoNotStart)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true;
        }

        void SendDataTimerTick(object sender, EventArgs e)
        {			
            // Exclude the possibility of starting the operation of sending repeated while working
            if (deviceBusy) return;
            deviceBusy = true;
            // The timer is stopped while the transfer runs, so the next interval is counted from
            // the end of this work and not from its start.
            SendDataTimer.Stop();

            switch (StartTypeSendData)
            {
                // The one-shot mode marks the timer finished and does not restart it.
                case StartTypes.WithServerStart:
                    SendItems();
                    SendDataTimer.Tag = true;
                    break;
                case StartTypes.Cycle:
                    SendItems();
                    SendDataTimer.Start();
                    break;
                // Times are compared as "HH:mm" strings, so a tick anywhere inside the configured
                // minute triggers the send, and the timer is restarted for the next day.
                case StartTypes.EveryDayAtExactTime:
                    if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                        SendItems();
                    SendDataTimer.Start();
                    break;
                // The full date and minute must match. After a successful send the timer is marked
                // finished, and until then it keeps polling each minute.
                case StartTypes.ExactDateTime:
                    if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                    {
                        SendItems();
                        SendDataTimer.Tag = true;
                    }
                    else
                        SendDataTimer.Start();
                    break;
            }
            // Cleared only after the switch, so a tick arriving during SendItems through DoEvents
            // finds the flag still set.
            deviceBusy = false;
        }

        /// <summary>
        /// Reads register data on the same schedule rules as SendDataTimerTick, using the get
        /// settings and GetOperations.
        /// </summary>
        void GetDataTimerTick(object sender, EventArgs e)
        {
            // Exclude the possibility of starting the operation of get repeated while working
            if (deviceBusy) return;
            deviceBusy = true;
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
                    if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                        GetOperations();
                    GetDataTimer.Start();
                    break;
                case StartTypes.ExactDateTime:
                    if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                    {
                        GetOperations();

                        GetDataTimer.Tag = true;
                    }
                    else
                        GetDataTimer.Start();
                    break;
            }
            deviceBusy = false;
        }

        void ThreadTimerTick(object sender, EventArgs e)
        {
            // The watchdog stops itself and restarts only while at least one transfer timer may
            // still run.
            ThreadTimer.Stop();

            // Both tags hold booleans from the moment the transfer timers are created, so the
            // casts expect those timers to exist. Once both are finished, the server stops itself.
            if ((Boolean)SendDataTimer.Tag && (Boolean)GetDataTimer.Tag)
            {
                StopWorking();
            }
            else
            {
                ThreadTimer.Start();
            }
        }

        /// <summary>
        /// Receives the out values of GetGoods_ for one article: the stored item data, plus sold
        /// and disbursed quantities and sums.
        /// </summary>
        class _Item
        {
            public int Artic;
            public string GoodsCode;
            public string Name;
            public double Price;
            public double Quantity;
            public int Dep;
            public int TaxGroup;
            public double Qnt_Sale;
            public double Sum_Sale;
            public double Qnt_Disburse;
            public double Sum_Disburse;
            public int Sale1;

            public override string ToString()
            {
                // Writes all twelve fields separated by semicolons, with a trailing semicolon
                // after the last one.
                return string.Format("{0};{1};{2};{3};{4};{5};{6};{7};{8};{9};{10};{11};",  Artic, GoodsCode, Name, Price, Quantity, 
                                                                                            Dep, TaxGroup, Qnt_Sale, Sum_Sale, Qnt_Disburse, Sum_Disburse, Sale1);
            }
        };

        /// <summary>
        /// Replaces the register's goods list with the goods of the selected groups for the
        /// configured object.
        /// </summary>
        private void SendItems()
        {
            string user;
            string pass; 
            try
            {
                // IDString is expected as "user;password". A value with no semicolon makes the
                // index 1 access throw, and that is logged before the method returns without
                // opening a session.
                user = IDString.Split(';')[0];
                pass = IDString.Split(';')[1];
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message);
                return;
            }

            // Open connection
            Boolean resultECR = _ecr.OpenSes_(PortNumber, BaudRate, user, pass);
            if (!resultECR)
            {
                Logger.RegisterMessage(this, _ecr.LastErr.ToString());
                return;
            }

            string goodsGroups = this.GoodsGroupsIDList;
            // The register's goods are deleted before loading. A failed delete is only logged, and
            // loading goes on.
            resultECR = _ecr.DelAllGds_();
            if (!resultECR)
            {
                Logger.RegisterMessage(this, _ecr.LastErr.ToString());
            }

            // The object and partner lookups also make them the current records used below. If
            // either is not found, the open session is closed before returning.
            if( GlobalData.WHPro.objects.Find(this.ServerObject)!= Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
            {
                _ecr.CloseSes_(user, pass);
                return;
            }
            
            if( GlobalData.WHPro.partners.Find(this.ServerPartner)!= Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
            {
                _ecr.CloseSes_(user, pass);
                return;
            }
            
            // Loads the goods of the current object into the goods table, and SetDisplayPriceOut
            // then sets the output prices for that object through the ref argument.
            GlobalData.WHPro.goods.Load(GlobalData.WHPro.objects.Object.ID);//load all goods
            TObject obj = GlobalData.WHPro.objects.Object;
            GlobalData.WHPro.SetDisplayPriceOut(ref obj);
        
            int articCode = 0;
            try
            {
                foreach (DataRow row in GlobalData.WHPro.goods.NomenclatureDataSet.Tables["goods"].Rows)
                {
                    // Keeps the form message loop responsive during a long upload. It is also the
                    // point where other timer ticks can arrive, which deviceBusy guards against.
                    Application.DoEvents();
                    // Makes the row's goods item the current Good that the checks below read.
                    GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"]));
                    if (string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.Code))
                    {
                        Logger.RegisterMessage(this, string.Format("Ошибка в параметрах товара Код:{0}, Наименование:{1}", GlobalData.WHPro.goods.Good.Code, GlobalData.WHPro.goods.Good.Name));
                        continue;
                    }

                    // GoodsGroupsIDList is matched with commas on both sides, so it must start and
                    // end with a comma. For example, ",3,12," matches group 12 but not group 2.
                    if (!goodsGroups.Contains("," + GlobalData.WHPro.goods.Good.GroupID + ","))
                        continue;

                    // Only goods whose code parses as an int are sent, because that number becomes
                    // the register article.
                    if (!int.TryParse(GlobalData.WHPro.goods.Good.Code, out articCode))
                        continue;

                    // Two fixed substrings are removed from the first barcode before it is sent.
                    string barcode = GlobalData.WHPro.goods.Good.BarCode1.Replace("ww.wwwc", "").Replace("ww.wwwwc","");
                    // Names are cut to their first 20 characters. A 25-character name keeps 20.
                    string name = GlobalData.WHPro.goods.Good.Name.Length > 20 ? GlobalData.WHPro.goods.Good.Name.Substring(0, 20) : GlobalData.WHPro.goods.Good.Name;

                    // Sends the article, barcode, name, output price and VAT group ID. A rejected
                    // item is logged and skipped, and the loop continues.
                    resultECR = _ecr.SetGoods_(articCode, barcode, name, GlobalData.WHPro.goods.Good.PriceOut, 0, 1, GlobalData.WHPro.goods.Good.VATGroupID, 0);
                    if (!resultECR)
                    {
                        Logger.RegisterMessage(this, string.Format("Товар {0} {1} не загружен", GlobalData.WHPro.goods.Good.Code, GlobalData.WHPro.goods.Good.Name));
                        continue;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception ends the upload loop early, but the session is still closed below.
                Logger.RegisterMessage(this, ex);
            }

            // Closes the session on the normal path and after an exception in the loop.
            _ecr.CloseSes_(user, pass);
        }

        /// <summary>
        /// Reads per-article counters from the register and records them as one sale and one refund
        /// document for the configured partner and object.
        /// </summary>
        private void GetOperations()
        {
            string goodsGroups = this.GoodsGroupsIDList;
            string user;
            string pass;
            try
            {
                user = IDString.Split(';')[0];
                pass = IDString.Split(';')[1];
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex.Message);
                return;
            }

            // Open connection
            Boolean resultECR = _ecr.OpenSes_(PortNumber, BaudRate, user, pass);
            if (!resultECR)
            {
                Logger.RegisterMessage(this, _ecr.LastErr.ToString());
                return;
            }

            if (GlobalData.WHPro.objects.Find(this.ServerObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
            {
                _ecr.CloseSes_(user, pass);
                return;
            }

            if (GlobalData.WHPro.partners.Find(this.ServerPartner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.OK)
            {
                _ecr.CloseSes_(user, pass);
                return;
            }

            TPartner partner = GlobalData.WHPro.partners.Partner;

            // Both documents are built from the current partner and object found just above, and
            // rows are added to them per article.
            SaleOperation saleOperation = new SaleOperation(GlobalData.WHPro);      
            saleOperation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
            RefundOperation refundOperation = new RefundOperation(GlobalData.WHPro);
            refundOperation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);

            int articCode = 0;
            try
            {
                // Walks the goods table as it is currently filled in the warehouse nomenclature,
                // with the same code, group and article filters as SendItems.
                foreach (DataRow row in GlobalData.WHPro.goods.NomenclatureDataSet.Tables["goods"].Rows)
                {
                    Application.DoEvents();
                    GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"]));
                    if (string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.Code))
                    {
                        Logger.RegisterMessage(this, string.Format("Ошибка в параметрах товара Код:{0}, Наименование:{1}", GlobalData.WHPro.goods.Good.Code, GlobalData.WHPro.goods.Good.Name));
                        continue;
                    }

                    if (!goodsGroups.Contains("," + GlobalData.WHPro.goods.Good.GroupID + ","))
                        continue;

                    if (!int.TryParse(GlobalData.WHPro.goods.Good.Code, out articCode)) 
                        continue;

                    _Item item = new _Item();
                    item.Artic = articCode;
                    // Asks the register for the article by its number as a string. The out values
                    // fill the item, including Artic, which overwrites the value assigned just
                    // before.
                    resultECR = _ecr.GetGoods_(articCode.ToString(), 0, out item.Artic, out item.GoodsCode, out item.Name, out item.Price, out item.Quantity, out item.Dep,
                        out item.TaxGroup, out item.Qnt_Sale, out item.Sum_Sale, out item.Qnt_Disburse, out item.Sum_Disburse, out item.Sale1);
                    if (!resultECR)
                    {
                        Logger.RegisterMessage(this, string.Format("Данные по товару {0} {1} не получены!", GlobalData.WHPro.goods.Good.Code, GlobalData.WHPro.goods.Good.Name));
                        continue;
                    }

                    // The sale row gets the average unit price. For example, 4 units totalling
                    // 10.00 give a price of 2.50. The greater-than-zero test keeps the division
                    // away from zero quantities.
                    if (item.Qnt_Sale > 0)
                    {                        
                        saleOperation.AddByID(Convert.ToInt32(row["ID"]), item.Qnt_Sale, (item.Sum_Sale/item.Qnt_Sale));
                    }


                    
                    // Disbursed quantities become refund rows, priced the same way from
                    // Sum_Disburse.
                    if (item.Qnt_Disburse > 0)
                    {                        
                        refundOperation.AddByID(Convert.ToInt32(row["ID"]), item.Qnt_Disburse, (item.Sum_Disburse / item.Qnt_Disburse));   
                    }
                }

                // A document is saved only if it has rows. Its note is the register number, and an
                // empty number is replaced by a single space.
                if (saleOperation.RowCount > 0)
                {
                    saleOperation.Note = _ecr.GetEcrNumber_();
                    if (string.IsNullOrEmpty(saleOperation.Note))
                        saleOperation.Note = " ";

                    saleOperation.Save();
                }
                if (refundOperation.RowCount > 0)
                {
                    refundOperation.Note = _ecr.GetEcrNumber_();
                    if (string.IsNullOrEmpty(refundOperation.Note))
                        refundOperation.Note = " ";

                    refundOperation.Save();
                }
                
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                // After an exception the session is closed, and both documents are cleared so
                // unsaved rows are dropped. The session is closed once more after the block.
                _ecr.CloseSes_(user, pass);
                saleOperation.Clear();
                refundOperation.Clear();
            }

            _ecr.CloseSes_(user, pass);
        }
        
        /// <summary>
        /// Looks up the first partner whose Company equals the parameter, with single quotes
        /// doubled inside the literal. It returns 1 when there is no row or the ID is DBNull.
        /// </summary>
        private int GetPartnerID(string parameter)
        {
            int partnerID = 1; 
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(@"SELECT TOP 1 ID FROM partners WHERE Company ='" + (parameter ?? string.Empty).Replace("'", "''") + "'", "partners");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(System.DBNull))
                    return partnerID;
                partnerID = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return partnerID;
        }

        /// <summary>
        /// Same lookup against users by Name, but the default result is 0.
        /// </summary>
        private int GetUserID(string parameter)
        {
            int userID = 0;
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(@"SELECT TOP 1 ID FROM users WHERE Name ='" + (parameter ?? string.Empty).Replace("'", "''") + "'", "users");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(System.DBNull))
                    return userID;
                userID = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return userID;
        }

        /// <summary>
        /// Same lookup against objects by Code, with a default of 0 when nothing usable is found.
        /// </summary>
        private int GetObjectID(string parameter)
        {
            int objectID = 0;
            DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset(@"SELECT TOP 1 ID FROM objects WHERE Code ='" + (parameter ?? string.Empty).Replace("'", "''") + "'", "objects");
            if (ds.Tables[0].Rows.Count > 0)
            {
                if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(System.DBNull))
                    return objectID;
                objectID = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
            }
            return objectID;
        }
    }
}

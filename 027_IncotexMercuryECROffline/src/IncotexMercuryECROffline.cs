using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Reflection;
using System.Xml;
using Telbebex.Common.CommonModule;
using MercuryCOM;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using Timer = System.Windows.Forms.Timer;

namespace IncotexMercuryECROffline
{
    public class IncotexMercuryECROffline : DeviceServer
    {
        public IncotexMercuryECROffline()
        {
            _AutoStart = true;
            _Clients = true;
            _Enabled = true;
            _ExchangeFolderInbox = true;
            _ExchangeFolderOutbox = true;
            _Interface = true;
            _MultiDevice = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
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
            SupportedInterfaces = new List<Interfaces> { Interfaces.Serial };
            Encoding _WorkingEncoding = Encoding.GetEncoding(866);
            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Stała, которая передает имя типа сервера. 
        /// 
        /// Если вы меняете эту константу, то внесите изменения в настройки программы.
        /// </summary>
        public const string SERVER_TYPE_NAME = "Incotex Mercury ECR Offline";
        List<Client> actualClients;
        /// <summary>
        /// Обект устройства
        /// </summary>
        private KKMOffLineClass kkmoff;
        private ScaleOffLine scaleoff;
        private WarehouseProOperation Operation;
        #region TIMERS

        private Timer SendDataTimer;
        private Timer GetDataTimer;
        private Timer ThreadTimer;
        private bool deviceBusy = false;
        #endregion
        
        /// <summary>
        /// Функция получения строкового представления объекта.
        /// 
        /// Рекомендуется использовать строковую константу этого класса.
        /// </summary>
        /// <returns>Строку с типом сервера.</returns>
        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        private bool SetupMercury()
        {
            ServerActiveState = ServerActiveState.NotConfigured;
            string s;
            s = GlobalData.AppWorkingFolder + @"Third Party Drivers\Incotex\MercuryCOM.exe";
            if (!File.Exists(s)) return false;
            Process p = Process.Start(s);
            if (p == null) return false;
            System.Threading.Thread.Sleep(1000);
            p.Kill();
            return true;
        } 
        #region Startup
        /// <summary>
        /// Устройство
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();
            try
            {
                if (!Started)
                {
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null)
                        return;
                    Started = true;

                    ThreadTimer = new Timer { Interval = 1000 };
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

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
            }
            GC.Collect();
        }
        /// <summary>
        /// Устройство
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                if (Started)
                {
                    Started = false;
                    base.StopWorking();
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();

                    kkmoff.Close();
                    
                    ThreadTimer = null;
                    SendDataTimer = null;
                    GetDataTimer = null;
                    kkmoff = null;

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
        /// Автоматическое подключение
        /// </summary>
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
            if (kkmoff != null)
                return;

            try
            {
                kkmoff = new KKMOffLineClass();

            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                if (SetupMercury())
                    kkmoff = new KKMOffLineClass();
            }

        }
        /// <summary>
        /// Таймер для выгрузки
        /// </summary>
        private void InitializeSendTimer()
        {
            SendDataTimer = new Timer
            {
                Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval * 60000 : 60000,
                Tag = false
            };
            if (StartTypeSendData == StartTypes.WithServerStart)
                SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            if (StartTypeSendData != StartTypes.DoNotStart)
                SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }
        /// <summary>
        /// Таймер для загрузки
        /// </summary>
        private void InitializeGetTimer()
        {
            GetDataTimer = new Timer
            {
                Interval = StartTypeGetData == StartTypes.Cycle ? GetDataInterval * 60000 : 60000,
                Tag = false
            };
            if (StartTypeGetData == StartTypes.WithServerStart)
                GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.DoNotStart)
                GetDataTimer.Start();
            else
                GetDataTimer.Tag = true;
        }

        private void SendDataTimerTick(object sender, EventArgs e)
        {
            if (deviceBusy)
                return;
            deviceBusy = true;
            SendDataTimer.Stop();

            switch (StartTypeSendData)
            {
                case StartTypes.WithServerStart:
                    {
                        SendItems();
                        SendDataTimer.Tag = true;
                        break;
                    }
                case StartTypes.Cycle:
                    {
                        SendItems();
                        SendDataTimer.Start();
                        break;
                    }
                case StartTypes.EveryDayAtExactTime:
                    {
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendItems();

                        SendDataTimer.Start();
                        break;
                    }
                case StartTypes.ExactDateTime:
                    {
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendItems();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();
                        break;
                    }
            }

            deviceBusy = false;
        }

        private void GetDataTimerTick(object sender, EventArgs e)
        {
            if (deviceBusy)
                return;
            deviceBusy = true;
            GetDataTimer.Stop();

            switch (StartTypeGetData)
            {
                case StartTypes.WithServerStart:
                    {
                        GetOperations();
                        GetDataTimer.Tag = true;
                        break;
                    }
                case StartTypes.Cycle:
                    {
                        GetOperations();

                        GetDataTimer.Start();
                        break;
                    }
                case StartTypes.EveryDayAtExactTime:
                    {
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetOperations();
                        GetDataTimer.Start();
                        break;
                    }
                case StartTypes.ExactDateTime:
                    {
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetOperations();
                            GetDataTimer.Tag = true;
                        }
                        else
                            GetDataTimer.Start();
                        break;
                    }
            }

            deviceBusy = false;
        }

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

        #endregion
        /// <summary>
        /// Открывает окно настроек оборудования.
        /// </summary>
        /// <returns>Возвращает false, если у нестроенного устройства провалились попытки установки драйвера.</returns>
        public override bool OpenDriverSettings()
        {
            if (kkmoff == null)
            {
                ServerActiveState = ServerActiveState.NotConfigured;
                string s;
                s = GlobalData.AppWorkingFolder + @"Third Party Drivers\Incotex\MercuryCOM.exe";
                if (!File.Exists(s)) return false;
                Process p = Process.Start(s);
                if (p == null) return false;
                while (!p.HasExited)
                {
                    Application.DoEvents();
                }
                System.Threading.Thread.Sleep(1000);
                try
                {
                    kkmoff = new KKMOffLineClass();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, ex);
                    if (SetupMercury())
                        kkmoff = new KKMOffLineClass();
                }
            }
            return true;
        }
        /// <summary>
        /// Initializes the server by getting it's type, id and setting up works.
        /// </summary>
        public override void Init()
        {
            base.Init();
        }
        /// <summary>
        /// Анализирует доступные устройства
        /// </summary>
        public override void ConfigServer()
        {
            bool isNew = false;
            object dev;
            string[] devList;
            if (!OpenDriverSettings()) return;
            kkmoff.GeGroupsAndECRs(out dev);
            string result = dev.ToString().Replace("\r\n", "`");
            devList = result.Split('`');
            actualClients = new List<Client>();
            if (devList.Length == 1)
            {
                Clients.Clear();
            } else
            {
                foreach (string d in devList)
                {
                    if (string.IsNullOrEmpty(d))
                        continue;
                    if (Clients.Count == 0)
                    {
                        AddClient(d);
                        continue;
                    }
                    foreach (Client c in Clients)
                    {
                        if (c.ECRSerialNumber != d)
                            continue;
                        isNew = true;

                        actualClients.Add(c);
                    }
                    if (!isNew)
                    {
                        AddClient(d);
                        continue;
                    }
                    isNew = false;
                }
            }
            kkmoff = null;
            Clients = actualClients;
            GlobalData.CurrentClientCollection = Clients;
            GlobalData.SectionManager.RefreshConfig();
        }

        private void AddClient(string clientName)
        {
            Client newClient = new Client { ECRSerialNumber = clientName };
            kkmoff.Open(clientName);
            newClient.ExchangeFolderInbox = kkmoff.InBoxDir;
            newClient.ExchangeFolderOutbox = kkmoff.OutBoxDir;
            newClient.ServerId = ServerId;


            kkmoff.Close();

            actualClients.Add(newClient);
            GlobalData.SectionManager.CreateSection(newClient);
        }
        /// <summary>
        /// Создает файл с данными из программы и отправляет на кассу
        /// </summary>
        private void SendItems()
        {
            XmlTextWriter xmlWriter = null;
            String goodsGroupsIdList = this.GoodsGroupsIDList;
            foreach (Client client in Clients)
            {
                if (GlobalData.WHPro.objects.Find(client.Object) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                    continue;
                if (GlobalData.WHPro.partners.Find(client.Partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                    continue;

                GlobalData.WHPro.goods.Load((long)GlobalData.WHPro.objects.Object.ID);
                TObject obj = GlobalData.WHPro.objects.Object;
                GlobalData.WHPro.SetDisplayPriceOut(ref obj);

                kkmoff.Open(client.ECRSerialNumber);
                
                if (kkmoff.LastError == "")
                {
                    try
                    {
                        if (File.Exists(client.ExchangeFolderInbox + @"\data.xml"))
                            File.Delete(client.ExchangeFolderInbox + @"\data.xml");

                        if (File.Exists(client.ExchangeFolderInbox + @"\barcode.tbl"))
                            File.Delete(client.ExchangeFolderInbox + @"\barcode.tbl");

                        if (File.Exists(client.ExchangeFolderInbox + @"\goods.tbl"))
                            File.Delete(client.ExchangeFolderInbox + @"\goods.tbl");

                        xmlWriter = new XmlTextWriter(client.ExchangeFolderInbox + @"\data.xml", Encoding.GetEncoding("windows-1251"));

                        xmlWriter.WriteStartDocument();
                        xmlWriter.WriteRaw("\r\n");

                        xmlWriter.WriteStartElement("INCOTEX_MERCURY_ECR_OFFLINE_UPDATE");
                        xmlWriter.WriteAttributeString("VERSION", "1.0.4");
                        xmlWriter.WriteAttributeString("MODE", "CLEAR_BEFORE");
                        xmlWriter.WriteRaw("\r\n");
                        xmlWriter.WriteStartElement("WARES", null);

                        foreach (DataRow row in GlobalData.WHPro.goods.NomenclatureDataSet.Tables["goods"].Rows)
                        {
                            GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"]));
                            if (string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.Code) || GlobalData.WHPro.goods.Good.Code.Length > 6)
                            {
                                Logger.RegisterMessage(this, string.Format("Ошибка в параметрах товара Код:{0}, Наименование:{1}", GlobalData.WHPro.goods.Good.Code, GlobalData.WHPro.goods.Good.Name));
                                continue;
                            }
                            if (!goodsGroupsIdList.Contains("," + GlobalData.WHPro.goods.Good.GroupID + ","))
                                continue;
                            xmlWriter.WriteRaw("\r\n");
                            xmlWriter.WriteStartElement("WARE", null);

                            xmlWriter.WriteAttributeString("PLU", GlobalData.WHPro.goods.Good.Code);
                            xmlWriter.WriteAttributeString("TYPE", "0");
                            xmlWriter.WriteAttributeString("NAME", GlobalData.WHPro.goods.Good.Name.Replace("\"", "''"));
                            xmlWriter.WriteAttributeString("GROUP", GlobalData.WHPro.goods.Good.GroupID > 0 ? GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Name FROM goodsgroups WHERE ID = " + GlobalData.WHPro.goods.Good.GroupID).ToString() : "");
                            xmlWriter.WriteAttributeString("GROUPID", GlobalData.WHPro.goods.Good.GroupID.ToString());
                            xmlWriter.WriteAttributeString("ED", GlobalData.WHPro.goods.Good.Measure1);
                            xmlWriter.WriteAttributeString("PRICE", GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good).ToString("0" + Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator + "00"));
                            xmlWriter.WriteAttributeString("TAX", (GlobalData.WHPro.goods.Good.VATValue * 100) + "%");

                            //Весовой товар?
                            bool isWeighted;
                            if (!string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.BarCode1) && GlobalData.WHPro.goods.Good.BarCode1.Length > 2 && (GlobalData.WHPro.goods.Good.BarCode1.Substring(0, 2) == "28" || GlobalData.WHPro.goods.Good.BarCode1.Substring(0, 2) == "24"))
                            {
                                xmlWriter.WriteAttributeString("WEIGHT", "1");
                                isWeighted = true;
                            }
                            else
                            {
                                xmlWriter.WriteAttributeString("WEIGHT", "0");
                                isWeighted = false;
                            }

                            xmlWriter.WriteAttributeString("REMAINS", GlobalData.WHPro.goods.Good.Qtty > 0 ? GlobalData.WHPro.goods.Good.Qtty.ToString("0.000") : "0");

                            xmlWriter.WriteAttributeString("DESCRIPTION", GlobalData.WHPro.goods.Good.Description);
                            xmlWriter.WriteAttributeString("PRODUCER", "");
                            xmlWriter.WriteAttributeString("CONSIGNMENT", "");

                            if (!isWeighted)
                            {
                                xmlWriter.WriteAttributeString("BARCODE", GlobalData.WHPro.goods.Good.BarCode1.Replace("ww.wwwc", ""));
                            }
                            else
                            {
                                if (GlobalData.WHPro.goods.Good.BarCode1.Length > 6)
                                {
                                    xmlWriter.WriteAttributeString("WEIGHTCODE", GlobalData.WHPro.goods.Good.BarCode1.Substring(0, 7) + "000000");
                                    xmlWriter.WriteAttributeString("BARCODE", GlobalData.WHPro.goods.Good.BarCode1.Substring(0, 7) + "000000");
                                }
                                else
                                {
                                    xmlWriter.WriteAttributeString("BARCODE", GlobalData.WHPro.goods.Good.BarCode1.Replace("ww.wwwc", ""));
                                }
                            }

                            if (!isWeighted)
                            {
                                string s = "";
                                string count = "1";
                                if (!string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.BarCode2))
                                {
                                    s += GlobalData.WHPro.goods.Good.BarCode2.Replace("ww.wwwc", "") + ",";
                                    if (GlobalData.WHPro.goods.Good.Ratio > 0) count = ((int)GlobalData.WHPro.goods.Good.Ratio).ToString();
                                }
                                if (!string.IsNullOrEmpty(GlobalData.WHPro.goods.Good.BarCode3))
                                    s += GlobalData.WHPro.goods.Good.BarCode3.Replace("ww.wwwc", "");

                                s = s.Replace(" ", ",");

                                string[] barcodes = s.Split(',');
                                for (int i = 0; i < barcodes.Length; i++)
                                {
                                    if (string.IsNullOrEmpty(barcodes[i]))
                                        continue;
                                    xmlWriter.WriteStartElement("BARCODE");
                                    xmlWriter.WriteAttributeString("COUNT", i == 0 ? count : "1");
                                    xmlWriter.WriteRaw(barcodes[i]);
                                    xmlWriter.WriteEndElement();
                                }
                            }
                            xmlWriter.WriteRaw("");
                            xmlWriter.WriteEndElement();
                        }
                        xmlWriter.WriteRaw("\r\n");
                        xmlWriter.WriteEndElement();
                        xmlWriter.WriteRaw("\r\n");
                        xmlWriter.WriteEndElement();
                        xmlWriter.WriteRaw("\r\n");
                        xmlWriter.WriteEndDocument();

                        xmlWriter.Close();

                        string contents = File.ReadAllText(client.ExchangeFolderInbox + @"\data.xml", Encoding.GetEncoding("windows-1251"));
                        contents = contents.Replace("<WARE>\r\n", "").Replace("</WARE>\r\n</WARE>", "</WARE>");
                        File.WriteAllText(client.ExchangeFolderInbox + @"\data.xml", contents, Encoding.GetEncoding("windows-1251"));

                        if (!Directory.Exists(client.ExchangeFolderInbox + @"\old"))
                        {
                            Directory.CreateDirectory(client.ExchangeFolderInbox + @"\old");
                        }
                        File.WriteAllText(client.ExchangeFolderInbox + @"\old\" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml", contents, Encoding.GetEncoding("windows-1251"));
                        kkmoff.UpdateWares();
                        if (kkmoff.LastError != "")
                        {
                            var exc = new Exception(kkmoff.LastError);
                            Logger.RegisterMessage(this, exc);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                    }
                    finally
                    {
                        if(xmlWriter != null) xmlWriter.Close();
                    }
                    kkmoff.Close();
                }
                else
                {
                    var exc = new Exception(kkmoff.LastError);
                    Logger.RegisterMessage(this, exc);
                }
            }
        }
        /// <summary>
        /// Анализирует документ ККМ и перенасит инф-ю о чеках на магазин
        /// </summary>
        private void GetOperations()
        {
            foreach (Client client in Clients)
            {
                XmlDocument xmlReader = new XmlDocument();
                
                if (GlobalData.WHPro.objects.Find(client.Object) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                    continue;
                if (GlobalData.WHPro.partners.Find(client.Partner) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                    continue;
                TPartner fixedPartner = GlobalData.WHPro.partners.Partner;
                kkmoff.Open(client.ECRSerialNumber);
                if (!File.Exists(client.ExchangeFolderOutbox + @"\data.xml"))
                    kkmoff.CollectReport();
                if (kkmoff.LastError == "")
                {
                    try
                    {
                        if (xmlReader != null)
                        {
                            xmlReader.Load(client.ExchangeFolderOutbox + @"\data.xml");
                            if (xmlReader.DocumentElement != null)
                            {
                                if ((xmlReader.DocumentElement.Name == "INCOTEX_MERCURY_CASHER_OFFLINE_REPORT"))
                                {
                                    var nodes = xmlReader.DocumentElement.ChildNodes;

                                    foreach (XmlNode node in nodes)
                                    {
                                        var ecrId = node.Attributes["ECR"].Value;
                                        var receiptElements = node.ChildNodes;
                                        foreach (XmlNode receiptElement in receiptElements)
                                        {
                                            var receipts = receiptElement.ChildNodes;
                                            foreach (XmlNode receipt in receipts)
                                            {
                                                int acct = 0;
                                                int opType;
                                                int receiptType;
                                                int docNum = Convert.ToInt32(receipt.Attributes["DOC_NO"].Value);
                                                String strDate = receipt.Attributes["DATE"].Value + " " + receipt.Attributes["TIME"].Value;
                                                DateTime docDate = Convert.ToDateTime(strDate);
                                                String description = "";
                                                double total = Convert.ToDouble(receipt.Attributes["CHK_SUM"].Value.Replace(".", ",").Replace(",", "."));

                                                try
                                                {
                                                    String cashierName = receipt.Attributes["CASHIER_NAME"].Value;
                                                    
                                                    if (GlobalData.WHPro.users.Find(cashierName) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                                                        GlobalData.WHPro.ChangeUser(GlobalData.WHPro.users.User.ID);
                                                    else
                                                    {
                                                        TUser user = new TUser();
                                                        user.Name = cashierName;
                                                        user.DisplayName = cashierName;
                                                        user.IsVeryUsed = true;
                                                        user.Password = "";
                                                        user.UserLevel = UserLevel.Guest;
                                                        user.GroupID = -1;
                                                        user.Code = receipt.Attributes["CASHIER_NO"].Value;
                                                        GlobalData.WHPro.users.User = user;
                                                        GlobalData.WHPro.users.Add();
                                                        GlobalData.WHPro.LoadNomenclatures(false);
                                                        if (GlobalData.WHPro.users.Find(cashierName) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                                                            GlobalData.WHPro.ChangeUser(GlobalData.WHPro.users.User.ID);
                                                    }
                                                }
                                                catch (Exception)
                                                {
                                                    GlobalData.WHPro.UserLogin();
                                                }
                                                int realUserID = GlobalData.WHPro.activeUser.ID;

                                                //Определяем контрагента
                                                try
                                                {
                                                    String clientName = receipt.Attributes["CLIENT_NAME"].Value;
                                                    if (GlobalData.WHPro.partners.Find(clientName) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                                                    {
                                                        GlobalData.WHPro.partners.Find(fixedPartner.ID);
                                                    }
                                                }
                                                catch (Exception)
                                                {
                                                    GlobalData.WHPro.partners.Find(fixedPartner.ID);
                                                }
                                                DateTime realDate = DateTime.Now;
                                                if (GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM ecrreceipts WHERE ReceiptID = ? AND ReceiptDate = ? AND ECRID = ? AND Total = ?", docNum, docDate, ecrId, total) != null)
                                                    continue;
                                                switch ((OperationCodes)Convert.ToInt32(receipt.Attributes["CHK_TYPE"].Value))
                                                {
                                                    case OperationCodes.Sale:
                                                        {
                                                            Operation = new SaleOperation(GlobalData.WHPro);
                                                            ((SaleOperation)Operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                                                            opType = 2;
                                                            receiptType = 1;
                                                            acct = Operation.whPro.sale.GetSupposedNextAcct();
                                                            break;
                                                        }
                                                    case OperationCodes.Refund:
                                                        {
                                                            Operation = new RefundOperation(GlobalData.WHPro);
                                                            ((RefundOperation)Operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                                                            opType = 34;
                                                            receiptType = 3;
                                                            acct = Operation.whPro.refund.GetSupposedNextAcct();
                                                            break;
                                                        }
                                                    case OperationCodes.PayIn:
                                                        {
                                                            continue;
                                                        }
                                                    case OperationCodes.PayOut:
                                                        {
                                                            continue;
                                                        }
                                                    case OperationCodes.Annulment:
                                                        {
                                                            continue;
                                                        }
                                                    default:
                                                        {
                                                            continue;
                                                        }
                                                }
                                                Operation.baseOperation.DocDate = Convert.ToDateTime(docDate);
                                                var xmlGoods = receipt.ChildNodes;
                                                foreach (XmlNode xmlGood in xmlGoods)
                                                {
                                                    xmlGood good = new xmlGood();
                                                    //Преобразуем из XmlElement в нужные данные
                                                    good.PLU = xmlGood.Attributes["PLU"].Value;
                                                    good.Price = Convert.ToDouble(xmlGood.Attributes["PRICE"].Value.Replace(".", ",").Replace(",", "."));
                                                    good.Qtty = Convert.ToDouble(xmlGood.Attributes["COUNT"].Value.Replace(".", ",").Replace(",", "."));
                                                    good.Sum = Convert.ToDouble(xmlGood.Attributes["OPER_SUM"].Value.Replace(".", ",").Replace(",", "."));
                                                    if (good.Price*good.Qtty != 0)
                                                        good.Discount = Math.Round((1 - good.Sum/(good.Price*good.Qtty))*100, 2);
                                                    if (!Operation.AddByBarcode(good.PLU, good.Qtty, good.Price, good.Discount))
                                                    {
                                                        Logger.RegisterMessage(this, string.Format("Товар не найден. Код:{0}", good.PLU));
                                                    }
                                                }
                                                if (Operation.Save())
                                                {
                                                    GlobalData.WHPro.dbApp.ExecuteScalar("INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) VALUES(?,?,?,?,?,?,?,?,?,?)", opType, acct, docNum, docDate, receiptType, ecrId, description, total, realUserID, realDate);
                                                    GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET UserRealTime = ? WHERE OperType = ? AND Acct = ?", docDate, opType, acct);
                                                }
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    var exc = new Exception("Недопустимая структура документа");
                                    Logger.RegisterMessage(this, exc);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(this, ex);
                    }
                    finally
                    {
                        if (xmlReader != null)
                        {
                            xmlReader = null;
                        }
                    }
                    kkmoff.Close();
                }
                else
                {
                    var exc = new Exception(kkmoff.LastError);
                    Logger.RegisterMessage(this, exc);
                }
                if (File.Exists(client.ExchangeFolderOutbox + @"\data.xml"))
                {
                    if (!Directory.Exists(client.ExchangeFolderOutbox + @"\old"))
                    {
                        Directory.CreateDirectory(client.ExchangeFolderOutbox + @"\old");
                    }
                    File.Move(client.ExchangeFolderOutbox + @"\data.xml", client.ExchangeFolderOutbox + @"\old\" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".xml");
                }
            }
        }
        /// <summary>
        /// Получает КодТРМ партнёра
        /// </summary>
        /// <param name="parameter">Наименование партнера или выражение для перебора</param>
        /// <returns>КодТРМ партнера</returns>
        private int GetPartnerID(string parameter)
        {
            int result = 1;
            var dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 ID FROM partners WHERE Company ='" + (parameter ?? "").Replace("'", "''") + "'", "partners");
            if (dt.Tables[0].Rows.Count > 0)
            {
                if (dt.Tables[0].Rows[0]["ID"].GetType() == typeof (DBNull)) return result;
                result = Convert.ToInt32(dt.Tables[0].Rows[0]["ID"]);
            }
            return result;
        }
        private int GetUserID(string parameter)
        {
            int result = 0;
            var dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 ID FROM users WHERE Name ='" + (parameter ?? "").Replace("'", "''") + "'", "users");
            if (dt.Tables[0].Rows.Count > 0)
            {
                if (dt.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return result;
                result = Convert.ToInt32(dt.Tables[0].Rows[0]["ID"]);
            }
            return result;
        }
        private int GetObjectID(string parameter)
        {
            int result = 0;
            var dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 ID FROM objects WHERE Code ='" + (parameter ?? "").Replace("'", "''") + "'", "objects");
            if (dt.Tables[0].Rows.Count > 0)
            {
                if (dt.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return result;
                result = Convert.ToInt32(dt.Tables[0].Rows[0]["ID"]);
            }
            return result;
        }
        enum OperationCodes { Sale = 1, Refund = 2, PayIn = 3, PayOut = 4, Annulment = 5 }
        struct xmlGood
        {
            public string PLU; //Код товара
            public double Qtty; //Количество
            public double Price; //Цена
            public double Discount; //Скидка
            public double Sum; //Сумма
        }
    }
}

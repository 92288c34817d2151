/*
 * Exchanges pipe-delimited text files with an ERP system as a JalreTia.DeviceServer, through a
 * local exchange folder that can be mirrored to an SFTP server. StartWorking creates IN and OUT
 * subfolders and three WinForms timers. The send timer writes sales and price files into IN, plus
 * an .import manifest of their MD5 sums. The get timer reads .export manifests from OUT and
 * imports customers, POA records and orders into the GlobalData.WHPro database, and a one-second
 * watchdog stops the server once neither schedule has another run pending. Each pass archives its
 * folder into a ZIP under Archive named by sequenceNumber. Methods hand data to each other through
 * shared instance fields (record lists, file paths, filesList, sequenceNumber, matchString,
 * matchValue), so they depend on the call order the tick handlers use, and deviceBusy keeps a send
 * pass and a get pass from overlapping.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using JalreTia.Managers;
using JalreTia.Operations;
using Ssh;
using SharpSsh;
using Ionic.Zip;
using Telbebex.Common;
using CommonModule = Telbebex.Common.CommonModule;
using Telbebex.Data;
using Telbebex.Nomenclatures;
using Telbebex.Operations;

namespace ImportExportERPTaltedex
{
    /// <summary>
    /// Сървър за комуникация с ERP система.
    /// </summary>
    public class ImportExportERPTaltedex : JalreTia.DeviceServer
    {
        /// <summary>
        /// Структура, съдържаща информация за импорт на ценови листи
        /// </summary>
        struct Prices
        {
            /// <summary>
            /// идентификатор на фирмата
            /// </summary>
            public string CompanyCode;       
            /// <summary>
            /// код на склад
            /// </summary>
            public string DepotLinkID;       
            /// <summary>
            /// код на стока
            /// </summary>
            public string SKULinkID;
            /// <summary>
            /// цена за стока за единица мярка
            /// </summary>
            public string Price;
            /// <summary>
            /// %ДДС за стоката
            /// </summary>
            public string VAT;               
        }

        /// <summary>
        /// Структура, съдържаща информация за импорт на документи за продажба
        /// </summary>
        struct Sales
        {
            /// <summary>
            /// идентификатор на поръчка
            /// </summary>
            public string OrderID;
            /// <summary>
            /// идентификатор на фирмата
            /// </summary>
            public string CompanyCode;           
            /// <summary>
            /// код на обект(магазин)
            /// </summary>
            public string POALinkID;
            /// <summary>
            /// код на склад
            /// </summary>
            public string DistributorID;          
            /// <summary>
            /// тип поръчка
            /// </summary>
            /// <remarks>
            /// A: Нормална
            /// B: Бонус
            /// </remarks>
            public string OrderType;
            /// <summary>
            /// дата на поръчка
            /// </summary>
            public string OrderDate;
            /// <summary>
            /// дата на доставка
            /// </summary>
            public string DeliveryDate;
            /// <summary>
            /// Код на типа плащания
            /// </summary>
            /// <remarks>
            /// Каса = ‘CASH’
            /// Карта = ‘5 3 3’
            /// БВ = ‘3 30’
            /// ФМ = ‘R3 FM’
            /// </remarks>
            public string PaymentType;        
            /// <summary>
            /// код на стоката
            /// </summary>
            public string SKULinkID;
            /// <summary>
            /// порядков код на стоката в поръчката
            /// </summary>
            public string PositionNumber;
            /// <summary>
            /// поръчано количество
            /// </summary>
            public string WSQuantity;            
            /// <summary>
            /// поръчано количество на дребно
            /// </summary>
            public string ConsumerQuantity;
            /// <summary>
            /// цена при едро
            /// </summary>
            public string WSPrice;
            /// <summary>
            /// потребителска цена
            /// </summary>
            public string ConsumerPrice;
            /// <summary>
            /// код на разходен център
            /// </summary>
            public string CostCenter;
        }

        /// <summary>
        /// Структура, съдържаща информация за импорт на клиенти
        /// </summary>
        struct CustomerRecord
        {
            /// <summary>
            /// пореден номер(без значение)
            /// </summary>
            public int ID;
            /// <summary>
            /// идентификатор на фирмата
            /// </summary>
            public string CompanyCode;
            /// <summary>
            /// уникален код
            /// </summary>
            public string LinkID;
            /// <summary>
            /// Име
            /// </summary>
            public string Name;
            /// <summary>
            /// ЕИК
            /// </summary>
            public string FiscalNumber;
            /// <summary>
            /// Улица
            /// </summary>
            public string Street;
            /// <summary>
            /// Адрес
            /// </summary>
            public string Address;
            /// <summary>
            /// Град/село
            /// </summary>
            public string City;
            /// <summary>
            /// Държава
            /// </summary>
            public string Country;
            /// <summary>
            /// Пощенски код
            /// </summary>
            public string ZipCode;
            /// <summary>
            /// Телефон
            /// </summary>
            public string Phone;
            /// <summary>
            /// Моб.телефон
            /// </summary>
            public string Mobile;
            /// <summary>
            /// Факс
            /// </summary>
            public string Fax;
            /// <summary>
            /// Имейл
            /// </summary>
            public string Email;
            /// <summary>
            /// Интернет страница
            /// </summary>
            public string WebPage;
            /// <summary>
            /// Състояние
            /// </summary>
            public string Status;
        }

        /// <summary>
        /// Структура, съдържаща информация за импорт на търговски обекти
        /// </summary>
        struct CustomerRecordExt
        {
            /// <summary>
            /// пореден номер(без значение)
            /// </summary>
            public int ID;
            /// <summary>
            /// идентификатор на фирмата
            /// </summary>
            public string CompanyCode;
            /// <summary>
            /// уникален код
            /// </summary>
            public string LinkID;
            /// <summary>
            /// име
            /// </summary>
            public string Name;
            /// <summary>
            /// код на клиента
            /// </summary>
            public string CustomerLinkID;
            /// <summary>
            /// регистрационен номер
            /// </summary>
            public string LicenceNumber;
            /// <summary>
            /// улица
            /// </summary>
            public string Street;
            /// <summary>
            /// Адрес
            /// </summary>
            public string Address;
            /// <summary>
            /// Град/село
            /// </summary>
            public string City;
            /// <summary>
            /// Държава
            /// </summary>
            public string Country;
            /// <summary>
            /// Пощенски код
            /// </summary>
            public string ZipCode;
            /// <summary>
            /// Телефон
            /// </summary>
            public string Phone;
            /// <summary>
            /// Моб.телефон
            /// </summary>
            public string Mobile;
            /// <summary>
            /// Факс
            /// </summary>
            public string Fax;
            /// <summary>
            /// Имейл
            /// </summary>
            public string Email;
            /// <summary>
            /// Интернет страница
            /// </summary>
            public string WebPage;
            /// <summary>
            /// код на главен склад ако обекта е клиент,
            /// код на кат. мрежа ако е конкурент
            /// </summary>
            public string MainDepotLinkID;
            /// <summary>
            /// код на втори склад ако обекта е клиент,
            /// код на подвид на кат.мрежа ако е конкурент
            /// </summary>
            public string SecondaryDepotLinkID;
            /// <summary>
            /// код на канал
            /// </summary>
            public string ChannelLinkID;
            /// <summary>
            /// код на подканал
            /// </summary>
            public string SubchannelLinkID;
            /// <summary>
            /// код на формат
            /// </summary>
            public string FormatLinkID;
            /// <summary>
            /// код н арегион
            /// </summary>
            public string AreaLinkID;
            /// <summary>
            /// код на търговски представител
            /// </summary>
            public string SalesRepLinkID;
            /// <summary>
            /// код на супервайзор
            /// </summary>
            public string SupervisorLinkID;
            /// <summary>
            /// код на: Регионален мeнаджър / Областен мениджър
            /// </summary>
            public string RegionalMgrLinkID;
            /// <summary>
            /// код на: Директор клон / Директор Продажби
            /// </summary>
            public string ChannelDirector;
            /// <summary>
            /// код на телемаркетьор
            /// </summary>
            public string TelesellerLinkID;
            /// <summary>
            /// Състояние
            /// </summary>
            public string Status;
        }

        /// <summary>
        /// Структура, съдържаща информация за импорт на поръчки
        /// </summary>
        struct OrderHeaderRecord
        {
            /// <summary>
            /// идентификатор на поръчка
            /// </summary>
            public int ID;
            /// <summary>
            /// идентификатор на фирмата
            /// </summary>
            public string CompanyCode;  
            /// <summary>
            /// код на обект(магазин)
            /// </summary>
            public string POALinkID;
            /// <summary>
            /// име на обекта
            /// </summary>
            public string Name;
            /// <summary>
            /// адрес на обекта
            /// </summary>
            public string Address;
            /// <summary>
            /// ЕИК на обекта
            /// </summary>
            public string TaxNumber;
            /// <summary>
            /// код на търговски представител
            /// </summary>
            public string EmployeeLinkID; 
            /// <summary>
            /// код на склад
            /// </summary>
            public string DepotLinkID;
            /// <summary>
            /// дата на поръчка
            /// </summary>
            public string OrderDate;
            /// <summary>
            /// дата на доставка
            /// </summary>
            public string DeliveryDate;
            /// <summary>
            /// Код на типа плащания
            /// </summary>
            /// <remarks>
            /// Каса = ‘CASH’
            /// Карта = ‘5 3 3’
            /// БВ = ‘3 30’
            /// ФМ = ‘R3 FM’
            /// </remarks>
            public string PaymentTypeID;  
            /// <summary>
            /// код на условия на плащане
            /// </summary>
            public string PaymentTermLinkID;     
            /// <summary>
            /// стойност на отстапката по поръчката
            /// </summary>
            public double Discount;
            /// <summary>
            /// стойност на поръчката без ДДС
            /// </summary>
            public double Value;                  
            /// <summary>
            /// стойност на ДДС по поръчката
            /// </summary>
            public double VAT;    
            /// <summary>
            /// Обем
            /// </summary>
            public double Volume;   
            /// <summary>
            /// коментар
            /// </summary>
            public string Comment;
            /// <summary>
            /// Тип
            /// </summary>
            /// <remarks>
            /// 1 = Нормална
            /// 2 = Бонус
            /// </remarks>
            public string OrderType;
            /// <summary>
            /// код на разходен център
            /// </summary>
            public string CostCenter;
        }

        /// <summary>
        /// Структура, съдържаща информация за импорт на детайлната част от поръчката
        /// </summary>
        struct OrderDetailRecord
        {
            /// <summary>
            /// идентификатор на поръчка
            /// </summary>
            public int OrderID;
            /// <summary>
            /// пореден номер на стоката в поръчката
            /// </summary>
            public int Position;  
            /// <summary>
            /// код на фирмата
            /// </summary>
            public string CompanyCode;
            /// <summary>
            /// код на стоката
            /// </summary>
            public string SKULinkId;
            /// <summary>
            /// Цена на едро без ДДС
            /// </summary>
            public double WSBasicPrice;  
            /// <summary>
            /// Потребителска цена без ДДС
            /// </summary>
            public double ConsumerBasicPrice;
            /// <summary>
            /// Цена на едро с ДДС
            /// </summary>
            public double WSSellingPrice;
            /// <summary>
            /// Потребителска цена с ДДС
            /// </summary>
            public double ConsumerSellingPrice;
            /// <summary>
            /// % ДДС
            /// </summary>
            public double VAT;                     
            /// <summary>
            /// Поръчано количество на едро
            /// </summary>
            public double WSQuantity;
            /// <summary>
            /// Поръчано количество на дребно
            /// </summary>
            public double ConsumerQuantity;
            /// <summary>
            /// % Отстъпка
            /// </summary>
            public double Discount;
            /// <summary>
            /// Стойност
            /// </summary>
            public double Value;                   
            /// <summary>
            /// Акциз единична стойност
            /// </summary>
            public double Excize;    
            /// <summary>
            /// Транспортни разходи
            /// </summary>
            public double TransportCost;
            /// <summary>
            /// Стойност на ДДС
            /// </summary>
            public double VATValue;
            /// <summary>
            /// Такса за рвиклиране
            /// </summary>
            public double EcoTax;                  
            /// <summary>
            /// Цена на едро с отстъпка с/без ДДС
            /// </summary>
            public double WSDiscountedPrice;
            /// <summary>
            /// Дребно цена с отстъпка с/без ДДС
            /// </summary>
            public double ConsumerDiscountedPrice;   
        }
        
        /// <summary>
        /// Структура, съдържаща информация за импорт на статуси на поръчки
        /// </summary>
        struct OrderFeedBack
        {
            /// <summary>
            /// пореден номер(без значение)
            /// </summary>
            public int OrderID;
            /// <summary>
            /// дата на доставка поредена от търговския представител
            /// </summary>
            public string RealDeliveryDate;
            /// <summary>
            /// статус на поръчката
            /// </summary>
            /// <remarks>
            /// 1 = Изпълнена
            /// 2 = Изпълнена частично
            /// 3 = Отказана
            /// </remarks>
            public int OrderStatus;                
        }

        /// <summary>
        /// Структура, съдържаща информация за импорт на детайлната част от изпълнените количества и стойности по поръчката
        /// </summary>
        struct OrderFeedBackDetails
        {
            /// <summary>
            /// пореден номер(без значение)
            /// </summary>
            public int OrderID;
            /// <summary>
            /// пореден номер на стоката в поръчката
            /// </summary>
            public int Position;
            /// <summary>
            /// идентификатор на фирма
            /// </summary>
            public string CompanyCode;
            /// <summary>
            /// код на стоката 
            /// </summary>
            public string SKULinkID;
            /// <summary>
            /// доставено количество на едро
            /// </summary>
            public double DeliveredQtty;
            /// <summary>
            /// фактурирано количество на едро 
            /// </summary>
            public double InvoicedQtty;
            /// <summary>
            /// нетна стойност на цената на едро с ДДС
            /// </summary>
            public double NetValuePrice;
        }

        /// <summary>
        /// Име на сървъра
        /// </summary>
        public const string SERVER_TYPE_NAME = "Import/Export ERP Taltedex";
        /// <summary>
        /// код на фирмата в ERP системата
        /// </summary>
        public const string COMPANY_CODE = "BG10";
        /// <summary>
        /// Encoding for every file this class writes (sales, prices, .import manifest, .status
        /// file) and for the text hash in CompareMD5; it is set once in the constructor.
        /// </summary>
        private Encoding defaultEncoding;       
        /// <summary>
        /// инициализиране на сървъра
        /// </summary>
        public ImportExportERPTaltedex()
        {
            // Sub-folder name under GlobalExchangeFolder that receives the ZIP archives; it is
            // readonly, so only this constructor can set it.
            ArchiveDirectory = "Archive";
            zipIsWorking = false;

            // Each underscore flag is an inherited base-class member given a fixed true or false
            // here; the ones set true include the scheduling, exchange folder, SFTP address, port
            // and login, goods and partner ID field, measure unit, KID field and server object
            // settings that the methods below read.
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
            _GoodsIDField = true;
            _PartnerIDField = true;
            _GoodsGroupList = true;
            _MeasureUnit = true;
            _KIDField = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;               
            _ServerObject = true;
            
            LicenseRequired = true;
            ExtendedLicenseRequired = true;                       
            MultiDevice = false;
            // Only the File and SFTP interfaces are offered; 22 is the standard SSH port, which
            // SFTP uses.
            SupportedInterfaces = new List<Interfaces> { Interfaces.File, Interfaces.SFTP };
            DefaultPort = "22";  

            // Encoding.GetEncoding("utf-8") returns a UTF-8 encoding that emits a byte order mark,
            // so StreamWriters built with it start each file with the three-byte UTF-8 preamble.
            defaultEncoding = Encoding.GetEncoding("utf-8");
            // GetName().ToString() gives the full assembly display name (name, version, culture
            // and public key token), not just the version number.
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
        }

        /// <summary>
        /// Стартиране на работата на сървъра
        /// </summary>
        public override void StartWorking()
        {
            // The base start runs first; the body runs only when the server is not already
            // Started, so a second call does nothing here.
            base.StartWorking();
            try
            {
                if (!Started)
                {
                    if (Interface == Interfaces.SFTP)
                    {
                        // With SFTP the exchange folder is forced to a local "Exchange" folder
                        // under the application working folder, which then serves as the staging
                        // area for uploads and downloads.
                        GlobalExchangeFolder = GlobalData.AppWorkingFolder + "Exchange";
                        if (!Directory.Exists(GlobalExchangeFolder)) Directory.CreateDirectory(GlobalExchangeFolder);
                    }

                    // IN holds files produced for the ERP side and OUT holds files received from
                    // it; folderToWrite and folderToWatch are used by every later export, import
                    // and archive step.
                    folderToWrite = GlobalExchangeFolder + "\\IN";
                    folderToWatch = GlobalExchangeFolder + "\\OUT";

                    if (!Directory.Exists(folderToWrite)) Directory.CreateDirectory(folderToWrite);
                    if (!Directory.Exists(folderToWatch)) Directory.CreateDirectory(folderToWatch);

                    // If the WHPro instance cannot be created, the method returns without setting
                    // Started and without logging, so the server simply stays stopped.
                    GlobalData.WHProInit(true);
                    if (GlobalData.WHPro == null) { return; }

                    // Started is set before the timers exist, so StopWorking, which returns early
                    // when Started is false, can tear down the timers after any later failure.
                    Started = true;

                    // Watchdog timer: every second ThreadTimerTick checks whether both the send
                    // and get schedules are finished.
                    ThreadTimer = new System.Windows.Forms.Timer {Interval = 1000};
                    ThreadTimer.Tick += ThreadTimerTick;
                    ThreadTimer.Start();

                    InitializeConnection();

                    // The get timer is created and started about 100 ms before the send timer, so
                    // with equal intervals its ticks generally come first.
                    InitializeGetTimer();
                    Thread.Sleep(100);
                    InitializeSendTimer();

                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                // Any start-up exception is logged and the server is stopped; GC.Collect below
                // runs in both the success and the failure path.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
            GC.Collect();
        }

        /// <summary>
        /// Спиране на работата на сървъра
        /// </summary>
        public override void StopWorking()
        {
            try
            {
                // Only a started server is torn down, so repeated calls are harmless; deviceBusy
                // is cleared so that a later restart is not blocked by a pass that was
                // interrupted.
                if (Started)
                {
                    Started = false;
                    deviceBusy = false;                    
                    base.StopWorking();
                    // The shared SFTP session is closed only if it exists and is connected; the
                    // sshCp object itself is kept and reconnected by CheckSFTP later.
                    if (sshCp != null && sshCp.Connected) sshCp.Close();
                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();
                    // The timers are dropped after stopping, and StartWorking builds fresh ones,
                    // so no tick handler from the old run stays attached.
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
        /// Инициализиране на сървъра
        /// </summary>
        public override void Init()
        {
            base.Init();
        }

        private void InitializeConnection()
        {
            // Re-runs the same WHPro initialisation that StartWorking already performed just
            // before this call.
            GlobalData.WHProInit(true);
        }

        private void InitializeSendTimer()
        {
            // Cycle mode fires every SendDataInterval minutes, for example 15 gives 15 × 60000 =
            // 900000 ms, and every other mode polls once a minute to match the HH:mm comparisons
            // in the tick handler. Tag false means a run is still pending.
            SendDataTimer = new System.Windows.Forms.Timer
                                {
                                    Interval = StartTypeSendData == StartTypes.Cycle ? SendDataInterval*60000 : 60000,
                                    Tag = false
                                };
            // WithServerStart fires after one second; DoNotStart never starts the timer and marks
            // Tag true at once, so the watchdog treats this direction as already finished.
            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            if (StartTypeSendData != StartTypes.DoNotStart) SendDataTimer.Start();
            else
                SendDataTimer.Tag = true;
        }

        private void InitializeGetTimer()
        {
            // Same scheduling rules as InitializeSendTimer, applied to GetDataInterval and
            // StartTypeGetData for the import direction.
            GetDataTimer = new System.Windows.Forms.Timer
                               {
                                   Interval = StartTypeGetData == StartTypes.Cycle ? GetDataInterval*60000 : 60000,
                                   Tag = false
                               };
            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.DoNotStart) GetDataTimer.Start();
            else GetDataTimer.Tag = true;
        }

        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // deviceBusy is shared with GetDataTimerTick, so a send pass is skipped, not
                // queued, while an import pass is running; DoEvents calls inside the work can let
                // timer ticks run during a pass.
                if (deviceBusy) return;
                deviceBusy = true;
                // The timer stays stopped while the export runs and is restarted only for the
                // repeating modes, so the next interval is counted from the end of the pass.
                SendDataTimer.Stop();
                switch (StartTypeSendData)
                {
                    case StartTypes.WithServerStart:
                        SendDataToERP();                        
                        // One-shot mode: Tag true tells ThreadTimerTick that this direction is
                        // done, and the timer is not restarted.
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:                        
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    case StartTypes.EveryDayAtExactTime:                       
                        // With one-minute polling that restarts after the work, the next tick is
                        // at least 60 s later, so the daily run happens once in the matching
                        // minute and not twice.
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm")) SendDataToERP();                        
                        SendDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        // The full date and time must match to the minute; after the single run
                        // Tag becomes true, otherwise polling continues every minute.
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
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
                // Any failure in the export is logged and the whole server stops; deviceBusy is
                // left set here, but StopWorking clears it.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Mirrors SendDataTimerTick for the import direction, using the same deviceBusy
                // flag so that the two directions never run at once.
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
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm")) GetDataFromERP();                        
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
        
        private void ThreadTimerTick(object sender, EventArgs e)
        {
            ThreadTimer.Stop();
            // Both Tags become true only in the one-shot modes (WithServerStart after its run,
            // ExactDateTime after its run, DoNotStart from the start), so the server stops itself
            // only when neither direction has another run scheduled; Cycle and daily modes keep it
            // running.
            if ((bool) SendDataTimer.Tag && (bool) GetDataTimer.Tag)
            {
                StopWorking();
                return;
            }
            ThreadTimer.Start();            
        }

        private void WaitForZip()
        {
            // Waits up to 1000 × 10 ms, about 10 s plus message pumping, for zip_SaveProgress to
            // clear zipIsWorking; a timeout is only logged, and the caller continues either way.
            for (int i = 0; i < 1000; i++)
            {
                Application.DoEvents();
                Thread.Sleep(10);
                if (!zipIsWorking) return;
            }
            Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        /// <summary>
        /// заключване на файл
        /// </summary>
        /// <param name="pathName">път</param>
        /// <returns></returns>
        private static FileStream GetFileStream(string pathName)
        {
            // Opens the file read-only while allowing other handles to read and write it, so a
            // file still open elsewhere can be hashed.
            return new FileStream(pathName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        }
        
        /// <summary>
        /// изчисляване на контролна сума за файл
        /// </summary>
        /// <param name="filePath">път до файла</param>
        /// <returns></returns>
        private string FormattedMD5(string filePath)
        {
            // Returns the MD5 of the raw file bytes as decimal byte values separated by spaces,
            // for example bytes 0x0A and 0xFF give "10 255"; MakeImportFile writes this form into
            // the .import manifest.
            string hashDecimal = "";
            FileStream stream = null;
            using (MD5 md5 = MD5.Create())
            {
                stream = GetFileStream(filePath);
                byte[] hash = md5.ComputeHash(stream);
                stream.Close();
                foreach (byte bt in hash)
                {
                    hashDecimal += bt.ToString() + " ";
                }
            }
            return hashDecimal.Trim();
        }

        /// <summary>
        /// изчисляване на контролна сума за файл
        /// </summary>
        /// <param name="filePath">път до файла</param>
        /// <param name="decimalStringMD5">сравнявана контролна сума</param>
        /// <returns></returns>
        private bool CompareMD5(string filePath, string decimalStringMD5)
        {
            string md5decimal = "";
            using (MD5 md5 = MD5.Create())
            {
                // Hashes the file as decoded text re-encoded with defaultEncoding, not its raw
                // bytes, and joins the decimal byte values with no separator, for example "10255";
                // this is the form of md5Local in DataExist, which removes the spaces.
                byte[] computeHash = md5.ComputeHash(defaultEncoding.GetBytes(new StreamReader(filePath).ReadToEnd()));
                foreach (byte md5Char in computeHash) md5decimal += md5Char.ToString();
            }
            return decimalStringMD5 == md5decimal;
        }

        /// <summary>
        /// добавяне на нов ред в края на файла
        /// </summary>
        /// <param name="filePath">път до файла</param>
        private void AddCR(string filePath)
        {
            // Turns every lone LF into CRLF and leaves existing CRLF pairs alone, for example
            // "a\nb\r\nc" becomes "a\r\nb\r\nc"; a missing file is ignored. The rewrite uses
            // StreamWriter's default UTF-8, which writes no byte order mark.
            if (!File.Exists(filePath)) return;
            char[] chars;
            using (StreamReader sr = new StreamReader(filePath))
            {
                chars = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }
            List<char> temp = new List<char>();
            for (int i = 0; i < chars.Length; i++)
            {
                // The i == 0 check keeps chars[i - 1] from reading before the array when the text
                // starts with a newline.
                if (chars[i] == '\n' && (i == 0 || chars[i - 1] != '\r')) { temp.Add('\r'); }
                temp.Add(chars[i]);
            }
            using (TextWriter tw = new StreamWriter(filePath, false))
            {
                tw.Write(temp.ToArray());
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// премахване на ред от файла
        /// </summary>
        /// <param name="filePath">път до файла</param>
        private void RemoveCR(string filePath)
        {
            // Removes every CR, so CRLF endings become LF; unlike AddCR there is no existence
            // check, so a missing file makes the StreamReader throw.
            char[] chars;
            using (StreamReader sr = new StreamReader(filePath))
            {
                chars = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }
            List<char> temp = new List<char>();
            for (int i = 0; i < chars.Length; i++)
            {
                if (chars[i] != '\r') { temp.Add(chars[i]); }
            }
            using (TextWriter tw = new StreamWriter(filePath, false))
            {
                tw.Write(temp.ToArray());
                tw.Flush();
                tw.Close();
            }
        }

        /// <summary>
        /// Zips every file of the given exchange sub-folder (IN or OUT) as flat entries into
        /// Archive\&lt;folder&gt;\&lt;sequenceNumber&gt;.zip; the archive folder is created even
        /// when there is nothing to zip, and a ZIP is saved only if at least one file was added.
        /// </summary>
        private void MakeArchive(string folderToArchive)
        {
            string fileName = "";
            using (ZipFile zip = new ZipFile())
            {
                zip.SaveProgress += zip_SaveProgress;
                foreach (string f in Directory.GetFiles(GlobalExchangeFolder + "\\" + folderToArchive))
                {
                    Application.DoEvents();
                    fileName = Path.GetFileName(f);
                    zip.AddFile(GlobalExchangeFolder  + "\\" + folderToArchive + "\\" + fileName).FileName = fileName;
                }
                if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive)) Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive);
                if (zip.Count > 0)
                {
                    Application.DoEvents();                    
                    // Saving raises SaveProgress events, and zip_SaveProgress deletes the files
                    // listed in filesList once the save is complete.
                    zip.Save(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\" + folderToArchive + "\\" + sequenceNumber + ".zip");
                }
            }
            // The wait runs even when no ZIP was saved; zipIsWorking is then already false, so it
            // returns on the first check.
            WaitForZip();
        }

        private readonly string ArchiveDirectory;

        /// <summary>
        /// Every progress event marks the ZIP as busy; only the Saving_Completed event clears the
        /// flag and deletes from folderToWatch each name in filesList that does not contain
        /// "status". Delete errors are ignored, so a locked file stays in place.
        /// </summary>
        private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            Application.DoEvents();
            if (e.EventType != ZipProgressEventType.Saving_Completed) return;
            zipIsWorking = false;
            foreach (string f in filesList)
            {
                Application.DoEvents();
                if (f.Contains("status")) continue;
                try
                {
                    File.Delete(folderToWatch + "\\" + f);
                    continue;
                }
                catch
                {
                }                
            }
        }

        /// <summary>
        /// A single SFTP session shared by the download, upload and status steps; CheckSFTP creates
        /// it on first use and StopWorking closes it.
        /// </summary>
        private SharpSsh.Sftp sshCp;

        private bool CheckSFTP()
        {            
            // The client is built once from the configured address and credentials; the port text
            // is converted with Convert.ToInt32, so a non-numeric port throws.
            if (sshCp == null) sshCp = new SharpSsh.Sftp(FTPServerAddress, UserLogin, UserPassword);
            if (!sshCp.Connected) sshCp.Connect(Convert.ToInt32(FTPServerPort));
            // Polls up to 1000 × 10 ms, about 10 s, for the connection, showing the FTPConnecting
            // state; false means the caller skips its SFTP work for this pass.
            for (int i = 0; i < 1000; i++)
            {
                ServerActiveState = ServerActiveState.FTPConnecting;
                Application.DoEvents();
                if (sshCp.Connected) return true;
                Thread.Sleep(10);
            }
            return false;
        }

        private bool PreProcessFTP()
        {
            if (CheckSFTP() == false) return false;
            // Lists the remote "out" folder; names of three characters or fewer are dropped, which
            // removes "." and "..", and only names containing ".export" or ".txt" are downloaded
            // into the local OUT folder. Remote files are left in place here.
            ArrayList lstFiles = sshCp.GetFileList("out");            
            List<string> temp = new List<string>();
            foreach (object fileName in lstFiles)
            {
                if (fileName.ToString().Length > 3)
                {
                    if (fileName.ToString().Contains(".export") || fileName.ToString().Contains(".txt"))
                    {
                        temp.Add("out/" + fileName);
                    }
                }
            }           
            sshCp.Get(temp.ToArray(), folderToWatch);
            return true;
        }

        private bool PostProcessFTP()
        {
            if (CheckSFTP() == false) return false;
            ArrayList lstFiles = sshCp.GetFileList("out");  
            // Uploads each local .status file from OUT to the remote "out" folder and deletes the
            // local copy once Put returns.
            string[] localStatusFiles = Directory.GetFiles(folderToWatch, "*.status");
            foreach (string localFile in localStatusFiles)
            {
                sshCp.Put(localFile, "out");
                File.Delete(localFile);
                Application.DoEvents();
            }
            return true;
        }

        private void SendDataToERP()
        {
            // Order matters: the three Select steps fill orderFeedBack, prices and sales, and
            // ExportOrdersData reads the counts of all three lists, so none of them may still be
            // null.
            SelectOperations();
            SelectPrices();
            SelectSales();
            ExportOrdersData();
            ServerActiveState = ServerActiveState.Idle;           
        }

        /// <summary>
        /// IN and OUT paths, set in StartWorking.
        /// </summary>
        private string folderToWrite;        
        private string folderToWatch;
        /// <summary>
        /// Number shared by file names, manifests, status files and ZIP names; the send pass sets
        /// it from a stored counter, and the import pass sets it from each data file name.
        /// </summary>
        private string sequenceNumber;
        /// <summary>
        /// Names of the files handled in the current pass; the .import manifest, the .status file
        /// and the deletion in zip_SaveProgress all read it.
        /// </summary>
        private List<string> filesList;

        private void SelectOperations()
        {
            // Creates the feedback lists empty; nothing here fills them, but ExportOrdersData
            // checks orderFeedBack.Count, so the list must exist.
            orderFeedBack = new List<OrderFeedBack>();
            orderFeedBackDetails = new List<OrderFeedBackDetails>();
        }

        private void SelectPrices()
        {
            prices = new List<Prices>();
            // The depot code starts as the object code of the first operation of type 19 or 2, the
            // same type values that OrderExist and SelectSales query; with no such operation, no
            // prices are exported.
            DataSet depotRows = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 operations.ObjectID FROM operations WHERE (operations.OperType = 19 OR operations.OperType = 2)", "operations");
            if (depotRows.Tables[0].Rows.Count < 1) return;
            GlobalData.WHPro.objects.Find((long)(int)depotRows.Tables[0].Rows[0]["ObjectID"]);
            string depotCode = GlobalData.WHPro.objects.Object.Code;
            try
            {
                // If the default registration row yields a value, it replaces the object code with
                // "_EO" removed, for example "D01_EO" becomes "D01"; a null result throws, is
                // caught, and the object code stays.
                object result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 BankVATAcct FROM registration WHERE IsDefault = -1", new object[] { "registration" });
                depotCode = result.ToString().Replace("_EO", "");
            }
            catch (Exception){}
            // get all goods from selected group(s)
            string selectedGroups = GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2);
            // GoodsGroupsIDList is expected with leading and trailing commas, as SelectSales also
            // assumes, so ",3,7," is cut to "3,7" for the IN list.
            DataSet goodsSelection = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM goods WHERE GroupID IN (" + selectedGroups + ")", "goods");

            if (goodsSelection.Tables[0].Rows.Count < 1) return;
            foreach (DataRow selectedRow in goodsSelection.Tables[0].Rows)
            {
                Application.DoEvents();
                // Find makes this good the current WHPro good, which GetPriceOut, Ratio and
                // VATValue below read.
                GlobalData.WHPro.goods.Find((long)Convert.ToInt32(selectedRow["ID"]));
                Prices temp = default(Prices);
                temp.CompanyCode = COMPANY_CODE;
                temp.DepotLinkID = depotCode;                
                GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good);
                // Trade multiplies the GetPriceOut result by the good's Ratio, for example 1.25 ×
                // 12 gives "15.000000"; Consumer writes it unchanged. Any other unit leaves Price
                // null, which is written as an empty field. The formatting uses the current
                // culture's decimal separator.
                if (MeasureUnit == GoodsUnits.Trade)
                {
                    temp.Price = (GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good) * GlobalData.WHPro.goods.Good.Ratio).ToString("0.000000");
                }
                else if (MeasureUnit == GoodsUnits.Consumer)
                {
                    temp.Price = GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good).ToString("0.000000");
                }
                temp.SKULinkID = GetIDFieldValue(GlobalData.WHPro.goods.Good.ID);
                double vat = GlobalData.WHPro.goods.Good.VATValue;
                temp.VAT = vat.ToString("0.000000");
                // Goods whose configured ID field is empty or blank are left out of the price
                // list.
                if (!String.IsNullOrEmpty(temp.SKULinkID.Trim())) prices.Add(temp);
            }
        }

        private void SelectSales()
        {
            // Picks sale operations (type 2) whose note lacks the ProcessedTaltedex marker;
            // DISTINCT on Acct and Note gives one row per sale document instead of one per line.
            DataSet saleOperations = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT DISTINCT a.Acct, a.Note FROM operations a WHERE a.Note NOT LIKE '%ProcessedTaltedex%' AND a.OperType = 2", "operations");            
            SaleOperation saleOperation = new SaleOperation(GlobalData.WHPro);
            sales = new List<Sales>();            
            foreach (DataRow saleOper in saleOperations.Tables[0].Rows)
            {
                Application.DoEvents();
                Sales temp;
                string orderId = "0";
                string orderDate = "";
                string deliveryDate = "";
                ((WarehouseProOperation)saleOperation).baseOperation.LoadOperationFromDatabase(CommonModule.TOperType.Sale, Convert.ToInt32(saleOper["Acct"]));
                // Prefixes the note of every row of this sale with the marker as soon as the sale
                // is loaded, so the query above will not pick the sale again in a later pass.
                GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET operations.Note = 'ProcessedTaltedex ' + operations.Note WHERE operations.Acct = ? AND operations.OperType = ?", new object[] { Convert.ToInt32(saleOper["Acct"]), (int)CommonModule.TOperType.Sale });
                
                DataTable saledGoods = ((WarehouseProOperation)saleOperation).baseOperation.OperationTable;
                try
                {
                    // Notes written by MakeOrders have the form "Electronic Order 123\r\nOrder
                    // Date …"; splitting on CR and trimming gives orderId "123" and the rest of
                    // the second line as the order date. A note without a CR throws at index 1, so
                    // the catch resets both values.
                    orderId = (saleOper["Note"].ToString().Split('\r')[0].Contains("Electronic Order")) ? saleOper["Note"].ToString().Split('\r')[0].Replace("Electronic Order", "").Trim() : "0";
                    orderDate = (saleOper["Note"].ToString().Split('\r')[1].Contains("Order Date")) ? saleOper["Note"].ToString().Split('\r')[1].Replace("Order Date", "").Trim() : ((WarehouseProOperation)saleOperation).baseOperation.DocDate.ToString("dd.MM.yyyy");
                }
                catch (Exception ex)
                {
                    // On any parse error the sale is treated as not coming from an electronic
                    // order, even if the first line held an ID, and the document date is used as
                    // the order date.
                    orderId = "0";
                    orderDate = ((WarehouseProOperation)saleOperation).baseOperation.DocDate.ToString("dd.MM.yyyy");
                }
                // The delivery date is always the sale's document date, in dd.MM.yyyy format.
                deliveryDate = ((WarehouseProOperation)saleOperation).baseOperation.DocDate.ToString("dd.MM.yyyy");
                
                // posNum counts only the lines kept; lines skipped by the group filter undo their
                // increment, so positions stay consecutive, for example kept, skipped, kept gives
                // 1 and 2.
                int posNum = 0;
                foreach (DataRow dr in saledGoods.Rows)
                {
                    Application.DoEvents();
                    posNum++;
                    temp = default(Sales);
                    temp.OrderID = orderId;
                    temp.OrderDate = orderDate;
                    temp.DeliveryDate = deliveryDate;                    
                    // Every exported sales line gets order type "A" and this fixed payment code;
                    // CostCenter is never assigned and is written as an empty last field.
                    temp.OrderType = "A";
                    temp.PaymentType = "R3 FM";
                    temp.CompanyCode = COMPANY_CODE;
                    // Uses the partner's value in the configured ID field; when that is blank, the
                    // default registration's Note1 is used, or BankVATAcct if Note1 is null, empty
                    // or a single space, and "NotSpecified" if that is also null or a single
                    // space. Unlike the depot code, "_EO" is kept here.
                    temp.POALinkID = GetPartnerCode(((WarehouseProOperation)saleOperation).baseOperation.PartnerID);
                    if (String.IsNullOrEmpty(temp.POALinkID.Trim()) || temp.POALinkID.Trim() == " ")
                    {
                        object result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 Note1  FROM registration WHERE IsDefault = -1", new object[] { "registration" });
                        if (result == null || result.ToString() == string.Empty || result.ToString() == " ") result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 BankVATAcct FROM registration WHERE IsDefault = -1", new object[] { "registration" });
                        temp.POALinkID = (result != null && result.ToString() != " ") ? result.ToString() : "NotSpecified";
                    }                    
                    // Sales that did not come from an electronic order get position "0"; the
                    // others get their running line number.
                    temp.PositionNumber = (orderId == "0") ? "0" : posNum.ToString(CultureInfo.InvariantCulture);
                    // The distributor is the sale's object code; if that is empty, the
                    // registration fallback of Note1, then BankVATAcct, with "_EO" removed, is
                    // tried, and any error leaves it as it was.
                    GlobalData.WHPro.objects.Find((long)((WarehouseProOperation)saleOperation).baseOperation.ObjectID);
                    temp.DistributorID = GlobalData.WHPro.objects.Object.Code;
                    if (String.IsNullOrEmpty(temp.DistributorID))
                    {
                        try
                        {
                            object result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 Note1 FROM registration WHERE IsDefault = -1", new object[] { "registration" });
                            if (String.IsNullOrEmpty(result.ToString())) result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 BankVATAcct FROM registration WHERE IsDefault = -1", new object[] { "registration" });
                            temp.DistributorID = result.ToString().Replace("_EO", "");
                        }
                        catch (Exception ex){}                        
                    }

                    // Loads the good so that its GroupID and Ratio are current; the cast requires
                    // GoodID to come back as a boxed int.
                    GlobalData.WHPro.goods.Find((int)dr["GoodID"]);

                    double valueRatio = 1;
                    temp.SKULinkID = GetIDFieldValue((int) dr["GoodID"]);
                    // Lines whose good is not in one of the selected groups are dropped; the list
                    // must have the ",id," form, for example ",3,7," contains ",7,".
                    if (!GoodsGroupsIDList.Contains("," + GlobalData.WHPro.goods.Good.GroupID + ","))
                    {
                        posNum--;
                        continue;
                    }                    
                    // Consumer takes the factor from the goods column named by KIDField, Trade
                    // uses the good's Ratio, and other units keep 1; for example a quantity of 2
                    // with factor 12 gives WSQuantity "2" and ConsumerQuantity "24", with
                    // fractions rounded to whole numbers.
                    if (MeasureUnit == GoodsUnits.Consumer)
                    {
                        valueRatio = GetRatio(dr["GoodID"].ToString());
                    }
                    else if (MeasureUnit == GoodsUnits.Trade)
                    {
                        valueRatio = GlobalData.WHPro.goods.Good.Ratio;
                    }
                    
                    temp.WSQuantity = Convert.ToDouble(dr["Quantity"]).ToString("0");
                    temp.ConsumerQuantity = (Convert.ToDouble(dr["Quantity"]) * valueRatio).ToString("0");
                    // Both price fields take the same PriceOut value, formatted to two decimals
                    // with the current culture.
                    temp.WSPrice = Convert.ToDouble(dr["PriceOut"]).ToString("0.00");
                    temp.ConsumerPrice = Convert.ToDouble(dr["PriceOut"]).ToString("0.00");
                    sales.Add(temp);
                }
            }
        }

        /// <summary>
        /// Reads, for one good ID, the goods column named by the GoodsIDField enum value; it
        /// returns "" when the row is missing or the value is DBNull, and casts the value to
        /// string, so the column must hold text.
        /// </summary>
        private string GetIDFieldValue(long goodID)
        {
            string goodField = "";

            DataSet goodsSet = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT " + GoodsIDField.ToString() + " FROM goods WHERE goods.ID =" + goodID, "goods");
            if (goodsSet.Tables[0].Rows.Count > 0)
            {
                if (goodsSet.Tables[0].Rows[0][GoodsIDField.ToString()].GetType() == typeof(DBNull)) return "";
                else goodField = (string)goodsSet.Tables[0].Rows[0][GoodsIDField.ToString()];
            }
            return goodField;
        }
        /// <summary>
        /// Filled anew by SelectPrices and SelectSales on each send pass and written out by
        /// ExportOrdersData.
        /// </summary>
        private List<Prices> prices; 
        private List<Sales> sales;

        private void ExportOrdersData()
        {            
            filesList = new List<string>();
            // The next number is the stored counter plus one, for example "41" gives "42"; it is
            // saved only when something is exported, but the computed value still names the
            // .import file and the IN archive of an empty pass.
            sequenceNumber = (Convert.ToInt32(GlobalData.GetApplicationProperty("sequenceNumber", "0")) + 1).ToString();            
            if (orderFeedBack.Count > 0 || sales.Count > 0 || prices.Count > 0)
            {
                GlobalData.UpdateProperty("sequenceNumber", sequenceNumber);
                if (sales.Count > 0)
                {
                    // Name pattern BG10_Sales_<yyyyMMdd_HHmmss>_<sequence>.txt; the bare name goes
                    // into filesList for the manifest, and the full path is used for writing.
                    string fileName = "BG10_Sales_" + String.Format("{0:yyyyMMdd_HHmmss}_", DateTime.Now) + sequenceNumber + ".txt";
                    filesList.Add(fileName);
                    fileName = folderToWrite + "\\" + fileName;
                    if (File.Exists(fileName)) File.Delete(fileName);
                    using (TextWriter tw = new StreamWriter(fileName, false, defaultEncoding))
                    {
                        // Lines with the same order, POA, SKU and consumer price are merged before
                        // writing; GroupSales empties the list it is given, so sales is reassigned
                        // to the result.
                        sales = GroupSales(sales);
                        foreach (Sales s in sales)
                        {                                                        
                            // Fifteen pipe-separated fields; text codes are wrapped in single
                            // quotes, while numbers and dates are written bare.
                            // ParseOrderHeaderRecord and the other parsers strip such quotes on
                            // input.
                            tw.WriteLine("{0}|'{1}'|'{2}'|'{3}'|'{4}'|{5}|{6}|'{7}'|'{8}'|{9}|{10}|{11}|{12}|{13}|{14}", s.OrderID, s.CompanyCode, s.POALinkID, s.DistributorID, s.OrderType, s.OrderDate, s.DeliveryDate, s.PaymentType, s.SKULinkID, s.PositionNumber, s.WSQuantity, s.ConsumerQuantity, s.WSPrice, s.ConsumerPrice, s.CostCenter);
                        }
                    }
                }
                if (prices.Count > 0)
                {
                    string fileName = "BG10_Prices_" + String.Format("{0:yyyyMMdd_HHmmss}_", DateTime.Now) + sequenceNumber + ".txt";                    
                    filesList.Add(fileName);
                    fileName = folderToWrite + "\\" + fileName;
                    if (File.Exists(fileName)) File.Delete(fileName);
                    using (TextWriter tw = new StreamWriter(fileName, false, defaultEncoding))
                    {
                        foreach (Prices p in prices)
                        {
                            // Five fields per good: quoted company, depot and SKU codes, then the
                            // formatted price and VAT percentage.
                            tw.WriteLine("'{0}'|'{1}'|'{2}'|{3}|{4}", p.CompanyCode, p.DepotLinkID, p.SKULinkID, p.Price, p.VAT);
                        }
                        tw.Close();
                    }
                }
            }
            // The manifest, status download, archiving and upload run even when nothing was
            // exported in this pass.
            MakeImportFile();
        }

        /// <summary>
        /// Merges sales lines that agree on ConsumerPrice, POALinkID, SKULinkID and OrderID,
        /// summing their wholesale and consumer quantities; other fields, such as PositionNumber,
        /// come from the first line of each group. For example, quantities 2 and 3 for the same SKU
        /// and price become one line with 5.
        /// </summary>
        private List<Sales> GroupSales(List<Sales> _sales)
        {
            List<Sales> retVal = new List<Sales>();
            for (int i = 0; i < _sales.Count; i++)
            {
                Sales currentSale = _sales[i];
                List<Sales> currentSales = _sales.FindAll(
                    delegate(Sales _sale)
                    {
                        return _sale.ConsumerPrice == currentSale.ConsumerPrice &&
                               _sale.POALinkID == currentSale.POALinkID &&
                               _sale.SKULinkID == currentSale.SKULinkID &&
                               _sale.OrderID == currentSale.OrderID;
                    });
                // Every line of the current group, including currentSale, is removed from the
                // input, so each line is counted in exactly one group and the caller's list ends
                // empty.
                _sales.RemoveAll(
                    delegate(Sales _sale)
                    {
                        return _sale.ConsumerPrice == currentSale.ConsumerPrice &&
                               _sale.POALinkID == currentSale.POALinkID &&
                               _sale.SKULinkID == currentSale.SKULinkID &&
                               _sale.OrderID == currentSale.OrderID;
                    });
                Sales temp = currentSale;
                temp.WSQuantity = "0";
                temp.ConsumerQuantity = "0";
                for (int j = 0; j < currentSales.Count; j++)
                {
                    Sales tempSale = currentSales[j];
                    temp.WSQuantity = (Convert.ToDouble(temp.WSQuantity) + Convert.ToDouble(tempSale.WSQuantity)).ToString("0");
                    temp.ConsumerQuantity = (Convert.ToDouble(temp.ConsumerQuantity) + Convert.ToDouble(tempSale.ConsumerQuantity)).ToString("0");
                }
                retVal.Add(temp);
                // After the removal the next unprocessed line has moved to index 0, so i--
                // followed by the loop's i++ keeps reading index 0 until the list is empty.
                i--;
            }
            return retVal;
        }

        private void MakeImportFile()
        {
            // The manifest is named <yyyyMMdd_HHmmss>_<sequence>.import and holds one "file=MD5"
            // line per data file, using the space-separated decimal form from FormattedMD5.
            string fileName = folderToWrite + String.Format("\\{0:yyyyMMdd_HHmmss}_{1}.import", DateTime.Now, sequenceNumber);
            using (TextWriter tw = new StreamWriter(fileName, false, defaultEncoding))
            {
                foreach (string exportFile in filesList)
                {                   
                    tw.WriteLine("{0}={1}", exportFile, FormattedMD5(folderToWrite + "\\" + exportFile));
                }
                tw.Close();
                // With no entries the file holds only the three-byte UTF-8 preamble, so anything
                // under 4 bytes is treated as empty and deleted.
                if (new FileInfo(fileName).Length < 4)
                {
                    File.Delete(fileName);
                }       
            }
            // Remote status files are fetched before the IN folder is zipped.
            GetPreviosStatus();
            MakeArchive("IN");

            if (Interface == Interfaces.SFTP && CheckSFTP())
            {
                // Local .status files in IN are deleted and not uploaded; the data files go up
                // before the manifest, so a manifest does not reach the remote "in" folder ahead
                // of the files it lists. Each local copy is deleted after its upload call.
                string[] localStatusFiles = Directory.GetFiles(folderToWrite, "*.status");
                foreach (string localFile in localStatusFiles)
                {
                    Application.DoEvents();
                    File.Delete(localFile);
                }
                string[] files = Directory.GetFiles(folderToWrite, "*.txt");
                sshCp.Put(files, "in");
                foreach (string fileToDelete in files)
                {
                    Application.DoEvents();
                    File.Delete(fileToDelete);
                }
                files = Directory.GetFiles(folderToWrite, "*.import");
                sshCp.Put(files, "in");
                foreach (string fileToDelete in files)
                {
                    Application.DoEvents();
                    File.Delete(fileToDelete);
                }
            }            
        }

        private void GetPreviosStatus()
        {
            if (Interface == Interfaces.SFTP && CheckSFTP())
            {
                // Downloads every remote "in" entry whose name contains "status" into the local
                // Archive\IN folder; the remote copies stay where they are.
                ArrayList lstFiles = sshCp.GetFileList("in");
                foreach (object fileName in lstFiles)
                {
                    if (fileName.ToString().Contains("status"))
                    {
                        if (!Directory.Exists(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN")) Directory.CreateDirectory(GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN");
                        sshCp.Get("in/" + fileName, GlobalExchangeFolder + "\\" + ArchiveDirectory + "\\IN");
                        Application.DoEvents();
                    }
                }
            }
        }

        /// <summary>
        /// Reads the conversion factor from the goods column named by KIDField; it returns 1 when
        /// there is no row, the value is DBNull or the value cannot be converted, for example "12"
        /// gives 12.
        /// </summary>
        private double GetRatio(string parameter)
        {
            double value = 1;
            DataSet partnerSet =
                GlobalData.WHPro.dbApp.ExecuteDataset(
                    "SELECT TOP 1 " + KIDField.ToString() + " FROM goods WHERE ID = " + parameter,
                    "partners");
            if (partnerSet.Tables[0].Rows.Count > 0)
            {
                if (partnerSet.Tables[0].Rows[0][KIDField.ToString()].GetType() == typeof (DBNull)) return 1;
                try
                {
                   value = Convert.ToDouble(partnerSet.Tables[0].Rows[0][KIDField.ToString()]);
                }
                catch
                {
                    value = 1;
                }
            }
            return value;
        }

        private bool DataExist()
        {
            // With SFTP, the remote files are downloaded into OUT first; a failed connection ends
            // the pass with false before any import is done.
            if (Interface == Interfaces.SFTP && PreProcessFTP() == false) return false;
            if (Directory.Exists(folderToWatch))
            {
                string[] files = Directory.GetFiles(folderToWatch, "*.export");
                string text = "";

                foreach (string file in files)
                {
                    // Each manifest starts a new filesList holding its own name, so MakeStatusFile
                    // and the OUT archive deal with one manifest at a time.
                    filesList = new List<string> { Path.GetFileName(file) };

                    using (TextReader tr = new StreamReader(file))
                    {
                        while ((text = tr.ReadLine()) != null)
                        {
                            // Each manifest line must be "file=hash"; a line without '=' makes
                            // Substring throw, which ends the pass through the timer handler's
                            // catch.
                            string fileOriginalName = text.Substring(0, text.IndexOf("="));
                            string file2Process = folderToWatch + "\\" + fileOriginalName;
                            // The name fragments are case-sensitive: customer files need
                            // "_CUSTOMERS_", while orders, POA and sales files need "_Orders_",
                            // "_POAS_" and "_Sales_".
                            if (file2Process.Contains("_CUSTOMERS_")) _Customers = file2Process;
                            if (file2Process.Contains("_Orders_")) _Orders = file2Process;
                            if (file2Process.Contains("_POAS_")) _POAs = file2Process;
                            if (file2Process.Contains("_Sales_")) _Sales = file2Process;
                            // Every listed file is normalised to CRLF line endings before it is
                            // parsed.
                            AddCR(file2Process);
                            string md5Local = text.Substring(text.IndexOf("=") + 1).Replace(" ", "");
                            filesList.Add(fileOriginalName);
                            // The sequence is the text between the first '_' at or after index 24
                            // and the first '.', for example a 24-character prefix followed by
                            // "_42.txt" gives "42"; a name shorter than 24 characters makes
                            // IndexOf throw.
                            sequenceNumber = fileOriginalName.Substring(fileOriginalName.IndexOf("_", 24) + 1, fileOriginalName.IndexOf(".") - fileOriginalName.IndexOf("_", 24) - 1);
                        }
                    }

                    // Customers are parsed first because UpdateCustomerList looks them up, and POA
                    // records come before orders because MakeOrders needs customersExt and the
                    // partners that UpdateCustomerList adds.
                    ProcessCustomers();
                    ProcessPOAs();
                    ProcessOrders();

                    // Writes and archives a status file for this manifest; the archive step then
                    // deletes the processed files from OUT.
                    MakeStatusFile();
                }
            }
            // The status files are uploaded only after all manifests have been handled.
            if (Interface == Interfaces.SFTP && PostProcessFTP() == false) return false;            
            return true;
        }

        /// <summary>
        /// Full paths of the most recent customers, orders, POA and sales files named in a
        /// manifest; the Parse methods open them.
        /// </summary>
        private string _Customers;
        private string _Orders;
        private string _POAs;
        private string _Sales;

        private void GetDataFromERP()
        {
            // DataExist's result is not used; the state goes back to Idle either way.
            DataExist();
            ServerActiveState = ServerActiveState.Idle;
        }

        private void ProcessOrders()
        {
            ParseOrders();
            MakeOrders();
        }

        /// <summary>
        /// Builds one order operation per header not yet imported. The details are found through
        /// matchValue and the POA through matchString, and headers whose partner (looked up by the
        /// POA LinkID) or configured ServerObject is missing are skipped.
        /// </summary>
        private void MakeOrders()
        {
            foreach (OrderHeaderRecord orderHeaderRecord in orders)
            {
                if (OrderExist(orderHeaderRecord.ID)) continue;
                matchValue = orderHeaderRecord.ID;
                List<OrderDetailRecord> currentOderDetails = orderDetail.FindAll(CurrentOrderDetailsMatch);
                matchString = orderHeaderRecord.POALinkID;
                // List.Find returns a default record with null fields when no POA record matches.
                CustomerRecordExt custRecExt = customersExt.Find(CustomerRecordExtMatch);                
                if (GlobalData.WHPro.partners.Find(GetPartnerID(custRecExt.LinkID)) != INomenclature.SearchResultsType.Found) continue;
                if (GlobalData.WHPro.objects.Find(ServerObject) != INomenclature.SearchResultsType.Found) continue;
                Operation = new JalreTia.Operations.OrderOperation(GlobalData.WHPro);
                Operation.Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                // DateTime.Parse reads the delivery date with the current culture.
                Operation.baseOperation.DocDate = DateTime.Parse(orderHeaderRecord.DeliveryDate);
                // This note format is what OrderExist searches for and what SelectSales later
                // splits into order ID and order date.
                Operation.baseOperation.DocNote = "Electronic Order " + orderHeaderRecord.ID + "\r\nOrder Date " + orderHeaderRecord.OrderDate;
                
                foreach (OrderDetailRecord odr in currentOderDetails)
                {
                    Application.DoEvents();
                    // GetGoodID also makes the good current, so GetPriceOut and Ratio below refer
                    // to this SKU.
                    int goodId = GetGoodID(odr.SKULinkId);
                    // Consumer adds the consumer quantity at the consumer base price; Trade
                    // converts packs to units, for example 2 packs of Ratio 12 at 30.00 become 24
                    // units at 2.50. The file's Discount is multiplied by 100, so 0.05 becomes 5.
                    if (MeasureUnit == GoodsUnits.Consumer)
                    {
                        Operation.AddByID(goodId, odr.ConsumerQuantity, GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good),
                                  odr.Discount * 100, odr.ConsumerBasicPrice, odr.VAT);
                    }
                    else if (MeasureUnit == GoodsUnits.Trade)
                    {
                        Operation.AddByID(goodId, odr.WSQuantity * GlobalData.WHPro.goods.Good.Ratio, GlobalData.WHPro.GetPriceOut(GlobalData.WHPro.goods.Good),
                                  odr.Discount * 100, odr.WSBasicPrice / GlobalData.WHPro.goods.Good.Ratio, odr.VAT);
                    }
                }
                // On a failed save a modal MessageBox names the invalid column, holding up the
                // pass until it is closed.
                if (Operation.Save()) continue;
                if (Operation.InvalidData != null) MessageBox.Show(Operation.InvalidData.Value.ColumnName);
            }
        }

        private bool OrderExist(int id)
        {
            // Looks for an order operation (type 19) whose note starts with the exact marker; the
            // CRLF after the ID keeps order 12 from matching a note for order 123.
            DataSet orderSelection = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note LIKE 'Electronic Order " + id + "\r\n%'", "operations");
            return orderSelection.Tables[0].Rows.Count > 0;
        }

        /// <summary>
        /// Detail lines of every order in the current orders file, filled by ParseOrders.
        /// </summary>
        private List<OrderDetailRecord> orderDetail;  
       
        /// <summary>
        /// List.Find predicate; the caller must set matchString before each search.
        /// </summary>
        private bool CustomerRecordExtMatch(CustomerRecordExt customerRecordExt)
        {
            return customerRecordExt.LinkID == matchString;
        }

        /// <summary>
        /// POA records parsed from the current POA file.
        /// </summary>
        private List<CustomerRecordExt> customersExt;
        
        /// <summary>
        /// List.FindAll predicate; the int OrderID is compared with the double matchValue set by
        /// MakeOrders.
        /// </summary>
        private bool CurrentOrderDetailsMatch(OrderDetailRecord orderDetailRecord)
        {
            return orderDetailRecord.OrderID == matchValue;
        }

        private void ProcessPOAs()
        {
            // Parsing fills customersExt, then missing partners are created from it.
            ParsePOAs();
            UpdateCustomerList();
        }

        private void ProcessCustomers()
        {
            // Customers are only parsed; they serve as a lookup table in UpdateCustomerList.
            ParseCustomers();
        }

        /// <summary>
        /// Predicate for customers.Find, keyed on matchString.
        /// </summary>
        private bool CustomerMatch(CustomerRecord customerRecord)
        {
            return customerRecord.LinkID == matchString;
        }

        private void UpdateCustomerList()
        {            
            // Adds a partner for each POA record whose LinkID is not yet found in the configured
            // partner ID field; existing partners are not updated.
            foreach (CustomerRecordExt cust in customersExt)
            {
                Application.DoEvents();
                if (GlobalData.WHPro.partners.Find(GetPartnerID(cust.LinkID)) == INomenclature.SearchResultsType.Found) continue;
                // Customer LinkIDs carry a "999" prefix relative to the POA's CustomerLinkID, for
                // example "123" is found as "999123"; when no customer matches, the record is
                // default and its fields are null.
                matchString = "999" + cust.CustomerLinkID;
                CustomerRecord customerRecord = customers.Find(CustomerMatch);
                // The POA supplies the code, address, phone and city, the customer supplies the
                // fiscal number and the Display fields, and the remaining text fields get a single
                // space. Parsed fields already end in a space, so Address becomes "street " + " "
                // + "address ".
                CommonModule.TPartner partner = new CommonModule.TPartner
                                       {
                                           Code = cust.LinkID,
                                           Company = cust.Name,
                                           Bulstat = customerRecord.FiscalNumber,
                                           Address = cust.Street + " " + cust.Address,
                                           Phone = cust.Phone + " " + cust.Mobile,
                                           Fax = cust.Fax,
                                           email = cust.Email,
                                           TaxNo = " ",
                                           MOL = " ",
                                           City = cust.City,
                                           Search = cust.Name,
                                           DisplayAddress = customerRecord.Street + " " + customerRecord.Address,
                                           DisplayCompany = customerRecord.Name,
                                           DisplayCity = customerRecord.City,
                                           DisplayPhone = customerRecord.Phone + " " + customerRecord.Mobile,
                                           DisplayMOL = " ",
                                           GroupID = -1,
                                           PriceGroup = CommonModule.GoodPriceGroup.Trade,
                                           Discount = 0,
                                           BankAcct = " ",
                                           BankCode = " ",
                                           BankName = " ",
                                           BankVATAcct = " ",
                                           Type = CommonModule.PartnerType.Client,
                                           Note1 = " ",
                                           Note2 = " ",
                                           IsVeryUsed = true,
                                           Disabled = false,
                                           CardNumber = cust.LinkID
                                       };
                GlobalData.WHPro.partners.Partner = partner;
                // A failed insert shows the customer's name in a modal MessageBox and moves on to
                // the next POA.
                if (!GlobalData.WHPro.partners.Add()) MessageBox.Show(customerRecord.Name);
            }
        }

        private void ParseCustomers()
        {
            string text = "";
            customers = new List<CustomerRecord>();
            // The StreamReader is opened outside the try, so a missing or null path throws to the
            // timer handler; inside, the first malformed line is logged with its line number,
            // reading stops, and the records already read are kept.
            using (TextReader tr = new StreamReader(_Customers))
            {
                int linenumber = 0;
                try
                {
                    while ((text = tr.ReadLine()) != null)
                    {
                        linenumber++;
                        customers.Add(ParseCustomerRecord(text));
                    }
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "File format error: " + _Customers + "\r\n" + "Line number: " + linenumber + "\r\n" + ex.Message);
                }                
            }
        }

        private void ParsePOAs()
        {
            string text = "";
            customersExt = new List<CustomerRecordExt>();
            // No error handling here: one malformed POA line throws out of the whole import pass.
            using (TextReader tr = new StreamReader(_POAs))
            {
                while ((text = tr.ReadLine()) != null) customersExt.Add(ParseCustomerExtRecord(text));
            }
        }
       
        private void ParseOrders()
        {
            string text = "";
            orders = new List<OrderHeaderRecord>();
            orderDetail = new List<OrderDetailRecord>();

            // Lines before "#DETAILS" are headers (a "#HEADER" line is skipped), and every line
            // after it is a detail line; reading stops at the first "#DETAILS" line.
            using (TextReader tr = new StreamReader(_Orders))
            {
                while ((text = tr.ReadLine()) != null)
                {
                    if (text.Contains("#HEADER")) continue;
                    if (text.Contains("#DETAILS")) break;
                    orders.Add(ParseOrderHeaderRecord(text));
                }
                while ((text = tr.ReadLine()) != null) orderDetail.Add(ParseOrderDetailRecord(text));
            }
        }

        private OrderDetailRecord ParseOrderDetailRecord(string textLine)
        {
            // All single quotes are removed and the line is split on '|'; at least 19 fields are
            // needed, and numbers are parsed with the current culture.
            string[] elements = textLine.Replace("'", "").Split('|');
            OrderDetailRecord orderDetailRecord;
            orderDetailRecord.OrderID = Convert.ToInt32(elements[0].Trim());
            orderDetailRecord.Position = Convert.ToInt32(elements[1].Trim());
            orderDetailRecord.CompanyCode = elements[2].Trim();
            orderDetailRecord.SKULinkId = elements[3].Trim();
            orderDetailRecord.WSBasicPrice = Convert.ToDouble(elements[4].Trim());
            orderDetailRecord.ConsumerBasicPrice = Convert.ToDouble(elements[5].Trim());
            orderDetailRecord.WSSellingPrice = Convert.ToDouble(elements[6].Trim());
            orderDetailRecord.ConsumerSellingPrice = Convert.ToDouble(elements[7].Trim());
            orderDetailRecord.VAT = Convert.ToDouble(elements[8].Trim());
            orderDetailRecord.WSQuantity = Convert.ToDouble(elements[9].Trim());
            orderDetailRecord.ConsumerQuantity = Convert.ToDouble(elements[10].Trim());
            orderDetailRecord.Discount = Convert.ToDouble(elements[11].Trim());
            orderDetailRecord.Value = Convert.ToDouble(elements[12].Trim());
            orderDetailRecord.Excize = Convert.ToDouble(elements[13].Trim());
            orderDetailRecord.TransportCost = Convert.ToDouble(elements[14].Trim());
            orderDetailRecord.VATValue = Convert.ToDouble(elements[15].Trim());
            orderDetailRecord.EcoTax = Convert.ToDouble(elements[16].Trim());
            orderDetailRecord.WSDiscountedPrice = Convert.ToDouble(elements[17].Trim());
            orderDetailRecord.ConsumerDiscountedPrice = Convert.ToDouble(elements[18].Trim());
            // An unknown SKU is added as a new good so that MakeOrders can find it, which means
            // parsing itself writes to the goods table.
            if (GetGoodID(orderDetailRecord.SKULinkId) == 0)
            {
                CommonModule.TGood tGood = new CommonModule.TGood
                                  {
                                      BarCode1 = " ",
                                      BarCode2 = " ",
                                      BarCode3 = " ",
                                      Catalog1 = " ",
                                      Catalog2 = " ",
                                      Catalog3 = " ",
                                      Code = " ",
                                      Description = " ",
                                      DisplayName = " ",
                                      GroupID = -1,
                                      IsRecipe = false,
                                      IsVeryUsed = false,
                                      Measure1 = "pcs",
                                      Measure2 = "pcs",
                                      MinQtty = 0,
                                      Name = orderDetailRecord.SKULinkId,
                                      NominalQtty = 0,
                                      PriceIn = orderDetailRecord.WSBasicPrice,
                                      PriceOut = orderDetailRecord.WSSellingPrice,
                                      PriceOut1 = 0,
                                      PriceOut2 = orderDetailRecord.WSSellingPrice,
                                      PriceOut3 = 0,
                                      PriceOut4 = 0,
                                      PriceOut5 = 0,
                                      PriceOut6 = 0,
                                      PriceOut7 = 0,
                                      PriceOut8 = 0,
                                      PriceOut9 = 0,
                                      PriceOut10 = 0,
                                      Ratio = 1,
                                      Type = CommonModule.GoodType.Material,
                                      VATGroupID = 1,
                                      VATValue = orderDetailRecord.VAT
                                  };

                // The SKU is also stored in the column that GetGoodID searches; for an ID field
                // not listed here only Name holds it, so later lookups through GetGoodID would not
                // find the new good.
                switch (GoodsIDField)
                {
                    case GoodIDFields.Code:
                        tGood.Code = orderDetailRecord.SKULinkId;
                        break;
                    case GoodIDFields.BarCode1:
                        tGood.BarCode1 = orderDetailRecord.SKULinkId;
                        break;
                    case GoodIDFields.BarCode2:
                        tGood.BarCode2 = orderDetailRecord.SKULinkId;
                        break;
                    case GoodIDFields.BarCode3:
                        tGood.BarCode3 = orderDetailRecord.SKULinkId;
                        break;
                    case GoodIDFields.Catalog1:
                        tGood.Catalog1 = orderDetailRecord.SKULinkId;
                        break;
                    case GoodIDFields.Catalog2:
                        tGood.Catalog2 = orderDetailRecord.SKULinkId;
                        break;
                    case GoodIDFields.Catalog3:
                        tGood.Catalog3 = orderDetailRecord.SKULinkId;
                        break;
                    case GoodIDFields.Description:
                        tGood.Description = orderDetailRecord.SKULinkId;
                        break;
                    case GoodIDFields.Name:
                        tGood.Name = orderDetailRecord.SKULinkId;
                        break;
                    case GoodIDFields.Name2:
                        tGood.DisplayName = orderDetailRecord.SKULinkId;
                        break;
                    default:
                        break;
                }                
                GlobalData.WHPro.goods.Good = tGood;
                // A failed insert shows the SKU in a MessageBox, and the record is still returned.
                if (!GlobalData.WHPro.goods.Add()) MessageBox.Show(orderDetailRecord.SKULinkId);
            }
            return orderDetailRecord;
        }

        private OrderHeaderRecord ParseOrderHeaderRecord(string textLine)
        {
            // A header line needs at least 19 fields after quote removal; the numeric fields are
            // parsed with the current culture.
            string[] elements = textLine.Replace("'", "").Split('|');
            OrderHeaderRecord orderHeaderRecord;
            orderHeaderRecord.ID = Convert.ToInt32(elements[0].Trim());
            orderHeaderRecord.CompanyCode = elements[1].Trim();
            orderHeaderRecord.POALinkID = elements[2].Trim();
            orderHeaderRecord.Name = elements[3].Trim();
            orderHeaderRecord.Address = elements[4].Trim();
            orderHeaderRecord.TaxNumber = elements[5].Trim();
            orderHeaderRecord.EmployeeLinkID = elements[6].Trim();
            orderHeaderRecord.DepotLinkID = elements[7].Trim();
            orderHeaderRecord.OrderDate = elements[8].Trim();
            orderHeaderRecord.DeliveryDate = elements[9].Trim();
            orderHeaderRecord.PaymentTypeID = elements[10].Trim();
            orderHeaderRecord.PaymentTermLinkID = elements[11].Trim();
            orderHeaderRecord.Discount = Convert.ToDouble(elements[12].Trim());
            orderHeaderRecord.Value = Convert.ToDouble(elements[13].Trim());
            orderHeaderRecord.VAT = Convert.ToDouble(elements[14].Trim());
            orderHeaderRecord.Volume = Convert.ToDouble(elements[15].Trim());
            orderHeaderRecord.Comment = elements[16].Trim();
            orderHeaderRecord.OrderType = elements[17].Trim();
            orderHeaderRecord.CostCenter = elements[18].Trim();
            // A depot code that is not yet known is added as a new object using the code as its
            // name.
            if (GlobalData.WHPro.objects.Find(orderHeaderRecord.DepotLinkID) != INomenclature.SearchResultsType.Found)
            {
                CommonModule.TObject tObject = new CommonModule.TObject
                                  {
                                      Code = orderHeaderRecord.DepotLinkID,
                                      Disabled = false,
                                      DisplayName = orderHeaderRecord.DepotLinkID,
                                      GroupID = -1,
                                      IsVeryUsed = true,
                                      Name = orderHeaderRecord.DepotLinkID,
                                      PriceGroup = CommonModule.GoodPriceGroup.Trade
                                  };
                GlobalData.WHPro.objects.Object = tObject;
                if (!GlobalData.WHPro.objects.Add()) MessageBox.Show(orderHeaderRecord.DepotLinkID);
            }
            return orderHeaderRecord;
        }

        private CustomerRecord ParseCustomerRecord(string textLine)
        {
            string[] elements = textLine.Replace("'", "").Split('|');
            // Sixteen fields; apart from the ID, company code, LinkID and name, each field gets a
            // trailing space, so an empty field becomes " ".
            CustomerRecord customerRecord = new CustomerRecord
                                  {
                                      ID = Convert.ToInt32(elements[0]),
                                      CompanyCode = elements[1].Trim(),
                                      LinkID = elements[2].Trim(),
                                      Name = elements[3].Trim(),
                                      FiscalNumber = elements[4].Trim() + " ",
                                      Street = elements[5].Trim() + " ",
                                      Address = elements[6].Trim() + " ",
                                      City = elements[7].Trim() + " ",
                                      Country = elements[8].Trim() + " ",
                                      ZipCode = elements[9].Trim() + " ",
                                      Phone = elements[10].Trim() + " ",
                                      Mobile = elements[11].Trim() + " ",
                                      Fax = elements[12].Trim() + " ",
                                      Email = elements[13].Trim() + " ",
                                      WebPage = elements[14].Trim() + " ",
                                      Status = elements[15].Trim() + " "
                                  };
            return customerRecord;
        }

        private CustomerRecordExt ParseCustomerExtRecord(string textLine)
        {
            string[] elements = textLine.Replace("'", "").Split('|');
            // Twenty-eight fields; LinkID, Name and CustomerLinkID stay trimmed with no added
            // space, so the exact lookups in MakeOrders and UpdateCustomerList match, while the
            // other text fields get a trailing space.
            CustomerRecordExt customerRecordExt = new CustomerRecordExt
                                  {
                                      ID = Convert.ToInt32(elements[0]),
                                      CompanyCode = elements[1].Trim(),
                                      LinkID = elements[2].Trim(),
                                      Name = elements[3].Trim(),
                                      CustomerLinkID = elements[4].Trim(),
                                      LicenceNumber = elements[5].Trim() + " ",
                                      Street = elements[6].Trim() + " ",
                                      Address = elements[7].Trim() + " ",
                                      City = elements[8].Trim() + " ",
                                      Country = elements[9].Trim() + " ",
                                      ZipCode = elements[10].Trim() + " ",
                                      Phone = elements[11].Trim() + " ",
                                      Mobile = elements[12].Trim() + " ",
                                      Fax = elements[13].Trim() + " ",
                                      Email = elements[14].Trim() + " ",
                                      WebPage = elements[15].Trim() + " ",
                                      MainDepotLinkID = elements[16].Trim() + " ",
                                      SecondaryDepotLinkID = elements[17].Trim() + " ",
                                      ChannelLinkID = elements[18].Trim() + " ",
                                      SubchannelLinkID = elements[19].Trim() + " ",
                                      FormatLinkID = elements[20].Trim() + " ",
                                      AreaLinkID = elements[21].Trim() + " ",
                                      SalesRepLinkID = elements[22].Trim() + " ",
                                      SupervisorLinkID = elements[23].Trim() + " ",
                                      RegionalMgrLinkID = elements[24].Trim() + " ",
                                      ChannelDirector = elements[25].Trim() + " ",
                                      TelesellerLinkID = elements[26].Trim() + " ",
                                      Status = elements[27].Trim() + " "
                                  };
            return customerRecordExt;
        }

        private int GetGoodID(string parameter)
        {
            int id = 0;
            // Looks the SKU up in the configured goods ID column with a bound parameter and
            // returns 0 when nothing is found; goods.Find runs even for 0, and callers rely on
            // goods.Good being current afterwards.
            object result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 goods.ID as ID FROM goods WHERE " + GoodsIDField.ToString() + " = ?", new object[] { parameter });
            if (result != null)
            {
                if (result is DBNull) return 0;
                id = Convert.ToInt32(result);
            }
            GlobalData.WHPro.goods.Find(id);
            return id;
        }

        private int GetPartnerID(string parameter)
        {
            int id = 0;
            // Same lookup for partners by the configured partner ID column, returning 0 when not
            // found; unlike GetGoodID it does not load the partner.
            object result = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE " + PartnerIDField.ToString() + " = ?", new object[] { parameter });
            if (result != null)
            {
                if (result is DBNull) return 0;
                id = Convert.ToInt32(result);
            }            
            return id;
        }

        private string GetPartnerCode(int id)
        {
            string partnerId = "";

            // Reverse lookup from a partner ID to its value in the configured column, as text; it
            // returns "" when there is no row or the value is DBNull.
            DataSet partnerIds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP 1 " + PartnerIDField.ToString() + " FROM partners WHERE ID = " + id, "partners");
            if (partnerIds.Tables[0].Rows.Count > 0)
            {
                if (partnerIds.Tables[0].Rows[0][PartnerIDField.ToString()] is System.DBNull) return "";
                else partnerId = partnerIds.Tables[0].Rows[0][PartnerIDField.ToString()].ToString();
            }
            return partnerId;
        }

        private string GetGoodCode(int id)
        {
            string goodId = "";

            DataSet goodIds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT TOP " + GoodsIDField.ToString() + " goods.ID FROM goods WHERE ID = " + id, "goods");
            if (goodIds.Tables[0].Rows.Count > 0)
            {
                if (goodIds.Tables[0].Rows[0][GoodsIDField.ToString()] is System.DBNull) return "";
                else goodId = goodIds.Tables[0].Rows[0][GoodsIDField.ToString()].ToString();
            }
            return goodId;
        }
     
        private List<OrderHeaderRecord> orders;
        private List<CustomerRecord> customers;
        /// <summary>
        /// The order being built by MakeOrders for the current header.
        /// </summary>
        private JalreTia.Operations.OrderOperation Operation;
        /// <summary>
        /// Inputs for the Find predicates; they are set right before each search.
        /// </summary>
        private string matchString;
        private double matchValue;
        private List<OrderFeedBack> orderFeedBack;
        private List<OrderFeedBackDetails> orderFeedBackDetails;

        private List<JalreTia.Client> actualClients;

        private System.Windows.Forms.Timer SendDataTimer;
        private System.Windows.Forms.Timer GetDataTimer;
        private System.Windows.Forms.Timer ThreadTimer;
        /// <summary>
        /// Set while a send or import pass runs, so the other timer's tick returns at once.
        /// </summary>
        private bool deviceBusy;
        /// <summary>
        /// Set by zip_SaveProgress during a save and polled by WaitForZip.
        /// </summary>
        private bool zipIsWorking;
        
        private void MakeStatusFile()
        {
            // Writes OUT\<yyyyMMdd_HHmmss>_<sequence>.status with the fixed line
            // "name|0|success|-1" for each data file of the manifest; names containing "export",
            // such as the manifest itself, are skipped.
            string fileName = folderToWatch + String.Format("\\{0:yyyyMMdd_HHmmss}_{1}.status", DateTime.Now, sequenceNumber);
            using (TextWriter tw = new StreamWriter(fileName, false, defaultEncoding))
            {
                foreach (string exportFile in filesList)
                {
                    Application.DoEvents();
                    if (exportFile.Contains("export")) continue;                    
                    tw.WriteLine("{0}|{1}|{2}|{3}", exportFile, 0, "success", -1);
                }
                tw.Close();
            }
            // The status file joins filesList and is archived with the rest; zip_SaveProgress
            // skips names containing "status", so it stays in OUT for PostProcessFTP to upload.
            filesList.Add(Path.GetFileName(fileName));
            MakeArchive("OUT");
        }

        /// <summary>
        /// Име на сървъра
        /// </summary>
        /// <returns>име на сървъра</returns>
        public override string ToString()
        {
            // Shows the fixed server type name instead of the class name.
            return SERVER_TYPE_NAME;
        }
    }
}

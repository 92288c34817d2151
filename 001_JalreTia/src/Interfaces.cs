using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Windows.Forms;

namespace JalreTia
{
    /// <summary>
    /// Тип порта
    /// </summary>
    public enum Interfaces : int
    {
        Serial = 0,    // Последовательный порт
        Parallel = 1,  // Параллельный порт
        USB = 2,       // USB порт
        Network = 3,   // Сетевой порт
        Driver = 4,    // Устройство
        File = 5,      // Файлы на ПК
        SFTP = 6,      // FTP - сервера
        HTTP = 7,      //HTTP сервер
        Keyboard = 8,  // Эмуляция клавиатуры
        Posiflex = 9,  // Устройство с протоколом Positflex
        SerialHex = 10, // Последовательный порт (hex)
        FTP = 11,      // FTP - не зашифрованный - как правило это локалка.
        Mifare = 12,   // Mifare
        SMTP = 13,     // Почта
        YandexDisk = 14, // Яндекс
        MegaCloud = 15, // Облако Мега 
        GoogleDrive = 16, // Облако Google Drive
        Dropbox = 17, // Облако Dropbox
        CommandPrompt,
        None,
        WarehousePro,
        SQLInterfaceDB,
        SOFTPOSITIVE,
        MI_BOX_NET,
        UDB,
        FolderOrTCPIP,
        FolderExchange,
        USB_COM,
        Terminal,
        Lightnings,
        Serial_VirtualCOM,
        Serial_PL2303,
        Serial_USB2COM,
        PS2,
    }

    /// <summary>
    /// Скорость соединения
    /// </summary>
    public enum BaudRates
    {
        [Description("1200")]bps1200 = 0,
        [Description("2400")]bps2400 = 1,
        [Description("4800")]bps4800 = 2,
        [Description("9600")]bps9600 = 3,
        [Description("19200")]bps19200 = 4,
        [Description("38400")]bps38400 = 5,
        [Description("57600")]bps57600 = 6,
        [Description("115200")]bps115200 = 7,
    }

    /// <summary>
    /// Типы файлов
    /// </summary>
    public enum FileTypes
    {
        XML = 0,
        CSV = 1,
        DBF = 2,
        TXT = 3,
        Encoder,
        Off,
        HTTP,
        DB,
        BACKUP,
        Documents,
        RichText,
        Any,
    }

    /// <summary>
    /// Режим работы сервера
    /// </summary>
    public enum ServerActiveState
    {
        Idle = 0,
        Working = 1,
        DataExchange = 2,
        DataCollection = 3,
        DataProcessing = 4,
        DeviceConnecting = 5,
        DeviceDisconnecting = 6,
        LoadDataToDevice = 7,
        UnloadDataFromDevice = 8,
        ServerError = 9,
        Stopped = 10,
        FTPConnecting = 11,
        FTPDisconnecting = 12,
        NotConfigured,
        NoDeviceFound,
    }

    /// <summary>
    /// Состояние операции
    /// </summary>
    public enum OperationState
    {
        Undefined = 0,
        Opened = 1,
        Closed = 2,
        Saved = 3,
        Deleted = 4,
    }

    /// <summary>
    /// Действия оборудования.
    /// </summary>
    public enum MIOperation
    {
        NoOperation = 0,    //Нет операции. Необходима для анализа входных запросов и передачи сообщений.

        Purchase = 1,       //Оприходование
        Sale = 2,           //Продажа
        Waste = 3,          //Списание
        StockTaking = 4,    //Инвентаризация
        Production = 5,     //Производство из сырья
        Production2 = 6,    //Производство.
        Transfer = 7,       //Перемещение
        Transfer2 = 8,      //Перемещение2. 
        PointOfSale = 9,    //Розничная продажа
        TouchScreen = 10,   //Сенсорныая панель (используется только для телефонов)
        WriteOff = 11,      //Расходный кассовый ордер
        Request = 12,       //Заявка
        Offer = 13,         //Предложение
        ProformInvoice = 14,//Счет-фактура
        Consign = 15,       //Консигнация
        SalesOnConsignment = 16,   //Продажи (Реализация) 
        ReturnConsignment = 17,    //Возрат товаров 
        PurchasesOnConsignment = 18,//Оприходование (Закупки) 
        Order = 19,         //Заказ
        RawMaterial = 20,   //Сырье
        Product = 21,       //Изделия
        RawMaterial2 = 22,  //Сырье2
        Product2 = 23,      //Изделия2       
        ComplexProduction = 24, //Ком. производство
        ComplexProduction2 = 25, //Ком. производство2 
        DebitNote = 26,    //Дебетовая нота
        CreditNote = 27,   //Кредитовая нота
        WarrantyCard = 28,  //Гарантийная карта
        PackingRawMaterial = 29, // Сырье упаковка
        PackingProduct = 30, // Изделие упаковка
        PackingGive = 31,   // Выдача упаковки
        PackingReturn = 32, // Возврат упаковки
        OrderRestaurant = 33, // Заказ на кухню
        Refund = 34,        // Возврат па розничной цене
        Booking = 35,       // Бронирование
        AdvancePayment = 36,// Аванс
        DebitNoteBySupplier = 37,// Дебетовая нота от постащика
        CreditNoteBySupplier = 38, // Кредитовая нота от поставщика
        RefundToSupplier = 39,// Возврат поставщику

        MoneyIn = 71,    //Внесение денег
        MoneyOut = 72,   //Выдача денег
        MoneyInBank = 73,//Внесение денег в банке
        MoneyOutBank = 74,//Выдача денег в банке
        Invoice = 77,
        SyncPartners = 1001, // Синхронизация с партнерами
        SyncGoods = 1002,   // Синхронизация с товарами
        SyncObjects = 1003, // Синхронизация с объектами
        SyncGoodsGroups = 1004, // Синхронизация с группами товаров
        SyncPartnersGroups = 1005, // Синхронизация с группами партнеров
        SyncVAT = 1006,     // Синхронизация ставок НДС
        ComplexInvoicePurchase = 1007, // Комплексный документ Оприходование
        ComplexInvoiceSale = 1008,     // Комплексный документ Продажа
        SyncCustomers = 1009, // Синхронизация с покупателями
        SyncSuppliers = 1010, // Синхронизация с поставщиками
        PAYMENT,
        MIO_EXPORT_BILL_ITEMS,
        MIO_EXPORT_BILL_KIND_ITEMS,
        Price,
        SaleRations,
        DiscountPercent,
        Cost,
        DespatchAdvice,
        ReceivingAdvice,
        ReceivedInvoice,
        MoneyInCard,
        MoneyOutCard,
    }

    /// <summary>
    /// Типы квитков
    /// </summary>
    public enum MIReceiptType
    {
        None = 0,
        Sale = 1,
        NonFiscal = 2,
        Refund = 3,
        PayIn = 4,
        PayOut = 5,
        ZReport = 6,
        XReport = 7
    }

    /// <summary>
    /// Системные таблицы
    /// </summary>
    public enum MITables
    {
        Goods = 0,
        Partners = 1,
        Objects = 2,
        Users = 3,
        Currencies = 4,
        Operations = 5,
        Payments = 6,
        VAT = 7,
        Invoices = 8,
        OperationsItems = 9,
        Productions = 10,
    }

    /// <summary>
    /// Операционные системы
    /// </summary>
    public enum OSVersion
    {
        Unknown = 0,
        Windows95 = 1,
        Windows98 = 2,
        Windows98SE = 3,
        WindowsMe = 4,
        WindowsNT351 = 5,
        WindowsNT4 = 6,
        Windows2K = 7,
        WindowsXP = 8,
        Windows2K3 = 9,
        Vista = 10,
        WindowsCE42 = 11,
        WindowsCE50 = 12,
        WindowsCE60 = 13
    }

    /// <summary>
    /// Модели процессоров
    /// </summary>
    public enum ProcessorModel
    {
        AMD486DX,
        AMD486DX2,
        AMD486DX2WB,
        AMD486DX4,
        AMD486DX4WB,
        AMD5x86,
        AMD5x86WB,
        AMDK5,
        AMDK5PR120133,
        AMDK5PR166,
        AMDK5PR200,
        AMDK6,
        AMDK6LITTLEFOOD,
        AMDK62,
        AMDK63,
        AMDK623SHARPTOOTH,
        AMDK7,
        AMDK75PLUTOORION,
        AMDDURONSPITFIRE,
        AMDATHLONTHUNDERBIRD,
        AMDATHLONPALOMINO,
        AMDDURONMORGAN,
        AMDATHLONTHOROUGHBRED,
        AMDATHLONBARTON,
        AMDATHLONDURON,
        AMDATHLON64,
        AMDATHLON64FXOPTERON = 27,
        CENTAURWINCHIP486,
        CENTAURWINCHIPC6,
        CENTAURWINCHIP2AC2,
        CENTAURWINCHIP3C3,
        CENTAURWINCHIP3,
        CENTAURCYRIXM2CORE,
        CENTAURCYRIX3C5ACORE,
        CENTAURCYRIX3C5BCORE,
        CENTAURCYRIX3C5C3CORE,
        CENTAURCYRIX3,
        CENTAURCYRIX3C3,
        CYRIXCX486SLCDLC,
        CYRIXMEDIAGX,
        CYRIX5X86,
        CYRIXCX586,
        CYRIX6X86L,
        CYRIXMEDIAGXM,
        CYRIX6X86MX,
        CYRIXMII,
        CYRIXMIIIJOSHUA,
        CYRIXMIIISAMUEL,
        CYRIXMC3SAMUEL2,
        CYRIXM2CORE,
        CYRIXWINCHIPC5ACORE,
        CYRIXWINCHIPC5BCORE,
        CYRIXWINCHIPC5CTCORE,
        CYRIXIII,
        INTEL80486DX2533,
        INTEL80486DX50,
        INTEL80486SX,
        INTEL80486DX2,
        INTEL80486DL2,
        INTEL80486SX2,
        INTEL80486DX2WB,
        INTEL80486DX4,
        INTEL80486DX4WB,
        INTEL80486DX,
        INTELPENTIUMP5ASTEP,
        INTELPENTIUMP5,
        INTELPENTIUMP54,
        INTELPENTIUMOVERDRIVEP24T,
        //P55c is positively identified by the fact that it is the only 
        //desktop mmx processor
        INTELPENTIUMMMXP55C,
        INTELPENTIUMP54C,
        INTELPENTIUMMMXMOBILE,
        INTELPENTIUM,
        INTELPENTIUMPROASTEP,
        INTELPENTIUMPRO,
        INTELPENTIUMIIKLAMATH,
        INTELPENTIUMIIOVERDRIVE,
        INTELPENTIUMIICELERONSLOT1,
        INTELPENTIUMIIDESCHUTES,
        INTELPENTIUMIITONGA,
        INTELPENTIUMIIXEON,
        INTELPENTIUMIICELERONASLOT1,
        INTELPENTIUMIIMOBILE,
        INTELCELERONAS370PPGAMENDOCINO,
        INTELCELERONAS370PPGADIXON,
        INTELPENTIUMIICELERONA,
        INTELPENTIUMIIIKATMAI,
        INTELPENTIUMIIIECOPPERMINE,
        INTELPENTIUMIIIEXEONCASCADES,
        INTELPENTIUMIIIETUALATIN,
        INTELPENTIUMII,
        INTELITANIUMIA64,
        INTELPENTIUM4WILLAMETTE,
        INTELPENTIUM4XEONFOSTER,
        INTELPENTIUM4NORTHWOOD,
        INTELPENTIUM4,
        NSGX1LVM,
        NSGX2,
        NEXGEN4,
        NEXGENNX586,
        NEXGEN,
        RISEMP6025,
        RISEMP6018,
        RISEMP6,
        SYS55X,
        SYS,
        TRANSMETACRUSOETM3X00TM5X00,
        UMCU5D,
        UMCU5S,
        UMCU486DX2,
        UMCU486SX2,
        UMCF5,
        UMCF6,
        UMCF7,
        UNKNOWN,
        INTELPENTIUMM,
        INTELCORE2DUO,
        AMD64,
        PocketPC
    }

    /// <summary>
    /// Производители процессоров
    /// </summary>
    public enum Manufacturer
    {
        Intel,
        AMD,
        Cyrix,
        Centaur,
        NexGen,
        Transmeta,
        Rise,
        UMC,
        SiS,
        NationalSemiconduct
    }

    /// <summary>
    /// Представляет управляющие сообщения для полей редактирования
    /// </summary>
    public enum EditControlMessages
    {
        EM_GETSEL = 0xB0,
        EM_SETSEL = 0xB1,
        EM_GETRECT = 0xB2,
        EM_SETRECT = 0xB3,
        EM_SETRECTNP = 0xB4,
        EM_SCROLL = 0xB5,
        EM_LINESCROLL = 0xB6,
        EM_SCROLLCARET = 0xB7,
        EM_GETMODIFY = 0xB8,
        EM_SETMODIFY = 0xB9,
        EM_GETLINECOUNT = 0xBA,
        EM_LINEINDEX = 0xBB,
        EM_LINELENGTH = 0xC1,
        EM_REPLACESEL = 0xC2,
        EM_GETLINE = 0xC4,
        EM_LIMITTEXT = 0xC5,
        EM_CANUNDO = 0xC6,
        EM_UNDO = 0xC7,
        EM_FMTLINES = 0xC8,
        EM_LINEFROMCHAR = 0xC9,
        EM_SETTABSTOPS = 0xCB,
        EM_SETPASSWORDCHAR = 0xCC,
        EM_EMPTYUNDOBUFFER = 0xCD,
        EM_GETFIRSTVISIBLELINE = 0xCE,
        EM_SETREADONLY = 0xCF,
        EM_GETPASSWORDCHAR = 0xD2
    }

    /// <summary>
    /// Тип разрешений безопасности файлов и папок 
    /// </summary>
    public enum Permissions
    {
        FullControl = 0, //Все разрешения
        Modify = 1, //Запись и чтение
        ReadExecute = 2, //Допуск на чтение и выполнение
        Read = 3, // Разрешение на чтение
        Write = 4, //Разрешение на запись
        SpecialPermissions = 5 // Специальные разрешения
    }

    /// <summary>
    /// Видимоть панели продукции
    /// </summary>
    public enum Usability
    {
        ProductIsAvailable,
        ProductIsVeryUsed,
        AllProducts
    }

    /// <summary>
    /// Единицы измерения
    /// </summary>
    public enum GoodsUnits
    {
        Trade = 0,       //торговая
        Consumer = 1,    //потребительская
    }

    public enum KIDFields
    {
        Ratio = 0,
        BarCode2 = 1,  //второй штрих - код
        BarCode3 = 2,  //третий штрих - код
        Catalog1 = 3,  //каталожный номер1
        Catalog2 = 4,  //каталожный номер2
        Catalog3 = 5,  //каталожный номер3
        Description = 6//описание
    }

    /// <summary>
    /// Результат попытки соединения с WinPro
    /// </summary>
    public enum WhProInitResult
    {
        Normal,
        LoginFailed,
        Error
    }

    /// <summary>
    /// Фильтр для символов в поле
    /// </summary>
    public enum SymbolFilterTypes
    {
        None,
        Numeric, // 0..9, return 
        AlphaNumeric,//  0..9, A..Z, a..z,  return 
        Alpha, // A..Z, a..z, return 
        PrintableCharacters // the character can have a visual representation on a screen
    }

    /// <summary>
    /// Для наборов данных в номенклатуре
    /// </summary>
    public enum PartnerIDFields
    {
        Code,//код партнера
        CardNumber,//номер карты
        Company,//наименование компании или юр.лица
        Company2,//наименование 2
        Fax,//факс
        eMail,//eMail
    }

    /// <summary>
    /// Для наборов данных в номенклатуре
    /// </summary>
    public enum GoodIDFields
    {
        Code,//код товара в системе товароучета
        BarCode1,//штрих - код
        BarCode2,//второй штрих - код
        BarCode3,//третий штрих - код
        Catalog1,//каталожный номер1
        Catalog2,//каталожный номер2
        Catalog3,//каталожный номер3
        Description,//описание
        Name,//наименование товара
        Name2,//наименование товара 2         
    }

    public delegate void Handle(object sender, EventArgs args);

    internal enum ValidateDB
    {
        Unknown,
        DifferentVersion,
        DifferentProduct,
        Correct
    }

    /// <summary>
    /// Тип запуска сервера
    /// </summary>
    public enum StartTypes
    {
        WithServerStart = 0,        //сразу после запуска сервера
        EveryDayAtExactTime = 1,   //каждый день в выбранное время
        Cycle = 2,                  //циклами
        ExactDateTime = 3,          //точно в выбранную дату и время
        DoNotStart = 4              //не выполнять работу
    }

    /// <summary>
    /// Типовые значения цен номенклатуры 
    /// </summary>
    public enum MIPrices
    {
        PriceOut1 = 1,
        PriceOut2 = 2,
        PriceOut3 = 3,
        PriceOut4 = 4,
        PriceOut5 = 5,
        PriceOut6 = 6,
        PriceOut7 = 7,
        PriceOut8 = 8,
        PriceOut9 = 9,
        PriceOut10 = 10,
    }

    /// <summary>
    /// Типы документов
    /// </summary>
    public enum OperationTypes
    {
		Delivery, // Оприходование поставки 
		Sale, // Продажа - передача на реализацию
		Transfer, // Передача на склад
	}
}


namespace JalreTia.PropertyGridExt
{
    public delegate void PropertyAttributesProvider(PropertyAttributes propertyAttributes);
}

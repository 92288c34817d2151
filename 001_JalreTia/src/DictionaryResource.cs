/*
 * Holds four in-memory phrase tables (Russian, English, Bulgarian and Romanian) keyed by
 * identifier strings, and translates between those identifiers and display text. The constructor
 * fills every table and a map of two-letter codes to CultureInfo objects; nothing is read from
 * files or resources, so a new phrase means a new Add line in each language block. Localize reads
 * the "Culture" application property through GlobalData and picks a table from its first two
 * letters. It then tries a key lookup, then a reverse search by value, and finally returns its
 * input unchanged. The tables are public fields, so a Localize call sees whatever each dictionary
 * holds at that moment.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel ;
using System.Data.SqlClient;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using System.Globalization;

namespace JalreTia
{
  /// <summary>
  /// One instance carries every phrase table and builds them all in its constructor, so each new
  /// instance repeats several hundred dictionary inserts and four CultureInfo creations.
  /// </summary>
  public class DictionaryResource
    {
        /// <summary>
        /// Captured once from the UI culture of the thread that runs the constructor; later changes
        /// to that thread's culture are not reflected in this field.
        /// </summary>
        private CultureInfo _currentCulture;
        /// <summary>
        /// Shared out target for every TryGetValue in Localize. Each lookup overwrites it, and a
        /// miss sets it to null, so it holds only the result of the last lookup and means nothing
        /// between calls.
        /// </summary>
        private string _localized = null;

        /// <summary>
        /// Russian phrases, identifier key to display text. The dictionary uses the default
        /// ordinal, case-sensitive comparer, so keys that differ only in letter case are separate
        /// entries.
        /// </summary>
        public Dictionary<string, string> ru = new Dictionary<string, string>();
        /// <summary>
        /// English phrases. Localize also uses this table for any culture prefix it does not
        /// recognise.
        /// </summary>
        public Dictionary<string, string> en = new Dictionary<string, string>();
        /// <summary>
        /// Romanian phrases, chosen when the culture prefix is "ro".
        /// </summary>
        public Dictionary<string, string> ro = new Dictionary<string, string>();
        /// <summary>
        /// Bulgarian phrases, chosen when the culture prefix is "bg".
        /// </summary>
        public Dictionary<string, string> bg = new Dictionary<string, string>();
        /// <summary>
        /// Maps each two-letter code that the switch in Localize tests to a full CultureInfo. The
        /// keys here and the switch cases name the same four prefixes and have to be kept in step
        /// for a language to be fully supported.
        /// </summary>
        public Dictionary<string, CultureInfo> supportedCultures = new Dictionary<string,CultureInfo>();

        /// <summary>
        /// Fills the culture map first and then the tables in the order Russian, English,
        /// Bulgarian, Romanian. Dictionary.Add throws ArgumentException on a repeated key, so a key
        /// pasted twice into one block makes construction fail instead of replacing the earlier
        /// text.
        /// </summary>
        public DictionaryResource()
        {
            // The value depends on whichever thread creates the object; the constructor does
            // nothing further with it.
            _currentCulture = Thread.CurrentThread.CurrentUICulture;

            // Creating a CultureInfo from a name such as "ru-RU" throws CultureNotFoundException
            // if the runtime does not know the name. That would stop construction before any
            // phrase is added.
            supportedCultures.Add("ru", new CultureInfo("ru-RU"));
            supportedCultures.Add("en", new CultureInfo("en-US"));
            supportedCultures.Add("bg", new CultureInfo("bg-BG"));
            supportedCultures.Add("ro", new CultureInfo("ro-RO"));

            #region Фразы словаря на русском языке
            // Each line pairs a key with its Russian text. Localize also searches by value, so
            // when two keys share one text the reverse search returns only the first of them that
            // the enumeration meets.
            ru.Add("F1Help", "F1 - Справка");
            ru.Add("IDString", "Идентификатор");
            ru.Add("MailFrom", "Отправитель");
            ru.Add("MailTo", "Получатель");
            ru.Add("TextFolder", "Подробное описание");
            ru.Add("NoObjectSelected", "Не выбран объект!");
            ru.Add("Option1", "Параметр 1");
            ru.Add("Option2", "Параметр 2");
            ru.Add("Option3", "Параметр 3");
            ru.Add("ServerPartner", "Партнер");
            ru.Add("ReplacementString", "Заменяемая строка");
            ru.Add("ReplacingString", "Заменяющая строка");
            ru.Add("FileType", "Тип файла");
            ru.Add("DocumentTypes", "Тип документа");
            ru.Add("Order", "Заказ");
            ru.Add("IssuedInvoices", "Выданные С/Ф");
            ru.Add("ReceivedInvoices", "Полученные С/Ф");
            ru.Add("AllProducts", "Все товары");
            ru.Add("ProductIsVeryUsed", "Часто используемые");
            ru.Add("ProductIsAvailable", "Доступные товары");
            ru.Add("Usability", "Состояние");
            ru.Add("AlternativeUnload", "Альтернативный обмен");
            // PriceOut1 and PriceOut2 carry named price kinds, while PriceOut3 to PriceOut10
            // become numbered price groups 1 to 8. The group number shown is the key's number
            // minus two: PriceOut7 shows as price group 5.
            ru.Add("PriceOut1", "Оптовая цена");
            ru.Add("PriceOut2", "Розничная цена");
            ru.Add("PriceOut3", "Ценовая группа 1");
            ru.Add("PriceOut4", "Ценовая группа 2");
            ru.Add("PriceOut5", "Ценовая группа 3");
            ru.Add("PriceOut6", "Ценовая группа 4");
            ru.Add("PriceOut7", "Ценовая группа 5");
            ru.Add("PriceOut8", "Ценовая группа 6");
            ru.Add("PriceOut9", "Ценовая группа 7");
            ru.Add("PriceOut10", "Ценовая группа 8");
            ru.Add("UsePricesWithVAT", "Цены с НДС");
            ru.Add("MIPrice", "Ценовая группа");
            ru.Add("ImageFolder", "Изображения");
            ru.Add("UseInternalID", "Использовать внутренний код товара");
            ru.Add("ServerEncoding", "Кодовая страница");
            ru.Add("UsePredictorKey", "Включить предиктор");
            ru.Add("PredictorKey", "Предиктор");
            ru.Add("TerminatorKeyCount", "Кол-во повторений терминатора");
            ru.Add("PredictorKeyCount", "Кол-во повторений предиктора");
            ru.Add("Logs", "Лог");
            ru.Add("StringStartIndex", "Стартовый индекс");
            ru.Add("StringLengthOut", "Длина строки");
            // OnlyTimeToSendData and OnlyTimeToGetData have identical Russian text, so reversing
            // that text yields just one of the two keys.
            ru.Add("OnlyTimeToSendData", "Время запуска");
            ru.Add("OnlyTimeToGetData", "Время запуска");

            // The lic* entries hold the texts for license entry: a heading, the number fields, a
            // prompt and a cancel caption.
            ru.Add("licHeader", "Уважаемые пользователи,");
            ru.Add("licNumber", "Лицензионный номер:");
            ru.Add("licPrompt", "Пожалуйста, введите данные, необходимые для лицензирования");
            ru.Add("licSNumber", "Серийный номер:");
            ru.Add("licCancel", "Отмена");

            ru.Add("KIDField", "Коэффициент");
            ru.Add("Keyboard", "Клавиатура");
            ru.Add("MeasureUnit", "Тип единицы измерения");
            ru.Add("PartnerIDField", "Ключевое поле партнера");
            ru.Add("PartnersGroupsList", "Группы партнеров");

            // Callers ask for these by identifier. If a key is renamed here but not in a caller,
            // Localize returns the caller's old identifier unchanged instead of the Russian text.
            ru.Add("CDR", "ОКС");
            ru.Add("Production", "Производство");
            ru.Add("Security", "Безопасность");
            ru.Add("Purchase", "Приход");
            ru.Add("Sale", "Продажа");
            ru.Add("Waste", "Брак");
            ru.Add("StockTaking", "Переучет");
            ru.Add("Transfer", "Перемещение");
            ru.Add("WriteOff", "Списание");
            ru.Add("Refund", "Возврат от покупателя");
            ru.Add("RefundToSupplier", "Возврат поставщику");
            ru.Add("CashRegister", "Кассовый журнал");
            ru.Add("POS", "Розничные продажи");

            ru.Add("DecimalPlaces", "Положение десятичного разделителя");
            ru.Add("HTTPAddress", "Адрес");
            ru.Add("HTTPPort", "Порт");
            ru.Add("DocumentTypesList", "Типы документов");

            // These entries name interface kinds. "USB" maps to itself, so both the forward and
            // the reverse lookup return it as given.
            ru.Add("General", "Общие");
            ru.Add("Network", "Сетевой");
            ru.Add("Serial", "Последовательный");
            ru.Add("Parallel", "Параллельный");
            ru.Add("USB", "USB");
            ru.Add("File", "Файл");

            // Labels for the device list and its commands follow. Each is found by its identifier
            // key, not by its position in the block.
            ru.Add("Devices", "Устройства");
            ru.Add("AutoStart", "Автостарт");
            // AutoStart and Autostart differ only in letter case and are stored as two entries,
            // because lookups are case-sensitive. Each spelling translates only if it has its own
            // entry in a block.
            ru.Add("Autostart", "Автостарт");
            ru.Add("Started", "Активен");
            ru.Add("Yes", "Да");
            ru.Add("No", "Нет");
            ru.Add("Interface", "Интерфейс");
            ru.Add("ServerType", "Тип сервера");
            ru.Add("ServerId", "Идентификатор сервера");
            ru.Add("RecordId", "Индентификатор записи");
            ru.Add("ServerName", "Наименование сервера");
            ru.Add("PortNumber", "Номер порта");
            ru.Add("BaudRate", "Скорость обмена");
            ru.Add("DataBits", "Биты данных");
            ru.Add("Parity", "Четность");
            ru.Add("StopBit", "Стоповые биты");
            ru.Add("IPAddress", "IP адрес");
            ru.Add("IPPort", "Порт");
            ru.Add("MACAddress", "МАС адрес");
            // The text ends with CR LF, so anything appended to the result starts on a new line.
            ru.Add("DeviceDriverIsAbsent", "Отсутствует файл драйвера устройства!\r\n");
            ru.Add("New", "Новый");
            ru.Add("Edit", "Правка");
            // Delete here and Remove further down both map to "Удалить", so reversing that text
            // returns whichever of the two keys the scan meets first.
            ru.Add("Delete", "Удалить");
            ru.Add("GetInfo", "Свойства");
            ru.Add("Start", "Старт");
            ru.Add("Stop", "Стоп");
            ru.Add("Collection", "Список");
            ru.Add("DeviceCollection", "Список устройств");
            ru.Add("DeviceProperties", "Параметры устройства");
            ru.Add("DevicePropertiesEditor", "Изменение параметров устройств");
            ru.Add("DeviceInfo", "Информация об устройстве");
            ru.Add("DeviceSerialNumber", "Серийный/Сетевой номер");
            ru.Add("ProductorSign", "Литера производителя");
            ru.Add("Name", "Наименование");
            ru.Add("Description", "Описание");
            ru.Add("RequestInterval", "Интервал опроса");
            ru.Add("WrongIPFormat", "Неверный формат IP адреса!");
            ru.Add("WrongFormat", "Неверный формат!");
            // From here down to UseEnter the texts label reader settings: extra symbols, prefixes,
            // suffixes, terminator and the Enter option.
            ru.Add("SerialReader", "Считыватель данных RS232");
            ru.Add("ExtraSymbols", "Специальные настройки");
            ru.Add("UseExtraSymbols", "Специальные настройки");
            ru.Add("UsePrefixes", "Включить префикс");
            ru.Add("UseSuffixes", "Включить суффикс");
            ru.Add("Prefix", "Префикс");
            ru.Add("Suffix", "Суффикс");
            ru.Add("UseTerminatorKey", "Включить терминатор");
            ru.Add("TerminatorKey", "Терминатор");
            ru.Add("UseEnter", "Нажимать Enter после ввода");
            // The key is a whole English message with a {0} placeholder, and the Russian text
            // keeps the placeholder. The result therefore stays usable as a composite format
            // string with one argument.
            ru.Add("Port {0} is busy or not exists!", "Порт {0} занят или не существует!");

            ru.Add("Partner", "Партнер");
            ru.Add("Object", "Объект");
            ru.Add("Actions", "Действия");

            ru.Add("Settings", "Настройки");
            ru.Add("Language", "Язык");

            ru.Add("Help", "Справка");
            ru.Add("Contents", "Содержание");
            ru.Add("About", "О программе");

            ru.Add("Show/Hide", "Показать/Спрятать");

            ru.Add("StartAll", "Запустить все");
            ru.Add("StopAll", "Остановить все");
            ru.Add("RestartAll", "Перезапустить все");
            ru.Add("Exit", "Выход");

            ru.Add("Site", "Сайт");
            ru.Add("Forum", "Форум");

            ru.Add("Manage", "Управление");
            ru.Add("Hide", "Скрыть");
            ru.Add("Driver", "Драйвер");
            ru.Add("ExchangeFolderInbox", "Папка входящих файлов");
            ru.Add("ExchangeFolderOutbox", "Папка исходящих файлов");
            ru.Add("SelectFolderLocation", "Выберите местоположение папки");
            ru.Add("WHProNotInstalled", "Складская программа не установлена на этом компьютере!");
            // Error and MBC_ERROR further down carry the same Russian text, another case where the
            // reverse search can return only one of two keys.
            ru.Add("Error", "Ошибка");

            // Texts for data exchange scheduling: send and get data, times, intervals in minutes,
            // a symbol filter and the start types.
            ru.Add("InfoExchangeRules", "Правила обмена");
            ru.Add("StartTypeSendData", "Выгрузка");
            ru.Add("StartTypeGetData", "Загрузка");
            // TimeToSendData and TimeToGetData, and likewise SendDataInterval and GetDataInterval,
            // share Russian texts. The reverse search cannot tell the send and get variants apart.
            ru.Add("TimeToSendData", "Дата/время запуска");
            ru.Add("TimeToGetData", "Дата/время запуска");
            ru.Add("SendDataInterval", "Интервал, мин");
            ru.Add("GetDataInterval", "Интервал, мин");
            ru.Add("SymbolFilterType", "Фильтр символов");
            ru.Add("None", "Отсутствует");
            ru.Add("Numeric", "Цифровой");
            ru.Add("AlphaNumeric", "Буквенно-цифровой");
            ru.Add("Alpha", "Буквенный");
            ru.Add("PrintableCharacters", "Печатные символы");
            ru.Add("WithServerStart", "При запуске сервера");
            ru.Add("EveryDayAtExactTime", "Ежедневно в указанное время");
            ru.Add("Cycle", "Периодично");
            ru.Add("ExactDateTime", "В указанные дату/время");
            ru.Add("DoNotStart", "Не запускать");

            // Status and error texts. The reverse search maps a displayed status back to its key
            // only where the text is unique in this block.
            ru.Add("Idle", "Ожидание");
            ru.Add("Working", "Рабочий режим");
            ru.Add("DataExchange", "Обмен данными");
            ru.Add("DataCollection", "Сбор данных");
            ru.Add("DataProcessing", "Обработка данных");
            ru.Add("DeviceConnecting", "Подключение устройства");
            ru.Add("DeviceDisconnecting", "Отключение устройства");
            ru.Add("LoadDataToDevice", "Загрузка данных");
            ru.Add("UnloadDataFromDevice", "Выгрузка данных");
            ru.Add("ServerError", "Ошибка сервера");
            ru.Add("Stopped", "Остановлено");
            ru.Add("DeviceConnectingError", "Ошибка подключения устройства!");
            ru.Add("IncompatibleDatabaseSettings", "Настройки базы данных не позволяют выполнить операцию!");

            // GlobalExchangeFolderOut carries the same text as ExchangeFolderOutbox above, and
            // GlobalExchangeFolderIn the same as ExchangeFolderInbox. Reversing either text can
            // give only one key of each pair.
            ru.Add("GlobalExchangeFolder", "Директория обмена");
            ru.Add("GlobalExchangeFolderOut", "Папка исходящих файлов");
            ru.Add("GlobalExchangeFolderIn", "Папка входящих файлов");
            ru.Add("TimeOut", "Истекло время ожидания устройства!");

            // Generic button captions. Cancel here is a separate entry from licCancel and does not
            // share its Russian text.
            ru.Add("Add", "Добавить");
            ru.Add("Remove", "Удалить");
            ru.Add("Ok", "Принять");
            ru.Add("Cancel", "Отменить");

            // FTP and HTTP address and port labels have their own keys, although the texts repeat
            // those of HTTPAddress and HTTPPort above.
            ru.Add("FTPServerAddress", "Адрес");
            ru.Add("FTPServerPort", "Порт");
            ru.Add("UserLogin", "Имя пользователя");
            ru.Add("UserPassword", "Пароль");

            // Goods and period labels, found by identifier like every other entry.
            ru.Add("GoodsIDField", "Ключевое поле товара");
            ru.Add("GoodsGroup", "Группа товаров");
            ru.Add("StartDate", "Начало периода");
            ru.Add("EndDate", "Конец периода");
            ru.Add("GoodsGroupList", "Группы товаров");

            // The MB_ entries are full questions or notices. MB_TRIALVERSION and its Extended
            // variant differ only in mentioning extended features.
            ru.Add("MB_TRIALVERSION", "Вы используете пробный вариант продукта. Хотите ли зарегистрировать Вашу копию сейчас?");
            ru.Add("MB_TRIALVERSIONExtended", "Вы используете пробный вариант версии продукта с расширенными возможностями. Хотите ли зарегистрировать Вашу копию сейчас?");
            ru.Add("MBC_INFORMATION", "Информация");
            // Localize does not substitute this text on a miss; a miss returns the input string
            // itself. This entry appears only when a caller asks for it by key.
            ru.Add("TranslateNotFound", "Перевод не найден");
            ru.Add("MB_INVALID_REG_NUMBER", "Вы ввели недействительный регистрационный номер! Пожалуйста, заполните правильно все поля!");
            ru.Add("MBC_ATTENTION", "Внимание");
            ru.Add("MB_REG_SUCCESSFUL", "Лицензирование Вашей копии продукта выполнено успешно!");
            ru.Add("MB_NOHK", "Внимание! Эта копия программы НЕЛЕГАЛЬНА! Для продолжения работы продукт должен быть лицензирован! Хотите зарегистировать Вашу копию?");
            ru.Add("MBC_ERROR", "Ошибка");

            ru.Add("Licensing", "Лицензия");
            // COPY_LICENSED_TO and TRANSFER_NO end with a colon, leaving the number or code to be
            // appended after them.
            ru.Add("COPY_LICENSED_TO", "Эта копия лицензирована под номером:");
            ru.Add("TRANSFER_REGISTRATION", "Вы хотите перебросить (удалить) лицензию (регистрацию) продукта?");
            ru.Add("TRANSFER_REGISTRATION_WARNING", "Внимание! Лицензия будет удалена! Это действие необратимо! Продолжить?");
            ru.Add("TRANSFER_NO", "Пожалуйста, запишите внимательно этот код! Код переброса лицензии:");
            #endregion

            #region Фразы словаря на английском языке
            // English block. Many values equal their keys, such as "Start" to "Start", so under
            // English both lookup steps return those strings as given.
            en.Add("F1Help", "F1 - Help");
            en.Add("IDString", "Identificator");
            en.Add("MailFrom", "Mail from");
            en.Add("MailTo", "Mail to");
            en.Add("TextFolder", "Detail description");
            en.Add("NoObjectSelected", "No object selected!");
            en.Add("Option1", "Option 1");
            en.Add("Option2", "Option 2");
            en.Add("Option3", "Option 3");
            en.Add("ServerPartner", "Partner");
            en.Add("ReplacementString", "Replacement string");
            en.Add("ReplacingString", "Replacing string");
            en.Add("FileType", "File type");
            en.Add("DocumentTypes", "Document type");
            en.Add("Order", "Client order");
            en.Add("IssuedInvoices", "Issued Invoices");
            en.Add("ReceivedInvoices", "Received Invoices");
            en.Add("AllProducts", "All Products");
            en.Add("ProductIsVeryUsed", "Product Is Very Used");
            en.Add("ProductIsAvailable", "Product Is Available");
            en.Add("Usability", "Usability");
            en.Add("AlternativeUnload", "Alternative Unload");
            en.Add("PriceOut1", "Wholesale price");
            en.Add("PriceOut2", "Retail price");
            en.Add("PriceOut3", "Price group 1");
            en.Add("PriceOut4", "Price group 2");
            en.Add("PriceOut5", "Price group 3");
            en.Add("PriceOut6", "Price group 4");
            en.Add("PriceOut7", "Price group 5");
            en.Add("PriceOut8", "Price group 6");
            en.Add("PriceOut9", "Price group 7");
            en.Add("PriceOut10", "Price group 8");
            en.Add("UsePricesWithVAT", "Prices with VAT");
            en.Add("MIPrice", "Price group");
            en.Add("ImageFolder", "Image folder");
            en.Add("UseInternalID", "Use internal good ID");
            en.Add("ServerEncoding", "Code page");
            en.Add("UsePredictorKey", "Use Predictor Key");
            en.Add("PredictorKey", "Predictor Key");
            en.Add("TerminatorKeyCount", "Terminator Key repeats");
            en.Add("PredictorKeyCount", "Predictor Key repeats");
            en.Add("Logs", "Log");
            en.Add("StringStartIndex", "Start index");
            en.Add("StringLengthOut", "Length");
            en.Add("OnlyTimeToSendData", "Time");
            en.Add("OnlyTimeToGetData", "Time");

            // The wording differs from the Russian texts for the same keys. Each block is written
            // on its own, and only the keys have to match across blocks.
            en.Add("licHeader", "License");
            en.Add("licNumber", "License number:");
            en.Add("licPrompt", "Please enter the license number corresponding to your serial number!");
            en.Add("licSNumber", "Serial number:");
            en.Add("licCancel", "Cancel");

            en.Add("KIDField", "Coefficient");
            en.Add("Keyboard", "Keyboard");
            en.Add("MeasureUnit", "Measure unit type");
            en.Add("PartnerIDField", "Partner ID field");
            en.Add("PartnersGroupsList", "Partners groups");

            // The same document and journal keys as in the Russian block. Each block needs every
            // key a caller uses, or that caller gets the bare identifier back.
            en.Add("CDR", "Cashier Dayly Report");
            en.Add("Production", "Production");
            en.Add("Security", "Security");
            en.Add("Purchase", "Purchase");
            en.Add("Sale", "Sale");
            en.Add("Waste", "Waste");
            en.Add("StockTaking", "Stock-taking");
            en.Add("Transfer", "Transfer");
            en.Add("WriteOff", "Write-off");
            en.Add("Refund", "Refund");
            en.Add("RefundToSupplier", "Refund to supplier");
            en.Add("CashRegister", "Cash register");
            en.Add("POS", "Point of sale");

            en.Add("DecimalPlaces", "Decimal separator's place");
            en.Add("HTTPAddress", "Address");
            en.Add("HTTPPort", "Port");
            en.Add("DocumentTypesList", "Document types");

            // Under English, Localize("Network") returns "Network" from the forward step, and the
            // reverse step is not reached.
            en.Add("General", "General");
            en.Add("Network", "Network");
            en.Add("Serial", "Serial");
            en.Add("Parallel", "Parallel");
            en.Add("USB", "USB");
            en.Add("File", "File");

            en.Add("Devices", "Devices");
            en.Add("AutoStart", "AutoStart");
            // Both spellings show "AutoStart". Localize("AutoStart") under English returns
            // "AutoStart" from the forward step, so the duplicate value never reaches the reverse
            // scan for that input.
            en.Add("Autostart", "AutoStart");
            en.Add("Started", "Started");
            en.Add("Yes", "Yes");
            en.Add("No", "No");
            en.Add("Interface", "Interface");
            en.Add("ServerType", "Server Type");
            en.Add("ServerId", "Server ID");
            en.Add("RecordId", "Record ID");
            en.Add("ServerName", "Server Name");
            en.Add("PortNumber", "Port Number");
            en.Add("BaudRate", "BaudRate");
            en.Add("DataBits", "Data Bits");
            en.Add("Parity", "Parity");
            en.Add("StopBit", "Stop Bits");
            en.Add("IPAddress", "IP Address");
            en.Add("IPPort", "IP Port");
            en.Add("MACAddress", "МАС Address");
            en.Add("DeviceDriverIsAbsent", "Device driver is absent!\r\n");
            en.Add("New", "New");
            en.Add("Edit", "Edit");
            en.Add("Delete", "Delete");
            en.Add("GetInfo", "Get Info");
            en.Add("Start", "Start");
            en.Add("Stop", "Stop");
            en.Add("Collection", "Collection");
            en.Add("DeviceCollection", "Device list");
            en.Add("DeviceProperties", "Device properties");
            en.Add("DevicePropertiesEditor", "Edit device properties");
            en.Add("DeviceInfo", "Device information");
            en.Add("DeviceSerialNumber", "Serial/Network number");
            en.Add("ProductorSign", "Productor sign");
            en.Add("Name", "Name");
            en.Add("Description", "Description");
            en.Add("RequestInterval", "Request Interval");
            en.Add("WrongIPFormat", "Wrong IP-address format!");
            en.Add("WrongFormat", "Wrong format!");
            en.Add("SerialReader", "RS232 Reader");
            en.Add("ExtraSymbols", "Special Extra Symbols");
            en.Add("UseExtraSymbols", "Use Extra Symbols");
            en.Add("UsePrefixes", "Use Prefixes");
            en.Add("UseSuffixes", "Use Suffixes");
            en.Add("Prefix", "Prefix");
            en.Add("Suffix", "Suffix");
            en.Add("UseTerminatorKey", "Use Terminator Key");
            en.Add("TerminatorKey", "Terminator Key");
            en.Add("UseEnter", "Press Enter after input");
            // The value repeats the key, so under English the message comes back unchanged and
            // still holds {0} for formatting.
            en.Add("Port {0} is busy or not exists!", "Port {0} is busy or not exists!");

            en.Add("Partner", "Partner");
            en.Add("Object", "Object");
            en.Add("Actions", "Actions");

            en.Add("Settings", "Settings");
            en.Add("Language", "Language");

            en.Add("Help", "Help");
            en.Add("Contents", "Contents");
            en.Add("About", "About");

            en.Add("Show/Hide", "Show/Hide");

            en.Add("StartAll", "Start all");
            en.Add("StopAll", "Stop all");
            en.Add("RestartAll", "Restart all");
            en.Add("Exit", "Exit");

            en.Add("Site", "Site");
            en.Add("Forum", "Forum");

            en.Add("Manage", "Manage");
            en.Add("Hide", "Hide");
            en.Add("Driver", "Driver");
            en.Add("ExchangeFolderInbox", "Inbox folder");
            en.Add("ExchangeFolderOutbox", "Outbox folder");
            en.Add("SelectFolderLocation", "Select folder location");
            en.Add("WHProNotInstalled", "Accounting software is not installed!");
            en.Add("Error", "Error");

            // The English texts for the time keys differ between send and get here, unlike the
            // Russian block where they coincide.
            en.Add("InfoExchangeRules", "Information exchange rules");
            en.Add("StartTypeSendData", "Send data");
            en.Add("StartTypeGetData", "Collect data");
            en.Add("TimeToSendData", "Time to send data");
            en.Add("TimeToGetData", "Time to collect data");
            // SendDataInterval and GetDataInterval share "Period, min", as their texts do in the
            // Russian block.
            en.Add("SendDataInterval", "Period, min");
            en.Add("GetDataInterval", "Period, min");
            en.Add("SymbolFilterType", "Symbol filter");
            en.Add("None", "None");
            en.Add("Numeric", "Numeric");
            en.Add("AlphaNumeric", "AlphaNumeric");
            en.Add("Alpha", "Alpha");
            en.Add("PrintableCharacters", "Printable сharacters");
            en.Add("WithServerStart", "When server starts");
            en.Add("EveryDayAtExactTime", "Every day at exact time");
            en.Add("Cycle", "Interval");
            en.Add("ExactDateTime", "Exact date/time");
            en.Add("DoNotStart", "Do not start");

            // Status texts again. "Idle" and "Stopped" equal their keys, so the key and the text
            // are interchangeable for them.
            en.Add("Idle", "Idle");
            en.Add("Working", "Working");
            en.Add("DataExchange", "Data exchange");
            en.Add("DataCollection", "Data collecting");
            en.Add("DataProcessing", "Data processing");
            en.Add("DeviceConnecting", "Device connecting");
            en.Add("DeviceDisconnecting", "Device disconnecting");
            en.Add("LoadDataToDevice", "Load data to device");
            en.Add("UnloadDataFromDevice", "Unload data from device");
            en.Add("ServerError", "Server error");
            en.Add("Stopped", "Stopped");
            en.Add("DeviceConnectingError", "Device connection error!");
            en.Add("IncompatibleDatabaseSettings", "Wrong database settings for this operation!");

            // In and Out are added in the reverse of the Russian order. Forward lookups do not
            // depend on the order of Add calls.
            en.Add("GlobalExchangeFolder", "Exchange Folder");
            en.Add("GlobalExchangeFolderIn", "Inbox");
            en.Add("GlobalExchangeFolderOut", "Outbox");
            en.Add("TimeOut", "Device timeout!");

            // Button captions: Ok and Cancel equal their keys in English.
            en.Add("Add", "Add");
            en.Add("Remove", "Remove");
            en.Add("Ok", "Ok");
            en.Add("Cancel", "Cancel");

            en.Add("FTPServerAddress", "Address");
            en.Add("FTPServerPort", "Port");
            en.Add("UserLogin", "User Login");
            en.Add("UserPassword", "User Password");

            en.Add("GoodsIDField", "Goods ID field");
            en.Add("GoodsGroup", "Goods group");
            en.Add("StartDate", "Start date");
            en.Add("EndDate", "End date");
            en.Add("GoodsGroupList", "Goods groups");

            // The trial, registration and transfer messages follow, in a different order from the
            // Russian block; lookups go by key only.
            en.Add("MB_TRIALVERSION", "You are using a trial version of this product. Would you like to license your copy now?");
            en.Add("MB_TRIALVERSIONExtended", "You are using a trial version of this product with extended posibilities. Would you like to license your copy now?");
            en.Add("MBC_INFORMATION", "Information");
            en.Add("MB_INVALID_REG_NUMBER", "The Licence number you have entered is invalid! Please, fill in the required fields carefully!");
            en.Add("MBC_ATTENTION", "Attention");
            en.Add("MB_REG_SUCCESSFUL", "The licensing of your copy of the product is successfully completed!");
            en.Add("MB_NOHK", "Attention! This copy of the program IS ILLEGAL! You will not be able to start the program again! Do you want to register the product?");
            en.Add("MBC_ERROR", "Error");
            // TranslateNotFound sits after MBC_ERROR here and before it in Russian; its position
            // inside a block has no effect on key lookups.
            en.Add("TranslateNotFound", "Translate Not Found");

            en.Add("Licensing", "Licensing");
            en.Add("COPY_LICENSED_TO", "This copy is licenced by number:");
            en.Add("TRANSFER_REGISTRATION", "Do you want to transfer (delete) product's license (registration)?");
            en.Add("TRANSFER_REGISTRATION_WARNING", "Attention!!! The licence for this computer will be deleted! The action is irreversible! Do you want to continue?");
            en.Add("TRANSFER_NO", "Please write down this number carefully! Code for license transferring:");
            #endregion

            #region Фразы словаря на болгарском языке
            // Bulgarian block, used when the Culture property starts with "bg".
            bg.Add("F1Help", "F1 - Помощ");
            bg.Add("IDString", "Идентификатор");
            bg.Add("MailFrom", "Изпращач");
            bg.Add("MailTo", "Получател");
            bg.Add("TextFolder", "Подробно описание");
            bg.Add("NoObjectSelected", "Не е посочен обект!");
            bg.Add("Option1", "Опция 1");
            bg.Add("Option2", "Опция 2");
            bg.Add("Option3", "Опция 3");
            bg.Add("ServerPartner", "Партньор");
            bg.Add("ReplacementString", "Подменяеми символи");
            bg.Add("ReplacingString", "Подменящи символи");
            bg.Add("FileType", "Вид на файла");
            bg.Add("DocumentTypes", "Вид на документа");
            bg.Add("Order", "Поръчка");
            bg.Add("IssuedInvoices", "Издадени фактури");
            bg.Add("ReceivedInvoices", "Получени фактури");
            bg.Add("AllProducts", "Всички стоки");
            bg.Add("ProductIsVeryUsed", "Стоките се исползва често");
            bg.Add("ProductIsAvailable", "Стоките се исползва");
            bg.Add("Usability", "Състояние");
            bg.Add("AlternativeUnload", "Алтернативно изпращане");
            bg.Add("PriceOut1", "Цена на едро");
            bg.Add("PriceOut2", "Цена на дребно");
            bg.Add("PriceOut3", "Ценова група 1");
            bg.Add("PriceOut4", "Ценова група 2");
            bg.Add("PriceOut5", "Ценова група 3");
            bg.Add("PriceOut6", "Ценова група 4");
            bg.Add("PriceOut7", "Ценова група 5");
            bg.Add("PriceOut8", "Ценова група 6");
            bg.Add("PriceOut9", "Ценова група 7");
            bg.Add("PriceOut10", "Ценова група 8");
            bg.Add("UsePricesWithVAT", "Цени с ДДС");
            bg.Add("MIPrice", "Ценова група");
            bg.Add("ImageFolder", "Папка със снимки");
            bg.Add("UseInternalID", "Се ползва вътрешен код на стоката");
            bg.Add("ServerEncoding", "Кодова страница");
            bg.Add("UsePredictorKey", "Използване на предиктор");
            bg.Add("PredictorKey", "Предиктор");
            bg.Add("TerminatorKeyCount", "Повтаряне на терминатора");
            bg.Add("PredictorKeyCount", "Повтаряне на предиктора");
            bg.Add("Logs", "Лог");
            bg.Add("StringStartIndex", "Стартов индекс");
            bg.Add("StringLengthOut", "Дължина");
            bg.Add("OnlyTimeToSendData", "Време за стартиране");
            bg.Add("OnlyTimeToGetData", "Време за стартиране");

            bg.Add("licHeader", "Лицензиране");
            bg.Add("licNumber", "Лицензионен номер:");
            bg.Add("licPrompt", "Моля въведете лицензионен номер отговарящ на вашия сериен номер");
            bg.Add("licSNumber", "Сериен номер:");
            bg.Add("licCancel", "Отказ");

            bg.Add("KIDField", "Коефициент");
            bg.Add("Keyboard", "Клавиатура");
            bg.Add("MeasureUnit", "Тип на мярната единица");
            bg.Add("PartnerIDField", "Ключово поле на партньори");
            bg.Add("PartnersGroupsList", "Групи от партньори");

            // The Bulgarian texts for the document kinds; the keys match those in the other
            // blocks.
            bg.Add("CDR", "Дневен касов отчет");
            bg.Add("Production", "Производство");
            bg.Add("Security", "Сигурност");
            bg.Add("Purchase", "Доставка");
            bg.Add("Sale", "Продажба");
            bg.Add("Waste", "Брак");
            bg.Add("StockTaking", "Ревизия");
            bg.Add("Transfer", "Трансфер");
            bg.Add("WriteOff", "Изписване");
            bg.Add("Refund", "Рекламация");
            bg.Add("RefundToSupplier", "Рекламация към доставчик");
            bg.Add("CashRegister", "Касова книга");
            bg.Add("POS", "Търговски обект");

            bg.Add("DecimalPlaces", "Място на десетична запетая");
            bg.Add("HTTPAddress", "Адрес");
            bg.Add("HTTPPort", "Порт");
            bg.Add("DocumentTypesList", "Видове документи");

            bg.Add("General", "Общи");
            bg.Add("Network", "Мрежа");
            bg.Add("Serial", "Сериен");
            bg.Add("Parallel", "Паралелно");
            bg.Add("USB", "USB");
            bg.Add("File", "Файл");

            bg.Add("Devices", "Устройство");
            bg.Add("AutoStart", "Автостарт");
            bg.Add("Autostart", "Автоcтарт");
            bg.Add("Started", "Стартиран");
            bg.Add("Yes", "Да");
            bg.Add("No", "Не");
            bg.Add("Interface", "Интерфейс");
            bg.Add("ServerType", "Тип на сървъра");
            bg.Add("ServerId", "ID на сървъра");
            bg.Add("RecordId", "ID на реда");
            bg.Add("ServerName", "Име на сървъра");
            bg.Add("PortNumber", "Номер на порт");
            bg.Add("BaudRate", "Скорост");
            bg.Add("DataBits", "Бита данни");
            bg.Add("Parity", "Паритет");
            bg.Add("StopBit", "Стоп-бита");
            bg.Add("IPAddress", "IP адрес");
            bg.Add("IPPort", "IP порт");
            bg.Add("MACAddress", "МАС адрес");
            bg.Add("DeviceDriverIsAbsent", "Драйвера на устройството липсва!\r\n");
            bg.Add("New", "Нов");
            bg.Add("Edit", "Редакция");
            bg.Add("Delete", "Изтриване");
            bg.Add("GetInfo", "Получаване информация");
            bg.Add("Start", "Старт");
            bg.Add("Stop", "Стоп");
            bg.Add("Collection", "Списък");
            bg.Add("DeviceCollection", "Списък на устройства");
            bg.Add("DeviceProperties", "Настройки на устройството");
            bg.Add("DevicePropertiesEditor", "Редактиране на настройките");
            bg.Add("DeviceInfo", "Информация на устройството");
            bg.Add("DeviceSerialNumber", "Сериен/Мрежов номер");
            bg.Add("ProductorSign", "Подпис на производител");
            bg.Add("Name", "Име");
            bg.Add("Description", "Описание");
            bg.Add("RequestInterval", "Интервал на заявка");
            bg.Add("WrongIPFormat", "Грешка на формата на IP-address!");
            bg.Add("WrongFormat", "Грешка на формата!");
            bg.Add("SerialReader", "RS232 Четец");
            bg.Add("ExtraSymbols", "Специални символи");
            bg.Add("UseExtraSymbols", "Използване на допълнителни символи");
            bg.Add("UsePrefixes", "Използване на префикс");
            bg.Add("UseSuffixes", "Използване на суфикс");
            bg.Add("Prefix", "Префикс");
            bg.Add("Suffix", "Суфикс");
            bg.Add("UseTerminatorKey", "Използване на терминатор");
            bg.Add("TerminatorKey", "Терминатор");
            bg.Add("UseEnter", "Натискането на Enter след въвеждане");
            // As in the other blocks, the Bulgarian text keeps {0} where the port goes.
            bg.Add("Port {0} is busy or not exists!", "Порт {0} е зает или не съществува!");

            bg.Add("Partner", "Партньор");
            bg.Add("Object", "Обект");
            bg.Add("Actions", "Действия");

            bg.Add("Settings", "Настройки");
            bg.Add("Language", "Език");

            bg.Add("Help", "Помощ");
            bg.Add("Contents", "Съдържание");
            bg.Add("About", "За програмата");

            bg.Add("Show/Hide", "Покажи/Скрий");

            bg.Add("StartAll", "Стартирай всички");
            bg.Add("StopAll", "Спри всички");
            bg.Add("RestartAll", "Рестартирай всички");
            bg.Add("Exit", "Излизане");

            bg.Add("Site", "Уебсайт");
            bg.Add("Forum", "Форум");

            bg.Add("Manage", "Управление");
            bg.Add("Hide", "Скриване");
            bg.Add("Driver", "Драйвер");
            bg.Add("ExchangeFolderInbox", "Папка входящи");
            bg.Add("ExchangeFolderOutbox", "Папка изходящи");
            bg.Add("SelectFolderLocation", "Изберете място на папка");
            bg.Add("WHProNotInstalled", "Складов софтуер не е инсталиран!");
            bg.Add("Error", "Грешка");

            // Exchange-rule texts. Both interval keys share "Интервал, мин", so the reverse search
            // returns one of them.
            bg.Add("InfoExchangeRules", "Правила за обмен");
            bg.Add("StartTypeSendData", "Изпращане на данни");
            bg.Add("StartTypeGetData", "Събиране на данни");
            bg.Add("TimeToSendData", "Време за изпращане");
            bg.Add("TimeToGetData", "Време за събиране");
            bg.Add("SendDataInterval", "Интервал, мин");
            bg.Add("GetDataInterval", "Интервал, мин");
            bg.Add("SymbolFilterType", "Филтър на символи");
            bg.Add("None", "Нищо");
            bg.Add("Numeric", "Цифров");
            bg.Add("AlphaNumeric", "Буквено-цифров");
            bg.Add("Alpha", "Буквен");
            bg.Add("PrintableCharacters", "Символи за принтиране");
            bg.Add("WithServerStart", "При стартиране на сървъра");
            bg.Add("EveryDayAtExactTime", "Ежедневно в точното време");
            bg.Add("Cycle", "Интервал");
            bg.Add("ExactDateTime", "Точна дата/час");
            bg.Add("DoNotStart", "Не стартирай");

            // Bulgarian status texts. "Събиране на данни" appears both here and for
            // StartTypeGetData above, so reversing it can give either key.
            bg.Add("Idle", "Очакване");
            bg.Add("Working", "Работя");
            bg.Add("DataExchange", "Обмен на данни");
            bg.Add("DataCollection", "Събиране на данни");
            bg.Add("DataProcessing", "Обработка на данни");
            bg.Add("DeviceConnecting", "Свързване с устройството");
            bg.Add("DeviceDisconnecting", "Изключване от устройството");
            bg.Add("LoadDataToDevice", "Пращане на данни");
            bg.Add("UnloadDataFromDevice", "Получване на данни");
            bg.Add("ServerError", "Грешка на сървъра");
            bg.Add("Stopped", "Спрян");
            bg.Add("DeviceConnectingError", "Грешка при свързване към устройството!");
            bg.Add("IncompatibleDatabaseSettings", "Невалидни настройки за работа с база данни!");

            bg.Add("GlobalExchangeFolder", "Папка за обмен на данни");
            bg.Add("GlobalExchangeFolderOut", "Папка изходящи");
            bg.Add("GlobalExchangeFolderIn", "Папка входящи");
            bg.Add("TimeOut", "Изчакването изтече!");

            bg.Add("Add", "Добави");
            bg.Add("Remove", "Премахни");
            bg.Add("Ok", "Потвърди");
            // Cancel and licCancel both read "Отказ", so reversing that text yields only one of
            // them.
            bg.Add("Cancel", "Отказ");

            bg.Add("FTPServerAddress", "Адрес");
            bg.Add("FTPServerPort", "Порт");
            bg.Add("UserLogin", "Потребител");
            bg.Add("UserPassword", "Парола");

            bg.Add("GoodsIDField", "Ключово поле на стоки");
            bg.Add("GoodsGroup", "Група на стоки");
            bg.Add("StartDate", "Начало на периода");
            bg.Add("EndDate", "Край на периода");
            bg.Add("GoodsGroupList", "Групи от стоки");

            bg.Add("MB_TRIALVERSION", "Вие използвате пробна версия на продукта. Желаете ли да лицензирате Вашето копие сега?");
            bg.Add("MB_TRIALVERSIONExtended", "Вие използвате пробна версия на продукта с допълнителни модули. Желаете ли да лицензирате Вашето копие сега?");
            bg.Add("MBC_INFORMATION", "Информация");
            bg.Add("MB_INVALID_REG_NUMBER", "Въвели сте невалиден регистрационен номер! Моля, попълнете правилно всички полета!");
            bg.Add("MBC_ATTENTION", "Внимание");
            bg.Add("TranslateNotFound", "Не е намерен превод!");
            bg.Add("MB_REG_SUCCESSFUL", "Лицензирането на Вашето копие на продукта е извършено успешно!");
            bg.Add("MB_NOHK", "Внимание! Това копие от програмата НЕ Е ЛЕГАЛНО! Нямате право на повече стартирания! Желаете ли лицензиране?");
            bg.Add("MBC_ERROR", "Грешка");

            bg.Add("Licensing", "Регистрация");
            bg.Add("COPY_LICENSED_TO", "Това копие е лицензирано под номер:");
            bg.Add("TRANSFER_REGISTRATION", "Желаете ли прехвърляне (изтриване) на лиценза (регистрацията) на програмата?");
            bg.Add("TRANSFER_REGISTRATION_WARNING", "Внимание! Ще бъде извършено изтриване на лиценза за този компютър! Действието е необратимо! Желаете ли продължение?");
            bg.Add("TRANSFER_NO", "Моля запишете внимателно този код! Код за прехвърляне на лиценз:");
            #endregion

            #region Фразы словаря на румынском языке
            // Romanian block, used when the Culture property starts with "ro".
            ro.Add("F1Help", "F1 - Ajutor");
            ro.Add("IDString", "Identificator");
            ro.Add("MailFrom", "Expeditor");
            ro.Add("MailTo", "Adresant");
            ro.Add("TextFolder", "Observatii");
            ro.Add("NoObjectSelected", "Nici un obiect selectat!");
            ro.Add("Option1", "Optiunea 1");
            ro.Add("Option2", "Optiunea 2");
            ro.Add("Option3", "Optiunea 3");
            ro.Add("ServerPartner", "Partener");
            ro.Add("ReplacementString", "Sirul ce va fi inlocuit");
            ro.Add("ReplacingString", "Sirul cu care va fi inlocuit");
            ro.Add("FileType", "Tip fisier");
            ro.Add("DocumentTypes", "Tip documente");
            ro.Add("Order", "Comanda client");
            ro.Add("IssuedInvoices", "Facturi emise");
            ro.Add("ReceivedInvoices", "Facturi primite");
            ro.Add("AllProducts", "Toate produsele");
            ro.Add("ProductIsVeryUsed", "Produsul este des folosit");
            ro.Add("ProductIsAvailable", "Produsul este utilizabil");
            ro.Add("Usability", "Usability");
            ro.Add("AlternativeUnload", "Alternative Unload");
            ro.Add("PriceOut1", "Pret cu ridicata");
            ro.Add("PriceOut2", "Pret cu amanuntul");
            ro.Add("PriceOut3", "Grupa de pret 1");
            ro.Add("PriceOut4", "Grupa de pret 2");
            ro.Add("PriceOut5", "Grupa de pret 3");
            ro.Add("PriceOut6", "Grupa de pret 4");
            ro.Add("PriceOut7", "Grupa de pret 5");
            ro.Add("PriceOut8", "Grupa de pret 6");
            ro.Add("PriceOut9", "Grupa de pret 7");
            ro.Add("PriceOut10", "Grupa de pret 8");
            ro.Add("UsePricesWithVAT", "Pret cu TVA");
            ro.Add("MIPrice", "Grupa de preturi");
            ro.Add("ImageFolder", "Image folder");
            ro.Add("UseInternalID", "Foloseste IDuri interne pt articole");
            ro.Add("ServerEncoding", "Code page");
            ro.Add("UsePredictorKey", "Use Predictor Key");
            ro.Add("PredictorKey", "Predictor Key");
            ro.Add("TerminatorKeyCount", "Terminator Key repeats");
            ro.Add("PredictorKeyCount", "Predictor Key repeats");
            ro.Add("Logs", "Jurnal");
            ro.Add("StringStartIndex", "Index de pornire");
            ro.Add("StringLengthOut", "Lungime");
            ro.Add("OnlyTimeToSendData", "Time");
            ro.Add("OnlyTimeToGetData", "Time");

            ro.Add("licHeader", "Licenta");
            ro.Add("licNumber", "Numar licenta:");
            ro.Add("licPrompt", "Va rugam introduceti numarul de licenta corespunzator numarului serial!");
            ro.Add("licSNumber", "Numar serial:");
            ro.Add("licCancel", "Anulare");

            ro.Add("KIDField", "Coeficient");
            ro.Add("Keyboard", "Tastatura");
            ro.Add("MeasureUnit", "Unitate de masura");
            ro.Add("PartnerIDField", "Campul ID partener");
            ro.Add("PartnersGroupsList", "Grupe parteneri");

            // Romanian document kinds. "POS" equals its key, so both lookup steps return it
            // unchanged.
            ro.Add("CDR", "Raport zilnic casierie");
            ro.Add("Production", "Productie");
            ro.Add("Security", "Securitate");
            ro.Add("Purchase", "Achizitie");
            ro.Add("Sale", "Vanzare");
            ro.Add("Waste", "Casare");
            ro.Add("StockTaking", "Inventar");
            ro.Add("Transfer", "Transfer");
            ro.Add("WriteOff", "Consum intern");
            ro.Add("Refund", "Retur");
            ro.Add("RefundToSupplier", "Retur la furnizor");
            ro.Add("CashRegister", "Casa fiscala");
            ro.Add("POS", "POS");

            ro.Add("DecimalPlaces", "Formatul zecimalelor");
            ro.Add("HTTPAddress", "Adresa");
            ro.Add("HTTPPort", "Port");
            ro.Add("DocumentTypesList", "Tipuri documente");

            ro.Add("General", "General");
            ro.Add("Network", "Retea");
            ro.Add("Serial", "Serial");
            ro.Add("Parallel", "Paralel");
            ro.Add("USB", "USB");
            ro.Add("File", "Fisier");

            ro.Add("Devices", "Devices");
            ro.Add("AutoStart", "AutoStart");
            ro.Add("Autostart", "AutoStart");
            ro.Add("Started", "Pornit");
            ro.Add("Yes", "Da");
            ro.Add("No", "Nu");
            ro.Add("Interface", "Interfata");
            ro.Add("ServerType", "Tip server");
            ro.Add("ServerId", "ID Server");
            ro.Add("RecordId", "ID inregistrare");
            ro.Add("ServerName", "Nume Server");
            ro.Add("PortNumber", "Numar Port");
            ro.Add("BaudRate", "Viteza");
            ro.Add("DataBits", "Data Bits");
            ro.Add("Parity", "Paritatea");
            ro.Add("StopBit", "Stop Bits");
            ro.Add("IPAddress", "Adresa IP");
            ro.Add("IPPort", "IP Port");
            ro.Add("MACAddress", " Adresa");
            ro.Add("DeviceDriverIsAbsent", "Driverul nu exista!\r\n");
            ro.Add("New", "Nou");
            ro.Add("Edit", "Editeaza");
            // Delete and Remove further down both read "Sterge", the same sharing as in the
            // Russian block.
            ro.Add("Delete", "Sterge");
            ro.Add("GetInfo", "Culege informatii");
            ro.Add("Start", "Start");
            ro.Add("Stop", "Stop");
            ro.Add("Collection", "Collection");
            ro.Add("DeviceCollection", "Lista dispozitive");
            ro.Add("DeviceProperties", "Proprietati dispozitiv");
            ro.Add("DevicePropertiesEditor", "Redactare proprietati dispozitiv");
            ro.Add("DeviceInfo", "Informatii dispozitiv");
            ro.Add("DeviceSerialNumber", "Numar serial");
            ro.Add("ProductorSign", "Productor sign");
            ro.Add("Name", "Nume");
            ro.Add("Description", "Descriere");
            ro.Add("RequestInterval", "Request Interval");
            ro.Add("WrongIPFormat", "Formatul IP-ului este gresit!");
            ro.Add("WrongFormat", "Format gresit!");
            ro.Add("SerialReader", "Citire RS232");
            ro.Add("ExtraSymbols", "Simboluri speciale");
            ro.Add("UseExtraSymbols", "Folosire simboluri speciale");
            ro.Add("UsePrefixes", "Folositi Prefixuri");
            ro.Add("UseSuffixes", "Folositi Sufixuri");
            ro.Add("Prefix", "Prefix");
            ro.Add("Suffix", "Sufix");
            ro.Add("UseTerminatorKey", "Folositi butonul de terminare");
            ro.Add("TerminatorKey", "Buton de terminare");
            ro.Add("UseEnter", "Apasati Enter dupa introducere");
            ro.Add("Port {0} is busy or not exists!", "Portul {0} este ocupat sau nu exista!");
            ro.Add("Partner", "Partener");
            ro.Add("Object", "Depozit");
            ro.Add("Actions", "Operatiuni");

            ro.Add("Settings", "Setari");
            ro.Add("Language", "Limba");

            ro.Add("Help", "Ajutor");
            ro.Add("Contents", "Continut");
            ro.Add("About", "Despre");

            ro.Add("Show/Hide", "Afiseaza/Ascunde");

            ro.Add("StartAll", "Porneste tot");
            ro.Add("StopAll", "Opreste tot");
            ro.Add("RestartAll", "Reporneste tot");
            ro.Add("Exit", "Iesire");

            ro.Add("Site", "Site");
            ro.Add("Forum", "Forum");

            ro.Add("Manage", "Optiuni");
            ro.Add("Hide", "Ascunde");
            ro.Add("Driver", "Driver");
            ro.Add("ExchangeFolderInbox", "Cale fisier import");
            ro.Add("ExchangeFolderOutbox", "Cale fisier export");
            ro.Add("SelectFolderLocation", "Cale fisier");
            ro.Add("WHProNotInstalled", "Softul de contabilitate nu este instalat!");
            ro.Add("Error", "Eroare");

            // The two interval keys have distinct Romanian texts, so here the reverse search can
            // tell them apart.
            ro.Add("InfoExchangeRules", "Reguli pentru schimbul de informatii");
            ro.Add("StartTypeSendData", "Trimitere date");
            ro.Add("StartTypeGetData", "Primire date");
            ro.Add("TimeToSendData", "Time to send data");
            ro.Add("TimeToGetData", "Time to collect data");
            ro.Add("SendDataInterval", "Interval trimitere date, min");
            ro.Add("GetDataInterval", "Interval preluare date, min");
            ro.Add("SymbolFilterType", "Symbol filter");
            ro.Add("None", "Nimic");
            ro.Add("Numeric", "Numeric");
            ro.Add("AlphaNumeric", "AlfaNumeric");
            ro.Add("Alpha", "Alfa");
            ro.Add("PrintableCharacters", "Caractere printabile");
            ro.Add("WithServerStart", "Cand porneste serverul");
            ro.Add("EveryDayAtExactTime", "In aceeasi zi,la aceeasi ora");
            ro.Add("Cycle", "Interval");
            ro.Add("ExactDateTime", "Data/Ora");
            ro.Add("DoNotStart", "Nu porni");

            // Romanian status texts. "Procesare" for Working is a prefix of "Procesare date", but
            // the reverse search compares whole strings with ==, so the two do not collide.
            ro.Add("Idle", "Idle");
            ro.Add("Working", "Procesare");
            ro.Add("DataExchange", "Schimb de date");
            ro.Add("DataCollection", "Colectare date");
            ro.Add("DataProcessing", "Procesare date");
            ro.Add("DeviceConnecting", "Conectare la dispozitiv");
            ro.Add("DeviceDisconnecting", "Dispozitiv neconectat");
            ro.Add("LoadDataToDevice", "Incarcare date in dispozitiv");
            ro.Add("UnloadDataFromDevice", "Descarcare date din dispozitiv");
            ro.Add("ServerError", "Eroare server");
            ro.Add("Stopped", "Oprit");
            ro.Add("DeviceConnectingError", "Eroare de conectare a dispozitivului!");
            ro.Add("IncompatibleDatabaseSettings", "Setari incorecte ale bazei de date pentru aceasta operatiune!");

            ro.Add("GlobalExchangeFolder", "Cale");
            ro.Add("GlobalExchangeFolderIn", "Cale import");
            ro.Add("GlobalExchangeFolderOut", "Cale export");
            ro.Add("TimeOut", "Timp expirat!");

            ro.Add("Add", "Adauga");
            ro.Add("Remove", "Sterge");
            ro.Add("Ok", "Ok");
            ro.Add("Cancel", "Cancel");

            ro.Add("FTPServerAddress", "AdresaFTP");
            ro.Add("FTPServerPort", "Port");
            ro.Add("UserLogin", "Autentificare utilizator");
            ro.Add("UserPassword", "Parola");

            ro.Add("GoodsIDField", "Campul ID articole");
            ro.Add("GoodsGroup", "Categorie articole");
            ro.Add("StartDate", "Data de inceput");
            ro.Add("EndDate", "Data de final");
            ro.Add("GoodsGroupList", "Categorii articole");

            // Trial and registration messages in Romanian, found by the same keys as in the other
            // blocks.
            ro.Add("MB_TRIALVERSION", "Folositi versiunea demo a programului. Doriti sa inregistrati programul acum?");
            ro.Add("MB_TRIALVERSIONExtended", "Folositi versiunea demo a programului cu posibilitati extinse. Doriti sa inregistrati programul acum?");
            ro.Add("MBC_INFORMATION", "Informatii");
            ro.Add("MB_INVALID_REG_NUMBER", "Numarul de licenta introdus este incorect! Va rugam completati cu atentie!");
            ro.Add("MBC_ATTENTION", "Atentie");
            ro.Add("MB_REG_SUCCESSFUL", "Licentierea programului s-a incheiat cu succes!");
            ro.Add("MB_NOHK", "Atentie! Aceasta copie a programului este NEINREGISTRATA! Nu veti mai putea porni programul! Doriti sa il inregistrati acum?");
            ro.Add("MBC_ERROR", "Eroare");
            ro.Add("TranslateNotFound", "Traducerea nu a fost gasita");

            // Licensing and transfer texts close the Romanian block; the constructor ends after
            // this.
            ro.Add("Licensing", "Licentiere");
            ro.Add("COPY_LICENSED_TO", "Aceasta copie este licentiata cu numarul:");
            ro.Add("TRANSFER_REGISTRATION", "Doriti sa transferati(stergeti) licenta produsului?");
            ro.Add("TRANSFER_REGISTRATION_WARNING", "Atentie!!! Codul de licenta pentru acest computer se va sterge! Actiunea este ireversibila! Doriti sa continuati?");
            ro.Add("TRANSFER_NO", "Va rugam sa notati intr-un loc sigur acest cod! Este codul pentru transferul licentei:");
            #endregion
        }

        /// <summary>
        /// Translates both ways within the table of the configured language: a key returns its
        /// text, a text in that language returns its key, and anything else comes back unchanged.
        /// Under "ru-RU", Localize("Exit") returns "Выход"; Localize("Выход") finds no such key,
        /// scans the values and returns "Exit"; Localize("Foo") returns "Foo". A null argument
        /// makes TryGetValue throw ArgumentNullException. Text in another language is not
        /// recognised: "Выход" under English comes back as "Выход".
        /// </summary>
        public string Localize(string stringToLocalize)
        {
            // The language is read on every call, so a change to the Culture property takes effect
            // on the next call without rebuilding the tables. "en" is passed as the default
            // argument.
            string culture = GlobalData.GetApplicationProperty("Culture", "en");
            // Only the first two characters choose the table, so "ro-RO" and "ro" both select
            // Romanian. The comparison is case-sensitive, so "RU-ru" falls to the default English
            // branch. A value shorter than two characters makes Substring throw
            // ArgumentOutOfRangeException.
            switch (culture.Substring(0, 2))
            {
                case "ru":
                    // The forward step treats the argument as a key. On a miss TryGetValue sets
                    // _localized to null, and the code goes on to the reverse step.
                    if (ru.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    // The reverse step is a linear scan of all entries with ordinal string
                    // equality, returning the key of the first matching text. Each input that
                    // misses the forward step costs one full pass over the table.
                    foreach (KeyValuePair<string, string> pp in ru)
                    {
                        if (pp.Value == stringToLocalize)
                            return pp.Key;
                    }
                    // Leaving the switch means neither step matched, so control reaches the final
                    // return with the input.
                    break;
                case "bg":
                    if (bg.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    foreach (KeyValuePair<string, string> pp in bg)
                    {
                        if (pp.Value == stringToLocalize)
                            return pp.Key;
                    }
                    break;
                // The same two steps as the default branch, so English serves both the "en" prefix
                // and every unrecognised one.
                case "en":
                    if (en.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    foreach (KeyValuePair<string, string> pp in en)
                    {
                        if (pp.Value == stringToLocalize)
                            return pp.Key;
                    }
                    break;
                case "ro":
                    if (ro.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    foreach (KeyValuePair<string, string> pp in ro)
                    {
                        if (pp.Value == stringToLocalize)
                            return pp.Key;
                    }
                    break;
                // Any other prefix, for example "de" from "de-DE", is served from the English
                // table.
                default:
                    if(en.TryGetValue(stringToLocalize, out _localized))
                        return _localized;
                    foreach (KeyValuePair<string, string> pp in en)
                    {
                        if (pp.Value == stringToLocalize)
                            return pp.Key;
                    }
                    break;
            }

            // Fallback for unmatched input: the caller gets back the exact string it passed, so an
            // untranslated key is shown as its identifier.
            return stringToLocalize;
        }
    }
}

/*
 * Runs a serial-port server that polls a list of ECR clients in turn and answers the requests they
 * send back, using the nomenclature data in GlobalData.WHPro. A Windows Forms timer drives
 * ScanPacketTick(), which picks the next client and writes a Scan packet through CreatePacket()
 * and SendMessage(). GetECRRequest() then waits up to one second, assembles the reply by its
 * length byte and hands it to DecodeRequest(). DecodeRequest() looks goods up through
 * PopulateItem() and packs them with PackItemData(), or passes sale events and receipt closes to
 * OperationRegistration(), which keeps one open sale or refund per client in ECRLastOperation and
 * saves it with an ecrreceipts row on close. ResetParms() clears the parsing state held in shared
 * fields, and _canSend and startCollect stop a new poll while an exchange is still open.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO.Ports;
using Telbebex.Nomenclatures;

using System.Windows.Forms;
using JalreTia;
using JalreTia.Managers;
using System.Reflection;
using System.Linq;
using JalreTia.Operations;

namespace Kasbi_02MF_Online
{
    /// <summary>
    /// Device server for one serial port; StartWorking() must run before the first tick because it
    /// creates the port, timers, lists and encoding that every other method uses.
    /// </summary>
    public class Kasbi_02MF_Online : DeviceServer
    {
        /// <summary>
        /// Sets the base-class flags and the serial defaults: 19200 bps, a request interval of 30
        /// and Serial as the only supported interface. bufferDataByte and the Arabic mapper are
        /// created here, but originalPacket is only created in StartWorking(), before its first
        /// ResetParms() call, because ResetParms() clears both lists.
        /// </summary>
        public Kasbi_02MF_Online()
        {
            bufferData = "";
            factorySign = 0x0a;
            // Default client address; ScanPacketTick() replaces it with each client's
            // ECRSerialNumber before CreatePacket() reads it.
            ECRSerial = "000012";
            _logFileName = "log.txt";
            _annulment = false;
            _canSend = true;
            base._AutoStart = true;
            base._BaudRate = true;
            base._Clients = true;
            base._DatabasePath = false;
            base._DataBits = true;
            base._Enabled = true;
            base._ExchangeFileIn = false;
            base._ExchangeFileOut = false;
            base._ExchangeFolderInbox = false;
            base._ExchangeFolderOutbox = false;
            base._Interface = true;
            base._IPAddress = false;
            base._IPPort = false;
            base._MACAddress = false;
            base._MultiDevice = true;
            base._Parity = true;
            base._Permission = false;
            base._PortNumber = true;
            base._Prefix = false;
            base._RequestInterval = true;
            base._ServerId = true;
            base._ServerName = true;
            base._ServerType = true;
            base._Started = true;
            base._StartTime = false;
            base._StopBit = true;
            base._Suffix = false;
            base._SupportedInterfaces = true;
            base._TerminatorKey = false;
            base._UseEnter = false;
            base._UseExtraSymbols = false;
            base._UsePrefixes = false;
            base._UseSuffixes = false;
            base._UseTerminatorKey = false;
            base._ECRSerialNumber = true;
            base._Partner = true;
            base._Object = true;
            base._RecordId = true;
            base._DecimalPlaces = true;
            base._ServerEncoding = true;

            MultiDevice = true;

            DefaultBaudRate = BaudRates.bps19200;
            DefaultRequestInterval = 30;
            List<Interfaces> supportedInterfaces = new List<Interfaces>();
            supportedInterfaces.Add(Interfaces.Serial);
            SupportedInterfaces = supportedInterfaces;
            SetCulture();
            AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString();
            arabic = new Arabic();
            bufferDataByte = new List<byte>();
        }

        /// <summary>
        /// Returned by ToString().
        /// </summary>
        public const string SERVER_TYPE_NAME = "Касби-02MФ Online";

        #region Private Fields

        private SerialPort _port;
        /// <summary>
        /// Incoming packet as characters, one per byte, filled together with bufferDataByte.
        /// </summary>
        private string bufferData;
        /// <summary>
        /// True while the bytes of a reply are being assembled; SendMessage() spins for as long as
        /// it is set.
        /// </summary>
        private bool startCollect;
        /// <summary>
        /// Expected length of the incoming packet: the length byte at index 1 plus four, for the
        /// address, length, command and checksum bytes.
        /// </summary>
        private int packetSize;
        /// <summary>
        /// Command byte from index 2 of the incoming packet; OperationRegistration() reads this
        /// field, not the local of the same name in DecodeRequest().
        /// </summary>
        private int commandCode;
        /// <summary>
        /// Offset at which a complete packet is copied out of originalPacket; every path in this
        /// class sets it to 0.
        /// </summary>
        private int packetStartIndex;
        private int packetFinishIndex;
        /// <summary>
        /// Poll timer. It is a Windows Forms timer, so its ticks run on the UI thread, as do the
        /// Application.DoEvents() calls made while waiting.
        /// </summary>
        private Timer _scanPacket;
        /// <summary>
        /// Second timer; StartWorking(string, ...) gives it the poll interval and StopWorking()
        /// stops and disposes it.
        /// </summary>
        private Timer _checkScan;
        /// <summary>
        /// Time the last Scan packet was written. The one-second read windows and the two-second
        /// reset in ScanPacketTick() are measured from it.
        /// </summary>
        private DateTime _lastScan;
        /// <summary>
        /// Set once a full packet has been copied out; it blocks further polls until ResetParms()
        /// clears it.
        /// </summary>
        private bool dataCollected;
        /// <summary>
        /// Outgoing packet built by CreatePacket() and written by SendMessage().
        /// </summary>
        private List<byte> dataPacket;
        /// <summary>
        /// Copied from Clients in StartWorking(string, ...) and indexed by ECRCurrentIndex, like
        /// _op.
        /// </summary>
        private List<Client> ECR; //Список экранов, считанных из БД.
        private int ECREnumCount; //Количество экранов.
        /// <summary>
        /// Advanced before each poll, so with two or more clients the first poll after start goes
        /// to index 1.
        /// </summary>
        private int ECRCurrentIndex; //Индекс текущего экрана.//
        /// <summary>
        /// Placeholder for the second packet byte; CreatePacket() overwrites it with the data
        /// length.
        /// </summary>
        private const byte STX = 0x00;
        private byte factorySign;
        private string ECRSerial;
        /// <summary>
        /// Used as a number of milliseconds for the port read and write timeouts, which makes them
        /// ten seconds.
        /// </summary>
        private const long ms = 10000;
        /// <summary>
        /// Server encoding taken from GlobalData.EncodingDictionary. FromBCD() decodes item codes
        /// with it and PackItemData() encodes item names with it.
        /// </summary>
        private Encoding defString;

        private string _logFileName;

        /// <summary>
        /// Operation being worked on by OperationRegistration(); TryGetValue on ECRLastOperation
        /// overwrites it.
        /// </summary>
        WarehouseProOperation Operation;
        /// <summary>
        /// One open sale or refund per client, kept across packets. A close removes it when it
        /// saves the operation or finds it empty.
        /// </summary>
        Dictionary<Client, WarehouseProOperation> ECRLastOperation;

        /// <summary>
        /// Receipt record for each client position, sized to Clients.Count. Because this is an
        /// array of structs, _op[i].field = value writes into the stored element itself.
        /// </summary>
        OperationProperties[] _op;

        bool _annulment;

        /// <summary>
        /// Incoming packet bytes that the decoders index into. SendMessage() clears this list, so
        /// every field must be read before a reply is sent.
        /// </summary>
        private List<byte> bufferDataByte;
        private RequestStruct _decodedRequest;
        private AnswerStruct _decodedAnswer;
        /// <summary>
        /// Item found by the last lookup request. A later RegisterEvent packet books this item's
        /// ID, so a lookup must come before each event.
        /// </summary>
        private ItemStruct _item;

        #endregion

        #region Packets

        /// <summary>
        /// Selects which struct the logging RegisterEvent overload prints.
        /// </summary>
        private enum PacketType
        {
            Request = 0x00,
            Answer = 0x01
        }

        /// <summary>
        /// определяет, какую команду содержит пакет, полученный от Весового Контроллера ККТ
        /// </summary>
        enum OperationCode : byte
        {
            /// <summary>
            /// These values are compared with the command byte at index 2 of a received packet; the
            /// reply uses the same code.
            /// </summary>
            Scan = 0x18, //Опрос.
            GetItemByCodeRequest = 0x08, //Запрос о товаре по коду товара
            GetItemByBarcodeRequest = 0x09, //Запрос о товаре по штрих-коду товара
            RegisterEvent = 0x1E, //Регистрация события
            CloseReceipt = 0x21, //Закрытие чека
            NoOperation = 0x00, //Операция неопределена
        }

        /// <summary>
        /// структура, содержащая ответ на пришедше запрос
        /// </summary>
        public struct AnswerStruct
        {
            /// <summary>
            /// Filled field by field by GetErrorCode(), GetItemInfo(), GetCardInfo(), GetDateTime()
            /// and GetPacketHeader(), and printed by the logging RegisterEvent overload.
            /// </summary>
            public byte PacketStart;
            public List<byte> ECRLogicNumber;
            public byte CommandCode;
            public byte ErrorCode;
            public byte[] ItemName;
            public double ItemPrice;
            public int ItemSection;
            public int ItemVAT;
            public int ItemMeasure;
            public double ItemStock;
            public double CardDiscountValue;
            public string ServerDate;
            public string ServerTime;
            public byte PacketFinish;
            public long CRC;
        }
        /// <summary>
        /// структура, содержащая запрос, пришедший от Весового контроллера
        /// </summary>
        public struct RequestStruct
        {
            /// <summary>
            /// DecodeRequest() fills only the fields each command needs; the others keep their
            /// default values.
            /// </summary>
            public byte PacketStart;
            public byte CommandCode;
            public byte RequestId;
            public byte RertriesCount;
            public bool FirstPosition;
            public String ItemCode;
            public double Multiplier;
            public double FreeSum;
            public long Section;
            public bool BySum;
            public byte CardType;
            public string CardId;
            public byte PaymentType;
            public double PaymentSum;
            public long ReceiptNumber;
            public byte PacketFinish;
            public long CRC;
            //Custom
            public string OperationName;
            public string Barcode;
            public bool IsRefund;
        }
        /// <summary>
        /// определяет код ошибки, который возникает при выполнении команды
        /// </summary>
        public enum ErrorCodes
        {
            /// <summary>
            /// In an item reply that fails, this code is sent as the only data byte. SaleRestricted
            /// left in _item also selects the 17-byte close-receipt reply.
            /// </summary>
            NoError = 0x00,
            /// <summary>
            /// искомый товар не найден
            /// </summary>
            ItemInfoAbsent = 0x02,
            /// <summary>
            /// нет достаточного количества товара на складе
            /// </summary>
            NotEnoughQtty = 0x03,
            /// <summary>
            /// невозможно провести продажу товара
            /// </summary>
            SaleRestricted = 0x01,
            ReceiptInvalid = 0x04

        }


        #endregion


        #region Private Properties

        /// <summary>
        /// Uses the Arabic positional mapper when the server encoding's BodyName is utf-8 or
        /// windows-1256, and the encoding itself for any other encoding.
        /// </summary>
        private byte[] GetEncodedString(string text)
        {
            switch (defString.BodyName)
            {
                case "utf-8":
                case "windows-1256":
                    return arabic.GetBytes(text);
                default:
                    return defString.GetBytes(text);
            }
        }

        /// <summary>
        /// Переводит значение в двоичное Двоично-десятичный код (BCD) формат
        /// </summary>
        /// <param name="value">Значение для перевода</param>
        /// <param name="power">Кол-во символов после запятой</param>
        /// <param name="qbytes">Кол-во байт в коде</param>
        /// <returns>Код в BCD формате</returns>
        private byte[] ToBCDFormatA(double value, short power, short qbytes)
        {
            // Writes the scaled integer as plain binary with the least significant byte first: the
            // value is formatted as qbytes*2 hex digits and pairs are read from the right.
            // Example: 300 with power 0 and qbytes 2 gives 012C, so the bytes are 0x2C, 0x01. The
            // cast drops any fraction beyond power places instead of rounding it.
            byte[] packetBuffer = new byte[qbytes];
            string format = "{0:X" + (qbytes * 2).ToString() + "}";
            string strValue = string.Format(format, (long)(value * Math.Pow(10, power)));
            for (int i = 0; i < qbytes; i++)//переписываем значение в байты посимвольно
            {
                packetBuffer[i] = Convert.ToByte(strValue.Substring((qbytes - i - 1) * 2, 2), 16);
                //*2, т.к. в одном байте два символа
            }
            return packetBuffer;
        }

        /// <summary>
        /// Same as the three-argument overload with power 0, so only the integer part is written.
        /// </summary>
        private byte[] ToBCDFormatA(double value, short qbytes)
        {
            return ToBCDFormatA(value, 0, qbytes);
        }

        /// <summary>
        /// Возвращает числовое значение из двоично-десятичного кода (BCD)
        /// </summary>
        /// <param name="data">BCD код</param>
        /// <returns>Числовое значение</returns>
        private static long FromBCDFormatA(IEnumerable<byte> data)
        {
            // Inverse of ToBCDFormatA(). Each byte's two hex digits are put in front of the string
            // built so far, which makes the last byte the most significant. Example: 0x2C, 0x01
            // builds 012C, which parses to 300.
            IEnumerator<byte> enumerator = data.GetEnumerator();
            string s = "";
            while (enumerator.MoveNext())
            {
                s = string.Format("{0:X2}", enumerator.Current) + s;
            }
            return Convert.ToInt64(s.Trim(), 16);
        }

        /// <summary>
        /// Преобразует число в формат BCD
        /// </summary>
        /// <param name="value">Число для преобразования</param>
        /// <param name="power">Количество символов после разделительной точки</param>
        /// <param name="qbytes">Размерность двоичного кода</param>
        /// <returns>Двоично-десятичный код</returns>
        private byte[] ToBCD(double value, short qbytes)
        {
            // Whole-number form of the overload below.
            return ToBCD(value, 0, qbytes);
        }
        private byte[] ToBCD(double value, short power, short qbytes)
        {
            // Same hex formatting as ToBCDFormatA(), but pairs are read from the left, so the most
            // significant byte comes first: 300 in two bytes is 0x01, 0x2C. The cast truncates any
            // fraction beyond power places.
            byte[] packetBuffer = new byte[qbytes];
            string format = "{0:X" + (qbytes * 2).ToString() + "}";
            string strValue = string.Format(format, (long)(value * Math.Pow(10, power)));
            for (int i = 0; i < qbytes; i++)
            {
                packetBuffer[i] = Convert.ToByte(strValue.Substring(i * 2, 2), 16);
            }
            return packetBuffer;
        }

        private byte[] ToBinary(double value, short power, short qbytes)
        {
            // Big-endian binary like ToBCD(), but the value is rounded before the cast. A price of
            // 12.34 scaled by 100 therefore gives 1234 even when the double product lies just
            // below it, and 1234 in four bytes is 0x00, 0x00, 0x04, 0xD2.
            byte[] packetBuffer = new byte[qbytes];
            string format = "{0:X" + (qbytes * 2).ToString() + "}";
            string strValue = string.Format(format, (long)Math.Round(value * Math.Pow(10, power)));
            for (int i = 0; i < qbytes; i++)
            {
                packetBuffer[i] = Convert.ToByte(strValue.Substring(i * 2, 2), 16);
            }
            return packetBuffer;
        }

        private byte[] ToBCDX(double value, short power, short qbytes)
        {
            // Packed BCD: the value is written in decimal with at least qbytes*2 digits, and each
            // pair of decimal digits is parsed as one hex byte. Example: 1234 in two bytes gives
            // 0x12, 0x34, and CreatePacket() uses one byte to turn client serial 12 into address
            // 0x12. Only the first qbytes*2 characters are read, so a longer number keeps its
            // leading digits.
            byte[] packetBuffer = new byte[qbytes];
            string format = "";
            format = format.PadLeft(qbytes * 2, '0');
            string strValue = ((long)(value * Math.Pow(10, power))).ToString(format);
            for (int i = 0; i < qbytes; i++)
            {
                packetBuffer[i] = Convert.ToByte(strValue.Substring(i * 2, 2), 16);
            }
            return packetBuffer;
        }

        /// <summary>
        /// Unpacked BCD with one decimal digit per byte: each digit gets a 0 in front and the last
        /// qbytes*2 characters are kept. Example: 1234 in four bytes is 00001234, which expands to
        /// 0000000001020304 and is cut to 01020304, giving 0x01, 0x02, 0x03, 0x04.
        /// </summary>
        private byte[] ToBCDXDoubles(double value, short power, short qbytes)
        {
            byte[] packetBuffer = new byte[qbytes];
            string format = "";
            format = format.PadLeft(qbytes * 2, '0');
            string strValue = ((long)(value * Math.Pow(10, power))).ToString(format);
            string temp = "";
            for (int i = 0; i < strValue.Length; i++)
            {
                temp += "0" + strValue.Substring(i, 1);
            }
            temp = temp.Substring(temp.Length - (qbytes * 2));
            for (int i = 0; i < qbytes; i++)
            {
                packetBuffer[i] = Convert.ToByte(temp.Substring(i * 2, 2), 16);
            }
            return packetBuffer;
        }
        private string GetDigits(string argString)
        {
            // Keeps only the ASCII digits, so AB-12x3 becomes 123. A string with no digits gives
            // 0, so later numeric parsing never receives an empty string.
            string result = "";
            for (int i = 0; i < argString.Length; i++)
            {
                if (argString[i] >= '0' && argString[i] <= '9')
                {
                    result += argString[i];
                }
            }
            if (result == "") result = "0";
            return result;
        }

        private string GetDigits(string argString, int length, bool fromRightSide)
        {
            // Fixes the digit string to length. When fromRightSide is true the rightmost digits
            // are kept and zeros are added on the left; otherwise the leftmost digits are kept and
            // zeros go on the right. Example: 123456789 with length 7 from the right loses its two
            // leading digits and becomes 3456789, and 42 becomes 0000042.
            argString = GetDigits(argString);
            if (argString.Length > length)
            {
                int trancatedLength = argString.Length - length;
                argString = argString.Remove(fromRightSide ? 0 : length, trancatedLength);
            }
            else if (argString.Length < length)
            {
                argString = fromRightSide ? argString.PadLeft(length, '0') : argString.PadRight(length, '0');
            }
            return argString;
        }

        private string GetString(string argString, int length, bool fromRightSide)
        {
            // Same cut-or-pad rule as the digit overload, but for any text and padded with spaces.
            // PopulateItem() calls it with fromRightSide false, which keeps the first 16
            // characters of a name and pads on the right.
            if (argString.Length > length)
            {
                int trancatedLength = argString.Length - length;
                argString = argString.Remove(fromRightSide ? 0 : length, trancatedLength);
            }
            else if (argString.Length < length)
            {
                argString = fromRightSide ? argString.PadLeft(length, ' ') : argString.PadRight(length, ' ');
            }
            return argString;
        }

        /// <summary>
        /// Преобразует двоичный код в число
        /// </summary>
        /// <param name="data">Двоичный код</param>
        /// <returns>Число</returns>
        private long FromBinary(IEnumerable<byte> data)
        {
            // Big-endian inverse of ToBinary(). The hex digits of each byte are appended in order
            // behind a leading 0, so an empty input parses as zero. Example: 0x00, 0x00, 0x03,
            // 0xE8 gives 0000003E8, which is 1000. A parse failure is logged with the raw data and
            // the method returns 0.
            string s = "0";
            try
            {
                IEnumerator<byte> enumerator = data.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    s += string.Format("{0:X2}", enumerator.Current);
                }
                return Convert.ToInt64(s.Trim(), 16);
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, "FromBinary:" + s + " data:" + Encoding.ASCII.GetString(data.ToArray()));
            }
            return 0;
        }

        private long FromBCD(IEnumerable<byte> data)
        {
            // Treats the bytes as text rather than BCD: they are decoded with the server encoding,
            // trimmed, stripped to digits and parsed as a decimal number. Example: the 13
            // characters 0000000012345 give 12345, and text with no digits gives 0 through
            // GetDigits(). Failures are logged and return 0.
            string s = "";
            try
            {
                IEnumerator<byte> enumerator = data.GetEnumerator();
                List<byte> bytes = new List<byte>();
                while (enumerator.MoveNext())
                {
                    if (enumerator.Current != null)
                        bytes.Add((byte)enumerator.Current);
                }
                s = defString.GetString(bytes.ToArray());
                return Convert.ToInt64(GetDigits(s.Trim()), 10);
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, "FromBCD" + s + " data:" + Encoding.ASCII.GetString(data.ToArray()));
            }
            return 0;
        }

        private byte CRC(byte[] sequence)
        {
            // The checksum is 0xFF minus the sum of all bytes, kept to its low byte. Example:
            // address 0x12, length 0x00 and command 0x18 sum to 0x2A, and 0xFF - 0x2A gives 0xD5.
            // When the sum exceeds 0xFF the difference is negative, but its low byte still gives
            // the value modulo 256: a sum of 300 gives -45, which is the byte 0xD3.
            long sum = 0;
            for (int a = 0; a < sequence.Length; a++)
            {
                sum += sequence[a];
            }
            sum = 0xff - sum;
            byte[] b = BitConverter.GetBytes(sum);
            if (b.Length > 2)
            {
                byte[] b2 = new byte[2];
                b2[0] = b[0];
                b2[1] = b[1];
                b = b2;
            }
            else if (b.Length < 2)
            {
                byte[] b2 = new byte[2];
                b2[0] = b[0];
                b = b2;
            }

            return b[0];
        }

        private void CreatePacket(byte cmd)
        {
            // Packet with no data bytes, as used for Scan. The result is four bytes: address, 0,
            // command and checksum.
            CreatePacket(cmd, new byte[] { });
        }

        private void CreatePacket(byte cmd, byte[] data)
        {
            // Builds the address, length, command, data and checksum into dataPacket. The length
            // byte is written after the data is added, when Count - 3 equals data.Length. A
            // 25-byte data block therefore gives a length byte of 25 and a 29-byte packet, the
            // same +4 rule GetECRRequest() uses to size incoming packets. The checksum covers
            // every byte before it, including the length.
            dataPacket = new List<byte>();
            // The client serial is parsed as an integer and packed as one BCD byte. A serial that
            // is not a number makes Convert.ToInt32 throw, and the exception handlers of the
            // calling methods log it.
            dataPacket.Add(ToBCDX(Convert.ToInt32(ECRSerial), 0, 1)[0]);
            dataPacket.Add(STX);

            dataPacket.Add(cmd);
            if (data.Length > 0) dataPacket.AddRange(data);
            dataPacket[1] = (byte)(dataPacket.Count - 3);
            dataPacket.Add(CRC(dataPacket.ToArray()));

        }



        private RequestStruct emptyStruct;

        private void PopulateItem(string code)
        {
            // Sets _item from the goods nomenclature for a code taken from a lookup request, or
            // sets it to an error item. A null code gives ReceiptInvalid. A code of 0 or 1, or one
            // found neither as a barcode nor as a code, gives ItemInfoAbsent. Both error items
            // carry a blank 15-character name, a blank 13-character barcode and a zero price.
            bool matched = false;
            Logger.RegisterMessage(this, "PopulateItem:" + code);
            if (code == null)
            {
                _item = new ItemStruct
                {
                    ErrorCode = ErrorCodes.ReceiptInvalid,
                    Name = "".PadLeft(15, ' '),
                    Code = "0",
                    Barcode = "".PadLeft(13, ' '),
                    PLU = 0,
                    Price = 0,
                    VAT = 0,
                };
                return;
            }
            // Find by code
            code = Convert.ToDecimal(code).ToString();
            // -1 selects a sale by section. The good whose code equals the request's Section is
            // used when it exists. Otherwise the good found by the number 1 is used, and its VAT
            // group is first set to the group found for that Section number, or to group 1 when
            // there is none. Goods are reloaded after each update so that Good reflects the
            // changed row.
            if (code == "-1")
            {
                if (GlobalData.WHPro.goods.Find(_decodedRequest.Section.ToString()) != INomenclature.SearchResultsType.Found)
                {
                    GlobalData.WHPro.goods.Find((long)1);
                    if (GlobalData.WHPro.vatgroups.Find(_decodedRequest.Section) == INomenclature.SearchResultsType.Found)
                    {
                        if (GlobalData.WHPro.vatgroups.VATGroup.ID != GlobalData.WHPro.goods.Good.VATGroupID)
                        {
                            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET TaxGroup = ? WHERE ID = ?", new object[] { GlobalData.WHPro.vatgroups.VATGroup.ID, GlobalData.WHPro.goods.Good.ID });
                            GlobalData.WHPro.LoadGoods();
                            GlobalData.WHPro.goods.Find((long)1);
                        }
                    }
                    else
                    {
                        if (GlobalData.WHPro.goods.Good.VATGroupID != 1)
                        {
                            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET TaxGroup = 1 WHERE ID = ?", new object[] { GlobalData.WHPro.goods.Good.ID });
                            GlobalData.WHPro.LoadGoods();
                            GlobalData.WHPro.goods.Find((long)1);
                        }
                    }

                }
            }
            else
            {

                code = GetDigits(code);
                // Codes 0 and 1 skip the search and end as ItemInfoAbsent. Barcodes are tried
                // before codes, and on a miss the goods list is reloaded once and both searches
                // are repeated, so goods added after the last load can still be found.
                if (Convert.ToInt64(code) > 1)
                {
                    if (GlobalData.WHPro.goods.FindByBarcode(code))
                    {
                        matched = true;
                    }
                    else if (GlobalData.WHPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
                    {
                        matched = true;
                    }
                    else
                    {
                        GlobalData.WHPro.LoadGoods();
                        if (GlobalData.WHPro.goods.FindByBarcode(code))
                        {
                            matched = true;
                        }
                        else if (GlobalData.WHPro.goods.Find(code) == INomenclature.SearchResultsType.Found)
                        {
                            matched = true;
                        }
                    }
                }
                if (!matched)
                {
                    _item = new ItemStruct
                    {
                        ErrorCode = ErrorCodes.ItemInfoAbsent,
                        Name = "".PadLeft(15, ' '),
                        Code = "0",
                        Barcode = "".PadLeft(13, ' '),
                        PLU = 0,
                        Price = 0,
                        VAT = 0,
                    };
                    Logger.RegisterMessage(this, "PopulateItem: Not Found " + code + "/" + _item.ErrorCode);
                    return;
                }
            }
            GlobalData.WHPro.objects.Find(ECR[ECRCurrentIndex].Object);
            GlobalData.WHPro.partners.Find(ECR[ECRCurrentIndex].Partner);
            // The fields are cut to the sizes the reply uses: the code to its last 7 digits (also
            // used as PLU), the barcode to 13 digits and the name to its first 16 characters. The
            // barcode check for w ignores case, Stock is fixed at 1, and Section and VAT both come
            // from the VAT group ID.
            _item = new ItemStruct
            {
                PLU = Convert.ToInt32(GetDigits(GlobalData.WHPro.goods.Good.Code, 7, true)),
                Barcode = GetDigits(GlobalData.WHPro.goods.Good.BarCode1, 13, true),
                Name = GetString(GlobalData.WHPro.goods.Good.Name, 16, false),
                Price = GlobalData.WHPro.goods.Good.PriceOut,
                Stock = 1,
                Section = (byte)Math.Abs(GlobalData.WHPro.goods.Good.VATGroupID),
                Group = (byte)Math.Abs(GlobalData.WHPro.goods.Good.GroupID),
                Measure = (GlobalData.WHPro.goods.Good.BarCode1.ToLower().Contains("w")) ? (byte)0x01 : (byte)0x00, //штучный 0 весовой 1 -> то есть qtty должно иметь два десятичных после запятой для весового
                VAT = (byte)GlobalData.WHPro.goods.Good.VATGroupID,
                Discount = 0,
                Code = GetDigits(GlobalData.WHPro.goods.Good.Code, 7, true),
                ErrorCode = ErrorCodes.NoError,
                ID = GlobalData.WHPro.goods.Good.ID,
            };
            Logger.RegisterMessage(this, "PopulateItem: Found " + code + "/" + _item.ID + "/" + _item.Price.ToString("0.00"));
        }

        private List<byte> PackItemData()
        {
            // Builds the data block of an item reply. On success it holds a 4-byte big-endian
            // price scaled by DecimalPlaces, the 16-character name in the server encoding, the VAT
            // byte and then the request's multiplier scaled by 10^4 in 4 bytes. On failure it
            // holds only the error code byte. Example: price 12.5 with 2 decimal places gives 1250
            // as 0x00, 0x00, 0x04, 0xE2, and a multiplier of 1.0 gives 10000 as 0x00, 0x00, 0x27,
            // 0x10.
            List<byte> items = new List<byte>();
            if (_item.ErrorCode == ErrorCodes.NoError)
            {
                items.AddRange(ToBinary(_item.Price, (short)DecimalPlaces, 4)); // Стоимость товара (ТС*10DecimalPlaces)
                items.AddRange(defString.GetBytes(_item.Name)); // Название товара
                items.Add(_item.VAT); //Вид НДС (Бит 0, Б0.Акциз Б1.Торг.облож.) 
                items.AddRange(ToBinary(_decodedRequest.Multiplier, 4, 4)); //Количество товара в упаковке (Q100)
            }
            else
            {
                items.Add((byte)_item.ErrorCode);
            }

            return items;
        }

        #endregion

        #region Public Methods

        public override void StartWorking()
        {
            // The order of steps matters. The nomenclature is initialised first, and a null result
            // stops start-up before any port is created. originalPacket is created before
            // ResetParms() because that method clears it, and the port and timers must exist
            // before the overload configures them. The port name is COM followed by PortNumber, so
            // 3 gives COM3.
            base.StartWorking();

            GlobalData.WHProInit(true);
            if (GlobalData.WHPro == null) return;
            _port = new SerialPort();
            _scanPacket = new Timer();
            _checkScan = new Timer();
            ECR = new List<Client>();
            defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary[this.ServerEncoding]);
            ECRLastOperation = new Dictionary<Client, WarehouseProOperation>();
            // One receipt record per configured client, in the same order in which the overload
            // copies Clients into ECR.
            _op = new OperationProperties[Clients.Count];
            originalPacket = new List<byte>();
            ResetParms();
            StartWorking("COM" + PortNumber.ToString(), BaudRate, Parity, DataBits, StopBit, RequestInterval);
        }



        /// <summary>
        /// Метод создает поточную обработку опроса весового контроллера ККТ
        /// </summary>
        /// <param name="portName"> имя порта</param>
        /// <param name="baudRate">скорость обмена (значение по умолчанию для "Касби-02МФ-ECR-Online": 19200)</param>
        /// <param name="parity">контроль четности (значение по умолчанию: NoParity)</param>
        /// <param name="dataBits">информационный размер байтового пакета (значение по умолчанию: 8бит)</param>
        /// <param name="stopBits">конец передачи пакета (значение по умолчанию: 1 бит)</param>
        /// <param name="requestInterval">периодичность отправки запроса для получения данных (значение по умолчанию: 30 миллисекунд)</param>
        public void StartWorking(string portName, int baudRate, Parity parity, int dataBits, StopBits stopBits, int requestInterval)
        {
            GC.Collect(); // когда добавляем в список экраны, по идее нужно очистить всю память.
            try
            {
                // The port is configured and opened only when the server is not yet started. The
                // Tick handler is attached inside this block, so a call made while Started is true
                // does not attach it again.
                if (!Started)
                {
                    dataPacket = new List<byte>();
                    emptyStruct = new RequestStruct();
                    _port.PortName = portName;
                    _port.BaudRate = baudRate;
                    _port.Parity = parity;
                    _port.DataBits = dataBits;
                    _port.StopBits = stopBits;
                    // Code page 866 sets the port's text encoding only. Packets are written as
                    // byte arrays, which this setting does not change.
                    _port.Encoding = System.Text.Encoding.GetEncoding(866);
                    // ms is 10000, which gives ten-second read and write timeouts.
                    _port.ReadTimeout = (int)ms;
                    _port.WriteTimeout = (int)ms;
                    _scanPacket.Interval = requestInterval;
                    _scanPacket.Tick += new EventHandler(ScanPacketTick);
                    _checkScan.Interval = requestInterval;
                    // Copies the client list so the poll order is fixed for this run; ECREnumCount
                    // caches its size for the wrap-around in ScanPacketTick().
                    foreach (Client client in Clients)
                    {
                        ECR.Add(client);
                    }

                    ECREnumCount = ECR.Count;
                    _port.Open(); //Открываем порт.
                    _scanPacket.Start(); //Запускаем таймер.
                    Started = true;
                    Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
                // Started is set even on failure. StopWorking(), called below when the port is not
                // open, only acts while Started is true, so this lets it tear down the timers and
                // the port.
                Started = true;
            }
            // A port that failed to open is reported with a localized message, and the server is
            // stopped.
            if (!_port.IsOpen)
            {
                MessageBox.Show(String.Format(GlobalData.TranslateManager.Localize("Port {0} is busy or not exists!"), _port.PortName));
                StopWorking();
            }
        }
        private void _checkScan_Tick(object sender, EventArgs e)
        {
            // When more than 500 ms have passed since the last Scan write, the poll timer is
            // replaced. The old timer is stopped, unhooked and disposed, the parse state is reset,
            // and a new timer with RequestInterval is started. If the teardown throws, a new timer
            // is still created so that polling resumes.
            long diff = DateTime.Now.Ticks - _lastScan.Ticks;

            if (diff > 500 * TimeSpan.TicksPerMillisecond)
            {
                try
                {
                    _scanPacket.Stop();
                    _scanPacket.Tick -= new EventHandler(ScanPacketTick);
                    _scanPacket.Dispose();
                    _scanPacket = null;

                    GC.Collect();

                    ResetParms();
                    _scanPacket = new Timer();
                    _scanPacket.Interval = RequestInterval;
                    _scanPacket.Tick += new EventHandler(ScanPacketTick);
                    _scanPacket.Start();
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage(this, "Restarted scanPacket");
                    ResetParms();
                    _scanPacket = new Timer();
                    _scanPacket.Interval = RequestInterval;
                    _scanPacket.Tick += new EventHandler(ScanPacketTick);
                    _scanPacket.Start();
                }
            }
        }

        private void PortErrorReceived(object sender, SerialErrorReceivedEventArgs e)
        {
            // Logs the serial error type only; no state is reset.
            Logger.RegisterMessage(this, "PortErrorReceived:" + e.EventType.ToString());
        }

        public override void StopWorking()
        {
            // Does nothing unless Started. Otherwise it stops both timers, empties and closes the
            // port, drops the client list, the open operations and the outgoing packet, calls the
            // base StopWorking() and sets the state to NoDeviceFound. Operations still open in
            // ECRLastOperation are dropped without being saved.
            try
            {
                if (Started)
                {
                    _scanPacket.Stop(); //Останавливаем таймер.
                    _checkScan.Stop(); //Останавливаем таймер.
                    if (_port.IsOpen) //Если порт открыт,
                    {
                        _port.DiscardInBuffer(); //Очищаем входной буфер.
                        _port.DiscardOutBuffer(); //ОЧищаем выходной буфер.
                        _port.DiscardInBuffer(); //Очищаем входной буфер.
                        _port.Close(); //Закрываем порт.
                    }
                    _port = null;
                    _scanPacket.Dispose();
                    _checkScan.Dispose();

                    ECR.Clear(); //Очищаем список экранов.
                    Started = false;
                    _port = null;
                    _scanPacket = null;
                    _checkScan = null;
                    ECR = null;
                    ECRLastOperation = null;
                    dataPacket = null;
                    GC.Collect();
                    base.StopWorking();
                    Logger.RegisterMessage(this, "Stopped");
                    ServerActiveState = ServerActiveState.NoDeviceFound;
                }
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            GC.Collect();
        }

        #endregion

        #region Public Methods
        public override void Init()
        {
            base.Init();
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Метод создает опрос весового контроллера ККТ и формирует пакет, что отправляется  
        /// при активном состоянии есть возможность получить ответ на пришедши запрос.
        /// обработка ошибок осуществляется с помощью класса Exception.
        /// </summary>
        private void ScanPacketTick(object sender, EventArgs e)
        {
            // If more than two seconds have passed since the last Scan, the previous exchange is
            // treated as stuck or unanswered. ResetParms() then clears any partial packet and sets
            // _canSend again before the guard below is checked.
            long diff = DateTime.Now.Ticks - _lastScan.Ticks;
            if (diff > 2000 * TimeSpan.TicksPerMillisecond) ResetParms();
            // A poll is skipped while a packet is being assembled or processed, or while _canSend
            // is false after a write. A Scan that got no answer leaves _canSend false, so no
            // client is polled until the two-second reset. The same guard makes a tick that fires
            // during the Application.DoEvents() calls in GetECRRequest() return at once.
            if (startCollect || dataCollected || !_canSend)
            {
                return;
            }
            try
            {
                if (ECREnumCount == 0)
                {
                    return;
                }
                // The index advances before use and wraps to 0: with three clients the polls go to
                // 1, 2, 0, 1 and so on.
                ECRCurrentIndex = ECRCurrentIndex + 1;
                if (ECRCurrentIndex >= ECREnumCount)
                {
                    ECRCurrentIndex = 0;
                }
                // CreatePacket() reads ECRSerial, so it must hold this client's serial before the
                // packet is built.
                ECRSerial = ECR[ECRCurrentIndex].ECRSerialNumber;
                CreatePacket((byte)OperationCode.Scan);
                SendMessage();
                // Taken after the write; GetECRRequest() measures its one-second wait from this
                // time.
                _lastScan = DateTime.Now;
                GetECRRequest();
            }
            catch (Exception ex)
            {
                // Any failure, such as a serial that is not a number, is logged and the parse
                // state cleared so the next tick can poll.
                Logger.RegisterMessage(this, "ScanPacketTick" + ex.Message);
                ResetParms();
            }

            try
            {
                Application.DoEvents();
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
        }


        /// <summary>
        /// Метод отвечает за формирование запроса весового контроллера ККТ и получение 
        /// соответствующей информации.
        /// </summary>
        private void GetECRRequest()
        {
            try
            {
                // Waits, pumping messages every 10 ms, until at least five bytes are waiting or
                // one second has passed since the Scan was written.
                while ((_port != null) && (_port.BytesToRead<5) && (((DateTime.Now.Ticks - _lastScan.Ticks) < (1000 * TimeSpan.TicksPerMillisecond))))
                {
                    System.Threading.Thread.Sleep(10);
                    Application.DoEvents();
                }
                if (_port != null)
                {
                    int s = _port.BytesToRead;
                    // No bytes means no answer. Returning here leaves _canSend false, which holds
                    // polling until the two-second reset.
                    if (s == 0) return;
                    byte[] data = new byte[s];
                    int r = _port.Read(data, 0, data.Length);
                    string t = "";
                    originalPacket.AddRange(data);
                    if (!startCollect)
                    {
                        startCollect = true;
                        packetStartIndex = 0;
                    }

                    if (startCollect)
                    {
                        // The length byte at index 1 plus four gives the full packet size, and
                        // index 2 holds the command. A complete Scan coming back means the client
                        // has nothing to send, so the state is cleared for the next poll.
                        if (originalPacket.Count > 2) packetSize = ((originalPacket[1]) + 4);
                        if (originalPacket.Count > 3) commandCode = originalPacket[2];
                        if ((originalPacket.Count >= packetSize) && (commandCode == (int)OperationCode.Scan))
                        {
                            ResetParms();
                            return;
                        }
                        // Keeps reading until packetSize bytes have arrived or the one-second
                        // window from the Scan ends. A packet that is still short after that
                        // leaves startCollect set, and the two-second reset discards it.
                        while ((_port != null) && (originalPacket.Count < packetSize) && (((DateTime.Now.Ticks - _lastScan.Ticks) < (1000 * TimeSpan.TicksPerMillisecond))))
                        {
                            s = _port.BytesToRead;
                            data = new byte[s];
                            r = _port.Read(data, 0, data.Length);
                            originalPacket.AddRange(data);
                            System.Threading.Thread.Sleep(10);
                            Application.DoEvents();
                        }

                        if ((originalPacket.Count >= packetSize) && (packetSize > 0))
                        {
                            // Only the first packetSize bytes are copied, into bufferData as
                            // characters and into bufferDataByte as bytes. Any bytes after the
                            // packet are dropped by the ResetParms() call at the end.
                            for (int i = packetStartIndex; i < packetSize; i++)
                            {
                                bufferData += (char)originalPacket[i];
                                bufferDataByte.Add(originalPacket[i]);
                            }
                            dataCollected = true;
                            // startCollect is cleared before DecodeRequest() because the reply is
                            // sent through SendMessage(), which spins while startCollect is true.
                            startCollect = false;
                            if (bufferDataByte.Count == 0)
                            {
                                ResetParms();
                            }
                            else
                            {
                                DecodeRequest(bufferData);
                            }
                        }
                    }
                }
                // After a packet is handled, ResetParms() clears the buffers and sets _canSend
                // again, undoing the false left by the reply's SendMessage(), so the next tick can
                // poll at once.
                if (!dataCollected) return;
                receivedData = new char[bufferData.Length];
                receivedData = bufferData.ToCharArray();
                ResetParms();
            }
            catch (Exception ex)
            {
                // Any exception is logged here without a reset, including GetRange reading past
                // the end of a short packet in DecodeRequest(); the two-second reset in
                // ScanPacketTick() then restores polling.
                Logger.RegisterMessage(this, ex);
            }
        }


        #region Packet Creation

        private void DecodeRequest(string encodedstring)
        {
            // Dispatches on the command byte held in the commandCode field and answers with the
            // same command code. Offsets are into the whole packet: 0 is the address, 1 the
            // length, 2 the command, and data starts at 3. Each branch reads its fields before
            // calling SendMessage(), which clears bufferDataByte.
            _decodedRequest = new RequestStruct();
            _decodedRequest.CommandCode = (byte)this.commandCode;
            // This local shadows the commandCode field; OperationRegistration() still reads the
            // field's integer value.
            OperationCode commandCode = (OperationCode)(byte)this.commandCode;
            _decodedRequest.CommandCode = (byte)this.commandCode;
            Logger.RegisterMessage(this, commandCode.ToString());
            switch (commandCode)
            {
                // Nothing is sent for these codes, and GetECRRequest() then resets the state.
                case OperationCode.NoOperation:
                    return;
                case OperationCode.Scan:
                    return;
                case OperationCode.GetItemByCodeRequest:
                    // Item lookup: bytes 3 to 15 hold the code as 13 characters of digit text, and
                    // bytes 16 to 19 hold a big-endian quantity in thousandths, so a raw 1500
                    // becomes 1.5. PackItemData() later sends the quantity back scaled by 10^4.
                    _decodedRequest.ItemCode = FromBCD(bufferDataByte.GetRange(3, 13)).ToString();
                    _decodedRequest.Multiplier = FromBinary(bufferDataByte.GetRange(16, 4));
                    _decodedRequest.Multiplier = _decodedRequest.Multiplier / 1000;
                    PopulateItem(_decodedRequest.ItemCode);
                    CreatePacket((byte)OperationCode.GetItemByCodeRequest, PackItemData().ToArray());
                    SendMessage();
                    break;
                case OperationCode.GetItemByBarcodeRequest:
                    // Same layout and handling as the lookup by code. PopulateItem() tries barcode
                    // first and then code for both commands.
                    _decodedRequest.ItemCode = FromBCD(bufferDataByte.GetRange(3, 13)).ToString();
                    _decodedRequest.Multiplier = FromBinary(bufferDataByte.GetRange(16, 4));
                    _decodedRequest.Multiplier = _decodedRequest.Multiplier / 1000;
                    PopulateItem(_decodedRequest.ItemCode);
                    CreatePacket((byte)OperationCode.GetItemByBarcodeRequest, PackItemData().ToArray());
                    SendMessage();
                    break;
                case OperationCode.RegisterEvent:
                    // Sale event: byte 3 is the operation type. It is stored in CommandCode, where
                    // OperationRegistration() switches on it as an ECROperType. Quantity (bytes 5
                    // to 8) is in thousandths. Price (9 to 12), discount (13 to 14) and sum (16 to
                    // 19) are scaled by DecimalPlaces, and byte 15 is the discount flag. With 2
                    // decimal places, price bytes 0x00, 0x00, 0x04, 0xE2 give 12.5.
                    _decodedRequest.CommandCode = (byte)bufferDataByte[3];
                    _item.Section = (byte)bufferDataByte[4];
                    _item.Qtty = (FromBinary(bufferDataByte.GetRange(5, 4)) / 1000d);
                    _item.Price = (FromBinary(bufferDataByte.GetRange(9, 4)) / Math.Pow(10, DecimalPlaces));
                    _item.Discount = (FromBinary(bufferDataByte.GetRange(13, 2)) / Math.Pow(10, DecimalPlaces));
                    _item.DiscountFlag = (int)bufferDataByte[15];
                    _item.Sum = FromBinary(bufferDataByte.GetRange(16, 4)) / Math.Pow(10, DecimalPlaces);
                    _item.Number = (int)bufferDataByte[15];
                    OperationRegistration();
                    // The reply to an event is the single byte 0x00, whatever
                    // OperationRegistration() did.
                    CreatePacket((byte)OperationCode.RegisterEvent, new byte[] { 0x00 });
                    SendMessage();
                    break;
                case OperationCode.CloseReceipt:
                    // Close: byte 14 is the receipt kind, bytes 4 to 5 are a big-endian receipt
                    // number (0x01, 0x2C gives 300), and bytes 16 to 19 are the paid sum scaled by
                    // DecimalPlaces.
                    _decodedRequest.CommandCode = (byte)bufferDataByte[14];
                    _decodedRequest.PaymentSum = FromBinary(bufferDataByte.GetRange(16, 4)) / Math.Pow(10, DecimalPlaces);
                    _decodedRequest.ReceiptNumber = FromBinary(bufferDataByte.GetRange(4, 2));
                    OperationRegistration();
                    // A close with no open operation, or whose save failed, leaves SaleRestricted
                    // in _item and selects the 17-byte reply that starts with 0x01; otherwise the
                    // reply is 0x00.
                    if (_item.ErrorCode == ErrorCodes.SaleRestricted) CreatePacket((byte)OperationCode.CloseReceipt, new byte[] { 0x01, 0x00,0x00,0x00,0x00, 0x00, 0x00,0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 });
                    else CreatePacket((byte)OperationCode.CloseReceipt, new byte[] { 0x00 });
                    SendMessage();
                    break;
                default:
                    {
                        // Unknown commands are echoed with a single 0x00 data byte.
                        CreatePacket((byte)commandCode, new byte[] { 0x00 });
                        SendMessage();
                    }
                    break;
            }
        }
        #endregion

        #region Operations

        private void RegisterEvent(IEnumerable<byte> dataBytes, PacketType packetType)
        {
            // Logging helper: turns each byte into a character and passes the string on, so the
            // other overload can print it as hex.
            string s = "";
            {
                IEnumerator<byte> enumerator = dataBytes.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    byte a = (byte)enumerator.Current;
                    s += (char)a;
                }
            }
            RegisterEvent(s, packetType);
            GC.Collect();
        }

        private void RegisterEvent(IEnumerable<char> dataString, PacketType packetType)
        {
            // Each character is cast back to a byte and printed as two hex digits and a space,
            // forming the dump that heads the log entry. The fields printed below come from
            // _decodedAnswer or _decodedRequest as they stand, not from the dumped bytes.
            string s = "";
            {
                IEnumerator<char> enumerator = dataString.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    char a = (char)enumerator.Current;
                    s += string.Format("{0:x2} ", FromBCDFormatA(new byte[] { (byte)a }));
                }
            }
            string data = "";
            data += string.Format("\r\n{0} {1} \r\n{2}: {3}\r\n", DateTime.Now.ToShortDateString(), DateTime.Now.ToString("HH:mm:ss.ffffff"), packetType, _decodedRequest.OperationName);
            data += string.Format("{0}\r\n", s);
            if (packetType == PacketType.Answer)
            {
                data += string.Format("PacketStart: 0x{0:X}\r\n", _decodedAnswer.PacketStart);
                data += string.Format("CommandCode: {0}\r\n", (char)_decodedAnswer.CommandCode);
                data += string.Format("ErrorCode: {0}\r\n", _decodedAnswer.ErrorCode);
                data += string.Format("ItemName: {0}\r\n", _decodedAnswer.ItemName);
                data += string.Format("ItemPrice: {0}\r\n", _decodedAnswer.ItemPrice);
                data += string.Format("ItemSection: {0}\r\n", _decodedAnswer.ItemSection);
                data += string.Format("ItemVAT: {0}\r\n", _decodedAnswer.ItemVAT);
                data += string.Format("ItemMeasure: {0}\r\n", _decodedAnswer.ItemMeasure);
                data += string.Format("ItemStock: {0}\r\n", _decodedAnswer.ItemStock);
                data += string.Format("CardDiscountValue: {0}\r\n", _decodedAnswer.CardDiscountValue);
                data += string.Format("ServerDate: {0}\r\n", _decodedAnswer.ServerDate);
                data += string.Format("ServerTime: {0}\r\n", _decodedAnswer.ServerTime);
                data += string.Format("PacketFinish: 0x{0:X}\r\n", _decodedAnswer.PacketFinish);
                data += string.Format("CRC: {0}\r\n", _decodedAnswer.CRC);
            }
            else
            {
                data += string.Format("PacketStart: 0x{0:X}\r\n", _decodedRequest.PacketStart);
                data += string.Format("CommandCode: {0}\r\n", (char)_decodedRequest.CommandCode);
                data += string.Format("RequestId: {0}\r\n", _decodedRequest.RequestId);
                data += string.Format("RertriesCount: {0}\r\n", _decodedRequest.RertriesCount);
                data += string.Format("FirstPosition: {0}\r\n", _decodedRequest.FirstPosition);
                data += string.Format("ItemCode: {0}\r\n", _decodedRequest.ItemCode);
                data += string.Format("Multiplier: {0}\r\n", _decodedRequest.Multiplier);

                data += string.Format("FreeSum: {0}\r\n", _decodedRequest.FreeSum);
                data += string.Format("Section: {0}\r\n", _decodedRequest.Section);
                data += string.Format("BySum: {0}\r\n", _decodedRequest.BySum);
                data += string.Format("CardType: {0}\r\n", _decodedRequest.CardType);
                data += string.Format("CardId: {0}\r\n", _decodedRequest.CardId);

                data += string.Format("PaymentType: {0}\r\n", _decodedRequest.PaymentType);
                data += string.Format("PaymentSum: {0}\r\n", _decodedRequest.PaymentSum);
                data += string.Format("ReceiptNumber: {0}\r\n", _decodedRequest.ReceiptNumber);
                data += string.Format("PacketFinish: 0x{0:X}\r\n", _decodedRequest.PacketFinish);
                data += string.Format("CRC: {0:}\r\n", _decodedRequest.CRC);
            }
            Logger.RegisterMessage(this, "RegisterEvent" + data);
        }
        private void OperationRegistration()
        {
            try
            {
                // Books the current packet into the current client's open operation, and returns
                // without doing anything when the client's object or partner is not found. The
                // first event with no open operation opens a refund when the operation type is 2
                // and a sale otherwise. It sets the receipt record's OperType and ReceiptType to
                // 0x22 and 3, or to 0x02 and 1.
                if (GlobalData.WHPro.objects.Find(ECR[ECRCurrentIndex].Object) != INomenclature.SearchResultsType.Found) return;
                if (GlobalData.WHPro.partners.Find(ECR[ECRCurrentIndex].Partner) != INomenclature.SearchResultsType.Found) return;
                // A close never opens an operation. Except for kinds 4 and 5, a close with nothing
                // open ends in the final else below, which marks _item SaleRestricted.
                if (!ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation) && commandCode != (int)OperationCode.CloseReceipt)
                {
                    Logger.RegisterMessage(this, "OpenReceipt");
                    if (_decodedRequest.CommandCode == 2)
                    {
                        Operation = new RefundOperation(GlobalData.WHPro);
                        ((RefundOperation)Operation).Init(GlobalData.WHPro.partners.Partner,GlobalData.WHPro.objects.Object);
                        ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        _op[ECRCurrentIndex].operType = 0x22;
                        _op[ECRCurrentIndex].receiptType = 3;
                    }
                    else
                    {
                        Operation = new SaleOperation(GlobalData.WHPro);
                        ((SaleOperation)Operation).Init(GlobalData.WHPro.partners.Partner, GlobalData.WHPro.objects.Object);
                        ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        _op[ECRCurrentIndex].operType = 0x02;
                        _op[ECRCurrentIndex].receiptType = 1;
                    }
                }

                // Events only. Sale, refund and tare all add the looked-up item by ID with the
                // event's quantity and price, so whether the row counts as a sale or a refund
                // depends on how the operation was opened. The storno types remove the last row
                // when there is one. The discount types pass the discount as a positive value when
                // the flag is 1 and negated otherwise, so 0.5 with flag 0 becomes -0.5.
                if (commandCode != (int)OperationCode.CloseReceipt)
                switch ((ECROperType)_decodedRequest.CommandCode)
                {
                    case ECROperType.Sale:
                        Operation.AddByID(_item.ID, _item.Qtty, _item.Price);
                        ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                        ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        break;
                    case ECROperType.Refund:
                        Operation.AddByID(_item.ID, _item.Qtty, _item.Price);
                        ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                        ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        break;
                    case ECROperType.Tare:
                        Operation.AddByID(_item.ID, _item.Qtty, _item.Price);
                        ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                        ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        break;
                    case ECROperType.StornSale:
                        if (Operation.RowCount > 0)
                        {
                            Operation.DeleteRow(Operation.RowCount - 1);
                            ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        }
                        break;
                    case ECROperType.StornRefund:
                        if (Operation.RowCount > 0)
                        {
                            Operation.DeleteRow(Operation.RowCount - 1);
                            ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        }
                        break;
                    case ECROperType.StornTare:
                        if (Operation.RowCount > 0)
                        {
                            Operation.DeleteRow(Operation.RowCount - 1);
                            ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                            ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        }
                        break;
                    case ECROperType.SaleWithDiscount:
                        Operation.AddByID(_item.ID, _item.Qtty, _item.Price,_item.DiscountFlag == 1 ? _item.Discount : _item.Discount*-1);
                        ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                        ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        break;
                    case ECROperType.TareWithDiscount:
                        Operation.AddByID(_item.ID, _item.Qtty, _item.Price, _item.DiscountFlag == 1 ? _item.Discount : _item.Discount * -1);
                        ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                        ECRLastOperation.Add(ECR[ECRCurrentIndex], Operation);
                        break;
                    // VoidAll empties the rows but keeps the operation in ECRLastOperation, so
                    // later events add to the same emptied operation.
                    case ECROperType.VoidAll:
                        if (Operation != null) Operation.Clear();
                        ResetParms();
                        break;
                    // The repeat types change nothing.
                    case ECROperType.SaleRepeat: 
                        break;
                    case ECROperType.TareRepeat: 
                        break;
                }
                Logger.RegisterMessage(this, ((ECROperType)_decodedRequest.CommandCode).ToString());
            // _item is cleared after every event and close. Each event therefore needs a fresh
            // lookup, and a close reply starts from NoError unless a branch below sets
            // SaleRestricted.
            _item = new ItemStruct();
            if (commandCode == (int)OperationCode.CloseReceipt)
            {
                    Logger.RegisterMessage(this, OperationCode.CloseReceipt.ToString());
                // The paid sum and receipt number from the close packet go into this client's
                // receipt record before either kind of close is handled.
                _op[ECRCurrentIndex].total = _decodedRequest.PaymentSum;
                _op[ECRCurrentIndex].receiptID = (int)_decodedRequest.ReceiptNumber;
                // Kinds 4 and 5 get their own ecrreceipts row as pay-in or pay-out through
                // InsertReceiptData() and leave any open operation untouched.
                if (_decodedRequest.CommandCode == 0x04 || _decodedRequest.CommandCode == 0x05)
                {
                        InsertReceiptData(_decodedRequest.CommandCode == 0x04 ? MIReceiptType.PayIn : MIReceiptType.PayOut, _decodedRequest.PaymentSum, (int)_decodedRequest.ReceiptNumber);
                        _decodedRequest = new RequestStruct();
                        _item = new ItemStruct();
                        ResetParms();
                    return;
                }
                if (ECRLastOperation.TryGetValue(ECR[ECRCurrentIndex], out Operation))
                    {
                    // An empty operation is discarded without writing a receipt row.
                    if (Operation.RowCount == 0)
                    {
                        Operation.Clear();
                        ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                            ResetParms();
                        }
                    else
                    {
                        // On a successful save, the document number of the refund or sale becomes
                        // Acct, and the date, time and active user are filled in. One ecrreceipts
                        // row is then inserted with the client's serial as ECRID. The operation is
                        // cleared and removed, so the next event opens a new receipt.
                        if (Operation.Save())
                        {
                                    if (_op[ECRCurrentIndex].operType == 0x22)
                                        _op[ECRCurrentIndex].acct = Operation.whPro.refund.DocNumber;
                                    else
                                _op[ECRCurrentIndex].acct = Operation.whPro.sale.DocNumber;
                            _op[ECRCurrentIndex].receiptDate = DateTime.Now;
                            _op[ECRCurrentIndex].userRealTime = DateTime.Now;
                            _op[ECRCurrentIndex].userID = GlobalData.WHPro.activeUser.ID;
                            _op[ECRCurrentIndex].description = "";
                            GlobalData.WHPro.dbApp.ExecuteScalar("INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) VALUES(?,?,?,?,?,?,?,?,?,?)", new object[] {
                            _op[ECRCurrentIndex].operType,_op[ECRCurrentIndex].acct, _op[ECRCurrentIndex].receiptID,_op[ECRCurrentIndex].receiptDate,_op[ECRCurrentIndex].receiptType,ECR[ECRCurrentIndex].ECRSerialNumber,_op[ECRCurrentIndex].description,_op[ECRCurrentIndex].total,_op[ECRCurrentIndex].userID,_op[ECRCurrentIndex].userRealTime
                        });
                            Operation.Clear();
                            ECRLastOperation.Remove(ECR[ECRCurrentIndex]);
                                _decodedRequest = new RequestStruct();
                                _item = new ItemStruct();
                            }
                            else
                            {
                                // On a failed save, _item ends as SaleRestricted, because the
                                // result of PopulateItem(null) is overwritten two lines later. The
                                // cause is logged from InvalidData when present, and the rows are
                                // cleared while the emptied operation stays in ECRLastOperation.
                                PopulateItem(null);
                                _decodedRequest = new RequestStruct();
                                _item = new ItemStruct { ErrorCode = ErrorCodes.SaleRestricted };
                                ResetParms();
                                if (Operation.InvalidData != null) //if so, means that there was error while saving operation and Telbebex.Database.Data exeption created
                                {
                                    Logger.RegisterMessage(this, "OperationRegistration:" + Operation.InvalidData.Value.Message);
                                }
                                else
                                {
                                    Logger.RegisterMessage(this, Operation.RowCount + " " + Operation.DocDate + " " + Operation.DocNumber);
                                }
                                Operation.Clear();
                            }
                    }
                    }
                    else
                    {
                        _item.ErrorCode = ErrorCodes.SaleRestricted;
                    }
            }
            }
            catch (Exception ex)
            {
                // Exceptions are logged by message only; DecodeRequest() still sends its reply
                // afterwards.
                Logger.RegisterMessage(this, ex.Message);
            }
        }

        private void InsertReceiptData(MIReceiptType miReceiptType, double paymentSum, int receiptNumber)
        {
            try
            {
                    // Writes a receipt row for a pay-in or pay-out with OperType and Acct 0, the
                    // receipt type from the enum, the client's serial as ECRID and the current
                    // time and active user. A database error is logged and not rethrown.
                    GlobalData.WHPro.dbApp.ExecuteScalar("INSERT INTO ecrreceipts(OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, [Description] , Total, UserID, UserRealTime) VALUES(?,?,?,?,?,?,?,?,?,?)", new object[] {
                            0,0, receiptNumber,DateTime.Now,(int)miReceiptType,ECR[ECRCurrentIndex].ECRSerialNumber,"",paymentSum,GlobalData.WHPro.activeUser.ID,DateTime.Now
                        });
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
        }

        /// <summary>
        /// Converts text to single-byte codes in right-to-left order, choosing the code for each
        /// character by its position in the word.
        /// </summary>
        internal class Arabic
        {
            /// <summary>
            /// Each of the four tables maps a character, or the | marker, to one byte for one
            /// positional form. On a lookup miss, GetWordBytes() emits the low byte of the
            /// character's own code.
            /// </summary>
            Dictionary<string, byte> last;

            Dictionary<string, byte> middle;

            Dictionary<string, byte> first;

            Dictionary<string, byte> indep;

            enum Position { Last, Middle, First, Indep };

            private Position position;
            /// <summary>
            /// Set by GetSymbol() when any mapped character is found. The word is then reversed,
            /// and GetBytes() switches to prepending words.
            /// </summary>
            bool needReverse = false;
            bool needGlobalReverse = false;
            public Arabic()
            {
                // Fills the tables. The two-character pairs have the same code as the | marker,
                // which GetWordBytes() puts in their place before lookup.
                last = new Dictionary<string, byte>();
                middle = new Dictionary<string, byte>();
                first = new Dictionary<string, byte>();
                indep = new Dictionary<string, byte>();

                last.Add("آ", 0xca);
                last.Add("أ", 0xc2);
                last.Add("ؤ", 0xdc);
                last.Add("إ", 0xc9);
                last.Add("ئ", 0xfd);
                last.Add("ا", 0xde);
                last.Add("ب", 0xdf);
                last.Add("ة", 0xcb);
                last.Add("ت", 0xe0);
                last.Add("ث", 0xe1);
                last.Add("ج", 0xe2);
                last.Add("ح", 0xe3);
                last.Add("خ", 0xe4);
                last.Add("د", 0xe5);
                last.Add("ذ", 0xe6);
                last.Add("ر", 0xe7);
                last.Add("ز", 0xe8);
                last.Add("س", 0xe9);
                last.Add("ش", 0xea);
                last.Add("ص", 0xeb);
                last.Add("ض", 0xec);
                last.Add("ط", 0xed);
                last.Add("ظ", 0xee);
                last.Add("ع", 0xef);
                last.Add("غ", 0xf0);
                last.Add("ف", 0xf1);
                last.Add("ق", 0xf2);
                last.Add("ك", 0xf3);
                last.Add("ل", 0xf4);
                last.Add("م", 0xf5);
                last.Add("ن", 0xf6);
                last.Add("ه", 0xf7);
                last.Add("و", 0xf8);
                last.Add("ى", 0xcc);
                last.Add("ي", 0xf9);
                last.Add("٠", 0x80);
                last.Add("١", 0x81);
                last.Add("٢", 0x82);
                last.Add("٣", 0x83);
                last.Add("٤", 0x84);
                last.Add("٥", 0x85);
                last.Add("٦", 0x86);
                last.Add("٧", 0x87);
                last.Add("٨", 0x88);
                last.Add("٩", 0x89);
                last.Add("،", 0xff);
                last.Add("ء", 0xfe);
                last.Add("لا", 0x7e);
                last.Add("لإ", 0x7e);
                last.Add("لأ", 0x7e);
                last.Add("لآ", 0x7e);
                last.Add("|",  0x7e);

                middle.Add("آ", 0xca);
                middle.Add("أ", 0xc2);
                middle.Add("ؤ", 0xdc);
                middle.Add("إ", 0xc9);
                middle.Add("ئ", 0xfc);
                middle.Add("ا", 0xde);
                middle.Add("ب", 0xc3);
                middle.Add("ة", 0xcb);
                middle.Add("ت", 0xc4);
                middle.Add("ث", 0xc5);
                middle.Add("ج", 0xc6);
                middle.Add("ح", 0xc7);
                middle.Add("خ", 0xc8);
                middle.Add("د", 0xe5);
                middle.Add("ذ", 0xe6);
                middle.Add("ر", 0xe7);
                middle.Add("ز", 0xe8);
                middle.Add("س", 0xcd);
                middle.Add("ش", 0xce);
                middle.Add("ص", 0xcf);
                middle.Add("ض", 0xd0);
                middle.Add("ط", 0xd1);
                middle.Add("ظ", 0xd2);
                middle.Add("ع", 0xd3);
                middle.Add("غ", 0xd4);
                middle.Add("ف", 0xd5);
                middle.Add("ق", 0xd6);
                middle.Add("ك", 0xd7);
                middle.Add("ل", 0xd8);
                middle.Add("م", 0xd9);
                middle.Add("ن", 0xda);
                middle.Add("ه", 0xdb);
                middle.Add("و", 0xf8);
                middle.Add("ى", 0xcc);
                middle.Add("ي", 0xdd);
                middle.Add("٠", 0x80);
                middle.Add("١", 0x81);
                middle.Add("٢", 0x82);
                middle.Add("٣", 0x83);
                middle.Add("٤", 0x84);
                middle.Add("٥", 0x85);
                middle.Add("٦", 0x86);
                middle.Add("٧", 0x87);
                middle.Add("٨", 0x88);
                middle.Add("٩", 0x89);
                middle.Add("،", 0xff);
                middle.Add("ء", 0xfe);
                middle.Add("لا", 0x7e);
                middle.Add("لإ", 0x7e);
                middle.Add("لأ", 0x7e);
                middle.Add("لآ", 0x7e);
                middle.Add("|", 0x7e);

                first.Add("آ", 0xae);
                first.Add("أ", 0xa6);
                first.Add("ؤ", 0xc0);
                first.Add("إ", 0xad);
                first.Add("ئ", 0xfb);
                first.Add("ا", 0x8a);
                first.Add("ب", 0xa7);
                first.Add("ة", 0xaf);
                first.Add("ت", 0xa8);
                first.Add("ث", 0xa9);
                first.Add("ج", 0xaa);
                first.Add("ح", 0xab);
                first.Add("خ", 0xac);
                first.Add("د", 0x91);
                first.Add("ذ", 0x92);
                first.Add("ر", 0x93);
                first.Add("ز", 0x94);
                first.Add("س", 0xb1);
                first.Add("ش", 0xb2);
                first.Add("ص", 0xb3);
                first.Add("ض", 0xb4);
                first.Add("ط", 0xb5);
                first.Add("ظ", 0xb6);
                first.Add("ع", 0xb7);
                first.Add("غ", 0xb8);
                first.Add("ف", 0xb9);
                first.Add("ق", 0xba);
                first.Add("ك", 0xbb);
                first.Add("ل", 0xbc);
                first.Add("م", 0xbd);
                first.Add("ن", 0xbe);
                first.Add("ه", 0xbf);
                first.Add("و", 0xa4);
                first.Add("ى", 0xb0);
                first.Add("ي", 0xc1);
                first.Add("٠", 0x80);
                first.Add("١", 0x81);
                first.Add("٢", 0x82);
                first.Add("٣", 0x83);
                first.Add("٤", 0x84);
                first.Add("٥", 0x85);
                first.Add("٦", 0x86);
                first.Add("٧", 0x87);
                first.Add("٨", 0x88);
                first.Add("٩", 0x89);
                first.Add("،", 0xff);
                first.Add("ء", 0xfe);
                first.Add("لا", 0x7f);
                first.Add("لإ", 0x7f);
                first.Add("لأ", 0x7f);
                first.Add("لآ", 0x7f);
                first.Add("|", 0x7f);

                indep.Add("آ", 0xae);
                indep.Add("أ", 0xa6);
                indep.Add("ؤ", 0xc0);
                indep.Add("إ", 0xad);
                indep.Add("ئ", 0xfa);
                indep.Add("ا", 0x8a);
                indep.Add("ب", 0x8b);
                indep.Add("ة", 0xaf);
                indep.Add("ت", 0x8c);
                indep.Add("ث", 0x8d);
                indep.Add("ج", 0x8e);
                indep.Add("ح", 0x8f);
                indep.Add("خ", 0x90);
                indep.Add("د", 0x91);
                indep.Add("ذ", 0x92);
                indep.Add("ر", 0x93);
                indep.Add("ز", 0x94);
                indep.Add("س", 0x95);
                indep.Add("ش", 0x96);
                indep.Add("ص", 0x97);
                indep.Add("ض", 0x98);
                indep.Add("ط", 0x99);
                indep.Add("ظ", 0x9a);
                indep.Add("ع", 0x9b);
                indep.Add("غ", 0x9c);
                indep.Add("ف", 0x9d);
                indep.Add("ق", 0x9e);
                indep.Add("ك", 0x9f);
                indep.Add("ل", 0xa0);
                indep.Add("م", 0xa1);
                indep.Add("ن", 0xa2);
                indep.Add("ه", 0xa3);
                indep.Add("و", 0xa4);
                indep.Add("ى", 0xb0);
                indep.Add("ي", 0xa5);
                indep.Add("٠", 0x80);
                indep.Add("١", 0x81);
                indep.Add("٢", 0x82);
                indep.Add("٣", 0x83);
                indep.Add("٤", 0x84);
                indep.Add("٥", 0x85);
                indep.Add("٦", 0x86);
                indep.Add("٧", 0x87);
                indep.Add("٨", 0x88);
                indep.Add("٩", 0x89);
                indep.Add("،", 0xff);
                indep.Add("ء", 0xfe);
                indep.Add("لا", 0x7f);
                indep.Add("لإ", 0x7f);
                indep.Add("لأ", 0x7f);
                indep.Add("لآ", 0x7f);
                indep.Add("|", 0x7f);
            }

            public byte[] GetBytes(string text)
            {
                // Splits the trimmed text on spaces and converts each word. Words are appended
                // with a trailing space until a word containing a mapped character appears; from
                // then on each word is inserted at the front. The result is cut to the trimmed
                // length and padded with zero bytes to the original length. Example: AB with one
                // trailing space maps to 0x41, 0x42 and a space, is cut to two bytes and padded to
                // 0x41, 0x42, 0x00.
                int length = text.Length;
                text = text.Trim();
                string[] words = text.Split(' ');
                List<byte> result = new List<byte>();
                needGlobalReverse = false;
                foreach (string w in words)
                {
                    needReverse = false;
                    byte[] wordBytes = GetWordBytes(w);
                    if (needReverse)
                        needGlobalReverse = true;
                    if (needGlobalReverse)
                    {
                        result.Insert(0, 0x20);
                        result.InsertRange(0, GetWordBytes(w));
                    }
                    else
                    {
                        result.AddRange(GetWordBytes(w));
                        result.Add(0x20);
                    }
                }
                result.RemoveRange(text.Length, result.Count - text.Length);
                result.AddRange(new byte[length - result.Count]);
                return result.ToArray();
            }

            public byte[] GetWordBytes(string text)
            {
                string s = "";
                // Each listed two-character pair becomes the single | marker, so it takes one
                // table lookup and one output byte.
                text = text.Replace("لا", "|");
                text = text.Replace("لإ", "|");
                text = text.Replace("لأ", "|");
                text = text.Replace("لآ", "|");
                byte[] result = new byte[text.Length];
                List<byte> list = new List<byte>();
                int lastLetter = text.Length - 1;
                int firstLetter = 0;
                // Within a space-free word, the first character gets the First form (or Indep when
                // it is the only one), the last gets Last, and the rest get Middle. A middle
                // character that follows one listed in IsGhost gets First instead of Middle.
                for (int i = firstLetter; i <= lastLetter; i++)
                {
                    if (i == firstLetter)
                    {
                        position = (i == lastLetter || text[i + 1]==' ') ? Position.Indep : Position.First;
                    }
                    else if (i == lastLetter)
                    {
                        position = (text[i - 1]==' ') ? Position.Indep : Position.Last;
                    }
                    else if (text[i + 1] == ' ' && text[i - 1] == ' ')
                    {
                        position = Position.Indep;
                    }
                    else if (text[i - 1] != ' ' && text[i + 1] == ' ')
                    {
                        if (IsGhost(text[i - 1]))
                            position = Position.First;
                        else 
                            position = Position.Last;
                    }
                    else if (text[i - 1] == ' ' && text[i + 1] != ' ')
                    {
                        position = Position.First;
                    }
                    else if (text[i - 1] != ' ' && text[i + 1] != ' ')
                    {
                        if (IsGhost(text[i - 1]))
                            position = Position.First;
                        else 
                            position = Position.Middle;
                    }

                    // A zero from GetSymbol() means no mapping, since none of the tables holds 0,
                    // so the character's low byte is used instead.
                    byte toSymbol = GetSymbol(text[i].ToString());
                        if (toSymbol != 0)
                        {
                            list.Add(toSymbol);
                        }
                        else
                        {
                            list.Add((byte)text[i]);
                        }
                }
                // A word with any mapped character is reversed so that its bytes come out in
                // right-to-left order.
                if (needReverse)
                    list.Reverse();
                return list.ToArray();
            }

            private byte GetSymbol(string s)
            {
                byte result;
                // Looks the character up in the table for the current position field and sets
                // needReverse on a hit, so the caller must set position first.
                switch (position)
                {
                    case Position.Last:
                        if (last.TryGetValue(s,out result))
                        {
                            needReverse = true;
                            return result;
                        }
                        break;
                    case Position.Middle:
                        if (middle.TryGetValue(s, out result))
                        {
                            needReverse = true;
                            return result;
                        }
                        break;
                    case Position.First:
                        if (first.TryGetValue(s, out result))
                        {
                            needReverse = true;
                            return result;
                        }
                        break;
                    case Position.Indep:
                        if (indep.TryGetValue(s, out result))
                        {
                            needReverse = true;
                            return result;
                        }
                        break;
                }
                return 0;
            }

            private bool IsGhost(char c)
            {
                // The list string also contains spaces, so a space counts as a match too.
                return "د ذ ر ز و ؤ آ أ إ ا".Contains(c.ToString());
            }
        }
        private void GetErrorCode()
        {
            // Clears the answer's error code and books the current request through
            // OperationRegistration().
            _decodedAnswer.ErrorCode = 0x00;
            OperationRegistration();
        }
        private void GetItemInfo()
        {
                // Looks up the request's item and books it. When the request had a code, it then
                // copies _item's fields into the answer, with the name padded or cut to 40
                // characters and encoded by GetEncodedString().
                PopulateItem(_decodedRequest.ItemCode);
                OperationRegistration();

            if (_decodedRequest.ItemCode == null) return;
                _decodedAnswer.ItemName = GetEncodedString(_item.Name.PadRight(40, ' ').Substring(0, 40));
            _decodedAnswer.ItemPrice = _item.Price;
            _decodedAnswer.ItemSection = _item.Section;
            _decodedAnswer.ItemVAT = _item.VAT;
            _decodedAnswer.ItemMeasure = _item.Measure;
            _decodedAnswer.ItemStock = _item.Stock;
            _decodedAnswer.ErrorCode = (byte)_item.ErrorCode;
        }

        private void GetCardInfo()
        {
            // Sets a fixed card discount of 10.
            _decodedAnswer.CardDiscountValue = 10;
        }

        private void GetDateTime()
        {
            // Formats the date and time as text, each ending with a NUL character.
            _decodedAnswer.ServerDate = string.Format("{0:MM/dd/yy}\0", DateTime.Today);
            _decodedAnswer.ServerTime = string.Format("{0:hh:mm:ss}\0", DateTime.Now);
        }

        private void GetPacketHeader()
        {
            // Fills the answer header: start byte 0, the serial as four least-significant-first
            // bytes from ToBCDFormatA(), and the request's command code plus 0x20.
            _decodedAnswer.PacketStart = 0x00;
            _decodedAnswer.ECRLogicNumber.AddRange(ToBCDFormatA(Convert.ToInt32(ECRSerial), 4));
            _decodedAnswer.CommandCode = (byte)(_decodedRequest.CommandCode + 0x20);
        }
        private void GetPacketFooter()
        {
        }
        #endregion
        private void PortDataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            try
            {
                    // Event-driven form of the packet assembly in GetECRRequest(). It appends
                    // whatever is waiting to originalPacket, reads size and command from the first
                    // bytes, and once packetSize bytes are present copies them out and calls
                    // DecodeRequest().
                    int s = _port.BytesToRead;
                    if (s == 0) return;
                    byte[] data = new byte[s];
                    int r = _port.Read(data, 0, data.Length);
                    string t = "";
                    originalPacket.AddRange(data);
                    if (!startCollect)
                    {
                        startCollect = true;
                        packetStartIndex = 0;
                    }

                    if (startCollect)
                    {
                        if (originalPacket.Count > 2) packetSize = ((originalPacket[1]) + 4);
                        if (originalPacket.Count > 3) commandCode = originalPacket[2];
                    // When more bytes than one packet are present and the first packet is a Scan,
                    // the first five bytes are dropped and size and command are read again from
                    // what follows. An empty buffer resets the state, and fewer than three bytes
                    // waits for the next event.
                    if (originalPacket.Count > packetSize && commandCode == (int)OperationCode.Scan)
                    {
                        originalPacket.RemoveRange(0, 5);
                        if (originalPacket.Count > 2) packetSize = ((originalPacket[1]) + 4);
                        if (originalPacket.Count > 3) commandCode = originalPacket[2];
                        if (originalPacket.Count == 0)
                        {
                            ResetParms();
                            return;
                        }
                        if (originalPacket.Count < 3) return;
                    }

                    if ((originalPacket.Count >= packetSize) && (packetSize > 0))
                    {
                        for (int i = packetStartIndex; i < packetSize; i++)
                        {
                            bufferData += (char)originalPacket[i];
                            bufferDataByte.Add(originalPacket[i]);
                        }
                        dataCollected = true;
                        startCollect = false;
                        if (bufferDataByte.Count == 0)
                        {
                            ResetParms();
                        }
                        else
                        {
                            DecodeRequest(bufferData);
                        }
                    }
                }
                if (!dataCollected) return;

                receivedData = new char[bufferData.Length];
                receivedData = bufferData.ToCharArray(); 
                ResetParms();
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
        }
        public void ResetParms()
        {
            // Clears everything one packet exchange leaves behind and sets _canSend, which
            // re-enables polling. It leaves ECRCurrentIndex, _lastScan and the open operations
            // unchanged.
            originalPacket.Clear();
            bufferDataByte.Clear();
            bufferData = "";
            packetSize = 0;
            commandCode = 0;
            packetStartIndex = 0;
            packetFinishIndex = 0;
            startCollect = false;
            dataCollected = false;
            _canSend = true;
        }

        #endregion

        #region Overrided Members

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        #endregion
        /// <summary>
        /// False from the end of a write until ResetParms(); ScanPacketTick() sends nothing while
        /// it is false.
        /// </summary>
        bool _canSend;
        #region Messages
        /// <summary>
        /// Метод отправки сообщения, что формируется в классе packets.
        /// Осуществялется проверка обмена данными, сброс входного и выходного портов
        /// и непосредственно отправка данных с последующей проверкой.
        /// </summary>
        private void SendMessage()
        {
            // Waits, pumping messages, until no packet is being assembled, then drops unread input
            // and pending output before writing dataPacket. bufferDataByte is cleared first, so
            // callers must already have decoded it.
            while( startCollect )
            {
                Application.DoEvents();
            }
            bufferDataByte.Clear();
            _canSend = true;
            _port.DiscardInBuffer();
            _port.DiscardOutBuffer();
            _port.Write(dataPacket.ToArray(), 0, dataPacket.Count);
            // Left false so that no new poll starts until the exchange is reset.
            _canSend = false;
        }
        /// <summary>
        /// Character copy of the last complete packet, set by GetECRRequest() and
        /// PortDataReceived().
        /// </summary>
        private char[] receivedData;
        /// <summary>
        /// Raw bytes read from the port for the packet being assembled, possibly followed by bytes
        /// past its end.
        /// </summary>
        private List<byte> originalPacket;
        private byte matchByte;
        Arabic arabic;
        /// <summary>
        /// метод ожидания пришедших данных с весового контроллера ККТ
        /// </summary>
        private void WaitForECR()
        {
            // Pumps messages until receivedData is set or 100000 iterations pass, then clears the
            // parse state; the limit is an iteration count, not a time.
            int counter = 0;
            long timeout = DateTime.Now.Ticks;
            while (receivedData == null)
            {
                Application.DoEvents();
                counter++;
                if (counter >= 100000) break;
            }
            ResetParms();
        }

        #endregion

        /// <summary>
        /// Holds the lookup result sent in item replies, plus the event fields (Qtty, Price,
        /// Discount, DiscountFlag, Sum) that a RegisterEvent packet fills for
        /// OperationRegistration().
        /// </summary>
        public struct ItemStruct
        {
            public int PLU;
            public string Barcode;
            public string Name;
            public double Price;
            public double Stock;
            public byte Section;
            public byte Group;
            public byte Measure;
            public byte VAT;
            public double Discount;
            public byte Flags;
            public string Code;
            public ErrorCodes ErrorCode;
            public int ID;
            public double Qtty;
            public int DiscountFlag;
            public double Sum;
            public int Number;
        }

        /// <summary>
        /// Operation types from byte 3 of a RegisterEvent packet; type 2 also makes a newly opened
        /// operation a refund.
        /// </summary>
        private enum ECROperType
        {
            Sale = 0x01,
            Refund = 0x02,
            Tare = 0x03,
            StornSale = 0x04,
            StornRefund = 0x05,
            StornTare = 0x06,
            SaleWithDiscount = 0x07,
            TareWithDiscount = 0x09,
            VoidAll = 0x0A,
            SaleRepeat = 0x87,
            TareRepeat = 0x89
        }

        /// <summary>
        /// Values for one ecrreceipts row per client. OperationRegistration() fills some when the
        /// operation opens and the rest at close.
        /// </summary>
        public struct OperationProperties
        {
            public int operType;
            public int receiptType;
            public int acct;
            public int receiptID;
            public DateTime receiptDate;
            public string description;
            public double total;
            public int userID;
            public DateTime userRealTime;
        }
    }

}

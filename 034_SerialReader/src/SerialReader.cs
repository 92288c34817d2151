using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO.Ports;
using System.Media;
using System.Text;
using System.Windows.Forms;
using System.Security.Permissions;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;

using JalreTia;
using JalreTia.Managers;
using JalreTia.Utilities;
using SerialReader.Hook;

using Digits;
using Microsoft.Win32;

namespace SerialReader
{
    public partial class SerialReader : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Reader/Scanner";
        private SerialPort _port;
        private readonly IniFile _whLightIni;
        private KeyboardInput _keyboardInput;
        private readonly bool _useLightPrefixes;

        private System.Windows.Forms.Timer _scanTimer;
        private System.Windows.Forms.Timer _scanKeyboard;
        private string _received = "";
        private string stringBuffer = "";
        private bool keyboardHook = false;

        private List<Byte> recentKeys;

        private List<Keys> prefixKeys;
        private List<Keys> suffixKeys;
        private List<int> prefixSleeps;
        private List<int> suffixSleeps;
        private string replacementString = "";
        private string replacingString = "";

        private bool stopKeyboardScan = false;

        private KeysConverter KC;
        private string prefix;
        private string suffix;

        private WinSerialStream s;

        private int HContext;
        private int HCard;
        private byte[] ReadersList;
        private List<string> Readers;
        private bool IsConnected;
        private int ActiveProtocol;
        private int CardState;

        public SerialReader()
        {
            _AutoStart = true;
            _BaudRate = true;
            _Clients = false;
            _DatabasePath = false;
            _DataBits = true;
            _Enabled = true;
            _ExchangeFileIn = false;
            _ExchangeFileOut = false;
            _ExchangeFolderInbox = false;
            _ExchangeFolderOutbox = false;
            _Interface = true;
            _IPAddress = false;
            _IPPort = false;
            _MACAddress = false;
            _MultiDevice = false;
            _Parity = true;
            _Permission = false;
            _PortNumber = true;
            _Prefix = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTime = false;
            _StopBit = true;
            _Suffix = true;
            _SupportedInterfaces = true;
            _TerminatorKey = true;
            _UseEnter = true;
            _UseExtraSymbols = true;
            _UsePrefixes = true;
            _UseSuffixes = true;
            _UseTerminatorKey = true;
            _UsePredictorKey = true;
            _PredictorKey = true;
            _PredictorKeyCount = true;
            _TerminatorKeyCount = true;
            _SymbolFilterType = true;
            _StringStartIndex = true;
            _StringLengthOut = true;
            _ReplacementString = true;
            _ReplacingString = true;
            _RequestInterval = true;
            _AlternativeUnload = true;
            _MifareAuthorizationKey = true;
            _MifareBlockNumber = true;

            SupportedInterfaces = new List<Interfaces>()
                                      {
                                          Interfaces.Serial,
                                          Interfaces.Keyboard,
                                          Interfaces.USB,
                                          Interfaces.SerialHex,
                                          Interfaces.Mifare
                                      };

            switch (Interface)
            {
                case Interfaces.Serial:
                    DefaultRequestInterval = 250;
                    break;
                case Interfaces.SerialHex:
                    DefaultRequestInterval = 250;
                    break;
                case Interfaces.Keyboard:
                    DefaultRequestInterval = 50;
                    break;
                case Interfaces.USB:
                    DefaultRequestInterval = 500;
                    break;
                case Interfaces.Mifare:
                    DefaultRequestInterval = 500;
                    break;
                default:
                    DefaultRequestInterval = 250;
                    break;
            }
            MultiDevice = false;

            WarehouseRequired = false;

            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();

            var phKey = Registry.LocalMachine.OpenSubKey(@"Software\Telbebex\Warehouse Pro Light");
            if (phKey != null)
            {
                _useLightPrefixes = true;
                var phPath = phKey.GetValue("Install Path", "C:\\");
                var phAppConfigFile = phPath + "LiteApp.config";
                _whLightIni = new IniFile(phAppConfigFile);
            }
            else
                _useLightPrefixes = false;

            prefixKeys = new List<Keys>();
            suffixKeys = new List<Keys>();
            prefixSleeps = new List<int>();
            suffixSleeps = new List<int>();

            KC = new KeysConverter();
        }

        public override void Worker_DoWork(object sender, DoWorkEventArgs e)
        {
            var worker = sender as BackgroundWorkerEx;
            while (true)
            {
                if (worker != null && worker.CancellationPending)
                {
                    e.Cancel = true;
                    break;
                }
                Thread.Sleep(RequestInterval);
                Application.DoEvents();

                if (worker == null)
                    continue;
                worker.ReportProgress(1);
                switch (Interface)
                {
                    case Interfaces.Serial:
                        break;
                    case Interfaces.Keyboard:
                        StartKeyboardHook();
                        break;
                    case Interfaces.USB:
                        break;
                    case Interfaces.SerialHex:
                        break;
                    case Interfaces.Mifare:
                        StartMifare();
                        break;
                    case Interfaces.USB_COM:
                        break;
                    default:
                        break;
                }
            }
        }

        public override void Worker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            StopWorking();
            base.Worker_RunWorkerCompleted(sender, e);
        }

        public override void StartWorking()
        {
            _keyboardInput = new KeyboardInput();
            KC = new KeysConverter();
            _scanTimer = new System.Windows.Forms.Timer();
            _scanKeyboard = new System.Windows.Forms.Timer();
            _scanTimer.Tick += ScanPacketTick;
            _scanKeyboard.Tick += ScanPacketKeyboard;

            switch (Interface)
            {
                case Interfaces.Serial:
                    _port = new SerialPort();
                    _scanTimer.Interval = RequestInterval;
                    StartWorking("COM" + PortNumber, BaudRate, Parity, DataBits, StopBit, RequestInterval);
                    break;
                case Interfaces.Keyboard:
                    _scanKeyboard.Interval = RequestInterval;
                    StartWorkingHook();
                    break;
                case Interfaces.USB:
                    _scanKeyboard.Interval = RequestInterval;
                    StartWorkingHook();
                    break;
                case Interfaces.SerialHex:
                    _port = new SerialPort();
                    _scanTimer.Interval = RequestInterval;
                    StartWorking("COM" + PortNumber, BaudRate, Parity, DataBits, StopBit, RequestInterval);
                    break;
                case Interfaces.Mifare:
                    base.StartWorking();
                    Started = true;
                    if (Worker.IsBusy) Worker.CancelAsync();
                    Worker.RunWorkerAsync();
                    break;
                case Interfaces.USB_COM:
                    break;
                default:
                    break;
            }
        }

        private void StartWorking(string portName, int baudRate, Parity parity, int dataBits, StopBits stopBits, int requestInterval)
        {
            GC.Collect();

            try
            {
                if (!Started)
                {
                    base.StartWorking();

                    _port.PortName = portName;
                    _port.BaudRate = baudRate;
                    _port.Parity = parity;
                    _port.DataBits = dataBits;
                    _port.StopBits = stopBits;

                    if (_port.DataBits == 6)
                    {
                        _port.PortName = portName;
                        _port.BaudRate = baudRate;
                        _port.Parity = parity;
                        _port.DataBits = dataBits;
                        _port.StopBits = stopBits;
                        _port.ReadBufferSize = 8192; // 8 KB
                        _port.WriteBufferSize = 512; // 512 B
                        _port.ReadTimeout = -1; //Infinite
                        _port.WriteTimeout = 5000;
                        _port.DiscardNull = true;
                        _port.Open();
                        _port.DtrEnable = true;
                        _port.RtsEnable = true;
                        FieldInfo fi = _port.BaseStream.GetType().GetField("_handle", BindingFlags.Instance | BindingFlags.NonPublic);
                        if (fi != null)
                        {
                            SafeHandle hFile = (SafeHandle)fi.GetValue(_port.BaseStream);
                            IntPtr handle = hFile.DangerousGetHandle();
                            s = new WinSerialStream((int)handle);

                            Thread.Sleep(10);
                            s.GetAttributes(); // Retrieves the current control settings for this communications device.

                            Thread.Sleep(10);

                            s.dcb.eof_char = 0x1a; // End of File (EOF) character
                            s.dcb.error_char = 0x0; // value that when received will generate the EV_ERR event
                            s.dcb.evt_char = 0x0; // value that will generate a receive event
                            s.dcb.xon_char = 0x11;
                            s.dcb.xoff_char = 0x13;
                            s.dcb.xon_lim = 2048;
                            s.dcb.xoff_lim = 2048;

                            var test = s.dcb.flags;
                            s.dcb.flags = s.dcb.flags & ~(int)Math.Pow(2, 10);
                            s.SetAttributes();

                            s.SetMask(509);
                            Thread.Sleep(10);
                        }
                    }
                    else _port.Open();

                    _port.DiscardInBuffer();
                    _port.DiscardOutBuffer();

                    _port.DataReceived += PortDataReceived;

                    _scanTimer.Start();

                    Started = true;
                    JalreTia.Managers.Logger.RegisterMessage(this, "Started");
                    ServerActiveState = ServerActiveState.Working;
                }
            }

            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
                Started = true;
            }
            if (_port.IsOpen == false)
            {
                MessageBox.Show(string.Format(GlobalData.TranslateManager.Localize("Port {0} is busy or not exists!"), _port.PortName));
                StopWorking();
            }
        }

        public override void Init()
        {
            base.Init();
        }

        private void StartWorkingHook()
        {
            GC.Collect();

            try
            {
                if (!Started)
                {
                    base.StartWorking();

                    //Clear Collection
                    keyboardHook = true;
                    recentKeys = new List<Byte>();
                    _scanKeyboard.Start();
                    StartHook();

                    Started = true;
                    JalreTia.Managers.Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
                StopWorking();
            }
        }

        private void StartKeyboardHook()
        {
            try
            {
                keyboardHook = true;
                recentKeys = new List<Byte>();
                if (_scanKeyboard != null) _scanKeyboard.Stop(); // this loop takes over the timer's scan
                _scanKeyboard = null;
                StartHook();

                JalreTia.Managers.Logger.RegisterMessage(this, "Started");

                if (stopKeyboardScan) return;

                if (_received.Length > 3)
                {
                    var textPacket = _received;
                    _received = "";
                    recentKeys.Clear();
                    SetTextToActiveControl(textPacket);
                }
                else
                {
                    StopHook();
                    for (int i = 0; i < recentKeys.Count; i++)
                    {
                        _keyboardInput.PressKey(recentKeys[i]);
                    }
                    StartHook();
                }

                recentKeys.Clear();
                _received = "";
                stringBuffer = "";
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
                StopWorking();
            }
        }

        private void StartWorkingUSBHook()
        {
            GC.Collect();

            try
            {
                if (!Started)
                {
                    base.StartWorking();

                    //Clear Collection
                    recentKeys = new List<Byte>();
                    _scanKeyboard.Start();
                    StartHook();

                    Started = true;
                    JalreTia.Managers.Logger.RegisterMessage(this, "Started");
                }
            }
            catch (Exception e)
            {
                Logger.RegisterMessage(this, e);
                StopWorking();
            }
        }

        public void StartMifare()
        {
            InitReaders();

            byte blockNumber;
            byte blockSize;

            foreach (string reader in Readers)
            {
                ReaderConnect(reader);
                if (CardInfo(reader))
                {
                    blockNumber = 0;
                    blockSize = 16;
                    LoadAuthKeys();
                    if (!Authenticate(Convert.ToByte(MifareBlockNumber)))
                    {
                        ModWinsCard.SCardDisconnect(HCard, ModWinsCard.SCARD_UNPOWER_CARD);
                        ModWinsCard.SCardReleaseContext(HContext);
                        Thread.Sleep(2000);
                        IsConnected = false;
                        continue;
                    }
                    byte[] ReadBytes;
                    var cardData = new StringBuilder();
                    ReadBytes = ReadBlock(Convert.ToByte(MifareBlockNumber));
                    if (ReadBytes == null || ReadBytes[0] == 0x63)
                    {
                        continue;

                    }
                    cardData.Clear();
                    for (int i = 0; i < blockSize + 2; i++)
                    {
                        cardData.AppendFormat("{0:X2}", ReadBytes[i]);
                    }
                    SetTextToActiveControl(cardData.ToString());
                    Thread.Sleep(2000);
                }
            }
            ModWinsCard.SCardReleaseContext(HContext);

        }

        public override void StopWorking()
        {
            try
            {
                Worker.CancelAsync();
                if (Started)
                {
                    Worker.CancelAsync();
                    base.StopWorking();

                    Started = false;

                    if (_port != null)
                        if (_port.IsOpen)
                        {
                            _port.DiscardInBuffer();
                            _port.Close();
                            if (s != null)
                            {
                                s.Dispose();
                                s = null;
                            }
                        }

                    _scanTimer.Stop();

                    if (keyboardHook)
                    {
                        keyboardHook = false;
                        if (_scanKeyboard != null)
                            _scanKeyboard.Stop();
                        StopHook();
                    }

                    JalreTia.Managers.Logger.RegisterMessage(this, "Stopped");
                }
            }

            catch (Exception e)
            {
                JalreTia.Managers.Logger.RegisterMessage(this, e);
            }
            GC.Collect();
        }

        #region DataReceived Methods
        private void PortDataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            lock (_port) // the port's thread reads and appends while the tick forwards and clears
            {
                if (_port.BytesToRead == 0) return;
                var bytes = new byte[1024];
                var countReceived = _port.Read(bytes, 0, bytes.Length);
                for (int i = 0; i < countReceived; i++)
                    _received += FilteredSymbol((char)bytes[i]);
            }
        }

        private void ScanPacketTick(object sender, EventArgs e)
        {
            PortDataReceived(_port, null); // Mono raises no DataReceived: each tick takes in what has come
            lock (_port)
            {
                if (!String.IsNullOrEmpty(_received))
                    SetTextToActiveControl(_received);
                _received = "";
            }
        }

        private void ScanPacketKeyboard(Object sender, EventArgs e)
        {
            if (stopKeyboardScan) return;
            if (_received.Length > 3)
            {
                var textPacket = _received;
                _received = "";
                recentKeys.Clear();
                SetTextToActiveControl(textPacket);
            }
            else
            {
                StopHook();
                foreach (Byte b in recentKeys)
                    _keyboardInput.PressKey(b);
                StartHook();
            }

            recentKeys.Clear();
            _received = "";
            stringBuffer = "";
        }
        #endregion

        private string FilteredSymbol(char chr)
        {
            stringBuffer += chr;
            string filteredResult = "";
            switch (SymbolFilterType)
            {
                case SymbolFilterTypes.None:
                    filteredResult += chr;
                    break;

                case SymbolFilterTypes.Alpha:
                    if (Char.IsLetter((Char)chr))
                        filteredResult += chr;
                    break;

                case SymbolFilterTypes.Numeric:
                    if (Char.IsDigit((Char)chr))
                        filteredResult += chr;
                    break;

                case SymbolFilterTypes.AlphaNumeric:
                    if (Char.IsLetterOrDigit((Char)chr))
                        filteredResult += chr;
                    break;

                case SymbolFilterTypes.PrintableCharacters:
                    if (Char.IsSymbol((Char)chr) ||
                        Char.IsLetterOrDigit((Char)chr) ||
                        Char.IsPunctuation((Char)chr) ||
                        Char.IsSeparator((Char)chr))
                        filteredResult += chr;
                    break;
            }

            return filteredResult;
        }

        private void GetSpecialSymbols()
        {
            replacingString = ReplacingString == "<Default>" ? "" : ReplacingString;
            replacementString = ReplacementString == "<Default>" ? "" : ReplacementString;

            prefixKeys.Clear();
            suffixKeys.Clear();
            prefixSleeps.Clear();
            suffixSleeps.Clear();
            //'~' - Key
            //'|' - Sleep

            if (UsePrefixes)
            {
                prefix = base.Prefix;

                // Client
                if (base.Prefix.Contains("<Client>"))
                {
                    prefix = _useLightPrefixes
                                 ? prefix.Replace("<Client>", _whLightIni.IniReadValue("PrefixClients", "Value"))
                                 : prefix.Replace("<Client>", "");
                }

                // User
                if (base.Prefix.Contains("<User>"))
                {
                    prefix = _useLightPrefixes
                                 ? prefix.Replace("<User>", _whLightIni.IniReadValue("PrefixUsers", "Value"))
                                 : prefix.Replace("<User>", "");
                }

                // Default
                if (prefix.Contains("<Default>"))
                {
                    prefix = "";
                }

                // CHR
                if (prefix.Contains("<CHR"))
                {
                    if (_useLightPrefixes)
                    {
                        var r = new Regex(@"\<CHR(?<code>\d{1,3})\>");
                        var m = r.Match(base.Prefix);
                        while (m.Success)
                        {
                            prefix = r.Replace(prefix, ((char)Convert.ToInt32(m.Groups["code"].Value)).ToString(), 1);
                            m = m.NextMatch();
                        }
                    }
                    else
                    {
                        prefix = Regex.Replace(prefix, @"<CHR(?<code>\d{1,3})\>", "");
                    }
                }

                // Key
                if (prefix.Contains("<Key"))
                {
                    while (prefix.Contains("<Key"))
                    {
                        int start = prefix.IndexOf("<Key", 0) + 1;
                        int end = prefix.IndexOf(">", start) - start;
                        string key = prefix.Substring(start, end).Replace("Key", "");
                        try
                        {
                            prefixKeys.Add((Keys)KC.ConvertFrom(key));
                            prefix = prefix.Remove(start - 1, end + 2).Insert(start - 1, "~");
                        }
                        catch (Exception)
                        {
                            prefix = prefix.Remove(start - 1, end + 2);
                        }
                    }
                }

                // Sleep
                if (prefix.Contains("<Sleep"))
                {
                    while (prefix.Contains("<Sleep"))
                    {
                        int start = prefix.IndexOf("<Sleep", 0) + 1;
                        int end = prefix.IndexOf(">", start) - start;
                        var time = Convert.ToInt32(prefix.Substring(start, end).Replace("Sleep", ""));
                        try
                        {
                            prefixSleeps.Add(time);
                            prefix = prefix.Remove(start - 1, end + 2).Insert(start - 1, "|");
                        }
                        catch (Exception)
                        {
                            prefix = prefix.Remove(start - 1, end + 2).Insert(start - 1, "|");
                        }
                    }
                }

                int k = 0, s = 0;
                List<Keys> rP = new List<Keys>();
                List<int> sP = new List<int>();
                foreach (var item in prefix)
                {
                    switch (item)
                    {
                        case '~':
                            {
                                rP.Add(prefixKeys[k]);
                                sP.Add(0);
                                k++;
                                break;
                            }
                        case '|':
                            {
                                rP.Add(Keys.None);
                                sP.Add(prefixSleeps[s]);
                                s++;
                                break;
                            }
                        default:
                            {
                                rP.Add(Keys.None);
                                sP.Add(0);
                                break;
                            }
                    }
                }
                prefixKeys = rP;
                prefixSleeps = sP;
            }
            else
            {
                prefix = "";
            }


            if (UseSuffixes)
            {
                suffix = base.Suffix;

                // Default
                if (suffix.Contains("<Default>"))
                {
                    suffix = suffix.Replace("<Default>", "");
                }

                // CHR
                if (suffix.Contains("<CHR"))
                {
                    if (_useLightPrefixes)
                    {
                        var r = new Regex(@"\<CHR(?<code>\d{1,3})\>");
                        var m = r.Match(suffix);
                        while (m.Success)
                        {
                            suffix = r.Replace(suffix, ((char)Convert.ToInt32(m.Groups["code"].Value)).ToString(), 1);
                            m = m.NextMatch();
                        }
                    }
                    else
                    {
                        suffix = Regex.Replace(suffix, @"<CHR(?<code>\d{1,3})\>", "");
                    }
                }

                // Key
                if (suffix.Contains("<Key"))
                {
                    while (suffix.Contains("<Key"))
                    {
                        int start = suffix.IndexOf("<Key", 0) + 1;
                        int end = suffix.IndexOf(">", start) - start;
                        string key = suffix.Substring(start, end).Replace("Key", "");
                        try
                        {
                            suffixKeys.Add((Keys)KC.ConvertFrom(key));
                            suffix = suffix.Remove(start - 1, end + 2).Insert(start - 1, "~");
                        }
                        catch (Exception)
                        {
                            suffix = suffix.Remove(start - 1, end + 2);
                        }
                    }
                }

                // Sleep
                if (suffix.Contains("<Sleep"))
                {
                    while (suffix.Contains("<Sleep"))
                    {
                        int start = suffix.IndexOf("<Sleep", 0) + 1;
                        int end = suffix.IndexOf(">", start) - start;
                        var time = Convert.ToInt32(suffix.Substring(start, end).Replace("Sleep", ""));
                        try
                        {
                            suffixSleeps.Add(time);
                            suffix = suffix.Remove(start - 1, end + 2).Insert(start - 1, "|");
                        }
                        catch (Exception)
                        {
                            suffix = suffix.Remove(start - 1, end + 2).Insert(start - 1, "|");
                        }
                    }
                }

                int k = 0, s = 0;
                List<Keys> rS = new List<Keys>();
                List<int> sS = new List<int>();
                foreach (var item in suffix)
                {
                    switch (item)
                    {
                        case '~':
                            {
                                rS.Add(suffixKeys[k]);
                                sS.Add(0);
                                k++;
                                break;
                            }
                        case '|':
                            {
                                rS.Add(Keys.None);
                                sS.Add(suffixSleeps[s]);
                                s++;
                                break;
                            }
                        default:
                            {
                                rS.Add(Keys.None);
                                sS.Add(0);
                                break;
                            }
                    }
                }
                suffixKeys = rS;
                suffixSleeps = sS;
            }
            else
            {
                suffix = "";
            }
        }

        public override string ToString()
        {
            return SERVER_TYPE_NAME;
        }

        private byte[] ReadBlock(Byte blockNumber)
        {
            Byte blockSize = 16;
            ModWinsCard.SCARD_IO_REQUEST pioSendRequest;

            pioSendRequest.dwProtocol = ActiveProtocol;
            pioSendRequest.cbPciLength = 8;

            Buffers buf = new Buffers();

            buf.Send.AddRange(new byte[] { 0xFF, 0xB0 });
            buf.Send.AddRange(new byte[] { 0x00, blockNumber, blockSize });

            int code = ModWinsCard.SCardTransmit(HCard, ref pioSendRequest, ref buf.Send.ToArray()[0], buf.Send.Count, ref pioSendRequest, ref buf.Receive[0], ref buf.ReceiveLength);
            return code == ModWinsCard.SCARD_S_SUCCESS ? buf.Receive : null;
        }

        private void HaltTag()
        {
            Byte blockSize = 16;
            ModWinsCard.SCARD_IO_REQUEST pioSendRequest;
            pioSendRequest.dwProtocol = ActiveProtocol;
            pioSendRequest.cbPciLength = 8;
            Buffers buf = new Buffers();
            buf.Send.AddRange(new byte[] { 0xFF, 0x00, 0x00, 0x00, 0x03, 0xD4, 0x44, 0x01 });

            int code = ModWinsCard.SCardTransmit(HCard, ref pioSendRequest, ref buf.Send.ToArray()[0], buf.Send.Count, ref pioSendRequest, ref buf.Receive[0], ref buf.ReceiveLength);

            buf = new Buffers();
            buf.Send.AddRange(new byte[] { 0xFF, 0xC0, 0x00, 0x00, 0x05 });

            code = ModWinsCard.SCardTransmit(HCard, ref pioSendRequest, ref buf.Send.ToArray()[0], buf.Send.Count, ref pioSendRequest, ref buf.Receive[0], ref buf.ReceiveLength);

        }

        private bool Authenticate(Byte blockNumber)
        {
            ModWinsCard.SCARD_IO_REQUEST pioSendRequest;
            pioSendRequest.dwProtocol = ActiveProtocol;
            pioSendRequest.cbPciLength = 8;
            Buffers buf = new Buffers();
            AuthKeys authKeys = new AuthKeys(MifareAuthorizationKey);

            buf.Send.AddRange(new byte[] { 0xFF, 0x86, 0x00, 0x00, 0x05, 0x01, 0x00, blockNumber });
            //Key type: Key A = 0x60 or Key B = 0x61
            buf.Send.Add(authKeys.Key00.Type);

            //Key index = 0 or 1
            buf.Send.Add(authKeys.Key00.Number);

            int code = ModWinsCard.SCardTransmit(HCard, ref pioSendRequest, ref buf.Send.ToArray()[0], buf.Send.Count, ref pioSendRequest, ref buf.Receive[0], ref buf.ReceiveLength);

            return (code == 0) == !(code == 0 && buf.Receive[0] == 0x63);
        }

        private void LoadAuthKeys()
        {
            var ioReq = new ModWinsCard.SCARD_IO_REQUEST { dwProtocol = ActiveProtocol, cbPciLength = 8 };
            var ak = new AuthKeys(MifareAuthorizationKey);
            var buffers = new Buffers();
            buffers.Send.AddRange(new byte[] { 0xFF, 0x82, 0x00, 0x00, 0x06 });
            buffers.Send.AddRange(ak.Key00.Value);
            int nRet = ModWinsCard.SCardTransmit(HCard, ref ioReq, ref buffers.Send.ToArray()[0], buffers.Send.Count, ref ioReq, ref buffers.Receive[0], ref buffers.ReceiveLength);
        }

        public bool InitReaders()
        {
            int nCount = 0;

            if (ModWinsCard.SCardEstablishContext(ModWinsCard.SCARD_SCOPE_USER, 0, 0, ref HContext) == ModWinsCard.SCARD_S_SUCCESS)
            {
                //Get the total number of bytes to allocate it for list of readers
                if (ModWinsCard.SCardListReaders(HContext, null, null, ref nCount) == ModWinsCard.SCARD_S_SUCCESS)
                    ReadersList = new byte[nCount];

                //Create a list of readers installed on the system
                Readers = new List<string>(0);
                if (ModWinsCard.SCardListReaders(HContext, null, ReadersList, ref nCount) == ModWinsCard.SCARD_S_SUCCESS)
                    Readers = new List<string>(Encoding.ASCII.GetString(ReadersList).Split(new[] { '\0' })).FindAll(item => item.Length != 0);

                return Readers.Count > 0;
            }
            return false;
        }

        public bool ReaderConnect(string ReaderID)
        {
            if (IsConnected)
            {
                ModWinsCard.SCardDisconnect(HCard, ModWinsCard.SCARD_UNPOWER_CARD);
                IsConnected = false;
            }
            var retCode = ModWinsCard.SCardConnect(HContext, ReaderID, ModWinsCard.SCARD_SHARE_SHARED, ModWinsCard.SCARD_PROTOCOL_T0 | ModWinsCard.SCARD_PROTOCOL_T1, ref HCard, ref ActiveProtocol);
            IsConnected = (retCode == ModWinsCard.SCARD_S_SUCCESS || retCode == -2146434967);
            return IsConnected;
        }

        public bool CardInfo(string ReaderID)
        {
            var retValue = false;
            var dwState = 0;
            long cbAtrLen = 32;
            ATR.Length = Convert.ToInt32(cbAtrLen);
            if (ModWinsCard.SCardStatus(HCard, ReaderID, ref dwState, ref CardState, ref ActiveProtocol, ref ATR.Bytes[0], ref ATR.Length) == ModWinsCard.SCARD_S_SUCCESS)
            {
                return true;
            }
            return retValue;
        }

        private void InterpretATR()
        {
            var atrStraight = "";
            var atrHalf1 = "";
            var atrHalf2 = "";

            if (ATR.Length > 14)
            {
                atrStraight = "";
                atrHalf1 = "";
                atrHalf2 = "";
                for (int i = 7; i <= 11; i++)
                {
                    atrStraight = atrStraight + " " + String.Format("{0:X2}", ATR.Bytes[i]);
                }
                for (int i = 0; i <= 4; i++)
                {
                    var numbers = ATR.Bytes[i].ToString();
                    for (int k = 1; k <= 4; k++)
                    {
                        numbers = Convert.ToString(Convert.ToInt32(numbers) / 2);
                    }
                    if (i == 49 & numbers == "8")
                    {
                        atrHalf2 = atrHalf2 + "8X";
                        atrHalf1 = atrHalf1 + "8X";
                    }
                    else
                    {
                        if (i == 4)
                        {
                            atrHalf2 = atrHalf2 + " " + String.Format("{0:X2}", ATR.Bytes[i]);
                        }
                        else
                        {
                            atrHalf2 = atrHalf2 + " " + String.Format("{0:X2}", ATR.Bytes[i]);
                            atrHalf1 = atrHalf1 + " " + String.Format("{0:X2}", ATR.Bytes[i]);
                        }
                    }
                }

                var tagInfo = "";
                if (ATR.Bytes[12] == 3)
                {
                    if (ATR.Bytes[13] == 0xF0)
                    {
                        switch (ATR.Bytes[14])
                        {
                            case 0x11:
                                tagInfo = " FeliCa 212K";
                                break;
                            case 0x12:
                                tagInfo = " Felica 424K";
                                break;
                            case 0x04:
                                tagInfo = " Topaz";
                                break;
                        }

                    }
                }

                if (ATR.Bytes[12] == 3)
                {
                    if (ATR.Bytes[13] == 0)
                    {
                        switch (ATR.Bytes[14])
                        {
                            case 0x01:
                                tagInfo += " Mifare Standard 1K";
                                break;
                            case 0x02:
                                tagInfo += " Mifare Standard 4K";
                                break;
                            case 0x03:
                                tagInfo += " Mifare Ultra light";
                                break;
                            case 0x04:
                                tagInfo += " SLE55R_XXXX";
                                break;
                            case 0x06:
                                tagInfo += " SR176";
                                break;
                            case 0x07:
                                tagInfo += " SRI X4K";
                                break;
                            case 0x08:
                                tagInfo += " AT88RF020";
                                break;
                            case 0x09:
                                tagInfo += " AT88SC0204CRF";
                                break;
                            case 0x0A:
                                tagInfo += " AT88SC0808CRF";
                                break;
                            case 0x0B:
                                tagInfo += " AT88SC1616CRF";
                                break;
                            case 0x0C:
                                tagInfo += " AT88SC3216CRF";
                                break;
                            case 0x0D:
                                tagInfo += " AT88SC6416CRF";
                                break;
                            case 0x0E:
                                tagInfo += " SRF55V10P";
                                break;
                            case 0x0F:
                                tagInfo += " SRF55V02P";
                                break;
                            case 0x10:
                                tagInfo += " SRF55V10S";
                                break;
                            case 0x11:
                                tagInfo += " SRF55V02S";
                                break;
                            case 0x12:
                                tagInfo += " TAG IT";
                                break;
                            case 0x13:
                                tagInfo += " LRI512";
                                break;
                            case 0x14:
                                tagInfo += " ICODESLI";
                                break;
                            case 0x15:
                                tagInfo += " TEMPSENS";
                                break;
                            case 0x16:
                                tagInfo += " I.CODE1";
                                break;
                            case 0x17:
                                tagInfo += " PicoPass 2K";
                                break;
                            case 0x18:
                                tagInfo += " PicoPass 2KS";
                                break;
                            case 0x19:
                                tagInfo += " PicoPass 16K";
                                break;
                            case 0x1A:
                                tagInfo += " PicoPass 16KS";
                                break;
                            case 0x1B:
                                tagInfo += " PicoPass 16K(8x2)";
                                break;
                            case 0x1C:
                                tagInfo += " PicoPass 16KS(8x2)";
                                break;
                            case 0x1D:
                                tagInfo += " PicoPass 32KS(16+16)";
                                break;
                            case 0x1E:
                                tagInfo += " PicoPass 32KS(16+8x2)";
                                break;
                            case 0x1F:
                                tagInfo += " PicoPass 32KS(8x2+16)";
                                break;
                            case 0x20:
                                tagInfo += " PicoPass 32KS(8x2+8x2)";
                                break;
                            case 0x21:
                                tagInfo += " LRI64";
                                break;
                            case 0x22:
                                tagInfo += " I.CODE UID";
                                break;
                            case 0x23:
                                tagInfo += " I.CODE EPC";
                                break;
                            case 0x24:
                                tagInfo += " LRI12";
                                break;
                            case 0x25:
                                tagInfo += " LRI128";
                                break;
                            case 0x26:
                                tagInfo += " Mifare Mini";
                                break;
                        }
                    }
                    else
                    {
                        if (ATR.Bytes[13] == 0xFF)
                        {
                            switch ((ATR.Bytes[14]))
                            {
                                case 0x09:
                                    tagInfo += " Mifare Mini";
                                    break;
                            }
                        }

                    }
                }

            }

            if (ATR.Length == 11)
            {
                atrStraight = "";
                for (int i = 4; i <= 9; i++)
                {
                    atrStraight = atrStraight + " " + String.Format("{0:X2}", ATR.Bytes[i]);
                }
                if (atrStraight == " 06 75 77 81 02 80")
                {
                }
            }

            if (ATR.Length == 17)
            {
                atrStraight = "";
                if (atrStraight == "50122345561253544E3381C3")
                {
                }
            }

            atrHalf1 = "";
            atrHalf2 = "";
            if (atrHalf1 == "3B8X800150") { }
            else if (atrHalf2 == "3B8X8001") { }
        }

        private static class ATR
        {
            public static Byte[] Bytes = new Byte[257];
            public static int Length = 32;
            public static string ToString()
            {
                string Data = "";
                for (int i = 0; i < Length; i++)
                {
                    Data += String.Format("{0:X2}", Bytes[i]);
                }
                return Data;
            }
        }

        private class Buffers
        {
            public List<Byte> Send;
            public Byte[] Receive;
            public int SendLength;
            public int ReceiveLength;

            public Buffers()
            {
                Send = new List<byte>();
                Receive = new Byte[261 + 2];
                ReceiveLength = 262;
            }
        }

        private class AuthKeys
        {
            public Key Key00 = new Key();
            public Key Key01 = new Key();

            public struct Key
            {
                public Byte[] Value;
                public Byte Type;
                public Byte Number;
            }

            public AuthKeys(string key)
            {
                Key00.Number = 0;
                Key01.Number = 1;
                Key00.Value = new Byte[] { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF }; // Default key
                Key01.Value = new Byte[] { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF }; // Default key
                Key00.Type = 0x60; // Key A
                Key01.Type = 0x60; // Key A
                try
                {
                    var digits = new Digits.Digits();
                    Key00.Value = digits.FromHexString(key);
                }
                catch (Exception ex)
                {
                    Logger.RegisterMessage("", ex.Message);
                    Key00.Value = new Byte[] { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF }; // Default key
                }
            }
        }

    }
}

/*
 * A device-server driver that runs an external synchronization program on a schedule. Starting it
 * creates a send timer, a get timer and a one-second watchdog timer, all WinForms timers that tick
 * on the message loop. A send tick writes a command line into an ".args" file beside the
 * executable, runs the program hidden, waits for it and turns its exit code into a log entry or
 * server message. A get tick only sets the state to idle. Both send and get ticks share deviceBusy
 * so they never overlap, and each timer's Tag becomes true once its schedule is finished, which
 * lets the watchdog stop the server.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using JalreTia.Managers;
using System.Text.RegularExpressions;
using Timer = System.Windows.Forms.Timer;

namespace Warehouse.SummerCartDataExchange
{
    public class SummerCartDataExchange : DeviceServer
    {
        public const string SERVER_TYPE_NAME = "Summer Cart Data Exchange";

        private string folderToWrite;
        private string folderToWatch;

        /// <summary>
        /// Tag holds a bool: false while the schedule is still pending, true once it has run for
        /// the last time or was never started.
        /// </summary>
        private Timer SendDataTimer;
        private Timer GetDataTimer;

        /// <summary>
        /// Watchdog that stops the server once both the send and get schedules are finished.
        /// </summary>
        private Timer ThreadTimer;

        /// <summary>
        /// Shared by both tick handlers so only one transfer runs at a time; SendDataToERP pumps
        /// messages while waiting, so the other timer can tick during a send and must return early.
        /// </summary>
        private bool deviceBusy;

        private string ApplicationExchangeFolder;

        public SummerCartDataExchange()
        {
            _Usability = true;
            _AutoStart = true;
            _Enabled = true;
            _Interface = true;
            _ServerId = true;
            _ServerName = true;
            _ServerType = true;
            _Started = true;
            _StartTypeSendData = true;
            _StartTypeGetData = true;
            _TimeToGetData = true;
            _TimeToSendData = true;
            _SendDataInterval = true;
            _GetDataInterval = true;
            _GlobalExchangeFolder = true;
            _HTTPAddress = true;
            _GoodsGroupList = true;
            _UserLogin = true;
            _UserPassword = true;
            _OnlyTimeToGetData = true;
            _OnlyTimeToSendData = true;
            _MIPrice = true;
            _ServerObject = true;
            _UsePricesWithVAT = true;
            _ImageFolder = true;
            _TextFolder = true;
            _DocumentType = true;
            _Option1 = true;
            _Option2 = true;
            _Option3 = true;

            LicenseRequired = true;
            ExtendedLicenseRequired = true;

            // Only Sale and Order are offered; Sale also requires an object name at start and is
            // the only type that passes the option arguments.
            DocumentTypes = new List<MIOperation> { MIOperation.Sale, MIOperation.Order, };
            SupportedInterfaces = new List<Interfaces> { Interfaces.HTTP };

            Encoding.GetEncoding("utf-8");

            AssemblyVersion = Assembly.GetExecutingAssembly().GetName().ToString();

            // AppWorkingFolder is concatenated directly, so it must end with a separator for the
            // folder to be created inside it.
            ApplicationExchangeFolder = GlobalData.AppWorkingFolder + @"Exchange";
            if (!Directory.Exists(ApplicationExchangeFolder))
                Directory.CreateDirectory(ApplicationExchangeFolder);

            // Sent to the external program as -alt:1.
            AlternativeUnload = true;
        }

        /// <summary>
        /// Стартира работата на драйвера
        /// </summary>
        public override void StartWorking()
        {
            base.StartWorking();

            try
            {
                // Repeated calls while already started do nothing.
                if (!Started)
                {
                    // A Sale document cannot run without an object name, so the server logs the
                    // localized error and is put into the error state instead of starting.
                    if (DocumentType == MIOperation.Sale && string.IsNullOrEmpty(ServerObject.Trim()))
                    {
                        Logger.RegisterMessage(this, new Exception(GlobalData.TranslateManager.Localize("NoObjectSelected")));
                        StopWorking();
                        ServerActiveState = ServerActiveState.ServerError;
                    }
                    else
                    {
                        GlobalData.WHProInit(true);
                        // If initialization leaves WHPro null, the method returns with Started
                        // still false and no timers created.
                        if (GlobalData.WHPro == null)
                            return;

                        // Set before the timers exist so that StopWorking, called from a failing
                        // tick, actually stops them.
                        Started = true;

                        ThreadTimer = new Timer()
                        {
                            Interval = 1000,
                        };

                        // Ticks arrive through the message loop only after this method returns, so
                        // the watchdog cannot read the send and get timers before they are created
                        // below.
                        ThreadTimer.Tick += ThreadTimerTick;
                        ThreadTimer.Start();

                        InitializeConnection();

                        InitializeGetTimer();
                        Thread.Sleep(100);
                        InitializeSendTimer();

                        Logger.RegisterMessage(this, "Started");

                        // Prefix and suffix placeholders are resolved once per start.
                        GetSpecialSymbols();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure during start is logged and the server is stopped again.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }

            GC.Collect();
        }

        public override void StopWorking()
        {
            try
            {
                // Only acts on a started server, so calling it twice is harmless.
                if (Started)
                {
                    Started = false;
                    // Cleared so that a restart is not blocked by a busy flag left set by a tick
                    // that failed.
                    deviceBusy = false;

                    base.StopWorking();

                    ThreadTimer.Stop();
                    SendDataTimer.Stop();
                    GetDataTimer.Stop();

                    // Dropped so the next StartWorking builds fresh timers.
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

        public override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Инициализира връзката
        /// </summary>
        private void InitializeConnection()
        {
            GlobalData.WHProInit(true);
        }

        /// <summary>
        /// Инициализира таймера, който на определени интервали пробва да прати данни
        /// </summary>
        private void InitializeSendTimer()
        {
            // Cycle uses the interval in minutes, e.g. SendDataInterval 5 gives 300000 ms; every
            // other type polls once a minute so time-of-day checks see each minute.
            SendDataTimer = new Timer
            {
                Interval = (StartTypeSendData == StartTypes.Cycle) ? (SendDataInterval * 60 * 1000) : 60000,
                Tag = false,
            };
            // WithServerStart fires once, one second after start.
            if (StartTypeSendData == StartTypes.WithServerStart) SendDataTimer.Interval = 1000;
            SendDataTimer.Tick += SendDataTimerTick;
            // A schedule that never starts is marked finished at once, so the watchdog does not
            // wait for it.
            if (StartTypeSendData != StartTypes.DoNotStart) 
                SendDataTimer.Start();
            else 
                SendDataTimer.Tag = true;
        }

        /// <summary>
        /// Инициализира таймера, който на определени интервали пробва да получи данни
        /// </summary>
        private void InitializeGetTimer()
        {
            // Same scheduling rules as the send timer, driven by the get settings.
            GetDataTimer = new Timer
            {
                Interval = (StartTypeGetData == StartTypes.Cycle) ? (GetDataInterval * 60 * 1000) : 60000,
                Tag = false,
            };
            if (StartTypeGetData == StartTypes.WithServerStart) GetDataTimer.Interval = 1000;
            GetDataTimer.Tick += GetDataTimerTick;
            if (StartTypeGetData != StartTypes.DoNotStart) 
                GetDataTimer.Start();
            else 
                GetDataTimer.Tag = true;
        }

        /// <summary>
        /// Таймер, който изпраща данните чрез метода SendDataToERP;
        /// Вътре е вграден както еднократно пускане, така и периодично, както и пускане по определен зададен час на деня;
        /// Потребителят може да го конфигурира през менюто за настройки на драйвера;
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SendDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Returns without stopping the timer, so the tick simply retries at the next
                // interval.
                if (deviceBusy) return;

                deviceBusy = true;
                // Stopped while the transfer runs so ticks do not pile up; each case below decides
                // whether to restart it.
                SendDataTimer.Stop();
                switch (StartTypeSendData)
                {
                    // Runs once and marks the schedule finished; the timer stays stopped.
                    case StartTypes.WithServerStart:
                        SendDataToERP();
                        SendDataTimer.Tag = true;
                        break;
                    case StartTypes.Cycle:
                        SendDataToERP();
                        SendDataTimer.Start();
                        break;
                    // Compares hour and minute only, e.g. a TimeToSendData of 14:30 matches on the
                    // one-minute poll that lands between 14:30:00 and 14:30:59, so the send
                    // normally happens once a day.
                    case StartTypes.EveryDayAtExactTime:
                        if (DateTime.Now.ToString("HH:mm") == TimeToSendData.ToString("HH:mm"))
                            SendDataToERP();

                        SendDataTimer.Start();
                        break;
                    // Date and minute must both match; after the single run the schedule is
                    // finished, otherwise polling continues.
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToSendData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            SendDataToERP();
                            SendDataTimer.Tag = true;
                        }
                        else
                            SendDataTimer.Start();

                        break;
                }
                // Reset only on normal completion; after an exception StopWorking clears it.
                deviceBusy = false;
            }
            catch (Exception ex)
            {
                // A failure in any transfer stops the whole server, not just this timer.
                Logger.RegisterMessage(this, ex);
                StopWorking();
            }
        }

        /// <summary>
        /// Таймер, който получава данните чрез метода GetDataFromERP;
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void GetDataTimerTick(object sender, EventArgs e)
        {
            try
            {
                // Mirrors the send handler, using the get schedule and the same shared busy flag.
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
                        if (DateTime.Now.ToString("HH:mm") == TimeToGetData.ToString("HH:mm"))
                            GetDataFromERP();

                        GetDataTimer.Start();
                        break;
                    case StartTypes.ExactDateTime:
                        if (DateTime.Now.ToString("dd/MM/yyyy HH:mm") == TimeToGetData.ToString("dd/MM/yyyy HH:mm"))
                        {
                            GetDataFromERP();
                            GetDataTimer.Tag = true;
                        }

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
            // Stopped during the check so a slow StopWorking cannot receive another watchdog tick.
            ThreadTimer.Stop();

            // E.g. send set to WithServerStart and get set to DoNotStart: after the first send
            // both Tags are true and the next watchdog tick stops the server.
            if ((bool)SendDataTimer.Tag && (bool)GetDataTimer.Tag)
            {
                StopWorking();

                return;
            }
            ThreadTimer.Start();
        }

        private void GetSpecialSymbols()
        {
            if (UsePrefixes)
            {
                // Any <Default> token clears the whole prefix, unlike the suffix, where only the
                // token is removed.
                if (Prefix.Contains("<Default>"))
                {
                    Prefix = "";
                }
                if (Prefix.Contains("<CHR"))
                {
                    // Each <CHRn> token with one to three decimal digits becomes the character
                    // with that code, e.g. "<CHR65>" becomes "A".
                    var reg = new Regex(@"<CHR(?<code>\d{1,3})>");
                    // The matches come from the original string, while each replacement rewrites
                    // the first remaining token in the updated one, so every original token is
                    // replaced in order.
                    for (var m = reg.Match(Prefix); m.Success; m = m.NextMatch())
                        Prefix = reg.Replace(Prefix, ((char)Convert.ToInt32(m.Groups["code"].Value)).ToString(), 1);
                }
            }
            else Prefix = "";

            if (UseSuffixes)
            {
                if (Suffix.Contains("<Default>"))
                {
                    // Only the token text is removed; the rest of the suffix is kept.
                    Suffix = Suffix.Replace("<Default>", "");
                }
                if (Suffix.Contains("<CHR"))
                {
                    var reg = new Regex(@"<CHR(?<code>\d{1,3})>");
                    for (var m = reg.Match(Suffix); m.Success; m = m.NextMatch())
                        Suffix = reg.Replace(Suffix, ((char)Convert.ToInt32(m.Groups["code"].Value)).ToString(), 1);
                }
            }
            else Suffix = "";
        }

        /// <summary>
        /// Записва настройките за синхронизация във файл и стартира програмата за синхронизация
        /// </summary>
        void SendDataToERP()
        {
            if (!HTTPAddress.StartsWith("http://", StringComparison.OrdinalIgnoreCase) &&
                !HTTPAddress.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
                HTTPAddress = "http://" + HTTPAddress;

            // Empty folders fall back to the common application data path, and the property keeps
            // that value.
            if (string.IsNullOrEmpty(ImageFolder)) ImageFolder = Application.CommonAppDataPath;
            if (string.IsNullOrEmpty(TextFolder)) TextFolder = Application.CommonAppDataPath;

            // Each argument carries its own leading space, so plain concatenation gives one line
            // and absent options add nothing. The groups list loses its first and last character,
            // so it must be at least two characters long. Spaces in folders, object and options
            // become '!' because arguments are separated by spaces. -lang joins the upper-cased
            // two-letter culture with the document type as two digits, e.g. culture "bg-BG" and
            // type value 1 give "BG01".
            var args = new[]
            {
                " -sync",
                " -agent:Warehouse",
                " -groups:" + GoodsGroupsIDList.Substring(1, GoodsGroupsIDList.Length - 2),
                " -http:" + HTTPAddress.TrimEnd('/'),
                " -user:" + UserLogin,
                " -password:" + UserPassword,
                " -imgfolder:" + ImageFolder.Replace(' ', '!'),
                " -price:" + MIPrice.ToString(),
                " -usevat:" + UsePricesWithVAT.ToString(),
                " -object:" + ServerObject.Trim().Replace(' ', '!'),
                " -lang:" + GlobalData.GetApplicationProperty("Culture", Thread.CurrentThread.CurrentCulture.Name).Substring(0, 2).ToUpper() + ((int)DocumentType).ToString("00"),
                " -used:" + (int)Usability,
                (DocumentType == MIOperation.Sale) ? (string.IsNullOrEmpty(Option1) ? "" : (" -option1:" + Option1.Replace(' ', '!'))) : "",
                (DocumentType == MIOperation.Sale) ? (string.IsNullOrEmpty(Option2) ? "" : (" -option2:" + Option2.Replace(' ', '!'))) : "",
                (DocumentType == MIOperation.Sale) ? (string.IsNullOrEmpty(Option3) ? "" : (" -option3:" + Option3.Replace(' ', '!'))) : "",
                " -txtfolder:" + TextFolder.Replace(' ', '!'),
                AlternativeUnload ? " -alt:1" : " -alt:0"
            };

            const string inputExeFilePath = @"Third Party Drivers\SummerCart\Warehouse.SummerCartSynchronization.exe";

            var exePath = GlobalData.AppWorkingFolder + inputExeFilePath.Replace('\\', Path.DirectorySeparatorChar); // Mono looks for the program's assemblies beside the last '/'

            // The arguments reach the program only through this file; the process is started with
            // no command-line arguments.
            var fileArgsPath = exePath + ".args";

            var csFullArguments = String.Empty;

            foreach (var arg in args)
                csFullArguments += arg;

            // Overwritten on every run, so stale arguments never remain.
            File.WriteAllText(fileArgsPath, csFullArguments);

            try
            {
                // Prepare the process to run
                var start = new ProcessStartInfo
                {
                    // Enter the executable to run, including the complete path
                    FileName = exePath,
                    // Do you want to show a console window?
                    WindowStyle = ProcessWindowStyle.Hidden,
                    CreateNoWindow = true
                };

                // Removed before each run so that exit code -1 reports only this run's errors.
                if (File.Exists(Application.StartupPath + @"\Logs\Errors.log"))
                    File.Delete(Application.StartupPath + @"\Logs\Errors.log");
                // Run the external process & wait for it to finish
                using (var proc = Process.Start(start))
                {
                    // Waits while pumping messages, keeping the UI responsive; other timer ticks
                    // can fire here and are held off by deviceBusy.
                    while (!proc.HasExited)
                        Application.DoEvents();

                    // Retrieve the app's exit code
                    var code = proc.ExitCode;
                    if (code == 255 || code == 254) code -= 256; // a Unix exit status is one byte: -1 and -2 come as 255 and 254

                    var message = "";

                    // 0 is success, -1 logs the program's error file, -2 logs an invalid HTTP
                    // address, and any other code is shown in ServerMessage with the code
                    // appended.
                    switch (code)
                    {
                        case 0:
                            break;
                        case -1:
                            // If the program exits with -1 without writing the log, ReadAllText
                            // throws and the catch below logs that instead.
                            message = File.ReadAllText(Application.StartupPath + @"\Logs\Errors.log");
                            var error = new Exception(message);
                            Logger.RegisterMessage(this, error);
                            break;
                        case -2:
                            message = "Http address is invalid";
                            var error2 = new Exception(message);
                            Logger.RegisterMessage(this, error2);
                            break;
                        default:
                            ServerMessage = string.Format("Поръчки {0}", code);
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Launch failures are logged, and the state is still set to idle afterwards.
                Logger.RegisterMessage(this, ex);
            }

            ServerActiveState = ServerActiveState.Idle;
        }

        void GetDataFromERP()
        {
            // Getting data performs no transfer; it only returns the server state to idle.
            ServerActiveState = ServerActiveState.Idle;
        }

        public override string ToString()
        {
            // The server is displayed by its type name.
            return SERVER_TYPE_NAME;
        }
    }
}

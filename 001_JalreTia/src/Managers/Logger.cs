using System;
using System.IO;
using System.Text;

namespace JalreTia.Managers
{
    /// <summary>
    /// Program log: every message is appended as one line (time, sender, text) to UtilityCenter.log
    /// in GlobalData.AppWorkingFolder. Thread-safe; a failing write never reaches the caller.
    /// </summary>
    public class Logger
    {
        public const string LogFileName = "UtilityCenter.log";

        private static readonly object _sync = new object();
        private static Logger _instance;

        private Logger()
        {
        }

        public static Logger Instance()
        {
            lock (_sync)
            {
                if (_instance == null)
                {
                    _instance = new Logger();
                }
                return _instance;
            }
        }

        /// <summary>
        /// Full name of the log file: AppWorkingFolder, or the program folder while it is not set yet.
        /// </summary>
        public static string LogFilePath
        {
            get
            {
                string folder = GlobalData.AppWorkingFolder;
                if (String.IsNullOrEmpty(folder))
                {
                    folder = AppDomain.CurrentDomain.BaseDirectory;
                }
                return Path.Combine(folder, LogFileName);
            }
        }

        public static void RegisterMessage(object sender, string message)
        {
            Write(sender, message ?? "");
        }

        public static void RegisterMessage(object sender, Exception ex)
        {
            Write(sender, ex == null ? "" : ex.ToString());
        }

        private static void Write(object sender, string text)
        {
            string line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) +
                          "\t" + SenderName(sender) + "\t" + text.Replace("\r\n", "\n").Replace("\n", Environment.NewLine + "\t") +
                          Environment.NewLine;
            lock (_sync)
            {
                try
                {
                    string path = LogFilePath;
                    string folder = Path.GetDirectoryName(path);
                    if (!String.IsNullOrEmpty(folder) && !Directory.Exists(folder))
                    {
                        Directory.CreateDirectory(folder);
                    }
                    File.AppendAllText(path, line, Encoding.UTF8);
                }
                catch (Exception)
                {
                    try
                    {
                        File.AppendAllText(Path.Combine(Path.GetTempPath(), LogFileName), line, Encoding.UTF8);
                    }
                    catch (Exception)
                    {
                    }
                }
            }
        }

        private static string SenderName(object sender)
        {
            if (sender == null) return "";
            if (sender is string) return (string)sender;
            try
            {
                string name = sender.ToString();
                return String.IsNullOrEmpty(name) ? sender.GetType().FullName : name;
            }
            catch (Exception)
            {
                return sender.GetType().FullName;
            }
        }
    }
}

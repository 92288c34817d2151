/*
 * Writes diagnostic text lines to a log file and, when asked, to the Windows Event Log under one
 * fixed source name. Initialize reads settings from a Logging subkey under HKEY_LOCAL_MACHINE,
 * builds a timestamped file path, opens the file for appending and writes a banner. The
 * constructor runs Initialize, and Log runs it again whenever the initialized flag is false. Log
 * maps the severity string to an event entry type, then WriteLogFile appends a formatted line
 * under the shared static lock and suspends file logging once the file reaches its size limit.
 * CloseLog clears initialized, closes the stream, appends a stop line and records the close in the
 * event log.
 */
using System;
using System.IO;
using System.Reflection;
using System.Globalization;
using System.Security.Principal;
using System.ComponentModel;
using System.Xml.Serialization;
using Microsoft.Win32;
using System.Diagnostics;
using System.Threading;

namespace Lanvarel.alpha400Net
{
    /// <summary>
    /// Deriving from MarshalByRefObject lets an instance be used by reference across AppDomain
    /// boundaries instead of being copied.
    /// </summary>
    internal class InternalLogger : MarshalByRefObject
    {
        /// <summary>
        /// Source name given to both the long-lived _eventLog and the temporary EventLog created in
        /// CloseLog.
        /// </summary>
        const string EventSourceName = "Lanvarel ECR Alpha-400K";

        /// <summary>
        /// Created in Initialize; it stays null if Initialize fails before that point, and every
        /// use checks for null first.
        /// </summary>
        EventLog _eventLog;

        /// <summary>
        /// Gates all file writes in WriteLogFile. Initialize sets it from the registry "Enabled"
        /// value only while it is false. It is cleared by an invalid Location, an IOException while
        /// opening, or the size limit being reached.
        /// </summary>
        public bool enabled;
        /// <summary>
        /// Set by Initialize right after the event log is created, before any registry read, so Log
        /// does not retry Initialize even when file logging ends up disabled. CloseLog clears it.
        /// </summary>
        bool initialized;

        StreamWriter LogStream;
        /// <summary>
        /// Default limit of 10 * 1024 * 1024 bytes (10 MB), kept when the MaxLogFileSizeMB registry
        /// value is missing, zero or unreadable.
        /// </summary>
        long LogFileMaxSize = 10485760;
        /// <summary>
        /// Empty means no log file was chosen; CloseLog writes the stop line and the close event
        /// only when this is non-empty.
        /// </summary>
        string LogFilePath = "";
        string ProcessName = "";

        /// <summary>
        /// Static, so every instance shares one lock for lazy initialization, closing and writing
        /// lines.
        /// </summary>
        static object syncRoot = new Object();
        /// <summary>
        /// Callers pass these exact strings. Log compares them by value to pick the event entry
        /// type, and the padding to seven characters keeps the file columns aligned.
        /// </summary>
        public static string[] severityTable = new string[] { 
            "ERROR  ",
            "WARNING",
            "INFO   "
            };

        /// <summary>
        /// Opened under HKEY_LOCAL_MACHINE by Initialize.
        /// </summary>
        public static string RegistryPath
        {
            get
            {
                return EcrExplorer.RegistryKey + "\\" + "Logging";
            }
        }

        /// <summary>
        /// Exceptions from Initialize other than IOException and Win32Exception propagate out of
        /// the constructor.
        /// </summary>
        public InternalLogger()
        {
            Initialize();
        }


        // Close
        public void CloseLog()
        {
            lock (syncRoot)
            {
                StreamWriter sw = null;
                
                // Closing an uninitialized logger does nothing, so repeated calls are harmless.
                if (initialized)
                {
                    // Clearing the flag first means the next Log call runs Initialize again.
                    initialized = false;

                    if (LogStream != null)
                    {
                        try
                        {
                        }
                        finally
                        {
                            LogStream.Close();
                        }

                        // With the stream null, WriteLogFile skips writing even if enabled is
                        // still true.
                        LogStream = null;
                    }

                    if (LogFilePath.Length > 0)
                    {
                        // The stop line is skipped when logging was suspended, for example after
                        // the size limit was hit.
                        if (enabled)
                        {
                            sw = null;

                            try
                            {
                                // The file is reopened in append mode because LogStream was closed
                                // above.
                                sw = File.AppendText(LogFilePath);
                                // Add log stop clause and flush file
                                sw.WriteLine("=== Logging stopped at:\t" +
                                    DateTime.Now.ToString("G",
                                    CultureInfo.CurrentUICulture) + " ===");
                            }
                            finally
                            {
                                if (sw != null)
                                {
                                    sw.Close();
                                }
                            }
                        }

                        using (EventLog el = new EventLog())
                        {
                            // Add event to event log
                            el.Source = EventSourceName;
                            // The event log may be full.  Just ignore it.
                            try
                            {
                                el.WriteEntry("Closed log file: " +
                                    LogFilePath, EventLogEntryType.Information);
                            }
                            catch (Win32Exception)
                            {
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The "u" pattern formats the value as given, without time zone conversion, and ends with
        /// a Z. Colons become hyphens so the text can be part of a file name.
        /// </summary>
        static string getTimeStamp()
        {
            return DateTime.Now.ToString("u", CultureInfo.CurrentUICulture).
                Replace(":", "-");      // to make the filename valid
        }

        /// <summary>
        /// Order matters: the temp path and process name come first, then the event log, then the
        /// registry Location before Name because Name builds on the resolved directory, and the
        /// file is opened last.
        /// </summary>
        void Initialize()
        {
            string TempPath = "";

            // Set TempPath to the user's directory that contains temporary files
            try
            {
                // A SecurityException leaves TempPath empty, which triggers the fallback below.
                TempPath = Path.GetTempPath();
            }
            catch (System.Security.SecurityException)
            {
            }

            // GetTempPath() does not work when Alpha-400K is a Windows service.
            if (TempPath.Length == 0)
            {
                TempPath =
                    Environment.GetFolderPath(Environment.SpecialFolder.
                    ApplicationData);
            }

            try
            {
                // Set process name
                Process process = Process.GetCurrentProcess();
                try
                {
                    // MainModule can throw, for example when access is denied. ModuleName includes
                    // the extension, while the ProcessName fallback does not.
                    ProcessName = process.MainModule.ModuleName;
                }
                catch (Exception)
                {
                    ProcessName = process.ProcessName;
                }

                // Open event log
                _eventLog = new EventLog();
                _eventLog.Source = EventSourceName;
                // Marked initialized even though the file is not open yet, so an early return
                // below still counts as initialized.
                initialized = true;

                // get logging registry parameters
                using (RegistryKey Log = Registry.LocalMachine.
                    OpenSubKey(RegistryPath))
                {
                    // With no Logging key, every default stays in place: enabled keeps its current
                    // value and no path or size is read.
                    if (Log != null)
                    {
                        object value;
                        string location;
                        string name;
                        uint MaxLogFileSizeMB;

                        // Must get location first

                        // get file location, if any
                        location = (string)Log.GetValue("Location");
                        if (location != null && location.Length > 0)
                        {
                            TempPath =
                                Environment.ExpandEnvironmentVariables(location);

                            // A Location that does not exist disables file logging and returns,
                            // leaving initialized true, so Log will not retry until CloseLog runs.
                            if (!Directory.Exists(TempPath))
                            {
                                enabled = false;

                                _eventLog.WriteEntry("The registry key : " +
                                    Log.ToString() +
                                    " contains an invalid log file location: " +
                                    TempPath +
                                    ".  No log file will be created.", EventLogEntryType.Error);

                                LogFilePath = "";
                                return;
                            }
                        }

                        // get file name, if any
                        name = (string)Log.GetValue("Name");
                        // Without a Name, the path is built later from the process name, and only
                        // if logging is enabled.
                        if (name != null && name.Length > 0)
                        {
                            // A name that fails validation falls back to the process name, and the
                            // substitution is reported as an error event.
                            if (!IsFileNameValid(name))
                            {
                                LogFilePath = TempPath + "\\" +
                                        ProcessName +
                                        "(" + getTimeStamp() + ")" +
                                        ".txt";

                                _eventLog.WriteEntry("The registry key : " +
                                    Log.ToString() +
                                    " contains an invalid log file name: " +
                                    name + ".  " +
                                    LogFilePath + " will be used instead.", EventLogEntryType.Error);
                            }
                            else
                            {
                                // For example, a Name of "ecr" with directory C:\Logs gives
                                // C:\Logs\ecr(<timestamp>).txt.
                                LogFilePath = TempPath + "\\" +
                                    name +
                                    "(" + getTimeStamp() + ")" +
                                    ".txt";
                            }
                        }

                        // Only an int (REG_DWORD) value counts; a string "1" leaves logging off.
                        // Once true, the flag is not re-read on later initializations.
                        if (!enabled)
                        {
                            value = Log.GetValue("Enabled");
                            if (value != null)
                            {
                                if (value is int)
                                {
                                    if ((int)value != 0)
                                    {
                                        enabled = true;
                                    }
                                }
                            }
                        }

                        // Returns zero when the value is missing or unreadable, which keeps the
                        // default limit.
                        MaxLogFileSizeMB =
                            ReadDWORDValue(Log, "MaxLogFileSizeMB");

                        // Maximum log file size.  Zero means unlimited.
                        if (MaxLogFileSizeMB > 0)
                        {
                            // The long cast keeps the multiplication in 64 bits; for example 5
                            // gives 5 * 1024 * 1024 = 5242880 bytes.
                            LogFileMaxSize =
                                (long)MaxLogFileSizeMB * 1024 * 1024;
                        }
                    }
                }

                if (enabled)
                {
                    // Default path when no Name was given: <dir>\<process name>(<timestamp>).txt.
                    if (LogFilePath.Length == 0)
                    {
                        LogFilePath = TempPath + "\\" +
                            ProcessName +
                            "(" + getTimeStamp() + ")" +
                            ".txt";
                    }

                    LogFilePath = Path.GetFullPath(LogFilePath);

                    // open log file

                    try
                    {
                        // AppendText creates the file or appends to an existing one.
                        LogStream = File.AppendText(LogFilePath);
                    }
                    catch (System.IO.IOException)
                    {
                        // On an IOException, for example a file locked by another process, "(2)"
                        // is inserted before the extension, so x(t).txt becomes x(t)(2).txt. If
                        // that also fails, the outer catch disables logging.
                        LogFilePath =
                            Path.Combine(Path.GetDirectoryName(LogFilePath),
                            Path.GetFileNameWithoutExtension(LogFilePath) +
                            "(2)" + Path.GetExtension(LogFilePath));
                        LogStream = File.AppendText(LogFilePath);
                    }
                    // AutoFlush pushes each line to disk at once, which keeps BaseStream.Length
                    // current for the size check in WriteLogFile.
                    LogStream.AutoFlush = true;

                    initialized = true;

                    _eventLog.
                        WriteEntry("Opened log file: " + LogFilePath,
                        EventLogEntryType.Information);

                    WindowsPrincipal principal = new
                        WindowsPrincipal(WindowsIdentity.GetCurrent());
                    // add entry for beginning of logging

                    //Log an initial banner
                    LogStream.
                        WriteLine("=== Logging started at:\t" +
                        DateTime.Now.ToString("G", CultureInfo.CurrentUICulture) +
                        " ===");
                    LogStream.WriteLine("Current user:      " +
                        principal.Identity.Name);
                    LogStream.WriteLine("Computer name:     " +
                        Environment.MachineName);
                    LogStream.WriteLine("OS version:        " +
                        Environment.OSVersion);
                    LogStream.WriteLine(".Net runtime:      " +
                        Environment.Version);
                    LogStream.WriteLine("Process Id:        " + process.Id);

                    LogStream.WriteLine("Thread Id:         " +
                        Thread.CurrentThread.ManagedThreadId);
                    LogStream.
                        WriteLine("Max log file size: " +
                        LogFileMaxSize.ToString(CultureInfo.InvariantCulture) +
                        " bytes");

                    LogStream.WriteLine("A400N assembly:     " +
                        Assembly.GetExecutingAssembly().FullName);

                    // Reading MainModule can throw Win32Exception; the version block is then left
                    // out of the banner.
                    try
                    {
                        LogStream.WriteLine(process.
                            MainModule.FileVersionInfo.ToString());
                    }
                    catch (Win32Exception)
                    {
                    }

                    // Header describing the layout of the lines that WriteLogFile writes.
                    LogStream.WriteLine("\r\n[<TimeStamp>, <ThreadId>, <Severity>] <Caller>] <Message>");
                }
            }
            catch (Exception ex)
            {
                // A failure to open the file disables file logging and clears the path, so
                // CloseLog writes neither a stop line nor a close event.
                if (ex is IOException)
                {
                    enabled = false;

                    if (_eventLog != null)
                    {
                        _eventLog.
                            WriteEntry("Unable to open log file: " +
                            LogFilePath + ".  No log file will be created.  Reason: " +
                            ex.Message, EventLogEntryType.Error);
                    }

                    LogFilePath = "";
                }
                else if (!(ex is Win32Exception))
                {
                    if (_eventLog != null)
                    {
                        _eventLog.
                            WriteEntry(ex.ToString() +
                            " Exception occurred in Logger.Initialize(): " +
                            ex.Message, EventLogEntryType.Error);
                    }
                    throw;
                }
            }

        }


        /// <summary>
        /// Rejects null or empty names, names starting with a dot, characters the platform forbids,
        /// and path or wildcard characters. For example "app" passes, while ".app" and "a/b" fail.
        /// </summary>
        static bool IsFileNameValid(string filename)
        {
            bool isValid;

            isValid = (filename != null) && (filename.Length != 0);

            if (isValid)
            {
                if (filename.StartsWith(".", StringComparison.Ordinal))
                    isValid = false;
            }

            if (isValid)
            {
                if (-1 != filename.IndexOfAny(Path.GetInvalidFileNameChars()))
                    isValid = false;
            }

            if (isValid)
            {
                if (-1 != filename.IndexOfAny("\\/:*?\"<>|".ToCharArray()))
                    isValid = false;
            }

            return isValid;
        }


        // ===================
        // Logging methods
        // ===================

        public void Log(string severity,
            string caller,
            string message,
            bool eventLog)
        {
            // Initializes lazily, optionally writes an event log entry, then always hands the
            // message to WriteLogFile, which does nothing while file logging is disabled.
            EventLogEntryType entryType;

            // Open log file if not already open.

            if (!initialized)
            {
                // Double-checked locking: the inner test stops two threads that both saw false
                // from running Initialize twice.
                lock (syncRoot)     // matches C# exapmle in .Net docs.
                {
                    if (!initialized)
                    {
                        Initialize();
                    }
                }
            }

            // Log Event Log entry
            if (eventLog && _eventLog != null)
            {
                // Compares by value, so only the exact padded strings map to Error or Warning; any
                // other string becomes Information.
                if (severityTable[0] == severity)     // ERROR
                {
                    entryType = EventLogEntryType.Error;
                }
                else if (severityTable[1] == severity)        // WARNING
                {
                    entryType = EventLogEntryType.Warning;
                }
                else
                {
                    entryType = EventLogEntryType.Information;
                }

                // The event log may be full.  Just ignore it.
                try
                {
                    _eventLog.WriteEntry(message, entryType);
                }
                catch (Win32Exception ex)
                {
                    // A failed event log write, for example on a full log, is recorded in the file
                    // as an ERROR instead of being thrown.
                    WriteLogFile(severityTable[0], "Logger",
                        "Exception writing Event Log: " + ex.Message);
                }
            }

            // Log text file entry
            WriteLogFile(severity, caller, message);
        }

        /// <summary>
        /// Reads a REG_DWORD.  Returns zero if the registry value, stored as a
        /// REG_DWORD, contains invalid hex digits.
        /// </summary>
        /// <returns>unsigned int value of REG_DWORD stored in the registry,
        /// or zero if the registry value is missing or contains
        /// invalid hex digits</returns>
        static uint ReadDWORDValue(RegistryKey rk, string value)
        {
            uint u = 0;
            object o;
            string s;

            // Do not throw exception if value cannot be read.  Instead, return
            // a zero.
            o = rk.GetValue(value);
            if (o == null)
            {
                return 0;
            }

            // o could be an int from a REG_DWORD or a string from a REG_SZ

            try
            {
                // A REG_DWORD comes back as a signed int. Printing it as hex and parsing that as
                // uint keeps the bits, so -1 becomes "ffffffff", which is 4294967295.
                if (o is int)
                {
                    return uint.
                        Parse(string.Format(CultureInfo.InvariantCulture,
                        "{0:x}",(int)o),
                        NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                }
                else
                {
                    // A REG_SZ is parsed as decimal, not hex. "12" gives 12, while "abc" or "-1"
                    // throws, is caught, and yields zero. Any other value type also yields zero.
                    s = o as string;
                    if (s != null)
                    {
                        u = uint.Parse(s,
                            NumberStyles.Integer, CultureInfo.InvariantCulture);
                    }
                }
            }
            catch (FormatException)
            {
            }
            catch (OverflowException)
            {
            }

            return u;
        }

        /// <summary>
        /// Lines have the form [time&lt;TAB&gt;threadId right-aligned in
        /// 5&lt;TAB&gt;severity&lt;TAB&gt;caller]&lt;TAB&gt;message.
        /// </summary>
        void WriteLogFile(string severity,
            string caller, string message)
        {
            // Checked outside the lock, so a line may still be attempted right after another
            // thread suspends logging; the null check on LogStream covers a closed stream.
            if (enabled)
            {
                try
                {
                    lock (syncRoot)
                    {
                        if (LogStream != null)
                        {
                            LogStream.WriteLine("[{0}\t{1,5}\t{2}\t{3}]\t{4}",
                                DateTime.Now.ToString("G", CultureInfo.CurrentUICulture),
                                Thread.CurrentThread.ManagedThreadId, severity,
                                caller, message);

                            // The check runs after the write, so the file can exceed the limit by
                            // the last line plus the suspension notice.
                            if (LogStream.BaseStream.Length >= LogFileMaxSize)
                            {
                                // From here on only event log entries are written; Initialize does
                                // not set enabled again while it is false unless the registry says
                                // so.
                                enabled = false;

                                message =
                                    "Logging will be suspended because the maximum log file size was reached.  The maximum log file size is specified in the registry key: " +
                                    EcrExplorer.RegistryKey + "\\Logging\\MaxLogFileSizeMB";

                                
                                if (_eventLog != null)
                                {
                                    _eventLog.WriteEntry(message,
                                        EventLogEntryType.Information);
                                }
                                

                                // The suspension notice is the last line in the file and uses the
                                // WARNING severity.
                                LogStream.WriteLine("[{0}\t{1,5}\t{2}\t{3}]\t{4}",
                                    DateTime.Now.ToString("G", CultureInfo.CurrentUICulture),
                                    Thread.CurrentThread.ManagedThreadId,
                                    severityTable[1], "Logger", message);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // IO errors are reported to the event log and not rethrown, so logging never
                    // fails the caller for disk problems. Other exceptions propagate through Log.
                    if (ex is IOException)
                    {
                        // ignore exception for IO errors and then log in event
                        // log if log is available
                        if (_eventLog != null)
                        {
                            _eventLog.
                                WriteEntry("Unable to write to log file: " +
                                LogFilePath + ".  Reason: " + ex.Message,
                                EventLogEntryType.Error);
                        }
                    }
                    else
                    {
                        if (_eventLog != null)
                        {
                            _eventLog.
                                WriteEntry("Caught Exception in Logger.Log(): " +
                                ex.Message, EventLogEntryType.Error);
                        }
                        throw;
                    }
                }
            }
        }
    }
}

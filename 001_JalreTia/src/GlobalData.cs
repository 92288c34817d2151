/*
 * Holds the application's shared state in static fields and builds it at startup, with one
 * instance kept as a singleton. Instance opens a per-application config file beside the common
 * data folder, sets up cultures, and then scans the DeviceDrivers folder. It loads every assembly
 * marked "UC Module" and registers each server type in it that declares SERVER_TYPE_NAME.
 * COMInstance is a lighter path that opens a fixed config file and goes straight to the warehouse
 * setup. WHProInit loads partner, object and goods-group name lists for the UI, and the helpers
 * cover settings, serial port names, encodings and digit filtering.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO.Ports;
using System.Configuration;
using System.IO;
using System.Text.RegularExpressions;
using JalreTia.Managers;
using System.Data;
using System.Windows.Forms;
using Telbebex.CommonLibrary;
using System.Reflection;
using System.Globalization;
using System.Threading;

namespace JalreTia
{
    public class GlobalData : IDisposable
    {
        private bool disposed = false;
        /// <summary>
        /// The flag is set before Dispose(false) runs, so a finalizer that follows an explicit
        /// Dispose returns at once. Any exception is swallowed so finalization cannot throw.
        /// </summary>
        ~GlobalData()
        {
            if (disposed) return;
            try
            {
                disposed = true;
                Dispose(false);
            }
            catch { }
        }
        /// <summary>
        /// Disposing a second time does nothing because the flag is checked first. SuppressFinalize
        /// stops the finalizer from running later.
        /// </summary>
        public void Dispose()
        {
            if (disposed) return;
            try
            {
                disposed = true;
                Dispose(true);
                GC.SuppressFinalize(this);
            }
            catch { }
        }

        private void Dispose(bool disposing)
        {
            if (disposing)
            {
                //disposed managed objects
            }
            DisposeFields(this);
        }

        private static void DisposeFields(object obj)
        {
            FieldInfo[] fields = obj.GetType().GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);

            foreach (FieldInfo f in fields)
            {
            }
        }
        /// <summary>
        /// The singleton returned by Instance, COMInstance and _Instance. It stays null until one
        /// of the first two has run.
        /// </summary>
        private static GlobalData m_DATA;

        #region Variables

        public static string CurrentSection = "";
        public static SectionManager SectionManager;

        public static Configuration Config;
        public static List<Client> CurrentClientCollection;

        public static Dictionary<string, Type> ServerDictionary;
        public static List<DeviceServer> ServerCollection;
        public static ServerManager ServerManager;
        public static DictionaryResource TranslateManager;

        public static WarehousePro WHPro;

        public static Operations.WarehouseProOperation WHOperation;

        public static List<string> WHPartners;
        public static List<string> WHObjects;
        public static List<string> WHGroups;

        public static List<string> SerialList;
        public static List<string> ParallelList;
        public static List<string> USBList;


        public static string AppWorkingFolder;
        /// <summary>
        /// Instance-level, unlike the other fields here. The constructor sets it to an empty
        /// string.
        /// </summary>
        public string _connection;
        #endregion


        public static Dictionary<string, int> EncodingDictionary;
        public static StartupParameters Parameters;

        public static ListView ListViewOption;
        public static ListView ListViewOption1;
        public static ListView ListViewOption2;

        public static Dictionary<string, DictionaryResource> GlobalTranslateManager;

        /// <summary>
        /// Config must already be open, because reading "Culture" may write to it. Both Instance
        /// and COMInstance open it before calling this method.
        /// </summary>
        private static void InitializeSettings()
        {
            // Mono gives the C locale (LANG=C.UTF-8) the invariant culture, which has no name: threads take English
            if (Thread.CurrentThread.CurrentCulture.Name == "")
                CultureInfo.DefaultThreadCurrentCulture = CultureInfo.DefaultThreadCurrentUICulture = Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            // The UI culture comes from the "Culture" setting. When that setting is missing, the
            // current culture name is saved as its value and then used.
            Thread.CurrentThread.CurrentUICulture = new CultureInfo(GetApplicationProperty("Culture", Thread.CurrentThread.CurrentCulture.Name));
        }

        #region Setting methods

        /// <summary>
        /// A missing key is first added with the default value and saved, so after this call the
        /// setting always exists. The cast means defaultValue must be a string.
        /// </summary>
        public static string GetApplicationProperty(string propertyName, object defaultValue)
        {
            if (Config.AppSettings.Settings[propertyName] == null)
                GlobalData.UpdateProperty(propertyName, (string)defaultValue);
            return Config.AppSettings.Settings[propertyName].Value;
        }

        public static void UpdateProperty(string propertyName, string propertyValue)
        {
            if (Config.AppSettings.Settings[propertyName] == null)
            {
                Config.AppSettings.Settings.Add(propertyName, propertyValue);
            }
            else
            {
                Config.AppSettings.Settings[propertyName].Value = propertyValue;
            }
            // Every update is written to disk straight away. Minimal mode writes only the
            // properties that changed.
            Config.Save(ConfigurationSaveMode.Minimal);
        }
        #endregion

        #region Singleton Implementation

        public GlobalData()
        {
            _connection = "";
            // Because EncodingDictionary is static, it is rebuilt each time a new instance is
            // constructed.
            InitEncodings();
        }

        /// <summary>
        /// Every call repeats the full setup, including the config load and the driver scan, even
        /// when m_DATA already exists. Only the object itself is reused.
        /// </summary>
        public static GlobalData Instance(string[] args)
        {
            if (m_DATA == null)
            {
                m_DATA = new GlobalData();
            }
            Parameters = new StartupParameters(args);

            // Removes the product version segment, so the folder stays the same across versions.
            AppWorkingFolder = Application.CommonAppDataPath.Replace(Application.ProductVersion, "");
            ExeConfigurationFileMap map = new ExeConfigurationFileMap();
            // Produces the executable's file name with .exe changed to .config. For example,
            // C:\App\Tool.exe with startup path C:\App gives "\Tool.config", and Substring(1) then
            // drops the leading separator.
            string sham = Application.ExecutablePath.Replace(Application.StartupPath, "").
                Replace(".EXE", ".config").Replace(".exe", ".config");
            sham = sham.Substring(1);
            map.ExeConfigFilename = AppWorkingFolder + sham;
            try
            {
                Config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            }
            catch (Exception)
            {
                // If the config file cannot be opened, it is deleted and opened again, which
                // starts from an empty configuration.
                File.Delete(map.ExeConfigFilename);
                Config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            }

            ListViewOption = new ListView();
            ListViewOption1 = new ListView();
            ListViewOption2 = new ListView();

            SectionManager = new SectionManager();
            ServerDictionary = new Dictionary<string, Type>();
            TranslateManager = new DictionaryResource();
            GlobalTranslateManager = new Dictionary<string, DictionaryResource>();
            GetSerialPorts();
            // Runs after Config is assigned, because InitializeSettings reads and writes settings.
            InitializeSettings();

            Logger.Instance();

            try
            {
                // Sets the working directory so the DeviceDrivers path below sits under the
                // executable's folder, whatever directory the program was launched from.
                Directory.SetCurrentDirectory(Application.StartupPath);
                string path = Directory.GetCurrentDirectory() + "\\DeviceDrivers";
                if (!Directory.Exists(path)) Directory.CreateDirectory(path);
                string[] files = Directory.GetFiles(path, "*.dll");
                bool whrequired = false;
                foreach (string file in files)
                {
                    try
                    {
                        // These three libraries in the folder are skipped by file name before any
                        // load is attempted.
                        if (file.Contains("DeviceManager.dll")) continue;
                        if (file.Contains("CrcModule.dll")) continue;
                        if (file.Contains("xlsgen.dll")) continue;
                        Assembly lib = Assembly.LoadFrom(file);
                        object[] objects = lib.GetCustomAttributes(typeof(System.Reflection.AssemblyDescriptionAttribute), false);
                        // Only assemblies whose AssemblyDescription is exactly "UC Module" are
                        // treated as driver modules.
                        if (objects.Length == 0 || ((System.Reflection.AssemblyDescriptionAttribute)objects[0]).Description != "UC Module")
                        {
                            continue;
                        }

                        Type[] types = lib.GetTypes();

                        foreach (Type t in types)
                        {
                            // GetField with no binding flags finds only public fields. The field
                            // value is read with GetValue, and for a static field the argument
                            // passed is ignored.
                            if (t.GetField("SERVER_TYPE_NAME") != null)
                            {
                                try
                                {
                                    // Adding a second server with the same type name throws, and
                                    // that exception is ignored here, so the first entry is kept.
                                    GlobalTranslateManager.Add(t.GetField("SERVER_TYPE_NAME").GetValue(t).ToString(), new DictionaryResource());
                                }
                                catch (Exception) { }

                                Type[] constructorTypes = new Type[0];
                                // The type needs a public parameterless constructor. If it has
                                // none, ci is null and Invoke throws. The per-file catch then logs
                                // the error and skips the rest of that assembly's types.
                                ConstructorInfo ci = t.GetConstructor(constructorTypes);
                                object o = ci.Invoke(null);
                                // Accumulates across all loaded servers: the warehouse starts if
                                // at least one of them requires it.
                                whrequired |= ((DeviceServer)o).WarehouseRequired;
                                bool accept = true;
                                if (((DeviceServer)o).LicenseRequired)
                                {
                                }
                                if (accept)
                                {
                                    // The key is the server object's ToString(). A duplicate key
                                    // throws and is logged by the per-file catch together with the
                                    // file name.
                                    ServerDictionary.Add(o.ToString(), t);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.RegisterMessage(m_DATA, ex);
                        Logger.RegisterMessage(m_DATA, new Exception(file));
                    }
                }

                // Copies the entries through a SortedDictionary, so the new dictionary is filled
                // in ascending key order.
                ServerDictionary = new Dictionary<string, Type>(new SortedDictionary<string, Type>(ServerDictionary));

                ServerManager = new ServerManager();

                // The warehouse is initialized only when at least one loaded server asked for it.
                if (whrequired)
                {
                    WHProInit(true);
                }
            }
            catch (Exception ex) { Logger.RegisterMessage(m_DATA, ex); }

            return m_DATA;
        }

        /// <summary>
        /// Used in place of Instance for COM callers. It reads the fixed "UtilityCenter.config" and
        /// skips the driver scan. It keeps an existing TranslateManager and always attempts
        /// warehouse initialization.
        /// </summary>
        public static GlobalData COMInstance()
        {
            if (m_DATA == null)
            {
                m_DATA = new GlobalData();
            }
            AppWorkingFolder = Application.CommonAppDataPath.Replace(Application.ProductVersion, "");
            ExeConfigurationFileMap map = new ExeConfigurationFileMap();
            map.ExeConfigFilename = AppWorkingFolder + "UtilityCenter.config";
            try
            {
                Config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            }
            catch (Exception)
            {
                File.Delete(map.ExeConfigFilename);
                Config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            }

            InitializeSettings();


            Logger.Instance();


            if (TranslateManager == null) TranslateManager = new DictionaryResource();
            WHProInit(true);

            return m_DATA;
        }

        /// <summary>
        /// Set only after a complete successful run. Failures leave it false, so a later call tries
        /// again.
        /// </summary>
        static bool _whproInitComplete = false;

        public static void WHProInit(bool showWarning)
        {
            // Once initialization has succeeded, later calls return immediately and do not reload
            // the lists.
            if (_whproInitComplete) return;
            try
            {
                WHPro = null;
                WHPro = new WarehousePro();
                WhProInitResult result = WHPro.Init();
                if (result != WhProInitResult.Normal)
                {
                    if (result != WhProInitResult.LoginFailed)
                    {
                        // showWarning controls only this message. A LoginFailed result is shown in
                        // the else branch whatever the flag is.
                        if (showWarning) MessageBox.Show(GlobalData.TranslateManager.Localize("WHProNotInstalled") + "\r\n" + result.ToString(), GlobalData.TranslateManager.Localize("Error"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                    }
                    else MessageBox.Show(result.ToString());

                    // On any non-Normal result WHPro is cleared, so code that checks for null sees
                    // the warehouse as unavailable.
                    WHPro = null;
                    return;
                }

                // A nomenclature load failure is reported, but the method still goes on to read
                // the partner and object tables.
                if (!WHPro.LoadNomenclatures(true))
                {
                    MessageBox.Show("Nomenclature error!");
                }

                WHPartners = new List<string>();
                // Each list starts with a single space as a blank first choice.
                WHPartners.Add(" ");
                foreach (System.Data.DataRow row in WHPro.partners.NomenclatureDataSet.Tables["partners"].Rows)
                {
                    // Partners with an empty Company value are left out. Object names are added
                    // without this check.
                    if (!string.IsNullOrEmpty(row["Company"].ToString()))
                        WHPartners.Add(row["Company"].ToString());
                }

                WHObjects = new List<string>();
                WHObjects.Add(" ");
                foreach (DataRow row in WHPro.objects.NomenclatureDataSet.Tables["objects"].Rows)
                {
                    WHObjects.Add((string)row["Name"]);
                }

                WHGroups = new List<string>();
                WHGroups.Add(" ");
                DataSet resultGetGoodsGroups = WHPro.dbApp.ExecuteDataset(
                    "SELECT goodsgroups.Name FROM goodsgroups",
                    "goodsgroups");
                if (resultGetGoodsGroups.Tables[0].Rows.Count > 0)
                {
                    foreach (System.Data.DataRow data in resultGetGoodsGroups.Tables[0].Rows)
                    {
                        WHGroups.Add(data["Name"].ToString());
                    }
                }

                // Runs only after all three lists have been filled.
                WHPro.UserLogin();

                _whproInitComplete = true;
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage("GlobalClass", ex);
                _whproInitComplete = false;
            }
        }

        /// <summary>
        /// Keeps only the number from ports whose name contains "COM". For example, "COM3" becomes
        /// "3", while a name such as "/dev/ttyS0" becomes empty and the FindAll below removes it.
        /// </summary>
        public static void GetSerialPorts()
        {
            string[] ports = SerialPort.GetPortNames();
            for (int i = 0; i < ports.Length; i++)
            {
                ports[i] = ports[i].Contains("COM") ? ports[i].Replace("COM", "") : "";
            }
            SerialList = new List<string>(ports).FindAll(item => item.Length != 0);
        }


        /// <summary>
        /// Returns the singleton without creating it, so it gives null before Instance or
        /// COMInstance has run.
        /// </summary>
        public static GlobalData _Instance()
        {
            return m_DATA;
        }

        private static void InitEncodings()
        {
            EncodingDictionary = new Dictionary<string, int>();
            EncodingInfo[] encodings = Encoding.GetEncodings();
            foreach (EncodingInfo ei in encodings)
            {
                // The key combines the display name, the web name and the code page, for example
                // "Unicode (UTF-8) (utf-8, 65001)", and maps it to the code page.
                EncodingDictionary.Add(ei.GetEncoding().EncodingName + " (" + ei.Name + ", " + ei.CodePage.ToString() + ")", ei.CodePage);
            }
        }
        #endregion

        #region Helper methods

        /// <summary>
        /// Removes every character that is not a digit from the value's string form, so "+1 (555)
        /// 12" becomes "155512". A null input gives an empty string.
        /// </summary>
        public static string DigitsOnly(object data)
        {
            if (data == null)
                return "";

            string returnString = "";
            string strText = data.ToString();
            try
            {
                Regex rgx = new Regex("[^\\d]");
                returnString = rgx.Replace(strText, "");
            }
            catch (ArgumentException) { }

            return returnString;
        }

        #endregion

        /// <summary>
        /// Replaces only the startup parameters and repeats none of the other initialization.
        /// </summary>
        public static void SetArgs(string[] args)
        {
            Parameters = new StartupParameters(args);
        }
    }
}

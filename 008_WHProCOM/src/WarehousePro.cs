/*
 * Opens the warehouse database lazily and runs SQL against it. Every public method first calls
 * PrepareConnection, which on the first call runs Init. Init finds the install path in the
 * registry, loads App.config from it, fixes the thread culture, builds and tests the connections
 * in LoadBase, then loads the rest of the configuration from the database. Success sets user 1 and
 * marks the object connected. Failure shows a message box and throws, leaving the object
 * unconnected so the next call tries setup again.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Threading;
using Telbebex.Common;
using Telbebex.Data;
using Telbebex.Setup;
using Microsoft.Win32;
using Telbebex.Common.CommonModule;

namespace WHProCOM
{
    internal class WarehousePro
    {
        /// <summary>
        /// DatabaseValidation compares productID and productVersion against the [system] table.
        /// </summary>
        private const short productID = 1;

        private readonly string productVersion = "3.07";
        private string currentProductVersion = "";
        private Configuration config;
        /// <summary>
        /// Static, so it is shared by all instances, and each instance's Init replaces it. Every
        /// instance then queries the connection that was built last.
        /// </summary>
        private static Database dbApp;
        private Database dbRepl;
        private TUser activeUser;

        /// <summary>
        /// Only PrepareConnection sets this, after a successful Init, and nothing in this class
        /// clears it. Setup therefore runs once per instance.
        /// </summary>
        private bool connected = false;

        private WhProInitResult Init()
        {
            try
            {
                // Tries the native registry key first, then the 32-bit view under Wow6432Node. If
                // neither exists, Init fails before config is created.
                RegistryKey regKey = Registry.LocalMachine.OpenSubKey(@"Software\Telbebex\Warehouse Pro");
                if (regKey == null)
                    regKey = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Telbebex\Warehouse Pro");
                if (regKey == null)
                    return WhProInitResult.Error;

                // If the value is missing, the path falls back to C:\, so App.config is then read
                // from C:\App.config.
                string workPath = regKey.GetValue("Install Path", @"C:\").ToString();

                config = new Configuration(Path.Combine(workPath, @"App.config"));

                // Pins dot separators, day.month.four-digit-year dates and 24-hour times, so
                // values formatted or parsed on this thread do not depend on the machine locale.
                // This applies only to the thread making the first call.
                CultureInfo cI = new CultureInfo("en-US");
                cI.NumberFormat.NumberDecimalSeparator = ".";
                cI.NumberFormat.CurrencyDecimalSeparator = ".";
                cI.NumberFormat.NegativeSign = "-";
                cI.DateTimeFormat.DateSeparator = ".";
                cI.DateTimeFormat.ShortDatePattern = "dd.MM.yyyy";
                cI.DateTimeFormat.LongDatePattern = "dd.MM.yyyy";
                cI.DateTimeFormat.TimeSeparator = ":";
                cI.DateTimeFormat.ShortTimePattern = "HH:mm:ss";
                cI.DateTimeFormat.LongTimePattern = "HH:mm:ss";
                Thread.CurrentThread.CurrentCulture = cI;

                if(!LoadBase())
                    return WhProInitResult.Error;

                // Must follow LoadBase, because it reads from dbApp.
                config.Load(dbApp);
                
                return WhProInitResult.Normal;
            }
            catch(Exception)
            {
                // Every exception is reduced to Error, so the caller sees only the enum name, not
                // the cause.
                return WhProInitResult.Error;
            }
        }

        private enum WhProInitResult
        {
            Normal,
            LoginFailed,
            Error
        }

        private enum ValidateDB
        {
            Unknown,
            DifferentVersion,
            DifferentProduct,
            Correct
        }

        private bool UserLogin()
        {
            // Does no credential check: it always sets user ID 1 and always returns true.
            activeUser.ID = 1;
            config.ActiveUserID = activeUser.ID;
            return true;
        }

        private bool LoadBase()
        {
            try
            {
                // When both server names are equal there is no separate replica. Clearing the name
                // makes each branch set dbRepl to dbApp and skips the second connection test.
                if(config.ServerName == config.ReplicationServerName)
                {
                    config.ReplicationServerName=string.Empty;
                }
                switch (config.DatabaseType)
                {
                    // FoxPro opens a file path, and its replication handle is always the same
                    // Database.
                    case TDBAccessType.FoxPro:
                        dbApp = new Database(config.DatabasePath);
                        dbRepl = dbApp;
                        break;
                    case TDBAccessType.Mssql:
                    case TDBAccessType.Mysql:
                        dbApp = new Database(config.ServerName, config.UserName, config.UserPassword,config.DatabaseName,Database.DatabaseTypes.MSSQL);
                        if (config.ReplicationServerName.Trim() == string.Empty) dbRepl=dbApp; else dbRepl = new Database(config.ReplicationServerName, config.UserName, config.UserPassword, config.DatabaseName, Database.DatabaseTypes.MSSQL);
                        break;
                    case TDBAccessType.Postgre:
                        dbApp = new Database(config.ServerName, config.UserName, config.UserPassword,config.DatabaseName,Database.DatabaseTypes.Postgre);
                        if (config.ReplicationServerName.Trim() == string.Empty) dbRepl=dbApp; else dbRepl = new Database(config.ReplicationServerName, config.UserName, config.UserPassword, config.DatabaseName, Database.DatabaseTypes.Postgre);
                        break;
                    case TDBAccessType.Oracle:
                        // Oracle connects as the database name whenever that name is non-empty and
                        // differs from the user. For example, user "app" with database "WH"
                        // connects as "WH".
                        if (config.UserName != config.DatabaseName && config.DatabaseName != string.Empty)
                            config.UserName = config.DatabaseName;
                        dbApp = new Database(config.ServerName, config.UserName, config.UserPassword,config.DatabaseName,Database.DatabaseTypes.Oracle,config.OracleSID);
                        if (config.ReplicationServerName.Trim() == string.Empty) dbRepl=dbApp; else dbRepl = new Database(config.ReplicationServerName, config.UserName, config.UserPassword,config.DatabaseName, Database.DatabaseTypes.Oracle, config.OracleSID);
                        break;
                }

                // Tests the main connection first. The replication connection is tested only for
                // non-FoxPro types with a replication server set, and either failure makes
                // LoadBase return false.
                bool connected = dbApp.TestConnection();
                if (connected)
                {
                    if (config.DatabaseType != TDBAccessType.FoxPro && config.ReplicationServerName.Trim() != string.Empty)
                    {
                        connected = dbRepl.TestConnection();
                    }
                }
                    
                if (!connected)
                    return false;
                
                // Threading and transaction settings apply only to dbApp, the connection that
                // every query uses.
                dbApp.UseThreading = config.UseThreading;
                dbApp.UseTransactions = config.UseTransactions;

                return true;
            }
            catch(Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns DifferentProduct when no [system] row has ProductID 1, and DifferentVersion when
        /// the stored Version text is not exactly "3.07". Because this is a string comparison,
        /// "3.7" also counts as different. Any exception, such as a missing table, gives Unknown.
        /// </summary>
        private ValidateDB DatabaseValidation()
        {
            try
            {
                string versionSQ =  string.Format("SELECT COUNT(ProductID) FROM [system] WHERE ProductID={0}",
                                                productID);
                if (dbApp.ExecuteScalar(versionSQ).ToString() == "0")
                    return ValidateDB.DifferentProduct;
                            
                currentProductVersion= dbApp.ExecuteScalar("SELECT Version FROM [system]").ToString();
                if (currentProductVersion != productVersion)
                    return ValidateDB.DifferentVersion;                
            }
            catch
            {
                return ValidateDB.Unknown;
            }
            
            return ValidateDB.Correct;
        }

        public DbDataReader ExecuteReader(string query)
        {
            // PrepareConnection guarantees dbApp exists before use. Its InvalidOperationException
            // propagates unchanged to the COM caller.
            PrepareConnection();

            // If the returned reader is not a DbDataReader, this cast throws InvalidCastException.
            return (DbDataReader)dbApp.ExecuteReader(query);
        }

        public DbDataReader ExecuteReader(string query, params object[] parameters)
        {
            PrepareConnection();

            return (DbDataReader)dbApp.ExecuteReader(query, parameters);
        }
        
        public DataSet ExecuteDataSet(string query)
        {
            PrepareConnection();

            // Passes an empty parameter array, so both overloads end in the same ExecuteDataset
            // call.
            return dbApp.ExecuteDataset(query, new object[0]);
        }

        public DataSet ExecuteDataSet(string query, params object[] parameters)
        {
            PrepareConnection();

            return dbApp.ExecuteDataset(query, parameters);
        }

        public object ExecuteScalar(string query)
        {
            PrepareConnection();

            return dbApp.ExecuteScalar(query);
        }

        public object ExecuteScalar(string query, params object[] parameters)
        {
            PrepareConnection();

            return dbApp.ExecuteScalar(query, parameters);
        }

        public int ExecuteQuery(string query)
        {
            PrepareConnection();

            return dbApp.ExecuteNonQuery(query);
        }

        public int ExecuteQuery(string query, params object[] parameters)
        {
            PrepareConnection();

            return dbApp.ExecuteNonQuery(query, parameters);
        }

        private void PrepareConnection()
        {
            // Once connected, every call goes straight to the query without checking the
            // connection again.
            if (connected)
                return;

            WhProInitResult res = Init();
            if (res != WhProInitResult.Normal)
            {
                // MessageBox.Show is modal and blocks this call until the dialog is dismissed.
                // Only then is the exception thrown.
                System.Windows.Forms.MessageBox.Show(res.ToString());
                throw new InvalidOperationException(res.ToString());
            }
            else
            {
                // The result of UserLogin is ignored, because it always returns true.
                UserLogin();
                connected = true;
            }
        }
    }
}

/*
 * WarehousePro brings up the Warehouse Pro back end for synchronization. Init reads the install
 * path from the registry and loads App.config. It fixes the thread culture, opens and tests the
 * database connections, loads the users, logs in and creates the nomenclature objects. Init must
 * succeed before any other member is called, because they all use the config, goods and database
 * fields it fills. LoadNomenclatures or LoadGoods then fill those objects, and
 * CreateBarcodeDictionary builds a code-to-ID lookup from the loaded goods. SetDisplayPriceOut
 * stores a price group on goods, and GetPriceOut reads it back to choose a price column.
 */
using Telbebex.Data;
using Telbebex.Setup;
using System;

namespace Warehouse.SummerCartSynchronization
{
    #region enums
    /// <summary>
    /// Status codes returned from initialization procedure
    /// </summary>
    public enum WhProInitResult
    {
        /// <summary>
        /// Everything is OK
        /// </summary>
        Normal,
        /// <summary>
        /// User login failed
        /// </summary>
        LoginFailed,
        /// <summary>
        /// Unable to open database
        /// </summary>
        Error
    };
    #endregion enums

    public class WarehousePro
	{
        private const short productID = 16;

        #region fields
        /// <summary>
        /// First built from App.config and then reloaded from dbApp in Init. LoadBase, UserLogin
        /// and ChangeUser write back into it.
        /// </summary>
        public Telbebex.Setup.Configuration config;      
      
        /// <summary>
        /// Main connection, created in LoadBase according to config.DatabaseType and tested before
        /// Init continues.
        /// </summary>
        public Database dbApp;

        /// <summary>
        /// Created only for server database types whose replication server name is non-blank and
        /// differs from ServerName; otherwise it is not assigned here.
        /// </summary>
        public Database dbRepl;

        private string productVersion = "3.07";
        
        private string currentProductVersion = "";

        public Telbebex.Common.CommonModule.TUser activeUser;

        /// <summary>
        /// Maps every non-blank barcode or catalog code to a good ID; it is null until
        /// CreateBarcodeDictionary runs.
        /// </summary>
        public System.Collections.Generic.Dictionary<string, int> barcodesDictionary;

        public Telbebex.Nomenclatures.Goods goods;
        public Telbebex.Nomenclatures.Partners partners;
        public Telbebex.Nomenclatures.Objects objects;
        public Telbebex.Nomenclatures.Users users;
        public Telbebex.Nomenclatures.Groups groups;
        public Telbebex.Nomenclatures.VATGroup vatgroups;

        public Telbebex.Operations.Order order;
        public Telbebex.Operations.Sale sale;
        public Telbebex.Operations.Refund refund;
        public Telbebex.Operations.Delivery delivery;
        public Telbebex.Operations.Transfer transfer;
        public Telbebex.Operations.WriteOff writeoff;
        public Telbebex.Operations.Waste waste;
        public Telbebex.Operations.Revision revision;
         #endregion fields

        /// <summary>
        /// Returns Error if the registry key is missing, LoadBase fails or any step throws, and
        /// LoginFailed if UserLogin returns false. The order matters: LoadBase reads the connection
        /// settings from config, config.Load needs the open dbApp, and login needs the loaded
        /// users.
        /// </summary>
        public WhProInitResult Init()
        {            
            try
            {              
                //Find the install path of Warehouse
                Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Telbebex\Warehouse Pro");
                // Falls back to the 32-bit registry view, where a 32-bit install registers itself
                // on 64-bit Windows.
                if (regKey == null)
                    regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Telbebex\Warehouse Pro");
                if (regKey == null)
                    return WhProInitResult.Error;

                // With no "Install Path" value, the lookup falls back to C:\App.config.
                string installPath = regKey.GetValue("Install Path", @"C:\").ToString();
                
                config = new Telbebex.Setup.Configuration(System.IO.Path.Combine(installPath, "App.config"));                    

                //Culture set to US
                System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo("en-US");
                culture.NumberFormat.NumberDecimalSeparator = ".";
                culture.NumberFormat.CurrencyDecimalSeparator = ".";
                culture.NumberFormat.NegativeSign = "-";
                culture.DateTimeFormat.DateSeparator = ".";
                culture.DateTimeFormat.ShortDatePattern = "dd.MM.yyyy";
                culture.DateTimeFormat.LongDatePattern = "dd.MM.yyyy";
                culture.DateTimeFormat.TimeSeparator = ":";
                culture.DateTimeFormat.ShortTimePattern = "HH:mm:ss";
                culture.DateTimeFormat.LongTimePattern = "HH:mm:ss";
                System.Threading.Thread.CurrentThread.CurrentCulture = culture;

                if (!LoadBase())
                    return WhProInitResult.Error;

                // Runs only after LoadBase succeeded, since it needs a working dbApp.
                config.Load(dbApp);

                users = new Telbebex.Nomenclatures.Users(dbApp, dbApp, ref config);
                users.Load(false, false);

                if (!UserLogin())
                    return WhProInitResult.LoginFailed;

                // These objects are only constructed here; LoadNomenclatures fills them.
                goods = new Telbebex.Nomenclatures.Goods(dbApp, dbApp, ref config);
                partners = new Telbebex.Nomenclatures.Partners(dbApp, dbApp, ref config);
                objects = new Telbebex.Nomenclatures.Objects(dbApp, dbApp, ref config);
                groups = new Telbebex.Nomenclatures.Groups(dbApp, dbApp, "goodsgroups", "goods");
                vatgroups = new Telbebex.Nomenclatures.VATGroup(dbApp, dbApp, ref config);

                return WhProInitResult.Normal; 
            }
            catch (Exception)
            {
                return WhProInitResult.Error;
            }
        }

        /// <summary>
        /// Load nomenclatures (goods, objects, partners, etc)
        /// </summary>
        public bool LoadNomenclatures(bool createDictionary)
        {
            try
            {
                int id = config.GetObjectID();
                // An object ID of 0 is replaced by 1, so goods are loaded for object 1 instead.
                if (id == 0)
                    id = 1;

                goods.Load(id);
                partners.Load();
                objects.Load();
                groups.Load();
                vatgroups.Load();

                // Must come after goods.Load, because the dictionary is read from the goods
                // dataset.
                if (createDictionary)
                    CreateBarcodeDictionary();

                return true;
            }
            catch { return false; }
        }

        /// <summary>
        /// Replaces any earlier dictionary. Nothing here catches exceptions, so they reach the
        /// caller; LoadNomenclatures turns them into false.
        /// </summary>
        public void CreateBarcodeDictionary()
        {            
            barcodesDictionary = new System.Collections.Generic.Dictionary<string, int>(1000);

            System.Data.DataTable goodsTable = goods.NomenclatureDataSet.Tables["goods"];

            int goodID;
            string goodBarcode;

            foreach (System.Data.DataRow dataRow in goods.NomenclatureDataSet.Tables["goods"].Rows)
            {
                // A DBNull in any of these columns makes the cast throw.
                goodID = (int)dataRow["ID"];
                
                goodBarcode = (string)dataRow["Barcode1"];
                // The first good to claim a code keeps it. If good 5 has Barcode1 "123" and good 9
                // has Catalog2 "123", the code maps to 5. Codes that are only whitespace are
                // skipped, but other codes are stored untrimmed, so " 123" and "123" are separate
                // keys.
                if (goodBarcode.Trim() != string.Empty && !barcodesDictionary.ContainsKey(goodBarcode))
                    barcodesDictionary.Add(goodBarcode, goodID);

                goodBarcode = (string)dataRow["Barcode2"];
                if (goodBarcode.Trim() != string.Empty && !barcodesDictionary.ContainsKey(goodBarcode))
                    barcodesDictionary.Add(goodBarcode, goodID);

                goodBarcode = (string)dataRow["Barcode3"];
                if (goodBarcode.Trim() != string.Empty && !barcodesDictionary.ContainsKey(goodBarcode))
                    barcodesDictionary.Add(goodBarcode, goodID);

                goodBarcode = (string)dataRow["Catalog1"];
                if (goodBarcode.Trim() != string.Empty && !barcodesDictionary.ContainsKey(goodBarcode))
                    barcodesDictionary.Add(goodBarcode, goodID);

                goodBarcode = (string)dataRow["Catalog2"];
                if (goodBarcode.Trim() != string.Empty && !barcodesDictionary.ContainsKey(goodBarcode))
                    barcodesDictionary.Add(goodBarcode, goodID);

                goodBarcode = (string)dataRow["Catalog3"];
                if (goodBarcode.Trim() != string.Empty && !barcodesDictionary.ContainsKey(goodBarcode))
                    barcodesDictionary.Add(goodBarcode, goodID);
            }
        }

        /// <summary>
        /// Loads only goods
        /// </summary>
        public bool LoadGoods()
        {
            // Uses the same object ID rule as LoadNomenclatures and reports any exception as
            // false.
            try
            {
                int id = config.GetObjectID();
                if (id == 0)
                    id = 1;

                goods.Load(id);
                return true;
            }
            catch { return false; }
        }

        /// <summary>
        /// Sets the user ID to 1 with no credential check, copies it into config and returns true
        /// in all cases.
        /// </summary>
        public bool UserLogin()
        {          
            activeUser.ID = 1;
            config.ActiveUserID = activeUser.ID;

            return true;
        }

        /// <summary>
        /// Reloads goods. If that fails, the saved activeUser and its ID in config are restored; on
        /// success nothing else changes.
        /// </summary>
        public bool ChangeUser()
        {           
            Telbebex.Common.CommonModule.TUser oldUser = activeUser;
            if (LoadGoods())
            {               
                return true;
            }
            else
            {
                activeUser = oldUser;
                config.ActiveUserID = activeUser.ID;
                return false;
            }
        }

        private bool LoadBase()
        {
            try
            {                
                // An identical replication server is cleared, so no second connection is opened to
                // the same server.
                if (config.ServerName == config.ReplicationServerName)
                {
                    config.ReplicationServerName = string.Empty;
                }

                // For a type not listed, dbApp is never assigned on a first call, so
                // TestConnection throws and the catch returns false.
                switch (config.DatabaseType)
                {
                    case Telbebex.Common.TDBAccessType.FileMDB:
                        dbApp = new Database(config.DatabasePath);
                        break;
                    case Telbebex.Common.TDBAccessType.SQL:
                    case Telbebex.Common.TDBAccessType.AzureSQL:
                        dbApp = new Database(config.ServerName, config.UserName, config.UserPassword, config.DatabaseName, Database.DatabaseTypes.MSSQL);
                            if (config.ReplicationServerName.Trim() != string.Empty)
                                dbRepl = new Database(config.ReplicationServerName, config.UserName, config.UserPassword, config.DatabaseName, Database.DatabaseTypes.MSSQL);
                        break;
                    case Telbebex.Common.TDBAccessType.MySQL:
                        dbApp = new Database(config.ServerName, config.UserName, config.UserPassword, config.DatabaseName, Database.DatabaseTypes.MyQSL);
                            if (config.ReplicationServerName.Trim() != string.Empty)
                                dbRepl = new Database(config.ReplicationServerName, config.UserName, config.UserPassword, config.DatabaseName, Database.DatabaseTypes.MyQSL);
                        break;
                    case Telbebex.Common.TDBAccessType.Oracle:
                        // For Oracle, a non-empty database name replaces the user name, and config
                        // keeps the change. For example, user "admin" with database "WH" connects
                        // as "WH".
                        if (config.UserName != config.DatabaseName && config.DatabaseName != string.Empty)
                            config.UserName = config.DatabaseName;
                             dbApp = new Database(config.ServerName, config.UserName, config.UserPassword, config.DatabaseName, Database.DatabaseTypes.Oracle, config.OracleSID);
                            if (config.ReplicationServerName.Trim() != string.Empty)
                                dbRepl = new Database(config.ReplicationServerName, config.UserName, config.UserPassword, config.DatabaseName, Database.DatabaseTypes.Oracle, config.OracleSID);
                        break;
                }

                // The replication connection is tested only after the main one succeeds, and only
                // for server types. A failure of either makes LoadBase return false.
                bool connected = dbApp.TestConnection();
                if (connected)
                {
                    if (config.DatabaseType != Telbebex.Common.TDBAccessType.FileMDB && config.ReplicationServerName.Trim() != string.Empty)
                    {
                        connected = dbRepl.TestConnection();
                    }
                }

                if (!connected)
                    return false;

                // These flags are set only on dbApp, after both connections have been confirmed.
                dbApp.UseThreading = config.UseThreading;
                dbApp.UseTransactions = config.UseTransactions;
                
                return true;
            }
            catch (Exception)
            {                
                return false;
            }
        }

        internal void SetDisplayPriceOut(ref Telbebex.Common.CommonModule.TObject obj)
        {
            goods.DisplayPriceOut = obj.PriceGroup;
        }
        /// <summary>
        /// The partner's price group wins unless it is Primary; then a non-Primary group on the
        /// object is used. Partner Primary with object Price3 gives Price3, and partner Price2 with
        /// object Price5 gives Price2.
        /// </summary>
        internal void SetDisplayPriceOut(ref Telbebex.Common.CommonModule.TPartner partner, ref Telbebex.Common.CommonModule.TObject obj)
        {
            Telbebex.Common.CommonModule.GoodPriceGroup priceGroup = partner.PriceGroup;
            if (partner.PriceGroup == Telbebex.Common.CommonModule.GoodPriceGroup.Primary && obj.PriceGroup != Telbebex.Common.CommonModule.GoodPriceGroup.Primary)
            {
                priceGroup = obj.PriceGroup;
            }
            goods.DisplayPriceOut = priceGroup;
        }
        /// <summary>
        /// The mapping is offset. Primary reads PriceOut2 and Price1 reads PriceOut1, while PriceN
        /// for N from 2 to 9 reads PriceOut(N+1); for example, Price3 returns PriceOut4. Any other
        /// value falls back to PriceOut2, like Primary.
        /// </summary>
        public double GetPriceOut(Telbebex.Common.CommonModule.TGood currentItem)
        {
            switch (goods.DisplayPriceOut)
            {
                case Telbebex.Common.CommonModule.GoodPriceGroup.Primary: return currentItem.PriceOut2;
                case Telbebex.Common.CommonModule.GoodPriceGroup.Price1: return currentItem.PriceOut1;
                case Telbebex.Common.CommonModule.GoodPriceGroup.Price2: return currentItem.PriceOut3;
                case Telbebex.Common.CommonModule.GoodPriceGroup.Price3: return currentItem.PriceOut4;
                case Telbebex.Common.CommonModule.GoodPriceGroup.Price4: return currentItem.PriceOut5;
                case Telbebex.Common.CommonModule.GoodPriceGroup.Price5: return currentItem.PriceOut6;
                case Telbebex.Common.CommonModule.GoodPriceGroup.Price6: return currentItem.PriceOut7;
                case Telbebex.Common.CommonModule.GoodPriceGroup.Price7: return currentItem.PriceOut8;
                case Telbebex.Common.CommonModule.GoodPriceGroup.Price8: return currentItem.PriceOut9;
                case Telbebex.Common.CommonModule.GoodPriceGroup.Price9: return currentItem.PriceOut10;
                default: return currentItem.PriceOut2;
            }          
        }
    }
}

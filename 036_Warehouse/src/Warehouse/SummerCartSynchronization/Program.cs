using SCI = SummerCart.SynchronizationService;

namespace Warehouse.SummerCartSynchronization.Data.Helpers
{
}

namespace Warehouse.SummerCartSynchronization
{
    /// <summary>
    /// Start of the synchronisation program that 035 runs: the settings it reads from the .args file 035 writes.
    /// </summary>
    public static class Program
    {
        public enum OperationType { Sale = 2, Order = 19 }

        public class Parameters
        {
            public string SyncLanguage = "EN";
            public bool AlternativUnload;
            public string SyncObject = string.Empty;
            public string SyncPriceOutField = "PriceOut2";
            public string Usability = "(0,1)";
            public string Option1 = string.Empty;
            public string Option2 = string.Empty;
            public string Option3 = string.Empty;
            public string SyncTextFolder = string.Empty;
            public string SyncImageFolder = string.Empty;
            public int SyncOperationType = (int)OperationType.Sale;
            public bool SyncUsePriceWithVAT;
        }

        public static Parameters parameters = new Parameters();
        public static SCI.CatalogContents CatalogContents = SCI.CatalogContents.ALL;
        public static string GroupFilter = "(1)";
        public static int ordersCount;

        /// <summary>
        /// Reads the keys 035 writes to "<exe>.args" and runs one synchronisation with the e-shop (-http, -user, -password);
        /// exit code: number of orders taken in, -1 error (text in Logs/Errors.log of the working folder, which is the
        /// starting host's StartupPath that 035 reads), -2 invalid http address.
        /// </summary>
        public static int Main(string[] args)
        {
            string exe = System.Reflection.Assembly.GetExecutingAssembly().Location;
            var keys = new System.Collections.Generic.Dictionary<string, string>();
            foreach (string arg in System.IO.File.ReadAllText(exe + ".args").Split(new[] { " -" }, System.StringSplitOptions.RemoveEmptyEntries))
            {
                int colon = arg.IndexOf(':');
                keys[colon < 0 ? arg.Trim() : arg.Substring(0, colon)] = colon < 0 ? "" : arg.Substring(colon + 1).Replace('!', ' ');
            }
            string value;
            if (!keys.TryGetValue("http", out value) || !System.Uri.IsWellFormedUriString(value, System.UriKind.Absolute))
                return -2;
            if (keys.TryGetValue("groups", out value) && value.Length > 0) GroupFilter = "(" + value + ")";
            if (keys.TryGetValue("lang", out value) && value.Length >= 4)
            {
                parameters.SyncLanguage = value.Substring(0, 2);
                parameters.SyncOperationType = int.Parse(value.Substring(2));
            }
            if (keys.TryGetValue("object", out value)) parameters.SyncObject = value;
            if (keys.TryGetValue("price", out value)) parameters.SyncPriceOutField = value;
            if (keys.TryGetValue("usevat", out value)) parameters.SyncUsePriceWithVAT = value == "True";
            if (keys.TryGetValue("imgfolder", out value)) parameters.SyncImageFolder = value;
            if (keys.TryGetValue("txtfolder", out value)) parameters.SyncTextFolder = value;
            if (keys.TryGetValue("used", out value)) parameters.Usability = value == "2" ? "(0,1)" : "(" + value + ")";
            if (keys.TryGetValue("option1", out value)) parameters.Option1 = value;
            if (keys.TryGetValue("option2", out value)) parameters.Option2 = value;
            if (keys.TryGetValue("option3", out value)) parameters.Option3 = value;
            if (keys.TryGetValue("alt", out value)) parameters.AlternativUnload = value == "1";
            try
            {
                string user, password;
                keys.TryGetValue("user", out user);
                keys.TryGetValue("password", out password);
                new Data.Adapters.WarehouseSummerCartAdapter { DataAdapter = new Data.Adapters.WarehouseDataAdapter() }
                    .Synchronize(keys["http"], user, password, parameters.SyncLanguage);
                return ordersCount;
            }
            catch (System.Exception ex)
            {
                System.IO.Directory.CreateDirectory("Logs");
                System.IO.File.WriteAllText(System.IO.Path.Combine("Logs", "Errors.log"), ex.ToString());
                return -1;
            }
        }
    }
}

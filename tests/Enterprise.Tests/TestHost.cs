using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using JalreTia;
using MakeDatabase;
using Xunit;

// The tests share the host's static state (GlobalData), so they run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Enterprise.Tests
{
    // Test set-up: the host's GlobalData, a temporary warehouse database made from the stand-in's schema
    // and registered as the host looks for it, and plug-ins loaded from out/DeviceDrivers as GlobalData loads them.
    public static class TestHost
    {
        public static string Out
        {
            get
            {
                string dir = AppDomain.CurrentDomain.BaseDirectory;
                while (dir != null && !File.Exists(Path.Combine(dir, "out", "UtilityCenter.exe")))
                    dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
                return Path.Combine(dir, "out");
            }
        }

        // The host's working folder, as its start sets it.
        static string WorkingFolder;

        // The host's start; a database is registered first, as on a machine with the warehouse program installed.
        public static void Start()
        {
            if (GlobalData.Config == null)
            {
                // the host loads every plug-in beside the test host: those that an earlier run's host tests copied there
                // would be loaded instead of this build's (and the host tests' copy would overwrite a loaded file)
                string drivers = Path.Combine(Application.StartupPath, "DeviceDrivers");
                if (Directory.Exists(drivers))
                    foreach (string dll in Directory.GetFiles(drivers, "*.dll")) File.Delete(dll);
                MakeDatabase();
                GlobalData.Instance(new string[0]);
                WorkingFolder = GlobalData.AppWorkingFolder;
            }
            // each test runs in an execution context of its own, which keeps the UI culture the test runner began with:
            // it takes the one that the host's start gives its threads
            System.Threading.Thread.CurrentThread.CurrentUICulture = CultureInfo.DefaultThreadCurrentUICulture ?? System.Threading.Thread.CurrentThread.CurrentUICulture;
        }

        // A new database, registered and opened through GlobalData.WHProInit; returns its file.
        public static string NewDatabase()
        {
            Start();
            // some tests give the host a working folder of their own: each new database starts in the host's
            GlobalData.AppWorkingFolder = WorkingFolder;
            string file = MakeDatabase();
            typeof(GlobalData).GetField("_whproInitComplete", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, false);
            GlobalData.WHProInit(false);
            return file;
        }

        static string MakeDatabase()
        {
            string folder = Path.Combine(Path.GetTempPath(), "wh" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            string file = Path.Combine(folder, "warehouse.db");
            WarehouseDatabase.Create(file, Path.Combine(Out, "schema.sql"));
            WarehouseDatabase.WriteAppConfig(folder, "warehouse", "SQLServer");
            WarehouseDatabase.Register(folder);
            return file;
        }

        // A new instance of the plug-in type named serverType in out/DeviceDrivers/<dll>, registered in ServerDictionary.
        public static DeviceServer Plugin(string dll, string serverType)
        {
            Start();
            Assembly lib = Assembly.LoadFrom(Path.Combine(Out, "DeviceDrivers", dll));
            foreach (Type t in lib.GetTypes())
            {
                FieldInfo name = t.GetField("SERVER_TYPE_NAME");
                if (name == null || name.GetValue(t).ToString() != serverType) continue;
                if (!GlobalData.GlobalTranslateManager.ContainsKey(serverType))
                    GlobalData.GlobalTranslateManager.Add(serverType, new DictionaryResource());
                DeviceServer server = (DeviceServer)Activator.CreateInstance(t);
                // Under Mono on Xvfb the first message box after a plug-in is made may close by itself (Cancel) before
                // anyone sees it: one box is shown and answered here, so that a test meets the plug-in's own boxes.
                Answer(DialogResult.OK, () => MessageBox.Show(serverType));
                GlobalData.ServerDictionary[server.ToString()] = t;
                return server;
            }
            throw new ArgumentException(serverType + " is not in " + dll);
        }
    
        // The names of the settings that the host's grid shows.
        public static List<string> GridSettings(PropertyGrid grid)
        {
            List<string> names = new List<string>();
            foreach (GridItem item in GridItems(grid))
                names.Add(item.PropertyDescriptor.Name);
            return names;
        }

        // The settings that the host's grid shows, by category.
        public static IEnumerable<GridItem> GridItems(PropertyGrid grid)
        {
            GridItem root = grid.SelectedGridItem;
            while (root.Parent != null) root = root.Parent;
            foreach (GridItem category in root.GridItems)
                foreach (GridItem item in category.GridItems)
                    yield return item;
        }

        // Runs action and answers each modal dialog (message box) it opens; gives the captions of the dialogs seen.
        public static List<string> Answer(DialogResult answer, Action action)
        {
            List<string> seen = new List<string>();
            Timer timer = new Timer { Interval = 100 };
            timer.Tick += delegate
            {
                foreach (Form f in new List<Form>(EnumerateForms()))
                    if (f.Modal && f.Visible) { seen.Add(f.Text); f.DialogResult = answer; }
            };
            timer.Start();
            try { action(); }
            finally { timer.Dispose(); }
            return seen;
        }

        static IEnumerable<Form> EnumerateForms()
        {
            foreach (Form f in Application.OpenForms) yield return f;
        }
    }
}

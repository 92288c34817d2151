using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 035: the e-shop exchange writes the .args file of the synchronisation program and starts it.
    public class Part035Tests
    {
        static string Args => GlobalData.AppWorkingFolder + @"Third Party Drivers\SummerCart\Warehouse.SummerCartSynchronization.exe.args";

        static DeviceServer Server(string serverObject)
        {
            TestHost.NewDatabase();
            Directory.CreateDirectory(GlobalData.AppWorkingFolder + "Third Party Drivers/SummerCart");
            if (File.Exists(Args)) File.Delete(Args);
            DeviceServer s = TestHost.Plugin("SummerCartDataExchange.dll", "Summer Cart Data Exchange");
            s.HTTPAddress = "127.0.0.1:40350";
            s.UserLogin = "shop";
            s.UserPassword = "secret";
            s.GoodsGroupList = "Default";
            s.ServerObject = serverObject;
            s.DocumentType = MIOperation.Sale;
            s.Option1 = "lot no";
            s.ImageFolder = "/tmp/p035 images";
            s.TextFolder = "/tmp/p035";
            s.StartTypeSendData = StartTypes.WithServerStart;
            s.StartTypeGetData = StartTypes.DoNotStart;
            return s;
        }

        [Fact]
        public void SyncWritesTheArgumentsOfTheProgram()
        {
            DeviceServer s = Server("Default");
            s.StartWorking();
            DateTime end = DateTime.Now.AddSeconds(10);
            while (!File.Exists(Args) && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            s.StopWorking();
            string args = File.ReadAllText(Args);
            Assert.Contains(" -sync -agent:Warehouse -groups:1 -http:http://127.0.0.1:40350 -user:shop -password:secret", args);
            Assert.Contains(" -imgfolder:/tmp/p035!images", args);
            Assert.Contains(" -object:Default", args);
            Assert.Contains("02 -used:", args);
            Assert.Contains(" -option1:lot!no", args);
        }

        [Fact]
        public void ManageNewShowsTheShopsAddressInTheGrid()
        {
            TestHost.Plugin("SummerCartDataExchange.dll", "Summer Cart Data Exchange");
            using (MainForm form = new MainForm())
            {
                form.Show();
                string id = form.AddServer("Summer Cart Data Exchange", "Shop");
                Assert.Contains("HTTPAddress", TestHost.GridSettings(form.Controls.OfType<PropertyGrid>().Single()));
                form.DeleteServer(id);
            }
        }

        [Fact]
        public void SalesWithoutAnObjectDoNotStart()
        {
            DeviceServer s = Server(" ");
            s.StartWorking();
            Assert.False(s.Started);
            Assert.False(File.Exists(Args));
        }
    }
}

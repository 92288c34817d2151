using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 033: goods sent to the scales through the Device Test Tool's ScaleUploader.exe (the stand-in
    // out/ScaleUploader.exe installed into the tool's folder, which keeps what it is sent in Scales/<server>.csv).
    public class Part033Tests
    {
        static readonly string Tool = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Telbebex", "Device Test Tool");
        static string Sent => Path.Combine(Tool, "Scales", "p033 deli.csv");

        // A database with goods 101, 102 in group Scales and 103 elsewhere, the tool's folder with two devices (and the
        // uploader when installed), and the plug-in set and initialised as the host does.
        static dynamic Server(StartTypes send, DateTime at, bool installed = true)
        {
            TestHost.NewDatabase();
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goodsgroups (ID, Name, Code) VALUES (2, 'Scales', '002')");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('101','2000101','Apples','kg',2.5,1,2)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('102','2000102','Pears','kg',3,1,2)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('103','3800003','Soap','pcs',1,1,1)");
            if (Directory.Exists(Tool)) Directory.Delete(Tool, true);
            Directory.CreateDirectory(Tool);
            File.WriteAllLines(Path.Combine(Tool, "devices.txt"), new[] { "1;Shop scale", "2;Deli scale" });
            if (installed) File.Copy(Path.Combine(TestHost.Out, "ScaleUploader.exe"), Path.Combine(Tool, "ScaleUploader.exe"));
            DeviceServer s = TestHost.Plugin("ScalesModule.dll", "Device Manager Scales");
            s.ServerName = "p033 deli";            // a name with a space: one argument
            s.Interface = Interfaces.Driver;
            s.DriverID = 2;
            s.GoodsGroupList = "Scales";
            s.StartTypeSendData = send;
            s.StartTypeGetData = StartTypes.DoNotStart;
            s.TimeToSendData = at;
            s.SendDataInterval = 30;
            s.Initialize();
            return s;
        }

        static void Pump(Func<bool> done)
        {
            DateTime end = DateTime.Now.AddSeconds(20);
            while (!done() && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
        }

        static string[] Lines() => File.Exists(Sent) ? File.ReadAllLines(Sent) : new string[0];

        static T Field<T>(object server, string name) =>
            (T)server.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(server);

        [Fact]
        public void AtStartEachGoodOfTheGroupsGoesToTheScalesAndTheServerStops()
        {
            dynamic server = Server(StartTypes.WithServerStart, DateTime.Now);
            try
            {
                Assert.Equal("1=Shop scale;2=Deli scale", string.Join(";", ((Dictionary<int, string>)server.DriversList).Select(d => d.Key + "=" + d.Value)));
                server.StartWorking();
                Pump(() => !server.Started);
                Assert.False(server.Started);
                Assert.Equal(new[] { "101;Apples;2.50;2000101", "102;Pears;3.00;2000102" },
                    Lines().Select(l => string.Join(";", l.Split(';').Where((f, i) => i != 2 && i < 5))));
            }
            finally { server.StopWorking(); Directory.Delete(Tool, true); }
        }

        [Theory]
        [InlineData(StartTypes.Cycle, 0, 2, true)]
        [InlineData(StartTypes.EveryDayAtExactTime, 3, 0, true)]
        [InlineData(StartTypes.ExactDateTime, 0, 2, false)]
        public void EachStartTypeSendsOnItsTick(StartTypes type, int hoursAway, int sent, bool timerRunsOn)
        {
            while (DateTime.Now.Second >= 55) Thread.Sleep(100);
            dynamic server = Server(type, DateTime.Now.AddHours(hoursAway));
            try
            {
                server.StartWorking();
                MethodInfo tick = ((object)server).GetType().GetMethod("SendDataTimerTick", BindingFlags.NonPublic | BindingFlags.Instance);
                tick.Invoke(server, new object[] { null, EventArgs.Empty });
                System.Windows.Forms.Timer timer = Field<System.Windows.Forms.Timer>(server, "SendDataTimer");
                Assert.Equal(sent, Lines().Length);
                Assert.Equal(timerRunsOn, timer.Enabled);
                Assert.Equal(!timerRunsOn, (bool)timer.Tag);
            }
            finally { server.StopWorking(); Directory.Delete(Tool, true); }
        }

        [Fact]
        public void DoNotStartSendsNothingAndTheServerStops()
        {
            dynamic server = Server(StartTypes.DoNotStart, DateTime.Now);
            try
            {
                server.StartWorking();
                Pump(() => !server.Started);
                Assert.False(server.Started);
                Assert.Empty(Lines());
            }
            finally { server.StopWorking(); Directory.Delete(Tool, true); }
        }

        [Fact]
        public void WithoutTheUploaderTheServerStops()
        {
            dynamic server = Server(StartTypes.Cycle, DateTime.Now, installed: false);
            try
            {
                server.StartWorking();
                ((object)server).GetType().GetMethod("SendDataTimerTick", BindingFlags.NonPublic | BindingFlags.Instance)
                    .Invoke(server, new object[] { null, EventArgs.Empty });
                Assert.False(server.Started);
                Assert.Single(File.ReadAllLines(Path.Combine(Tool, "items.csv")));
                Assert.False(File.Exists(Sent));
            }
            finally { server.StopWorking(); Directory.Delete(Tool, true); }
        }
    }
}

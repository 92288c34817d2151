using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 012: the offline register driver through the stand-in of its COM driver (stubs/Mini_OffOLE), whose
    // register on port 7 is the folder COM7 in the working folder.
    public class Part012Tests
    {
        const string Held = "101;3800001;Soap;2.5;0;1;1;0\n102;3800002;Tea;4;0;1;2;0\n";

        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        // Runs the server with the given start types until it stops itself, in a working folder holding the register
        // folder COM7 with the given files (none: no register on the port); gives that folder.
        static string Run(DeviceServer s, StartTypes send, StartTypes get, string idString, params string[] files)
        {
            s.PortNumber = 7;
            s.BaudRate = 9600;
            s.IDString = idString;
            s.ServerObject = s.ServerPartner = "Default";
            s.GoodsGroupList = "Default";
            s.StartTypeSendData = send;
            s.StartTypeGetData = get;
            string cwd = Directory.GetCurrentDirectory(), com = Path.Combine(Path.GetTempPath(), "p012" + Guid.NewGuid().ToString("N"), "COM7");
            Directory.CreateDirectory(Path.GetDirectoryName(com));
            if (files.Length > 0) Directory.CreateDirectory(com);
            for (int i = 0; i + 1 < files.Length; i += 2) File.WriteAllText(Path.Combine(com, files[i]), files[i + 1]);
            Directory.SetCurrentDirectory(Path.GetDirectoryName(com));
            try
            {
                s.StartWorking();
                DateTime end = DateTime.Now.AddSeconds(20);
                while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            }
            finally { Directory.SetCurrentDirectory(cwd); }
            return com;
        }

        static DeviceServer Server()
        {
            TestHost.NewDatabase();
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, PriceOut2, TaxGroup, GroupID) VALUES ('101','3800001','Soap with a long name',2.5,1,1)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, PriceOut2, TaxGroup, GroupID) VALUES ('102','3800002','Tea',4,2,1)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, Name, PriceOut2, GroupID) VALUES ('A-7','Not an article',1,1)");
            GlobalData.WHPro.LoadGoods();
            return TestHost.Plugin("UnisystemMiniOffline.dll", "Unisystem Mini ECR Offline");
        }

        [Fact]
        public void GoodsWithArticleNumbersReplaceTheRegistersGoodsAndTheServerStops()
        {
            DeviceServer s = Server();
            string com = Run(s, StartTypes.WithServerStart, StartTypes.DoNotStart, "1;0000", "goods.txt", "999;0;Old;1;0;1;1;0\n");

            Assert.Equal("1;;Default;0;0;1;1;0\n101;3800001;Soap with a long nam;2.5;0;1;1;0\n102;3800002;Tea;4;0;1;2;0\n",
                File.ReadAllText(Path.Combine(com, "goods.txt")).Replace("\r", ""));
            Assert.False(s.Started);
            Assert.Equal(ServerActiveState.Stopped, s.ServerActiveState);
            Directory.Delete(Path.GetDirectoryName(com), true);
        }

        [Fact]
        public void SoldAndReturnedCountersBecomeOneSaleAndOneRefund()
        {
            DeviceServer s = Server();
            string com = Run(s, StartTypes.DoNotStart, StartTypes.WithServerStart, "1;0000", "goods.txt", Held,
                "sales.txt", "101;3;7.5;1;2.5\n102;2;8;0;0\n", "ecr.txt", "ECR-0042");

            Assert.Equal(2, N("SELECT COUNT(*) FROM operations WHERE OperType = 2 AND Note = 'ECR-0042' AND " +
                "((GoodID = 2 AND Qtty = 3 AND PriceOut = 2.5) OR (GoodID = 3 AND Qtty = 2 AND PriceOut = 4))"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM operations WHERE OperType = 34 AND Note = 'ECR-0042' AND GoodID = 2 AND Qtty = 1 AND PriceOut = 2.5"));
            Assert.Equal(3, N("SELECT COUNT(*) FROM operations"));
            Directory.Delete(Path.GetDirectoryName(com), true);
        }

        [Fact]
        public void NothingIsDoneWithoutTheRegisterOrItsLogin()
        {
            DeviceServer s = Server();
            Run(s, StartTypes.WithServerStart, StartTypes.WithServerStart, "1;0000");
            string com = Run(s, StartTypes.WithServerStart, StartTypes.WithServerStart, "no password", "goods.txt", Held, "sales.txt", "101;3;7.5;1;2.5\n");

            Assert.Equal(0, N("SELECT COUNT(*) FROM operations"));
            Assert.Equal(Held, File.ReadAllText(Path.Combine(com, "goods.txt")));
            Assert.False(s.Started);
            Directory.Delete(Path.GetDirectoryName(com), true);
        }
    }
}

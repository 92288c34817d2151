using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 027: the offline registers through the stand-in of their COM driver (stubs/MercuryCOM), whose registers
    // A1 and B2 are the folders MercuryOffline/A1 and MercuryOffline/B2 in the working folder.
    public class Part027Tests
    {
        static int N(string sql, params object[] p) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql, p));

        static DeviceServer Server(out string registers)
        {
            TestHost.NewDatabase();
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, BarCode2, Name, Measure1, PriceOut2, Ratio, TaxGroup, GroupID) VALUES ('101','3800001','2900001','Soap','pcs',2.5,6,1,1)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('103','2812345','Cheese','kg',9,2,1)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, PriceOut2, GroupID) VALUES ('TOOLONG7','3800009','Long code',1,1)");
            GlobalData.WHPro.LoadGoods();
            registers = Path.Combine(Path.GetTempPath(), "p027" + Guid.NewGuid().ToString("N"), "MercuryOffline");
            Directory.CreateDirectory(Path.Combine(registers, "A1"));
            Directory.CreateDirectory(Path.Combine(registers, "B2"));
            DeviceServer s = TestHost.Plugin("IncotexMercuryECROffline.dll", "Incotex Mercury ECR Offline");
            s.ServerId = "p027";
            s.GoodsGroupList = "Default";
            s.Clients = new List<Client>();
            foreach (string ecr in new[] { "A1", "B2" })
                s.Clients.Add(new Client(ecr, "", "p027", "", Path.Combine(registers, ecr, "in"), Path.Combine(registers, ecr, "out")) { Partner = "Default", Object = "Default" });
            return s;
        }

        // Runs the server in the folder that holds the registers until it stops itself (or calls during).
        static void Run(DeviceServer s, string registers, StartTypes send, StartTypes get, Action during = null)
        {
            string cwd = Directory.GetCurrentDirectory();
            Directory.SetCurrentDirectory(Path.GetDirectoryName(registers));
            try
            {
                s.StartTypeSendData = send;
                s.StartTypeGetData = get;
                s.SendDataInterval = 60;
                s.StartWorking();
                if (during != null) during();
                DateTime end = DateTime.Now.AddSeconds(20);
                while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            }
            finally { Directory.SetCurrentDirectory(cwd); }
        }

        [Fact]
        public void RegistersAreFoundOnceTheDriverIsThereAndKeptAsDevices()
        {
            string registers;
            DeviceServer s = Server(out registers);
            s.Clients.Clear();
            Assert.False(s.OpenDriverSettings());
            Assert.Equal(ServerActiveState.NotConfigured, s.ServerActiveState);

            // Settings -> Device properties on the stopped server, with the driver's program in the working folder
            string folder = Path.GetDirectoryName(registers), setup = Path.Combine(folder, "Third Party Drivers", "Incotex");
            Directory.CreateDirectory(setup);
            File.Copy(Path.Combine(TestHost.Out, "Third Party Drivers", "Incotex", "MercuryCOM.exe"), Path.Combine(setup, "MercuryCOM.exe"));
            GlobalData.AppWorkingFolder = folder + "/";
            GlobalData.CurrentSection = s.ServerId;
            string cwd = Directory.GetCurrentDirectory();
            Directory.SetCurrentDirectory(folder);
            try { s.ConfigServer(); }
            finally { Directory.SetCurrentDirectory(cwd); }

            Assert.Equal(new[] { "A1 " + Path.Combine(registers, "A1", "in") + " " + Path.Combine(registers, "A1", "out"), "B2 " + Path.Combine(registers, "B2", "in") + " " + Path.Combine(registers, "B2", "out") },
                s.Clients.Select(c => c.ECRSerialNumber + " " + c.ExchangeFolderInbox + " " + c.ExchangeFolderOutbox).OrderBy(c => c));
            foreach (Client c in s.Clients)
            {
                Assert.Equal("p027", GlobalData.Config.GetSection(c.RecordId).ElementInformation.Properties["serverId"].Value);
                GlobalData.SectionManager.DeleteSection(c.RecordId);
            }
            Directory.Delete(Path.GetDirectoryName(registers), true);
        }

        [Fact]
        public void GoodsAreWrittenForEachRegisterAndTakenByIt()
        {
            string registers;
            DeviceServer s = Server(out registers);
            Run(s, registers, StartTypes.WithServerStart, StartTypes.DoNotStart);

            var wares = new XmlDocument();
            wares.Load(Path.Combine(registers, "A1", "wares.xml"));
            Assert.Equal("1 Default  0.00 20% 0;101 Soap 3800001 2.50 20% 0 6:2900001;103 Cheese 2812345000000 9.00 9% 1",
                string.Join(";", wares.SelectNodes("//WARE").Cast<XmlElement>().Select(w => w.GetAttribute("PLU") + " " + w.GetAttribute("NAME") + " " +
                w.GetAttribute("BARCODE") + " " + w.GetAttribute("PRICE") + " " + w.GetAttribute("TAX") + " " + w.GetAttribute("WEIGHT") +
                string.Concat(w.SelectNodes("BARCODE").Cast<XmlElement>().Select(b => " " + b.GetAttribute("COUNT") + ":" + b.InnerText)))));
            Assert.False(File.Exists(Path.Combine(registers, "A1", "in", "data.xml")));
            Assert.Single(Directory.GetFiles(Path.Combine(registers, "B2", "in", "old")));
            Directory.Delete(Path.GetDirectoryName(registers), true);
        }

        [Fact]
        public void ReportsBecomeSalesAndRefundsOnceWithNewCashiersAdded()
        {
            string registers;
            DeviceServer s = Server(out registers);
            File.WriteAllLines(Path.Combine(registers, "A1", "sales.txt"), new[] {
                "R;12;15.06.2024;10:25:05;1;7;Maria;;9.00", "I;3800001;2.50;2;4.50", "I;2812345;9.00;0.5;4.50",
                "R;13;15.06.2024;10:30:00;2;1;Administrator;;2.50", "I;3800001;2.50;1;2.50",
                "R;14;15.06.2024;10:35:00;3;7;Maria;;50.00" });
            Run(s, registers, StartTypes.DoNotStart, StartTypes.WithServerStart);
            Run(s, registers, StartTypes.DoNotStart, StartTypes.WithServerStart);

            int maria = N("SELECT ID FROM users WHERE Name = 'Maria' AND Code = '7'");
            Assert.Equal("2/12/1/9/" + maria + ";34/13/3/2.5/1", string.Join(";", GlobalData.WHPro.dbApp
                .ExecuteDataset("SELECT OperType, ReceiptID, ReceiptType, Total, UserID FROM ecrreceipts ORDER BY ID", "r").Tables[0].Rows
                .Cast<System.Data.DataRow>().Select(r => r[0] + "/" + r[1] + "/" + r[2] + "/" + r[3] + "/" + r[4])));
            Assert.Equal(2, N("SELECT COUNT(*) FROM operations WHERE OperType = 2 AND UserRealTime = ? AND " +
                "((GoodID = 2 AND Qtty = 2 AND Discount = 10) OR (GoodID = 3 AND Qtty = 0.5 AND Discount = 0))", new DateTime(2024, 6, 15, 10, 25, 5)));
            Assert.Equal(1, N("SELECT COUNT(*) FROM operations WHERE OperType = 34 AND GoodID = 2 AND Qtty = 1"));
            Assert.Equal(2, Directory.GetFiles(Path.Combine(registers, "A1", "out", "old")).Length);
            Assert.False(Directory.Exists(Path.Combine(registers, "B2", "out", "old")));
            Directory.Delete(Path.GetDirectoryName(registers), true);
        }
    }
}

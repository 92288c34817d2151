using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 017: file exchange with a front-office POS; the test plays the POS side of the handshake.
    public class Part017Tests
    {
        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        // A database with goods 101 (moved today), 102 and card 555, and the server with one POS whose folders are made.
        static DeviceServer Server(string folder)
        {
            TestHost.NewDatabase();
            // its archives go to the host's Exchange/ARCHIVE; where that is made first, 024's Exchange/Archive becomes a
            // second folder under MONO_IOMAP and 024's zip fails (README, 024): this part works in a folder of its own
            GlobalData.AppWorkingFolder = folder + "/";
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, BarCode2, Name, PriceOut2, TaxGroup, GroupID) VALUES ('101','3800001','2900001','Soap',2.5,1,1)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, PriceOut2, TaxGroup, GroupID) VALUES ('102','3800002','Tea',4,2,1)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO partners (Code, Company, CardNumber, Discount) VALUES ('2','Club','555',10)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, ObjectID, Qtty, UserRealTime) VALUES (1, 1, 2, 1, 5, ?)", DateTime.Now);
            DeviceServer s = TestHost.Plugin("ShtrihMiniPOS.dll", "Штрих-М Кассир");
            s.ServerId = "p017";
            s.Clients = new List<Client> { new Client("1", "", "p017", "", Path.Combine(folder, "in"), Path.Combine(folder, "out")) { Partner = "Default", Object = "Default" } };
            s.GoodsGroupList = "Default";
            s.StartDate = DateTime.Today.AddDays(-1);
            s.EndDate = DateTime.Today.AddDays(1);
            Directory.CreateDirectory(Path.Combine(folder, "in"));
            return s;
        }

        // Runs the server until it stops itself; gives the names of the archives it made (and removes them).
        static string Run(DeviceServer s, StartTypes send, StartTypes get, string archive)
        {
            string zips = GlobalData.AppWorkingFolder + "Exchange/ARCHIVE/" + archive;
            string[] before = Directory.Exists(zips) ? Directory.GetFiles(zips) : new string[0];
            s.StartTypeSendData = send;
            s.StartTypeGetData = get;
            s.StartWorking();
            DateTime end = DateTime.Now.AddSeconds(30);
            while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            string made = "";
            foreach (string zip in Directory.GetFiles(zips).Except(before))
            {
                made += Encoding.ASCII.GetString(File.ReadAllBytes(zip));
                File.Delete(zip);
            }
            return made;
        }

        [Fact]
        public void CatalogueOfGoodsMovedInThePeriodAndCardsIsWrittenFlaggedAndArchived()
        {
            string folder = Path.Combine(Path.GetTempPath(), "p017" + Guid.NewGuid().ToString("N"));
            DeviceServer s = Server(folder);
            string zip = Run(s, StartTypes.WithServerStart, StartTypes.DoNotStart, "out");

            string[] spr = File.ReadAllLines(Path.Combine(folder, "out", "goods.spr"), Encoding.GetEncoding(1251));
            Assert.Equal(new[] { "##@@&&", "#", "!1;Discount by card;1;", "@1;2;Скидка по карте;1;1;10.00;Скидка по карте;;;;;;;;;;;",
                "%555;Club;Club;0.00;2;0;1;;0;;;;0;;;;;;", "(28;1;5;0.001;1.00;", "100000;;Default;;;;;;;;;;;;;0;0;",
                "101;3800001;Soap;Soap;2.50;0.000;0;;1;;1;;;;;100000;1;", "#101;2900001;Soap;Soap;2.50;;;;;1.000;", "$$$CLR" }, spr);
            Assert.True(File.Exists(Path.Combine(folder, "out", "flagGoods")));
            Assert.Contains("goods.spr", zip);
            Assert.Contains("flagGoods", zip);
            Directory.Delete(folder, true);
        }

        [Fact]
        public void SalesReportsAreBookedAfterTheHandshakeAndEachInboxArchived()
        {
            string folder = Path.Combine(Path.GetTempPath(), "p017" + Guid.NewGuid().ToString("N")), inbox = Path.Combine(folder, "in");
            DeviceServer s = Server(folder);
            string d = "15.06.2024;10:25:05;";
            File.WriteAllLines(Path.Combine(inbox, "0001.rep"), new[] { "#", "1", "Till 1",
                "1;" + d + "11;1;1;1;101;1;2.50;2;5.00", "2;" + d + "11;1;1;1;102;1;4.00;1;4.00", "3;" + d + "17;1;1;1;102;1;4.00;1;-0.40",
                "4;" + d + "40;1;1;1;0;0;0;3;8.60", "5;" + d + "55;1;1;1;0;0;0;0;8.60",
                "6;" + d + "13;1;2;1;101;1;2.50;-1;-2.50", "7;" + d + "55;1;2;1;0;0;0;0;2.50",
                "8;" + d + "50;1;3;1;0;0;0;0;100.00", "9;" + d + "61;1;4;1;0;0;0;0;108.60" });
            File.WriteAllLines(Path.Combine(inbox, "0000.rep"), new[] { "@", "1", "Till 1", "1;" + d + "11;1;9;1;101;1;2.50;7;17.50", "2;" + d + "55;1;9;1;0;0;0;0;17.50" });
            // a second POS, handled in the same second, with a report already booked: archived under its own name
            string inbox2 = Path.Combine(folder, "in2");
            Directory.CreateDirectory(inbox2);
            File.WriteAllLines(Path.Combine(inbox2, "0002.rep"), new[] { "@", "2", "Till 2" });
            s.Clients.Add(new Client("2", "", "p017", "", inbox2, Path.Combine(folder, "out2")) { Partner = "Default", Object = "Default" });
            int answered = 0;
            var pos = new Thread(() =>
            {
                foreach (string flag in new[] { Path.Combine(inbox, "flagSales"), Path.Combine(inbox2, "flagSales") })
                {
                    for (int i = 0; i < 1000 && !File.Exists(flag); i++) Thread.Sleep(10);
                    if (File.Exists(flag)) answered++;
                    File.Delete(flag);
                }
            });
            pos.Start();
            string zip = Run(s, StartTypes.DoNotStart, StartTypes.WithServerStart, "in");
            pos.Join();

            Assert.Equal(2, answered);
            Assert.Equal("2/1/1/8.6;34/2/3/2.5;1011/3/4/100;1011/4/6/108.6", string.Join(";", GlobalData.WHPro.dbApp
                .ExecuteDataset("SELECT OperType, ReceiptID, ReceiptType, Total FROM ecrreceipts WHERE ECRID = '1' ORDER BY ID", "r").Tables[0].Rows
                .Cast<System.Data.DataRow>().Select(r => r[0] + "/" + r[1] + "/" + r[2] + "/" + r[3])));
            Assert.Equal(2, N("SELECT COUNT(*) FROM operations WHERE OperType = 2 AND ((GoodID = 2 AND Qtty = 2 AND Discount = 0) OR (GoodID = 3 AND Qtty = 1 AND ROUND(Discount, 2) = 10))"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM payments WHERE OperType = 2 AND Mode = 1 AND Type = 3"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM operations WHERE OperType = 34 AND GoodID = 2 AND Qtty = 1"));
            Assert.Empty(Directory.GetFiles(inbox));
            Assert.Contains("0001.rep", zip);
            Assert.Contains("0002.rep", zip);
            Directory.Delete(folder, true);
        }
    }
}

using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 026: the text-file exchange plug-in ImportExportERPTaltedex, run from StartWorking as the host starts it once set
    // in the grid: through a folder, and over SFTP to Debian's sshd on loopback (port 40260, a local user made here).
    public class Part026Tests
    {
        const string Home = "/home/p026sftp";
        static void X(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);
        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));
        static string F(double d, string format) => d.ToString(format);
        static int Seq => Convert.ToInt32(GlobalData.GetApplicationProperty("sequenceNumber", "0"));

        // Goods A1 (a box of 12), A2 of group Drinks and B1 of another group; shop P7, warehouse W1, the depot code in the
        // registration; a sale of an electronic order, a plain sale and a sale already sent.
        static void Seed(bool sales = true)
        {
            TestHost.NewDatabase();
            X("INSERT INTO goodsgroups (ID, Name, Code) VALUES (2, 'Drinks', '002')");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, PriceOut2, GroupID, TaxGroup) VALUES (10, 'A1', 'Cola', 'box', 12, 2, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, PriceOut2, GroupID, TaxGroup) VALUES (11, 'A2', 'Water', 'pcs', 1, 1, 2, 2)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, PriceOut2, GroupID, TaxGroup) VALUES (12, 'B1', 'Bread', 'pcs', 1, 1, 1, 1)");
            X("INSERT INTO partners (ID, Code, Company, GroupID, Deleted) VALUES (7, 'P7', 'Shop', 1, 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, 'W1', 'Main', 0)");
            X("UPDATE registration SET BankVATAcct = 'D100_EO'");
            if (!sales) return;
            string order = "Electronic Order 501\r\nOrder Date 01.06.2024";
            Sale(1, 10, 7, 2, 24, order); Sale(1, 11, 7, 1, 1, order); Sale(1, 11, 7, 2, 1, order); Sale(1, 12, 7, 1, 1, order);
            Sale(2, 11, 1, 4, 1.2, "");
            Sale(3, 11, 7, 9, 1, "ProcessedTaltedex x");
        }

        static void Sale(int acct, int good, int partner, double qtty, double price, string note) =>
            X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceOut, Date, Note) VALUES (2, ?, ?, ?, 2, 1, ?, ?, '2024-03-05', ?)",
                acct, good, partner, qtty, price, note);

        static dynamic Server(StartTypes send, StartTypes get, Interfaces kind = Interfaces.File)
        {
            dynamic s = TestHost.Plugin("ImportExportERPTaltedex.dll", "Import/Export ERP Taltedex");
            s.ServerName = "p026";
            s.Interface = kind;
            s.GlobalExchangeFolder = Path.Combine(Path.GetTempPath(), "p026" + Guid.NewGuid().ToString("N"));
            s.FTPServerAddress = "127.0.0.1";
            s.FTPServerPort = "40260";
            s.UserLogin = "p026sftp";
            s.UserPassword = "Pass-026";
            s.GoodsIDField = GoodIDFields.Code;
            s.PartnerIDField = PartnerIDFields.Code;
            s.MeasureUnit = GoodsUnits.Trade;
            s.GoodsGroupList = "Drinks";
            s.ServerObject = "W1";
            s.SendDataInterval = 5;
            s.StartTypeSendData = send;
            s.StartTypeGetData = get;
            return s;
        }

        static void Run(dynamic s)
        {
            s.StartWorking();
            DateTime end = DateTime.Now.AddSeconds(60);
            while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            Assert.False(s.Started);
        }

        static string Md5(string file) => string.Join(" ", MD5.Create().ComputeHash(File.ReadAllBytes(file)));

        [Theory]
        [InlineData(GoodsUnits.Trade, "24.000000")]
        [InlineData(GoodsUnits.Consumer, "2.000000")]
        public void SalesAndPricesAreWrittenWithTheirManifestAndArchived(GoodsUnits unit, string a1Price)
        {
            Seed();
            dynamic s = Server(StartTypes.WithServerStart, StartTypes.DoNotStart);
            s.MeasureUnit = unit;
            int seq = Seq + 1;
            Run(s);
            string folder = s.GlobalExchangeFolder + "/IN/", price = F(double.Parse(a1Price, System.Globalization.CultureInfo.InvariantCulture), "0.000000");
            string sales = Directory.GetFiles(folder, "BG10_Sales_*_" + seq + ".txt").Single(), prices = Directory.GetFiles(folder, "BG10_Prices_*_" + seq + ".txt").Single();
            Assert.Equal(seq, Seq);
            Assert.Equal(new[] { "'BG10'|'D100'|'A1'|" + price + "|" + F(0.2, "0.000000"), "'BG10'|'D100'|'A2'|" + F(1, "0.000000") + "|" + F(0.09, "0.000000") }, File.ReadAllLines(prices));
            if (unit == GoodsUnits.Trade)
                Assert.Equal(new[]
                {
                    "501|'BG10'|'P7'|'W1'|'A'|01.06.2024|05.03.2024|'R3 FM'|'A1'|1|2|24|" + F(24, "0.00") + "|" + F(24, "0.00") + "|",
                    "501|'BG10'|'P7'|'W1'|'A'|01.06.2024|05.03.2024|'R3 FM'|'A2'|2|3|3|" + F(1, "0.00") + "|" + F(1, "0.00") + "|",
                    "0|'BG10'|'1'|'W1'|'A'|05.03.2024|05.03.2024|'R3 FM'|'A2'|0|4|4|" + F(1.2, "0.00") + "|" + F(1.2, "0.00") + "|",
                }, File.ReadAllLines(sales));
            Assert.Equal(new[] { Path.GetFileName(sales) + "=" + Md5(sales), Path.GetFileName(prices) + "=" + Md5(prices) },
                File.ReadAllLines(Directory.GetFiles(folder, "*_" + seq + ".import").Single()));
            Assert.True(File.Exists(s.GlobalExchangeFolder + "/Archive/IN/" + seq + ".zip"));
            Assert.Equal(0, N("SELECT COUNT(*) FROM operations WHERE OperType = 2 AND Note NOT LIKE 'ProcessedTaltedex %'"));
            Assert.Equal(0, N("SELECT COUNT(*) FROM operations WHERE Note LIKE 'ProcessedTaltedex ProcessedTaltedex%'"));
        }

        // The ERP's export: a manifest naming customers (the last line broken), points of sale and orders.
        static void Incoming(string folder)
        {
            Directory.CreateDirectory(folder);
            string tag = "_20240601_120000_15.txt";
            File.WriteAllLines(folder + "/BG10_CUSTOMERS" + tag, new[] { "1|BG10|99955|Big Customer Ltd|BG555|Long St|1|Sofia|BG|1000|02111|0888|fx|m@x|web|A", "x|BG10|99966|Broken" });
            File.WriteAllLines(folder + "/BG10_POAS" + tag, new[]
            {
                "1|BG10|P100|Corner Shop|55|L1|Shop St|5|Sofia|BG|1000|02222|0899|fx|e@x|w|D9|D8|CH|SC|FM|AR|SR|SV|RM|CD|TS|A",
                "2|BG10|P7|Shop|55|L2|Old St|7|Sofia|BG|1000|02333|0877|fx|e@x|w|D9|D8|CH|SC|FM|AR|SR|SV|RM|CD|TS|A",
            });
            File.WriteAllLines(folder + "/BG10_Orders" + tag, new[]
            {
                "#HEADER",
                "501|BG10|P100|Corner Shop|Shop St 5|123|E1|D9|01.06.2024|2024-06-20|CASH|T1|0|0|0|0|call first|1|CC",
                "502|BG10|P7|Shop|Old St 7|456|E1|D9|02.06.2024|2024-06-21|CASH|T1|0|0|0|0||1|CC",
                "#DETAILS",
                "501|1|BG10|A1|24|2|30|3|20|2|24|0|48|0|0|9|0|24|2",
                "501|2|BG10|NEW1|5|5|6|6|20|1|1|0|5|0|0|1|0|5|5",
                "502|1|BG10|A2|1|1|1|1|9|3|3|0|3|0|0|0|0|1|1",
            });
            File.WriteAllLines(folder + "/BG10_20240601_120000_15.export", new[] { "CUSTOMERS", "POAS", "Orders" }.Select(k => "BG10_" + k + tag + "=1 2 3"));
        }

        static void AssertImported()
        {
            Assert.Equal(1, N("SELECT COUNT(*) FROM partners WHERE Code = 'P100' AND Company = 'Corner Shop' AND Company2 = 'Big Customer Ltd' AND Bulstat = 'BG555 ' " +
                "AND Address = 'Shop St  5 ' AND Address2 = 'Long St  1 ' AND City2 = 'Sofia ' AND CardNumber = 'P100' AND Type = 0"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM partners WHERE Code = 'P7'"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM objects WHERE Code = 'D9'"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM goods WHERE Code = 'NEW1' AND Name = 'NEW1' AND PriceOut2 = 6"));
            Assert.Equal(24, N("SELECT Qtty FROM operations o JOIN partners p ON p.ID = o.PartnerID WHERE OperType = 19 AND p.Code = 'P100' AND GoodID = 10 " +
                "AND ObjectID = 2 AND PriceOut = 2 AND PriceIn = 2 AND Date LIKE '2024-06-20%' AND Note = 'Electronic Order 501' || char(13, 10) || 'Order Date 01.06.2024'"));
            Assert.Equal(3, N("SELECT Qtty FROM operations WHERE OperType = 19 AND PartnerID = 7 AND GoodID = 11 AND Note LIKE 'Electronic Order 502%'"));
            Assert.Equal(3, N("SELECT COUNT(*) FROM operations WHERE OperType = 19"));
        }

        [Fact]
        public void ExportedCustomersPointsOfSaleAndOrdersAreImportedOnceAndAnswered()
        {
            Seed(false);
            dynamic s = Server(StartTypes.DoNotStart, StartTypes.WithServerStart);
            string outbox = s.GlobalExchangeFolder + "/OUT";
            Incoming(outbox);
            Run(s);
            AssertImported();
            Assert.Equal(new[] { "CUSTOMERS", "POAS", "Orders" }.Select(k => "BG10_" + k + "_20240601_120000_15.txt|0|success|-1"),
                File.ReadAllLines(Directory.GetFiles(outbox, "*_15.status").Single()));
            Assert.Single(Directory.GetFiles(outbox));
            Assert.True(File.Exists(s.GlobalExchangeFolder + "/Archive/OUT/15.zip"));

            Incoming(outbox);
            Run(s);
            AssertImported();
        }

        // A send tick of each scheduled start type at "now", the start time being "now" shifted by the given days: whether
        // the export ran and whether the server goes on (a one-shot schedule stops it once done).
        [Theory]
        [InlineData(StartTypes.Cycle, 0, true, true, true)]
        [InlineData(StartTypes.Cycle, 0, false, false, true)]
        [InlineData(StartTypes.EveryDayAtExactTime, -3, true, true, true)]
        [InlineData(StartTypes.ExactDateTime, 0, true, true, false)]
        [InlineData(StartTypes.ExactDateTime, 1, true, false, true)]
        public void ScheduledSendRunsOnItsTick(StartTypes type, int days, bool sales, bool runs, bool goesOn)
        {
            Seed(sales);
            dynamic s = Server(type, StartTypes.DoNotStart);
            while (DateTime.Now.Second >= 58) Thread.Sleep(100);
            s.TimeToSendData = DateTime.Now.AddDays(days);
            int seq = Seq;
            s.StartWorking();
            object server = s;
            var timer = (System.Windows.Forms.Timer)server.GetType().GetField("SendDataTimer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(server);
            Assert.Equal(type == StartTypes.Cycle ? 300000 : 60000, timer.Interval);
            server.GetType().GetMethod("SendDataTimerTick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(server, new object[] { timer, EventArgs.Empty });
            Assert.Equal(runs ? seq + 1 : seq, Seq);
            for (int i = 0; i < 25 && (bool)s.Started; i++) { Thread.Sleep(100); Application.DoEvents(); }
            Assert.Equal(goesOn, (bool)s.Started);
            s.StopWorking();
        }

        static void Sh(string script)
        {
            Process p = Process.Start(new ProcessStartInfo("/bin/sh", "-c \"" + script + "\"") { UseShellExecute = false });
            p.WaitForExit();
        }

        [Fact]
        public void OverSftpTheExportIsUploadedAndTheErpExportFetchedAndAnswered()
        {
            string dir = Path.Combine(Path.GetTempPath(), "p026ssh");
            Directory.CreateDirectory(dir);
            Sh("id p026sftp || useradd -m p026sftp; echo p026sftp:Pass-026 | chpasswd; mkdir -p /run/sshd " + Home + "/in " + Home + "/out; rm -f " + Home +
                "/in/* " + Home + "/out/*; chown p026sftp " + Home + "/in " + Home + "/out; [ -f " + dir + "/key ] || ssh-keygen -q -t ed25519 -N '' -f " + dir + "/key");
            File.WriteAllText(dir + "/config", "Port 40260\nListenAddress 127.0.0.1\nHostKey " + dir + "/key\nPidFile " + dir + "/pid\nPasswordAuthentication yes\n" +
                "UsePAM no\nAllowUsers p026sftp\nSubsystem sftp internal-sftp\n");
            Process sshd = Process.Start(new ProcessStartInfo("/usr/sbin/sshd", "-D -e -f " + dir + "/config") { UseShellExecute = false, RedirectStandardError = true });
            try
            {
                for (int i = 0; i < 50; i++)
                    try { new TcpClient("127.0.0.1", 40260).Close(); break; } catch (SocketException) { Thread.Sleep(100); }
                Seed();
                Incoming(Home + "/out");
                dynamic s = Server(StartTypes.WithServerStart, StartTypes.WithServerStart, Interfaces.SFTP);
                string exchange = GlobalData.AppWorkingFolder + "Exchange";
                if (Directory.Exists(exchange)) Directory.Delete(exchange, true);
                Run(s);

                Assert.Equal(exchange, s.GlobalExchangeFolder);
                Assert.Equal(new[] { "BG10_Prices", "BG10_Sales", "import" }, Directory.GetFiles(Home + "/in").Select(f => f.EndsWith(".import") ? "import" : Path.GetFileName(f).Substring(0, 11).TrimEnd('_')).OrderBy(f => f));
                Assert.Empty(Directory.GetFiles(exchange + "/IN"));
                AssertImported();
                Assert.Single(Directory.GetFiles(Home + "/out", "*_15.status"));
                Assert.Empty(Directory.GetFiles(exchange + "/OUT"));
            }
            finally
            {
                sshd.Kill();
                sshd.WaitForExit();
            }
        }
    }
}

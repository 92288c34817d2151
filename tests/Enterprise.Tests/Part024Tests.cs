using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 024: the CSV exchange plug-in ImportExportEDINAV, run from StartWorking as the host starts it once set in the
    // grid: through a folder, and over FTP to Debian's pyftpdlib on loopback (port 40240, passive ports 40241-40249).
    public class Part024Tests
    {
        static readonly Encoding Cp1251 = Encoding.GetEncoding(1251);
        static void X(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);
        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        // Goods A1, A2 of group Drinks and B1 of another; client C7, warehouse W1, our distributor code D100; a sale of
        // NAV order 77 (a Drinks line and a bread line) and a sale already sent.
        static void Seed()
        {
            TestHost.NewDatabase();
            X("UPDATE registration SET Code = 'D100'");
            X("INSERT INTO goodsgroups (ID, Name, Code) VALUES (2, 'Drinks', '002')");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (10, 'A1', 'Кола', 'бр.', 6, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (11, 'A2', 'Water', 'л', 1, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (12, 'B1', 'Bread', 'кг', 1, 1, 1)");
            X("INSERT INTO partners (ID, Code, Company, Company2, City2, Address2, Bulstat, GroupID, Deleted) VALUES (7, 'C7', 'Shop', 'Магазин 7', 'Sofia', 'Main 1', '111', 1, 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, 'W1', 'Main', 0)");
            foreach (object[] r in new[] { new object[] { 1, 10, 3.0, "NAVOrder77;" }, new object[] { 1, 12, 1.0, "NAVOrder77;" }, new object[] { 2, 11, 1.0, "ProcessedNAV x" } })
                X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, VATIn, VATOut, Discount, Date, Note) " +
                  "VALUES (2, ?, ?, 7, 2, 1, ?, 0, 1.5, 0, 0.3, 0, '2024-03-05', ?)", r[0], r[1], r[2], r[3]);
        }

        static dynamic Server(StartTypes send, StartTypes get, Interfaces kind = Interfaces.File, string folder = null)
        {
            dynamic s = TestHost.Plugin("ImportExportEDINAV.dll", "Import/Export ERP NAV");
            s.ServerName = "p024";
            s.Interface = kind;
            s.GlobalExchangeFolder = folder ?? Path.Combine(Path.GetTempPath(), "p024" + Guid.NewGuid().ToString("N"));
            s.FTPServerAddress = "127.0.0.1:40240";
            s.UserLogin = "nav";
            s.UserPassword = "Pass-024";
            s.PartnerIDField = PartnerIDFields.Code;
            s.GoodsGroupList = "Drinks";
            s.ServerObject = "W1";
            s.StartTypeSendData = send;
            s.StartTypeGetData = get;
            return s;
        }

        static string Run(dynamic s)
        {
            s.StartWorking();
            DateTime end = DateTime.Now.AddSeconds(60);
            while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            Assert.False(s.Started);
            return s.GlobalExchangeFolder;
        }

        const string Orders = "DistributorNo;ContactNoDistr;ContactNoNAV;Name;Address;BULSTAT;OrderNo;OrderDate;RequestedShipmentDate;LineTotal;LineNo;ItemName;ItemNoDistr;QtyDistr;ItemNoNAV;QtyNAV;Status;ExportedOn;ExportedFileName\r\n" +
            "D100;C7;N7;Shop;Main 1;111;5001;01.06.2024;2024-06-03;2;1;Кола;A1;4;X1;4;;;\r\n" +
            "D100;C7;N7;Shop;Main 1;111;5001;01.06.2024;2024-06-03;2;2;Water;A2;2;X2;2;;;\r\n" +
            "D100;C7;N7;Shop;Main 1;111;5002;01.06.2024;2024-06-04;1;1;Water;A2;5;X2;5;;;\r\n";

        static Process Ftp(string root)
        {
            Directory.CreateDirectory(root + "/in");
            Directory.CreateDirectory(root + "/out");
            Process p = Process.Start(new ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 40240 -r 40241-40249 -w -u nav -P Pass-024 -d " + root)
                { UseShellExecute = false, RedirectStandardError = true });
            p.ErrorDataReceived += delegate { };
            p.BeginErrorReadLine();
            for (int i = 0; i < 100; i++)
            {
                try { using (new TcpClient("127.0.0.1", 40240)) return p; }
                catch (SocketException) { Thread.Sleep(100); }
            }
            return p;
        }

        static string Ours => "?I" + DateTime.Now.ToString("yyyyMMdd") + "_*.csv";

        static string[] Lines(string folder, string prefix) =>
            File.ReadAllLines(Directory.GetFiles(folder, prefix + DateTime.Now.ToString("yyyyMMdd") + "_01.csv").Single(), Cp1251);

        static void AssertSent(string folder)
        {
            Assert.Equal(new[] { "D100;1;Default;, ;;;;", "D100;C7;Магазин 7;Sofia, Main 1;111;;;" }, Lines(folder, "CI"));
            Assert.Equal(new[] { "D100;A1;Кола;бр.;;;", "D100;A2;Water;л;;;" }, Lines(folder, "AI"));
            Assert.Equal(new[] { "D100;C7;;1;05.03.24;2;1;A1;;3;5.4;;;;77;" }, Lines(folder, "SI"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM operations WHERE Note = 'ProcessedNAV NAVOrdeNAVOrder77;' AND GoodID = 10"));
        }

        static void AssertOrders()
        {
            Assert.Equal(4, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 10 AND PartnerID = 7 AND ObjectID = 2 AND Note = 'NAVOrder5001;' AND Date LIKE '2024-06-03%'"));
            Assert.Equal(2, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 11 AND Note = 'NAVOrder5001;'"));
            Assert.Equal(5, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 11 AND Note = 'NAVOrder5002;' AND Date LIKE '2024-06-04%'"));
            Assert.Equal(3, N("SELECT COUNT(*) FROM operations WHERE OperType = 19"));
        }

        [Fact]
        public void ClientsArticlesAndSalesAreWrittenAsCsvAndArchived()
        {
            Seed();
            string folder = Run(Server(StartTypes.WithServerStart, StartTypes.DoNotStart));
            AssertSent(folder + "/IN");
            Assert.Contains("SI" + DateTime.Now.ToString("yyyyMMdd") + "_01.csv", Encoding.ASCII.GetString(File.ReadAllBytes(Directory.GetFiles(folder + "/Archive/IN", "*.zip").Single())));
        }

        [Fact]
        public void OrderFilesBecomeOrderDocumentsOnce()
        {
            Seed();
            dynamic s = Server(StartTypes.DoNotStart, StartTypes.WithServerStart);
            string folder = s.GlobalExchangeFolder;
            Directory.CreateDirectory(folder + "/OUT");
            File.WriteAllText(folder + "/OUT/OO20240601_01.csv", Orders, Cp1251);
            Run(s);
            AssertOrders();
            Assert.Empty(Directory.GetFiles(folder + "/OUT"));
            Assert.Single(Directory.GetFiles(folder + "/Archive/OUT", "*.zip"));

            Run(Server(StartTypes.DoNotStart, StartTypes.WithServerStart, Interfaces.File, folder));
            Assert.Equal(3, N("SELECT COUNT(*) FROM operations WHERE OperType = 19"));
        }

        [Fact]
        public void OverFtpTheFilesAreUploadedAndTheOrdersDownloadedOnce()
        {
            Seed();
            string root = Path.Combine(Path.GetTempPath(), "p024ftp" + Guid.NewGuid().ToString("N"));
            Process ftp = Ftp(root);
            try
            {
                File.WriteAllText(root + "/out/OO20240601_01.csv", Orders, Cp1251);
                Run(Server(StartTypes.WithServerStart, StartTypes.DoNotStart, Interfaces.FTP));
                AssertSent(root + "/in");
                Assert.Empty(Directory.GetFiles(GlobalData.AppWorkingFolder + "Exchange/IN", Ours));

                Run(Server(StartTypes.DoNotStart, StartTypes.WithServerStart, Interfaces.FTP));
                AssertOrders();
                Assert.Empty(Directory.GetFiles(root + "/out"));
                Run(Server(StartTypes.DoNotStart, StartTypes.WithServerStart, Interfaces.FTP));
                Assert.Equal(3, N("SELECT COUNT(*) FROM operations WHERE OperType = 19"));

                // A refused login: nothing is sent and the files stay.
                X("UPDATE operations SET Note = 'NAVOrder78;' WHERE Acct = 2");
                dynamic s = Server(StartTypes.WithServerStart, StartTypes.DoNotStart, Interfaces.FTP);
                s.UserPassword = "wrong";
                Run(s);
                string[] kept = Directory.GetFiles(GlobalData.AppWorkingFolder + "Exchange/IN", Ours);
                Assert.Equal(3, kept.Length);
                Assert.Equal(3, Directory.GetFiles(root + "/in").Length);
                // The next send uploads them with its own.
                Run(Server(StartTypes.WithServerStart, StartTypes.DoNotStart, Interfaces.FTP));
                Assert.Empty(Directory.GetFiles(GlobalData.AppWorkingFolder + "Exchange/IN", Ours));
                Assert.Contains(";78;", File.ReadAllText(Directory.GetFiles(root + "/in", "SI*_01.csv").Single(), Cp1251));
            }
            finally
            {
                foreach (string f in Directory.GetFiles(GlobalData.AppWorkingFolder + "Exchange/IN", Ours)) File.Delete(f);
                ftp.Kill();
                ftp.WaitForExit();
            }
        }
    }
}

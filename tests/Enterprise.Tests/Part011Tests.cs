using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 011: the TCP cash-register driver against the stand-in register (out/DatecsRegister.exe) on loopback.
    public class Part011Tests
    {
        static readonly byte[] Date = { 15, 6, 24, 10, 25, 5 };

        static object Q(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteScalar(sql, p);
        static int N(string sql, params object[] p) => Convert.ToInt32(Q(sql, p));

        static dynamic Register(int port)
        {
            Type t = Assembly.LoadFrom(Path.Combine(TestHost.Out, "DatecsRegister.exe")).GetType("DatecsRegister.Register");
            dynamic r = Activator.CreateInstance(t, port, "DT000001", 1251);
            r.Start();
            return r;
        }

        // A new database with goods 101, 102 and discount card 555, and the driver set as the settings grid would.
        static dynamic Server(Interfaces kind, int port)
        {
            TestHost.NewDatabase();
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('101','3800001','Soap','pcs',2.5,1,1)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('102','3800002','Tea','pcs',4,2,1)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO partners (Code, Company, CardNumber, Discount) VALUES ('2','Club','555',10)");
            DeviceServer s = TestHost.Plugin("DatecsDP500Plus.dll", "Datecs DP 500+");
            Encoding e = Encoding.GetEncoding(1251);
            s.ServerEncoding = e.EncodingName + " (" + e.HeaderName + ", 1251)";
            s.ServerName = "p011-" + Guid.NewGuid().ToString("N");
            s.Interface = kind;
            s.IPAddress = "127.0.0.1";
            s.IPPort = port.ToString();
            s.RequestInterval = 50;
            s.ServerPartner = "Default";
            s.ServerObject = "Default";
            s.GoodsGroupList = "Default";
            return s;
        }

        static void Pump(Func<bool> done)
        {
            DateTime end = DateTime.Now.AddSeconds(30);
            while (!done() && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
        }

        // Where the driver keeps the last journal record number (its own path, joined as the driver joins it).
        static string Logs(dynamic server) => GlobalData.AppWorkingFolder + "Logs/" + server.ServerName;

        static void Stop(dynamic server, dynamic register)
        {
            server.StopWorking();
            if (register != null) register.Stop();
            if (Directory.Exists(Logs(server))) Directory.Delete(Logs(server), true);
        }

        // Frames the driver sent to the register that start with one of the prefixes ("SS CC").
        static string Sent(dynamic register, params string[] prefixes) =>
            string.Join("|", ((System.Collections.Generic.List<string>)register.Received).Where(l => prefixes.Any(l.StartsWith)));

        // One journal line "80;N;<96-byte record as hex>;": pairs of offset and value (long little-endian, string, bytes).
        static string J(int n, params object[] f)
        {
            var b = new byte[96];
            for (int i = 0; i < f.Length; i += 2)
            {
                byte[] v = f[i + 1] is string s ? Encoding.ASCII.GetBytes(s) : f[i + 1] as byte[] ?? BitConverter.GetBytes(Convert.ToInt64(f[i + 1]));
                Array.Copy(v, 0, b, (int)f[i], Math.Min(v.Length, 96 - (int)f[i]));
            }
            return "80;" + n + ";" + BitConverter.ToString(b).Replace("-", "") + ";";
        }

        static string Bon(int n, int type, int doc, string ecr, byte[] date = null) => J(n, 0, type, 1, date ?? Date, 8, doc, 23, ecr + "  ");

        // A sale of 101 x2 and 102, a pay-in of 50 and a Z report, records first..first+11.
        static string[] Journal(int first, string ecr) => new[]
        {
            Bon(first, 0x15, 21, ecr), J(first + 1, 0, 1, 3, 1, 4, 250, 16, 101, 32, 2000), J(first + 2, 0, 1, 3, 2, 4, 400, 16, 102, 32, 1000),
            J(first + 3, 0, 0x0C, 8, 900), J(first + 4, 0, 3, 8, 1000, 16, 100), Bon(first + 5, 0x16, 21, ecr),
            Bon(first + 6, 0x15, 22, ecr), J(first + 7, 0, 5, 8, 5000), Bon(first + 8, 0x16, 22, ecr),
            Bon(first + 9, 0x15, 23, ecr), J(first + 10, 0, 0x13), Bon(first + 11, 0x16, 23, ecr),
        };

        [Fact]
        public void OnlineReceiptsBecomeSaleAndRefundDocumentsWithTheirReceiptRows()
        {
            dynamic reg = Register(40110), server = Server(Interfaces.Network, 40110);
            server.StartWorking();
            reg.Push(1, 0x80, "1;0;101;2.50;2;;0;7;1");
            reg.Push(1, 0x80, "1;0;102;4.00;1;;0;7;2");
            reg.Push(1, 0x93, "1;0;2;3.00;1;;;7");          // department sale, VAT group 2
            reg.Push(1, 0x86, "1;0;1;0;-10");               // 10 % on the whole receipt
            reg.Push(1, 0x80, "1;0;102;5.00;-1;;0;7;4");    // a line taken back: refund
            reg.Push(9, 0x88, "1;0;0;;;;;7;;;14.00;20.00;x;;;");
            reg.Push(1, 0x92, "1;;;;;;;7");
            reg.Push(1, 0x80, "1;0;101;2.50;1;;0;8;1");
            reg.Push(9, 0x88, "1;0;0;;;;;8;;;2.50;2.50;;;;;"); // no foreign fields: a refund receipt
            reg.Push(1, 0x92, "1;;;;;;;8");
            reg.Push(1, 0x80, "1;0;101;2.50;1;;0;9;1");
            reg.Push(9, 0x88, "1;0;0;;;;;9;;;2.50;2.50;x;;;");
            reg.Push(1, 0x92, "1;;;;;;;10");                // closes another receipt: not booked
            Pump(() => reg.Pending == 0 && N("SELECT COUNT(*) FROM ecrreceipts") >= 3);
            DateTime more = DateTime.Now.AddSeconds(2);
            Pump(() => DateTime.Now > more);
            Stop(server, reg);

            Assert.Equal(3, N("SELECT COUNT(*) FROM operations WHERE OperType = 2 AND Discount = 10"));
            Assert.Equal(2, N("SELECT COUNT(*) FROM goods WHERE ID = 1 AND TaxGroup = 2")
                + N("SELECT COUNT(*) FROM operations WHERE OperType = 2 AND GoodID = 1 AND PriceOut = 2.7"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM operations o JOIN goods g ON g.ID = o.GoodID WHERE OperType = 34 AND g.Code = '102' AND Qtty = 1 AND PriceOut = 5"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM operations o JOIN goods g ON g.ID = o.GoodID WHERE OperType = 34 AND g.Code = '101'"));
            Assert.Equal("2/7/1/19;34/7/1/5;34/8/3/2.5", string.Join(";", GlobalData.WHPro.dbApp
                .ExecuteDataset("SELECT OperType, ReceiptID, ReceiptType, Total, ECRID FROM ecrreceipts ORDER BY ID", "r").Tables[0].Rows.Cast<System.Data.DataRow>()
                .Select(r => r[0] + "/" + r[1] + "/" + r[2] + "/" + r[3] + (r[4].ToString() == "DT000001" ? "" : "?"))));
        }

        [Fact]
        public void LookUpsAreAnsweredFromTheDatabaseAndUnknownOnesRefused()
        {
            dynamic reg = Register(40111), server = Server(Interfaces.Network, 40111);
            server.StartWorking();
            reg.Push(1, 0x81, "1;0;101;0;1");
            reg.Push(1, 0x84, "1;0;3800002;0;2");
            reg.Push(1, 0x81, "1;0;;0;1");
            reg.Push(9, 0x82, "1;0;555;");
            reg.Push(9, 0x83, "1;0;999;");
            string[] answers = { "01 04", "01 05", "09 04", "09 05" };
            Pump(() => reg.Pending == 0 && Sent(reg, answers).Split('|').Length == 5);
            Stop(server, reg);

            Assert.Equal("01 04 101;" + "Soap".PadRight(22) + ";1;3800001;2.50;1;1;1;1.000;1.000;0;;|01 04 102;" + "Tea".PadRight(22) +
                ";2;3800002;4.00;1;2;2;2.000;2.000;0;;|01 05 |09 04 C;0;-10;;;;|09 05 ", Sent(reg, answers));
        }

        [Fact]
        public void JournalIsCaughtUpFromTheStoredRecordNumber()
        {
            dynamic reg = Register(40112), server = Server(Interfaces.Network, 40112);
            foreach (string line in Journal(1, "DT000001")) reg.AddJournal(line);
            server.StartWorking();
            server.StopWorking();
            string stored = File.ReadAllText(Logs(server) + "/dp500lastRecord.num");
            reg.AddJournal(Bon(13, 0x15, 24, "DT000001", new byte[] { 15, 6, 24, 9, 30, 0 })); // 09:30:00: its data holds "1E0000"
            reg.AddJournal(J(14, 0, 1, 3, 1, 4, 250, 16, 101, 32, 1000));
            reg.AddJournal(Bon(15, 0x16, 24, "DT000001"));
            server.StartWorking();
            Stop(server, reg);

            Assert.Equal("13", stored);
            Assert.Equal("05 04 80;1;", Sent(reg, "05 04 80;1;"));
            Assert.Equal("2/21/1/9;1011/22/4/50;1011/23/6/0;2/24/1/0", string.Join(";", GlobalData.WHPro.dbApp
                .ExecuteDataset("SELECT OperType, ReceiptID, ReceiptType, Total FROM ecrreceipts ORDER BY ID", "r").Tables[0].Rows.Cast<System.Data.DataRow>()
                .Select(r => r[0] + "/" + r[1] + "/" + r[2] + "/" + r[3])));
            Assert.Equal(3, N("SELECT COUNT(*) FROM operations WHERE OperType = 2"));
        }

        [Fact]
        public void GoodsAreUploadedToTheRegister()
        {
            dynamic reg = Register(40113), server = Server(Interfaces.Network, 40113);
            server.AlternativeUnload = true;
            server.StartWorking();
            Stop(server, reg);

            Assert.Equal("05 0C |05 06 0;1;" + "Default".PadRight(22) + ";1;0;0.00;1;1;1;;;;|05 06 0;101;" + "Soap".PadRight(22) + ";1;3800001;2.50;1;1;1;;;;|" +
                "05 06 0;102;" + "Tea".PadRight(22) + ";2;3800002;4.00;1;2;2;;;;|05 0E 2500;1000;", Sent(reg, "05 06", "05 0C", "05 0E"));
        }

        [Fact]
        public void JournalFileIsImported()
        {
            dynamic server = Server(Interfaces.File, 0);
            string folder = Path.Combine(Path.GetTempPath(), "p011ej" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            File.WriteAllLines(Path.Combine(folder, "EJ0001.txt"), Journal(101, "DT000001"));
            File.WriteAllText(Path.Combine(folder, "other.txt"), "not a journal");
            server.GlobalExchangeFolderIn = folder;
            server.StartWorking();
            string stored = File.ReadAllText(Logs(server) + "/dp500lastRecord.num");
            Stop(server, null);
            Directory.Delete(folder, true);

            Assert.Equal("112", stored);
            Assert.Equal("DT000001/21;DT000001/22;DT000001/23", string.Join(";", GlobalData.WHPro.dbApp
                .ExecuteDataset("SELECT ECRID, ReceiptID FROM ecrreceipts ORDER BY ID", "r").Tables[0].Rows.Cast<System.Data.DataRow>()
                .Select(r => r[0] + "/" + r[1])));
            Assert.Equal(2, N("SELECT COUNT(*) FROM operations WHERE OperType = 2"));
        }
    }
}

using System;
using System.Collections.Generic;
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
    // Part 028: the serial ECR driver against the stand-in registers (out/KasbiRegister.exe) on a pseudo-terminal
    // linked as COM<n> in the working folder. Serial ports on pseudo-terminals open under Mono only with
    // out/libptymodem.so preloaded (LD_PRELOAD, see stubs/PtyModem).
    public class Part028Tests
    {
        static int N(string sql, params object[] p) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql, p));

        static string Rows(string sql) => string.Join(";", GlobalData.WHPro.dbApp.ExecuteDataset(sql, "r").Tables[0].Rows
            .Cast<System.Data.DataRow>().Select(r => string.Join("/", r.ItemArray)));

        // Runs the driver on COM<port> in a temporary working folder with the registers ecrs, after queue(register);
        // ends when the register has sent all its requests and the driver has answered expected frames.
        static List<string> Run(int port, int[] ecrs, int[] clients, int expected, Action<dynamic> queue)
        {
            TestHost.NewDatabase();
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('101','3800001','Soap','pcs',2.5,1,1)");
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('102','3800002','Tea','pcs',4,2,1)");
            GlobalData.WHPro.LoadGoods();
            string cwd = Directory.GetCurrentDirectory(), folder = Path.Combine(Path.GetTempPath(), "p028" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            Directory.SetCurrentDirectory(folder);
            Type t = Assembly.LoadFrom(Path.Combine(TestHost.Out, "KasbiRegister.exe")).GetType("KasbiRegister.Register");
            dynamic reg = Activator.CreateInstance(t, "COM" + port);
            dynamic server = Server(port, clients);
            try
            {
                foreach (int e in ecrs) reg.AddEcr(e);
                queue(reg);
                reg.Start();
                server.StartWorking();
                DateTime end = DateTime.Now.AddSeconds(30);
                while ((reg.Pending > 0 || reg.Received.Count < expected) && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(5); }
                Dictionary<int, int> polls = reg.Polls;
                return new List<string>(reg.Received) { "polled " + string.Join(",", polls.Keys.OrderBy(k => k)) };
            }
            finally
            {
                server.StopWorking();
                reg.Stop();
                Directory.SetCurrentDirectory(cwd);
                Directory.Delete(folder, true);
            }
        }

        // The driver set as the settings grid would: one client per ECR number, on the default object and partner.
        static dynamic Server(int port, int[] clients)
        {
            DeviceServer s = TestHost.Plugin("Kasbi_02MF_Online.dll", "Касби-02MФ Online");
            Encoding e = Encoding.GetEncoding(1251);
            s.ServerEncoding = e.EncodingName + " (" + e.HeaderName + ", 1251)";
            s.ServerName = "p028";
            s.Interface = Interfaces.Serial;
            s.PortNumber = port;
            s.BaudRate = 19200;
            s.DataBits = 8;
            s.Parity = System.IO.Ports.Parity.None;
            s.StopBit = System.IO.Ports.StopBits.One;
            s.RequestInterval = 30;
            s.DecimalPlaces = 2;
            s.Clients = clients.Select(c => new Client(c.ToString(), "", "", "", "", "") { Object = "Default", Partner = "Default" }).ToList();
            return s;
        }

        static string Name(string n) => BitConverter.ToString(Encoding.GetEncoding(1251).GetBytes(n.PadRight(16)));

        [Fact]
        public void PollsTheClientsRegistersAndAnswersLookUpsByCodeAndBarcode()
        {
            List<string> got = Run(280, new[] { 1, 2, 3 }, new[] { 1, 2 }, 4, reg =>
            {
                reg.Lookup(1, "101", 1.0);
                reg.LookupBarcode(2, "3800002", 2.0);
                reg.Lookup(1, "999", 1.0);       // unknown code: refused
                reg.Lookup(1, "101", 1.001);     // 10010 ten-thousandths, though 1.001 * 10^4 is just below it in binary
            });

            Assert.Equal(new[] {
                "01 08 00-00-00-FA-" + Name("Soap") + "-01-00-00-27-10",
                "02 09 00-00-01-90-" + Name("Tea") + "-02-00-00-4E-20",
                "01 08 02",
                "01 08 00-00-00-FA-" + Name("Soap") + "-01-00-00-27-1A",
                "polled 1,2" }, got);
        }

        [Fact]
        public void ReceiptsAreBookedAsSaleAndRefundDocumentsWithTheirReceiptRows()
        {
            List<string> got = Run(281, new[] { 1, 2 }, new[] { 1, 2 }, 10, reg =>
            {
                reg.Lookup(1, "101", 1.0);
                reg.Event(1, 1, 1, 2.0, 2.5, 5.0);
                reg.LookupBarcode(1, "3800002", 1.0);
                reg.Event(1, 1, 2, 1.0, 4.0, 4.0);
                reg.Close(1, 15, 1, 9.0);
                reg.Lookup(2, "102", 1.0);
                reg.Event(2, 2, 2, 1.0, 4.0, 4.0);   // first event a refund: the receipt is a refund
                reg.Close(2, 16, 3, 4.0);
                reg.Close(1, 17, 4, 50.0);           // pay-in
                reg.Close(1, 18, 5, 20.0);           // pay-out
            });

            Assert.Equal(7, got.Count(l => l.EndsWith(" 1E 00") || l.EndsWith(" 21 00")));
            Assert.Equal("2/1/2/2.5;2/2/1/4;34/2/1/4", Rows("SELECT OperType, GoodID - 1, Qtty, PriceOut FROM operations WHERE GoodID > 1 ORDER BY OperType, ID"));
            Assert.Equal("2/15/1/1/9;34/16/3/2/4;0/17/4/1/50;0/18/5/1/20",
                Rows("SELECT OperType, ReceiptID, ReceiptType, ECRID, Total FROM ecrreceipts ORDER BY ID"));
            Assert.Equal(1, N("SELECT COUNT(*) FROM ecrreceipts e JOIN operations o ON o.Acct = e.Acct AND o.OperType = e.OperType WHERE e.ReceiptID = 16"));
        }

        [Fact]
        public void StornoTakesBackTheLastLineAndAVoidedReceiptIsNotBooked()
        {
            Run(282, new[] { 1 }, new[] { 1 }, 10, reg =>
            {
                reg.Lookup(1, "101", 1.0);
                reg.Event(1, 1, 1, 1.0, 2.5, 2.5);
                reg.Lookup(1, "102", 1.0);
                reg.Event(1, 1, 2, 1.0, 4.0, 4.0);
                reg.Event(1, 4, 2, 1.0, 4.0, 4.0);   // storno of the last line
                reg.Close(1, 19, 1, 2.5);
                reg.Lookup(1, "102", 1.0);
                reg.Event(1, 1, 2, 1.0, 4.0, 4.0);
                reg.Event(1, 0x0A, 0, 0, 0, 0);      // void all
                reg.Close(1, 20, 1, 0);
            });

            Assert.Equal("2/1/2.5", Rows("SELECT OperType, GoodID - 1, PriceOut FROM operations WHERE GoodID > 1"));
            Assert.Equal("19", Rows("SELECT ReceiptID FROM ecrreceipts"));
        }

        [Fact]
        public void AMissingPortIsReportedAndTheServerStops()
        {
            TestHost.NewDatabase();
            dynamic server = Server(289, new[] { 1 });
            List<string> boxes = TestHost.Answer(DialogResult.OK, () => server.StartWorking());
            Assert.Single(boxes);
            Assert.False(server.Started);
        }
    }
}

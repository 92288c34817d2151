using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 025: the XML exchange plug-in ImportExportERPHellenic, run from StartWorking on a folder of its own as the host
    // starts it once set in the grid; the scheduled start types through the plug-in's own timer ticks.
    public class Part025Tests
    {
        static void X(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);
        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        // Goods of group Drinks (a carton of 12 and a bottle; X is too short a code), customers 7 and 8, a depot with a
        // 10-character code and a shop with a short one; sales from both, one of them an electronic order.
        static void Seed()
        {
            TestHost.NewDatabase();
            X("INSERT INTO goodsgroups (ID, Name, Code) VALUES (2, 'Drinks', '002')");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (10, 'A1', 'Cola', 'box', 12, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (11, 'A2', 'Water', 'pcs', 1, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (12, 'X', 'Short', 'pcs', 1, 2, 1)");
            X("INSERT INTO partners (ID, Code, Company, Bulstat, City, Address, Phone, MOL, GroupID, Deleted) VALUES (7, 'C7', 'Tom & Jerry', '111', 'Athens', 'Main 1', '555', 'Tom', 1, 0)");
            X("INSERT INTO partners (ID, Code, Company, Bulstat, City, Address, Phone, MOL, GroupID, Deleted) VALUES (8, 'C8', 'Kiosk', '222', 'Patra', 'Port 2', '', '', 1, 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, 'W100000001', 'Depot', 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (3, 'S1', 'Shop', 0)");
            Op(2, 1, 10, 7, 2, 24, "2024-03-05", "Electronic Order 77");
            Op(2, 1, 11, 7, 2, 3, "2024-03-05", "");
            Op(2, 2, 11, 8, 3, 5, "2024-03-06", "");
            Op(2, 3, 11, 8, 2, 1, "2024-03-07", "ProcessedHellenic ");
        }

        static void Op(int type, int acct, int good, int partner, int obj, double qtty, string date, string note) =>
            X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceOut, Date, UserRealTime, Note) VALUES (?, ?, ?, ?, ?, 1, ?, 1, ?, ?, ?)",
                type, acct, good, partner, obj, qtty, date, "2024-03-01 10:00:00", note);

        static dynamic Server(StartTypes send, StartTypes get)
        {
            dynamic s = TestHost.Plugin("ImportExportERPHellenic.dll", "Import/Export ERP Hellenic");
            s.ServerName = "HEL";
            s.Interface = Interfaces.File;
            s.GlobalExchangeFolder = Path.Combine(Path.GetTempPath(), "p025" + Guid.NewGuid().ToString("N"));
            s.GoodsIDField = GoodIDFields.Code;
            s.PartnerIDField = PartnerIDFields.Code;
            s.GoodsGroupList = "Drinks";
            s.PartnersGroupsList = "";
            s.SendDataInterval = 5;
            s.StartTypeSendData = send;
            s.StartTypeGetData = get;
            Directory.CreateDirectory(s.GlobalExchangeFolder + "/IN");
            return s;
        }

        static void WaitStopped(dynamic s)
        {
            DateTime end = DateTime.Now.AddSeconds(30);
            while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            Assert.False(s.Started);
        }

        static string Run(Action<dynamic> prepare = null)
        {
            dynamic s = Server(StartTypes.WithServerStart, StartTypes.WithServerStart);
            prepare?.Invoke(s);
            s.StartWorking();
            WaitStopped(s);
            return s.GlobalExchangeFolder;
        }

        // The ENTRY records of the one OUT file of a kind, each as its non-empty fields "NAME=value" joined by ';'.
        static string[] Entries(string folder, string kind)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(Directory.GetFiles(folder + "/OUT", "HEL_" + kind + "_*.xml").Single());
            return doc.DocumentElement.ChildNodes.Cast<XmlNode>().Select(e => string.Join(";", e.ChildNodes.Cast<XmlNode>()
                .Where(f => f.InnerText != "").Select(f => f.Name + "=" + f.InnerText))).OrderBy(e => e).ToArray();
        }

        [Fact]
        public void ProductsAndCustomersAreExportedAsEntries()
        {
            Seed();
            string folder = Run();
            Assert.Equal(new[] { "WS_ART_NUM=A1;WS_ART_NAME=Cola", "WS_ART_NUM=A2;WS_ART_NAME=Water" }, Entries(folder, "PRODUCTS"));
            Assert.Equal(new[]
            {
                "WS_OUTLET_NUMBER=1;SDO_NAME=Default",
                "WS_OUTLET_NUMBER=C7;SDO_NAME=Tom & Jerry;SDO_VAT_NUMBER=111;SDO_CONTACT_PERSON=Tom;SDO_DEL_ADDRESS1=Athens Main 1;SDO_PHONE1=555",
                "WS_OUTLET_NUMBER=C8;SDO_NAME=Kiosk;SDO_VAT_NUMBER=222;SDO_DEL_ADDRESS1=Patra Port 2",
            }, Entries(folder, "CUSTOMERS"));
            Assert.Equal(2, Directory.GetFiles(folder + "/ARCHIVE/OUT", "HEL_*.xml").Count(f => !f.Contains("SALES")));
        }

        [Fact]
        public void AlternativeUnloadAddsTheWarehousesAsCustomers()
        {
            Seed();
            string folder = Run(s => s.AlternativeUnload = true);
            Assert.Equal("1 1 C7 C8 S1 W100000001", string.Join(" ", Entries(folder, "CUSTOMERS").Select(e => e.Split(';')[0].Substring(17)).OrderBy(c => c)));
        }

        [Fact]
        public void SalesFromLongCodedWarehousesAreExportedAsInvoicesAndMarkedProcessed()
        {
            Seed();
            string folder = Run();
            string today = DateTime.Now.ToString("dd'/'MM'/'yy");
            Assert.Equal(string.Join("\n", new[]
            {
                "WS_OUTLET=C7;DOCUMENT_SEQUENCE=1;DOCUMENT_TYPE=0;MOVEMENT_CODE=0;TRANSACTION_DATE=01/03/24;EXTRACTION_DATE=" + today +
                    ";DELIVERY_DATE=05/03/24;WS_TRA_NUM=A1;QUANTITY=2;ORDER_NUMBER=77",
                "WS_OUTLET=C7;DOCUMENT_SEQUENCE=1;DOCUMENT_TYPE=0;MOVEMENT_CODE=0;TRANSACTION_DATE=01/03/24;EXTRACTION_DATE=" + today +
                    ";DELIVERY_DATE=05/03/24;WS_TRA_NUM=A2;QUANTITY=3",
            }), string.Join("\n", Entries(folder, "SALES")));
            Assert.Equal(2, N("SELECT COUNT(*) FROM operations WHERE Note LIKE 'ProcessedHellenic %' AND Acct = 1"));
            Assert.Equal(0, N("SELECT COUNT(*) FROM operations WHERE Note LIKE 'ProcessedHellenic %' AND Acct = 2"));
            Assert.Equal(0, N("SELECT COUNT(*) FROM operations WHERE Note LIKE 'ProcessedHellenic ProcessedHellenic%'"));
        }

        [Fact]
        public void IncomingOrdersBecomeOrderDocumentsAndTheInboxIsArchived()
        {
            Seed();
            Op(19, 50, 11, 7, 2, 1, "2024-06-01", "Electronic Order 503");
            string folder = Run(s =>
            {
                File.WriteAllText(s.GlobalExchangeFolder + "/IN/headers.xml",      // a file of an order without lines
                    "<ORDERS><ORDER><TRANUM>504</TRANUM><DELDAT>2024-06-20</DELDAT><ACTGRINUM>W100000001</ACTGRINUM><WS_OUTLET_NUMBER>C7</WS_OUTLET_NUMBER></ORDER></ORDERS>");
                File.WriteAllText(s.GlobalExchangeFolder + "/IN/orders.xml",
                    "<?xml version=\"1.0\"?><ORDERS>" +
                    "<ORDER><TRANUM>501</TRANUM><DELDAT>2024-06-20</DELDAT><ACTGRINUM>W100000001</ACTGRINUM><WS_OUTLET_NUMBER>C7</WS_OUTLET_NUMBER></ORDER>" +
                    "<DETAIL><TRANUM>501</TRANUM><UNI>2</UNI><SUU>1</SUU><WS_ART_NUM>A1</WS_ART_NUM></DETAIL>" +
                    "<DETAIL><TRANUM>501</TRANUM><UNI>3</UNI><SUU>0</SUU><WS_ART_NUM>A2</WS_ART_NUM></DETAIL>" +
                    "<ORDER><TRANUM>502</TRANUM><DELDAT>2024-06-20</DELDAT><ACTGRINUM>W100000001</ACTGRINUM><WS_OUTLET_NUMBER>NOPE</WS_OUTLET_NUMBER></ORDER>" +
                    "<DETAIL><TRANUM>502</TRANUM><UNI>1</UNI><SUU>0</SUU><WS_ART_NUM>A2</WS_ART_NUM></DETAIL>" +
                    "<ORDER><TRANUM>503</TRANUM><DELDAT>2024-06-20</DELDAT><ACTGRINUM>W100000001</ACTGRINUM><WS_OUTLET_NUMBER>C7</WS_OUTLET_NUMBER></ORDER>" +
                    "<DETAIL><TRANUM>503</TRANUM><UNI>9</UNI><SUU>0</SUU><WS_ART_NUM>A2</WS_ART_NUM></DETAIL></ORDERS>");
            });

            Assert.Equal(25, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 10 AND PartnerID = 7 AND ObjectID = 2 AND Note = 'Electronic Order 501' AND Date LIKE '2024-06-20%'"));
            Assert.Equal(3, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 11 AND Note = 'Electronic Order 501'"));
            Assert.Equal(3, N("SELECT COUNT(*) FROM operations WHERE OperType = 19"));
            Assert.Empty(Directory.GetFiles(folder + "/IN"));
            Assert.Contains("orders.xml", Encoding.ASCII.GetString(File.ReadAllBytes(Directory.GetFiles(folder + "/ARCHIVE/IN", "*.zip").Single())));
        }

        // A timer tick of the send schedule at "now" for a start time of "now" shifted by the given days: whether the export
        // ran (if not, its timer waits on), and whether the server goes on (a one-shot schedule stops it once done).
        [Theory]
        [InlineData(StartTypes.Cycle, 0, true, true)]
        [InlineData(StartTypes.EveryDayAtExactTime, -3, true, true)]
        [InlineData(StartTypes.ExactDateTime, 0, true, false)]
        [InlineData(StartTypes.ExactDateTime, 1, false, true)]
        public void ScheduledSendRunsOnItsTick(StartTypes type, int days, bool runs, bool goesOn)
        {
            Seed();
            dynamic s = Server(type, StartTypes.DoNotStart);
            while (DateTime.Now.Second >= 58) Thread.Sleep(100);
            s.TimeToSendData = DateTime.Now.AddDays(days);
            s.StartWorking();
            object server = s;
            var timer = (System.Windows.Forms.Timer)server.GetType().GetField("SendDataTimer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(server);
            Assert.Equal(type == StartTypes.Cycle ? 300000 : 60000, timer.Interval);
            server.GetType().GetMethod("SendDataTimerTick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(server, new object[] { timer, EventArgs.Empty });
            Assert.Equal(runs, Directory.GetFiles(s.GlobalExchangeFolder + "/OUT", "HEL_PRODUCTS_*.xml").Length == 1);
            if (!runs) Assert.True(timer.Enabled);
            if (goesOn)
            {
                for (DateTime end = DateTime.Now.AddSeconds(2); DateTime.Now < end; Thread.Sleep(10)) Application.DoEvents();
                Assert.True(s.Started);
                s.StopWorking();
            }
            else WaitStopped(s);
        }

        [Fact]
        public void NeitherJobRunsWhenBothAreNotStarted()
        {
            Seed();
            dynamic s = Server(StartTypes.DoNotStart, StartTypes.DoNotStart);
            File.WriteAllText(s.GlobalExchangeFolder + "/IN/orders.xml", "<ORDERS/>");
            s.StartWorking();
            WaitStopped(s);
            Assert.Empty(Directory.GetFiles(s.GlobalExchangeFolder + "/OUT"));
            Assert.Single(Directory.GetFiles(s.GlobalExchangeFolder + "/IN"));
        }
    }
}

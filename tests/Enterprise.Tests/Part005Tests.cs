using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 005: the DMS export/import plug-in (ImportExportDMSTelnevex) with its ExcelExport library, run from StartWorking
    // on a folder of its own, as the host starts it once set in the grid (both jobs at start).
    public class Part005Tests
    {
        static void X(string sql) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql);
        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        // Goods of group Drinks (a carton of 12, a bottle, a promo pack made of 4 cartons of cups), two customers, an agent, a
        // warehouse with stock; a sale, a refund, a promo sale and a sale already processed.
        static void Seed()
        {
            TestHost.NewDatabase();
            X("INSERT INTO goodsgroups (ID, Name, Code) VALUES (2, 'Drinks', '002')");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, PriceOut2, GroupID, TaxGroup) VALUES (10, 'A1', 'Cola', 'кашон', 12, 1.5, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, PriceOut2, GroupID, TaxGroup) VALUES (11, 'A2', 'Water', 'pcs', 1, 0.8, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (12, 'PROMO1', 'Promo pack', 'pcs', 1, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (13, 'C1', 'Cup', 'кашон', 1, 1, 1)");
            X("INSERT INTO partners (ID, Code, Company, Bulstat, Address, City, CardNumber, GroupID, Deleted) VALUES (7, '7', 'Shop Plovdiv', '111', 'Main 1', 'Пловдив, 4000', 'K7', 1, 0)");
            X("INSERT INTO partners (ID, Code, Company, Bulstat, Address, City, CardNumber, GroupID, Deleted) VALUES (8, 'ABC', 'Village Shop', '222', 'Square 2', 'Бистрица, София Област, 1444', '', 1, 0)");
            X("INSERT INTO users (ID, Code, Name, UserLevel, Deleted) VALUES (5, 'S5', 'Agent Five', 0, 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, 'W1', 'Main warehouse', 0)");
            X("INSERT INTO store (ObjectID, GoodID, Qtty) VALUES (2, 10, 30)");
            X("INSERT INTO store (ObjectID, GoodID, Qtty) VALUES (2, 11, 5)");
            Op(2, 1, 10, 7, 24, 1.5, 10, "2024-03-05", "");
            Op(2, 1, 11, 7, 3, 0.8, 0, "2024-03-05", "");
            Op(34, 2, 11, 8, 1, 0.8, 0, "2024-03-06", "");
            Op(2, 3, 12, 7, 2, 5, 0, "2024-03-07", "");
            Op(21, 90, 12, 0, 1, 0, 0, "2024-01-01", "");
            Op(20, 90, 13, 0, 4, 0, 0, "2024-01-01", "");
            Op(2, 4, 10, 7, 1, 1.5, 0, "2024-03-08", "Processed ");
        }

        static void Op(int type, int acct, int good, int partner, double qtty, double price, double discount, string date, string note) =>
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceOut, Discount, Date, Note) " +
                "VALUES (?, ?, ?, ?, 2, 5, ?, ?, ?, ?, ?)", new object[] { type, acct, good, partner, qtty, price, discount, date, note });

        // Starts the plug-in as the host would with the grid's settings and waits until both one-shot jobs have stopped it.
        static string Run(Action<string> prepare = null)
        {
            string folder = Path.Combine(Path.GetTempPath(), "p005" + Guid.NewGuid().ToString("N"));
            dynamic s = TestHost.Plugin("ImportExportDMSTelnevex.dll", "Import/Export DMS Telnevex");
            s.ServerName = "p005";
            s.Interface = Interfaces.File;
            s.GlobalExchangeFolder = folder;
            s.GoodsGroupList = "Drinks";
            s.PartnersGroupsList = "";
            s.StartTypeSendData = StartTypes.WithServerStart;
            s.StartTypeGetData = StartTypes.WithServerStart;
            Directory.CreateDirectory(folder + "/IN");
            prepare?.Invoke(folder + "/IN");
            s.StartWorking();
            DateTime end = DateTime.Now.AddSeconds(30);
            while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            Assert.False(s.Started);
            return folder;
        }

        static string[] Lines(string folder, string file) => File.ReadAllLines(Path.Combine(folder, "OUT", file)).OrderBy(l => l).ToArray();

        [Fact]
        public void CustomersAreExportedWithPaddedCodesRegionsAndFirstSaleDates()
        {
            Seed();
            string folder = Run();
            string today = DateTime.Now.ToString("yyyyMMdd");
            Assert.Equal(new[]
            {
                "1,0000000000,222,Village Shop,Square 2,1444,Бистрица,22,20240306,,,,V",
                "1,0000000001,,Default,,,,," + today + ",,,,V",
                "1,0000000007,111,Shop Plovdiv,Main 1,4000,Пловдив,16,20240305,K7,,,V",
            }, Lines(folder, "indirect_customer.csv"));
            Assert.Single(Directory.GetFiles(folder + "/ARCHIVE/OUT", "*indirect_customer.csv"));
        }

        [Fact]
        public void SalesAreExportedAsSellOutWithPricesAndPromoPacksSplitThenMarkedProcessed()
        {
            Seed();
            string folder = Run();
            Assert.Equal(new[]
            {
                "1,0000000000,BR,S5,2,20240306,A2,1,PZ,0.8,0.8,0,1",
                "1,0000000007,FA,S5,1,20240305,A1,24,CT,1.5,1.5,3.6,1",
                "1,0000000007,FA,S5,1,20240305,A2,3,PZ,0.8,0.8,0,2",
                "1,0000000007,FA,S5,3,20240307,C1,8,CT,0,0,0,1",
            }, Lines(folder, "sell-out.csv"));
            Assert.Equal(0, N("SELECT COUNT(*) FROM operations WHERE OperType IN (2, 34) AND Note NOT LIKE 'Processed %'"));
            Assert.Equal(0, N("SELECT COUNT(*) FROM operations WHERE Note LIKE 'Processed Processed%'"));
            Assert.False(File.Exists(Path.Combine(Run(), "OUT", "sell-out.csv")));
        }

        [Fact]
        public void StockIsExportedPerWarehouseAndWarehousesAndAgentsAsWorkbooks()
        {
            Seed();
            string folder = Run();
            string today = DateTime.Now.ToString("yyyyMMdd");
            Assert.Equal(new[] { today + ",1,A1,001,W1,30,CT", today + ",1,A2,001,W1,5,PZ" }, Lines(folder, "stock.csv"));

            string objects = Workbook(folder, "objects.xls"), agents = Workbook(folder, "agents.xls");
            Assert.Contains("Warehouse description", objects);
            Assert.Contains("Main warehouse", objects);
            Assert.Contains("Default", objects);
            Assert.Contains("Agent Five", agents);
            Assert.DoesNotContain("Administrator", agents);
        }

        // The text of an Excel 97-2003 workbook (its strings are kept as plain bytes for Latin text).
        static string Workbook(string folder, string file)
        {
            byte[] data = File.ReadAllBytes(Path.Combine(folder, "OUT", file));
            Assert.Equal(new byte[] { 0xD0, 0xCF, 0x11, 0xE0 }, data.Take(4).ToArray());
            return Encoding.GetEncoding(28591).GetString(data);
        }

        [Fact]
        public void IncomingOrdersBecomeOrderDocumentsAndTheInboxIsArchived()
        {
            Seed();
            Op(19, 50, 11, 7, 1, 0.8, 0, "2024-06-01", "Electronic Order 503");
            string folder = Run(inbox => File.WriteAllText(Path.Combine(inbox, "orders.xml"),
                "<?xml version=\"1.0\"?><ORDERS>" +
                "<ORDER><TRANUM>501</TRANUM><DELDAT>2024-06-20</DELDAT><ACTGRINUM>W1</ACTGRINUM><WS_OUTLET_NUMBER>7</WS_OUTLET_NUMBER></ORDER>" +
                "<DETAIL><TRANUM>501</TRANUM><UNI>2</UNI><SUU>1</SUU><WS_ART_NUM>A1</WS_ART_NUM></DETAIL>" +
                "<DETAIL><TRANUM>501</TRANUM><UNI>3</UNI><SUU>0</SUU><WS_ART_NUM>A2</WS_ART_NUM></DETAIL>" +
                "<ORDER><TRANUM>502</TRANUM><DELDAT>2024-06-20</DELDAT><ACTGRINUM>W1</ACTGRINUM><WS_OUTLET_NUMBER>NOPE</WS_OUTLET_NUMBER></ORDER>" +
                "<DETAIL><TRANUM>502</TRANUM><UNI>1</UNI><SUU>0</SUU><WS_ART_NUM>A2</WS_ART_NUM></DETAIL>" +
                "<ORDER><TRANUM>503</TRANUM><DELDAT>2024-06-20</DELDAT><ACTGRINUM>W1</ACTGRINUM><WS_OUTLET_NUMBER>7</WS_OUTLET_NUMBER></ORDER>" +
                "<DETAIL><TRANUM>503</TRANUM><UNI>9</UNI><SUU>0</SUU><WS_ART_NUM>A2</WS_ART_NUM></DETAIL></ORDERS>"));

            Assert.Equal(25, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 10 AND PartnerID = 7 AND ObjectID = 2 AND Note = 'Electronic Order 501' AND Date LIKE '2024-06-20%'"));
            Assert.Equal(3, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 11 AND Note = 'Electronic Order 501'"));
            Assert.Equal(3, N("SELECT COUNT(*) FROM operations WHERE OperType = 19"));
            Assert.Empty(Directory.GetFiles(folder + "/IN"));
            string zip = Directory.GetFiles(folder + "/ARCHIVE/IN", "*.zip").Single();
            Assert.Contains("orders.xml", Encoding.ASCII.GetString(File.ReadAllBytes(zip)));
        }
    }
}

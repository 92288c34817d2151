using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 021: the EDI exchange plug-in ImportExportEDIDisco, run from StartWorking on a folder of its own as the host
    // starts it once set in the grid: orders read from IN, sales invoices and stock written to OUT.
    public class Part021Tests
    {
        static void X(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);
        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        // Goods of group Drinks (a carton of 6 and a bottle) and bread of another group; client shops C7 and C8 of partner
        // group North, warehouse W1 named Main holding stock.
        static void Seed()
        {
            TestHost.NewDatabase();
            X("INSERT INTO goodsgroups (ID, Name, Code) VALUES (2, 'Drinks', '002')");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (10, 'A1', 'Cola', 'бр.', 6, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (11, 'A2', 'Water', 'л', 1, 2, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (12, 'B1', 'Bread', 'кг', 1, 1, 1)");
            X("INSERT INTO partnersgroups (ID, Code, Name) VALUES (2, '002', 'North')");
            X("INSERT INTO partners (ID, Code, Company, City, Address, Bulstat, Type, GroupID, Deleted) VALUES (7, 'C7', 'Shop 7', 'Sofia', 'Main 1', '111', 0, 2, 0)");
            X("INSERT INTO partners (ID, Code, Company, City, Address, Bulstat, Type, GroupID, Deleted) VALUES (8, 'C8', 'Shop 8', 'Varna', 'Sea 2', '222', 0, 2, 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, 'W1', 'Main', 0)");
            X("INSERT INTO store (ObjectID, GoodID, Qtty) VALUES (2, 10, 12), (2, 11, 0), (2, 12, 5), (1, 11, 9)");
        }

        static void Sale(int acct, int good, int partner, double qtty, string note) =>
            X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, VATIn, VATOut, Discount, Date, UserRealTime, Note) " +
              "VALUES (2, ?, ?, ?, 2, 1, ?, 1, 2, 0, 0.4, 0, '2024-03-05', '2024-03-05 10:00:00', ?)", acct, good, partner, qtty, note);

        static dynamic Server(StartTypes send, StartTypes get)
        {
            dynamic s = TestHost.Plugin("ImportExportEDIDisco.dll", "Import/Export EDI Disco");
            s.ServerName = "p021";
            s.Interface = Interfaces.File;
            s.GlobalExchangeFolder = Path.Combine(Path.GetTempPath(), "p021" + Guid.NewGuid().ToString("N"));
            s.GoodsIDField = GoodIDFields.Code;
            s.PartnerIDField = PartnerIDFields.Code;
            s.GoodsGroupList = "Drinks";
            s.ServerObject = "Main";
            s.StartTypeSendData = send;
            s.StartTypeGetData = get;
            Directory.CreateDirectory(s.GlobalExchangeFolder + "/IN");
            return s;
        }

        static void Run(dynamic s)
        {
            s.StartWorking();
            DateTime end = DateTime.Now.AddSeconds(60);
            while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            Assert.False(s.Started);
        }

        // The records of the one OUT file of a kind, each as its child elements "Name=value" joined by ';'.
        static string[] Records(string file, string name) => Doc(file).GetElementsByTagName(name).Cast<XmlNode>()
            .Select(e => string.Join(";", e.ChildNodes.Cast<XmlNode>().Select(f => f.Name + "=" + f.InnerText))).ToArray();

        static XmlDocument Doc(string file) { XmlDocument d = new XmlDocument(); d.Load(file); return d; }

        static string Orders(string file) => "<?xml version=\"1.0\" encoding=\"utf-8\"?><ReceiveOrders>" +
            "<Order><OrderNumber>O1</OrderNumber><OrderDate>2024-06-01</OrderDate><DeliveryDate>2024-06-03</DeliveryDate><OutletCode>C7</OutletCode></Order>" +
            "<Order><OrderNumber>O2</OrderNumber><OrderDate>2024-06-02</OrderDate><OutletCode>C8</OutletCode></Order>" +
            "<OrderLines><OrderNumber>O1</OrderNumber><OrderLineNumber>10</OrderLineNumber><SKUCode>A1</SKUCode><Quantity>2</Quantity><Promotion>1</Promotion></OrderLines>" +
            "<OrderLines><OrderNumber>O1</OrderNumber><OrderLineNumber>20</OrderLineNumber><SKUCode>A2</SKUCode><Quantity>3</Quantity></OrderLines>" +
            "<OrderLines><OrderNumber>O2</OrderNumber><OrderLineNumber>10</OrderLineNumber><SKUCode>A2</SKUCode><Quantity>5</Quantity></OrderLines>" +
            "</ReceiveOrders>";

        [Fact]
        public void IncomingOrdersBecomeOrderDocumentsOnceAndTheInboxIsArchived()
        {
            Seed();
            string name = "ord" + Guid.NewGuid().ToString("N");
            dynamic s = Server(StartTypes.DoNotStart, StartTypes.WithServerStart);
            File.WriteAllText(s.GlobalExchangeFolder + "/IN/" + name + ".xml", Orders(name));
            Run(s);
            Assert.Equal(12, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 10 AND PartnerID = 7 AND ObjectID = 2 AND Note = '" + name + "|O1|' AND Date LIKE '2024-06-03%'"));
            Assert.Equal(3, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 11 AND PartnerID = 7"));
            Assert.Equal(5, N("SELECT Qtty FROM operations WHERE OperType = 19 AND PartnerID = 8 AND Note = '" + name + "|O2|' AND Date LIKE '2024-06-02%'"));
            Assert.Empty(Directory.GetFiles((string)s.GlobalExchangeFolder + "/IN"));
            Assert.Contains(name + ".xml", Encoding.ASCII.GetString(File.ReadAllBytes(Directory.GetFiles((string)s.GlobalExchangeFolder + "/ARCHIVE/IN", "*.zip").Single())));
            Assert.Contains("Поръчки 2", (string)s.ServerMessage);

            // The same file again: both orders exist already and are skipped.
            dynamic again = Server(StartTypes.DoNotStart, StartTypes.WithServerStart);
            File.WriteAllText(again.GlobalExchangeFolder + "/IN/" + name + ".xml", Orders(name));
            Run(again);
            Assert.Equal(3, N("SELECT COUNT(*) FROM operations WHERE OperType = 19"));
        }

        [Fact]
        public void SalesOfTheGroupsAreSentWithTheirOrderLinesAndMarkedInvoiced()
        {
            Seed();
            string name = "ord" + Guid.NewGuid().ToString("N");
            Directory.CreateDirectory(GlobalData.AppWorkingFolder + "XMLDatabaseDisco");
            File.WriteAllText(Path.Combine(GlobalData.AppWorkingFolder + "XMLDatabaseDisco", name + ".xml"), Orders(name));
            X("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, Provider, TaxDate) VALUES (1, '0000000042', 2, '2024-03-06', 'Ann', '2024-03-06')");
            Sale(1, 10, 7, 12, name + "|O1|"); Sale(1, 11, 7, 3, name + "|O1|"); Sale(1, 12, 7, 1, name + "|O1|");
            Sale(2, 11, 8, 4, "");
            Sale(3, 11, 8, 1, "INVOICE;x");
            dynamic s = Server(StartTypes.WithServerStart, StartTypes.DoNotStart);
            Run(s);

            string file = Directory.GetFiles((string)s.GlobalExchangeFolder + "/OUT", "Sales_*.xml").Single();
            Assert.Equal("SendSales", Doc(file).DocumentElement.Name);
            Assert.Equal(new[]
            {
                "DocumentID=1;DocumentNumber=1;DocumentDate=06.03.2024;DistributorOutletCode=C7;DistributorOutletName=Shop 7;DistributorOutletCity=Sofia;DistributorOutletAddress=Main 1;CompanyName=Shop 7;CompanyAddress=Main 1;CompanyIDNumber=111",
                "DocumentID=2;DocumentNumber=2;DocumentDate=05.03.2024;DistributorOutletCode=C8;DistributorOutletName=Shop 8;DistributorOutletCity=Varna;DistributorOutletAddress=Sea 2;CompanyName=Shop 8;CompanyAddress=Sea 2;CompanyIDNumber=222",
            }, Records(file, "SalesDocument").OrderBy(r => r));
            Assert.Equal(new[]
            {
                "DocumentID=1;DocumentLine=1;InvoiceNumber=0000000042;InvoiceDate=06.03.2024;DistributorItemCode=A1;DistributorItemName=Cola;MeasureUnit=PCE;BottleCount=6;DistributorQuantity=2.000;WarehouseCode=W1;OrderNumber=O1;OrderLineNumber=10;Promotion=1",
                "DocumentID=1;DocumentLine=2;InvoiceNumber=0000000042;InvoiceDate=06.03.2024;DistributorItemCode=A2;DistributorItemName=Water;MeasureUnit=LTR;BottleCount=1;DistributorQuantity=3.000;WarehouseCode=W1;OrderNumber=O1;OrderLineNumber=20;Promotion=0",
                "DocumentID=2;DocumentLine=1;InvoiceNumber=;InvoiceDate=;DistributorItemCode=A2;DistributorItemName=Water;MeasureUnit=LTR;BottleCount=1;DistributorQuantity=4.000;WarehouseCode=W1;OrderNumber=;OrderLineNumber=;Promotion=0",
            }, Records(file, "SalesDocumentLine").OrderBy(r => r));
            Assert.Equal(4, N("SELECT COUNT(*) FROM operations WHERE Note LIKE 'INVOICE;%' AND Acct IN (1, 2)"));
            Assert.True(File.Exists(GlobalData.AppWorkingFolder + "XMLDatabaseDisco/INVOICE" + Path.GetFileName(file)));
            string zip = Encoding.ASCII.GetString(File.ReadAllBytes(Directory.GetFiles((string)s.GlobalExchangeFolder + "/ARCHIVE/OUT", "*.zip").Single()));
            Assert.Contains(Path.GetFileName(file), zip);
            Assert.Contains("Stock_", zip);
        }

        [Fact]
        public void StockOfTheServerObjectIsSent()
        {
            Seed();
            dynamic s = Server(StartTypes.WithServerStart, StartTypes.DoNotStart);
            Run(s);
            string file = Directory.GetFiles((string)s.GlobalExchangeFolder + "/OUT", "Stock_*.xml").Single();
            Assert.Equal("SendStock", Doc(file).DocumentElement.Name);
            Assert.Equal(new[] { "StockDate=" + DateTime.Now.ToString("dd.MM.yyyy") + ";DistributorItemCode=A1;DistributorItemName=Cola;MeasureUnit=PCE;BottleCount=6;WarehouseCode=W1;DistributorQuantity=12.000" },
                Records(file, "Stock"));
            Assert.Empty(Directory.GetFiles((string)s.GlobalExchangeFolder + "/OUT", "Sales_*.xml"));
        }

        [Fact]
        public void AlternativeUnloadWritesEachInvoiceIntoItsPartnerGroupsFolder()
        {
            Seed();
            Sale(1, 10, 7, 6, ""); Sale(2, 11, 8, 4, "");
            dynamic s = Server(StartTypes.WithServerStart, StartTypes.DoNotStart);
            s.AlternativeUnload = true;
            Run(s);
            string[] files = Directory.GetFiles((string)s.GlobalExchangeFolder + "/OUT/North/Invoice");
            Assert.Equal(new[] { "C7", "C8" }, files.Select(f => Doc(f).GetElementsByTagName("DistributorOutletCode")[0].InnerText).OrderBy(c => c));
            Assert.Empty(Records(Directory.GetFiles((string)s.GlobalExchangeFolder + "/OUT", "Sales_*.xml").Single(), "SalesDocument"));
        }
    }
}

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
    // Part 022: the e-invoice exchange plug-in ImportExportEDIeFactura, run from StartWorking on a folder of its own as the
    // host starts it once set in the grid: orders (InvoiceTypeCode ORD) read from IN, sales invoices packed into OUT.
    public class Part022Tests
    {
        static string XmlDatabase => GlobalData.AppWorkingFolder + "XMLDatabaseeFactura";
        static void X(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);
        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        // Goods A1 (barcode 3800010) and A2 (3800011), shop C7 with town;zip;country, warehouse W1, our registration R1.
        static void Seed()
        {
            TestHost.NewDatabase();
            X("INSERT INTO goods (ID, Code, BarCode1, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (10, 'A1', '3800010', 'Cola', 'бр.', 6, 1, 1)");
            X("INSERT INTO goods (ID, Code, BarCode1, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (11, 'A2', '3800011', 'Water', 'л', 1, 1, 1)");
            X("INSERT INTO partners (ID, Code, Company, City, Address, TaxNo, Bulstat, Type, GroupID, Deleted) VALUES (7, 'C7', 'Shop 7', 'Sofia;1000;BG', 'Main 1', 'BG111', '111', 0, 1, 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, 'W1', 'Main', 0)");
            X("UPDATE registration SET Code = 'R1', Company = 'Us Ltd', City = 'Varna;9000;BG', TaxNo = 'BG999', Bulstat = '999', BankName = 'Bank', BankAcct = 'IBAN1'");
            Directory.CreateDirectory(XmlDatabase);
        }

        static dynamic Server(StartTypes send, StartTypes get)
        {
            dynamic s = TestHost.Plugin("ImportExportEDIeFactura.dll", "Import/Export EDI eFactura");
            s.ServerName = "p022";
            s.Interface = Interfaces.File;
            s.GlobalExchangeFolder = Path.Combine(Path.GetTempPath(), "p022" + Guid.NewGuid().ToString("N"));
            s.StartTypeSendData = send;
            s.StartTypeGetData = get;
            Directory.CreateDirectory(s.GlobalExchangeFolder + "/IN");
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

        static string Order(string type, int number) => "<?xml version=\"1.0\" encoding=\"utf-8\"?><Invoice GeneratingSystem=\"Shop\">" +
            "<InvoiceHeader><InvoiceNumber>" + number + "</InvoiceNumber><InvoiceDate>2024-06-01</InvoiceDate><InvoiceTypeCode>" + type + "</InvoiceTypeCode></InvoiceHeader>" +
            "<Delivery><Date>2024-06-03</Date></Delivery><Biller><RecipientsBillerID>C7</RecipientsBillerID></Biller><Recipient><BillersRecipientID>W1</BillersRecipientID></Recipient>" +
            "<Details><ItemList ListType=\"structured\">" +
            "<ListLineItem><ListElement Usage=\"EAN.UCC\">3800010</ListElement><ListElement Usage=\"CatalogueArticleNumber\">K-1</ListElement><ListElement Usage=\"Quantity\">2</ListElement><ListElement Usage=\"MQuantity\">6</ListElement></ListLineItem>" +
            "<ListLineItem><ListElement Usage=\"EAN.UCC\">3800011</ListElement><ListElement Usage=\"Quantity\">3</ListElement></ListLineItem>" +
            "</ItemList></Details></Invoice>";

        [Fact]
        public void IncomingOrdersBecomeOrderDocumentsOnceAndTheInboxIsArchived()
        {
            Seed();
            int number = new Random().Next(100000, 999999);
            dynamic s = Server(StartTypes.DoNotStart, StartTypes.WithServerStart);
            File.WriteAllText(s.GlobalExchangeFolder + "/IN/ord.xml", Order("ORD", number));
            File.WriteAllText(s.GlobalExchangeFolder + "/IN/inv.xml", Order("INV", number + 1));
            string folder = Run(s);

            string note = "ORDER0007" + number;
            Assert.Equal(12, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 10 AND PartnerID = 7 AND ObjectID = 2 AND Note = '" + note + "' AND Date LIKE '2024-06-03%'"));
            Assert.Equal(3, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 11 AND Note = '" + note + "'"));
            Assert.Equal(2, N("SELECT COUNT(*) FROM operations"));
            Assert.True(File.Exists(Path.Combine(XmlDatabase, note + ".xml")));
            Assert.Contains("Поръчки 1", (string)s.ServerMessage);
            Assert.Empty(Directory.GetFiles(folder + "/IN"));
            Assert.Contains("inv.xml", Encoding.ASCII.GetString(File.ReadAllBytes(Directory.GetFiles(folder + "/ARCHIVE/IN", "*.zip").Single())));

            // The same order again is skipped.
            dynamic again = Server(StartTypes.DoNotStart, StartTypes.WithServerStart);
            File.WriteAllText(again.GlobalExchangeFolder + "/IN/ord.xml", Order("ORD", number));
            Run(again);
            Assert.Equal(2, N("SELECT COUNT(*) FROM operations"));
        }

        [Fact]
        public void SalesInvoicesAreWrittenInTheOrdersUnitsPackedAndMarked()
        {
            Seed();
            int number = new Random().Next(100000, 999999);
            string order = "0007" + number;
            File.WriteAllText(Path.Combine(XmlDatabase, "ORDER" + order + ".xml"), Order("ORD", number));
            X("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, Provider, TaxDate) VALUES (1, '0000000042', 2, '2024-06-05', 'Ann', '2024-06-05')");
            X("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Type, EndDate) VALUES (1, 2, 7, 30, -1, 2, '2024-06-20')");
            foreach (object[] r in new[] { new object[] { 10, 12.0, 1.2, 0.2 }, new object[] { 11, 3.0, 2.4, 0.4 } })
                X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, VATIn, VATOut, Discount, Date, Note) " +
                  "VALUES (2, 1, ?, 7, 2, 1, ?, 0, ?, 0, ?, 0, '2024-06-04', ?)", r[0], r[1], r[2], r[3], "ORDER" + order);
            dynamic s = Server(StartTypes.WithServerStart, StartTypes.DoNotStart);
            string folder = Run(s);

            Assert.Empty(Directory.GetFiles(folder + "/OUT", "*.xml"));
            string zip = Encoding.ASCII.GetString(File.ReadAllBytes(Directory.GetFiles(folder + "/OUT", "*.zip").Single()));
            Assert.Contains("Invoice_", zip);
            Assert.Single(Directory.GetFiles(folder + "/ARCHIVE/OUT", "*.zip"));
            Assert.Equal(2, N("SELECT COUNT(*) FROM operations WHERE Note = 'INVOICE" + order + ";ORDER" + order + "'"));

            XmlDocument doc = new XmlDocument();
            doc.Load(Path.Combine(XmlDatabase, "INVOICE" + order + ".xml"));
            XmlElement root = doc.DocumentElement;
            Assert.Equal("Invoice", root.Name);
            Assert.Equal("http://www.w3.org/2001/XMLSchema-instance", root.GetAttribute("xmlns:xsi"));
            string V(string path) => root.SelectSingleNode(path).InnerText;
            Assert.Equal("0000000042 2024-06-05 INV 2024-06-20 2024-06-04", string.Join(" ", V("InvoiceHeader/InvoiceNumber"), V("InvoiceHeader/InvoiceDate"),
                V("InvoiceHeader/InvoiceTypeCode"), V("PaymentConditions/DueDate"), V("Delivery/Date")));
            Assert.Equal("R1 BG999 Varna 9000 C7 BG111 Sofia 1000 Bank transfer IBAN1", string.Join(" ", V("Biller/RecipientsBillerID"), V("Biller/VATIdentificationNumber"),
                V("Biller/Address/Town"), V("Biller/Address/ZIP"), V("Recipient/BillersRecipientID"), V("Recipient/VATIdentificationNumber"),
                V("Recipient/Address/Town"), V("Recipient/Address/ZIP"), V("PaymentMethod/Comment"), V("PaymentMethod/BeneficiaryAccount/IBAN")));
            Assert.Equal(new[]
            {
                "Number=1 Description=Cola CatalogueArticleNumber=K-1 MQuantity=6 Quantity=2.000 UnitPrice=6.00 Amount=12.00 VATPercentage=20.00 VATAmount=2.40 EAN.UCC=3800010",
                "Number=2 Description=Water Quantity=3.000 UnitPrice=2.000 Amount=6.00 VATPercentage=20.00 VATAmount=1.20 EAN.UCC=3800011",
            }, root.SelectNodes("Details/ItemList/ListLineItem").Cast<XmlNode>().Select(l => string.Join(" ", l.ChildNodes.Cast<XmlElement>()
                .Select(e => e.GetAttribute("Usage") + "=" + e.InnerText))));
            Assert.Equal("18.00 21.60", V("Details/TotalVATExcludedAmount") + " " + V("TotalGrossAmount"));
        }

        // A sale that has no payment is sent and marked as well.
        [Fact]
        public void SalesInvoiceWithoutPaymentIsWrittenAndMarked()
        {
            Seed();
            X("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, Provider, TaxDate) VALUES (1, '0000000042', 2, '2024-06-05', 'Ann', '2024-06-05')");
            X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, VATIn, VATOut, Discount, Date, Note) " +
              "VALUES (2, 1, 10, 7, 2, 1, 12, 0, 1.2, 0, 0.2, 0, '2024-06-04', '')");
            string folder = Run(Server(StartTypes.WithServerStart, StartTypes.DoNotStart));
            Assert.Contains("Invoice_", Encoding.ASCII.GetString(File.ReadAllBytes(Directory.GetFiles(folder + "/OUT", "*.zip").Single())));
            Assert.Equal(1, N("SELECT COUNT(*) FROM operations WHERE Note LIKE 'INVOICE%'"));
        }

        [Fact]
        public void NeitherJobRunsWhenBothAreNotStarted()
        {
            Seed();
            dynamic s = Server(StartTypes.DoNotStart, StartTypes.DoNotStart);
            File.WriteAllText(s.GlobalExchangeFolder + "/IN/ord.xml", Order("ORD", 1));
            string folder = Run(s);
            Assert.Single(Directory.GetFiles(folder + "/IN"));
            Assert.Empty(Directory.GetFiles(folder + "/OUT"));
        }
    }
}

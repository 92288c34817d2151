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
    // Part 023: the EDI exchange plug-in ImportExportEDIeXite, run from StartWorking on a folder of its own as the host
    // starts it once set in the grid: ORDER and RECADV messages read from IN, DESADV and INVOICE messages written to OUT.
    public class Part023Tests
    {
        static string XmlDatabase => GlobalData.AppWorkingFolder + "XMLDatabaseeXite";
        static void X(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);
        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));
        static string S(string sql) => Convert.ToString(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        // Goods A1 (barcode 3800010, a carton of 6) and A2 (3800011); the chain C7 and its shop D8 (a production partner
        // whose card number names the chain), warehouse W1 and our registration under the warehouse's code.
        static void Seed()
        {
            TestHost.NewDatabase();
            X("INSERT INTO goods (ID, Code, BarCode1, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (10, 'A1', '3800010', 'Cola', 'бр.', 6, 1, 1)");
            X("INSERT INTO goods (ID, Code, BarCode1, Name, Measure1, Ratio, GroupID, TaxGroup) VALUES (11, 'A2', '3800011', 'Water', 'л', 1, 1, 1)");
            X("INSERT INTO partners (ID, Code, Company, City, TaxNo, Type, GroupID, Deleted) VALUES (7, 'C7', 'Chain', 'Plovdiv;4000;BG', 'BG777', 0, 1, 0)");
            X("INSERT INTO partners (ID, Code, Company, City, Address, TaxNo, Bulstat, CardNumber, Type, GroupID, Deleted) VALUES (8, 'D8', 'Shop 8', 'Sofia;1000;BG', 'Main 1', 'BG888', '888', 'C7', 4, 1, 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, 'W1', 'Main', 0)");
            X("INSERT INTO registration (Code, Company, City, Address, TaxNo, Bulstat, IsDefault, Deleted) VALUES ('W1', 'Us Ltd', 'Varna;9000;BG', 'Port 2', 'BG999', '999', 0, 0)");
            Directory.CreateDirectory(XmlDatabase);
        }

        static dynamic Server(StartTypes send, StartTypes get)
        {
            dynamic s = TestHost.Plugin("ImportExportEDIeXite.dll", "Import/Export EDI eXite");
            s.ServerName = "p023";
            s.Interface = Interfaces.File;
            s.GlobalExchangeFolder = Path.Combine(Path.GetTempPath(), "p023" + Guid.NewGuid().ToString("N"));
            s.StartTypeSendData = send;
            s.StartTypeGetData = get;
            Directory.CreateDirectory(s.GlobalExchangeFolder + "/IN");
            return s;
        }

        static string Run(dynamic s, params string[] incoming)
        {
            for (int i = 0; i < incoming.Length; i++) File.WriteAllText(s.GlobalExchangeFolder + "/IN/m" + i + ".xml", incoming[i]);
            s.StartWorking();
            DateTime end = DateTime.Now.AddSeconds(60);
            while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            Assert.False(s.Started);
            return s.GlobalExchangeFolder;
        }

        static string Order(string number) => "<?xml version=\"1.0\"?><ORDER><NUMBER>" + number + "</NUMBER><DATE>2024-06-01</DATE>" +
            "<EARLIESTDELIVERYDATE>2024-06-03</EARLIESTDELIVERYDATE><HEAD><SUPPLIER>W1</SUPPLIER><BUYER>C7</BUYER><DELIVERYPLACE>D8</DELIVERYPLACE>" +
            "<POSITION><POSITIONNUMBER>1</POSITIONNUMBER><PRODUCT>3800010</PRODUCT><PRODUCTIDBUYER>B-1</PRODUCTIDBUYER><ORDEREDQUANTITY>2</ORDEREDQUANTITY><ORDERUNIT>CT</ORDERUNIT><ORDERPRICE>5.5</ORDERPRICE></POSITION>" +
            "<POSITION><POSITIONNUMBER>2</POSITIONNUMBER><PRODUCT>3800011</PRODUCT><ORDEREDQUANTITY>3</ORDEREDQUANTITY></POSITION></HEAD></ORDER>";

        // A sale of the order: 12 x A1 and 3 x A2 from W1 to D8, with its invoice document.
        static string Sale(string note)
        {
            string number = new Random().Next(100000, 999999).ToString();
            File.WriteAllText(Path.Combine(XmlDatabase, "ORDER0008" + number + ".xml"), Order(number));
            X("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, Provider, TaxDate) VALUES (1, '0000000042', 2, '2024-06-05', 'Ann', '2024-06-05')");
            foreach (object[] r in new[] { new object[] { 10, 12.0, 1.2, 0.2 }, new object[] { 11, 3.0, 2.4, 0.4 } })
                X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, VATIn, VATOut, Discount, Date, UserRealTime, Note) " +
                  "VALUES (2, 1, ?, 8, 2, 1, ?, 0, ?, 0, ?, 0, '2024-06-04', '2024-06-04 09:30:00', ?)", r[0], r[1], r[2], r[3], note.Replace("N", number));
            return number;
        }

        static XmlElement Out(string folder, string kind) { XmlDocument d = new XmlDocument(); d.Load(Directory.GetFiles(folder + "/OUT", kind + "_*.xml").Single()); return d.DocumentElement; }

        static string Fields(XmlNode node, params string[] names) => string.Join(" ", names.Select(n => node.SelectSingleNode(n)?.InnerText ?? "-"));

        [Fact]
        public void IncomingOrdersBecomeOrderDocumentsOnceAndTheInboxIsArchived()
        {
            Seed();
            string number = new Random().Next(100000, 999999).ToString();
            dynamic s = Server(StartTypes.DoNotStart, StartTypes.WithServerStart);
            string folder = Run(s, Order(number));

            string note = "ORDER0008" + number;
            Assert.Equal("12 5.5", S("SELECT CAST(Qtty AS INT) || ' ' || PriceOut FROM operations WHERE OperType = 19 AND GoodID = 10 AND PartnerID = 8 AND ObjectID = 2 AND Note = '" + note + "' AND Date LIKE '2024-06-03%'"));
            Assert.Equal(3, N("SELECT Qtty FROM operations WHERE OperType = 19 AND GoodID = 11 AND Note = '" + note + "'"));
            Assert.True(File.Exists(Path.Combine(XmlDatabase, note + ".xml")));
            Assert.Contains("Поръчки 1", (string)s.ServerMessage);
            Assert.Empty(Directory.GetFiles(folder + "/IN"));
            Assert.Single(Directory.GetFiles(folder + "/ARCHIVE/IN", "*.zip"));

            Run(Server(StartTypes.DoNotStart, StartTypes.WithServerStart), Order(number));
            Assert.Equal(2, N("SELECT COUNT(*) FROM operations"));
        }

        [Fact]
        public void SalesOfOrdersAreSentAsDespatchAdviceAndInvoice()
        {
            Seed();
            string number = Sale("ORDER0008N");
            string folder = Run(Server(StartTypes.WithServerStart, StartTypes.DoNotStart));

            XmlElement desadv = Out(folder, "DespatchAdvice");
            Assert.Equal("DESADV", desadv.Name);
            Assert.Equal("0000000001 2024-06-04 2024-06-04 " + number + " 2024-06-01 W1 C7 D8",
                Fields(desadv, "NUMBER", "DATE", "DELIVERYDATE", "ORDERNUMBER", "ORDERDATE", "HEAD/SUPPLIER", "HEAD/BUYER", "HEAD/DELIVERYPLACE"));
            Assert.Equal(new[] { "3800010 12.000 CT 2 B-1", "3800011 3.000 LTR 3 -" }, desadv.SelectNodes("HEAD/PACKINGSEQUENCE/POSITION").Cast<XmlNode>()
                .Select(p => Fields(p, "PRODUCT", "DELIVEREDQUANTITY", "DELIVEREDUNIT", "ORDEREDQUANTITY", "PRODUCTIDBUYER")));

            XmlElement invoice = Out(folder, "Invoice");
            Assert.Equal("INVOICE", invoice.Name);
            Assert.Equal("380 0000000042 " + number + " 0000000001 18.00 3.60 21.60 W1 Us Ltd Varna C7 Chain Plovdiv BG777",
                Fields(invoice, "DOCUMENTNAME", "NUMBER", "ORDERNUMBER", "DELIVERYNOTENUMBER", "GOODSTOTALAMOUNT", "VATSUM", "INVOICETOTALAMOUNT",
                    "HEAD/SUPPLIER", "HEAD/SUNAME", "HEAD/SUCITY", "HEAD/BUYER", "HEAD/BYNAME", "HEAD/BYCITY", "HEAD/BYVATID"));
            Assert.Equal(new[] { "1 3800010 12.000 PCE 1.00 12.00 20 2.40 1 B-1", "2 3800011 3.000 LTR 2.00 6.00 20 1.20 2 -" },
                invoice.SelectNodes("HEAD/POSITION").Cast<XmlNode>().Select(p => Fields(p, "POSITIONNUMBER", "PRODUCT", "INVOICEDQUANTITY", "INVOICEUNIT",
                    "UNITPRICE", "AMOUNT", "TAX/TAXRATE", "TAX/PTAXAMOUNT", "POSITIONNUMBERSOURCE", "PRODUCTIDBUYER")));
            Assert.Equal(2, N("SELECT COUNT(*) FROM operations WHERE Note = 'INVOICE0000000042;DESADV0000000001;ORDER0008" + number + "'"));
            Assert.Single(Directory.GetFiles(folder + "/ARCHIVE/OUT", "*.zip"));
        }

        [Fact]
        public void ReceivingAdviceSetsTheAcceptedQuantitiesOfTheSale()
        {
            Seed();
            string number = Sale("DESADV0000000001;ORDER0008N");
            string recadv = "<?xml version=\"1.0\"?><RECADV><NUMBER>R5</NUMBER><DATE>2024-06-06</DATE><ORDERNUMBER>" + number + "</ORDERNUMBER>" +
                "<HEAD><DELIVERYPLACE>D8</DELIVERYPLACE><PACKINGSEQUENCE><HIERARCHICALID>1</HIERARCHICALID>" +
                "<POSITION><PRODUCT>3800010</PRODUCT><ACCEPTEDQUANTITY>10</ACCEPTEDQUANTITY></POSITION>" +
                "<POSITION><PRODUCT>3800011</PRODUCT><DELTAQUANTITY>-1</DELTAQUANTITY></POSITION></PACKINGSEQUENCE></HEAD></RECADV>";
            Run(Server(StartTypes.DoNotStart, StartTypes.WithServerStart), recadv);
            Assert.Equal("10 2", S("SELECT group_concat(CAST(Qtty AS INT), ' ') FROM (SELECT Qtty FROM operations WHERE OperType = 2 AND Acct = 1 AND Note = 'RECADV0008R5;DESADV0000000001;ORDER0008" + number + "' ORDER BY GoodID)"));
            Assert.True(File.Exists(Path.Combine(XmlDatabase, "RECADV0008R5.xml")));

            // A second advice for the same sale finds it done.
            Run(Server(StartTypes.DoNotStart, StartTypes.WithServerStart), recadv.Replace("R5", "R6"));
            Assert.Equal(0, N("SELECT COUNT(*) FROM operations WHERE Note LIKE 'RECADV0008R6%'"));

            string folder = Run(Server(StartTypes.WithServerStart, StartTypes.DoNotStart));
            XmlElement invoice = Out(folder, "Invoice");
            // the re-saved sale keeps the VAT inside its prices: 10 x (1.20 - 1.20 / 1.2)
            Assert.Equal("R5 2024-06-06 10.000 2.000 2.00", Fields(invoice, "RECADVNUMBER", "RECADVDATE", "HEAD/POSITION[1]/INVOICEDQUANTITY", "HEAD/POSITION[2]/INVOICEDQUANTITY",
                "HEAD/POSITION[1]/TAX/PTAXAMOUNT"));
        }
    }
}

using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 020: the plug-in ImportExportMago, started as the host starts it once set in the grid, posting its XML documents
    // through the MagoImporter library (part 016 and stubs/MagoImporter) to the stand-in ERP stubs/MagoNetServer on
    // 127.0.0.1:40201, which keeps each document it takes.
    public class Part020Tests
    {
        static void X(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);
        static string S(string sql) => Convert.ToString(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        static void Op(int type, int acct, int good, int partner, int obj, double qtty, double price, double discount, string time) =>
            X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, PriceIn, PriceOut, Discount, Date, UserRealTime, Note, Lot) VALUES (?, ?, ?, ?, ?, 1, ?, ?, ?, ?, '2024-03-05', ?, '', '')",
                type, acct, good, partner, obj, qtty, price, price, discount, time);

        static void Doc(int type, int acct, string number) =>
            X("INSERT INTO documents (Acct, OperType, InvoiceNumber, InvoiceDate, PaymentType, Description) VALUES (?, ?, ?, '2024-03-06', 2, '')", acct, type, number);

        // Two goods, customer C7 and supplier S8, two warehouses; sales 1-4 (1 without invoice; 2 invoice 100; 3 and 4 share
        // invoice 200), purchases 1-4 likewise (invoices P1, P2), transfer 5 from W1 to W2 at 15:30, order 6.
        static void Seed()
        {
            TestHost.NewDatabase();
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID) VALUES (10, 'A1', 'Cola', 'box', 1, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID) VALUES (11, 'A2', 'Water', 'pcs', 1, 1)");
            X("INSERT INTO partners (ID, Code, Company, TaxNo, Bulstat, City, Address, Phone, MOL, Note1, Deleted) VALUES (7, 'C7', 'Tom & Jerry', 'BG111', '111', 'Sofia', 'Main 1', '555', 'Tom', '', 0)");
            X("INSERT INTO partners (ID, Code, Company, TaxNo, Bulstat, City, Address, Phone, MOL, Note1, Deleted) VALUES (8, 'S8', 'Mill', 'BG222', '222', 'Varna', 'Port 2', '', '', '', 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, 'W1', 'Depot', 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (3, 'W2', 'Shop', 0)");
            for (int acct = 1; acct <= 4; acct++)
            {
                Op(2, acct, 10, 7, 2, acct, 2, 20, "2024-03-05 10:00:00");
                Op(2, acct, 11, 7, 2, 1, 1, 0, "2024-03-05 10:00:00");
                Op(1, acct, 11, 8, 2, 10 * acct, 0.5, 0, "2024-03-05 11:00:00");
            }
            Doc(2, 2, "100"); Doc(2, 3, "200"); Doc(2, 4, "200");
            Doc(1, 2, "P1"); Doc(1, 3, "P2"); Doc(1, 4, "P2");
            X("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, Type) VALUES (1, 1, 8, 5, 1, -1, '2024-03-05', 3)");
            Op(7, 5, 10, 1, 2, 4, 2, 0, "2024-03-05 15:30:00");
            Op(8, 5, 10, 1, 3, 4, 2, 0, "2024-03-05 15:30:00");
            Op(19, 6, 11, 7, 2, 6, 1, 0, "2024-03-05 09:00:00");
        }

        static string Work;

        // Starts the stand-in ERP and the plug-in with the given document types; gives the folder the ERP keeps its data in.
        static string Run(string types, string password = "secret", DateTime? date = null)
        {
            Work = Path.Combine(Path.GetTempPath(), "p020" + Guid.NewGuid().ToString("N")) + "/";
            GlobalData.AppWorkingFolder = Work;
            GlobalData.UpdateProperty("Culture", "en-US");
            string erp = Work + "erp";
            Process server = Process.Start(new ProcessStartInfo("python3", string.Format("\"{0}\" 40201 \"{1}\" ERP admin secret ACME",
                Path.Combine(TestHost.Out, "..", "stubs", "MagoNetServer", "mago_server.py"), erp)) { UseShellExecute = false });
            try
            {
                for (int i = 0; i < 100; i++)
                    try { new TcpClient("127.0.0.1", 40201).Close(); break; } catch (SocketException) { Thread.Sleep(100); }
                dynamic s = TestHost.Plugin("ImportExportMago.dll", "Import/Export Mago.Net");
                s.ServerName = "MAGO";
                s.StartTypeSendData = StartTypes.WithServerStart;
                s.StartTypeGetData = StartTypes.WithServerStart;
                s.StartDate = date ?? new DateTime(1, 1, 1);
                s.DocumentTypesList = types;
                s.HTTPAddress = "127.0.0.1";
                s.HTTPPort = 40201;
                s.InstallationPath = "ERP";
                s.Company = "ACME";
                s.MagoApplication = "ERP";
                s.UserLogin = "admin";
                s.UserPassword = password;
                s.StartWorking();
                DateTime end = DateTime.Now.AddSeconds(30);
                while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
                Assert.False(s.Started);
            }
            finally { server.Kill(); server.WaitForExit(); }
            return erp + "/";
        }

        static string Out => Work + "Exchange/Mago.NET/OUT";

        // The documents the ERP took, in order; the values of the elements named name in one of them.
        static XElement[] Posted(string erp) => Directory.Exists(erp + "ACME")
            ? Directory.GetFiles(erp + "ACME").OrderBy(f => f).Select(f => XElement.Load(f)).ToArray() : new XElement[0];
        static string V(XElement doc, string name) => string.Join(" ", doc.Descendants().Where(e => e.Name.LocalName == name).Select(e => e.Value));
        static string Kind(XElement doc) => (string)doc.Attribute("tbNamespace") + "/" + (string)doc.Attribute("xTechProfile");

        [Fact]
        public void CustomersAndSuppliersArePostedOnceArchivedAndMarkedProcessed()
        {
            Seed();
            XElement[] docs = Posted(Run("CustomersSuppliers"));
            Assert.Equal(new[] { "Suppliers", "Customers" }, docs.Select(d => d.Name.LocalName).Distinct());
            Assert.Equal("1 C7 S8", string.Join(" ", docs.Where(d => d.Name.LocalName == "Customers").Select(d => V(d, "CustSupp")).OrderBy(c => c)));
            XElement c7 = docs.First(d => d.Name.LocalName == "Suppliers" && V(d, "CustSupp") == "C7");
            Assert.Equal("3211265 Tom & Jerry BG111 111 Sofia Tom", string.Join(" ", new[] { "CustSuppType", "CompanyName", "TaxIdNumber", "FiscalCode", "City", "ContactPerson" }.Select(n => V(c7, n))));
            Assert.Equal("Processed", S("SELECT Note1 FROM partners WHERE ID = 8"));
            Assert.Empty(Directory.GetFiles(Out));
            Assert.Equal(new[] { "Customer_", "Supplier_" }, Directory.GetFiles(Work + "Exchange/Mago.NET/ARCHIVE/OUT")
                .Select(z => File.ReadAllText(z, System.Text.Encoding.GetEncoding(28591)).Contains("Supplier_") ? "Supplier_" : "Customer_").OrderBy(n => n));
            Assert.Equal(2, File.ReadAllLines(Work + "erp/sessions.log").Count(l => l.StartsWith("logoff")));
            Assert.Empty(Posted(Run("CustomersSuppliers")));
        }

        [Fact]
        public void PurchaseInvoicesAreSentSingleAndComplexWithTheirDeliveryNotes()
        {
            Seed();
            XElement[] docs = Posted(Run("InvoicePurchases")).OrderBy(Kind).ToArray();
            Assert.Equal(new[] { "Document.erp.purchases.documents.Invoice/DefaultLight", "Document.erp.purchases.documents.Invoice/DefaultLight_Clone" }, docs.Select(Kind));
            Assert.Equal("P1 S8 W1 20.0000000", string.Join(" ", new[] { "SupplierDocNo", "Supplier", "ConformingStorage1", "Qty" }.Select(n => V(docs[0], n))));
            Assert.Equal("P2 30.0000000 40.0000000 P2 P2 0000000003 0000000004", V(docs[1], "SupplierDocNo") + " " + V(docs[1], "Qty") + " " + V(docs[1], "DocumentNumber"));
            Assert.Equal(3, Convert.ToInt32(S("SELECT COUNT(*) FROM documents WHERE OperType = 1 AND Description LIKE 'Processed;%'")));
        }

        [Fact]
        public void PurchasesWithoutInvoiceAreSentAsBillsOfLading()
        {
            Seed();
            XElement[] docs = Posted(Run("BillOfLading"));
            Assert.Equal("BillOfLading", docs.Single().Name.LocalName);
            Assert.Equal("0000000001 S8 Card 10.0000000 0.5000000", string.Join(" ", new[] { "DocNo", "Supplier", "Payment", "Qty", "UnitValue" }.Select(n => V(docs[0], n))));
            Assert.Equal("Processed;|", S("SELECT Note FROM operations WHERE OperType = 1 AND Acct = 1") + "|" + S("SELECT Note FROM operations WHERE OperType = 1 AND Acct = 2"));
        }

        [Fact]
        public void TransfersAreSentAsInventoryEntriesWithTheirTimesOfDay()
        {
            Seed();
            XElement doc = Posted(Run("InventoryEntries")).Single();
            Assert.Equal("W1 W2 4.0000000", V(doc, "StoragePhase1") + " " + V(doc, "StoragePhase2") + " " + V(doc, "Qty"));
            Assert.Equal("2024-03-05 00:00:00 2024-03-05 15:30:00", V(doc.Descendants().First(e => e.Name.LocalName == "Data").Elements().First(), "TBCreated") + " " +
                V(doc.Descendants().First(e => e.Name.LocalName == "DetailRow"), "TBCreated"));
            Assert.StartsWith("Processed;", S("SELECT Note FROM operations WHERE OperType = 8"));
        }

        [Fact]
        public void SalesInvoicesAreSentSingleAndComplexToTheCustomer()
        {
            Seed();
            XElement[] docs = Posted(Run("InvoiceSales")).OrderBy(Kind).ToArray();
            Assert.Equal(new[] { "DefaultLight", "DefaultLight_Clone" }, docs.Select(d => (string)d.Attribute("xTechProfile")));
            Assert.Equal("100 C7 2.0000000 1.0000000", V(docs[0], "DocNo") + " " + V(docs[0], "CustSupp") + " " + V(docs[0], "Qty"));
            Assert.Equal("200 C7 Bank transfer 3.0000000 1.0000000 4.0000000 1.0000000", V(docs[1], "SupplierDocNo") + " " + V(docs[1], "CustSupp") + " " + V(docs[1], "Payment") + " " + V(docs[1], "Qty"));
            Assert.Equal("", V(docs[1], "Supplier"));
        }

        [Fact]
        public void SalesWithoutInvoiceAreSentAsDeliveryNotesAtListPriceLessDiscount()
        {
            Seed();
            XElement doc = Posted(Run("DeliveryNote")).Single();
            Assert.Equal("0000000001 C7 A1 A2 2.5000000 1.0000000 20.0000000 0.0000000 0.5000000 0.0000000", string.Join(" ",
                new[] { "DocNo", "CustSupp", "Item", "UnitValue", "DiscountFormula", "DiscountAmount" }.Select(n => V(doc, n))));
            Assert.Equal(2, Convert.ToInt32(S("SELECT COUNT(*) FROM operations WHERE OperType = 2 AND Acct = 1 AND Note = 'Processed;'")));
        }

        [Fact]
        public void OrdersAreSentAsSaleOrders()
        {
            Seed();
            XElement doc = Posted(Run("SaleOrder")).Single();
            Assert.Equal("SaleOrd 0000000006 C7 A2 6.0000000", doc.Name.LocalName + " " + string.Join(" ", new[] { "InternalOrdNo", "Customer", "Item", "Qty" }.Select(n => V(doc, n))));
        }

        [Fact]
        public void AStartDateSendsOnlyThatDaysDocuments()
        {
            Seed();
            string erp = Run("InvoiceSales;DeliveryNote", date: new DateTime(2024, 3, 6));
            Assert.Equal(new[] { "Invoice", "Invoice" }, Posted(erp).Select(d => d.Name.LocalName));
        }

        [Fact]
        public void ARefusedLoginPostsNothingAndKeepsTheFilesForTheNextRun()
        {
            Seed();
            string erp = Run("SaleOrder", "wrong");
            Assert.Empty(Posted(erp));
            Assert.Single(Directory.GetFiles(Out, "SaleOrder_*.xml"));
            Assert.False(Directory.Exists(Work + "Exchange/Mago.NET/ARCHIVE"));
            Assert.Contains("Login of admin to ACME refused (2)", File.ReadAllText(Work + "UtilityCenter.log"));
        }
    }
}

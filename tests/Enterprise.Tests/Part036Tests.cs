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
    // Part 036: the synchronisation program that the 035 plug-in starts, run against the stand-in e-shop
    // (stubs/SummerCartShop): the catalogue goes to the shop, its customers and orders come into the warehouse.
    public class Part036Tests
    {
        const int Port = 40360;
        static readonly byte[] Jpeg = { 0xFF, 0xD8, 0xFF, 0xE0, 1, 2, 3 };
        static string Work, Db;
        static string Shop => Work + "shop/";

        static void X(string sql) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql);
        static object Q(string sql) => GlobalData.WHPro.dbApp.ExecuteScalar(sql);

        // A new warehouse (groups Default and Tools, a hammer and a saw in stock, the hammer's image and text) and a new
        // AppWorkingFolder holding a copy of the program.
        static void NewWarehouse()
        {
            Db = TestHost.NewDatabase();
            Work = Path.Combine(Path.GetTempPath(), "p036" + Guid.NewGuid().ToString("N")) + "/";
            string program = Work + "Third Party Drivers/SummerCart/";
            Directory.CreateDirectory(program);
            Directory.CreateDirectory(Shop);
            foreach (string f in Directory.GetFiles(Path.Combine(TestHost.Out, "Third Party Drivers", "SummerCart")).Where(f => !f.EndsWith(".args")))
                File.Copy(f, program + Path.GetFileName(f));
            X("INSERT INTO GoodsGroups (ID, Name, Code) VALUES (2, 'Tools', '001001')");
            X("INSERT INTO Goods (ID, Code, BarCode1, Catalog1, Catalog2, Name, Measure1, Ratio, PriceOut1, PriceOut2, Description, TaxGroup, IsVeryUsed, GroupID, Deleted) " +
              "VALUES (2, 'H100', '3800001', 'Acme', 'Hand tools', 'Hammer', 'pcs', 1, 0, 12.5, 'Steel hammer', 1, 1, 2, 0)");
            X("INSERT INTO Goods (ID, Code, BarCode1, Catalog1, Catalog2, Name, Measure1, Ratio, PriceOut1, PriceOut2, Description, TaxGroup, IsVeryUsed, GroupID, Deleted) " +
              "VALUES (3, 'S200', '3800002', 'Bolt', 'Hand tools', 'Saw', 'pcs', 1, 0, 20, 'Wood saw', 1, 1, 2, 0)");
            X("INSERT INTO Lots (ID, SerialNo, Location) VALUES (1, 'SN1', 'A1')");
            X("INSERT INTO Store (ObjectID, GoodID, Qtty, Price, Lot, LotID) VALUES (1, 2, 7, 5, 'L1', 1)");
            X("INSERT INTO Store (ObjectID, GoodID, Qtty, Price, Lot, LotID) VALUES (1, 3, 3, 8, 'L1', 1)");
            File.WriteAllBytes(Work + "H100.jpg", Jpeg);
            File.WriteAllText(Work + "H100.txt", "A fine hammer.");
        }

        // Starts the shop and the plug-in as the host does (send at start) and waits until it has run the program once.
        static DeviceServer Run(MIOperation type, string password = "secret", string address = "127.0.0.1:40360")
        {
            Process shop = Process.Start(new ProcessStartInfo("python3", string.Format("\"{0}\" {1} \"{2}\" shop secret",
                Path.Combine(TestHost.Out, "..", "stubs", "SummerCartShop", "summercart_shop.py"), Port, Shop)) { UseShellExecute = false });
            string saved = GlobalData.AppWorkingFolder;
            try
            {
                for (int i = 0; i < 100; i++)
                    try { new TcpClient("127.0.0.1", Port).Close(); break; } catch (SocketException) { Thread.Sleep(100); }
                GlobalData.AppWorkingFolder = Work;
                DeviceServer s = TestHost.Plugin("SummerCartDataExchange.dll", "Summer Cart Data Exchange");
                s.HTTPAddress = address;
                s.UserLogin = "shop";
                s.UserPassword = password;
                s.GoodsGroupList = "Default;Tools";
                s.ServerObject = "Default";
                s.DocumentType = type;
                s.MIPrice = MIPrices.PriceOut2;
                s.UsePricesWithVAT = true;
                s.Usability = Usability.AllProducts;
                s.ImageFolder = s.TextFolder = Work;
                s.StartTypeSendData = StartTypes.WithServerStart;
                s.StartTypeGetData = StartTypes.DoNotStart;
                Directory.SetCurrentDirectory(Application.StartupPath); // as the host: the program writes Logs/ there
                MakeDatabase.WarehouseDatabase.Register(Path.GetDirectoryName(Db));
                using (new System.Threading.Timer(_ => KillChildren(), null, 120000, Timeout.Infinite))
                {
                    s.StartWorking();
                    DateTime end = DateTime.Now.AddSeconds(130);
                    while (s.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
                }
                Assert.False(s.Started);
                return s;
            }
            finally { GlobalData.AppWorkingFolder = saved; shop.Kill(); shop.WaitForExit(); }
        }

        // Ends what this process started and still runs (the plug-in waits for its program without a bound).
        static void KillChildren()
        {
            string me = Process.GetCurrentProcess().Id.ToString();
            foreach (Process p in Process.GetProcesses())
                try { if (File.ReadAllText("/proc/" + p.Id + "/stat").Split(')')[1].Split(' ')[2] == me) p.Kill(); } catch (Exception) { }
        }

        static XElement[] Sent(string kind) => XDocument.Load(Shop + kind + ".xml").Descendants(kind).ToArray();
        static string[] Values(string kind, string field) => Sent(kind).Select(e => (string)e.Element(field)).ToArray();

        [Fact]
        public void TheCatalogueReachesTheShop()
        {
            NewWarehouse();
            Run(MIOperation.Sale);
            XElement tools = Sent("Category").Single(c => (string)c.Element("Name") == "Tools");
            Assert.Equal(Q("SELECT ID FROM GoodsGroups WHERE Code = '001'").ToString(), (string)tools.Element("ParentSyncId"));
            Assert.Equal(new[] { "Acme", "Bolt" }, Values("Manufacturer", "Name"));
            Assert.Equal(new[] { "Hand tools" }, Values("ProductClass", "Name"));
            Assert.Equal(new[] { "Barcode", "Description" }, Values("Attribute", "Code").OrderBy(c => c));
            XElement hammer = Sent("Product").Single(p => (string)p.Element("Code") == "H100");
            Assert.Equal(12.5m, (decimal)hammer.Element("Price"));
            Assert.Equal(7, (int)hammer.Element("Quantity"));
            Assert.Equal("A fine hammer.", (string)hammer.Element("DetailedDescription"));
            Assert.Contains("3800002", Values("ProductAttributeValue", "Value"));
            XElement image = Sent("ProductImage").Single();
            Assert.Equal("2", (string)image.Element("ProductSyncId"));
            Assert.Equal(Jpeg, Convert.FromBase64String((string)image.Element("ProductImageOriginal").Element("ImageEncoded")));
        }

        [Theory]
        [InlineData(MIOperation.Sale, 2)]
        [InlineData(MIOperation.Order, 19)]
        public void ShopOrdersBecomeDocumentsOnceAndAreCounted(MIOperation type, int operType)
        {
            NewWarehouse();
            File.WriteAllText(Shop + "orders.xml", "<Orders>" +
                "<Order><Id>9001</Id><OrderStatusId>4</OrderStatusId><Total>45</Total><CustomerEmail>ann@example.com</CustomerEmail><BillingFirstName>Ann</BillingFirstName>" +
                "<Items><OrderItem><ProductCode>H100</ProductCode><Price>12.5</Price><Quantity>2</Quantity></OrderItem>" +
                "<OrderItem><ProductCode>S200</ProductCode><Price>20</Price><Quantity>1</Quantity></OrderItem></Items></Order>" +
                "<Order><Id>9002</Id><OrderStatusId>4</OrderStatusId><Total>20</Total><CustomerEmail>carl@example.com</CustomerEmail><BillingCompany>Carl Co</BillingCompany>" +
                "<Items><OrderItem><ProductCode>3800002</ProductCode><Price>20</Price><Quantity>1</Quantity></OrderItem></Items></Order></Orders>");
            Assert.Equal("Поръчки 2", Run(type).ServerMessage);
            Assert.Equal(3L, Convert.ToInt64(Q("SELECT COUNT(*) FROM Operations WHERE OperType = " + operType)));
            Assert.Equal(2.0, Convert.ToDouble(Q("SELECT o.Qtty FROM Operations o, Partners p WHERE o.PartnerID = p.ID AND p.eMail = 'ann@example.com' AND o.GoodID = 2 AND o.Note = 'Document9001;New'")));
            Assert.Equal("Carl Co", Q("SELECT p.Company FROM Operations o, Partners p WHERE o.PartnerID = p.ID AND o.Note = 'Document9002;New'"));
            // the shop serves only what is not confirmed, or confirmed with another status: the documents' notes get it
            File.WriteAllText(Shop + "orders.xml", File.ReadAllText(Shop + "orders.xml").Replace("<OrderStatusId>4</OrderStatusId><Total>45", "<OrderStatusId>8</OrderStatusId><Total>45"));
            Assert.NotEqual("Поръчки 2", Run(type).ServerMessage);
            Assert.Equal(3L, Convert.ToInt64(Q("SELECT COUNT(*) FROM Operations")));
            Assert.Equal(2L, Convert.ToInt64(Q("SELECT COUNT(*) FROM Operations WHERE Note = 'Document9001;New;Delivered'")));
        }

        [Fact]
        public void ShopCustomersBecomePartners()
        {
            NewWarehouse();
            X("INSERT INTO Partners (Code, Company, MOL, eMail, CardNumber, Note1, PriceGroup, GroupID, Deleted) VALUES ('7', 'Dora', 'Dora', 'dora@example.com', 'old', '', 2, 1, 0)");
            File.WriteAllText(Shop + "customers.xml", "<Customers>" +
                "<Customer><Id>501</Id><Email>ann@example.com</Email><Password>pw1</Password></Customer>" +
                "<Customer><Id>502</Id><Email>bob@example.com</Email><Password>pw2</Password></Customer>" +
                "<Customer><Id>503</Id><Email>dora@example.com</Email><Password>new</Password></Customer>" +
                "<CustomerAddress><Id>1</Id><CustomerId>501</CustomerId><FirstName>Ann</FirstName><LastName>Lee</LastName><Company>Ann Ltd</Company>" +
                "<City>Sofia</City><AddressLine1>1 Main St</AddressLine1><IsDefaultBillingAddress>true</IsDefaultBillingAddress></CustomerAddress></Customers>");
            Run(MIOperation.Sale);
            Assert.Equal("501|pw1|Ann Ltd|Sofia|1 Main St|SummerCart", Q("SELECT p.Code || '|' || CardNumber || '|' || Company || '|' || City || '|' || Address || '|' || g.Name " +
                "FROM Partners p, PartnersGroups g WHERE p.GroupID = g.ID AND eMail = 'ann@example.com'"));
            Assert.Equal("502", Q("SELECT Code FROM Partners WHERE eMail = 'bob@example.com'"));
            Assert.Equal("new", Q("SELECT CardNumber FROM Partners WHERE Code = '7'"));
            Assert.Equal("", Q("SELECT eMail FROM Partners WHERE ID = 1")); // the default partner stays as it was
        }

        [Theory]
        [InlineData("127.0.0.1:40360", "wrong", "(401) Unauthorized")] // -1: the text of Logs/Errors.log
        [InlineData("no such host", "secret", "Http address is invalid")] // -2
        public void AFailedRunIsLogged(string address, string password, string message)
        {
            NewWarehouse();
            Run(MIOperation.Sale, password, address);
            Assert.Contains(message, File.ReadAllText(Work + "UtilityCenter.log"));
            Assert.False(File.Exists(Shop + "Product.xml"));
            File.Delete(Path.Combine(Application.StartupPath, "Logs", "Errors.log"));
        }
    }
}

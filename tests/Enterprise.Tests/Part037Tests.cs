using System;
using System.IO;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 037: the data exchange plug-in exports the tables of the documents in the dates set (XML, CSV, DBF)
    // and imports goods, partners, objects, documents and productions back into another database.
    public class Part037Tests
    {
        static object Scalar(string sql) => GlobalData.WHPro.dbApp.ExecuteScalar(sql);
        static void Sql(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);
        static int Count(string where) => Convert.ToInt32(Scalar("SELECT COUNT(*) FROM operations WHERE " + where));

        static void Op(int type, int good, int partner, int obj, double qtty, double priceOut, string note = "", double discount = 0) =>
            Sql("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, Date, Lot, LotID, Note, SrcDocID, UserID) VALUES (?, ?, ?, ?, ?, 1, ?, -1, 1.5, ?, 0, 0, ?, 1, 1, ?, '', 0, ?, 0, 1)",
                type, type == 2 && partner == 3 ? 2 : 1, good, partner, obj, qtty, priceOut, discount, DateTime.Today, note);

        // Partners P2, P3, objects O2, O3, goods G1-G3 (ids 2-4; G2 a recipe of ratio 2 in group Fruit at VAT 5 %); today:
        // a purchase, two sales (one of two rows; the other stored at 2.25 after its 10 % discount), a transfer O2 -> O3
        // (O3's only document), a recipe (21 from 20s) and a batch (23 from 22s), two invoices and two payments.
        static void Seed()
        {
            TestHost.NewDatabase();
            foreach (string[] p in new[] { new[] { "P2", "Second Ltd" }, new[] { "P3", "Third, \"Q\" Ltd" } })
                Sql("INSERT INTO partners (Code, Company, City, PriceGroup, Discount, Type, GroupID, Deleted, PaymentDays) VALUES (?, ?, 'Sofia', 2, 0, 0, 1, 0, 7)", p[0], p[1]);
            foreach (string[] o in new[] { new[] { "O2", "Shop Two" }, new[] { "O3", "Store Three" } })
                Sql("INSERT INTO objects (Code, Name, Name2, PriceGroup, IsVeryUsed, GroupID, Deleted) VALUES (?, ?, ?, 2, 1, 1, 0)", o[0], o[1], o[1]);
            foreach (string[] g in new[] { new[] { "G1", "Apple" }, new[] { "G2", "Pear" }, new[] { "G3", "Jam" } })
                Sql("INSERT INTO goods (Code, BarCode1, Name, Name2, Measure1, Measure2, Ratio, PriceIn, PriceOut1, PriceOut2, TaxGroup, GroupID, Deleted, Type, IsRecipe) VALUES (?, '', ?, ?, 'kg', 'kg', 1, 1.5, 2.5, 2.5, 1, 1, 0, 0, 0)", g[0], g[1], g[1]);
            Sql("INSERT INTO vatgroups (ID, Code, Name, VATValue) VALUES (40, '40', 'VAT 5%', 5)");
            Sql("INSERT INTO goodsgroups (ID, Code, Name) VALUES (2, '002', 'Fruit')");
            Sql("UPDATE goods SET Ratio = 2, IsRecipe = -1, TaxGroup = 40, GroupID = 2 WHERE Code = 'G2'");
            Op(1, 3, 2, 2, 10, 4);
            Op(2, 2, 2, 2, 3, 2.5); Op(2, 3, 2, 2, 1, 5); Op(2, 2, 3, 2, 4, 2.25, "", 10);
            Op(7, 2, 1, 2, 2, 2.5); Op(8, 2, 1, 3, 2, 2.5);
            Op(20, 2, 1, 1, 2, 0, "Jam recipe"); Op(20, 3, 1, 1, 1, 0, "Jam recipe"); Op(21, 4, 1, 1, 1, 0, "Jam recipe");
            Op(22, 2, 1, 1, 4, 0, "Jam batch"); Op(22, 3, 1, 1, 2, 0, "Jam batch"); Op(23, 4, 1, 1, 2, 0, "Jam batch");
            foreach (int n in new[] { 1, 2 })
            {
                Sql("INSERT INTO Documents (Acct, InvoiceNumber, OperType, InvoiceDate, DocumentType, PaymentType, Recipient, Description, Place) VALUES (?, ?, 2, ?, 0, ?, 'Ann', ?, 'Sofia')", n, "000000000" + n, DateTime.Today, n, "Invoice " + n);
                Sql("INSERT INTO Payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, Type, TransactionNumber) VALUES (?, 2, ?, 10, 1, 1, ?, 1, 2, 1, ?)", n, n + 1, DateTime.Today, "T" + n);
            }
        }

        static void Run(FileTypes type, string outFolder, string inFolder, string docs = "")
        {
            DeviceServer s = TestHost.Plugin("WarehouseDataExchange.dll", "Warehouse Data Exchange");
            s.FileType = type;
            s.GlobalExchangeFolderOut = outFolder;
            s.GlobalExchangeFolderIn = inFolder;
            s.StartDate = DateTime.Today.AddDays(-1);
            s.EndDate = DateTime.Today.AddDays(1);
            s.DocumentTypesList = docs == "" ? "" : GlobalData.GlobalTranslateManager[s.ToString()].Localize(docs) + ";";
            s.StartWorking();
        }

        static string Export(FileTypes type, string docs = "")
        {
            Seed();
            string folder = Path.Combine(Path.GetTempPath(), "p037" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            Run(type, folder, "", docs);
            return folder;
        }

        static string Text(string folder, string table, FileTypes type) => File.ReadAllText(Path.Combine(folder, table + "." + type.ToString().ToLower()));

        [Theory]
        [InlineData(FileTypes.XML)]
        [InlineData(FileTypes.CSV)]
        [InlineData(FileTypes.DBF)]
        public void ExportWritesEachTable(FileTypes type)
        {
            string folder = Export(type);
            foreach (string[] t in new[] { new[] { "Goods", "Apple", "Jam" }, new[] { "Partners", "Second Ltd", "Third" }, new[] { "Objects", "Shop Two", "Store Three" },
                new[] { "Operations", "P2", "P3" }, new[] { "Invoices", "Invoice 1", "Invoice 2" }, new[] { "Payments", "T1", "T2" }, new[] { "Productions", "Jam recipe", "Jam batch" } })
            {
                Assert.Contains(t[1], Text(folder, t[0], type));
                Assert.Contains(t[2], Text(folder, t[0], type));
            }
        }

        // Each reader (XML, DBF with its cut column names) into a fresh database; a partner already there is updated.
        [Theory]
        [InlineData(FileTypes.XML)]
        [InlineData(FileTypes.CSV)]
        [InlineData(FileTypes.DBF)]
        public void ImportBringsBackPartnersObjectsDocumentsAndProductions(FileTypes type)
        {
            string folder = Export(type);
            TestHost.NewDatabase();
            Sql("INSERT INTO partners (Code, Company, GroupID, Deleted) VALUES ('P2', 'Old name', 1, 0)");
            Sql("INSERT INTO vatgroups (ID, Code, Name, VATValue) VALUES (70, '70', 'VAT 5%', 5)");
            Sql("INSERT INTO goodsgroups (ID, Code, Name) VALUES (5, '005', 'Fruit')");
            Run(type, "", folder);
            // the good's VAT group (by its value), group (by name), ratio and recipe mark
            Assert.Equal("70/5/2/-1", Scalar("SELECT TaxGroup || '/' || GroupID || '/' || CAST(Ratio AS INT) || '/' || IsRecipe FROM goods WHERE Code = 'G2'"));
            Assert.Equal("Second Ltd", Scalar("SELECT Company FROM partners WHERE Code = 'P2'"));
            Assert.Equal("Third, \"Q\" Ltd", Scalar("SELECT Company FROM partners WHERE Code = 'P3'"));
            Assert.Equal("Store Three", Scalar("SELECT Name FROM objects WHERE Code = 'O3'"));
            Assert.Equal(1, Count("OperType = 1 AND Note = '010000000001' AND Qtty = 10"));
            Assert.Equal(3, Count("OperType = 2 AND Note IN ('020000000001', '020000000002')"));
            // the discounted sale line as it was stored: price after the discount, its own PriceIn
            Assert.Equal("2.25/1.5/10", Scalar("SELECT ROUND(PriceOut, 6) || '/' || PriceIn || '/' || CAST(Discount AS INT) FROM operations WHERE Note = '020000000002'"));
            // the transfer keeps its direction: leaves O2 (7), reaches O3 (8)
            Assert.Equal("O2", Scalar("SELECT o.Code FROM operations x, objects o WHERE x.ObjectID = o.ID AND OperType = 7"));
            Assert.Equal("O3", Scalar("SELECT o.Code FROM operations x, objects o WHERE x.ObjectID = o.ID AND OperType = 8"));
            // recipe and batch each under one new number with their products and materials
            Assert.Equal(3, Count("OperType IN (20, 21) AND Acct = 1 AND Note = 'Jam recipe'"));
            Assert.Equal(3, Count("OperType IN (22, 23) AND Acct = 1 AND Note = 'Jam batch'"));
            Assert.Equal(-1, Convert.ToInt32(Scalar("SELECT IsRecipe FROM goods WHERE Code = 'G3'")));
        }

        [Fact]
        public void ImportSkipsDocumentsAlreadyImported()
        {
            string folder = Export(FileTypes.XML);
            TestHost.NewDatabase();
            Run(FileTypes.XML, "", folder);
            Assert.Equal(6, Count("OperType IN (1, 2, 7, 8)"));
            Run(FileTypes.XML, "", folder);
            Assert.Equal(6, Count("OperType IN (1, 2, 7, 8)"));
        }

        // A document line whose good is not in the database is booked on the default good 1, as a production's line is.
        [Fact]
        public void ImportBooksLinesOfUnknownGoodsOnTheDefaultGood()
        {
            string folder = Export(FileTypes.XML);
            File.Delete(Path.Combine(folder, "Goods.xml"));
            TestHost.NewDatabase();
            Run(FileTypes.XML, "", folder);
            Assert.Equal(2, Convert.ToInt32(Scalar("SELECT COUNT(DISTINCT Note) FROM operations WHERE OperType = 2 AND GoodID = 1")));
        }

        // Files of another type than the one set: nothing is read, not even this database's own rows.
        [Fact]
        public void ImportWithoutFilesOfTheTypeSetChangesNothing()
        {
            string folder = Export(FileTypes.XML);
            Run(FileTypes.DBF, "", folder);
            Assert.Equal(12, Count("1 = 1"));
            Assert.Equal(3, Convert.ToInt32(Scalar("SELECT COUNT(*) FROM partners")));
        }

        // Only the document types ticked in the grid are exported.
        [Fact]
        public void ExportTakesTheDocumentTypesTicked()
        {
            string folder = Export(FileTypes.CSV, "Purchase");
            Assert.Contains("Purchase", Text(folder, "Operations", FileTypes.CSV));
            Assert.DoesNotContain("Sale", Text(folder, "Operations", FileTypes.CSV));
        }
    }
}

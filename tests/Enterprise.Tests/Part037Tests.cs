using System;
using System.IO;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 037: the data exchange plug-in exports the tables of the documents in the dates set and imports them back.
    public class Part037Tests
    {
        static object Scalar(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteScalar(sql, p);

        static string Folder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "p037" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        // Two sales to two partners on today's date.
        static void Sales()
        {
            TestHost.NewDatabase();
            GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO partners (Code, Company, MOL, City, Address, Phone, eMail, TaxNo, Bulstat, PriceGroup, Discount, Type, IsVeryUsed, UserID, GroupID, Deleted, PaymentDays) VALUES ('P2','Second Ltd','Ann','Sofia','Main 1','555','b@x','','BG2',2,0,0,1,1,1,0,0)");
            foreach (int partner in new[] { 1, 2 })
                GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, CurrencyID, CurrencyRate, Date, Lot, LotID, Note, SrcDocID, UserID) VALUES (2, ?, 1, ?, 1, 1, 3, -1, 1, 2, 0, 0.4, 0, 1, 1, ?, '', 0, '', 0, 1)", partner, partner, DateTime.Today);
        }

        static DeviceServer Server(FileTypes type, string outFolder, string inFolder)
        {
            DeviceServer s = TestHost.Plugin("WarehouseDataExchange.dll", "Warehouse Data Exchange");
            s.FileType = type;
            s.GlobalExchangeFolderOut = outFolder;
            s.GlobalExchangeFolderIn = inFolder;
            s.StartDate = DateTime.Today.AddDays(-1);
            s.EndDate = DateTime.Today.AddDays(1);
            return s;
        }

        [Theory]
        [InlineData(FileTypes.XML, "Partners.xml")]
        [InlineData(FileTypes.CSV, "Partners.csv")]
        [InlineData(FileTypes.DBF, "Partners.dbf")]
        public void ExportWritesThePartnersOfTheDocuments(FileTypes type, string file)
        {
            Sales();
            string folder = Folder();
            Server(type, folder, "").StartWorking();
            string text = File.ReadAllText(Path.Combine(folder, file));
            Assert.Contains("Second Ltd", text);
            Assert.Contains("Default", text);
            Assert.True(File.Exists(Path.Combine(folder, Path.ChangeExtension(file, null).Replace("Partners", "Operations") + Path.GetExtension(file))));
        }

        [Fact]
        public void ImportAddsMissingPartnersAndSkipsDocumentsAlreadyImported()
        {
            Sales();
            string folder = Folder();
            Server(FileTypes.DBF, folder, "").StartWorking();
            GlobalData.WHPro.dbApp.ExecuteNonQuery("DELETE FROM partners WHERE Code = 'P2'");
            Server(FileTypes.DBF, "", folder).StartWorking();
            Assert.Equal("Second Ltd", Scalar("SELECT Company FROM partners WHERE Code = 'P2'"));
            object imported = Scalar("SELECT COUNT(*) FROM operations WHERE Note LIKE '02%'");
            Assert.True(Convert.ToInt32(imported) >= 1);
            Server(FileTypes.DBF, "", folder).StartWorking();
            Assert.Equal(imported, Scalar("SELECT COUNT(*) FROM operations WHERE Note LIKE '02%'"));
        }
    }
}

using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 032: two plug-ins in OneSDataExchange83KZ.dll (KZ 8.2 and 8.3 exchange), each started as the host starts it once
    // set in the grid, writing its exchange XML of the period's objects and documents into the exchange folder.
    public class Part032Tests
    {
        static void X(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);

        static void Op(int type, int acct, int good, int partner, int obj, double qtty, double price) =>
            X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, UserID, Qtty, PriceIn, PriceOut, VATIn, VATOut, Discount, Date, UserRealTime, Note, Lot, SrcDocID) VALUES (?, ?, ?, ?, ?, 1, 1, ?, ?, ?, 0, 0, 0, '2024-03-05', '2024-03-05 10:00:00', 'n', '', 0)",
                type, acct, good, partner, obj, qtty, price, price * 2);

        // Two goods, two partners, one warehouse; sale 1 of two lines, purchase 2 of one line, an invoice for each.
        static void Seed()
        {
            TestHost.NewDatabase();
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID) VALUES (10, 'A1', 'Cola', 'box', 1, 1)");
            X("INSERT INTO goods (ID, Code, Name, Measure1, Ratio, GroupID) VALUES (11, 'A2', 'Water', 'pcs', 1, 1)");
            X("INSERT INTO partners (GroupID, ID, Code, Company, TaxNo, Bulstat, City, Address, Phone, MOL, Note1, Deleted) VALUES (1, 7, 'C7', 'Tom', 'KZ111', '111', 'Almaty', 'Main 1', '555', 'Tom', '', 0)");
            X("INSERT INTO partners (GroupID, ID, Code, Company, TaxNo, Bulstat, City, Address, Phone, MOL, Note1, Deleted) VALUES (1, 8, 'S8', 'Mill', 'KZ222', '222', 'Astana', 'Port 2', '', '', '', 0)");
            X("INSERT INTO objects (ID, Code, Name, Deleted) VALUES (2, 'W1', 'Depot', 0)");
            Op(2, 1, 10, 7, 2, 3, 2); Op(2, 1, 11, 7, 2, 1, 1);
            Op(1, 2, 11, 8, 2, 10, 0.5);
            X("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, DocumentType, Description, Place) VALUES (1, '0000000101', 2, '2024-03-05', 1, 'sold', 'Almaty')");
            X("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, DocumentType, Description, Place) VALUES (2, '0000000102', 1, '2024-03-05', 1, 'bought', 'Astana')");
        }

        // Starts the plug-in of the given class with the given start type of sending and document types, on the seed and
        // what more adds to it; gives the text of the file it wrote.
        static string Export(string cls, StartTypes start, string types = "", Action more = null)
        {
            Seed();
            more?.Invoke();
            string folder = Path.Combine(Path.GetTempPath(), "p032" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder + "/out");
            GlobalData.AppWorkingFolder = folder + "/";
            GlobalData.UpdateProperty("Culture", "en-US");
            Type t = Assembly.LoadFrom(Path.Combine(TestHost.Out, "DeviceDrivers", "OneSDataExchange83KZ.dll")).GetType(cls);
            dynamic s = TestHost.Plugin("OneSDataExchange83KZ.dll", t.GetField("SERVER_TYPE_NAME").GetValue(null).ToString());
            s.ServerName = "KZ";
            s.Interface = Interfaces.SFTP;
            s.GlobalExchangeFolder = folder + "/out";
            s.StartTypeSendData = start;
            s.StartTypeGetData = StartTypes.DoNotStart;
            s.StartDate = new DateTime(2024, 3, 1);
            s.EndDate = new DateTime(2024, 3, 31);
            s.DocumentTypesList = types;
            TestHost.Answer(DialogResult.OK, () =>
            {
                s.StartWorking();
                for (int i = 0; i < 300 && (bool)s.Started; i++) { Application.DoEvents(); Thread.Sleep(20); }
            });
            Assert.False((bool)s.Started);
            string file = Directory.GetFiles(folder, "*", SearchOption.AllDirectories).FirstOrDefault(f => f.Contains("TelbebexUCTo"));
            return file == null ? null : File.ReadAllText(file);
        }

        [Theory]
        [InlineData("OneSDataExchange82.OneSDataExchange82KZ")]
        [InlineData("OneSDataExchange83KZ.OneSDataExchange83KZ")]
        public void ExportWritesObjectsAndDocuments(string cls)
        {
            string xml = Export(cls, StartTypes.WithServerStart);
            Assert.NotNull(xml);
            Assert.Contains("<Значение>A1</Значение>", xml);
            Assert.Contains("Mill", xml);
            Assert.Contains("<Значение>3.0000</Значение>", xml);
            Assert.Contains("<Значение>10.0000</Значение>", xml);
            Assert.Contains("ДокументСсылка.РеализацияТоваровУслуг", xml);
            Assert.Contains("ДокументСсылка.ПоступлениеТоваровУслуг", xml);
        }

        // Both invoices chosen: each is written, the issued one with the sale's sum at sale prices (3 x 4 + 1 x 2).
        [Theory]
        [InlineData("OneSDataExchange82.OneSDataExchange82KZ")]
        [InlineData("OneSDataExchange83KZ.OneSDataExchange83KZ")]
        public void InvoicesAreWrittenWithTheSaleSum(string cls)
        {
            XElement f = XDocument.Parse(Export(cls, StartTypes.WithServerStart, "Purchase;Sale;Received Invoices;Issued Invoices;")).Root;
            Func<string, string> sum = type => f.Elements("Объект").First(o => (string)o.Attribute("Тип") == type)
                .Elements("Свойство").Single(p => (string)p.Attribute("Имя") == "СуммаДокумента").Value;
            Assert.NotNull(f.Elements("Объект").FirstOrDefault(o => (string)o.Attribute("Тип") == "ДокументСсылка.СчетФактураПолученный"));
            Assert.Equal("14.0000", sum("ДокументСсылка.СчетФактураВыданный"));
            Assert.Equal(sum("ДокументСсылка.РеализацияТоваровУслуг"), sum("ДокументСсылка.СчетФактураВыданный"));
        }

        // Purchases from two partners whose codes are not numbers: each names a contract of its own partner, a reference
        // of its own.
        [Theory]
        [InlineData("OneSDataExchange82.OneSDataExchange82KZ")]
        [InlineData("OneSDataExchange83KZ.OneSDataExchange83KZ")]
        public void EachPartnerHasItsOwnContract(string cls)
        {
            XElement f = XDocument.Parse(Export(cls, StartTypes.WithServerStart, "Purchase;", () => Op(1, 3, 10, 7, 2, 5, 1))).Root;
            Func<XElement, string, XElement> property = (e, name) => e.Elements("Свойство").First(p => (string)p.Attribute("Имя") == name);
            var purchases = AccountingExport.Of(f, "ДокументСсылка.ПоступлениеТоваровУслуг");
            Assert.Equal(new[] { "S8", "C7" }, purchases.Select(p => property(p, "Контрагент").Value));
            var contracts = purchases.Select(p => property(p, "ДоговорКонтрагента").Element("Ссылка")).ToList();
            Assert.Equal(new[] { "S8", "C7" }, contracts.Select(c => property(c, "Владелец").Value));
            Assert.NotEqual((string)contracts[0].Attribute("Нпп"), (string)contracts[1].Attribute("Нпп"));
        }

        // A transfer leaves the depot for the default warehouse; in the 8.3 exchange a sale line's VAT is its own (0.5 a
        // unit) and an incoming bank payment names the bank accounts as references.
        [Theory]
        [InlineData("OneSDataExchange82.OneSDataExchange82KZ")]
        [InlineData("OneSDataExchange83KZ.OneSDataExchange83KZ")]
        public void DocumentsNameTheirWarehousesAccountsAndVat(string cls)
        {
            XElement f = XDocument.Parse(Export(cls, StartTypes.WithServerStart, "", () =>
            {
                Op(7, 3, 10, 1, 2, 1, 2); Op(8, 3, 10, 1, 1, 1, 2);
                X("UPDATE operations SET VATOut = 0.5 WHERE OperType = 2");
                X("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, UserRealTime, Type, TransactionNumber, EndDate) " +
                  "VALUES (1, 2, 7, 14, 1, 1, '2024-03-05', 1, 2, '2024-03-05 10:00:00', 2, 't2', '2024-03-05')");
            })).Root;
            Assert.Contains("W1", AccountingExport.Property(f, "ДокументСсылка.ПеремещениеТоваров", "СкладОтправитель"));
            Assert.DoesNotContain("W1", AccountingExport.Property(f, "ДокументСсылка.ПеремещениеТоваров", "СкладПолучатель"));
            if (cls.EndsWith("83KZ"))
            {
                Assert.Equal("1.5000", AccountingExport.Property(f, "ДокументСсылка.РеализацияТоваровУслуг", "СуммаНДС"));
                Assert.NotNull(AccountingExport.Of(f, "ДокументСсылка.ПлатежноеПоручениеВходящее")[0].Descendants("Свойство")
                    .First(p => (string)p.Attribute("Имя") == "СчетОрганизации").Element("Ссылка"));
            }
        }

        // No object lands inside another: the 8.2 exchange can't name the documents of invoices chosen without them, and
        // leaves each out whole; the 8.3 stock-taking writes the line both booked and counted, not the one booked only.
        [Theory]
        [InlineData("OneSDataExchange82.OneSDataExchange82KZ")]
        [InlineData("OneSDataExchange83KZ.OneSDataExchange83KZ")]
        public void NoObjectIsWrittenInsideAnother(string cls)
        {
            XElement f = XDocument.Parse(Export(cls, StartTypes.WithServerStart, "Received Invoices;Issued Invoices;Stock-taking;", () =>
            {
                Op(4, 3, 10, 7, 2, 3, 1); Op(4, 3, 11, 7, 2, 2, 1);
                X("UPDATE operations SET SrcDocID = 1 WHERE OperType = 4");
                Op(4, 3, 10, 7, 2, 4, 1);
                X("UPDATE operations SET SrcDocID = 2 WHERE OperType = 4 AND SrcDocID = 0");
            })).Root;
            Assert.Empty(f.Elements("Объект").Elements("Объект"));
            if (cls.EndsWith("83KZ"))
                Assert.Single(f.Elements("Объект").Single(o => (string)o.Attribute("Тип") == "ДокументСсылка.ИнвентаризацияТоваровНаСкладе").Descendants("Запись"));
            else
                Assert.Empty(f.Elements("Объект").Where(o => ((string)o.Attribute("Тип")).StartsWith("ДокументСсылка.СчетФактура")));
        }

        // With the cashier's daily report chosen, sale 1, rung up on register E1 before its daily report, is written as a
        // retail sale whose lines each hold their good, closed in turn.
        [Fact]
        public void ARetailSaleIsWrittenLineByLine()
        {
            XElement f = XDocument.Parse(Export("OneSDataExchange83KZ.OneSDataExchange83KZ", StartTypes.WithServerStart, "Cashier Dayly Report;Point of sale;", () =>
            {
                X("INSERT INTO ecrreceipts (OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, Total, UserID) VALUES (2, 1, 1, '2024-03-05 10:00:00', 1, 'E1', 7, 1)");
                X("INSERT INTO ecrreceipts (OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, Total, UserID) VALUES (0, 0, 2, '2024-03-05 20:00:00', 6, 'E1', 7, 1)");
            })).Root;
            XElement sale = f.Elements("Объект").Single(o => (string)o.Attribute("Тип") == "ДокументСсылка.ОтчетОРозничныхПродажах");
            Assert.Equal(2, sale.Descendants("Запись").Count(r => r.Elements("Свойство").Any(p => (string)p.Attribute("Имя") == "Номенклатура")));
            Assert.Empty(sale.Descendants("Запись").Descendants("Запись"));
        }

        // A payment whose type is missing from the payment types is written as another type of payment.
        [Fact]
        public void PaymentOfAnUnknownTypeIsWritten()
        {
            string xml = Export("OneSDataExchange83KZ.OneSDataExchange83KZ", StartTypes.WithServerStart, "", () =>
                X("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, UserRealTime, Type, TransactionNumber, EndDate) " +
                  "VALUES (2, 1, 8, 5, 1, -1, '2024-03-05', 1, 2, '2024-03-05 10:00:00', 9, 't1', '2024-03-05')"));
            XDocument.Parse(xml);
            Assert.Contains("Другой тип платежа", xml);
        }

        // Sending switched off in the grid: the server stops without writing a file.
        [Fact]
        public void DoNotStartWritesNothing()
        {
            Assert.Null(Export("OneSDataExchange83KZ.OneSDataExchange83KZ", StartTypes.DoNotStart));
        }
    }
}

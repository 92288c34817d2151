using System;
using System.Collections.Generic;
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
    // Parts 029-031 (accounting-system exchange plug-ins): each export writes the warehouse's master data and the
    // documents of a period into one exchange XML file. Shared by Part029Tests, Part030Tests and Part031Tests:
    // a warehouse with goods of two groups (one unit a box), two partners, a second warehouse and documents of each
    // kind in March 2024; the plug-in is set and started as the host does it, its file and log are read back.
    internal static class AccountingExport
    {
        public static void X(string sql, params object[] p) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql, p);

        static void Op(int type, int acct, int good, int partner, int obj, double qtty, double price, int day, int src = 0) =>
            X("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, Discount, Date, UserID, UserRealTime, Note, SrcDocID) " +
              "VALUES (?, ?, ?, ?, ?, 1, ?, 1, ?, ?, ?, ?, 0, ?, 1, ?, ?, ?)", type, acct, good, partner, obj, qtty, price, price * 2, price / 5, price * 2 / 5,
              "2024-03-" + day.ToString("00"), "2024-03-" + day.ToString("00") + " 10:00:00", "n" + type, src);

        public static void Seed()
        {
            TestHost.NewDatabase();
            X("INSERT INTO goodsgroups (ID, Name, Code) VALUES (2, 'Drinks', '001001')");
            X("INSERT INTO goods (ID, Code, Name, Name2, Measure1, Ratio, TaxGroup, IsRecipe, GroupID, Deleted) VALUES (10, 'A1', 'Cola', 'Cola 0.5', 'шт', 1, 1, 0, 2, 0)");
            X("INSERT INTO goods (ID, Code, Name, Name2, Measure1, Ratio, TaxGroup, IsRecipe, GroupID, Deleted) VALUES (11, 'A2', 'Water', 'Water 1l', 'ящ', 1, 2, 0, 1, 0)");
            X("INSERT INTO goods (ID, Code, Name, Name2, Measure1, Ratio, TaxGroup, IsRecipe, GroupID, Deleted) VALUES (12, 'P1', 'Lemonade', 'Lemonade', 'л', 1, 1, 1, 2, 0)");
            X("INSERT INTO partners (ID, Code, Company, Company2, City, Address, Phone, Bulstat, TaxNo, GroupID, Deleted) VALUES (7, 'C7', 'Tom Ltd', 'Tom', 'Omsk', 'Main 1', '555', '111', '7701', 1, 0)");
            X("INSERT INTO partners (ID, Code, Company, Company2, City, Address, Phone, Bulstat, TaxNo, GroupID, Deleted) VALUES (8, 'S8', 'Mill JSC', 'Mill', 'Tver', 'Port 2', '', '222', '6902', 1, 0)");
            X("INSERT INTO objects (ID, Code, Name, Name2, PriceGroup, GroupID, Deleted) VALUES (2, 'W1', 'Depot', 'Depot', 1, 1, 0)");
            Op(1, 1, 10, 8, 2, 10, 1, 4); Op(1, 1, 11, 8, 2, 20, 0.5, 4);          // purchase of two lines
            Op(1, 9, 10, 8, 0, 5, 1, 4);                                            // purchase without a warehouse: never exported
            Op(2, 1, 10, 7, 2, 3, 1, 5); Op(2, 1, 11, 7, 2, 4, 0.5, 5);             // sale of two lines
            Op(3, 1, 11, 8, 2, 2, 0.5, 6);                                          // waste (return to the supplier)
            Op(4, 1, 10, 1, 2, 5, 1, 7, 1); Op(4, 1, 10, 1, 2, 4, 1, 7, 2);         // stock-taking: counted and booked rows
            Op(7, 1, 10, 1, 2, 2, 1, 8); Op(8, 1, 10, 1, 1, 2, 1, 8);               // transfer between the warehouses
            Op(11, 1, 11, 1, 2, 1, 0.5, 9);                                         // write-off
            Op(34, 1, 10, 7, 2, 1, 1, 10);                                          // refund
            Op(5, 1, 10, 1, 2, 2, 1, 11); Op(5, 1, 11, 1, 2, 1, 0.5, 11); Op(6, 1, 12, 1, 2, 1, 2.5, 11);   // production
            Op(24, 1, 11, 1, 2, 4, 0.5, 12); Op(25, 1, 12, 1, 2, 2, 1, 12);         // complex production
            Op(2, 2, 10, 1, 2, 1, 1, 13); Op(2, 3, 11, 1, 2, 2, 0.5, 13);           // two receipts between Z-reports
            foreach (object[] r in new[] { new object[] { 0, 0, "2024-03-12 20:00", 6 }, new object[] { 2, 2, "2024-03-13 10:00", 1 },
                                           new object[] { 2, 3, "2024-03-13 11:00", 1 }, new object[] { 0, 0, "2024-03-13 20:00", 6 } })
                X("INSERT INTO ecrreceipts (OperType, Acct, ReceiptID, ReceiptDate, ReceiptType, ECRID, Total, UserID) VALUES (?, ?, 1, ?, ?, 'ECR1', 0, 1)", r);
            X("INSERT INTO cashbook (Date, [Desc], OperType, Sign, Profit, UserID, UserRealtime, ObjectID) VALUES ('2024-03-14', 'Change fund', 0, 1, 100, 1, '2024-03-14 08:00:00', 2)");
            X("INSERT INTO cashbook (Date, [Desc], OperType, Sign, Profit, UserID, UserRealtime, ObjectID) VALUES ('2024-03-14', 'Rent', 0, -1, 40, 1, '2024-03-14 18:00:00', 2)");
            X("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, UserRealTime, Type, TransactionNumber, EndDate) VALUES (1, 2, 7, 10, 1, 1, '2024-03-05', 1, 2, '2024-03-05 10:05:00', 1, 'T1', '2024-03-05')");
            X("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, UserRealTime, Type, TransactionNumber, EndDate) VALUES (1, 1, 8, 20, 1, -1, '2024-03-04', 1, 2, '2024-03-04 09:05:00', 2, 'T2', '2024-03-04')");
            X("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, DocumentType, Description, Place) VALUES (1, '0000000001', 2, '2024-03-05', 1, 'sold', 'Omsk')");
            X("INSERT INTO documents (Acct, InvoiceNumber, OperType, InvoiceDate, DocumentType, Description, Place) VALUES (1, '0000000002', 1, '2024-03-04', 1, 'bought', 'Tver')");
        }

        // A new work folder with the part's rules installed (and dictionary.xml when given), the plug-in made there
        // and set as the grid sets it: one run at the server's start over March 2024.
        public static dynamic Server(string dll, string types, string dictionary = null)
        {
            Seed();
            string work = Path.Combine(Path.GetTempPath(), "p029" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(work, "Exchange"));
            GlobalData.AppWorkingFolder = work + "/";
            foreach (string f in Directory.GetFiles(Path.Combine(TestHost.Out, "DeviceDrivers", "Exchange")))
                File.Copy(f, Path.Combine(work, "Exchange", Path.GetFileName(f)));
            if (dictionary != null) File.WriteAllText(Path.Combine(work, "Exchange", "dictionary.xml"), dictionary);
            Type t = Assembly.LoadFrom(Path.Combine(TestHost.Out, "DeviceDrivers", dll)).GetTypes().First(x => x.GetField("SERVER_TYPE_NAME") != null);
            dynamic s = TestHost.Plugin(dll, t.GetField("SERVER_TYPE_NAME").GetValue(null).ToString());
            s.ServerName = "X";
            s.Interface = ((List<Interfaces>)s.SupportedInterfaces)[0];
            s.GlobalExchangeFolder = work + "/out";
            Directory.CreateDirectory(s.GlobalExchangeFolder);
            s.StartTypeSendData = StartTypes.WithServerStart;
            s.StartTypeGetData = StartTypes.DoNotStart;
            s.StartDate = new DateTime(2024, 3, 1);
            s.EndDate = new DateTime(2024, 3, 31);
            s.DocumentTypesList = types;
            return s;
        }

        // Starts the server and lets its timers run until it stops itself (bounded).
        public static void Run(dynamic s)
        {
            TestHost.Answer(DialogResult.OK, () =>
            {
                s.StartWorking();
                for (int i = 0; i < 400 && (bool)s.Started; i++) { Application.DoEvents(); Thread.Sleep(20); }
            });
        }

        public static string[] Files() =>
            Directory.GetFiles(GlobalData.AppWorkingFolder, "*", SearchOption.AllDirectories).Where(f => f.Contains("TelbebexUCTo")).ToArray();

        public static XElement File1() => XDocument.Parse(File.ReadAllText(Files().Single())).Root;

        public static string Log() => File.Exists(GlobalData.AppWorkingFolder + "UtilityCenter.log") ? File.ReadAllText(GlobalData.AppWorkingFolder + "UtilityCenter.log") : "";

        // Objects of the file by type (Тип), in order.
        public static List<XElement> Of(XElement root, string type) => root.Elements("Объект").Where(o => (string)o.Attribute("Тип") == type).ToList();

        public static int Count(XElement root, string type) => Of(root, type).Count;

        // The text of the named property of the first object of a type (of a reference, the texts of its values).
        public static string Property(XElement root, string type, string name) =>
            Of(root, type)[0].Descendants("Свойство").First(p => (string)p.Attribute("Имя") == name).Value;

        // The start type decides whether a timer tick exports and whether the server goes on: the tick is given at
        // the set time (or two hours before it); gives the number of files and whether the server still runs.
        public static Tuple<int, bool> Tick(string dll, StartTypes type, int hoursAhead)
        {
            dynamic s = Server(dll, "Purchase;");
            s.StartTypeSendData = type;
            s.SendDataInterval = 1;
            while (DateTime.Now.Second >= 55) Thread.Sleep(100);
            s.TimeToSendData = DateTime.Now.AddHours(hoursAhead);
            TestHost.Answer(DialogResult.OK, () =>
            {
                s.StartWorking();
                if (type != StartTypes.DoNotStart)
                    ((object)s).GetType().GetMethod("SendDataTimerTick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(s, new object[] { null, EventArgs.Empty });
                for (int i = 0; i < 75; i++) { Application.DoEvents(); Thread.Sleep(20); }
            });
            bool running = s.Started;
            s.StopWorking();
            return Tuple.Create(Files().Length, running);
        }
    }

    public class Part029Tests
    {
        const string Dll = "OneSDataExchange77.dll";
        const string All = "Purchase;Sale;Waste;Stock-taking;Transfer;Write-off;Refund;Point of sale;Cash register;Production;";

        [Fact]
        public void ExportWritesMasterDataAndEveryDocumentKindOnce()
        {
            dynamic s = AccountingExport.Server(Dll, All);
            AccountingExport.Run(s);
            Assert.False((bool)s.Started);
            XElement f = AccountingExport.File1();
            Assert.Equal("ФайлОбмена", f.Name.LocalName);
            Assert.NotNull(f.Element("ПравилаОбмена"));
            Func<string, int> n = type => AccountingExport.Count(f, type);
            Assert.Equal(new[] { 1, 4, 4, 1, 6, 4, 2 }, new[] { n("СправочникСсылка.ТипыЦен"), n("СправочникСсылка.СтавкиНДС"),
                n("СправочникСсылка.ЕдиницыИзмерений"), n("СправочникСсылка.Валюты"), n("СправочникСсылка.Номенклатура"),
                n("СправочникСсылка.Контрагенты"), n("СправочникСсылка.МестаХранения") });
            // purchase + refund (not the purchase without a warehouse), sale + waste, write-off + both productions,
            // the retail sale of the two receipts with its cash receipt + the cash book's two orders
            Assert.Equal(new[] { 2, 2, 1, 1, 3, 1, 2, 1 }, new[] { n("ДокументСсылка.ПоступлениеТоваров"), n("ДокументСсылка.РасходнаяНакладная"),
                n("ДокументСсылка.ИнвентаризацияТМЦ"), n("ДокументСсылка.ПеремещениеТоваров"), n("ДокументСсылка.БухгалтерскаяСправка"),
                n("ДокументСсылка.ПродажаВРозницу"), n("ДокументСсылка.ПриходныйОрдер"), n("ДокументСсылка.РасходныйОрдер") });
            Assert.Equal(2, AccountingExport.Of(f, "ДокументСсылка.ПродажаВРозницу")[0].Descendants("Запись").Count());
            // the transfer leaves the depot
            Assert.Contains("W1", AccountingExport.Property(f, "ДокументСсылка.ПеремещениеТоваров", "Склад"));
            Assert.DoesNotContain("W1", AccountingExport.Property(f, "ДокументСсылка.ПеремещениеТоваров", "СкладПолучатель"));
            // write-off: the line and its VAT; production: two materials and the product; complex: one material and the product
            Assert.Equal(new[] { 2, 3, 2 }, AccountingExport.Of(f, "ДокументСсылка.БухгалтерскаяСправка").Select(o => o.Descendants("Запись").Count()));
            Assert.DoesNotContain("not present", AccountingExport.Log());
        }

        // A group made before its parent group (a lower ID) is still written after the parent, under it.
        [Fact]
        public void AGroupIsWrittenUnderItsParentWhateverTheirOrder()
        {
            dynamic s = AccountingExport.Server(Dll, "Purchase;");
            AccountingExport.X("UPDATE goodsgroups SET Code = '002001' WHERE ID = 2");
            AccountingExport.X("INSERT INTO goodsgroups (ID, Name, Code) VALUES (3, 'Beverages', '002')");
            AccountingExport.Run(s);
            XElement drinks = AccountingExport.Of(AccountingExport.File1(), "СправочникСсылка.Номенклатура").Single(o => o.Elements("Свойство").Any(p => p.Value == "Drinks"));
            Assert.Equal("100003", drinks.Elements("Свойство").Single(p => (string)p.Attribute("Имя") == "Родитель").Value);
        }

        [Fact]
        public void PriceTypeCommentAndUnitCodes()
        {
            dynamic s = AccountingExport.Server(Dll, "Purchase;");
            AccountingExport.Run(s);
            XElement f = AccountingExport.File1();
            Assert.Equal(".", AccountingExport.Of(f, "СправочникСсылка.ТипыЦен")[0].Elements("Свойство").Last().Value);
            var codes = AccountingExport.Of(f, "СправочникСсылка.ЕдиницыИзмерений").Select(o => o.Element("Ссылка").Value).ToList();
            Assert.Equal(new[] { "796", "812", "112" }, codes.Skip(1));
        }

        [Theory]
        [InlineData(StartTypes.DoNotStart, 0, 0, false)]
        [InlineData(StartTypes.Cycle, 0, 1, true)]
        [InlineData(StartTypes.EveryDayAtExactTime, 0, 1, true)]
        [InlineData(StartTypes.EveryDayAtExactTime, 2, 0, true)]
        [InlineData(StartTypes.ExactDateTime, 0, 1, false)]
        [InlineData(StartTypes.ExactDateTime, 2, 0, true)]
        public void StartTypeDecidesWhenTheExportRuns(StartTypes type, int hoursAhead, int files, bool running)
        {
            Assert.Equal(Tuple.Create(files, running), AccountingExport.Tick(Dll, type, hoursAhead));
        }

        [Fact]
        public void DictionaryRenamesRulesDocumentsAndFieldsAndAddsComputedProperties()
        {
            dynamic s = AccountingExport.Server(Dll, "Sale;",
                "<Dictionary><ExchangeRules><СправочникСсылка.Номенклатура>Товары</СправочникСсылка.Номенклатура></ExchangeRules>" +
                "<OperationLink><MIOperation.Sale>ДокументСсылка.Реализация</MIOperation.Sale></OperationLink>" +
                "<Fields><Комментарий>Примечание</Комментарий></Fields>" +
                "<ДокументСсылка.Реализация><Заметка Тип=\"Строка\">SELECT MAX(Note) FROM operations WHERE OperType = ? AND Acct = ?</Заметка>" +
                "<ТабличнаяЧасть><Партия Тип=\"Число\">SELECT SUM(Qtty) * 10 FROM operations WHERE GoodID = ? AND OperType = ? AND Acct = ?</Партия></ТабличнаяЧасть>" +
                "</ДокументСсылка.Реализация></Dictionary>");
            AccountingExport.Run(s);
            XElement f = AccountingExport.File1();
            Assert.All(AccountingExport.Of(f, "СправочникСсылка.Номенклатура"), o => Assert.Equal("Товары", (string)o.Attribute("ИмяПравила")));
            XElement sale = AccountingExport.Of(f, "ДокументСсылка.Реализация").First(o => o.Element("Ссылка").Value.StartsWith("02000001"));
            Func<string, IEnumerable<string>> values = name => sale.Descendants("Свойство").Where(p => (string)p.Attribute("Имя") == name).Select(p => p.Value);
            Assert.Equal(new[] { "n2" }, values("Заметка"));
            Assert.Equal(new[] { "n2" }, values("Примечание"));
            Assert.Equal(new[] { "30", "40" }, sale.Descendants("Запись").Elements("Свойство").Where(p => (string)p.Attribute("Имя") == "Партия").Select(p => p.Value));
        }

        [Fact]
        public void BrokenDictionaryIsLoggedAndTheDefaultsStay()
        {
            dynamic s = AccountingExport.Server(Dll, "Sale;", "<Dictionary><ExchangeRules>");
            AccountingExport.Run(s);
            Assert.Contains("XmlException", AccountingExport.Log());
            // the three sales (receipts too, point of sale not being chosen) under the default document and rule names
            Assert.Equal(3, AccountingExport.Of(AccountingExport.File1(), "ДокументСсылка.РасходнаяНакладная").Count(o => (string)o.Attribute("ИмяПравила") == "РасходнаяНакладная"));
        }

        [Fact]
        public void MissingRulesFileStopsTheServerAndIsLogged()
        {
            dynamic s = AccountingExport.Server(Dll, "Sale;");
            File.Delete(GlobalData.AppWorkingFolder + "Exchange/ExchangeRules7.7.xml");
            AccountingExport.Run(s);
            Assert.False((bool)s.Started);
            Assert.Contains("ExchangeRules7.7.xml", AccountingExport.Log());
        }
    }
}

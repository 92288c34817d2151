using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 030: the 8.1 exchange export (helpers and data in Part029Tests.cs, AccountingExport).
    public class Part030Tests
    {
        const string Dll = "OneSDataExchange81.dll";
        const string All = "Purchase;Sale;Waste;Stock-taking;Transfer;Write-off;Refund;Point of sale;Cash register;Production;Received Invoices;Issued Invoices;";

        [Fact]
        public void ExportWritesMasterDataAndEveryDocumentKindOnce()
        {
            dynamic s = AccountingExport.Server(Dll, All + "Cashier Dayly Report;");
            AccountingExport.Run(s);
            Assert.False((bool)s.Started);
            XElement f = AccountingExport.File1();
            Assert.NotNull(f.Element("ПравилаОбмена"));
            Func<string, int> n = type => AccountingExport.Count(f, type);
            Assert.Equal(new[] { 1, 1, 1, 1, 4, 6, 4, 2 }, new[] { n("СправочникСсылка.Организации"), n("СправочникСсылка.КлассификаторСтранМира"),
                n("СправочникСсылка.ТипыЦенНоменклатуры"), n("СправочникСсылка.Валюты"), n("СправочникСсылка.КлассификаторЕдиницИзмерения"),
                n("СправочникСсылка.Номенклатура"), n("СправочникСсылка.Контрагенты"), n("СправочникСсылка.Склады") });
            // one of each operation (not the purchase without a warehouse); the two receipts in one retail report with its cash
            // receipt, the cash payment and the cash book's receipt; the bank payment; both productions; both invoices
            Assert.Equal(new[] { 1, 1, 1, 1, 1, 1, 1, 1, 3, 1, 1, 2, 1, 1 }, new[] { n("ДокументСсылка.ПоступлениеТоваровУслуг"),
                n("ДокументСсылка.РеализацияТоваровУслуг"), n("ДокументСсылка.ВозвратТоваровПоставщику"), n("ДокументСсылка.ИнвентаризацияТоваровНаСкладе"),
                n("ДокументСсылка.ПеремещениеТоваров"), n("ДокументСсылка.СписаниеТоваров"), n("ДокументСсылка.ВозвратТоваровОтПокупателя"),
                n("ДокументСсылка.ОтчетОРозничныхПродажах"), n("ДокументСсылка.ПриходныйКассовыйОрдер"), n("ДокументСсылка.ПлатежноеПоручениеИсходящее"),
                n("ДокументСсылка.РасходныйКассовыйОрдер"), n("ДокументСсылка.КомплектацияНоменклатуры"), n("ДокументСсылка.СчетФактураПолученный"),
                n("ДокументСсылка.СчетФактураВыданный") });
            Assert.Equal(2, AccountingExport.Of(f, "ДокументСсылка.ОтчетОРозничныхПродажах")[0].Descendants("Запись").Count());
            // the transfer leaves the depot
            Assert.Contains("W1", AccountingExport.Property(f, "ДокументСсылка.ПеремещениеТоваров", "СкладОтправитель"));
            Assert.DoesNotContain("W1", AccountingExport.Property(f, "ДокументСсылка.ПеремещениеТоваров", "СкладПолучатель"));
            // an issued invoice is based on the sale, a received one on the purchase
            Assert.Equal("ДокументСсылка.РеализацияТоваровУслуг", (string)AccountingExport.Of(f, "ДокументСсылка.СчетФактураВыданный")[0]
                .Descendants("Запись").Single().Element("Свойство").Attribute("Тип"));
            Assert.Equal("ДокументСсылка.ПоступлениеТоваровУслуг", (string)AccountingExport.Of(f, "ДокументСсылка.СчетФактураПолученный")[0]
                .Descendants("Запись").Single().Element("Свойство").Attribute("Тип"));
        }

        // Two purchases from partners whose codes are not numbers: each contract is the purchase's own partner's (8.1 and 8.2).
        [Theory]
        [InlineData(Dll)]
        [InlineData("OneSDataExchange82.dll")]
        public void EachPartnerHasItsOwnContract(string dll)
        {
            dynamic s = AccountingExport.Server(dll, "Purchase;");
            AccountingExport.X("UPDATE operations SET ObjectID = 2, PartnerID = 7 WHERE OperType = 1 AND Acct = 9");
            AccountingExport.Run(s);
            Func<XElement, string, XElement> property = (e, name) => e.Elements("Свойство").First(p => (string)p.Attribute("Имя") == name);
            var purchases = AccountingExport.Of(AccountingExport.File1(), "ДокументСсылка.ПоступлениеТоваровУслуг");
            Assert.Equal(new[] { "S8", "C7" }, purchases.Select(p => property(p, "Контрагент").Value));
            foreach (XElement purchase in purchases)
                Assert.Equal(property(purchase, "Контрагент").Value, property(property(purchase, "ДоговорКонтрагента").Element("Ссылка"), "Владелец").Value);
        }

        // Invoices chosen without the documents they are drawn from can't name them: each is left out whole, and no object
        // written after it lands inside it.
        [Fact]
        public void AnInvoiceWithoutItsBaseDocumentIsLeftOutWhole()
        {
            dynamic s = AccountingExport.Server(Dll, "Received Invoices;Issued Invoices;Production;");
            AccountingExport.Run(s);
            XElement f = AccountingExport.File1();
            Assert.Equal(0, AccountingExport.Count(f, "ДокументСсылка.СчетФактураВыданный") + AccountingExport.Count(f, "ДокументСсылка.СчетФактураПолученный"));
            Assert.Equal(2, AccountingExport.Count(f, "ДокументСсылка.КомплектацияНоменклатуры"));
            Assert.Empty(f.Elements("Объект").Elements("Объект"));
        }

        // With the Z-report choice (CDR) the receipts' sales go into the retail report only; without it they are plain sales.
        // (The retail report is written when point of sale is chosen too.)
        [Theory]
        [InlineData(true, 1, 1)]
        [InlineData(false, 3, 0)]
        public void CashierDailyReportDecidesWhereReceiptSalesGo(bool cdr, int sales, int reports)
        {
            dynamic s = AccountingExport.Server(Dll, cdr ? "Sale;Point of sale;Cashier Dayly Report;" : "Sale;Point of sale;");
            AccountingExport.Run(s);
            XElement f = AccountingExport.File1();
            Assert.Equal(sales, AccountingExport.Count(f, "ДокументСсылка.РеализацияТоваровУслуг"));
            Assert.Equal(reports, AccountingExport.Count(f, "ДокументСсылка.ОтчетОРозничныхПродажах"));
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
        public void MissingRulesFileStopsTheServerAndIsLogged()
        {
            dynamic s = AccountingExport.Server(Dll, "Sale;");
            File.Delete(GlobalData.AppWorkingFolder + "Exchange/ExchangeRules8.1.xml");
            AccountingExport.Run(s);
            Assert.False((bool)s.Started);
            Assert.Contains("ExchangeRules8.1.xml", AccountingExport.Log());
        }
    }
}

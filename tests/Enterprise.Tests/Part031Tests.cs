using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 031: the 8.2 exchange export (helpers and data in Part029Tests.cs, AccountingExport).
    public class Part031Tests
    {
        const string Dll = "OneSDataExchange82.dll";
        const string All = "Purchase;Sale;Waste;Stock-taking;Transfer;Write-off;Refund;Point of sale;Cash register;Production;Received Invoices;Issued Invoices;Cashier Dayly Report;";

        static IEnumerable<string> Values(XElement o, string name) =>
            o.Descendants("Свойство").Where(p => (string)p.Attribute("Имя") == name).Select(p => p.Value);

        [Fact]
        public void ExportWritesMasterDataAndEveryDocumentKindOnce()
        {
            dynamic s = AccountingExport.Server(Dll, All);
            s.AlternativeUnload = true;
            AccountingExport.Run(s);
            Assert.False((bool)s.Started);
            XElement f = AccountingExport.File1();
            Assert.NotNull(f.Element("ПравилаОбмена"));
            Func<string, int> n = type => AccountingExport.Count(f, type);
            // goods: the two groups and the three goods with operations in the period
            Assert.Equal(new[] { 1, 1, 4, 5, 4, 2 }, new[] { n("СправочникСсылка.Организации"), n("СправочникСсылка.Валюты"),
                n("СправочникСсылка.КлассификаторЕдиницИзмерения"), n("СправочникСсылка.Номенклатура"), n("СправочникСсылка.Контрагенты"), n("СправочникСсылка.Склады") });
            Assert.Equal(new[] { 1, 1, 1, 1, 1, 1, 1, 1, 3, 1, 1, 2, 1, 1 }, new[] { n("ДокументСсылка.ПоступлениеТоваровУслуг"),
                n("ДокументСсылка.РеализацияТоваровУслуг"), n("ДокументСсылка.ВозвратТоваровПоставщику"), n("ДокументСсылка.ИнвентаризацияТоваровНаСкладе"),
                n("ДокументСсылка.ПеремещениеТоваров"), n("ДокументСсылка.СписаниеТоваров"), n("ДокументСсылка.ВозвратТоваровОтПокупателя"),
                n("ДокументСсылка.ОтчетОРозничныхПродажах"), n("ДокументСсылка.ПриходныйКассовыйОрдер"), n("ДокументСсылка.ПлатежноеПоручение"),
                n("ДокументСсылка.РасходныйКассовыйОрдер"), n("ДокументСсылка.КомплектацияНоменклатуры"), n("ДокументСсылка.СчетФактураПолученный"),
                n("ДокументСсылка.СчетФактураВыданный") });
            // stock-taking pairs the booked row (SrcDocID 1) with the counted one (2); the sale goes to the ENVD accounts
            XElement stock = AccountingExport.Of(f, "ДокументСсылка.ИнвентаризацияТоваровНаСкладе")[0];
            Assert.Equal(new[] { "-5.0000", "4.0000" }, Values(stock, "КоличествоУчет").Concat(Values(stock, "Количество")));
            Assert.Equal(new[] { "ВыручкаЕНВД", "ВыручкаЕНВД" }, Values(AccountingExport.Of(f, "ДокументСсылка.РеализацияТоваровУслуг")[0], "СчетДоходов"));
            // the transfer leaves the depot; each object names the rule it is loaded by
            Assert.Contains("W1", AccountingExport.Property(f, "ДокументСсылка.ПеремещениеТоваров", "СкладОтправитель"));
            Assert.DoesNotContain("W1", AccountingExport.Property(f, "ДокументСсылка.ПеремещениеТоваров", "СкладПолучатель"));
            Assert.All(AccountingExport.Of(f, "СправочникСсылка.Контрагенты"), o => Assert.Equal("Контрагенты", (string)o.Attribute("ИмяПравила")));
            Assert.Equal("ДокументСсылка.РеализацияТоваровУслуг", (string)AccountingExport.Of(f, "ДокументСсылка.СчетФактураВыданный")[0]
                .Descendants("Запись").Single().Element("Свойство").Attribute("Тип"));
        }

        // Each invoice kind is exported when it is chosen with the documents it is drawn from; chosen alone it can't name
        // them and is left out whole, and no object written after it lands inside it.
        [Theory]
        [InlineData("Sale;Issued Invoices;", 1, 0)]
        [InlineData("Purchase;Received Invoices;", 0, 1)]
        [InlineData("Issued Invoices;Received Invoices;Production;", 0, 0)]
        public void InvoiceKindIsExportedWhenChosen(string types, int issued, int received)
        {
            dynamic s = AccountingExport.Server(Dll, types);
            AccountingExport.Run(s);
            XElement f = AccountingExport.File1();
            Assert.Equal(issued, AccountingExport.Count(f, "ДокументСсылка.СчетФактураВыданный"));
            Assert.Equal(received, AccountingExport.Count(f, "ДокументСсылка.СчетФактураПолученный"));
            Assert.Empty(f.Elements("Объект").Elements("Объект"));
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

        // Document and line properties computed by the dictionary's SQL (a line's inside its record), also with a prefix before the numbers.
        [Fact]
        public void DictionaryAddsComputedPropertiesToPrefixedDocuments()
        {
            dynamic s = AccountingExport.Server(Dll, "Sale;",
                "<Dictionary><ДокументСсылка.РеализацияТоваровУслуг><Заметка Тип=\"Строка\">SELECT MAX(Note) FROM operations WHERE OperType = ? AND Acct = ?</Заметка>" +
                "<ТабличнаяЧасть><Партия Тип=\"Число\">SELECT SUM(Qtty) * 10 FROM operations WHERE GoodID = ? AND OperType = ? AND Acct = ?</Партия></ТабличнаяЧасть>" +
                "</ДокументСсылка.РеализацияТоваровУслуг></Dictionary>");
            s.UsePrefixes = true;
            s.Prefix = "P";
            AccountingExport.Run(s);
            XElement sale = AccountingExport.Of(AccountingExport.File1(), "ДокументСсылка.РеализацияТоваровУслуг").First(o => o.Element("Ссылка").Value.Contains("P02000001"));
            Assert.Equal(new[] { "n2" }, Values(sale, "Заметка"));
            Assert.Equal(new[] { "30", "40" }, sale.Descendants("Запись").SelectMany(r => Values(r, "Партия")));
        }

        [Fact]
        public void MissingRulesFileStopsTheServerAndIsLogged()
        {
            dynamic s = AccountingExport.Server(Dll, "Sale;");
            File.Delete(GlobalData.AppWorkingFolder + "Exchange/ExchangeRules8.2.xml");
            AccountingExport.Run(s);
            Assert.False((bool)s.Started);
            Assert.Contains("ExchangeRules8.2.xml", AccountingExport.Log());
        }
    }
}

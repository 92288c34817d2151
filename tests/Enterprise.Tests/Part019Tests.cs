using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace Enterprise.Tests
{
    // Part 019: the service objects' jobs on the stand-in register (see Alpha400 in Part013Tests.cs).
    public class Part019Tests
    {
        static string Temp(string name) => Path.Combine(Path.GetTempPath(), "p019" + Guid.NewGuid().ToString("N") + name);

        [Fact]
        public void OptionsAreReadWrittenSavedRestoredAndDumped()
        {
            dynamic a = Alpha400.Register("oa", "000000000011", "1.0.60"), b = Alpha400.Register("ob", "000000000012", "1.0.60");
            string saved = Temp(".soap"), dump = Temp(".bin"), bad = Temp(".soap");
            try
            {
                dynamic device = Alpha400.Open("oa");
                Alpha400.Run((object)device, () => device.ReadOptions());
                Assert.Equal("000400", (string)device.EcrOptions.CtoUser.Password);
                device.EcrOptions.SystemOptions.NalogsIncluded = true;
                device.EcrOptions.SystemOptions.AutorizeRefund = true;
                Alpha400.Run((object)device, () => device.WriteOptions());
                byte[] written = (byte[])a.Options;
                Assert.Equal(1, written[120] & 1);
                Assert.Equal(1, written[156] & 1);
                device.EcrOptions.Save(saved);
                device.DumpOptions(dump);
                Assert.Equal(written, File.ReadAllBytes(dump));

                dynamic other = Alpha400.Open("ob");
                Alpha400.Run((object)other, () => other.ReadOptions());
                File.WriteAllText(bad, "not options");
                Assert.Equal(new[] { "Ошибка." }, TestHost.Answer(DialogResult.OK, () => other.EcrOptions.Restore(bad, "000400")));
                Assert.False((bool)other.EcrOptions.SystemOptions.NalogsIncluded);
                other.EcrOptions.Restore(saved, "000400");
                Alpha400.Run((object)other, () => other.WriteOptions());
                Assert.Equal(written, (byte[])b.Options);
            }
            finally { a.Stop(); b.Stop(); File.Delete(saved); File.Delete(dump); File.Delete(bad); }
        }

        [Fact]
        public void GoodsTableIsReadEditedAndWrittenBack()
        {
            dynamic reg = Alpha400.Register("p", "000000000013", "1.0.43", Alpha400.Shop);
            try
            {
                dynamic device = Alpha400.Open("p");
                Alpha400.Run((object)device, () => device.ReadPLU());
                Assert.Equal(2, (int)device.EcrPLU.Count);
                dynamic milk = device.AllocatePLURecord();
                milk.BarCode = "4600000000031";
                milk.Name = "Milk";
                milk.Price = 1.2m;
                milk.Dept = 3;
                device.EcrPLU.Add(milk);
                device.EcrPLU.Remove(device.EcrPLU["4600000000024"]);
                device.EcrPLU["4600000000017"].Name = "Soap bar";
                dynamic again = device.AllocatePLURecord();
                again.BarCode = "4600000000031";
                Exception e = Assert.ThrowsAny<Exception>(() => { device.EcrPLU.Add(again); });
                Assert.StartsWith("Запись таблицы PLU с таким кодом уже существует", e.Message);
                Alpha400.Run((object)device, () => device.WritePLU());

                Assert.Equal(new[] { "4600000000017;Soap bar;2.50;1;0;1;0.00;0;-", "4600000000031;Milk;1.20;3;0;0;0.00;0;-" }, Alpha400.Goods((object)reg));
            }
            finally { reg.Stop(); }
        }

        [Fact]
        public void GoodsTableGoesToASpreadsheetAndComesBackFromIt()
        {
            dynamic reg = Alpha400.Register("x", "000000000014", "1.0.60", Alpha400.Shop);
            string sheet = Temp(".xls");
            try
            {
                dynamic device = Alpha400.Open("x");
                Alpha400.Run((object)device, () => device.ReadPLU());
                device.SavePLU(sheet);
                Assert.True(new FileInfo(sheet).Length > 0);
                device.EcrPLU.Remove(device.EcrPLU["4600000000024"]);
                Alpha400.Run((object)device, () => device.WritePLU());
                Assert.Single(Alpha400.Goods((object)reg));

                device.LoadPLU(sheet);
                Alpha400.Run((object)device, () => device.WritePLU());
                Assert.Equal(new[] { "4600000000017;Soap;2.50;1;0;1", "4600000000024;Tea;4.00;2;0;2" },
                    Alpha400.Goods((object)reg).Select(g => string.Join(";", g.Split(';').Take(6))).ToArray());
            }
            finally { reg.Stop(); File.Delete(sheet); }
        }

        [Fact]
        public void ZReportListsTheGoodsSoldAndClearsTheirTotals()
        {
            dynamic reg = Alpha400.Register("z", "000000000015", "1.0.60", Alpha400.Shop, Alpha400.Day);
            string report = Temp(".xls");
            try
            {
                Assert.Equal(new[] { "4600000000017;Soap;2.50;1;0;1;4.50;2;Z", "4600000000024;Tea;4.00;2;0;2;4.00;1;Z" }, Alpha400.Goods((object)reg));
                dynamic device = Alpha400.Open("z");
                Alpha400.Run((object)device, () => device.ReadPLU());
                device.ZReportPLU(report);
                Assert.True(new FileInfo(report).Length > 0);
                Assert.Equal(new[] { "4600000000017;Soap;2.50;1;0;1;0.00;0;-", "4600000000024;Tea;4.00;2;0;2;0.00;0;-" }, Alpha400.Goods((object)reg));
            }
            finally { reg.Stop(); File.Delete(report); }
        }

        [Fact]
        public void JournalIsReadExportedAndKeptInAStream()
        {
            dynamic reg = Alpha400.Register("j", "000000000016", "1.0.60", Alpha400.Shop, Alpha400.Day);
            string sheet = Temp(".xls");
            try
            {
                dynamic device = Alpha400.Open("j");
                Alpha400.Run((object)device, () => device.ReadPLU());
                Alpha400.Run((object)device, () => device.ReadJournal());
                Func<string> receipts = () => string.Join("|", ((IEnumerable<dynamic>)device.EcrJournal.Receipts)
                    .Select(r => r.Number + " " + r.Type + " " + ((decimal)r.Total).ToString(CultureInfo.InvariantCulture)));
                Assert.Equal("7 RECEIPT_TYPE_SELL 8.50|8 RECEIPT_TYPE_SELL (Reversal) 4.00|9 RECEIPT_TYPE_SELL -1.50|1 RECEIPT_TYPE_REPORT_Z 0.00", receipts());
                device.SaveJournal(sheet);
                Assert.True(new FileInfo(sheet).Length > 0);

                MemoryStream raw = new MemoryStream();
                device.EcrJournal.WriteTo(raw);
                device.Close();
                reg.Stop();
                raw.Position = 0;
                device.EcrJournal.ReadFrom(raw);
                Assert.Equal("7 RECEIPT_TYPE_SELL 8.50|8 RECEIPT_TYPE_SELL (Reversal) 4.00|9 RECEIPT_TYPE_SELL -1.50|1 RECEIPT_TYPE_REPORT_Z 0.00", receipts());
            }
            finally { reg.Stop(); File.Delete(sheet); }
        }
    }
}

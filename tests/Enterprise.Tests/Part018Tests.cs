using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using JalreTia;
using Xunit;

namespace Enterprise.Tests
{
    // Part 018: the offline link to the stand-in register (see Alpha400 in Part013Tests.cs), driven as the host does.
    public class Part018Tests
    {
        static int N(string sql) => Convert.ToInt32(GlobalData.WHPro.dbApp.ExecuteScalar(sql));

        static void Sql(string sql) => GlobalData.WHPro.dbApp.ExecuteNonQuery(sql);

        // A database with the goods, and the plug-in set as the settings grid would, its register's client known.
        static DeviceServer Plugin(string serial, StartTypes send, StartTypes get)
        {
            Assert.NotNull(Alpha400.Library);
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
            TestHost.NewDatabase();
            Sql("INSERT INTO goods (Code, BarCode1, BarCode2, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('101','4600000000017','','Soap','pcs',2.5,1,1)");
            Sql("INSERT INTO goods (Code, BarCode1, BarCode2, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('102','4600000000024','4600000000048','Tea','pcs',4,3,1)");
            Sql("INSERT INTO goods (Code, BarCode1, BarCode2, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('103','','','Salt','pcs',0.8,2,1)");
            Sql("INSERT INTO goods (Code, BarCode1, BarCode2, Name, Measure1, PriceOut2, TaxGroup, GroupID) VALUES ('X1','4600000000055','','Not a code','pcs',9,1,1)");
            GlobalData.WHPro.goods.Load(1, true);
            DeviceServer s = TestHost.Plugin("LanvarelAlphaECROffline.dll", "Lanvarel Alpha ECR Offline");
            s.ServerName = "p018-" + Guid.NewGuid().ToString("N");
            s.Interface = Interfaces.USB;
            s.GoodsGroupList = "Default";
            s.StartTypeSendData = send;
            s.StartTypeGetData = get;
            s.Clients = new List<Client> { new Client { ECRSerialNumber = serial, Partner = "Default", Object = "Default" } };
            return s;
        }

        static void Run(DeviceServer server)
        {
            server.StartWorking();
            DateTime end = DateTime.Now.AddSeconds(90);
            while (server.Started && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(10); }
            server.StopWorking();
        }

        [Fact]
        public void WarehouseGoodsArePushedToTheRegister()
        {
            dynamic reg = Alpha400.Register("s", "000000000021", "1.0.60", new[] { "4600000000024;Old tea;3.00;1;1", "4600000000093;Kept;1.00;1;1" });
            try
            {
                Run(Plugin("000000000021", StartTypes.WithServerStart, StartTypes.DoNotStart));
                Assert.Equal(new[]
                {
                    "0000000000001;Default;0.00;1;0;1", "0000000000103;Salt;0.80;1;0;2", "4600000000017;Soap;2.50;1;0;1", "4600000000024;Tea;4.00;1;0;4",
                    "4600000000048;Tea;4.00;1;0;4", "4600000000093;Kept;1.00;1;0;1",
                }, Alpha400.Goods((object)reg).Select(g => string.Join(";", g.Split(';').Take(6))).ToArray());
            }
            finally { reg.Stop(); }
        }

        [Fact]
        public void SaleAndRefundReceiptsBecomeDocumentsOnce()
        {
            dynamic reg = Alpha400.Register("g", "000000000022", "1.0.60", Alpha400.Shop, Alpha400.Day);
            try
            {
                DeviceServer server = Plugin("000000000022", StartTypes.DoNotStart, StartTypes.WithServerStart);
                Run(server);
                Run(server);
                Assert.Equal("2/7/1/8.5;34/8/3/4", string.Join(";", GlobalData.WHPro.dbApp
                    .ExecuteDataset("SELECT OperType, ReceiptID, ReceiptType, Total, ECRID FROM ecrreceipts ORDER BY ID", "r").Tables[0].Rows
                    .Cast<System.Data.DataRow>().Select(r => r[0] + "/" + r[1] + "/" + r[2] + "/" + r[3] + (r[4].ToString() == "000000000022" ? "" : "?"))));
                Assert.Equal(2, N("SELECT COUNT(*) FROM operations o JOIN goods g ON g.ID = o.GoodID WHERE OperType = 2 AND " +
                    "((g.Code = '101' AND Qtty = 2 AND PriceOut = 2.25 AND Discount = 10) OR (g.Code = '102' AND Qtty = 1 AND Discount = 0))"));
                Assert.Equal(1, N("SELECT COUNT(*) FROM operations o JOIN goods g ON g.ID = o.GoodID WHERE OperType = 34 AND g.Code = '102' AND Qtty = 1"));
            }
            finally { reg.Stop(); }
        }

        [Fact]
        public void NewRegisterGetsAClientAndAWrongPasswordStopsTheServer()
        {
            dynamic reg = Alpha400.Register("n", "000000000023", "1.0.60", Alpha400.Shop);
            try
            {
                DeviceServer server = Plugin("000000000099", StartTypes.DoNotStart, StartTypes.DoNotStart);
                server.ConfigServer();
                Assert.Equal("000000000023", string.Join(",", server.Clients.Select(c => c.ECRSerialNumber)));

                reg.Options[471] = (byte)'9';
                server.StartWorking();
                Assert.True(server.Started);
                server.ConfigServer();
                Assert.False(server.Started);
            }
            finally { reg.Stop(); }
        }
    }
}

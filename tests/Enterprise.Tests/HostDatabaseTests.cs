using System;
using System.Data;
using JalreTia;
using JalreTia.Operations;
using Xunit;

namespace Enterprise.Tests
{
    // The host's warehouse-database jobs: connect and cache nomenclatures, save documents, group-id lists.
    public class HostDatabaseTests
    {
        static WarehousePro WH { get { return GlobalData.WHPro; } }

        static void AddGoods()
        {
            WH.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceIn, PriceOut2, GroupID, Type) VALUES (?, ?, ?, ?, ?, ?, ?, ?)",
                "G2", "4800002", "Tea", "pcs", 1.0, 2.5, 1, 0);
            WH.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, BarCode1, Name, Measure1, PriceIn, PriceOut2, GroupID, Type) VALUES (?, ?, ?, ?, ?, ?, ?, ?)",
                "G3", "4800003", "Coffee", "pcs", 2.0, 4.0, 1, 0);
            WH.LoadNomenclatures(true);
        }

        static int Scalar(string sql, params object[] values)
        {
            return Convert.ToInt32(WH.dbApp.ExecuteScalar(sql, values));
        }

        [Fact]
        public void InitConnectsAndCachesNomenclatures()
        {
            TestHost.NewDatabase();
            Assert.NotNull(WH);
            Assert.Contains(GlobalData.WHPartners, p => p.Trim().Length > 0);
            Assert.Contains(GlobalData.WHObjects, o => o.Trim().Length > 0);
            Assert.Contains("Default", GlobalData.WHGroups);
        }

        [Theory]
        [InlineData("Sale", 2)]
        [InlineData("Order", 19)]
        [InlineData("Refund", 34)]
        [InlineData("Revision", 4)]
        [InlineData("Delivery", 1)]
        [InlineData("Transfer", 7)]
        [InlineData("Waste", 3)]
        [InlineData("WriteOff", 11)]
        [InlineData("SimpleProduction", 23)]
        public void DocumentsAreSavedWithTheNextNumber(string kind, int operType)
        {
            TestHost.NewDatabase();
            AddGoods();
            WarehouseProOperation op = null;
            for (int doc = 1; doc <= 2; doc++)
            {
                op = Create(kind);
                Assert.True(op.AddByID(2, 1));
                Assert.True(op.AddByCode("G3", 2));
                Assert.True(op.AddByBarcode("4800002", 3, 2.5));
                Assert.True(op.AddByCode("NO-SUCH-CODE", 4, 9));
                Assert.Equal(4, op.RowCount);
                if (kind == "Sale") Assert.True(op.Payment(Telbebex.Common.CommonModule.TPaymentType.Cash, 5));
                Assert.True(op.Save());
            }
            Assert.Equal(2, op.DocNumber);
            Assert.Equal(4, Scalar("SELECT COUNT(*) FROM operations WHERE OperType = ? AND Acct = 2", operType));
            // the unknown code falls back to good 1 with the price given
            Assert.Equal(9.0, Convert.ToDouble(WH.dbApp.ExecuteScalar("SELECT PriceOut FROM operations WHERE OperType = ? AND Acct = 2 AND GoodID = 1", operType)));
            if (kind == "Sale")
            {
                Assert.Equal(-8, Scalar("SELECT SUM(Qtty) FROM store WHERE GoodID = 2"));
                Assert.True(Scalar("SELECT COUNT(*) FROM payments WHERE OperType = 2 AND Acct = 2 AND Type = 1") > 0);
            }
        }

        static WarehouseProOperation Create(string kind)
        {
            WH.partners.Find(1);
            WH.objects.Find(1);
            Telbebex.Common.CommonModule.TPartner partner = WH.partners.Partner;
            Telbebex.Common.CommonModule.TObject obj = WH.objects.Object;
            switch (kind)
            {
                case "Sale": { SaleOperation op = new SaleOperation(WH); op.Init(partner, obj); return op; }
                case "Order": { OrderOperation op = new OrderOperation(WH); op.Init(partner, obj); return op; }
                case "Refund": { RefundOperation op = new RefundOperation(WH); op.Init(partner, obj); return op; }
                case "Revision": { RevisionOperation op = new RevisionOperation(WH); op.Init(partner, obj); return op; }
                case "Delivery": { DeliveryOperation op = new DeliveryOperation(WH); op.Init(partner, obj); return op; }
                case "Transfer":
                    {
                        WH.dbApp.ExecuteNonQuery("INSERT INTO objects (Code, Name, PriceGroup, GroupID) VALUES ('2', 'Store 2', 2, 1)");
                        WH.LoadNomenclatures(true);
                        WH.objects.Find(2);
                        TransferOperation op = new TransferOperation(WH);
                        op.Init(obj, WH.objects.Object);
                        return op;
                    }
                case "Waste": { WasteOperation op = new WasteOperation(WH); op.Init(partner, obj); return op; }
                case "WriteOff": { WriteOffOperation op = new WriteOffOperation(WH); op.Init(partner, obj); return op; }
                default:
                    {
                        // SimpleProductionOperation is internal to the host
                        Type t = typeof(WarehouseProOperation).Assembly.GetType("JalreTia.Operations.SimpleProductionOperation");
                        WarehouseProOperation op = (WarehouseProOperation)Activator.CreateInstance(t, WH);
                        t.GetMethod("Init").Invoke(op, new object[] { obj, obj });
                        return op;
                    }
            }
        }

        [Fact]
        public void GroupIdListsNameTheChosenGroups()
        {
            TestHost.NewDatabase();
            WH.dbApp.ExecuteNonQuery("INSERT INTO goodsgroups (ID, Name, Code) VALUES (5, 'Drinks', '002')");
            WH.dbApp.ExecuteNonQuery("INSERT INTO partnersgroups (ID, Code, Name) VALUES (7, '002', 'Shops')");
            WH.dbApp.ExecuteNonQuery("INSERT INTO partnersgroups (ID, Code, Name) VALUES (8, '002001', 'Small shops')");
            DeviceServer server = new DeviceServer();

            server.GoodsGroupList = "Drinks";
            Assert.Equal(",5,", server.GoodsGroupsIDList);
            server.GoodsGroupList = "";
            Assert.Equal(",-1,1,5,", server.GoodsGroupsIDList);
            server.GoodsGroupList = "Unknown";
            Assert.Equal(",0,", server.GoodsGroupsIDList);

            server.PartnersGroupsList = "Shops";
            Assert.Equal(",7,8,", server.PartnersGroupsIDList);
            server.PartnersGroupsList = "";
            Assert.Equal(",-1,1,7,8,", server.PartnersGroupsIDList);
            server.PartnersGroupsList = "Unknown";
            Assert.Equal(",0,", server.PartnersGroupsIDList);
        }
    }
}

using System.Data;
using JalreTia;

namespace WarehouseDataExchange
{
    partial class WhObject
    {
        internal partial class ExImStruct
        {
            /// <summary>
            /// Adds the goods of the loaded table whose code the database does not hold yet.
            /// </summary>
            private void LoadGoods()
            {
                foreach (DataRow goodRow in WhObject.DataTableLoad.Rows)
                {
                    if (GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM goods WHERE Code = ?", goodRow["CODE"].ToString()) != null)
                        continue;
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, Name, Name2, BarCode1, Measure1, Measure2, Ratio, PriceIn, PriceOut1, PriceOut2, TaxGroup, GroupID, IsVeryUsed, Deleted, Type, IsRecipe) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, -1, 0, 0, ?)",
                        goodRow["CODE"].ToString(), goodRow["NAME"].ToString(), goodRow["NAME2"].ToString(), goodRow["BARCODE1"].ToString(), goodRow["MEASURE1"].ToString(), goodRow["MEASURE2"].ToString(),
                        goodRow["RATIO"].ToString(), goodRow["PRICEIN"].ToString(), goodRow["PRICEOUT1"].ToString(), goodRow["PRICEOUT2"].ToString(),
                        GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM VATGroups WHERE VATValue = ?", goodRow["VAT_VALUE"].ToString()) ?? 1,
                        GlobalData.WHPro.dbApp.ExecuteScalar("SELECT ID FROM GoodsGroups WHERE Name = ?", goodRow["GROUP_NAME"].ToString()) ?? 1, goodRow["ISRECIPE"].ToString());
                }
            }
        }
    }
}

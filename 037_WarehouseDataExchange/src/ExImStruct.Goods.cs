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
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO goods (Code, Name, Name2, BarCode1, Measure1, Measure2, Ratio, PriceIn, PriceOut1, PriceOut2, TaxGroup, GroupID, IsVeryUsed, Deleted, Type, IsRecipe) VALUES (?, ?, ?, ?, ?, ?, 1, ?, ?, ?, 1, 1, -1, 0, 0, 0)",
                        goodRow["CODE"].ToString(), goodRow["NAME"].ToString(), goodRow["NAME2"].ToString(), goodRow["BARCODE1"].ToString(), goodRow["MEASURE1"].ToString(), goodRow["MEASURE2"].ToString(),
                        goodRow["PRICEIN"].ToString(), goodRow["PRICEOUT1"].ToString(), goodRow["PRICEOUT2"].ToString());
                }
            }
        }
    }
}

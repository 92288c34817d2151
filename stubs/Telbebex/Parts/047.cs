// Stand-in for the warehouse program's data library, addition for part 047: RecalculatePriceIn, which sets the
// purchase price of the products of a saved document from their recipes (a recipe: the good's TOperType.Fixing
// row and the TOperType.ProductionInput rows of that Acct). Unit cost = the components' quantity x goods.PriceIn,
// summed, / the recipe's quantity; it is written to the document's row and averaged into the object's store price.
using System;
using System.Data;
using Telbebex.Common.CommonModule;

namespace Telbebex.Operations
{
	using Configuration = Telbebex.Setup.Configuration;
	using Database = Telbebex.Data.Database;

	public partial class RecalculatePriceIn
	{
		private readonly Database db;

		public RecalculatePriceIn(Database db, Configuration config)
		{
			this.db = db;
		}

		public void Recalculate(TOperType type, int acct)
		{
			DataTable rows = db.ExecuteDataset("SELECT ID, GoodID, ObjectID, Qtty FROM operations WHERE OperType = ? AND Acct = ?",
				"operations", (int)type, acct).Tables[0];
			foreach (DataRow row in rows.Rows)
			{
				DataTable recipe = db.ExecuteDataset("SELECT Acct, Qtty FROM operations WHERE OperType = ? AND GoodID = ? ORDER BY Acct DESC LIMIT 1",
					"recipe", (int)TOperType.Fixing, row["GoodID"]).Tables[0];
				if (recipe.Rows.Count == 0 || Number(recipe.Rows[0]["Qtty"]) == 0) continue;
				double cost = Number(db.ExecuteScalar("SELECT SUM(o.Qtty * IFNULL(g.PriceIn, 0)) FROM operations o JOIN goods g ON g.ID = o.GoodID " +
					"WHERE o.OperType = ? AND o.Acct = ?", (int)TOperType.ProductionInput, recipe.Rows[0]["Acct"]));
				double price = Math.Round(cost / Number(recipe.Rows[0]["Qtty"]), 4);
				db.ExecuteNonQuery("UPDATE operations SET PriceIn = ? WHERE ID = ?", price, row["ID"]);

				DataTable store = db.ExecuteDataset("SELECT Qtty, Price FROM store WHERE ObjectID = ? AND GoodID = ?", "store", row["ObjectID"], row["GoodID"]).Tables[0];
				if (store.Rows.Count == 0) continue;
				double total = Number(store.Rows[0]["Qtty"]), made = Number(row["Qtty"]);
				double average = total > made ? (Number(store.Rows[0]["Price"]) * (total - made) + price * made) / total : price;
				db.ExecuteNonQuery("UPDATE store SET Price = ? WHERE ObjectID = ? AND GoodID = ?", Math.Round(average, 4), row["ObjectID"], row["GoodID"]);
			}
		}

		private static double Number(object value)
		{
			return value == null || value == DBNull.Value ? 0 : Convert.ToDouble(value);
		}
	}
}

// Stand-in for the warehouse program's data library, additions for part 020 (and 021, 022, 023, which call the
// same member): Currency.DefaultCurrency, the default currency of the warehouse database - the first currency of
// its Currencies table at exchange rate 1 - read from the database that the App.config read last names.
using System.Data;
using System.IO;
using Telbebex.Common;

namespace Telbebex.Nomenclatures
{
	using Configuration = Telbebex.Setup.Configuration;
	using Database = Telbebex.Data.Database;

	public partial struct CurrencyRecord
	{
		public int ID;
		public string Currency;
		public string Description;
		public double ExchangeRate;
	}

	public partial class Currency
	{
		public static CurrencyRecord DefaultCurrency
		{
			get
			{
				Configuration config = new Configuration(Path.Combine(Database.DefaultFolder ?? Directory.GetCurrentDirectory(), "App.config"));
				Database db = config.DatabaseType == TDBAccessType.Access
					? new Database(config.DatabasePath)
					: new Database(config.ServerName, config.UserName, config.UserPassword, config.DatabaseName, Database.DatabaseTypes.SQLServer);
				DataTable table = db.ExecuteDataset("SELECT ID, Currency, Description, ExchangeRate FROM Currencies WHERE IFNULL(Deleted, 0) = 0 ORDER BY CASE WHEN ExchangeRate = 1 THEN 0 ELSE 1 END, ID LIMIT 1", "Currencies").Tables[0];
				CurrencyRecord record = new CurrencyRecord { Currency = "", Description = "" };
				if (table.Rows.Count > 0)
				{
					DataRow row = table.Rows[0];
					record.ID = System.Convert.ToInt32(row["ID"]);
					record.Currency = row["Currency"].ToString();
					record.Description = row["Description"].ToString();
					record.ExchangeRate = row["ExchangeRate"] == System.DBNull.Value ? 1 : System.Convert.ToDouble(row["ExchangeRate"]);
				}
				return record;
			}
		}
	}
}

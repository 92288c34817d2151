// Stand-in for the warehouse program's data library: Telbebex.Setup.Configuration, the settings of
// the warehouse program - the connection read from its App.config, and the working settings read
// from the database's Configuration table by Load(Database).
//
// App.config (as MakeDatabase.exe writes it) holds appSettings:
//   DatabaseType   a TDBAccessType name (SQLServer by default)
//   ServerName, DatabaseName, UserName, UserPassword, ReplicationServerName, DatabasePath, OracleSID,
//   UseThreading, UseTransactions
// DatabaseName (or DatabasePath for a file database) names the SQLite file, see Database.cs.
using System;
using System.Globalization;
using System.IO;
using System.Xml;
using Telbebex.Common;

namespace Telbebex.Setup
{
	using Database = Telbebex.Data.Database;

	public partial class Configuration
	{
		public enum TNumericPrecision
		{
			np0DigitsAfterPoint = 0,
			np1DigitsAfterPoint = 1,
			np2DigitsAfterPoint = 2,
			np3DigitsAfterPoint = 3,
			np4DigitsAfterPoint = 4,
			np5DigitsAfterPoint = 5,
			np6DigitsAfterPoint = 6
		}

		public enum TWorkMethod
		{
			WithoutLots = 0,
			FIFO = 1,
			ByLots = 2
		}

		private int objectID;

		public Configuration()
		{
			DatabaseType = TDBAccessType.SQLServer;
			ServerName = "";
			DatabaseName = "";
			UserName = "";
			UserPassword = "";
			ReplicationServerName = "";
			DatabasePath = "";
			OracleSID = "";
			PriceFormat = TNumericPrecision.np2DigitsAfterPoint;
			QttyFormat = TNumericPrecision.np2DigitsAfterPoint;
			VATPrice = true;
			ActiveUserID = 1;
		}

		/// <summary>
		/// Reads the connection settings from the warehouse program's App.config.
		/// </summary>
		public Configuration(string appConfigPath) : this()
		{
			XmlDocument doc = new XmlDocument();
			doc.Load(appConfigPath);
			foreach (XmlElement add in doc.SelectNodes("/configuration/appSettings/add"))
			{
				string value = add.GetAttribute("value");
				switch (add.GetAttribute("key"))
				{
					case "DatabaseType":
						DatabaseType = (TDBAccessType)Enum.Parse(typeof(TDBAccessType), value, true);
						break;
					case "ServerName": ServerName = value; break;
					case "DatabaseName": DatabaseName = value; break;
					case "UserName": UserName = value; break;
					case "UserPassword": UserPassword = value; break;
					case "ReplicationServerName": ReplicationServerName = value; break;
					case "DatabasePath": DatabasePath = value; break;
					case "OracleSID": OracleSID = value; break;
					case "UseThreading": UseThreading = ToBool(value); break;
					case "UseTransactions": UseTransactions = ToBool(value); break;
				}
			}
			Database.DefaultFolder = Path.GetDirectoryName(Path.GetFullPath(appConfigPath));
		}

		#region Connection
		public TDBAccessType DatabaseType { get; set; }
		public string ServerName { get; set; }
		public string DatabaseName { get; set; }
		public string UserName { get; set; }
		public string UserPassword { get; set; }
		public string ReplicationServerName { get; set; }
		public string DatabasePath { get; set; }
		public string OracleSID { get; set; }
		public bool UseThreading { get; set; }
		public bool UseTransactions { get; set; }
		#endregion

		#region Working settings (Configuration table)
		public int ActiveUserID { get; set; }
		public bool VATPrice { get; set; }
		public bool VATRegistration { get; set; }
		public TNumericPrecision PriceFormat { get; set; }
		public TNumericPrecision QttyFormat { get; set; }
		public TWorkMethod WorkMethod { get; set; }
		public bool Lot { get; set; }
		public bool DocsByObjects { get; set; }

		/// <summary>
		/// Reads the Configuration table: rows with UserID 0 or NULL, then those of the active user.
		/// </summary>
		public void Load(Database db)
		{
			System.Data.DataTable table = db.ExecuteDataset(
				"SELECT [Key], [Value] FROM configuration WHERE UserID IS NULL OR UserID = 0 OR UserID = ? ORDER BY IFNULL(UserID, 0)",
				"configuration", ActiveUserID).Tables[0];
			foreach (System.Data.DataRow row in table.Rows)
			{
				string value = row["Value"] == DBNull.Value ? "" : row["Value"].ToString();
				switch (row["Key"] == DBNull.Value ? "" : row["Key"].ToString())
				{
					case "VATPrice": VATPrice = ToBool(value); break;
					case "VATRegistration": VATRegistration = ToBool(value); break;
					case "PriceFormat": PriceFormat = (TNumericPrecision)ToInt(value); break;
					case "QttyFormat": QttyFormat = (TNumericPrecision)ToInt(value); break;
					case "WorkMethod": WorkMethod = (TWorkMethod)ToInt(value); break;
					case "Lot": Lot = ToBool(value); break;
					case "DocsByObjects": DocsByObjects = ToBool(value); break;
				}
			}
		}

		/// <summary>
		/// Object the goods were last loaded for (0 when none).
		/// </summary>
		public int GetObjectID()
		{
			return objectID;
		}

		public bool SetObjectID(int id)
		{
			objectID = id;
			return true;
		}
		#endregion

		private static bool ToBool(string value)
		{
			value = (value ?? "").Trim();
			int n;
			if (int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out n)) return n != 0;
			return value.Equals("true", StringComparison.OrdinalIgnoreCase);
		}

		private static int ToInt(string value)
		{
			int n;
			int.TryParse((value ?? "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out n);
			return n;
		}
	}
}

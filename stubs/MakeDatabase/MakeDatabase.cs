// Stand-in for the warehouse program's database setup: makes a warehouse database as a SQLite file
// from schema.sql (beside this program) and registers it the way the host looks for it
// (001_JalreTia/src/WarehousePro.cs:121-169): registry HKLM\Software\Telbebex\Warehouse Pro, value
// "Install Path" = the folder, whose App.config names the database.
//
//   mono out/MakeDatabase.exe <folder> [name] [--type <TDBAccessType name>] [--no-register]
//
// makes <folder>/<name>.db (name "warehouse" by default; an existing file is replaced) and
// <folder>/App.config with DatabaseType (SQLServer by default) and DatabaseName = name.
using System;
using System.IO;
using System.Security;
using Microsoft.Win32;
using Mono.Data.Sqlite;

namespace MakeDatabase
{
	public static class WarehouseDatabase
	{
		public const string RegistryKey = @"Software\Telbebex\Warehouse Pro";

		/// <summary>
		/// Makes the SQLite file from the schema script (schema.sql beside this assembly unless given).
		/// </summary>
		public static void Create(string databaseFile, string schemaFile = null)
		{
			if (schemaFile == null)
				schemaFile = Path.Combine(Path.GetDirectoryName(typeof(WarehouseDatabase).Assembly.Location), "schema.sql");
			if (File.Exists(databaseFile))
				File.Delete(databaseFile);
			using (SqliteConnection connection = new SqliteConnection("Data Source=" + databaseFile + ";Version=3;Pooling=False"))
			{
				connection.Open();
				using (SqliteTransaction transaction = connection.BeginTransaction())
				using (SqliteCommand command = connection.CreateCommand())
				{
					command.Transaction = transaction;
					command.CommandText = File.ReadAllText(schemaFile);
					command.ExecuteNonQuery();
					transaction.Commit();
				}
			}
		}

		/// <summary>
		/// Writes the App.config that Telbebex.Setup.Configuration reads.
		/// </summary>
		public static void WriteAppConfig(string folder, string databaseName, string databaseType)
		{
			File.WriteAllText(Path.Combine(folder, "App.config"),
				"<?xml version=\"1.0\" encoding=\"utf-8\"?>\n" +
				"<configuration>\n" +
				"  <appSettings>\n" +
				"    <add key=\"DatabaseType\" value=\"" + SecurityElement.Escape(databaseType) + "\" />\n" +
				"    <add key=\"ServerName\" value=\"(local)\" />\n" +
				"    <add key=\"DatabaseName\" value=\"" + SecurityElement.Escape(databaseName) + "\" />\n" +
				"    <add key=\"DatabasePath\" value=\"" + SecurityElement.Escape(databaseName) + ".db\" />\n" +
				"    <add key=\"UserName\" value=\"sa\" />\n" +
				"    <add key=\"UserPassword\" value=\"\" />\n" +
				"    <add key=\"ReplicationServerName\" value=\"\" />\n" +
				"    <add key=\"OracleSID\" value=\"\" />\n" +
				"    <add key=\"UseThreading\" value=\"false\" />\n" +
				"    <add key=\"UseTransactions\" value=\"true\" />\n" +
				"  </appSettings>\n" +
				"</configuration>\n");
		}

		/// <summary>
		/// Points HKLM\Software\Telbebex\Warehouse Pro "Install Path" at the folder.
		/// </summary>
		public static void Register(string folder)
		{
			using (RegistryKey key = Registry.LocalMachine.CreateSubKey(RegistryKey))
				key.SetValue("Install Path", folder);
		}
	}

	internal static class Program
	{
		private static int Main(string[] args)
		{
			string folder = null;
			string name = "warehouse";
			string type = "SQLServer";
			bool register = true;
			for (int i = 0; i < args.Length; i++)
			{
				if (args[i] == "--type" && i + 1 < args.Length) type = args[++i];
				else if (args[i] == "--no-register") register = false;
				else if (folder == null) folder = args[i];
				else name = args[i];
			}
			if (folder == null)
			{
				Console.Error.WriteLine("usage: MakeDatabase.exe <folder> [name] [--type <TDBAccessType name>] [--no-register]");
				return 2;
			}
			try
			{
				folder = Path.GetFullPath(folder);
				Directory.CreateDirectory(folder);
				string file = Path.Combine(folder, name + ".db");
				WarehouseDatabase.Create(file);
				WarehouseDatabase.WriteAppConfig(folder, name, type);
				Console.WriteLine("Database: " + file);
				Console.WriteLine("Settings: " + Path.Combine(folder, "App.config"));
				if (register)
				{
					WarehouseDatabase.Register(folder);
					Console.WriteLine(@"Registered: HKLM\" + WarehouseDatabase.RegistryKey + " \"Install Path\" = " + folder);
				}
				return 0;
			}
			catch (Exception ex)
			{
				Console.Error.WriteLine(ex.Message);
				return 1;
			}
		}
	}
}

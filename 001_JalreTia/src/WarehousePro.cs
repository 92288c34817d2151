/*
 * Holds the database connections, configuration, active user, nomenclature collections and
 * document objects that operation classes share. Init first finds a configuration: an App.config
 * in the installation folder named in the registry, or else an application config file under the
 * user's application-data folder. It then fixes number and date formats on the current thread,
 * opens databases through LoadBase, loads configuration and users, logs in and constructs the
 * nomenclature objects. LoadNomenclatures fills those objects and can build the barcode lookup.
 * The price helpers choose the group that GetPriceOut reads, and the numbering helpers derive the
 * next document number from the operations table.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Telbebex.Common;
using Telbebex.Common.CommonModule;
using Telbebex.Data;
using Telbebex.Nomenclatures;
using Telbebex.Operations;
using Telbebex.Setup;
using JalreTia.Managers;

namespace JalreTia
{
	/// <summary>
	/// Клас обобщаващ обектите, които се използват от библиотеките за работа с База данни
	/// </summary>
	public class WarehousePro
	{
		/// <summary>
		/// Compared with the ProductID column of the system table in DatabaseValidation. A database
		/// with no row for this value is reported as a different product.
		/// </summary>
		private const short productID = 16;
		/// <summary>
		/// Конфигурация ня приложението
		/// </summary>
		public Configuration config;
		/// <summary>
		/// Използваната база данни
		/// </summary>
		public Database dbApp;
		/// <summary>
		/// Използваната база данни за репликация
		/// </summary>
		public Database dbRepl;
		/// <summary>
		/// Активен потребител
		/// </summary>
		public Telbebex.Common.CommonModule.TUser activeUser;
		/// <summary>
		/// Dictionary с баркодофете и индексите им в Goods.Nomenclature.Table
		/// </summary>
		public Dictionary<string, int> barcodesDictionary;

		/// <summary>
		/// Стоки
		/// </summary>
		public Goods goods;
		/// <summary>
		/// Контрагенти
		/// </summary>
		public Partners partners;
		/// <summary>
		/// Обекти
		/// </summary>
		public Objects objects;
		/// <summary>
		/// Потребители
		/// </summary>
		public Users users;
		/// <summary>
		/// Групи
		/// </summary>
		public Groups groups;
		/// <summary>
		/// ДДС групи
		/// </summary>
		public VATGroup vatgroups;
		/// <summary>
		/// Документ Поръчка
		/// </summary>
		public Order order;
		/// <summary>
		/// Документ Продажба
		/// </summary>
		public Sale sale;
		/// <summary>
		/// Документ Сторно
		/// </summary>
		public Refund refund;
		/// <summary>
		/// Документ към Контрагент
		/// </summary>
		public Delivery delivery;
		/// <summary>
		/// Документ Трансфер
		/// </summary>
		public Transfer transfer;
		/// <summary>
		/// Документ Изписване
		/// </summary>
		public WriteOff writeoff;
		/// <summary>
		/// Документ Брак
		/// </summary>
		public Waste waste;
		/// <summary>
		/// Документ Инвентаризация
		/// </summary>
		public Revision revision;
		/// <summary>
		/// Платежни документи
		/// </summary>
		public Payments payments;
		/// <summary>
		/// Документ Производство
		/// </summary>
		public ProductionStandard production;

		/// <summary>
		/// Expected value of the system table's Version column. Any other string, compared exactly,
		/// gives DifferentVersion.
		/// </summary>
		private string productVersion = "3.07";
		/// <summary>
		/// Holds the version read by DatabaseValidation, and stays empty until that method runs.
		/// </summary>
		private	string currentProductVersion = "";

		/// <summary>
		/// Метод осъществяващ конфигуриране на WarehousePro
		/// </summary>
		/// <returns>Резултат от свързването с БД</returns>
		public WhProInitResult Init()
		{
			// Order matters here. The configuration must exist before LoadBase, connections must
			// exist before config.Load(dbApp), and users are loaded before login. The nomenclature
			// objects are constructed only after a successful login. Any exception not caught
			// earlier is logged and returns Error.
			try
			{
				string Dir = "";
				Microsoft.Win32.RegistryKey regkey = null;
				// Looks in the 64-bit registry view first, then under Wow6432Node, where 32-bit
				// registrations appear on 64-bit Windows.
				regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Telbebex\Warehouse Pro");
				if (regkey == null)
					regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Telbebex\Warehouse Pro");
				// With no registry key, the database type is forced to SQLLocallyInstalled.
				// Server, database, user and password are read from the DbServer, DbDatabase,
				// DbUser and DbPassword app settings, and the password goes through
				// DecryptConfigurationValue. A missing key makes .Value throw, which is logged and
				// returns Error.
				if (regkey == null)
				{
					//Пробваме и IncoPOS
					string subFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + @"\Vladster\IncoPOS\";
					string configFileDir = Path.Combine(subFolder, "IncoPOS.exe.config");
					if (System.IO.File.Exists(configFileDir))
					{
						config = new Configuration();
						config.DatabaseType = TDBAccessType.SQLLocallyInstalled;
						System.Configuration.ExeConfigurationFileMap map = new System.Configuration.ExeConfigurationFileMap();
						map.ExeConfigFilename = configFileDir;
						try
						{
							System.Configuration.Configuration configuration = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(map, System.Configuration.ConfigurationUserLevel.None);
							System.Configuration.AppSettingsSection AppSection;
							AppSection = configuration.AppSettings;
							string server = AppSection.Settings["DbServer"].Value;
							string database = AppSection.Settings["DbDatabase"].Value;
							string user = AppSection.Settings["DbUser"].Value;
							string password = AppSection.Settings["DbPassword"].Value;
							password = Encryption.DecryptConfigurationValue(password);
							config.DatabaseName = database;
							config.ServerName = server;
							config.UserPassword = password;
							config.UserName = user;
						}
						catch (Exception err)
						{
							Logger.RegisterMessage(this, err.Message);
							return WhProInitResult.Error;
						}
					}
					else
					{
						Logger.RegisterMessage(this, "No Config File!");
						return WhProInitResult.Error;
					}
				}
				else
				{
					try
					{
						// The install path falls back to C:\ when the value is absent. If reading
						// it or loading App.config throws, the catch below uses the same fallback
						// file as the no-key branch.
						Dir = regkey.GetValue("Install Path", "C:\\").ToString();
						config = new Configuration(Path.Combine(Dir, "App.config"));
					}
					catch (Exception)
					{
						//Пробваме и IncoPOS
						string subFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + @"\Vladster\IncoPOS\";
						// Repeats the no-key branch step for step, so a change to how settings are
						// read has to be made in both places.
						string configFileDir = Path.Combine(subFolder, "IncoPOS.exe.config");
						if (System.IO.File.Exists(configFileDir))
						{
							config = new Configuration();
							config.DatabaseType = TDBAccessType.SQLLocallyInstalled;
							System.Configuration.ExeConfigurationFileMap map = new System.Configuration.ExeConfigurationFileMap();
							map.ExeConfigFilename = configFileDir;
							try
							{
								System.Configuration.Configuration configuration = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(map, System.Configuration.ConfigurationUserLevel.None);
								System.Configuration.AppSettingsSection AppSection;
								AppSection = configuration.AppSettings;
								string server = AppSection.Settings["DbServer"].Value;
								string database = AppSection.Settings["DbDatabase"].Value;
								string user = AppSection.Settings["DbUser"].Value;
								string password = AppSection.Settings["DbPassword"].Value;
								password = Encryption.DecryptConfigurationValue(password);
								config.DatabaseName = database;
								config.ServerName = server;
								config.UserPassword = password;
								config.UserName = user;
							}
							catch (Exception err)
							{
								Logger.RegisterMessage(this, err.Message);
								return WhProInitResult.Error;
							}
						}
						else
						{
							Logger.RegisterMessage(this, "No Config File!");
							return WhProInitResult.Error;
						}
					}
				}

				// Makes number formatting use a dot and a minus sign, dates use day.month.year
				// with dots, and times use 24-hour HH:mm:ss for both short and long patterns. For
				// example, 1234.5 formats as "1234.5". This applies only to the calling thread.
				var ci = new CultureInfo("en-US");
				ci.NumberFormat.NumberDecimalSeparator = ".";
				ci.NumberFormat.CurrencyDecimalSeparator = ".";
				ci.NumberFormat.NegativeSign = "-";
				ci.DateTimeFormat.DateSeparator = ".";
				ci.DateTimeFormat.ShortDatePattern = "dd.MM.yyyy";
				ci.DateTimeFormat.LongDatePattern = "dd.MM.yyyy";
				ci.DateTimeFormat.TimeSeparator = ":";
				ci.DateTimeFormat.ShortTimePattern = "HH:mm:ss";
				ci.DateTimeFormat.LongTimePattern = "HH:mm:ss";
				Thread.CurrentThread.CurrentCulture = ci;

				// A failed connection stops Init before config.Load, so the configuration is read
				// from the database only once dbApp is reachable.
				if (!LoadBase()) return WhProInitResult.Error;

				config.Load(dbApp);

				users = new Users(dbApp, dbApp, ref config);
				users.Load(false, false);
				// UserLogin activates user ID 1 and returns true, so Init goes on to build the
				// nomenclature objects.
				if (!UserLogin()) return WhProInitResult.LoginFailed;

				// These objects are only constructed here; LoadNomenclatures must run before their
				// data is used. Groups is given the table names goodsgroups and goods.
				goods = new Goods(dbApp, dbApp, ref config);
				partners = new Partners(dbApp, dbApp, ref config);
				objects = new Objects(dbApp, dbApp, ref config);
				groups = new Groups(dbApp, dbApp, "goodsgroups", "goods");
				vatgroups = new VATGroup(dbApp, dbApp, ref config);

				return WhProInitResult.Normal;
			}
			catch (Exception err)
			{
				Logger.RegisterMessage(this, err);
				return WhProInitResult.Error;
			}
		}

		/// <summary>
		/// Loads goods through LoadGoods, then partners, objects, groups and VAT groups, in that
		/// order. LoadGoods catches its own exceptions, so a failed goods load does not make this
		/// method return false. Another failure returns false, and whatever loaded before it stays
		/// loaded.
		/// </summary>
		public bool LoadNomenclatures(bool createDictionary)
		{
			int objID;
			try
			{
				objID = config.GetObjectID();
				if (objID == 0) objID = 1;

				LoadGoods();
				partners.Load();
				objects.Load();
				groups.Load();
				vatgroups.Load();
				if (createDictionary)
					CreateBarcodeDictionary();

				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Създава речник с 1D и 2D баркодове и съответстващите им ID-та
		/// </summary>
		public void CreateBarcodeDictionary()
		{
			// Maps every non-blank Barcode1-3 and Catalog1-3 value to its good's ID, rebuilding
			// the dictionary from scratch on each call. The first occurrence wins. If row ID 5 has
			// Barcode1 "123" and row ID 9 has Catalog2 "123", the key "123" maps to 5. Keys are
			// stored untrimmed and compared case-sensitively, and the string casts expect non-null
			// column values.
			barcodesDictionary = new Dictionary<string, int>(1000);
			DataTable tab = goods.NomenclatureDataSet.Tables["goods"];
			int id;
			string key;
			foreach (DataRow row in goods.NomenclatureDataSet.Tables["goods"].Rows)
			{
				id = (int)row["ID"];

				key = (string)row["Barcode1"];
				if (key.Trim() != "" && !barcodesDictionary.ContainsKey(key))
					barcodesDictionary.Add(key, id);

				key = (string)row["Barcode2"];
				if (key.Trim() != "" && !barcodesDictionary.ContainsKey(key))
					barcodesDictionary.Add(key, id);

				key = (string)row["Barcode3"];
				if (key.Trim() != "" && !barcodesDictionary.ContainsKey(key))
					barcodesDictionary.Add(key, id);

				key = (string)row["Catalog1"];
				if (key.Trim() != "" && !barcodesDictionary.ContainsKey(key))
					barcodesDictionary.Add(key, id);

				key = (string)row["Catalog2"];
				if (key.Trim() != "" && !barcodesDictionary.ContainsKey(key))
					barcodesDictionary.Add(key, id);

				key = (string)row["Catalog3"];
				if (key.Trim() != "" && !barcodesDictionary.ContainsKey(key))
					barcodesDictionary.Add(key, id);
			}
		}

		/// <summary>
		/// Зарежда стоките във временна таблица за работа
		/// </summary>
		public bool LoadGoods()
		{
			int objID;
			try
			{
				// An object ID of 0 in the configuration is stored back as 1. goods.Load is then
				// called with object 1 whatever ID the configuration held.
				objID = config.GetObjectID();
				if (objID == 0) objID = 1;
				bool r = config.SetObjectID(objID);
				goods.Load(1, true);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Зареждане на стоките за обект
		/// </summary>
		/// <param name="objectID">ID на обекта</param>
		/// <returns>True ако са заредени</returns>
		public bool LoadGoods(int objectID)
		{
			try
			{
				// Object 0 is treated as 1, and the configuration's object ID is set before goods
				// are loaded. Any exception gives false.
				if (objectID == 0) objectID = 1;
				bool r = config.SetObjectID(objectID);
				goods.Load(objectID, true);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Автоматична смяна на потребител
		/// </summary>
		/// <returns>Резултата от смяната</returns>
		public bool UserLogin()
		{
			// Always activates user ID 1 and mirrors that ID into the configuration.
			activeUser.ID = 1;
			config.ActiveUserID = activeUser.ID;
			return true;
		}

		/// <summary>
		/// Смяна на текущия потребител и зареждане на стоките за него
		/// </summary>
		public bool ChangeUser()
		{
			TUser prevUser;
			// If the goods reload fails, a message box is shown and activeUser and
			// config.ActiveUserID are set back to the user captured here.
			prevUser = activeUser;

			if (LoadGoods())
				return true;
			else
			{
				MessageBox.Show("Грешка при зареждането на стоките за избрания потребител!", "Смяна на потребителя",
						MessageBoxButtons.OK, MessageBoxIcon.Hand);
				activeUser = prevUser;
				config.ActiveUserID = activeUser.ID;
				return false;
			}
		}

		public bool ChangeUser(int userID)
		{
			// Switches only when Find reports a unique match. Otherwise the active user is
			// unchanged and false is returned. Goods are not reloaded here.
			if (users.Find(userID) == INomenclature.SearchResultsType.UniqueCode)
			{
				activeUser = users.User;
				config.ActiveUserID = activeUser.ID;
				return true;
			}
			else
				return false;
		}

		/// <summary>
		/// Зареждане на базата от данни.
		/// Поддържа три типа бази данни - Access, SQL server и Oracle
		/// Типа на базата се определя на основата на Telbebex.Setup.Configuration.DatabaseType
		/// </summary>
		/// <returns>True ако базата данни е зареден успешно или false ако се е възникнала некаква грешка</returns>
		private bool LoadBase()
		{
			try
			{
				// A replication server equal to the main server is blanked, so the branches below
				// reuse the main connection as dbRepl.
				if (config.ServerName == config.ReplicationServerName)
				{
					config.ReplicationServerName = string.Empty;
				}

				switch (config.DatabaseType)
				{
					// Access uses one file path, and dbRepl is the same object as dbApp.
					case TDBAccessType.Access:
						{
							dbApp = new Database(config.DatabasePath);

							dbRepl = dbApp;
						} break;
					case TDBAccessType.SQLServer:
					case TDBAccessType.SQLNetwAuthentif:
						{
							dbApp = new Database(config.ServerName, config.UserName, config.UserPassword,
														config.DatabaseName, Database.DatabaseTypes.SQLServer);

							// A separate replication connection, with the same credentials and
							// database name, is opened only when a non-blank replication server
							// name is configured.
							if (config.ReplicationServerName.Trim() == string.Empty)
								dbRepl = dbApp;
							else
								dbRepl = new Database(config.ReplicationServerName, config.UserName, config.UserPassword,
														config.DatabaseName, Database.DatabaseTypes.SQLServer);
						} break;
					case TDBAccessType.SQLLocallyInstalled:
						{
							dbApp = new Database(config.ServerName, config.UserName, config.UserPassword,
														config.DatabaseName, Database.DatabaseTypes.SQLLocallyInstalled);

							if (config.ReplicationServerName.Trim() == string.Empty)
								dbRepl = dbApp;
							else
								dbRepl = new Database(config.ReplicationServerName, config.UserName, config.UserPassword,
														config.DatabaseName, Database.DatabaseTypes.SQLLocallyInstalled);
						} break;
					case TDBAccessType.Oracle:
						{
							// For Oracle, a non-empty database name that differs from the user
							// name replaces the user name before connecting.
							if (config.UserName != config.DatabaseName && config.DatabaseName != string.Empty)
								config.UserName = config.DatabaseName;

							dbApp = new Database(config.ServerName, config.UserName, config.UserPassword,
								config.DatabaseName, Database.DatabaseTypes.Oracle, config.OracleSID);

							if (config.ReplicationServerName.Trim() == string.Empty)
								dbRepl = dbApp;
							else
								dbRepl = new Database(config.ReplicationServerName, config.UserName, config.UserPassword,
								config.DatabaseName, Database.DatabaseTypes.Oracle, config.OracleSID);
						} break;
				}

				// The main connection is tested first. Replication is tested only for non-Access
				// types that have a replication server set, and either failure returns false.
				// Threading and transaction flags are applied to dbApp only after the tests pass.
				bool code = dbApp.TestConnection();
				if (code)
				{
					if (config.DatabaseType != TDBAccessType.Access && config.ReplicationServerName.Trim() != string.Empty)
					{
						code = dbRepl.TestConnection();
					}
				}

				if (!code) return false;
				dbApp.UseThreading = config.UseThreading;
				dbApp.UseTransactions = config.UseTransactions;

				string databaseAsString;
				switch (config.DatabaseType)
				{
					case TDBAccessType.Access:
						databaseAsString = config.DatabasePath;
						break;
					default:
						databaseAsString = config.DatabaseName;
						break;
				}

				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}

		/// <summary>
		/// Проверка за верността на базата от данни
		/// </summary>
		/// <returns>True ако базата данни е вярна или false ако не</returns>
		private ValidateDB DatabaseValidation()
		{
			string sqlCommand;
			try
			{
				// First checks that a system row exists for productID: a count of "0" means
				// DifferentProduct. It then compares the Version value with productVersion. Any
				// exception, including a null scalar, gives Unknown.
				sqlCommand = "SELECT COUNT(ProductID) FROM [system] WHERE ProductID=" + productID;
				if (dbApp.ExecuteScalar(sqlCommand).ToString() == "0")
					return ValidateDB.DifferentProduct;

				currentProductVersion = dbApp.ExecuteScalar("SELECT Version FROM [system]").ToString();
				if (currentProductVersion != productVersion)
					return ValidateDB.DifferentVersion;
			}
			catch
			{
				return ValidateDB.Unknown;
			}

			return ValidateDB.Correct;
		}

		public void SetDisplayPriceOut(ref TObject obj)
		{
			// Uses the object's price group directly, ignoring any partner.
			goods.DisplayPriceOut = obj.PriceGroup;
		}

		public void SetDisplayPriceOut(ref TPartner partner, ref TObject obj)
		{
			// The partner's group wins unless it is Pg2 and the object's is not. For example,
			// partner Pg3 with object Pg5 gives Pg3, and partner Pg2 with object Pg5 gives Pg5.
			GoodPriceGroup priceGroup = partner.PriceGroup;

			if (partner.PriceGroup == GoodPriceGroup.Pg2 && obj.PriceGroup != GoodPriceGroup.Pg2)
			{
				priceGroup = obj.PriceGroup;
			}
			goods.DisplayPriceOut = priceGroup;
		}

		public void SetDisplayPriceOut()
		{
			// Reads the current partner and object from GlobalData.WHPro and sets the group on
			// that global instance, not necessarily on this one.
			TObject currentObject = GlobalData.WHPro.objects.Object;
			TPartner currentPartner = GlobalData.WHPro.partners.Partner;

			GlobalData.WHPro.SetDisplayPriceOut(ref currentPartner, ref currentObject);
		}

		public double GetPriceOut(TGood currentItem)
		{
			// Maps the display group to the matching PriceOut field, so Pg4 returns PriceOut4. Any
			// value not listed falls back to PriceOut2.
			switch (goods.DisplayPriceOut)
			{
				case GoodPriceGroup.Pg2:
					return currentItem.PriceOut2;
				case GoodPriceGroup.Pg1:
					return currentItem.PriceOut1;
				case GoodPriceGroup.Pg3:
					return currentItem.PriceOut3;
				case GoodPriceGroup.Pg4:
					return currentItem.PriceOut4;
				case GoodPriceGroup.Pg5:
					return currentItem.PriceOut5;
				case GoodPriceGroup.Pg6:
					return currentItem.PriceOut6;
				case GoodPriceGroup.Pg7:
					return currentItem.PriceOut7;
				case GoodPriceGroup.Pg8:
					return currentItem.PriceOut8;
				case GoodPriceGroup.Pg9:
					return currentItem.PriceOut9;
				case GoodPriceGroup.Pg10:
					return currentItem.PriceOut10;
				default:
					return currentItem.PriceOut2;
			}
		}

		public bool CheckUserRights(OperationTypes operationType)
		{
			string strControlName;

			// Only Sale, Delivery and Transfer map to a menu control name; every other operation
			// type returns false without querying.
			switch (operationType)
			{
				case OperationTypes.Sale:
					strControlName = "mnuOperSales";
					break;
				case OperationTypes.Delivery:
					strControlName = "mnuOperDeliveries";
					break;
				case OperationTypes.Transfer:
					strControlName = "mnuOperTransfer";
					break;
				default:
					return false;
			}

			// Looks for a userssecurity row for the active user naming either the operation's
			// control or mnuOperations.
			string sqlCommand = string.Format(
				"SELECT ID FROM userssecurity WHERE UserID={0} AND ControlName IN ('{1}','mnuOperations')",
				activeUser.ID, strControlName);

			object result = null;
			try
			{
				result = dbApp.ExecuteScalar(sqlCommand);
			}
			catch
			{
				// Твърде голям риск, но при дълги стартове, когато все още userssecurity не съществува
				// в базата данни, се хвърля изключението. Но тъй като никога не е имало, не мога да проверя за конкретна грешка
			}
			// Returns true exactly when result is still null, which happens when no such row
			// exists or the query threw.
			return result == null;
		}

		public int GetSupposedNextAcct(MIOperation operationType)
		{
			int freeStartNumber = 1000000;

			// Takes the highest existing number for the operation type plus one, limited to the
			// current object when DocsByObjects is set. The int cast needs a non-null result, so
			// at least one matching operation must exist.
			string sqlCommand = "SELECT MAX(Acct) + 1 FROM operations WHERE OperType = " + ((int)operationType).ToString();
			if (config.DocsByObjects)
				sqlCommand += " AND ObjectID = " + objects.Object.ID;

			int result = (int)dbApp.ExecuteScalar(sqlCommand);

			// With per-object numbering, a result under 1,000,000 moves to a free million block.
			// For example, MAX 57 gives 58. If 1,000,000-1,999,999 is unused, the result becomes
			// 1,000,001, and that number with a literal prefix is inserted into nextacct, ignoring
			// errors. With no free block the result stays 58.
			if (config.DocsByObjects && result < freeStartNumber)
			{
				int newNumber = GetFreeStartNumber(operationType);
				if (newNumber != 0)
				{
					result = newNumber;
					try
					{
						dbApp.ExecuteNonQuery("INSERT INTO nextacct (NextAcct) VALUES ('OR" + result + "')");
					}
					catch (Exception)
					{
					}
				}
			}

			return result;
		}

		private int GetFreeStartNumber(MIOperation operationType)
		{
			int freeStartNumber = 1000000;

			// Tries the block starts 1,000,000 through 9,000,000 in order and returns the first
			// unused start plus one. It returns 0 when all nine blocks hold numbers.
			for (int i = 1; i < 10; i++)
			{
				if (!IsNumberUsed(i * freeStartNumber, operationType))
					return i * freeStartNumber + 1;
			}

			return 0;
		}

		public bool IsNumberUsed(int number, MIOperation operationType)
		{
			// Counts operations of the type with Acct in the inclusive range from number to number
			// + 999,999, across all objects. For example, 2,000,000 checks 2,000,000-2,999,999.
			DataSet ds = dbApp.ExecuteDataset("SELECT ID FROM operations WHERE OperType = " + ((int)operationType).ToString() +
				" AND Acct BETWEEN " + number.ToString() + " AND " + (number + 999999).ToString(), "operations");

			return ds.Tables[0].Rows.Count > 0;
		}
	}
}

// Stand-in for the warehouse program's data library: the namespace Telbebex.Nomenclatures (the
// lists of goods, partners, objects, users, goods groups and VAT groups). Each reads and writes its
// table of the warehouse database: Find loads one record into Good/Partner/Object/User/VATGroup,
// Add/Edit write that record back, Load fills NomenclatureDataSet.
using System;
using System.Data;
using Telbebex.Common.CommonModule;

namespace Telbebex.Nomenclatures
{
	using Configuration = Telbebex.Setup.Configuration;
	using Database = Telbebex.Data.Database;

	public static partial class INomenclature
	{
		/// <summary>
		/// Result of a Find. The spellings differ between the parts; all "found" spellings share a value.
		/// </summary>
		public enum SearchResultsType
		{
			NotFound = 0, srtEmpty = 0, successNotFound = 0,
			Found = 1, FOUND = 1, FoundByID = 1, ItemFound = 1, OK = 1, SUCCESS = 1, Success = 1,
			UniqueCode = 1, srFound = 1, stFound = 1
		}
	}

	/// <summary>
	/// What the nomenclatures share: the database, the settings and the loaded list.
	/// </summary>
	public abstract partial class Nomenclature
	{
		protected readonly Database db;
		protected readonly Configuration config;

		protected Nomenclature(Database db, Configuration config)
		{
			this.db = db;
			this.config = config;
			NomenclatureDataSet = new DataSet();
		}

		public DataSet NomenclatureDataSet { get; protected set; }

		protected DataRow FirstRow(string sql, params object[] parameters)
		{
			DataTable table = db.ExecuteDataset(sql, "row", parameters).Tables[0];
			return table.Rows.Count > 0 ? table.Rows[0] : null;
		}

		protected int Insert(string sql, params object[] parameters)
		{
			db.ExecuteNonQuery(sql, parameters);
			return Convert.ToInt32(db.ExecuteScalar("SELECT last_insert_rowid()"));
		}

		protected static string Str(DataRow row, string column)
		{
			return row[column] == DBNull.Value ? "" : row[column].ToString();
		}

		protected static int Int(DataRow row, string column)
		{
			return row[column] == DBNull.Value ? 0 : Convert.ToInt32(row[column]);
		}

		protected static double Dbl(DataRow row, string column)
		{
			return row[column] == DBNull.Value ? 0 : Convert.ToDouble(row[column]);
		}

		protected static INomenclature.SearchResultsType Result(DataRow row)
		{
			return row == null ? INomenclature.SearchResultsType.NotFound : INomenclature.SearchResultsType.Found;
		}
	}

	public partial class Goods : Nomenclature
	{
		private const string columns = "ID, IFNULL(Code,'') AS Code, IFNULL(BarCode1,'') AS BarCode1, IFNULL(BarCode2,'') AS BarCode2, " +
			"IFNULL(BarCode3,'') AS BarCode3, IFNULL(Catalog1,'') AS Catalog1, IFNULL(Catalog2,'') AS Catalog2, IFNULL(Catalog3,'') AS Catalog3, " +
			"IFNULL(Name,'') AS Name, IFNULL(Name2,'') AS Name2, IFNULL(Measure1,'') AS Measure1, IFNULL(Measure2,'') AS Measure2, " +
			"IFNULL(Ratio,1) AS Ratio, IFNULL(PriceIn,0) AS PriceIn, IFNULL(PriceOut1,0) AS PriceOut1, IFNULL(PriceOut2,0) AS PriceOut2, " +
			"IFNULL(PriceOut3,0) AS PriceOut3, IFNULL(PriceOut4,0) AS PriceOut4, IFNULL(PriceOut5,0) AS PriceOut5, IFNULL(PriceOut6,0) AS PriceOut6, " +
			"IFNULL(PriceOut7,0) AS PriceOut7, IFNULL(PriceOut8,0) AS PriceOut8, IFNULL(PriceOut9,0) AS PriceOut9, IFNULL(PriceOut10,0) AS PriceOut10, " +
			"IFNULL(MinQtty,0) AS MinQtty, IFNULL(NormalQtty,0) AS NormalQtty, IFNULL(Description,'') AS Description, IFNULL(Type,0) AS Type, " +
			"IFNULL(IsRecipe,0) AS IsRecipe, IFNULL(TaxGroup,1) AS TaxGroup, IFNULL(IsVeryUsed,0) AS IsVeryUsed, IFNULL(GroupID,1) AS GroupID, " +
			"IFNULL(Deleted,0) AS Deleted, IFNULL((SELECT VATValue FROM vatgroups WHERE vatgroups.ID = goods.TaxGroup),0) AS VATValue, " +
			"IFNULL((SELECT SUM(Qtty) FROM store WHERE store.GoodID = goods.ID AND store.ObjectID = ?),0) AS Qtty";

		private int objectID = 1;
		private TGood good;

		public Goods(Database db, Database dbRepl, ref Configuration config) : base(db, config)
		{
			DisplayPriceOut = GoodPriceGroup.Pg2;
		}

		/// <summary>
		/// Price group whose PriceOut the callers show; also the group of TGood.PriceOut.
		/// </summary>
		public GoodPriceGroup DisplayPriceOut { get; set; }

		public TGood Good
		{
			get { return good; }
			set { good = value; }
		}

		public void Load(long objectId)
		{
			Load((int)objectId, true);
		}

		/// <summary>
		/// Fills NomenclatureDataSet table "goods" (strings never null) with the quantities in store of the object.
		/// </summary>
		public void Load(int objectId, bool all)
		{
			objectID = objectId == 0 ? 1 : objectId;
			NomenclatureDataSet = db.ExecuteDataset("SELECT " + columns + " FROM goods WHERE IFNULL(Deleted,0) = 0 ORDER BY ID", "goods", objectID);
		}

		public INomenclature.SearchResultsType Find(int id)
		{
			return Read(FirstRow("SELECT " + columns + " FROM goods WHERE ID = ?", objectID, id));
		}

		public INomenclature.SearchResultsType Find(long id)
		{
			return Find((int)id);
		}

		/// <summary>
		/// Finds by code.
		/// </summary>
		public INomenclature.SearchResultsType Find(string code)
		{
			return Read(FirstRow("SELECT " + columns + " FROM goods WHERE Code = ? AND IFNULL(Deleted,0) = 0 ORDER BY ID", objectID, code));
		}

		public bool FindByBarcode(string barcode)
		{
			if (string.IsNullOrEmpty(barcode) || barcode.Trim() == "") return false;
			return Read(FirstRow("SELECT " + columns + " FROM goods WHERE (BarCode1 = ? OR BarCode2 = ? OR BarCode3 = ?) AND IFNULL(Deleted,0) = 0 ORDER BY ID",
				objectID, barcode, barcode, barcode)) == INomenclature.SearchResultsType.Found;
		}

		private INomenclature.SearchResultsType Read(DataRow row)
		{
			if (row == null) return INomenclature.SearchResultsType.NotFound;
			TGood g = new TGood();
			g.ID = Int(row, "ID");
			g.Code = Str(row, "Code");
			g.BarCode1 = Str(row, "BarCode1");
			g.BarCode2 = Str(row, "BarCode2");
			g.BarCode3 = Str(row, "BarCode3");
			g.Catalog1 = Str(row, "Catalog1");
			g.Catalog2 = Str(row, "Catalog2");
			g.Catalog3 = Str(row, "Catalog3");
			g.Name = Str(row, "Name");
			g.Name2 = Str(row, "Name2");
			g.Measure1 = Str(row, "Measure1");
			g.Measure2 = Str(row, "Measure2");
			g.Ratio = Dbl(row, "Ratio");
			g.PriceIn = Dbl(row, "PriceIn");
			g.PriceOut1 = Dbl(row, "PriceOut1");
			g.PriceOut2 = Dbl(row, "PriceOut2");
			g.PriceOut3 = Dbl(row, "PriceOut3");
			g.PriceOut4 = Dbl(row, "PriceOut4");
			g.PriceOut5 = Dbl(row, "PriceOut5");
			g.PriceOut6 = Dbl(row, "PriceOut6");
			g.PriceOut7 = Dbl(row, "PriceOut7");
			g.PriceOut8 = Dbl(row, "PriceOut8");
			g.PriceOut9 = Dbl(row, "PriceOut9");
			g.PriceOut10 = Dbl(row, "PriceOut10");
			g.MinQtty = Dbl(row, "MinQtty");
			g.NormalQtty = Dbl(row, "NormalQtty");
			g.Description = Str(row, "Description");
			g.Type = (GoodType)Int(row, "Type");
			g.IsRecipe = Int(row, "IsRecipe") != 0;
			g.VATGroupID = Int(row, "TaxGroup");
			g.VATValue = Dbl(row, "VATValue") / 100;
			g.IsVeryUsed = Int(row, "IsVeryUsed") != 0;
			g.GroupID = Int(row, "GroupID");
			g.Deleted = Int(row, "Deleted");
			g.Qtty = Dbl(row, "Qtty");
			g.PriceOut = Dbl(row, "PriceOut" + (int)DisplayPriceOut);
			good = g;
			return INomenclature.SearchResultsType.Found;
		}

		private object[] Values()
		{
			TGood g = good;
			return new object[] { g.Code ?? "", g.BarCode1 ?? "", g.BarCode2 ?? "", g.BarCode3 ?? "", g.Catalog1 ?? "", g.Catalog2 ?? "", g.Catalog3 ?? "",
				g.Name ?? "", g.Name2 ?? g.Name ?? "", g.Measure1 ?? "", g.Measure2 ?? g.Measure1 ?? "", g.Ratio == 0 ? 1 : g.Ratio, g.PriceIn,
				g.PriceOut1, g.PriceOut2, g.PriceOut3, g.PriceOut4, g.PriceOut5, g.PriceOut6, g.PriceOut7, g.PriceOut8, g.PriceOut9, g.PriceOut10,
				g.MinQtty, g.NormalQtty, g.Description ?? "", (int)g.Type, g.IsRecipe ? -1 : 0, g.VATGroupID == 0 ? 1 : g.VATGroupID,
				g.IsVeryUsed, g.GroupID == 0 ? 1 : g.GroupID, g.Deleted };
		}

		/// <summary>
		/// Adds Good as a new good; Good.ID becomes its ID.
		/// </summary>
		public bool Add()
		{
			good.ID = Insert("INSERT INTO goods (Code, BarCode1, BarCode2, BarCode3, Catalog1, Catalog2, Catalog3, Name, Name2, Measure1, Measure2, Ratio, PriceIn, " +
				"PriceOut1, PriceOut2, PriceOut3, PriceOut4, PriceOut5, PriceOut6, PriceOut7, PriceOut8, PriceOut9, PriceOut10, MinQtty, NormalQtty, " +
				"Description, Type, IsRecipe, TaxGroup, IsVeryUsed, GroupID, Deleted) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
				Values());
			return good.ID > 0;
		}

		public bool Edit()
		{
			object[] values = Values();
			object[] parameters = new object[values.Length + 1];
			values.CopyTo(parameters, 0);
			parameters[values.Length] = good.ID;
			return db.ExecuteNonQuery("UPDATE goods SET Code = ?, BarCode1 = ?, BarCode2 = ?, BarCode3 = ?, Catalog1 = ?, Catalog2 = ?, Catalog3 = ?, Name = ?, Name2 = ?, " +
				"Measure1 = ?, Measure2 = ?, Ratio = ?, PriceIn = ?, PriceOut1 = ?, PriceOut2 = ?, PriceOut3 = ?, PriceOut4 = ?, PriceOut5 = ?, PriceOut6 = ?, " +
				"PriceOut7 = ?, PriceOut8 = ?, PriceOut9 = ?, PriceOut10 = ?, MinQtty = ?, NormalQtty = ?, Description = ?, Type = ?, IsRecipe = ?, TaxGroup = ?, " +
				"IsVeryUsed = ?, GroupID = ?, Deleted = ? WHERE ID = ?", parameters) > 0;
		}

		/// <summary>
		/// Marks Good deleted.
		/// </summary>
		public bool Delete()
		{
			return db.ExecuteNonQuery("UPDATE goods SET Deleted = -1 WHERE ID = ?", good.ID) > 0;
		}
	}

	public partial class Partners : Nomenclature
	{
		private TPartner partner;

		public Partners(Database db, Database dbRepl, ref Configuration config) : base(db, config)
		{
		}

		public TPartner Partner
		{
			get { return partner; }
			set { partner = value; }
		}

		/// <summary>
		/// Fills NomenclatureDataSet table "partners".
		/// </summary>
		public void Load()
		{
			NomenclatureDataSet = db.ExecuteDataset("SELECT * FROM partners WHERE IFNULL(Deleted,0) = 0 ORDER BY ID", "partners");
		}

		public INomenclature.SearchResultsType Find(int id)
		{
			return Read(FirstRow("SELECT * FROM partners WHERE ID = ?", id));
		}

		public INomenclature.SearchResultsType Find(long id)
		{
			return Find((int)id);
		}

		/// <summary>
		/// Finds by code, else by company name.
		/// </summary>
		public INomenclature.SearchResultsType Find(string codeOrName)
		{
			return Read(FirstRow("SELECT * FROM partners WHERE (Code = ? OR Company = ?) AND IFNULL(Deleted,0) = 0 ORDER BY CASE WHEN Code = ? THEN 0 ELSE 1 END, ID",
				codeOrName, codeOrName, codeOrName));
		}

		private INomenclature.SearchResultsType Read(DataRow row)
		{
			if (row == null) return INomenclature.SearchResultsType.NotFound;
			TPartner p = new TPartner();
			p.ID = Int(row, "ID");
			p.Code = Str(row, "Code");
			p.Company = Str(row, "Company");
			p.Company2 = Str(row, "Company2");
			p.MOL = Str(row, "MOL");
			p.MOL2 = Str(row, "MOL2");
			p.City = Str(row, "City");
			p.City2 = Str(row, "City2");
			p.Address = Str(row, "Address");
			p.Address2 = Str(row, "Address2");
			p.Phone = Str(row, "Phone");
			p.Phone2 = Str(row, "Phone2");
			p.Fax = Str(row, "Fax");
			p.email = Str(row, "eMail");
			p.TaxNo = Str(row, "TaxNo");
			p.Bulstat = Str(row, "Bulstat");
			p.BankName = Str(row, "BankName");
			p.BankCode = Str(row, "BankCode");
			p.BankAcct = Str(row, "BankAcct");
			p.BankVATName = Str(row, "BankVATName");
			p.BankVATCode = Str(row, "BankVATCode");
			p.BankVATAcct = Str(row, "BankVATAcct");
			p.PriceGroup = row["PriceGroup"] == DBNull.Value ? GoodPriceGroup.Pg2 : (GoodPriceGroup)Int(row, "PriceGroup");
			p.Discount = Dbl(row, "Discount");
			p.Type = (PartnerType)Int(row, "Type");
			p.IsVeryUsed = Int(row, "IsVeryUsed") != 0;
			p.UserID = Int(row, "UserID");
			p.GroupID = Int(row, "GroupID");
			p.Deleted = Int(row, "Deleted");
			p.CardNumber = Str(row, "CardNumber");
			p.Note1 = Str(row, "Note1");
			p.Note2 = Str(row, "Note2");
			p.PaymentDays = Int(row, "PaymentDays");
			partner = p;
			return INomenclature.SearchResultsType.Found;
		}

		private object[] Values()
		{
			TPartner p = partner;
			return new object[] { p.Code ?? "", p.Company ?? "", p.Company2 ?? p.Company ?? "", p.MOL ?? "", p.MOL2 ?? "", p.City ?? "", p.City2 ?? "",
				p.Address ?? "", p.Address2 ?? "", p.Phone ?? "", p.Phone2 ?? "", p.Fax ?? "", p.email ?? "", p.TaxNo ?? "", p.Bulstat ?? "",
				p.BankName ?? "", p.BankCode ?? "", p.BankAcct ?? "", p.BankVATName ?? "", p.BankVATCode ?? "", p.BankVATAcct ?? "",
				p.PriceGroup == 0 ? (int)GoodPriceGroup.Pg2 : (int)p.PriceGroup, p.Discount, (int)p.Type, p.IsVeryUsed, config == null ? 1 : config.ActiveUserID,
				p.GroupID == 0 ? 1 : p.GroupID, DateTime.Now, p.Deleted, p.CardNumber ?? "", p.Note1 ?? "", p.Note2 ?? "", p.PaymentDays };
		}

		private const string fields = "Code, Company, Company2, MOL, MOL2, City, City2, Address, Address2, Phone, Phone2, Fax, eMail, TaxNo, Bulstat, " +
			"BankName, BankCode, BankAcct, BankVATName, BankVATCode, BankVATAcct, PriceGroup, Discount, Type, IsVeryUsed, UserID, GroupID, UserRealTime, " +
			"Deleted, CardNumber, Note1, Note2, PaymentDays";

		/// <summary>
		/// Adds Partner as a new partner; Partner.ID becomes its ID.
		/// </summary>
		public bool Add()
		{
			partner.ID = Insert("INSERT INTO partners (" + fields + ") VALUES (" + Placeholders(33) + ")", Values());
			return partner.ID > 0;
		}

		public bool Add(bool check)
		{
			return Add();
		}

		public bool Edit()
		{
			object[] values = Values();
			object[] parameters = new object[values.Length + 1];
			values.CopyTo(parameters, 0);
			parameters[values.Length] = partner.ID;
			return db.ExecuteNonQuery("UPDATE partners SET " + fields.Replace(",", " = ?,") + " = ? WHERE ID = ?", parameters) > 0;
		}

		internal static string Placeholders(int count)
		{
			return string.Join(", ", new string[count]).Replace(",", "?,") + "?";
		}
	}

	public partial class Objects : Nomenclature
	{
		private TObject obj;

		public Objects(Database db, Database dbRepl, ref Configuration config) : base(db, config)
		{
		}

		public TObject Object
		{
			get { return obj; }
			set { obj = value; }
		}

		/// <summary>
		/// Fills NomenclatureDataSet table "objects".
		/// </summary>
		public void Load()
		{
			NomenclatureDataSet = db.ExecuteDataset("SELECT * FROM objects WHERE IFNULL(Deleted,0) = 0 ORDER BY ID", "objects");
		}

		public INomenclature.SearchResultsType Find(int id)
		{
			return Read(FirstRow("SELECT * FROM objects WHERE ID = ?", id));
		}

		public INomenclature.SearchResultsType Find(long id)
		{
			return Find((int)id);
		}

		/// <summary>
		/// Finds by code, else by name.
		/// </summary>
		public INomenclature.SearchResultsType Find(string codeOrName)
		{
			return Read(FirstRow("SELECT * FROM objects WHERE (Code = ? OR Name = ?) AND IFNULL(Deleted,0) = 0 ORDER BY CASE WHEN Code = ? THEN 0 ELSE 1 END, ID",
				codeOrName, codeOrName, codeOrName));
		}

		private INomenclature.SearchResultsType Read(DataRow row)
		{
			if (row == null) return INomenclature.SearchResultsType.NotFound;
			TObject o = new TObject();
			o.ID = Int(row, "ID");
			o.Code = Str(row, "Code");
			o.Name = Str(row, "Name");
			o.Name2 = Str(row, "Name2");
			o.PriceGroup = row["PriceGroup"] == DBNull.Value ? GoodPriceGroup.Pg2 : (GoodPriceGroup)Int(row, "PriceGroup");
			o.IsVeryUsed = Int(row, "IsVeryUsed") != 0;
			o.GroupID = Int(row, "GroupID");
			o.Deleted = Int(row, "Deleted");
			obj = o;
			return INomenclature.SearchResultsType.Found;
		}

		public bool Add()
		{
			obj.ID = Insert("INSERT INTO objects (Code, Name, Name2, PriceGroup, IsVeryUsed, GroupID, Deleted) VALUES (?, ?, ?, ?, ?, ?, ?)",
				obj.Code ?? "", obj.Name ?? "", obj.Name2 ?? obj.Name ?? "", obj.PriceGroup == 0 ? (int)GoodPriceGroup.Pg2 : (int)obj.PriceGroup,
				obj.IsVeryUsed, obj.GroupID == 0 ? 1 : obj.GroupID, obj.Deleted);
			return obj.ID > 0;
		}

		public bool Add(bool check)
		{
			return Add();
		}

		public bool Edit()
		{
			return db.ExecuteNonQuery("UPDATE objects SET Code = ?, Name = ?, Name2 = ?, PriceGroup = ?, IsVeryUsed = ?, GroupID = ?, Deleted = ? WHERE ID = ?",
				obj.Code ?? "", obj.Name ?? "", obj.Name2 ?? obj.Name ?? "", obj.PriceGroup == 0 ? (int)GoodPriceGroup.Pg2 : (int)obj.PriceGroup,
				obj.IsVeryUsed, obj.GroupID == 0 ? 1 : obj.GroupID, obj.Deleted, obj.ID) > 0;
		}
	}

	public partial class Users : Nomenclature
	{
		private TUser user;

		public Users(Database db, Database dbRepl, ref Configuration config) : base(db, config)
		{
		}

		public TUser User
		{
			get { return user; }
			set { user = value; }
		}

		/// <summary>
		/// Fills NomenclatureDataSet table "users".
		/// </summary>
		public void Load(bool withDeleted, bool withPasswords)
		{
			NomenclatureDataSet = db.ExecuteDataset("SELECT * FROM users" + (withDeleted ? "" : " WHERE IFNULL(Deleted,0) = 0") + " ORDER BY ID", "users");
		}

		public INomenclature.SearchResultsType Find(int id)
		{
			return Read(FirstRow("SELECT * FROM users WHERE ID = ?", id));
		}

		/// <summary>
		/// Finds by code, else by name.
		/// </summary>
		public INomenclature.SearchResultsType Find(string codeOrName)
		{
			return Read(FirstRow("SELECT * FROM users WHERE (Code = ? OR Name = ?) AND IFNULL(Deleted,0) = 0 ORDER BY CASE WHEN Code = ? THEN 0 ELSE 1 END, ID",
				codeOrName, codeOrName, codeOrName));
		}

		private INomenclature.SearchResultsType Read(DataRow row)
		{
			if (row == null) return INomenclature.SearchResultsType.NotFound;
			TUser u = new TUser();
			u.ID = Int(row, "ID");
			u.Code = Str(row, "Code");
			u.Name = Str(row, "Name");
			u.Name2 = Str(row, "Name2");
			u.GroupID = Int(row, "GroupID");
			u.Password = Str(row, "Password");
			u.UserLevel = (UserLevel)Int(row, "UserLevel");
			u.CardNumber = Str(row, "CardNumber");
			u.IsVeryUsed = Int(row, "IsVeryUsed") != 0;
			u.Deleted = Int(row, "Deleted");
			user = u;
			return INomenclature.SearchResultsType.Found;
		}

		public bool Add()
		{
			user.ID = Insert("INSERT INTO users (Code, Name, Name2, IsVeryUsed, GroupID, Password, UserLevel, Deleted, CardNumber) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?)",
				user.Code ?? "", user.Name ?? "", user.Name2 ?? user.Name ?? "", user.IsVeryUsed, user.GroupID == 0 ? 1 : user.GroupID,
				user.Password ?? "", (int)user.UserLevel, user.Deleted, user.CardNumber ?? "");
			return user.ID > 0;
		}
	}

	/// <summary>
	/// VAT groups. The record property VATGroup has the name of the class that the callers use, which C#
	/// allows only for an inherited member: it is declared here and VATGroup derives from this class.
	/// </summary>
	public abstract partial class VATGroupNomenclature : Nomenclature
	{
		private TVATGroup vatGroup;

		protected VATGroupNomenclature(Database db, Configuration config) : base(db, config)
		{
		}

		public TVATGroup VATGroup
		{
			get { return vatGroup; }
			set { vatGroup = value; }
		}

		/// <summary>
		/// Fills NomenclatureDataSet table "vatgroups".
		/// </summary>
		public void Load()
		{
			NomenclatureDataSet = db.ExecuteDataset("SELECT * FROM vatgroups ORDER BY ID", "vatgroups");
		}

		public INomenclature.SearchResultsType Find(int id)
		{
			return Read(FirstRow("SELECT * FROM vatgroups WHERE ID = ?", id));
		}

		/// <summary>
		/// Finds by code, else by name.
		/// </summary>
		public INomenclature.SearchResultsType Find(string codeOrName)
		{
			return Read(FirstRow("SELECT * FROM vatgroups WHERE Code = ? OR Name = ? ORDER BY CASE WHEN Code = ? THEN 0 ELSE 1 END, ID",
				codeOrName, codeOrName, codeOrName));
		}

		private INomenclature.SearchResultsType Read(DataRow row)
		{
			if (row == null) return INomenclature.SearchResultsType.NotFound;
			TVATGroup v = new TVATGroup();
			v.ID = Int(row, "ID");
			v.Code = Str(row, "Code");
			v.Name = Str(row, "Name");
			v.VATValue = Dbl(row, "VATValue");
			vatGroup = v;
			return INomenclature.SearchResultsType.Found;
		}
	}

	public partial class VATGroup : VATGroupNomenclature
	{
		public VATGroup(Database db, Database dbRepl, ref Configuration config) : base(db, config)
		{
		}
	}

	/// <summary>
	/// Groups of a nomenclature (e.g. table "goodsgroups" for "goods"). Group codes are paths of
	/// three-digit steps: "001", "001002"...
	/// </summary>
	public partial class Groups : Nomenclature
	{
		private readonly string table;

		public Groups(Database db, Database dbRepl, string table, string itemTable) : base(db, null)
		{
			this.table = table;
		}

		/// <summary>
		/// Fills NomenclatureDataSet with the groups table, named as the table.
		/// </summary>
		public void Load()
		{
			NomenclatureDataSet = db.ExecuteDataset("SELECT * FROM " + table + " ORDER BY Code", table);
		}

		/// <summary>
		/// Finds or adds the group path ("a/b/c") and returns the ID of its last group.
		/// </summary>
		public int AddGroupPath(string path)
		{
			string parentCode = "";
			int id = 0;
			foreach (string part in path.Split(new[] { '/', '\\' }, StringSplitOptions.RemoveEmptyEntries))
			{
				string name = part.Trim();
				DataRow row = FirstRow("SELECT ID, Code FROM " + table + " WHERE Name = ? AND Code LIKE ? AND LENGTH(Code) = ?",
					name, parentCode + "%", parentCode.Length + 3);
				if (row == null)
				{
					object max = db.ExecuteScalar("SELECT MAX(Code) FROM " + table + " WHERE Code LIKE ? AND LENGTH(Code) = ?",
						parentCode + "%", parentCode.Length + 3);
					int next = 1;
					if (max != null && max != DBNull.Value)
						next = int.Parse(max.ToString().Substring(parentCode.Length)) + 1;
					parentCode += next.ToString("000");
					id = Insert("INSERT INTO " + table + " (Name, Code) VALUES (?, ?)", name, parentCode);
				}
				else
				{
					id = Int(row, "ID");
					parentCode = Str(row, "Code");
				}
			}
			return id;
		}
	}
}

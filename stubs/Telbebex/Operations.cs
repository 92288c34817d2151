// Stand-in for the warehouse program's data library: the namespace Telbebex.Operations (the
// documents - sale, order, refund, delivery, transfer, write-off, waste, revision, production,
// request, offer, proforma invoice, consignment, debit and credit notes,
// payments). A document collects its rows in OperationTable and Save() writes them to the
// warehouse database: one `operations` row per good (OperType, Acct = DocNumber, Sign), the store
// quantities of the object (VATIn/VATOut per unit at the rate of the good's VAT group, included in the price when
// Configuration.VATPrice is set), and for documents with payments the amount due (Mode -1) and the
// payments made (Mode 1) in `payments`. The document number is reserved in `nextacct` ("<OperType>/<Acct>",
// unique), so that two saves of one new number end in a ConcurrencyException.
//
// Operation types (Operations.OperType): 1 delivery, 2 sale, 3 waste, 4 revision, 7/8 transfer
// (out of the source object / into the target object, same Acct), 11 write-off,
// 12 request, 13 offer, 14 proforma invoice, 15 consignment, 19 order, 23 production (products; 22 the ingredients it takes; 20/21 hold a recipe),
// 26/27 debit/credit note (37/38 from a supplier), 34 refund.
using System;
using System.Data;
using Telbebex.Common.CommonModule;

namespace Telbebex.Operations
{
	using Configuration = Telbebex.Setup.Configuration;
	using Database = Telbebex.Data.Database;

	/// <summary>
	/// One row of a document, as the callers fill it.
	/// </summary>
	public partial class OperationData
	{
		public int GoodID;
		public string Code = "";
		public string Barcode1 = "";
		public string Catalog1 = "";
		public string Name = "";
		public string Measure = "";
		public double Ratio = 1;
		public double Quantity;
		public double Discount;
		public double PriceIn;
		public double PriceOut;
		public double VATValue;
		public int CurrencyID = 1;
		public double CurrencyRate = 1;
		public string Currency = "";
		public bool IsRecipe;
		public double FixedPrice;
		public bool IsFixedPrice;
	}

	/// <summary>
	/// Another user saved a document under the same number first.
	/// </summary>
	public partial class ConcurrencyException : Exception
	{
		public ConcurrencyException(string message) : base(message)
		{
		}
	}

	public partial class OperationOptions
	{
		public bool HasPayment { get; set; }
	}

	/// <summary>
	/// Common part of the documents.
	/// </summary>
	public abstract partial class operations
	{
		protected readonly Database db;
		protected readonly Configuration config;
		protected int operType;
		protected int sign;
		/// <summary>Sign of the document's rows in `payments` (what the partner owes: +1, what is owed to him: -1).</summary>
		protected int paymentSign = 1;
		private int loadedAcct;
		private TInvalidData invalidData;

		protected operations(Database db, Database dbRepl, Configuration config, int operType, int sign, bool hasPayment)
		{
			this.db = db;
			this.config = config;
			this.operType = operType;
			this.sign = sign;
			Options = new OperationOptions { HasPayment = hasPayment };
			OperationTable = new DataTable("operations");
			OperationTable.Columns.Add("GoodID", typeof(int));
			OperationTable.Columns.Add("Code", typeof(string));
			OperationTable.Columns.Add("Barcode1", typeof(string));
			OperationTable.Columns.Add("Catalog1", typeof(string));
			OperationTable.Columns.Add("Name", typeof(string));
			OperationTable.Columns.Add("Measure", typeof(string));
			OperationTable.Columns.Add("Ratio", typeof(double));
			OperationTable.Columns.Add("Quantity", typeof(double));
			OperationTable.Columns.Add("Discount", typeof(double));
			OperationTable.Columns.Add("PriceIn", typeof(double));
			OperationTable.Columns.Add("PriceOut", typeof(double));
			OperationTable.Columns.Add("VATValue", typeof(double));
			OperationTable.Columns.Add("CurrencyID", typeof(int));
			OperationTable.Columns.Add("CurrencyRate", typeof(double));
			OperationTable.Columns.Add("Currency", typeof(string));
			OperationTable.Columns.Add("IsRecipe", typeof(bool));
			OperationTable.Columns.Add("FixedPrice", typeof(double));
			OperationTable.Columns.Add("IsFixedPrice", typeof(bool));
			PriceGroupToUpdate = GoodPriceGroup.Pg2;
			ClearOperation();
		}

		#region Header
		/// <summary>Rows of the document; an empty document holds one row with GoodID 0.</summary>
		public DataTable OperationTable { get; private set; }
		public int DocNumber { get; set; }
		public DateTime DocDate { get; set; }
		public string DocNote { get; set; }
		public int OperatorID { get; set; }
		public int PartnerID { get; set; }
		public int ObjectID { get; set; }
		public GoodPriceGroup PriceGroupToUpdate { get; set; }
		public OperationOptions Options { get; private set; }
		/// <summary>Payments of the document (null until InitPayment).</summary>
		public Payments Payment { get; private set; }
		public TInvalidData InvalidData { get { return invalidData; } }

		/// <summary>
		/// Total of the rows: quantity × price (purchase price for a delivery) less discount, with VAT (at the rate of the
		/// good's VAT group) when prices are without it.
		/// </summary>
		public double SumToPay
		{
			get
			{
				double sum = 0;
				foreach (DataRow row in OperationTable.Rows)
				{
					if ((int)row["GoodID"] == 0) continue;
					double price = operType == 1 ? (double)row["PriceIn"] : (double)row["PriceOut"];
					double value = (double)row["Quantity"] * price * (1 - (double)row["Discount"] / 100);
					if (!config.VATPrice)
						value *= 1 + Rate((int)row["GoodID"]);
					sum += value;
				}
				return Math.Round(sum, 2);
			}
		}
		#endregion

		#region Rows
		public void ClearOperation()
		{
			OperationTable.Rows.Clear();
			AddEmptyRow();
			DocNumber = 0;
			DocDate = DateTime.Now;
			DocNote = "";
			Payment = null;
			loadedAcct = 0;
			invalidData = new TInvalidData();
		}

		private void AddEmptyRow()
		{
			DataRow row = OperationTable.NewRow();
			Fill(row, new OperationData());
			OperationTable.Rows.Add(row);
		}

		private static void Fill(DataRow row, OperationData data)
		{
			row["GoodID"] = data.GoodID;
			row["Code"] = data.Code ?? "";
			row["Barcode1"] = data.Barcode1 ?? "";
			row["Catalog1"] = data.Catalog1 ?? "";
			row["Name"] = data.Name ?? "";
			row["Measure"] = data.Measure ?? "";
			row["Ratio"] = data.Ratio;
			row["Quantity"] = data.Quantity;
			row["Discount"] = data.Discount;
			row["PriceIn"] = data.PriceIn;
			row["PriceOut"] = data.PriceOut;
			row["VATValue"] = data.VATValue;
			row["CurrencyID"] = data.CurrencyID;
			row["CurrencyRate"] = data.CurrencyRate;
			row["Currency"] = data.Currency ?? "";
			row["IsRecipe"] = data.IsRecipe;
			row["FixedPrice"] = data.FixedPrice;
			row["IsFixedPrice"] = data.IsFixedPrice;
		}

		public void AddOperationRow(OperationData data)
		{
			DataRow row = OperationTable.NewRow();
			Fill(row, data);
			OperationTable.Rows.Add(row);
		}

		public void ModifyOperationRow(int index, OperationData data)
		{
			Fill(OperationTable.Rows[index], data);
		}

		public void DeleteOperationRow(int index)
		{
			OperationTable.Rows.RemoveAt(index);
			if (OperationTable.Rows.Count == 0)
				AddEmptyRow();
		}

		public OperationData GetOperationRow(int index)
		{
			DataRow row = OperationTable.Rows[index];
			return new OperationData
			{
				GoodID = (int)row["GoodID"], Code = (string)row["Code"], Barcode1 = (string)row["Barcode1"], Catalog1 = (string)row["Catalog1"],
				Name = (string)row["Name"], Measure = (string)row["Measure"], Ratio = (double)row["Ratio"], Quantity = (double)row["Quantity"],
				Discount = (double)row["Discount"], PriceIn = (double)row["PriceIn"], PriceOut = (double)row["PriceOut"], VATValue = (double)row["VATValue"],
				CurrencyID = (int)row["CurrencyID"], CurrencyRate = (double)row["CurrencyRate"], Currency = (string)row["Currency"],
				IsRecipe = (bool)row["IsRecipe"], FixedPrice = (double)row["FixedPrice"], IsFixedPrice = (bool)row["IsFixedPrice"]
			};
		}
		#endregion

		#region Validation and numbers
		protected bool Invalid(int rowIndex, string column, string message)
		{
			invalidData = new TInvalidData { RowIndex = rowIndex, ColumnName = column, Message = message };
			return false;
		}

		/// <summary>
		/// Checks the header and the rows; on failure InvalidData says what is wrong.
		/// </summary>
		public bool Validate()
		{
			invalidData = new TInvalidData();
			if (ObjectID <= 0 || Convert.ToInt32(db.ExecuteScalar("SELECT COUNT(*) FROM objects WHERE ID = ?", ObjectID)) == 0)
				return Invalid(-1, "ObjectID", "Unknown object " + ObjectID);
			if (NeedsPartner && (PartnerID <= 0 || Convert.ToInt32(db.ExecuteScalar("SELECT COUNT(*) FROM partners WHERE ID = ?", PartnerID)) == 0))
				return Invalid(-1, "PartnerID", "Unknown partner " + PartnerID);
			int rows = 0;
			for (int i = 0; i < OperationTable.Rows.Count; i++)
			{
				DataRow row = OperationTable.Rows[i];
				int goodID = (int)row["GoodID"];
				if (goodID == 0) continue;
				if (Convert.ToInt32(db.ExecuteScalar("SELECT COUNT(*) FROM goods WHERE ID = ?", goodID)) == 0)
					return Invalid(i, "GoodID", "Unknown good " + goodID);
				if ((double)row["Quantity"] == 0 && operType != 4)
					return Invalid(i, "Quantity", "Quantity is zero");
				rows++;
			}
			if (rows == 0)
				return Invalid(-1, "GoodID", "The document has no goods");
			return ExtraValidate();
		}

		protected virtual bool NeedsPartner { get { return true; } }

		protected virtual bool ExtraValidate()
		{
			return true;
		}

		/// <summary>
		/// Number the next document of this type will get (per object when documents are numbered by objects).
		/// </summary>
		public int GetSupposedNextAcct()
		{
			object max = config.DocsByObjects
				? db.ExecuteScalar("SELECT MAX(Acct) FROM operations WHERE OperType = ? AND ObjectID = ?", operType, ObjectID)
				: db.ExecuteScalar("SELECT MAX(Acct) FROM operations WHERE OperType = ?", operType);
			return (max == null || max == DBNull.Value ? 0 : Convert.ToInt32(max)) + 1;
		}

		public int GetOperationSign(TOperType type, int acct)
		{
			object value = db.ExecuteScalar("SELECT Sign FROM operations WHERE OperType = ? AND Acct = ? LIMIT 1", (int)type, acct);
			return value == null || value == DBNull.Value ? 0 : Convert.ToInt32(value);
		}
		#endregion

		#region Payments
		/// <summary>
		/// Starts the payments of the document with one cash row of amount 0.
		/// </summary>
		public void InitPayment(bool withRow, long acct)
		{
			Payment = new Payments(db, db, config);
			if (withRow)
				Payment.AddPayment((int)acct, operType, PartnerID, ObjectID, 0, 1, paymentSign, (int)TPaymentType.Cash, DocDate);
		}
		#endregion

		#region Load and save
		public bool LoadOperationFromDatabase(TOperType type, int number)
		{
			DataTable rows = db.ExecuteDataset(
				"SELECT o.*, IFNULL(g.Code,'') AS GCode, IFNULL(g.BarCode1,'') AS GBarCode1, IFNULL(g.Catalog1,'') AS GCatalog1, IFNULL(g.Name,'') AS GName, " +
				"IFNULL(g.Measure1,'') AS GMeasure1, IFNULL(g.Ratio,1) AS GRatio, IFNULL(g.IsRecipe,0) AS GIsRecipe, IFNULL(g.Type,0) AS GType, IFNULL(g.PriceOut2,0) AS GPriceOut2, " +
				"IFNULL(v.VATValue,0) AS GVATValue FROM operations o LEFT JOIN goods g ON g.ID = o.GoodID LEFT JOIN vatgroups v ON v.ID = g.TaxGroup " +
				"WHERE o.OperType = ? AND o.Acct = ? ORDER BY o.ID", "operations", (int)type, number).Tables[0];
			if (rows.Rows.Count == 0)
				return false;
			ClearOperation();
			OperationTable.Rows.Clear();
			DataRow first = rows.Rows[0];
			operType = (int)type;
			DocNumber = number;
			loadedAcct = number;
			DocDate = first["Date"] is DateTime ? (DateTime)first["Date"] : DateTime.Now;
			DocNote = first["Note"] == DBNull.Value ? "" : first["Note"].ToString();
			PartnerID = ToInt(first["PartnerID"]);
			ObjectID = ToInt(first["ObjectID"]);
			OperatorID = ToInt(first["OperatorID"]);
			foreach (DataRow r in rows.Rows)
			{
				// the list price back from the stored price after the discount (see InsertOperation)
				double discounted = 1 - ToDouble(r["Discount"]) / 100;
				AddOperationRow(new OperationData
				{
					GoodID = ToInt(r["GoodID"]), Code = (string)r["GCode"], Barcode1 = (string)r["GBarCode1"], Catalog1 = (string)r["GCatalog1"],
					Name = (string)r["GName"], Measure = (string)r["GMeasure1"], Ratio = Convert.ToDouble(r["GRatio"]), Quantity = ToDouble(r["Qtty"]),
					Discount = ToDouble(r["Discount"]), PriceIn = ToDouble(r["PriceIn"]) / (operType == 1 ? discounted : 1),
					PriceOut = ToDouble(r["PriceOut"]) / (operType == 1 ? 1 : discounted),
					VATValue = Convert.ToDouble(r["GVATValue"]) / 100, CurrencyID = ToInt(r["CurrencyID"]), CurrencyRate = ToDouble(r["CurrencyRate"]),
					IsRecipe = ToInt(r["GIsRecipe"]) != 0, FixedPrice = Convert.ToDouble(r["GPriceOut2"]),
					IsFixedPrice = ToInt(r["GType"]) == (int)GoodType.FixedPrice
				});
			}
			LoadedRows(rows);
			return true;
		}

		/// <summary>
		/// Lets a document read more from the rows it loaded (the transfer's target object).
		/// </summary>
		protected virtual void LoadedRows(DataTable rows)
		{
		}

		/// <summary>
		/// Writes the document. A new document takes GetSupposedNextAcct() when DocNumber is 0; a document
		/// loaded with LoadOperationFromDatabase replaces its old rows.
		/// </summary>
		public virtual bool Save()
		{
			if (!Validate())
				return false;
			if (DocNumber == 0)
				DocNumber = GetSupposedNextAcct();
			bool replacing = loadedAcct != 0 && loadedAcct == DocNumber;

			db.BeginTransaction();
			try
			{
				if (replacing)
					DeleteSaved();
				else
				{
					if (Convert.ToInt32(db.ExecuteScalar("SELECT COUNT(*) FROM operations WHERE OperType = ? AND Acct = ?", operType, DocNumber)) > 0)
						throw new ConcurrencyException("Document " + DocNumber + " of type " + operType + " already exists");
					try
					{
						db.ExecuteNonQuery("INSERT INTO nextacct (NextAcct) VALUES (?)", operType + "/" + DocNumber);
					}
					catch (Exception)
					{
						throw new ConcurrencyException("Document number " + DocNumber + " of type " + operType + " is taken");
					}
				}

				foreach (DataRow row in OperationTable.Rows)
				{
					if ((int)row["GoodID"] == 0) continue;
					SaveRow(row);
				}

				if (Options.HasPayment && Payment != null)
				{
					db.ExecuteNonQuery("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, UserRealTime, Type, TransactionNumber, EndDate) " +
						"VALUES (?, ?, ?, ?, -1, ?, ?, ?, ?, ?, 1, '', ?)",
						DocNumber, operType, PartnerID, SumToPay, paymentSign, DocDate.Date, OperatorID, ObjectID, DateTime.Now, DocDate.Date);
					foreach (DataRow p in Payment.PaymentTable.Rows)
					{
						p["Acct"] = DocNumber;
						p["OperType"] = operType;
						p["PartnerID"] = PartnerID;
						p["ObjectID"] = ObjectID;
					}
					Payment.Save();
				}
				db.CommitTransaction();
			}
			catch (Exception)
			{
				db.RollBackTransaction();
				throw;
			}
			loadedAcct = DocNumber;
			return true;
		}

		/// <summary>
		/// Writes one row to `operations` and changes the store.
		/// </summary>
		protected virtual void SaveRow(DataRow row)
		{
			InsertOperation(row, operType, ObjectID, PartnerID, sign);
			ChangeStore(ObjectID, (int)row["GoodID"], sign * (double)row["Quantity"], (double)row["PriceIn"]);
		}

		/// <summary>
		/// VAT rate of the good's VAT group, as a fraction (the column holds the percent).
		/// </summary>
		protected double Rate(int goodID)
		{
			return ToDouble(db.ExecuteScalar("SELECT VATValue FROM vatgroups WHERE ID = (SELECT TaxGroup FROM goods WHERE ID = ?)", goodID)) / 100;
		}

		/// <summary>
		/// VAT of one unit at price: the part of it that is VAT when prices include VAT (Configuration.VATPrice), else price × rate.
		/// </summary>
		protected double VAT(double price, double rate)
		{
			return config.VATPrice ? price - price / (1 + rate) : price * rate;
		}

		/// <summary>
		/// Writes one row to `operations`. The price that the document's sum is taken from (a delivery's PriceIn, else
		/// PriceOut) is stored after the row's discount, with the VAT of that price.
		/// </summary>
		protected void InsertOperation(DataRow row, int type, int objectID, int partnerID, int rowSign)
		{
			double rate = Rate((int)row["GoodID"]), discounted = 1 - (double)row["Discount"] / 100;
			double priceIn = (double)row["PriceIn"] * (type == 1 ? discounted : 1), priceOut = (double)row["PriceOut"] * (type == 1 ? 1 : discounted);
			db.ExecuteNonQuery("INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, VATIn, VATOut, " +
				"Discount, CurrencyID, CurrencyRate, Date, Lot, LotID, Note, SrcDocID, UserID, UserRealTime) " +
				"VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ' ', 1, ?, 0, ?, ?)",
				type, DocNumber, (int)row["GoodID"], partnerID, objectID, OperatorID, (double)row["Quantity"], rowSign, priceIn,
				priceOut, VAT(priceIn, rate), VAT(priceOut, rate), (double)row["Discount"],
				(int)row["CurrencyID"], (double)row["CurrencyRate"], DocDate.Date, DocNote ?? "", config.ActiveUserID, DateTime.Now);
		}

		protected void ChangeStore(int objectID, int goodID, double change, double price)
		{
			if (change == 0) return;
			if (db.ExecuteNonQuery("UPDATE store SET Qtty = IFNULL(Qtty,0) + ? WHERE ObjectID = ? AND GoodID = ?", change, objectID, goodID) == 0)
				db.ExecuteNonQuery("INSERT INTO store (ObjectID, GoodID, Qtty, Price, Lot, LotID, LotOrder) VALUES (?, ?, ?, ?, ' ', 1, 1)",
					objectID, goodID, change, price);
		}

		/// <summary>
		/// Undoes the stored rows of the document (store changes, operations, payments) before it is written again.
		/// </summary>
		protected virtual void DeleteSaved()
		{
			DataTable old = db.ExecuteDataset("SELECT ObjectID, GoodID, Qtty, Sign FROM operations WHERE OperType = ? AND Acct = ?",
				"operations", operType, DocNumber).Tables[0];
			foreach (DataRow r in old.Rows)
				ChangeStore(ToInt(r["ObjectID"]), ToInt(r["GoodID"]), -ToInt(r["Sign"]) * ToDouble(r["Qtty"]), 0);
			db.ExecuteNonQuery("DELETE FROM operations WHERE OperType = ? AND Acct = ?", operType, DocNumber);
			db.ExecuteNonQuery("DELETE FROM payments WHERE OperType = ? AND Acct = ?", operType, DocNumber);
		}

		protected static int ToInt(object value)
		{
			return value == null || value == DBNull.Value ? 0 : Convert.ToInt32(value);
		}

		protected static double ToDouble(object value)
		{
			return value == null || value == DBNull.Value ? 0 : Convert.ToDouble(value);
		}
		#endregion
	}

	/// <summary>Sale (OperType 2): goods leave the object; the partner owes the sum.</summary>
	public partial class Sale : operations
	{
		public Sale(Database db, Database dbRepl, Configuration config, TOperType type)
			: base(db, dbRepl, config, (int)type, -1, true)
		{
		}
	}

	/// <summary>Refund (OperType 34): goods come back to the object; the sum is owed to the partner.</summary>
	public partial class Refund : operations
	{
		public Refund(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 34, 1, true)
		{
			paymentSign = -1;
		}
	}

	/// <summary>Delivery (OperType 1): goods come into the object; the sum is owed to the partner.</summary>
	public partial class Delivery : operations
	{
		public Delivery(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 1, 1, true)
		{
			paymentSign = -1;
		}
	}

	/// <summary>Order (OperType 19): a customer's order; the store does not change.</summary>
	public partial class Order : operations
	{
		public Order(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 19, 0, false)
		{
		}
	}

	/// <summary>Waste (OperType 3): goods leave the object.</summary>
	public partial class Waste : operations
	{
		public Waste(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 3, -1, false)
		{
		}

		protected override bool NeedsPartner { get { return false; } }
	}

	/// <summary>Write-off (OperType 11): goods leave the object.</summary>
	public partial class WriteOff : operations
	{
		public WriteOff(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 11, -1, false)
		{
		}

		protected override bool NeedsPartner { get { return false; } }
	}

	/// <summary>Revision (OperType 4): the counted quantities become the store quantities of the object.</summary>
	public partial class Revision : operations
	{
		public Revision(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 4, 0, false)
		{
		}

		protected override bool NeedsPartner { get { return false; } }

		protected override void SaveRow(DataRow row)
		{
			InsertOperation(row, operType, ObjectID, PartnerID, 0);
			object current = db.ExecuteScalar("SELECT SUM(Qtty) FROM store WHERE ObjectID = ? AND GoodID = ?", ObjectID, (int)row["GoodID"]);
			ChangeStore(ObjectID, (int)row["GoodID"], (double)row["Quantity"] - ToDouble(current), (double)row["PriceIn"]);
		}
	}

	/// <summary>
	/// Production (OperType 23): the products come into the object, and the ingredients of each product's recipe (its latest
	/// OperType 21 row and the OperType 20 rows of that Acct) leave it as OperType 22 rows of the same number, in the recipe's
	/// proportions: 4 made of a recipe of 2 from 1 flour take 2 flour.
	/// </summary>
	public partial class ProductionStandard : operations
	{
		public ProductionStandard(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 23, 1, false)
		{
		}

		protected override bool NeedsPartner { get { return false; } }

		protected override void SaveRow(DataRow row)
		{
			base.SaveRow(row);
			DataTable recipe = db.ExecuteDataset("SELECT Acct, Qtty FROM operations WHERE OperType = 21 AND GoodID = ? ORDER BY Acct DESC LIMIT 1",
				"recipe", (int)row["GoodID"]).Tables[0];
			if (recipe.Rows.Count == 0 || ToDouble(recipe.Rows[0]["Qtty"]) == 0) return;
			DataTable ingredients = db.ExecuteDataset("SELECT o.GoodID, o.Qtty, IFNULL(g.PriceIn,0) AS PriceIn, IFNULL(g.PriceOut2,0) AS PriceOut " +
				"FROM operations o JOIN goods g ON g.ID = o.GoodID WHERE o.OperType = 20 AND o.Acct = ? ORDER BY o.ID", "ingredients", recipe.Rows[0]["Acct"]).Tables[0];
			foreach (DataRow i in ingredients.Rows)
			{
				DataRow taken = OperationTable.NewRow();
				taken.ItemArray = row.ItemArray;
				taken["GoodID"] = ToInt(i["GoodID"]);
				taken["Quantity"] = (double)row["Quantity"] * ToDouble(i["Qtty"]) / ToDouble(recipe.Rows[0]["Qtty"]);
				taken["PriceIn"] = ToDouble(i["PriceIn"]);
				taken["PriceOut"] = ToDouble(i["PriceOut"]);
				taken["Discount"] = 0.0;
				InsertOperation(taken, 22, ObjectID, PartnerID, -1);
				ChangeStore(ObjectID, (int)taken["GoodID"], -(double)taken["Quantity"], (double)taken["PriceIn"]);
			}
		}
	}

	/// <summary>Request (OperType 12): the store does not change.</summary>
	public partial class Request : operations
	{
		public Request(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 12, 0, false)
		{
		}
	}

	/// <summary>Offer (OperType 13): the store does not change.</summary>
	public partial class Offer : operations
	{
		public Offer(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 13, 0, false)
		{
		}
	}

	/// <summary>Proforma invoice (OperType 14): the store does not change.</summary>
	public partial class ProformInvoice : operations
	{
		public ProformInvoice(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 14, 0, false)
		{
		}
	}

	/// <summary>Consignment (OperType 15): goods leave the object for the partner.</summary>
	public partial class Consign : operations
	{
		public Consign(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 15, -1, false)
		{
		}
	}

	/// <summary>Debit note (OperType 26): the partner owes more; the store does not change.</summary>
	public partial class DebitNote : operations
	{
		public DebitNote(Database db, Database dbRepl, Configuration config, bool fromSupplier) : base(db, dbRepl, config, fromSupplier ? 37 : 26, 0, true)
		{
			paymentSign = fromSupplier ? -1 : 1;
		}
	}

	/// <summary>Credit note (OperType 27): the partner owes less; the store does not change.</summary>
	public partial class CreditNote : operations
	{
		public CreditNote(Database db, Database dbRepl, Configuration config, bool fromSupplier) : base(db, dbRepl, config, fromSupplier ? 38 : 27, 0, true)
		{
			paymentSign = fromSupplier ? 1 : -1;
		}
	}

	/// <summary>
	/// Transfer between two objects: OperType 7 rows leave ObjectID, OperType 8 rows (same Acct) enter ObjectToID.
	/// </summary>
	public partial class Transfer : operations
	{
		public Transfer(Database db, Database dbRepl, Configuration config) : base(db, dbRepl, config, 7, -1, false)
		{
		}

		public int ObjectToID { get; set; }

		protected override bool NeedsPartner { get { return false; } }

		protected override bool ExtraValidate()
		{
			if (ObjectToID <= 0 || ObjectToID == ObjectID ||
				Convert.ToInt32(db.ExecuteScalar("SELECT COUNT(*) FROM objects WHERE ID = ?", ObjectToID)) == 0)
				return Invalid(-1, "ObjectToID", "Invalid target object " + ObjectToID);
			return true;
		}

		protected override void SaveRow(DataRow row)
		{
			InsertOperation(row, 7, ObjectID, PartnerID > 0 ? PartnerID : 1, -1);
			InsertOperation(row, 8, ObjectToID, PartnerID > 0 ? PartnerID : 1, 1);
			ChangeStore(ObjectID, (int)row["GoodID"], -(double)row["Quantity"], (double)row["PriceIn"]);
			ChangeStore(ObjectToID, (int)row["GoodID"], (double)row["Quantity"], (double)row["PriceIn"]);
		}

		protected override void LoadedRows(DataTable rows)
		{
			object target = db.ExecuteScalar("SELECT ObjectID FROM operations WHERE OperType = 8 AND Acct = ? LIMIT 1", DocNumber);
			ObjectToID = ToInt(target);
		}

		protected override void DeleteSaved()
		{
			base.DeleteSaved();
			DataTable old = db.ExecuteDataset("SELECT ObjectID, GoodID, Qtty FROM operations WHERE OperType = 8 AND Acct = ?", "operations", DocNumber).Tables[0];
			foreach (DataRow r in old.Rows)
				ChangeStore(ToInt(r["ObjectID"]), ToInt(r["GoodID"]), -ToDouble(r["Qtty"]), 0);
			db.ExecuteNonQuery("DELETE FROM operations WHERE OperType = 8 AND Acct = ?", DocNumber);
		}
	}

	/// <summary>
	/// Payments of a document: PaymentTable holds the `payments` rows (Qtty, Type, Mode 1 = paid) that Save() writes.
	/// </summary>
	public partial class Payments
	{
		private readonly Database db;
		private readonly Configuration config;

		public Payments(Database db, Database dbRepl, Configuration config)
		{
			this.db = db;
			this.config = config;
			PaymentTable = new DataTable("payments");
			PaymentTable.Columns.Add("Acct", typeof(int));
			PaymentTable.Columns.Add("OperType", typeof(int));
			PaymentTable.Columns.Add("PartnerID", typeof(int));
			PaymentTable.Columns.Add("ObjectID", typeof(int));
			PaymentTable.Columns.Add("Qtty", typeof(double));
			PaymentTable.Columns.Add("Mode", typeof(int));
			PaymentTable.Columns.Add("Sign", typeof(int));
			PaymentTable.Columns.Add("Type", typeof(int));
			PaymentTable.Columns.Add("Date", typeof(DateTime));
			PaymentTable.Columns.Add("TransactionNumber", typeof(string));
		}

		public DataTable PaymentTable { get; private set; }

		internal void AddPayment(int acct, int operType, int partnerID, int objectID, double qtty, int mode, int sign, int type, DateTime date)
		{
			PaymentTable.Rows.Add(acct, operType, partnerID, objectID, qtty, mode, sign, type, date, "");
		}

		/// <summary>
		/// Writes the rows with a non-zero amount.
		/// </summary>
		public bool Save()
		{
			foreach (DataRow p in PaymentTable.Rows)
			{
				if (p["Qtty"] == DBNull.Value || (double)p["Qtty"] == 0) continue;
				DateTime date = p["Date"] == DBNull.Value ? DateTime.Today : ((DateTime)p["Date"]).Date;
				db.ExecuteNonQuery("INSERT INTO payments (Acct, OperType, PartnerID, Qtty, Mode, Sign, Date, UserID, ObjectID, UserRealTime, Type, TransactionNumber, EndDate) " +
					"VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
					p["Acct"], p["OperType"], p["PartnerID"], p["Qtty"], p["Mode"], p["Sign"], date, config.ActiveUserID, p["ObjectID"], DateTime.Now,
					p["Type"], p["TransactionNumber"], date);
			}
			return true;
		}
	}
}

// Stand-in for the warehouse program's data library: the namespace Telbebex.Common.CommonModule
// (the records of the nomenclatures - user, object, partner, good, VAT group - and the enums of
// price groups, good types, payment types and operation types). Enum spellings differ between
// the parts; members that mean the same thing share a value.
using System;

namespace Telbebex.Common.CommonModule
{
	/// <summary>
	/// Price group of a partner or object: which of the goods' PriceOut1..PriceOut10 applies.
	/// Pg2 is the default (retail) group.
	/// </summary>
	public enum GoodPriceGroup
	{
		Pg1 = 1, Pg2 = 2, Pg3 = 3, Pg4 = 4, Pg5 = 5, Pg6 = 6, Pg7 = 7, Pg8 = 8, Pg9 = 9, Pg10 = 10,
		Price1 = 1, Price2 = 2, Price3 = 3, Price4 = 4, Price5 = 5, Price6 = 6, Price7 = 7, Price8 = 8, Price9 = 9,
		pg0 = 1, PriceGroupA = 1, ГруппаЦенING1 = 1,
		Primary = 2, Trade = 2, Discex = 2
	}

	/// <summary>Users.UserLevel.</summary>
	public enum UserLevel
	{
		Guest = 0,
		Administrator = 3
	}

	/// <summary>
	/// Goods.Type.
	/// </summary>
	public enum GoodType
	{
		Material = 0,
		Service = 1, gtService = 1,
		FixedPrice = 2, gtFixedPrice = 2
	}

	/// <summary>
	/// Payments.Type (the PaymentTypes rows of the schema).
	/// </summary>
	public enum TPaymentType
	{
		Cash = 1, CASH = 1,
		BANK = 2,
		CARD = 3,
		FOREIGN = 4
	}

	/// <summary>
	/// Operations.OperType.
	/// </summary>
	public enum TOperType
	{
		ptDelivery = 1, WHPROPurch = 1,
		Sale = 2, otSale = 2, operSale = 2, ptSale = 2, WHPROSale = 2,
		ptWaste = 3,
		Fixing = 21,
		ProductionInput = 20,
		ProductionOutput = 23,
		WHPROWhTransfer = 7,
		WHPROWhTransferPlus = 8,
		ptWriteOff = 11,
		ptRequest = 12,
		ptOffer = 13,
		ptProformInvoice = 14,
		ptConsign = 15,
		ptOrder = 19, WHPROOrder = 19,
		ptDebitNote = 26,
		ptCreditNote = 27,
		ptRefund = 34
	}

	/// <summary>
	/// Partners.Type.
	/// </summary>
	public enum PartnerType
	{
		Client = 0, Customer = 0, Клиент = 0,
		Supplier = 1,
		Both = 2, ptCustomerSupplier = 2,
		Company = 3,
		ptProduction = 4
	}

	public partial struct TUser
	{
		public int ID;
		public string Code;
		public string Name;
		public string Name2;
		public int GroupID;
		public string Password;
		public UserLevel UserLevel;
		public string CardNumber;
		public bool IsVeryUsed;
		public int Deleted;
	}

	public partial struct TObject
	{
		public int ID;
		public string Code;
		public string Name;
		public string Name2;
		public GoodPriceGroup PriceGroup;
		public bool IsVeryUsed;
		public int GroupID;
		public int Deleted;
	}

	public partial struct TPartner
	{
		public int ID;
		public string Code;
		public string Company;
		public string Company2;
		public string MOL;
		public string MOL2;
		public string City;
		public string City2;
		public string Address;
		public string Address2;
		public string Phone;
		public string Phone2;
		public string Fax;
		public string email;
		public string TaxNo;
		public string Bulstat;
		public string BankName;
		public string BankCode;
		public string BankAcct;
		public string BankVATName;
		public string BankVATCode;
		public string BankVATAcct;
		public GoodPriceGroup PriceGroup;
		public double Discount;
		public PartnerType Type;
		public bool IsVeryUsed;
		public int UserID;
		public int GroupID;
		public int Deleted;
		public string CardNumber;
		public string Note1;
		public string Note2;
		public int PaymentDays;

		public string DisplayCompany { get { return Company; } set { Company2 = value; } }
		public string DisplayAddress { get { return Address; } set { Address2 = value; } }
	}

	public partial struct TGood
	{
		public int ID;
		public string Code;
		public string BarCode1;
		public string BarCode2;
		public string BarCode3;
		public string Catalog1;
		public string Catalog2;
		public string Catalog3;
		public string Name;
		public string Name2;
		public string Measure1;
		public string Measure2;
		public double Ratio;
		public double PriceIn;
		public double PriceOut1;
		public double PriceOut2;
		public double PriceOut3;
		public double PriceOut4;
		public double PriceOut5;
		public double PriceOut6;
		public double PriceOut7;
		public double PriceOut8;
		public double PriceOut9;
		public double PriceOut10;
		public double MinQtty;
		public double NormalQtty;
		public string Description;
		public GoodType Type;
		public bool IsRecipe;
		/// <summary>Goods.TaxGroup: the VAT group.</summary>
		public int VATGroupID;
		/// <summary>VAT rate of the good's VAT group as a fraction (0.2 for the group's 20 %).</summary>
		public double VATValue;
		public bool IsVeryUsed;
		public int GroupID;
		public int Deleted;
		/// <summary>Quantity in store of the object the goods were loaded for.</summary>
		public double Qtty;
		/// <summary>Price of the goods' display price group (Goods.DisplayPriceOut).</summary>
		public double PriceOut;

		public string DisplayName { get { return Name; } set { Name = value; } }
	}

	public partial struct TVATGroup
	{
		public int ID;
		public string Code;
		public string Name;
		public double VATValue;
	}

	/// <summary>
	/// Why a document failed to validate.
	/// </summary>
	public partial struct TInvalidData
	{
		public int RowIndex;
		public string ColumnName;
		public string Message;
	}
}

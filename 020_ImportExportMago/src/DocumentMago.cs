/*
 * Reads warehouse operations, invoices and partners from the GlobalData.WHPro database into nested
 * in-memory records, writes them out as prefixed XML files, and can map such XML back onto the
 * same classes through reflection. A caller sets mainOperationType plus either mainOperationNumber
 * (an operation Acct, or a partner ID for the partner syncs) or mainDocumentID (for invoices). It
 * then calls FillOperation, which appends one _Data record to the matching collection, and
 * WriteDocumentToXml, whose switch picks the writer for the same type. Each writer first stores
 * its namespace in the static ns field, which xmlObj and the final text patch both read. Import
 * fills the fields whose names equal the XML element names, using leading underscores in type
 * names to tell nested objects and lists from plain strings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Windows.Forms;
using Telbebex.CommonLibrary;
using JalreTia;
using JalreTia.Managers;
using System.Xml;
using Operations = JalreTia.Operations;

namespace ImportExportMago
{
	/// <summary>
	/// Holds one export job: the selection fields, the seven per-kind collections and the writer
	/// state. Nothing is reset between fills, so a second FillOperation on the same instance
	/// appends a second Data record, and the next write emits both records.
	/// </summary>
	public class DocumentMago
	{
		/// <summary>
		/// Prefix of the output file name in WriteDocumentToXml. On import it is set from the root
		/// node name; it then selects the collection field that ParseNode fills and the branch
		/// taken by CreateOperation.
		/// </summary>
		public string mainDocType;
		/// <summary>
		/// Selects the branch in both FillOperation and WriteDocumentToXml. It must hold the same
		/// value for both calls, otherwise the writer walks a collection that the fill never
		/// touched.
		/// </summary>
		public MIOperation mainOperationType;
		/// <summary>
		/// Holds the warehouse operation Acct for the order, sale, transfer and purchase fills, and
		/// the partner ID for the two partner syncs. The invoice fills overwrite it with the
		/// document's Acct, so the file name ends with that operation number.
		/// </summary>
		public int mainOperationNumber;
		/// <summary>
		/// ID of the documents row that the four invoice fills read; the other fills ignore it.
		/// </summary>
		public int mainDocumentID;

		/// <summary>
		/// Created at the start of each WriteDocumentToXml call and closed at its end. Every Write
		/// method assumes it is open and positioned at the document start.
		/// </summary>
		private XmlWriter xmlWriter = null;

		private Operations.OrderOperation _orderOperation;
		private Operations.SaleOperation _saleOperation;
		private Operations.WarehouseProOperation _operation;
		private string matchString;

		/// <summary>
		/// Path of the file last passed to LoadXML.
		/// </summary>
		private string processingFile;
		public string XmlDatabaseFolder;
		public string XmlFileName;
		/// <summary>
		/// Static, so every instance shares it. Each Write method assigns it before emitting
		/// anything, xmlObj reads it for every element, and WriteDocumentToXml uses it to locate
		/// the namespace declaration it patches.
		/// </summary>
		private static string ns = "";
		/// <summary>
		/// Public types nested directly in this class, cached by Import so that MyType can find
		/// list item types while ParseNode runs.
		/// </summary>
		private Type[] types;
		/// <summary>
		/// Element helper bound to the current xmlWriter; it is recreated together with the writer
		/// on each export.
		/// </summary>
		private xmlObj _xmlObj;

		/// <summary>
		/// Creates every collection up front, so the Fill methods and ParseNode can add records
		/// without null checks.
		/// </summary>
		public DocumentMago()
		{
			SaleOrd = new _SaleOrd();
			DeliveryNotes = new _DeliveryNotes();
			InventoryEntries = new _InventoryEntries();
			Customers = new _Customers();
			InvoiceSales = new _InvoceSales();
			InvoicePurchases = new _InvoicePurchases();
			InvoicePurchasesComplex = new _InvoicePurchasesComplex();
		}

		/// <summary>
		/// Same as the parameterless constructor, but also records the document type used for the
		/// file name and by CreateOperation.
		/// </summary>
		public DocumentMago(string DocType)
		{
			mainDocType = DocType;

			SaleOrd = new _SaleOrd();
			DeliveryNotes = new _DeliveryNotes();
			InventoryEntries = new _InventoryEntries();
			Customers = new _Customers();
			InvoiceSales = new _InvoceSales();
			InvoicePurchases = new _InvoicePurchases();
			InvoicePurchasesComplex = new _InvoicePurchasesComplex();
		}

		//MAGO DATA STRUCTURE
		public _SaleOrd SaleOrd;
		/// <summary>
		/// Filled by both FillDeliveryNotes (sales) and FillPurchase. WriteDeliveryNotes and
		/// WritePurchase both iterate it, so this one list feeds two output formats depending on
		/// mainOperationType.
		/// </summary>
		public _DeliveryNotes DeliveryNotes;
		/// <summary>
		/// Filled by FillInventoryEntries and read only by WriteInventoryEntries.
		/// </summary>
		public _InventoryEntries InventoryEntries;
		/// <summary>
		/// Holds both customers and suppliers. FillCustomers and FillSuppliers both add here and
		/// differ only in the CustSuppType code; WriteCustomers and WriteSuppliers both read this
		/// list.
		/// </summary>
		public _Customers Customers;
		/// <summary>
		/// Target of both FillInvoiceSales and FillInvoiceSalesComplex, and read by both sales
		/// invoice writers. Only the complex fill adds References rows.
		/// </summary>
		public _InvoceSales InvoiceSales;
		/// <summary>
		/// Simple purchase invoices, written by WriteInvoicePurchases.
		/// </summary>
		public _InvoicePurchases InvoicePurchases;
		/// <summary>
		/// Purchase invoices that span several operations and carry References rows, written by
		/// WriteInvoicePurchasesComplex.
		/// </summary>
		public _InvoicePurchasesComplex InvoicePurchasesComplex;

		/// <summary>
		/// Base of the seven collection wrappers; it holds only a Data list. The wrapper fields of
		/// DocumentMago are named after XML root elements, and Import uses that name to find the
		/// right wrapper.
		/// </summary>
		public class Document
		{
			public __Data Data;

			public Document()
			{
				// Created eagerly because ParseNode casts the existing list to IList and adds to
				// it; it never creates the list itself.
				Data = new __Data();
			}
		}
		/// <summary>
		/// These empty subclasses only give each collection its own type name; all behaviour comes
		/// from Document.
		/// </summary>
		public class _SaleOrd : Document { }
		public class _DeliveryNotes : Document { }
		public class _InventoryEntries : Document { }
		public class _Customers : Document { }
		public class _InvoceSales : Document { }
		public class _InvoicePurchases : Document { }
		public class _InvoicePurchasesComplex : Document { }

		/// <summary>
		/// Naming convention used by the reflection importer. A type whose name starts with two
		/// underscores is handled as a list, and the item type is looked up as the element name
		/// with one underscore prefixed, so a Data element maps to _Data.
		/// </summary>
		public class __Data : List<_Data> { }

		/// <summary>
		/// One exported document or partner record. Only the sections set by the chosen Fill method
		/// carry values. The writer for that kind reads its own section, Detail and, for complex
		/// invoices, References.
		/// </summary>
		public class _Data
		{
			public _Data._SaleOrder SaleOrder;
			public _Data._SaleDocument SaleDocument;
			public _Detail Detail;
			public _Data._InventoryEntries InventoryEntries;
			public _Data._CustomersSuppliers CustomersSuppliers;
			public _Options Options;
			public _Data._PurchaseDocument PurchaseDocument;
			public _References References;
			public string OtherBranches;
			public string NaturalPerson;
			public string Notes;

			public _Data()
			{
				// Every nested object is created here for two reasons. ParseNode descends into the
				// current value of non-list fields instead of creating one, and the Fill methods
				// assign straight into these sections.
				Detail = new _Detail();

				SaleOrder = new _Data._SaleOrder();
				SaleDocument = new _Data._SaleDocument();
				InventoryEntries = new _Data._InventoryEntries();
				CustomersSuppliers = new _Data._CustomersSuppliers();
				Options = new _Options();
				PurchaseDocument = new _Data._PurchaseDocument();

				References = new _References();
			}
			/// <summary>
			/// All header kinds share _DocumentHead, so a Data record can carry a sale, order,
			/// inventory or purchase header with the same field set. The distinct class names keep
			/// the XML element names mappable by reflection.
			/// </summary>
			public class _SaleOrder : _DocumentHead { }
			public class _SaleDocument : _DocumentHead { }
			public class _InventoryEntries : _DocumentHead { }
			/// <summary>
			/// Partner section built on _Company, the customer and supplier master layout.
			/// </summary>
			public class _CustomersSuppliers : _Company{ }
			public class _PurchaseDocument : _DocumentHead { }
		}

		/// <summary>
		/// Flat header shared by all document kinds, with fields grouped by the section that uses
		/// them. Every field is text because the Fill methods store values already formatted, for
		/// example dates as yyyy-MM-dd. Fields left unset stay null; a writer that lists them still
		/// emits an element with no content.
		/// </summary>
		public class _DocumentHead
		{
			//Section Document

			public string DocNo;
			public string DocumentDate;
			public string CustSupp;
			public string OurReference;
			public string YourReference;
			public string Payment;
			public string PostingDate;
			public string Currency;
			public string Issued;
			public string SaleDocId;


			//Section SaleOrder
			public string InternalOrdNo;
			public string ExternalOrdNo;
			public string OrderDate;
			public string ExpectedDeliveryDate;
			public string ConfirmedDeliveryDate;
			public string Customer;
			public string AreaManager;
			public string SaleOrdId;
			public string CompulsoryDeliveryDate;
			public string ShipToAddress;
			public string TBGuid;


			//Section InventoryEntries

			public string InvRsn;
			public string StubBook;
			public string CustSuppType;
			public string CustCode;
			public string Supplier;
			public string PreprintedDocNo;
			public string StoragePhase1;
			public string Specificator1Type;
			public string CustomerPhase1;
			public string SupplierPhase1;
			public string StoragePhase2;
			public string Specificator2Type;
			public string CustomerPhase2;
			public string SupplierPhase2;
			public string FixingDate;
			public string FixingIsManual;
			public string Fixing;
			public string Notes;
			public string EntryId;
			public string Job;
			public string PostedToCostAccounting;
			public string CostCenter;
			public string JobTicketNo;
			public string JobTicketId;
			public string PickingListNo;
			public string ReceiptPhase1;
			public string CancelPhase1;
			public string UsePhase2;
			public string ReceiptPhase2;
			public string CancelPhase2;
			public string ProductLine;
			public string LastSubId;
			public string AccrualDate;
			public string CorrectionEntry;
			public string ClosingEntry;
			public string CIGCorrEntryID;
			public string EntryIDLoadVariation;
			public string ManufacturingCostCorrection;
			public string AutomaticInvValueOnly;
			public string FromManufacturing;
			public string ExtAccTransID;
			public string TBCreated;
			public string TBModified;


			//Section PurchaseDocument
			public string PurchaseDocId;
			public string SupplierDocNo;
			public string SupplierDocDate;
			public string ConfInvRsn;
			public string ConformingStorage1;

		}

		/// <summary>
		/// Customer or supplier master record. Nested reference tables use the same layout as the
		/// document classes: a wrapper whose field is a __X list of _X rows. The partner writers
		/// export only the scalar fields they list.
		/// </summary>
		public class _Company
		{
			public string CustSuppType;
			public string CustSupp;
			public string CompanyName;
			public string TaxIdNumber;
			public string FiscalCode;

			public _Account Account;

			public string Address;
			public string ZIPCode;
			public string City;
			public string County;
			public string Country;
			public string Telephone1;
			public string Telephone2;
			public string Telex;
			public string Fax;
			public string Internet;
			public string EMail;
			public string ISOCountryCode;
			public string SIACode;
			public string ContactPerson;
			public string TitleCode;
			public string NaturalPerson;
			public string Language;
			public string PriceList;

			public _CustomerBank CustomerBank;
			public _PymtTerm PymtTerm;


			public string CACheck;
			public string IBAN;
			public string IBANIsManual;
			public string CA;
			public string CIN;
			public string Currency;
			public string SendDocumentsTo;
			public string PaymentAddress;
			public string ShipToAddress;
			public string Disabled;
			public string Notes;
			public string WorkingTime;
			public string CompanyBank;
			public string Discount1;
			public string Discount2;
			public string DiscountFormula;
			public string ExternalCode;
			public string CompanyCA;
			public string Presentation;
			public string CustomerCompanyCA;
			public string DDCustSupp;
			public string PrivacyStatement;

			public _Supplier Supplier;


			public string DocumentSendingType;
			public string IsDummy;
			public string InTaxLists;
			public string ChambOfCommRegistrNo;
			public string WorkingPosition;
			public string CustSuppKind;
			public string TaxOffice;
			public string Storage;
			public string CostCenter;
			public string Job;
			public string InsertionDate;
			public string PrivacyStatementPrintDate;
			public string Region;
			public string MailSendingType;
			public string OldCustSupp;
			public string CompanyRegistrNo;
			public string FactoringCA;
			public string NoBlackList;
			public string TBGuid;
			public string TBCreated;
			public string TBModified;
			public string LinkedCustSupp;
			public string Payment;

			public _Company()
			{
				// Sub-objects are created up front for the same reflection reason as in _Data:
				// ParseNode fills existing objects rather than creating them.
				Account = new _Account();
				CustomerBank = new _CustomerBank();
				PymtTerm = new _PymtTerm();
				Supplier = new _Supplier();
			}

			/// <summary>
			/// Wrapper whose only field is the partner's chart-of-accounts list.
			/// </summary>
			public class _Account
			{
				public __ChartOfAccounts ChartOfAccounts;
				public _Account()
				{
					ChartOfAccounts = new __ChartOfAccounts();
				}
			}
			/// <summary>
			/// List form of _ChartOfAccounts; the leading double underscore is what makes
			/// IsMyTypeList treat it as a list.
			/// </summary>
			public class __ChartOfAccounts : List<_ChartOfAccounts> { }
			public class _ChartOfAccounts
			{
				public string Account;
				public string Description;
				public string CodeType;
				public string PostableInJE;
				public string Ledger;
				public string Notes;
				public string Disabled;
				public string PostableInCostAcc;
				public string DebitCreditSign;
				public string UoM;
				public string CostCentersDistribution;
				public string JobsDistribution;
				public string DirectCost;
				public string FullCost;
				public string InCurrency;
				public string Currency;
				public string DeferralsAccount;
				public string DeferralsDays;
				public string AccrualsAccount;
				public string AccrualsDays;
				public string CostAccAccountGroup;
				public string TBGuid;
				public string TBCreated;
				public string TBModified;
			}


			/// <summary>
			/// Country code table wrapper in the same wrapper-plus-list layout.
			/// </summary>
			public class _ISOCountryCode
			{
				public __ISOCountryCodes ISOCountryCodes;
				public _ISOCountryCode()
				{
					ISOCountryCodes = new __ISOCountryCodes();
				}
			}
			public class __ISOCountryCodes : List<_ISOCountryCodes> { }
			public class _ISOCountryCodes
			{
				public string ISOCountryCode;
				public string Description;
				public string Language;
				public string Currency;
				public string NumberFormat;
				public string DateFormat;
				public string TimeFormat;
				public string SimplifiedIntrastat;
				public string EUCountry;
				public string CountryCode;
				public string BlackList;
				public string TBGuid;
				public string TBCreated;
				public string TBModified;
			}


			/// <summary>
			/// Wrapper for the partner's bank list; the list is created in the constructor so rows
			/// can be added directly.
			/// </summary>
			public class _CustomerBank
			{
				public __Banks Banks;
				public _CustomerBank()
				{
					Banks = new __Banks();
				}
			}
			public class __Banks : List<_Banks> { }
			public class _Banks
			{
				public string ABI;
				public string CAB;
				public string Bank;
				public string IsACompanyBank;
				public string Description;
				public string Account;
				public string Counter;
				public string Address;
				public string ZIPCode;
				public string County;
				public string City;
				public string Country;
				public string SIACode;
				public string Swift;
				public string Agency;
				public string Branch;
				public string PreferredCA;
			}


			/// <summary>
			/// Wrapper for the partner's payment terms list, in the same layout.
			/// </summary>
			public class _PymtTerm
			{
				public __PaymentTerms PaymentTerms;
				public _PymtTerm()
				{
					PaymentTerms = new __PaymentTerms();
				}
			}
			public class __PaymentTerms : List<_PaymentTerms> { }
			public class _PaymentTerms
			{
				public string Payment;
				public string Description;

				public string InstallmentType;
				public string NoOfInstallments;
				public string FirstPaymentDays;
				public string FixedDay;
				public string FixedDayRounding;
				public string DaysBetweenInstallments;
				public string DueDateType;
				public string ExcludedMonth1;
				public string ExcludedMonth2;
				public string DeferredDayMonth1;
				public string DeferredDayMonth2;
				public string AtSight;
				public string BusinessYear;
				public string TaxInstallment;
				public string CollectionCharges;
				public string Discount1;
				public string Discount2;
				public string DiscountFormula;
				public string Notes;
				public string Disabled;
				public string PercInstallment;
				public string CreditCard;
				public string IntrastatCollectionType;
				public string TBGuid;
				public string TBCreated;
				public string TBModified;
			}


			/// <summary>
			/// Currency table wrapper in the same layout.
			/// </summary>
			public class _Currency
			{
				public __Currencies Currencies;
				public _Currency()
				{
					Currencies = new __Currencies();
				}
			}
			public class __Currencies : List<_Currencies> { }
			public class _Currencies
			{
				public string Currency;
				public string Description;
				public string InternationalCode;
				public string Symbol;
				public string AmountRoundingDigit;
				public string AmountRoundingType;
				public string Notes;
				public string Disabled;
				public string TaxAmountRoundingDigit;
				public string TaxAmountRoundingType;
				public string NoOfDecimals;
				public string IsEUCurrency;
				public string TBGuid;
				public string TBCreated;
				public string TBModified;
			}


			/// <summary>
			/// Wrapper holding a list of reduced partner rows.
			/// </summary>
			public class _Supplier
			{
				public __CustomersSuppliers CustomersSuppliers;
				public _Supplier()
				{
					CustomersSuppliers = new __CustomersSuppliers();
				}
			}
			public class __CustomersSuppliers : List<_CustomersSuppliers> { }
			/// <summary>
			/// Reduced partner row that carries only identification, address and payment fields.
			/// </summary>
			public class _CustomersSuppliers
			{
					public string CustSuppType;
					public string CustSupp;
					public string CompanyName;
					public string TaxIdNumber;
					public string FiscalCode;
					public string Address;
					public string ZIPCode;
					public string County;
					public string Country;
					public string Fax;
					public string EMail;
					public string Payment;
					public string ExternalCode;
			}
		}

		/// <summary>
		/// Commercial options for the partner. TaxCode is a wrapper object whose own TaxCode field
		/// holds the list of tax code rows.
		/// </summary>
		public class _Options
		{
			public string CustSuppType;
			public string Customer;
			public string Category;
			public string CommissionCtg;
			public string Area;
			public string Salesperson;
			public string AreaManager;
			public string IsAPrivatePerson;
			public string SuspendedTax;
			public string ExemptFromTax;

			public ____TaxCode TaxCode;
			/// <summary>
			/// Wrapper class; its list is created in the constructor so it is never null.
			/// </summary>
			public class ____TaxCode
			{
				public __TaxCode TaxCode;
				public ____TaxCode()
				{
					TaxCode = new __TaxCode();
				}
			}
			public class __TaxCode : List<_TaxCode> { }
			public class _TaxCode
			{
				public string TaxCode;
				public string Description;
				public string Perc;
				public string UndeductiblePerc;
				public string DistributionPerc;
				public string InProRataTurnover;
				public string InPlafondTurnover;
				public string InExportPlafond;
				public string ProRataExempt;
				public string PlafondType;
				public string ExemptInvoice;
				public string Notes;
				public string Disabled;
				public string NoChargesDistribution;
				public string NoTaxableAmount;
				public string NoIntrastat;
				public string FarmerTaxPerc;
				public string Exempt;
				public string NonTaxable;
				public string LetterForFiscalPrinter;
				public string TravelAgencyVAT;
				public string TravelExtraUE;
				public string ReverseCharge;
				public string PurchaseType;
				public string BuyerObligedToPayTax;
				public string UseSecondLumpSumRate;
				public string FixedAssets;
				public string BlackListExempt;
				public string BlackListNonTaxable;
				public string TBCreated;
				public string TBModified;
			}

			public string GoodsOffset;
			public string ServicesOffset;
			public string Blocked;
			public string OpenedAdmCases;
			public string OpenedAdmCasesAmount;
			public string DebitFreeSamplesTaxAmount;
			public string Port;
			public string Carrier1;
			public string Carrier2;
			public string Carrier3;
			public string MaxOrderValue;
			public string MaxOrderedValue;
			public string MaximumCredit;
			public string LastDocNo;
			public string LastDocDate;
			public string LastDocTotal;
			public string LastPaymentTerm;
			public string DeclarationOfIntentNo;
			public string DeclarationOfIntentDate;
			public string DeclarationOfIntentOurNo;
			public string InvoicingGroup;
			public string FreeOfChargeLevel;
			public string CashOnDeliveryLevel;
			public string NoCarrierCharges;
			public string PackCharges;
			public string ShippingCharges;
			public string ChargesPercOnTotAmt;
			public string ShowPricesOnDN;
			public string OneInvoicePerDN;
			public string GroupItems;
			public string GroupBills;
			public string Package;
			public string Transport;
			public string ReferencesPrintType;
			public string CashOrderCharges;
			public string DebitStampCharges;
			public string DebitCollectionCharges;
			public string GroupOrders;
			public string LotSelection;
			public string LotOverbook;
			public string GroupCostAccounting;
			public string ReqForPymtThreshold;
			public string ReqForPymtLastLevel;
			public string ReqForPymtLastDate;
			public string NoOfMaxLevelReqForPymt;
			public string UseReqForPymt;
			public string NoPrintDueDate;
			public string InvoicingCustomer;
			public string Priority;
			public string Variant;
			public string OneInvoicePerOrder;
			public string Shipping;
			public string PenalityPerc;
			public string WithholdingTaxManagement;
			public string WithholdingTaxPerc;
			public string WithholdingTaxBasePerc;
			public string ExcludedFromWEEE;
			public string MaxOrderValueCheckType;
			public string MaxOrderedValueCheckType;
			public string MaximumCreditCheckType;
			public string DeclarationOfIntentDueDate;
			public string OneDocumentPerPL;
			public string TBCreated;
			public string TBModified;

			/// <summary>
			/// Creates the tax code wrapper so that its list exists before anything adds to it.
			/// </summary>
			public _Options()
			{
				TaxCode = new ____TaxCode();
			}
		}

		/// <summary>
		/// Line container. DetailRow is the list the writers iterate, producing one DetailRow
		/// element per line.
		/// </summary>
		public class _Detail
		{
			public __DetailRow DetailRow;

			public _Detail()
			{
				DetailRow = new __DetailRow();
			}
		}

		public class __DetailRow : List<_DetailRow> { }

		/// <summary>
		/// One document line. The sale writers read the first group of fields and the purchase
		/// writers read PurchaseDocId with the same pricing fields. Only WriteInventoryEntries uses
		/// the long inventory group and the nested Items.
		/// </summary>
		public class _DetailRow
		{
			//Section Document
			public string SaleDocId;
			public string Line;
			public string Position;
			public string LineType;
			public string Description;
			public string Item;
			public string UoM;
			public string Qty;
			public string UnitValue;
			public string DiscountFormula;
			public string DiscountAmount;


			//Section SaleOrder

			public string SaleOrdId;
			public string Notes;

			//Section InventoryEntries
			public _Items Items;
			public string PostingDate;
			public string InternalIdNo;
			public string ExternalIdNo;
			public string Department;
			public string AdditionalQty1;
			public string AdditionalQty2;
			public string AdditionalQty3;
			public string Discount1;
			public string Discount2;
			public string LineAmount;
			public string OrderId;
			public string OrderLine;
			public string BoLId;
			public string BoLLine;
			public string BoLSubId;
			public string AdditionalQty4;
			public string Lot;
			public string Job;
			public string CostCenter;
			public string CostAccAccount;
			public string MOId;
			public string MONo;
			public string RtgStep;
			public string Alternate;
			public string AltRtgStep;
			public string MOCompLine;
			public string DocumentType;
			public string OrderType;
			public string EntryId;
			public string ExternalLineReference;
			public string Temporary;
			public string Location;
			public string Variant;
			public string Drawing;
			public string ProductLine;
			public string ProdJobId;
			public string ProdJobNo;
			public string SubId;
			public string AccrualDate;
			public string VariationInvEntryID;
			public string VariationInvEntrySubID;
			public string LineCost;
			public string ManufacturingCorrection;
			public string VariationExternalID;
			public string EntryTypeForLFBatchEval;
			public string ManufacturingProcCost;
			public string BaseUoMQty;
			public string NonConformityReason;
			public string ActualRetailPrice;
			public string ActualRetailPriceWithTax;
			public string BKQty;
			public string BKInitialCost;
			public string BKLineCost;
			public string BKUnitValue;
			public string BKLineAmount;
			public string InvRsn;
			public string ActionOnLifoFifo;
			public string LifoFifo_LineSource;
			public string ManufacturingDeletion;
			public string ReceiptBatchId;
			public string TBCreated;
			public string TBModified;



			//Section PurchaseDocument
			public string PurchaseDocId;

			public _DetailRow()
			{
				// Items is created here so FillInventoryEntries can add its item record directly.
				Items = new _Items();
			}
		}

		/// <summary>
		/// Links a document to other documents; only the two complex invoice fills add rows.
		/// </summary>
		public class _References
		{
			public __ReferencesRow ReferencesRow;
			public _References()
			{
				ReferencesRow = new __ReferencesRow();
			}
		}

		public class __ReferencesRow : List<_ReferencesRow> { }

		/// <summary>
		/// One reference row. In the complex fills, the rows that point at operations carry the
		/// Acct padded to ten digits as DocumentNumber.
		/// </summary>
		public class _ReferencesRow
		{
			public string PurchaseDocId;
			public string SaleDocId;
			public string Line;
			public string DocumentId;
			public string DocumentType;
			public string DocumentDate;
			public string DocumentNumber;
			public string ReferenceIsAuto;
			public string TypeReference;
		}

		/// <summary>
		/// Item master data embedded in an inventory line. WriteInventoryEntries outputs only Item,
		/// Description, IsGood, TaxCode, Disabled and Nature.
		/// </summary>
		public class _Item
		{
			public string Item;
			public string Description;
			public string IsGood;
			public string TaxCode;
			public string BaseUoM;
			public string BasePrice;
			public string Discount1;
			public string ItemType;
			public string CommodityCtg;
			public string HomogeneousCtg;
			public string CommissionCtg;
			public string SaleOffset;
			public string PurchaseOffset;
			public string UseSerialNo;
			public string Disabled;
			public string Nature;
			public string ConsuptionOffset;
			public string CostCenter;
			public string Job;
		}

		public class __Item : List<_Item> { }
		/// <summary>
		/// Item wrapper for an inventory line. It holds the Items list plus PriceLists, which the
		/// writer emits after the item records.
		/// </summary>
		public class _Items
		{
			public __Item Items;
			public string PriceLists;
			public _Items()
			{
				Items = new __Item();
			}
		}

		public void Export(string FolderToWrite)
		{

		}

		


		//MAGO OPERATIONS
		public void FillOperation()
		{
			// Dispatches on mainOperationType to the method that reads the source rows and appends
			// one record to the matching collection; a value not listed here adds nothing.
			// Purchase goes to FillPurchase, which stores its record in DeliveryNotes.
			switch (mainOperationType)
			{
				case MIOperation.Purchase:
					FillPurchase();
					break;
				case MIOperation.Sale:
					FillDeliveryNotes();
					break;
				case MIOperation.Transfer:
					FillInventoryEntries();
					break;
				case MIOperation.ReceivedInvoice:
					FillInvoicePurchases();
					break;
				case MIOperation.Order:
					FillSaleOrder();
					break;
				case MIOperation.Invoice:
					FillInvoiceSales();
					break;
				case MIOperation.SyncCustomers:
					FillCustomers();
					break;
				case MIOperation.SyncSuppliers:
					FillSuppliers();
					break;
				case MIOperation.ComplexInvoicePurchase:
					FillInvoicePurchasesComplex();
					break;
				case MIOperation.ComplexInvoiceSale:
					FillInvoiceSalesComplex();
					break;
			}
		}
		/// <summary>
		/// Builds one sale-order record for the order whose Acct is mainOperationNumber. The header
		/// comes from the loaded operation, and there is one detail row per operations row of that
		/// order; the operation object is then cleared.
		/// </summary>
		private void FillSaleOrder()
		{
			Operations.OrderOperation _order = new JalreTia.Operations.OrderOperation(GlobalData.WHPro);
			// Loads the order header, which supplies the DocDate and PartnerID used below.
			_order.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.WHPROOrder, mainOperationNumber);

			_Data data = new _Data();

			//Section SaleOrder
			data.SaleOrder.InternalOrdNo = mainOperationNumber.ToString().PadLeft(10, '0');
			// Order numbers are the Acct left-padded with zeros to ten characters, so 42 becomes
			// 0000000042. A number longer than ten digits is kept whole, because PadLeft never
			// truncates.
			data.SaleOrder.ExternalOrdNo = mainOperationNumber.ToString().PadLeft(10, '0');
			// Every order date comes from the document date in yyyy-MM-dd form; the time part is
			// dropped.
			data.SaleOrder.OrderDate = _order.DocDate.ToString("yyyy-MM-dd");
			data.SaleOrder.ExpectedDeliveryDate = _order.DocDate.ToString("yyyy-MM-dd");
			data.SaleOrder.ConfirmedDeliveryDate = _order.DocDate.ToString("yyyy-MM-dd");
			// GetPartnerCode moves the shared partners navigator to this partner and returns its
			// Code.
			data.SaleOrder.Customer = GetPartnerCode(_order.baseOperation.PartnerID);
			data.SaleOrder.OurReference = "";
			data.SaleOrder.YourReference = "";
			data.SaleOrder.Payment = "";
			data.SaleOrder.Currency = "";
			data.SaleOrder.AreaManager = "";
			data.SaleOrder.SaleOrdId = "";
			data.SaleOrder.CompulsoryDeliveryDate = _order.DocDate.ToString("yyyy-MM-dd");
			data.SaleOrder.ShipToAddress = "";
			// Fixed GUID text copied into every record of this kind; it is not generated per
			// document.
			data.SaleOrder.TBGuid = "{B4BDA853-3441-4761-AA5C-C34787B0CD09}";


			//Section Detail

			DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, CurrencyID, Discount, Note FROM operations a WHERE OperType = " + (int)MIOperation.Order + " AND Acct = " + mainOperationNumber, "operations").Tables[0];
			// Line numbers start at 1 and follow the order of the returned rows.
			int counter = 0;
			foreach (DataRow dr in dt.Rows)
			{
				counter++;

				_DetailRow detailItem = new _DetailRow();
				detailItem.Line = counter.ToString();
				detailItem.Position = detailItem.Line;
				detailItem.LineType = "3538947";
				// GetGoodCode positions the shared goods navigator on this good. The next two
				// lines read Name and Measure1 from that same current good, so they must stay
				// after this call.
				detailItem.Item = GetGoodCode(Convert.ToInt32(dr["GoodID"]));
				detailItem.Description = GlobalData.WHPro.goods.Good.Name;
				detailItem.UoM = GlobalData.WHPro.goods.Good.Measure1;
				// Quantities are formatted with seven decimals, using the decimal separator of the
				// current culture.
				detailItem.Qty = Convert.ToDouble(dr["Quantity"]).ToString("0.0000000");

				// Rebuilds the undiscounted unit price from the stored net price as PriceOut / (1
				// - Discount/100). With PriceOut 90 and Discount 10 this gives 90 / 0.9 =
				// 100.0000000. A Discount of 100 divides by zero, which in double arithmetic gives
				// infinity rather than an exception.
				detailItem.UnitValue = (Convert.ToDouble(dr["PriceOut"]) / (1 - Convert.ToDouble(dr["Discount"]) / 100)).ToString("0.0000000");
				// The discount percentage itself is exported as the discount formula, so 10
				// becomes 10.0000000.
				detailItem.DiscountFormula = (Convert.ToDouble(dr["Discount"])).ToString("0.0000000");
				// Line discount is Qty times (gross unit value minus net price). With Qty 3,
				// UnitValue 100 and PriceOut 90 this is 3 × 10 = 30.0000000. UnitValue is parsed
				// back from its seven-decimal text, so the rounded value is the one used.
				detailItem.DiscountAmount = ((Convert.ToDouble(dr["Quantity"])) * (Convert.ToDouble(detailItem.UnitValue) - Convert.ToDouble(dr["PriceOut"]))).ToString("0.0000000");
				detailItem.SaleOrdId = "";
				detailItem.Notes = dr["Note"].ToString();

				data.Detail.DetailRow.Add(detailItem);
			}

			// Adds the finished record to the collection created in the constructor.
			SaleOrd.Data.Add(data);
			// Clears the operation object once all of its values have been copied out.
			_order.Clear();
		}

		/// <summary>
		/// Builds one delivery-note record for the sale whose Acct is mainOperationNumber, using
		/// the same line pricing as the sale order, and adds it to DeliveryNotes.
		/// </summary>
		private void FillDeliveryNotes()
		{
			Operations.WarehouseProOperation _operation = new Operations.SaleOperation(GlobalData.WHPro);
			// Loads the sale header for DocDate, PartnerID and ObjectID.
			_operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.WHPROSale, mainOperationNumber);

			_Data data = new _Data();

			//Section SaleDocument
			data.SaleDocument.DocNo = mainOperationNumber.ToString().PadLeft(10, '0');
			data.SaleDocument.DocumentDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.SaleDocument.CustSupp = GetPartnerCode(_operation.baseOperation.PartnerID);
			data.SaleDocument.OurReference = "";
			data.SaleDocument.YourReference = "";
			data.SaleDocument.Payment = "";
			data.SaleDocument.PostingDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.SaleDocument.Currency = "";
			data.SaleDocument.InvRsn = "0200";
			// The storage code comes from the sale's warehouse object, read through the shared
			// objects navigator.
			data.SaleDocument.ConformingStorage1 = GetObjectCode(_operation.baseOperation.ObjectID);
			data.SaleDocument.Issued = "true";
			data.SaleDocument.SaleDocId = "";
			data.SaleDocument.TBGuid = "{BBDECE15-52FE-48CF-9CC9-6B1A2999320F}";


			//Section Detail
			DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, CurrencyID, Discount, Note FROM operations a WHERE OperType = " + (int)MIOperation.Sale + " AND Acct = " + mainOperationNumber, "operations").Tables[0];
			int counter = 0;
			foreach (DataRow dr in dt.Rows)
			{
				counter++;

				_DetailRow detailItem = new _DetailRow();
				detailItem.SaleDocId = "";
				detailItem.Line = counter.ToString();
				detailItem.LineType = "3538947";
				detailItem.Item = GetGoodCode(Convert.ToInt32(dr["GoodID"]));
				detailItem.Description = GlobalData.WHPro.goods.Good.Name;
				detailItem.UoM = GlobalData.WHPro.goods.Good.Measure1;
				detailItem.Qty = Convert.ToDouble(dr["Quantity"]).ToString("0.0000000");

				// Same gross price rebuild as in FillSaleOrder, PriceOut / (1 - Discount/100),
				// followed by the same discount amount formula.
				detailItem.UnitValue = (Convert.ToDouble(dr["PriceOut"]) / (1 - Convert.ToDouble(dr["Discount"])/100)).ToString("0.0000000");
				detailItem.DiscountFormula = (Convert.ToDouble(dr["Discount"])).ToString("0.0000000");
				detailItem.DiscountAmount = ((Convert.ToDouble(dr["Quantity"])) * (Convert.ToDouble(detailItem.UnitValue)- Convert.ToDouble(dr["PriceOut"]))).ToString("0.0000000");


				data.Detail.DetailRow.Add(detailItem);
			}

			// Added to DeliveryNotes, which WriteDeliveryNotes reads when mainOperationType is
			// Sale.
			DeliveryNotes.Data.Add(data);

			_operation.Clear();
		}

		/// <summary>
		/// Builds one inventory-entry record for a transfer, with a full item record embedded in
		/// each line, and adds it to InventoryEntries.
		/// </summary>
		private void FillInventoryEntries()
		{
			Operations.WarehouseProOperation _operation = new Operations.TransferOperation(GlobalData.WHPro);
			_operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.WHPROWhTransfer, mainOperationNumber);
            // The first load, as a WHPROWhTransfer operation, supplies the object captured in
            // destID. Because it is captured before the second load, StoragePhase1 keeps this
            // value whatever the second load leaves in baseOperation.
            int destID = _operation.baseOperation.ObjectID;
			// Loads the same Acct again as a WHPROWhTransferPlus operation. Its ObjectID becomes
			// StoragePhase2, and its DocDate feeds every date below.
			_operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.WHPROWhTransferPlus, mainOperationNumber);

			_Data data = new _Data();

			// Fixed codes such as the reason, type and specificator values are copied as they
			// stand for every transfer.
			data.InventoryEntries.InvRsn = "0020";
			data.InventoryEntries.StubBook = "";
			// Header dates use yyyy-MM-dd, while TBCreated, TBModified and the line dates below
			// also include HH:mm:ss.
			data.InventoryEntries.PostingDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.InventoryEntries.CustSuppType = "6094850";
			data.InventoryEntries.CustCode = "";
			data.InventoryEntries.Supplier = "";
			data.InventoryEntries.PreprintedDocNo = "";
			data.InventoryEntries.DocNo = mainOperationNumber.ToString().PadLeft(10, '0');
			data.InventoryEntries.DocumentDate = _operation.DocDate.ToString("yyyy-MM-dd");
            data.InventoryEntries.StoragePhase1 = GetObjectCode(destID);
			data.InventoryEntries.Specificator1Type = "6750211";
			data.InventoryEntries.CustomerPhase1 = "";
			data.InventoryEntries.SupplierPhase1 = "";
            data.InventoryEntries.StoragePhase2 = GetObjectCode(_operation.baseOperation.ObjectID);
			data.InventoryEntries.Specificator2Type = "6750211";
			data.InventoryEntries.CustomerPhase2 = "";
			data.InventoryEntries.SupplierPhase2 = "";
			data.InventoryEntries.Currency = "";
			data.InventoryEntries.FixingDate = "";
			data.InventoryEntries.FixingIsManual = "false";
			data.InventoryEntries.Fixing = "";
			data.InventoryEntries.Notes = "";
			data.InventoryEntries.EntryId = "";
			data.InventoryEntries.Job = "";
			data.InventoryEntries.PostedToCostAccounting = "false";
			data.InventoryEntries.CostCenter = "";
			data.InventoryEntries.JobTicketNo = "";
			data.InventoryEntries.JobTicketId = "";
			data.InventoryEntries.PickingListNo = "";
			data.InventoryEntries.ReceiptPhase1 = "false";
			data.InventoryEntries.CancelPhase1 = "false";
			data.InventoryEntries.UsePhase2 = "true";
			data.InventoryEntries.ReceiptPhase2 = "true";
			data.InventoryEntries.CancelPhase2 = "true";
			data.InventoryEntries.ProductLine = "";
			data.InventoryEntries.LastSubId = "";
			data.InventoryEntries.AccrualDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.InventoryEntries.CorrectionEntry = "false";
			data.InventoryEntries.ClosingEntry = "false";
			data.InventoryEntries.CIGCorrEntryID = "";
			data.InventoryEntries.EntryIDLoadVariation = "";
			data.InventoryEntries.ManufacturingCostCorrection = "false";
			data.InventoryEntries.AutomaticInvValueOnly = "false";
			data.InventoryEntries.FromManufacturing = "false";
			data.InventoryEntries.TBGuid = "{941E54BB-74CD-4898-BC1A-DA0010176D48}";
			data.InventoryEntries.ExtAccTransID = "";
			// Header creation and modification stamps both come from the document date.
			data.InventoryEntries.TBCreated = _operation.DocDate.ToString("yyyy-MM-dd HH:mm:ss");
			data.InventoryEntries.TBModified = _operation.DocDate.ToString("yyyy-MM-dd HH:mm:ss");


			//Section Detail

			DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, CurrencyID, Discount, Note, Lot, UserRealTime FROM operations a WHERE OperType = " + (int)MIOperation.Transfer + " AND Acct = " + mainOperationNumber, "operations").Tables[0];
			int counter = 0;
			foreach (DataRow dr in dt.Rows)
			{
				counter++;

				_DetailRow detailItem = new _DetailRow();



				// Each line carries its own item record built from the good. GetGoodCode must run
				// first so that Name and Measure1 refer to this good.
				_Item item = new _Item();
				item.Item = GetGoodCode(Convert.ToInt32(dr["GoodID"]));
				item.Description = GlobalData.WHPro.goods.Good.Name;
				item.IsGood = "true";
				item.TaxCode = "20";
				item.BaseUoM = GlobalData.WHPro.goods.Good.Measure1;
				item.BasePrice = "";
				item.Discount1 = "";
				item.ItemType = "";
				item.CommodityCtg = "";
				item.HomogeneousCtg = "";
				item.CommissionCtg = "";
				item.SaleOffset = "";
				item.PurchaseOffset = "";
				item.UseSerialNo = "false";
				item.Disabled = "false";
				item.Nature = "22413314";
				item.ConsuptionOffset = "";
				item.CostCenter = "";
				item.Job = "";

				detailItem.Items.Items.Add(item);
				// Line posting and accrual dates reuse the header operation's DocDate, including
				// the time.
				detailItem.PostingDate = _operation.DocDate.ToString("yyyy-MM-dd HH:mm:ss");
				detailItem.InternalIdNo = "";
				detailItem.ExternalIdNo = "";
				detailItem.Description = "";
				detailItem.Department = "";
				detailItem.UoM = GlobalData.WHPro.goods.Good.Measure1;
				// Quantity gets the same seven-decimal formatting as in the other fills; all price
				// fields on these lines are left empty.
				detailItem.Qty = Convert.ToDouble(dr["Quantity"]).ToString("0.0000000");
				detailItem.AdditionalQty1 = "";
				detailItem.AdditionalQty2 = "";
				detailItem.AdditionalQty3 = "";
				detailItem.UnitValue = "";
				detailItem.Discount1 = "";
				detailItem.Discount2 = "";
				detailItem.DiscountFormula = "";
				detailItem.DiscountAmount = "";
				detailItem.LineAmount = "";
				detailItem.OrderId = "";
				detailItem.OrderLine = "";
				detailItem.BoLId = "";
				detailItem.BoLLine = "";
				detailItem.BoLSubId = "";
				detailItem.AdditionalQty4 = "";
				// Lot is copied as text; a DBNull column becomes an empty string through ToString.
				detailItem.Lot = dr["Lot"].ToString();
				detailItem.Job = "";
				detailItem.CostCenter = "";
				detailItem.CostAccAccount = "";
				detailItem.MOId = "";
				detailItem.MONo = "";
				detailItem.RtgStep = "";
				detailItem.Alternate = "";
				detailItem.AltRtgStep = "";
				detailItem.MOCompLine = "";
				detailItem.DocumentType = "3801088";
				detailItem.OrderType = "3801088";
				detailItem.EntryId = "";
				// Sequential line number, starting at 1.
				detailItem.Line = counter.ToString();
				detailItem.ExternalLineReference = "";
				detailItem.Temporary = "false";
				detailItem.Location = "";
				detailItem.Variant = "";
				detailItem.Drawing = "";
				detailItem.ProductLine = "";
				detailItem.ProdJobId = "";
				detailItem.ProdJobNo = "";
				detailItem.SubId = "";
				detailItem.AccrualDate = _operation.DocDate.ToString("yyyy-MM-dd HH:mm:ss");
				detailItem.VariationInvEntryID = "";
				detailItem.VariationInvEntrySubID = "";
				detailItem.LineCost = "";
				detailItem.ManufacturingCorrection = "false";
				detailItem.VariationExternalID = "";
				detailItem.EntryTypeForLFBatchEval = "";
				detailItem.ManufacturingProcCost = "";
				detailItem.BaseUoMQty = "";
				detailItem.NonConformityReason = "";
				detailItem.ActualRetailPrice = "";
				detailItem.ActualRetailPriceWithTax = "false";
				detailItem.BKQty = "";
				detailItem.BKInitialCost = "";
				detailItem.BKLineCost = "";
				detailItem.BKUnitValue = "";
				detailItem.BKLineAmount = "";
				detailItem.InvRsn = "0020";
				detailItem.ActionOnLifoFifo = "";
				detailItem.LifoFifo_LineSource = "";
				detailItem.ManufacturingDeletion = "false";
				detailItem.ReceiptBatchId = "";
				// UserRealTime is converted to text and parsed back with Convert.ToDateTime, so it
				// must be a date the current culture can parse. A DBNull column becomes an empty
				// string, which throws FormatException.
				detailItem.TBCreated = Convert.ToDateTime(dr["UserRealTime"].ToString()).ToString("yyyy-MM-dd HH:mm:ss");
				detailItem.TBModified = Convert.ToDateTime(dr["UserRealTime"].ToString()).ToString("yyyy-MM-dd HH:mm:ss");

				data.Detail.DetailRow.Add(detailItem);
			}

			InventoryEntries.Data.Add(data);
			_operation.Clear();
		}

		/// <summary>
		/// Builds a supplier record from the partner whose ID is mainOperationNumber. Rows whose
		/// Code is empty or a single space are excluded, so such a partner adds nothing.
		/// </summary>
		private void FillSuppliers()
		{
			// Produces one record for each returned row; the ID is concatenated into the SQL as an
			// integer.
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Company, Company2, MOL, MOL2, City, City2, Address, Address2, Phone, Phone2, Fax, eMail, TaxNo, Bulstat, " +
																		"BankName, BankCode, BankAcct, BankVATName, BankVATCode, BankVATAcct, PriceGroup, Discount, Type, IsVeryUsed, UserID, GroupID, UserRealTime, Deleted, CardNumber, Note1, Note2, " +
																		"PaymentDays FROM partners WHERE Code NOT IN ('',' ') AND ID = " + mainOperationNumber, "partners");
			foreach (DataRow item in ds.Tables[0].Rows)
			{
				_Data data = new _Data();

				// Supplier type code. FillCustomers is identical except for this value.
				data.CustomersSuppliers.CustSuppType = "3211265";
				// Each text column is trimmed, and DBNull values become empty strings through
				// ToString.
				data.CustomersSuppliers.CustSupp = item["Code"].ToString().Trim();
				data.CustomersSuppliers.CompanyName = item["Company"].ToString().Trim();
				data.CustomersSuppliers.TaxIdNumber = item["TaxNo"].ToString().Trim();
				data.CustomersSuppliers.FiscalCode = item["Bulstat"].ToString().Trim();
				data.CustomersSuppliers.Address = item["Address"].ToString().Trim();
				data.CustomersSuppliers.ZIPCode = "";
				data.CustomersSuppliers.City = item["City"].ToString().Trim();
				data.CustomersSuppliers.County = "";
				data.CustomersSuppliers.Country = "";
				data.CustomersSuppliers.Telephone1 = item["Phone"].ToString().Trim();
				data.CustomersSuppliers.Telephone2 = item["Phone2"].ToString().Trim();
				data.CustomersSuppliers.Fax = item["Fax"].ToString().Trim();
				data.CustomersSuppliers.EMail = item["eMail"].ToString().Trim();
				// The country code is taken from the BankVATAcct column and defaults to BG when
				// that column is blank or whitespace.
				data.CustomersSuppliers.ISOCountryCode = item["BankVATAcct"].ToString().Trim();
				if (string.IsNullOrEmpty(data.CustomersSuppliers.ISOCountryCode.Trim()))
					data.CustomersSuppliers.ISOCountryCode = "BG";

				data.CustomersSuppliers.ContactPerson = item["MOL"].ToString().Trim();
				data.CustomersSuppliers.NaturalPerson = "false";
				// Fixed payment name, the same for every partner.
				data.CustomersSuppliers.Payment = "КАСА";
				// Currency is read from the CardNumber column.
				data.CustomersSuppliers.Currency = item["CardNumber"].ToString().Trim();
				data.CustomersSuppliers.Disabled = "false";
				data.CustomersSuppliers.ExternalCode = "";
				// Links the partner to itself by repeating its own code.
				data.CustomersSuppliers.LinkedCustSupp = data.CustomersSuppliers.CustSupp;

				// Added to the shared Customers collection, which WriteSuppliers reads.
				Customers.Data.Add(data);
			}
		}

		/// <summary>
		/// Same mapping as FillSuppliers, but with the customer type code; the result goes to the
		/// same Customers collection.
		/// </summary>
		private void FillCustomers()
		{
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Code, Company, Company2, MOL, MOL2, City, City2, Address, Address2, Phone, Phone2, Fax, eMail, TaxNo, Bulstat, " +
																		"BankName, BankCode, BankAcct, BankVATName, BankVATCode, BankVATAcct, PriceGroup, Discount, Type, IsVeryUsed, UserID, GroupID, UserRealTime, Deleted, CardNumber, Note1, Note2, " +
																		"PaymentDays FROM partners WHERE Code NOT IN ('',' ') AND ID = " + mainOperationNumber, "partners");
			foreach (DataRow item in ds.Tables[0].Rows)
			{
				_Data data = new _Data();

				// Customer type code, the only value that differs from FillSuppliers.
				data.CustomersSuppliers.CustSuppType = "3211264";
				data.CustomersSuppliers.CustSupp = item["Code"].ToString().Trim();
				data.CustomersSuppliers.CompanyName = item["Company"].ToString().Trim();
				data.CustomersSuppliers.TaxIdNumber = item["TaxNo"].ToString().Trim();
				data.CustomersSuppliers.FiscalCode = item["Bulstat"].ToString().Trim();
				data.CustomersSuppliers.Address = item["Address"].ToString().Trim();
				data.CustomersSuppliers.ZIPCode = "";
				data.CustomersSuppliers.City = item["City"].ToString().Trim();
				data.CustomersSuppliers.County = "";
				data.CustomersSuppliers.Country = "";
				data.CustomersSuppliers.Telephone1 = item["Phone"].ToString().Trim();
				data.CustomersSuppliers.Telephone2 = item["Phone2"].ToString().Trim();
				data.CustomersSuppliers.Fax = item["Fax"].ToString().Trim();
				data.CustomersSuppliers.EMail = item["eMail"].ToString().Trim();
				data.CustomersSuppliers.ISOCountryCode = item["BankVATAcct"].ToString().Trim();
				if (string.IsNullOrEmpty(data.CustomersSuppliers.ISOCountryCode.Trim()))
					data.CustomersSuppliers.ISOCountryCode = "BG";

				data.CustomersSuppliers.ContactPerson = item["MOL"].ToString().Trim();
				data.CustomersSuppliers.NaturalPerson = "false";
				data.CustomersSuppliers.Payment = "КАСА";
				data.CustomersSuppliers.Currency = item["CardNumber"].ToString().Trim();
				data.CustomersSuppliers.Disabled = "false";
				data.CustomersSuppliers.ExternalCode = "";
				data.CustomersSuppliers.LinkedCustSupp = data.CustomersSuppliers.CustSupp;

				Customers.Data.Add(data);
			}
		}

		/// <summary>
		/// Builds a sales-invoice record from the documents row mainDocumentID. That row supplies
		/// the invoice number, date and payment type; the sale operation it references supplies the
		/// partner, the warehouse and the lines.
		/// </summary>
		private void FillInvoiceSales()
		{
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE ID = " + mainDocumentID, "documents");

			// Only the first matching row is used. With no row, Rows[0] throws and nothing is
			// added.
			DataRow dr = ds.Tables[0].Rows[0];

			int opType = Convert.ToInt32(dr["OperType"]);
			int operNum = Convert.ToInt32(dr["Acct"]);

			// Overwrites mainOperationNumber with the invoice's Acct, so the output file name ends
			// with the operation number.
			mainOperationNumber = operNum;

			Operations.WarehouseProOperation _operation = new Operations.SaleOperation(GlobalData.WHPro);
			// Loads the referenced sale for PartnerID, ObjectID and DocDate.
			_operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.WHPROSale, operNum);

			_Data data = new _Data();

			//Section SaleDocument
			data.SaleDocument.DocNo = dr["InvoiceNumber"].ToString();
			// The invoice date is turned into text and parsed back with Convert.ToDateTime, so it
			// must round-trip in the current culture.
			data.SaleDocument.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
			data.SaleDocument.CustSupp = GetPartnerCode(_operation.baseOperation.PartnerID);
			data.SaleDocument.OurReference = "";
			data.SaleDocument.YourReference = "";
			// Looks up the payment type name using the invoice's PaymentType ID.
			data.SaleDocument.Payment = GetPaymentTypeName(dr["PaymentType"]);
			// Posting date comes from the sale, while the document date above comes from the
			// invoice row.
			data.SaleDocument.PostingDate = _operation.DocDate.ToString("yyyy-MM-dd");
			// Currency is the fixed code BGN for every sales invoice.
			data.SaleDocument.Currency = "BGN";
			data.SaleDocument.InvRsn = "0200";
			data.SaleDocument.ConformingStorage1 = GetObjectCode(_operation.baseOperation.ObjectID);
			// The same warehouse code is stored twice, as ConformingStorage1 and StoragePhase1;
			// the simple invoice writer emits StoragePhase1.
			data.SaleDocument.StoragePhase1 = GetObjectCode(_operation.baseOperation.ObjectID);
			data.SaleDocument.Issued = "true";
			data.SaleDocument.SaleDocId = "";
			data.SaleDocument.TBGuid = "{9E7A94A9-2760-4709-A534-8B64438F252C}";


			//Section Detail
			DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, CurrencyID, Discount, Note FROM operations a WHERE OperType = " + (int)MIOperation.Sale + " AND Acct = " + operNum, "operations").Tables[0];
			int counter = 0;
			foreach (DataRow dr2 in dt.Rows)
			{
				counter++;

				_DetailRow detailItem = new _DetailRow();
				detailItem.SaleDocId = "";
				detailItem.Line = counter.ToString();
				detailItem.LineType = "3538947";
				detailItem.Item = GetGoodCode(Convert.ToInt32(dr2["GoodID"]));
				detailItem.Description = GlobalData.WHPro.goods.Good.Name;
				detailItem.UoM = GlobalData.WHPro.goods.Good.Measure1;
				detailItem.Qty = Convert.ToDouble(dr2["Quantity"]).ToString("0.0000000");

				detailItem.UnitValue = (Convert.ToDouble(dr2["PriceOut"]) / (1 - Convert.ToDouble(dr2["Discount"]) / 100)).ToString("0.0000000");
				detailItem.DiscountFormula = Convert.ToDouble(dr2["Discount"]).ToString("0.0000000");
				detailItem.DiscountAmount = ((Convert.ToDouble(dr2["Quantity"])) * (Convert.ToDouble(detailItem.UnitValue) - Convert.ToDouble(dr2["PriceOut"]))).ToString("0.0000000");


				data.Detail.DetailRow.Add(detailItem);
			}


			//Invoice Sales

			InvoiceSales.Data.Add(data);
			// Clears the loaded sale once its data has been copied out.
			_operation.Clear();
		}

		/// <summary>
		/// Builds a sales invoice covering every operation that shares this document's invoice
		/// number. The lines of all those sales form one sequence, followed by references to the
		/// invoice and to each operation.
		/// </summary>
		private void FillInvoiceSalesComplex()
		{
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE ID = " + mainDocumentID, "documents");

			DataRow dr = ds.Tables[0].Rows[0];

			int opType = Convert.ToInt32(dr["OperType"]);
			int operNum = Convert.ToInt32(dr["Acct"]);

			// As in the simple fill, the file name takes the Acct of the document row itself.
			mainOperationNumber = operNum;

			Operations.WarehouseProOperation _operation = new Operations.SaleOperation(GlobalData.WHPro);
			_operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.WHPROSale, operNum);

			_Data data = new _Data();

			//Section SaleDocument
			data.SaleDocument.DocNo = "";
			// Document date is the invoice date; posting date below is the loaded sale's DocDate.
			data.SaleDocument.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
			data.SaleDocument.CustSupp = GetPartnerCode(_operation.baseOperation.PartnerID);
			data.SaleDocument.OurReference = "";
			data.SaleDocument.YourReference = "";
			data.SaleDocument.Payment = GetPaymentTypeName(dr["PaymentType"]);
			data.SaleDocument.PostingDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.SaleDocument.Currency = "BGN";
			data.SaleDocument.InvRsn = "0200";
			data.SaleDocument.ConformingStorage1 = GetObjectCode(_operation.baseOperation.ObjectID);
			data.SaleDocument.StoragePhase1 = GetObjectCode(_operation.baseOperation.ObjectID);
			data.SaleDocument.Issued = "true";
			data.SaleDocument.SaleDocId = "";
			// The invoice number goes into SupplierDocNo and DocNo is left empty, unlike the
			// simple sales invoice.
			data.SaleDocument.SupplierDocNo = dr["InvoiceNumber"].ToString(); 
			data.SaleDocument.SupplierDocDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
			data.SaleDocument.TBGuid = "{50F014CC-E2BA-4151-A75E-45E9EB428D27}";


			//Section Detail
			DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, CurrencyID, Discount, Note FROM operations a WHERE OperType = " + (int)MIOperation.Sale + " AND Acct in ( SELECT Acct FROM documents WHERE InvoiceNumber = (SELECT InvoiceNumber FROM documents WHERE ID = " + mainDocumentID.ToString() + "))", "operations").Tables[0];
			int counter = 0;
			foreach (DataRow dr2 in dt.Rows)
			{
				counter++;

				_DetailRow detailItem = new _DetailRow();
				detailItem.SaleDocId = "";
				detailItem.Line = counter.ToString();
				detailItem.LineType = "3538947";
				detailItem.Item = GetGoodCode(Convert.ToInt32(dr2["GoodID"]));
				detailItem.Description = GlobalData.WHPro.goods.Good.Name;
				detailItem.UoM = GlobalData.WHPro.goods.Good.Measure1;
				detailItem.Qty = Convert.ToDouble(dr2["Quantity"]).ToString("0.0000000");

				detailItem.UnitValue = (Convert.ToDouble(dr2["PriceOut"]) / (1 - Convert.ToDouble(dr2["Discount"]) / 100)).ToString("0.0000000");
				detailItem.DiscountFormula = Convert.ToDouble(dr2["Discount"]).ToString("0.0000000");
				detailItem.DiscountAmount = ((Convert.ToDouble(dr2["Quantity"])) * (Convert.ToDouble(detailItem.UnitValue) - Convert.ToDouble(dr2["PriceOut"]))).ToString("0.0000000");


				data.Detail.DetailRow.Add(detailItem);
			}

			// Two reference rows with fixed type codes point at the invoice by its number and
			// date.
			_ReferencesRow referenceItem = new _ReferencesRow();
			referenceItem.SaleDocId = "";
			referenceItem.Line = "";
			referenceItem.DocumentId = "";
			referenceItem.DocumentType = "6684699";
			referenceItem.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
			referenceItem.DocumentNumber = dr["InvoiceNumber"].ToString();
			referenceItem.ReferenceIsAuto = "true";
			referenceItem.TypeReference = "";
			data.References.ReferencesRow.Add(referenceItem);

			referenceItem = new _ReferencesRow();
			referenceItem.SaleDocId = "";
			referenceItem.Line = "";
			referenceItem.DocumentId = "";
			referenceItem.DocumentType = "6684696";
			referenceItem.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
			referenceItem.DocumentNumber = dr["InvoiceNumber"].ToString();
			referenceItem.ReferenceIsAuto = "true";
			referenceItem.TypeReference = "";
			data.References.ReferencesRow.Add(referenceItem);

			// Adds one more reference per documents row that shares the invoice number. Each
			// carries that row's Acct padded to ten digits, so 7 becomes 0000000007, and the
			// invoice date.
			dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct FROM documents WHERE InvoiceNumber = (SELECT InvoiceNumber FROM documents WHERE ID = " + mainDocumentID.ToString() + ")", "documents").Tables[0];
			foreach (DataRow dr2 in dt.Rows)
			{
				referenceItem = new _ReferencesRow();
				referenceItem.PurchaseDocId = "";
				referenceItem.Line = "";
				referenceItem.DocumentId = "";
				referenceItem.DocumentType = "6684681";
				referenceItem.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
				referenceItem.DocumentNumber = Convert.ToInt32(dr2["Acct"]).ToString().PadLeft(10, '0');
				// These operation references are flagged as not automatic, unlike the two invoice
				// references above.
				referenceItem.ReferenceIsAuto = "false";
				referenceItem.TypeReference = "";
				data.References.ReferencesRow.Add(referenceItem);
			};

			// Stored with the simple sales invoices; the complex writer reads the same collection.
			InvoiceSales.Data.Add(data);
			_operation.Clear();
		}

		/// <summary>
		/// Builds a purchase-invoice record from documents row mainDocumentID and its purchase
		/// operation. Lines are priced from PriceIn instead of PriceOut.
		/// </summary>
		private void FillInvoicePurchases()
		{
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE ID = " + mainDocumentID, "documents");

			// As in the sales fills, a missing documents row makes Rows[0] throw before anything
			// is added.
			DataRow dr = ds.Tables[0].Rows[0];

			int opType = Convert.ToInt32(dr["OperType"]);
			int operNum = Convert.ToInt32(dr["Acct"]);

			mainOperationNumber = operNum;

			Operations.WarehouseProOperation _operation = new Operations.DeliveryOperation(GlobalData.WHPro);
			// Loads the purchase operation for supplier, warehouse and DocDate.
			_operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.WHPROPurch, operNum);

			_Data data = new _Data();

			//Section PurchaseDocument
			data.PurchaseDocument.DocNo = "";
			data.PurchaseDocument.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
			// The partner goes into the Supplier field of the purchase header.
			data.PurchaseDocument.Supplier = GetPartnerCode(_operation.baseOperation.PartnerID);
			data.PurchaseDocument.OurReference = "";
			data.PurchaseDocument.YourReference = "";
			data.PurchaseDocument.Payment = "";
			data.PurchaseDocument.PostingDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.PurchaseDocument.Currency = "";
			data.PurchaseDocument.ConfInvRsn = "0101";
			data.PurchaseDocument.ConformingStorage1 = GetObjectCode(_operation.baseOperation.ObjectID);
			data.PurchaseDocument.Issued = "true";
			data.PurchaseDocument.PurchaseDocId = "";
			// SupplierDocNo carries the invoice number. SupplierDocDate below uses the operation
			// date, while DocumentDate above uses the invoice date.
			data.PurchaseDocument.SupplierDocNo = dr["InvoiceNumber"].ToString();
			data.PurchaseDocument.SupplierDocDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.PurchaseDocument.TBGuid = "{9E3E3B08-F52A-465F-9543-7F61AE2E3485}";


			//Section Detail
			DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, CurrencyID, Discount, Note FROM operations a WHERE OperType = " + (int)MIOperation.Purchase + " AND Acct = " + operNum, "operations").Tables[0];
			int counter = 0;
			foreach (DataRow dr2 in dt.Rows)
			{
				counter++;

				_DetailRow detailItem = new _DetailRow();
				detailItem.PurchaseDocId = "";
				detailItem.Line = counter.ToString();
				detailItem.LineType = "3538947";
				detailItem.Item = GetGoodCode(Convert.ToInt32(dr2["GoodID"]));
				detailItem.Description = GlobalData.WHPro.goods.Good.Name;
				detailItem.UoM = GlobalData.WHPro.goods.Good.Measure1;
				detailItem.Qty = Convert.ToDouble(dr2["Quantity"]).ToString("0.0000000");

				// Gross unit price from the purchase price, PriceIn / (1 - Discount/100). PriceIn
				// 45 with Discount 10 gives 50.0000000, and with Qty 2 the discount amount is 2 ×
				// 5 = 10.0000000.
				detailItem.UnitValue = (Convert.ToDouble(dr2["PriceIn"]) / (1 - Convert.ToDouble(dr2["Discount"]) / 100)).ToString("0.0000000");
				detailItem.DiscountFormula = Convert.ToDouble(dr2["Discount"]).ToString("0.0000000");
				detailItem.DiscountAmount = ((Convert.ToDouble(dr2["Quantity"])) * (Convert.ToDouble(detailItem.UnitValue) - Convert.ToDouble(dr2["PriceIn"]))).ToString("0.0000000");


				data.Detail.DetailRow.Add(detailItem);
			}


			// Added to InvoicePurchases, which WriteInvoicePurchases reads for ReceivedInvoice.
			InvoicePurchases.Data.Add(data);
			_operation.Clear();
		}

		/// <summary>
		/// Purchase counterpart of FillInvoiceSalesComplex. It collects the lines of every purchase
		/// operation sharing the invoice number, adds two invoice references and one reference per
		/// operation Acct, and stores the result in InvoicePurchasesComplex.
		/// </summary>
		private void FillInvoicePurchasesComplex()
		{
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct,InvoiceNumber,OperType,InvoiceDate,DocumentType,ExternalInvoiceDate,ExternalInvoiceNumber,PaymentType,Recipient,EGN,Provider,TaxDate,Reason,Description,Place FROM documents WHERE ID = " + mainDocumentID, "documents");

			DataRow dr = ds.Tables[0].Rows[0];

			int opType = Convert.ToInt32(dr["OperType"]);
			int operNum = Convert.ToInt32(dr["Acct"]);

			mainOperationNumber = operNum;

			Operations.WarehouseProOperation _operation = new Operations.DeliveryOperation(GlobalData.WHPro);
			// Loads the purchase operation named by the document row, for supplier, warehouse and
			// DocDate.
			_operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.WHPROPurch, operNum);

			_Data data = new _Data();

			//Section PurchaseDocument
			data.PurchaseDocument.DocNo = "";
			data.PurchaseDocument.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
			data.PurchaseDocument.Supplier = GetPartnerCode(_operation.baseOperation.PartnerID);
			data.PurchaseDocument.OurReference = "";
			data.PurchaseDocument.YourReference = "";
			data.PurchaseDocument.Payment = "";
			data.PurchaseDocument.PostingDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.PurchaseDocument.Currency = "";
			data.PurchaseDocument.ConfInvRsn = "0101";
			data.PurchaseDocument.ConformingStorage1 = GetObjectCode(_operation.baseOperation.ObjectID);
			data.PurchaseDocument.Issued = "true";
			data.PurchaseDocument.PurchaseDocId = "";
			data.PurchaseDocument.ConfInvRsn = "";
			data.PurchaseDocument.SupplierDocNo = dr["InvoiceNumber"].ToString();
			data.PurchaseDocument.SupplierDocDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.PurchaseDocument.TBGuid = "{50F014CC-E2BA-4151-A75E-45E9EB428D27}";


			//Section Detail
			DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, CurrencyID, Discount, Note FROM operations a WHERE OperType = " + (int)MIOperation.Purchase + " AND Acct  in ( SELECT Acct FROM documents WHERE InvoiceNumber = (SELECT InvoiceNumber FROM documents WHERE ID = " + mainDocumentID.ToString() + "))", "operations").Tables[0];
			int counter = 0;
			foreach (DataRow dr2 in dt.Rows)
			{
				counter++;

				_DetailRow detailItem = new _DetailRow();
				detailItem.PurchaseDocId = "";
				detailItem.Line = counter.ToString();
				detailItem.LineType = "3538947";
				detailItem.Item = GetGoodCode(Convert.ToInt32(dr2["GoodID"]));
				detailItem.Description = GlobalData.WHPro.goods.Good.Name;
				detailItem.UoM = GlobalData.WHPro.goods.Good.Measure1;
				detailItem.Qty = Convert.ToDouble(dr2["Quantity"]).ToString("0.0000000");

				// Same PriceIn-based gross price and discount amount as the simple purchase
				// invoice.
				detailItem.UnitValue = (Convert.ToDouble(dr2["PriceIn"]) / (1 - Convert.ToDouble(dr2["Discount"]) / 100)).ToString("0.0000000");
				detailItem.DiscountFormula = Convert.ToDouble(dr2["Discount"]).ToString("0.0000000");
				detailItem.DiscountAmount = ((Convert.ToDouble(dr2["Quantity"])) * (Convert.ToDouble(detailItem.UnitValue) - Convert.ToDouble(dr2["PriceIn"]))).ToString("0.0000000");


				data.Detail.DetailRow.Add(detailItem);
			}
			// Two invoice references with fixed type codes, carrying the invoice number and date.
			_ReferencesRow referenceItem = new _ReferencesRow();
			referenceItem.PurchaseDocId = "";
			referenceItem.Line = "";
			referenceItem.DocumentId = "";
			referenceItem.DocumentType = "6684700";
			referenceItem.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
			referenceItem.DocumentNumber = dr["InvoiceNumber"].ToString();
			referenceItem.ReferenceIsAuto = "true";
			referenceItem.TypeReference = "";
			data.References.ReferencesRow.Add(referenceItem);

			referenceItem = new _ReferencesRow();
			referenceItem.PurchaseDocId = "";
			referenceItem.Line = "";
			referenceItem.DocumentId = "";
			referenceItem.DocumentType = "6684696";
			referenceItem.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
			referenceItem.DocumentNumber = dr["InvoiceNumber"].ToString();
			referenceItem.ReferenceIsAuto = "true";
			referenceItem.TypeReference = "";
			data.References.ReferencesRow.Add(referenceItem);

			// One reference per documents row with the same invoice number, numbered by its Acct
			// padded to ten digits.
			dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Acct FROM documents WHERE InvoiceNumber = (SELECT InvoiceNumber FROM documents WHERE ID = " + mainDocumentID.ToString() + ")", "documents").Tables[0];
			foreach (DataRow dr2 in dt.Rows)
			{
				referenceItem = new _ReferencesRow();
				referenceItem.PurchaseDocId = "";
				referenceItem.Line = "";
				referenceItem.DocumentId = "";
				referenceItem.DocumentType = "6684684";
				referenceItem.DocumentDate = Convert.ToDateTime(dr["InvoiceDate"].ToString()).ToString("yyyy-MM-dd");
				referenceItem.DocumentNumber = Convert.ToInt32(dr2["Acct"]).ToString().PadLeft(10, '0');
				referenceItem.ReferenceIsAuto = "false";
				referenceItem.TypeReference = "";
				data.References.ReferencesRow.Add(referenceItem);
			};



			// Stored in the separate complex collection, which only WriteInvoicePurchasesComplex
			// reads.
			InvoicePurchasesComplex.Data.Add(data);
			_operation.Clear();
		}

		/// <summary>
		/// Builds a purchase delivery record for Acct mainOperationNumber and stores it in
		/// DeliveryNotes on the sale header object. WritePurchase reads those fields back and
		/// writes them under a purchase document element.
		/// </summary>
		private void FillPurchase()
		{
			Operations.WarehouseProOperation _operation = new Operations.SaleOperation(GlobalData.WHPro);
			// Loads the operation as WHPROPurch to get DocDate, PartnerID and ObjectID.
			_operation.baseOperation.LoadOperationFromDatabase(Telbebex.Common.CommonModule.TOperType.WHPROPurch, mainOperationNumber);

			_Data data = new _Data();

			//Section SaleDocument
			data.SaleDocument.DocNo = mainOperationNumber.ToString().PadLeft(10, '0');
			data.SaleDocument.DocumentDate = _operation.DocDate.ToString("yyyy-MM-dd");
			// The supplier goes into the Supplier field of the shared header type.
			data.SaleDocument.Supplier = GetPartnerCode(_operation.baseOperation.PartnerID);
			data.SaleDocument.OurReference = "";
			data.SaleDocument.YourReference = "";
			// The payment name comes from the first matching payments row of this purchase, or '-'
			// when none is found.
			data.SaleDocument.Payment = GetPaymentTypeName(mainOperationNumber, MIOperation.Purchase);
			data.SaleDocument.PostingDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.SaleDocument.Currency = "BGN";
			data.SaleDocument.ConfInvRsn = "0100";
			data.SaleDocument.ConformingStorage1 = GetObjectCode(_operation.baseOperation.ObjectID);
			data.SaleDocument.Issued = "true";
			data.SaleDocument.PurchaseDocId = "";
			// The supplier document number is also the Acct padded to ten digits, identical to
			// DocNo.
			data.SaleDocument.SupplierDocNo = mainOperationNumber.ToString().PadLeft(10, '0');
			data.SaleDocument.SupplierDocDate = _operation.DocDate.ToString("yyyy-MM-dd");
			data.SaleDocument.TBGuid = "{A6818363-618F-404A-AF51-620EBD3BC350}";


			//Section Detail
			DataTable dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT GoodID, PriceIn, PriceOut, Qtty AS Quantity, VATIn, VATOut, CurrencyID, Discount, Note FROM operations a WHERE OperType = " + (int)MIOperation.Purchase + " AND Acct = " + mainOperationNumber, "operations").Tables[0];
			int counter = 0;
			foreach (DataRow dr in dt.Rows)
			{
				counter++;

				_DetailRow detailItem = new _DetailRow();
				detailItem.PurchaseDocId = "";
				detailItem.Line = counter.ToString();
				detailItem.LineType = "3538947";
				detailItem.Item = GetGoodCode(Convert.ToInt32(dr["GoodID"]));
				detailItem.Description = GlobalData.WHPro.goods.Good.Name;
				detailItem.UoM = GlobalData.WHPro.goods.Good.Measure1;
				detailItem.Qty = Convert.ToDouble(dr["Quantity"]).ToString("0.0000000");

				// Same gross price rebuild as the invoices, based on PriceIn.
				detailItem.UnitValue = (Convert.ToDouble(dr["PriceIn"]) / (1 - Convert.ToDouble(dr["Discount"]) / 100)).ToString("0.0000000");
				detailItem.DiscountFormula = Convert.ToDouble(dr["Discount"]).ToString("0.0000000");
				detailItem.DiscountAmount = ((Convert.ToDouble(dr["Quantity"])) * (Convert.ToDouble(detailItem.UnitValue) - Convert.ToDouble(dr["PriceIn"]))).ToString("0.0000000");

				data.Detail.DetailRow.Add(detailItem);
			}

			// Stored in DeliveryNotes alongside sales records; which writer reads them depends
			// only on mainOperationType.
			DeliveryNotes.Data.Add(data);
			_operation.Clear();
		}


		//PROCESSING METHODS
		private string RegistrationFirm()
		{
			// Returns the Code of the first registration row whose IsDefault equals -1. With no
			// such row, Rows[0] throws.
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT Code AS Wanted FROM registration WHERE IsDefault = -1", "registration");
			return ds.Tables[0].Rows[0]["Wanted"].ToString();
		}
		private string Currency()
		{
			// Returns the default currency code from the currency nomenclature.
			return Telbebex.Nomenclatures.Currency.DefaultCurrency.Currency;
		}



		//XML WRITER METHODS
		public void WriteDocumentToXml(string FolderToWrite)
		{
			// Writes the collected records for mainOperationType to a new file in FolderToWrite,
			// then patches the root element text to add tbNamespace and xTechProfile attributes.
			// FillOperation must run first, otherwise the root has no Data children.
			string tbName = "";
			string xTechProfile = "";
			// Lets the Windows Forms message loop process pending events before the file work
			// starts.
			System.Windows.Forms.Application.DoEvents();
			XmlWriterSettings mySettings = new XmlWriterSettings();

			mySettings.Encoding = Encoding.UTF8;
			mySettings.ConformanceLevel = ConformanceLevel.Auto;



			// The file name is mainDocType, a _yyyy_MM_dd_HHmmss timestamp, an underscore and the
			// operation number, as in SaleOrd_<timestamp>_42.xml. Two exports with the same type
			// and number in the same second get the same name, and the later one replaces the
			// earlier.
			XmlFileName = System.IO.Path.Combine(FolderToWrite, mainDocType + System.DateTime.Now.ToString("_yyyy_MM_dd_HHmmss") + "_" + mainOperationNumber + ".xml");
			// Creates the file; every Write method below writes through this writer, directly and
			// via _xmlObj.
			xmlWriter = XmlWriter.Create(XmlFileName);
			_xmlObj = new xmlObj(xmlWriter);

			// Each branch calls its writer, which sets ns, and records the tbName and xTechProfile
			// values later inserted into the root tag. A value not listed writes nothing and
			// leaves both strings empty.
			switch (mainOperationType)
			{
				case MIOperation.Purchase:
					WritePurchase();
					tbName = "Document.erp.purchases.documents.BillOfLading";
					xTechProfile = "DeaultLight";
					break;
				case MIOperation.Sale:
					WriteDeliveryNotes();
					tbName = "Document.erp.sales.documents.DeliveryNotes";
					xTechProfile = "DefaultLight";
					break;
				case MIOperation.Transfer:
					WriteInventoryEntries();
					tbName = "Document.erp.inventory.documents.InventoryEntries";
					xTechProfile = "Default";
					break;
				case MIOperation.ReceivedInvoice:
					WriteInvoicePurchases();
					tbName = "Document.erp.purchases.documents.Invoice";
					xTechProfile = "DefaultLight";
					break;
				case MIOperation.Order:
					WriteSaleOrder();
					tbName = "Document.erp.saleorders.documents.SaleOrd";
					xTechProfile = "DefaultLight";
					break;
				case MIOperation.Invoice:
					WriteInvoiceSales();
					tbName = "Document.erp.sales.documents.Invoice";
					xTechProfile = "DefaultLight";
					break;
				case MIOperation.SyncCustomers:
					WriteCustomers();
					tbName = "Document.erp.customerssuppliers.documents.Customers";
					xTechProfile = "DefaultLight";
					break;
				case MIOperation.SyncSuppliers:
					WriteSuppliers();
					tbName = "Document.erp.customerssuppliers.documents.Suppliers";
					xTechProfile = "DefaultLight";
					break;
				case MIOperation.ComplexInvoicePurchase:
					WriteInvoicePurchasesComplex();
					tbName = "Document.erp.purchases.documents.Invoice";
					xTechProfile = "DefaultLight_Clone";
					break;
				case MIOperation.ComplexInvoiceSale:
					WriteInvoiceSalesComplex();
					tbName = "Document.erp.sales.documents.Invoice";
					xTechProfile = "DefaultLight_Clone";
					break;
			}

			if (xmlWriter != null)
			{
				// Flushes and closes the writer so the file is complete on disk before it is read
				// back below.
				xmlWriter.Flush();
				xmlWriter.Close();
			}

			string s = System.IO.File.ReadAllText(XmlFileName);
			// Inserts the two attributes right after the maxs namespace declaration that the
			// writer placed on the root element. This works only because ns still holds the
			// namespace the writer just used. For example, xmlns:maxs="N" becomes xmlns:maxs="N"
			// tbNamespace="T" xTechProfile="P".
			s = s.Replace(" xmlns:maxs=\"" + ns + "\"", " xmlns:maxs=\"" + ns + "\" tbNamespace=\"" + tbName + "\" xTechProfile=\"" + xTechProfile + "\"");
			// Writes the patched text back as UTF-8, replacing the file's contents.
			System.IO.File.WriteAllText(XmlFileName, s, Encoding.UTF8);
		}

		/// <summary>
		/// Emits the DeliveryNotes root. For each record it writes a Data element holding the
		/// SaleDocument header, marked as master, and a Detail list of DetailRow elements.
		/// </summary>
		private void WriteDeliveryNotes()
		{
			// The namespace is set first because the root element and every child written through
			// _xmlObj use it.
			ns = "http://www.microarea.it/Schema/2004/Smart/erp/sales/DeliveryNotes/Standard/DefaultLight.xsd";

			// Writing the maxs prefix with ns on the root declares the namespace there; child
			// elements with the same prefix and namespace reuse that declaration.
			xmlWriter.WriteStartElement("maxs", "DeliveryNotes", ns);
			xmlWriter.Flush();


			foreach (_Data data in DeliveryNotes.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "SaleDocument", ns);
				// The master attribute is added to the header element only.
				xmlWriter.WriteAttributeString("master", "true");

				_xmlObj.WriteElementString("DocNo", data.SaleDocument.DocNo);
				_xmlObj.WriteElementString("DocumentDate", data.SaleDocument.DocumentDate);
				_xmlObj.WriteElementString("CustSupp", data.SaleDocument.CustSupp);
				_xmlObj.WriteElementString("OurReference", data.SaleDocument.OurReference);
				_xmlObj.WriteElementString("YourReference", data.SaleDocument.YourReference);
				_xmlObj.WriteElementString("Payment", data.SaleDocument.Payment);
				_xmlObj.WriteElementString("PostingDate", data.SaleDocument.PostingDate);
				_xmlObj.WriteElementString("Currency", data.SaleDocument.Currency);
				_xmlObj.WriteElementString("Issued", data.SaleDocument.Issued);
				_xmlObj.WriteElementString("SaleDocId", data.SaleDocument.SaleDocId);
				_xmlObj.WriteElementString("TBGuid", data.SaleDocument.TBGuid);
				xmlWriter.WriteEndElement();

				xmlWriter.WriteStartElement("maxs", "Detail", ns);
				// One DetailRow per stored line, in the order the fill added them.
				foreach (_DetailRow row in data.Detail.DetailRow)
				{
					xmlWriter.WriteStartElement("maxs", "DetailRow", ns);

					_xmlObj.WriteElementString("SaleDocId", row.SaleDocId);
					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("LineType", row.LineType);
					_xmlObj.WriteElementString("Description", row.Description);
					_xmlObj.WriteElementString("Item", row.Item);
					_xmlObj.WriteElementString("UoM", row.UoM);
					_xmlObj.WriteElementString("Qty", row.Qty);
					_xmlObj.WriteElementString("UnitValue", row.UnitValue);
					_xmlObj.WriteElementString("DiscountFormula", row.DiscountFormula);
					_xmlObj.WriteElementString("DiscountAmount", row.DiscountAmount);

					xmlWriter.WriteEndElement();
				}
				// Closes Detail and then Data; end calls must match the start calls in reverse
				// order, or later elements nest in the wrong parent.
				xmlWriter.WriteEndElement();

				xmlWriter.WriteEndElement();
			}

			// Closes the root element.
			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Same layout as the delivery notes, rooted at SaleOrd and reading SaleOrd records. The
		/// order header is emitted under a SaleDocument element, and each line adds Position,
		/// SaleOrdId and Notes.
		/// </summary>
		private void WriteSaleOrder()
		{
			ns = "http://www.microarea.it/Schema/2004/Smart/erp/saleorders/SaleOrd/Standard/DefaultLight.xsd";
			xmlWriter.WriteStartElement("maxs", "SaleOrd", ns);


			foreach (_Data data in SaleOrd.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "SaleDocument", ns);
				xmlWriter.WriteAttributeString("master", "true");

				_xmlObj.WriteElementString("InternalOrdNo", data.SaleOrder.InternalOrdNo);
				_xmlObj.WriteElementString("ExternalOrdNo", data.SaleOrder.ExternalOrdNo);
				_xmlObj.WriteElementString("OrderDate", data.SaleOrder.OrderDate);
				_xmlObj.WriteElementString("ExpectedDeliveryDate", data.SaleOrder.ExpectedDeliveryDate);
				_xmlObj.WriteElementString("ConfirmedDeliveryDate", data.SaleOrder.ConfirmedDeliveryDate);
				_xmlObj.WriteElementString("Customer", data.SaleOrder.Customer);
				_xmlObj.WriteElementString("OurReference", data.SaleOrder.OurReference);
				_xmlObj.WriteElementString("YourReference", data.SaleOrder.YourReference);
				_xmlObj.WriteElementString("Payment", data.SaleOrder.Payment);
				_xmlObj.WriteElementString("Currency", data.SaleOrder.Currency);
				_xmlObj.WriteElementString("AreaManager", data.SaleOrder.AreaManager);
				_xmlObj.WriteElementString("SaleOrdId", data.SaleOrder.SaleOrdId);
				_xmlObj.WriteElementString("CompulsoryDeliveryDate", data.SaleOrder.CompulsoryDeliveryDate);
				_xmlObj.WriteElementString("ShipToAddress", data.SaleOrder.ShipToAddress);
				_xmlObj.WriteElementString("TBGuid", data.SaleOrder.TBGuid);
				xmlWriter.WriteEndElement();

				xmlWriter.WriteStartElement("maxs", "Detail", ns);
				foreach (_DetailRow row in data.Detail.DetailRow)
				{
					xmlWriter.WriteStartElement("maxs", "DetailRow", ns);

					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("Position", row.Position);
					_xmlObj.WriteElementString("LineType", row.LineType);
					_xmlObj.WriteElementString("Description", row.Description);
					_xmlObj.WriteElementString("Item", row.Item);
					_xmlObj.WriteElementString("UoM", row.UoM);
					_xmlObj.WriteElementString("Qty", row.Qty);
					_xmlObj.WriteElementString("UnitValue", row.UnitValue);
					_xmlObj.WriteElementString("DiscountFormula", row.DiscountFormula);
					_xmlObj.WriteElementString("DiscountAmount", row.DiscountAmount);
					_xmlObj.WriteElementString("SaleOrdId", row.SaleOrdId);
					_xmlObj.WriteElementString("Notes", row.Notes);

					xmlWriter.WriteEndElement();
				}
				xmlWriter.WriteEndElement();

				xmlWriter.WriteEndElement();
			}

			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Rooted at InventoryEntries. Each record's header is also an InventoryEntries element,
		/// followed by Detail rows that embed the item records.
		/// </summary>
		private void WriteInventoryEntries()
		{
			ns = "http://www.microarea.it/Schema/2004/Smart/erp/inventory/InventoryEntries/Standard/Default.xsd";

			xmlWriter.WriteStartElement("maxs", "InventoryEntries", ns);


			foreach (_Data data in InventoryEntries.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "InventoryEntries", ns);
				xmlWriter.WriteAttributeString("master", "true");
				_xmlObj.WriteElementString("InvRsn", data.InventoryEntries.InvRsn);
				_xmlObj.WriteElementString("StubBook", data.InventoryEntries.StubBook);
				_xmlObj.WriteElementString("PostingDate", data.InventoryEntries.PostingDate);
				_xmlObj.WriteElementString("CustSuppType", data.InventoryEntries.CustSuppType);
				// The four-argument overload emits an element that carries only
				// externalReference="true" and no text; FillInventoryEntries sets these partner
				// fields to empty strings.
				_xmlObj.WriteElementString("CustCode", data.InventoryEntries.CustCode, "externalReference", "true");
				_xmlObj.WriteElementString("Supplier", data.InventoryEntries.Supplier, "externalReference", "true");
				_xmlObj.WriteElementString("PreprintedDocNo", data.InventoryEntries.PreprintedDocNo);
				_xmlObj.WriteElementString("DocNo", data.InventoryEntries.DocNo);
				_xmlObj.WriteElementString("DocumentDate", data.InventoryEntries.DocumentDate);
				_xmlObj.WriteElementString("StoragePhase1", data.InventoryEntries.StoragePhase1);
				_xmlObj.WriteElementString("Specificator1Type", data.InventoryEntries.Specificator1Type);
				_xmlObj.WriteElementString("CustomerPhase1", data.InventoryEntries.CustomerPhase1, "externalReference", "true");
				_xmlObj.WriteElementString("SupplierPhase1", data.InventoryEntries.SupplierPhase1, "externalReference", "true");
				_xmlObj.WriteElementString("StoragePhase2", data.InventoryEntries.StoragePhase2);
				_xmlObj.WriteElementString("Specificator2Type", data.InventoryEntries.Specificator2Type);
				_xmlObj.WriteElementString("CustomerPhase2", data.InventoryEntries.CustomerPhase2, "externalReference", "true");
				_xmlObj.WriteElementString("SupplierPhase2", data.InventoryEntries.SupplierPhase2, "externalReference", "true");
				_xmlObj.WriteElementString("Currency", data.InventoryEntries.Currency);
				_xmlObj.WriteElementString("FixingDate", data.InventoryEntries.FixingDate);
				_xmlObj.WriteElementString("FixingIsManual", data.InventoryEntries.FixingIsManual);
				_xmlObj.WriteElementString("Fixing", data.InventoryEntries.Fixing);
				_xmlObj.WriteElementString("Notes", data.InventoryEntries.Notes);
				_xmlObj.WriteElementString("EntryId", data.InventoryEntries.EntryId);
				_xmlObj.WriteElementString("Job", data.InventoryEntries.Job);
				_xmlObj.WriteElementString("PostedToCostAccounting", data.InventoryEntries.PostedToCostAccounting);
				_xmlObj.WriteElementString("CostCenter", data.InventoryEntries.CostCenter);
				_xmlObj.WriteElementString("JobTicketNo", data.InventoryEntries.JobTicketNo);
				_xmlObj.WriteElementString("JobTicketId", data.InventoryEntries.JobTicketId);
				_xmlObj.WriteElementString("PickingListNo", data.InventoryEntries.PickingListNo);
				_xmlObj.WriteElementString("ReceiptPhase1", data.InventoryEntries.ReceiptPhase1);
				_xmlObj.WriteElementString("CancelPhase1", data.InventoryEntries.CancelPhase1);
				_xmlObj.WriteElementString("UsePhase2", data.InventoryEntries.UsePhase2);
				_xmlObj.WriteElementString("ReceiptPhase2", data.InventoryEntries.ReceiptPhase2);
				_xmlObj.WriteElementString("CancelPhase2", data.InventoryEntries.CancelPhase2);
				_xmlObj.WriteElementString("ProductLine", data.InventoryEntries.ProductLine);
				_xmlObj.WriteElementString("LastSubId", data.InventoryEntries.LastSubId);
				_xmlObj.WriteElementString("AccrualDate", data.InventoryEntries.AccrualDate);
				_xmlObj.WriteElementString("CorrectionEntry", data.InventoryEntries.CorrectionEntry);
				_xmlObj.WriteElementString("ClosingEntry", data.InventoryEntries.ClosingEntry);
				_xmlObj.WriteElementString("CIGCorrEntryID", data.InventoryEntries.CIGCorrEntryID);
				_xmlObj.WriteElementString("EntryIDLoadVariation", data.InventoryEntries.EntryIDLoadVariation);
				_xmlObj.WriteElementString("ManufacturingCostCorrection", data.InventoryEntries.ManufacturingCostCorrection);
				_xmlObj.WriteElementString("AutomaticInvValueOnly", data.InventoryEntries.AutomaticInvValueOnly);
				_xmlObj.WriteElementString("FromManufacturing", data.InventoryEntries.FromManufacturing);
				_xmlObj.WriteElementString("TBGuid", data.InventoryEntries.TBGuid);
				_xmlObj.WriteElementString("ExtAccTransID", data.InventoryEntries.ExtAccTransID);
				_xmlObj.WriteElementString("TBCreated", data.InventoryEntries.TBCreated);
				_xmlObj.WriteElementString("TBModified", data.InventoryEntries.TBModified);
				xmlWriter.WriteEndElement();

				xmlWriter.WriteStartElement("maxs", "Detail", ns);
				foreach (_DetailRow row in data.Detail.DetailRow)
				{
					xmlWriter.WriteStartElement("maxs", "DetailRow", ns);

					_xmlObj.WriteElementString("PostingDate", row.PostingDate);
					// Opens an Item element flagged as an external reference. It wraps one Items
					// element per item record plus the PriceLists value, and is closed before the
					// remaining line fields.
					xmlWriter.WriteStartElement("maxs", "Item", ns);
					xmlWriter.WriteAttributeString("externalReference", "true");
					foreach (_Item item in row.Items.Items)
					{
						xmlWriter.WriteStartElement("maxs", "Items", ns);
						xmlWriter.WriteAttributeString("master", "true");
						_xmlObj.WriteElementString("Item", item.Item);
						_xmlObj.WriteElementString("Description", item.Description);
						_xmlObj.WriteElementString("IsGood", item.IsGood);
						_xmlObj.WriteElementString("TaxCode", item.TaxCode);
						_xmlObj.WriteElementString("Disabled", item.Disabled);
						_xmlObj.WriteElementString("Nature", item.Nature);
						xmlWriter.WriteEndElement();
					};
					_xmlObj.WriteElementString("PriceLists", row.Items.PriceLists);
					// Closes Item; the rest of the line's fields follow as siblings.
					xmlWriter.WriteEndElement();
					_xmlObj.WriteElementString("InternalIdNo", row.InternalIdNo);
					_xmlObj.WriteElementString("ExternalIdNo", row.ExternalIdNo);
					_xmlObj.WriteElementString("Description", row.Description);
					_xmlObj.WriteElementString("Department", row.Department);
					_xmlObj.WriteElementString("UoM", row.UoM);
					_xmlObj.WriteElementString("Qty", row.Qty);
					_xmlObj.WriteElementString("AdditionalQty1", row.AdditionalQty1);
					_xmlObj.WriteElementString("AdditionalQty2", row.AdditionalQty2);
					_xmlObj.WriteElementString("AdditionalQty3", row.AdditionalQty3);
					_xmlObj.WriteElementString("UnitValue", row.UnitValue);
					_xmlObj.WriteElementString("Discount1", row.Discount1);
					_xmlObj.WriteElementString("Discount2", row.Discount2);
					_xmlObj.WriteElementString("DiscountFormula", row.DiscountFormula);
					_xmlObj.WriteElementString("DiscountAmount", row.DiscountAmount);
					_xmlObj.WriteElementString("LineAmount", row.LineAmount);
					_xmlObj.WriteElementString("OrderId", row.OrderId);
					_xmlObj.WriteElementString("OrderLine", row.OrderLine);
					_xmlObj.WriteElementString("BoLId", row.BoLId);
					_xmlObj.WriteElementString("BoLLine", row.BoLLine);
					_xmlObj.WriteElementString("BoLSubId", row.BoLSubId);
					_xmlObj.WriteElementString("AdditionalQty4", row.AdditionalQty4);
					_xmlObj.WriteElementString("Lot", row.Lot);
					_xmlObj.WriteElementString("Job", row.Job);
					_xmlObj.WriteElementString("CostCenter", row.CostCenter);
					_xmlObj.WriteElementString("CostAccAccount", row.CostAccAccount);
					_xmlObj.WriteElementString("MOId", row.MOId);
					_xmlObj.WriteElementString("MONo", row.MONo);
					_xmlObj.WriteElementString("RtgStep", row.RtgStep);
					_xmlObj.WriteElementString("Alternate", row.Alternate);
					_xmlObj.WriteElementString("AltRtgStep", row.AltRtgStep);
					_xmlObj.WriteElementString("MOCompLine", row.MOCompLine);
					_xmlObj.WriteElementString("DocumentType", row.DocumentType);
					_xmlObj.WriteElementString("OrderType", row.OrderType);
					_xmlObj.WriteElementString("EntryId", row.EntryId);
					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("ExternalLineReference", row.ExternalLineReference);
					_xmlObj.WriteElementString("Temporary", row.Temporary);
					_xmlObj.WriteElementString("Location", row.Location);
					_xmlObj.WriteElementString("Variant", row.Variant);
					_xmlObj.WriteElementString("Drawing", row.Drawing);
					_xmlObj.WriteElementString("ProductLine", row.ProductLine);
					_xmlObj.WriteElementString("ProdJobId", row.ProdJobId);
					_xmlObj.WriteElementString("ProdJobNo", row.ProdJobNo);
					_xmlObj.WriteElementString("SubId", row.SubId);
					_xmlObj.WriteElementString("AccrualDate", row.AccrualDate);
					_xmlObj.WriteElementString("VariationInvEntryID", row.VariationInvEntryID);
					_xmlObj.WriteElementString("VariationInvEntrySubID", row.VariationInvEntrySubID);
					_xmlObj.WriteElementString("LineCost", row.LineCost);
					_xmlObj.WriteElementString("ManufacturingCorrection", row.ManufacturingCorrection);
					_xmlObj.WriteElementString("VariationExternalID", row.VariationExternalID);
					_xmlObj.WriteElementString("EntryTypeForLFBatchEval", row.EntryTypeForLFBatchEval);
					_xmlObj.WriteElementString("ManufacturingProcCost", row.ManufacturingProcCost);
					_xmlObj.WriteElementString("BaseUoMQty", row.BaseUoMQty);
					_xmlObj.WriteElementString("NonConformityReason", row.NonConformityReason);
					_xmlObj.WriteElementString("ActualRetailPrice", row.ActualRetailPrice);
					_xmlObj.WriteElementString("ActualRetailPriceWithTax", row.ActualRetailPriceWithTax);
					_xmlObj.WriteElementString("BKQty", row.BKQty);
					_xmlObj.WriteElementString("BKInitialCost", row.BKInitialCost);
					_xmlObj.WriteElementString("BKLineCost", row.BKLineCost);
					_xmlObj.WriteElementString("BKUnitValue", row.BKUnitValue);
					_xmlObj.WriteElementString("BKLineAmount", row.BKLineAmount);
					_xmlObj.WriteElementString("InvRsn", row.InvRsn);
					_xmlObj.WriteElementString("ManufacturingDeletion", row.ManufacturingDeletion);
					_xmlObj.WriteElementString("TBCreated", row.TBCreated);
					_xmlObj.WriteElementString("TBModified", row.TBModified);

					xmlWriter.WriteEndElement();
				}
				xmlWriter.WriteEndElement();

				xmlWriter.WriteEndElement();
			}

			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Writes each Customers record as a CustomersSuppliers element under a Suppliers root;
		/// there is no Detail section.
		/// </summary>
		private void WriteSuppliers()
		{
			ns = "http://www.microarea.it/Schema/2004/Smart/erp/customerssuppliers/Suppliers/Standard/DefaultLight.xsd";

			xmlWriter.WriteStartElement("maxs", "Suppliers", ns);
			foreach (_Data data in Customers.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "CustomersSuppliers", ns);
				xmlWriter.WriteAttributeString("master", "true");
				_xmlObj.WriteElementString("CustSuppType", data.CustomersSuppliers.CustSuppType);
				_xmlObj.WriteElementString("CustSupp", data.CustomersSuppliers.CustSupp);
				_xmlObj.WriteElementString("CompanyName", data.CustomersSuppliers.CompanyName);
				_xmlObj.WriteElementString("TaxIdNumber", data.CustomersSuppliers.TaxIdNumber);
				_xmlObj.WriteElementString("FiscalCode", data.CustomersSuppliers.FiscalCode);
				_xmlObj.WriteElementString("Address", data.CustomersSuppliers.Address);
				_xmlObj.WriteElementString("ZIPCode", data.CustomersSuppliers.ZIPCode);
				_xmlObj.WriteElementString("City", data.CustomersSuppliers.City);
				_xmlObj.WriteElementString("County", data.CustomersSuppliers.County);
				_xmlObj.WriteElementString("Country", data.CustomersSuppliers.Country);
				_xmlObj.WriteElementString("Telephone1", data.CustomersSuppliers.Telephone1);
				_xmlObj.WriteElementString("Telephone2", data.CustomersSuppliers.Telephone2);
				_xmlObj.WriteElementString("Fax", data.CustomersSuppliers.Fax);
				_xmlObj.WriteElementString("EMail", data.CustomersSuppliers.EMail);
				_xmlObj.WriteElementString("ISOCountryCode", data.CustomersSuppliers.ISOCountryCode);
				_xmlObj.WriteElementString("ContactPerson", data.CustomersSuppliers.ContactPerson);
				_xmlObj.WriteElementString("NaturalPerson", data.CustomersSuppliers.NaturalPerson);
				_xmlObj.WriteElementString("Payment", data.CustomersSuppliers.Payment);
				_xmlObj.WriteElementString("Currency", data.CustomersSuppliers.Currency);
				_xmlObj.WriteElementString("Disabled", data.CustomersSuppliers.Disabled);
				_xmlObj.WriteElementString("ExternalCode", data.CustomersSuppliers.ExternalCode);
				_xmlObj.WriteElementString("LinkedCustSupp", data.CustomersSuppliers.LinkedCustSupp);
				xmlWriter.WriteEndElement();

				xmlWriter.WriteEndElement();
			}
			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Same output as WriteSuppliers, but under a Customers root with its own namespace; it
		/// reads the same Customers collection.
		/// </summary>
		private void WriteCustomers()
		{
			ns = "http://www.microarea.it/Schema/2004/Smart/erp/customerssuppliers/Customers/Standard/DefaultLight.xsd";

			xmlWriter.WriteStartElement("maxs", "Customers", ns);
			foreach (_Data data in Customers.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "CustomersSuppliers", ns);
				xmlWriter.WriteAttributeString("master", "true");
				_xmlObj.WriteElementString("CustSuppType", data.CustomersSuppliers.CustSuppType);
				_xmlObj.WriteElementString("CustSupp", data.CustomersSuppliers.CustSupp);
				_xmlObj.WriteElementString("CompanyName", data.CustomersSuppliers.CompanyName);
				_xmlObj.WriteElementString("TaxIdNumber", data.CustomersSuppliers.TaxIdNumber);
				_xmlObj.WriteElementString("FiscalCode", data.CustomersSuppliers.FiscalCode);
				_xmlObj.WriteElementString("Address", data.CustomersSuppliers.Address);
				_xmlObj.WriteElementString("ZIPCode", data.CustomersSuppliers.ZIPCode);
				_xmlObj.WriteElementString("City", data.CustomersSuppliers.City);
				_xmlObj.WriteElementString("County", data.CustomersSuppliers.County);
				_xmlObj.WriteElementString("Country", data.CustomersSuppliers.Country);
				_xmlObj.WriteElementString("Telephone1", data.CustomersSuppliers.Telephone1);
				_xmlObj.WriteElementString("Telephone2", data.CustomersSuppliers.Telephone2);
				_xmlObj.WriteElementString("Fax", data.CustomersSuppliers.Fax);
				_xmlObj.WriteElementString("EMail", data.CustomersSuppliers.EMail);
				_xmlObj.WriteElementString("ISOCountryCode", data.CustomersSuppliers.ISOCountryCode);
				_xmlObj.WriteElementString("ContactPerson", data.CustomersSuppliers.ContactPerson);
				_xmlObj.WriteElementString("NaturalPerson", data.CustomersSuppliers.NaturalPerson);
				_xmlObj.WriteElementString("Payment", data.CustomersSuppliers.Payment);
				_xmlObj.WriteElementString("Currency", data.CustomersSuppliers.Currency);
				_xmlObj.WriteElementString("Disabled", data.CustomersSuppliers.Disabled);
				_xmlObj.WriteElementString("ExternalCode", data.CustomersSuppliers.ExternalCode);
				_xmlObj.WriteElementString("LinkedCustSupp", data.CustomersSuppliers.LinkedCustSupp);
				xmlWriter.WriteEndElement();

				xmlWriter.WriteEndElement();
			}
			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Sales invoice layout. Compared with the delivery notes, the header adds StoragePhase1,
		/// and the lines are the same.
		/// </summary>
		private void WriteInvoiceSales()
		{
			ns = "http://www.microarea.it/Schema/2004/Smart/erp/sales/Invoice/Standard/DefaultLight.xsd";

			xmlWriter.WriteStartElement("maxs", "Invoice", ns);


			foreach (_Data data in InvoiceSales.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "SaleDocument", ns);
				xmlWriter.WriteAttributeString("master", "true");

				_xmlObj.WriteElementString("DocNo", data.SaleDocument.DocNo);
				_xmlObj.WriteElementString("DocumentDate", data.SaleDocument.DocumentDate);
				_xmlObj.WriteElementString("CustSupp", data.SaleDocument.CustSupp);
				_xmlObj.WriteElementString("OurReference", data.SaleDocument.OurReference);
				_xmlObj.WriteElementString("YourReference", data.SaleDocument.YourReference);
				_xmlObj.WriteElementString("Payment", data.SaleDocument.Payment);
				_xmlObj.WriteElementString("PostingDate", data.SaleDocument.PostingDate);
				_xmlObj.WriteElementString("StoragePhase1", data.SaleDocument.StoragePhase1);
				_xmlObj.WriteElementString("Currency", data.SaleDocument.Currency);
				_xmlObj.WriteElementString("Issued", data.SaleDocument.Issued);
				_xmlObj.WriteElementString("SaleDocId", data.SaleDocument.SaleDocId);
				_xmlObj.WriteElementString("TBGuid", data.SaleDocument.TBGuid);
				xmlWriter.WriteEndElement();

				xmlWriter.WriteStartElement("maxs", "Detail", ns);
				foreach (_DetailRow row in data.Detail.DetailRow)
				{
					xmlWriter.WriteStartElement("maxs", "DetailRow", ns);

					_xmlObj.WriteElementString("SaleDocId", row.SaleDocId);
					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("LineType", row.LineType);
					_xmlObj.WriteElementString("Description", row.Description);
					_xmlObj.WriteElementString("Item", row.Item);
					_xmlObj.WriteElementString("UoM", row.UoM);
					_xmlObj.WriteElementString("Qty", row.Qty);
					_xmlObj.WriteElementString("UnitValue", row.UnitValue);
					_xmlObj.WriteElementString("DiscountFormula", row.DiscountFormula);
					_xmlObj.WriteElementString("DiscountAmount", row.DiscountAmount);

					xmlWriter.WriteEndElement();
				}
				xmlWriter.WriteEndElement();

				xmlWriter.WriteEndElement();
			}

			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Purchase invoice layout, with a PurchaseDocument header marked as master and DetailRow
		/// lines keyed by PurchaseDocId.
		/// </summary>
		private void WriteInvoicePurchases()
		{
			ns = "http://www.microarea.it/Schema/2004/Smart/erp/purchases/Invoice/Users/sampleuser/DefaultLight.xsd";

			xmlWriter.WriteStartElement("maxs", "Invoice", ns);


			foreach (_Data data in InvoicePurchases.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "PurchaseDocument", ns);
				xmlWriter.WriteAttributeString("master", "true");

				_xmlObj.WriteElementString("DocNo", data.PurchaseDocument.DocNo);
				_xmlObj.WriteElementString("DocumentDate", data.PurchaseDocument.DocumentDate);
				_xmlObj.WriteElementString("Supplier", data.PurchaseDocument.Supplier);
				_xmlObj.WriteElementString("OurReference", data.PurchaseDocument.OurReference);
				_xmlObj.WriteElementString("YourReference", data.PurchaseDocument.YourReference);
				_xmlObj.WriteElementString("Payment", data.PurchaseDocument.Payment);
				_xmlObj.WriteElementString("PostingDate", data.PurchaseDocument.PostingDate);
				_xmlObj.WriteElementString("Currency", data.PurchaseDocument.Currency);
				_xmlObj.WriteElementString("ConfInvRsn", data.PurchaseDocument.ConfInvRsn);
				_xmlObj.WriteElementString("ConformingStorage1", data.PurchaseDocument.ConformingStorage1);
				_xmlObj.WriteElementString("Issued", data.PurchaseDocument.Issued);
				_xmlObj.WriteElementString("PurchaseDocId", data.PurchaseDocument.PurchaseDocId);
				_xmlObj.WriteElementString("SupplierDocNo", data.PurchaseDocument.SupplierDocNo);
				_xmlObj.WriteElementString("SupplierDocDate", data.PurchaseDocument.SupplierDocDate);
				_xmlObj.WriteElementString("TBGuid", data.PurchaseDocument.TBGuid);

				xmlWriter.WriteEndElement();

				xmlWriter.WriteStartElement("maxs", "Detail", ns);
				foreach (_DetailRow row in data.Detail.DetailRow)
				{
					xmlWriter.WriteStartElement("maxs", "DetailRow", ns);

					_xmlObj.WriteElementString("PurchaseDocId", row.PurchaseDocId);
					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("LineType", row.LineType);
					_xmlObj.WriteElementString("Description", row.Description);
					_xmlObj.WriteElementString("Item", row.Item);
					_xmlObj.WriteElementString("UoM", row.UoM);
					_xmlObj.WriteElementString("Qty", row.Qty);
					_xmlObj.WriteElementString("UnitValue", row.UnitValue);
					_xmlObj.WriteElementString("DiscountFormula", row.DiscountFormula);
					_xmlObj.WriteElementString("DiscountAmount", row.DiscountAmount);

					xmlWriter.WriteEndElement();
				}
				xmlWriter.WriteEndElement();

				xmlWriter.WriteEndElement();
			}

			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Complex purchase invoice: the same header and lines as the simple one, plus a References
		/// section.
		/// </summary>
		private void WriteInvoicePurchasesComplex()
		{
			ns = "http://www.microarea.it/Schema/2004/Smart/erp/purchases/Invoice/Users/sampleuser/DefaultLight_Clone.xsd";

			xmlWriter.WriteStartElement("maxs", "Invoice", ns);


			foreach (_Data data in InvoicePurchasesComplex.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "PurchaseDocument", ns);
				xmlWriter.WriteAttributeString("master", "true");

				_xmlObj.WriteElementString("DocNo", data.PurchaseDocument.DocNo);
				_xmlObj.WriteElementString("DocumentDate", data.PurchaseDocument.DocumentDate);
				_xmlObj.WriteElementString("Supplier", data.PurchaseDocument.Supplier);
				_xmlObj.WriteElementString("OurReference", data.PurchaseDocument.OurReference);
				_xmlObj.WriteElementString("YourReference", data.PurchaseDocument.YourReference);
				_xmlObj.WriteElementString("Payment", data.PurchaseDocument.Payment);
				_xmlObj.WriteElementString("PostingDate", data.PurchaseDocument.PostingDate);
				_xmlObj.WriteElementString("Currency", data.PurchaseDocument.Currency);
				_xmlObj.WriteElementString("ConfInvRsn", data.PurchaseDocument.ConfInvRsn);
				_xmlObj.WriteElementString("ConformingStorage1", data.PurchaseDocument.ConformingStorage1);
				_xmlObj.WriteElementString("Issued", data.PurchaseDocument.Issued);
				_xmlObj.WriteElementString("PurchaseDocId", data.PurchaseDocument.PurchaseDocId);
				_xmlObj.WriteElementString("ConfInvRsn", data.PurchaseDocument.ConfInvRsn);
				_xmlObj.WriteElementString("SupplierDocNo", data.PurchaseDocument.SupplierDocNo);
				_xmlObj.WriteElementString("SupplierDocDate", data.PurchaseDocument.SupplierDocDate);
				_xmlObj.WriteElementString("TBGuid", data.PurchaseDocument.TBGuid);

				xmlWriter.WriteEndElement();

				xmlWriter.WriteStartElement("maxs", "Detail", ns);
				foreach (_DetailRow row in data.Detail.DetailRow)
				{
					xmlWriter.WriteStartElement("maxs", "DetailRow", ns);

					_xmlObj.WriteElementString("PurchaseDocId", row.PurchaseDocId);
					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("LineType", row.LineType);
					_xmlObj.WriteElementString("Description", row.Description);
					_xmlObj.WriteElementString("Item", row.Item);
					_xmlObj.WriteElementString("UoM", row.UoM);
					_xmlObj.WriteElementString("Qty", row.Qty);
					_xmlObj.WriteElementString("UnitValue", row.UnitValue);
					_xmlObj.WriteElementString("DiscountFormula", row.DiscountFormula);
					_xmlObj.WriteElementString("DiscountAmount", row.DiscountAmount);

					xmlWriter.WriteEndElement();
				}
				xmlWriter.WriteEndElement();

				// The References section follows Detail, with one ReferencesRow per stored
				// reference in insertion order: the two invoice references first, then one per
				// operation.
				xmlWriter.WriteStartElement("maxs", "References", ns);
				foreach (_ReferencesRow row in data.References.ReferencesRow)
				{
					xmlWriter.WriteStartElement("maxs", "ReferencesRow", ns);

					_xmlObj.WriteElementString("PurchaseDocId", row.PurchaseDocId);
					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("DocumentId", row.DocumentId);
					_xmlObj.WriteElementString("DocumentType", row.DocumentType);
					_xmlObj.WriteElementString("DocumentDate", row.DocumentDate);
					_xmlObj.WriteElementString("DocumentNumber", row.DocumentNumber);
					_xmlObj.WriteElementString("ReferenceIsAuto", row.ReferenceIsAuto);
					_xmlObj.WriteElementString("TypeReference", row.TypeReference);

					xmlWriter.WriteEndElement();
				}


				xmlWriter.WriteEndElement();

				xmlWriter.WriteEndElement();
			}

			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Reads InvoiceSales like the simple writer. It also writes InvRsn, ConformingStorage1 and
		/// the supplier document fields in the header, plus a References section.
		/// </summary>
		private void WriteInvoiceSalesComplex()
		{
			ns = "http://www.microarea.it/Schema/2004/Smart/erp/sales/Invoice/Standard/DefaultLight.xsd";

			xmlWriter.WriteStartElement("maxs", "Invoice", ns);


			foreach (_Data data in InvoiceSales.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "SaleDocument", ns);
				xmlWriter.WriteAttributeString("master", "true");

				_xmlObj.WriteElementString("DocNo", data.SaleDocument.DocNo);
				_xmlObj.WriteElementString("DocumentDate", data.SaleDocument.DocumentDate);
				_xmlObj.WriteElementString("CustSupp", data.SaleDocument.CustSupp);
				_xmlObj.WriteElementString("OurReference", data.SaleDocument.OurReference);
				_xmlObj.WriteElementString("YourReference", data.SaleDocument.YourReference);
				_xmlObj.WriteElementString("Payment", data.SaleDocument.Payment);
				_xmlObj.WriteElementString("PostingDate", data.SaleDocument.PostingDate);
				_xmlObj.WriteElementString("Currency", data.SaleDocument.Currency);
				_xmlObj.WriteElementString("InvRsn", data.SaleDocument.InvRsn);
				_xmlObj.WriteElementString("ConformingStorage1", data.SaleDocument.ConformingStorage1);
				_xmlObj.WriteElementString("Issued", data.SaleDocument.Issued);
				_xmlObj.WriteElementString("SaleDocId", data.SaleDocument.SaleDocId);
				_xmlObj.WriteElementString("ConfInvRsn", data.SaleDocument.ConfInvRsn);
				_xmlObj.WriteElementString("SupplierDocNo", data.SaleDocument.SupplierDocNo);
				_xmlObj.WriteElementString("SupplierDocDate", data.SaleDocument.SupplierDocDate);
				_xmlObj.WriteElementString("TBGuid", data.SaleDocument.TBGuid);
				xmlWriter.WriteEndElement();

				xmlWriter.WriteStartElement("maxs", "Detail", ns);
				foreach (_DetailRow row in data.Detail.DetailRow)
				{
					xmlWriter.WriteStartElement("maxs", "DetailRow", ns);

					_xmlObj.WriteElementString("SaleDocId", row.SaleDocId);
					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("LineType", row.LineType);
					_xmlObj.WriteElementString("Description", row.Description);
					_xmlObj.WriteElementString("Item", row.Item);
					_xmlObj.WriteElementString("UoM", row.UoM);
					_xmlObj.WriteElementString("Qty", row.Qty);
					_xmlObj.WriteElementString("UnitValue", row.UnitValue);
					_xmlObj.WriteElementString("DiscountFormula", row.DiscountFormula);
					_xmlObj.WriteElementString("DiscountAmount", row.DiscountAmount);

					xmlWriter.WriteEndElement();
				}
				xmlWriter.WriteEndElement();



				// References rows here are keyed by SaleDocId, in the order the complex fill added
				// them.
				xmlWriter.WriteStartElement("maxs", "References", ns);
				foreach (_ReferencesRow row in data.References.ReferencesRow)
				{
					xmlWriter.WriteStartElement("maxs", "ReferencesRow", ns);

					_xmlObj.WriteElementString("SaleDocId", row.SaleDocId);
					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("DocumentId", row.DocumentId);
					_xmlObj.WriteElementString("DocumentType", row.DocumentType);
					_xmlObj.WriteElementString("DocumentDate", row.DocumentDate);
					_xmlObj.WriteElementString("DocumentNumber", row.DocumentNumber);
					_xmlObj.WriteElementString("ReferenceIsAuto", row.ReferenceIsAuto);
					_xmlObj.WriteElementString("TypeReference", row.TypeReference);

					xmlWriter.WriteEndElement();
				}
				xmlWriter.WriteEndElement();



				xmlWriter.WriteEndElement();
			}

			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Rooted at BillOfLading. It reads the purchase records that FillPurchase placed in
		/// DeliveryNotes and writes their SaleDocument fields under a PurchaseDocument element.
		/// </summary>
		private void WritePurchase()
		{

			ns = "http://www.microarea.it/Schema/2004/Smart/erp/purchases/BillOfLading/Standard/DeaultLight.xsd";
			xmlWriter.WriteStartElement("maxs", "BillOfLading", ns);


			foreach (_Data data in DeliveryNotes.Data)
			{
				xmlWriter.WriteStartElement("maxs", "Data", ns);

				xmlWriter.WriteStartElement("maxs", "PurchaseDocument", ns);
				xmlWriter.WriteAttributeString("master", "true");

				_xmlObj.WriteElementString("DocNo", data.SaleDocument.DocNo);
				_xmlObj.WriteElementString("DocumentDate", data.SaleDocument.DocumentDate);
				_xmlObj.WriteElementString("Supplier", data.SaleDocument.Supplier);
				_xmlObj.WriteElementString("OurReference", data.SaleDocument.OurReference);
				_xmlObj.WriteElementString("YourReference", data.SaleDocument.YourReference);
				_xmlObj.WriteElementString("Payment", data.SaleDocument.Payment);
				_xmlObj.WriteElementString("PostingDate", data.SaleDocument.PostingDate);
				_xmlObj.WriteElementString("ConformingStorage1", data.SaleDocument.ConformingStorage1);
				_xmlObj.WriteElementString("Currency", data.SaleDocument.Currency);
				_xmlObj.WriteElementString("Issued", data.SaleDocument.Issued);
				_xmlObj.WriteElementString("PurchaseDocId", data.SaleDocument.PurchaseDocId);
				_xmlObj.WriteElementString("SupplierDocNo", data.SaleDocument.SupplierDocNo);
				_xmlObj.WriteElementString("SupplierDocDate", data.SaleDocument.SupplierDocDate);
				_xmlObj.WriteElementString("TBGuid", data.SaleDocument.TBGuid);
				xmlWriter.WriteEndElement();

				xmlWriter.WriteStartElement("maxs", "Detail", ns);
				foreach (_DetailRow row in data.Detail.DetailRow)
				{
					xmlWriter.WriteStartElement("maxs", "DetailRow", ns);

					_xmlObj.WriteElementString("PurchaseDocId", row.PurchaseDocId);
					_xmlObj.WriteElementString("Line", row.Line);
					_xmlObj.WriteElementString("LineType", row.LineType);
					_xmlObj.WriteElementString("Description", row.Description);
					_xmlObj.WriteElementString("Item", row.Item);
					_xmlObj.WriteElementString("UoM", row.UoM);
					_xmlObj.WriteElementString("Qty", row.Qty);
					_xmlObj.WriteElementString("UnitValue", row.UnitValue);
					_xmlObj.WriteElementString("DiscountFormula", row.DiscountFormula);
					_xmlObj.WriteElementString("DiscountAmount", row.DiscountAmount);

					xmlWriter.WriteEndElement();
				}
				xmlWriter.WriteEndElement();

				xmlWriter.WriteEndElement();
			}

			xmlWriter.WriteEndElement();
		}



		//XML READER METHODS


		public void LoadXML(string dataFile)
		{
			// Reads an XML file and imports each top-level node whose name contains SaleOrd or
			// DeliveryNotes. Any exception, including a load or parse failure, is logged rather
			// than rethrown.
			processingFile = dataFile;
			XmlDocument xmlDocLoader = new XmlDocument();
			// With no resolver, external resources that the file refers to, such as DTDs, are not
			// fetched.
			xmlDocLoader.XmlResolver = null;

			try
			{
				xmlDocLoader.Load(dataFile);

				// ChildNodes of the document are its top-level nodes, such as the declaration and
				// the root element, so only a matching root is imported.
				foreach (XmlNode node in xmlDocLoader.ChildNodes)
					if (node.Name.Contains("SaleOrd") || node.Name.Contains("DeliveryNotes"))
						Import(node);
			}
			catch (Exception ex)
			{
				Logger.RegisterMessage(this, ex);
			}
			xmlDocLoader = null;
		}

		/// <summary>
		/// Fills the collection field named after the node by walking the XML tree with ParseNode;
		/// mainDocType keeps that name for CreateOperation.
		/// </summary>
		public void Import(XmlNode xmlNode)
		{
			mainDocType = xmlNode.Name.Replace("", "");
			// Caches the public types nested directly in this class; MyType searches only these.
			types = GetType().GetNestedTypes();
			// GetField returns null when no public field has that name, and this call then throws;
			// LoadXML logs the exception.
			ParseNode(GetType().GetField(mainDocType).GetValue(this), xmlNode);
		}
		/// <summary>
		/// Recursively copies an XML subtree onto an object by matching each child element to a
		/// public field of the same name. String fields receive the element's inner text, fields
		/// whose type name starts with an underscore are descended into, and list fields get one
		/// new item per element.
		/// </summary>
		private void ParseNode(object baseObject, XmlNode xmlNode)
		{
			foreach (XmlNode node in xmlNode.ChildNodes)
			{
				string fieldName = node.Name.Replace("", "")  ;
				// An element with no matching field makes GetField return null, so this line
				// throws. It sits outside the try blocks, so the remaining siblings are abandoned
				// and the nearest enclosing catch, in a calling ParseNode or in LoadXML, logs the
				// exception.
				Type t = baseObject.GetType().GetField(fieldName).FieldType;

				if (IsMyType(t))
				{
					try
					{
						if (IsMyTypeList(t))
						{
							// The item type is derived from the element name: a DetailRow element
							// in a __DetailRow field yields _DetailRow. MyType returns null when
							// no such nested type exists; the next call then throws, and the catch
							// below logs it.
							Type currentType = MyType("_" + fieldName);
							Type[] ConstructorSignature = new Type[0];
							var ti = currentType.GetConstructor(ConstructorSignature);
							// The item type needs a public parameterless constructor. The new item
							// is added first and then fetched back by the index Add returned, so
							// ParseNode fills the object actually stored in the list.
							object Item = ti.Invoke(null);
							int c = ((System.Collections.IList)baseObject.GetType().GetField(fieldName).GetValue(baseObject)).Add(Item);
							object myNewItem = ((System.Collections.IList)baseObject.GetType().GetField(fieldName).GetValue(baseObject))[c];

							ParseNode(myNewItem, node);
						}
						else
							ParseNode(baseObject.GetType().GetField(fieldName).GetValue(baseObject), node);
					}
					catch (Exception ex)
					{
						Logger.RegisterMessage(this, ex);
					}
				}
				else
				{
					try
					{
						// Assigning InnerText works only for string fields. A failure is logged,
						// and parsing continues with the next sibling.
						baseObject.GetType().GetField(fieldName).SetValue(baseObject, node.InnerText);
					}
					catch (Exception ex)
					{
						Logger.RegisterMessage(this, ex);
					}
				}
			}
		}
		/// <summary>
		/// Treats any type whose name starts with an underscore as one of the data classes to
		/// descend into.
		/// </summary>
		private bool IsMyType(Type type)
		{
			if (type.Name.Substring(0, 1) == "_") return true;
			return false;
		}
		/// <summary>
		/// Treats any type whose name starts with two underscores as a list to append to.
		/// </summary>
		private bool IsMyTypeList(Type type)
		{
			if (type.Name.Substring(0, 2) == "__") return true;
			return false;
		}
		/// <summary>
		/// Linear search of the cached nested types by exact name; returns null when none matches.
		/// </summary>
		private Type MyType(string typeName)
		{
			foreach (Type t in types) if (t.Name == typeName) return t;
			return null;
		}

		/// <summary>
		/// Dispatches on the document type recorded by Import; any other name does nothing.
		/// </summary>
		public void CreateOperation()
		{
			switch (mainDocType)
			{
				case "SaleOrd":
					CreateOrder();
					break;
				case "DeliveryNotes":
					CreateSale();
					break;
			}
		}
		private void CreateOrder()
		{

		}
		private void CreateSale()
		{

		}
		/// <summary>
		/// Doubles single quotes so the value can sit inside a quoted SQL literal, turning it's
		/// into it''s; null becomes an empty string.
		/// </summary>
		private static string SqlText(string value)
		{
			return value == null ? "" : value.Replace("'", "''");
		}
		/// <summary>
		/// True when an order operation has a Note equal to the given id.
		/// </summary>
		private bool OrderExist(string id)
		{

			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = " + (int)MIOperation.Order + " AND a.Note = '" + SqlText(id) + "'", "operations");
			return ds.Tables[0].Rows.Count > 0;
		}
		/// <summary>
		/// True when a sale operation's Note equals the text DespatchAdvice, a space, and the id.
		/// </summary>
		private bool SaleExist(string id)
		{
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = " + (int)MIOperation.Sale + " AND a.Note = 'DespatchAdvice " + SqlText(id) + "'", "operations");
			return ds.Tables[0].Rows.Count > 0;
		}
		/// <summary>
		/// Looks up a good by its ID text and returns the ID as an int. It returns 1 when no row
		/// matches or the value is DBNull, so 1 doubles as the not-found result.
		/// </summary>
		private int GetGoodID(string parameter)
		{
			int id = 1;
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods WHERE goods.ID ='" + SqlText(parameter) + "'", "goods");
			if (ds.Tables[0].Rows.Count > 0)
			{
				if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(System.DBNull)) return 1;
				id = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
			}
			return id;
		}
		/// <summary>
		/// Finds a partner ID by Code, with the same fallback to 1; the int result is widened to
		/// long.
		/// </summary>
		private long GetPartnerID(string parameter)
		{
			int id = 1;
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Code ='" + SqlText(parameter) + "'", "partners");
			if (ds.Tables[0].Rows.Count > 0)
			{
				if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(System.DBNull)) return 1;
				id = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
			}
			return id;
		}
		/// <summary>
		/// Moves the shared partners navigator to the ID and returns the Code of its current
		/// partner; the navigator stays positioned there afterwards.
		/// </summary>
		private string GetPartnerCode(long ID)
		{
			GlobalData.WHPro.partners.Find(ID);
			return GlobalData.WHPro.partners.Partner.Code;
		}
		/// <summary>
		/// Same pattern for goods. The Fill methods rely on the goods navigator staying on this
		/// good while they read Name and Measure1.
		/// </summary>
		private string GetGoodCode(long ID)
		{
			GlobalData.WHPro.goods.Find(ID);
			return GlobalData.WHPro.goods.Good.Code;
		}
		/// <summary>
		/// Same pattern for warehouse objects; it returns the Code of the object found.
		/// </summary>
		private string GetObjectCode(long ID)
		{
			GlobalData.WHPro.objects.Find(ID);
			return GlobalData.WHPro.objects.Object.Code;
		}
		/// <summary>
		/// Finds a warehouse object ID by Code, with the same fallback to 1.
		/// </summary>
		private long GetObjectID(string parameter)
		{
			int id = 1;
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects WHERE Code ='" + SqlText(parameter) + "'", "objects");
			if (ds.Tables[0].Rows.Count > 0)
			{
				if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(System.DBNull)) return 1;
				id = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
			}
			return id;
		}
		/// <summary>
		/// Finds a partner ID matching both CardNumber and Code, with the same fallback to 1.
		/// </summary>
		private long GetAlternativePartnerID(string code, string cardNumber)
		{
			int id = 1;
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE CardNumber ='" + SqlText(cardNumber) + "' AND Code ='" + SqlText(code) + "'", "partners");
			if (ds.Tables[0].Rows.Count > 0)
			{
				if (ds.Tables[0].Rows[0]["ID"].GetType() == typeof(System.DBNull)) return 1;
				id = Convert.ToInt32(ds.Tables[0].Rows[0]["ID"]);
			}
			return id;
		}

		/// <summary>
		/// Returns the UserRealTime of the first operations row for the given type and Acct, or the
		/// current time when there is no row. A DBNull value fails the cast.
		/// </summary>
		private DateTime GetLastEditTime(MIOperation operType, long operationNumber)
		{
			DateTime id = DateTime.Now;
			DataSet ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT UserRealTime FROM operations a WHERE OperType = " + (int)operType + " AND Acct = " + operationNumber, "operations");
			if (ds.Tables[0].Rows.Count > 0)
				id = (DateTime)ds.Tables[0].Rows[0]["UserRealTime"];
			return id;
		}

		/// <summary>
		/// Returns the name of the payment type with the given ID; the ID object is concatenated
		/// into the SQL as text.
		/// </summary>
		private string GetPaymentTypeName(object typeID)
		{
			return GlobalData.WHPro.dbApp.ExecuteScalar("SELECT Name FROM paymenttypes WHERE ID = " + typeID).ToString();
		}

		/// <summary>
		/// Returns the name of the payment type used by the first payments row of the operation
		/// with Sign -1 and Mode 1, or '-' when the call returns null.
		/// </summary>
		private string GetPaymentTypeName(int operationNumber, MIOperation mIOperation)
		{
			object res = GlobalData.WHPro.dbApp.ExecuteScalar("SELECT b.Name FROM paymenttypes b WHERE b.ID IN (SELECT TOP 1 a.[Type] FROM payments a WHERE a.Acct = " + operationNumber + " AND a.OperType = " + (int)mIOperation + " AND a.Sign = -1 AND a.Mode = 1) ");
			return res == null ? "-" :  res.ToString();
		}

		/// <summary>
		/// Element-writing helper around one XmlWriter. Every overload uses the maxs prefix and the
		/// static ns, so a Write method must set ns before calling it.
		/// </summary>
		internal class xmlObj
		{
			private XmlWriter _xmlWriter;

			public xmlObj(XmlWriter xmlWriter)
			{
				_xmlWriter = xmlWriter;
			}

			/// <summary>
			/// Null is always skipped; empty or whitespace-only values are skipped only when
			/// dontWriteEmpty is true. So ("Lot", "  ", true) writes nothing, while ("Lot", "",
			/// false) writes an empty Lot element.
			/// </summary>
			public void WriteElementString(string elementName, string elementValue, bool dontWriteEmpty)
			{
				if (string.IsNullOrEmpty(elementValue) && dontWriteEmpty) return;
				if (elementValue == null || elementValue.Trim().Length == 0 && dontWriteEmpty) return;

				WriteElementString(elementName, elementValue);
			}
			/// <summary>
			/// Writes a complete element with text; a null or empty value gives an element with no
			/// content.
			/// </summary>
			public void WriteElementString(string elementName, string elementValue)
			{
				_xmlWriter.WriteElementString("maxs", elementName, ns, elementValue);
			}

			/// <summary>
			/// Writes an element that carries one attribute and no text content.
			/// </summary>
			public void WriteElementString(string elementName, string elementValue, string attributeName, string attributeValue)
			{
				_xmlWriter.WriteStartElement("maxs", elementName, ns);
				_xmlWriter.WriteAttributeString(attributeName, attributeValue);
				_xmlWriter.WriteEndElement();
			}

			/// <summary>
			/// Opens an element with two attributes and leaves it open, so the caller must close it
			/// with WriteEndElement; no text is written.
			/// </summary>
			public void WriteStartElementString(string elementName, string elementValue, string attributeName1, string attributeValue1, string attributeName2, string attributeValue2)
			{
				_xmlWriter.WriteStartElement("maxs", elementName, ns);
				_xmlWriter.WriteAttributeString(attributeName1, attributeValue1); _xmlWriter.WriteAttributeString(attributeName2, attributeValue2);
			}
		}

	}
}

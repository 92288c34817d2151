-- Stand-in for the warehouse program's SQL Server database: its schema as one SQLite script.
-- Written from the SQL Server DDL in 014_WarehouseProOptimizationMSSQLDB/src/DBsettings.2.vb (the
-- same 30 tables and columns; the DDL has no defaults). IDENTITY(1,1) keys are INTEGER PRIMARY KEY
-- AUTOINCREMENT; int/smallint are int, float is float, (small)datetime is datetime, nvarchar(n) is
-- nvarchar(n) COLLATE NOCASE (SQL Server's default collation compares without case). Indexes and
-- filegroups are left out. After the tables come the rows a new database starts with.
CREATE TABLE [VATGroups] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Code] nvarchar(255) COLLATE NOCASE,
	[Name] nvarchar(255) COLLATE NOCASE,
	[VATValue] float
);
CREATE TABLE [UsersSecurity] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[UserID] int,
	[ControlName] nvarchar(100) COLLATE NOCASE,
	[State] int
);
CREATE TABLE [UsersGroups] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Code] nvarchar(255) COLLATE NOCASE,
	[Name] nvarchar(255) COLLATE NOCASE
);
CREATE TABLE [Users] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Code] nvarchar(255) COLLATE NOCASE,
	[Name] nvarchar(255) COLLATE NOCASE,
	[Name2] nvarchar(255) COLLATE NOCASE,
	[IsVeryUsed] int,
	[GroupID] int,
	[Password] nvarchar(50) COLLATE NOCASE,
	[UserLevel] int,
	[Deleted] int,
	[CardNumber] nvarchar(255) COLLATE NOCASE
);
CREATE TABLE [Transformations] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[RootOperType] int NOT NULL,
	[RootAcct] int NOT NULL,
	[FromOperType] int NOT NULL,
	[FromAcct] int NOT NULL,
	[ToOperType] int NOT NULL,
	[ToAcct] int NOT NULL,
	[UserID] int NOT NULL,
	[UserRealTime] datetime
);
CREATE TABLE [System] (
	[Version] nvarchar(20) COLLATE NOCASE NOT NULL PRIMARY KEY,
	[ProductID] int,
	[LastBackup] datetime
);
CREATE TABLE [Store] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[ObjectID] int,
	[GoodID] int,
	[Qtty] float,
	[Price] float,
	[Lot] nvarchar(250) COLLATE NOCASE,
	[LotID] int,
	[LotOrder] int
);
CREATE TABLE [Registration] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Code] nvarchar(255) COLLATE NOCASE,
	[Company] nvarchar(255) COLLATE NOCASE,
	[MOL] nvarchar(255) COLLATE NOCASE,
	[City] nvarchar(255) COLLATE NOCASE,
	[Address] nvarchar(255) COLLATE NOCASE,
	[Phone] nvarchar(255) COLLATE NOCASE,
	[Fax] nvarchar(255) COLLATE NOCASE,
	[eMail] nvarchar(255) COLLATE NOCASE,
	[TaxNo] nvarchar(255) COLLATE NOCASE,
	[Bulstat] nvarchar(255) COLLATE NOCASE,
	[BankName] nvarchar(255) COLLATE NOCASE,
	[BankCode] nvarchar(255) COLLATE NOCASE,
	[BankAcct] nvarchar(255) COLLATE NOCASE,
	[BankVATAcct] nvarchar(255) COLLATE NOCASE,
	[UserID] int,
	[UserRealTime] datetime,
	[IsDefault] int,
	[Note1] nvarchar(255) COLLATE NOCASE,
	[Note2] nvarchar(255) COLLATE NOCASE,
	[Deleted] int
);
CREATE TABLE [PriceRules] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Name] nvarchar(255) COLLATE NOCASE,
	[Formula] nvarchar(1000) COLLATE NOCASE,
	[Enabled] int,
	[Priority] int
);
CREATE TABLE [PaymentTypes] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Name] nvarchar(255) COLLATE NOCASE,
	[PaymentMethod] int
);
CREATE TABLE [Payments] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Acct] int,
	[OperType] int,
	[PartnerID] int,
	[Qtty] float,
	[Mode] int,
	[Sign] int,
	[Date] datetime,
	[UserID] int,
	[ObjectID] int,
	[UserRealTime] datetime,
	[Type] int,
	[TransactionNumber] nvarchar(255) COLLATE NOCASE,
	[EndDate] datetime
);
CREATE TABLE [PartnersGroups] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Code] nvarchar(255) COLLATE NOCASE,
	[Name] nvarchar(255) COLLATE NOCASE
);
CREATE TABLE [Partners] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Code] nvarchar(255) COLLATE NOCASE,
	[Company] nvarchar(255) COLLATE NOCASE,
	[Company2] nvarchar(255) COLLATE NOCASE,
	[MOL] nvarchar(255) COLLATE NOCASE,
	[MOL2] nvarchar(255) COLLATE NOCASE,
	[City] nvarchar(255) COLLATE NOCASE,
	[City2] nvarchar(255) COLLATE NOCASE,
	[Address] nvarchar(255) COLLATE NOCASE,
	[Address2] nvarchar(255) COLLATE NOCASE,
	[Phone] nvarchar(255) COLLATE NOCASE,
	[Phone2] nvarchar(255) COLLATE NOCASE,
	[Fax] nvarchar(255) COLLATE NOCASE,
	[eMail] nvarchar(255) COLLATE NOCASE,
	[TaxNo] nvarchar(255) COLLATE NOCASE,
	[Bulstat] nvarchar(255) COLLATE NOCASE,
	[BankName] nvarchar(255) COLLATE NOCASE,
	[BankCode] nvarchar(255) COLLATE NOCASE,
	[BankAcct] nvarchar(255) COLLATE NOCASE,
	[BankVATName] nvarchar(255) COLLATE NOCASE,
	[BankVATCode] nvarchar(255) COLLATE NOCASE,
	[BankVATAcct] nvarchar(255) COLLATE NOCASE,
	[PriceGroup] int,
	[Discount] float,
	[Type] int,
	[IsVeryUsed] int,
	[UserID] int,
	[GroupID] int,
	[UserRealTime] datetime,
	[Deleted] int,
	[CardNumber] nvarchar(255) COLLATE NOCASE,
	[Note1] nvarchar(255) COLLATE NOCASE,
	[Note2] nvarchar(255) COLLATE NOCASE,
	[PaymentDays] int
);
CREATE TABLE [OperationType] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[BG] nvarchar(255) COLLATE NOCASE,
	[EN] nvarchar(255) COLLATE NOCASE,
	[DE] nvarchar(255) COLLATE NOCASE,
	[RU] nvarchar(255) COLLATE NOCASE,
	[TR] nvarchar(255) COLLATE NOCASE,
	[SQ] nvarchar(255) COLLATE NOCASE,
	[SR] nvarchar(255) COLLATE NOCASE,
	[RO] nvarchar(255) COLLATE NOCASE,
	[GR] nvarchar(255) COLLATE NOCASE
);
CREATE TABLE [Operations] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[OperType] int,
	[Acct] int,
	[GoodID] int,
	[PartnerID] int,
	[ObjectID] int,
	[OperatorID] int,
	[Qtty] float,
	[Sign] int,
	[PriceIn] float,
	[PriceOut] float,
	[VATIn] float,
	[VATOut] float,
	[Discount] float,
	[CurrencyID] int,
	[CurrencyRate] float,
	[Date] datetime,
	[Lot] nvarchar(50) COLLATE NOCASE,
	[LotID] int,
	[Note] nvarchar(255) COLLATE NOCASE,
	[SrcDocID] int,
	[UserID] int,
	[UserRealTime] datetime
);
CREATE TABLE [ObjectsGroups] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Code] nvarchar(255) COLLATE NOCASE,
	[Name] nvarchar(255) COLLATE NOCASE
);
CREATE TABLE [Objects] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Code] nvarchar(255) COLLATE NOCASE,
	[Name] nvarchar(255) COLLATE NOCASE,
	[Name2] nvarchar(255) COLLATE NOCASE,
	[PriceGroup] int,
	[IsVeryUsed] int,
	[GroupID] int,
	[Deleted] int
);
CREATE TABLE [NextAcct] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[NextAcct] nvarchar(50) COLLATE NOCASE NOT NULL UNIQUE
);
CREATE TABLE [Network] (
	[Num] int NOT NULL PRIMARY KEY,
	[Counter] int NOT NULL
);
CREATE TABLE [Lots] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[SerialNo] nvarchar(255) COLLATE NOCASE,
	[EndDate] datetime,
	[ProductionDate] datetime,
	[Location] nvarchar(255) COLLATE NOCASE
);
CREATE TABLE [InternalLog] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Message] nvarchar(3000) COLLATE NOCASE
);
CREATE TABLE [GoodsGroups] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Name] nvarchar(255) COLLATE NOCASE,
	[Code] nvarchar(255) COLLATE NOCASE
);
CREATE TABLE [Goods] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Code] nvarchar(255) COLLATE NOCASE,
	[BarCode1] nvarchar(255) COLLATE NOCASE,
	[BarCode2] nvarchar(255) COLLATE NOCASE,
	[BarCode3] nvarchar(255) COLLATE NOCASE,
	[Catalog1] nvarchar(255) COLLATE NOCASE,
	[Catalog2] nvarchar(255) COLLATE NOCASE,
	[Catalog3] nvarchar(255) COLLATE NOCASE,
	[Name] nvarchar(255) COLLATE NOCASE,
	[Name2] nvarchar(255) COLLATE NOCASE,
	[Measure1] nvarchar(255) COLLATE NOCASE,
	[Measure2] nvarchar(255) COLLATE NOCASE,
	[Ratio] float,
	[PriceIn] float,
	[PriceOut1] float,
	[PriceOut2] float,
	[PriceOut3] float,
	[PriceOut4] float,
	[PriceOut5] float,
	[PriceOut6] float,
	[PriceOut7] float,
	[PriceOut8] float,
	[PriceOut9] float,
	[PriceOut10] float,
	[MinQtty] float,
	[NormalQtty] float,
	[Description] nvarchar(255) COLLATE NOCASE,
	[Type] int,
	[IsRecipe] int,
	[TaxGroup] int,
	[IsVeryUsed] int,
	[GroupID] int,
	[Deleted] int
);
CREATE TABLE [ECRReceipts] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[OperType] int NOT NULL,
	[Acct] int NOT NULL,
	[ReceiptID] int NOT NULL,
	[ReceiptDate] datetime,
	[ReceiptType] int NOT NULL,
	[ECRID] nvarchar(255) COLLATE NOCASE,
	[Description] nvarchar(255) COLLATE NOCASE,
	[Total] float,
	[UserID] int NOT NULL,
	[UserRealTime] datetime
);
CREATE TABLE [Documents] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Acct] int,
	[InvoiceNumber] nvarchar(255) COLLATE NOCASE,
	[OperType] int,
	[InvoiceDate] datetime,
	[DocumentType] int,
	[ExternalInvoiceDate] datetime,
	[ExternalInvoiceNumber] nvarchar(255) COLLATE NOCASE,
	[PaymentType] int,
	[Recipient] nvarchar(255) COLLATE NOCASE,
	[EGN] nvarchar(50) COLLATE NOCASE,
	[Provider] nvarchar(255) COLLATE NOCASE,
	[TaxDate] datetime,
	[Reason] nvarchar(255) COLLATE NOCASE,
	[Description] nvarchar(255) COLLATE NOCASE,
	[Place] nvarchar(255) COLLATE NOCASE
);
CREATE TABLE [CurrenciesHistory] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[CurrencyID] int,
	[ExchangeRate] float,
	[Date] datetime,
	[UserID] int
);
CREATE TABLE [Currencies] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Currency] nvarchar(3) COLLATE NOCASE,
	[Description] nvarchar(255) COLLATE NOCASE,
	[ExchangeRate] float,
	[Deleted] int
);
CREATE TABLE [Configuration] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Key] nvarchar(50) COLLATE NOCASE,
	[Value] nvarchar(50) COLLATE NOCASE,
	[UserID] int
);
CREATE TABLE [CashBook] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Date] datetime,
	[Desc] nvarchar(255) COLLATE NOCASE,
	[OperType] int,
	[Sign] int,
	[Profit] float,
	[UserID] int,
	[UserRealtime] datetime,
	[ObjectID] int
);
CREATE TABLE [ApplicationLog] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[Message] nvarchar(255) COLLATE NOCASE,
	[UserID] int,
	[UserRealtime] datetime,
	[MessageSource] nvarchar(50) COLLATE NOCASE
);
CREATE TABLE [ObjectsAlko] (
	[ID] INTEGER PRIMARY KEY AUTOINCREMENT,
	[ObjectID] int,
	[Address] nvarchar(255) COLLATE NOCASE,
	[KPP] nvarchar(255) COLLATE NOCASE
);

-- Rows a new database starts with.
INSERT INTO [System] ([Version], [ProductID], [LastBackup]) VALUES ('3.07', 16, NULL);

INSERT INTO [UsersGroups] ([ID], [Code], [Name]) VALUES (1, '001', 'Default');
INSERT INTO [Users] ([ID], [Code], [Name], [Name2], [IsVeryUsed], [GroupID], [Password], [UserLevel], [Deleted], [CardNumber])
	VALUES (1, '1', 'Administrator', 'Administrator', 0, 1, '', 3, 0, '');

INSERT INTO [ObjectsGroups] ([ID], [Code], [Name]) VALUES (1, '001', 'Default');
INSERT INTO [Objects] ([ID], [Code], [Name], [Name2], [PriceGroup], [IsVeryUsed], [GroupID], [Deleted])
	VALUES (1, '1', 'Default', 'Default', 2, 0, 1, 0);

INSERT INTO [PartnersGroups] ([ID], [Code], [Name]) VALUES (1, '001', 'Default');
INSERT INTO [Partners] ([ID], [Code], [Company], [Company2], [MOL], [MOL2], [City], [City2], [Address], [Address2], [Phone], [Phone2],
	[Fax], [eMail], [TaxNo], [Bulstat], [BankName], [BankCode], [BankAcct], [BankVATName], [BankVATCode], [BankVATAcct],
	[PriceGroup], [Discount], [Type], [IsVeryUsed], [UserID], [GroupID], [UserRealTime], [Deleted], [CardNumber], [Note1], [Note2], [PaymentDays])
	VALUES (1, '1', 'Default', 'Default', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '',
	2, 0, 0, 0, 1, 1, NULL, 0, '', '', '', 0);

INSERT INTO [VATGroups] ([ID], [Code], [Name], [VATValue]) VALUES (1, '1', 'VAT 20%', 20);
INSERT INTO [VATGroups] ([ID], [Code], [Name], [VATValue]) VALUES (2, '2', 'VAT 9%', 9);
INSERT INTO [VATGroups] ([ID], [Code], [Name], [VATValue]) VALUES (3, '3', 'VAT 0%', 0);

INSERT INTO [GoodsGroups] ([ID], [Name], [Code]) VALUES (1, 'Default', '001');
INSERT INTO [Goods] ([ID], [Code], [BarCode1], [BarCode2], [BarCode3], [Catalog1], [Catalog2], [Catalog3], [Name], [Name2],
	[Measure1], [Measure2], [Ratio], [PriceIn], [PriceOut1], [PriceOut2], [PriceOut3], [PriceOut4], [PriceOut5], [PriceOut6],
	[PriceOut7], [PriceOut8], [PriceOut9], [PriceOut10], [MinQtty], [NormalQtty], [Description], [Type], [IsRecipe], [TaxGroup],
	[IsVeryUsed], [GroupID], [Deleted])
	VALUES (1, '1', '', '', '', '', '', '', 'Default', 'Default', 'pcs', 'pcs', 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, '', 0, 0, 1, 0, 1, 0);

-- Payments.Type (TPaymentType: 1 cash, 2 bank, 3 card, 4 foreign currency).
INSERT INTO [PaymentTypes] ([ID], [Name], [PaymentMethod]) VALUES (1, 'Cash', 1);
INSERT INTO [PaymentTypes] ([ID], [Name], [PaymentMethod]) VALUES (2, 'Bank transfer', 2);
INSERT INTO [PaymentTypes] ([ID], [Name], [PaymentMethod]) VALUES (3, 'Card', 3);
INSERT INTO [PaymentTypes] ([ID], [Name], [PaymentMethod]) VALUES (4, 'Foreign currency', 4);

INSERT INTO [Currencies] ([ID], [Currency], [Description], [ExchangeRate], [Deleted]) VALUES (1, 'EUR', 'Euro', 1, 0);

INSERT INTO [Registration] ([ID], [Code], [Company], [MOL], [City], [Address], [Phone], [Fax], [eMail], [TaxNo], [Bulstat], [BankName],
	[BankCode], [BankAcct], [BankVATAcct], [UserID], [UserRealTime], [IsDefault], [Note1], [Note2], [Deleted])
	VALUES (1, '1', 'Default', '', '', '', '', '', '', '', '', '', '', '', '', 1, NULL, -1, '', '', 0);

-- Working settings read by Configuration.Load (UserID 0: for every user).
INSERT INTO [Configuration] ([Key], [Value], [UserID]) VALUES ('VATPrice', '1', 0);
INSERT INTO [Configuration] ([Key], [Value], [UserID]) VALUES ('VATRegistration', '1', 0);
INSERT INTO [Configuration] ([Key], [Value], [UserID]) VALUES ('PriceFormat', '2', 0);
INSERT INTO [Configuration] ([Key], [Value], [UserID]) VALUES ('QttyFormat', '3', 0);
INSERT INTO [Configuration] ([Key], [Value], [UserID]) VALUES ('WorkMethod', '0', 0);
INSERT INTO [Configuration] ([Key], [Value], [UserID]) VALUES ('Lot', '0', 0);
INSERT INTO [Configuration] ([Key], [Value], [UserID]) VALUES ('DocsByObjects', '0', 0);

-- Operations.OperType names (EN; the other language columns stay empty).
INSERT INTO [OperationType] ([ID], [EN]) VALUES
(1, 'Purchase'),
(2, 'Sale'),
(3, 'Waste'),
(4, 'Stock Taking'),
(5, 'Production'),
(6, 'Production 2'),
(7, 'Transfer'),
(8, 'Transfer 2'),
(9, 'Point Of Sale'),
(10, 'Touch Screen'),
(11, 'Write Off'),
(12, 'Request'),
(13, 'Offer'),
(14, 'Proform Invoice'),
(15, 'Consign'),
(16, 'Sales On Consignment'),
(17, 'Return Consignment'),
(18, 'Purchases On Consignment'),
(19, 'Order'),
(20, 'Raw Material'),
(21, 'Product'),
(22, 'Raw Material 2'),
(23, 'Product 2'),
(24, 'Complex Production'),
(25, 'Complex Production 2'),
(26, 'Debit Note'),
(27, 'Credit Note'),
(28, 'Warranty Card'),
(29, 'Packing Raw Material'),
(30, 'Packing Product'),
(31, 'Packing Give'),
(32, 'Packing Return'),
(33, 'Order Restaurant'),
(34, 'Refund'),
(35, 'Booking'),
(36, 'Advance Payment'),
(37, 'Debit Note By Supplier'),
(38, 'Credit Note By Supplier'),
(39, 'Refund To Supplier');

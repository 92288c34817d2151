Imports DeviceServer.DBServer
Imports DeviceServer.Connection
Imports System.Data.Sql
Imports System.Data.SqlClient


Partial Public Class DBsettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the new database in three round trips. First it runs CREATE DATABASE against master.
    ''' Then it sends one batch with the options, tables and indexes. Last it creates the reindex
    ''' procedure inside the new database. It returns True only when all three succeed. Any
    ''' SqlException propagates out, and steps that already ran stay done. The function has no As
    ''' clause, so its result is an Object. For a SrvVer other than 10 or 9 it creates nothing and
    ''' returns Nothing.
    ''' </summary>
    Function CreateOptimizedDB()

        ' SrvVer 10 is the SQL Server 2008 major version and 9 is SQL Server 2005. Both branches
        ' build the same tables. This branch adds options the 9 branch leaves out, among them
        ' HONOR_BROKER_PRIORITY, which SQL Server 2005 does not accept.
        If SrvVer = 10 Then

            ' DefaultDBFilesPath holds the folder text that the CREATE DATABASE script puts in
            ' front of all ten file names: the primary .mdf, the eight .ndf files and the .LDF
            ' log. It changes only when the registry query below returns a row. It is declared
            ' before the connection so that it stays in scope for the string building further
            ' down, after the reader and the connection have been closed.
            Dim DefaultDBFilesPath As String = ""
            ' The connection points at master because the target database does not exist yet. The
            ' same object is opened and closed again for the first two batches below, so it must
            ' be closed before each new Open or Open throws.
            Dim CS As New SqlConnection("Data Source=" & Server & ";Initial Catalog=master;Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;")
            ' cmdDataBas is used only for the registry lookup. The later batches each get their
            ' own command object on the same connection, so this one keeps its default CommandType
            ' of Text and its default timeout. Text is what lets the DECLARE, EXECUTE and SELECT
            ' statements below run together as one batch.
            Dim cmdDataBas As SqlCommand
            ' CreateCommand returns a SqlCommand whose Connection is already CS, so no Connection
            ' assignment is needed. CS is still closed at this point. That is allowed, because
            ' only the Execute call needs an open connection, and the Open two lines below
            ' supplies it.
            cmdDataBas = CS.CreateCommand
            ' xp_instance_regread maps this MSSQLServer key to the running instance's own registry
            ' hive, so a named instance gets its own SQLDataRoot. The appended '\Data\' ends in a
            ' backslash so that file names can be appended to it directly in the CREATE DATABASE
            ' text. This command keeps the default 30-second timeout.
            cmdDataBas.CommandText = "DECLARE @retvalue int, @data_dir varchar(500) EXECUTE @retvalue = master.dbo.xp_instance_regread 'HKEY_LOCAL_MACHINE', 'SOFTWARE\Microsoft\MSSQLServer\Setup','SQLDataRoot', @param = @data_dir OUTPUT Select @data_dir+'\Data\'"
            ' This first Open is also the first contact with the server. A wrong Server, Login or
            ' Password fails here with a SqlException. At that point TextBox1 has not been read
            ' and NewDBName has not been set, so nothing on the server and nothing in the form's
            ' fields has changed yet.
            CS.Open()
            ' The reader is needed only for the one path value. It is closed explicitly below,
            ' before CS is closed, so the connection is never closed while a reader on it is still
            ' open.
            Dim DRDBFilesPath As SqlDataReader
            ' ExecuteReader sends the whole registry batch in one round trip. The final SELECT
            ' returns a varchar(500) column, which maps to a .NET String, so GetString(0) can read
            ' it without a cast error when the value is not NULL.
            DRDBFilesPath = cmdDataBas.ExecuteReader()
            ' If the batch yields no row, Read returns False at once, the loop body never runs,
            ' and DefaultDBFilesPath keeps the value it was declared with.
            While DRDBFilesPath.Read
                ' The query yields one row, and the loop keeps the last value read. If the
                ' registry value is missing, the concatenation gives NULL under the session's
                ' usual CONCAT_NULL_YIELDS_NULL ON. GetString then throws SqlNullValueException,
                ' and the method stops before anything is created.
                DefaultDBFilesPath = DRDBFilesPath.GetString(0)
            End While
            ' The reader has to be closed before CS runs another command, because without MARS a
            ' connection allows only one open reader.
            DRDBFilesPath.Close()
            ' CS is closed here instead of being left open while the long scripts are built. With
            ' SqlClient's default pooling, the next CS.Open at the CREATE DATABASE step can reuse
            ' a pooled connection for the same connection string instead of logging in again.
            ' Nothing from this session, such as variables declared in the batch, carries over to
            ' the later batches.
            CS.Close()


            ' The raw text goes into NewDBName and, unchanged, into the connection string used for
            ' the procedure step. The three forms below cover the three places where the name sits
            ' inside T-SQL.
            Dim DBName As String = TextBox1.Text.ToString
            ' NewDBName is set before anything is created, so it holds the entered name even when
            ' a later step throws.
            NewDBName = DBName
            ' Inside [ ] a closing bracket is written twice, so a name like a]b becomes [a]]b].
            Dim SafeDBName As String = DBName.Replace("]", "]]")
            ' Inside N'...' literals a quote is written twice, so O'Neil becomes N'O''Neil'. The
            ' logical and physical file names are built from this form too. The doubling exists
            ' only in the SQL text, not in the names on disk.
            Dim SafeDBNameLiteral As String = DBName.Replace("'", "''")
            Dim SafeDBNameComment As String = DBName.Replace("/*", "/ *").Replace("*/", "* /")

            ' This branch moves progress from 5 to 30 only.
            OptimizeAll.ReportProgress(5)
            ' Creates the database with nine data files, one per filegroup, and one log file, all
            ' in the instance data folder. They are named after the database: Shop gives
            ' Shop_new.mdf, Shop_cashbook.ndf and so on, up to Shop_log.LDF. Each file starts at
            ' 204800 KB (200 MB), except Goods at 20480 KB (20 MB). That is 8 × 200 + 20 = 1620 MB
            ' of data plus 200 MB of log, 1820 MB of disk before any row exists. Data files grow
            ' in fixed 20 MB steps. The log grows by 10% of its current size, so its first step is
            ' 20 MB and later steps get larger. CREATE DATABASE fails if the name is taken or if
            ' any of these files already exists. The filegroup names declared here are referred to
            ' by name in the ON [...] clauses of the table script, so a rename has to be made in
            ' both places.
            Dim strCreateDB As String = "USE [master]
/****** Object:  Database [" & SafeDBNameComment & "]    Script Date: 09/03/2012 21:45:29 ******/
CREATE DATABASE [" & SafeDBName & "] ON  PRIMARY 
( NAME = N'" & SafeDBNameLiteral & "', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_new.mdf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Cashbook] 
( NAME = N'" & SafeDBNameLiteral & "_cashbook', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_cashbook.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Documents] 
( NAME = N'" & SafeDBNameLiteral & "_documents', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_documents.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Ecrreceipts] 
( NAME = N'" & SafeDBNameLiteral & "_Ecrreceipts', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_Ecrreceipts.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Goods] 
( NAME = N'" & SafeDBNameLiteral & "_Goods', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_Goods.ndf' , SIZE = 20480KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Indexes] 
( NAME = N'" & SafeDBNameLiteral & "_Indexes', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_Indexes.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Operations] 
( NAME = N'" & SafeDBNameLiteral & "_operations', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_operations.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Payments] 
( NAME = N'" & SafeDBNameLiteral & "_payments', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_payments.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Store] 
( NAME = N'" & SafeDBNameLiteral & "_Store', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_Store.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB )
 LOG ON 
( NAME = N'" & SafeDBNameLiteral & "_log', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_log.LDF' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 10%)"


            ' This first piece of the table batch runs while the session is still in master, so
            ' each ALTER DATABASE names the target explicitly. Only the USE near its end moves the
            ' session into the new database, so that the CREATE TABLE statements land there. The
            ' OFF values for ANSI_NULLS, ANSI_WARNINGS, CONCAT_NULL_YIELDS_NULL and
            ' QUOTED_IDENTIFIER are only database defaults. SqlClient turns these session options
            ' ON when it connects, so the defaults reach only clients that leave them unset.
            ' RECOVERY FULL keeps log records until a log backup is taken, so without log backups
            ' the log keeps growing in its 10% steps.
            Dim CreateDBAdditionalSettings As String = "ALTER DATABASE [" & SafeDBName & "] SET COMPATIBILITY_LEVEL = 90
IF (1 = FULLTEXTSERVICEPROPERTY('IsFullTextInstalled'))
begin
EXEC [" & SafeDBName & "].[dbo].[sp_fulltext_database] @action = 'enable'
end
ALTER DATABASE [" & SafeDBName & "] SET ANSI_NULL_DEFAULT OFF
ALTER DATABASE [" & SafeDBName & "] SET ANSI_NULLS OFF
ALTER DATABASE [" & SafeDBName & "] SET ANSI_PADDING OFF
ALTER DATABASE [" & SafeDBName & "] SET ANSI_WARNINGS OFF
ALTER DATABASE [" & SafeDBName & "] SET ARITHABORT OFF
ALTER DATABASE [" & SafeDBName & "] SET AUTO_CLOSE OFF
ALTER DATABASE [" & SafeDBName & "] SET AUTO_CREATE_STATISTICS ON
ALTER DATABASE [" & SafeDBName & "] SET AUTO_SHRINK OFF
ALTER DATABASE [" & SafeDBName & "] SET AUTO_UPDATE_STATISTICS ON
ALTER DATABASE [" & SafeDBName & "] SET CURSOR_CLOSE_ON_COMMIT OFF
ALTER DATABASE [" & SafeDBName & "] SET CURSOR_DEFAULT  GLOBAL
ALTER DATABASE [" & SafeDBName & "] SET CONCAT_NULL_YIELDS_NULL OFF
ALTER DATABASE [" & SafeDBName & "] SET NUMERIC_ROUNDABORT OFF
ALTER DATABASE [" & SafeDBName & "] SET QUOTED_IDENTIFIER OFF
ALTER DATABASE [" & SafeDBName & "] SET RECURSIVE_TRIGGERS OFF
ALTER DATABASE [" & SafeDBName & "] SET DISABLE_BROKER
ALTER DATABASE [" & SafeDBName & "] SET AUTO_UPDATE_STATISTICS_ASYNC OFF
ALTER DATABASE [" & SafeDBName & "] SET DATE_CORRELATION_OPTIMIZATION OFF
ALTER DATABASE [" & SafeDBName & "] SET TRUSTWORTHY OFF
ALTER DATABASE [" & SafeDBName & "] SET HONOR_BROKER_PRIORITY OFF
ALTER DATABASE [" & SafeDBName & "] SET ALLOW_SNAPSHOT_ISOLATION OFF
ALTER DATABASE [" & SafeDBName & "] SET PARAMETERIZATION SIMPLE
ALTER DATABASE [" & SafeDBName & "] SET READ_COMMITTED_SNAPSHOT OFF
ALTER DATABASE [" & SafeDBName & "] SET READ_WRITE
ALTER DATABASE [" & SafeDBName & "] SET RECOVERY FULL
ALTER DATABASE [" & SafeDBName & "] SET MULTI_USER
ALTER DATABASE [" & SafeDBName & "] SET PAGE_VERIFY TORN_PAGE_DETECTION
ALTER DATABASE [" & SafeDBName & "] SET DB_CHAINING OFF
EXEC sys.sp_db_vardecimal_storage_format N'" & SafeDBNameLiteral & "', N'ON'
USE [" & SafeDBName & "]
/****** Object:  Table [dbo].[VATGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[VATGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
	[VATValue] [float] NULL,
 CONSTRAINT [PK_VATGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_VATGroups] ON [dbo].[VATGroups] 
(
	[Code] ASC,
	[Name] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[UsersSecurity]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[UsersSecurity](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[UserID] [int] NULL,
	[ControlName] [nvarchar](100) NULL,
	[State] [int] NULL,
 CONSTRAINT [PK_UsersSecurity] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_UsersSecurity] ON [dbo].[UsersSecurity] 
(
	[UserID] ASC,
	[ControlName] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[UsersGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[UsersGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
 CONSTRAINT [PK_UsersGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_UsersGroups] ON [dbo].[UsersGroups] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Users]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Users](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
	[Name2] [nvarchar](255) NULL,
	[IsVeryUsed] [int] NULL,
	[GroupID] [int] NULL,
	[Password] [nvarchar](50) NULL,
	[UserLevel] [int] NULL,
	[Deleted] [int] NULL,
	[CardNumber] [nvarchar](255) NULL,
 CONSTRAINT [PK_Users] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Users] ON [dbo].[Users] 
(
	[Code] ASC,
	[Name] ASC,
	[GroupID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Transformations]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Transformations](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[RootOperType] [int] NOT NULL,
	[RootAcct] [int] NOT NULL,
	[FromOperType] [int] NOT NULL,
	[FromAcct] [int] NOT NULL,
	[ToOperType] [int] NOT NULL,
	[ToAcct] [int] NOT NULL,
	[UserID] [int] NOT NULL,
	[UserRealTime] [datetime] NULL,
 CONSTRAINT [PK_Transformations] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Transformations] ON [dbo].[Transformations] 
(
	[RootOperType] ASC,
	[RootAcct] ASC,
	[FromOperType] ASC,
	[FromAcct] ASC,
	[ToOperType] ASC,
	[ToAcct] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[System]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[System](
	[Version] [nvarchar](20) NOT NULL,
	[ProductID] [smallint] NULL,
	[LastBackup] [smalldatetime] NULL,
 CONSTRAINT [PK_System] PRIMARY KEY CLUSTERED 
(
	[Version] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Store]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Store](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[ObjectID] [int] NULL,
	[GoodID] [int] NULL,
	[Qtty] [float] NULL,
	[Price] [float] NULL,
	[Lot] [nvarchar](250) NULL,
	[LotID] [int] NULL,
	[LotOrder] [int] NULL,
 CONSTRAINT [PK_Store] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Store]
) ON [Store]
CREATE NONCLUSTERED INDEX [IX_Store_Goodid] ON [dbo].[Store]  
( 
	[ObjectID] ASC 
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
CREATE NONCLUSTERED INDEX [IX_Store_Lot] ON [dbo].[Store]  
( 
	[Lot] ASC 
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
CREATE NONCLUSTERED INDEX [IX_Store_LotID] ON [dbo].[Store]  
( 
	[LotID] ASC 
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
CREATE NONCLUSTERED INDEX [IX_Store_ObjectID] ON [dbo].[Store]  
( 
	[ObjectID] ASC 
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
/****** Object:  Table [dbo].[Registration]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Registration](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Company] [nvarchar](255) NULL,
	[MOL] [nvarchar](255) NULL,
	[City] [nvarchar](255) NULL,
	[Address] [nvarchar](255) NULL,
	[Phone] [nvarchar](255) NULL,
	[Fax] [nvarchar](255) NULL,
	[eMail] [nvarchar](255) NULL,
	[TaxNo] [nvarchar](255) NULL,
	[Bulstat] [nvarchar](255) NULL,
	[BankName] [nvarchar](255) NULL,
	[BankCode] [nvarchar](255) NULL,
	[BankAcct] [nvarchar](255) NULL,
	[BankVATAcct] [nvarchar](255) NULL,
	[UserID] [int] NULL,
	[UserRealTime] [datetime] NULL,
	[IsDefault] [int] NULL,
	[Note1] [nvarchar](255) NULL,
	[Note2] [nvarchar](255) NULL,
	[Deleted] [int] NULL,
 CONSTRAINT [PK_Registration] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Registration] ON [dbo].[Registration] 
(
	[Code] ASC,
	[Company] ASC,
	[MOL] ASC,
	[TaxNo] ASC,
	[Bulstat] ASC,
	[BankCode] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[PriceRules]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[PriceRules](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Name] [nvarchar](255) NULL,
	[Formula] [nvarchar](1000) NULL,
	[Enabled] [int] NULL,
	[Priority] [int] NULL,
 CONSTRAINT [PK_PriceRules] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[PaymentTypes]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[PaymentTypes](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Name] [nvarchar](255) NULL,
	[PaymentMethod] [int] NULL,
 CONSTRAINT [PK_PaymentTypes] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_PaymentTypes] ON [dbo].[PaymentTypes] 
(
	[PaymentMethod] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Payments]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Payments](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Acct] [int] NULL,
	[OperType] [int] NULL,
	[PartnerID] [int] NULL,
	[Qtty] [float] NULL,
	[Mode] [int] NULL,
	[Sign] [int] NULL,
	[Date] [smalldatetime] NULL,
	[UserID] [int] NULL,
	[ObjectID] [int] NULL,
	[UserRealTime] [datetime] NULL,
	[Type] [int] NULL,
	[TransactionNumber] [nvarchar](255) NULL,
	[EndDate] [smalldatetime] NULL,
 CONSTRAINT [PK_Payments] PRIMARY KEY CLUSTERED
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Payments]
) ON [Payments]
CREATE NONCLUSTERED INDEX [IX_Payments_Combined] ON [dbo].[Payments]   
(  
	[OperType] ASC,  
	[PartnerID] ASC,  
	[ObjectID] ASC  
)  
INCLUDE ( [Acct]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]  
CREATE NONCLUSTERED INDEX [IX_Payments_Date] ON [dbo].[Payments] 
(
	[Date] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Payments_EndDate] ON [dbo].[Payments] 
(
	[EndDate] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Payments_Objectid_UserID_Mode] ON [dbo].[Payments] 
(
	[ObjectID] ASC,
	[UserID] ASC,
	[Mode] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Payments_Opertype] ON [dbo].[Payments] 
(
	[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Payments_PartnerID] ON [dbo].[Payments] 
(
	[PartnerID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[PartnersGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[PartnersGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
 CONSTRAINT [PK_PartnersGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
"

            ' This piece continues the same batch. It opens by indexing PartnersGroups, which the
            ' previous piece creates, so it cannot run on its own. Partners and OperationType stay
            ' on PRIMARY. IX_Operations_Date carries GoodID, ObjectID, Qtty and Sign as included
            ' columns. A query that filters on Date and reads only those columns can therefore be
            ' answered without touching the clustered rows in [Operations].
            ' IX_Operations_Get_Next_Acct includes Acct, and IX_Operations_LastSalePrice includes
            ' ID, PriceOut and Date, in the same way. IX_Operations_Partner_Price_Get keys Date
            ' and ID in descending order, so a scan of it meets the newest rows first. The three
            ' CREATE STATISTICS give the optimizer multi-column density for exactly the column
            ' sets named. Index and statistics names must be unique per table, or the whole batch
            ' stops at the duplicate.
            Dim CreatePartnersGroupsIndexes As String = "CREATE NONCLUSTERED INDEX [IX_PartnersGroups] ON [dbo].[PartnersGroups] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Partners]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Partners](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Company] [nvarchar](255) NULL,
	[Company2] [nvarchar](255) NULL,
	[MOL] [nvarchar](255) NULL,
	[MOL2] [nvarchar](255) NULL,
	[City] [nvarchar](255) NULL,
	[City2] [nvarchar](255) NULL,
	[Address] [nvarchar](255) NULL,
	[Address2] [nvarchar](255) NULL,
	[Phone] [nvarchar](255) NULL,
	[Phone2] [nvarchar](255) NULL,
	[Fax] [nvarchar](255) NULL,
	[eMail] [nvarchar](255) NULL,
	[TaxNo] [nvarchar](255) NULL,
	[Bulstat] [nvarchar](255) NULL,
	[BankName] [nvarchar](255) NULL,
	[BankCode] [nvarchar](255) NULL,
	[BankAcct] [nvarchar](255) NULL,
	[BankVATName] [nvarchar](255) NULL,
	[BankVATCode] [nvarchar](255) NULL,
	[BankVATAcct] [nvarchar](255) NULL,
	[PriceGroup] [int] NULL,
	[Discount] [float] NULL,
	[Type] [smallint] NULL,
	[IsVeryUsed] [smallint] NULL,
	[UserID] [int] NULL,
	[GroupID] [int] NULL,
	[UserRealTime] [datetime] NULL,
	[Deleted] [int] NULL,
	[CardNumber] [nvarchar](255) NULL,
	[Note1] [nvarchar](255) NULL,
	[Note2] [nvarchar](255) NULL,
	[PaymentDays] [int] NULL,
 CONSTRAINT [PK_Partners] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Partners] ON [dbo].[Partners] 
(
	[Code] ASC,
	[MOL] ASC,
	[TaxNo] ASC,
	[Bulstat] ASC,
	[BankCode] ASC,
	[BankVATCode] ASC,
	[UserID] ASC,
	[GroupID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Partners_Company] ON [dbo].[Partners] 
(
	[Company] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[OperationType]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[OperationType](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[BG] [nvarchar](255) NULL,
	[EN] [nvarchar](255) NULL,
	[DE] [nvarchar](255) NULL,
	[RU] [nvarchar](255) NULL,
	[TR] [nvarchar](255) NULL,
	[SQ] [nvarchar](255) NULL,
	[SR] [nvarchar](255) NULL,
	[RO] [nvarchar](255) NULL,
	[GR] [nvarchar](255) NULL,
 CONSTRAINT [PK_OperationType] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Operations]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Operations](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[OperType] [int] NULL,
	[Acct] [int] NULL,
	[GoodID] [int] NULL,
	[PartnerID] [int] NULL,
	[ObjectID] [int] NULL,
	[OperatorID] [int] NULL,
	[Qtty] [float] NULL,
	[Sign] [int] NULL,
	[PriceIn] [float] NULL,
	[PriceOut] [float] NULL,
	[VATIn] [float] NULL,
	[VATOut] [float] NULL,
	[Discount] [float] NULL,
	[CurrencyID] [int] NULL,
	[CurrencyRate] [float] NULL,
	[Date] [smalldatetime] NULL,
	[Lot] [nvarchar](50) NULL,
	[LotID] [int] NULL,
	[Note] [nvarchar](255) NULL,
	[SrcDocID] [int] NULL,
	[UserID] [int] NULL,
	[UserRealTime] [datetime] NULL,
 CONSTRAINT [PK_Operations] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Operations]
) ON [Operations]
CREATE NONCLUSTERED INDEX [IX_Operations_Date] ON [dbo].[Operations] 
(
	[Date] ASC
) INCLUDE ( [GoodID],[ObjectID],[Qtty],[Sign]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_Lot] ON [dbo].[Operations] 
(
	[Lot] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_LotID] ON [dbo].[Operations] 
(
	[LotID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_OperatorID_SrcDocID_UserID_CurrencyID] ON [dbo].[Operations] 
(
	[OperatorID] ASC,
	[CurrencyID] ASC,
	[SrcDocID] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_Opertype] ON [dbo].[Operations] 
(
	[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_Get_Next_Acct] ON [dbo].[Operations]  
( 
	[ObjectID] ASC, 
	[OperType] ASC 
) 
INCLUDE ( [Acct]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
CREATE NONCLUSTERED INDEX [IX_Operations_Partner_Price_Get] ON [dbo].[Operations]   
(  
	[Date] DESC,  
	[ID] DESC,  
	[GoodID] ASC,  
	[PartnerID] ASC,  
	[OperType] ASC  
)  
INCLUDE ( [PriceOut]) WITH (SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF) ON [Indexes]  
CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat1] ON [dbo].[Operations]([OperType], [PartnerID], [GoodID], [Date], [ID])  
CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat2] ON [dbo].[Operations]([PartnerID], [GoodID])  
CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat3] ON [dbo].[Operations]([Date], [GoodID], [PartnerID])  
CREATE NONCLUSTERED INDEX [IX_Opetaiotns_Goodid] ON [dbo].[Operations] 
(
	[GoodID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Opetaiotns_ObjectID] ON [dbo].[Operations] 
(
	[ObjectID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Opetaiotns_PartnerID] ON [dbo].[Operations] 
(
	[PartnerID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_LastSalePrice] ON [dbo].[Operations]
([GoodID],[PartnerID],[OperType]) INCLUDE([ID], [PriceOut], [Date]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON)  ON [Indexes]
/****** Object:  Table [dbo].[ObjectsGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[ObjectsGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
 CONSTRAINT [PK_ObjectsGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_ObjectsGroups] ON [dbo].[ObjectsGroups] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Objects]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
"

            ' NextAcct is clustered on its nvarchar NextAcct column, not on ID. Values must be
            ' unique there, and rows sort as text, so '10' comes before '9'. Network has no
            ' IDENTITY, so callers must supply a unique Num for every row. Goods sits on the
            ' [Goods] filegroup, whose file starts at only 20 MB and then grows in 20 MB steps.
            ' The piece ends with the SET lines that belong to the ECRReceipts table opening the
            ' next piece.
            Dim CreateObjectsTable As String = "CREATE TABLE [dbo].[Objects](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
	[Name2] [nvarchar](255) NULL,
	[PriceGroup] [int] NULL,
	[IsVeryUsed] [int] NULL,
	[GroupID] [int] NULL,
	[Deleted] [int] NULL,
 CONSTRAINT [PK_Objects] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Objects] ON [dbo].[Objects] 
(
	[Code] ASC,
	[Name] ASC,
	[GroupID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[NextAcct]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[NextAcct](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[NextAcct] [nvarchar](50) NOT NULL,
 CONSTRAINT [PK_NextAcct] PRIMARY KEY CLUSTERED 
(
	[NextAcct] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Network]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Network](
	[Num] [int] NOT NULL,
	[Counter] [int] NOT NULL,
 CONSTRAINT [PK_Network] PRIMARY KEY CLUSTERED 
(
	[Num] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Lots]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Lots](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[SerialNo] [nvarchar](255) NULL,
	[EndDate] [smalldatetime] NULL,
	[ProductionDate] [smalldatetime] NULL,
	[Location] [nvarchar](255) NULL,
 CONSTRAINT [PK_Lots] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Lots] ON [dbo].[Lots] 
(
	[SerialNo] ASC,
	[EndDate] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[InternalLog]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[InternalLog](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Message] [nvarchar](3000) NULL,
 CONSTRAINT [PK_InternalLog] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[GoodsGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[GoodsGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Name] [nvarchar](255) NULL,
	[Code] [nvarchar](255) NULL,
 CONSTRAINT [PK_GoodsGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_GoodsGroups] ON [dbo].[GoodsGroups] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Goods]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Goods](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[BarCode1] [nvarchar](255) NULL,
	[BarCode2] [nvarchar](255) NULL,
	[BarCode3] [nvarchar](255) NULL,
	[Catalog1] [nvarchar](255) NULL,
	[Catalog2] [nvarchar](255) NULL,
	[Catalog3] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
	[Name2] [nvarchar](255) NULL,
	[Measure1] [nvarchar](255) NULL,
	[Measure2] [nvarchar](255) NULL,
	[Ratio] [float] NULL,
	[PriceIn] [float] NULL,
	[PriceOut1] [float] NULL,
	[PriceOut2] [float] NULL,
	[PriceOut3] [float] NULL,
	[PriceOut4] [float] NULL,
	[PriceOut5] [float] NULL,
	[PriceOut6] [float] NULL,
	[PriceOut7] [float] NULL,
	[PriceOut8] [float] NULL,
	[PriceOut9] [float] NULL,
	[PriceOut10] [float] NULL,
	[MinQtty] [float] NULL,
	[NormalQtty] [float] NULL,
	[Description] [nvarchar](255) NULL,
	[Type] [int] NULL,
	[IsRecipe] [int] NULL,
	[TaxGroup] [int] NULL,
	[IsVeryUsed] [int] NULL,
	[GroupID] [int] NULL,
	[Deleted] [int] NULL,
 CONSTRAINT [PK_Goods] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Goods]
) ON [Goods]
CREATE NONCLUSTERED INDEX [IX_Goods_Barcode1] ON [dbo].[Goods] 
(
	[BarCode1] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Barcode2] ON [dbo].[Goods] 
(
	[BarCode2] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Barcode3] ON [dbo].[Goods] 
(
	[BarCode3] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Catalog1] ON [dbo].[Goods] 
(
	[Catalog1] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Catalog2] ON [dbo].[Goods] 
(
	[Catalog2] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Catalog3] ON [dbo].[Goods] 
(
	[Catalog3] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Code] ON [dbo].[Goods] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Name] ON [dbo].[Goods] 
(
	[Name] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Name2_GroupID] ON [dbo].[Goods] 
(
	[Name2] ASC,
	[GroupID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[ECRReceipts]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
"
            ' This is the last piece of the batch and needs no trailing newline, since nothing is
            ' appended after it. Every insert into ECRReceipts must supply OperType, Acct,
            ' ReceiptID, ReceiptType and UserID, which are NOT NULL and have no defaults.
            ' Documents and CashBook go to their own filegroups, and the other tables here stay on
            ' PRIMARY. Configuration stores Key and Value in at most 50 characters each. With
            ' ANSI_WARNINGS ON, a longer value is rejected with a truncation error instead of
            ' being cut.
            Dim CreateECRReceiptsTables As String = "CREATE TABLE [dbo].[ECRReceipts](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[OperType] [int] NOT NULL,
	[Acct] [int] NOT NULL,
	[ReceiptID] [int] NOT NULL,
	[ReceiptDate] [datetime] NULL,
	[ReceiptType] [int] NOT NULL,
	[ECRID] [nvarchar](255) NULL,
	[Description] [nvarchar](255) NULL,
	[Total] [float] NULL,
	[UserID] [int] NOT NULL,
	[UserRealTime] [datetime] NULL,
 CONSTRAINT [PK_ECRReceipts] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Ecrreceipts]
) ON [Ecrreceipts]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_acct] ON [dbo].[ECRReceipts] 
(
	[Acct] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ECRID] ON [dbo].[ECRReceipts] 
(
	[ECRID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_Opertype] ON [dbo].[ECRReceipts] 
(
	[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ReceiptID] ON [dbo].[ECRReceipts] 
(
	[ReceiptID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ReceiptType] ON [dbo].[ECRReceipts] 
(
	[ReceiptType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_UserID] ON [dbo].[ECRReceipts] 
(
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Documents]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Documents](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Acct] [int] NULL,
	[InvoiceNumber] [nvarchar](255) NULL,
	[OperType] [smallint] NULL,
	[InvoiceDate] [smalldatetime] NULL,
	[DocumentType] [smallint] NULL,
	[ExternalInvoiceDate] [smalldatetime] NULL,
	[ExternalInvoiceNumber] [nvarchar](255) NULL,
	[PaymentType] [smallint] NULL,
	[Recipient] [nvarchar](255) NULL,
	[EGN] [nvarchar](50) NULL,
	[Provider] [nvarchar](255) NULL,
	[TaxDate] [smalldatetime] NULL,
	[Reason] [nvarchar](255) NULL,
	[Description] [nvarchar](255) NULL,
	[Place] [nvarchar](255) NULL,
 CONSTRAINT [PK_Documents] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Documents]
) ON [Documents]
CREATE NONCLUSTERED INDEX [IX_Documents_Acct] ON [dbo].[Documents] 
(
	[Acct] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Documents_InvoiceDate] ON [dbo].[Documents] 
(
	[InvoiceDate] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Documents_InvoiceNumber] ON [dbo].[Documents] 
(
	[InvoiceNumber] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Documents_Opertype] ON [dbo].[Documents] 
(
	[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Documents_Recepient] ON [dbo].[Documents] 
(
	[Recipient] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[CurrenciesHistory]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[CurrenciesHistory](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[CurrencyID] [int] NULL,
	[ExchangeRate] [float] NULL,
	[Date] [smalldatetime] NULL,
	[UserID] [int] NULL,
 CONSTRAINT [PK_CurrenciesHistory] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_CurrenciesHistory] ON [dbo].[CurrenciesHistory] 
(
	[CurrencyID] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Currencies]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Currencies](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Currency] [nvarchar](3) NULL,
	[Description] [nvarchar](255) NULL,
	[ExchangeRate] [float] NULL,
	[Deleted] [int] NULL,
 CONSTRAINT [PK_Currencies] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Configuration]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Configuration](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Key] [nvarchar](50) NULL,
	[Value] [nvarchar](50) NULL,
	[UserID] [int] NULL,
 CONSTRAINT [PK_Configuration] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Configuration] ON [dbo].[Configuration] 
(
	[Key] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[CashBook]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[CashBook](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Date] [smalldatetime] NULL,
	[Desc] [nvarchar](255) NULL,
	[OperType] [int] NULL,
	[Sign] [int] NULL,
	[Profit] [float] NULL,
	[UserID] [int] NULL,
	[UserRealtime] [datetime] NULL,
	[ObjectID] [int] NULL,
 CONSTRAINT [PK_CashBook] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Cashbook]
) ON [Cashbook]
CREATE NONCLUSTERED INDEX [IX_CashBook] ON [dbo].[CashBook] 
(
	[UserID] ASC,
	[ObjectID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_CashBook_Date] ON [dbo].[CashBook]
(
[Date] Asc
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_CashBook_Opertype] ON [dbo].[CashBook]
(
[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[ApplicationLog]    Script Date: 09/03/2012 21:45:44 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[ApplicationLog](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Message] [nvarchar](255) NULL,
	[UserID] [int] NULL,
	[UserRealtime] [datetime] NULL,
	[MessageSource] [nvarchar](50) NULL,
 CONSTRAINT [PK_ApplicationLog] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_ApplicationLog] ON [dbo].[ApplicationLog] 
(
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]"

            ' asp_reindex rebuilds every index of each table in @database that has at least one
            ' index at or above @fragpercent percent fragmentation. For example, @fragpercent = 30
            ' picks a table whose worst index is at 35% and rebuilds all its indexes, including
            ' those at 2%. DISTINCT lists each table once even when several of its indexes
            ' qualify. 'SAMPLED' estimates fragmentation from a sample of pages rather than
            ' reading every page. The OBJECT_SCHEMA_NAME and OBJECT_NAME calls pass database_id so
            ' that the names resolve in @database whichever database the procedure runs from. A
            ' NULL from DB_ID makes the function report on all databases. The online rebuild is
            ' tried first. When it raises an error, as on editions without online index
            ' operations, the CATCH repeats it offline, which blocks the table while it runs. An
            ' error in the offline retry is not caught and ends the run. The text goes to the
            ' server as its own batch because CREATE PROCEDURE must be the first statement in a
            ' batch.
            Dim ReindexProcedure As String = "CREATE PROCEDURE [dbo].[asp_reindex] @database SYSNAME, @fragpercent INT
AS
DECLARE @cmd NVARCHAR(max),
@table SYSNAME,
@schema SYSNAME
DECLARE curtable CURSOR FOR
SELECT DISTINCT OBJECT_SCHEMA_NAME(object_id, database_id) SchemaName,
OBJECT_NAME(object_id,database_id) TableName
FROM sys.dm_db_index_physical_stats (DB_ID(@database),NULL,NULL,NULL,'SAMPLED')
WHERE avg_fragmentation_in_percent >= @fragpercent
FOR READ ONLY
OPEN curtable
FETCH curtable INTO @schema, @table
WHILE @@FETCH_STATUS = 0
BEGIN
SET @cmd = 'ALTER INDEX ALL ON ' + QUOTENAME(@database) + '.' + QUOTENAME(@schema) + '.' + QUOTENAME(@table)
+ ' REBUILD WITH (ONLINE = ON)'
BEGIN TRY
EXEC sp_executesql @cmd
END TRY
BEGIN CATCH
BEGIN
SET @cmd = 'ALTER INDEX ALL ON ' + QUOTENAME(@database) + '.' + QUOTENAME(@schema) + '.'
+ QUOTENAME(@table) + ' REBUILD WITH (ONLINE = OFF)'
EXEC sp_executesql @cmd
END
END CATCH
FETCH curtable INTO @schema, @table
END
CLOSE curtable
DEALLOCATE curtable"

            ' Progress goes to 10 once every script string has been built and before the first
            ' statement that changes the server runs. If 10 is the last value seen, the failure
            ' came in CREATE DATABASE. Each later value marks a finished round trip: 20 after the
            ' database exists, 25 after the tables and indexes, and 30 after the procedure.
            OptimizeAll.ReportProgress(10)
            ' Each batch gets its own command object, so its CommandText and CommandTimeout are
            ' set independently. cmdDataBas is still bound to CS, but it is not reused, and it
            ' keeps its default timeout.
            Dim cmdDB As SqlCommand
            ' CS is closed here, which CreateCommand allows. The command is simply bound to CS and
            ' runs on whichever session CS holds when ExecuteNonQuery is called.
            cmdDB = CS.CreateCommand
            ' The text begins with USE [master], which matches the Initial Catalog of CS. CREATE
            ' DATABASE cannot run inside a user transaction, and none is opened here, so it runs
            ' in autocommit. Once it succeeds, the database and its ten files stay even if every
            ' later step fails.
            cmdDB.CommandText = strCreateDB
            ' CommandTimeout is in seconds, and 10,000,000 s is about 115.7 days. Allocating 1820
            ' MB of files is therefore not cut off on the client side.
            cmdDB.CommandTimeout = 10000000
            ' The Open stands outside the Try. If it fails, there is nothing to close, and the
            ' exception leaves the method before the database exists. Once Open succeeds, the
            ' Finally below pairs it with exactly one Close.
            CS.Open()
            ' If CREATE DATABASE throws, the method ends here before any table script runs.
            Try
                ' The integer that ExecuteNonQuery returns is ignored. For DDL statements it is
                ' not a row count the code could use. Finishing without an exception is the only
                ' success signal this step checks.
                cmdDB.ExecuteNonQuery()
            Finally
                ' This Close runs whether or not CREATE DATABASE threw. A failure therefore does
                ' not leave a connection checked out of the pool while the exception travels up to
                ' the caller.
                CS.Close()
            End Try

            ' This line is reached only when CREATE DATABASE returned without an exception. From
            ' here on, the database and its ten files exist on disk, and any later failure leaves
            ' them behind.
            OptimizeAll.ReportProgress(20)
            ' cmdTables is separate from cmdDB, so the huge table script never shares a
            ' CommandText with the CREATE DATABASE text. A failure can therefore be traced to the
            ' batch that was actually sent.
            Dim cmdTables As SqlCommand
            ' On this SrvVer 10 path, the batch for this command sets COMPATIBILITY_LEVEL = 90, so
            ' the new database behaves at the SQL Server 2005 level on a 2008 server.
            ' sp_fulltext_database runs only when the IsFullTextInstalled check returns 1, and it
            ' is called through a three-part name so that it acts in the new database.
            ' sp_db_vardecimal_storage_format turns on the vardecimal storage format and takes the
            ' name as an N'' literal. All of these run before the USE, while the session is still
            ' in master.
            cmdTables = CS.CreateCommand
            ' The four pieces form one batch, and only in this order, because each piece finishes
            ' statements that the previous one started.
            cmdTables.CommandText = CreateDBAdditionalSettings & CreatePartnersGroupsIndexes & CreateObjectsTable & CreateECRReceiptsTables
            ' The long timeout matters more here than for CREATE DATABASE. This batch creates
            ' thirty tables, their clustered keys, their nonclustered indexes and three statistics
            ' objects one after another, and all of that counts against this single
            ' CommandTimeout.
            cmdTables.CommandTimeout = 10000000
            ' CS was closed by the Finally of the previous step, so this Open begins a separate
            ' use of the connection. The table batch does not depend on any session state left by
            ' CREATE DATABASE. It names the target in every ALTER DATABASE and switches to it with
            ' its own USE.
            CS.Open()
            ' A failure partway through leaves the database and every object created before the
            ' error. A retry with the same name then fails at CREATE DATABASE until that database
            ' is dropped.
            Try
                ' Some T-SQL errors stop the whole batch, while others abort only the failing
                ' statement and let the rest run. SqlClient still throws a SqlException for either
                ' kind once the server reports the error. An exception here therefore does not
                ' tell how far the batch got, and the database has to be inspected to know which
                ' tables exist.
                cmdTables.ExecuteNonQuery()
            Finally
                ' As in the previous step, Close runs on success and on failure. A failed batch
                ' leaves the database in place, and the exception passes out of the method before
                ' progress reaches 25.
                CS.Close()
            End Try

            ' 25 marks the schema as finished. The database, its options, the thirty tables, and
            ' their indexes and statistics are all in place. Only the asp_reindex procedure is
            ' still missing.
            OptimizeAll.ReportProgress(25)
            ' This second connection opens straight into the new database, so CREATE PROCEDURE
            ' lands there without a USE, which could not come before it in the same batch. Initial
            ' Catalog takes the raw name, because the connection string is not T-SQL and the
            ' bracket form would not match. The database has to exist already, which the first
            ' step ensures.
            Dim ReindexConnectionString As New SqlConnectionStringBuilder("Data Source=" & Server & ";Initial Catalog=master;Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;")
            ' InitialCatalog is set through the builder instead of being pasted into the string,
            ' so the builder quotes the value. A name holding ; or = stays one keyword value
            ' instead of breaking the connection string apart. This assignment replaces the
            ' Initial Catalog=master given in the base string.
            ReindexConnectionString.InitialCatalog = DBName
            ' ReindexConnection is a second connection object, separate from CS. CS is not used
            ' again after the table batch. Its connection string differs from that of CS in the
            ' catalog, so its pooled connections are kept apart from those of CS.
            Dim ReindexConnection As New SqlConnection(ReindexConnectionString.ConnectionString)
            ' ReindexCommand is the only command on ReindexConnection, and it is used once. The
            ' object exists only to carry the single CREATE PROCEDURE batch.
            Dim ReindexCommand As SqlCommand
            ' The command is bound to ReindexConnection, so CREATE PROCEDURE is compiled in the
            ' new database. dbo.asp_reindex is created there and not in master.
            ReindexCommand = ReindexConnection.CreateCommand
            ' The CommandText is the CREATE PROCEDURE statement and nothing else, so everything in
            ' it becomes the procedure body. Any statement appended after DEALLOCATE curtable
            ' would become part of the procedure instead of running once now.
            ReindexCommand.CommandText = ReindexProcedure
            ' The procedure is only created here, not run. The timeout therefore covers only the
            ' compilation of the definition. The fragmentation scan and the ALTER INDEX rebuilds
            ' happen only when asp_reindex is executed, and they are not limited by this setting.
            ReindexCommand.CommandTimeout = 10000000
            ' Opening directly into the new database needs the database online and the Login able
            ' to enter it. The login that runs CREATE DATABASE becomes the new database's owner,
            ' which gives this connection that access.
            ReindexConnection.Open()
            ' The Try covers only the execution, so the Close below runs whether CREATE PROCEDURE
            ' succeeds or fails.
            Try
                ' CREATE PROCEDURE checks the syntax now. The ALTER INDEX text inside
                ' sp_executesql is only a string at this point, so table names and rebuild options
                ' are not checked until the procedure runs and builds that text for each table.
                ReindexCommand.ExecuteNonQuery()
            Finally
                ' If CREATE PROCEDURE throws, the exception leaves the method after this Close and
                ' before DBcreated is set. A database that has every table but no asp_reindex
                ' remains on the server.
                ReindexConnection.Close()
            End Try
            ' This is reported once all three round trips have succeeded. Only the assignment and
            ' the Return follow, and neither contacts the server.
            OptimizeAll.ReportProgress(30)
            ' DBcreated becomes True only on this path, after all three batches have succeeded.
            DBcreated = True
            ' DBcreated is declared outside this method, so the True stays visible to other
            ' members after the call. Because the function has no As clause, which compiles only
            ' with Option Strict Off, the Boolean reaches the caller boxed in an Object.
            Return DBcreated


        Else

            ' This branch does the same work for SrvVer 9. It keeps the same file layout and
            ' tables and leaves out the 2008-only options.
            If SrvVer = 9 Then

                ' This branch rebuilds every value from scratch instead of sharing locals with the
                ' 10 branch. The Dim names can repeat because each If block is its own scope, so a
                ' change made in one branch does not reach the other.
                Dim DefaultDBFilesPath As String = ""
                ' CS here is a new connection object with the same connection string text as in
                ' the 10 branch, so both branches would draw from the same connection pool. It is
                ' again pointed at master, because the target database does not exist yet.
                Dim CS As New SqlConnection("Data Source=" & Server & ";Initial Catalog=master;Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;")
                ' cmdDataBas serves only the registry lookup. CREATE DATABASE and the table batch
                ' get their own commands on this same CS.
                Dim cmdDataBas As SqlCommand
                ' The command is bound to CS at creation, and CS is still closed. That works
                ' because nothing executes until the Open below.
                cmdDataBas = CS.CreateCommand
                ' This is the same registry lookup as for SrvVer 10, character for character. The
                ' folder it returns, with its trailing backslash, is where this branch places all
                ' ten database files.
                cmdDataBas.CommandText = "DECLARE @retvalue int, @data_dir varchar(500) EXECUTE @retvalue = master.dbo.xp_instance_regread 'HKEY_LOCAL_MACHINE', 'SOFTWARE\Microsoft\MSSQLServer\Setup','SQLDataRoot', @param = @data_dir OUTPUT Select @data_dir+'\Data\'"
                ' Here too, bad credentials or an unreachable server surface first. TextBox1 has
                ' not been read yet and NewDBName is unchanged.
                CS.Open()
                ' The reader is the only result this connection produces before it is closed. It
                ' holds the folder text for the file names of this branch.
                Dim DRDBFilesPath As SqlDataReader
                ' The whole lookup batch runs in this one call. Its last SELECT returns the path
                ' as a single varchar column.
                DRDBFilesPath = cmdDataBas.ExecuteReader()
                ' Each Read overwrites DefaultDBFilesPath, so only the last row counts. With the
                ' single-row SELECT, that row is the one path.
                While DRDBFilesPath.Read
                    ' GetString throws when the column holds NULL. The method then ends here, with
                    ' no database created and NewDBName not yet set.
                    DefaultDBFilesPath = DRDBFilesPath.GetString(0)
                End While
                ' The reader must be closed before the connection is reused. Without MARS a
                ' connection allows one open reader, and this code does not enable MARS.
                DRDBFilesPath.Close()
                ' CS is closed before the long script strings are built, so no session is held
                ' open during that work.
                CS.Close()


                ' TextBox1.Text is already a String, so ToString returns the same text. No trim or
                ' length check is applied before the name reaches the T-SQL scripts and the
                ' connection string.
                Dim DBName As String = TextBox1.Text.ToString
                ' NewDBName is written at this point in both branches. Besides DBcreated and the
                ' return value, it is the only value this method leaves behind for other code.
                NewDBName = DBName
                ' Example: Main]Db becomes [Main]]Db], which the server reads back as the name
                ' Main]Db. That is the same text that later goes unescaped into Initial Catalog,
                ' so both forms refer to one database.
                Dim SafeDBName As String = DBName.Replace("]", "]]")
                ' Example: Bob's becomes Bob''s, so N'Bob''s_log' names the file Bob's_log. A name
                ' that holds ] but no quote passes through unchanged, because inside an N''
                ' literal only the quote ends the string.
                Dim SafeDBNameLiteral As String = DBName.Replace("'", "''")
                Dim SafeDBNameComment As String = DBName.Replace("/*", "/ *").Replace("*/", "* /")

                ' These files, sizes, names and filegroups match the CREATE DATABASE text of the
                ' 10 branch. Both must change together, or the table scripts' ON [...] clauses
                ' will name filegroups that one server version lacks.
                Dim strCreateDB As String = "USE [master]
/****** Object:  Database [" & SafeDBNameComment & "]    Script Date: 09/03/2012 21:45:29 ******/
CREATE DATABASE [" & SafeDBName & "] ON  PRIMARY 
( NAME = N'" & SafeDBNameLiteral & "', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_new.mdf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Cashbook] 
( NAME = N'" & SafeDBNameLiteral & "_cashbook', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_cashbook.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Documents] 
( NAME = N'" & SafeDBNameLiteral & "_documents', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_documents.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Ecrreceipts] 
( NAME = N'" & SafeDBNameLiteral & "_Ecrreceipts', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_Ecrreceipts.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Goods] 
( NAME = N'" & SafeDBNameLiteral & "_Goods', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_Goods.ndf' , SIZE = 20480KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Indexes] 
( NAME = N'" & SafeDBNameLiteral & "_Indexes', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_Indexes.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Operations] 
( NAME = N'" & SafeDBNameLiteral & "_operations', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_operations.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Payments] 
( NAME = N'" & SafeDBNameLiteral & "_payments', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_payments.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB ), 
 FILEGROUP [Store] 
( NAME = N'" & SafeDBNameLiteral & "_Store', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_Store.ndf' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 20480KB )
 LOG ON 
( NAME = N'" & SafeDBNameLiteral & "_log', FILENAME = N'" & DefaultDBFilesPath & "" & SafeDBNameLiteral & "_log.LDF' , SIZE = 204800KB , MAXSIZE = UNLIMITED, FILEGROWTH = 10%)"


                ' This matches the options of the 10 branch, minus COMPATIBILITY_LEVEL, the
                ' full-text and vardecimal calls, and HONOR_BROKER_PRIORITY. The database keeps
                ' the compatibility level it inherits from model. The pieces of this batch are
                ' split at the same points and must be joined in the same order.
                Dim CreateDBAdditionalSettings As String = "ALTER DATABASE [" & SafeDBName & "] SET ANSI_NULL_DEFAULT OFF
ALTER DATABASE [" & SafeDBName & "] SET ANSI_NULLS OFF
ALTER DATABASE [" & SafeDBName & "] SET ANSI_PADDING OFF
ALTER DATABASE [" & SafeDBName & "] SET ANSI_WARNINGS OFF
ALTER DATABASE [" & SafeDBName & "] SET ARITHABORT OFF
ALTER DATABASE [" & SafeDBName & "] SET AUTO_CLOSE OFF
ALTER DATABASE [" & SafeDBName & "] SET AUTO_CREATE_STATISTICS ON
ALTER DATABASE [" & SafeDBName & "] SET AUTO_SHRINK OFF
ALTER DATABASE [" & SafeDBName & "] SET AUTO_UPDATE_STATISTICS ON
ALTER DATABASE [" & SafeDBName & "] SET CURSOR_CLOSE_ON_COMMIT OFF
ALTER DATABASE [" & SafeDBName & "] SET CURSOR_DEFAULT  GLOBAL
ALTER DATABASE [" & SafeDBName & "] SET CONCAT_NULL_YIELDS_NULL OFF
ALTER DATABASE [" & SafeDBName & "] SET NUMERIC_ROUNDABORT OFF
ALTER DATABASE [" & SafeDBName & "] SET QUOTED_IDENTIFIER OFF
ALTER DATABASE [" & SafeDBName & "] SET RECURSIVE_TRIGGERS OFF
ALTER DATABASE [" & SafeDBName & "] SET DISABLE_BROKER
ALTER DATABASE [" & SafeDBName & "] SET AUTO_UPDATE_STATISTICS_ASYNC OFF
ALTER DATABASE [" & SafeDBName & "] SET DATE_CORRELATION_OPTIMIZATION OFF
ALTER DATABASE [" & SafeDBName & "] SET TRUSTWORTHY OFF
ALTER DATABASE [" & SafeDBName & "] SET ALLOW_SNAPSHOT_ISOLATION OFF
ALTER DATABASE [" & SafeDBName & "] SET PARAMETERIZATION SIMPLE
ALTER DATABASE [" & SafeDBName & "] SET READ_COMMITTED_SNAPSHOT OFF
ALTER DATABASE [" & SafeDBName & "] SET READ_WRITE
ALTER DATABASE [" & SafeDBName & "] SET RECOVERY FULL
ALTER DATABASE [" & SafeDBName & "] SET MULTI_USER
ALTER DATABASE [" & SafeDBName & "] SET PAGE_VERIFY TORN_PAGE_DETECTION
ALTER DATABASE [" & SafeDBName & "] SET DB_CHAINING OFF
USE [" & SafeDBName & "]
/****** Object:  Table [dbo].[VATGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[VATGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
	[VATValue] [float] NULL,
 CONSTRAINT [PK_VATGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_VATGroups] ON [dbo].[VATGroups] 
(
	[Code] ASC,
	[Name] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[UsersSecurity]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[UsersSecurity](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[UserID] [int] NULL,
	[ControlName] [nvarchar](100) NULL,
	[State] [int] NULL,
 CONSTRAINT [PK_UsersSecurity] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_UsersSecurity] ON [dbo].[UsersSecurity] 
(
	[UserID] ASC,
	[ControlName] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[UsersGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[UsersGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
 CONSTRAINT [PK_UsersGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_UsersGroups] ON [dbo].[UsersGroups] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Users]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Users](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
	[Name2] [nvarchar](255) NULL,
	[IsVeryUsed] [int] NULL,
	[GroupID] [int] NULL,
	[Password] [nvarchar](50) NULL,
	[UserLevel] [int] NULL,
	[Deleted] [int] NULL,
	[CardNumber] [nvarchar](255) NULL,
 CONSTRAINT [PK_Users] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Users] ON [dbo].[Users] 
(
	[Code] ASC,
	[Name] ASC,
	[GroupID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Transformations]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Transformations](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[RootOperType] [int] NOT NULL,
	[RootAcct] [int] NOT NULL,
	[FromOperType] [int] NOT NULL,
	[FromAcct] [int] NOT NULL,
	[ToOperType] [int] NOT NULL,
	[ToAcct] [int] NOT NULL,
	[UserID] [int] NOT NULL,
	[UserRealTime] [datetime] NULL,
 CONSTRAINT [PK_Transformations] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Transformations] ON [dbo].[Transformations] 
(
	[RootOperType] ASC,
	[RootAcct] ASC,
	[FromOperType] ASC,
	[FromAcct] ASC,
	[ToOperType] ASC,
	[ToAcct] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[System]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[System](
	[Version] [nvarchar](20) NOT NULL,
	[ProductID] [smallint] NULL,
	[LastBackup] [smalldatetime] NULL,
 CONSTRAINT [PK_System] PRIMARY KEY CLUSTERED 
(
	[Version] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Store]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Store](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[ObjectID] [int] NULL,
	[GoodID] [int] NULL,
	[Qtty] [float] NULL,
	[Price] [float] NULL,
	[Lot] [nvarchar](250) NULL,
	[LotID] [int] NULL,
	[LotOrder] [int] NULL,
 CONSTRAINT [PK_Store] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Store]
) ON [Store]
CREATE NONCLUSTERED INDEX [IX_Store_Goodid] ON [dbo].[Store]  
( 
	[ObjectID] ASC 
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
CREATE NONCLUSTERED INDEX [IX_Store_Lot] ON [dbo].[Store]  
( 
	[Lot] ASC 
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
CREATE NONCLUSTERED INDEX [IX_Store_LotID] ON [dbo].[Store]  
( 
	[LotID] ASC 
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
CREATE NONCLUSTERED INDEX [IX_Store_ObjectID] ON [dbo].[Store]  
( 
	[ObjectID] ASC 
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
/****** Object:  Table [dbo].[Registration]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Registration](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Company] [nvarchar](255) NULL,
	[MOL] [nvarchar](255) NULL,
	[City] [nvarchar](255) NULL,
	[Address] [nvarchar](255) NULL,
	[Phone] [nvarchar](255) NULL,
	[Fax] [nvarchar](255) NULL,
	[eMail] [nvarchar](255) NULL,
	[TaxNo] [nvarchar](255) NULL,
	[Bulstat] [nvarchar](255) NULL,
	[BankName] [nvarchar](255) NULL,
	[BankCode] [nvarchar](255) NULL,
	[BankAcct] [nvarchar](255) NULL,
	[BankVATAcct] [nvarchar](255) NULL,
	[UserID] [int] NULL,
	[UserRealTime] [datetime] NULL,
	[IsDefault] [int] NULL,
	[Note1] [nvarchar](255) NULL,
	[Note2] [nvarchar](255) NULL,
	[Deleted] [int] NULL,
 CONSTRAINT [PK_Registration] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Registration] ON [dbo].[Registration] 
(
	[Code] ASC,
	[Company] ASC,
	[MOL] ASC,
	[TaxNo] ASC,
	[Bulstat] ASC,
	[BankCode] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[PriceRules]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[PriceRules](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Name] [nvarchar](255) NULL,
	[Formula] [nvarchar](1000) NULL,
	[Enabled] [int] NULL,
	[Priority] [int] NULL,
 CONSTRAINT [PK_PriceRules] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[PaymentTypes]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[PaymentTypes](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Name] [nvarchar](255) NULL,
	[PaymentMethod] [int] NULL,
 CONSTRAINT [PK_PaymentTypes] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_PaymentTypes] ON [dbo].[PaymentTypes] 
(
	[PaymentMethod] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Payments]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Payments](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Acct] [int] NULL,
	[OperType] [int] NULL,
	[PartnerID] [int] NULL,
	[Qtty] [float] NULL,
	[Mode] [int] NULL,
	[Sign] [int] NULL,
	[Date] [smalldatetime] NULL,
	[UserID] [int] NULL,
	[ObjectID] [int] NULL,
	[UserRealTime] [datetime] NULL,
	[Type] [int] NULL,
	[TransactionNumber] [nvarchar](255) NULL,
	[EndDate] [smalldatetime] NULL,
 CONSTRAINT [PK_Payments] PRIMARY KEY CLUSTERED
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Payments]
) ON [Payments]
CREATE NONCLUSTERED INDEX [IX_Payments_Combined] ON [dbo].[Payments]   
(  
	[OperType] ASC,  
	[PartnerID] ASC,  
	[ObjectID] ASC  
)  
INCLUDE ( [Acct]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]  
CREATE NONCLUSTERED INDEX [IX_Payments_Date] ON [dbo].[Payments] 
(
	[Date] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Payments_EndDate] ON [dbo].[Payments] 
(
	[EndDate] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Payments_Objectid_UserID_Mode] ON [dbo].[Payments] 
(
	[ObjectID] ASC,
	[UserID] ASC,
	[Mode] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Payments_Opertype] ON [dbo].[Payments] 
(
	[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Payments_PartnerID] ON [dbo].[Payments] 
(
	[PartnerID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[PartnersGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[PartnersGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
 CONSTRAINT [PK_PartnersGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
"

                ' This piece differs from the 10 branch only in the order of the Operations
                ' indexes. The three IX_Opetaiotns indexes and IX_Operations_LastSalePrice come
                ' before IX_Operations_Partner_Price_Get and its three statistics, and the result
                ' is the same set of indexes and statistics. Included columns and descending keys
                ' are both accepted by SQL Server 2005, so this branch keeps them. The piece still
                ' opens with the PartnersGroups index, so it must follow the piece that creates
                ' that table.
                Dim CreatePartnersGroupsIndexes As String = "CREATE NONCLUSTERED INDEX [IX_PartnersGroups] ON [dbo].[PartnersGroups] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Partners]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Partners](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Company] [nvarchar](255) NULL,
	[Company2] [nvarchar](255) NULL,
	[MOL] [nvarchar](255) NULL,
	[MOL2] [nvarchar](255) NULL,
	[City] [nvarchar](255) NULL,
	[City2] [nvarchar](255) NULL,
	[Address] [nvarchar](255) NULL,
	[Address2] [nvarchar](255) NULL,
	[Phone] [nvarchar](255) NULL,
	[Phone2] [nvarchar](255) NULL,
	[Fax] [nvarchar](255) NULL,
	[eMail] [nvarchar](255) NULL,
	[TaxNo] [nvarchar](255) NULL,
	[Bulstat] [nvarchar](255) NULL,
	[BankName] [nvarchar](255) NULL,
	[BankCode] [nvarchar](255) NULL,
	[BankAcct] [nvarchar](255) NULL,
	[BankVATName] [nvarchar](255) NULL,
	[BankVATCode] [nvarchar](255) NULL,
	[BankVATAcct] [nvarchar](255) NULL,
	[PriceGroup] [int] NULL,
	[Discount] [float] NULL,
	[Type] [smallint] NULL,
	[IsVeryUsed] [smallint] NULL,
	[UserID] [int] NULL,
	[GroupID] [int] NULL,
	[UserRealTime] [datetime] NULL,
	[Deleted] [int] NULL,
	[CardNumber] [nvarchar](255) NULL,
	[Note1] [nvarchar](255) NULL,
	[Note2] [nvarchar](255) NULL,
	[PaymentDays] [int] NULL,
 CONSTRAINT [PK_Partners] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Partners] ON [dbo].[Partners] 
(
	[Code] ASC,
	[MOL] ASC,
	[TaxNo] ASC,
	[Bulstat] ASC,
	[BankCode] ASC,
	[BankVATCode] ASC,
	[UserID] ASC,
	[GroupID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Partners_Company] ON [dbo].[Partners] 
(
	[Company] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[OperationType]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[OperationType](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[BG] [nvarchar](255) NULL,
	[EN] [nvarchar](255) NULL,
	[DE] [nvarchar](255) NULL,
	[RU] [nvarchar](255) NULL,
	[TR] [nvarchar](255) NULL,
	[SQ] [nvarchar](255) NULL,
	[SR] [nvarchar](255) NULL,
	[RO] [nvarchar](255) NULL,
	[GR] [nvarchar](255) NULL,
 CONSTRAINT [PK_OperationType] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Operations]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Operations](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[OperType] [int] NULL,
	[Acct] [int] NULL,
	[GoodID] [int] NULL,
	[PartnerID] [int] NULL,
	[ObjectID] [int] NULL,
	[OperatorID] [int] NULL,
	[Qtty] [float] NULL,
	[Sign] [int] NULL,
	[PriceIn] [float] NULL,
	[PriceOut] [float] NULL,
	[VATIn] [float] NULL,
	[VATOut] [float] NULL,
	[Discount] [float] NULL,
	[CurrencyID] [int] NULL,
	[CurrencyRate] [float] NULL,
	[Date] [smalldatetime] NULL,
	[Lot] [nvarchar](50) NULL,
	[LotID] [int] NULL,
	[Note] [nvarchar](255) NULL,
	[SrcDocID] [int] NULL,
	[UserID] [int] NULL,
	[UserRealTime] [datetime] NULL,
 CONSTRAINT [PK_Operations] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Operations]
) ON [Operations]
CREATE NONCLUSTERED INDEX [IX_Operations_Date] ON [dbo].[Operations] 
(
	[Date] ASC
) INCLUDE ( [GoodID],[ObjectID],[Qtty],[Sign]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_Lot] ON [dbo].[Operations] 
(
	[Lot] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_LotID] ON [dbo].[Operations] 
(
	[LotID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_OperatorID_SrcDocID_UserID_CurrencyID] ON [dbo].[Operations] 
(
	[OperatorID] ASC,
	[CurrencyID] ASC,
	[SrcDocID] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_Opertype] ON [dbo].[Operations] 
(
	[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_Get_Next_Acct] ON [dbo].[Operations]  
( 
	[ObjectID] ASC, 
	[OperType] ASC 
) 
INCLUDE ( [Acct]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes] 
CREATE NONCLUSTERED INDEX [IX_Opetaiotns_Goodid] ON [dbo].[Operations] 
(
	[GoodID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Opetaiotns_ObjectID] ON [dbo].[Operations] 
(
	[ObjectID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Opetaiotns_PartnerID] ON [dbo].[Operations] 
(
	[PartnerID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_LastSalePrice] ON [dbo].[Operations]
([GoodID],[PartnerID],[OperType]) INCLUDE([ID], [PriceOut], [Date]) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON)  ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Operations_Partner_Price_Get] ON [dbo].[Operations]   
(  
	[Date] DESC,  
	[ID] DESC,  
	[GoodID] ASC,  
	[PartnerID] ASC,  
	[OperType] ASC  
)  
INCLUDE ( [PriceOut]) WITH (SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF) ON [Indexes]  
CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat1] ON [dbo].[Operations]([OperType], [PartnerID], [GoodID], [Date], [ID])  
CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat2] ON [dbo].[Operations]([PartnerID], [GoodID])  
CREATE STATISTICS [IX_Operations_Partner_Price_Get_Stat3] ON [dbo].[Operations]([Date], [GoodID], [PartnerID])  
/****** Object:  Table [dbo].[ObjectsGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[ObjectsGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
 CONSTRAINT [PK_ObjectsGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_ObjectsGroups] ON [dbo].[ObjectsGroups] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Objects]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
"

                ' The Objects piece matches its 10 branch counterpart exactly. It opens straight
                ' with CREATE TABLE because the previous piece ends with that table's header
                ' comment and SET lines. Joining the two gives one continuous script. Moving the
                ' split point means moving those SET lines with it, or Objects is created without
                ' them.
                Dim CreateObjectsTable As String = "CREATE TABLE [dbo].[Objects](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
	[Name2] [nvarchar](255) NULL,
	[PriceGroup] [int] NULL,
	[IsVeryUsed] [int] NULL,
	[GroupID] [int] NULL,
	[Deleted] [int] NULL,
 CONSTRAINT [PK_Objects] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Objects] ON [dbo].[Objects] 
(
	[Code] ASC,
	[Name] ASC,
	[GroupID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[NextAcct]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[NextAcct](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[NextAcct] [nvarchar](50) NOT NULL,
 CONSTRAINT [PK_NextAcct] PRIMARY KEY CLUSTERED 
(
	[NextAcct] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Network]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Network](
	[Num] [int] NOT NULL,
	[Counter] [int] NOT NULL,
 CONSTRAINT [PK_Network] PRIMARY KEY CLUSTERED 
(
	[Num] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Lots]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Lots](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[SerialNo] [nvarchar](255) NULL,
	[EndDate] [smalldatetime] NULL,
	[ProductionDate] [smalldatetime] NULL,
	[Location] [nvarchar](255) NULL,
 CONSTRAINT [PK_Lots] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Lots] ON [dbo].[Lots] 
(
	[SerialNo] ASC,
	[EndDate] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[InternalLog]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[InternalLog](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Message] [nvarchar](3000) NULL,
 CONSTRAINT [PK_InternalLog] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[GoodsGroups]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[GoodsGroups](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Name] [nvarchar](255) NULL,
	[Code] [nvarchar](255) NULL,
 CONSTRAINT [PK_GoodsGroups] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_GoodsGroups] ON [dbo].[GoodsGroups] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Goods]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Goods](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Code] [nvarchar](255) NULL,
	[BarCode1] [nvarchar](255) NULL,
	[BarCode2] [nvarchar](255) NULL,
	[BarCode3] [nvarchar](255) NULL,
	[Catalog1] [nvarchar](255) NULL,
	[Catalog2] [nvarchar](255) NULL,
	[Catalog3] [nvarchar](255) NULL,
	[Name] [nvarchar](255) NULL,
	[Name2] [nvarchar](255) NULL,
	[Measure1] [nvarchar](255) NULL,
	[Measure2] [nvarchar](255) NULL,
	[Ratio] [float] NULL,
	[PriceIn] [float] NULL,
	[PriceOut1] [float] NULL,
	[PriceOut2] [float] NULL,
	[PriceOut3] [float] NULL,
	[PriceOut4] [float] NULL,
	[PriceOut5] [float] NULL,
	[PriceOut6] [float] NULL,
	[PriceOut7] [float] NULL,
	[PriceOut8] [float] NULL,
	[PriceOut9] [float] NULL,
	[PriceOut10] [float] NULL,
	[MinQtty] [float] NULL,
	[NormalQtty] [float] NULL,
	[Description] [nvarchar](255) NULL,
	[Type] [int] NULL,
	[IsRecipe] [int] NULL,
	[TaxGroup] [int] NULL,
	[IsVeryUsed] [int] NULL,
	[GroupID] [int] NULL,
	[Deleted] [int] NULL,
 CONSTRAINT [PK_Goods] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Goods]
) ON [Goods]
CREATE NONCLUSTERED INDEX [IX_Goods_Barcode1] ON [dbo].[Goods] 
(
	[BarCode1] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Barcode2] ON [dbo].[Goods] 
(
	[BarCode2] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Barcode3] ON [dbo].[Goods] 
(
	[BarCode3] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Catalog1] ON [dbo].[Goods] 
(
	[Catalog1] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Catalog2] ON [dbo].[Goods] 
(
	[Catalog2] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Catalog3] ON [dbo].[Goods] 
(
	[Catalog3] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Code] ON [dbo].[Goods] 
(
	[Code] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Name] ON [dbo].[Goods] 
(
	[Name] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Goods_Name2_GroupID] ON [dbo].[Goods] 
(
	[Name2] ASC,
	[GroupID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[ECRReceipts]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
"
                ' The final piece matches its 10 branch counterpart. CashBook has a column named
                ' Desc and Configuration has one named Key. Both are reserved words in T-SQL, so
                ' these columns work only because every column name here is bracketed, and any
                ' query against them needs the brackets as well.
                Dim CreateECRReceiptsTables As String = "CREATE TABLE [dbo].[ECRReceipts](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[OperType] [int] NOT NULL,
	[Acct] [int] NOT NULL,
	[ReceiptID] [int] NOT NULL,
	[ReceiptDate] [datetime] NULL,
	[ReceiptType] [int] NOT NULL,
	[ECRID] [nvarchar](255) NULL,
	[Description] [nvarchar](255) NULL,
	[Total] [float] NULL,
	[UserID] [int] NOT NULL,
	[UserRealTime] [datetime] NULL,
 CONSTRAINT [PK_ECRReceipts] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Ecrreceipts]
) ON [Ecrreceipts]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_acct] ON [dbo].[ECRReceipts] 
(
	[Acct] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ECRID] ON [dbo].[ECRReceipts] 
(
	[ECRID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_Opertype] ON [dbo].[ECRReceipts] 
(
	[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ReceiptID] ON [dbo].[ECRReceipts] 
(
	[ReceiptID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_ReceiptType] ON [dbo].[ECRReceipts] 
(
	[ReceiptType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_ECRReceipts_UserID] ON [dbo].[ECRReceipts] 
(
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Documents]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Documents](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Acct] [int] NULL,
	[InvoiceNumber] [nvarchar](255) NULL,
	[OperType] [smallint] NULL,
	[InvoiceDate] [smalldatetime] NULL,
	[DocumentType] [smallint] NULL,
	[ExternalInvoiceDate] [smalldatetime] NULL,
	[ExternalInvoiceNumber] [nvarchar](255) NULL,
	[PaymentType] [smallint] NULL,
	[Recipient] [nvarchar](255) NULL,
	[EGN] [nvarchar](50) NULL,
	[Provider] [nvarchar](255) NULL,
	[TaxDate] [smalldatetime] NULL,
	[Reason] [nvarchar](255) NULL,
	[Description] [nvarchar](255) NULL,
	[Place] [nvarchar](255) NULL,
 CONSTRAINT [PK_Documents] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Documents]
) ON [Documents]
CREATE NONCLUSTERED INDEX [IX_Documents_Acct] ON [dbo].[Documents] 
(
	[Acct] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Documents_InvoiceDate] ON [dbo].[Documents] 
(
	[InvoiceDate] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Documents_InvoiceNumber] ON [dbo].[Documents] 
(
	[InvoiceNumber] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Documents_Opertype] ON [dbo].[Documents] 
(
	[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_Documents_Recepient] ON [dbo].[Documents] 
(
	[Recipient] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[CurrenciesHistory]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[CurrenciesHistory](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[CurrencyID] [int] NULL,
	[ExchangeRate] [float] NULL,
	[Date] [smalldatetime] NULL,
	[UserID] [int] NULL,
 CONSTRAINT [PK_CurrenciesHistory] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_CurrenciesHistory] ON [dbo].[CurrenciesHistory] 
(
	[CurrencyID] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[Currencies]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Currencies](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Currency] [nvarchar](3) NULL,
	[Description] [nvarchar](255) NULL,
	[ExchangeRate] [float] NULL,
	[Deleted] [int] NULL,
 CONSTRAINT [PK_Currencies] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
/****** Object:  Table [dbo].[Configuration]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[Configuration](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Key] [nvarchar](50) NULL,
	[Value] [nvarchar](50) NULL,
	[UserID] [int] NULL,
 CONSTRAINT [PK_Configuration] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_Configuration] ON [dbo].[Configuration] 
(
	[Key] ASC,
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[CashBook]    Script Date: 09/03/2012 21:45:39 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[CashBook](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Date] [smalldatetime] NULL,
	[Desc] [nvarchar](255) NULL,
	[OperType] [int] NULL,
	[Sign] [int] NULL,
	[Profit] [float] NULL,
	[UserID] [int] NULL,
	[UserRealtime] [datetime] NULL,
	[ObjectID] [int] NULL,
 CONSTRAINT [PK_CashBook] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Cashbook]
) ON [Cashbook]
CREATE NONCLUSTERED INDEX [IX_CashBook] ON [dbo].[CashBook] 
(
	[UserID] ASC,
	[ObjectID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_CashBook_Date] ON [dbo].[CashBook]
(
[Date] Asc
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
CREATE NONCLUSTERED INDEX [IX_CashBook_Opertype] ON [dbo].[CashBook]
(
[OperType] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]
/****** Object:  Table [dbo].[ApplicationLog]    Script Date: 09/03/2012 21:45:44 ******/
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
CREATE TABLE [dbo].[ApplicationLog](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[Message] [nvarchar](255) NULL,
	[UserID] [int] NULL,
	[UserRealtime] [datetime] NULL,
	[MessageSource] [nvarchar](50) NULL,
 CONSTRAINT [PK_ApplicationLog] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]
) ON [PRIMARY]
CREATE NONCLUSTERED INDEX [IX_ApplicationLog] ON [dbo].[ApplicationLog] 
(
	[UserID] ASC
)WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [Indexes]"


                ' The procedure text matches the 10 branch. It is also sent on its own connection
                ' into the new database, since CREATE PROCEDURE must open its batch.
                Dim ReindexProcedure As String = "CREATE PROCEDURE [dbo].[asp_reindex] @database SYSNAME, @fragpercent INT
AS
DECLARE @cmd NVARCHAR(max),
@table SYSNAME,
@schema SYSNAME
DECLARE curtable CURSOR FOR
SELECT DISTINCT OBJECT_SCHEMA_NAME(object_id, database_id) SchemaName,
OBJECT_NAME(object_id,database_id) TableName
FROM sys.dm_db_index_physical_stats (DB_ID(@database),NULL,NULL,NULL,'SAMPLED')
WHERE avg_fragmentation_in_percent >= @fragpercent
FOR READ ONLY
OPEN curtable
FETCH curtable INTO @schema, @table
WHILE @@FETCH_STATUS = 0
BEGIN
SET @cmd = 'ALTER INDEX ALL ON ' + QUOTENAME(@database) + '.' + QUOTENAME(@schema) + '.' + QUOTENAME(@table)
+ ' REBUILD WITH (ONLINE = ON)'
BEGIN TRY
EXEC sp_executesql @cmd
END TRY
BEGIN CATCH
BEGIN
SET @cmd = 'ALTER INDEX ALL ON ' + QUOTENAME(@database) + '.' + QUOTENAME(@schema) + '.'
+ QUOTENAME(@table) + ' REBUILD WITH (ONLINE = OFF)'
EXEC sp_executesql @cmd
END
END CATCH
FETCH curtable INTO @schema, @table
END
CLOSE curtable
DEALLOCATE curtable"

                ' This branch sends no 5 step, so the first progress report is 10.
                OptimizeAll.ReportProgress(10)
                ' From here on, this branch runs the same three round trips in the same order:
                ' CREATE DATABASE on master, then the table batch, then the procedure inside the
                ' new database.
                Dim cmdDB As SqlCommand
                ' cmdDB is created on the closed CS and is not run until CS is opened below.
                cmdDB = CS.CreateCommand
                ' This CREATE DATABASE text uses only syntax that SQL Server 2005 accepts: named
                ' filegroups, KB sizes, UNLIMITED maximum sizes and a percentage growth for the
                ' log.
                cmdDB.CommandText = strCreateDB
                ' The timeout is 10,000,000 seconds, the same as for every server command in this
                ' method except the registry lookup, which keeps the default.
                cmdDB.CommandTimeout = 10000000
                ' This Open follows the Close after the registry lookup, so CS is closed here as
                ' Open requires. It sits outside the Try, so a failed Open has nothing to close.
                CS.Open()
                ' The Try covers only CREATE DATABASE. The Finally below closes CS, and any
                ' exception then continues out of the method.
                Try
                    ' A duplicate name, or a file of the same name already in the data folder,
                    ' makes this throw. In that case nothing has been created on the server.
                    cmdDB.ExecuteNonQuery()
                Finally
                    ' Closing here on success and on failure lets the next step open CS again
                    ' without an InvalidOperationException.
                    CS.Close()
                End Try

                ' This value is reached only after CREATE DATABASE has succeeded, so from here on
                ' the database exists whatever happens next.
                OptimizeAll.ReportProgress(20)
                ' A separate command keeps the table script and its timeout apart from the CREATE
                ' DATABASE command.
                Dim cmdTables As SqlCommand
                ' The new command is bound to the same CS, which is currently closed.
                cmdTables = CS.CreateCommand
                ' The four pieces are joined with no separator. Each of the first three ends with
                ' a line break, and the next one starts a new statement, so every join falls
                ' between two statements and never inside one.
                cmdTables.CommandText = CreateDBAdditionalSettings & CreatePartnersGroupsIndexes & CreateObjectsTable & CreateECRReceiptsTables
                ' The single timeout covers the options, the thirty tables, their indexes and the
                ' three statistics together.
                cmdTables.CommandTimeout = 10000000
                ' CS was closed by the previous Finally, so this Open is legal. The batch starts
                ' in master, as its ALTER DATABASE statements expect.
                CS.Open()
                ' The Try covers only the table batch, so CS is closed even when that batch fails
                ' partway.
                Try
                    ' An error partway through leaves the objects created before it. The
                    ' SqlException then ends the method before progress reaches 25.
                    cmdTables.ExecuteNonQuery()
                Finally
                    ' CS is not used after this Close. The procedure step opens a connection of
                    ' its own.
                    CS.Close()
                End Try

                ' 25 marks all tables and indexes as created. Only the asp_reindex procedure is
                ' still missing.
                OptimizeAll.ReportProgress(25)
                ' The base string still names master. The next line swaps in the new database
                ' through the builder, which quotes the value as the connection-string syntax
                ' needs.
                Dim ReindexConnectionString As New SqlConnectionStringBuilder("Data Source=" & Server & ";Initial Catalog=master;Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;")
                ' The raw name goes in here, not the bracketed or quote-doubled forms, because
                ' this is a connection-string value and not T-SQL.
                ReindexConnectionString.InitialCatalog = DBName
                ' This connection is separate from CS and lands directly in the new database, so
                ' CREATE PROCEDURE needs no preceding USE.
                Dim ReindexConnection As New SqlConnection(ReindexConnectionString.ConnectionString)
                ' ReindexCommand carries only the CREATE PROCEDURE batch. No other statement runs
                ' on this connection.
                Dim ReindexCommand As SqlCommand
                ' The command is bound to ReindexConnection, so the procedure is created in the
                ' new database.
                ReindexCommand = ReindexConnection.CreateCommand
                ' Nothing may be appended to this text, because everything after AS becomes the
                ' procedure body.
                ReindexCommand.CommandText = ReindexProcedure
                ' This timeout covers only the creation of the procedure, not any later run of it.
                ReindexCommand.CommandTimeout = 10000000
                ' Open fails if the Login cannot enter the new database. That happens after the
                ' tables already exist.
                ReindexConnection.Open()
                ' The Try covers only the execution, so the Close below runs on every outcome.
                Try
                    ' The dynamic ALTER INDEX text is not checked here. It is built and compiled
                    ' only when asp_reindex runs.
                    ReindexCommand.ExecuteNonQuery()
                Finally
                    ' A failure here leaves a complete schema without asp_reindex, and the
                    ' exception leaves the method before DBcreated is set.
                    ReindexConnection.Close()
                End Try
                ' 30 is the last progress value. Only the field assignment and the Return follow,
                ' and neither contacts the server.
                OptimizeAll.ReportProgress(30)
                ' As in the 10 branch, True is returned only after the procedure batch succeeds.
                DBcreated = True
                ' For a SrvVer other than 9 or 10, control reaches End Function without a Return.
                ' In that case DBcreated and NewDBName are left as they were, since neither is
                ' touched before the version test.
                Return DBcreated
            Else
            End If
        End If

    End Function

End Class

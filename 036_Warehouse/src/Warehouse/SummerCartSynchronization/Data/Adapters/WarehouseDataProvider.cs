/*
 * Supplies a SummerCart synchronization service with warehouse data, and writes web-shop customers
 * and orders back into the warehouse database. The constructor opens a WarehousePro session, loads
 * its nomenclatures and resolves the partner group used for shop customers. Each reader method
 * then builds SQL text, choosing a dialect by the configured database type, and returns the rows
 * through ExecuteReader as an in-memory reader. Ids are built so that rows from different readers
 * point at each other, for example PriceGroup + 11 for customer groups and 'option1' + GoodID for
 * local option groups. SaveOrder and UpdateOrderStatus first call GetPartner, then create a sale
 * or order operation whose note starts with 'Document' + order id + ';', and later calls recognize
 * the document by that prefix.
 */
using System;
using System.Linq;
using Telbebex.Data;
using System.Data;
using System.Data.Common;
using Telbebex.Setup;
using Telbebex.Nomenclatures;
using Telbebex.Common;
using Telbebex.Database;
using Telbebex.Common.CommonModule;
using JalreTia;
using JalreTia.Operations;
using Warehouse.SummerCartSynchronization.Data.Adapters;
using System.Windows.Forms;
using SummerCart.SynchronizationService;
using SummerCart.SynchronizationService.Entities;
using Attribute = SummerCart.SynchronizationService.Entities.Attribute;

namespace Warehouse.SummerCartSynchronization.Data.Adapters
{
    /// <summary>
    /// Implements IDataProvider. The members share the WHPro session and its current-record state
    /// (current partner, object and good), so each write method first makes the record it needs
    /// current with Find and only then reads it.
    /// </summary>
    public class WarehouseDataProvider : IDataProvider
    {
        /// <summary>
        /// WarehousePro session opened in the constructor and set to null when Init does not return
        /// Normal. Its partners, objects and goods members each hold a current record that Find
        /// calls move.
        /// </summary>
        private WarehousePro WHPro;
        /// <summary>
        /// Sale or order operation built by SaveOrder or UpdateOrderStatus; a new instance replaces
        /// it for each document created.
        /// </summary>
        WarehouseProOperation operation;
        /// <summary>
        /// Partners group id given to partners created from the shop; resolved once in the
        /// constructor by GetSummerCartPartnerGroup, which falls back to 1.
        /// </summary>
        private int SummerCartPartnerGroup;

        /// <summary>
        /// Names for shop order status ids, numbered from 1, so OrderStatusId 4 prints as New and 8
        /// as Delivered; the name is written into operation notes. An id outside 1 to 10 has no
        /// name, and ToString then gives the number itself.
        /// </summary>
        private enum OrderStates { Unfinished = 1, PaymentFailed, PaymentPending, New, InProgress, Cancelled, OnHold, Delivered, Returned, Queued }

        /// <summary>
        /// Order matters here: nomenclatures are loaded and the partner group is resolved only
        /// after Init returns Normal, because both use the session's database.
        /// </summary>
        public WarehouseDataProvider()
        {
            WHPro = new WarehousePro();
            WhProInitResult result = WHPro.Init();
            if (result != WhProInitResult.Normal) {
                // Failures other than a login failure are shown with the extra heading text and an
                // error icon; a login failure shows only the result name.
                if (result != WhProInitResult.LoginFailed)
                {
                    MessageBox.Show("WHProNotInstalled\r\n" + result.ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1);
                }
                else {
                    MessageBox.Show(result.ToString());
                }
                // Leaves the provider without a session; SummerCartPartnerGroup keeps its default
                // of 0 because the else branch does not run.
                WHPro = null;
            }
            else {
                WHPro.LoadNomenclatures(false);
                SummerCartPartnerGroup = GetSummerCartPartnerGroup();
            }
        }

        /// <summary>
        /// Reads product groups as categories. A group's parent is the group whose code equals its
        /// own code minus the last three characters, so code AAABBB gets the parent AAA; the
        /// subquery yields NULL when no group matches. Only codes longer than two characters are
        /// returned, and only ids in Program.GroupFilter, which is spliced into the query as SQL
        /// text.
        /// </summary>
        public DbDataReader GetCategories()
        {
            return this.ExecuteReader("SELECT b.ID AS Id, (SELECT a.ID FROM GoodsGroups a WHERE a.Code = Left(b.Code, LEN(b.Code) - 3) AND a.Code <> b.Code and LEN(b.Code) > 2) AS ParentCategoryId, b.Name AS Name, NULL AS CategoryImageUri, NULL AS SortIndex FROM GoodsGroups b WHERE LEN(b.Code)> 2 AND b.ID in " + Program.GroupFilter);
        }

        /// <summary>
        /// Distinct Catalog1 values serve as both manufacturer id and name, matching the
        /// ManufacturerId column that GetProducts fills from Catalog1. Empty and single-space
        /// values are left out.
        /// </summary>
        public DbDataReader GetManufacturers()
        {
            return this.ExecuteReader("SELECT DISTINCT [Catalog1] AS Id, [Catalog1] AS Name, '' AS ManufacturerImageUri, NULL AS SortIndex FROM Goods WHERE [Catalog1] NOT IN ('',' ') AND LEN(Catalog1)>0");
        }

        /// <summary>
        /// Customer group ids are PriceGroup + 11, so price groups 0 to 9 become ids 11 to 20;
        /// GetCustomers and GetProductWholesalePrices use the same mapping. Only groups that at
        /// least one partner uses are listed.
        /// </summary>
        public DbDataReader GetCustomerGroups()
        {
            string query = "";
            // Access has no CASE expression, so the label is chosen with Switch; other databases
            // use CASE. In both forms a PriceGroup outside 0 to 9 yields a NULL name.
            if (WHPro.config.DatabaseType == TDBAccessType.MsAccess)
            {
                query = "SELECT DISTINCT (PriceGroup + 11) AS Id, Switch(PriceGroup = 0 , 'Hа едрo...' , PriceGroup = 1 , 'Hа дребнo...' , PriceGroup = 2 , 'Ценова група 1' , PriceGroup = 3 , 'Ценова група 2' , PriceGroup = 4 , 'Ценова група 3' , PriceGroup = 5 , 'Ценова група 4'  , PriceGroup = 6 , 'Ценова група 5' , PriceGroup = 7 , 'Ценова група 6'  , PriceGroup = 8 , 'Ценова група 7'  , PriceGroup = 9 , 'Ценова група 8') AS Name, NULL AS SortIndex FROM partners";
            }
            else {
                query = "SELECT DISTINCT (PriceGroup + 11) AS Id, (CASE PriceGroup WHEN 0 THEN 'Hа едрo...' WHEN 1 THEN 'Hа дребнo...' WHEN 2 THEN 'Ценова група 1' WHEN 3 THEN 'Ценова група 2' WHEN 4 THEN 'Ценова група 3' WHEN 5 THEN 'Ценова група 4'  WHEN 6 THEN 'Ценова група 5' WHEN 7 THEN 'Ценова група 6'  WHEN 8 THEN 'Ценова група 7'  WHEN 9 THEN 'Ценова група 8' END) AS Name, NULL AS SortIndex FROM partners";
            }
            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Queries filtered on ID = -2 return the column names the service expects, but list only
        /// rows that carry that id. Several readers below use the same pattern for data the
        /// warehouse tables do not hold.
        /// </summary>
        public DbDataReader GetOptions()
        {
            return this.ExecuteReader("SELECT Code AS Id, Code AS OptionGroupId, Code AS Name, 0 AS PriceModifierType, 0 AS PriceModifierValue, NULL AS IsRequired, NULL AS SortIndex FROM objects WHERE ID = -2");
        }

        /// <summary>
        /// Distinct Catalog2 values are the product classes; GetProducts reports Catalog2 as each
        /// product's ProductClassId.
        /// </summary>
        public DbDataReader GetProductClasses()
        {
            return this.ExecuteReader("SELECT DISTINCT [Catalog2] AS Id, [Catalog2] AS Name, NULL AS SortIndex FROM Goods WHERE [Catalog2] NOT IN ('',' ') AND LEN(Catalog2)>0");
        }

        /// <summary>
        /// Publishes two attributes, one for the description and one for the barcode. Outside MySQL
        /// they have the fixed ids Description and Barcode, so the UNION of DISTINCT rows gives at
        /// most two rows. On MySQL one pair is emitted per distinct Catalog2 value, for example
        /// DescriptionTools and BarcodeTools for class Tools. GetProductClassXAttributes and
        /// GetProductAttributeValues build their AttributeId values the same way for each database
        /// type.
        /// </summary>
        public DbDataReader GetAttributes()
        {
            string query = "SELECT DISTINCT 'Description' AS Id, 'Description' AS Code, 'Описание' AS Name, NULL AS Unit, 0 AS Type, 0 AS Validator, 0 AS IsFilterable, 0 AS FilterWidget, 0 AS FilterWidgetShowCounts, 0 AS FilterWidgetHideIrrelevant, 1 AS IsSearchable, 1 AS IsComparable, 0 AS ApplyToAllProducts, 1 AS ShowAfterDescription, 1 AS ShowInTab, 0 AS SortIndex  FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter
                + " UNION SELECT DISTINCT 'Barcode' AS Id, 'Barcode' AS Code, 'Баркод' AS Name, NULL AS Unit, 0 AS Type, 0 AS Validator, 0 AS IsFilterable, 0 AS FilterWidget, 0 AS FilterWidgetShowCounts, 0 AS FilterWidgetHideIrrelevant, 1 AS IsSearchable, 1 AS IsComparable,  0 AS ApplyToAllProducts, 1 AS ShowAfterDescription, 1 AS ShowInTab, 0 AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            // MySQL uses CONCAT because its + operator adds numbers rather than joining strings.
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                query = "SELECT DISTINCT CONCAT('Description', Catalog2) AS Id, CONCAT('Description', Catalog2) AS Code, 'Описание' AS Name, NULL AS Unit, 0 AS Type, 0 AS Validator, 0 AS IsFilterable, 0 AS FilterWidget, 0 AS FilterWidgetShowCounts, 0 AS FilterWidgetHideIrrelevant, 1 AS IsSearchable, 1 AS IsComparable, 0 AS ApplyToAllProducts, 1 AS ShowAfterDescription, 1 AS ShowInTab, 0 AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter
                + " UNION SELECT DISTINCT CONCAT('Barcode', Catalog2) AS Id, CONCAT('Barcode', Catalog2) AS Code, 'Баркод' AS Name, NULL AS Unit, 0 AS Type, 0 AS Validator, 0 AS IsFilterable, 0 AS FilterWidget, 0 AS FilterWidgetShowCounts, 0 AS FilterWidgetHideIrrelevant, 1 AS IsSearchable, 1 AS IsComparable, 0 AS ApplyToAllProducts, 1 AS ShowAfterDescription, 1 AS ShowInTab, 0 AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            }

            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Lists store lots as attribute options, restricted to one object when
        /// Program.parameters.SyncObject is set; both forms keep the ID = -2 condition.
        /// </summary>
        public DbDataReader GetAttributeOptions()
        {
            string query = "SELECT DISTINCT Store.ID AS Id, GoodID AS AttributeId, Lot AS DisplayText, NULL AS SortIndex FROM Store WHERE Qtty >= 0 AND ID = -2";
            if (!string.IsNullOrEmpty(Program.parameters.SyncObject)) {
                // Find makes the named object current, and its ID is then inlined into the query
                // text.
                WHPro.objects.Find(Program.parameters.SyncObject);
                query = "SELECT DISTINCT Store.ID AS Id, GoodID AS AttributeId, Lot AS DisplayText, NULL AS SortIndex FROM Store WHERE Qtty >= 0 AND ObjectID = "+WHPro.objects.Object.ID+"  AND ID = -2";
            }
            return this.ExecuteReader(query);
        }

        public DbDataReader GetAttributeIntervals()
        {
            return this.ExecuteReader("SELECT Code AS Id, Code AS AttributeId, Code AS Name, 0 AS [From], 0 AS [To], NULL AS SortIndex FROM objects WHERE ID = -2");
        }

        /// <summary>
        /// Links each product class to the description and barcode attributes. The Id is the
        /// attribute prefix plus Catalog2. The AttributeId is the bare prefix outside MySQL and the
        /// prefix plus Catalog2 on MySQL, which matches the Id that GetAttributes produces for that
        /// database.
        /// </summary>
        public DbDataReader GetProductClassXAttributes()
        {
            string query = "SELECT DISTINCT 'Description'+ Catalog2 AS Id, Catalog2 AS ProductClassId, 'Description' AS AttributeId   FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter
                + " UNION SELECT DISTINCT 'Barcode'+ Catalog2 AS Id, Catalog2 AS ProductClassId, 'Barcode' AS AttributeId   FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                query = "SELECT DISTINCT CONCAT('Description', Catalog2) AS Id, Catalog2 AS ProductClassId, CONCAT('Description', Catalog2) AS AttributeId  FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter
                    + " UNION SELECT DISTINCT CONCAT('Barcode', Catalog2) AS Id, Catalog2 AS ProductClassId, CONCAT('Barcode', Catalog2) AS AttributeId  FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            }
            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Class-level attributes use the same Id scheme as GetProductClassXAttributes, with the
        /// bare prefix as the display name.
        /// </summary>
        public DbDataReader GetProductClassAttributes()
        {
            string query = "SELECT DISTINCT 'Description'+ Catalog2 AS Id, Catalog2 AS ProductClassId, 'Description' AS Name, 0 AS Type, 0 AS Validator, NULL AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter
                + " UNION SELECT DISTINCT 'Barcode'+ Catalog2 AS Id, Catalog2 AS ProductClassId, 'Barcode' AS Name, 0 AS Type, 0 AS Validator, NULL AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                query = "SELECT DISTINCT CONCAT('Description', Catalog2) AS Id, Catalog2 AS ProductClassId, 'Description' AS Name, 0 AS Type, 0 AS Validator, NULL AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter
                    + " UNION SELECT DISTINCT CONCAT('Barcode', Catalog2) AS Id, Catalog2 AS ProductClassId, 'Barcode' AS Name, 0 AS Type, 0 AS Validator, NULL AS SortIndex FROM Goods WHERE Catalog2 NOT IN ('',' ') AND LEN(Catalog2)>0 AND GroupID in " + Program.GroupFilter;
            }
            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Every store row with a positive quantity becomes a value keyed by its store id, with the
        /// lot as text and the good id as the attribute it belongs to. This reader requires Qtty
        /// &gt; 0, while GetAttributeOptions also accepts zero.
        /// </summary>
        public DbDataReader GetProductClassAttributeValues()
        {
            string query = "SELECT DISTINCT Store.ID AS Id, GoodID AS ProductClassAttributeId, Lot AS DisplayText, NULL AS SortIndex FROM Store WHERE Qtty > 0";
            if (!string.IsNullOrEmpty(Program.parameters.SyncObject))
            {
                WHPro.objects.Find(Program.parameters.SyncObject);
                query = "SELECT DISTINCT Store.ID AS Id, GoodID AS ProductClassAttributeId, Lot AS DisplayText, NULL AS SortIndex FROM Store WHERE Qtty > 0 AND ObjectID = " + WHPro.objects.Object.ID;
            }
            return this.ExecuteReader(query);
        }

        public DbDataReader GetProductClassAttributeIntervals()
        {
            return this.ExecuteReader("SELECT Code AS Id, Code AS ProductClassAttributeId, Code AS Name, 0 AS [From], 0 AS [To], NULL AS SortIndex FROM objects WHERE ID = -2");
        }

        /// <summary>
        /// Price is whatever column or expression Program.parameters.SyncPriceOutField names,
        /// inserted directly into the SELECT. Quantity sums Store.Qtty for the good over all
        /// objects, and is NULL when the good has no store rows. EntryDate is the latest
        /// UserRealTime among the good's operations. The filters require a non-blank code, a group
        /// in GroupFilter, Deleted = 0 and an IsVeryUsed value in the Usability list.
        /// </summary>
        public DbDataReader GetProducts()
        {
            string query = "SELECT ID AS Id, Catalog2 AS ProductClassId, Code AS Code, Name AS Name, GroupID AS CategoryId, Catalog1 AS ManufacturerId, 1 AS IsActive, " + Program.parameters.SyncPriceOutField + " AS Price, Ratio AS Weight, Description, (SELECT SUM(Qtty) FROM Store b WHERE b.GoodID = a.ID) AS Quantity, (SELECT MAX(UserRealTime) FROM Operations WHERE GoodID = a.ID) AS EntryDate FROM Goods a WHERE Code NOT IN ('',' ') AND LEN(Code)>0 AND GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability;
            // With a sync object set, the query is rebuilt so that Quantity sums only that
            // object's store rows; the other columns and filters stay the same.
            if (!string.IsNullOrEmpty(Program.parameters.SyncObject)) {
                WHPro.objects.Find(Program.parameters.SyncObject);
                query = "SELECT ID AS Id, Catalog2 AS ProductClassId, Code AS Code, Name AS Name, GroupID AS CategoryId, Catalog1 AS ManufacturerId, 1 AS IsActive, " + Program.parameters.SyncPriceOutField + " AS Price, Ratio AS Weight, Description, (SELECT SUM(Qtty) FROM Store b WHERE b.GoodID = a.ID AND b.ObjectID = " + WHPro.objects.Object.ID + ") AS Quantity, (SELECT MAX(UserRealTime) FROM Operations WHERE GoodID = a.ID) AS EntryDate FROM Goods a WHERE Code NOT IN ('',' ') AND LEN(Code)>0 AND GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability;
            }

            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Emits two value rows per product, one carrying the Description column and one carrying
        /// Barcode1, with ids prefixed to match; product 42 gives Description42 and Barcode42. The
        /// AttributeId follows the per-database scheme of GetAttributes.
        /// </summary>
        public DbDataReader GetProductAttributeValues()
        {
            string query;
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                query = "SELECT CONCAT('Description' , CAST(a.ID AS varchar(10))) AS Id, a.ID AS ProductId, CONCAT('Description', Catalog2) AS AttributeId, NULL AS AttributeOptionId, Description AS [Value] " +
                    "FROM Goods a WHERE a.Catalog2<>' ' AND  a.GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability +
                    " UNION " +
                    "SELECT CONCAT('Barcode' , CAST(a.ID AS varchar(10))) AS Id, a.ID AS ProductId, CONCAT('Barcode', Catalog2) AS AttributeId, NULL AS AttributeOptionId, Barcode1 AS [Value] " +
                    "FROM Goods a WHERE a.Catalog2<>' ' AND a.GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability;
            }
            else {
                // Outside MySQL, + joins strings, so the numeric id is cast to text before it is
                // appended.
                query = "SELECT 'Description' + CAST(a.ID AS varchar(10)) AS Id, a.ID AS ProductId, 'Description' AS AttributeId, NULL AS AttributeOptionId, Description AS [Value] " +
                    "FROM Goods a WHERE a.Catalog2<>' ' AND a.GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability +
                    " UNION " +
                    "SELECT 'Barcode' + CAST(a.ID AS varchar(10)) AS Id, a.ID AS ProductId, 'Barcode' AS AttributeId, NULL AS AttributeOptionId, Barcode1 AS [Value] " +
                    "FROM Goods a WHERE a.Catalog2<>' ' AND a.GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability;
            }
            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Produces one price row per product and customer group, mapping PriceGroup 0 to 9 onto
        /// ids 11 to 20 and price columns PriceOut1 to PriceOut10. Partners is joined without a
        /// join condition, so a group appears only when some partner has that PriceGroup, and
        /// DISTINCT removes the duplicates the join creates. Every branch except the one for group
        /// 12 also requires its price column to be above zero.
        /// </summary>
        public DbDataReader GetProductWholesalePrices()
        {
            string query =
              "SELECT        DISTINCT a.ID AS ProductId, 11 AS CustomerGroupId, 1 AS Quantity, (case (PriceOut1) WHEN 0 then PriceOut2 else PriceOut1 end) AS Price " +
              "FROM Goods a, Partners b " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + " AND PriceOut1 > 0 AND b.PriceGroup = 0 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              "SELECT DISTINCT a.ID AS ProductId, 12 AS CustomerGroupId, 1 AS Quantity, PriceOut2 AS Price " +
              "FROM Goods a, Partners b  " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter +
              "                   AND b.PriceGroup = 1 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              "SELECT DISTINCT a.ID AS ProductId, 13 AS CustomerGroupId, 1 AS Quantity, PriceOut3 AS Price " +
              "FROM Goods a, Partners b  " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + " AND PriceOut3 > 0 AND b.PriceGroup = 2 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              "SELECT DISTINCT a.ID AS ProductId, 14 AS CustomerGroupId, 1 AS Quantity, PriceOut4 AS Price " +
              "FROM Goods a, Partners b  " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + " AND PriceOut4 > 0 AND b.PriceGroup = 3 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              "SELECT DISTINCT a.ID AS ProductId, 15 AS CustomerGroupId, 1 AS Quantity, PriceOut5 AS Price " +
              "FROM Goods a, Partners b  " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + " AND PriceOut5 > 0 AND b.PriceGroup = 4 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              "SELECT DISTINCT a.ID AS ProductId, 16 AS CustomerGroupId, 1 AS Quantity, PriceOut6 AS Price " +
              "FROM Goods a, Partners b  " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + " AND PriceOut6 > 0 AND b.PriceGroup = 5 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              "SELECT DISTINCT a.ID AS ProductId, 17 AS CustomerGroupId, 1 AS Quantity, PriceOut7 AS Price " +
              "FROM Goods a, Partners b  " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + " AND PriceOut7 > 0 AND b.PriceGroup = 6 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              "SELECT DISTINCT a.ID AS ProductId, 18 AS CustomerGroupId, 1 AS Quantity, PriceOut8 AS Price " +
              "FROM Goods a, Partners b  " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + " AND PriceOut8 > 0 AND b.PriceGroup = 7 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              "SELECT DISTINCT a.ID AS ProductId, 19 AS CustomerGroupId, 1 AS Quantity, PriceOut9 AS Price " +
              "FROM Goods a, Partners b  " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + " AND PriceOut9 > 0 AND b.PriceGroup = 8 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability +
              " UNION " +
              "SELECT DISTINCT a.ID AS ProductId, 20 AS CustomerGroupId, 1 AS Quantity, PriceOut10 AS Price " +
              "FROM Goods a, Partners b  " +
              "WHERE a.Code NOT IN ('',' ') AND LEN(a.Code)>0 AND a.GroupID in " + Program.GroupFilter + " AND PriceOut10 > 0 AND b.PriceGroup = 9 AND a.Deleted = 0 AND a.IsVeryUsed IN " + Program.parameters.Usability;

            return this.ExecuteReader(query);
        }

        public DbDataReader GetProductOptionGroups()
        {
            string query = "SELECT Name AS ProductID, Name AS OptionGroupId FROM objects WHERE ID = -2";

            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Returns the OrderID and OrderStatus columns, filtered on goods ID -1.
        /// </summary>
        public DbDataReader GetNotSynchronizedOrders()
        {
            return this.ExecuteReader("SELECT NULL AS OrderID, NULL AS OrderStatus FROM goods WHERE ID = -1");
        }

        /// <summary>
        /// Sends the product code as the image URI, with one default image per product. The good id
        /// serves as both image id and product id, which is what lets GetProductImageData look the
        /// image up by goods id.
        /// </summary>
        public DbDataReader GetProductImages()
        {
            return this.ExecuteReader("SELECT Id, Id AS ProductId, Code AS ImageUri, 1 AS IsDefaultImage, NULL AS SortIndex FROM goods WHERE Code NOT IN ('',' ') AND LEN(CODE)>0  AND GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability);
        }

        /// <summary>
        /// Returns the single goods row for productImage.Id, using LIMIT 1 on MySQL and TOP 1
        /// elsewhere. The id is inlined as its string form.
        /// </summary>
        public DbDataReader GetProductImageData(ProductImage productImage)
        {
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                return this.ExecuteReader("SELECT  Id, Id AS ProductId, Code AS ImageUri, 1 AS IsDefaultImage, NULL AS SortIndex FROM goods WHERE Id=" + productImage.Id + " LIMIT 1");
            }
            else return this.ExecuteReader("SELECT TOP 1 Id, Id AS ProductId, Code AS ImageUri, 1 AS IsDefaultImage, NULL AS SortIndex FROM goods WHERE Id=" + productImage.Id);
        }

        /// <summary>
        /// Gives each product one file entry whose URI and names are its code, with a fixed size of
        /// 0 and the extension txt.
        /// </summary>
        public DbDataReader GetProductFiles()
        {
            return this.ExecuteReader("SELECT Id, Id AS ProductId, Code AS FileUri, Code AS OriginalName, Code AS DisplayName, 0 AS FileSize,'txt' AS Extension, NULL AS SortIndex FROM goods WHERE Code NOT IN ('',' ') AND LEN(CODE)>0  AND GroupID in " + Program.GroupFilter + " AND Deleted = 0 AND IsVeryUsed IN " + Program.parameters.Usability);
        }

        /// <summary>
        /// Each store row with a non-negative quantity becomes a variant whose id is the store row
        /// id; GetProductVariantLocalOptions uses the same id. The variant code joins the product
        /// code and the store id with a hyphen, so code A100 with store id 57 gives A100-57. Each
        /// later dialect block replaces the query built before it, so the first form applies only
        /// when the database is neither Access nor MySQL.
        /// </summary>
        public DbDataReader GetProductVariants()
        {
            // Goods, Lots and Store are joined through the WHERE conditions goods.ID =
            // store.GoodID and lots.ID = store.LotID, and DISTINCT removes repeated rows.
            string query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, (goods.Code +'-'+ CAST(store.ID AS Char(10))) AS Code, " + Program.parameters.SyncPriceOutField + " AS Price, CAST(goods.Ratio AS DECIMAL(10,3)) AS Weight, CAST(store.Qtty AS DECIMAL(10,0)) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " + Program.parameters.Usability + " AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0";
            if (!string.IsNullOrEmpty(Program.parameters.SyncObject))
            {
                WHPro.objects.Find(Program.parameters.SyncObject);
                query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, (goods.Code +'-'+ CAST(store.ID AS Char(10))) AS Code, " + Program.parameters.SyncPriceOutField + " AS Price, CAST(goods.Ratio AS DECIMAL(10,3)) AS Weight, CAST(store.Qtty AS DECIMAL(10,0)) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " + Program.parameters.Usability + " AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0 AND store.ObjectID = " + WHPro.objects.Object.ID;
            }
            // Access uses CSTR and CDEC for the conversions and leaves Ratio uncast.
            if (WHPro.config.DatabaseType == TDBAccessType.MsAccess)
            {
                query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, (goods.Code +'-'+ CSTR(store.ID)) AS Code, " + Program.parameters.SyncPriceOutField + " AS Price, goods.Ratio AS Weight, CDEC(store.Qtty,3) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " + Program.parameters.Usability + " AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0";
                if (!string.IsNullOrEmpty(Program.parameters.SyncObject))
                {
                    WHPro.objects.Find(Program.parameters.SyncObject);
                    query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, (goods.Code +'-'+ CSTR(store.ID)) AS Code, " + Program.parameters.SyncPriceOutField + " AS Price, goods.Ratio AS Weight, CDEC(store.Qtty,3) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " + Program.parameters.Usability + " AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0 AND store.ObjectID = " + WHPro.objects.Object.ID;
                }
            }
            // MySQL builds the code with CONCAT, keeping the same columns and filters as the other
            // forms.
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, CONCAT(goods.Code,'-', CAST(store.ID AS Char(10))) AS Code, " + Program.parameters.SyncPriceOutField + " AS Price, CAST(goods.Ratio AS DECIMAL(10,3)) AS Weight, CAST(store.Qtty AS DECIMAL(10,0)) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " + Program.parameters.Usability + " AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0";
                if (!string.IsNullOrEmpty(Program.parameters.SyncObject))
                {
                    WHPro.objects.Find(Program.parameters.SyncObject);
                    query = "SELECT DISTINCT store.ID AS Id, goods.ID AS ProductID, CONCAT(goods.Code ,'-', CAST(store.ID AS Char(10))) AS Code, " + Program.parameters.SyncPriceOutField + " AS Price, CAST(goods.Ratio AS DECIMAL(10,3)) AS Weight, CAST(store.Qtty AS DECIMAL(10,0)) AS Quantity, 0 AS IsDefault, NULL AS ImageUri, NULL AS ImageData, store.Lot, lots.SerialNo, lots.Location FROM Goods, Lots, Store WHERE goods.Code NOT IN ('',' ') AND LEN(goods.Code)>0 AND goods.GroupID in " + Program.GroupFilter + " AND goods.Deleted = 0 AND goods.IsVeryUsed IN " + Program.parameters.Usability + " AND goods.ID = store.GoodID AND lots.ID = store.LotID AND store.Qtty >= 0 AND store.ObjectID = " + WHPro.objects.Object.ID;
                }
            }

            return this.ExecuteReader(query);
        }

        public DbDataReader GetProductVariantOptions()
        {
            string query = "SELECT NULL AS ProductVariantId, NULL AS OptionId FROM Store WHERE ID = -2";
            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Links each variant (a store row) to the local options built from its lot, serial number
        /// or location, with one UNION branch per configured option name. The option id runs the
        /// prefix, the value and the good id together: lot L7 on good 42 gives option1L742, the
        /// same id that GetLocalOptions produces.
        /// </summary>
        public DbDataReader GetProductVariantLocalOptions()
        {
            string query = "";
            // Option1 takes its values from Lot, Option2 from SerialNo and Option3 from Location;
            // an empty or null option name leaves its branch out.
            if (!string.IsNullOrEmpty(Program.parameters.Option1)) query = AddQuery(query, " SELECT DISTINCT store.ID AS ProductVariantId, ('option1' + Lot + CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            if (!string.IsNullOrEmpty(Program.parameters.Option2)) query = AddQuery(query, " SELECT DISTINCT store.ID AS ProductVariantId, ('option2' + SerialNo + CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            if (!string.IsNullOrEmpty(Program.parameters.Option3)) query = AddQuery(query, " SELECT DISTINCT store.ID AS ProductVariantId, ('option3' + Location + CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                // The MySQL block starts again from an empty query, so the branches built above
                // are discarded and rebuilt with CONCAT.
                query = "";
                if (!string.IsNullOrEmpty(Program.parameters.Option1)) query = AddQuery(query, " SELECT DISTINCT store.ID AS ProductVariantId, CONCAT('option1' , Lot , CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
                if (!string.IsNullOrEmpty(Program.parameters.Option2)) query = AddQuery(query, " SELECT DISTINCT store.ID AS ProductVariantId, CONCAT('option2' , SerialNo , CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
                if (!string.IsNullOrEmpty(Program.parameters.Option3)) query = AddQuery(query, " SELECT DISTINCT store.ID AS ProductVariantId, CONCAT('option3' , Location , CAST(GoodID AS varchar(10))) AS LocalOptionId FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");

            }
            // Reached only when none of Option1 to Option3 is set, since each set option adds a
            // branch. The query still yields a result with the two expected columns.
            if (string.IsNullOrEmpty(query)) query = "SELECT NULL AS ProductVariantId, NULL AS LocalOptionGroupId FROM Store WHERE ID = -2";
            return this.ExecuteReader(query);
        }

        public DbDataReader GetProductVariantWholesalePrices()
        {
            string query = "SELECT NULL AS Id, NULL AS ProductVariantId, NULL AS CustomerGroupId, NULL AS Quantity, NULL AS Price FROM objects WHERE ID = -2";
            return this.ExecuteReader(query);
        }

        public DbDataReader GetProductVariantImageData(ProductVariant productVariant)
        {
            string query = "SELECT NULL AS ImageUri FROM objects WHERE ID = -2";
            return this.ExecuteReader(query);
        }

        public DbDataReader GetRelatedProducts()
        {
            string query = "SELECT NULL AS Id,NULL AS ProductId,NULL AS RelatedProductId,NULL AS SortIndex FROM objects WHERE ID = -2";
            return this.ExecuteReader(query);
        }

        public DbDataReader GetBundleProducts()
        {
            return this.ExecuteReader("SELECT Id, NULL AS ProductId, NULL AS SubProductId, NULL AS Quantity FROM goods WHERE ID = -1");
        }

        /// <summary>
        /// Creates one option group per good with positive stock for each configured option. The
        /// group id is the prefix plus the good id, for example option142 for good 42, and the
        /// group is named by the option text from the parameters. That text goes inside a quoted
        /// literal, so it passes through SqlQuote first.
        /// </summary>
        public DbDataReader GetLocalOptionGroups()
        {
            string query = "";
            if (!string.IsNullOrEmpty(Program.parameters.Option1)) query = AddQuery(query, " SELECT DISTINCT 'option1' + CAST(GoodID AS varchar(10)) AS Id, GoodID AS ProductId, '" + SqlQuote(Program.parameters.Option1) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            if (!string.IsNullOrEmpty(Program.parameters.Option2)) query = AddQuery(query, " SELECT DISTINCT 'option2' + CAST(GoodID AS varchar(10)) AS Id, GoodID AS ProductId, '" + SqlQuote(Program.parameters.Option2) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            if (!string.IsNullOrEmpty(Program.parameters.Option3)) query = AddQuery(query, " SELECT DISTINCT 'option3' + CAST(GoodID AS varchar(10)) AS Id, GoodID AS ProductId, '" + SqlQuote(Program.parameters.Option3) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                query = "";
                if (!string.IsNullOrEmpty(Program.parameters.Option1)) query = AddQuery(query, " SELECT DISTINCT CONCAT('option1' , CAST(GoodID AS varchar(10))) AS Id, GoodID AS ProductId, '" + SqlQuote(Program.parameters.Option1) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
                if (!string.IsNullOrEmpty(Program.parameters.Option2)) query = AddQuery(query, " SELECT DISTINCT CONCAT('option2' , CAST(GoodID AS varchar(10))) AS Id, GoodID AS ProductId, '" + SqlQuote(Program.parameters.Option2) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
                if (!string.IsNullOrEmpty(Program.parameters.Option3)) query = AddQuery(query, " SELECT DISTINCT CONCAT('option3' , CAST(GoodID AS varchar(10))) AS Id, GoodID AS ProductId, '" + SqlQuote(Program.parameters.Option3) + "' AS Name, CAST(4 AS INT) AS Type, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            }
            // Fallback for when no option is configured, keeping the five columns the service
            // reads.
            if (string.IsNullOrEmpty(query)) query = "SELECT NULL AS Id, NULL AS ProductId, NULL AS Name, NULL AS Type, NULL AS SortIndex FROM goods WHERE ID = -1";
            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Builds the option values: Option1 lists lots, Option2 serial numbers and Option3
        /// locations, from Lots joined to Store with a positive quantity. Each row's
        /// LocalOptionGroupId equals a group id from GetLocalOptionGroups, and its Id equals an id
        /// from GetProductVariantLocalOptions, so all three readers must build ids the same way.
        /// </summary>
        public DbDataReader GetLocalOptions()
        {
            string query = "";
            if (!string.IsNullOrEmpty(Program.parameters.Option1)) query = AddQuery(query, " SELECT DISTINCT ('option1' + Lot + CAST(GoodID AS varchar(10))) AS Id, " +
                     "     'option1' + CAST(GoodID AS varchar(10)) AS LocalOptionGroupId, Lot AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            if (!string.IsNullOrEmpty(Program.parameters.Option2)) query = AddQuery(query, " SELECT DISTINCT ('option2' + SerialNo + CAST(GoodID AS varchar(10))) AS Id, "
                     + "'option2' + CAST(GoodID AS varchar(10)) AS LocalOptionGroupId, SerialNo AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            if (!string.IsNullOrEmpty(Program.parameters.Option3)) query = AddQuery(query, " SELECT DISTINCT ('option3' + Location + CAST(GoodID AS varchar(10))) AS Id, "
                     + "'option3' + CAST(GoodID AS varchar(10)) AS LocalOptionGroupId, Location AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                query = "";
                if (!string.IsNullOrEmpty(Program.parameters.Option1)) query = AddQuery(query, " SELECT DISTINCT CONCAT('option1' , Lot , CAST(GoodID AS varchar(10))) AS Id, " +
                     "     CONCAT('option1' , CAST(GoodID AS varchar(10))) AS LocalOptionGroupId, Lot AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
                if (!string.IsNullOrEmpty(Program.parameters.Option2)) query = AddQuery(query, " SELECT DISTINCT CONCAT('option2' , SerialNo , CAST(GoodID AS varchar(10))) AS Id, "
                     + "CONCAT('option2' , CAST(GoodID AS varchar(10))) AS LocalOptionGroupId, SerialNo AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");
                if (!string.IsNullOrEmpty(Program.parameters.Option3)) query = AddQuery(query, " SELECT DISTINCT CONCAT('option3' , Location , CAST(GoodID AS varchar(10))) AS Id, "
                     + "CONCAT('option3' , CAST(GoodID AS varchar(10))) AS LocalOptionGroupId, Location AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store, Lots WHERE Lots.ID = Store.LotID AND Qtty > 0");

            }
            if (string.IsNullOrEmpty(query)) query = "SELECT NULL AS Id, NULL AS LocalOptionGroupId, NULL AS Name, NULL AS PriceModifierType, NULL AS PriceModifierValue,NULL AS IsRequired, NULL AS SortIndex FROM Store WHERE ID = -1";
            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Exports only partners with a non-blank code, email and card number. The card number is
        /// sent as the password, and SaveCustomer writes a shop password back into CardNumber.
        /// GroupID uses the PriceGroup + 11 mapping of GetCustomerGroups.
        /// </summary>
        public DbDataReader GetCustomers()
        {
            string query = "SELECT partners.Code AS Id, (partners.PriceGroup + 11) AS GroupID, partners.eMail, partners.CardNumber AS [Password], 0 AS Status FROM partners WHERE partners.Code NOT IN ('',' ') AND LEN(partners.Code)>0 AND partners.eMail NOT IN ('',' ') AND LEN(partners.eMail)>0 AND partners.CardNumber NOT IN ('',' ') AND LEN(partners.CardNumber)>0";
            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Gives one address per partner that has a non-blank code and email, marked as both
        /// default billing and default shipping address. CustomerId is the partner code, the same
        /// value GetCustomers sends as the customer id. MOL is sent as the first name, and the
        /// country code is fixed as BG.
        /// </summary>
        public DbDataReader GetCustomerAddresses()
        {
            return this.ExecuteReader("SELECT partners.ID AS Id, Code AS CustomerId, MOL AS FirstName,' ' AS LastName, partners.Phone AS Phone, partners.Fax AS Fax, Company AS Company, Address AS AddressLine1, Address2 AS AddressLine2, partners.City AS City, ' ' AS StateCode, NULL AS StateName, 'BG' AS CountryCode, ' ' AS CountryName,TaxNo AS VatNumber, 1 AS IsDefaultBillingAddress, 1 AS IsDefaultShippingAddress FROM partners WHERE Code NOT IN ('',' ') AND LEN(CODE)>0 AND eMail NOT IN ('',' ') AND LEN(eMail)>0");
        }

        public DbDataReader GetOptionGroups()
        {
            string query = "SELECT NULL AS Id, NULL AS Name, NULL AS Type FROM objects WHERE ID = -2";

            return this.ExecuteReader(query);
        }

        /// <summary>
        /// Matches a shop customer to a partner by email. When none is found, a partner is created
        /// with the customer id as its code, the shop partner group and placeholder values.
        /// Otherwise the email, card number and note are updated on the partner that was found.
        /// </summary>
        public void SaveCustomer(Customer customer)
        {
            // Only one partner with this email is taken, so duplicate emails resolve to whichever
            // row the database returns.
            object obj = WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE eMail = '" + SqlQuote(customer.Email) + "'");
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                obj = WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE eMail = '" + SqlQuote(customer.Email) + "' LIMIT 1");
            }
            // No match gives id 0, which is still passed to Find; only a stFound result leads to
            // the update branch.
            int customerID = (obj == null) ? 0 : Convert.ToInt32(obj);
            if (WHPro.partners.Find(customerID) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.stFound)
            {
                TPartner partner = new TPartner();
                partner.Code = customer.Id;
                // Text fields the shop does not supply are set to a single space. Search copies
                // Company, so it is a space too.
                partner.Company = " ";
                partner.Bulstat = " ";
                partner.Address = " ";
                partner.Phone = " ";
                partner.Fax = " ";
                partner.email = customer.Email;
                partner.TaxNo = " ";
                partner.MOL = " ";
                partner.City = " ";
                partner.Search = partner.Company;
                partner.DisplayAddress = " ";
                partner.DisplayCompany = " ";
                partner.DisplayCity = " ";
                partner.DisplayPhone = " ";
                partner.DisplayMOL = partner.MOL;
                // Shop-created partners go into the group resolved at construction and take the
                // Discex price group with no discount.
                partner.GroupID = SummerCartPartnerGroup;
                partner.PriceGroup = GoodPriceGroup.Discex;
                partner.Discount = 0;
                partner.BankAcct = " ";
                partner.BankCode = " ";
                partner.BankName = " ";
                partner.BankVATAcct = " ";
                partner.Type = PartnerType.Customer;
                partner.Note1 = customer.CustomData;
                partner.Note2 = " ";
                partner.IsVeryUsed = true;
                partner.Disabled = false;
                // The shop password is stored in CardNumber, the column that GetCustomers exports
                // as Password.
                partner.CardNumber = customer.Password;

                WHPro.partners.Partner = partner;
                bool result = WHPro.partners.Add();
            }
            else {
                TPartner partner = new TPartner();
                // Works on the partner made current by Find; the TPartner created on the line
                // above is replaced straight away.
                partner = WHPro.partners.Partner;
                if (string.IsNullOrEmpty(partner.email.Trim()) || partner.email != customer.Email) partner.email = customer.Email;
                // The card number changes only when the shop sends a non-empty password that
                // differs from it, so an empty shop password keeps the stored one, and an empty
                // stored value becomes a single space. Note1 follows the same rule with
                // CustomData.
                if ((string.IsNullOrEmpty(partner.CardNumber.Trim()) || partner.CardNumber != customer.Password) && !string.IsNullOrEmpty(customer.Password)) partner.CardNumber = customer.Password;
                if (string.IsNullOrEmpty(partner.CardNumber)) partner.CardNumber = " ";
                if ((string.IsNullOrEmpty(partner.Note1.Trim()) || partner.Note1 != customer.CustomData) && !string.IsNullOrEmpty(customer.CustomData)) partner.Note1 = customer.CustomData;
                if (string.IsNullOrEmpty(partner.Note1)) partner.Note1 = " ";

                WHPro.partners.Partner = partner;
                bool result = WHPro.partners.Edit();
            }
        }

        /// <summary>
        /// Copies a default billing or shipping address onto the partner whose code equals the
        /// address CustomerId, then saves it with Edit. Whenever an incoming field is empty, the
        /// partner's stored value is kept.
        /// </summary>
        public void SaveCustomerAddress(CustomerAddress customerAddress)
        {
            // Addresses that are neither the default billing nor the default shipping address
            // change nothing.
            if (!Convert.ToBoolean(customerAddress.IsDefaultBillingAddress) && !Convert.ToBoolean(customerAddress.IsDefaultShippingAddress)) return;
            if (WHPro.partners.Find(customerAddress.CustomerId) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.stFound)
            {
                TPartner partner = new TPartner();
                partner = WHPro.partners.Partner;
                partner.Address = string.IsNullOrEmpty(customerAddress.AddressLine1) ? WHPro.partners.Partner.Address : customerAddress.AddressLine1;
                partner.Phone = string.IsNullOrEmpty(customerAddress.Phone) ? WHPro.partners.Partner.Phone : customerAddress.Phone;
                partner.Fax = string.IsNullOrEmpty(customerAddress.Fax) ? WHPro.partners.Partner.Fax : customerAddress.Fax;
                partner.TaxNo = string.IsNullOrEmpty(customerAddress.VatNumber) ? WHPro.partners.Partner.TaxNo : customerAddress.VatNumber;
                // The contact name is the first name plus the last name, falling back to the
                // company when both are empty; the company in turn falls back to that contact
                // name. Empty names with company Shop give MOL Shop and Company Shop, while first
                // name A, last name B and an empty company give A B for both.
                partner.MOL = string.IsNullOrEmpty((customerAddress.FirstName + " " + customerAddress.LastName).Trim()) ? customerAddress.Company : (customerAddress.FirstName + " " + customerAddress.LastName);
                partner.Company = string.IsNullOrEmpty(customerAddress.Company) ? partner.MOL : customerAddress.Company;
                partner.City = string.IsNullOrEmpty(customerAddress.City) ? WHPro.partners.Partner.City : customerAddress.City;
                // AddressLine2 goes into DisplayAddress, and the other Display fields then mirror
                // the values just set.
                partner.DisplayAddress = string.IsNullOrEmpty(customerAddress.AddressLine2) ? WHPro.partners.Partner.DisplayAddress : customerAddress.AddressLine2;
                partner.DisplayCompany = partner.Company;
                partner.DisplayCity = partner.City;
                partner.DisplayPhone = partner.Phone;
                partner.DisplayMOL = partner.MOL;
                // Note1 takes CustomData only when it is non-empty, as with the other fields.
                partner.Note1 = string.IsNullOrEmpty(customerAddress.CustomData) ? WHPro.partners.Partner.Note1 : customerAddress.CustomData;
                WHPro.partners.Partner = partner;
                bool result = WHPro.partners.Edit();
            }
        }

        /// <summary>
        /// Turns a shop order into a warehouse document once. Program.parameters.SyncOperationType
        /// chooses between a sale operation and an order operation. Both branches resolve the
        /// partner, choose the object, skip orders already stored, rescale item prices to the order
        /// total and save. Only the sale branch passes local options to AddByID.
        /// </summary>
        public void SaveOrder(Order order)
        {
            if (Program.parameters.SyncOperationType == (int)Program.OperationType.Sale)
            {
                // GetPartner leaves the order's customer as the current partner, which Init reads
                // below. It throws when a new partner cannot be added, and no document is created
                // in that case.
                this.GetPartner(order);
                // When the configured object is not found, object id 1 becomes current instead.
                if (WHPro.objects.Find(Program.parameters.SyncObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.stFound)
                    WHPro.objects.Find((long)1);
                // The trailing semicolon keeps prefixes distinct: a search for Document1; does not
                // match a note that starts with Document15;.
                string documentID = "Document" + order.Id + ";";
                if (SaleExist(documentID))
                    return;
                operation = new SaleOperation(WHPro);
                ((SaleOperation)operation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                operation.baseOperation.DocDate = DateTime.Now;
                // The note is the document id followed by the status name; order 15 with status 4
                // gives Document15;New. SaleExist and UpdateOrderStatus find the document again by
                // this prefix.
                operation.baseOperation.DocNote = "Document" + order.Id + ";" + ((OrderStates)order.OrderStatusId).ToString();
                // Item prices are scaled so that their sum equals order.Total. For items 2 x 10
                // and 1 x 5 the sum is 25; with a total of 20 the coefficient is 0.8 and the
                // prices become 8 and 4. The coefficient stays 1 when the sums already agree, or
                // when the items sum to zero, which avoids a division by zero.
                decimal totalPrice = order.Items.Sum(item => item.Price * (decimal)item.Quantity);
                decimal coefficient = 1;
                if (totalPrice != order.Total && totalPrice != 0)
                {
                    coefficient = order.Total / totalPrice;
                }
                foreach (SummerCart.SynchronizationService.Entities.OrderItem item in order.Items)
                {
                    // An unknown product code maps to good id 1 through GetGoodID's default, and
                    // Find makes that good current.
                    int goodID = this.GetGoodID(item.ProductCode);
                    WHPro.goods.Find(goodID);

                    double price = Convert.ToDouble(item.Price * coefficient);
                    double quantity = item.Quantity;

                    // Add local options
                    string option1 = "";
                    string option2 = "";
                    string option3 = "";
                    // Local options are passed by position: the first three entries become option1
                    // to option3, while null entries and missing positions stay empty strings.
                    if (item.LocalOptions != null && item.LocalOptions.Length > 0)
                    {
                        if (item.LocalOptions.Length > 0 && item.LocalOptions[0] != null) option1 = item.LocalOptions[0].Name;
                        if (item.LocalOptions.Length > 1 && item.LocalOptions[1] != null) option2 = item.LocalOptions[1].Name;
                        if (item.LocalOptions.Length > 2 && item.LocalOptions[2] != null) option3 = item.LocalOptions[2].Name;
                    }

                    // The quantity is passed exactly as the shop sent it, and the price is the
                    // rescaled one.
                    operation.AddByID(goodID, quantity, price, option1, option2, option3);

                }
                // A successful save is counted in Program.ordersCount; a failed save shows the
                // invalid column name when the operation reports one.
                if (operation.Save())
                {
                    Program.ordersCount++;
                }
                else if (operation.InvalidData.HasValue)
                    MessageBox.Show(operation.InvalidData.Value.ColumnName);
            }
            else
            {
                // Same flow as the sale branch, but with OrderOperation and OrderExist and without
                // local options.
                this.GetPartner(order);
                if (WHPro.objects.Find(Program.parameters.SyncObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.stFound)
                    WHPro.objects.Find((long)1);
                string documentID = "Document" + order.Id + ";";
                if (OrderExist(documentID))
                    return;
                operation = new OrderOperation(WHPro);
                ((OrderOperation)operation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                operation.baseOperation.DocDate = DateTime.Now;
                operation.baseOperation.DocNote = "Document" + order.Id + ";" + ((OrderStates)order.OrderStatusId).ToString();
                decimal totalPrice = order.Items.Sum(item => item.Price * (decimal)item.Quantity);
                decimal coefficient = 1;
                if (totalPrice != order.Total && totalPrice != 0)
                {
                    coefficient = order.Total / totalPrice;
                }
                foreach (SummerCart.SynchronizationService.Entities.OrderItem item in order.Items)
                {
                    int goodID = this.GetGoodID(item.ProductCode);
                    WHPro.goods.Find(goodID);

                    double price = Convert.ToDouble(item.Price * coefficient);
                    double quantity = item.Quantity;

                    // The quantity goes in unscaled here, whereas UpdateOrderStatus multiplies it
                    // by the good's Ratio for order operations.
                    operation.AddByID(goodID, quantity, price);
                }
                if (operation.Save())
                {
                    Program.ordersCount++;
                }
                else if (operation.InvalidData.HasValue)
                    MessageBox.Show(operation.InvalidData.Value.ColumnName);
            }
        }

        /// <summary>
        /// Creates the document when it is missing, using the same steps as SaveOrder; otherwise it
        /// appends the new status name to the existing document's note. A note Document15;New
        /// becomes Document15;New;Delivered for status 8. The partner is refreshed from the order
        /// in both cases.
        /// </summary>
        public void UpdateOrderStatus(Order order)
        {
            if (Program.parameters.SyncOperationType == (int)Program.OperationType.Sale)
            {
                GetPartner(order);
                if (WHPro.objects.Find(Program.parameters.SyncObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.stFound)
                    WHPro.objects.Find((long)1);
                string documentID = "Document" + order.Id + ";";
                // Only a missing document is created; an existing one only has its note extended.
                if (!SaleExist(documentID))
                {
                    operation = new SaleOperation(WHPro);
                    ((SaleOperation)operation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                    operation.baseOperation.DocDate = DateTime.Now;
                    operation.baseOperation.DocNote = "Document" + order.Id + ";" + ((OrderStates)order.OrderStatusId).ToString();
                    decimal totalPrice = order.Items.Sum(item => item.Price * (decimal)item.Quantity);
                    decimal coefficient = 1;
                    if (totalPrice != order.Total && totalPrice != 0)
                    {
                        coefficient = order.Total / totalPrice;
                    }
                    foreach (SummerCart.SynchronizationService.Entities.OrderItem item in order.Items)
                    {
                        int goodID = this.GetGoodID(item.ProductCode);
                        WHPro.goods.Find(goodID);

                        double price = Convert.ToDouble(item.Price * coefficient);
                        double quantity = item.Quantity;

                        // Add local options
                        string option1 = "";
                        string option2 = "";
                        string option3 = "";
                        if (item.LocalOptions != null && item.LocalOptions.Length > 0)
                        {
                            if (item.LocalOptions.Length > 0 && item.LocalOptions[0] != null) option1 = item.LocalOptions[0].Name;
                            if (item.LocalOptions.Length > 1 && item.LocalOptions[1] != null) option2 = item.LocalOptions[1].Name;
                            if (item.LocalOptions.Length > 2 && item.LocalOptions[2] != null) option3 = item.LocalOptions[2].Name;
                        }

                        operation.AddByID(goodID, quantity, price, option1, option2, option3);

                    }
                    if (operation.Save())
                    {
                        Program.ordersCount++;
                    }
                    else if (operation.InvalidData.HasValue)
                        MessageBox.Show(operation.InvalidData.Value.ColumnName);
                }
                else
                {
                    // Rows[0] exists because SaleExist has just found a row with the same OperType
                    // and note pattern. When several rows match, the first one's Acct and Note are
                    // used.
                    DataSet data = WHPro.dbApp.ExecuteDataset("SELECT a.Acct, a.Note FROM operations a WHERE a.OperType = 2 AND a.Note LIKE '" + SqlQuote(documentID) + "%'", "operations");
                    int operationAcct = Convert.ToInt32(data.Tables[0].Rows[0]["Acct"]);
                    string operationNote = data.Tables[0].Rows[0]["Note"].ToString() + ";" + ((OrderStates)order.OrderStatusId).ToString();
                    // The update rewrites the note on every type 2 row that has this Acct, not
                    // only on the row that was read.
                    WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = '" + SqlQuote(operationNote) + "' WHERE OperType = 2 AND Acct = " + operationAcct.ToString());
                }
            }
            else
            {
                GetPartner(order);
                if (WHPro.objects.Find(Program.parameters.SyncObject) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.stFound)
                    WHPro.objects.Find((long)1);
                string documentID = "Document" + order.Id + ";";
                if (!OrderExist(documentID))
                {
                    operation = new OrderOperation(WHPro);
                    ((OrderOperation)operation).Init(WHPro.partners.Partner, WHPro.objects.Object);
                    operation.baseOperation.DocDate = DateTime.Now;
                    operation.baseOperation.DocNote = "Document" + order.Id + ";" + ((OrderStates)order.OrderStatusId).ToString();
                    decimal totalPrice = order.Items.Sum(item => item.Price * (decimal)item.Quantity);
                    decimal coefficient = 1;
                    if (totalPrice != order.Total && totalPrice != 0)
                    {
                        coefficient = order.Total / totalPrice;
                    }
                    foreach (SummerCart.SynchronizationService.Entities.OrderItem item in order.Items)
                    {
                        int goodID = this.GetGoodID(item.ProductCode);
                        WHPro.goods.Find(goodID);

                        double price = Convert.ToDouble(item.Price * coefficient);
                        double quantity = item.Quantity;
                        // In this branch the quantity is multiplied by the good's Ratio when the
                        // Ratio is positive, so quantity 3 with Ratio 0.5 becomes 1.5. SaveOrder
                        // does not apply this step.
                        if (WHPro.goods.Good.Ratio > 0) quantity *= WHPro.goods.Good.Ratio;

                        operation.AddByID(goodID, quantity, price);
                    }
                    if (operation.Save())
                    {
                        Program.ordersCount++;
                    }
                    else if (operation.InvalidData.HasValue)
                        MessageBox.Show(operation.InvalidData.Value.ColumnName);
                }
                else
                {
                    // Same note update as the sale branch, but for operations of type 19, the type
                    // that OrderExist searches.
                    DataSet data = WHPro.dbApp.ExecuteDataset("SELECT a.Acct, a.Note FROM operations a WHERE a.OperType = 19 AND a.Note LIKE '" + SqlQuote(documentID) + "%'", "operations");
                    int operationAcct = Convert.ToInt32(data.Tables[0].Rows[0]["Acct"]);
                    string operationNote = data.Tables[0].Rows[0]["Note"].ToString() + ";" + ((OrderStates)order.OrderStatusId).ToString();
                    WHPro.dbApp.ExecuteNonQuery("UPDATE operations SET [Note] = '" + SqlQuote(operationNote) + "' WHERE OperType = 19 AND Acct = " + operationAcct.ToString());
                }
            }

        }

        public void SetOrderSynchronized(Order order)
        {
        }

        public string ConnectionString { get; set; }

        /// <summary>
        /// Sets a 600 command timeout before running the query on MySQL. The whole result is loaded
        /// into a DataSet, and its first table is wrapped in a DataTableReader, so callers read the
        /// rows from memory rather than through an open database reader.
        /// </summary>
        protected DbDataReader ExecuteReader(string query)
        {
            if (WHPro.dbApp.DatabaseType == Telbebex.Data.Database.DatabaseTypes.MySQLServer)
            {
                Telbebex.Data.Database.CommandTimeOut = 600;
            }
            return new DataTableReader(WHPro.dbApp.ExecuteDataset(query).Tables[0]);
        }

        /// <summary>
        /// Finds the order's customer by email and makes that partner current, creating it when it
        /// is missing. A new partner gets the next code after the largest existing one, so a
        /// largest code of 41 gives 42, and gets 1 when that query returns an empty value. An
        /// existing partner is overwritten with the order's billing data.
        /// </summary>
        private void GetPartner(Order order)
        {
            TPartner p = new TPartner();
            object obj = WHPro.dbApp.ExecuteScalar("SELECT TOP 1 ID FROM partners WHERE eMail = '" + SqlQuote(order.CustomerEmail) + "'");
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer)
            {
                obj = WHPro.dbApp.ExecuteScalar("SELECT ID FROM partners WHERE eMail = '" + SqlQuote(order.CustomerEmail) + "' LIMIT 1");
            }
            int customerID = (obj == null) ? 0 : Convert.ToInt32(obj);
            if (WHPro.partners.Find(customerID) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.stFound)
            {
                // Max(Code)+1 is computed by the database, which treats the codes as numbers.
                p.Code = WHPro.dbApp.ExecuteScalar("SELECT Max(Code)+1 FROM partners").ToString();
                if (string.IsNullOrEmpty(p.Code))
                    p.Code = "1";
                p.Company = order.BillingCompany;
                // The VAT number fills both Bulstat and TaxNo.
                p.Bulstat = order.BillingVatNumber;
                p.Address = order.BillingAddress1;
                p.Phone = order.BillingPhone;
                p.Fax = order.BillingFax;
                p.email = order.CustomerEmail;
                p.TaxNo = order.BillingVatNumber;
                p.MOL = order.BillingFirstName + " " + order.BillingLastName;
                if (string.IsNullOrEmpty(p.Company))
                    p.Company = p.MOL;
                p.City = order.BillingCity;
                p.Search = p.Company;
                p.DisplayAddress = p.Address;
                p.DisplayCompany = p.Company;
                p.DisplayCity = p.City;
                p.DisplayPhone = p.Phone;
                p.DisplayMOL = p.MOL;
                p.GroupID = SummerCartPartnerGroup;
                p.PriceGroup = GoodPriceGroup.Discex;
                p.Discount = 0;
                p.BankAcct = " ";
                p.BankCode = " ";
                p.BankName = " ";
                p.BankVATAcct = " ";
                p.Type = PartnerType.Customer;
                p.Note1 = " ";
                p.Note2 = " ";
                p.IsVeryUsed = true;
                p.Disabled = false;
                p.CardNumber = " ";

                WHPro.partners.Partner = p;
                if (!WHPro.partners.Add())
                {
                    // The exception leaves the calling save or status update before any operation
                    // is created.
                    throw new InvalidOperationException("The partner " + p.Company + " could not be added");
                }
            }
            else {
                // For an existing partner, Bulstat, group and price group are left as they are,
                // and Note1 takes the customer instructions.
                p = WHPro.partners.Partner;
                p.Company = order.BillingCompany;
                p.Address = order.BillingAddress1;
                p.Phone = order.BillingPhone;
                p.Fax = order.BillingFax;
                p.email = order.CustomerEmail;
                p.TaxNo = order.BillingVatNumber;
                p.MOL = order.BillingFirstName + " " + order.BillingLastName;
                if (string.IsNullOrEmpty(p.Company))
                    p.Company = p.MOL;
                p.City = order.BillingCity;
                p.Note1 = order.CustomerInstructions;
                // ShipToBillingAddress equal to 1 selects the billing data for the Display fields;
                // any other value selects the shipping data.
                p.DisplayAddress = (order.ShipToBillingAddress == 1) ? order.BillingAddress1 : order.ShippingAddress1;
                p.DisplayCompany = (order.ShipToBillingAddress == 1) ? order.BillingCompany : order.ShippingCompany;
                p.DisplayCity = (order.ShipToBillingAddress == 1) ? order.BillingCity : order.ShippingCity;
                p.DisplayPhone = (order.ShipToBillingAddress == 1) ? order.BillingPhone : order.ShippingPhone;
                p.DisplayMOL = (order.ShipToBillingAddress == 1) ? (order.BillingFirstName + " " + order.BillingLastName) : (order.ShippingFirstName + " " + order.ShippingLastName);
                WHPro.partners.Partner = p;
                if (!WHPro.partners.Edit())
                {
                }
            }
        }

        /// <summary>
        /// True when an operation of type 19 has a note starting with the given id; the order
        /// branches use it to detect documents already stored.
        /// </summary>
        private bool OrderExist(string id)
        {
            DataSet data = WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 19 AND a.Note LIKE '" + SqlQuote(id) + "%'", "operations");
            return data.Tables[0].Rows.Count > 0;
        }

        /// <summary>
        /// The same check for operation type 2, used by the sale branches.
        /// </summary>
        private bool SaleExist(string id)
        {
            DataSet data = WHPro.dbApp.ExecuteDataset("SELECT a.Acct FROM operations a WHERE a.OperType = 2 AND a.Note LIKE '" + SqlQuote(id) + "%'", "operations");
            return data.Tables[0].Rows.Count > 0;
        }

        /// <summary>
        /// Resolves a shop product code to a good id by code, by first or second barcode, or by any
        /// Barcode3 that contains the value, and takes the first row returned. Returns 1 when
        /// nothing matches or the id is NULL. Because Barcode3 is matched as a substring, a short
        /// code can also match a longer barcode entry.
        /// </summary>
        private int GetGoodID(string parameter)
        {
            int goodID = 1;
            string value = SqlQuote(parameter);
            DataSet data = WHPro.dbApp.ExecuteDataset("SELECT goods.ID as ID FROM goods WHERE Code = '" + value + "' OR Barcode1 ='" + value + "' OR  Barcode2 ='" + value + "' OR Barcode3 LIKE '%" + value + "%' ", "goods");
            if (data.Tables[0].Rows.Count > 0)
            {
                if (data.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                goodID = Convert.ToInt32(data.Tables[0].Rows[0]["ID"]);
            }
            return goodID;
        }

        /// <summary>
        /// Looks up a partner id by code, returning 1 when no row matches or the id is NULL.
        /// </summary>
        private long GetPartnerID(string parameter)
        {
            int partnerID = 1;
            DataSet data = WHPro.dbApp.ExecuteDataset("SELECT ID FROM partners WHERE Code ='" + SqlQuote(parameter) + "'", "partners");
            if (data.Tables[0].Rows.Count > 0)
            {
                if (data.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                partnerID = Convert.ToInt32(data.Tables[0].Rows[0]["ID"]);
            }
            return partnerID;
        }

        /// <summary>
        /// Looks up an object id by code, returning 1 when no row matches or the id is NULL.
        /// </summary>
        private long GetObjectID(string parameter)
        {
            int objectID = 1;
            DataSet data = WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects WHERE Code ='" + SqlQuote(parameter) + "'", "objects");
            if (data.Tables[0].Rows.Count > 0)
            {
                if (data.Tables[0].Rows[0]["ID"].GetType() == typeof(DBNull)) return 1;
                objectID = Convert.ToInt32(data.Tables[0].Rows[0]["ID"]);
            }
            return objectID;
        }

        /// <summary>
        /// Returns the id of the partners group named SummerCart, creating the group when it is
        /// absent. A new group's code follows the highest existing code with its third character
        /// raised, so AAB becomes AAC, while a maximum reported as -1 gives the code AAA. Any
        /// exception during the lookup or the insert makes the result 1.
        /// </summary>
        private int GetSummerCartPartnerGroup()
        {
            string groupId = "1";
            string code = "";

            try
            {
                object obj = WHPro.dbApp.ExecuteScalar("SELECT ID FROM PartnersGroups WHERE Name = 'SummerCart'");

                if (obj == null)
                {
                    code = WHPro.dbApp.ExecuteScalar("SELECT MAX(Code) FROM PartnersGroups").ToString();
                    // The text -1 is the value this code treats as having no usable highest code,
                    // and it starts the codes at AAA.
                    if (code == "-1")
                    {
                        WHPro.dbApp.ExecuteNonQuery("INSERT INTO PartnersGroups(Code, Name) VALUES('AAA', 'SummerCart')");
                    }
                    else {
                        // Only the first three characters of the highest code are kept, and the
                        // third one is advanced by one character code.
                        code = new string(new char[] { code[0], code[1], (char)((byte)code[2] + 1) });
                        // The new code is passed as a command parameter bound to the ?
                        // placeholder.
                        WHPro.dbApp.ExecuteNonQuery("INSERT INTO PartnersGroups(Code, Name) VALUES(?, 'SummerCart')", code);
                    }

                    // The id is read back by name after the insert, and this read supplies the id
                    // that is returned.
                    groupId = WHPro.dbApp.ExecuteScalar("SELECT ID FROM PartnersGroups WHERE Name = 'SummerCart'").ToString();
                }
                else {
                    groupId = obj.ToString();
                }
            }
            catch (Exception)
            {
                groupId = "1";
            }

            return Convert.ToInt32(groupId);
        }

        /// <summary>
        /// Joins SELECT branches with UNION, starting a new query when mainString is empty. Adding
        /// A to an empty query gives A, and adding B then gives A UNION B. UNION also drops
        /// duplicate rows across the branches.
        /// </summary>
        private string AddQuery(String mainString, String stringToAdd)
        {
            if (string.IsNullOrEmpty(mainString))
            {
                mainString = stringToAdd;
            }
            else {
                mainString = mainString + " UNION " + stringToAdd;
            }
            return mainString;
        }

        /// <summary>
        /// Escapes text for use inside a quoted SQL literal by doubling single quotes, so it's
        /// becomes it''s. Null stays null, and string concatenation in the callers turns it into
        /// empty text.
        /// </summary>
        private string SqlQuote(string value)
        {
            if (value == null) return null;
            // MySQL treats a backslash in a literal as an escape character, so backslashes are
            // doubled before the quotes are doubled.
            if (WHPro.config.DatabaseType == TDBAccessType.MySQLServer) value = value.Replace("\\", "\\\\");
            return value.Replace("'", "''");
        }
    }
}

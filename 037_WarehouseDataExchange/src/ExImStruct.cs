/*
 * Converts warehouse records between the database and XML, CSV or DBF files, in both directions.
 * On export, FillStruct puts rows into a DataTable. Reflection then copies each column into the
 * same-named public field of a nested item class, each item's Fill looks up codes, names and child
 * rows, and Write serialises the result, with only fields in the ExportValue category becoming XML
 * elements. On import, Load reads the file into the shared WhObject.DataTableLoad (XML is first
 * parsed into the same item classes and then flattened back into rows), and ProcessDataTable turns
 * those rows into partners, objects, operations or recipe rows. A type name starting with one
 * underscore marks an item class and two underscores mark a list class; the XML walkers and the
 * flattener both depend on that naming rule. The static whpro reference is set by the constructor
 * and used by the nested lookups, so an ExImStruct must be constructed before any Fill or SetValue
 * runs.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using ImportExportMirotra.CSVHelper;
using JalreTia;
using JalreTia.Operations;

namespace WarehouseDataExchange
{
    partial class WhObject
    {
    internal partial class ExImStruct
    {
        /// <summary>
        /// Static so that the nested item classes can reach the database without a reference to the
        /// outer instance. Each ExImStruct constructor overwrites it with GlobalData.WHPro, so
        /// until the first instance exists it holds the language default, null.
        /// </summary>
        private static WarehousePro whpro;
        /// <summary>
        /// Selects which list field (Goods, Partners, Operations and so on) is filled, written or
        /// parsed. Its enum name is used as a field name through reflection and as the file name,
        /// so an MITables member that is processed here needs a public list field with exactly the
        /// same name.
        /// </summary>
        private MITables objectType;
        /// <summary>
        /// Chooses the XML, CSV or DBF branch in Write and Load; FillStruct also checks it, because
        /// only the XML branch re-queries operations and productions as document headers.
        /// </summary>
        private FileTypes filetype;
        /// <summary>
        /// Created by WriteToXML and shared with the recursive WriteObjToXML, so every nested call
        /// appends to the one open document instead of opening its own writer.
        /// </summary>
        private XmlWriter xmlWriter;
        /// <summary>
        /// Rows being exported. FillStruct stores the caller's table here and, for XML Operations
        /// and Productions, replaces it with a header-only query result. WriteToCSV and WriteToDBF
        /// save whatever table is held here directly, without going through the item classes.
        /// </summary>
        private DataTable DataTable;
        #region Sturctures

        #region Operations
        /// <summary>
        /// Contract for item classes. After reflection has copied the raw column values into the
        /// public fields, FillObjStruct and FillObjStructItem call Fill so the item can derive its
        /// lookup fields and child lists. Any class built by those mappers must implement this
        /// interface, otherwise the cast to IItem throws.
        /// </summary>
        private interface IItem
        {
            void Fill();
        }

        /// <summary>
        /// One goods record as exported and imported. Fields in the General category carry raw
        /// keys: they are filled from the query but skipped when XML is written. ExportValue fields
        /// become elements. VAT, Group and StoreQuantities are nested objects resolved in Fill from
        /// TaxGroup, GroupID and ID.
        /// </summary>
        public class _Good : IItem
        {
            /// <summary>
            /// Raw database key: FormatData fills it and Fill reads it to find store quantities,
            /// but its General category keeps it out of the XML.
            /// </summary>
            [Category("General")]
            public string ID;          
            [Category("ExportValue")]
            public string Code;
            [Category("ExportValue")]
            public string BarCode1;
            [Category("ExportValue")]
            public string BarCode2;
            [Category("ExportValue")]
            public string BarCode3;
            [Category("ExportValue")]
            public string Catalog1;
            [Category("ExportValue")]
            public string Catalog2;
            [Category("ExportValue")]
            public string Catalog3;
            [Category("ExportValue")]
            public string Name;
            [Category("ExportValue")]
            public string Name2;
            [Category("ExportValue")]
            public string Measure1;
            [Category("ExportValue")]
            public string Measure2;
            [Category("ExportValue")]
            public string Ratio;
            [Category("ExportValue")]
            public string PriceIn;
            [Category("ExportValue")]
            public string PriceOut1;
            [Category("ExportValue")]
            public string PriceOut2;
            [Category("ExportValue")]
            public string PriceOut3;
            [Category("ExportValue")]
            public string PriceOut4;
            [Category("ExportValue")]
            public string PriceOut5;
            [Category("ExportValue")]
            public string PriceOut6;
            [Category("ExportValue")]
            public string PriceOut7;
            [Category("ExportValue")]
            public string PriceOut8;
            [Category("ExportValue")]
            public string PriceOut9;
            [Category("ExportValue")]
            public string PriceOut10;
            [Category("ExportValue")]
            public string MinQtty;
            [Category("ExportValue")]
            public string NormalQtty;
            [Category("ExportValue")]
            public string Description;
            [Category("ExportValue")]
            public string Type;
            [Category("ExportValue")]
            public string IsRecipe;
            [Category("ExportValue")]
            public string IsVeryUsed;
            [Category("ExportValue")]
            public string Deleted;
            /// <summary>
            /// Its type name starts with an underscore, so WriteObjToXML writes it as a nested VAT
            /// element holding Code, Name and Value rather than as text; on XML import the same
            /// element is parsed back into this instance.
            /// </summary>
            [Category("ExportValue")]
            public _VAT VAT;
            [Category("ExportValue")]
            public _Group Group;
            /// <summary>
            /// The double-underscore type makes it a list element, StoreQuantities, holding one
            /// StoreQuantity child per store that holds the good.
            /// </summary>
            [Category("ExportValue")]
            public __StoreQuantities StoreQuantities;
            /// <summary>
            /// Raw group key, kept out of the XML by its General category. On XML import, the
            /// flattener writes the nested group values into columns named Group_Code and
            /// Group_Name instead.
            /// </summary>
            [Category("General")]
            public string GroupID;
            [Category("General")]
            public string TaxGroup;
                       
            /// <summary>
            /// The nested objects must exist before ParseNode or WriteObjToXML reaches them,
            /// because both read them through reflection and call GetType on the value. The table
            /// name given to _Group decides which groups table its SetValue queries.
            /// </summary>
            public _Good()
            {
                VAT = new _VAT();
                Group = new _Group("GoodsGroups");
                StoreQuantities = new __StoreQuantities();
            }

            /// <summary>
            /// Runs after FormatData has set TaxGroup, GroupID and ID from the row, in that order.
            /// An empty value makes Convert.ToInt32 throw inside SetValue; because Fill is called
            /// outside the per-column try, the exception reaches the caller's outer handler, and
            /// the nested values after the failing one stay unset.
            /// </summary>
            public void Fill()
            {
                VAT.SetValue(TaxGroup);
                Group.SetValue(GroupID);
                // Uses the good's own ID, so every store row for this good becomes one
                // StoreQuantity entry.
                StoreQuantities.SetValue(ID);
            }
        }

        /// <summary>
        /// One partner record. Only Group needs a lookup, which Fill resolves from GroupID against
        /// PartnersGroups; every other exported field is copied verbatim from the query row.
        /// </summary>
        public class _Partner : IItem
        {
            [Category("General")]
            public string ID;         
            [Category("ExportValue")]
            public string Code;
            [Category("ExportValue")]
            public string Company;
            [Category("ExportValue")]
            public string Company2;
            [Category("ExportValue")]
            public string MOL;
            [Category("ExportValue")]
            public string MOL2;
            [Category("ExportValue")]
            public string City;
            [Category("ExportValue")]
            public string City2;
            [Category("ExportValue")]
            public string Address;
            [Category("ExportValue")]
            public string Address2;
            [Category("ExportValue")]
            public string Phone;
            [Category("ExportValue")]
            public string Phone2;
            [Category("ExportValue")]
            public string Fax;
            [Category("ExportValue")]
            public string eMail;
            [Category("ExportValue")]
            public string TaxNo;
            [Category("ExportValue")]
            public string Bulstat;
            [Category("ExportValue")]
            public string BankName;
            [Category("ExportValue")]
            public string BankCode;
            [Category("ExportValue")]
            public string BankAcct;
            [Category("ExportValue")]
            public string BankVATName;
            [Category("ExportValue")]
            public string BankVATCode;
            [Category("ExportValue")]
            public string BankVATAcct;
            [Category("ExportValue")]
            public string PriceGroup;
            [Category("ExportValue")]
            public string Discount;
            [Category("ExportValue")]
            public string Type;
            [Category("ExportValue")]
            public string IsVeryUsed;
            [Category("ExportValue")]
            public string UserID;
            [Category("ExportValue")]
            public string UserRealTime;
            /// <summary>
            /// Deleted is General here, unlike in _Good, so it is filled from the row but never
            /// written to the partner XML.
            /// </summary>
            [Category("General")]
            public string Deleted;
            [Category("ExportValue")]
            public string CardNumber;
            [Category("ExportValue")]
            public string Note1;
            [Category("ExportValue")]
            public string Note2;
            [Category("ExportValue")]
            public string PaymentDays;
            [Category("ExportValue")]
            public _Group Group;
            [Category("General")]
            public string GroupID;

            public _Partner()
            {
                // PartnersGroups is the table that SetValue and GetValue use for this partner's
                // group.
                Group = new _Group("PartnersGroups");
            }
            public void Fill()
            {
                Group.SetValue(GroupID);
            }
        }

        /// <summary>
        /// One store/object record. Fill resolves its group against ObjectsGroups; GroupID and
        /// Deleted are General and therefore not exported.
        /// </summary>
        public class _Object : IItem
        {
            [Category("General")]
            public string ID;
            [Category("ExportValue")]
            public string Code;
            [Category("ExportValue")]
            public string Name;
            [Category("ExportValue")]
            public string Name2;
            [Category("ExportValue")]
            public string IsVeryUsed;
            [Category("General")]
            public string GroupID;
            [Category("General")]
            public string Deleted;
            [Category("ExportValue")]
            public string PriceGroup;
            [Category("ExportValue")]
            public _Group Group;

            public _Object()
            {
                Group = new _Group("ObjectsGroups");
            }
            public void Fill()
            {
                Group.SetValue(GroupID);
            }
        }

        /// <summary>
        /// One operation document header together with its line items. FillStruct supplies one
        /// DISTINCT header row per OperType and Acct, and Fill loads the matching lines into
        /// OperationItems.
        /// </summary>
        public class _Operation : IItem
        {
            [Category("General")]
            public string ID;
            [Category("ExportValue")]
            public string OperType;
            [Category("ExportValue")]
            public string OperTypeDescription;
            [Category("ExportValue")]
            public string Acct;
            [Category("General")]
            public string PartnerID;
            [Category("ExportValue")]
            public string Partner_Code;
            [Category("General")]
            public string ObjectID;
            [Category("ExportValue")]
            public string Object_Code;
            [Category("General")]
            public string OperatorID;
            [Category("ExportValue")]
            public string Operator_Code;
            [Category("ExportValue")]
            public string Operator_Name;
            [Category("ExportValue")]
            public string Date;
            [Category("ExportValue")]
            public string Note;
            [Category("General")]
            public string UserID;
            [Category("ExportValue")]
            public string User_Code;
            [Category("ExportValue")]
            public string User_Name;
            [Category("ExportValue")]
            public string UserRealTime;
            [Category("ExportValue")]
            public string VATIncluded;
            [Category("ExportValue")]
            public __OperationItems OperationItems;
            
            public _Operation()
            {
                OperationItems = new __OperationItems();
            }

            /// <summary>
            /// Trims padded text columns, replaces raw IDs with codes and names through one scalar
            /// query each, then loads this document's lines. The lookups concatenate the ID into
            /// the SQL, so an empty ID produces a malformed statement and the exception leaves
            /// Fill.
            /// </summary>
            public void Fill()
            {
                // The trimmed value is compared with "7" below and concatenated into the line
                // query, so any padding would break both.
                OperType = OperType.Trim();
                // The description column is picked by language: the two-letter, upper-cased prefix
                // of the configured or current culture name, e.g. "en-US" selects column "EN" of
                // the OperationType table.
                OperTypeDescription = GetDataByID(OperType, GlobalData.GetApplicationProperty("Culture", Thread.CurrentThread.CurrentCulture.Name).Substring(0, 2).ToUpper(), "OperationType");
                Date = Date.Trim();
                // For OperType "7" the partner code is read from Objects rather than Partners.
                // This matches the FillStruct query, which puts the store of the OperType 8 row
                // with the same Acct into PartnerID for those documents.
                Partner_Code = GetDataByID(PartnerID, "Code", OperType == "7"? "Objects": "Partners");
                Object_Code = GetDataByID(ObjectID, "Code", "Objects");
                Operator_Code = GetDataByID(OperatorID, "Code", "Users");
                Operator_Name = GetDataByID(OperatorID, "Name", "Users");
                // Taken from the configuration rather than the row, so every exported document
                // carries the same VATIncluded value.
                VATIncluded = whpro.config.VATPrice.ToString();
                User_Code = GetDataByID(UserID, "Code", "Users");
                User_Name = GetDataByID(UserID, "Name", "Users");
                UserRealTime = UserRealTime.Trim();
                Note = Note.Trim();

                // Selects every line of this document by OperType and Acct. Columns whose alias
                // contains an underscore, such as Good_Code, are skipped by FillObjStructItem and
                // filled instead by _OperationItem.Fill. VATIn and VATOut are multiplied by Qtty,
                // e.g. 0.5 with quantity 4 gives 2.
                string cmdText = "SELECT x.GoodID,Qtty,Sign,x.PriceIn,PriceOut,x.VATIn*Qtty AS VATIn,x.VATOut*Qtty AS VATOut,Discount,CurrencyID,CurrencyRate,Lot,LotID, a.Code AS Good_Code FROM Operations x INNER JOIN Goods a ON x.GoodID = a.ID  WHERE x.OperType = " + OperType + " AND x.Acct = " + Acct;
                DataTable dataTable = whpro.dbApp.ExecuteDataset(cmdText).Tables[0];

                // The list is filled in place and returned as the same object, so the cast only
                // restores its static type.
                OperationItems = (__OperationItems)this.FillObjStructItem(OperationItems, dataTable);
            }


            /// <summary>
            /// Reflection-based row mapper. It reads the element type from the list's indexer,
            /// builds one element per row with the parameterless constructor, copies each column to
            /// the field of the same name, calls Fill and appends the element. FormatData swallows
            /// its own failures, so a column without a matching field simply leaves that field
            /// null, and the row is still added.
            /// </summary>
            private object FillObjStructItem(object listObject, DataTable dataTable)
            {
                Type listObjectItemType;

                Type[] ConstructorTypes = { };

                // List<T> exposes its indexer as a property named "Item", so its type is the
                // element type T. This lookup relies on the list classes deriving from List<T>.
                listObjectItemType = listObject.GetType().GetProperty("Item").PropertyType;
                ConstructorInfo listObjectItemConstructor = listObjectItemType.GetConstructor(ConstructorTypes);
                object listObjectItem;

                foreach (DataRow dataRow in dataTable.Rows)
                {
                    // Pumps the Windows Forms message loop so the UI keeps responding during long
                    // runs; it also means UI event handlers can run between rows.
                    Application.DoEvents();
                    listObjectItem = listObjectItemConstructor.Invoke(null);

                    for (int dcNum = 0; dcNum < dataTable.Columns.Count; dcNum++)
                    {
                        Application.DoEvents();
                        try
                        {
                            // Aliases containing an underscore hold joined values (codes and
                            // names) that the item computes itself in Fill, so they are not copied
                            // here.
                            if (!dataTable.Columns[dcNum].ColumnName.Contains("_"))
                            {
                                FormatData(dataTable.Columns[dcNum], listObjectItem, dataRow);
                            }
                        }
                        catch (Exception exp)
                        {
                            JalreTia.Managers.Logger.RegisterMessage(this, exp.Message);
                        }
                    }

                    ((IItem)listObjectItem).Fill();
                    ((System.Collections.IList)listObject).Add(listObjectItem);
                }

                return listObject;
            }
        }

        /// <summary>
        /// Typed list, so reflection can find its element type, and WriteObjToXML names its element
        /// "OperationItems" after trimming the leading underscores.
        /// </summary>
        public class __OperationItems : List<_OperationItem>
        {
        }
        /// <summary>
        /// One line of an operation. Only Good_Code is derived; the remaining fields are copied
        /// from the line query.
        /// </summary>
        public class _OperationItem : IItem
        {
            [Category("General")]
            public string GoodID;
            [Category("ExportValue")]
            public string Good_Code;
            [Category("ExportValue")]
            public string Qtty;
            [Category("General")]
            public string Sign;
            [Category("ExportValue")]
            public string PriceIn;
            [Category("ExportValue")]
            public string PriceOut;
            [Category("ExportValue")]
            public string VATIn;
            [Category("ExportValue")]
            public string VATOut;
            [Category("ExportValue")]
            public string Discount;
            [Category("General")]
            public string CurrencyID;
            [Category("General")]
            public string CurrencyRate;
            [Category("General")]
            public string Lot;
            [Category("General")]
            public string LotID;

            /// <summary>
            /// Looks up the goods code for this line with a parameterized query. Convert.ToInt32
            /// throws on an empty GoodID, and that exception is not caught inside
            /// FillObjStructItem.
            /// </summary>
            public void Fill()
            {
                Good_Code = whpro.dbApp.ExecuteScalar("SELECT Code FROM Goods WHERE ID = ?", Convert.ToInt32(GoodID)).ToString();
            }
        }


        /// <summary>
        /// Invoice/document header. Fill turns the PaymentType ID into its name from PaymentTypes;
        /// DocumentType is General and is not exported.
        /// </summary>
        public class _Invoice : IItem
        {
            [Category("General")]
            public string ID;
            [Category("ExportValue")]
            public string Acct;
            [Category("ExportValue")]
            public string InvoiceNumber;
            [Category("ExportValue")]
            public string OperType;
            [Category("ExportValue")]
            public string InvoiceDate;
            [Category("General")]
            public string DocumentType;
            [Category("ExportValue")]
            public string ExternalInvoiceDate;
            [Category("ExportValue")]
            public string ExternalInvoiceNumber;
            [Category("ExportValue")]
            public string PaymentType;
            [Category("ExportValue")]
            public string PaymentDescription;
            [Category("ExportValue")]
            public string Recipient;
            [Category("ExportValue")]
            public string EGN;
            [Category("ExportValue")]
            public string Provider;
            [Category("ExportValue")]
            public string TaxDate;
            [Category("ExportValue")]
            public string Reason;
            [Category("ExportValue")]
            public string Description;
            [Category("ExportValue")]
            public string Place;

            public _Invoice()
            {
            }

            public void Fill()
            {
                PaymentDescription = GetDataByID(PaymentType, "Name", "PaymentTypes");
            }
        }


        /// <summary>
        /// Payment record. Fill copies Qtty into Sum, so the amount is exported under the Sum
        /// element, while Qtty itself, being General, is not.
        /// </summary>
        public class _Payment : IItem
        {
            [Category("General")]
            public string ID;
            [Category("ExportValue")]
            public string Acct;
            [Category("ExportValue")]
            public string OperType;
            [Category("General")]
            public string PartnerID;
            [Category("General")]
            public string Qtty;
            [Category("General")]
            public string Mode;
            [Category("General")]
            public string Sign;
            [Category("ExportValue")]
            public string Date;
            [Category("General")]
            public string UserID;
            [Category("General")]
            public string ObjectID;
            [Category("ExportValue")]
            public string UserRealTime;
            [Category("ExportValue")]
            public string Type;
            [Category("ExportValue")]
            public string Description;
            [Category("ExportValue")]
            public string TransactionNumber;
            [Category("ExportValue")]
            public string EndDate;
            [Category("ExportValue")]
            public string Sum;

            public _Payment()
            {
            }

            public void Fill()
            {
                Description = GetDataByID(Type, "Name", "PaymentTypes");
                Sum = Qtty;
            }
        }
        
        /// <summary>
        /// A group reference written as a nested element with Code and Name. ID has no Category
        /// attribute and GroupTableName is private, so neither is written.
        /// </summary>
        public class _Group
        {
            [Category("ExportValue")]
            public string Code;
            [Category("ExportValue")]
            public string Name;
            public int ID;
            private string GroupTableName;

            public _Group(string groupTableName)
            {
                GroupTableName = groupTableName;
            }

            /// <summary>
            /// Stored group IDs may be negative (the export queries join on ABS(x.GroupID)), so the
            /// absolute value is used, e.g. "-3" selects group 3. Name and Code are fetched with
            /// two separate scalar queries on the same ID.
            /// </summary>
            public void SetValue(string value)
            {
                ID = Math.Abs(Convert.ToInt32(value));
                Name = whpro.dbApp.ExecuteScalar(@"SELECT Name FROM " + GroupTableName + @" WHERE ID = " + ID).ToString();
                Code = whpro.dbApp.ExecuteScalar(@"SELECT Code FROM " + GroupTableName + @" WHERE ID = " + ID).ToString();
            }

            /// <summary>
            /// Reverse lookup for imports. A known non-zero ID wins; an element with neither Name
            /// nor Code yields -1; otherwise the ID is found by Name, with single quotes doubled
            /// for SQL, e.g. a'b becomes a''b. Code on its own does not take part in the lookup.
            /// </summary>
            public int GetValue()
            {
                if (ID != 0)
                    return ID;
                else if (string.IsNullOrEmpty(Name) && string.IsNullOrEmpty(Code))
                {
                    return -1;
                }
                else
                    return ((int)whpro.dbApp.ExecuteScalar(@"SELECT ID FROM " + GroupTableName + @" WHERE Name = '" + (Name ?? string.Empty).Replace("'", "''") + "'"));
            }
        }

        /// <summary>
        /// Per-store quantities for one good; SetValue fills the list from the Store table.
        /// </summary>
        public class __StoreQuantities : List<_StoreQuantity>
        {
            public void SetValue(string ID)
            {
                // DISTINCT lists each store once, even if the good has several Store rows there;
                // the good ID is concatenated into the SQL.
                DataSet dataSet = whpro.dbApp.ExecuteDataset(@"SELECT DISTINCT Store.ObjectID FROM Store WHERE Store.GoodID = " + ID);
                if (dataSet.Tables[0].Rows.Count > 0)
                {
                    _StoreQuantity storeQuantity;
                    foreach (DataRow row in dataSet.Tables[0].Rows)
                    {
                        storeQuantity = new _StoreQuantity();
                        // One further query per store fetches its code and quantity, so a good
                        // held in n stores costs n + 1 queries.
                        storeQuantity.SetValue(row["ObjectID"].ToString(), ID);
                        Add(storeQuantity);
                    }
                }
            }
        }

        /// <summary>
        /// One store's quantity for a good, filled by SetValue rather than by reflection.
        /// </summary>
        public class _StoreQuantity : IItem
        {
            [Category("ExportValue")]
            public string StoreCode;
            [Category("ExportValue")]
            public string ItemQuantity;

            /// <summary>
            /// Reads the first Store row for the good and store, joined to Objects for the store
            /// code. The quantity gets three decimals in the current culture, e.g. 12.5 becomes
            /// "12.500". With no match both fields stay null; the XML writer's ToString on them
            /// then throws, the error is logged, and that element is left out.
            /// </summary>
            public void SetValue(string StoreID, string GoodID)
            {
                DataSet storeRows = whpro.dbApp.ExecuteDataset("SELECT TOP 1 Objects.Code, Store.Qtty FROM Objects, Store WHERE Objects.ID = Store.ObjectID AND Store.GoodID = " + GoodID + " AND ObjectID = " + StoreID);
                if (storeRows.Tables[0].Rows.Count > 0)
                {
                    StoreCode = storeRows.Tables[0].Rows[0]["Code"].ToString();
                    ItemQuantity = Convert.ToDecimal(storeRows.Tables[0].Rows[0]["Qtty"]).ToString("0.000");
                }
            }

            public void Fill()
            {
            }
        }

        /// <summary>
        /// VAT group written as a nested element with Code, Name and Value; ID has no Category
        /// attribute and is not exported.
        /// </summary>
        public class _VAT
        {
            [Category("ExportValue")]
            public string Code;
            [Category("ExportValue")]
            public string Name;
            [Category("ExportValue")]
            public string Value;
            public int ID;

            /// <summary>
            /// Resolves the group through whpro.vatgroups, which after a successful Find exposes
            /// the match as VATGroup. When nothing is found the method returns early, leaving Code,
            /// Name and Value null. Value gets two decimals in the current culture, e.g. 20 becomes
            /// "20.00".
            /// </summary>
            public void SetValue(string value)
            {
                ID = Math.Abs(Convert.ToInt32(value));
                if (whpro.vatgroups.Find(ID) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                    return;

                Code = whpro.vatgroups.VATGroup.Code;
                Name = whpro.vatgroups.VATGroup.Name;
                Value = whpro.vatgroups.VATGroup.VATValue.ToString("0.00");
            }

            /// <summary>
            /// Reverse lookup: a stored non-zero ID wins. With neither Name nor Value it falls back
            /// to group 1. Otherwise it looks the group up by Name through vatgroups and, failing
            /// that, by the numeric VATValue in the database.
            /// </summary>
            public int GetValue()
            {
                if (ID != 0)
                    return ID;
                else if (string.IsNullOrEmpty(Name) && string.IsNullOrEmpty(Value))
                {
                    return 1;
                }
                else if (whpro.vatgroups.Find(Name) == Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                    return whpro.vatgroups.VATGroup.ID;
                else
                    return ((int)whpro.dbApp.ExecuteScalar(@"SELECT ID FROM VATGroups WHERE VATValue = " + Value));
            }
        }


        /// <summary>
        /// Production (recipe) document: one header with product and raw-material line lists. Fill
        /// populates Products and Materials (General) from the database, while LoadXML reads and
        /// rewrites ProductionProductItems and ProductionRawMaterialItems (ExportValue).
        /// </summary>
        public class _Production : IItem
        {
            [Category("General")]
            public string ID;
            [Category("ExportValue")]
            public string OperType;
            [Category("ExportValue")]
            public string OperTypeDescription;
            [Category("ExportValue")]
            public string Acct;
            [Category("General")]
            public string PartnerID;
            /// <summary>
            /// Partner_Code is General here, unlike in _Operation, so it is filled but not written
            /// out.
            /// </summary>
            [Category("General")]
            public string Partner_Code;
            [Category("General")]
            public string ObjectID;
            [Category("ExportValue")]
            public string Object_Code;
            [Category("General")]
            public string OperatorID;
            [Category("ExportValue")]
            public string Operator_Code;
            [Category("ExportValue")]
            public string Operator_Name;
            [Category("ExportValue")]
            public string Date;
            [Category("ExportValue")]
            public string Note;
            [Category("General")]
            public string SrcDocID;
            [Category("General")]
            public string UserID;
            [Category("ExportValue")]
            public string User_Code;
            [Category("ExportValue")]
            public string User_Name;
            [Category("ExportValue")]
            public string UserRealTime;
            [Category("ExportValue")]
            public string VATIncluded;
            [Category("ExportValue")]
            public __ProductionProductItems ProductionProductItems;
            [Category("General")]
            public __ProductionProductItems Products;
            [Category("ExportValue")]
            public __ProductionRawMaterialItems ProductionRawMaterialItems;
            [Category("General")]
            public __ProductionRawMaterialItems Materials;

            /// <summary>
            /// All four lists are created up front because the reflection-based readers and writers
            /// call GetType on each list value.
            /// </summary>
            public _Production()
            {
                ProductionProductItems = new __ProductionProductItems();
                Products = new __ProductionProductItems();
                ProductionRawMaterialItems = new __ProductionRawMaterialItems();
                Materials = new __ProductionRawMaterialItems();
            }
            /// <summary>
            /// Applies the same header enrichment as _Operation.Fill, then runs two line queries
            /// for the same Acct: one for the document's own OperType (products) and one for the
            /// paired raw-material OperType. Unlike _Operation.Fill, Partner_Code is always read
            /// from Partners.
            /// </summary>
            public void Fill()
            {
                OperType = OperType.Trim();
                OperTypeDescription = GetDataByID(OperType, GlobalData.GetApplicationProperty("Culture", Thread.CurrentThread.CurrentCulture.Name).Substring(0, 2).ToUpper(), "OperationType");
                Date = Date.Trim();
                Partner_Code = GetDataByID(PartnerID, "Code", "Partners");
                Object_Code = GetDataByID(ObjectID, "Code", "Objects");
                Operator_Code = GetDataByID(OperatorID, "Code", "Users");
                Operator_Name = GetDataByID(OperatorID, "Name", "Users");
                VATIncluded = whpro.config.VATPrice.ToString();
                User_Code = GetDataByID(UserID, "Code", "Users");
                User_Name = GetDataByID(UserID, "Name", "Users");
                UserRealTime = UserRealTime.Trim();
                Note = Note.Trim();

                // Aliases PriceIn AS Price and VATIn*Qtty AS VAT so the columns match the Price
                // and VAT fields of the product and material items. Columns without a matching
                // field, such as PriceOut, are dropped silently by FormatData.
                string cmdText = "SELECT x.GoodID,Qtty,Sign,x.PriceIn AS Price,PriceOut,x.VATIn*Qtty AS VAT,x.VATOut*Qtty AS VATOut,Discount,CurrencyID,CurrencyRate,Lot,LotID, a.Code AS Good_Code FROM Operations x INNER JOIN Goods a ON x.GoodID = a.ID  WHERE x.OperType = " + OperType + " AND x.Acct = " + Acct;
                DataTable dataTable = whpro.dbApp.ExecuteDataset(cmdText).Tables[0];

                Products = (__ProductionProductItems)this.FillObjStructItem(Products, dataTable);

                // The switch pairs 5 with 6, 21 with 20, 23 with 22 and 24 with 25. Any other
                // OperType keeps this "0", so the material query then asks for OperType 0.
                string MaterialOperType = "0";

                switch (OperType)
                {
                    case "5":
                        MaterialOperType = "6";
                        break;
                    case "21":
                        MaterialOperType = "20";
                        break;
                    case "23":
                        MaterialOperType = "22";
                        break;
                    case "24":
                        MaterialOperType = "25";
                        break;
                    default:
                        break;
                }

                cmdText = "SELECT x.GoodID,Qtty,Sign,x.PriceIn AS Price ,PriceOut,x.VATIn*Qtty AS VAT,x.VATOut*Qtty AS VATOut,Discount,CurrencyID,CurrencyRate,Lot,LotID, a.Code AS Good_Code FROM Operations x INNER JOIN Goods a ON x.GoodID = a.ID  WHERE x.OperType = " + MaterialOperType + " AND x.Acct = " + Acct;
                dataTable = whpro.dbApp.ExecuteDataset(cmdText).Tables[0];
                Materials = (__ProductionRawMaterialItems)this.FillObjStructItem(Materials, dataTable);
            }

            /// <summary>
            /// Same mapper as _Operation.FillObjStructItem, except that columns containing an
            /// underscore are copied too, so Good_Code comes straight from the query rather than
            /// from a lookup in Fill.
            /// </summary>
            private object FillObjStructItem(object listObject, DataTable dataTable)
            {
                Type listObjectItemType;

                Type[] ConstructorTypes = { };

                listObjectItemType = listObject.GetType().GetProperty("Item").PropertyType;
                ConstructorInfo listObjectItemConstructor = listObjectItemType.GetConstructor(ConstructorTypes);
                object listObjectItem;

                foreach (DataRow dataRow in dataTable.Rows)
                {
                    Application.DoEvents();
                    listObjectItem = listObjectItemConstructor.Invoke(null);

                    for (int dcNum = 0; dcNum < dataTable.Columns.Count; dcNum++)
                    {
                        Application.DoEvents();
                        try
                        {
                            FormatData(dataTable.Columns[dcNum], listObjectItem, dataRow);
                        }
                        catch (Exception exp)
                        {
                            JalreTia.Managers.Logger.RegisterMessage(this, exp.Message);
                        }
                    }

                    ((IItem)listObjectItem).Fill();
                    ((System.Collections.IList)listObject).Add(listObjectItem);
                }

                return listObject;
            }
        }

        /// <summary>
        /// Typed list of product lines; its element type is found through the Item indexer, and it
        /// is written as a ProductionProductItems element.
        /// </summary>
        public class __ProductionProductItems : List<_ProductionProductItem>
        {
        }

        public class _ProductionProductItem : IItem
        {
            [Category("ExportValue")]
            public string Good_Code;
            [Category("ExportValue")]
            public string Qtty;
            [Category("ExportValue")]
            public string Price;
            [Category("ExportValue")]
            public string VAT;
            [Category("General")]
            public string OperType;

            public void Fill()
            {

            }

            /// <summary>
            /// Each product line starts with the numeric value of MIOperation.Product2 as text, so
            /// a flattened import row gets that OperType unless LoadXML overrides it for OperType
            /// "21" documents.
            /// </summary>
            public _ProductionProductItem()
            {
                OperType = MIOperation.Product2.GetHashCode().ToString();
            }
        }

        /// <summary>
        /// Typed list of raw-material lines, written as a ProductionRawMaterialItems element.
        /// </summary>
        public class __ProductionRawMaterialItems : List<_ProductionRawMaterialItem>
        {
        }

        public class _ProductionRawMaterialItem : IItem
        {
            [Category("ExportValue")]
            public string Good_Code;
            [Category("ExportValue")]
            public string Qtty;
            [Category("General")]
            public string Price;
            [Category("General")]
            public string VAT;
            [Category("General")]
            public string OperType;

            public void Fill()
            {
            }

            /// <summary>
            /// Each raw-material line starts with the numeric value of MIOperation.RawMaterial2 as
            /// text; LoadXML replaces it with "20" for OperType "21" documents.
            /// </summary>
            public _ProductionRawMaterialItem()
            {
                OperType = MIOperation.RawMaterial2.GetHashCode().ToString();
            }
        }
        #endregion

        

        #endregion

        #region Test
        public class Good1
        {
            public string name1;
            public string value1;

            public Good1()
            {
                name1 = "a";
                value1 = "b";
            }
        }
        #endregion

        /// <summary>
        /// Top-level list types. The public fields below must have the same names as the MITables
        /// members, because FillObjStruct, WriteToXML and FillDataTable find them through
        /// objectType.ToString().
        /// </summary>
        public class __Goods : List<_Good>
        { }
        public class __Partners : List<_Partner>
        { }
        
        public class __Objects : List<_Object>
        { }

        public class __Operations : List<_Operation>
        { }

        public class __Invoices : List<_Invoice>
        { }
        
        public class __Payments : List<_Payment>
        { }

        public class __Productions : List<_Production>
        { }

        #region Program Fields

        /// <summary>
        /// Public because reflection uses GetField with default binding, which finds only public
        /// fields. They stay null until FillObjStruct or LoadXML assigns them.
        /// </summary>
        public __Goods Goods;
        public __Partners Partners;
        public __Objects Objects;
        public __Operations Operations;
        public __Invoices Invoices;
        public __Payments Payments;
        public __Productions Productions;
        #endregion

        #region Constructor

        /// <summary>
        /// Stores the format and the table, and refreshes the shared static whpro from GlobalData
        /// for all nested lookups.
        /// </summary>
        public ExImStruct(FileTypes FileTypes, MITables ObjectType)
        {
            filetype = FileTypes;
            objectType = ObjectType;
            whpro = GlobalData.WHPro;
        }

        #endregion

        #region Export
       
        /// <summary>
        /// Export entry point. It keeps the caller's table, but for XML Operations and Productions
        /// replaces it with a DISTINCT header query, so each document becomes one item whose lines
        /// Fill fetches. The date range and document list come from WhObject's static fields, set
        /// earlier by Initialize and CreateDataTable. Reflection then maps the rows into the list
        /// field named after objectType.
        /// </summary>
        public void FillStruct(DataTable dataTable)
        {
            DataTable = dataTable;
            
            if (filetype == FileTypes.XML && objectType == MITables.Operations)
            {
                // The UNION's second half handles OperType 7 separately, taking PartnerID and
                // Partner_Code from the store on the OperType 8 row with the same Acct, which is
                // why the first half excludes 7. There are four date placeholders, so the range is
                // passed twice.
                string cmdText = "SELECT DISTINCT x.OperType,x.Acct,PartnerID,ObjectID,OperatorID,Date,Note,x.UserID,Date AS UserRealTime, a.Code AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name FROM ((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) WHERE x.OperType IN (" + WhObject.docList + ") AND x.OperType <> 7 AND x.Date BETWEEN ? AND ? UNION SELECT DISTINCT x.OperType,x.Acct,(SELECT TOP 1 ObjectID FROM Operations WHERE Operations.Acct = x.Acct AND OperType = 8) AS PartnerID,ObjectID,OperatorID,Date,Note,x.UserID,Date AS UserRealTime, (SELECT TOP 1 Code FROM Objects, Operations WHERE Operations.Acct = x.Acct AND OperType = 8 AND ObjectID = Objects.ID) AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name FROM ((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) WHERE x.OperType = 7 AND x.Date BETWEEN ? AND ?";
                DataTable = whpro.dbApp.ExecuteDataset(cmdText, WhObject.startDate, WhObject.endDate, WhObject.startDate, WhObject.endDate).Tables[0];
            }

            // The production header query filters on docList only; raw-material lines are fetched
            // later by the paired OperType in _Production.Fill.
            if (filetype == FileTypes.XML && objectType == MITables.Productions)
            {
                string cmdText = @"SELECT DISTINCT x.OperType,x.Acct,PartnerID,ObjectID,OperatorID,Date,Note,SrcDocID,x.UserID,Date AS UserRealTime, a.Code AS Partner_Code, b.Code AS Object_Code, c.Code AS Operator_Code, c.Name AS Operator_Name, d.Code AS User_Code, d.Name AS User_Name FROM ((((Operations x INNER JOIN Partners a ON x.PartnerID = a.ID) INNER JOIN Objects b ON x.ObjectID = b.ID) INNER JOIN Users c ON x.OperatorID = c.ID) INNER JOIN Users d ON x.UserID = d.ID) WHERE x.OperType IN (" + WhObject.docList + @") AND x.Date BETWEEN ? AND ?";
                DataTable =whpro.dbApp.ExecuteDataset(cmdText, WhObject.startDate, WhObject.endDate).Tables[0];            
            }


            // The enum name selects both the list field to fill and, through that field's element
            // type, the item class to construct.
            FillObjStruct(objectType.ToString());
        }

        /// <summary>
        /// Makes sure the ID columns that the import code reads or writes exist as int columns.
        /// Exports remove them from CSV and DBF files, and a row indexer on a missing column would
        /// throw during processing.
        /// </summary>
        public void BuildDatatable()
        {
            if (!WhObject.DataTableLoad.Columns.Contains("GroupID")) WhObject.DataTableLoad.Columns.Add("GroupID", typeof(int));
            if (!WhObject.DataTableLoad.Columns.Contains("TaxGroup")) WhObject.DataTableLoad.Columns.Add("TaxGroup", typeof(int));
            if (!WhObject.DataTableLoad.Columns.Contains("GoodID")) WhObject.DataTableLoad.Columns.Add("GoodID", typeof(int));
            if (!WhObject.DataTableLoad.Columns.Contains("PartnerID")) WhObject.DataTableLoad.Columns.Add("PartnerID", typeof(int));
            if (!WhObject.DataTableLoad.Columns.Contains("ObjectID")) WhObject.DataTableLoad.Columns.Add("ObjectID", typeof(int));
            if (!WhObject.DataTableLoad.Columns.Contains("OperatorID")) WhObject.DataTableLoad.Columns.Add("OperatorID", typeof(int));
            if (!WhObject.DataTableLoad.Columns.Contains("UserID")) WhObject.DataTableLoad.Columns.Add("UserID", typeof(int));
            if (!WhObject.DataTableLoad.Columns.Contains("CurrencyID")) WhObject.DataTableLoad.Columns.Add("CurrencyID", typeof(int));
        }

        /// <summary>
        /// Builds the top-level list named after objectType. It finds the field of that name,
        /// constructs an empty list of its type, builds one element per row, copies every column
        /// without an underscore into the same-named field, runs Fill and appends the element, and
        /// finally stores the list in the field. A failure outside a single column, including one
        /// in Fill, is logged and ends the loop before the field is assigned.
        /// </summary>
        private void FillObjStruct(object listObject)
        {
            Type type;
            // The caller passes objectType.ToString(), so the parameter first supplies the field
            // name and is then reused to hold the new list.
            string strFieldName = listObject.ToString();
            ConstructorInfo objConstructor;
            Type[] ConstructorTypes = { };

            try
            {
                // GetField returns null for a name with no public field, and the resulting
                // exception is caught and logged by the outer handler.
                type = this.GetType().GetField(strFieldName).FieldType;
                objConstructor = type.GetConstructor(ConstructorTypes);
                listObject = objConstructor.Invoke(null);

                // The element type comes from the list's Item indexer, as in FillObjStructItem.
                type = listObject.GetType().GetProperty("Item").PropertyType;
                objConstructor = type.GetConstructor(ConstructorTypes);

                foreach (DataRow dataRow in this.DataTable.Rows)
                {
                    Application.DoEvents();
                    object objChildItem = objConstructor.Invoke(null);
                    
                    foreach (DataColumn dataColumn in this.DataTable.Columns)
                    {
                        Application.DoEvents();
                        try
                        {
                            if (!dataColumn.ColumnName.Contains("_"))
                            {
                                FormatData(dataColumn, objChildItem, dataRow);
                            }
                        }
                        catch (Exception exp)
                        {
                            JalreTia.Managers.Logger.RegisterMessage(this, exp.Message);
                        }
                    }

                    ((IItem)objChildItem).Fill();
                    ((System.Collections.IList)listObject).Add(objChildItem);
                }

                // The list reaches the field only after every row has been processed.
                this.GetType().GetField(strFieldName).SetValue(this, listObject);
            }
            catch (Exception exp)
            {
                JalreTia.Managers.Logger.RegisterMessage(this, exp);
            }
        }


        /// <summary>
        /// Writes one cell into the same-named public field as text. Doubles get six decimals in
        /// the current culture (2.5 becomes "2.500000"), DateTime values use "yyyy-MM-dd HH:mm:ss",
        /// and everything else is trimmed ToString. A missing field, or a DBNull that fails the
        /// cast, is swallowed and the field stays null.
        /// </summary>
        static private void FormatData(DataColumn column, Object obj, DataRow row)
        {
            try
            {
                if (column.DataType == typeof(double))
                    obj.GetType().GetField(column.ColumnName).SetValue(obj, ((double)row[column.ColumnName]).ToString("0.000000"));
                else if (column.DataType == typeof(DateTime))
                    obj.GetType().GetField(column.ColumnName).SetValue(obj, ((DateTime)row[column.ColumnName]).ToString("yyyy-MM-dd HH:mm:ss"));
                else
                    obj.GetType().GetField(column.ColumnName).SetValue(obj, row[column.ColumnName].ToString().Trim());
            }
            catch
            {

            }
        }

        /// <summary>
        /// Shared single-value lookup used by the Fill methods. Field, Table and ID are
        /// concatenated into the statement, so callers pass a column name (for example "Code", or a
        /// culture column such as "EN") and a numeric ID.
        /// </summary>
        static private string GetDataByID(string ID, string Field, string Table)
        {
            return whpro.dbApp.ExecuteScalar(@"SELECT " + Field + " FROM " + Table + " WHERE ID = " + ID).ToString();
        }
        

        /// <summary>
        /// Dispatches on the file type; any other value throws ArgumentOutOfRangeException.
        /// </summary>
        public void Write()
        {
            switch (filetype)
            {
                case FileTypes.XML:
                    WriteToXML();
                    break;
                case FileTypes.CSV:
                    WriteToCSV();
                    break;
                case FileTypes.DBF:
                    WriteToDBF();
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Writes the list named after objectType to &lt;FolderToWrite&gt;/&lt;objectType&gt;.xml,
        /// as UTF-8 with tab indentation. GetMember returns a MemberInfo array, and GetValue(0)
        /// takes its first element, the FieldInfo, which WriteObjToXML resolves against this
        /// instance.
        /// </summary>
        public void WriteToXML()
        {
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Encoding = System.Text.Encoding.UTF8;
            settings.Indent = true;
            settings.IndentChars = "\t";

            string xmlFileName = Path.Combine(WhObject.FolderToWrite,  objectType + ".xml");
            xmlWriter = XmlWriter.Create(xmlFileName, settings);

            WriteObjToXML(GetType().GetMember(objectType.ToString()).GetValue(0), this);

            // Flush and Close complete the file; the XML content exists only after they run.
            xmlWriter.Flush();
            xmlWriter.Close();
        }


        /// <summary>
        /// Names the DataTable after objectType before handing it to DBFParser.Save together with
        /// the output folder.
        /// </summary>
        public void WriteToDBF()
        {
            string dbfFileName = Path.Combine(WhObject.FolderToWrite, "");
            this.DataTable.TableName = this.objectType.ToString();

            DBFParser.Save(this.DataTable, dbfFileName);

        }

        /// <summary>
        /// Writes the held DataTable as-is to &lt;objectType&gt;.csv. This is the same instance
        /// that WhObject prunes after FillStruct, so the item structure is not used for CSV.
        /// </summary>
        public void WriteToCSV()
        {
            string csvFileName = Path.Combine(WhObject.FolderToWrite, objectType + ".csv");
            using (CsvWriter csvWriter = new CsvWriter())
            {
                csvWriter.WriteCsv(DataTable, csvFileName);
            }
        }

        /// <summary>
        /// Recursive XML writer. baseObject is either a FieldInfo (when walking fields) or an item
        /// (when walking a list). For underscore types it opens an element named after the type
        /// with its underscores trimmed, turns a FieldInfo into its value on parentObject, and
        /// recurses into list items or public fields. Plain fields produce an element only when
        /// their Category is ExportValue. Example: __Goods gives &lt;Goods&gt;, each _Good gives
        /// &lt;Good&gt;, with &lt;VAT&gt; and &lt;StoreQuantities&gt;&lt;StoreQuantity&gt; nested
        /// inside.
        /// </summary>
        private void WriteObjToXML(object baseObject, object parentObject)
        {
            Type objType;

            try
            {
                // The cast fails for list items, which are objects rather than FieldInfo, so the
                // catch falls back to the runtime type.
                objType = ((FieldInfo)baseObject).FieldType;
            }
            catch (Exception)
            {
                objType = baseObject.GetType();
            }

            if (IsMyType(objType))
            {
                try
                {
                    if (IsMyTypeList(objType))
                    {
                        // Trim('_') strips the underscore prefix, e.g. "__StoreQuantities" becomes
                        // "StoreQuantities".
                        this.xmlWriter.WriteStartElement(objType.Name.Trim('_'));

                        try
                        {
                            // The same cast trick: for a FieldInfo this swaps in the field's value
                            // on the parent; for a list item it throws and the item itself is
                            // kept.
                            baseObject = parentObject.GetType().GetField(((FieldInfo)baseObject).Name).GetValue(parentObject);
                        }
                        catch (Exception)
                        { }

                        foreach (object item in (System.Collections.IList)baseObject)
                        {
                            object childItem = item;
                            Application.DoEvents();
                            // Each list item is passed as an object, so the recursive call takes
                            // the runtime-type path above.
                            this.WriteObjToXML(childItem, baseObject);
                        }

                        this.xmlWriter.WriteEndElement();
                    }
                    else
                    {
                        // Single nested object, e.g. _VAT inside _Good, written as its own
                        // element.
                        this.xmlWriter.WriteStartElement(objType.Name.Trim('_'));

                        try
                        {
                            baseObject = parentObject.GetType().GetField(((FieldInfo)baseObject).Name).GetValue(parentObject);
                        }
                        catch (Exception)
                        { }

                        // GetFields returns public fields only, so private members such as
                        // GroupTableName are never visited.
                        foreach (FieldInfo field in objType.GetFields())
                        {
                            object childItem = field;
                            Application.DoEvents();
                            this.WriteObjToXML(childItem, baseObject);
                        }

                        this.xmlWriter.WriteEndElement();
                    }
                }
                catch (Exception exp)
                {
                    JalreTia.Managers.Logger.RegisterMessage(this, exp);
                }
            }
            else
            {
                try
                {
                    // Fields without a Category attribute (such as the group and VAT ID) and
                    // General fields are skipped.
                    Attribute categoryAttribute = Attribute.GetCustomAttribute((FieldInfo)baseObject, typeof(CategoryAttribute));

                    if (categoryAttribute != null && ((CategoryAttribute)categoryAttribute).Category == "ExportValue")
                    {
                        string elementName = ((FieldInfo)baseObject).Name;
                        // A null field value throws here; the error is logged, and only that
                        // element is left out.
                        string elementValue = ((FieldInfo)baseObject).GetValue(parentObject).ToString();

                        this.xmlWriter.WriteElementString(elementName, elementValue.Trim());
                        this.xmlWriter.Flush();
                    }
                }
                catch (Exception exp)
                {
                    JalreTia.Managers.Logger.RegisterMessage(this, exp);
                }
            }
        }
        #endregion

        #region Import
        /// <summary>
        /// Reads the source file into WhObject.DataTableLoad according to filetype, then ensures
        /// the ID columns exist. When the file is missing, each loader returns early, so the
        /// previous contents of DataTableLoad are processed.
        /// </summary>
        public void Load()
        {
            switch (filetype)
            {
                case FileTypes.XML:
                    LoadXML();
                    break;
                case FileTypes.CSV:
                    LoadCSV();
                    break;
                case FileTypes.DBF:
                    LoadDBF();
                    break;
            }
            BuildDatatable();
        }

        /// <summary>
        /// Dispatches by table to the routine that writes the loaded rows into the database.
        /// </summary>
        public void ProcessDataTable()
        {
            switch (objectType)
            {
                case MITables.Goods:
                    LoadGoods();
                    break;
                case MITables.Partners:
                    LoadPartners();
                    break;
                case MITables.Objects:
                    LoadObjects();
                    break;
                case MITables.Operations:
                    LoadOperations();
                    break;
                case MITables.Payments:
                    break;
                case MITables.Productions:
                    LoadProductions();
                    break;
            }
        }

        /// <summary>
        /// Upserts partners by Code. If the row's Code maps to a non-zero partner ID, that partner
        /// is edited, and only fields that are non-empty in the row are overwritten. Otherwise a
        /// new partner is added, with empty text fields set to one space and defaults of Price1,
        /// discount 0, type Both, very-used true, not disabled and group -1. Column lookup in a
        /// DataTable ignores case when no exact match exists, so "Code" and "CODE" are the same
        /// column; a missing column throws and ends the import at that row.
        /// </summary>
        private void LoadPartners()
        {
            DataTable partnerTable = WhObject.DataTableLoad;

            for (int rowNum = 0; rowNum < partnerTable.Rows.Count; rowNum++ )
            {
                Application.DoEvents();
                DataRow partnerRow = partnerTable.Rows[rowNum];
                // A fresh partner object is created for every row; the edit branch replaces it
                // with the one found by ID.
                Telbebex.Common.CommonModule.TPartner partner = new Telbebex.Common.CommonModule.TPartner(); 
                int partnerID = 0;

                // GetValue returns "0" when no row matches, so TryParse yields 0 and the row takes
                // the insert branch.
                if (int.TryParse(GetValue("ID", "Code", partnerRow["Code"].ToString(), "partners").ToString(), out partnerID)
                    && partnerID != 0)
                {
                    whpro.partners.Find(partnerID);
                    partner = whpro.partners.Partner;

                    // Blank cells keep the stored value, so a file cannot clear a field by leaving
                    // it empty.
                    if (!string.IsNullOrEmpty(partnerRow["CODE"].ToString()))
                        partner.Code = partnerRow["CODE"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["COMPANY"].ToString()))
                        partner.Company = partnerRow["COMPANY"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["BULSTAT"].ToString()))
                        partner.Bulstat = partnerRow["BULSTAT"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["ADDRESS"].ToString()))
                        partner.Address = partnerRow["ADDRESS"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["PHONE"].ToString()))
                        partner.Phone = partnerRow["PHONE"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["FAX"].ToString()))
                        partner.Fax = partnerRow["FAX"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["EMAIL"].ToString()))
                        partner.email = partnerRow["EMAIL"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["TAXNO"].ToString()))
                        partner.TaxNo = partnerRow["TAXNO"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["MOL"].ToString()))
                        partner.MOL = partnerRow["MOL"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["CITY"].ToString()))
                        partner.City = partnerRow["CITY"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["ADDRESS2"].ToString()))
                        partner.DisplayAddress = partnerRow["ADDRESS2"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["COMPANY2"].ToString()))
                        partner.DisplayCompany = partnerRow["COMPANY2"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["CITY2"].ToString()))
                        partner.DisplayCity = partnerRow["CITY2"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["PHONE2"].ToString()))
                        partner.DisplayPhone = partnerRow["PHONE2"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["MOL2"].ToString()))
                        partner.DisplayMOL = partnerRow["MOL2"].ToString();
                    // PRICEGROUP and TYPE are stored as integers and cast to their enums; a
                    // non-numeric value throws.
                    if (!string.IsNullOrEmpty(partnerRow["PRICEGROUP"].ToString()))
                        partner.PriceGroup = (Telbebex.Common.CommonModule.GoodPriceGroup)Convert.ToInt32(partnerRow["PRICEGROUP"]);
                    if (!string.IsNullOrEmpty(partnerRow["DISCOUNT"].ToString()))
                        partner.Discount = Convert.ToDouble(partnerRow["DISCOUNT"]);
                    if (!string.IsNullOrEmpty(partnerRow["BANKACCT"].ToString()))
                        partner.BankAcct = partnerRow["BANKACCT"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["BANKCODE"].ToString()))
                        partner.BankCode = partnerRow["BANKCODE"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["BANKNAME"].ToString()))
                        partner.BankName = partnerRow["BANKNAME"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["BANKVATACCT"].ToString()))
                        partner.BankVATAcct = partnerRow["BANKVATACCT"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["TYPE"].ToString()))
                        partner.Type = (Telbebex.Common.CommonModule.PartnerType)Convert.ToInt32(partnerRow["TYPE"]);
                    if (!string.IsNullOrEmpty(partnerRow["NOTE1"].ToString()))
                        partner.Note1 = partnerRow["NOTE1"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["NOTE2"].ToString()))
                        partner.Note2 = partnerRow["NOTE2"].ToString();
                    // Only "1" means true; any other non-empty text, e.g. "0" or "true", becomes
                    // false.
                    if (!string.IsNullOrEmpty(partnerRow["ISVERYUSED"].ToString()))
                        partner.IsVeryUsed = partnerRow["ISVERYUSED"].ToString() == "1";
                    if (!string.IsNullOrEmpty(partnerRow["DELETED"].ToString()))
                        partner.Disabled = partnerRow["DELETED"].ToString() == "1";
                    if (!string.IsNullOrEmpty(partnerRow["CARDNUMBER"].ToString()))
                        partner.CardNumber = partnerRow["CARDNUMBER"].ToString();
                    if (!string.IsNullOrEmpty(partnerRow["PAYMENTDAYS"].ToString()))
                        partner.PaymentDays = Convert.ToInt32(partnerRow["PAYMENTDAYS"]);

                    // The edited partner is assigned back before Edit so the nomenclature saves
                    // these values.
                    GlobalData.WHPro.partners.Partner = partner;
                    GlobalData.WHPro.partners.Edit();
                }
                else
                {
                    // New partners get a single space instead of an empty string for each blank
                    // text field.
                    if (!string.IsNullOrEmpty(partnerRow["CODE"].ToString()))
                        partner.Code = partnerRow["CODE"].ToString();
                    else { partner.Code = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["COMPANY"].ToString()))
                        partner.Company = partnerRow["COMPANY"].ToString();
                    else { partner.Company = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["BULSTAT"].ToString()))
                        partner.Bulstat = partnerRow["BULSTAT"].ToString();
                    else { partner.Bulstat = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["ADDRESS"].ToString()))
                        partner.Address = partnerRow["ADDRESS"].ToString();
                    else { partner.Address = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["PHONE"].ToString()))
                        partner.Phone = partnerRow["PHONE"].ToString();
                    else { partner.Phone = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["FAX"].ToString()))
                        partner.Fax = partnerRow["FAX"].ToString();
                    else { partner.Fax = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["EMAIL"].ToString()))
                        partner.email = partnerRow["EMAIL"].ToString();
                    else { partner.email = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["TAXNO"].ToString()))
                        partner.TaxNo = partnerRow["TAXNO"].ToString();
                    else { partner.TaxNo = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["MOL"].ToString()))
                        partner.MOL = partnerRow["MOL"].ToString();
                    else { partner.MOL = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["CITY"].ToString()))
                        partner.City = partnerRow["CITY"].ToString();
                    else { partner.City = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["ADDRESS2"].ToString()))
                        partner.DisplayAddress = partnerRow["ADDRESS2"].ToString();
                    else { partner.DisplayAddress = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["COMPANY2"].ToString()))
                        partner.DisplayCompany = partnerRow["COMPANY2"].ToString();
                    else { partner.DisplayCompany = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["CITY2"].ToString()))
                        partner.DisplayCity = partnerRow["CITY2"].ToString();
                    else { partner.DisplayCity = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["PHONE2"].ToString()))
                        partner.DisplayPhone = partnerRow["PHONE2"].ToString();
                    else { partner.DisplayPhone = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["MOL2"].ToString()))
                        partner.DisplayMOL = partnerRow["MOL2"].ToString();
                    else { partner.DisplayMOL = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["GROUP_CODE"].ToString()))
                        partner.GroupID = -1;
                    else { partner.GroupID = -1; }
                    if (!string.IsNullOrEmpty(partnerRow["PRICEGROUP"].ToString()))
                        partner.PriceGroup = (Telbebex.Common.CommonModule.GoodPriceGroup)Convert.ToInt32(partnerRow["PRICEGROUP"]);
                    else { partner.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.Price1; }
                    if (!string.IsNullOrEmpty(partnerRow["DISCOUNT"].ToString()))
                        partner.Discount = Convert.ToDouble(partnerRow["DISCOUNT"]);
                    else { partner.Discount = 0; }
                    if (!string.IsNullOrEmpty(partnerRow["BANKACCT"].ToString()))
                        partner.BankAcct = partnerRow["BANKACCT"].ToString();
                    else { partner.BankAcct = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["BANKCODE"].ToString()))
                        partner.BankCode = partnerRow["BANKCODE"].ToString();
                    else { partner.BankCode = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["BANKNAME"].ToString()))
                        partner.BankName = partnerRow["BANKNAME"].ToString();
                    else { partner.BankName = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["BANKVATACCT"].ToString()))
                        partner.BankVATAcct = partnerRow["BANKVATACCT"].ToString();
                    else { partner.BankVATAcct = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["TYPE"].ToString()))
                        partner.Type = (Telbebex.Common.CommonModule.PartnerType)Convert.ToInt32(partnerRow["TYPE"]);
                    else { partner.Type = Telbebex.Common.CommonModule.PartnerType.Both; }
                    if (!string.IsNullOrEmpty(partnerRow["NOTE1"].ToString()))
                        partner.Note1 = partnerRow["NOTE1"].ToString();
                    else { partner.Note1 = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["NOTE2"].ToString()))
                        partner.Note2 = partnerRow["NOTE2"].ToString();
                    else { partner.Note2 = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["ISVERYUSED"].ToString()))
                        partner.IsVeryUsed = partnerRow["ISVERYUSED"].ToString() == "1";
                    else { partner.IsVeryUsed = true; }
                    if (!string.IsNullOrEmpty(partnerRow["DELETED"].ToString()))
                        partner.Disabled = partnerRow["DELETED"].ToString() == "1";
                    else { partner.Disabled = false; }
                    if (!string.IsNullOrEmpty(partnerRow["CARDNUMBER"].ToString()))
                        partner.CardNumber = partnerRow["CARDNUMBER"].ToString();
                    else { partner.CardNumber = " "; }
                    if (!string.IsNullOrEmpty(partnerRow["PAYMENTDAYS"].ToString()))
                        partner.PaymentDays = Convert.ToInt32(partnerRow["PAYMENTDAYS"]);
                    else { partner.PaymentDays = 0; }

                    // Add stores the new partner through the same shared nomenclature.
                    GlobalData.WHPro.partners.Partner = partner;
                    GlobalData.WHPro.partners.Add();
                }
            }
        }
        
        /// <summary>
        /// The same upsert-by-Code pattern as LoadPartners, applied to objects. Edit overwrites
        /// only non-empty cells; insert fills blanks with a space and uses the defaults Price1,
        /// very-used true, not disabled and group -1.
        /// </summary>
        private void LoadObjects()
        {
            DataTable objectTable = WhObject.DataTableLoad;

            for (int rowNum = 0; rowNum < objectTable.Rows.Count; rowNum++)
            {
                Application.DoEvents();
                DataRow objectRow = objectTable.Rows[rowNum];
                Telbebex.Common.CommonModule.TObject thisObject = new Telbebex.Common.CommonModule.TObject();
                int objectID = 0;

                // A missing code gives "0" from GetValue, which sends the row to the insert
                // branch.
                if (int.TryParse(GetValue("ID", "Code", objectRow["Code"].ToString(), "objects").ToString(), out objectID)
                    && objectID != 0)
                {
                    whpro.objects.Find(objectID);
                    thisObject = whpro.objects.Object;

                    if (!string.IsNullOrEmpty(objectRow["CODE"].ToString()))
                        thisObject.Code = objectRow["CODE"].ToString();
                    if (!string.IsNullOrEmpty(objectRow["NAME"].ToString()))
                        thisObject.Name = objectRow["NAME"].ToString();
                    if (!string.IsNullOrEmpty(objectRow["NAME2"].ToString()))
                        thisObject.DisplayName = objectRow["NAME2"].ToString();
                    if (!string.IsNullOrEmpty(objectRow["PRICEGROUP"].ToString()))
                        thisObject.PriceGroup = (Telbebex.Common.CommonModule.GoodPriceGroup)Convert.ToInt32(objectRow["PRICEGROUP"]);
                    // Only "1" sets the flag; any other non-empty text clears it.
                    if (!string.IsNullOrEmpty(objectRow["ISVERYUSED"].ToString()))
                        thisObject.IsVeryUsed = objectRow["ISVERYUSED"].ToString() == "1";
                    if (!string.IsNullOrEmpty(objectRow["DELETED"].ToString()))
                        thisObject.Disabled = objectRow["DELETED"].ToString() == "1";

                    GlobalData.WHPro.objects.Object = thisObject;
                    GlobalData.WHPro.objects.Edit();
                }
                else
                {
                    if (!string.IsNullOrEmpty(objectRow["CODE"].ToString()))
                        thisObject.Code = objectRow["CODE"].ToString();
                    else { thisObject.Code = " "; }
                    if (!string.IsNullOrEmpty(objectRow["NAME"].ToString()))
                        thisObject.Name = objectRow["NAME"].ToString();
                    else { thisObject.Name = " "; }
                    if (!string.IsNullOrEmpty(objectRow["NAME2"].ToString()))
                        thisObject.DisplayName = objectRow["NAME2"].ToString();
                    else { thisObject.DisplayName = " "; }
                    if (!string.IsNullOrEmpty(objectRow["GROUP_CODE"].ToString()))
                        thisObject.GroupID = -1;
                    else { thisObject.GroupID = -1; }
                    if (!string.IsNullOrEmpty(objectRow["PRICEGROUP"].ToString()))
                        thisObject.PriceGroup = (Telbebex.Common.CommonModule.GoodPriceGroup)Convert.ToInt32(objectRow["PRICEGROUP"]);
                    else { thisObject.PriceGroup = Telbebex.Common.CommonModule.GoodPriceGroup.Price1;}
                    if (!string.IsNullOrEmpty(objectRow["ISVERYUSED"].ToString()))
                        thisObject.IsVeryUsed = objectRow["ISVERYUSED"].ToString() == "1";
                    else { thisObject.IsVeryUsed = true; }
                    if (!string.IsNullOrEmpty(objectRow["DELETED"].ToString()))
                        thisObject.Disabled = objectRow["DELETED"].ToString() == "1";
                    else { thisObject.Disabled = false; }

                    GlobalData.WHPro.objects.Object = thisObject;
                    GlobalData.WHPro.objects.Add();
                }
            }

        }

        /// <summary>
        /// Rebuilds operation documents from flattened rows. A sorted and filtered copy of
        /// DataTableLoad puts each document's lines together; a change of OperType or Acct saves
        /// the open document and starts a new one, unless a document with the same marker already
        /// exists, in which case its rows are skipped until the key changes. Each document's Note
        /// is set to that marker so later runs can detect it. Partner, store and good lookups fall
        /// back to ID 1 when a code is unknown.
        /// </summary>
        private void LoadOperations()
        {
            Application.DoEvents();
            WarehouseProOperation op = null;

            MIOperation operType = default(MIOperation);
            int acct = 0;

            // A copy, so sorting and filtering leave the shared table untouched.
            DataTable dt = WhObject.DataTableLoad.Copy();
            // Grouping only needs rows with equal OperType and Acct to be adjacent, so plain text
            // ordering of these columns is enough.
            dt.DefaultView.Sort = "OperType, Acct";
            // Convert treats Acct and OperType as integers even when they were loaded as text;
            // rows with a zero key or without a Good_Code are dropped.
            dt.DefaultView.RowFilter = "Convert(Acct, System.Int32) > 0 AND Convert(OperType, System.Int32) > 0 And Len(Good_Code) > 0";
            dt = dt.DefaultView.ToTable();

            for (int rowNum = 0; rowNum < dt.Rows.Count; rowNum++)
            {
                Application.DoEvents();
                DataRow operRow = dt.Rows[rowNum];
                MIOperation newOperType = (MIOperation)Convert.ToInt32(operRow["OperType"].ToString());
                int newAcct = Convert.ToInt32(operRow["Acct"].ToString());

                // looking for partner
                if (whpro.partners.Find(Convert.ToInt32(GetValue("ID", "Code", operRow["Partner_Code"].ToString(), "partners"))) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                    whpro.partners.Find(1);

                // looking for target object/store for transfer operation (the object of its OperType 8 rows)
                if (whpro.objects.Find(Convert.ToInt32(GetValue("ID", "Code", operRow["Partner_Code"].ToString(), "objects"))) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                    whpro.objects.Find(1);
                // Captured here because the next Find selects the source store into
                // whpro.objects.Object; this value becomes the second store argument of
                // TransferOperation.Init.
                Telbebex.Common.CommonModule.TObject tempObject = whpro.objects.Object;

                // looking for object/store
                if (whpro.objects.Find(Convert.ToInt32(GetValue("ID", "Code", operRow["Object_Code"].ToString(), "objects"))) != Telbebex.Nomenclatures.INomenclature.SearchResultsType.ItemFound)
                    whpro.objects.Find(1);

                // The good falls back to ID 1 when its code is unknown or maps to 0.
                int goodID = 1;

                if (!int.TryParse(GetValue("ID", "Code", operRow["Good_Code"].ToString(), "goods").ToString(), out goodID) || goodID == 0) goodID = 1;

                double currPriceOut = Convert.ToDouble(operRow["PriceOut"].ToString());
                double currPriceR = Convert.ToDouble(operRow["PriceOut"].ToString());
                double currQtty = Convert.ToDouble(operRow["Qtty"].ToString());
                double currDiscount = Convert.ToDouble(operRow["Discount"].ToString());

                // A new document begins whenever OperType or Acct differs from the previous row,
                // which depends on the sort above.
                if (operType != newOperType || acct != newAcct)
                {
                    if (op != null)
                    {
                        // Save and Clear finish the previous document before the new key is
                        // recorded.
                        op.Save();
                        op.Clear();
                        op = null;
                    }
                    operType = newOperType;
                    acct = newAcct;

                    // The document was already imported. op is null at this point, so the
                    // following rows with the same key reach the else branch and add nothing.
                    if (OperationExist((int)newOperType, newAcct))
                        continue;

                    // Purchase takes its price from PriceIn, and Transfer uses the two stores
                    // instead of a partner and a store. Defined types without a case leave op
                    // null, so their rows are skipped; undefined numbers throw.
                    switch (newOperType)
                    {
                        case MIOperation.Purchase:
                            currPriceOut = Convert.ToDouble(operRow["PriceIn"]);
                            op = new DeliveryOperation(whpro);
                            ((DeliveryOperation)op).Init(whpro.partners.Partner, whpro.objects.Object);
                            break;
                        case MIOperation.Sale:
                            currPriceOut = Convert.ToDouble(operRow["PriceOut"]);
                            op = new SaleOperation(whpro);
                            ((SaleOperation)op).Init(whpro.partners.Partner, whpro.objects.Object);
                            break;
                        case MIOperation.Waste:
                            currPriceOut = Convert.ToDouble(operRow["PriceOut"]);
                            op = new WasteOperation(whpro);
                            ((WasteOperation)op).Init(whpro.partners.Partner, whpro.objects.Object);
                            break;
                        case MIOperation.StockTaking:
                            currPriceOut = Convert.ToDouble(operRow["PriceOut"]);
                            op = new RevisionOperation(whpro);
                            ((RevisionOperation)op).Init(whpro.partners.Partner, whpro.objects.Object);
                            break;
                        case MIOperation.Transfer:
                            op = new TransferOperation(whpro);
                            ((TransferOperation)op).Init(whpro.objects.Object, tempObject);
                            break;
                        case MIOperation.WriteOff:
                            op = new WriteOffOperation(whpro);
                            ((WriteOffOperation)op).Init(whpro.partners.Partner, whpro.objects.Object);
                            break;
                        default:
                            if (!Enum.IsDefined(typeof(MIOperation), newOperType))
                                throw new ArgumentOutOfRangeException();
                            break;
                    }

                    if (op != null)
                    {
                        // DateTime.Parse uses the current culture to read the row's date text.
                        op.DocDate = DateTime.Parse(operRow["Date"].ToString());
                        // Marker written to the document: the two-digit OperType followed by the
                        // ten-digit Acct, e.g. OperType 2 and Acct 145 give "020000000145".
                        op.Note = ((int)newOperType).ToString("00") + newAcct.ToString("0000000000");
                        // Dividing by (1 - discount/100) reverses the discount, e.g. 90 with a 10
                        // % discount gives 100. When the file's PriceOut is 0, only that one price
                        // is passed. For purchases the file's PriceOut goes fourth and the
                        // adjusted PriceIn last; otherwise the adjusted PriceOut comes first and
                        // PriceIn last.
                        if (currPriceR == 0)
                            op.AddByID(goodID, currQtty, (currPriceOut / (1 - (currDiscount / 100))), currDiscount);
                        else if (newOperType == MIOperation.Purchase)
                            op.AddByID(goodID, currQtty, currPriceR, currDiscount, (currPriceOut / (1 - (currDiscount / 100))));
                        else
                            op.AddByID(goodID, currQtty, (currPriceOut / (1 - (currDiscount / 100))), currDiscount, Convert.ToDouble(operRow["PriceIn"]));
                    }
                }
                else
                {
                    // A further line of the open document. The price choice repeats the one made
                    // for the first line, and DocDate and Note are reassigned on every row, so the
                    // last row's Date wins.
                    if (op != null)
                    {
                        currPriceOut = Convert.ToDouble(operRow["PriceOut"]);

                        switch (newOperType)
                        {
                            case MIOperation.Purchase:
                                currPriceOut = Convert.ToDouble(operRow["PriceIn"]);
                                break;
                            default:
                                if (!Enum.IsDefined(typeof(MIOperation), newOperType))
                                    throw new ArgumentOutOfRangeException();
                                break;
                        }

                        op.DocDate = DateTime.Parse(operRow["Date"].ToString());
                        op.Note =  ((int)newOperType).ToString("00") + newAcct.ToString("0000000000");
                        if (currPriceR == 0)
                            op.AddByID(goodID, currQtty, (currPriceOut / (1 - (currDiscount / 100))), currDiscount);
                        else if (newOperType == MIOperation.Purchase)
                            op.AddByID(goodID, currQtty, currPriceR, currDiscount, (currPriceOut / (1 - (currDiscount / 100))));
                        else
                            op.AddByID(goodID, currQtty, (currPriceOut / (1 - (currDiscount / 100))), currDiscount, Convert.ToDouble(operRow["PriceIn"]));
                    }
                }
                // The final row closes whatever document is still open, since no later key change
                // will.
                if (rowNum == dt.Rows.Count - 1)
                {
                    if (op != null)
                    {
                        op.Save();
                        op.Clear();
                        op = null;
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds recipe rows from the flattened table. Rows are sorted by Acct, OperType and
        /// Note (descending), then filtered to positive keys, a non-empty Good_Code and a non-zero
        /// Qtty. Rows are buffered in subDT for each group of equal Acct and note, and when the
        /// group changes SaveRecipe inserts them under a freshly reserved recipe number. Finally
        /// every good that appears on an OperType 21 row is flagged as a recipe.
        /// </summary>
        private void LoadProductions()
        {
            Application.DoEvents();
            WarehouseProOperation op = null;

            int acct = 0; string note = "";

            DataTable dt = WhObject.DataTableLoad.Copy();
            // Descending Note puts rows with a note before rows with an empty one, so the
            // empty-note rows that follow inherit the preceding note.
            dt.DefaultView.Sort = "Acct, OperType, Note DESC";

            dt.DefaultView.RowFilter = "Convert(Acct, System.Int32) > 0 AND Convert(OperType, System.Int32) > 0 And Len(Good_Code) > 0 AND Convert(Qtty, System.Double) <> 0";
            dt = dt.DefaultView.ToTable();
            // subDT takes the schema of the filtered copy and starts empty; it collects the rows
            // of the group that is currently open.
            DataTable subDT = dt.Copy();
            subDT.Clear();
            string docNote = "";
            int nextReceipt = 0;
            for (int rowNum = 0; rowNum < dt.Rows.Count; rowNum++)
            {
                Application.DoEvents();
                DataRow operRow = dt.Rows[rowNum];
                MIOperation newOperType = (MIOperation)Convert.ToInt32(operRow["OperType"].ToString());
                int newAcct = Convert.ToInt32(operRow["Acct"].ToString());

                whpro.partners.Find(1);
                whpro.objects.Find(1);

                int goodID = 1;
                double newQtty = 0;

                // Rows whose Qtty text is not a number are skipped; the RowFilter has already
                // removed zero quantities.
                if (!double.TryParse(operRow["Qtty"].ToString(), out newQtty))
                    continue;

                // An empty Note inherits the previous row's note, so a group runs on until a
                // different non-empty note or Acct appears.
                if (!string.IsNullOrEmpty(operRow["Note"].ToString())) docNote = operRow["Note"].ToString();
                if (string.IsNullOrEmpty(docNote)) docNote = note;
                if (!int.TryParse(GetValue("ID", "Code", operRow["Good_Code"].ToString(), "goods").ToString(), out goodID) || goodID == 0) goodID = 1;
                // Written back into the copy so SaveRecipe can read GoodID from the buffered rows;
                // unknown codes map to good 1.
                operRow["GoodID"] = goodID;
                // An empty note is stored as a single space.
                operRow["Note"] = docNote.Length > 0 ? docNote : " ";

                switch (newOperType)
                {
                    case MIOperation.RawMaterial:
                        operRow["OperType"] = (int)MIOperation.RawMaterial;
                        break;
                    case MIOperation.Product:
                        operRow["OperType"] = (int)MIOperation.Product;
                        // A recipe number is reserved on the first product row of a group and
                        // reused for the whole group. Product draws on the "RI" counter and
                        // Product2 on the "RCI" counter.
                        if (nextReceipt == 0)
                            nextReceipt = NextSimpleReceipt();
                        break;
                    case MIOperation.RawMaterial2:
                        operRow["OperType"] = (int)MIOperation.RawMaterial2;
                        break;
                    case MIOperation.Product2:
                        operRow["OperType"] = (int)MIOperation.Product2;
                        if (nextReceipt == 0)
                            nextReceipt = NextReceipt();
                        break;
                }

                // The group key is the Acct together with the effective note.
                if (acct != newAcct || note != docNote)
                {
                    if (op != null)
                    {
                        // A non-null op marks an open group; closing it means saving the buffered
                        // rows under the reserved number and emptying the buffer.
                        op = null;
                        SaveRecipe(subDT, nextReceipt);
                        nextReceipt = 0;
                        subDT.Clear();
                    }
                    acct = newAcct;
                    note = docNote;

                    // When the marker is already present, the matching OperType pair for this Acct
                    // is deleted before the new rows are saved.
                    if (OperationExist((int)newOperType, newAcct))
                    {
                        if (newOperType == MIOperation.Product2) whpro.dbApp.ExecuteNonQuery("DELETE FROM Operations WHERE OperType IN (22,23) AND Acct = " + newAcct);
                        if (newOperType == MIOperation.Product) whpro.dbApp.ExecuteNonQuery("DELETE FROM Operations WHERE OperType IN (20,21) AND Acct = " + newAcct);
                    }

                    // Each of the four production types opens a group; other types leave op null,
                    // so their rows are not buffered.
                    switch (newOperType)
                    {
                        case MIOperation.RawMaterial:
                            op = new WasteOperation(whpro);
                            break;
                        case MIOperation.Product:
                            op = new WasteOperation(whpro);
                            break;
                        case MIOperation.RawMaterial2:
                            op = new WasteOperation(whpro);
                            break;
                        case MIOperation.Product2:
                            op = new WasteOperation(whpro);
                            break;
                    }

                    if (op != null)
                    {
                        subDT.Rows.Add(operRow.ItemArray);
                    }
                }
                else
                {
                    if (op != null)
                    {
                        subDT.Rows.Add(operRow.ItemArray);
                    }
                }
                // The last row flushes the group that is still open.
                if (rowNum == dt.Rows.Count - 1)
                {
                    if (op != null)
                    {
                        SaveRecipe(subDT, nextReceipt);
                        nextReceipt = 0;
                        subDT.Clear();
                        op = null;
                        docNote = " ";
                    }
                }
            }

            // Flags as recipes every good that appears on OperType 21 rows, including rows
            // inserted earlier.
            GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET IsRecipe = -1 WHERE goods.ID IN (SELECT GoodID FROM operations WHERE OperType = 21)");

        }

        /// <summary>
        /// Loads &lt;FolderToWatch&gt;/&lt;objectType&gt;.dbf into the shared DataTableLoad; a
        /// missing file leaves the previous table in place.
        /// </summary>
        public void LoadDBF()
        {
            string dbfFileName = Path.Combine(WhObject.FolderToWatch, objectType + ".dbf");
            if (!File.Exists(dbfFileName))
                return;

            WhObject.DataTableLoad = DBFParser.Load(dbfFileName);

        }


        /// <summary>
        /// Resets all top-level lists, parses &lt;objectType&gt;.xml into them by element name,
        /// then flattens the list for objectType into DataTableLoad. For productions with OperType
        /// "21", the item OperTypes are overridden to "21" and "20", replacing the constructor
        /// defaults. Parse or flatten errors are logged, which can leave DataTableLoad partly
        /// filled.
        /// </summary>
        public void LoadXML()
        {
            Goods = new __Goods();
            Partners = new __Partners();
            Objects = new __Objects();
            Operations = new __Operations();
            Invoices = new __Invoices();
            Payments = new __Payments();
            Productions = new __Productions();

            string xmlFileName = Path.Combine(WhObject.FolderToWatch, objectType + ".xml");
            
            if (!File.Exists(xmlFileName))
                return;

            XmlDocument xmlDoc = new XmlDocument();
            try
            {
                xmlDoc.Load(xmlFileName);

                // Passing the whole document means the root element's name (e.g. "Goods") selects
                // the matching field of this instance.
                ParseNode(this, xmlDoc);

                if (objectType == MITables.Productions)
                {
                    foreach (_Production _production in Productions)
                    {
                        // Only OperType "21" documents get this override; other productions keep
                        // the Product2 and RawMaterial2 defaults from the item constructors.
                        if (_production.OperType == "21")
                        {
                            foreach( _ProductionProductItem _productionProductItem in _production.ProductionProductItems)
                                _productionProductItem.OperType = "21";

                            foreach (_ProductionRawMaterialItem _productionRawMaterialItem in _production.ProductionRawMaterialItems)
                                _productionRawMaterialItem.OperType = "20";
                        }
                    }
                }

                // Flattening runs after the override so the rows carry the corrected OperTypes.
                FillDataTable();
            }
            catch (Exception exp)
            {
                JalreTia.Managers.Logger.RegisterMessage(this, exp);
            }

            xmlDoc = null;
        }

        /// <summary>
        /// Recursive XML reader that mirrors WriteObjToXML: each child element name must equal a
        /// public field on baseObject. Underscore-typed fields recurse. For a list, one element is
        /// created per child node, added first and then parsed in place; a single object is parsed
        /// into its existing instance. Any other field receives the element's InnerText as a
        /// string. An unknown element name makes GetField return null, and the exception is logged
        /// and that node skipped.
        /// </summary>
        private void ParseNode(object baseObject, XmlNode xmlNode)
        {
            Type childObjType;
            Type classObjType;
            Type[] ConstructorTypes;
            ConstructorInfo constructor;

            int ItemNum;
            object listItem;

            foreach (XmlNode childNode in xmlNode.ChildNodes)
            {
                try
                {
                    // Skips the XML declaration node, whose Name is "xml".
                    if (childNode.Name == "xml")
                    {
                        continue;
                    }

                    childObjType = baseObject.GetType().GetField(childNode.Name).FieldType;


                    if (IsMyType(childObjType))
                    {
                        try
                        {
                            if (IsMyTypeList(childObjType))
                            {
                                // The element type comes from the list's Item indexer, so each XML
                                // child becomes one new item.
                                classObjType = childObjType.GetProperty("Item").PropertyType;
                                ConstructorTypes = new Type[] { };
                                constructor = classObjType.GetConstructor(ConstructorTypes);

                                foreach (XmlNode newChildNode in childNode.ChildNodes)
                                {
                                    var ChildItem = constructor.Invoke(null);
                                    // Add returns the new index, which is used to read the item
                                    // back from the list and parse into it.
                                    ItemNum = ((System.Collections.IList)baseObject.GetType().GetField(childNode.Name).GetValue(baseObject)).Add(ChildItem);
                                    listItem = ((System.Collections.IList)baseObject.GetType().GetField(childNode.Name).GetValue(baseObject))[ItemNum];
                                    ParseNode(listItem, newChildNode);
                                }
                            }
                            else
                            {
                                // Single nested objects such as VAT or Group are parsed into the
                                // instance their owner's constructor created.
                                ParseNode(baseObject.GetType().GetField(childNode.Name).GetValue(baseObject), childNode);
                            }
                        }
                        catch (Exception exp)
                        {
                            JalreTia.Managers.Logger.RegisterMessage(this, exp);
                        }
                    }
                    else
                    {
                        try
                        {
                            // Every plain field is a string, so the raw InnerText is stored
                            // without conversion.
                            baseObject.GetType().GetField(childNode.Name).SetValue(baseObject, childNode.InnerText);
                        }
                        catch (Exception exp)
                        {
                            JalreTia.Managers.Logger.RegisterMessage(this, exp);
                        }
                    }
                }
                catch (Exception exp)
                {
                    JalreTia.Managers.Logger.RegisterMessage(this, exp);
                }
            }
        }
        
        /// <summary>
        /// Clears the rows of DataTableLoad while keeping its columns, then flattens the top-level
        /// list. Only columns that DataTableLoad already has receive values.
        /// </summary>
        private void FillDataTable()
        {
            WhObject.DataTableLoad.Clear();

            DataRow row = WhObject.DataTableLoad.NewRow();

            FormatDataLoad(this.GetType().GetField(objectType.ToString()), this, row, "");
        }

        /// <summary>
        /// Recursive flattener. A plain field writes its value into the column named prefix + field
        /// name, if that column exists, converted to the column's double, DateTime or int type. A
        /// nested object recurses with the prefix "FieldName_", so Group.Code fills "Group_Code".
        /// For a list field, each item's fields are written into the current row, the row is added,
        /// and a copy seeded with the same values continues, so header values are repeated on every
        /// line row.
        /// </summary>
        private DataRow FormatDataLoad(FieldInfo field, object obj, DataRow row, string fieldNamePrefix)
        {
            string currFieldName;
            object currObj;
            try
            {
                currFieldName = "";
                currObj = null;

                try
                {
                    if (IsMyType(field.FieldType))
                    {
                        if (IsMyTypeList(field.FieldType))
                        {

                            // Nested list items restart with an empty prefix, so line fields map
                            // to plain column names such as Qtty.
                            object listField = field.GetValue(obj);
                            foreach(object listItem in (System.Collections.IList)listField)
                            {
                                foreach (FieldInfo listItemField in listItem.GetType().GetFields())
                                {
                                    row = FormatDataLoad(listItemField, listItem, row, "");
                                }
                                try
                                {
                                    if (WhObject.DataTableLoad.Rows.Count > 0)
                                    {
                                        DataRow newRow = WhObject.DataTableLoad.NewRow();
                                        bool rowDublicated = false;
                                        // The last added row is the comparison basis for the check
                                        // below.
                                        newRow.ItemArray = WhObject.DataTableLoad.Rows[WhObject.DataTableLoad.Rows.Count - 1].ItemArray;
                                        for (int colID = 0; colID < row.ItemArray.Length; colID++)
                                        {
                                            
                                            // The flag becomes true when any cell differs from the
                                            // last added row; only an exact repeat of that row is
                                            // not added. This keeps a header row out when its
                                            // values match the last line row already written.
                                            if (row.ItemArray[colID] != null && row.ItemArray[colID].ToString() != newRow.ItemArray[colID].ToString())
                                                rowDublicated = true;
                                        }
                                        if(rowDublicated)
                                            WhObject.DataTableLoad.Rows.Add(row);
                                    }
                                    else
                                    {
                                        WhObject.DataTableLoad.Rows.Add(row);
                                    }

                                        // The next row starts as a copy, so the values of the
                                        // parent item carry into later rows.
                                        DataRow newRow1 = WhObject.DataTableLoad.NewRow();
                                        newRow1.ItemArray = row.ItemArray;
                                        row = newRow1;
                                    
                                    
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                        else
                        {
                            object objField = field.GetValue(obj);
                            foreach (FieldInfo objItem in objField.GetType().GetFields())
                            {
                                // The owning field's name becomes the prefix, e.g. VAT.Value fills
                                // the "VAT_Value" column.
                                row = FormatDataLoad(objItem, objField, row, field.Name + "_");
                            }
                        }
                    }
                    else
                    {
                        currFieldName = fieldNamePrefix + field.Name;
                        currObj = field.GetValue(obj);
                    }
                }
                catch (Exception)
                {
                }

                // Values whose column is missing are dropped silently.
                if (currObj != null && !string.IsNullOrEmpty(currFieldName)
                    && WhObject.DataTableLoad.Columns.Contains(currFieldName))
                {
                    DataColumn dataColumn = WhObject.DataTableLoad.Columns[currFieldName];
                    
                    // Conversions use the current culture. A value that fails to convert is caught
                    // by the outer handler and logged, and the cell keeps its previous value.
                    if (dataColumn.DataType == typeof(double))
                        row[dataColumn.ColumnName] = Convert.ToDouble(currObj);
                    else if (dataColumn.DataType == typeof(DateTime))
                        row[dataColumn.ColumnName] = DateTime.Parse(currObj.ToString());
                    else if (dataColumn.DataType == typeof(int))
                        row[dataColumn.ColumnName] = Convert.ToInt32(currObj);
                    else
                        row[dataColumn.ColumnName] = currObj.ToString();
                    
                }
            }
            catch (Exception exp)
            {
                JalreTia.Managers.Logger.RegisterMessage(null, exp.Message);

            }
            return row;
        }
        
        /// <summary>
        /// A leading underscore marks every structured type in this class; string fields fail the
        /// test and are handled as plain values.
        /// </summary>
        private bool IsMyType(Type type)
        {
            if (type.Name.Substring(0, 1) == "_")
                return true;
            else
                return false;
        }

        /// <summary>
        /// A double underscore marks the list types. Both helpers work only on names, so a new
        /// class must follow the prefix rule to be walked.
        /// </summary>
        private bool IsMyTypeList(Type type)
        {
            if (type.Name.Substring(0, 2) == "__")
                return true;
            else
                return false;
        }

        /// <summary>
        /// Reads &lt;FolderToWatch&gt;/&lt;objectType&gt;.csv with its first row as column names
        /// into DataTableLoad; a missing file leaves the previous table in place.
        /// </summary>
        public void LoadCSV()
        {
            string csvFileName = Path.Combine(WhObject.FolderToWatch, objectType + ".csv");
            if (!File.Exists(csvFileName))
                return;

            using (CsvReader csvReader = new CsvReader(csvFileName))
            {
                csvReader.HasHeaderRow = true;
                WhObject.DataTableLoad = csvReader.ReadIntoDataTable();
            }
        }
        #endregion

        #region Additional methods

        /// <summary>
        /// Returns the first matching Field, with IDValue passed as a query parameter. A null
        /// result becomes the text "0", so callers can TryParse and fall back to a default ID.
        /// </summary>
        private object GetValue(string Field, string IDField, string IDValue, string Table)
        {
            object result = whpro.dbApp.ExecuteScalar(@"SELECT TOP 1 " + Field + " FROM " + Table + " WHERE " + IDField + " = ?", new object[] { IDValue });
            return result == null? "0": result;
        }

        /// <summary>
        /// Looks for any operation whose Note contains the marker built the same way as op.Note in
        /// LoadOperations, e.g. OperType 2 and Acct 145 search for "%020000000145%". A match
        /// anywhere inside a note counts.
        /// </summary>
        private bool OperationExist(int operType, int acct)
        {
            DataTable retVal = whpro.dbApp.ExecuteDataset(@"SELECT ID FROM operations WHERE Note LIKE '%" + operType.ToString("00") + acct.ToString("0000000000") + "%'").Tables[0];
            return retVal.Rows.Count > 0;
        }
        #endregion

    }
    }
}

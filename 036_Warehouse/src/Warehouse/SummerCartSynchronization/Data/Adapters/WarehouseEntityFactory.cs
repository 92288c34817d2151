/*
 * Builds SummerCart synchronization entities from database rows, local text and image files,
 * remote image headers and a WarehousePro instance. Each Create method maps the current row of a
 * DbDataReader to one new entity. Some Update methods attach a row's data to a product or variant
 * that must already be in the Catalog; rows whose parent is not there yet are dropped. Other
 * Update methods load the full image bytes later into entities whose hash was computed while their
 * image data was briefly set. Every field read goes through GetString or GetValue, which turn
 * DBNull into null or a default value. Product prices are converted with VAT settings that come
 * from the WarehousePro instance opened in the constructor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.Common;
using System.Drawing;
using System.IO;
using System.Linq;
using Telbebex.Nomenclatures;
using WarehousePro = JalreTia.WarehousePro;
using WhProInitResult = JalreTia.WhProInitResult;
using SummerCart.SynchronizationService;
using SummerCart.SynchronizationService.Entities;
using NLog;
using Telbebex.Database;
using Telbebex.Common;
using System.Windows.Forms;
using System.Net;
using System.Text;
using Warehouse.SummerCartSynchronization.Data.Helpers;

namespace Warehouse.SummerCartSynchronization.Data.Adapters
{
    /// <summary>
    /// Implements IEntityFactory for the warehouse database. It keeps one WarehousePro instance for
    /// its whole lifetime, and GetProductPrice is the only method that reads it.
    /// </summary>
    public class WarehouseEntityFactory : IEntityFactory
    {
        /// <summary>
        /// Get Logger NLog
        /// </summary>
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Variable WarehousePro
        /// </summary>
        private WarehousePro WHPro;
        /// <summary>
        /// Opens WarehousePro and loads its nomenclatures. Any init result other than Normal shows
        /// a message box, leaves WHPro null and skips LoadNomenclatures. With WHPro null, price
        /// conversion in CreateProduct cannot reach the VAT configuration, so a failed init shows
        /// up later when products are built.
        /// </summary>
        public WarehouseEntityFactory()
        {
            WHPro = new WarehousePro();
            WhProInitResult init = WHPro.Init();
            if (init != WhProInitResult.Normal)
            {
                // LoginFailed shows only the result name. Every other failure prefixes it with a
                // fixed text and an error icon.
                if (init != WhProInitResult.LoginFailed)
                {
                    System.Windows.Forms.MessageBox.Show("WHProNotInstalled" + "\r\n" + init.ToString(), "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand, System.Windows.Forms.MessageBoxDefaultButton.Button1);
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show(init.ToString());
                }
                // The field is cleared so a half-initialized instance is never used for VAT
                // lookups.
                WHPro = null;
                return;
            }
            WHPro.LoadNomenclatures(false);
        }

        /// <summary>
        /// Variable operation
        /// </summary>
        private JalreTia.Operations.WarehouseProOperation operation;
        #region Manufacture

        /// <summary>
        /// Fills Image.ImageData with the full download of a manufacturer image. It does nothing
        /// when the manufacturer, its Image or its ImageUri is missing. A failed download leaves
        /// ImageData null, because DownloadFile returns null.
        /// </summary>
        public void UpdateManufacturerImageData(Manufacturer manufacturer, DbDataReader reader)
        {
            if (manufacturer != null && manufacturer.Image != null && !string.IsNullOrEmpty(manufacturer.Image.ImageUri))
                manufacturer.Image.ImageData = DownloadFile(manufacturer.Image.ImageUri);
        }

        #endregion

        #region Category
        /// <summary>
        /// Maps a category row. ParentCategoryId is read with a plain ToString, so a DBNull parent
        /// becomes an empty string rather than null, unlike the fields read through GetString.
        /// </summary>
        public Category CreateCategory(DbDataReader reader)
        {
            var _result = new Category
            {
                Id = GetString(reader, "Id"),
                ParentCategoryId = reader["ParentCategoryId"].ToString(),
                Name = ToLocalizableString(GetString(reader, "Name")),
                SortIndex = GetValue<int?>(reader, "SortIndex"),
            };

            // Load category image uri and last modified date info
            string fileUri = GetString(reader, "CategoryImageUri");
            // Without an image URI the category keeps no Image at all, and UpdateCategoryImageData
            // later skips it.
            if (!string.IsNullOrEmpty(fileUri))
            {
                _result.Image = new ImageInfo();
                _result.Image.ImageUri = fileUri;
                // The bytes here are the UTF-8 text of a HEAD response,
                // "length;type;last-modified", not the image itself. If the HEAD request fails
                // they are null, while HasImageData is still set to true.
                _result.Image.ImageData = DownloadFileHeaders(fileUri);  // Hack to pass data to GenerateStaticHashCode
                _result.Image.HasImageData = true;

                _result.GenerateStaticHashCode();
                // Clearing ImageData after hashing leaves only the URI on the entity. The real
                // bytes are filled in later by UpdateCategoryImageData.
                _result.Image.ImageData = null;
            }

            return _result;
        }

        /// <summary>
        /// Replaces the header placeholder with the full image downloaded from ImageUri. It skips
        /// categories without an Image or URI, and stores null when the download fails.
        /// </summary>
        public void UpdateCategoryImageData(Category category, DbDataReader reader)
        {
            // Download and set image

            if (category != null && category.Image != null && !string.IsNullOrEmpty(category.Image.ImageUri))
                category.Image.ImageData = DownloadFile(category.Image.ImageUri);
        }
        #endregion

        #region CustomerGroup
        /// <summary>
        /// Maps a customer group row. The name is wrapped in a LocalizableString for the sync
        /// language, and a DBNull SortIndex stays null.
        /// </summary>
        public CustomerGroup CreateCustomerGroup(DbDataReader reader)
        {
            CustomerGroup _result = new CustomerGroup
            {
                Id = GetString(reader, "Id"),
                Name = ToLocalizableString(GetString(reader, "Name")),
            };

            string cat = GetString(reader, "Name");

            _result.SortIndex = GetValue<int?>(reader, "SortIndex");
            return _result;
        }
        #endregion

        #region Manufacturer
        /// <summary>
        /// Same image handling as CreateCategory. The HEAD-response summary stands in as image data
        /// only while the hash is generated, and then it is cleared.
        /// </summary>
        public Manufacturer CreateManufacturer(DbDataReader reader)
        {

            var _result = new Manufacturer
            {
                Id = GetString(reader, "Id"),
                Name = ToLocalizableString(GetString(reader, "Name")),
                SortIndex = GetValue<int?>(reader, "SortIndex"),
            };

            string fileUri = GetString(reader, "ManufacturerImageUri");
            if (!string.IsNullOrEmpty(fileUri))
            {
                _result.Image = new ImageInfo();
                _result.Image.ImageUri = fileUri;
                _result.Image.ImageData = DownloadFileHeaders(fileUri);  // Hack to pass data to GenerateStaticHashCode
                _result.Image.HasImageData = true;

                _result.GenerateStaticHashCode();
                _result.Image.ImageData = null;
            }
            return _result;
        }
        #endregion
        #region Customer
        /// <summary>
        /// Maps a customer row. Status goes through GetValue, so a one-character string column is
        /// read as that character's code, and DBNull gives a null status.
        /// </summary>
        public Customer CreateCustomer(DbDataReader reader)
        {
            return new Customer
            {
                Id = GetString(reader, "Id"),
                CustomerGroupId = GetString(reader, "GroupId"),
                Email = GetString(reader, "Email"),
                Password = GetString(reader, "Password"),
                Status = GetValue<CustomerStatus?>(reader, "Status"),
            };
        }

        /// <summary>
        /// Maps an address row. The two default flags read DBNull as false, because
        /// GetValue&lt;bool&gt; returns default(bool).
        /// </summary>
        public CustomerAddress CreateCustomerAddress(DbDataReader reader)
        {
            return new CustomerAddress
            {
                Id = GetString(reader, "Id"),
                CustomerId = GetString(reader, "CustomerId"),
                FirstName = GetString(reader, "FirstName"),
                LastName = GetString(reader, "LastName"),
                Phone = GetString(reader, "Phone"),
                Fax = GetString(reader, "Fax"),
                Company = GetString(reader, "Company"),
                AddressLine1 = GetString(reader, "AddressLine1"),
                AddressLine2 = GetString(reader, "AddressLine2"),
                City = GetString(reader, "City"),
                StateCode = GetString(reader, "StateCode"),
                StateName = GetString(reader, "StateName"),
                CountryCode = GetString(reader, "CountryCode"),
                CountryName = GetString(reader, "CountryName"),
                VatNumber = GetString(reader, "VatNumber"),
                IsDefaultBillingAddress = GetValue<bool>(reader, "IsDefaultBillingAddress"),
                IsDefaultShippingAddress = GetValue<bool>(reader, "IsDefaultShippingAddress"),
            };
        }

        #endregion

        #region OptionGroup
        /// <summary>
        /// Type is a non-nullable enum, so a DBNull column gives the enum's zero value rather than
        /// null.
        /// </summary>
        public OptionGroup CreateOptionGroup(DbDataReader reader)
        {
            return new OptionGroup
            {
                Id = GetString(reader, "Id"),
                Name = ToLocalizableString(GetString(reader, "Name")),
                Type = GetValue<OptionGroupType>(reader, "Type"),
            };
        }

        /// <summary>
        /// Maps an option row. PriceModifierType falls back to its zero enum value on DBNull, while
        /// PriceModifierValue and SortIndex stay null.
        /// </summary>
        public SummerCart.SynchronizationService.Entities.Option CreateOption(DbDataReader reader)
        {
            return new SummerCart.SynchronizationService.Entities.Option
            {
                Id = GetString(reader, "Id"),
                OptionGroupId = GetString(reader, "OptionGroupId"),
                Name = ToLocalizableString(GetString(reader, "Name")),
                PriceModifierType = GetValue<OptionPriceModifierType>(reader, "PriceModifierType"),
                PriceModifierValue = GetValue<decimal?>(reader, "PriceModifierValue"),
                IsRequired = GetValue<bool>(reader, "IsRequired"),
                SortIndex = GetValue<int?>(reader, "SortIndex"),
            };
        }
        #endregion

        #region ProductClass
        /// <summary>
        /// Builds the name directly with the sync language, which is the same thing
        /// ToLocalizableString does.
        /// </summary>
        public ProductClass CreateProductClass(DbDataReader reader)
        {
            return new ProductClass
            {
                Id = GetString(reader, "Id"),
                Name = new LocalizableString(Program.parameters.SyncLanguage, GetString(reader, "Name"))
            };
        }

        /// <summary>
        /// Maps an attribute row. The enum columns are nullable and stay null on DBNull, while
        /// every bool flag falls back to false.
        /// </summary>
        public SummerCart.SynchronizationService.Entities.Attribute CreateAttribute(DbDataReader reader)
        {
            return new SummerCart.SynchronizationService.Entities.Attribute
            {
                Id = GetString(reader, "Id"),
                Code = GetString(reader, "Code"),
                Name = ToLocalizableString(GetString(reader, "Name")),
                Unit = ToLocalizableString(GetString(reader, "Unit")),
                Type = GetValue<AttributeType?>(reader, "Type"),
                Validator = GetValue<AttributeValidator?>(reader, "Validator"),
                IsFilterable = GetValue<bool>(reader, "IsFilterable"),
                FilterWidget = GetValue<AttributeFilterWidget?>(reader, "FilterWidget"),
                FilterWidgetShowCounts = GetValue<bool>(reader, "FilterWidgetShowCounts"),
                FilterWidgetHideIrrelevant = GetValue<bool>(reader, "FilterWidgetHideIrrelevant"),
                IsSearchable = GetValue<bool>(reader, "IsSearchable"),
                IsComparable = GetValue<bool>(reader, "IsComparable"),
                ApplyToAllProducts = GetValue<bool>(reader, "ApplyToAllProducts"),
                ShowAfterDescription = GetValue<bool>(reader, "ShowAfterDescription"),
                ShowInTab = GetValue<bool>(reader, "ShowInTab"),
                SortIndex = GetValue<int?>(reader, "SortIndex"),
            };
        }

        /// <summary>
        /// Color is always set to null; no colour column is read.
        /// </summary>
        public AttributeOption CreateAttributeOption(DbDataReader reader)
        {
            return new AttributeOption
            {
                Id = GetString(reader, "Id"),
                AttributeId = GetString(reader, "AttributeId"),
                DisplayText = ToLocalizableString(GetString(reader, "DisplayText")),
                Color = null,
                SortIndex = GetValue<int?>(reader, "SortIndex"),
            };
        }

        /// <summary>
        /// From and To are non-nullable ints, so DBNull bounds become 0, and a non-numeric value
        /// throws ArgumentException from GetValue.
        /// </summary>
        public AttributeInterval CreateAttributeInterval(DbDataReader reader)
        {
            return new AttributeInterval
            {
                Id = GetString(reader, "Id"),
                AttributeId = GetString(reader, "AttributeId"),
                Name = ToLocalizableString(GetString(reader, "Name")),
                From = GetValue<int>(reader, "From"),
                To = GetValue<int>(reader, "To"),
                SortIndex = GetValue<int?>(reader, "SortIndex"),
            };
        }

        /// <summary>
        /// Maps a link row between a product class and an attribute, with no conversion beyond
        /// DBNull to null.
        /// </summary>
        public ProductClassXAttribute CreateProductClassXAttribute(DbDataReader reader)
        {
            return new ProductClassXAttribute
            {
                Id = GetString(reader, "Id"),
                ProductClassId = GetString(reader, "ProductClassId"),
                AttributeId = GetString(reader, "AttributeId")
            };
        }

        /// <summary>
        /// Maps a product row. It adds a converted price, an entry date with fallbacks, a detailed
        /// description read from a text file named after the product code, and a quantity that is
        /// never null. Id must be an integer string whenever a VAT conversion is needed, because
        /// GetProductPrice looks the product up by that number.
        /// </summary>
        public Product CreateProduct(DbDataReader reader)
        {
            var _entity = new Product
            {
                Id = GetString(reader, "Id"),
                ProductClassId = GetString(reader, "ProductClassId"),
                Code = GetString(reader, "Code"),
                Name = new LocalizableString(Program.parameters.SyncLanguage, GetString(reader, "Name")),
                CategoryId = GetString(reader, "CategoryId"),
                ManufacturerId = GetString(reader, "ManufacturerId"),
                IsActive = GetValue<bool?>(reader, "IsActive"),
                Price = GetProductPrice(GetString(reader, "Id"), GetValue<decimal?>(reader, "Price")),
                Weight = GetValue<decimal?>(reader, "Weight"),
                Quantity = GetValue<int?>(reader, "Quantity"),
                Description = new LocalizableString(Program.parameters.SyncLanguage, GetString(reader, "Description")),
            };
            // The same name and description texts are also stored under the "EN" key, next to the
            // sync language entry set by the constructor.
            _entity.Name.Add("EN", GetString(reader, "Name"));
            _entity.Description.Add("EN", GetString(reader, "Description"));
            Object dt_reader = reader["EntryDate"];
            // A missing entry date and an unparsable one both fall back to the current local time.
            // DateTime.Parse uses the current culture, so the stored text must match that
            // culture's date format.
            if (dt_reader == DBNull.Value)
            {
                _entity.EntryDate = DateTime.Now;
            }
            else
            {
                try
                {
                    _entity.EntryDate = DateTime.Parse(dt_reader.ToString());
                }
                catch (Exception ex)
                {
                    _entity.EntryDate = _entity.EntryDate = DateTime.Now;
                }
            }
            // The description lookup uses Code, not Id. A product with code "A100" reads
            // "A100.txt" from the text folder.
            _entity.DetailedDescription = GetProductDescription(_entity.Code);

            // A DBNull quantity is sent as 0 rather than null.
            if (!_entity.Quantity.HasValue) _entity.Quantity = 0;
            return _entity;
        }

        /// <summary>
        /// Reads "&lt;full SyncTextFolder path&gt;\&lt;code&gt;.txt" as the description for the
        /// sync language. A missing file, or an exception that is logged, gives an empty
        /// LocalizableString, so the method never returns null.
        /// </summary>
        private LocalizableString GetProductDescription(string code)
        {
            string path = "";
            try
            {
                path = Path.GetFullPath(Program.parameters.SyncTextFolder) + "\\" + code + ".txt";
                if (File.Exists(path)) return new LocalizableString(Program.parameters.SyncLanguage, File.ReadAllText(path));
            }
            catch (Exception ex)
            {
                Log.ErrorException(string.Format("Exception occured while reading text data {0}", ex.Message), ex);
            }
            return new LocalizableString(Program.parameters.SyncLanguage, "");
        }

        private decimal? GetProductPrice(string Id, decimal? price_)
        {
            double price = Convert.ToDouble(price_);
            if (WHPro.config.VATPrice == true && Program.parameters.SyncUsePriceWithVAT == true)
                return (decimal)price;
            else if (WHPro.config.VATPrice == false && Program.parameters.SyncUsePriceWithVAT == true)
            {
                // Find positions WHPro.goods on the product, so the Good read on the next line is
                // that product's record.
                WHPro.goods.Find(Convert.ToInt32(Id));
                price *= (1 + WHPro.goods.Good.VATValue);
                return (decimal)price;
            }
            else if (WHPro.config.VATPrice == true && Program.parameters.SyncUsePriceWithVAT == false)
            {
                WHPro.goods.Find(Convert.ToInt32(Id));
                price /= (1 + WHPro.goods.Good.VATValue);
                return (decimal)price;
            }
            return (decimal)price;
        }

        /// <summary>
        /// Adds one customer group price to a product's wholesale tier. Rows are grouped by
        /// Quantity, and a new tier is created the first time a quantity appears. The product must
        /// already be in catalog.Products, or the row is ignored. For example, rows (P1, retail,
        /// 10, 9.5) and (P1, vip, 10, 9.0) end in a single tier for quantity 10 holding two group
        /// prices. A repeated row adds a second entry for the same group.
        /// </summary>
        public void UpdateProductWholesalePrices(DbDataReader reader, Catalog catalog)
        {
            var productId = GetString(reader, "ProductId");
            var customerGroupId = GetString(reader, "CustomerGroupId");
            var quantity = GetValue<int>(reader, "Quantity");
            var price = GetValue<decimal>(reader, "Price");

            var product = catalog.Products.FindById(productId);
            if (product == null)
                return;

            var wholesalePrices = product.WholesalePrices.FirstOrDefault(e => e.Quantity == quantity);
            if (wholesalePrices == null)
            {
                wholesalePrices = new ProductWholesalePrices
                {
                    Quantity = quantity,
                };

                product.WholesalePrices.Add(wholesalePrices);
            }

            wholesalePrices.CustomerGroupPrices.Add(new CustomerGroupPrice
            {
                CustomerGroupId = customerGroupId,
                Price = price,
            });
        }
        /// <summary>
        /// Builds one product image from a local file named by the ImageUri column. The file's
        /// bytes are set only while GenerateStaticHashCode runs and are then cleared, so the bytes
        /// stored for the entity come later from UpdateProductImageData. If the file is missing,
        /// the image keeps its URI with HasImageData left unset.
        /// </summary>
        public ProductImage CreateProductImage(DbDataReader reader)
        {
            var _productImage = new ProductImage
            {
                Id = GetString(reader, "Id"),
                ProductId = GetString(reader, "ProductId"),
                OriginalImage = new ImageInfo(),
                IsDefaultImage = GetValue<bool>(reader, "IsDefaultImage"),
                SortIndex = GetValue<int?>(reader, "SortIndex")
            };

            string photo_name = GetString(reader, "ImageUri");
            byte[] img = GetImageRawData(GetString(reader, "ImageUri"));

            if (img == null)
            {
                _productImage.OriginalImage.ImageUri = photo_name;
            }
            else
            {
                _productImage.OriginalImage.ImageUri = photo_name;
                _productImage.OriginalImage.ImageData = img;
                _productImage.OriginalImage.HasImageData = true; ;
            }

            _productImage.GenerateStaticHashCode();
            _productImage.OriginalImage.ImageData = null;
            return _productImage;
        }
        
        /// <summary>
        /// Builds the main image plus up to nine extra images found as files named
        /// "&lt;ImageUri&gt;-1" through "&lt;ImageUri&gt;-9". If the main file is missing, the
        /// result is empty and no extras are checked. An extra gets the Id "&lt;Id&gt;-&lt;n&gt;"
        /// and IsDefaultImage false, and it does not get a SortIndex. Each image is hashed while
        /// its bytes are set, and then the bytes are cleared.
        /// </summary>
        public static List<ProductImage> CreateProductImages(DbDataReader reader)
        {
            List<ProductImage> product_images = new List<ProductImage>();
            var _productImage = new ProductImage
            {
                Id = GetString(reader, "Id"),
                ProductId = GetString(reader, "ProductId"),
                OriginalImage = new ImageInfo(),
                IsDefaultImage = GetValue<bool>(reader, "IsDefaultImage"),
                SortIndex = GetValue<int?>(reader, "SortIndex")
            };

            string photo_name = GetString(reader, "ImageUri");
            byte[] img = GetImageRawData(GetString(reader, "ImageUri"));

            if (img == null)
            {
                return new List<ProductImage>();
            }
            else
            {
                _productImage.OriginalImage.ImageUri = photo_name;
                _productImage.OriginalImage.ImageData = img;
                _productImage.OriginalImage.HasImageData = true; ;
                _productImage.GenerateStaticHashCode();
                _productImage.OriginalImage.ImageData = null;
                product_images.Add(_productImage);
                if (_productImage.OriginalImage.HasImageData)
                {
                    // The loop covers suffixes 1 to 9. Gaps are skipped rather than ending the
                    // search, so files -1 and -4 alone still produce two extras.
                    for (int i = 1; i < 10; i++)
                    {
                        photo_name = GetString(reader, "ImageUri") + "-" +i.ToString();
                        img = GetImageRawData(photo_name);
                        // A file shorter than 2 bytes is treated as missing.
                        if (img == null || img.Length < 2) continue;
                        else
                        {
                            _productImage = new ProductImage
                            {
                                Id = GetString(reader, "Id") + "-" + i.ToString(),
                                ProductId = GetString(reader, "ProductId"),
                                OriginalImage = new ImageInfo(),
                                IsDefaultImage = false,
                            };
                            _productImage.OriginalImage.ImageUri = photo_name;
                            _productImage.OriginalImage.ImageData = img;
                            _productImage.OriginalImage.HasImageData = true; ;
                            _productImage.GenerateStaticHashCode();
                            _productImage.OriginalImage.ImageData = null;
                            product_images.Add(_productImage);
                        }
                    }
                }
            }
            return product_images;

        }

        /// <summary>
        /// Reloads the image bytes from the local folder using the URI kept since creation. Then it
        /// clears the URI, so the entity carries data instead of a path. If the file is gone,
        /// ImageData is null and HasImageData is false. Application.DoEvents lets the Windows Forms
        /// UI process pending messages between image loads.
        /// </summary>
        public void UpdateProductImageData(ProductImage productImage, DbDataReader reader)
        {
            Application.DoEvents();
            byte[] img = GetImageRawData(productImage.OriginalImage.ImageUri);

            productImage.OriginalImage.ImageUri = null;
            productImage.OriginalImage.ImageData = img;
            productImage.OriginalImage.HasImageData = (img == null) ? false : true;
        }


        /// <summary>
        /// Same reload as UpdateProductImageData, applied to a variant's OriginalImage.
        /// </summary>
        public void UpdateProductVariantImageData(ProductVariant productVariant, DbDataReader reader)
        {
            Application.DoEvents();
            byte[] img = GetImageRawData(productVariant.OriginalImage.ImageUri);

            productVariant.OriginalImage.ImageUri = null;
            productVariant.OriginalImage.ImageData = img;
            productVariant.OriginalImage.HasImageData = (img == null) ? false : true;
        }

        /// <summary>
        /// Maps a product file row. FileSize reads DBNull as 0, and a non-numeric value throws
        /// ArgumentException.
        /// </summary>
        public ProductFile CreateProductFile(DbDataReader reader)
        {
            var _file = new ProductFile
            {
                Id = GetString(reader, "Id"),
                ProductId = GetString(reader, "ProductId"),
                FileUri = GetString(reader, "FileUri"),
                OriginalName = GetString(reader, "OriginalName"),
                DisplayName = GetString(reader, "DisplayName"),
                FileSize = GetValue<int>(reader, "FileSize"),
                Extension = GetString(reader, "Extension"),
                SortIndex = GetValue<int?>(reader, "SortIndex")
            };

            return _file;
        }

        /// <summary>
        /// Maps a variant row and its local image. The image bytes are set only while the hash is
        /// generated and then cleared, and UpdateProductVariantImageData loads them again later.
        /// Quantity is left null on DBNull, unlike CreateProduct, which turns it into 0.
        /// </summary>
        public ProductVariant CreateProductVariant(DbDataReader reader)
        {
            var _entity = new ProductVariant
            {
                Id = GetString(reader, "Id"),
                ProductId = GetString(reader, "ProductId"),
                Code = GetString(reader, "Code"),
                Price = GetValue<decimal?>(reader, "Price"),
                Weight = GetValue<decimal?>(reader, "Weight"),
                Quantity = GetValue<int?>(reader, "Quantity"),
                IsDefault = GetValue<bool>(reader, "IsDefault"),
            };

            string photo_name = GetString(reader, "ImageUri");
            byte[] img = GetImageRawData(GetString(reader, "ImageUri"));

            _entity.OriginalImage = new ImageInfo();
            if (img == null)
            {
                _entity.OriginalImage.ImageUri = photo_name;
            }
            else
            {
                _entity.OriginalImage.ImageUri = photo_name;
                _entity.OriginalImage.ImageData = img;
                _entity.OriginalImage.HasImageData = true; ;
            }

            _entity.GenerateStaticHashCode();
            _entity.OriginalImage.ImageData = null;

            return _entity;
        }
        /// <summary>
        /// Adds an option Id to a variant that is already in the catalog. Rows for unknown variants
        /// are dropped, and repeated rows add the same Id again.
        /// </summary>
        public void UpdateProductVariantOptions(DbDataReader reader, Catalog catalog)
        {
            var productVariantId = GetString(reader, "ProductVariantId");
            var optionId = GetString(reader, "OptionId");

            var productVariant = catalog.ProductVariants.FindById(productVariantId);
            if (productVariant != null)
                productVariant.Options.Add(optionId);
        }

        /// <summary>
        /// The option Id is lower-cased so it matches the Ids produced by CreateLocalOption, which
        /// lower-cases them as well.
        /// </summary>
        public void UpdateProductVariantLocalOptions(DbDataReader reader, Catalog catalog)
        {
            var productVariantId = GetString(reader, "ProductVariantId");
            var localoptionId = GetString(reader, "LocalOptionId").ToLower();

            var productVariant = catalog.ProductVariants.FindById(productVariantId);
            if (productVariant != null)
                productVariant.LocalOptions.Add(localoptionId);
        }

        /// <summary>
        /// Works like UpdateProductWholesalePrices but for variants: one tier per quantity, one
        /// group price added per row. The Id column is read but not stored on anything.
        /// </summary>
        public void UpdateProductVariantWholesalePrices(DbDataReader reader, Catalog catalog)
        {
            var id = GetString(reader, "Id");
            var productVariantId = GetString(reader, "ProductVariantId");
            var customerGroupId = GetString(reader, "CustomerGroupId");
            var quantity = GetValue<int>(reader, "Quantity");
            var price = GetValue<decimal>(reader, "Price");


            var productVariant = catalog.ProductVariants.FindById(productVariantId);
            if (productVariant == null)
                return;

            var wholesalePrices = productVariant.WholesalePrices.FirstOrDefault(e => e.Quantity == quantity);
            if (wholesalePrices == null)
            {
                wholesalePrices = new ProductVariantWholesalePrices
                {
                    Quantity = quantity,
                };

                productVariant.WholesalePrices.Add(wholesalePrices);
            }

            wholesalePrices.CustomerGroupPrices.Add(new CustomerGroupPrice
            {
                CustomerGroupId = customerGroupId,
                Price = price,
            });
        }

        /// <summary>
        /// Maps a related product row. A DBNull SortIndex stays null.
        /// </summary>
        public RelatedProduct CreateRelatedProduct(DbDataReader reader)
        {
            var _entity = new RelatedProduct
            {
                Id = GetString(reader, "Id"),
                ProductId = GetString(reader, "ProductId"),
                RelatedProductId = GetString(reader, "RelatedProductId"),
                SortIndex = GetValue<int?>(reader, "SortIndex"),
            };

            return _entity;
        }
        /// <summary>
        /// Получить нужную картинку из папки
        /// </summary>
        /// <param name="imagePath">Код картинки из базы данных</param>
        /// <returns></returns>
        private static byte[] GetImageRawData(string imagePath)
        {
            try
            {
                imagePath = Path.GetFullPath(Program.parameters.SyncImageFolder) + "\\" + imagePath + ".jpg";

                if (File.Exists(imagePath))
                    return File.ReadAllBytes(imagePath);
            }
            catch (Exception ex)
            {
                Log.ErrorException(string.Format("Exception occured while reading image data {0}", ex.Message), ex);
            }

            return null;
        }

        /// <summary>
        /// Reads "&lt;name&gt;.txt" from the image folder, not the text folder. Unlike
        /// GetImageRawData, it returns an empty array instead of null when the file is missing or
        /// reading fails.
        /// </summary>
        private static byte[] ReadAllBytes(string fileName)
        {
            try
            {
                fileName = Path.GetFullPath(Program.parameters.SyncImageFolder) + "\\" + fileName + ".txt";

                if (File.Exists(fileName))
                    return File.ReadAllBytes(fileName);
            }
            catch (Exception ex)
            {
                Log.ErrorException(string.Format("Exception occured while reading product data {0}", ex.Message), ex);
            }

            return new byte[] { };
        }

        /// <summary>
        /// Maps an attribute value row. AttributeOptionId and Value both come through as strings,
        /// or null when DBNull.
        /// </summary>
        public ProductAttributeValue CreateProductAttributeValue(DbDataReader reader)
        {
            var _entity = new ProductAttributeValue
            {
                Id = GetString(reader, "Id"),
                ProductId = GetString(reader, "ProductId"),
                AttributeId = GetString(reader, "AttributeId"),
                AttributeOptionId = GetString(reader, "AttributeOptionId"),
                Value = GetString(reader, "Value"),
            };

            return _entity;
        }

        /// <summary>
        /// Adds the row's option group Id to a product that is already in the catalog, and skips
        /// rows for unknown products.
        /// </summary>
        public void UpdateProductOptionGroups(DbDataReader reader, Catalog catalog)
        {
            var productId = GetString(reader, "ProductId");
            var product = catalog.Products.FindById(productId);
            if (product != null)
                product.OptionGroups.Add(GetString(reader, "OptionGroupId"));
        }

        /// <summary>
        /// Maps a bundle row. A DBNull Quantity becomes 0.
        /// </summary>
        public BundleProduct CreateBundleProduct(DbDataReader reader)
        {
            return new BundleProduct
            {
                Id = GetString(reader, "Id"),
                ProductId = GetString(reader, "ProductId"),
                SubProductId = GetString(reader, "SubProductId"),
                Quantity = GetValue<int>(reader, "Quantity")
            };
        }

        public LocalOptionGroup CreateLocalOptionGroup(DbDataReader reader)
        {
            return new LocalOptionGroup
            {
                Id = GetString(reader, "Id"),
                ProductId = GetString(reader, "ProductId"),
                Name = new LocalizableString(Program.parameters.SyncLanguage, GetString(reader, "Name")),
                Type = GetValue<OptionGroupType>(reader, "Type"),
                SortIndex = GetValue<int?>(reader, "SortIndex"),
            };
        }

        /// <summary>
        /// The Id is lower-cased, so a DBNull Id throws here: GetString returns null and ToLower is
        /// called on it. UpdateProductVariantLocalOptions lower-cases its Ids the same way so the
        /// two match.
        /// </summary>
        public LocalOption CreateLocalOption(DbDataReader reader)
        {
            return new LocalOption
            {
                Id = GetString(reader, "Id").ToLower(),
                LocalOptionGroupId = GetString(reader, "LocalOptionGroupId"),
                Name = new LocalizableString(Program.parameters.SyncLanguage, GetString(reader, "Name")),
                PriceModifierType = GetValue<OptionPriceModifierType>(reader, "PriceModifierType"),
                PriceModifierValue = GetValue<decimal?>(reader, "PriceModifierValue"),
                IsRequired = GetValue<bool>(reader, "IsRequired"),
                SortIndex = GetValue<int?>(reader, "SortIndex"),
            };
        }
        #endregion

        #region Order

        /// <summary>
        /// The OrderId column is read twice, as the string Id and as the integer SummerCartId. A
        /// non-numeric OrderId therefore throws ArgumentException from GetValue.
        /// </summary>
        public SummerCart.SynchronizationService.Entities.Order CreateOrder(DbDataReader reader)
        {
            return new Order
            {
                Id = GetString(reader, "OrderId"),
                SummerCartId = GetValue<int>(reader, "OrderId"),
                OrderStatusId = GetValue<int>(reader, "OrderStatusId"),
            };
        }
        #endregion



        /// <summary>
        /// Wraps a value in a LocalizableString under the configured sync language only.
        /// </summary>
        private LocalizableString ToLocalizableString(string value)
        {
            return new LocalizableString(Program.parameters.SyncLanguage, value);
        }

        /// <summary>
        /// Returns null for DBNull and the value's ToString otherwise, so numbers and dates arrive
        /// in their default text form.
        /// </summary>
        private static string GetString(DbDataReader reader, string field)
        {
            var value = reader[field];
            return value == DBNull.Value
                ? null
                : value.ToString();
        }

        private static T GetValue<T>(DbDataReader reader, string field)
        {
            return GetValue<T>(reader, field, default(T));
        }

        /// <summary>
        /// Converts a column to T. DBNull gives defaultValue. Enums are built from the raw value,
        /// except that string values are first replaced by the code of their first character, so
        /// "B" becomes 66 before Enum.ToObject. Other types go through Convert.ChangeType on the
        /// type underneath Nullable. Any failure, including an empty string for an enum, is
        /// rethrown as ArgumentException naming the type, the field and the value.
        /// </summary>
        private static T GetValue<T>(DbDataReader reader, string field, T defaultValue)
        {
            var value = reader[field];
            var underlyingType = GetUnderlyingType<T>();

            try
            {
                if (value == DBNull.Value)
                {
                    return defaultValue;
                }
                
                if (underlyingType.IsEnum)
                {
                    if(value.GetType().Name.Contains("String")) 
                    {
                        // The char is cast to byte, so only its low byte is kept before being
                        // widened to int.
                        value = Convert.ToInt32((byte)value.ToString()[0]);
                    }
                    return (T)Enum.ToObject(underlyingType, value);
                }
                return (T)Convert.ChangeType(value, underlyingType);
            }
            catch (Exception ex)
            {
                var message = string.Format("GetValue<{0}> failed for field {1} with value '{2}'.",
                    typeof(T), field, value);
                throw new ArgumentException(message, ex);
            }
        }

        /// <summary>
        /// Convert.ChangeType cannot target Nullable&lt;T&gt;, so the type underneath is returned
        /// instead, for example int for int?. Other types come back unchanged.
        /// </summary>
        private static Type GetUnderlyingType<T>()
        {
            var type = typeof(T);
            return type.IsGenericType && type.GetGenericTypeDefinition().Equals(typeof(Nullable<>))
                ? new NullableConverter(type).UnderlyingType
                : type;
        }

        /// <summary>
        /// Downloads the whole resource with WebClient and disposes the client afterwards. Any
        /// failure is logged as a warning and gives null, so callers store null image data instead
        /// of failing the sync.
        /// </summary>
        private byte[] DownloadFile(string fileUri)
        {
            try
            {
                using (WebClient wc = new WebClient())
                {
                    return wc.DownloadData(fileUri);
                }
            }
            catch (Exception ex)
            {
                Log.WarnException(string.Format("Failed to download data from '{0}'. {1}", fileUri, ex.Message), ex);
                return null;
            }
        }

        /// <summary>
        /// Sends a HEAD request with a 4000 ms timeout and returns the UTF-8 bytes of
        /// "ContentLength;ContentType;LastModified". Any change to one of the remote file's headers
        /// changes these bytes without the body being downloaded. A timeout or an error is logged
        /// as a warning and returns null.
        /// </summary>
        private byte[] DownloadFileHeaders(string fileUri)
        {
            try
            {
                var req = (HttpWebRequest)WebRequest.Create(fileUri);
                req.Timeout = 4000;
                req.Method = WebRequestMethods.Http.Head;

                using (var resp = (HttpWebResponse)req.GetResponse())
                {
                    string result = string.Format("{0};{1};{2}", resp.ContentLength, resp.ContentType, resp.LastModified);
                    return Encoding.UTF8.GetBytes(result);
                }
            }
            catch (Exception ex)
            {
                Log.WarnException(string.Format("Failed to download headers from '{0}'. {1}", fileUri, ex.Message), ex);
                return null;
            }
        }
    }
}

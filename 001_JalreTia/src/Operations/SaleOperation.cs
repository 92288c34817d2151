/*
 * Wraps the shared whPro.sale object so a caller can start a sale for a partner and an object,
 * fill its rows from TGood items, record payments and save it. The constructor replaces
 * whPro.sale. Init sets the operator, partner, object and price group on it. The AddRow overloads,
 * Payment and Save then all read and write that same object, so Init has to run before any rows
 * are added. Save validates, fills in a document number and a default payment when none exists,
 * then passes control to whPro.sale.Save.
 */
using System;
using Telbebex.Common.CommonModule;
using System.Data;
using JalreTia.Managers;
using Telbebex.Operations;
using Telbebex.Setup;
using Telbebex.Database;
using System.Windows.Forms;
using JalreTia.Operations;

namespace JalreTia.Operations
{
    public class SaleOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init and read by the two- and three-argument AddRow overloads through
        /// partner.Discount, so calling them before Init throws on a null partner.
        /// </summary>
        TPartner partner;
        TObject obj;
        /// <summary>
        /// When true, both Save methods skip creating the default payment. Each resets it to false
        /// before calling whPro.sale.Save, so it covers a single save.
        /// </summary>
        public bool EditMode = false;

        /// <summary>
        /// Gives whPro.sale.InvalidData only after the last Save failed validation. hasErrorInfo is
        /// reset at the start of each Save, so a later passing attempt makes this null again.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo) return whPro.sale.InvalidData;
                else return null;
            }
        }

        public override operations baseOperation { get { return whPro.sale; } }

        /// <summary>
        /// Assigns a new Sale of type TOperType.otSale to whPro.sale, replacing any sale already
        /// held there; dbApp is passed for both of the first two arguments.
        /// </summary>
        public SaleOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            whPro.sale = new Sale(whPro.dbApp, whPro.dbApp, whPro.config, TOperType.otSale);
        }

        /// <summary>
        /// Returns false only when whPro.sale is null. ClearOperation is called before the IDs are
        /// assigned, so the new header values are written after whatever it resets.
        /// </summary>
        public Boolean Init(TPartner Partner, TObject Obj)
        {
            if (whPro.sale == null) return false;
            partner = Partner;
            obj = Obj;
            whPro.sale.ClearOperation();
            whPro.sale.OperatorID = whPro.activeUser.ID;
            whPro.sale.PartnerID = partner.ID;
            whPro.sale.ObjectID = obj.ID;
            // The partner and obj fields are passed by ref, so SetDisplayPriceOut may replace
            // them. This call must come before the next line, which reads goods.DisplayPriceOut.
            whPro.SetDisplayPriceOut(ref partner, ref obj);
            whPro.sale.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;
            return true;
        }

        /// <summary>
        /// Takes the sale price from whPro.GetPriceOut(item), the cost from item.PriceIn and the
        /// discount from the partner set by Init.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {

            OperationData rowData = new OperationData();
            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            // Each row gets ratio 1 and currency ID 1 at rate 1 with an empty currency name,
            // whatever the item itself holds.
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = partner.Discount;
            rowData.PriceIn = item.PriceIn;
            rowData.PriceOut = whPro.GetPriceOut(item);
            rowData.VATValue = item.VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            // PriceOut2 is always copied as FixedPrice, but IsFixedPrice is true only for items of
            // type gtFixedPrice.
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.gtFixedPrice;
            // A table holding exactly one row whose GoodID is 0 is treated as an empty placeholder
            // and overwritten at index 0. With 0 rows, two or more rows, or one row with GoodID 5,
            // the row is appended instead. The cast needs GoodID to hold a boxed int.
            if (
                whPro.sale.OperationTable.Rows.Count == 1 &&
                (int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.sale.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.sale.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Same as the two-argument overload except that PriceOut comes from price instead of
        /// GetPriceOut; the discount still comes from the partner.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {

            OperationData rowData = new OperationData();
            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = partner.Discount;
            rowData.PriceIn = item.PriceIn;
            rowData.PriceOut = price;
            rowData.VATValue = item.VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.gtFixedPrice;
            if (
                whPro.sale.OperationTable.Rows.Count == 1 &&
                (int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.sale.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.sale.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Takes the discount from the argument, so this overload and the ones below do not read
        /// the partner field.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {

            OperationData rowData = new OperationData();
            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = discount;
            rowData.PriceIn = item.PriceIn;
            rowData.PriceOut = price;
            rowData.VATValue = item.VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.gtFixedPrice;
            if (
                whPro.sale.OperationTable.Rows.Count == 1 &&
                (int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.sale.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.sale.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Also uses priceIn as the purchase price instead of item.PriceIn.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData rowData = new OperationData();
            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = discount;
            rowData.PriceIn = priceIn;
            rowData.PriceOut = priceOut;
            rowData.VATValue = item.VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.gtFixedPrice;
            if (
                whPro.sale.OperationTable.Rows.Count == 1 &&
                (int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.sale.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.sale.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Also uses the VATValue argument instead of item.VATValue, so every price field is caller
        /// supplied while the identity fields still come from item.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData rowData = new OperationData();
            rowData.GoodID = item.ID;
            rowData.Code = item.Code;
            rowData.Barcode1 = item.BarCode1;
            rowData.Catalog1 = item.Catalog1;
            rowData.Name = item.Name;
            rowData.Measure = item.Measure1;
            rowData.Ratio = 1;
            rowData.Quantity = qtty;
            rowData.Discount = discount;
            rowData.PriceIn = priceIn;
            rowData.PriceOut = priceOut;
            rowData.VATValue = VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.gtFixedPrice;
            if (
                whPro.sale.OperationTable.Rows.Count == 1 &&
                (int)whPro.sale.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.sale.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.sale.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Save Sale.
        /// </summary>
        /// <returns>True if save is successful.</returns>
        public override Boolean Save()
        {
            // Returns true only when validation and whPro.sale.Save both succeed. A
            // ConcurrencyException yields false silently; any other exception is registered with
            // Logger and also yields false.
            try
            {
                hasErrorInfo = false;
                // A failed validation registers the localized IncompatibleDatabaseSettings text
                // and sets hasErrorInfo, so InvalidData exposes the details.
                if (whPro.sale.Validate())
                {
                    // Computed even when DocNumber is already set, because the same value is
                    // passed to InitPayment below.
                    int supposedNextAcct = whPro.sale.GetSupposedNextAcct();
                    if (whPro.sale.DocNumber == 0) whPro.sale.DocNumber = supposedNextAcct;

                    // If the opearation has payments, set the sum of the first payment to the total sum
                    if (whPro.sale.Options.HasPayment && !EditMode)
                    {
                        // A default payment is created only when no payment rows exist, so rows
                        // added earlier through Payment are kept. The new last row gets the whole
                        // SumToPay with type 1.
                        if (whPro.sale.Payment == null || whPro.sale.Payment.PaymentTable.Rows.Count == 0)
                        {
                            whPro.sale.InitPayment(true, supposedNextAcct);
                            int index = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
                            whPro.sale.Payment.PaymentTable.Rows[index]["Qtty"] = whPro.sale.SumToPay;
                            whPro.sale.Payment.PaymentTable.Rows[index]["Type"] = 1;
                        }
                    }
                    // Reset before whPro.sale.Save runs, so EditMode is false afterwards even if
                    // that save returns false or throws.
                    EditMode = false;
                    if (whPro.sale.Save())
                    {
                        return true;
                    }
                }
                else
                {
                    Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"));
                    hasErrorInfo = true;
                }
            }
            catch (ConcurrencyException)
            {
            }
            catch (Exception ex)
            {
                Logger.RegisterMessage(this, ex);
            }
            return false;

        }

        /// <summary>
        /// Adds one payment line of the given type and amount, and always returns true. The first
        /// call creates the table through InitPayment and fills its last row; later calls copy the
        /// last row into a new row and overwrite its amount and type. For example, Payment(t1, 30)
        /// then Payment(t2, 70) leaves rows of 30 and 70, which Save keeps because rows already
        /// exist.
        /// </summary>
        public override Boolean Payment(TPaymentType paymentType, double value)
        {
            // Filling DocNumber here means a later Save, which only sets it when it is 0, keeps
            // this number.
            int supposedNextAcct = whPro.sale.GetSupposedNextAcct();
            if (whPro.sale.DocNumber == 0) whPro.sale.DocNumber = supposedNextAcct;

            int index;
            if (whPro.sale.Payment == null || whPro.sale.Payment.PaymentTable.Rows.Count == 0)
            {
                whPro.sale.InitPayment(true, supposedNextAcct);
                index = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
            }
            else
            {
                index = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
                DataRow selectedRow = whPro.sale.Payment.PaymentTable.Rows[index];
                // Rows.Add with ItemArray copies every column of the last row into the new one,
                // including columns not overwritten below.
                whPro.sale.Payment.PaymentTable.Rows.Add(selectedRow.ItemArray);
                index = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
            }
            whPro.sale.Payment.PaymentTable.Rows[index]["Qtty"] = value;
            whPro.sale.Payment.PaymentTable.Rows[index]["Type"] = paymentType;

            return true;
        }

        /// <summary>
        /// Save Sale.
        /// </summary>
        /// <returns>True if save is successful.</returns>
        public Boolean Save(int paymentType)
        {
            // Differs from Save() in three ways. InitPayment is called whenever a payment applies,
            // even if Payment already created rows. The payment type comes from the argument
            // instead of 1. Exceptions other than ConcurrencyException are rethrown to the caller
            // instead of registered.
            try
            {
                hasErrorInfo = false;
                if (whPro.sale.Validate())
                {
                    int supposedNextAcct = whPro.sale.GetSupposedNextAcct();
                    if (whPro.sale.DocNumber == 0) whPro.sale.DocNumber = supposedNextAcct;

                    // If the opearation has payments, set the sum of the first payment to the total sum
                    if (whPro.sale.Options.HasPayment && !EditMode)
                    {
                        // The amount and type are written to whichever row is last after
                        // InitPayment.
                        whPro.sale.InitPayment(true, supposedNextAcct);
                        int index = whPro.sale.Payment.PaymentTable.Rows.Count - 1;
                        whPro.sale.Payment.PaymentTable.Rows[index]["Qtty"] = whPro.sale.SumToPay;
                        whPro.sale.Payment.PaymentTable.Rows[index]["Type"] = paymentType;
                    }
                    EditMode = false;
                    if (whPro.sale.Save())
                    {
                        return true;
                    }
                }
                else
                {
                    Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"));
                    hasErrorInfo = true;
                }
            }
            catch (ConcurrencyException)
            {
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return false;

        }

        /// <summary>
        /// Only whPro.sale is cleared; partner, obj and EditMode keep their values.
        /// </summary>
        public override void Clear()
        {
            whPro.sale.ClearOperation();
        }
    }
}

/*
 * Wraps the shared whPro.waste object so a caller can record a waste document for a partner and an
 * object. The constructor replaces whPro.waste, and Init sets the header and the price group. The
 * AddRow overloads build rows the same way as for a sale, using the partner's discount when none
 * is given. Save validates, always assigns the next document number, adds a default payment when
 * the options require one, and shows a message box when validation fails. Payment returns false.
 */
using System;
using Telbebex.Common.CommonModule;
using JalreTia.Managers;
using Telbebex.Operations;
using Telbebex.Setup;
using System.Windows.Forms;
using JalreTia.Operations;

namespace JalreTia.Operations
{
    public class WasteOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init. The two- and three-argument AddRow overloads read partner.Discount, so Init
        /// must come first.
        /// </summary>
        TPartner partner;
        TObject obj;

        /// <summary>
        /// Gives whPro.waste.InvalidData only while hasErrorInfo is set by a failed validation in
        /// Save.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                    return whPro.waste.InvalidData;
                else
                    return null;
            }
        }

        public override operations baseOperation { get { return whPro.waste; } }


        /// <summary>
        /// Assigns a new Waste to whPro.waste, replacing any earlier one; dbApp is passed for both
        /// of the first two arguments.
        /// </summary>
        public WasteOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            whPro.waste = new Waste(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        /// <summary>
        /// Returns false only when whPro.waste is null. ClearOperation is called before the IDs are
        /// assigned.
        /// </summary>
        public bool Init(TPartner Partner, TObject Obj)
        {
            if (whPro.waste == null) return false;
            partner = Partner;
            obj = Obj;
            whPro.waste.ClearOperation();
            whPro.waste.OperatorID = whPro.activeUser.ID;
            whPro.waste.PartnerID = partner.ID;
            whPro.waste.ObjectID = obj.ID;
            // The fields are passed by ref, so SetDisplayPriceOut can replace them.
            // DisplayPriceOut is read right after, so this call must come first.
            whPro.SetDisplayPriceOut(ref partner, ref obj);
            whPro.waste.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;
            return true;
        }

        /// <summary>
        /// Takes the price from whPro.GetPriceOut(item) and the discount from the partner; the
        /// ratio and currency are fixed at 1.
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
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.gtFixedPrice;
            // One row with GoodID 0 is overwritten in place. Zero rows, several rows, or one row
            // with a non-zero GoodID lead to an append.
            if (
                whPro.waste.OperationTable.Rows.Count == 1 &&
                (int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.waste.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.waste.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Same as the two-argument overload but with the caller's price; the discount still comes
        /// from the partner.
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
                whPro.waste.OperationTable.Rows.Count == 1 &&
                (int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.waste.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.waste.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// The discount comes from the argument, so from this overload on the partner field is not
        /// read.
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
                whPro.waste.OperationTable.Rows.Count == 1 &&
                (int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.waste.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.waste.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Also takes the purchase price from priceIn instead of item.PriceIn.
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
                whPro.waste.OperationTable.Rows.Count == 1 &&
                (int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.waste.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.waste.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Also takes the VAT value from the argument instead of item.VATValue.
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
                whPro.waste.OperationTable.Rows.Count == 1 &&
                (int)whPro.waste.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.waste.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.waste.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Save Waste.
        /// </summary>
        /// <returns>True if save is successful.</returns>
        public override Boolean Save()
        {
            // Returns true only if validation and whPro.waste.Save both succeed. Exceptions of any
            // type are caught and yield false with no message.
            try
            {
                hasErrorInfo = false;
                if (whPro.waste.Validate())
                {
                    int supposedNextAcct = whPro.waste.GetSupposedNextAcct();
                    // Any DocNumber already set is overwritten, unlike in the sale.
                    whPro.waste.DocNumber = supposedNextAcct;

                    // If the opearation has payments, set the sum of the first payment to the total sum
                    if (whPro.waste.Options.HasPayment)
                    {
                        // InitPayment is called without checking for existing rows. The last row
                        // afterwards receives the full SumToPay with type 1.
                        whPro.waste.InitPayment(true, supposedNextAcct);
                        int index = whPro.waste.Payment.PaymentTable.Rows.Count - 1;
                        whPro.waste.Payment.PaymentTable.Rows[index]["Qtty"] = whPro.waste.SumToPay;
                        whPro.waste.Payment.PaymentTable.Rows[index]["Type"] = 1;
                    }

                    if (whPro.waste.Save())
                    {
                        return true;
                    }
                }
                else
                {
                    // A modal message box with the localized IncompatibleDatabaseSettings text and
                    // the caption "waste" blocks until it is dismissed. hasErrorInfo then makes
                    // InvalidData return the details.
                    System.Windows.Forms.MessageBox.Show(GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"), "waste");
                    hasErrorInfo = true;
                }
            }
            catch (ConcurrencyException)
            {
            }
            catch (Exception)
            {
            }
            return false;

        }

        /// <summary>
        /// Only whPro.waste is cleared; the partner and obj fields keep their values until the next
        /// Init.
        /// </summary>
        public override void Clear()
        {
            whPro.waste.ClearOperation();
        }

        /// <summary>
        /// Waste takes no payments through this method; it changes nothing and returns false.
        /// </summary>
        public override bool Payment(TPaymentType paymentType, double value)
        {
            return false;
        }
    }
}

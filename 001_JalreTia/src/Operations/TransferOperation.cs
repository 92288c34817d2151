/*
 * Wraps the shared whPro.transfer object to move goods from a source object to a destination
 * object. The constructor replaces whPro.transfer. Init sets the operator, source and destination
 * IDs and the price group. The AddRow overloads fill rows with no partner discount, and Save
 * validates, numbers and stores the document. Payment always returns false; Save adds a payment
 * itself when the transfer's options call for one.
 */
using System;
using Telbebex.Common.CommonModule;
using JalreTia.Managers;
using Telbebex.Operations;

namespace JalreTia.Operations
{
    public class TransferOperation : WarehouseProOperation
    {
        TObject objSrc;
        TObject objDest;

        /// <summary>
        /// Gives whPro.transfer.InvalidData only after the last Save set hasErrorInfo through a
        /// failed validation.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo) return whPro.transfer.InvalidData;
                else return null;
            }
        }

        public override operations baseOperation { get { return whPro.transfer; } }

        /// <summary>
        /// Assigns a new Transfer to whPro.transfer, replacing any earlier one; dbApp is passed for
        /// both of the first two arguments.
        /// </summary>
        public TransferOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            whPro.transfer = new Transfer(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        /// <summary>
        /// Returns false only when whPro.transfer is null. The source object's ID goes to ObjectID
        /// and the destination's ID goes to ObjectToID.
        /// </summary>
        public bool Init(TObject ObjSrc, TObject ObjDest)
        {
            if (whPro.transfer == null) return false;
            objSrc = ObjSrc;
            objDest = ObjDest;
            whPro.transfer.ClearOperation();
            whPro.transfer.OperatorID = whPro.activeUser.ID;
            whPro.transfer.ObjectID = ObjSrc.ID;
            whPro.transfer.ObjectToID = ObjDest.ID;
            // Only the source object is passed to SetDisplayPriceOut. Its result is read on the
            // next line, so this call must come first.
            whPro.SetDisplayPriceOut(ref ObjSrc);
            whPro.transfer.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;
            return true;
        }

        /// <summary>
        /// The discount is always 0 here, and the price comes from whPro.GetPriceOut(item).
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
            rowData.Discount = 0;
            rowData.PriceIn = item.PriceIn;
            rowData.PriceOut = whPro.GetPriceOut(item);
            rowData.VATValue = item.VATValue;
            rowData.CurrencyID = 1;
            rowData.CurrencyRate = 1;
            rowData.Currency = "";
            rowData.IsRecipe = item.IsRecipe;
            rowData.FixedPrice = item.PriceOut2;
            rowData.IsFixedPrice = item.Type == GoodType.gtFixedPrice;
            // A single row whose GoodID is 0 is overwritten as a placeholder. Otherwise the row is
            // appended, so a table with one real row grows to two.
            if (
                whPro.transfer.OperationTable.Rows.Count == 1 &&
                (int)whPro.transfer.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.transfer.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.transfer.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Returns true only when validation and whPro.transfer.Save both succeed. Every exception,
        /// ConcurrencyException or any other, is caught and yields false with no message; a failed
        /// validation only sets hasErrorInfo.
        /// </summary>
        public override Boolean Save()
        {
            try
            {
                hasErrorInfo = false;
                if (whPro.transfer.Validate())
                {
                    int supposedNextAcct = whPro.transfer.GetSupposedNextAcct();
                    // The document number is always replaced by the supposed next one, even when
                    // DocNumber was already set.
                    whPro.transfer.DocNumber = supposedNextAcct;

                    // If the opearation has payments, set the sum of the first payment to the total sum
                    if (whPro.transfer.Options.HasPayment)
                    {
                        // InitPayment is called without checking for existing payment rows. The
                        // last row afterwards gets the full SumToPay with type 1.
                        whPro.transfer.InitPayment(true, supposedNextAcct);
                        int index = whPro.transfer.Payment.PaymentTable.Rows.Count - 1;
                        whPro.transfer.Payment.PaymentTable.Rows[index]["Qtty"] = whPro.transfer.SumToPay;
                        whPro.transfer.Payment.PaymentTable.Rows[index]["Type"] = 1;
                    }

                    if (whPro.transfer.Save())
                    {
                        return true;
                    }
                }
                else hasErrorInfo = true;
            }
            catch (ConcurrencyException)
            {
            }
            catch (Exception)
            {
            }
            return false;

        }

        public override void Clear()
        {
            whPro.transfer.ClearOperation();
        }

        /// <summary>
        /// Transfers take no payments through this method; it changes nothing and returns false.
        /// </summary>
        public override bool Payment(TPaymentType paymentType, double value)
        {
            return false;
        }

        /// <summary>
        /// Delegates to the four-argument overload with discount 0, so both paths build the same
        /// row.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            AddRow(item, qtty, price, 0);
        }

        /// <summary>
        /// Uses the given price and discount but still takes PriceIn and VATValue from item.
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
                whPro.transfer.OperationTable.Rows.Count == 1 &&
                (int)whPro.transfer.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.transfer.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.transfer.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Also uses priceIn instead of item.PriceIn.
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
                whPro.transfer.OperationTable.Rows.Count == 1 &&
                (int)whPro.transfer.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.transfer.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.transfer.AddOperationRow(rowData);
            }
        }

        /// <summary>
        /// Also uses the VATValue argument, leaving only the identity, measure and fixed-price
        /// fields to come from item.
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
                whPro.transfer.OperationTable.Rows.Count == 1 &&
                (int)whPro.transfer.OperationTable.Rows[0]["GoodID"] == 0
                )
            {
                whPro.transfer.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.transfer.AddOperationRow(rowData);
            }
        }

    }
}

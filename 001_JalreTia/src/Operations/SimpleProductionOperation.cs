/*
 * Builds and saves a production document held in whPro.production, which the constructor creates
 * and every other member reads, so that document is state shared with anything else using the same
 * WarehousePro. Init must run first: it clears the document and fills in the operator, source
 * object, destination ID and price group. The AddRow overloads, reached through the base class's
 * AddBy methods, turn a good into an OperationData row and either fill the placeholder row or
 * append a new one. Save validates, numbers the document, prepares a payment when the options ask
 * for one, and stores it, reporting any failure only as false.
 */
using System;
using Telbebex.Operations;
using Telbebex.Common.CommonModule;

namespace JalreTia.Operations
{
    class SimpleProductionOperation : WarehouseProOperation
    {
        private TObject objSrc;
        private TObject objDest;

        /// <summary>
        /// Non-null only after the latest Save failed validation; the details then come from the
        /// production document itself.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                    return whPro.production.InvalidData;
                return null;
            }
        }

        /// <summary>
        /// Exposing the production document here makes the base class's RowCount, DocNumber,
        /// DocDate, Note and DeleteRow act on it.
        /// </summary>
        public override operations baseOperation
        {
            get { return whPro.production; }
        }

        public SimpleProductionOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            // Replaces whatever whPro.production held before, so a document built through an
            // earlier operation on the same WarehousePro is no longer reachable through it.
            whPro.production = new ProductionStandard(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        public bool Init(TObject ObjSrc, TObject ObjDest)
        {
            // Returns false before any field is touched; the constructor always creates a
            // document, so this only matters if whPro.production has been set to null after
            // construction.
            if (whPro.production == null)
                return false;

            objSrc = ObjSrc;
            objDest = ObjDest;

            whPro.production.ClearOperation();
            whPro.production.OperatorID = whPro.activeUser.ID;
            whPro.production.ObjectID = ObjSrc.ID;
            // The destination object's ID goes into PartnerID, so the document records source and
            // destination as object and partner.
            whPro.production.PartnerID = ObjDest.ID;

            // PriceGroupToUpdate is read from whPro.goods right after SetDisplayPriceOut is given
            // the source object; the order keeps that call ahead of the read.
            whPro.SetDisplayPriceOut(ref ObjSrc);
            whPro.production.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;

            return true;
        }

        /// <summary>
        /// With only a price supplied, the discount is 0 and the four-argument overload builds the
        /// row, taking PriceIn and VAT from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            AddRow(item, qtty, price, 0);
        }

        /// <summary>
        /// In this two-argument form the sale price comes from whPro.GetPriceOut for the good, not
        /// from the caller; the other fields are filled as in the other overloads.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            OperationData row = new OperationData();

            row.GoodID = item.ID;
            row.Code = item.Code;
            row.Barcode1 = item.BarCode1;
            row.Catalog1 = item.Catalog1;
            row.Name = item.Name;
            row.Measure = item.Measure1;
            row.Ratio = 1;
            row.Quantity = qtty;
            row.Discount = 0;
            row.PriceIn = item.PriceIn;
            row.PriceOut = whPro.GetPriceOut(item);
            row.VATValue = item.VATValue;
            // Currency is fixed to ID 1, rate 1 and an empty name for every row in every overload.
            row.CurrencyID = 1;
            row.CurrencyRate = 1;
            row.Currency = "";
            row.IsRecipe = item.IsRecipe;
            // FixedPrice is always copied from the good's PriceOut2, while IsFixedPrice is true
            // only for goods of type Service, so for other goods the value is carried but not
            // flagged.
            row.FixedPrice = item.PriceOut2;
            row.IsFixedPrice = item.Type == GoodType.Service ? true : false;

            // A document can hold one row with GoodID 0 as a placeholder, and the first real good
            // overwrites it instead of adding a second row. Example: rows [GoodID 0] plus good 7
            // gives [7], still one row; rows [3] plus good 7 gives [3, 7]. The cast needs GoodID
            // to hold an int.
            if (whPro.production.OperationTable.Rows.Count == 1 && (int)whPro.production.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.production.ModifyOperationRow(0, row);
            }
            else
            {
                whPro.production.AddOperationRow(row);
            }
        }

        /// <summary>
        /// Returns true only when validation passes and production.Save returns true; every other
        /// path, including either caught exception, ends with false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                // Reset at the start so InvalidData describes only the outcome of this call.
                hasErrorInfo = false;

                if (whPro.production.Validate() == true)
                {
                    // The number is taken before the payment is set up, so the payment is
                    // initialised with the same value, widened to long.
                    int docNumber = whPro.production.GetSupposedNextAcct();

                    whPro.production.DocNumber = docNumber;
                    if (whPro.production.Options.HasPayment)
                    {
                        whPro.production.InitPayment(true, (long)docNumber);
                        // The last payment row present after InitPayment receives the whole
                        // SumToPay as its quantity, and its Type is set to 1.
                        int index = whPro.production.Payment.PaymentTable.Rows.Count - 1;
                        whPro.production.Payment.PaymentTable.Rows[index]["Qtty"] = whPro.production.SumToPay;
                        whPro.production.Payment.PaymentTable.Rows[index]["Type"] = 1;
                    }

                    // A failed save leaves hasErrorInfo false, so InvalidData stays null; only a
                    // validation failure sets it.
                    if (whPro.production.Save() == true)
                    {
                        return true;
                    }

                }
                else
                    hasErrorInfo = true;
                
            }
            catch (ConcurrencyException)
            {

            }
            catch (Exception)
            {

            }

            return false;
        }

        public override bool Payment(TPaymentType paymentType, double value)
        {
            return false;
        }

        /// <summary>
        /// Calls ClearOperation only; the operator, object, partner and price group that Init
        /// assigns are not assigned again here.
        /// </summary>
        public override void Clear()
        {
            whPro.production.ClearOperation();
        }

        /// <summary>
        /// The caller's price becomes PriceOut and the discount is kept, while PriceIn and VAT
        /// still come from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            OperationData row = new OperationData();

            row.GoodID = item.ID;
            row.Code = item.Code;
            row.Barcode1 = item.BarCode1;
            row.Catalog1 = item.Catalog1;
            row.Name = item.Name;
            row.Measure = item.Measure1;
            row.Ratio = 1;
            row.Quantity = qtty;
            row.Discount = discount;
            row.PriceIn = item.PriceIn;
            row.PriceOut = price;
            row.VATValue = item.VATValue;
            row.CurrencyID = 1;
            row.CurrencyRate = 1;
            row.Currency = "";
            row.IsRecipe = item.IsRecipe;
            row.FixedPrice = item.PriceOut2;
            row.IsFixedPrice = item.Type == GoodType.Service ? true : false;

            if (whPro.production.OperationTable.Rows.Count == 1 && (int)whPro.production.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.production.ModifyOperationRow(0, row);
            }
            else
            {
                whPro.production.AddOperationRow(row);
            }
        }

        /// <summary>
        /// Same as the four-argument form, except that PriceIn comes from the caller instead of the
        /// good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData row = new OperationData();

            row.GoodID = item.ID;
            row.Code = item.Code;
            row.Barcode1 = item.BarCode1;
            row.Catalog1 = item.Catalog1;
            row.Name = item.Name;
            row.Measure = item.Measure1;
            row.Ratio = 1;
            row.Quantity = qtty;
            row.Discount = discount;
            row.PriceIn = priceIn;
            row.PriceOut = priceOut;
            row.VATValue = item.VATValue;
            row.CurrencyID = 1;
            row.CurrencyRate = 1;
            row.Currency = "";
            row.IsRecipe = item.IsRecipe;
            row.FixedPrice = item.PriceOut2;
            row.IsFixedPrice = item.Type == GoodType.Service ? true : false;

            if (whPro.production.OperationTable.Rows.Count == 1 && (int)whPro.production.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.production.ModifyOperationRow(0, row);
            }
            else
            {
                whPro.production.AddOperationRow(row);
            }
        }
        
        /// <summary>
        /// Also takes the VAT value from the caller, so no price or VAT field in this row comes
        /// from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData row = new OperationData();

            row.GoodID = item.ID;
            row.Code = item.Code;
            row.Barcode1 = item.BarCode1;
            row.Catalog1 = item.Catalog1;
            row.Name = item.Name;
            row.Measure = item.Measure1;
            row.Ratio = 1;
            row.Quantity = qtty;
            row.Discount = discount;
            row.PriceIn = priceIn;
            row.PriceOut = priceOut;
            row.VATValue = VATValue;
            row.CurrencyID = 1;
            row.CurrencyRate = 1;
            row.Currency = "";
            row.IsRecipe = item.IsRecipe;
            row.FixedPrice = item.PriceOut2;
            row.IsFixedPrice = item.Type == GoodType.Service ? true : false;

            if (whPro.production.OperationTable.Rows.Count == 1 && (int)whPro.production.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.production.ModifyOperationRow(0, row);
            }
            else
            {
                whPro.production.AddOperationRow(row);
            }
        }
    }
}

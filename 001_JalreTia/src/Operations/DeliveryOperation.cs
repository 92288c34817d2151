/*
 * Builds and saves a delivery document on the shared WarehousePro instance, which holds the
 * Delivery object that this class fills and reads. The constructor puts a new Delivery on
 * whPro.delivery. Init clears it and writes the operator, partner, object and price group. The
 * AddRow overloads then put lines into its OperationTable. Save validates the document, numbers
 * it, may attach a cash payment and persists it. Init must run before the AddRow overloads that
 * read the stored partner's discount. Because the document lives on whPro, anything else that
 * assigns whPro.delivery changes what this instance saves.
 */
namespace JalreTia.Operations
{
    using System;

    using Telbebex.Common.CommonModule;
    using Telbebex.Operations;

    public class DeliveryOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init. Its Discount is copied into rows by the overloads that take no explicit
        /// discount, and it is passed by ref to SetDisplayPriceOut.
        /// </summary>
        private TPartner partner;

        private TObject obj;

        /// <summary>
        /// Returns the delivery's validation details only when the most recent Save failed
        /// validation. Save resets hasErrorInfo at its start, so this yields null before any Save,
        /// after a successful Save, and after a Save that ended in an exception.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (this.hasErrorInfo)
                {
                    return this.whPro.delivery.InvalidData;
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Hands base-class code the same shared delivery document that this class fills, so both
        /// work on one object.
        /// </summary>
        public override operations baseOperation
        {
            get { return this.whPro.delivery; }
        }

        public DeliveryOperation(WarehousePro WhProInstance)
        {
            this.whPro = WhProInstance;
            // Both database arguments receive dbApp. Any delivery already on the shared instance
            // is replaced by this new one.
            this.whPro.delivery = new Delivery(this.whPro.dbApp, this.whPro.dbApp, this.whPro.config);
        }

        public bool Init(TPartner Partner, TObject Obj)
        {
            // Without a delivery document, neither the partner nor the object is stored, and the
            // caller gets false.
            if (this.whPro.delivery == null)
            {
                return false;
            }

            this.partner = Partner;
            this.obj = Obj;

            // The document is cleared first, and only then are the operator, partner and object
            // IDs written onto it.
            this.whPro.delivery.ClearOperation();
            this.whPro.delivery.OperatorID = this.whPro.activeUser.ID;
            this.whPro.delivery.PartnerID = this.partner.ID;
            this.whPro.delivery.ObjectID = this.obj.ID;
            // Chooses the price group from the partner and object, for example partner Pg2 and
            // object Pg5 gives Pg5. The result lands in goods.DisplayPriceOut, which GetPriceOut
            // reads for later rows and which is copied to PriceGroupToUpdate on the next line.
            this.whPro.SetDisplayPriceOut(ref this.partner, ref this.obj);
            this.whPro.delivery.PriceGroupToUpdate = this.whPro.goods.DisplayPriceOut;

            return true;
        }

        /// <summary>
        /// The sale price comes from the item through GetPriceOut, using the group chosen in Init.
        /// The discount is the stored partner's, and the purchase price and VAT come from the item.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            var row = new OperationData();

            row.GoodID = item.ID;
            row.Code = item.Code;
            row.Barcode1 = item.BarCode1;
            row.Catalog1 = item.Catalog1;
            row.Name = item.Name;
            row.Measure = item.Measure1;
            // Every row gets ratio 1, currency ID 1, rate 1 and an empty currency name, whatever
            // the item holds.
            row.Ratio = 1;
            row.Quantity = qtty;
            row.Discount = this.partner.Discount;
            row.PriceIn = item.PriceIn;
            row.PriceOut = this.whPro.GetPriceOut(item);
            row.VATValue = item.VATValue;
            row.CurrencyID = 1;
            row.CurrencyRate = 1;
            row.Currency = "";
            row.IsRecipe = item.IsRecipe;
            // FixedPrice is always PriceOut2, whichever display group is active. IsFixedPrice is
            // true only for items whose type is FixedPrice.
            row.FixedPrice = item.PriceOut2;
            row.IsFixedPrice = (item.Type == GoodType.FixedPrice);

            // If the table holds exactly one row and its GoodID is 0, that row is overwritten in
            // place rather than appended. For example, a table of [GoodID 0] stays at one row that
            // now holds this item. Any other state, including an empty table, appends the row.
            if ((this.whPro.delivery.OperationTable.Rows.Count == 1) &&
                ((int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0))
            {
                this.whPro.delivery.ModifyOperationRow(0, row);
            }
            else
            {
                this.whPro.delivery.AddOperationRow(row);
            }
        }

        /// <summary>
        /// Returns true only when validation passes and delivery.Save reports success. Any
        /// exception, ConcurrencyException included, ends in false with hasErrorInfo still false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                this.hasErrorInfo = false;

                if (this.whPro.delivery.Validate())
                {
                    // The supposed next number becomes the document number and is also passed to
                    // InitPayment as the payment's document key.
                    int acct = this.whPro.delivery.GetSupposedNextAcct();
                    this.whPro.delivery.DocNumber = acct;

                    // The last row of PaymentTable receives the full SumToPay as a cash amount.
                    // The index is Count - 1, so InitPayment must leave at least one row.
                    if (this.whPro.delivery.Options.HasPayment)
                    {
                        this.whPro.delivery.InitPayment(true, (long)acct);
                        int index = whPro.delivery.Payment.PaymentTable.Rows.Count - 1;
                        this.whPro.delivery.Payment.PaymentTable.Rows[index]["Qtty"] = this.whPro.delivery.SumToPay;
                        this.whPro.delivery.Payment.PaymentTable.Rows[index]["Type"] = (int)TPaymentType.Cash;
                    }

                    if (whPro.delivery.Save())
                    {
                        return true;
                    }
                }
                else
                {
                    // Only a validation failure raises this flag; it is the flag InvalidData
                    // checks.
                    this.hasErrorInfo = true;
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
        /// Always returns false. For deliveries, payment is only set up inside Save.
        /// </summary>
        public override bool Payment(TPaymentType paymentType, double value)
        {
            return false;
        }

        /// <summary>
        /// Only the shared document is cleared. The partner and obj fields keep their values, so
        /// AddRow still uses the old partner's discount until Init runs again.
        /// </summary>
        public override void Clear()
        {
            this.whPro.delivery.ClearOperation();
        }

        /// <summary>
        /// Same as the quantity-only overload, except the caller's price replaces the GetPriceOut
        /// lookup.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            var row = new OperationData();

            row.GoodID = item.ID;
            row.Code = item.Code;
            row.Barcode1 = item.BarCode1;
            row.Catalog1 = item.Catalog1;
            row.Name = item.Name;
            row.Measure = item.Measure1;
            row.Ratio = 1;
            row.Quantity = qtty;
            row.Discount = this.partner.Discount;
            row.PriceIn = item.PriceIn;
            row.PriceOut = price;
            row.VATValue = item.VATValue;
            row.CurrencyID = 1;
            row.CurrencyRate = 1;
            row.Currency = "";
            row.IsRecipe = item.IsRecipe;
            row.FixedPrice = item.PriceOut2;
            row.IsFixedPrice = (item.Type == GoodType.FixedPrice);

            if ((this.whPro.delivery.OperationTable.Rows.Count == 1) &&
                ((int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0))
            {
                this.whPro.delivery.ModifyOperationRow(0, row);
            }
            else
            {
                this.whPro.delivery.AddOperationRow(row);
            }
        }

        /// <summary>
        /// The caller's discount replaces the partner's. This overload and the two below never read
        /// the partner field.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            var row = new OperationData();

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
            row.IsFixedPrice = (item.Type == GoodType.FixedPrice);

            if ((this.whPro.delivery.OperationTable.Rows.Count == 1) &&
                ((int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0))
            {
                this.whPro.delivery.ModifyOperationRow(0, row);
            }
            else
            {
                this.whPro.delivery.AddOperationRow(row);
            }
        }

        /// <summary>
        /// The purchase price also comes from the caller instead of the item.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            var row = new OperationData();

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
            row.IsFixedPrice = (item.Type == GoodType.FixedPrice);

            if ((this.whPro.delivery.OperationTable.Rows.Count == 1) &&
                ((int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0))
            {
                this.whPro.delivery.ModifyOperationRow(0, row);
            }
            else
            {
                this.whPro.delivery.AddOperationRow(row);
            }
        }

        /// <summary>
        /// VAT also comes from the caller. Only identity, measure, recipe and fixed-price data are
        /// still taken from the item.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            var row = new OperationData();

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
            row.IsFixedPrice = (item.Type == GoodType.FixedPrice);

            if ((this.whPro.delivery.OperationTable.Rows.Count == 1) &&
                ((int)this.whPro.delivery.OperationTable.Rows[0]["GoodID"] == 0))
            {
                this.whPro.delivery.ModifyOperationRow(0, row);
            }
            else
            {
                this.whPro.delivery.AddOperationRow(row);
            }
        }
    }
}

/*
 * Builds, checks and saves three kinds of warehouse documents (order, refund, revision). Each
 * class drives one document object stored on a shared WarehousePro instance. The constructor
 * creates that document. Init clears it and binds operator, partner, object and price group. The
 * AddRow overloads fill its OperationTable one OperationData row at a time. Save validates the
 * document, numbers it, optionally adds a cash payment, and persists it. All three classes follow
 * the same steps, so a change to one usually needs the same change in the other two.
 */
using Telbebex.Common.CommonModule;
using Telbebex.Operations;
using JalreTia.Managers;
using System;

namespace JalreTia.Operations
{
    /// <summary>
    /// Works on whPro.order. Call the constructor, then Init, then any AddRow overloads, then Save;
    /// Clear resets the rows for reuse.
    /// </summary>
    public class OrderOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set by Init. The AddRow overloads that take no discount read partner.Discount, so they
        /// need Init to have run first.
        /// </summary>
        TPartner partner;
        TObject obj;

        /// <summary>
        /// Null unless the last Save failed validation, in which case it is the order's own
        /// InvalidData describing what went wrong.
        /// </summary>
        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                    return whPro.order.InvalidData;
                else
                    return null;
            }
        }

        /// <summary>
        /// Exposes the shared order document through the common operations base type, so callers
        /// can work with it without knowing the concrete class.
        /// </summary>
        public override operations baseOperation
        {
            get
            {
                return whPro.order;
            }
        }

        public OrderOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            // Assigning here replaces any order already held by the shared WarehousePro, so a
            // second OrderOperation built on the same instance takes over the document the first
            // one was using.
            whPro.order = new Order(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        /// <summary>
        /// Returns false, changing nothing, when the shared order is null; otherwise resets the
        /// document and binds it to the active user, the partner and the object, then returns true.
        /// </summary>
        public bool Init(TPartner Partner, TObject Obj)
        {
            if (whPro.order == null)
                return false;
            
            partner = Partner;
            obj = Obj;


            // The clear runs before the IDs are assigned so that rows left from an earlier
            // document do not carry over into the new one.
            whPro.order.ClearOperation();
            whPro.order.OperatorID = whPro.activeUser.ID;
            whPro.order.PartnerID = partner.ID;
            whPro.order.ObjectID = obj.ID;

            // Partner and object are passed by ref as this instance's fields, so any replacement
            // SetDisplayPriceOut assigns stays in those fields for later AddRow calls.
            whPro.SetDisplayPriceOut(ref partner, ref obj);
            
            // This must come after SetDisplayPriceOut, because it copies the price group chosen by
            // that call from whPro.goods.DisplayPriceOut.
            whPro.order.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;


            return true;
        }

        /// <summary>
        /// The shortest overload: the sale price comes from whPro.GetPriceOut, the discount from
        /// the partner, and the cost and VAT from the good itself.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            // Ratio, currency ID and rate are fixed at 1 and the currency name is empty, so every
            // row is entered in the base unit and currency no matter what the good holds.
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = partner.Discount;
            op.PriceIn = item.PriceIn;
            op.PriceOut = whPro.GetPriceOut(item);
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            // Only goods of type Service are marked as fixed price; FixedPrice itself is always
            // copied from PriceOut2, whatever the type.
            op.IsFixedPrice = (item.Type == GoodType.Service);

            // A table holding exactly one row whose GoodID is 0 counts as an empty placeholder,
            // and that row is overwritten. With 0 rows, 2 or more rows, or one real row, the new
            // row is appended instead. The && stops Rows[0] from being read when the table is
            // empty.
            if(whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.order.AddOperationRow(op);
            }
        }

        /// <summary>
        /// Same as the two-argument overload, except that the caller's price replaces the value
        /// from GetPriceOut. The discount still comes from the partner bound by Init.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = partner.Discount;
            op.PriceIn = item.PriceIn;
            op.PriceOut = price;
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.order.AddOperationRow(op);
            }
        }

        /// <summary>
        /// Here the caller's discount is used in place of the partner's, so this overload does not
        /// touch the partner field and works before Init. Cost price and VAT still come from the
        /// good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = discount;
            op.PriceIn = item.PriceIn;
            op.PriceOut = price;
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.order.AddOperationRow(op);
            }
        }

        /// <summary>
        /// Also takes the cost price from the caller. Only the VAT rate is still read from the
        /// good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = discount;
            op.PriceIn = priceIn;
            op.PriceOut = priceOut;
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.order.AddOperationRow(op);
            }
        }

        /// <summary>
        /// The fullest overload: every price-related value comes from the caller, and the good
        /// supplies only its identifying fields, measure, recipe flag and PriceOut2.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = discount;
            op.PriceIn = priceIn;
            op.PriceOut = priceOut;
            op.VATValue = VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.order.AddOperationRow(op);
            }
        }

        /// <summary>
        /// Returns true only when validation passes and the order's own Save succeeds. Any
        /// exception is caught and turns into false, with hasErrorInfo left false, so InvalidData
        /// stays null in that case.
        /// </summary>
        public override bool Save()
        {
            try
            {
                // Reset first so that InvalidData describes only this attempt and not an earlier
                // failed one.
                hasErrorInfo = false;
                if (whPro.order.Validate())
                {
                    // The document number comes from GetSupposedNextAcct and is set before
                    // InitPayment, which receives the same number, so the payment and the document
                    // share it.
                    int suplDocNumber = whPro.order.GetSupposedNextAcct();
                    whPro.order.DocNumber = suplDocNumber;

                    if (whPro.order.Options.HasPayment)
                    {
                        // The payment table's last row gets the whole SumToPay as cash. If that
                        // table were empty, payRow would be -1; indexing with it throws, the catch
                        // takes it, and Save returns false.
                        whPro.order.InitPayment(true, suplDocNumber);
                        int payRow = whPro.order.Payment.PaymentTable.Rows.Count - 1;
                        whPro.order.Payment.PaymentTable.Rows[payRow]["Qtty"] = whPro.order.SumToPay;
                        whPro.order.Payment.PaymentTable.Rows[payRow]["Type"] = (int)TPaymentType.Cash;
                    }

                    // A false result from the order's own Save drops through to the final return
                    // false, with hasErrorInfo left false.
                    if (whPro.order.Save())
                    {
                        return true;
                    }
                }
                else
                {
                    // Only this path sets the flag, so only a validation failure exposes the
                    // order's InvalidData through the property.
                    hasErrorInfo = true;
                }
            }
            catch (Telbebex.Operations.ConcurrencyException)
            {
            }
            catch (Exception)
            {
            }
            // Reached after a failed validation, a failed inner Save, or any caught exception.
            return false;
        }


        public override bool Payment(TPaymentType paymentType, double value)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Resets only the order document; the partner and object fields keep the values from the
        /// last Init.
        /// </summary>
        public override void Clear()
        {
            whPro.order.ClearOperation();
        }
    }

    /// <summary>
    /// Same lifecycle as OrderOperation but bound to whPro.refund. Unlike the order, a validation
    /// failure in Save is also logged.
    /// </summary>
    public class RefundOperation : WarehouseProOperation
    {
        TPartner partner;
        TObject obj;

        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                    return whPro.refund.InvalidData;
                else
                    return null;
            }
        }

        public override operations baseOperation
        {
            get
            {
                return whPro.refund;
            }
        }

        public RefundOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            // As with the order, this replaces whatever refund the shared instance held before.
            whPro.refund = new Refund(whPro.dbApp, whPro.dbApp, whPro.config);        
        }

        /// <summary>
        /// Resets the refund and binds it to the active user, partner and object; returns false
        /// without side effects when whPro.refund is null.
        /// </summary>
        public bool Init(TPartner Partner, TObject Obj)
        {
            if (whPro.refund == null)
                return false;

            partner = Partner;
            obj = Obj;

            whPro.refund.ClearOperation();
            whPro.refund.OperatorID = whPro.activeUser.ID;
            whPro.refund.PartnerID = partner.ID;
            whPro.refund.ObjectID = obj.ID;

            // The refund's price group is read from whPro.goods just below, so it depends on this
            // call having run first.
            whPro.SetDisplayPriceOut(ref partner, ref obj);

            whPro.refund.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;

            return true;
        }

        /// <summary>
        /// Row defaults as in the order: price from GetPriceOut, discount from the partner, so Init
        /// must precede this call.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = partner.Discount;
            op.PriceIn = item.PriceIn;
            op.PriceOut = whPro.GetPriceOut(item);
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            // Overwrites a lone placeholder row whose GoodID is 0, and appends in every other
            // case.
            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.refund.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.refund.AddOperationRow(op);
            }
        }

        /// <summary>
        /// The caller's price overrides GetPriceOut; the discount is still partner.Discount.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = partner.Discount;
            op.PriceIn = item.PriceIn;
            op.PriceOut = price;
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.refund.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.refund.AddOperationRow(op);
            }
        }

        /// <summary>
        /// The caller's discount replaces partner.Discount, so this overload does not need the
        /// partner field.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = discount;
            op.PriceIn = item.PriceIn;
            op.PriceOut = price;
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.refund.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.refund.AddOperationRow(op);
            }
        }

        /// <summary>
        /// Cost price comes from the caller as well; VAT is still taken from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = discount;
            op.PriceIn = priceIn;
            op.PriceOut = priceOut;
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.refund.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.refund.AddOperationRow(op);
            }
        }

        /// <summary>
        /// All price, discount, cost and VAT values come from the caller; the good supplies only
        /// identity and descriptive fields.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = discount;
            op.PriceIn = priceIn;
            op.PriceOut = priceOut;
            op.VATValue = VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.refund.OperationTable.Rows.Count == 1 && (int)whPro.refund.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.refund.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.refund.AddOperationRow(op);
            }
        }

        /// <summary>
        /// Validates, numbers, optionally adds a cash payment for SumToPay, and saves the refund.
        /// Returns true only on a successful save; caught exceptions yield false without setting
        /// hasErrorInfo.
        /// </summary>
        public override bool Save()
        {
            try
            {
                hasErrorInfo = false;
                if (whPro.refund.Validate())
                {
                    int suplDocNumber = whPro.refund.GetSupposedNextAcct();
                    whPro.refund.DocNumber = suplDocNumber;

                    if (whPro.refund.Options.HasPayment)
                    {
                        whPro.refund.InitPayment(true, suplDocNumber);
                        // The last payment row is the one filled in, on the assumption that
                        // InitPayment left at least one row; with none, the negative index throws
                        // and Save returns false.
                        int payRow = whPro.refund.Payment.PaymentTable.Rows.Count - 1;
                        whPro.refund.Payment.PaymentTable.Rows[payRow]["Qtty"] = whPro.refund.SumToPay;
                        whPro.refund.Payment.PaymentTable.Rows[payRow]["Type"] = (int)TPaymentType.Cash;
                    }

                    if (whPro.refund.Save())
                    {
                        return true;
                    }
                }
                else
                {
                    // The localized message goes to Logger with this instance as its source, then
                    // the flag is set so InvalidData returns the refund's details.
                    Logger.RegisterMessage(this, GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"));
                    hasErrorInfo = true;
                }
            }
            catch (Telbebex.Operations.ConcurrencyException)
            {
            }
            catch (Exception)
            {
            }
            return false;
        }

        public override bool Payment(TPaymentType paymentType, double value)
        {
            return true;
        }

        /// <summary>
        /// Clears the refund's rows only; the partner and object bound by Init remain.
        /// </summary>
        public override void Clear()
        {
            whPro.refund.ClearOperation();
        }
    }

    /// <summary>
    /// Same lifecycle as the other two classes but bound to whPro.revision. A validation failure in
    /// Save is reported through a message box instead of the logger.
    /// </summary>
    public class RevisionOperation : WarehouseProOperation
    {
        TPartner partner;
        TObject obj;

        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo)
                    return whPro.revision.InvalidData;
                else
                    return null;
            }
        }

        public override operations baseOperation
        {
            get
            {
                return whPro.revision;
            }
        }

        public RevisionOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            // Replaces any revision the shared WarehousePro held, so only the most recently
            // constructed RevisionOperation owns it.
            whPro.revision = new Revision(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        /// <summary>
        /// Returns false when whPro.revision is null; otherwise clears it and binds the active
        /// user, partner, object and display price group.
        /// </summary>
        public bool Init(TPartner Partner, TObject Obj)
        {
            if (whPro.revision == null)
                return false;

            partner = Partner;
            obj = Obj;

            whPro.revision.ClearOperation();
            whPro.revision.OperatorID = whPro.activeUser.ID;
            whPro.revision.PartnerID = partner.ID;
            whPro.revision.ObjectID = obj.ID;

            // Partner and object fields are passed by ref, so the revision keeps working with
            // whatever SetDisplayPriceOut leaves in them.
            whPro.SetDisplayPriceOut(ref partner, ref obj);

            whPro.revision.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;

            return true;
        }

        /// <summary>
        /// Takes price from GetPriceOut and discount from the partner, so this overload needs Init
        /// to have run first.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = partner.Discount;
            op.PriceIn = item.PriceIn;
            op.PriceOut = whPro.GetPriceOut(item);
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            // A single row whose GoodID is 0 is reused as a placeholder; otherwise the row is
            // added. For example, one placeholder row plus one AddRow call still gives one row,
            // and a second AddRow call gives two.
            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.revision.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.revision.AddOperationRow(op);
            }
        }

        /// <summary>
        /// The caller's price replaces GetPriceOut; the discount still comes from the partner.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = partner.Discount;
            op.PriceIn = item.PriceIn;
            op.PriceOut = price;
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.revision.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.revision.AddOperationRow(op);
            }
        }

        /// <summary>
        /// The caller supplies both price and discount; the cost price and VAT stay those of the
        /// good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = discount;
            op.PriceIn = item.PriceIn;
            op.PriceOut = price;
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.revision.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.revision.AddOperationRow(op);
            }
        }

        /// <summary>
        /// Adds a caller-supplied cost price to the previous overload; VAT still comes from the
        /// good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = discount;
            op.PriceIn = priceIn;
            op.PriceOut = priceOut;
            op.VATValue = item.VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.revision.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.revision.AddOperationRow(op);
            }
        }

        /// <summary>
        /// Every monetary value comes from the caller, including VAT.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData op = new OperationData();
            op.GoodID = item.ID;
            op.Code = item.Code;
            op.Barcode1 = item.BarCode1;
            op.Catalog1 = item.Catalog1;
            op.Name = item.Name;
            op.Measure = item.Measure1;
            op.Ratio = 1;
            op.Quantity = qtty;
            op.Discount = discount;
            op.PriceIn = priceIn;
            op.PriceOut = priceOut;
            op.VATValue = VATValue;
            op.CurrencyID = 1;
            op.CurrencyRate = 1;
            op.Currency = "";
            op.IsRecipe = item.IsRecipe;
            op.FixedPrice = item.PriceOut2;
            op.IsFixedPrice = (item.Type == GoodType.Service);

            if (whPro.revision.OperationTable.Rows.Count == 1 && (int)whPro.revision.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.revision.ModifyOperationRow(0, op);
            }
            else
            {
                whPro.revision.AddOperationRow(op);
            }
        }

        /// <summary>
        /// Same save sequence as the order and the refund. Returns true only after a successful
        /// save of the revision; any caught exception gives false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                hasErrorInfo = false;
                if (whPro.revision.Validate())
                {
                    int suplDocNumber = whPro.revision.GetSupposedNextAcct();
                    whPro.revision.DocNumber = suplDocNumber;

                    if (whPro.revision.Options.HasPayment)
                    {
                        whPro.revision.InitPayment(true, suplDocNumber);
                        // Fills the final payment row with the full SumToPay as cash; an empty
                        // payment table would make the index -1, and the resulting exception is
                        // caught.
                        int payRow = whPro.revision.Payment.PaymentTable.Rows.Count - 1;
                        whPro.revision.Payment.PaymentTable.Rows[payRow]["Qtty"] = whPro.revision.SumToPay;
                        whPro.revision.Payment.PaymentTable.Rows[payRow]["Type"] = (int)TPaymentType.Cash;
                    }

                    if (whPro.revision.Save())
                    {
                        return true;
                    }
                }
                else
                {
                    // MessageBox.Show is modal, so Save does not return until the user closes the
                    // box; after that the flag is set for InvalidData.
                    System.Windows.Forms.MessageBox.Show(GlobalData.TranslateManager.Localize("IncompatibleDatabaseSettings"), "revision");
                    hasErrorInfo = true;
                }
            }
            catch (Telbebex.Operations.ConcurrencyException)
            {
            }
            catch (Exception)
            {
            }
            // Every failure path ends here.
            return false;
        }

        public override bool Payment(TPaymentType paymentType, double value)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Clears only the revision document; the fields set by Init are not reset.
        /// </summary>
        public override void Clear()
        {
            whPro.revision.ClearOperation();
        }
    }
}

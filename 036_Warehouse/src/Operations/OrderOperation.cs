/*
 * Builds a delivery order on the shared WarehousePro instance. The constructor puts a fresh Order
 * into whPro.order. Init resets it and binds the operator, partner and object. The AddRow
 * overloads turn a found good plus caller values into an OperationData row, and Save validates,
 * numbers and stores the order. Every member reads whPro.order rather than a private copy, so a
 * second OrderOperation built on the same instance replaces the order this one writes to.
 */
using System;
using Telbebex.Operations;
using Telbebex.Common.CommonModule;

namespace Operations
{
    /// <summary>
    /// Поръчка за доставка
    /// </summary>
    public class OrderOperation : WarehouseProOperation
    {
        /// <summary>
        /// Set only by Init; its Discount is copied into rows by the AddRow overloads that take no
        /// discount argument, so those overloads need Init to have run first.
        /// </summary>
        private TPartner partner;
        private TObject obj;

        /// <summary>
        /// Non-null only when the last Save stopped at a failed Validate; Save resets the flag at
        /// its start, and an exception inside Save leaves it false, so this then returns null.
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
        /// Gives the base class members (row count, document number, date, note, row deletion)
        /// their target, which is the order held on whPro.
        /// </summary>
        public override operations baseOperation
        {
            get
            {
                return whPro.order;
            }
        }

        /// <summary>
        /// Replaces whatever order whPro held with a new one built from its dbApp, passed for both
        /// of the first two arguments, and its config.
        /// </summary>
        public OrderOperation(Warehouse.SummerCartSynchronization.WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            whPro.order = new Order(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        public bool Init(TPartner Partner, TObject Obj)
        {
            // A false result means whPro has no order; nothing else is changed in that case.
            if (whPro.order == null) return false;

            partner = Partner;
            obj = Obj;
            // Clears rows and data left from an earlier use before the new operator, partner and
            // object IDs are written.
            whPro.order.ClearOperation();
            whPro.order.OperatorID = whPro.activeUser.ID;
            whPro.order.PartnerID = partner.ID;
            whPro.order.ObjectID = obj.ID;
            // Both arguments go by ref, so the call can replace the partner and object this
            // instance keeps; the IDs above were copied before it.
            whPro.SetDisplayPriceOut(ref partner, ref obj);
            whPro.order.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;

            return true;
        }

        /// <summary>
        /// Quantity is the only caller value: discount comes from the partner, purchase price from
        /// the good and sale price from whPro.GetPriceOut. For example, AddRow(good, 3) gives
        /// Quantity 3 and Discount equal to partner.Discount.
        /// </summary>
        protected override void AddRow(TGood item, double qtty)
        {
            OperationData od = new OperationData();
            od.GoodID = item.ID;
            od.Code = item.Code;
            od.Barcode1 = item.BarCode1;
            od.Catalog1 = item.Catalog1;
            od.Name = item.Name;
            od.Measure = item.Measure1;
            od.Ratio = 1;
            od.Quantity = qtty;
            od.Discount = partner.Discount;
            od.PriceIn = item.PriceIn;
            od.PriceOut = whPro.GetPriceOut(item);
            od.VATValue = item.VATValue;
            // Every row gets ratio 1, currency ID 1, rate 1 and an empty currency name, in every
            // overload and regardless of the good or the arguments.
            od.CurrencyID = 1;
            od.CurrencyRate = 1;
            od.Currency = "";
            od.IsRecipe = item.IsRecipe;
            od.FixedPrice = item.PriceOut2;
            // FixedPrice is always the good's PriceOut2, but IsFixedPrice is true only for goods
            // of service type.
            od.IsFixedPrice = item.Type == GoodType.gtService;


            // A table holding exactly one row whose GoodID is 0 counts as empty (the base RowCount
            // reports 0 then), so that row is overwritten in place. Any other state, including a
            // table with no rows, appends a new row.
            if (whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, od);
            }
            else
            {
                whPro.order.AddOperationRow(od);
            }
        }

        /// <summary>
        /// Same as the quantity-only overload except that PriceOut is the caller's price; for
        /// example (good, 2, 5.5) gives Quantity 2, PriceOut 5.5 and PriceIn from the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price)
        {
            OperationData od = new OperationData();
            od.GoodID = item.ID;
            od.Code = item.Code;
            od.Barcode1 = item.BarCode1;
            od.Catalog1 = item.Catalog1;
            od.Name = item.Name;
            od.Measure = item.Measure1;
            od.Ratio = 1;
            od.Quantity = qtty;
            od.Discount = partner.Discount;
            od.PriceIn = item.PriceIn;
            od.PriceOut = price;
            od.VATValue = item.VATValue;
            od.CurrencyID = 1;
            od.CurrencyRate = 1;
            od.Currency = "";
            od.IsRecipe = item.IsRecipe;
            od.FixedPrice = item.PriceOut2;
            od.IsFixedPrice = item.Type == GoodType.gtService;


            if (whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, od);
            }
            else
            {
                whPro.order.AddOperationRow(od);
            }
        }

        /// <summary>
        /// The caller supplies sale price and discount, so this overload never reads the partner
        /// field.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            OperationData od = new OperationData();
            od.GoodID = item.ID;
            od.Code = item.Code;
            od.Barcode1 = item.BarCode1;
            od.Catalog1 = item.Catalog1;
            od.Name = item.Name;
            od.Measure = item.Measure1;
            od.Ratio = 1;
            od.Quantity = qtty;
            od.Discount = discount;
            od.PriceIn = item.PriceIn;
            od.PriceOut = price;
            od.VATValue = item.VATValue;
            od.CurrencyID = 1;
            od.CurrencyRate = 1;
            od.Currency = "";
            od.IsRecipe = item.IsRecipe;
            od.FixedPrice = item.PriceOut2;
            od.IsFixedPrice = item.Type == GoodType.gtService;


            if (whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, od);
            }
            else
            {
                whPro.order.AddOperationRow(od);
            }
        }

        /// <summary>
        /// The caller also supplies the purchase price; VAT, naming and type fields still come from
        /// the good.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            OperationData od = new OperationData();
            od.GoodID = item.ID;
            od.Code = item.Code;
            od.Barcode1 = item.BarCode1;
            od.Catalog1 = item.Catalog1;
            od.Name = item.Name;
            od.Measure = item.Measure1;
            od.Ratio = 1;
            od.Quantity = qtty;
            od.Discount = discount;
            od.PriceIn = priceIn;
            od.PriceOut = priceOut;
            od.VATValue = item.VATValue;
            od.CurrencyID = 1;
            od.CurrencyRate = 1;
            od.Currency = "";
            od.IsRecipe = item.IsRecipe;
            od.FixedPrice = item.PriceOut2;
            od.IsFixedPrice = item.Type == GoodType.gtService;


            if (whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, od);
            }
            else
            {
                whPro.order.AddOperationRow(od);
            }

        }
        /// <summary>
        /// Calls through this overload leave the order table unchanged, while AddByID with options
        /// still returns true once the good is found.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double price, string option1, string option2, string option3)
        {
            //Order does not support option1, option2 and option 3
        }


        /// <summary>
        /// Every price-related field comes from the arguments; the good supplies only identity,
        /// measure, recipe and fixed-price data.
        /// </summary>
        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn, double VATValue)
        {
            OperationData od = new OperationData();
            od.GoodID = item.ID;
            od.Code = item.Code;
            od.Barcode1 = item.BarCode1;
            od.Catalog1 = item.Catalog1;
            od.Name = item.Name;
            od.Measure = item.Measure1;
            od.Ratio = 1;
            od.Quantity = qtty;
            od.Discount = discount;
            od.PriceIn = priceIn;
            od.PriceOut = priceOut;
            od.VATValue = VATValue;
            od.CurrencyID = 1;
            od.CurrencyRate = 1;
            od.Currency = "";
            od.IsRecipe = item.IsRecipe;
            od.FixedPrice = item.PriceOut2;
            od.IsFixedPrice = item.Type == GoodType.gtService;


            if (whPro.order.OperationTable.Rows.Count == 1 && (int)whPro.order.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.order.ModifyOperationRow(0, od);
            }
            else
            {
                whPro.order.AddOperationRow(od);
            }
        }

        /// <summary>
        /// Returns true only when Validate and order.Save both succeed. A failed validation sets
        /// hasErrorInfo so InvalidData becomes available; a false from order.Save or any exception
        /// returns false with the flag left false.
        /// </summary>
        public override bool Save()
        {
            try
            {
                hasErrorInfo = false;
                if (whPro.order.Validate())
                {
                    // The number is assigned before the payment is set up because InitPayment
                    // receives the same value.
                    int no = whPro.order.GetSupposedNextAcct();
                    whPro.order.DocNumber = no;
                    if (whPro.order.Options.HasPayment)
                    {
                        whPro.order.InitPayment(true, no);
                        // The last payment row gets the whole SumToPay as its amount and type 1.
                        // If the payment table has no rows, index is -1, the indexer throws, and
                        // the catch blocks turn that into false.
                        int index = whPro.order.Payment.PaymentTable.Rows.Count - 1;
                        whPro.order.Payment.PaymentTable.Rows[index]["Qtty"] = whPro.order.SumToPay;
                        whPro.order.Payment.PaymentTable.Rows[index]["Type"] = 1;
                    }
                    if(whPro.order.Save())
                    {
                        return true;
                    }
                }
                else
                {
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
        public override void Clear()
        {
            // Uses the same ClearOperation call that Init makes before binding a partner and
            // object.
            whPro.order.ClearOperation();
        }
    }
}

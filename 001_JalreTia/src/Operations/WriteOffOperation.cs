using System;
using Telbebex.Common.CommonModule;
using Telbebex.Operations;

namespace JalreTia.Operations
{
    public class WriteOffOperation : WarehouseProOperation
    {
        TPartner partner;
        TObject obj;

        public override TInvalidData? InvalidData
        {
            get
            {
                if (hasErrorInfo) return whPro.writeoff.InvalidData;
                else return null;
            }
        }

        public override operations baseOperation { get { return whPro.writeoff; } }

        public WriteOffOperation(WarehousePro WhProInstance)
        {
            whPro = WhProInstance;
            whPro.writeoff = new WriteOff(whPro.dbApp, whPro.dbApp, whPro.config);
        }

        public bool Init(TPartner Partner, TObject Obj)
        {
            if (whPro.writeoff == null) return false;
            partner = Partner;
            obj = Obj;
            whPro.writeoff.ClearOperation();
            whPro.writeoff.OperatorID = whPro.activeUser.ID;
            whPro.writeoff.PartnerID = partner.ID;
            whPro.writeoff.ObjectID = obj.ID;
            whPro.SetDisplayPriceOut(ref partner, ref obj);
            whPro.writeoff.PriceGroupToUpdate = whPro.goods.DisplayPriceOut;
            return true;
        }

        protected override void AddRow(TGood item, double qtty)
        {
            AddRow(item, qtty, whPro.GetPriceOut(item), partner.Discount, item.PriceIn, item.VATValue);
        }

        protected override void AddRow(TGood item, double qtty, double price)
        {
            AddRow(item, qtty, price, partner.Discount, item.PriceIn, item.VATValue);
        }

        protected override void AddRow(TGood item, double qtty, double price, double discount)
        {
            AddRow(item, qtty, price, discount, item.PriceIn, item.VATValue);
        }

        protected override void AddRow(TGood item, double qtty, double priceOut, double discount, double priceIn)
        {
            AddRow(item, qtty, priceOut, discount, priceIn, item.VATValue);
        }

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
            if (whPro.writeoff.OperationTable.Rows.Count == 1 &&
                (int)whPro.writeoff.OperationTable.Rows[0]["GoodID"] == 0)
            {
                whPro.writeoff.ModifyOperationRow(0, rowData);
            }
            else
            {
                whPro.writeoff.AddOperationRow(rowData);
            }
        }

        public override Boolean Save()
        {
            try
            {
                hasErrorInfo = false;
                if (whPro.writeoff.Validate())
                {
                    whPro.writeoff.DocNumber = whPro.writeoff.GetSupposedNextAcct();
                    return whPro.writeoff.Save();
                }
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

        public override void Clear()
        {
            whPro.writeoff.ClearOperation();
        }
    }
}

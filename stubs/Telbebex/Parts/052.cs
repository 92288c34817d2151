// Stand-in for the warehouse program's data library, addition for part 052 (Transformations): the
// members of OperationData its Operation form fills, and the operation types it names as
// OperationData.OperType.TOperType (the same values as Telbebex.Common.CommonModule.TOperType and the
// OperationType table). VATIn/VATOut, ItemRatio and EndDate are kept with the row as given; Save()
// stores the VAT from the rate of the good's VAT group, as for every other caller.
using System;
using CommonOperType = Telbebex.Common.CommonModule.TOperType;

namespace Telbebex.Operations
{
	public partial class OperationData
	{
		public double VATIn;
		public double VATOut;
		public double ItemRatio = 1;
		public DateTime EndDate;

		public static class OperType
		{
			public enum TOperType
			{
				ptDelivery = CommonOperType.ptDelivery,
				ptSale = CommonOperType.ptSale,
				ptWaste = CommonOperType.ptWaste,
				ptWriteOff = CommonOperType.ptWriteOff,
				ptRequest = CommonOperType.ptRequest,
				ptOffer = CommonOperType.ptOffer,
				ptProformInvoice = CommonOperType.ptProformInvoice,
				ptConsign = CommonOperType.ptConsign,
				ptOrder = CommonOperType.ptOrder,
				ptDebitNote = CommonOperType.ptDebitNote,
				ptCreditNote = CommonOperType.ptCreditNote,
				ptRefund = CommonOperType.ptRefund
			}
		}
	}
}

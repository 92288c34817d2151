// Stand-in for the warehouse program's data library, additions for part 028: a VAT group found by a long ID
// (028 passes the ECR's section number as it reads it from the frame).
namespace Telbebex.Nomenclatures
{
	public abstract partial class VATGroupNomenclature
	{
		public INomenclature.SearchResultsType Find(long id)
		{
			return Find((int)id);
		}
	}
}

// Stand-in for the warehouse program's data library, addition for part 024: Find(long) on the common base of
// the nomenclatures, which finds the record by its ID through the list's own Find(int).
namespace Telbebex.Nomenclatures
{
	public abstract partial class Nomenclature
	{
		public INomenclature.SearchResultsType Find(long id)
		{
			return (INomenclature.SearchResultsType)GetType().GetMethod("Find", new[] { typeof(int) }).Invoke(this, new object[] { (int)id });
		}
	}
}

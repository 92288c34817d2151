// Stand-in for the warehouse program's data library, addition for part 023: LoadOperationFromDatabase(number),
// which loads the document of the operation's own type (a sale for the sale operation) by its number.
using Telbebex.Common.CommonModule;

namespace Telbebex.Operations
{
	public abstract partial class operations
	{
		public bool LoadOperationFromDatabase(int number)
		{
			return LoadOperationFromDatabase((TOperType)operType, number);
		}
	}
}

// Stand-in for the warehouse program's data library, addition for part 004: TGood.NominalQtty, the name
// 004 gives the good's normal quantity (goods.NormalQtty, TGood.NormalQtty).
namespace Telbebex.Common.CommonModule
{
	public partial struct TGood
	{
		public double NominalQtty
		{
			get { return NormalQtty; }
			set { NormalQtty = value; }
		}
	}
}

// Stand-in for the warehouse program's data library, additions for part 027: the user's display name, which
// 027 sets when it adds an unknown cashier; the users table keeps it as the second name (Name2).
namespace Telbebex.Common.CommonModule
{
	public partial struct TUser
	{
		public string DisplayName
		{
			get { return Name2; }
			set { Name2 = value; }
		}
	}
}

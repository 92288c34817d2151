// Stand-in for the warehouse program's data library, additions for part 026 (and 030, 037, which set the same
// members): the fields of a partner, good or object record that 026 fills before Partners/Goods/Objects.Add.
// The display values are the second names the tables keep (partners.City2, Phone2, MOL2; objects.Name2);
// Disabled is the Deleted flag (-1 when set, as Goods.Delete writes it); Search is the record's search text,
// which no column keeps.
namespace Telbebex.Common.CommonModule
{
	public partial struct TPartner
	{
		public string Search;

		public string DisplayCity
		{
			set { City2 = value; }
		}

		public string DisplayPhone
		{
			set { Phone2 = value; }
		}

		public string DisplayMOL
		{
			set { MOL2 = value; }
		}

		public bool Disabled
		{
			set { Deleted = value ? -1 : 0; }
		}
	}

	public partial struct TObject
	{
		public string DisplayName
		{
			set { Name2 = value; }
		}

		public bool Disabled
		{
			set { Deleted = value ? -1 : 0; }
		}
	}
}

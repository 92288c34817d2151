// Stand-in for the warehouse program's data library: additions for part 005 (and the parts 020-026 that
// import the same namespaces).
namespace Telbebex.Operations.Settings
{
	/// <summary>
	/// 005 imports the namespace Telbebex.Operations.Settings but uses none of its members; this type only makes
	/// the namespace exist.
	/// </summary>
	public static partial class SettingsNamespace
	{
	}
}

// Stand-in additions for part 032 (the warehouse program's data library): the forms of Find/Add that
// 032 calls on a nomenclature through its base type, handed on to the list's own Find/Add.
using System;
using System.Reflection;

namespace Telbebex.Nomenclatures
{
	public abstract partial class Nomenclature
	{
		public INomenclature.SearchResultsType Find(int id)
		{
			return (INomenclature.SearchResultsType)Own("Find", typeof(int)).Invoke(this, new object[] { id });
		}

		// findExact: the list's Find takes a code or a name as it stands.
		public INomenclature.SearchResultsType Find(string codeOrName, bool findExact)
		{
			return (INomenclature.SearchResultsType)Own("Find", typeof(string)).Invoke(this, new object[] { codeOrName });
		}

		public bool Add(bool check)
		{
			return (bool)Own("Add", typeof(bool)).Invoke(this, new object[] { check });
		}

		private MethodInfo Own(string name, Type argument)
		{
			MethodInfo method = GetType().GetMethod(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly, null, new Type[] { argument }, null);
			if (method == null) throw new NotSupportedException(GetType().Name + "." + name + "(" + argument.Name + ")");
			return method;
		}
	}
}

// Stand-in for the warehouse database (SQL Server), addition for part 003: SQL Server's ISNUMERIC(x) as a
// SQLite function (1 when the text reads as a number, else 0), used by 003's
// "MAX(CASE IsNumeric(Barcode1) WHEN 1 THEN CAST(Barcode1 AS float) ELSE 0 END)".
using System;
using System.Globalization;
using Mono.Data.Sqlite;

namespace Telbebex.Data
{
	public partial class Database
	{
		private static readonly bool isNumericRegistered = RegisterIsNumeric();

		private static bool RegisterIsNumeric()
		{
			SqliteFunction.RegisterFunction(typeof(IsNumericFunction));
			return true;
		}

		[SqliteFunction(Name = "ISNUMERIC", Arguments = 1, FuncType = FunctionType.Scalar)]
		private class IsNumericFunction : SqliteFunction
		{
			public override object Invoke(object[] args)
			{
				if (args[0] == null || args[0] is DBNull) return 0;
				if (!(args[0] is string)) return 1;
				double d;
				return double.TryParse((string)args[0], NumberStyles.Float | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol,
					CultureInfo.InvariantCulture, out d) ? 1 : 0;
			}
		}
	}
}

// Stand-in for the warehouse program's data library: Telbebex.Data.Database, the connection to the
// warehouse database (SQL Server, Access, Oracle... in the original). Here every engine is one SQLite
// file reached through Mono.Data.Sqlite; the SQL given is run as it is, after the rewrites below.
//
// Which file: the database name (or the path of the file-database constructor) names it.
//   - an existing file, or a rooted path, is taken as it is;
//   - otherwise "<name>.db" (or "<name>" when it has an extension) in the folder of the App.config
//     that the last Telbebex.Setup.Configuration(path) read, else in the current folder.
// MakeDatabase.exe makes "<name>.db" beside the App.config it writes.
//
// SQL Server forms rewritten for SQLite (and nothing else):
//   SELECT [DISTINCT] TOP n ...     -> SELECT [DISTINCT] ... LIMIT n   (at the end of that SELECT)
//   GETDATE()                       -> datetime('now','localtime')
//   ISNULL(                         -> IFNULL(
//   'text' + x (a + beside a string literal or a text function in the same term) -> 'text' || x
//   CONVERT(type, x)                -> CAST(x AS type)   (CONVERT(datetime, x) -> (x): dates are ISO text)
//   CONVERT(type, x, style)         -> strftime(format of the style, x)  (styles 23, 101-105, 108, 112, 120, 121)
//   INSERT INTO t VALUES (...)      -> INSERT INTO t (every column but the identity key) VALUES (...)
//   LEFT(x, n) -> substr(x, 1, n);  RIGHT(x, n) -> substr(x, -(n))
//   a batch with #t/##t temp tables: IF OBJECT_ID('tempdb..##t') IS NOT NULL BEGIN DROP TABLE ##t END ->
//   DROP TABLE IF EXISTS temp."##t"; CREATE TABLE ##t -> CREATE TEMP TABLE "##t"; its statements get ';' between them
//   UPDATE t SET t.c = x FROM t JOIN ... WHERE w -> UPDATE t SET c = x WHERE rowid IN (SELECT t.rowid FROM t JOIN ... WHERE w)
//   UPDATE t SET t.c = x WHERE w    -> UPDATE t SET c = x WHERE w
//   'yyyy.MM.dd' (a date literal with dots) -> 'yyyy-MM-dd'
//   GETDATE() - n                   -> datetime('now','localtime','-n days')
//   ALTER TABLE t [NO]CHECK CONSTRAINT ALL, SET IDENTITY_INSERT t ON|OFF -> dropped (SQLite takes explicit identity values)
//   IF OBJECT_ID('name') IS NULL SELECT 'a' ELSE SELECT 'b' -> 'a' or 'b' as SQLite has an object of that name or not
// SQLite functions added: LEN(x), YEAR(d), MONTH(d), DAY(d).
// Values are bound to '?' placeholders in order. Integer results come back as Int32 (as from SQL Server's int).
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Telbebex.Data
{
	public partial class Database
	{
		/// <summary>
		/// Engine of the connection. The spellings differ between the parts; members naming the same
		/// engine share a value.
		/// </summary>
		public enum DatabaseTypes
		{
			msAccess = 0,
			SQLServer = 1, MSSQL = 1, SQLLocallyInstalled = 1,
			Oracle = 2,
			Postgre = 3,
			MySQLServer = 4, MyQSL = 4,
			Sybase = 5
		}

		/// <summary>
		/// Folder of the App.config last read by a Configuration; relative database names are looked up there.
		/// </summary>
		internal static string DefaultFolder;

		/// <summary>
		/// Seconds a command waits for a locked database.
		/// </summary>
		public static int CommandTimeOut { get; set; } = 30;

		private readonly object sync = new object();
		private readonly string fileName;
		private SqliteConnection connection;
		private SqliteTransaction transaction;
		private int transactionDepth;

		static Database()
		{
			SqliteFunction.RegisterFunction(typeof(LenFunction));
			SqliteFunction.RegisterFunction(typeof(YearFunction));
			SqliteFunction.RegisterFunction(typeof(MonthFunction));
			SqliteFunction.RegisterFunction(typeof(DayFunction));
		}

		/// <summary>
		/// File database (Access in the original).
		/// </summary>
		public Database(string filePath)
		{
			DatabaseType = DatabaseTypes.msAccess;
			DatabaseName = filePath;
			fileName = ResolveFile(filePath);
		}

		public Database(string server, string user, string password, string database, DatabaseTypes type)
			: this(server, user, password, database, type, "")
		{
		}

		public Database(string server, string user, string password, string database, DatabaseTypes type, string oracleSid)
		{
			ServerName = server;
			UserName = user;
			UserPassword = password;
			DatabaseName = database;
			DatabaseType = type;
			OracleSID = oracleSid;
			fileName = ResolveFile(database);
		}

		public DatabaseTypes DatabaseType { get; private set; }
		public string ServerName { get; set; }
		public string UserName { get; set; }
		public string UserPassword { get; set; }
		public string DatabaseName { get; set; }
		public string OracleSID { get; set; }
		public bool UseThreading { get; set; }
		public bool UseTransactions { get; set; }

		private static string ResolveFile(string name)
		{
			if (string.IsNullOrEmpty(name))
				return "";
			if (File.Exists(name) || Path.IsPathRooted(name))
				return Path.GetFullPath(name);
			string folder = DefaultFolder ?? Directory.GetCurrentDirectory();
			return Path.Combine(folder, Path.HasExtension(name) ? name : name + ".db");
		}

		private SqliteConnection Connection
		{
			get
			{
				if (connection == null)
				{
					if (!File.Exists(fileName))
						throw new FileNotFoundException("Warehouse database not found", fileName);
					SqliteConnection c = new SqliteConnection("Data Source=" + fileName + ";Version=3;Pooling=False");
					c.Open();
					using (SqliteCommand cmd = c.CreateCommand())
					{
						cmd.CommandText = "PRAGMA busy_timeout = " + (CommandTimeOut * 1000);
						cmd.ExecuteNonQuery();
					}
					connection = c;
				}
				return connection;
			}
		}

		public bool TestConnection()
		{
			try
			{
				lock (sync)
				{
					using (SqliteCommand cmd = Connection.CreateCommand())
					{
						cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master";
						cmd.ExecuteScalar();
					}
				}
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}

		#region Transactions
		/// <summary>
		/// Starts a transaction; nested calls join the open one, which the outermost commit ends.
		/// </summary>
		public void BeginTransaction()
		{
			lock (sync)
			{
				if (transaction == null)
					transaction = Connection.BeginTransaction();
				transactionDepth++;
			}
		}

		public void CommitTransaction()
		{
			lock (sync)
			{
				if (transaction != null && --transactionDepth <= 0)
				{
					transaction.Commit();
					transaction = null;
					transactionDepth = 0;
				}
			}
		}

		/// <summary>
		/// Rolls back the whole open transaction, nested levels included.
		/// </summary>
		public void RollBackTransaction()
		{
			lock (sync)
			{
				if (transaction != null)
				{
					transaction.Rollback();
					transaction = null;
				}
				transactionDepth = 0;
			}
		}
		#endregion

		#region Execute
		public DataSet ExecuteDataset(string sql)
		{
			return ExecuteDataset(sql, "Table", new object[0]);
		}

		public DataSet ExecuteDataset(string sql, params object[] parameters)
		{
			return ExecuteDataset(sql, "Table", parameters);
		}

		public DataSet ExecuteDataset(string sql, string tableName, params object[] parameters)
		{
			DataSet ds = new DataSet();
			lock (sync)
			{
				using (SqliteCommand cmd = CreateCommand(sql, parameters))
				using (SqliteDataReader reader = cmd.ExecuteReader())
				{
					string name = string.IsNullOrEmpty(tableName) ? "Table" : tableName;
					do
					{
						ds.Tables.Add(ReadTable(reader, ds.Tables.Count == 0 ? name : name + ds.Tables.Count));
					} while (reader.NextResult());
				}
			}
			return ds;
		}

		public object ExecuteScalar(string sql)
		{
			return ExecuteScalar(sql, new object[0]);
		}

		public object ExecuteScalar(string sql, params object[] parameters)
		{
			lock (sync)
			{
				using (SqliteCommand cmd = CreateCommand(sql, parameters))
				{
					object value = cmd.ExecuteScalar();
					return value is long ? Narrow((long)value) : value;
				}
			}
		}

		public int ExecuteNonQuery(string sql)
		{
			return ExecuteNonQuery(sql, new object[0]);
		}

		public int ExecuteNonQuery(string sql, params object[] parameters)
		{
			lock (sync)
			{
				using (SqliteCommand cmd = CreateCommand(sql, parameters))
					return cmd.ExecuteNonQuery();
			}
		}

		public int ExecuteNonQuerySpecial(string sql, object[] parameters)
		{
			return ExecuteNonQuery(sql, parameters);
		}

		public DbDataReader ExecuteReader(string sql)
		{
			return ExecuteReader(sql, new object[0]);
		}

		public DbDataReader ExecuteReader(string sql, params object[] parameters)
		{
			lock (sync)
			{
				SqliteCommand cmd = CreateCommand(sql, parameters);
				return cmd.ExecuteReader();
			}
		}

		private SqliteCommand CreateCommand(string sql, object[] parameters)
		{
			SqliteCommand cmd = Connection.CreateCommand();
			cmd.CommandText = NameInsertColumns(Rewrite(sql));
			cmd.Transaction = transaction;
			if (parameters != null)
			{
				foreach (object p in parameters)
				{
					object value = p ?? DBNull.Value;
					if (value is Enum)
						value = Convert.ToInt32(value);
					else if (value is bool)
						value = (bool)value ? 1 : 0;
					else if (value is DateTime && ((DateTime)value).TimeOfDay == TimeSpan.Zero)
						value = ((DateTime)value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
					SqliteParameter parameter = cmd.CreateParameter();
					parameter.Value = value;
					cmd.Parameters.Add(parameter);
				}
			}
			return cmd;
		}

		private static object Narrow(long value)
		{
			if (value >= int.MinValue && value <= int.MaxValue)
				return (int)value;
			return value;
		}

		/// <summary>
		/// Reads one result into a table whose column types follow the values as SQL Server would give
		/// them: integers as Int32 (Int64 only when too big), mixed numbers as Double.
		/// </summary>
		private static DataTable ReadTable(SqliteDataReader reader, string name)
		{
			DataTable table = new DataTable(name);
			int count = reader.FieldCount;
			List<object[]> rows = new List<object[]>();
			while (reader.Read())
			{
				object[] values = new object[count];
				for (int i = 0; i < count; i++)
					values[i] = reader.IsDBNull(i) ? DBNull.Value : reader.GetValue(i);
				rows.Add(values);
			}

			Type[] types = new Type[count];
			for (int i = 0; i < count; i++)
			{
				Type type = null;
				bool wide = false;
				foreach (object[] values in rows)
				{
					object v = values[i];
					if (v == DBNull.Value) continue;
					Type t = v.GetType();
					if (t == typeof(long) || t == typeof(int) || t == typeof(short) || t == typeof(byte))
					{
						long l = Convert.ToInt64(v);
						if (l < int.MinValue || l > int.MaxValue) wide = true;
						t = typeof(int);
					}
					else if (t == typeof(float) || t == typeof(decimal))
						t = typeof(double);
					if (type == null)
						type = t;
					else if (type != t)
					{
						if ((type == typeof(int) || type == typeof(double)) && (t == typeof(int) || t == typeof(double)))
							type = typeof(double);
						else
							type = typeof(object);
					}
				}
				if (type == null)
				{
					try { type = reader.GetFieldType(i); }
					catch { type = typeof(string); }
					if (type == typeof(long) || type == typeof(short) || type == typeof(byte)) type = typeof(int);
					if (type == typeof(float) || type == typeof(decimal)) type = typeof(double);
				}
				if (type == typeof(int) && wide) type = typeof(long);
				types[i] = type;

				string columnName = reader.GetName(i);
				if (string.IsNullOrEmpty(columnName)) columnName = "Column" + (i + 1);
				string unique = columnName;
				for (int n = 1; table.Columns.Contains(unique); n++)
					unique = columnName + n;
				table.Columns.Add(unique, type);
			}

			table.BeginLoadData();
			foreach (object[] values in rows)
			{
				for (int i = 0; i < count; i++)
				{
					if (values[i] == DBNull.Value || types[i] == typeof(object)) continue;
					if (values[i].GetType() != types[i])
						values[i] = Convert.ChangeType(values[i], types[i], CultureInfo.InvariantCulture);
				}
				table.Rows.Add(values);
			}
			table.EndLoadData();
			table.AcceptChanges();
			return table;
		}
		#endregion

		#region SQL rewrite
		private static readonly Regex topRegex = new Regex(@"\bSELECT(\s+DISTINCT)?\s+TOP\s*\(?\s*(\d+)\s*\)?(\s+PERCENT)?\s+", RegexOptions.IgnoreCase);
		private static readonly Regex getDateRegex = new Regex(@"\bGETDATE\s*\(\s*\)", RegexOptions.IgnoreCase);
		private static readonly Regex isNullRegex = new Regex(@"\bISNULL\s*\(", RegexOptions.IgnoreCase);
		private static readonly Regex convertRegex = new Regex(@"\bCONVERT\s*\(", RegexOptions.IgnoreCase);
		private static readonly Dictionary<string, string> dateStyles = new Dictionary<string, string>
		{
			{ "23", "%Y-%m-%d" }, { "101", "%m/%d/%Y" }, { "102", "%Y.%m.%d" }, { "103", "%d/%m/%Y" },
			{ "104", "%d.%m.%Y" }, { "105", "%d-%m-%Y" }, { "108", "%H:%M:%S" }, { "112", "%Y%m%d" },
			{ "120", "%Y-%m-%d %H:%M:%S" }, { "121", "%Y-%m-%d %H:%M:%S" }
		};

		private static readonly Regex insertValuesRegex = new Regex(@"^\s*INSERT\s+INTO\s+\[?(\w+)\]?\s+(?=VALUES\s*\()", RegexOptions.IgnoreCase);

		/// <summary>
		/// An INSERT without a column list: SQL Server leaves the identity column out, SQLite wants the others named.
		/// </summary>
		private string NameInsertColumns(string sql)
		{
			Match m = insertValuesRegex.Match(sql);
			if (!m.Success) return sql;
			List<string> columns = new List<string>();
			using (SqliteCommand info = Connection.CreateCommand())
			{
				info.CommandText = "PRAGMA table_info([" + m.Groups[1].Value + "])";
				using (SqliteDataReader reader = info.ExecuteReader())
					while (reader.Read())
						if (!(Convert.ToInt32(reader["pk"]) == 1 && string.Equals(reader["type"].ToString(), "INTEGER", StringComparison.OrdinalIgnoreCase)))
							columns.Add("[" + reader["name"] + "]");
			}
			return m.Value + "(" + string.Join(", ", columns) + ") " + sql.Substring(m.Length);
		}

		/// <summary>
		/// Rewrites the SQL Server forms that SQLite lacks (see the top of the file).
		/// </summary>
		internal static string Rewrite(string sql)
		{
			if (string.IsNullOrEmpty(sql)) return sql;
			sql = dottedDateRegex.Replace(sql, "'$1-$2-$3'");
			sql = RewriteUpdateFrom(sql);
			sql = noCheckRegex.Replace(sql, " ");
			sql = objectIdProbeRegex.Replace(sql, "SELECT CASE WHEN EXISTS (SELECT 1 FROM sqlite_master WHERE name = '$1') THEN $3 ELSE $2 END");
			sql = ReplaceOutsideLiterals(sql, getDateMinusRegex, "datetime('now','localtime','-$1 days')");
			sql = ReplaceOutsideLiterals(sql, getDateRegex, "datetime('now','localtime')");
			sql = ReplaceOutsideLiterals(sql, isNullRegex, "IFNULL(");
			sql = RewriteTop(sql);
			sql = RewriteConvert(sql);
			sql = RewriteLeftRight(sql);
			sql = RewriteTempTables(sql);
			sql = RewriteConcatenation(sql);
			return sql;
		}

		/// <summary>
		/// For each character: true when it lies inside a '...' literal, a "..." or a [...] name.
		/// </summary>
		private static bool[] QuotedMask(string sql)
		{
			bool[] mask = new bool[sql.Length];
			char close = '\0';
			for (int i = 0; i < sql.Length; i++)
			{
				char c = sql[i];
				if (close != '\0')
				{
					mask[i] = true;
					if (c == close)
					{
						if (close != ']' && i + 1 < sql.Length && sql[i + 1] == close) { mask[++i] = true; continue; }
						close = '\0';
					}
				}
				else if (c == '\'' || c == '"') { close = c; mask[i] = true; }
				else if (c == '[') { close = ']'; mask[i] = true; }
			}
			return mask;
		}

		private static string ReplaceOutsideLiterals(string sql, Regex regex, string replacement)
		{
			bool[] mask = QuotedMask(sql);
			return regex.Replace(sql, m => mask[m.Index] ? m.Value : m.Result(replacement));
		}

		private static readonly Regex dottedDateRegex = new Regex(@"'(\d{4})\.(\d{2})\.(\d{2})'");
		private static readonly Regex getDateMinusRegex = new Regex(@"\bGETDATE\s*\(\s*\)\s*-\s*(\d+)\b", RegexOptions.IgnoreCase);
		private static readonly Regex noCheckRegex = new Regex(@"\bALTER\s+TABLE\s+\[?\w+\]?\s+(NO)?CHECK\s+CONSTRAINT\s+ALL\b|\bSET\s+IDENTITY_INSERT\s+\[?\w+\]?\s+(ON|OFF)\b", RegexOptions.IgnoreCase);
		private static readonly Regex objectIdProbeRegex = new Regex(@"^\s*IF\s+OBJECT_ID\s*\(\s*'(\w+)'\s*\)\s+IS\s+NULL\s+SELECT\s+('[^']*')\s+ELSE\s+SELECT\s+('[^']*')\s*$", RegexOptions.IgnoreCase);
		private static readonly Regex updateSetRegex = new Regex(@"^\s*UPDATE\s+\[?(\w+)\]?\s+SET\s+", RegexOptions.IgnoreCase);
		private static readonly Regex updateFromRegex = new Regex(@"^\s*UPDATE\s+(\w+)\s+SET\s+(.+?)\s+FROM\s+(\1\b.+?)\s+WHERE\s+(.+)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);

		/// <summary>
		/// UPDATE t SET t.c = x FROM t JOIN ... WHERE w -> UPDATE t SET c = x WHERE rowid IN (SELECT t.rowid FROM t JOIN ... WHERE w)
		/// </summary>
		private static string RewriteUpdateFrom(string sql)
		{
			Match m = updateFromRegex.Match(sql);
			if (!m.Success)
			{
				Match u = updateSetRegex.Match(sql);
				if (u.Success)
					sql = u.Value + Regex.Replace(sql.Substring(u.Length), @"(^|,)\s*\[?" + u.Groups[1].Value + @"\]?\.(\w+)\s*=", "$1 $2 =", RegexOptions.IgnoreCase);
				return sql;
			}
			string table = m.Groups[1].Value;
			string set = Regex.Replace(m.Groups[2].Value, @"(^|,)\s*" + table + @"\.(\w+)\s*=", "$1 $2 =", RegexOptions.IgnoreCase);
			return "UPDATE " + table + " SET " + set + " WHERE rowid IN (SELECT " + table + ".rowid FROM " + m.Groups[3].Value + " WHERE " + m.Groups[4].Value + ")";
		}

		/// <summary>
		/// Position where the expression or statement that starts at <paramref name="start"/> ends:
		/// the closing parenthesis of the enclosing level, or the end of the text.
		/// </summary>
		private static int EndOfLevel(string sql, bool[] mask, int start, bool stopAtComma)
		{
			int depth = 0;
			for (int i = start; i < sql.Length; i++)
			{
				if (mask[i]) continue;
				char c = sql[i];
				if (c == '(') depth++;
				else if (c == ')') { if (depth == 0) return i; depth--; }
				else if (depth == 0 && (c == ';' || (stopAtComma && c == ','))) return i;
			}
			return sql.Length;
		}

		private static string RewriteTop(string sql)
		{
			while (true)
			{
				bool[] mask = QuotedMask(sql);
				Match m = topRegex.Match(sql);
				while (m.Success && mask[m.Index]) m = m.NextMatch();
				if (!m.Success) return sql;
				int bodyStart = m.Index + m.Length;
				int end = EndOfLevel(sql, mask, bodyStart, false);
				while (end > bodyStart && char.IsWhiteSpace(sql[end - 1])) end--;
				string select = "SELECT" + m.Groups[1].Value + " ";
				sql = sql.Substring(0, m.Index) + select + sql.Substring(bodyStart, end - bodyStart) +
					" LIMIT " + m.Groups[2].Value + sql.Substring(end);
			}
		}

		private static string RewriteConvert(string sql)
		{
			while (true)
			{
				bool[] mask = QuotedMask(sql);
				Match last = null;
				foreach (Match m in convertRegex.Matches(sql))
					if (!mask[m.Index]) last = m;
				if (last == null) return sql;

				int argsStart = last.Index + last.Length;
				List<string> args = new List<string>();
				int pos = argsStart;
				while (true)
				{
					int end = EndOfLevel(sql, mask, pos, true);
					args.Add(sql.Substring(pos, end - pos).Trim());
					if (end >= sql.Length || sql[end] == ')' || sql[end] == ';') { pos = end; break; }
					pos = end + 1;
				}
				if (pos >= sql.Length || sql[pos] != ')' || args.Count < 2)
					return sql;

				string replacement;
				string format;
				if (args.Count >= 3 && dateStyles.TryGetValue(args[2], out format))
					replacement = "strftime('" + format + "', " + args[1] + ")";
				else if (Regex.IsMatch(args[0], @"^(small)?datetime$|^date$", RegexOptions.IgnoreCase))
					replacement = "(" + args[1] + ")";
				else
					replacement = "CAST(" + args[1] + " AS " + args[0] + ")";
				sql = sql.Substring(0, last.Index) + replacement + sql.Substring(pos + 1);
			}
		}

		private enum TokenKind { Literal, Word, Number, Open, Close, Plus, Separator, Other }

		private class Token
		{
			public TokenKind Kind;
			public string Text;
			public int Start;
			public int Depth;
		}

		private static readonly HashSet<string> stopWords = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
		{
			"SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "AS", "ON", "THEN", "ELSE", "WHEN", "END", "CASE",
			"LIKE", "IN", "IS", "BETWEEN", "ORDER", "GROUP", "BY", "HAVING", "SET", "VALUES", "UNION", "JOIN"
		};

		private static readonly HashSet<string> textFunctions = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
		{
			"LTRIM", "RTRIM", "TRIM", "SUBSTRING", "SUBSTR", "LEFT", "RIGHT", "REPLACE", "UPPER", "LOWER", "CHAR", "STRFTIME"
		};

		private static List<Token> Tokenize(string sql)
		{
			List<Token> tokens = new List<Token>();
			int depth = 0;
			int i = 0;
			while (i < sql.Length)
			{
				char c = sql[i];
				int start = i;
				if (char.IsWhiteSpace(c)) { i++; continue; }
				Token t = new Token { Start = start, Depth = depth };
				if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\'' && (i == 0 || !char.IsLetterOrDigit(sql[i - 1]))))
				{
					if (c != '\'') i++;
					i++;
					while (i < sql.Length)
					{
						if (sql[i] == '\'') { if (i + 1 < sql.Length && sql[i + 1] == '\'') i += 2; else { i++; break; } }
						else i++;
					}
					t.Kind = TokenKind.Literal;
				}
				else if (c == '[')
				{
					int close = sql.IndexOf(']', i);
					i = close < 0 ? sql.Length : close + 1;
					t.Kind = TokenKind.Word;
				}
				else if (c == '"')
				{
					int close = sql.IndexOf('"', i + 1);
					i = close < 0 ? sql.Length : close + 1;
					t.Kind = TokenKind.Word;
				}
				else if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
				{
					while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '.' || sql[i] == '$')) i++;
					t.Kind = TokenKind.Word;
				}
				else if (char.IsDigit(c))
				{
					while (i < sql.Length && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
					t.Kind = TokenKind.Number;
				}
				else if (c == '(') { i++; t.Kind = TokenKind.Open; depth++; }
				else if (c == ')') { i++; depth--; t.Kind = TokenKind.Close; t.Depth = depth; }
				else if (c == '+') { i++; t.Kind = TokenKind.Plus; }
				else if (c == ',' || c == ';' || c == '=' || c == '<' || c == '>' || c == '!') { i++; t.Kind = TokenKind.Separator; }
				else { i++; t.Kind = TokenKind.Other; }
				t.Text = sql.Substring(start, i - start);
				if (t.Kind == TokenKind.Word && stopWords.Contains(t.Text)) t.Kind = TokenKind.Separator;
				tokens.Add(t);
			}
			return tokens;
		}

		/// <summary>
		/// True when the term (tokens of one level between separators) holds text: a string literal,
		/// a text function, or a cast to a character type.
		/// </summary>
		private static bool IsTextOperand(List<Token> tokens, int index)
		{
			Token t = tokens[index];
			if (t.Kind == TokenKind.Literal) return true;
			if (t.Kind == TokenKind.Word && index + 1 < tokens.Count && tokens[index + 1].Kind == TokenKind.Open)
			{
				if (textFunctions.Contains(t.Text)) return true;
				if (t.Text.Equals("CAST", StringComparison.OrdinalIgnoreCase) || t.Text.Equals("CONVERT", StringComparison.OrdinalIgnoreCase))
				{
					int depth = tokens[index + 1].Depth + 1;
					for (int j = index + 2; j < tokens.Count && !(tokens[j].Kind == TokenKind.Close && tokens[j].Depth < depth); j++)
						if (tokens[j].Depth == depth && tokens[j].Text.IndexOf("char", StringComparison.OrdinalIgnoreCase) >= 0)
							return true;
				}
			}
			return false;
		}

		private static string RewriteConcatenation(string sql)
		{
			if (sql.IndexOf('+') < 0) return sql;
			List<Token> tokens = Tokenize(sql);
			HashSet<int> replace = new HashSet<int>();
			for (int i = 0; i < tokens.Count; i++)
			{
				if (tokens[i].Kind != TokenKind.Plus || replace.Contains(i)) continue;
				int depth = tokens[i].Depth;
				int first = i, last = i;
				while (first > 0 && !(tokens[first - 1].Depth == depth && tokens[first - 1].Kind == TokenKind.Separator) &&
					!(tokens[first - 1].Kind == TokenKind.Open && tokens[first - 1].Depth == depth - 1) && tokens[first - 1].Depth >= depth)
					first--;
				while (last + 1 < tokens.Count && !(tokens[last + 1].Depth == depth && (tokens[last + 1].Kind == TokenKind.Separator || tokens[last + 1].Kind == TokenKind.Close)) &&
					tokens[last + 1].Depth >= depth)
					last++;
				bool text = false;
				List<int> pluses = new List<int>();
				for (int j = first; j <= last; j++)
				{
					if (tokens[j].Depth != depth) continue;
					if (tokens[j].Kind == TokenKind.Plus) pluses.Add(j);
					else if (IsTextOperand(tokens, j)) text = true;
				}
				if (text) replace.UnionWith(pluses);
			}
			if (replace.Count == 0) return sql;
			StringBuilder sb = new StringBuilder(sql);
			List<int> order = new List<int>(replace);
			order.Sort();
			for (int k = order.Count - 1; k >= 0; k--)
			{
				Token t = tokens[order[k]];
				sb.Remove(t.Start, 1).Insert(t.Start, "||");
			}
			return sb.ToString();
		}
		private static readonly Regex leftRightRegex = new Regex(@"\b(LEFT|RIGHT)\s*\(", RegexOptions.IgnoreCase);

		/// <summary>
		/// LEFT(x, n) -> substr(x, 1, n); RIGHT(x, n) -> substr(x, -(n)).
		/// </summary>
		private static string RewriteLeftRight(string sql)
		{
			while (true)
			{
				bool[] mask = QuotedMask(sql);
				Match last = null;
				foreach (Match m in leftRightRegex.Matches(sql))
					if (!mask[m.Index]) last = m;
				if (last == null) return sql;
				int argsStart = last.Index + last.Length;
				int comma = EndOfLevel(sql, mask, argsStart, true);
				if (comma >= sql.Length || sql[comma] != ',') return sql;
				int close = EndOfLevel(sql, mask, comma + 1, false);
				if (close >= sql.Length || sql[close] != ')') return sql;
				string x = sql.Substring(argsStart, comma - argsStart).Trim();
				string n = sql.Substring(comma + 1, close - comma - 1).Trim();
				string replacement = last.Groups[1].Value.Equals("LEFT", StringComparison.OrdinalIgnoreCase)
					? "substr(" + x + ", 1, " + n + ")" : "substr(" + x + ", -(" + n + "))";
				sql = sql.Substring(0, last.Index) + replacement + sql.Substring(close + 1);
			}
		}

		private static readonly Regex ifDropTempRegex = new Regex(@"\bIF\s+OBJECT_ID\s*\(\s*'tempdb\.\.(#{1,2}\w+)'\s*\)\s+IS\s+NOT\s+NULL\s+(?:BEGIN\s+)?DROP\s+TABLE\s+#{1,2}\w+(?:\s+END\b)?", RegexOptions.IgnoreCase);
		private static readonly Regex tempNameRegex = new Regex(@"(?<![\w""\[.])#{1,2}[A-Za-z_]\w*");
		private static readonly Regex createTempRegex = new Regex(@"\bCREATE\s+TABLE\s+(?="")", RegexOptions.IgnoreCase);
		private static readonly Regex statementRegex = new Regex(@"\b(CREATE|INSERT|DROP|UPDATE|DELETE)\b", RegexOptions.IgnoreCase);

		/// <summary>
		/// A batch with temporary tables (#t, ##t): IF OBJECT_ID('tempdb..##t') IS NOT NULL [BEGIN] DROP TABLE ##t [END]
		/// -> DROP TABLE IF EXISTS temp."##t"; CREATE TABLE ##t -> CREATE TEMP TABLE "##t"; other #t names quoted;
		/// the statements of the batch, written without ';', are separated before each top-level
		/// CREATE, INSERT, DROP, UPDATE and DELETE.
		/// </summary>
		private static string RewriteTempTables(string sql)
		{
			bool[] mask = QuotedMask(sql);
			bool any = false;
			foreach (Match m in tempNameRegex.Matches(sql))
				if (!mask[m.Index]) { any = true; break; }
			if (!any) return sql;
			mask = QuotedMask(sql);
			sql = ifDropTempRegex.Replace(sql, m => mask[m.Index] ? m.Value : "DROP TABLE IF EXISTS temp.\"" + m.Groups[1].Value + "\";");
			mask = QuotedMask(sql);
			sql = tempNameRegex.Replace(sql, m => mask[m.Index] ? m.Value : "\"" + m.Value + "\"");
			sql = ReplaceOutsideLiterals(sql, createTempRegex, "CREATE TEMP TABLE ");

			mask = QuotedMask(sql);
			int[] depth = new int[sql.Length];
			for (int i = 0, d = 0; i < sql.Length; i++)
			{
				if (!mask[i] && sql[i] == '(') d++;
				depth[i] = d;
				if (!mask[i] && sql[i] == ')') d--;
			}
			StringBuilder sb = new StringBuilder(sql);
			List<int> cuts = new List<int>();
			foreach (Match m in statementRegex.Matches(sql))
			{
				if (mask[m.Index] || depth[m.Index] != 0) continue;
				int j = m.Index - 1;
				while (j >= 0 && char.IsWhiteSpace(sql[j])) j--;
				if (j >= 0 && sql[j] != ';') cuts.Add(m.Index);
			}
			for (int k = cuts.Count - 1; k >= 0; k--)
				sb.Insert(cuts[k], "; ");
			return sb.ToString();
		}
		#endregion

		#region SQLite functions
		private static DateTime? ToDate(object value)
		{
			if (value == null || value is DBNull) return null;
			if (value is DateTime) return (DateTime)value;
			DateTime d;
			string s = Convert.ToString(value, CultureInfo.InvariantCulture);
			string[] formats = { "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "dd.MM.yyyy", "dd.MM.yyyy HH:mm:ss" };
			if (DateTime.TryParseExact(s, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return d;
			if (DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return d;
			return null;
		}

		[SqliteFunction(Name = "LEN", Arguments = 1, FuncType = FunctionType.Scalar)]
		private class LenFunction : SqliteFunction
		{
			public override object Invoke(object[] args)
			{
				if (args[0] == null || args[0] is DBNull) return null;
				return Convert.ToString(args[0], CultureInfo.InvariantCulture).TrimEnd(' ').Length;
			}
		}

		[SqliteFunction(Name = "YEAR", Arguments = 1, FuncType = FunctionType.Scalar)]
		private class YearFunction : SqliteFunction
		{
			public override object Invoke(object[] args)
			{
				DateTime? d = ToDate(args[0]);
				return d.HasValue ? (object)d.Value.Year : null;
			}
		}

		[SqliteFunction(Name = "MONTH", Arguments = 1, FuncType = FunctionType.Scalar)]
		private class MonthFunction : SqliteFunction
		{
			public override object Invoke(object[] args)
			{
				DateTime? d = ToDate(args[0]);
				return d.HasValue ? (object)d.Value.Month : null;
			}
		}

		[SqliteFunction(Name = "DAY", Arguments = 1, FuncType = FunctionType.Scalar)]
		private class DayFunction : SqliteFunction
		{
			public override object Invoke(object[] args)
			{
				DateTime? d = ToDate(args[0]);
				return d.HasValue ? (object)d.Value.Day : null;
			}
		}
		#endregion
	}
}

namespace Telbebex.Database
{
	/// <summary>
	/// The parts import this namespace (SaleOperation.cs) but use none of its members; this type only
	/// makes the namespace exist. The database class is Telbebex.Data.Database.
	/// </summary>
	public static partial class DatabaseNamespace
	{
	}
}

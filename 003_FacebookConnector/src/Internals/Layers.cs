using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using EvdeFen.Sql;

namespace FacebookConnector
{
	/// <summary>The layers of the data access chain above OAuthConnection and MetadataConnection (ConnectorConfiguration.CreateDataAccess): each passes requests to the layer below.</summary>
	/// <summary>Binds the command's parameters into the statement (by name; calls and EXEC by position) before the layer below reads it.</summary>
	internal class ParameterBindingAccess : ProxyIDataAccess
	{
		public ParameterBindingAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }

		public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior)
		{
			SqlParser query = sqlQuery.GetQuery();
			if (query != null && query.GetStatement() != null && parameters != null)
			{
				bool byPosition = query.GetCallable() != null || query.GetExec() != null;
				int position = 0;
				foreach (SqlValueExpression marker in query.GetStatement().GetParameterList())
				{
					QueryParameter bound = null;
					if (byPosition)
					{
						bound = position < parameters.Count ? parameters.Get(position) : null;
						position++;
					}
					else
					{
						foreach (QueryParameter p in parameters)
						{
							if (string.Equals(p.GetName().TrimStart('@', ':'), (marker.GetParameterName() ?? "").TrimStart('@', ':'), StringComparison.OrdinalIgnoreCase))
							{
								bound = p;
							}
						}
					}
					if (bound == null)
					{
						throw MessageFormatter.ti("EvdeFenStatement", "Unable to bind the parameter: {0}.", marker.GetParameterName());
					}
					marker.UpdateValue(new SqlValue(bound.GetDataType(), bound.GetOriginalValue()));
				}
			}
			return base.ExecuteQuery(sqlQuery, parameters, behavior);
		}
	}

	internal class EnhancedSqlMarker : ProxyIDataAccess
	{
		public EnhancedSqlMarker(IDataConnection connection, IDataAccess next) : base(connection, next) { }
	}

	internal class OutermostDataAccess : ProxyIDataAccess
	{
		public OutermostDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }
	}

	/// <summary>
	/// Decides whether a query runs as written (DbOptions.QueryEvaluation): every column of its
	/// select must be included (IsColumnIncluded); formula columns are not, unless a subclass says so.
	/// </summary>
	internal class QueryEvaluatorBase : IQueryEvaluation
	{
		private IDataConnection connection;
		private bool executable;

		public IQueryEvaluationResult CanExecute(SQLQuery query)
		{
			SqlQueryStatement select = query.GetQuery().GetSelect();
			if (select != null)
			{
				EvaluateQuery(select);
			}
			return new QueryEvaluationResult(query);
		}

		public IDataConnection GetConnection() { return connection; }
		public void SetConnection(IDataConnection connection) { this.connection = connection; }

		protected internal virtual IQueryEvaluationResult EvaluateQuery(SqlQueryStatement statement)
		{
			executable = true;
			if (statement.GetColumns() != null)
			{
				foreach (SqlColumn column in statement.GetColumns())
				{
					executable &= IsColumnIncluded(column);
				}
			}
			return null;
		}

		protected internal virtual bool IsColumnIncluded(SqlColumn column)
		{
			return !(column is SqlFormulaColumn);
		}

		public bool IsExecutable() { return executable; }
	}

	/// <summary>
	/// Encrypts the OAuth settings file with the key the user gives (OAuthEncryptKey): AES-256,
	/// the key hashed with SHA-256, a random IV before the cipher text, base64. hv names the kind.
	/// </summary>
	internal sealed class EncryptionProvider
	{
		private readonly string kind;
		private Aes aes;

		private EncryptionProvider(string kind, string key)
		{
			this.kind = kind;
			aes = Aes.Create();
			using (SHA256 sha = SHA256.Create())
			{
				aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key));
			}
		}

		public static EncryptionProvider C(string kind, string key)
		{
			return new EncryptionProvider(kind, key);
		}

		public string hv() { return kind; }

		public string eY(string text)
		{
			aes.GenerateIV();
			using (ICryptoTransform t = aes.CreateEncryptor())
			{
				byte[] plain = Encoding.UTF8.GetBytes(text);
				byte[] cipher = t.TransformFinalBlock(plain, 0, plain.Length);
				byte[] all = new byte[aes.IV.Length + cipher.Length];
				Buffer.BlockCopy(aes.IV, 0, all, 0, aes.IV.Length);
				Buffer.BlockCopy(cipher, 0, all, aes.IV.Length, cipher.Length);
				return Convert.ToBase64String(all);
			}
		}

		public string eZ(string text)
		{
			try
			{
				byte[] all = Convert.FromBase64String(text);
				byte[] iv = new byte[16];
				Buffer.BlockCopy(all, 0, iv, 0, 16);
				aes.IV = iv;
				using (ICryptoTransform t = aes.CreateDecryptor())
				{
					return Encoding.UTF8.GetString(t.TransformFinalBlock(all, 16, all.Length - 16));
				}
			}
			catch (Exception)
			{
				return "";
			}
		}

		public void he()
		{
			if (aes != null)
			{
				aes.Dispose();
				aes = null;
			}
		}
	}

	internal static partial class Strings
	{
		/// <summary>A path in a folder (k).</summary>
		public static string k(string folder, string name)
		{
			return QueryExecutorBase.CombinePath(folder ?? "", name);
		}

		/// <summary>Whether a file exists (u).</summary>
		public static bool u(string path)
		{
			return !IsNullOrEmpty(path) && File.Exists(path);
		}

		/// <summary>Equal without case (xv).</summary>
		public static bool xv(string a, string b)
		{
			return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>Whether the list holds the value, without case (xf).</summary>
		public static bool xf(string[] values, string value)
		{
			foreach (string v in values)
			{
				if (xv(v, value)) return true;
			}
			return false;
		}

		/// <summary>A new instance of the type (Dw).</summary>
		public static object Dw(Type type)
		{
			return Activator.CreateInstance(type);
		}

		/// <summary>A path with its environment variables expanded (Dv).</summary>
		public static string Dv(string path)
		{
			return IsNullOrEmpty(path) ? "" : Environment.ExpandEnvironmentVariables(path);
		}

		/// <summary>Takes the lock file of a path: its name, or "" when another holds it (N).</summary>
		public static string N(string owner, string path)
		{
			string lockFile = path + ".lock";
			try
			{
				string folder = Path.GetDirectoryName(Path.GetFullPath(lockFile));
				if (!Directory.Exists(folder)) Directory.CreateDirectory(folder);
				using (new FileStream(lockFile, FileMode.CreateNew, FileAccess.Write)) { }
				return lockFile;
			}
			catch (IOException)
			{
				return "";
			}
		}

		/// <summary>Writes the text to the file (S).</summary>
		public static void S(string text, string path)
		{
			File.WriteAllText(path, text);
		}

		/// <summary>The last write of a file in milliseconds, 0 when it is missing (A).</summary>
		public static long A(string path)
		{
			return File.Exists(path) ? File.GetLastWriteTimeUtc(path).Ticks / TimeSpan.TicksPerMillisecond : 0;
		}

		/// <summary>Deletes a file (T).</summary>
		public static void T(string path)
		{
			if (!IsNullOrEmpty(path) && File.Exists(path)) File.Delete(path);
		}

		/// <summary>Waits on the lock object (q).</summary>
		public static void q(object lockObject, int milliseconds, bool interruptible)
		{
			lock (lockObject)
			{
				System.Threading.Monitor.Wait(lockObject, milliseconds);
			}
		}
	}

	internal partial class PreferenceStore
	{
		/// <summary>The store of a name, made on first use (O).</summary>
		public static PreferenceStore O(string name)
		{
			lock (typeof(PreferenceStore))
			{
				if (allPreferences == null) allPreferences = new CountingMap<string, CountingMap<string, string>>();
				CountingMap<string, string> values = allPreferences.H(name);
				if (values == null)
				{
					values = new CountingMap<string, string>();
					foreach (string script in ExecutionPlan.BuiltIn) values.k(script, script);
					allPreferences.k(name, values);
				}
				PreferenceStore store = new PreferenceStore();
				store.preferences = values;
				return store;
			}
		}

		/// <summary>Whether the store holds the name (x): the metadata scripts the provider answers itself.</summary>
		public bool x(string name)
		{
			return preferences.ContainsKey(name);
		}
	}

	internal partial class ConnectionSession : IConnectionContext, IInternalQueryRunner
	{
		private readonly BatchInfo batchInfo = new BatchInfo();

		/// <summary>The column map queries are translated with (Xs).</summary>
		public ColumnMetadata Xs() { return new ColumnMetadata(null); }

		/// <summary>The query evaluation of the provider (vo): DbOptions.QueryEvaluation.</summary>
		public IQueryEvaluation vo()
		{
			Type type = sC(DbOptions.QueryEvaluation) as Type;
			IQueryEvaluation evaluation = type == null ? new QueryEvaluatorBase() : (IQueryEvaluation)Activator.CreateInstance(type);
			evaluation.SetConnection(this);
			return evaluation;
		}

		/// <summary>The session's own statement runner (l).</summary>
		public IInternalQueryRunner l() { return this; }

		/// <summary>LastResultInfo: the count of the last batch.</summary>
		public IResultSet F(string name)
		{
			return new RowsAffectedResult(batchInfo.Affected);
		}

		/// <summary>The columns of each table of a statement, by lower-case name (l).</summary>
		public SqlParserCache<string, ColumnMetadata> l(SqlStatement statement)
		{
			SqlParserCache<string, ColumnMetadata> map = new SqlParserCache<string, ColumnMetadata>();
			if (statement != null && statement.GetTable() != null)
			{
				SqlTable table = statement.GetTable();
				map.k(table.GetName().ToLowerInvariant(), new ColumnMetadata(GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName())));
			}
			return map;
		}

		/// <summary>The tables of a name (y).</summary>
		public TableInfoList y(string catalog, string schema, string table)
		{
			TableInfoList list = new TableInfoList();
			TableInfo[] tables = GetTables(catalog, schema, table);
			if (tables != null) list.C(tables);
			return list;
		}

		public BatchInfo vv() { return batchInfo; }

		/// <summary>Whether metadata comes only from the schema files, without running scripts (aG).</summary>
		public bool aG() { return false; }

		/// <summary>An engine option as text (sM).</summary>
		public string sM(DbOptions option)
		{
			object value = sC(option);
			return value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
		}
	}
}

namespace FacebookConnector
{
	/// <summary>Names of the deleted-rows tables (Table_Deleted).</summary>
	internal static class SqlUtilities
	{
		public static bool IsDeletedTable(string tableName)
		{
			return tableName != null && tableName.EndsWith("_Deleted", System.StringComparison.OrdinalIgnoreCase);
		}
	}

	internal partial class ConnectionSession
	{
		/// <summary>Writes an error to the log (tY).</summary>
		public void tY(System.Exception ex, int level)
		{
			LogMessage(ex.Message, level);
		}
	}
}

namespace FacebookConnector
{
	internal static partial class Strings
	{
		/// <summary>The parts of a text between separators.</summary>
		public static string[] Split(string value, string separator)
		{
			return (value ?? "").Split(new string[] { separator }, StringSplitOptions.None);
		}

		/// <summary>A text on one line, its runs of white space made one space.</summary>
		public static string Normalize(string value)
		{
			return value == null ? null : System.Text.RegularExpressions.Regex.Replace(value, "\\s+", " ").Trim();
		}

		/// <summary>A text with its HTML entities decoded (wD).</summary>
		public static string wD(string value)
		{
			return System.Net.WebUtility.HtmlDecode(value);
		}

		/// <summary>Writes a generated file (p); overwrite false keeps a file that exists.</summary>
		public static void p(IRequestContext context, string text, string path, bool overwrite)
		{
			WriteFile(context, text, path, overwrite);
		}

		public static void WriteFile(IRequestContext context, string text, string path, bool overwrite)
		{
			string folder = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path));
			if (!System.IO.Directory.Exists(folder)) System.IO.Directory.CreateDirectory(folder);
			if (overwrite || !System.IO.File.Exists(path))
			{
				System.IO.File.WriteAllText(path, text);
			}
			else
			{
				throw MessageFormatter.ti("FileExists", "The file {0} already exists.", path);
			}
		}
	}

	internal partial class ConnectionSession
	{
		/// <summary>The folder of the table definitions (au, GetLocation).</summary>
		public string au() { return aM(); }
		public string GetLocation() { return aM(); }
	}
}

using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The cache databases of a connection (CreateCacheDataAccess): the primary (Y) and secondary (a)
	/// data access of the cache provider the settings name. No cache database provider is part of
	/// this build, so both refuse with the provider's name; a() lets go of what was made.
	/// </summary>
	internal sealed class CacheAccess
	{
		private readonly SharePointConnection2 connection;

		public CacheAccess(SharePointConnection2 connection)
		{
			this.connection = connection;
		}

		public IDataAccess Y(string providerName, NameValueStore properties)
		{
			return Open(providerName, properties);
		}

		public IDataAccess a(string providerName, NameValueStore properties)
		{
			return Open(providerName, properties);
		}

		public void a()
		{
		}

		private IDataAccess Open(string providerName, NameValueStore properties)
		{
			connection.WriteLog("Cache database requested: " + providerName, 2);
			throw ErrorFactory2.Create("CacheException", "The cache database provider {0} is not available.", providerName);
		}
	}

	/// <summary>An API profile the connection reads its tables from (a .APIP file); Lp lets it go.</summary>
	internal class ProfileStore
	{
		protected string location;

		public string GetLocation() { return location; }

		public virtual void Lp() { location = null; }
	}

	/// <summary>The API profile in a .APIP file at a path.</summary>
	internal sealed class ApiProfileFile : ProfileStore
	{
		public ApiProfileFile(string path)
		{
			location = path;
		}
	}

	/// <summary>
	/// A schema script of the connection (the .rsd files in its Location folder) run for its rows:
	/// m finds the script, G runs it. The script runtime is not part of this build, so a script
	/// that is found is refused when it is run.
	/// </summary>
	internal class QueryHandle
	{
		protected readonly SharePointConnection2 connection;

		public QueryHandle(SharePointConnection2 connection, object context)
		{
			this.connection = connection;
		}

		/// <summary>The script of that name in the connection's Location, or null when there is none.</summary>
		public ExecutionTicket m(string scriptName)
		{
			string location = connection.GetLocation();
			if (StringHelper.IsNullOrEmpty(location)) return null;
			string path = System.IO.Path.Combine(location, scriptName);
			return System.IO.File.Exists(path) ? new ExecutionTicket(path) : null;
		}

		public ValueList<BuilderState> G(ExecutionTicket ticket)
		{
			throw ErrorFactory2.Create("ScriptException", "The schema script {0} cannot be run: the script runtime is not available.", ticket.Path);
		}

		/// <summary>The kind of the connection's internal procedure scripts (NAME.mirorel).</summary>
		public const int J = 1;

		/// <summary>The script of that name and kind in the connection's Location, or null.</summary>
		public ExecutionTicket m(string scriptName, int kind) { return m(scriptName); }

		/// <summary>The arguments a script runs with: the request's inputs, its rows handed to the owner.</summary>
		public CommandArguments c(QueryRequest request, ScriptSource owner)
		{
			BuilderState inputs = new BuilderState();
			foreach (System.Collections.Generic.KeyValuePair<string, object> input in request.Inputs) inputs.PutValue(input.Key, input.Value as string);
			return new CommandArguments(inputs);
		}

		/// <summary>Runs the script with the arguments; refused, as G.</summary>
		public void e(CommandArguments args, ExecutionTicket ticket) { G(ticket); }
	}

	/// <summary>A request to run a script: its name and inputs.</summary>
	internal sealed class QueryRequest
	{
		public readonly string Name;
		public readonly NameValueStore Inputs;

		private QueryRequest(string name, NameValueStore inputs) { Name = name; Inputs = inputs; }

		public static QueryRequest l(string name, NameValueStore inputs) { return new QueryRequest(name, inputs ?? new NameValueStore()); }
	}

	/// <summary>The result of an internal procedure run: no rows.</summary>
	internal sealed class EmptyResult : ResultSetOperation
	{
		public EmptyResult() : base(0) { }
	}

	/// <summary>A schema script found to run.</summary>
	internal sealed class ExecutionTicket
	{
		public readonly string Path;

		public ExecutionTicket(string path) { Path = path; }
	}

	/// <summary>A schema script run for its rows (s: by name; no rows when the script is optional and not there).</summary>
	internal sealed class SchemaScriptQuery : QueryHandle
	{
		public SchemaScriptQuery(SharePointConnection2 connection, object context) : base(connection, context)
		{
		}

		public ValueList<BuilderState> s(string scriptName, bool optional)
		{
			ExecutionTicket ticket = m(scriptName);
			if (ticket == null)
			{
				if (optional) return new ValueList<BuilderState>();
				throw ErrorFactory2.Create("ScriptException", "The schema script {0} was not found.", scriptName);
			}
			return G(ticket);
		}
	}

	/// <summary>The general batch manager: each statement of the batch runs on its own.</summary>
	internal sealed class GeneralBatchManager : BatchOperationManager
	{
		public GeneralBatchManager(SharePointConnection2 connection) : base(connection)
		{
		}
	}

	/// <summary>The bulk batch manager (a BULK_* keyword of the statement kind): the statements run as a batch.</summary>
	internal sealed class BulkBatchManager : BatchOperationManager
	{
		public BulkBatchManager(SharePointConnection2 connection) : base(connection)
		{
		}
	}

	/// <summary>
	/// The metadata cache of a connection as a layer of its data access chain: tables, views,
	/// procedures, columns, indexes and parameters asked once are kept in a SchemaCache and given
	/// again until i() drops them (a full listing marks its level as held, so a name not in it is
	/// known to be absent). G tells which cache flags the connection's settings set (CacheMetadata).
	/// </summary>
	internal sealed class SchemaCache2 : ProxyIDataAccess
	{
		private static readonly List<SchemaCache2> all = new List<SchemaCache2>();
		private readonly SharePointConnection2 connection;
		private SchemaCache cache;

		public SchemaCache2(SharePointConnection2 connection, IDataAccess next) : base(connection, next)
		{
			this.connection = connection;
			this.cache = NewCache();
			lock (all) all.Add(this);
		}

		private SchemaCache NewCache()
		{
			return new SchemaCache(connection.GetCatalogName(), connection.GetSchemaName(), 0);
		}

		public static CacheFlags G(SharePointConnection2 connection)
		{
			CacheFlags flags = new CacheFlags();
			flags.IsEnabled = connection.GetBoolProperty("cachemetadata", false);
			return flags;
		}

		/// <summary>Drops what this connection's cache holds.</summary>
		public void i()
		{
			cache = NewCache();
			lock (all) all.Remove(this);
		}

		/// <summary>Drops what the metadata caches of every connection hold (RESET SCHEMA CACHE).</summary>
		public static void Clear()
		{
			SchemaCache2[] caches;
			lock (all) caches = all.ToArray();
			foreach (SchemaCache2 layer in caches) layer.cache = layer.NewCache();
		}

		public override TableInfo[] GetTables(string catalog, string schema, string table)
		{
			TableInfo[] tables = cache.GetTables(catalog, schema, table);
			if (tables != null) return tables;
			tables = base.GetTables(catalog, schema, table);
			if (tables != null) cache.AddTables(catalog, schema, tables);
			if (table == null) cache.ApplyState(CacheEnums.ObjectKind.tables, catalog, schema, CacheEnums.CacheState.lock_Renamed);
			return tables;
		}

		public override TableInfo[] GetViews(string catalog, string schema, string view)
		{
			TableInfo[] views = cache.GetViews(catalog, schema, view);
			if (views != null) return views;
			views = base.GetViews(catalog, schema, view);
			if (views != null) cache.AddViews(catalog, schema, views);
			if (view == null) cache.ApplyState(CacheEnums.ObjectKind.views, catalog, schema, CacheEnums.CacheState.lock_Renamed);
			return views;
		}

		public override SpInfo[] GetProcedures(string catalog, string schema, string procedure)
		{
			SpInfo[] procedures = cache.GetProcedures(catalog, schema, procedure);
			if (procedures != null) return procedures;
			procedures = base.GetProcedures(catalog, schema, procedure);
			if (procedures != null) cache.AddProcedures(catalog, schema, procedures);
			if (procedure == null) cache.ApplyState(CacheEnums.ObjectKind.sps, catalog, schema, CacheEnums.CacheState.lock_Renamed);
			return procedures;
		}

		public override ColumnInfo[] GetColumns(string catalog, string schema, string table)
		{
			ColumnInfo[] columns = cache.GetColumns(catalog, schema, table);
			if (columns != null) return columns;
			columns = base.GetColumns(catalog, schema, table);
			if (columns != null) cache.AddColumns(catalog, schema, table, columns);
			return columns;
		}

		public override IndexInfo[] GetIndexes(string catalog, string schema, string table)
		{
			IndexInfo[] indexes = cache.GetIndexes(catalog, schema, table);
			if (indexes != null) return indexes;
			indexes = base.GetIndexes(catalog, schema, table);
			if (indexes != null) cache.AddIndexes(catalog, schema, table, indexes);
			return indexes;
		}

		public override SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
		{
			SpParameterInfo[] parameters = cache.GetProcedureParameters(catalog, schema, procedure);
			if (parameters != null) return parameters;
			parameters = base.GetProcedureParameters(catalog, schema, procedure);
			if (parameters != null) cache.AddProcedureParameters(catalog, schema, procedure, parameters);
			return parameters;
		}
	}

	/// <summary>
	/// With CacheMetadata on, the metadata of the connection's cache is read again from the source
	/// on a reset (the cached lists are dropped); otherwise it hands each call on.
	/// </summary>
	internal sealed class MetadataRefresher : ProxyIDataAccess
	{
		private readonly SharePointConnection2 connection;

		public MetadataRefresher(SharePointConnection2 connection, IDataAccess next) : base(connection, next)
		{
			this.connection = connection;
		}

		public void Refresh()
		{
			connection.GetSchemaCache().nn();
		}
	}

	/// <summary>The open results of the connections, closed when their connection is reset.</summary>
	internal static class ResultSetManager
	{
		private static readonly Dictionary<SharePointConnection2, List<IResultSet>> open = new Dictionary<SharePointConnection2, List<IResultSet>>();

		public static void Add(SharePointConnection2 connection, IResultSet result)
		{
			lock (open)
			{
				List<IResultSet> results;
				if (!open.TryGetValue(connection, out results)) open[connection] = results = new List<IResultSet>();
				results.Add(result);
			}
		}

		/// <summary>Closes and forgets the open results of the connection.</summary>
		public static void d(SharePointConnection2 connection)
		{
			List<IResultSet> results;
			lock (open)
			{
				if (!open.TryGetValue(connection, out results)) return;
				open.Remove(connection);
			}
			foreach (IResultSet result in results)
			{
				try { result.Close(); } catch (Exception) { }
			}
		}
	}

	/// <summary>Reading references and dotted names out of setting texts.</summary>
	internal static class ValueExpressionHelper
	{
		/// <summary>
		/// A reference text ("(name = Table.Column, Other.Column)"): a list of column references,
		/// each either a dotted column name or "name = dotted column".
		/// </summary>
		public static SqlExpression u(SqlTokenizer tokenizer, SqlStatement statement)
		{
			string text = tokenizer.GetText().Trim();
			if (text.StartsWith("(") && text.EndsWith(")")) text = text.Substring(1, text.Length - 2);
			List<SqlExpression> items = new List<SqlExpression>();
			foreach (string part in text.Split(','))
			{
				string entry = part.Trim();
				if (entry.Length == 0) throw new SqlParseException("Empty reference.", text, -1);
				int equals = entry.IndexOf('=');
				if (equals >= 0)
				{
					items.Add(new SqlCriteria(Column(entry.Substring(0, equals)), ComparisonType.EQUAL, Column(entry.Substring(equals + 1))));
				}
				else
				{
					items.Add(Column(entry));
				}
			}
			return items.Count == 1 ? items[0] : new SqlExpressionList(items.ToArray());
		}

		/// <summary>The catalog, schema and table of a dotted name; the parts not given are null.</summary>
		public static string[] h(SqlTokenizer tokenizer)
		{
			string[] names = Split(tokenizer.GetText());
			string[] parts = new string[3];
			for (int i = 0; i < names.Length && i < 3; i++) parts[3 - names.Length + i] = names[i];
			return parts;
		}

		/// <summary>Whether the expression is a parameter marker.</summary>
		public static bool Y(SqlExpression expression)
		{
			return SqlValueExpression.IsParameter(expression);
		}

		private static SqlGeneralColumn Column(string text)
		{
			string[] names = Split(text);
			if (names.Length == 1) return new SqlGeneralColumn(names[0]);
			SqlTable table = names.Length == 2 ? new SqlTable(names[0]) : new SqlTable(names.Length > 3 ? names[names.Length - 4] : null, names[names.Length - 3], names[names.Length - 2]);
			return new SqlGeneralColumn(table, names[names.Length - 1]);
		}

		private static string[] Split(string text)
		{
			List<string> names = new List<string>();
			foreach (string name in text.Trim().Split('.'))
			{
				string value = ColumnInfoFactory.W(name.Trim());
				if (value.Length == 0) throw new SqlParseException("Empty name.", text, -1);
				names.Add(value);
			}
			if (names.Count > 4) throw new SqlParseException("Too many name parts.", text, -1);
			return names.ToArray();
		}
	}

	/// <summary>
	/// The query evaluation of a connection: which statements its data access runs itself. A query
	/// on the connection's own tables runs there; the engine evaluates the rest.
	/// </summary>
	internal partial class QueryEvaluatorBase : IQueryEvaluation
	{
		protected IDataConnection connection;

		public virtual IQueryEvaluationResult CanExecute(SQLQuery query)
		{
			return this.Walk(query);
		}

		public IDataConnection GetConnection() { return connection; }

		public void SetConnection(IDataConnection connection) { this.connection = connection; }
	}

	/// <summary>The newer general evaluation (NewGeneralEvaluation): the same answers.</summary>
	internal sealed class Placeholder : QueryEvaluatorBase
	{
	}

	internal static partial class ColumnInfoFactory
	{
		private static string primaryKeyNameFormat = "PK_{0}_{1}";

		/// <summary>The name of the primary key a foreign key refers to (the catalog and schema take no part).</summary>
		public static string m(string pkCatalog, string pkSchema, string pkTable, string pkColumn)
		{
			return string.Format(primaryKeyNameFormat, pkTable, pkColumn);
		}

		/// <summary>The extension columns a schema script lists: a row each, with its name, type and size.</summary>
		public static ColumnResolver Uy(ValueList<BuilderState> rows, SharePointConnection2 connection)
		{
			ColumnResolver columns = new ColumnResolver();
			for (int i = 0; i < rows.Count; i++)
			{
				BuilderState row = rows[i];
				string name = row.GetValue("ColumnName") ?? row.GetValue("name");
				if (StringHelper.IsNullOrEmpty(name)) continue;
				int size = StringHelper.ToInt(row.GetValue("Length"), 2000);
				columns.Y(new ColumnInfo(name, ColumnInfo.DATA_TYPE_VARCHAR, size));
			}
			return columns;
		}
	}
}

// Stands in for the schema-script runtime that the part's source lacks: what DataAccessBase
// runs a query through. A query becomes a request (QueryRequest) that the session manager turns
// into an operation context (HttpClientHelper) over the request's values; a pager or a response
// reader then runs the table's script procedure for its rows. The requests, contexts, collected
// rows and slices hold and pass their data for real; running a script needs the script
// interpreter, which isn't in this build, so SessionManager.Execute refuses with a clear error.
using System;
using System.IO;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	/// <summary>A setting of the provider's configuration: its kind and name.</summary>
	internal sealed class ConfigKey
	{
		public readonly int Kind;
		public readonly string Name;

		public ConfigKey(int kind, string name)
		{
			Kind = kind;
			Name = name;
		}
	}

	/// <summary>A data access that lists tables of some types only.</summary>
	internal interface IFilteredAccess
	{
		TableInfo[] GetTablesWithFilter(string catalog, string schema, string tableName, string[] tableTypes);
	}

	/// <summary>What a script is asked to do: the query or procedure, its values and how to reconnect.</summary>
	internal sealed class QueryRequest
	{
		private readonly SQLQuery query;
		private readonly QueryParameterCollection parameters;
		private readonly int batchId;
		private readonly object target;
		private readonly int queryType;
		private readonly ReconnectMode reconnectMode;
		private readonly ObjectDictionary properties;

		public QueryRequest(SQLQuery query, QueryParameterCollection parameters, int batchId, object target, int queryType, ReconnectMode reconnectMode, ObjectDictionary properties)
		{
			this.query = query;
			this.parameters = parameters;
			this.batchId = batchId;
			this.target = target;
			this.queryType = queryType;
			this.reconnectMode = reconnectMode;
			this.properties = properties ?? new ObjectDictionary();
		}

		/// <summary>A request that runs a procedure (its script's path) with the values given.</summary>
		public static QueryRequest ForProcedure(string path, ObjectDictionary args)
		{
			return new QueryRequest(null, null, 0, path, 0, ReconnectMode.Retry, args);
		}

		public SQLQuery GetQuery() { return query; }
		public QueryParameterCollection GetParameters() { return parameters; }
		public int GetBatchId() { return batchId; }
		public object GetTarget() { return target; }
		public int GetQueryType() { return queryType; }
		public ReconnectMode GetReconnectMode() { return reconnectMode; }
		public ObjectDictionary GetProperties() { return properties; }
	}

	/// <summary>Keeps the rows a script hands on.</summary>
	internal sealed class ResultCollector : IResultHandler
	{
		private readonly SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();

		public void HandleRecord(HttpHeaderSet record) { rows.Add(record); }

		public SimpleList<HttpHeaderSet> GetRows() { return rows; }
	}

	/// <summary>
	/// The scripts of a connection's data access: finds a table's or procedure's script among the
	/// provider's schema scripts, makes the context a script runs in and runs it (refused).
	/// </summary>
	internal sealed class SessionManager
	{
		private readonly NativeConnection2 connection;
		private readonly DataAccessBase owner;

		public SessionManager(NativeConnection2 connection, DataAccessBase owner)
		{
			this.connection = connection;
			this.owner = owner;
		}

		/// <summary>The script of a path (its file name among the schema scripts), or null.</summary>
		public ProcedureDescriptor FindProcedure(string path)
		{
			if (ConnectionStringUtil.IsNullOrEmpty(path)) return null;
			string name = Path.GetFileName(path.Replace('\\', '/')).ToUpperInvariant();
			return ProviderSchema.Default().GetScript(name) == null ? null : new ProcedureDescriptor(name);
		}

		/// <summary>
		/// The context of a request: the connection's settings, then the request's values and
		/// named parameters; the rows the script makes go to the collector.
		/// </summary>
		public HttpClientHelper CreateContext(QueryRequest request, ResultCollector collector)
		{
			HttpHeaderSet input = new HttpHeaderSet();
			foreach (string name in connection.ListConnectionPropertyNames()) input.setValue(name, connection.GetConnectionProperty(name));
			foreach (System.Collections.DictionaryEntry e in request.GetProperties()) input.setValue(Convert.ToString(e.Key), Convert.ToString(e.Value));
			if (request.GetParameters() != null)
				foreach (QueryParameter p in request.GetParameters()) input.setValue(p.GetName().TrimStart('@'), p.GetValueAsString());
			HttpClientHelper context = new HttpClientHelper(input, collector);
			context.SetObject("connection", connection);
			if (request.GetQuery() != null) context.SetObject("query", request.GetQuery().GetQuery());
			return context;
		}

		/// <summary>Runs a script: refused, the script interpreter isn't in this build.</summary>
		public void Execute(HttpClientHelper context, ProcedureDescriptor procedure)
		{
			context.bR(procedure.s);
		}
	}

	/// <summary>The rows of a query, got page by page.</summary>
	internal abstract class PagedResult
	{
		public abstract SimpleList<HttpHeaderSet> GetColumns();

		/// <summary>The description of the result's columns, if the script gave one (null: none).</summary>
		public virtual SimpleList<HttpHeaderSet> GetResultSchema() { return null; }

		/// <summary>The columns an INSERT gave back.</summary>
		public virtual ColumnInfoCollection GetInsertColumns() { return new ColumnInfoCollection(new ColumnInfo[0]); }

		public virtual string GetNextPageToken() { return null; }

		public virtual void Close() { }
	}

	/// <summary>
	/// A pager: runs the script of its target (a table or procedure path) in its context and keeps
	/// the rows; a row holding "rows@next" carries the next page's token.
	/// </summary>
	internal abstract class Pager : PagedResult
	{
		protected readonly DataAccessBase Owner;
		protected readonly NativeConnection2 Connection;
		protected readonly HttpClientHelper Context;
		protected readonly SQLQuery Query;
		protected readonly QueryParameterCollection Parameters;
		protected readonly object Target;
		protected readonly ObjectDictionary Properties;
		private SimpleList<HttpHeaderSet> rows;
		private string nextPageToken;

		protected Pager(DataAccessBase owner, NativeConnection2 connection, HttpClientHelper context, SQLQuery query, QueryParameterCollection parameters, object target, ObjectDictionary properties)
		{
			Owner = owner;
			Connection = connection;
			Context = context;
			Query = query;
			Parameters = parameters;
			Target = target;
			Properties = properties;
		}

		public override SimpleList<HttpHeaderSet> GetColumns()
		{
			if (rows == null)
			{
				SessionManager session = Owner.GetSession();
				ProcedureDescriptor procedure = session.FindProcedure(Target as string);
				if (procedure == null)
					throw new ApiException("CoreException", MessageFormatter.Format("No script was found for [{0}].", Target));
				ResultCollector collector = new ResultCollector();
				HttpClientHelper context = new HttpClientHelper(Context.getUri(), collector);
				session.Execute(context, procedure);
				rows = collector.GetRows();
				if (rows.Count > 0)
				{
					nextPageToken = rows[rows.Count - 1].getValue("rows@next");
					if (nextPageToken != null) rows.RemoveAt(rows.Count - 1);
				}
			}
			return rows;
		}

		public override string GetNextPageToken() { return nextPageToken; }
	}

	/// <summary>A pager for a table that isn't paged: one run gives all rows.</summary>
	internal sealed class SinglePagePager : Pager
	{
		public SinglePagePager(DataAccessBase owner, NativeConnection2 connection, HttpClientHelper context, SQLQuery query, QueryParameterCollection parameters, object target, ObjectDictionary properties)
			: base(owner, connection, context, query, parameters, target, properties) { }
	}

	/// <summary>A pager that runs the table's procedure page by page.</summary>
	internal sealed class ProcedurePager : Pager
	{
		public ProcedurePager(DataAccessBase owner, NativeConnection2 connection, HttpClientHelper context, SQLQuery query, QueryParameterCollection parameters, object target, ObjectDictionary properties)
			: base(owner, connection, context, query, parameters, target, properties) { }
	}

	/// <summary>A pager of a batch that may run its pages side by side (ParallelLevel).</summary>
	internal sealed class ParallelPager : Pager
	{
		private readonly int batchId;
		private readonly ReconnectMode reconnectMode;

		public ParallelPager(DataAccessBase owner, NativeConnection2 connection, HttpClientHelper context, SQLQuery query, QueryParameterCollection parameters, int batchId, object target, ObjectDictionary properties, ReconnectMode reconnectMode)
			: base(owner, connection, context, query, parameters, target, properties)
		{
			this.batchId = batchId;
			this.reconnectMode = reconnectMode;
		}
	}

	/// <summary>Client-side paging: the rows of the provider pager, cut into pages by the client pager.</summary>
	internal sealed class ClientSidePager : PagedResult
	{
		private readonly Pager clientPager;
		private readonly Pager providerPager;

		public ClientSidePager(Pager clientPager, Pager providerPager)
		{
			this.clientPager = clientPager;
			this.providerPager = providerPager;
		}

		public override SimpleList<HttpHeaderSet> GetColumns() { return providerPager.GetColumns(); }
		public override string GetNextPageToken() { return providerPager.GetNextPageToken(); }

		public override void Close()
		{
			clientPager.Close();
			providerPager.Close();
		}
	}

	/// <summary>Cuts a query into several (the connection's QuerySlicer option).</summary>
	internal abstract class QuerySlicer
	{
		public abstract SQLQuery[] Slice(NativeConnection2 connection, SQLQuery query);
	}

	/// <summary>The rows of the slices of a query, one after the other.</summary>
	internal sealed class SlicedPagedResult : PagedResult
	{
		private readonly SimpleList<PagedResult> slices = new SimpleList<PagedResult>();

		public SlicedPagedResult(DataAccessBase owner, SQLQuery[] queries, QueryParameterCollection parameters, int batchId, int queryType, string cacheId, ObjectDictionary properties)
		{
			foreach (SQLQuery q in queries) slices.Add(owner.CreateResultSet(q, parameters, batchId, queryType, cacheId, properties));
		}

		public override SimpleList<HttpHeaderSet> GetColumns()
		{
			SimpleList<HttpHeaderSet> rows = new SimpleList<HttpHeaderSet>();
			foreach (PagedResult slice in slices) rows.AddRange(slice.GetColumns());
			return rows;
		}

		public override void Close()
		{
			foreach (PagedResult slice in slices) slice.Close();
		}
	}

	/// <summary>How a table is paged (the connection's PagingMode option): Default pages, Unpaged doesn't.</summary>
	internal sealed class PagingStrategy
	{
		public static readonly PagingStrategy Default = new PagingStrategy();
		public static readonly PagingStrategy Unpaged = new PagingStrategy();

		private PagingStrategy() { }

		public PagingStrategy Resolve(NativeConnection2 connection, SQLQuery query) { return this; }
	}

	/// <summary>A query's key not found in the rows a script gave.</summary>
	internal sealed class ColumnKeyNotFoundException : Exception
	{
		public ColumnKeyNotFoundException(string message) : base(message) { }
	}

	/// <summary>The settings of an HTTP response reader.</summary>
	internal sealed class HttpReaderOptions
	{
	}

	/// <summary>Reads the rows of a request (Read) and keeps them (GetRows).</summary>
	internal abstract class ResponseReader
	{
		protected readonly SessionManager Session;
		protected readonly HttpClientHelper Context;
		protected readonly object CacheId;
		protected readonly ObjectDictionary Properties;
		protected readonly ResultCollector Rows = new ResultCollector();

		protected ResponseReader(SessionManager session, HttpClientHelper context, object cacheId, ObjectDictionary properties)
		{
			Session = session;
			Context = context;
			CacheId = cacheId;
			Properties = properties;
		}

		public abstract void Read();

		public SimpleList<HttpHeaderSet> GetRows() { return Rows.GetRows(); }
	}

	/// <summary>Runs the script a request names (its "script" value) and keeps its rows.</summary>
	internal sealed class ScriptReader : ResponseReader
	{
		public ScriptReader(SessionManager session, HttpClientHelper context, object cacheId, ObjectDictionary properties)
			: base(session, context, cacheId, properties) { }

		public override void Read()
		{
			string path = Context.getValue("script") ?? CacheId as string;
			ProcedureDescriptor procedure = Session.FindProcedure(path);
			if (procedure == null)
				throw new ApiException("CoreException", MessageFormatter.Format("No script was found for [{0}].", path));
			Session.Execute(new HttpClientHelper(Context.getUri(), Rows), procedure);
		}
	}

	/// <summary>
	/// Reads the HTTP response of a script's request (the older and the newer HTTP API); the
	/// request is one the script describes, so it is refused with the script runtime.
	/// </summary>
	internal class LegacyHttpReader : ResponseReader
	{
		protected readonly HttpReaderOptions Options;

		public LegacyHttpReader(SessionManager session, HttpClientHelper context, object cacheId, ObjectDictionary properties, SQLQuery query, HttpReaderOptions options)
			: base(session, context, cacheId, properties)
		{
			Options = options;
		}

		public override void Read()
		{
			throw new ApiException("CoreException", "A script's HTTP request can't be read: the schema-script runtime is not part of this build.");
		}
	}

	internal sealed class HttpApiReader : LegacyHttpReader
	{
		public HttpApiReader(SessionManager session, HttpClientHelper context, object cacheId, ObjectDictionary properties, HttpReaderOptions options)
			: base(session, context, cacheId, properties, null, options) { }
	}
}

using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace FacebookConnector
{
	/// <summary>The access a request needs before it runs (OAuthConnection.Authenticate).</summary>
	internal enum AuthLevel { None, NONE, Metadata, SELECTONLY, Data, ALL, INDEPENDENT, LoaderForRowElement }

	/// <summary>What the stored OAuth token is worth (OAuthConnection.GetTokenState).</summary>
	internal enum TokenState { NoToken, NoExpiry, Valid, ExpiringSoon, Expired }

	/// <summary>Which metadata script lists the tables (sys_tables.rsd) or the views (sys_views.rsd).</summary>
	internal enum TableKind { TABLES, VIEWS }

	/// <summary>The kind of a column schema entry.</summary>
	internal enum SchemaKind { IR }

	/// <summary>Whether a generated schema file is current.</summary>
	internal enum SchemaFileStatus { Missing, UpToDate, Outdated }

	/// <summary>The base of ColumnSchemaOptions.</summary>
	internal class ColumnSchemaBase
	{
	}

	/// <summary>A data access that lists tables of some types.</summary>
	internal interface ITableProvider
	{
		TableInfo[] GetTablesByTypes(string catalog, string schema, string tableName, string[] types);
	}

	/// <summary>Splits one query into several (DbOptions.QuerySlicer: PageQueryRewriter).</summary>
	internal interface IQuerySlicer
	{
		SQLQuery[] SplitQuery(ConnectionSession connection, SQLQuery query);
	}

	/// <summary>Runs a statement of the session's own (LastResultInfo).</summary>
	internal interface IInternalQueryRunner
	{
		IResultSet F(string name);
	}

	/// <summary>The connection a result set reads its settings from.</summary>
	internal interface IConnectionContext
	{
	}

	/// <summary>A missing key in a response; the result is then empty unless ThrowsKeyNotFound is set.</summary>
	internal class ResponseKeyNotFoundException : ConnectorException
	{
		public ResponseKeyNotFoundException(string message) : base("404", message)
		{
		}
	}

	/// <summary>The OAuth token was refused as expired; the call is retried after a refresh.</summary>
	internal class AuthExpiredException : ConnectorException
	{
		public AuthExpiredException(string message) : base("401", message)
		{
		}
	}

	internal class UnsupportedFeatureException : ConnectorException
	{
		public UnsupportedFeatureException(string message) : base("600", message)
		{
		}
	}

	/// <summary>A failure of one request, thrown by the caller (RequestRunner.W).</summary>
	internal class RequestFailure : ConnectorException
	{
		public RequestFailure(Exception inner) : base(inner is ErrorCodedException ? ((ErrorCodedException)inner).GetCode() : "", inner.Message, inner)
		{
		}
	}

	/// <summary>Milliseconds now (CurrentMillis); Copy copies part of an array into another.</summary>
	internal static class Clock
	{
		public static void Copy(Array source, int sourceIndex, Array target, int targetIndex, int length)
		{
			Array.Copy(source, sourceIndex, target, targetIndex, length);
		}

		public static long CurrentMillis()
		{
			return DateTime.UtcNow.Ticks / TimeSpan.TicksPerMillisecond;
		}
	}

	/// <summary>A new row (CreateRow).</summary>
	internal static class RowFactory
	{
		public static ResultRow CreateRow()
		{
			return new IResultRowSource();
		}
	}

	/// <summary>The words of a statement (Words).</summary>
	internal static class SqlHelper
	{
		/// <summary>Whether an expression is a parameter placeholder (IsParameter).</summary>
		public static bool IsParameter(SqlExpression expression)
		{
			return expression is SqlValueExpression && ((SqlValueExpression)expression).IsParameter();
		}

		public static string[] Words(SqlTokenizer tokenizer)
		{
			List<string> words = new List<string>();
			foreach (string word in Regex.Split(tokenizer.GetText() ?? "", "\\s+"))
			{
				if (word.Length > 0)
				{
					words.Add(word.Trim('[', ']', ';'));
				}
			}
			return words.ToArray();
		}
	}

	/// <summary>A setting that is in force while N() has been called more often than T() (nesting depth).</summary>
	internal sealed class ConfigOption
	{
		private readonly int value;
		private readonly string name;
		[ThreadStatic] private static int depth;

		public ConfigOption(int value, string name)
		{
			this.value = value;
			this.name = name;
		}

		public void N() { depth++; }
		public void T() { if (depth > 0) depth--; }
	}

	/// <summary>The rows and counts of the last batch statement, by table (vv).</summary>
	internal sealed class BatchInfo
	{
		public SqlTable Table;
		public string BatchId;
		public ResultList<IParameterBag> Rows;
		public int Affected;
		/// <summary>The statement of the batch, where the caller records it.</summary>
		public SqlParser Parser;

		/// <summary>The table (q), the rows (l), the batch id (d), the statement (C).</summary>
		public SqlTable q() { return Table; }
		public ResultList<IParameterBag> l() { return Rows; }
		public string d() { return BatchId; }
		public SqlParser C() { return Parser; }

		public void N(SqlTable table, string batchId, ResultList<IParameterBag> rows, int affected)
		{
			Table = table;
			BatchId = batchId;
			Rows = rows;
			Affected = affected;
		}
	}

	/// <summary>Tables by name (ConnectionSession.y).</summary>
	internal sealed class TableInfoList : MetadataList<TableInfo>
	{
		/// <summary>The table at a place (T).</summary>
		public TableInfo T(int index) { return this[index]; }

		/// <summary>Sorts the tables by catalog, schema and name (W).</summary>
		public void W()
		{
			Sort((a, b) =>
			{
				int c = string.Compare(a.GetCatalogName(), b.GetCatalogName(), StringComparison.OrdinalIgnoreCase);
				c = c != 0 ? c : string.Compare(a.GetSchemaName(), b.GetSchemaName(), StringComparison.OrdinalIgnoreCase);
				return c != 0 ? c : string.Compare(a.GetTableName(), b.GetTableName(), StringComparison.OrdinalIgnoreCase);
			});
		}
	}

	/// <summary>How a query is paged: L by the client (one request per page read ahead), H by the server.</summary>
	internal sealed class PagingMode
	{
		public static readonly PagingMode L = new PagingMode();
		public static readonly PagingMode H = new PagingMode();

		public PagingMode S(ConnectionSession connection, SQLQuery query)
		{
			return this;
		}
	}

	/// <summary>Turns the parameters of a statement into the inputs of its script (C).</summary>
	internal sealed class ParameterBuilder
	{
		private readonly ConnectionSession connection;

		public ParameterBuilder(ConnectionSession connection)
		{
			this.connection = connection;
		}

		public NameValueTable C(SQLQuery query, QueryParameterCollection parameters)
		{
			NameValueTable input = new NameValueTable();
			if (parameters != null)
			{
				foreach (QueryParameter p in parameters)
				{
					if (p.GetOriginalValue() != null)
					{
						input.O(p.GetName().TrimStart('@'), Convert.ToString(p.GetOriginalValue(), System.Globalization.CultureInfo.InvariantCulture));
					}
				}
			}
			return input;
		}
	}

	/// <summary>One run of a script: the query, its parameters, the script (W), its inputs (y).</summary>
	internal sealed class QueryRequest
	{
		private readonly SQLQuery query;
		private readonly QueryParameterCollection arguments;
		private readonly int depth;
		private readonly object target;
		private readonly int commandType;
		private readonly AuthLevel level;
		private readonly NameValueTable headers;

		public QueryRequest(SQLQuery query, QueryParameterCollection arguments, int depth, object target, int commandType, AuthLevel level, NameValueTable headers)
		{
			this.query = query;
			this.arguments = arguments;
			this.depth = depth;
			this.target = target;
			this.commandType = commandType;
			this.level = level;
			this.headers = headers;
		}

		public static QueryRequest d(string path, NameValueTable headers)
		{
			return new QueryRequest(null, null, 0, path, 0, AuthLevel.ALL, headers);
		}

		public SQLQuery u() { return query; }
		public QueryParameterCollection A() { return arguments; }
		public object W() { return target; }
		public NameValueTable y() { return headers; }
		public int E() { return depth; }
		public int G() { return commandType; }
		public AuthLevel Level() { return level; }
	}

	/// <summary>Options of an HTTP request.</summary>
	internal class RequestOptions
	{
	}

	/// <summary>Collects the rows a script pushes (A).</summary>
	internal sealed class RowCollectingOptions : RequestOptions
	{
		private readonly ResultList<IParameterBag> rows = new ResultList<IParameterBag>();

		public ResultList<IParameterBag> A()
		{
			return rows;
		}
	}

	/// <summary>The context a script runs in: its inputs, the objects (connection, query, parameters) and where its rows go.</summary>
	internal sealed class ScriptContext : RequestContext
	{
		public readonly QueryRequest Request;
		public readonly RowCollectingOptions Options;

		public ScriptContext(IParameterBag inputs, IDictionary<string, object> objects, QueryRequest request, RowCollectingOptions options) : base(inputs, objects)
		{
			Request = request;
			Options = options;
		}
	}

	/// <summary>
	/// A script to run: a schema file (.rsd, .mirorel) of the Location folder, read step by step,
	/// or one of the metadata scripts the provider answers itself (sys_tables, sys_tablecolumns,
	/// sys_data, sys_call).
	/// </summary>
	internal sealed class ExecutionPlan
	{
		internal static readonly string[] BuiltIn = { "sys_tables.rsd", "sys_tablecolumns.rsd", "sys_data.rsd", "sys_call.rsd" };
		private static readonly Regex Step = new Regex("<\\w+:(set|throw|call)\\s([^>]*?)/?>", RegexOptions.Singleline);
		private static readonly Regex Pair = new Regex("([\\w:#.@-]+)\\s*=\\s*(?:\"([^\"]*)\"|'([^']*)')", RegexOptions.Singleline);

		public readonly string Path;
		public readonly string Name;
		public readonly string Text;

		public ExecutionPlan(string path, string text)
		{
			Path = path;
			Name = System.IO.Path.GetFileName(path ?? "");
			Text = text;
		}

		public void Run(ExecutionSession session, ScriptContext context)
		{
			int commandType = context.Request == null ? 0 : context.Request.G();
			if (Text != null)
			{
				if (context.GetInput("@info") != null)
				{
					foreach (IParameterBag row in Columns(Text, System.IO.Path.GetFileNameWithoutExtension(Name)))
					{
						context.Options.A().Add(row);
					}
					return;
				}
				RunSteps(Part(Text, commandType), context);
				return;
			}
			switch (Name.ToLowerInvariant())
			{
				case "sys_tables.rsd":
					foreach (string file in TableFiles(session))
					{
						IParameterBag row = RowFactory.CreateRow();
						string name = System.IO.Path.GetFileNameWithoutExtension(file);
						if (Matches(context.GetInput("TableName"), name))
						{
							row.Set("TableName", name);
							row.Set("TableType", "TABLE");
							row.Set("Description", Info(File.ReadAllText(file), "description"));
							context.Options.A().Add(row);
						}
					}
					break;
				case "sys_tablecolumns.rsd":
					foreach (string file in TableFiles(session))
					{
						string name = System.IO.Path.GetFileNameWithoutExtension(file);
						if (Matches(context.GetInput("TableName"), name))
						{
							foreach (IParameterBag row in Columns(File.ReadAllText(file), name))
							{
								context.Options.A().Add(row);
							}
						}
					}
					break;
				case "sys_data.rsd":
					{
						string table = context.GetInput("Table");
						string file = TableFile(session, table);
						if (file == null)
						{
							throw MessageFormatter.ti("404", "The table [{0}] does not exist.", table);
						}
						RunSteps(Part(File.ReadAllText(file), commandType), context);
						break;
					}
				case "sys_call.rsd":
					{
						string procedure = context.GetInput("Table");
						IRequestHandler handler = Operation(procedure);
						if (handler == null)
						{
							throw MessageFormatter.ti("404", "The stored procedure [{0}] does not exist.", procedure);
						}
						context.eD(handler, context.iK());
						break;
					}
			}
		}

		private static bool Matches(string wanted, string name)
		{
			return Strings.IsNullOrEmpty(wanted) || string.Equals(wanted, name, StringComparison.OrdinalIgnoreCase);
		}

		private static IEnumerable<string> TableFiles(ExecutionSession session)
		{
			string folder = session.Connection.aM();
			if (!Directory.Exists(folder))
			{
				return new string[0];
			}
			string[] files = Directory.GetFiles(folder, "*.rsd");
			Array.Sort(files, StringComparer.OrdinalIgnoreCase);
			return files;
		}

		private static string TableFile(ExecutionSession session, string table)
		{
			if (Strings.IsNullOrEmpty(table))
			{
				return null;
			}
			foreach (string file in TableFiles(session))
			{
				if (string.Equals(System.IO.Path.GetFileNameWithoutExtension(file), table, StringComparison.OrdinalIgnoreCase))
				{
					return file;
				}
			}
			return null;
		}

		private static string Info(string script, string attribute)
		{
			Match info = Regex.Match(script, "<\\w+:info\\s([^>]*)>", RegexOptions.Singleline);
			if (!info.Success)
			{
				return null;
			}
			Dictionary<string, string> a = Attributes(info.Groups[1].Value);
			string value;
			return a.TryGetValue(attribute, out value) ? value : null;
		}

		/// <summary>The attr elements of a script's info block as column rows.</summary>
		private static List<IParameterBag> Columns(string script, string table)
		{
			List<IParameterBag> rows = new List<IParameterBag>();
			foreach (Match m in Regex.Matches(script, "<attr\\s([^>]*?)/?>", RegexOptions.Singleline))
			{
				Dictionary<string, string> a = Attributes(m.Groups[1].Value);
				string value;
				IParameterBag row = RowFactory.CreateRow();
				row.Set("TableName", table);
				row.Set("ColumnName", a.TryGetValue("name", out value) ? value : null);
				row.Set("DataTypeName", a.TryGetValue("xs:type", out value) ? value : "string");
				row.Set("IsKey", a.TryGetValue("key", out value) ? value : "false");
				row.Set("IsReadOnly", a.TryGetValue("readonly", out value) ? value : "false");
				row.Set("IsNullable", a.TryGetValue("required", out value) && Strings.xj(value, false) ? "false" : "true");
				if (a.TryGetValue("columnsize", out value))
				{
					row.Set("ColumnSize", value);
				}
				row.Set("Description", a.TryGetValue("description", out value) ? value : null);
				foreach (KeyValuePair<string, string> pair in a)
				{
					if (pair.Key.StartsWith("other:", StringComparison.OrdinalIgnoreCase))
					{
						row.Set(pair.Key, pair.Value);
					}
				}
				rows.Add(row);
			}
			return rows;
		}

		private static Dictionary<string, string> Attributes(string text)
		{
			Dictionary<string, string> a = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			foreach (Match p in Pair.Matches(text))
			{
				a[p.Groups[1].Value] = p.Groups[2].Success ? p.Groups[2].Value : p.Groups[3].Value;
			}
			return a;
		}

		/// <summary>The part of a script for the statement: GET (select), POST (insert), MERGE (update), DELETE; a script without parts is one part.</summary>
		private static string Part(string script, int commandType)
		{
			string method = commandType == 1 ? "POST" : commandType == 2 ? "MERGE" : commandType == 3 ? "DELETE" : "GET";
			if (!Regex.IsMatch(script, "<\\w+:script\\s+method\\s*="))
			{
				return script;
			}
			Match m = Regex.Match(script, "<\\w+:script\\s+method\\s*=\\s*['\"]" + method + "['\"]\\s*>(.*?)</\\w+:script>", RegexOptions.Singleline);
			if (!m.Success)
			{
				throw MessageFormatter.ti("600", "The operation {0} is not supported on this table.", method);
			}
			return m.Groups[1].Value;
		}

		/// <summary>set puts an input, throw raises its error, call runs the registered operation on the inputs.</summary>
		private static void RunSteps(string part, ScriptContext context)
		{
			IParameterBag input = context.iK();
			foreach (Match step in Step.Matches(part))
			{
				Dictionary<string, string> a = Attributes(step.Groups[2].Value);
				string value;
				switch (step.Groups[1].Value)
				{
					case "set":
						if (a.TryGetValue("attr", out value))
						{
							string name = value.StartsWith("_input.") ? value.Substring(7) : value;
							if (Strings.IsNullOrEmpty(input.GetValue(name)) || !value.StartsWith("_input."))
							{
								input.Set(name, a.TryGetValue("value", out value) ? value : "");
							}
						}
						break;
					case "throw":
						throw new FilterException(a.TryGetValue("code", out value) ? value : "", a.TryGetValue("desc", out value) ? value : "");
					case "call":
						if (a.TryGetValue("op", out value))
						{
							IRequestHandler handler = Operation(value);
							if (handler == null)
							{
								throw MessageFormatter.ti("404", "The operation [{0}] does not exist.", value);
							}
							context.eD(handler, input);
						}
						break;
				}
			}
		}

		/// <summary>"facebookadoSelectOperation" or "TestConnection": the type registered under the key ending in FACEBOOKADOOPS.SELECTOPERATION or .TESTCONNECTION.</summary>
		internal static IRequestHandler Operation(string op)
		{
			if (Strings.IsNullOrEmpty(op))
			{
				return null;
			}
			string name = op.StartsWith("facebookado", StringComparison.OrdinalIgnoreCase) ? op.Substring("facebookado".Length) : op;
			int dot = name.LastIndexOf('.');
			if (dot > 0 && (name.EndsWith(".mirorel", StringComparison.OrdinalIgnoreCase) || name.EndsWith(".rsb", StringComparison.OrdinalIgnoreCase)))
			{
				name = name.Substring(0, dot);
			}
			string suffix = ".FACEBOOKADOOPS." + name.ToUpperInvariant();
			foreach (SqlParserCache<string, Type> types in new SqlParserCache<string, Type>[] { ConnectorConfiguration.OperationTypes, ConnectorConfiguration.FallbackType })
			{
				if (types == null)
				{
					continue;
				}
				foreach (string key in types.Keys())
				{
					if (key.EndsWith(suffix, StringComparison.Ordinal))
					{
						return (IRequestHandler)Activator.CreateInstance(types.H(key));
					}
				}
			}
			return null;
		}
	}

	/// <summary>Finds and runs the scripts of a data access layer (G finds a plan or makes a context; F runs a plan).</summary>
	internal sealed class ExecutionSession
	{
		internal readonly ConnectionSession Connection;
		private readonly QueryExecutorBase owner;

		public ExecutionSession(ConnectionSession connection, QueryExecutorBase owner)
		{
			Connection = connection;
			this.owner = owner;
		}

		/// <summary>The plan of a script path: the file when it exists, a metadata script the provider answers, a registered procedure, or null.</summary>
		public ExecutionPlan G(string path)
		{
			if (Strings.IsNullOrEmpty(path))
			{
				return null;
			}
			string full = File.Exists(path) ? path : System.IO.Path.Combine(Connection.aM(), path);
			if (File.Exists(full))
			{
				return new ExecutionPlan(full, File.ReadAllText(full));
			}
			string name = System.IO.Path.GetFileName(path);
			if (Array.IndexOf(ExecutionPlan.BuiltIn, name.ToLowerInvariant()) >= 0)
			{
				return new ExecutionPlan(path, null);
			}
			return null;
		}

		/// <summary>A context for a request: its inputs and the connection, query and parameters the operations read.</summary>
		public IRequestContext G(QueryRequest request, RowCollectingOptions options)
		{
			IParameterBag input = RowFactory.CreateRow();
			Dictionary<string, object> objects = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
			objects["connection"] = Connection;
			objects["language.service"] = new ServiceProvider(Connection);
			if (request != null)
			{
				if (request.y() != null)
				{
					foreach (KeyValuePair<string, object> pair in request.y())
					{
						input.Set(pair.Key, pair.Value == null ? null : Convert.ToString(pair.Value, System.Globalization.CultureInfo.InvariantCulture));
					}
				}
				if (request.u() != null)
				{
					objects["query"] = request.u().GetQuery();
				}
				objects["parameters"] = request.A();
			}
			return new ScriptContext(input, objects, request, options ?? new RowCollectingOptions());
		}

		/// <summary>Runs the plan in the context; its rows go to the context's options.</summary>
		public void F(IRequestContext context, ExecutionPlan plan)
		{
			ScriptContext script = (ScriptContext)context;
			plan.Run(this, script);
			foreach (IParameterBag row in script.Rows())
			{
				script.Options.A().Add(row);
			}
			script.Rows().Clear();
		}
	}

	/// <summary>A request whose rows are read with ea().</summary>
	internal interface IDataRequest
	{
		void Run();
		ResultList<IParameterBag> ea();
	}

	/// <summary>Runs the script named by retObj in the context.</summary>
	internal class SyncDataRequest : IDataRequest
	{
		protected readonly ExecutionSession session;
		protected readonly IRequestContext context;
		protected readonly object target;
		protected readonly NameValueTable headers;

		public SyncDataRequest(ExecutionSession session, IRequestContext context, object target, NameValueTable headers)
		{
			this.session = session;
			this.context = context;
			this.target = target;
			this.headers = headers;
		}

		public void Run()
		{
			ExecutionPlan plan = session.G(target as string);
			if (plan == null)
			{
				throw MessageFormatter.ti("404", "Invalid object name '{0}'.", target);
			}
			session.F(context, plan);
		}

		public ResultList<IParameterBag> ea()
		{
			return ((ScriptContext)context).Options.A();
		}
	}

	internal class LegacyHttpRequest : SyncDataRequest
	{
		public LegacyHttpRequest(ExecutionSession session, IRequestContext context, object target, NameValueTable headers, RequestOptions options) : base(session, context, target, headers)
		{
		}
	}

	internal class HttpRequest2 : SyncDataRequest
	{
		public HttpRequest2(ExecutionSession session, IRequestContext context, object target, NameValueTable headers, SQLQuery query, RequestOptions options) : base(session, context, target, headers)
		{
		}
	}

	/// <summary>Runs a request (eD) and keeps its failures (W).</summary>
	internal sealed class RequestRunner
	{
		private readonly ConnectionSession connection;
		private readonly IDataRequest request;
		private readonly ResultList<RequestFailure> failures = new ResultList<RequestFailure>();

		public RequestRunner(ConnectionSession connection, IDataRequest request)
		{
			this.connection = connection;
			this.request = request;
		}

		public void eD()
		{
			try
			{
				request.Run();
			}
			catch (Exception ex)
			{
				connection.LogMessage(ex.Message, 1);
				failures.Add(ex as RequestFailure ?? new RequestFailure(ex));
			}
		}

		public ResultList<RequestFailure> W()
		{
			return failures;
		}
	}

	/// <summary>What a query's rows are read from: eX the rows, eU the fields a response declares, ep their columns, eg the next page token, eK releases it.</summary>
	internal abstract class ResultSource
	{
		public abstract ResultList<IParameterBag> eX();

		public virtual ResultList<IParameterBag> eU()
		{
			return null;
		}

		public virtual ColumnMetadata ep()
		{
			return new ColumnMetadata(null);
		}

		public virtual string eg()
		{
			return null;
		}

		public virtual void eK()
		{
		}
	}

	/// <summary>
	/// Reads the rows of a query by its script: each page is one run; a last row with rows@next
	/// (the operation's continuation) starts the next run with it as input.
	/// </summary>
	internal class PagedReader : ResultSource
	{
		protected readonly QueryExecutorBase owner;
		protected readonly ConnectionSession connection;
		protected readonly IRequestContext context;
		protected readonly SQLQuery query;
		protected readonly QueryParameterCollection arguments;
		protected readonly object target;
		protected readonly NameValueTable headers;
		private ResultList<IParameterBag> rows;
		private string nextPage;

		public PagedReader(QueryExecutorBase owner, ConnectionSession connection, IRequestContext context, SQLQuery query, QueryParameterCollection arguments, object target, NameValueTable headers)
		{
			this.owner = owner;
			this.connection = connection;
			this.context = context;
			this.query = query;
			this.arguments = arguments;
			this.target = target;
			this.headers = headers;
		}

		public override ResultList<IParameterBag> eX()
		{
			if (rows != null)
			{
				return rows;
			}
			rows = new ResultList<IParameterBag>();
			ExecutionSession session = owner.GetSession();
			QueryRequest request = ((ScriptContext)context).Request;
			string next = null;
			do
			{
				NameValueTable input = new NameValueTable();
				if (headers != null)
				{
					foreach (KeyValuePair<string, object> pair in headers)
					{
						input.O(pair.Key, pair.Value);
					}
				}
				if (next != null)
				{
					input.O("rows@next", next);
				}
				QueryRequest page = new QueryRequest(query, arguments, request.E(), target, request.G(), request.Level(), input);
				IRequestContext pageContext = session.G(page, new RowCollectingOptions());
				IDataRequest data = owner.CreateDataRequest(pageContext, target, input);
				data.Run();
				ResultList<IParameterBag> pageRows = data.ea();
				string given = next;
				next = null;
				foreach (IParameterBag row in pageRows)
				{
					// The run's own input comes back on its rows; only a new token is a next page.
					string token = row.GetValue("rows@next");
					if (!Strings.IsNullOrEmpty(token) && token != given)
					{
						next = token;
					}
					row.wK("rows@next");
					rows.Add(row);
				}
				nextPage = next;
			}
			while (next != null && !Limited());
			return rows;
		}

		private bool Limited()
		{
			SqlQueryStatement select = query == null ? null : query.GetQuery().GetSelect();
			return select != null && select.GetLimit() > 0 && rows.H() >= select.GetLimit() + Math.Max(0, select.GetOffset());
		}

		public override string eg()
		{
			return nextPage;
		}
	}

	internal sealed class ServerPagedReader : PagedReader
	{
		public ServerPagedReader(QueryExecutorBase owner, ConnectionSession connection, IRequestContext context, SQLQuery query, QueryParameterCollection arguments, object target, NameValueTable headers) : base(owner, connection, context, query, arguments, target, headers)
		{
		}
	}

	internal sealed class ClientPagedReader : PagedReader
	{
		public ClientPagedReader(QueryExecutorBase owner, ConnectionSession connection, IRequestContext context, SQLQuery query, QueryParameterCollection arguments, object target, NameValueTable headers) : base(owner, connection, context, query, arguments, target, headers)
		{
		}
	}

	internal sealed class ParallelReader : PagedReader
	{
		public ParallelReader(QueryExecutorBase owner, ConnectionSession connection, IRequestContext context, SQLQuery query, QueryParameterCollection arguments, int depth, object target, NameValueTable headers, int commandType) : base(owner, connection, context, query, arguments, target, headers)
		{
		}
	}

	/// <summary>The rows of the first reader, then those of the second.</summary>
	internal sealed class CombinedReader : ResultSource
	{
		private readonly PagedReader first;
		private readonly PagedReader second;

		public CombinedReader(PagedReader first, PagedReader second)
		{
			this.first = first;
			this.second = second;
		}

		public override ResultList<IParameterBag> eX()
		{
			ResultList<IParameterBag> rows = new ResultList<IParameterBag>();
			rows.C(first.eX());
			if (first.eg() != null)
			{
				rows.C(second.eX());
			}
			return rows;
		}
	}

	/// <summary>The rows of each slice of a query (QuerySlicer), one after the other.</summary>
	internal sealed class SlicedQueryReader : ResultSource
	{
		private readonly QueryExecutorBase owner;
		private readonly SQLQuery[] slices;
		private readonly QueryParameterCollection arguments;
		private readonly int depth;
		private readonly int commandType;
		private readonly string requestKey;
		private readonly NameValueTable headers;

		public SlicedQueryReader(QueryExecutorBase owner, SQLQuery[] slices, QueryParameterCollection arguments, int depth, int commandType, string requestKey, NameValueTable headers)
		{
			this.owner = owner;
			this.slices = slices;
			this.arguments = arguments;
			this.depth = depth;
			this.commandType = commandType;
			this.requestKey = requestKey;
			this.headers = headers;
		}

		public override ResultList<IParameterBag> eX()
		{
			ResultList<IParameterBag> rows = new ResultList<IParameterBag>();
			foreach (SQLQuery slice in slices)
			{
				rows.C(owner.CreateReader(slice, arguments, depth, commandType, requestKey, headers).eX());
			}
			return rows;
		}
	}
}

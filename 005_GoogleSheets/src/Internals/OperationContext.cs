using System;
using EvdeFen.Sql;

namespace GoogleSheets {
	/// <summary>
	/// The base of the connector's operations: Execute runs Process in a context and lets go of
	/// what the run holds (Release). Configure keeps the context (Context) and takes from it the input item (InputItem), the
	/// connection (u, shared as "connection"), the statement (l, shared as "query") and its table
	/// (M), and makes the request settings (Settings, from Url, RepeatElement and HttpMethod) and the handlers (InitializeHandlers: the response
	/// step ResponseStep and the filter builder d). SendToListener and SendAndPush send the request of the settings through a step:
	/// SendToListener hands each row to a listener that takes rows, as the operation's output row; SendAndPush pushes
	/// the rows the step gives as the operation's own.
	/// </summary>
	internal abstract class OperationContext : IApiMethod {
		protected internal IRequestContext Context;
		protected internal ConnectionHandle u;
		protected internal Item InputItem;
		protected internal ColumnSet TableColumns = new ColumnSet();
		protected internal string Url;
		protected internal SheetsConnectorSetup Setup;
		protected internal IApiMethod ResponseStep;
		protected internal IdColumnFilter d;
		protected internal SqlParser l;
		protected internal string M;
		protected internal string RepeatElement = "/";
		protected internal string HttpMethod = "get";
		protected internal ExpressionList<Item> Records = new ExpressionList<Item>();
		protected internal RequestSettings Settings;

		public void Execute(IRequestContext context) {
			try {
				Process(context);
			} finally {
				Release();
			}
		}

		public virtual void Process(IRequestContext context) {
			Configure(context);
		}

		public virtual void Configure(IRequestContext context) {
			Context = context;
			InputItem = context.GetInputItem();
			u = context.GetObject("connection") as ConnectionHandle;
			l = context.GetObject("query") as SqlParser;
			M = l != null && l.GetStatement() != null ? l.GetStatement().GetTableName() : InputItem.GetEntry("table");
			Settings = new RequestSettings();
			InitializeHandlers();
			if (d != null) d.SetTableName(M);
		}

		public virtual void InitializeHandlers() {
		}

		public virtual void Release() {
		}

		/// <summary>Sends the request of the settings through the step; each row it gives becomes the output row the listener takes.</summary>
		protected internal void SendToListener(IApiMethod step, Item request, object listener, RequestSettings settings) {
			WriteSettings(request, settings);
			IRowSource sink = listener as IRowSource;
			Context.RunWithListener(step, request, sink == null ? null : new RowForwarder(Context, sink));
		}

		/// <summary>Sends the request of the settings through the step; its rows are pushed as the operation's.</summary>
		protected internal void SendAndPush(IApiMethod step, Item request, RequestSettings settings) {
			WriteSettings(request, settings);
			foreach (Item row in Context.RunForRows(step, request)) {
				ConnectionHelpers.CopyParameters(row, Context.GetOutputItem());
				Context.PushOutput();
			}
		}

		/// <summary>Writes the URL, method and read paths of the settings into the request item, as the HTTP step reads them.</summary>
		internal static void WriteSettings(Item request, RequestSettings settings) {
			if (settings == null) return;
			if (!ErrorContext.fY(settings.GetUrl())) request.AddEntry("url", settings.GetUrl());
			if (!ErrorContext.fY(settings.GetRequestType())) request.AddEntry("requesttype", settings.GetRequestType());
			if (request.GetValueCount("repeatelementxpath") == 0)
				foreach (string path in settings.GetRepeatElements()) request.AddEntry("repeatelementxpath#", path);
			if (request.GetValueCount("aggregatepath") == 0)
				foreach (System.Collections.Generic.KeyValuePair<string, string> path in settings.GetAggregatePaths()) {
					request.AddEntry("aggregatepath#", path.Key);
					request.AddEntry("aggregatename#", path.Value);
				}
			if (request.GetValueCount("delimitedname") == 0)
				foreach (System.Collections.Generic.KeyValuePair<string, string> path in settings.GetDelimitedPaths()) {
					request.AddEntry("delimitedname#", path.Key);
					request.AddEntry("delimitedpath#", path.Value);
				}
		}

		/// <summary>Makes each row of a step the operation's output row before its listener takes it.</summary>
		private sealed class RowForwarder : IRowSource {
			private readonly IRequestContext context;
			private readonly IRowSource sink;
			public RowForwarder(IRequestContext context, IRowSource sink) { this.context = context; this.sink = sink; }
			public void ProcessRow(Item row) {
				ConnectionHelpers.CopyParameters(row, context.GetOutputItem());
				sink.ProcessRow(row);
			}
		}
	}

	/// <summary>The setup of the connector an operation was made with (kept in Setup; nothing reads it yet).</summary>
	internal sealed class SheetsConnectorSetup {
	}

	/// <summary>
	/// The filter builder of the operations: BuildFiltersOnce builds the statement's filters once (the Id filter
	/// among them), GetConditions gives them by lower-case column name; the Id filter becomes the range read.
	/// </summary>
	internal class IdColumnFilter : SheetsQueryBuilder {
		public void BuildFiltersOnce() {
			if (Conditions.B() == 0) BuildStatement();
		}

		/// <summary>The Sheets requests take no query text: the filters narrow the range instead.</summary>
		public override string GetQueryText() { return ""; }
	}
}

namespace GoogleSheets {
	/// <summary>
	/// The tables a connection keeps in memory (the rows of a sub-SELECT, LastResultInfo): X makes
	/// a table the current one, j gives the current table its columns (and empties it), R adds a
	/// row to a table, p gives its rows and m tells whether a table of that name is kept.
	/// </summary>
	internal class ResultInfoReader {
		private readonly KeyIndexMap<string, ExpressionList<Item>> rows = new KeyIndexMap<string, ExpressionList<Item>>(StringComparer.OrdinalIgnoreCase);
		private readonly KeyIndexMap<string, ColumnInfo[]> columns = new KeyIndexMap<string, ColumnInfo[]>(StringComparer.OrdinalIgnoreCase);
		private string current;

		public void X(string table) {
			lock (this) {
				current = table;
				if (table != null && !rows.ContainsKey(table)) rows.R(table, new ExpressionList<Item>());
			}
		}

		public void j(ColumnInfo[] tableColumns) {
			lock (this) {
				if (current == null) throw new InvalidOperationException("No table is chosen.");
				columns.R(current, tableColumns);
				rows.R(current, new ExpressionList<Item>());
			}
		}

		public void R(string table, Item row) {
			lock (this) {
				if (!rows.ContainsKey(table)) rows.R(table, new ExpressionList<Item>());
				rows.m(table).Add(row);
			}
		}

		public bool m(string table) {
			lock (this) return table != null && rows.ContainsKey(table);
		}

		public Item[] p(string table) {
			lock (this) {
				if (table == null || !rows.ContainsKey(table)) return new Item[0];
				ExpressionList<Item> list = rows.m(table);
				Item[] result = new Item[list.GetCount()];
				for (int i = 0; i < result.Length; i++) result[i] = list.ItemAt(i);
				return result;
			}
		}

		/// <summary>A kept table as a result set (its columns and rows).</summary>
		public IResultSet Execute(string table) { return new RowResultSet(GetColumns(table), new System.Collections.Generic.List<Item>(p(table))); }

		public ColumnInfo[] GetColumns(string table) {
			lock (this) return table != null && columns.ContainsKey(table) ? columns.m(table) : null;
		}
	}

	/// <summary>
	/// The operation a schema script calls by name (EXECUTEOPERATION): the input's Operation names
	/// the sheet procedure, Drive procedure or sign-in step to run (UploadDocument's
	/// googledriveUploadFile, or googledriveUpdateResource when an Id is given;
	/// DeleteSpreadsheet's SpreadsheetId is the Id of the Drive file, the Spreadsheets table lists the Drive files of the spreadsheet type); PrepareRequest adjusts the request first, and
	/// each record the step gives goes through PrepareRecord before it is pushed.
	/// </summary>
	internal class SheetsOperation : IApiMethod {
		protected internal virtual void PrepareRequest(Item request) {
		}

		protected internal virtual void PrepareRecord(Item record) {
		}

		public void Execute(IRequestContext context) {
			Item request = context.NewItem();
			ConnectionHelpers.CopyParameters(context.GetInputItem(), request);
			PrepareRequest(request);
			string name = request.GetEntry("Operation");
			IApiMethod operation = Resolve(name, request);
			if (operation == null)
				throw new ApiException("500", "The operation [" + name + "] is not supported.");
			foreach (Item record in context.RunForRows(operation, request)) {
				PrepareRecord(record);
				ConnectionHelpers.CopyParameters(record, context.GetOutputItem());
				context.PushOutput();
			}
		}

		private static IApiMethod Resolve(string name, Item request) {
			if (ErrorContext.fY(name)) return null;
			switch (name.ToLowerInvariant()) {
				case "googleauthgetoauthauthorizationurl": return new OAuthUrlHandler();
				case "googleauthgetoauthaccesstoken":
					return ErrorContext.fY(request.GetEntry("code")) && !ErrorContext.fY(request.GetEntry("refreshToken")) ? (IApiMethod)new TokenRefreshHandler() : new OAuthConnectHandler();
				case "googlesheetaddsheet": return new AddSheetAction();
				case "googlesheetdeletesheet": return new DeleteSheetAction();
				case "googlesheetcopysheet": return new CopySheetAction();
				case "googlesheetupdatesheet": return new RenameSheetAction();
				case "googlesheetformatrange": return new FormatRangeAction();
				case "googledrivecreatespreadsheet": return new CreateSpreadsheetOperation();
				case "googledrivedeletespreadsheet":
					request.AddEntry("Id", request.GetEntry("SpreadsheetId"));
					return new DeleteResourceOperation();
				case "googledrivedownloadfile": return new DownloadFileOperation();
				case "googledriveuploadfile": return new UploadFileOperation();
				case "googledriveupdateresource": return new UpdateResourceOperation();
				case "googledrivelistspreadsheets":
					request.AddEntry("Query", "mimeType='application/vnd.google-apps.spreadsheet'");
					return new ListResourcesOperation();
			}
			return null;
		}
	}
}

namespace GoogleSheets {
	/// <summary>The event of a connection whose entries were let go: the run's log takes its id.</summary>
	internal class ConnectionIdEvent : IApiMethod {
		public void Execute(IRequestContext context) {
			context.Log("connectionid", context.GetInput("connectionid"));
		}
	}

	/// <summary>
	/// Reads a schema file a user gives for a table (A gives its text) and its columns and inputs
	/// (R): each attr element is a row of type data, each input element one of type input; the
	/// element's name, xs:type, desc, key, readonly, columnsize, required, references and values
	/// are written as info: entries, other: entries as they are.
	/// </summary>
	internal class MetadataReader {
		private static readonly System.Text.RegularExpressions.Regex Element = new System.Text.RegularExpressions.Regex("<(attr|input)\\s([^>]*?)/?>", System.Text.RegularExpressions.RegexOptions.Singleline);
		private static readonly System.Text.RegularExpressions.Regex Pair = new System.Text.RegularExpressions.Regex("([\\w:#.]+)\\s*=\\s*(?:\"([^\"]*)\"|'([^']*)')", System.Text.RegularExpressions.RegexOptions.Singleline);
		private readonly ConnectionHandle connection;

		public MetadataReader(ConnectionHandle connection, object options) { this.connection = connection; }

		public string A(string file) { return System.IO.File.ReadAllText(Environment.ExpandEnvironmentVariables(file)); }

		public System.Collections.Generic.IList<Item> R(string script) {
			System.Collections.Generic.List<Item> rows = new System.Collections.Generic.List<Item>();
			foreach (System.Text.RegularExpressions.Match element in Element.Matches(script ?? "")) {
				Item row = new Item();
				row.AddEntry("info:type", element.Groups[1].Value == "attr" ? "data" : "input");
				foreach (System.Text.RegularExpressions.Match pair in Pair.Matches(element.Groups[2].Value)) {
					string name = pair.Groups[1].Value;
					string value = System.Net.WebUtility.HtmlDecode(pair.Groups[2].Success ? pair.Groups[2].Value : pair.Groups[3].Value);
					switch (name.ToLowerInvariant()) {
						case "name": row.AddEntry("info:name", value); break;
						case "xs:type": row.AddEntry("info:datatype", value); break;
						case "desc": row.AddEntry("info:description", value); break;
						case "key": row.AddEntry("info:iskey", value); break;
						case "readonly": row.AddEntry("info:isreadonly", value); break;
						case "columnsize": row.AddEntry("info:columnsize", value); break;
						case "required": row.AddEntry("info:required", value); break;
						case "references": row.AddEntry("info:references", value); break;
						case "values": row.AddEntry("info:values", value); break;
						default: row.AddEntry(name, value); break;
					}
				}
				rows.Add(row);
			}
			return rows;
		}
	}

	internal static partial class ConnectionHelpers {
		/// <summary>A value without its currency symbols (and the white space they leave).</summary>
		public static string StripCurrencySymbols(string value) {
			if (value == null) return null;
			System.Text.StringBuilder text = new System.Text.StringBuilder(value.Length);
			foreach (char c in value)
				if (char.GetUnicodeCategory(c) != System.Globalization.UnicodeCategory.CurrencySymbol) text.Append(c);
			return text.ToString().Trim();
		}

		/// <summary>
		/// A value to write to a cell: a date and time in ISO form (2024-01-31T10:20:00) is written
		/// the way a sheet reads a date it is given (2024-01-31 10:20:00); other values stay.
		/// </summary>
		public static string FormatDate(Item settings, string value) {
			DateTime date;
			if (value != null && value.Length >= 19 && value[10] == 'T' &&
				DateTime.TryParse(value, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.RoundtripKind, out date))
				return date.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
			return value;
		}

		/// <summary>The row an UPDATE writes: each SET column with its value, and the key column with the key value.</summary>
		public static Item[] BuildRowParams(SqlParser parser, string keyName, string keyValue) {
			Item row = new Item();
			SqlCollectionEnum<SqlColumn> columns = parser.GetStatement().GetColumns().GetEnumerator();
			try {
				while (columns.MoveNext()) {
					SqlColumn column = columns.Current;
					if (column.GetValueExpr() == null) continue;
					ComparisonOperand operand = new ComparisonOperand();
					SqlApiHelpers.ApplyValueFilter((SqlValueExpression)column.GetValueExpr(), operand);
					row.AddEntry(column.GetColumnName(), operand.i);
				}
			} finally {
				columns.Dispose();
			}
			row.AddEntry(keyName, keyValue);
			return new Item[] { row };
		}
	}
}

using System;
using System.Text;
using EvdeFen.Sql;

namespace GoogleSheets {
	/// <summary>
	/// INSERT into a sheet: the row of the statement's values (or each row of a sub-SELECT) is
	/// appended after the sheet's last row, one cell a column in the column's place.
	/// </summary>
	internal class InsertRowsOperation : InsertOperation {
		private readonly ExpressionList<Item> rowsToSend = new ExpressionList<Item>();

		public override void BuildRows() {
			this.d.BuildFiltersOnce();
			Item row = new Item();
			KeyEnumerator keys = this.d.GetConditions().n();
			while (keys.HasMoreElements()) {
				FilterEntry entry = this.d.GetConditions().m((string)keys.NextElement());
				row.AddEntry(entry.GetKey(), entry.GetValue());
			}
			this.HandleRows(new Item[] { row });
		}

		public override void HandleRows(Item[] rows) {
			if (rows != null) foreach (Item row in rows) rowsToSend.Add(row);
			BatchBuilder batch = new BatchBuilder();
			batch.h("/json/majorDimension", ErrorContext.YI(InputItem.GetEntry("Orientation"), "ROWS"), CategoryCatalog<CategoryKind>.G);
			int index = 0;
			foreach (Item row in rowsToSend) {
				foreach (string column in row.GetNames()) {
					if (ErrorContext.EqualsIC(column, "Id")) continue;
					string value = row.GetEntry(column);
					if (value == null) continue;
					batch.h("/json/values[" + index + "][" + (this.GetColumnOrdinal(column) - 1) + "]", ConnectionHelpers.FormatDate(InputItem, value), CategoryCatalog<CategoryKind>.G);
				}
				index++;
			}
			Url = "https://sheets.googleapis.com/v4/spreadsheets/" + GetSpreadsheetId() + "/values/" + ErrorContext.UrlEncode("'" + GetSheetName() + "'!" + Range.ToA1Notation()) + ":append?" + SheetsConnection.BuildWriteQueryString(InputItem);
			InputItem.AddEntry("postdata", batch.ToString());
			InputItem.AddEntry("header", "false");
			HttpMethod = "POST";
			RepeatElement = "/json/updates";
			singleRowResult = true;
		}

		public override void InsertRow(Item row) {
			pendingRows.Add(row);
		}

		public override void FlushRows(Item row) {
			Records.Add(row);
		}
	}

	/// <summary>
	/// DELETE from a sheet: the rows of the statement's Id (or of each row of a sub-SELECT) are
	/// removed from the sheet, the rows below moving up.
	/// </summary>
	internal class DeleteRowsOperation : SheetsDeleteCommand {
		public override void DeleteAllRows() {
			this.d.BuildFiltersOnce();
			if (!this.d.GetConditions().ContainsKey("id"))
				throw new ApiException("400", "A DELETE must name the Id of the row to delete.");
			BuildDelete(new string[] { this.d.GetConditions().m("id").q() });
			ReportSingleRow = true;
		}

		public override void DeleteRows(Item[] rows) {
			ExpressionList<string> ids = new ExpressionList<string>();
			if (rows != null) foreach (Item row in rows) { ids.Add(row.GetEntry("id")); ResultRows.Add(row); }
			BuildDelete(ids.ToArray());
		}

		/// <summary>One deleteDimension request an id, the highest first so the others keep their place.</summary>
		private void BuildDelete(string[] ids) {
			int[] places = new int[ids.Length];
			for (int i = 0; i < ids.Length; i++) places[i] = ErrorContext.PM(ids[i]);
			Array.Sort(places);
			Array.Reverse(places);
			string dimension = ErrorContext.EqualsIC(InputItem.GetEntry("Orientation"), "COLUMNS") ? "COLUMNS" : "ROWS";
			BatchBuilder batch = new BatchBuilder();
			for (int i = 0; i < places.Length; i++) {
				string path = "/json/requests[" + i + "]/deleteDimension/range/";
				batch.h(path + "sheetId", GetSheetId(), CategoryCatalog<CategoryKind>.a);
				batch.h(path + "dimension", dimension, CategoryCatalog<CategoryKind>.G);
				batch.h(path + "startIndex", (places[i] - 1) + "", CategoryCatalog<CategoryKind>.a);
				batch.h(path + "endIndex", places[i] + "", CategoryCatalog<CategoryKind>.a);
			}
			Url = "https://sheets.googleapis.com/v4/spreadsheets/" + GetSpreadsheetId() + ":batchUpdate" + (ErrorContext.fY(InputItem.GetEntry("APIKey")) ? "" : "?key=" + InputItem.GetEntry("APIKey"));
			InputItem.AddEntry("postdata", batch.ToString());
			InputItem.AddEntry("header", "false");
			HttpMethod = "POST";
			RepeatElement = "/json/";
		}

		public override void DeleteRow(Item row) {
		}
	}

	/// <summary>
	/// The columns of a sheet (LISTCOLUMNS): the first RowScanDepth rows are read and the schema
	/// step names the columns from the header row and types them from the cells; a schema file
	/// the user gives for the table adds its own columns.
	/// </summary>
	internal class DefineTableOperation : ColumnMetadataOperation {
		public override void BuildRequest() {
			ResultStep step = new ResultStep();
			SheetsConnection.AddStandardHandlers(null, step);
			step.L(new SchemaRowProcessor());
			this.ResponseStep = step;
			InputItem.AddEntry("TableName", M);
			// The schema step knows the key by the name the row writers give the first column.
			if (ErrorContext.fY(InputItem.GetEntry("PrimaryKey"))) InputItem.AddEntry("PrimaryKey", ErrorContext.YI(InputItem.GetEntry("primaryKeyIdentifier"), "id"));
			Url = BuildSpreadsheetUrl() + "?" + SheetsConnection.BuildReadQueryString(InputItem);
			RepeatElement = "/json/values";
		}

		public override void ProcessRow(Item row) {
			Context.PushOutput();
		}
	}

	/// <summary>
	/// The sheets of a spreadsheet (the Sheets table): one row a sheet, with the spreadsheet's id
	/// and name and the sheet's properties.
	/// </summary>
	internal class ListSheetsOperation : SheetsConnection, IApiMethod {
		public override void Process(IRequestContext context) {
			Configure(context);
			string id = ErrorContext.YI(InputItem.GetEntry("spreadsheetid"), "");
			if (id.Length == 0) {
				string[] ids = ErrorContext.KY(ErrorContext.YI(u == null ? null : u.GetConnectionProperty("Spreadsheet"), ""), ",");
				foreach (string one in ids) if (!ErrorContext.fY(one)) List(one.Trim());
				return;
			}
			List(id);
		}

		private void List(string spreadsheetId) {
			Item request = Context.NewItem();
			ConnectionHelpers.CopyParameters(InputItem, request);
			request.AddEntry("url", "https://sheets.googleapis.com/v4/spreadsheets/" + spreadsheetId + "?includeGridData=false" + (ErrorContext.fY(InputItem.GetEntry("APIKey")) ? "" : "&key=" + InputItem.GetEntry("APIKey")));
			request.AddEntry("requesttype", "GET");
			string body = SheetsHttp.Get(Context, request);
			System.Xml.Linq.XElement root = SheetsHttp.Parse(body);
			string title = SheetsHttp.Text(root, "properties", "title");
			foreach (System.Xml.Linq.XElement sheet in SheetsHttp.Items(root, "sheets")) {
				Context.AddOutput("SpreadsheetId", SheetsHttp.Text(root, "spreadsheetId"));
				Context.AddOutput("SpreadsheetName", title);
				Context.AddOutput("SheetId", SheetsHttp.Text(sheet, "properties", "sheetId"));
				Context.AddOutput("SheetName", SheetsHttp.Text(sheet, "properties", "title"));
				Context.AddOutput("SheetIndex", SheetsHttp.Text(sheet, "properties", "index"));
				Context.AddOutput("SheetType", SheetsHttp.Text(sheet, "properties", "sheetType"));
				Context.AddOutput("RowCount", SheetsHttp.Text(sheet, "properties", "gridProperties", "rowCount"));
				Context.AddOutput("ColumnCount", SheetsHttp.Text(sheet, "properties", "gridProperties", "columnCount"));
				Context.AddOutput("FrozenRowCount", SheetsHttp.Text(sheet, "properties", "gridProperties", "frozenRowCount"));
				Context.AddOutput("FrozenColumnCount", SheetsHttp.Text(sheet, "properties", "gridProperties", "frozenColumnCount"));
				Context.PushOutput();
			}
		}
	}

	/// <summary>
	/// ClearMetadataCache (SYS_CLEARMETADATACACHE): the metadata the connections of this
	/// connection's settings share is forgotten, and so is the connection's own; the next question
	/// asks the service again. The whole entry goes, whatever CacheType and Name say.
	/// </summary>
	internal class ClearMetadataCacheOperation : IApiMethod {
		public void Execute(IRequestContext context) {
			ConnectionHandle connection = context.GetObject("connection") as ConnectionHandle;
			if (connection != null) connection.ClearMetadataCache();
			context.AddOutput("Success", "true");
			context.PushOutput();
		}
	}

	/// <summary>
	/// CreateSchema: writes the schema file of a table (its columns as attr elements, and the
	/// operations its statements call) to FileName; Result tells Success.
	/// </summary>
	internal class CreateSchemaOperation : IApiMethod {
		public void Execute(IRequestContext context) {
			string table = context.GetInput("TableName");
			string file = context.GetInput("FileName");
			if (ErrorContext.fY(table) || ErrorContext.fY(file))
				throw new ApiException("400", "TableName and FileName are required.");
			ColumnInfo[] columns = SqlApiHelpers.ListColumnsForTable(context, table);
			StringBuilder script = new StringBuilder();
			script.Append("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\" xmlns:xs=\"http://www.melmetro.com/ns/rsbscript/2/xs\" xmlns:other=\"http://www.melmetro.com/ns/rsbscript/2/other\">\n");
			script.Append("  <mirorel:info title=\"").Append(Escape(table)).Append("\">\n");
			foreach (ColumnInfo column in columns) {
				script.Append("    <attr name=\"").Append(Escape(column.GetColumnName())).Append("\" xs:type=\"").Append(Escape(ColumnFactory.A(column.GetDataType()))).Append("\"");
				if (column.GetIsKey()) script.Append(" key=\"true\"");
				if (column.GetIsReadonly()) script.Append(" readonly=\"true\"");
				foreach (string name in column.ListExtraInfoNames())
					if (name.StartsWith("other:", StringComparison.OrdinalIgnoreCase))
						script.Append(" ").Append(name).Append("=\"").Append(Escape(column.GetExtraInfo(name))).Append("\"");
				script.Append(" />\n");
			}
			script.Append("  </mirorel:info>\n");
			Method(script, "GET", context.GetInput("getop"));
			Method(script, "POST", context.GetInput("postop"));
			Method(script, "MERGE", context.GetInput("mergeop"));
			Method(script, "DELETE", context.GetInput("deleteop"));
			script.Append("</mirorel:script>\n");
			System.IO.File.WriteAllText(Environment.ExpandEnvironmentVariables(file), script.ToString());
			context.AddOutput("Result", "Success");
			context.PushOutput();
		}

		private static void Method(StringBuilder script, string method, string op) {
			if (ErrorContext.fY(op)) return;
			script.Append("  <mirorel:script method=\"").Append(method).Append("\">\n    <mirorel:call op=\"").Append(Escape(op)).Append("\">\n      <mirorel:push/>\n    </mirorel:call>\n  </mirorel:script>\n");
		}

		private static string Escape(string text) { return System.Security.SecurityElement.Escape(text ?? ""); }
	}

	/// <summary>A JSON request through the HTTP step's settings (token, proxy, certificate), its body read as an element tree.</summary>
	internal static class SheetsHttp {
		public static string Get(IRequestContext context, Item request) {
			RequestContext call = new RequestContext(request);
			System.Net.HttpWebResponse response = HttpResponseHandler.Send(call);
			string body;
			using (System.IO.StreamReader reader = new System.IO.StreamReader(response.GetResponseStream(), Encoding.UTF8)) body = reader.ReadToEnd();
			response.Close();
			if ((int)response.StatusCode >= 400) {
				string message = null;
				try { message = Text(Parse(body), "error", "message"); } catch (Exception) { }
				throw new ApiException(((int)response.StatusCode).ToString(), ErrorContext.YI(message, response.StatusDescription));
			}
			return body;
		}

		public static System.Xml.Linq.XElement Parse(string json) {
			using (System.Xml.XmlDictionaryReader reader = System.Runtime.Serialization.Json.JsonReaderWriterFactory.CreateJsonReader(Encoding.UTF8.GetBytes(json), System.Xml.XmlDictionaryReaderQuotas.Max))
				return System.Xml.Linq.XElement.Load(reader);
		}

		public static string Text(System.Xml.Linq.XElement element, params string[] path) {
			foreach (string name in path) {
				if (element == null) return null;
				element = element.Element(name);
			}
			return element == null ? null : element.Value;
		}

		public static System.Collections.Generic.IEnumerable<System.Xml.Linq.XElement> Items(System.Xml.Linq.XElement element, string name) {
			System.Xml.Linq.XElement list = element == null ? null : element.Element(name);
			return list == null ? new System.Xml.Linq.XElement[0] : (System.Collections.Generic.IEnumerable<System.Xml.Linq.XElement>)list.Elements();
		}
	}
}

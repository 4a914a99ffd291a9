using System;
using System.Collections.Generic;
using System.IO;
using System.Web.Script.Serialization;
using EvdeFen.Sql;

namespace ceo190K {
	internal static partial class GraphHelpers {
		/// <summary>The Graph root of a connection: its Server, else the Graph service (v1.0); it ends in '/'.</summary>
		public static string GraphRoot(IDataConnection connection) {
			string root = connection == null ? null : connection.GetConnectionProperty("Server");
			if (AL.IsNullOrEmpty(root)) {
				root = "https://graph.microsoft.com/v1.0/";
			}
			return root.EndsWith("/") ? root : root + "/";
		}
	}

	/// <summary>
	/// EXECUTESEARCH: a SELECT on a Graph table: the Graph query translator (GraphQueryTranslator) gives the URL of
	/// the table for the signed-in user, a user or a group (or of one entity, an expansion such as an
	/// event's instances), the query handler adds $select, $filter, $orderby and $top and reads the
	/// JSON rows.
	/// </summary>
	internal class GraphSearchProcedure : ODataQueryHandler, IOperation {
		public new void Run(OperationContext h) {
			Initialize(h);
			GraphQueryTranslator translator = new GraphQueryTranslator();
			translator.u(h);
			SqlParser query = (SqlParser)h.GetObject("query");
			translator.p(query.GetSelect().GetCriteria());
			ddq = translator;
			v = ddr = translator.B();
			dds = AL.DefaultIfEmpty(translator.W(), "entityhref");
			Input.SetAttribute("format", "JSON");
			OperationODataVersion = "4.0";
			T(h);
		}
	}

	/// <summary>
	/// The Graph writes (EXECUTEINSERT, EXECUTEUPDATE, EXECUTEDELETE): the values of the statement
	/// become the properties of the entity (their Graph names and EDM types), sent as JSON to the
	/// URL the Graph query translator gives; each entity the service returns is published.
	/// </summary>
	internal abstract class GraphWriteProcedure : ODataRequestBuilder, IOperation, IItemSink {
		protected internal GraphQueryTranslator t;
		protected internal string table;

		public void Run(OperationContext h) {
			Initialize(h);
			t = new GraphQueryTranslator();
			t.u(h);
			SqlParser query = (SqlParser)h.GetObject("query");
			table = query.GetStatement().GetTableName();
			if (query.GetStatement().GetCriteria() != null) {
				t.p(query.GetStatement().GetCriteria());
			}
			Input.SetAttribute("format", "JSON");
			Input.SetAttribute("odataversion", "4.0");
			Properties(query);
			ODataService service = new ODataService(new OperationContext(Input, this));
			service.SetODataVersion("4.0");
			service.SetFormat("JSON");
			Send(service);
		}

		protected abstract void Send(ODataService service);

		/// <summary>The set columns as propertyname#, propertyvalue#, propertytype# (a complex part as type|type).</summary>
		private void Properties(SqlParser query) {
			if (query.GetStatement().GetColumns() == null || query.GetStatementType() == StatementType.DELETE) return;
			ColumnInfo[] columns = QueryHelpers.GetColumns(Connection, table);
			foreach (SqlColumn column in query.GetStatement().GetColumns()) {
				foreach (ColumnInfo info in columns) {
					if (!StringHelpers.EqualsIgnoreCase(info.GetColumnName(), column.GetColumnName()) || info.GetIsReadonly()) continue;
					string name = AL.DefaultIfEmpty(info.GetExtraInfo("other:internalcolumnname"), info.GetColumnName());
					Input.AddIndexed("propertyname", name);
					Input.AddIndexed("propertyvalue", column.IsValueNull() ? "" : column.EvaluateValue().GetValueAsString(""));
					Input.AddIndexed("propertytype", AL.DefaultIfEmpty(info.GetExtraInfo("other:internaldatatype"), j(info.GetDataType())));
				}
			}
		}

		public void Receive(OperationItem row) {
			OperationItem output = Context.Output();
			if (row.IsPositional()) {
				output.SetPositional(true);
				output.SetPlaces(row.Places());
				output.SetRow(row.Row());
			}
			foreach (string name in row.Names()) {
				output.ReplaceAttribute(name, row.GetAttribute(name));
			}
			output.ReplaceAttribute("@affectedrows", "1");
			Context.Publish();
		}

		public string Describe() {
			return "";
		}
	}

	internal class GraphInsertProcedure : GraphWriteProcedure {
		protected override void Send(ODataService service) {
			string url = t.B();
			string entitySet = table.ToLower();
			if (!url.EndsWith("/")) {
				entitySet = url.Substring(url.LastIndexOf('/') + 1);
				url = url.Substring(0, url.LastIndexOf('/') + 1);
			}
			Input.SetAttribute("url", url);
			Input.SetAttribute("entityset", entitySet);
			service.Insert("POST");
		}
	}

	internal class GraphUpdateProcedure : GraphWriteProcedure {
		protected override void Send(ODataService service) {
			Input.SetAttribute("id", t.B());
			service.Q("PATCH");
		}
	}

	internal class GraphDeleteProcedure : GraphWriteProcedure {
		protected override void Send(ODataService service) {
			Input.SetAttribute("id", t.B());
			service.Delete("DELETE");
			Context.SetOutput("@affectedrows", "1");
			Context.Publish();
		}
	}

	/// <summary>LISTTABLES: the Graph tables of the provider (those its procedures and slicers name), each with its href and entity type.</summary>
	internal class GraphListTablesProcedure : IOperation {
		private static readonly string[][] tables = {
			new string[] { "Calendars", "calendar" }, new string[] { "CalendarGroups", "calendarGroup" }, new string[] { "Events", "event" },
			new string[] { "Groups", "group" }, new string[] { "MailFolders", "mailFolder" }, new string[] { "Messages", "message" }, new string[] { "Users", "user" } };

		public void Run(OperationContext output) {
			string root = GraphHelpers.GraphRoot((ExchangeDataConnection)output.GetObject("connection"));
			foreach (string[] table in tables) {
				GraphListViewsProcedure.i(output, table[0], root + table[0].ToLower(), "EntitySet", table[1], null, null);
			}
		}

		public string Describe() {
			return "<mirorel:info desc='Lists the Graph tables.'><output name='TableName' desc='The name of the table.' /></mirorel:info>";
		}
	}

	/// <summary>LISTCOLUMNS: the columns of a Graph table or view, built from the service's $metadata for its entity type.</summary>
	internal class GraphListColumnsProcedure : ODataMetadataBuilder, IOperation {
		public new void Run(OperationContext context) {
			Initialize(context);
			string table = context.GetInput("tablename");
			TableInfo info = QueryHelpers.FindTable(context, table, true);
			entityTypeName = AL.DefaultIfEmpty(info.GetExtraInfo("entity"), table);
			odataTableName = table;
			navigationPropertiesAsViews = false;
			p(context);
		}
	}

	/// <summary>GETOAUTHACCESSTOKEN: the Azure AD token for Graph.</summary>
	internal class GraphGetOAuthAccessTokenProcedure : IOperation {
		public void Run(OperationContext context) {
			OperationItem outputs = Outputs(context);
			new AzureADOAuthFlow("https://graph.microsoft.com/", outputs).L(context, outputs);
		}

		internal static OperationItem Outputs(OperationContext context) {
			OperationItem outputs = new OperationItem();
			AL.CopyAttributes(context.Input(), outputs, true);
			if (AL.IsNullOrEmpty(outputs.GetAttribute("scope"))) {
				outputs.ReplaceAttribute("scope", "https://graph.microsoft.com/.default offline_access");
			}
			return outputs;
		}

		public string Describe() {
			return "<mirorel:info desc='Gets the OAuth access token for Graph.'><output name='OAuthAccessToken' desc='The access token.' /></mirorel:info>";
		}
	}

	/// <summary>GETOAUTHAUTHORIZATIONURL: the Azure AD sign-in URL for Graph.</summary>
	internal class GraphGetOAuthAuthorizationUrlProcedure : IOperation {
		public void Run(OperationContext context) {
			OperationItem outputs = GraphGetOAuthAccessTokenProcedure.Outputs(context);
			new AzureADOAuthFlow("https://graph.microsoft.com/", outputs).r(context, outputs);
		}

		public string Describe() {
			return "<mirorel:info desc='Gets the OAuth authorization URL for Graph.'><output name='URL' desc='The URL to send the user to.' /></mirorel:info>";
		}
	}

	/// <summary>GETADMINOAUTHAUTHORIZATIONURL: the Azure AD admin consent for Graph.</summary>
	internal class GraphGetAdminOAuthAuthorizationUrlProcedure : IOperation {
		public void Run(OperationContext context) {
			OperationItem outputs = GraphGetOAuthAccessTokenProcedure.Outputs(context);
			new AzureADOAuthFlow("https://graph.microsoft.com/", outputs).Q(context, outputs);
		}

		public string Describe() {
			return "<mirorel:info desc='Gets the admin consent for Graph.'></mirorel:info>";
		}
	}

	/// <summary>DISMISSEVENTREMINDER: dismisses the reminder of an event.</summary>
	internal class GraphDismissEventReminderProcedure : GraphJsonProcedure {
		public override void gs() {
			string eventId = Input.GetAttribute("EventId");
			if (AL.IsNullOrEmpty(eventId)) {
				throw GraphResources.K("500", "Column {0} is required", "EventId");
			}
			g = Input.GetAttribute("url") + O + "events/" + Uri.EscapeDataString(eventId) + "/dismissReminder";
		}
	}

	/// <summary>FORWARDMAIL: forwards a message to recipients (ToRecipients, ';' between them) with a comment.</summary>
	internal class GraphForwardMailProcedure : GraphJsonProcedure {
		public override void gs() {
			string messageId = Input.GetAttribute("MessageId");
			if (AL.IsNullOrEmpty(messageId)) {
				throw GraphResources.K("500", "Column {0} is required", "MessageId");
			}
			List<object> recipients = new List<object>();
			foreach (string address in AL.Split(Input.GetAttribute("ToRecipients"), ";")) {
				if (!AL.IsNullOrEmpty(address.Trim())) {
					recipients.Add(new Dictionary<string, object> { { "emailAddress", new Dictionary<string, object> { { "address", address.Trim() } } } });
				}
			}
			Dictionary<string, object> body = new Dictionary<string, object> { { "comment", Input.GetAttribute("Comment") }, { "toRecipients", recipients } };
			g = Input.GetAttribute("url") + O + "messages/" + Uri.EscapeDataString(messageId) + "/forward";
			M = new JavaScriptSerializer().Serialize(body);
		}
	}

	/// <summary>ADDATTACHMENTS: adds a file (FileName with LocalFile or ContentBytes) to a message (MessageId) or an event (EventId).</summary>
	internal class GraphAddAttachmentsProcedure : GraphJsonProcedure {
		public override void gs() {
			string owner = !AL.IsNullOrEmpty(Input.GetAttribute("MessageId")) ? "messages/" + Uri.EscapeDataString(Input.GetAttribute("MessageId")) : !AL.IsNullOrEmpty(Input.GetAttribute("EventId")) ? "events/" + Uri.EscapeDataString(Input.GetAttribute("EventId")) : null;
			if (owner == null) {
				throw GraphResources.K("500", "Column {0} is required", "MessageId");
			}
			string content = !AL.IsNullOrEmpty(Input.GetAttribute("LocalFile")) ? AL.ToBase64(AL.ReadAllBytes(AL.FileSource(Context, Input.GetAttribute("LocalFile")))) : Input.GetAttribute("ContentBytes");
			Dictionary<string, object> body = new Dictionary<string, object> { { "@odata.type", "#microsoft.graph.fileAttachment" }, { "name", AL.DefaultIfEmpty(Input.GetAttribute("FileName"), Path.GetFileName(Input.GetAttribute("LocalFile"))) }, { "contentBytes", content } };
			g = Input.GetAttribute("url") + O + owner + "/attachments";
			M = new JavaScriptSerializer().Serialize(body);
		}
	}

	/// <summary>DOWNLOADATTACHMENTS: reads the attachments of a message or an event; with DownloadLocation each file is written there.</summary>
	internal class GraphDownloadAttachmentsProcedure : GraphJsonProcedure {
		public override void gs() {
			string owner = !AL.IsNullOrEmpty(Input.GetAttribute("MessageId")) ? "messages/" + Uri.EscapeDataString(Input.GetAttribute("MessageId")) : !AL.IsNullOrEmpty(Input.GetAttribute("EventId")) ? "events/" + Uri.EscapeDataString(Input.GetAttribute("EventId")) : null;
			if (owner == null) {
				throw GraphResources.K("500", "Column {0} is required", "MessageId");
			}
			g = Input.GetAttribute("url") + O + owner + "/attachments";
			f = "GET";
		}

		public override void gJ() {
			string folder = Input.GetAttribute("DownloadLocation");
			if (!AL.IsNullOrEmpty(folder)) {
				Dictionary<string, object> answer = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(Q);
				object value;
				if (answer != null && answer.TryGetValue("value", out value) && value is object[]) {
					foreach (object item in (object[])value) {
						Dictionary<string, object> attachment = item as Dictionary<string, object>;
						object name, bytes;
						if (attachment != null && attachment.TryGetValue("name", out name) && attachment.TryGetValue("contentBytes", out bytes) && bytes != null) {
							File.WriteAllBytes(Path.Combine(folder, Path.GetFileName(Convert.ToString(name))), Convert.FromBase64String(Convert.ToString(bytes)));
						}
					}
				}
			}
			new ODataJsonRowReader(Context).D(Q, "/json/value");
		}
	}
}

/*
 * Drives the Exchange SQL procedures against a LocalEws endpoint whose handler records each SOAP
 * request body and returns a canned SOAP reply. The procedures covered are select, insert, update,
 * delete, test connection, a named operation and an attendee insert. Every test goes through Run,
 * which builds the connection and the input item, parses the statement into the context and
 * returns what the procedure published. The canned replies come from FindItem, GetItem and Reply,
 * all wrapped in the shared Envelope. Handlers pick a reply by the operation element the request
 * contains, so the request order asserted on follows the procedure's own order of calls.
 */
using System;
using System.Collections.Generic;
using ceo190K;
using EvdeFen.Sql;
using Xunit;

namespace Exchange.Tests {
	/// <summary>
	/// The SELECT procedure (ExchangeSelectProcedure) over a local EWS endpoint: the WHERE becomes a FindItem
	/// restriction, the found items are read with GetItem and come back as rows.
	/// </summary>
	public class SelectTests {
		/// <summary>
		/// SOAP envelope with a single {0} placeholder for the response element; string.Format
		/// fills it, so any literal brace added here would need doubling.
		/// </summary>
		private const string Envelope = "<?xml version=\"1.0\" encoding=\"utf-8\"?><s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body>{0}</s:Body></s:Envelope>";
		/// <summary>
		/// Namespace declarations for the m: and t: prefixes, spliced into the opening tag of each
		/// response element so that the nested elements resolve.
		/// </summary>
		private const string Messages = " xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\" xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"";

		/// <summary>
		/// FindItem reply with one calendar item carrying only its id and change key, so a
		/// procedure that searches must still fetch that id with GetItem to get any fields. The
		/// page is marked as the last in range, and the select test counts on only one FindItem
		/// request being made.
		/// </summary>
		internal static string FindItem() {
			return string.Format(Envelope, "<m:FindItemResponse" + Messages + "><m:ResponseMessages><m:FindItemResponseMessage ResponseClass=\"Success\"><m:ResponseCode>NoError</m:ResponseCode>" +
				"<m:RootFolder TotalItemsInView=\"1\" IncludesLastItemInRange=\"true\" IndexedPagingOffset=\"1\"><t:Items>" +
				"<t:CalendarItem><t:ItemId Id=\"AAA2\" ChangeKey=\"CK2\"/></t:CalendarItem>" +
				"</t:Items></m:RootFolder></m:FindItemResponseMessage></m:ResponseMessages></m:FindItemResponse>");
		}

		/// <summary>
		/// GetItem reply for the same id AAA2 with change key CK2, holding a full calendar item:
		/// scalar fields, a weekly recurrence with no end, an organizer and one deleted occurrence.
		/// The select test reads these back as flattened row attributes, and the update test
		/// expects CK2 from here to be sent as the change key.
		/// </summary>
		internal static string GetItem() {
			return string.Format(Envelope, "<m:GetItemResponse" + Messages + "><m:ResponseMessages><m:GetItemResponseMessage ResponseClass=\"Success\"><m:ResponseCode>NoError</m:ResponseCode><m:Items>" +
				"<t:CalendarItem><t:ItemId Id=\"AAA2\" ChangeKey=\"CK2\"/><t:Subject>Launch</t:Subject><t:Body BodyType=\"Text\">Go live</t:Body>" +
				"<t:Start>2024-03-01T09:00:00Z</t:Start><t:End>2024-03-01T10:00:00Z</t:End><t:Location>Room 1</t:Location>" +
				"<t:IsAllDayEvent>false</t:IsAllDayEvent><t:IsMeeting>true</t:IsMeeting><t:IsCancelled>false</t:IsCancelled>" +
				"<t:Recurrence><t:WeeklyRecurrence><t:Interval>2</t:Interval><t:DaysOfWeek>Friday</t:DaysOfWeek></t:WeeklyRecurrence>" +
				"<t:NoEndRecurrence><t:StartDate>2024-03-01Z</t:StartDate></t:NoEndRecurrence></t:Recurrence>" +
				"<t:CalendarItemType>RecurringMaster</t:CalendarItemType><t:LegacyFreeBusyStatus>Busy</t:LegacyFreeBusyStatus>" +
				"<t:Organizer><t:Mailbox><t:Name>Ann</t:Name><t:EmailAddress>ann@example.test</t:EmailAddress></t:Mailbox></t:Organizer>" +
				"<t:DeletedOccurrences><t:DeletedOccurrence><t:Start>2024-03-08T09:00:00Z</t:Start></t:DeletedOccurrence></t:DeletedOccurrences>" +
				"</t:CalendarItem></m:Items></m:GetItemResponseMessage></m:ResponseMessages></m:GetItemResponse>");
		}

		/// <summary>
		/// Passes a null itemId, so no ItemId input is set and the procedure has to find its items
		/// from the WHERE alone.
		/// </summary>
		private static OperationItem[] Select(LocalEws ews, string sql, List<string> requests) {
			return Run(new ExchangeSelectProcedure(), ews, sql, null);
		}

		/// <summary>Runs a procedure on a connection to the local endpoint; itemId stands for the id the statement names.</summary>
		private static OperationItem[] Run(IOperation procedure, LocalEws ews, string sql, string itemId) {
			// Supplies an empty extra-input item, so callers with no operation-specific inputs
			// share the full overload.
			return Run(procedure, ews, sql, itemId, new OperationItem());
		}

		private static OperationItem[] Run(IOperation procedure, LocalEws ews, string sql, string itemId, OperationItem inputs) {
			// The endpoint URL is given twice, as a connection property and as an input attribute;
			// pagesize 1000 is far above the one item any canned reply returns.
			ExchangeDataConnection connection = new ExchangeDataConnection();
			connection.SetConnectionProperty("server", ews.Url);
			connection.SetConnectionProperty("pagesize", "1000");
			OperationItem input = new OperationItem();
			input.SetAttribute("server", ews.Url);
			// authscheme and platform are fixed for every test; only ItemId and the extra inputs
			// vary between calls.
			input.SetAttribute("authscheme", "NONE");
			input.SetAttribute("platform", "Exchange2013");
			// Set only when the statement names one id; the select and delete tests pass null so
			// that the procedure must search.
			if (itemId != null) {
				input.SetAttribute("ItemId", itemId);
			}
			AL.CopyAttributes(inputs, input, true);
			OperationContext context = new OperationContext(input);
			context.Put("connection", connection);
			// A null statement, as in the test-connection case, puts a null query in the context
			// because Parse is only called on non-null SQL.
			context.Put("query", sql == null ? null : SqlParser.Parse(sql));
			procedure.Run(context);
			// The procedure runs synchronously against the endpoint; the rows it published into
			// the context are the test's result.
			return context.Published();
		}

		/// <summary>
		/// Generic success reply in which operation names both the response and its
		/// response-message element. The items text is spliced in unchanged after ResponseCode, so
		/// an empty string gives a reply with no items, as the delete test uses. For example,
		/// Reply("UpdateItem", x) yields m:UpdateItemResponse wrapping m:UpdateItemResponseMessage.
		/// </summary>
		internal static string Reply(string operation, string items) {
			return string.Format(Envelope, "<m:" + operation + "Response" + Messages + "><m:ResponseMessages><m:" + operation + "ResponseMessage ResponseClass=\"Success\"><m:ResponseCode>NoError</m:ResponseCode>" + items + "</m:" + operation + "ResponseMessage></m:ResponseMessages></m:" + operation + "Response>");
		}

		/// <summary>
		/// The update first reads the item with GetItem to learn its change key, then sends
		/// UpdateItem with that key. Exactly two requests occur, and the second carries CK2 from
		/// the GetItem reply, not CK3 from the UpdateItem reply.
		/// </summary>
		[Fact]
		public void UpdateReadsTheChangeKeyAndSendsUpdateItem() {
			List<string> requests = new List<string>();
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				// Any request that is not a GetItem is answered as an UpdateItem.
				return request.Contains("<m:GetItem") ? GetItem() : Reply("UpdateItem", "<m:Items><t:CalendarItem><t:ItemId Id=\"AAA2\" ChangeKey=\"CK3\"/></t:CalendarItem></m:Items>");
			})) {
				OperationItem[] rows = Run(new ExchangeUpdateProcedure(), ews, "UPDATE [Calendar] SET Subject = 'Moved' WHERE ItemId = 'AAA2'", "AAA2");

				Assert.Equal(2, requests.Count);
				Assert.Contains("<m:UpdateItem", requests[1]);
				Assert.Contains("<t:ItemId Id=\"AAA2\" ChangeKey=\"CK2\"/>", requests[1]);
				Assert.Contains("FieldURI=\"item:Subject\"", requests[1]);
				Assert.Contains("<t:Subject>Moved</t:Subject>", requests[1]);
				// @affectedrows counts the items updated, here the single one named by ItemId.
				Assert.Equal("1", rows[0].GetAttribute("@affectedrows"));
			}
		}

		/// <summary>An indexed field (a contact's email or phone entry) goes with its index and its entry's Key.</summary>
		[Fact]
		public void UpdateOfAnIndexedFieldSendsItsIndexAndKey() {
			List<string> requests = new List<string>();
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				// Both replies carry the same contact; only the response element's name changes
				// with the request.
				return Reply(request.Contains("<m:GetItem") ? "GetItem" : "UpdateItem", "<m:Items><t:Contact><t:ItemId Id=\"C1\" ChangeKey=\"CK1\"/></t:Contact></m:Items>");
			})) {
				Run(new ExchangeUpdateProcedure(), ews, "UPDATE [Contacts] SET EmailAddress1 = 'bob@example.test', BusinessPhone = '555 0100' WHERE ItemId = 'C1'", "C1");

				// The last request is the UpdateItem, however many requests precede it.
				string update = requests[requests.Count - 1];
				// EmailAddress1 goes to the contacts:EmailAddress field with FieldIndex
				// EmailAddress1, and its value sits in an Entry whose Key repeats the index.
				// BusinessPhone takes the same Entry form.
				Assert.Contains("<t:IndexedFieldURI FieldURI=\"contacts:EmailAddress\" FieldIndex=\"EmailAddress1\">", update);
				Assert.Contains("<t:Entry Key=\"EmailAddress1\">bob@example.test</t:Entry>", update);
				Assert.Contains("<t:Entry Key=\"BusinessPhone\">555 0100</t:Entry>", update);
			}
		}

		/// <summary>
		/// An insert reads nothing first: the single request is CreateItem, holding the listed
		/// columns in the statement's order, and the new id is taken from the reply's ItemId.
		/// </summary>
		[Fact]
		public void InsertSendsCreateItemAndReturnsTheNewId() {
			List<string> requests = new List<string>();
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				return Reply("CreateItem", "<m:Items><t:CalendarItem><t:ItemId Id=\"NEW1\" ChangeKey=\"CK9\"/></t:CalendarItem></m:Items>");
			})) {
				OperationItem[] rows = Run(new ExchangeInsertProcedure(), ews, "INSERT INTO [Calendar] (Subject, Location) VALUES ('Review', 'Room 2')", null);

				// Matches CreateItem with any prefix or none, unlike the m:-prefixed checks made
				// for the other operations.
				Assert.Contains("<CreateItem", requests[0]);
				Assert.Contains("<t:CalendarItem><t:Subject>Review</t:Subject><t:Location>Room 2</t:Location></t:CalendarItem>", requests[0]);
				Assert.Equal("NEW1", rows[0].GetAttribute("ItemId"));
				Assert.Equal("1", rows[0].GetAttribute("@affectedrows"));
			}
		}

		/// <summary>
		/// Delete searches with the WHERE, reads the found item, then deletes it by the id and
		/// change key returned. The handler answers each request by its operation name and gives
		/// DeleteItem an empty reply.
		/// </summary>
		[Fact]
		public void DeleteFindsTheItemsOfTheWhereAndDeletesEach() {
			List<string> requests = new List<string>();
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				if (request.Contains("<m:FindItem")) return FindItem();
				if (request.Contains("<m:GetItem")) return GetItem();
				return Reply("DeleteItem", "");
			})) {
				OperationItem[] rows = Run(new ExchangeDeleteProcedure(), ews, "DELETE FROM [Calendar] WHERE Subject = 'Launch'", null);

				// The first request is the FindItem whose restriction comes from the WHERE.
				Assert.Contains("<m:Restriction><t:IsEqualTo><t:FieldURI FieldURI=\"item:Subject\" />", requests[0]);
				Assert.Contains("<m:DeleteItem", requests[requests.Count - 1]);
				// Written with a space before />, unlike the canned replies, because the procedure
				// serializes this element itself rather than copying it from a reply.
				Assert.Contains("<t:ItemId Id=\"AAA2\" ChangeKey=\"CK2\" />", requests[requests.Count - 1]);
				Assert.Equal("1", rows[0].GetAttribute("@affectedrows"));
			}
		}

		/// <summary>
		/// A SELECT costs one FindItem for the matching ids and one GetItem for their fields.
		/// </summary>
		[Fact]
		public void WhereBecomesTheFindItemRestrictionAndGetItemGivesTheRows() {
			List<string> requests = new List<string>();
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				return request.Contains("<m:FindItem") ? FindItem() : GetItem();
			})) {
				OperationItem[] rows = Select(ews, "SELECT * FROM [Calendar] WHERE Subject = 'Launch'", requests);

				Assert.Equal(2, requests.Count);
				// Subject = 'Launch' becomes an IsEqualTo between the item:Subject field URI and a
				// Constant, and the table [Calendar] picks the distinguished calendar folder.
				Assert.Contains("<m:Restriction><t:IsEqualTo><t:FieldURI FieldURI=\"item:Subject\" /><t:FieldURIOrConstant><t:Constant Value=\"Launch\" /></t:FieldURIOrConstant></t:IsEqualTo></m:Restriction>", requests[0]);
				Assert.Contains("<t:DistinguishedFolderId Id=\"calendar\"/>", requests[0]);
				Assert.Contains("<m:GetItem>", requests[1]);
				Assert.Contains("Id=\"AAA2\"", requests[1]);

				// One found id gives one row, whose attributes are flattened from the GetItem
				// reply.
				OperationItem row = Assert.Single(rows);
				Assert.Equal("AAA2", row.GetAttribute("ItemId"));
				Assert.Equal("Launch", row.GetAttribute("Subject"));
				Assert.Equal("Go live", row.GetAttribute("Body"));
				Assert.Equal("2024-03-01T09:00:00Z", row.GetAttribute("Start"));
				Assert.Equal("Room 1", row.GetAttribute("Location"));
				Assert.Equal("true", row.GetAttribute("IsMeeting"));
				Assert.Equal("RecurringMaster", row.GetAttribute("CalendarItemType"));
				// Recurrence splits into prefixed attributes: the pattern element's name as
				// Recurrence_Type, its children by name (Interval 2, DaysOfWeek Friday), and the
				// range element's name as Recurrence_Duration.
				Assert.Equal("WeeklyRecurrence", row.GetAttribute("Recurrence_Type"));
				Assert.Equal("2", row.GetAttribute("Recurrence_Interval"));
				Assert.Equal("Friday", row.GetAttribute("Recurrence_DaysOfWeek"));
				Assert.Equal("NoEndRecurrence", row.GetAttribute("Recurrence_Duration"));
				Assert.Equal("2024-03-01Z", row.GetAttribute("Recurrence_StartDate"));
				Assert.Equal("ann@example.test", row.GetAttribute("OrganizerEmailAddress"));
				// DeletedOccurrences is kept as XML under DeletedOccurrences_Aggregate, so the
				// test checks only for containment.
				Assert.Contains("<t:DeletedOccurrence>", row.GetAttribute("DeletedOccurrences_Aggregate"));
			}
		}

		/// <summary>
		/// Test connection needs no SQL and runs a FindItem on the inbox. An Error response class
		/// must surface as an exception carrying the server's MessageText.
		/// </summary>
		[Fact]
		public void TestConnectionReadsOneInboxItemAndFailsWithTheServerMessage() {
			List<string> requests = new List<string>();
			string fault = string.Format(Envelope, "<m:FindItemResponse" + Messages + "><m:ResponseMessages><m:FindItemResponseMessage ResponseClass=\"Error\"><m:MessageText>The specified object was not found in the store.</m:MessageText><m:ResponseCode>ErrorItemNotFound</m:ResponseCode></m:FindItemResponseMessage></m:ResponseMessages></m:FindItemResponse>");
			using (LocalEws ews = new LocalEws(request => { requests.Add(request); return FindItem(); })) {
				Run(new ExchangeTestConnectionProcedure(), ews, null, null);
				Assert.Contains("<t:DistinguishedFolderId Id=\"inbox\"/>", requests[0]);
			}
			// This second endpoint answers every request with the fault, whatever is sent.
			using (LocalEws ews = new LocalEws(request => fault)) {
				Exception error = Assert.ThrowsAny<Exception>(() => Run(new ExchangeTestConnectionProcedure(), ews, null, null));
				Assert.Contains("The specified object was not found in the store.", error.Message);
			}
		}

		/// <summary>
		/// ExchangeBaseOperation picks the operation from the operationname input. Updating a
		/// folder first reads it with GetFolder to get its change key CKF, then sends UpdateFolder
		/// with that key, and publishes the new key CKG from the reply.
		/// </summary>
		[Fact]
		public void ExecuteOperationRunsTheNamedOperationAndReturnsItsOutputs() {
			List<string> requests = new List<string>();
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				if (request.Contains("<m:GetFolder")) {
					return Reply("GetFolder", "<m:Folders><t:Folder><t:FolderId Id=\"F1\" ChangeKey=\"CKF\"/></t:Folder></m:Folders>");
				}
				return Reply("UpdateFolder", "<m:Folders><t:Folder><t:FolderId Id=\"F1\" ChangeKey=\"CKG\"/></t:Folder></m:Folders>");
			})) {
				OperationItem inputs = new OperationItem();
				inputs.SetAttribute("operationname", "ewsUpdateFolder");
				inputs.SetAttribute("FolderId", "F1");
				OperationItem[] rows = Run(new ExchangeBaseOperation(), ews, "UPDATE [Folders] SET DisplayName = 'Archive 2' WHERE FolderId = 'F1'", null, inputs);

				// requests[1] is the UpdateFolder, because the GetFolder is requests[0].
				Assert.Contains("<m:UpdateFolder", requests[1]);
				Assert.Contains("<t:FolderId Id=\"F1\" ChangeKey=\"CKF\"/>", requests[1]);
				Assert.Contains("FieldURI=\"folder:DisplayName\"", requests[1]);
				Assert.Contains("<t:Folder><t:DisplayName>Archive 2</t:DisplayName></t:Folder>", requests[1]);
				Assert.Equal("CKG", rows[0].GetAttribute("ChangeKey"));
			}
		}

		/// <summary>
		/// Adding an attendee reads the item's current RequiredAttendees and replaces the whole
		/// property. The UpdateItem must therefore hold both the existing attendee and the new one.
		/// </summary>
		[Fact]
		public void InsertingAnAttendeeWritesTheWholeListBack() {
			List<string> requests = new List<string>();
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				if (request.Contains("<m:GetItem")) {
					return Reply("GetItem", "<m:Items><t:CalendarItem><t:ItemId Id=\"AAA2\" ChangeKey=\"CK2\"/><t:RequiredAttendees><t:Attendee><t:Mailbox><t:Name>Ann</t:Name><t:EmailAddress>ann@example.test</t:EmailAddress></t:Mailbox></t:Attendee></t:RequiredAttendees></t:CalendarItem></m:Items>");
				}
				return Reply("UpdateItem", "<m:Items><t:CalendarItem><t:ItemId Id=\"AAA2\" ChangeKey=\"CK3\"/></t:CalendarItem></m:Items>");
			})) {
				OperationItem inputs = new OperationItem();
				// The attendee's name and address are given both as inputs and in the statement's
				// VALUES.
				inputs.SetAttribute("name", "Bob");
				inputs.SetAttribute("emailaddress", "bob@example.test");
				OperationItem[] rows = Run(new OperationEWSAddAttendee(), ews, "INSERT INTO [Calendar_RequiredAttendees] (ItemId, Name, EmailAddress) VALUES ('AAA2', 'Bob', 'bob@example.test')", "AAA2", inputs);

				string update = requests[requests.Count - 1];
				Assert.Contains("<m:UpdateItem", update);
				Assert.Contains("<t:FieldURI FieldURI=\"calendar:RequiredAttendees\" />", update);
				Assert.Contains("<t:EmailAddress>ann@example.test</t:EmailAddress>", update);
				Assert.Contains("<t:EmailAddress>bob@example.test</t:EmailAddress>", update);
				Assert.Equal("1", rows[0].GetAttribute("@affectedrows"));
			}
		}
	}
}

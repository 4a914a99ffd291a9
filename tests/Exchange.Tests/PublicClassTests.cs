using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.ComponentModel;
using System.Data;
using System.Data.CData.Exchange;
using ceo190K;
using EvdeFen.Sql;
using Xunit;

namespace Exchange.Tests {
	/// <summary>
	/// The public classes the add-in reads Exchange through. No licence validator is to be had, so
	/// the public connection refuses to open; the jobs run behind that check on the data connection,
	/// the data-access chain (ExchangeProviderConfig.m) and the public data reader.
	/// </summary>
	public class PublicClassTests {
		[Fact]
		public void TheConnectionRefusesToOpenWithoutAValidLicence() {
			using (LocalEws ews = new LocalEws(request => "")) {
				Assert.Contains("license", Assert.ThrowsAny<Exception>(() => new ExchangeConnection("Server=" + ews.Url + ";Auth Scheme=NONE", "SOME-KEY")).Message);
				using (ExchangeConnection connection = new ExchangeConnection("Server=" + ews.Url + ";Auth Scheme=NONE;Platform=Exchange2013")) {
					connection.RuntimeLicense = "YOUR_RUNTIME_LICENSE";
					Assert.Contains("license", Assert.ThrowsAny<Exception>(() => connection.Open()).Message);
					Assert.NotEqual(ConnectionState.Open, connection.State);
					Assert.Equal("", ews.LastRequest);
				}
			}
		}

		/// <summary>
		/// The add-in's connection string (DataProvider/MicrosoftExchange.vb) reaches the data
		/// connection under the names the procedures read, with the connection's defaults; a new
		/// connection string replaces them.
		/// </summary>
		[Fact]
		public void TheAddInsConnectionStringGivesTheSettingsTheProceduresRead() {
			using (ExchangeConnection connection = new ExchangeConnection("server=http://127.0.0.1:9/EWS/Exchange.asmx;user=ann;Password=secret;;platform=Exchange2013;auth scheme=NONE;")) {
				connection.Initialize();
				Assert.Equal("http://127.0.0.1:9/EWS/Exchange.asmx", connection.w.GetConnectionProperty("server"));
				Assert.Equal("ann", connection.w.GetConnectionProperty("user"));
				Assert.Equal("Exchange2013", connection.w.GetConnectionProperty("platform"));
				Assert.Equal("NONE", connection.w.GetConnectionProperty("authscheme"));
				Assert.Equal("1000", connection.w.GetConnectionProperty("pagesize"));

				connection.ConnectionString = "server=http://127.0.0.1:9/EWS/Exchange.asmx;user=bob;platform=Exchange2013;auth scheme=NONE;";
				connection.Initialize();
				Assert.Equal("bob", connection.w.GetConnectionProperty("user"));
			}
			Assert.ThrowsAny<ArgumentException>(() => new ExchangeConnectionStringBuilder("NoSuchSetting=1"));
		}

		/// <summary>Runs a statement the way the command does: through the engine statement on the connection's chain.</summary>
		internal static IResultSet Execute(string url, string sql, QueryParameterCollection parameters = null) {
			ExchangeDataConnection data = new ExchangeDataConnection();
			data.SetConnectionProperty("server", url);
			data.SetConnectionProperty("authscheme", "NONE");
			data.SetConnectionProperty("platform", "Exchange2013");
			data.SetConnectionProperty("pagesize", "1000"); // the connection's default (PageSize)
			Connection connection = new Connection(data, ExchangeProviderConfig.m(data, DataAccessOptions.EnhancedQuery), TimeZoneOption.Default);
			connection.Open();
			Statement statement = connection.GetStatementFactory().CreateStatement(connection, (int)CommandType.Text, sql);
			return statement.ExecuteResultSet(parameters ?? new QueryParameterCollection());
		}

		/// <summary>The reader the command returns for a statement (ExchangeCommand.ExecuteReader).</summary>
		internal static ExchangeDataReader Reader(string url, string sql) {
			ExchangeDataReader reader = new ExchangeDataReader(Execute(url, sql), "Calendar", 0);
			reader.DefineCoumnDictionary();
			return reader;
		}

		[Fact]
		public void ASelectOnCalendarFillsATableWithTheColumnsTheAddInReads() {
			List<string> requests = new List<string>();
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				return request.Contains("<m:FindItem") ? SelectTests.FindItem() : SelectTests.GetItem();
			})) {
				DataTable table = new DataTable();
				table.Load(Reader(ews.Url, "select * from [Calendar] WHERE Subject = 'Launch'"));

				Assert.Contains("<m:Restriction><t:IsEqualTo><t:FieldURI FieldURI=\"item:Subject\" /><t:FieldURIOrConstant><t:Constant Value=\"Launch\" />", requests[0]);
				Assert.Contains("<m:GetItem>", requests[1]);
				DataRow row = Assert.Single(table.Rows.Cast<DataRow>());
				Assert.Equal("AAA2", row["ItemId"]);
				Assert.Equal("Launch", row["Subject"]);
				Assert.Equal(new DateTime(2024, 3, 1, 9, 0, 0), row["Start"]);
				Assert.Equal(true, row["IsMeeting"]);
				Assert.Equal("WeeklyRecurrence", row["Recurrence_Type"]);
				Assert.Contains("<t:DeletedOccurrence>", (string)row["DeletedOccurrences_Aggregate"]);
			}
		}
	
		[Fact]
		public void ADeleteOfTwoItemsReportsTwoRows() {
			List<XElement> items = new List<XElement> { LocalEws.Item("AAA2", "Launch", "2024-03-01T09:00:00Z", "Single"), LocalEws.Item("AAA3", "Launch", "2024-03-08T09:00:00Z", "Single"), LocalEws.Item("AAA4", "Review", "2024-03-08T09:00:00Z", "Single") };
			using (LocalEws ews = new LocalEws(request => LocalEws.Apply(items, request))) {
				Assert.Equal(2, Execute(ews.Url, "DELETE FROM [Calendar] WHERE Subject = 'Launch'").GetRowsAffected());
				Assert.Equal("Review", (string)Assert.Single(items).Element(items[0].Name.Namespace + "Subject"));
			}
		}

		/// <summary>The command's parameters (an Input one has the direction 0) are bound by name before any request: the DELETE deletes the item given only; a parameter not given is refused, on Graph too before the dependency layer (GraphDependencyFilterDataAccess) reads the table's $metadata.</summary>
		[Fact]
		public void AParameterisedDeleteDeletesTheItemGivenOnly() {
			List<string> requests = new List<string>();
			List<XElement> items = new List<XElement> { LocalEws.Item("AAA2", "Launch", "2024-03-01T09:00:00Z", "Single"), LocalEws.Item("AAA3", "Launch", "2024-03-08T09:00:00Z", "Single") };
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				return LocalEws.Apply(items, request);
			})) {
				ExchangeCommand command = new ExchangeCommand();
				command.Parameters.Add(new ExchangeParameter("@k", "AAA3"));
				Assert.Equal(1, Execute(ews.Url, "DELETE FROM [Calendar] WHERE ItemId = @k", command.DeriveParameters()).GetRowsAffected());
				Assert.Contains("<t:ItemId Id=\"AAA3\" ChangeKey=", Assert.Single(requests, r => r.Contains("<m:DeleteItem")));
				requests.Clear();
				Assert.Contains("Unable to bind the parameter: @nope.", Assert.ThrowsAny<Exception>(() => Execute(ews.Url, "DELETE FROM [Calendar] WHERE ItemId = @nope", command.DeriveParameters())).Message);
				Assert.Empty(requests);
			}
			using (LocalGraph graph = new LocalGraph(request => new[] { "application/xml", GraphTests.Metadata })) {
				Assert.Contains("@nope", Assert.ThrowsAny<Exception>(() => GraphTests.Rows(GraphTests.Open(graph.Url), "SELECT subject FROM Events WHERE subject = @nope")).Message);
				Assert.Empty(graph.Requests);
			}
		}

		/// <summary>
		/// A WHERE the FindItem restriction does not carry whole (an IN on ItemId, an OR with IsRecurring,
		/// which no restriction takes) is applied to the rows read: a SELECT gives, and a DELETE deletes,
		/// just the items it selects, on an endpoint that applies what it receives; an input the WHERE
		/// gives (ItemChangeKey) goes with the item's DeleteItem.
		/// </summary>
		[Fact]
		public void AWhereTheRestrictionLeavesPartOfSelectsAndDeletesJustItsItems() {
			List<XElement> items = new List<XElement> { LocalEws.Item("A1", "Board", "2025-11-03T10:00:00Z", "Single"), LocalEws.Item("A2", "Review", "2025-11-04T14:00:00Z", "Occurrence"),
				LocalEws.Item("A3", "Lunch", "2025-11-05T12:00:00Z", "RecurringMaster"), LocalEws.Item("A4", "Gym", "2025-11-06T18:00:00Z", "Occurrence"), LocalEws.Item("A5", "Sync", "2025-11-07T08:00:00Z", "RecurringMaster") };
			using (LocalEws ews = new LocalEws(request => LocalEws.Apply(items, request))) {
				Func<string, string> ids = where => string.Join(",", Rows(Execute(ews.Url, "SELECT ItemId FROM [Calendar] WHERE " + where)));
				Assert.Equal("A2,A4", ids("ItemId IN ('A2', 'A4')"));
				Assert.Equal(2, Execute(ews.Url, "DELETE FROM [Calendar] WHERE ItemId IN ('A2', 'A4')").GetRowsAffected());
				Assert.Equal("A3,A5", ids("Subject = 'Lunch' OR IsRecurring = true"));
				Assert.Equal(2, Execute(ews.Url, "DELETE FROM [Calendar] WHERE Subject = 'Lunch' OR IsRecurring = true").GetRowsAffected());
				Assert.Equal("A1", string.Join(",", items.Select(i => i.Element(i.Name.Namespace + "ItemId").Attribute("Id").Value)));
				Assert.Equal(1, Execute(ews.Url, "DELETE FROM [Calendar] WHERE ItemId = 'A1' AND ItemChangeKey = 'K9'").GetRowsAffected());
				Assert.Contains("ChangeKey=\"K9\"", ews.LastRequest);
			}
		}

		/// <summary>
		/// On an endpoint that refuses a GetItem without an id, as EWS does: a DELETE whose WHERE finds
		/// no item sends no GetItem and answers 0; a lone bound on Start is a restriction, not a
		/// one-day calendar view, so the SELECT gives every item starting after it.
		/// </summary>
		[Fact]
		public void AWhereFindingNoItemSendsNoGetItemAndALoneStartBoundGivesEveryLaterItem() {
			List<string> requests = new List<string>();
			List<XElement> items = new List<XElement> { LocalEws.Item("B1", "Intro", "2025-12-01T09:00:00Z", "Single"), LocalEws.Item("B2", "Audit", "2025-12-03T09:00:00Z", "Single"), LocalEws.Item("B3", "Wrap", "2025-12-09T09:00:00Z", "Single") };
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				return LocalEws.Apply(items, request);
			})) {
				Assert.Equal(0, Execute(ews.Url, "DELETE FROM [Calendar] WHERE Subject = 'Nothing'").GetRowsAffected());
				Assert.DoesNotContain(requests, r => r.Contains("<m:GetItem"));
				Assert.Equal("B2,B3", string.Join(",", Rows(Execute(ews.Url, "SELECT ItemId FROM [Calendar] WHERE [Start] >= '2025-12-02'"))));
			}
		}

		private static IEnumerable<object> Rows(IResultSet result) {
			while (result.Next()) {
				yield return result.GetValue(0);
			}
		}

		/// <summary>
		/// The chain picks the procedure by statement and table, and hands it the WHERE's ItemId and
		/// the values the statement sets: UPDATE on Calendar sends UpdateItem for that item, INSERT
		/// on an attendee table writes the item's attendee list; each reports one row affected.
		/// </summary>
		[Fact]
		public void UpdatesAndAttendeeInsertsRunTheirProcedureWithTheStatementsValues() {
			List<string> requests = new List<string>();
			using (LocalEws ews = new LocalEws(request => {
				requests.Add(request);
				if (request.Contains("<m:GetItem")) {
					return SelectTests.GetItem();
				}
				return "<?xml version=\"1.0\" encoding=\"utf-8\"?><s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><m:UpdateItemResponse xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\" xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\"><m:ResponseMessages><m:UpdateItemResponseMessage ResponseClass=\"Success\"><m:ResponseCode>NoError</m:ResponseCode><m:Items><t:CalendarItem><t:ItemId Id=\"AAA2\" ChangeKey=\"CK3\"/></t:CalendarItem></m:Items></m:UpdateItemResponseMessage></m:ResponseMessages></m:UpdateItemResponse></s:Body></s:Envelope>";
			})) {
				Assert.Equal(1, Execute(ews.Url, "UPDATE [Calendar] SET Subject = 'Moved' WHERE ItemId = 'AAA2'").GetRowsAffected());
				Assert.Contains("<t:ItemId Id=\"AAA2\" ChangeKey=\"CK2\"/>", requests[requests.Count - 1]);
				Assert.Contains("<t:Subject>Moved</t:Subject>", requests[requests.Count - 1]);

				Assert.Equal(1, Execute(ews.Url, "INSERT INTO [Calendar_RequiredAttendees] (ItemId, Name, EmailAddress) VALUES ('AAA2', 'Bob', 'bob@example.test')").GetRowsAffected());
				Assert.Contains("<t:FieldURI FieldURI=\"calendar:RequiredAttendees\" />", requests[requests.Count - 1]);
				Assert.Contains("<t:EmailAddress>bob@example.test</t:EmailAddress>", requests[requests.Count - 1]);
			}
		}
	}
}

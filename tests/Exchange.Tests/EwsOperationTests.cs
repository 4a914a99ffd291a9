/*
 * Runs Exchange Web Services operations against LocalEws, a local endpoint whose lambda supplies
 * the SOAP reply to every request. Each test builds its operation input with Input, runs it
 * through OperationContext.RunAndCollect, and then checks both the request the endpoint recorded
 * in LastRequest and the rows the operation produced. FindItem tests cover the restriction and
 * field list in the request, one row per returned item, and how a server error is raised. SendItem
 * tests cover the SaveItemToFolder flag and the sent-items folder id.
 */
using System;
using ceo190K;
using Xunit;

namespace Exchange.Tests {
	public class EwsOperationTests {
		/// <summary>
		/// A successful FindItem reply with two calendar items; the RootFolder element carries the
		/// paging attributes.
		/// </summary>
		private const string FindItemResponse =
			"<?xml version=\"1.0\" encoding=\"utf-8\"?>" +
			"<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body>" +
			"<m:FindItemResponse xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\" xmlns:t=\"http://schemas.microsoft.com/exchange/services/2006/types\">" +
			"<m:ResponseMessages><m:FindItemResponseMessage ResponseClass=\"Success\"><m:ResponseCode>NoError</m:ResponseCode>" +
			"<m:RootFolder TotalItemsInView=\"2\" IncludesLastItemInRange=\"true\" IndexedPagingOffset=\"2\"><t:Items>" +
			"<t:CalendarItem><t:ItemId Id=\"AAA1\" ChangeKey=\"CK1\"/><t:Subject>Weekly review</t:Subject><t:IsRecurring>true</t:IsRecurring></t:CalendarItem>" +
			"<t:CalendarItem><t:ItemId Id=\"AAA2\" ChangeKey=\"CK2\"/><t:Subject>Launch</t:Subject><t:IsRecurring>false</t:IsRecurring></t:CalendarItem>" +
			"</t:Items></m:RootFolder></m:FindItemResponseMessage></m:ResponseMessages></m:FindItemResponse></s:Body></s:Envelope>";

		/// <summary>
		/// A successful SendItem reply that carries only a response class and a response code.
		/// </summary>
		private const string SendItemResponse =
			"<?xml version=\"1.0\" encoding=\"utf-8\"?><s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body>" +
			"<m:SendItemResponse xmlns:m=\"http://schemas.microsoft.com/exchange/services/2006/messages\"><m:ResponseMessages>" +
			"<m:SendItemResponseMessage ResponseClass=\"Success\"><m:ResponseCode>NoError</m:ResponseCode></m:SendItemResponseMessage>" +
			"</m:ResponseMessages></m:SendItemResponse></s:Body></s:Envelope>";

		/// <summary>
		/// Builds the common operation input: the server URL, no authentication, the calendar
		/// folder, and a single requested field that maps Subject to the item:Subject field URI.
		/// </summary>
		private static OperationItem Input(string server) {
			OperationItem input = new OperationItem();
			input.SetAttribute("server", server);
			input.SetAttribute("authscheme", "NONE");
			input.SetAttribute("platform", "Exchange2013");
			input.SetAttribute("foldername", "calendar");
			input.SetAttribute("select", "*");
			input.SetAttribute("fieldname#", "Subject");
			input.SetAttribute("fielduri#", "item:Subject");
			// The field entries end in #, and the index entry is left empty for the single Subject
			// field.
			input.SetAttribute("fieldindex#", "");
			return input;
		}

		[Fact]
		public void FindItemSendsTheRestrictionAndReadsEachCalendarItem() {
			using (LocalEws ews = new LocalEws(request => FindItemResponse)) {
				OperationItem input = Input(ews.Url);
				// The filter is raw restriction XML, which ends up inside m:Restriction in the
				// request.
				input.SetAttribute("filter", "<t:IsEqualTo><t:FieldURI FieldURI=\"calendar:IsRecurring\" /><t:FieldURIOrConstant><t:Constant Value=\"true\" /></t:FieldURIOrConstant></t:IsEqualTo>");
				OperationItem[] rows = new OperationContext(new OperationItem()).RunAndCollect(new FindItemOperation(), input);

				Assert.Contains("<m:FindItem Traversal=\"Shallow\">", ews.LastRequest);
				Assert.Contains("<m:Restriction><t:IsEqualTo><t:FieldURI FieldURI=\"calendar:IsRecurring\" />", ews.LastRequest);
				Assert.Contains("<t:FieldURI FieldURI=\"item:Subject\" />", ews.LastRequest);
				Assert.Contains("<t:DistinguishedFolderId Id=\"calendar\"/>", ews.LastRequest);

				// One row for the RootFolder attributes, followed by one row for each
				// CalendarItem, gives 3 rows.
				Assert.Equal(3, rows.Length);
				Assert.Equal("2", rows[0].GetAttribute("TotalItemsInView"));
				// Item attributes are named by their path under Items; an XML attribute is written
				// after @, as in ItemId@Id.
				Assert.Equal("Weekly review", rows[1].GetAttribute("_Items_CalendarItem:Subject"));
				Assert.Equal("AAA1", rows[1].GetAttribute("_Items_CalendarItem:ItemId@Id"));
				Assert.Equal("Launch", rows[2].GetAttribute("_Items_CalendarItem:Subject"));
			}
		}

		[Fact]
		public void FindItemRaisesTheServerResponseCode() {
			// Turns the success reply into an error reply by swapping the response class and code
			// and adding a MessageText element.
			string error = FindItemResponse.Replace("ResponseClass=\"Success\"><m:ResponseCode>NoError", "ResponseClass=\"Error\"><m:MessageText>The folder was not found.</m:MessageText><m:ResponseCode>ErrorFolderNotFound");
			using (LocalEws ews = new LocalEws(request => error)) {
				// The operation throws instead of returning rows, and the exception message
				// carries the server's MessageText.
				Exception ex = Assert.ThrowsAny<Exception>(() => new OperationContext(new OperationItem()).RunAndCollect(new FindItemOperation(), Input(ews.Url)));
				Assert.Contains("The folder was not found.", ex.Message);
			}
		}
	
		[Fact]
		public void SendItemSavesACopyAndReturnsTheResponseClass() {
			using (LocalEws ews = new LocalEws(request => SendItemResponse)) {
				OperationItem input = Input(ews.Url);
				input.SetAttribute("itemid", "AAA1");
				input.SetAttribute("itemchangekey", "CK1");
				OperationItem[] rows = new OperationContext(new OperationItem()).RunAndCollect(new ExchangeSendItem(), input);

				// With no savetofolder input, SaveItemToFolder is sent as true and the copy is
				// saved to the sentitems folder.
				Assert.Contains("<m:SendItem SaveItemToFolder=\"true\">", ews.LastRequest);
				Assert.Contains("<t:ItemId Id=\"AAA1\" ChangeKey=\"CK1\" />", ews.LastRequest);
				Assert.Contains("<t:DistinguishedFolderId Id=\"sentitems\"/>", ews.LastRequest);
				Assert.Equal("Success", rows[0].GetAttribute("ews:ResponseClass"));
				Assert.Equal("NoError", rows[0].GetAttribute("ews:ResponseCode"));
			}
		}

		[Fact]
		public void SendItemWithSaveToFolderFalseKeepsNoCopy() {
			using (LocalEws ews = new LocalEws(request => SendItemResponse)) {
				OperationItem input = Input(ews.Url);
				input.SetAttribute("itemid", "AAA1");
				input.SetAttribute("itemchangekey", "CK1");
				// Setting this to "false" turns off saving the copy.
				input.SetAttribute("savetofolder", "false");
				new OperationContext(new OperationItem()).RunAndCollect(new ExchangeSendItem(), input);

				Assert.Contains("<m:SendItem SaveItemToFolder=\"false\">", ews.LastRequest);
				// No copy is requested, so the request names no folder for the saved item.
				Assert.DoesNotContain("SavedItemFolderId", ews.LastRequest);
			}
		}
	}
}

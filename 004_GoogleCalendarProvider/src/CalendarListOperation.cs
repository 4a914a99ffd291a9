/*
 * Lists the signed-in user's calendars page by page and emits one row per calendar, holding a
 * TableName and a calendarid, with each name made unique. Execute repeats the GET while
 * nextPageToken is non-empty. HandleRecord runs for each returned item and overwrites that token,
 * so it decides whether another page is fetched.
 */
using EvdeFen.Sql;
using System;
namespace GoogleCalendarProvider {
	internal class CalendarListOperation : OperationBase, Document, IResultHandler {
		private RecordList<string> calendarNames = new RecordList<string>();
		private string nextPageToken = "";
		public void HandleRecord(HttpHeaderSet record)
        {
			// Every record overwrites the token, so the value read from the last item of a page
			// drives the next request.
			this.nextPageToken = record.getValue("rows@next");
			string text = record.getValue("summary");
			bool flag = text == null;
			if (flag) {
			}
			else {
				// Names are compared lowercased. A second "Work" checks "work_1", finds it free
				// and becomes "Work_1". A third "Work" finds "work_1" taken and becomes "Work_2".
				bool flag2 = this.calendarNames.Contains(text.ToLower());
				if (flag2) {
					for (int i = 1; i == i; i++)
                    {
						bool flag3 = !this.calendarNames.Contains(text.ToLower() + "_" + i);
						if (flag3) {
							text = text + "_" + i;
							this.calendarNames.Add(text.ToLower());
							break;
						}
					}
				}
				else {
					this.calendarNames.Add(text.ToLower());
				}
				string text2 = record.getValue("id");
				this.b.getTableRow().setSelector("*");
				this.b.addColumn("TableName", text);
				this.b.addColumn("calendarid", text2);
				this.b.next();
			}
		}
		public string GetRootElement()
        {
			return "";
		}
		public void Execute(HttpClientHelper context)
        {
			this.g(context);
			this.dqz.setValue("requestType", "GET");
			this.dqz.setValue("repeatElementXPath", "/json/items");
			this.dqz.setValue("elementMapNames#", "_nextPageToken_");
			this.dqz.setValue("elementMapValues#", "/json/nextPageToken");
			bool flag2;
			bool flag;
			do {
				string url = "https://www.googleapis.com/calendar/v3/users/me/calendarList";
				bool flag3 = !ConnectionStringUtil.IsNullOrEmpty(this.nextPageToken);
				if (flag3) {
					// The token has two parts split on "|": a result count stored as resultsSoFar,
					// and the page token sent as pageToken.
					string[] array = ConnectionStringUtil.Ip(this.nextPageToken, "|");
					this.dqz.setValue("resultsSoFar", array[0]);
					url = url + "?pageToken=" + array[1];
				}
				this.dqz.setValue("url", url);
				this.b.executeDocument(new PagedRequestExecutor(), this.dqz, this);
				flag = !ConnectionStringUtil.IsNullOrEmpty(this.nextPageToken);
				flag2 = flag;
			}
			while (flag2);
		}
	}
}

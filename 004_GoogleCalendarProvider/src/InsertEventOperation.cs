/*
 * Inserts an event. It builds a POST to the Calendar v3 API from the statement's column values and
 * query parameters, and collects the records HandleRecord receives. If any records came back, it
 * writes an affected-rows row followed by one row per returned record.
 */
using EvdeFen.Sql;
namespace GoogleCalendarProvider {
	internal class InsertEventOperation : OperationBase, Document, IResultHandler {
		private RecordList<HttpHeaderSet> results = new RecordList<HttpHeaderSet>();
		public string GetRootElement()
        {
			return "";
		}
		public void Execute(HttpClientHelper context)
        {
			base.v(context, EvdeFen.Sql.StatementType.INSERT);
			this.dqz.setValue("alldayevent", context.getValue("AllDayEvent"));
			// Sent as True or False using C# bool formatting; if either date is empty the value is
			// False.
			this.dqz.setValue("hasDates", "" + (!ConnectionStringUtil.IsNullOrEmpty(context.getValue("StartDate")) && !ConnectionStringUtil.IsNullOrEmpty(context.getValue("EndDate"))));
			this.dqz.setValue("postdata", this.Q(this.dra.BuildColumnValues(this.F.GetStatement().GetColumns())));
			this.dqz.setValue("url", "https://www.googleapis.com/calendar/v3" + this.dra.BuildQueryString());
			this.dqz.setValue("requesttype", "POST");
			// A repeatElementXPath the caller already set is kept; otherwise /json is used.
			bool flag = !ConnectionStringUtil.IsNullOrEmpty(this.dqz.getValue("repeatElementXPath"));
			if (!flag) {
				this.dqz.setValue("repeatElementXPath", "/json");
			}
			this.b.executeDocument(new PagedRequestExecutor(), this.dqz, this);
			// When no record came back, nothing is written. Otherwise the @affectedrows row comes
			// before the records.
			bool flag2 = this.results.c() > 0;
			if (flag2) {
				this.b.getTableRow().setSelector(null);
				this.b.getTableRow().setValue("@affectedrows", "" + this.results.c());
				this.b.next();
				foreach (HttpHeaderSet current in this.results) {
					this.b.getTableRow().setColumnMap(current.getColumnMap());
					this.b.getTableRow().bG(current.getValues());
					this.b.next();
				}
			}
		}
		public void HandleRecord(HttpHeaderSet record)
        {
			this.results.Add(record);
		}
	}
}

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
			this.dqz.setValue("alldayevent", context.dC("AllDayEvent"));
			this.dqz.setValue("hasDates", "" + (!ConnectionStringUtil.IsNullOrEmpty(context.dC("StartDate")) && !ConnectionStringUtil.IsNullOrEmpty(context.dC("EndDate"))));
			this.dqz.setValue("postdata", this.Q(this.dra.BuildColumnValues(this.F.GetStatement().GetColumns())));
			this.dqz.setValue("url", "https://www.googleapis.com/calendar/v3" + this.dra.BuildQueryString());
			this.dqz.setValue("requesttype", "POST");
			bool flag = !ConnectionStringUtil.IsNullOrEmpty(this.dqz.getValue("repeatElementXPath"));
			if (!flag) {
				this.dqz.setValue("repeatElementXPath", "/json");
			}
			this.b.lA(new PagedRequestExecutor(), this.dqz, this);
			bool flag2 = this.results.c() > 0;
			if (flag2) {
				this.b.dW().setSelector(null);
				this.b.dW().setValue("@affectedrows", "" + this.results.c());
				this.b.du();
				foreach (HttpHeaderSet current in this.results) {
					this.b.dW().setColumnMap(current.getColumnMap());
					this.b.dW().bG(current.getValues());
					this.b.du();
				}
			}
		}
		public void HandleRecord(HttpHeaderSet record)
        {
			this.results.Add(record);
		}
	}
}

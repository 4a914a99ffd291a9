/*
 * Reads a table page by page. Configure3 takes the page size (default 500) and the next-page token
 * rows@next from the input. It enables client-side paging only when UseClientSidePaging is true
 * and SupportsClientPaging allows it. Send calls GetSpreadsheetId, which works out the current
 * offset, prepares the statement, request settings and input entries, and may turn off sending.
 * Each returned row then passes through ProcessRow and its hooks.
 */
using System;

namespace GoogleSheets {
	internal abstract class PagedReadOperation :SheetsConnection,IApiMethod,IDescribed,IRowSource{
		protected internal ObjectMap currentRow=null;
		protected internal ObjectMap request=new ObjectMap();
		protected internal PageProvider pageProvider;
		protected internal int rowCount=0;
		protected internal int defaultPageSize;
		protected internal int pageSize;
		protected internal string nextPageToken;
		protected internal string currentOffset;
		protected internal bool clientSidePaging=false;
		/// <summary>
		/// Cleared by GetSpreadsheetId when the page provider handles the read itself, so Send
		/// skips the request.
		/// </summary>
		private bool sendRequest=true;
		public abstract void BuildRequest();
		public override void Process(IRequestContext context) {
			Configure3(context);
			Send();
		}
		public virtual void Configure3(IRequestContext context) {
			Configure(context);
			RepeatElement="/";
			HttpMethod="get";
			nextPageToken=InputItem.GetEntry("rows@next");
			pageProvider=(PageProvider)context.GetObject("PageProvider");
			defaultPageSize=pageSize=ErrorContext.ToInt(InputItem.GetEntry("PageSize"),500);
			clientSidePaging=ErrorContext.ToBool(InputItem.GetEntry("UseClientSidePaging"),false)&&SupportsClientPaging();
		}
		public virtual void Send() {
			GetSpreadsheetId();
			if(sendRequest) {
				this.SendToListener(ResponseStep,InputItem,this,base.Settings);
			}
		}
		protected internal virtual void GetSpreadsheetId() {
			if(clientSidePaging) {
				// With client paging and fY true for the token, the page provider is configured
				// and no request is sent.
				if(ErrorContext.fY(nextPageToken)) {
					((PagingHelper)(object)pageProvider).v(pageSize);
					((PagingHelper)(object)pageProvider).n(ErrorContext.ToInt(currentOffset,0));
					pageProvider.aT("foo");
					sendRequest=false;
					return;
				}
				int[] position={
							0
						};
				// Client paging decodes the offset from the token through PagingHelper.O. Server
				// paging uses the token itself, falling back to the previous offset and then to 0.
				currentOffset=ErrorContext.fP(PagingHelper.O(nextPageToken,position));
			} else {
				currentOffset=ErrorContext.YI(nextPageToken,ErrorContext.YI(currentOffset,"0"));
			}
			if(((OperationContext)this).d!=null) {
				((OperationContext)this).d.SetScanDepth(defaultPageSize);
				((OperationContext)this).d.SetAlias(currentOffset);
				((OperationContext)this).d.BuildStatement();
			}
			BuildRequest();
			for(int index=0;index<TableColumns.Count();index+=1) {
				EvdeFen.Sql.ColumnInfo column=TableColumns.GetColumn(index);
				if(!ErrorContext.fY(column.GetExtraInfo("other:aggregate"))) {
					// For example, RepeatElement / and an other:aggregate of total give the path
					// /total.
					string aggregatePath=RepeatElement+column.GetExtraInfo("other:aggregate");
					base.Settings.AddAggregatePath(column.GetColumnName(),aggregatePath);
				}
				string delimitedPath=column.GetExtraInfo("other:delimitedxpath");
				if(!ErrorContext.fY(delimitedPath)) {
					base.Settings.AddDelimitedPath(column.GetColumnName(),delimitedPath);
				}
				OnColumn(column);
			}
			if(((OperationContext)this).d!=null) {
				KeyEnumerator keys=((OperationContext)this).d.GetConditions().n();
				while(keys.HasMoreElements()) {
					FilterEntry filter=((OperationContext)this).d.GetConditions().m((string)keys.NextElement());
					// Filter values on columns marked other:mirror are copied into the input under
					// the lower-cased column name.
					if(filter.GetColumnInfo()!=null&&ErrorContext.ToBool(filter.GetColumnInfo().GetExtraInfo("other:mirror"),false)) {
						InputItem.AddEntry(filter.GetColumnInfo().GetColumnName().ToLower(),filter.GetValue());
					}
				}
			}
			InputItem.AddEntry("usetransformsink","true");
			InputItem.AddEntry("transform:tableName",((OperationContext)this).M);
			base.Settings.SetUrl(Url);
			base.Settings.AddRepeatElement(RepeatElement);
			base.Settings.SetRequestType(HttpMethod);
		}

		public virtual void OnColumn(EvdeFen.Sql.ColumnInfo column) {
			return;
		}

		public virtual bool SupportsClientPaging() {
			return true;
		}

		public virtual void OnPageStart() {
			return;
		}

		public virtual void OnRowRead(Item row) {
			return;
		}

		public virtual void OnRowStart(Item row) {
			return;
		}

		public virtual void OnRowEnd(Item row) {
			Context.PushOutput();
			return;
		}

		/// <summary>
		/// The first row's name map is kept in currentRow. OnRowEnd pushes the output, so any
		/// override of it must push the output itself or the row is not output.
		/// </summary>
		public virtual void ProcessRow(Item row) {
			rowCount++;
			if(currentRow==null) {
				currentRow=row.GetNameMap();
			}
			OnRowStart(row);
			OnRowRead(row);
			OnRowEnd(row);
		}

		public string GetTag() {
			string tag=null;
			return tag;
		}
	}
}

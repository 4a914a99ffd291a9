/*
 * Issues a single GET built by BuildRequest and passes each returned row through ProcessRow.
 * ProcessRow counts the row, then calls OnRowBegin, OnRowRead and AdvanceRow in that order.
 * AdvanceRow pushes the output, so any override of it must push the output itself. Configure7
 * keeps rows@next in nextRowsLink for subclasses.
 */
namespace GoogleSheets {
	internal abstract class ReadOperation :SheetsConnection,IApiMethod,IRowSource,IDescribed{
		protected internal int rowCount=0;
		protected internal string nextRowsLink;
		public abstract void BuildRequest();
		public override void Process(IRequestContext context) {
			Configure7(context);
			Send();
		}
		public virtual void Configure7(IRequestContext context) {
			Configure(context);
			RepeatElement="/";
			HttpMethod="get";
			nextRowsLink=InputItem.GetEntry("rows@next");
		}
		public virtual void Send() {
			BuildRequest();
			Settings.SetUrl(Url);
			Settings.AddRepeatElement(RepeatElement);
			Settings.SetRequestType(HttpMethod);
			this.SendToListener(ResponseStep,InputItem,this,Settings);
		}
		public string GetTag() {
			string tag=null;
			return tag;
		}

		public virtual void ProcessRow(Item row) {
			rowCount++;
			OnRowBegin(row);
			OnRowRead(row);
			AdvanceRow(row);
		}

		public virtual void OnRowRead(Item row) {
			return;
		}

		public virtual void OnRowBegin(Item row) {
			return;
		}

		public virtual void AdvanceRow(Item row) {
			Context.PushOutput();
			return;
		}
	}
}

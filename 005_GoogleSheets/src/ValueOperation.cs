/*
 * Issues one GET built by BuildRequest and hands the response to SendAndPush instead of a row
 * listener. Unlike the other operations, GetTag returns an empty string, not null.
 */
namespace GoogleSheets {
	internal abstract class ValueOperation :SheetsConnection,IApiMethod{
		public abstract void BuildRequest();
		public override void Process(IRequestContext context) {
			Configure2(context);
			Send();
		}
		public virtual void Configure2(IRequestContext context) {
			Configure(context);
			RepeatElement="/";
			HttpMethod="get";
		}
		public virtual void Send() {
			BuildRequest();
			Settings.SetUrl(Url);
			Settings.AddRepeatElement(RepeatElement);
			Settings.SetRequestType(HttpMethod);
			this.SendAndPush(ResponseStep,InputItem,Settings);
		}
		public string GetTag() {
			string tag="";
			return tag;
		}
	}
}

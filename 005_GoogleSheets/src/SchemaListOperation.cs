/*
 * Lists schemas. Process configures a GET, then Send builds the request and passes this object to
 * SendToListener. WriteSchemaRows then emits one output row per entry in schemaList.
 */
using System.Collections.Generic;

namespace GoogleSheets {
	internal abstract class SchemaListOperation :SheetsConnection,IApiMethod,IDescribed,IRowSource{
		protected internal IList<TableDescriptor> schemaList=new ExpressionList<TableDescriptor>();
		public abstract void BuildRequest();
		public abstract void ProcessRow(Item row);
		public override void Process(IRequestContext context) {
			Configure6(context);
			Send();
			WriteSchemaRows();
		}
		public virtual void Configure6(IRequestContext context) {
			base.Configure(context);
			HttpMethod="get";
			RepeatElement="/";
		}
		public virtual void Send() {
			BuildRequest();
			base.Settings.SetUrl(Url);
			base.Settings.AddRepeatElement(RepeatElement);
			base.Settings.SetRequestType(HttpMethod);
			this.SendToListener(ResponseStep,InputItem,this,base.Settings);
		}
		public string GetTag() {
			string tag=null;
			return tag;
		}

		/// <summary>
		/// Runs after Send, so entries added to schemaList while the response is handled are
		/// written. Each row holds SchemaName, TableName and Description, followed by every key and
		/// value in Properties.
		/// </summary>
		public virtual void WriteSchemaRows() {
			System.Collections.Generic.IEnumerator<TableDescriptor> schemaEnumerator=schemaList.GetEnumerator();
			try {
				while(schemaEnumerator.MoveNext()) {
					TableDescriptor schema=schemaEnumerator.Current;
					Context.AddOutput("SchemaName",schema.SchemaName());
					Context.AddOutput("TableName",schema.TableName());
					Context.AddOutput("Description",schema.Description());
					KeyEnumerator keys=schema.Properties().F();
					while(keys.HasMoreElements()) {
						string key=(string)keys.NextElement();
						Context.AddOutput(key,(string)schema.Properties().O(key));
					}
					Context.PushOutput();
				}
			} finally {
				if(schemaEnumerator!=null) {
					schemaEnumerator.Dispose();
				}
			}
		}
	}
}

/*
 * Reads schema descriptions. LoadSchemas runs before the GET is issued, and response rows go to
 * the subclass's ProcessRow. WriteSchemaRows then outputs every collected TableDescriptor.
 */
using System;

namespace GoogleSheets {
	internal abstract class SchemaReadOperation :SheetsConnection,IApiMethod,IDescribed,IRowSource{
		protected internal ExpressionList<TableDescriptor> schemas=new ExpressionList<TableDescriptor>();
		public abstract void LoadSchemas();
		public abstract void ProcessRow(Item row);
		public override void Process(IRequestContext context) {
			Configure5(context);
			SendRequest();
			WriteSchemaRows();
		}
		public virtual void Configure5(IRequestContext context) {
			base.Configure(context);
			HttpMethod="get";
			RepeatElement="/";
		}
		/// <summary>
		/// LoadSchemas runs first, so it can fill schemas and set Url before Settings reads it.
		/// </summary>
		public virtual void SendRequest() {
			LoadSchemas();
			base.Settings.SetUrl(Url);
			base.Settings.AddRepeatElement(RepeatElement);
			base.Settings.SetRequestType(HttpMethod);
			this.SendToListener(ResponseStep,InputItem,this,base.Settings);
		}
		/// <summary>
		/// Pushes one row per schema: SchemaName, TableName, Description, then each key and value
		/// of Properties.
		/// </summary>
		public virtual void WriteSchemaRows() {
			ItemEnumerator<TableDescriptor> schemaEnumerator=schemas.CreateEnumerator();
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
					((IDisposable)schemaEnumerator).Dispose();
				}
			}
		}

		public string GetTag() {
			string tag=null;
			return tag;
		}
	}
}

/*
 * Produces one output row of column attributes per column of a table. Process runs Configure4,
 * which reads the IncludeCustomFields connection property (default true) and sets a GET on the
 * root repeat element. It then runs Send, which calls BuildRequest, fills the shared columns list
 * from a schema file through GetColumnCount, optionally passes this object to SendToListener, and
 * emits the list through WriteColumnAttributes.
 */
using System;
using System.Collections.Generic;

namespace GoogleSheets {
	internal abstract class ColumnMetadataOperation :SheetsConnection,IApiMethod,IDescribed,IRowSource{
		/// <summary>
		/// Filled by GetColumnCount and any subclass code, then read by WriteColumnAttributes.
		/// </summary>
		protected internal ExpressionList<ColumnDescriptor> columns=new ExpressionList<ColumnDescriptor>();
		/// <summary>
		/// When false, Send skips the request and writes only the schema-file columns.
		/// </summary>
		protected internal bool includeCustomFields;
		public abstract void BuildRequest();
		public abstract void ProcessRow(Item row);
		public string GetTag() {
			string tag=null;
			return tag;
		}

		public override void Process(IRequestContext context) {
			Configure4(context);
			Send();
		}

		public virtual void Configure4(IRequestContext context) {
			Configure(context);
			includeCustomFields=ErrorContext.ToBool(((OperationContext)this).u.GetConnectionProperty("IncludeCustomFields"),true);
			HttpMethod="get";
			RepeatElement="/";
		}

		/// <summary>
		/// GetColumnCount runs before the request and WriteColumnAttributes runs after it, so the
		/// output also includes columns added while the response is handled.
		/// </summary>
		public virtual void Send() {
			BuildRequest();
			GetColumnCount();
			if(includeCustomFields) {
				Settings.SetUrl(Url);
				Settings.AddRepeatElement(RepeatElement);
				Settings.SetRequestType(HttpMethod);
				this.SendToListener(ResponseStep,InputItem,this,Settings);
			}
			WriteColumnAttributes();
		}

		/// <summary>
		/// Looks up the schema file under the lower-cased M. Only rows whose info:type is data or
		/// input, in any case, become columns. Any exception while reading ends collection silently
		/// and keeps the columns already added.
		/// </summary>
		public virtual void GetColumnCount() {
			ObjectMap schemaFiles=GetSpreadsheetId();
			string schemaFile=(string)schemaFiles.O(((OperationContext)this).M.ToLower());
			if(!ErrorContext.fY(schemaFile)) {
				try {
					MetadataReader reader=new MetadataReader(((OperationContext)this).u,null);
					System.Collections.Generic.IList<Item> rows=reader.R(reader.A(schemaFile));
					System.Collections.Generic.IEnumerator<Item> rowEnumerator=rows.GetEnumerator();
					try {
						while(rowEnumerator.MoveNext()) {
							Item row=rowEnumerator.Current;
							string type=row.GetEntry("info:type");
							if(type!=null&&(StringHelper.EqualsIgnoreCase(type,"data")||StringHelper.EqualsIgnoreCase(type,"input"))) {
								ColumnDescriptor column=new ColumnDescriptor(row.GetEntry("info:name"));
								ReadColumnInfo(row,column);
								columns.Add(column);
							}
						}
					} finally {
						if(rowEnumerator!=null) {
							rowEnumerator.Dispose();
						}
					}
				} catch(Exception _) {}
			}
		}

		/// <summary>
		/// Each property's source entry is paired with the output key WriteColumnAttributes writes
		/// it under, so changing one side changes what is reported. Ordinal falls back to -1, which
		/// later suppresses ColumnSize. Every entry named like other:* is also copied into the
		/// extras.
		/// </summary>
		public virtual ColumnDescriptor ReadColumnInfo(Item row,ColumnDescriptor column) {
			column.IsKey=ErrorContext.ToBool(row.GetEntry("info:iskey"),false);
			column.DataType=ErrorContext.YI(row.GetEntry("info:datatype"),"string");
			column.Format=ErrorContext.YI(row.GetEntry("info:description"),"");
			column.IsHidden=ErrorContext.ToBool(row.GetEntry("info:filterable"),false);
			column.Label=ErrorContext.YI(row.GetEntry("other:internalname"),"");
			column.DefaultValue=ErrorContext.YI(row.GetEntry("other:filtername"),"");
			column.Description=ErrorContext.YI(row.GetEntry("other:aggregate"),"");
			column.Ordinal=ErrorContext.ToInt(row.GetEntry("info:columnsize"),-1);
			column.IsReadOnly=ErrorContext.ToBool(row.GetEntry("info:isreadonly"),false);
			column.IsSearchable=ErrorContext.ToBool(row.GetEntry("info:required"),false);
			column.Value=ErrorContext.YI(row.GetEntry("info:references"),"");
			column.Alias=ErrorContext.YI(row.GetEntry("info:values"),"");
			column.IsRequired=ErrorContext.EqualsIC(row.GetEntry("info:type"),"input");
			string[] extraKeys=row.GetNamesLike("other:*");
			for(int index=0;index<extraKeys.Length;index+=1) {
				string key=extraKeys[index];
				column.SetExtra(key,row.GetEntry(key));
			}
			return column;
		}

		/// <summary>
		/// The base returns an empty map, so subclasses override it to map lower-cased table names
		/// to schema files.
		/// </summary>
		public virtual ObjectMap GetSpreadsheetId() {
			ObjectMap map=new ObjectMap();
			return map;
		}

		/// <summary>
		/// Each descriptor yields one row: the fixed attributes, the table name from M, then every
		/// extra, followed by PushOutput.
		/// </summary>
		public virtual void WriteColumnAttributes() {
			ItemEnumerator<ColumnDescriptor> columnEnumerator=columns.CreateEnumerator();
			try {
				while(columnEnumerator.MoveNext()) {
					ColumnDescriptor column=columnEnumerator.Current;
					Context.AddOutput("TableName",((OperationContext)this).M);
					Context.AddOutput("IsKey",""+column.HasKeyFlag());
					Context.AddOutput("IsReadOnly",""+column.HasReadOnlyFlag());
					Context.AddOutput("IsRequired",""+column.HasSearchableFlag());
					Context.AddOutput("ColumnName",column.GetName());
					Context.AddOutput("DataTypeName",column.GetDataType());
					Context.AddOutput("IsPseudoColumn",""+column.HasRequiredFlag());
					Context.AddOutput("other:internalname",column.GetLabel());
					Context.AddOutput("other:filterable",""+column.IsHiddenFlag());
					Context.AddOutput("other:filtername",column.GetDefaultValue());
					Context.AddOutput("other:aggregate",column.GetDescription());
					Context.AddOutput("Description",column.GetFormat());
					Context.AddOutput("Values",column.GetAlias());
					Context.AddOutput("References",column.GetValue());
					// For example, a column whose info:columnsize fell back to -1 gets no
					// ColumnSize.
					if(column.GetOrdinal()>-1) {
						Context.AddOutput("ColumnSize",""+column.GetOrdinal());
					}
					KeyEnumerator extraKeys=column.GetExtras().F();
					while(extraKeys.HasMoreElements()) {
						string key=(string)extraKeys.NextElement();
						Context.AddOutput(key,(string)column.GetExtras().O(key));
					}
					Context.PushOutput();
				}
			} finally {
				if(columnEnumerator!=null) {
					((IDisposable)columnEnumerator).Dispose();
				}
			}
		}
	}
}

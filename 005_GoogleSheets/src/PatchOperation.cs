/*
 * ConfigurePatch sets a PATCH on the root repeat element, then ExecutePatch gathers rows and
 * sends. Rows come either from reading the table named by the UPDATE's sub-SELECT, which are
 * handed to HandleRows, or from the subclass's BuildRows. ProcessRow then routes each response row
 * to PatchRow or to FlushRows.
 */
using System;

namespace GoogleSheets {
	/// <summary>
	/// Runs an UPDATE from a sub-SELECT's rows or from subclass rows; sends and reports only when
	/// Url is non-empty.
	/// </summary>
	internal abstract class PatchOperation :SheetsConnection,IApiMethod,IDescribed,IWriter,IRowSource{
		protected internal GrowableList<Item> updateRows=new GrowableList<Item>();
		protected internal EvdeFen.Sql.ColumnInfo[] columns=null;
		protected internal ResultInfoReader tableSource;
		protected internal bool singleRowResult=false;
		protected internal string tableName;
		public abstract void BuildRows();
		public override void Process(IRequestContext context) {
			ConfigurePatch(context);
			ExecutePatch();
		}
		public virtual void ConfigurePatch(IRequestContext context) {
			Configure(context);
			HttpMethod="patch";
			RepeatElement="/";
		}
		public virtual void ExecutePatch() {
			if(l.GetUpdate().GetSelect()!=null) {
				tableName=l.GetUpdate().GetSelect().GetTableName();
				tableSource=((OperationContext)this).u.v();
				Item[] rows;
				try {
					// Rows are null when fY is true for tableName; read failures are wrapped with
					// ErrorContext.ar in a ParameterMissingException.
					rows=ErrorContext.fY(tableName)?null:tableSource.p(tableName);
				} catch(Exception ex) {
					throw new ParameterMissingException(ErrorContext.ar(ex));
				}
				HandleRows(rows);
			} else {
				BuildRows();
			}
			if(!ErrorContext.fY(Url)) {
				Settings.SetUrl(Url);
				Settings.AddRepeatElement(RepeatElement);
				Settings.SetRequestType(HttpMethod);
				this.SendToListener(ResponseStep,InputItem,this,Settings);
				// With a source table, results go through WriteResultInfo over updateRows.
				// Otherwise the Records count is reported, or one row when singleRowResult is set.
				if(tableSource!=null) {
					SqlApiHelpers.WriteResultInfo(columns,tableSource,updateRows,Context,tableName);
				} else {
					if(Records.GetCount()>0) {
						RecordSetExecutor.WriteAffectedRows(Context,Records.GetCount());
						RecordSetExecutor.WriteRecords(Context,Records);
					} else {
						if(singleRowResult) {
							RecordSetExecutor.WriteAffectedRows(Context,1);
						}
					}
				}
			}
		}

		/// <summary>
		/// HandleRows and PatchRow both throw unless a subclass overrides them.
		/// </summary>
		public virtual void HandleRows(Item[] rows) {
			throw new ApiException("Generic Update","You must override this method.");
		}

		public virtual void PatchRow(Item row) {
			throw new ApiException("Generic Update","You must override this method.");
		}

		public virtual void ProcessRow(Item row) {
			if(tableSource!=null) {
				PatchRow(row);
			} else {
				FlushRows(row);
			}
		}

		/// <summary>
		/// Without a source table, each row is simply pushed as output.
		/// </summary>
		public virtual void FlushRows(Item row) {
			Context.PushOutput();
			return;
		}

		public string GetTag() {
			string tag=null;
			return tag;
		}
	}
}

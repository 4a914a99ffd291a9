/*
 * Runs an INSERT either from the rows of an INSERT ... SELECT source or from rows built by the
 * subclass, then sends a POST and reports the outcome. ProcessRow routes each row to InsertRow
 * when a source table was read; otherwise it pushes the row as output.
 */
using System;

using EvdeFen.Sql;

namespace GoogleSheets {
	internal abstract class InsertOperation :SheetsConnection,IDescribed,IApiMethod,IWriter{
		internal static char[] Delimiters;
		protected internal GrowableList<Item> pendingRows=new GrowableList<Item>();
		protected internal EvdeFen.Sql.ColumnInfo[] columns=null;
		protected internal ResultInfoReader rowSource;
		protected internal string tableName;
		protected internal bool singleRowResult=false;
		public abstract void BuildRows();
		public override void Process(IRequestContext context) {
			ConfigureInsert(context);
			ExecuteInsert();
		}
		public virtual void ConfigureInsert(IRequestContext context) {
			Configure(context);
			RepeatElement="/";
			HttpMethod="post";
		}
		public virtual void ExecuteInsert() {
			EvdeFen.Sql.SqlStatement source=GetInsertSource(l);
			if(source!=null) {
				tableName=source.GetTableName();
				rowSource=((OperationContext)this).u.v();
				Item[] rows;
				try {
					// Rows are null when fY is true for tableName; read failures become a
					// ParameterMissingException.
					rows=ErrorContext.fY(tableName)?null:rowSource.p(tableName);
				} catch(Exception ex) {
					throw new ParameterMissingException(ChecksumException.h(ex));
				}
				// HandleRows throws unless a subclass overrides it.
				HandleRows(rows);
			} else {
				BuildRows();
			}
			// The request is sent only when ResponseStep is set; the reporting below happens
			// either way.
			if(ResponseStep!=null) {
				Settings.SetUrl(Url);
				Settings.AddRepeatElement(RepeatElement);
				Settings.SetRequestType(HttpMethod);
				this.SendToListener(ResponseStep,InputItem,this,Settings);
			}
			// With a source table, results go through WriteResultInfo over pendingRows. Otherwise
			// the collected Records give the affected count, and when there are none,
			// singleRowResult reports one affected row.
			if(rowSource!=null) {
				SqlApiHelpers.WriteResultInfo(columns,rowSource,pendingRows,Context,tableName);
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

		/// <summary>
		/// Returns the SELECT of an INSERT statement, or null for other statements. A null from
		/// GetSelect also sends ExecuteInsert to BuildRows.
		/// </summary>
		public virtual EvdeFen.Sql.SqlStatement GetInsertSource(EvdeFen.Sql.SqlParser parser) {
			EvdeFen.Sql.SqlStatement statement=parser.GetStatement();
			if((object)statement is EvdeFen.Sql.SqlInsertStatement) {
				return parser.GetInsert().GetSelect();
			}
			return null;
		}

		public virtual void HandleRows(Item[] rows) {
			throw new ApiException("Generic Insert","You must override this method.");
		}

		public virtual void InsertRow(Item row) {
			throw new ApiException("Generic Insert","You must override this method.");
		}

		public virtual void ProcessRow(Item row) {
			if(rowSource!=null) {
				InsertRow(row);
			} else {
				FlushRows(row);
			}
		}

		public virtual void FlushRows(Item row) {
			Context.PushOutput();
			return;
		}

		public string GetTag() {
			return null;
		}
	}
}

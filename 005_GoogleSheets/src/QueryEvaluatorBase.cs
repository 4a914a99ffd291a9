/*
 * Decides which parts of a query the Sheets query builder can run natively. CanExecute drives the
 * base visitor, and BuildSelect prepares queryBuilder for the table. The Accepts overrides then
 * ask the builder about each condition, order spec and column. They answer false on any exception
 * or when no builder exists.
 */
using System;

using EvdeFen.Sql;

namespace GoogleSheets {
	internal abstract class QueryEvaluatorBase :QueryVisitorBase{
		protected internal SheetsQueryBuilder queryBuilder;
		protected internal ColumnSet currentTable;
		protected internal Exception pendingException;
		public abstract void InitializeTable();
		// Summary:
		//     Performs a check to see if the query can be executed natively.
		//
		// Parameters:
		//   query:
		//     The query to check.
		//
		// Returns:
		//     Returns an IQueryResult containing information about how the driver will
		//     execute the query.
		public override EvdeFen.Sql.IQueryEvaluationResult CanExecute(EvdeFen.Sql.SQLQuery query) {
			// Locked because currentTable, queryBuilder and pendingException are per-instance
			// state reused by each call. An exception recorded during the base pass is rethrown
			// only after the pass ends.
			lock(this)      {
				pendingException=null;
				EvdeFen.Sql.IQueryEvaluationResult result=base.CanExecute(query);
				if(pendingException!=null) {
					throw pendingException;
				}
				return result;
			}
		}

		protected internal override EvdeFen.Sql.IQueryEvaluationResult BuildSelect(EvdeFen.Sql.SqlQueryStatement statement) {
			try {
				currentTable=SqlApiHelpers.GetColumnSetForConnection(bbr,statement.GetTableName());
				// InitializeTable runs before the builder is used. Any failure here is swallowed,
				// and the base BuildSelect still runs.
				InitializeTable();
				queryBuilder.SetSchema(currentTable);
				queryBuilder.SetKind(EvdeFen.Sql.StatementType.SELECT);
				queryBuilder.SetTableName(statement.GetTableName());
				queryBuilder.SetStatement(statement);
			} catch(Exception _) {}
			return base.BuildSelect(statement);
		}

		protected internal override bool AcceptsExpression(SqlExpression expression) {
			if(queryBuilder!=null) {
				try {
					bool translated=queryBuilder.TranslateCondition(expression,null,false);
					if(!translated) {
						// A condition the builder cannot translate triggers ApplyRank for the
						// Where rank before false is returned.
						ApplyRank(OperationRank.Where);
					}
					return translated;
				} catch(Exception _) {
					return false;
				}
			}
			return false;
		}

		protected internal override bool AcceptsOrderSpec(EvdeFen.Sql.SqlOrderSpec orderSpec) {
			if(queryBuilder!=null) {
				try {
					// Both the base check and the builder must accept.
					if(base.AcceptsOrderSpec(orderSpec)) {
						return queryBuilder.VisitOrder(orderSpec);
					}
					return false;
				} catch(Exception _) {
					return false;
				}
			}
			return false;
		}

		protected internal override bool AcceptsColumn(EvdeFen.Sql.SqlColumn column) {
			if(queryBuilder!=null) {
				try {
					if(base.AcceptsColumn(column)) {
						return queryBuilder.VisitColumn(column);
					}
					return false;
				} catch(Exception _) {
					return false;
				}
			}
			return false;
		}

		protected internal void ApplyRank(EvdeFen.Sql.OperationRank rank) {
			ItemEnumerator<ExpressionEntry> entries=queryBuilder.GetUnsupportedConditions().CreateEnumerator();
			try {
				while(entries.MoveNext()) {
					ExpressionEntry entry=entries.Current;
					if(entry.rank==rank) {
						if(entry.expression is EvdeFen.Sql.SqlConditionInSelect) {
							// The entry itself is changed, so later passes see only the right-hand
							// side.
							entry.expression=((EvdeFen.Sql.SqlConditionInSelect)entry.expression).GetRight();
						}
						p(entry.expression,rank);
					}
				}
			} finally {
				if(entries!=null) {
					((IDisposable)entries).Dispose();
				}
			}
		}
	}
}

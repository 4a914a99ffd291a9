/*
 * Visits SQL criteria in one of two modes chosen by the constructor. With a filter map, it records
 * the compared value and operator for each column. With a column name and value text, it replaces
 * that column's IN criterion with a narrower one. Nodes that match neither case pass to the base
 * visitor.
 */
using EvdeFen.Sql;

namespace GoogleSheets {
	internal sealed class InCriteriaModifier :SqlModifier{
		private string columnName;
		private string inValues;
		private int chunkSize;
		private KeyIndexMap<string,FilterEntry> filters;
		public InCriteriaModifier(KeyIndexMap<string,FilterEntry> filters) {
			this.filters=filters;
		}
		public InCriteriaModifier(string columnName,string inValues,int chunkSize) {
			this.columnName=columnName;
			this.inValues=inValues;
			this.chunkSize=chunkSize;
		}
		protected override EvdeFen.Sql.SqlConditionNode Visit(EvdeFen.Sql.SqlConditionNode node) {
			if((object)node is EvdeFen.Sql.SqlCriteria) {
				EvdeFen.Sql.SqlCriteria criteria=(EvdeFen.Sql.SqlCriteria)(object)node;
				EvdeFen.Sql.ComparisonType comparison=criteria.GetOperator();
				string name=null;
				string value=null;
				// The value comes from whichever side is not the column. For a column compared
				// with a list, the value is kept only when the list yields exactly one entry;
				// otherwise it stays null.
				if((object)criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn&&!((object)criteria.GetRight() is EvdeFen.Sql.SqlExpressionList)) {
					name=((EvdeFen.Sql.SqlGeneralColumn)(object)criteria.GetLeft()).GetColumnName();
					EvdeFen.Sql.SqlExpression right=criteria.GetRight();
					value=right.Evaluate().GetValueAsString((string)null);
				} else {
					if((object)criteria.GetRight() is EvdeFen.Sql.SqlGeneralColumn&&!((object)criteria.GetLeft() is EvdeFen.Sql.SqlExpressionList)) {
						name=((EvdeFen.Sql.SqlGeneralColumn)(object)criteria.GetRight()).GetColumnName();
						EvdeFen.Sql.SqlExpression left=criteria.GetLeft();
						value=left.Evaluate().GetValueAsString((string)null);
					} else {
						if((object)criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn&&(object)criteria.GetRight() is EvdeFen.Sql.SqlExpressionList) {
							name=((EvdeFen.Sql.SqlGeneralColumn)(object)criteria.GetLeft()).GetColumnName();
							ExpressionList<string> values=new ExpressionList<string>();
							SqlApiHelpers.CollectInValueChunks((EvdeFen.Sql.SqlExpression)criteria,values,name,-1);
							if(values.GetCount()==1) {
								value=values.ItemAt(0);
							}
						}
					}
				}
				if(filters!=null) {
					if(name!=null) {
						FilterEntry filter=new FilterEntry();
						filter.SetKey(name);
						filter.SetValue(value);
						filter.SetComparison(comparison);
						// Keyed by lower-cased column name.
						filters.R(name.ToLower(),filter);
					}
				} else {
					if(comparison==EvdeFen.Sql.ComparisonType.IN&&ErrorContext.EqualsIC(name,columnName)) {
						if(chunkSize>0) {
							// Only the criteria of the parsed text are kept, so the table name in
							// it has no effect. inValues goes inside the parentheses as given.
							return SqlParser.Parse("select * from t where ["+columnName+"] IN ("+inValues+")").GetSelect().GetCriteria();
						}
						// Single quotes are doubled, so O'Neil becomes 'O''Neil'.
						return SqlParser.Parse("select * from t where ["+columnName+"]='"+(inValues==null?null:inValues.Replace("'","''"))+"'").GetSelect().GetCriteria();
					}
				}
			}
			return base.Visit(node);
		}
	}
}

using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace GoogleSheets {
	/// <summary>
	/// The enhanced SQL layer at the head of the data-access chain (SupportEnhancedSQL, on by
	/// default; sys_sqlinfo's SUPPORTSENHANCEDSQL looks for it): the requests below carry only a
	/// part of a SELECT (a sheet's values request reads the whole sheet; a script table takes the
	/// WHERE's column = value pairs as its inputs), so a SELECT of one table runs below as SELECT *
	/// with its WHERE, and the rows it gives are kept where the WHERE holds (the engine evaluates it
	/// on the row's values, parameters bound by name), sorted by the ORDER BY, cut by OFFSET and
	/// LIMIT and given with the columns of the select list (names or *). Joins, unions, GROUP BY,
	/// DISTINCT, the metadata tables and the other statements go on unchanged.
	/// </summary>
	internal class EnhancedDataAccess : ProxyIDataAccess {
		public EnhancedDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }

		public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior) {
			SqlSelectStatement select = sqlQuery.GetQuery().GetSelect() as SqlSelectStatement;
			if (select == null || select.GetTableName() == null || select.IsJoinQuery() || select.IsDistinct() || (select.GetGroupBy() != null && select.GetGroupBy().Size() > 0)
				|| select.GetTableName().StartsWith("sys_", StringComparison.OrdinalIgnoreCase))
				return base.ExecuteQuery(sqlQuery, parameters, behavior);
			SqlSelectStatement all = (SqlSelectStatement)select.Clone();
			SqlCollection<SqlColumn> star = new SqlCollection<SqlColumn>();
			star.Add(new SqlWildcardColumn());
			all.SetColumns(star);
			all.SetOrderBy(new SqlCollection<SqlOrderSpec>());
			all.SetLimitExpr(null);
			all.SetOffsetExpr(null);
			IResultSet source = base.ExecuteQuery(new SQLQuery(new SqlParser(all), sqlQuery.GetCommandType(), sqlQuery.GetQueryId(), sqlQuery.GetBatchId()), parameters, behavior);

			ColumnInfo[] columns = source.GetMetadata();
			List<object[]> rows = new List<object[]>();
			while (source.Next()) {
				object[] row = new object[columns.Length];
				for (int i = 0; i < row.Length; i++) row[i] = source.GetValue(i);
				if (select.GetCriteria() == null || IsTrue(Bind(select.GetCriteria(), columns, row, parameters).Evaluate())) rows.Add(row);
			}
			source.Close();
			if (select.GetOrderBy() != null && select.GetOrderBy().Size() > 0) rows = Sort(rows, select.GetOrderBy(), columns, parameters);
			rows.RemoveRange(0, Math.Min(Math.Max(select.GetOffset(), 0), rows.Count));
			if (select.GetLimit() >= 0 && rows.Count > select.GetLimit()) rows.RemoveRange(select.GetLimit(), rows.Count - select.GetLimit());

			List<int> picked = new List<int>();
			foreach (SqlColumn column in select.GetColumns()) {
				if (column is SqlWildcardColumn) {
					for (int i = 0; i < columns.Length; i++) picked.Add(i);
				} else if (column is SqlGeneralColumn && column.GetValueExpr() == null && !column.HasAlias()) {
					picked.Add(IndexOf(columns, column.GetColumnName()));
				} else {
					throw new ApiException("", "Only column names and * can be selected: " + column + ".");
				}
			}
			ColumnInfo[] selected = new ColumnInfo[picked.Count];
			for (int i = 0; i < selected.Length; i++) selected[i] = new ColumnInfo(i + 1, columns[picked[i]]);
			List<object[]> result = new List<object[]>();
			foreach (object[] row in rows) result.Add(picked.ConvertAll(i => row[i]).ToArray());
			return new ValuesResultSet(selected, result);
		}

		private static bool IsTrue(SqlValue value) { return value.GetValueType() == SqlValueType.BOOLEAN && value.GetValueAsBool(false); }

		private static int IndexOf(ColumnInfo[] columns, string name) {
			for (int i = 0; i < columns.Length; i++)
				if (string.Equals(columns[i].GetColumnName(), name, StringComparison.OrdinalIgnoreCase)) return i;
			throw new ApiException("400", "The column [" + name + "] does not exist");
		}

		/// <summary>Rows in the order of the ORDER BY's expressions (nulls first when ascending); rows that tie keep their order.</summary>
		private static List<object[]> Sort(List<object[]> rows, SqlCollection<SqlOrderSpec> orderBy, ColumnInfo[] columns, QueryParameterCollection parameters) {
			List<KeyValuePair<int, object[]>> indexed = new List<KeyValuePair<int, object[]>>();
			for (int i = 0; i < rows.Count; i++) indexed.Add(new KeyValuePair<int, object[]>(i, rows[i]));
			indexed.Sort((a, b) => {
				foreach (SqlOrderSpec spec in orderBy) {
					SqlValue x = Bind(spec.GetExpr(), columns, a.Value, parameters).Evaluate();
					SqlValue y = Bind(spec.GetExpr(), columns, b.Value, parameters).Evaluate();
					int c = x.IsNull() || y.IsNull() ? (x.IsNull() == y.IsNull() ? 0 : (x.IsNull() ? -1 : 1))
						: IsTrue(new SqlCriteria(new SqlValueExpression(x), ComparisonType.EQUAL, new SqlValueExpression(y)).Evaluate()) ? 0
						: IsTrue(new SqlCriteria(new SqlValueExpression(x), ComparisonType.SMALLER, new SqlValueExpression(y)).Evaluate()) ? -1 : 1;
					if (c != 0) return spec.GetOrder() == SortOrder.Desc ? -c : c;
				}
				return a.Key.CompareTo(b.Key);
			});
			return indexed.ConvertAll(pair => pair.Value);
		}

		/// <summary>The expression with the row's values in place of its columns and the parameters' values in place of its parameters, for the engine to evaluate.</summary>
		private static SqlExpression Bind(SqlExpression e, ColumnInfo[] columns, object[] row, QueryParameterCollection parameters) {
			if (e == null) return null;
			if (e is SqlCondition) {
				SqlCondition c = (SqlCondition)e;
				return new SqlCondition(Bind(c.GetLeft(), columns, row, parameters), c.GetLogicOp(), Bind(c.GetRight(), columns, row, parameters));
			}
			if (e is SqlConditionNot) return new SqlConditionNot(Bind(((SqlConditionNot)e).GetCondition(), columns, row, parameters));
			if (e is SqlCriteria) {
				SqlCriteria c = (SqlCriteria)e;
				return new SqlCriteria(Bind(c.GetLeft(), columns, row, parameters), c.GetOperator(), Bind(c.GetRight(), columns, row, parameters), Bind(c.GetEscape(), columns, row, parameters));
			}
			if (e is SqlExpressionList) {
				SqlExpression[] items = ((SqlExpressionList)e).GetExprList();
				SqlExpression[] bound = new SqlExpression[items.Length];
				for (int i = 0; i < items.Length; i++) bound[i] = Bind(items[i], columns, row, parameters);
				return new SqlExpressionList(bound);
			}
			if (e is SqlValueExpression && ((SqlValueExpression)e).IsParameter() && !e.IsEvaluatable()) {
				string name = ((SqlValueExpression)e).GetParameterName().TrimStart('@', ':');
				if (parameters != null)
					foreach (QueryParameter p in parameters)
						if (string.Equals(p.GetName().TrimStart('@', ':'), name, StringComparison.OrdinalIgnoreCase)) return new SqlValueExpression(new SqlValue(p.GetDataType(), p.GetOriginalValue()));
				throw new ApiException("", "Unable to bind the parameter: " + name + ".");
			}
			if (e is SqlGeneralColumn && !e.IsEvaluatable()) {
				int i = IndexOf(columns, ((SqlColumn)e).GetColumnName());
				return new SqlValueExpression(new SqlValue(columns[i].GetDataType(), row[i]));
			}
			if (e.IsEvaluatable()) return e;
			throw new ApiException("", "The expression " + e + " cannot be evaluated on the rows.");
		}
	}

	/// <summary>Rows of values in memory with their columns.</summary>
	internal class ValuesResultSet : IResultSet {
		private readonly ColumnInfo[] columns;
		private readonly List<object[]> rows;
		private int index = -1;

		public ValuesResultSet(ColumnInfo[] columns, List<object[]> rows) {
			this.columns = columns;
			this.rows = rows;
		}

		public bool Previous() { if (index < 0) return false; index--; return index >= 0; }
		public bool Next() { if (index < rows.Count) index++; return index < rows.Count; }
		public bool Absolute(int row) { index = row - 1; return index >= 0 && index < rows.Count; }
		public void Close() { index = rows.Count; }
		public ColumnInfo[] GetMetadata() { return columns; }
		public int GetColumnCount() { return columns.Length; }
		public int GetRowsAffected() { return -1; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }
		public object GetValue(int colIndex) { return rows[index][colIndex]; }
		public object GetValue(int colIndex, int dataType) { return GetValue(colIndex); }
	}
}

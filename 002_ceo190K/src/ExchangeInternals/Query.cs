using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>The base of the part's translators from a parsed statement to a service request.</summary>
	internal abstract class StatementTranslatorBase {
	}

	/// <summary>A text slot filled by a helper: Ut reads it.</summary>
	internal class TextSlot : ComparisonOperand {
		internal string value = "";

		public string Ut() {
			return value;
		}
	}

	/// <summary>Name comparison used when matching column names.</summary>
	internal static class NameComparison {
		/// <summary>Whether two identifiers name the same thing: case is ignored, and so are enclosing brackets or quotes.</summary>
		public static bool SameName(string a, string b) {
			return string.Equals(Plain(a), Plain(b), StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>The bytes of a text, one a character (its low eight bits).</summary>
		public static byte[] Vb(string text) {
			byte[] bytes = new byte[text.Length];
			for (int i = 0; i < text.Length; i++) bytes[i] = (byte)text[i];
			return bytes;
		}

		private static string Plain(string name) {
			if (name != null && name.Length > 1 && (name[0] == '[' || name[0] == '"' || name[0] == '`')) {
				return name.Substring(1, name.Length - 2);
			}
			return name;
		}
	}

	/// <summary>
	/// The columns of one table, as the metadata gave them: A lists them, r finds one by name.
	/// </summary>
	internal class TableColumns : ListingBase<ColumnInfo>, IColumnListing<ColumnInfo> {
		public TableColumns() : base(null) { }

		public TableColumns(ColumnInfo[] columns) : base(columns) { }

		public ColumnInfo[] A() {
			return items.ToArray();
		}

		public ColumnInfo r(string name) {
			foreach (ColumnInfo column in items) {
				if (NameComparison.SameName(column.GetColumnName(), name)) {
					return column;
				}
			}
			return null;
		}

		/// <summary>The place of a column by name, or -1 (the table is not checked).</summary>
		public int u(string name, string table) {
			return items.FindIndex(c => NameComparison.SameName(c.GetColumnName(), name));
		}

		public ColumnInfo N(int i) { return items[i]; }

		/// <summary>Whether a column of that name is listed.</summary>
		public bool H(string name) { return r(name) != null; }

		/// <summary>Whether the column at a place is a key column.</summary>
		public bool Jm(int i) { return items[i].GetIsKey(); }

		public string f(int i) { return items[i].GetColumnName(); }

		public void E(ColumnInfo column) { items.Add(column); }

		protected override string Field(ColumnInfo c, string field) {
			switch (field) {
				case "SchemaName": return c.GetSchemaName();
				case "TableName": return c.GetTableName();
				default: return c.GetColumnName();
			}
		}
	}

	/// <summary>Helpers over the parsed statement and the table metadata.</summary>
	internal static partial class QueryHelpers {
		/// <summary>
		/// Reads the column name and the compared value of one criteria into column and value. The
		/// column may stand on either side; an IN list gives its values joined by "||". False when
		/// the criteria does not compare a column with values.
		/// </summary>
		public static bool ReadComparison(SqlCriteria criteria, TextSlot column, TextSlot value, TableColumns cache, ComparisonType comparison, string dateFormat) {
			SqlExpression left = criteria.GetLeft();
			SqlExpression right = criteria.GetRight();
			if (!(left is SqlColumn) && right is SqlColumn) {
				SqlExpression swap = left;
				left = right;
				right = swap;
			}
			SqlColumn sqlColumn = left as SqlColumn;
			if (sqlColumn == null || right == null) {
				return false;
			}
			string name = sqlColumn.GetColumnName();
			ColumnInfo info = cache == null ? null : cache.r(name);
			column.value = info != null ? info.GetColumnName() : name;

			SqlExpressionList list = right as SqlExpressionList;
			if (list != null) {
				List<string> values = new List<string>();
				foreach (SqlExpression item in list.GetExprList()) {
					if (!item.IsEvaluatable()) {
						return false;
					}
					values.Add(Text(item.Evaluate(), dateFormat));
				}
				value.value = string.Join("||", values.ToArray());
				return true;
			}
			if (!right.IsEvaluatable()) {
				return false;
			}
			value.value = Text(right.Evaluate(), dateFormat);
			return true;
		}

		private static string Text(SqlValue value, string dateFormat) {
			if (value == null || value.IsNull()) {
				return "";
			}
			return AL.IsNullOrEmpty(dateFormat) ? value.GetValueAsString() : value.GetValueAsString(dateFormat);
		}

		/// <summary>
		/// Adds the values of an IN list on the given column to values (at most max of them; -1
		/// for all).
		/// </summary>
		public static void H(SqlCriteria criteria, SimpleList<string> values, string column, int max) {
			SqlColumn left = criteria.GetLeft() as SqlColumn;
			SqlExpressionList list = criteria.GetRight() as SqlExpressionList;
			if (left == null || list == null || !NameComparison.SameName(left.GetColumnName(), column)) {
				return;
			}
			foreach (SqlExpression item in list.GetExprList()) {
				if (max >= 0 && values.Count >= max) {
					return;
				}
				values.Add(Text(item.Evaluate(), ""));
			}
		}

		/// <summary>
		/// The value side of the first comparison of the column in the criteria (joined by AND or
		/// OR); with likeOnly only a LIKE comparison counts.
		/// </summary>
		public static SqlExpression FirstComparisonValue(SqlConditionNode criteria, string name, bool likeOnly) {
			foreach (SqlCriteria c in Comparisons(criteria)) {
				if (IsColumn(c.GetLeft(), name) && (!likeOnly || c.GetOperator() == ComparisonType.LIKE)) {
					return c.GetRight();
				}
			}
			return null;
		}

		/// <summary>The values an = or IN on the column in the criteria gives.</summary>
		public static SqlExpression[] u(SqlConditionNode criteria, string name) {
			List<SqlExpression> values = new List<SqlExpression>();
			foreach (SqlCriteria c in Comparisons(criteria)) {
				if (!IsColumn(c.GetLeft(), name)) {
					continue;
				}
				if (c.GetOperator() == ComparisonType.EQUAL) {
					values.Add(c.GetRight());
				} else if (c.GetOperator() == ComparisonType.IN && c.GetRight() is SqlExpressionList) {
					values.AddRange(((SqlExpressionList)c.GetRight()).GetExprList());
				}
			}
			return values.ToArray();
		}

		/// <summary>The parameter of a name (with or without its @), or null.</summary>
		public static QueryParameter FindParameter(QueryParameterCollection parameters, string name) {
			if (parameters == null || name == null) {
				return null;
			}
			foreach (QueryParameter p in parameters) {
				if (StringHelpers.EqualsIgnoreCase(p.GetName().TrimStart('@', ':'), name.TrimStart('@', ':'))) {
					return p;
				}
			}
			return null;
		}

		private static bool IsColumn(SqlExpression e, string name) {
			return e is SqlGeneralColumn && NameComparison.SameName(((SqlColumn)e).GetColumnName(), name);
		}

		private static IEnumerable<SqlCriteria> Comparisons(SqlExpression e) {
			if (e is SqlCriteria) {
				yield return (SqlCriteria)e;
			} else if (e is SqlCondition) {
				foreach (SqlCriteria c in Comparisons(((SqlCondition)e).GetLeft())) {
					yield return c;
				}
				foreach (SqlCriteria c in Comparisons(((SqlCondition)e).GetRight())) {
					yield return c;
				}
			}
		}

		/// <summary>The metadata of a column by name; an unknown name is an error.</summary>
		public static ColumnInfo ColumnByName(string name, TableColumns cache) {
			ColumnInfo column = cache.r(name);
			if (column == null) {
				throw new OperationException("ExchangeError", "Unknown column [" + name + "].");
			}
			return column;
		}
	}
}

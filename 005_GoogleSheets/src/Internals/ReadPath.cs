using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace GoogleSheets {
	/// <summary>The command behaviours a query runs in: A tells schema-only mode (CommandBehavior.SchemaOnly, 2).</summary>
	internal static class ExecutionModes {
		public static bool A(int behavior) { return (behavior & 2) != 0; }
		public static bool IsSchemaOnly(int behavior) { return A(behavior); }
	}

	/// <summary>
	/// The page provider of a read the client pages itself: the page size (v) and the offset (n)
	/// of the rows already served; O reads the offset a page token holds, from a position on.
	/// </summary>
	internal class PagingHelper : PageProvider {
		public int PageSize;
		public int Offset;

		public void v(int pageSize) { PageSize = pageSize; }
		public void n(int offset) { Offset = offset; }

		public static int O(string token, int[] position) {
			int value = 0;
			int i = position[0];
			while (i < token.Length && char.IsWhiteSpace(token[i])) i++;
			while (i < token.Length && char.IsDigit(token[i])) {
				value = value * 10 + (token[i] - '0');
				i++;
			}
			position[0] = i;
			return value;
		}
	}

	/// <summary>
	/// Tables found for a name: s tells whether one of that name is in the list, O gives it;
	/// t records the status code and text the list was last given.
	/// </summary>
	internal class TableInfoList : MetadataList<TableInfo> {
		public int StatusCode;
		public string StatusText;

		public TableInfoList() : base(null) { }
		public TableInfoList(TableInfo[] values) : base(values) { }

		public bool s(string name) { return O(name) != null; }

		public TableInfo O(string name) {
			foreach (TableInfo table in items) {
				if (string.Equals(table.GetTableName(), name, StringComparison.OrdinalIgnoreCase)) return table;
			}
			return null;
		}

		public void t(int code, string text) { StatusCode = code; StatusText = text; }

		public TableInfo GetTable(int index) { return items[index]; }
		/// <summary>Orders the tables by name.</summary>
		public void Sort() { items.Sort(delegate(TableInfo a, TableInfo b) { return string.Compare(a.GetTableName(), b.GetTableName(), StringComparison.OrdinalIgnoreCase); }); }
		protected override string Field(TableInfo t, string property) { return ErrorContext.EqualsIC(property, "SchemaName") ? t.GetSchemaName() : t.GetTableName(); }
		public static implicit operator TableInfoList(TableInfo[] items) { return new TableInfoList(items); }
	}

	/// <summary>The result of a statement that gives no rows, only the count it changed (af).</summary>
	internal class RowCountResultSet : IResultSet {
		private readonly long count;

		public RowCountResultSet(long count) { this.count = count; }

		public long af() { return count; }

		public bool Previous() { return false; }
		public bool Next() { return false; }
		public bool Absolute(int row) { return false; }
		public void Close() { }
		public ColumnInfo[] GetMetadata() { return new ColumnInfo[0]; }
		public object GetValue(int colIndex) { throw new InvalidOperationException("No current row."); }
		public object GetValue(int colIndex, int dataType) { return GetValue(colIndex); }
		public int GetColumnCount() { return 0; }
		public int GetRowsAffected() { return (int)count; }
		public void AddNextPageWatcher(INextPageWatcher watcher) { }
	}
}

namespace GoogleSheets {
	/// <summary>The parts of a table name written with dots (one to three parts, each maybe quoted).</summary>
	internal static class ExpressionTest {
		/// <summary>Whether an expression is a parameter (@name).</summary>
		public static bool IsParameter(SqlExpression expression) { return SqlValueExpression.IsParameter(expression); }

		public static string[] O(SqlTokenizer tokenizer) {
			List<string> parts = new List<string>();
			while (!tokenizer.EOF()) {
				SqlToken token = tokenizer.NextToken();
				if (token.IsEmpty()) break;
				if (token.Kind == TokenKind.Dot) continue;
				parts.Add(token.Value);
			}
			return parts.ToArray();
		}
	}

	/// <summary>
	/// A function of the connector's own SQL whose value the operation fills from the response
	/// (EFFECTIVEFORMATBACKGROUNDCOLOR): its name, the type it gives, how many arguments it takes,
	/// and whether it is an aggregate.
	/// </summary>
	internal class ConnectorFieldSpec : EvdeFen.Sql.IFunction {
		private readonly string name;
		private readonly int returnType;
		private readonly int minArgs;
		private readonly int maxArgs;
		private readonly bool aggregate;

		public ConnectorFieldSpec(string name, int returnType, int minArgs, int maxArgs, bool aggregate) {
			this.name = name;
			this.returnType = returnType;
			this.minArgs = minArgs;
			this.maxArgs = maxArgs;
			this.aggregate = aggregate;
		}

		public string GetName() { return name; }
		public int GetReturnDataType() { return returnType; }
		public int GetMinArgs() { return minArgs; }
		public int GetMaxArgs() { return maxArgs; }
		public bool IsAggregateFunction() { return aggregate; }
		public bool IsServerSideFunction() { return true; }
		public bool IsEvaluatedOnServer() { return true; }

		/// <summary>Checks the number of arguments; the value itself comes with the row.</summary>
		public IFunctionArg Prepare(IFunctionArg[] args) {
			int count = args == null ? 0 : args.Length;
			if (count < minArgs || count > maxArgs)
				throw new Exception("Wrong list of parameters in the function " + name);
			return null;
		}

		/// <summary>The value the operation read for the first argument's column.</summary>
		public object Evaluate(object[] values) { return values != null && values.Length > 0 ? values[0] : null; }
	}
}

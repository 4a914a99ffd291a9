using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	/// <summary>
	/// The tables or views a connection lists, found by name (GetByName) without regard to case; match
	/// type 1001 keeps the tables that are not hidden.
	/// </summary>
	internal class TableCollection : ColumnCollection<TableInfo> {
		public TableCollection(TableInfo[] tables) : base(tables ?? new TableInfo[0]) { }
		public TableCollection() : base(new TableInfo[0]) { }


		protected internal override string GetFieldValue(TableInfo t, string field) {
			switch (field) { case "SchemaName": return t.GetSchemaName(); case "CatalogName": return t.GetCatalogName(); case "TableType": return t.GetTableType(); default: return t.GetTableName(); }
		}

		public override int Compare(TableInfo t1, TableInfo t2) {
			if (t1 == null || t2 == null) return 0;
			int result = CompareNames(t1.GetCatalogName(), t2.GetCatalogName());
			if (result == 0) result = CompareNames(t1.GetSchemaName(), t2.GetSchemaName());
			return result != 0 ? result : CompareNames(t1.GetTableName(), t2.GetTableName());
		}

		protected internal override string GetKeyName(TableInfo t) { return t.GetTableName(); }

		protected internal override void ThrowKeyNotFound(string key) {
			throw new KeywordException("ListTables", MessageFormatter.Format("A table could not be found that matches {0}.", new object[] { key }));
		}

		protected internal override bool MatchesFilter(TableInfo t, int matchType, string matchVal, string refColumnName) {
			if (matchType == 1001) return !t.GetIsHidden();
			return base.MatchesFilter(t, matchType, matchVal, refColumnName);
		}
	}
}

namespace GoogleCalendarProvider {
	/// <summary>
	/// Reads a table name written as table, schema.table or catalog.schema.table (parts may be
	/// quoted) into its parts: K gives one part, or three with null for a missing catalog.
	/// </summary>
	internal static class TableNameParser {
		/// <summary>Whether an expression is a parameter (@name).</summary>
		public static bool v(SqlExpression expression) {
			SqlValueExpression value = expression as SqlValueExpression;
			return value != null && value.IsParameter();
		}

		/// <summary>The tokens of a text as written (DataAccessBase reads the third as a CALL's target).</summary>
		public static string[] Tokenize(SqlTokenizer tokenizer) {
			SimpleList<string> parts = new SimpleList<string>();
			while (!tokenizer.EOF()) {
				SqlToken token = tokenizer.NextToken();
				if (token == null || token.IsEmpty()) break;
				parts.Add(token.Value);
			}
			return parts.ToArray();
		}

		public static string[] K(SqlTokenizer tokenizer) {
			SimpleList<string> parts = new SimpleList<string>();
			while (!tokenizer.EOF()) {
				SqlToken token = tokenizer.NextToken();
				if (token == null || token.IsEmpty()) break;
				if (token.Value == ".") continue;
				parts.Add(token.Value);
			}
			if (parts.Count <= 1) return parts.ToArray();
			if (parts.Count == 2) return new string[] { null, parts[0], parts[1] };
			return new string[] { parts[parts.Count - 3], parts[parts.Count - 2], parts[parts.Count - 1] };
		}
	}
}

namespace GoogleCalendarProvider {
	/// <summary>A result set that knows how many rows it holds in all (XP).</summary>
	internal interface RowCountResultSet : IResultSet {
		long XP();
	}
}

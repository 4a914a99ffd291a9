using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// The value types the MySQL data access asks of its result sets (GetValue(index, type)) and
	/// reads from bound parameters (QueryParameter.GetDataType()): the ColumnInfo data types. CLOB
	/// has no ColumnInfo type and gets a code of its own. (The engine's SqlValueType enum is the
	/// type of a literal in a statement; FullTextSearchRewriter names it in full.)
	/// </summary>
	internal static class SqlValueType
	{
		public const int BLOB = ColumnInfo.DATA_TYPE_BINARY;
		public const int BYTE = ColumnInfo.DATA_TYPE_TINYINT;
		public const int BOOLEAN = ColumnInfo.DATA_TYPE_BOOLEAN;
		public const int DATE = ColumnInfo.DATA_TYPE_DATE;
		public const int NUMBER = ColumnInfo.DATA_TYPE_DECIMAL;
		public const int SHORT = ColumnInfo.DATA_TYPE_SMALLINT;
		public const int INTEGER = ColumnInfo.DATA_TYPE_INTEGER;
		public const int LONG = ColumnInfo.DATA_TYPE_BIGINT;
		public const int STRING = ColumnInfo.DATA_TYPE_VARCHAR;
		public const int CLOB = 14;
		public const EvdeFen.Sql.SqlValueType NULL = EvdeFen.Sql.SqlValueType.NULL;
	}

	/// <summary>
	/// The kinds of result IDataAccess.ExecuteQuery is asked for besides the rows: the columns
	/// only (TYPE_EMPTY) or a row count (TYPE_COUNT).
	/// </summary>
	internal static class ResultSetTypes
	{
		public const int TYPE_EMPTY = 1;
		public const int TYPE_COUNT = 2;
	}
}

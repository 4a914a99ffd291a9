using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>The base of the list query builder: the column names a statement names.</summary>
	internal abstract class CamlQueryBuilderBase
	{
		/// <summary>The names of the statement's columns, comma-separated.</summary>
		public string a(SqlStatement statement)
		{
			System.Text.StringBuilder names = new System.Text.StringBuilder();
			SqlCollection<SqlColumn> columns = statement == null ? null : statement.GetColumns();
			if (columns != null)
			{
				foreach (SqlColumn column in columns)
				{
					if (names.Length > 0) names.Append(',');
					names.Append(column.GetColumnName());
				}
			}
			return names.ToString();
		}
	}
}

/*
 * A column reference with an optional table, alias and value expression. Each constructor hands
 * these to SqlColumn, passing null for the parts it does not take. GetValueParameterName gives the
 * name of the parameter when the column's value is one.
 */
namespace EvdeFen.Sql
{
    /// <summary>A column named by its name, possibly qualified by a table.</summary>
    public class SqlGeneralColumn : SqlColumn
    {
        /// <summary>
        /// With only a name, the table, alias and value are all null, as in SELECT Id.
        /// </summary>
        public SqlGeneralColumn(string columnName) : base(null, columnName, null, null)
        {
        }

        public SqlGeneralColumn(string columnName, SqlExpression valueExpr) : base(null, columnName, null, valueExpr)
        {
        }

        public SqlGeneralColumn(string columnName, string alias, SqlExpression valueExpr) : base(null, columnName, alias, valueExpr)
        {
        }

        public SqlGeneralColumn(SqlTable table, string columnName) : base(table, columnName, null, null)
        {
        }

        public SqlGeneralColumn(SqlTable table, string columnName, SqlExpression valueExpr) : base(table, columnName, null, valueExpr)
        {
        }

        public SqlGeneralColumn(SqlTable table, string columnName, string alias) : base(table, columnName, alias, null)
        {
        }

        /// <summary>alias counts only when hasAlias is true.</summary>
        public SqlGeneralColumn(SqlTable table, string columnName, string alias, SqlExpression valueExpr, bool hasAlias) : base(table, columnName, hasAlias ? alias : null, valueExpr)
        {
        }

        /// <summary>
        /// Unlike the overload with hasAlias, this one always passes the alias through, even when
        /// it is null.
        /// </summary>
        public SqlGeneralColumn(SqlTable table, string columnName, string alias, SqlExpression valueExpr) : base(table, columnName, alias, valueExpr)
        {
        }

        /// <summary>The name of the parameter the column's value is, or null.</summary>
        public string GetValueParameterName()
        {
            // The cast is reached only when IsValueParameter returns true. Any other value,
            // including none, gives null.
            return IsValueParameter() ? ((SqlValueExpression)valueExpr).GetParameterName() : null;
        }
    }
}

using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// Writes statements and expressions back to SQL text. CreateBuilder gives the builder of a
    /// dialect ("Sqlite", "MySQL", or the general one); the rebuild options say how identifiers,
    /// parameters and limits are written. The subclasses are in SqlBuilder.cs.
    /// </summary>
    public abstract class SqlBuilder
    {
        public const string DEFAULT_DIALECT = "Sqlite";
        public const string MYSQL_DIALECT = "MySQL";

        private readonly IDialect _dialect;
        internal readonly SqlRebuilder _builder;
        private SqlStatement _statement;
        private SqlTable _table;
        private SqlCollection<SqlColumn> _columns;
        private SqlConditionNode _criteria;
        private SqlExpression _limit;
        private SqlExpression _offset;

        protected SqlBuilder(IDialect dialect)
        {
            _dialect = dialect;
            _builder = new SqlRebuilder(dialect);
            if (dialect != null && dialect.GetRebuildOptions() != null)
                _builder.SetRebuildOption(dialect.GetRebuildOptions().Clone());
        }

        /// <summary>The builder of the general dialect.</summary>
        public static SqlBuilder CreateBuilder()
        {
            return new GenernalSqlBuilder(null);
        }

        /// <summary>The builder of a dialect by name ("Sqlite", "MySQL"); another name gives the general builder.</summary>
        public static SqlBuilder CreateBuilder(string dialect)
        {
            if (string.Equals(dialect, DEFAULT_DIALECT, StringComparison.OrdinalIgnoreCase) || string.Equals(dialect, "SQLite", StringComparison.OrdinalIgnoreCase))
                return new SqliteSqlBuilder();
            if (string.Equals(dialect, MYSQL_DIALECT, StringComparison.OrdinalIgnoreCase))
                return new MySQLSqlBuilder();
            return CreateBuilder();
        }

        public static SqlBuilder CreateBuilder(IDialect dialect)
        {
            return new GenernalSqlBuilder(dialect);
        }

        public virtual string GetDialect()
        {
            return DEFAULT_DIALECT;
        }

        public IDialect GetDialectProcessor()
        {
            return _dialect;
        }

        public abstract SqlBuilder Clone();

        public void SetBuildOptions(RebuildOptions options)
        {
            _builder.SetRebuildOption(options);
        }

        /// <summary>Sets the statement that Build() writes.</summary>
        public void SetStatement(SqlStatement statement)
        {
            _statement = statement;
        }

        /// <summary>The table Build() writes in place of the statement's own.</summary>
        public void SetTable(SqlTable table)
        {
            _table = table;
        }

        /// <summary>The columns Build() writes in place of the statement's own.</summary>
        public void SetColumns(SqlCollection<SqlColumn> columns)
        {
            _columns = columns;
        }

        /// <summary>The WHERE criteria Build() writes in place of the statement's own.</summary>
        public void SetCriteria(SqlConditionNode criteria)
        {
            _criteria = criteria;
        }

        /// <summary>The row limit (and offset) Build() writes for a query.</summary>
        public void SetLimitOrTop(SqlExpression limit, SqlExpression offset)
        {
            _limit = limit;
            _offset = offset;
        }

        /// <summary>
        /// Writes the statement given to SetStatement with the table, columns, criteria and limit
        /// set on this builder in place of its own; the statement itself is left as it is.
        /// </summary>
        public string Build()
        {
            if (_statement == null || (_table == null && _columns == null && _criteria == null && _limit == null && _offset == null))
                return Build(_statement);
            SqlStatement statement = (SqlStatement)_statement.Clone();
            if (_table != null)
                statement.SetTable(_table);
            if (_columns != null)
                statement.SetColumns(_columns);
            if (_criteria != null)
                statement.SetCriteria(_criteria);
            SqlQueryStatement query = statement as SqlQueryStatement;
            if (query != null && _limit != null)
                query.SetLimitExpr(_limit);
            if (query != null && _offset != null)
                query.SetOffsetExpr(_offset);
            return Build(statement);
        }

        /// <summary>A column list as a select list writes it: name [AS alias], ...</summary>
        public string BuildColumns(SqlCollection<SqlColumn> columns)
        {
            return _builder.BuildColumns(columns);
        }

        public string Build(SqlStatement statement)
        {
            return _builder.Build(statement);
        }

        public string BuildExpr(SqlExpression expression)
        {
            return _builder.BuildExpr(expression);
        }

        public string BuildCriteria(SqlConditionNode criteria)
        {
            return _builder.BuildExpr(criteria);
        }

        public string BuildTable(SqlTable table)
        {
            return _builder.BuildTable(table);
        }

        /// <summary>The name in brackets, a closing bracket doubled.</summary>
        internal static string QuoteName(string name)
        {
            return RebuildOptions.Default.QuoteIdentifier(name ?? "");
        }
    }
}

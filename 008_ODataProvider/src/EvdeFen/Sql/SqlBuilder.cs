/*
 * Three SqlBuilder subclasses: one carries a dialect supplied by the caller, and two pass a null
 * dialect, configure a rebuild option preset and report a fixed dialect name. Each Clone returns a
 * new instance built the same way.
 */
namespace EvdeFen.Sql
{
    internal sealed class GenernalSqlBuilder : SqlBuilder
    {
        
        public GenernalSqlBuilder(IDialect dialect) : base(dialect)
        {
        }

        public override SqlBuilder Clone()
        {
            // The clone is given the same dialect processor object as this builder.
            return new GenernalSqlBuilder(GetDialectProcessor());
        }
    }

    internal sealed class SqliteSqlBuilder : SqlBuilder
    {

        public SqliteSqlBuilder() : base(null)
        {
            // The builder receives the result of cloning the preset rather than
            // RebuildOptions.SQLite itself.
            _builder.SetRebuildOption(RebuildOptions.SQLite.Clone());
        }

        public override string GetDialect()
        {
            return DEFAULT_DIALECT;
        }

        public override SqlBuilder Clone()
        {
            return new SqliteSqlBuilder();
        }
    }

    internal sealed class MySQLSqlBuilder : SqlBuilder
    {

        public MySQLSqlBuilder() : base(null)
        {
            _builder.SetRebuildOption(RebuildOptions.MySQL.Clone());
        }

        public override string GetDialect()
        {
            return MYSQL_DIALECT;
        }

        public override SqlBuilder Clone()
        {
            return new MySQLSqlBuilder();
        }
    }
}

namespace EvdeFen.Sql
{
    /// <summary>A dialect that adds nothing; providers override what they read or write themselves.</summary>
    public class Dialect : IDialect
    {
        public virtual RebuildOptions GetRebuildOptions()
        {
            return RebuildOptions.SQLite;
        }

        public virtual SqlStatement Parse(SqlTokenizer source)
        {
            return null;
        }

        public virtual string GetCustomCompareOp(SqlTokenizer source)
        {
            return null;
        }

        public virtual SqlExpression ReadTerm(SqlTokenizer source)
        {
            return null;
        }

        public virtual string WriteTerm(SqlExpression expression)
        {
            return null;
        }

        public virtual string Build(SqlStatement statement)
        {
            return null;
        }
    }

    /// <summary>The MySQL dialect: statements rebuild with back-quoted identifiers.</summary>
    public class MySQLDialect : Dialect
    {
        public override RebuildOptions GetRebuildOptions()
        {
            return RebuildOptions.MySQL;
        }
    }
}

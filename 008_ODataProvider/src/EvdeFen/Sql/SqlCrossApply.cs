namespace EvdeFen.Sql
{
    /// <summary>CROSS APPLY of a table-valued function to a table; applies chain one after another.</summary>
    public class SqlCrossApply : ISqlCloneable
    {
        private SqlTable _table;
        private SqlCrossApply _next;

        public SqlCrossApply(SqlTable table, SqlCrossApply next)
        {
            _table = table;
            _next = next;
        }

        public SqlTable GetTable()
        {
            return _table;
        }

        public SqlCrossApply GetCrossApply()
        {
            return _next;
        }

        public object Clone()
        {
            return new SqlCrossApply((SqlTable)_table.Clone(), _next == null ? null : (SqlCrossApply)_next.Clone());
        }
    }
}

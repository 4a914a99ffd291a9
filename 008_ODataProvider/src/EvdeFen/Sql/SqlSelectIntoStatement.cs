/*
 * Holds a SELECT ... INTO as the inner query plus the target table. The statement reader builds it
 * when a query term has read INTO, and its columns and criteria come from the inner query.
 */
namespace EvdeFen.Sql
{
    /// <summary>SELECT ... INTO [database.]table FROM ...: a query whose rows go into another table.</summary>
    public class SqlSelectIntoStatement : SqlStatement
    {
        private SqlQueryStatement _select;
        private SqlTable _intoTable;

        public SqlSelectIntoStatement(IDialect dialectProcessor, SqlQueryStatement select, SqlTable intoTable) : base(dialectProcessor)
        {
            _select = select;
            _intoTable = intoTable;
            // The statement's table is the query's source table, so GetTable and GetTableName name
            // where the rows come from, not the INTO target.
            if (select != null)
                SetTable(select.GetTable());
        }

        public SqlQueryStatement GetSelectStatement()
        {
            return _select;
        }

        public SqlTable GetSelectIntoTable()
        {
            return _intoTable;
        }

        /// <summary>The catalog the rows go into, or null.</summary>
        public string GetSelectIntoDatabase()
        {
            // Falls back to the schema when no catalog is set, so INTO db.t, read as {null, db,
            // t}, yields db.
            return _intoTable == null ? null : _intoTable.GetCatalog() ?? _intoTable.GetSchema();
        }

        public override SqlCollection<SqlColumn> GetColumns()
        {
            return _select.GetColumns();
        }

        public override SqlConditionNode GetCriteria()
        {
            return _select.GetCriteria();
        }

        public override object Clone()
        {
            return new SqlSelectIntoStatement(dialectProcessor, (SqlQueryStatement)_select.Clone(), (SqlTable)_intoTable.Clone());
        }
    }
}

/*
 * A DELETE statement that, besides what SqlStatement holds, can carry the query of a DELETE ...
 * SELECT. Clone builds a new statement on the same dialect and then Copy fills it, cloning that
 * query.
 */
namespace EvdeFen.Sql
{
    /// <summary>DELETE FROM table [WHERE criteria].</summary>
    public class SqlDeleteStatement : SqlStatement
    {
        protected SqlQueryStatement select;

        public SqlDeleteStatement() : base(null)
        {
        }

        public SqlDeleteStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        /// <summary>The query of a DELETE ... SELECT, or null.</summary>
        public SqlQueryStatement GetSelect()
        {
            return select;
        }

        public void SetSelect(SqlQueryStatement select)
        {
            this.select = select;
        }

        public override object Clone()
        {
            SqlDeleteStatement copy = new SqlDeleteStatement(dialectProcessor);
            copy.Copy(this);
            return copy;
        }

        protected override void Copy(SqlStatement obj)
        {
            SqlDeleteStatement s = (SqlDeleteStatement)obj;
            // A null query stays null. Otherwise the copy gets the query's own Clone rather than a
            // reference to the same query object, and base.Copy then brings over the rest.
            select = s.select == null ? null : (SqlQueryStatement)s.select.Clone();
            base.Copy(obj);
        }
    }
}

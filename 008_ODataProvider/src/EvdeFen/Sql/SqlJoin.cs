/*
 * One join of a FROM clause: its type, the joined table and the ON condition, all set by the
 * constructor and only read afterwards.
 */
namespace EvdeFen.Sql
{
    /// <summary>The join from one table of a FROM clause to the next: its type, the joined table and the ON condition.</summary>
    public class SqlJoin : ISqlElement, ISqlCloneable
    {
        private JoinType _joinType;
        private SqlTable _table;
        private SqlConditionNode _condition;

        public SqlJoin(JoinType joinType, SqlTable table, SqlConditionNode condition)
        {
            _joinType = joinType;
            _table = table;
            _condition = condition;
        }

        public JoinType GetJoinType()
        {
            return _joinType;
        }

        public SqlTable GetTable()
        {
            return _table;
        }

        public SqlConditionNode GetCondition()
        {
            return _condition;
        }

        /// <summary>
        /// The visitor sees the joined table first and then the condition. A null condition is
        /// skipped, so a join without ON can still be visited.
        /// </summary>
        public void Accept(ISqlQueryVisitor visitor)
        {
            _table.Accept(visitor);
            if (_condition != null)
                _condition.Accept(visitor);
        }

        public object Clone()
        {
            // The table is cloned, and the condition is cloned only when present. The join type is
            // passed on as it is.
            return new SqlJoin(_joinType, (SqlTable)_table.Clone(), _condition == null ? null : (SqlConditionNode)_condition.Clone());
        }
    }
}

/*
 * Models a literal value as a column node with an empty name, the shared ConstantTable and the
 * ConstantMarker table alias, using the value as both expression and source. CloneWith keeps
 * clones as ValueExpression.
 */
using EvdeFen.Sql;
namespace SharePointProvider
{
    internal class ValueExpression : ColumnExpression2
    {

        internal ValueExpression(EvdeFen.Sql.SqlValueExpression value, JoinNode owner, string alias) : 
        this (((EvdeFen.Sql.SqlExpression)(value)), owner, "", alias)
        {
        }

        protected ValueExpression(EvdeFen.Sql.SqlExpression expression, JoinNode owner, string name, string alias) : 
        base(expression, expression, name, ConstantTable, alias, ColumnExpression.ConstantMarker, owner)
        {
        }

        private ValueExpression(int ordinal, SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup group, ValueExpression source) : 
        base(ordinal, group, ((IColumnNode)(source)))
        {
        }

        protected override ColumnExpression CloneWith(int ordinal, SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup group)
        {

            ColumnExpression clone = new ValueExpression(ordinal, group, this);

            return clone;
        }

        /// <summary>
        /// One table instance is shared by every constant, so all constants report the same table.
        /// </summary>
        private static EvdeFen.Sql.SqlTable ConstantTable = new EvdeFen.Sql.SqlTable(ColumnExpression.ConstantMarker);
    }
}

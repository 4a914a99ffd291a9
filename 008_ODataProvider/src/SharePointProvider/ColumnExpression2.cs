/*
 * Represents a selected column, or a clone of one tied to a column group and ordinal, and renders
 * it as bracketed SQL text with an optional AS alias. The public constructor reads the
 * pseudo-column flag from the column's metadata. CloneWith makes copies through the protected
 * clone constructor, which carries over value index, position and pseudo flag. SetSourceColumn
 * later rebinds ordinal, name and table from another column node.
 */
using EvdeFen.Sql;
namespace SharePointProvider
{
    internal class ColumnExpression2 : ColumnExpression
    {

        private SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup nodeGroup;

        /// <summary>
        /// The SqlColumn itself is the expression, its value expression is the source, and no table
        /// alias is given. The pseudo flag is set only when both the metadata and its ColumnInfo
        /// exist, from whether the ISPSEUDOCOLUMN extra info equals "true" ignoring case; otherwise
        /// the flag is left untouched.
        /// </summary>
        public ColumnExpression2(EvdeFen.Sql.SqlColumn column, JoinNode owner, EvdeFen.Sql.SqlTable table) : 
        this (((EvdeFen.Sql.SqlExpression)(column)), column.GetValueExpr(), column.GetColumnName(), table, column.GetAlias(), null, owner)
        {

            EvdeFen.Sql.SqlColumnMeta meta = column.GetMetadata();

            EvdeFen.Sql.ColumnInfo info;

            bool isMissing = (meta == null);

            if ((isMissing == false))
            {
                info = meta.GetInfo();

                isMissing = (info == null);

                if ((isMissing == false))
                {

                    this.SetPseudo(StringUtil.EqualsIgnoreCase(info.GetExtraInfo("ISPSEUDOCOLUMN"), "true"));
                }
            }
        }

        /// <summary>
        /// The owner is taken by casting source to JoinNode, so source must implement both
        /// interfaces.
        /// </summary>
        protected ColumnExpression2(int ordinal, SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup group, IColumnNode source) : 
        this (source.GetExpression(), source.GetSourceExpression(), source.GetName2(), source.GetTable(), source.GetColumnAlias(), source.GetTableAlias(), ((JoinNode)(source)).GetOwner())
        {

            this.SetValueIndex(source.GetValueIndex());

            this.SetPosition(source.GetPosition());

            nodeGroup = group;

            this.ordinal = ordinal;

            this.SetPseudo(source.IsPseudoColumn());
        }

        /// <summary>
        /// This initializer runs in the constructor that chains to base, before the body of the
        /// clone constructor that chains to it through this(...). The clone constructor's
        /// assignment of ordinal is therefore kept; -1 marks a column not yet bound to an ordinal.
        /// </summary>
        private int ordinal = -1;

        protected ColumnExpression2(EvdeFen.Sql.SqlExpression expression, EvdeFen.Sql.SqlExpression sourceExpression, string name, EvdeFen.Sql.SqlTable table, string columnAlias, string tableAlias, JoinNode owner) : 
        base(expression, sourceExpression, name, table, columnAlias, tableAlias, owner)
        {
        }

        /// <summary>
        /// Aggregate columns are ignored. A column with the same ordinal as this one goes to
        /// ThrowDuplicateColumn; otherwise its ordinal, name and table are adopted. Example:
        /// ordinal -1 and a column at ordinal 3 leave this at 3, and a second column at 3 then
        /// counts as a duplicate.
        /// </summary>
        public override void SetSourceColumn(IColumnNode column)
        {

            bool skip = (column.CheckAggregate() == true);

            if ((skip == true))
            {
                return;
            }

            skip = (this.ordinal == column.GetOrdinal());

            if ((skip == true))
            {

                SqlClauseBuilder.ThrowDuplicateColumn(this.GetName2(), this.GetTable());
            }

            this.ordinal = column.GetOrdinal();

            this.SetName(column.GetName2());

            this.SetTable(column.GetTable());
        }

        protected override ColumnExpression CloneWith(int ordinal, SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup group)
        {

            ColumnExpression clone = new ColumnExpression2(ordinal, group, ((IColumnNode)(this)));

            return clone;
        }

        public override int GetOrdinal()
        {

            int result = this.ordinal;

            return result;
        }

        public override string ToString()
        {

            string text;

            text = (("<" + this.GetName2()) 
                        + (":" 
                        + (this.GetTable() + (":" + (this.GetTableAlias() + ">")))));

            return text;
        }

        public override SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup GetTypeInfo()
        {

            SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup result = this.nodeGroup;

            return result;
        }

        /// <summary>
        /// Example: name Title with alias T gives "[Title] AS [T]"; a null or empty alias gives
        /// just "[Title]".
        /// </summary>
        public override string GetSqlText()
        {

            SqlTextBuilder2 text = new SqlTextBuilder2();

            text.fV("[").fV(this.GetName2()).fV("]");

            string result;

            bool noAlias = StringUtil.IsNullOrEmpty(this.GetColumnAlias());

            if ((noAlias == false))
            {

                text.fV(" AS [").fV(this.GetColumnAlias()).fV("]");
            }

            result = text.ToString();

            return result;
        }
    }
}

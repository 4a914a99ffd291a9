using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// An item of a select list, a column operand, or a column of an INSERT or UPDATE with the
    /// value it is given (GetValueExpr). Metadata is attached once the column is resolved.
    /// </summary>
    public abstract class SqlColumn : SqlExpression
    {
        protected string columnName;
        protected string alias;
        protected SqlTable table;
        protected SqlExpression valueExpr;
        protected SqlColumnMeta metadata;

        protected SqlColumn(SqlTable table, string columnName, string alias, SqlExpression valueExpr)
        {
            this.table = table;
            this.columnName = columnName;
            this.alias = alias;
            this.valueExpr = valueExpr;
        }

        public string GetColumnName()
        {
            return columnName;
        }

        /// <summary>True when the column has this name, ignoring case (the metadata tables find a WHERE's value for a column by it).</summary>
        public bool Equals(string name)
        {
            return name != null && string.Equals(columnName, name, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>The alias, or the column name when the column has none.</summary>
        public string GetAlias()
        {
            return alias ?? columnName;
        }

        public bool HasAlias()
        {
            return alias != null;
        }

        public void SetAlias(string alias)
        {
            this.alias = alias;
        }

        public SqlTable GetTable()
        {
            return table;
        }

        public void SetTable(SqlTable table)
        {
            this.table = table;
        }

        /// <summary>The table name or alias that qualifies the column, or null.</summary>
        public string GetTableName()
        {
            return table == null ? null : table.GetAlias();
        }

        /// <summary>The expression the column stands for: a constant, an operation or a sub-query.</summary>
        public SqlExpression GetExpr()
        {
            return valueExpr;
        }

        /// <summary>The value the column is given, NULL when it has none.</summary>
        public SqlValue EvaluateValue()
        {
            return valueExpr == null ? SqlValue.NULL : valueExpr.Evaluate();
        }

        public SqlExpression GetValueExpr()
        {
            return valueExpr;
        }

        public void SetValueExpr(SqlExpression valueExpr)
        {
            this.valueExpr = valueExpr;
        }

        /// <summary>True when the column is given the NULL value.</summary>
        public bool IsValueNull()
        {
            return valueExpr == null || (valueExpr is SqlValueExpression && !((SqlValueExpression)valueExpr).IsParameter() && ((SqlValueExpression)valueExpr).GetValueType() == SqlValueType.NULL);
        }

        public bool IsValueParameter()
        {
            return SqlValueExpression.IsParameter(valueExpr);
        }

        public SqlColumnMeta GetMetadata()
        {
            return metadata;
        }

        public void SetMetadata(SqlColumnMeta metadata)
        {
            this.metadata = metadata;
        }

        public override void Accept(ISqlQueryVisitor visitor)
        {
            visitor.Visit(this);
        }

        public override object Clone()
        {
            SqlColumn copy = (SqlColumn)MemberwiseClone();
            copy.table = table == null ? null : (SqlTable)table.Clone();
            copy.valueExpr = valueExpr == null ? null : (SqlExpression)valueExpr.Clone();
            return copy;
        }
    }
}

using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A parsed statement: its target table, its columns (the select list, or the columns an
    /// INSERT or UPDATE sets with their values), its WHERE criteria and the parameters it holds.
    /// </summary>
    public abstract class SqlStatement : ISqlElement, ISqlCloneable
    {
        protected IDialect dialectProcessor;
        protected string tableName;
        protected SqlTable table;
        protected SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
        protected SqlConditionNode criteria;
        protected SqlCollection<SqlValueExpression> parameterList = new SqlCollection<SqlValueExpression>();
        protected SqlCollection<SqlTable> withClause;

        protected SqlStatement(IDialect dialectProcessor)
        {
            this.dialectProcessor = dialectProcessor;
        }

        public IDialect GetDialectProcessor()
        {
            return dialectProcessor;
        }

        public virtual SqlTable GetTable()
        {
            return table;
        }

        public virtual void SetTable(SqlTable table)
        {
            this.table = table;
            tableName = table == null ? null : table.GetName();
        }

        public virtual string GetTableName()
        {
            return tableName;
        }

        public virtual SqlCollection<SqlColumn> GetColumns()
        {
            return columns;
        }

        public virtual void SetColumns(SqlCollection<SqlColumn> columns)
        {
            this.columns = columns;
        }

        public virtual SqlConditionNode GetCriteria()
        {
            return criteria;
        }

        public virtual void SetCriteria(SqlConditionNode criteria)
        {
            this.criteria = criteria;
        }

        /// <summary>The names of the columns: the select list's, or those an INSERT or UPDATE sets.</summary>
        public SqlCollection<string> GetColumnNames()
        {
            SqlCollection<string> names = new SqlCollection<string>();
            if (columns != null)
            {
                foreach (SqlColumn column in columns)
                    names.Add(column.GetColumnName());
            }
            return names;
        }

        /// <summary>ANDs a condition to the WHERE criteria.</summary>
        public void AddCondition(SqlConditionNode condition)
        {
            if (condition == null)
                return;
            criteria = criteria == null ? condition : new SqlCondition(criteria, SqlLogicalOperator.And, condition);
        }

        public virtual bool IsJoinQuery()
        {
            return false;
        }

        /// <summary>The tables of a WITH clause, or null.</summary>
        public SqlCollection<SqlTable> GetWithClause()
        {
            return withClause;
        }

        /// <summary>The table a name or alias refers to; with no name, the statement's table.</summary>
        public virtual SqlTable GetResolvedTable(string nameOrAlias)
        {
            if (nameOrAlias == null)
                return table;
            for (SqlTable t = table; t != null; t = t.GetJoin() == null ? null : t.GetJoin().GetTable())
            {
                if (string.Equals(t.GetAlias(), nameOrAlias, StringComparison.OrdinalIgnoreCase))
                    return t;
            }
            for (SqlTable t = table; t != null; t = t.GetJoin() == null ? null : t.GetJoin().GetTable())
            {
                if (string.Equals(t.GetName(), nameOrAlias, StringComparison.OrdinalIgnoreCase))
                    return t;
            }
            return null;
        }

        /// <summary>The name of the table a name or alias refers to, or the name itself.</summary>
        public string GetResolvedTableName(string nameOrAlias)
        {
            SqlTable t = GetResolvedTable(nameOrAlias);
            return t == null || t.GetName() == null ? nameOrAlias : t.GetName();
        }

        /// <summary>
        /// The select-list column a name refers to when it is an alias there; otherwise a column
        /// of that name on the table the qualifier refers to.
        /// </summary>
        public virtual SqlColumn GetResolvedColumn(string tableName, string columnName)
        {
            if (columns != null)
            {
                foreach (SqlColumn column in columns)
                {
                    if (column.HasAlias() && string.Equals(column.GetAlias(), columnName, StringComparison.OrdinalIgnoreCase)
                        && (tableName == null || string.Equals(column.GetTableName(), tableName, StringComparison.OrdinalIgnoreCase)))
                        return column;
                }
            }
            SqlTable t = GetResolvedTable(tableName);
            return t == null && tableName != null ? new SqlGeneralColumn(new SqlTable(tableName), columnName) : new SqlGeneralColumn(t, columnName);
        }

        /// <summary>The parameters (@name, ?) in the order they appear in the statement.</summary>
        public SqlCollection<SqlValueExpression> GetParameterList()
        {
            return parameterList;
        }

        /// <summary>Visits the statement, its table, its columns and its criteria.</summary>
        public virtual void Accept(ISqlQueryVisitor visitor)
        {
            visitor.Visit(this);
            if (table != null)
                table.Accept(visitor);
            if (columns != null)
            {
                foreach (SqlColumn column in columns)
                    column.Accept(visitor);
            }
            if (criteria != null)
                criteria.Accept(visitor);
        }

        public abstract object Clone();

        /// <summary>Copies every part of obj into this statement, cloning the tree.</summary>
        protected virtual void Copy(SqlStatement obj)
        {
            dialectProcessor = obj.dialectProcessor;
            tableName = obj.tableName;
            table = obj.table == null ? null : (SqlTable)obj.table.Clone();
            columns = obj.columns == null ? null : (SqlCollection<SqlColumn>)obj.columns.Clone();
            criteria = obj.criteria == null ? null : (SqlConditionNode)obj.criteria.Clone();
            parameterList = new SqlCollection<SqlValueExpression>();
            SqlParameterCollector.Collect(this, parameterList);
        }

        /// <summary>The statement as SQL text.</summary>
        public override string ToString()
        {
            return SqlBuilder.CreateBuilder().Build(this);
        }
    }
}

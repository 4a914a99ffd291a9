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

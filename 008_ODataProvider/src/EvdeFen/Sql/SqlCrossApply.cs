using System;

namespace EvdeFen.Sql
{
    /// <summary>
    /// CROSS APPLY function(args) [WITH (column definitions)] [AS alias] after a table of the FROM
    /// clause (JSONTABLE, XMLTABLE...): the function, the columns it declares and its alias.
    /// Applies chain one after another.
    /// </summary>
    public class SqlCrossApply : ISqlCloneable
    {
        private SqlFormulaColumn _function;
        private SqlCollection<SqlColumnDefinition> _columnDefinitions;
        private string _alias;
        private SqlCrossApply _next;

        public SqlCrossApply(SqlFormulaColumn function, SqlCollection<SqlColumnDefinition> columnDefinitions, string alias, SqlCrossApply next)
        {
            _function = function;
            _columnDefinitions = columnDefinitions ?? new SqlCollection<SqlColumnDefinition>();
            _alias = alias;
            _next = next;
        }

        public SqlFormulaColumn GetFunction()
        {
            return _function;
        }

        public string GetAlias()
        {
            return _alias;
        }

        public SqlCollection<SqlColumnDefinition> GetColumnDefinitions()
        {
            return _columnDefinitions;
        }

        /// <summary>The definition of a column of that name, or null.</summary>
        public SqlColumnDefinition GetColumnDef(string columnName)
        {
            foreach (SqlColumnDefinition definition in _columnDefinitions)
            {
                if (string.Equals(definition.ColumnName, columnName, StringComparison.OrdinalIgnoreCase))
                    return definition;
            }
            return null;
        }

        /// <summary>
        /// True when the column is one this apply declares: its qualifier names the apply's alias,
        /// or, unless qualified is asked for, it has none.
        /// </summary>
        public bool DeclaresColumn(SqlColumn column, bool qualified)
        {
            string table = column.GetTableName();
            bool named = table == null ? !qualified : string.Equals(table, _alias, StringComparison.OrdinalIgnoreCase);
            return named && GetColumnDef(column.GetColumnName()) != null;
        }

        public SqlCrossApply GetCrossApply()
        {
            return _next;
        }

        internal void SetCrossApply(SqlCrossApply next)
        {
            _next = next;
        }

        public object Clone()
        {
            return new SqlCrossApply((SqlFormulaColumn)_function.Clone(), (SqlCollection<SqlColumnDefinition>)_columnDefinitions.Clone(), _alias,
                _next == null ? null : (SqlCrossApply)_next.Clone());
        }
    }
}

/*
 * Holds the column definitions of a CREATE TABLE and its IF NOT EXISTS flag, on top of the base
 * statement.
 */
namespace EvdeFen.Sql
{
    /// <summary>CREATE TABLE [IF NOT EXISTS] table (column definitions).</summary>
    public class SqlCreateTableStatement : SqlStatement
    {
        private SqlCollection<SqlColumnDefinition> _columnDefinitions = new SqlCollection<SqlColumnDefinition>();
        private bool _hasIfNotExists;

        public SqlCreateTableStatement() : base(null)
        {
        }

        public SqlCreateTableStatement(IDialect dialectProcessor) : base(dialectProcessor)
        {
        }

        public SqlCollection<SqlColumnDefinition> GetColumnDefinitions()
        {
            // Returns the live collection, so callers may add definitions in place.
            return _columnDefinitions;
        }

        public void SetColumnDefinition(SqlCollection<SqlColumnDefinition> columnDefinitions)
        {
            // Replaces the collection outright; the one passed in is kept, not copied.
            _columnDefinitions = columnDefinitions;
        }

        public bool GetCreateIfNotExists()
        {
            return _hasIfNotExists;
        }

        /// <summary>
        /// Reads the same field as GetCreateIfNotExists.
        /// </summary>
        public bool HasIfNotExists()
        {
            return _hasIfNotExists;
        }

        public void SetIfNotExists(bool hasIfNotExists)
        {
            _hasIfNotExists = hasIfNotExists;
        }

        public override object Clone()
        {
            SqlCreateTableStatement copy = new SqlCreateTableStatement(dialectProcessor);
            copy.Copy(this);
            // Each definition is cloned member by member, so editing the copy's columns leaves
            // this statement's unchanged.
            copy._columnDefinitions = (SqlCollection<SqlColumnDefinition>)_columnDefinitions.Clone();
            copy._hasIfNotExists = _hasIfNotExists;
            return copy;
        }
    }
}

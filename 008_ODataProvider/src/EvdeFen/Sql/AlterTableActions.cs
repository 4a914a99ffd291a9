/*
 * Builds ALTER TABLE statements from action objects. Each AlterTableAction subclass holds the
 * parts of one kind of change, and its ApplyTo writes them into a SqlAlterTableStatement with one
 * SetAction call. SetAlterTableAction and the two-argument constructor hand an action to ApplyTo.
 * SetAction replaces the option, column definitions, keyword flags and rename columns together, so
 * the last action applied decides them all. GetAlterTableAction reads back only the option and
 * column definitions, wrapped in a ParsedAlterAction; the flags and rename columns stay readable
 * through the statement's own getters.
 */
namespace EvdeFen.Sql
{
    /// <summary>What an ALTER TABLE built in code does: add, alter, drop or rename columns.</summary>
    public abstract class AlterTableAction
    {
        /// <summary>
        /// Called by SqlAlterTableStatement.SetAlterTableAction; each override makes exactly one
        /// SetAction call, and the table rename adds a SetRenameTable call after it.
        /// </summary>
        internal abstract void ApplyTo(SqlAlterTableStatement statement);

        public abstract SqlAlterOptions GetAlterOption();

        /// <summary>
        /// The two rename actions return a new empty collection here, since they carry a column
        /// pair or a table rather than definitions.
        /// </summary>
        public abstract SqlCollection<SqlColumnDefinition> GetColumnDefinitions();
    }

    /// <summary>The action of a parsed ALTER TABLE, read back from the statement.</summary>
    internal sealed class ParsedAlterAction : AlterTableAction
    {
        private readonly SqlAlterOptions _option;
        private readonly SqlCollection<SqlColumnDefinition> _columns;

        public ParsedAlterAction(SqlAlterOptions option, SqlCollection<SqlColumnDefinition> columns)
        {
            _option = option;
            _columns = columns;
        }

        internal override void ApplyTo(SqlAlterTableStatement statement)
        {
            // Only the option and definitions survive the read-back. Reapplying this action
            // therefore writes the COLUMN keyword as present, no IF [NOT] EXISTS and no rename
            // columns, whatever the statement held before.
            statement.SetAction(_option, _columns, true, false, false, null, null);
        }

        public override SqlAlterOptions GetAlterOption()
        {
            return _option;
        }

        public override SqlCollection<SqlColumnDefinition> GetColumnDefinitions()
        {
            return _columns;
        }
    }

    /// <summary>ADD [COLUMN] [IF NOT EXISTS] definitions.</summary>
    public class AddColumnAction : AlterTableAction
    {
        public override SqlAlterOptions GetAlterOption()
        {
            return SqlAlterOptions.ADD_COLUMN;
        }

        public override SqlCollection<SqlColumnDefinition> GetColumnDefinitions()
        {
            return _columns;
        }

        private readonly SqlCollection<SqlColumnDefinition> _columns;
        /// <summary>
        /// False only when ADD was written without the COLUMN keyword; every other action passes
        /// true for this slot.
        /// </summary>
        private readonly bool _hasColumnKeyword;
        private readonly bool _ifNotExists;

        public AddColumnAction(SqlCollection<SqlColumnDefinition> columns, bool hasColumnKeyword, bool ifNotExists)
        {
            _columns = columns;
            _hasColumnKeyword = hasColumnKeyword;
            _ifNotExists = ifNotExists;
        }

        internal override void ApplyTo(SqlAlterTableStatement statement)
        {
            // The two existence flags sit side by side in SetAction: ADD fills the IF NOT EXISTS
            // slot and leaves IF EXISTS false, while DROP does the reverse.
            statement.SetAction(SqlAlterOptions.ADD_COLUMN, _columns, _hasColumnKeyword, _ifNotExists, false, null, null);
        }
    }

    /// <summary>ALTER COLUMN definition.</summary>
    public class AlterColumnAction : AlterTableAction
    {
        public override SqlAlterOptions GetAlterOption()
        {
            return SqlAlterOptions.ALTER_COLUMN;
        }

        public override SqlCollection<SqlColumnDefinition> GetColumnDefinitions()
        {
            return _columns;
        }

        private readonly SqlCollection<SqlColumnDefinition> _columns;

        public AlterColumnAction(SqlCollection<SqlColumnDefinition> columns)
        {
            _columns = columns;
        }

        internal override void ApplyTo(SqlAlterTableStatement statement)
        {
            statement.SetAction(SqlAlterOptions.ALTER_COLUMN, _columns, true, false, false, null, null);
        }
    }

    /// <summary>DROP COLUMN [IF EXISTS] names.</summary>
    public class DropColumnAction : AlterTableAction
    {
        public override SqlAlterOptions GetAlterOption()
        {
            return SqlAlterOptions.DROP_COLUMN;
        }

        public override SqlCollection<SqlColumnDefinition> GetColumnDefinitions()
        {
            return _columns;
        }

        private readonly SqlCollection<SqlColumnDefinition> _columns;
        private readonly bool _ifExists;

        public DropColumnAction(SqlCollection<SqlColumnDefinition> columns, bool ifExists)
        {
            _columns = columns;
            _ifExists = ifExists;
        }

        internal override void ApplyTo(SqlAlterTableStatement statement)
        {
            // _ifExists goes in the sixth slot, after the IF NOT EXISTS flag, which a drop leaves
            // false.
            statement.SetAction(SqlAlterOptions.DROP_COLUMN, _columns, true, false, _ifExists, null, null);
        }
    }

    /// <summary>RENAME COLUMN old TO new.</summary>
    public class ReNameColumnAction : AlterTableAction
    {
        public override SqlAlterOptions GetAlterOption()
        {
            return SqlAlterOptions.RENAME_COLUMN;
        }

        public override SqlCollection<SqlColumnDefinition> GetColumnDefinitions()
        {
            // A new empty collection is returned on each call, so anything a caller adds to it is
            // not kept.
            return new SqlCollection<SqlColumnDefinition>();
        }

        private readonly SqlColumn _oldColumn;
        private readonly SqlColumn _newColumn;

        public ReNameColumnAction(SqlColumn oldColumn, SqlColumn newColumn)
        {
            _oldColumn = oldColumn;
            _newColumn = newColumn;
        }

        internal override void ApplyTo(SqlAlterTableStatement statement)
        {
            // The old and new column travel in the last two slots, and no other action fills them.
            // Applying another action afterwards therefore sets them back to null.
            statement.SetAction(SqlAlterOptions.RENAME_COLUMN, new SqlCollection<SqlColumnDefinition>(), true, false, false, _oldColumn, _newColumn);
        }
    }

    /// <summary>RENAME TO new table name.</summary>
    public class ReNameTableAction : AlterTableAction
    {
        public override SqlAlterOptions GetAlterOption()
        {
            return SqlAlterOptions.RENAME_TABLE;
        }

        public override SqlCollection<SqlColumnDefinition> GetColumnDefinitions()
        {
            return new SqlCollection<SqlColumnDefinition>();
        }

        private readonly SqlTable _newTable;

        public ReNameTableAction(SqlTable newTable)
        {
            _newTable = newTable;
        }

        public SqlTable GetNewTable()
        {
            return _newTable;
        }

        internal override void ApplyTo(SqlAlterTableStatement statement)
        {
            // SetAction does not touch the renamed table, so the new table name needs this second
            // call. The two calls write different fields, so their order does not matter.
            statement.SetAction(SqlAlterOptions.RENAME_TABLE, new SqlCollection<SqlColumnDefinition>(), true, false, false, null, null);
            statement.SetRenameTable(_newTable);
        }
    }

    /// <summary>The ALTER TABLE statement as code builds it, from an action.</summary>
    public partial class SqlAlterTableStatement
    {
        /// <summary>
        /// Set only by SetAction and SetRenameTable. SetAction leaves _renameTable as it is, so
        /// running it for a later action does not clear a table rename.
        /// </summary>
        private SqlColumn _renameFrom;
        private SqlColumn _renameTo;
        private SqlTable _renameTable;

        /// <summary>The new name of the table a RENAME TO renames.</summary>
        public SqlTable GetRenameTable()
        {
            return _renameTable;
        }

        internal void SetRenameTable(SqlTable table)
        {
            _renameTable = table;
        }

        public SqlAlterTableStatement() : base(null)
        {
        }

        public SqlAlterTableStatement(bool hasIfExists, AlterTableAction action) : base(null)
        {
            // The table-level IF EXISTS is kept apart from the column-level flags that SetAction
            // writes.
            _hasIfExists = hasIfExists;
            SetAlterTableAction(action);
        }

        public void SetAlterTableAction(AlterTableAction action)
        {
            // A null action throws a NullReferenceException here, because ApplyTo is called on it
            // directly.
            action.ApplyTo(this);
        }

        /// <summary>What the statement does, as an action.</summary>
        public AlterTableAction GetAlterTableAction()
        {
            // Each call returns a new wrapper holding the current option and the same definitions
            // collection, not a copy of it.
            return new ParsedAlterAction(_alterOption, _columnDefinitions);
        }

        /// <summary>The column a RENAME COLUMN renames, and its new name.</summary>
        public SqlColumn GetRenameFrom()
        {
            return _renameFrom;
        }

        public SqlColumn GetRenameTo()
        {
            return _renameTo;
        }

        internal void SetAction(SqlAlterOptions option, SqlCollection<SqlColumnDefinition> columns, bool hasColumnKeyword, bool ifNotExists, bool ifExists, SqlColumn renameFrom, SqlColumn renameTo)
        {
            // Every one of these fields is overwritten, so only the renamed table remains from an
            // earlier action.
            _alterOption = option;
            _columnDefinitions = columns;
            _hasColumnKeyword = hasColumnKeyword;
            _hasIfNotExistsForColumn = ifNotExists;
            _hasIfExistsForColumn = ifExists;
            _renameFrom = renameFrom;
            _renameTo = renameTo;
        }
    }
}

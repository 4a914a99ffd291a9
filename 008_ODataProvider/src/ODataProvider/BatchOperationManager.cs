/*
 * Collects insert, update, delete and upsert statements with their parameter sets and runs them
 * one after another, recording per position the rows affected and any CompileException. When
 * options have been set through SetBatchSize, AddBatch first passes the values of a matching
 * insert or update through AdjustValue, which can swap null and empty string or drop the column,
 * and a changed statement is rebuilt from a clone. The statements and parameterSets lists stay
 * index-aligned, and ExecuteBatch fills affectedRows and errors at those same indexes for
 * GetBatchAffectedRows and GetBatchError to read later. Options only affect statements added after
 * they are set.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;
    using System;

    internal class BatchOperationManager : IBatchOperationMgr, IBatchSizeOptions
    {
        /// <summary>
        /// Option bits for UPDATE values, read by AdjustValue; 0 turns adjustment off for updates.
        /// </summary>
        private int updateOptions = 0;
        /// <summary>
        /// Sentinel that AdjustValue returns to ask for column removal; it is compared by
        /// reference, so no real column value can equal it.
        /// </summary>
        private static object RemoveMarker = new object();
        private SharePointConnection2 connection;
        private ValueList<SqlParser> statements;
        private ValueList<QueryParameterCollection> parameterSets;
        /// <summary>
        /// Filled by ExecuteBatch with one slot per queued statement; null until the first run.
        /// </summary>
        private int[] affectedRows;
        private CompileException[] errors;
        /// <summary>
        /// Set only by the constructor from configuration; while false, the removal bits 4 and 8
        /// are ignored.
        /// </summary>
        private bool handleNullValues = false;
        private int insertOptions = 0;

        public BatchOperationManager(SharePointConnection2 a)
        {
            this.connection = a;
            this.insertOptions = 0;
            this.updateOptions = 0;
            this.statements = new ValueList<SqlParser>();
            this.parameterSets = new ValueList<QueryParameterCollection>();
            this.handleNullValues = false;
            // Entries are compared case-insensitively, and a NULL_VALUE entry anywhere in the list
            // turns removal on; a missing setting leaves it off.
            string[] a2 = ConfigAccess.v.GetConfigAsStringArray(DbOptions.UseNewBatch, null);
            if (a2 != null)
            {
                foreach (string str in a2)
                {
                    if (TextHelper.EqualsIgnoreCase(str, "NULL_VALUE"))
                    {
                        this.handleNullValues = true;
                    }
                }
            }
        }

        public void AddBatch(SqlParser a)
        {
            this.AddBatch(a, null);
        }

        /// <summary>
        /// Queues a statement with its parameters, rewriting values first only for an update when
        /// updateOptions is set or an insert when insertOptions is set, with the update check made
        /// first. Delete and upsert statements are queued as given.
        /// </summary>
        public void AddBatch(SqlParser a, QueryParameterCollection b)
        {
            SqlCollection<SqlColumn> columns;
            SqlColumn column;
            QueryParameter parameter;
            SqlValue value2;
            SqlStatement update = null;
            if ((this.updateOptions > 0) && (a.GetUpdate() != null))
            {
                update = a.GetUpdate();
            }
            else if ((this.insertOptions > 0) && (a.GetInsert() != null))
            {
                update = a.GetInsert();
            }
            if (update != null)
            {
                SqlStatement statement2 = null;
                int removedCount = 0;
                columns = update.GetColumns();
                // num indexes the original column list, not the clone, which can shrink as columns
                // are removed.
                for (int num = 0; num < columns.Size(); num++)
                {
                    object originalValue;
                    SqlValue replacement;
                    column = columns.Get(num);
                    if (column.IsValueParameter())
                    {
                        // A parameter that cannot be resolved from b leaves its column untouched.
                        parameter = ColumnProvider.i(b, (SqlValueExpression) column.GetValueExpr());
                        if (parameter == null)
                        {
                            continue;
                        }
                        originalValue = parameter.GetOriginalValue();
                    }
                    else
                    {
                        parameter = null;
                        // A column-reference value has no constant to adjust and is skipped; any
                        // other expression is evaluated, and a NULL-typed result counts as a null
                        // value.
                        if (!(column.GetValueExpr() is SqlGeneralColumn))
                        {
                            value2 = column.GetValueExpr().Evaluate();
                            if (value2 == null)
                            {
                                continue;
                            }
                            if (SqlValueType.NULL == value2.GetValueType())
                            {
                                originalValue = null;
                            }
                            else
                            {
                                originalValue = value2.GetOriginalValue();
                            }
                        }
                        else
                        {
                            continue;
                        }
                    }
                    // The options of the chosen statement kind decide how values are adjusted.
                    object obj2 = this.AdjustValue(originalValue, (update == a.GetUpdate()) ? this.updateOptions : this.insertOptions);
                    // Reference comparison: AdjustValue hands back the same object when no bit
                    // applies, so only a real change leads to a clone.
                    if (obj2 != originalValue)
                    {
                        if (statement2 == null)
                        {
                            // Cloned once per statement, on the first change, so removals and
                            // replacements land in copied column and parameter lists.
                            statement2 = CloneStatement(update);
                        }
                        if (obj2 == RemoveMarker)
                        {
                            // The placeholder and the column are dropped together so the clone's
                            // parameter and column lists stay matched. Example: with insertOptions
                            // 4 and handleNullValues on, a column bound to null disappears from
                            // the INSERT.
                            statement2.GetParameterList().Remove((SqlValueExpression) column.GetValueExpr());
                            statement2.GetColumns().Remove(column);
                            removedCount++;
                        }
                        else if (column.IsValueParameter())
                        {
                            // For a bound parameter the new value goes into the parameter itself
                            // and the statement keeps its placeholder.
                            parameter.SetValue(obj2);
                        }
                        else
                        {
                            if (obj2 == null)
                            {
                                replacement = SqlValue.GetNullValueInstance();
                            }
                            else if ("".Equals(obj2))
                            {
                                replacement = SqlValue.GetEmptyStringInstance();
                            }
                            else
                            {
                                continue;
                            }
                            // The index in the clone is shifted by the columns already removed
                            // from it before this point.
                            statement2.GetColumns().Set(num - removedCount, new SqlGeneralColumn(column.GetColumnName(), column.GetAlias(), new SqlValueExpression(replacement)));
                        }
                    }
                }
                if (statement2 != null)
                {
                    // The original SQL text and statement type are kept while the parsed statement
                    // is replaced by the edited clone.
                    a = new SqlParser(a.GetOriginal(), statement2, a.GetStatementType());
                }
            }
            // Added as a pair so a parser and its parameter set always share an index.
            this.statements.Add(a);
            this.parameterSets.Add(b);
        }

        /// <summary>
        /// Empties the queue only; results of the last ExecuteBatch stay readable through
        /// GetBatchAffectedRows and GetBatchError.
        /// </summary>
        public void ClearBatch()
        {
            this.statements.Clear();
            this.parameterSets.Clear();
        }

        /// <summary>
        /// Runs queued statements in order, creating at most one executor per statement kind on
        /// first use and reusing it for later statements of that kind. A CompileException marks
        /// only its own slot with 0 rows and the error, and the loop continues; any other exception
        /// leaves the loop. A statement of none of the four kinds keeps 0 rows and no error.
        /// </summary>
        public int[] ExecuteBatch()
        {
            EventQueue entry;
            int count = this.statements.G();
            this.affectedRows = new int[count];
            this.errors = new CompileException[count];
            StatementExecutor insertCommand = null;
            StatementExecutor updateCommand = null;
            StatementExecutor deleteCommand = null;
            StatementExecutor upsertCommand = null;
            int index = 0;
            while (index < count)
            {
                SqlParser parser = this.statements.Cy(index);
                QueryParameterCollection parameters = this.parameterSets.Cy(index);
                StatementExecutor command = null;
                if (parser.GetInsert() != null)
                {
                    if (insertCommand == null)
                    {
                        insertCommand = new InsertCommand();
                        insertCommand.G(1);
                        insertCommand.m(this.connection);
                    }
                    command = insertCommand;
                }
                else if (parser.GetUpdate() != null)
                {
                    if (updateCommand == null)
                    {
                        updateCommand = new DataCommand();
                        updateCommand.m(this.connection);
                    }
                    command = updateCommand;
                }
                else if (parser.GetDelete() != null)
                {
                    if (deleteCommand == null)
                    {
                        deleteCommand = new DeleteCommand2();
                        deleteCommand.m(this.connection);
                    }
                    command = deleteCommand;
                }
                else if (parser.GetUpsert() != null)
                {
                    if (upsertCommand == null)
                    {
                        upsertCommand = new UpsertCommand();
                        upsertCommand.m(this.connection);
                    }
                    command = upsertCommand;
                }
                IResultSet result = null;
                if (command != null)
                {
                    // The setup calls are repeated before every statement because one executor is
                    // shared by all statements of its kind.
                    command.G(1);
                    command.EE(parser);
                    command.Ef();
                    try
                    {
                        result = command.Eg(parameters);
                        this.affectedRows[index] = result.GetRowsAffected();
                    }
                    catch (CompileException x)
                    {
                        this.affectedRows[index] = 0;
                        this.errors[index] = x;
                    }
                    finally
                    {
                        // The result is closed even when execution failed, and errors from closing
                        // are ignored so they cannot replace the recorded outcome.
                        if (result != null)
                        {
                            try
                            {
                                result.Close();
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }
                }
                index++;
            }
            ConnectionInfo info = this.connection.GetConnectionHelper();
            if (info.F(ConnectionInfo.E))
            {
                info.h(ConnectionInfo.E);
            }
            else
            {
                info.l();
            }
            // One entry per statement: "true" when it changed at least one row, otherwise "false",
            // followed by the error's a() value and message when a CompileException was caught.
            // Example: a statement that succeeded but touched 0 rows yields just "false".
            for (index = 0; index < this.affectedRows.Length; index++)
            {
                entry = new EventQueue();
                if (this.affectedRows[index] > 0)
                {
                    entry.Add("true");
                }
                else
                {
                    entry.Add("false");
                    if (this.errors[index] != null)
                    {
                        entry.Add(this.errors[index].a());
                        entry.Add(StringHelper.GetMessage(this.errors[index]));
                    }
                }
                info.F(ConnectionInfo.E, entry);
            }
            // The caller gets the internal array itself, so changes made to it show up in
            // GetBatchAffectedRows.
            return this.affectedRows;
        }

        /// <summary>
        /// Returns 0 before any run or for an index past the last executed statement.
        /// </summary>
        public int GetBatchAffectedRows(int a)
        {
            if ((this.affectedRows != null) && (a < this.affectedRows.Length))
            {
                return this.affectedRows[a];
            }
            return 0;
        }

        /// <summary>
        /// Null before any run, for an index past the end, or when that statement raised no
        /// CompileException.
        /// </summary>
        public Exception GetBatchError(int a)
        {
            if ((this.errors != null) && (a < this.errors.Length))
            {
                return this.errors[a];
            }
            return null;
        }

        /// <summary>
        /// Counts queued statements, which can differ from the result arrays after ClearBatch or
        /// later AddBatch calls.
        /// </summary>
        public int GetBatchCount()
        {
            if (this.statements != null)
            {
                return this.statements.G();
            }
            return 0;
        }

        /// <summary>
        /// Copies an insert or update into a new statement whose column and parameter collections
        /// are new but hold the same items, so AddBatch can remove and replace entries without
        /// touching the source lists. Table and criteria are shared rather than copied. Any other
        /// statement is returned as is.
        /// </summary>
        private static SqlStatement CloneStatement(SqlStatement a)
        {
            SqlStatement update;
            int num;
            if (a is SqlInsertStatement)
            {
                update = new SqlInsertStatement(a.GetDialectProcessor());
            }
            else if (a is SqlUpdateStatement)
            {
                update = new SqlUpdateStatement(a.GetDialectProcessor());
            }
            else
            {
                return a;
            }
            num = a.GetColumns().Size();
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
            int num2 = 0;
            while (num2 < num)
            {
                columns.Add(a.GetColumns().Get(num2));
                num2++;
            }
            SqlCollection<SqlValueExpression> parameterList = update.GetParameterList();
            num = a.GetParameterList().Size();
            num2 = 0;
            while (num2 < num)
            {
                parameterList.Add(a.GetParameterList().Get(num2));
                num2++;
            }
            update.SetColumns(columns);
            update.SetTable(a.GetTable());
            update.SetCriteria(a.GetCriteria());
            return update;
        }

        /// <summary>
        /// Gives the value to use under option bits b: with handleNullValues on, bit 4 removes a
        /// null and bit 8 removes an empty string; otherwise bit 1 turns null into "" and bit 2
        /// turns "" into null. Removal is checked first, so b = 5 removes a null column when
        /// handleNullValues is on and turns it into "" when it is off. Other values, and any b of 0
        /// or below, pass through unchanged.
        /// </summary>
        private object AdjustValue(object a, int b)
        {
            if (b > 0)
            {
                if (a == null)
                {
                    if (this.handleNullValues)
                    {
                        if ((b & 4) > 0)
                        {
                            return RemoveMarker;
                        }
                    }
                    if ((b & 1) > 0)
                    {
                        a = "";
                    }
                }
                else if ("".Equals(a))
                {
                    if (this.handleNullValues)
                    {
                        if ((b & 8) > 0)
                        {
                            return RemoveMarker;
                        }
                    }
                    if ((b & 2) > 0)
                    {
                        a = null;
                    }
                }
            }
            return a;
        }

        /// <summary>
        /// Kind 1 sets the insert options and kind 2 the update options; any other kind is ignored.
        /// b is the bit set that AdjustValue reads.
        /// </summary>
        public void SetBatchSize(int a, int b)
        {
            if (1 == a)
            {
                this.insertOptions = b;
            }
            else if (2 == a)
            {
                this.updateOptions = b;
            }
        }
    }
}

/*
 * Wraps an inner result set and exposes its rows in the column order of the columns returned by
 * S.GetColumns(). At construction it builds one ColumnMapping per statement column, which holds
 * the inner ordinal or -1, and it takes a snapshot of each column's SqlColumnMeta. Cursor moves go
 * to the inner set, and CurrentRow is kept in step with them. Reads through ReadValue use the
 * mapped ordinal when there is one; otherwise they evaluate the column's formula or constant.
 * Paging calls are forwarded only when the inner set implements IPageResult.
 */
using EvdeFen.Sql;
using System;


namespace ODataProvider
{
    //
    // Summary:
    //     A class that represents a wrapper result set.
    internal class PagedResultSetWrapper : BaseResultSet, IPageResult
    {
        //
        // Summary:
        //     The inner result set.
        protected internal IResultSet InnerResultSet;
        //
        // Summary:
        //     The indices of the columns.
        protected internal PagedResultSetWrapper.ColumnMapping[] ColumnMappings;

        //
        // Summary:
        //     A flag indicating whether the select columns have aliases
        private bool hasAliases;

        /// <summary>
        /// Metadata for each statement column, indexed like ColumnMappings and filled once in the
        /// constructor. Later SetMetadata calls on the columns do not change the objects held here.
        /// </summary>
        private SqlColumnMeta[] columnMetas;

        //
        // Summary:
        //     Constructs a wrapper result set.
        //
        // Parameters:
        //   resultSet:
        //     The inner result set
        //
        //   statement:
        //     The query statement
        //
        //   provider:
        //     The provider
        public PagedResultSetWrapper(IResultSet resultSet, SqlStatement statement, ConnectionBase provider)
            : this(resultSet, statement, provider, false)
        {
        }

        //
        // Summary:
        //     The row index
        protected internal int CurrentRow = -1;

        //
        // Summary:
        //     Constructs a wrapper result set.
        //
        // Parameters:
        //   resultSet:
        //     The inner result set
        //
        //   statement:
        //     The query statement
        //
        //   provider:
        //     The provider
        //
        //   hasAliases:
        //     A flag indicating whether the select columns have aliases
        public PagedResultSetWrapper(IResultSet resultSet, SqlStatement statement, ConnectionBase provider, bool hasAliases)
            : base(statement, provider, null)
        {
            // The order matters: BuildColumnMappings reads both hasAliases and InnerResultSet, so
            // both must be assigned before it runs. Because the method is virtual, a derived
            // override also runs here, before the derived constructor body.
            this.hasAliases = hasAliases;
            InnerResultSet = resultSet;
            BuildColumnMappings();
            columnMetas = GetColumnMetas();
        }

        //
        // Summary:
        //     Sets a watcher that implements INextPageWatcher to this result set.
        //
        // Parameters:
        //   watcher:
        //     The watcher to be added
        public override void AddNextPageWatcher(INextPageWatcher watcher)
        {
            // The watcher is registered directly on the inner result set; this wrapper keeps no
            // watcher state of its own.
            InnerResultSet.AddNextPageWatcher(watcher);
        }

        //
        // Summary:
        //     Gets the value of the column identified by the index.
        //
        // Parameters:
        //   index:
        //     The column index
        //
        // Returns:
        //     The value of the column.
        public override object GetValue(int index)
        {
            // -99 is the sentinel for "no requested type": ReadValue then uses the data type from
            // the column's metadata where there is one.
            object value = ReadValue(index, -99);
            return value;
        }

        //
        // Summary:
        //     Gets the value of the column identified by the index.
        //
        // Parameters:
        //   index:
        //     The column index
        //
        //   dataType:
        //     The expected column data type
        //
        // Returns:
        //     The value of the column.
        public override object GetTypedValue(int index, int dataType)
        {
            // Any dataType other than -99 is passed through to the inner read, or used as the
            // conversion target for locally evaluated formulas and constants.
            object value = ReadValue(index, dataType);
            return value;
        }

        //
        // Summary:
        //     Advances the cursor to the previous row.
        //
        // Returns:
        //     If the new row is valid, false otherwise.
        public override bool Previous()
        {
            bool moved;
            try
            {
                // CurrentRow changes only when the inner move succeeds, so a failed move leaves
                // the counter where it was. Stepping back from row 0 returns it to -1, and reads
                // then throw again.
                moved = InnerResultSet.Previous();
                bool notMoved = !moved;
                if (!notMoved)
                {
                    CurrentRow--;
                }

                return moved;
            }
            catch (Exception ex)
            {
                // Any inner failure is rethrown as a CompileException tagged "WrapperResultSet",
                // with the original exception kept as the inner exception.
                throw new CompileException("WrapperResultSet", ErrorFormatter.GetMessage(ex), ex);
            }
        }

        //
        // Summary:
        //     Advances the cursor to the next row.
        //
        // Returns:
        //     If the new row is valid, false otherwise.
        public override bool Next()
        {
            bool moved;
            try
            {
                // The first successful Next takes CurrentRow from -1 to 0; that is the point at
                // which ReadValue stops refusing reads.
                moved = InnerResultSet.Next();
                bool notMoved = !moved;
                if (!notMoved)
                {
                    CurrentRow++;
                }

                return moved;
            }
            catch (Exception ex)
            {
                throw new CompileException("WrapperResultSet", ErrorFormatter.GetMessage(ex), ex);
            }
        }

        //
        // Summary:
        //     Moves the cursor to the given row numberin this ResultSet object.
        //
        // Parameters:
        //   index:
        //     The index
        //
        // Returns:
        //     If the cursor is moved to a valid index, false otherwise
        public override bool Absolute(int index)
        {
            bool moved;
            try
            {
                moved = InnerResultSet.Absolute(index);
                bool notMoved = !moved;
                if (!notMoved)
                {
                    // The requested index is copied as it is, so CurrentRow follows whatever row
                    // numbering the inner result set accepts for Absolute.
                    CurrentRow = index;
                }

                return moved;
            }
            catch (Exception ex)
            {
                throw new CompileException("WrapperResultSet", ErrorFormatter.GetMessage(ex), ex);
            }
        }

        //
        // Summary:
        //     Closes the resultset.
        public override void Close()
        {
            try
            {
                // Close acts only on the inner result set; the mappings and metadata snapshots
                // stay in place.
                InnerResultSet.Close();
            }
            catch (Exception ex)
            {
                throw new CompileException("WrapperResultSet", ErrorFormatter.GetMessage(ex), ex);
            }
        }

        //
        // Summary:
        //     Gets the current index.
        //
        // Returns:
        //     The index.
        public override int GetCurrentRow()
        {
            // Returns -1 until a successful Next or Absolute call; after that it is the wrapper's
            // count of successful moves, not a value read back from the inner set.
            int row = CurrentRow;
            return row;
        }

        //
        // Summary:
        //     Gets the number of rows affected in an update, insert or delete operation. In
        //     case the resulting set is the outcome of a select query, the method should return
        //     -1.
        //
        // Returns:
        //     The number of rows affected.
        public override int GetRowsAffected()
        {
            int rows;
            // With no inner result set the select-query value -1 is returned rather than throwing.
            bool noInner = InnerResultSet == null;
            if (!noInner)
            {
                rows = InnerResultSet.GetRowsAffected();
            }
            else
            {
                rows = -1;
            }

            return rows;
        }

        //
        // Summary:
        //     Move the cursor to the relative position in the current cache page
        //
        // Returns:
        //     Move success or fail
        //
        // Parameters:
        //   index:
        //     The index
        public bool SetIndexWithinPage(int index)
        {
            bool moved;
            // Every paging method follows the same pattern: forward to the inner set when it
            // implements IPageResult, otherwise throw "not supported" with the method's
            // lower-camel name filled into the message.
            bool notPaged = !(InnerResultSet is IPageResult);
            if (!notPaged)
            {
                moved = ((IPageResult)InnerResultSet).SetIndexWithinPage(index);
            }
            else
            {
                var text = "WrapperResultSet";
                var message = "The method '{0}' is not supported yet.";
                var array = new object[1];
                array[0] = "setIndexWithinPage";
                throw new CompileException(text, ErrorFactory2.Format(message, array));
            }

            return moved;
        }

        //
        // Summary:
        //     Set the cache size
        //
        // Parameters:
        //   size:
        //     cache the rows size.
        public void SetCacheSize(int size)
        {
            bool notPaged = !(InnerResultSet is IPageResult);
            if (!notPaged)
            {
                ((IPageResult)InnerResultSet).SetCacheSize(size);
                return;
            }

            var text = "WrapperResultSet";
            var message = "The method '{0}' is not supported yet.";
            var array = new object[1];
            array[0] = "setCacheSize";
            throw new CompileException(text, ErrorFactory2.Format(message, array));
        }

        //
        // Summary:
        //     Get the rows in current cache page.
        //
        // Returns:
        //     The rows in current cache page
        public int GetRowsInPage()
        {
            int rows;
            bool notPaged = !(InnerResultSet is IPageResult);
            if (!notPaged)
            {
                rows = ((IPageResult)InnerResultSet).GetRowsInPage();
            }
            else
            {
                var text = "WrapperResultSet";
                var message = "The method '{0}' is not supported yet.";
                var array = new object[1];
                array[0] = "getRowsInPage";
                throw new CompileException(text, ErrorFactory2.Format(message, array));
            }

            return rows;
        }

        //
        // Summary:
        //     Get the cache size
        //
        // Returns:
        //     The cache size
        public int GetCacheSize()
        {
            int size;
            bool notPaged = !(InnerResultSet is IPageResult);
            if (!notPaged)
            {
                size = ((IPageResult)InnerResultSet).GetCacheSize();
            }
            else
            {
                var text = "WrapperResultSet";
                var message = "The method '{0}' is not supported yet.";
                var array = new object[1];
                array[0] = "getCacheSize";
                throw new CompileException(text, ErrorFactory2.Format(message, array));
            }

            return size;
        }

        //
        // Summary:
        //     Move cursor to the current cache page first row.
        //
        // Returns:
        //     Move success or fail
        public bool MoveToFirstPage()
        {
            bool moved;
            bool notPaged = !(InnerResultSet is IPageResult);
            if (!notPaged)
            {
                moved = ((IPageResult)InnerResultSet).MoveToFirstPage();
            }
            else
            {
                var text = "WrapperResultSet";
                var message = "The method '{0}' is not supported yet.";
                var array = new object[1];
                array[0] = "moveToFirstPage";
                throw new CompileException(text, ErrorFactory2.Format(message, array));
            }

            return moved;
        }

        //
        // Summary:
        //     Get next page rows and cache to memory.
        //
        // Returns:
        //     get page success or fail
        public bool NextPage()
        {
            bool fetched;
            bool notPaged = !(InnerResultSet is IPageResult);
            if (!notPaged)
            {
                fetched = ((IPageResult)InnerResultSet).NextPage();
            }
            else
            {
                var text = "WrapperResultSet";
                var message = "The method '{0}' is not supported yet.";
                var array = new object[1];
                array[0] = "nextPage";
                throw new CompileException(text, ErrorFactory2.Format(message, array));
            }

            return fetched;
        }

        //
        // Summary:
        //     Determines if the paging is available.
        //
        // Returns:
        //     If the paging is available, then true, otherwise false.
        public bool IsPagingSupport()
        {
            // Unlike the other paging members, this one never throws: a non-paged inner set simply
            // gives false, so callers can test it before calling the others.
            bool supported = InnerResultSet is IPageResult && ((IPageResult)InnerResultSet).IsPagingSupport();
            return supported;
        }

        /// <summary>
        /// Shared by GetValue and GetTypedValue. It reads the mapped inner column when one exists;
        /// otherwise it evaluates the column's formula or constant locally. A column with neither
        /// returns null.
        /// </summary>
        private object ReadValue(int index, int dataType)
        {
            // The precondition is that at least one successful cursor move has happened; reading
            // before the first Next throws instead of returning data.
            bool flag = !(CurrentRow == -1);
            if (!flag)
            {
                throw new CompileException("WrapperResultSet", ErrorFactory2.Format("You must iterate through the result set and check for the next row before reading from it.", new object[0]));
            }

            // An index outside the statement's column count throws IndexOutOfRangeException from
            // the array access.
            SqlColumnMeta meta = columnMetas[index];
            // A column without metadata, or a wrapper without an inner set, reads as null instead
            // of failing.
            flag = meta == null || InnerResultSet == null || CurrentRow == -1;
            object result;
            if (!flag)
            {
                // An ordinal of -1 means BuildColumnMappings found no matching inner column, which
                // sends the read to the evaluation branch below.
                ColumnMapping mapping = ColumnMappings[index];
                int ordinal = mapping.GetIndex();
                object value = null;
                flag = ordinal <= -1;
                if (!flag)
                {
                    try
                    {
                        // With the -99 sentinel the type comes from the metadata's ColumnInfo, or
                        // an untyped read is made when there is no ColumnInfo. Otherwise the
                        // caller's type is passed to the inner GetValue.
                        flag = !(dataType == -99);
                        if (!flag)
                        {
                            ColumnInfo info = meta.GetInfo();
                            flag = info == null;
                            if (!flag)
                            {
                                value = InnerResultSet.GetValue(ordinal, info.GetDataType());
                            }
                            else
                            {
                                value = InnerResultSet.GetValue(ordinal);
                            }
                        }
                        else
                        {
                            value = InnerResultSet.GetValue(ordinal, dataType);
                        }
                    }
                    catch (Exception ex)
                    {
                        throw new CompileException("WrapperResultSet", ErrorFormatter.GetMessage(ex), ex);
                    }
                }
                else
                {
                    // Local evaluation happens only when the metadata has a Formula and its
                    // EvaluateFormula flag is set; otherwise the constant branch is tried.
                    flag = meta.Formula == null || !meta.EvaluateFormula;
                    if (!flag)
                    {
                        flag = !(dataType == -99);
                        if (!flag)
                        {
                            ColumnInfo info = meta.GetInfo();
                            flag = info == null;
                            if (!flag)
                            {
                                // When there is no ColumnInfo, dataType stays -99, which later
                                // skips conversion entirely.
                                dataType = info.GetDataType();
                            }
                        }
                        IFunction function = meta.Formula.GetFunction();
                        flag = function != null;
                        int type;
                        if (!flag)
                        {
                            // With no function the natural result type is taken as 16, which is
                            // the same type code the metadata visitor gives to unresolved columns.
                            type = 16;
                        }
                        else
                        {
                            type = function.GetReturnDataType();
                            // The function's declared return type is replaced by the metadata's
                            // type only for a DynamicFunction whose ED() returns true and whose
                            // ColumnInfo is present.
                            flag = !(function is DynamicFunction) || !((DynamicFunction)function).ED();
                            if (!flag)
                            {
                                var info = meta.GetInfo();
                                flag = info == null;
                                if (!flag)
                                {
                                    type = info.GetDataType();
                                }
                            }
                        }

                        try
                        {
                            // A ColumnFunction is evaluated with this wrapper as its only
                            // argument. Every other formula is evaluated against the inner result
                            // set itself.
                            flag = !(function is ColumnFunction);
                            if (!flag)
                            {
                                IFunction function2 = function;
                                var array = new object[1];
                                array[0] = this;
                                value = function2.Evaluate(array);
                            }
                            else
                            {
                                value = meta.Formula.Evaluate(InnerResultSet);
                            }
                        }
                        catch (Exception ex)
                        {
                            // Evaluation errors are logged through c.GetLogger() when both c and
                            // the logger are non-null, and then they are always rethrown wrapped.
                            flag = c == null;
                            if (!flag)
                            {
                                ILogger logger = c.GetLogger();
                                flag = logger == null;
                                if (!flag)
                                {
                                    logger.Log(0, "", "Error: " + ErrorFormatter.GetMessage(ex));
                                }
                            }

                            throw new CompileException("WrapperResultSet", ErrorFormatter.GetMessage(ex), ex);
                        }

                        try
                        {
                            ColumnInfo info = meta.GetInfo();
                            // Conversion runs only when a target type is known and differs from
                            // the natural type. Example: the caller asks for type 12, the function
                            // returns 4, so the value goes through Jw, then is cast to string and
                            // passed to h with the column's scale. If the caller passes -99 and
                            // the metadata type is 4 with a function returning 4, nothing is
                            // converted.
                            flag = dataType == -99 || dataType == type;
                            if (!flag)
                            {
                                int scale = info.GetScale();
                                value = EvaluationOptions.ValueConverter.Jw(value);
                                value = EvaluationOptions.ValueConverter.h((string)value, dataType, scale);
                            }
                        }
                        catch (Exception ex)
                        {
                            // When q(dataType) is true, a failed conversion is logged and the read
                            // yields null instead of an error.
                            flag = !q(dataType);
                            if (!flag)
                            {
                                flag = c == null;
                                if (!flag)
                                {
                                    ILogger logger = c.GetLogger();
                                    flag = logger == null;
                                    if (!flag)
                                    {
                                        logger.Log(0, "", "Error: " + ErrorFormatter.GetMessage(ex));
                                    }
                                }

                                return null;
                            }

                            // Otherwise the original exception is rethrown unwrapped, keeping its
                            // stack trace.
                            throw;
                        }
                    }
                    else
                    {
                        // Constants are used only when SqlConstant is present and EvaluateConstant
                        // is set; a column with ordinal -1 that has neither formula nor constant
                        // reads as null.
                        flag = meta.SqlConstant == null || !meta.EvaluateConstant;
                        if (!flag)
                        {
                            flag = meta.SqlConstant.GetValueType() != SqlValueType.NULL;
                            if (!flag)
                            {
                                // A NULL constant short-circuits to null, without touching
                                // ColumnInfo or conversion.
                                value = null;
                            }
                            else
                            {
                                value = meta.SqlConstant.GetValueAsString(null);
                                ColumnInfo info = meta.GetInfo();
                                // With the -99 sentinel the constant is converted to the
                                // metadata's type; otherwise to the caller's type, using the
                                // metadata's scale in both cases.
                                flag = dataType != -99;
                                if (!flag)
                                {
                                    dataType = info.GetDataType();
                                }

                                int scale = info.GetScale();
                                value = ConstantConverter.h((string)value, dataType, scale);
                            }
                        }
                    }
                }

                result = value;
            } else
            {
                result = null;
            }

            return result;
        }

        public override int GetRowCount()
        {
            int count;
            // A row count is available only from a ResultSetAdapter; every other inner set,
            // including null, reports -1.
            bool notAdapter = !(InnerResultSet is ResultSetAdapter);
            if (!notAdapter)
            {
                count = ((ResultSetAdapter)InnerResultSet).GetRowCount();
            }
            else
            {
                count = -1;
            }

            return count;
        }

        public override BaseResultSet GetParent()
        {
            // This wrapper never reports a parent result set.
            BaseResultSet parent = null;
            return parent;
        }

        /// <summary>
        /// Two passes. The first maps lower-cased inner column keys to their positions in the inner
        /// metadata. The second looks up a key for each statement column and stores the hit, or -1,
        /// as a ColumnMapping.
        /// </summary>
        protected internal virtual void BuildColumnMappings()
        {
            NameValueStore ordinals = null;
            // In join queries both passes qualify keys as "tablealias.name" so that same-named
            // columns from different tables do not collide.
            bool isJoin = S.IsJoinQuery();
            bool flag = InnerResultSet != null;
            if (flag)
            {
                try
                {
                    ColumnInfo[] metadata = InnerResultSet.GetMetadata();
                    // Null or empty inner metadata leaves ordinals null, so every mapping built
                    // below gets -1 and every read goes to local evaluation.
                    flag = metadata != null && metadata.Length > 0;
                    if (flag)
                    {
                        ordinals = new NameValueStore();
                        int num = 0;
                        ColumnInfo[] array = metadata;
                        for (int i = 0; i < array.Length; i++)
                        {
                            ColumnInfo columnInfo = array[i];
                            // The key prefers the inner column's alias over its name and is
                            // lower-cased, so later lookups are case-insensitive.
                            var text = (columnInfo.GetColumnAlias() != null) ? columnInfo.GetColumnAlias().ToLower() : columnInfo.GetColumnName().ToLower();
                            flag = !isJoin;
                            if (!flag)
                            {
                                var text2 = columnInfo.GetTableAlias();
                                // If StringHelper.GD returns true for the column's table alias,
                                // the alias of S.GetTable() is tried instead. If GD still returns
                                // true, the bare name becomes the key.
                                flag = !StringHelper.GD(text2);
                                if (!flag)
                                {
                                    SqlTable table = S.GetTable();
                                    text2 = ((table != null) ? table.GetAlias() : null);
                                }

                                flag = !StringHelper.GD(text2);
                                string key;
                                if (!flag)
                                {
                                    key = text;
                                } else
                                {
                                    key = text2.ToLower() + "." + text;
                                }

                                // For duplicate keys the first one wins. Example: inner columns
                                // ID, Name, id give id→0 and name→1; the third column is skipped,
                                // but num still advances.
                                flag = ordinals.ContainsKey(key);
                                if (!flag)
                                {
                                    ordinals.s(key, num);
                                }
                            }
                            else
                            {
                                flag = ordinals.ContainsKey(text);
                                if (!flag)
                                {
                                    ordinals.s(text, num);
                                }
                            }

                            // num counts every inner column, including skipped duplicates, so a
                            // stored ordinal is always the true position in the inner metadata.
                            num++;
                        }
                    }
                }
                catch (Exception ex)
                {
                    throw new CompileException("WrapperResultSet", ErrorFormatter.GetMessage(ex), ex);
                }
            }

            SqlTable table2 = S.GetTable();
            // One mapping per statement column, in statement order, matching the columnMetas array
            // built next in the constructor.
            ColumnMappings = new ColumnMapping[S.GetColumns().Size()];
            for (int j = 0; j < S.GetColumns().Size(); j++)
            {
                object o = null;
                
                SqlColumn sqlColumn = S.GetColumns().Get(j);
                SqlColumnMeta metadata = sqlColumn.GetMetadata();
                var columnNameOriginal = sqlColumn.GetColumnName();
                flag = ordinals != null;
                if (flag)
                {
                    flag = sqlColumn is SqlGeneralColumn;
                    if (flag)
                    {
                        // A general column whose formula is evaluated locally gets no ordinal on
                        // purpose, so ReadValue computes it instead of reading a same-named inner
                        // column.
                        flag = metadata != null && metadata.EvaluateFormula && metadata.Formula != null;
                        if (!flag)
                        {
                            // The hasAliases flag decides whether a general column is matched by
                            // its alias or by its name; an alias that is null yields no ordinal.
                            var key2 = hasAliases ? sqlColumn.GetAlias() : sqlColumn.GetColumnName();
                            flag = !isJoin;
                            if (!flag)
                            {
                                SqlTable sqlTable = sqlColumn.GetTable();
                                flag = sqlTable != null;
                                if (!flag)
                                {
                                    // A column without its own table falls back to S.GetTable(),
                                    // mirroring the fallback used when the first pass built its
                                    // keys.
                                    sqlTable = table2;
                                }

                                flag = sqlTable != null;
                                if (flag)
                                {
                                    var alias = sqlTable.GetAlias();
                                    flag = StringHelper.GD(alias);
                                    if (!flag)
                                    {
                                        key2 = alias.ToLower() + "." + key2;
                                    }
                                }
                            }

                            flag = key2 != null;
                            if (flag)
                            {
                                o = ordinals.r(key2.ToLower());
                            }
                        } else
                        {
                            o = null;
                        }
                    }
                    else
                    {
                        flag = sqlColumn is SqlConstantColumn;

                        if (flag)
                        {
                            // Constant columns are matched only by alias, with no table prefix
                            // even in joins.
                            var key3 = sqlColumn.GetAlias();
                            flag = key3 != null;
                            if (flag)
                            {
                                o = ordinals.r(key3.ToLower());
                            }
                        }
                        else
                        {
                            flag = sqlColumn is SqlFormulaColumn;

                            if (flag)
                            {
                                flag = metadata != null && metadata.Formula != null && metadata.EvaluateFormula;
                                if (!flag)
                                {
                                    var key4 = sqlColumn.GetAlias();
                                    flag = !isJoin;
                                    if (!flag)
                                    {
                                        flag = table2 != null;
                                        if (flag)
                                        {
                                            // Unlike general columns, formula columns in joins are
                                            // always prefixed with the alias of S.GetTable(),
                                            // because they have no table of their own here.
                                            var alias2 = table2.GetAlias();
                                            flag = StringHelper.GD(alias2);
                                            if (!flag)
                                            {
                                                key4 = alias2.ToLower() + "." + key4;
                                            }
                                        }
                                    }

                                    // As in the general-column branch, a formula column reaching
                                    // here without an alias gets no ordinal.
                                    flag = key4 != null;
                                    if (flag)
                                    {
                                        o = ordinals.r(key4.ToLower());
                                    }
                                } else
                                {
                                    o = null;
                                }
                            } else
                            {
                                flag = sqlColumn is SqlSubQueryColumn;

                                if (flag)
                                {
                                    // Subquery and operation columns are matched by lower-cased
                                    // alias only; any other column kind falls through with no
                                    // ordinal.
                                    var key5 = sqlColumn.GetAlias();
                                    o = ordinals.r(key5.ToLower());
                                }
                                else
                                {
                                    flag = sqlColumn is SqlOperationColumn;
                                    if (flag)
                                    {
                                        var key6 = sqlColumn.GetAlias();
                                        o = ordinals.r(key6.ToLower());
                                    }
                                }
                            }
                        }
                    }
                }

                // Any miss, or a null ordinals store, ends as -1, which ReadValue treats as
                // "evaluate locally or return null".
                int ordinal = -1;
                flag = o != null;
                if (flag)
                {
                    ordinal = (int)o;
                }

                // The second argument is the statement column's name, not its alias, even though
                // ColumnMapping stores it in its alias field.
                ColumnMappings[j] = new ColumnMapping(ordinal, columnNameOriginal);
            }
        }

        /// <summary>
        /// Copies each statement column's current metadata into an array aligned with
        /// ColumnMappings, so that ReadValue can index both with the same column index.
        /// </summary>
        private SqlColumnMeta[] GetColumnMetas()
        {
            SqlCollection<SqlColumn> columns = S.GetColumns();
            SqlColumnMeta[] _metaList = new SqlColumnMeta[columns.Size()];
            for (int i = 0; i < _metaList.Length; i++)
            {
                _metaList[i] = columns.Get(i).GetMetadata();
            }

            return _metaList;
        }

        //
        // Summary:
        //     A class that represents index result in iterator.
        protected internal sealed class ColumnMapping
        {
            //
            // Summary:
            //     The index
            private readonly int index;

            //
            // Summary:
            //     The column alias
            private readonly string alias;
            //
            // Summary:
            //     Constructs a column mapping.
            //
            // Parameters:
            //   index:
            //     The index of the column at inner resultset.
            //
            //   alias:
            //     The column alias created by client.
            public ColumnMapping(int index, string alias)
            {
                // An index of -1 marks a column with no counterpart in the inner result set.
                this.index = index;
                this.alias = alias;
            }

            //
            // Summary:
            //     Gets the index.
            //
            // Returns:
            //     The index.
            public int GetIndex()
            {
                int result = index;
                return result;
            }
        }
    }
}

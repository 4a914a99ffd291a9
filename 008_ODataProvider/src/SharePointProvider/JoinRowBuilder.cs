using System;
using System.Collections.Generic;
using EvdeFen.Sql;

#pragma warning disable

namespace SharePointProvider
{
    /// <summary>
    /// Describes result set, which is built from SqlTable object.
    /// </summary>
    /// <typeparam name="TCommand">Command execution context.</typeparam>
    /// <typeparam name="TResultSet">Result set context.</typeparam>
    abstract class JoinRowBuilder<TCommand, TResultSet> : IRowSource, IJoinStage
    {
        /// <summary>
        /// Result set context.
        /// </summary>
        private TResultSet resultContext = default(TResultSet);

        /// <summary>
        /// Source table object (expression).
        /// </summary>
        private SqlTable table = null;

        /// <summary>
        /// Join type.
        /// </summary>
        private JoinType joinType;

        /// <summary>
        /// Join condition expression for this table.
        /// </summary>
        private JoinNode joinCondition;

        /// <summary>
        /// Number of columns (expressions) in this result set.
        /// </summary>
        private int expressionCount;

        /// <summary>
        /// Command execution context.
        /// </summary>
        private TCommand commandContext;

        /// <summary>
        /// Hash codes of left rows that found a match.
        /// </summary>
        private Dictionary<int, Object> matchedLeftRows;

        /// <summary>
        /// Hash codes of right rows that found a match.
        /// </summary>
        private Dictionary<int, Object> matchedRightRows;

        /// <summary>
        /// Left rows that found no match.
        /// </summary>
        private TwoLevelIndex unmatchedLeftRows;

        /// <summary>
        /// Page size.
        /// </summary>
        private int pageSize;

        /// <summary>
        /// Page size for the loop buffer of joined tables.
        /// </summary>
        private int nestedPageSize;

        /// <summary>
        /// Apply WHERE clause not for each record in database, but for result set only.
        /// </summary>
        private bool bufferAll;

        /// <summary>
        /// Publish large joined rows.
        /// </summary>
        private bool largePage;

        /// <summary>
        /// Whether table scan is needed.
        /// </summary>
        private bool tableScanNeeded = false;

        /// <summary>
        /// Column flags passed to the loop buffer.
        /// </summary>
        private OrderedMap<IColumnNode, DirtyFlag> columnFlags;

        /// <summary>
        /// List of operand comparing expressions (for left or right join).
        /// </summary>
        private ItemList<JoinNode> joinExpressions;

        /// <summary>
        /// Calculating expression for operand comparing (for GROUP BY and HAVING).
        /// </summary>
        private JoinNode havingExpression;

        /// <summary>
        /// List of operand comparing expressions (for GROUP BY and HAVING).
        /// </summary>
        private ItemList<JoinNode> havingOperands = new ItemList<JoinNode>();

        /// <summary>
        /// Filter expression (for WHERE clause).
        /// </summary>
        private JoinNode whereExpression;

        /// <summary>
        /// List of operand comparing expressions (for WHERE).
        /// </summary>
        private ItemList<JoinNode> whereOperands = new ItemList<JoinNode>();

        /// <summary>
        /// Index of first operand comparing expression.
        /// </summary>
        private int firstOperandIndex = -1;

        /// <summary>
        /// Number of columns of this table.
        /// </summary>
        private int columnCount;

        /// <summary>
        /// Number of columns of the preceding tables.
        /// </summary>
        private int columnOffset;

        /// <summary>
        /// Cache of result rows.
        /// </summary>
        private ItemList<Row> resultRows = new ItemList<Row>();

        /// <summary>
        /// Parent previous result set, which is enclosed in this result set by JOIN term.
        /// </summary>
        private IJoinStage previousStage;

        /// <summary>
        /// Table scan buffer.
        /// </summary>
        private ExpressionMap scanBuffer;

        /// <summary>
        /// Immediate table scan buffer.
        /// </summary>
        private ExpressionMap whereBuffer;

        /// <summary>
        /// Result set columns.
        /// </summary>
        private ColumnInfo[] columnInfos;

        /// <summary>
        /// Loop buffer.
        /// </summary>
        private OrderedRowSet loopBuffer;

        /// <summary>
        /// Whether parallel Joins table should be scanned individually.
        /// </summary>
        private bool parallelJoin = false;

        /// <summary>
        /// Whether it's neccessary to fetch all rows in table scan buffer -
        /// if LEFT or FULL JOIN with unstrict right operand is present.
        /// </summary>
        private bool fetchAll = false;

        /// <summary>
        /// Rows left for the current page, including the OFFSET.
        /// </summary>
        private int rowsLeft = int.MaxValue;

        /// <summary>
        /// LIMIT value.
        /// </summary>
        private int limit;

        /// <summary>
        /// OFFSET value
        /// </summary>
        private int offset;

        /// <summary>
        /// One shared value stored against every hash code in the matched-row dictionaries, which
        /// are used only as sets of keys.
        /// </summary>
        private static object Marker = new object();
        /// <summary>
        /// Each builder keeps its own counter. It numbers rows read
        /// straight from the result set, and ResetSource sets it back to 0 on every rewind.
        /// </summary>
        private int rowCounter = 0;

        // ------------------------------------------------------------ Constructors

        protected JoinRowBuilder(TCommand context, bool flag, int pageSize, int nestedPageSize, int limit, int offset, SqlTable table, int expressionCount, JoinType joinType) :
            base()
        {
            commandContext = context;
            this.pageSize = pageSize;
            bufferAll = false;
            this.expressionCount = expressionCount;
            this.table = table;
            this.joinType = joinType;
            this.nestedPageSize = nestedPageSize;
            this.limit = limit;
            this.offset = offset;

            // Page size must be at least 10
            ck.F(this.pageSize >= 10);
        }

        // ------------------------------------------------------------ Abstract Methods

        abstract protected ColumnInfo[] ReadMetadata(TResultSet resultSet, IQueryProvider provider);
        abstract protected void CloseResult(TResultSet resultSet);

        abstract protected TResultSet CreateResultSet(TCommand command, QueryContext context, SqlTable table, bool joined);
        abstract protected void Rewind(TResultSet resultSet);

        abstract protected Row ReadRow(TResultSet resultSet, Row row);
        abstract protected void RegisterPageWatcher(TResultSet resultSet, INextPageWatcher watcher);
        
        // ------------------------------------------------------------ Private Methods

        /// <summary>
        /// Determines whether page size is enough (all values got).
        /// </summary>
        /// <returns>Page size enough.</returns>
        private bool IsLimitReached()
        {
            // Only the value 0 counts as reached. With int.MaxValue (no LIMIT), this is never true
            // in practice.
            bool reached = rowsLeft == 0;
            return reached;
        }

        /// <summary>
        /// Decrements the number of rows left unless the row is counted later from a buffer.
        /// </summary>
        /// <param name="scanned">Row goes to the table scan buffer.</param>
        /// <param name="filtered">Row goes to the WHERE buffer.</param>
        private void DecrementRowsLeft(bool scanned, bool filtered)
        {
            // A row bound for the table scan buffer is not counted now. ApplyBuffered counts it
            // when it reads the row back, so each row is counted once.
            bool pass = scanBuffer == null || !scanned;
            if (!pass)
            {
                // Counted when the table scan buffer is read
            }
            else
            {
                // The same rule applies to the WHERE buffer. ApplyWhere counts those rows after
                // sorting them.
                pass = whereBuffer == null || !filtered;
                if (!pass)
                {
                    // Counted when the WHERE buffer is read
                }
                else
                {
                    // The guard keeps rowsLeft from going below 0, so IsLimitReached stays true
                    // once the limit is hit.
                    pass = rowsLeft <= 0;
                    if (!pass)
                    {
                        rowsLeft--;
                    }
                }
            }
        }

        /// <summary>
        /// Determines whether first page record obtained.
        /// </summary>
        /// <returns>First page record got.</returns>
        private bool IsPageComplete()
        {
            // In loop-back query we need to fetch all records.
            bool complete = GetRows().e() >= (bufferAll ? int.MaxValue : pageSize);
            return complete;
        }

        /// <summary>
        /// Joins the current row of the previous result set with all rows of this table.
        /// </summary>
        /// <param name="leftRow">Previous result set record.</param>
        /// <param name="rightRow">Current result set single row.</param>
        /// <returns>Full joined table.</returns>
        private ItemList<Row> JoinRow(Row leftRow, Row rightRow)
        {
            // Any real join needs a left row to combine with. Only the NONE stage may be called
            // with a null left row.
            ck.F((joinType.Equals(JoinType.NONE)) || leftRow != null);

            ItemList<Row> joined;

            bool x = !joinType.Equals((JoinType.NONE));
            if (!x)
            {
                // Nothing to join, use current result set as it is
                x = rightRow == null;
                if (!x)
                {
                    joined = new ItemList<Row>();
                    joined.Add(rightRow);
                }
                else
                {
                    joined = null;
                }
            }
            else
            {
                joined = new ItemList<Row>();
                // This reads all remaining right rows for one left row. The caller must have reset
                // the source first, or earlier rows are skipped.
                while (rightRow != null)
                {
                    // Calculate join expression result
                    Row combined = Concatenate(leftRow, rightRow);
                    // Ignore it for unqualified join
                    bool qualified = (joinCondition == null) || (joinCondition.ResolveValue(combined).Equals(cM.l));
                    x = !qualified;
                    if (!x)
                    {
                        joined.Add(combined);

                        // This runs only for qualifying pairs, so the outer-join caches see only
                        // real matches.
                        MarkMatched(leftRow, rightRow);
                    }
                    // Fetch next row
                    rightRow = FetchNext();
                }

                // An empty list means no right row matched this left row. The left row becomes a
                // candidate for null padding in LEFT and FULL joins.
                x = joined.e() != 0;
                if (!x)
                {
                    // No joined row found (whole JOIN is unqualified).
                    MarkUnmatched(leftRow);
                }
            }

            return joined;
        }

        /// <summary>
        /// Concatenate records.
        /// </summary>
        /// <param name="leftRow">Outer table's single row.</param>
        /// <param name="rightRow">Inner table single row.</param>
        /// <returns>Combined record.</returns>
        private Row Concatenate(Row leftRow, Row rightRow)
        {
            // Create composite record
            leftRow = leftRow.mE();
            bool n = rightRow == null;
            if (!n)
            {
                foreach (IEntry cell in rightRow)
                {
                    leftRow.cA(cell);
                }
            }
            else
            {
                // With no right row, exactly columnCount filler cells are added, so the padded row
                // has the same width as a real match.
                for (int index = 0; index < columnCount; index++)
                {
                    leftRow.cA(cy.K);
                }
            }
            Row combined = leftRow;
            return combined;
        }

        /// <summary>
        /// Restarts reading: resets the loop buffer to the given row, or rewinds the result set.
        /// </summary>
        /// <param name="row">Row to reset the loop buffer to.</param>
        private void ResetSource(Row row)
        {
            try
            {
                // When a loop buffer exists, reading restarts inside the buffer at the given row.
                // Otherwise the underlying result set is rewound.
                bool n = this.loopBuffer == null;
                if (!n)
                {
                    this.loopBuffer.Reset(row);
                }
                else
                {
                    this.Rewind(resultContext);

                    // Restart row numbering.
                    rowCounter = 0;
                }
            }
            catch (Exception error)
            {
                throw error;
            }
        }

        /// <summary>
        /// Fetch next record. Fetch from loop-back cache if cached result set is present.
        /// </summary>
        /// <returns>Single result row.</returns>
        private Row FetchNext()
        {
            Row row;
            try
            {
                // The loop buffer takes priority. CollectUnmatchedRight and FillLoopBuffer set it
                // to null on purpose, to force reads from the result set.
                bool n = this.loopBuffer == null;
                if (!n)
                {
                    row = this.loopBuffer.ReadNext();
                }
                else
                {
                    // Fetch actual records from result set directly.
                    row = ReadRow(resultContext, new RowBuilder(++rowCounter));
                }
            }
            catch (Exception error)
            {
                throw error;
            }

            return row;
        }

        /// <summary>
        /// Calculates Joins expression for single left operand row.
        /// </summary>
        /// <param name="leftRow">Left operand row.</param>
        /// <param name="reset">Whether reading is to be restarted first.</param>
        /// <returns>Joined rows.</returns>
        private ItemList<Row> JoinWithPrevious(Row leftRow, bool reset)
        {
            Row rightRow;

            // A new left row needs the right side read from the start again. Without the reset,
            // JoinRow would only see the rows after the previous left row's matches.
            if (reset)
            {
                ResetSource(leftRow);
            }

            rightRow = FetchNext();
            ItemList<Row> joined = JoinRow(leftRow, rightRow);
            ItemList<Row> result, combined;
            bool x = joined != null && joined.e() != 0;
            if (!x)
            {
                // No records found
                result = joined;
            }
            else
            {
                // Call previous result set to retrieve combined rows.
                combined = new ItemList<Row>();
                // The combined rows pass outward through the chain of previous stages. The last
                // stage in the chain returns them unchanged.
                combined.X(previousStage == null ? joined : previousStage.CollectRows(joined));
                result = combined;
            }

            return result;
        }

        /// <summary>
        /// Checks the ON conditions of the rows and calculates their expressions, up to the limit.
        /// </summary>
        /// <param name="rows">Collection of rows.</param>
        /// <param name="ignoreConditions">Whether the conditions are treated as qualified.</param>
        /// <returns>Limited result set.</returns>
        private ItemList<Row> FilterRows(ItemList<Row> rows, bool ignoreConditions)
        {
            ItemList<Row> filtered;

            // Check ON condition for non-Cross joins according to actual table index
            bool r = joinExpressions.get_Count() == 0;
            if (!r)
            {
                filtered = new ItemList<Row>();

                // Go through all rows in joined set
                using (ItemEnumerator<Row> enumerator = rows.a())
                {
                    while (enumerator.MoveNext())
                    {
                        Row row = enumerator.get_Current();

                        // ...Available space on page
                        r = !IsLimitReached();
                        // The limit is checked before each row. Rows after the limit are dropped,
                        // not kept for a later page.
                        if (!r)
                        {
                            // Limit is reached
                            break;
                        }

                        cG groupKey = null;

                        bool qualified = true; // ON-condition qualified
                        // This walks backwards from the last expression down to firstOperandIndex.
                        // The expressions before that index are the result columns computed below.
                        for (int index = joinExpressions.get_Count() - 1; index >= firstOperandIndex && qualified; index--)
                        {
                            JoinNode expression = joinExpressions.get_Item(index);
                            // The join condition found by FindJoinCondition is already applied in
                            // JoinRow, so it is skipped here.
                            r = expression.CheckDistinct();

                            if (r)
                            {
                                continue;
                            }

                            IEntry value = expression.ResolveValue(row);
                            r = !expression.CheckFiltered() && !expression.CheckGrouped();
                            // Filter and grouping expressions yield the group key, not a boolean.
                            // The last one seen in this backward walk becomes the buffer key.
                            if (!r)
                            {
                                // Operand comparing is needed for GROUP BY using
                                groupKey = (cG)value;

                                // GROUP BY is calculated later
                                continue;
                            }

                            ck.F(value is cM);
                            // When ignoreConditions is true, every row qualifies. ApplyBuffered
                            // uses this for its single all-null row.
                            qualified = ignoreConditions || value.Equals(cM.l);
                        }

                        r = qualified;
                        if (!r)
                        {
                            // Condition is not qualified -> no result, try next row
                            continue;
                        }

                        // The result row starts from cz() of the source row. The computed cells
                        // are appended to it in the order below.
                        RowBuilder result = new RowBuilder(row.cz());

                        // Add current result to the cache
                        r = scanBuffer != null;
                        if (r)
                        {
                            // Rows with an equal group key share one buffer entry, so a group
                            // keeps its first row.
                            scanBuffer.AddIfAbsent(groupKey, result);
                        }

                        // Cell order is fixed: result columns (0..firstOperandIndex-1), then WHERE
                        // operands, then HAVING operands. This matches the value indexes set in
                        // PrepareJoin.
                        EvaluateExpressions(row, result, joinExpressions, firstOperandIndex, 0, scanBuffer, groupKey, ignoreConditions);
                        EvaluateExpressions(row, result, whereOperands, whereOperands.e(), firstOperandIndex, scanBuffer, groupKey, ignoreConditions);
                        EvaluateExpressions(row, result, havingOperands, havingOperands.e(), firstOperandIndex + whereOperands.e(), scanBuffer, groupKey, ignoreConditions);

                        filtered.Add(result);
                        // Both flags are true, so a buffered row is not counted here. It is
                        // counted later when the buffer is read.
                        DecrementRowsLeft(true, true);
                    }
                }
            }
            else
            {
                filtered = rows;
            }

            return filtered;
        }

        /// <summary>
        /// Calculate expressions.
        /// </summary>
        /// <param name="source">None-calculated row.</param>
        /// <param name="target">Result row.</param>
        /// <param name="expressions">Expression list.</param>
        /// <param name="count">List size.</param>
        /// <param name="startIndex">Start list index.</param>
        /// <param name="buffer">Table scan buffer.</param>
        /// <param name="groupKey">Sort operator.</param>
        /// <param name="suppressErrors">Whether to suppress type errors (not for HAVING).</param>
        private void EvaluateExpressions(Row source, RowBuilder target, ItemList<JoinNode> expressions, int count, int startIndex, ExpressionMap buffer, cG groupKey, bool suppressErrors)
        {
            for (int index = 0; index < count; index++)
            {
                JoinNode expression = expressions.get_Item(index);
                // Limited expressions are first pointed at the buffered row for the group key, at
                // their absolute cell position, before being resolved.
                bool ae = !expression.CheckLimited();
                if (!ae)
                {
                    // Root cache
                    ((cf)(object)expression).J(buffer.Fetch(groupKey), index + startIndex, suppressErrors);
                }

                // Calculate expression
                IEntry value = expression.ResolveValue(source);
                target.cA(value);
            }
        }

        /// <summary>
        /// Calculates the result set records of this table joined with the given rows.
        /// </summary>
        /// <param name="rows">Result set buffer.</param>
        /// <returns>Joined and rearranged result set buffer.</returns>
        public ItemList<Row> CollectRows(ItemList<Row> rows)
        {
            // resultRows is reused, so rows returned by the previous call are lost. Callers
            // holding that list see it change.
            resultRows.Clear();
            if (IsLimitReached())
            {
                // Last set fetched
                return GetRows();
            }

            if (joinType.Equals((JoinType.NONE)))
            {
                // On a large page the first fetch restarts reading. On later pages it continues
                // where it stopped.
                bool reset = largePage;
                if (parallelJoin)
                {
                    // Fetch large result set for parallel join
                    reset = CanAdvance(largePage);
                }

                bool more;
                do
                {
                    // Fetch record from the previous result set
                    ItemList<Row> joined = JoinWithPrevious(null, reset);
                    // A null list from JoinWithPrevious means this table is exhausted for the
                    // current pass.
                    while (joined != null)
                    {
                        // Include all checked rows in result set
                        GetRows().X(FilterRows(joined, false));
                        // In a parallel join, the page size does not stop the inner loop; only the
                        // limit does.
                        if (IsLimitReached() || (!parallelJoin && IsPageComplete()))
                        {
                            // No more values may be added
                            break;
                        }

                        joined = JoinWithPrevious(null, false);
                    }

                    // Pave the way for the next fetch.
                    reset = true;
                    // Parallel joins repeat the pass after advancing the previous stages. They
                    // stop when the page is full, the limit is hit, or no stage can advance.
                    more = parallelJoin && !IsPageComplete() && !IsLimitReached() && CanAdvance(false);
                } while (more);

                // Unmatched outer rows are appended only when nothing matched or everything is
                // buffered. Otherwise they would be mixed into a partial page.
                if (GetRows().e() == 0 || bufferAll)
                {
                    // Append rows without a match
                    GetRows().X(FilterRows(BuildRootRows(), false));
                }

                // Order matters: group and HAVING processing must finish before WHERE sorting,
                // because both read operand cells that are removed along the way.
                ApplyBuffered();
                ApplyWhere();
            }
            else
            {
                // Join every row of the previous result set.
                using (ItemEnumerator<Row> enumerator = rows.a())
                {
                    // For a join stage, each incoming row is joined with the whole of this table,
                    // restarting the read for every row.
                    while (enumerator.MoveNext())
                    {
                        Row row = enumerator.get_Current();
                        GetRows().X(JoinWithPrevious(row, true));
                    }
                }
            }

            return GetRows();
        }

        /// <summary>
        /// Build the rows without a match, joined with the previous result sets.
        /// </summary>
        /// <returns>Rows without a match.</returns>
        public ItemList<Row> BuildRootRows()
        {
            ItemList<Row> rows = new ItemList<Row>();
            // Left rows are added before right rows, so in FULL joins the rows padded on the right
            // side come first.
            rows.X(CollectUnmatchedLeft());
            rows.X(CollectUnmatchedRight());

            // Collect previously joined table.
            ItemList<Row> joined;
            bool more;
            ItemList<Row> result;
            bool t = previousStage == null;
            if (!t)
            {
                joined = new ItemList<Row>();
                // The previous stages are reset only if this stage is a real join. Otherwise
                // CollectRows runs once.
                more = IsJoined() && previousStage.CanAdvance(true);
                do
                {
                    joined.X(previousStage.CollectRows(rows));
                    t = more && previousStage.CanAdvance(false);
                } while (t);
                // The previous stage's own unmatched rows are appended after its joined rows.
                joined.X(previousStage.BuildRootRows());
                rows = joined;
            }
            result = rows;
            return result;
        }

        /// <summary>
        /// Appends NULL values to full joined row on gap cause left join.
        /// </summary>
        /// <param name="row">Row joined by FULL Join.</param>
        /// <returns>Row on LEFT side with NULL values from RIGHT.</returns>
        public Row AddNullCells(Row row)
        {
            int index = 0;
            // Exactly columnCount null cells are added for this table. Each previous stage then
            // adds its own, so the row reaches full width.
            while (index < columnCount)
            {
                row.cA(new RowValue(null));
                index++;
            }

            return previousStage == null ? row : previousStage.AddNullCells(row);
        }

        /// <summary>
        /// Binds the join, WHERE and HAVING expressions and prepares the buffers.
        /// </summary>
        /// <param name="provider">Query provider.</param>
        private void PrepareJoin(IQueryProvider provider)
        {
            int limitedCount = 0;
            int filteredCount = 0;
            int groupedCount = 0;

            JoinNode expression;
            // This counts the limited, filtered and grouped join expressions. The counts decide
            // which buffers are needed.
            ItemEnumerator<JoinNode> enumerator = joinExpressions.a();
            bool z;
            try
            {
                while (enumerator.MoveNext())
                {
                    expression = enumerator.get_Current();
                    expression.BindParameters(provider);
                    z = !expression.CheckLimited();
                    if (!z)
                    {
                        limitedCount++;
                        // A table scan is needed if any limited expression reports it through
                        // cg().
                        tableScanNeeded = tableScanNeeded || ((cf)(object)expression).cg();
                    }
                    z = !expression.CheckFiltered();
                    if (!z)
                    {
                        filteredCount++;
                    }
                    z = !expression.CheckGrouped();
                    if (!z)
                    {
                        groupedCount++;
                    }
                }
            }
            finally
            {
                z = enumerator == null;
                if (!z)
                {
                    ((System.IDisposable)enumerator).Dispose();
                }
            }

            // Any limited, filtered or grouped expression switches to buffered mode. WHERE is then
            // applied to the finished result, not row by row.
            z = limitedCount <= 0 && filteredCount <= 0 && !(groupedCount > 0);
            if (!z)
            {
                bufferAll = true;
                scanBuffer = new ExpressionMap();
            }

            // Operand value indexes continue after the result columns. Example: with
            // firstOperandIndex 4, two WHERE operands get 4 and 5, and HAVING operands start at 6.
            int position = firstOperandIndex;
            z = whereExpression == null;
            if (!z)
            {
                // WHERE expression is present
                whereBuffer = new ExpressionMap();

                enumerator = whereOperands.a();
                try
                {
                    while (enumerator.MoveNext())
                    {
                        expression = enumerator.get_Current();

                        // Store result location of WHERE operand
                        expression.SetValueIndex(position++);
                    }
                }
                finally
                {
                    z = enumerator == null;
                    if (!z)
                    {
                        ((System.IDisposable)enumerator).Dispose();
                    }
                }
                whereExpression.BindParameters(provider);
            }
            z = havingExpression == null;
            if (!z)
            {
                // HAVING expression is present
                enumerator = havingOperands.a();
                try
                {
                    while (enumerator.MoveNext())
                    {
                        expression = enumerator.get_Current();
                        // Store result location of HAVING operand
                        expression.SetValueIndex(position++);
                    }
                }
                finally
                {
                    z = enumerator == null;
                    if (!z)
                    {
                        ((System.IDisposable)enumerator).Dispose();
                    }
                }
                havingExpression.BindParameters(provider);
            }

            // fetchAll is set only with limited expressions and no filter. ApplyBuffered then
            // still produces one all-null row when nothing was buffered.
            fetchAll = limitedCount > 0 && filteredCount == 0;
        }

        ///<summary>
        /// Creates the caches of matched and unmatched rows for outer joins.
        ///</summary>
        private void PrepareCaches()
        {
            // Inner and cross joins keep no match tracking.
            bool c = joinType.Equals((JoinType.RIGHT)) || joinType.Equals((JoinType.LEFT)) || joinType.Equals((JoinType.FULL));
            if (!c)
            {
                return;
            }

            // LEFT does not track right rows, and RIGHT does not track left rows. FULL gets all
            // three caches.
            c = joinType.Equals((JoinType.LEFT));
            if (!c)
            {
                matchedRightRows = new Dictionary<int, Object>();
            }

            c = joinType.Equals((JoinType.RIGHT));
            if (!c)
            {
                // unmatchedLeftRows and matchedLeftRows are always created together. MarkUnmatched
                // relies on this.
                unmatchedLeftRows = new TwoLevelIndex();

                matchedLeftRows = new Dictionary<int, Object>();
            }
        }

        ///<summary>
        /// Rebuilds the result set from the table scan buffer, applying the HAVING condition.
        ///</summary>
        private void ApplyBuffered()
        {
            Row nullRow;
            bool hasBuffered = scanBuffer != null && scanBuffer.Count != 0;
            if (!hasBuffered)
            {
                // Without buffered rows, the method returns early unless fetchAll asks for the
                // single all-null row.
                if (!fetchAll)
                {
                    return;
                }
                nullRow = this.AddNullCells(new RowBuilder(0));
                ItemList<Row> nullRows = new ItemList<Row>();
                nullRows.Add(nullRow);

                // The filtered result is not used. The call is made so that FilterRows puts the
                // all-null row into scanBuffer.
                this.FilterRows(nullRows, true);
            }

            // Disable standart new result set caching, use GROUP BY cache instead
            fetchAll = false;
            // Rows collected so far are dropped. The buffer now holds the rows, sorted by group
            // key, and it replaces them.
            GetRows().Clear();

            try
            {
                // With no scan, HAVING or WHERE, the buffered rows are copied as they are, up to
                // the limit.
                bool r = tableScanNeeded || havingExpression != null || whereExpression != null;
                if (!r)
                {
                    using (SortedDictionary<cG, Row>.ValueCollection.Enumerator enumerator = scanBuffer.Values.GetEnumerator())
                    {
                        while (enumerator.MoveNext())
                        {
                            Row row = enumerator.Current;
                            r = !IsLimitReached();
                            if (!r)
                            {
                                break;
                            }

                            GetRows().Add(row);
                            DecrementRowsLeft(false, true);
                        }
                    }

                    return;
                }

                {
                    using (SortedDictionary<cG, Row>.ValueCollection.Enumerator enumerator = scanBuffer.Values.GetEnumerator())
                    {
                        while (enumerator.MoveNext())
                        {
                            Row row = enumerator.Current;
                            r = !IsLimitReached();
                            if (!r)
                            {
                                break;
                            }

                            // Evaluate expressions for the table-scanned records
                            for (int index = 0; index < firstOperandIndex; index++)
                            {
                                JoinNode operand = joinExpressions.get_Item(index);
                                bool ae = !operand.CheckLimited();
                                if (!ae)
                                {
                                    // Limited result columns are resolved from the cells stored in
                                    // the row.
                                    operand.ResolveByIndex(row);
                                }
                            }

                            // Check HAVING condition
                            r = havingExpression == null;
                            if (r)
                            {
                                GetRows().Add(row);
                                DecrementRowsLeft(false, true);
                            }
                            else if (havingExpression.ResolveByIndex(row).Equals((cM.l)))
                            {
                                // Remove HAVING operand values
                                int count = havingOperands.e();
                                // This removes the last havingOperands.e() cells. Example: a
                                // 7-cell row with 2 HAVING operands leaves 5 cells.
                                for (int index = row.Count - 1; index >= 0 && count > 0; index--)
                                {
                                    row.RemoveAt(index);
                                    count--;
                                }
                                GetRows().Add(row);
                                DecrementRowsLeft(false, true);
                            }
                        }
                    }
                }
            }
            finally
            {
                // If was empty
                if (scanBuffer != null)
                {
                    // The buffer is cleared even on error, so the next page does not reuse old
                    // groups.
                    scanBuffer.Clear();
                }
            }
        }

        ///<summary>
        /// Apply the WHERE expression to the result set and order it by the filter key.
        ///</summary>
        private void ApplyWhere()
        {
            Row row;
            if (whereExpression != null)
            {
                try
                {

                    using (ItemEnumerator<Row> enumerator = GetRows().a())
                    {
                        while (enumerator.MoveNext())
                        {
                            row = enumerator.get_Current();
                            // The key is read before the operand cells are removed, because it
                            // resolves from those cells.
                            cG key = (cG)(object)whereExpression.ResolveByIndex(row);
                            int count = whereOperands.e();
                            int index = row.Count - 1;
                            // This trims the trailing WHERE operand cells. Example: 5 cells with 2
                            // operands leave 3.
                            while (index >= 0 && count > 0)
                            {
                                row.RemoveAt(index);
                                index--;
                                count--;
                            }
                            whereBuffer.O(key, row);
                        }
                    }
                    // Instead of old result set
                    GetRows().Clear();

                    // The rows come back in the order of the WHERE buffer's sorted keys. The limit
                    // is then applied to that order.
                    using (SortedDictionary<cG, Row>.ValueCollection.Enumerator enumerator = whereBuffer.Values.GetEnumerator())
                    {
                        Row buffered;
                        while (enumerator.MoveNext())
                        {
                            buffered = enumerator.Current;
                            if (IsLimitReached())
                            {
                                break;
                            }
                            GetRows().Add(buffered);
                            // Both flags are false, so each row placed on the page here is
                            // counted.
                            DecrementRowsLeft(false, false);
                        }
                    }
                }
                finally
                {
                    // If was empty
                    if (whereBuffer != null)
                    {
                        whereBuffer.Clear();
                    }
                }
            }
        }

        /// <summary>
        /// Rows are identified by GetHashCode, so two rows with the same hash code count as the
        /// same row.
        /// </summary>
        private void MarkMatched(Row leftRow, Row rightRow)
        {
            bool n = matchedRightRows == null;
            if (!n)
            {
                int hash = rightRow.GetHashCode();
                n = matchedRightRows.ContainsKey(hash);
                if (!n)
                {
                    matchedRightRows.Add(hash, JoinRowBuilder<TCommand, TResultSet>.Marker);
                }
            }

            n = matchedLeftRows == null;
            // Mark this left join key as "already processed" to prevent 
            // "dumb" further loopback queries
            if (!n)
            {
                int hash = leftRow.GetHashCode();
                n = matchedLeftRows.ContainsKey(hash);
                if (!n)
                {
                    matchedLeftRows.Add(hash, JoinRowBuilder<TCommand, TResultSet>.Marker);
                }

                // Discard left outer join key if it has duplicate key for it's first joined value
                n = unmatchedLeftRows == null;
                if (!n)
                {
                    // A left row that matched later is removed from the unmatched set, so it is
                    // not padded with nulls.
                    unmatchedLeftRows.Remove(hash);
                }
            }
        }

        private void MarkUnmatched(Row leftRow)
        {
            // Append unmatched, but permitted for 
            // full and right join outer row
            int hash;
            bool n = unmatchedLeftRows != null;
            if (n)
            {
                hash = leftRow.GetHashCode();
                // A left row that has matched once is never padded, even if a later pass finds no
                // match for it.
                n = !(matchedLeftRows.ContainsKey(hash));

                if (!n)
                {
                    // Already processed pk
                    return;
                }

                // Rows are stored by hash code, so a repeated unmatched left row is recorded under
                // the same hash.
                unmatchedLeftRows.AddEntry(hash, leftRow);
            }
        }

        ///<summary>
        /// Collects the rows of this table that found no match, with NULL values for the preceding tables.
        ///</summary>
        ///<returns>Stored result set.</returns>
        private ItemList<Row> CollectUnmatchedRight()
        {
            ItemList<Row> rows = new ItemList<Row>();
            bool r;
            bool i = matchedRightRows != null;
            if (!i)
            {
                return rows;
            }

            // The loop buffer is detached so that the rewind and the reads below go to the whole
            // result set. The finally block puts it back.
            OrderedRowSet savedBuffer = this.loopBuffer;
            this.loopBuffer = null;
            try
            {
                ResetSource(null);
                Row row = FetchNext();
                while (row != null)
                {
                    // Skip all matched rows
                    i = matchedRightRows.ContainsKey(row.GetHashCode());
                    if (!i)
                    {
                        Row padded = new RowBuilder(row.cz());

                        // Fill single null-valued record with NULL-values
                        for (int index = 0; index < columnOffset; index++)
                        {
                            padded.cA(cy.K);
                        }
                        System.Collections.Generic.IEnumerator<IEntry> cells = row.GetEnumerator();
                        try
                        {
                            while (cells.MoveNext())
                            {
                                IEntry cell = cells.Current;
                                padded.cA(cell);
                            }
                        }
                        finally
                        {
                            r = cells == null;
                            if (!r)
                            {
                                cells.Dispose();
                            }
                        }
                        rows.Add(padded);
                    }

                    row = FetchNext();
                }
            }
            finally
            {
                this.loopBuffer = savedBuffer;
            }

            // Set to null so that unmatched right rows are produced only once.
            matchedRightRows = null;
            return rows;
        }

        ///<summary>
        /// Collects the left rows that found no match, with NULL values for this table.
        ///</summary>
        ///<returns>Calculated result set.</returns>
        private ItemList<Row> CollectUnmatchedLeft()
        {
            ItemList<Row> rows = new ItemList<Row>();
            bool i = unmatchedLeftRows == null;
            if (i)
            {
                return rows;
            }

            using (ItemEnumerator<Row> enumerator = unmatchedLeftRows.Flatten().a())
            {
                while (enumerator.MoveNext())
                {
                    Row row = enumerator.get_Current();
                    rows.Add(Concatenate(row, null));
                }
            }

            // Both caches are dropped after one use, and later calls return an empty list.
            unmatchedLeftRows = null;
            matchedLeftRows = null;
            return rows;
        }

        // ------ Getters and setters
        ///<summary>
        /// Retrieves single result set of current table.
        ///</summary>
        ///<returns>Result set.</returns>
        public ItemList<Row> GetRows()
        {
            ItemList<Row> rows = resultRows;
            return rows;
        }

        /// <summary>
        /// Get this object as a row source.
        /// </summary>
        /// <returns>Row source.</returns>
        public IRowSource AsRowSource()
        {
            IRowSource source = this;
            return source;
        }

        ///<summary>
        /// Retrieves result set size.
        ///</summary>
        ///<returns>Result set size.</returns>
        public int GetRowCount()
        {
            int count = resultRows.e();
            return count;
        }

        ///<summary>
        /// Opens the result set of this table and prepares the join expressions.
        ///</summary>
        ///<param name="context">Query context.</param>
        ///<param name="startColumn">Number of columns of the preceding tables.</param>
        public void Initialize(QueryContext context, int startColumn)
        {
            // Check that column total count is actual
            ck.F(startColumn >= 0);
            IQueryProvider provider;
            ColumnInfo[] columns;

            bool t = resultContext == null;
            if (!t)
            {
                // Deregister previous context.
                Release();
            }

            // Do not select over(or)head for query loop-backs.
            context.EN(offset <= 0 ? limit : -1, -1);
            resultContext = CreateResultSet(commandContext, context, table, HasJoin());
            ck.F(!(resultContext == null));
            provider = context.mA();
            // Columns must be read before the next lines, which set columnCount and the offset
            // passed to the previous stage.
            columns = ReadColumns(provider);

            columnOffset = startColumn;
            columnCount = columns.Length;

            // Fetch all columns to build complete row set
            BindColumns(context, columns);

            t = previousStage == null;
            if (!t)
            {
                // Call until the very first (having null value for parent) result set.
                previousStage.Initialize(context, columnOffset + columnCount);
            }
            t = !joinType.Equals((JoinType.NONE));
            if (!t)
            {
                // Prepare expressions for join
                joinExpressions = context.mc();
                firstOperandIndex = context.mf();

                // HAVING is split before WHERE, but PrepareJoin numbers WHERE operands first.
                havingExpression = SplitExpressions(context.mm(), havingOperands);
                whereExpression = SplitExpressions(context.mB(), whereOperands);

                // This must happen before PrepareJoin binds parameters, so value expressions refer
                // to this table.
                BindInnermostTables(joinExpressions);

                // Prepare join operations
                PrepareJoin(provider);

                // Activate parallel tables if any
                parallelJoin = previousStage != null && previousStage.HasMorePages();
            }
            else
            {
                // Prepare cache
                PrepareCaches();
            }

            FindJoinCondition(context);

            columnFlags = context.Eg(table, columnOffset);
        }

        /// <summary>
        /// Looks up the join condition that refers to this table.
        /// </summary>
        /// <param name="context">Command context in which this query is called.</param>
        private void FindJoinCondition(QueryContext context)
        {
            JoinNode expression;
            ItemEnumerator<JoinNode> enumerator = context.mc().a();
            bool r;
            try
            {
                while (enumerator.MoveNext())
                {
                    expression = enumerator.get_Current();
                    // The match is the first distinct expression whose table alias equals this
                    // table's alias, ignoring case. Only the first one is used.
                    r = !expression.CheckDistinct() || StringUtil.CompareIgnoreCase(expression.GetTableAlias(), table.GetAlias()) != 0;
                    if (!r)
                    {
                        joinCondition = expression;
                        expression.BindParameters(context.mA());
                        return;
                    }
                }
            }
            finally
            {
                r = enumerator == null;
                if (!r)
                {
                    ((System.IDisposable)enumerator).Dispose();
                }
            }
        }

        /// <summary>
        /// Splits an expression list into its first expression and the operands that follow.
        /// </summary>
        /// <param name="expressions">Expression list.</param>
        /// <param name="operands">List that receives the operands.</param>
        /// <returns>First expression, or null.</returns>
        private JoinNode SplitExpressions(ItemList<JoinNode> expressions, ItemList<JoinNode> operands)
        {
            operands.Clear();
            bool n = expressions.e() <= 0;
            JoinNode first;
            if (!n)
            {
                // Index 0 is the expression itself; the rest are its operands. An empty list
                // yields null and no operands.
                for (int index = 1; index < expressions.e(); index++)
                {
                    operands.Add(expressions.cf(index));
                }
                first = expressions.cf(0);
            }
            else
            {
                first = null;
            }

            return first;
        }

        /// <summary>
        /// Checks whether there is any join in query.
        /// </summary>
        /// <returns>Any join found.</returns>
        private bool HasJoin()
        {
            bool joined = previousStage != null || !joinType.Equals((JoinType.NONE));
            return joined;
        }

        ///<summary>
        /// Reads the columns of the result set.
        ///</summary>
        ///<param name="provider">Query provider.</param>
        ///<returns>Columns of this table.</returns>
        private ColumnInfo[] ReadColumns(IQueryProvider provider)
        {
            ColumnInfo[] columns = ReadMetadata(resultContext, provider);
            return columns;
        }

        ///<summary>
        /// Binds the columns of this table to the query.
        ///</summary>
        ///<param name="context">Query context.</param>
        ///<param name="columns">Columns of this table.</param>
        private void BindColumns(QueryContext context, ColumnInfo[] columns)
        {
            BindColumnAliases(table, context, columns);
        }

        /// <summary>
        /// Binds the innermost expression of each join expression to this table.
        /// </summary>
        /// <param name="expressions">Join expressions.</param>
        private void BindInnermostTables(ItemList<JoinNode> expressions)
        {
            JoinNode expression, innermost, owner;
            using (ItemEnumerator<JoinNode> enumerator = expressions.a())
            {
                bool u;
                while (enumerator.MoveNext())
                {
                    // Top-level join
                    expression = enumerator.get_Current();
                    innermost = expression;
                    owner = expression.GetOwner();
                    while (owner != null)
                    {
                        innermost = owner;

                        // Find the most inner for the nested tables.
                        owner = innermost.GetOwner();
                    }
                    u = !(innermost is ValueExpression);
                    if (!u)
                    {
                        ((ValueExpression)(object)innermost).SetTable(table);
                    }
                }
            }
            return;
        }

        ///<summary>
        /// Assign the previous result set.
        ///</summary>
        ///<param name="stage">Previous result set.</param>
        public void SetNextStage(IJoinStage stage)
        {
            previousStage = stage;
        }

        /// <summary>
        /// Move to next page.
        /// </summary>
        /// <param name="onLargePage">On large result set.</param>
        /// <returns>Whether there is at least one more record fetched.</returns>
        public bool FetchPage(bool onLargePage)
        {
            largePage = onLargePage;

            int skip = 0;
            if (onLargePage)
            {
                // This counter includes the offset. Example: LIMIT 10 OFFSET 5 gives 15, and the
                // first 5 rows are then removed.
                rowsLeft = int.MaxValue;

                // A negative limit means no limit. The offset is then not skipped here.
                if (limit >= 0)
                {
                    rowsLeft = limit;
                    if (offset >= 0)
                    {
                        rowsLeft += offset;
                        skip = offset;
                    }
                }
            }

            // CollectRows returns the shared resultRows list. That is why this page variable shows
            // the rows from the nested FetchPage call below.
            ItemList<Row> page = this.CollectRows(null);

            while (skip > 0 && page != null && page.e() > 0)
            {
                while (skip > 0 && page.e() > 0)
                {
                    page.RemoveAt(0);
                    skip--;
                }

                if (skip == 0)
                {
                    return page.e() > 0;
                }

                // If the skipped rows used up the whole page, the next page is read. The false
                // argument keeps the counter and skip values.
                FetchPage(false);
            }

            bool fetched = page != null && page.e() > 0;
            return fetched;
        }

        /// <summary>
        /// Check whether there is any coming parallel Join left.
        /// </summary>
        /// <returns>Whether there is at least one parallel Join left.</returns>
        public bool HasMorePages()
        {
            // This is true only when every stage in the chain is a join with a positive nested
            // page size.
            bool more = (nestedPageSize > 0) && IsJoined() && ((previousStage == null) || previousStage.HasMorePages());
            return more;
        }

        public bool CanAdvance(bool reset)
        {
            bool previousAdvanced = false;
            bool advanced;
            if (previousStage != null)
            {
                // The previous stages advance first, like an odometer. This stage's buffer is
                // refilled only when they run out.
                previousAdvanced = previousStage.CanAdvance(reset);

                if (!previousAdvanced)
                {
                    if (reset)
                    {
                        return false;
                    }

                    // This refills this stage's buffer and rewinds the previous stages to pair
                    // with the new rows.
                    return IsJoined() && FillLoopBuffer(false) && previousStage.CanAdvance(true);
                }

                if (!reset)
                {
                    return true;
                }
            }

            // Simple and parallel joins (right or full parallel) are the same
            if (!IsJoined())
            {
                advanced = previousAdvanced;
            }
            else
            {
                // On reset, success is reported even if the refill is empty.
                advanced = FillLoopBuffer(reset) ? true : reset;
            }

            return advanced;
        }

        /// <summary>
        /// Whether this join is INNER, LEFT, RIGHT or FULL Join
        /// </summary>
        /// <returns>Is this join INNER, LEFT, RIGHT or FULL.</returns>
        private bool IsJoined()
        {
            bool joined = joinType.Equals((JoinType.INNER)) || joinType.Equals((JoinType.RIGHT)) || joinType.Equals((JoinType.LEFT)) || joinType.Equals((JoinType.FULL));
            return joined;
        }

        ///<summary>
        /// Fills the loop buffer with the next rows of this table.
        ///</summary>
        ///<param name="reset">Whether reading is to be restarted first.</param>
        ///<returns>Rows found.</returns>
        private bool FillLoopBuffer(bool reset)
        {
            OrderedRowSet buffer = this.loopBuffer;
            bool found = false;
            bool r = buffer == null;
            if (!r)
            {
                buffer.Clear();
            }
            else
            {
                buffer = new OrderedRowSet(nestedPageSize, columnFlags);
            }

            // Prevent applying previous Looped row...
            this.loopBuffer = null;
            r = !reset;
            if (!r)
            {
                ResetSource(null);
            }

            do
            {
                // Filling stops when TryAddRow returns false.
                r = buffer.TryAddRow(FetchNext());
            } while (r);

            this.loopBuffer = buffer;
            found = buffer.GetRowCount() > 0;
            return found;
        }

        /// <summary>
        /// Remove registrations before new fetch.
        /// </summary>
        public void Release()
        {
            // Clear query context
            CloseResult(resultContext);
            // This is set back to default so that Initialize does not close the result set twice.
            resultContext = default(TResultSet);

            // Clear results from "subordinate" queries
            bool c = previousStage == null;
            if (!c)
            {
                previousStage.Release();
            }
        }

        ///<summary>
        /// Retrieves total columns count.
        ///</summary>
        ///<returns>Total columns quantity for join expression.</returns>
        public int GetColumnCount2()
        {
            int count = GetColumnInfos().Length;
            return count;
        }

        /// <summary>
        /// Gets the result set columns.
        /// </summary>
        /// <returns>Result set columns.</returns>
        public ColumnInfo[] GetColumnInfos()
        {
            ItemList<ColumnInfo> list;
            // Update result set columns if there is no cached ones.
            if (columnInfos == null)
            {
                list = new ItemList<ColumnInfo>();
                int columnIndex = 0;
                // The result columns are computed once and cached. They are not rebuilt after
                // Initialize runs again.
                for (int index = 0; index < firstOperandIndex; index++)
                {
                    JoinNode expression = joinExpressions.cf(index);
                    JoinNode[] owners = expression.GetOwnersArray();
                    int ownerIndex = 0;
                    while (ownerIndex < owners.Length)
                    {
                        JoinNode owner = owners[ownerIndex];
                        ColumnInfo column = owner.GetColumnInfoAt(columnIndex);
                        ck.F(!(column == null));
                        list.Add(column);
                        columnIndex++;
                        ownerIndex++;
                    }
                }
                columnInfos = list.n(typeof(ColumnInfo));
            }
            return columnInfos;
        }

        ///<summary>
        /// Configure table's row position using generator of next keys.
        ///</summary>
        ///<param name="watcher">Key generator.</param>
        public void SetPageWatcher(INextPageWatcher watcher)
        {
            RegisterPageWatcher(resultContext, watcher);
            bool i = previousStage == null;
            if (!i)
            {
                previousStage.SetPageWatcher(watcher);
            }
        }

        ///<summary>
        /// Binds the column aliases of the given table to the query.
        ///</summary>
        ///<param name="source">Source table.</param>
        ///<param name="context">Query context.</param>
        ///<param name="columns">Columns of the table.</param>
        protected virtual void BindColumnAliases(SqlTable source, QueryContext context, ColumnInfo[] columns)
        {
            bool isQuery = source.GetQuery() != null;
            bool isNested = source.GetNestedJoin() != null;
            TypedHashtable<string, ColumnInfo> aliases = new TypedHashtable<string, ColumnInfo>();
            ColumnInfo[] b = columns;
            foreach (ColumnInfo column in b)
            {
                // Keys are lowercased. Nested joins key by name plus table alias, for example
                // "Title" with alias "t" becomes "title::t".
                string key = isQuery ? column.GetColumnAlias() : isNested ? column.GetColumnName() + "::" + column.GetTableAlias() : (column.GetColumnName());
                aliases.Put(key.ToLower(), column);
            }

            // Collect all tables involved in nested joins.
            ItemList<SqlTable> tables = new ItemList<SqlTable>();
            CollectNestedTables(tables, source);
            context.K(isQuery, isNested, tables, aliases, columns, columnOffset);
        }

        /// <summary>
        /// Scan queried table for all "inner" joins.
        /// </summary>
        /// <param name="tables">List to collect tables in.</param>
        /// <param name="source">Starting point.</param>
        private void CollectNestedTables(ItemList<SqlTable> tables, SqlTable source)
        {
            bool n = source.GetNestedJoin() == null;
            if (!n)
            {
                source = source.GetNestedJoin();
                // Append joined (inner) table
                tables.Add(source);
                // Each nested join must point to a joined table, or the walk down the chain cannot
                // continue.
                ck.n(!(source.GetJoin() == null), "Nested join isn't referring joined table");
                CollectNestedTables(tables, source.GetJoin().GetTable());
            }
            else
            {
                // nested (the most "nested") join.
                tables.Add(source);
            }
        }
    }
}

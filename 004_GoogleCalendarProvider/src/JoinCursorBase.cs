/*
 * Reads rows from one table's result, supplied by subclasses through the abstract hooks, and
 * either drives a query (JoinType.NONE) or joins its rows onto outer rows passed in by an earlier
 * cursor. Cursors form a chain through SetChain, and each JoinAll hands its joined rows to the
 * next cursor's JoinAll. SetLimits should precede Initialize, which opens the result, registers
 * columns and initializes the next cursor with the combined outer columns. On the driving cursor,
 * rows flow through ApplyOrdering into an order buffer, then FlushOrdered and GroupResults, under
 * a row budget that SetPrefetch derives from limit and offset. Joining cursors keep matched and
 * unmatched bookkeeping for outer-join padding, and may prefetch blocks of rows sized by
 * JoinTimingStats.
 */
using EvdeFen.Sql;
using System;
using System.Collections.Generic;

namespace GoogleCalendarProvider
{
    internal abstract class JoinCursorBase<TResult> : IJoinCursor, IChainedJoin
    {
        /// <summary>
        /// Row number handed to PageRow for each row read from the result. The first read after
        /// RestartScan gets 1.
        /// </summary>
        private int rowNumber;
        /// <summary>
        /// Result opened by OpenResult. It holds default(TResult) after ResetCursor until
        /// OpenCursor runs again.
        /// </summary>
        private TResult result;
        private EvdeFen.Sql.SqlTable table;
        private EvdeFen.Sql.JoinType joinType;
        /// <summary>
        /// First plan node with yd() true whose yn() matches this table's alias. JoinRows keeps a
        /// combined row only when this node yields JoinSentinel.H for it.
        /// </summary>
        private IJoinNode aliasFilter;
        /// <summary>
        /// Used as a set of tX() keys for outer rows that matched at least once, with matchMarker
        /// as every value. It exists only for LEFT, FULL and LEFT_ANTI.
        /// </summary>
        private Dictionary<int, object> matchedOuter;
        /// <summary>
        /// Set of tX() keys for inner rows that matched. It exists only for RIGHT and FULL, and
        /// CollectUnmatchedInner rescans the result against it.
        /// </summary>
        private Dictionary<int, object> matchedInner;
        /// <summary>
        /// Outer rows that have not matched yet. MarkMatched removes a row once it matches, so a
        /// row that matches a later inner row is never padded.
        /// </summary>
        private RowMap unmatchedOuter;
        /// <summary>
        /// Row count requested per block when the result has no paging support. It also sets the
        /// minimum fill that FillPrefetchBuffer aims for when starting over.
        /// </summary>
        private int fetchSize;
        private int batchLimit;
        /// <summary>
        /// Set by PrepareNodes when no sort key reports yO(). IsBatchFull then compares against
        /// int.MaxValue, so the driving cursor never stops for batch size.
        /// </summary>
        private bool unlimitedBatch;
        /// <summary>
        /// Set by SetPrefetch. JoinAll uses it to decide whether the driving scan restarts from its
        /// first row.
        /// </summary>
        private bool startOver;
        /// <summary>
        /// True when any select slot node reports yj(). That forces FlushOrdered onto its slower
        /// path, which calls yX on each slot.
        /// </summary>
        private bool needsSlotUpdate;
        /// <summary>
        /// True when the last JoinAll stopped mid-scan because of the row budget or a full batch.
        /// The next call then resumes instead of asking the chain whether to restart.
        /// </summary>
        private bool interrupted;
        /// <summary>
        /// True from a successful OpenCursor until the first NextRow. This stops NeedsReopen from
        /// reopening a result that has not been read yet.
        /// </summary>
        private bool justOpened;
        private JoinMap<IColumnNode, JoinRangeSpec> joinMap;
        private EvdeFen.Sql.ColumnInfo[] columns;
        private EvdeFen.Sql.ColumnInfo[] outerColumns;
        private SimpleList<IJoinNode> nodes;
        private IJoinNode havingNode;
        private SimpleList<IJoinNode> havingColumns;
        private IJoinNode groupNode;
        private SimpleList<IJoinNode> groupColumns;
        /// <summary>
        /// Number of leading plan nodes that are select columns, and -1 until Initialize. Nodes
        /// past this index are the conditions and keys that ApplyOrdering evaluates.
        /// </summary>
        private int selectCount;
        private int columnCount;
        private int outerColumnCount;
        private SimpleList<IJoinRow> results;
        private IChainedJoin next;
        private IOrderBuffer orderBuffer;
        private JoinGroupMap<JoinKeyValue, IJoinRow> groups;
        private EvdeFen.Sql.ColumnInfo[] outputColumns;
        private PrefetchBuffer prefetchBuffer;
        private bool chainPaging;
        /// <summary>
        /// When true, FlushOrdered pushes one all-null padded row through ApplyOrdering if the
        /// order buffer holds nothing, and then clears the flag.
        /// </summary>
        private bool emitEmptyAggregate;
        /// <summary>
        /// Row budget, where int.MaxValue means unlimited. LimitReached fires only at exactly 0.
        /// SetPrefetch sets it to limit plus offset, so the skipped rows are counted too.
        /// </summary>
        private int remainingRows;
        /// <summary>
        /// -1 means no limit. The same convention applies to rowOffset below.
        /// </summary>
        private int rowLimit;
        private int rowOffset;
        /// <summary>
        /// Created only for joining cursors, since only they reach FillPrefetchBuffer, the sole
        /// user of this object.
        /// </summary>
        private JoinCursorBase<TResult>.JoinTimingStats timing;
        private ExecutionPlan plan;

        protected abstract EvdeFen.Sql.ColumnInfo[] CreateColumns(TResult result, ExecutionPlan plan);
        protected abstract void ReleaseResult(TResult result);
        protected abstract TResult OpenResult(ExecutionPlan plan, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.ColumnInfo[] outerColumns, int mode);
        protected abstract void Rewind(TResult result);
        protected abstract IJoinRow ReadRow(TResult result, IJoinRow row);
        protected abstract int ReadRowCount(TResult result);
        protected abstract int ReadRowPosition(TResult result);
        protected abstract void AttachPageWatcher(TResult result, EvdeFen.Sql.INextPageWatcher watcher);

        /// <summary>
        /// Defaults leave the cursor without a result, without limits and with a 100-row fetch
        /// size. Initialize must run before any fetching.
        /// </summary>
        protected JoinCursorBase(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.JoinType joinType)
        {
            rowNumber = 0;
            this.result = default(TResult);
            this.table = null;
            this.fetchSize = 100;
            this.needsSlotUpdate = false;
            this.interrupted = false;
            this.havingColumns = new SimpleList<IJoinNode>();
            this.groupColumns = new SimpleList<IJoinNode>();
            this.selectCount = -1;
            this.results = new SimpleList<IJoinRow>();
            this.chainPaging = false;
            this.emitEmptyAggregate = false;
            this.remainingRows = int.MaxValue;
            this.rowLimit = -1;
            this.rowOffset = -1;
            this.unlimitedBatch = false;
            this.table = table;
            this.joinType = joinType;
            // Both CanFetchMore branches that call FillPrefetchBuffer first check IsJoin, so a
            // driving cursor never needs timing data.
            if (this.IsJoin())
                this.timing = new JoinCursorBase<TResult>.JoinTimingStats();
        }

        private bool LimitReached()
        {
            return this.remainingRows == 0;
        }

        /// <summary>
        /// Rows that go into the order buffer or the group map are not counted yet, because
        /// flushing or grouping may still drop or merge them. ApplyOrdering passes (true, true) and
        /// counts only when neither exists. FlushOrdered passes (false, true) and counts unless
        /// grouping follows. GroupResults passes (false, false) and always counts. For example,
        /// with an order buffer and no groups, a row is counted once, at flush time.
        /// </summary>
        private void DecrementRemaining(bool ordered, bool grouped)
        {
            if (this.orderBuffer != null && ordered)
                return;
            if (this.groups != null && grouped)
                return;
            if (this.remainingRows > 0)
                --this.remainingRows;
        }

        /// <summary>
        /// Compares K() of the shared results list against batchLimit, or against int.MaxValue when
        /// the batch is unlimited.
        /// </summary>
        private bool IsBatchFull()
        {
            return this.GetResults().K() >= (this.unlimitedBatch ? int.MaxValue : this.batchLimit);
        }

        /// <summary>
        /// For the driving cursor this wraps the single row it is given, or returns null at the end
        /// of the scan. For a joining cursor it is one nested-loop pass. Starting with inner, it
        /// pulls every remaining row through NextRow, combines each with outer and keeps the ones
        /// the alias filter accepts. The whole inner side is consumed for each outer row.
        /// </summary>
        private SimpleList<IJoinRow> JoinRows(IJoinRow outer, IJoinRow inner)
        {
            Check.f(this.joinType == EvdeFen.Sql.JoinType.NONE || outer != null);
            if (this.joinType == EvdeFen.Sql.JoinType.NONE)
            {
                if (inner == null)
                    return null;
                SimpleList<IJoinRow> single = new SimpleList<IJoinRow>();
                single.Add(inner);
                return single;
            }
            SimpleList<IJoinRow> joined = new SimpleList<IJoinRow>();
            for (; inner != null; inner = this.NextRow())
            {
                IJoinRow combined = this.CombineRows(outer, inner);
                if (this.aliasFilter == null || this.aliasFilter.yA(combined).Equals(JoinSentinel.H))
                {
                    joined.Add(combined);
                    this.MarkMatched(outer, inner);
                }
            }
            // An outer row with no kept combination is recorded, so CollectRemaining can pad it
            // later, unless an earlier pass already matched it.
            if (joined.K() == 0)
                this.MarkUnmatched(outer);
            // LEFT_ANTI still records matches so that only never-matched outer rows come back,
            // padded, through CollectRemaining. Its direct join output is dropped.
            if (this.joinType == EvdeFen.Sql.JoinType.LEFT_ANTI)
                joined.Clear();
            return joined;
        }

        /// <summary>
        /// Starts from tA() on the non-null side. A missing right side adds columnCount FillMode.y
        /// values through ym, one per column of this table. A missing left side adds
        /// outerColumnCount values through yn for the outer columns. When both sides are present,
        /// right is passed to yW.
        /// </summary>
        private IJoinRow CombineRows(IJoinRow left, IJoinRow right)
        {
            int index;
            if (right == null)
            {
                left = left.tA();
                for (index = 0; index < this.columnCount; ++index)
                    left.ym(FillMode.y);
            }
            else if (left == null)
            {
                left = right.tA();
                for (index = 0; index < this.outerColumnCount; ++index)
                    left.yn(FillMode.y);
            }
            else
            {
                left = left.tA();
                left.yW(right);
            }
            return left;
        }

        /// <summary>
        /// When a prefetch buffer is attached, restarting goes through D(outer) and the result is
        /// not touched. Otherwise the result is reopened if needed, rewound, and row numbering
        /// resets, so the next PageRow gets 1.
        /// </summary>
        private void RestartScan(IJoinRow outer)
        {
            try
            {
                if (this.prefetchBuffer != null)
                {
                    this.prefetchBuffer.D(outer);
                    return;
                }
                if (this.NeedsReopen())
                    this.OpenCursor();
                this.Rewind(this.result);
                this.rowNumber = 0;
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        private IJoinRow NextRow()
        {
            try
            {
                if (this.prefetchBuffer != null)
                    return this.prefetchBuffer.J();
                // Clearing the flag means a later RestartScan will move to the first page or
                // reopen rather than assume a fresh result.
                this.justOpened = false;
                return this.ReadRow(this.result, new PageRow(++this.rowNumber));
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        private bool SupportsPaging()
        {
            // TResult is generic, so the cast goes through object. The `is` test runs first, so
            // the cast only happens when it matches.
            return this.result is EvdeFen.Sql.IPageResult && ((EvdeFen.Sql.IPageResult)(object)this.result).IsPagingSupport();
        }

        private bool NeedsReopen()
        {
            // No reopen right after opening. Otherwise a paging result that MoveToFirstPage can
            // rewind is reused, and anything else is reopened. MoveToFirstPage is only called when
            // the first two tests allow it.
            return !this.justOpened && (!this.SupportsPaging() || !((EvdeFen.Sql.IPageResult)(object)this.result).MoveToFirstPage());
        }

        /// <summary>
        /// Falls back to 1 when paging is unsupported or the result reports a size of 0 or less.
        /// FillPrefetchBuffer therefore always has a positive page count to start from.
        /// </summary>
        private int CurrentCacheSize()
        {
            if (this.SupportsPaging())
            {
                int size = ((EvdeFen.Sql.IPageResult)(object)this.result).GetCacheSize();
                if (size > 0)
                    return size;
            }
            return 1;
        }

        private void SetCacheSize(int size)
        {
            if (!this.SupportsPaging())
                return;
            ((EvdeFen.Sql.IPageResult)(object)this.result).SetCacheSize(size);
        }

        /// <summary>
        /// Returns -1 without calling ReadRowCount when the result does not support paging.
        /// </summary>
        private int GetRowCount()
        {
            int count;
            try
            {
                if (!this.SupportsPaging())
                    return -1;
                count = this.ReadRowCount(this.result);
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return count;
        }

        /// <summary>
        /// Also -1 without paging. FillPrefetchBuffer and CollectUnmatchedInner treat 0 or less as
        /// no more pages.
        /// </summary>
        private int GetRowPosition()
        {
            int position;
            try
            {
                if (!this.SupportsPaging())
                    return -1;
                position = this.ReadRowPosition(this.result);
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return position;
        }

        /// <summary>
        /// Runs one JoinRows pass and, when it yields rows, sends them through the next cursor. The
        /// copy is needed because next.JoinAll returns that cursor's own results list, which it
        /// clears on its next JoinAll call.
        /// </summary>
        private SimpleList<IJoinRow> FetchJoined(IJoinRow outer, bool restart)
        {
            if (restart)
                this.RestartScan(outer);
            IJoinRow first = this.NextRow();
            SimpleList<IJoinRow> joined = this.JoinRows(outer, first);
            if (joined != null && joined.K() != 0)
            {
                SimpleList<IJoinRow> chained = new SimpleList<IJoinRow>();
                chained.AddRange(this.next == null ? joined : this.next.JoinAll(joined));
                return chained;
            }
            return joined;
        }

        /// <summary>
        /// Returns rows untouched when the plan has no nodes. Otherwise it evaluates the non-select
        /// nodes from last to selectCount. Nodes with yE() or yi() give the sort key and are bound
        /// to the order buffer. The other nodes, except yd() ones, are conditions that must yield
        /// JoinSentinel.H unless force is set. With an order buffer, rows go into the buffer and
        /// the returned list stays empty.
        /// </summary>
        private SimpleList<IJoinRow> ApplyOrdering(SimpleList<IJoinRow> rows, bool force)
        {
            if (this.nodes.get_Count() == 0)
                return rows;
            SimpleList<IJoinRow> output = new SimpleList<IJoinRow>();
            ItemEnumerator<IJoinRow> enumerator = rows.L();
            try
            {
                while (enumerator.MoveNext())
                {
                    IJoinRow row = enumerator.get_Current();
                    // Stops consuming input once the budget hits zero, which only happens here
                    // when no order buffer or groups hold the rows back.
                    if (this.LimitReached())
                        break;
                    IJoinKey key = null;
                    bool accepted = true;
                    for (int index = this.nodes.get_Count() - 1; index >= this.selectCount && accepted; --index)
                    {
                        IJoinNode node = this.nodes.get_Item(index);
                        if (!node.yd())
                        {
                            IColumnAliasable value = node.yA(row);
                            if (node.yE() || node.yi())
                            {
                                key = (IJoinKey)value;
                                node.yP(this.orderBuffer);
                            }
                            else
                            {
                                Check.f(value is JoinSentinel);
                                accepted = force || value.Equals(JoinSentinel.H);
                            }
                        }
                    }
                    if (!accepted)
                        continue;
                    IJoinRow target = null;
                    SimpleList<object[]> pending = null;
                    if (this.orderBuffer != null)
                    {
                        // A row without a sort key gets one record under a null key. A keyed row
                        // gets one record for each value yu returns, starting with yu(true) and
                        // then calling yu(false) until null. The entries are kept in pending so
                        // each record is filled under its own part.
                        if (key == null)
                        {
                            IJoinRecord record = new JoinRecord(row.tR(), true, key);
                            this.orderBuffer.Ay(key, record);
                            target = record;
                        }
                        else
                        {
                            for (IJoinKey part = key.yu(true); part != null; part = key.yu(false))
                            {
                                if (pending == null)
                                    pending = new SimpleList<object[]>();
                                IJoinRecord record = new JoinRecord(row.tR(), true, part);
                                this.orderBuffer.Ay(part, record);
                                object[] entry = new object[2];
                                entry[0] = part;
                                entry[1] = record;
                                pending.Add(entry);
                                target = record;
                            }
                        }
                        // The key produced no parts, so nothing was buffered and the row is
                        // skipped entirely.
                        if (target == null)
                            continue;
                    }
                    else
                    {
                        // Without an order buffer, the row is emitted directly as a fresh PageRow
                        // carrying tR().
                        target = new PageRow(row.tR());
                        output.Add(target);
                    }
                    if (key != null && pending != null)
                    {
                        ItemEnumerator<object[]> entries = pending.L();
                        try
                        {
                            while (entries.MoveNext())
                            {
                                object[] entry = entries.get_Current();
                                key = (IJoinKey)entry[0];
                                target = (IJoinRow)entry[1];
                                this.FillRow(row, target, key, force);
                            }
                        }
                        finally
                        {
                            if (entries != null)
                                entries.Dispose();
                        }
                    }
                    else
                        this.FillRow(row, target, key, force);
                    this.DecrementRemaining(true, true);
                }
            }
            finally
            {
                if (enumerator != null)
                    enumerator.Dispose();
            }
            return output;
        }

        /// <summary>
        /// Writes the select columns, then the group columns starting at selectCount, then the
        /// having columns after those. The positions match those that PrepareNodes assigns through
        /// yR. For example, with 3 select, 2 group and 1 having column, the record holds select
        /// columns at 0 to 2, group at 3 to 4 and having at 5. FlushOrdered strips index 5 and
        /// GroupResults then strips 4 and 3.
        /// </summary>
        private void FillRow(IJoinRow source, IJoinRow target, IJoinKey key, bool force)
        {
            this.FillColumns(source, target, this.nodes, this.selectCount, 0, this.orderBuffer, key, force);
            this.FillColumns(source, target, this.groupColumns, this.groupColumns.K(), this.selectCount, this.orderBuffer, key, force);
            this.FillColumns(source, target, this.havingColumns, this.havingColumns.K(), this.selectCount + this.groupColumns.K(), this.orderBuffer, key, force);
        }

        private void FillColumns(
          IJoinRow source,
          IJoinRow target,
          SimpleList<IJoinNode> list,
          int count,
          int offset,
          IOrderBuffer buffer,
          IJoinKey key,
          bool force)
        {
            // For slot nodes, the buffer entry for the key from qP is handed to RO together with
            // the absolute column index, index + offset. The node's value for source is then added
            // to target through ym.
            for (int index = 0; index < count; ++index)
            {
                IJoinNode node = list.get_Item(index);
                if (node.yb())
                    ((IJoinSlot)node).RO(buffer.qP(key), index + offset, force);
                target.ym(node.yA(source));
            }
        }

        /// <summary>
        /// Only the head keeps limit and offset, because they apply to the final rows. Downstream
        /// cursors get -1 for both but share the batch and page sizes.
        /// </summary>
        public void SetLimits(int limit, int offset, int maxBatch, int pageSize)
        {
            this.rowLimit = limit;
            this.rowOffset = offset;
            this.batchLimit = maxBatch;
            this.fetchSize = pageSize;
            Check.f(this.batchLimit >= 10);
            if (this.next == null)
                return;
            this.next.SetLimits(-1, -1, maxBatch, pageSize);
        }

        public SimpleList<IJoinRow> JoinAll(SimpleList<IJoinRow> outerRows)
        {
            // Every call reuses and clears the same list, so callers that keep rows across calls
            // must copy them, as FetchJoined does.
            this.results.Clear();
            if (this.LimitReached())
                return this.GetResults();
            // For the driving cursor, the inner loop scans driving rows into the results until the
            // budget runs out or the batch fills. When the chain pages in blocks, it rescans for
            // each new downstream block. FlushOrdered then decides whether the round produced
            // output, and the outer loop repeats while it returns false.
            if (this.joinType == EvdeFen.Sql.JoinType.NONE)
            {
                bool restart = this.startOver;
                // When resuming after a completed round, CanFetchMore loads the downstream chain's
                // next block. Its answer decides whether the driving scan restarts, so every
                // driving row meets the newly loaded block.
                if (this.chainPaging && !this.interrupted)
                    restart = this.CanFetchMore(this.startOver);
                do
                {
                    this.interrupted = false;
                    do
                    {
                        SimpleList<IJoinRow> batch = this.FetchJoined(null, restart);
                        while (batch != null)
                        {
                            this.GetResults().AddRange(this.ApplyOrdering(batch, false));
                            // Only the driving cursor stops for a full batch. A joining cursor
                            // must finish each outer row's pass.
                            if (this.LimitReached() || !this.IsJoin() && this.IsBatchFull())
                            {
                                this.interrupted = true;
                                break;
                            }
                            batch = this.FetchJoined(null, false);
                        }
                        // A full pass is followed by a restart for the next downstream block. An
                        // interrupted pass resumes where it stopped on the next call.
                        restart = !this.interrupted;
                    } while (this.chainPaging && !this.IsBatchFull() && !this.LimitReached() && this.CanFetchMore(false));
                    // Once the driving rows produce nothing, padded unmatched rows from the
                    // chain's outer joins are collected and run through the same ordering and
                    // conditions.
                    if (this.GetResults().K() == 0)
                        this.GetResults().AddRange(this.ApplyOrdering(this.CollectRemaining(), false));
                } while (!this.FlushOrdered(!this.interrupted));
                this.GroupResults();
            }
            else
            {
                // A joining cursor rescans its inner side from the start for every outer row it
                // receives.
                ItemEnumerator<IJoinRow> enumerator = outerRows.L();
                try
                {
                    while (enumerator.MoveNext())
                        this.GetResults().AddRange(this.FetchJoined(enumerator.get_Current(), true));
                }
                finally
                {
                    if (enumerator != null)
                        enumerator.Dispose();
                }
            }
            return this.GetResults();
        }

        /// <summary>
        /// Pads this cursor's unmatched outer rows and then its unmatched inner rows. Those rows
        /// are sent through the rest of the chain so downstream tables join or pad them too, and
        /// downstream leftovers are appended last.
        /// </summary>
        public SimpleList<IJoinRow> CollectRemaining()
        {
            SimpleList<IJoinRow> remaining = new SimpleList<IJoinRow>();
            remaining.AddRange(this.CollectUnmatchedOuter());
            remaining.AddRange(this.CollectUnmatchedInner());
            SimpleList<IJoinRow> rows = remaining;
            if (this.next != null)
            {
                SimpleList<IJoinRow> chained = new SimpleList<IJoinRow>();
                if (rows.K() > 0)
                {
                    // A paging joining cursor pushes the rows through every block that the next
                    // cursor can load, not only the block currently buffered.
                    bool more = this.IsJoin() && this.next.CanFetchMore(true);
                    do
                    {
                        chained.AddRange(this.next.JoinAll(rows));
                    } while (more && this.next.CanFetchMore(false));
                }
                chained.AddRange(this.next.CollectRemaining());
                rows = chained;
            }
            return rows;
        }

        /// <summary>
        /// Adds one NullColumnValue per column of this table and recurses down the chain. A
        /// PageRow(0) passed in at the head comes back with a null for every chained column.
        /// </summary>
        public IJoinRow PadRow(IJoinRow row)
        {
            for (int i = 0; i < this.columnCount; i++)
            {
                row.ym(new NullColumnValue(null));
            }
            return this.next == null ? row : this.next.PadRow(row);
        }

        /// <summary>
        /// Binds each node to the plan and counts slot nodes, sort keys (with those reporting yO())
        /// and order keys. Group and having columns then get positions after the select columns. An
        /// order buffer is created only when slots or keys exist.
        /// </summary>
        private void PrepareNodes()
        {
            int slotCount = 0;
            int sortKeyCount = 0;
            int limitedSortKeyCount = 0;
            int orderKeyCount = 0;
            ItemEnumerator<IJoinNode> enumerator = this.nodes.L();
            try
            {
                while (enumerator.MoveNext())
                {
                    IJoinNode node = enumerator.get_Current();
                    node.yh(this.plan);
                    if (node.yb())
                    {
                        ++slotCount;
                        this.needsSlotUpdate = this.needsSlotUpdate || ((IJoinSlot)node).yj();
                    }
                    if (node.yE())
                    {
                        ++sortKeyCount;
                        if (node.yO())
                            ++limitedSortKeyCount;
                    }
                    if (node.yi())
                        ++orderKeyCount;
                }
            }
            finally
            {
                if (enumerator != null)
                    enumerator.Dispose();
            }
            // Positions start after the select columns, in the order FillRow writes group and then
            // having columns.
            int position = this.selectCount;
            if (this.groupNode != null)
            {
                this.groups = new JoinResultMap<JoinKeyValue, IJoinRow>();
                enumerator = this.groupColumns.L();
                try
                {
                    while (enumerator.MoveNext())
                    {
                        IJoinNode node = enumerator.get_Current();
                        node.yR(position++);
                    }
                }
                finally
                {
                    if (enumerator != null)
                        enumerator.Dispose();
                }
                this.groupNode.yh(this.plan);
            }
            if (this.havingNode != null)
            {
                enumerator = this.havingColumns.L();
                try
                {
                    while (enumerator.MoveNext())
                    {
                        IJoinNode node = enumerator.get_Current();
                        node.yR(position++);
                        if (node.yb())
                            ++slotCount;
                    }
                }
                finally
                {
                    if (enumerator != null)
                        enumerator.Dispose();
                }
                this.havingNode.yh(this.plan);
            }
            if (slotCount > 0 || sortKeyCount > 0 || orderKeyCount > 0)
            {
                this.unlimitedBatch = limitedSortKeyCount == 0;
                // Evaluates to a throw when at least one sort key reports yO() and at least one
                // order key exists.
                if (!(this.unlimitedBatch || orderKeyCount <= 0))
                    throw new System.Exception("ORDER BY cannot be used in this expression.");
                this.orderBuffer = new OrderBuffer();
            }
            // True only with slot nodes and no sort keys, so a query of that shape still yields
            // one row after reading nothing.
            this.emitEmptyAggregate = slotCount > 0 && sortKeyCount == 0;
        }

        /// <summary>
        /// RIGHT and FULL track matched inner rows. LEFT, FULL and LEFT_ANTI track outer rows.
        /// </summary>
        private void PrepareOuterJoin()
        {
            if (this.joinType == EvdeFen.Sql.JoinType.RIGHT || this.joinType == EvdeFen.Sql.JoinType.FULL)
                this.matchedInner = new Dictionary<int, object>();
            if (this.joinType == EvdeFen.Sql.JoinType.LEFT || this.joinType == EvdeFen.Sql.JoinType.FULL || this.joinType == EvdeFen.Sql.JoinType.LEFT_ANTI)
            {
                this.unmatchedOuter = new RowMap();
                this.matchedOuter = new Dictionary<int, object>();
            }
        }

        /// <summary>
        /// Drains the order buffer into the results. Records flagged by qE() are held back unless
        /// complete is true. It returns false when it emitted nothing and is not complete, and
        /// JoinAll then fetches more. The finally block hands qR the keys of the emitted records,
        /// or null when complete.
        /// </summary>
        private bool FlushOrdered(bool complete)
        {
            // An empty buffer still produces one forced, fully padded row when emitEmptyAggregate
            // is set, so slots evaluate over no input. Without that flag the flush is done.
            if (this.orderBuffer == null || this.orderBuffer.qb())
            {
                if (!this.emitEmptyAggregate)
                    return true;
                IJoinRow padded = this.PadRow(new PageRow(0));
                SimpleList<IJoinRow> single = new SimpleList<IJoinRow>();
                single.Add(padded);
                this.ApplyOrdering(single, true);
            }
            this.emitEmptyAggregate = false;
            // With an order buffer, ApplyOrdering put nothing in the results, so clearing here
            // loses no rows.
            this.GetResults().Clear();
            SimpleList<IJoinKey> keys = new SimpleList<IJoinKey>();
            try
            {
                // The fast path copies records straight out when no slot needs updating and there
                // is no having or group clause.
                if (!this.needsSlotUpdate && this.havingNode == null && this.groupNode == null)
                {
                    System.Collections.Generic.IEnumerator<IJoinRecord> enumerator = null;
                    try
                    {
                        enumerator = this.orderBuffer.qq().GetEnumerator();
                        while (enumerator.MoveNext())
                        {
                            IJoinRecord record = enumerator.Current;
                            if (record.qE() && !complete)
                                continue;
                            if (this.LimitReached())
                            {
                                // The assignment matters because the finally block reads complete,
                                // so reaching the limit hands qR null.
                                complete = true;
                                return true;
                            }
                            keys.Add(record.qO());
                            this.GetResults().Add(record);
                            this.DecrementRemaining(false, true);
                        }
                        return complete || this.GetResults().K() > 0;
                    }
                    finally
                    {
                        if (enumerator != null)
                            enumerator.Dispose();
                    }
                }

                System.Collections.Generic.IEnumerator<IJoinRecord> records = this.orderBuffer.qq().GetEnumerator();
                try
                {
                    while (records.MoveNext())
                    {
                        IJoinRecord record = records.Current;
                        if (record.qE() && !complete)
                            continue;
                        if (this.LimitReached())
                        {
                            complete = true;
                            return true;
                        }
                        keys.Add(record.qO());
                        // Slot nodes among the select columns are given the finished record
                        // through yX before the having test.
                        for (int index = 0; index < this.selectCount; ++index)
                        {
                            IJoinNode node = this.nodes.get_Item(index);
                            if (node.yb())
                                node.yX(record);
                        }
                        if (this.havingNode == null)
                        {
                            this.GetResults().Add(record);
                            this.DecrementRemaining(false, true);
                            continue;
                        }
                        // A record that passes the having node has its trailing having columns
                        // removed. Group columns, if any, are then the last columns, ready for
                        // GroupResults.
                        if (this.havingNode.yX(record).Equals(JoinSentinel.H))
                        {
                            int toRemove = this.havingColumns.K();
                            for (int index = record.Count - 1; index >= 0 && toRemove > 0; --index)
                            {
                                record.RemoveAt(index);
                                --toRemove;
                            }
                            this.GetResults().Add(record);
                            this.DecrementRemaining(false, true);
                        }
                    }
                    return complete || this.GetResults().K() > 0;
                }
                finally
                {
                    if (records != null)
                        records.Dispose();
                }
            }
            finally
            {
                this.orderBuffer.qR(complete ? null : keys);
            }
        }

        /// <summary>
        /// Computes each row's group key through groupNode.yX, removes the trailing group columns
        /// and files the row with As. It then emits the group map's rows up to the budget. The map
        /// is cleared even when this throws, so no groups carry into the next call.
        /// </summary>
        private void GroupResults()
        {
            if (this.groupNode == null)
                return;
            try
            {
                ItemEnumerator<IJoinRow> rows = this.GetResults().L();
                try
                {
                    while (rows.MoveNext())
                    {
                        IJoinRow row = rows.get_Current();
                        KeyedRowSet groupKey = (KeyedRowSet)this.groupNode.yX(row);
                        int toRemove = this.groupColumns.K();
                        // Removes groupColumns.K() columns from the end. For example, a 5-column
                        // row with 2 group columns keeps columns 0 to 2.
                        for (int index = row.Count - 1; index >= 0 && toRemove > 0; --index)
                        {
                            row.RemoveAt(index);
                            --toRemove;
                        }
                        this.groups.As(groupKey, row);
                    }
                }
                finally
                {
                    if (rows != null)
                        rows.Dispose();
                }
                this.GetResults().Clear();

                System.Collections.Generic.IEnumerator<IJoinRow> enumerator = null;
                try
                {
                    enumerator = this.groups.qq().GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        IJoinRow row = enumerator.Current;
                        if (this.LimitReached())
                            break;
                        this.GetResults().Add(row);
                        this.DecrementRemaining(false, false);
                    }
                }
                finally
                {
                    if (enumerator != null)
                        enumerator.Dispose();
                }
            }
            finally
            {
                this.groups.Clear();
            }
        }

        /// <summary>
        /// The ContainsKey checks are needed because Dictionary.Add throws on a duplicate key, and
        /// one row can match many times.
        /// </summary>
        private void MarkMatched(IJoinRow outer, IJoinRow inner)
        {
            int key;
            if (this.matchedInner != null)
            {
                key = inner.tX();
                if (!this.matchedInner.ContainsKey(key))
                    this.matchedInner.Add(key, JoinCursorBase<TResult>.matchMarker);
            }
            if (this.matchedOuter == null)
                return;
            key = outer.tX();
            if (!this.matchedOuter.ContainsKey(key))
                this.matchedOuter.Add(key, JoinCursorBase<TResult>.matchMarker);
            if (this.unmatchedOuter == null)
                return;
            this.unmatchedOuter.Remove(key);
        }

        /// <summary>
        /// An outer row is recorded as unmatched only if no earlier pass matched it. RowMap.M
        /// stores it under its tX() key.
        /// </summary>
        private void MarkUnmatched(IJoinRow outer)
        {
            if (this.unmatchedOuter == null)
                return;
            int key = outer.tX();
            if (this.matchedOuter.ContainsKey(key))
                return;
            this.unmatchedOuter.M(key, outer);
        }

        /// <summary>
        /// Rescans the inner result directly, with the prefetch buffer detached and restored in
        /// finally, and pads each row never matched. With prefetching, the cache size drops to 1
        /// and pages are walked while GetRowPosition stays above 0. Setting matchedInner to null
        /// makes a second call return an empty list.
        /// </summary>
        private SimpleList<IJoinRow> CollectUnmatchedInner()
        {
            SimpleList<IJoinRow> unmatched = new SimpleList<IJoinRow>();
            if (this.matchedInner == null)
                return unmatched;
            PrefetchBuffer saved = this.prefetchBuffer;
            this.prefetchBuffer = null;
            try
            {
                this.RestartScan(null);
                if (saved != null)
                {
                    this.SetCacheSize(1);
                    this.GetRowCount();
                }
                do
                {
                    for (IJoinRow row = this.NextRow(); row != null; row = this.NextRow())
                    {
                        if (this.matchedInner.ContainsKey(row.tX()))
                            continue;
                        unmatched.Add(this.CombineRows(null, row));
                    }
                } while (saved != null && this.GetRowPosition() > 0);
            }
            finally
            {
                this.prefetchBuffer = saved;
            }
            this.matchedInner = null;
            return unmatched;
        }

        /// <summary>
        /// Pads each stored unmatched outer row with this table's columns. Both outer maps are then
        /// dropped, so later calls return nothing.
        /// </summary>
        private SimpleList<IJoinRow> CollectUnmatchedOuter()
        {
            SimpleList<IJoinRow> unmatched = new SimpleList<IJoinRow>();
            if (this.unmatchedOuter == null)
                return unmatched;
            ItemEnumerator<IJoinRow> enumerator = this.unmatchedOuter.qz().L();
            try
            {
                while (enumerator.MoveNext())
                {
                    IJoinRow row = enumerator.get_Current();
                    unmatched.Add(this.CombineRows(row, null));
                }
            }
            finally
            {
                if (enumerator != null)
                    enumerator.Dispose();
            }
            this.unmatchedOuter = null;
            this.matchedOuter = null;
            return unmatched;
        }

        public SimpleList<IJoinRow> GetResults()
        {
            return this.results;
        }

        public IJoinCursor AsInterface()
        {
            return this;
        }

        public int GetResultCount()
        {
            return this.results.K();
        }

        /// <summary>
        /// Initializes in a fixed order: limits to the plan, open the result, load and register
        /// columns, then initialize the next cursor. For example, 2 outer columns and 3 own columns
        /// give the next cursor outerColumnCount 5 and a 5-entry array. The driving cursor then
        /// prepares nodes; a joining cursor prepares match tracking and its join map.
        /// </summary>
        public void Initialize(ExecutionPlan plan, int outerColumnCount, EvdeFen.Sql.ColumnInfo[] outerColumns)
        {
            Check.f(outerColumnCount >= 0);
            this.plan = plan;
            this.outerColumns = outerColumns;
            this.outerColumnCount = outerColumnCount;
            this.plan.hG(this.rowLimit, this.rowOffset);
            this.OpenCursor();
            Check.f(!object.ReferenceEquals(this.result, null));
            this.columns = this.LoadColumns();
            this.columnCount = this.columns.Length;
            this.RegisterColumnAliases();
            if (this.next != null)
            {
                int outerLength = this.outerColumns == null ? 0 : this.outerColumns.Length;
                int ownLength = this.columns.Length;
                EvdeFen.Sql.ColumnInfo[] columnInfoArray = new EvdeFen.Sql.ColumnInfo[outerLength + ownLength];
                for (int index = 0; index < outerLength; ++index)
                    columnInfoArray[index] = this.outerColumns[index];
                for (int index = 0; index < ownLength; ++index)
                    columnInfoArray[outerLength + index] = this.columns[index];
                this.next.Initialize(this.plan, this.outerColumnCount + this.columnCount, columnInfoArray);
            }
            if (this.joinType == EvdeFen.Sql.JoinType.NONE)
            {
                this.nodes = this.plan.tt();
                this.BindScope();
                this.selectCount = this.plan.tb();
                // The first having entry becomes the condition node and the rest become having
                // columns. The group entries are split the same way.
                this.havingNode = this.SplitFirst(this.plan.tq(), this.havingColumns);
                this.groupNode = this.SplitFirst(this.plan.td(), this.groupColumns);
                this.BindTableBinders(this.nodes);
                this.PrepareNodes();
                // Block-wise restarts in JoinAll apply only when every downstream cursor is a
                // joining cursor.
                this.chainPaging = this.next != null && this.next.HasPagingChain();
            }
            else
            {
                this.PrepareOuterJoin();
                this.joinMap = this.plan.hF(this.table, this.outerColumnCount);
            }
            this.BindAliasFilter();
        }

        /// <summary>
        /// Any open result is released first, without cascading. The plan's mode is kept when it is
        /// schema-only; otherwise it becomes 16 for joining cursors and 0 for the driving cursor.
        /// </summary>
        private void OpenCursor()
        {
            if (!object.ReferenceEquals(this.result, null))
                this.ResetCursor(false);
            int mode = this.plan.tE().qF();
            if (!ExecutionModes.IsSchemaOnly(mode))
                mode = this.UsesJoinMode() ? 16 : 0;
            TResult opened = this.OpenResult(this.plan, this.table, this.outerColumns, mode);
            // Set only for a non-null result, so NeedsReopen can skip an immediate reopen.
            this.justOpened = !object.ReferenceEquals(opened, null);
            this.result = opened;
        }

        /// <summary>
        /// Takes the first matching node only, where FunctionNameComparer.c returning 0 counts as a
        /// match. Without one, JoinRows keeps every combination.
        /// </summary>
        private void BindAliasFilter()
        {
            ItemEnumerator<IJoinNode> enumerator = this.plan.tt().L();
            try
            {
                while (enumerator.MoveNext())
                {
                    IJoinNode node = enumerator.get_Current();
                    if (node.yd() && FunctionNameComparer.c(node.yn(), this.table.GetAlias()) == 0)
                    {
                        this.aliasFilter = node;
                        node.yh(this.plan);
                        return;
                    }
                }
            }
            finally
            {
                if (enumerator != null)
                    enumerator.Dispose();
            }
        }

        /// <summary>
        /// For example, [A, B, C] returns A and leaves rest as [B, C]. An empty source returns null
        /// and leaves rest empty.
        /// </summary>
        private IJoinNode SplitFirst(SimpleList<IJoinNode> source, SimpleList<IJoinNode> rest)
        {
            rest.Clear();
            if (source.K() <= 0)
                return null;
            for (int index = 1; index < source.K(); ++index)
                rest.Add(source.yO(index));
            return source.yO(0);
        }

        private bool UsesJoinMode()
        {
            return this.joinType != EvdeFen.Sql.JoinType.NONE;
        }

        private EvdeFen.Sql.ColumnInfo[] LoadColumns()
        {
            return this.CreateColumns(this.result, this.plan);
        }

        private void RegisterColumnAliases()
        {
            this.RegisterAliases(this.table, this.plan, this.columns);
        }

        private void BindScope()
        {
            IJoinScope scope = this.plan.tm();
            if (scope == null || !scope.T())
                return;
            this.BindNodes(scope, this.nodes);
        }

        /// <summary>
        /// Walks each node up its yX() chain to the top. A top node that is a JoinTableBinder is
        /// bound to this cursor's table through tG.
        /// </summary>
        private void BindTableBinders(SimpleList<IJoinNode> list)
        {
            ItemEnumerator<IJoinNode> enumerator = list.L();
            try
            {
                while (enumerator.MoveNext())
                {
                    IJoinNode node = enumerator.get_Current();
                    IJoinNode root = node;
                    for (IJoinNode parent = node.yX(); parent != null; parent = root.yX())
                        root = parent;
                    if ((object)root is JoinTableBinder)
                        ((JoinTableBinder)(object)root).tG(this.table);
                }
            }
            finally
            {
                if (enumerator != null)
                    enumerator.Dispose();
            }
        }

        public void SetChain(IChainedJoin next)
        {
            this.next = next;
        }

        /// <summary>
        /// Starting over resets the budget to limit plus offset, so limit 10 with offset 5 gives 15
        /// and skips 5. The skipped rows are removed from the front of the batch. When a batch is
        /// used up by skipping, the recursive call refills this same results list, because JoinAll
        /// returns it, and the loop keeps skipping.
        /// </summary>
        public bool SetPrefetch(bool fromStart)
        {
            this.startOver = fromStart;
            int skip = 0;
            if (fromStart)
            {
                this.remainingRows = int.MaxValue;
                if (this.rowLimit >= 0)
                {
                    this.remainingRows = this.rowLimit;
                    if (this.rowOffset >= 0)
                    {
                        this.remainingRows += this.rowOffset;
                        skip = this.rowOffset;
                    }
                }
            }
            SimpleList<IJoinRow> rows = this.JoinAll(null);
            while (skip > 0 && rows != null && rows.K() > 0)
            {
                for (; skip > 0 && rows.K() > 0; --skip)
                    rows.RemoveAt(0);
                if (rows.K() > 0)
                    return true;
                this.SetPrefetch(false);
            }
            return rows != null && rows.K() > 0;
        }

        /// <summary>
        /// True only when this cursor and every later one are joining cursors. The driving cursor
        /// therefore answers false for itself.
        /// </summary>
        public bool HasPagingChain()
        {
            return this.IsJoin() && (this.next == null || this.next.HasPagingChain());
        }

        /// <summary>
        /// Advances the chain like an odometer from its tail. The last cursor loads its next block.
        /// When a later cursor runs out, this one loads its next block and restarts the later ones
        /// from the start. When starting from the start, a tail joining cursor reports true even if
        /// its block is empty. The driving cursor only relays the chain's answer.
        /// </summary>
        public bool CanFetchMore(bool fromStart)
        {
            bool chained = false;
            if (this.next != null)
            {
                chained = this.next.CanFetchMore(fromStart);
                if (!chained)
                {
                    if (fromStart)
                        return false;
                    return this.IsJoin() && this.FillPrefetchBuffer(false) && this.next.CanFetchMore(true);
                }
                if (!fromStart)
                    return true;
            }
            if (!this.IsJoin())
                return chained;
            return this.FillPrefetchBuffer(fromStart) || fromStart;
        }

        private bool IsJoin()
        {
            return this.joinType != EvdeFen.Sql.JoinType.NONE;
        }

        /// <summary>
        /// Fills the buffer from the result in page-sized steps. The buffer is detached while
        /// filling so that RestartScan and NextRow read the real result, and it is reattached at
        /// the end. A fresh fill uses the cached page count and the row count. A continuing fill
        /// resizes pages from timing and uses the row position. The cache size is reset to 1
        /// afterwards.
        /// </summary>
        private bool FillPrefetchBuffer(bool fromStart)
        {
            PrefetchBuffer buffer = this.prefetchBuffer;
            if (buffer != null)
                buffer.Clear();
            else
                buffer = new PrefetchBuffer(this.joinMap, this.columns, this.outerColumns);
            this.prefetchBuffer = null;
            int available = -1;
            int pages = this.CurrentCacheSize();
            bool paging = this.SupportsPaging();
            if (fromStart)
            {
                this.RestartScan(null);
                available = this.GetRowCount();
            }
            else
            {
                this.timing.Sample();
                pages = this.timing.AdjustedRowCount();
                this.SetCacheSize(pages);
                available = this.GetRowPosition();
            }
            int totalPages = pages;
            this.timing.MarkCycle(totalPages);
            for (int remaining = pages; remaining > 0 && (!paging || available > 0); )
            {
                int wanted = paging ? available : this.fetchSize;
                buffer.w(buffer.x() + wanted);
                int start = buffer.x();
                while (buffer.I(this.NextRow()))
                {
                }
                if (buffer.x() - start < wanted)
                    break;
                --remaining;
                if (remaining > 0)
                    available = this.GetRowPosition();
                else if (fromStart && buffer.x() < this.fetchSize)
                {
                    remaining = pages;
                    totalPages += pages;
                    available = this.GetRowPosition();
                }
            }
            this.timing.SetTreated(totalPages);
            this.SetCacheSize(1);
            int size = buffer.x();
            this.prefetchBuffer = buffer;
            this.timing.UpdateRowCount(size);
            return size > 0;
        }

        /// <summary>
        /// Only a deep reset cascades down the chain. OpenCursor uses a shallow reset so downstream
        /// cursors keep their results.
        /// </summary>
        public void ResetCursor(bool deep)
        {
            this.ReleaseResult(this.result);
            this.result = default(TResult);
            if (deep && this.next != null)
                this.next.ResetCursor(deep);
        }

        public int GetColumnCount()
        {
            return this.GetColumns().Length;
        }

        /// <summary>
        /// Cached after the first call. Each select node contributes one column per yF() part, and
        /// hi gets a running position plus the part index within that node. For example, with 2
        /// parts and then 1 part, the calls are hi(0,0), hi(1,1) and hi(2,0).
        /// </summary>
        public EvdeFen.Sql.ColumnInfo[] GetColumns()
        {
            if (this.outputColumns != null)
                return this.outputColumns;
            SimpleList<EvdeFen.Sql.ColumnInfo> list = new SimpleList<EvdeFen.Sql.ColumnInfo>();
            int position = 0;
            for (int index = 0; index < this.selectCount; ++index)
            {
                IJoinNode node = this.nodes.yO(index);
                int part = 0;
                IJoinNode[] parts = node.yF();
                for (int partIndex = 0; partIndex < parts.Length; ++partIndex)
                {
                    EvdeFen.Sql.ColumnInfo column = parts[partIndex].hi(position, part);
                    Check.f(column != null);
                    list.Add(column);
                    ++part;
                    ++position;
                }
            }
            this.outputColumns = list.p(typeof(EvdeFen.Sql.ColumnInfo));
            return this.outputColumns;
        }

        /// <summary>
        /// Uses the current result, so it has effect only after Initialize has opened one. It then
        /// propagates down the chain.
        /// </summary>
        public void SetPageWatcher(EvdeFen.Sql.INextPageWatcher watcher)
        {
            this.AttachPageWatcher(this.result, watcher);
            if (this.next != null)
                this.next.SetPageWatcher(watcher);
        }

        /// <summary>
        /// Keys each column by its alias when the table is a query, by name, "::" and table alias
        /// when it is a nested join, and otherwise by name, all lowercased. For example, column
        /// Start with table alias e in a nested join gives "start::e". The map goes to plan.y with
        /// the tables from ColumnNameValidator.g.
        /// </summary>
        protected virtual void RegisterAliases(EvdeFen.Sql.SqlTable table, ExecutionPlan plan, EvdeFen.Sql.ColumnInfo[] columns)
        {
            bool fromQuery = table.GetQuery() != null;
            bool nested = table.GetNestedJoin() != null;
            KeyedRows<string, SimpleList<EvdeFen.Sql.ColumnInfo>> aliases = new KeyedRows<string, SimpleList<EvdeFen.Sql.ColumnInfo>>();
            for (int index = 0; index < columns.Length; ++index)
            {
                EvdeFen.Sql.ColumnInfo column = columns[index];
                string name = fromQuery ? column.GetColumnAlias() : nested ? column.GetColumnName() + "::" + column.GetTableAlias() : column.GetColumnName();
                SimpleList<EvdeFen.Sql.ColumnInfo> entry = new SimpleList<EvdeFen.Sql.ColumnInfo>();
                entry.Add(column);
                aliases.Put(name.ToLower(), entry);
            }
            SimpleList<EvdeFen.Sql.SqlTable> tables = ColumnNameValidator.g(table);
            plan.y(fromQuery, nested, tables, aliases, columns, this.outerColumnCount);
        }

        protected virtual void BindNodes(IJoinScope scope, SimpleList<IJoinNode> list)
        {
            ItemEnumerator<IJoinNode> enumerator = list.L();
            try
            {
                while (enumerator.MoveNext())
                    this.BindNode(scope, enumerator.get_Current());
            }
            finally
            {
                if (enumerator != null)
                    enumerator.Dispose();
            }
        }

        /// <summary>
        /// Recurses through ys() children. For a leaf whose value scope.x returns non-null, it
        /// calls hE on node.yX() with a new JoinTableBinder around that value.
        /// </summary>
        private void BindNode(IJoinScope scope, IJoinNode node)
        {
            if (node.ys() != null)
            {
                ItemEnumerator<IColumnScope> enumerator = node.ys().L();
                try
                {
                    while (enumerator.MoveNext())
                        this.BindNode(scope, enumerator.get_Current());
                }
                finally
                {
                    if (enumerator != null)
                        enumerator.Dispose();
                }
            }
            else
            {
                EvdeFen.Sql.SqlValue value = scope.x(node);
                if (value != null)
                    node.yX().hE((IColumnScope)(object)node, new JoinTableBinder(new EvdeFen.Sql.SqlValueExpression(value), node.yX(), node.ym()));
            }
        }

        /// <summary>
        /// Placeholder stored as the value in the matched-key dictionaries, which are only used as
        /// sets.
        /// </summary>
        private static object matchMarker = new object();
        /// <summary>
        /// A static field in a generic class, so there is one counter per TResult. It numbers
        /// timing objects for the log lines.
        /// </summary>
        private static int tableCounter = 0;

        /// <summary>
        /// Keeps two-slot histories, previous then current, of tick stamps, time per row and rate
        /// of change. AdjustedRowCount uses the signs of the latest change and its acceleration to
        /// grow or shrink the pages fetched per block.
        /// </summary>
        private sealed class JoinTimingStats
        {
            private static int DefaultStep = 2;

            private float acceleration;
            private int pages;
            private int cycles;
            private long[] ticks = new long[2];
            private float[] timePerRow = new float[2];
            private float[] rateChange = new float[2];
            private int step = JoinCursorBase<TResult>.JoinTimingStats.DefaultStep;
            private int treatedRows = 0;
            private int rowDelta = 0;
            private int id = ++JoinCursorBase<TResult>.tableCounter;

            public JoinTimingStats()
            {
            }

            private float CurrentTimePerRow()
            {
                return this.timePerRow[1];
            }

            private float CurrentRateChange()
            {
                return this.rateChange[1];
            }

            private float CurrentAcceleration()
            {
                return this.acceleration;
            }

            /// <summary>
            /// Stamps the start of a fill. A later Sample measures from this stamp, or from the
            /// previous Sample when no MarkCycle came between.
            /// </summary>
            public void MarkCycle(int pages)
            {
                this.ticks[1] = DateTime.Now.Ticks;
                this.cycles++;
                this.pages = pages;
            }

            /// <summary>
            /// Replaces the page count with the total actually used, including extra rounds, so
            /// AdjustedRowCount starts from that total.
            /// </summary>
            public void SetTreated(int pages)
            {
                this.pages = pages;
            }

            public void Sample()
            {
                this.ticks[0] = this.ticks[1];
                this.ticks[1] = DateTime.Now.Ticks;
                this.timePerRow[0] = this.timePerRow[1];
                // Divides elapsed ticks by the rows buffered in the last fill, or by 1000000 when
                // none were. For example, 5000000 ticks over 500 rows gives 10000.
                this.timePerRow[1] = (float)(this.ticks[1] - this.ticks[0]) / (float)(this.treatedRows == 0 ? 1000000 : this.treatedRows);
                this.rateChange[0] = this.rateChange[1];
                // Change in time per row per row of growth. A zero rowDelta divides by 1000000
                // instead.
                this.rateChange[1] = (this.timePerRow[1] - this.timePerRow[0]) / (this.rowDelta == 0 ? 1000000 : this.rowDelta);
                // Difference of the last two rates of change. The sign is flipped when the buffer
                // shrank, so it reads as if rows had grown.
                this.acceleration = (this.rateChange[1] - this.rateChange[0]) * (this.rowDelta >= 0 ? 1 : -1);
            }

            public void UpdateRowCount(int rows)
            {
                // rowDelta is negative when the last fill buffered fewer rows than the one before.
                this.rowDelta = rows - this.treatedRows;
                this.treatedRows = rows;
            }

            /// <summary>
            /// Starts from the last page total. Negative acceleration, or positive acceleration
            /// with a falling rate, adds step * 2. Positive acceleration with a rising rate
            /// subtracts step when the total exceeds step. For example, 3 pages become 7 or 1, and
            /// stay 3 when acceleration is zero.
            /// </summary>
            public int AdjustedRowCount()
            {
                int count = this.pages;
                float change = this.CurrentRateChange();
                float accel = this.CurrentAcceleration();
                if (accel < 0f || accel > 0f && change < 0f)
                    count += this.step * 2;
                else if (accel > 0f && change > 0f && count > this.step)
                    count -= this.step;
                // The message is built and logged only when DiagnosticsLog.c() returns true.
                if (DiagnosticsLog.c())
                {
                    string message = string.Format("[table:{0}; cycle:{1}] time_per_row={2}, treated_rows={3}, new_pages_per_block={4}", this.id, this.cycles, this.CurrentTimePerRow(), this.treatedRows, count);
                    DiagnosticsLog.U("Joining:" + message);
                }
                return count;
            }
        }
    }
}

/*
 * Turns a parsed query's node tree into per-table pieces that can be sent to the source.
 * SqlClauseBuilder2 walks the top-level nodes once to record join comparisons in a
 * JoinConditionRegistry, then again to build WHERE conditions, ORDER BY text, LIMIT/OFFSET and
 * query parameters keyed by table. GroupByExpression and NotExpression are node kinds that this
 * builder inspects: the first lazily wraps grouping and sort data, the second flips truth values.
 * The registry keeps required and optional join comparisons per table and merges them on request,
 * shifting ordinals by the join level. The other classes are keyed collections these rely on: a
 * sorted map with replace, an expression-keyed row map with a null sentinel, a two-level row
 * index, a case-insensitive comparer and a typed Hashtable.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;
namespace SharePointProvider
{
    /// <summary>
    /// Node for a GROUP BY and/or ORDER BY clause. Most query-time work is delegated to groupNode,
    /// which only exists after the first BindRange, so ListItems, Apply, Lookup, Resolve,
    /// CanEvaluate and GetSources must come after BindRange.
    /// </summary>
    sealed 
    class GroupByExpression : cq, JoinNode, IConnectionState
    {

        private cG groupNode;

        /// <summary>
        /// One entry per order spec, -1 for descending and 1 otherwise, so [asc, desc] gives [1,
        /// -1]. Null when there is no ORDER BY.
        /// </summary>
        private int[] sortDirections;

        private bool hasOrderBy;

        private bool hasGroupBy;

        private EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> orderSpecs;

        public GroupByExpression(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> groupBy, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> orderBy) : 
        base("GROUP", null)
        {

            // A null list and an empty list both count as an absent clause.
            hasGroupBy = ((groupBy != null) 
                        && (groupBy.Size() > 0));

            this.hasOrderBy = ((orderBy != null) 
                        && (orderBy.Size() > 0));

            orderSpecs = orderBy;

            int index;

            bool skip = (this.hasOrderBy == false);

            if ((skip == false))
            {

                sortDirections = new int[orderBy.Size()];

                index = 0;

                foreach (EvdeFen.Sql.SqlOrderSpec spec in orderBy)
                {

                    // Any SortOrder other than Desc counts as ascending.
                    this.sortDirections[(index++)] = ((spec.GetOrder ().Equals (EvdeFen.Sql.SortOrder.Desc)) 
                                ? -1 : 1);
                }
            }

            // When ORDER BY is present, each order spec is passed to SetOwnerValue before any
            // GROUP BY expression is.
            skip = (this.hasOrderBy == true);

            if ((skip == true))
            {

                foreach (EvdeFen.Sql.SqlOrderSpec spec in orderSpecs)
                {

                    this.SetOwnerValue(spec);
                }
            }

            // GROUP BY expressions are passed to SetOwnerValue the same way, and only when the
            // list is non-empty.
            skip = (hasGroupBy == true);

            if ((skip == true))
            {

                foreach (EvdeFen.Sql.SqlExpression expression in groupBy)
                {

                    this.SetOwnerValue(expression);
                }
            }
        }

        public EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> GetOrderSpecs()
        {

            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> result = this.orderSpecs;

            return result;
        }

        public override ItemList<ISqlNode> ListItems()
        {

            ItemList<ISqlNode> result = this.groupNode.cB();

            return result;
        }

        protected override EvdeFen.Sql.ColumnInfo GetColumnInfo()
        {

            EvdeFen.Sql.ColumnInfo result = null;

            return result;
        }

        /// <summary>
        /// The group node is created on the first call from the display name, this node, the GROUP
        /// BY flag and the sort directions. Later calls reuse it and only bind the new range
        /// through Ew.
        /// </summary>
        public override void BindRange(ISqlNode first, ISqlNode second)
        {

            bool missing = (this.groupNode == null);

            if ((missing == true))
            {

                this.groupNode = new cG(this.GetDisplayName(), this, this.hasGroupBy, this.sortDirections);
            }

            this.groupNode.Ew(first, second);
        }

        public override void Apply(IQueryProvider provider)
        {

            this.groupNode.ci(provider);
        }

        public override IEntry Lookup(Row row)
        {

            IEntry entry = this.groupNode.cK(row);

            return entry;
        }

        public override IEntry Resolve(Row row)
        {

            IEntry entry = this.groupNode.a(row, false);

            return entry;
        }

        public override bool CanEvaluate()
        {

            bool result = this.groupNode.cf();

            return result;
        }

        public override bool HasGroupBy()
        {

            bool result = this.hasGroupBy;

            return result;
        }

        public override bool HasOrderBy()
        {

            bool result = this.hasOrderBy;

            return result;
        }

        public override string GetAlias()
        {

            string result = null;

            return result;
        }

        public override string GetTableAlias()
        {

            string result = null;

            return result;
        }

        public override int GetRank()
        {

            int result = int.MaxValue;

            return result;
        }

        public override int GetPriority()
        {

            int result = int.MaxValue;

            return result;
        }

        /// <summary>
        /// Finds the first group entry that is the very same object as column (reference equality,
        /// not Equals), removes it and reinserts it at index 0. Example: entries [a, b, c] with
        /// column c become [c, a, b]. Does nothing when BindRange has not yet created the group
        /// node or when no entry matches.
        /// </summary>
        internal void MoveToFront(IColumnNode column)
        {

            IEntry entry;

            IEntry found;

            bool missing = (this.groupNode == null);

            if ((missing == true))
            {

                return;
            }

            for (int index = 0; index < this.groupNode.e(); index++)
            {

                entry = this.groupNode.cf(index);

                if (((object)(entry) == (object)(column)))
                {

                    // The loop breaks right after the move, so the indices shifted by RemoveAt and
                    // P are never read again.
                    found = this.groupNode.cf(index);

                    this.groupNode.RemoveAt(index);

                    this.groupNode.P(0, found);

                    break;
                }
            }
        }

        public override JoinNode[] GetSources()
        {

            JoinNode[] result = this.groupNode.cQ();

            return result;
        }
    }

    /// <summary>
    /// Sorted map whose key order and key equality come from the comparer, when one is given.
    /// </summary>
    internal class OrderedMap<TKey, TValue> : SortedDictionary<TKey, TValue>
    {
        public OrderedMap()
        {
        }
        public OrderedMap(IComparer<TKey> comparer)
            : base(comparer)
        {
        }
        /// <summary>
        /// Removing first means an existing key, or one the comparer treats as equal, is
        /// overwritten instead of Add throwing ArgumentException.
        /// </summary>
        public void Replace(TKey key, TValue value)
        {
            Remove(key);
            Add(key, value);
        }
        /// <summary>
        /// The indexer throws KeyNotFoundException for an absent key, so callers check ContainsKey
        /// first.
        /// </summary>
        public TValue Get(TKey key)
        {
            TValue value = this[key];
            return value;
        }
        public int GetCount()
        {
            int count = this.Keys.Count;
            return count;
        }
    }

    /// <summary>
    /// Maps cG expressions to rows, ordered by ExpressionComparer. A null key is swapped for the
    /// shared NullKey sentinel, because SortedDictionary rejects null keys.
    /// </summary>
    internal class ExpressionMap : OrderedMap<cG, Row>
    {
        public ExpressionMap() : base(new ExpressionMap.ExpressionComparer())
        {
        }
        /// <summary>
        /// Only the first row stored for a key is kept; later rows for an equal key are ignored.
        /// </summary>
        public void AddIfAbsent(cG key, Row row)
        {
            if (key == null) {
                key = NullKey;
            }
            bool exists = ContainsKey(key);
            if (exists == false) {
                Replace(key, row);
            }
        }
        /// <summary>
        /// Get throws KeyNotFoundException when the key is absent.
        /// </summary>
        public Row Fetch(cG key)
        {
            Row row;
            if (key == null) {
                key = NullKey;
            }
            ck.F(ContainsKey(key));
            row = Get(key);
            return row;
        }
        /// <summary>
        /// One sentinel is shared by every map; its name "pseudonull" is passed to the cG base.
        /// </summary>
        private static cG NullKey = new ExpressionMap.NullKeyExpression();
        private sealed class NullKeyExpression : cG
        {
            public NullKeyExpression() : base("pseudonull", null)
            {
            }
            public override int GetHashCode()
            {
                int hash = 0;
                return hash;
            }
        }
        public sealed class ExpressionComparer : IComparer<cG> {
            /// <summary>
            /// A null first argument equals a null second and sorts before any non-null one
            /// (-2147483647). Otherwise the order comes from first.C(second).
            /// </summary>
            public int Compare(cG first, cG second) {
                int result = first == null ? second == null ? 0 : -2147483647 : first.C(second);
                return result;
            }
        }
    }

    /// <summary>
    /// Case-insensitive, culture-sensitive ordering through string.Compare with ignoreCase true;
    /// null sorts before any string.
    /// </summary>
    internal class CaseInsensitiveComparer : IComparer<string>
    {
        public int Compare(string first, string second)
        {
            int result = string.Compare(first, second, true);
            return result;
        }
    }

    /// <summary>
    /// Groups rows under an int key. Within a group each row is stored under a combined key, and a
    /// second row with the same combined key is dropped.
    /// </summary>
    internal class TwoLevelIndex : Dictionary<int, Dictionary<int, Row>>
    {
        public void AddEntry(int key, Row row)
        {
            Dictionary<int, Row> entries;
            // Example: cz() 5 and mU() 2 give 20000005. Distinct pairs map to distinct keys only
            // while cz() stays within 0..9999999.
            int entryKey = row.cz() + row.mU() * 10000000;
            if (ContainsKey(key)) {
                entries = this[key];
                if (entries.ContainsKey(entryKey)) {
                    return;
                }
            } else {
                entries = new Dictionary<int, Row>();
                Add(key, entries);
            }
            entries.Add(entryKey, row);
        }
        /// <summary>
        /// Rows come out group by group in Dictionary enumeration order, which Dictionary does not
        /// guarantee.
        /// </summary>
        public ItemList<Row> Flatten()
        {
            ItemList<Row> rows = new ItemList<Row>();
            foreach (Dictionary<int, Row> bucket in Values) {
                foreach (Row row in bucket.Values) {
                    rows.Add(row);
                }
            }
            ItemList<Row> result = rows;
            return result;
        }
    }

    /// <summary>
    /// NOT node wrapping one condition. It inverts truth values and can carry the alias of the join
    /// table it came from.
    /// </summary>
    internal class NotExpression : WrappedExpression, JoinNode, IConnectionState
    {

        private bool negated;

        private string joinAlias;

        /// <summary>
        /// negated is kept apart from the wrapped condition and only adds to HasNegation. joinAlias
        /// is null when there is no join or the join has no table.
        /// </summary>
        public NotExpression(EvdeFen.Sql.SqlConditionNot condition, JoinNode owner, EvdeFen.Sql.SqlJoin join, bool isNegated) : 
        base("NOT", owner)
        {

            negated = isNegated;

            this.SetOwnerValue(condition);

            EvdeFen.Sql.SqlTable table = ((join == null) 
                        ? null : join.GetTable());

            joinAlias = ((table == null) 
                        ? null : table.GetAlias());
        }

        /// <summary>
        /// cM.l becomes cM.n, and every other value becomes cM.l. TransformSecondary applies the
        /// same mapping.
        /// </summary>
        protected override IEntry TransformPrimary(IEntry value)
        {

            IEntry result = (value.Equals(cM.l) ? cM.n : cM.l);

            return result;
        }

        public override bool IsTerminal()
        {

            bool result = true;

            return result;
        }

        public override bool HasNegation()
        {

            bool result = (base.HasNegation() || negated);

            return result;
        }

        /// <summary>
        /// True when this node or its base has a join alias. GetAliasName returns only this node's
        /// alias, which is null when only the base has one.
        /// </summary>
        public override bool HasJoinAlias()
        {

            bool result = ((joinAlias != null) 
                        || base.HasJoinAlias());

            return result;
        }

        public override string GetAliasName()
        {

            string result = joinAlias;

            return result;
        }

        protected override IEntry TransformSecondary(IEntry value)
        {

            IEntry result = this.TransformPrimary(value);

            return result;
        }

        protected override EvdeFen.Sql.ColumnInfo GetColumnInfo()
        {

            EvdeFen.Sql.ColumnInfo result = null;

            return result;
        }
    }

    /// <summary>
    /// Analyses the top-level nodes once, in the constructor, against tables grouped by level. It
    /// also takes limit and offset values and a StatementGrouper. Afterwards GetJoinConditions,
    /// BuildClause, GetParameters and IsFalseCondition only read the stored per-table results.
    /// </summary>
    internal class SqlClauseBuilder2
    {

        private TypedHashtable<int, ItemList<EvdeFen.Sql.SqlTable>> tablesByLevel;

        /// <summary>
        /// -1 means no LIMIT, and likewise for offset. BuildTableClauses forces both to -1 when the
        /// limit cannot be pushed to the source.
        /// </summary>
        private int limit;

        private int offset;

        private StatementGrouper grouper;

        /// <summary>
        /// Required and optional join comparisons per table, filled by CollectJoins.
        /// </summary>
        private eZ registry = new JoinConditionRegistry();

        /// <summary>
        /// Pushed-down condition per table, filled by BuildTableClauses and read by BuildClause and
        /// IsFalseCondition.
        /// </summary>
        private TypedHashtable<EvdeFen.Sql.SqlTable, LogicalCondition> conditions = new TypedHashtable<EvdeFen.Sql.SqlTable, LogicalCondition>();

        /// <summary>
        /// ORDER BY text per table; each entry begins with a space.
        /// </summary>
        private TypedHashtable<EvdeFen.Sql.SqlTable, string> orderClauses = new TypedHashtable<EvdeFen.Sql.SqlTable, string>();

        private bool joinsCollected = false;

        private bool clausesBuilt = false;

        /// <summary>
        /// Query parameters met while checking push-down, keyed by the table alias in upper case.
        /// </summary>
        private TypedHashtable<string, ItemList<EvdeFen.Sql.QueryParameter>> parameters = new TypedHashtable<string, ItemList<EvdeFen.Sql.QueryParameter>>();

        public SqlClauseBuilder2(TypedHashtable<int, ItemList<EvdeFen.Sql.SqlTable>> tables, ItemList<JoinNode> nodes, int limit, int offset, StatementGrouper grouper)
        {

            this.tablesByLevel = tables;

            this.limit = limit;

            this.offset = offset;

            this.grouper = grouper;

            // Joins are collected before clauses are built. Each step is guarded by its own flag,
            // so it runs at most once per builder.
            CollectJoins(nodes);

            BuildTableClauses(nodes);
        }

        private bool IsEqualComparison(EvdeFen.Sql.ComparisonType type)
        {

            bool result = type.Equals(EvdeFen.Sql.ComparisonType.EQUAL);

            return result;
        }

        private bool IsAndOperator(EvdeFen.Sql.SqlLogicalOperator op)
        {

            bool result = op.Equals(EvdeFen.Sql.SqlLogicalOperator.And);

            return result;
        }

        /// <summary>
        /// For each top-level node: a node that is limited, filtered, distinct or ordered is
        /// skipped and turns off limit push-down. A grouped node tries to produce ORDER BY text for
        /// every level-0 table. An aggregate node produces a condition for every level-0 table. Any
        /// other node adds nothing.
        /// </summary>
        private void BuildTableClauses(ItemList<JoinNode> nodes)
        {

            EvdeFen.Sql.SqlBuilder builder;

            ItemList<EvdeFen.Sql.SqlTable> tables;

            bool canLimit;

            JoinNode node;

            EvdeFen.Sql.SqlTable table;

            string orderClause;

            LogicalCondition condition;

            bool flag = (clausesBuilt == true);

            if ((flag == true))
            {

                return;
            }

            builder = EvdeFen.Sql.SqlBuilder.CreateBuilder();

            tables = this.tablesByLevel.Get(0);

            // LIMIT and OFFSET start as allowed only when exactly one table is at level 0; a
            // two-table join at that level drops both.
            canLimit = (tables.e() == 1);

            ItemEnumerator<JoinNode> nodeEnum = nodes.a();

            try
            {
                while (nodeEnum.MoveNext())
                {

                    node = nodeEnum.get_Current();

                    // The node goes on only when all four checks are false; any true one skips it
                    // and turns off limit push-down.
                    flag = (((node.CheckLimited() == false) 
                                && (node.CheckFiltered() == false)) 
                                && ((node.CheckDistinct() == false) 
                                && (node.CheckOrdered() == false)));

                    if ((flag == false))
                    {

                        canLimit = false;

                        continue;
                    }

                    flag = (node.CheckGrouped() == true);

                    if ((flag == true))
                    {

                        ItemEnumerator<EvdeFen.Sql.SqlTable> orderEnum = tables.a();

                        try
                        {
                            while (orderEnum.MoveNext())
                            {

                                table = orderEnum.get_Current();

                                // The first table without ORDER BY text turns off limit push-down
                                // and ends this node's table loop. Clauses already stored for
                                // earlier tables are kept.
                                orderClause = this.BuildOrderClause(node, table, builder);

                                flag = (orderClause != null);

                                if ((flag == true))
                                {

                                    this.orderClauses.Put(table, orderClause);

                                    continue;
                                }

                                canLimit = false;

                                break;
                            }
                        }
                        finally
                        {
                            if ((orderEnum != null))
                            {
                                ((IDisposable)(orderEnum)).Dispose();
                            }
                        }

                        continue;
                    }

                    // A node that is neither grouped nor aggregate contributes nothing.
                    flag = (node.CheckAggregate() == false);

                    if ((flag == true))
                    {

                        continue;
                    }

                    ItemEnumerator<EvdeFen.Sql.SqlTable> conditionEnum = tables.a();

                    try
                    {
                        while (conditionEnum.MoveNext())
                        {

                            table = conditionEnum.get_Current();

                            condition = this.BuildCondition(node, table, builder);

                            // The condition is stored when it is UnknownCondition with non-null
                            // text, or when it is FalseCondition; other results are not stored. A
                            // later node's result for the same table replaces an earlier one.
                            flag = ((condition.Equals(LogicalCondition.UnknownCondition) == false) 
                                        || (condition.GetText() == null));

                            if ((flag == false))
                            {

                                this.conditions.Put(table, condition);
                            }
                            else
                            {

                                flag = condition.Equals(LogicalCondition.FalseCondition);

                                if ((flag == true))
                                {

                                    this.conditions.Put(table, condition);
                                }
                            }
                        }
                    }
                    finally
                    {
                        if ((conditionEnum != null))
                        {
                            ((IDisposable)(conditionEnum)).Dispose();
                        }
                    }
                }
            }
            finally
            {
                if ((nodeEnum != null))
                {
                    ((IDisposable)(nodeEnum)).Dispose();
                }
            }

            // With limits off, BuildClause leaves out both LIMIT and OFFSET.
            flag = (canLimit == false);

            if ((flag == true))
            {

                limit = -1;

                offset = -1;
            }

            this.clausesBuilt = true;
        }

        /// <summary>
        /// Only nodes that are aggregate and not filtered, grouped or ordered are scanned for join
        /// comparisons, at level 0. If such a node is neither a comparison nor a logical node, the
        /// whole registry is cleared and no later node is scanned.
        /// </summary>
        private void CollectJoins(ItemList<JoinNode> nodes)
        {

            JoinNode node;

            bool flag = (this.joinsCollected == true);

            if ((flag == true))
            {

                return;
            }

            ItemEnumerator<JoinNode> nodeEnum = nodes.a();

            try
            {
                while (nodeEnum.MoveNext())
                {

                    node = nodeEnum.get_Current();

                    flag = (((node.CheckFiltered() == true) 
                                || (node.CheckGrouped() == true)) 
                                || ((node.CheckAggregate() == false) 
                                || (node.CheckOrdered() == true)));

                    if ((flag == true))
                    {

                        continue;
                    }

                    flag = (this.CollectJoinConditions(node, 0, false) == false);

                    if ((flag == true))
                    {

                        registry.Clear();

                        break;
                    }
                }
            }
            finally
            {
                if ((nodeEnum != null))
                {
                    ((IDisposable)(nodeEnum)).Dispose();
                }
            }

            this.joinsCollected = true;
        }

        /// <summary>
        /// Returns ORDER BY text only for a GroupByExpression that has order specs and whose whole
        /// subtree can be pushed to this table using pseudo columns only; every other case returns
        /// null. Example: two specs, the second descending, give " ORDER BY " + e1 + "," + e2 + "
        /// DESC", where e1 and e2 come from builder.BuildExpr.
        /// </summary>
        private string BuildOrderClause(JoinNode node, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlBuilder builder)
        {

            SqlTextBuilder2 text;

            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> specs;

            bool hasItems;

            string clause = null;

            bool flag = (node is GroupByExpression);

            if ((flag == true))
            {

                // Besides its answer, this check records any parameter leaves for this table.
                flag = (this.CanPushDown(node, table, true, null) == true);

                if ((flag == true))
                {

                    text = new SqlTextBuilder2();

                    specs = ((GroupByExpression)(node)).GetOrderSpecs();

                    flag = ((specs == null) 
                                || (specs.Size() == 0));

                    if ((flag == true))
                    {

                        return null;
                    }

                    text.fV(" ORDER BY ");

                    hasItems = false;

                    foreach (EvdeFen.Sql.SqlOrderSpec spec in specs)
                    {

                        if ((hasItems == true))
                        {

                            text.fV(",");
                        }

                        text.fV(builder.BuildExpr(spec.GetExpr()));

                        flag = spec.GetOrder().Equals(EvdeFen.Sql.SortOrder.Desc);

                        if ((flag == true))
                        {

                            text.fV(" DESC");
                        }

                        hasItems = true;
                    }

                    clause = text.ToString();
                }
            }

            return clause;
        }

        /// <summary>
        /// Builds one table's condition recursively. A comparison is translated by h(grouper) only
        /// when it can be pushed down without matching a sort-spec group item; otherwise it becomes
        /// TrueCondition. A logical node combines both sides with its operator, and a NOT negates
        /// its first child's condition.
        /// </summary>
        private LogicalCondition BuildCondition(JoinNode node, EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlBuilder builder)
        {

            cj logical;

            JoinNode left;

            JoinNode right;

            LogicalCondition leftCondition;

            LogicalCondition rightCondition;

            NotExpression notNode;

            LogicalCondition inner;

            LogicalCondition result;

            bool flag = (node is cS);

            if ((flag == true))
            {

                result = (this.CanPushDown(node, table, false, this.GetGroupItems(StatementGrouper.GroupKind.SortSpecs)) ? ((cS)(node)).h(this.grouper) : LogicalCondition.TrueCondition);
            }
            else
            {

                flag = (node is cj);

                if ((flag == true))
                {

                    logical = ((cj)(node));

                    left = logical.k();

                    right = logical.I();

                    leftCondition = this.BuildCondition(left, table, builder);

                    rightCondition = this.BuildCondition(right, table, builder);

                    result = leftCondition.Combine(rightCondition, logical.O());
                }
                else
                {

                    flag = (node is NotExpression);

                    if ((flag == true))
                    {

                        notNode = ((NotExpression)(node));

                        // Only the first child is used, so a NOT node must have at least one
                        // child.
                        inner = this.BuildCondition(((JoinNode)(notNode.GetChildren().cf(0))), table, builder);

                        result = inner.Negate();
                    }
                    else
                    {

                        // Node kinds other than comparison, logical and NOT give UnknownCondition.
                        result = LogicalCondition.UnknownCondition;
                    }
                }
            }

            return result;
        }

        private ItemList<object> GetGroupItems(StatementGrouper.GroupKind kind)
        {

            ItemList<object> items = this.grouper.GetGroupItems(kind);

            return items;
        }

        /// <summary>
        /// A node that matches any exclusion fails at once. A node with a child list passes only if
        /// every child passes, and an empty list passes. A leaf passes when HasExpression is true,
        /// or when it is a column of this table (alias compared ignoring case) that is also a
        /// pseudo column if requirePseudo is set.
        /// </summary>
        private bool CanPushDown(JoinNode node, EvdeFen.Sql.SqlTable table, bool requirePseudo, ItemList<object> exclusions)
        {

            ItemList<ISqlNode> children;

            ISqlNode child;

            EvdeFen.Sql.SqlValueExpression value;

            EvdeFen.Sql.QueryParameter parameter;

            ItemList<EvdeFen.Sql.QueryParameter> tableParameters;

            string key;

            bool result;

            bool flag = ((IConnectionState)(node)).MatchesAny(exclusions);

            if ((flag == true))
            {

                return false;
            }

            children = node.GetChildren();

            flag = (children == null);

            if ((flag == false))
            {

                ItemEnumerator<ISqlNode> childEnum = children.a();

                try
                {
                    while (childEnum.MoveNext())
                    {

                        child = childEnum.get_Current();

                        flag = (this.CanPushDown(((JoinNode)(child)), table, requirePseudo, exclusions) == false);

                        if ((flag == true))
                        {

                            return false;
                        }
                    }
                }
                finally
                {
                    if ((childEnum != null))
                    {
                        ((IDisposable)(childEnum)).Dispose();
                    }
                }

                result = true;
            }
            else
            {

                // A parameter leaf adds a QueryParameter under this table's upper-cased alias,
                // whether or not the leaf itself passes.
                flag = ((node is IColumnNode) 
                            && (((IColumnNode)(node)).IsParameterExpression() == true));

                if ((flag == true))
                {

                    // The source expression of a parameter column is cast to SqlValueExpression,
                    // so it must be one.
                    value = ((EvdeFen.Sql.SqlValueExpression)(((IColumnNode)(node)).GetSourceExpression()));

                    parameter = new EvdeFen.Sql.QueryParameter(value.GetParameterName(), value.GetParameterDataType(), value.GetParameterValue());

                    // Upper-casing lets aliases that differ only in case share one parameter list;
                    // GetParameters builds the key the same way.
                    key = table.GetAlias().ToUpper();

                    flag = this.parameters.ContainsKey(key);

                    if ((flag == true))
                    {

                        tableParameters = this.parameters.Get(key);
                    }
                    else
                    {

                        tableParameters = new ItemList<EvdeFen.Sql.QueryParameter>();

                        this.parameters.Put(key, tableParameters);
                    }

                    tableParameters.Add(parameter);
                }

                result = (node.HasExpression() || (((node is IColumnNode) 
                            && (StringUtil.EqualsIgnoreCase(((IColumnNode)(node)).GetTable().GetAlias(), table.GetAlias()) 
                            && ((requirePseudo == false) 
                            || (((IColumnNode)(node)).IsPseudoColumn() == true))))));
            }

            return result;
        }

        /// <summary>
        /// Returns false only when the node is neither a comparison nor a logical node; for a
        /// logical node the children's results are not used. Once a non-EQUAL comparison or a
        /// non-AND operator is met, optional stays true for the whole subtree below it. In a = b OR
        /// c = d, for example, both comparisons are registered with optional set.
        /// </summary>
        private bool CollectJoinConditions(JoinNode node, int level, bool optional)
        {

            ItemList<EvdeFen.Sql.SqlTable> levelTables;

            ItemList<EvdeFen.Sql.SqlTable> seenTables;

            EvdeFen.Sql.SqlTable table;

            JoinNode child;

            bool result;

            bool flag = (node is cS);

            if ((flag == true))
            {

                optional = (optional 
                            || ((this.IsEqualComparison(((cS)(node)).q()) == false) ? true : false));

                // Each table is paired with the tables listed before it at this level, so a
                // comparison can only tie a table to earlier ones. Example: level tables [A, B]
                // check A against [] and B against [A].
                levelTables = this.tablesByLevel.Get(level);

                seenTables = new ItemList<EvdeFen.Sql.SqlTable>();

                ItemEnumerator<EvdeFen.Sql.SqlTable> tableEnum = levelTables.a();

                try
                {
                    while (tableEnum.MoveNext())
                    {

                        table = tableEnum.get_Current();

                        this.RegisterJoinCondition(((cS)(node)), table, seenTables, optional);

                        seenTables.Add(table);
                    }
                }
                finally
                {
                    if ((tableEnum != null))
                    {
                        ((IDisposable)(tableEnum)).Dispose();
                    }
                }

                result = true;
            }
            else
            {

                flag = (node is cj);

                if ((flag == true))
                {

                    optional = (optional 
                                || ((this.IsAndOperator(((cj)(node)).O()) == false) ? true : false));

                    ItemEnumerator<ISqlNode> childEnum = node.GetChildren().a();

                    try
                    {
                        while (childEnum.MoveNext())
                        {

                            child = ((JoinNode)(childEnum.get_Current()));

                            this.CollectJoinConditions(child, level, optional);
                        }
                    }
                    finally
                    {
                        if ((childEnum != null))
                        {
                            ((IDisposable)(childEnum)).Dispose();
                        }
                    }

                    result = true;
                }
                else
                {

                    result = false;
                }
            }

            return result;
        }

        /// <summary>
        /// An operand that is a column of this table (alias compared ignoring case; the last such
        /// operand wins) becomes the key. Every other operand must reference only previousTables.
        /// The others go into a DirtyFlag created with the opposite of optional, and the
        /// comparison's CheckDistinct result becomes Register's required argument. Example: for a.x
        /// = b.y, table B and previous [A], b.y is the key and a.x is an other operand.
        /// </summary>
        private void RegisterJoinCondition(cS comparison, EvdeFen.Sql.SqlTable table, ItemList<EvdeFen.Sql.SqlTable> previousTables, bool optional)
        {

            DirtyFlag others = new DirtyFlag((optional == false));

            IColumnNode column = null;

            ISqlNode operand;

            bool flag;

            ItemEnumerator<ISqlNode> operandEnum = comparison.GetChildren().a();

            try
            {
                while (operandEnum.MoveNext())
                {

                    operand = operandEnum.get_Current();

                    // The cast to ColumnExpression means every IColumnNode operand here must be a
                    // ColumnExpression.
                    flag = ((operand is IColumnNode) 
                                && (( StringUtil.EqualsIgnoreCase(((ColumnExpression)(operand)).GetTable().GetAlias(), table.GetAlias()) ? true : false) == true));

                    if ((flag == true))
                    {

                        column = ((IColumnNode)(operand));

                        continue;
                    }

                    // One operand that reaches a table not listed earlier stops registration for
                    // this table, even if a key column was already found.
                    flag = (this.ReferencesOnly(((JoinNode)(operand)), previousTables) == false);

                    if ((flag == true))
                    {

                        return;
                    }

                    others.Add(((JoinNode)(operand)));
                }
            }
            finally
            {
                if ((operandEnum != null))
                {
                    ((IDisposable)(operandEnum)).Dispose();
                }
            }

            // A comparison with no operand from this table registers nothing.
            flag = (column == null);

            if ((flag == true))
            {

                return;
            }

            this.registry.Register(table, column, others, comparison.CheckDistinct());
        }

        /// <summary>
        /// A leaf without an expression passes. A leaf with one passes only if it is a
        /// ColumnExpression whose table alias matches one in tables, ignoring case. An inner node
        /// passes only if all its children pass. With an empty tables list, any column leaf that
        /// has an expression fails.
        /// </summary>
        private bool ReferencesOnly(JoinNode node, ItemList<EvdeFen.Sql.SqlTable> tables)
        {

            ItemList<ISqlNode> children = node.GetChildren();

            EvdeFen.Sql.SqlTable table;

            EvdeFen.Sql.SqlTable candidate;

            bool flag = ((children == null) 
                        || (children.e() == 0));

            if ((flag == true))
            {

                flag = (node.HasExpression() == false);

                if ((flag == true))
                {

                    return true;
                }

                flag = (node is ColumnExpression);

                if ((flag == false))
                {

                    return false;
                }

                table = ((ColumnExpression)(node)).GetTable();

                ItemEnumerator<EvdeFen.Sql.SqlTable> tableEnum = tables.a();

                try
                {
                    while (tableEnum.MoveNext())
                    {

                        candidate = tableEnum.get_Current();

                        flag = (( StringUtil.EqualsIgnoreCase(table.GetAlias(), candidate.GetAlias()) ? true : false) == false);

                        if ((flag == true))
                        {

                            continue;
                        }

                        return true;
                    }
                }
                finally
                {
                    if ((tableEnum != null))
                    {
                        ((IDisposable)(tableEnum)).Dispose();
                    }
                }

                return false;
            }

            ItemEnumerator<ISqlNode> childEnum = children.a();

            try
            {
                while (childEnum.MoveNext())
                {

                    flag = (this.ReferencesOnly(((JoinNode)(childEnum.get_Current())), tables) == false);

                    if ((flag == false))
                    {

                        continue;
                    }

                    return false;
                }
            }
            finally
            {
                if ((childEnum != null))
                {
                    ((IDisposable)(childEnum)).Dispose();
                }
            }

            return true;
        }

        /// <summary>
        /// level is handed to the registry as the shift subtracted from the ordinals of cloned
        /// columns.
        /// </summary>
        public OrderedMap<IColumnNode, DirtyFlag> GetJoinConditions(EvdeFen.Sql.SqlTable table, int level)
        {

            OrderedMap<IColumnNode, DirtyFlag> result = this.registry.Collect(table, level);

            return result;
        }

        /// <summary>
        /// Puts the stored pieces together in a fixed order: WHERE, ORDER BY, LIMIT, OFFSET; each
        /// is left out when empty or negative. Example: condition X, order " ORDER BY Y", limit 10
        /// and offset 20 give "WHERE X ORDER BY Y LIMIT 10 OFFSET 20". With nothing stored the
        /// result is an empty string. The same limit and offset apply to every table.
        /// </summary>
        public string BuildClause(EvdeFen.Sql.SqlTable table)
        {

            SqlTextBuilder2 text = new SqlTextBuilder2();

            LogicalCondition condition = (this.conditions.ContainsKey(table) 
                        ? this.conditions.Get(table) : null);

            string where = ((condition == null) 
                        ? "" : condition.GetText());

            bool flag = (where.Length > 0);

            if ((flag == true))
            {

                text.fV("WHERE ").fV(where);
            }

            string order = ((this.orderClauses.ContainsKey(table) 
                        ? this.orderClauses.Get(table) : "") as string);

            flag = (order.Length > 0);

            if ((flag == true))
            {

                text.fV(order);
            }

            flag = (this.limit >= 0);

            if ((flag == true))
            {

                text.fV(" LIMIT ").fV(this.limit.ToString());
            }

            flag = (this.offset >= 0);

            if ((flag == true))
            {

                text.fV(" OFFSET ").fV(this.offset.ToString());
            }

            string result = text.ToString();

            return result;
        }

        /// <summary>
        /// Null when no parameter was recorded under the table's alias.
        /// </summary>
        public ItemList<EvdeFen.Sql.QueryParameter> GetParameters(EvdeFen.Sql.SqlTable table)
        {

            string key = table.GetAlias().ToUpper();

            ItemList<EvdeFen.Sql.QueryParameter> result = ((this.parameters.ContainsKey(key) 
                        ? this.parameters.Get(key) : null) as ItemList<EvdeFen.Sql.QueryParameter>);

            return result;
        }

        /// <summary>
        /// True only when the table's stored condition is FalseCondition; a table with no stored
        /// condition gives false.
        /// </summary>
        public bool IsFalseCondition(EvdeFen.Sql.SqlTable table)
        {

            LogicalCondition condition = (this.conditions.ContainsKey(table) 
                        ? this.conditions.Get(table) : null);

            bool result = ((condition != null) 
                        && (condition.Equals(LogicalCondition.FalseCondition) == true));

            return result;
        }
    }

    /// <summary>
    /// Typed access over a non-generic Hashtable. Keys are matched by their own Equals and
    /// GetHashCode.
    /// </summary>
    public class TypedHashtable<TKey, TValue> : System.Collections.Hashtable
    {

        /// <summary>
        /// For an absent key the Hashtable returns null, which casts to null for reference types
        /// but throws for non-nullable value types.
        /// </summary>
        public TValue Get(TKey key)
        {
            TValue value = (TValue)base[key];
            return value;
        }
        /// <summary>
        /// Returns the value previously stored under the key, or default(TValue) when there was
        /// none or it was null.
        /// </summary>
        public TValue Put(TKey key, TValue value)
        {
            object previous = base[key];
            base[key] = value;
            TValue result = ((previous != null) ? ((TValue)previous) : default(TValue));
            return result;
        }
        /// <summary>
        /// Removes the entry and returns its value; an absent key reads the same way Get does.
        /// </summary>
        public TValue Take(TKey key)
        {
            TValue value = (TValue)base[key];
            base.Remove(key);
            TValue result = value;
            return result;
        }
        public int GetCount()
        {
            int count = base.Count;
            return count;
        }
        public KeyEnumerator GetKeyList()
        {
            // Keys are first copied into an ArrayList, so later changes to the table do not change
            // the list the enumerator walks.
            KeyEnumerator keys = new KeyEnumerator(new System.Collections.ArrayList(((System.Collections.IDictionary)this).Keys));
            KeyEnumerator result = keys;
            return result;
        }
        public System.Collections.Generic.ICollection<TKey> GetKeys()
        {
            System.Collections.Generic.List<TKey> keys = new System.Collections.Generic.List<TKey>();
            foreach(object key in base.Keys){
                keys.Add((TKey)key);
            }
            System.Collections.Generic.ICollection<TKey> result = keys;
            return result;
        }
        public System.Collections.Generic.ICollection<TValue> GetValues()
        {
            System.Collections.Generic.List<TValue> values = new System.Collections.Generic.List<TValue>();
            foreach(object value in base.Values){
                values.Add((TValue)value);
            }
            System.Collections.Generic.ICollection<TValue> result = values;
            return result;
        }
        /// <summary>
        /// Copies every entry into a new RequestParameters instead of a TypedHashtable.
        /// </summary>
        public override object Clone()
        {
            RequestParameters copy = new RequestParameters();
            System.Collections.IDictionaryEnumerator entries = GetEnumerator();
            while(entries.MoveNext()){
                copy.Add(entries.Key, entries.Value);
            }
            object result = copy;
            return result;
        }
    }
    /// <summary>
    /// For each table, maps each key column, ordered by ColumnComparer, to the DirtyFlag holding
    /// the operands it is joined to. Required entries live in this table. Optional ones go into the
    /// nested optionalConditions registry, which is created on first use.
    /// </summary>
    internal class JoinConditionRegistry : TypedHashtable<EvdeFen.Sql.SqlTable, OrderedMap<IColumnNode, DirtyFlag>>, eZ
    {
        private JoinConditionRegistry optionalConditions;
        /// <summary>
        /// For a required entry whose flag is set, its own flag is kept, and if the optional flag
        /// for the same column is set, that flag's nodes are added to it. A required entry whose
        /// flag is not set is kept only if an optional entry exists, and then uses the optional
        /// flag. An optional-only entry is kept when its flag is set. Each kept column is cloned
        /// with its ordinal reduced by ordinalShift, and an empty result becomes null.
        /// </summary>
        private OrderedMap<IColumnNode, DirtyFlag> Merge(OrderedMap<IColumnNode, DirtyFlag> required, OrderedMap<IColumnNode, DirtyFlag> optional, int ordinalShift)
        {
            OrderedMap<IColumnNode, DirtyFlag> merged;
            DirtyFlag current, chosen;
            IColumnNode clone;
            DirtyFlag other;
            OrderedMap<IColumnNode, DirtyFlag> result;
            if (required == null && optional == null) {
                result = null;
            } else {
                merged = new OrderedMap<IColumnNode, DirtyFlag>(new JoinConditionRegistry.ColumnComparer());
                if (required != null) {
                    foreach (IColumnNode column in required.Keys) {
                        current = required.Get(column);
                        chosen = current;
                        if (current.IsSet() == false) {
                            if (optional == null || !optional.ContainsKey(column)) {
                                continue;
                            }
                            chosen = optional.Get(column);
                        }
                        clone = column.CloneAt(column.GetOrdinal(), column.GetTypeInfo());
                        // Example: a clone whose GetOrdinal2 is 7, with ordinalShift 2, gets
                        // ordinal 5.
                        clone.SetOrdinal(clone.GetOrdinal2() - ordinalShift);
                        merged.Replace(clone, chosen);
                        // chosen == current means the required flag was used. Appending the
                        // optional nodes then changes the flag stored in the required map itself.
                        if (optional != null && chosen == current && optional.ContainsKey(column)) {
                            other = optional.Get(column);
                            if (other.IsSet() == true) {
                                ItemEnumerator<JoinNode> nodeEnum = other.a();
                                try {
                                    while (nodeEnum.MoveNext()) {
                                        chosen.Add(nodeEnum.get_Current());
                                    }
                                } finally {
                                    if (nodeEnum != null) {
                                        ((IDisposable)(nodeEnum)).Dispose();
                                    }
                                }
                            }
                        }
                    }
                }
                if (optional != null) {
                    foreach (IColumnNode column in optional.Keys) {
                        if (required != null && required.ContainsKey(column) == true) {
                        } else {
                            other = optional.Get(column);
                            if (other.IsSet() == true) {
                                clone = column.CloneAt(column.GetOrdinal(), column.GetTypeInfo());
                                clone.SetOrdinal(clone.GetOrdinal2() - ordinalShift);
                                merged.Replace(clone, other);
                            }
                        }
                    }
                }
                result = merged.GetCount() > 0 ? merged : null;
            }
            return result;
        }
        /// <summary>
        /// Optional registrations (required false) are forwarded to the nested registry, where they
        /// count as required. For a new column the given flag is stored as it is. For a known
        /// column the new nodes are appended to the existing flag, and that flag is reset when the
        /// new one is not set.
        /// </summary>
        public void Register(EvdeFen.Sql.SqlTable table, IColumnNode column, DirtyFlag others, bool required)
        {
            OrderedMap<IColumnNode, DirtyFlag> columns;
            DirtyFlag existing;
            if (required == false) {
                if (optionalConditions == null) {
                    optionalConditions = new JoinConditionRegistry();
                }
                optionalConditions.Register(table, column, others, true);
            } else {
                if (ContainsKey(table) == true) {
                    columns = Get(table);
                    if (columns.ContainsKey(column) == false) {
                        columns.Replace(column, others);
                    } else {
                        existing = columns.Get(column);
                        ItemEnumerator<JoinNode> nodeEnum = others.a();
                        try {
                            while (nodeEnum.MoveNext()) {
                                existing.Add(nodeEnum.get_Current());
                            }
                        } finally {
                            if (nodeEnum != null) {
                                ((IDisposable)(nodeEnum)).Dispose();
                            }
                        }
                        if (others.IsSet() == false) {
                            existing.Reset();
                        }
                    }
                } else {
                    columns = new OrderedMap<IColumnNode, DirtyFlag>(new JoinConditionRegistry.ColumnComparer());
                    columns.Replace(column, others);
                    Put(table, columns);
                }
            }
        }
        /// <summary>
        /// Either side may be missing; Merge returns null when both are missing or when no entry
        /// survives.
        /// </summary>
        public OrderedMap<IColumnNode, DirtyFlag> Collect(EvdeFen.Sql.SqlTable table, int ordinalShift)
        {
            OrderedMap<IColumnNode, DirtyFlag> required = ContainsKey(table) ? Get(table) : null;
            OrderedMap<IColumnNode, DirtyFlag> optional = optionalConditions == null ? null : optionalConditions.ContainsKey(table) ? optionalConditions.Get(table) : null;
            OrderedMap<IColumnNode, DirtyFlag> result = Merge(required, optional, ordinalShift);
            return result;
        }
        private sealed class ColumnComparer : IComparer<IColumnNode>
        {
            /// <summary>
            /// The same instance compares equal. Otherwise columns are ordered by name and then by
            /// table alias, both ignoring case, so two different nodes with the same name and alias
            /// count as one key.
            /// </summary>
            public int Compare(IColumnNode first, IColumnNode second)
            {
                int result;
                if (first == second) {
                    result = 0;
                } else {
                    int byName = StringUtil.CompareIgnoreCase(first.GetName2(), second.GetName2());
                    if (byName != 0) {
                        result = byName;
                    } else {
                        int byTable = StringUtil.CompareIgnoreCase(first.GetTable().GetAlias(), second.GetTable().GetAlias());
                        result = byTable;
                    }
                }
                return result;
            }
        }
    }
}

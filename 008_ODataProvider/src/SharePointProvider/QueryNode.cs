/*
 * Declares a map of entries used as a set, a subquery column node that reads one value, a list of
 * join nodes carrying a boolean flag, and an abstract generic query-node tree. Each QueryNode
 * holds a statement, a payload and a list of child requests. Both traversals handle children
 * before the node itself: Accept-style conversion ends with Convert2222 on this node, and
 * VisitDescendants ends with VisitNode at the node's depth. CollectTables reads tables from the
 * node's statement and hands them to the context together with the length of the inner-request
 * chain.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Runtime.CompilerServices;
using System.Transactions;
using System.Windows.Forms;
using System.Xml.Schema;
using System.Xml.Serialization;
using EvdeFen.Sql;
using System.Management;

namespace SharePointProvider {
    /// <summary>
    /// Keys map to one shared sentinel value, so the map acts as a set ordered by ItemComparer.
    /// </summary>
    internal sealed class ItemDictionary : OrderedMap<IEntry, object>, IEntry {
        public ItemDictionary() : base(new ItemDictionary.ItemComparer()) {
        }
        /// <summary>
        /// Replace runs only for keys not yet present, so an existing key keeps its stored value.
        /// </summary>
        public void AddIfAbsent(IEntry entry) {
            bool exists = Contains(entry);
            if (!exists) {
                Replace(entry, ItemDictionary.PresentValue);
            }
        }
        public bool Contains(IEntry entry) {
            bool found = ContainsKey(entry);
            return found;
        }
        public object GetNullValue() {
            object value = null;
            return value;
        }
        public void OnRemoved(object item) {
        }
        public void OnAdded(object item) {
        }
        public bool IsEmpty() {
            bool value = GetCount() == 0;
            return value;
        }
        /// <summary>
        /// Returns 0 for any argument.
        /// </summary>
        public int CompareWith(IEntry other) {
            int value = 0;
            return value;
        }
        public int GetTotalCount() {
            int count = kA.Ct.c.P();
            return count;
        }
        /// <summary>
        /// The one object stored as the value for every key that AddIfAbsent inserts.
        /// </summary>
        private static object PresentValue = new object();
        public sealed class ItemComparer : IComparer<IEntry> {
            public int Compare(IEntry left, IEntry right) {
                // Empty entries sort first: two empty entries compare as 0, an empty left against
                // a non-empty right gives -2147483647, and a non-empty left defers to its own
                // CompareWith.
                int value = left.IsEmpty() ? right.IsEmpty() ? 0 : -2147483647 : left.CompareWith(right);
                return value;
            }
        }
    }

    internal class SubQueryRunner : SubQueryExpressionBase {
        internal SubQueryRunner(SqlSubQueryExpression expression, string name, JoinNode join, JoinFactory factory, IDataConnection connection) : base(expression, name, join, factory, connection) {
        }
        /// <summary>
        /// Lets the base class create further nodes of this same type from the same arguments.
        /// </summary>
        protected override ColumnExpression CreateNode(SqlSubQueryExpression expression, string name, JoinNode join, JoinFactory factory, IDataConnection connection) {
            ColumnExpression value = new SubQueryRunner(expression, name, join, factory, connection);
            return value;
        }
        protected override bool HasSingleColumn(IResultSet resultSet) {
            // A result set qualifies only with exactly one column and at most one affected row:
            // one column with 0 rows passes, while two columns fail.
            bool value = (resultSet.GetColumnCount() == 1 && resultSet.GetRowsAffected() <= 1);
            return value;
        }
        protected override IEntry ReadResult(IResultSet resultSet) {
            // Advances the result set once; if a row exists, column 0 is wrapped in a RowValue,
            // otherwise cy.K is returned.
            IEntry value = resultSet.Next() ? new RowValue(resultSet.GetValue(0)) : cy.K;
            return value;
        }
    }

    /// <summary>
    /// The boolean starts at the constructor value and only Reset clears it; IsSet reads it.
    /// </summary>
    internal class DirtyFlag : ItemList<JoinNode> {
        private bool flag;
        public DirtyFlag(bool initial) {
            flag = initial;
        }
        public bool IsSet() {
            bool value = flag;
            return value;
        }
        public void Reset() {
            flag = false;
        }
    }
}

namespace SharePointProvider {
    internal abstract class QueryNode<TPayload> : NodeVisitor<TPayload> {
        protected abstract void VisitNode(int depth, QueryContext context);

        protected QueryNode(TPayload payload, SqlStatement statement, IQueryRequest<TPayload> parent) : base(parent) {
            children = new ItemList<IQueryRequest<TPayload>>();
            this.statement = statement;
            this.payload = payload;
        }
        private SqlTable ResolveTable() {
            SqlTable value = ResolveTableFrom(GetStatement());
            return value;
        }
        protected TPayload GetPayload() {
            TPayload value = payload;
            return value;
        }
        public ItemList<IQueryRequest<TPayload>> GetChildren() {
            ItemList<IQueryRequest<TPayload>> value = children;
            return value;
        }
        public SqlStatement GetStatement() {
            SqlStatement value = statement;
            return value;
        }
        /// <summary>
        /// Counts the requests reachable through GetInner from this node's inner request: no inner
        /// gives 0, and an inner whose own inner is null gives 1.
        /// </summary>
        protected int CountChain() {
            int value = 0;
            IQueryRequest<TPayload> current = GetInner();
            while (current != null) {
                current = current.GetInner();
                value++;
            }
            return value;
        }
        /// <summary>
        /// Any exception from ClearChildren, including from overrides, is discarded, so callers
        /// never see a failure here.
        /// </summary>
        protected void TryClear() {
            try {
                ClearChildren(children);
            } catch (Exception) {
            }
        }
        protected virtual void ClearChildren(ItemList<IQueryRequest<TPayload>> items) {
            items.Clear();
        }
        /// <summary>
        /// Children accept the converter first, in list order, and this node is converted last with
        /// its payload.
        /// </summary>
        protected override void VisitNode<TResult>(IConverter<TResult, TPayload> converter) {
            using (ItemEnumerator<IQueryRequest<TPayload>> enumerator = GetChildren().a()) {
                while (enumerator.MoveNext()) {
                    IQueryRequest<TPayload> current = enumerator.Current;
                    current.Accept<TResult>(converter);
                }
            }
            converter.Convert2222(this, this.GetPayload());
        }
        public void CollectTables(QueryContext context) {
            ItemList<SqlTable> tables = GetTables(context, GetStatement());
            // Tables are reported under the chain count, so nodes at different inner depths
            // register under different keys.
            context.EV(CountChain(), tables);
        }
        /// <summary>
        /// Recurses only into children that are QueryNode instances, adding one to depth per level
        /// and skipping others; this node's VisitNode runs after every descendant.
        /// </summary>
        public void VisitDescendants(int depth, QueryContext context) {
            using (ItemEnumerator<IQueryRequest<TPayload>> enumerator = GetChildren().a()) {
                while (enumerator.MoveNext()) {
                    IQueryRequest<TPayload> current = enumerator.Current;
                    bool flag = current is QueryNode<TPayload>;
                    if (flag) {
                        ((QueryNode<TPayload>)current).VisitDescendants(depth + 1, context);
                    }
                }
            }
            VisitNode(depth, context);
        }
        /// <summary>
        /// By default yields zero or one table, namely the one ResolveTable finds for this node's
        /// own statement, left out when that is null.
        /// </summary>
        protected virtual ItemList<SqlTable> GetTables(QueryContext context, SqlStatement sqlStatement) {
            ItemList<SqlTable> tables = new ItemList<SqlTable>();
            SqlTable sqlTable = ResolveTable();
            bool flag = sqlTable != null;
            if (flag) {
                tables.Add(sqlTable);
            }
            return tables;
        }
        /// <summary>
        /// Override point for locating the table; the default asks the statement directly.
        /// </summary>
        protected virtual SqlTable ResolveTableFrom(SqlStatement sqlStatement) {
            SqlTable value = sqlStatement.GetTable();
            return value;
        }

        /// <summary>
        /// Created empty in the constructor; ClearChildren empties it.
        /// </summary>
        private ItemList<IQueryRequest<TPayload>> children;

        private SqlStatement statement;

        private TPayload payload;
    }
}

/*
 * Forms a tree of query builders, each tied to one statement, with child builders held in a list.
 * Visit walks the children before the node itself. BuildStatement first registers this statement's
 * table with the context at this node's depth. It then applies every nested SubQueryBuilder
 * bottom-up, with increasing analysis levels, and finally calls IL(true) on the context.
 */
namespace ODataProvider {
    using System;
    using EvdeFen.Sql;
    
    abstract class SubQueryBuilder<T> : DelegatingVisitor<T> {
        private ValueList<IQueryBuilderNode<T>> details = new ValueList<IQueryBuilderNode<T>>();
        private SqlStatement statement;
        private T weAreA;
        
        protected abstract void ApplyToStatement(int analysisLevel, BindContext ctxBlock);

        protected SubQueryBuilder(T weAreA, SqlStatement query, IQueryBuilderNode<T> cte) : base(cte) {
            this.statement = query;
            this.weAreA = weAreA;
        }
        
        private SqlTable GetOwnTable() {
            return GetTableOf(GetStatement());
        }
        
        protected T GetOwner() {
            return weAreA;
        }
        
        public ValueList<IQueryBuilderNode<T>> GetChildBuilders() {
            return details;
        }
        
        public SqlStatement GetStatement() {
            return statement;
        }
        
        /// <summary>
        /// Counts how many times Ip() can be followed before reaching null; a root gives 0.
        /// </summary>
        protected int CountDepth() {
            int result = 0;
            IQueryBuilderNode<T> p = Ip();
            while (p != null) {
                p = p.Ip();
                result++;
            }
            return result;
        }
        
        /// <summary>
        /// Exceptions from ClearChildren, including from overrides, are ignored here.
        /// </summary>
        protected void SafeClearChildren() {
            try {
                ClearChildren(details);
            } catch (Exception) {}
        }
        
        protected virtual void ClearChildren(ValueList<IQueryBuilderNode<T>> collectDestroyables) {
            collectDestroyables.Clear();
        }
        
        protected override void Visit<TResult>(IQueryBuilderVisitor<TResult, T> o) {
            foreach (IQueryBuilderNode<T> node in GetChildBuilders()) {
                node.IR(o);
            }
            // Children are visited before EH runs for this node, so the visitor sees nodes in
            // post-order.
            o.EH(this, GetOwner());
        }

        public void BuildStatement(BindContext ctx) {
            CollectTables(ctx);
            ApplyToChildren(0, ctx);
            ctx.IL(true);
        }
        
        public void CollectTables(BindContext ctx) {
            ValueList<SqlTable> result = CollectTableList(ctx, GetStatement());
            ctx.go(CountDepth(), result);
        }

        private void ApplyToChildren(int analysisLevel, BindContext ctxBlock) {
            foreach (IQueryBuilderNode<T> node in GetChildBuilders()) {
                // Child nodes that are not SubQueryBuilders are skipped, and each child finishes
                // before this node's ApplyToStatement. A root at level 0, child at 1 and
                // grandchild at 2 are applied as grandchild, child, root.
                bool typeCheck = (node is SubQueryBuilder<T>);
                if (typeCheck)
                    ((SubQueryBuilder<T>) node).ApplyToChildren(analysisLevel + 1, ctxBlock);
            }
            ApplyToStatement(analysisLevel, ctxBlock);
        }
        
        protected virtual ValueList<SqlTable> CollectTableList(BindContext ctx, SqlStatement stmt) {
            ValueList<SqlTable> result = new ValueList<SqlTable>();
            // The list holds at most one table; a null from GetTableOf leaves it empty.
            SqlTable s = GetOwnTable();
            if (s != null)
                result.Add(s);
            return result;
        }

        protected virtual SqlTable GetTableOf(SqlStatement query) {
            return query.GetTable();
        }
    }
}

/*
 * Wraps a function call as a computed column whose value is recomputed per row from the values of
 * its child nodes. The constructor picks the evaluator: a column aliased CAST, compared
 * case-insensitively, gets the cast-specific one. BindParameters must run before the column type
 * is known, because it binds every child and only then asks the evaluator for the return type that
 * GetCachedColumnInfo serves. When the function is evaluated on the server, both value methods
 * skip local evaluation and return EntryConstants.Unresolved.
 */
using System;
using EvdeFen.Sql;
namespace SharePointProvider {
    internal class FormulaColumn : ComputedColumn {
        /// <summary>
        /// Created on first use by GetChildren, so callers never get a null list.
        /// </summary>
        private ItemList<ISqlNode> children;
        private FunctionEvaluator evaluator;

        /// <summary>
        /// Holds the result of the most recent evaluation, including Unresolved for server-side
        /// functions.
        /// </summary>
        private IEntry lastValue;

        private bool evaluatedOnServer;

        private ColumnInfo columnInfo;

        internal FormulaColumn(SqlFormulaColumn query, string alias, JoinNode parent, IFunction func):base(alias, parent) {
            if (SplitHelper.EqualsIgnoreCase(alias, "CAST")) {
                evaluator = new CastFunctionEvaluator(func);
            } else {
                evaluator = new FunctionEvaluator(func);
            }
            this.evaluatedOnServer = func.IsEvaluatedOnServer();
            SetOwnerValue(query); 
        }

        /// <summary>
        /// Runs after the children are bound, because the cast evaluator reads the second child's
        /// expression to derive the type.
        /// </summary>
        protected ColumnInfo CreateColumnInfo() {
            int dataType = evaluator.GetReturnType(GetChildren());
            ColumnInfo result = new ColumnInfo(GetDisplayName(), GetColumnAlias(), dataType, AliasDefaults.GetTypeName(dataType));
            return result;
        }

        protected override ColumnInfo GetCachedColumnInfo() {
            // Until BindParameters sets columnInfo, only the name and alias are known, so each
            // call builds a ColumnInfo with no type.
            ColumnInfo result = columnInfo != null? columnInfo : new ColumnInfo(GetDisplayName(), GetColumnAlias());
            return result;
        }

        public override void ReplaceChild(ISqlNode no, ISqlNode newChild) {
            ItemList<ISqlNode> childNodes = GetChildren();

            if (no == null) {
                childNodes.Add(newChild);
            } else {
                for (int i = 0; i < childNodes.Size(); i++) {
                    ISqlNode node = childNodes.Get(i);
                    if (node == no) {
                        childNodes.Set(i, newChild);
                        break;
                    }
                }
            }
        }

        public override ItemList<ISqlNode> GetChildren() {
            if (children == null) children = new ItemList<ISqlNode>();
            ItemList<ISqlNode> result = children;
            return result;
        }

        public override bool AllChildrenReady() {
            // The foreach casts each child to JoinNode, so every child must be one. An empty list
            // counts as ready.
            foreach (JoinNode child in GetChildren()) {
                if (!child.HasExpression()) return false;
            }

            return true;
        }

        public override void BindParameters(IQueryProvider session) {
            foreach (JoinNode child in GetChildren()) {
                child.BindParameters(session);
            }

            // Comes after the loop because the return type can depend on the bound child
            // expressions.
            columnInfo = CreateColumnInfo();
        }

        public override IEntry GetEvaluatedValue(Row tuple) {
            if (this.evaluatedOnServer) return this.lastValue = EntryConstants.Unresolved;

            // Arguments are passed in child order. A DateTime is wrapped in DateTimeParser before
            // evaluation, and other values pass through unchanged.
            ItemList<object> values = new ItemList<object>();
            foreach (JoinNode child in GetChildren()) {
                object obj = child.ResolveValue(tuple).GetValue();
                if (obj != null && obj is DateTime) obj = new DateTimeParser((DateTime)obj);
                values.Add(obj);
            }

            return this.lastValue = new RowValue(evaluator.Evaluate(values.ToArray(typeof(object))));
        }

        /// <summary>
        /// Works like GetEvaluatedValue but reads each child by index. A child that yields no entry
        /// adds a null argument, so argument positions still line up with the children.
        /// </summary>
        public override IEntry GetRawValue(Row tuple) {
            if (this.evaluatedOnServer) return this.lastValue = EntryConstants.Unresolved;

            ItemList<object> values = new ItemList<object>();
            foreach (ISqlNode child in GetChildren()) {
                IEntry value = ((JoinNode)child).ResolveByIndex(tuple);
                if (value != null) {
                    object obj = value.GetValue();
                    if (obj != null && obj is DateTime) obj = new DateTimeParser((DateTime)obj);
                    values.Add(obj);
                } else {
                    values.Add(null);
                }
            }

            return this.lastValue = new RowValue(evaluator.Evaluate(values.ToArray(typeof(object))));
        }

        public override bool IsEvaluatedOnServer() {           
            return this.evaluatedOnServer;           
        }
    }
}

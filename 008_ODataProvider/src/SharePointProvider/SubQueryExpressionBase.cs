/*
 * Treats a sub-query as a value node: the sub-query runs once, its result is cached, and the same
 * result is returned for every row. Subclasses choose how the result set's shape is checked and
 * how it is read into a single entry. Execution happens in BindParameters through the session's
 * grouper, or earlier if BuildSql is called, and the result set is closed even when execution
 * fails. InSubQuery reads one column of distinct non-null values and renders them as an SQL IN
 * list.
 */
using System;
using EvdeFen.Sql;
namespace SharePointProvider {
    internal abstract class SubQueryExpressionBase:ValueExpression {
        private SqlSubQueryExpression expression;

        private IDataConnection connection;

        private JoinFactory tables;

        private IEntry cachedResult;

        private string alias;

        protected abstract ColumnExpression CreateNode(SqlSubQueryExpression expr, string alias, JoinNode parent, JoinFactory table, IDataConnection cp);

        protected abstract bool HasSingleColumn(IResultSet rs);

        protected abstract IEntry ReadResult(IResultSet rs);

        internal SubQueryExpressionBase(SqlSubQueryExpression expr, string alias, JoinNode parent, JoinFactory table, IDataConnection cp):base((SqlExpression)expr, parent, "", "") {
            this.expression=expr;
            this.tables=table;
            this.connection=cp;
            this.alias=alias;
        }

        public virtual string BuildSql(StatementGrouper c) {
            string result=SqlBuilder.CreateBuilder().BuildExpr(expression);
            return result;
        }

        /// <summary>
        /// A cached result skips the run, so the query executes once per instance as long as it
        /// yields a non-null result.
        /// </summary>
        protected IEntry ExecuteSubQuery(StatementGrouper con) {
            if (cachedResult!=null) return cachedResult;

            SqlQueryStatement query=expression.GetQuery();

            // Copies each parameter of the sub-query with its name, data type and value, so the
            // inner query runs with the same values.
            ItemList<QueryParameter> list=new ItemList<QueryParameter>();
            foreach (SqlValueExpression iConverted in query.GetParameterList()) {
                QueryParameter param=new QueryParameter(iConverted.GetParameterName(), iConverted.GetParameterDataType(), iConverted.GetParameterValue());
                list.Add(param);
            }

            IResultSet cr=null;
            try {
                cr=tables.ExecuteQuery(query, list, 0, con);
                // A result set of the wrong shape is rejected with the rebuilt SQL text in the
                // message, and the finally block still closes it.
                if (!HasSingleColumn(cr)) {
                    SqlBuilder builder=SqlBuilder.CreateBuilder();
                    string q=builder.Build(query);

                    throw new Exception("Sub-query is wrong or not supported: "+q);
                }

                cachedResult=ReadResult(cr);
                return cachedResult;
            } finally {
                if (cr!=null) cr.Close();
            }
        }

        public override void SetSource(ISqlNode no, ISqlNode newChild) {
        }

        /// <summary>
        /// The node has no child nodes and returns null, not an empty list.
        /// </summary>
        public override ItemList<ISqlNode> GetChildren() {
            ItemList<ISqlNode> result=null;
            return result;
        }

        public override bool HasExpression() {
            bool result=true;
            return result;
        }

        public override void BindParameters(IQueryProvider session) {
            if (cachedResult==null) {
                cachedResult=ExecuteSubQuery(session.GetPlan());
            }
        }

        /// <summary>
        /// The row is ignored. Until BindParameters runs, the cached value may be null.
        /// </summary>
        public override IEntry ResolveValue(Row tuple) {
            IEntry result=cachedResult;
            return result;
        }

        public override IEntry ResolveByIndex(Row tuple) {
            IEntry result=null;
            return result;
        }

        /// <summary>
        /// Builds a fresh instance from the same sub-query and settings, without the cached result,
        /// so the clone runs the sub-query again.
        /// </summary>
        protected override ColumnExpression CloneWith(int position, SqlClauseBuilder.ColumnNodeMap.ColumnNodeGroup group) {
            ColumnExpression result=CreateNode(expression, alias, GetOwner(), tables, connection);
            return result;
        }

        /// <summary>
        /// Uses the alias as both display name and alias; if building that fails, it falls back to
        /// the node's display name and column alias.
        /// </summary>
        public override ColumnInfo GetColumnInfoAt(int index) {
            try {
                return new ColumnInfo(alias, alias);
            } catch (Exception) {
                return new ColumnInfo(GetDisplayName(), GetColumnAlias());
            }
        }
    }

    internal class InSubQuery:SubQueryExpressionBase {
        /// <summary>
        /// Static and shared by all instances, and set once to non-strict formatting.
        /// </summary>
        private static ValueFormatter formatter;

        static InSubQuery() {
            formatter=ValueFormatter.ValueConverter.GetInstance();
            formatter.SetStrict(false);
        }

        internal InSubQuery(SqlSubQueryExpression expr, string alias, JoinNode parent, JoinFactory table, IDataConnection cp):base(expr, alias, parent, table, cp) {
        }

        protected override ColumnExpression CreateNode(SqlSubQueryExpression expr, string alias, JoinNode parent, JoinFactory table, IDataConnection cp) {
            ColumnExpression node=new InSubQuery(expr, alias, parent, table, cp);
            return node;
        }

        /// <summary>
        /// Accepts only a one-column result.
        /// </summary>
        protected override bool HasSingleColumn(IResultSet l) {
            return l.GetColumnCount()==1;
        }

        /// <summary>
        /// Reads every row, skips null values, and adds each duplicate only once.
        /// </summary>
        protected override IEntry ReadResult(IResultSet l) {
            ItemDictionary a=new ItemDictionary();
            while (l.Next()) {
                object o=l.GetValue(0);
                if (o!=null) {
                    a.AddIfAbsent(new RowValue(o));
                }
            }
            IEntry result=a;
            return result;
        }

        /// <summary>
        /// Example: if the sub-query yields 5 and a'b and the formatter renders them as they are,
        /// the output is IN ('5', 'a''b'), with each value quoted and embedded quotes doubled.
        /// Returns null when the sub-query gave no rows or only empty entries.
        /// </summary>
        public override string BuildSql(StatementGrouper c) {
            ItemDictionary temp=(ItemDictionary)ExecuteSubQuery(c);
            if (temp.GetSize()==0) return null;

            SqlTextBuilder2 sb=new SqlTextBuilder2();
            sb.Append("IN (");
            bool hasItems=false;
            foreach (IEntry temp2 in temp.Keys) {
                if (temp2.IsEmpty()) continue;
                if (hasItems) {
                    sb.Append(", ");
                }

                string text=Convert.ToString(formatter.Format(temp2.GetValue()));
                if (text!=null) text=text.Replace("'", "''");
                sb.Append("'").Append(text).Append("'");
                hasItems=true;
            }

            if (!hasItems) return null;

            sb.Append(")");
            return sb.ToString();
        }
    }
}

/*
 * Runs a subquery whose result serves as a set of values for an IN test. ReadValue collects every
 * non-null value of the first column into a DistinctValueSet. ToSqlExpressions and ToInClause then
 * turn that set into string literals, using the secondary settings' Jw string of each key.
 */
namespace ODataProvider {
    using System;
    using EvdeFen.Sql;

    class InSubQuery : CtG {
        internal InSubQuery(SqlSubQueryExpression sqe, String tableAlias, ConditionNode row, bool deep, ExecutionContext coeCache, IDataConnection conn)
        : base(sqe, tableAlias, row, deep, coeCache, conn, true) {
        }

        protected override Ctx CreateCopy(SqlSubQueryExpression subquery, String cacheRoot, ConditionNode row,
                bool deep, ExecutionContext coeCache, IDataConnection conn) {
            return new InSubQuery(subquery, cacheRoot, row, deep, coeCache, conn);
        }

        /// <summary>
        /// Only the column count is checked; any number of rows is accepted.
        /// </summary>
        protected override bool IsSingleColumn(IResultSet rs) {
            return (rs.GetColumnCount() == 1);
        }

        protected override CriteriaValue ReadValue(IResultSet ers) {
            ColumnInfo[] meta = ers.GetMetadata();
            int dt = meta[0].GetDataType();
            // With type code 16 the set compares values on their Jw string form.
            bool charOrVchar = dt == 16;
            DistinctValueSet cv = new DistinctValueSet(charOrVchar);
            while (ers.Next()) {
                object v = ers.GetValue(0);
                // Null values are skipped and never reach the set.
                if (v != null)
                    cv.AddValue(new EvaluatedResult(v, dt));
            }
            return cv;
        }

        public SqlExpression[] ToSqlExpressions() {
            DistinctValueSet cv = (DistinctValueSet)Y();
            // An empty set yields null rather than an empty array. Keys whose CU() is true are
            // left out below. The cast requires Y() to hold a DistinctValueSet.
            if (cv.a() == 0)
                return null;
            ValueList<SqlExpression> al = new ValueList<SqlExpression>();
            foreach (CriteriaValue val in cv.Keys) {
                if (val.CU())
                    continue;
                String literal = QueryContext.SettingsFor(false).Jw(val.Cx());
                al.Add(new SqlValueExpression(new SqlValue(SqlValueType.STRING, literal)));
            }
            SqlExpression[] result = (SqlExpression[])al.Y(typeof(SqlExpression));
            return result;
        }

        public string ToInClause() {
            DistinctValueSet cv = (DistinctValueSet)Y();
            if (cv.a() == 0)
                return null;
            // Builds text such as IN ('a', 'b') from each key's Jw string. Keys whose CU() is true
            // are left out, and if none remain the result is null, as it is for an empty set.
            CamlStringBuilder result = new CamlStringBuilder();
            result.vQ("IN (");
            bool appendComma = false;
            foreach (CriteriaValue val in cv.Keys) {
                if (val.CU())
                    continue;
                if (appendComma) {
                    result.vQ(", ");
                }
                result.vQ("'").vQ(QueryContext.SettingsFor(false).Jw(val.Cx())).vQ("'");
                appendComma = true;
            }
            if (!appendComma)
                return null;
            result.vQ(")");

            return result.ToString();
        }

    }
}

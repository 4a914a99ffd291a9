/*
 * Wraps one SQL comparison as a leaf node of a criteria tree, evaluating it in memory and
 * rendering it back to SQL text. The constructor reads the operator and picks one comparison
 * strategy, with a subquery taking precedence over the operator. Apply has to run before any
 * comparison, since it lets the strategy read its operands and LIKE compiles its regex there.
 * After that, CompareValues and EvaluateComparison hand each comparison to the strategy. Translate
 * turns the node into SQL: it splits IN lists into batched IN parts or per-value equality parts
 * when the column info allows, and otherwise prints the whole criteria. All strategies share one
 * rule: Compare yields MatchResult.Unknown whenever IsNullOperand holds.
 */
namespace RssDataProvider {

    using System;
    using System.Text.RegularExpressions;

    using EvdeFen.Sql;

    internal class SqlCriteriaFilter : CriteriaFilterBase, ICriteriaNode, IConditionFilter {

        /// <summary>
        /// Operator read once from the criteria; it selects the strategy and is what IsInOperator
        /// and GetOperator report.
        /// </summary>
        private EvdeFen.Sql.ComparisonType comparisonType;

        /// <summary>
        /// Assigned only in the constructor; Apply initializes it and every comparison is delegated
        /// to it.
        /// </summary>
        private SqlCriteriaFilter.ComparisonStrategy strategy;

        /// <summary>
        /// Null when the join or its table is null; any non-null value makes HasTableAlias true,
        /// which blocks the MatchResult.True short-circuit in Apply.
        /// </summary>
        private string tableAlias;

        /// <summary>
        /// Combined by OR with the base class's RequiresNullCheck; when true it also blocks the
        /// short-circuit in Apply.
        /// </summary>
        private bool nullCheckRequired;

        /// <summary>
        /// The base receives the operator as text. Strategy selection is first match: the subquery
        /// test runs before any operator test, so a subquery condition gets InSubqueryStrategy
        /// whatever its operator.
        /// </summary>
        public SqlCriteriaFilter(EvdeFen.Sql.SqlCriteria criteria, ICriteriaNode parent, EvdeFen.Sql.SqlJoin join, bool requiresNullCheck)
                : base(criteria.GetOperatorAsString(), parent, criteria) {
            this.comparisonType = criteria.GetOperator();
            EvdeFen.Sql.SqlTable table = join == null ? null : join.GetTable();
            this.tableAlias = table == null ? null : table.GetAlias();
            this.nullCheckRequired = requiresNullCheck;
            if (this.HasSubquery()) {
                this.strategy = new SqlCriteriaFilter.InSubqueryStrategy();
                return;
            }
            EvdeFen.Sql.ComparisonType type = this.comparisonType;
            if (type.Equals(EvdeFen.Sql.ComparisonType.EQUAL) || type.Equals(EvdeFen.Sql.ComparisonType.CONTAINS)) {
                this.strategy = new SqlCriteriaFilter.EqualStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.BIGGER)) {
                this.strategy = new SqlCriteriaFilter.GreaterThanStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.BIGGER_EQUAL)) {
                this.strategy = new SqlCriteriaFilter.GreaterOrEqualStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.SMALLER)) {
                this.strategy = new SqlCriteriaFilter.LessThanStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.SMALLER_EQUAL)) {
                this.strategy = new SqlCriteriaFilter.LessOrEqualStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.NOT_EQUAL)) {
                this.strategy = new SqlCriteriaFilter.NotEqualStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.IS)) {
                this.strategy = new SqlCriteriaFilter.IsNullStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.IS_NOT)) {
                this.strategy = new SqlCriteriaFilter.IsNotNullStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.LIKE)) {
                this.strategy = new SqlCriteriaFilter.LikeStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.IN)) {
                this.strategy = new SqlCriteriaFilter.InListStrategy();
                return;
            }
            if (type.Equals(EvdeFen.Sql.ComparisonType.NOT_IN)) {
                this.strategy = new SqlCriteriaFilter.NotInListStrategy();
                return;
            }
            // Any operator not listed here, CONTAINS aside (it shares EqualStrategy), gets a
            // strategy whose result is always MatchResult.Unknown.
            this.strategy = new SqlCriteriaFilter.PassThroughStrategy();
        }

        public EvdeFen.Sql.ComparisonType GetOperator() {
            return this.comparisonType;
        }

        /// <summary>
        /// Evaluated on each call rather than stored; the constructor and Translate both branch on
        /// it.
        /// </summary>
        public bool HasSubquery() {
            return this.D() is EvdeFen.Sql.SqlConditionInSelect;
        }

        /// <summary>
        /// True for IN only, so NOT_IN never takes the list-splitting path in Translate.
        /// </summary>
        public bool IsInOperator() {
            return this.comparisonType == EvdeFen.Sql.ComparisonType.IN;
        }

        /// <summary>
        /// The base Apply runs first, then the strategy reads the query state and both operands;
        /// for LIKE this is where the pattern is compiled, and an absent pattern throws here.
        /// </summary>
        public override void Apply(IQueryContext context) {
            base.Apply(context);
            this.strategy.Initialize(context.GetState(), base.c(), base.x());
            // Short-circuits to MatchResult.True only when an operand is visible and no table alias
            // or null check is involved on this node or its base.
            bool alwaysTrue = (base.c().IsVisible() || base.x().IsVisible()) && (!this.HasTableAlias() && !this.RequiresNullCheck());
            if (alwaysTrue) {
                this.SetOutcome(MatchResult.True);
            }
        }

        /// <summary>
        /// Always a leaf: this node has no child criteria.
        /// </summary>
        public override bool IsTerminal() {
            return true;
        }

        public override bool RequiresNullCheck() {
            return base.RequiresNullCheck() || this.nullCheckRequired;
        }

        public override bool HasTableAlias() {
            return this.tableAlias != null || base.HasTableAlias();
        }

        /// <summary>
        /// Returns only this node's alias, so it can be null while HasTableAlias is true because
        /// the base reports an alias.
        /// </summary>
        public override string GetTableAlias() {
            return this.tableAlias;
        }

        /// <summary>
        /// Returns the SQL for this node with a flag that starts as true for a non-final step and
        /// null for a final one. A subquery condition with a column on the left and a list on the
        /// right, whose column alias passes the AliasUtil check against the given table, may be
        /// printed as column plus list text. A plain IN over a literal list may be split by
        /// BuildColumnFilter. Every other case falls to the full criteria text at the end.
        /// </summary>
        internal FilterResult Translate(IBuildContext context, bool isFinal, EvdeFen.Sql.SqlTable table) {
            bool? resultFlag = !isFinal ? true : (bool?) null;
            if (this.HasSubquery()) {
                IVisibleRow left = base.c();
                IVisibleRow right = base.x();
                if (left is IColumnOperand && right is IListOperand) {
                    if (AliasUtil.x(((IColumnOperand)left).ny().GetAlias(), table.GetAlias())) {
                        // When this is the final step and the context asks for it, the node is
                        // marked MatchResult.True. No text is returned here; control falls through to
                        // the generic criteria text at the end.
                        if (isFinal && context.u()) {
                            this.SetOutcome(MatchResult.True);
                        } else if (!this.JZ(context.G(EvdeFen.Sql.OperationRank.Where))) {
                            isFinal = true;
                            resultFlag = null;
                            EvdeFen.Sql.SqlExpression column = ((EvdeFen.Sql.SqlCriteria)this.D()).GetLeft();
                            object info = context.r(this.D());
                            // When the column info's D() is true the list values go to
                            // BuildColumnFilter; a null return, as for an empty list, falls back
                            // to the list text below.
                            if (info is IColumnInfo && ((IColumnInfo)info).D()) {
                                EvdeFen.Sql.SqlExpression[] values = ((IListOperand)right).Q();
                                FilterResult result = this.BuildColumnFilter((IColumnInfo)info, column, values, isFinal, resultFlag);
                                if (result != null) {
                                    return result;
                                }
                            }
                            // If the list yields no text, the clause becomes IN (NULL) with a
                            // false flag, so a column rendered as c gives c IN (NULL).
                            string listText = ((IListOperand)right).k();
                            if (listText == null) {
                                resultFlag = false;
                                listText = "IN (NULL)";
                            }
                            TextBuilder builder = new TextBuilder();
                            EvdeFen.Sql.SqlBuilder sqlBuilder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
                            // Output is the column SQL, one space, then the list text as given.
                            builder.Append(sqlBuilder.BuildExpr(column));
                            builder.Append(" ").Append(listText);
                            return new FilterResult(isFinal, builder.ToString(), resultFlag);
                        }
                    }
                }
            } else {
                if (this.IsInOperator()) {
                    object info = context.r(this.D());
                    // Splitting applies only when the right side is a literal SqlExpressionList;
                    // anything else, or a null from BuildColumnFilter, reaches the generic text
                    // below.
                    if (info is IColumnInfo && ((IColumnInfo)info).D()) {
                        EvdeFen.Sql.SqlExpression list = ((EvdeFen.Sql.SqlCriteria)this.D()).GetRight();
                        if (list is EvdeFen.Sql.SqlExpressionList) {
                            EvdeFen.Sql.SqlExpression[] values = ((EvdeFen.Sql.SqlExpressionList)list).GetExprList();
                            FilterResult result = this.BuildColumnFilter((IColumnInfo)info,
                                        ((EvdeFen.Sql.SqlCriteria)this.D()).GetLeft(), values, isFinal, resultFlag);
                            if (result != null) {
                                return result;
                            }
                        }
                    }
                }
            }
            // Fallback: the whole criteria printed unchanged, also reached after the subquery
            // branch marks the node MatchResult.True.
            return new FilterResult(isFinal, EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildCriteria((EvdeFen.Sql.SqlCriteria)this.D()), resultFlag);
        }

        /// <summary>
        /// Wraps the current batch in a column IN (...) criteria and appends it as one part; it has
        /// to run before the caller clears the batch.
        /// </summary>
        private void AddInCriteria(ItemList<FilterPart> parts, ItemList<EvdeFen.Sql.SqlExpression> batch, EvdeFen.Sql.SqlExpression column, bool isFinal, bool? resultFlag) {
            EvdeFen.Sql.SqlExpressionList list = new EvdeFen.Sql.SqlExpressionList(batch.ToArray(typeof(EvdeFen.Sql.SqlExpression)));
            EvdeFen.Sql.SqlCriteria criteria =
                  new EvdeFen.Sql.SqlCriteria(
                  column,
                  EvdeFen.Sql.ComparisonType.IN,
                  list);
            parts.Add(new FilterPart(isFinal, EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildCriteria(criteria), resultFlag, true));
        }

        /// <summary>
        /// Returns null for a null or empty value list so Translate prints the criteria whole. When
        /// b() is true, values are grouped into IN parts of T() values each, with a shorter last
        /// group: 7 values with T() = 3 give IN parts of 3, 3 and 1. Otherwise each value becomes
        /// its own column = value part, so 3 values give 3 parts.
        /// </summary>
        private FilterResult BuildColumnFilter(IColumnInfo info, EvdeFen.Sql.SqlExpression column, EvdeFen.Sql.SqlExpression[] values, bool isFinal, bool? resultFlag) {
            FilterResult result;
            if (values != null && values.Length != 0) {
                ItemList<FilterPart> parts = new ItemList<FilterPart>();
                if (info.b()) {
                    ItemList<EvdeFen.Sql.SqlExpression> batch = new ItemList<EvdeFen.Sql.SqlExpression>();
                    foreach (EvdeFen.Sql.SqlExpression value in values) {
                        batch.Add(value);
                        // The size is tested right after each add, so a T() of zero or less never
                        // matches and all values end up in the single trailing batch.
                        if (batch.Size() == info.T()) {
                            this.AddInCriteria(parts, batch, column, isFinal, resultFlag);
                            batch.Clear();
                        }
                    }
                    // Flushes the remainder when the value count is not a multiple of T().
                    if (batch.Size() > 0) {
                        this.AddInCriteria(parts, batch, column, isFinal, resultFlag);
                    }
                } else {
                    foreach (EvdeFen.Sql.SqlExpression value in values) {
                        EvdeFen.Sql.SqlCriteria criteria = new EvdeFen.Sql.SqlCriteria(column, EvdeFen.Sql.ComparisonType.EQUAL, value);
                        parts.Add(new FilterPart(isFinal, EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildCriteria(criteria), resultFlag, true));
                    }
                }
                result = new FilterResult(parts);
            } else {
                result = null;
            }
            return result;
        }

        /// <summary>
        /// Both evaluation entry points end here, so the strategy's null rule and result apply to
        /// each comparison.
        /// </summary>
        protected override IValue CompareValues(IValue left, IValue right) {
            return this.strategy.Compare(left, right);
        }

        protected override IValue EvaluateComparison(IValue left, IValue right) {
            return this.CompareValues(left, right);
        }

        /// <summary>
        /// Backslash; ToRegexPattern strips it from escaped brackets and carets so LIKE character
        /// classes such as [a-c] or [^a] reach the regex intact.
        /// </summary>
        private static char EscapeChar = '\\';

        /// <summary>
        /// Regex metacharacters, escaped before LIKE wildcards are converted. Backslash, % and _
        /// are not in the class, so they pass through unchanged and ReplaceWildcard can still find
        /// % and _ and their backslash-escaped forms.
        /// </summary>
        private static Regex SpecialCharacters = new System.Text.RegularExpressions.Regex("[\\{\\}\\(\\)\\[\\]\\.\\+\\*\\?\\^\\$\\|]");

        /// <summary>
        /// Base for the per-operator comparisons. When IsNullOperand is true, Compare returns
        /// MatchResult.Unknown without calling ComputeResult.
        /// </summary>
        private abstract class ComparisonStrategy {
            protected abstract MatchResult ComputeResult(IValue left, IValue right);

            /// <summary>
            /// Default SQL-style rule: a null on either side makes the comparison unknown.
            /// </summary>
            protected virtual bool IsNullOperand(IValue left, IValue right) {
                return left.IsNull() || right.IsNull();
            }

            /// <summary>
            /// For example, GreaterThanStrategy given a null left value returns
            /// MatchResult.Unknown, and given 5 and 3 returns MatchResult.True because CompareTo is
            /// positive.
            /// </summary>
            public ComparisonResult Compare(IValue left, IValue right) {
                ComparisonResult result;
                if (this.IsNullOperand(left, right)) {
                    result = MatchResult.Unknown;
                } else {
                    result = this.ComputeResult(left, right);
                }
                return result;
            }

            /// <summary>
            /// Called from Apply before any comparison; the default ConfigureParameters does
            /// nothing, and among these strategies only LikeStrategy overrides it.
            /// </summary>
            public void Initialize(IQueryParameters parameters, IVisibleRow left, IVisibleRow right) {
                this.ConfigureParameters(parameters, left, right);
            }

            public virtual void ConfigureParameters(IQueryParameters parameters, IVisibleRow left, IVisibleRow right) {
            }
        }

        private sealed class GreaterThanStrategy : SqlCriteriaFilter.ComparisonStrategy {
            protected override MatchResult ComputeResult(IValue left, IValue right) {
                // Only the sign of CompareTo matters; the ordering itself comes from the value
                // type.
                return left.CompareTo(right) > 0 ? MatchResult.True : MatchResult.False;
            }
        }

        private sealed class GreaterOrEqualStrategy : SqlCriteriaFilter.ComparisonStrategy {
            protected override MatchResult ComputeResult(IValue left, IValue right) {
                return left.CompareTo(right) >= 0 ? MatchResult.True : MatchResult.False;
            }
        }

        private class EqualStrategy : SqlCriteriaFilter.ComparisonStrategy {
            protected override MatchResult ComputeResult(IValue left, IValue right) {
                return left.CompareTo(right) == 0 ? MatchResult.True : MatchResult.False;
            }
        }

        private class NotEqualStrategy : SqlCriteriaFilter.ComparisonStrategy {
            protected override MatchResult ComputeResult(IValue left, IValue right) {
                // Inverse of EqualStrategy for non-null operands; nulls still give
                // MatchResult.Unknown.
                return left.CompareTo(right) == 0 ? MatchResult.False : MatchResult.True;
            }
        }

        private sealed class LessThanStrategy : SqlCriteriaFilter.ComparisonStrategy {
            protected override MatchResult ComputeResult(IValue left, IValue right) {
                return left.CompareTo(right) < 0 ? MatchResult.True : MatchResult.False;
            }
        }

        private sealed class LessOrEqualStrategy : SqlCriteriaFilter.ComparisonStrategy {
            protected override MatchResult ComputeResult(IValue left, IValue right) {
                return left.CompareTo(right) <= 0 ? MatchResult.True : MatchResult.False;
            }
        }

        /// <summary>
        /// Reuses the equality test. The operand check is disabled so the comparison always runs
        /// through ComputeResult instead of returning MatchResult.Unknown.
        /// </summary>
        private sealed class IsNullStrategy : SqlCriteriaFilter.EqualStrategy {
            protected override bool IsNullOperand(IValue left, IValue right) {
                return false;
            }
        }

        /// <summary>
        /// Mirror of IsNullStrategy: runs even on null operands and inverts the equality result.
        /// </summary>
        private sealed class IsNotNullStrategy : SqlCriteriaFilter.NotEqualStrategy {
            protected override bool IsNullOperand(IValue left, IValue right) {
                return false;
            }
        }

        private sealed class LikeStrategy : SqlCriteriaFilter.ComparisonStrategy {
            /// <summary>
            /// Null until ConfigureParameters runs; ComputeResult depends on it, so Apply has to
            /// precede any LIKE comparison.
            /// </summary>
            private System.Text.RegularExpressions.Regex pattern;

            /// <summary>
            /// Prefixes each metacharacter with a backslash through $0, so a.b becomes a\.b.
            /// </summary>
            private string EscapeRegex(string text) {
                return SqlCriteriaFilter.SpecialCharacters.Replace(text, "\\$0");
            }

            /// <summary>
            /// Replaces unescaped wildcards and turns a backslash-escaped wildcard into the bare
            /// character, recursing past each escape. For a\%b% with % and .*, the escape is at
            /// index 1, head is a, tail b% becomes b.*, and the result is a%b.*.
            /// </summary>
            private string ReplaceWildcard(string text, string wildcard, string replacement) {
                int index = text.IndexOf("\\" + wildcard);
                string result;
                if (index >= 0) {
                    string head = text.Substring(0, index);
                    string tail = this.ReplaceWildcard(text.Substring(index + 2), wildcard, replacement);
                    result = head.Replace(wildcard, replacement) + wildcard + tail;
                } else {
                    result = text.Replace(wildcard, replacement);
                }
                return result;
            }

            /// <summary>
            /// Escaping has to come first, or the inserted .* and . would be escaped as well.
            /// Example: ab%_ becomes ab.*_, then ab.*., then ^ab.*.$; the anchors require the whole
            /// value to match.
            /// </summary>
            private string ToRegexPattern(string likePattern) {
                likePattern = EscapeRegex(likePattern);
                likePattern = this.ReplaceWildcard(likePattern, "%", ".*");
                likePattern = this.ReplaceWildcard(likePattern, "_", ".");
                // Undoes the escaping of [, ] and ^ so LIKE bracket classes work as regex classes.
                likePattern = likePattern.Replace(string.Concat(SqlCriteriaFilter.EscapeChar, "["), "[");
                likePattern = likePattern.Replace(string.Concat(SqlCriteriaFilter.EscapeChar, "]"), "]");
                likePattern = likePattern.Replace(string.Concat(SqlCriteriaFilter.EscapeChar, "^"), "^");
                string result = "^" + likePattern + "$";
                return result;
            }

            /// <summary>
            /// The pattern is taken from the right operand once, at Apply time; later Compare calls
            /// use the stored regex and ignore their right argument. An unknown or null right
            /// operand throws.
            /// </summary>
            public override void ConfigureParameters(IQueryParameters parameters, IVisibleRow left, IVisibleRow right) {
                if (!((ICriteriaNode)right).IsKnown() || ((IValue)right).IsNull()) {
                    throw new Exception("Absent LIKE pattern");
                }
                string likePattern = ((IValue)right).GetValue().ToString();
                string regexPattern = this.ToRegexPattern(likePattern);
                // Singleline lets . and .* span line breaks; IgnoreCase makes matching
                // case-insensitive.
                this.pattern = new Regex(regexPattern, RegexOptions.Singleline | RegexOptions.IgnoreCase);
            }

            /// <summary>
            /// Only a null left value yields MatchResult.Unknown, since the pattern was already
            /// checked in ConfigureParameters.
            /// </summary>
            protected override bool IsNullOperand(IValue left, IValue right) {
                return left.IsNull();
            }

            /// <summary>
            /// The left value is matched through its ToString text.
            /// </summary>
            protected override MatchResult ComputeResult(IValue left, IValue right) {
                return this.pattern.IsMatch(left.GetValue().ToString()) ? MatchResult.True : MatchResult.False;
            }
        }

        private class InListStrategy : SqlCriteriaFilter.ComparisonStrategy {
            /// <summary>
            /// Null checks move into ComputeResult, so a null left operand gives MatchResult.False
            /// rather than MatchResult.Unknown.
            /// </summary>
            protected override bool IsNullOperand(IValue left, IValue right) {
                return false;
            }

            /// <summary>
            /// Linear scan that stops at the first item whose CompareTo against the value is zero;
            /// a list that is not an IValueEnumerable counts as not containing it. The enumerator
            /// is disposed in the finally block even after an early break.
            /// </summary>
            protected virtual bool ContainsValue(IValue value, IValue list) {
                bool found = false;
                if (list is IValueEnumerable) {
                    RowEnumerator<IValue> items = ((IValueEnumerable)list).u();
                    try {
                        while (items.MoveNext()) {
                            IValue item = items.Current;
                            if (item.CompareTo(value) == 0) {
                                found = true;
                                break;
                            }
                        }
                    } finally {
                        if (items != null) {
                            ((IDisposable)items).Dispose();
                        }
                    }
                }
                return found;
            }

            protected override MatchResult ComputeResult(IValue left, IValue right) {
                // Example: 2 against a list holding 1, 2, 3 gives MatchResult.True; 4 gives
                // MatchResult.False.
                return left.IsNull() || !this.ContainsValue(left, right) ? MatchResult.False : MatchResult.True;
            }
        }

        /// <summary>
        /// Membership is tested against a value set rather than by scanning. Only the right operand
        /// can trigger MatchResult.Unknown.
        /// </summary>
        private sealed class InSubqueryStrategy : SqlCriteriaFilter.InListStrategy {
            /// <summary>
            /// A null left value still reaches the inherited ComputeResult, which returns
            /// MatchResult.False.
            /// </summary>
            protected override bool IsNullOperand(IValue left, IValue right) {
                return right.IsNull();
            }

            protected override bool ContainsValue(IValue value, IValue list) {
                return ((IValueSet)list).u(value);
            }
        }

        private sealed class NotInListStrategy : SqlCriteriaFilter.InListStrategy {
            /// <summary>
            /// A null left value or a found value gives MatchResult.False; only a non-null value
            /// absent from the list gives MatchResult.True, e.g. 4 against 1, 2, 3.
            /// </summary>
            protected override MatchResult ComputeResult(IValue left, IValue right) {
                return left.IsNull() || this.ContainsValue(left, right) ? MatchResult.False : MatchResult.True;
            }
        }

        private sealed class PassThroughStrategy : SqlCriteriaFilter.ComparisonStrategy {
            /// <summary>
            /// Both operands are ignored; the result holds even when neither is null.
            /// </summary>
            protected override MatchResult ComputeResult(IValue left, IValue right) {
                return MatchResult.Unknown;
            }
        }
    }
}

/*
 * Represents one comparison in a criteria tree, such as =, <, LIKE, IN, IS NULL or IN against a
 * subquery, and both evaluates it against values and renders it back into query text. The
 * constructor picks a private comparison strategy from the operator once. ApplyTo must run before
 * evaluation because it calls the strategy's prepare step, which compiles the LIKE regex.
 * Evaluation goes from CompareValues to the strategy's Check, which returns Unknown when a null
 * operand applies and otherwise the strategy's verdict. BuildCondition separately turns the
 * condition into a CriterionSet and splits large IN lists into several criteria when the
 * analyzer's execution tip asks for it.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;
    using System.Text.RegularExpressions;
    
    
    internal class CriteriaCondition : CriteriaOperandBase, ConditionNode, ConditionBase
    {
        
        /// <summary>
        /// Backslash, used when undoing the escapes that EscapeRegex puts before [, ] and ^ so that
        /// those characters keep their regex meaning in LIKE patterns.
        /// </summary>
        private static char EscapeChar = '\\';
        
        /// <summary>
        /// Matches one regex metacharacter from { } ( ) [ ] . + * ? ^ $ |. Backslash is not in the
        /// set, so a backslash in a LIKE pattern survives to mark an escaped wildcard.
        /// </summary>
        private static Regex RegexSpecialChars = new Regex("[\\{\\}\\(\\)\\[\\]\\.\\+\\*\\?\\^\\$\\|]");
        
        /// <summary>
        /// Operator read from the SQL criteria at construction; IsInOperator also tests it.
        /// </summary>
        private EvdeFen.Sql.ComparisonType comparisonType;
        
        /// <summary>
        /// Chosen once in the constructor and set on every branch, so it is never null afterwards;
        /// it holds per-condition state such as the compiled LIKE regex.
        /// </summary>
        private ComparisonStrategy strategy;
        
        /// <summary>
        /// Alias of the joined table, or null when there is no join or the join has no table.
        /// </summary>
        private string joinAlias;
        
        /// <summary>
        /// Combined with the base class flag in IsOptional.
        /// </summary>
        private bool optional;
        
        /// <summary>
        /// Base for the per-operator evaluation rules: Check applies the null test and hands the
        /// actual comparison to EvaluateOperands.
        /// </summary>
        private abstract class ComparisonStrategy
        {
            
            /// <summary>
            /// Hook called through Prepare; only LikeStrategy overrides it.
            /// </summary>
            public virtual void OnPrepare(ConditionWriter writer, ChildNode left, ChildNode right)
            {
            }
            
            /// <summary>
            /// Returns Unknown when HasNullOperand reports a null that counts, and the subclass
            /// verdict otherwise; e.g. 5 &gt; null gives Unknown and 5 &gt; 3 gives True.
            /// </summary>
            public CriteriaOutcome Check(CriteriaValue left, CriteriaValue right)
            {
                CriteriaOutcome result;
                bool hasValues = !HasNullOperand(left, right);
                if (hasValues)
                {
                    result = EvaluateOperands(left, right);
                }
                else
                {
                    result = CriteriaResult.Unknown;
                }
                return result;
            }
            
            /// <summary>
            /// Default SQL rule: a null on either side makes the outcome Unknown. Subclasses narrow
            /// or disable this rule.
            /// </summary>
            protected virtual bool HasNullOperand(CriteriaValue left, CriteriaValue right)
            {
                bool result = left.IsNull() || right.IsNull();
                return result;
            }
            
            protected abstract CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right);
            
            public void Prepare(ConditionWriter writer, ChildNode left, ChildNode right)
            {
                this.OnPrepare(writer, left, right);
            }
        }
        
        /// <summary>
        /// Used for IN against a subquery result; the right operand is expected to be a
        /// DistinctValueSet of the subquery values.
        /// </summary>
        private sealed class InSelectStrategy : InStrategy
        {

            /// <summary>
            /// Only a null value set makes the result Unknown; a null left value still reaches the
            /// inherited EvaluateOperands and yields False.
            /// </summary>
            protected override bool HasNullOperand(CriteriaValue left, CriteriaValue right)
            {
                bool result = right.IsNull();
                return result;
            }
            
            protected override bool ContainsOperand(CriteriaValue left, CriteriaValue right)
            {
                // The cast throws if right is not a DistinctValueSet.
                bool result = ((DistinctValueSet)(right)).ContainsValue(left);
                return result;
            }
        }
        
        /// <summary>
        /// Not sealed because IsNullStrategy reuses its CompareTo test.
        /// </summary>
        private class EqualStrategy : ComparisonStrategy
        {
            
            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                // Equality is whatever CriteriaValue.CompareTo defines, since a result of 0 is the
                // only test made.
                CriteriaResult result = (left.CompareTo(right) == 0 ? CriteriaResult.True : CriteriaResult.False);
                return result;
            }
        }
        
        private sealed class GreaterThanStrategy : ComparisonStrategy
        {
            
            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                CriteriaResult result = (left.CompareTo(right) > 0 ? CriteriaResult.True : CriteriaResult.False);
                return result;
            }
        }
        
        private sealed class GreaterOrEqualStrategy : ComparisonStrategy
        {
            
            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                CriteriaResult result = (left.CompareTo(right) >= 0 ? CriteriaResult.True : CriteriaResult.False);
                return result;
            }
        }
        
        private sealed class LessThanStrategy : ComparisonStrategy
        {
            
            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                CriteriaResult result = (left.CompareTo(right) < 0 ? CriteriaResult.True : CriteriaResult.False);
                return result;
            }
        }
        
        private sealed class LessOrEqualStrategy : ComparisonStrategy
        {
            
            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                CriteriaResult result = (left.CompareTo(right) <= 0 ? CriteriaResult.True : CriteriaResult.False);
                return result;
            }
        }
        
        /// <summary>
        /// Not sealed because IsNotNullStrategy reuses it.
        /// </summary>
        private class NotEqualStrategy : ComparisonStrategy
        {
            
            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                // Inverse of EqualStrategy for non-null operands; null operands never get here and
                // give Unknown.
                CriteriaResult result = (left.CompareTo(right) == 0 ? CriteriaResult.False : CriteriaResult.True);
                return result;
            }
        }
        
        /// <summary>
        /// IS NULL: turning off the null check lets a null left operand reach CompareTo against the
        /// right operand, so the answer is True or False and never Unknown.
        /// </summary>
        private sealed class IsNullStrategy : EqualStrategy
        {

            protected override bool HasNullOperand(CriteriaValue left, CriteriaValue right)
            {
                bool result = false;
                return result;
            }
        }
        
        /// <summary>
        /// IS NOT NULL: the same idea, applied to the not-equal test with nulls let through, so the
        /// result is always True or False.
        /// </summary>
        private sealed class IsNotNullStrategy : NotEqualStrategy
        {

            protected override bool HasNullOperand(CriteriaValue left, CriteriaValue right)
            {
                bool result = false;
                return result;
            }
        }
        
        /// <summary>
        /// LIKE: converts the pattern into an anchored, case-insensitive regex during Prepare and
        /// matches the string form of the left value against it.
        /// </summary>
        private sealed class LikeStrategy : ComparisonStrategy
        {
            
            /// <summary>
            /// Set by OnPrepare and read by EvaluateOperands, so Prepare must run first.
            /// </summary>
            private Regex pattern;
            
            /// <summary>
            /// Puts a backslash before each regex metacharacter through the $0 whole-match
            /// substitution; e.g. "a.b" becomes "a\.b".
            /// </summary>
            private string EscapeRegex(string text)
            {
                string escaped = RegexSpecialChars.Replace(text, "\\$0");
                return escaped;
            }
            
            /// <summary>
            /// Replaces every wildcard that has no backslash before it and turns each
            /// backslash-wildcard pair into the bare wildcard. It splits at the first escaped
            /// occurrence, replaces in the head, recurses on the text after the two-character
            /// escape and rejoins the parts with the literal wildcard; e.g. "50\%x%" with "%" gives
            /// "50" + "%" + "x.*".
            /// </summary>
            private string ReplaceUnescaped(string text, string wildcard, string replacement)
            {
                int index = text.IndexOf("\\" + wildcard);
                string result;
                if ((index >= 0))
                {
                    string head = TextHelper.Substring(text, 0, index).Replace(wildcard, replacement);
                    string tail = ReplaceUnescaped(TextHelper.Substring(text, (index + 2)), wildcard, replacement);
                    result = (head + (wildcard + tail));
                }
                else
                {
                    result = text.Replace(wildcard, replacement);
                }
                return result;
            }
            
            /// <summary>
            /// Order matters: metacharacters are escaped first so that the ".*" and "." put in for
            /// % and _ are not escaped afterwards. For example, "a_b%" is unchanged by escaping,
            /// becomes "a_b.*", then "a.b.*", and finally "^a.b.*$".
            /// </summary>
            private string LikeToRegex(string text)
            {
                text = EscapeRegex(text);
                text = ReplaceUnescaped(text, "%", ".*");
                text = ReplaceUnescaped(text, "_", ".");
                // Undoes the escaping of [, ] and ^ so that bracket sets such as [abc] or [^abc]
                // in the LIKE pattern act as regex character classes.
                text = text.Replace((EscapeChar + "["), "[");
                text = text.Replace((EscapeChar + "]"), "]");
                text = text.Replace((EscapeChar + "^"), "^");
                // The anchors make the whole value have to match, as LIKE requires, rather than
                // any substring.
                string result = ("^" + (text + "$"));
                return result;
            }
            
            public override void OnPrepare(ConditionWriter writer, ChildNode left, ChildNode right)
            {
                // The pattern must be a non-null constant; any other right operand is rejected
                // here, at binding, rather than at evaluation.
                bool missing = !(((ConditionNode)(right)).IsConstant() && (!((CriteriaValue)(right)).IsNull()));
                if (missing)
                {
                    throw new System.Exception("Absent LIKE pattern");
                }
                string likePattern = right.GetValue().ToString();
                string regexPattern = LikeToRegex(likePattern);
                // IgnoreCase makes matching case-insensitive, and Singleline lets "." and ".*"
                // span line breaks in the value.
                this.pattern = new Regex(regexPattern, (RegexOptions.IgnoreCase | RegexOptions.Singleline));
            }

            /// <summary>
            /// Only a null left value gives Unknown, because a null pattern has already been
            /// rejected in OnPrepare.
            /// </summary>
            protected override bool HasNullOperand(CriteriaValue left, CriteriaValue right)
            {
                bool result = left.IsNull();
                return result;
            }
            
            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                // Matches the ToString text of the left value, so non-string values are compared
                // by their string form.
                CriteriaResult result = (pattern.IsMatch(left.GetValue().ToString()) ? CriteriaResult.True : CriteriaResult.False);
                return result;
            }
        }
        
        /// <summary>
        /// IN against a literal list. It skips the shared null check, so a null left value gives
        /// False rather than Unknown.
        /// </summary>
        private class InStrategy : ComparisonStrategy
        {
            
            protected override bool HasNullOperand(CriteriaValue left, CriteriaValue right)
            {
                bool result = false;
                return result;
            }
            
            /// <summary>
            /// Scans the list in order and stops at the first item whose CompareTo with left
            /// returns 0. A right operand that is not an IEnumerableCriteria counts as containing
            /// nothing.
            /// </summary>
            protected virtual bool ContainsOperand(CriteriaValue left, CriteriaValue right)
            {
                CriteriaValue item;
                bool found = false;
                bool isList = (right is IEnumerableCriteria);
                if (isList)
                {
                    // The using block disposes the enumerator even when the loop breaks early.
                    using (ItemEnumerator<CriteriaValue> items = ((IEnumerableCriteria)(right)).GetEnumerator())
                    {
                        while (items.MoveNext())
                        {
                            item = items.Current;
                            if (item.CompareTo(left) == 0)
                            {
                                found = true;
                                break;
                            }
                        }
                    }
                }
                return found;
            }
            
            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                // e.g. 3 IN (1,3) is True, while 4 IN (1,3) and NULL IN (1,3) are both False.
                CriteriaResult result = (left.IsNull() || (!ContainsOperand(left, right)) ? CriteriaResult.False : CriteriaResult.True);
                return result;
            }
        }
        
        private sealed class NotInStrategy : InStrategy
        {

            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                // A null left value gives False for NOT IN as well, not True; e.g. 4 NOT IN (1,3)
                // is True and 3 NOT IN (1,3) is False.
                CriteriaResult result = (left.IsNull() || ContainsOperand(left, right) ? CriteriaResult.False : CriteriaResult.True);
                return result;
            }
        }

        /// <summary>
        /// Fallback for operators the constructor does not recognise.
        /// </summary>
        private sealed class UndefinedStrategy : ComparisonStrategy
        {

            /// <summary>
            /// Null operands also give Unknown through Check, so every input ends as Unknown.
            /// </summary>
            protected override CriteriaResult EvaluateOperands(CriteriaValue left, CriteriaValue right)
            {
                CriteriaResult result = CriteriaResult.Unknown;
                return result;
            }
        }
        
        /// <summary>
        /// Reads the operator and the join alias, then picks the strategy. A subquery IN condition
        /// always gets InSelectStrategy whatever its operator; otherwise the operator is matched in
        /// a fixed order.
        /// </summary>
        public CriteriaCondition(EvdeFen.Sql.SqlCriteria criteria, ConditionNode parent, EvdeFen.Sql.SqlJoin join, bool optional) : 
                base(criteria.GetOperatorAsString(), parent, criteria)
        {
            this.comparisonType = criteria.GetOperator();
            EvdeFen.Sql.SqlTable table = (join == null ? null : join.GetTable());
            this.joinAlias = (table == null ? null : table.GetAlias());
            this.optional = optional;
            EvdeFen.Sql.ComparisonType type;
            // x is reused as a "does not match" flag for each test below, and a false value
            // selects the strategy at that step.
            bool x = !IsInSelect();
            if (!x)
            {
                this.strategy = new InSelectStrategy();
            }
            else
            {
                type = this.comparisonType;
                // EQUAL and CONTAINS both map to EqualStrategy, so CONTAINS is evaluated as plain
                // equality.
                x = !type.Equals(EvdeFen.Sql.ComparisonType.EQUAL);
                if (x)
                {
                    x = !type.Equals(EvdeFen.Sql.ComparisonType.CONTAINS);
                }
                if (!x)
                {
                    this.strategy = new EqualStrategy();
                }
                else
                {
                    x = !type.Equals(EvdeFen.Sql.ComparisonType.BIGGER);
                    if (!x)
                    {
                        this.strategy = new GreaterThanStrategy();
                    }
                    else
                    {
                        x = !type.Equals(EvdeFen.Sql.ComparisonType.BIGGER_EQUAL);
                        if (!x)
                        {
                            this.strategy = new GreaterOrEqualStrategy();
                        }
                        else
                        {
                            x = !type.Equals(EvdeFen.Sql.ComparisonType.SMALLER);
                            if (!x)
                            {
                                this.strategy = new LessThanStrategy();
                            }
                            else
                            {
                                x = !type.Equals(EvdeFen.Sql.ComparisonType.SMALLER_EQUAL);
                                if (!x)
                                {
                                    this.strategy = new LessOrEqualStrategy();
                                }
                                else
                                {
                                    x = !type.Equals(EvdeFen.Sql.ComparisonType.NOT_EQUAL);
                                    if (!x)
                                    {
                                        this.strategy = new NotEqualStrategy();
                                    }
                                    else
                                    {
                                        x = !type.Equals(EvdeFen.Sql.ComparisonType.IS);
                                        if (!x)
                                        {
                                            this.strategy = new IsNullStrategy();
                                        }
                                        else
                                        {
                                            x = !type.Equals(EvdeFen.Sql.ComparisonType.IS_NOT);
                                            if (!x)
                                            {
                                                this.strategy = new IsNotNullStrategy();
                                            }
                                            else
                                            {
                                                x = !type.Equals(EvdeFen.Sql.ComparisonType.LIKE);
                                                if (!x)
                                                {
                                                    this.strategy = new LikeStrategy();
                                                }
                                                else
                                                {
                                                    x = !type.Equals(EvdeFen.Sql.ComparisonType.IN);
                                                    if (!x)
                                                    {
                                                        this.strategy = new InStrategy();
                                                    }
                                                    else
                                                    {
                                                        x = !type.Equals(EvdeFen.Sql.ComparisonType.NOT_IN);
                                                        if (!x)
                                                        {
                                                            this.strategy = new NotInStrategy();
                                                        }
                                                        else
                                                        {
                                                            // Any other operator gets UndefinedStrategy.
                                                            this.strategy = new UndefinedStrategy();
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        
        public EvdeFen.Sql.ComparisonType GetOperator()
        {
            EvdeFen.Sql.ComparisonType result = this.comparisonType;
            return result;
        }
        
        /// <summary>
        /// True when the underlying SQL condition is the subquery form of IN.
        /// </summary>
        public bool IsInSelect()
        {
            bool result = (base.GetSqlCondition() is EvdeFen.Sql.SqlConditionInSelect);
            return result;
        }
        
        /// <summary>
        /// Tests only the stored operator, independent of IsInSelect.
        /// </summary>
        public bool IsInOperator()
        {
            bool result = (this.comparisonType == EvdeFen.Sql.ComparisonType.IN);
            return result;
        }
        
        /// <summary>
        /// Binding step; it must come before evaluation because it prepares the strategy, which for
        /// LIKE compiles the pattern and may throw.
        /// </summary>
        public override void ApplyTo(BindContext context)
        {
            base.ApplyTo(context);
            this.strategy.Prepare(context.GetWriter(), GetLeftOperand(), GetRightOperand());
            // If an operand could not be resolved and the condition has neither an alias nor the
            // optional flag, the condition becomes a fixed True and so no longer filters anything.
            bool unresolved = ((GetLeftOperand().IsUnresolved() || GetRightOperand().IsUnresolved()) 
                        && (!(HasAlias() || this.IsOptional())));
            bool resolved = !unresolved;
            if (!resolved)
            {
                SetResult(CriteriaResult.True);
            }
        }
        
        public override bool IsTerminal()
        {
            bool result = true;
            return result;
        }
        
        /// <summary>
        /// True if either the base class or the constructor flag marks the condition optional.
        /// </summary>
        public override bool IsOptional()
        {
            bool result = (base.IsOptional() || this.optional);
            return result;
        }
        
        /// <summary>
        /// True when a join alias was captured or the base class reports one.
        /// </summary>
        public override bool HasAlias()
        {
            bool result = ((this.joinAlias != null) || base.HasAlias());
            return result;
        }
        
        /// <summary>
        /// Returns only the join alias, so it can be null even when HasAlias is true through the
        /// base class.
        /// </summary>
        public override string GetAlias2()
        {
            string result = this.joinAlias;
            return result;
        }
        
        /// <summary>
        /// Renders this condition as a CriterionSet for the given table. A subquery IN on a column
        /// of this table becomes an explicit IN list unless the analyzer already covers it at the
        /// Where rank. A literal IN may be split as the execution tip directs. Every other case
        /// falls back to the criteria text built from the SQL condition.
        /// </summary>
        internal CriterionSet BuildCondition(PushdownAnalyzer analyzer, bool exact, EvdeFen.Sql.SqlTable table)
        {
            // Nullable<bool> passed into each Criterion: null when the output is exact, true when
            // it is not.
            System.Nullable<bool> value = (exact ? null : new System.Nullable<bool>(true));
            CriterionSet result = null;
            if (IsInSelect())
            {
                ChildNode left = this.GetLeftOperand();
                ChildNode right = this.GetRightOperand();
                // Only a column compared with a subquery qualifies; any other in-select shape
                // falls through to the default rendering.
                if (left is ColumnOperand && right is InSubQuery)
                {
                    // The column must belong to the table being built, as AliasHelper compares the
                    // two aliases.
                    if (AliasHelper.SameAlias(((ColumnOperand)(left)).GetTable().GetAlias(), table.GetAlias()))
                    {
                        // Without exactness or an analyzer evaluation, the condition is marked
                        // True and the default rendering below still produces its text.
                        if (!exact || !analyzer.HasEvaluation())
                        {
                            this.SetResult(CriteriaResult.True);
                        }
                        else if (!this.IsContainedIn(analyzer.GetRankElements(EvdeFen.Sql.OperationRank.Where)))
                        {
                            // Reached only when the condition is not among the analyzer's
                            // Where-rank elements; the output is then forced to be exact with a
                            // null value.
                            exact = true;
                            value = null;
                            EvdeFen.Sql.SqlExpression leftExpression = ((EvdeFen.Sql.SqlCriteria)(base.GetSqlCondition())).GetLeft();
                            object tip = analyzer.GetExecutionTip(base.GetSqlCondition());
                            // A split tip lets the subquery values go out as several smaller
                            // criteria.
                            if (tip is ConstantMarker && ((ConstantMarker)(tip)).IsSplitIn())
                            {
                                EvdeFen.Sql.SqlExpression[] values = ((InSubQuery)(right)).ToSqlExpressions();
                                result = this.SplitInList(((ConstantMarker)(tip)), leftExpression, values, exact, value);
                            }
                            // No split happened, because there was no tip or no values, so a
                            // single IN clause is built.
                            if (result == null)
                            {
                                string inClause = ((InSubQuery)(right)).ToInClause();
                                // A null IN clause is replaced by IN (NULL) with value false, a
                                // clause that matches no rows in SQL.
                                if (inClause == null)
                                {
                                    value = false;
                                    inClause = "IN (NULL)";
                                }
                                CamlStringBuilder builder = new CamlStringBuilder();
                                EvdeFen.Sql.SqlBuilder sqlBuilder = EvdeFen.Sql.SqlBuilder.CreateBuilder();
                                // Produces text of the form "<left expression> IN (...)".
                                builder.Append(sqlBuilder.BuildExpr(leftExpression));
                                builder.Append(" ").Append(inClause);
                                result = new CriterionSet(exact, builder.ToString(), value);
                            }
                        }
                    }
                }
            }
            else
            {
                // Only a literal IN with an expression list on its right side can be split.
                if (this.IsInOperator())
                {
                    object tip = analyzer.GetExecutionTip(base.GetSqlCondition());
                    if (tip is ConstantMarker && ((ConstantMarker)(tip)).IsSplitIn())
                    {
                        EvdeFen.Sql.SqlExpression rightExpression = ((EvdeFen.Sql.SqlCriteria)(base.GetSqlCondition())).GetRight();
                        if (rightExpression is EvdeFen.Sql.SqlExpressionList)
                        {
                            EvdeFen.Sql.SqlExpression[] values = ((EvdeFen.Sql.SqlExpressionList)(rightExpression)).GetExprList();
                            result = this.SplitInList(((ConstantMarker)(tip)), ((EvdeFen.Sql.SqlCriteria)(base.GetSqlCondition())).GetLeft(), values, exact, value);
                        }
                    }
                }
            }
            // Default rendering: the whole SQL criteria as one CriterionSet with the current exact
            // and value.
            if (result == null)
            {
                result = new CriterionSet(exact, EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildCriteria(((EvdeFen.Sql.SqlCriteria)(base.GetSqlCondition()))), value);
            }
            return result;
        }
        
        /// <summary>
        /// Builds one "left IN (batch)" criterion from the batch values and appends it to criteria.
        /// </summary>
        private void AddInCriterion(ValueList<Criterion> criteria, ValueList<EvdeFen.Sql.SqlExpression> values, EvdeFen.Sql.SqlExpression left, bool exact, System.Nullable<bool> value)
        {
            EvdeFen.Sql.SqlExpressionList list = new EvdeFen.Sql.SqlExpressionList(values.ToArray(typeof(EvdeFen.Sql.SqlExpression)));
            EvdeFen.Sql.SqlCriteria inCriteria = new EvdeFen.Sql.SqlCriteria(left, EvdeFen.Sql.ComparisonType.IN, list);
            criteria.Add(new Criterion(exact, EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildCriteria(inCriteria), value, true));
        }
        
        /// <summary>
        /// Returns null for a null or empty list so the caller falls back to its own rendering.
        /// Otherwise every value ends up in exactly one criterion of the returned set.
        /// </summary>
        private CriterionSet SplitInList(ConstantMarker tip, EvdeFen.Sql.SqlExpression left, EvdeFen.Sql.SqlExpression[] values, bool exact, System.Nullable<bool> value)
        {
            CriterionSet result;
            bool hasValues = (values != null && values.Length != 0);
            if (!hasValues)
            {
                result = null;
            }
            else
            {
                ValueList<Criterion> criteria = new ValueList<Criterion>();
                if (!tip.UseOrEquals())
                {
                    // Batches of GetMaxInSize values: e.g. 7 values with a maximum of 3 give IN
                    // lists of 3, 3 and 1. A maximum below 1 never equals the count after an Add,
                    // so in that case all values go into the final batch.
                    ValueList<EvdeFen.Sql.SqlExpression> batch = new ValueList<EvdeFen.Sql.SqlExpression>();
                    for (int index = 0; (index < values.Length); index = (index + 1))
                    {
                        batch.Add(values[index]);
                        if (batch.GetCount() == tip.GetMaxInSize())
                        {
                            this.AddInCriterion(criteria, batch, left, exact, value);
                            // The batch is cleared once its criterion has been added, so it can
                            // collect the next group.
                            batch.Clear();
                        }
                    }
                    if (batch.GetCount() > 0)
                    {
                        this.AddInCriterion(criteria, batch, left, exact, value);
                    }
                }
                else
                {
                    // Or-equals mode: one EQUAL criterion per value, so 3 values give 3 criteria.
                    for (int index = 0; (index < values.Length); index = (index + 1))
                    {
                        EvdeFen.Sql.SqlCriteria equalCriteria = new EvdeFen.Sql.SqlCriteria(left, EvdeFen.Sql.ComparisonType.EQUAL, values[index]);
                        criteria.Add(new Criterion(exact, EvdeFen.Sql.SqlBuilder.CreateBuilder().BuildCriteria(equalCriteria), value, true));
                    }
                }
                result = new CriterionSet(criteria);
            }

            return result;
        }
        
        /// <summary>
        /// Evaluation entry point from the base class; the strategy applies the null rules and then
        /// the operator test.
        /// </summary>
        protected override CriteriaValue CompareValues(CriteriaValue left, CriteriaValue right)
        {
            CriteriaValue result = strategy.Check(left, right);
            return result;
        }
        
        /// <summary>
        /// Takes the same path as CompareValues.
        /// </summary>
        protected override CriteriaValue CompareOperandsSafe(CriteriaValue left, CriteriaValue right)
        {
            CriteriaValue result = CompareValues(left, right);
            return result;
        }
    }
}

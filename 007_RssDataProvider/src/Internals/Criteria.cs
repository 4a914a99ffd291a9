// What a condition node of the in-memory query layer (SqlCriteriaFilter) stands on, written from its
// calls: values and comparison outcomes, the node base with its two operands (taken from the
// condition's left and right sides), and the pieces of criteria text it translates into.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using EvdeFen.Sql;

    /// <summary>A value in a condition: whether it is null, how it compares with another, the value.</summary>
    internal interface IValue
    {
        bool IsNull();
        int CompareTo(IValue other);
        object GetValue();
    }

    /// <summary>A node of a condition: IsKnown whether its value is known before any row is read.</summary>
    internal interface ICriteriaNode
    {
        bool IsKnown();
    }

    /// <summary>A condition node that filters rows.</summary>
    internal interface IConditionFilter
    {
    }

    /// <summary>A list of values (the right side of IN): u walks them.</summary>
    internal interface IValueEnumerable
    {
        RowEnumerator<IValue> u();
    }

    /// <summary>A set of values (the rows of a subquery): u whether it holds a value.</summary>
    internal interface IValueSet
    {
        bool u(IValue value);
    }

    /// <summary>An operand that is a column: ny the table it belongs to.</summary>
    internal interface IColumnOperand
    {
        SqlTable ny();
    }

    /// <summary>An operand that is a list: Q its expressions, k its text ("IN (...)"), null when unknown.</summary>
    internal interface IListOperand
    {
        SqlExpression[] Q();
        string k();
    }

    /// <summary>What a column of a condition allows: D whether IN on it is split, b whether in batches, T the batch size.</summary>
    internal interface IColumnInfo
    {
        bool D();
        bool b();
        int T();
    }

    /// <summary>
    /// The translation of a condition: u whether the last step marks it as handled, G whether an
    /// operation (WHERE ...) goes to the source, r what is known of a condition's column.
    /// </summary>
    internal interface IBuildContext
    {
        bool u();
        bool G(OperationRank rank);
        object r(SqlExpression condition);
    }

    /// <summary>Compares two values: numbers as numbers, dates as dates, else text (ordinal).</summary>
    internal static class ValueComparer
    {
        public static int Compare(object a, object b)
        {
            if (a == null || b == null) return a == null ? (b == null ? 0 : -1) : 1;
            if (IsNumber(a) && IsNumber(b)) return Convert.ToDecimal(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(b, CultureInfo.InvariantCulture));
            if (a is DateTime da && b is DateTime db) return da.CompareTo(db);
            if (a is bool ba && b is bool bb) return ba.CompareTo(bb);
            decimal na, nb;
            if ((IsNumber(a) || IsNumber(b))
                && decimal.TryParse(Convert.ToString(a, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, out na)
                && decimal.TryParse(Convert.ToString(b, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, out nb))
            {
                return na.CompareTo(nb);
            }
            return string.CompareOrdinal(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture));
        }

        private static bool IsNumber(object o) => o is sbyte || o is byte || o is short || o is ushort || o is int || o is uint || o is long || o is ulong || o is float || o is double || o is decimal;
    }

    /// <summary>The outcome of a comparison: true, false or unknown (a null took part).</summary>
    internal class ComparisonResult : IValue
    {
        private readonly bool? value;

        protected ComparisonResult(bool? value) { this.value = value; }

        public bool IsNull() => value == null;

        public int CompareTo(IValue other) => ValueComparer.Compare(GetValue(), other.GetValue());

        public object GetValue() => value;
    }

    /// <summary>The three outcomes: true, false, unknown.</summary>
    internal sealed class MatchResult : ComparisonResult
    {
        public static readonly MatchResult True = new MatchResult(true);
        public static readonly MatchResult False = new MatchResult(false);
        public static readonly MatchResult Unknown = new MatchResult(null);

        private MatchResult(bool? value) : base(value) { }
    }

    /// <summary>
    /// An operand of a condition, from the condition's side: a value (known before any row), a
    /// column (its value comes with the row), or a list (IN). It is never handled by the source
    /// (IsVisible false): this layer evaluates every condition itself.
    /// </summary>
    internal sealed class OperandNode : IVisibleRow, ICriteriaNode, IValue, IColumnOperand, IListOperand, IValueEnumerable
    {
        private readonly SqlExpression expression;
        private readonly object value;
        private readonly bool known;

        public OperandNode(SqlExpression expression)
        {
            this.expression = expression;
            if (expression != null && !(expression is SqlExpressionList) && !(expression is SqlColumn) && expression.IsEvaluatable())
            {
                SqlValue v = expression.Evaluate();
                value = v == null || v.IsNull() ? null : v.GetOriginalValue();
                known = true;
            }
        }

        public bool IsVisible() => false;

        public bool IsEditable() => false;

        public bool IsKnown() => known;

        public bool IsNull() => value == null;

        public int CompareTo(IValue other) => ValueComparer.Compare(value, other.GetValue());

        public object GetValue() => value;

        public SqlTable ny() => expression is SqlColumn column ? column.GetTable() : null;

        public SqlExpression[] Q() => expression is SqlExpressionList list ? list.GetExprList() : new SqlExpression[0];

        public string k()
        {
            if (!(expression is SqlExpressionList list)) return null;
            SqlBuilder builder = SqlBuilder.CreateBuilder();
            return "IN (" + string.Join(", ", Array.ConvertAll(list.GetExprList(), e => builder.BuildExpr(e))) + ")";
        }

        public RowEnumerator<IValue> u()
        {
            List<IValue> items = new List<IValue>();
            foreach (SqlExpression e in Q()) items.Add(new OperandNode(e));
            return new RowEnumerator<IValue>(items);
        }
    }

    /// <summary>
    /// A comparison node of a condition tree: its operator, its parent node, its condition (D) and
    /// the two operands taken from the condition's sides (c left, x right). SetOutcome sets the node's
    /// outcome when it is known without reading rows; Apply readies the node for a query.
    /// </summary>
    internal abstract class CriteriaFilterBase : ICriteriaNode
    {
        private readonly string operatorText;
        private readonly ICriteriaNode parent;
        private readonly SqlExpression condition;
        private readonly OperandNode left;
        private readonly OperandNode right;
        private IValue outcome;

        protected CriteriaFilterBase(string operatorText, ICriteriaNode parent, SqlExpression condition)
        {
            this.operatorText = operatorText;
            this.parent = parent;
            this.condition = condition;
            SqlCriteria criteria = condition as SqlCriteria;
            left = new OperandNode(criteria == null ? null : criteria.GetLeft());
            right = new OperandNode(criteria == null ? null : criteria.GetRight());
        }

        public SqlExpression D() => condition;

        public IVisibleRow c() => left;

        public IVisibleRow x() => right;

        /// <summary>Readies the node for a query: no outcome is known yet.</summary>
        public virtual void Apply(IQueryContext context)
        {
            outcome = null;
        }

        public bool IsKnown() => outcome != null;

        public void SetOutcome(IValue value) => outcome = value;

        public virtual bool IsTerminal() => false;

        /// <summary>Whether nulls must be checked: the parent node's answer (none at the top).</summary>
        public virtual bool RequiresNullCheck() => parent is CriteriaFilterBase node && node.RequiresNullCheck();

        public virtual bool HasTableAlias() => parent is CriteriaFilterBase node && node.HasTableAlias();

        public virtual string GetTableAlias() => parent is CriteriaFilterBase node ? node.GetTableAlias() : null;

        /// <summary>Whether the node stays with this layer: its outcome is known, or its operation does not go to the source.</summary>
        public bool JZ(bool toSource) => IsKnown() || !toSource;

        protected abstract IValue CompareValues(IValue left, IValue right);

        protected abstract IValue EvaluateComparison(IValue left, IValue right);

        public override string ToString() => operatorText;
    }

    /// <summary>
    /// Criteria text a condition translates into: whether it is the final filter, the text, and
    /// whether it holds (null unknown); or the parts it is split into.
    /// </summary>
    internal class FilterResult
    {
        public readonly bool IsFinal;
        public readonly string Text;
        public readonly bool? Holds;
        public readonly ItemList<FilterPart> Parts;

        public FilterResult(bool isFinal, string text, bool? holds)
        {
            IsFinal = isFinal;
            Text = text;
            Holds = holds;
        }

        public FilterResult(ItemList<FilterPart> parts)
        {
            Parts = parts;
        }
    }

    /// <summary>One part of a split condition (one IN batch or one equality); Split marks it as such.</summary>
    internal sealed class FilterPart : FilterResult
    {
        public readonly bool Split;

        public FilterPart(bool isFinal, string text, bool? holds, bool split) : base(isFinal, text, holds)
        {
            Split = split;
        }
    }

    internal static class AliasUtil
    {
        /// <summary>Whether two aliases name the same table (case ignored; two missing aliases match).</summary>
        public static bool x(string a, string b) => string.Equals(a ?? "", b ?? "", StringComparison.OrdinalIgnoreCase);
    }
}

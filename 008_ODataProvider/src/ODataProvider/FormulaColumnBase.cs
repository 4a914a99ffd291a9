/*
 * Base for computed columns whose evaluation and column metadata come from subclasses. Binding
 * through CQ caches the result of CreateColumnInfo, and gS returns that cache once it is set.
 * Children are held in a lazily created list that gv edits in place. Both evaluation entry points
 * pass straight to the abstract hooks.
 */
namespace ODataProvider {
using EvdeFen.Sql;

internal abstract class FormulaColumnBase : ExpressionBase {
    private ValueList<ChildNode> children;
    /// <summary>
    /// Stays null until CQ runs; until then gS defers to a(b).
    /// </summary>
    private ColumnInfo columnInfo = null;

    protected abstract ColumnInfo CreateColumnInfo(BindContext a);

    protected abstract CriteriaValue EvaluateDefault(EvalContext a);

    protected abstract CriteriaValue EvaluateOrNull(EvalContext a);

    internal FormulaColumnBase(SqlFormulaColumn b, string c, ConditionNode d) : base(c, d) {
        CL(b);
    }

    protected override ColumnInfo gS(int b, int c) {
        return columnInfo != null ? columnInfo : a(b);
    }

    /// <summary>
    /// Replaces the child that is the same object as b with c. A null b appends c instead, and a b
    /// that is not in the list leaves the list unchanged.
    /// </summary>
    public override void gv(ChildNode b, ChildNode c) {
        ValueList<ChildNode> d = CC();
        bool e = b == null;
        if (e) {
            d.Add(c);
            return;
        }
        
        for (int g = 0; g < d.GetCount(); g++) {
            ChildNode j = d.Get(g);
            bool k = (object)j == (object)b;
            if (k) {
                d.Set(g, c);
                return;
            }
        }
    }

    public override ValueList<ChildNode> CC() {
        bool b = children == null;
        if (b) {
            children = new ValueList<ChildNode>();
        }
        
        return children;
    }

    /// <summary>
    /// Returns true for an empty child list; otherwise it stops at the first child whose CI is
    /// false.
    /// </summary>
    public override bool CI() {
        foreach (ChildNode a in CC()) {
            bool b = a.CI();
            if (!b) {
                return false;
            }
        }
        
        return true;
    }

    public override void CQ(BindContext a) {
        columnInfo = CreateColumnInfo(a);
    }

    protected override CriteriaValue Co(EvalContext a) {
        return EvaluateDefault(a);
    }

    public override CriteriaValue Cv(EvalContext a) {
        return EvaluateOrNull(a);
    }
}
}

/*
 * Computed column backed by an IFunction. Binding flattens every child's operands into function
 * arguments: evaluatable column expressions are passed as fixed values and all others as column
 * metadata. The function then chooses between a dynamic binding and a fixed result. A fixed result
 * is stored in constantValue, and both evaluation paths return it without calling the function;
 * otherwise each row's child values are gathered and passed to function.Evaluate. Binding must run
 * first, because it sets constantValue and dataType.
 */
namespace ODataProvider {
using System;
using System.Collections.Generic;
using EvdeFen.Sql;


internal sealed class FunctionColumn : FormulaColumnBase {
    private IFunction function;
    private CriteriaValue constantValue;
    /// <summary>
    /// Stays -99 until binding; it is the type given to every per-row EvaluatedResult.
    /// </summary>
    private int dataType = -99;

    public FunctionColumn(SqlFormulaColumn b, string c, ConditionNode d, IFunction e) : base(b, c, d) {
        function = e;
    }

    protected override ColumnInfo CreateColumnInfo(BindContext a) {
        List<IFunctionArg> b = new List<IFunctionArg>();
        foreach (ConditionNode e in GetChildren()) {
            e.BindColumn(a);
            // Operand position within the current child, used to fetch that operand's column info.
            // It restarts at zero for each child while the argument list keeps growing across
            // children.
            int g = 0;
            ConditionNode[] j = e.GetOperands();
            for (int k = 0; k < j.Length; k++) {
                ConditionNode l = j[k];
                ColumnInfo n = null;
                SqlValue p = null;
                bool q = l is ColumnOperand;
                if (q) {
                    SqlExpression r = ((ColumnOperand)l).GetExpression();
                    bool s = r != null && r.IsEvaluatable();
                    if (s) {
                        p = r.Evaluate();
                    }
                }
                
                // An operand gets either a value or column info, never both: metadata is fetched
                // only when no fixed value was produced.
                bool t = p == null;
                if (t) {
                    n = l.ColumnInfoAt(-1, g);
                }
                
                g++;
                b.Add(new FunctionArgument(n, p));
            }
        }
        IFunctionArg u = function.Prepare(b.ToArray());
        bool v = u.GetDynamicBinding() != null;
        ColumnInfo w;
        // A dynamic binding leaves constantValue null, so evaluation calls the function for each
        // row.
        if (v) {
            w = u.GetDynamicBinding();
        } else {
            SqlValue x = u.GetStaticBinding ();
            // The type stays -99 when the static binding holds no value, and in that case the
            // constant is the null outcome.
            int y = -99;
            bool z = x != null;
            if (z) {
                y = x.GetDataType();
                this.constantValue = ColumnReference.ToValue(x, x.GetValueAsString("<null>"), y);
            } else {
                this.constantValue = CriteriaOutcome.Null;
            }
            
            w = new MetaInfo(-1, "", "", "", "", Formula(), GetAlias(), y, 0, TypeMapper.GetTypeName(y), 0, 0, false, false, false, true, true, false, false, null, null, null);
        }
        
        dataType = w.GetDataType();
        return w;
    }

    protected override CriteriaValue EvaluateDefault(EvalContext a) {
        bool b = constantValue != null;
        CriteriaValue g;
        if (b) {
            g = constantValue;
        } else {
            ValueList<object> c = new ValueList<object>();
            foreach (ChildNode d in GetChildren()) {
                CriteriaValue e = d.Evaluate(a);
                object f = e.GetValue();
                // DateTime values are wrapped in a DateTimeParser that carries the child's date
                // kind before they reach the function.
                bool j = (f != null && f is DateTime);
                if (j) {
                    f = new DateTimeParser((DateTime)f);
                    QueryContext.ApplyDateKind((DateTimeParser)f, e.GetDateKind());
                }
                
                c.Add(f);
            }
            
            g = new EvaluatedResult(function.Evaluate(c.ToArray(typeof(object))), dataType);
        }
        
        return g;
    }

    protected override CriteriaValue EvaluateOrNull(EvalContext a) {
        bool b = constantValue != null;
        CriteriaValue g;
        if (b) {
            g = constantValue;
        } else {
            ValueList<object> c = new ValueList<object>();
            foreach (ChildNode f in GetChildren()) {
                // A null child result still adds a null argument, so argument positions stay
                // aligned with the children.
                CriteriaValue d = f.EvaluateWithFallback(a);
                bool e = d != null;
                if (e) {
                    object h = d.GetValue();
                    bool j = (h != null && h is DateTime);
                    if (j) {
                        h = new DateTimeParser((DateTime)h);
                        QueryContext.ApplyDateKind((DateTimeParser)h, d.GetDateKind());
                    }
                    
                    c.Add(h);
                } else {
                    c.Add(null);
                }
            }
            
            g = new EvaluatedResult(function.Evaluate(c.ToArray(typeof(object))), dataType);
        }
        
        return g;
    }
}
}

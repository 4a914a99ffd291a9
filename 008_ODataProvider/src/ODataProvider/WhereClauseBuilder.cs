/*
 * Turns a query's condition nodes into the text of WHERE clauses for a remote source, with
 * optional ORDER BY, LIMIT and OFFSET, asking the PushdownAnalyzer what the source accepts.
 * BuildWhereClauses runs AnalyzeConditions, which fills tableCriteria and may remove order-by
 * nodes from the caller's list; IsTableFullyHandled reads tableCriteria afterwards. Checking
 * pushability also records query parameters by upper-case table alias for GetTableParameters.
 * Separately, Initialize runs once and collects join conditions between tables into the
 * pending-change store, which GetPendingChanges reads per table.
 */
namespace ODataProvider {
using System;
using EvdeFen.Sql;

internal class WhereClauseBuilder {
    /// <summary>
    /// limit and offset start as given. AnalyzeConditions sets them to -1 whenever some condition
    /// cannot be fully handled by the source, which drops LIMIT and OFFSET from the clause.
    /// </summary>
    private int limit;
    private int offset;
    private PushdownAnalyzer analyzer;
    private IPendingChangeStore pendingChanges = new PendingChangeMap();
    private bool initialized = false;
    private StringDictionary<SqlTable,CriterionSet> tableCriteria = new StringDictionary<SqlTable,CriterionSet>();
    private StringDictionary<string,QueryParameterCollection> tableParameters = new StringDictionary<string,QueryParameterCollection>();

    public WhereClauseBuilder(int a, int b, PushdownAnalyzer c) {
        limit = a;
        offset = b;
        this.analyzer = c;
    }

    private bool IsEqual(ComparisonType a) {
        bool b = a.Equals(ComparisonType.EQUAL);
        return b;
    }

    private bool IsAnd(SqlLogicalOperator a) {
        bool b = a.Equals(SqlLogicalOperator.And);
        return b;
    }

    private void AnalyzeConditions(ValueList<ConditionNode> a, ValueList<SqlTable> b, StringDictionary<SqlTable,CriterionSet> c, StringDictionary<SqlTable,string> g) {
        SqlBuilder j = SqlBuilder.CreateBuilder();
        // r tracks whether LIMIT and OFFSET may be kept. It can start true only when the analyzer
        // reports a partial result and there is exactly one table, and any condition the source
        // cannot take exactly turns it false.
        bool k = analyzer != null && analyzer.GetResultInfo() == ResultInfo.Partial;
        bool n = b.GetCount() == 1;
        bool r = k && n;
        for (int t = 0; t < a.GetCount(); t++) {
            ConditionNode v = a.Get(t);
            // Computed, grouped, aliased or optional conditions are never pushed and turn r false.
            bool x = !v.IsComputed() && !v.HasGrouping() && !v.HasAlias() && !v.IsOptional();
            if (!x) {
                r = false;
                continue;
            }
            bool aa = n && k && v.HasOrdering();
            if (aa) {
                foreach (SqlTable y in b) {
                    string z = BuildOrderBy(v, y, j);
                    if (z != null) {
                        g.Put(y, z);
                        // A pushed ORDER BY is removed from the caller's list, and t is stepped
                        // back so that the next node, which shifts into this slot, is not skipped.
                        a.RemoveAt(t--);
                    } else {
                        r = false;
                    }
                }
                continue;
            }
            // Non-terminal nodes are skipped without affecting r.
            bool ab = v.IsTerminal();
            if (!ab) {
                continue;
            }
            // May throw when the condition contains an AND whose two sides must both be evaluated
            // on the client.
            CheckUnsupported(v);
            foreach (SqlTable ac in b) {
                bool ad = this.analyzer.CanFilter();
                if (!ad) {
                    r = false;
                    continue;
                }
                CriterionSet ae = BuildCriteria(v, ac);
                if (ae == null) {
                    r = false;
                    continue;
                }
                ae.OrAll();
                bool af = ae.HasMultiple();
                if (af) {
                    r = false;
                }
                // An unknown set is stored and leaves r as it is. An exact false set is stored
                // too, while any other result is left out of tableCriteria and disables LIMIT and
                // OFFSET.
                bool ag = ae.IsUnknown();
                if (ag) {
                    c.Put(ac, ae);
                    continue;
                }
                bool ah = ae.IsFalse() && ae.IsExact();
                if (ah) {
                    c.Put(ac, ae);
                } else {
                    r = false;
                }
            }
        }
        bool ai = r;
        if (!ai) {
            limit = -1;
            offset = -1;
        }
    }

    private void CheckUnsupported(ConditionNode a) {
        bool b = !(a is CriteriaOperandBase);
        if (!b) {
            // These calls matter only through the exception that IsClientEvaluated may throw.
            IsClientEvaluated(((CriteriaOperandBase)a).GetSqlExpression());
        }
        
        b = !(a is NotCondition);
        if (!b) {
            IsClientEvaluated(((NotCondition)a).GetCondition());
        }
    }

    /// <summary>
    /// Returns true when the analyzer's execution tip for an IN condition or a sub-select condition
    /// is a marked ConstantMarker. NOT passes through, OR is true if either side is, and every
    /// other expression is false. An AND with both sides client-evaluated throws; otherwise AND
    /// yields false.
    /// </summary>
    private bool IsClientEvaluated(SqlExpression a) {
        object b;
        bool c;
        bool d = !(a is SqlConditionInSelect) && (!(a is SqlCriteria) || !(((SqlCriteria)a).GetOperator() == ComparisonType.IN));
        if (!d) {
            b = this.analyzer.GetExecutionTip(a);
            c = (b is ConstantMarker && ((ConstantMarker)b).IsMarked());
        } else if (a is SqlConditionNot) {
            c = IsClientEvaluated(((SqlConditionNot)a).GetCondition());
        } else if (a is SqlCondition) {
            bool e = ((SqlCondition)a).GetLogicOp() == SqlLogicalOperator.And;
            if (e) {
                bool f = IsClientEvaluated(((SqlCondition)a).GetLeft()) && IsClientEvaluated(((SqlCondition)a).GetRight());
                if (f) {
                    throw new Exception("WHERE clause or its part is not supported: " + SqlBuilder.CreateBuilder().BuildExpr(a));
                }
            }
            
            bool g = ((SqlCondition)a).GetLogicOp() == SqlLogicalOperator.Or;
            if (g) {
                // The non-short-circuit | walks both sides, so a nested AND on the right is still
                // checked even when the left side is already true.
                c = IsClientEvaluated(((SqlCondition)a).GetLeft ()) | IsClientEvaluated(((SqlCondition)a).GetRight());
            } else {
                c = false;
            }
        } else {
            c = false;
        }
        return c;
    }

    /// <summary>
    /// Returns null when the analyzer cannot order, the node is not an OrderByClause, some part of
    /// it is not pushable for this table, or it has no sort specs. Otherwise two specs, the second
    /// descending, give " ORDER BY x, y DESC", where x and y are the built expressions.
    /// </summary>
    private string BuildOrderBy(ConditionNode a, SqlTable b, SqlBuilder c) {
        bool d = this.analyzer.CanOrderBy();
        string f;
        if (!d) {
            f = null;
            return f;
        }
        bool e = a is OrderByClause;
        if (e) {
            bool g = IsPushable(a, b, GetRankElements(OperationRank.OrderBy));
            if (g) {
                CamlStringBuilder h = new CamlStringBuilder();
                SqlCollection<SqlOrderSpec> i = ((OrderByClause)a).GetOrderSpecs();
                bool j = i != null && i.Size() != 0;
                if (!j) {
                    f = null;
                    return f;
                }
                h.Append(" ORDER BY ");
                bool k = false;
                foreach (SqlOrderSpec l in i) {
                    bool m = k;
                    if (m) {
                        h.Append(", ");
                    }
                    
                    h.Append(c.BuildExpr(l.GetExpr()));
                    bool n = l.GetOrder().Equals(SortOrder.Desc);
                    if (n) {
                        h.Append (" DESC");
                    }
                    
                    k = true;
                }
                f = h.ToString();
                return f;
            }
        }
        
        f = null;
        return f;
    }

    /// <summary>
    /// Builds a criterion set recursively. Leaf criteria build their own set with a pushability
    /// flag, AND and OR nodes combine both sides, and NOT applies AndAll to its first child's set.
    /// A null from any side, or any other node type, makes the whole result null, which
    /// AnalyzeConditions treats as not pushable.
    /// </summary>
    private CriterionSet BuildCriteria(ConditionNode a, SqlTable b) {
        bool c;
        CriterionSet f;
        bool d = a is CriteriaCondition;
        if (d) {
            c = IsPushable(a, b, GetRankElements(OperationRank.Where));
            f = ((CriteriaCondition)a).BuildCondition(analyzer, c, b);
            return f;
        } else {
            bool e = a is LogicalNode;
            if (e) {
                LogicalNode g = (LogicalNode)a;
                ConditionNode h = g.GetLeft();
                CriterionSet j = BuildCriteria(h, b);
                bool k = j == null;
                if (k) {
                    f = null;
                    return f;
                }

                ConditionNode l = g.GetRight();
                CriterionSet m = BuildCriteria(l, b);
                bool n = m == null;
                if (n) {
                    f = null;
                    return f;
                }

                f = g.GetLogicOp() == SqlLogicalOperator.And ? j.And(m) : j.Or(m);
                return f;
            }
            else {
                bool o = a is NotCondition;
                if (o) {
                    NotCondition p = (NotCondition)a;
                    CriterionSet q = BuildCriteria((ConditionNode)p.GetChildren().Get(0), b);
                    bool r = q == null;
                    if (r) {
                        f = null;
                        return f;
                    }
                    
                    f = q.AndAll();
                    return f;
                }
            }
            
            f = null;
            return f;
        }
    }

    private ValueList<object> GetRankElements(OperationRank a) {
        ValueList<object> b = analyzer.GetRankElements(a);
        return b;
    }

    /// <summary>
    /// A node is pushable when it is not among the analyzer's rank elements and, if it has a child
    /// list, every child is pushable; an empty child list counts as pushable. A leaf must be
    /// constant or a column of table b, with aliases compared case-insensitively.
    /// </summary>
    private bool IsPushable(ConditionNode a, SqlTable b, ValueList<object> c) {
        bool d = ((ConditionBase)a).IsContainedIn(c);
        bool v;
        if (d) {
            v = false;
            return v;
        } else {
            ValueList<ChildNode> e = a.GetChildren();
            bool f = e != null;
            if (f) {
                foreach (ChildNode g in e) {
                    bool h = IsPushable(g, b, c);
                    if (!h) {
                        v = false;
                        return v;
                    }

                }
                v = true;
                return v;
            } else {
                // A parameter operand is recorded under the table's upper-case alias as soon as it
                // is reached, whatever the final result turns out to be.
                bool j = a is ColumnOperand && ((ColumnOperand)a).IsParameter();
                if (j) {
                    QueryParameterCollection l;
                    SqlValueExpression k = (SqlValueExpression)((ColumnOperand)a).GetExpression();
                    QueryParameter m = new QueryParameter(k.GetParameterName(), k.GetParameterDataType(), k.GetParameterValue());
                    string n = b.GetAlias().ToUpper();
                    bool o = tableParameters.ContainsKey(n);
                    if (o) {
                        l = tableParameters.Get(n);
                    } else {
                        l = new QueryParameterCollection();
                        tableParameters.Put(n, l);
                    }
                    l.Add(m);
                }
                
                v = a.AreChildrenConstant() || a is ColumnOperand && AliasHelper.EqualsIgnoreCase(((ColumnOperand)a).GetTable().GetAlias(), b.GetAlias());
                return v;
            }
        }
    }

    /// <summary>
    /// c becomes true once any enclosing logical node is not AND, or once a criterion is an
    /// IN-select or uses an operator other than equality. That value marks the collected lists as
    /// not pending. Returns false only for nodes that are neither criteria nor logical nodes, and
    /// results from children are not passed upward.
    /// </summary>
    private bool CollectPending(ConditionNode a, ValueList<SqlTable> b, bool c) {
        bool d = a is CriteriaCondition;
        bool f;
        if (d) {
            c = c || ((CriteriaCondition)a).IsInSelect() || !IsEqual(((CriteriaCondition)a).GetOperator());
            ValueList<SqlTable> e = new ValueList<SqlTable>();
            foreach (SqlTable g in b) {
                AddPendingFor((CriteriaCondition)a, g, e, c);
                // Each table is paired only with the tables listed before it: the first table sees
                // an empty list, the second sees the first, and so on.
                e.Add(g);
            }
            f = true;
        } else {
            bool h = a is LogicalNode;
            if (h) {
                c = (c || !IsAnd(((LogicalNode)a).GetLogicOp()));
                foreach (ConditionNode k in a.GetChildren()) {
                    CollectPending(k, b, c);
                }
                f = true;
            } else {
                f = false;
            }
        }
        bool l = f;
        return l;
    }

    /// <summary>
    /// Records the condition for table b only when it has a column of b and every other operand
    /// refers to tables in c or is constant. With several columns of b, the last one becomes the
    /// key. The list is flagged pending only when g is false, and aliased conditions go to the
    /// primary layer of the store.
    /// </summary>
    private void AddPendingFor(CriteriaCondition a, SqlTable b, ValueList<SqlTable> c, bool g) {
        FlaggedRowList j = new FlaggedRowList(!g);
        ColumnOperand k = null;
        foreach (ChildNode l in a.GetChildren()) {
            bool m = l is ColumnOperand;
            if (m) {
                bool n = AliasHelper.EqualsIgnoreCase(((ColumnReference)l).GetTable().GetAlias(), b.GetAlias());
                if (n) {
                    k = (ColumnOperand)l;
                    continue;
                }
            }
            
            bool o = ReferencesTables(l, c);
            // One operand outside the allowed tables drops the whole condition.
            if (!o) {
                return;
            }
            j.Add(l);
        }
        bool p = k != null && j.GetCount() != 0;
        if (!p) {
            return;
        } else {
            pendingChanges.AddPending(b, k, j, a.HasAlias());
        }
    }

    /// <summary>
    /// A leaf passes when it is constant or when it is a column of one of the tables in b; an inner
    /// node passes only when every child does. With b empty, only constant leaves pass.
    /// </summary>
    private bool ReferencesTables(ConditionNode a, ValueList<SqlTable> b) {
        ValueList<ChildNode> c = a.GetChildren();
        bool d = c != null && c.GetCount() != 0;
        bool n;
        if (!d) {
            bool e = a.AreChildrenConstant();
            if (e) {
                n = true;
            } else {
                bool f = a is ColumnReference;
                if (f) {
                    SqlTable g = ((ColumnReference)a).GetTable();
                    foreach (SqlTable j in b) {
                        bool k = AliasHelper.EqualsIgnoreCase(g.GetAlias(), j.GetAlias());
                        if (k) {
                            n = true;
                            return n;
                        }
                    }
                    n = false;
                } else {
                    n = false;
                }
            }
        } else {
            foreach (ChildNode l in c) {
                bool m = ReferencesTables(l, b);
                if (!m) {
                    n = false;
                    return n;
                }
            }
            n = true;
        }
        return n;
    }

    /// <summary>
    /// Runs at most once. Grouping and ordering nodes are skipped, as are non-terminal and optional
    /// ones. The first condition that CollectPending cannot handle clears everything collected and
    /// stops the scan, and the builder still counts as initialized.
    /// </summary>
    public void Initialize(ValueList<ConditionNode> a, ValueList<SqlTable> b) {
        bool c = initialized;
        if (c) {
            return;
        }
        foreach (ConditionNode d in a) {
            bool e = !d.HasGrouping() && !d.HasOrdering();
            if (e) {
                bool f = d.IsTerminal() && !d.IsOptional();
                if (!f) {
                    continue;
                }
                bool g = CollectPending(d, b, false);
                if (!g) {
                    pendingChanges.Clear();
                    break;
                }
            }
        }
        initialized = true;
    }

    /// <summary>
    /// c is the index shift passed to the store, so the returned operands are copies whose index is
    /// reduced by c.
    /// </summary>
    public OrderedStore<ColumnOperand,FlaggedRowList> GetPendingChanges(ValueList<ConditionNode> a, SqlTable b, int c) {
        OrderedStore<ColumnOperand,FlaggedRowList> d = pendingChanges.GetPendingFor(b, c);
        return d;
    }

    /// <summary>
    /// Combines every pair with AND: 2 criteria by 3 give 6, in the order of the first list, and an
    /// empty side gives an empty result.
    /// </summary>
    private ValueList<Criterion> CrossJoin(ValueList<Criterion> a, ValueList<Criterion> b) {
        ValueList<Criterion> g = new ValueList<Criterion>();
        foreach (Criterion c in a) {
            foreach (Criterion f in b) {
                g.Add(c.And(f));
            }
        }
        ValueList<Criterion> d = g;
        return d;
    }

    /// <summary>
    /// Returns one string per combination of table criteria, or a single entry when there are none
    /// or one. Only a single entry gets the ORDER BY of the first table and LIMIT/OFFSET; several
    /// entries are returned as bare WHERE clauses.
    /// </summary>
    public string[] BuildWhereClauses(ValueList<ConditionNode> a, ValueList<SqlTable> b) {
        StringDictionary<SqlTable,string> c = new StringDictionary<SqlTable,string>();
        tableCriteria.Clear();
        AnalyzeConditions(a, b, tableCriteria, c);
        ValueList<Criterion> g = new ValueList<Criterion>();
        foreach (SqlTable j in b) {
            CriterionSet k = tableCriteria.ContainsKey(j) ? tableCriteria.Get(j) : null;
            bool l = k != null;
            if (!l) {
                continue;
            }
            
            ValueList<Criterion> m = k.GetCriteria();
            // The first table with criteria supplies the list as it is, and each later one is
            // crossed with it, so tables with 2 and 2 criteria yield 4 clauses.
            g = g.GetCount() > 0 ? CrossJoin(g, m) : m;
        }
        string[] n = new string[g.GetCount() > 0 ? g.GetCount() : 1];
        // With no criteria the array holds one empty string, which still receives the ORDER BY and
        // paging below.
        n[0] = "";
        for (int p = 0; p < g.GetCount(); p++) {
            n[p] = "WHERE " + g.Get(p).GetText();
        }
        bool q = n.Length > 1;
        if (q) {
            return n;
        }
        CamlStringBuilder r = new CamlStringBuilder(n[0]);
        SqlTable s = b.Get(0);
        string t = c.ContainsKey(s) ? c.Get(s) : "";
        bool u = t.Length > 0;
        if (u) {
            r.Append(t);
        }
        
        bool v = analyzer.CanLimit(offset);
        bool y = analyzer.CanOffset();
        bool z = limit >= 0 && v;
        if (z) {
            int aa = limit;
            // When an offset is set but the source cannot skip rows, the skipped rows are added to
            // the limit. Limit 10 with offset 5 gives LIMIT 15 and no OFFSET, while with offset
            // support it gives LIMIT 10 OFFSET 5.
            bool ab = offset < 0 || y;
            if (!ab) {
                aa += offset;
            }
            
            r.Append(" LIMIT ").Append(aa.ToString());
        }
        
        bool ac = offset > 0 && y;
        if (ac) {
            r.Append(" OFFSET ").Append(offset.ToString());
        }
        
        n[0] = r.ToString();
        return n;
    }

    /// <summary>
    /// Looks up by upper-case alias to match how IsPushable stored the parameters; returns null
    /// when none were recorded.
    /// </summary>
    public QueryParameterCollection GetTableParameters(SqlTable a) {
        string b = a.GetAlias().ToUpper();
        QueryParameterCollection c = tableParameters.ContainsKey(b) ? tableParameters.Get(b) : null;
        return c;
    }

    /// <summary>
    /// True only when BuildWhereClauses stored a criterion set for the table and that set is false.
    /// </summary>
    public bool IsTableFullyHandled(SqlTable a) {
        CriterionSet b = tableCriteria.ContainsKey(a) ? tableCriteria.Get(a) : null;
        bool c = b != null && b.IsFalse();
        return c;
    }
}
}

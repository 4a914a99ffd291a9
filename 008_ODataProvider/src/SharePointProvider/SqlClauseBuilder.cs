/*
 * Turns a parsed SELECT statement into a tree of column nodes bound to tables. GetTables runs the
 * binding steps in a fixed order: join expansion, select list, WHERE criteria, GROUP BY with ORDER
 * BY, HAVING, then limit and offset. BuildExpressionNode dispatches each SQL expression to the
 * column, condition, value, subquery or list builders. ExpandNodeColumns walks the resulting tree
 * for column leaves and swaps ordinal or alias references for the matching select-list expression.
 * BindColumnToTables then attaches each leaf to a table and records it in columnMap. VisitNode
 * merges columnMap into the builder returned by mo(), checks star columns and hands the per-table
 * grouping to the QueryContext.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using EvdeFen.Sql;

namespace SharePointProvider
{
    /**
     * Analyzes the SELECT statement.
     */
    internal class SqlClauseBuilder : QueryNode<EvdeFen.Sql.IDataConnection> {
	/// <summary>
	/// Handed to every SubQueryRunner and InSubQuery built here; it is not used anywhere else in
	/// this class.
	/// </summary>
	private JoinFactory joinFactory;
	/// <summary>
	/// Holds every bound column node under a case-insensitive "table.name" key. ClearChildren
	/// empties it, and MergeParentColumns folds it into the map of the builder returned by mo().
	/// </summary>
	private ColumnNodeMap columnMap = new ColumnNodeMap();
	/// <summary>
	/// Set by BindGroupByAndOrderBy. When true, the GROUP BY node gets no order specs and the ORDER
	/// BY containment check and reordering are skipped. VisitNode passes it on to QueryContext.Et.
	/// </summary>
	private bool orderByHasAggregate = false;

	internal SqlClauseBuilder(EvdeFen.Sql.IDataConnection c, JoinFactory f, SqlStatement g, QueryNode<EvdeFen.Sql.IDataConnection> m)
	    : base(c, g, m) {
	    TryClear();
	    this.joinFactory = f;
	}

	/// <summary>
	/// The " for '...'" suffix is added only when both the table and its full name are non-null.
	/// For example, ("ID", null) gives "Column 'ID' was specified multiple times".
	/// </summary>
	public static void ThrowDuplicateColumn(string c, EvdeFen.Sql.SqlTable f) {
	    throw new Exception("Column '" + c + "' was specified multiple times" + (f == null || f.GetFullName() == null ? "" : " for '" + f.GetFullName() + "'"));
	}

	/// <summary>
	/// Follows cm() links upward from c's own cm() to the last node that has none, and names that
	/// node's cc() text in the message.
	/// </summary>
	private static void ThrowStarNotAllowed(IColumnNode c) {
	    JoinNode f = c == null ? null : ((JoinNode)c).cm();
	    while (f != null && f.cm() != null) {
		f = f.cm();
	    }
	    throw new Exception("* cannot be put into clause " + f.cc());
	}

	/// <summary>
	/// Uses ".." when no node is given and drops the "in ..." part when there is no ancestor. The
	/// caught exception f becomes the inner exception.
	/// </summary>
	private static void ThrowUnknownColumn(IColumnNode c, Exception f) {
	    string g = c == null ? ".." : c.mg();
	    JoinNode m = c == null ? null : ((JoinNode)c).cm();
	    while (m != null && m.cm() != null) {
		m = m.cm();
	    }
	    if (m != null) {
		throw new Exception("Unknown column name '" + g + "'in " + m.cc(), f);
	    }
	    throw new Exception("Unknown column name '" + g + "'", f);
	}

	/// <summary>
	/// c is the target map and f is this builder's map. Star nodes in c are replaced by nodes from
	/// f, named nodes in c are linked to matching nodes in f through mK, and nodes in f whose cA()
	/// is true are then added to c.
	/// </summary>
	private void MergeParentColumns(ColumnNodeMap c, ColumnNodeMap f, int g) {
	    if (c == null)
		return;

	    // Nodes are copied out first because the loop below removes from and adds to c while it
	    // walks them.
	    ItemList<IColumnNode> m = new ItemList<IColumnNode>();
	    foreach (ColumnNodeMap.ColumnNodeGroup n in c.Values) {
		foreach (IColumnNode w in n.GetNodes()) {
		    m.Add(w);
		}
	    }

	    foreach (IColumnNode w in m) {
		string x = w.mg();
		string z = w.mN().GetName();
		if (x.Equals("*")) {
		    // Replacement nodes take consecutive positions starting at cS(). For example, cS() = 5
		    // with three groups in f gives 5, 6, 7, unless ComputePosition forces int.MaxValue.
		    int ab = w.cS();
		    foreach (ColumnNodeMap.ColumnNodeGroup aa in f.Values) {
			// A group holding two or more nodes whose cA() is false cannot stand for a single star
			// column, so it throws.
			if (aa.HasMultipleUnaggregated()) {
			    ThrowDuplicateColumn(w.mg(), w.mN());
			}
			c.RemoveNode(w);
			foreach (IColumnNode ad in aa.GetNodes()) {
			    if (ad.cA()) {
				continue;
			    }
			    c.AddNode(ad.BU(), ab++, ad);
			    break;
			}
		    }
		} else {
		    // The key is the bound table's name plus "." plus mg(). If it is absent from f, the
		    // node is left untouched.
		    string ae = z + "." + x;
		    if (f.ContainsKey(ae)) {
			ColumnNodeMap.ColumnNodeGroup af = f.Get(ae);
			if (af.HasMultipleUnaggregated()) {
			    ThrowDuplicateColumn(w.mg(), w.mN());
			}
			foreach (IColumnNode ad in af.GetNodes()) {
			    if (ad.cA()) {
				continue;
			    }
			    w.mK(ad);
			}
		    }
		}
	    }

	    // These nodes were skipped above. Adding them with position -1 lets ComputePosition pick
	    // either int.MaxValue or the next 10000 step.
	    foreach (ColumnNodeMap.ColumnNodeGroup ag in f.Values) {
		foreach (IColumnNode ad in ag.GetNodes()) {
		    if (!ad.cA()) {
			continue;
		    }
		    c.AddNode(ad.BU(), -1, ad);
		}
	    }
	}

	private void RegisterColumn(IColumnNode c) {
	    // BindColumnToTables sets mN() before calling this method, so the assertion holds on that
	    // path.
	    ck.F(c.mN() != null);
	    columnMap.AddNode(CountChain(), -1, c);
	}

	/// <summary>
	/// Binds only when mN() is still null. With no tables it throws an unknown-column error. With
	/// more than one table and cN() false, a name matching SplitHelper.D(m, "*") is copied once per
	/// table and each copy is registered, while any other name throws. For example, "ID" over two
	/// tables gives "Column 'ID' was specified multiple times". With one table, or with cN() true,
	/// the first table is used.
	/// </summary>
	protected void BindColumnToTables(IColumnNode c, ItemList<SqlTable> f) {
	    ck.F(c != null);
	    ck.F(c.cf() || !StringUtil.IsNullOrEmpty(c.mg()));
	    EvdeFen.Sql.SqlTable g = c.mN();
	    if (g == null) {
		string m = c.mg();
		ItemList<EvdeFen.Sql.SqlTable> n = f;
		if (n.e() == 0) {
		    ThrowUnknownColumn(c, null);
		}
		if (n.e() > 1 && !c.cN()) {
		    if (SplitHelper.D(m, "*")) {
			foreach (EvdeFen.Sql.SqlTable w in n) {
			    IColumnNode x = c.@if(c.BU(), c.BE());
			    x.mE(w);
			    RegisterColumn(x);
			}
			return;
		    }
		    ThrowDuplicateColumn(m, null);
		} else {
		    g = n.cf(0);
		    c.mE(g);
		}
	    }
	    RegisterColumn(c);
	}

	/// <summary>
	/// Formula columns are dispatched on their upper-cased name. The five aggregate names build cP
	/// and DISTINCT builds DistinctExpression. Any other name is resolved through the connection's
	/// ResolveFunction. Non-formula columns either recurse into their expression, become a
	/// ColumnExpression2 for SqlGeneralColumn, or throw.
	/// </summary>
	private ISqlNode BuildColumnNode(EvdeFen.Sql.SqlColumn c, JoinNode f, bool g) {
	    ISqlNode n;
	    if (c is EvdeFen.Sql.SqlFormulaColumn) {
		EvdeFen.Sql.SqlFormulaColumn m = (EvdeFen.Sql.SqlFormulaColumn)c;
		n = null;
		string w = m.GetColumnName();
		if (w != null) {
		    // The upper-cased name is what reaches ResolveFunction and the node constructors. A
		    // null column name stays null.
		    w = w.ToUpper();
		}
		bool x = false;
		if (StringUtil.EqualsIgnoreCase(w, "AVG") || StringUtil.EqualsIgnoreCase(w, "COUNT") || StringUtil.EqualsIgnoreCase(w, "MIN") || StringUtil.EqualsIgnoreCase(w, "MAX") || StringUtil.EqualsIgnoreCase(w, "SUM")) {
		    n = new cP(m, f);
		} else if (StringUtil.EqualsIgnoreCase(w, "DISTINCT")) {
		    n = new DistinctExpression(m, f);
		} else {
		    EvdeFen.Sql.IDataConnection z = this.GetPayload();
		    IFunction aa = z.ResolveFunction(w);
		    ck.F(aa != null);
		    // For a server-side function, the parameters are built only to collect the tables they
		    // reference. The returned FormulaColumnNode gets the single table found, or null when
		    // there is none, and no parameter children.
		    if (aa != null && aa.IsEvaluatedOnServer()) {
			TypedHashtable<string, EvdeFen.Sql.SqlTable> ab = new TypedHashtable<string, EvdeFen.Sql.SqlTable>();
			foreach (EvdeFen.Sql.SqlExpression ad in m.GetParameters()) {
			    ISqlNode ae = this.BuildExpressionNode(ad, m.GetAlias(), null, null, g);
			    CollectTables(ae, ab);
			}
			// Keys are upper-cased aliases, so "a" and "A" count once. Parameters that reference
			// aliases A and B give a count of 2 and throw.
			if (ab.GetCount() > 1) {
			    throw new Exception("Statement clause with server-side function is not supported: " + SqlBuilder.CreateBuilder().BuildExpr(m));
			}
			EvdeFen.Sql.SqlTable af = null;
			foreach (EvdeFen.Sql.SqlTable ag in ab.GetValues()) {
			    af = ag;
			    break;
			}
			return new FormulaColumnNode(m, f, af);
		    } else if (f != null && (f.cx() || f.cA() || f.cd() || f.cr())) {
			n = new FormulaColumn(m, w, f, aa);
		    } else {
			n = new cG(w, f);
			x = true;
		    }
		}
		foreach (EvdeFen.Sql.SqlExpression ad in m.GetParameters()) {
		    ISqlNode ae = this.BuildExpressionNode(ad, m.GetAlias(), x ? null : n, null, g);
		    n.Ew(null, ae);
		}
	    } else {
		EvdeFen.Sql.SqlExpression am = c.GetExpr();
		if (am != null) {
		    return this.BuildExpressionNode(am, c.GetAlias(), f, null, g);
		} else if (c is EvdeFen.Sql.SqlGeneralColumn) {
		    return new ColumnExpression2(c, f, c.GetTable());
		} else {
		    throw new Exception("Not supported clause: " + c.GetColumnName());
		}
	    }

	    return n;
	}

	/// <summary>
	/// Recurses through cB() children before looking at the node itself. Column nodes contribute
	/// their table under its upper-cased alias, skipping null aliases and those for which
	/// SplitHelper.D with ConstantMarker holds.
	/// </summary>
	private void CollectTables(JoinNode c, TypedHashtable<string, EvdeFen.Sql.SqlTable> f) {
	    if (c.cB() != null) {
		foreach (JoinNode g in c.cB()) {
		    CollectTables(g, f);
		}
	    }
	    if (c is IColumnNode) {
		EvdeFen.Sql.SqlTable m = ((IColumnNode)c).mN();
		if (m != null) {
		    string n = m.GetAlias();
		    if (n != null && !SplitHelper.D(n, ColumnExpression.ConstantMarker)) {
			f.Put(n.ToUpper(), m);
		    }
		}
	    }
	}

	/// <summary>
	/// The bool m flows into every child built here. SqlCondition and SqlCriteria get left and
	/// right children through a and I, and SqlConditionNot gets its inner condition passed with the
	/// join g.
	/// </summary>
	private ISqlNode BuildConditionNode(EvdeFen.Sql.SqlConditionNode c, JoinNode f, EvdeFen.Sql.SqlJoin g, bool m) {
	    if (c is EvdeFen.Sql.SqlCondition) {		
		cj n = new cj((EvdeFen.Sql.SqlCondition)c, f, g, m);
		n.a(this.BuildExpressionNode(((EvdeFen.Sql.SqlCondition)c).GetLeft(), null, n, null, m));
		n.I(this.BuildExpressionNode(((EvdeFen.Sql.SqlCondition)c).GetRight(), null, n, null, m));
		return (ISqlNode)n;
	    } else if (c is EvdeFen.Sql.SqlCriteria) {            
		cS w = new cS((EvdeFen.Sql.SqlCriteria)c, f, g, m);
		EvdeFen.Sql.SqlExpression x = ((EvdeFen.Sql.SqlCriteria)c).GetLeft();
		EvdeFen.Sql.SqlExpression z = ((EvdeFen.Sql.SqlCriteria)c).GetRight();
		// A criteria with one side missing has that side filled with a boolean true literal. For
		// example, left null with right X becomes TRUE and X. If both sides are null they stay
		// null, and BuildExpressionNode turns each into a NULL literal.
		if (x == null && z != null) {
		    x = new SqlValueExpression(SqlValueType.BOOLEAN, "true");
		}
		if (z == null && x != null) {
		    z = new SqlValueExpression(SqlValueType.BOOLEAN, "true");
		}
		ISqlNode aa = this.BuildExpressionNode(x, null, w, null, m);
		ISqlNode ab = this.BuildExpressionNode(z, null, w, null, m);
		w.a(aa);
		w.I(ab);
		return (ISqlNode)w;
	    } else if (c is EvdeFen.Sql.SqlConditionNot) {
		NotExpression ad = new NotExpression((EvdeFen.Sql.SqlConditionNot)c, f, g, m);
		ad.Ew(null, this.BuildExpressionNode(((EvdeFen.Sql.SqlConditionNot)c).GetCondition(), null, ad, g, m));
		return (ISqlNode)ad;
	    }
	    throw new Exception("Expression is not supported by condition clause: " + c.ToString());
	}

	/// <summary>
	/// A null expression is replaced by a NULL literal, so callers always get a node back. The
	/// alias f reaches value and subquery nodes, and the bool n is passed down unchanged.
	/// </summary>
	private ISqlNode BuildExpressionNode(EvdeFen.Sql.SqlExpression c, string f, JoinNode g, EvdeFen.Sql.SqlJoin m, bool n) {
	    if (c == null) {
		c = new SqlValueExpression(SqlValueType.NULL, "NULL");
	    }
	    ISqlNode x;
	    if (c is EvdeFen.Sql.SqlColumn) {
		x = BuildColumnNode((EvdeFen.Sql.SqlColumn)c, g, n);
	    } else if (c is EvdeFen.Sql.SqlConditionNode) {
		x = BuildConditionNode((EvdeFen.Sql.SqlConditionNode)c, g, m, n);
	    } else if (c is EvdeFen.Sql.SqlValueExpression) {
		x = new ValueExpression((EvdeFen.Sql.SqlValueExpression)c, g, f);
	    } else if (c is EvdeFen.Sql.SqlSubQueryExpression && ((EvdeFen.Sql.SqlSubQueryExpression)c).GetQuery() is EvdeFen.Sql.SqlSelectStatement) {
		// An InSubQuery is built only when the parent is a cS whose P() is true. Every other
		// select subquery becomes a SubQueryRunner.
		bool w = g != null && g is cS && ((cS)g).P();
		if (!w) {
		    SubQueryRunner aa = new SubQueryRunner((EvdeFen.Sql.SqlSubQueryExpression)c, f, g, this.joinFactory, this.GetPayload());
		    x = (ISqlNode)aa;
		} else {
		    x = (ISqlNode)new InSubQuery((EvdeFen.Sql.SqlSubQueryExpression)c, f, g, this.joinFactory, this.GetPayload());
		}
	    } else if (c is EvdeFen.Sql.SqlExpressionList) {
		x = BuildExpressionList((EvdeFen.Sql.SqlExpressionList)c, f, g, m, n);
	    } else {
		throw new Exception("Expression is not supported: " + c.ToString());
	    }
	    return x;
	}

	/// <summary>
	/// Each list item is built with the "IN" cG node as its parent and attached in list order.
	/// </summary>
	private ISqlNode BuildExpressionList(EvdeFen.Sql.SqlExpressionList c, string f, JoinNode g, EvdeFen.Sql.SqlJoin m, bool n) {
	    EvdeFen.Sql.SqlExpression[] w = c.GetExprList();
	    ISqlNode x = (ISqlNode)new cG("IN", g);
	    foreach (EvdeFen.Sql.SqlExpression z in w) {
		x.Ew(null, this.BuildExpressionNode(z, f, x, m, n));
	    }
	    return (ISqlNode)x;
	}

	/// <summary>
	/// Depth-first walk that gathers column leaves, with children expanded before the node itself.
	/// When a leaf resolves to a select-list index, the select expression is built, swapped into
	/// the parent through Ew, and only its own leaves are returned.
	/// </summary>
	protected ItemList<IColumnNode> ExpandNodeColumns(JoinNode c, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> f, EvdeFen.Sql.SqlJoin g, bool m) {
	    ItemList<IColumnNode> n = new ItemList<IColumnNode>();
	    if (c == null) {
		return n;
	    }

	    ItemList<ISqlNode> w;
	    w = c.cB();
	    if (w != null) {
		ISqlNode[] x = w.n(typeof(ISqlNode));
		foreach (ISqlNode z in x) {
		    n.X(this.ExpandNodeColumns((JoinNode)z, f, g, m));
		}
	    }
	    if (c is IColumnNode) {
		IColumnNode aa = (IColumnNode)c;
		int ab = -1;
		if (aa.cr()) {
		    // A purely numeric name is read as a 1-based position in the select list. ParseOrdinal
		    // returns -1 when the text is not all digits or overflows int.
		    ab = this.ParseOrdinal(aa.cH()) - 1;
		}
		// An ordinal of "0" yields -1 here, so it falls through to alias lookup like any
		// non-numeric name. For example, "2" over the select list (A, B) gives index 1, which is
		// B.
		if (ab < 0 && (aa.cr() || aa.cd() || aa.cJ())) {
		    ab = FindColumnIndexByAlias(aa, f);
		}
		if (ab >= 0) {
		    EvdeFen.Sql.SqlColumn ad = f.Get(ab);
		    JoinNode ae = c.cm();
		    ISqlNode af = this.BuildExpressionNode((EvdeFen.Sql.SqlExpression)ad, ad.GetAlias(), ae, g, m);
		    if (ae != null) {
			ae.Ew(aa, af);
		    }
		    // Passing null for the select list means the alias lookup is not repeated on the
		    // substituted expression.
		    return this.ExpandNodeColumns((JoinNode)af, null, g, m);
		} else {
		    n.Add(aa);
		}
	    }
	    return n;
	}

	private EvdeFen.Sql.SqlTable ResolveTables(EvdeFen.Sql.SqlStatement c, EvdeFen.Sql.SqlTable f) {
	    EvdeFen.Sql.SqlTable g = this.ResolveFromTables(c, f);
	    return g;
	}

	private void ApplyGroupBy(EvdeFen.Sql.SqlStatement c, ItemList<EvdeFen.Sql.SqlTable> f) {
	    this.ProcessGroupBy(c, f);
	}

	private void ApplyHaving(EvdeFen.Sql.SqlStatement c, ItemList<EvdeFen.Sql.SqlTable> f) {
	    this.ProcessHavingClause(c, f);
	}

	private void ApplyLimit(EvdeFen.Sql.SqlStatement c, QueryContext f) {
	    this.ProcessLimitAndOffset(c, f);
	}

	/// <summary>
	/// ExpandJoinedTables asserts exactly one table, so an empty list skips it.
	/// </summary>
	private void ExpandJoins(ItemList<EvdeFen.Sql.SqlTable> c) {
	    if (c.e() > 0) {
		this.ExpandJoinedTables(c);
	    }
	}

	private void BindColumns(EvdeFen.Sql.SqlStatement c, ItemList<EvdeFen.Sql.SqlTable> f) {
	    this.BindSelectColumns(c.GetColumns(), f);
	}

	/// <summary>
	/// Returns the zero-based index of the first select column whose alias equals cH(), ignoring
	/// case. For example, "total" against aliases (x, Total) gives 1. It returns -1 for a null list
	/// or when nothing matches.
	/// </summary>
	private int FindColumnIndexByAlias(IColumnNode c, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> f) {
	    if (f == null) {
		return -1;
	    }

	    string g = c.cH();
	    int m = -1;
	    foreach (EvdeFen.Sql.SqlColumn n in f) {
		m++;
		if (StringUtil.EqualsIgnoreCase(g, n.GetAlias())) {
		    return m;
		}
	    }
	    return -1;
	}

	private void BindGroupByAndOrderBy(
	    EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> c,
	    EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlOrderSpec> f,
	    ItemList<EvdeFen.Sql.SqlTable> g, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> m) {
	    // Both clauses empty returns before orderByHasAggregate is reset, so the flag keeps its
	    // earlier value.
	    if ((c == null || c.Size() == 0) && (f == null || f.Size() == 0)) {
		return;
	    }
	    ItemList<IColumnNode> n = null;
	    orderByHasAggregate = false;
	    if (f != null && f.Size() > 0) {
		GroupByExpression w = new GroupByExpression(c, f);
		foreach (EvdeFen.Sql.SqlOrderSpec x in f) {
		    ISqlNode z = this.BuildExpressionNode(x.GetExpr(), null, w, null, false);
		    w.BindRange(null, z);
		}
		// The first expansion gets the select list, so ORDER BY aliases and ordinals are replaced
		// before binding. The second expansion reads the rewritten tree to get the final leaves.
		n = this.ExpandNodeColumns(w, m, null, false);
		foreach (IColumnNode aa in n) {
		    this.BindColumnToTables(aa, g);
		}
		n = this.ExpandNodeColumns(w, null, null, false);
		foreach (IColumnNode ab in n) {
		    if (this.IsInAggregate(ab)) {
			orderByHasAggregate = true;
			break;
		    }
		}
	    }
	    ItemList<IColumnNode> ad = null;
	    GroupByExpression ae = null;
	    if (c != null && c.Size() > 0) {
		// The ORDER BY specs go into the GROUP BY node only when ORDER BY holds no aggregate.
		ae = new GroupByExpression(c, orderByHasAggregate ? null : f);
		foreach (EvdeFen.Sql.SqlExpression af in c) {
		    ISqlNode z = this.BuildExpressionNode(af, null, ae, null, false);
		    ae.BindRange(null, z);
		}
		ad = this.ExpandNodeColumns(ae, m, null, false);
		foreach (IColumnNode aa in ad) {
		    this.BindColumnToTables(aa, g);
		}
		ad = this.ExpandNodeColumns(ae, null, null, false);
	    }
	    if (orderByHasAggregate || n == null || ad == null) {
		return;
	    }
	    // Every ORDER BY leaf whose cf() is false must equal some GROUP BY leaf, or this throws.
	    foreach (IColumnNode ag in n) {
		if (ag.cf()) {
		    continue;
		}
		bool al = false;
		foreach (IColumnNode am in ad) {
		    if ((al = ag.Equals(am))) {
			break;
		    }
		}
		if (!al) {
		    throw new Exception("Column " + ag.cY() + "." + ag.cH() + " is invalid in the ORDER BY clause because it is not contained in the GROUP BY clause");
		}
	    }
	    int an;
	    // Walking ORDER BY from last to first and moving each match to the front makes GROUP BY
	    // start in ORDER BY order. For example, GROUP BY a,b,c with ORDER BY c,a gives a,b,c and
	    // then c,a,b. Each ORDER BY leaf is then removed from columnMap.
	    for (an = n.e() - 1; an >= 0; an--) {
		IColumnNode ag = n.cf(an);
		int @as;
		for (@as = 0; @as < ad.e(); @as++) {
		    IColumnNode am = ad.cf(@as);
		    if (ag.Equals(am)) {
			ae.MoveToFront(am);
			break;
		    }
		}
		columnMap.RemoveNode(ag);
	    }
	}

	private int ParseOrdinal(string c) {
	    // Null, or any text that is not entirely digits, returns -1 without parsing.
	    if (c == null || !System.Text.RegularExpressions.Regex.IsMatch(c, "^\\d+$")) {
		return -1;
	    }

	    int f = -1;
	    int.TryParse(c, out f);
	    return f;
	}

	private bool IsInAggregate(IColumnNode c) {
	    bool f = c.cx();
	    return f;
	}

	/// <summary>
	/// A null condition binds nothing. The tree is built with no parent and, when n is given as
	/// HAVING passes it, select aliases are substituted before each leaf is bound.
	/// </summary>
	private void BindCondition(
	    EvdeFen.Sql.SqlConditionNode c,
	    ItemList<EvdeFen.Sql.SqlTable> f,
	    EvdeFen.Sql.SqlJoin g, bool m, EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> n) {
	    if (c == null) {
		return;
	    }

	    JoinNode w = this.BuildExpressionNode((EvdeFen.Sql.SqlExpression)c, null, (JoinNode)null, g, m);
	    ItemList<IColumnNode> x = this.ExpandNodeColumns(w, n, g, m);
	    foreach (IColumnNode z in x) {
		BindColumnToTables(z, f);
	    }
	}

	/// <summary>
	/// Only "*" leaves are checked. They are rejected when cA() or cd() holds. When cx() holds, the
	/// topmost node is found and the leaf is rejected if that node has cx() true and cV() false.
	/// </summary>
	private void ValidateColumns(OrderedMap<string, IIndexedItems> c) {
	    foreach (IIndexedItems f in c.Values) {
		foreach (IColumnNode w in f.ListItems()) {
		    if (StringUtil.EqualsIgnoreCase(w.mg(), "*")) {
			if (w.cA() || w.cd()) {
			    ThrowStarNotAllowed(w);
			}
			if (w.cx()) {
			    JoinNode x = w;
			    while (x.cm() != null) {
				x = x.cm();
			    }
			    if (x.cx() && !((cf)x).cV()) {
				ThrowStarNotAllowed(w);
			    }
			}
		    }
		}
	    }
	}

	/// <summary>
	/// Returns the map's cached grouping, so VisitNode's two calls receive the same object.
	/// </summary>
	private OrderedMap<string, IIndexedItems> GetGroupedColumns() {
	    OrderedMap<string, IIndexedItems> c = this.columnMap.BuildGroupedColumns();
	    return c;
	}

	/// <summary>
	/// Joined tables are added to g first so every later clause can bind against them. HAVING and
	/// ORDER BY are bound after the select list because they may refer to its aliases or ordinals.
	/// </summary>
	protected override ItemList<EvdeFen.Sql.SqlTable> GetTables(QueryContext c, EvdeFen.Sql.SqlStatement f) {
	    ItemList<EvdeFen.Sql.SqlTable> g = base.GetTables(c, f);
	    ExpandJoins(g);
	    this.BindColumns(f, g);
	    this.BindCondition(f.GetCriteria(), g, null, false, null);
	    this.ApplyGroupBy(f, g);
	    ApplyHaving(f, g);
	    this.ApplyLimit(f, c);
	    return g;
	}

	protected override void ClearChildren(ItemList<IQueryRequest<EvdeFen.Sql.IDataConnection>> c) {
	    base.ClearChildren(c);
	    columnMap.Clear();
	}

	protected override void VisitNode(int c, QueryContext f) {
	    // The cast means mo() must return null or another SqlClauseBuilder. With null, the merge
	    // does nothing.
	    this.MergeParentColumns(this.mo() == null ? null : ((SqlClauseBuilder)this.mo()).columnMap, this.columnMap, c);
	    this.ValidateColumns(this.GetGroupedColumns());
	    f.Et(this.GetGroupedColumns(), this.orderByHasAggregate);
	}

	protected override EvdeFen.Sql.SqlTable ResolveTableFrom(EvdeFen.Sql.SqlStatement c) {
	    EvdeFen.Sql.SqlTable f = base.ResolveTableFrom(c);
	    EvdeFen.Sql.SqlTable g = this.ResolveTables(c, f);
	    return g;
	}

	/// <summary>
	/// The select list is expanded without itself, so no alias or ordinal substitution happens
	/// inside SELECT.
	/// </summary>
	protected virtual void BindSelectColumns(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> c, ItemList<EvdeFen.Sql.SqlTable> f) {
	    foreach (EvdeFen.Sql.SqlColumn g in c) {
		ISqlNode m = this.BuildExpressionNode(g, g.GetAlias(), null, null, false);
		ItemList<IColumnNode> n = this.ExpandNodeColumns(m, null, null, false);
		foreach (IColumnNode w in n) {
		    BindColumnToTables(w, f);
		}
	    }
	}

	protected virtual void ProcessGroupBy(EvdeFen.Sql.SqlStatement c, ItemList<EvdeFen.Sql.SqlTable> f) {
	    // The casts in these Process methods throw InvalidCastException for statements that are
	    // not SqlSelectStatement.
	    EvdeFen.Sql.SqlSelectStatement g = (EvdeFen.Sql.SqlSelectStatement)c;
	    BindGroupByAndOrderBy(g.GetGroupBy(), g.GetOrderBy(), f, c.GetColumns());
	}

	protected virtual void ProcessHavingClause(EvdeFen.Sql.SqlStatement c, ItemList<EvdeFen.Sql.SqlTable> f) {
	    EvdeFen.Sql.SqlSelectStatement g = (EvdeFen.Sql.SqlSelectStatement)c;
	    BindCondition(g.GetHavingClause(), f, null, true, c.GetColumns());
	}

	protected virtual void ProcessLimitAndOffset(EvdeFen.Sql.SqlStatement c, QueryContext f) {
	    EvdeFen.Sql.SqlSelectStatement g = (EvdeFen.Sql.SqlSelectStatement)c;
	    f.cr(g.GetLimit());
	    f.cH(g.GetOffset());
	}

	/// <summary>
	/// Each joined table is added to c before its ON condition is bound, so the condition sees
	/// every table joined so far. For example, A JOIN B JOIN C gives [A,B] for the first condition
	/// and [A,B,C] for the second.
	/// </summary>
	protected virtual void ExpandJoinedTables(ItemList<EvdeFen.Sql.SqlTable> c) {
	    ck.F(c.e() == 1);
	    EvdeFen.Sql.SqlTable f = c.cf(0);
	    EvdeFen.Sql.SqlJoin g = f.GetJoin();
	    while (g != null) {
		f = g.GetTable();
		c.Add(f);
		this.BindCondition(g.GetCondition(), c, g, false, null);
		g = f.GetJoin();
	    }
	}

	/// <summary>
	/// A comma-separated FROM, meaning more than one table with none joined, becomes a chain of
	/// INNER joins built from the last table back. The WHERE criteria goes only on the join nearest
	/// the last table. For example, FROM A, B, C gives A' joined to B' on null, and B' joined to C
	/// on WHERE.
	/// </summary>
	protected virtual EvdeFen.Sql.SqlTable ResolveFromTables(EvdeFen.Sql.SqlStatement c, EvdeFen.Sql.SqlTable f) {
	    EvdeFen.Sql.SqlSelectStatement g = (EvdeFen.Sql.SqlSelectStatement)c;
	    EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> m = g.GetTables();
	    if (f.GetJoin() == null && m.Size() > 1) {
		EvdeFen.Sql.SqlTable n = m.Get(m.Size() - 1);
		EvdeFen.Sql.SqlConditionNode w = c.GetCriteria();
		for (int x = m.Size() - 2; x >= 0; x--) {
		    EvdeFen.Sql.SqlJoin z = new EvdeFen.Sql.SqlJoin(EvdeFen.Sql.JoinType.INNER, n, w);
		    EvdeFen.Sql.SqlTable aa = m.Get(x);
		    aa = new EvdeFen.Sql.SqlTable(aa.GetCatalog(), aa.GetSchema(), aa.GetName(), aa.GetAlias(), z, null, aa.GetQuery(), null);
		    n = aa;
		    w = null;
		}
		f = n;
	    }
	    EvdeFen.Sql.SqlTable ab = f;
	    return ab;
	}

	public sealed class ColumnNodeMap : OrderedMap<string, ColumnNodeMap.ColumnNodeGroup> {
	    /// <summary>
	    /// Filled by the first BuildGroupedColumns call and returned by every later call.
	    /// </summary>
	    private OrderedMap<string, IIndexedItems> groupedCache = null;
	    /// <summary>
	    /// Automatic positions start from here: the first is 9999, then 19999, and so on.
	    /// </summary>
	    private int nextPosition = -1;
	    public ColumnNodeMap()
		: base(new CaseInsensitiveComparer()) {
	    }
	    /// <summary>
	    /// Nodes whose cA(), cd() or cr() holds are placed last with int.MaxValue. A non-negative
	    /// requested position is kept, and -1 takes the next 10000 step.
	    /// </summary>
	    private int ComputePosition(int c, ISqlNode f) {
		int g;
		if (f != null && (f.cA() || f.cd() || f.cr())) {
		    g = int.MaxValue;
		} else if (c >= 0) {
		    g = c;
		} else {
		    nextPosition += 10000;
		    g = nextPosition;
		}
		return g;
	    }
	    /// <summary>
	    /// Argument order matters: AddNode and RemoveNode pass (cH(), cY()), so the key is cY() +
	    /// "." + cH().
	    /// </summary>
	    private string MakeKey(string c, string f) {
		string g = f + "." + c;
		return g;
	    }
	    public void AddNode(int c, int f, IColumnNode g) {
		ColumnNodeMap.ColumnNodeGroup m;
		string n = MakeKey(g.cH(), g.cY());
		if (this.ContainsKey(n)) {
		    m = this.Get(n);
		} else {
		    m = new ColumnNodeMap.ColumnNodeGroup();
		    this.Replace(n, m);
		}
		m.AttachNode(c, ComputePosition(f, g), g);
	    }
	    /// <summary>
	    /// The group comes from the node's BE(), not from a key lookup. The key is removed once
	    /// that group is empty.
	    /// </summary>
	    public void RemoveNode(IColumnNode c) {
		ColumnNodeMap.ColumnNodeGroup f = c.BE();
		string g = MakeKey(c.cH(), c.cY());
		ck.n(f != null, "Associated node is not assigned");
		f.GetNodes().Remove(c);
		if (f.GetNodes().e() == 0) {
		    Remove(g);
		}
	    }
	    /// <summary>
	    /// Regroups every node by its bound table's full name, keeping the map's value order, so
	    /// each node must have mN() set.
	    /// </summary>
	    public OrderedMap<string, IIndexedItems> BuildGroupedColumns() {
		OrderedMap<string, IIndexedItems> c;
		IIndexedItems m;
		string n;
		if (groupedCache != null) {
		    return groupedCache;
		}

		c = new OrderedMap<string, IIndexedItems>(new CaseInsensitiveComparer());
		foreach (ColumnNodeMap.ColumnNodeGroup z in Values) {
		    foreach (IColumnNode w in z.GetNodes()) {
			n = w.mN().GetFullName();
			if (c.ContainsKey(n)) {
			    m = c.Get(n);
			} else {
			    m = new ResolvedColumnList();
			    c.Replace(n, m);
			}
			m.AddItem(w);
		    }
		}
		groupedCache = c;
		return c;
	    }
	    public sealed class ColumnNodeGroup {
		private ItemList<IColumnNode> nodes = new ItemList<IColumnNode>();
		public ColumnNodeGroup() {
		}
		/// <summary>
		/// The group stores a new node made by m.@if(c, this) and given position g, not m itself.
		/// That new node also replaces m under m's cm() parent.
		/// </summary>
		public void AttachNode(int c, int g, IColumnNode m) {
		    ck.F(m != null);
		    JoinNode n = m.cm();
		    IColumnNode w = m.@if(c, this);
		    w.cU(g);
		    if (n != null) {
			n.Ew(m, w);
		    }
		    nodes.Add(w);
		}
		/// <summary>
		/// True when two or more nodes have cA() false.
		/// </summary>
		public bool HasMultipleUnaggregated() {
		    int c = 0;
		    foreach (IColumnNode g in nodes) {
			if (!g.cA()) {
			    c++;
			}
		    }
		    bool m = c > 1;
		    return m;
		}
		public ItemList<IColumnNode> GetNodes() {
		    ItemList<IColumnNode> c = nodes;
		    return c;
		}
	    }
	}

	/// <summary>
	/// The length starts at -1 until SetLength is called. ListItems returns this list itself, not a
	/// copy.
	/// </summary>
	public sealed class ResolvedColumnList : ItemList<IColumnNode>, IIndexedItems {
	    private int length;

	    public ResolvedColumnList() {
		length = -1;
	    }

	    public int GetLength() {
		int c = length;
		return c;
	    }

	    public void SetLength(int c) {
		length = c;
	    }

	    public ItemList<IColumnNode> ListItems() {
		ItemList<IColumnNode> c = this;
		return c;
	    }

	    public void AddItem(IColumnNode c) {
		Add((IColumnNode)c);
	    }

	}
    }
}

/*
 * Intercepts SELECT queries whose FROM table carries a CROSS APPLY chain and runs them in two
 * stages. The query is rewritten, and the rewritten query is prepared or executed by the base
 * class. The resulting set is then wrapped so that columns declared by the applied table functions
 * are supplied by per-apply function results. BindColumns decides where each outer select column
 * comes from, CreateTableFunctions builds one function result per apply, and CreateAccessors turns
 * each binding into a column accessor. Queries without a CROSS APPLY pass straight to the base
 * class.
 */
using System;
using EvdeFen.Sql;
namespace FacebookConnector {
	internal class CrossApplyQueryProxy : ProxyIDataAccess {
		public override IResultSet PrepareQuery( SQLQuery query) {
			// IsCrossApplyQuery throws the parser's stored exception for an unparsable query, so
			// such a query never reaches the base class from here.
			if(this.IsCrossApplyQuery(query)) {
				// One-element array so the rewrite call can hand back a value; t[0] becomes the
				// first index given to the table-function results.
				int[] t = new int[1];
				SQLQuery r=QueryRewriter.A(query, t);
				// Bindings need both select lists: outer columns are matched by alias against the
				// rewritten query's columns, whose positions index the base result set.
				ColumnBinding[] y=BindColumns( query, r);
				IResultSet rs=base.PrepareQuery( r);
				TableFunctionResult[] h = CreateTableFunctions(query, t[0], rs);
				ResultColumnAccessor[] v = CreateAccessors( y, h, rs);
				return new RewrittenResultSet(rs, (ConnectionSession)this.n, v, h);
			} else {
				return base.PrepareQuery( query);
			}
		} // PrepareQuery

		public override IResultSet ExecuteQuery( SQLQuery query, QueryParameterCollection parameters, int timeoutSecs) {
			if(IsCrossApplyQuery(query)) {
				int[] t = new int[1];
				SQLQuery r=QueryRewriter.A(query, t);
				ColumnBinding[] y=BindColumns( query, r);
				IResultSet rs=base.ExecuteQuery( r, parameters, timeoutSecs);
				// If building function results or accessors fails, the already executed result set
				// is closed, ignoring close errors, before the exception is rethrown, so it is not
				// left open.
				try {
					TableFunctionResult[] h = CreateTableFunctions(query, t[0], rs);
					ResultColumnAccessor[] v = CreateAccessors( y, h, rs);
					return new RewrittenResultSet(rs, (ConnectionSession)this.n, v, h);
				} catch(System.Exception e) {
					if ( rs!=null) { try { rs.Close();} catch(System.Exception) {} }
					throw e;
				}
			}
			return base.ExecuteQuery( query, parameters, timeoutSecs);
		} // ExecuteQuery

		/// <summary>
		/// Returns one binding per outer select column, in the same order. A column declared by a
		/// CROSS APPLY gets that apply and index -1. Otherwise the first inner column whose alias
		/// matches case-insensitively gives its position: outer alias "Name" against inner aliases
		/// [id, name] yields 1. Otherwise the binding has index -1 and no apply, a plain column.
		/// </summary>
		private ColumnBinding[] BindColumns( SQLQuery query, SQLQuery innerQuery) {
			SqlCrossApply q=query.GetQuery().GetSelect().GetTable().GetCrossApply();
			SqlCollection<SqlColumn> f=query.GetQuery().GetSelect().GetColumns();
			SqlCollection<SqlColumn> h=innerQuery.GetQuery().GetSelect().GetColumns();
			ColumnBinding[] ol=new ColumnBinding[f.Size()];
			for(int i=0; i<f.Size(); i++) {
				SqlColumn r=f.Get( i);
				if(r is SqlGeneralColumn) {
					SqlCrossApply a = FindDeclaringCrossApply( r, q);
					if(a!=null) {
						ol[i]=new ColumnBinding( r, -1, a);
						continue;
					}
				}
				for(int j=0; j<h.Size(); j++) {
					SqlColumn c=h.Get( j);
					if(Strings.EqualsIgnoreCase(r.GetAlias(), c.GetAlias())) {
						ol[i]=new ColumnBinding( r, j, null);
						break;
					}
				}
				if(ol[i]==null) {
					ol[i]=new ColumnBinding( r, -1, null);
				}
			}
			return ol;
		} // BindColumns

		/// <summary>
		/// Columns bound to a real, non-pseudo table never belong to an apply. Columns with no
		/// table or a pseudo table are checked against each apply in the chain, nearest first, and
		/// the first that declares them wins; null means none does.
		/// </summary>
		private SqlCrossApply FindDeclaringCrossApply( SqlColumn c, SqlCrossApply a) {
			SqlTable t=c.GetTable();
			if(t!=null && !t.IsPseudoTable()) {
				return null;
			}
			for(SqlCrossApply ca=a; ca!=null; ca=ca.GetCrossApply()) {
				if(ca.DeclaresColumn( c, false)) {
					return ca;
				}
			}
			return null; // Fail
		} // FindDeclaringCrossApply

		/// <summary>
		/// Non-SELECT statements yield null, so they bypass the rewrite entirely.
		/// </summary>
		private SqlCrossApply FindCrossApply( SQLQuery q) {
			SqlParser sp=q.GetQuery();
			if(sp.failedParseException!=null) {
				throw sp.failedParseException;
			}
			if(sp.GetStatementType()!=StatementType.SELECT) {
				return null;
			}
			SqlCrossApply a=sp.GetSelect().GetTable().GetCrossApply();
			return a;
		} // FindCrossApply

		private bool IsCrossApplyQuery( SQLQuery q) {
			return (this.FindCrossApply( q)!=null);
		} // IsCrossApplyQuery

		/// <summary>
		/// Walks the apply chain from the outermost, giving each result an index counting up from
		/// q: with q=3 and two applies, the indexes are 3 and 4. Every apply needs at least one
		/// column definition, DELIMITEDTABLE exactly one, and any other function name throws.
		/// </summary>
		private TableFunctionResult[] CreateTableFunctions(SQLQuery query, int q, IResultSet rs) {
			SqlQueryStatement sqs=query.GetQuery().GetSelect();
			SqlCrossApply ca=sqs.GetTable().GetCrossApply();
			ResultList<TableFunctionResult> qe=new ResultList<TableFunctionResult>();
			for(int i=q; ca!=null; i++) {
				String func_name=QueryRewriter.j(ca);
				if(ca.GetColumnDefinitions().Size()==0) {
					throw SqlErrors.C("SqlException", "Table-valued function requires '{0}' at least 1 column definition in the WITH clause.", new object[]{func_name});
				}
				if(Strings.EqualsIgnoreCase("JSONTABLE", func_name)) {
					qe.Add(new JsonTableFunction(rs, i, ca)); // Add a JSONTABLE result-set modifier
				} else	if(Strings.EqualsIgnoreCase("XMLTABLE", func_name)) {
					qe.Add(new XmlTableFunction(rs, i, ca)); // Add a XMLTABLE result-set modifier
				} else	if(Strings.EqualsIgnoreCase("CSVTABLE", func_name)) {
					qe.Add(new CsvTableFunction(rs, i, ca)); // Add a CSVTABLE result-set modifier
				} else	if(Strings.EqualsIgnoreCase("DELIMITEDTABLE", func_name)) {
					if(ca.GetColumnDefinitions().Size()>1) {
						throw SqlErrors.C("SqlException","DELIMITEDTABLE expression only supports a single column definition.", new object[0]);
					}
					qe.Add(new DelimitedTableFunction(rs, i, ca)); // Add a DELIMITEDTABLE result-set modifier
				} else {
					throw SqlErrors.C("SqlException", "CROSS APPLY clause is followed by unsupported table-valued function '{0}'.", new object[]{func_name});
				}
				ca=ca.GetCrossApply();
			}
			return qe.F();
		} // CreateTableFunctions

		/// <summary>
		/// Accessors are positioned by output index i. Plain bindings pass the column through.
		/// Apply bindings read the column definition named by the column from the matching function
		/// result. The rest copy metadata from the rewritten result set at their source index.
		/// </summary>
		private ResultColumnAccessor[] CreateAccessors(ColumnBinding[] bindings, TableFunctionResult[] functions, IResultSet rs) {
			EvdeFen.Sql.ColumnInfo[] cis=rs.GetMetadata();
			ResultColumnAccessor[] r=new ResultColumnAccessor[bindings.Length];
			for(int i=0; i<r.Length; i++) {
				var c=bindings[i].GetColumn();
				if(bindings[i].IsPlainColumn()) {
					r[i]=new PassThroughColumn(c);
					continue;
				}
				if(bindings[i].HasCrossApply()) {
					SqlCrossApply crossApply=bindings[i].GetCrossApply2();
					SqlColumnDefinition definition=crossApply.GetColumnDef(c.GetColumnName());
					TableFunctionResult function=FindTableFunction(functions, crossApply);
					r[i]=new TableFunctionColumn(i, function, definition, c.GetAlias()); // Matched table function column
					continue;
				}
				r[i]=new MetadataColumn(cis[bindings[i].GetSourceIndex()], i);
			}
			return r;
		} // CreateAccessors

		/// <summary>
		/// Returns the first function whose vZ check accepts the apply, or null when none does.
		/// </summary>
		private TableFunctionResult FindTableFunction(TableFunctionResult[] functions, SqlCrossApply crossApply) {
			foreach(TableFunctionResult th in functions) {
				if(th.vZ( crossApply)) {
					return th;
				}
			}
			return null;
		} // FindTableFunction

		/// <summary>
		/// Immutable record of how one outer select column is sourced; in CreateAccessors an apply
		/// reference takes precedence over columnIndex.
		/// </summary>
		private sealed class ColumnBinding {
			private readonly SqlColumn column;
			private readonly int columnIndex;
			private readonly SqlCrossApply crossApply;

			public ColumnBinding(SqlColumn column, int columnIndex, SqlCrossApply crossApply) {
				this.column=column;
				this.columnIndex=columnIndex;
				this.crossApply=crossApply;
			}

			public int GetSourceIndex() {
				return (this.columnIndex);
			}

			public SqlColumn GetColumn() {
				return (this.column);
			}

			public SqlCrossApply GetCrossApply2() {
				return (this.crossApply);
			}

			public bool HasCrossApply() {
				return (this.crossApply!=null);
			}

			public bool IsPlainColumn() { // It's an empty-column, isn't mapped to a table function or output resultset
				return (this.crossApply==null && this.columnIndex<0);
			}
		}
	}
}

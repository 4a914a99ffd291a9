/*
 * Decides, for each part of a SQL query against one table, whether that part can be handled by the
 * OData request or must be left to the client. UF runs first for each query: it looks up the
 * table's kind, link, columns and offset support and the service's group-by, aggregate and search
 * support, then hands the query to the base class. The override methods then answer per clause
 * from that cached state. If the metadata lookup throws, O is set and every check except Ul
 * answers false. The flag m starts true per query and is cleared by aggregate, computed or grouped
 * parts, and Un passes it on when building ORDER BY items.
 */
namespace ceo190K {
	using System;
	using EvdeFen.Sql;
	internal class QueryCapabilityEvaluator : QueryEvaluatorBase {
		protected internal SqlTable p;
		private SqlQueryStatement statement;
		protected internal override IQueryEvaluationResult UF(SqlQueryStatement query) {
			p = query.GetTable();
			this.statement = query;
			// Per-query state is reset here, so cached aliases and m from a previous query never
			// carry over.
			m = true;
			columnAliases = null;
			TableInfo tableInfo;
			IQueryEvaluationResult result;
			bool check;
			try {
				dfm = AL.ParseBool(U.GetConnectionProperty("SupportsFormulas"), dfm);
				tableInfo = QueryHelpers.FindTable(U, null, null, p.GetName(), true, false);
				tableKind = tableInfo.GetExtraInfo("other:TableKind");
				tableHref = tableInfo.GetExtraInfo("other:TableHref");
				this.r = AL.ParseBool(tableInfo.GetExtraInfo("other:SupportsOffset"), this.r);
				// Offset support is kept only if the table reports it and UseClientSidePaging is
				// not true, so paging can't be done on both sides.
				check = !this.r;
				if (!check) {
					this.r = !AL.ParseBool(U.GetConnectionProperty("UseClientSidePaging"), false);
				}
				a = QueryHelpers.GetTableColumns(U, query.GetTable().GetCatalog(), query.GetTable().GetSchema(), query.GetTable().GetName());
				this.j = QueryHelpers.FindTable(U, query.GetTable().GetCatalog(), query.GetTable().GetSchema(), query.GetTable().GetName(), true, false);
			}
			catch (Exception ) {
				// Clearing a and setting O makes Uh, Un, Ub, Uq, Ud and Uw all return false for
				// this query.
				tableKind = null;
				a = null;
				O = true;
			}
			T = ODataDefaults.AppliesGroupBy(U, U.GetConnectionProperty("Url"));
			this.u = ODataDefaults.AppliesAggregate(U, U.GetConnectionProperty("Url"));
			this.q = ODataDefaults.AppliesSearch(U, U.GetConnectionProperty("Url"));
			functionNames = ODataDefaults.Y(U);
			check = !this.u;
			if (!check) {
				f(ResultInfo.Complete);
			}
			result = base.UF(query);
			return result;
		}
		/// <summary>
		/// Accepts a WHERE expression only when the base class accepts it and the translator can
		/// send the whole filter, configured for this table's columns and kind.
		/// </summary>
		protected internal override bool Uh(SqlExpression expression) {
			bool supported, result;
			TableInfo tableInfo;
			string kind;
			bool isNavigation;

			bool check = !O;
			if (!check) {
				result = false;
			} else {
				check = !(a == null);
				if (!check) {
					result = false;
				} else {
					supported = base.Uh(expression);
					try {
						tableInfo = QueryHelpers.FindTable(U, null, null, p.GetName(), true, false);
						kind = tableInfo.GetExtraInfo("other:TableKind");
						// Exact, case-sensitive comparison: filters on a "navigation_set" table
						// are always rejected, though isNavigation below ignores case.
						check = AL.IsNullOrEmpty(kind) || !kind.Equals("navigation_set");
						if (!check) {
							supported = false;
						}

						check = !supported;
						if (!check) {
							dfo.SetSupportsFormulas(dfm);
							dfo.PX(v);
							isNavigation = AL.EqualsIgnoreCase(tableKind, "navigation_set") || AL.EqualsIgnoreCase(tableKind, "navigation_single");
							dfo.SetIsNavigation(isNavigation);
							dfo.SetColumns(a);
							dfo.SetODataVersion("4.0");
							dfo.SetLambdaOperator(dfl);
							// For a navigation table the translator gets the last path segment of
							// tableHref, so "Users/Messages" yields "Messages".
							check = !isNavigation || !ODataRequestBuilder.N(a.A(), U, new TypedHashtable<string, ODataColumn>(), this.statement, AL.ParseBool(this.j.GetExtraInfo("other:ParentIsSingle"), false));
							if (!check) {
								dfo.SetNavigationPath(StringHelpers.Substring(tableHref, tableHref.LastIndexOf('/') + 1));
							}

							supported = dfo.CanSendWholeFilter(this.statement);
						}
					}
					catch (Exception ) {
						supported = false;
					}

					result = supported;
				}
			}

			return result;
		}
		protected internal override bool Un(SqlOrderSpec orderSpec) {
			bool supported;
			string orderBy;
			bool result;

			bool check = !O;
			if (!check) {
				result = false;
			} else {
				supported = bby;
				// Aliases are computed at most once per query, on the first ORDER BY item, and
				// only when aggregates are supported.
				check = !this.u || columnAliases != null;
				if (!check) {
					columnAliases = ODataQueryTranslator.GetAggregateAliases(this.statement.GetColumns(), functionNames);
				}

				try {
					// m here reflects whichever of Ub, Ul and Uq already ran for this query, so
					// call order changes the outcome.
					orderBy = ODataQueryTranslator.BuildOrderByItem(orderSpec, a, "", tableKind, m, functionNames, columnAliases);
					check = !AL.IsNullOrEmpty(orderBy);
					if (!check) {
						supported = false;
					}
				}
				catch (Exception ) {
					supported = false;
				}

				result = supported;
			}

			return result;
		}
		protected internal override bool Ub(SqlColumn column) {
			bool supported;
			SqlFormulaColumn formula;
			bool result;

			bool check = !O;
			if (!check) {
				result = false;
			} else {
				supported = true;
				// The formula branch is taken only for a formula column when aggregates or search
				// are supported, or when its name is "count".
				check = !supported || !(column is SqlFormulaColumn) || !this.u && !this.q && !AL.EqualsIgnoreCase("count", column.GetColumnName());
				if (!check) {
					formula = (SqlFormulaColumn)column;
					check = !this.u;
					if (!check) {
						supported = ODataQueryTranslator.IsAggregateFormula(formula, functionNames);
						m = false;
					}

					check = supported || !this.q;
					if (!check) {
						supported = ODataQueryTranslator.CanComputeFormula(formula, functionNames);
						m = false;
					}

					// COUNT with no argument or one plain column is accepted even when the
					// translator rejected it, e.g. COUNT(*) on a service without aggregate
					// support.
					check = supported || !AL.EqualsIgnoreCase(formula.GetColumnName(), "count") || formula.GetParameters().Size() != 0 && (formula.GetParameters().Size() != 1 || !(formula.GetParameters().Get(0) is SqlGeneralColumn));
					if (!check) {
						supported = true;
					}
					else {
						// A count the translator accepted is still rejected on a "navigation_set"
						// table.
						check = !supported || !AL.EqualsIgnoreCase(formula.GetColumnName(), "count") || !"navigation_set".Equals(tableKind);
						if (!check) {
							supported = false;
						}
					}
				} else {
					// Outside the formula branch only plain columns are accepted.
					check = column is SqlGeneralColumn;
					if (!check) {
						supported = false;
					}
				}

				result = supported;
			}

			return result;
		}
		protected internal override bool Ul(SqlExpression expression) {
			bool supported = T;
			bool result;
			try {
				bool check = !supported;
				if (!check) {
					// A grouping expression counts as supported when a group-by path can be built;
					// any exception rejects it.
					supported = !(ODataQueryTranslator.GetGroupByPath(expression, a, true, "") == null);
					m = false;
				}
			}
			catch (Exception ) {
				supported = false;
			}

			result = supported;
			return result;
		}
		protected internal override bool Uq(SqlConditionNode condition) {
			bool supported;
			bool check = !O;
			if (!check) {
				supported = false;
			} else {
				check = condition == null;
				if (!check) {
					// A non-null condition is supported only with aggregate support, and m is set
					// to match.
					m = !this.u;
					supported = !m;
				}
				else {
					supported = true;
				}
			}

			return supported;
		}
		protected internal override bool Ud(SqlExpression expression) {
			bool supported;
			bool check = !O;
			if (!check) {
				supported = false;
			} else {
				// r already combines SupportsOffset with UseClientSidePaging.
				supported = this.r;
			}

			return supported;
		}
		protected internal override bool Uw(SqlExpression expression) {
			bool supported, result;
			bool check = !O;
			if (!check) {
				result = false;
			} else {
				supported = w;
				try {
					check = !supported;
					if (!check) {
						supported = !AL.ParseBool(U.GetConnectionProperty("UseClientSidePaging"), false);
					}

					// Navigation tables never take this clause server-side; exceptions leave the
					// value computed so far.
					check = !supported || !"navigation_set".Equals(tableKind) && !"navigation_single".Equals(tableKind);
					if (!check) {
						supported = false;
					}
				}
				catch (Exception ) {
				}

				result = supported;
			}

			return result;
		}
		protected internal string dfl = "any";
		protected internal bool m = true;
		protected internal bool T = false;
		protected internal bool u = false;
		protected internal bool q = false;
		protected internal bool r = true;
		protected internal bool dfm = false;
		protected internal bool v = false;
		protected internal bool O = false;
		protected internal TableColumns a = null;
		protected internal TableInfo j = null;
		private string tableKind = null;
		private string tableHref = null;
		private string[] functionNames = null;
		private TypedHashtable<string, string> columnAliases = null;
		protected internal ODataQueryTranslator dfo = new ODataQueryTranslator();
	}
}

/*
 * Decides which parts of a SQL statement can be handed to the OData service and which must run
 * locally. Evaluate loads the table's kind, link and metadata along with the connection's
 * capability flags, and base.Evaluate then calls the Validate and Allows hooks defined here. The
 * hooks share state: hasFailed makes most of them refuse, isComplete is cleared whenever
 * aggregates, sub-expressions or conditions are pushed, and aliasMap is built on first use for
 * each statement. A filter is judged by running the configured ODataQueryTranslator against the
 * whole statement.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider{
	internal class QueryCapabilityEvaluator : QueryEvaluatorBase{
		protected internal SqlTable sqlTable = null;
		/// <summary>
		/// Passed to the translator as the lambda prefix for filters.
		/// </summary>
		protected internal string SearchMode = "any";
		protected internal bool isComplete = true;
		protected internal bool hasNativeSupport = false;
		protected internal bool isSupported = false;
		protected internal bool hasCountSupport = false;
		protected internal bool supportsOffset = true;
		protected internal bool supportsFormulas = false;
		protected internal bool expandAll = false;
		/// <summary>
		/// Set only in Evaluate's catch; while it is true, most hooks return false.
		/// </summary>
		protected internal bool hasFailed = false;
		protected internal ColumnResolver tableMetadata = null;
		protected internal TableInfo tableDetails = null;
		private SqlQueryStatement statement;
		private string tableKind = null;
		private string tableHref = null;
		private string[] aggregationFormulas = null;
		private StringDictionary<string, string> aliasMap = null;
		protected internal ODataQueryTranslator queryRewriter = new ODataQueryTranslator();

		protected internal override IQueryEvaluationResult Evaluate(SqlQueryStatement b)
		{
			sqlTable = b.GetTable();
			statement = b;
			// isComplete and aliasMap are reset for each statement; the other flags are recomputed
			// below.
			isComplete = true;
			aliasMap = null;

			try{
				supportsFormulas = StringHelper.ToBool(bdk.GetConnectionProperty("SupportsFormulas"), supportsFormulas);
				TableInfo c = ColumnProvider.t(bdk, null, null, sqlTable.GetName(), true, false);
				tableKind = c.GetExtraInfo("other:TableKind");
				tableHref = c.GetExtraInfo("other:TableHref");
				// Offset paging is kept only when the table allows it and UseClientSidePaging is
				// not true; a missing table setting keeps the current value.
				supportsOffset = StringHelper.ToBool(c.GetExtraInfo("other:SupportsOffset"), supportsOffset);
				if(supportsOffset){
					supportsOffset = !StringHelper.ToBool(bdk.GetConnectionProperty("UseClientSidePaging"), false);
				}
				tableMetadata = ColumnProvider.Y(bdk, b.GetTable().GetCatalog(), b.GetTable().GetSchema(), b.GetTable().GetName());
				tableDetails = ColumnProvider.t(bdk, b.GetTable().GetCatalog(), b.GetTable().GetSchema(), b.GetTable().GetName(), true, false);
			}
			catch(Exception){
				tableKind = null;
				tableMetadata = null;
				hasFailed = true;
			}

			// The three capability flags come from connection checks against the Url property and
			// are set even when metadata loading failed.
			hasNativeSupport = ConnectionAuthHelper.ShouldApplyDefaults(bdk, bdk.GetConnectionProperty("Url"));
			isSupported = ConnectionAuthHelper.ShouldApplyFilters(bdk, bdk.GetConnectionProperty("Url"));
			hasCountSupport = ConnectionAuthHelper.ShouldApplySorts(bdk, bdk.GetConnectionProperty("Url"));
			aggregationFormulas = ConnectionAuthHelper.GetAggregationFormulas(bdk);
			if(isSupported){
				N(EvdeFen.Sql.ResultInfo.Complete);
			}

			return base.Evaluate(b);
		}

		protected internal override bool ValidateExpression(SqlExpression b)
		{
			if (hasFailed)
			{
				return false;
			}
			if (tableMetadata == null)
			{
				return false;
			}
			bool flag = base.ValidateExpression(b);
			try
			{
				TableInfo tableInfo = ColumnProvider.t(bdk, null, null, sqlTable.GetName(), true, false);
				string extraInfo = tableInfo.GetExtraInfo("other:TableKind");
				// Filters are never pushed for navigation_set tables, whatever the base check
				// returned.
				bool flag2 = !StringHelper.IsNullOrEmpty(extraInfo) && extraInfo.Equals("navigation_set");
				if (flag2)
				{
					flag = false;
				}
				if (flag)
				{
					ODataQueryTranslator translator = queryRewriter;
					translator.SetInlineFormulas(supportsFormulas);
					translator.SetUseContainsLike(expandAll);
					string y = this.tableKind;
					bool foundNavSets = StringHelper.EqualsIgnoreCase(y, "navigation_set") || StringHelper.EqualsIgnoreCase(y, "navigation_single");
					translator.SetUseCollectionProjection(foundNavSets);
					translator.SetColumnSource(tableMetadata);
					translator.SetODataVersion("4.0");
					translator.SetLambdaPrefix(SearchMode);
					bool useResourceName = foundNavSets && ODataRequestBuilder.ValidateKeyColumns(tableMetadata.W(), bdk, new StringDictionary<string, ColumnMetadata>(), statement, StringHelper.ToBool(tableDetails.GetExtraInfo("other:ParentIsSingle"), false));
					if (useResourceName)
					{
						// Uses the last segment of tableHref as the resource name, so a link
						// ending in /Orders(1)/Items gives Items.
						translator.SetResourceName(TextHelper.Substring(tableHref, tableHref.LastIndexOf('/') + 1));
					}
					// The filter is supported only if the configured translator can build it for
					// the whole statement; any exception in this block rejects it.
					flag = translator.TryBuildFilter(statement);
				}
			}
			catch (Exception)
			{
				flag = false;
			}
			return flag;
		}

		protected internal override bool ValidateOrderSpec(SqlOrderSpec b)
		{
			if (hasFailed)
			{
				return false;
			}
			bool result = this.bdg;
			// The alias map is built once per statement and only when isSupported is true;
			// otherwise it stays null when passed on.
			if (isSupported && aliasMap == null)
			{
				aliasMap = ODataQueryTranslator.BuildAliasMap(this.statement.GetColumns(), this.aggregationFormulas);
			}
			try
			{
				string value = ODataQueryTranslator.ResolveOrderByTerm(b, tableMetadata, "", tableKind, isComplete, aggregationFormulas, aliasMap);

				// An empty resolved term, or an exception, rejects the ordering; otherwise the
				// inherited bdg value stands.
				bool isEmpty = StringHelper.IsNullOrEmpty(value);
				if (isEmpty)
				{
					result = false;
				}
			}
			catch (Exception)
			{
				result = false;
			}
			return result;
		}

		protected internal override bool ValidateColumn(SqlColumn b)
		{
			if (hasFailed)
			{
				return false;
			}
			bool flag = true;
			// Formula columns are considered only when isSupported or hasCountSupport is on, or
			// when the name is count; any other column is accepted only if it is a
			// SqlGeneralColumn.
			flag = (flag && b is SqlFormulaColumn && (isSupported || hasCountSupport || StringHelper.EqualsIgnoreCase("count", b.GetColumnName())));
			if (flag)
			{
				SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn)b;
				// Either aggregation check marks the result incomplete, even when it rejects the
				// formula.
				if (isSupported)
				{
					flag = ODataQueryTranslator.IsSupportedAggregate(sqlFormulaColumn, aggregationFormulas);
					isComplete = false;
				}
				bool flag2 = !flag && hasCountSupport;
				if (flag2)
				{
					flag = ODataQueryTranslator.IsFormulaSupported(sqlFormulaColumn, aggregationFormulas);
					isComplete = false;
				}

				// count with no parameter or with one general column is accepted even when both
				// checks rejected it, so count(id) on a navigation_set table passes here; the else
				// branch rejects count on navigation_set tables only when a check had accepted it.
				bool flag4 = !flag && StringHelper.EqualsIgnoreCase(sqlFormulaColumn.GetColumnName(), "count") && (sqlFormulaColumn.GetParameters().Size() == 0 || sqlFormulaColumn.GetParameters().Size() == 1 && sqlFormulaColumn.GetParameters().Get(0) is SqlGeneralColumn);
				if (flag4)
				{
					flag = true;
				}
				else
				{
					bool flag5 = flag && StringHelper.EqualsIgnoreCase(sqlFormulaColumn.GetColumnName(), "count") && "navigation_set".Equals(tableKind);
					if (flag5)
					{
						flag = false;
					}
				}
			}
			else
			{
				flag = (b is SqlGeneralColumn);
			}
			return flag;
		}

		protected internal override bool ValidateSubExpression(SqlExpression b)
		{
			// A sub-expression is pushed only with hasNativeSupport and only when it resolves to a
			// non-null OData expression; pushing one marks the result incomplete.
			bool num = hasNativeSupport;
			bool falsePredicateValue;
			try{
				if(num){
					num = ODataQueryTranslator.ResolveExpression(b, tableMetadata, true, "") != null;
					isComplete = false;
				}
			}
			catch(Exception){
				num = false;
			}

			falsePredicateValue = num;
			return falsePredicateValue;
		}

		protected internal override bool ValidateCondition(SqlConditionNode b)
		{
			bool ae;
			bool num = hasFailed;
			if (num)
			{
				ae = false;
			}
			else
			{
				num = b == null;
				if (num)
				{
					ae = true;
				}
				else
				{
					// A non-null condition is accepted exactly when isSupported is true, and
					// isComplete becomes the opposite: with isSupported true, isComplete is false
					// and the result is true.
					isComplete = !isSupported;
					ae = !isComplete;
				}
			}
			return ae;
		}

		protected internal override bool AllowsPaging(SqlExpression b)
		{
			if (hasFailed)
			{
				return false;
			}

			// Returns the offset setting computed in Evaluate.
			return supportsOffset;
		}

		protected internal override bool AllowsClientSideEvaluation(SqlExpression b)
		{
			bool ag;
			bool num = hasFailed;
			if (num)
			{
				ag = false;
			}
			else
			{
				// Starts from the inherited bdh value and drops it when UseClientSidePaging is
				// true or the table is a navigation set or single; an exception while reading
				// keeps the value reached so far.
				num = bdh;
				try{
					num = num && !StringHelper.ToBool(bdk.GetConnectionProperty("UseClientSidePaging"), false);
					if (num && ("navigation_set".Equals(tableKind) || "navigation_single".Equals(tableKind)))
					{
						num = false;
					}
				}
				catch(Exception){}
				ag = num;
			}
			return ag;
		}
	}
}

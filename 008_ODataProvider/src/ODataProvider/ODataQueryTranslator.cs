/*
 * Translates a parsed SQL SELECT statement from the EvdeFen.Sql object model into the parts of an
 * OData request: $select, $filter, $orderby, $apply transformations for grouping and aggregation,
 * a navigation path with its own nested $select and $filter, and a key-addressed entity URL.
 * Callers set options through the Set methods, run BuildQuery, then read the getters,
 * BuildQueryString and BuildExpandClause. The builders share fields: clauses gathers the $apply
 * parts, ExpandBuffers gathers the navigation select and filter, navigationState records key
 * equalities, and filterComplete is cleared whenever criteria are dropped. BuildCondition walks
 * the criteria tree recursively and marks each node Translated, ClientSide or Unsupported.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider {
	internal partial class ODataQueryTranslator {
		// Setup for SELECT statement.
		public virtual void BuildQuery(EvdeFen.Sql.SqlQueryStatement statement) {
			// select stays null unless the non-aggregate branch runs; its only job is to carry
			// BuildSelectClause's result into selectClause.
			string select = null;
			// The aggregation branch wins when grouping is enabled and at least one select column
			// is a supported aggregate. In that case no $select is built and DetectCountMode is
			// skipped, so countMode keeps its previous value. Otherwise the select list is built
			// only while selectClause is still empty, so a second BuildQuery on the same instance
			// keeps the first $select.
			if(groupingEnabled && HasAggregates(statement.GetColumns())) {
				// Resolve the aggregate and compute clauses.
				BuildAggregateClauses(statement.GetColumns());
			}
			else if(StringHelper.IsNullOrEmpty(selectClause)) {
				// Determine the count option.
				DetectCountMode(statement);
				// Resolve the SELECT clause.
				select = BuildSelectClause(statement);
				// Storing the result here is what makes later BuildQuery calls skip this branch.
				selectClause = select;
			}

			// Resolve FILTER clause.
			filterClause = BuildFilterClause(statement);

			// Resolve HAVING and ORDER BY clauses.
			clauses.Having = BuildHavingClause(statement);
			// The order of these assignments matters. BuildOrderByClause passes clauses.IsEmpty()
			// to ResolveOrderByTerm. At that moment this call has already set clauses.Having but
			// has not yet set clauses.Filter or clauses.GroupBy, so IsEmpty sees those two as they
			// were before the call.
			orderByClause = BuildOrderByClause(statement);
			// Set the FILTER clause.
			
			clauses.Filter = filterClause;
			// The group by list is resolved with navigation false, so GetColumnPath gives
			// root-entity columns a bare path and other columns the resourceName prefix. The
			// navigation clause is built last because it reads ExpandBuffers, which
			// AppendColumnPath and the OData 4 navigation pass of BuildFilterClause fill above.
			clauses.GroupBy = BuildGroupByClause(statement.GetGroupBy(), columnSource, false, resourceName);

			// Resolve the navigation portion of the select.
			resourcePath = BuildNavigationClause();
		}

		// Retrieve the select statement.
		public string GetComputeClause()
		{
			// Returns selectClause, the $select text stored by BuildQuery from BuildSelectClause.
			// It is empty until then and stays empty when BuildQuery took the aggregation branch
			// on a fresh instance.
			string val = selectClause;
			return (val);
		}

		// Retrieve the order by clause of the select statement.
		public string GetSelectClause()
		{
			// Returns orderByClause, the $orderby text built by BuildOrderByClause during the last
			// BuildQuery, including any " desc" suffixes.
			string val = orderByClause;
			return (val);
		}

		// Retrieve the filter clause of the select statement.
		public string GetFilterClause()
		{
			// Returns the filter text stored by the last BuildQuery. When a pseudo filter value
			// was found, it holds that value instead of the translated WHERE.
			string val = filterClause;
			return (val);
		}

		// Retrieve the navigation portion of the select statement.
		public string GetResourcePath()
		{
			// Returns the path from BuildNavigationClause. It is empty when no resourceName is
			// set; otherwise it is the resource name, followed by a parenthesized nested query
			// when the expand buffers hold anything.
			string val = resourcePath;
			return (val);
		}

		// Build the keyed navigation path, if enabled.
		public virtual string BuildExpandClause(string baseUrl, string entitySet, string entityUrl)
		{
			// Returns an empty string when translation is disabled. Otherwise NavigationState
			// builds an entity URL addressed by key, which is non-empty only when the WHERE
			// supplied an equality value for every key column. allowPartialEvaluation is passed as
			// the sortKeys argument, which decides whether the name=value pairs are sorted.
			string val = "";
			if(translationEnabled)
				val = navigationState.BuildNavigationSelect(baseUrl, entitySet, entityUrl, navigationRoot, odataVersion, encodeNames, dateFormat, this.dateTimeFormat, dateTimeOffsetFormat, allowPartialEvaluation);
			else
				val = "";
			return(val);
		}


		// Retrieve the value for the $count parameter.
		public virtual string GetCountOption()
		{
			string val = null;
			// Maps the CountMode2 value chosen by DetectCountMode to the option name. Any other
			// value, including the initial None, yields "None".
			if( countMode == CountMode2.InlineCount)
				val = "InlineCount";
			else if( countMode == CountMode2.CountOnly)
				val = "CountOnly";
			else
				val = "None";
			return (val);
		}

		// Set the OData version.
		public void SetODataVersion(string version) {
			// odataVersion is a double starting at 3. Other methods compare it against 3 and 4 to
			// pick between the older and newer syntax, such as substringof versus contains, date
			// argument types, or where $select items for the resource go in AppendColumnPath. The
			// given string and the current version are both passed to StringHelper.K.
			odataVersion = StringHelper.K(version, odataVersion);
		}

		// Set the column mapping.
		public void SetColumnSource(ColumnResolver columns) {
			// The select, filter, group by and order by builders all look up column metadata
			// through columnSource, so it has to be set before BuildQuery runs.
			columnSource = columns;
		}

		// Set whether to attempt aggregation on the server.
		public void SetGroupingEnabled(bool value) {
			// When true, BuildQuery builds $apply clauses instead of $select as soon as the select
			// list has a supported aggregate. It also enables aggregate alias lookup for ORDER BY
			// and lets BuildHavingClause translate HAVING.
			groupingEnabled = value;
		}

		// Set if formulas should be included in the compute clause.
		public void SetIncludeFormulas(bool value) {
			// When true, supported non-aggregate formulas in the select list are written to
			// clauses.Compute as "expression as alias" items, in both the select and the
			// aggregation paths.
			includeFormulas = value;
		}

		// Set the DateTime serialization format.
		public void SetDateTimeFormat(string format) {
			// Passed to ODataFormatter through FormatValue and to BuildNavigationSelect whenever a
			// DateTime literal is written.
			dateTimeFormat = format;
		}

		// Set the DateTimeOffset serialization format.
		public void SetDateTimeOffsetFormat(string format) {
			// Passed on in the same way for DateTimeOffset literals.
			dateTimeOffsetFormat = format;
		}

		// Set the Date serialization format.
		public void SetDateFormat(string format) {
			// Passed on in the same way for Date literals.
			dateFormat = format;
		}

		// Set the lambda operator used for collections.
		public void SetLambdaPrefix(string prefix) {
			// A null or empty prefix is ignored, so the default "any" stays. The value "none"
			// makes BuildCondition refuse criteria on collection columns. Any other value is
			// written as the lambda operator, as in Tags/any(x: x eq value).
			if( StringHelper.IsNullOrEmpty(prefix) == false )
				lambdaPrefix = prefix;
		}

		// Set if names should be encoded when serializing values.
		public void SetEncodeNames(bool value) {
			// Forwarded to ODataFormatter whenever literals and key values are formatted.
			encodeNames = value;
		}

		// Set the navigation root.
		public void SetNavigationRoot(string root) {
			// Forwarded to the formatters with each literal; its initial value is null.
			navigationRoot = root;
		}

		// Set if columns are projected through the collection.
		public void SetUseCollectionProjection(bool value) {
			// Collection projection changes three things: the filter builders set ColumnMap to
			// null so key lookups are off, AppendColumnPath routes columns by whether they belong
			// to the root entity, and BuildCondition prefixes filter columns that are not on the
			// root entity with resourceName.
			useCollectionProjection = value;
		}

		// Set if full names are used when serializing values.
		public void SetUseFullNames(bool value) {
			// Forwarded to ODataFormatter.FormatLiteralCore by FormatValue.
			useFullNames = value;
		}

		// Set the navigation set name.
		public void SetNavigationSetName(string name) {
			// BuildCondition and ResolveOrderByTerm compare this name with "navigation_set". Only
			// that exact value triggers the any() wrapping of filter criteria and the suppression
			// of plain ORDER BY columns.
			navigationSetName = name;
		}

		// Set the resource name.
		public void SetResourceName(string name) {
			// A non-empty resource name turns on navigation handling. Column paths get a
			// "resourceName/" prefix for columns not on the root entity, OData 4 criteria are also
			// built into the expanded filter, and BuildNavigationClause returns a path.
			resourceName = name;
		}

		// Set whether partial evaluation is allowed.
		public void SetAllowPartialEvaluation(bool value) {
			// Only used as the sortKeys argument of BuildNavigationSelect.
			allowPartialEvaluation = value;
		}

		// Set if LIKE criteria may be sent as string functions.
		public void SetUseContainsLike(bool value) {
			// When false, any LIKE criteria that is not on a collection is reported Unsupported
			// and filterComplete is cleared. When true, it becomes startswith, endswith, contains
			// or substringof.
			useContainsLike = value;
		}

		// Set if formulas may be used in the filter.
		public void SetInlineFormulas(bool value) {
			// Allows formula expressions in WHERE criteria to be serialized. Without it, formula
			// operands are Unsupported, except on the left side when HAVING aliases are available.
			inlineFormulas = value;
		}

		// Retrieve if the whole filter was sent to the server.
		public bool IsFilterComplete()
		{
			// Reads the flag that BuildCondition and BuildFilterClause clear when part of a
			// condition was dropped or replaced by a pseudo filter. It tells whether the filter
			// that was sent covers the whole WHERE.
			bool val = filterComplete;
			return(val);
		}

		// Set if the keyed navigation path is built.
		public void SetTranslationEnabled(bool value) {
			// When disabled, BuildExpandClause returns an empty string.
			translationEnabled = value;
		}


		// Create the $apply string for aggregation requests.
		public string BuildQueryString()
		{
			// Returns null when none of Compute, Aggregate, GroupBy or Having is set, even if
			// clauses.Filter holds text, so a plain filtered query gets no $apply. Otherwise the
			// parts are written in pipeline order: compute, the row filter, groupby with aggregate
			// nested, and finally the HAVING filter, which applies to the grouped rows.
			CamlStringBuilder builder = null;
			string val = null;
			// No aggregation values passed.
			if (StringHelper.IsNullOrEmpty(clauses.Compute) && StringHelper.IsNullOrEmpty(clauses.Aggregate) && StringHelper.IsNullOrEmpty(clauses.GroupBy) && StringHelper.IsNullOrEmpty(clauses.Having))
				return(null);

			builder = new CamlStringBuilder();
			// Apply each part of the aggregate by serialization.
			AppendTransformation(builder, "compute", clauses.Compute);

			// The WHERE filter goes before groupby so that rows are filtered before they are
			// grouped. The text is URL-encoded before it is placed in the transformation.
			if (StringHelper.IsNullOrEmpty(clauses.Filter) == false )
				AppendTransformation(builder, "filter", StringHelper.UrlEncode(clauses.Filter));

			// When both group by and aggregate exist, the aggregate is nested inside groupby. With
			// GroupBy "(Category)" and Aggregate "Price with sum as Total", AppendTransformation
			// writes groupby((Category),aggregate(...)), where the inner text is the URL-encoded
			// aggregate.
			if( !(clauses.GroupBy == null || clauses.Aggregate == null))
				AppendTransformation(builder, "groupby", clauses.GroupBy + ",aggregate(" + StringHelper.UrlEncode(clauses.Aggregate) + ")");
			else {
				// Without both, each part is written on its own. AppendTransformation skips a null
				// or empty GroupBy, so an aggregate-only query yields just aggregate(...).
				AppendTransformation(builder, "groupby", clauses.GroupBy);
				if (clauses.Aggregate != null )
					AppendTransformation(builder, "aggregate", StringHelper.UrlEncode(clauses.Aggregate));
			}

			// HAVING becomes a second filter transformation placed after grouping, so it tests the
			// aliases created by aggregate.
			if (StringHelper.IsNullOrEmpty(clauses.Having) == false )
				AppendTransformation(builder, "filter", StringHelper.UrlEncode(clauses.Having));

			val = builder.ToString();
			return(val);
		}

		// Determine the count mode from the select list.
		private void DetectCountMode(EvdeFen.Sql.SqlQueryStatement statement)
		{
			// Scans every select column. A formula column named count, in any case, sets hasCount,
			// and any other column sets hasOther. COUNT(*) alone gives CountOnly, COUNT(*) next to
			// other columns gives InlineCount, and a list without count leaves countMode
			// unchanged.
			bool hasCount = false;
			bool hasOther = false;
			foreach(EvdeFen.Sql.SqlColumn column in statement.GetColumns())
				if( (column is EvdeFen.Sql.SqlFormulaColumn)==true && StringHelper.EqualsIgnoreCase( column.GetColumnName(), "count") == true )
					hasCount = true;
				else
					hasOther = true;
			if(hasCount == true && hasOther == false) 
				countMode = CountMode2.CountOnly;
			else if(hasCount == true) 
				countMode = CountMode2.InlineCount;
			return;
		}

		// Check if the select list contains an aggregate function. 
		private bool HasAggregates(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns)
		{
			// Stops at the first formula column that IsSupportedAggregate accepts against
			// aggregateFormulas. Plain columns are skipped, and an empty list returns false.
			bool found = false;
			foreach(EvdeFen.Sql.SqlColumn column in columns)
				if( (column is EvdeFen.Sql.SqlFormulaColumn) == false )
					continue;
				else if(IsSupportedAggregate((EvdeFen.Sql.SqlFormulaColumn)column, aggregateFormulas) == true) {
					found = true;
					break;
				}
			return(found);
		}

		// Parse the select list and build the $select string.
		protected internal virtual string BuildSelectClause(EvdeFen.Sql.SqlQueryStatement statement)
		{
			// selected starts with every non-pseudo source column name, and AppendGeneralColumn
			// removes each name the query lists. appended is handed to
			// ODataRequestBuilder.AppendUniqueItem with every item written.
			ValueList<string> appended = new ValueList<string> ();
			ValueList<string> selected = new ValueList<string> ();

			CamlStringBuilder select = new CamlStringBuilder();
			// compute gathers supported formulas as "expression as alias" items, separated by ",
			// ", and the result becomes clauses.Compute.
			CamlStringBuilder compute = new CamlStringBuilder();

			// Collect the names of all selectable columns.
			int index = 0;
			// Names come from ODataRequestBuilder.GetColumnSourceName. A name is added once, even
			// when several source columns share it, and pseudo columns are excluded.
			while( index < columnSource.e() )
			{
				EvdeFen.Sql.ColumnInfo info = columnSource.e( index );
				string name;
								
				name = ODataRequestBuilder.GetColumnSourceName( info );
				if( IsPseudoColumn(info.GetColumnName()) == false && selected.Contains(name) == false )
					selected.Add( name );
				++index;
			}

			// Get the select expressions.
			bool wildcard = false;
			// A wildcard column stops the loop at once, so columns listed after * in the same
			// SELECT are not processed. select.V(0) is called before the break.
			foreach(EvdeFen.Sql.SqlColumn column in statement.GetColumns())
				if( (column is EvdeFen.Sql.SqlWildcardColumn) == true ) 
				{
					select.V( 0 );
					wildcard = true;
					break;
				}
				else if( (column is EvdeFen.Sql.SqlGeneralColumn) == true ) 
				{
					// A plain column adds its own path and removes its name from selected.
					AppendGeneralColumn( statement, (EvdeFen.Sql.SqlGeneralColumn) column, appended, selected, select );
				}
				else if( (column is EvdeFen.Sql.SqlFormulaColumn) == true ) 
				{
					// A formula column contributes the columns it references to $select, so its
					// inputs come back with the rows. With includeFormulas, a supported formula is
					// also written to compute.
					AppendFormulaParameters( statement, (EvdeFen.Sql.SqlFormulaColumn) column, appended, selected, select );
					if( includeFormulas && IsFormulaSupported( (EvdeFen.Sql.SqlFormulaColumn) column, aggregateFormulas ) )
						compute.vQ( (compute.X() > 0) ? ", " : "").vQ( SerializeFormula( (EvdeFen.Sql.SqlFormulaColumn) column) ).vQ(  " as " + column.GetAlias() );
				}
				
			// Computed formulas.
			if( compute.X() > 0) clauses.Compute = compute.ToString();

			// When every column is selected, use * unless ExpandAll is the expand option.
			if( ExpandOption.Equals( "ExpandAll" ) == false && selected.G() == 0 ) 
			{
				// This branch is reached when the expand option is not ExpandAll and selected.G()
				// is zero. With ExpandOption "UseStar", select.V(0) is followed by writing "*".
				// Any other option calls V(0) on the navigation select buffer instead.
				select.V( 0 );
				if( ExpandOption.Equals( "UseStar" ) == true ) select.vQ("*"); else ExpandBuffers.SelectBuffer.V( 0 );
			}
			else if( wildcard == true && ExpandOption.Equals( "ExpandAll" ) == true ) 
			{
				// SELECT * with ExpandAll: selected is emptied and rebuilt from every non-pseudo
				// source column, and this time each column's path is written to select.
				selected.Clear();

				// Recreate $select with every select column, this time.
				index = 0;
				while( index < columnSource.e() )
				{
					EvdeFen.Sql.ColumnInfo info = columnSource.e( index );
					string name;
				
					// Unlike the first pass, names come from ResolveColumnName. It falls back to
					// the SQL name when ColumnProvider.Z gives null.
					name = ResolveColumnName( info.GetColumnName(), columnSource );
					if( IsPseudoColumn(info.GetColumnName()) == false && selected.Contains(name) == false )
					{
						selected.Add( name );
						// Only the part before the first dot is selected, since $select names the
						// top-level property: "Address.City" becomes "Address". A name starting
						// with a dot keeps its full text because the test is IndexOf > 0.
						name = name.IndexOf('.') > 0 ? TextHelper.Substring( name, 0, name.IndexOf('.')) : name;
						AppendColumnPath(info, name, select, appended);
					}
					++index;
				}
			}

			string result = select.ToString();
			return( result );
		}

		// Add a selected column to the $select list.
		protected internal virtual void AppendGeneralColumn(EvdeFen.Sql.SqlQueryStatement statement, EvdeFen.Sql.SqlGeneralColumn column, ValueList<string> appended, ValueList<string> selected, CamlStringBuilder select)
		{
			// Get target table.
			EvdeFen.Sql.SqlTable table = statement.GetResolvedTable(column.GetTableName());
			// Get column information.
			EvdeFen.Sql.ColumnInfo info;
			// A column is considered only when columnSource.e accepts its name. It is skipped when
			// its extra info marks it as a pseudo or navigation column, or when its table resolves
			// to a table other than the statement's own. A null table does not exclude it.
			bool isPseudo, isNavigation;
			string name;

			// Unknown columns return without touching selected or select.
			if(columnSource.e( column.GetColumnName() ) == false )
				return;
			info = columnSource.h(column.GetColumnName());
			isPseudo = StringHelper.ToBool(info.GetExtraInfo("IsPseudoColumn"), false);
			isNavigation = StringHelper.ToBool(info.GetExtraInfo("other:isnavigation"), false);

			if(!(isPseudo == true || isNavigation == true || (table != null && table.GetName().Equals( statement.GetTableName()) == false))) 
			{
				// Resolve to the internal column name.
				name = ResolveColumnName(column.GetColumnName(), columnSource);
				// Ignore pseudo columns.
				if( IsPseudoColumn(column.GetColumnName()) == false )
				{
					// Removing the name records that the query lists this column.
					// BuildSelectClause uses what is left in selected to choose between * and an
					// explicit list.
					if( selected.Contains(name) == true ) {
						selected.Remove( name );
					}
					// The same first-dot truncation as in BuildSelectClause, so a nested property
					// selects its parent.
					name = name.IndexOf('.') > 0 ? TextHelper.Substring( name, 0, name.IndexOf('.')) : name;
					AppendColumnPath(info, name, select, appended);
				}
			}
		}

		// Build the aggregate and compute clauses from the select list.
		private void BuildAggregateClauses(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns )
		{
			// current holds one column's aggregate text at a time, and after each column it is
			// added to aggregates, joined with ",". Plain columns are skipped here because they
			// reach $apply through BuildGroupByClause. A formula that is neither a supported
			// aggregate nor, with includeFormulas, a supported function contributes nothing.
			CamlStringBuilder current = new CamlStringBuilder();
			CamlStringBuilder aggregates = new CamlStringBuilder();
			CamlStringBuilder compute = new CamlStringBuilder();
			
			// Resolve aggregates.
			foreach(EvdeFen.Sql.SqlColumn column in columns)
				{
					current.V( 0 );
					if( (column is EvdeFen.Sql.SqlGeneralColumn) == true ) continue;
					if( (column is EvdeFen.Sql.SqlFormulaColumn) == true && IsSupportedAggregate((EvdeFen.Sql.SqlFormulaColumn)column, aggregateFormulas) == true)
						AppendAggregate((EvdeFen.Sql.SqlFormulaColumn)column, null, current);
					else if (this.includeFormulas && (column is EvdeFen.Sql.SqlFormulaColumn) == true && IsFormulaSupported((EvdeFen.Sql.SqlFormulaColumn)column, aggregateFormulas))
						compute.vQ((compute.X() > 0) ? ", " : "").vQ(SerializeFormula((EvdeFen.Sql.SqlFormulaColumn)column)).vQ(" as " + column.GetAlias());

					if(current.X() > 0)
						aggregates.vQ((aggregates.X() > 0) ? "," : "").vQ(current);
				}

			// Clauses are assigned only when text was produced. Otherwise Aggregate and Compute
			// keep any value from an earlier BuildQuery on the same instance.
			if(aggregates.X() > 0)
				clauses.Aggregate = aggregates.ToString();
			
			if(compute.X() > 0)
				clauses.Compute = compute.ToString();

			return;
		}

		// Append the aggregate to the aggregate expression, or the formula if not an aggregate.
		private void AppendAggregate(EvdeFen.Sql.SqlFormulaColumn formula, EvdeFen.Sql.SqlFormulaColumn parent, CamlStringBuilder builder)
		{
			// The OData aggregate name comes from GetAggregateName: AVG becomes average, and a
			// top-level COUNT() or COUNT(col) becomes $count. For a listed name other than $count,
			// " with name as alias" is written and each parameter is processed in turn. Nested
			// formulas recurse with this formula as parent, wildcards are skipped, and plain
			// columns go to InsertAggregateColumn.
			string name = GetAggregateName(formula, parent);
			// A name not in aggregateFormulas is serialized as a plain function through
			// SerializeFormula and handed to builder.AS at position 0. This is the path taken by a
			// function nested inside an aggregate, such as LEN in SUM(LEN(Name)), when its name is
			// not in the list.
			if(IsInList(name, aggregateFormulas) == true)
			{
				// $count takes no input property, so it is written as "$count as alias" with no
				// parameters.
				if(name.Equals("$count") == false)
				{
					builder.vQ( " with " + name + " as " + formula.GetAlias() );
					if(name.Equals("$count") == false)
					{
						// Prepend the parameters of the aggregate.
						foreach(EvdeFen.Sql.SqlExpression parameter in formula.GetParameters())
						{
							if( (parameter is EvdeFen.Sql.SqlFormulaColumn) == true ) 
							{
								AppendAggregate( (EvdeFen.Sql.SqlFormulaColumn) parameter, formula, builder );
							}
							else if( (parameter is EvdeFen.Sql.SqlWildcardColumn) == true ) 
								continue;
							else if( (parameter is EvdeFen.Sql.SqlGeneralColumn) == true )
								InsertAggregateColumn( (EvdeFen.Sql.SqlGeneralColumn) parameter, builder );
						}
					}
				}
				else
					builder.vQ("$count as " + formula.GetAlias());
			}
			else
				builder.AS( 0, SerializeFormula(formula) );

			return;
		}

		// Prepend the column path to the aggregate expression.
		private void InsertAggregateColumn(EvdeFen.Sql.SqlGeneralColumn column, CamlStringBuilder builder)
		{
			// The path comes from GetColumnPath, so root-entity columns are bare and other columns
			// carry the resource prefix. Nothing is passed to builder.AS while builder.X() is
			// zero.
			string path = GetColumnPath(column, columnSource, resourceName);
			if(builder.X() > 0)
				builder.AS(0, path);
		}

		// Add the columns used by a formula to the $select list.
		protected internal virtual void AppendFormulaParameters(EvdeFen.Sql.SqlQueryStatement statement, EvdeFen.Sql.SqlFormulaColumn formula, ValueList<string> appended, ValueList<string> selected, CamlStringBuilder select)
		{
			// Serialize any child expressions, if any.
			foreach(EvdeFen.Sql.SqlExpression parameter in formula.GetParameters())
				if((parameter is EvdeFen.Sql.SqlFormulaColumn) == true) {
					// Recurses through nested formulas, so a column at any depth, such as Name in
					// UPPER(TRIM(Name)), is added through AppendGeneralColumn. Constant parameters
					// match no branch and are ignored.
					AppendFormulaParameters(statement, (EvdeFen.Sql.SqlFormulaColumn)parameter, appended, selected, select);
				}
				else if((parameter is EvdeFen.Sql.SqlWildcardColumn) == true) 
					continue;
				else if((parameter is EvdeFen.Sql.SqlGeneralColumn) == true )
					AppendGeneralColumn(statement, (EvdeFen.Sql.SqlGeneralColumn)parameter, appended, selected, select);
		}


		// Check for aggregate function in the formula column.
		public static bool IsSupportedAggregate(EvdeFen.Sql.SqlFormulaColumn formula, string[] formulas) {
			// First tries the name from GetAggregateName with no parent, so AVG matches average
			// and COUNT(col) matches $count. COUNT(DISTINCT x) keeps the name count. If count is
			// not listed, the fallback below accepts it when a countdistinct entry exists. All
			// names are compared case-insensitively.
			bool found = IsInList( GetAggregateName(formula, null), formulas);
			
			// COUNT(DISTINCT x) is supported when countdistinct is.
			if( (found == false && (StringHelper.EqualsIgnoreCase( "count", formula.GetColumnName()) == true && formula.GetParameters().Size() == 1 && (formula.GetParameters().Get(0) is EvdeFen.Sql.SqlFormulaColumn) == true && 
				StringHelper.EqualsIgnoreCase( "distinct", ((EvdeFen.Sql.SqlFormulaColumn)formula.GetParameters().Get(0)).GetColumnName()) == true)))
			{
				foreach(string entry in formulas)
					if( StringHelper.EqualsIgnoreCase( entry, "countdistinct") == true ) {
						found = true;
						break;
					}
			}
			return( found );
		}

		// Check if array contains string.
		private static bool IsInList(string value, string[] list) {
			// A case-insensitive linear search that stops at the first match; an empty list
			// returns false.
			bool found = false;
			foreach(string entry in list) {
				if( StringHelper.EqualsIgnoreCase( value, entry) == true ) {
					found = true;
					break;
				}
			}
			return( found );
		}

		// Check if the formula, or the formula inside an aggregate, is a known OData function.
		public static bool IsFormulaSupported(EvdeFen.Sql.SqlFormulaColumn formula, string[] formulas) {
			// A formula counts as supported when its own name is in FunctionNames. Otherwise, if
			// it is a listed aggregate whose first parameter is a formula, the answer is that
			// inner formula's. SUM(LEN(Name)) is supported through LEN, while SUM(Price) is not,
			// because its first parameter is a column. COUNT is in FunctionNames, so count
			// formulas pass the first test.
			bool found = false;

			string name = null;
			// With required false, NormalizeFunctionName returns an empty string for unknown names
			// instead of throwing. The catch also absorbs anything thrown while reading the name,
			// which leaves name null so the aggregate test runs.
			try { name = NormalizeFunctionName(formula.GetColumnName(),false);} catch(Exception) {}
			
			// When we find a known function...
			if(StringHelper.IsNullOrEmpty(name) == false)
			{
				found = true;
			}
			else if(IsInList(GetAggregateName(formula, null), formulas) == true ) {
				if( formula.GetParameters().Size() > 0 && (formula.GetParameters().Get(0) is EvdeFen.Sql.SqlFormulaColumn) == true ) {
					found = IsFormulaSupported((EvdeFen.Sql.SqlFormulaColumn)formula.GetParameters().Get(0), formulas);
				}
				else {
					found = false;
				}
			}
			return(found);
		}

		// Append the column to the given select statement.
		protected internal virtual void AppendColumnPath(EvdeFen.Sql.ColumnInfo column, string name, CamlStringBuilder select, ValueList<string> appended)
		{
			// With collection projection and a resource name, root-entity columns go into the main
			// $select. Other columns go in as resource/name before OData 4, for example Items/Qty.
			// From OData 4 on they go into ExpandBuffers.SelectBuffer, which BuildNavigationClause
			// nests as resource($select=...). Without a resource name, only columns not on the
			// root entity are added. Without projection, navigation columns are left out.
			if(useCollectionProjection == true)
			{
				if(StringHelper.IsNullOrEmpty(resourceName) == false)
				{
					if(ODataRequestBuilder.IsRootEntity(column) == true)
						ODataRequestBuilder.AppendUniqueItem( name, select, appended);
					else if(odataVersion < 4 )
						ODataRequestBuilder.AppendUniqueItem( resourceName + "/" + name, select, appended);
					else 
						ODataRequestBuilder.AppendUniqueItem( name, ExpandBuffers.SelectBuffer, appended);
				}
				else 
				{
					if(ODataRequestBuilder.IsRootEntity(column) == false)
						ODataRequestBuilder.AppendUniqueItem( name, select, appended);
				}
			}
			else
			{
				// Ignore navigation columns.
				if(StringHelper.ToBool(column.GetExtraInfo("other:isnavigation"), false) == false)
					ODataRequestBuilder.AppendUniqueItem(name, select, appended);
			}
		}

		// Build the $orderby string.
		private string BuildOrderByClause(EvdeFen.Sql.SqlQueryStatement statement)
		{
			// Each ORDER BY term goes through ResolveOrderByTerm. Terms that come back null or
			// empty are dropped, so the $orderby can be shorter than the SQL one. Descending terms
			// get " desc"; ascending ones get no suffix.
			CamlStringBuilder builder = new CamlStringBuilder();
			
			// Map aggregates to their aliases.
			StringDictionary<string, string> aliases = null;
			// Aggregate aliases are only looked up when grouping is on. With aliases left null, an
			// ORDER BY on an aggregate resolves to nothing.
			if(groupingEnabled == true)
				aliases = BuildAliasMap(statement.GetColumns(), aggregateFormulas);

			foreach(EvdeFen.Sql.SqlOrderSpec orderSpec in statement.GetOrderBy())
			{
				string term = ResolveOrderByTerm(orderSpec, columnSource, resourceName, navigationSetName, clauses.IsEmpty(), aggregateFormulas, aliases);
				if(StringHelper.IsNullOrEmpty(term) == false)
					ODataRequestBuilder.AppendUniqueItem(term + (orderSpec.GetOrder() == EvdeFen.Sql.SortOrder.Desc ?  " desc" : ""), builder, (ValueList<string>) null);
			}

			String val = builder.ToString();
			return(val);
		}

		// Resolve an ORDER BY term to its OData path or aggregate alias.
		public static string ResolveOrderByTerm(EvdeFen.Sql.SqlOrderSpec orderSpec, ColumnResolver columns, string resource, string navigationSet, bool navigation, string[] formulas, StringDictionary<string, string> aliases)
		{
			// Plain columns map to their OData path unless their extra info marks them as a
			// collection, a navigation property, or supportsorderby false (the default is true).
			// Supported aggregates map to their SELECT alias, found through the key from
			// AppendColumnName. Other formulas and expressions yield null.
			string result = null;
			if(orderSpec.GetExpr() is EvdeFen.Sql.SqlGeneralColumn)
			{
				// Find the column information.
				EvdeFen.Sql.SqlGeneralColumn column = (EvdeFen.Sql.SqlGeneralColumn) orderSpec.GetExpr();
				string name = column.GetColumnName();
				EvdeFen.Sql.ColumnInfo info = ColumnProvider.Z( name, columns );

				if(StringHelper.ToBool(info.GetExtraInfo("other:iscollection"), false) == true || StringHelper.ToBool(info.GetExtraInfo("other:isnavigation"), false) == true || StringHelper.ToBool(info.GetExtraInfo("other:supportsorderby"), true) == false)
					return(null);

				// Get the column path.
				string path = GetColumnPath(column, columns, resource);
				// GetColumnPath turns dots into slashes, so an internal name starting with
				// "EvdeFen." arrives here as "EvdeFen/..." and is excluded. When navigation is
				// true and the navigation set is named navigation_set, plain columns also yield
				// null.
				if( !(navigation && StringHelper.EqualsIgnoreCase( "navigation_set", navigationSet )) && path.StartsWith( "EvdeFen/" ) == false )
					result = path;
			}
			else if(orderSpec.GetExpr() is EvdeFen.Sql.SqlFormulaColumn)
			{
				if(IsSupportedAggregate( (EvdeFen.Sql.SqlFormulaColumn) orderSpec.GetExpr(), formulas) == true)
				{
					CamlStringBuilder builder = new CamlStringBuilder();

					// Look up the alias of the aggregate.
					AppendColumnName( (EvdeFen.Sql.SqlFormulaColumn) orderSpec.GetExpr(), builder );
					// The alias map's keys are built the same way, so for SUM(Price) the pieces
					// SUM, _ and Price must match an entry made from the select list. An aggregate
					// ordered on but missing from SELECT yields null.
					if(aliases != null && aliases.ContainsKey(builder.ToString()) == true)
						result = aliases.e( builder.ToString() );
				}
			}
			return(result);
		}

		// Incorporate navigation in the Query.
		private string BuildNavigationClause()
		{
			// Returns an empty string when resourceName is empty. Otherwise it adds $select= with
			// the navigation select buffer and $filter= with the navigation filter buffer, each
			// only when that buffer's X() is above zero, with ";" between them. The result is
			// wrapped in parentheses after the resource name.
			string val = "";
			if(StringHelper.IsNullOrEmpty(resourceName) == false)
			{
				CamlStringBuilder builder = new CamlStringBuilder();
				String path;

				if(ExpandBuffers.SelectBuffer.X() > 0)
					builder.vQ("$select=" + ExpandBuffers.SelectBuffer);
				if(ExpandBuffers.FilterBuffer.X() > 0)
					builder.vQ((builder.X() > 0? ";" : "") + "$filter=" + ExpandBuffers.FilterBuffer);

				// When builder.ToString() gives "$select=Name" and resourceName is Items, the path
				// is Items($select=Name). With both buffers empty, the path is the resource name
				// alone.
				path = resourceName + (builder.X() > 0 ? "(" + builder.ToString() + ")" : "");
				val = path;
			}
			return(val);
		}

		// Build the filter string.
		public virtual string BuildFilterClause(EvdeFen.Sql.SqlQueryStatement statement)
		{
			// filter receives the translated WHERE, and rewritten receives a pseudo filter value
			// if one is found. Before translating, collection projection sets ColumnMap to null to
			// turn key lookups off. Otherwise navigationState counts the key columns, which it
			// does only while KeyCount is zero.
			CamlStringBuilder filter = new CamlStringBuilder();
			CamlStringBuilder rewritten = new CamlStringBuilder();

			// Prepare key lookup detection.
			if(useCollectionProjection == true)
				navigationState.ColumnMap = null;
			else
				navigationState.CountKeyColumns(columnSource.W());

			// Construct the filter string.
			if(statement.GetCriteria() != null)
			{
				// V4 applies the criteria to the expanded navigation as well.
				if(odataVersion >= 4 && StringHelper.IsNullOrEmpty(resourceName) == false)
					BuildCondition(ExpandBuffers.FilterBuffer, null, (EvdeFen.Sql.SqlExpression)statement.GetCriteria(), true, null);

				// This pass, with navigation false, fills the main filter. The OData 4 pass above
				// runs first and writes to ExpandBuffers.FilterBuffer with rewritten null, which
				// works because the pseudo filter branch requires navigation false. Both passes
				// update navigationState and filterComplete.
				BuildCondition(filter, rewritten, (EvdeFen.Sql.SqlExpression)statement.GetCriteria(), false, null);
			}
			
			string val;
			// A pseudo filter string, when present, replaces the translated filter; the rest of the
			// WHERE is then not sent, and is evaluated on the items.
			if(rewritten.X() > 0)
				val = rewritten.ToString();
			else
				val = filter.ToString();
			// A pseudo filter that is the whole WHERE (a single SqlCriteria) keeps filterComplete.
			// When it came from inside a larger condition, the other criteria are not sent, so
			// filterComplete is cleared.
			if(rewritten.X() > 0 && !(statement.GetCriteria() is EvdeFen.Sql.SqlCriteria))
				filterComplete = false;
			// Return the complete filter string.
			return(val);
		}

		// Check whether the whole filter can be sent to the server.
		public bool TryBuildFilter(EvdeFen.Sql.SqlQueryStatement statement)
		{
			// Runs the same translation as BuildFilterClause but keeps only the verdict: true when
			// the top-level result is not Unsupported and filterComplete is still true. The filter
			// text is discarded, but the side effects stay: ExpandBuffers.FilterBuffer,
			// navigationState and filterComplete are updated as in a real build.
			CamlStringBuilder filter = new CamlStringBuilder();
			CamlStringBuilder rewritten = new CamlStringBuilder();
			TranslationResult result;
			bool val;

			// Prepare key lookup detection.
			if(useCollectionProjection == true)
				navigationState.ColumnMap = null;
			else
				navigationState.CountKeyColumns(columnSource.W());

			// With no criteria the result stays Translated, so the answer rests on filterComplete
			// alone.
			result = TranslationResult.Translated;
			// Construct the filter string.
			if(statement.GetCriteria() != null)
			{
				// V4 applies the criteria to the expanded navigation as well.
				if(odataVersion >= 4 && StringHelper.IsNullOrEmpty(resourceName) == false)
					BuildCondition(ExpandBuffers.FilterBuffer, null, (EvdeFen.Sql.SqlExpression)statement.GetCriteria(), true, null);

				result = BuildCondition(filter, rewritten, (EvdeFen.Sql.SqlExpression)statement.GetCriteria(), false, null);
			}

			if(result != TranslationResult.Unsupported && filterComplete == true)
				val = true;
			else
				val = false;
			return(val);
		}

		// Serialize a WHERE or HAVING expression into the filter.
		protected internal virtual TranslationResult BuildCondition(CamlStringBuilder filter, CamlStringBuilder rewritten, EvdeFen.Sql.SqlExpression expression, bool navigation, StringDictionary<string, string> aliases)
		{
			// Recursive translator for one node of a WHERE or HAVING tree. It appends OData text
			// to filter and returns Translated, ClientSide or Unsupported. navigation true means
			// the text is meant for the expanded navigation filter. aliases, when given, let
			// aggregate formulas be referenced by their SELECT alias.
			TranslationResult result = TranslationResult.Translated;
			if(expression is EvdeFen.Sql.SqlCondition)
			{
				EvdeFen.Sql.SqlCondition condition = (EvdeFen.Sql.SqlCondition) expression;
				CamlStringBuilder left = new CamlStringBuilder();
				CamlStringBuilder right = new CamlStringBuilder();
				string joiner;

				// Get criteria from condition's left criteria.
				TranslationResult leftResult = this.BuildCondition( left, rewritten, condition.GetLeft(), navigation, aliases );
				// Each side is built into its own builder first, so a side can be dropped without
				// leaving partial text in filter.
				EvdeFen.Sql.SqlLogicalOperator logicOp = condition.GetLogicOp();
				joiner = "";
				// The joiner stays empty unless left.X() is above 1. Only OR also turns key
				// lookups off.
				if(logicOp == EvdeFen.Sql.SqlLogicalOperator.And && left.X() > 1)
					joiner = " and ";	// Must be sent in lower-case.
				else if(logicOp == EvdeFen.Sql.SqlLogicalOperator.Or && left.X() > 1)
				{
					joiner = " or ";	// Must be sent in lower-case.
					// Key lookups cannot be used with OR.
					navigationState.ColumnMap = null;
				}

				// Get criteria from condition's right criteria.
				TranslationResult rightResult = this.BuildCondition( right, rewritten, condition.GetRight(), navigation, aliases );
				// combined collects the surviving sides with the joiner between them.
				CamlStringBuilder combined = new CamlStringBuilder();

				// When a side can't be resolved, ignore it.
				if(leftResult != TranslationResult.Unsupported && left.X() > 0)
				{
					// Length check.
					if(combined.X() + left.X() >= 1000)
					{
						// The 1000 threshold is applied to combined plus each side, and again
						// below to combined plus filter. A side that would reach it is treated as
						// Unsupported, and filterComplete is cleared.
						leftResult = TranslationResult.Unsupported;
						filterComplete = false;
					}
					else
						combined.vQ(left);
				}
				if(rightResult != TranslationResult.Unsupported && right.X() > 0)
				{
					// Length check.
					if(combined.X() + right.X() >= 1000)
					{
						rightResult = TranslationResult.Unsupported;
						filterComplete = false;
					}
					else {
						// The joiner goes in only when the left side survived, so an AND with a
						// dropped left side still produces a single valid expression.
						if( combined.X() > 0 )
							combined.vQ( joiner );
						combined.vQ(right);
					}
				}

				// An OR with an unresolved side cannot be sent at all.
				if((rightResult == TranslationResult.Unsupported || leftResult == TranslationResult.Unsupported) && logicOp == EvdeFen.Sql.SqlLogicalOperator.Or)
					combined.V( 0 );
				// With AND, an unsupported side may leave a dangling "not (" from an enclosing NOT
				// at the end of filter. Truncating it keeps the remaining text a valid expression.
				if((rightResult == TranslationResult.Unsupported || leftResult == TranslationResult.Unsupported) && logicOp == EvdeFen.Sql.SqlLogicalOperator.And && filter.u("not (") == filter.X() - 5)
					combined.V( filter.X() - 5 );

				// When the criteria isn't too long...
				if(combined.X() > 0 && !(combined.X() + filter.X() >= 1000)) 
					// Add parenthesis around "or" criteria.
					filter.vQ( (logicOp == EvdeFen.Sql.SqlLogicalOperator.Or ? "(" : "") + combined.ToString() + (logicOp == EvdeFen.Sql.SqlLogicalOperator.Or ? ")" : ""));
				else
				{
					// A node that produces no text, or whose text would push filter to 1000 or
					// more, is Unsupported. Under an OR parent this in turn empties the whole OR.
					result = TranslationResult.Unsupported;
					filterComplete = false;
				}
			}
			else if(expression is EvdeFen.Sql.SqlConditionNot)
			{
				// A negated condition cannot be a key lookup. Its condition goes in parentheses, as
				// not binds tighter than the comparisons.
				navigationState.ColumnMap = null;
				// The offset 5 used on failure below matches the length of "not (", the text
				// written here.
				filter.vQ("not (");
				result = this.BuildCondition(filter, rewritten, ((EvdeFen.Sql.SqlConditionNot)expression).GetCondition(), navigation, aliases);
				if(result == TranslationResult.Unsupported)
					filter.a( filter.X() - 5,filter.X());
				else
					filter.vQ(")");
			}
			// Resolve formula expressions as filters.
			else if(expression is EvdeFen.Sql.SqlFormulaColumn)
			{
				// A formula used as a whole criteria, such as a boolean function, is sent only
				// when inlineFormulas is set. operand.C is written as it is.
				if(inlineFormulas == true)
				{
					navigationState.ColumnMap = null;
					OperandInfo operand = this.ResolveFormulaOperand((EvdeFen.Sql.SqlFormulaColumn) expression, aliases);
					if(StringHelper.IsNullOrEmpty(operand.C) == false)
						filter.vQ(operand.C);
				}
				else
					result = TranslationResult.Unsupported;
			}
			else if(expression is EvdeFen.Sql.SqlCriteria)
			{
				// A single comparison. Columns resolve through ResolveColumnOperand, constants
				// through ColumnProvider.tc, formulas through ResolveFormulaOperand, and lists
				// through ColumnProvider.tt. Unknown operand kinds, subqueries and operations make
				// the criteria Unsupported, but processing continues, so key tracking and
				// filterComplete are still updated.
				EvdeFen.Sql.SqlCriteria criteria = (EvdeFen.Sql.SqlCriteria) expression;
				OperandInfo leftOperand = new OperandInfo();
				OperandInfo rightOperand = new OperandInfo();

				try
				{
					// Resolve the left criteria.
					if(criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn)
						leftOperand = ResolveColumnOperand((EvdeFen.Sql.SqlGeneralColumn) criteria.GetLeft());
					else if(criteria.GetLeft() is EvdeFen.Sql.SqlValueExpression)
						leftOperand = (OperandInfo)ColumnProvider.tc((EvdeFen.Sql.SqlValueExpression) criteria.GetLeft(), new OperandInfo());
					else if(criteria.GetLeft() is EvdeFen.Sql.SqlFormulaColumn)
					{
						// On the left, a formula is also accepted when HAVING aliases exist, so an
						// aggregate in HAVING can be replaced by its alias. On the right, a
						// formula needs inlineFormulas.
						if(inlineFormulas == true || (aliases != null && aliases.q() > 0))
						{
							leftOperand = this.ResolveFormulaOperand((EvdeFen.Sql.SqlFormulaColumn)criteria.GetLeft(), aliases);
						}
						else
							result = TranslationResult.Unsupported;
					}
					else
						result = TranslationResult.Unsupported;
						
					// Resolve the right criteria.
					if(criteria.GetRight() is EvdeFen.Sql.SqlGeneralColumn)
						rightOperand = ResolveColumnOperand((EvdeFen.Sql.SqlGeneralColumn) criteria.GetRight());
					else if(criteria.GetRight() is EvdeFen.Sql.SqlValueExpression)
						rightOperand = (OperandInfo)ColumnProvider.tc((EvdeFen.Sql.SqlValueExpression) criteria.GetRight(), new OperandInfo());
					else if(criteria.GetRight() is EvdeFen.Sql.SqlFormulaColumn)
					{
						if(inlineFormulas == true)
						{
							rightOperand = this.ResolveFormulaOperand((EvdeFen.Sql.SqlFormulaColumn)criteria.GetRight(), aliases);
						}
						else
							result = TranslationResult.Unsupported;
					}
					else if(criteria.GetRight() is EvdeFen.Sql.SqlExpressionList)
					{
						rightOperand = (OperandInfo)ColumnProvider.tt((EvdeFen.Sql.SqlExpressionList) criteria.GetRight(), new OperandInfo());
					}
					else if(criteria.GetRight() is EvdeFen.Sql.SqlSubQueryExpression || criteria.GetRight() is EvdeFen.Sql.SqlOperationExpression)
					{
						// We don't support this expression type.
						result = TranslationResult.Unsupported;
					}
				}
				catch(CompileException ex)
				{
					// The catch compares ex.a() with "SQL Exception", the same text that
					// SerializeFunction and NormalizeFunctionName pass to
					// LocalizedMessages.CreateError. A match makes the criteria Unsupported, and
					// any other CompileException is rethrown. Key tracking is turned off either
					// way.
					navigationState.ColumnMap = null;
					// Fall through, we'll resolve client-side.
					if(ex.a().Equals("SQL Exception") == true)
						result = TranslationResult.Unsupported;
					else
						throw;
				}

				// Remember key equality lookups.
				if (navigationState.ColumnMap != null && criteria.GetOperator()== EvdeFen.Sql.ComparisonType.EQUAL && criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn &&
					leftOperand.bbs != null && leftOperand.bbs.GetIsKey() && leftOperand.g != ColumnProvider.ColumnKind.PseudoColumn && criteria.GetRight() is EvdeFen.Sql.SqlValueExpression && 
					navigationState.ColumnMap.ContainsKey(leftOperand.bbs) == false )
				{
					// A key column (GetIsKey, not a pseudo column) compared for equality with a
					// constant is recorded with the constant's operand.C, and ColumnCount rises. A
					// key that is already recorded fails both tests and falls into the else
					// branch, so WHERE Id = 1 AND Id = 2 turns the key lookup off.
					navigationState.ColumnMap.O( leftOperand.bbs, rightOperand.C );
					++navigationState.ColumnCount;
				}
				else if (navigationState.ColumnMap != null && criteria.GetOperator()== EvdeFen.Sql.ComparisonType.EQUAL && criteria.GetRight() is EvdeFen.Sql.SqlGeneralColumn &&
					rightOperand.bbs != null && rightOperand.bbs.GetIsKey() && rightOperand.g != ColumnProvider.ColumnKind.PseudoColumn && criteria.GetLeft() is EvdeFen.Sql.SqlValueExpression && 
					navigationState.ColumnMap.ContainsKey( rightOperand.bbs) == false )
				{
					// The same as above for the constant = column order.
					navigationState.ColumnMap.O( rightOperand.bbs, leftOperand.C );
					++navigationState.ColumnCount;
				}
				else
					navigationState.ColumnMap = null; // not a key lookup.

				// Some columns can't be filtered on the server.
				bool filterable;
				// supportsfilter defaults to true when missing. A collection operand is filterable
				// unless lambdaPrefix is "none".
				if( (leftOperand.bbs == null || StringHelper.ToBool(leftOperand.bbs.GetExtraInfo("other:supportsfilter"), true) ) && (rightOperand.bbs == null || StringHelper.ToBool(rightOperand.bbs.GetExtraInfo("other:supportsfilter"), true) ))
					filterable = (!rightOperand.IsCollection && !leftOperand.IsCollection) || !lambdaPrefix.Equals("none");
				else
					filterable = false;
				if( !filterable ) 
					result = TranslationResult.Unsupported;
				else
				{
					// IN and NOT IN need a non-empty value list in rightOperand.E. A list with any
					// other operator is Unsupported.
					if((criteria.GetOperator() == EvdeFen.Sql.ComparisonType.IN || criteria.GetOperator() == EvdeFen.Sql.ComparisonType.NOT_IN))
					{
						if(rightOperand.E == null || rightOperand.E.G() == 0)
							result = TranslationResult.Unsupported;
					}
					else if(rightOperand.E != null && rightOperand.E.G() > 0 )
						result = TranslationResult.Unsupported;
					else 
					{	
						// A pseudo filter column compared with a string replaces the filter.
						if( navigation == false && criteria.GetOperator() == EvdeFen.Sql.ComparisonType.EQUAL && ((leftOperand.g == ColumnProvider.ColumnKind.PseudoColumn && StringHelper.EqualsIgnoreCase("EvdeFen.Filter", leftOperand.C) && rightOperand.g == ColumnProvider.ColumnKind.String) || (rightOperand.g == ColumnProvider.ColumnKind.PseudoColumn && StringHelper.EqualsIgnoreCase("EvdeFen.Filter", rightOperand.C) && leftOperand.g == ColumnProvider.ColumnKind.String)) ) {
							// Only EQUAL between the EvdeFen.Filter pseudo column and a string
							// constant, outside the navigation pass, is taken here. rewritten.V(0)
							// is called, the string value is written to rewritten, and result
							// stays Translated, so BuildFilterClause uses it in place of the
							// translated WHERE.
							string pseudoName = "";
							string value = "";
							if( leftOperand.g == ColumnProvider.ColumnKind.PseudoColumn ) {
								pseudoName = leftOperand.C;
								value = rightOperand.C;
							}
							else {
								pseudoName = rightOperand.C;
								value = leftOperand.C;
							}
								
							if( TextHelper.EqualsIgnoreCase( pseudoName, "EvdeFen.Filter" ) == true )
							{
								rewritten.V( 0 );
								rewritten.vQ( value );
							}
						}
						else
						{
							// Pseudo columns are resolved client-side.
							if( leftOperand.g == ColumnProvider.ColumnKind.PseudoColumn || rightOperand.g == ColumnProvider.ColumnKind.PseudoColumn ) 
							{
								// Any other comparison involving a pseudo column is left for
								// client-side evaluation and adds no text to filter.
								result = TranslationResult.ClientSide; 
							}
						}
					}
				}

				// The right operand's C is passed in so that GetODataOperator can tell IS NULL
				// from IS TRUE.
				string operatorName = "eq";

				// Turn into appropriate comparison expression
				operatorName = this.GetODataOperator( criteria, rightOperand.C );
				// skipcriteria marks operators and IS values with no OData form. Columns listed in
				// clientSideColumns, matched in lower case, become ClientSide only if
				// IsOperatorSupported agrees. The base implementation returns false, so they
				// become Unsupported unless a subclass overrides it.
				if(operatorName.Equals("skipcriteria"))
					result = TranslationResult.Unsupported;
				else if(clientSideColumns != null && ( (( criteria.GetLeft() is EvdeFen.Sql.SqlGeneralColumn) && clientSideColumns.Contains( ((EvdeFen.Sql.SqlGeneralColumn) criteria.GetLeft()).GetColumnName().ToLower()))
					|| ( (criteria.GetRight() is EvdeFen.Sql.SqlGeneralColumn) && clientSideColumns.Contains( ((EvdeFen.Sql.SqlGeneralColumn) criteria.GetRight()).GetColumnName().ToLower()) ) ) ) 
				{
					// Decide whether the criteria can be evaluated client-side.
					result = (this.IsOperatorSupported( criteria.GetLeft(), criteria.GetOperator(), criteria.GetRight() ) ? TranslationResult.ClientSide : TranslationResult.Unsupported);
				}

				// hasResource, navigationMapped and isRoot drive the navigation handling below.
				// When both sides are columns, isRoot ends up describing the right column, and the
				// any() wrapping at the end uses that last value.
				bool hasResource = !StringHelper.IsNullOrEmpty(resourceName);
				bool navigationMapped = false;
				bool isRoot = false;
				
				// Map the left column to the navigation path.
				if( useCollectionProjection == true )
				{
					// With collection projection, a column that is not on the root entity is
					// reached through the resource. Outside the navigation pass its name is
					// prefixed, so Qty under Items becomes Items/Qty; inside the pass the bare
					// name is kept. When allowNavigationFilter is false, such criteria are
					// Unsupported. A root column with no resource name is ClientSide.
					if( leftOperand.g == ColumnProvider.ColumnKind.Column )
					{
						EvdeFen.Sql.ColumnInfo info = columnSource.h( ((EvdeFen.Sql.SqlGeneralColumn) criteria.GetLeft()).GetColumnName() );
						isRoot = ODataRequestBuilder.IsRootEntity( info );
						if( isRoot == false && hasResource )
						{
							if( allowNavigationFilter )
							{
								navigationMapped = true;
								if(!navigation)
									leftOperand.C = resourceName + "/" + leftOperand.C;
							}
							else
								result = TranslationResult.Unsupported;
						}
						else if(isRoot == true && hasResource == false)
							result = TranslationResult.ClientSide;
					}

					// Map the right column to the navigation path.
					if( rightOperand.g == ColumnProvider.ColumnKind.Column )
					{
						// The right column is mapped the same way, except that a root column
						// without a resource name sets navigation to true, which the following
						// check turns into ClientSide.
						EvdeFen.Sql.ColumnInfo info = columnSource.h( ((EvdeFen.Sql.SqlGeneralColumn) criteria.GetRight()).GetColumnName() );
						isRoot = ODataRequestBuilder.IsRootEntity( info );
						if( isRoot == false && hasResource )
						{
							if( allowNavigationFilter )
							{
								navigationMapped = true;
								if(!navigation)
									rightOperand.C = resourceName + "/" + rightOperand.C;
							}
							else
								result = TranslationResult.Unsupported;
						}
						else if(isRoot == true && hasResource == false)
							navigation = true;
					}
				}

				// Navigation criteria that could not be mapped are resolved client-side.
				if(navigation == true && navigationMapped == false)
					result = TranslationResult.ClientSide;

				// In the OData 4 navigation pass, only criteria whose columns were mapped through
				// the resource reach this point as Translated. Everything else became ClientSide
				// and writes nothing to the expanded filter.
				if(result == TranslationResult.Translated)
				{
					// ResolveDataType prefers the left operand's Value, then the right's, so a
					// constant is formatted with the type of the column it is compared to when
					// that column supplies one.
					string dataType = this.ResolveDataType(leftOperand, rightOperand);

					// Enumeration type of the column, if any.
					string enumType = "";
					// An enumeration column carries its enum type inside Value. The text after the
					// last "|" and before ".Edm." is kept, so "x|My.Enum.Edm.Int32" gives
					// "My.Enum". It is passed to FormatValue only for string constants.
					if( (leftOperand.g == ColumnProvider.ColumnKind.Column && leftOperand.bbs != null) && (StringHelper.ToBool(leftOperand.bbs.GetExtraInfo("other:isenumeration"), false) && leftOperand.Value.IndexOf( ".Edm." ) > -1)) 
					{
						enumType = leftOperand.Value;

						if( enumType.IndexOf('|') > -1 ) 
							enumType = TextHelper.Substring( enumType, enumType.LastIndexOf('|') + 1 );

						enumType = TextHelper.Substring( enumType, 0, enumType.IndexOf( ".Edm." ));
					}
					else if((rightOperand.g == ColumnProvider.ColumnKind.Column && rightOperand.bbs != null) && (StringHelper.ToBool(rightOperand.bbs.GetExtraInfo("other:isenumeration"), false) && rightOperand.Value.IndexOf( ".Edm." ) > -1)) 
					{
						enumType = rightOperand.Value;

						if( enumType.IndexOf('|') > -1 ) 
							enumType = TextHelper.Substring( enumType, enumType.LastIndexOf('|') + 1 );

						enumType = TextHelper.Substring( enumType, 0, enumType.IndexOf( ".Edm." ));
					}

					// When either side is a column whose operand.C is empty, text stays empty and
					// result stays Translated.
					string text = "";

					// Skip columns without a name.
					if( !(leftOperand.g==ColumnProvider.ColumnKind.Column && leftOperand.C.Equals("")) && !(rightOperand.g==ColumnProvider.ColumnKind.Column && rightOperand.C.Equals("")) ) 
					{
						// IN and NOT IN expand into equality tests joined with or. With left
						// column Color and values a and b, the text is (Color eq A or Color eq B),
						// where A and B are the formatted constants. NOT IN writes not(...)
						// instead.
						if( rightOperand.E != null && rightOperand.E.G() > 0 )
						{
							CamlStringBuilder list = new CamlStringBuilder();

							if(leftOperand.g == ColumnProvider.ColumnKind.String || leftOperand.g == ColumnProvider.ColumnKind.Number || leftOperand.g == ColumnProvider.ColumnKind.Date || leftOperand.g == ColumnProvider.ColumnKind.Guid || leftOperand.g == ColumnProvider.ColumnKind.Boolean)
								leftOperand.C = this.FormatValue( leftOperand.C, dataType, (leftOperand.g == ColumnProvider.ColumnKind.String ? enumType : "" ));

							using(ColumnEnumerator<string> values = rightOperand.E.b())
							{
								while (values.MoveNext())
								{
									string value = values.get_Current();
									string formatted;

									// Join the values with "or".
									formatted = this.FormatValue( value, dataType, (rightOperand.g == ColumnProvider.ColumnKind.String ? enumType : "" ));
									list.vQ( (list.X( ) > 0 ? " or " : "") + leftOperand.C + " eq " + formatted);
								}
							}
							if(list.X() > 0 )
							{
								if(criteria.GetOperator() == EvdeFen.Sql.ComparisonType.NOT_IN)
									text = "not(" + list.ToString() + ")";
								else
									text = "(" + list.ToString() + ")";
							}
							else
								text = list.ToString();
						} 
						else 
						{
							// Collection comparisons become a lambda, Tags/any(x: x op value).
							// Collections of complex types, meaning a data type without "Edm." and
							// no enum type, are Unsupported, and throw a CompileException instead
							// when allowComplexCollections is true.
							if( leftOperand.IsCollection == true || rightOperand.IsCollection == true ) 
							{
								if( dataType.IndexOf( "Edm." ) == -1 && StringHelper.IsNullOrEmpty(enumType) ) {
									// Collections of complex types can't be filtered.
									result = TranslationResult.Unsupported;

									if( allowComplexCollections )
										throw new CompileException("500", "Unable to support filtering on collections of complex types.");
								} 
								else
								{
									// The lambda needs the collection on the left, so a
									// constant-first criteria is swapped and its operator
									// mirrored: 5 lt Scores becomes Scores gt 5.
									if(leftOperand.g != ColumnProvider.ColumnKind.Column ) 
									{
										OperandInfo swap = rightOperand;
										rightOperand = leftOperand;
										leftOperand = swap;

										// Reverse the query operator when reversing the criteria.
										if(operatorName.Equals("gt")==true)
											operatorName = "lt";
										else if(operatorName.Equals("ge")==true)
											operatorName = "le";
										else if(operatorName.Equals("lt")==true)
											operatorName = "gt";
										else if(operatorName.Equals("le")==true)
											operatorName = "ge";
									}

									// LIKE on a collection is an equality check.
									if(operatorName.Equals("like")==true)
									{
										// Inside a lambda, LIKE becomes eq with one leading and
										// one trailing % removed. For "%red%", the first test
										// leaves "red%"; then IndexOf('%') is 3, which equals
										// Length - 1, giving "red".
										operatorName = "eq";
										if(rightOperand.g == ColumnProvider.ColumnKind.String)
										{
											string pattern;
											pattern = rightOperand.C;

											// Remove leading wildcard.
											if( pattern.IndexOf('%') == 0 )
												pattern = TextHelper.Substring( pattern, 1);

											// Remove trailing wildcard.
											if( pattern.IndexOf('%') == pattern.Length - 1 )
												pattern = TextHelper.Substring( pattern, 0, pattern.Length - 1);

											rightOperand.C = pattern;
										}
									}

									text = leftOperand.C + "/" + lambdaPrefix + "(x: x " + operatorName + " " + this.FormatValue( rightOperand.C, dataType, (rightOperand.g == ColumnProvider.ColumnKind.String ? enumType : "" )) + ")";
								}
							}
							else if(operatorName.Equals("like")==true) {
								// In a scalar LIKE the left side may itself be a constant, so it
								// is formatted first. The pattern is passed raw because
								// BuildLikeExpression quotes it itself.
								if( useContainsLike ) {

									// Constants need to be serialized with the appropriate string formats.
									if(leftOperand.g == ColumnProvider.ColumnKind.String || leftOperand.g == ColumnProvider.ColumnKind.Number || leftOperand.g == ColumnProvider.ColumnKind.Date || leftOperand.g == ColumnProvider.ColumnKind.Guid || leftOperand.g == ColumnProvider.ColumnKind.Boolean)
										leftOperand.C = this.FormatValue( leftOperand.C, dataType, (leftOperand.g == ColumnProvider.ColumnKind.String ? enumType : "" ));

									text = this.BuildLikeExpression( leftOperand.C, rightOperand.C );
								} else {
									result = TranslationResult.Unsupported;
									filterComplete = false;
								}
							}
							else if(operatorName.Equals("booleanformula")==true) {
								// booleanformula comes from IS TRUE and CONTAINS. An empty right
								// operand means the left is already a boolean expression and is
								// written alone; otherwise the text is left eq right.
								if(rightOperand.C.Equals(""))
									text = leftOperand.C;
								else {
									// Constants need to be serialized with the appropriate string formats.
									if(rightOperand.g == ColumnProvider.ColumnKind.String || rightOperand.g == ColumnProvider.ColumnKind.Number || rightOperand.g == ColumnProvider.ColumnKind.Date || rightOperand.g == ColumnProvider.ColumnKind.Guid || rightOperand.g == ColumnProvider.ColumnKind.Boolean)
										rightOperand.C = this.FormatValue( rightOperand.C, dataType, (rightOperand.g == ColumnProvider.ColumnKind.String ? enumType : "" ));

									text = leftOperand.C + " eq " + rightOperand.C;
								}
							} else {
								// Constants need to be serialized with the appropriate string formats.
								if(leftOperand.g == ColumnProvider.ColumnKind.String || leftOperand.g == ColumnProvider.ColumnKind.Number || leftOperand.g == ColumnProvider.ColumnKind.Date || leftOperand.g == ColumnProvider.ColumnKind.Guid || leftOperand.g == ColumnProvider.ColumnKind.Boolean)
									leftOperand.C = this.FormatValue( leftOperand.C, dataType, (leftOperand.g == ColumnProvider.ColumnKind.String ? enumType : "" ));
																			
								// Constants need to be serialized with the appropriate string formats.
								if(rightOperand.g == ColumnProvider.ColumnKind.String || rightOperand.g == ColumnProvider.ColumnKind.Number || rightOperand.g == ColumnProvider.ColumnKind.Date || rightOperand.g == ColumnProvider.ColumnKind.Guid || rightOperand.g == ColumnProvider.ColumnKind.Boolean)
									rightOperand.C = this.FormatValue( rightOperand.C, dataType, (rightOperand.g == ColumnProvider.ColumnKind.String ? enumType : "" ));

								// The default binary form, such as Price gt 10, written after each
								// side's constant has been formatted by FormatValue.
								text = leftOperand.C + " " + operatorName + " " + rightOperand.C;
							}
						}
					}
					
					// Wrap criteria on the navigation set in an any() lambda.
					if( hasResource == true && navigation == false && navigationSetName.Equals("navigation_set") && isRoot == false) 
						text = resourceName + "/any(" + resourceName + ": " + text + ")";
					
					// Before this point, criteria outside the navigation pass under a resource
					// named navigation_set, on a column not on the root entity, were wrapped: Qty
					// gt 1 under Items becomes Items/any(Items: Qty gt 1).
					filter.vQ(text);
				}
			}
			else
				filterComplete = false;
			
			// Clearing the flag here covers Unsupported results from every branch, including
			// branches that do not clear it themselves.
			if(result == TranslationResult.Unsupported)
				filterComplete = false;

			return( result );
		}

		// Determine if the criteria can be resolved client-side.
		protected internal virtual bool IsOperatorSupported(EvdeFen.Sql.SqlExpression left, EvdeFen.Sql.ComparisonType comparison, EvdeFen.Sql.SqlExpression right)
		{
			// The base rule treats no clientSideColumns criteria as client-side evaluable.
			// Overriding it in a subclass turns those criteria from Unsupported into ClientSide.
			bool supported = false;
			return(supported);
		}

		// Build the string function for a LIKE pattern.
		private string BuildLikeExpression(string column, string pattern)
		{
			// Single quotes are doubled first so the pattern can sit inside an OData string
			// literal. A pattern with % at both ends becomes contains(col,'...') from OData 4 and
			// substringof('...',col) before it. abc% becomes startswith(col, 'abc'), %abc becomes
			// endswith(col, 'abc'), and a pattern without outer % becomes col eq 'abc'.
			string result = "";
			string value = pattern.Replace("'", "''");
			
			// Testing the text after the first character keeps a lone "%" out of this branch; it
			// then matches the EndsWith test and gives startswith with an empty string.
			if(value.StartsWith("%") && TextHelper.Substring(value, 1).EndsWith("%"))
			{
				value = TextHelper.Substring(value, 1, value.Length - 1);
				if(odataVersion > 3)
					result = "contains(" + column + ",'" + value + "')";
				else
					result = "substringof('" + value + "'," + column + ")";
			}
			else if(value.EndsWith("%"))
			{
				value = TextHelper.Substring(value, 0, value.Length - 1);
				result = "startswith(" + column + ", '" + value + "')";
			}
			else if(value.StartsWith("%"))
			{
				value = TextHelper.Substring(value, 1);
				result = "endswith(" + column + ", '" + value + "')";
			} else 
				result = column + " eq '" + value + "'";
			return(result);
		}

		// Find the data type used to serialize the constants of a criteria.
		private string ResolveDataType(OperandInfo left, OperandInfo right)
		{
			string type = left.Value;

			if(StringHelper.IsNullOrEmpty(type))
				type = right.Value;

			if(StringHelper.IsNullOrEmpty(type))
				type = right.Value;

			// When neither operand supplies a type, ODataRequestBuilder.GetDataTypeName provides
			// one, with a different code passed when either side is a number.
			if(StringHelper.IsNullOrEmpty(type))
				if( right.g == ColumnProvider.ColumnKind.Number || left.g == ColumnProvider.ColumnKind.Number )
					type = ODataRequestBuilder.GetDataTypeName(8);
				else
					type = ODataRequestBuilder.GetDataTypeName(16);
			return( type );
		}

		// Map the comparison to its OData operator.
		protected internal virtual string GetODataOperator(EvdeFen.Sql.SqlCriteria criteria, string value)
		{
			// IS and IS NOT depend on the right value. IS NULL (value null) gives eq, IS NOT NULL
			// gives ne, and IS TRUE gives booleanformula. Any other IS or IS NOT value gives
			// skipcriteria, which BuildCondition treats as Unsupported. CONTAINS also gives
			// booleanformula, IN and NOT IN give in, and unlisted comparisons give skipcriteria.
			String result = "";

			if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.EQUAL)
				result = "eq";
			else if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.NOT_EQUAL)
				result = "ne";
			else if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.BIGGER)
				result = "gt";
			else if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.BIGGER_EQUAL)
				result = "ge";
			else if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.SMALLER)
				result = "lt";
			else if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.SMALLER_EQUAL)
				result = "le";
			else if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.IS) {
				if(value == null)
					result = "eq";
				else if(value.Equals("TRUE"))
					result = "booleanformula";
				else
					result = "skipcriteria";
			} else if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.IS_NOT) {
				if(value != null)
					result = "skipcriteria";
				else
					result = "ne";
			}
			else if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.LIKE)
				result = "like";
			else if(criteria.GetOperator()==EvdeFen.Sql.ComparisonType.CONTAINS)
				result = "booleanformula";
			else if(criteria.GetOperator() == EvdeFen.Sql.ComparisonType.IN || criteria.GetOperator() == EvdeFen.Sql.ComparisonType.NOT_IN)
				result = "in";
			else
				result = "skipcriteria";
			return(result);
		}

		// Resolve a column used in the filter.
		private OperandInfo ResolveColumnOperand(EvdeFen.Sql.SqlGeneralColumn column)
		{
			// Builds the operand for a column. The result of ColumnProvider.Z goes into bbs,
			// other:iscollection into IsCollection and other:internaldatatype into Value. The
			// name, preferring other:internalcolumnname, goes into C. An internal name starting
			// with "EvdeFen." or the IsPseudoColumn flag marks the operand as a pseudo column.
			// Other dotted names become paths, so Address.City becomes Address/City.
			OperandInfo val = new OperandInfo();
			val.g = ColumnProvider.ColumnKind.Column;
			EvdeFen.Sql.ColumnInfo info = ColumnProvider.Z(column.GetColumnName(), columnSource);
			val.bbs = info;
			val.IsCollection = StringHelper.ToBool( info.GetExtraInfo("other:iscollection"), val.IsCollection);
			val.Value = info.GetExtraInfo( "other:internaldatatype" );
			string name = info.GetExtraInfo( "other:internalcolumnname" );
			if( StringHelper.IsNullOrEmpty(name) )
				name = info.GetColumnName();
			if(name.StartsWith( "EvdeFen." ))
				val.g = ColumnProvider.ColumnKind.PseudoColumn;
			else if (name.IndexOf('.') > -1)
				name = name.Replace('.', '/');
			val.C = name;

			if( HasPseudoColumnFlag(column.GetColumnName()) == true )
				val.g = ColumnProvider.ColumnKind.PseudoColumn;
			return(val);
		}

		// Resolve a formula used in the filter.
		private OperandInfo ResolveFormulaOperand(EvdeFen.Sql.SqlFormulaColumn formula, StringDictionary<string, string> aliases)
		{
			// Non-aggregate formulas are serialized inline. Aggregates must appear in aliases
			// under their AppendColumnName key and are replaced by the alias, since after $apply
			// aggregation the result is exposed under that alias. A missing alias throws a
			// CompileException asking for the aggregate in SELECT. The type from GetFormulaType
			// goes into Value for literal formatting.
			OperandInfo val = new OperandInfo();
			val.g = ColumnProvider.ColumnKind.Formula;
			// Aggregates are referenced through their alias.
			if(IsSupportedAggregate( formula, aggregateFormulas ) == false)
				val.C = SerializeFormula(formula);
			else
			{
				
				CamlStringBuilder builder = new CamlStringBuilder();
				AppendColumnName( formula, builder );
				if(aliases.ContainsKey(builder.ToString()) == true)
					val.C = aliases.e( builder.ToString() );
				else
					throw new CompileException("500", "Unable to resolve a match for the Having element " + formula.GetAlias() + ". Value must also be specified in SELECT.");
			}

			// Get the formula's data type.
			val.Value = GetFormulaType(formula);

			return(val);
		}

		// Build the group by list.
		private static string BuildGroupByClause(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> expressions, ColumnResolver columns, bool navigation, string resource)
		{
			// Each resolvable expression is URL-encoded, joined with "," and parenthesized as
			// groupby expects. Category and Region give (Category,Region) when encoding leaves
			// them unchanged. An empty list returns null, so BuildQueryString can omit groupby.
			CamlStringBuilder list = new CamlStringBuilder();
			foreach(EvdeFen.Sql.SqlExpression expression in expressions)
			{
				String name = ResolveExpression(expression, columns, navigation, resource );
				if(StringHelper.IsNullOrEmpty(name) == false)
					list.vQ( ( list.X() > 0 ? "," : "" ) + StringHelper.UrlEncode(name) );
			}
			string result = null;
			if(list.X() > 0)
			{
				// Return the created group string
				result = "(" + list.ToString() + ")";
			}
			return( result );
		}

		// Resolve the grouping column to its path.
		public static string ResolveExpression(EvdeFen.Sql.SqlExpression expression, ColumnResolver columns, bool navigation, string resource)
		{
			// Only plain columns accepted by columns.e resolve. Formulas and unknown columns give
			// null, which BuildGroupByClause skips.
			string path = null;
			if(expression is EvdeFen.Sql.SqlGeneralColumn)
				if(columns.e( ((EvdeFen.Sql.SqlGeneralColumn) expression).GetColumnName()) == true )
				{
					path = GetColumnPath((EvdeFen.Sql.SqlGeneralColumn) expression, columns, resource);
					if(path == null)
						path = ((EvdeFen.Sql.SqlGeneralColumn) expression).GetColumnName();
				}
			return(path);
		}

		// Build the HAVING filter.
		private string BuildHavingClause(EvdeFen.Sql.SqlQueryStatement statement)
		{
			// Returns null when grouping is off or there is no HAVING. The statement is cast to
			// SqlSelectStatement to reach the HAVING clause.
			if(! groupingEnabled || ((EvdeFen.Sql.SqlSelectStatement)statement).GetHavingClause() == null)
				return( null );

			// The alias map lets BuildCondition replace aggregates in HAVING with their SELECT
			// aliases. With SUM(Price) AS Total, HAVING SUM(Price) > 100 filters on Total.
			StringDictionary<string,string> aliases = BuildAliasMap(statement.GetColumns(), aggregateFormulas);
			CamlStringBuilder key = new CamlStringBuilder();

			// Map each aggregate to its alias.
			foreach(EvdeFen.Sql.SqlColumn column in statement.GetColumns())
			{
				if( (column is EvdeFen.Sql.SqlFormulaColumn) == false || IsSupportedAggregate( (EvdeFen.Sql.SqlFormulaColumn) column, aggregateFormulas ) == false)
					continue;
				
				AppendColumnName( column, key );
				aliases.O( key.ToString(), column.GetAlias() );
				key.V( 0 );
			}

			CamlStringBuilder having = new CamlStringBuilder();
			// rewritten is a throwaway builder here, so a pseudo filter inside HAVING does not
			// touch the WHERE result. The text is URL-encoded later in BuildQueryString.
			this.BuildCondition( having, new CamlStringBuilder(), (EvdeFen.Sql.SqlExpression) ((EvdeFen.Sql.SqlSelectStatement)statement).GetHavingClause(), false, aliases);
			string result = having.ToString();

			return( result );
		}

		// Map each aggregate in the select list to its alias.
		public static StringDictionary<string, string> BuildAliasMap(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns, string[] formulas)
		{
			// Only formula columns that IsSupportedAggregate accepts are keyed, with the column's
			// alias as the value. A single key builder is reused across columns.
			StringDictionary<string,string> val = new StringDictionary<string, string>();
			CamlStringBuilder key = new CamlStringBuilder();

			foreach(EvdeFen.Sql.SqlColumn column in columns)
			{
				if( (column is EvdeFen.Sql.SqlFormulaColumn) == false || IsSupportedAggregate( (EvdeFen.Sql.SqlFormulaColumn) column, formulas ) == false)
					continue;

				AppendColumnName( column, key );
				val.O( key.ToString(), column.GetAlias() );
				key.V( 0 );
			}
			return( val );
		}

		// Build a key for the column from its name and parameters.
		public static void AppendColumnName(EvdeFen.Sql.SqlColumn column, CamlStringBuilder builder)
		{
			// Keys are built from the pieces handed to builder.vQ: the column name, then for each
			// formula parameter "_" and that parameter's own key or constant text, recursively.
			// SUM(Price) yields the pieces SUM, _, Price, and ROUND(Price, 2) yields ROUND, _,
			// Price, _, 2.
			builder.vQ(column.GetColumnName());

			if( (column is EvdeFen.Sql.SqlFormulaColumn) == true )
				foreach(EvdeFen.Sql.SqlExpression parameter in ((EvdeFen.Sql.SqlFormulaColumn) column).GetParameters())
				{
					builder.vQ("_");

					if( (parameter is EvdeFen.Sql.SqlColumn) == true )
					{
						AppendColumnName( (EvdeFen.Sql.SqlColumn) parameter, builder );
					}
					else if( (parameter is EvdeFen.Sql.SqlValueExpression) == true )
					{
						builder.vQ( ((EvdeFen.Sql.SqlValueExpression) parameter).GetParameterValueAsString() );
					}
				}
		}

		// Serialize a formula column.
		private string SerializeFormula(EvdeFen.Sql.SqlFormulaColumn formula)
		{
			// Each formula starts with a fresh builder. Nested formulas in arguments get their own
			// builder through SerializeArgument, and their text is then added to the parent's.
			String text = SerializeFunction(new CamlStringBuilder(), formula);
			return(text);
		}

		// Serialize a function call.
		private string SerializeFunction(CamlStringBuilder builder, EvdeFen.Sql.SqlFormulaColumn formula)
		{
			// MapFunctionName throws for names outside FunctionNames. Passing more parameters than
			// there are argument types also throws; NOW takes none, so NOW(1) fails. The function
			// name precedes the parenthesis except for expr. expr stores operator, left and right,
			// so its parameters 1, 0 and 2 go to SerializeArithmetic as left, operation and right.
			String name = MapFunctionName(formula.GetColumnName());

			// Get the argument types.
			string[] argumentTypes = GetArgumentTypes(name);
			if(formula.GetParameters().Size() > argumentTypes.Length) 
				throw LocalizedMessages.CreateError("SQL Exception", "The function {0} has too many inputs. Input a maximum of {1} inputs.", new object[] { formula.GetColumnName(), argumentTypes.Length} );

			builder.vQ(!name.Equals("expr") ? name : "" ).vQ("(");

			// CONTAINS and SUBSTRINGOF take their arguments in opposite orders. When the SQL name
			// was mapped to the other function, the two arguments are swapped, so CONTAINS(Name,
			// 'x') on OData 3 becomes substringof with 'x' first and Name second.
			if( formula.GetParameters().Size() == 2 && (name.Equals("contains") && StringHelper.EqualsIgnoreCase( "substringof", formula.GetColumnName()) || name.Equals("substringof") && StringHelper.EqualsIgnoreCase("contains", formula.GetColumnName())))
			{
				this.SerializeArgument( formula.GetParameters().Get(1), argumentTypes[1], builder );
				builder.vQ(", ");
				this.SerializeArgument( formula.GetParameters().Get(0), argumentTypes[0], builder );
			}
			else if( formula.GetParameters().Size() == 3 && name.Equals("expr"))
				this.SerializeArithmetic( builder, formula, formula.GetParameters().Get(1), formula.GetParameters().Get(0), formula.GetParameters().Get(2) );
			else
				for(int index = 0; index < formula.GetParameters().Size(); ++index)
				{
					// Each argument is serialized with the type for its position, which
					// FormatValue uses for constants; the 2 in SUBSTRING(Name, 2, 3) is formatted
					// as edm.int.
					if(index > 0) builder.vQ(", ");
					SerializeArgument(formula.GetParameters().Get(index), argumentTypes[index], builder);
				}
			builder.vQ(")");
						
			string val = builder.ToString();
			return(val);
		}


		// Serialize a function argument.
		private void SerializeArgument(EvdeFen.Sql.SqlExpression expression, string type, CamlStringBuilder builder)
		{
			// Columns become paths through GetColumnPath, nested formulas recurse, and constants
			// are formatted by type. A criteria argument is built by BuildCondition directly into
			// the function text. The "datatype" position, used by cast and isof, gets an EDM type
			// name from EdmTypeMapper instead of a literal.
			if(expression is EvdeFen.Sql.SqlFormulaColumn)
				builder.vQ(SerializeFormula((EvdeFen.Sql.SqlFormulaColumn)expression));
			else if(expression is EvdeFen.Sql.SqlGeneralColumn)
				builder.vQ(GetColumnPath((EvdeFen.Sql.SqlGeneralColumn)expression, columnSource, resourceName));
			else if(expression is EvdeFen.Sql.SqlValueExpression)
			{
				string value = ((EvdeFen.Sql.SqlValueExpression)expression).GetParameterValueAsString();
				// A data type argument is mapped to its EDM name.
				if(type.Equals("datatype")==true)
				{
					value = EdmTypeMapper.MapSqlTypeToEdm(value);
					builder.vQ(value);
				}
				else
					builder.vQ(this.FormatValue(value, type, ""));
			}
			else if(expression is EvdeFen.Sql.SqlCriteria)
			{
				this.BuildCondition(builder, null, expression, false, null);
			}
			return;
		}

		// Get the OData aggregate name of the function.
		private static string GetAggregateName(EvdeFen.Sql.SqlFormulaColumn formula, EvdeFen.Sql.SqlFormulaColumn parent)
		{
			// avg becomes average. A top-level count with no parameter or one plain column becomes
			// $count, and distinct under a count parent becomes countdistinct. Every result is
			// lower-cased, so SUM gives sum.
			string name = formula.GetColumnName();
			if(StringHelper.EqualsIgnoreCase( formula.GetColumnName(), "avg" ) == true)
			{
				name = "average";
			}
			else if(parent == null && StringHelper.EqualsIgnoreCase( formula.GetColumnName(), "count") == true && (formula.GetParameters().Size() == 0 || (formula.GetParameters().Size() == 1 && (formula.GetParameters().Get(0) is EvdeFen.Sql.SqlGeneralColumn ) == true )))
				name = "$count";
			else if(StringHelper.EqualsIgnoreCase( formula.GetColumnName(), "distinct") == true && parent != null && StringHelper.EqualsIgnoreCase( "count", parent.GetColumnName() ) == true)
				name = "countdistinct";
			string result = name.ToLower();
			
			return(result);
		}

		// Map the function to its OData function name.
		private string MapFunctionName(string name)
		{
			// required true makes unknown functions throw an error tagged "SQL Exception". During
			// criteria translation, BuildCondition catches it and marks the criteria Unsupported.
			// After that, contains and substringof are swapped to suit the version, and the SQL
			// names charindex, len, lower and upper map to indexof, length, tolower and toupper.
			name = NormalizeFunctionName(name, true);

			// contains vs. substringof.
			if(odataVersion < 4) {
				if(name.Equals("contains")==true)
					name = "substringof";
			} else {
				if(name.Equals("substringof")==true)
					name = "contains";
			}

			if(name.Equals("charindex"))
				name = "indexof";
			else if(name.Equals("len"))
				name = "length";
			else if(name.Equals("lower"))
				name = "tolower";
			else if(name.Equals("upper"))
				name = "toupper";

			return(name);
		}

		// Check the function against the known OData functions.
		private static string NormalizeFunctionName(string name, bool required)
		{
			// The comparison with the upper-case FunctionNames ignores case, and the returned name
			// is lower case, so Len returns len.
			name = name.ToLower();

			bool flag = false;
			foreach(String entry in FunctionNames)
				if( StringHelper.EqualsIgnoreCase( entry, name) == true )
				{
					flag = true;
					break;
				}

			if( !flag && required == true)
				throw LocalizedMessages.CreateError("SQL Exception", "The function {0} is not a recognized OData function.", new object[] { name});
			
			string result;
			if(flag == false)
				result = "";
			else
				result = name;

			return(result);
		}

		// Get the argument types of the function.
		private string[] GetArgumentTypes(string name)
		{
			// Returns the expected type of each position, and the array length also caps the
			// parameter count in SerializeFunction. A name with no entry gets an empty array, so
			// any parameter is rejected. Date-part functions take edm.datetimeoffset from OData 4
			// on and edm.datetime before it.
			string[] val = new string[0];
			name = name.ToLower();
			
			if(name.Equals("now") || name.Equals("maxdatetime") || name.Equals("mindatetime"))
			{
			}
			else if(name.Equals("length") || name.Equals("tolower") || name.Equals("toupper") || name.Equals("trim") || name.Equals("len"))
			{
				val = new string[1] { "edm.string"};
			}
			else if(name.Equals("substringof") || name.Equals("startswith") || name.Equals("indexof") || name.Equals("endswith") || name.Equals("contains") || name.Equals("concat") || name.Equals("charindex"))
			{
				val = new string[2] { "edm.string", "edm.string"};
			}
			else if(name.Equals("replace"))
			{
				val = new string[3] { "edm.string", "edm.string", "edm.string"};
			}
			else if(name.Equals("substring"))
			{
				val = new string[3] { "edm.string", "edm.int", "edm.int"};
			}
			else if(name.Equals("day") || name.Equals("hour") || name.Equals("minute") || name.Equals("month") || name.Equals("second") || name.Equals("year") || name.Equals("fractionalseconds") || name.Equals("totaloffsetminutes") || name.Equals("date") || name.Equals("time"))
			{
				if(odataVersion >= 4)
					val = new string[1] { "edm.datetimeoffset"};
				else 
					val = new string[1] { "edm.datetime"};
			}
			else if(name.Equals("round") || name.Equals("floor") || name.Equals("ceiling"))
			{
				val = new string[1] { "edm.double"};
			}
			else if(name.Equals("isof") || name.Equals("cast"))
			{
				val = new string[2] { "expression", "datatype"};
			}
			else if(name.Equals("totalseconds"))
			{
				val = new string[1] { "edm.duration"};
			}
			else if(name.Equals("geo.distance") || name.Equals("geo.intersects"))
			{
				val = new string[2] { "edm.geometrypoint", "edm.geometrypoint"};
			}
			else if(name.Equals("geo.length"))
			{
				val = new string[1] { "edm.geometrylinestring"};
			}
			else if(name.Equals("expr"))
			{
				val = new string[3] { "edm.double", "edm.string", "edm.double"};
			}
			
			string[] types = val;
			return(types);
		}

		// Identify the EDM return type of the function.
		private string GetFormulaType(EvdeFen.Sql.SqlFormulaColumn formula)
		{
			// Returns a lower-case EDM type name, defaulting to edm.string for unlisted names.
			// Predicates give edm.boolean, lengths, positions and date parts give edm.int, and
			// totalseconds and fractionalseconds give edm.decimal.
			String name = formula.GetColumnName();
			name = name.ToLower();

			string type = "edm.string";
			if(name.Equals("substringof") || name.Equals("endswith") || name.Equals("startswith") || name.Equals("isof") || name.Equals("contains") || name.Equals("geo.intersects"))
			{
				type = "edm.boolean";
			}
			else if(name.Equals("length") || name.Equals("indexof") || name.Equals("day") || name.Equals("hour") || name.Equals("minute") || name.Equals("month") || name.Equals("second") || name.Equals("year") || name.Equals("totaloffsetminutes") || 
				name.Equals("charindex") || name.Equals("len"))
			{
				type = "edm.int";
			}
			else if(name.Equals("replace") || name.Equals("substring") || name.Equals("tolower") || name.Equals("toupper") || name.Equals("trim") || name.Equals("concat"))
			{
				type = "edm.string";
			}
			else if(name.Equals("totalseconds") || name.Equals("fractionalseconds"))
			{
				type = "edm.decimal";
			}
			else if(name.Equals("geo.distance") || name.Equals("geo.length"))
			{
				type = "edm.double";
			}
			else if(name.Equals("date"))
			{
				type = "edm.date";
			}
			else if(name.Equals("now") || name.Equals("maxdatetime") || name.Equals("mindatetime"))
			{
				type = "edm.datetimeoffset";
			}
			else if(name.Equals("time"))
			{
				type = "edm.timeofday";
			}
			else if(name.Equals("round") || name.Equals("floor") || name.Equals("ceiling"))
			{
				// The type follows the argument, but must be double or decimal.
				if(formula.GetParameters().Size() > 0 && (formula.GetParameters().Get(0) is EvdeFen.Sql.SqlGeneralColumn) == true)
					type = GetColumnType(((EvdeFen.Sql.SqlGeneralColumn)formula.GetParameters().Get(0)).GetColumnName());
				else if(formula.GetParameters().Size() > 0 && (formula.GetParameters().Get(0) is EvdeFen.Sql.SqlFormulaColumn) == true)
					type = GetFormulaType((EvdeFen.Sql.SqlFormulaColumn)formula.GetParameters().Get(0));
				
				// round, floor and ceiling keep a double or decimal argument type and otherwise
				// report edm.double, so an edm.int32 column gives edm.double.
				type = type.ToLower();
				// Must equal decimal or double, default is Double.
				if(StringHelper.EqualsIgnoreCase( type, "edm.double") == false && StringHelper.EqualsIgnoreCase( type, "edm.decimal") == false )
					type = "edm.double";
			}
			else if(name.Equals("expr"))
			{
				// expr gets its type from GetArithmeticType, aggregates from GetAggregateType, and
				// cast from its second argument mapped by EdmTypeMapper.
				type = this.GetArithmeticType(formula);
			}
			else if(name.Equals("avg") || name.Equals("min") || name.Equals("max") || name.Equals("sum") || name.Equals("count"))
			{
				type = GetAggregateType(formula);
			}
			else if(name.Equals("cast") && formula.GetParameters().Size() == 2 && (formula.GetParameters().Get(1) is EvdeFen.Sql.SqlValueExpression) == true)
			{
				// Use the type of the cast.
				type = EdmTypeMapper.MapSqlTypeToEdm( ((EvdeFen.Sql.SqlValueExpression)formula.GetParameters().Get(1)).GetParameterValueAsString() );
				type = type.ToLower();
			}

			return(type);
		}

		// Identify the EDM type of an aggregate.
		private string GetAggregateType(EvdeFen.Sql.SqlFormulaColumn formula)
		{
			// Count is always an integer.
			String type = "edm.int";
			// Starts at edm.int, which count and unlisted aggregates keep. min, max, sum and avg
			// take the first parameter's type. Then sum widens any non-floating type to edm.int64
			// and avg to edm.double: SUM of an edm.int32 column is edm.int64, AVG of it is
			// edm.double, and MAX of it stays edm.int32.
			if(StringHelper.EqualsIgnoreCase( formula.GetColumnName(), "count") == true)
			{
            }
			// Get min, max, avg,... of parameter expression.
			else if(StringHelper.EqualsIgnoreCase( "min", formula.GetColumnName() ) == true || StringHelper.EqualsIgnoreCase( "max", formula.GetColumnName() ) == true || StringHelper.EqualsIgnoreCase( "sum", formula.GetColumnName() ) == true || StringHelper.EqualsIgnoreCase( "avg", formula.GetColumnName() ) == true)
			{
				if(formula.GetParameters().Size() > 0)
				{
					// Get the first parameter.
					EvdeFen.Sql.SqlExpression expression = formula.GetParameters().Get(0);
					if(expression is EvdeFen.Sql.SqlFormulaColumn)
						type = GetFormulaType((EvdeFen.Sql.SqlFormulaColumn)expression);
					else if(expression is EvdeFen.Sql.SqlGeneralColumn)
						type = GetColumnType(((EvdeFen.Sql.SqlGeneralColumn)expression).GetColumnName());
					else if(expression is EvdeFen.Sql.SqlValueExpression)
						type = EdmTypeMapper.MapTypeCodeToEdm(((EvdeFen.Sql.SqlValueExpression)expression).GetParameterDataType());
				}

				// For a "sum" take the type that holds the greatest sum.
				if(StringHelper.EqualsIgnoreCase( "sum", formula.GetColumnName()) == true)
				{
					if(StringHelper.EqualsIgnoreCase( type, "edm.double") == false && StringHelper.EqualsIgnoreCase( type, "edm.decimal") == false)
						type = "edm.int64";
				}
				else if(StringHelper.EqualsIgnoreCase( "avg", formula.GetColumnName()) == true)
				{
					if(StringHelper.EqualsIgnoreCase( type, "edm.double") == false && StringHelper.EqualsIgnoreCase( type, "edm.decimal") == false)
						type = "edm.double";
				}
			}
			return(type);
		}

		// Serialize a value as an OData literal.
		protected internal virtual string FormatValue(string value, string type, string enumType)
		{
			// All literal formatting goes through here, so the date formats, name encoding,
			// version and useFullNames set on the translator apply to every constant it writes.
			String result = ODataFormatter.FormatLiteralCore(type, value, odataVersion, enumType, encodeNames, dateFormat, this.dateTimeFormat, dateTimeOffsetFormat, navigationRoot, false, this.useFullNames );
			return(result);
		}

		// Check if the column is flagged as a pseudo column.
		private bool HasPseudoColumnFlag(string name)
		{
			// Reads the IsPseudoColumn extra info of a column known to columnSource, defaulting to
			// false. ResolveColumnOperand applies it after its name-based test.
			bool result = false;
			if( columnSource.e( name ) )
				result = StringHelper.ToBool(columnSource.h(name).GetExtraInfo("IsPseudoColumn"), result);

			return(result);
		}

		// Check if the column is a pseudo column.
		protected internal virtual bool IsPseudoColumn(string name)
		{
			// A column is pseudo when its resolved internal name starts with "EvdeFen." or its
			// ispseudocolumn extra info is true. An unknown column is judged by its name alone.
			bool result = false;
			string internalName = ResolveColumnName( name, columnSource);
			if(internalName.StartsWith("EvdeFen."))
				result = true;
			else if(columnSource.e( name) && StringHelper.ToBool( columnSource.h(name).GetExtraInfo("ispseudocolumn"), false))
				result = true;

			return(result);
		}

		// Get the column's EDM type. Used with aggregations.
		private string GetColumnType(string name)
		{
			String type = "";
			// Returns other:internaldatatype, or "" when ColumnProvider.Z gives null. The round
			// and aggregate type rules treat "" as a non-floating type.
			EvdeFen.Sql.ColumnInfo info = ColumnProvider.Z(name, columnSource);
			if(info != null) 
				type = GetInternalDataType( info );
			return(type);
		}

		// Get the internal data type of the column.
		private string GetInternalDataType(EvdeFen.Sql.ColumnInfo column)
		{
			String type = "";
			if(column != null )
				type = column.GetExtraInfo( "other:internaldatatype" );

			return(type);
		}

		// Resolve the column to its internal name.
		protected internal static string ResolveColumnName(string name, ColumnResolver columns)
		{
			// Falls back to the SQL name when ColumnProvider.Z gives null.
			String result = name;

			EvdeFen.Sql.ColumnInfo column = ColumnProvider.Z(name, columns);
			if(column != null)
				result = ODataRequestBuilder.GetColumnSourceName(column);
			return(result);
		}

		// Get the OData path of the column.
		private static string GetColumnPath(EvdeFen.Sql.SqlGeneralColumn column, ColumnResolver columns, string resource)
		{
			// Without a resource, or for a root-entity column, the path is the internal name;
			// otherwise it is resource/name. Dots then become slashes, so Address.City under
			// resource Items gives Items/Address/City for a column not on the root entity.
			String path = null;
			if(StringHelper.IsNullOrEmpty(resource) == true)
				path = ResolveColumnName(column.GetColumnName(), columns);
			else 
			{
				EvdeFen.Sql.ColumnInfo info = ColumnProvider.Z(column.GetColumnName(), columns);
				if(ODataRequestBuilder.IsRootEntity(info) == true)
					path = ResolveColumnName( column.GetColumnName(), columns);
				else
					path = resource + "/" + ResolveColumnName( column.GetColumnName(), columns);
			}
			
			// Nested properties are separated with a slash.
			String val = path.Replace('.','/');
			return(val);
		}

		// Append a transformation to the $apply string.
		private static void AppendTransformation(CamlStringBuilder builder, string name, string value)
		{
			// Empty values are skipped. Each part after the first is preceded by "/", the $apply
			// pipeline separator, as in compute(...)/groupby(...).
			if( StringHelper.IsNullOrEmpty( value ) == false)
				builder.vQ( (builder.X() > 0 ? "/" : "") + name + "(" + value + ")");
		}

		// Serialize an arithmetic expression.
		private void SerializeArithmetic(CamlStringBuilder builder, EvdeFen.Sql.SqlFormulaColumn formula, EvdeFen.Sql.SqlExpression left, EvdeFen.Sql.SqlExpression operation, EvdeFen.Sql.SqlExpression right)
		{
			// Before serialization, a constant operand takes the column operand's type through
			// NormalizeOperandTypes, so in Price mul 2 the 2 is formatted to match Price. The
			// operator word from GetArithmeticOperator is written between the two operands with a
			// space on each side.
			string operatorName = this.GetArithmeticOperator(operation);

			// Assign the left and right types.
			ArgumentInfo leftInfo = GetArgumentInfo(left, "edm.double");
			ArgumentInfo rightInfo = GetArgumentInfo(right, "edm.double");

			// Attempt to normalize the types.
			NormalizeOperandTypes( leftInfo, rightInfo );

			this.SerializeArgument( left, leftInfo.TypeName, builder );

			// Add operator
			builder.vQ(" " + operatorName + " ");

			this.SerializeArgument( right, rightInfo.TypeName, builder );
		}

		// Give a constant the type of the column it is combined with.
		private void NormalizeOperandTypes(ArgumentInfo left, ArgumentInfo right)
		{
			// Only mixed column and constant pairs are adjusted; two columns or two constants keep
			// their own types.
			if(left.IsColumnOperand == false && right.IsColumnOperand == true)
				left.TypeName = EdmTypeMapper.UnifyEdmTypes( left.TypeName, right.TypeName );
			else if(left.IsColumnOperand == true && right.IsColumnOperand == false)
				right.TypeName = EdmTypeMapper.UnifyEdmTypes( left.TypeName, right.TypeName );
			return;
		}

		// Check if the type of the formula is established by its column.
		private static bool IsColumnTyped(EvdeFen.Sql.SqlFormulaColumn formula)
		{
			// round, floor, ceiling and expr report false. Every other formula reports true,
			// including functions with fixed types such as length.
			bool val = true;
			if(StringHelper.EqualsIgnoreCase( formula.GetColumnName(), "round" ) == true || StringHelper.EqualsIgnoreCase( formula.GetColumnName(), "floor" ) == true || StringHelper.EqualsIgnoreCase( formula.GetColumnName(), "ceiling" ) == true || StringHelper.EqualsIgnoreCase( formula.GetColumnName(), "expr" ) == true)
				val = false;
			return(val);
		}

		// Get the type of an arithmetic formula.
		private string GetArithmeticType(EvdeFen.Sql.SqlFormulaColumn formula)
		{
			// Parameters are read as operator, left and right. With fewer than three, some parts
			// stay null and ResolveArithmeticType returns its Edm.Double default.
			ArgumentInfo left = null;
			string operatorName = null;
			ArgumentInfo right = null;

			// Resolve the operator.
			if(formula.GetParameters().Size() >= 1)
				operatorName = this.GetArithmeticOperator(formula.GetParameters().Get(0));

			// Resolve the left side of the expression.
			if(formula.GetParameters().Size() >= 2)
				left = GetArgumentInfo(formula.GetParameters().Get(1), "edm.double");

			// Resolve the right side of the expression.
			if(formula.GetParameters().Size() >= 3)
				right = GetArgumentInfo(formula.GetParameters().Get(2), "edm.double");
			
			// Determine the type of the expression, based on column operations and constants.
			string type = this.ResolveArithmeticType( left, operatorName, right );
			return(type);
		}

		// Determine the type of an arithmetic expression.
		private string ResolveArithmeticType(ArgumentInfo left, string operatorName, ArgumentInfo right)
		{
			// add and sub keep a shared type, otherwise preferring the column side: an Edm.Int32
			// column plus an Edm.Double constant gives Edm.Int32. mul and div keep floating types,
			// preferring a column. Two integers multiply to UnifyEdmTypes's result but divide to
			// Edm.Double. mod gives Edm.Int32 for a floating left side and the left type
			// otherwise. A null part or unlisted operator gives Edm.Double.
			string type = "Edm.Double";
			if(left != null && right != null && operatorName != null)
			{
				if(operatorName.Equals("add") || operatorName.Equals("sub"))
				{
					// Favor same size types.
					if(StringHelper.EqualsIgnoreCase( left.TypeName, right.TypeName))
						type = left.TypeName;
					else
					{
						// Favor columns.
						if(left.IsColumnOperand == true)
							type = left.TypeName;
						else 
							type = right.TypeName;
					}
				} else if(operatorName.Equals("mul")) {

					// Account for decimal types.
					if(StringHelper.EqualsIgnoreCase( left.TypeName, "Edm.Double") || StringHelper.EqualsIgnoreCase( left.TypeName, "Edm.Decimal"))
					{
						// Favor same size types.
						if(StringHelper.EqualsIgnoreCase( left.TypeName, right.TypeName))
							type = left.TypeName;
						else
						{
							// A double or decimal left side with a non-floating right side matches
							// neither inner branch and stays at the Edm.Double default.
							if(StringHelper.EqualsIgnoreCase( right.TypeName, "Edm.Double") || StringHelper.EqualsIgnoreCase( right.TypeName, "Edm.Decimal"))
							{
								// Favor columns.
								if(left.IsColumnOperand == true)
									type = left.TypeName;
								else if(right.IsColumnOperand == true)
									type = right.TypeName;
								else 
									type = "Edm.Double";
							}
						}
					} else {
						if(StringHelper.EqualsIgnoreCase( right.TypeName, "Edm.Double") || StringHelper.EqualsIgnoreCase( right.TypeName, "Edm.Decimal"))
							type = right.TypeName;
						else
							type = EdmTypeMapper.UnifyEdmTypes( left.TypeName, right.TypeName );
					}
				} else if(operatorName.Equals("div")) {
					// Account for decimal types.
					if(StringHelper.EqualsIgnoreCase( left.TypeName, "Edm.Double") || StringHelper.EqualsIgnoreCase( left.TypeName, "Edm.Decimal"))
					{
						// Favor same size types.
						if(StringHelper.EqualsIgnoreCase( left.TypeName, right.TypeName))
							type = left.TypeName;
						else
						{
							if(StringHelper.EqualsIgnoreCase( right.TypeName, "Edm.Double") || StringHelper.EqualsIgnoreCase( right.TypeName, "Edm.Decimal"))
							{
								// Favor columns.
								if(left.IsColumnOperand == true)
									type = left.TypeName;
								else if(right.IsColumnOperand == true)
									type = right.TypeName;
								else 
									type = "Edm.Double";
							}
						}
					} else {
						if(StringHelper.EqualsIgnoreCase( right.TypeName, "Edm.Double") || StringHelper.EqualsIgnoreCase( right.TypeName, "Edm.Decimal"))
							type = right.TypeName;
						else
							type = "Edm.Double";
					}
				} else if(operatorName.Equals("mod")) {
					// Must be integer.
					if(StringHelper.EqualsIgnoreCase( left.TypeName, "Edm.Double") || StringHelper.EqualsIgnoreCase( left.TypeName, "Edm.Decimal"))
						type = "Edm.Int32";
					else
						type = left.TypeName;
				}
			}
			return( type );
		}

		// Map the arithmetic operator to its OData name.
		private string GetArithmeticOperator(EvdeFen.Sql.SqlExpression expression)
		{
			// Only constant operands holding *, /, %, + or - map to mul, div, mod, add and sub.
			// Anything else, including a non-constant expression, gives null.
			String result = null;
			if(expression is EvdeFen.Sql.SqlValueExpression)
			{
				String value = ((EvdeFen.Sql.SqlValueExpression)expression).GetParameterValueAsString();
				if(value.Equals("*")==true)
					result = "mul";
				else if(value.Equals("/")==true)
					result = "div";
				else if(value.Equals("%")==true)
					result = "mod";
				else if(value.Equals("+")==true)
					result = "add";
				else if(value.Equals("-")==true)
					result = "sub";
			}
			return(result);
		}

		// Get the type of an arithmetic operand.
		private ArgumentInfo GetArgumentInfo(EvdeFen.Sql.SqlExpression expression, string defaultType)
		{
			// Returns null for expression kinds other than formulas, non-wildcard columns and
			// constants. Constants are typed from their parameter data type code through
			// EdmTypeMapper.
			ArgumentInfo val = null;
			if(expression is EvdeFen.Sql.SqlFormulaColumn)
			{
				val = new ArgumentInfo();
				val.TypeName = GetFormulaType((EvdeFen.Sql.SqlFormulaColumn) expression);
				val.IsColumnOperand = IsColumnTyped( (EvdeFen.Sql.SqlFormulaColumn)expression);
			}
			else if(expression is EvdeFen.Sql.SqlGeneralColumn && (expression is EvdeFen.Sql.SqlWildcardColumn) == false)
			{
				val = new ArgumentInfo();
				val.TypeName = GetColumnType( ((EvdeFen.Sql.SqlGeneralColumn) expression).GetColumnName() );
				val.IsColumnOperand = true;
			}
			else if(expression is EvdeFen.Sql.SqlValueExpression)
			{
				val = new ArgumentInfo();
				val.TypeName = EdmTypeMapper.MapTypeCodeToEdm(((EvdeFen.Sql.SqlValueExpression)expression).GetParameterDataType());
				val.IsColumnOperand = false;
			}
			return(val);
		}

		// OData properties.
		private double odataVersion = 3;
		/// <summary>
		/// lambdaPrefix is the lambda operator written for collection criteria; the value "none"
		/// makes those criteria unfilterable.
		/// </summary>
		private string lambdaPrefix = "any";
		/// <summary>
		/// The default formats are .NET custom format strings passed to the formatters; the quoted
		/// T is a literal separator.
		/// </summary>
		private string dateTimeFormat = "yyyy-MM-dd'T'HH:mm:ss";
		/// <summary>
		/// fff adds milliseconds and zzz the UTC offset.
		/// </summary>
		private string dateTimeOffsetFormat = "yyyy-MM-dd'T'HH:mm:ss.fffzzz";
		private string dateFormat = "yyyy-MM-dd";
		private string timeFormat = "HH:mm:ss";
		/// <summary>
		/// BuildSelectClause compares ExpandOption with "ExpandAll" and "UseStar". The empty
		/// default matches neither, so when every column is listed the navigation select buffer
		/// branch runs.
		/// </summary>
		protected internal string ExpandOption = "";

		// Serialized state from incoming statement.
		private string selectClause = "";
		/// <summary>
		/// filterClause, orderByClause and resourcePath are overwritten on every BuildQuery, while
		/// selectClause is written only while it is empty.
		/// </summary>
		private string filterClause = "";
		private string orderByClause = "";
		private string resourcePath = "";

		// Select and filter of the expanded navigation.
		protected internal ClauseBuffers ExpandBuffers = new ClauseBuffers();
		
		// Aggregation Support
		private string[] aggregateFormulas = ConnectionAuthHelper.DefaultAggregationFormulas;
		/// <summary>
		/// Set by DetectCountMode and read by GetCountOption.
		/// </summary>
		private CountMode2 countMode = CountMode2.None;

		// Entity Type Definition
		protected internal ColumnResolver columnSource = null;
		/// <summary>
		/// When null, BuildCondition skips the clientSideColumns test; names in it are compared in
		/// lower case.
		/// </summary>
		private ValueList<string> clientSideColumns = null;
		/// <summary>
		/// Holds the $apply parts. BuildQuery assigns Having, Filter and GroupBy on every call,
		/// while Aggregate and Compute are overwritten only when new text is produced.
		/// </summary>
		private QueryClauses clauses = new QueryClauses();
		/// <summary>
		/// Tracks key equality criteria for BuildNavigationSelect. ColumnMap is set to null as soon
		/// as the criteria cannot be a pure key lookup.
		/// </summary>
		private NavigationState navigationState = new NavigationState();

		// Serialization state checking.
		private bool filterComplete = true;
		/// <summary>
		/// filterComplete starts true and is cleared by BuildCondition and BuildFilterClause. An
		/// empty resourceName turns navigation handling off.
		/// </summary>
		protected internal string resourceName = "";
		protected internal string navigationSetName = "";
		/// <summary>
		/// navigationRoot starts null and is only forwarded to the formatters.
		/// </summary>
		protected internal string navigationRoot = null;

		// Serialization flags
		protected internal bool groupingEnabled = false;
		protected internal bool includeFormulas = false;
		protected internal bool encodeNames = false;
		protected internal bool useCollectionProjection = false;
		protected internal bool useFullNames = false;
		/// <summary>
		/// When true, criteria on collections of complex types throw a CompileException instead of
		/// being dropped.
		/// </summary>
		protected internal bool allowComplexCollections = false;
		protected internal bool useContainsLike = true;
		protected internal bool inlineFormulas = false;
		/// <summary>
		/// When false, criteria on columns not on the root entity under collection projection are
		/// Unsupported.
		/// </summary>
		protected internal bool allowNavigationFilter = true;
		protected internal bool allowPartialEvaluation = false;
		/// <summary>
		/// translationEnabled defaults to true; when it is false, BuildExpandClause returns an
		/// empty string.
		/// </summary>
		protected internal bool translationEnabled = true;

		// Known OData functions.
		public static string[] FunctionNames = new string[]{"CAST", "CEILING", "CHARINDEX", "CONCAT", "CONTAINS", "COUNT", "DATE", "DAY", "ENDSWITH", "EXPR", "FLOOR", "FRACTIONALSECONDS", "GEO.DISTANCE", "GEO.INTERSECTS", "GEO.LENGTH", "HOUR", "INDEXOF", "ISOF", "LEN", "LENGTH", "LOWER", "MAXDATETIME", "MINDATETIME", "MINUTE", "MONTH", "NOW", "REPLACE", "ROUND", "SECOND", "STARTSWITH", "SUBSTRING", "SUBSTRINGOF", "TIME", "TRIM", "TOLOWER", "TOTALOFFSETMINUTES", "TOTALSECONDS", "TOUPPER", "UPPER", "YEAR"};

 		// Criteria operand.
		internal sealed class OperandInfo : OperandBase {
			public OperandInfo() { }
			/// <summary>
			/// Value holds an EDM type name for the operand, from other:internaldatatype or
			/// GetFormulaType. ResolveDataType and the enum detection read it.
			/// </summary>
			public string Value = "";
			/// <summary>
			/// Set from other:iscollection for columns. It selects the lambda branch and is checked
			/// against lambdaPrefix "none".
			/// </summary>
			public bool IsCollection = false;
		}

		// Select and filter buffers.
		protected internal sealed class ClauseBuffers {
			public ClauseBuffers() { }
			/// <summary>
			/// Both buffers collect text for the expanded navigation. SelectBuffer is filled by
			/// AppendColumnPath under OData 4, and FilterBuffer by the OData 4 navigation pass of
			/// BuildCondition. BuildNavigationClause wraps them.
			/// </summary>
			public CamlStringBuilder SelectBuffer = new CamlStringBuilder();
			public CamlStringBuilder FilterBuffer = new CamlStringBuilder();
		}

		// Arithmetic type check.
		internal sealed class ArgumentInfo
		{
			public ArgumentInfo() { }
			/// <summary>
			/// TypeName is the EDM type of an arithmetic operand. IsColumnOperand marks operands
			/// whose type wins when the two types differ.
			/// </summary>
			public string TypeName = null;
			public bool IsColumnOperand = false;
		}

		// Serialized aggregation state.
		protected internal sealed class QueryClauses
		{
			public QueryClauses() { }
			public bool IsEmpty()
			{
				// Aggregate is not part of this test. ResolveOrderByTerm receives the result as
				// its navigation flag.
				bool val = Compute == null && this.Filter == null && GroupBy == null && Having == null;
				return(val);
			}
			public string Aggregate = null;
			public string Compute = null;
			public string Filter = null;
			public string GroupBy = null;
			public string Having = null;
		}

		// Key lookup state.
		protected internal sealed class NavigationState
		{
			public NavigationState() {}
			/// <summary>
			/// KeyCount is the number of key columns, counted once. ColumnCount counts key
			/// equalities recorded in ColumnMap.
			/// </summary>
			public int KeyCount = 0;
			public int ColumnCount = 0;

			// Key values found in the criteria.
			public StringDictionary<EvdeFen.Sql.ColumnInfo, string> ColumnMap = new StringDictionary<EvdeFen.Sql.ColumnInfo, string>();

			// Count the key columns of the table.
			public void CountKeyColumns(EvdeFen.Sql.ColumnInfo[] columns)
			{
				// Counting happens only while KeyCount is zero, so repeated filter builds do not
				// double it. Key columns whose internal name starts with "EvdeFen." are not
				// counted.
				if(KeyCount == 0)
					foreach(EvdeFen.Sql.ColumnInfo column in columns)
						if(column.GetIsKey() && (StringHelper.IsNullOrEmpty(column.GetExtraInfo("other:internalcolumnname")) || column.GetExtraInfo("other:internalcolumnname").StartsWith( "EvdeFen." ) == false))
							KeyCount++;
			}

			// Build the keyed entity path when every key is given.
			public string BuildNavigationSelect(string baseUrl, string entitySet, string entityUrl, string root, double version, bool encode, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, bool sortKeys)
			{
				// The entity URL defaults to baseUrl + "/" + entitySet, without doubling the slash
				// when baseUrl already ends in one. A key segment is built only when ColumnMap is
				// not null, its q() is above zero and equals KeyCount, and KeyCount equals
				// ColumnCount. In every other case, such as a partial key, the result is an empty
				// string rather than the bare URL.
				String result;
				CamlStringBuilder builder = new CamlStringBuilder();
				if(StringHelper.IsNullOrEmpty(entityUrl))
					entityUrl = baseUrl + (baseUrl.EndsWith("/") ? "" : "/") + entitySet;

				// Only when every key column has a value.
				if(this.ColumnMap != null && this.ColumnMap.q() > 0 && this.ColumnMap.q() == KeyCount && KeyCount == this.ColumnCount)
				{
					string[] pairs = null;
					// With sortKeys, the pairs are collected with URL-encoded names and sorted
					// ordinally, so the key order does not depend on ColumnMap's enumeration
					// order.
					if(sortKeys == true)
						pairs = new string[this.ColumnMap.q()];
					int count = 0;

					// Append the key values.
					builder.vQ( entityUrl ).vQ("(");
					KeyEnumerator keys = this.ColumnMap.b();
					bool first = true;
					while(keys.Dn())
					{
						ColumnInfo key = (ColumnInfo)keys.DS();
						// The type falls back to EdmTypeMapper on the column's data type when
						// other:internaldatatype is empty, and the name falls back to the SQL
						// column name.
						string type = key.GetExtraInfo("other:internaldatatype");
						string name = key.GetExtraInfo("other:internalcolumnname");
						if(StringHelper.IsNullOrEmpty(name))
							name = key.GetColumnName();
						if( StringHelper.IsNullOrEmpty(type))
							type = EdmTypeMapper.MapTypeCodeToEdm(key.GetDataType());

						// A single key is written as its value alone, as in Orders(value). Several
						// keys are written as name=value pairs, as in Orders(LineNo=v2,OrderID=v1)
						// after sorting.
						if( this.ColumnMap.q() > 1)
						{
							if(sortKeys == false)
								// name=value
								builder.vQ( first ? "" : "," ).vQ(name).vQ("=").vQ(ODataFormatter.FormatLiteralOptions(type, this.ColumnMap.e(key), version, "", encode, dateFormat, dateTimeFormat, dateTimeOffsetFormat, root, true));
							else
								// name=value
								pairs[count++] = StringHelper.UrlEncode(name) + "=" + ODataFormatter.FormatLiteralOptions(type, this.ColumnMap.e(key), version, "", encode, dateFormat, dateTimeFormat, dateTimeOffsetFormat, root, true);
						}
						else
							// value
							builder.vQ(ODataFormatter.FormatLiteralOptions(type, this.ColumnMap.e(key), version, "", encode, dateFormat, dateTimeFormat, dateTimeOffsetFormat, root, true));
						// first only controls the comma in the unsorted multi-key form.
						first = false;
					}

					// Join the list of parameters, in sorted form.
					if(sortKeys == true)
					{
						// The ordinal sort compares the encoded name=value text, so LineNo=...
						// sorts before OrderID=....
						Array.Sort( pairs, StringComparer.Ordinal );
						for(int index = 0; index < pairs.Length; index++)
							builder.vQ( index > 0 ? "," : "" ).vQ(pairs[index]);
					}
					builder.vQ(")");
				}
				result = builder.ToString();
				return(result);
			}
		}
	}
}

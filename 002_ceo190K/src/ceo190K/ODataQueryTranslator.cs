/*
 * Translates a parsed SQL statement into OData query options: $select, $filter, $orderby, $expand,
 * an $apply string, a count option and a key path for reading one entity directly. Callers
 * configure the translator through the setters, run Translate, and then read the results through
 * the getters, GetApply and GetKeyPath, which only return what Translate stored. Filter text comes
 * from a recursive walk of the criteria tree in BuildCriteria. That walk also records key
 * equalities in keyLookup and clears filterPushedDown whenever a part cannot be sent. Function,
 * aggregate and arithmetic formulas are rendered from fixed name and type tables, and every
 * literal is formatted through K.
 */
using System;
using EvdeFen.Sql;

namespace ceo190K
{
    internal partial class ODataQueryTranslator
    {
        /// <summary>
        /// Aggregate mode applies only when dfb is set and at least one column is an aggregate
        /// formula. It fills applyParts.Aggregate and Compute and leaves selectClause untouched.
        /// Otherwise a select is built only while selectClause is still empty, so a second
        /// Translate call on the same instance keeps the first select. The filter, having, order,
        /// group-by and expand parts are rebuilt on every call.
        /// </summary>
        public virtual void Translate(SqlQueryStatement statement)
        {
            if (this.dfb && this.HasAggregateColumns(statement.GetColumns()))
            {
                this.BuildAggregates(statement.GetColumns());
            }
            else if (AL.IsNullOrEmpty(this.selectClause))
            {
                // DetectCountMode runs only on the plain select path, before BuildSelect. In
                // aggregate mode the count mode keeps whatever value it already had.
                DetectCountMode(statement);
                string select = this.BuildSelect(statement);
                this.selectClause = select;
            }

            // The steps run in a fixed order. BuildOrderBy reads applyParts.HasNoTransformations.
            // At that moment it sees Compute as select or aggregate building left it and the
            // Having value set just above. Filter and GroupBy still hold what an earlier Translate
            // call stored, or null on the first call, because they are assigned after it.
            this.filterClause = this.BuildFilter(statement);
            this.applyParts.Having = this.BuildHavingFilter(statement);
            this.orderByClause = this.BuildOrderBy(statement);
            this.applyParts.Filter = this.filterClause;
            // BuildGroupBy returns null when no group-by column resolves, and GetApply treats null
            // as absent.
            this.applyParts.GroupBy = BuildGroupBy(statement.GetGroupBy(), this.C, false, this.i);
            // BuildExpand has to come last. It reads dev.m, which PlaceSelectedColumn may fill
            // during BuildSelect, and dev.b, which BuildFilter fills in its expand pass.
            this.expandClause = this.BuildExpand();
        }

        public string GetSelect()
        {
            return this.selectClause;
        }

        public string GetOrderBy()
        {
            return this.orderByClause;
        }

        public string GetFilter()
        {
            return this.filterClause;
        }

        public string GetExpand()
        {
            return this.expandClause;
        }

        /// <summary>
        /// Returns the empty string when dfk is false. Otherwise keyLookup decides from the key
        /// equalities gathered by the latest BuildFilter or CanSendWholeFilter call, so the result
        /// only has meaning after Translate. X, odataVersion, dfd and the three date formats shape
        /// the key literals, and M is passed as the flag that sorts composite key segments.
        /// </summary>
        public virtual string GetKeyPath(string baseUrl, string entitySet, string resourcePath)
        {
            string keyPath = null;
            if (this.dfk)
            {
                keyPath = this.keyLookup.BuildKeyPath(baseUrl, entitySet, resourcePath, this.X, this.odataVersion, this.dfd, this.dateFormat, this.dateTimeFormat, this.dateTimeOffsetFormat, this.M);
            }
            else
            {
                keyPath = "";
            }
            return keyPath;
        }

        /// <summary>
        /// calcSelevAndRows, set when a count formula appears beside other columns, maps to
        /// InlineCount. calcRows, a count formula on its own, maps to CountOnly, and calcNone maps
        /// to None. DetectCountMode never sets calcNone back, so a mode reached once stays for
        /// later Translate calls on the same instance.
        /// </summary>
        public virtual string GetCountOption()
        {
            string countOption = null;
            if (this.countMode == ODataQueryTranslator.CountMode.calcSelevAndRows)
            {
                countOption = "InlineCount";
            }
            else if (this.countMode == ODataQueryTranslator.CountMode.calcRows)
            {
                countOption = "CountOnly";
            }
            else
            {
                countOption = "None";
            }
            return countOption;
        }

        public void SetODataVersion(string value)
        {
            // odataVersion starts at 3 and is the fallback value handed to AL.ParseDouble. Several
            // branches compare it with 4, and BuildLikeFilter compares it with 3. Lower versions
            // get substringof and navigation columns written as path segments inside the main
            // $select. From 4 up the translator uses contains, puts the navigation select and
            // filter inside $expand, and types date-part arguments as edm.datetimeoffset.
            this.odataVersion = AL.ParseDouble(value, this.odataVersion);
        }

        public void SetColumns(TableColumns value)
        {
            this.C = value;
        }

        public void SetApplyAggregate(bool value)
        {
            this.dfb = value;
        }

        public void SetApplySearch(bool value)
        {
            this.dfc = value;
        }

        public void SetDateTimeFormat(string value)
        {
            this.dateTimeFormat = value;
        }

        public void SetDateTimeOffsetFormat(string value)
        {
            this.dateTimeOffsetFormat = value;
        }

        public void SetDateFormat(string value)
        {
            this.dateFormat = value;
        }

        /// <summary>
        /// A value for which AL.IsNullOrEmpty holds keeps the current operator, "any" by default.
        /// The operator is written into collection filters such as Tags/any(x: x eq v). The value
        /// "none" makes every criterion on a collection operand unsendable.
        /// </summary>
        public void SetLambdaOperator(string value)
        {
            if (!AL.IsNullOrEmpty(value))
            {
                this.lambdaOperator = value;
            }
        }

        public void SetConvertToGmt(bool value)
        {
            this.dfd = value;
        }

        public void SetServerTimeZone(string value)
        {
            this.X = value;
        }

        public void SetIsNavigation(bool value)
        {
            this.dfe = value;
        }

        public void SetUseGmt(bool value)
        {
            this.dff = value;
        }

        public void SetTableKind(string value)
        {
            this.a = value;
        }

        public void SetNavigationPath(string value)
        {
            this.i = value;
        }

        public void SetSendWholeNavigationCriteria(bool value)
        {
            this.M = value;
        }

        /// <summary>
        /// Names are stored lower-cased because the lookup in BuildCriteria lower-cases the column name before
        /// comparing.
        /// </summary>
        public void SetCustomFilterColumns(string[] columns)
        {
            // Any earlier list is replaced. The array and each of its entries must be non-null,
            // because the loop calls ToLower on every entry. Criteria on listed columns are never
            // written as filter text: the tO hook decides in BuildCriteria whether they count as
            // handled or as unsendable.
            this.customFilterColumns = new SimpleList<string>();
            foreach (string column in columns)
            {
                this.customFilterColumns.Add(column.ToLower());
            }
        }

        /// <summary>
        /// Sets dfh, which starts true. When it is false, a LIKE criterion on a non-collection
        /// operand is not turned into startswith, endswith, contains or substringof. It is marked
        /// unsendable instead, which also clears filterPushedDown.
        /// </summary>
        public void PX(bool value)
        {
            this.dfh = value;
        }

        public void SetSupportsFormulas(bool value)
        {
            this.dfi = value;
        }

        /// <summary>
        /// filterPushedDown starts true and is only ever set to false, inside BuildCriteria. After
        /// one unsendable criterion it therefore reports false for the rest of this instance's
        /// life, including later Translate calls.
        /// </summary>
        public bool IsFilterPushedDown()
        {
            return this.filterPushedDown;
        }

        public void SetSupportsGetOnKeyFilter(bool value)
        {
            this.dfk = value;
        }

        /// <summary>
        /// Returns null unless at least one of Compute, Aggregate, GroupBy or Having is set. A
        /// WHERE filter alone never produces $apply and is left to GetFilter. When $apply is
        /// produced, the transformations are chained with "/" in this order: compute, filter from
        /// WHERE, groupby with the aggregate nested when both exist, a standalone aggregate, then
        /// filter from HAVING. Example: GroupBy "(Country)", Aggregate "Price with sum as Total"
        /// and Having "Total gt 100" give groupby((Country),aggregate(...))/filter(...). The
        /// aggregate and having texts are passed through AL.EscapeUrl.
        /// </summary>
        public string GetApply()
        {
            string apply = null;
            if (AL.IsNullOrEmpty(this.applyParts.Compute) && AL.IsNullOrEmpty(this.applyParts.Aggregate) && AL.IsNullOrEmpty(this.applyParts.GroupBy) && AL.IsNullOrEmpty(this.applyParts.Having))
            {
                apply = null;
            }
            else
            {
                TextBuilder builder = new TextBuilder();
                AppendTransformation(builder, "compute", this.applyParts.Compute);
                if (!AL.IsNullOrEmpty(this.applyParts.Filter))
                {
                    AppendTransformation(builder, "filter", AL.EscapeUrl(this.applyParts.Filter));
                }

                // GroupBy arrives already escaped from BuildGroupBy, so only the aggregate text is
                // escaped here. With no group-by, AppendTransformation skips the null GroupBy and
                // the aggregate stands alone.
                if (this.applyParts.GroupBy != null && this.applyParts.Aggregate != null)
                {
                    AppendTransformation(builder, "groupby", this.applyParts.GroupBy + ",aggregate(" + AL.EscapeUrl(this.applyParts.Aggregate) + ")");
                }
                else
                {
                    AppendTransformation(builder, "groupby", this.applyParts.GroupBy);
                    if (this.applyParts.Aggregate != null)
                    {
                        AppendTransformation(builder, "aggregate", AL.EscapeUrl(this.applyParts.Aggregate));
                    }
                }

                if (!AL.IsNullOrEmpty(this.applyParts.Having))
                {
                    AppendTransformation(builder, "filter", AL.EscapeUrl(this.applyParts.Having));
                }

                apply = builder.ToString();
            }

            return apply;
        }

        /// <summary>
        /// A column counts as a count only when it is a formula whose name AL.EqualsIgnoreCase
        /// matches to "count". Wildcards, plain columns and other formulas count as other columns.
        /// Example: SELECT COUNT(*) gives calcRows, SELECT Name, COUNT(*) gives calcSelevAndRows,
        /// and SELECT Name leaves countMode unchanged.
        /// </summary>
        private void DetectCountMode(SqlQueryStatement statement)
        {
            bool hasCount = false;
            bool hasOther = false;
            foreach (SqlColumn column in statement.GetColumns())
            {
                if (column is SqlFormulaColumn && AL.EqualsIgnoreCase(column.GetColumnName(), "count"))
                {
                    hasCount = true;
                }
                else
                {
                    hasOther = true;
                }
            }

            if (hasOther && hasCount)
            {
                this.countMode = CountMode.calcSelevAndRows;
            }
            else if (hasCount)
            {
                this.countMode = ODataQueryTranslator.CountMode.calcRows;
            }
        }

        /// <summary>
        /// Stops at the first formula that IsAggregateFormula accepts against aggregateFunctions.
        /// An empty column list returns false.
        /// </summary>
        private bool HasAggregateColumns(SqlCollection<SqlColumn> columns)
        {
            bool found = false;
            foreach (SqlColumn column in columns)
            {
                if (column is SqlFormulaColumn && IsAggregateFormula((SqlFormulaColumn)column, this.aggregateFunctions))
                {
                    found = true;
                    break;
                }
            }

            return found;
        }

        /// <summary>
        /// unselected starts with the internal name of every non-keyword column of C.
        /// AddSelectColumn removes each name it selects, so an empty unselected list after the loop
        /// means the query named every column. A wildcard empties the select text and ends the
        /// loop, so columns listed after it are ignored. Formula columns also add "function as
        /// alias" entries to the compute text when dfc is set and CanComputeFormula accepts them.
        /// </summary>
        protected internal virtual string BuildSelect(SqlQueryStatement statement)
        {
            SimpleList<string> selected = new SimpleList<string>();
            SimpleList<string> unselected = new SimpleList<string>();
            TextBuilder select = new TextBuilder();
            TextBuilder compute = new TextBuilder();
            for (int index = 0; index < this.C.B(); index++)
            {
                ColumnInfo column = this.C.N(index);
                string columnName = ODataRequestBuilder.m(column);
                if (!jQ(column.GetColumnName()) && !unselected.Contains(columnName))
                {
                    unselected.Add(columnName);
                }
            }

            bool hasWildcard = false;
            foreach (SqlColumn column in statement.GetColumns())
            {
                if (column is SqlWildcardColumn)
                {
                    // Columns already placed before the * are dropped, because the wildcard asks
                    // for all of them.
                    select.SetLength(0);
                    hasWildcard = true;
                    break;
                }
                else if (column is SqlGeneralColumn)
                {
                    this.AddSelectColumn(statement, (SqlGeneralColumn)column, selected, unselected, select);
                }
                else if (column is SqlFormulaColumn)
                {
                    this.AddFormulaColumns(statement, (SqlFormulaColumn)column, selected, unselected, select);
                    if (this.dfc && CanComputeFormula((SqlFormulaColumn)column, this.aggregateFunctions))
                    {
                        // Example: UPPER(Name) AS U becomes "toupper(Name) as U", since
                        // MapFunctionName renames upper to toupper. Entries are joined with ", ".
                        compute.Append(compute.Length() > 0 ? ", " : "").Append(this.FormatFunction((SqlFormulaColumn)column)).Append(" as ").Append(column.GetAlias());
                    }
                }
            }

            if (compute.Length() > 0)
            {
                this.applyParts.Compute = compute.ToString();
            }

            // d chooses the result when every column was named. With "UseStar" the select is "*".
            // With any other value except "ExpandAll" the select is empty and dev.m is cleared
            // too, so neither $select nor a nested $expand select is sent. With a wildcard and a
            // mode other than ExpandAll, unselected stays non-empty unless C has no non-keyword
            // columns, so the empty select left by the wildcard is returned.
            if (!this.d.Equals("ExpandAll") && unselected.Size() == 0)
            {
                select.SetLength(0);
                if (this.d.Equals("UseStar"))
                {
                    select.Append("*");
                }
                else
                {
                    this.dev.m.SetLength(0);
                }
            }
            else if (hasWildcard && this.d.Equals("ExpandAll"))
            {
                // In ExpandAll mode a wildcard is expanded into an explicit list. Every
                // non-keyword column is placed once, keyed by its internal name, with dotted names
                // cut to their first segment.
                unselected.Clear();
                for (int index = 0; index < this.C.B(); index++)
                {
                    ColumnInfo column = this.C.N(index);
                    string columnName = GetInternalName(column.GetColumnName(), this.C);
                    if (!jQ(column.GetColumnName()) && !unselected.Contains(columnName))
                    {
                        unselected.Add(columnName);
                        columnName = columnName.IndexOf('.') > 0 ? StringHelpers.Substring(columnName, 0, columnName.IndexOf('.')) : columnName;
                        this.PlaceSelectedColumn(column, columnName, select, selected);
                    }
                }
            }

            return select.ToString();
        }

        /// <summary>
        /// Skips the column when C does not list it and when its extra info flags it as a
        /// pseudo-column or a navigation column. It is also skipped when it resolves to a table
        /// other than the statement's own table. A selected column leaves unselected under its full
        /// internal name but is placed under its first dotted segment.
        /// </summary>
        protected internal virtual void AddSelectColumn(SqlQueryStatement statement, SqlGeneralColumn column, SimpleList<string> selected, SimpleList<string> unselected, TextBuilder select)
        {
            SqlTable table = statement.GetResolvedTable(column.GetTableName());
            if (!((IColumnListing<ColumnInfo>)this.C).H(column.GetColumnName()))
            {
                return;
            }

            ColumnInfo info = this.C.r(column.GetColumnName());
            bool isPseudo = AL.ParseBool(info.GetExtraInfo("IsPseudoColumn"), false);
            bool isNavigation = AL.ParseBool(info.GetExtraInfo("other:isnavigation"), false);
            if (!isPseudo && !isNavigation && (table == null || table.GetName().Equals(statement.GetTableName())))
            {
                string columnName = GetInternalName(column.GetColumnName(), this.C);
                if (!jQ(column.GetColumnName()))
                {
                    if (unselected.Contains(columnName))
                    {
                        unselected.Remove(columnName);
                    }

                    // Example: the internal name "Address.City" is placed as "Address", so the
                    // whole complex property is selected. A name without a dot, or one that starts
                    // with a dot, is placed unchanged, because the cut needs a dot after the first
                    // character.
                    columnName = columnName.IndexOf('.') > 0 ? StringHelpers.Substring(columnName, 0, columnName.IndexOf('.')) : columnName;
                    this.PlaceSelectedColumn(info, columnName, select, selected);
                }
            }
        }

        /// <summary>
        /// Each column is rendered into its own builder, reset at the top of the loop, and
        /// non-empty results are joined with ",". Plain columns are left to the group-by. Aggregate
        /// formulas go to the aggregate list, and other formulas go to compute only when dfc is set
        /// and CanComputeFormula accepts them; anything else is dropped. Example, with sum and
        /// average among aggregateFunctions: SUM(Price) AS Total, AVG(Qty) AS A gives "Price with
        /// sum as Total,Qty with average as A".
        /// </summary>
        private void BuildAggregates(SqlCollection<SqlColumn> columns)
        {
            TextBuilder aggregate = new TextBuilder();
            TextBuilder aggregates = new TextBuilder();
            TextBuilder compute = new TextBuilder();
            foreach (SqlColumn column in columns)
            {
                aggregate.SetLength(0);
                if (column is SqlGeneralColumn)
                {
                    continue;
                }
                else if (column is SqlFormulaColumn && IsAggregateFormula((SqlFormulaColumn)column, this.aggregateFunctions))
                {
                    this.AppendAggregate((SqlFormulaColumn)column, null, aggregate);
                }
                else if (column is SqlFormulaColumn && this.dfc && CanComputeFormula((SqlFormulaColumn)column, this.aggregateFunctions))
                {
                    compute.Append(compute.Length() > 0 ? ", " : "").Append(this.FormatFunction((SqlFormulaColumn)column)).Append(" as ").Append(column.GetAlias());
                }

                if (aggregate.Length() > 0)
                {
                    aggregates.Append(aggregates.Length() > 0 ? "," : "").Append(aggregate);
                }
            }

            if (aggregates.Length() > 0)
            {
                this.applyParts.Aggregate = aggregates.ToString();
            }

            if (compute.Length() > 0)
            {
                this.applyParts.Compute = compute.ToString();
            }
        }

        /// <summary>
        /// Writes the aggregate expression from right to left. The " with name as alias" tail is
        /// written first, and the operand is inserted at position 0 afterwards. Plain column
        /// parameters are inserted by InsertAggregateColumn. Formula parameters recurse with this
        /// column as parent, and a nested formula whose name is not in the list is inserted as its
        /// FormatFunction text. Example, when round is not in aggregateFunctions: SUM(ROUND(Price))
        /// AS T gives "round(Price) with sum as T".
        /// </summary>
        private void AppendAggregate(SqlFormulaColumn column, SqlFormulaColumn parent, TextBuilder aggregate)
        {
            string aggregateName = GetAggregateName(column, parent);
            if (IsInList(aggregateName, this.aggregateFunctions))
            {
                if (aggregateName.Equals("$count"))
                {
                    // $count takes no operand, so its parameters are not visited. COUNT() or
                    // COUNT(Name) AS N gives "$count as N".
                    aggregate.Append("$count as " + column.GetAlias());
                }
                else
                {
                    aggregate.Append(" with " + aggregateName + " as " + column.GetAlias());
                    if (!aggregateName.Equals("$count"))
                    {
                        foreach (SqlExpression parameter in column.GetParameters())
                        {
                            if (parameter is SqlFormulaColumn)
                            {
                                this.AppendAggregate((SqlFormulaColumn)parameter, column, aggregate);
                            }
                            else if (parameter is SqlWildcardColumn)
                            {
                                continue;
                            }
                            else if (parameter is SqlGeneralColumn)
                            {
                                this.InsertAggregateColumn((SqlGeneralColumn)parameter, aggregate);
                            }
                        }
                    }
                }
            }
            else
            {
                aggregate.Insert(0, FormatFunction(column));
            }
        }

        /// <summary>
        /// The path is inserted only when the builder already holds text, which AppendAggregate
        /// ensures by writing the " with ... as ..." tail first. GetColumnPath adds the navigation
        /// prefix i where it applies and turns dots into slashes.
        /// </summary>
        private void InsertAggregateColumn(SqlGeneralColumn column, TextBuilder aggregate)
        {
            string path = GetColumnPath(column, this.C, this.i);
            if (aggregate.Length() > 0)
            {
                aggregate.Insert(0, path);
            }
        }

        /// <summary>
        /// Walks the formula's parameters depth first, so every plain column named anywhere inside
        /// the formula is selected through AddSelectColumn. For example, UPPER(Name) selects Name.
        /// Wildcard parameters and literal values add nothing.
        /// </summary>
        protected internal virtual void AddFormulaColumns(SqlQueryStatement statement, SqlFormulaColumn formula, SimpleList<string> selected, SimpleList<string> unselected, TextBuilder select)
        {
            foreach (SqlExpression parameter in formula.GetParameters())
            {
                if (parameter is SqlFormulaColumn)
                {
                    this.AddFormulaColumns(statement, (SqlFormulaColumn)parameter, selected, unselected, select);
                }
                else if (parameter is SqlWildcardColumn)
                {
                    continue;
                }
                else if (parameter is SqlGeneralColumn)
                {
                    this.AddSelectColumn(statement, (SqlGeneralColumn)parameter, selected, unselected, select);
                }
            }
        }

        /// <summary>
        /// A formula qualifies when the result of GetAggregateName is in functions. COUNT(DISTINCT
        /// x) keeps the name "count" because its parameter is a formula. If "count" is not listed,
        /// it still qualifies when "countdistinct" is.
        /// </summary>
        public static bool IsAggregateFormula(SqlFormulaColumn formula, string[] functions)
        {
            bool isAggregate = IsInList(GetAggregateName(formula, null), functions);
            if (!isAggregate && AL.EqualsIgnoreCase("count", formula.GetColumnName()) && formula.GetParameters().Size() == 1 && (formula.GetParameters().Get(0) is SqlFormulaColumn) && AL.EqualsIgnoreCase("distinct", ((SqlFormulaColumn)formula.GetParameters().Get(0)).GetColumnName()))
            {
                foreach (string function in functions)
                {
                    if (AL.EqualsIgnoreCase(function, "countdistinct"))
                    {
                        isAggregate = true;
                        break;
                    }
                }
            }

            return isAggregate;
        }

        /// <summary>
        /// Linear scan using AL.EqualsIgnoreCase. An empty list yields false.
        /// </summary>
        private static bool IsInList(string name, string[] list)
        {
            bool found = false;
            foreach (string item in list)
            {
                if (AL.EqualsIgnoreCase(name, item))
                {
                    found = true;
                    break;
                }
            }

            return found;
        }

        /// <summary>
        /// A function that NormalizeFunctionName finds in O is computable, and the catch turns any
        /// failure there into "not computable". Otherwise an aggregate name in functions is
        /// computable only when its first parameter is itself a computable formula. So SUM(Price)
        /// is not computable, while SUM(ROUND(Price)) is. COUNT is in O, so count formulas pass the
        /// first test.
        /// </summary>
        public static bool CanComputeFormula(SqlFormulaColumn formula, string[] functions)
        {
            bool supported = false;
            string functionName = null;
            try
            {
                functionName = NormalizeFunctionName(formula.GetColumnName(), false);
            }
            catch (Exception)
            {
            }

            if (!AL.IsNullOrEmpty(functionName))
            {
                supported = true;
            }
            else if (IsInList(GetAggregateName(formula, null), functions))
            {
                if (formula.GetParameters().Size() > 0 && (formula.GetParameters().Get(0) is SqlFormulaColumn))
                {
                    supported = CanComputeFormula((SqlFormulaColumn)formula.GetParameters().Get(0), functions);
                }
                else
                {
                    supported = false;
                }
            }

            return supported;
        }

        /// <summary>
        /// Decides where a selected column goes. With dfe set and a navigation path i, columns that
        /// ODataRequestBuilder.x accepts go into the main select as they are. Other columns go in
        /// as "i/name" below version 4, and into dev.m, the select nested in $expand, from version
        /// 4. With dfe set and no path, columns that x accepts are left out. With dfe clear, only
        /// navigation-flagged columns are left out. Example: i = "Orders", version 3, and a column
        /// Total that x rejects give "Orders/Total".
        /// </summary>
        protected internal virtual void PlaceSelectedColumn(ColumnInfo column, string columnName, TextBuilder select, SimpleList<string> selected)
        {
            if (this.dfe)
            {
                if (!AL.IsNullOrEmpty(this.i))
                {
                    if (ODataRequestBuilder.x(column))
                    {
                        ODataRequestBuilder.V(columnName, select, selected);
                    }
                    else if (this.odataVersion < 4)
                    {
                        ODataRequestBuilder.V(this.i + "/" + columnName, select, selected);
                    }
                    else
                    {
                        ODataRequestBuilder.V(columnName, this.dev.m, selected);
                    }
                }
                else
                {
                    if (ODataRequestBuilder.x(column))
                    {
                        return;
                    }

                    ODataRequestBuilder.V(columnName, select, selected);
                }
            }
            else if (!AL.ParseBool(column.GetExtraInfo("other:isnavigation"), false))
            {
                ODataRequestBuilder.V(columnName, select, selected);
            }
        }

        /// <summary>
        /// The alias map is built only when dfb is set, so aggregate sort keys resolve only in
        /// aggregate mode. Items with no path are skipped, and " desc" is added for descending
        /// order. Example: ORDER BY Name DESC, Price yields the entries "Name desc" and "Price",
        /// which are handed to ODataRequestBuilder.V.
        /// </summary>
        private string BuildOrderBy(SqlQueryStatement statement)
        {
            TextBuilder orderBy = new TextBuilder();
            TypedHashtable<string, string> aliases = null;
            if (this.dfb)
            {
                aliases = GetAggregateAliases(statement.GetColumns(), this.aggregateFunctions);
            }

            foreach (SqlOrderSpec spec in statement.GetOrderBy())
            {
                string path = BuildOrderByItem(spec, this.C, this.i, this.a, this.applyParts.HasNoTransformations(), this.aggregateFunctions, aliases);
                if (!AL.IsNullOrEmpty(path))
                {
                    ODataRequestBuilder.V(path + (spec.GetOrder() == SortOrder.Desc ? " desc" : ""), orderBy, (SimpleList<string>)null);
                }
            }

            return orderBy.ToString();
        }

        /// <summary>
        /// Collection columns, navigation columns, columns flagged as not sortable and "EvdeFen/"
        /// paths cannot be sorted by the service. A plain query in navigation_set mode sends no
        /// column sort. The aliases map is only built when dfb is set, and aggregate sort keys
        /// depend on it.
        /// </summary>
        public static string BuildOrderByItem(SqlOrderSpec spec, TableColumns columns, string navigationPath, string navigationMode, bool plainQuery, string[] functions, TypedHashtable<string, string> aliases)
        {
            string orderBy = null;
            if (spec.GetExpr() is SqlGeneralColumn)
            {
                SqlGeneralColumn column = (SqlGeneralColumn)spec.GetExpr();
                string columnName = column.GetColumnName();
                ColumnInfo info = QueryHelpers.ColumnByName(columnName, columns);
                if (!AL.ParseBool(info.GetExtraInfo("other:iscollection"), false) && !AL.ParseBool(info.GetExtraInfo("other:isnavigation"), false) && AL.ParseBool(info.GetExtraInfo("other:supportsorderby"), true))
                {
                    string path = GetColumnPath(column, columns, navigationPath);
                    if ((!plainQuery || !AL.EqualsIgnoreCase("navigation_set", navigationMode)) && !path.StartsWith("EvdeFen/"))
                    {
                        orderBy = path;
                    }
                }
            }
            else if ((spec.GetExpr() is SqlFormulaColumn) && IsAggregateFormula((SqlFormulaColumn)spec.GetExpr(), functions))
            {
                // The key is built the same way GetAggregateAliases builds its keys. Example: with
                // SELECT SUM(Price) AS Total, ORDER BY SUM(Price) builds the key "SUM_Price" when
                // the parser names the formula SUM, and the query is sorted by Total. An aggregate
                // that is absent from SELECT finds no alias and is not sorted on.
                TextBuilder key = new TextBuilder();
                BuildColumnKey((SqlFormulaColumn)spec.GetExpr(), key);
                if (aliases != null && aliases.ContainsKey(key.ToString()))
                {
                    orderBy = aliases.Get(key.ToString());
                }
            }

            return orderBy;
        }

        /// <summary>
        /// Returns the empty string when there is no navigation path i. Otherwise the path gets a
        /// parenthesised option list only when there is something to nest. Example: i = "Orders",
        /// dev.m holding "Id,Total" and dev.b holding "Total gt 5" give
        /// "Orders($select=Id,Total;$filter=Total gt 5)". With both empty the result is just
        /// "Orders".
        /// </summary>
        private string BuildExpand()
        {
            string expand = "";
            if (!AL.IsNullOrEmpty(this.i))
            {
                TextBuilder options = new TextBuilder();
                if (this.dev.m.Length() > 0)
                {
                    options.Append("$select=" + this.dev.m);
                }

                if (this.dev.b.Length() > 0)
                {
                    options.Append((options.Length() > 0 ? ";" : "") + "$filter=" + this.dev.b);
                }

                expand = this.i + (options.Length() > 0 ? "(" + options.ToString() + ")" : "");
            }

            return expand;
        }

        /// <summary>
        /// Prepares the key lookup before walking the criteria. With dfe set, KeyValues is nulled
        /// so that no key path can be built; otherwise the key columns are counted once. KeyValues
        /// is never re-created in this class, so once any step clears it, GetKeyPath stays empty
        /// for later Translate calls on this instance.
        /// </summary>
        public virtual string BuildFilter(SqlQueryStatement statement)
        {
            TextBuilder filter = new TextBuilder();
            TextBuilder rawFilter = new TextBuilder();
            if (this.dfe)
            {
                this.keyLookup.KeyValues = null;
            }
            else
            {
                this.keyLookup.CountKeyColumns(this.C.A());
            }

            if (statement.GetCriteria() != null)
            {
                // From version 4 with a navigation path, the criteria are first rendered into
                // dev.b for the $expand filter, with forExpand set and no raw builder. That pass
                // also changes keyLookup and filterPushedDown before the main pass runs.
                if (this.odataVersion >= 4 && !AL.IsNullOrEmpty(this.i))
                {
                    this.BuildCriteria(this.dev.b, null, (SqlExpression)statement.GetCriteria(), true, null);
                }

                this.BuildCriteria(filter, rawFilter, (SqlExpression)statement.GetCriteria(), false, null);
            }

            string result;
            // A raw EvdeFen.Filter value replaces all built filter text.
            if (rawFilter.Length() > 0)
            {
                result = rawFilter.ToString();
            }
            else
            {
                result = filter.ToString();
            }

            return result;
        }

        /// <summary>
        /// Runs the same two passes as BuildFilter but keeps only the outcome. It returns true when
        /// the top-level criteria were not skipped and filterPushedDown is still set. It changes
        /// the same state as BuildFilter, including dev.b, keyLookup and filterPushedDown, so
        /// calling it before Translate affects what Translate then produces.
        /// </summary>
        public bool CanSendWholeFilter(SqlQueryStatement statement)
        {
            TextBuilder filter = new TextBuilder();
            TextBuilder rawFilter = new TextBuilder();
            if (this.dfe)
            {
                this.keyLookup.KeyValues = null;
            }
            else
            {
                this.keyLookup.CountKeyColumns(this.C.A());
            }

            ODataQueryTranslator.CriteriaOutcome outcome = ODataQueryTranslator.CriteriaOutcome.eval;
            if (statement.GetCriteria() != null)
            {
                if (this.odataVersion >= 4 && !AL.IsNullOrEmpty(this.i))
                {
                    this.BuildCriteria(this.dev.b, null, (SqlExpression)statement.GetCriteria(), true, null);
                }

                outcome = this.BuildCriteria(filter, rawFilter, (SqlExpression)statement.GetCriteria(), false, null);
            }

            bool pushedDown;
            if (outcome == CriteriaOutcome.skipsql || (!this.filterPushedDown))
            {
                pushedDown = false;
            }
            else
            {
                pushedDown = true;
            }

            return pushedDown;
        }

        /// <summary>
        /// Renders one node of the criteria tree into filter. It returns eval when nothing blocked
        /// the node, handled when the node needs no OData text, and skipsql when the node cannot be
        /// sent. rawFilter collects the raw filter keyword's string, forExpand marks the pass for
        /// the $expand filter, and aliases maps aggregate keys to SELECT aliases for HAVING. Each
        /// node can also update keyLookup, and any skipsql result clears filterPushedDown.
        /// </summary>
        protected internal virtual ODataQueryTranslator.CriteriaOutcome BuildCriteria(TextBuilder filter, TextBuilder rawFilter, SqlExpression expression, bool forExpand, TypedHashtable<string, string> aliases)
        {
            ODataQueryTranslator.CriteriaOutcome result = CriteriaOutcome.eval;
            if (expression is SqlCondition)
            {
                SqlCondition condition = (SqlCondition)expression;
                TextBuilder left = new TextBuilder();
                ODataQueryTranslator.CriteriaOutcome leftResult = this.BuildCriteria(left, rawFilter, condition.GetLeft(), forExpand, aliases);
                SqlLogicalOperator logicOp = condition.GetLogicOp();
                string separator = "";
                // The logical operator joins the two sides only when the left side produced more
                // than one character. With an empty left side, the right side stands alone and
                // needs no separator.
                if (logicOp == SqlLogicalOperator.And && left.Length() > 1)
                {
                    separator = " and ";
                }
                else if (logicOp == SqlLogicalOperator.Or && left.Length() > 1)
                {
                    separator = " or ";
                    // Under an OR, the key equalities no longer pin a single entity, so the key
                    // lookup is switched off.
                    this.keyLookup.KeyValues = null;
                }

                TextBuilder right = new TextBuilder();
                ODataQueryTranslator.CriteriaOutcome rightResult = this.BuildCriteria(right, rawFilter, condition.GetRight(), forExpand, aliases);
                TextBuilder combined = new TextBuilder();
                if (leftResult != CriteriaOutcome.skipsql && left.Length() > 0)
                {
                    // Each side is added only while the combined text stays under 1000 characters,
                    // and a side that would pass the limit is treated as skipped. Example: a
                    // 600-character left side fits. A 500-character right side would then reach
                    // 1100, so it is skipped and filterPushedDown is cleared.
                    if (combined.Length() + left.Length() < 1000)
                    {
                        combined.Append(left);
                    }
                    else
                    {
                        leftResult = CriteriaOutcome.skipsql;
                        this.filterPushedDown = false;
                    }
                }

                if (rightResult != CriteriaOutcome.skipsql && right.Length() > 0)
                {
                    if (combined.Length() + right.Length() < 1000)
                    {
                        if (combined.Length() > 0)
                        {
                            combined.Append(separator);
                        }

                        combined.Append(right);
                    }
                    else
                    {
                        rightResult = CriteriaOutcome.skipsql;
                        this.filterPushedDown = false;
                    }
                }

                // Sending only one side of an OR would drop rows that the other side matches, so a
                // skipped side empties the whole OR. Under AND the remaining side still selects a
                // superset of the rows, so it is kept.
                if ((leftResult == CriteriaOutcome.skipsql || rightResult == CriteriaOutcome.skipsql) && logicOp == SqlLogicalOperator.Or)
                {
                    combined.SetLength(0);
                }

                if ((leftResult == CriteriaOutcome.skipsql || rightResult == CriteriaOutcome.skipsql) && logicOp == SqlLogicalOperator.And)
                {
                    if (filter.LastIndexOf("not ") == filter.Length() - 4)
                    {
                        combined.SetLength(filter.Length() - 4);
                    }
                }

                if (combined.Length() > 0 && combined.Length() + filter.Length() < 1000)
                {
                    // OR groups are wrapped in parentheses so they bind correctly beside other
                    // terms: a = 1 OR b = 2 gives "(a eq 1 or b eq 2)". AND terms are written
                    // bare. When the combination is empty, or would take the filter to 1000
                    // characters, nothing is appended and the node counts as skipped.
                    filter.Append((logicOp == SqlLogicalOperator.Or ? "(" : "") + combined.ToString() + (logicOp == SqlLogicalOperator.Or ? ")" : ""));
                }
                else
                {
                    result = CriteriaOutcome.skipsql;
                    this.filterPushedDown = false;
                }
            }
            else if (expression is SqlConditionNot)
            {
                // Writes "not " first and removes those four characters again when the inner node
                // is skipped, so a NOT over an unsendable condition leaves no text. Negation also
                // rules out a key lookup.
                this.keyLookup.KeyValues = null;
                filter.Append("not ");
                result = this.BuildCriteria(filter, rawFilter, ((SqlConditionNot)expression).GetCondition(), forExpand, aliases);
                if (result == CriteriaOutcome.skipsql)
                {
                    filter.Delete(filter.Length() - 4, filter.Length());
                }
            }
            else if (expression is SqlFormulaColumn)
            {
                // A formula that stands alone as a condition, such as a boolean function, is
                // written only when dfi is set, with its text from ResolveFormulaOperand. Without
                // dfi it is unsendable.
                if (this.dfi)
                {
                    this.keyLookup.KeyValues = null;
                    TypedOperand operand = this.ResolveFormulaOperand((SqlFormulaColumn)expression, aliases);
                    if (!AL.IsNullOrEmpty(operand.C))
                    {
                        filter.Append(operand.C);
                    }
                }
                else
                {
                    result = CriteriaOutcome.skipsql;
                }
            }
            else if (expression is SqlCriteria)
            {
                SqlCriteria criteria = (SqlCriteria)expression;
                TypedOperand leftOperand = new TypedOperand();
                TypedOperand rightOperand = new TypedOperand();
                try
                {
                    if (criteria.GetLeft() is SqlGeneralColumn)
                    {
                        leftOperand = this.ResolveColumnOperand((SqlGeneralColumn)criteria.GetLeft());
                    }
                    else if (criteria.GetLeft() is SqlValueExpression)
                    {
                        leftOperand = (TypedOperand)QueryHelpers.OperandFromValue((SqlValueExpression)criteria.GetLeft(), (ComparisonOperand)new TypedOperand());
                    }
                    else if (criteria.GetLeft() is SqlFormulaColumn)
                    {
                        // A formula on the left can also be resolved through a non-empty alias
                        // map. This is how HAVING conditions on aggregates are written even when
                        // dfi is clear. A formula on the right needs dfi.
                        if (this.dfi || (aliases != null && aliases.Size() > 0))
                        {
                            leftOperand = this.ResolveFormulaOperand((SqlFormulaColumn)criteria.GetLeft(), aliases);
                        }
                        else
                        {
                            result = CriteriaOutcome.skipsql;
                        }
                    }

                    if (criteria.GetRight() is SqlGeneralColumn)
                    {
                        rightOperand = this.ResolveColumnOperand((SqlGeneralColumn)criteria.GetRight());
                    }
                    else if (criteria.GetRight() is SqlValueExpression)
                    {
                        rightOperand = (TypedOperand)QueryHelpers.OperandFromValue((SqlValueExpression)criteria.GetRight(), (ComparisonOperand)new TypedOperand());
                    }
                    else if (criteria.GetRight() is SqlFormulaColumn)
                    {
                        if (this.dfi)
                        {
                            rightOperand = this.ResolveFormulaOperand((SqlFormulaColumn)criteria.GetRight(), aliases);
                        }
                        else
                        {
                            result = CriteriaOutcome.skipsql;
                        }
                    }
                    else if (criteria.GetRight() is SqlExpressionList)
                    {
                        rightOperand = (TypedOperand)QueryHelpers.OperandFromList((SqlExpressionList)criteria.GetRight(), (ComparisonOperand)new TypedOperand());
                    }
                    else if (criteria.GetRight() is SqlSubQueryExpression)
                    {
                        // A subquery has no OData form, so the criterion is unsendable.
                        result = CriteriaOutcome.skipsql;
                    }
                }
                catch (OperationException error)
                {
                    // An OperationException whose S() value is "SQL Exception" makes this
                    // criterion unsendable instead of failing the query. AppendFunction and
                    // NormalizeFunctionName pass that same code to ODataErrors.V for too many
                    // arguments and for unknown functions. Any other OperationException is
                    // rethrown. The key lookup is switched off in both cases.
                    this.keyLookup.KeyValues = null;
                    if (error.S().Equals("SQL Exception"))
                    {
                        result = CriteriaOutcome.skipsql;
                    }
                    else
                    {
                        throw error;
                    }
                }

                // Records a key equality: an EQUAL between a key column and a literal value, in
                // either order, when the column is not a keyword and has not been recorded yet.
                // Example: Id = 5 stores the value text of 5 under the Id column and raises
                // MatchedKeyCount. Any other criterion nulls KeyValues, including a second
                // equality on the same key, so Id = 5 AND Name = 'x' yields no key path.
                if (this.keyLookup.KeyValues != null && criteria.GetOperator() == ComparisonType.EQUAL && (criteria.GetLeft() is SqlGeneralColumn) && leftOperand.T != null && leftOperand.T.GetIsKey() && leftOperand.D != QueryHelpers.OperandKind.KEYWORD_TABLE && (criteria.GetRight() is SqlValueExpression) && !this.keyLookup.KeyValues.ContainsKey(leftOperand.T))
                {
                    this.keyLookup.KeyValues.Put(leftOperand.T, rightOperand.C);
                    this.keyLookup.MatchedKeyCount += 1;
                }
                else if (this.keyLookup.KeyValues != null && criteria.GetOperator() == ComparisonType.EQUAL && (criteria.GetRight() is SqlGeneralColumn) && rightOperand.T != null && rightOperand.T.GetIsKey() && rightOperand.D != QueryHelpers.OperandKind.KEYWORD_TABLE && (criteria.GetLeft() is SqlValueExpression) && !this.keyLookup.KeyValues.ContainsKey(rightOperand.T))
                {
                    this.keyLookup.KeyValues.Put(rightOperand.T, leftOperand.C);
                    this.keyLookup.MatchedKeyCount += 1;
                }
                else
                {
                    this.keyLookup.KeyValues = null;
                }

                bool filterable;
                // A column flagged other:supportsfilter false on either side makes the criterion
                // unsendable; the flag is read with true as the fallback. Collection operands are
                // sendable only when lambdaOperator is something other than "none".
                if ((leftOperand.T == null || AL.ParseBool(leftOperand.T.GetExtraInfo("other:supportsfilter"), true)) && (rightOperand.T == null || AL.ParseBool(rightOperand.T.GetExtraInfo("other:supportsfilter"), true)))
                {
                    filterable = (!rightOperand.IsCollection && !leftOperand.IsCollection) || !this.lambdaOperator.Equals("none");
                }
                else
                {
                    filterable = false;
                }

                if (!filterable)
                {
                    result = CriteriaOutcome.skipsql;
                }
                else if (criteria.GetOperator() == ComparisonType.IN || criteria.GetOperator() == ComparisonType.NOT_IN)
                {
                    // IN and NOT IN need a non-empty value list on the right. A list used with any
                    // other operator cannot be expressed and is skipped.
                    if (rightOperand.l == null || rightOperand.l.Size() == 0)
                    {
                        result = CriteriaOutcome.skipsql;
                    }
                }
                else if (rightOperand.l != null && rightOperand.l.Size() > 0)
                {
                    result = CriteriaOutcome.skipsql;
                }
                else if (!forExpand && criteria.GetOperator() == ComparisonType.EQUAL && ((leftOperand.D == QueryHelpers.OperandKind.KEYWORD_TABLE && AL.EqualsIgnoreCase("EvdeFen.Filter", leftOperand.C) && rightOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT) || (rightOperand.D == QueryHelpers.OperandKind.KEYWORD_TABLE && AL.EqualsIgnoreCase("EvdeFen.Filter", rightOperand.C) && leftOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT)))
                {
                    // A comparison between the raw filter keyword and a string constant, outside
                    // the expand pass, copies the string into rawFilter and replaces any earlier
                    // raw value. The result stays eval, so the criterion may also be rendered
                    // below. BuildFilter returns only the raw text whenever that text is
                    // non-empty.
                    string keyword = "";
                    string value = "";
                    if (leftOperand.D == QueryHelpers.OperandKind.KEYWORD_TABLE)
                    {
                        keyword = leftOperand.C;
                        value = rightOperand.C;
                    }
                    else
                    {
                        keyword = rightOperand.C;
                        value = leftOperand.C;
                    }

                    if (StringHelpers.EqualsIgnoreCase(keyword, "EvdeFen.Filter"))
                    {
                        rawFilter.SetLength(0);
                        rawFilter.Append(value);
                    }
                }
                else if (leftOperand.D == QueryHelpers.OperandKind.KEYWORD_TABLE || rightOperand.D == QueryHelpers.OperandKind.KEYWORD_TABLE)
                {
                    // Other keyword comparisons are treated as handled and produce no filter text.
                    result = CriteriaOutcome.handled;
                }

                string op = "eq";
                // MapOperator folds the SQL operator into an OData operator or a marker word ("like", "in",
                // "booleanformula", "skipcriteria"). The branches below dispatch on these words.
                op = this.MapOperator(criteria, rightOperand.C);
                if (op.Equals("skipcriteria"))
                {
                    result = CriteriaOutcome.skipsql;
                }
                else if (this.customFilterColumns != null && (((criteria.GetLeft() is SqlGeneralColumn) && this.customFilterColumns.Contains(((SqlGeneralColumn)criteria.GetLeft()).GetColumnName().ToLower())) || ((criteria.GetRight() is SqlGeneralColumn) && this.customFilterColumns.Contains(((SqlGeneralColumn)criteria.GetRight()).GetColumnName().ToLower()))))
                {
                    // tO decides for custom filter columns: true marks the criterion handled, and
                    // false marks it unsendable. The base tO returns false. It is virtual, so a
                    // subclass can claim such criteria.
                    result = (this.tO(criteria.GetLeft(), criteria.GetOperator(), criteria.GetRight()) ? CriteriaOutcome.handled : CriteriaOutcome.skipsql);
                }

                bool hasNavigation = !AL.IsNullOrEmpty(this.i);
                bool usesNavigation = false;
                bool isBaseColumn = false;
                // With dfe set, a field that ODataRequestBuilder.x rejects is reached through the
                // navigation path i. When dfj is set, the field gets the prefix "i/" outside the
                // expand pass; in the expand pass it is marked handled below and writes nothing.
                // When dfj is clear, the criterion is unsendable. Without a navigation path, an
                // accepted field makes the criterion handled on the left side and switches on
                // forExpand on the right side.
                if (this.dfe)
                {
                    if (leftOperand.D == QueryHelpers.OperandKind.MARK_FIELD)
                    {
                        ColumnInfo column = this.C.r(((SqlGeneralColumn)criteria.GetLeft()).GetColumnName());
                        isBaseColumn = ODataRequestBuilder.x(column);
                        if (!isBaseColumn && hasNavigation)
                        {
                            if (this.dfj)
                            {
                                usesNavigation = true;
                                if (!forExpand)
                                {
                                    leftOperand.C = this.i + "/" + leftOperand.C;
                                }
                            }
                            else
                            {
                                result = CriteriaOutcome.skipsql;
                            }
                        }
                        else if (isBaseColumn && !hasNavigation)
                        {
                            result = ODataQueryTranslator.CriteriaOutcome.handled;
                        }
                    }

                    if (rightOperand.D == QueryHelpers.OperandKind.MARK_FIELD)
                    {
                        ColumnInfo column = this.C.r(((SqlGeneralColumn)criteria.GetRight()).GetColumnName());
                        isBaseColumn = ODataRequestBuilder.x(column);
                        if (!isBaseColumn && hasNavigation)
                        {
                            if (this.dfj)
                            {
                                usesNavigation = true;
                                if (!forExpand)
                                {
                                    rightOperand.C = this.i + "/" + rightOperand.C;
                                }
                            }
                            else
                            {
                                result = CriteriaOutcome.skipsql;
                            }
                        }
                        else if (isBaseColumn && !hasNavigation)
                        {
                            forExpand = true;
                        }
                    }
                }

                if (forExpand && usesNavigation)
                {
                    result = CriteriaOutcome.handled;
                }

                if (result == CriteriaOutcome.eval)
                {
                    // The type comes from the left operand, then from the right. If neither has
                    // one, a fallback is chosen by whether either side is a numeric constant.
                    string dataType = ResolveOperandType(leftOperand, rightOperand);
                    string enumType = "";
                    // For an enumeration field whose type contains ".Edm.", the enum type name is
                    // cut out. The text after the last '|' is kept, then everything from ".Edm."
                    // on is dropped. Example: "A|B.C.Edm.Int32" gives "B.C", which K receives for
                    // string constants compared with that field.
                    if (leftOperand.D == QueryHelpers.OperandKind.MARK_FIELD && (leftOperand.T != null && AL.ParseBool(leftOperand.T.GetExtraInfo("other:isenumeration"), false)) && ((leftOperand.DataType.IndexOf(".Edm.") > -1)))
                    {
                        enumType = leftOperand.DataType;
                        if (enumType.IndexOf('|') > -1)
                        {
                            enumType = StringHelpers.Substring(enumType, enumType.LastIndexOf('|') + 1);
                        }

                        enumType = StringHelpers.Substring(enumType, 0, enumType.IndexOf(".Edm."));
                    }
                    else if (rightOperand.D == QueryHelpers.OperandKind.MARK_FIELD && (rightOperand.T != null && AL.ParseBool(rightOperand.T.GetExtraInfo("other:isenumeration"), false)) && ((rightOperand.DataType.IndexOf(".Edm.") > -1)))
                    {
                        enumType = rightOperand.DataType;
                        if (enumType.IndexOf('|') > -1)
                        {
                            enumType = StringHelpers.Substring(enumType, enumType.LastIndexOf('|') + 1);
                        }

                        enumType = StringHelpers.Substring(enumType, 0, enumType.IndexOf(".Edm."));
                    }

                    string text = "";
                    // A field operand with an empty name leaves the comparison text empty.
                    if ((leftOperand.D != QueryHelpers.OperandKind.MARK_FIELD || !leftOperand.C.Equals("")) && (rightOperand.D != QueryHelpers.OperandKind.MARK_FIELD || !rightOperand.C.Equals("")))
                    {
                        // Value lists become OR chains of eq terms. Example: Id IN (1, 2) gives
                        // "(Id eq v1 or Id eq v2)" and NOT IN gives "not(Id eq v1 or Id eq v2)".
                        // Each v is the value as K formats it for dataType.
                        if (rightOperand.l != null && rightOperand.l.Size() > 0)
                        {
                            TextBuilder alternatives = new TextBuilder();
                            if (leftOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.NUMERIC_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.DATE_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.DATETIME_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.TIME_CONSTANT)
                            {
                                leftOperand.C = this.K(leftOperand.C, dataType, (leftOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT) ? enumType : "");
                            }

                            ICursor<string> values = rightOperand.l.GetCursor();
                            try
                            {
                                while (values.MoveNext())
                                {
                                    string value = values.Current;
                                    string formatted = this.K(value, dataType, (rightOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT) ? enumType : "");
                                    alternatives.Append(((alternatives.Length() > 0) ? " or " : "") + leftOperand.C + " eq " + formatted);
                                }
                            }
                            finally
                            {
                                // The cursor is disposed even when formatting a value throws.
                                if (values != null)
                                {
                                    ((IDisposable)values).Dispose();
                                }
                            }

                            if (alternatives.Length() > 0)
                            {
                                if (criteria.GetOperator() == ComparisonType.NOT_IN)
                                {
                                    text = "not(" + alternatives.ToString() + ")";
                                }
                                else
                                {
                                    text = "(" + alternatives.ToString() + ")";
                                }
                            }
                            else
                            {
                                text = alternatives.ToString();
                            }
                        }
                        else if (leftOperand.IsCollection || rightOperand.IsCollection)
                        {
                            // A collection whose element type has no "Edm." part and is not an
                            // enumeration is treated as a collection of complex types. Such a
                            // criterion is unsendable, or throws when dfg is set.
                            if (dataType.IndexOf("Edm.") == -1 && AL.IsNullOrEmpty(enumType))
                            {
                                result = CriteriaOutcome.skipsql;
                                if (this.dfg)
                                {
                                    throw new OperationException("500", "Unable to support filtering on collections of complex types.");
                                }
                            }
                            else
                            {
                                // The lambda form needs the collection on the left, so a
                                // comparison written literal-first is mirrored. 5 < Tags is
                                // written as Tags/any(x: x gt v): the order operators flip, while
                                // eq and ne stay the same.
                                if (leftOperand.D != QueryHelpers.OperandKind.MARK_FIELD)
                                {
                                    TypedOperand swap = rightOperand;
                                    rightOperand = leftOperand;
                                    leftOperand = swap;
                                    if (op.Equals("gt"))
                                    {
                                        op = "lt";
                                    }
                                    else if (op.Equals("ge"))
                                    {
                                        op = "le";
                                    }
                                    else if (op.Equals("lt"))
                                    {
                                        op = "gt";
                                    }
                                    else if (op.Equals("le"))
                                    {
                                        op = "ge";
                                    }
                                }

                                // LIKE on a collection becomes eq after at most one leading and
                                // one trailing % are removed. Example: '%red%' loses its first %,
                                // then the remaining "red%" loses its last one, giving an eq test
                                // on "red". A pattern whose first % is not at its end, such as
                                // "a%b%", keeps its trailing % as well.
                                if (op.Equals("like"))
                                {
                                    op = "eq";
                                    if (rightOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT)
                                    {
                                        string pattern = rightOperand.C;
                                        if (pattern.IndexOf('%') == 0)
                                        {
                                            pattern = StringHelpers.Substring(pattern, 1);
                                        }

                                        if (pattern.IndexOf('%') == pattern.Length - 1)
                                        {
                                            pattern = StringHelpers.Substring(pattern, 0, pattern.Length - 1);
                                        }

                                        rightOperand.C = pattern;
                                    }
                                }

                                text = leftOperand.C + "/" + this.lambdaOperator + "(x: x " + op + " " + this
                                    .K(rightOperand.C, dataType, (rightOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT) ? enumType : "") + ")";
                            }
                        }
                        else if (op.Equals("like"))
                        {
                            // Only the left side is formatted here, and only when it is a literal.
                            // The right side stays a raw pattern for BuildLikeFilter.
                            if (this.dfh)
                            {
                                if (leftOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.NUMERIC_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.DATE_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.DATETIME_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.TIME_CONSTANT)
                                {
                                    leftOperand.C = this.K(leftOperand.C, dataType, (leftOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT) ? enumType : "");
                                }

                                text = this.BuildLikeFilter(leftOperand.C, rightOperand.C);
                            }
                            else
                            {
                                result = CriteriaOutcome.skipsql;
                                this.filterPushedDown = false;
                            }
                        }
                        else if (op.Equals("booleanformula"))
                        {
                            // booleanformula comes from IS TRUE or CONTAINS in MapOperator. An
                            // empty right side leaves the left text alone, as for a boolean
                            // function. Otherwise the two sides are compared with eq.
                            if (rightOperand.C.Equals(""))
                            {
                                text = leftOperand.C;
                            }
                            else
                            {
                                if (rightOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT || rightOperand.D == QueryHelpers.OperandKind.NUMERIC_CONSTANT || rightOperand.D == QueryHelpers.OperandKind.DATE_CONSTANT || rightOperand.D == QueryHelpers.OperandKind.DATETIME_CONSTANT || rightOperand.D == QueryHelpers.OperandKind.TIME_CONSTANT)
                                {
                                    rightOperand.C = this.K(rightOperand.C, dataType, (rightOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT) ? enumType : "");
                                }

                                text = leftOperand.C + " eq " + rightOperand.C;
                            }
                        }
                        else
                        {
                            if (leftOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.NUMERIC_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.DATE_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.DATETIME_CONSTANT || leftOperand.D == QueryHelpers.OperandKind.TIME_CONSTANT)
                            {
                                leftOperand.C = this.K(leftOperand.C, dataType, (leftOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT) ? enumType : "");
                            }

                            if (rightOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT || rightOperand.D == QueryHelpers.OperandKind.NUMERIC_CONSTANT || rightOperand.D == QueryHelpers.OperandKind.DATE_CONSTANT || rightOperand.D == QueryHelpers.OperandKind.DATETIME_CONSTANT || rightOperand.D == QueryHelpers.OperandKind.TIME_CONSTANT)
                            {
                                rightOperand.C = this.K(rightOperand.C, dataType, (rightOperand.D == QueryHelpers.OperandKind.STRING_CONSTANT) ? enumType : "");
                            }

                            // The general case writes "left op right" with literal sides formatted
                            // by K. For example, Price > 10 becomes "Price gt v".
                            text = leftOperand.C + " " + op + " " + rightOperand.C;
                        }
                    }

                    // In navigation_set mode, outside the expand pass, a criterion that is not on
                    // a column ODataRequestBuilder.x accepts is wrapped in an any lambda over the
                    // navigation path. Example: i = "Orders" turns "Total gt v" into
                    // "Orders/any(Orders: Total gt v)". isBaseColumn reflects the last field side
                    // examined and stays false when dfe is clear.
                    if (hasNavigation && !forExpand && this.a.Equals("navigation_set") && !isBaseColumn)
                    {
                        text = this.i + "/any(" + this.i + ": " + text + ")";
                    }

                    filter.Append(text);
                }
            }
            else
            {
                // Node types not handled above write nothing and clear filterPushedDown, while the
                // returned outcome stays eval.
                this.filterPushedDown = false;
            }

            if (result == CriteriaOutcome.skipsql)
            {
                this.filterPushedDown = false;
            }

            return result;
        }

        protected internal virtual bool tO(SqlExpression left, ComparisonType op, SqlExpression right)
        {
            return false;
        }

        /// <summary>
        /// Single quotes are doubled for the OData string literal, and only a leading or trailing %
        /// is understood; any other % or _ stays literal text. A pattern with % at both ends uses
        /// contains above version 3 and substringof otherwise. Example: "ab%" gives
        /// startswith(Name, 'ab'), "%ab" gives endswith(Name, 'ab'), "a%b" gives Name eq 'a%b', and
        /// "O'Neil%" gives startswith(Name, 'O''Neil').
        /// </summary>
        private string BuildLikeFilter(string column, string pattern)
        {
            string result = "";
            string value = pattern.Replace("'", "''");
            if (value.StartsWith("%") && StringHelpers.Substring(value, 1).EndsWith("%"))
            {
                value = StringHelpers.Substring(value, 1, value.Length - 1);
                if (this.odataVersion > 3)
                {
                    result = "contains(" + column + ",'" + value + "')";
                }
                else
                {
                    result = "substringof('" + value + "'," + column + ")";
                }
            }
            else if (value.EndsWith("%"))
            {
                value = StringHelpers.Substring(value, 0, value.Length - 1);
                result = "startswith(" + column + ", '" + value + "')";
            }
            else if (value.StartsWith("%"))
            {
                value = StringHelpers.Substring(value, 1);
                result = "endswith(" + column + ", '" + value + "')";
            }
            else
            {
                result = column + " eq '" + value + "'";
            }

            return result;
        }

        /// <summary>
        /// Takes the left operand's type, otherwise the right's. Only when both are empty does it
        /// fall back: to ODataRequestBuilder.j(8) if either side is a numeric constant, and to
        /// j(16) otherwise.
        /// </summary>
        private string ResolveOperandType(TypedOperand left, TypedOperand right)
        {
            string dataType = left.DataType;
            if (AL.IsNullOrEmpty(dataType))
            {
                dataType = right.DataType;
            }

            if (AL.IsNullOrEmpty(dataType))
            {
                dataType = right.DataType;
            }

            if (AL.IsNullOrEmpty(dataType))
            {
                if (right.D == QueryHelpers.OperandKind.NUMERIC_CONSTANT || left.D == QueryHelpers.OperandKind.NUMERIC_CONSTANT)
                {
                    dataType = ODataRequestBuilder.j(8);
                }
                else
                {
                    dataType = ODataRequestBuilder.j(16);
                }
            }

            return dataType;
        }

        /// <summary>
        /// Maps SQL comparison operators to OData ones. IS and IS NOT are sendable only against a
        /// null value text, giving eq and ne. IS with the exact, case-sensitive text "TRUE" becomes
        /// booleanformula. Any operator not listed here becomes skipcriteria.
        /// </summary>
        protected internal virtual string MapOperator(SqlCriteria criteria, string value)
        {
            string op = "";
            if (criteria.GetOperator() == ComparisonType.EQUAL)
            {
                op = "eq";
            }
            else if (criteria.GetOperator() == ComparisonType.NOT_EQUAL)
            {
                op = "ne";
            }
            else if (criteria.GetOperator() == ComparisonType.BIGGER)
            {
                op = "gt";
            }
            else if (criteria.GetOperator() == ComparisonType.BIGGER_EQUAL)
            {
                op = "ge";
            }
            else if (criteria.GetOperator() == ComparisonType.SMALLER)
            {
                op = "lt";
            }
            else if (criteria.GetOperator() == ComparisonType.SMALLER_EQUAL)
            {
                op = "le";
            }
            else if (criteria.GetOperator() == ComparisonType.IS)
            {
                if (value == null)
                {
                    op = "eq";
                }
                else if (value.Equals("TRUE"))
                {
                    op = "booleanformula";
                }
                else
                {
                    op = "skipcriteria";
                }
            }
            else if (criteria.GetOperator() == ComparisonType.IS_NOT)
            {
                if (value == null)
                {
                    op = "ne";
                }
                else
                {
                    op = "skipcriteria";
                }
            }
            else if (criteria.GetOperator() == ComparisonType.LIKE)
            {
                op = "like";
            }
            else if (criteria.GetOperator() == ComparisonType.CONTAINS)
            {
                op = "booleanformula";
            }
            else if (criteria.GetOperator() == ComparisonType.IN || criteria.GetOperator() == ComparisonType.NOT_IN)
            {
                op = "in";
            }
            else
            {
                op = "skipcriteria";
            }

            return op;
        }

        /// <summary>
        /// Builds a field operand from column metadata. The internal name is preferred over the
        /// display name. Names starting with "EvdeFen." and pseudo-columns become keyword
        /// operands, not fields. Dotted paths become slash paths, for example "Address.City"
        /// becomes "Address/City".
        /// </summary>
        private TypedOperand ResolveColumnOperand(SqlGeneralColumn column)
        {
            TypedOperand operand = new TypedOperand();
            operand.D = QueryHelpers.OperandKind.MARK_FIELD;
            // info is dereferenced without a check, so the column name has to resolve in C.
            ColumnInfo info = QueryHelpers.ColumnByName(column.GetColumnName(), this.C);
            operand.T = info;
            operand.IsCollection = AL.ParseBool(info.GetExtraInfo("other:iscollection"), operand.IsCollection);
            operand.DataType = info.GetExtraInfo("other:internaldatatype");
            string name = info.GetExtraInfo("other:internalcolumnname");
            if (AL.IsNullOrEmpty(name))
            {
                name = info.GetColumnName();
            }

            if (name.StartsWith("EvdeFen."))
            {
                operand.D = QueryHelpers.OperandKind.KEYWORD_TABLE;
            }
            else if (name.IndexOf('.') > -1)
            {
                name = name.Replace('.', '/');
            }

            operand.C = name;
            // The pseudo-column test uses the SQL column name and runs last, so it overrides the
            // field kind even for dotted names.
            if (this.IsPseudoColumn(column.GetColumnName()))
            {
                operand.D = QueryHelpers.OperandKind.KEYWORD_TABLE;
            }

            return operand;
        }

        /// <summary>
        /// Aggregates inside HAVING are resolved to the alias the same aggregate has in SELECT,
        /// matched through the key that BuildColumnKey builds. An aggregate that is missing from SELECT is an
        /// error, because the $apply output only exposes aliases.
        /// </summary>
        private TypedOperand ResolveFormulaOperand(SqlFormulaColumn formula, TypedHashtable<string, string> aliases)
        {
            TypedOperand operand = new TypedOperand();
            operand.D = QueryHelpers.OperandKind.FORMULA;
            if (!IsAggregateFormula(formula, this.aggregateFunctions))
            {
                operand.C = this.FormatFunction(formula);
            }
            else
            {
                TextBuilder key = new TextBuilder();
                // aliases is used without a null check, so an aggregate formula needs the map that
                // BuildHavingFilter supplies.
                BuildColumnKey(formula, key);
                if (aliases.ContainsKey(key.ToString()))
                {
                    operand.C = aliases.Get(key.ToString());
                }
                else
                {
                    throw new OperationException("500", "Unable to resolve a match for the Having element " + formula
                        .GetAlias() + ". Value must also be specified in SELECT.");
                }
            }

            // The type comes from GetFunctionReturnType. For example, year(...) is edm.int, and
            // SUM over an edm.int32 column is edm.int64.
            operand.DataType = this.GetFunctionReturnType(formula);
            return operand;
        }

        /// <summary>
        /// Returns "(A,B)" for the groupby transformation, or null when there are no usable
        /// columns, so that GetApply can test for absence.
        /// </summary>
        private static string BuildGroupBy(SqlCollection<SqlExpression> expressions, TableColumns columns, bool quoted, string navigationPath)
        {
            TextBuilder groupBy = new TextBuilder();
            foreach (SqlExpression expression in expressions)
            {
                string path = GetGroupByPath(expression, columns, quoted, navigationPath);
                if (!AL.IsNullOrEmpty(path))
                {
                    // Each path is passed through AL.EscapeUrl before joining. Example: GROUP BY
                    // Country, Address.City without a navigation path builds the paths Country and
                    // Address/City and wraps them as "(Country,Address/City)".
                    groupBy.Append((groupBy.Length() > 0 ? "," : "")).Append(AL.EscapeUrl(path));
                }
            }

            string result;
            if (groupBy.Length() > 0)
            {
                result = "(" + groupBy.ToString() + ")";
            }
            else
            {
                result = null;
            }

            return result;
        }

        /// <summary>
        /// Only plain columns that C lists give a path. Formulas and unknown columns give null and
        /// are left out of the group-by.
        /// </summary>
        public static string GetGroupByPath(SqlExpression expression, TableColumns columns, bool quoted, string navigationPath)
        {
            string result = null;
            if (expression is SqlGeneralColumn)
            {
                if (((IColumnListing<ColumnInfo>)columns).H(((SqlGeneralColumn)expression).GetColumnName()))
                {
                    string path = GetColumnPath((SqlGeneralColumn)expression, columns, navigationPath);
                    if (path == null)
                    {
                        path = ((SqlGeneralColumn)expression).GetColumnName();
                    }

                    result = path;
                }
            }

            return result;
        }

        /// <summary>
        /// Builds the HAVING filter. Only used when dfb is set, and it assumes the statement is a
        /// select. The extra raw builder is thrown away, so a EvdeFen.Filter keyword has no effect
        /// here.
        /// </summary>
        private string BuildHavingFilter(SqlQueryStatement statement)
        {
            string having = null;
            if (this.dfb && ((SqlSelectStatement)statement).GetHavingClause() != null)
            {
                // Each SELECT aggregate is mapped by its BuildColumnKey key to its alias. So
                // HAVING SUM(Price) > 100 with SUM(Price) AS Total renders as "Total gt v".
                TypedHashtable<string, string> aliases = GetAggregateAliases(statement.GetColumns(), this.aggregateFunctions);
                TextBuilder key = new TextBuilder();
                foreach (SqlColumn column in statement.GetColumns())
                {
                    if ((column is SqlFormulaColumn) && IsAggregateFormula((SqlFormulaColumn)column, this.aggregateFunctions))
                    {
                        BuildColumnKey(column, key);
                        aliases.Put(key.ToString(), column.GetAlias());
                        key.SetLength(0);
                    }
                }

                TextBuilder filter = new TextBuilder();

                // The outcome is not checked, so a HAVING part that cannot be sent is simply
                // missing from the text.
                this.BuildCriteria(filter, new TextBuilder(), (SqlExpression)((SqlSelectStatement)statement).GetHavingClause(), false, aliases);

                having = filter.ToString();
            }

            return having;
        }

        /// <summary>
        /// Example: SUM(Price) AS Total maps the key "SUM_Price" to Total when the parser names the
        /// formula SUM. Two aggregates with the same function and arguments share one key, so the
        /// map holds a single entry for them.
        /// </summary>
        public static TypedHashtable<string, string> GetAggregateAliases(SqlCollection<SqlColumn> columns, string[] functions)
        {
            TypedHashtable<string, string> aliases = new TypedHashtable<string, string>();
            TextBuilder key = new TextBuilder();
            foreach (SqlColumn column in columns)
            {
                if ((column is SqlFormulaColumn) && IsAggregateFormula((SqlFormulaColumn)column, functions))
                {
                    BuildColumnKey(column, key);
                    aliases.Put(key.ToString(), column.GetAlias());
                    key.SetLength(0);
                }
            }

            return aliases;
        }

        /// <summary>
        /// The key is the column name, followed by "_" and the key of each parameter, built
        /// recursively. Literal parameters add their text, and other expression kinds add only the
        /// "_". Aliases are not part of the key. Example: ROUND(Price, 2) gives "ROUND_Price_2"
        /// when the parser names the formula ROUND.
        /// </summary>
        public static void BuildColumnKey(SqlColumn column, TextBuilder key)
        {
            key.Append(column.GetColumnName());
            if (column is SqlFormulaColumn)
            {
                foreach (SqlExpression parameter in ((SqlFormulaColumn)column).GetParameters())
                {
                    key.Append("_");
                    if (parameter is SqlColumn)
                    {
                        BuildColumnKey((SqlColumn)parameter, key);
                    }
                    else if (parameter is SqlValueExpression)
                    {
                        key.Append(((SqlValueExpression)parameter)
                            .GetParameterValueAsString());
                    }
                }
            }
        }

        /// <summary>
        /// Each call starts a fresh builder, so a nested formula renders independently of the
        /// caller's text.
        /// </summary>
        private string FormatFunction(SqlFormulaColumn formula)
        {
            return this.AppendFunction(new TextBuilder(), formula);
        }

        /// <summary>
        /// Throws the error that ODataErrors.V builds with code "SQL Exception" when there are more
        /// parameters than GetParameterTypes lists; fewer are accepted. "expr" writes no function
        /// name, only the parenthesised arithmetic, so expr(*, Price, 2) gives "(Price mul v)".
        /// When the SQL name and the OData name differ between contains and substringof, the two
        /// arguments are swapped: CONTAINS(Name, 'x') below version 4 becomes substringof(v, Name).
        /// </summary>
        private string AppendFunction(TextBuilder builder, SqlFormulaColumn formula)
        {
            string functionName = this.MapFunctionName(formula.GetColumnName());
            string[] parameterTypes = GetParameterTypes(functionName);
            if (formula.GetParameters().Size() > parameterTypes.Length)
            {
                string code = "SQL Exception";
                string message = "The function {0} has too many inputs. Input a maximum of {1} inputs.";
                object[] arguments = new object[2];
                arguments[0] = formula.GetColumnName();
                arguments[1] = parameterTypes.Length;
                throw ODataErrors.V(code, message, arguments);
            }

            builder.Append((!functionName.Equals("expr") ? functionName : "")).Append("(");
            if (formula.GetParameters().Size() == 2 && ((functionName.Equals("contains") && AL.EqualsIgnoreCase("substringof", formula
                .GetColumnName())) || (functionName.Equals("substringof") && AL.EqualsIgnoreCase("contains", formula.GetColumnName()))))
            {
                this.AppendFunctionArgument(formula.GetParameters().Get(1), parameterTypes[1], builder);
                builder.Append(", ");
                this.AppendFunctionArgument(formula.GetParameters().Get(0), parameterTypes[0], builder);
            }
            else if (formula.GetParameters().Size() == 3 && (functionName.Equals("expr")))
            {
                this.AppendArithmetic(builder, formula, formula.GetParameters().Get(1), formula.GetParameters().Get(0), formula.GetParameters()
                    .Get(2));
            }
            else
            {
                for (int index = 0; index < formula.GetParameters().Size(); index++)
                {
                    if (index > 0)
                    {
                        builder.Append(", ");
                    }

                    this.AppendFunctionArgument(formula.GetParameters().Get(index), parameterTypes[index], builder);
                }
            }

            builder.Append(")");
            return builder.ToString();
        }

        /// <summary>
        /// Formulas recurse through FormatFunction, and columns become paths from GetColumnPath.
        /// Literals are formatted by K for the declared parameter type. A "datatype" parameter, the
        /// second argument of cast and isof, goes through EdmTypes.FromTypeName instead. A nested
        /// comparison is rendered by BuildCriteria straight into the builder, without a raw
        /// builder. Other expression kinds write nothing.
        /// </summary>
        private void AppendFunctionArgument(SqlExpression argument, string parameterType, TextBuilder builder)
        {
            if (argument is SqlFormulaColumn)
            {
                builder.Append(this.FormatFunction((SqlFormulaColumn)argument));
            }
            else if (argument is SqlGeneralColumn)
            {
                builder.Append(GetColumnPath((SqlGeneralColumn)argument, this.C, this.i));
            }
            else if (argument is SqlValueExpression)
            {
                string value = ((SqlValueExpression)argument)
                    .GetParameterValueAsString();
                if (parameterType.Equals("datatype"))
                {
                    value = EdmTypes.FromTypeName(value);
                    builder.Append(value);
                }
                else
                {
                    builder.Append(this.K(value, parameterType, ""));
                }
            }
            else if (argument is SqlCriteria)
            {
                this.BuildCriteria(builder, null, argument, false, null);
            }
        }

        /// <summary>
        /// Maps SQL aggregate names to OData ones, in lower case. avg becomes average. A top-level
        /// count with no parameter or with one plain column becomes $count. distinct under a count
        /// parent becomes countdistinct. A count over a formula keeps the name count. Example:
        /// AVG(Price) gives "average" and COUNT(Id) gives "$count".
        /// </summary>
        private static string GetAggregateName(SqlFormulaColumn formula, SqlFormulaColumn parent)
        {
            string name = formula.GetColumnName();
            if (AL.EqualsIgnoreCase(formula.GetColumnName(), "avg"))
            {
                name = "average";
            }
            else if (parent == null && AL.EqualsIgnoreCase(formula.GetColumnName(), "count") && (formula.GetParameters().Size() == 0 || (formula.GetParameters().Size() == 1 && (formula.GetParameters().Get(0) is SqlGeneralColumn))))
            {
                name = "$count";
            }
            else if (AL.EqualsIgnoreCase(formula.GetColumnName(), "distinct") && parent != null && AL.EqualsIgnoreCase("count", parent.GetColumnName()))
            {
                name = "countdistinct";
            }

            return name.ToLower();
        }

        /// <summary>
        /// Rejects names outside O through NormalizeFunctionName, then adapts to the version:
        /// contains below 4 becomes substringof, and substringof from 4 becomes contains. SQL
        /// spellings are renamed: charindex to indexof, len to length, lower to tolower and upper
        /// to toupper.
        /// </summary>
        private string MapFunctionName(string name)
        {
            name = NormalizeFunctionName(name, true);
            if (this.odataVersion < 4)
            {
                if (name.Equals("contains"))
                {
                    name = "substringof";
                }
            }
            else if (name.Equals("substringof"))
            {
                name = "contains";
            }

            if (name.Equals("charindex"))
            {
                name = "indexof";
            }
            else if (name.Equals("len"))
            {
                name = "length";
            }
            else if (name.Equals("lower"))
            {
                name = "tolower";
            }
            else if (name.Equals("upper"))
            {
                name = "toupper";
            }

            return name;
        }

        /// <summary>
        /// Returns the lower-cased name when AL.EqualsIgnoreCase finds it in O. Otherwise it throws
        /// an error coded "SQL Exception", or, with throwIfUnknown false, returns the empty string
        /// that CanComputeFormula tests for.
        /// </summary>
        private static string NormalizeFunctionName(string name, bool throwIfUnknown)
        {
            name = name.ToLower();
            bool known = false;
            foreach (string function in O)
            {
                if (AL.EqualsIgnoreCase(function, name))
                {
                    known = true;
                    break;
                }
            }

            if (!known && throwIfUnknown)
            {
                string code = "SQL Exception";
                string message = "The function {0} is not a recognized OData function.";
                object[] arguments = new object[1];
                arguments[0] = name;
                throw ODataErrors.V(code, message, arguments);
            }

            string result;
            if (!known)
            {
                result = "";
            }
            else
            {
                result = name;
            }

            return result;
        }

        /// <summary>
        /// Returns one declared type per allowed argument. AppendFunction uses the array length as
        /// the maximum argument count and the entries to format literals. Names with no entry, such
        /// as now, count or sum, get an empty array and so accept no arguments. Date-part functions
        /// take edm.datetimeoffset from version 4 and edm.datetime below it. The three entries for
        /// expr only set its argument limit, because AppendArithmetic types its operands itself.
        /// </summary>
        private string[] GetParameterTypes(string name)
        {
            string[] types = new string[0];
            name = name.ToLower();
            if (!(name.Equals("now") || name.Equals("maxdatetime") || name.Equals("mindatetime")))
            {
                if (name.Equals("length") || name.Equals("tolower") || name.Equals("toupper") || (name.Equals("trim") || name.Equals("len")))
                {
                    types = new string[]
                    {
                        "edm.string"
                    };
                }
                else if (name.Equals("substringof") || name.Equals("startswith") || name.Equals("indexof") || name.Equals("endswith") || name.Equals("contains") || name.Equals("concat") || name.Equals("charindex"))
                {
                    types = new string[]
                    {
                        "edm.string",
                        "edm.string"
                    };
                }
                else if (name.Equals("replace"))
                {
                    types = new string[]
                    {
                        "edm.string",
                        "edm.string",
                        "edm.string"
                    };
                }
                else if (name.Equals("substring"))
                {
                    types = new string[]
                    {
                        "edm.string",
                        "edm.int",
                        "edm.int"
                    };
                }
                else if (name.Equals("day") || name.Equals("hour") || name.Equals("minute") || name.Equals("month") || name.Equals("second") || name.Equals("year") || name.Equals("fractionalseconds") || name.Equals("totaloffsetminutes") || name.Equals("date") || name.Equals("time"))
                {
                    if (this.odataVersion >= 4)
                    {
                        types = new string[]
                        {
                            "edm.datetimeoffset"
                        };
                    }
                    else
                    {
                        types = new string[]
                        {
                            "edm.datetime"
                        };
                    }
                }
                else if (name.Equals("round") || name.Equals("floor") || (name.Equals("ceiling")))
                {
                    types = new string[]
                    {
                        "edm.double"
                    };
                }
                else if (name.Equals("isof") || name.Equals("cast"))
                {
                    types = new string[]
                    {
                        "expression",
                        "datatype"
                    };
                }
                else if (name.Equals("totalseconds"))
                {
                    types = new string[]
                    {
                        "edm.duration"
                    };
                }
                else if (name.Equals("geo.distance") || name.Equals("geo.intersects"))
                {
                    types = new string[]
                    {
                        "edm.geometrypoint",
                        "edm.geometrypoint"
                    };
                }
                else if (name.Equals("geo.length"))
                {
                    types = new string[]
                    {
                        "edm.geometrylinestring"
                    };
                }
                else if (name.Equals("expr"))
                {
                    types = new string[]
                    {
                        "edm.double",
                        "edm.string",
                        "edm.double"
                    };
                }
            }

            return types;
        }

        /// <summary>
        /// Unlisted names and the listed string functions give edm.string. round, floor and ceiling
        /// take the type of their first argument, but fall back to edm.double unless that type is
        /// edm.double or edm.decimal, so ROUND(Qty) on an edm.int32 column is edm.double. expr
        /// defers to GetExpressionType, the aggregates to GetAggregateReturnType, and cast with a
        /// literal type name to EdmTypes.FromTypeName.
        /// </summary>
        private string GetFunctionReturnType(SqlFormulaColumn formula)
        {
            string name = formula.GetColumnName();
            name = name.ToLower();
            string type = "edm.string";
            if (name.Equals("substringof") || (name.Equals("endswith")) || (name.Equals("startswith")) || (name.Equals("isof")) || (name.Equals("contains")) || (name.Equals("geo.intersects")))
            {
                type = "edm.boolean";
            }
            else if (name.Equals("length") || name.Equals("indexof") || name.Equals("day") || name.Equals("hour") || name.Equals("minute") || name.Equals("month") || name.Equals("second") || name.Equals("year") || name.Equals("totaloffsetminutes") || name.Equals("charindex") || (name.Equals("len")))
            {
                type = "edm.int";
            }
            else if (name.Equals("replace") || (name.Equals("substring")) || (name.Equals("tolower")) || (name.Equals("toupper")) || (name.Equals("trim")) || (name.Equals("concat")))
            {
                type = "edm.string";
            }
            else if (name.Equals("totalseconds") || (name.Equals("fractionalseconds")))
            {
                type = "edm.decimal";
            }
            else if (name.Equals("geo.distance") || (name.Equals("geo.length")))
            {
                type = "edm.double";
            }
            else if (name.Equals("date"))
            {
                type = "edm.date";
            }
            else if (name.Equals("now") || name.Equals("maxdatetime") || name.Equals("mindatetime"))
            {
                type = "edm.datetimeoffset";
            }
            else if (name.Equals("time"))
            {
                type = "edm.timeofday";
            }
            else if (name.Equals("round") || (name.Equals("floor")) || (name.Equals("ceiling")))
            {
                if (formula.GetParameters().Size() > 0 && (formula.GetParameters().Get(0) is SqlGeneralColumn))
                {
                    type = this.GetColumnDataType(((SqlGeneralColumn)formula.GetParameters().Get(0)).GetColumnName());
                }
                else if (formula.GetParameters().Size() > 0 && (formula.GetParameters().Get(0) is SqlFormulaColumn))
                {
                    type = this.GetFunctionReturnType((SqlFormulaColumn)formula.GetParameters().Get(0));
                }

                type = type.ToLower();
                if (!type.Equals("edm.double") && !type.Equals("edm.decimal"))
                {
                    type = "edm.double";
                }
            }
            else if (name.Equals("expr"))
            {
                type = this.GetExpressionType(formula);
            }
            else if (name.Equals("avg") || (name.Equals("min")) || (name.Equals("max")) || (name.Equals("sum")) || name.Equals("count"))
            {
                type = this.GetAggregateReturnType(formula);
            }
            else if (name.Equals("cast") && formula.GetParameters().Size() == 2 && ((formula.GetParameters().Get(1) is SqlValueExpression)))
            {
                type = EdmTypes.FromTypeName(((SqlValueExpression)formula.GetParameters().Get(1)).GetParameterValueAsString());
                type = type.ToLower();
            }

            return type;
        }

        /// <summary>
        /// count and unlisted names give edm.int. min, max, sum and avg start from the first
        /// argument's type. sum then turns anything other than edm.double or edm.decimal into
        /// edm.int64, and avg turns it into edm.double. Example: on an edm.int32 column, SUM(Qty)
        /// gives edm.int64, AVG(Qty) gives edm.double and MAX(Qty) stays edm.int32.
        /// </summary>
        private string GetAggregateReturnType(SqlFormulaColumn formula)
        {
            string type = "edm.int";
            if (!AL.EqualsIgnoreCase(formula.GetColumnName(), "count") && (AL.EqualsIgnoreCase("min", formula.GetColumnName()) || AL.EqualsIgnoreCase("max", formula.GetColumnName()) || (AL.EqualsIgnoreCase("sum", formula.GetColumnName())) || AL.EqualsIgnoreCase("avg", formula.GetColumnName())))
            {
                if (formula.GetParameters().Size() > 0)
                {
                    SqlExpression parameter = formula.GetParameters().Get(0);
                    if ((parameter is SqlFormulaColumn))
                    {
                        type = this.GetFunctionReturnType((SqlFormulaColumn)parameter);
                    }
                    else if ((parameter is SqlGeneralColumn))
                    {
                        type = this.GetColumnDataType(((SqlGeneralColumn)parameter).GetColumnName());
                    }
                    else if ((parameter is SqlValueExpression))
                    {
                        type = EdmTypes.FromDataType(((SqlValueExpression)parameter)
                            .GetParameterDataType());
                    }
                }

                if (AL.EqualsIgnoreCase("sum", formula.GetColumnName()))
                {
                    if (!AL.EqualsIgnoreCase(type, "edm.double") && !AL.EqualsIgnoreCase(type, "edm.decimal"))
                    {
                        type = "edm.int64";
                    }
                }
                else if (AL.EqualsIgnoreCase("avg", formula.GetColumnName()))
                {
                    if (!AL.EqualsIgnoreCase(type, "edm.double") && !AL.EqualsIgnoreCase(type, "edm.decimal"))
                    {
                        type = "edm.double";
                    }
                }
            }

            return type;
        }

        /// <summary>
        /// Formats every literal in filters and function arguments. It hands the value, type and
        /// enum type to ODataLiterals.T together with odataVersion, dfd, the date, date-time and
        /// offset formats, X and dff, with false in a fixed position. Changing one of these
        /// settings after Translate does not alter text already built.
        /// </summary>
        protected internal virtual string K(string value, string dataType, string enumType)
        {
            return ODataLiterals.T(dataType, value, this.odataVersion, enumType, this.dfd, this.dateFormat, this.dateTimeFormat, this.dateTimeOffsetFormat, this.X, false, this.dff);
        }

        /// <summary>
        /// Reads the "IsPseudoColumn" extra info only for columns that C lists. Unknown names are
        /// not pseudo-columns.
        /// </summary>
        private bool IsPseudoColumn(string columnName)
        {
            bool isPseudo = false;
            if (((IColumnListing<ColumnInfo>)this.C).H(columnName))
            {
                isPseudo = AL.ParseBool(this.C.r(columnName).GetExtraInfo("IsPseudoColumn"), isPseudo);
            }

            return isPseudo;
        }

        /// <summary>
        /// Keyword columns are internal names starting with "EvdeFen." or columns flagged as
        /// pseudo-columns. They are never selected.
        /// </summary>
        protected internal virtual bool jQ(string columnName)
        {
            bool isKeyword = false;
            string internalName = GetInternalName(columnName, this.C);
            if (internalName.StartsWith("EvdeFen."))
            {
                isKeyword = true;
            }
            else if (((IColumnListing<ColumnInfo>)this.C).H(columnName) && AL.ParseBool(this.C.r(columnName).GetExtraInfo
                ("ispseudocolumn"), false))
            {
                isKeyword = true;
            }

            return isKeyword;
        }

        /// <summary>
        /// Returns the empty string when QueryHelpers.ColumnByName finds no column. Otherwise it
        /// returns the column's other:internaldatatype extra info.
        /// </summary>
        private string GetColumnDataType(string columnName)
        {
            string dataType = "";
            ColumnInfo column = QueryHelpers.ColumnByName(columnName, this.C);
            if (column != null)
            {
                dataType = this.GetInternalDataType(column);
            }

            return dataType;
        }

        private string GetInternalDataType(ColumnInfo column)
        {
            string dataType = "";
            if (column != null)
            {
                dataType = column.GetExtraInfo("other:internaldatatype");
            }

            return dataType;
        }

        /// <summary>
        /// Falls back to the given name when QueryHelpers.ColumnByName finds no column, so unknown
        /// names pass through unchanged.
        /// </summary>
        protected internal static string GetInternalName(string columnName, TableColumns columns)
        {
            string internalName = columnName;
            ColumnInfo column = QueryHelpers.ColumnByName(columnName, columns);
            if (column != null)
            {
                internalName = ODataRequestBuilder.m(column);
            }

            return internalName;
        }

        /// <summary>
        /// Without a navigation path, or for columns that ODataRequestBuilder.x accepts, the path
        /// is the internal name. Other columns get the path i as a prefix. Dots become slashes
        /// last. Example: the navigation path "Orders" and the internal name "Detail.Qty" give
        /// "Orders/Detail/Qty".
        /// </summary>
        private static string GetColumnPath(SqlGeneralColumn column, TableColumns columns, string navigationPath)
        {
            string path = null;
            if (AL.IsNullOrEmpty(navigationPath))
            {
                path = GetInternalName(column.GetColumnName(), columns);
            }
            else
            {
                ColumnInfo info = QueryHelpers.ColumnByName(column.GetColumnName(), columns);
                if ((ODataRequestBuilder.x(info)))
                {
                    path = GetInternalName(column.GetColumnName(), columns);
                }
                else
                {
                    path = navigationPath + "/" + GetInternalName(column.GetColumnName(), columns);
                }
            }

            return path.Replace('.', '/');
        }

        /// <summary>
        /// Empty values are skipped, and every transformation after the first is separated by "/".
        /// Example: compute followed by groupby gives "compute(...)/groupby(...)".
        /// </summary>
        private static void AppendTransformation(TextBuilder builder, string name, string value)
        {
            if (!AL.IsNullOrEmpty(value))
            {
                builder.Append((builder.Length() > 0 ? "/" : "")).Append(name)
                    .Append("(").Append(value).Append(")");
            }
        }

        /// <summary>
        /// Operand types are worked out before anything is written. A loosely typed side, such as a
        /// literal, is then formatted in the type of the firmly typed side.
        /// </summary>
        private void AppendArithmetic(TextBuilder builder, SqlFormulaColumn formula, SqlExpression leftOperand, SqlExpression operatorExpression, SqlExpression rightOperand)
        {
            string op = this.GetArithmeticOperator(operatorExpression);
            ODataQueryTranslator.OperandType left = this.DescribeOperand(leftOperand, "edm.double");
            ODataQueryTranslator.OperandType right = this.DescribeOperand(rightOperand, "edm.double");
            this.AlignTypes(left, right);
            this.AppendFunctionArgument(leftOperand, left.DataType, builder);
            builder.Append(" ").Append(op).Append(" ");
            this.AppendFunctionArgument(rightOperand, right.DataType, builder);
        }

        /// <summary>
        /// Only a side that is not fixed changes, to EdmTypes.CommonType of both types. When both
        /// sides or neither side is fixed, the types stay as they are.
        /// </summary>
        private void AlignTypes(ODataQueryTranslator.OperandType left, ODataQueryTranslator.OperandType right)
        {
            if (!left.IsFixed && right.IsFixed)
            {
                left.DataType = EdmTypes.CommonType(left.DataType, right.DataType);
            }
            else if (left.IsFixed && !right.IsFixed)
            {
                right.DataType = EdmTypes.CommonType(left.DataType, right.DataType);
            }
        }

        /// <summary>
        /// round, floor, ceiling and expr take their type from their inputs, as
        /// GetFunctionReturnType and GetExpressionType show, so they may be re-typed to match the
        /// other side. Every other function keeps its type.
        /// </summary>
        private static bool HasFixedType(SqlFormulaColumn formula)
        {
            bool isFixed = true;
            if (AL.EqualsIgnoreCase(formula.GetColumnName(), "round") || AL.EqualsIgnoreCase(formula.GetColumnName(), "floor") || AL.EqualsIgnoreCase(formula.GetColumnName(), "ceiling") || AL.EqualsIgnoreCase(formula.GetColumnName(), "expr"))
            {
                isFixed = false;
            }

            return isFixed;
        }

        /// <summary>
        /// The parameters are read as operator, left operand and right operand, matching the expr
        /// layout in AppendFunction. Missing ones stay null, and GetArithmeticType then returns
        /// Edm.Double.
        /// </summary>
        private string GetExpressionType(SqlFormulaColumn formula)
        {
            ODataQueryTranslator.OperandType left = null;
            string op = null;
            ODataQueryTranslator.OperandType right = null;
            if (formula.GetParameters().Size() >= 1)
            {
                op = this.GetArithmeticOperator(formula.GetParameters().Get(0));
            }

            if (formula.GetParameters().Size() >= 2)
            {
                left = this.DescribeOperand(formula.GetParameters().Get(1), "edm.double");
            }

            if (formula.GetParameters().Size() >= 3)
            {
                right = this.DescribeOperand(formula.GetParameters().Get(2), "edm.double");
            }

            return this.GetArithmeticType(left, op, right);
        }

        /// <summary>
        /// Defaults to Edm.Double. add and sub keep the type both sides share, otherwise a fixed
        /// left side's type, otherwise the right side's. mul and div keep a shared floating type.
        /// With two different floating types they prefer a fixed left side, then a fixed right
        /// side, then Edm.Double. A non-floating left with a floating right takes the right type. A
        /// floating left with a non-floating right stays Edm.Double. Two non-floating sides give
        /// EdmTypes.CommonType for mul and Edm.Double for div. mod gives Edm.Int32 for a floating
        /// left side and the left type otherwise.
        /// </summary>
        private string GetArithmeticType(ODataQueryTranslator.OperandType left, string op, ODataQueryTranslator.OperandType right)
        {
            string type = "Edm.Double";
            if (left != null && right != null && op != null)
            {
                if (op.Equals("add") || (op.Equals("sub")))
                {
                    if (AL.EqualsIgnoreCase(left.DataType, right.DataType))
                    {
                        type = left.DataType;
                    }
                    else if (left.IsFixed)
                    {
                        type = left.DataType;
                    }
                    else
                    {
                        type = right.DataType;
                    }
                }
                else if (op.Equals("mul"))
                {
                    if ((AL.EqualsIgnoreCase(left.DataType, "Edm.Double") || AL.EqualsIgnoreCase(left.DataType, "Edm.Decimal")))
                    {
                        if (AL.EqualsIgnoreCase(left.DataType, right.DataType))
                        {
                            type = left.DataType;
                        }
                        else if ((AL.EqualsIgnoreCase(right.DataType, "Edm.Double") || AL.EqualsIgnoreCase(right.DataType, "Edm.Decimal")))
                        {
                            if (left.IsFixed)
                            {
                                type = left.DataType;
                            }
                            else if (right.IsFixed)
                            {
                                type = right.DataType;
                            }
                            else
                            {
                                type = "Edm.Double";
                            }
                        }
                    }
                    else
                    {
                        if ((AL.EqualsIgnoreCase(right.DataType, "Edm.Double") || AL.EqualsIgnoreCase(right.DataType, "Edm.Decimal")))
                        {
                            type = right.DataType;
                        }
                        else
                        {
                            type = EdmTypes.CommonType(left.DataType, right.DataType);
                        }
                    }
                }
                else if (op.Equals("div"))
                {
                    if ((AL.EqualsIgnoreCase(left.DataType, "Edm.Double") || AL.EqualsIgnoreCase(left.DataType, "Edm.Decimal")))
                    {
                        if (AL.EqualsIgnoreCase(left.DataType, right.DataType))
                        {
                            type = left.DataType;
                        }
                        else if ((AL.EqualsIgnoreCase(right.DataType, "Edm.Double") || AL.EqualsIgnoreCase(right.DataType, "Edm.Decimal")))
                        {
                            if (left.IsFixed)
                            {
                                type = left.DataType;
                            }
                            else if (right.IsFixed)
                            {
                                type = right.DataType;
                            }
                            else
                            {
                                type = "Edm.Double";
                            }
                        }
                    }
                    else
                    {
                        if ((AL.EqualsIgnoreCase(right.DataType, "Edm.Double") || AL.EqualsIgnoreCase(right.DataType, "Edm.Decimal")))
                        {
                            type = right.DataType;
                        }
                        else
                        {
                            type = "Edm.Double";
                        }
                    }
                }
                else if (op.Equals("mod"))
                {
                    if ((AL.EqualsIgnoreCase(left.DataType, "Edm.Double") || AL.EqualsIgnoreCase(left.DataType, "Edm.Decimal")))
                    {
                        type = "Edm.Int32";
                    }
                    else
                    {
                        type = left.DataType;
                    }
                }
            }

            return type;
        }

        /// <summary>
        /// Maps the literal symbols *, /, %, + and - to mul, div, mod, add and sub. Any other
        /// symbol, or a non-literal expression, gives null.
        /// </summary>
        private string GetArithmeticOperator(SqlExpression expression)
        {
            string op = null;
            if (expression is SqlValueExpression)
            {
                string symbol = ((SqlValueExpression)expression)
                    .GetParameterValueAsString();
                if (symbol.Equals("*"))
                {
                    op = "mul";
                }
                else if (symbol.Equals("/"))
                {
                    op = "div";
                }
                else if (symbol.Equals("%"))
                {
                    op = "mod";
                }
                else if (symbol.Equals("+"))
                {
                    op = "add";
                }
                else if (symbol.Equals("-"))
                {
                    op = "sub";
                }
            }

            return op;
        }

        /// <summary>
        /// Columns other than the wildcard count as fixed and take their internal data type.
        /// Literals are never fixed and take EdmTypes.FromDataType of their parameter data type.
        /// Formulas use their return type and HasFixedType. Other expression kinds give null.
        /// </summary>
        private ODataQueryTranslator.OperandType DescribeOperand(SqlExpression expression, string defaultType)
        {
            ODataQueryTranslator.OperandType operand = null;
            if (expression is SqlFormulaColumn)
            {
                operand = new ODataQueryTranslator.OperandType();
                operand.DataType = this.GetFunctionReturnType((SqlFormulaColumn)expression);
                operand.IsFixed = HasFixedType((SqlFormulaColumn)expression);
            }
            else if ((expression is SqlGeneralColumn) && !(expression is SqlWildcardColumn))
            {
                operand = new ODataQueryTranslator.OperandType();
                operand.DataType = this.GetColumnDataType(((SqlGeneralColumn)expression).GetColumnName());
                operand.IsFixed = true;
            }
            else if (expression is SqlValueExpression)
            {
                operand = new ODataQueryTranslator.OperandType();
                operand.DataType = EdmTypes.FromDataType(((SqlValueExpression)expression)
                    .GetParameterDataType());
                operand.IsFixed = false;
            }

            return operand;
        }

        private double odataVersion = 3;
        private string lambdaOperator = "any";
        private string dateTimeFormat = "yyyy-MM-dd'T'HH:mm:ss";
        private string dateTimeOffsetFormat = "yyyy-MM-dd'T'HH:mm:ss.fffzzz";
        private string dateFormat = "yyyy-MM-dd";
        private string timeFormat = "HH:mm:ss";
        /// <summary>
        /// d chooses the select result in BuildSelect. "ExpandAll" expands a wildcard into every
        /// column. "UseStar" sends * when every column was named. Any other value, including the
        /// empty default, sends no select in that case.
        /// </summary>
        protected internal string d = "";
        /// <summary>
        /// An empty selectClause is what lets Translate build a select. Once it is set, later
        /// Translate calls keep it.
        /// </summary>
        private string selectClause = "";
        private string filterClause = "";
        private string orderByClause = "";
        private string expandClause = "";
        protected internal ODataQueryTranslator.ExpandOptions dev = new ODataQueryTranslator.ExpandOptions();
        /// <summary>
        /// The aggregate names that IsInList and IsAggregateFormula test against, taken from
        /// ODataDefaults.dcu.
        /// </summary>
        private string[] aggregateFunctions = ODataDefaults.dcu;
        private ODataQueryTranslator.CountMode countMode = ODataQueryTranslator.CountMode.calcNone;
        /// <summary>
        /// C is set by SetColumns and is read throughout without a null check, so SetColumns has to
        /// run before Translate.
        /// </summary>
        protected internal TableColumns C = null;
        /// <summary>
        /// Null means no column is routed to the tO hook.
        /// </summary>
        private SimpleList<string> customFilterColumns = null;
        /// <summary>
        /// Filled during Translate and read by GetApply and BuildOrderBy. Compute and Aggregate are
        /// overwritten only when new text exists, so values from an earlier Translate can remain.
        /// </summary>
        private ODataQueryTranslator.ApplyParts applyParts = new ODataQueryTranslator.ApplyParts();
        /// <summary>
        /// Shared by BuildFilter, CanSendWholeFilter, BuildCriteria and GetKeyPath. It is not
        /// replaced between calls.
        /// </summary>
        private ODataQueryTranslator.KeyPredicateBuilder keyLookup = new ODataQueryTranslator.KeyPredicateBuilder();
        private bool filterPushedDown = true;
        /// <summary>
        /// i is set by SetNavigationPath. An empty value means there is no navigation path.
        /// </summary>
        protected internal string i = "";
        /// <summary>
        /// a is set by SetTableKind and compared with "navigation_set" in BuildOrderByItem and
        /// BuildCriteria.
        /// </summary>
        protected internal string a = "";
        /// <summary>
        /// X is set by SetServerTimeZone and passed to literal formatting in K and to key
        /// formatting in GetKeyPath.
        /// </summary>
        protected internal string X = null;
        /// <summary>
        /// Set by SetApplyAggregate. It enables aggregate mode in Translate, HAVING in
        /// BuildHavingFilter and alias sorting in BuildOrderBy.
        /// </summary>
        protected internal bool dfb = false;
        /// <summary>
        /// Set by SetApplySearch. It lets computable formulas into the compute transformation.
        /// </summary>
        protected internal bool dfc = false;
        /// <summary>
        /// Set by SetConvertToGmt. It is passed to ODataLiterals.T through K and to key formatting.
        /// </summary>
        protected internal bool dfd = false;
        /// <summary>
        /// Set by SetIsNavigation. It switches on navigation handling in PlaceSelectedColumn and
        /// BuildCriteria, and BuildFilter nulls the key lookup when it is set.
        /// </summary>
        protected internal bool dfe = false;
        /// <summary>
        /// Set by SetUseGmt. It is passed as the last argument of ODataLiterals.T in K.
        /// </summary>
        protected internal bool dff = false;
        /// <summary>
        /// When set, a filter on a collection of complex types throws instead of being skipped.
        /// </summary>
        protected internal bool dfg = false;
        /// <summary>
        /// Set by PX and starts true. It lets LIKE become startswith, endswith, contains or
        /// substringof.
        /// </summary>
        protected internal bool dfh = true;
        /// <summary>
        /// Set by SetSupportsFormulas. It lets formulas into filter criteria.
        /// </summary>
        protected internal bool dfi = false;
        /// <summary>
        /// Starts true. When it is cleared, criteria on columns under a navigation path that
        /// ODataRequestBuilder.x rejects are skipped instead of prefixed.
        /// </summary>
        protected internal bool dfj = true;
        /// <summary>
        /// Set by SetSendWholeNavigationCriteria and passed to BuildKeyPath as the flag that sorts
        /// composite key segments.
        /// </summary>
        protected internal bool M = false;
        /// <summary>
        /// Set by SetSupportsGetOnKeyFilter. When it is false, GetKeyPath returns the empty string.
        /// </summary>
        protected internal bool dfk = true;
        /// <summary>
        /// The function names that NormalizeFunctionName accepts. The list holds OData names, plus
        /// the SQL spellings LEN, LOWER, UPPER and CHARINDEX that MapFunctionName renames. It also
        /// holds COUNT, which lets count formulas pass CanComputeFormula.
        /// </summary>
        public static string[] O = new string[]
        {
            "CAST",
            "CEILING",
            "CHARINDEX",
            "CONCAT",
            "CONTAINS",
            "COUNT",
            "DATE",
            "DAY",
            "ENDSWITH",
            "EXPR",
            "FLOOR",
            "FRACTIONALSECONDS",
            "GEO.DISTANCE",
            "GEO.INTERSECTS",
            "GEO.LENGTH",
            "HOUR",
            "INDEXOF",
            "ISOF",
            "LEN",
            "LENGTH",
            "LOWER",
            "MAXDATETIME",
            "MINDATETIME",
            "MINUTE",
            "MONTH",
            "NOW",
            "REPLACE",
            "ROUND",
            "SECOND",
            "STARTSWITH",
            "SUBSTRING",
            "SUBSTRINGOF",
            "TIME",
            "TRIM",
            "TOLOWER",
            "TOTALOFFSETMINUTES",
            "TOTALSECONDS",
            "TOUPPER",
            "UPPER",
            "YEAR"
        };
        public ODataQueryTranslator()
        {
        }

        /// <summary>
        /// One side of a comparison as BuildCriteria sees it. The members C, D, T and l used there
        /// come from TextSlot. DataType and IsCollection are filled from column extra info or
        /// formula return types.
        /// </summary>
        internal sealed class TypedOperand : TextSlot
        {
            public string DataType = "";
            public bool IsCollection = false;
            public TypedOperand()
            {
            }
        }

        /// <summary>
        /// m and b hold the $select and $filter text nested inside $expand. PlaceSelectedColumn and
        /// the expand pass of BuildCriteria write them, BuildSelect may clear m, and BuildExpand
        /// reads both.
        /// </summary>
        protected internal sealed class ExpandOptions
        {
            public TextBuilder m = new TextBuilder();
            public TextBuilder b = new TextBuilder();
            public ExpandOptions()
            {
            }
        }

        /// <summary>
        /// The type of an arithmetic operand. IsFixed marks a type that is not re-typed to match
        /// the other side.
        /// </summary>
        internal sealed class OperandType
        {
            public string DataType = null;
            public bool IsFixed = false;
            public OperandType()
            {
            }
        }

        /// <summary>
        /// The parts of the $apply string that GetApply assembles.
        /// </summary>
        protected internal sealed class ApplyParts
        {
            /// <summary>
            /// Aggregate is not checked, so aggregate text alone still counts as no transformation
            /// for BuildOrderByItem.
            /// </summary>
            public bool HasNoTransformations()
            {
                return this.Compute == null && this.Filter == null && this.GroupBy == null && this.Having == null;
            }

            public string Aggregate = null;
            public string Compute = null;
            public string Filter = null;
            public string GroupBy = null;
            public string Having = null;
            public ApplyParts()
            {
            }
        }

        /// <summary>
        /// Collects key equalities during filter building so that GetKeyPath can address a single
        /// entity.
        /// </summary>
        protected internal sealed class KeyPredicateBuilder
        {
            /// <summary>
            /// Counted only once, while the count is still 0. Keys whose internal name starts with
            /// "EvdeFen." are excluded.
            /// </summary>
            public void CountKeyColumns(ColumnInfo[] columns)
            {
                if (this.KeyColumnCount == 0)
                {
                    foreach (ColumnInfo column in columns)
                    {
                        if (column.GetIsKey() && (AL.IsNullOrEmpty(column.GetExtraInfo("other:internalcolumnname")) || !column.GetExtraInfo("other:internalcolumnname").StartsWith("EvdeFen.")))
                        {
                            this.KeyColumnCount++;
                        }
                    }
                }
            }

            /// <summary>
            /// Produces a key path only when KeyValues is non-empty, holds exactly KeyColumnCount
            /// entries, and that count equals MatchedKeyCount; otherwise it returns the empty
            /// string, not the resource path. An empty resourcePath is replaced by baseUrl and
            /// entitySet joined with one "/". A single key is written bare, as Orders(v). Several
            /// keys are written as name=value pairs, such as Orders(A=v1,B=v2), in cursor order, or
            /// with escaped names in sorted order when sortKeys is set.
            /// </summary>
            public string BuildKeyPath(string baseUrl, string entitySet, string resourcePath, string valueFormat, double version, bool formatFlag, string dateFormat, string dateTimeFormat, string dateTimeOffsetFormat, bool sortKeys)
            {
                if (AL.IsNullOrEmpty(resourcePath))
                {
                    resourcePath = baseUrl + (baseUrl.EndsWith("/") ? "" : "/") + entitySet;
                }

                TextBuilder keyPath = new TextBuilder();
                if (this.KeyValues != null && this.KeyValues.Size() > 0 && this.KeyValues.Size() == this.KeyColumnCount && this.KeyColumnCount == this.MatchedKeyCount)
                {
                    string[] sortedKeys = null;
                    if (sortKeys)
                    {
                        sortedKeys = new string[this.KeyValues.Size()];
                    }

                    int keyIndex = 0;
                    keyPath.Append(resourcePath).Append("(");
                    KeyCursor iterator = this.KeyValues.GetKeyCursor();
                    bool first = true;
                    while (iterator.MoveNext())
                    {
                        ColumnInfo column = (ColumnInfo)iterator.Key();
                        // Column metadata supplies the internal name and type. The name falls back
                        // to the column name, and the type to EdmTypes.FromDataType of the
                        // column's data type.
                        string dataType = column.GetExtraInfo("other:internaldatatype");
                        string name = column.GetExtraInfo("other:internalcolumnname");
                        if (AL.IsNullOrEmpty(name))
                        {
                            name = column.GetColumnName();
                        }

                        if (AL.IsNullOrEmpty(dataType))
                        {
                            dataType = EdmTypes.FromDataType(column.GetDataType());
                        }

                        if (this.KeyValues.Size() > 1)
                        {
                            if (!sortKeys)
                            {
                                keyPath.Append((first ? "" : ",")).Append(name).Append("=").Append(ODataLiterals
                                    .H(dataType, this.KeyValues.Get(column), version, "", formatFlag, dateFormat, dateTimeFormat, dateTimeOffsetFormat, valueFormat, true));
                            }
                            else
                            {
                                sortedKeys[keyIndex++] = AL.EscapeUrl(name) + "=" + ODataLiterals.H(dataType, this.KeyValues.Get(column), version, "", formatFlag, dateFormat, dateTimeFormat, dateTimeOffsetFormat, valueFormat, true);
                            }
                        }
                        else
                        {
                            keyPath.Append(ODataLiterals.H(dataType, this.KeyValues.Get(column), version, "", formatFlag, dateFormat, dateTimeFormat, dateTimeOffsetFormat, valueFormat, true));
                        }

                        first = false;
                    }

                    if (sortKeys)
                    {
                        // Ordinal sorting makes the segment order independent of the order in
                        // which the key table is iterated.
                        Array.Sort(sortedKeys, StringComparer.Ordinal);
                        for (int index = 0; index < sortedKeys.Length; index++)
                        {
                            keyPath.Append((index > 0 ? "," : "")).Append(sortedKeys[index]);
                        }
                    }

                    keyPath.Append(")");
                }

                return keyPath.ToString();
            }

            /// <summary>
            /// KeyColumnCount is counted once by CountKeyColumns. MatchedKeyCount grows with every
            /// recorded equality and is not reset in this class.
            /// </summary>
            public int KeyColumnCount = 0;
            public int MatchedKeyCount = 0;
            /// <summary>
            /// Null means the key lookup is off. BuildCriteria and BuildFilter set it to null, and
            /// nothing in this class creates a new table.
            /// </summary>
            public TypedHashtable<ColumnInfo, string> KeyValues = new TypedHashtable<ColumnInfo, string>();
            public KeyPredicateBuilder()
            {
            }
        }
    }
}

/*
 * Turns a parsed SQL select into an OData GET request and runs it. T reads connection properties
 * into the ODataQueryTranslator in ddq, then works out the entity set, navigation kind, target
 * URL, paging values and query options, and stores them as attributes on Input. It then runs an
 * ODataGetOperation with this object as the item sink. Receive holds each returned item back by
 * one, so ProcessResult sees the final item only after the run, with isLast true. Fields such as
 * nextPage, currentPage, rabbitHole and isFirstPage carry state between T, Receive, ProcessResult
 * and FollowRabbitHole. The next-page token is then handed to an OffsetPageProvider or a
 * NextLinkPageProvider.
 */
using System;
using EvdeFen.Sql;

namespace ceo190K {
    internal class ODataQueryHandler : ODataRequestBuilder, IOperation, IItemSink {
        /// <summary>
        /// Initialize(h) runs before T, and T reads base members such as Connection and Input
        /// without setting them itself.
        /// </summary>
        public void Run(OperationContext h) {
            Initialize(h);
            T(h);
        }
        public void T(OperationContext h) {
            // The translator is created only when the field is null, so a translator already
            // assigned to this protected field is kept and reconfigured.
            if (ddq == null)
                ddq = new ODataQueryTranslator();
            // An explicit ServiceUrl wins; otherwise the Input "url" attribute is used as the
            // service root.
            if (AL.IsNullOrEmpty(ServiceUrl))
                ServiceUrl = Input.GetAttribute("url");
            // The current value of dea is the default, so it changes only when the connection sets
            // SupportsFormulas.
            dea = Connection.BoolProperty("SupportsFormulas", dea);
            ddq.SetUseGmt(Connection.BoolProperty("UseGMT", false));
            // Either of the two property names turns on conversion to GMT.
            ddq.SetConvertToGmt(Connection.BoolProperty("convertdatetimetogmt", false) || Connection.BoolProperty("ConvertToGMT", false));
            ddq.SetDateFormat(DateFormat());
            ddq.SetDateTimeFormat(DateTimeFormat());
            ddq.SetDateTimeOffsetFormat(base.DateTimeOffsetFormat());
            ddq.SetServerTimeZone(ServerTimeZone);
            ddq.SetSupportsFormulas(dea);
            ddq.SetSendWholeNavigationCriteria(SendWholeNavigationCriteria);
            ddq.SetSupportsGetOnKeyFilter(Connection.BoolProperty("SupportsGetOnPKFilter", true));
            // A true ddx is kept; the UseClientSidePaging property is read only while ddx is
            // false.
            if (!ddx)
                ddx = Connection.BoolProperty("UseClientSidePaging", false);
            bool isNavigation = false;
            // The context must hold a SqlParser under "query"; any other object type makes this
            // cast throw.
            parser = (SqlParser)h.GetObject("query");
            TableInfo table = QueryHelpers.FindTable(h, parser.GetSelect().GetTableName(), true);
            String entitySet = null;
            // A non-empty ddt overrides the table name as the entity set; either value is written
            // to Input and kept in entitySet for GetKeyPath below.
            if (AL.IsNullOrEmpty(ddt))
                Input.SetAttribute("entityset", entitySet = table.GetTableName());
            else
                Input.SetAttribute("entityset", entitySet = ddt);
            ColumnInfo[] columns = QueryHelpers.GetColumns(h, parser.GetSelect().GetTable().GetCatalog(), parser.GetSelect().GetTable().GetSchema(), parser.GetSelect().GetTableName());
            // The TableKind check ignores case here. Both navigation kinds switch off UseIdUrl, so
            // the "id" branch below can never be taken for a navigation table.
            if (AL.EqualsIgnoreCase(table.GetExtraInfo("other:TableKind"), "navigation_set") || AL.EqualsIgnoreCase(table.GetExtraInfo("other:TableKind"), "navigation_single")) {
                isNavigation = true;
                UseIdUrl = false;
            }
            ddq.SetLambdaOperator(Connection.GetConnectionProperty("CollectionFilterMode"));
            ddq.SetColumns(QueryHelpers.GetTableColumns(h, parser.GetSelect().GetTable().GetCatalog(), parser.GetSelect().GetTable().GetSchema(), parser.GetSelect().GetTableName()));
            ddq.SetODataVersion(ODataVersionNumber() + "");
            ddq.SetApplyAggregate(ODataDefaults.AppliesAggregate(Connection, ServiceUrl));
            ddq.SetApplySearch(ODataDefaults.AppliesSearch(Connection, ServiceUrl));
            Input.SetAttribute("useidurl", "" + UseIdUrl);
            string kind = "Collection";
            bool parentIsSingle = false;
            if (!isNavigation) {
                // This comparison is case-sensitive. An empty TableKind or exactly "EntitySet"
                // gives "EntitySet"; any other value gives "Singleton".
                kind = AL.IsNullOrEmpty(table.GetExtraInfo("other:TableKind")) || "EntitySet".Equals(table.GetExtraInfo("other:TableKind")) ? "EntitySet" : "Singleton";
                Input.SetAttribute("parentType", kind);
            }
            bool hasUrl = false;
            bool parentFiltered = false;
            Input.SetAttribute("urltype", "search");
            // A key URL applies only when the context has an "id" input and UseIdUrl is still
            // true. It clears ddx, ddu, U and l, so no paging, orderby, top or skip is added later
            // from those flags.
            if (!AL.IsNullOrEmpty(h.GetInput("id")) && UseIdUrl) {
                Input.SetAttribute("url", h.GetInput("id"));
                Input.SetAttribute("urltype", "id");
                hasUrl = true;
                ddx = false;
                ddu = false;
                U = false;
                l = false;
            } else {
                if (isNavigation) {
                    ddq.SetIsNavigation(true);
                    ddq.SetTableKind(table.GetExtraInfo("other:TableKind"));
                    // Inside a navigation, kind becomes "Collection" for navigation_set and
                    // "Entity" otherwise. The isEntity and keepQueryOptions checks below read this
                    // value.
                    kind = "navigation_set".Equals(table.GetExtraInfo("other:TableKind")) ? "Collection" : "Entity";
                    Input.SetAttribute("navigationType", kind);
                    parentIsSingle = AL.ParseBool(table.GetExtraInfo("other:ParentIsSingle"), false);
                    // When the parent is not single, parentType is always EntitySet. Otherwise it
                    // follows the navigation kind.
                    if (!parentIsSingle)
                        Input.SetAttribute("parentType", "EntitySet");
                    else
                        Input.SetAttribute("parentType", kind.Equals("Collection") ? "EntitySet" : "Singleton");
                    // One result sets both flags. True means ApplyParentFilter has already written
                    // a parent-based url, tablehref and entityset to Input.
                    hasUrl = parentFiltered = ApplyParentFilter(h, Input, table, columns, parser.GetSelect());
                    if (!parentFiltered && !parentIsSingle) {
                        String tableHref = table.GetExtraInfo("other:TableHref");
                        // The navigation path is the last segment of TableHref, so
                        // "Customers(1)/Orders" gives "Orders". With no '/', LastIndexOf is -1 and
                        // the whole string is used.
                        ddq.SetNavigationPath(StringHelpers.Substring(tableHref, tableHref.LastIndexOf('/') + 1));
                        SetParentIds(columns, Input);
                    }
                }
            }
            // Only the values "Entity" and "Singleton" count here. kind is otherwise set to
            // "Singleton" for a single entity, which matches the second string.
            bool isEntity = kind.Equals("Entity") || kind.Equals("Singleton");
            // Traced by case. A non-navigation table keeps its options only when it is not an
            // entity, so a Singleton drops them. A navigation without a parent filter keeps them
            // only when ParentIsSingle is false. A parent-filtered navigation keeps them only when
            // kind is "Collection".
            bool keepQueryOptions = (parentFiltered || isNavigation || !isEntity)
                && (parentFiltered || !isNavigation || !AL.ParseBool(table.GetExtraInfo("other:ParentIsSingle"), false))
                && (!parentFiltered || !isEntity);
            // Dropping the options clears all four flags. As a result no orderby, top or skip is
            // written, and the PageSize block below is skipped.
            if (!keepQueryOptions) {
                ddu = false;
                U = false;
                l = false;
                ddx = false;
            }
            // Every ddq getter used below (GetKeyPath, GetCountOption, GetApply, GetSelect,
            // GetFilter, GetOrderBy, GetExpand) is called only after this Translate.
            ddq.Translate(parser.GetSelect());
            // MapColumns adds elementmap, rename and collections attributes to Input.
            MapColumns(Input, columns, isNavigation);
            String idUrl = ddq.GetKeyPath(ServiceUrl, entitySet, table.GetExtraInfo("other:TableHref"));
            String countMode = ddq.GetCountOption();
            // CountOnly is compared without case here. It turns off select, orderby, skip and top,
            // and blanks idUrl so the key-URL path below cannot be chosen.
            if (AL.EqualsIgnoreCase(countMode, "CountOnly")) {
                base.IncludeSelect = false;
                ddu = false;
                l = false;
                U = false;
                if (!AL.IsNullOrEmpty(idUrl))
                    idUrl = "";
            }
            // The "pageprovider" object decides the paging style. The is-checks below are false
            // when it is null.
            INextPageSink pageProvider = (INextPageSink)h.GetObject("pageprovider");
            pageIndex = 0;
            // A top value is sent only when the query has a LIMIT, top is allowed, ddq.IsFilterPushedDown() holds
            // and the table is not a navigation. Otherwise limit stays 0 and later checks treat it
            // as unlimited.
            limit = U && ddq.IsFilterPushedDown() && !isNavigation && parser.GetSelect().GetLimit() > -1 ? parser.GetSelect().GetLimit() : 0;
            int pageSize = -1;
            String apply = ddq.GetApply();
            // The key URL is used only when there is no $apply, s is true, GetKeyPath gave a path,
            // ddr is empty and urltype is still "search". An "id" or direct URL chosen earlier
            // therefore wins.
            bool useIdUrl = AL.IsNullOrEmpty(apply) && s && !AL.IsNullOrEmpty(idUrl) && AL.IsNullOrEmpty(ddr) && "search".Equals(Input.GetAttribute("urltype"));
            // Paging from the PageSize property (default 1000) applies only when ddx is set and no
            // key URL is used. deb is reset to 0 so the first page starts at offset 0.
            if (ddx && !useIdUrl) {
                pageSize = Connection.G("PageSize", 1000);
                deb = 0;
                if (pageProvider is OffsetPageProvider) {
                    usesPageProvider = true;
                    // With an OffsetPageProvider and no rows@next token, the provider is called
                    // with Q, r and UM and T returns before any request is built. Only a later
                    // call that carries rows@next reaches the request.
                    if (AL.IsNullOrEmpty(h.GetInput("rows@next"))) {
                        ((OffsetPageProvider)pageProvider).Q(false);
                        ((OffsetPageProvider)pageProvider).r(pageSize);
                        ((OffsetPageProvider)pageProvider).UM("foo");
                        return;
                    } else {
                        int[] offsetOut = new int[1];
                        // OffsetPageProvider.W parses the page token into a start offset (returned) and a page
                        // size (written to offsetOut[0]), so both deb and pageSize come from the
                        // same token.
                        deb = OffsetPageProvider.W(h.GetInput("rows@next"), offsetOut);
                        pageSize = offsetOut[0];
                    }
                }
            }
            // A directurl input overrides url and sets urltype to "direct", unless a urltype input
            // is also given.
            if (!AL.IsNullOrEmpty(h.GetInput("directurl"))) {
                Input.SetAttribute("directurl", h.GetInput("directurl"));
                Input.SetAttribute("url", h.GetInput("directurl"));
                Input.SetAttribute("urltype", "direct");
                if (!AL.IsNullOrEmpty(h.GetInput("urltype")))
                    Input.SetAttribute("urltype", h.GetInput("urltype"));
                hasUrl = true;
            }
            // Next-page tokens for other providers may carry a "N|" page-index prefix, but not
            // when they start with "rabbithole=" or "cdataoffset=". For example "3|next" sets
            // pageIndex 3 and leaves "next".
            if (!AL.IsNullOrEmpty(h.GetInput("rows@next")) && !(pageProvider is OffsetPageProvider)) {
                String nextRows = h.GetInput("rows@next");
                pageIndex = 0;
                if (limit > 0)
                    PageCut = true;
                if (!nextRows.StartsWith("rabbithole=") && !nextRows.StartsWith("cdataoffset=") && nextRows.IndexOf("|") > -1) {
                    pageIndex = AL.ToInt(StringHelpers.Substring(nextRows, 0, nextRows.IndexOf("|")));
                    nextRows = StringHelpers.Substring(nextRows, nextRows.IndexOf("|") + 1);
                }
                // "cdataoffset=" is 12 characters, so "cdataoffset=40" gives deb 40. An unparsable
                // number gives 0.
                if (nextRows.IndexOf("cdataoffset=") > -1)
                    deb = AL.ParseInt(StringHelpers.Substring(nextRows, 12), 0);
                else {
                    // Any other token is treated as a URL, and a "rabbithole=" prefix is split
                    // apart in SetDirectUrl.
                    SetDirectUrl(nextRows);
                    hasUrl = true;
                }
            }
            // nextOffset starts one past deb, so deb -1 gives 0 and deb 40 gives 41. It is
            // post-incremented each time a "cdataoffset=" token is built.
            nextOffset = deb + 1;
            SimpleList<ColumnInfo> keyColumns = new SimpleList<ColumnInfo>();
            // Key names and types are collected only when UseIdUrl is false, skipping the
            // "EvdeFen.Id" column. Both lists are comma-joined in column order, so two keys A and
            // B give "A,B".
            if (!UseIdUrl) {
                TextBuilder keyNames = new TextBuilder();
                TextBuilder keyTypes = new TextBuilder();
                foreach (ColumnInfo column in columns) {
                    String columnName = ODataRequestBuilder.m(column);
                    if (column.GetIsKey() && !columnName.Equals("EvdeFen.Id")) {
                        if (keyNames.Length() > 0) {
                            keyNames.Append(",");
                            keyTypes.Append(",");
                        }
                        keyNames.Append(columnName);
                        keyTypes.Append(ODataRequestBuilder.Q(column.GetDataType()));
                        keyColumns.Add(column);
                    }
                }
                Input.SetAttribute("useidurl", "false");
                Input.SetAttribute("keynames", keyNames.ToString());
                Input.SetAttribute("keytypes", keyTypes.ToString());
            }
            // Query-option attributes are built only when no direct URL is set, either from the
            // input or from a next-page token.
            if (AL.IsNullOrEmpty(Input.GetAttribute("directurl"))) {
                String select = ddq.GetSelect();
                if (limit > 0) {
                    if (U) {
                        // When ddv is positive and smaller than the limit, it caps the page. For
                        // example limit 5000 with ddv 1000 sends top=1000, and PageCut marks that more
                        // pages may follow.
                        Input.SetAttribute("top", ("" + (limit > ddv && ddv > 0 ? ddv : limit)));
                        PageCut = true;
                    }
                }
                // A paging page size replaces any top set from the LIMIT. For example, limit 5000
                // with pageSize 1000 sends top=1000.
                if (pageSize > -1 && U)
                    Input.SetAttribute("top", ("" + pageSize));
                // deb above -1 comes from paging or a token. Otherwise skip comes from the
                // statement OFFSET, or is empty when the statement has none.
                if (deb > -1 && l)
                    Input.SetAttribute("skip", ("" + deb));
                else {
                    if (l)
                        Input.SetAttribute("skip", (parser.GetSelect().GetOffset() <= -1 ? "" : parser.GetSelect().GetOffset() + ""));
                }
                // Missing key columns are appended to an explicit select list (one without '*').
                // The check is a substring match: with select "OrderId", a key named "Id" counts
                // as present and is not added. For navigation tables, a key is added only when
                // parentFiltered differs from ODataRequestBuilder.x for that key.
                if (!AL.IsNullOrEmpty(select) && select.IndexOf('*') == -1) {
                    ICursor<ColumnInfo> keys = keyColumns.GetCursor();
                    try {
                        while (keys.MoveNext()) {
                            ColumnInfo keyColumn = keys.Current;
                            String columnName = ODataRequestBuilder.m(keyColumn);
                            if (select.IndexOf(columnName) == -1)
                                if (!isNavigation || parentFiltered != ODataRequestBuilder.x(keyColumn))
                                    select += "," + columnName;
                        }
                    } finally {
                        if (keys != null)
                            ((IDisposable)keys).Dispose();
                    }
                }
                // With $apply present, select is dropped, and s false also blanks the filter
                // below.
                if (!AL.IsNullOrEmpty(apply)) {
                    base.IncludeSelect = false;
                    s = false;
                }
                // A key-URL request targets idUrl directly. The filter is dropped, and when ddx is
                // set the top and skip attributes are removed and ddx is cleared.
                if (useIdUrl) {
                    Input.SetAttribute("urltype", "id");
                    Input.SetAttribute("url", idUrl);
                    s = false;
                    if (ddx) {
                        Input.nP("top");
                        Input.nP("skip");
                        ddx = false;
                    }
                }
                Input.SetAttribute("select", (base.IncludeSelect ? select : ""));
                Input.SetAttribute("filter", (s ? ddq.GetFilter() : ""));
                Input.SetAttribute("apply", apply);
                // orderby is sent when ddu is set or an $apply is present, even after ddu was
                // cleared.
                Input.SetAttribute("orderby", ((ddu || !AL.IsNullOrEmpty(apply)) ? ddq.GetOrderBy() : ""));
                if (countMode.Equals("CountOnly"))
                    ddx = false;
                Input.SetAttribute("count", countMode);
            }
            if (!AL.IsNullOrEmpty(h.GetInput("QueryOptions")))
                Input.SetAttribute("customqueryoptions", h.GetInput("QueryOptions"));
            // Without a URL so far, a non-empty v supplies a preset tablehref, with url taken from
            // ddr and urltype from dds.
            if (!hasUrl && !AL.IsNullOrEmpty(v)) {
                Input.SetAttribute("tablehref", v);
                Input.SetAttribute("url", ddr);
                Input.SetAttribute("urltype", dds);
            } else {
                String tableHref = table.GetExtraInfo("other:TableHref");
                if (!isNavigation) {
                    Input.SetAttribute("kind", table.GetExtraInfo("other:TableKind"));
                } else {
                    // Without $apply, navigation kind maps to EntitySet or Singleton. With a
                    // non-single parent, the last href segment is stripped, so
                    // "Customers(1)/Orders" leaves "Customers(1)" as tableHref.
                    if (AL.IsNullOrEmpty(Input.GetAttribute("apply"))) {
                        Input.SetAttribute("kind", AL.EqualsIgnoreCase(table.GetExtraInfo("other:TableKind"), "navigation_set") ? "EntitySet" : "Singleton");
                        if (!parentIsSingle) {
                            if (!parentFiltered) {
                                Input.SetAttribute("expand", ddq.GetExpand());
                                // pushonnavigation is set only when there is no URL yet or the
                                // current URL already carries $expand=.
                                if (!hasUrl || Input.GetAttribute("url").Contains("$expand=")) {
                                    ddy = StringHelpers.Substring(tableHref, tableHref.LastIndexOf('/') + 1);
                                    Input.SetAttribute("pushonnavigation", ddy);
                                }
                            } else
                                Input.SetAttribute("parentType", "navigation_set".Equals(table.GetExtraInfo("other:TableKind")) ? "EntitySet" : "Singleton");
                            tableHref = StringHelpers.Substring(tableHref, 0, tableHref.LastIndexOf('/'));
                        }
                    } else if (!AL.IsNullOrEmpty(tableHref)) {
                        // With $apply, the href is split the same way: ddy gets the last segment
                        // and tableHref keeps the rest.
                        ddy = StringHelpers.Substring(tableHref, tableHref.LastIndexOf('/') + 1);
                        tableHref = StringHelpers.Substring(tableHref, 0, tableHref.LastIndexOf("/"));
                    }
                }
                // Fallback order for the href: TableHref, then the "tablehref" input, then
                // ServiceUrl joined directly to the URL-escaped table name.
                if (AL.IsNullOrEmpty(tableHref)) {
                    tableHref = h.GetInput("tablehref");
                    if (AL.IsNullOrEmpty(tableHref))
                        tableHref = ServiceUrl + AL.EscapeUrl(parser.GetSelect().GetTableName());
                }
                // After a parent filter, the url and tablehref that ApplyParentFilter wrote are
                // kept. Otherwise a "search" urltype becomes "entityhref" pointing at the table
                // href.
                if (!parentFiltered) {
                    if (Input.GetAttribute("urltype").Equals("search")) {
                        Input.SetAttribute("url", tableHref);
                        Input.SetAttribute("urltype", "entityhref");
                        Input.SetAttribute("tablename", parser.GetSelect().GetTableName());
                    }
                    Input.SetAttribute("tablehref", tableHref);
                }
            }
            // m(table) adds the lowercased names of Edm.DateTime columns to p, but only when
            // ServerTimeZone is set.
            m(table);
            if (!AL.IsNullOrEmpty(Q))
                Input.SetAttribute("parenttype", Q);
            SetODataVersion(Input);
            SetFormat(Input, table);
            // Reflect values go into j, the same table that ApplyParentFilter fills through
            // CollectParentKeys.
            CollectReflectValues(columns, "other:reflectvalue", h, parser.GetSelect().GetCriteria(), j);
            columnMap = o(columns, isNavigation);
            Input.SetAttribute("useidurl", "" + UseIdUrl);
            // m() is empty here. An override runs after every Input attribute is set and just
            // before the request.
            m();
            // This object is passed as the sink. Because Receive holds back the latest item, that
            // item is processed only on the next line.
            h.Run(new ODataGetOperation(), Input, this);
            ProcessResult(lastResult, true);
            // keepPaging comes from a meta:keeppaging value on the first item. A relative token is
            // resolved against ServiceUrl. The bare "cdataoffset" becomes
            // "pageSize|cdataoffset=deb+pageSize", so pageSize 1000 and deb 0 give
            // "1000|cdataoffset=1000".
            if (keepPaging) {
                if (!AL.IsNullOrEmpty(nextPage) && !nextPage.StartsWith("http")) {
                    if (nextPage.StartsWith("rabbithole=")) {
                        nextPage = ResolveRabbitHole(ServiceUrl, nextPage);
                    } else if (nextPage.Equals("cdataoffset")) {
                        nextPage = "" + pageSize + "|cdataoffset=" + (deb + pageSize);
                    } else {
                        nextPage = ResolveUrl(ServiceUrl, nextPage);
                    }
                }
                // An offset provider always receives "cdataoffset=" plus nextOffset, which is then
                // incremented. Before that, any pending "rabbithole=" chain is followed.
                if (pageProvider is OffsetPageProvider) {
                    if (!AL.IsNullOrEmpty(nextPage) && nextPage.StartsWith("rabbithole="))
                        FollowRabbitHole();
                    ((OffsetPageProvider)pageProvider).UM("cdataoffset=" + (nextOffset++));
                } else
                    ((NextLinkPageProvider)pageProvider).UM(nextPage);
            } else {
                // Without keepPaging, the provider is told about currentPage only when the offset
                // paging path set usesPageProvider.
                if (!AL.IsNullOrEmpty(currentPage) && usesPageProvider) {
                    if (pageProvider is OffsetPageProvider) {
                        if (!AL.IsNullOrEmpty(nextPage) && nextPage.StartsWith("rabbithole="))
                            FollowRabbitHole();
                        ((OffsetPageProvider)pageProvider).UM(currentPage);
                    } else
                        ((NextLinkPageProvider)pageProvider).UM(currentPage);
                }
            }
        }
        public virtual void m() {
        }
        /// <summary>
        /// The next page becomes the direct URL and nextPage is cleared. If a rabbitHole remainder
        /// exists and the URL has no $expand, one more GET runs through Context into Receive. When
        /// that run leaves no next page, the remainder becomes nextPage.
        /// </summary>
        private void FollowRabbitHole() {
            if (!AL.IsNullOrEmpty(nextPage)) {
                String url = SetDirectUrl(nextPage);
                nextPage = "";
                if (!AL.IsNullOrEmpty(rabbitHole) && !url.Contains("$expand")) {
                    Context.Run(new ODataGetOperation(), Input, this);
                    if (AL.IsNullOrEmpty(nextPage))
                        nextPage = rabbitHole;
                }
            }
        }
        /// <summary>
        /// "rabbithole=" is 11 characters, so "rabbithole=A|B" sets url "A" and rabbitHole
        /// "rabbithole=B". Without '|', only the prefix is removed. A URL without $expand= also
        /// removes the navigation attributes and clears ddy.
        /// </summary>
        private String SetDirectUrl(String url) {
            if (url.StartsWith("rabbithole=")) {
                if (url.IndexOf("|") > -1) {
                    url = StringHelpers.Substring(url, 11);
                    rabbitHole = "rabbithole=" + StringHelpers.Substring(url, url.IndexOf('|') + 1);
                    url = StringHelpers.Substring(url, 0, url.IndexOf('|'));
                } else
                    url = StringHelpers.Substring(url, 11);
            }
            if (!url.Contains("$expand=")) {
                Input.nP("pushonnavigation");
                Input.nP("parentType");
                Input.nP("navigationType");
                ddy = "";
            }
            Input.SetAttribute("url", url);
            Input.SetAttribute("directurl", url);
            Input.SetAttribute("urltype", "direct");
            return url;
        }
        /// <summary>
        /// Element-map indexes continue after any entries already on parameters. Navigation key
        /// columns that have both internalcolumnname and parententityset map that path to the
        /// column name. Other columns with iscollection true are comma-joined into collections,
        /// preferring the internal name. Names containing '[' or ']' are also added as renamepath
        /// with a lowercased rename.
        /// </summary>
        private static void MapColumns(OperationItem parameters, ColumnInfo[] columns, bool isNavigation) {
            TextBuilder collections = new TextBuilder();
            int index = parameters.CountIndexed("elementmap:path");
            foreach (ColumnInfo column in columns) {
                if (isNavigation && column.GetIsKey()) {
                    if (!AL.IsNullOrEmpty(column.GetExtraInfo("other:internalcolumnname")) && !AL.IsNullOrEmpty(column.GetExtraInfo("other:parententityset"))) {
                        parameters.SetIndexed("elementmap:path", column.GetExtraInfo("other:internalcolumnname"), index);
                        parameters.SetIndexed("elementmap:name", column.GetColumnName(), index);
                        index++;
                    }
                } else {
                    if (AL.ParseBool(column.GetExtraInfo("other:iscollection"), false)) {
                        String name = column.GetColumnName();
                        if (!AL.IsNullOrEmpty(column.GetExtraInfo("other:internalcolumnname")))
                            name = column.GetExtraInfo("other:internalcolumnname");
                        collections.Append((collections.Length() > 0 ? "," : "") + name);
                    }
                }
                if (column.GetColumnName().IndexOf('[') > -1 || column.GetColumnName().IndexOf(']') > -1) {
                    parameters.AddIndexed("renamepath", column.GetColumnName());
                    parameters.AddIndexed("rename", column.GetColumnName().ToLower());
                }
            }
            parameters.SetAttribute("collections", collections.ToString());
        }
        /// <summary>
        /// Returns true only when the parent filter could not be resolved directly and base.l built
        /// a parent URL. UseIdUrl is cleared for that call and restored only on success, so on failure
        /// it stays false.
        /// </summary>
        private bool ApplyParentFilter(OperationContext query, OperationItem parameters, TableInfo table, ColumnInfo[] columns, SqlQueryStatement statement) {
            TypedHashtable<String, ODataColumn> filters = new TypedHashtable<String, ODataColumn>();
            String tableHref = table.GetExtraInfo("other:TableHref");
            // entitySet is the last href segment and is written to Input only on success.
            String entitySet = StringHelpers.Substring(tableHref, tableHref.LastIndexOf('/') + 1);
            String parentName = null;
            // Without TableParentName, the parent is the second-to-last href segment, so "A/B/C"
            // gives "B".
            bool noParentName = AL.IsNullOrEmpty(table.GetExtraInfo("other:TableParentName"));
            if (!noParentName)
                parentName = table.GetExtraInfo("other:TableParentName");
            else {
                parentName = StringHelpers.Substring(tableHref, 0, tableHref.LastIndexOf('/'));
                parentName = StringHelpers.Substring(parentName, parentName.LastIndexOf('/') + 1);
            }
            // Only a false result from ODataRequestBuilder.N leads to building a parent URL. The
            // filters table is passed on to base.l.
            bool resolved = ODataRequestBuilder.N(columns, Connection, filters, statement, AL.ParseBool(table.GetExtraInfo("other:ParentIsSingle"), false));
            if (!resolved) {
                bool useIdUrl = UseIdUrl;
                UseIdUrl = false;
                String url = base.l(filters, QueryHelpers.FindTable(query, parentName, false), ODataVersionNumber(), false, query.Input(), "");
                if (!AL.IsNullOrEmpty(url)) {
                    // Parent keys are copied into j only when a URL was built.
                    CollectParentKeys(columns, this.j, query.Input());
                    UseIdUrl = useIdUrl;
                    Input.SetAttribute("url", url);
                    Input.SetAttribute("tablehref", url);
                    Input.SetAttribute("entityset", entitySet);
                    Input.SetAttribute("urltype", "search");
                    return true;
                } else
                    return false;
            } else
                return false;
        }
        /// <summary>
        /// The description is always empty.
        /// </summary>
        public String Describe() {
            return "";
        }
        /// <summary>
        /// Each column for which ODataRequestBuilder.x holds is stored as "parentid:" plus its
        /// internal column name, with the column name as the value.
        /// </summary>
        private static void SetParentIds(ColumnInfo[] columns, OperationItem parameters) {
            foreach (ColumnInfo column in columns) {
                if (ODataRequestBuilder.x(column))
                    parameters.SetAttribute("parentid:" + column.GetExtraInfo("other:internalcolumnname"), column.GetColumnName());
            }
        }
        /// <summary>
        /// Only key columns for which x holds are read, using the column name as the attribute
        /// name. Empty values are skipped.
        /// </summary>
        private static void CollectParentKeys(ColumnInfo[] columns, TypedHashtable<String, String> values, OperationItem parameters) {
            foreach (ColumnInfo column in columns) {
                if (column.GetIsKey() && ODataRequestBuilder.x(column)) {
                    String value = parameters.GetAttribute(column.GetColumnName());
                    if (!AL.IsNullOrEmpty(value))
                        values.Put(column.GetColumnName(), value);
                }
            }
        }
        /// <summary>
        /// The column's property must parse as true. A context input with the column name wins and
        /// is stored even when empty, since only null is checked. Otherwise a non-empty value from
        /// the criteria is stored.
        /// </summary>
        private static void CollectReflectValues(ColumnInfo[] columns, String property, OperationContext query, SqlConditionNode criteria, TypedHashtable<String, String> values) {
            foreach (ColumnInfo column in columns) {
                if (!AL.IsNullOrEmpty(column.GetExtraInfo(property)) && AL.ParseBool(column.GetExtraInfo(property), false)) {
                    if (query.GetInput(column.GetColumnName()) != null)
                        values.Put(column.GetColumnName(), query.GetInput(column.GetColumnName()));
                    else if (criteria != null) {
                        String value = QueryHelpers.ColumnValue(criteria, column.GetColumnName());
                        if (!AL.IsNullOrEmpty(value))
                            values.Put(column.GetColumnName(), value);
                    }
                }
            }
        }
        /// <summary>
        /// p is only appended to, so each call with ServerTimeZone set adds every matching column
        /// again. A column qualifies when its data type is 6 and its internal type is
        /// "Edm.DateTime".
        /// </summary>
        protected internal virtual void m(TableInfo h) {
            if (!AL.IsNullOrEmpty(ServerTimeZone)) {
                TableColumns columns = QueryHelpers.GetTableColumns(Context, h.GetCatalogName(), h.GetSchemaName(), h.GetTableName());
                for (int index = 0; index < columns.B(); index++) {
                    ColumnInfo column = columns.N(index);
                    if (column.GetDataType() == 6 && "Edm.DateTime".Equals(column.GetExtraInfo("other:internaldatatype")))
                        p.Add(column.GetColumnName().ToLower());
                }
            }
        }
        /// <summary>
        /// The held item is processed with isLast false before the new one is stored. On the first
        /// call lastResult is null, so nothing is processed.
        /// </summary>
        public virtual void Receive(OperationItem h) {
            ProcessResult(lastResult, false);
            lastResult = h;
        }
        private void ProcessResult(OperationItem result, bool isLast) {
            if (result == null)
                return;
            // On the first page, a positional result without "count" gets one copied from
            // "odata:count", and aggregate aliases are applied from the statement's columns.
            if (isFirstPage && parser != null && result.IsPositional()) {
                OrderedNameMap values = (OrderedNameMap)result.Places();
                if (values.ContainsKey("odata:count") && !values.ContainsKey("count"))
                    values.Put("count", values.Get("odata:count"));
                QueryHelpers.ApplyAggregateAliases(result, parser.GetStatement().GetColumns());
            }
            // pageIndex and currentPage are updated for every item, including the one that only
            // carries meta:keeppaging.
            pageIndex++;
            currentPage = nextPage;
            // A meta:keeppaging value on the first item is stored as nextPage and nothing else
            // happens. In that case base.i is not called and isFirstPage stays true.
            if (isFirstPage && !AL.IsNullOrEmpty(result.GetAttribute("meta:keeppaging"))) {
                keepPaging = true;
                nextPage = result.GetAttribute("meta:keeppaging");
            } else {
                // nextPage is recomputed only for positional results, and only while it is empty
                // or a rabbitHole remainder is pending.
                if ((AL.IsNullOrEmpty(nextPage) || !AL.IsNullOrEmpty(rabbitHole)) && result.IsPositional()) {
                    ObjectList rows = (ObjectList)result.Row();
                    if (ddw)
                        nextPage = ODataRequestBuilder.L(result, Input);
                    else {
                        if (result.Places().ContainsKey("meta:nextpage")) {
                            String link = result.GetAttribute("meta:nextpage");
                            // A new link is chained in front of the pending remainder: link "L"
                            // with rabbitHole "rabbithole=R" gives "rabbithole=L|R". A link that
                            // already has the prefix loses it first.
                            if (!AL.IsNullOrEmpty(rabbitHole) && !AL.IsNullOrEmpty(link))
                                nextPage = "rabbithole=" + (link.StartsWith("rabbithole=") ? StringHelpers.Substring(link, 11) : link) + "|" + StringHelpers.Substring(rabbitHole, 11);
                            else if (!AL.IsNullOrEmpty(link))
                                nextPage = link;
                            else if (!AL.IsNullOrEmpty(rabbitHole))
                                nextPage = rabbitHole;
                        } else {
                            if (!AL.IsNullOrEmpty(rabbitHole))
                                nextPage = rabbitHole;
                        }
                    }
                    if (!AL.IsNullOrEmpty(nextPage) && !nextPage.StartsWith("http")) {
                        if (nextPage.StartsWith("rabbithole=")) {
                            nextPage = ResolveRabbitHole(ServiceUrl, nextPage);
                        } else {
                            nextPage = ResolveUrl(ServiceUrl, nextPage);
                        }
                    }
                    currentPage = nextPage;
                }
                // When ddx is set, the offset token replaces any link-based currentPage and
                // advances nextOffset.
                if (ddx)
                    currentPage = "cdataoffset=" + (nextOffset++);
                i(result, isLast, columnMap, ddy, currentPage, pageIndex, !usesPageProvider, limit, this.j, p);
                // isFirstPage is cleared only after an item has reached base.i.
                isFirstPage = false;
            }
        }
        /// <summary>
        /// Each '|'-separated part is resolved separately, and the first part loses its
        /// 11-character prefix. A single part returns as a plain resolved URL, because the prefix
        /// is removed again when no '|' remains.
        /// </summary>
        private String ResolveRabbitHole(string baseUrl, string link) {
            String[] parts = AL.Split(link, true, '|');
            parts[0] = parts[0].Substring(11);
            TextBuilder result = new TextBuilder();
            foreach (String part in parts) {
                result.Append(result.Length() > 0 ? "|" : "rabbithole=").Append(ResolveUrl(baseUrl, part));
            }
            if (result.IndexOf("|") == -1)
                result.Replace(0, 11, "");
            return result.ToString();
        }
        /// <summary>
        /// Links that start with "http" (any case), or any link when baseUrl is null, return
        /// unchanged. Otherwise a leading '/' is dropped and base and link are joined with one '/'.
        /// With a base whose path is "svc/", basePath becomes "svc/", so link "svc/Orders" joins as
        /// base plus "Orders" and the path is not repeated.
        /// </summary>
        private static String ResolveUrl(String baseUrl, String link) {
            if (!(link.ToLower().StartsWith("http")) && baseUrl != null) {
                if (link.IndexOf('/') == 0)
                    link = StringHelpers.Substring(link, 1);
                String url = (baseUrl.EndsWith("/") ? baseUrl : baseUrl + "/") + link;
                String basePath = null;
                if (baseUrl.StartsWith("https"))
                    basePath = StringHelpers.Substring(baseUrl, 8);
                else
                    basePath = StringHelpers.Substring(baseUrl, 7);
                if (basePath.IndexOf('/') > -1 && basePath.IndexOf('/') < basePath.Length - 1) {
                    basePath = StringHelpers.Substring(basePath, basePath.IndexOf('/') + 1);
                    if (link.StartsWith(basePath))
                        url = (baseUrl.EndsWith("/") ? baseUrl : baseUrl + "/") + StringHelpers.Substring(link, basePath.Length);
                }
                return url;
            } else {
                return link;
            }
        }
        /// <summary>
        /// Created lazily in T unless already assigned.
        /// </summary>
        protected internal ODataQueryTranslator ddq = null;
        protected internal String ddr = "";
        protected internal String dds = "";
        protected internal String v = "";
        protected internal String ddt = "";
        protected internal String Q = "";
        /// <summary>
        /// Defaults to true. When ddu is false, orderby is empty unless $apply is present.
        /// </summary>
        protected internal bool ddu = true;
        /// <summary>
        /// U gates the LIMIT-based top and the page-size top; clearing it keeps limit at 0.
        /// </summary>
        protected internal bool U = true;
        /// <summary>
        /// l gates the skip attribute.
        /// </summary>
        protected internal bool l = true;
        /// <summary>
        /// s gates the filter attribute and the key-URL choice; T clears it when $apply or a key
        /// URL is used.
        /// </summary>
        protected internal bool s = true;
        /// <summary>
        /// A positive ddv smaller than the limit caps top.
        /// </summary>
        protected internal int ddv = 0;
        protected internal bool ddw = false;
        /// <summary>
        /// Set from UseClientSidePaging unless already true. When set, offset tokens are used for
        /// currentPage.
        /// </summary>
        protected internal bool ddx = false;
        /// <summary>
        /// Holds parent-key and reflect values and is passed to base.i with each result.
        /// </summary>
        protected internal TypedHashtable<String, String> j = new TypedHashtable<String, String>();
        /// <summary>
        /// Lowercased names of Edm.DateTime columns, filled by m(TableInfo).
        /// </summary>
        protected internal SimpleList<String> p = new SimpleList<String>();
        /// <summary>
        /// Navigation segment sent as pushonnavigation; SetDirectUrl clears it for URLs without
        /// $expand=.
        /// </summary>
        protected internal String ddy = "";
        /// <summary>
        /// The single item held back by Receive until the next item or the end of the run.
        /// </summary>
        private OperationItem lastResult = null;
        protected internal bool dea = false;
        /// <summary>
        /// -1 means no offset from paging or a token, so skip falls back to the statement OFFSET.
        /// </summary>
        protected internal int deb = -1;
        private int pageIndex;
        /// <summary>
        /// 0 means no top is sent from the LIMIT.
        /// </summary>
        private int limit;
        private int nextOffset;
        private bool isFirstPage = true;
        private bool usesPageProvider = false;
        private bool keepPaging = false;
        /// <summary>
        /// Next-page link or token. A "rabbithole=" prefix marks a chain of '|'-separated URLs.
        /// </summary>
        private String nextPage = "";
        private String currentPage = "";
        /// <summary>
        /// Pending "rabbithole=" remainder to follow once the current chain of pages is exhausted.
        /// </summary>
        private String rabbitHole = "";
        private TypedHashtable<String, String> columnMap = new TypedHashtable<String, String>();
        private SqlParser parser = null;
    }
}

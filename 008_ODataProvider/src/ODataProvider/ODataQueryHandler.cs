/*
 * Turns a parsed SQL SELECT against an OData table into request parameters, sends one request or a
 * chain of requests, and publishes each result page with its paging token. BuildQuery sets up the
 * translator from connection properties. It then picks the target URL: a key lookup, a navigation
 * path built from parent keys, a direct link, or the entity set. Next it writes top, skip, select,
 * filter, apply, orderby and count into RequestData and calls a UrlTypeOperation with this object
 * as the ScriptSource. Results are processed one step late through ChangeCurrentResult, and the
 * last one is processed after the call returns. nextLink, pendingLink, pagingToken and
 * offsetCounter are shared between ProcessResult, FollowPendingLinks and the paging code at the
 * end of BuildQuery.
 */
using System;
using EvdeFen.Sql;
using ODataProvider;

namespace ODataProvider {
  /// <summary>
  /// Serves both as the command that builds and sends the request and as the ScriptSource that
  /// receives its results.
  /// </summary>
  internal class ODataQueryHandler : ODataRequestBuilder, ConnectionCommandBase, ScriptSource {
    /// <summary>
    /// BuildQuery creates a plain translator only when this is null, so a subclass can assign its
    /// own beforehand, as ODataRootHandler does.
    /// </summary>
    protected internal ODataQueryTranslator Options = null;

    /// <summary>
    /// When TableHref is non-empty and no other step resolved the URL, TableHrefBase,
    /// UrlTypeOverride and TableHref replace url, urltype and tablehref.
    /// </summary>
    protected internal string TableHrefBase = "";
    protected internal string UrlTypeOverride = "";
    protected internal string TableHref = "";
    /// <summary>
    /// When set, this replaces the table name as the entityset value.
    /// </summary>
    protected internal string BaseUrl = "";
    protected internal string ParentType = "";
    /// <summary>
    /// The Apply flags decide whether orderby, top, skip and filter are written; BuildQuery clears
    /// them for id lookups, single entities, count-only queries and apply clauses.
    /// </summary>
    protected internal bool ApplyOrderBy = true;
    protected internal bool ApplyTop = true;
    protected internal bool ApplySkip = true;
    protected internal bool ApplyFilter = true;
    /// <summary>
    /// Caps the top value when greater than zero. For example, LIMIT 500 with a cap of 100 sends
    /// top=100, and 0 means no cap.
    /// </summary>
    protected internal int MaxTopValue = 0;
    /// <summary>
    /// When true, the next link is built from the response through BuildQueryFromHeaders instead of
    /// being read from meta:nextpage.
    /// </summary>
    protected internal bool UseNextLinkTemplate = false;
    /// <summary>
    /// Client-side paging sends skip and top itself and hands out numbered offset tokens instead of
    /// service next links.
    /// </summary>
    protected internal bool UseClientSidePaging = false;
    /// <summary>
    /// Holds key and reflected column values collected during the build; it is passed to
    /// WriteResponseMetadata with every result.
    /// </summary>
    protected internal StringDictionary<string, string> ColumnMap = new StringDictionary<string, string>();
    /// <summary>
    /// Lower-cased names of timestamp columns whose internal type is Edm.DateTime; filled only when
    /// ConvertToTimezone is set.
    /// </summary>
    protected internal ValueList<string> DateTimeColumns = new ValueList<string>();
    /// <summary>
    /// Last path segment of a navigation href, sent as pushonnavigation; ApplyDirectUrl clears it
    /// for URLs without $expand.
    /// </summary>
    protected internal string PushedNavigationName = "";
    /// <summary>
    /// The result received most recently, held back until the next one arrives or the request
    /// finishes.
    /// </summary>
    private BuilderState currentResult = null;

    protected internal bool SupportsFormulas = false;
    /// <summary>
    /// -1 means paging chose no offset, so the SQL OFFSET may be used instead; any other value is
    /// sent as skip.
    /// </summary>
    protected internal int SkipCount = -1;
    /// <summary>
    /// Only the first processed result copies the count and may start keepPaging.
    /// </summary>
    private bool isFirstResult = true;
    /// <summary>
    /// Set when the page provider takes offset tokens; it decides whether pagingToken is published
    /// when keepPaging is off.
    /// </summary>
    private bool pagingByOffset = false;
    /// <summary>
    /// Set when the first result carries meta:keeppaging; BuildQuery then publishes the link taken
    /// from it.
    /// </summary>
    private bool keepPaging = false;

    /// <summary>
    /// nextLink is the next page found so far, pendingLink is the rest of a chained link still to
    /// request, and pagingToken is the value handed to WriteResponseMetadata.
    /// </summary>
    private string nextLink = "";
    private string pagingToken = "";
    private string pendingLink = "";
    private StringDictionary<string, string> columnAliases = new StringDictionary<string, string>();
    private EvdeFen.Sql.SqlParser parser = null;

    /// <summary>
    /// pageNumber counts processed results from the value restored out of a rows@next token.
    /// rowLimit is the SQL LIMIT used as top, or 0. offsetCounter numbers the client-side offset
    /// tokens.
    /// </summary>
    int pageNumber;
    int rowLimit;
    int offsetCounter;

    #region ConnectionCommandBase Members

    public void HandleRequest( CommandArguments args ) {
      // Initialize must run first because BuildQuery reads Connection, RequestData and ServiceUrl.
      Initialize( args );
      BuildQuery( args );
    }

    public void BuildQuery( CommandArguments args ) {
      if ( Options == null ) {
        Options = new ODataQueryTranslator();
      }

      if ( StringHelper.IsNullOrEmpty( ServiceUrl ) ) {
        ServiceUrl = RequestData.GetValue( "url" );
      }

      SupportsFormulas = Connection.GetBoolProperty( "SupportsFormulas", SupportsFormulas );

      Options.SetUseFullNames( Connection.GetBoolProperty( "UseGMT", false ) );
      // The first property decides when it is true; otherwise the second one does, so either one
      // being true turns the option on.
      Options.SetEncodeNames( Connection.GetBoolProperty( "convertdatetimetogmt", false ) ? Connection.GetBoolProperty( "convertdatetimetogmt", false ) : Connection.GetBoolProperty( "ConvertToGMT", false ) );
      Options.SetDateFormat( GetDateFormat() );
      Options.SetDateTimeFormat( GetDateTimeFormat() );
      Options.SetDateTimeOffsetFormat( GetDateTimeOffsetFormat() );
      Options.SetNavigationRoot( ConvertToTimezone );
      Options.SetInlineFormulas( SupportsFormulas );
      Options.SetAllowPartialEvaluation( SortBinds );
      Options.SetTranslationEnabled( Connection.GetBoolProperty( "SupportsGetOnPKFilter", true ) );
      // The connection property is read only when a caller or subclass has not already turned
      // client-side paging on.
      if ( !UseClientSidePaging ) { UseClientSidePaging = Connection.GetBoolProperty( "UseClientSidePaging", false ); }

      bool isNavigation = false;
      // The parser comes from the query context property and is used at once, so it must be
      // present.
      parser = ( EvdeFen.Sql.SqlParser )args.GetContextProperty( "query" );
      EvdeFen.Sql.TableInfo table = ColumnProvider.Y( args, parser.GetSelect().GetTableName(), true );
      string entitySet = null;

      if ( StringHelper.IsNullOrEmpty( this.BaseUrl ) ) {
        RequestData.PutValue( "entityset", entitySet = table.GetTableName() );
      } else {
        RequestData.PutValue( "entityset", entitySet = this.BaseUrl );
      }
      EvdeFen.Sql.ColumnInfo[] columns = ColumnProvider.W( args, parser.GetSelect().GetTable().GetCatalog(), parser.GetSelect().GetTable().GetSchema(), parser.GetSelect().GetTableName() );

      // Navigation tables are reached through a parent path, so key-based id URLs are turned off
      // for them.
      if ( StringHelper.EqualsIgnoreCase( table.GetExtraInfo( "other:TableKind" ), "navigation_set" ) || StringHelper.EqualsIgnoreCase( table.GetExtraInfo( "other:TableKind" ), "navigation_single" ) ) {
        isNavigation = true;
        UseIdUrl = false;
      }

      Options.SetLambdaPrefix( Connection.GetConnectionProperty( "CollectionFilterMode" ) );
      Options.SetColumnSource( ColumnProvider.B( args, parser.GetSelect().GetTable().GetCatalog(), parser.GetSelect().GetTable().GetSchema(), parser.GetSelect().GetTableName() ) );
      Options.SetODataVersion( "" + GetODataVersionNumber() );
      Options.SetGroupingEnabled( ConnectionAuthHelper.ShouldApplyFilters( Connection, ServiceUrl ) );
      Options.SetIncludeFormulas( ConnectionAuthHelper.ShouldApplySorts( Connection, ServiceUrl ) );
      RequestData.PutValue( "useidurl", "" + UseIdUrl );

      string kind = "Collection";
      bool parentIsSingle = false;
      if ( !isNavigation ) {
        // An empty TableKind or EntitySet gives EntitySet; any other non-navigation kind is
        // treated as a Singleton.
        kind = StringHelper.IsNullOrEmpty( table.GetExtraInfo( "other:TableKind" ) ) || "EntitySet".Equals( table.GetExtraInfo( "other:TableKind" ) ) ? "EntitySet" : "Singleton";
        RequestData.PutValue( "parentType", kind );
      }

      bool urlResolved = false;
      bool resolvedFromParent = false;
      RequestData.PutValue( "urltype", "search" );
      // A key lookup by the id variable fetches one item, so ordering, top, skip and client-side
      // paging are all turned off.
      if ( !StringHelper.IsNullOrEmpty( args.GetVariable( "id" ) ) && UseIdUrl ) {
        RequestData.PutValue( "url", args.GetVariable( "id" ) );
        RequestData.PutValue( "urltype", "id" );
        urlResolved = true;
        UseClientSidePaging = false;
        ApplyOrderBy = ApplySkip = ApplyTop = false;
      } else {
        if ( isNavigation ) {
          Options.SetUseCollectionProjection( true );
          Options.SetNavigationSetName( table.GetExtraInfo( "other:TableKind" ) );
          // From here kind is Collection for navigation_set and Entity otherwise; the checks below
          // rely on this.
          kind = "navigation_set".Equals( table.GetExtraInfo( "other:TableKind" ) ) ? "Collection" : "Entity";
          RequestData.PutValue( "navigationType", kind );
          parentIsSingle = StringHelper.ToBool( table.GetExtraInfo( "other:ParentIsSingle" ), false );
          if ( !parentIsSingle ) {
            RequestData.PutValue( "parentType", "EntitySet" );
          } else {
            RequestData.PutValue( "parentType", kind.Equals( "Collection" ) ? "EntitySet" : "Singleton" );
          }
          // True only when the parent keys could be turned into a direct URL, which then counts as
          // resolved.
          urlResolved = resolvedFromParent = this.ResolveNavigationUrl( args, RequestData, table, columns, parser.GetSelect() );
          if ( !resolvedFromParent && !parentIsSingle ) {
            string navigationHref = table.GetExtraInfo( "other:TableHref" );
            // Without a parent URL, the resource name is the last segment of the href. For
            // example, People/Trips gives Trips, and parent ids are mapped for the expand.
            Options.SetResourceName( TextHelper.Substring( navigationHref, navigationHref.LastIndexOf( '/' ) + 1 ) );
            AddParentIds( columns, RequestData );
          }
        }
      }

      // Ordering, top, skip and client paging are turned off in three cases: a non-navigation
      // Singleton; a navigation not resolved from a parent whose parent is single; or a
      // parent-resolved navigation whose kind is Entity or Singleton.
      if ( !( ( resolvedFromParent || isNavigation || ( !kind.Equals( "Entity" ) && !kind.Equals( "Singleton" ) ) )
          && !( !resolvedFromParent && isNavigation && StringHelper.ToBool( table.GetExtraInfo( "other:ParentIsSingle" ), false ) )
          && ( !resolvedFromParent || ( !kind.Equals( "Entity" ) && !kind.Equals( "Singleton" ) ) ) ) ) {
        ApplyOrderBy = ApplyTop = ApplySkip = UseClientSidePaging = false;
      }

      // Translates the SELECT once; the clause, count and filter-completeness getters are read
      // only after this call.
      Options.BuildQuery( parser.GetSelect() );
      MapCollectionColumns( RequestData, columns, isNavigation );

      string expandClause = Options.BuildExpandClause( ServiceUrl, entitySet, table.GetExtraInfo( "other:TableHref" ) );
      string countOption = Options.GetCountOption();

      // A count-only query needs no columns, paging or expand, so all of them are dropped.
      if ( StringHelper.EqualsIgnoreCase( countOption, "CountOnly" ) ) {
        IncludeSelect = false;
        ApplyOrderBy = ApplySkip = ApplyTop = false;
        if ( !StringHelper.IsNullOrEmpty( expandClause ) ) {
          expandClause = "";
        }
      }

      IPageProvider pageProvider = ( IPageProvider )args.GetContextProperty( "pageprovider" );

      pageNumber = 0;
      // The LIMIT is sent only when top is allowed, the filter translated fully, the table is not
      // a navigation and a limit exists. For example, LIMIT 50 gives 50, but with a partial filter
      // it gives 0.
      rowLimit = ApplyTop && Options.IsFilterComplete() && !isNavigation && parser.GetSelect().GetLimit() > -1 ? parser.GetSelect().GetLimit() : 0;
      // The WHERE the filter carries only in part is evaluated on the items by the data access, which takes the OFFSET
      // and LIMIT there: the items come with all their columns.
      if ( !Options.IsFilterComplete() ) {
        // Dropping select returns every column, and the context flag tells later stages to finish
        // the filter themselves.
        IncludeSelect = false;
        args.SetContextValue( "filterincomplete", true );
      }

      int pageSize = -1;
      string computeClause = Options.BuildQueryString();
      bool singlePage = false;
      // The expand clause is used as the request URL only when there is no apply clause, filtering
      // is allowed, no TableHrefBase is set and the URL is still of search type.
      bool useExpandUrl = StringHelper.IsNullOrEmpty( computeClause ) && ApplyFilter && !StringHelper.IsNullOrEmpty( expandClause ) && StringHelper.IsNullOrEmpty( TableHrefBase ) && ( "search".Equals( RequestData.GetValue( "urltype" ) ) );

      if ( UseClientSidePaging && !useExpandUrl ) {
        pageSize = Connection.O( "PageSize", 1000 );
				// Client-side paging starts at offset 0 unless a rows@next token below supplies
				// another.
				this.SkipCount = 0;
        if ( pageProvider is ITokenReceiver ) {
          pagingByOffset = true;
          // On the first call without a rows@next token, the provider is set up and the method
          // returns before any request is sent.
          if ( StringHelper.IsNullOrEmpty( args.GetVariable( "rows@next" ) ) ) {
            if ( singlePage ) {
              ( ( ITokenReceiver )pageProvider ).m( true );
            } else {
              ( ( ITokenReceiver )pageProvider ).m( false );
              ( ( ITokenReceiver )pageProvider ).u( pageSize );
              ( ( ITokenReceiver )pageProvider ).Ln( "foo" );
              return;
            }
          } else {
            if ( !singlePage ) {
              int[] sizeHolder = new int[ 1 ];
              // SkipCount is the call's return value, and pageSize is read from the one-element
              // array passed with it.
              SkipCount = ITokenReceiver.a( args.GetVariable( "rows@next" ), sizeHolder );
              pageSize = sizeHolder[ 0 ];
            }
          }
        }
      } else {
        if ( pageProvider is ITokenReceiver && singlePage ) {
          ( ( ITokenReceiver )pageProvider ).m( true );
        }
      }

      // A directurl variable replaces the URL, and an urltype variable may replace the direct
      // type.
      if ( !StringHelper.IsNullOrEmpty( args.GetVariable( "directurl" ) ) ) {
        RequestData.PutValue( "directurl", args.GetVariable( "directurl" ) );
        RequestData.PutValue( "url", args.GetVariable( "directurl" ) );
        RequestData.PutValue( "urltype", "direct" );
        if ( !StringHelper.IsNullOrEmpty( args.GetVariable( "urltype" ) ) ) {
          RequestData.PutValue( "urltype", args.GetVariable( "urltype" ) );
        }

        urlResolved = true;
      }

      // Handles rows@next tokens for providers that are not token receivers. A token may be
      // page|link, a chained link, or an offset marker. For example, 3|People?$skiptoken=5
      // restores page 3 and requests the rest.
      if ( !StringHelper.IsNullOrEmpty( args.GetVariable( "rows@next" ) ) && !( pageProvider is ITokenReceiver && !singlePage ) ) {
        string nextToken = args.GetVariable( "rows@next" );
        pageNumber = 0;
        if ( rowLimit > 0 ) {
          UseBatch = true;
        }

        if ( !nextToken.StartsWith( "rabbithole=" ) && !nextToken.StartsWith( "cdataoffset=" ) && nextToken.IndexOf( "|" ) > -1 ) {
          pageNumber = StringHelper.ToInt( TextHelper.Substring( nextToken, 0, nextToken.IndexOf( "|" ) ) );
          nextToken = TextHelper.Substring( nextToken, nextToken.IndexOf( "|" ) + 1 );
        }

        if ( nextToken.IndexOf( "cdataoffset=" ) > -1 ) {
          // Skips the 12-character offset prefix; the number after it becomes the skip, with 0
          // when it is not numeric.
          this.SkipCount = StringHelper.ToInt( TextHelper.Substring( nextToken, 12 ), 0 );
        } else {
          // Any other token is a link that is requested as it is.
          ApplyDirectUrl( nextToken );
          urlResolved = true;
        }
      }

      // A SkipCount of -1 gives 0, and 0 gives 1. ProcessResult and the token code then increase
      // it once per token.
      offsetCounter = this.SkipCount + 1;

      string relativeUrl = "";
      ValueList<EvdeFen.Sql.ColumnInfo> keyColumns = new ValueList<EvdeFen.Sql.ColumnInfo>();

      // Key columns other than the reserved Id column go, in the same order, into keynames and
      // keytypes and are kept for the select list below.
      if ( !UseIdUrl ) {
        CamlStringBuilder keyNames = new CamlStringBuilder();
        CamlStringBuilder keyTypes = new CamlStringBuilder();

        foreach ( EvdeFen.Sql.ColumnInfo column in columns ) {
          string sourceName = ODataRequestBuilder.GetColumnSourceName( column );

          if ( column.GetIsKey() && !sourceName.Equals( "EvdeFen.Id" ) ) {
            if ( keyNames.X() > 0 ) {
              keyNames.vQ( "," );
              keyTypes.vQ( "," );
            }

            keyNames.vQ( sourceName );
            keyTypes.vQ( ODataRequestBuilder.GetDataTypeLabel( column.GetDataType() ) );
            keyColumns.Add( column );
          }
        }

        RequestData.PutValue( "useidurl", "false" );
        RequestData.PutValue( "keynames", "" + keyNames );
        RequestData.PutValue( "keytypes", "" + keyTypes );
      }

      // Query options are built only when no direct URL was set.
      if ( StringHelper.IsNullOrEmpty( RequestData.GetValue( "directurl" ) ) ) {
        string selectList = Options.GetComputeClause();
        if ( rowLimit > 0 ) {
          if ( ApplyTop ) {
            RequestData.PutValue( "top", "" + ( rowLimit > MaxTopValue && MaxTopValue > 0 ? MaxTopValue : rowLimit ) );
            UseBatch = true;
          }
        }

        // With client-side paging, the page size replaces any top taken from LIMIT.
        if ( pageSize > -1 && ApplyTop ) {
          RequestData.PutValue( "top", "" + pageSize );
        }

        // A paging offset wins; otherwise the SQL OFFSET is used only with a complete filter, and
        // an OFFSET of -1 writes an empty skip.
        if ( this.SkipCount > -1 && ApplySkip ) {
          RequestData.PutValue( "skip", "" + this.SkipCount );
        } else {
          if ( ApplySkip && Options.IsFilterComplete() ) {
            RequestData.PutValue( "skip", "" + ( parser.GetSelect().GetOffset() > -1 ? "" + parser.GetSelect().GetOffset() : "" ) );
          }
        }

        // Key columns are added to an explicit select list when their name does not already appear
        // in it. For navigations, this holds only for root-entity keys when not parent-resolved,
        // or for non-root keys when parent-resolved. For example, Name becomes Name,ID.
        if ( !StringHelper.IsNullOrEmpty( selectList ) && ( selectList.IndexOf( '*' ) == -1 ) ) {
          foreach ( EvdeFen.Sql.ColumnInfo keyColumn in keyColumns ) {
            string sourceName = ODataRequestBuilder.GetColumnSourceName( keyColumn );
            if ( selectList.IndexOf( sourceName ) == -1 && ( !isNavigation ||
                ( !resolvedFromParent && ODataRequestBuilder.IsRootEntity( keyColumn ) ) ||
                ( resolvedFromParent && !ODataRequestBuilder.IsRootEntity( keyColumn ) ) ) ) {
              selectList += "," + sourceName;
            }
          }
        }

        // An apply clause replaces select and filter.
        if ( !StringHelper.IsNullOrEmpty( computeClause ) ) {
          IncludeSelect = false;
          ApplyFilter = false;
        }

        // The expand clause becomes an id-type URL, and any client-side top and skip are removed
        // with client paging.
        if ( useExpandUrl ) {
          RequestData.PutValue( "urltype", "id" );
          RequestData.PutValue( "url", expandClause );
          ApplyFilter = false;
          if ( UseClientSidePaging ) {
            RequestData.Remove( "top" );
            RequestData.Remove( "skip" );
            UseClientSidePaging = false;
          }
        }

        RequestData.PutValue( "select", ( IncludeSelect ? selectList : "" ) );
        RequestData.PutValue( "filter", ( ApplyFilter ? Options.GetFilterClause() : "" ) );
        RequestData.PutValue( "apply", computeClause );
        // Ordering is also written whenever an apply clause exists, even if ApplyOrderBy was
        // cleared.
        RequestData.PutValue( "orderby", ( ApplyOrderBy || !StringHelper.IsNullOrEmpty( computeClause ) ? Options.GetSelectClause() : "" ) );
        if ( countOption.Equals( "CountOnly" ) ) {
          UseClientSidePaging = false;
        }

        RequestData.PutValue( "count", countOption );
      }

      if ( !StringHelper.IsNullOrEmpty( args.GetVariable( "QueryOptions" ) ) ) {
        RequestData.PutValue( "customqueryoptions", args.GetVariable( "QueryOptions" ) );
      }

      // The TableHref override applies only when no earlier step resolved the URL.
      if ( !( urlResolved || StringHelper.IsNullOrEmpty( this.TableHref ) ) ) {
        RequestData.PutValue( "tablehref", this.TableHref );
        RequestData.PutValue( "url", TableHrefBase );
        RequestData.PutValue( "urltype", UrlTypeOverride );
      } else {
        string tableHref = table.GetExtraInfo( "other:TableHref" );

        // For navigations, kind follows TableKind and the href is cut back to its parent path; for
        // example, People/Trips becomes People. Without a parent URL, the navigation is reached
        // through expand.
        if ( isNavigation ) {
          if ( StringHelper.IsNullOrEmpty( RequestData.GetValue( "apply" ) ) ) {
            if ( StringHelper.EqualsIgnoreCase( table.GetExtraInfo( "other:TableKind" ), "navigation_set" ) ) {
              RequestData.PutValue( "kind", "EntitySet" );
            } else {
              RequestData.PutValue( "kind", "Singleton" );
            }

            if ( !parentIsSingle ) {
              if ( !resolvedFromParent ) {
                RequestData.PutValue( "expand", Options.GetResourcePath() );
                // The navigation name is pushed when the URL is unresolved or is itself an expand
                // URL.
                if ( !urlResolved || RequestData.GetValue( "url" ).Contains( "$expand=" ) ) {
                  this.PushedNavigationName = TextHelper.Substring( tableHref, tableHref.LastIndexOf( '/' ) + 1 );
                  RequestData.PutValue( "pushonnavigation", this.PushedNavigationName );
                }
              } else {
                RequestData.PutValue( "parentType", "navigation_set".Equals( table.GetExtraInfo( "other:TableKind" ) ) ? "EntitySet" : "Singleton" );
              }

              tableHref = TextHelper.Substring( tableHref, 0, tableHref.LastIndexOf( '/' ) );
            }
          } else {
            // With an apply clause, only the navigation name is pushed and the href is cut back to
            // its parent.
            if ( !StringHelper.IsNullOrEmpty( tableHref ) ) {
              this.PushedNavigationName = TextHelper.Substring( tableHref, tableHref.LastIndexOf( '/' ) + 1 );
              tableHref = TextHelper.Substring( tableHref, 0, tableHref.LastIndexOf( "/" ) );
            }
          }
        } else {
          RequestData.PutValue( "kind", table.GetExtraInfo( "other:TableKind" ) );
        }

        // Falls back to the tablehref variable, then to ServiceUrl plus the URL-encoded table
        // name.
        if ( StringHelper.IsNullOrEmpty( tableHref ) ) {
          tableHref = args.GetVariable( "tablehref" );
          if ( StringHelper.IsNullOrEmpty( tableHref ) ) {
            tableHref = ServiceUrl + StringHelper.UrlEncode( parser.GetSelect().GetTableName() );
          }
        }

        if ( !resolvedFromParent ) {
          // A URL still of search type becomes an entityhref request on the table href.
          if ( RequestData.GetValue( "urltype" ).Equals( "search" ) ) {
            RequestData.PutValue( "url", tableHref );
            RequestData.PutValue( "urltype", "entityhref" );
            RequestData.PutValue( "tablename", parser.GetSelect().GetTableName() );

            if ( !StringHelper.IsNullOrEmpty( relativeUrl ) ) {
              if ( !relativeUrl.ToLower().StartsWith( "http://" ) && !relativeUrl.ToLower().StartsWith( "https://" ) ) {
                int slashIndex = tableHref.LastIndexOf( "/" );
                if ( slashIndex == tableHref.Length + 1 ) {
                  tableHref = TextHelper.Substring( tableHref, 0, tableHref.Length - 1 );
                  slashIndex = tableHref.LastIndexOf( "/" );
                }

                relativeUrl = TextHelper.Substring( tableHref, 0, slashIndex ) + "/" + relativeUrl;
              }

              RequestData.PutValue( "url", relativeUrl );
            }
          }

          RequestData.PutValue( "tablehref", tableHref );
        }
      }

      // Done before the response metadata is written, which reads DateTimeColumns.
      LoadDateTimeColumns( table );

      if ( !StringHelper.IsNullOrEmpty( ParentType ) ) {
        RequestData.PutValue( "parenttype", ParentType );
      }

      AddODataVersionHeader( RequestData );
      AddFormatHeader( RequestData, table );
      CollectReflectedValues( columns, "other:reflectvalue", args, parser.GetSelect().GetCriteria(), ColumnMap );
      columnAliases = MapColumnAliases( columns, isNavigation );

      // Written again so the request carries the final UseIdUrl value.
      RequestData.PutValue( "useidurl", "" + UseIdUrl );

      // Empty hook that subclasses may override just before the request is sent.
      GetUrlPrefix();

      // Results come back through ChangeCurrentResult, which processes the one before. The last
      // result is still held here and is processed with isLast set.
      args.CallWithCallback( ( ConnectionCommandBase )new UrlTypeOperation(), RequestData, ( ScriptSource )this );
      ProcessResult( currentResult, true );

      // A relative keepPaging link is made absolute. The bare offset marker becomes
      // pageSize|offset=SkipCount+pageSize; for example, 1000 and 2000 give 1000 with offset 3000.
      if ( keepPaging ) {
        if ( !( StringHelper.IsNullOrEmpty( nextLink ) || nextLink.StartsWith( "http" ) ) ) {
          if ( nextLink.StartsWith( "rabbithole=" ) ) {
            nextLink = ResolveChainedLinks( ServiceUrl, nextLink );
          } else if ( nextLink.Equals( "cdataoffset" ) ) {
            nextLink = pageSize + "|cdataoffset=" + ( SkipCount + pageSize );
          } else {
            nextLink = ResolveLink( ServiceUrl, nextLink );
          }
        }

        if ( pageProvider is ITokenReceiver ) {
          // A chained link is requested right away, and then the next offset token is handed out.
          if ( !singlePage && !StringHelper.IsNullOrEmpty( nextLink ) && nextLink.StartsWith( "rabbithole=" ) ) {
            FollowPendingLinks();
          }

          ( ( ITokenReceiver )pageProvider ).Ln( "cdataoffset=" + ( offsetCounter++ ) );
        } else {
          ( ( ILinkSink )pageProvider ).Ln( nextLink );
        }
      } else if ( !StringHelper.IsNullOrEmpty( pagingToken ) && pagingByOffset ) {
        if ( pageProvider is ITokenReceiver ) {
          if ( !singlePage && !StringHelper.IsNullOrEmpty( nextLink ) && nextLink.StartsWith( "rabbithole=" ) ) {
            FollowPendingLinks();
          }

          ( ( ITokenReceiver )pageProvider ).Ln( pagingToken );
        } else {
          ( ( ILinkSink )pageProvider ).Ln( pagingToken );
        }
      }
    }

    /// <summary>
    /// Does nothing here; it is the hook called just before the request is sent.
    /// </summary>
    public virtual void GetUrlPrefix() {
    }

    /// <summary>
    /// Requests the parts of a chained link one after another. The loop stops when no link remains,
    /// when nothing is pending after the current part, or when the part is an expand URL. If a
    /// response sets no next link, the pending rest is used next.
    /// </summary>
    void FollowPendingLinks() {
      while ( true ) {
        if ( StringHelper.IsNullOrEmpty( nextLink ) ) {
          break;
        }

        string url = ApplyDirectUrl( nextLink );
        nextLink = "";

        if ( StringHelper.IsNullOrEmpty( pendingLink ) ) {
          break;
        }

        if ( url.Contains( "$expand" ) ) {
          break;
        }

        Context.CallWithCallback( ( ConnectionCommandBase )new UrlTypeOperation(), RequestData, ( ScriptSource )this );
        if ( StringHelper.IsNullOrEmpty( nextLink ) ) { nextLink = pendingLink; }
      }
    }

    /// <summary>
    /// Splits a chained link after its 11-character prefix. For example, A|B|C requests A and
    /// leaves the prefix plus B|C pending. Without $expand, the navigation push settings are
    /// removed.
    /// </summary>
    string ApplyDirectUrl( string url ) {
      if ( url.StartsWith( "rabbithole=" ) ) {
        if ( url.IndexOf( "|" ) > -1 ) {
          url = TextHelper.Substring( url, 11 );
          pendingLink = "rabbithole=" + TextHelper.Substring( url, url.IndexOf( '|' ) + 1 );
          url = TextHelper.Substring( url, 0, url.IndexOf( '|' ) );
        } else {
          url = TextHelper.Substring( url, 11 );
          pendingLink = "";
        }
      }

      if ( !url.Contains( "$expand=" ) ) {
        RequestData.Remove( "pushonnavigation" );
        RequestData.Remove( "parentType" );
        RequestData.Remove( "navigationType" );
        this.PushedNavigationName = "";
      }

      RequestData.PutValue( "url", url );
      RequestData.PutValue( "directurl", url );
      RequestData.PutValue( "urltype", "direct" );
      return url;
    }

    /// <summary>
    /// For navigation keys with both an internal name and a parent entity set, path and name pairs
    /// are stored at consecutive indices from the current elementmap:path index. Other columns
    /// flagged as collections are listed by internal name when one is set. Names containing
    /// brackets are also recorded for renaming.
    /// </summary>
    static void MapCollectionColumns( BuilderState state, EvdeFen.Sql.ColumnInfo[] columns, bool isNavigation ) {
      CamlStringBuilder collections = new CamlStringBuilder();
      int mapIndex = state.GetIndex( "elementmap:path" );

      foreach ( EvdeFen.Sql.ColumnInfo column in columns ) {
        if ( isNavigation && column.GetIsKey() ) {
          if ( !StringHelper.IsNullOrEmpty( column.GetExtraInfo( "other:internalcolumnname" ) ) && !StringHelper.IsNullOrEmpty( column.GetExtraInfo( "other:parententityset" ) ) ) {
            state.SetValueAt( "elementmap:path", column.GetExtraInfo( "other:internalcolumnname" ), mapIndex );
            state.SetValueAt( "elementmap:name", column.GetColumnName(), mapIndex++ );
          }
        } else {
          if ( StringHelper.ToBool( column.GetExtraInfo( "other:iscollection" ), false ) ) {
            string name = column.GetColumnName();
            if ( !StringHelper.IsNullOrEmpty( column.GetExtraInfo( "other:internalcolumnname" ) ) ) {
              name = column.GetExtraInfo( "other:internalcolumnname" );
            }
            collections.vQ( ( collections.X() > 0 ? "," : "" ) + name );
          }
        }

        if ( column.GetColumnName().IndexOf( '[' ) > -1 || column.GetColumnName().IndexOf( ']' ) > -1 ) {
          state.AddValue( "renamepath", column.GetColumnName() );
          state.AddValue( "rename", column.GetColumnName().ToLower() );
        }
      }
      state.PutValue( "collections", "" + collections );
    }

    /// <summary>
    /// The entity set is the last href segment. The parent is TableParentName or the segment before
    /// it; for example, Airlines/People/Trips gives parent People. A predicate URL is built only
    /// when ValidateKeyColumns returns false, and a non-empty result becomes a search URL.
    /// </summary>
    bool ResolveNavigationUrl( CommandArguments args, BuilderState state, EvdeFen.Sql.TableInfo table, EvdeFen.Sql.ColumnInfo[] columns, EvdeFen.Sql.SqlQueryStatement statement ) {
      StringDictionary<string, ColumnMetadata> keyValues = new StringDictionary<string, ColumnMetadata>();
      string tableHref = table.GetExtraInfo( "other:TableHref" );
      string entitySet = TextHelper.Substring( tableHref, tableHref.LastIndexOf( '/' ) + 1 );
      string parentName = null;
      if ( !StringHelper.IsNullOrEmpty( table.GetExtraInfo( "other:TableParentName" ) ) ) {
        parentName = table.GetExtraInfo( "other:TableParentName" );
      } else {
        parentName = TextHelper.Substring( tableHref, 0, tableHref.LastIndexOf( '/' ) );
        parentName = TextHelper.Substring( parentName, parentName.LastIndexOf( '/' ) + 1 );
      }

      if ( !ODataRequestBuilder.ValidateKeyColumns( columns, ( EvdeFen.Sql.IDataConnection )Connection, keyValues, statement, StringHelper.ToBool( table.GetExtraInfo( "other:ParentIsSingle" ), false ) ) ) {
        bool useIdUrl = UseIdUrl;
        UseIdUrl = false;
        string url = BuildKeyPredicate( keyValues, ColumnProvider.Y( args, parentName, false ), GetODataVersionNumber(), false, args.GetVariables(), "" );

        if ( !StringHelper.IsNullOrEmpty( url ) ) {
          CollectKeyValues( columns, this.ColumnMap, args.GetVariables() );

          UseIdUrl = useIdUrl;
          RequestData.PutValue( "url", url );
          RequestData.PutValue( "tablehref", url );
          RequestData.PutValue( "entityset", entitySet );
          RequestData.PutValue( "urltype", "search" );
          return true;
        }
      }

      return false;
    }

    public string GetEmptyString() {
      return "";
    }

    /// <summary>
    /// Maps parentid: plus each root-entity column's internal name to its column name.
    /// </summary>
    static void AddParentIds( EvdeFen.Sql.ColumnInfo[] columns, BuilderState state ) {
      foreach ( EvdeFen.Sql.ColumnInfo column in columns ) {
        if ( ODataRequestBuilder.IsRootEntity( column ) ) {
          state.PutValue( "parentid:" + column.GetExtraInfo( "other:internalcolumnname" ), column.GetColumnName() );
        }
      }
    }

    /// <summary>
    /// Only root-entity key columns with a non-empty value reach the map call.
    /// </summary>
    static void CollectKeyValues( EvdeFen.Sql.ColumnInfo[] columns, StringDictionary<string, string> values, BuilderState state ) {
      foreach ( EvdeFen.Sql.ColumnInfo column in columns ) {
        if ( column.GetIsKey() && ODataRequestBuilder.IsRootEntity( column ) ) {
          string value = state.GetValue( column.GetColumnName() );
          if ( !StringHelper.IsNullOrEmpty( value ) ) {
            values.O( column.GetColumnName(), value );
          }
        }
      }
    }

    /// <summary>
    /// Only columns whose flag is true count. A variable that is present, even if empty, is
    /// preferred; otherwise the criteria are consulted when present, and empty results are skipped.
    /// </summary>
    static void CollectReflectedValues( EvdeFen.Sql.ColumnInfo[] columns, string infoName, CommandArguments args, EvdeFen.Sql.SqlConditionNode criteria, StringDictionary<string, string> values ) {
      foreach ( EvdeFen.Sql.ColumnInfo column in columns ) {
        if ( !StringHelper.IsNullOrEmpty( column.GetExtraInfo( infoName ) ) && StringHelper.ToBool( column.GetExtraInfo( infoName ), false ) ) {
          if ( args.GetVariable( column.GetColumnName() ) != null ) {
            values.O( column.GetColumnName(), args.GetVariable( column.GetColumnName() ) );
          } else if ( criteria != null ) {
            string value = ColumnProvider.te( criteria, column.GetColumnName() );
            if ( !StringHelper.IsNullOrEmpty( value ) ) {
              values.O( column.GetColumnName(), value );
            }
          }
        }
      }
    }

    /// <summary>
    /// Does nothing unless ConvertToTimezone is set; it gathers timestamp columns whose internal
    /// type is Edm.DateTime.
    /// </summary>
    protected internal virtual void LoadDateTimeColumns( EvdeFen.Sql.TableInfo table ) {
      if ( !StringHelper.IsNullOrEmpty( ConvertToTimezone ) ) {
        ColumnResolver resolver = ColumnProvider.B( Context, table.GetCatalogName(), table.GetSchemaName(), table.GetTableName() );
        for ( int i = 0; i < resolver.e(); i++ ) {
          EvdeFen.Sql.ColumnInfo column = resolver.e( i );
          if ( column.GetDataType() == EvdeFen.Sql.ColumnInfo.DATA_TYPE_TIMESTAMP && "Edm.DateTime".Equals( column.GetExtraInfo( "other:internaldatatype" ) ) ) {
            DateTimeColumns.Add( column.GetColumnName().ToLower() );
          }
        }
      }
    }
    #endregion

    #region ScriptSource Members

    /// <summary>
    /// Processing runs one result behind, so the previous result is written as not last before the
    /// new one is kept.
    /// </summary>
    public virtual void ChangeCurrentResult( BuilderState result ) {
      ProcessResult( currentResult, false );
      currentResult = result;
    }

    /// <summary>
    /// A null result is ignored. The first read-only result gets a count entry from odata:count
    /// when it has none.
    /// </summary>
    void ProcessResult( BuilderState result, bool isLast ) {
      if ( result == null ) { return; }

      if ( isFirstResult && parser != null && result.IsReadOnly() ) {
        NameValueStore values = ( NameValueStore )result.GetColumnMap();
        if ( values.ContainsKey( "odata:count" ) && !values.ContainsKey( "count" ) ) {
          values.s( "count", values.r( "odata:count" ) );
        }
        ColumnProvider.tu( result, parser.GetStatement().GetColumns() );
      }

      pageNumber++;

      // By default the token is the link known before this result.
      pagingToken = nextLink;

      if ( isFirstResult && !StringHelper.IsNullOrEmpty( result.GetValue( "meta:keeppaging" ) ) ) {
        keepPaging = true;
        nextLink = result.GetValue( "meta:keeppaging" );
      } else {
        // The next link is recomputed only for read-only results, and not while a plain next link
        // is held with nothing pending.
        if ( !( !StringHelper.IsNullOrEmpty( nextLink ) && StringHelper.IsNullOrEmpty( pendingLink ) ) && result.IsReadOnly() ) {
          EventQueue entries = ( EventQueue )result.GetEntries();

          if ( UseNextLinkTemplate ) {
            nextLink = ODataRequestBuilder.BuildQueryFromHeaders( result, RequestData );
          } else {
            if ( result.GetColumnMap().ContainsKey( "meta:nextpage" ) ) {
              string nextPage = result.GetValue( "meta:nextpage" );
              if ( !StringHelper.IsNullOrEmpty( pendingLink ) && !StringHelper.IsNullOrEmpty( nextPage ) ) {
                // A next page plus a pending rest form a new chain; for example, page p2 with
                // pending B gives the prefix plus p2|B.
                nextLink = "rabbithole=" + ( nextPage.StartsWith( "rabbithole=" ) ? TextHelper.Substring( nextPage, 11 ) : nextPage ) + "|" + TextHelper.Substring( pendingLink, 11 );
              } else if ( !StringHelper.IsNullOrEmpty( nextPage ) ) {
                nextLink = nextPage;
              } else if ( !StringHelper.IsNullOrEmpty( pendingLink ) ) {
                nextLink = pendingLink;
              }
            } else {
              if ( !StringHelper.IsNullOrEmpty( pendingLink ) ) {
                nextLink = pendingLink;
              }
            }
          }

          // Relative links, and each part of a chain, are made absolute against ServiceUrl.
          if ( !( StringHelper.IsNullOrEmpty( nextLink ) || nextLink.StartsWith( "http" ) ) ) {
            if ( nextLink.StartsWith( "rabbithole=" ) ) {
              nextLink = ResolveChainedLinks( ServiceUrl, nextLink );
            } else {
              nextLink = ResolveLink( ServiceUrl, nextLink );
            }
          }

          pagingToken = nextLink;
        }

        // Client-side paging replaces the token with a numbered offset token.
        if ( UseClientSidePaging ) {
          pagingToken = "cdataoffset=" + ( offsetCounter++ );
        }

        WriteResponseMetadata( result, isLast, columnAliases, PushedNavigationName, pagingToken, pageNumber, !pagingByOffset, rowLimit, ColumnMap, DateTimeColumns );
        isFirstResult = false;
      }
    }

    /// <summary>
    /// Splits on '|', removes the 11-character prefix from the first part, resolves each part, and
    /// joins them again behind the prefix.
    /// </summary>
    private string ResolveChainedLinks( string baseUrl, string links ) {
      string[] parts = StringHelper.jC( links, true, '|' );

      parts[ 0 ] = parts[ 0 ].Substring( 11 );

      CamlStringBuilder builder = new CamlStringBuilder();
      foreach ( string part in parts ) {
        builder.vQ( ( builder.X() > 0 ? "|" : "rabbithole=" ) ).vQ( ResolveLink( baseUrl, part ) );
      }

      if ( builder.h( "|" ) == -1 ) {
        builder.a( 0, 11, "" );
      }

      return builder.ToString();
    }

    /// <summary>
    /// Absolute links, or a null base, come back unchanged. Otherwise a leading slash is removed
    /// and the link is joined to the base. When the base has a path, such as host/svc/, a link
    /// starting with svc/ has that part removed so it is not repeated.
    /// </summary>
    private static string ResolveLink( string baseUrl, string link ) {
      if ( link.ToLower().StartsWith( "http" ) || baseUrl == null ) {
        return link;
      }

      string resolved, path;

      if ( link.IndexOf( '/' ) == 0 ) {
        link = TextHelper.Substring( link, 1 );
      }

      resolved = ( baseUrl.EndsWith( "/" ) ? baseUrl : baseUrl + "/" ) + link;

      path = null;

      if ( baseUrl.StartsWith( "https" ) ) {
        path = TextHelper.Substring( baseUrl, 8 );
      } else {
        path = TextHelper.Substring( baseUrl, 7 );
      }

      if ( path.IndexOf( '/' ) > -1 && ( path.IndexOf( '/' ) < path.Length - 1 ) ) {
        path = TextHelper.Substring( path, path.IndexOf( '/' ) + 1 );
        if ( link.StartsWith( path ) ) {
          resolved = ( baseUrl.EndsWith( "/" ) ? baseUrl : baseUrl + "/" ) + TextHelper.Substring( link, path.Length );
        }
      }

      return resolved;
    }
    #endregion
  }
}

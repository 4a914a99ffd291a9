/*
 * An abstract base for a provider data-access element that sits in a chain and forwards some calls
 * to the next IDataAccess. ExecuteQueryCore sorts a query into a numeric query type and gets a
 * PagedResult from CreateResultSet, or a SlicedPagedResult when a slicer splits the query. It then
 * wraps that result with BuildResult or BuildPagedResultSet, depending on a global config flag.
 * Schema scripts are located with GetSchemaPath and CombinePath, then run through a SessionManager
 * that GetSession creates once and reuses. The active schema and the list of ignored types are
 * also computed on first use and kept in fields.
 */
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
  /// <summary>
  /// The base API implementation.  All methods will try to use functionality
  /// from deeper levels of the API implementation first, before deligating the
  /// call deeper into the API.
  /// </summary>
  abstract class DataAccessBase : IQueryEvaluation, INextPageWatcher, IFilteredAccess, IDataAccess
  {
    internal static ConfigKey GenerateSchemaFilesKey
                                 = new ConfigKey(1, "GenerateSchemaFiles");

    private int state
                                 = -1;

    /// <summary>
    /// Lower-cased type names from the ignoretypes connection property. The field is null until
    /// MapIgnoredType first runs; after that it holds a list, possibly empty, that is not rebuilt.
    /// </summary>
    private SimpleList<string> ignoredTypes
                                 = null;

    /// <summary>
    /// Created by the first GetSession call; all later script runs, contexts and readers share it.
    /// </summary>
    private SessionManager session
                                 = null;

    /// <summary>
    /// Filled by the first GetActiveSchema call. A later change to the connection's schema name
    /// does not alter it.
    /// </summary>
    private  ProviderSchema activeSchema
                                                 = null;

    /// <summary>
    /// <para>The connection.</para>
    /// </summary>
    protected internal NativeConnection2 Connection;

    /// <summary>
    /// <para>The data access.</para>
    /// </summary>
    protected internal IDataAccess NextAccess;

    /// <summary>
    /// <para>Constructor.</para>
    /// </summary>
    protected internal DataAccessBase(IDataConnection connection, IDataAccess dacc)
    {
      // Casting a non-null connection of any type other than NativeConnection2 throws
      // InvalidCastException here.
      this.Connection = (NativeConnection2)connection;
      this.NextAccess = dacc;
    }

    /// <summary>
    /// Each concrete access element must supply the transaction, metadata, query and connect
    /// operations below.
    /// </summary>
    public abstract bool GetAutoCommit();
    public abstract void SetAutoCommit(bool autoCommit);
    public abstract void BeginTransaction();
    public abstract void CommitTransaction();
    public abstract void RollbackTransaction();
    public abstract int GetIsolationLevel();
    public abstract void SetIsolationLevel(int level);
    public abstract void Reset();
    public abstract CatalogInfo[] GetCatalogs();
    public abstract SchemaInfo[] GetSchemas(string catalog);
    public abstract TableInfo[] GetTables(string catalog, string schema, string table);
    public abstract TableInfo[] GetViews(string catalog, string schema, string view);
    public abstract ColumnInfo[] GetColumns(string catalog, string schema, string table);
    public abstract IndexInfo[] GetIndexes(string catalog, string schema, string table);
    public abstract SpInfo[] GetProcedures(string catalog, string schema, string procedure);
    public abstract SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure);
    public abstract IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int batchId);
    public abstract void TestConnection();
    public abstract void Connect();
    public abstract void Disconnect();

    /// <summary>
    /// <para>Sets the connection.</para>
    /// </summary>
    public virtual void SetConnection(IDataConnection cnct)
    {
      this.Connection = (NativeConnection2)cnct;
    }

    /// <summary>
    /// <para>Gets the database options.</para>
    /// </summary>
    public DbOption GetDbOption()
    {
      return this.Connection.GetOptions();
    }

    /// <summary>
    /// <para>Gets the next access chain element.</para>
    /// </summary>
    public IDataAccess GetNext()
    {
      return this.NextAccess;
    }

    /// <summary>
    /// <para>Gets information about the database tables.</para>
    /// </summary>
    public virtual TableInfo[] GetTablesWithFilter(string catalog, string schema, string tableName,
                                 string[] tableTypes)
    {
      TableInfo[] ti;

      // Returns null, not an empty array, when the next element lacks filtered access. This
      // includes a null next element, because the type test fails on null.
      if ((this.NextAccess is IFilteredAccess)) {
        ti = ((IFilteredAccess)this.NextAccess).GetTablesWithFilter(catalog, schema, tableName, tableTypes);
      }
      else {
        ti = null;
      }
      return (ti);
    }

    /// <summary>
    /// <para>Prepares the query.</para>
    /// </summary>
    public virtual IResultSet PrepareQuery(SQLQuery query)
    {
      IResultSet rs;

      // With no next element there is nothing to prepare against, so null is returned.
      if (this.NextAccess != null) {
        rs = this.NextAccess.PrepareQuery(query);
      }
      else {
        rs = null;
      }
      return (rs);
    }

    /// <summary>
    /// <para>Gets notified when the next page downloads occur.</para>
    /// </summary>
    public virtual void OnNextPage(object pc)
    {
      ResultSetWriter eds;

      // Only ResultSetWriter notifications get a status row; any other object passed in is
      // ignored.
      if ((pc is ResultSetWriter)) {
        eds = (ResultSetWriter)pc;
        AddPageStatus(eds);
      }
    }

    /// <summary>
    /// <para>Gets notified when a page iteration ends.</para>
    /// </summary>
    public void OnPageEnd(PageInfo info)
    {
    }   // nothing

    /// <summary>
    /// <para>Runs the schema script in info mode and returns its rows.</para>
    /// </summary>
    public SimpleList<HttpHeaderSet> ReadSchemaRows(string schemaName, bool forTables)
    {
      ObjectDictionary args = new ObjectDictionary();
      // The "@info" argument is set to "1" so the script returns its info rows instead of running
      // normally.
      args.Put("@info", "1");
      string foName = GetSchemaPath(schemaName, forTables);
      QueryRequest request = QueryRequest.ForProcedure(foName, args);
      SessionManager lookup = this.GetSession();
      ResultCollector coll = new ResultCollector();
      ProcedureDescriptor method = lookup.FindProcedure((string)request.GetTarget());
      // If no procedure is found for the resolved path, nothing runs and the collector's rows are
      // returned without any execution.
      if (method != null) {
        HttpClientHelper env = lookup.CreateContext(request, coll);
        lookup.Execute(env, method);
      }

      return coll.GetRows();
    }

    public virtual IQueryEvaluationResult CanExecute(SQLQuery q)
    {
      // The capability check goes to the connection's query evaluator, not to NextAccess.
      IQueryEvaluation accessPoint = this.Connection.GetQueryEvaluator();
      return accessPoint.CanExecute(q);
    }

    /// <summary>
    /// <para>Gets the connection.</para>
    /// </summary>
    public IDataConnection GetConnection()
    {
      return this.Connection;
    }

    protected internal string GetSchemaPath(string spName, bool forTables)
    {
      string fileName;

      // A name that already contains a dot is treated as having its own extension and is used as
      // given. Otherwise ".rsd" is added for tables and ".mirorel" for other scripts. For example,
      // "Events" becomes "<location>/Events.rsd".
      if (spName.IndexOf('.') >= 0) {
        fileName = CombinePath(this.Connection.GetLocation(), spName);
      }
      else {
        fileName = CombinePath(this.Connection.GetLocation(), spName) + 
                   (((forTables) ? ".rsd" : ".mirorel"));
      }
      return fileName;
    }

    /// <summary>
    /// Resolves the main procedure target of a CALL, EXEC, INSERT, UPDATE, MERGE,
    /// or DELETE meta-query, falling back to the first table/procedure of the
    /// underlying compiled statement when the query parser did not capture an
    /// explicit target.
    /// </summary>
    protected internal static string GetTargetTableName(SqlParser sql, int commandType)
    {
      string name;

      // Command type 4 is handled as a call. The target is the callable's name first, then the
      // EXEC target, then the third token of the original text.
      if ((commandType == 4)) {
        if (sql.GetCallable() != null) {
          name = sql.GetCallable().GetSPName();
        }
        else {
        if (sql.GetExec() != null) {
        name = sql.GetExec().GetTableName();
        }
        else {
          SqlTokenizer tok = new SqlTokenizer(sql.GetOriginal());
          string[] toks = TableNameParser.Tokenize(tok);
          // With fewer than three tokens the name is empty instead of an index error.
          if (toks.Length >= 3) {
            name = toks[2];
          }
          else {
            name = "";
          }
        }
        }
      }
      else {
        // For any other command type the parsed statement's table is used, or "" when there is no
        // statement.
        if (sql.GetStatement() != null) {
          name = sql.GetStatement().GetTableName();
        }
        else {
          name = "";
        }
      }

      return name;
    }

    protected internal string MapIgnoredType(string typeName)
    {
      string rs = typeName;

      // The list is built once from the ignoretypes property, lower-cased and split on commas. For
      // example, "Date,Time" gives ["date", "time"].
      if (this.ignoredTypes == null) {
        this.ignoredTypes = new SimpleList<string>();
        string ignore = this.Connection.GetConnectionProperty("ignoretypes");
        if ((ignore != null) && (!ignore.Equals(""))) {
          ignore = ignore.ToLower();
          try {
            string[] parts = ConnectionStringUtil.Split(ignore, ',');
            for (int i = 0; i < parts.Length; i++) { this.ignoredTypes.Add(parts[i]); }
          }
          catch (Exception e) {
           // A failed split is rethrown as an InvalidConnectionProperty error that includes the
           // lower-cased value.
           throw MessageFormatter.CreateError("InvalidConnectionProperty", "Incorrect value for the connection property Ignore Types. It must be a comma-separated string of types. The following value was provided: [{0}].", e, ignore);
          }
        }
      }

      if (this.ignoredTypes.Size() > 0) {
        // "*" maps every type to string. Otherwise the incoming name is compared lower-cased: with
        // ignoretypes "datetime", "DateTime" becomes "string" and "int" comes back unchanged.
        if ((this.ignoredTypes.Contains("*")) || (this.ignoredTypes.Contains(typeName.ToLower()))) {
          rs = "string";
        }
      }

      // A null input with an empty ignore list is returned as "string".
      if (rs == null) { rs = "string"; }  // be safe

      return rs;
    }

    /// <summary>
    ///  Gets the active provider schema.
    /// </summary>
    protected internal ProviderSchema GetActiveSchema()
    {
      string schemaName;

      if (this.activeSchema == null) {
        if (!this.Connection.HasOption(DbOptions.SupportsMultipleSchemas)) {
          // The connection doesn't care about the location metadata namespaces.
          schemaName = "GoogleCalendar";
        }
        else {
          // The connection cares about the location metadata namespaces.
          schemaName = this.Connection.GetSchemaName();
          if (ConnectionStringUtil.IsNullOrEmpty(schemaName)) {
            // If a schema name was not provided by the connection, we default it here.
            schemaName = "GoogleCalendar";
          }
        }
        // Runs only while the cache is empty, so the schema name is resolved once per instance.
        this.activeSchema = ProviderSchema.GetSchema(schemaName);
      }
      return this.activeSchema;
    }

    /// <summary>
    /// <para> Implements ExecuteQuery.</para>
    /// </summary>
    /// <param name="query">The query object.</param>
    /// <param name="parms">The query parameters.</param>
    /// <param name="baid">The current batch identifier.</param>
    /// <param name="queryCacheId">The identifier for the cached query.</param>
    /// <returns>An iterator over the query rows.</returns>
    protected virtual IResultSet ExecuteQueryCore(SQLQuery query, QueryParameterCollection parms,
                            int baid, string queryCacheId, ObjectDictionary queryProps)
    {
      // Query-type codes passed to the pagers: 0 for a call, 1 for insert or upsert, 2 for update
      // or merge, 3 for delete, 4 for getdeleted. Any other statement, such as SELECT, stays 0.
      int queryType = 0;

      int commandType = query.GetCommandType();
      SqlParser cmds = query.GetQuery();
      // Command type 4 and stored-procedure statements are checked first, so they get type 0
      // whatever their statement type.
      if ((commandType == 4) || (cmds.IsStoredProcedure())) {
        queryType = 0;
      }
      else {
        if (((cmds.GetStatementType() == StatementType.UPDATE) || (cmds.GetStatementType() == StatementType.MERGE))) {
          queryType = 2;
        }
        else {
          if ((cmds.GetStatementType() == StatementType.INSERT) || (cmds.GetStatementType() == StatementType.UPSERT)) {
            queryType = 1;
          }
          else {
            if (cmds.GetStatementType() == StatementType.DELETE) {
              queryType = 3;
            }
            else {
              if (cmds.GetStatementType() == StatementType.GETDELETED) {
                queryType = 4;
              }
            }
          }
        }
      }

      // Declared outside the try so the catch can close a fetcher that was created before a
      // failure.
      PagedResult qFetcher = null;
      IResultSet rs;
      try {
        ColumnInfoCollection paramMap = this.Connection.GetParameterColumns();
        // Columns are filtered against the connection's parameter columns before any slicing, so
        // the sliced and unsliced paths see the same adjusted query.
        SQLQuery fixedQuery = QueryHelper.FilterSelectColumns(query, paramMap);
        QuerySlicer slicer = (QuerySlicer)this.Connection.GetOptionObject(DbOptions.QuerySlicer);
        // With no slicer, or when slicing returns null or no queries, one pager handles the whole
        // query. Otherwise SlicedPagedResult runs each slice.
        if (slicer == null) {
          qFetcher = this.CreateResultSet(fixedQuery, parms, baid, queryType, queryCacheId, queryProps);
        }
        else {
          SQLQuery[] slicedqs = slicer.Slice(this.Connection, fixedQuery);
          if ((slicedqs != null) && (slicedqs.Length > 0)) {
            qFetcher = new SlicedPagedResult(this, slicedqs, parms, baid, 
                                queryType, queryCacheId, queryProps);
          }
          else {
            qFetcher = this.CreateResultSet(fixedQuery, parms, baid, queryType, queryCacheId, queryProps);
          }
        }

        // This global flag defaults to false, so BuildResult is used unless the newer paged
        // builder is switched on.
        if (ProviderConfig.OptionsBuilder.GetConfigAsBoolean(DbOptions.UseNewResultSetPolicy, false)) {
          rs = BuildPagedResultSet(query, baid, qFetcher);
        }
        else {
          rs = BuildResult(query, baid, qFetcher);
        }
      }
      catch (Exception) {
        // If there was an issue executing the query, make sure something (ie. the 
        // query thread pool) gets to cleanup.
        if (qFetcher != null) {
          // Closes a fetcher that was already built, so its resources are released, then rethrows
          // the original exception unchanged.
          qFetcher.Close();
        }
        throw;
      }

      return rs;
    }

    /// <summary>
    /// <para> Builds a result set for simple queries.</para>
    /// </summary>
    protected internal RowCountResultSet BuildResult(SQLQuery query, int baid, PagedResult qForCache)
    {
      SqlParser command = query.GetQuery();
      SqlTable table = null;

      // The number of affected rows.
      int affectedCount = 1;

      // The table comes from the statement. For command type 4 it comes from the third token of
      // the original text. Otherwise a "DUMMY" table stands in so later name lookups have a value.
      if (command.GetStatement() != null) {
        table = command.GetStatement().GetTable();
      }
      else if (query.GetCommandType() == 4) {
        SqlTokenizer tok = new SqlTokenizer(command.GetOriginal());
        string[] toks = TableNameParser.Tokenize(tok);
        if (toks.Length >= 3) {
          table = new SqlTable(toks[2]);
        }
      }
      if (table == null) {
        table = new SqlTable("DUMMY");
      }

      // first, let's figure out how we want to structure the results...
      string resultsInclude = GetDbOption().GetResultsIncludeSchema();

      // compute the columns
      SimpleList<HttpHeaderSet> columns;
      try {
        // On a missing-key error the ThrowsKeyNotFound property decides what happens. True
        // rethrows; otherwise the result has no columns, no schema mode and an affected count of
        // 0.
        columns = qForCache.GetColumns();
      }
      catch (ColumnKeyNotFoundException keyNfE) {
        if (this.Connection.GetBoolProperty("ThrowsKeyNotFound", false)) {
          throw;
        }

        columns = new SimpleList<HttpHeaderSet>();
        resultsInclude = "";
        affectedCount = 0;
      }

      bool isStandardQuery = QueryHelper.IsPassThroughQuery(this.Connection, query);
      bool isSingleInsert = QueryHelper.IsPlainStatement(query, this.Connection);

      // Row-returning queries get a full ResultSetWriter: SELECT, GETDELETED, XML, a plain insert,
      // or a pass-through query. Statements with a select clause report a success count; all
      // others return an EmptyResultSet.
      if ((command.GetSelect() != null) || (command.GetGetDeleted() != null)
          || (command.GetXml() != null) || isSingleInsert || isStandardQuery) {
        // For queries that interface with the API we need to generate a meta-ISR 
        // for the results.  The built-in meta-ISR types map to SELECT,
        // GETDELETED, and EXEC/SP queries.
        ISqlQueryVisitor pdMessage = null;
        SqlParser resultQuery;
        KeyedRows<string, ColumnInfoCollection> pdtMap;
        SimpleList<HttpHeaderSet> rsIsr = qForCache.GetResultSchema();
        // A pass-through query with a result schema is switched to FullSchema. With no result
        // schema the mode is cleared, so columns are generated from metadata below.
        if ((ConnectionStringUtil.IsNullOrEmpty(resultsInclude)) && (!(isStandardQuery))) {
          // No schema was requested; one is generated below.
        }
        else {
          if (rsIsr != null) {
            if ((isStandardQuery)) {
              resultsInclude = "FullSchema";
            }
          }
          else {
            // Can't return columns without a ISR.
            resultsInclude = null;
          }
        }

        if ((ConnectionStringUtil.IsNullOrEmpty(resultsInclude))) {
          if ((isSingleInsert)) {
            // A plain insert returns its inserted columns. When there are none, an empty result
            // with a count of 0 is returned at once.
            ColumnInfoCollection resultMap = qForCache.GetInsertColumns();
            if (resultMap.Count() <= 0) {
              return new EmptyResultSet(0);
            }

            pdtMap = new KeyedRows<string, ColumnInfoCollection>();
            // Map keys are lower-cased table names, matching the ToLower lookups on the map.
            pdtMap.Put((table.GetName().ToLower()), resultMap);

            resultQuery = ColumnResolver.BuildSelect(resultMap, table.GetName(), false);
          }
          else {
            // we need to generate now...
            pdtMap = this.Connection.GetColumnMap(command.GetStatement());
            if (command.GetSelect() != null && command.GetSelect().IsAsteriskQuery()) {
              resultQuery = AsteriskExpander.Expand(command, pdtMap, null);
            }
            else if (command.GetGetDeleted() != null) {
              TextBuffer sb = new TextBuffer();
              if (columns.Size() > 0) {
                // For GETDELETED, the DELETEBY value of the first column row lists the fields to
                // select. For example, "Id,Updated" on table Events gives SELECT [Id], [Updated]
                // FROM [Events]; without that value the select is built from the column map.
                string dbh = columns.Get(0).Get("DELETEBY");
                if ((!(ConnectionStringUtil.IsNullOrEmpty(dbh)))) {
                  string[] fieldNames = ConnectionStringUtil.SplitTrimmed(dbh, true, ',');
                  for (int j = 0; j < fieldNames.Length; j++) {
                    string field = fieldNames[j];
                    if (sb.Length() > 0) { sb.Append(", "); }
                    sb.Append("[").Append(field).Append("]");
                  }
                }
              }

              string tableName = table.GetName();
              if (sb.Length() > 0) {
                resultQuery = EvdeFen.Sql.SqlParser.Parse("SELECT " + sb.ToString() + " FROM [" + tableName + "]");
              }
              else {
                resultQuery = ColumnResolver.BuildSelectFor(pdtMap.Get(tableName.ToLower()), tableName, true, command.GetStatement());
              }
            }
            else {
              resultQuery = command;
            }
          }

          // Gets the definitions for all the columns.
          MetadataQuery metaq = new MetadataQuery(this.Connection);
          // A metadata query prepared on the original command gives the resolver its column
          // definitions.
          metaq.Prepare(command, null);
          pdMessage = new ColumnResolver(this.Connection, metaq, table.GetCatalog(), 
                                              table.GetSchema(), table.GetName(), 
                                              pdtMap);
        }
        else if (StringHelper2.EqualsIgnoreCase(resultsInclude, "FullSchema")) {
          // Uses the object family metadata with the columns in the columns
          // element in the root result set.
          pdMessage = new SchemaColumnResolver(this.Connection, table.GetName(), columns, rsIsr);
          resultQuery = ColumnResolver.BuildSelectFor(((SchemaColumnResolver)pdMessage).GetColumns(), table.GetName(), false,
                                            command.GetStatement());
        } 
        else {
          // Any schema mode other than empty or FullSchema is rejected with a keyword error.
          throw new KeywordException("", MessageFormatter.Format("Keyword not supported: '{0}'", resultsInclude));
        }

        // Only select-shaped result queries are visited; the resolver attaches column metadata to
        // them.
        if (resultQuery.GetSelect() != null) {
          // now, set the ISR - the resolver doesn't need it on the parse
          resultQuery.GetSelect().Accept(pdMessage);
        }

        // Prepared statement options related to column names and column
        // qualification in joins.
        bool fqcoljoins = this.Connection.GetBoolOption(DbOptions.ADOOpsFullColumnNameForJoins, false);
        bool tblaliasAsPrefix = this.Connection.GetBoolOption(DbOptions.ADOOpsTableAliasAsPrefix, true);
        bool joinqry = (command.GetStatement() != null) &&
                     (command.GetStatement().IsJoinQuery());

        ResultSetWriter rsq = new ResultSetWriter(resultQuery.GetStatement(), this.Connection, null);
        rsq.SetRows(columns);
        rsq.SetSource(qForCache);
        // Row-returning results report -1 affected rows.
        rsq.SetAffectedRows(-1);
        rsq.SetExecutionMode(ExecutionModes.FromBatchId(baid));
        rsq.SetFullColumnNamesForJoins(fqcoljoins);
        rsq.SetTableAliasAsPrefix(tblaliasAsPrefix);
        rsq.SetJoinQuery(joinqry);
        rsq.Initialize();

        return rsq;
      }
      else if (QueryHelper.HasSelectClause(command.GetStatement())) {
        // Counts the LastResultInfo rows whose Success value is boolean true. For example, rows
        // with true, false, true give 2.
        StackedResults stackedRs =  this.Connection.GetStackedResults();
        IResultSet errorInfoSet = stackedRs.GetResult("LastResultInfo");
        ColumnInfoCollection metadata = new ColumnInfoCollection(errorInfoSet.GetMetadata());

        int successIndex = metadata.FindColumnIndex("Success", null);
        int rowsAffected = 0;
        while (errorInfoSet.Next())
        {
            object success = errorInfoSet.GetValue(successIndex, 3);
            if ((success is bool) && ((bool)success))
            {
                rowsAffected++;
            }
        }
        return new EmptyResultSet(null, rowsAffected);
      }
      else {
        // Column rows are attached only when there is at least one. The count is 1 by default, or
        // 0 after a missing-key failure.
        return new EmptyResultSet(((columns != null) && (columns.Size() > 0))
                                      ? columns
                                      : null, affectedCount);
      }
    }

    /// <summary>
    /// <para> Builds a result set for simple queries.</para>
    /// </summary>
    protected internal IResultSet BuildPagedResultSet(SQLQuery query, int baid, PagedResult qForCache)
    {
      SqlParser command = query.GetQuery();
      // Command type 4 reads the table from the third token of the original text; other types use
      // the parsed statement's table.
      SqlTable table = this.GetTargetTable(command, query.GetCommandType());
      if (table == null) {
        table = new SqlTable("DUMMY");
      }

      // The number of affected rows, or -1 if unknown.
      int affectedCount = -1;

      // compute the columns
      SimpleList<HttpHeaderSet> columns;
      try {
        columns = qForCache.GetColumns();
      }
      catch (ColumnKeyNotFoundException keyNfE) {
        if (this.Connection.GetBoolProperty("ThrowsKeyNotFound", false)) {
          throw;
        }

        columns = new SimpleList<HttpHeaderSet>();
        // Only update, insert and delete get a count of 0 here; other statements keep -1, meaning
        // unknown.
        if ((command.GetStatement() != null)
            && ((command.GetUpdate() != null)
                || (command.GetInsert() != null)
                || (command.GetDelete() != null))) {
          // Some update is being attempted but the metadata returned no affected 
          // rows (the server must have done nothing). Let's provide a rows 
          // affected of zero meaning that this modification doesn't affect any 
          // rows as it should have.
          affectedCount = 0;
        }
      }

      IResultSet stmntRs;
      // A writer comes back only for statements with a select clause. Null means the rows are
      // built below.
      ResultSetWriter pdp = BuildStatusResult(command.GetStatement(), table,
                             query.GetBatchId());
      if (pdp != null) {
        // some statement execution returned a result (ie insert), so use it
        stmntRs = pdp;
      }
      else {
        SqlTable updateTarget = table;
        SimpleList<HttpHeaderSet> rsIsr = qForCache.GetResultSchema();
        if ((columns != null) && (columns.Size() > 0)) {
          // A leading row with @affectedrows carries only the count, so it is parsed (with -1 as
          // fallback) and removed before output. For example, "5" sets the count to 5 and the next
          // row becomes the first.
          string ar = columns.Get(0).Get("@affectedrows");
          if ((!(ConnectionStringUtil.IsNullOrEmpty(ar)))) {
            affectedCount = ConnectionStringUtil.ParseInt(ar, -1);
            columns.RemoveAt(0);  // remove row projection, it has no ISR
          }
        }

        SqlQueryStatement standardQuery;
        ISqlQueryVisitor pdMessage;
        KeyedRows<string, ColumnInfoCollection> pdtMap = null;
        // A non-empty result schema takes precedence: columns come from it and pdtMap stays null.
        if ((rsIsr != null) && (rsIsr.Size() > 0)) {
          pdMessage = new SchemaColumnResolver(this.Connection, updateTarget.GetName(), columns, rsIsr);
          standardQuery = ColumnResolver.BuildSelectFor(((SchemaColumnResolver)pdMessage).GetColumns(), updateTarget.GetName(), false, command.GetStatement()).GetSelect();
        }
        else {
          if (command.GetSelect() != null) {
            pdtMap = this.Connection.GetColumnMap(command.GetStatement());
            if ((command.GetSelect().IsAsteriskQuery())) {
              standardQuery = AsteriskExpander.Expand(command, pdtMap, null).GetSelect();
            }
            else {
              standardQuery = command.GetSelect();
            }
          }
          else if (command.GetGetDeleted() != null) {
            pdtMap = this.Connection.GetColumnMap(command.GetStatement());

            TextBuffer sb = new TextBuffer();
            if ((columns.Size() > 0)) {
              string dbh = columns.Get(0).Get("DELETEBY");
              if ((!(ConnectionStringUtil.IsNullOrEmpty(dbh)))) {
                string[] fieldNames = ConnectionStringUtil.SplitTrimmed(dbh, true, ',');
                for (int j = 0; j < fieldNames.Length; j++) {
                  string field = fieldNames[j];
                  if (sb.Length() > 0) { sb.Append(", "); }
                  sb.Append("[").Append(field).Append("]");
                }
              }
            }

            string tableName = updateTarget.GetName();
            if (sb.Length() > 0) {
              standardQuery = EvdeFen.Sql.SqlParser.Parse("SELECT " + sb.ToString() + " FROM [" + tableName + "]").GetSelect();
            }
            else {
              standardQuery = ColumnResolver.BuildSelectFor(pdtMap.Get(tableName.ToLower()), tableName, true, command.GetStatement()).GetSelect();
            }
          }
          else if (QueryHelper.IsPlainStatement(query, this.Connection)) {

            ColumnInfoCollection fm;
            fm = qForCache.GetInsertColumns();
            if (fm.Count() > 0) {
              pdtMap = new KeyedRows<string, ColumnInfoCollection>();
              pdtMap.Put((updateTarget.GetName().ToLower()), fm);
              standardQuery = (ColumnResolver.BuildSelect(fm, updateTarget.GetName(), false).GetSelect());
            }
            else {
              standardQuery = null;
            }
          }
          else {
            // For any other statement the count is cached for the batch, and the writer gets
            // neither a query nor rows.
            CacheInsertResult(updateTarget, columns, 
                                  affectedCount, query.GetBatchId());
            standardQuery = null;
            columns = null;
          }

          // A resolver is built only when there is a query to resolve; otherwise it stays null and
          // the visit below is skipped.
          if ((standardQuery != null)) {
            // Gets the definitions for all the columns.
            MetadataQuery metaq = new MetadataQuery(this.Connection);
            metaq.Prepare(command, null);
            pdMessage = new ColumnResolver(this.Connection, metaq, updateTarget.GetCatalog(), 
                                                  updateTarget.GetSchema(), 
                                                  updateTarget.GetName(), pdtMap);
          }
          else {
            pdMessage = null;
          }
        }

        if (standardQuery != null && pdMessage != null) {
          // now, set the ISR - the resolver doesn't need it on the parse
          standardQuery.Accept(pdMessage);
        }

        // Prepared statement options related to column names and column
        // qualification in joins.
        bool fqcoljoins = this.Connection.GetBoolOption(DbOptions.ADOOpsFullColumnNameForJoins, false);
        bool tblaliasAsPrefix = this.Connection.GetBoolOption(DbOptions.ADOOpsTableAliasAsPrefix, true);
        bool joinqry = (command.GetStatement() != null) &&
                       (command.GetStatement().IsJoinQuery());

        // new-style
        ResultSetWriter xx;
        xx = new ResultSetWriter(standardQuery, this.Connection, null);
        xx.SetRows(columns);
        xx.SetSource(qForCache);
        xx.SetAffectedRows(affectedCount);
        xx.SetExecutionMode(ExecutionModes.FromBatchId(baid));
        xx.SetFullColumnNamesForJoins(fqcoljoins);
        xx.SetTableAliasAsPrefix(tblaliasAsPrefix);
        xx.SetJoinQuery(joinqry);
        // Registers this instance so OnNextPage adds a NextPageToken status row as each page
        // downloads.
        xx.AddNextPageWatcher(this);
        // With ShowAPICallColumn set, a status row is also added before the writer is initialized.
        if (this.Connection.GetBoolProperty("ShowAPICallColumn", false)) {
          AddPageStatus(xx);
        }
        xx.Initialize();
        stmntRs = xx;
      }

      return stmntRs;
    }

    /// <summary>
    /// <para>Adds additional status information to a result set.</para>
    /// </summary>
    private void AddPageStatus(ResultSetWriter suRs)
    {
      // A writer with no source gets no status row.
      PagedResult processor = suRs.GetSource();
      if (processor != null) {
        HttpHeaderSet statusRow = RowFactory.CreateRow();
        statusRow.Set("NextPageToken", processor.GetNextPageToken());
        
        suRs.AddStatusRow(statusRow);
      }
    }

    /// <summary>
    /// <para>Builds a status result from the last result info.</para>
    /// </summary>
    private ResultSetWriter BuildStatusResult(SqlStatement stmt, SqlTable tbl, string batchId)
    {
      ResultSetWriter rs;

      if (QueryHelper.HasSelectClause(stmt)) {
        StackedResults stackedRs =  this.Connection.GetStackedResults();
        IResultSet errorInfoSet = stackedRs.GetResult("LastResultInfo");
        ColumnInfoCollection metadata = new ColumnInfoCollection(errorInfoSet.GetMetadata());

        int successIndex = metadata.FindColumnIndex("Success", null);
        int affectedIndex = metadata.FindColumnIndex("AffectedRows", null);

        int rowsAffected = 0;
        while (errorInfoSet.Next())
        {
            // A plain object stands for "no value". It is not an int, so when there is no
            // AffectedRows column the Success check decides instead.
            object affected = new object();
            if (affectedIndex >= 0)
            {
                affected = errorInfoSet.GetValue(affectedIndex, 11);
            }
            // Each row adds its integer AffectedRows, or else 1 when Success is true. For example,
            // rows with AffectedRows 3 and 2 give 5.
            if (affected is int)
            {
                rowsAffected += (int)affected;
            }
            else if (successIndex >= 0)
            {
                object success = errorInfoSet.GetValue(successIndex, 3);
                if ((success is bool) && ((bool)success))
                {
                    rowsAffected++;
                }
            }
        }

        // An empty writer with no rows or statement that carries only the affected-row count.
        rs = new ResultSetWriter((SimpleList<HttpHeaderSet>)null, (SqlStatement)null, (IProviderHost)null, (SqlExecutor)null);
        rs.SetAffectedRows(rowsAffected);

        // The same total is cached for the table and batch, with no column rows.
        CacheInsertResult(tbl, null, rowsAffected, batchId);
      }
      else {
        rs = null;
      }

      return rs;
    }

    /// <summary>
    /// <para>Gets the table name at the table position.</para>
    /// </summary>
    private SqlTable GetTargetTable(SqlParser command, int qType)
    {
      SqlTable table;

      // Type 4 takes the third token of the original text, with "DUMMY" when there are fewer than
      // three tokens. Other types use the statement's table, or "DUMMY" when there is no
      // statement.
      if (qType == 4) {
        SqlTokenizer tok = new SqlTokenizer(command.GetOriginal());
        string[] toks = TableNameParser.Tokenize(tok);
        if (toks.Length >= 3) {
          table = new SqlTable(toks[2]);
        }
        else { table = new SqlTable("DUMMY"); }
      }
      else if (command.GetStatement() != null) {
        table = command.GetStatement().GetTable();
      }
      else { table = new SqlTable("DUMMY"); }

      return table;
    }

    /// <summary>
    /// <para>Caches a default insert result.</para>
    /// </summary>
    private void CacheInsertResult(SqlTable tableName, SimpleList<HttpHeaderSet> columns, 
                                   int affectedCount, string batchId)
    {
      CacheTableWriter cache = this.Connection.GetCacheWriter();
      cache.Store(tableName, batchId, columns, affectedCount);
    }

    /// <summary>
    /// <para>Proxies call to the method lookup instance.</para>
    /// </summary>
    protected internal SimpleList<HttpHeaderSet> FetchRows(SQLQuery sq, QueryParameterCollection parameters,
                            int baId, object cacheId, ObjectDictionary qProps,  int queryType, 
                            ReconnectMode reconnectMode)
    {
      ResultCollector coll = new ResultCollector();
      // Bundles the query, parameters, batch, cache id, query type and reconnect mode; the
      // collector is attached through the context.
      QueryRequest request = new QueryRequest(sq, parameters, baId, cacheId, queryType, reconnectMode, qProps);
      HttpClientHelper env = this.GetSession().CreateContext(request, coll);

      ResponseReader reader = CreateReader(env, cacheId, qProps);

      // The retry policy drives the reader. If it recorded any errors, the first one is thrown and
      // the rows read are not returned.
      RetryPolicy retry = new RetryPolicy(this.Connection, reader);
      retry.Run();

      SimpleList<RetryRule> errors = retry.GetErrors();
      if (errors.Size() > 0) {
        throw errors.Get(0);
      }
      
      return reader.GetRows();
    }

    protected internal string ResolveCatalog(string catalog)
    {
      // Only null falls back to the connection's catalog; an empty string is kept as given.
      if (catalog == null) {
        catalog = this.Connection.GetCatalogName();
      }
      return catalog;
    }

    protected internal string ResolveSchema(string schema)
    {
      // Only null falls back to the connection's schema name.
      if (schema == null) {
        schema = this.Connection.GetSchemaName();
      }
      return schema;
    }

    protected internal static string CombinePath(string path, string t)
    {
      string file;

      // Trims one trailing slash, then a trailing "db.rsc", and joins the parts with "/". For
      // example, ("dir/", "Events.rsd") gives "dir/Events.rsd" and ("dir", "/x") gives "dir/x".
      if (path.EndsWith("/")) {
        path = StringHelper2.Substring(path, 0, path.Length - 1);
      }
      if (path.EndsWith("db.rsc")) {
        path = StringHelper2.Substring(path, 0, path.Length - "db.rsc".Length);
      }

      if (t.StartsWith("/")) {
        file = path + t;
      }
      else {
        // An empty path returns the name on its own, for example ("", "x") gives "x".
        if (!(ConnectionStringUtil.IsNullOrEmpty(path))) {
          file = path + "/" + t;
        }
        else {
          file = t;
        }
      }

      return (file);
    }

    protected internal static void AddPair(SimpleList<string> damHeaders, 
                                      string headerName, 
                                      string headerValue)
    {
      // Pairs are stored flat as name, value, name, value. A null or empty name or value is
      // skipped.
      if (ConnectionStringUtil.IsNullOrEmpty(headerName) || ConnectionStringUtil.IsNullOrEmpty(headerValue)) {
        return;
      }
      if (damHeaders == null) {
        damHeaders = new SimpleList<string>();
      }
      // An existing name, matched without regard to case, has its value slot replaced instead of a
      // second pair being added.
      int pos = FindPairIndex(damHeaders, headerName);
      if ((pos > -1)) {
        // The header has already been added. We'll just update the value.
        damHeaders.Set(pos + 1, headerValue);
      }
      else {
        // The header has not been added.
        damHeaders.Add(headerName);
        damHeaders.Add(headerValue);
      }
    }

    protected internal static int FindPairIndex(SimpleList<string> pairs, string key)
    {
      int len = pairs.Size();
      // Steps by two so only name slots are compared, and returns the name's index; the value sits
      // at index+1. For example, [Accept, json, Auth, x] with key "auth" returns 2.
      for (int i = 0; (i < len); i += 2) {
        string name = pairs.Get(i);
        if ((key.Equals(name, (StringComparison.OrdinalIgnoreCase)))) {
          return (i);
        }
      }
      return (-1);
    }

    public virtual ResponseReader CreateReader(HttpClientHelper context, object cacheId, ObjectDictionary qp)
    {
      // The default reader runs the schema script through the shared session; overrides can return
      // a different reader.
      return new ScriptReader(this.GetSession(), context, cacheId, qp);
    }

    internal virtual ResponseReader CreateHttpReader(HttpClientHelper context, object cacheId, SQLQuery q, ObjectDictionary qp, 
                                  HttpReaderOptions options)
    {
      ResponseReader res;

      // The UseNewHttpApi flag defaults to false, which selects the legacy reader; that reader
      // alone also receives the query.
      if (!ProviderConfig.OptionsBuilder.GetConfigAsBoolean(DbOptions.UseNewHttpApi, false)) {
        res = new LegacyHttpReader(this.GetSession(), context, cacheId, qp, q, options);
      }
      else {
        res = new HttpApiReader(this.GetSession(), context, cacheId, qp, options);
      }

      return res;
    }

    internal Pager CreatePager(SQLQuery query, QueryRequest request)
    {
      // The connection's PagingMode option, with Default as fallback, is resolved per query to
      // pick the pager.
      PagingStrategy pagingMode = (PagingStrategy)this.Connection.GetOption(DbOptions.PagingMode, PagingStrategy.Default);

      Pager next;
      // see if this paging mode even works for this table
      if (pagingMode.Resolve(this.Connection, query) == PagingStrategy.Unpaged)
      {
        // Unpaged queries get a single-page pager whose context has no result collector.
        HttpClientHelper env = this.GetSession().CreateContext(request, null);
        
        next = new SinglePagePager(this, this.Connection, env,
                 request.GetQuery(), request.GetParameters(), 
                 request.GetTarget(), request.GetProperties());
      }
      else {
        ResultCollector coll = new ResultCollector();
        // Paged queries get a procedure pager backed by a fresh collector.
        HttpClientHelper env = this.GetSession().CreateContext(request, coll);

        next = new ProcedurePager(this, this.Connection, env,
                 request.GetQuery(), request.GetParameters(), 
                 request.GetTarget(), request.GetProperties());
      }

      return next;
    }
    
    /// <summary>
    /// <para>Gets the processor that has the state for the query.</para>
    /// </summary> 
    internal PagedResult CreateResultSet(SQLQuery query, QueryParameterCollection parameters, int batchId, 
                          int queryType, string cacheId, ObjectDictionary queryProps) 
    { 
      QueryRequest request = new QueryRequest(query, parameters, batchId, cacheId, queryType, 
                                          ReconnectMode.Retry, queryProps);

      PagedResult target;

      // Client-side paging needs both the connection option and the UseClientSidePaging property.
      // An OFFSET above 0 uses the regular pager directly.
      if (this.Connection.HasOption(DbOptions.ClientPagingMode) &&
          this.Connection.GetBoolProperty("UseClientSidePaging", false)) {
        SqlQueryStatement selectStatement = query.GetQuery().GetSelect();
        if ((selectStatement != null) && (selectStatement.GetOffset() > 0)) {
          target = this.CreatePager(query, request);
        } else {
          // client paging enabled, but no row skip, so we still need a provider
          // pager to render results into chunks.
          Pager clientPager = CreatePager(query, request);
          
          // A second context without a collector backs the single-page pager. ClientSidePager
          // pairs it with the regular pager.
          HttpClientHelper env = this.GetSession().CreateContext(request, null);
          
          Pager clientRsP = new
            SinglePagePager(this, this.Connection, env,
                     request.GetQuery(), request.GetParameters(),
                     request.GetTarget(), request.GetProperties());
          
          target = new ClientSidePager(clientPager, clientRsP);
        }
      }
      else if (this.Connection.GetIntOption(DbOptions.ParallelLevel, 0) > 0 &&
          this.Connection.GetIntProperty("ParallelLevel", 0) > 1) {
        // Parallel paging needs the ParallelLevel option above 0 and the ParallelLevel property
        // above 1. With the property at 1, the regular pager is used instead.
        HttpClientHelper env = this.GetSession().CreateContext(request, null);
        
        target = new ParallelPager(this, this.Connection, env,
                      request.GetQuery(), request.GetParameters(),
                      request.GetBatchId(), request.GetTarget(),
                      request.GetProperties(), request.GetReconnectMode());
      }
      else {
        target = CreatePager(query, request);
      }

      return target;
    }

    /// <summary>
    /// <para>Gets the session manager, creating it on first use.</para>
    /// </summary>
    internal SessionManager GetSession()
    {
      SessionManager lookup;

      // Created once per instance, with this instance and the connection passed in. Later calls
      // return the same manager.
      if (session == null) {
        session = new SessionManager(this.Connection, this);
      }

      lookup = session;
      return lookup;
    }
  }
}

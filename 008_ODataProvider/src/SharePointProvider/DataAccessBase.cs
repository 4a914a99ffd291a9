/*
 * Runs SQL queries against SharePoint by turning each one into a script or operation request and
 * wrapping the replies in result sets; this is the shared base for a chain of data-access nodes.
 * RunQuery maps the statement kind to an operation code. It then goes through ExecuteRequestByName
 * and ExecuteWithRetry, where PrepareRequest configures the session and sets the request method,
 * and BuildQueryResult turns the collected responses into column metadata and a result set.
 * Instance state is shared across calls: the session is created on first use, paging state is set
 * by StartPaging and read back by RunQuery and BuildQueryResult, and several connection properties
 * are read once and cached. SetConnection must run before any member that touches Connection.
 */
using System;
using EvdeFen.Sql;
using System.Data;
using System.Data.Common;
using System.Threading;
using System.Diagnostics;

namespace SharePointProvider {
  /// <summary>
  /// Nodes form a chain: each holds the next access and a parent link, and shares one
  /// SharePointConnection2 that SetConnection passes down the chain.
  /// </summary>
  abstract class DataAccessBase : IDataAccess, IDataNode, IQueryEvaluation {
    internal static ConfigurationOption GenerateSchemaFilesFlag = new ConfigurationOption(1, "GenerateSchemaFiles");
    private ScriptCache scriptCache;
    protected internal IDataAccess NextAccess;
    protected internal IDataNode Parent;
    protected internal SharePointConnection2 Connection;
    /// <summary>
    /// Null means no further page is pending; StartPaging sets it, and ResetPagedResult and
    /// BuildQueryResult can clear it.
    /// </summary>
    private PagedResultSet pagedResult = null;
    private RequestSession session;
    /// <summary>
    /// -1 means the "maxprecision" property has not been read yet; 0 means no override is
    /// configured.
    /// </summary>
    private int maxPrecision = -1;
    /// <summary>
    /// Null means the "ignoretypes" property has not been loaded yet; after the first
    /// ResolveColumnType call it is a list, possibly empty.
    /// </summary>
    private ItemList<string> ignoredTypes = null;
    /// <summary>
    /// Registering this node as the parent of the next one lets FindCommand later climb from any
    /// node up to the enclosing Command.
    /// </summary>
    protected internal DataAccessBase(IDataAccess next) {
      this.NextAccess=next;
      if(this.NextAccess!=null){
        this.NextAccess.SetParent(this);
      }
    }
    public void SetParent(IDataNode parent){
      this.Parent=parent;
    }
    public IDataNode GetParent(){
      return this.Parent;
    }
    /// <summary>
    /// The cast fails with InvalidCastException for any other connection type; forwarding the same
    /// connection keeps every node in the chain on one connection.
    /// </summary>
    public virtual void SetConnection(IDataConnection connection){
      this.Connection=(SharePointConnection2)connection;
      if(this.NextAccess!=null){
        this.NextAccess.SetConnection(connection);
      }
    }
    public DbOption GetDbOption(){
      return Connection.BuildDbOption();
    }
    public IDataAccess GetNext(){
      return this.NextAccess;
    }
    /// <summary>
    /// The base class only delegates, so the last node in the chain returns null unless a subclass
    /// overrides this.
    /// </summary>
    public virtual IResultSet PrepareQuery(SQLQuery query){
      if(this.NextAccess!=null){
        return this.NextAccess.PrepareQuery(query);
      }
      else{
        return null;
      }
    }
    /// <summary>
    /// Resolves the name under the schema location, then runs it as a raw request with operation 1,
    /// which PrepareRequest sends as POST with FetchMode.Q.
    /// </summary>
    public ItemList<IDataNode2> ExecuteDescriptorFile(String name,bool isDescriptor){
      RequestParameters parameters=new RequestParameters();
      parameters.W("@info","1");
      string path=ResolveDescriptorPath(name,isDescriptor);return ExecuteRawRequest(path,parameters,1,FetchMode.Q);}    
    /// <summary>
    /// Unlike ExecuteDescriptorFile, the name is passed on unchanged with no path resolution or
    /// extension added.
    /// </summary>
    public ItemList<IDataNode2> ExecuteInfoQuery(String name){
      RequestParameters parameters=new RequestParameters();
      parameters.W("@info","1");
      return ExecuteRawRequest(name,parameters,1,FetchMode.Q);}    
    public abstract bool GetAutoCommit();
    public abstract void SetAutoCommit(bool autoCommit);
    public abstract void BeginTransaction();
    public abstract void CommitTransaction();
    public abstract void RollbackTransaction();
    public abstract int GetIsolationLevel();
    public abstract void SetIsolationLevel(int level);
    public abstract String[] GetCatalogs();
    /// <summary>
    /// Both this and GetConnection delegate to the IQueryEvaluation obtained from the connection
    /// rather than answering from this node.
    /// </summary>
    public IQueryEvaluationResult CanExecute(EvdeFen.Sql.SQLQuery query) {
      IQueryEvaluation evaluation   = Connection.Uw();
      IQueryEvaluationResult result = evaluation.CanExecute(query);
      return result;
    } 
    public IDataConnection GetConnection() {
      IQueryEvaluation evaluation   = Connection.Uw();
      return evaluation.GetConnection();
    } 
    public abstract SchemaInfo[] GetSchemas(string catalog);
    public abstract TableInfo[] GetTables(string catalog, string schema);
    public abstract TableInfo[] GetViews(string catalog,string schema);
    public abstract ColumnInfo[] GetColumns(string catalog, string schema, string table);
    public abstract SpInfo[] GetProcedures(string catalog, string schema);
    public abstract SpParameterInfo[] GetProcedureParameters(string catalog,string schema,string procedure);
    public abstract IResultSet ExecuteQuery(SQLQuery query, ItemList<QueryParameter> parameters, int behavior);
    public abstract void TestConnection();
    public abstract void Connect();
    public abstract void Disconnect();
    /// <summary>
    /// For example, name "Lists" with isDescriptor true becomes CombinePath(schemaLocation,
    /// "Lists") + ".rsd", while "Lists.xml" is combined with the location unchanged.
    /// </summary>
    protected internal string ResolveDescriptorPath(String name,bool isDescriptor){
      // A name with no dot gets the extension for its kind: descriptor gives "x.rsd" and otherwise
      // "x.mirorel". A name that contains a dot is used as it stands.
      return((name.IndexOf('.')<0)?CombinePath(Connection.GetSchemaLocation(),name)+(isDescriptor?".rsd":".mirorel"):CombinePath(Connection.GetSchemaLocation(),name));}
    protected internal void ResetPagedResult(){
      pagedResult = null;}
    /// <summary>
    /// Command type 4 prefers the callable's procedure name, then the exec's table name, then the
    /// original query text; other types use the statement's table name, or "" when there is no
    /// statement.
    /// </summary>
    protected internal static string GetTargetName(SqlParser parser,int commandType){
      string name;
      
      if(commandType==4){
        if(parser.GetCallable()!=null){
          name=parser.GetCallable().GetSPName();
        }
        else if(parser.GetExec()!=null){
          name=parser.GetExec().GetTableName();
        }
        else{
          name=parser.GetOriginal();
        }
      }else if(parser.GetStatement()!=null){
        name=parser.GetStatement().GetTableName();
      }
      else{
        name="";
      }   
      return name;     
    }
    /// <summary>
    /// Starts from the given size, lets a missing or non-positive size on a string type take the
    /// connection's default column size, and then lets a positive maxprecision property replace the
    /// size of decimal, double and float columns.
    /// </summary>
    protected internal string ResolveMaxPrecision(String size,string type){
      string result= size;      
      // A size that is not a number is swallowed here, so the original size text is kept and the
      // max-precision step below still runs.
      try{
        int parsedSize=0;
        if( size!=null && size.Length > 0 ){
          parsedSize=Int32.Parse(result);
        }            
        // Example: size "" with type "string" leaves parsedSize at 0, so the result becomes the
        // connection's default column size as text.
        if( parsedSize <= 0 && SplitHelper.D(type,"string") ){
          result=""+Connection.GetDefaultColumnSize();
        }
      }catch(Exception){
        // do nothing, ok if can't convert into numbers
      }
      
      if(maxPrecision==-1){//only call connection property and parse the value once
        string property=Connection.GetConnectionProperty("maxprecision");
        // It is set to 0 before parsing so that a missing or empty property is also cached, and
        // the property is not looked up again.
        maxPrecision=0;
        if(property!=null && !property.Equals("")){
          try{
            maxPrecision= BoolParser.k(property); 
          }catch(Exception){
            throw ExceptionFactory.S("InvalidConnectionProperty", "Incorrect value for the connection property Max Precision. It requires an integer. The following value was provided: {0}.", property);
          }
        }                        
      }
     
      // Example: with maxprecision 18, type "Decimal" lowercases to "decimal" and the result is
      // "18" whatever size was passed in.
      if(maxPrecision>0){
        type=type.ToLower();
        if(type.Equals("decimal") || type.Equals("double") || type.Equals("float")){
          result=""+maxPrecision;
        }
      }
      
      return result;
    }
     
    /// <summary>
    /// Maps a column type to "string" when the "ignoretypes" property names it, or names "*", and
    /// also when the type is null; any other type is returned unchanged.
    /// </summary>
    protected internal string ResolveColumnType(string type){
      string result=type;
      if(ignoredTypes==null){
        ignoredTypes=new ItemList<string>();
        string property = Connection.GetConnectionProperty("ignoretypes");
        
        if(property != null && !property.Equals("") ){
          // Lowercasing the property here and the type in the lookup below makes the match ignore
          // case; for example "DateTime" matches an entry "datetime".
          property=property.ToLower();
          try{
            string[] types=CamlHelpers.mP(property,',');
            for(int i=0;i<types.Length;i++){
              ignoredTypes.Add(types[i]);
            }
          }catch(Exception){
            throw ExceptionFactory.S("InvalidConnectionProperty", "Incorrect value for the connection property Ignore Types. It must be a comma-separated string of types. The following value was provided: [{0}].", property);
          }
        }
      }
      if(ignoredTypes.e() >0){
        if(ignoredTypes.Contains("*") || ignoredTypes.Contains(type.ToLower())){
          result="string";
        }
      }
      //default to string
      if(result==null){
        result="string";
      }
      return result;
    }
    /// <summary>
    /// The cache is created on first call and reused for the lifetime of this node; the
    /// multiple-schemas option always selects the "SharePoint" name.
    /// </summary>
    protected internal ScriptCache GetSchemaResolver(){
      if(scriptCache == null)    {
        string schema;
        if(AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas)) {
          schema="SharePoint";
        }
        else
        {
          schema=Connection.GetSchemaName();
          // When CamlHelpers.kn flags the connection's schema name, the fixed "SharePoint" name is
          // used instead.
          if(CamlHelpers.kn(schema))
          {
            schema="SharePoint";
          }
        }
        scriptCache=ScriptCache.ForName(schema);
      }
      return scriptCache;
    }
    /// <summary>
    /// Operation codes are 0 for selects, stored procedures and command type 4, 1 for insert and
    /// upsert, 2 for update, 3 for delete and 4 for get-deleted; PrepareRequest turns them into
    /// GET, POST, MERGE, DELETE and GETDELETED.
    /// </summary>
    protected internal IResultSet RunQuery(SQLQuery query,ItemList<QueryParameter> parameters,int behavior,string name,RequestParameters requestParameters){
      int operation=0;
      int commandType= query.GetCommandType();
      SqlParser parser=query.GetQuery();      
      
      if(commandType==4 || parser.IsStoredProcedure()){
        // skip
      }else if (parser.GetStatementType() == EvdeFen.Sql.StatementType.UPDATE){
        operation=2;
      }else if(parser.GetStatementType() == EvdeFen.Sql.StatementType.INSERT || parser.GetStatementType() == EvdeFen.Sql.StatementType.UPSERT){
        operation=1;
      }else if (parser.GetStatementType() == EvdeFen.Sql.StatementType.DELETE){
        operation=3;
      }else if (parser.GetStatementType() == EvdeFen.Sql.StatementType.GETDELETED){
        operation=4;
      }
      Command command=FindCommand();
      long startTime=Stopwatch.e();
      // Passing true for useOperations lets a configured IOperation take over from the named
      // script.
      ItemList<IDataNode2> responses=ExecuteRequestByName(query,parameters,behavior,name,requestParameters, operation, FetchMode.C, true);
      // Only reads (0) and get-deleted queries (4) can page, and the next-page token is looked for
      // in the last response only.
      if(responses.e()>0 && (operation== 0 || operation==4) ){
        IDataNode2 last=responses.cf(responses.e()-1);
        StartPaging(last,requestParameters,name,query,parameters,Stopwatch.e());
      }
      
      if(FlagHelper.j(behavior) && responses.e()>1){// parent call expects one per result
        ItemList<IDataNode2> first=new ItemList<IDataNode2>();
        first.Add(responses.cf(0));
        responses=first;
      }
      
      QueryResult result=BuildQueryResult(command,parser,commandType,behavior,responses);
      // When no page is pending, the timing call uses the enclosing Command's value if there is
      // one; otherwise it uses the paged result's own value.
      if(pagedResult==null){
        if(command!=null){
          startTime=command.Q;
        }
        TypeMapper.k(Connection,parser,0,result.ii(),startTime);      
      }else{
        TypeMapper.S(Connection,pagedResult.T(),result.ii(),startTime);
      }
      return result;
    }    
    protected internal string GetCatalogOrDefault(string catalog){
      return(catalog!=null)?catalog:Connection.GetCatalogName();
    }
    protected internal string GetSchemaOrDefault(string schema){
      return(schema!=null)?schema:Connection.GetSchemaName();
    }
    /// <summary>
    /// Starts paging only when the response carries a non-empty "rows@next" value that differs from
    /// pagedResult.T(); an equal value or a missing one sets pagedResult to null, which ends
    /// paging.
    /// </summary>
    protected internal PagedResultSet StartPaging(IDataNode2 response,RequestParameters requestParameters,string name,SQLQuery query,ItemList<QueryParameter> parameters,long startTime){
      string nextToken=response.FindText("rows@next");
      
      if(nextToken!=null && !nextToken.Equals("") && (pagedResult==null || !nextToken.Equals(pagedResult.T()))){  
        // The token is written into the shared request parameters so the PagedResultSet sends it
        // with its next request.
        requestParameters.W("rows@next",nextToken);
        pagedResult=new PagedResultSet(this, query.GetQuery(), parameters, name, requestParameters, nextToken, startTime);
      }else{
        pagedResult=null;
      }
      return pagedResult;
    }
    
    /// <summary>
    /// Builds a column list for procedure-style results: first the procedure parameters for which
    /// reader.Z returns 4, then a string column of size 2000 for every key found in the responses.
    /// </summary>
    private ColumnFilter BuildProcedureColumns(String catalog,String schema,String table,ItemList<IDataNode2> responses){
      ColumnReader reader = Connection.GetProcedureParameterList(catalog,schema,table);
      ItemList<ColumnInfo> columns=new ItemList<ColumnInfo>();
	  string catalogName,schemaName;
	  int ordinal;
      ItemList<string> names=new ItemList<string>();      
      if(reader.k() >0){        
        for(int i=0;i<reader.k();i++){
          if(reader.Z(i)==4){
            string paramCatalog=reader.u(i),paramSchema=reader.R(i),paramTable=reader.y(i),paramName=reader.T(i);
            int size=reader.n(i);
            ordinal=reader.sf(i);
            string dataType=ColumnBuilder.W(reader.M(i));
            columns.Add(ColumnBuilder.E(paramCatalog,paramSchema,paramTable,paramName,""+size,ordinal,dataType ,false,true,"","","","",false,null,false));
            names.Add(paramName);
          }
        }
      }
      catalogName=catalog;
      if(catalogName==null){
        catalogName = Connection.GetCatalogName();
      }
      schemaName=schema;
      if(schemaName==null){
        schemaName=Connection.GetSchemaName();
      }
      // Response-derived columns number their ordinals from 0 again, separately from the parameter
      // columns added above.
      ordinal=0;
      // add primary dummy column for upserts too
      using(ItemEnumerator<IDataNode2> enumerator = responses.a()){
        while(enumerator.MoveNext()){
          IDataNode2 response=enumerator.Current;
          string[] keys=response.ListKeys();
          for(int k=0;k<keys.Length;k++){
            string key=keys[k];
            int count=response.CountOf(key);
            // On a read-only connection a key that repeats still gives a single column, so none of
            // the "#" names are produced.
            if(Connection.IsReadOnly()){//parameters only have 1 set of primary values, not multiple sets to upsert
              count=(count > 0) ? 1 : 0;
            }

            // Example: key "Title" appearing 3 times adds "Title#", then "Title#" followed by
            // CamlHelpers.kx of 1, 2 and 3; a key that appears once keeps its plain name.
            if (count>1){// add aggregate column, convention used only for inserts
              string aggregateName = key+"#";
              if (!ContainsName(names, aggregateName)){
                columns.Add(ColumnBuilder.E(catalogName,schemaName,table, aggregateName, "2000", ordinal++,"string" ,false,true,"","","","",false,null,false));
                names.Add(aggregateName);
              }            
            }
            for (int j = 0; j < count; j++){
              string columnName;
              if (count>1){
                columnName = key+"#"+CamlHelpers.kx(j+1);
              }else{
                columnName=key;
              }
              // ContainsName stops duplicates when several responses, or a procedure parameter,
              // share a key; the first occurrence keeps its ordinal.
              if (!ContainsName(names, columnName)){
                columns.Add(ColumnBuilder.E(catalogName, schemaName, table, columnName, "2000", ordinal++,"string" ,false,true,"","","","",false,null,false));
                names.Add(columnName);
              }
            }
          }
        }
      }      
      ColumnFilter result=new ColumnFilter(columns.n(typeof(EvdeFen.Sql.ColumnInfo)));
      return result;
    }
    /// <summary>
    /// Chooses between a row-returning result and a non-query result. For the first, it settles on
    /// a schema mode, builds the query that describes the columns, and runs a metadata visitor over
    /// it before wrapping the responses in a PagedResultSet2.
    /// </summary>
    protected internal QueryResult BuildQueryResult(Command command,SqlParser parser,int commandType,int behavior,ItemList<IDataNode2> responses){
      SqlTable table=null;
      if(parser.GetStatement()!=null){
        table=parser.GetStatement().GetTable();
      }else if(commandType==4){
        // create dummy table name and let the default handle it
        table=new SqlTable(parser.GetOriginal());
      }
      if(table==null){// extended response stored proc doesn't require table
        table=new SqlTable("DUMMY");
      }
      // Passthrough applies only to command type 1 and the QueryPassthrough property; when it is
      // on, the query is never treated as a procedure.
      bool passthrough = ( commandType == 1 ) && CamlHelpers.W(Connection.GetConnectionProperty("QueryPassthrough"),false);
      bool isProcedure=!passthrough &&((parser.GetExec()!=null || parser.GetCallable()!=null || (parser.GetStatement()==null) ));
      if(parser.GetSelect()!=null || parser.GetGetDeleted()!=null || parser.GetXml()!=null || isProcedure || passthrough) {
        EvdeFen.Sql.ISqlQueryVisitor visitor=null;
        String includeSchema=GetDbOption().GetResultsIncludeSchema();
        // Outside passthrough, when CamlHelpers.kn holds for the configured results-include-schema
        // option, a first response marked "@isschema" switches to "FullSchema"; otherwise the
        // option becomes null.
        if(CamlHelpers.kn(includeSchema) && !passthrough) {
          if( this.IsSchemaResponse(responses) ){
            if (!passthrough) {
              includeSchema="FullSchema";//old style compatibility
            }          
          } else {
            includeSchema=null;
          }
        }        
        
        SqlParser resultQuery;
        // This branch builds metadata from column maps; the else branch accepts only "FullSchema"
        // or "ColumnsOnly" and throws ProviderException for any other value.
        if(CamlHelpers.kn(includeSchema)) {
          TypedHashtable<string, ColumnFilter> columnMap;
          if(isProcedure){
            // if it's an extended response stored proc, then it has to have a schema as return columns aren't static
            ColumnFilter columns=BuildProcedureColumns(table.GetCatalog(),table.GetSchema(),table.GetName(),responses);
            if(columns.k()==0){
              // has to be extended response stored proc
              return new EmptyResultSet(0);
            }
            
            columnMap=new TypedHashtable<string, ColumnFilter>();
              
            // The key is the lowercased table name, which matches the lookup done for get-deleted
            // queries below.
            columnMap.Put(table.GetName().ToLower(),columns);
            resultQuery=ColumnMetadataVisitor.BuildSelect(columns,table.GetName(),false);
          }else{
            columnMap=Connection.GetColumnMap(parser.GetStatement());
            if(parser.GetSelect()!=null && parser.GetSelect().IsAsteriskQuery()) {
              resultQuery=QueryRewriter.b(parser,columnMap,null);
            } 
            else{
              // Get-deleted queries select the columns listed in the first response's "DELETEBY"
              // text, or, when there are none, every mapped column with aliases.
              if(parser.GetGetDeleted()!=null){
                SqlTextBuilder2 columnList=new SqlTextBuilder2();
                if(responses.e()>0){                
                  string deleteBy=responses.cf(0).FindText("DELETEBY");
                  if(!CamlHelpers.kn(deleteBy)){
                    string[] deleteColumns=CamlHelpers.b(deleteBy,true,',');
                    for(int i=0;i<deleteColumns.Length;i++){
                      string column=deleteColumns[i];
                      if(columnList.b()>0){
                        columnList.fV(", ");
                      }
                      // Quoting doubles any "]"; for example columns "Id" and "a]b" give "[Id],
                      // [a]]b]" and the query "SELECT [Id], [a]]b] FROM [Tasks]".
                      columnList.fV("[").fV(column.Replace("]","]]")).fV("]");
                    }
                  }
                }      
                string tableName=table.GetName();
                if(columnList.b()>0){
                  resultQuery=EvdeFen.Sql.SqlParser.Parse("SELECT "+columnList.ToString()+" FROM ["+tableName.Replace("]","]]")+"]");
                }else{
                  resultQuery=ColumnMetadataVisitor.BuildSelectWithAliases(columnMap.Get(tableName.ToLower()),tableName,true,parser.GetStatement());
                }
              }else{
                resultQuery=parser;
              }
            }
          }
          QueryRewriter2 rewriter=new QueryRewriter2(Connection);
          rewriter.D(parser,null);
          visitor=new ColumnMetadataVisitor(Connection,rewriter,table.GetCatalog(),table.GetSchema(),table.GetName(),columnMap);        
        }else{          
          if(SplitHelper.D(includeSchema,"FullSchema")){
            visitor=new SchemaOnlyProvider(Connection,table.GetName(),responses);            
            responses=((SchemaOnlyProvider)visitor).P();
            resultQuery=ColumnMetadataVisitor.BuildSelectWithAliases(((SchemaOnlyProvider)visitor).a(),table.GetName(),false,parser.GetStatement());
          }else if(SplitHelper.D(includeSchema,"ColumnsOnly")){
            visitor=new SchemaOnlyProvider(Connection,table.GetName(),responses);
            responses=((SchemaOnlyProvider)visitor).P();
            resultQuery=parser;            
          }else{
            throw new ProviderException("",ExceptionFactory.O("Keyword not supported: '{0}'",includeSchema));
          }
        }

        // The visitor runs only when the result query has a SELECT; otherwise the result set is
        // built without it.
        if(resultQuery.GetSelect()!=null){
          resultQuery.GetSelect().Accept(visitor);
        }

        // only call SQL engine once on inserts/deletes/updates        
        if(FlagHelper.b(behavior)){//recursively called already from super method
          // Clearing both the responses and the paging state leaves an empty result set that has
          // no next page.
          responses=new ItemList<IDataNode2>();
          pagedResult=null;
        }
        
        bool  fullColumnNames = AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.ADOOpsFullColumnNameForJoins,false);
        bool aliasAsPrefix= AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.ADOOpsTableAliasAsPrefix,true);
        PagedResultSet2 resultSet;
        resultSet=new PagedResultSet2(responses,resultQuery.GetStatement(),Connection,command,-1,FlagHelper.s(behavior),fullColumnNames,aliasAsPrefix); 
        // Attaching the pending page state lets the result set fetch further pages after the first
        // responses run out.
        if(pagedResult!=null){
          resultSet.SetQueryState(pagedResult);
        }
        return resultSet;
      }else{
        // Non-query path: the affected-row count is 1 unless the first response is marked
        // "@isnonquery", in which case it comes from "affectedrows" with 1 as the fallback; no
        // responses give an EmptyResultSet(1).
        int affectedRows=1;
        if(responses.e()>0){
          if(responses.cf(0).FindText("@isnonquery")!=null){
            affectedRows=CamlHelpers.b(responses.cf(0).FindText("affectedrows"),1);                           
          }
          
          // Columns are derived from the first response only, then set up from the connection's
          // column map for the statement's table.
          SqlParser resultQuery = ColumnMetadataVisitor.BuildSchemaQuery(responses.cf(0),table.GetName());

          TypedHashtable<string, ColumnFilter> columnMap=Connection.BuildColumnMap(table,null,null);

          ColumnMetadataVisitor visitor=new ColumnMetadataVisitor(Connection,null,table.GetCatalog(),table.GetSchema(),table.GetName(),columnMap);
          resultQuery.GetStatement().Accept(visitor);          
                                                                
          return new PagedResultSet2(responses,resultQuery.GetStatement(),Connection,command,affectedRows,FlagHelper.s(behavior),false,true);
        }else{
          return new EmptyResultSet(affectedRows);
        }
      }
    }
    
    /// <summary>
    /// A base ending in "/" or "db.rsc" is first passed through SplitHelper.k with that ending's
    /// length left out. A name starting with "/" is then appended directly; otherwise the base and
    /// name are joined with "/", or the name is returned alone when CamlHelpers.kn flags the base.
    /// </summary>
    protected internal static string CombinePath(string basePath,string name){
      if(basePath.EndsWith("/"))
        basePath=SplitHelper.k(basePath,0,basePath.Length-1);
      if(basePath.EndsWith("db.rsc")){
        basePath=SplitHelper.k(basePath,0,basePath.Length-"db.rsc".Length);
      }
      if(name.StartsWith("/"))
        return basePath+name;
      return(CamlHelpers.kn(basePath)?( name ) : ( basePath+"/"+name ));
    }
    /// <summary>
    /// Returns null when scale or size is missing or when the type is not decimal, double or float;
    /// otherwise it returns the scale, or size minus one when the scale is larger.
    /// </summary>
    protected internal static string FormatTypeSize(String size,String scale,String type){
      if(scale==null || scale.Equals("") || size==null || size.Equals(""))
        return null;
      type=type.ToLower();
      if(type.Equals("decimal") || type.Equals("double") || type.Equals("float")){
        try{
          int parsedScale=BoolParser.k(scale);
          int parsedSize=BoolParser.k(size);
          // Example: scale "5" with size "3" returns "2"; scale "2" with size "10" returns "2".
          if(parsedScale>parsedSize){
            return""+(parsedSize-1);
          }
          return(scale != null)?scale:"";
        }catch(Exception){
          throw ExceptionFactory.S("InvalidConnectionProperty","Invalid schema configuration: The scale and size (precision) must be numeric.");
        }      
      }            
      return null;
    }
    private static SessionOptions CreateSessionOptions(){
      SessionOptions options=SessionOptionsFactory.D();
      return options;
    }
    /// <summary>
    /// When operations are enabled and AppConfig.B contains the name, the object returned by
    /// ObjectCache.L is used as an IOperation target; otherwise the name itself is executed.
    /// </summary>
    protected virtual ItemList<IDataNode2> ExecuteRequestByName(SQLQuery query, ItemList<QueryParameter> parameters, int behavior, string name, RequestParameters requestParameters, int operation, FetchMode fetchMode, bool useOperations){
      IOperation operationHandler=null;
      ItemList<IDataNode2> result;
      if(useOperations && AppConfig.B!=null && AppConfig.B.ContainsKey(name)){
        operationHandler=(IOperation)ObjectCache.L(AppConfig.B.C(name));
      }      
      if(operationHandler==null){
          result=ExecuteWithRetry(query,parameters,behavior,name,requestParameters,operation,fetchMode);
      }else{
          result=ExecuteWithRetry(query,parameters,behavior,operationHandler,requestParameters,operation,fetchMode);
      }      
      return result;
    }
    protected internal ItemList<IDataNode2> ExecuteRawRequest(string name, RequestParameters requestParameters, int operation, FetchMode fetchMode){
      return ExecuteWithRetry(null, null, 0, name, requestParameters, operation, fetchMode);
    }
    /// <summary>
    /// The target is an IOperation or a script name. Responses are collected through the
    /// RequestState that PrepareRequest registers on the session, and state.k() returns them after
    /// a successful attempt.
    /// </summary>
    protected internal ItemList<IDataNode2> ExecuteWithRetry(SQLQuery query, ItemList<QueryParameter> parameters, int behavior, object target, RequestParameters requestParameters, int operation, FetchMode fetchMode){
      SqlParser parser=query==null ? null : query.GetQuery();      

      if(requestParameters==null)
        requestParameters=new RequestParameters();
      if(session==null)
        InitSession();
      else
        session.D();
      RequestState state = new RequestState();
      TransientException lastError = null;
      int delay=2000;
      // There are up to four attempts, and only TransientException is retried; any other exception
      // leaves at once. The waits before retries are 2000, 4000 and 8000 ms, because the delay
      // doubles only after a failed retry and not after the first failure.
      for(int attempt=0;attempt<=3;attempt++){
        try{
          if(attempt>0){
            Thread.Sleep(delay);
            session.D();
            Connection.WriteLog(MessageFormatter.L("Retrying the request attempt number [{0}] after finding error: {1}", attempt, CamlHelpers.GetExceptionMessage(lastError)),4);
          }
          PrepareRequest(query,parameters,parser,behavior,requestParameters,operation,state);
          if(target is IOperation){
            session.L((IOperation)target);
          }else{
            string name=(string)target;
            // Fetch mode 0, or a name that CamlHelpers.kk accepts, runs the name directly;
            // otherwise the file name is resolved under the schema location and falls back to the
            // schema cache's content.
            if( (int)fetchMode == 0 || CamlHelpers.kk(name) ){
              RunScriptFile(name);
            }else{
              string location=Connection.ResolveFilePath(Connection.GetSchemaLocation(),false);
              string fileName=CamlHelpers.V(session.u(),name);
              string objectName=CamlHelpers.e(session.u(),name);
              string filePath=CamlHelpers.R(location,fileName);
              if(CamlHelpers.kk(filePath)){
                RunScriptFile(filePath);
              }else{
                String script=GetSchemaResolver().GetContent(fileName);
                // An unknown object is logged as "Invalid object name" with the schema setting as
                // prefix, and an empty list is returned without retrying or throwing.
                if(CamlHelpers.kn(script)){
                  string displayName=objectName;
                  string schema=Connection.GetSchemaSetting();
                  if(schema!=null && schema.Length>0){
                    displayName=schema+"."+displayName;
                  }
                  Connection.WriteLog(MessageFormatter.L("Invalid object name '{0}'.", displayName),2);
                  return new ItemList<IDataNode2>();
                }
                RunScript(script,fileName,location);
              }            
            }
          }
          lastError=null;
          break;
        }catch(TransientException ex){
          lastError=ex;
          if(attempt>0){
            delay=delay*2;
          }
        }
      }
      
      if(lastError!=null) {
        // After the final failed attempt, the last transient error is thrown as it was caught.
        throw lastError;
      }
      ItemList<IDataNode2> result=state.k();
      return result;
    } 
    /// <summary>
    /// This runs again on every attempt, so the session's query data, interceptors and response
    /// callback are set up fresh for each retry.
    /// </summary>
    private void PrepareRequest(SQLQuery query, ItemList<QueryParameter> parameters, SqlParser parser, int behavior, RequestParameters requestParameters, int operation, RequestState state){
      ConfigureSession(Connection,parser,parameters,behavior);        
      if(state!=null){
        session.e(state);//response callback
      }      
      // An operation code outside 0 to 4 leaves the method parameter unset.
      switch(operation){
        case 0:
          requestParameters.W("@x-http-method","GET");
          break;
        case 1:
          requestParameters.W("@x-http-method","POST");
          break;
        case 2:
          requestParameters.W("@x-http-method","MERGE");
          break;
        case 3:
          requestParameters.W("@x-http-method","DELETE");
          break;
        case 4:// Custom GET Query
          requestParameters.W("@x-http-method","GETDELETED");
          break;
      }
      session.D(requestParameters);
    }    
    /// <summary>
    /// Same choice of target as ExecuteRequestByName, but the result is a PagedQuery that reads
    /// through a request handle instead of a collected list.
    /// </summary>
    protected virtual PagedQuery ExecuteNamedQuery(SQLQuery query, ItemList<QueryParameter> parameters, int behavior, string name, RequestParameters requestParameters, int operation, FetchMode fetchMode, bool useOperations){
      IOperation operationHandler=null;
      PagedQuery result;
      if(useOperations && AppConfig.B!=null && AppConfig.B.ContainsKey(name)){
        operationHandler=(IOperation)ObjectCache.L(AppConfig.B.C(name));
      }      
      if(operationHandler==null){
        result=ExecuteQueryWithRetry(query,parameters,behavior,name,requestParameters,operation,fetchMode);
      }else{
        result=ExecuteQueryWithRetry(query,parameters,behavior,operationHandler,requestParameters,operation,fetchMode);
      }      
      return result;
    }
    /// <summary>
    /// Uses the same retry schedule as ExecuteWithRetry, but registers no response callback and
    /// opens a handle bound to the paged query's page handler; an unknown object returns a
    /// PagedQuery over an empty list.
    /// </summary>
    internal virtual PagedQuery ExecuteQueryWithRetry(SQLQuery query, ItemList<QueryParameter> parameters, int behavior, object target, RequestParameters requestParameters, int operation, FetchMode fetchMode){
      SqlParser parser=query==null ? null : query.GetQuery();      
      if(requestParameters==null)
        requestParameters=new RequestParameters();
      if(session==null)
        InitSession();
      else
        session.D();
      PagedQuery pagedQuery=new PagedQuery(this,query,parameters,target,requestParameters,operation);
      pagedQuery.SetRowOffset(Stopwatch.e());    
      RequestHandle handle=null;

      TransientException lastError=null;
      int delay=2000;
      for(int attempt=0;attempt<=3;attempt++){
        try{
          if(attempt>0){
            Thread.Sleep(delay);
            Connection.WriteLog(MessageFormatter.L("Retrying the request attempt number [{0}] after finding error: {1}", attempt, CamlHelpers.GetExceptionMessage(lastError)),4);
            session.D();
          }
          PrepareRequest(query,parameters,parser,behavior,requestParameters,operation,null);
          if(target is IOperation){
            handle=OpenHandle((IOperation)target,requestParameters,pagedQuery.GetPageHandler());
          }else{
            string name=(string)target;
            if( (int)fetchMode ==0 || CamlHelpers.kk(name) ){
              handle=OpenHandle(name,requestParameters,pagedQuery.GetPageHandler());
            }else{
              string location=Connection.ResolveFilePath(Connection.GetSchemaLocation(),false);
              string fileName=CamlHelpers.V(session.u(),name);
              string objectName=CamlHelpers.e(session.u(),name);
              string filePath=CamlHelpers.R(location,fileName);
              if(CamlHelpers.kk(filePath)){
                handle=OpenHandle(filePath,requestParameters,pagedQuery.GetPageHandler());
              }else{
                string script=GetSchemaResolver().GetContent(fileName);
                if(CamlHelpers.kn(script)){
                  string displayName=objectName;
                  string schema=Connection.GetSchemaSetting();
                  if(schema!=null && schema.Length>0){
                    displayName=schema+"."+displayName;
                  }
                  Connection.WriteLog(MessageFormatter.L("Invalid object name '{0}'.", displayName),2);
                  return new PagedQuery(new ItemList<IDataNode2>());
                }
                handle=OpenScriptHandle(script,fileName,location,requestParameters,pagedQuery.GetPageHandler());
              }            
            }
          }
          lastError=null;
          break;
        }catch(TransientException ex){
          lastError=ex;
          if(attempt>0){
            delay=delay*2;
          }
        }
      }
      if(lastError!=null) {
        throw lastError;
      }
      // Reaching here requires a successful attempt, since an empty-script lookup returns early
      // and a failed run throws, so handle is set.
      handle.b(1);
      handle.X(-1);//never need to execute multiple times. One call is enough since the pointer holds the whole state
      pagedQuery.SetReader(handle);
      return pagedQuery;
    }
    /// <summary>
    /// The library path is the connection location when it contains any "*.dll" match, else its
    /// "bin" subfolder when that has some, else null; errors while probing are swallowed.
    /// </summary>
    private void InitSession(){
      string libraryPath=null;
      try{
        string location=CamlHelpers.kA(Connection.GetLocation());
        if(!CamlHelpers.kn(location)){
          string binPath=CamlHelpers.R(location,"bin");
          if(CamlHelpers.y(location,"*.dll").Length!=0){
            libraryPath=location;
          }else if(CamlHelpers.kS(binPath) && CamlHelpers.y(binPath,"*.dll").Length!=0){
            libraryPath=binPath;
          }
        }
      }catch(Exception){
        // ignore failure to get location. This is the default, users will get an exception if dependencies are not found during driver loading
      }
      session=new RequestSession( null, libraryPath, CreateSessionOptions());
    }    
    /// <summary>
    /// Before each request this hands the query, parameters, behavior, connection and, when there
    /// is one, the enclosing Command ("statement") to the session statement, and installs new
    /// connection and query interceptors.
    /// </summary>
    private void ConfigureSession(SharePointConnection2 connection,SqlParser parser,ItemList<QueryParameter> parameters,int behavior){
      ((IVisitableStatement)session.u()).X().atx.aoz=true;
      ((IVisitableStatement)session.u()).X().atx.n=true;
      session.u().Kw("query",parser);
      session.u().Kw("parameters",parameters);
      session.u().Kw("behavior",behavior);      
      session.u().Kw("connection",connection);      
      IRequestInterceptor[] interceptors={new ConnectionInterceptor(connection), new QueryInterceptor(parser, parameters, behavior)};
      session.k(interceptors);
      IDataNode command=FindCommand();
      if(command!=null){
        session.u().Kw("statement",command);      
      } 
    }
    private void RunScriptFile(string path){
      ListQueryStatement statement=session.u();
      ((IVisitableStatement)statement).Bg(path);
    }
    /// <summary>
    /// Builds a SessionRequest from the script text, file name and schema location, with the
    /// connection location in the settings, and runs it in place; OpenScriptHandle builds the same
    /// request but returns a handle.
    /// </summary>
    private void RunScript(string script,string fileName,string location){
      ListQueryStatement statement=session.u();
      SessionSettings settings=((IVisitableStatement)statement).X();
      SessionRequest request=new SessionRequest(null);
      settings.GO().aoy=true;
      settings.GO().e=Connection.GetLocation();
      request.B(location,fileName,script,null,null);
      request.fK(settings);
    }
    private RequestHandle OpenHandle(object target,RequestParameters requestParameters,RequestContext context){
      IVisitableStatement statement=(IVisitableStatement)session.u();
      RequestHandle handle=RequestHandle.e(statement, target, null, requestParameters, context, true);
      return handle;
    }
    private RequestHandle OpenScriptHandle(string script,string fileName,string location,RequestParameters requestParameters,RequestContext context) {
      IVisitableStatement statement=(IVisitableStatement)session.u();
      SessionSettings settings=statement.X();
      SessionRequest request=new SessionRequest(null);
      settings.GO().aoy=true;
      settings.GO().e=Connection.GetLocation();
      request.B(location,fileName,script,null,null);
      RequestHandle handle = RequestHandle.e(statement,request,null,requestParameters,context,true);
      return handle;
    }

    /// <summary>
    /// A linear scan with CamlHelpers.Equals2 as the comparison, so checking n column names against
    /// the list costs on the order of n squared comparisons.
    /// </summary>
    private bool ContainsName(ItemList<string> names, String name){
      using(ItemEnumerator<string> enumerator = names.a()){
        while(enumerator.MoveNext()){
          string current=enumerator.Current;
          if(CamlHelpers.Equals2(current,name)){
            return true;
          }      
        }
      }
      return false;
    }
    /// <summary>
    /// Climbs parent links from this node, not counting the node itself, and returns the nearest
    /// Command; it returns null when the chain has none.
    /// </summary>
    private Command FindCommand(){
      IDataNode node=this;
      while(node.GetParent()!=null){
        node=node.GetParent();
        if(node is Command){
          return (Command)node;
        }
      }
      return null;
    }

    private bool IsSchemaResponse(ItemList<IDataNode2> responses){    
      if(responses!=null) {
        if(responses.e()>0){
          IDataNode2 first=responses.cf(0);
          try{
            if(first.FindText("@isschema")!=null){
              return true;
            }
          }catch(ProviderException){
          }
        }
      }
      return false;
    }
  }
}

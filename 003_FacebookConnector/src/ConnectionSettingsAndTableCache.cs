/*
 * Adapts a provider connection, an update statement, a where clause and a query to string-keyed
 * get and set calls, and caches table data in a SQLite store. TableCache instances are shared per
 * key; each copies rows into the store with CACHE commands, stamps each cached table with its
 * creation time, and answers later reads from the store until an entry expires. ExpirationTimer
 * polls the cache every 15 seconds and drops expired tables; when the last table is removed, the
 * cache closes its store and stops the timer. EmptyValueMode packs read, update and insert
 * handling into one int, with one byte per group.
 */
using System;
using System.Collections;
using System.Data;
using System.Collections.Generic;

namespace FacebookConnector {
  class ConfigurationSettings:ISettingSource{
internal ProviderConnection configuration;public ConfigurationSettings(ProviderConnection a){configuration=a;}
 public string GetSetting(string a){
 string result=null;
// "_hashcode" is matched case-sensitively, while the connection key below is compared ignoring
// case.
if(a.Equals("_hashcode")){
 result=configuration.instanceId;
 }
 else if(StringOps.EqualsIgnoreCase(a,ProviderConnection.ConnectionObjectKey)){
 result=configuration.GetConnectionString(false);
 }
 else if(a.Equals("_defaultlocation")){result=configuration.GetProperty("Location");
 // When no Location property is set, the value falls back to one derived from the resolved cache
 // file path; if that throws, the null or empty property value is returned.
 if(result==null||result.Length==0){
 try {result=new PathHelper(configuration.ResolveCacheFilePath()).V();
 }catch(Exception){
 }}}
 else if(StringOps.EqualsIgnoreCase(a,"emptyvaluereadmode")){return
 configuration.emptyValueMode.GetReadModeName();
 }
 else if(StringOps.EqualsIgnoreCase(a,"emptyvalueupdatemode")){return
 configuration.emptyValueMode.GetUpdateModeName();
 }
 else if(StringOps.EqualsIgnoreCase(a,"emptyvalueinsertmode")){return
 configuration.emptyValueMode.GetInsertModeName();
 }
 else if(StringOps.EqualsIgnoreCase(a,"nullvaluereadmode")){return
 configuration.nullValueMode.GetReadModeName();
 }
 else if(StringOps.EqualsIgnoreCase(a,"nullvalueupdatemode")){return
 configuration.nullValueMode.GetUpdateModeName();
 }
 else if(StringOps.EqualsIgnoreCase(a,"nullvalueinsertmode")){return
 configuration.nullValueMode.GetInsertModeName();
 }
 else{
 // Any other name falls through to the stored property, which may be null.
 result=configuration.GetProperty(a);
 }
return result;
 }
 
 /// <summary>
 /// Only names that start with an underscore, other than "_hashcode", are stored; for example
 /// "_foo" is saved and returned, while "Location" is ignored and null comes back.
 /// </summary>
 public string SetSetting(string a,string b){
 if(!(a.StartsWith("_")&&!a.Equals("_hashcode"))){ return
 null;}
 configuration.StoreProperty(a,b);
return b;
 }
 
 public string [] GetSettingNames(){ColumnList< string> names=configuration.GetSettingNames();
// The connection key is appended so that callers see it alongside the stored setting names.
names.Add(ProviderConnection.ConnectionObjectKey);
 return
 names.A(typeof(System.String));
 }
 
 public string ConnectionKey(){return
 "_connection";
 }
 }class UpdateSettings:ISettingSource{
CacheQuery query=null;

ColumnList<ParamSpec> parameters=null;public UpdateSettings(CacheQuery a,ColumnList<ParamSpec> b){query=a;

parameters=b;}

public string UpdateKey(){return
 "_update";
}

/// <summary>
/// With both query.N() and query.A() null there are no columns to report. Otherwise each column is
/// listed, plus a "null:"-prefixed entry when its value is the very object ColumnValue.u (a
/// reference comparison).
/// </summary>
public string[] GetUpdateColumns(){if(query.N()==null&&query.A()==null){return
 new string[0] ;}
ColumnList<string> names=new ColumnList<string>();Cursor<global::ColumnInfo> columns=query.D.K.k();
 try {while(((System.Collections.IEnumerator)columns).MoveNext()){global::ColumnInfo column=columns.Current;names.Add(column.K);if((object)column.p==(object)ColumnValue.u){names.Add("null:"+column.K);}}}finally {if(columns!=null){((System.IDisposable)columns).Dispose();}}
return
 names.A(typeof(System.String));}

/// <summary>
/// Accepts nothing: no state changes and the result is always null.
/// </summary>
public string SetUpdateValue(string a,string b){ string result=null; return

 result;}

/// <summary>
/// Column names are matched ignoring case. A parameterised value is resolved through the parameter
/// list; if that lookup finds nothing, the loop keeps scanning later columns rather than stopping.
/// </summary>
public string GetUpdateValue(string a){if((query.N()==null&&query.A()==null)||a==null||a.Length==0){return
 null;}
Cursor<global::ColumnInfo> columns=query.D.K.k();
 try {while(((System.Collections.IEnumerator)columns).MoveNext()){global::ColumnInfo column=columns.Current;if(column.K.ToLower().Equals(a.ToLower())){if(column.p.k()){ParamSpec parameter=TypeMapper.k(parameters,column.p.t);if(parameter!=null&&parameter.g!=null){return
 parameter.g.ToString();}}else if((object)column.p==(object)ColumnValue.u){return
 null;}else{return
 column.p.t;}}}}finally {if(columns!=null){((System.IDisposable)columns).Dispose();}}

return
 null;}
 }class WhereSettings : ISettingSource {
  CacheQuery query=null;

  ColumnList<ParamSpec> parameters=null;

  public WhereSettings(CacheQuery a, ColumnList<ParamSpec> b) {
    query=a;

    parameters=b;
  }

  public string WhereKey() {
    return
    "_where";
  }

  public string[] GetWhereColumns() {
    // Walks the filter tree and collects the distinct lowercased column names, in order of first
    // appearance.
    if(query.D!=null&&query.D.afg!=null){ColumnList<string> names=new ColumnList<string>();CollectColumns(query.D.afg,names);
    return
    names.A(typeof(System.String));}else
    return
    new string[0];}

  private void CollectColumns(ColumnSource2 a,ColumnList<string> names) {
    if(a is ComparisonNode){
    // A comparison adds its lowercased column name once. A ColumnTree recurses into its left
    // branch V, then its right branch d. Any other node adds nothing.
    string name=((ComparisonNode)(object)a).a.t.ToLower();if(!names.Contains(name)){names.Add(name);}}else if(a is ColumnTree){
    // SetWhereValue ignores its input and returns null.
    ColumnSource2 left=((ColumnTree)(object)a).V;ColumnSource2 right=((ColumnTree)(object)a).d;CollectColumns(left,names);CollectColumns(right,names);}}public string SetWhereValue(string a, string b) {
    return
    null;
  }
  
   public string GetWhereValue(string a) {
    // A name may carry a 1-based "#n" suffix that picks one occurrence. For example, "id#2" with
    // values [5, 7] returns "7", and an index of 0 or below is treated as 1. A non-numeric suffix
    // makes int.Parse throw. When exactly one value is found it is returned whatever the index, so
    // "id#9" with [5] gives "5".
    if(query.D!=null&&query.D.afg!=null){ColumnList<string> values=new ColumnList<string>();string column=a;int index=1;if((index=a.IndexOf('#'))>-1){column=StringOps.Substring(a,0,index);index=int.Parse(StringOps.Substring(a,index+1));}if(index<=1){index=1;}CollectValues(query.D.afg,parameters,column,values);if(values.i()==0){
    return
    null;}else if(values.i()>1){
    // The index is only checked against the count when more than one value was collected.
    if(index>values.i()){
    throw
    ErrorFactory.s("_where","Index out of range: The index must be between 1 and "+"{0}"+".",new object[ ] {values.i()});}else
    return
    values.i(index-1);}else
    return
    values.i(0);}else
    return
    null;}
   
   private void CollectValues(ColumnSource2 a,ColumnList<ParamSpec> b,string column,ColumnList<string> values) {
    if(a is ComparisonNode) {
     ComparisonNode comparison=(ComparisonNode)(object)a;string name=comparison.a.t.ToLower();if(StringOps.EqualsIgnoreCase(column,name)) {
     // A parameterised comparison contributes its parameter's text, or "" when the parameter value
     // is null. A missing parameter contributes nothing, which shifts the positions of later
     // values.
     if(comparison.afw.k()) {
     ParamSpec parameter=TypeMapper.k(b,comparison.afw.t);if(parameter!=null)
      values.Add(parameter.g==null?"":StringHelper.DO(parameter.g));}else
     values.Add(comparison.afw.t);}}else if(a 
      is ColumnTree){
     // Recursion runs left before right, so "#n" indexes count occurrences in tree order.
     CollectValues(((ColumnTree)(object)a).V,b,column,values);CollectValues(((ColumnTree)(object)a).d,b,column,values);}}}
 class QuerySettings : ISettingSource {
  int offset;
  CacheQuery query = null;
  ColumnList<ParamSpec> parameters = null;
  ProviderConnection connection = null;
  FilterProviderBase filterProvider = null;
  CaseInsensitiveMap columnModes = new CaseInsensitiveMap();

  /// <summary>
  /// The token is fixed at construction and returned for "_hashcode" until RefreshToken replaces
  /// it.
  /// </summary>
  public ConnectionDictionary<string, ColumnList<ColumnInfo>> results = new ConnectionDictionary<string, ColumnList<ColumnInfo>>();public string token=TokenFactory.CreateToken();
  internal QuerySettings(int a, CacheQuery y, ColumnList<ParamSpec> b, ProviderConnection c) {
    offset = a;

    parameters = b;

    query = y;

    connection = c;

    filterProvider = ProviderRegistry.X().T();
  }

  public CacheQuery GetCommand() {
   
    return 
    query ;
  }
  
  public string GetQueryValue(string a) {
    CacheQuery command = query;
    
    string result = "";
    // A Z() query is rewritten as SELECT * over the same source and filter. A usable mg()
    // statement then replaces that command; if parsing mg() fails, the earlier command is kept.
    // Without a filter provider the result is "".
    if(a.Equals("_hashcode")){ return
    token;}if(query!=null&&query.Z()!=null){QueryInfo select=new QueryInfo();select.afg=query.Z().afg;select.aff=query.Z().aff;select.K.Add(new global::ColumnInfo("*"));command=CacheQuery.u(select);}if(query!=null&&query.mg()!=null){try {command=CacheQuery.k(query.mg().h);
    }catch(Exception){}}if(filterProvider!=null){result=filterProvider.d(a,new ResultGroup(offset,command,results,parameters,columnModes,connection));}return
    result;
   }
   
   public string SetQueryValue(string a, string b) {
    return
    null;
   }
   
   public string[] GetQueryNames() {
    ColumnList<string> names=filterProvider.Q();
    return
     names.A(typeof(System.String));}
   
   public string QueryKey() {
    return
    "_query";
   }

   /// <summary>
   /// A null map keeps the current column modes.
   /// </summary>
   public void SetParameters(CaseInsensitiveMap a){if(a!=null){
   this.columnModes=a;
   }}

   public void RefreshToken(){this.token=TokenFactory.CreateToken();}

   public void SetOffset(int a) {
    offset = a;
   }
  }class TokenFactory {
 public static string CreateToken(){
 // The token is a random GUID's 32-bit hash written in lowercase hex, so it is at most eight
 // characters long.
 string token=System.Guid.NewGuid().GetHashCode().ToString("x");
 return token;}
 }
  class TableCache {
   /// <summary>
   /// Shared caches, keyed by the caller's string; lookups and creation lock on this dictionary
   /// itself.
   /// </summary>
   private static ConnectionDictionary< string, TableCache> instances = new ConnectionDictionary<string, TableCache>();

   /// <summary>
   /// When true, the lifetime comes from the connection's queryCacheSize; otherwise it comes from
   /// cacheTimeout, whose value of -1 means entries never expire.
   /// </summary>
   bool useConnectionSetting=true;

   int cacheTimeout=-1;

   /// <summary>
   /// Serialises every entry change and every store access made through Dispatch.
   /// </summary>
   private static object syncRoot = new object();

   /// <summary>
   /// Creation stamps per cached table, keyed by the lowercased table name.
   /// </summary>
   ConnectionDictionary<string, CacheEntryTimestamp> entries = new ConnectionDictionary<string, CacheEntryTimestamp>();

   ExpirationTimer timer = null;

   CacheManager cacheManager= null;

   /// <summary>
   /// The constructor is private, so instances are only created by GetOrCreate.
   /// </summary>
   private TableCache() {
    this. timer = new ExpirationTimer(this);
   }

   public static TableCache GetInstance(string a) {
    lock (instances) {
     return
     instances.t(a);}
   }

   public static TableCache GetOrCreate(string a) {
    lock (instances) {
     if (instances.ContainsKey(a)) {
      return
      instances.t(a);}else {
      TableCache cache=new TableCache();
      instances.o(a, cache);
      return
      cache;}}
   }

   /// <summary>
   /// Goes through Dispatch so the drop happens under the cache lock; any failure is swallowed, as
   /// the expiry timer relies on this call.
   /// </summary>
   public void DropTable(string a) {
    try {
     Dispatch(1, a);}catch(System.Exception){}
   }

   public string[] GetTableNames()
   {
     // Returns a copy of the names taken under the lock, so the timer can iterate while entries
     // change.
     lock(syncRoot){
     ColumnList<string> names=new ColumnList<string>();
     KeyEnumerator keys=entries.i();
     string name=null;
     while (keys.Fu())
	{
		name = ((string)keys.Fm() );
		names.Add(name);
	}
     return names.A(typeof(System.String));}
   }
  
   public CacheEntryTimestamp GetTable(string a) {
    lock(syncRoot){
    return
    entries.t(a.ToLower());}
   }

   public CommandResult Fetch(CommandContext a) {
    return
    FetchWithMode(0, a);
   }

   private bool ShouldBypassCache(CommandContext a) {bool bypass=false;
   if(OperationRegistry.CachedSchemas!=null){
   Cursor<global::ColumnInfo> columns=a.aat.q().K.k();
   // The result is true only when at least one CompoundNode column exists and every such column's
   // name appears in OperationRegistry.CachedSchemas. A single unlisted name makes it false.
   try {while(((System.Collections.IEnumerator)columns).MoveNext()){global::ColumnInfo column=columns.Current;if(column is CompoundNode){string name=((CompoundNode)(object)column).K;bool found=false;string[] supported=OperationRegistry.CachedSchemas;int ii=0;for(;ii<supported.Length;ii++){string candidate=supported[ii];if(StringOps.EqualsIgnoreCase(candidate,name)){found=true;break;}}if(!found){bypass=false;break;}bypass=true;}}}
   finally {if(columns!=null){((System.IDisposable)columns).Dispose();}}}return bypass;}public CommandResult FetchWithMode(int a, CommandContext context) {
    if(ShouldBypassCache(context)){return
     null;}
    object result=Dispatch(a, context);
    if(result==null){return
     null;}else {
    return
     (CommandResult)result;}}public bool ContainsTable(string a) {

    return
    entries.ContainsKey(a.ToLower());}

   /// <summary>
   /// Modes 2 and 3 cache the statement's own source query with its parameters; any other mode
   /// copies the whole table. If the CACHE command affects no rows, the table is removed and false
   /// is returned. The store connection is released in every case.
   /// </summary>
   private bool CacheTable(int a, CommandContext context, int lifetime) {
    if (cacheManager == null) {
     return
     false;}
    if (context.aat.q() == null) {
     return
     false;}
    try {
     cacheManager.OpenConnection();
     int[] affected = new int[1];
     string table = context.aat.q().aff;
     CacheQuery command = null;
     ColumnList<ParamSpec> parameters = null;
     if (a == 2 || a == 3) {
      CacheQuery source = context.aat.mb();
      command = CacheQuery.k("CACHE " + source.mX());
      parameters = context.m();
     } else {
      // The table name is wrapped in the connection's identifier quote pattern.
      command = CacheQuery.k("CACHE WITH TRUNCATE SELECT * FROM " + string.Format(context.aau.GetIdentifierQuoteStyle().I(), table));
     }
     if (a == 3) {
      context.t(cacheManager, command, parameters, affected, false);
     } else {
      context.u(cacheManager, command, parameters, affected, false);
     }
     if (affected[0] <= 0) {
      RemoveTable(table);
      return
      false;}
     // Stamps the table now and starts the timer if it is not already running.
     this.RegisterTable(table, lifetime);
     return
     true;
    } finally {
     try {
      cacheManager.ReleaseConnection();
     } catch (System.Exception) {
     }
    }
   }

   /// <summary>
   /// Closes the store, drops the manager, stops the timer and forgets all tables; the next
   /// EnsureCached builds a new store.
   /// </summary>
   private void Reset(){
   try{if(cacheManager!=null){
   cacheManager.CloseConnection();}}catch(System.Exception){}cacheManager=null;timer.Stop();entries.Clear();}

   void RegisterTable(string a, int lifetime) {
    entries.o(a.ToLower(), new CacheEntryTimestamp(lifetime));this.timer.Start();}

      /// <summary>
      /// Mode 1 removes the table named by y; every other mode treats y as a CommandContext and
      /// reads through the cache.
      /// </summary>
      object Dispatch(int mode,object y) {
    lock(syncRoot){
   switch(mode){ 
       case 1:
        RemoveTable((string)y);return null;default:return ReadFromCache(mode,y);}}}
       
       object ReadFromCache(int mode,object y) {
    CommandContext context=(CommandContext)y;string table=context.aat.q().aff;
    System.Data.IDataReader reader;

    if(EnsureCached(context,mode)){
    try{
    try{
    cacheManager.OpenConnection();
    // Runs the statement's own SQL against the store, not against the source.
    reader=cacheManager.ExecuteReader(context.aat.mX(),TypeMapper.E(context.aaw),context.m());

    ColumnList<ColumnInfo> rows=ColumnMapper.L(reader,context.aau);

    ColumnList<ColumnInfo> columns=context.aau.GetColumnsByName(table);
    
    ConnectionDictionary<string,ColumnList<ColumnInfo>> schemas=new ConnectionDictionary<string, ColumnList<ColumnInfo>>();schemas.o(table.ToLower(),columns);

    if (rows != null) {
    return
    new ResultReader(rows,schemas,context.aat.q(),context.aau,true);}}catch(System.Exception) {

     // Any failure drops the table and the method returns null, so the caller falls back to the
     // source. The null check in finally is needed because RemoveTable may have reset the manager
     // to null.
     RemoveTable(table);}}finally {if(cacheManager!=null){cacheManager.ReleaseConnection();}}}return
     null;}
private void RemoveTable(string y) {
if(cacheManager==null){return;}

if(entries.ContainsKey(y.ToLower())) {
try {
// Brackets are escaped by doubling, so "a]b" becomes [a]]b].
string q = "DROP TABLE [" + y.Replace("]", "]]") + "]";
cacheManager.ExecuteNonQuery(q,null);}catch(System.Exception) {
// A failed drop resets the entire cache, not just this table.
Reset();}

entries.k(y.ToLower());}if(entries.y()==0) {

 Reset();}}
 
  bool EnsureCached(CommandContext a, int mode) {

   QueryInfo query = a.aat.q();

   // The lifetime is multiplied by 1000 before being compared with the difference of two
   // TimeProvider.W() readings.
   int lifetime = useConnectionSetting?a.aau.queryCacheSize:this.cacheTimeout;

   CacheEntryTimestamp entry;

    // Only mode 0 may reuse a fresh entry. An expired entry is dropped and then refilled below.
    if (mode == 0 && ContainsTable(query.aff)) {
    entry = GetTable(query.aff);

    if (!entry.IsExpired(lifetime)) {
     return
     true;}else {
     RemoveTable(query.aff);}}

    string location = a.aau.GetProperty("QueryCacheLocation");

    if (location == null || location.Length == 0) {

     // Without a configured location, the store lives in memory and its contents vanish when Reset
     // closes it.
     location = ":memory:";

    }try {if (cacheManager==null) {

     // The store is created lazily, on the first fill. If creation fails, the cache resets and a
     // ConnectionException is thrown.
     cacheManager = new CacheManager("Community.CsharpSqlite.SQLiteClient.SqliteConnection", "data source=file:" + location);

     cacheManager.OpenConnection();

     cacheManager.Log = a.aau;}}catch(System.Exception) {

     Reset();

     throw ErrorFactory.s("ConnectionException",

     "Unable to establish a connection. The following drivers are supported with QueryCache: [{0}].",

     new object[] { "Community.CsharpSqlite.SQLiteClient.SqliteConnection"});}return this.CacheTable(mode, a, lifetime);}
   }
  class ExpirationTimer {
   TableCache cache;
   System.Threading.Timer timer = null;
   public ExpirationTimer(TableCache a) {
    cache = a;
   }
   public void Start() {
    if(timer!=null){
    return;}
    // The first tick fires immediately, then every 15000 ms on a thread-pool thread.
    timer=new System.Threading.Timer(new System.Threading.TimerCallback(this.OnTick), null, 0,15000);}private void RemoveExpired(){

    string[] names=cache.GetTableNames();

    foreach(string name in names) {

     CacheEntryTimestamp entry=cache.GetTable(name);

     // Uses each entry's own stored lifetime, whereas EnsureCached checks against the current
     // setting.
     if (entry != null && entry.IsExpired()) {

      cache.DropTable(name);}}}public void Stop() {

    // After Stop, a later Start creates a new timer.
    if(timer!=null){timer.Dispose();}timer=null;}private void OnTick(object a){
    this.RemoveExpired();}
    }
  class CacheEntryTimestamp {
   long createdAt;

   int lifetime;
   public CacheEntryTimestamp(int a) {
    this.lifetime=a;
    createdAt= TimeProvider.W();
   }
   public bool IsExpired() {

    // A lifetime of 60 makes the entry expire once more than 60000 units have passed since
    // creation; -1 never expires.
    if(this.lifetime==-1)
    return
    false;

    long now;

    now=TimeProvider.W();
    return
    (now-this.createdAt)>this.lifetime*1000;
   }

   public bool IsExpired(int a) {

    if(a==-1)
    return
    false;

    long now;
    now=TimeProvider.W();
    return
    (now-this.createdAt)>a*1000;
   }
  }class EmptyValueMode {
 /// <summary>
 /// The flag values keep read modes in bits 16 to 23, update modes in bits 8 to 15 and insert modes
 /// in bits 0 to 7.
 /// </summary>
 private static ConnectionDictionary<string, int> modeByName=new ConnectionDictionary<string, int>();
 private static ConnectionDictionary<int, string> nameByMode=new ConnectionDictionary<int, string>();
 public static EmptyValueMode DefaultNull=new EmptyValueMode((int)readModeFlags.ReadAsNull | (int)updateModeFlags.UpdateToNull | (int)insertModeFlags.InsertAsNull);
 public static EmptyValueMode DefaultEmpty=new EmptyValueMode((int)readModeFlags.ReadAsEmpty | (int)updateModeFlags.UpdateToEmpty | (int)insertModeFlags.InsertAsEmpty);

 internal int flags=0;

 enum readModeFlags {
  ReadAsNull=65536,ReadAsEmpty=131072
 }
 enum updateModeFlags {
UpdateToNull=256,UpdateToEmpty=512,IgnoreInUpdate=1024
}
 enum insertModeFlags {
InsertAsNull=1,InsertAsEmpty=2,IgnoreInInsert=4
}
 /// <summary>
 /// Names are stored in upper case because AddMode upper-cases its input before the lookup.
 /// </summary>
 static EmptyValueMode(){
 modeByName.o("READASNULL", (int)readModeFlags.ReadAsNull);
 modeByName.o("READASEMPTY", (int)readModeFlags.ReadAsEmpty);
 modeByName.o("UPDATETONULL", (int)updateModeFlags.UpdateToNull);
 modeByName.o("UPDATETOEMPTY", (int)updateModeFlags.UpdateToEmpty);
 modeByName.o("IGNOREINUPDATE", (int)updateModeFlags.IgnoreInUpdate);
 modeByName.o("INSERTASNULL", (int)insertModeFlags.InsertAsNull);
 modeByName.o("INSERTASEMPTY", (int)insertModeFlags.InsertAsEmpty);
 modeByName.o("IGNOREININSERT", (int)insertModeFlags.IgnoreInInsert);
 nameByMode.o( (int)readModeFlags.ReadAsNull, "READASNULL");
 nameByMode.o( (int)readModeFlags.ReadAsEmpty, "READASEMPTY");
 nameByMode.o( (int)updateModeFlags.UpdateToNull, "UPDATETONULL");
 nameByMode.o( (int)updateModeFlags.UpdateToEmpty, "UPDATETOEMPTY");
 nameByMode.o( (int)updateModeFlags.IgnoreInUpdate, "IGNOREINUPDATE");
 nameByMode.o( (int)insertModeFlags.InsertAsNull, "INSERTASNULL");
 nameByMode.o( (int)insertModeFlags.InsertAsEmpty, "INSERTASEMPTY");
 nameByMode.o( (int)insertModeFlags.IgnoreInInsert, "IGNOREININSERT");
 }
 EmptyValueMode(int a) {
  flags=a;
 }
 /// <summary>
 /// A null or empty value returns the shared default. Otherwise any group left unset takes its
 /// empty variant, so "ignoreinupdate" yields ReadAsEmpty, IgnoreInUpdate and InsertAsEmpty.
 /// </summary>
 public static EmptyValueMode ParseEmpty(string a) {
  if(a==null||a.Length==0){return
  DefaultEmpty;}
  string value=a;
  int [] defaults=new int[] {
   modeByName.t("READASEMPTY"),modeByName.t("UPDATETOEMPTY"),modeByName.t("INSERTASEMPTY")
  };
  return
  Parse(value,defaults);}
 public static EmptyValueMode ParseNull(string a) {
  if(a==null||a.Length==0){return
   DefaultNull;}
  string value=a;
  int[] defaults=new int[] { modeByName.t("READASNULL"),modeByName.t("UPDATETONULL"),modeByName.t("INSERTASNULL")};
  return
   Parse(value,defaults);}
 private static EmptyValueMode Parse(string a,int[] defaults) {EmptyValueMode mode=new EmptyValueMode(0);
 mode.AddModes(a);
 int ii=mode.GetReadMode();
 // Each group allows at most one bit. "ReadAsNull,ReadAsEmpty" gives a read byte of 3, which has
 // two bits, so an exception is thrown.
 if(ii==0){
 mode.flags|=defaults[0];
 }
 else if(CountBits(ii)>1){
 throw
 ErrorFactory.s("ConnectionException","Only one value can be specified. Possible values are ReadAsNull and ReadAsEmpty.",new object[ ] {});}
 ii=mode.GetUpdateMode();
 if(ii==0){mode.flags|=defaults[1];
 }
 else if(CountBits(ii)>1){
 throw
 ErrorFactory.s("ConnectionException","Only one value can be specified. Possible values are UpdateToNull, UpdateToEmpty, and IgnoreInUpdate.",new object[ ] {});}ii=mode.GetInsertMode();
 if(ii==0){
 mode.flags|=defaults[2];
 }else if(CountBits(ii) >1){
 throw
 ErrorFactory.s("ConnectionException","Only one value can be specified. Possible values are InsertAsNull, InsertAsEmpty, and IgnoreInInsert.",new object[ ] {});
 }return
  mode;}
 private static int CountBits(int a) {
 int ii=0;
 // Each pass clears the lowest set bit: 3 becomes 2 and then 0, which counts two.
 while(a!=0){ii++;a&=a-1;}return
  ii;}

 public void AddModes(string a) {
 string []values=StringHelper.r(a,true,',');
 // Flags are OR-ed in, so repeating a name has no effect.
 foreach(string value in values){AddMode(value);
 }
 }
 private void AddMode(string a) {
 string name=a.ToUpper();
 if(!modeByName.ContainsKey(name)){
 throw
 ErrorFactory.s("ConnectionException","Unknown mode encountered: [{0}]",new object[ ] {a});
 }
 flags|=modeByName.t(name);}
 private int GetReadMode(){
 // ReadAsEmpty, 131072, shifts to 2 here.
 int x=(flags >> 16) & 0xFF;
 return
 x;}
 private int GetUpdateMode(){
 int a=(flags >> 8) & 0xFF;
 return
 a;}
 private int GetInsertMode(){
 int a=flags & 0xFF;
 return
 a;}
 public string GetReadModeName(){
 // The value is masked but not shifted, because nameByMode is keyed on the unshifted flag values.
 return
 nameByMode.t(flags & 0xFF0000);}
 public string GetUpdateModeName(){
 string a=nameByMode.t(flags & 0xFF00);
 return
 a;}
 public string GetInsertModeName(){
 return nameByMode.t(flags & 0xFF);}}
 class ConnectionRegistry {
 static  ConnectionDictionary<string, ProviderConnection> connections= new ConnectionDictionary<string, ProviderConnection>();
 private static object syncRoot= new object();
 /// <summary>
 /// By default at most 255 connections can be registered.
 /// </summary>
 static int maxConnections = 255;
 private static ConnectionRegistry instance = new ConnectionRegistry();
 private ConnectionRegistry() {

 }
 public ProviderConnection FindConnection(string a) {
  return
  connections.t(a);}
 public void RemoveConnection(string a) {

  lock(syncRoot) {connections.k(a);

   }}
 public void AddConnection(string a, ProviderConnection c) {

  lock (syncRoot) {
   // The limit is checked before inserting, whether or not the key is already present.
   if (connections.y() >= maxConnections) {
    throw
    ErrorFactory.s("ConnectionException",

    "Too many open connections. You have configured the provider to have no more than {0} connections open at a time. Ensure that connections are closed after use.",

    new object[] { maxConnections});}connections.o(a, c);}}

 public static ConnectionRegistry GetInstance() {
  return
  instance;}

 public static void SetMaxConnections(int a) {
  // Lowering the limit evicts nothing; it only refuses further additions until the count drops
  // below it.
  lock (syncRoot) {maxConnections = a;

  }}}
class FieldMapping {
 public string key;
 public string value;
}
class SettingStore {
ConnectionDictionary<string, ConfigRequest> settings=new ConnectionDictionary<string, ConfigRequest>();
public void Register(string b) {
ConfigRequest a=new ConfigRequest(b);
// Settings are keyed by their lowercased name, and every getter lowercases its argument to match.
settings.o(a.V().ToLower(),a);}
public bool GetBool(string b) {
bool result=GetBoolOrDefault(b,false);
return
 result;}
public bool GetBoolOrDefault(string b,bool fallback) {
ConfigRequest a=settings.t(b.ToLower());
if(a!=null){
bool result=a.D();
return
result;}
return
 fallback;}public int GetInt(string b) {
// Missing settings yield -1 here, "" from GetString and false from GetBool.
int a=GetIntOrDefault(b,-1);
return
 a;}
public int GetIntOrDefault(string b,int fallback) {
ConfigRequest setting=settings.t(b.ToLower());
if(setting!=null){
return
 setting.R();}
return
 fallback;}
public string GetString(string b) {
string x=GetStringOrDefault(b,"");
return
 x;}
public string GetStringOrDefault(string b,string fallback) {
ConfigRequest setting=settings.t(b.ToLower());
if(setting!=null){
return
 setting.X();}
return
 fallback;}
}class NamedValue {

 private string name=null;

 string value=null;

 string alias=null;

 int order=-1;
 public NamedValue() {

 }

 public NamedValue(string a, string b, int c) {
  name=a;

  value=b;

  order=c;

 }public string GetName() {

  return
  name;}

 public string GetValue() {

  return
  value;}

 public int GetOrder() {

  return order;

 }

 public string GetAlias() {
  return
  alias;
 }
 public void SetAlias(string a) {
  alias=a;
 }
}}

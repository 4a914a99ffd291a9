/*
 * Writes table data to a delimited text file: a CREATE TABLE statement appends a line of its
 * column names, and an INSERT appends a line of the bound parameter values, both joined with the
 * delimiter chosen in Connect. Connect must run first, because it creates the file if needed,
 * opens an appending UTF-8 writer and sets the delimiter. Disconnect closes the writer.
 * Transaction, catalog, schema, view and procedure calls go to the next IDataAccess when there is
 * one, and otherwise return defaults or empty arrays.
 */
using System;
using System.IO;
using EvdeFen.Sql;

namespace RssDataProvider {
/**
 * @hidden
 * This class is for internal use only. Do not use it in your code.
 **/

internal class DelimitedDataAccess : IDataAccess
{
  private IQueryRequest _connection;
  private IDataAccess _next;
  private SQLQuery _query;
  private string _delim_str;
  private ColumnMap<string, ViewEntry> ctables = new ColumnMap<string, ViewEntry>();

  private System.IO.TextWriter writer = null;

  public DelimitedDataAccess(IDataConnection connection, IDataAccess next) {
    _connection = (IQueryRequest)connection;
    _next = next;
  }

  public DbOption GetDbOption() {
    return _connection.GetDbOption();
  }

  public bool GetAutoCommit() {
    return _next!=null?_next.GetAutoCommit():true;
  }

  public void SetAutoCommit(bool autoCommit) {
    if (_next!=null) { _next.SetAutoCommit(autoCommit); }
  }

  public void BeginTransaction() {
    if (_next!=null) { _next.BeginTransaction(); }
  }

  public void CommitTransaction() {
    if (_next!=null) { _next.CommitTransaction(); }
  }

  public void RollbackTransaction() {
    if (_next!=null) { _next.RollbackTransaction(); }
  }

  public int GetIsolationLevel() {
    return _next!=null?_next.GetIsolationLevel():0;
  }

  public void SetIsolationLevel(int il) {
    if (_next!=null) { _next.SetIsolationLevel(il); }
  }

  public void Reset() {
    return;
  }

  public CatalogInfo[] GetCatalogs() {
    return _next!=null?_next.GetCatalogs():new CatalogInfo[0];
  }

  public SchemaInfo[] GetSchemas(string catalog) {
    return _next!=null?_next.GetSchemas(catalog):new SchemaInfo[0];
  }

  public TableInfo[] GetTables(string catalog, string schema, string table) {
    TableInfo[] ret = _next!=null?
      _next.GetTables(catalog, schema, table):
      new TableInfo[0];
    return ret;
  }

  public TableInfo[] GetViews(string catalog, string schema, string view) {
    TableInfo[] ret = _next!=null?
      _next.GetViews(catalog, schema, view):
      new TableInfo[0];
    return ret;
  }

  public ColumnInfo[] GetColumns(string catalog, string schema, string table) {
    // Always empty, even with a next layer, because column and index metadata are not forwarded.
    return new ColumnInfo[0];
  }

  public IndexInfo[] GetIndexes(string catalog, string schema, string table) {
    return new IndexInfo[0];
  }

  public SpInfo[] GetProcedures(string catalog, string schema, string sp) {
    return _next!=null?_next.GetProcedures(catalog, schema, sp):new SpInfo[0];
  }

  public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string sp) {
    return _next!=null?_next.GetProcedureParameters(catalog, schema, sp):new SpParameterInfo[0];
  }

  /// <summary>
  /// With a next layer the query is prepared there. Otherwise it is kept in _query for ExecuteQuery
  /// and null is returned.
  /// </summary>
  public IResultSet PrepareQuery(SQLQuery q) {
    IResultSet ret = null;
    if (_next!=null) { ret = _next.PrepareQuery(q); }
    else { _query = q; }
    return ret;
  }

  public IResultSet ExecuteQuery(SQLQuery q, QueryParameterCollection parameters, int pageSize) {
    // A query kept by PrepareQuery takes precedence over the one passed in. Statements other than
    // CREATE TABLE or INSERT write nothing, and every call returns the same EmptyResultSet(1).
    SqlParser o = _query==null?q.GetQuery():_query.GetQuery();
    if (o.GetCreateTable()!=null) {
      createTable(o.GetCreateTable());
    }
    else if (o.GetInsert()!=null) {
      insertRow(parameters);
    }
    return new EmptyResultSet(1);
  }

  /// <summary>
  /// The lock is static, so writer access from every instance in the process is serialised on this
  /// one object.
  /// </summary>
  private static Object lock_ = new Object();

  public void TestConnection() {
  }

  public void Connect() {
    string file = _connection.GetConnectionProperty("filename");
    // A blank filename property falls back to the _connection property.
    if (JsonText.IsNullOrWhitespace(file)) {
      file = _connection.GetConnectionProperty("_connection");
    }
    lock (lock_) {
      FileSession tree = new FileSession(file);
      if (tree.NeedsCreate()) {
        tree.Create();
      }
    }
    writerInit(file);

    string delims = _connection.GetConnectionProperty("delimiter");
    if (JsonText.IsNullOrWhitespace(delims)) {
      delims = ",";
    }
    // Aliases are matched ignoring case: for example, "Tab" becomes a tab character and
    // "SEMICOLON" becomes ";". Any other value is used literally, and a blank value gives a comma.
    if (StringHelper.EqualsIgnoreCase(delims, "tab")) {
      delims = "\t";
    }
    if (StringHelper.EqualsIgnoreCase(delims, "semicolon")) {
      delims = ";";
    }
    if (StringHelper.EqualsIgnoreCase(delims, "comma")) {
      delims = ",";
    }
    _delim_str = delims;
  }

  public void Disconnect() {
    this.writerClose();
  }

  public IDataAccess GetNext() {
    return _next;
  }

  private void createTable(SqlCreateTableStatement create_table) {
    SqlCollection<SqlColumnDefinition> columns = create_table.GetColumnDefinitions();
    ValueList row = new ValueList();
    // Only column names are written, and the types and constraints in the definitions are ignored.
    for (int i=0; i<columns.Size(); ++i) {
      SqlColumnDefinition col = columns.Get(i);
      row.Add(col.ColumnName);
    }
    ValueList df = new ValueList();
    df.Add(row);
    string line = JsonText.Join(df, _delim_str, false);
    writerWrite(line, false);
  }

  private int insertRow(QueryParameterCollection parameters) {
    ValueList r = new ValueList();
    // Values are taken by parameter position, so their order decides which header column each
    // value lines up with.
    for (int i=0; i<parameters.Size(); ++i) {
      r.Add(parameters.Get(i).GetOriginalValue());
    }
    ValueList d = new ValueList();
    d.Add(r);
    string line = JsonText.Join(d, _delim_str, false);
    writerWrite(line, false);
    return 1;
  }

  private void writerInit(string file) {
    lock (lock_) {
      if (writer==null) {
        // The file is opened in append mode, so reconnecting adds to an existing file instead of
        // truncating it. A writer that is already open is reused.
        writer = new System.IO.StreamWriter(file, true, System.Text.Encoding.UTF8);
      }
    }
  }

  private void writerWrite(string line, bool flush) {
    lock (lock_) {
      // Writes are dropped silently before Connect or after Disconnect, while writer is null.
      if (writer!=null && line!=null) {
        writer.Write(line);
        if (flush) {
          writer.Flush();
        }
      }
    }
  }

  private void writerClose() {
    lock (lock_) {
      if (writer!=null) {
        writer.Close();
      }
      // Nulling the field lets a later Connect open a new writer.
      writer = null;
    }
  }
}

}

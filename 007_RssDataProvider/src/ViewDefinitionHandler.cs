/*
 * Supplies views defined in a file, where each view is a name paired with a SELECT query, loaded
 * once on first use by the nested DefinitionLoader. GetNames returns the view names. GetColumnInfo
 * runs a view's query through QueryExecutor to learn its result columns and caches them by index.
 * RewriteTable swaps a table reference that names a view for a nested query built from that view's
 * SELECT. Names are matched ignoring case, and each query is checked by parseViewQuery before use.
 */
using System;
using EvdeFen.Sql;

namespace RssDataProvider {
/**
 * @hidden
 * This class is for internal use only. Do not use it in your code.
 **/

internal sealed class ViewDefinitionHandler : TableMetadataHandler
{
  /// <summary>
  /// _names and _queries are parallel arrays: index i of one belongs to index i of the other and of
  /// _columns.
  /// </summary>
  private string[] _names;
  private string[] _queries;
  private ColumnInfo[][] _columns;
  private IQueryRequest _connection;
  private string _file;

  public ViewDefinitionHandler(IQueryRequest connection, string file) {
    _connection = connection;
    _file = file;
  }

  public override string[] GetNames(string type) {
    initialize();
    return _names;
  }

  public override ColumnInfo[] GetColumnInfo(string view) {
    initialize();
    if (JsonText.IsNullOrWhitespace(view)) {
      return null;
    }
    int i = JsonText.LookupIgnoreCase(_names, view);
    if (i < 0) {
      return null;
    }
    // The cache is sized to the name list on first use, and each slot stays null until that view's
    // columns are requested.
    if (_columns == null) {
      _columns = new ColumnInfo[_names.Length][];
    }
    ColumnInfo[] ret = _columns[i];
    if (ret == null) {
      ret = getViewColumns(_queries[i]);
      _columns[i] = ret;
    }
    return ret;
  }

  public override SqlTable RewriteTable(SqlTable table) {
    initialize();
    // Table names that are not views are returned unchanged, so callers can pass a table through
    // every handler in turn.
    int i = JsonText.LookupIgnoreCase(_names, table.GetName());
    if (i < 0) {
      return table;
    }
    string view = _queries[i];
    SqlParser o = parseViewQuery(view);
    // The nested table keeps the original catalog, schema, alias and join information. Only the
    // name gets the NESTED_QUERY prefix, and the view's SELECT is attached.
    return new SqlTable(table.GetCatalog(), table.GetSchema(), "NESTED_QUERY"+table.GetName(), table.GetAlias(), table.GetJoin(), table.GetNestedJoin(), o.GetSelect(), table.GetTableValueFunction(), table.GetCrossApply());
  }

  private ColumnInfo[] getViewColumns(string view) {
    IResultSet rs = null;
    QueryExecutor qry = null;
    try {
      SqlParser o = parseViewQuery(view);
      qry = new QueryExecutor();
      qry.SetConnection(_connection);
      qry.SetQuery(o);
      qry.SetMode(1);
      qry.Prepare();
      qry.SetFetchMode(2);
      rs = qry.Execute(new QueryParameterCollection());
      // Only the result metadata is used. The finally block closes the result set and executor
      // even when execution throws.
      return rs.GetMetadata();
    }
    finally {
      if (rs != null) {
        rs.Close();
      }
      if (qry != null) {
        qry.Close();
      }
    }
  }

  private void initialize() {
    // The null check makes loading happen once. A file with no views yields an empty array, not
    // null, so it is not read again.
    if (_names==null) {
      DefinitionLoader cfile = new DefinitionLoader();
      cfile.LoadFile(_file);
      _names = cfile.GetViewNames();
      _queries = cfile.GetViewDefinitions();
    }
  }

  private SqlParser parseViewQuery(string view) {
    if (view==null) {
      throw new FtpException("ViewDefinition", "The defined query is null. ");
    }
    SqlParser o = SqlParser.Parse(view);
    if (o.failedParseException != null) {
      throw new FtpException("ViewDefinition", "Invalid view query. Query:"+o.GetOriginal()+", Error:"+JsonText.GetMessage(o.failedParseException));
    }
    if (o.GetSelect()==null) {
      throw new FtpException("ViewDefinition", "The view query must be a select query. Query:"+o.GetOriginal()+". ");
    }
    return o;
  }

  internal sealed class DefinitionLoader : IRowSink, IContentHandler
  {
    private CharsetDecoder _sax_parser;
    private TokenReader _reader;

    private ItemList<string> _names;
    private ItemList<string> _queries;
    private string _last_query;
    /// <summary>
    /// _state is the current element depth: StartElement raises it and EndElement lowers it. Text
    /// is gathered only at depth 3. A closing query element there stores the text as _last_query,
    /// and closing any element at depth 2 records that element's name with the last query. For
    /// example, &lt;views&gt;&lt;Sales&gt;&lt;query&gt;SELECT
    /// 1&lt;/query&gt;&lt;/Sales&gt;&lt;/views&gt; gives the view Sales with query SELECT 1.
    /// </summary>
    private int _state = 0;
    private JsonBuilder _buf = new JsonBuilder();

    public DefinitionLoader() {
      _sax_parser = new CharsetDecoder("utf-8", this);
    }

    public void LoadFile(string file) {
      if (_reader == null)
      {
        _reader = new TokenReader(this);
        _reader.SetOption("StringProcessingOptions=3");
      }

      if (_sax_parser == null)
      {
        _sax_parser = new CharsetDecoder("utf-8", this);
      }
      _state = 0;
      _names = new ItemList<string>();
      _queries = new ItemList<string>();

      CharReader @in = null;
      try
      {
        @in = new CharReader(file);
        byte[] bytes = new byte[1024];
        int bytes_read;
        try
        {
          while ((bytes_read = @in.Read(bytes, 0, 1024)) > 0)
          {
            _sax_parser.Decode(bytes, 0, bytes_read);
          }
        }
        catch (Exception) {
          // Any read or decode error is replaced by an FtpException that does not carry the
          // original exception.
          throw new FtpException("DefinedViewsDefinition", "Unable to read from the file.");
        }
      }
      finally {
        if (@in != null) {
          @in.Close();
        }
      }

    }

    public string[] GetViewNames() {
      if (_names==null) {return new string[0];}
      return _names.ToArray(typeof(string));
    }

    public string[] GetViewDefinitions() {
      if (_queries==null) {return new string[0];}
      return _queries.ToArray(typeof(string));
    }

    public void AppendText(string s) {
      if (_state == 3) {
        _buf.Append(s);
      }
    }

    public void EndElement(string name) {
      switch (_state) {
      case 3:
        if (JsonText.EqualsIgnoreCase("query", name)) {
          _last_query = _buf.ToString();
          _buf.SetLength(0);
        }
        break;
      case 2:
        _names.Add(name);
        _queries.Add(_last_query);
        break;
      }
      --_state;
    }

    public void OnWarning(int error, string message) {
    }

    public void OnStartDocument(string message) {
    }

    public void OnEndDocument(string message) {
    }

    public void StartElement(string name) {
      ++_state;
      _buf.SetLength(0);
    }

    public void AppendCharacters(char[] ch, int start, int length) {
      if (_reader != null) {
        _reader.Process(ch, start, length);
      }
    }
  }
}

}

/*
 * Builds paged, forward-reading result sets over rows of IDataNode2 and routes command execution
 * between an empty schema result, a query cache, a one-row result for table-less selects, and the
 * concrete CreateResultSet. PagedResultSet2 binds each select column to a position in the row's
 * value list, or failing that to a TableColumn found from its path. It then converts raw text per
 * requested data type, fetching further pages through queryState as iteration runs past the
 * current page. CacheAwareCommand.WrapWithCache wraps a result in ProxyResultSet so each row read
 * is saved to a cache table and the change set is ended on close or on a failed save.
 * FormatterTypeResolver maps formatter names to function types for the rest of the provider.
 */
using System;
using System.Collections;
using EvdeFen.Sql;

namespace SharePointProvider {
  /// <summary>
  /// Maps a formatter name to the function type that implements it, using a static table filled on
  /// first use.
  /// </summary>
  internal class FormatterTypeResolver {
    public static Type ResolveType(String name) {
      // The table is built only on the first call; later calls reuse it.
      if (formatterTypes == null) {
        formatterTypes = new TypedHashtable<String, Type>();
        formatterTypes.Put("MELMETRO.FORMATTERS.ABS2", typeof(AbsFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.ACOS", typeof(AcosFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.ASCII", typeof(AsciiFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.ASIN", typeof(AsinFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.ATAN", typeof(AtanFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.ATN2", typeof(Atan2Function));
        formatterTypes.Put("MELMETRO.FORMATTERS.CEILING2", typeof(CeilingFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.CHAR2", typeof(CharFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.CHARINDEX", typeof(CharIndexFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.CONCAT", typeof(ConcatFunction2));
        formatterTypes.Put("MELMETRO.FORMATTERS.CONTAINS2", typeof(ContainsFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.COS", typeof(CosFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.COT", typeof(CotFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.CURRENT_DATE", typeof(CurrentDateFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.CURRENT_TIMESTAMP", typeof(CurrentTimestampFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.DATEADD2", typeof(DateAddFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.DATEDIFF2", typeof(DateDiffFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.DATEFROMPARTS", typeof(DateFromPartsFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.DATENAME", typeof(DateNameFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.DATEPART", typeof(DatePartFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.DATETIME2FROMPARTS", typeof(DateTime2FromPartsFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.DATETIMEFROMPARTS", typeof(DateTimeFromPartsFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.DAY2", typeof(DayFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.DEGREES", typeof(DegreesFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.EOMONTH", typeof(EomonthFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.ENDSWITH2", typeof(EndsWithFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.EXP", typeof(ExpFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.EXPR2", typeof(ExprFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.FLOOR2", typeof(FloorFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.FORMAT", typeof(FormatFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.GETDATE", typeof(GetDateFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.GETUTCDATE", typeof(GetUtcDateFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.INDEXOF", typeof(IndexOfFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.ISDATE", typeof(IsDateFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.ISNULL", typeof(IsNullFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.JSON_EXTRACT", typeof(JsonExtractFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.LEFT", typeof(LeftFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.LEN", typeof(LengthFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.LOG", typeof(LogFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.LOG10", typeof(Log10Function));
        formatterTypes.Put("MELMETRO.FORMATTERS.LOWER", typeof(LowerFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.LTRIM", typeof(LTrimFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.MONTH2", typeof(MonthFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.NCHAR", typeof(NcharFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.PATINDEX", typeof(PatIndexFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.PI", typeof(PiFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.POWER", typeof(PowerFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.QUOTENAME", typeof(QuoteNameFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.RADIANS", typeof(RadiansFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.RAND2", typeof(RandFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.REPLACE2", typeof(ReplaceFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.REPLICATE", typeof(ReplicateFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.REVERSE", typeof(ReverseFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.RIGHT", typeof(RightFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.ROUND2", typeof(RoundFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.RTRIM", typeof(RightTrimFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SIGN", typeof(SignFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SIN", typeof(SinFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SMALLDATETIMEFROMPARTS", typeof(SmallDateTimeFromPartsFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SOUNDEX", typeof(SoundexFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SPACE", typeof(SpaceFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SQRT2", typeof(SqrtFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SQUARE", typeof(SquareFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.STARTSWITH2", typeof(StartsWithFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.STR", typeof(StrFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.STUFF", typeof(StuffFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SUBSTRING2", typeof(SubstringFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SYSDATETIME", typeof(SysDateTimeFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.SYSUTCDATETIME", typeof(SysUtcDateTimeFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.TAN", typeof(TanFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.TIMEFROMPARTS", typeof(TimeFromPartsFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.TRIM2", typeof(TrimFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.TOSTRING", typeof(ToStringFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.UNICODE", typeof(UnicodeFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.UPPER", typeof(UpperFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.XML_EXTRACT", typeof(XmlExtractFunction));
        formatterTypes.Put("MELMETRO.FORMATTERS.YEAR2", typeof(YearFunction));
      }
      // Lookup is by the exact key as given; a name not in the table goes to the fallback below,
      // which then decides the result.
      if (formatterTypes.ContainsKey(name))
        return formatterTypes.Get(name);
      return SystemTypeFallback.h(name);
    }

    public FormatterTypeResolver() {
    }

    /// <summary>
    /// Stays null until ResolveType runs for the first time.
    /// </summary>
    private static TypedHashtable<String, Type> formatterTypes = null;
  }
  /// <summary>
  /// Forwards every read to the wrapped result set and fires callbacks on row reads and on close.
  /// WrapWithCache uses these callbacks to stream rows into a cache and to end its change set.
  /// </summary>
  internal sealed class ProxyResultSet : IResultSet {
    private IResultSet inner;
    private Action<IResultSet> rowCallback;
    private Action<Boolean> closeCallback;
    private Action<Boolean> errorCallback;
    /// <summary>
    /// The single onDone delegate serves as both the close and the error callback: Close passes
    /// true, and a failing row callback passes false.
    /// </summary>
    public ProxyResultSet(IResultSet resultSet, Action<IResultSet> onRow, Action<Boolean> onDone) {
      inner = resultSet;
      rowCallback = onRow;
      closeCallback = errorCallback = onDone;
    }

    private ProxyResultSet() {
    }

    public Boolean Previous() {
      Boolean rv = false;
      return rv;
    }

    /// <summary>
    /// The row callback runs only after the inner Next returned true, so it always sees a
    /// positioned row and never the end of the set.
    /// </summary>
    public Boolean Next() {
      var rv = inner.Next();
      try {
        if (rv && rowCallback != null)
          rowCallback(inner);
      } catch (Exception ex) {
        // Any exception from the error callback is swallowed so the original row-callback failure
        // is the one reported.
        try {
          if (errorCallback != null)
            errorCallback(false);
        } catch (Exception) {
        }
        throw new ProviderException("ProxyResultSet", ExceptionDescriber.W(ex));
      }
      return rv;
    }

    public Boolean Absolute(Int32 position) {
      Boolean rv = false;
      return rv;
    }

    /// <summary>
    /// The close callback fires before the inner set is closed, so it still gets to run if the
    /// inner Close throws; either failure is wrapped in a ProviderException.
    /// </summary>
    public void Close() {
      try {
        if (closeCallback != null)
          closeCallback(true);
        inner.Close();
      } catch (Exception ex) {
        throw new ProviderException("ProxyResultSet", ExceptionDescriber.W(ex));
      }
    }

    public ColumnInfo[] GetMetadata() {
      var rv = inner.GetMetadata();
      return rv;
    }

    public object GetValue(Int32 column) {
      var rv = inner.GetValue(column);
      return rv;
    }

    public object GetValue(Int32 column, Int32 dataType) {
      var rv = inner.GetValue(column, dataType);
      return rv;
    }

    public Int32 GetColumnCount() {
      var rv = inner.GetColumnCount();
      return rv;
    }

    public Int32 GetRowsAffected() {
      var rv = inner.GetRowsAffected();
      return rv;
    }

    public void AddNextPageWatcher(INextPageWatcher watcher) {
      inner.AddNextPageWatcher(watcher);
    }
  }
  /// <summary>
  /// Holds one page of rows at a time and a cursor (RowIndex) inside it. rowOffset counts the rows
  /// of the pages already passed, so rowOffset + RowIndex gives the absolute position. Optionally
  /// keeps every page it has seen in pages, so Absolute(-1) can rewind and replay them without
  /// fetching again.
  /// </summary>
  internal class PagedResultSet2 : QueryResult, INextPageWatcher {
    protected internal ItemList<IDataNode2> Rows;
    private PagedQuery pagedQuery;
    private PagedResultSet queryState;
    private PagedResultSet2.ColumnBinding[] bindings;
    private String dateTimeFormat;
    private ItemList<PagedResultSet2.RowPage> pages;
    private Boolean ignoreTableNames;
    private Boolean useTableAlias;
    private Boolean usePagedQuery;
    /// <summary>
    /// Stays -1 unless the constructor is passed an affected count; Close resets it to -1.
    /// </summary>
    private System.Int32 rowsAffected = -1;
    /// <summary>
    /// Sum of the row counts of the pages before the current one; e.g. after two pages of 50 rows
    /// it is 100.
    /// </summary>
    private System.Int32 rowOffset = 0;
    /// <summary>
    /// Taken from connection.PoolIndex; when it is not -1, text values of data type 16 at or beyond
    /// this row index are replaced in ReadValue.
    /// </summary>
    private System.Int32 trialRowLimit = -1;
    /// <summary>
    /// -1 means before the first row; ReadValue refuses to read in that state.
    /// </summary>
    protected internal System.Int32 RowIndex = -1;
    private System.Int32 pageIndex = 0;
    protected internal ItemList<INextPageWatcher> NextPageWatchers = new ItemList<INextPageWatcher>();
    public PagedResultSet2() {
    }

    public PagedResultSet2(ItemList<IDataNode2> rows, SqlStatement statement, SharePointConnection2 connection, Command command) : this(rows, statement, connection, command, -1, false, false, true) {
    }

    public PagedResultSet2(ItemList<IDataNode2> rows, SqlStatement statement, SharePointConnection2 connection, Command command, System.Int32 affected, Boolean keepPages, Boolean ignoreTables, Boolean useAlias) : base(statement, connection, command) {
      Rows = rows;
      rowsAffected = affected;
      // A null connection leaves both the row limit and the date format unset, so no text
      // replacement or date reformatting happens.
      trialRowLimit = connection == null ? -1 : connection.PoolIndex;
      this.dateTimeFormat = connection == null ? null : connection.GetConnectionProperty("DateTimeStringFormat");
      ignoreTableNames = ignoreTables;
      useTableAlias = useAlias;
      // Bindings must exist before the first page is stored, because RowPage captures the current
      // bindings array together with the rows.
      BuildColumnBindings();
      // Pages are kept only when both a connection is given and keepPages is true; otherwise pages
      // stays null and Absolute(-1) can only reset the cursor on the current page.
      if (connection != null) {
        if (keepPages) {
          pages = new ItemList<PagedResultSet2.RowPage>();
          pages.Add(new PagedResultSet2.RowPage(bindings, Rows));
        }
      }
      // With this false, Next always goes through NextFromQuery.
      usePagedQuery = false;
    }

    /// <summary>
    /// Null watchers and watchers already registered are ignored, so each watcher is notified at
    /// most once per page.
    /// </summary>
    public override void AddNextPageWatcher(INextPageWatcher watcher) {
      if (watcher == null) {
        return;
      }
      if (NextPageWatchers.Contains(watcher)) {
        return;
      }
      NextPageWatchers.Add(watcher);
    }

    /// <summary>
    /// Moves back only inside the current page: at RowIndex 0 it returns false and never loads an
    /// earlier page.
    /// </summary>
    public override Boolean Previous() {
      Boolean rv;
      if (Rows == null) {
        rv = false;
      }
      else {
        if (RowIndex > 0) {
          RowIndex--;
          rv = true;
        }
        else {
          rv = false;
        }
      }
      return rv;
    }

    public override Boolean Next() {
      Boolean rv;
      if (usePagedQuery) {
        rv = NextFromPagedQuery();
      }
      else {
        rv = NextFromQuery();
      }
      return rv;
    }

    /// <summary>
    /// Position -1 rewinds: with stored pages it switches back to the first page and its bindings,
    /// otherwise it only resets the cursor on the current page.
    /// </summary>
    public override Boolean Absolute(System.Int32 position) {
      if (pages != null && position == -1 && pages.e() > 0) {
        bindings = pages.cf(0).Bindings;
        Rows = pages.cf(0).Rows;
        this.pageIndex = 0;
        rowOffset = 0;
        RowIndex = -1;
      }
      else if (position == -1) {
        this.pageIndex = 0;
        rowOffset = 0;
        RowIndex = -1;
      }
      // The absolute position becomes a page-relative index; e.g. rowOffset 100 and position 105
      // give index 5, valid only while 5 is below Rows.e(). Any position outside -1 up to Rows.e()
      // - 1 throws.
      System.Int32 index = position - rowOffset;
      if (index >= -1 && index < Rows.e()) {
        RowIndex = index;
        return true;
      }
      else {
        throw new ProviderException("QueryResultSet", ExceptionFactory.O("Index out of range: The index must be between 1 and {0}.", 0, Rows.e()));
      }
    }

    /// <summary>
    /// Clears the cursor, rows, pages and counters before the base class closes, so later Next or
    /// Previous calls on this instance return false.
    /// </summary>
    public override void Close() {
      bindings = null;
      Rows = null;
      RowIndex = -1;
      rowOffset = 0;
      pages = null;
      this.pageIndex = 0;
      rowsAffected = -1;
      base.Close();
    }

    /// <summary>
    /// E.g. rowOffset 100 and RowIndex 3 give 103.
    /// </summary>
    public override System.Int32 GetAbsoluteRowIndex() {
      System.Int32 rv = rowOffset + RowIndex;
      return rv;
    }

    /// <summary>
    /// The clone starts from the parameterless constructor, so only the fields set in CopyStateTo
    /// carry over; the date format, trial limit and table-name options keep their defaults.
    /// </summary>
    public override QueryResult Clone() {
      PagedResultSet2 rv = new PagedResultSet2();
      CopyStateTo(rv);
      return rv;
    }

    public override System.Int32 GetRowsAffected() {
      var rv = rowsAffected;
      return rv;
    }

    /// <summary>
    /// Lets this result set itself act as a watcher and pass a page notification on to every
    /// watcher registered with it.
    /// </summary>
    public void OnNextPage() {
      for (int i = 0; i < NextPageWatchers.e(); i++) {
        NextPageWatchers.cf(i).OnNextPage();
      }
    }

    /// <summary>
    /// Copies the cursor, page list, bindings and query state to the target, then lets the base
    /// class copy its own state; the target must be a PagedResultSet2 or the cast throws.
    /// </summary>
    protected internal override void CopyStateTo(QueryResult target) {
      PagedResultSet2 copy = (PagedResultSet2)target;
      copy.rowsAffected = rowsAffected;
      copy.Rows = Rows;
      copy.queryState = queryState;
      copy.bindings = bindings;
      copy.RowIndex = RowIndex;
      copy.rowOffset = rowOffset;
      copy.pages = pages;
      copy.pageIndex = this.pageIndex;
      base.CopyStateTo(target);
    }

    /// <summary>
    /// Reads the raw text for a column in the current row, lets a formula or constant take its
    /// place, then converts it to the requested data type and scale.
    /// </summary>
    protected internal override Object ReadValue(System.Int32 columnIndex, System.Int32 dataType, System.Int32 scale) {
      if (RowIndex == -1) {
        throw new ProviderException("CBaseResultSet", ExceptionFactory.O("You must iterate through the result set and check for the next row before reading from it."));
      }
      SqlColumn column = ahm.GetColumns().Get(columnIndex);
      SqlColumnMeta meta = column.GetMetadata();
      // Missing column metadata, no rows, or an empty slot at RowIndex all read as null instead of
      // throwing.
      if (meta == null || Rows == null || Rows.cf(RowIndex) == null) {
        return null;
      }
      PagedResultSet2.ColumnBinding binding = bindings[columnIndex];
      System.Int32 valueIndex = binding.ColumnIndex;
      String text = null;
      IDataNode2 row = Rows.cf(RowIndex);
      // A binding index of -1 means the column was not found in the row's value list, so the value
      // is taken through binding.Info instead, and only when row.IsEnabled() is false.
      if (valueIndex > -1) {
        ArrayList values = ((IResponseWrapper)row).fB();
        if (values.Count > valueIndex) {
          text = (String)values[valueIndex];
          // E.g. with a limit of 10, data type 16 and RowIndex 12, the stored text is replaced
          // with the fixed trial string.
          if (trialRowLimit != -1) {
            if (dataType == 16 && RowIndex >= trialRowLimit) {
              text = "N/A-Trial Version";
            }
          }
        }
      }
      else {
        if (!row.IsEnabled()) {
          text = ((IResponseWrapper)row).P().Kg(binding.Info, true);
        }
      }
      // A formula's result is returned unchanged when its function's return type equals the
      // requested type; otherwise it is turned into text and goes through the same conversion as
      // raw values. With no function, returnType stays -1 and the result is always converted.
      if (meta.Formula != null && meta.EvaluateFormula) {
        try {
          System.Int32 returnType = -1;
          IFunction function = meta.Formula.GetFunction();
          if (function != null) {
            returnType = meta.Formula.GetFunction().GetReturnDataType();
          }
          Object result = meta.Formula.Evaluate(row);
          if (returnType == dataType) {
            return result;
          }
          text = U.s(result);
        }
        catch (Exception ex) {
          throw new ProviderException("", ExceptionDescriber.W(ex));
        }
      }
      else if (meta.SqlConstant != null && meta.EvaluateConstant) {
        text = meta.SqlConstant.GetValueAsString(null);
      }
      try {
        // For data type 16 with a date format set, values of column types 5 and 6 are parsed with
        // the column's own type, then formatted with the connection's format string. Other column
        // types fall through to the general conversion below.
        if (dataType == 16 && this.dateTimeFormat != null) {
          ColumnInfo info = meta.GetInfo();
          if (info != null) {
            System.Int32 columnType = info.GetDataType();
            if (columnType == 5 || columnType == 6) {
              DateTimeParser parsed = (DateTimeParser)U.D(text, columnType, scale);
              return parsed.nn(this.dateTimeFormat);
            }
          }
        }
        else {
            // When types 5 or 6 are requested and the column itself is of type 5 or 6, the
            // column's own type drives the conversion instead of the requested one.
            if (dataType == 5 || dataType == 6) {
            ColumnInfo info = meta.GetInfo();
            if (info != null) {
              System.Int32 columnType = info.GetDataType();
              if (columnType == 5 || columnType == 6) {
                return U.D(text, columnType, scale);
              }
            }
          }
        }
        return U.D(text, dataType, scale);
      }
      catch (Exception ex) {
        // Conversion failures for types accepted by F are logged and read as null; for any other
        // type the exception is rethrown.
        if (F(dataType)) {
          if (ahl != null) {
            ahl.WriteLog(ExceptionDescriber.W(ex), 0);
          }
          return null;
        }

        throw ex;
      }
    }

    internal ItemList<IDataNode2> GetRows() {
      ItemList<IDataNode2> rv = Rows;
      return rv;
    }

    public override System.Int32 GetRowCount() {
      System.Int32 rv = Rows == null ? 0 : Rows.e();
      return rv;
    }

    internal override PagedResultSet GetQueryState() {
      PagedResultSet rv = queryState;
      return rv;
    }

    internal override void SetQueryState(PagedResultSet state) {
      queryState = state;
    }

    /// <summary>
    /// Builds one binding per select column: a position in the first row's column index table when
    /// it has one, otherwise a TableColumn resolved from the column's path. It runs again for each
    /// newly fetched page.
    /// </summary>
    protected internal void BuildColumnBindings() {
      Hashtable columnIndexes = null;
      // Only the first row is checked, so all rows on a page are assumed to share its column
      // layout.
      if (Rows != null && Rows.e() > 0 && ((IResponseWrapper)Rows.cf(0)).fc()) {
        columnIndexes = ((IResponseWrapper)Rows.cf(0)).fm();
      }
      if (ahm == null) {
        bindings = new PagedResultSet2.ColumnBinding[0];
        return;
      }
      bindings = new PagedResultSet2.ColumnBinding[ahm.GetColumns().Size()];
      Boolean isJoin = ahm.IsJoinQuery();
      for (System.Int32 j = 0; j < ahm.GetColumns().Size(); j++) {
        PagedResultSet2.ColumnBinding binding = new PagedResultSet2.ColumnBinding();
        SqlColumnMeta meta = ahm.GetColumns().Get(j).GetMetadata();
        if (columnIndexes != null && meta.OriginalName != null) {
          String key;
          // Key choice, e.g. a join with useTableAlias set, alias t1 and original name Title gives
          // t1.title. A non-join query, ignoreTableNames, or a formula column gives just title.
          if (ignoreTableNames || !isJoin || meta.Formula != null) {
            key = meta.OriginalName.ToLower();
          }
          else {
            String tableName = useTableAlias ? meta.GetInfo().GetTableAlias() : meta.GetInfo().GetTableName();
            key = (tableName + "." + meta.OriginalName).ToLower();
          }
          Object found = null;
          if (columnIndexes.ContainsKey(key)) {
            found = columnIndexes[key];
          }
          else if (columnIndexes.ContainsKey(meta.OriginalName)) {
            found = columnIndexes[meta.OriginalName];
          }
          if (found != null) {
            binding.ColumnIndex = (System.Int32)found;
          }
          else {
            binding.ColumnIndex = -1;
          }
        }
        else {
          // For joins the path is prefixed with the column's table name, or with the statement's
          // table when that name is null.
          binding.ColumnIndex = -1;
          String path;
          if (isJoin) {
            String tableName = meta.GetInfo().GetTableName();
            if (tableName == null) {
              SqlTable table = ahm.GetTable();
              if (table != null) {
                tableName = table.GetName();
              }
            }
            path = tableName + "." + meta.OriginalName;
          }
          else {
            path = meta.OriginalName;
          }
          if (path != null) {
            path = CamlHelpers.ma(path, true);
            // When the first path finds no TableColumn, meta.OriginalName is rewritten in place
            // and tried again; this changes the shared column metadata for later readers.
            if (meta != null && ((binding.Info = AliasResolver.kV(path)) == null)) {
              meta.OriginalName = CamlHelpers.kZ(meta.OriginalName);
              binding.Info = AliasResolver.kV(meta.OriginalName);
            }
          }
        }
        bindings[j] = binding;
      }
    }

    /// <summary>
    /// Moves forward through the current page, then through stored pages, and finally fetches a new
    /// page through queryState when both queryState and ahl are set.
    /// </summary>
    private Boolean NextFromQuery() {
      if (Rows == null) {
        return false;
      }
      else {
        if (RowIndex < Rows.e() - 1) {
          RowIndex++;
          return true;
        }
        else {
          // pageIndex advances even when no stored page exists, so it keeps counting pages passed
          // and a rewind can replay them in order.
          this.pageIndex++;
          if (pages != null && this.pageIndex < pages.e()) {
            bindings = pages.cf(this.pageIndex).Bindings;
            Rows = pages.cf(this.pageIndex).Rows;
            RowIndex = 0;
            return true;
          }
          else {
            if (queryState != null && ahl != null) {
              SqlParser parser = queryState.F();
              Int64 total = queryState.u();
              // rowOffset grows by the finished page's size before the fetch, so the new page's
              // first row gets the next absolute index.
              rowOffset += Rows == null ? 0 : Rows.e();
              Int64 startTime = Stopwatch.e();
              ItemList<IDataNode2> nextRows = FetchNextPage();
              TypeMapper.S(ahl, queryState == null ? null : queryState.T(), nextRows.e(), startTime);
              if (queryState == null) {
                if (J != null) {
                  total = J.Q;
                }
                TypeMapper.k(ahl, parser, 0, rowOffset + nextRows.e(), total);
              }
              // An empty fetch ends iteration: Rows becomes the empty list and FetchNextPage has
              // already cleared queryState, so later calls also return false.
              if (nextRows.e() == 0) {
                Rows = nextRows;
                RowIndex = 0;
                return false;
              }
              else {
                Rows = nextRows;
                // Bindings are rebuilt because a new page may lay out its values differently; the
                // page and its bindings are then stored together for replay.
                BuildColumnBindings();
                RowIndex = 0;
                if (pages != null) {
                  pages.Add(new PagedResultSet2.RowPage(bindings, Rows));
                }
                return true;
              }
            }
            else {
              return false;
            }
          }
        }
      }
    }

    /// <summary>
    /// Same page-walking logic as NextFromQuery, but new pages come from pagedQuery.NextPage(); a
    /// missing or empty next page ends iteration with RowIndex 0.
    /// </summary>
    private Boolean NextFromPagedQuery() {
      if (Rows == null) {
        return false;
      }
      else {
        if (RowIndex < Rows.e() - 1) {
          RowIndex++;
          return true;
        }
        else {
          this.pageIndex++;
          if (pages != null && this.pageIndex < pages.e()) {
            bindings = pages.cf(this.pageIndex).Bindings;
            Rows = pages.cf(this.pageIndex).Rows;
            RowIndex = 0;
            return true;
          }
          else {
            rowOffset += Rows == null ? 0 : Rows.e();
            PagedQuery next = pagedQuery.NextPage();
            if (next != null && next.RowCount() > 0) {
              pagedQuery = next;
              Rows = pagedQuery.GetRows();
              LogPageStatistics();
              BuildColumnBindings();
              RowIndex = 0;
              if (pages != null) {
                pages.Add(new PagedResultSet2.RowPage(bindings, Rows));
              }
              return true;
            }
            else {
              RowIndex = 0;
              return false;
            }
          }
        }
      }
    }

    /// <summary>
    /// Executes the stored query for one more page and replaces queryState with paging state
    /// started from the last row returned, or with null when nothing came back.
    /// </summary>
    private ItemList<IDataNode2> FetchNextPage() {
      if (queryState == null) {
        return new ItemList<IDataNode2>();
      }
      else {
        DataAccessBase dataAccess = (DataAccessBase)queryState.q();
        SqlParser parser = queryState.F();
        SQLQuery query = new SQLQuery(parser, 1);
        try {
          System.Int32 flags = 0;
          // Flag bit 4 is set only when the parser has a GetGetDeleted() value.
          if (parser != null && parser.GetGetDeleted() != null) {
            flags |= 4;
          }
          // Watchers are told about the new page before the query runs.
          for (int p = 0; p < NextPageWatchers.e(); p++) {
            NextPageWatchers.cf(p).OnNextPage();
          }
          ItemList<IDataNode2> rows = dataAccess.ExecuteWithRetry(query, queryState.j(), 0, (object)queryState.M(), queryState.D(), flags, FetchMode.SyncOnly);
          // A non-empty page restarts paging from its last row; an empty page resets the data
          // access paging state and clears queryState.
          if (rows.e() > 0) {
            IDataNode2 last = rows.cf(rows.e() - 1);
            queryState = dataAccess.StartPaging(last, queryState.D(), queryState.M(), query, queryState.j(), queryState.u());
          }
          else {
            dataAccess.ResetPagedResult();
            queryState = null;
          }
          return rows;
        }
        catch (Exception ex) {
          ahl.WriteLog("Error: " + CamlHelpers.Yk(ex), 0);
          throw new ProviderException("", ExceptionDescriber.W(ex));
        }
      }
    }

    /// <summary>
    /// Reports the current page's row count and next continuation token; when there is no token, it
    /// also reports the final running total of rowOffset + count.
    /// </summary>
    private void LogPageStatistics() {
      if (pagedQuery != null) {
        System.Int32 count = 0;
        try {
          count = pagedQuery.RowCount();
        }
        catch (Exception) {
        }
        String token = null;
        PagedQuery next = pagedQuery.NextPage();
        if (next != null) {
          token = next.ContinuationToken();
        }
        Int64 total = 0;
        TypeMapper.S(ahl, token, count, pagedQuery.RowOffset());
        if (token == null) {
          if (J != null) {
            total = J.Q;
          }
          TypeMapper.k(ahl, pagedQuery.Query().GetQuery(), 0, rowOffset + count, total);
        }
      }
    }
    /// <summary>
    /// ColumnIndex is the position in a row's value list, or -1, in which case Info is used to read
    /// the value.
    /// </summary>
    internal sealed class ColumnBinding {
      public System.Int32 ColumnIndex;
      public TableColumn Info;
      public ColumnBinding() {
      }
    }
    /// <summary>
    /// Pairs a page of rows with the bindings built for it, so replaying a page restores a layout
    /// that matches its rows.
    /// </summary>
    internal sealed class RowPage {
      public PagedResultSet2.ColumnBinding[] Bindings;
      public ItemList<IDataNode2> Rows;
      public RowPage(PagedResultSet2.ColumnBinding[] bindings, ItemList<IDataNode2> rows) {
        Bindings = bindings;
        Rows = rows;
      }
    }
  }
  /// <summary>
  /// Chooses how a command's result set is produced and how caching is applied around it;
  /// subclasses supply the real result set through CreateResultSet.
  /// </summary>
  internal abstract class CacheAwareCommand : Command {
    protected internal abstract IResultSet CreateResultSet();
    public void SetCacheEnabled(Boolean enabled) {
      cacheEnabled = enabled;
    }

    /// <summary>
    /// Raises error 240 when P is null and error 201 when P is not open; the null check must come
    /// first.
    /// </summary>
    protected internal override void ValidateState() {
      if (P == null) {
        throw ErrorFactory.X(240);
      }
      if (!P.IsOpen()) {
        throw ErrorFactory.X(201);
      }
    }

    /// <summary>
    /// The checks run in a fixed order: schema-only, then E, then cache, then the table-less case.
    /// The first match decides the result.
    /// </summary>
    protected internal override IResultSet OpenResultSet() {
      // With the schema-only flag set and schema-only queries not enabled in config, an empty
      // result set carries only the parsed column metadata.
      if (FlagHelper.b(this.l) && !AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.SupportSchemaOnlyQuery, false)) {
        var schemaParser = ParseStatement();
        return new PagedResultSet2(new ItemList<IDataNode2>(), schemaParser.GetStatement(), P, this);
      }
      if (E) {
        var parser = ParseStatement();
        return new PagedResultSet2(new ItemList<IDataNode2>(), parser.GetStatement(), P, this);
      }
      // A failed cache read is logged at level 1 and execution continues down the normal paths.
      if (cacheEnabled) {
        if (this.CanUseCache()) {
          try {
            return ReadFromCache();
          }
          catch (Exception e) {
            P.WriteLog(MessageFormatter.L("Cache failed: {0}", CamlHelpers.Yk(e)), 1);
          }
        }
      }
      // A select whose table name is empty, with table-less queries not enabled in config, gets a
      // result of one synthetic row so column expressions can still be evaluated against it.
      if (AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.SupportNoTableQuery, false) || i.GetSelect() == null || !i.GetSelect().GetTableName().Equals("")) {
        return CreateResultSet();
      }
      else {
        ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
        IDataNode2 row = DataRowFactory.C();
        row.AddEntry("X", "X");
        rows.Add(row);
        var statement = PrepareStatement("Disable");
        return new PagedResultSet2(rows, statement.GetStatement(), P, this);
      }
    }

    /// <summary>
    /// When a cache is given and the select has a table name for which kn is false, mirrors the
    /// result's columns into a cache table and returns a proxy that saves each row as it is read.
    /// Otherwise the result set is returned unchanged.
    /// </summary>
    protected internal IResultSet WrapWithCache(CacheManager cache, IResultSet resultSet) {
      if (cache != null && i.GetSelect() != null && !(CamlHelpers.kn(i.GetSelect().GetTableName()))) {
        String tableName = ColumnBuilder.I(i.GetSelect().GetTableName());
        // The cache table is described by a star select over the converted table name, rewritten
        // against the result and then given the result's column metadata, position by position.
        SqlParser parser = SqlParser.Parse("SELECT * FROM [" + tableName + "]");
        parser = QueryRewriter.R(parser, resultSet);
        var metadata = resultSet.GetMetadata();
        for (var p = 0; p < metadata.Length; p++) {
          var column = parser.GetSelect().GetColumns().Get(p);
          SqlColumnMeta meta = new SqlColumnMeta(metadata[p]);
          column.SetMetadata(meta);
        }

        var dropExisting = cache.GetOptions().s();
        var optionA = cache.GetOptions().j();
        var optionB = cache.GetOptions().n();
        // The existing cache table is dropped only when the first cache option returns true.
        if (dropExisting) {
          cache.DropTable(tableName);
        }
        cache.Cache(tableName, parser.GetStatement(), resultSet.GetMetadata(), optionB, optionA, null);
        try {
          // Each row read is saved to the cache, and closing or a failed save ends the change set
          // with true or false.
          return new ProxyResultSet(resultSet, delegate(IResultSet rows) {
            cache.Save(rows);
          }, delegate(Boolean completed) {
            cache.EndChangeSet(completed);
          });
        }
        catch (Exception) {
          cache.EndChangeSet(false);
        }
      }

      return resultSet;
    }

    protected internal IResultSet ReadFromCache() {
      CacheManager2 cacheManager = P.GetMetadataCache();
      QueryCache queryCache = (QueryCache)cacheManager.queryCache;
      IResultSet result = queryCache.e(this);
      return result;
    }

    protected internal SqlParser ParseStatement() {
      SqlParser rv = PrepareStatement(null);
      return rv;
    }

    /// <summary>
    /// Parses the statement and, when the first column has no metadata, runs a visitor that fills
    /// it in for the statement's table, passing mode on to the rewriter.
    /// </summary>
    protected internal SqlParser PrepareStatement(String mode) {
      ix();
      SqlParser parser = i;
      // columns is taken from i before any star expansion, so the metadata check looks at the
      // original column list.
      SqlCollection<SqlColumn> columns = i.GetStatement().GetColumns();
      if (i.GetSelect() != null && i.GetSelect().IsAsteriskQuery()) {
        parser = QueryRewriter.T(i, this);
      }
      if (columns.Size() > 0 && columns.Get(0).GetMetadata() == null) {
        SqlTable table = b;
        // A missing table is replaced by one with an empty name so the visitor still runs.
        if (table == null) {
          table = new SqlTable("");
        }
        if (table != null && table.GetName() != null) {
          QueryRewriter2 rewriter = new QueryRewriter2(P);
          rewriter.P(mode);
          rewriter.D(i, u);
          ColumnMetadataVisitor visitor = new ColumnMetadataVisitor(P, rewriter, table.GetCatalog(), table.GetSchema(), table.GetName(), u);
          parser.GetStatement().Accept(visitor);
        }
      }
      return parser;
    }

    /// <summary>
    /// The cache is used only when a query cache exists, the connection is not offline, the
    /// FlagHelper flag is false and the select has no joins.
    /// </summary>
    protected internal Boolean CanUseCache() {
      Boolean offline = P.GetBooleanProperty("offline", false);
      CacheManager2 cacheManager = P.GetMetadataCache();
      if (cacheManager.queryCache != null && !offline && !FlagHelper.b(this.l) && !(i.GetSelect().GetJoins().Size() > 0)) {
        return true;
      }
      else {
        return false;
      }
    }
    /// <summary>
    /// Defaults to true, so caching is attempted unless SetCacheEnabled(false) is called.
    /// </summary>
    protected internal Boolean cacheEnabled = true;

    protected CacheAwareCommand() {
    }
  }
}

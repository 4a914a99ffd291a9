/*
 * Configures a Google Sheets request from connection properties, input entries and table metadata,
 * and turns them into an A1 range plus the URL and query strings for the Sheets values API.
 * Configure reads the API key and settings, then LoadSettings validates the statement's columns,
 * resolves a range from the table name or a scan, loads the table info and lets ApplyTableRange
 * swap in a stored or Id-based range. Range, Table and TableColumns are shared state that the URL
 * builders, GetColumnOrdinal and ExpandRangeIfNeeded read later, so those need Configure to have
 * run first. Static helpers assemble the response pipeline and record per-row success.
 */
using EvdeFen;
using EvdeFen.Sql;
using GoogleSheets;
using System;

namespace GoogleSheets
{
  //The Response Keys identify which keys we are going to use to determine success/failures in the response and how to translate them.
  internal class SheetsConnection : OperationContext
  {
    #region Members

    //Defaults
    public bool HasHeader = false; //First row contains the header.
    public bool ShowEmptyRows = false; //Should the file return empty rows or not.

    //Range will be derived from the table by default. This object can also translate the Id into a user defined range, which just selects rows by the ID column.
    public A1Range Range = null;

    //Post processing
    public int PageSize = 1000;

    //Hidden properties
    public string ApiKey = ""; //Store the API Key in memory.
    public bool PercentToString = false; //Store the value that determines whether we are converting percent to string.

    public static string[] ErrorMessagePaths = { "/json/error/message", "/json/error/status" };
    public static string[] ErrorCodePaths = { "/json/error/code" };
    public static string[] ErrorStatusPaths = { "/json/error/code" };
    public static string[] RetryStatusCodes = { "429" }; //Error codes that trigger a retry of the operation.
    public string TableName;

    //Private
    public int HeaderIndex;
    public EvdeFen.Sql.TableInfo Table;

    #endregion //Members

    #region Methods

    public override void Configure(IRequestContext context)
    {
      base.Configure(context);

      ApiKey = base.u.GetConnectionProperty("APIKey");
      PercentToString = base.u.xx("PercentToString", false);
      // Added before LoadSettings, so the entry is already in InputItem for everything
      // LoadSettings triggers.
      InputItem.AddEntry("usetransformsink", "true");
      this.LoadSettings();
      // Called only after LoadSettings has returned without throwing; the code and status path
      // arrays both read /json/error/code.
      ErrorContext.R(InputItem, ErrorMessagePaths, ErrorCodePaths, ErrorStatusPaths, RetryStatusCodes, "EQUALS", null, null, "json");
    }

    //Serialization
    public override void InitializeHandlers()
    {
      base.ResponseStep = new ResultStep(); //Response Object Serializer
      // d holds an IdColumnFilter; ValidateColumns and ResolveIdRange call into it.
      base.d = new IdColumnFilter();
      Setup = new SheetsConnectorSetup();
      // Passing null makes AddStandardHandlers work from an empty settings map.
      AddStandardHandlers(null, (ResultStep)(base.ResponseStep));
    }

    public override void Release()
    {
    }

    public string GetSpreadsheetId()
    {
      // The spreadsheet id, sheet id and sheet name all come from Table's extra info, so these
      // getters need LoadSettings to have loaded Table; on its early-return paths Table is not
      // loaded there.
      string spreadsheetId = Table.GetExtraInfo("other:SpreadsheetID");
      return spreadsheetId;
    }

    public string GetSheetId()
    {
      string sheetId = Table.GetExtraInfo("other:sheetID");
      return sheetId;
    }

    public string GetSheetName()
    {
      string sheetName = Table.GetExtraInfo("other:SheetName");
      return sheetName;
    }

    public A1Range GetRange()
    {
      return Range;
    }

    public int GetColumnCount()
    {
      int count;

      try
      {
        // If this call throws for any reason, the method returns -1 instead of failing;
        // ExpandRangeIfNeeded compares against the result directly.
        count = ErrorContext.PM(Table.GetExtraInfo("other:columnCount"));
      }
      catch (Exception)
      {
        return -1;
      }
      return count;
    }

    public int GetRowCount()
    {
      int count;

      try
      {
        // Uses the same -1 fallback as GetColumnCount.
        count = ErrorContext.PM(Table.GetExtraInfo("other:rowCount"));
      }
      catch (Exception)
      {
        return -1;
      }
      return count;
    }

    //Private
    private void LoadSettings()
    {
      bool isProcedure = false;
      // Both are set before ResolveRange runs, because its scan branch reads ShowEmptyRows;
      // HasHeader gets true as its default here even though the field starts false.
      ShowEmptyRows = ErrorContext.ToBool(InputItem.GetEntry("showEmptyRows"), false);
      HasHeader = ErrorContext.ToBool(InputItem.GetEntry("header"), true);
      PageSize = ErrorContext.ToInt(base.u.GetConnectionProperty("PageSize"), 1000);

      //The following should only happen here if we do not have a stored procedure.
      bool skipStatement = (l == null ? true : l.IsStoredProcedure());
      isProcedure = l != null && skipStatement;

      if (!skipStatement)
      {
        // The column set is loaded and its count stored as transform:colcount before
        // ValidateColumns, which may append further columns to it.
        TableColumns = SqlApiHelpers.GetColumnSet(Context, l.GetStatement().GetTableName());
        InputItem.AddEntry("transform:colcount", TableColumns.Count() + "");
        this.ValidateColumns();
      }

      // Returns early when ErrorContext.fY(base.M) holds, when M equals "sheets" ignoring case, or
      // for a stored procedure; Range, Table and HeaderIndex then keep their earlier values.
      if (ErrorContext.fY(base.M) || ErrorContext.EqualsIC(base.M, "sheets") || isProcedure)
      {
        return;
      }
      // ResolveRange runs before the table lookup because it strips any "#range" suffix off the
      // name and leaves the bare name in TableName, which GetTableInfo then uses.
      ResolveRange(base.M);
      Table = SqlApiHelpers.GetTableInfo(Context, TableName, true);
      // ApplyTableRange needs both Table and TableColumns, since ResolveIdRange reads column
      // ordinals.
      ApplyTableRange(Table);

      if (!TableColumns.IsEmpty())
      {
        // The header index comes from the Id column's other:headerindex entry, with 0 passed as
        // the default.
        HeaderIndex = ErrorContext.ToInt(SqlApiHelpers.FindColumnInfo("Id", TableColumns).GetExtraInfo("other:headerindex"), 0);
      }
    }

    private void ApplyTableRange(EvdeFen.Sql.TableInfo table)
    {
      // A stored range replaces the current one only when other:IsUserDefine is true and fY on
      // other:Range does not hold; otherwise the range from ResolveRange stays.
      bool noUserRange = !ErrorContext.ToBool(table.GetExtraInfo("other:IsUserDefine"), false) || ErrorContext.fY(table.GetExtraInfo("other:Range"));

      if (!noUserRange)
      {
        Range = new A1Range(table.GetExtraInfo("other:Range"));
      }

      try
      {
        // Any failure while building an Id range, such as a column with no ordinal, is rethrown
        // wrapped in ParameterMissingException.
        this.ResolveIdRange();
      }
      catch (System.Exception ex)
      {
        throw new ParameterMissingException(ex);
      }
    }

    private void ResolveIdRange()
    {
      EvdeFen.Sql.SqlParser parser = l;
      KeyIndexMap<string, FilterEntry> filters = null;

      // When u.v().m(M) is true, filters are built from the rows that u.v().p(M) returns;
      // otherwise only non-SELECT statements take the conditions collected on d, and a plain
      // SELECT leaves filters null and Range unchanged.
      bool check = !base.u.v().m(base.M);

      if (!check)
      {
        filters = new KeyIndexMap<string, FilterEntry>();

        //We have found identifiable information from a pre-configured Table collection.
        Item[] rows = base.u.v().p(base.M);

        foreach (Item row in rows)
        {
          string[] keys = row.GetNames(); //[Keys]

          foreach (string key in keys)
          {
            // Each name in each row becomes an EQUAL filter keyed by its lower-cased name, with
            // its column info taken from TableColumns.
            filters.R(key.ToLower(), new FilterEntry(key, row.GetEntry(key), EvdeFen.Sql.ComparisonType.EQUAL, TableColumns.R(key)));
          }
        }
      }
      else
      {
        check = (parser != null) && (l.GetStatementType() != StatementType.SELECT);

        if (check) //Update, insert and delete.
        {
          filters = base.d.GetConditions();
        }
      }

      check = filters != null;

      if (check)
      {
        // Tracks the lowest and highest ordinals among filtered columns other than Id; ordinals 2,
        // 0 and 5 in that order end with minOrdinal 0 and maxOrdinal 5.
        int maxOrdinal = -1, minOrdinal = int.MaxValue;
        KeyEnumerator names = filters.n();
        while (names.HasMoreElements())
        {
          string name = (string)names.NextElement();
          check = ErrorContext.EqualsIC("Id", name);

          if (!check)
          {
            int ordinal = this.GetColumnOrdinal(name);

            check = (ordinal <= maxOrdinal);

            if (!check)
            {
              maxOrdinal = ordinal;
            }

            check = (ordinal >= minOrdinal);

            if (!check)
            {
              minOrdinal = ordinal;
            }
          }
        }

        // A range is built only when the lower-case key "id" is present, which is why filters are
        // keyed in lower case.
        check = filters.ContainsKey("id");

        if (check)
        {
          string id = filters.m("id").GetValue();

          // The range covers a single row, the Id value, from the column letters for minOrdinal -
          // 1 to those for maxOrdinal - 1, so for id 7 both ends of the range end in 7.
          Range = new A1Range((SheetsFormatter.ToColumnLetters(minOrdinal - 1)) + id + ":" + (SheetsFormatter.ToColumnLetters(maxOrdinal - 1)) + id);
        }
      }
    }

    private void ValidateColumns()
    {
      //Loop to validate columns.
      foreach (EvdeFen.Sql.SqlColumn column in l.GetStatement().GetColumns())
      {
        string columnName = column.GetColumnName();
        // Columns found in TableColumns by name or alias, and wildcards, pass; any other column is
        // rejected while the Header entry is true (its default) and is added as a new column
        // otherwise.
        bool known = TableColumns.Contains(columnName, column.GetAlias()) || (column is SqlWildcardColumn);

        if (!known)
        {
          known = ErrorContext.ToBool(InputItem.GetEntry("Header"), true);

          if (known)
          {
            throw MessageFormatter.CreateError("400", "The column [{0}] does not exist", new object[] { columnName });
          }

          //This particular column does not exist, so create it.
          ObjectMap extraInfo = new ObjectMap();
          // The new column's ordinal entry is stored one higher than A1Range.ToColumnNumber of its
          // name.
          extraInfo.p("ordinal", "" + ((A1Range.ToColumnNumber(columnName) + 1)));

          TableColumns.Add(new EvdeFen.Sql.ColumnInfo(new EvdeFen.Sql.ColumnInfo(columnName, 16, 255), extraInfo));
        }
      }

      base.d.SetStatement(l.GetStatement());
      base.d.SetKind(l.GetStatementType());
      // The schema is passed after the loop, so columns added above are part of it.
      base.d.SetSchema(TableColumns); //Set the metadata object on it (Required).

      bool updateSelect = (l.GetStatementType() == EvdeFen.Sql.StatementType.UPDATE) && l.GetUpdate().GetSelect() != null;
      bool deleteSelect = (l.GetStatementType() == EvdeFen.Sql.StatementType.DELETE) && l.GetDelete().GetSelect() != null;
      bool insertSelect = (l.GetStatementType() == EvdeFen.Sql.StatementType.INSERT) && l.GetInsert().GetSelect() != null;

      // UPDATE, DELETE or INSERT statements that carry a sub-select skip BuildStatement; every
      // other statement builds right away.
      bool hasSelect = updateSelect || deleteSelect || insertSelect;

      if (!hasSelect)
      {
        base.d.BuildStatement(); //Initialize the request wrapper.
      }
    }

    private void ResolveRange(string table) //Use this to determine if we are trying to work with a table or a specific range.
    {
      TableName = table; //Store this for later.

      // A "#" splits the name at its last occurrence: for "Orders#A1:C10" the text after it
      // becomes Range and "Orders" becomes TableName.
      bool check = !table.Contains("#");

      if (!check)
      {
        //Use the user defined range.
        string rangeText = StringHelper.SubstringFrom(TableName, (TableName.LastIndexOf("#") + 1));
        Range = new A1Range(rangeText);
        TableName = StringHelper.Substring(TableName, 0, TableName.LastIndexOf("#"));

        // Only DELETE is refused when a range is given; other statements keep the explicit range.
        check = (l != null) && (l.GetStatementType() == StatementType.DELETE);

        if (check)
        {
          throw ErrorMessages.CreateException("500", "[{0}] statement with range is not supported", new object[] { "DELETE" });
        }
      }
      else //We want to scan.
      {
        // For a SELECT with ShowEmptyRows the select's offset (at least 0) and limit are used, so
        // a limit of 50 with a header gives 51 rows; without ShowEmptyRows offset is 0 and
        // rowCount goes -1, then -2, then back to -1 once the header adds one.
        int offset = 0, rowCount = 0;
        bool hasHeader = ErrorContext.ToBool(InputItem.GetEntry("Header"), true);

        check = (l != null) && (l.GetStatementType() == EvdeFen.Sql.StatementType.SELECT);

        if (check)
        {
          offset = ShowEmptyRows ? Math.Max(l.GetSelect().GetOffset(), 0) : 0;
          rowCount = ShowEmptyRows ? l.GetSelect().GetLimit() : -1;

          check = !ShowEmptyRows && hasHeader;

          if (check)
          {
            rowCount -= 1;
          }
        }
        else
        {
          // Non-SELECT statements scan RowScanDepth rows, with 100 passed as the default, giving
          // 101 once a header row is added.
          rowCount = ErrorContext.ToInt(InputItem.GetEntry("RowScanDepth"), 100);
        }

        check = hasHeader;

        if (check)
        {
          rowCount += 1;
        }

        //Account for columns defined within the API Entry meta info.
        try
        {
          // When u.v().m(table) is true, rowCount becomes the length of u.v().p(table); any
          // exception here is swallowed and the computed count kept.
          check = base.u.v().m(table);

          if (check)
          {
            rowCount = base.u.v().p(table).Length;
          }
        }
        catch (Exception)
        {
        }

        Range = new A1Range((SheetsFormatter.BuildRangeA1(InputItem.GetEntry("Orientation"), offset, rowCount)));
      }
    }

    //static
    protected internal static ResultStep CreatePipeline(KeyIndexMap<string, string> settings)
    {
      ResultStep step = new ResultStep();
      AddStandardHandlers(settings, step);

      // The currency and internal-name transforms are added after the standard handlers, in that
      // order.
      step.L(new CurrencyColumnProcessor());
      step.L(new TableInternalNameTransform());

      return step;
    }

    protected internal static void AddStandardHandlers(KeyIndexMap<string, string> settings, ResultStep step)
    {
      bool hasSettings = !(settings == null);

      if (!hasSettings)
      {
        // Replacing null with an empty map means each factory below always receives a map.
        settings = new KeyIndexMap<string, string>(); //Default values if settings is null.
      }

      step.L(ValueWriterFactory.CreateColumnWriter(settings));
      step.L(new TwoFieldChecker());
      step.L(ValueWriterFactory.CreateKeyedWriter(settings));
      step.L(ValueWriterFactory.CreateRowWriter(settings));
    }

    public static string BuildReadQueryString(Item request) //Data options for retrieving from a file.
    {
      // Each entry is inserted as it stands: Orientation ROWS gives majorDimension=ROWS,
      // prettyPrint=false is always added, and &key= follows only when an APIKey entry is present.
      string query = "valueRenderOption=" + request.GetEntry("ValueRenderOption") + "&dateTimeRenderOption=" + request.GetEntry("DateTimeRenderOption")
      + "&majorDimension=" + request.GetEntry("Orientation") + "&prettyPrint=false" + BuildKeyParameter(request);
      return query;
    }

    public static string BuildWriteQueryString(Item request)
    {
      // Same shape as the read string but for writes, and it always asks for the written values
      // back.
      string query = "valueInputOption=" + request.GetEntry("ValueInputOption") + "&responseValueRenderOption=" + request.GetEntry("ValueRenderOption") + "&responseDateTimeRenderOption=" + request.GetEntry("DateTimeRenderOption")
      + "&includeValuesInResponse=True" + BuildKeyParameter(request); //To be used in Insert and Update.
      return query;
    }

    private static string BuildKeyParameter(Item request)
    {
      // Gives an empty string when fY on the APIKey entry holds, so no key parameter is appended.
      string parameter = ErrorContext.fY(request.GetEntry("APIKey")) ? "" : ("&key=" + request.GetEntry("APIKey"));
      return parameter;
    }

    public string BuildSpreadsheetUrl()
    {
      // For sheet Sheet1 and range A1:C10 this gives .../spreadsheets/{id}/values/'Sheet1'!A1:C10,
      // with the name and range each passed through UrlEncode and the quotes and "!" left as they
      // are.
      string url = "https://sheets.googleapis.com/v4/spreadsheets/" + GetSpreadsheetId() + "/values/" + (BuildRangeReference());
      return url;
    }

    public string BuildRangeReference()
    {
      string reference = "'" + ErrorContext.UrlEncode(GetSheetName()) + "'!" + ErrorContext.UrlEncode(GetRange().ToA1Notation());
      return reference;
    }

    public int GetColumnOrdinal(string columnName)
    {
      EvdeFen.Sql.ColumnInfo column = TableColumns.R(columnName);
      // other:ordinal is one-based and the fallback is the column's own ordinal plus one, so both
      // paths subtract one: "3" gives 2, and no entry with a column ordinal of 4 gives 4.
      int ordinal = ErrorContext.ToInt(column.GetExtraInfo("other:ordinal"), column.GetOrdinal() + 1) - 1;

      // -1 means neither source gave a position; the name itself is then read, as the number after
      // its first character in COLUMNS orientation or through A1Range.ToColumnNumber otherwise.
      if (ordinal == -1)
      {
        if (ErrorContext.EqualsIC(InputItem.GetEntry("orientation"), "COLUMNS"))
        {
          ordinal = ErrorContext.ToInt(StringHelper.SubstringFrom(columnName, 1), -1);
        }
        else
        {
          ordinal = A1Range.ToColumnNumber(columnName);
        }
      }

      // If the name could not be read either, the call fails with a 500 error.
      if (ordinal == -1)
      {
        throw ErrorMessages.CreateException("500", ErrorMessages.FormatMessage("Cannot find the ordinal for the specified column.", new object[0]), new object[0]);
      }

      return ordinal;
    }

    protected internal void ExpandRangeIfNeeded(Item row, string columnName)
    {
      string orientation = InputItem.GetEntry("Orientation");

      // Nothing happens unless the AutoAdjustRange entry is true, with false passed as its
      // default.
      bool check = ErrorContext.ToBool(InputItem.GetEntry("AutoAdjustRange"), false);

      if (check)
      {
        int rowId = ErrorContext.ToInt(row.GetEntry("id"), 0);
        int columnIndex = GetColumnOrdinal(columnName);

        // For ROWS the column index plus one must fit the column count and the row id the row
        // count; COLUMNS swaps the two counts; any other orientation always fits. Example: ROWS,
        // column index 4, 3 columns, row id 10, 20 rows: 5 > 3 fails, so Dispatch receives 4
        // columns and 20 rows.
        check = (!ErrorContext.EqualsIC(orientation, "ROWS") || columnIndex + 1 <= GetColumnCount() && rowId <= GetRowCount()) && (!ErrorContext.EqualsIC(orientation, "COLUMNS") || columnIndex + 1 <= GetRowCount() && rowId <= GetColumnCount());

        if (!check)
        {
          //If we got to here, we do not fit in the total dimensions of this sheet.
          int columns = Math.Max(columnIndex, GetColumnCount());
          int rows = Math.Max(rowId, GetRowCount());
          SheetDimensionsAction.Dispatch(Context, InputItem, GetSpreadsheetId(), GetSheetId(), columns + "", rows + "");
        }
      }
    }

    protected internal static void RecordErrors(Item row, GrowableList<Item> results)
    {
      //Success/Failure
      row.AddEntry("ErrorMessage", row.GetEntry("message")); //Message will be null if there is no error.
      // Success is "True" exactly when the row has no message value; the row is added to results
      // either way.
      row.AddEntry("Success", row.GetValueCount("message") == 0 ? "True" : "False");
      results.Add(row);
    }
    #endregion //Methods
  }
}

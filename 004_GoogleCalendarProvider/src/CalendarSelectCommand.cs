/*
 * Runs a SELECT against the calendar REST endpoint. Execute fills qspRequestVariables with the
 * URL, limit, paging state and column mappings, then hands them to a PagedRequestExecutor, which
 * calls HandleRecord for each decoded row. For the colors table, the nested ColorRowWriter handles
 * the first response instead and pivots it into one row per calendar or event color. Execute then
 * reissues the request with each next-page token the executor reports, until the token is empty or
 * HasNextPage turns false. The column lists that Execute builds are shared state read later by
 * HandleRecord and its helpers.
 */
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
  internal class CalendarSelectCommand : OperationBase, Document, IResultHandler {
    /// <summary>
    /// Created fresh in each Execute; HandleRecord reads its page flag, so HandleRecord relies on
    /// Execute having assigned it first.
    /// </summary>
    private PagedRequestExecutor oEventsProcedure;
    public string GetRootElement() {
      return "";
    }
    public void Execute(HttpClientHelper requestProtocol) {
      this.addSchema(requestProtocol, StatementType.SELECT);
      // Only a non-null calendarid extra-info value is copied into the request variables;
      // otherwise CalendarId is left untouched here.
      String calendarId = oRequestProtocol.GetExtraInfo("calendarid");
      if (calendarId != null) {
        qspRequestVariables.setValue("CalendarId", oRequestProtocol.GetExtraInfo("calendarid"));
      }
      // rows@next carries "count|token" from an earlier page. For example, "250|abc" makes 250 the
      // resultsSoFar used for limit accounting and sends abc as the pageToken query parameter.
      String rowsNext = requestProtocol.getValue("rows@next");
      if (!ConnectionStringUtil.isNullOrEmpty(rowsNext)) {
        String[] sResultsSoFarToken = ConnectionStringUtil.split(rowsNext, "|");
        qspRequestVariables.setValue("resultsSoFar", sResultsSoFarToken[0]);
        uriHelper.AddParam(new QueryParam("pageToken", sResultsSoFarToken[1]));
      }
      qspRequestVariables.setValue("limit", qspSelect.GetSelect().GetLimit().ToString());
      qspRequestVariables.setValue("url", "https://www.googleapis.com/calendar/v3" + uriHelper.BuildQueryString());
      qspRequestVariables.setValue("requestType", "GET");
      // A caller-supplied repeatElementXPath takes precedence. Otherwise a key filter means the
      // reply is a single object at /json, while a list is read from /json/items.
      if (ConnectionStringUtil.isNullOrEmpty(requestProtocol.getValue("repeatElementXPath"))) {
        qspRequestVariables.setValue("repeatElementXPath", uriHelper.HasKeyFilter() ? "/json" : "/json/items");
      }
      ColumnInfo[] columns = oTableInfo.getColumns();
      // Each column falls into at most one bucket, tested in this order: comma-value columns are
      // joined later in addSchema, aggregates are registered as xpath/name pairs, mirrored columns
      // go into mspColumns, and the remaining columns with an internal name go into
      // mspInternalColumns.
      for (int i=0; i<columns.Length; i++) {
        ColumnInfo cInfo = columns[i];
        String cName = cInfo.GetColumnName();
        String internalName = cInfo.GetExtraInfo("other:internalncolumname");
        if (!ConnectionStringUtil.isNullOrEmpty(cInfo.GetExtraInfo("other:commavalue"))) {
          lstCommaSeparatedColumns.Add(cName);
        } else if (!ConnectionStringUtil.isNullOrEmpty(cInfo.GetExtraInfo("other:isAggregate"))) {
          QueryHelper.AddExtraInfoColumn(cInfo, qspRequestVariables, cInfo.GetExtraInfo("other:aggregate"), "aggregatexpaths#", "aggregatenames#");
        } else if (ConnectionStringUtil.ParseBool(cInfo.GetExtraInfo("other:mirrorvalue"), false)) {
          QueryHelper.CollectExtraInfoValue(cInfo, qspRequestVariables, mspColumns, "other:mirrorvalue");
        } else if (!ConnectionStringUtil.isNullOrEmpty(internalName)) {
          QueryHelper.CollectLowerExtraInfo(cInfo, mspInternalColumns, "other:internalncolumname");
        }
      }
      // Build the select statement
      oEventsProcedure = new PagedRequestExecutor();
      // Rows for the colors table go to ColorRowWriter, which pivots them, instead of to this
      // class's HandleRecord.
      if (ConnectionStringUtil.equals(qspSelect.GetStatement().GetTableName(), "colors")) {
        oQueryResponseProtocol.executeDocument(oEventsProcedure, qspRequestVariables, new ColorRowWriter(requestProtocol));
      }
      else {
        oQueryResponseProtocol.executeDocument(oEventsProcedure, qspRequestVariables, this);
      }
      // Paging loop: each pass strips any earlier pageToken from the URL and appends the new one,
      // so "url?a=1&pageToken=A" becomes "url?a=1&pageToken=B". An empty token ends the loop.
      bool isFetchingMorePages = false;
      do {
        String sNextPageToken1 = oEventsProcedure.GetNextPageToken();
        if (!ConnectionStringUtil.isNullOrEmpty(sNextPageToken1)) {
          String baseUrl = qspRequestVariables.getValue("url");
          int iPos = baseUrl.IndexOf("pageToken");
          if (iPos != -1) {
            // Cutting at iPos-1 also drops the '?' or '&' in front of pageToken, so the separator
            // chosen on the next line is not doubled.
            baseUrl = StringHelper2.substring(baseUrl, 0, iPos-1);
          }
          baseUrl = baseUrl + (baseUrl.Contains("?") ? "&" : "?") + "pageToken=" + sNextPageToken1;
          qspRequestVariables.setValue("url", baseUrl);
          oQueryResponseProtocol.executeDocument(oEventsProcedure, qspRequestVariables, this);
        } else {
          break;
        }
        isFetchingMorePages = oEventsProcedure.HasNextPage();
      } while(isFetchingMorePages);
    }
    /// <summary>
    /// A row is dropped while the executor's HasNextPage flag is set. Otherwise the column map is
    /// built once, then the joined comma columns and alldayevent are added before the row is
    /// emitted.
    /// </summary>
    public void HandleRecord(HttpHeaderSet xmlOutToRow) {
      if (oEventsProcedure.HasNextPage()) {
        return;
      }
      if (oCalendarListDictionary == null) {
        calendarListXMLAttributeFiller();
      }
      this.addSchema(xmlOutToRow);
      this.overwriteSchema(xmlOutToRow);
      oQueryResponseProtocol.next();
    }
    /// <summary>
    /// Captures the output row's column map once and renames its keys through mspColumns. It then
    /// gives each missing column an index: a comma-separated column gets the next free index, and a
    /// column with an internal name reuses that internal name's index. alldayevent is added as an
    /// empty column so it exists before any row fills it.
    /// </summary>
    private void calendarListXMLAttributeFiller() {
      oCalendarListDictionary = oQueryResponseProtocol.getTableRow().getColumnMap();
      QueryHelper.SwapDictionaryKeys(oCalendarListDictionary, mspColumns);
      int i;
      for(i=0; i<oTableInfo.getColumns().Length; i++) {
        ColumnInfo cInfo = oTableInfo.getColumnByOrdinal(i);
        String origCName = cInfo.GetColumnName().ToLower();
        String internalCName = mspInternalColumns.getValue(origCName);
        bool blnIsCommaSep = !ConnectionStringUtil.isNullOrEmpty(cInfo.GetExtraInfo("other:commavalue"));
        // Already exists, continue. Otherwise fill
        if (!oCalendarListDictionary.ContainsKey(origCName)) {
          if (blnIsCommaSep) {
            // Using size() as the index places the column after every existing one; a map of 7
            // entries gives index 7.
            oCalendarListDictionary.put(origCName, oCalendarListDictionary.size());
          } else if (!ConnectionStringUtil.isNullOrEmpty(internalCName)) {
            oCalendarListDictionary.put(origCName, oCalendarListDictionary.get(internalCName));
          }
        }
      }
      oQueryResponseProtocol.addColumn("alldayevent", null);
    }
    /// <summary>
    /// For each comma-separated column, reads the first value at its commavalue path. It then
    /// follows the internal-name template with [index] replaced by _1, _2 and so on, slashes turned
    /// into underscores and the result lowercased, until a value is missing, joining every value
    /// with commas. For example, "attendees[index]/email" is looked up as "attendees_1_email", then
    /// "attendees_2_email".
    /// </summary>
    private void addSchema(HttpHeaderSet xmlOutToRow) {
      for(int i=0; i<lstCommaSeparatedColumns.size(); i++) {
        int index = 0;
        TextBuffer lstSchemaColumn = new TextBuffer();
        String columnName = lstCommaSeparatedColumns.get(i).ToLower();
        String columnSchema = oTableInfo.getColumn(columnName).GetExtraInfo("other:internalncolumname");
        String ncolumnname = xmlOutToRow.getValue(oTableInfo.getColumn(columnName).GetExtraInfo("other:commavalue"));
        while (ncolumnname != null)
        {
          index++;
          lstSchemaColumn.append(lstSchemaColumn.length() == 0 ? ncolumnname : "," + ncolumnname);
          ncolumnname = xmlOutToRow.getValue(columnSchema.Replace("[index]", "_" + index)
            .Replace("/", "_").ToLower());
        }
        // A column for which no value was found is not added to the row.
        if (lstSchemaColumn.length() > 0) {
          oQueryResponseProtocol.addColumn(columnName, lstSchemaColumn.ToString());
          lstSchemaColumn.setLength(0);
        }
      }
    }
    /// <summary>
    /// An event counts as all-day when either startdate or enddate holds a value. That flag is
    /// written as a column, then the row's values are copied into the output list through the
    /// column map built by calendarListXMLAttributeFiller.
    /// </summary>
    private void overwriteSchema(HttpHeaderSet xmlOutToRow) {
      bool blnAllDayEvent = !ConnectionStringUtil.isNullOrEmpty(xmlOutToRow.getValue("startdate")) ||
        !ConnectionStringUtil.isNullOrEmpty(xmlOutToRow.getValue("enddate"));
      oQueryResponseProtocol.addColumn("alldayevent", ConnectionStringUtil.toString(blnAllDayEvent));
      QueryHelper.CopyDictionaryToList(oCalendarListDictionary, xmlOutToRow.getValues(), mspColumns);
    }
    private KeyedRows<string, string> mspInternalColumns = new KeyedRows<string, string>();
    private ObjectDictionary mspColumns = new ObjectDictionary();
    private SimpleList<string> lstCommaSeparatedColumns = new SimpleList<string>();
    private ObjectDictionary oCalendarListDictionary = null;

    /// <summary>
    /// Turns one colors response into rows with the columns id, entitytype, colorbackground,
    /// colorforeground and updated, at fixed indexes 0 to 4.
    /// </summary>
    private sealed class ColorRowWriter : IResultHandler {
      private HttpClientHelper context;
      private ObjectDictionary columnIndexes;
      public ColorRowWriter(HttpClientHelper requestProtocol) {
        this.context = requestProtocol;
        this.columnIndexes = new ObjectDictionary();
        this.columnIndexes.put("id", 0);
        this.columnIndexes.put("entitytype", 1);
        this.columnIndexes.put("colorbackground", 2);
        this.columnIndexes.put("colorforeground", 3);
        this.columnIndexes.put("updated", 4);
        this.context.getTableRow().setIgnoreCase(true);
      }
      public void HandleRecord(HttpHeaderSet xmlOutToRow) {
        this.writeColorRows(xmlOutToRow);
      }
      private void writeColorRows(HttpHeaderSet xmlOutToRow) {
        HttpHeaderSet colors = this.context.newRow();
        colors.setIgnoreCase(true);
        ConnectionStringUtil.copyRecord(xmlOutToRow, colors, false);
        this.context.getTableRow().setSelector("*");
        SimpleList<string> colorKeys = new SimpleList<string>();
        string[] names = colors.getNames();
        for (int i = 0; i < names.Length; i++) {
          string name = names[i];
          // Keys come from names shaped like calendar_<id>_background, taking the text between the
          // first and last underscore as the id. So calendar_3_foreground gives "calendar|3", and
          // the background and foreground names of one color collapse into a single key.
          if (name.StartsWith("calendar_") || name.StartsWith("event_")) {
            string entityType = name.StartsWith("calendar_") ? "calendar" : "event";
            string key = entityType + "|" + StringHelper2.substring(name, name.IndexOf("_") + 1, name.LastIndexOf("_"));
            if (!colorKeys.Contains(key)) {
              colorKeys.Add(key);
            }
          }
        }
        string[] sortedKeys = new string[colorKeys.size()];
        for (int i = 0; i < colorKeys.size(); i++) {
          sortedKeys[i] = colorKeys.get(i);
        }
        // One row is emitted per distinct key, in the order returned by ConnectionStringUtil.sort.
        sortedKeys = ConnectionStringUtil.sort(sortedKeys);
        for (int i = 0; i < sortedKeys.Length; i++) {
          // The shared row's value list is resized to the five color columns, overwritten for each
          // key and pushed with next(); updated is the same response-wide value on every row.
          CallbackList values = this.context.getTableRow().getValues();
          values.setSize(this.columnIndexes.size());
          string[] parts = ConnectionStringUtil.split(sortedKeys[i], "|");
          values.set(0, parts[1]);
          values.set(1, parts[0]);
          values.set(2, colors.getValue(parts[0] + "_" + parts[1] + "_background"));
          values.set(3, colors.getValue(parts[0] + "_" + parts[1] + "_foreground"));
          values.set(4, colors.getValue("updated"));
          this.context.getTableRow().setColumnMap(this.columnIndexes);
          this.context.getTableRow().setValues(values);
          this.context.next();
        }
      }
    }
  }
}

using System;
using System.Collections;
using System.Data;
using System.Collections.Generic;

namespace FacebookConnector
{
    /// <summary>
    /// Result of a select from TABLE
    /// </summary>
    internal class ResultSetReader : CommandResult
    {
        #region Private Fields

        /// <summary>
        /// The connection that produced the result set.
        /// </summary>
        private ProviderConnection connection;
        /// <summary>
        /// The data table returned after executing a specified statement on a data source.
        /// </summary>
        private DataTable schemaTable = null;
        /// <summary>
        /// The list for data entities
        /// </summary>
        private List<ColumnInfo> records = null;
        /// <summary>
        /// The index that stores the index for each row on the current execute result
        /// </summary>
        private int currentIndex = - 1;
        /// <summary>
        /// The total number of the data rows
        /// </summary>
        private int rowCount = 0;
        /// <summary>
        /// The ordinal of the next schema column
        /// </summary>
        private int ordinal = 0;
        /// <summary>
        /// Gets or sets the CultureInfo used for conversions. This string should be in a format that can be used for CultureInfo.
        /// </summary>
        private string culture = "";
        /// <summary>
        /// The information for returned data fields on all the data entities
        /// </summary>
        private ColumnDescriptor[] columns = null;
        /// <summary>
        /// The data entity object, from the list for data entities
        /// </summary>
        private ColumnInfo currentRecord = null;
        /// <summary>
        /// The entity ordinal hashtable, 
        /// </summary>
        private Hashtable ordinals = new Hashtable();
        /// <summary>
        /// The column name list of the columns on the current result set
        /// </summary>
        private List<string> columnNames = new List<string>();

        /// <summary>
        /// The virtual or pseudo column within the resultset
        /// </summary>
        private ConnectionDictionary<int, object> pseudoColumns = new ConnectionDictionary<int, object>();
        /// <summary>
        /// Whether to support the time data in the GMT format
        /// </summary>
        private bool reportsGmtTime = false;
        /// <summary>
        /// Whether date and time values are converted to universal time
        /// </summary>
        private bool convertToUtc = false;
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes an instance of QueryResultSet.
        /// </summary>
        /// <param name="results">Your results list</param>
        /// <param name="query">The command type used to process the result set</param>
        /// <param name="conn">The connection properties for this connection</param>
        public ResultSetReader(System.Collections.Generic.List<ColumnInfo> results, CacheQuery query, ProviderConnection conn)
        {
            connection = conn;
            culture = conn.GetProperty("culture");
            Initialize(results, query);
            BuildColumnDescriptors(query.D);
            reportsGmtTime = OperationRegistry.DefaultConnection.d("ReportsGMTTime", false);
            if (conn != null)
                this.convertToUtc = conn.ConvertDateTimeToGmt();

        }
        #endregion

        #region Public Methods

        #region from QueryResultSet

        /// <summary>
        /// This method is used to get table on a specified database. SchemaDataTable would be set before the SchemaRetrieveEvent.
        /// </summary>
        /// <returns>Data table object</returns>
        public override DataTable GetSchemaTable()
        {
            return schemaTable;
        }

        /// <summary>
        /// Returns the value of the field's specified column.
        /// </summary>
        /// <param name="index">The sequential number of the column containing the value you want to retrieve.</param>
        /// <returns>The value of the column.</returns>
        public override object GetValue(int index)
        {
            ColumnDescriptor column = columns[index];
            // Trial-limited columns return a fixed text once more than RowLimit rows have been
            // read; with RowLimit 10 the eleventh row shows the placeholder instead of the real
            // value.
            if (column.IsTrialLimited && rowCount > connection.RowLimit)
            {
                return "N/A-Trial Version";
            }
            string value = null;
            // Value sources are tried in a fixed order: computed column, then parameter column,
            // then the record's positional list, then a lookup keyed by the column index as text.
            if (column.BaseColumn != null && column.BaseValueEnabled)
            {
                value = column.BaseColumn.S(currentRecord);
            }
            else if (column.FormulaColumn != null && column.FormulaEnabled)
            {
                value = column.FormulaColumn.t;
            }
            else if (currentRecord.Fg())
            {
                ArrayList list = ((RecordWrapper)currentRecord).Fv();
                // A ValueIndex of -1, or one past the end of a shorter row, leaves value null
                // instead of throwing.
                if (column.ValueIndex > -1 && column.ValueIndex < list.Count)
                {
                    value = (string)list[column.ValueIndex];
                }
            }
            else
            {
                value = currentRecord.FP(index.ToString());
            }
            bool replaceInvalidDates = connection != null && connection.ShouldReplaceInvalidDates();
            // Every value, whatever its source, is converted from text using the column's system
            // type and the connection culture.
            object result = TypeMapper.t(value, column.SystemTypeName, culture, replaceInvalidDates, reportsGmtTime);
            // Only columns whose original type is datetime or time are shifted to universal time;
            // date-only columns keep their converted value.
            if (convertToUtc && result is DateTime && (StringHelper.Dj("datetime", column.OriginalTypeName) || StringHelper.Dj("time", column.OriginalTypeName)))
            {
                result = ((DateTime)result).ToUniversalTime();
            }
            return result;
        }

        /// <summary>
        /// Whether the current record set is not empty
        /// </summary>
        /// <returns></returns>
        public override bool HasCurrentRecord()
        {
            return (currentRecord != null);
        }

        /// <summary>
        /// Whether the result set has a next data entity
        /// </summary>
        /// <returns></returns>
        public override bool Read()
        {
            if (records == null)
            {
                return false;
            }
            currentIndex++;
            // rowCount is incremented before the end-of-page check, so it also grows on the final
            // call that returns false.
            rowCount++;
            if (currentIndex < records.Count)
            {
                currentRecord = records[currentIndex];
                return true;
            }
            // Only reached once the in-memory page is exhausted; a non-null h triggers a fetch of
            // the next page, which replaces the record list rather than appending to it.
            if (h != null)
            {
                // The new page may carry a different field layout, so ordinals are re-read from
                // its first record and every column's ValueIndex is recomputed before any value is
                // returned.
                records = connection.ExecutePagedRequest(this);
                if (records.Count > 0)
                {
                    if (records[0].Fg())
                    {
                        SetOrdinals((((RecordWrapper)records[0]).FT()));
                    }
                    // currentIndex restarts at zero for each page while rowCount keeps counting
                    // across pages, so the trial limit applies to the total rows read, not to the
                    // position within a page.
                    currentIndex = 0;
                    currentRecord = records[currentIndex];
                    RefreshValueIndexes();
                    return true;
                }
            }
            currentRecord = null;
            return false;
        }

        /// <summary>
        /// Set the ordinal hashtable
        /// </summary>
        /// <param name="table">The entity hashtable to be set</param>
        private void SetOrdinals(Hashtable table)
        {
            ordinals = table;
        }

        /// <summary>
        /// Close the result set
        /// </summary>
        public override void Close()
        {
            // After Close, Read returns false immediately because the record list is null.
            records = null;
            schemaTable = null;
            currentIndex = - 1;
            currentRecord = null;
        }

        /// <summary>
        /// Whether the current result set is not empty, without changing the processing order of rows
        /// </summary>
        /// <returns>True if the current result set is not empty, false if the current row is empty</returns>
        public override bool HasRows()
        {
            // Counts only the rows of the current page, so after a page fetch this reflects the
            // latest page, and it throws once Close has set the list to null.
            return (records.Count > 0);
        }
        /// <summary>
        /// The number of the resut rows
        /// </summary>
        /// <returns>The number of the result rows</returns>
        public override int RecordCount()
        {
            // Like HasRows, this is the size of the current page, not the total rows read so far.
            return records.Count;
        }
        #endregion

        #endregion

        #region Private Constants

        /// <summary>
        /// The variable string for isschema
        /// </summary>
        private static string isSchemaVariable = "@isschema";

        #endregion

        #region Private Methods

        /// <summary>
        /// Initialize the result set
        /// </summary>
        /// <param name="results">The list for data entities</param>
        /// <param name="query">The indicators for query results</param>
        private void Initialize(List<ColumnInfo> results, CacheQuery query)
        {
            string includeSchema = connection.GetProviderSetting("ResultsIncludeSchema");
            records = new List<ColumnInfo>();
            List<ColumnInfo> schemaRows = new List<ColumnInfo>();
            // Schema rows are taken only from the leading run of records that carry the schema
            // variable; once a data row is seen, later rows that have it are kept as data.
            bool leading = true;
            foreach (ColumnInfo record in results)
            {
                if (leading && (record.FP(isSchemaVariable) != null))
                {
                    schemaRows.Add(record);
                    continue;
                }
                leading = false;
                records.Add(record);
            }
            // The ordinals table comes from the first data record and maps field names to
            // positions within each row's value list.
            if ((records.Count > 0) && (records[0].Fg()))
            {
                SetOrdinals(records[0].FT());
            }
            string tableName = null;
            int count = results.Count;
            if (count > 0)
            {
                // The table name is read from the first result row, which may be a schema row;
                // with no results it stays null.
                tableName = results[0].FP("TableName");
            }
            List<ColumnInfo> schema = connection.BuildColumnInfo(tableName, schemaRows, false);
            // With ColumnsOnly, the schema lists only the selected columns; otherwise every column
            // known for the table is listed.
            if (includeSchema.Equals("ColumnsOnly", StringComparison.OrdinalIgnoreCase) && (query.D != null))
            {
                schemaTable = BuildSelectedSchema(query, schema);
                return;
            }
            schemaTable = BuildSchema(schema);
        }
        /// <summary>
        /// To get and save the information for returned data fields on all the data entities
        /// </summary>
        /// <param name="command">Information for database and table name</param>
        private void BuildColumnDescriptors(PagingInfo command)
        {
            // Stays empty when no paging info is given, so the sys_ prefix check below is false in
            // that case.
            string tableName = "";
            ///////////////////////////////////////////////
            // Determine if it is a SYS_Table
            ///////////////////////////////////////////////
            if (command != null)
            {
                tableName = command.aff.ToLower();
            }
            string includeSchema = connection.GetProviderSetting("ResultsIncludeSchema");

            // Descriptors are built from the finished schema table, so Initialize must run first;
            // column i of the reader matches row i of the schema.
            int count = schemaTable.Rows.Count;
            columns = new ColumnDescriptor[count];

            for (int i = 0; i < count; i++)
            {
                DataRow row = schemaTable.Rows[i];
                Type dataType = row["DataType"] as Type;
                bool isKey = (bool)row["IsKey"];
                int size = (int)row["ColumnSize"];
                ColumnDescriptor column = new ColumnDescriptor();
                column.ColumnName = (string)row["ColumnName"];
                column.BaseColumnName = (string)row["BaseColumnName"];
                // Only non-key string columns are trial-limited, and only when the connection
                // reports more rows.
                column.IsTrialLimited = connection.HasMoreRows && dataType == typeof(string) && !isKey;
                column.SystemTypeName = row["SystemDataType"].ToString();
                column.DataType = dataType;
                column.OriginalTypeName = row["OriginalDataType"].ToString();
                // pseudoColumns is keyed by schema ordinal and was filled while building the
                // selected schema; an index with no entry falls to the else branch and leaves
                // FormulaColumn null.
                if (pseudoColumns.t(i) is ColumnSource)
                {
                    column.BaseColumn = (ColumnSource)pseudoColumns.t(i);
                    // Computed and parameter values are used directly only before the registry is
                    // initialized or for sys_ tables; SCOPE_IDENTITY computed columns are always
                    // taken directly.
                    column.BaseValueEnabled = !OperationRegistry.IsInitialized || tableName.StartsWith("sys_");
                    if (column.BaseColumn != null)
                    {
                        column.BaseValueEnabled |= column.BaseColumn.T().h.Equals("SCOPE_IDENTITY");
                    }
                }
                else
                {
                    column.FormulaColumn = (ColumnValue)pseudoColumns.t(i);
                    column.FormulaEnabled = !OperationRegistry.IsInitialized || tableName.StartsWith("sys_");
                }

                // Only plain columns get a ValueIndex; the lowercase name is tried before the
                // exact name.
                if ((column.FormulaColumn == null) && (column.BaseColumn == null) && (ordinals != null))
                {
                    if (ordinals.ContainsKey(column.BaseColumnName.ToLower()))
                    {
                        column.ValueIndex = (int)ordinals[column.BaseColumnName.ToLower()];
                    }
                    else
                        if (ordinals.ContainsKey(column.BaseColumnName))
                        {
                            column.ValueIndex = (int)ordinals[column.BaseColumnName];
                        }
                }

                columns[i] = column;
            }
        }
        /// <summary>
        /// Recomputes ValueIndex for every plain column after a new page changes the ordinals;
        /// indexes are reset to -1 first so names missing from the new page read as null. Here the
        /// exact name is tried before the lowercase one.
        /// </summary>
        private void RefreshValueIndexes()
        {
            ColumnDescriptor[] descriptors = columns;

            foreach (ColumnDescriptor column in descriptors)
            {
                column.ValueIndex = -1;
                if ((column.FormulaColumn == null) && (column.BaseColumn == null) && (ordinals != null))
                {
                    if (ordinals.Contains(column.BaseColumnName))
                    {
                        column.ValueIndex = (int)ordinals[column.BaseColumnName];
                    }
                    else if (ordinals.Contains(column.BaseColumnName.ToLower()))
                    {
                        column.ValueIndex = (int)ordinals[column.BaseColumnName.ToLower()];
                    }
                }
            }
        }

        /// <summary>
        /// Program control table schema maps
        /// </summary>
        /// <param name="query">The query results indicators</param>
        /// <param name="schema">The list for data entities</param>
        /// <returns>The data table will be handled</returns>
        private DataTable BuildSelectedSchema(CacheQuery query, List<ColumnInfo> schema)
        {
            DataTable table = new DataTable();

            // The schema table's columns come from parallel name and type arrays, so both must
            // stay the same length and in the same order.
            for (int i = 0; i < ColumnMapper.adx.Length; i++)
            {
                DataColumn column = new DataColumn(ColumnMapper.adx[i], ColumnMapper.ady[i]);
                table.Columns.Add(column);
            }
            table.PrimaryKey = new DataColumn[] {
                table.Columns["Id"]
            };

            if (query.D is QueryInfo)
            {
                // A lone "*" selects every schema column, but only when no explicit count is given
                // via afh; otherwise no rows are added.
                if (query.D.K.Count == 1 && query.D.K[0].K.Equals("*"))
                {
                    ColumnInfo row = null;

                    // Handle the case where we are auto-discovering schema, else, just use what was provided
                    if (query.D.afh == null || query.D.afh.i() < 1)
                    {
                        for (int i = 0; i < schema.Count; i++)
                        {
                            row = schema[i];
                            string name = row.FP("ColumnName");
                            AddSchemaRow(name, name, table, row);
                        }
                    }
                }
                else
                {
                    Cursor<global::ColumnInfo> selected = query.D.K.k();
                    try
                    {
                        while (selected.MoveNext())
                        {
                            global::ColumnInfo item = selected.Current;
                            if (item.v == KeyKind.Parameter)
                            {
                                ColumnValue value = connection.FindProcedureDefinition(item.g);
                                if (value != null)
                                {
                                    string typeName = "string";
                                    // A numeric parameter is typed int when its text parses as an
                                    // int, otherwise double; for example "42" gives int and "4.2"
                                    // gives double.
                                    if (value.g == ValueKind.Number)
                                    {
                                        int parsed = -1;
                                        if (int.TryParse(value.t, out parsed))
                                        {
                                            typeName = "int";
                                        }
                                        else
                                        {
                                            typeName = "double";
                                        }
                                    }
                                    else if (value.g == ValueKind.Boolean)
                                    {
                                        typeName = "bool";
                                    }
                                    ColumnInfo definition = ColumnMapper.y(connection.GetCatalogName(), connection.GetSchemaName(), query.D.aff, item.K, table.Rows.Count - 1, typeName, false, false);
                                    // The value is stored under the ordinal that AddSchemaRow is
                                    // about to assign, so it must be registered before that call
                                    // increments ordinal.
                                    pseudoColumns.o(ordinal, value);
                                    AddSchemaRow(item.g, item.K, table, definition);
                                }
                            }
                            else if (item.v == KeyKind.Formula)
                            {
                                ColumnSource source = connection.FindTableDefinition(item.g);
                                if (source != null)
                                {
                                    ComputedColumnInfo computed = source.T();
                                    // Computed columns default to size 2000 and scale 6 unless the
                                    // size info gives a positive size or a non-negative scale.
                                    string size = "2000";
                                    string scale = ((6).ToString());
                                    bool isKey = false;
                                    if (computed is ColumnSizeInfo)
                                    {
                                        ColumnSizeInfo sizeInfo = (ColumnSizeInfo)computed;
                                        if (sizeInfo.h > 0)
                                        {
                                            size = sizeInfo.h.ToString();
                                        }
                                        if (sizeInfo.D >= 0)
                                        {
                                            scale = sizeInfo.D.ToString();
                                        }
                                        // The computed column is a key only if the first column it
                                        // references matches an already added key column by
                                        // case-insensitive name.
                                        global::ColumnInfo keyColumn = source.a.G().i(0);
                                        foreach (DataRow existing in table.Rows)
                                        {
                                            if ((string.Compare((string)existing["ColumnName"], keyColumn.K, true) == 0))
                                            {
                                                isKey = (bool)existing["IsKey"];
                                            }
                                        }
                                    }
                                    ColumnInfo definition = ColumnMapper.S(connection.GetCatalogName(), connection.GetSchemaName(), query.D.aff, item.K, size, table.Rows.Count - 1, computed.D, isKey, false, null, "This column is automatically generated and maps to the formula " + computed.h, null, scale, false, null, false);
                                    pseudoColumns.o(ordinal, source);
                                    AddSchemaRow(item.g, item.K, table, definition);
                                }
                            }
                            else
                            {
                                foreach (ColumnInfo candidate in schema)
                                {
                                    if (string.Compare(candidate.FP("ColumnName"), item.K, true) == 0)
                                    {
                                        // An alias is added to the ordinals under the select name,
                                        // reusing the source column's position when it is found in
                                        // lowercase or exact form, or else taking the next free
                                        // position.
                                        if (!ordinals.ContainsKey(item.g))
                                        {
                                            if (ordinals.ContainsKey(item.K.ToLower()))
                                                ordinals.Add(item.g, ordinals[item.K.ToLower()]);
                                            else if (ordinals.ContainsKey(item.K))
                                                ordinals.Add(item.g, ordinals[item.K]);
                                            else
                                                ordinals.Add(item.g, ordinals.Count);
                                        }

                                        AddSchemaRow(item.g, item.K, table, candidate);
                                        // Only the first schema column matching the name is used;
                                        // a selected name with no match adds no schema row.
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    finally
                    {
                        // The cursor is disposed even when building a row throws.
                        if (selected != null)
                        {
                            ((IDisposable)selected).Dispose();
                        }
                    }
                }
            }
            return table;
        }

        /// <summary>
        /// Parse data structure
        /// </summary>
        /// <param name="schema">List of entity objects</param>
        /// <returns>Parse data structure</returns>
        private DataTable BuildSchema(List<ColumnInfo> schema)
        {
            DataTable table = new DataTable();
            for (int i = 0; i < ColumnMapper.adx.Length; i++)
            {
                DataColumn column = new DataColumn(ColumnMapper.adx[i], ColumnMapper.ady[i]);
                table.Columns.Add(column);
            }
            table.PrimaryKey = new DataColumn[] {
                table.Columns["Id"]
            };
            // Position follows the schema list, so Ordinal is zero-based and ORDINAL_POSITION
            // one-based; for the third column they are 2 and 3.
            int position = 0;
            foreach (ColumnInfo row in schema)
            {
                string name = row.FP("ColumnName");
                string baseName = row.FP("BaseColumnName");
                DataRow newRow = table.NewRow();
                foreach (DataColumn column in table.Columns)
                {
                    string columnName = column.ColumnName;
                    if (columnName.Equals("ColumnName") || columnName.Equals("Id"))
                    {
                        newRow[columnName] = name;
                    }
                    else if (columnName.Equals("Ordinal") || columnName.Equals("ColumnOrdinal"))
                    {
                        newRow[columnName] = position;
                    }
                    else if (columnName.Equals("ORDINAL_POSITION"))
                    {
                        newRow[columnName] = (position + 1);
                    }
                    else
                    {
                        newRow[columnName] = TypeMapper.d(row.FP(columnName), column.DataType, culture);
                    }
                }
                // BaseCatalogName is always cleared, overriding whatever the loop copied.
                newRow["BaseCatalogName"] = DBNull.Value;
                table.Rows.Add(newRow);
                position++;
            }
            return table;
        }

        /// <summary>
        /// Converted to the schema.
        /// </summary>
        /// <param name="name">Original column name</param>
        /// <param name="baseName">Column name</param>
        /// <param name="table">Results</param>
        /// <param name="definition">Data mapping class</param>
        private void AddSchemaRow(string name, string baseName, DataTable table, ColumnInfo definition)
        {
            // Names are recorded in uppercase with no duplicates, so "Id" and "ID" count once.
            if (!columnNames.Contains(baseName.ToUpper()))
            {
                columnNames.Add(baseName.ToUpper());
            }

            DataRow row = table.NewRow();

            foreach (DataColumn column in table.Columns)
            {
                string columnName = column.ColumnName;
                if (columnName.Equals("ColumnName") || columnName.Equals("Id"))
                {
                    row[columnName] = name;
                }
                else if (columnName.Equals("Ordinal") || columnName.Equals("ColumnOrdinal"))
                {
                    // The shared ordinal field keeps numbering across every AddSchemaRow call for
                    // this reader and is what keys pseudoColumns.
                    row[columnName] = ordinal;
                }
                else if (columnName.Equals("ORDINAL_POSITION"))
                {

                    row[columnName] = (ordinal + 1);
                }
                else if (columnName.Equals("OriginalDataType"))
                {
                    string typeName = definition.FP("SystemDataType");
                    // Falls back to DataType when SystemDataType is empty.
                    if (StringHelper.Df(typeName))
                    {
                        typeName = definition.FP("DataType");
                    }
                    row[columnName] = typeName;
                }
                else
                {
                    row[columnName] = TypeMapper.d(definition.FP(columnName), column.DataType, culture);
                }
            }
            table.Rows.Add(row);
            ordinal++;
        }
        #endregion

    }
    /// <summary>
    /// A class of information structure for returned data fields
    /// </summary>
    internal sealed class ColumnDescriptor
    {
        /// <summary>
        /// Name of the system data type
        /// </summary>
        public string SystemTypeName;
        /// <summary>
        /// Data type of the column
        /// </summary>
        public Type DataType = null;
        /// <summary>
        /// MapExpr Generated virtual or pseudo column within the resultset.
        /// </summary>
        public ColumnSource BaseColumn;
        /// <summary>
        /// MapParam Generated Param virtual or pseudo column within the resultset.
        /// </summary>
        public ColumnValue FormulaColumn;
        /// <summary>
        /// Source index
        /// </summary>
        public int SourceIndex;
        /// <summary>
        /// item number
        /// </summary>
        public int SourceOrdinal;
        /// <summary>
        /// Base column name
        /// </summary>
        public string BaseColumnName = "";
        /// <summary>
        /// Column name
        /// </summary>
        public string ColumnName = "";
        /// <summary>
        /// Column expression
        /// </summary>
        public ColumnExpression ColumnExpression = null;
        /// <summary>
        /// Whether the value is hidden by the trial row limit
        /// </summary>
        public bool IsTrialLimited = false;
        /// <summary>
        /// Whether to map column is a table of field 
        /// </summary>
        public bool BaseValueEnabled = true;
        /// <summary>
        /// Whether to map the Mapparam column is a table of field 
        /// </summary>
        public bool FormulaEnabled = true;
        public bool IsFlagged = false;
        /// <summary>
        /// Entity ordinal
        /// </summary>
        public int ValueIndex = -1;
        /// <summary>
        /// Original data type name of the column
        /// </summary>
        public string OriginalTypeName = "";
    }

    /// <summary>
    /// To process the default exception 
    /// </summary>
    internal sealed class ExceptionFactory
    {
        internal static Exception CreateException(int code)
        {
            Exception exception = new Exception(GetErrorMessage(code));
            return exception;
        }

        internal static Exception CreateExceptionWithDetail(int code, string detail)
        {
            string message = GetErrorMessage(code);
            // When the code has no message, the detail is used alone; otherwise it follows the
            // message after a colon.
            Exception exception = new Exception(
                message.Equals("") ? detail : (message + ":" + detail)
            );
            return exception;
        }

        internal static string GetErrorMessage(int code)
        {
            switch (code)
            {
                case 101:

                    return "The command could not be executed within the specified timeout.";
                case 240:

                    return "You must specify a connection object before executing the command.";
                case 201:

                    return "Cannot execute a command on a closed connection.";
                case 200:

                    return "The connection is already open.";
                case 301:

                    return "Cannot access values on result set without calling Read() at least once.";
                case 300:

                    return "Cannot read a closed data reader.";
                case 302:

                    return "Cannot read past the last record in the result set.";
                case 450:

                    return "The specified command cannot be executed when offline.";
                case 401:

                    return "Unable to resolve the function name.";
                case 402:

                    return "Cannot execute the command. SQL join is not supported.";
                case 403:

                    return "SQL Server requires OrderBy clause to be set when Limit is used.";
                case 404:

                    return "The cache database selected does not support for renaming a table.";
                case 405:

                    return "The primary key must be specified to make changes.";
                case 406:

                    return "The auto-increment field must be a primary key.";
                case 407:

                    return "The table can only have one auto-increment field.";
                case 408:

                    return "The auto-increment field must be an integer.";
                case 409:

                    return "The table can only have one primary key when there is a auto-increment field.";
                default:

                    // Unknown codes give an empty message, which CreateExceptionWithDetail relies
                    // on.
                    return "";
            }
        }

        internal static Exception PassThrough(Exception exception)
        {
            Exception result = exception;
            return result;
        }
    }
    /// <summary>
    /// A container class used to hold various processing arguments for query results.
    /// </summary>
    internal class ResultGroup
    {
        /// <summary>
        /// The Antlr abstract syntax tree object of statement syntax object.
        /// </summary>
        public CacheQuery Query;
        /// <summary>
        /// The Entities Collection object generated.
        /// </summary>
        public ColumnList<ColumnInfo> Records;
        /// <summary>
        /// A table of ADO result results.  A result consists of a collection of entities.
        /// </summary>
        public ConnectionDictionary<string, ColumnList<ColumnInfo>> RecordGroups;
        public ColumnList<ParamSpec> Resolvers;
        /// <summary>
        /// The connection object.
        /// </summary>
        public ProviderConnection ConnectionContext;
        /// <summary>
        /// The internal Cache manager.
        /// </summary>
        public CaseInsensitiveMap Filter;
        /// <summary>
        /// The index of the current result being populated.  Used when generating information_schema tables.
        /// </summary>
        public int GroupIndex;

        /// <summary>
        /// Creates instance of Query results argument container class.
        /// </summary>
        /// <param name="groupIndex">The result index for schema tables</param>
        /// <param name="query">The container to hold main abstract syntax tree.</param>
        /// <param name="groups">Holds the results of the double pass implementations</param>
        /// <param name="resolvers">The mapping of Column Ordinal to Entity Building functions</param>
        /// <param name="filter">Internal cache object reference</param>
        /// <param name="connection">Connection object reference</param>
        public ResultGroup(int groupIndex, CacheQuery query, ConnectionDictionary<string, ColumnList<ColumnInfo>> groups, ColumnList<ParamSpec> resolvers, CaseInsensitiveMap filter, ProviderConnection connection)
        {
            GroupIndex = groupIndex;
            Query = query;
            RecordGroups = groups;
            // With a single group its entry is used whatever its key; otherwise the group is
            // looked up by the lowercased table name, and Records stays null when there is none.
            if (groups.y() == 1)
            {
                KeyEnumerator keys = groups.i();
                while (keys.Fu())
                {
                    string key = (string)keys.Fm();
                    Records = groups.t(key);
                }
            }
            else if (query.q() != null)
            {
                string tableName = query.q().aff.ToLower();
                Records = groups.t(tableName);
            }
            Resolvers = resolvers;
            ConnectionContext = connection;
            Filter = filter;
        }
    }
}

/*
 * Presents a batch of already fetched rows as a forward-only reader. The constructor first expands
 * the query's select list, including star selections, into selectedColumns. It then builds a
 * DataTable that describes each output column and turns each schema row into a ColumnDescriptor
 * that tells GetValue where to find, convert and round that column's value. Advance moves a cursor
 * through the rows; past the end, while base.h is set, it asks the connection for another batch
 * and remaps source ordinals from it. Schema building shares the ordinal counter, addedColumnNames
 * and aliasMap with later steps, so the constructor's order of calls matters.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Data;

namespace FacebookConnector
{
    internal class ResultReader : CommandResult
    {
		/// <summary>
		/// May be null; when it is, computed and constant columns, GMT conversion and internal-name
		/// lookups are skipped.
		/// </summary>
		private ProviderConnection connection;
		/// <summary>
		/// The current batch of rows; Advance replaces it when it fetches a new batch, and Close
		/// sets it to null.
		/// </summary>
		private List<ColumnInfo> rows;
        private DataTable schemaTable;
        /// <summary>
        /// Index of the current row in rows: -1 before the first Advance, and reset to 0 whenever a
        /// new batch arrives.
        /// </summary>
        private int position = -1;
        /// <summary>
        /// Counts every Advance across all batches, unlike position; GetValue compares it with
        /// connection.RowLimit.
        /// </summary>
        private int rowsRead = 0;
        /// <summary>
        /// Next schema ordinal handed out by AddSchemaRow; BuildSchemaTable sets it back to 0 when
        /// it finishes.
        /// </summary>
        private int ordinal = 0;
        internal PagingInfo query;
        /// <summary>
        /// Filled by ExpandSelectedColumns; in the explicit-list branch of BuildSchemaTable, Value
        /// becomes the schema ColumnName and Name the base name that is checked.
        /// </summary>
        private List<NameValuePair> selectedColumns;
        /// <summary>
        /// Upper-cased base names of the columns added so far; the final check in BuildSchemaTable
        /// rejects requested columns that are missing from it.
        /// </summary>
        private List<string> addedColumnNames;
        /// <summary>
        /// One descriptor per schema row, in schema order; GetValue and FieldCount index it
        /// directly.
        /// </summary>
        private ColumnDescriptor[] descriptors;
        /// <summary>
        /// Maps a lower-cased unique output name to its qualified base name; MakeUniqueName fills
        /// it, and BuildDescriptors reads it.
        /// </summary>
        private Dictionary<string, string> aliasMap = new Dictionary<string, string>();
        /// <summary>
        /// Culture used for schema and value conversions; it stays empty when there is no
        /// connection.
        /// </summary>
        private string culture = "";
        private bool useColumnNames;
        private bool reportsGmtTime;
        private bool convertToGmt;

        /// <summary>
        /// Returns name, or name followed by the smallest suffix from 1 upward that is not yet a
        /// key, compared case-insensitively, and records it against baseName. Example: with "id"
        /// taken, "Id" becomes "Id1"; a third "Id" becomes "Id2".
        /// </summary>
        private string MakeUniqueName(string name, string baseName)
        {
        	string unique = name;
            int suffix = 1;
            while (aliasMap.ContainsKey(unique.ToLowerInvariant()))
            {
                unique = name + suffix;
                suffix++;
            }

            // Registering the result makes the next collision with the same name pick a higher
            // suffix.
            aliasMap[unique.ToLowerInvariant()] = baseName;
        	return unique;
        }

        /// <summary>
        /// Delegates with useColumnNames set to false, which leaves BaseValueEnabled on in each
        /// descriptor before its other conditions are applied.
        /// </summary>
        public ResultReader(List<ColumnInfo> rows, KeyValueMap<string, ItemList<ColumnInfo>> tableColumns, PagingInfo query, ProviderConnection connection) : this(rows, tableColumns, query, connection, false)
        {
        }

        /// <summary>
        /// Order matters: selected columns must be expanded before the schema is built, and the
        /// schema table and aliasMap must be complete before BuildDescriptors reads them.
        /// </summary>
        public ResultReader(List<ColumnInfo> rows, KeyValueMap<string, ItemList<ColumnInfo>> tableColumns, PagingInfo query, ProviderConnection connection, bool useColumnNames)
        {
            this.selectedColumns = new List<NameValuePair>();
            this.addedColumnNames = new List<string>();
            this.rows = rows;
            this.query = query;
            this.connection = connection;
            this.useColumnNames = useColumnNames;
            this.culture = connection != null ? connection.GetProperty("culture") : "";
            this.reportsGmtTime = OperationRegistry.DefaultConnection.d("ReportsGMTTime", false);
            if (connection != null)
            {
                this.convertToGmt = connection.ConvertDateTimeToGmt();
            }
            // Only QueryInfo queries have their select list expanded; for others selectedColumns
            // stays empty, so the explicit-list branch of BuildSchemaTable adds nothing.
            if (query is QueryInfo)
            {
                ExpandSelectedColumns((QueryInfo)query, tableColumns);
            }

            // Without supplied table columns, they are derived from the rows and stored under the
            // lower-cased query.aff key, which is the key BuildSchemaTable looks up.
            if (tableColumns == null || tableColumns.Count == 0)
            {
                ItemList<ColumnInfo> columns = ColumnMapper.y(this.connection.GetCatalogName(), this.connection.GetSchemaName(), (ItemList<ColumnInfo>)rows, query);
                tableColumns = new KeyValueMap<string, ItemList<ColumnInfo>>();
                tableColumns.o(query.aff.ToLowerInvariant(), columns);
            }

            schemaTable = BuildSchemaTable(tableColumns, query);

            descriptors = this.BuildDescriptors();
        }

        public override DataTable GetSchemaTable()
        {
            return schemaTable;
        }

        private void ExpandSelectedColumns(QueryInfo query, KeyValueMap<string, ItemList<ColumnInfo>> tableColumns)
        {
            // When ColumnMapper.j returns true for the query, nothing is expanded and
            // selectedColumns stays empty.
            if (ColumnMapper.j(query))
            {
                return;
            }

            Dictionary<string, int> expandedTables = new Dictionary<string, int>();
            for (int i = 0; i < query.K.Count; i++)
            {
                global::ColumnInfo column = query.K[i];
                string tableName = query.aff;
                string columnName = column.K;
                // Splits at the last dot, so "a.b.c" gives table "a.b" and column "c"; without a
                // dot the table defaults to query.aff.
                int dot = column.K.LastIndexOf(".");
                if (dot > -1)
                {
                    tableName = column.K.Substring(0, dot);
                    columnName = column.K.Substring(dot + 1);
                }

                if (columnName.Equals("*"))
                {
                    // The star's table reference goes through TypeMapper.B and is tracked in lower
                    // case, so a second star for the same table adds nothing.
                    string resolvedTable = TypeMapper.B(query, tableName);
                    if (!expandedTables.ContainsKey(resolvedTable.ToLower()))
                    {
                        expandedTables.Add(resolvedTable.ToLower(), 1);
                        ItemList<ColumnInfo> tableColumnList = tableColumns.t(resolvedTable.ToLower());
                        if (tableColumnList == null)
                        {
                            // A star over a table with no known columns stops construction with an
                            // exception.
                            throw new Exception("Unknown table [" + tableName + "encountered.");
                        }

                        foreach (ColumnInfo info in tableColumnList)
                        {
                            string name = ColumnMapper.u(info);
                            NameValuePair pair = new NameValuePair();
                            // Expanded entries take the form "TABLE.COLUMN" in upper case, the
                            // same form the join branch of BuildSchemaTable compares with
                            // "alias.column".
                            pair.Name = tableName.ToUpper() + "." + name.ToUpper();
                            pair.Value = name;
                            this.selectedColumns.Add(pair);
                        }
                    }
                }
                else
                {
                    NameValuePair selected = new NameValuePair();
                    selected.Name = column.K.ToUpper();
                    selected.Value = column.g;
                    selectedColumns.Add(selected);
                }
            }
        }

        private void AddSchemaRow(string columnName, string baseName, DataTable table, ColumnInfo info)
        {
            // Records baseName for the existence check at the end of BuildSchemaTable; a name
            // already present is not stored twice.
            if (!this.addedColumnNames.Contains(baseName.ToUpper()))
            {
                this.addedColumnNames.Add(baseName.ToUpper());
            }

            DataRow row = table.NewRow();
            foreach (DataColumn column in table.Columns)
            {
                string name = column.ColumnName;
                // Id and ColumnName both take the output name. Because Id is the DataTable's
                // primary key, adding a second row with the same output name raises a constraint
                // error, and MakeUniqueName exists to prevent that.
                if (name.Equals("ColumnName") || name.Equals("Id"))
                {
                    row[name] = columnName;
                }
                else if (name.Equals("Ordinal") || name.Equals("ColumnOrdinal"))
                {
                    row[name] = ordinal;
                }
                else if (name.Equals("ORDINAL_POSITION"))
                {
                    // ORDINAL_POSITION is one-based while Ordinal and ColumnOrdinal are
                    // zero-based: the third column gets 2 and 3.
                    row[name] = ordinal + 1;
                }
                else if (name.Equals("OriginalDataType"))
                {
                    // Prefers the SystemDataType property and falls back to DataType when
                    // StringHelper.Df returns true for the first.
                    string dataType = info.FP("SystemDataType");
                    if (StringHelper.Df(dataType))
                    {
                        dataType = info.FP("DataType");
                    }

                    row[name] = dataType;
                }
                else
                {
                    // Every other schema column takes the property of the same name from info,
                    // converted by TypeMapper.d to that column's type in the reader's culture.
                    row[name] = TypeMapper.d(info.FP(name), column.DataType, this.culture);
                }
            }

            table.Rows.Add(row);
            ordinal++;
        }

        /// <summary>
        /// Chooses a branch from the query type and its select list: a ColumnSet, a lone star, or
        /// the expanded select list. It then checks that every requested column produced a row, and
        /// returns the table.
        /// </summary>
        private DataTable BuildSchemaTable(KeyValueMap<string, ItemList<ColumnInfo>> tableColumns, PagingInfo query)
        {
            DataTable table = new DataTable();
            // ColumnMapper.adx and ady are read as parallel arrays of schema column names and
            // types, so they must have at least as many type entries as names.
            for (int i = 0; i < ColumnMapper.adx.Length; i++)
            {
                DataColumn column = new DataColumn(ColumnMapper.adx[i], ColumnMapper.ady[i]);
                table.Columns.Add(column);
            }

            // Making Id the key requires output names to be unique within one schema.
            table.PrimaryKey = new DataColumn[1]
            {
                table.Columns["Id"]
            };
            // For a ColumnSet, listed columns are matched case-insensitively against the table's
            // columns in list order. With none listed, every column for which TypeMapper.g of
            // IsKey is false is added.
            if (query is ColumnSet)
            {
                List<ColumnInfo> columns = (List<ColumnInfo>)tableColumns.t(query.aff.ToLower());
                if (query.K.i() > 0)
                {
                    foreach (global::ColumnInfo selected in query.K)
                    {
                        foreach (ColumnInfo info in columns)
                        {
                            string name = info.FP("ColumnName");
                            if (string.Compare(name, selected.K, CultureInfo.CurrentCulture, CompareOptions.IgnoreCase) == 0)
                            {
                                AddSchemaRow(name, name, table, info);
                                // The first match ends the inner search, so each listed name adds
                                // at most one row.
                                break;
                            }
                        }
                    }
                }
                else
                {
                    foreach (ColumnInfo info in columns)
                    {
                        bool isKey = TypeMapper.g(info.FP("IsKey"));
                        if (!isKey)
                        {
                            string name = info.FP("ColumnName");
                            AddSchemaRow(name, name, table, info);
                        }
                    }
                }
            }
            else if (query.K.Count == 1 && query.K[0].K.Equals("*"))
            {
                // With no entries in query.afh, the star adds the single table's columns under
                // their own names. Otherwise the columns of every table are added under unique
                // names.
                ColumnInfo info = null;
                if (query.afh == null || query.afh.i() < 1)
                {
                    List<ColumnInfo> columns = (List<ColumnInfo>)tableColumns.t(query.aff.ToLowerInvariant());
                    for (int i = 0; i < columns.Count; i++)
                    {
                        info = columns[i];
                        string name = info.FP("ColumnName");
                        this.AddSchemaRow(name, name, table, info);
                    }
                }
                else
                {
                    IDictionaryEnumerator tables = tableColumns.GetEnumerator();
                    while (tables.MoveNext())
                    {
                        DictionaryEntry entry = (DictionaryEntry)tables.Current;
                        string tableName = (string)entry.Key;
                        string alias = tableName;
                        ItemList<ColumnInfo> tableColumnList = (ItemList<ColumnInfo>)entry.Value;
                        // An entry in query.afc whose key matches the table name and whose value
                        // is non-empty sets the alias; if several match, the last one wins, and
                        // with none the table name is kept.
                        IDictionaryEnumerator aliases = query.afc.GetEnumerator();
                        while (aliases.MoveNext())
                        {
                            DictionaryEntry aliasEntry = (DictionaryEntry)aliases.Current;
                            if (((string)aliasEntry.Key).Equals(tableName, StringComparison.InvariantCultureIgnoreCase))
                            {
                                if (aliasEntry.Value != null)
                                {
                                    if (!((string)aliasEntry.Value).Equals(""))
                                    {
                                        alias = (string)aliasEntry.Value;
                                    }
                                }
                            }
                        }

                        for (int i = 0; i < tableColumnList.Count; i++)
                        {
                            // A new RecordWrapper is built from the table column's entry and then
                            // receives the unique name, base column name and base table.
                            info = new RecordWrapper(ResultRow.y(((RecordWrapper)tableColumnList[i]).t(), false));
                            ((RecordWrapper)info).J(true);
                            string baseColumnName = info.FP("ColumnName");
                            // Example: tables a and b both have column Id. The first becomes "Id",
                            // mapped to "a.Id"; the second becomes "Id1", mapped to "b.Id".
                            string uniqueName = this.MakeUniqueName(baseColumnName, alias + "." + baseColumnName);
                            info.Fc("ColumnName", uniqueName);
                            info.Fc("BaseColumnName", baseColumnName);
                            info.Fc("BaseTableName", tableName);
                            this.AddSchemaRow(uniqueName, baseColumnName, table, info);
                        }
                    }
                }
            }
            else
            {
                // Each selected entry is tried in turn as a computed column, a constant, a plain
                // column of the single table, or an alias-qualified column of a joined table.
                foreach (NameValuePair selected in selectedColumns)
                {
                    ColumnSource source = null;
                    if (connection != null)
                    {
                        // A table definition found under the output name makes this a computed
                        // column. Its size and scale default to 2000 and 6 unless a ColumnSizeInfo
                        // gives a positive size or a non-negative scale.
                        source = connection.FindTableDefinition(selected.Value);
                    }

                    if (source != null)
                    {
                        ComputedColumnInfo computed = source.T();
                        string columnSize = "2000";
                        string numericScale = 6.ToString();
                        bool isKey = false;
                        if (computed is ColumnSizeInfo)
                        {
                            ColumnSizeInfo sizeInfo = (ColumnSizeInfo)computed;
                            if (sizeInfo.h > 0)
                            {
                                columnSize = sizeInfo.h.ToString();
                            }

                            if (sizeInfo.D >= 0)
                            {
                                numericScale = sizeInfo.D.ToString();
                            }

                            var columns = (List<ColumnInfo>)tableColumns.t(query.aff.ToLowerInvariant());
                            // The key flag is copied from the table column whose name matches the
                            // K of the first item from source.a.G(); a later match overwrites an
                            // earlier one.
                            global::ColumnInfo firstArgument = source.a.G().i(0);
                            foreach (ColumnInfo info in columns)
                            {
                                if (string.Compare(info.FP("ColumnName"), firstArgument.K, CultureInfo.CurrentCulture, CompareOptions.IgnoreCase) == 0)
                                {
                                    isKey = BoolParser.s(info.FP("IsKey"));
                                }
                            }
                        }

                        ColumnInfo formulaInfo = ColumnMapper.S(connection.GetCatalogName(), connection.GetSchemaName(), query.aff, selected.Name, columnSize, ordinal, computed.D, isKey, false, null, "This column is automatically generated and maps to the formula " + computed.h, null, numericScale, false, null, false);
                        // Here the schema name is selected.Value, and selected.Name is recorded
                        // for the existence check.
                        this.AddSchemaRow(selected.Value, selected.Name, table, formulaInfo);
                    }
                    else
                    {
                        ColumnValue constant = null;
                        if (connection != null)
                        {
                            constant = this.connection.FindProcedureDefinition(selected.Value);
                        }

                        if (constant != null)
                        {
                            string typeName = "string";
                            // Number constants become int when constant.t parses as Int32 and
                            // double otherwise: "42" gives int, while "4.2" or "3000000000" give
                            // double. Other non-boolean constants stay string.
                            if (constant.g == ValueKind.NUMBER_CONSTANT)
                            {
                                int parsed = -1;
                                if (int.TryParse(constant.t, out parsed))
                                {
                                    typeName = "int";
                                }
                                else
                                {
                                    typeName = "double";
                                }
                            }
                            else if (constant.g == ValueKind.BOOLEAN_CONSTANT)
                            {
                                typeName = "bool";
                            }

                            ColumnInfo constantInfo = ColumnMapper.r(connection.GetCatalogName(), connection.GetSchemaName(), query.aff, selected.Value, ordinal, typeName, false, false, "This column ia automatically generated and maps to a constant.");
                            AddSchemaRow(selected.Value, selected.Name, table, constantInfo);
                        }
                        else if (query.afh == null || query.afh.i() < 1)
                        {
                            // The first table column whose name equals selected.Name, ignoring
                            // case, is used. If none matches, no row is added and the final check
                            // reports the column.
                            var columns = (List<ColumnInfo>)tableColumns.t(query.aff.ToLowerInvariant());
                            for (int i = 0; i < columns.Count; i++)
                            {
                                if (string.Compare(columns[i].FP("ColumnName"), selected.Name, CultureInfo.CurrentCulture, CompareOptions.IgnoreCase) != 0)
                                {
                                    continue;
                                }

                                ColumnInfo info = columns[i];
                                AddSchemaRow(selected.Value, selected.Name, table, info);
                                break;
                            }
                        }
                        else
                        {
                            // selected.Name must equal "alias.column", ignoring case. The break
                            // inside ends the search only within the current table.
                            IDictionaryEnumerator tables = tableColumns.GetEnumerator();
                            while (tables.MoveNext())
                            {
                                DictionaryEntry entry = (DictionaryEntry)tables.Current;
                                string tableName = (string)entry.Key;
                                string alias = tableName;
                                ItemList<ColumnInfo> tableColumnList = (ItemList<ColumnInfo>)entry.Value;
                                IDictionaryEnumerator aliases = query.afc.GetEnumerator();
                                while (aliases.MoveNext())
                                {
                                    DictionaryEntry aliasEntry = (DictionaryEntry)aliases.Current;
                                    if (((string)aliasEntry.Key).Equals(tableName, StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        if (aliasEntry.Value != null)
                                        {
                                            if (!((string)aliasEntry.Value).Equals(""))
                                            {
                                                alias = (string)aliasEntry.Value;
                                            }
                                        }
                                    }
                                }

                                for (int i = 0; i < tableColumnList.Count; i++)
                                {
                                    ColumnInfo info = new RecordWrapper(ResultRow.y(((RecordWrapper)tableColumnList[i]).t(), false));
                                    ((RecordWrapper)info).J(true);
                                    string baseColumnName = info.FP("ColumnName");
                                    if (string.Compare(alias + "." + baseColumnName, selected.Name, CultureInfo.CurrentCulture, CompareOptions.IgnoreCase) == 0)
                                    {
                                        // Unlike the star branch, the unique name starts from
                                        // selected.Value, and aliasMap records the table name
                                        // rather than the alias.
                                        string uniqueName = this.MakeUniqueName(selected.Value, tableName + "." + baseColumnName);
                                        info.Fc("ColumnName", uniqueName);
                                        info.Fc("BaseColumnName", baseColumnName);
                                        info.Fc("BaseTableName", tableName);
                                        this.AddSchemaRow(uniqueName, baseColumnName, table, info);
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
            }

			// A requested column must have added a row under its name after the first dot or under
			// its full upper-cased reference; stars are exempt. Example: "u.Name" passes if NAME
			// or U.NAME was recorded; otherwise an exception with status 400 names it.
			foreach (global::ColumnInfo requested in query.K)
			{
				string name = (requested.K.IndexOf(".") != -1) ? requested.K.Substring(requested.K.IndexOf(".") + 1) : requested.K;
				if (!this.addedColumnNames.Contains(name.ToUpper()) && !name.Equals("*") && !this.addedColumnNames.Contains(requested.K.ToUpper()))
				{
					throw ExceptionFactory.CreateExceptionWithDetail(400, "Column \"" + requested.K + "\" doesn't exist.");
				}
			}

			ordinal = 0;
			return table;
        }

        public override bool IsPositioned()
        {
            // True only while position points at a row of the current batch: false before the
            // first Advance, after Close, or past the last row.
            bool result;
            if (rows == null)
            {
                result = false;
            }
            else if (position < 0)
            {
                result = false;
            }
            else if (position >= rows.Count)
            {
                result = false;
            }
            else
            {
                result = true;
            }

            return result;
        }

        public override bool Advance()
        {
            bool result;
            if (rows == null)
            {
                result = false;
            }
            else
            {
                // rowsRead counts this step even when no row remains, which affects the RowLimit
                // comparison in GetValue.
                position++;
                rowsRead++;
                // Past the end of the batch, a set base.h triggers ExecutePagedRequest for the
                // next batch, and reading resumes at its first row.
                if (position >= rows.Count && base.h != null)
                {
                    rows = (List<ColumnInfo>)this.connection.ExecutePagedRequest(this);
                    if (rows.Count > 0)
                    {
                        // When Fg() is true for the first row of the new batch, the table from its
                        // FT() remaps each descriptor's SourceOrdinal, because the layout may
                        // differ from the earlier batch.
                        if (((RecordWrapper)rows[0]).Fg())
                        {
                            this.UpdateIndexes(((RecordWrapper)rows[0]).FT());
                        }
                    }

                    position = 0;
                }

                // An empty new batch ends reading. Without base.h, position stays one past the
                // last row.
                result = position < rows.Count;
            }

            return result;
        }

        public override void Close()
        {
            // After Close, IsPositioned and Advance return false, GetSchemaTable returns null and
            // ReadAll returns an empty list.
            rows = null;
            schemaTable = null;
            position = -1;
        }

        public override List<ColumnInfo> ReadAll()
        {
            List<ColumnInfo> result;
            // Builds one ColumnInfo per schema row, so the result describes columns rather than
            // data rows.
            if (schemaTable == null)
            {
                result = new List<ColumnInfo>();
            }
            else
            {
                List<ColumnInfo> columns = new List<ColumnInfo>();
                foreach (DataRow row in schemaTable.Rows)
                {
                    columns.Add(CreateColumnInfo(row));
                }

                result = columns;
            }

            return result;
        }

        private ColumnInfo CreateColumnInfo(DataRow row)
        {
            // A missing BaseTableName becomes empty and a missing IsKey counts as false.
            // IsReadOnly and IsExpression are read only when the schema table has those columns,
            // with IsExpression defaulting to "false".
            string text = (string)row["ColumnName"];
            string tableName = ((row["BaseTableName"] != DBNull.Value) ? ((string)row["BaseTableName"]) : "");
            bool isKey = row["IsKey"] != DBNull.Value && (bool)row["IsKey"];
            int columnOrdinal = (int)row["ColumnOrdinal"];
            string typeName = TypeMapper.l((Type)row["DataType"]);
            bool isReadOnly = row.Table.Columns.Contains("IsReadOnly") && BoolParser.s(string.Concat(row["IsReadOnly"]).ToLowerInvariant());
            string description = "";
            // The catalog and schema names are fixed literals rather than coming from the
            // connection.
            ColumnInfo info = ColumnMapper.r("CData", "Facebook", tableName, text, columnOrdinal, typeName, isKey, isReadOnly, description);
            info.Fc("IsExpression", row.Table.Columns.Contains("IsExpression") ? string.Concat(row["IsExpression"]).ToLowerInvariant() : "false");
            return info;
        }

        private ColumnDescriptor[] BuildDescriptors()
        {
            // Decides, per schema row, where GetValue gets the text, which definitions may
            // override it, its target type and scale, and whether the value is limited past the
            // row limit.
            ColumnDescriptor[] result = new ColumnDescriptor[schemaTable.Rows.Count];
            Hashtable ordinals = null;
            // Source ordinals come from the first row only when Fg() is true for it; otherwise
            // ordinals stays null and values are found by path expression.
            if (this.rows.Count > 0 && ((RecordWrapper)this.rows[0]).Fg())
            {
                ordinals = ((RecordWrapper)this.rows[0]).FT();
            }

            // Caches column schemas by base table so each table's schema is fetched from the
            // connection once.
            Dictionary<string, List<ColumnInfo>> tableSchemas = new Dictionary<string, List<ColumnInfo>>();
            for (int i = 0; i < this.schemaTable.Rows.Count; i++)
            {
                ColumnDescriptor descriptor = new ColumnDescriptor();
                DataRow dataRow = this.schemaTable.Rows[i];
                descriptor.BaseColumnName = (dataRow["basecolumnname"] as string);
                descriptor.ColumnName = (dataRow["columnname"] as string);
                descriptor.BaseValueEnabled = !this.useColumnNames;
                descriptor.OriginalTypeName = (dataRow["OriginalDataType"] as string);
                if (string.IsNullOrEmpty(descriptor.BaseColumnName))
                {
                    descriptor.BaseColumnName = string.Empty;
                }

                if (string.IsNullOrEmpty(descriptor.ColumnName))
                {
                    descriptor.ColumnName = string.Empty;
                }

                // Lower-casing matches the lower-cased keys of aliasMap and the definition lookups
                // further down.
                descriptor.ColumnName = descriptor.ColumnName.ToLowerInvariant();
                // A uniquified join column reads from its qualified base name, so "id1" reads
                // "b.Id".
                if (this.aliasMap.Count > 0 && this.aliasMap.ContainsKey(descriptor.ColumnName))
                {
                    descriptor.BaseColumnName = this.aliasMap[descriptor.ColumnName];
                }

                // Later steps can overwrite BaseColumnName with the output name: when
                // OperationRegistry is initialized and query.aff doesn't start with "sys_", or
                // when useColumnNames is set.
                if (OperationRegistry.IsInitialized && this.query != null && !this.query.aff.StartsWith("sys_"))
                {
                    descriptor.BaseColumnName = descriptor.ColumnName;
                }

                if (this.useColumnNames)
                {
                    descriptor.BaseColumnName = descriptor.ColumnName;
                }

                // With UseInternalName set, the first same-named column with a non-empty
                // InternalColumnName replaces the base name; tables starting with "sys_" are
                // skipped.
                if (this.connection != null && !string.IsNullOrEmpty(dataRow["BaseTableName"] as string) && OperationRegistry.DefaultConnection.j("UseInternalName"))
                {
                    string text = dataRow["BaseTableName"] as string;
                    if (!text.ToLower().StartsWith("sys_"))
                    {
                        List<ColumnInfo> tableSchema = null;
                        if (tableSchemas.ContainsKey(text))
                        {
                            tableSchema = tableSchemas[text];
                        }
                        else
                        {
                            tableSchema = (List<ColumnInfo>)this.connection.GetColumnSchema(text, CapabilityChecker.DT.BOTH);
                            tableSchemas.Add(text, tableSchema);
                        }

                        foreach (ColumnInfo item in tableSchema)
                        {
                            if (string.Compare(descriptor.BaseColumnName, ColumnMapper.u(item), true) == 0)
                            {
                                string text2 = item.FP("InternalColumnName");
                                if (!string.IsNullOrEmpty(text2))
                                {
                                    descriptor.BaseColumnName = text2;
                                    break;
                                }
                            }
                        }
                    }
                }

                if (this.connection != null)
                {
                    // Computed definitions are looked up by the lower-cased output name, the same
                    // key used for formula columns below.
                    descriptor.BaseColumn = this.connection.FindTableDefinition(descriptor.ColumnName);
                }

                if (descriptor.BaseValueEnabled)
                {
                    // Reading a computed value stays on only if it was enabled and either the
                    // registry isn't initialized or the table starts with "sys_". A definition
                    // whose computed h equals "SCOPE_IDENTITY" also keeps it on.
                    descriptor.BaseValueEnabled = (!OperationRegistry.IsInitialized || this.query.aff.ToLower().StartsWith("sys_"));
                    if (descriptor.BaseColumn != null)
                    {
                        descriptor.BaseValueEnabled |= (descriptor.BaseColumn.T().h.Equals("SCOPE_IDENTITY"));
                    }
                }

                // With no ordinal table, the base name is turned into an expression by
                // PathUtil.GE. If that gives null, the name goes through StringHelper.Dr and is
                // tried once more. With ordinals, ColumnExpression is left unset.
                if (ordinals == null && (descriptor.ColumnExpression = PathUtil.GE(descriptor.BaseColumnName)) == null)
                {
                    descriptor.BaseColumnName = StringHelper.Dr(descriptor.BaseColumnName);
                    descriptor.ColumnExpression = PathUtil.GE(descriptor.BaseColumnName);
                }

                // SystemDataType takes precedence over DataType; a missing or non-Type value falls
                // back to "string".
                Type type = typeof(string);
                if (dataRow.Table.Columns.Contains("SystemDataType"))
                {
                    type = (dataRow["SystemDataType"] as Type);
                }
                else if (dataRow.Table.Columns.Contains("DataType"))
                {
                    type = (dataRow["DataType"] as Type);
                }

                if (type != null)
                {
                    descriptor.SystemTypeName = TypeMapper.l(type);
                }
                else
                {
                    descriptor.SystemTypeName = "string";
                }

                if (ordinals != null)
                {
                    // The lookup key is the lower-cased final base name, and -1 marks a column
                    // absent from the row layout.
                    object obj = ordinals[descriptor.BaseColumnName.ToLowerInvariant()];
                    if (obj != null)
                    {
                        descriptor.SourceOrdinal = (int)obj;
                    }
                    else
                    {
                        descriptor.SourceOrdinal = -1;
                    }
                }
                else
                {
                    descriptor.SourceOrdinal = -1;
                }

                int num = (int)dataRow["ColumnSize"];
                bool flag = BoolParser.s(dataRow["IsKey"].ToString());
                // Only non-key string columns at least as wide as the placeholder text, 17
                // characters, are flagged, and only while the connection reports HasMoreRows.
                // Example: ColumnSize 17 qualifies, 16 does not.
                if (this.connection != null && this.connection.HasMoreRows && !flag && descriptor.SystemTypeName.ToLower().Equals("string") && num >= "N/A-Trial Version".Length)
                {
                    descriptor.IsTrialLimited = true;
                }

                if (this.connection != null)
                {
                    descriptor.FormulaColumn = this.connection.FindProcedureDefinition(descriptor.ColumnName);
                }

                // Constants can apply only when the registry isn't initialized or the table name
                // starts with "sys_".
                descriptor.FormulaEnabled = (!OperationRegistry.IsInitialized || this.query.aff.ToLower().StartsWith("sys_"));
                // NumericScale drives rounding in GetValue, and the value 255 turns rounding off.
                descriptor.SourceIndex = (int)dataRow["NumericScale"];
                // A type name of "type" sends the text through TypeMapper.B in GetValue instead of
                // the normal conversion.
                descriptor.IsFlagged = descriptor.SystemTypeName.Equals("type");
                result[i] = descriptor;
            }

            return result;
        }

        private void UpdateIndexes(Hashtable ordinals)
        {
            // Applies the same lower-cased base-name lookup as BuildDescriptors to a new batch's
            // ordinal table; ColumnExpression and all other descriptor settings are kept.
            ColumnDescriptor[] array = descriptors;
            for (int i = 0; i < array.Length; i++)
            {
                ColumnDescriptor descriptor = array[i];
                object obj = ordinals[descriptor.BaseColumnName.ToLowerInvariant()];
                if (obj != null)
                {
                    descriptor.SourceOrdinal = (int)obj;
                }
                else
                {
                    descriptor.SourceOrdinal = -1;
                }
            }
        }

        public override object GetValue(int index)
        {
            ColumnDescriptor descriptor = this.descriptors[index];
            string text = null;
            // Checked before the current row is read, so a flagged column returns the placeholder
            // for every row after RowLimit, counted across batches.
            if (descriptor.IsTrialLimited && this.rowsRead > this.connection.RowLimit)
            {
                return "N/A-Trial Version";
            }

            ColumnInfo row = this.rows[this.position];
            object obj = null;
            // An ordinal beyond the row's value list leaves text null.
            if (descriptor.SourceOrdinal > -1)
            {
                ArrayList arrayList = ((RecordWrapper)row).Fv();
                if (arrayList.Count > descriptor.SourceOrdinal)
                {
                    text = (string)arrayList[descriptor.SourceOrdinal];
                }
            }
            else if (!row.Fg())
            {
                // The path expression is used only when there is no ordinal and Fg() is false for
                // the row.
                text = ((RecordWrapper)row).t().Bm(descriptor.ColumnExpression, true);
            }

            if (descriptor.BaseColumn != null && descriptor.BaseValueEnabled)
            {
                // A computed definition replaces the raw text. If it yields null, the constant
                // below may still apply.
                obj = (text = descriptor.BaseColumn.S(row));
            }

            if (obj == null && descriptor.FormulaColumn != null && descriptor.FormulaEnabled)
            {
                // A constant is used only when no computed value was produced and FormulaEnabled
                // is true.
                obj = (text = descriptor.FormulaColumn.t);
            }

            if (descriptor.IsFlagged)
            {
                // Empty text in a type-named column returns typeof(string) without conversion or
                // rounding.
                if (string.IsNullOrEmpty(text))
                {
                    return typeof(string);
                }

                obj = TypeMapper.B(text);
            }
            else
            {
                bool replaceInvalidDates = this.connection != null && this.connection.ShouldReplaceInvalidDates();
                obj = TypeMapper.t(text, descriptor.SystemTypeName, this.culture, replaceInvalidDates, this.reportsGmtTime);
                // Only values whose original type name matches "datetime" or "time" by
                // StringHelper.Dj are shifted to UTC after conversion.
                if (this.convertToGmt && obj is System.DateTime && (StringHelper.Dj("datetime", descriptor.OriginalTypeName) || StringHelper.Dj("time", descriptor.OriginalTypeName)))
                {
                    obj = ((DateTime)obj).ToUniversalTime();
                }
            }

            // Example: scale 2 rounds 3.14159 to 3.14. The scale is clamped to 0–15 for double and
            // 0–28 for decimal, the digit limits Math.Round accepts, so a negative scale rounds to
            // a whole number.
            if (descriptor.SourceIndex != 255)
            {
                if (obj is double)
                {
                    double value2 = (double)obj;
                    obj = Math.Round(value2, Math.Min(Math.Max(0, descriptor.SourceIndex), 15));
                }
                else if (obj is decimal)
                {
                    decimal d = (decimal)obj;
                    obj = Math.Round(d, Math.Min(Math.Max(0, descriptor.SourceIndex), 28));
                }
            }

            return obj;
        }

        public override bool HasRows()
        {
            // Looks only at the current batch, so after a paged fetch it reflects the latest
            // batch.
            bool result = rows.Count > 0;
            return result;
        }

        public override int FieldCount()
        {
            // Descriptors match schema rows one to one, so this is the number of output columns.
            int result = descriptors.Length;
            return result;
        }
    }
}

/*
 * Answers metadata, transaction and DDL calls by running named .rsd scripts through
 * ExecuteRequestByName or ExecuteWithRetry, and turns the returned rows into catalog, schema,
 * table, column and procedure descriptions. Most methods first test whether a script is available,
 * using CamlHelpers.kk on the path built from Connection.UR() or the schema resolver's R on the
 * bare name. If neither passes, they hand the call to NextAccess. The catalog, schema and
 * procedure listings merge their results with NextAccess, while table, view, column and parameter
 * lookups prefer the script and fall back only when it is absent. ExecuteQuery sends CREATE, DROP
 * and ALTER to dedicated handlers and other statements to sys_data.rsd or sys_call.rsd. Schema
 * file generation runs on connect or on column lookup, guarded by a per-instance flag.
 */
using System;
using EvdeFen.Sql;

namespace SharePointProvider {
    /// <summary>
    /// DataAccessBase layer whose overrides consult .rsd scripts before, after or instead of
    /// NextAccess, depending on the call.
    /// </summary>
    internal class MetadataSqlAccess : DataAccessBase {
        /// <summary>
        /// Reentrancy guard, set while GetColumns or Connect is generating schema files. Any
        /// GetColumns or Connect reached on this instance during generation skips generating again.
        /// It is always reset in a finally block, so an exception cannot leave it stuck at true.
        /// </summary>
        private bool generatingSchemas = false;

        /// <summary>
        /// Passes the supplied IDataAccess to DataAccessBase unchanged.
        /// </summary>
        public MetadataSqlAccess(IDataAccess dataAccess) : base(dataAccess) {
        }

        /// <summary>
        /// Reads auto-commit by sending Verb GETAUTOCOMMIT to sys_transaction.rsd. Only the first
        /// row's autocommit text is used, passed to CamlHelpers.W with true as its second argument.
        /// The result is true when the script answers with no rows, and also when there is neither
        /// a script nor a NextAccess.
        /// </summary>
        public override bool GetAutoCommit() {
            string scriptName = "sys_transaction.rsd";
            // This is the availability test the transaction methods share: the script counts as
            // present when either check passes. When it is present, the script alone answers and
            // NextAccess is never consulted, even if one is set.
            bool hasScript = CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName);
            if (hasScript) {
                RequestParameters parameters = new RequestParameters();
                parameters.W("Verb", "GETAUTOCOMMIT");
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                // TABLE mode returns a row list that can be indexed. The null and zero-count
                // checks cover a script that returns nothing, which leads to the default of true.
                ItemList<IDataNode2> rows = ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
                if (rows != null && rows.e() > 0) {
                    return CamlHelpers.W(rows.cf(0).FindText("autocommit"), true);
                }
            } else if (this.NextAccess != null) {
                return this.NextAccess.GetAutoCommit();
            }
            return true;
        }

        /// <summary>
        /// Sends Verb SETAUTOCOMMIT with AutoCommit as the lowercase string true or false. Without
        /// a script the call is delegated, and with neither a script nor NextAccess it does nothing
        /// and raises no error.
        /// </summary>
        public override void SetAutoCommit(bool autocommit) {
            string scriptName = "sys_transaction.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                RequestParameters parameters = new RequestParameters();
                parameters.W("Verb", "SETAUTOCOMMIT");
                parameters.W("AutoCommit", (autocommit ? "true" : "false"));
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
            } else if (this.NextAccess != null) {
                this.NextAccess.SetAutoCommit(autocommit);
            }
        }

        /// <summary>
        /// Sends Verb BEGIN to sys_transaction.rsd and ignores the returned rows. It falls back to
        /// NextAccess only when no script is found, and does nothing when there is no NextAccess
        /// either.
        /// </summary>
        public override void BeginTransaction() {
            string scriptName = "sys_transaction.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                RequestParameters parameters = new RequestParameters();
                parameters.W("Verb", "BEGIN");
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
            } else if (this.NextAccess != null) {
                this.NextAccess.BeginTransaction();
            }
        }

        /// <summary>
        /// Sends Verb COMMIT, with the same script-or-delegate rule as BeginTransaction.
        /// </summary>
        public override void CommitTransaction() {
            string scriptName = "sys_transaction.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                RequestParameters parameters = new RequestParameters();
                parameters.W("Verb", "COMMIT");
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
            } else if (this.NextAccess != null) {
                this.NextAccess.CommitTransaction();
            }
        }

        /// <summary>
        /// Sends Verb ROLLBACK, with the same script-or-delegate rule as BeginTransaction.
        /// </summary>
        public override void RollbackTransaction() {
            string scriptName = "sys_transaction.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                RequestParameters parameters = new RequestParameters();
                parameters.W("Verb", "ROLLBACK");
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
            } else if (this.NextAccess != null) {
                this.NextAccess.RollbackTransaction();
            }
        }

        /// <summary>
        /// The isolation level is never read from the script. It comes only from NextAccess, and -1
        /// is returned when there is none.
        /// </summary>
        public override int GetIsolationLevel() {
            if (this.NextAccess != null) {
                return this.NextAccess.GetIsolationLevel();
            }

            return -1;
        }

        /// <summary>
        /// Maps the numeric level to the name sent as IsolationLevel. Traced through the branches:
        /// 256 gives READ UNCOMMITTED, 4096 READ COMMITTED, 65536 REPEATABLE READ and 1048576
        /// SERIALIZABLE. A level of -1 also gives REPEATABLE READ. Any other value throws before
        /// the script runs.
        /// </summary>
        public override void SetIsolationLevel(int level) {
            string scriptName = "sys_transaction.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                RequestParameters parameters = new RequestParameters();
                parameters.W("Verb", "SETISOLATIONLEVEL");
                int level_2 = level;
                if (level_2 != -1) {
                    if (level_2 != 256) {
                        if (level_2 != 65536) {
                            if (level_2 != 4096) {
                                if (level_2 != 1048576) {
                                    // Reached for any level outside the five handled values, for
                                    // example 512. Nothing has been sent yet, so no partial
                                    // request reaches the script.
                                    throw new ProviderException("ConnectionException", ExceptionFactory.O("Feature is not supported.", new object[] { "" }));
                                }
                                parameters.W("IsolationLevel", "SERIALIZABLE");
                            }
                            else {
                                parameters.W("IsolationLevel", "READ COMMITTED");
                            }
                        }
                        else {
                            parameters.W("IsolationLevel", "REPEATABLE READ");
                        }
                    }
                    else {
                        parameters.W("IsolationLevel", "READ UNCOMMITTED");
                    }
                }
                else {
                    // -1 is sent under the same name as 65536.
                    parameters.W("IsolationLevel", "REPEATABLE READ");
                }
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
            } else if (this.NextAccess != null) {
                // Delegation passes the caller's original level, not a mapped name.
                this.NextAccess.SetIsolationLevel(level);
            }
        }

        /// <summary>
        /// Builds the result as NextAccess's catalogs followed by one BaseCatalogName per
        /// sys_catalogs.rsd row, keeping duplicates. A missing script throws Invalid object name
        /// even when NextAccess has already returned catalogs.
        /// </summary>
        public override string[] GetCatalogs() {
            ItemList<string> catalogs = new ItemList<string>();
            if (this.NextAccess != null) {
                string[] bCatalogs = this.NextAccess.GetCatalogs();
                if (bCatalogs != null) {
                    string[] array = bCatalogs;
                    for (int i = 0; i < array.Length; i++) {
                        string s = array[i];
                        catalogs.Add(s);
                    }
                }
            }
            string scriptName = "sys_catalogs.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                // ROWS mode with no parameters. A null result adds nothing, so only NextAccess's
                // catalogs are returned.
                ItemList<IDataNode2> rows = ExecuteRequestByName(null, null, 0, scriptPath, null, 0, FetchMode.ROWS, true);
                if (rows != null) {
                    using (ItemEnumerator<IDataNode2> enumerator = rows.a()) {
                        while (enumerator.MoveNext()) {
                            IDataNode2 current = enumerator.get_Current();
                            catalogs.Add(current.FindText("BaseCatalogName"));
                        }
                    }
                }
            } else {
                // The script name itself is reported as the object, as in Invalid object name
                // 'sys_catalogs.rsd'.
                throw ExceptionFactory.S("ConnectionException", "Invalid object name '{0}'.", new object[]
                {
                    scriptName
                });
            }
            return catalogs.n(typeof(string));
        }

        /// <summary>
        /// Works like GetCatalogs: NextAccess's schemas come first, then one SchemaInfo per
        /// sys_schemas.rsd row, with all of that row's non-null entries attached as properties. A
        /// missing script throws regardless of what NextAccess returned.
        /// </summary>
        public override SchemaInfo[] GetSchemas(string catalog) {
            ItemList<EvdeFen.Sql.SchemaInfo> schemas = new ItemList<EvdeFen.Sql.SchemaInfo>();
            if (this.NextAccess != null) {
                EvdeFen.Sql.SchemaInfo[] array = this.NextAccess.GetSchemas(catalog);
                if (array != null) {
                    EvdeFen.Sql.SchemaInfo[] array2 = array;
                    for (int i = 0; i < array2.Length; i++) {
                        EvdeFen.Sql.SchemaInfo item = array2[i];
                        schemas.Add(item);
                    }
                }
            }
            string scriptName = "sys_schemas.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                RequestParameters parameters = new RequestParameters();
                // CatalogName is sent only when a catalog is given. The rows returned are not
                // filtered here by catalog afterwards, so any narrowing is left to the script.
                if (catalog != null) {
                    parameters.W("CatalogName", catalog);
                }
                ItemList<IDataNode2> rows = ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.ROWS, true);
                if (rows != null) {
                    using (ItemEnumerator<IDataNode2> enumerator = rows.a()) {
                        while (enumerator.MoveNext()) {
                            IDataNode2 current = enumerator.get_Current();
                            RequestParameters properties = ToParameters(current);
                            schemas.Add(new EvdeFen.Sql.SchemaInfo(current.FindText("BaseCatalogName"), current.FindText("BaseSchemaName"), properties));
                        }
                    }
                }
            } else {
                throw ExceptionFactory.S("ConnectionException", "Invalid object name '{0}'.", new object[]
                {
                    scriptName
                });
            }
            return schemas.n(typeof(EvdeFen.Sql.SchemaInfo));
        }

        /// <summary>
        /// Uses sys_tables.rsd whenever it is available, even when it yields no tables. NextAccess
        /// is asked only when GetTablesFromScript returns null, which happens only without a
        /// script. With neither source, an empty array is returned rather than null.
        /// </summary>
        public override TableInfo[] GetTables(string catalog, string schema) {
            TableInfo[] array = GetTablesFromScript(catalog, schema, CacheScope.TABLE);
            TableInfo[] result;
            if (array != null) {
                result = array;
            }
            else if (this.NextAccess != null) {
                result = this.NextAccess.GetTables(catalog, schema);
            }
            else {
                result = new TableInfo[0];
            }
            return result;
        }

        /// <summary>
        /// Follows the same rule as GetTables, backed by sys_views.rsd.
        /// </summary>
        public override TableInfo[] GetViews(string catalog, string schema) {
            TableInfo[] array = GetTablesFromScript(catalog, schema, CacheScope.VIEW);
            TableInfo[] result;
            if (array != null) {
                result = array;
            }
            else if (this.NextAccess != null) {
                result = this.NextAccess.GetViews(catalog, schema);
            }
            else {
                result = new TableInfo[0];
            }
            return result;
        }

        /// <summary>
        /// Reads columns from sys_tablecolumns.rsd and falls back to NextAccess only when no script
        /// exists. After the lookup, if CamlHelpers.md matches GenerateSchemaFiles against OnUse, a
        /// schema file is generated for this table. The returned columns were read before that
        /// generation ran. A null result becomes an empty array.
        /// </summary>
        public override ColumnInfo[] GetColumns(string catalog, string schema, string tableName) {
            var array = GetColumnsFromScript(catalog, schema, tableName);

            if (null == array && this.NextAccess != null) {
                array = this.NextAccess.GetColumns(catalog, schema, tableName);
            }

            // Skipped while a generation is already under way on this instance, so a GetColumns
            // reached during generation does not start another one.
            if (!this.generatingSchemas) {
                try {
                    // The flag is set before the GenerateSchemaFiles property is read, so
                    // everything reached from here sees it.
                    this.generatingSchemas = true;
                    string connectionProperty = Connection.GetConnectionProperty("GenerateSchemaFiles");
                    if (CamlHelpers.md("OnUse", connectionProperty)) {
                        this.GenerateSchemaFile(catalog, schema, tableName);
                    }
                } finally {
                    this.generatingSchemas = false;
                }
            }

            ColumnInfo[] result;
            if (array != null) {
                result = array;
            }
            else {
                result = new ColumnInfo[0];
            }
            return result;
        }

        /// <summary>
        /// Returns script procedures first, followed by every entry NextAccess returns. A
        /// sys_sps.rsd row is kept when, for catalog and for schema alike, the requested value is
        /// null, the row's value is null, or SplitHelper.D accepts the pair. For example, asking
        /// for schema dbo still keeps a row with no BaseSchemaName. A missing script is not an
        /// error here.
        /// </summary>
        public override SpInfo[] GetProcedures(string catalog, string schema) {
            ItemList<SpInfo> procedures = new ItemList<SpInfo>();
            string scriptName = "sys_sps.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                ItemList<IDataNode2> rows = null;
                RequestParameters parameters = new RequestParameters();
                if (catalog != null) {
                    parameters.W("CatalogName", catalog);
                }
                if (schema != null) {
                    parameters.W("SchemaName", schema);
                }
                rows = ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
                using (ItemEnumerator<IDataNode2> enumerator = rows.a()) {
                    while (enumerator.MoveNext()) {
                        IDataNode2 current = enumerator.get_Current();
                        string catalogName = current.FindText("BaseCatalogName");
                        string schemaName = current.FindText("BaseSchemaName");
                        string procedureName = current.FindText("ProcedureName");
                        string procedureType = current.FindText("ProcedureType");
                        // When CamlHelpers.kn accepts the ProcedureType text, PROCEDURE is used in
                        // its place.
                        if (CamlHelpers.kn(procedureType)) {
                            procedureType = "PROCEDURE";
                        }
                        string description = current.FindText("Description");
                        bool flag = catalog == null || catalogName == null || SplitHelper.D(catalog, catalogName);
                        bool flag2 = schema == null || schemaName == null || SplitHelper.D(schema, schemaName);
                        if (flag && flag2) {
                            // The row's catalog and schema names pass through GetCatalogOrDefault
                            // and GetSchemaOrDefault before the SpInfo is built. Parameters are
                            // not filled in here.
                            procedures.Add(new SpInfo(GetCatalogOrDefault(catalogName), GetSchemaOrDefault(schemaName), procedureName, procedureType, description, null));
                        }
                    }
                }
            }
            if (this.NextAccess != null) {
                SpInfo[] array = this.NextAccess.GetProcedures(catalog, schema);
                if (array != null) {
                    SpInfo[] array2 = array;
                    for (int i = 0; i < array2.Length; i++) {
                        SpInfo item = array2[i];
                        procedures.Add(item);
                    }
                }
            }
            return procedures.n(typeof(SpInfo));
        }

        /// <summary>
        /// Queries sys_sps.rsd again, this time with ProcedureName set, and builds one
        /// SpParameterInfo per returned row through ColumnBuilder.q. NextAccess is used only when
        /// no script exists, and an empty array is returned when there is neither.
        /// </summary>
        public override SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedureName) {
            SpParameterInfo[] result;
            string scriptName = "sys_sps.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                RequestParameters parameters = new RequestParameters();
                IDataNode2 descriptionRow = DataRowFactory.C();
                descriptionRow.AddEntry("description", "Stored procedure listing from sys script.");
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                parameters.W("ProcedureName", procedureName);
                if (catalog != null) {
                    parameters.W("CatalogName", catalog);
                }
                if (schema != null) {
                    parameters.W("SchemaName", schema);
                }
                ItemList<IDataNode2> rows = ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
                // The ordinal counts only rows that are kept. If the second of three rows is
                // skipped, the other two get 0 and 1.
                int num = 0;
                ItemList<EvdeFen.Sql.SpParameterInfo> parameterInfos = new ItemList<EvdeFen.Sql.SpParameterInfo>();
                using (ItemEnumerator<IDataNode2> enumerator = rows.a()) {
                    while (enumerator.MoveNext()) {
                        IDataNode2 current = enumerator.get_Current();
                        string catalogName = current.FindText("BaseCatalogName");
                        string schemaName = current.FindText("BaseSchemaName");
                        string text = current.FindText("ProcedureName");
                        // A row is skipped when CamlHelpers.kn accepts its ProcedureName text, and
                        // a skipped row uses up no ordinal.
                        if (!CamlHelpers.kn(text)) {
                            string parameterName = current.FindText("ParameterName");
                            string direction = current.FindText("Direction");
                            string dataType = current.FindText("SystemDataType");
                            string text2 = current.FindText("ColumnSize");
                            // When CamlHelpers.kn accepts the ColumnSize text, 2000 is used as the
                            // size.
                            if (CamlHelpers.kn(text2)) {
                                text2 = "2000";
                            }
                            string scale = current.FindText("NumericScale");
                            string description = current.FindText("Description");
                            parameterInfos.Add(ColumnBuilder.q(GetCatalogOrDefault(catalogName), GetSchemaOrDefault(schemaName), text, parameterName, direction, dataType, text2, scale, description, num++, null));
                        }
                    }
                }
                result = parameterInfos.n(typeof(EvdeFen.Sql.SpParameterInfo));
            }
            else if (this.NextAccess != null) {
                result = this.NextAccess.GetProcedureParameters(catalog, schema, procedureName);
            }
            else {
                result = new SpParameterInfo[0];
            }
            return result;
        }

        /// <summary>
        /// Dispatches a parsed statement. Unless FlagHelper.b accepts the prepared-statement
        /// handle, the parameters are first passed to TypeMapper.F with the configured preferred
        /// date formats, or an empty list when none are set. DDL handlers return null when
        /// sys_tables.rsd is unavailable, and RunQuery may also return null. Either way, a null
        /// result is retried on NextAccess with the same three arguments.
        /// </summary>
        public override IResultSet ExecuteQuery(SQLQuery sqlQuery, ItemList<QueryParameter> queryParameters, int preparedStatementHandle) {
            IResultSet resultSet = null;
            SqlParser query = sqlQuery.GetQuery();
            if (!FlagHelper.b(preparedStatementHandle)) {
                TypeMapper.F(query, queryParameters, AppConfig.ConfigReader.GetConfigAsStringArray(EvdeFen.Sql.DbOptions.PreferredDateFormats, new string[0]));
            }
            if (query.GetCreateTable() != null) {
                resultSet = CreateTable(sqlQuery);
            }
            else if (query.GetDrop() != null) {
                resultSet = DropTable(sqlQuery);
            }
            else if (query.GetAlterTable() != null) {
                resultSet = AlterTable(sqlQuery);
            }
            else {
                int commandType = sqlQuery.GetCommandType();
                // Paged state left by a previous query is reset before the new target is resolved
                // and run.
                this.ResetPagedResult();
                string text = GetTargetName(query, commandType);
                // When ColumnBuilder.L accepts the target name, the name is replaced by
                // ColumnBuilder.I's result before being sent as Table.
                if (ColumnBuilder.L(text)) {
                    text = ColumnBuilder.I(text);
                }
                // Command type 1 without an EXEC clause goes to sys_data.rsd. Every other command
                // type, and type 1 with EXEC, goes to sys_call.rsd.
                bool flag = commandType == 1 && query.GetExec() == null;
                string scriptPath;
                if (flag) {
                    scriptPath = CamlHelpers.R(Connection.UR(), "sys_data.rsd");
                }
                else {
                    scriptPath = CamlHelpers.R(Connection.UR(), "sys_call.rsd");
                }
                // QueryBuilder turns the parsed query, command type and parameters into request
                // parameters. Table is written after the builder has run.
                RequestParameters parameters = new QueryBuilder(Connection).l(query, commandType, queryParameters);
                parameters.W("Table", text);
                resultSet = RunQuery(sqlQuery, queryParameters, preparedStatementHandle, scriptPath, parameters);
            }
            if (resultSet == null && this.NextAccess != null) {
                resultSet = this.NextAccess.ExecuteQuery(sqlQuery, queryParameters, preparedStatementHandle);
            }
            return resultSet;
        }

        /// <summary>
        /// NextAccess is tested first, so its failure surfaces before the script is considered.
        /// Without sys_connect.rsd this throws with code 600. With it, the script runs and its rows
        /// are discarded, so success here only means the request did not throw.
        /// </summary>
        public override void TestConnection() {
            if (this.NextAccess != null) {
                this.NextAccess.TestConnection();
            }
            string scriptName = "sys_connect.rsd";
            if (!CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) && !GetSchemaResolver().R(scriptName)) {
                throw ExceptionFactory.S("600", "This provider does not support testing connections.", new object[0]);
            }
            string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
            ExecuteRequestByName(null, null, 0, scriptPath, null, 0, FetchMode.ROWS, true);
        }

        /// <summary>
        /// Connects NextAccess first. Then, only when the UseConnectionPooling option is on and the
        /// script is available, it runs sys_connect.rsd. Last, if CamlHelpers.md matches
        /// GenerateSchemaFiles against OnStart, schema files are generated for the tables
        /// Connection.GetTables lists, under the same guard as GetColumns.
        /// </summary>
        public override void Connect() {
            if (this.NextAccess != null) {
                this.NextAccess.Connect();
            }
            if (AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.UseConnectionPooling)) {
                string scriptName = "sys_connect.rsd";
                if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                    string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                    ExecuteRequestByName(null, null, 0, scriptPath, null, 0, FetchMode.ROWS, true);
                }
            }
            if (!this.generatingSchemas) {
                try {
                    // The flag is set before the property is read, so column lookups made during
                    // generation do not generate again.
                    this.generatingSchemas = true;
                    string connectionProperty = Connection.GetConnectionProperty("GenerateSchemaFiles");
                    if (CamlHelpers.md("OnStart", connectionProperty)) {
                        this.GenerateSchemaFiles(null, null);
                    }
                } finally {
                    this.generatingSchemas = false;
                }
            }
        }

        /// <summary>
        /// Disconnects NextAccess first, then runs sys_disconnect.rsd in DELETE mode with empty
        /// parameters when it is available.
        /// </summary>
        public override void Disconnect() {
            if (this.NextAccess != null) {
                this.NextAccess.Disconnect();
            }
            try {
                string scriptName = "sys_disconnect.rsd";
                if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                    string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                    RequestParameters parameters = new RequestParameters();
                    ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.DELETE, true);
                }
            } catch (Exception ex) {
                // An exception from the script step is described by ExceptionDescriber.W and
                // passed to Connection.V instead of propagating, so a script failure does not make
                // Disconnect throw.
                Connection.V(ExceptionDescriber.W(ex), 0);
            }
        }
        /// <summary>
        /// Turns column rows into ColumnInfo objects in row order. The ordinal advances only for
        /// columns that are kept. With includeHidden false and the middle of three rows hidden, the
        /// two kept columns get ordinals 0 and 1.
        /// </summary>
        internal ColumnInfo[] BuildColumnInfos(string tableName, ItemList<IDataNode2> rows, bool includeHidden) {
            ItemList<EvdeFen.Sql.ColumnInfo> columns = new ItemList<EvdeFen.Sql.ColumnInfo>();
            int num = 0;
            // When the SupportsMultipleSchemas option is on, each row's own TableName,
            // BaseCatalogName and BaseSchemaName are preferred over the connection's values
            // wherever the row supplies them.
            bool connectionPropertyBool = AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas);
            bool connectionPropertyBool2 = Connection.n("Normalizeschema", false);
            for (int i = 0; i < rows.e(); i++) {
                IDataNode2 row = rows.cf(i);
                string dataType = row.FindText("SystemDataType");
                // The type is resolved first, so ResolveMaxPrecision and FormatTypeSize both see
                // the resolved type name rather than the raw SystemDataType.
                dataType = ResolveColumnType(dataType);
                // Scale is taken from DECIMAL_DIGITS, then NumericScale, then scale, stopping at
                // the first that is not null.
                string scale = row.FindText("DECIMAL_DIGITS");
                if (scale == null) {
                    scale = row.FindText("NumericScale");
                }
                if (scale == null) {
                    scale = row.FindText("scale");
                }
                string text2 = row.FindText("ColumnSize");
                text2 = ResolveMaxPrecision(text2, dataType);
                // FormatTypeSize's result replaces the scale read from the row, and that result is
                // what the ColumnInfo receives.
                scale = DataAccessBase.FormatTypeSize(text2, scale, dataType);
                string text3 = row.FindText("IsNullable");
                if (text3 == null) {
                    text3 = row.FindText("IS_NULLABLE");
                }
                string text4 = tableName;
                if (connectionPropertyBool) {
                    string rowTableName = row.FindText("TableName");
                    if (CamlHelpers.kn(rowTableName)) {
                        rowTableName = tableName;
                    }
                    text4 = rowTableName;
                }
                string ownedByDb = row.FindText("IS_OWNED_BY_DB");
                // IsHidden is passed to CamlHelpers.W with false as its second argument. With
                // Normalizeschema on, a row also counts as hidden when CamlHelpers.kn rejects its
                // Normalized text and CamlHelpers.W of that text with true returns false.
                bool flag = CamlHelpers.W(row.FindText("IsHidden"), false);
                if (!flag && connectionPropertyBool2) {
                    string text5 = row.FindText("Normalized");
                    if (!CamlHelpers.kn(text5) && !CamlHelpers.W(text5, true)) {
                        flag = true;
                    }
                }
                // Hidden rows are dropped only when the caller excludes them. GetColumnsFromScript
                // passes true, so its results keep hidden columns, each flagged as hidden.
                if (!includeHidden && flag) {
                    continue;
                }
                string text6 = row.FindText("ColumnName");
                if (Connection.UL()) {
                    if (text6 != null) {
                        text6 = text6.ToUpper();
                    }
                    if (text4 != null) {
                        text4 = text4.ToUpper();
                    }
                }
                // The connection's catalog and schema names are the defaults, and a row's own
                // names replace them only under SupportsMultipleSchemas.
                string catalogName = Connection.GetCatalogName();
                string schemaName = Connection.GetSchemaName();
                if (connectionPropertyBool) {
                    if (row.FindText("BaseCatalogName") != null) {
                        catalogName = row.FindText("BaseCatalogName");
                    }
                    if (row.FindText("BaseSchemaName") != null) {
                        schemaName = row.FindText("BaseSchemaName");
                    }
                }
                // Assigning to the parameter carries this row's TableName into later rows. A
                // following row without TableName then uses this value instead of the caller's.
                if (row.FindText("TableName") != null) {
                    tableName = row.FindText("TableName");
                }
                if (row.FindText("ColumnName") != null) {
                    text6 = row.FindText("ColumnName");
                }
                bool flag2 = CamlHelpers.W(row.FindText("IsKey"), false);
                bool flag3 = CamlHelpers.W(row.FindText("IsReadOnly"), false);
                bool flag4 = CamlHelpers.W(row.FindText("IsDBGenerated"), false);
                bool flag5 = CamlHelpers.W(row.FindText("IsAutoIncrement"), false);
                string description = row.FindText("Description");
                string properties = row.FindText("PROPERTIES");
                string references = row.FindText("REFERENCES");
                // Every entry of the row whose first value is not null is also copied into the
                // column's properties.
                RequestParameters rowProperties = ToParameters(row);
                ColumnInfo item = ColumnBuilder.W(catalogName, schemaName, tableName, text6, text2, num++, dataType, flag2, flag3, text3, description, properties, scale, flag4, ownedByDb, flag, flag5, references, rowProperties);
                columns.Add(item);
            }
            return columns.n(typeof(EvdeFen.Sql.ColumnInfo));
        }

        /// <summary>
        /// Queries sys_tablecolumns.rsd for one table. TableName is always sent, while CatalogName
        /// and SchemaName are sent only when given. Hidden columns are included in the result.
        /// Returning null only when the script is unavailable is what lets GetColumns fall back to
        /// NextAccess.
        /// </summary>
        private ColumnInfo[] GetColumnsFromScript(string catalog, string schema, string tableName) {
            ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
            string scriptName = "sys_tablecolumns.rsd";
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                RequestParameters parameters = new RequestParameters();
                parameters.W("TableName", tableName);
                if (catalog != null) {
                    parameters.W("CatalogName", catalog);
                }
                if (schema != null) {
                    parameters.W("SchemaName", schema);
                }
                // When Connection.n returns true for offline, no request is made, and the empty
                // list yields an empty array rather than null, so there is no fallback.
                if (rows.e() == 0 && !Connection.n("offline", false)) {
                    rows = ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
                }
                return this.BuildColumnInfos(tableName, rows, true);
            }
            return null;
        }

        /// <summary>
        /// Lists tables or views from sys_tables.rsd or sys_views.rsd. A row is kept under the same
        /// rule as GetProcedures: for catalog and schema alike, the requested value is null, the
        /// row's value is null, or SplitHelper.D accepts the pair. It returns null only when the
        /// script is unavailable, and an empty array when the script returns no matching rows.
        /// </summary>
        private TableInfo[] GetTablesFromScript(string catalog, string schema, CacheScope type) {
            string scriptName;
            if (type == CacheScope.VIEW) {
                scriptName = "sys_views.rsd";
            }
            else {
                scriptName = "sys_tables.rsd";
            }
            if (CamlHelpers.kk(CamlHelpers.R(Connection.UR(), scriptName)) || GetSchemaResolver().R(scriptName)) {
                string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
                RequestParameters parameters = new RequestParameters();
                if (catalog != null) {
                    parameters.W("CatalogName", catalog);
                }
                if (schema != null) {
                    parameters.W("SchemaName", schema);
                }
                ItemList<IDataNode2> rows = null;
                ItemList<TableInfo> tables = new ItemList<TableInfo>();
                if (rows == null || rows.e() < 1) {
                    rows = ExecuteRequestByName(null, null, 0, scriptPath, parameters, 0, FetchMode.TABLE, true);
                }
                using (ItemEnumerator<IDataNode2> enumerator = rows.a()) {
                    while (enumerator.MoveNext()) {
                        IDataNode2 current = enumerator.get_Current();
                        string catalogName = current.FindText("BaseCatalogName");
                        string schemaName = current.FindText("BaseSchemaName");
                        string tableName = current.FindText("TableName");
                        string description = current.FindText("Description");
                        bool isHidden = CamlHelpers.W(current.FindText("IsHidden"), false);
                        bool flag = catalog == null || catalogName == null || SplitHelper.D(catalog, catalogName);
                        bool flag2 = schema == null || schemaName == null || SplitHelper.D(schema, schemaName);
                        if (flag && flag2) {
                            // Each kept row's non-null entries become the TableInfo properties.
                            // The type is always TABLE, also for rows from sys_views.rsd, and
                            // TABLE is the type GenerateSchemaFiles selects.
                            RequestParameters properties = ToParameters(current);
                            tables.Add(new TableInfo(GetCatalogOrDefault(catalogName), GetSchemaOrDefault(schemaName), tableName, "TABLE", null, description, isHidden, properties));
                        }
                    }
                }
                return tables.n(typeof(TableInfo));
            }
            return null;
        }

        /// <summary>
        /// Handles CREATE TABLE. It returns null, letting ExecuteQuery fall back to NextAccess,
        /// unless FileHandle.G passes for the sys_tables.rsd path or the resolver's R passes for
        /// its name. The table name, the original SQL text and the column definitions go to
        /// sys_tables.rsd through ExecuteWithRetry in UPDATE mode.
        /// </summary>
        private QueryResult CreateTable(SQLQuery sqlQuery) {
            SqlParser query = sqlQuery.GetQuery();
            string scriptName = "sys_tables.rsd";
            string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
            if (!new FileHandle(scriptPath).G() && !GetSchemaResolver().R(scriptName)) {
                return null;
            }
            SqlCreateTableStatement sqlCreate = query.GetCreateTable();
            RequestParameters parameters = new RequestParameters();
            parameters.W("table", sqlCreate.GetTableName());
            parameters.W("query", query.GetOriginal());
            AddColumnDefinitions(parameters, sqlCreate.GetColumnDefinitions(), false);
            // With SupportDDL off, the descriptor's info:methods must contain post in lowercase
            // comparison, so GET,POST passes while a missing value throws. If
            // Connection.X(...).k() is then above zero, the call ends: with IF NOT EXISTS it
            // returns an EmptyResultSet2 without running the script, and otherwise it throws that
            // the table already exists.
            if (!AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportDDL)) {
                // Only the first row returned by ExecuteDescriptorFile is read for the descriptor
                // info.
                IDataNode2 info = ExecuteDescriptorFile(scriptName, true).cf(0);
                string text = info.FindText("info:methods");
                if (text == null || !text.ToLower().Contains("post")) {
                    throw ExceptionFactory.S("ExecuteException", "The query cannot be executed: [CREATE TABLE] is not supported.", new object[0]);
                }
                ListMetadata metadata = Connection.X(null, null, sqlCreate.GetTableName());
                if (metadata.k() > 0) {
                    if (sqlCreate.GetCreateIfNotExists()) {
                        return new EmptyResultSet2();
                    }
                    throw ExceptionFactory.S("ExecuteException", "The table [{0}] already exists.", new object[]
                    {
                        sqlCreate.GetTableName()
                    });
                }
            }
            ExecuteWithRetry(new SQLQuery(query, 1), null, 0, scriptName, parameters, 1, FetchMode.UPDATE);
            return new EmptyResultSet(0);
        }

        /// <summary>
        /// Handles DROP TABLE along the same path as CreateTable, returning null when neither
        /// availability check passes. With SupportDDL off, info:methods must contain delete. If
        /// Connection.X(...).k() is zero or less, IF EXISTS yields an EmptyResultSet2 and its
        /// absence throws that the table does not exist.
        /// </summary>
        private QueryResult DropTable(SQLQuery sqlQuery) {
            SqlParser query = sqlQuery.GetQuery();
            string scriptName = "sys_tables.rsd";
            string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
            if (!new FileHandle(scriptPath).G() && !GetSchemaResolver().R(scriptName)) {
                return null;
            }
            SqlDropStatement drop = query.GetDrop();
            RequestParameters parameters = new RequestParameters();
            parameters.W("table", drop.GetTableName());
            parameters.W("query", query.GetOriginal());
            if (!AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportDDL)) {
                IDataNode2 info = ExecuteDescriptorFile(scriptName, true).cf(0);
                string text = info.FindText("info:methods");
                if (text == null || !text.ToLower().Contains("delete")) {
                    throw ExceptionFactory.S("ExecuteException", "The query cannot be executed: [DROP TABLE] is not supported.", new object[0]);
                }
                SqlTable table = drop.GetTable();
                if (Connection.X(table.GetCatalog(), table.GetSchema(), table.GetName()).k() <= 0) {
                    if (drop.GetDropIfExist()) {
                        return new EmptyResultSet2();
                    }
                    throw ExceptionFactory.S("ExecuteException", "The table [{0}] does not exist.", new object[]
                    {
                        drop.GetTableName()
                    });
                }
            }
            ExecuteWithRetry(new SQLQuery(query, 1), null, 0, scriptName, parameters, 3, FetchMode.UPDATE);
            return new EmptyResultSet(0);
        }

        /// <summary>
        /// Handles ALTER TABLE like CreateTable, sending alteroption as ADD COLUMN, ALTER COLUMN or
        /// DROP COLUMN. Any other alter option leaves alteroption unset. With SupportDDL off,
        /// info:methods must contain merge, and the table check follows DropTable, honouring IF
        /// EXISTS.
        /// </summary>
        private QueryResult AlterTable(SQLQuery sqlQuery) {
            SqlParser query = sqlQuery.GetQuery();
            string scriptName = "sys_tables.rsd";
            string scriptPath = CamlHelpers.R(Connection.UR(), scriptName);
            if (!new FileHandle(scriptPath).G() && !GetSchemaResolver().R(scriptName)) {
                return null;
            }
            SqlAlterTableStatement alterTable = query.GetAlterTable();
            RequestParameters parameters = new RequestParameters();
            parameters.W("table", alterTable.GetTableName());
            parameters.W("query", query.GetOriginal());
            switch (alterTable.GetAlterOption()) {
                case global::EvdeFen.Sql.SqlAlterOptions.ADD_COLUMN: {
                    parameters.W("alteroption", "ADD COLUMN");
                    break;
                }
                case global::EvdeFen.Sql.SqlAlterOptions.ALTER_COLUMN: {
                    parameters.W("alteroption", "ALTER COLUMN");
                    break;
                }
                case global::EvdeFen.Sql.SqlAlterOptions.DROP_COLUMN: {
                    parameters.W("alteroption", "DROP COLUMN");
                    break;
                }
            }
            // For DROP COLUMN the definitions are packed without a MIRORELType lookup, since only
            // the column names matter for a drop.
            AddColumnDefinitions(parameters, alterTable.GetColumnDefinitions(), alterTable.GetAlterOption() == global::EvdeFen.Sql.SqlAlterOptions.DROP_COLUMN);
            if (!AppConfig.ConfigReader.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportDDL)) {
                IDataNode2 info = ExecuteDescriptorFile(scriptName, true).cf(0);
                string text = info.FindText("info:methods");
                if (text == null || !text.ToLower().Contains("merge")) {
                    throw ExceptionFactory.S("ExecuteException", "The query cannot be executed: [ALTER TABLE] is not supported.", new object[0]);
                }
                SqlTable table = alterTable.GetTable();
                if (Connection.X(table.GetCatalog(), table.GetSchema(), table.GetName()).k() <= 0) {
                    if (alterTable.HasIfExists()) {
                        return new EmptyResultSet2();
                    }
                    throw ExceptionFactory.S("ExecuteException", "The table [{0}] does not exist.", new object[]
                    {
                        alterTable.GetTableName()
                    });
                }
            }
            ExecuteWithRetry(new SQLQuery(query, 1), null, 0, scriptName, parameters, 2, FetchMode.UPDATE);
            return new EmptyResultSet(0);
        }

        /// <summary>
        /// Packs column definitions into parallel lists with one entry per column in definition
        /// order, so index i of every list describes the same column. For example, id INT PRIMARY
        /// KEY and name VARCHAR(50) give columnname [id, name] and iskey [true, false] as strings.
        /// A null collection adds no parameters at all.
        /// </summary>
        private static void AddColumnDefinitions(RequestParameters parameters, SqlCollection<SqlColumnDefinition> columns, bool dropColumns) {
            if (columns != null) {
                ItemList<string> columnNames = new ItemList<string>();
                ItemList<string> dataTypes = new ItemList<string>();
                ItemList<string> mirorelDataTypes = new ItemList<string>();
                ItemList<string> isKeys = new ItemList<string>();
                ItemList<string> columnSizes = new ItemList<string>();
                ItemList<string> scales = new ItemList<string>();
                ItemList<string> isNullables = new ItemList<string>();
                ItemList<string> columnDefaults = new ItemList<string>();
                ItemList<string> autoIncrements = new ItemList<string>();
                using (SqlCollectionEnum<SqlColumnDefinition> enumerator = columns.GetEnumerator()) {
                    while (enumerator.MoveNext()) {
                        SqlColumnDefinition current = enumerator.Current;
                        columnNames.Add(current.ColumnName);
                        dataTypes.Add(current.DataType);
                        string value = null;
                        // For dropped columns no MIRORELType is computed, and a null is still
                        // added to rsbdatatype so the lists stay aligned. A conversion failure is
                        // rethrown as a ProviderException carrying the described cause.
                        if (!dropColumns) {
                            try {
                                value = current.GetDataTypeAsMIRORELType();
                            } catch (Exception inner) {
                                throw new ProviderException("", ExceptionDescriber.W(inner));
                            }
                        }
                        mirorelDataTypes.Add(value);
                        isKeys.Add(current.IsKey ? "true" : "false");
                        columnSizes.Add(current.ColumnSize);
                        scales.Add(current.Scale);
                        isNullables.Add((current.IsNullable ? "true" : "false"));
                        columnDefaults.Add(current.DefaultValue);
                        autoIncrements.Add(current.AutoIncrement);
                    }
                }
                parameters.W("columnname", columnNames);
                parameters.W("datatype", dataTypes);
                parameters.W("rsbdatatype", mirorelDataTypes);
                parameters.W("iskey", isKeys);
                parameters.W("columnsize", columnSizes);
                parameters.W("scale", scales);
                parameters.W("isnullable", isNullables);
                parameters.W("columndefault", columnDefaults);
                parameters.W("autoincrement", autoIncrements);
            }
        }

        /// <summary>
        /// Copies into a new parameter set each row key whose ReadLine at index 0 is not null,
        /// using that first value. Keys whose first value is null are left out.
        /// </summary>
        private static RequestParameters ToParameters(IDataNode2 row) {
            RequestParameters properties = new RequestParameters();
            string[] array = row.ListKeys();
            for (int i = 0; i < array.Length; i++) {
                string text = array[i];
                if (row.ReadLine(text, 0) != null) {
                    properties.W(text, row.ReadLine(text, 0));
                }
            }
            return properties;
        }

        /// <summary>
        /// Writes a schema file named after the table, by running CreateSchema.mirorel with
        /// TableName and FileName. For example, Orders gives Orders.rsd on the path built from
        /// Connection.UR(). It returns early when ColumnBuilder.l reports TableState.UPTODATE. An
        /// exception from that check is swallowed and generation goes ahead.
        /// </summary>
        private void GenerateSchemaFile(string catalog, string schema, string tableName) {
            string text2 = "CreateSchema";
            string text3 = tableName + ".rsd";
            try {
                TableState state = ColumnBuilder.l(Connection.UR(), GetSchemaResolver(), tableName);
                if (state == TableState.UPTODATE) {
                    return;
                }
            } catch (Exception) {
            }
            RequestParameters parameters = new RequestParameters();
            string tableNameKey = "TableName";
            string fileNameKey = "FileName";
            parameters.W(tableNameKey, tableName);
            parameters.W(fileNameKey, CamlHelpers.R(Connection.UR(), text3));
            // GenerateSchemaFilesFlag.a() is paired with e() in the finally block, so e() runs
            // whether or not the script fails. A failure is described by CamlHelpers.Yk and passed
            // to Connection.V instead of propagating.
            try {
                DataAccessBase.GenerateSchemaFilesFlag.a();
                ExecuteWithRetry(null, null, 0, text2 + ".mirorel", parameters, 1, FetchMode.UPDATE);
            } catch (Exception ex2) {
                Connection.V(CamlHelpers.Yk(ex2), 0);
            } finally {
                DataAccessBase.GenerateSchemaFilesFlag.e();
            }
        }

        /// <summary>
        /// Generates a schema file for each listed entry whose type CamlHelpers.md matches against
        /// TABLE. If Connection.GetTables throws, the error is passed to Connection.V, the array
        /// stays null and nothing is generated.
        /// </summary>
        private void GenerateSchemaFiles(string catalog, string schema) {
            TableInfo[] array = null;
            try {
                array = Connection.GetTables(catalog, schema);
            } catch (Exception ex) {
                Connection.V(CamlHelpers.Yk(ex), 0);
            }
            if (array != null) {
                for (int i = 0; i < array.Length; i++) {
                    TableInfo tableInfo = array[i];
                    if (CamlHelpers.md("TABLE", tableInfo.GetTableType())) {
                        this.GenerateSchemaFile(catalog, schema, tableInfo.GetTableName());
                    }
                }
            }
        }
    }
}

/*
 * Runs a parsed SQL statement against a connection whose operations are defined by schema files.
 * It turns CREATE/DROP TABLE, data-changing statements, procedure calls and queries into a
 * parameter collection, then calls ExecuteQuery or ExecuteCompiledQuery on the connection. Callers
 * set the connection, then the command type, then the statement, because SetCommandType clears the
 * statement; after that they call Execute. Execute checks the connection, fills tableName and
 * routes to the DDL handlers, a procedure-reader path or ExecuteStatement. For the non-DDL paths,
 * RunStatement builds parameters through ApplyStatementValues, ApplyCondition, ApplyValue and
 * PutValue, and mappedIndex plus the connection's last-results and paging state carry over between
 * calls.
 */
namespace FacebookConnector {
    using System;
    internal class CommandExecutor {
        /// <summary>
        /// Statement being executed. It is read by nearly every method, so it must be set before
        /// Execute, and set again after any SetCommandType call.
        /// </summary>
        private QueryInfo statement;
        private ProviderConnection connection = null;
        /// <summary>
        /// Counter for generated "mappedname" keys in PutValue. RunStatement resets it to 1, so
        /// numbering restarts for each executed statement.
        /// </summary>
        private int mappedIndex = 0;
        /// <summary>
        /// In this class the timeout is only stored and returned; it is never read when executing.
        /// </summary>
        private int commandTimeout = 60;
        /// <summary>
        /// Command type that the methods compare against 1 and 4. Type 4 makes RunStatement use the
        /// command text as the operation name and prefer sys_call.rsd. Type 1 lets ResolveTableName
        /// take the statement's table name.
        /// </summary>
        private int commandType = 1;
        /// <summary>
        /// Table name resolved at the start of each Execute call. ExecuteStatement uses it as the
        /// key for cached last results and per-table schemas.
        /// </summary>
        private string tableName = null;
        public CommandExecutor() {
        }
        public void SetStatement(QueryInfo stmt) {
            statement = stmt;
        }
        public int GetCommandType() {
            return commandType;
        }
        /// <summary>
        /// Changing the command type drops the current statement, so SetStatement must be called
        /// afterwards or Execute will fail on a null statement.
        /// </summary>
        public void SetCommandType(int i) {
            commandType = i;
            statement = null;
        }
        public int GetCommandTimeout() {
            return commandTimeout;
        }
        public void SetCommandTimeout(int i) {
            commandTimeout = i;
        }
        public void SetConnection(ProviderConnection conn) {
            connection = conn;
        }
        /// <summary>
        /// Main entry point. recordsAffected is an out-parameter array whose element 0 is reset to
        /// 0 here and overwritten by the chosen path (-1 for the procedure-reader path). Bit 8 of
        /// cmdType marks a stored-procedure call, which makes RunStatement keep only the first
        /// returned row.
        /// </summary>
        public CommandResult Execute(int cmdType, ItemList<CommandParameter> parms, int[] recordsAffected) {
            this.EnsureOpen();
            // Stamps the start time on the connection before any checks that can throw, so the
            // stamp is set even for rejected statements.
            connection.lastExecutionStart = TimeProvider.W();
            // On a connection with the "readonly" setting, and without query passthrough, the
            // statement is rejected when all four of statement.q(), Z(), ml() and mm() are null.
            if (connection.GetBoolSetting("readonly", false) && !connection.IsQueryPassthrough() && statement.q() == null && statement.Z() == null && statement.ml() == null && statement.mm() == null)
                throw ErrorFactory.s("ExecuteException", "The read-only datasource supports only SELECT queries.");
            // Resolved before the branch checks because RunStatement and ExecuteStatement both
            // read tableName.
            tableName = this.ResolveTableName();
            recordsAffected[0] = 0;
            bool isStoredProcedure = false;
            if ((((cmdType) & (8)) != 0))
                isStoredProcedure = true;
            if ((statement.I() != null)) {
                this.ExecuteCreateTable();
                return new NonQueryResult();
            }
            if ((statement.r() != null)) {
                this.ExecuteDropTable();
                return new NonQueryResult();
            }
            // With SPResultsIncludeSchema off, statements for which statement.b() holds return a
            // reader. The reader pairs the rows from RunStatement with output-column metadata
            // built from the procedure's parameter definitions.
            if ((statement.b() && !OperationRegistry.DefaultConnection.GetBoolOrDefault("SPResultsIncludeSchema", false))) {
                ItemList<DataRow2> header = RunStatement(isStoredProcedure, cmdType, parms);
                recordsAffected[0] = (- 1);
                string cmdText = GetCommandText();
                return new ReaderResult(cmdText, this.GetOutputColumns(cmdText), header, connection);
            }
            return this.ExecuteStatement(isStoredProcedure, cmdType, parms, recordsAffected);
        }
        /// <summary>
        /// Creates a table by running the sys_tables.rsd operation with op code 1 and parameters
        /// "table" and "query". The schema file must exist under the root location or be known to
        /// the platform info, or CREATE TABLE is reported as unsupported.
        /// </summary>
        private void ExecuteCreateTable() {
            string schemaFile = "sys_tables.rsd";
            string schemaPath = StringUtil2.L(connection.GetRootLocation(), schemaFile);
            if (!new PathUtil(schemaPath).y() && !connection.GetPlatformInfo().D(schemaFile))
                throw ErrorFactory.s("ExecuteException", "The query cannot be executed: [CREATE TABLE] is not supported.");
            CreateTarget crt = statement.I();
            ParameterCollection pv = new ParameterCollection();
            pv.y("table", crt.aff);
            pv.y("query", statement.S());
            // Without the SupportDDL setting, the schema file's info:methods must list "post". An
            // existing table with the same name then either throws or, when crt.W is set, ends the
            // call as a no-op.
            if (!OperationRegistry.DefaultConnection.GetBool("SupportDDL")) {
                DataRow2 mdp = connection.GetSchemaQueryResult(schemaFile, true).i(0);
                string methods = mdp.FP("info:methods");
                if (((methods == null) || !methods.ToLower().Contains("post")))
                    throw ErrorFactory.s("ExecuteException", "The query cannot be executed: [CREATE TABLE] is not supported.");
                ItemList<DataRow2> existing = connection.GetTableSchema(ObjectKind.Table, crt.aff);
                if ((existing.i() > 0)) {
                    if (!crt.W)
                        throw ErrorFactory.s("ExecuteException", "The table [{0}] already exists.", crt.aff);
                    return;
                }
            }
            CachedSchema rs = null;
            // A precompiled CachedSchema registered under the schema file name takes precedence
            // over loading the file. The same lookup is repeated in ExecuteDropTable and
            // RunStatement.
            if (((OperationRegistry.OperationTypeOverrides != null) && OperationRegistry.OperationTypeOverrides.ContainsKey(((object)(schemaFile))))) {
                rs = ((CachedSchema)(Converter.D(OperationRegistry.OperationTypeOverrides.t(schemaFile))));
            }
            if ((rs == null))
                connection.ExecuteQuery(schemaFile, pv, 1, ExecuteOption.Paged);
            else
                connection.ExecuteCompiledQuery(rs, pv, 1, ExecuteOption.Paged);
        }
        /// <summary>
        /// Mirror of ExecuteCreateTable for DROP TABLE, using op code 3. It requires "delete" in
        /// info:methods when SupportDDL is off. A missing table throws unless drt.b is set, in
        /// which case nothing is run.
        /// </summary>
        private void ExecuteDropTable() {
            string schemaFile = "sys_tables.rsd";
            string schemaPath = StringUtil2.L(connection.GetRootLocation(), schemaFile);
            if (!new PathUtil(schemaPath).y() && !connection.GetPlatformInfo().D(schemaFile))
                throw ErrorFactory.s("ExecuteException", "The query cannot be executed: [DROP TABLE] is not supported.");
            DropTarget drt = statement.r();
            ParameterCollection pv = new ParameterCollection();
            pv.y("table", drt.aff);
            pv.y("query", statement.S());
            if (!OperationRegistry.DefaultConnection.GetBool("SupportDDL")) {
                DataRow2 mdp = connection.GetSchemaQueryResult(schemaFile, true).i(0);
                string methods = mdp.FP("info:methods");
                if (((methods == null) || !methods.ToLower().Contains("delete")))
                    throw ErrorFactory.s("ExecuteException", "The query cannot be executed: [DROP TABLE] is not supported.");
                ItemList<DataRow2> existing = connection.GetTableSchema(ObjectKind.Table, drt.aff);
                if ((existing.i() <= 0)) {
                    if (!drt.b)
                        throw ErrorFactory.s("ExecuteException", "The table [{0}] does not exist.", drt.aff);
                    return;
                }
            }
            CachedSchema rs = null;
            if (((OperationRegistry.OperationTypeOverrides != null) && OperationRegistry.OperationTypeOverrides.ContainsKey(((object)(schemaFile))))) {
                rs = ((CachedSchema)(Converter.D(OperationRegistry.OperationTypeOverrides.t(schemaFile))));
            }
            if ((rs == null))
                connection.ExecuteQuery(schemaFile, pv, 3, ExecuteOption.Paged);
            else
                connection.ExecuteCompiledQuery(rs, pv, 3, ExecuteOption.Paged);
        }
        /// <summary>
        /// Builds the parameter collection for the statement and runs the resolved operation,
        /// returning its rows. Along the way it maps the statement kind to an op code (1 insert, 2
        /// update, 3 delete, 4 upsert, 0 otherwise), records the next-page state for paged reads,
        /// and logs the row count. On an embedded connection it returns an empty list without
        /// calling the operation.
        /// </summary>
        private ItemList<DataRow2> RunStatement(bool isStoredProcedure, int cmdType, ItemList<CommandParameter> parms) {
            ProviderConnection lconn = connection;
            mappedIndex = 1;
            // Clears paging left over from a previous statement before a fresh run stores its own
            // next-page marker.
            lconn.ClearPagingState();
            ExecuteOption queryType = ExecuteOption.Paged;
            // Command type 4 uses the command text itself as the operation name; otherwise the
            // table name resolved in Execute is used.
            string cmdText = ((commandType == 4) ? GetCommandText() : tableName);
            if (ColumnFactory.N(cmdText)) {
                cmdText = ColumnFactory.d(cmdText);
            }
            bool[] tableFlag = new bool[] {
                        false};
            // tableFlag is a one-element array used as an out-parameter. ResolveSchemaFile sets
            // it, and when it is true the table name is also passed as the "Table" parameter.
            string tname = lconn.ResolveSchemaFile(cmdText, (commandType == 1 && statement.mw() == null), tableFlag);
            ItemList<DataRow2> rt = null;
            ParameterCollection pv = new ParameterCollection();
            int colOp = 0;
            bool add = false;
            bool tableValuedFunc = false;
            // This branch handles ordinary table statements. The else branch handles command type
            // 4 and statements for which statement.b() holds, binding parameters by name instead
            // of from column lists.
            if (((commandType != 4) && !statement.b())) {
                if ((statement.o() == QueryInfo.StatementKind.Unknown))
                    throw ErrorFactory.s("ConnectionException", "Invalid statement for the command type specified.");
                if (tableFlag[0])
                    pv.y("Table", cmdText);
                add = true;
                if ((statement.o() == QueryInfo.StatementKind.Update))
                    colOp = 2;
                else if (((statement.o() == QueryInfo.StatementKind.Insert) || (statement.o() == QueryInfo.StatementKind.InsertSelect)))
                    colOp = 1;
                else if ((statement.o() == QueryInfo.StatementKind.Delete))
                    colOp = 3;
                else if ((statement.o() == QueryInfo.StatementKind.Upsert))
                    colOp = 4;
                else if ((statement.o() == QueryInfo.StatementKind.BulkInsert)) {
                    // Bulk insert and bulk delete keep their op codes but skip
                    // ApplyStatementValues, so no per-column or WHERE values are added to the
                    // collection.
                    colOp = 1;
                    add = false;
                } else if ((statement.o() == QueryInfo.StatementKind.BulkDelete)) {
                    colOp = 3;
                    add = false;
                }
                if (((statement.D != null) && add))
                    this.ApplyStatementValues(pv, statement.D, parms, colOp);
            } else {
                // If no cached schema file exists for the name, the call is treated as a
                // table-valued function and rerouted to sys_call.rsd further below.
                tableValuedFunc = !lconn.HasCachedFile(tname);
                // When statement.mw() is present, its column list replaces the caller's
                // parameters. Names lose a leading "@". For entries where ad.p.k() holds, the
                // value is looked up among the caller's parameters by ad.p.t, and a failed lookup
                // throws.
                if ((statement.mw() != null)) {
                    ItemList<CommandParameter> uparms = new ItemList<CommandParameter>();
                    Enumerator2<ColumnInfo> cen = statement.mw().K.k();
                    try {
                        while (cen.MoveNext()) {
                            ColumnInfo ad = cen.get_Current();
                            string pname = ad.K;
                            object pvalue = ad.p.t;
                            if (pname.StartsWith("@"))
                                pname = StringUtil.s(pname, 1);
                            if (ad.p.k()) {
                                CommandParameter tnv = FieldResolver.k(parms, ad.p.t);
                                if ((tnv == null))
                                    throw ErrorFactory.s("CommandException", "Unable to bind the parameter: {0}.", ad.p.t);
                                pvalue = tnv.g;
                            }
                            uparms.Add(new CommandParameter(pname, pvalue));
                        }
                    } finally {
                        if ((cen != null))
                            ((System.IDisposable)(cen)).Dispose();
                    }
                    parms = uparms;
                }
                // Positional names are mapped to declared names using a zero-based index into the
                // procedure's parameter definitions. For example, "@2" becomes "2", then index 2,
                // then the third definition's info:name. Names starting with "0", indexes past the
                // end, and unparsable text such as "1a" keep their original name.
                ItemList<DataRow2> paramDefs = lconn.GetProcedureParamDefs(cmdText);
                Enumerator2<CommandParameter> en = parms.k();
                try {
                    while (en.MoveNext()) {
                        CommandParameter tnv = en.get_Current();
                        string pname = tnv.d;
                        if (((pname != null) && (pname.Length > 0))) {
                            if (pname.StartsWith("@"))
                                pname = StringUtil.s(pname, 1);
                            int cindx = (- 1);
                            if (((pname.Length > 0) && ((pname[0] >= '1') && (pname[0] <= '9')))) {
                                try {
                                    cindx = int.Parse(pname);
                                    if ((cindx < paramDefs.i()))
                                        tnv.d = paramDefs.i(cindx).FP("info:name");
                                } catch (System.Exception ) {
                                }
                            }
                        }
                    }
                } finally {
                    if ((en != null))
                        ((System.IDisposable)(en)).Dispose();
                }
                // Only parameters with both a name and a value reach the collection; see
                // BuildParameterMap.
                pv = this.BuildParameterMap(parms);
            }
            if (((commandType == 4) || (tableValuedFunc == true))) {
                string ltype = "sys_call.rsd";
                // sys_call.rsd is used only when it exists under the root location or is known to
                // the platform; otherwise tname stays as resolved.
                if ((StringUtil2.i(StringUtil2.L(lconn.GetRootLocation(), ltype)) || lconn.GetPlatformInfo().D(ltype)))
                    tname = StringUtil2.L(lconn.GetRootLocation(), ltype);
            }
            if (lconn.isEmbedded)
                return new ItemList<DataRow2>();
            CachedSchema rs = null;
            if (((OperationRegistry.OperationTypeOverrides != null) && OperationRegistry.OperationTypeOverrides.ContainsKey(((object)(tname))))) {
                rs = ((CachedSchema)(Converter.D(OperationRegistry.OperationTypeOverrides.t(tname))));
            }
            if ((rs == null))
                rt = lconn.ExecuteQuery(tname, pv, colOp, queryType);
            else
                rt = lconn.ExecuteCompiledQuery(rs, pv, colOp, queryType);
            // queryType is always Paged in this method. The last row is handed to SetNextPage only
            // for reads (op 0) and upserts (op 4), and only when at least one row came back.
            if ((((rt.i() > 0) && (queryType != ExecuteOption.None)) && ((colOp == 0) || (colOp == 4)))) {
                DataRow2 lastrec = rt.i((rt.i() - 1));
                lconn.SetNextPage(lastrec, pv, tname, lconn.QueryHandler);
            }
            lconn.LogPageResults(cmdType, rt.i());
            // A stored-procedure call returns at most one row here; for example, three rows are
            // cut down to the first.
            if ((isStoredProcedure && (rt.i() > 1))) {
                ItemList<DataRow2> irt = new ItemList<DataRow2>();
                irt.Add(rt.i(0));
                rt = irt;
            }
            return rt;
        }
        /// <summary>
        /// Copies each parameter into a new collection keyed by its name, converting the value to
        /// text with StringUtil2.Ds and the connection's culture. Parameters with a null name or
        /// null value are skipped. A repeated name goes through another y call on the same
        /// collection.
        /// </summary>
        private ParameterCollection BuildParameterMap(ItemList<CommandParameter> parms) {
            ParameterCollection combinedParms = new ParameterCollection();
            int indx = 0;
            while ((indx < parms.i())) {
                CommandParameter parm = parms.i(indx);
                if (((parm.d == null) || (parm.g == null))) {
                    indx++;
                    continue;
                }
                combinedParms.y(parm.d, StringUtil2.Ds(parm.g, connection.GetCultureInfo()));
                indx++;
            }
            return combinedParms;
        }
        /// <summary>
        /// Fills pv from the statement's SET/VALUES columns and its WHERE tree. It only acts when
        /// stmt is a procedure, function or expression command whose respective part is non-null.
        /// Updates and deletes are refused with error 405 when the WHERE clause does not cover the
        /// table's key columns, unless AllowUpdateWithoutKey is set.
        /// </summary>
        private void ApplyStatementValues(ParameterCollection pv, BaseCommand stmt, ItemList<CommandParameter> parms, int cOp) {
            if (((((stmt is ProcedureCommand) && (((ProcedureCommand)(stmt)).t() != null)) || ((stmt is FunctionCommand) && (((FunctionCommand)(stmt)).f() != null))) || ((stmt is ExpressionCommand) && (((ExpressionCommand)(stmt)).r() != null)))) {
                // tcols holds column schemas and ccols holds procedure parameters, both keyed by
                // lowercased table name. The keys cover the main table and each table in stmt.afh.
                KeyValueMap<string, ItemList<DataRow2>> tcols = new KeyValueMap<string, ItemList<DataRow2>>();
                KeyValueMap<string, ItemList<DataRow2>> ccols = new KeyValueMap<string, ItemList<DataRow2>>();
                bool ff = OperationRegistry.DefaultConnection.GetBool("flexibleschema");
                bool metabyop = OperationRegistry.DefaultConnection.GetBool("getschemainops");
                // With getschemainops set, no schema is loaded here, so later lookups in tcols and
                // ccols find nothing for the table.
                if (!metabyop) {
                    try {
                        tcols.o(stmt.aff.ToLower(), connection.LoadColumnSchema(stmt.aff, ColumnHost.ColumnScope.All, false, false));
                        ccols.o(stmt.aff.ToLower(), connection.GetProcedureParameters(stmt.aff));
                        if ((stmt.afh.i() > 0)) {
                            Enumerator2<ColumnDefinition> enr = stmt.afh.k();
                            try {
                                while (enr.MoveNext()) {
                                    ColumnDefinition clink = enr.get_Current();
                                    tcols.o(clink.D.ToLower(), connection.LoadColumnSchema(clink.D, ColumnHost.ColumnScope.All, false, false));
                                    ccols.o(clink.D.ToLower(), connection.GetProcedureParameters(clink.D));
                                }
                            } finally {
                                if ((enr != null))
                                    ((System.IDisposable)(enr)).Dispose();
                            }
                        }
                    } catch (System.Exception excp) {
                        // Schema loading errors are swallowed only when flexibleschema is on;
                        // otherwise they propagate to the caller.
                        if ((ff == false)) {
                            throw excp;
                        }
                    }
                }
                if (((stmt.K != null) && (cOp != 0))) {
                    Enumerator2<ColumnInfo> en = stmt.K.k();
                    try {
                        while (en.MoveNext()) {
                            ColumnInfo param = en.get_Current();
                            // Updates check each target column against its read-only flag, except
                            // under flexibleschema.
                            if (((cOp == 2) && (ff == false)))
                                this.CheckColumnWritable(param, tcols.t(stmt.aff.ToLower()));
                            // Only columns with a non-null value expression and KeyKind.None are
                            // written. tryresolve is true here, so repeated keys accumulate into a
                            // list in PutValue.
                            if (((param.p.t != null) && (param.v == KeyKind.None))) {
                                this.ApplyValue(pv, param.K, false, param.p, parms, tcols, ccols, true);
                            }
                        }
                    } finally {
                        if ((en != null))
                            ((System.IDisposable)(en)).Dispose();
                    }
                }
                SettingStore cprops = OperationRegistry.DefaultConnection;
                string psCols = "AllowUpdateWithoutKey";
                bool allowWithoutKey = cprops.GetBool(psCols);
                if ((stmt.afg != null)) {
                    if (((cOp == 2) || (cOp == 3))) {
                        string psrows = "AllowNonKeyColumnInWhereClause";
                        // keysOnly is passed on to ApplyCondition, where key-column comparisons
                        // found in the WHERE tree are recorded and then returned from before
                        // ApplyValue.
                        bool keysOnly = cprops.GetString(psrows).Equals("") || !cprops.GetBool(psrows);
                        KeyValueMap<string, int> nonKeysFnd = new KeyValueMap<string, int>();
                        // nonKeysFnd collects the lowercased names of key columns seen in the
                        // WHERE tree, one entry per distinct column.
                        this.ApplyCondition(pv, stmt.afg, parms, tcols, ccols, keysOnly, nonKeysFnd);
                        if ((ff == false)) {
                            ItemList<DataRow2> ctcols = tcols.t(stmt.aff.ToLower());
                            int ikplen = 0;
                            Enumerator2<DataRow2> ce = ctcols.k();
                            try {
                                while (ce.MoveNext()) {
                                    DataRow2 cobj = ce.get_Current();
                                    if (StringUtil2.Dh(cobj.FP("IsKey"), false)) {
                                        ikplen++;
                                    }
                                }
                            } finally {
                                if ((ce != null))
                                    ((System.IDisposable)(ce)).Dispose();
                            }
                            // The count of distinct key columns in the WHERE tree must be non-zero
                            // and equal the table's key-column count. For example, a table with
                            // keys Id and Region and a WHERE on Id alone gives 1 against 2, so
                            // error 405 is thrown unless AllowUpdateWithoutKey is set.
                            if ((!allowWithoutKey && ((nonKeysFnd.y() == 0) || (nonKeysFnd.y() != ikplen))))
                                throw ExceptionFactory.CreateException(405);
                        }
                    } else
                        this.ApplyCondition(pv, stmt.afg, parms, tcols, ccols);
                } else if ((!allowWithoutKey && ((cOp == 2) || (cOp == 3)))) {
                    throw ExceptionFactory.CreateException(405);
                }
            }
        }
        /// <summary>
        /// Scans the table's column schema for the first column whose name matches the target
        /// column. It throws a ReadOnlyException if that column's ISREADONLY value parses as true
        /// and allowreadonlycolumnsinupdate is off. Unmatched names pass without error.
        /// </summary>
        private void CheckColumnWritable(ColumnInfo param, ItemList<DataRow2> cols) {
            bool allowro = connection.GetBoolSetting("allowreadonlycolumnsinupdate", false);
            Enumerator2<DataRow2> ce = cols.k();
            try {
                while (ce.MoveNext()) {
                    DataRow2 cobj = ce.get_Current();
                    string cname = cobj.FP("ColumnName");
                    string readonvalue = cobj.FP("ISREADONLY");
                    bool readon = false;
                    if (((readonvalue != null) && (readonvalue.Length > 0)))
                        readon = BoolParser.s(readonvalue);
                    if (StringUtil2.Dj(param.K, cname)) {
                        if ((readon && (allowro == false)))
                            throw ErrorFactory.s("ReadOnlyException", "Column [{0}] could not be updated. This column is read-only.", param.K);
                        break;
                    }
                }
            } finally {
                if ((ce != null))
                    ((System.IDisposable)(ce)).Dispose();
            }
        }
        /// <summary>
        /// Overload for statements other than update or delete: no key restriction and no key
        /// tracking.
        /// </summary>
        private void ApplyCondition(ParameterCollection pv, ColumnSource2 whex, ItemList<CommandParameter> parms, KeyValueMap<string, ItemList<DataRow2>> tcols, KeyValueMap<string, ItemList<DataRow2>> ccols) {
            this.ApplyCondition(pv, whex, parms, tcols, ccols, false, null);
        }
        /// <summary>
        /// Walks the WHERE tree recursively. Comparison nodes whose left operand is of kind Column
        /// and whose afv is null feed ApplyValue; all other comparison nodes are ignored. Any other
        /// node is treated as a ColumnTree, and both of its children are visited, V first and then
        /// d.
        /// </summary>
        private void ApplyCondition(ParameterCollection pv, ColumnSource2 whex, ItemList<CommandParameter> parms, KeyValueMap<string, ItemList<DataRow2>> tcols, KeyValueMap<string, ItemList<DataRow2>> ccols, bool keysOnly, KeyValueMap<string, int> nonKeysFnd) {
            bool ff = OperationRegistry.DefaultConnection.GetBool("flexibleschema");
            if ((whex is ComparisonNode)) {
                ComparisonNode wnv = ((ComparisonNode)(whex));
                if (!((wnv.a.g == ValueKind.Column) && (wnv.afv == null)))
                    return;
                // When wnv.a.k() holds, the operand is replaced in the statement tree by a literal
                // built from the bound parameter: null, Number, Boolean or quoted String. The
                // replacement is no longer of kind Column, so the ApplyValue step at the end is
                // skipped for this node.
                if (wnv.a.k()) {
                    CommandParameter tnv = FindParameter(parms, wnv.a.t);
                    if ((tnv.g == null)) {
                        wnv.a = ColumnValue.u;
                    } else if (FieldResolver.q(tnv.g)) {
                        wnv.a = new ColumnValue(string.Concat(tnv.g), ValueKind.Number);
                    } else if ((tnv.g is bool)) {
                        wnv.a = new ColumnValue(string.Concat(tnv.g), ValueKind.Boolean);
                    } else {
                        wnv.a = new ColumnValue(string.Concat(tnv.g), true, ValueKind.String);
                    }
                }
                // Key tracking runs only when a tracking map is supplied and flexibleschema is
                // off. The table comes from statement.D, not from the stmt passed to
                // ApplyStatementValues.
                if (((ff == false) && (nonKeysFnd != null))) {
                    ItemList<DataRow2> cols = tcols.t(statement.D.aff.ToLower());
                    bool isKeyColumn = false;
                    Enumerator2<DataRow2> ce = cols.k();
                    try {
                        while (ce.MoveNext()) {
                            DataRow2 cobj = ce.get_Current();
                            string cmprCol = ColumnFactory.u(cobj);
                            if (wnv.a.Equals(cmprCol)) {
                                isKeyColumn = ColumnFactory.T(cobj);
                                if ((isKeyColumn == true)) {
                                    nonKeysFnd.o(cmprCol.ToLower(), 1);
                                }
                                break;
                            }
                        }
                    } finally {
                        if ((ce != null))
                            ((System.IDisposable)(ce)).Dispose();
                    }
                    if (((keysOnly == true) && (isKeyColumn == true))) {
                        return;
                    }
                }
                // The column name, quoting flag and the comparison's value afw are passed on.
                // tryresolve is false, so a later value for the same key replaces the earlier one
                // rather than forming a list.
                if ((wnv.a.g == ValueKind.Column)) {
                    this.ApplyValue(pv, wnv.a.t, wnv.a.agk, wnv.afw, parms, tcols, ccols, false);
                }
            } else {
                ColumnTree gc = ((ColumnTree)(whex));
                this.ApplyCondition(pv, gc.V, parms, tcols, ccols, keysOnly, nonKeysFnd);
                this.ApplyCondition(pv, gc.d, parms, tcols, ccols, keysOnly, nonKeysFnd);
            }
        }
        /// <summary>
        /// Resolves which table a key belongs to and validates the key through ColumnFactory.t. It
        /// optionally swaps in the column's internal name, then writes the bound parameter or the
        /// literal value into pv. Null literals are never written.
        /// </summary>
        private void ApplyValue(ParameterCollection pv, string key, bool quotevalue, ColumnValue val, ItemList<CommandParameter> parms, KeyValueMap<string, ItemList<DataRow2>> tcols, KeyValueMap<string, ItemList<DataRow2>> ccols, bool tryresolve) {
            string ltname = statement.D.aff.ToLower();
            bool ff = OperationRegistry.DefaultConnection.GetBool("flexibleschema");
            ItemList<DataRow2> cinfo = null;
            ItemList<DataRow2> tinfo = null;
            if ((ff == false)) {
                cinfo = tcols.t(ltname);
                tinfo = ccols.t(ltname);
                // A dotted key such as "o.Name" names a table alias. The alias "o" is looked up in
                // statement.D.w and replaced by the real table name, whose schemas are then used
                // instead.
                int dotindx = key.IndexOf('.');
                if ((dotindx > (- 1))) {
                    // With hierarchy columns enabled and quoting requested, a dotted key is cut to
                    // its first segment and lowercased. For example, "Address.City" becomes
                    // "address".
                    if ((quotevalue && OperationRegistry.DefaultConnection.GetBoolOrDefault("SupportHierarchyColumns", false))) {
                        key = key.ToLower().Substring(0, dotindx);
                    } else {
                        ltname = key.ToLower().Substring(0, dotindx);
                        ColumnCursor enjk = statement.D.w.i();
                        while (enjk.Fu()) {
                            string cjk = ((string)(enjk.Fm()));
                            if (StringUtil.V(cjk, ltname)) {
                                string lname = statement.D.w.t(cjk);
                                ltname = lname.ToLower();
                                break;
                            }
                        }
                        cinfo = tcols.t(ltname);
                        tinfo = ccols.t(ltname);
                    }
                }
                ColumnFactory.t(key, cinfo, tinfo, ltname);
            }
            string qname = key;
            // With UseInternalName on, the key's "#" suffix is stripped, and a matching column's
            // InternalColumnName is used as the output name. An empty internal name falls back to
            // the original key.
            if (OperationRegistry.DefaultConnection.GetBool("UseInternalName")) {
                ItemList<DataRow2> cs = connection.GetColumnSchema(ltname, ColumnHost.ColumnScope.Internal);
                string ckey = this.StripSuffix(key);
                Enumerator2<DataRow2> enjk = cs.k();
                try {
                    while (enjk.MoveNext()) {
                        DataRow2 clink = enjk.get_Current();
                        if (StringUtil2.Dj(ckey, ColumnFactory.u(clink))) {
                            qname = clink.FP("InternalColumnName");
                            if ((qname == null) || (qname.Length <= 0)) {
                                qname = key;
                            }
                            break;
                        }
                    }
                } finally {
                    if ((enjk != null))
                        ((System.IDisposable)(enjk)).Dispose();
                }
            }
            // A parameter value is written only if the parameter exists, has a non-null value, and
            // the original key is not already present in pv.
            if ((val.k())) {
                CommandParameter tnv = FindParameter(parms, val.t);
                if ((((tnv != null) && (tnv.g != null)) && !pv.ContainsKey(((object)(key)))))
                    this.PutValue(pv, qname, StringUtil2.Ds(tnv.g, connection.GetCultureInfo()), tryresolve);
            } else if ((val.g != ValueKind.Null)) {
                if ((ff == false)) {
                    // Literals are reformatted to match the column's declared type before being
                    // stored; see NormalizeValue.
                    val.t = this.NormalizeValue(cinfo, key, val.t);
                }
                this.PutValue(pv, qname, val.t, tryresolve);
            }
        }
        /// <summary>
        /// Reformats a literal according to the column's SystemDataType. "double" and "decimal"
        /// values are parsed and re-rendered with the connection's culture. "datetime" values go
        /// through DateParser only when the connection asks for GMT conversion. Parse failures,
        /// unknown types, empty values and empty schemas return the input unchanged.
        /// </summary>
        private string NormalizeValue(ItemList<DataRow2> curcols, string curname, string curval) {
            if ((((curval != null) && (curval.Length > 0)) && ((curcols != null) && (curcols.i() > 0)))) {
                string datatype = this.GetColumnProperty(curcols, curname, "SystemDataType");
                string lname = curval;
                if ("double".Equals(datatype)) {
                    try {
                        // double.Parse without a format provider uses the current thread culture,
                        // while the output uses the connection's culture.
                        double dnum = double.Parse(lname);
                        lname = StringUtil2.Ds(((object)(dnum)), connection.GetCultureInfo());
                    } catch (System.Exception) {
                    }
                } else if ("decimal".Equals(datatype)) {
                    try {
                        decimal dnum = decimal.Parse(lname, System.Globalization.NumberStyles.Float);
                        lname = StringUtil2.Ds(((object)(dnum)), connection.GetCultureInfo());
                    } catch (System.Exception) {
                    }
                } else if ("datetime".Equals(datatype)) {
                    if ((((connection != null) && connection.ShouldConvertToGmt()) && ((curval != null) && (curval.Length > 0)))) {
                        try {
                            DateParser dtx = DateParser.X(curval, true);
                            lname = dtx.ToString();
                        } catch (ConnectorException) {
                        }
                    }
                }
                return lname;
            } else {
                return curval;
            }
        }
        /// <summary>
        /// Returns the named property of the first column whose name matches cname, after dropping
        /// any table prefix. For example, "t.Price" is matched as "Price". It returns "" when
        /// nothing matches or any step throws.
        /// </summary>
        private string GetColumnProperty(ItemList<DataRow2> cols, string cname, string pmname) {
            string datatype = "";
            try {
                int pindx = cname.IndexOf('.');
                if ((pindx > (- 1))) {
                    cname = StringUtil.s(cname, (pindx + 1));
                }
                Enumerator2<DataRow2> ce = cols.k();
                try {
                    while (ce.MoveNext()) {
                        DataRow2 ftem = ce.get_Current();
                        string lname = ColumnFactory.u(ftem);
                        if (StringUtil.V(cname, lname)) {
                            datatype = ftem.FP(pmname);
                            break;
                        }
                    }
                } finally {
                    if ((ce != null))
                        ((System.IDisposable)(ce)).Dispose();
                }
            } catch (System.Exception) {
                datatype = "";
            }
            return datatype;
        }
        /// <summary>
        /// Stores a value in pv under the key with any "#" suffix removed (kept whole under
        /// flexibleschema). With quote set and the key already present, values gather into a list:
        /// a second "x" after "w" yields the list [w, x].
        /// </summary>
        private void PutValue(ParameterCollection pv, string key, string val, bool quote) {
            string lkey = (OperationRegistry.DefaultConnection.GetBool("flexibleschema") ? key : this.StripSuffix(key));
            bool useMappedInput = OperationRegistry.DefaultConnection.GetBool("UseMappedInput");
            // With UseMappedInput, the real column name is stored under "map:mappedname<n>" and
            // the value under "mappedname<n>". For example, with mappedIndex 1, key "Name" gives
            // map:mappedname1 = Name and mappedname1 = value, and mappedIndex becomes 2.
            if ((useMappedInput == true)) {
                pv.y(string.Concat((object)("map:mappedname"), (object)(mappedIndex)), lkey);
                string cprfx = "mappedname";
                int vzv;
                vzv = mappedIndex++;
                lkey = string.Concat((object)(cprfx), (object)(vzv));
            }
            if ((pv.ContainsKey(((object)(lkey))) && (quote == true))) {
                object val1 = pv.t(((object)(lkey)));
                if ((val1 is ItemList<string>)) {
                    ((ItemList<string>)(val1)).Add(val);
                } else {
                    string cval = ((string)(val1));
                    pv.k(((object)(lkey)));
                    ItemList<string> fval = new ItemList<string>();
                    fval.Add(cval);
                    fval.Add(val);
                    pv.y(lkey, fval);
                }
            } else
                pv.y(lkey, val);
        }
        /// <summary>
        /// Cuts a name at its first "#". For example, "Name#2" becomes "Name"; names without "#"
        /// are returned as is.
        /// </summary>
        private string StripSuffix(string pn) {
            if ((pn.Contains("#")))
                return StringUtil.O(pn, 0, pn.IndexOf('#'));
            return pn;
        }
        private CommandParameter FindParameter(ItemList<CommandParameter> parms, string pn) {
            CommandParameter tnv = FieldResolver.k(parms, pn);
            return tnv;
        }
        /// <summary>
        /// Decides whether ExecuteStatement takes the schema-aware path. Offline connections never
        /// do. Statements with an empty table name qualify only for SCOPE_IDENTITY, _LAST_ or the
        /// "columnsonly" setting. Otherwise the path is taken when q().h is set or when
        /// ColumnFactory.B reports a Schema result type for the table.
        /// </summary>
        public bool ShouldIncludeSchema() {
            if (connection.IsOffline())
                return false;
            if ((StringUtil2.Df(OperationRegistry.DefaultConnection.GetString("ResultsIncludeSchema")) || OperationRegistry.DefaultConnection.GetString("ResultsIncludeSchema").ToLower().Equals("false")))
                return true;
            if ((statement.D == null))
                return false;
            if (statement.D.aff.Equals("")) {
                if ((((statement.q() != null) && (statement.q().K.i(0).K.ToUpper().Equals("SCOPE_IDENTITY") || statement.q().K.i(0).K.ToUpper().Equals("_LAST_"))) || OperationRegistry.DefaultConnection.GetString("ResultsIncludeSchema").ToLower().Equals("columnsonly")))
                    return true;
                else
                    return false;
            } else if (((statement.q() != null) && ((BaseCommand)(statement.q())).h))
                return true;
            else {
                ResultType mDmlcmd = ColumnFactory.B(connection.GetRootLocation(), connection.GetPlatformInfo(), statement.D.aff);
                if ((mDmlcmd == ResultType.Schema))
                    return true;
            }
            return false;
        }
        public bool RequiresStatementProcessing() {
            return OperationRegistry.DefaultConnection.GetBoolOrDefault("RequiresStatementProcessing", true);
        }
        private CommandResult ExecuteStatement(bool isStoredProcedure, int cmdType, ItemList<CommandParameter> parms, int[] recordsAffected) {
            CommandResult rt = null;
            if (!this.ShouldIncludeSchema()) {
                // For cmdType 2 with a query, no operation is run: an empty reader is returned
                // carrying only the column schemas of the main and joined tables.
                if (((cmdType == 2) && (statement.q() != null))) {
                    KeyValueMap<string, ItemList<DataRow2>> schemas = new KeyValueMap<string, ItemList<DataRow2>>();
                    if (((tableName != null) && (tableName.Length > 0))) {
                        schemas.o(tableName.ToLower(), connection.GetColumnsByMode(tableName, 0));
                        if (((statement.q() != null) && (statement.q().afh.i() > 0))) {
                            Enumerator2<ColumnDefinition> enr = statement.q().afh.k();
                            try {
                                while (enr.MoveNext()) {
                                    ColumnDefinition clink = enr.get_Current();
                                    schemas.o(clink.D.ToLower(), connection.GetColumnsByMode(clink.D, 0));
                                }
                            } finally {
                                if ((enr != null))
                                    ((System.IDisposable)(enr)).Dispose();
                            }
                        }
                    }
                    return new ResultReader(new ItemList<DataRow2>(), schemas, statement.D, connection);
                }
                ItemList<DataRow2> rc = RunStatement(isStoredProcedure, cmdType, parms);
                if (((rc.i() > 0) && (rc.i(0).FP("@isnonquery") != null))) {
                    connection.SetLastResults(tableName, rc);
                    recordsAffected[0] = BoolParser.h(rc.i(0).FP("affectedrows"));
                    rt = new NonQueryResult(recordsAffected[0]);
                } else {
                    // For cmdType 2, only the leading schema rows are kept; see FilterSchemaRows.
                    if ((cmdType == 2))
                        rc = this.FilterSchemaRows(rc);
                    rt = new ResultSetReader(rc, statement, connection);
                    rt.h = connection.pendingPage;
                }
            } else {
                if (((statement.q() != null) || (statement.mm() != null))) {
                    ItemList<DataRow2> schemaCols = new ItemList<DataRow2>();
                    ItemList<DataRow2> rows = new ItemList<DataRow2>();
                    KeyValueMap<string, ItemList<DataRow2>> schemas = new KeyValueMap<string, ItemList<DataRow2>>();
                    if (((tableName != null) && (tableName.Length > 0))) {
                        schemaCols = connection.GetColumnsByMode(tableName, 0);
                        schemas.o(tableName.ToLower(), schemaCols);
                        if (((statement.q() != null) && (statement.q().afh.i() > 0))) {
                            Enumerator2<ColumnDefinition> enr = statement.q().afh.k();
                            try {
                                while (enr.MoveNext()) {
                                    ColumnDefinition clink = enr.get_Current();
                                    schemas.o(clink.D.ToLower(), connection.GetColumnsByMode(clink.D, 0));
                                }
                            } finally {
                                if ((enr != null))
                                    ((System.IDisposable)(enr)).Dispose();
                            }
                        }
                    }
                    // A lone SCOPE_IDENTITY() on an empty table name returns the connection's last
                    // result set instead of running anything. If there is none, an empty non-query
                    // result is returned.
                    if (((((tableName.Equals("") && (statement.q() != null)) && (statement.q().K.i() == 1)) && (statement.q().K.i(0) is CompoundNode)) && statement.q().K.i(0).K.ToUpper().Equals("SCOPE_IDENTITY"))) {
                        rows = connection.GetLastResultSet();
                        if ((rows == null))
                            return new NonQueryResult();
                    } else if ((statement.mm() != null)) {
                        rows = RunStatement(isStoredProcedure, cmdType, parms);
                        ColumnSet rd = statement.mm();
                        if ((rows.i() > 0)) {
                            string vals = rows.i(0).FP("DELETEBY");
                            if (((vals != null) && (vals.Length > 0))) {
                                string[] ary = StringUtil2.r(vals, true, ',');
                                int indx = 0;
                                while ((indx < ary.Length)) {
                                    string kv = ary[indx];
                                    rd.K.Add(new ColumnInfo(kv));
                                    indx++;
                                }
                            }
                        }
                    } else {
                        // Ordinal ORDER BY items on SELECT * are resolved to names. For example,
                        // with three schema columns, "ORDER BY 2" becomes the second column's name
                        // and "ORDER BY 4" throws "between 1 and 3".
                        if (!((cmdType == 2) && (schemaCols.i() != 0))) {
                            if (((statement.q() != null) && (statement.q().K.i() == 1))) {
                                ColumnInfo curc = statement.q().K.i(0);
                                if (((curc.K != null) && curc.K.Equals("*"))) {
                                    Enumerator2<OrderColumn> en = statement.q().G.k();
                                    try {
                                        while (en.MoveNext()) {
                                            OrderColumn why = en.get_Current();
                                            if (((why.h != null) && (why.h.g == ValueKind.Number))) {
                                                int lint = StringUtil2.i(why.h.t, 0);
                                                if (((lint > 0) && (lint <= schemaCols.i()))) {
                                                    why.agb = schemaCols.i((lint - 1)).FP("columnname");
                                                } else
                                                    throw ErrorFactory.s("ExecuteException", "Index out of range: The index must be between 1 and {0}.", schemaCols.i());
                                            }
                                        }
                                    } finally {
                                        if ((en != null))
                                            ((System.IDisposable)(en)).Dispose();
                                    }
                                }
                            }
                            // With q().h set, cached rows for the table are reused. If the first
                            // cached row lacks any selected column, a WHERE built from its key
                            // values replaces the query's condition, and the statement is run
                            // again.
                            if ((((BaseCommand)(statement.q())).h == true)) {
                                rows = connection.GetLastResults(tableName);
                                if (((rows != null) && (rows.i() > 0))) {
                                    bool rowincomplete = false;
                                    DataRow2 rinf = rows.i(0);
                                    Enumerator2<ColumnInfo> hy = statement.q().K.k();
                                    try {
                                        while (hy.MoveNext()) {
                                            ColumnInfo kv = hy.get_Current();
                                            if ((rinf.FP(kv.K) == null)) {
                                                rowincomplete = true;
                                                break;
                                            }
                                        }
                                    } finally {
                                        if ((hy != null))
                                            ((System.IDisposable)(hy)).Dispose();
                                    }
                                    if ((rowincomplete == true)) {
                                        ((BaseCommand)(statement.q())).h = false;
                                        QueryInfo sdd = this.BuildKeyQuery(tableName, schemaCols, rinf);
                                        statement.q().afg = sdd.q().afg;
                                        rows = RunStatement(isStoredProcedure, cmdType, parms);
                                    }
                                }
                            } else if (statement.q().aff.Equals("")) {
                                rows = new ItemList<DataRow2>();
                                DataRow2 erow = RowFactory.W();
                                erow.Fc("X", "X");
                                rows.Add(erow);
                            } else {
                                rows = RunStatement(isStoredProcedure, cmdType, parms);
                            }
                        }
                    }
                    rt = new ResultReader(rows, schemas, statement.D, connection);
                    rt.h = connection.pendingPage;
                } else {
                    ItemList<DataRow2> rows = RunStatement(isStoredProcedure, cmdType, parms);
                    // After a write, cached query results for the table are invalidated, and the
                    // rows are kept as the table's last results for later SCOPE_IDENTITY or cached
                    // reads.
                    if ((connection.queryCache != null)) {
                        connection.queryCache.T(tableName);
                    }
                    connection.SetLastResults(tableName, rows);
                    recordsAffected[0] = 1;
                    // For statements with a procedure, function or expression part, the affected
                    // count is read from the session's temporary LastResultInfo table. In memory
                    // mode it is the number of records. Otherwise it is the count of rows with
                    // Success = 1, with 1 passed as the fallback. Without such a part the count
                    // stays 1.
                    if ((((statement.A() != null) && (statement.A().t() != null)) || ((statement.y() != null) && (statement.y().t() != null)) || ((statement.N() != null) && (statement.N().f() != null)) || ((statement.t() != null) && (statement.t().r() != null)))) {
                        ISettingSource[] sss = new ISettingSource[] {
                                    new ConfigurationSettings(connection)};
                        connection.Session.A(sss);
                        TempDatabase tempDb = new TempDatabase(connection.Session.C());
                        if ((OperationRegistry.DefaultConnection.GetBoolOrDefault("MemoryTempDB", false) == true)) {
                            DataRow2[] infoRecs = tempDb.T("LastResultInfo");
                            if (((infoRecs != null) && (infoRecs.Length > 0))) {
                                recordsAffected[0] = infoRecs.Length;
                            }
                        } else {
                            DataRow2[] infoRecs = tempDb.T("LastResultInfo", "Success = 1", "Count(*) AS count", false);
                            if (((infoRecs != null) && (infoRecs.Length > 0))) {
                                recordsAffected[0] = StringUtil2.i(infoRecs[0].FP("count"), 1);
                            }
                        }
                        connection.Session.G();
                    }
                    rt = new NonQueryResult(recordsAffected[0]);
                }
            }
            return rt;
        }
        private ItemList<DataRow2> FilterSchemaRows(ItemList<DataRow2> rc) {
            ItemList<DataRow2> rfv = new ItemList<DataRow2>();
            Enumerator2<DataRow2> en = rc.k();
            try {
                while (en.MoveNext()) {
                    DataRow2 pi = en.get_Current();
                    if ((pi.FP("@isschema") != null)) {
                        rfv.Add(pi);
                        continue;
                    }
                    break;
                }
            } finally {
                if ((en != null))
                    ((System.IDisposable)(en)).Dispose();
            }
            return rfv;
        }
        /// <summary>
        /// Builds a SELECT over the table that matches the given row on every key column. int and
        /// long keys are written bare; all other keys are quoted with single quotes doubled. For
        /// example, keys Id=5 and Code=a'b give WHERE [Id] = 5 AND [Code] = 'a''b'.
        /// </summary>
        private QueryInfo BuildKeyQuery(string schemaName, ItemList<DataRow2> cols, DataRow2 dtab) {
            System.Text.StringBuilder cqry = new System.Text.StringBuilder();
            cqry.Append("SELECT * FROM [").Append(schemaName).Append("] WHERE ");
            bool isFirst = true;
            Enumerator2<DataRow2> en = cols.k();
            try {
                while (en.MoveNext()) {
                    DataRow2 pcol = en.get_Current();
                    if (ColumnFactory.T(pcol)) {
                        if (!isFirst) {
                            cqry.Append(" AND ");
                        }
                        string val = ColumnFactory.u(pcol);
                        cqry.Append("[").Append(val).Append("] = ");
                        System.Type sType = FieldResolver.B(pcol.FP("systemdatatype"));
                        if (((sType != null) && ((sType == typeof(int)) || (sType == typeof(long))))) {
                            cqry.Append(dtab.FP(val));
                        } else {
                            string cval = dtab.FP(val);
                            if (cval != null)
                                cval = cval.Replace("'", "''");
                            cqry.Append("'").Append(cval).Append("'");
                        }
                        isFirst = false;
                    }
                }
            } finally {
                if ((en != null))
                    ((System.IDisposable)(en)).Dispose();
            }
            QueryInfo tstmt = QueryInfo.k(cqry.ToString());
            return tstmt;
        }
        /// <summary>
        /// Builds string column descriptors for the procedure's parameters whose info:type matches
        /// "output", numbered from 0 in order. A trailing "#" is dropped from names, and column
        /// size defaults to "2000". An output named "*" returns an empty list.
        /// </summary>
        private ItemList<DataRow2> GetOutputColumns(string cmdText) {
            ItemList<DataRow2> retcols = new ItemList<DataRow2>();
            ItemList<DataRow2> pis = connection.GetProcedureParamDefs(cmdText);
            int indx = 0;
            Enumerator2<DataRow2> en = pis.k();
            try {
                while (en.MoveNext()) {
                    DataRow2 pi = en.get_Current();
                    string pInfo = pi.FP("info:type");
                    if (StringUtil.V(pInfo, "output")) {
                        string pname = pi.FP("info:name");
                        if (pname.Equals("*")) {
                            return new ItemList<DataRow2>();
                        }
                        if (pname.EndsWith("#")) {
                            pname = StringUtil.O(pname, 0, (pname.Length - 1));
                        }
                        string columnSize = pi.FP("info:columnsize");
                        if (((columnSize == null) || (columnSize.Length <= 0))) {
                            columnSize = "2000";
                        }
                        retcols.Add(ColumnFactory.S(connection.GetCatalogName(), connection.GetSchemaName(), cmdText, pname, columnSize, indx++, "string", false, true, null, "", "", ""));
                    }
                }
            } finally {
                if ((en != null))
                    ((System.IDisposable)(en)).Dispose();
            }
            return retcols;
        }
        /// <summary>
        /// Under query passthrough the table name comes from statement.D when present, else "".
        /// Command type 1, or a non-null mw() or mF(), also uses statement.D. Every other case
        /// yields "".
        /// </summary>
        private string ResolveTableName() {
            if (connection.IsQueryPassthrough()) {
                if ((statement.D != null))
                    return statement.D.aff;
                return "";
            } else if (((commandType == 1) || (statement.mw() != null)))
                return statement.D.aff;
            else if ((statement.mF() != null))
                return statement.D.aff;
            return "";
        }
        /// <summary>
        /// Command text comes from mw() first, then mF(), and otherwise falls back to the
        /// statement's S() text.
        /// </summary>
        private string GetCommandText() {
            if ((statement.mw() != null)) {
                return statement.mw().aff;
            } else if ((statement.mF() != null)) {
                return statement.mF().o();
            } else
                return statement.S();
        }
        /// <summary>
        /// A missing connection raises error 240 and a closed one raises error 201, both before
        /// Execute touches the connection.
        /// </summary>
        private void EnsureOpen() {
            if ((connection == null))
                throw ExceptionFactory.CreateException(240);
            if ((connection.IsOpen() == false))
                throw ExceptionFactory.CreateException(201);
        }
    }
}

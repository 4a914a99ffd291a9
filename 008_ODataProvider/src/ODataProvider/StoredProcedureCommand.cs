/*
 * Runs a stored procedure call. GetProcedureTable identifies the procedure from the parsed
 * callable statement or from the first tokens of the SQL text, and GetExecutionMode decides once
 * whether it is a listed internal procedure run through a ".mirorel" resource or a normal call
 * sent to the data access layer. Before a run, ValidateProvider checks the EXECUTE capability and
 * read-only mode, and Eo can check that the procedure and its parameters exist and renames numeric
 * parameter names to declared ones. The declared parameters are fetched from the provider on first
 * need and kept in CachedParameters.
 */
namespace ODataProvider
{
    using EvdeFen.Sql;
    using System;

    internal class StoredProcedureCommand : StatementExecutor
    {
        /// <summary>
        /// Null until first needed; GetCachedParameters fills it and reuses it afterward.
        /// </summary>
        protected internal StoredProcedureParameterList CachedParameters;

        protected internal override IResultSet EB()
        {
            // Internal procedures bypass the data access layer entirely.
            if (0 == this.GetExecutionMode())
            {
                return this.ExecuteInternalProcedure();
            }
            IDataAccess access = this.h();
            // When azo is set it is used as the query; otherwise a new SQLQuery is built on every
            // call.
            if (base.azo != null)
            {
                return access.ExecuteQuery(base.azo, this.w, this.GetBehavior());
            }
            SQLQuery query = new SQLQuery(this.t, this.GetCommandType(), (string) null, (string) null);
            return access.ExecuteQuery(query, this.w, this.GetBehavior());
        }

        /// <summary>
        /// A failed load throws a CompileException wrapping the cause and leaves the cache null, so
        /// the next call tries again.
        /// </summary>
        public StoredProcedureParameterList GetCachedParameters()
        {
            if (this.CachedParameters == null)
            {
                SqlTable table = this.GetProcedureTable();
                try
                {
                    string catalog = table.GetCatalog();
                    string schema = table.GetSchema();
                    string procedure = table.GetName();
                    this.CachedParameters = base.azl.ListProcedureParametersRaw(catalog, schema, procedure);
                }
                catch (Exception exception)
                {
                    throw new CompileException("StoredProcedureStatement", ErrorFormatter.GetMessage(exception), exception);
                }
            }
            return this.CachedParameters;
        }

        protected internal virtual SqlTable GetProcedureTable()
        {
            // A parsed callable statement supplies the table; otherwise the SQL text is tokenized.
            if (this.t.GetCallable() != null)
            {
                return this.t.GetStatement().GetTable();
            }
            string[] sqlTokens = null;
            try
            {
                sqlTokens = ValueExpressionHelper.h(new EvdeFen.Sql.SqlTokenizer(this.t.GetOriginal()));
            }
            catch (Exception)
            {
                // If tokenizing fails, the whole SQL text becomes the procedure name, so later
                // lookups search for that text.
                return new SqlTable(this.t.GetOriginal());
            }
            // The first three tokens become the parts of the table.
            return new SqlTable(sqlTokens[0], sqlTokens[1], sqlTokens[2]);
        }

        /// <summary>
        /// Resolved once; -1 means not yet decided. A name matching an internal procedure, compared
        /// with EqualsIgnoreCase, selects mode 0.
        /// </summary>
        private int GetExecutionMode()
        {
            if (-1 == this.executionMode)
            {
                // Normal execution is set first, so a null table or no match stays at 1; only the
                // procedure name is compared, not catalog or schema.
                this.executionMode = 1;
                SqlTable table = this.GetProcedureTable();
                if (table != null)
                {
                    foreach (string str in InternalProcedures)
                    {
                        if (StringHelper.EqualsIgnoreCase(str, table.GetName()))
                        {
                            this.executionMode = 0;
                            break;
                        }
                    }
                }
            }
            return this.executionMode;
        }

        protected internal override void ValidateProvider()
        {
            base.Ey();
            // The EXECUTE capability is required only when r is set.
            if (this.r && !base.azl.IsProviderCapability(ProviderCapability.EXECUTE))
            {
                object[] args = new object[] { "EXECUTE" };
                throw ErrorFactory2.Create("SpStatement", "The provider does not allow the {0} operation.", args);
            }
            // Query passthrough lets procedures run even on a read-only source.
            if (base.azl.GetBoolProperty("readonly", false) && !base.azl.GetQueryPassthrough())
            {
                throw ErrorFactory2.Create("ExecuteException", "The read-only data source supports only SELECT queries.", new object[0]);
            }
        }

        protected internal override void Eo()
        {
            SqlTable table = this.GetProcedureTable();
            // Validation stays off unless the ValidateStoredProcedureParameters property is set.
            bool validate = base.azl.GetBoolProperty("ValidateStoredProcedureParameters", false);
            if (validate)
            {
                StoredProcedureList procedures = null;
                try
                {
                    procedures = base.azl.ListProceduresSorted(table.GetCatalog(), table.GetSchema(), table.GetName(), true);
                }
                catch (Exception)
                {
                }
                // A listing failure is swallowed and then reported the same way as a missing
                // procedure.
                if ((procedures == null) || (procedures.e() == 0))
                {
                    object[] args = new object[] { table.GetName() };
                    throw ErrorFactory2.Create("ExecuteException", "The procedure '{0}' does not exist.", args);
                }
            }
            StoredProcedureParameterList parameterList = null;
            if (this.w != null)
            {
                foreach (QueryParameter current in this.w)
                {
                    string s = current.GetName();
                    // Empty names are rejected whether or not validation is on.
                    if ((s == null) || (s.Length <= 0))
                    {
                        object[] objArray2 = new object[] { s };
                        throw ErrorFactory2.Create("ExecuteException", "Parameter name is empty.", objArray2);
                    }
                    // The leading "@" is stripped only for matching; the parameter keeps its name
                    // unless it is renamed below.
                    if (s.StartsWith("@"))
                    {
                        s = TextHelper.Substring(s, 1);
                    }
                    int num = -1;
                    // Names starting with 1 to 9 are 1-based positions: "@2" maps to the second
                    // declared parameter and the parameter is renamed to it. A name that fails
                    // int.Parse, such as "2x", keeps num at -1 and is not renamed, and neither is
                    // a position past the declared count. The declared list is loaded here even
                    // without validation.
                    if ((s.Length > 0) && (s[0] >= '1') && (s[0] <= '9'))
                    {
                        try
                        {
                            num = int.Parse(s);
                        }
                        catch (Exception)
                        {
                        }
                        if (parameterList == null)
                        {
                            parameterList = this.GetCachedParameters();
                        }
                        if ((num != -1) && ((num - 1) < parameterList.e()))
                        {
                            s = parameterList.GetParameterName2(num - 1);
                            current.SetName(s);
                        }
                    }
                    if (validate)
                    {
                        if (parameterList == null)
                        {
                            parameterList = this.GetCachedParameters();
                        }
                        // A name may carry a "#" suffix: "p1#x" passes when "p1" is declared.
                        // Matching ignores case through FindIndex.
                        if (parameterList.IndexOfParameter(s) == -1)
                        {
                            int num2 = s.IndexOf('#');
                            if ((num2 == -1) || (parameterList.IndexOfParameter(TextHelper.Substring(s, 0, num2)) == -1))
                            {
                                object[] objArray3 = new object[] { s };
                                throw ErrorFactory2.Create("ExecuteException", "The parameter '{0}' does not exist.", objArray3);
                            }
                        }
                    }
                }
            }
            ColumnProvider.b(this.t, this.w, ConfigAccess.v.GetConfigAsString(DbOptions.SourceDatetimeStringFormat, SqlValue.DEFAULTDATETIMEFORMAT));
        }

        public override int GetAffectedRows()
        {
            // Internal procedures always report 0 affected rows.
            if (0 == this.GetExecutionMode())
            {
                return 0;
            }
            return base.Et();
        }

        /// <summary>
        /// Runs the matching ".mirorel" resource with lower-cased parameter names, and throws when
        /// there is none. The result set returned carries no results from the run.
        /// </summary>
        private IResultSet ExecuteInternalProcedure()
        {
            SqlTable table = this.GetProcedureTable();
            QueryHandle handle = new QueryHandle(base.azl, null);
            // Resolved by procedure name plus ".mirorel"; a missing resource fails with the same
            // message as the existence check in Eo.
            ExecutionTicket ticket = handle.m(table.GetName() + ".mirorel", QueryHandle.J);
            if (ticket == null)
            {
                object[] args = new object[] { table.GetName() };
                throw ErrorFactory2.Create("ExecuteException", "The procedure '{0}' does not exist.", args);
            }
            NameValueStore values = new NameValueStore();
            if (this.w != null)
            {
                int num = this.w.Size();
                for (int i = 0; i < num; i++)
                {
                    QueryParameter parameter = this.w.Get(i);
                    // Names are lower-cased and values converted to strings before they are handed
                    // on.
                    values.s(parameter.GetName().ToLower(), parameter.GetValueAsString());
                }
            }
            RecordBuffer buffer = new RecordBuffer();
            CommandArguments arguments = handle.c(QueryRequest.l(table.GetName(), values), buffer);
            handle.e(arguments, ticket);
            return new EmptyResult();
        }

        private int executionMode = -1;
        /// <summary>
        /// Compared case-insensitively with the procedure name alone.
        /// </summary>
        private static string[] InternalProcedures = new string[] { "sys_installtriallicense", "sys_activatelicense" };
    }
}

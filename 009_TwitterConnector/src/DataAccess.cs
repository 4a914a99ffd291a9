/*
 * Runs SQL statements against the schema scripts. BaseDataAccess picks the script for the table or
 * procedure, gathers inputs from WHERE equality criteria or procedure parameters, and walks the
 * script's set, throw and call steps in order. Each call step creates the registered operation
 * type and adds its rows. The collected rows are wrapped in a RowResultSet, which converts each
 * value to its column's type as it is read. After an INSERT, UPDATE or DELETE, the written rows
 * are recorded on the connection. ExpressionDataAccess sends enhanced SELECTs to an in-memory
 * query over the next layer, and the other proxy layers pass requests down unchanged.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;

using EvdeFen.Sql;

namespace Twitter.Connector
{
    /// <summary>
    /// The bottom layer of the data access chain (TwitterProviderSetup.CreateDataAccess): runs a
    /// statement by the schema script of its table or procedure. The script part for the
    /// statement's method (GET for SELECT, POST for INSERT, MERGE for UPDATE, DELETE) is read in
    /// order: mirorel:set puts an input value, mirorel:throw raises its error, mirorel:call runs
    /// the operation registered under the call's name (twitteradoOperation: the key ending in
    /// TWITTERADOOPS.OPERATION) on the inputs, and its rows are the result. Equality criteria of the WHERE clause and the
    /// procedure's parameters are inputs too. The sys_* metadata tables go on to the next layer,
    /// the metadata tables (MetadataDataAccess) when the chain names none.
    /// </summary>
    internal class BaseDataAccess : ProxyIDataAccess
    {
        /// <summary>
        /// Captures the step kind and its attribute text for each mirorel:set, mirorel:throw or
        /// mirorel:call element, in document order.
        /// </summary>
        private static readonly Regex Step = new Regex("<mirorel:(set|throw|call)\\s([^>]*?)/?>", RegexOptions.Singleline);
        /// <summary>
        /// Unlike the connection's pattern, this one also accepts unquoted values, so
        /// op=twitteradoSearch and op="twitteradoSearch" read alike.
        /// </summary>
        private static readonly Regex Pair = new Regex("([\\w:#.]+)\\s*=\\s*(?:\"([^\"]*)\"|([^\\s\"/>]+))", RegexOptions.Singleline);
        private readonly ConnectionInfo connection;

        /// <summary>
        /// When no next layer is given, requests passed down, such as those on sys_* tables, go to
        /// the metadata tables.
        /// </summary>
        public BaseDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next ?? new MetadataDataAccess(connection))
        {
            this.connection = connection as ConnectionInfo;
        }

        public override DbOption GetDbOption() { return TwitterProviderSetup.DefaultOptionBuilder.Build(); }
        public override TableInfo[] GetTables(string catalog, string schema, string table) { return connection.GetTables(catalog, schema, table); }
        public override TableInfo[] GetViews(string catalog, string schema, string view) { return connection.GetViews(catalog, schema, view); }
        /// <summary>
        /// Columns of a sys_* table come from the next layer, and all other columns come from the
        /// table's script.
        /// </summary>
        public override ColumnInfo[] GetColumns(string catalog, string schema, string table) { return IsSystemTable(table) ? GetNext().GetColumns(catalog, schema, table) : connection.GetColumns(catalog, schema, table); }

        /// <summary>
        /// The prefix match ignores case, so "SYS_tables" counts as a system table.
        /// </summary>
        private static bool IsSystemTable(string name) { return name != null && name.StartsWith("sys_", StringComparison.OrdinalIgnoreCase); }
        public override SpInfo[] GetProcedures(string catalog, string schema, string procedure) { return connection.GetProcedures(catalog, schema, procedure); }
        public override SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) { return connection.GetProcedureParameters(catalog, schema, procedure); }

        public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior)
        {
            SqlParser query = sqlQuery.GetQuery();
            RecordAdapter input = new RecordAdapter();
            string script;
            string method;
            ColumnInfo[] columns;
            if (query.IsStoredProcedure())
            {
                string name = query.GetExec().GetSPName();
                // A procedure named Search is looked up under the key "Search.MIROREL".
                script = SchemaCatalog.Instance().Lookup(name + ".MIROREL");
                if (script == null)
                    throw new ConnectorException("", "The stored procedure [" + name + "] does not exist.");
                // With no method, Part runs the whole procedure script.
                method = null;
                // Parameters whose original value is null supply no input, and a leading '@' is
                // stripped, so @Id=5 becomes input "Id" with the value "5", converted with the
                // invariant culture.
                foreach (QueryParameter p in parameters)
                    if (p.GetOriginalValue() != null)
                        input.SetValue(p.GetName().TrimStart('@'), Convert.ToString(p.GetOriginalValue(), CultureInfo.InvariantCulture));
                // A procedure's result columns are its declared outputs, all VARCHAR of 2000.
                columns = OutputColumns(script, name);
            }
            else
            {
                SqlTable table = query.GetStatement().GetTable();
                if (table != null && IsSystemTable(table.GetName()))
                    return GetNext().ExecuteQuery(sqlQuery, parameters, behavior);
                script = SchemaCatalog.Instance().Lookup(table.GetName() + ".RSD");
                if (script == null)
                    throw new ConnectorException("", "The table [" + table.GetName() + "] does not exist.");
                method = MethodOf(query.GetStatementType());
                columns = connection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
                // WHERE inputs are gathered before any step runs, so a set step can see them and
                // leave them in place.
                Criteria(query.GetStatement().GetCriteria(), input);
            }

            // The named objects put on this context are available to each operation through the
            // child context that its call step creates.
            ContextWrapper context = new ContextWrapper(input, null);
            context.SetObject("connection", connection);
            context.SetObject("query", query);
            context.SetObject("parameters", parameters);
            context.SetObject("statestore", connection.GetStateStore());
            List<ExecutionContext2> rows = new List<ExecutionContext2>();
            foreach (Match step in Step.Matches(Part(script, method)))
            {
                Dictionary<string, string> a = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                // A quoted value wins, and an empty quoted value falls back to the unquoted group,
                // which also gives "".
                foreach (Match p in Pair.Matches(step.Groups[2].Value))
                    a[p.Groups[1].Value] = p.Groups[2].Success && p.Groups[2].Length > 0 ? p.Groups[2].Value : p.Groups[3].Value;
                string value;
                if (step.Groups[1].Value == "set" && a.TryGetValue("attr", out value))
                {
                    // Seven characters are stripped, the length of "_input.", so
                    // attr="_input.count" sets the input "count".
                    string name = value.StartsWith("_input.") ? value.Substring(7) : value;
                    // An _input.-prefixed set only fills a value that is still empty, so WHERE
                    // count=5 survives a default of 20; an unprefixed set always overwrites.
                    if (StringHelper.IsNullOrEmpty(input.GetValue(name)) || !value.StartsWith("_input."))
                        input.SetValue(name, a.TryGetValue("value", out value) ? value : "");
                }
                else if (step.Groups[1].Value == "throw")
                {
                    // Steps after a throw never run, and any rows gathered so far are discarded.
                    throw new ConnectorException(a.TryGetValue("code", out value) ? value : "", a.TryGetValue("desc", out value) ? value : "");
                }
                else if (step.Groups[1].Value == "call" && a.TryGetValue("op", out value))
                {
                    // A call without an op attribute is skipped, while an unknown op raises an
                    // error.
                    ICommand command = Operation(value);
                    // The child sees the inputs as they stand at this step, so set steps placed
                    // after the call do not affect it.
                    ContextWrapper call = context.Child(input, null);
                    command.Execute(call);
                    // Rows from several calls are concatenated in call order.
                    rows.AddRange(call.GetRows());
                }
            }
            // Procedures, which have a null method, and SELECTs, which have GET, record nothing
            // here.
            if (method != null && method != "GET")
            {
                // The last INSERT, UPDATE or DELETE and the rows it gave back: sys_identity lists them.
                IResultSink<ExecutionContext2> written = new IResultSink<ExecutionContext2>();
                foreach (ExecutionContext2 row in rows)
                    written.Add(row);
                // Each write replaces the connection's previous LastWrite, together with the
                // statement's batch id.
                connection.SetLastWrite(new LastWrite(query.GetStatement().GetTable(), written, sqlQuery.GetBatchId(), query));
            }
            // The result always uses the declared columns, so values that an operation returns
            // under other names are not shown.
            return new RowResultSet(columns, rows);
        }

        /// <summary>"twitteradoOperation" -> the type registered under the key ending in TWITTERADOOPS.OPERATION.</summary>
        internal static ICommand Operation(string op)
        {
            // The prefix is removed regardless of case, so "twitteradoSearch" gives "Search",
            // which becomes the suffix "TWITTERADOOPS.SEARCH".
            string name = op.StartsWith("twitterado", StringComparison.OrdinalIgnoreCase) ? op.Substring("twitterado".Length) : op;
            string suffix = "TWITTERADOOPS." + name.ToUpperInvariant();
            // The primary registry is searched first, and the fallback registry only when the
            // primary has no match.
            Type type = Find(TwitterProviderSetup.OperationTypes, suffix) ?? Find(TwitterProviderSetup.FallbackOperationTypes, suffix);
            if (type == null)
                throw new ConnectorException("", "The operation [" + op + "] does not exist.");
            // A new instance is created for every call step, so operations keep no state between
            // calls.
            return (ICommand)Activator.CreateInstance(type);
        }

        private static Type Find(IndexTable<string, Type> types, string suffix)
        {
            if (types == null)
                return null;
            Cursor keys = types.GetCursor();
            while (keys.MoveNext())
            {
                string key = (string)keys.GetCurrent();
                // The key must end in '.' plus the suffix with exact case, so
                // "X.TWITTERADOOPS.SEARCH" matches and "X.TwitterAdoOps.Search" does not. The
                // first matching key in cursor order wins.
                if (key.EndsWith("." + suffix, StringComparison.Ordinal))
                    return types.Get(key);
            }
            return null;
        }

        private static string MethodOf(StatementType type)
        {
            switch (type)
            {
                case StatementType.INSERT: return "POST";
                case StatementType.UPDATE: return "MERGE";
                case StatementType.DELETE: return "DELETE";
                // A SELECT, and any other statement type not listed here, runs the GET part.
                default: return "GET";
            }
        }

        /// <summary>The script part for the method (a procedure's script is one part).</summary>
        private static string Part(string script, string method)
        {
            if (method == null)
                return script;
            // The first script element for the method is used. The method must be the only
            // attribute, and its quotes must be double quotes.
            Match m = Regex.Match(script, "<mirorel:script\\s+method=\"" + method + "\"\\s*>(.*?)</mirorel:script>", RegexOptions.Singleline);
            // A table whose script lacks the part, for example an UPDATE with no MERGE part,
            // cannot run that statement.
            if (!m.Success)
                throw new ConnectorException("", "The operation is not supported on this table.");
            return m.Groups[1].Value;
        }

        /// <summary>Column = value criteria joined by AND become inputs under the column's name.</summary>
        private static void Criteria(SqlExpression expression, ExecutionContext2 input)
        {
            SqlCondition condition = expression as SqlCondition;
            if (condition != null)
            {
                // Both sides of an AND are walked, while any other logical operator, such as OR,
                // contributes no inputs at all.
                if (condition.GetLogicOp() == SqlLogicalOperator.And)
                {
                    Criteria(condition.GetLeft(), input);
                    Criteria(condition.GetRight(), input);
                }
                return;
            }
            SqlCriteria criteria = expression as SqlCriteria;
            // Only equality criteria give inputs, so comparisons like <, > or LIKE are left out.
            if (criteria == null || criteria.GetOperator() != ComparisonType.EQUAL)
                return;
            SqlColumn column = criteria.GetLeft() as SqlColumn;
            SqlExpression value = criteria.GetRight();
            if (column == null)
            {
                // The column may stand on either side, so 5 = Id reads the same as Id = 5.
                column = criteria.GetRight() as SqlColumn;
                value = criteria.GetLeft();
            }
            // Comparisons between two columns, or those involving formula columns, give no input.
            if (column == null || column is SqlFormulaColumn || value is SqlColumn)
                return;
            SqlValue v = value.Evaluate();
            if (v.GetValueType() != SqlValueType.NULL)
                input.SetValue(column.GetColumnName().ToLowerInvariant(), v.GetValueAsString(""));
        }

        /// <summary>The outputs a procedure's script declares, as its result columns.</summary>
        private static ColumnInfo[] OutputColumns(string script, string name)
        {
            List<ColumnInfo> columns = new List<ColumnInfo>();
            // Output names may be quoted with either ' or ", and the columns follow their order in
            // the script.
            foreach (Match m in Regex.Matches(script, "<output\\s[^>]*?name=['\"]([^'\"]*)['\"]"))
                columns.Add(new ColumnInfo(m.Groups[1].Value, ColumnInfo.DATA_TYPE_VARCHAR, 2000));
            return columns.ToArray();
        }
    }

    /// <summary>
    /// Rows of an operation as a result set: each column's value is the row's value under the
    /// column's name, converted to the column's type.
    /// </summary>
    internal class RowResultSet : IResultSet
    {
        private readonly ColumnInfo[] columns;
        private readonly List<ExecutionContext2> rows;
        /// <summary>
        /// The cursor starts before the first row, so Next must be called before any value is read.
        /// </summary>
        private int index = -1;

        public RowResultSet(ColumnInfo[] columns, List<ExecutionContext2> rows)
        {
            this.columns = columns;
            this.rows = rows;
        }

        public bool Previous() { if (index < 0) return false; index--; return index >= 0; }
        public bool Next() { if (index < rows.Count) index++; return index < rows.Count; }
        /// <summary>
        /// Row numbers start at 1, so Absolute(1) moves to the first row, and an out-of-range row
        /// returns false.
        /// </summary>
        public bool Absolute(int row) { index = row - 1; return index >= 0 && index < rows.Count; }
        /// <summary>
        /// Moving past the last row makes any further Next return false.
        /// </summary>
        public void Close() { index = rows.Count; }
        public ColumnInfo[] GetMetadata() { return columns; }
        public int GetColumnCount() { return columns.Length; }
        /// <summary>
        /// The affected-row count is the number of rows that the operations returned.
        /// </summary>
        public int GetRowsAffected() { return rows.Count; }
        public void AddNextPageWatcher(INextPageWatcher watcher) { }

        public object GetValue(int colIndex)
        {
            return GetValue(colIndex, columns[colIndex].GetDataType());
        }

        public object GetValue(int colIndex, int dataType)
        {
            ExecutionContext2 row = rows[index];
            string name = columns[colIndex].GetColumnName();
            // A column whose name the row does not hold reads as null, not as an empty string.
            if (row.CountValues(name) == 0)
                return null;
            string text = row.GetValue(name);
            try
            {
                switch (dataType)
                {
                    case ColumnInfo.DATA_TYPE_BOOLEAN: return StringHelper.ParseBoolean(text, false);
                    case ColumnInfo.DATA_TYPE_INTEGER: return int.Parse(text, CultureInfo.InvariantCulture);
                    case ColumnInfo.DATA_TYPE_BIGINT: return long.Parse(text, CultureInfo.InvariantCulture);
                    case ColumnInfo.DATA_TYPE_DOUBLE: return double.Parse(text, CultureInfo.InvariantCulture);
                    case ColumnInfo.DATA_TYPE_DECIMAL: return decimal.Parse(text, CultureInfo.InvariantCulture);
                    case ColumnInfo.DATA_TYPE_DATE:
                    case ColumnInfo.DATA_TYPE_TIMESTAMP: return ParseDate(text);
                    default: return text;
                }
            }
            catch (FormatException)
            {
                // Only a FormatException falls back to the raw text, so an unparsable date such as
                // "soon" is returned as a string. Other parse exceptions, such as overflow, reach
                // the caller.
                return text;
            }
        }

        /// <summary>The service's dates ("Wed Oct 10 20:19:24 +0000 2018"), or any invariant date.</summary>
        private static object ParseDate(string text)
        {
            DateTime value;
            // The exact pattern reads the service form with its offset, so "Wed Oct 10 20:19:24
            // +0000 2018" becomes 20:19:24 UTC.
            if (DateTime.TryParseExact(text, "ddd MMM dd HH:mm:ss zzzz yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out value))
                return value;
            // Any other text is parsed with the invariant culture and adjusted to UTC, and a
            // failure here throws FormatException, which GetValue turns back into the text.
            return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
        }
    }

    /// <summary>The layers above the base of the chain pass each request on to the layer below.</summary>
    internal class ParameterizedDataAccess : ProxyIDataAccess
    {
        /// <summary>
        /// Requests pass unchanged to the next layer.
        /// </summary>
        public ParameterizedDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }
    }

    internal class FilterDataAccess : ProxyIDataAccess
    {
        /// <summary>
        /// Requests pass unchanged to the next layer.
        /// </summary>
        public FilterDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }
    }

    /// <summary>
    /// The expression layer of the enhanced-SQL chain (SupportEnhancedSQL): a SELECT with a join,
    /// GROUP BY, HAVING, DISTINCT, an aggregate or a computed or aliased item runs in memory (the
    /// engine's SqlMemoryQuery) over each table read below as SELECT * (one table with its WHERE).
    /// </summary>
    internal class ExpressionDataAccess : ProxyIDataAccess
    {
        public ExpressionDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }

        public override IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection parameters, int behavior)
        {
            // Enhanced queries are run in memory over the next layer rather than through
            // base.ExecuteQuery.
            if (SqlMemoryQuery.IsEnhanced(sqlQuery))
                return new SqlMemoryQuery(next, true, false).ExecuteQuery(sqlQuery, parameters, behavior);
            return base.ExecuteQuery(sqlQuery, parameters, behavior);
        }
    }

    internal class ResultDataAccess : ProxyIDataAccess
    {
        /// <summary>
        /// Requests pass unchanged to the next layer.
        /// </summary>
        public ResultDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) { }
    }
}

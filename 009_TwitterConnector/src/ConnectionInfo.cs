/*
 * Presents the schema scripts held by SchemaCatalog to the SQL engine as a single catalog and
 * schema. Keys ending in .RSD become tables and keys ending in .MIROREL become procedures, both
 * listed through Scripts, which filters keys by suffix and requested name and names each entry
 * through Display. Procedure parameters come from scanning each script's input elements with the
 * Input and Pair patterns, and descriptions come from the mirorel:info element. Functions
 * registered on the connection go into one FunctionResolver that every statement shares, and each
 * GetLogger call builds a FileLogger from the logfile and verbosity connection properties.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

using EvdeFen.Sql;

namespace Twitter.Connector
{
    /// <summary>
    /// The connection as the SQL engine sees it: the tables and procedures are the schema scripts
    /// of SchemaCatalog (NAME.RSD tables, NAME.MIROREL procedures), their columns and parameters
    /// the scripts' attr and input elements.
    /// </summary>
    internal partial class ConnectionInfo : IDataConnection
    {
        /// <summary>
        /// Every table and procedure is reported under this catalog and schema, whatever catalog
        /// and schema the caller passes in.
        /// </summary>
        private const string Catalog = "Twitter";
        private const string Schema = "Twitter";
        /// <summary>
        /// Captures the description of a mirorel:info element from its description or desc
        /// attribute, whichever comes first in the element; Description uses it.
        /// </summary>
        private static readonly Regex Title = new Regex("<mirorel:info\\s[^>]*?(?:description|desc)=\"([^\"]*)\"", RegexOptions.Singleline);
        /// <summary>
        /// Captures the attribute text of each input element, self-closing or not, for Pair to
        /// split.
        /// </summary>
        private static readonly Regex Input = new Regex("<input\\s([^>]*?)/?>", RegexOptions.Singleline);
        /// <summary>
        /// Splits attribute text into name="value" pairs; names may hold ':', '#' and '.', and
        /// values must be double-quoted.
        /// </summary>
        private static readonly Regex Pair = new Regex("([\\w:#.]+)\\s*=\\s*\"([^\"]*)\"", RegexOptions.Singleline);
        /// <summary>
        /// One resolver per connection, so functions registered once serve every statement run on
        /// it.
        /// </summary>
        private readonly FunctionResolver functions = new FunctionResolver();

        public string GetCatalogName() { return Catalog; }
        public string GetSchemaName() { return Schema; }

        public ODataProvider.ValueList<string> ListConnectionPropertyNames()
        {
            ODataProvider.ValueList<string> names = new ODataProvider.ValueList<string>();
            names.AddRange(PropertyNames());
            return names;
        }

        /// <summary>The columns of a table, from its schema script ("Tweets": TWEETS.RSD).</summary>
        public ColumnInfo[] GetColumns(string catalog, string schema, string table)
        {
            // The table name is turned straight into the catalog key, so "Tweets" is looked up as
            // "Tweets.RSD", and the columns are read from that script.
            return ColumnResolver.FromScript(SchemaCatalog.Instance().Lookup(table + ".RSD"), Catalog, Schema, table);
        }

        public TableInfo[] GetTables(string catalog, string schema, string table)
        {
            List<TableInfo> tables = new List<TableInfo>();
            // A null or empty table name lists every .RSD script, and any other name is matched
            // case-insensitively.
            foreach (string name in Scripts(".RSD", table))
                tables.Add(new TableInfo(Catalog, Schema, name, "TABLE", null, Description(name + ".RSD"), false, null));
            return tables.ToArray();
        }

        public TableInfo[] GetViews(string catalog, string schema, string view)
        {
            // Scripts define no views, so the list is always empty.
            return new TableInfo[0];
        }

        public SpInfo[] GetProcedures(string catalog, string schema, string procedure)
        {
            List<SpInfo> procedures = new List<SpInfo>();
            // A null or empty procedure name lists every .MIROREL script.
            foreach (string name in Scripts(".MIROREL", procedure))
                procedures.Add(new SpInfo(Catalog, Schema, name, "PROCEDURE", Description(name + ".MIROREL"), null));
            return procedures.ToArray();
        }

        /// <summary>The inputs of a procedure's script, in order; a name ending in '#' may repeat.</summary>
        public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
        {
            List<SpParameterInfo> parameters = new List<SpParameterInfo>();
            // With no procedure name, the inputs of all procedures are listed together, and their
            // ordinals run on across procedures because they come from parameters.Count.
            foreach (string name in Scripts(".MIROREL", procedure))
            {
                string script = SchemaCatalog.Instance().Lookup(name + ".MIROREL");
                foreach (Match m in Input.Matches(script))
                {
                    Dictionary<string, string> a = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    // The pairs are kept case-insensitively, and a repeated attribute keeps its
                    // last value.
                    foreach (Match p in Pair.Matches(m.Groups[1].Value))
                        a[p.Groups[1].Value] = p.Groups[2].Value;
                    string input;
                    // An input element without a name attribute yields no parameter.
                    if (!a.TryGetValue("name", out input))
                        continue;
                    string value;
                    // required is true only when the attribute is present and parses as true; a
                    // missing or unparsable value counts as false.
                    bool required = a.TryGetValue("required", out value) && StringHelper.ParseBoolean(value, false);
                    string description = a.TryGetValue("desc", out value) || a.TryGetValue("description", out value) ? value : "";
                    // Every parameter is reported as a VARCHAR of 2000, nullable exactly when it
                    // is not required, with the full name "procedure.input", for example
                    // "SearchTweets.query".
                    parameters.Add(new SpParameterInfo(parameters.Count + 1, name + "." + input, Catalog, Schema, name, input, 1,
                        ColumnInfo.DATA_TYPE_VARCHAR, 2000, 0, !required, required, "string", description, null));
                }
            }
            return parameters.ToArray();
        }

        /// <summary>The provider's options, as TwitterProviderSetup configures them.</summary>
        public object GetDbOption(DbOptions option)
        {
            // Options come from the shared default builder rather than from this connection's
            // properties.
            return TwitterProviderSetup.DefaultOptionBuilder.GetConfigAsObject(option);
        }

        public void RegisterFunction(IFunction function)
        {
            // A later function with the same name, compared case-insensitively, replaces the
            // earlier one.
            functions.Register(function);
        }

        public IFunctionResolver GetFunctionResolver(SqlStatement statement)
        {
            // The statement is not consulted, and the same resolver is returned for every
            // statement.
            return functions;
        }

        public ILogger GetLogger()
        {
            // A new logger is built on each call from the current logfile and verbosity
            // properties, with 1 passed to StringHelper.ToInt as its fallback.
            return new FileLogger(GetConnectionProperty("logfile"), StringHelper.ToInt(GetConnectionProperty("verbosity"), 1));
        }

        /// <summary>The script names with a suffix, in their stored form without it, matching a name (null: all).</summary>
        private static IEnumerable<string> Scripts(string suffix, string name)
        {
            // Keys are read afresh from the catalog on each enumeration, and the work runs lazily
            // as the caller iterates.
            foreach (string key in SchemaCatalog.Instance().GetKeys())
            {
                // The suffix match is case-sensitive, so only keys ending exactly in ".RSD" or
                // ".MIROREL" count.
                if (!key.EndsWith(suffix, StringComparison.Ordinal))
                    continue;
                // The suffix is cut off, so "TWEETS.RSD" gives "TWEETS".
                string bare = key.Substring(0, key.Length - suffix.Length);
                if (string.IsNullOrEmpty(name) || string.Equals(bare, name, StringComparison.OrdinalIgnoreCase))
                    yield return Display(SchemaCatalog.Instance().Lookup(key), bare);
            }
        }

        /// <summary>The name as the script's title writes it ("Tweets"), else as stored.</summary>
        private static string Display(string script, string bare)
        {
            // A null script is treated as empty, so the stored name is returned.
            Match m = Regex.Match(script ?? "", "<mirorel:info\\s[^>]*?title=\"([^\"]*)\"");
            // The title is used only when it equals the stored name case-insensitively, for
            // example title "Tweets" for key "TWEETS" gives "Tweets", while a title that differs
            // in spelling leaves "TWEETS".
            return m.Success && string.Equals(m.Groups[1].Value, bare, StringComparison.OrdinalIgnoreCase) ? m.Groups[1].Value : bare;
        }

        private static string Description(string key)
        {
            // A missing script or a mirorel:info element without a description yields "".
            Match m = Title.Match(SchemaCatalog.Instance().Lookup(key) ?? "");
            return m.Success ? m.Groups[1].Value : "";
        }

        /// <summary>Functions registered on the connection, found by name.</summary>
        private sealed class FunctionResolver : IFunctionResolver
        {
            private readonly Dictionary<string, IFunction> registered = new Dictionary<string, IFunction>(StringComparer.OrdinalIgnoreCase);

            public IFunction ResolveFunction(SqlFormulaColumn formula)
            {
                // A formula is resolved by its column name against the registered functions.
                return GetRegisteredFunction(formula.GetColumnName(), 0);
            }

            public IFunction GetRegisteredFunction(string name, int searchOptions)
            {
                IFunction function;
                // searchOptions is ignored, and a null or unregistered name yields null.
                return name != null && registered.TryGetValue(name, out function) ? function : null;
            }

            public void Register(IFunction function)
            {
                registered[function.GetName()] = function;
            }

            public bool IsServerSideFunction(string tableName, SqlFormulaColumn formula)
            {
                // No formula is reported as server-side.
                return false;
            }
        }

        /// <summary>The engine's log, written to the Logfile setting up to the Verbosity level.</summary>
        private sealed class FileLogger : ILogger
        {
            private readonly string file;
            private readonly int verbosity;

            public FileLogger(string file, int verbosity)
            {
                this.file = file;
                this.verbosity = verbosity;
            }

            public void Log(int logLevel, string code, string message)
            {
                // Only messages at or below the verbosity are written, so with verbosity 1 levels
                // 0 and 1 pass and level 2 is dropped.
                if (logLevel <= verbosity)
                    Logger.Get(file).Log(logLevel, code + ": " + message);
            }

            public void Log(int logLevel, string code, byte[] message)
            {
                // Byte messages are decoded as UTF-8 and then take the same level check as text.
                Log(logLevel, code, System.Text.Encoding.UTF8.GetString(message));
            }

            public void Log(int logLevel, string code, byte[] message, int offset, int length)
            {
                Log(logLevel, code, System.Text.Encoding.UTF8.GetString(message, offset, length));
            }

            public void Log(int logLevel, string code, string format, string[] args)
            {
                // The arguments are formatted with the invariant culture before the level check,
                // so formatting happens even for messages that are then dropped.
                Log(logLevel, code, string.Format(System.Globalization.CultureInfo.InvariantCulture, format, (object[])args));
            }

            public void LogException(int level, string code, Exception ex)
            {
                // The exception is logged as ex.ToString(), which includes its type, message and
                // stack trace.
                Log(level, code, ex.ToString());
            }
        }
    }
}

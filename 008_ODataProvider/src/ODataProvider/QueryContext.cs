/*
 * Holds process-wide evaluation settings and logging state, plus the per-query data handed to the
 * engine as a ConditionWriter. Initialize must run before SettingsFor, IsLogging or WriteLog are
 * of use. It fills the two static EvaluationOptions only once, but it recomputes the log file on
 * every call. Each instance carries the parameters, analyzer, parameter mode and implied table for
 * one query, and FindParameter resolves parameter references against them.
 */
namespace ODataProvider {
    using System;
    using EvdeFen.Sql;
    using System.Globalization;

    class QueryContext : ConditionWriter {

        private static EvaluationOptions format;
        private static EvaluationOptions secondaryFormat;
        private static String logFile = null;
        private static int minVerbosity = 5;

        private QueryParameterCollection parameters;
        private PushdownAnalyzer analyzer;
        private int paramsType;
        private SqlTable impliedTable;

        /// <summary>
        /// Passing true selects the primary options and false the secondary ones; both stay null
        /// until Initialize has run.
        /// </summary>
        public static EvaluationOptions SettingsFor(bool primary) {
            EvaluationOptions result = primary ? format : secondaryFormat;
            return result;
        }

        public static void Initialize(IDataConnection conn) {
            initResultFormat(conn);
            initLogging(conn);
        }

        private static void initResultFormat(IDataConnection conn) {
            // Because of this guard, the first connection's settings stay in effect for every
            // later connection.
            if (format != null) return; // to avoid calling this over and over

            // A SharePointConnection2 supplies both option sets. Any other connection gets two
            // fresh sets built the same way, from the current culture and two boolean connection
            // properties.
            if (conn is SharePointConnection2) {
                format = ((SharePointConnection2)conn).GetPrimaryCache();
                secondaryFormat = ((SharePointConnection2)conn).GetSecondaryCache();
            }
            else {
                CultureInfo culture = CultureInfo.CurrentCulture;
                CultureInfo secondaryCulture = culture;
                format = EvaluationOptions.ValueConverter.W();
                format.G(false);
                format.JJ(culture);
                format.h(getConnectionBooleanProperty(conn, "replaceinvaliddateswithnull"));
                format.e(getConnectionBooleanProperty(conn, "convertdatetimetogmt"));
                secondaryFormat = EvaluationOptions.ValueConverter.W();
                secondaryFormat.G(false);
                secondaryFormat.JJ(secondaryCulture);
                secondaryFormat.h(getConnectionBooleanProperty(conn, "replaceinvaliddateswithnull"));
                secondaryFormat.e(getConnectionBooleanProperty(conn, "convertdatetimetogmt"));
            }
        }

        private static void initLogging(IDataConnection conn) {
            int verbosity = conn is SharePointConnection2 ? ((SharePointConnection2)conn).GetVerbosity() : getIntConnectionProperty(conn, "Verbosity");

            String logfile = conn.GetConnectionProperty("logfile");
            logfile = string.IsNullOrEmpty(logfile) ? null : logfile;

            // Verbosity 4 disables logging even when a log file is set; verbosity 5 or more
            // together with a non-empty logfile property enables it.
            logFile = verbosity >= minVerbosity ? logfile : null;
        }


        public static bool IsLogging() {
            bool result = logFile != null;
            return result;
        }

        public static void WriteLog(String message, int level) {
            if (!IsLogging()) return;
            Logger.V(logFile).a(level, message);
        }

        public static void Log(String message) {
            WriteLog(message, 6);
        }

        /// <summary>
        /// Type code 17 sets Js(2) and type code 5 sets Js(1); 6 and every other code leave the
        /// value as it is.
        /// </summary>
        public static void ApplyDateKind(DateTimeParser value, int type) {
            if (type == 6) return;
            if (type == 17) {
                value.Js(2);
                return;
            }
            if (type == 5) {
                value.Js(1);
                return;
            }
        }

        private static bool getConnectionBooleanProperty(IDataConnection conn, String name) {
            // Any failure reading or parsing the property counts as false.
            try {
                return StringHelper.ToBool(conn.GetConnectionProperty(name), false);
            } catch (System.Exception) {
                return false;
            }
        }

        private static int getIntConnectionProperty(IDataConnection conn, String name) {
            // Any failure yields 0, which is below the logging threshold.
            try {
                return StringHelper.ToInt(conn.GetConnectionProperty(name), 0);
            } catch (System.Exception) {
                return 0;
            }
        }

        public QueryContext(QueryParameterCollection parameters, int paramsType, SqlTable impliedTable, PushdownAnalyzer analyzer) {
            this.analyzer = analyzer;
            this.parameters = parameters;
            this.paramsType = paramsType;
            this.impliedTable = impliedTable;
        }

        public PushdownAnalyzer GetOptions() {
            PushdownAnalyzer result = analyzer;
            return result;
        }

        public QueryParameterCollection GetParameters() {
            QueryParameterCollection result = parameters;
            return result;
        }

        /// <summary>
        /// Returns the parameter mode that the constructor received as paramsType.
        /// </summary>
        public int GetRowIndex() {
            int result = paramsType;
            return result;
        }

        public SqlTable GetTable() {
            SqlTable result = impliedTable;
            return result;
        }

        public QueryParameter FindParameter(string name) {
            QueryParameterCollection all = GetParameters();
            // With no parameters at all, a mode accepted by ConnectionModes.a gets a placeholder
            // parameter of type code 16 with value "0"; any other mode throws.
            if (all == null || all.Count == 0) {
                if (!ConnectionModes.a(paramsType))
                    throw new System.Exception("Parameters not assigned");
                return new QueryParameter(name, 16, "0");
            }
            // A leading '@' is always stripped, and a leading '?' only when more characters
            // follow; the same is done to each stored name. So "@id" can match a parameter named
            // "?id" or "id". An empty name makes name[0] throw.
            if (name[0] == '@' || (name[0] == '?' && name.Length > 1))
                name = TextHelper.Substring(name, 1);
            foreach (QueryParameter parameter in all) {
                string parameterName = parameter.GetName();
                if (parameterName[0] == '@' || (parameterName[0] == '?' && parameterName.Length > 1))
                    parameterName = TextHelper.Substring(parameterName, 1);
                if (AliasHelper.Y(name, parameterName))
                    return parameter;
            }
            // Reached only when no stored name matches under AliasHelper.Y.
            throw new System.Exception("Parameter '" + name + "' not found");
        }
    }
}

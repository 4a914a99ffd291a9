/*
 * Writes SQL activity to a delimited text file instead of a database. A CREATE TABLE statement
 * writes a header line of its column names, and a prepared INSERT writes a line of its parameter
 * values. Connect must run first to open the file and fix the delimiter, and Disconnect closes it.
 * Transaction, catalog, schema, table, view and procedure calls go to the next layer when one
 * exists, and otherwise return defaults or empty arrays.
 */
using System.IO;
using EvdeFen.Sql;

namespace ODataProvider {
    internal class LoggingDataAccess : IDataAccess {
        private SharePointConnection2 connection;
        private IDataAccess next;
        /// <summary>
        /// Set by PrepareQuery only when there is no next layer; while set, it is the statement
        /// ExecuteQuery inspects, whatever query that call receives.
        /// </summary>
        private SQLQuery preparedQuery;
        private string delimiter;
        /// <summary>
        /// Static, so file creation and every open, write and close across all instances share one
        /// lock, while each instance keeps its own writer.
        /// </summary>
        private static readonly object syncRoot = new object();
        private StringDictionary<string, BindingContext> bindings = new StringDictionary<string, BindingContext>();
        private TextWriter writer = null;

        public LoggingDataAccess(IDataConnection connection, IDataAccess next) {
            this.connection = (SharePointConnection2) connection;
            this.next = next;
        }

        public DbOption GetDbOption() {
            DbOption option = connection.GetDbOptionBuilder();
            return option;
        }

        public bool GetAutoCommit() {
            bool autoCommit;
            if (next != null) {
                autoCommit = next.GetAutoCommit();
            } else {
                autoCommit = true;
            }

            return autoCommit;
        }

        public void SetAutoCommit(bool autoCommit) {
            if (next != null) {
                next.SetAutoCommit(autoCommit);
            }
        }

        public void BeginTransaction() {
            if (next != null) {
                next.BeginTransaction();
            }
        }

        public void CommitTransaction() {
            if (next != null) {
                next.CommitTransaction();
            }
        }

        public void RollbackTransaction() {
            if (next != null) {
                next.RollbackTransaction();
            }
        }

        public int GetIsolationLevel() {
            int level;
            if (next != null) {
                level = next.GetIsolationLevel();
            } else {
                level = 0;
            }

            return level;
        }

        public void SetIsolationLevel(int level) {
            if (next != null) {
                next.SetIsolationLevel(level);
            }
        }

        public void Reset() {
        }

        public CatalogInfo[] GetCatalogs() {
            CatalogInfo[] catalogs;
            if (next != null) {
                catalogs = next.GetCatalogs();
            } else {
                catalogs = new CatalogInfo[0];
            }

            return catalogs;
        }

        public SchemaInfo[] GetSchemas(string catalog) {
            SchemaInfo[] schemas;
            if (next != null) {
                schemas = next.GetSchemas(catalog);
            } else {
                schemas = new SchemaInfo[0];
            }

            return schemas;
        }

        public TableInfo[] GetTables(string catalog, string schema, string table) {
            TableInfo[] tables;
            if (next != null) {
                tables = next.GetTables(catalog, schema, table);
            } else {
                tables = new TableInfo[0];
            }

            return tables;
        }

        public TableInfo[] GetViews(string catalog, string schema, string view) {
            TableInfo[] views;
            if (next != null) {
                views = next.GetViews(catalog, schema, view);
            } else {
                views = new TableInfo[0];
            }

            return views;
        }

        /// <summary>
        /// Always empty, without asking the next layer, unlike most of the other metadata calls.
        /// </summary>
        public ColumnInfo[] GetColumns(string catalog, string schema, string table) {
            ColumnInfo[] columns = new ColumnInfo[0];
            return columns;
        }

        public IndexInfo[] GetIndexes(string catalog, string schema, string table) {
            IndexInfo[] indexes = new IndexInfo[0];
            return indexes;
        }

        public SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
            SpInfo[] procedures;
            if (next != null) {
                procedures = next.GetProcedures(catalog, schema, procedure);
            } else {
                procedures = new SpInfo[0];
            }

            return procedures;
        }

        public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
            SpParameterInfo[] parameters;
            if (next != null) {
                parameters = next.GetProcedureParameters(catalog, schema, procedure);
            } else {
                parameters = new SpParameterInfo[0];
            }

            return parameters;
        }

        /// <summary>
        /// With a next layer the call is forwarded and nothing is stored, so preparedQuery stays
        /// null.
        /// </summary>
        public IResultSet PrepareQuery(SQLQuery query) {
            IResultSet result;
            if (next != null) {
                result = next.PrepareQuery(query);
            } else {
                preparedQuery = query;
                result = null;
            }

            return result;
        }

        /// <summary>
        /// Only CREATE TABLE statements and prepared INSERT statements produce output; anything
        /// else is accepted silently, and ResultSetOperation(1) is returned in every case.
        /// </summary>
        public IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int options) {
            SqlParser parser = preparedQuery == null? query.GetQuery() : preparedQuery.GetQuery();
            IResultSet result;
            if (parser.GetCreateTable() != null) {
                WriteHeader(parser.GetCreateTable());
            } else if (parser.GetInsert() != null) {
                // An unprepared INSERT writes nothing; a prepared one writes the parameter values
                // passed to this call.
                if (preparedQuery != null) {
                    WriteRow(parameters);
                }
            }

            result = new ResultSetOperation(1);
            return result;
        }

        public void TestConnection() {
        }

        /// <summary>
        /// Takes the target path from the filename property, falling back to _connection when that
        /// is null or empty. It creates the path under the shared lock when needed, opens the
        /// writer, then resolves the delimiter.
        /// </summary>
        public void Connect() {
            string fileName = connection.GetConnectionProperty("filename");
            if (StringHelper.IsNullOrEmpty(fileName)) {
                fileName = connection.GetConnectionProperty("_connection");
            }

            lock (syncRoot) {
                PathInfo path = new PathInfo(fileName);
                if (path.ShouldCreate()) {
                    path.Create();
                }
            }

            OpenWriter(fileName);
            // Delimiter names match without case: Tab gives a tab character, semicolon gives ;,
            // comma or an empty value gives a comma, and any other text, such as |, is used
            // literally.
            string separator = connection.GetConnectionProperty("delimiter");
            if (StringHelper.IsNullOrEmpty(separator)) {
                separator = ",";
            }

            if (TextHelper.EqualsIgnoreCase(separator, "tab")) {
                separator = "\t";
            }

            if (TextHelper.EqualsIgnoreCase(separator, "semicolon")) {
                separator = ";";
            }

            if (TextHelper.EqualsIgnoreCase(separator, "comma")) {
                separator = ",";
            }

            delimiter = separator;
        }

        public void Disconnect() {
            this.CloseWriter();
        }

        public IDataAccess GetNext() {
            IDataAccess access = next;
            return access;
        }

        /// <summary>
        /// Collects the CREATE TABLE column names in definition order into one row and writes it as
        /// delimited text without flushing.
        /// </summary>
        private void WriteHeader(SqlCreateTableStatement statement) {
            SqlCollection<SqlColumnDefinition> definitions = statement.GetColumnDefinitions();
            EventQueue names = new EventQueue();
            for (int index = 0; index < definitions.Size(); index++) {
                SqlColumnDefinition definition = definitions.Get(index);
                names.Add(definition.ColumnName);
            }

            EventQueue rows = new EventQueue();
            rows.Add(names);
            string text = StringHelper.ToDelimitedText(rows, delimiter, false);
            Write(text, false);
        }

        /// <summary>
        /// Writes the original values of all parameters, in collection order, as one delimited row;
        /// the returned count is always 1.
        /// </summary>
        private int WriteRow(QueryParameterCollection parameters) {
            EventQueue values = new EventQueue();
            for (int index = 0; index < parameters.Size(); index++) {
                values.Add(parameters.Get(index).GetOriginalValue());
            }

            EventQueue rows = new EventQueue();
            rows.Add(values);
            string text = StringHelper.ToDelimitedText(rows, delimiter, false);
            Write(text, false);
            int written = 1;
            return written;
        }

        /// <summary>
        /// Opens in append mode with UTF-8, so existing content is kept; a second Connect on the
        /// same instance keeps the first writer.
        /// </summary>
        private void OpenWriter(string fileName) {
            lock (syncRoot) {
                if (writer == null) {
                    writer = new StreamWriter(fileName, true, System.Text.Encoding.UTF8);
                }
            }
        }

        /// <summary>
        /// Text is dropped when no writer is open, that is before Connect or after Disconnect;
        /// without flush it stays buffered until the writer flushes or closes.
        /// </summary>
        private void Write(string text, bool flush) {
            lock (syncRoot) {
                if (writer != null && text != null) {
                    writer.Write(text);
                    if (flush) {
                        writer.Flush();
                    }
                }
            }
        }

        /// <summary>
        /// Clears the field after closing, so a later Connect opens a new writer and Write ignores
        /// text until then.
        /// </summary>
        private void CloseWriter() {
            lock (syncRoot) {
                if (writer != null) {
                    writer.Close();
                }

                writer = null;
            }
        }
    }
}

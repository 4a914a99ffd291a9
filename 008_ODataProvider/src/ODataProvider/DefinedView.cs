/*
 * Supplies views defined in a file: a nested reader pulls view names and query texts from the
 * file, and the view source uses them to list names, give a view's columns and replace table
 * references with the view's query. The file is read lazily by EnsureLoaded, on the first call of
 * any public method. Names and queries are parallel arrays, so an index found in one selects the
 * other. A view's columns come from running its query and reading the result metadata, and are
 * cached per view.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider {
    internal abstract class ViewSource {
        public static readonly string TablesKind = "TABLES";
        public static readonly string ViewsKind = "VIEWS";
        public abstract string[] GetNames(string kind);
        public abstract ColumnInfo[] GetColumnsFor(string name);
        public abstract SqlTable ExpandTable(SqlTable table);
    }

    internal sealed class DefinedView : ViewSource {
        private string[] viewNames;
        private string[] viewQueries;
        /// <summary>
        /// Columns per view, indexed like viewNames; each entry stays null until that view's
        /// columns are first loaded.
        /// </summary>
        private ColumnInfo[][] columnCache;
        private SharePointConnection2 connection;
        private string definitionsFile;

        public DefinedView(SharePointConnection2 connection, string definitionsFile) {
            this.connection = connection;
            this.definitionsFile = definitionsFile;
        }

        /// <summary>
        /// Returns every defined name whatever kind is asked for, and returns the field itself, not
        /// a copy.
        /// </summary>
        public override string[] GetNames(string kind) {
            EnsureLoaded();
            return viewNames;
        }

        public override ColumnInfo[] GetColumnsFor(string name) {
            EnsureLoaded();
            ColumnInfo[] columns, result;
            if (StringHelper.IsNullOrEmpty(name)) {
                result = null;
            } else {
                int index = StringHelper.IndexOfIgnoreCase(viewNames, name);
                if (index < 0) {
                    result = null;
                } else {
                    if (columnCache == null) {
                        columnCache = new ColumnInfo[viewNames.Length][];
                    }

                    columns = columnCache[index];
                    if (columns == null) {
                        columns = LoadColumns(viewQueries[index]);
                        columnCache[index] = columns;
                    }

                    result = columns;
                }
            }

            return result;
        }

        /// <summary>
        /// A table whose name matches a view becomes a nested-query table whose select is the
        /// freshly parsed view query. It keeps the original's catalog, schema, alias, joins,
        /// table-valued function and cross apply; a table Orders matching a view gets the name
        /// NESTED_QUERY plus Orders.
        /// </summary>
        public override SqlTable ExpandTable(SqlTable table) {
            EnsureLoaded();
            int index = StringHelper.IndexOfIgnoreCase(viewNames, table.GetName());
            if (index < 0) {
                // Unmatched tables come back as the same object, which ViewAwareDataAccess relies
                // on to detect that nothing was expanded.
                return table;
            }

            string query = viewQueries[index];
            SqlParser parser = ParseViewQuery(query);
            var expanded = new SqlTable(table.GetCatalog(), table.GetSchema(), "NESTED_QUERY" + table.GetName(),
                table.GetAlias(), table.GetJoin(), table.GetNestedJoin(), parser.GetSelect(),
                table.GetTableValueFunction(), table.GetCrossApply());
            return expanded;
        }

        /// <summary>
        /// Prepares and runs the view query only to read its column metadata, which is taken before
        /// the finally block closes the result and then the command. A parse failure throws before
        /// any command exists, so nothing is closed.
        /// </summary>
        private ColumnInfo[] LoadColumns(string query) {
            IResultSet result = null;
            CachedCommand command = null;
            try {
                SqlParser parser = ParseViewQuery(query);
                command = new CachedCommand();
                command.SetConnection(connection);
                command.SetQuery(parser);
                command.SetCommandType(1);
                command.Prepare();
                command.SetFetchMode(2);
                result = command.Execute(new QueryParameterCollection());
                return result.GetMetadata();
            } finally {
                if (result != null) {
                    result.Close();
                }

                if (command != null) {
                    command.Close();
                }
            }
        }

        /// <summary>
        /// Loads names and queries on first use only; if reading throws, viewNames stays null and
        /// the next call tries again.
        /// </summary>
        private void EnsureLoaded() {
            if (viewNames == null) {
                DefinitionReader reader = new DefinitionReader();
                reader.ReadSource(definitionsFile);
                viewNames = reader.GetNames();
                viewQueries = reader.GetDefinitions();
            }
        }

        /// <summary>
        /// Rejects a null query, a query that failed to parse and a query without a select, each
        /// with a CompileException naming the view definition.
        /// </summary>
        private SqlParser ParseViewQuery(string query) {
            if (query == null) {
                throw new CompileException("ViewDefinition", "The defined query is null. ");
            }

            SqlParser parser = SqlParser.Parse(query);
            if (parser.failedParseException != null) {
                throw new CompileException("ViewDefinition",
                    "Invalid view query. Query:" + parser.GetOriginal() + ", Error:" + StringHelper.GetExceptionMessage(parser.failedParseException));
            }

            if (parser.GetSelect() == null) {
                throw new CompileException("ViewDefinition", "The view query must be a select query. Query:" + parser.GetOriginal() + ". ");
            }

            return parser;
        }

        /// <summary>
        /// Reads the definitions file as nested elements. The closing name of each second-level
        /// element becomes a view name, and the text of its third-level child named query, compared
        /// without case, becomes that view's query.
        /// </summary>
        internal sealed class DefinitionReader : IEventHandler, ITextSink {
            private TextDecoder decoder;
            private JsonTokenReader parser;
            private ValueList<string> names;
            private ValueList<string> definitions;
            private string currentQuery;
            /// <summary>
            /// Raised on each element start and lowered after its end is handled, so EndElement
            /// switches on the level of the element that is closing.
            /// </summary>
            private int depth = 0;
            private CamlStringBuilder text = new CamlStringBuilder();

            public DefinitionReader() {
                this.decoder = new TextDecoder("utf-8", (ITextSink)this);
            }

            public void ReadSource(string fileName) {
                // The token reader is created and configured once and reused across calls, while
                // the name lists and depth are reset on every read.
                if (parser == null) {
                    parser = new JsonTokenReader((IEventHandler)this);
                    parser.Configure("StringProcessingOptions=3");
                }

                if (this.decoder == null) {
                    this.decoder = new TextDecoder("utf-8", (ITextSink)this);
                }

                depth = 0;
                names = new ValueList<string>();
                this.definitions = new ValueList<string>();
                FileSource source = null;
                try {
                    source = new FileSource(fileName);
                    byte[] buffer = new byte[1024];
                    try {
                        int count;
                        // Decoded characters return through OnCharacters to the token reader,
                        // which raises the element callbacks; any exception in that chain, not
                        // only a read error, becomes this CompileException.
                        while ((count = source.Read(buffer, 0, 1024)) > 0) {
                            this.decoder.Write(buffer, 0, count);
                        }
                    } catch (Exception) {
                        throw new CompileException("DefinedViewsDefinition", "Unable to read from the file.");
                    }
                } finally {
                    if (source != null) {
                        source.Close();
                    }
                }
            }

            public string[] GetNames() {
                string[] result;
                if (names == null) {
                    result = new string[0];
                } else {
                    result = (string[])names.ToArray(typeof(string));
                }

                return result;
            }

            public string[] GetDefinitions() {
                string[] result;
                if (this.definitions == null) {
                    result = new string[0];
                } else {
                    result = (string[])this.definitions.ToArray(typeof(string));
                }

                return result;
            }

            /// <summary>
            /// Only text directly at the third level is collected; OnStartElement clears the
            /// buffer, so each element's text starts empty.
            /// </summary>
            public void AppendText(string value) {
                if (depth == 3) {
                    text.Append(value);
                }
            }

            public void EndElement(string name) {
                switch (depth) {
                case 3:
                    if (StringHelper.EqualsIgnoreCase("query", name)) {
                        currentQuery = text.ToString();
                        text.SetLength(0);
                    }

                    break;
                case 2:
                    names.Add(name);
                    this.definitions.Add(currentQuery);
                    break;
                }

                depth--;
            }

            public void OnWarning(int code, string message) {
            }

            public void OnDoctype(string value) {
            }

            public void OnEntity(string name) {
            }

            public void OnStartElement(string name) {
                depth++;
                text.SetLength(0);
            }

            public void OnCharacters(char[] buffer, int offset, int count) {
                if (parser != null) {
                    parser.Parse(buffer, offset, count);
                }
            }
        }
    }
}

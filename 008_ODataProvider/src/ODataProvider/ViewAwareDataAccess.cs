/*
 * Layers defined views over the next data access. View listings combine the names from every
 * registered view source with the next layer's views. Column lookups for a view come from the
 * first source that knows the name, and queries are rewritten so that view references become
 * nested queries before they run. Sources are added through AddSource and asked in the order
 * added; anything no source resolves goes to the next layer.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider {
    internal class ViewAwareDataAccess : ProxyIDataAccess {
        private SharePointConnection2 connection;
        private ValueList<ViewSource> sources;

        public ViewAwareDataAccess(SharePointConnection2 connection, IDataAccess next): base(connection, next) {
            this.connection = connection;
            sources = new ValueList<ViewSource>();
        }

        public void AddSource(ViewSource source) {
            sources.Add(source);
        }

        /// <summary>
        /// Defers to the next layer when the caller gives a catalog or schema that differs from the
        /// connection's, or gives no table name; a null catalog or schema counts as a match.
        /// </summary>
        public override ColumnInfo[] GetColumns(string catalog, string schema, string table) {
            string catalogName = connection.GetCatalogName();
            string schemaName = connection.GetSchemaName();
            if ((catalog != null && !StringHelper.EqualsIgnoreCase(catalog, catalogName)) || (schema != null && !StringHelper.EqualsIgnoreCase(schema, schemaName)) || StringHelper.IsNullOrEmpty(table)) {
                return _next.GetColumns(catalog, schema, table);
            }

            string viewName = table;
            ColumnInfo[] columns = null;
            foreach (ViewSource source in sources) {
                string[] names = source.GetNames(ViewSource.ViewsKind);
                int index = StringHelper.IndexOfIgnoreCase(names, viewName);
                if (index >= 0) {
                    // Takes the spelling stored in the source, so a request for ORDERS of a view
                    // defined as Orders reports the table name Orders.
                    viewName = names[index];
                    columns = source.GetColumnsFor(viewName);
                    break;
                }
            }

            if (columns != null) {
                // Rebuilds each column with the connection's catalog name and the view name,
                // writing back into the array the source returned; for DefinedView that array is
                // its column cache, so the rebuilt columns stay there.
                for (int position = 0; position < columns.Length; position++) {
                    ColumnInfo column = columns[position];
                    columns[position] = ColumnInfo.CreateFrom(column, column.GetOrdinal(), catalogName, catalogName, viewName, viewName, column.GetColumnAlias(), column.GetColumnAlias(),
                        column.GetDataType(), column.GetBinaryDataType(), column.GetColumnSize(), column.GetPrecision(), column.GetScale(),
                        column.GetIsDbGenerated(), column.GetIsOwnedByDB(), column.GetIsHidden(), column.GetIsNullable(), column.GetIsReadonly(),
                        column.GetIsKey(), column.GetIsAutoIncrement(), column.GetDescription(), column.GetReference());
                }

                return columns;
            }

            return _next.GetColumns(catalog, schema, table);
        }

        /// <summary>
        /// Source views come first, under the connection's catalog and schema and filtered by name
        /// when view is given, whatever catalog and schema are asked for; the next layer's views
        /// follow.
        /// </summary>
        public override TableInfo[] GetViews(string catalog, string schema, string view) {
            TableInfoList views = new TableInfoList();
            string catalogName = connection.GetCatalogName();
            string schemaName = connection.GetSchemaName();
            if (sources != null) {
                for (int index = 0; index < sources.Count; index++) {
                    ViewSource source = sources.Get(index);
                    string[] names = source.GetNames(ViewSource.ViewsKind);
                    foreach (string name in names) {
                        if (!(view != null && !StringHelper.EqualsIgnoreCase(view, name))) {
                            views.Add(new TableInfo(catalogName, schemaName, name, "VIEW", null, null, false, null));
                        }
                    }
                }
            }

            if (_next != null) {
                views.AddRange(_next.GetViews(catalog, schema, view));
            }

            return views.ToArray();
        }

        public override IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int options) {
            // When any view was expanded, the rewritten query runs on a new command with the
            // parameters passed in.
            bool modified = new ViewExpansionModifier().Apply(sources, query.GetQuery());
            // The new command gets the parsed query that Apply changed in place, and options is
            // not passed on.
            if (modified) {
                var command = new CachedCommand();
                command.SetConnection(connection);
                command.SetQuery(query.GetQuery());
                command.SetCommandType(1);
                command.Prepare();
                return command.Execute(parameters);
            }

            return base.ExecuteQuery(query, parameters, options);
        }

        internal sealed class ViewExpansionModifier : SqlModifier {
            private ValueList<ViewSource> sources;

            public bool Apply(ValueList<ViewSource> sources, SqlParser parser) {
                this.sources = sources;
                return Modify(parser);
            }

            protected override SqlTable Visit(SqlTable table) {
                // Nested join and nested query tables are visited further; all others are
                // offered to every source for expansion.
                if (!(table.IsNestedJoinTable() || table.IsNestedQueryTable())) {
                    SqlTable expanded = table;
                    // Each source receives what the previous one returned, so a table can be
                    // expanded by more than one source, in the order they were added.
                    foreach (ViewSource source in sources) {
                        expanded = source.ExpandTable(expanded);
                    }

                    return expanded;
                }

                return base.Visit(table);
            }

            protected override SqlColumn Visit(SqlColumn column) {
                // Gives an unqualified column the statement's table. A wildcard becomes a wildcard
                // over that table as it stands; any other column is rebound only when some source
                // expanded the table, which is detected by reference inequality.
                if (column is SqlGeneralColumn && column.GetTable() == null) {
                    var table = _statement.GetTable();
                    if (table != null) {
                        if (column is SqlWildcardColumn) {
                            SqlColumn wildcard = new SqlWildcardColumn(table);
                            return wildcard;
                        }

                        var original = table;
                        foreach (ViewSource source in sources) {
                            table = source.ExpandTable(table);
                        }

                        if (original != table) {
                            SqlColumn replaced = new SqlGeneralColumn(table, column.GetColumnName(), column.GetAlias(), column.GetValueExpr(),
                                column.HasAlias());
                            return replaced;
                        }
                    }
                }

                return base.Visit(column);
            }
        }
    }
}

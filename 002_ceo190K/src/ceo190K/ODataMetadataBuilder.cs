/*
 * Turns an OData service's metadata into column description rows, one published output row per
 * column, for a single table or for every entity set. Run initializes the builder and calls p. p
 * reads connection settings, fills the Input attributes and runs an ODataMetadataOperation through
 * RunAndPublish. It then builds two lookup maps: href segment to table name, and table name to
 * real name. Next it takes one of three table paths (all sets, one entity type, or one named set)
 * and optionally adds a view per navigation property. Every column passes through WriteColumn,
 * which reads the shared lookup maps and the lastEntityName field. usedColumnNames keeps names
 * unique within a table or view and must be cleared between them.
 */
namespace ceo190K {
    using EvdeFen.Sql;
    using System;

    internal class ODataMetadataBuilder : ODataRequestBuilder, IOperation {
        /// <summary>
        /// Initialize runs before p, and both receive the same context.
        /// </summary>
        public void Run(OperationContext connection) {
            this.Initialize(connection);
            p(connection);
        }

        /// <summary>
        /// The order of steps matters here. Input attributes must be set before RunAndPublish, the
        /// lookup maps must be filled before any column is written, and SetPositional is applied
        /// before the first WriteColumn call.
        /// </summary>
        public void p(OperationContext connection) {
            tableName = connection.GetInput("tablename");
            // When no entity set name is preset, the tablename input is used as the entity set
            // name.
            if (entitySetName.Equals("")) {
                entitySetName = tableName;
            }

            resultColumns.Clear();
            bool allowResourceUrl = Connection.BoolProperty("AllowResourceUrl", false);
            // The property is read only while the flag is still true, so a builder whose flag is
            // already false stays false whatever the property says.
            if (this.includeLinkedColumns) {
                this.includeLinkedColumns = Connection.BoolProperty("IncludeLinkedColumns", this.includeLinkedColumns);
            }

            Input.SetAttribute("allowresourceurl", allowResourceUrl ? "true" : "false");
            TableInfo tableInfo = null;
            // The current field value is the default, so with no property set the field keeps its
            // initial value of true.
            navigationPropertiesAsViews = Connection.BoolProperty("NavigationPropertiesAsViews", navigationPropertiesAsViews);
            this.supportsExpand = Connection.BoolProperty("SupportsExpand", this.supportsExpand);
            // The second property name is consulted only when the first one resolved to false.
            if (!navigationPropertiesAsViews) {
                navigationPropertiesAsViews = Connection.BoolProperty("NavigationProperitesAsViews", false);
            }

            // The table is looked up only when a table name is given and one of the two options is
            // on. Otherwise tableInfo stays null, which leaves isNavigationTable false and makes
            // isResourceUrl false below.
            if (!AL.IsNullOrEmpty(tableName) && (navigationPropertiesAsViews || allowResourceUrl)) {
                tableInfo = QueryHelpers.FindTable(connection, connection.GetInput("tablename"), true);
            }

            ODataMetadataOperation reader = new ODataMetadataOperation();

            bool isNavigationTable = false;
            // For navigation tables the entityset and resource URL properties are not set before
            // RunAndPublish is called.
            if (tableInfo != null && (AL.EqualsIgnoreCase(tableInfo.GetExtraInfo("other:TableKind"), "navigation_set") || AL.EqualsIgnoreCase(tableInfo.GetExtraInfo("other:TableKind"), "navigation_single"))) {
                // For a navigation_set or navigation_single table, the reader runs with Input as
                // it stands. Later this flag also blocks both the entity-type path and the
                // named-table path.
                isNavigationTable = true;
                connection.RunAndPublish(reader, Input);
            } else {
                // The entityset attribute is written only when it differs from the table name. For
                // example, table "Orders" with entity set "Orders" adds nothing.
                if (tableName != null && !tableName.Equals(entitySetName)) {
                    Input.SetAttribute("entityset", entitySetName);
                }

                if (allowResourceUrl) {
                    Input.SetAttribute("_odataserviceurl", Connection.GetConnectionProperty("_odataserviceurl"));
                    // The table must carry other:IsResourceURL parsing as true. A missing value or
                    // a null tableInfo counts as false, and in that case the feed-data attribute
                    // is removed.
                    isResourceUrl = tableInfo != null && AL.ParseBool(tableInfo.GetExtraInfo("other:IsResourceURL"), false);
                    if (isResourceUrl) {
                        Input.SetAttribute("_odatatablefeeddata", Connection.GetConnectionProperty("_odatatablefeeddata"));
                    } else {
                        Input.nP("_odatatablefeeddata");
                    }
                }

                connection.RunAndPublish(reader, Input);
            }

            // These two properties feed GetColumnSize, which CreateColumn calls for every column.
            columnSize = Connection.GetConnectionProperty("ColumnSize");
            defaultColumnSize = Connection.GetConnectionProperty("DefaultColumnSize");
            // ResolveTableName relies on hrefTableNames, so the map is filled before any columns
            // are built.
            if (!AL.IsNullOrEmpty(tableName)) {
                LoadTableHrefs();
            }

            try {
                // Only tables whose other:TableRealName differs from their table name, compared
                // without regard to case, get an entry. An exception while listing ends the loop
                // and leaves the map with whatever entries were added so far.
                TableInfo[] tables = Connection.GetTables(Context.GetInput("catalogname"), Context.GetInput("schemaname"), null);

                foreach (TableInfo table in tables) {
                    if (!AL.IsNullOrEmpty(table.GetExtraInfo("other:TableRealName")) && !AL.EqualsIgnoreCase(table.GetExtraInfo("other:TableRealName"), table.GetTableName())) {
                        realTableNames.Put(table.GetExtraInfo("other:TableRealName"), table.GetTableName());
                    }
                }
            } catch (Exception) {
            }

            Context.Output().SetPositional(true);

            EdmModel metadata = reader.m();

            // The branch is chosen as follows. If both names are empty, every entity set is added.
            // If both are set, the entity-type path runs. If only odataTableName is set, the
            // named-set path runs. The last two are skipped for navigation tables, and when only
            // entityTypeName is set no table columns are added.
            if (AL.IsNullOrEmpty(entityTypeName) && AL.IsNullOrEmpty(odataTableName)) {
                this.AddAllTables(metadata, connection);
            } else if (!isNavigationTable && !AL.IsNullOrEmpty(entityTypeName) && !AL.IsNullOrEmpty(odataTableName)) {
                this.AddEntityTypeTable(metadata, connection, entityTypeName, odataTableName, null);
            } else if (!isNavigationTable && !AL.IsNullOrEmpty(odataTableName)) {
                this.AddNamedTable(metadata, connection, odataTableName);
            }

            // Navigation views are written after the table columns and use the same output.
            if (navigationPropertiesAsViews) {
                AddNavigationViews(metadata, connection);
            }

            // The detected version is recorded only once. An existing non-empty value is never
            // overwritten.
            if (AL.IsNullOrEmpty(Connection.GetConnectionProperty("_DetectedODataVersion"))) {
                Connection.SetConnectionProperty("_DetectedODataVersion", metadata.I + "");
            }
        }

        /// <summary>
        /// Each table's other:TableHref is reduced to its last path segment. For example,
        /// "svc/Products/" loses its trailing slash to become "svc/Products" and then maps
        /// "Products" to the table name. Only one trailing slash is removed, so "a//" becomes "a/"
        /// and is stored unchanged. Failures are rethrown wrapped in WrappedOperationException.
        /// </summary>
        private void LoadTableHrefs() {
            try {
                TableInfo[] tables = Connection.GetTables(Connection.GetCatalogName(), Connection.GetSchemaName(), null);

                foreach (TableInfo table in tables) {
                    string href = table.GetExtraInfo("other:TableHref");
                    if (!AL.IsNullOrEmpty(href)) {
                        if (href.LastIndexOf('/') == href.Length - 1) {
                            href = StringHelpers.Substring(href, 0, href.Length - 1);
                        }
                        if (href.LastIndexOf('/') > -1 && href.LastIndexOf('/') != href.Length - 1) {
                            href = StringHelpers.Substring(href, href.LastIndexOf('/') + 1);
                        }
                        hrefTableNames.Put(href, table.GetTableName());
                    }
                }
            } catch (Exception ex) {
                throw new WrappedOperationException(ex);
            }
        }

        /// <summary>
        /// Covers every entity set in every schema. The Id and Etag pseudo columns are written
        /// straight away, ahead of the set's own columns. usedColumnNames is cleared after each
        /// set, so names only need to be unique within one set. A null model writes nothing.
        /// </summary>
        protected internal virtual void AddAllTables(EdmModel metadata, OperationContext connection) {
            if (metadata == null) {
                return;
            }

            foreach (EdmSchema root in metadata.U) {
                foreach (EdmEntitySet link in root.O) {
                    if (UseIdUrl) {
                        AddIdPseudoColumn(link.b.M, link.K, link.b.G);
                    }

                    if (UseETags) {
                        AddEtagPseudoColumn(link.b.M, link.K, link.b.G);
                    }

                    AddEntityColumns(metadata, connection, link.K, link.b, root, link, link.b.M);
                    usedColumnNames.Clear();
                }
            }
        }

        private void AddEntityTypeTable(EdmModel metadata, OperationContext connection, string entityType, string table, EdmEntitySet link) {
            if (metadata == null) {
                return;
            }

            foreach (EdmSchema root in metadata.U) {
                EdmEntityType entity = null;
                if (root.B.ContainsKey(entityType)) {
                    entity = root.B.Get(entityType);
                } else if (root.B.ContainsKey(root.I + "." + entityType)) {
                    entity = root.B.Get(root.I + "." + entityType);
                }
                if (entity != null) {
                    if (UseIdUrl) {
                        AddIdPseudoColumn(entityType, table, entity.G);
                    }

                    if (UseETags) {
                        AddEtagPseudoColumn(entityType, table, entity.G);
                    }

                    AddEntityColumns(metadata, connection, table, entity, root, link, entity.M);
                    usedColumnNames.Clear();
                    break;
                }
            }
        }

        /// <summary>
        /// Sets are matched on K without regard to case. The first match in a schema is used, and
        /// the search stops at the first schema that has one. Pseudo columns use link.H as the
        /// entity type.
        /// </summary>
        private void AddNamedTable(EdmModel metadata, OperationContext connection, string table) {
            if (metadata == null) {
                return;
            }

            foreach (EdmSchema root in metadata.U) {
                EdmEntitySet link = null;
                foreach (EdmEntitySet candidate in root.O) {
                    if (AL.EqualsIgnoreCase(candidate.K, table)) {
                        link = candidate;
                        break;
                    }
                }
                if (link != null) {
                    if (UseIdUrl) {
                        AddIdPseudoColumn(link.H, table, link.b.G);
                    }

                    if (UseETags) {
                        AddEtagPseudoColumn(link.H, table, link.b.G);
                    }

                    AddEntityColumns(metadata, connection, table, link.b, root, link, link.H);
                    usedColumnNames.Clear();
                    break;
                }
            }
        }

        /// <summary>
        /// When entity.k is set, the first schema for which Z returns an entity is processed
        /// recursively before this entity's own columns. The columns from that chain are therefore
        /// written first, each group through its own AddTableColumns call.
        /// </summary>
        protected internal virtual void AddEntityColumns(EdmModel metadata, OperationContext connection, string table, EdmEntityType entity, EdmSchema root, EdmEntitySet link, string entityType) {
            if (!AL.IsNullOrEmpty(entity.k)) {
                foreach (EdmSchema candidate in metadata.U) {
                    EdmEntityType baseEntity = ODataRequestBuilder.Z(candidate, entity.k);
                    if (baseEntity != null) {
                        AddEntityColumns(metadata, connection, table, baseEntity, root, link, entityType);
                        break;
                    }
                }
            }

            AddTableColumns(metadata, table, entity, root, link, entityType);
        }

        /// <summary>
        /// Columns are collected into a list, key columns are moved to the front by InsertColumn,
        /// and then the list is written in order. Pseudo columns come last.
        /// </summary>
        protected internal virtual void AddTableColumns(EdmModel metadata, string table, EdmEntityType entity, EdmSchema root, EdmEntitySet link, string entityType) {
            SimpleList<ODataColumn> columns = new SimpleList<ODataColumn>();

            foreach (EdmProperty property in entity.K) {
                // Each top-level property gets a new visited table, so a complex type that two
                // sibling properties share is expanded under each of them.
                y(columns, metadata, table, entity, property, "", "", true, this.ResolveTableName(ODataRequestBuilder.bL(table)), new TypedHashtable<string, bool>(), entityType);
            }

            // Navigation properties become extra columns built by A, but only while
            // includeLinkedColumns is on.
            if (this.includeLinkedColumns) {
                foreach (EdmNavigationProperty navProperty in entity.U) {
                    this.A(columns, metadata, navProperty, table, entity, link);
                }
            }

            ICursor<ODataColumn> columnEnumerator = columns.GetCursor();
            try {
                while (columnEnumerator.MoveNext()) {
                    WriteColumn(columnEnumerator.Current);
                }
            } finally {
                if (columnEnumerator != null) {
                    ((IDisposable)columnEnumerator).Dispose();
                }
            }

            this.AddPseudoColumns(StripNamespace(entityType), root.I, table);
        }

        /// <summary>
        /// For each entity set and each navigation property on its type, a view is written with a
        /// name of the form table_navigation. For example, set "Orders" with navigation property
        /// "Customer" gives "Orders_Customer", after the href mapping and bL. Navigation properties
        /// whose target entity cannot be found are skipped.
        /// </summary>
        protected internal virtual void AddNavigationViews(EdmModel metadata, OperationContext connection) {
            bool useSimpleNames = Connection.BoolProperty("UseSimpleNames", false);
            foreach (EdmSchema root in metadata.U) {
                foreach (EdmEntitySet link in root.O) {
                    foreach (EdmNavigationProperty navProperty in link.b.U) {
                        string viewName = this.ResolveTableName(link.K) + "_" + navProperty.P;
                        viewName = ODataRequestBuilder.bL(useSimpleNames ? AL.LastNamePart(viewName) : viewName);
                        SimpleList<ODataColumn> columns = new SimpleList<ODataColumn>();
                        // navProperty.Q supplies the namespace when it is set. Otherwise the
                        // namespace of the set's entity type, link.b.G, is used.
                        EdmEntityType target = this.FindNavigationEntity(metadata, navProperty, !AL.IsNullOrEmpty(navProperty.Q) ? navProperty.Q : link.b.G);
                        if (target == null) {
                            continue;
                        }
                        // Base-type columns come first, then the target's own properties. The view
                        // gets no Id, Etag or custom pseudo columns.
                        this.AddBaseTypeColumns(columns, metadata, link.K, target, null, "", "", true, viewName, new TypedHashtable<string, bool>(), target.M);

                        foreach (EdmProperty property in target.K) {
                            y(columns, metadata, link.K, target, property, "", "", true, viewName, new TypedHashtable<string, bool>(), target.M);
                        }

                        // Parent key columns are added only when link.Q is false.
                        if (!link.Q) {
                            AddParentKeyColumns(metadata, link.K, target, viewName, columns, link.b);
                        }

                        ICursor<ODataColumn> columnEnumerator = columns.GetCursor();
                        try {
                            while (columnEnumerator.MoveNext()) {
                                WriteColumn(columnEnumerator.Current);
                            }
                        } finally {
                            if (columnEnumerator != null) {
                                ((IDisposable)columnEnumerator).Dispose();
                            }
                        }

                        // Clearing here lets each view reuse names that an earlier view or table
                        // already took.
                        usedColumnNames.Clear();
                    }
                }
            }
        }

        /// <summary>
        /// Walks the parent's base chain first, then adds a column for each parent property, named
        /// with the parent table and an underscore. Properties for which CreateColumn set column.i
        /// become key columns with a "[parent].[column]" reference. Other properties are added only
        /// when supportsExpand is on. CreateColumn has already reserved the plain name in
        /// usedColumnNames, so a later column with that name gets a numeric suffix.
        /// </summary>
        protected internal void AddParentKeyColumns(EdmModel metadata, string parentTable, EdmEntityType target, string viewName, SimpleList<ODataColumn> columns, EdmEntityType parentEntity) {
            if (!AL.IsNullOrEmpty(parentEntity.k)) {
                foreach (EdmSchema root in metadata.U) {
                    if (root.B.ContainsKey(parentEntity.k)) {
                        AddParentKeyColumns(metadata, parentTable, target, viewName, columns, root.B.Get(parentEntity.k));
                        break;
                    }
                }
            }

            foreach (EdmProperty property in parentEntity.K) {
                // The target and viewName are passed here, so the entity name and namespace for
                // these columns come from the target entity, not the parent.
                ODataColumn column = CreateColumn(metadata, parentTable, target, property, "", "", viewName, target.M);
                if (column.i) {
                    column.dgi = true;
                    column.G = parentTable;
                    column.A = this.UniqueColumnName(parentTable + "_" + column.f);
                    column.dgg = "[" + parentTable + "].[" + column.f + "]";
                    CopyExtraProperties(column, property.M);
                    this.InsertColumn(column, columns);
                } else {
                    if (this.supportsExpand) {
                        column.dgi = false;
                        column.G = parentTable;
                        column.A = this.UniqueColumnName(parentTable + "_" + column.f);
                        CopyExtraProperties(column, property.M);
                        this.InsertColumn(column, columns);
                    }
                }
            }
        }

        /// <summary>
        /// The column's map is created only when there is at least one entry to copy. Keys already
        /// present in it are overwritten.
        /// </summary>
        private void CopyExtraProperties(ODataColumn column, TypedHashtable<string, string> properties) {
            KeyCursor keys = properties.GetKeyCursor();
            while (keys.MoveNext()) {
                if (column.dgm == null) {
                    column.dgm = new TypedHashtable<string, string>();
                }

                string key = (string)keys.Key();
                column.dgm.Put(key, properties.Get(key));
            }
        }

        /// <summary>
        /// Adds only the inherited columns, deepest base first, by recursing before each base's own
        /// properties. The entity's own properties are left to the caller.
        /// </summary>
        protected internal void AddBaseTypeColumns(SimpleList<ODataColumn> columns, EdmModel metadata, string table, EdmEntityType entity, EdmProperty property, string prefix, string typePath, bool expandComplex, string columnTable, TypedHashtable<string, bool> visited, string entityType) {
            if (!AL.IsNullOrEmpty(entity.k)) {
                foreach (EdmSchema root in metadata.U) {
                    EdmEntityType baseEntity = ODataRequestBuilder.Z(root, entity.k);
                    if (baseEntity != null) {
                        this.AddBaseTypeColumns(columns, metadata, table, baseEntity, null, "", "", expandComplex, columnTable, visited, entityType);

                        foreach (EdmProperty baseProperty in baseEntity.K) {
                            y(columns, metadata, table, baseEntity, baseProperty, "", "", expandComplex, columnTable, visited, entityType);
                        }

                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Complex, non-enum properties (when property.P is false) are flattened into one column
        /// per leaf. Each level extends the prefix with property.u and a dot, and extends the type
        /// path with property.e and a bar. For example, Address with child City gives internal name
        /// "Address.City" and column name "Address_City".
        /// </summary>
        public void y(SimpleList<ODataColumn> columns, EdmModel metadata, string table, EdmEntityType entity, EdmProperty property, string prefix, string typePath, bool expandComplex, string columnTable, TypedHashtable<string, bool> visited, string entityType) {
            if (property.t != null && !property.P && !(property.t is EdmEnumType)) {
                string complexTypeName = property.t.i + "." + property.t.k;
                // The type's full name is recorded in visited, so a complex type that refers to
                // itself stops after one level. When expandComplex is false, complex properties
                // produce no column at all.
                if (expandComplex && !visited.ContainsKey(complexTypeName)) {
                    visited.Put(complexTypeName, true);

                    foreach (EdmProperty child in property.t.R) {
                        y(columns, metadata, table, entity, child, prefix + property.u + ".", typePath + property.e + "|", expandComplex, columnTable, visited, entityType);
                    }
                }
            } else {
                ODataColumn column = CreateColumn(metadata, table, entity, property, prefix, typePath, columnTable, entityType);
                CopyExtraProperties(column, property.M);
                this.InsertColumn(column, columns);
            }
        }

        /// <summary>
        /// Key columns go to the front, so several keys end up in reverse order. Keys A then B
        /// yield [B, A, ...]. When the list is empty, Add and Insert at 0 have the same result.
        /// </summary>
        private void InsertColumn(ODataColumn column, SimpleList<ODataColumn> columns) {
            if (column.dgi && columns.Size() > 0) {
                columns.Insert(0, column);
            } else {
                columns.Add(column);
            }
        }

        protected internal virtual ODataColumn CreateColumn(EdmModel metadata, string table, EdmEntityType entity, EdmProperty property, string prefix, string typePath, string columnTable, string entityType) {
            ODataColumn column = new ODataColumn();
            column.f = prefix + property.u;
            // Dots in the prefix become underscores before bL and the uniqueness check. This call
            // also reserves the name in usedColumnNames.
            column.A = this.UniqueColumnName(ODataRequestBuilder.bL((prefix.IndexOf('.') > -1 ? prefix.Replace(".", "_") : prefix) + property.u));
            column.I = columnTable;
            // When the Id pseudo column is in use, real key properties are not reported as keys,
            // although column.i still records property.D.
            column.dgi = !UseIdUrl && property.D;
            column.i = property.D;
            column.W = property.T;
            column.q = table;
            column.dgj = property.P;
            if (property.t != null && (property.t is EdmEnumType)) {
                // An enum type gets ".Edm.String" appended unless its name already contains
                // "Edm.". For example, "NS.Color" becomes "NS.Color.Edm.String".
                column.h = typePath + property.e + (property.e.IndexOf("Edm.") == -1 ? ".Edm.String" : "");
            } else {
                column.h = typePath + property.e;
            }

            column.dgd = EdmTypes.ToDataType(property.e);
            column.b = false;
            column.dge = null;
            column.E = this.GetColumnSize(column.h, columnSize, defaultColumnSize, property.w);
            column.H = property.a;
            column.t = property.x;
            column.R = property.U;
            column.v = !AL.IsNullOrEmpty(entityType) ? StripNamespace(entityType) : StripNamespace(entity.M);
            column.j = entity.G;
            column.dgh = property.E;
            if (property.t != null && (property.t is EdmEnumType)) {
                column.S = true;
            }

            // Referential constraints are checked only for top-level properties, meaning an empty
            // prefix. Flattened complex children never get references.
            if (AL.IsNullOrEmpty(prefix)) {
                for (int i = 0; i < entity.U.V(); i++) {
                    EdmNavigationProperty navProperty = entity.U.H(i);
                    if (navProperty.K == null) {
                        continue;
                    }

                    for (int j = 0; j < navProperty.K.V(); j++) {
                        EdmReferentialConstraint constraint = navProperty.K.H(j);
                        string dependentName = constraint.u;
                        // This applies when the constraint's dependent name equals the column's
                        // internal name and its C or J differs from the column's table or name.
                        // The target type comes from the association end whose y matches C, and
                        // the target set comes from the first schema listing that type in Y.
                        if (!AL.IsNullOrEmpty(dependentName) && dependentName.Equals(column.f) && (!constraint.C.Equals(column.q) || !constraint.J.Equals(column.A))) {
                            EdmAssociation association = constraint.Q;
                            string targetSet = null;
                            string targetType = null;
                            foreach (EdmAssociationEnd end in association.a) {
                                if (end.y.Equals(constraint.C)) {
                                    targetType = end.E;
                                    break;
                                }
                            }

                            // The loop does not run when no end matched, because targetType stays
                            // null. It stops at the first schema that provides a set.
                            for (int k = 0; k < metadata.U.V() && targetSet == null && targetType != null; k++) {
                                if (metadata.U.H(k).Y.ContainsKey(targetType)) {
                                    targetSet = metadata.U.H(k).Y.Get(targetType).K;
                                    break;
                                }
                            }
                            if (targetSet != null) {
                                column.dgg = "[" + targetSet + "].[" + constraint.J + "]";
                                // O, P and M collect comma-separated values when several
                                // navigation properties reference the same column. References
                                // keeps only the last one.
                                if (column.O.Length > 0) {
                                    column.O = column.O + "," + navProperty.P;
                                    column.P = column.P + "," + targetSet;
                                    column.M = column.M + "," + targetSet;
                                } else {
                                    column.O = navProperty.P;
                                    column.P = targetSet;
                                    column.M = targetSet;
                                }
                            }
                            // This break ends the search over this navigation property's
                            // constraints, whether or not a target set was found.
                            break;
                        }

                        if (!AL.IsNullOrEmpty(constraint.p) && column.f.Equals(constraint.p)) {
                            // This is the other case: the column's name equals constraint.p. The
                            // target set is then resolved through the navigation property's type
                            // instead of the association.
                            EdmEntitySet target = this.FindNavigationTarget(metadata, navProperty, entity.G);

                            if (target != null) {
                                column.dgg = "[" + target.K + "].[" + constraint.F + "]";
                                if (column.O.Length > 0) {
                                    column.O = column.O + "," + navProperty.P;
                                    column.P = column.P + "," + target.K;
                                    // Appending a bool to a string produces "True" or "False". The
                                    // first value, by contrast, is written as lower-case "true" or
                                    // "false".
                                    column.M = column.M + "," + navProperty.C;
                                } else {
                                    column.O = navProperty.P;
                                    column.P = target.K;
                                    column.M = navProperty.C ? "true" : "false";
                                }

                                break;
                            }
                        }
                    }
                }
            }
            return column;
        }

        /// <summary>
        /// Builds one linked column for a navigation property. It is named with linkedColumnPrefix
        /// plus the property name, for example "LinkedOrders", with a numeric suffix when that name
        /// is taken. It is never a key, always has type code 16 and a size of "5000", and is
        /// flagged through column.b as a navigation column.
        /// </summary>
        public void A(SimpleList<ODataColumn> columns, EdmModel metadata, EdmNavigationProperty navProperty, string table, EdmEntityType entity, EdmEntitySet link) {
            ODataColumn column = new ODataColumn();
            column.f = navProperty.P;
            column.I = this.ResolveTableName(ODataRequestBuilder.bL(table));
            column.A = this.UniqueColumnName(ODataRequestBuilder.bL(linkedColumnPrefix + navProperty.P));
            column.dgi = false;
            column.W = navProperty.h;
            column.q = table;
            column.b = true;
            column.M = navProperty.C ? "true" : "false";
            column.h = navProperty.R;
            column.dgd = 16;
            column.dge = null;
            column.E = "5000";
            column.P = navProperty.n;
            bool isExposed = false;
            // link.d is consulted only when navProperty.n is empty. A non-empty value found there
            // marks the set as exposed.
            if (AL.IsNullOrEmpty(column.P) && link != null && link.d.ContainsKey(navProperty.P)) {
                column.P = link.d.Get(navProperty.P);
                if (!AL.IsNullOrEmpty(column.P)) {
                    isExposed = true;
                }
            }

            column.v = StripNamespace(entity.M);
            column.j = entity.G;
            column.dgj = navProperty.C;
            // A set taken from navProperty.n is never marked exposed, so the lookup by type still
            // runs and may replace it. When no target is found, WriteColumn reports the child
            // table as "NOTEXPOSED".
            if (AL.IsNullOrEmpty(column.P) || !isExposed) {
                EdmEntitySet target = this.FindNavigationTarget(metadata, navProperty, column.j);
                if (target != null) {
                    column.P = target.K;
                    isExposed = true;
                }
            }
            if (!AL.IsNullOrEmpty(column.P) && isExposed) {
                column.X = column.P;
            }

            columns.Add(column);
        }

        private EdmEntitySet FindNavigationTarget(EdmModel metadata, EdmNavigationProperty navProperty, string schemaNamespace) {
            EdmEntitySet target = null;
            if (!AL.IsNullOrEmpty(navProperty.R)) {
                string typeName = navProperty.R;
                if (navProperty.R.IndexOf('.') > 0) {
                    schemaNamespace = StringHelpers.Substring(typeName, 0, typeName.LastIndexOf('.'));
                    typeName = StringHelpers.Substring(typeName, typeName.LastIndexOf('.') + 1);
                }

                foreach (EdmSchema root in metadata.U) {
                    if (root.I.Equals(schemaNamespace) || root.C.Equals(schemaNamespace)) {
                        if (root.Y.ContainsKey(typeName)) {
                            target = root.Y.Get(typeName);
                        } else if (root.Y.ContainsKey(root.I + "." + typeName)) {
                            target = root.Y.Get(root.I + "." + typeName);
                        } else if (root.Y.ContainsKey(root.C + "." + typeName)) {
                            target = root.Y.Get(root.C + "." + typeName);
                        }
                    } else {
                        if (root.Y.ContainsKey(schemaNamespace + "." + typeName)) {
                            target = root.Y.Get(schemaNamespace + "." + typeName);
                        }
                    }
                    if (target != null) {
                        break;
                    }
                }
            }
            return target;
        }

        private EdmEntityType FindNavigationEntity(EdmModel metadata, EdmNavigationProperty navProperty, string schemaNamespace) {
            EdmEntityType entity = null;
            if (!AL.IsNullOrEmpty(navProperty.R)) {
                string typeName = navProperty.R;
                if (navProperty.R.IndexOf('.') > 0) {
                    schemaNamespace = StringHelpers.Substring(typeName, 0, typeName.LastIndexOf('.'));
                    typeName = StringHelpers.Substring(typeName, typeName.LastIndexOf('.') + 1);
                }

                foreach (EdmSchema root in metadata.U) {
                    if (root.I.Equals(schemaNamespace) || root.C.Equals(schemaNamespace)) {
                        if (root.B.ContainsKey(navProperty.R)) {
                            entity = root.B.Get(navProperty.R);
                            break;
                        } else if (root.B.ContainsKey(schemaNamespace + "." + navProperty.R)) {
                            entity = root.B.Get(schemaNamespace + "." + navProperty.R);
                            break;
                        } else if (root.B.ContainsKey(root.I + "." + typeName)) {
                            entity = root.B.Get(root.I + "." + typeName);
                            break;
                        } else if (root.B.ContainsKey(root.C + "." + typeName)) {
                            entity = root.B.Get(root.C + "." + typeName);
                            break;
                        }
                    }
                }
            }
            return entity;
        }

        /// <summary>
        /// Removes everything up to and including the first dot, not the last. "A.B.C" becomes
        /// "B.C", and ".X" stays as it is because the index must be above 0. A null name throws.
        /// </summary>
        private string StripNamespace(string name) {
            string result;
            if (name.IndexOf('.') > 0) {
                result = StringHelpers.Substring(name, name.IndexOf('.') + 1);
            } else {
                result = name;
            }

            return result;
        }

        /// <summary>
        /// Has no effect in this class. It is a virtual hook that subclasses may override.
        /// </summary>
        protected internal virtual void AddCustomColumns(SimpleList<OperationItem> columns, string table) {
        }

        /// <summary>
        /// Written immediately as a read-only string key column. "id" is reserved, so a real
        /// property named Id later becomes "Id2". The assignment inside the call sets column.q to
        /// the table before the name is resolved.
        /// </summary>
        private void AddIdPseudoColumn(string entityType, string table, string schemaNamespace) {
            ODataColumn column = new ODataColumn();
            column.f = "EvdeFen.Id";
            column.W = false;
            column.A = "Id";
            column.dgi = true;
            column.dgd = 16;
            column.h = "Edm.String";
            column.V = true;
            column.dge = Describe("The Id of the Entity.");
            column.v = StripNamespace(entityType);
            column.I = this.ResolveTableName(column.q = table);
            column.j = schemaNamespace;
            usedColumnNames.Add("id");
            WriteColumn(column);
        }

        /// <summary>
        /// "etag" is reserved in the same way. WriteColumn also marks this column valid in WHERE
        /// when UseETags is on.
        /// </summary>
        private void AddEtagPseudoColumn(string entityType, string table, string schemaNamespace) {
            ODataColumn column = new ODataColumn();
            column.f = "EvdeFen.Etag";
            column.A = "Etag";
            column.dgd = 16;
            column.h = "Edm.String";
            column.V = true;
            column.dge = Describe("The Etag of the Entity.");
            column.v = StripNamespace(entityType);
            column.I = this.ResolveTableName(column.q = table);
            column.j = schemaNamespace;
            usedColumnNames.Add("etag");
            WriteColumn(column);
        }

        /// <summary>
        /// Precedence runs in this order: the ColumnSize property, then a whole-number maxLength,
        /// then 60 for time types, then 36 for Guid, then DefaultColumnSize, and finally "".
        /// EndsWith ignores any type-path prefix. A maxLength of "max" is not a whole number, so an
        /// Edm.String column falls back to the default size.
        /// </summary>
        private string GetColumnSize(string dataType, string configuredSize, string defaultSize, string maxLength) {
            string size = AL.IsNullOrEmpty(defaultSize) ? "" : defaultSize;
            if (!AL.IsNullOrEmpty(configuredSize)) {
                size = configuredSize;
            } else if (!AL.IsNullOrEmpty(maxLength) && AL.IsWholeNumber(maxLength)) {
                size = maxLength;
            } else if (dataType.EndsWith("Edm.Time") || dataType.EndsWith("Edm.TimeOfDay")) {
                size = "60";
            } else if (dataType.EndsWith("Edm.Guid")) {
                size = "36";
            }
            return size;
        }

        /// <summary>
        /// Pseudo columns are added only when the pseudocolumns property contains "*". Each of the
        /// four is skipped if its lower-case name is already used. Their names are reserved
        /// directly instead of going through UniqueColumnName.
        /// </summary>
        protected internal virtual void AddPseudoColumns(string entityType, string schemaNamespace, string table) {
            string pseudoColumns = Connection.GetConnectionProperty("pseudocolumns");
            if (!AL.IsNullOrEmpty(pseudoColumns)) {
                if (pseudoColumns.Contains("*")) {
                    if (!usedColumnNames.Contains("filter")) {
                        ODataColumn column = CreatePseudoColumn("Filter", entityType, schemaNamespace);
                        column.dge = Describe("An optional custom filter that can be used instead of the one generated from the Query. Only used when selecting data.");
                        column.dgk = true;
                        column.I = this.ResolveTableName(column.q = table);
                        usedColumnNames.Add("filter");
                        WriteColumn(column);
                    }

                    if (!usedColumnNames.Contains("directurl")) {
                        ODataColumn column = CreatePseudoColumn("DirectURL", entityType, schemaNamespace);
                        column.dge = Describe("A direct URL to get data from. Overrides all other inputs and gets data from this URL during a SELECT.");
                        column.dgk = true;
                        column.I = this.ResolveTableName(column.q = table);
                        usedColumnNames.Add("directurl");
                        WriteColumn(column);
                    }

                    if (!usedColumnNames.Contains("httpmethod")) {
                        ODataColumn column = CreatePseudoColumn("HTTPMethod", entityType, schemaNamespace);
                        column.dge = Describe("The http method to use when executing this request. It is an override for unique circumstances and should not normally need to be set.");
                        column.dgk = true;
                        column.I = this.ResolveTableName(column.q = table);
                        usedColumnNames.Add("httpmethod");
                        WriteColumn(column);
                    }

                    if (!usedColumnNames.Contains("urltype")) {
                        ODataColumn column = CreatePseudoColumn("URLType", entityType, schemaNamespace);
                        column.dge = Describe("The type of url being submitted when specifying the directurl. In general this should never be specified.");
                        column.dgk = true;
                        column.I = this.ResolveTableName(column.q = table);
                        usedColumnNames.Add("urltype");
                        WriteColumn(column);
                    }
                }
            }
        }

        /// <summary>
        /// The check ignores case, and the caller's casing is kept. When "name" and "name2" are
        /// both taken, "Name" becomes "Name3". The lower-case form is always reserved, including
        /// when there is no collision.
        /// </summary>
        protected internal virtual string UniqueColumnName(string name) {
            string lowerName = name.ToLower();
            if (usedColumnNames.Contains(lowerName)) {
                for (int i = 2; true; i++) {
                    if (!usedColumnNames.Contains(lowerName + i)) {
                        name = name + i;
                        lowerName = lowerName + i;
                        break;
                    }
                }
            }

            usedColumnNames.Add(lowerName);
            return name;
        }

        /// <summary>
        /// Returns a read-only string column with internal name "EvdeFen." plus the name. Its empty
        /// size gives an empty ColumnSize output.
        /// </summary>
        private ODataColumn CreatePseudoColumn(string name, string entityType, string schemaNamespace) {
            ODataColumn column = new ODataColumn();
            column.f = "EvdeFen." + name;
            column.A = name;
            column.h = "String";
            column.dgd = 16;
            column.V = true;
            column.v = entityType;
            column.j = schemaNamespace;
            column.E = "";
            return column;
        }

        /// <summary>
        /// Maps an href segment collected by LoadTableHrefs to its table name. Any other name is
        /// returned unchanged.
        /// </summary>
        private string ResolveTableName(string name) {
            return hrefTableNames.ContainsKey(name) ? hrefTableNames.Get(name) : name;
        }

        /// <summary>
        /// Writes one output row per column and publishes it. The real-name remap changes column.I
        /// on the passed object before TableName is output.
        /// </summary>
        protected internal virtual void WriteColumn(ODataColumn column) {
            if (realTableNames.ContainsKey(column.I)) {
                column.I = realTableNames.Get(column.I);
            }

            if (UseETags && AL.EqualsIgnoreCase(column.A, "etag")) {
                Context.SetOutput("other:IsValidInWhere", "true");
            }

            Context.SetOutput("ColumnName", ODataRequestBuilder.bL(column.A));
            Context.SetOutput("IsKey", column.dgi ? "true" : "false");
            // IsNullable is emitted only when the value is false.
            if (!column.W) {
                Context.SetOutput("IsNullable", "false");
            }

            // When dgj is set, DataTypeName is "string" whatever type code the column holds.
            if (!column.dgj) {
                Context.SetOutput("DataTypeName", ODataRequestBuilder.Q(column.dgd));
            } else {
                Context.SetOutput("DataTypeName", "string");
            }

            Context.SetOutput("IsReadOnly", column.V ? "true" : "false");
            Context.SetOutput("ColumnSize", column.E ?? "");
            // Scale and precision are emitted only when they are positive.
            if (column.t > 0) {
                Context.SetOutput("NumericScale", "" + column.t);
            }

            if (column.R > 0) {
                Context.SetOutput("NumericPrecision", "" + column.R);
            }

            if (column.dge == null) {
                column.dge = Describe("This field is dynamic and maps to the OData column with the same name.");
            }

            Context.SetOutput("Description", column.dge);
            Context.SetOutput("References", column.dgg);

            string columnTable = ODataRequestBuilder.bL(column.I);
            Context.SetOutput("TableName", columnTable);
            Context.SetOutput("required", column.H ? "true" : "false");

            // The entity name and namespace are written only when the source table changes from
            // the previous row. lastEntityName persists across tables and calls.
            if (!lastEntityName.Equals(column.q)) {
                Context.SetOutput("other:entityname", column.v);
                Context.SetOutput("other:schemanamespace", column.j);
                lastEntityName = column.q;
            }

            Context.SetOutput("other:internalcolumnname", column.f);
            Context.SetOutput("other:internaldatatype", column.h);
            if (column.i) {
                Context.SetOutput("other:internalkey", "true");
            }

            if (column.b) {
                Context.SetOutput("other:isnavigation", "true");
            }

            if (!AL.IsNullOrEmpty(column.P)) {
                Context.SetOutput("other:navigationentityset", column.P);
            }

            // When X is empty but an entity set is known, the child table is reported as
            // "NOTEXPOSED".
            if (!AL.IsNullOrEmpty(column.X)) {
                Context.SetOutput("other:navgationreftable", column.X);
                Context.SetOutput("other:childtable", column.X);
            } else if (!AL.IsNullOrEmpty(column.P)) {
                Context.SetOutput("other:childtable", "NOTEXPOSED");
            }

            if (!AL.EqualsIgnoreCase(column.M, "false")) {
                Context.SetOutput("other:naviscollection", column.M);
            }

            if (column.S) {
                Context.SetOutput("other:isenumeration", "true");
            }

            if (column.dgj) {
                Context.SetOutput("other:iscollection", "true");
            }

            if (column.dgk) {
                Context.SetOutput("ispseudocolumn", "true");
            }

            if (column.dgl) {
                Context.SetOutput("other:reflectvalue", "true");
            }

            if (!AL.IsNullOrEmpty(column.G)) {
                Context.SetOutput("other:parententityset", column.G);
            }

            if (!AL.IsNullOrEmpty(column.O)) {
                Context.SetOutput("other:navproperty", column.O);
            }

            Context.Publish();
        }

        /// <summary>
        /// NullDescriptions defaults to true, so descriptions are null unless that property is
        /// false. In that case WriteColumn's fallback text is also null.
        /// </summary>
        private string Describe(string description) {
            return Connection.BoolProperty("NullDescriptions", true) ? null : description;
        }

        public string Describe() {
            return "";
        }

        /// <summary>
        /// A uses this prefix when naming linked navigation columns.
        /// </summary>
        protected internal string linkedColumnPrefix = "Linked";

        protected internal string tableName = "";
        protected internal string entitySetName = "";
        protected internal string odataTableName = "";
        protected internal string entityTypeName = "";
        protected internal SimpleList<OperationItem> resultColumns = new SimpleList<OperationItem>();
        /// <summary>
        /// Holds lower-case names taken in the current table or view. It is cleared after each one
        /// so uniqueness is only per table.
        /// </summary>
        protected internal SimpleList<string> usedColumnNames = new SimpleList<string>();
        /// <summary>
        /// Filled by LoadTableHrefs and read by ResolveTableName.
        /// </summary>
        protected internal TypedHashtable<string, string> hrefTableNames = new TypedHashtable<string, string>();
        protected internal bool navigationPropertiesAsViews = true;
        protected internal bool supportsExpand = true;
        protected internal bool includeLinkedColumns = true;
        private string columnSize = "";
        private string defaultColumnSize = "";
        private bool isResourceUrl = false;
        /// <summary>
        /// Holds the source table of the last row written. WriteColumn compares against it to
        /// decide whether to output the entity name and namespace.
        /// </summary>
        private string lastEntityName = "";
        /// <summary>
        /// Filled in p and applied by WriteColumn to each column's table name.
        /// </summary>
        protected internal TypedHashtable<string, string> realTableNames = new TypedHashtable<string, string>();

        public ODataMetadataBuilder() {
        }
    }
}

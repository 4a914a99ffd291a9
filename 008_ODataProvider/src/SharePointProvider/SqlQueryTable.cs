/*
 * Builds a single-table query command whose result set is one synthetic row with a DUMMY column
 * set to "X", passed to a paged result set along with the statement's select. Initialize must run
 * first: it loads the table, builds the table-to-column map, sets up the rewriter and visits the
 * select for column metadata. The map has an entry only when SplitHelper.D(tableName, "DUAL")
 * holds. The dummy column list is static and built once under a lock.
 */
namespace SharePointProvider
{
    using System;

    internal class SqlQueryTable : Command
    {
        /// <summary>
        /// Shared by all instances and created once, so it keeps the catalog, schema and table name
        /// of the first call.
        /// </summary>
        private static ItemList<EvdeFen.Sql.ColumnInfo> dummyColumns;
        protected internal EvdeFen.Sql.SqlTable table;
        private QueryRewriter2 rewriter;

        public SqlQueryTable()
        {
        }

        protected internal override void Initialize()
        {
            base.Initialize();
            // The table has to be set here because BuildTableMap, the rewriter and the visitor all
            // depend on its name.
            this.table = base.I();
            this.u = this.BuildTableMap("", "", this.table.GetName(), null);
            this.rewriter = new QueryRewriter2(this.P);
            this.rewriter.D(this.i, this.u);
            // The select is only rewritten when kn rejects the table name and a select exists; the
            // metadata visit below also runs only when a select exists.
            bool flag = CamlHelpers.kn(this.table.GetName()) || (this.i.GetSelect() == null);
            if (!flag)
            {
                this.G(QueryRewriter.T(this.i, this));
            }
            ColumnMetadataVisitor tx = new ColumnMetadataVisitor(this.P, this.rewriter, this.table.GetCatalog(), this.table.GetSchema(), this.table.GetName(), this.u);
            if (this.i.GetSelect() != null)
            {
                this.i.GetSelect().Accept(tx);
            }
        }

        protected internal override EvdeFen.Sql.IResultSet OpenResultSet()
        {
            EvdeFen.Sql.SqlQueryStatement select = this.i.GetSelect();
            this.P.X();
            ItemList<IDataNode2> rows = new ItemList<IDataNode2>();
            IDataNode2 item = DataRowFactory.C();
            // This entry name matches the single DUMMY column built in GetDummyColumns.
            item.AddEntry("DUMMY", "X");
            rows.Add(item);
            EvdeFen.Sql.IResultSet set2 = new PagedResultSet2(rows, select, this.P, this);
            return set2;
        }

        protected internal virtual TypedHashtable<string, ColumnFilter> BuildTableMap(string catalog, string schema, string tableName, ItemList<EvdeFen.Sql.SqlJoin> joins)
        {
            TypedHashtable<string, ColumnFilter> map = new TypedHashtable<string, ColumnFilter>();
            // When the check is false, the map stays empty; a matching entry is keyed by the
            // lower-cased name.
            bool condition = !SplitHelper.D(tableName, "DUAL");
            if (!condition)
            {
                map.Put(tableName.ToLower(), this.GetDummyColumns(catalog, schema, tableName.ToLower()));
            }
            return map;
        }

        private ColumnFilter GetDummyColumns(string catalog, string schema, string tableName)
        {
            object obj2;
            System.Threading.Monitor.Enter(obj2 = SyncRoot);
            try
            {
                bool condition = dummyColumns != null;
                if (!condition)
                {
                    dummyColumns = new ItemList<EvdeFen.Sql.ColumnInfo>();
                    int value = 0;
                    // value++ passes 0 as the column position.
                    dummyColumns.Add(ColumnBuilder.E(catalog, schema, tableName, "DUMMY", "255", value++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(obj2);
            }
            // Each call gets a new ColumnFilter over the same shared list.
            return new ColumnFilter(dummyColumns.n(typeof(EvdeFen.Sql.ColumnInfo)));
        }
        protected internal static object SyncRoot = new object();
    }
}

using EvdeFen.Sql;


namespace ODataProvider
{
    //
    // Summary:
    //     Determines if the result columns from the query can be resolved based on the
    //     given metadata and normalizes their metadata.
    internal sealed class MetadataResolvingVisitor : ISqlQueryVisitor
    {
        //
        // Summary:
        //     The schema rows.
        private ValueList<BuilderState> schemaRows;

        //
        // Summary:
        //     The table name.
        private string tableName;

        //
        // Summary:
        //     The client resolved columns
        protected internal ColumnResolver ColumnInfoSet;
        //
        // Summary:
        //     Constructs a wrapper query visitor.
        //
        // Parameters:
        //   provider:
        //     The provider.
        //
        //   name:
        //     The table name
        //
        //   schema:
        //     The schema
        //
        //   metaRows:
        //     The meta columns.
        public MetadataResolvingVisitor(SharePointConnection2 provider, string name, ValueList<BuilderState> schema, ValueList<BuilderState> metaRows)
        {
            schemaRows = schema;
            string text = null;
            bool flag = metaRows != null;
            if (flag)
            {
                // Only the first schema row's TableName is read; the loop stops once a name is
                // found, or repeats the same read when that value is null.
                for (int i = 0; i < metaRows.G(); i++)
                {
                    flag = !(text == null);
                    if (!flag)
                    {
                        text = metaRows.Cy(0).GetValue("TableName");
                        continue;
                    }
                    break;
                }

                // When the metadata rows give no table name, the name passed in is used.
                flag = !StringHelper.IsNullOrEmpty(text);
                if (!flag)
                {
                    text = name;
                }

                ColumnInfoBuilder builder = new ColumnInfoBuilder(provider, null);
                ColumnInfo[] array = builder.O(text, metaRows, false);
                ColumnInfo[] array2 = new ColumnInfo[array.Length];
                for (int i = 0; i < array.Length; i++)
                {
                    ColumnInfo columnInfo = array[i];
                    // BaseColumnName from the matching schema row is preferred, and the built
                    // column name is the fallback; this assumes the builder returns one column per
                    // row, in order.
                    string text2 = metaRows.Cy(i).GetValue("BaseColumnName");
                    flag = !(text2 == null);
                    if (!flag)
                    {
                        text2 = columnInfo.GetColumnName();
                    }

                    array2[i] = MetaInfo.CreateFrom(i, columnInfo.GetTableName(), columnInfo.GetTableName(), text2, columnInfo.GetColumnName(), columnInfo);
                }

                // The resolver is created only when schema rows exist, so with none every column
                // gets the placeholder metadata.
                ColumnInfoSet = new ColumnResolver(array2);
            }

            tableName = text;
        }

        //
        // Summary:
        //     Get the resolved columns
        //
        // Returns:
        //     The columns
        public ColumnResolver GetColumnInfos()
        {
            return ColumnInfoSet;
        }

        //
        // Summary:
        //     Visit the table.
        //
        // Parameters:
        //   table:
        //     The table to be visited.
        public void Visit(SqlTable table)
        {
        }

        //
        // Summary:
        //     Visit the statement.
        //
        // Parameters:
        //   query:
        //     The query to be visited.
        public void Visit(SqlStatement query)
        {
        }

        //
        // Summary:
        //     Visit the column.
        //
        // Parameters:
        //   column:
        //     The column to be visited.
        public void Visit(SqlColumn column)
        {
            // ApplyMetadata always sets some metadata on the column, so this null check would
            // catch only a SetMetadata that leaves metadata unset.
            ApplyMetadata(column, ColumnInfoSet);
            bool flag = column.GetMetadata() == null;
            if (flag)
            {
                var text = "MetadataSchemaMgr";
                var text2 = "Unrecognized column [{0}] in query for table [{1}].";
                var array = new object[2];
                array[0] = column.GetColumnName();
                array[1] = "";
                throw ErrorFactory2.Create(text, text2, array);
            }
        }

        //
        // Summary:
        //     Visit the condition node.
        //
        // Parameters:
        //   condition:
        //     The condition to be visited.
        public void Visit(SqlConditionNode condition)
        {
        }

        //
        // Summary:
        //     Sets the metadata of the column and resolves it.
        //
        // Parameters:
        //   column:
        //     The column to be applied the metadata
        //
        //   columns:
        //     The metadata columns
        private void ApplyMetadata(SqlColumn column, ColumnResolver columns)
        {
            string columnName = column.GetColumnName();
            string alias = column.GetAlias();
            string tableName = column.GetTableName();
            ColumnInfo columnInfo = null;
            bool flag = columns != null;
            if (flag)
            {
                // A lookup by table, name and alias is tried first, then a looser lookup by name
                // and alias that ignores the table.
                int num = columns.j(tableName, columnName, alias);
                flag = num == -1;
                if (flag)
                {
                    num = columns.W(columnName, alias);
                }

                flag = num > -1;
                if (flag)
                {
                    columnInfo = columns.h(num);
                }
            }
            
            flag = columnInfo != null;
            if (flag)
            {
                column.SetMetadata(CreateColumnMeta(columnName, alias, columnInfo));
            }
            else
            {
                // An unresolved column still gets metadata: ordinal -1, type 16, with 2000 among
                // its size fields, so reading it does not fail for lack of metadata.
                column.SetMetadata(new SqlColumnMeta(new MetaInfo(-1, "", "", "", "", columnName, column.GetAlias(), 16, 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null)));
            }
        }

        //
        // Summary:
        //     Creates the meta information from the column information.
        //
        // Parameters:
        //   name:
        //     The column name
        //
        //   alias:
        //     The column alias
        //
        //   info:
        //     The column information
        //
        // Returns:
        //     The meta information.
        private SqlColumnMeta CreateColumnMeta(string name, string alias, ColumnInfo info)
        {
            SqlColumnMeta sqlColumnMeta = new SqlColumnMeta(MetaInfo.CreateFrom(info.GetOrdinal(), info.GetTableName(), info.GetTableAlias(), name, alias, info));
            // OriginalName keeps the alias of the resolved column, while the new meta takes the
            // query's own name and alias.
            sqlColumnMeta.OriginalName = info.GetColumnAlias();
            return sqlColumnMeta;
        }
    }
}

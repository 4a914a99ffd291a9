/*
 * Maps columns by position for results where the inner set already returns one value per statement
 * column in the same order. Formula columns whose function w.IsServerSideFunction does not report
 * as server-side get -1, so the base class evaluates them locally.
 */
using EvdeFen.Sql;


namespace ODataProvider
{
    internal sealed class ServerSideResultSetWrapper : PagedResultSetWrapper
    {
        /// <summary>
        /// The true passed for hasAliases has no effect here, because the override below is the
        /// only mapping code that runs.
        /// </summary>
        public ServerSideResultSetWrapper(IResultSet resultSet, SqlStatement statement, SharePointConnection2 provider)
            : base(resultSet, statement, provider, true)
        {
        }

        protected internal override void BuildColumnMappings()
        {
            SqlCollection<SqlColumn> columns = S.GetColumns();
            ColumnMappings = new ColumnMapping[columns.Size()];
            int i = 0;
            int size = columns.Size();
            while (i < size)
            {
                SqlColumn sqlColumn = columns.Get(i);
                if (sqlColumn is SqlFormulaColumn && !ServerFunctionRegistry.w.IsServerSideFunction(null, (SqlFormulaColumn)sqlColumn))
                {
                    ColumnMappings[i] = new ColumnMapping(-1, sqlColumn.GetColumnName());
                }
                else
                {
                    ColumnMappings[i] = new ColumnMapping(i, sqlColumn.GetColumnName());
                }

                i++;
            }
        }
    }
}

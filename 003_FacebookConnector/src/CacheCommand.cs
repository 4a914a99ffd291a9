/*
 * Exposes cached data three ways: as a list of rows, as a single value by int position, or as a
 * DataTable.
 */
using System.Collections.Generic;
using System.Data;

namespace FacebookConnector
{
    internal interface CacheCommand
    {
        List<ColumnInfo> GetRows();
        object GetValue(int i);
        DataTable GetTable();
    }
}

/*
 * A cursor over query rows that moves forward, backward or to an absolute row. It reads values by
 * column index, optionally converted to a data type, and exposes metadata and page watchers.
 */
using System;

namespace EvdeFen.Sql
{
    public interface IResultSet
    {
        bool Previous();
        bool Next();
        bool Absolute(int row);
        void Close();
        ColumnInfo[] GetMetadata();
        Object GetValue(int colIndex);
        Object GetValue(int colIndex, int dataType);
        int GetColumnCount();
        int GetRowsAffected();

        void AddNextPageWatcher(INextPageWatcher watcher);

    }
}

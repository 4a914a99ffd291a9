/*
 * Cursor over ColumnInfo rows that is also enumerable with foreach, offering HasNext, Next and
 * Skip, close and failure calls, attachment to an ActionContext, and settable count, position and
 * page size.
 */
using System.Collections.Generic;
using System.Collections;

namespace FacebookConnector
{
    internal interface IRecordCursor : IEnumerable<ColumnInfo>, IEnumerable
    {
        bool HasNext();
        bool Skip(int i);
        ColumnInfo GetCurrent();
        void Attach(ActionContext context);
        void Close();
        void Fail(DateException error);
        ColumnInfo Next();
        bool IsClosed();
        int GetCount();
        void SetCount(int i);
        int GetPosition();
        void SetPosition(int i);
        int GetPageSize();
        void SetPageSize(int i);
    }
}

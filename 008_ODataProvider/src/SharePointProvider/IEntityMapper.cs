/*
 * Combines the row-source, record-reader and disposable-scope contracts and adds FetchCurrent,
 * which returns an IRowHandle.
 */
using EvdeFen.Sql;
namespace SharePointProvider

{
    internal interface IEntityMapper : IRowSource2, IRecordReader, IDisposableScope

    {

        IRowHandle FetchCurrent();


    }
}

/*
 * Declares query-side contracts built on EvdeFen.Sql. IQueryProvider lists QueryParameter and
 * IColumnNode items and returns a StatementGrouper. IRecordList is both a Row and an
 * IList<IEntry>, with compare, clone and merge members. IIndexedItems is a length-tracked
 * IColumnNode collection, and IConverter is a generic converter.
 */
using System.Drawing.Drawing2D;
using EvdeFen.Sql;
namespace SharePointProvider

{
    internal interface IQueryProvider

    {

        ItemList<QueryParameter> ListParameters();


        ItemList<IColumnNode> FindItems(string p0);


        StatementGrouper GetPlan();


    }


    internal interface IRecordList : Row, System.Collections.Generic.IList<IEntry>, System.Collections.Generic.ICollection<IEntry>, System.Collections.Generic.IEnumerable<IEntry>, System.Collections.IEnumerable

    {

        int Compare2(IRecordList p0);


        IRecordList Clone();


        void MergeFrom(IRecordList p0);


    }


    internal interface IIndexedItems

    {

        int GetLength();



        void SetLength(int p0);


        void AddItem(IColumnNode p0);


        ItemList<IColumnNode> ListItems();


    }


    /// <summary>
    /// The result type comes first: an IConverter&lt;A, B&gt; returns an A from an
    /// IQueryRequest&lt;B&gt; and a B.
    /// </summary>
    internal interface IConverter<TResult, TInput>

    {

        TResult Convert2222(IQueryRequest<TInput> p0, TInput p1);


    }
}

/*
 * Declares row contracts over EvdeFen.Sql. IRowCursor steps with Next, Previous and Reset, each
 * returning an IRowHandle, and IRowSource2 supplies such a cursor. IKeyed, IFieldSource,
 * IRecordStore, IColumnWriter, IBatchReader and ICommandFactory add IRowHandle-returning members
 * to their bases. IResolver returns an IQueryBuilder, and IProviderHolder gives access to an
 * IProviderBase.
 */
using EvdeFen.Sql;
namespace SharePointProvider

{
    internal interface IRowSource2

    {

        IRowCursor GetSource();


    }


    internal interface IColumnWriter : IRowKeyed, IDisposableScope, IKeyed

    {

        IRowHandle LoadRow();


    }


    internal interface IProviderHolder

    {

        IProviderBase Provide();


    }


    /// <summary>
    /// IRecordStore names IKeyed directly and also inherits it through IFieldSource. C# treats that
    /// as one interface, so Identify is implemented once.
    /// </summary>
    internal interface IRecordStore : IFieldSource, IRecordReader, IDisposableScope, IKeyed

    {

        IRowHandle ReadKey();


        IRowHandle ReadValue();


        IRowHandle ReadTitle();


        IRowHandle ReadTag();


        IRowHandle ReadNote();


        IRowHandle ReadBody();


    }


    internal interface IBatchReader : IRowSource2, IRowKeyed, IDisposableScope

    {

        IRowHandle Query();


    }


    internal interface ICommandFactory : IRecordReader, IDisposableScope, IProviderHolder

    {

        IRowHandle Compile();


    }


    internal interface IKeyed

    {

        IRowHandle Identify();


    }


    /// <summary>
    /// IResolver and ICommandFactory both extend IProviderHolder, so either can be handed wherever
    /// an IProviderBase source is needed.
    /// </summary>
    internal interface IResolver : IRowKeyed, IDisposableScope, IProviderHolder

    {

        IQueryBuilder Build();


    }


    internal interface IFieldSource : IRecordReader, IDisposableScope, IKeyed

    {

        IRowHandle Lookup();


    }


    internal interface IRowCursor

    {

        IRowHandle Next();


        IRowHandle Previous();


        /// <summary>
        /// Reset returns an IRowHandle rather than nothing, so a caller receives a row from the
        /// reset as well.
        /// </summary>
        IRowHandle Reset();


    }
}

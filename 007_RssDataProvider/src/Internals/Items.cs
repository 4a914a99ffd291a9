// The types that the first commit's unused interfaces (IConnectionChecker, IConnectionHandler,
// IExpressionList, IFieldList, IMergeableRow, IOrderedExpressionList, IProviderHolder,
// IQueryTracker, IRecordStatements, IResultFactory, IRowVisitor, IVisibleRow) name. No code calls a
// member of them, so they declare none.
namespace RssDataProvider
{
    /// <summary>An item of a list or expression.</summary>
    internal interface IItem
    {
    }

    /// <summary>An item held in a list.</summary>
    internal interface IListItem
    {
    }

    /// <summary>An item that can be marked.</summary>
    internal interface IItemMarker
    {
    }

    /// <summary>What a connection check reports about a record.</summary>
    internal interface IRecordInfo
    {
    }

    /// <summary>A request a connection handler serves.</summary>
    internal interface IRequestContext
    {
    }

    /// <summary>What a connection handler answers.</summary>
    internal interface IResponse
    {
    }

    /// <summary>A provider a holder gives.</summary>
    internal interface IProvider
    {
    }

    /// <summary>What a query tracker serves.</summary>
    internal interface IQueryHost
    {
    }

    /// <summary>What a row visitor hands rows to.</summary>
    internal interface IRowHandler
    {
    }

    /// <summary>A result a result factory makes.</summary>
    internal interface IResultRow
    {
    }

    /// <summary>A record a record store finds.</summary>
    internal interface IRecordRow
    {
    }
}

namespace RssDataProvider
{
    using System.Collections.Generic;

    /// <summary>
    /// A list of keys with their order (Compare, as a comparer of them) and the form a key is
    /// looked up in (NormalizeKey).
    /// </summary>
    internal abstract class OrderedListBase<T> : IComparer<T>
    {
        protected internal readonly ItemList<T> Items;

        protected OrderedListBase(T[] items)
        {
            Items = new ItemList<T>(items);
        }

        public abstract int Compare(T a, T b);

        protected internal abstract T NormalizeKey(T obj);
    }

    /// <summary>The base of a provider of object names (EmptyNameProvider names none).</summary>
    internal abstract class NameProviderBase
    {
    }
}

namespace RssDataProvider
{
    /// <summary>The parameters a query's conditions are set up with.</summary>
    internal interface IQueryParameters
    {
    }

    /// <summary>The state of a query context (its parameters).</summary>
    internal interface IQueryOptions : IQueryParameters
    {
    }

    /// <summary>A group of columns of a query context.</summary>
    internal interface IColumnGroup
    {
    }

    /// <summary>The rows of a column group.</summary>
    internal interface IRowSet
    {
    }

    /// <summary>A saved state of a query context.</summary>
    internal interface ISnapshot
    {
    }

    /// <summary>A value of a query context option.</summary>
    internal interface IOptionValue
    {
    }

    /// <summary>A map a query context hands out (cursors, options).</summary>
    internal interface IKeyValueMap<TKey, TValue>
    {
    }
}

using System.Collections.Generic;
namespace ODataProvider
{
	/// <summary>
	/// Adds no behaviour. It exists only as a base type for the keyed maps.
	/// </summary>
	internal class OrderedStore<TKey, TValue> : SortedStore<TKey, TValue>
	{
		public OrderedStore()
		{
		}

		public OrderedStore(IComparer<TKey> comparer) : base(comparer)
		{
		}
	}
}

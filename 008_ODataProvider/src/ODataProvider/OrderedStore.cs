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

		/// <summary>The number of entries.</summary>
		public int a() { return this.Count; }

		/// <summary>The value of the key.</summary>
		public TValue HA(TKey key) { return this.Lookup(key); }

		/// <summary>Adds or replaces the key's value.</summary>
		public void EA(TKey key, TValue value) { this[key] = value; }
	}
}

/*
 * A SortedDictionary with helpers for overwriting entries, looking up values and counting keys.
 */
using System.Collections.Generic;
namespace ODataProvider
{
	internal class SortedStore<TKey, TValue> : SortedDictionary<TKey, TValue>
	{
		public SortedStore()
		{
		}

		public SortedStore(IComparer<TKey> comparer) : base(comparer)
		{
		}

		/// <summary>
		/// The key is removed before the add, so an existing key is replaced instead of causing an
		/// exception.
		/// </summary>
		public void SetValue(TKey key, TValue value)
		{
			base.Remove(key);
			base.Add(key, value);
		}

		/// <summary>
		/// The indexer throws KeyNotFoundException when the key is absent.
		/// </summary>
		public TValue Lookup(TKey key)
		{
			return base[key];
		}

		public int CountEntries()
		{
			return this.Keys.Count;
		}
	}
}

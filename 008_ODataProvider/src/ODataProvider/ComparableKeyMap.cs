/*
 * A sorted map whose keys order themselves through CompareKey, with a null key treated as the
 * smallest. It also returns its keys and values through the IKeyedStore accessors.
 */
using System.Collections;
using System.Collections.Generic;



using ODataProvider;
namespace ODataProvider
{
	internal class ComparableKeyMap<TKey, TValue> : OrderedStore<TKey, TValue>, IKeyedStore<TKey, TValue> where TKey : IComparableKey
	{
		public sealed class KeyComparer : IComparer<TKey>
		{
			public int Compare(TKey left, TKey right)
			{
				// Two nulls compare equal, and a null left key returns a large negative number so
				// it sorts first. A non-null left key always defers to its own CompareKey, even
				// when the right key is null.
				return (left == null) ? ((right == null) ? 0 : -2147483647) : left.CompareKey(right);
			}
		}

		public ComparableKeyMap() : base(new ComparableKeyMap<TKey, TValue>.KeyComparer())
		{
		}

		public System.Collections.Generic.ICollection<TKey> GetKeys()
		{
			return this.Keys;
		}

		public System.Collections.Generic.ICollection<TValue> GetValues()
		{
			return this.Values;
		}
	}
}

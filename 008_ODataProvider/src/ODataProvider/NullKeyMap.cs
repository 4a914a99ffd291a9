/*
 * A map from group keys to group rows in which a null key is allowed. Every null key is replaced
 * with one shared placeholder key, so AddIfAbsent and Find treat all null keys as a single group.
 */
using System.Collections.Generic;





using ODataProvider;
namespace ODataProvider
{
	internal class NullKeyMap : ComparableKeyMap<IGroupKey, IGroupRow>, IGroupMap, IKeyedStore<IGroupKey, IGroupRow>
	{
		private sealed class PseudoNullKey : NamedNode
		{
			public PseudoNullKey() : base("pseudonull", null)
			{
			}

			public override int GetHashCode()
			{
				return 0;
			}
		}

		/// <summary>
		/// The placeholder is static, so every map uses the same object for the null group.
		/// </summary>
		private static NamedNode pseudoNullKey = new NullKeyMap.PseudoNullKey();

		public void AddIfAbsent(IGroupKey key, IGroupRow row)
		{
			if (key == null)
			{
				key = NullKeyMap.pseudoNullKey;
			}
			// The first row added for a key is kept, and later rows for the same key are dropped.
			if (!this.ContainsKey(key))
			{
				base.Add(key, row);
			}
		}

		public IGroupRow Find(IGroupKey key)
		{
			if (key == null)
			{
				key = NullKeyMap.pseudoNullKey;
			}
			return this.Lookup(key);
		}

		public void RemoveAll(ValueList<IGroupKey> keys)
		{
			// A null list empties the whole map instead of removing nothing.
			if (keys == null)
			{
				this.Clear();
				return;
			}
			using (ColumnEnumerator<IGroupKey> enumerator = keys.Enumerate())
			{
				while (enumerator.MoveNext())
				{
					IGroupKey groupKey = enumerator.Current;
					this.Remove(groupKey);
				}
			}
		}

		public bool IsEmpty()
		{
			return this.Count == 0;
		}
	}
}

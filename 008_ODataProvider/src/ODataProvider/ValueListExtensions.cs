using System;
using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>The list members the part calls on the engine's ValueList (a List).</summary>
	internal static class ValueListExtensions
	{
		/// <summary>The number of entries.</summary>
		public static int G<T>(this ValueList<T> list) { return list.Count; }

		/// <summary>The entry at the index.</summary>
		public static T Cy<T>(this ValueList<T> list, int index) { return list[index]; }

		/// <summary>The entries as an array.</summary>
		public static T[] Y<T>(this ValueList<T> list, Type type) { return list.ToArray(); }

		/// <summary>The entries as an array.</summary>
		public static T[] O<T>(this ValueList<T> list) { return list.ToArray(); }
	}
}

namespace ODataProvider
{
	/// <summary>The map members the part calls on the engine's StringDictionary (a Dictionary).</summary>
	internal static class StringDictionaryExtensions
	{
		/// <summary>Puts the value under the key.</summary>
		public static void O<TKey, TValue>(this StringDictionary<TKey, TValue> map, TKey key, TValue value) { map[key] = value; }

		/// <summary>Puts the value under the key (the connection's option table, SharePointConnection.SetConnectionProperty).</summary>
		public static void s<TKey, TValue>(this StringDictionary<TKey, TValue> map, TKey key, TValue value) { map[key] = value; }

		/// <summary>Removes the key and its value.</summary>
		public static void h<TKey, TValue>(this StringDictionary<TKey, TValue> map, TKey key) { map.Remove(key); }

		/// <summary>The value under the key, or the default when there is none.</summary>
		public static TValue Get<TKey, TValue>(this StringDictionary<TKey, TValue> map, TKey key) { return e(map, key); }

		/// <summary>The value under the key, or the default when there is none.</summary>
		public static TValue e<TKey, TValue>(this StringDictionary<TKey, TValue> map, TKey key)
		{
			TValue value;
			return map.TryGetValue(key, out value) ? value : default(TValue);
		}
	}
}

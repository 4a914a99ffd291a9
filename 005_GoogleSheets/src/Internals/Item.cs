using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;

namespace GoogleSheets {
	/// <summary>
	/// One item of the operations: a request's settings, a response row or an output row. It holds
	/// its values in order (GetValues) and a map of names to their positions (GetNameMap); names match without
	/// regard to case. A value may be a list: AddEntry with a name ending in '#' appends to the list of
	/// that name, GetValueCount counts a name's values and GetEntry reads one of them. SetNameMap and SetValues replace the name map
	/// and the values, so a row can be renamed or refilled as a whole.
	/// </summary>
	internal class Item {
		private ObjectList values = new ObjectList();
		private ObjectMap names = NewNameMap();
		private bool indexed;

		private static ObjectMap NewNameMap() {
			return new NameMap();
		}

		/// <summary>A name map whose string keys match without regard to case.</summary>
		private sealed class NameMap : ObjectMap {
			public NameMap() : base() { }
			protected override int GetHash(object key) { string s = key as string; return s != null ? StringComparer.OrdinalIgnoreCase.GetHashCode(s) : key.GetHashCode(); }
			protected override bool KeyEquals(object item, object key) {
				string a = item as string, b = key as string;
				if (a != null && b != null) return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
				return object.Equals(item, key);
			}
		}

		private int PositionOf(string name) {
			if (name == null) return -1;
			object position = names[name];
			return position is int ? (int)position : -1;
		}

		private object ValueOf(string name) {
			int position = PositionOf(name);
			return position >= 0 && position < values.Count ? values[position] : null;
		}

		/// <summary>Lets go of all names and values of the item.</summary>
		public void Clear() { values.Clear(); names.Clear(); }

		/// <summary>The value of a name as text (the first one of a list); null when it is absent.</summary>
		public string GetEntry(string name) {
			object value = ValueOf(name);
			ObjectList list = value as ObjectList;
			if (list != null) value = list.Count > 0 ? list[0] : null;
			return value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		/// <summary>The value at a position as text (the first one of a list); null past the end.</summary>
		public string GetEntry(int index) {
			object value = index >= 0 && index < values.Count ? values[index] : null;
			ObjectList list = value as ObjectList;
			if (list != null) value = list.Count > 0 ? list[0] : null;
			return value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		/// <summary>Sets the value of a name; "name#" appends the value to the list of that name.</summary>
		public void AddEntry(string name, string value) {
			if (name != null && name.EndsWith("#")) {
				string baseName = name.Substring(0, name.Length - 1);
				int at = PositionOf(baseName);
				if (at < 0) {
					ObjectList list = new ObjectList();
					list.Add(value);
					Put(baseName, list);
				} else {
					ObjectList list = values[at] as ObjectList;
					if (list == null) {
						list = new ObjectList();
						if (values[at] != null) list.Add(values[at]);
						values[at] = list;
					}
					list.Add(value);
				}
				return;
			}
			Put(name, value);
		}

		/// <summary>Adds a value to the list of a name.</summary>
		public void AddToList(string name, string value) { AddEntry(name + "#", value); }

		/// <summary>Sets the value at a place of the list of a name, the list growing as far as that place.</summary>
		public void SetListEntry(string name, string value, int index) {
			int at = PositionOf(name);
			ObjectList list = at < 0 ? null : values[at] as ObjectList;
			if (list == null) {
				list = new ObjectList();
				if (at >= 0 && values[at] != null) list.Add(values[at]);
				Put(name, list);
			}
			while (list.Count <= index) list.Add(null);
			list[index] = value;
		}

		private void Put(string name, object value) {
			int position = PositionOf(name);
			if (position < 0) {
				names[name] = values.Count;
				values.Add(value);
			} else {
				while (values.Count <= position) values.Add(null);
				values[position] = value;
			}
		}

		/// <summary>How many values a name has: 0 when it is absent or null, the length of a list.</summary>
		public int GetValueCount(string name) {
			object value = ValueOf(name);
			if (value == null) return 0;
			ObjectList list = value as ObjectList;
			return list != null ? list.Count : 1;
		}

		/// <summary>One value of a name by its index (index 0 of a single value is the value).</summary>
		public string GetEntry(string name, int index) {
			object value = ValueOf(name);
			ObjectList list = value as ObjectList;
			if (list != null) value = index < list.Count ? list[index] : null;
			else if (index != 0) value = null;
			return value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		/// <summary>Removes a name and its value; null, "" or "*" empties the item.</summary>
		public void Remove(string name) {
			if (string.IsNullOrEmpty(name) || name == "*") {
				values = new ObjectList();
				names = NewNameMap();
				return;
			}
			int position = PositionOf(name);
			if (position < 0) return;
			values.RemoveAt(position);
			names.Remove(name);
			foreach (object key in new ArrayList(names.Keys)) {
				object at = names[key];
				if (at is int && (int)at > position) names[key] = (int)at - 1;
			}
		}

		/// <summary>The names, in the order of their values.</summary>
		public string[] GetNames() {
			SortedList<int, string> ordered = new SortedList<int, string>();
			foreach (DictionaryEntry entry in names) if (entry.Value is int && !ordered.ContainsKey((int)entry.Value)) ordered.Add((int)entry.Value, Convert.ToString(entry.Key, CultureInfo.InvariantCulture));
			string[] result = new string[ordered.Count];
			ordered.Values.CopyTo(result, 0);
			return result;
		}

		/// <summary>The names that fit a pattern in which '*' stands for any text, in order.</summary>
		public string[] GetNamesLike(string pattern) {
			Regex fit = new Regex("^" + Regex.Escape(pattern ?? "").Replace("\\*", ".*") + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
			List<string> result = new List<string>();
			foreach (string name in GetNames()) if (fit.IsMatch(name)) result.Add(name);
			return result.ToArray();
		}

		/// <summary>The values in order.</summary>
		public ObjectList GetValues() { return values; }

		/// <summary>The map of names to positions.</summary>
		public ObjectMap GetNameMap() { return names; }

		/// <summary>Takes another map of names to positions.</summary>
		public void SetNameMap(ObjectMap map) {
			ObjectMap copy = NewNameMap();
			if (map != null) foreach (DictionaryEntry entry in map) copy[entry.Key] = entry.Value;
			names = copy;
		}

		/// <summary>Takes other values, keeping the names.</summary>
		public void SetValues(ICollection newValues) {
			ObjectList copy = new ObjectList();
			if (newValues != null) copy.AddRange(newValues);
			values = copy;
		}

		/// <summary>The value of a name as it is held (text, or a list of values).</summary>
		internal object GetRaw(string name) { return ValueOf(name); }
		internal void SetRaw(string name, object value) {
			ObjectList list = value as ObjectList;
			if (list != null) { ObjectList copy = new ObjectList(); copy.AddRange(list); value = copy; }
			Put(name, value);
		}

		/// <summary>Marks the item as filled by position (SetNameMap and SetValues) rather than by name.</summary>
		public void SetIndexed(bool value) { indexed = value; }
		public bool IsIndexed() { return indexed; }
	}

	/// <summary>Makes the items that operations fill.</summary>
	internal static class ApiRequestFactory {
		public static Item K() { return new Item(); }
		public static Item CreateRow() { return new Item(); }
	}
}

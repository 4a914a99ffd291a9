using System;
using System.Collections;
using System.Collections.Generic;

namespace GoogleCalendarProvider {
	/// <summary>
	/// One record of named values: a request's settings, a decoded response row or an output row.
	/// Names are matched without regard to case. The record is kept as a column map (name to index)
	/// and a list of values; the rows of one result share their column map, so a name has the same
	/// index in each. A name written with a trailing '#' adds one more value to that name, so one
	/// name can hold several values (read back by index).
	/// </summary>
	internal class HttpHeaderSet {
		private ObjectDictionary columnMap = new ObjectDictionary();
		private CallbackList values = new CallbackList();
		private bool ignoreCase = true;

		public HttpHeaderSet() { }

		private static string Key(string name) { return name == null ? "" : name.ToLowerInvariant(); }

		private int IndexOf(string name) {
			object o = columnMap[Key(name)];
			return o == null ? -1 : Convert.ToInt32(o);
		}

		/// <summary>The first value under the name, or null.</summary>
		public string getValue(string name) { return getValue(name, 0); }

		public string getValue(string name, int i) {
			int index = IndexOf(name);
			if (index < 0 || index >= values.Count) return null;
			object v = values[index];
			SimpleList<string> many = v as SimpleList<string>;
			if (many != null) return i < many.Count ? many[i] : null;
			return i == 0 ? (string)v : null;
		}

		/// <summary>How many values the name holds.</summary>
		public int getValueCount(string name) {
			int index = IndexOf(name);
			if (index < 0 || index >= values.Count || values[index] == null) return 0;
			SimpleList<string> many = values[index] as SimpleList<string>;
			return many != null ? many.Count : 1;
		}

		/// <summary>Sets the name's value; "name#" adds a value to the name instead.</summary>
		public void setValue(string name, string value) {
			if (name != null && name.EndsWith("#")) {
				addValue(name.Substring(0, name.Length - 1), value);
				return;
			}
			int index = IndexOf(name);
			if (index < 0) {
				index = columnMap.Count;
				columnMap[Key(name)] = index;
			}
			{
				while (values.Count <= index) values.Add(null);
				values[index] = value;
			}
		}

		public void addValue(string name, string value) {
			int index = IndexOf(name);
			if (index < 0 || values[index] == null) { setValue(name, value); return; }
			SimpleList<string> many = values[index] as SimpleList<string>;
			if (many == null) {
				many = new SimpleList<string>();
				many.Add((string)values[index]);
				values[index] = many;
			}
			many.Add(value);
		}

		/// <summary>Sets the name's value at an index, adding empty values up to it.</summary>
		public void setValue(string name, string value, int i) {
			if (i == 0 && getValueCount(name) <= 1) { setValue(name, value); return; }
			while (getValueCount(name) <= i) addValue(name, null);
			int index = IndexOf(name);
			((SimpleList<string>)values[index])[i] = value;
		}

		public void remove(string name) {
			int index = IndexOf(name);
			if (index >= 0) values[index] = null;
		}

		/// <summary>The names that hold a value, in the order they were first set.</summary>
		public string[] getNames() {
			string[] names = new string[values.Count];
			foreach (DictionaryEntry e in columnMap) {
				int i = Convert.ToInt32(e.Value);
				if (i < names.Length) names[i] = (string)e.Key;
			}
			List<string> result = new List<string>();
			for (int i = 0; i < names.Length; i++) {
				if (names[i] != null && values[i] != null) result.Add(names[i]);
			}
			return result.ToArray();
		}

		/// <summary>Finds the names that match a pattern with '*' as a wildcard.</summary>
		public string[] FindKeys(string pattern) {
			List<string> result = new List<string>();
			string p = Key(pattern);
			foreach (string n in getNames()) {
				if (p.EndsWith("*") ? n.StartsWith(p.Substring(0, p.Length - 1)) : n == p) result.Add(n);
			}
			return result.ToArray();
		}

		public ObjectDictionary getColumnMap() { return columnMap; }
		public void setColumnMap(ObjectDictionary map) { columnMap = map ?? new ObjectDictionary(); }
		public CallbackList getValues() { return values; }
		public void setValues(CallbackList list) { values = list ?? new CallbackList(); }
		public void setIgnoreCase(bool value) { ignoreCase = value; }
		/// <summary>Drops the named value, or every value for "*".</summary>
		public void setSelector(string value) {
			if (value == "*") {
				columnMap = new ObjectDictionary();
				values = new CallbackList();
			} else if (value != null) {
				remove(value);
			}
		}

		/// <summary>A copy of the record that shares no list with it.</summary>
		public HttpHeaderSet copy() {
			HttpHeaderSet r = new HttpHeaderSet();
			foreach (string n in getNames()) {
				for (int i = 0; i < getValueCount(n); i++) r.addValue(n, getValue(n, i));
			}
			return r;
		}

		// The short names the operations use for the same members.
		public void bG(CallbackList list) { setValues(list); }
		public void bG(RecordList<object> list) { CallbackList values = new CallbackList(); values.AddRange(list); setValues(values); }
		public string Get(string name) { return getValue(name); }
		public void Set(string name, string value) { setValue(name, value); }
	}
}

using System;
using System.Collections.Generic;

namespace ODataProvider
{
	/// <summary>
	/// The item the operations read and write (a request's settings, a result row): values by name,
	/// several per name by index, with the column index map and the list of entries of the result
	/// it belongs to, and a read-only flag. Names are kept in the order first set, case ignored.
	/// </summary>
	internal class BuilderState
	{
		private readonly List<string> names;
		private readonly Dictionary<string, List<string>> values;

		public BuilderState()
		{
			this.names = new List<string>();
			this.values = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
			this.cached = new CachedRow();
		}

		/// <summary>An item over the same names and values as the other (what one sets, the other reads).</summary>
		protected BuilderState(BuilderState shared)
		{
			this.names = shared.names;
			this.values = shared.values;
			this.cached = shared.cached;
		}

		/// <summary>A row a reader passes as it is (read-only): its cells and the index of each column's cell, shared like the values.</summary>
		private sealed class CachedRow
		{
			public NameValueStore Indexes = new NameValueStore();
			public EventQueue Entries = new EventQueue();
			public bool ReadOnly;
		}

		private readonly CachedRow cached;

		private List<string> ValuesOf(string name, bool create)
		{
			List<string> list;
			// The operations' outputs stand in their namespace (sps:title); a reader may name them
			// without it (title).
			if (this.values.TryGetValue(name, out list)) return list;
			if (!create && name.IndexOf(':') < 0) this.values.TryGetValue(SharePointConnectionBuilder.ProviderAlias + ":" + name, out list);
			// A row passed as it is gives the cell of the column (a list for several values).
			object index;
			if (!create && list == null && this.cached.ReadOnly && this.cached.Indexes.TryGetValue(name, out index) && index is int && (int)index < this.cached.Entries.Count)
			{
				object cell = this.cached.Entries[(int)index];
				list = new List<string>();
				if (cell is EventQueue) foreach (object value in (EventQueue)cell) list.Add(value == null ? null : value.ToString());
				else list.Add(cell == null ? null : cell.ToString());
			}
			if (create)
			{
				list = new List<string>();
				this.values[name] = list;
				this.names.Add(name);
			}
			return list;
		}

		private bool qualifiedNames;

		/// <summary>Whether the values of joined tables stand under "table.column" (lower case) rather than "table_column".</summary>
		public bool UsesQualifiedNames() { return this.qualifiedNames; }

		public void SetQualifiedNames(bool value) { this.qualifiedNames = value; }

		/// <summary>The (first) value under the name, or null.</summary>
		public string GetValue(string name)
		{
			List<string> list = this.ValuesOf(name, false);
			return list == null || list.Count == 0 ? null : list[0];
		}

		/// <summary>The value under the name at the index, or null.</summary>
		public string GetValueAt(string name, int index)
		{
			List<string> list = this.ValuesOf(name, false);
			return list == null || index < 0 || index >= list.Count ? null : list[index];
		}

		/// <summary>How many values stand under the name.</summary>
		public int GetIndex(string name)
		{
			List<string> list = this.ValuesOf(name, false);
			return list == null ? 0 : list.Count;
		}

		/// <summary>Sets the value under the name (in place of any there); a name ending in # adds it as the next value under the name.</summary>
		public void PutValue(string name, string value)
		{
			if (name.Length > 1 && name.EndsWith("#"))
			{
				this.AddValue(name.Substring(0, name.Length - 1), value);
				return;
			}
			List<string> list = this.ValuesOf(name, true);
			list.Clear();
			list.Add(value);
		}

		/// <summary>Sets the value under the name at the index (the values before it made empty as needed).</summary>
		public void SetValueAt(string name, string value, int index)
		{
			List<string> list = this.ValuesOf(name, true);
			while (list.Count <= index) list.Add(null);
			list[index] = value;
		}

		/// <summary>Adds a value under the name.</summary>
		public void AddValue(string name, string value) { this.ValuesOf(name, true).Add(value); }

		/// <summary>Sets the values under the name from the list.</summary>
		public void SetValues(string name, EventQueue list)
		{
			List<string> target = this.ValuesOf(name, true);
			target.Clear();
			foreach (object value in list) target.Add(value == null ? null : value.ToString());
		}

		/// <summary>Removes the name and its values; "*" removes all.</summary>
		public void Remove(string name)
		{
			if (name == "*")
			{
				this.names.Clear();
				this.values.Clear();
				this.cached.ReadOnly = false;
				this.cached.Entries = new EventQueue();
				this.cached.Indexes = new NameValueStore();
				return;
			}
			if (this.values.Remove(name)) this.names.RemoveAll(delegate (string n) { return string.Equals(n, name, StringComparison.OrdinalIgnoreCase); });
		}

		/// <summary>The names set, in the order first set (not those of the cells of a row passed as it is).</summary>
		internal string[] SetNames() { return this.names.ToArray(); }

		/// <summary>The names, in the order first set (and those of the cells of a row passed as it is).</summary>
		public string[] GetNames()
		{
			if (!this.cached.ReadOnly) return this.names.ToArray();
			List<string> all = new List<string>(this.names);
			foreach (string name in this.cached.Indexes.Keys) if (!this.values.ContainsKey(name)) all.Add(name);
			return all.ToArray();
		}

		/// <summary>The values under the name; for "*" the names.</summary>
		public string[] GetValues(string name)
		{
			if (name == "*") return this.GetNames();
			List<string> list = this.ValuesOf(name, false);
			return list == null ? new string[0] : list.ToArray();
		}

		/// <summary>Takes the names and values of another item (in addition to its own).</summary>
		public void CopyFrom(BuilderState other)
		{
			foreach (string name in other.names)
			{
				List<string> list = this.ValuesOf(name, true);
				list.Clear();
				list.AddRange(other.values[name]);
			}
			// A row passed as it is brings its cells and their indexes (read when a name is asked:
			// the reader may still name more of them).
			if (other.cached.ReadOnly)
			{
				this.cached.ReadOnly = true;
				this.cached.Entries = other.cached.Entries;
				this.cached.Indexes = other.cached.Indexes;
			}
		}

		/// <summary>The column index map.</summary>
		public NameValueStore GetColumnMap() { return this.cached.Indexes; }

		/// <summary>Sets the column index map.</summary>
		public void SetColumnMap(NameValueStore indexes) { this.cached.Indexes = indexes; }

		/// <summary>The entries of the result.</summary>
		public EventQueue GetEntries() { return this.cached.Entries; }

		/// <summary>Sets the entries of the result.</summary>
		public void SetRow(EventQueue list) { this.cached.Entries = list; }

		/// <summary>Sets the read-only flag.</summary>
		public void SetReadOnly(bool value) { this.cached.ReadOnly = value; }

		/// <summary>The read-only flag.</summary>
		public bool IsReadOnly() { return this.cached.ReadOnly; }

		// The readable names the script runtime's operations (ListItemOperations.cs, BusItemCaller) call.

		/// <summary>Sets the value under the name; a name ending in # adds it as the next value under the name.</summary>
		public void SetValue(string name, string value)
		{
			if (name.EndsWith("#")) this.AddValue(name.Substring(0, name.Length - 1), value);
			else this.PutValue(name, value);
		}

		/// <summary>The item's values as a PropertyBag (the same values: what one sets, the other reads).</summary>
		public PropertyBag GetResult()
		{
			ArgumentWrapper wrapper = this as ArgumentWrapper;
			return wrapper != null ? wrapper.O() : new PropertyBag(this);
		}

		/// <summary>Sets the entries of the result.</summary>
		public void SetRow(ObjectList2 list)
		{
			EventQueue entries = new EventQueue();
			entries.AddRange(list);
			this.SetRow(entries);
		}
	}
}

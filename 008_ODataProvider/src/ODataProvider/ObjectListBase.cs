using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace ODataProvider
{
	/// <summary>
	/// The base of the metadata lists (tables, schemas, procedures, parameters): items by index or
	/// by key (case ignored), ordering, filtering by a LIKE pattern on a property, and the items'
	/// extra info. Each list names its key, comparison, property and filter hooks in its own way;
	/// the hooks below lead to one another so a list overrides one of each pair.
	/// </summary>
	internal abstract class ObjectListBase<T> where T : class
	{
		/// <summary>The items.</summary>
		protected internal ItemArray<T> g;

		protected ObjectListBase(T[] items) { this.g = new ItemArray<T>(items); }

		/// <summary>The number of items.</summary>
		public int e() { return this.g.Count; }

		/// <summary>Whether an item has the key (case ignored).</summary>
		public bool e(string key) { return this.FindIndex(null, key) >= 0; }

		/// <summary>The item at the index.</summary>
		public T h(int index)
		{
			if (index < 0 || index >= this.g.Count) this.ThrowInvalidIndex(index);
			return this.g[index];
		}

		/// <summary>The item with the key (case ignored).</summary>
		public T q(string key)
		{
			int index = this.FindIndex(null, key);
			if (index < 0) this.ThrowInvalidName(key);
			return this.g[index];
		}

		/// <summary>The index of the item with the key (case ignored), -1 when none; a property name picks another field than the key.</summary>
		public int FindIndex(string propertyName, string key)
		{
			for (int i = 0; i < this.g.Count; i++)
			{
				string value = propertyName == null ? this.GetKey(this.g[i]) : this.GetPropertyValue(this.g[i], propertyName);
				if (string.Equals(value, key, StringComparison.OrdinalIgnoreCase)) return i;
			}
			return -1;
		}

		/// <summary>Adds an item.</summary>
		public void Add(T item) { this.g.Add(item); }

		/// <summary>Adds the items.</summary>
		public void m(T[] items) { if (items != null) this.g.AddRange(items); }

		/// <summary>Keeps only the items every restriction lets through.</summary>
		public void s(ValueList<Restriction> restrictions)
		{
			foreach (Restriction restriction in restrictions)
			{
				T[] kept = this.Filter(restriction.w, restriction.Value, restriction.Property);
				this.g.Clear();
				this.g.AddRange(kept);
			}
		}

		/// <summary>Keeps only the items whose property matches the pattern (LIKE for context 5).</summary>
		public void s(int context, string pattern, string propertyName)
		{
			T[] kept = this.Filter(context, pattern, propertyName);
			this.g.Clear();
			this.g.AddRange(kept);
		}

		/// <summary>Sorts the items.</summary>
		public void Sort() { this.g.Sort(this.Compare); }

		/// <summary>Sorts the items.</summary>
		public void G() { this.Sort(); }

		/// <summary>Adds an item.</summary>
		public void Y(T item) { this.g.Add(item); }

		/// <summary>Puts the item at the index in place of the one there.</summary>
		public void Y(int index, T item) { this.g[index] = item; }

		/// <summary>The items as a list.</summary>
		public ValueList<T> h() { return new ValueList<T>(this.g); }

		/// <summary>The items the filter keeps.</summary>
		public T[] Filter(int context, string pattern, string propertyName)
		{
			List<T> kept = new List<T>();
			foreach (T item in this.g) if (this.ShouldInclude(item, context, pattern, propertyName)) kept.Add(item);
			return kept.ToArray();
		}

		/// <summary>Compares two names, case ignored; null sorts first.</summary>
		protected internal static int V(string first, string second) { return string.Compare(first ?? "", second ?? "", StringComparison.OrdinalIgnoreCase); }

		/// <summary>Whether the item's property matches the LIKE pattern (% any text, _ one character; case ignored); an empty pattern matches all.</summary>
		protected internal bool n(T item, int context, string pattern, string propertyName)
		{
			if (string.IsNullOrEmpty(pattern)) return true;
			string value = this.GetPropertyValue(item, propertyName) ?? "";
			string regex = "^" + Regex.Escape(pattern).Replace("%", ".*").Replace("_", ".") + "$";
			return Regex.IsMatch(value, regex, RegexOptions.IgnoreCase | RegexOptions.Singleline);
		}

		protected internal virtual string GetKey(T item) { return this.GetTableNameOf(item); }
		protected internal virtual string GetTableNameOf(T item) { return null; }
		protected internal virtual string GetPropertyValue(T item, string propertyName) { return this.GetFieldValue(item, propertyName); }
		protected internal virtual string GetFieldValue(T item, string propertyName) { return this.GetKey(item); }
		protected internal virtual bool ShouldInclude(T item, int context, string pattern, string propertyName) { return this.IsVisible(item, context, pattern, propertyName); }
		protected internal virtual bool IsVisible(T item, int context, string pattern, string propertyName) { return this.n(item, context, pattern, propertyName); }
		public virtual int Compare(T first, T second) { return this.CompareTables(first, second); }
		public virtual int CompareTables(T first, T second) { return V(this.GetKey(first), this.GetKey(second)); }
		protected internal virtual void ThrowInvalidIndex(int index) { this.ThrowInvalidTableName(index.ToString()); }
		protected internal virtual void ThrowInvalidTableName(string name) { throw new CompileException("SqlException", "Invalid item [" + name + "]."); }
		protected internal virtual void ThrowInvalidName(string name) { this.ThrowInvalidTableName(name); }

		// The extra info of an item, by index or by key, as each list names it.
		public virtual string GetExtraInfo2(string key, string name) { return null; }
		public virtual string GetExtraInfo3(int index, string name) { return null; }
		public virtual string GetExtraInfo4(string key, string name) { return null; }
		public virtual string GetExtraInfo5(int index, string name) { return null; }
		public virtual string GetExtraInfo6(string key, string name) { return null; }
		public virtual string GetExtraInfo7(int index, string name) { return null; }
		public virtual string[] ListExtraInfoNames2(int index, string name) { return new string[0]; }
		public virtual string[] ListExtraInfoNames3(string key) { return new string[0]; }
		public virtual string[] ListExtraInfoNames4(int index, string name) { return new string[0]; }
		public virtual string[] ListExtraInfoNames5(string key) { return new string[0]; }
		public virtual string[] ListExtraInfoNames6(int index, string name) { return new string[0]; }
		public virtual string[] ListExtraInfoNamesByName(string key) { return new string[0]; }
	}

	/// <summary>The items of a metadata list.</summary>
	internal sealed class ItemArray<T> : List<T>
	{
		public ItemArray(T[] items) : base(items ?? new T[0]) { }

		/// <summary>The items as an array.</summary>
		public T[] O() { return this.ToArray(); }
	}

	/// <summary>The engine-side messages and errors (no translations).</summary>
	internal static class ErrorFactory2
	{
		/// <summary>The message with its {n} places filled.</summary>
		public static string Format(string message, params object[] args) { return args == null || args.Length == 0 ? message : string.Format(message, args); }

		/// <summary>The message (no translation).</summary>
		public static string Localize(string message) { return message; }

		/// <summary>The message (no translation) with its {n} places filled.</summary>
		public static string Localize(string message, object[] args) { return Format(message, args); }

		/// <summary>An error with the code and the message, its {n} places filled.</summary>
		public static CompileException Create(string code, string message, params object[] args) { return new CompileException(code, Format(message, args)); }

		/// <summary>An error with the code and the message, its {n} places filled.</summary>
		public static CompileException CreateException(string code, string message, params object[] args) { return Create(code, message, args); }
	}
}

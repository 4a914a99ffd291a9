using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace GoogleSheets {
	/// <summary>The kinds of the nodes of a JSON tree: k an object, x an array, O a name and its value.</summary>
	internal enum JsonNodeKind {
		k,
		x,
		O
	}

	/// <summary>How a value is written in JSON: G as a string, y as true/false, a and akf as a number.</summary>
	internal static class CategoryCatalog<T> {
		public const int G = 0;
		public const int y = 1;
		public const int a = 2;
		public const int akf = a;
	}

	/// <summary>
	/// A node of a JSON tree: an object or an array with its nodes in order, or a name with a value
	/// of a kind (CategoryCatalog). K writes the node as JSON text.
	/// </summary>
	internal sealed class CategoryKind {
		private readonly JsonNodeKind kind;
		private string key;
		private readonly string value;
		private readonly int valueType = CategoryCatalog<CategoryKind>.G;
		private readonly List<CategoryKind> nodes = new List<CategoryKind>();
		private CategoryKind parent;
		private bool closed;

		public CategoryKind(JsonNodeKind kind) { this.kind = kind; }
		public CategoryKind(JsonNodeKind kind, string key, string value) { this.kind = kind; this.key = key; this.value = value; }
		public CategoryKind(JsonNodeKind kind, string key, string value, int valueType) : this(kind, key, value) { this.valueType = valueType; }

		public JsonNodeKind q() { return kind; }
		public string GetKey() { return key; }
		public void v(string key) { this.key = key; }
		/// <summary>Closes the node: nothing more is added to it.</summary>
		public void v() { closed = true; }
		public CategoryKind n() { return parent; }
		public void R(CategoryKind parent) { this.parent = parent; }

		public void E(CategoryKind node) {
			if (closed) throw new InvalidOperationException("The JSON node is closed.");
			node.parent = this;
			nodes.Add(node);
		}

		/// <summary>The node named so among this object's nodes (null when absent).</summary>
		public CategoryKind Find(string name) {
			foreach (CategoryKind node in nodes) if (node.key == name) return node;
			return null;
		}

		public int Count() { return nodes.Count; }
		internal void SetAt(int index, CategoryKind node) { node.parent = this; if (node.key == null && kind == JsonNodeKind.k) node.key = nodes[index].key; nodes[index] = node; }
		public CategoryKind At(int index) { return nodes[index]; }

		/// <summary>
		/// Writes the node as JSON (its name first when it is a member of an object). With
		/// suppressSingleValues an array holding one plain value is written as that value.
		/// </summary>
		public void K(string prefix, TextBuilder builder, bool suppressSingleValues) {
			if (!string.IsNullOrEmpty(prefix)) builder.Append(prefix);
			switch (kind) {
				case JsonNodeKind.O:
					WriteValue(builder);
					break;
				case JsonNodeKind.k:
					builder.Append('{');
					for (int i = 0; i < nodes.Count; i++) {
						if (i > 0) builder.Append(',');
						builder.Append(ErrorContext.Yz(nodes[i].key ?? "", true)).Append(':');
						nodes[i].K("", builder, suppressSingleValues);
					}
					builder.Append('}');
					break;
				default:
					if (suppressSingleValues && nodes.Count == 1 && nodes[0].kind == JsonNodeKind.O) {
						nodes[0].WriteValue(builder);
						break;
					}
					builder.Append('[');
					for (int i = 0; i < nodes.Count; i++) {
						if (i > 0) builder.Append(',');
						nodes[i].K("", builder, suppressSingleValues);
					}
					builder.Append(']');
					break;
			}
		}

		private void WriteValue(TextBuilder builder) {
			if (value == null) { builder.Append("null"); return; }
			if (valueType == CategoryCatalog<CategoryKind>.y) builder.Append(ErrorContext.ToBool(value, false) ? "true" : "false");
			else if (valueType == CategoryCatalog<CategoryKind>.a) builder.Append(value.Trim());
			else builder.Append(ErrorContext.Yz(value, true));
		}
	}

	/// <summary>
	/// Builds the JSON body of a request from paths and values: "/json/requests[0]/addSheet/
	/// properties/title" names the member title of the object properties of the object addSheet of
	/// the first object of the array requests. The first segment names the document (json); empty
	/// segments are skipped. h sets a value of a kind, p a number.
	/// </summary>
	internal sealed class BatchBuilder {
		private readonly CategoryKind root = new CategoryKind(JsonNodeKind.k);

		public void p(string path, string value) { h(path, value, CategoryCatalog<CategoryKind>.a); }

		public void h(string path, string value, int valueType) {
			List<string> segments = new List<string>();
			foreach (string segment in (path ?? "").Split('/')) if (segment.Length > 0) segments.Add(segment);
			if (segments.Count < 2) throw new ApiException("500", "The JSON path {0} names no member.", path);
			CategoryKind node = root;
			for (int i = 1; i < segments.Count; i++) {
				bool last = i == segments.Count - 1;
				string name = segments[i];
				List<int> indexes = new List<int>();
				int open = name.IndexOf('[');
				if (open > 0) {
					foreach (string part in name.Substring(open + 1).TrimEnd(']').Split(new string[] { "][" }, StringSplitOptions.None))
						indexes.Add(int.Parse(part, CultureInfo.InvariantCulture));
					name = name.Substring(0, open);
				}
				if (indexes.Count == 0) {
					if (last) { Replace(node, name, new CategoryKind(JsonNodeKind.O, name, value, valueType)); return; }
					CategoryKind child = node.Find(name);
					if (child == null || child.q() != JsonNodeKind.k) { child = new CategoryKind(JsonNodeKind.k); child.v(name); node.E(child); }
					node = child;
					continue;
				}
				CategoryKind array = node.Find(name);
				if (array == null || array.q() != JsonNodeKind.x) { array = new CategoryKind(JsonNodeKind.x); array.v(name); node.E(array); }
				for (int j = 0; j < indexes.Count; j++) {
					bool lastIndex = j == indexes.Count - 1;
					int index = indexes[j];
					JsonNodeKind itemKind = !lastIndex ? JsonNodeKind.x : last ? JsonNodeKind.O : JsonNodeKind.k;
					while (array.Count() <= index) array.E(itemKind == JsonNodeKind.O ? new CategoryKind(JsonNodeKind.O, null, null) : new CategoryKind(itemKind));
					if (lastIndex && last) { ReplaceAt(array, index, new CategoryKind(JsonNodeKind.O, null, value, valueType)); return; }
					array = array.At(index);
				}
				node = array;
			}
		}

		private static void Replace(CategoryKind node, string name, CategoryKind value) {
			CategoryKind existing = node.Find(name);
			if (existing == null) { node.E(value); return; }
			for (int i = 0; i < node.Count(); i++) if (node.At(i) == existing) { ReplaceAt(node, i, value); return; }
		}

		private static void ReplaceAt(CategoryKind node, int index, CategoryKind value) {
			node.SetAt(index, value);
		}

		public override string ToString() {
			TextBuilder builder = new TextBuilder();
			root.K("", builder, false);
			return builder.ToString();
		}
	}
}

using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace GoogleCalendarProvider {
	/// <summary>
	/// Turns a JSON response into rows. The document's root is the path "/json"; every element at
	/// a repeat path (an array's items, or an object) becomes one row. A row holds the element's
	/// values by name: a nested object's names are joined with '_' (start_dateTime), the first
	/// object of an array is named without an index and the next ones with it (attendees_email,
	/// attendees_1_email, ...), and an array of plain values is one value joined by the value
	/// separator. The extra paths add a value found elsewhere in the document (such as
	/// "/json/nextPageToken") to every row under a name; the column paths add an element's JSON
	/// text under a name. Each row is put in the context's table row and handed to the row
	/// callback, or without one kept in the decoded rows. The rows of one document share one
	/// column map holding the fields of all of them.
	/// </summary>
	internal class JsonRowDecoder {
		public const int DefaultMode = 0;

		private readonly HttpClientHelper context;
		private readonly StringBuilder text = new StringBuilder();
		private IRowCallback rowCallback;
		private string valueSeparator = ",";
		private ObjectDictionary extraPaths = new ObjectDictionary();
		private ObjectDictionary columnPaths = new ObjectDictionary();
		private SimpleList<string> repeatPaths = new SimpleList<string>();
		private SimpleList<HttpHeaderSet> decodedRows = new SimpleList<HttpHeaderSet>();
		private int rowCount;
		private int mode = DefaultMode;
		private bool extraXml, stripNullNamespaces;
		private string mimeType;

		public JsonRowDecoder(HttpClientHelper context) { this.context = context; }

		public void setRowCallback(IRowCallback value) { rowCallback = value; }
		public void setExtraXml(bool value) { extraXml = value; }
		public void setValueSeparator(string value) { valueSeparator = value; }
		public void setMode(int value) { mode = value; }
		public void setColumns(ObjectDictionary value) { columnPaths = value ?? new ObjectDictionary(); }
		public void setStripNullNamespaces(bool value) { stripNullNamespaces = value; }
		public void setMimeType(string value) { mimeType = value; }
		public void setXPaths(ObjectDictionary extra, SimpleList<string> repeat, bool value) {
			extraPaths = extra ?? new ObjectDictionary();
			repeatPaths = repeat ?? new SimpleList<string>();
		}
		public int getRowCount() { return rowCount; }
		public SimpleList<HttpHeaderSet> getDecodedRows() { return decodedRows; }

		/// <summary>Adds a piece of the document.</summary>
		public void data(string chunk) { text.Append(chunk); }

		/// <summary>Decodes the document given in pieces.</summary>
		public void finish() {
			string s = text.ToString();
			text.Length = 0;
			if (s.Trim().Length == 0) return;
			Decode(new JsonParser(s).ParseDocument(), repeatPaths);
		}

		/// <summary>Decodes a whole document with one repeat path.</summary>
		public void decodeText(string document, string path) {
			if (string.IsNullOrEmpty(document) || document.Trim().Length == 0) return;
			object root;
			try {
				root = new JsonParser(document).ParseDocument();
			} catch (FormatException) {
				return;
			}
			SimpleList<string> paths = new SimpleList<string>();
			paths.Add(path);
			Decode(root, paths);
		}

		private void Decode(object root, SimpleList<string> paths) {
			List<object> elements = new List<object>();
			foreach (string path in paths) {
				object found = Find(root, path);
				IList list = found as IList;
				if (list != null) foreach (object item in list) elements.Add(item);
				else if (found != null) elements.Add(found);
			}
			rowCount += elements.Count;
			// All the rows are made before the first is handed on, on one column map, so the map
			// already holds every field of the result when the first row is handled.
			ObjectDictionary map = rowCallback != null ? context.getTableRow().getColumnMap() : null;
			List<HttpHeaderSet> rows = new List<HttpHeaderSet>();
			foreach (object element in elements) {
				HttpHeaderSet row = new HttpHeaderSet();
				if (map != null) row.setColumnMap(map);
				Flatten(element, "", row);
				foreach (DictionaryEntry e in extraPaths) {
					string v = Scalar(Find(root, (string)e.Key));
					if (v != null) row.setValue((string)e.Value, v);
				}
				foreach (DictionaryEntry e in columnPaths) {
					object v = Find(element, "/json/" + ((string)e.Key).TrimStart('/'));
					if (v != null) row.setValue((string)e.Value, JsonParser.Write(v));
				}
				rows.Add(row);
			}
			foreach (HttpHeaderSet row in rows) {
				if (rowCallback != null) {
					context.setTableRow(row);
					rowCallback.onRow(context);
				}
				else decodedRows.Add(row);
			}
		}

		private static object Find(object root, string path) {
			string[] steps = path.Trim('/').Split('/');
			if (steps.Length == 0 || steps[0] != "json") return null;
			object current = root;
			for (int i = 1; i < steps.Length && current != null; i++) {
				IDictionary map = current as IDictionary;
				current = map != null && map.Contains(steps[i]) ? map[steps[i]] : null;
			}
			return current;
		}

		private void Flatten(object value, string prefix, HttpHeaderSet row) {
			IDictionary map = value as IDictionary;
			IList list = value as IList;
			if (map != null) {
				foreach (DictionaryEntry e in map) Flatten(e.Value, prefix.Length == 0 ? (string)e.Key : prefix + "_" + e.Key, row);
			} else if (list != null) {
				bool plain = true;
				foreach (object item in list) if (item is IDictionary || item is IList) plain = false;
				if (plain) {
					List<string> parts = new List<string>();
					foreach (object item in list) if (item != null) parts.Add(Scalar(item));
					if (parts.Count > 0) row.setValue(prefix, string.Join(valueSeparator, parts.ToArray()));
				} else {
					for (int i = 0; i < list.Count; i++) Flatten(list[i], i == 0 ? prefix : prefix + "_" + i, row);
				}
			} else if (value != null) {
				row.setValue(prefix.Length == 0 ? "value" : prefix, Scalar(value));
			}
		}

		private static string Scalar(object value) {
			if (value == null || value is IDictionary || value is IList) return null;
			if (value is bool) return (bool)value ? "true" : "false";
			return Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Reads JSON into ordered maps (objects), lists (arrays), strings, numbers kept as their
		/// text, booleans and null.
		/// </summary>
		private sealed class JsonParser {
			private readonly string s;
			private int pos;
			public JsonParser(string s) { this.s = s; }

			public object ParseDocument() {
				object v = Value();
				Skip();
				if (pos < s.Length) throw new FormatException("Unexpected text after the JSON document at " + pos);
				return v;
			}

			private void Skip() { while (pos < s.Length && char.IsWhiteSpace(s[pos])) pos++; }

			private object Value() {
				Skip();
				if (pos >= s.Length) throw new FormatException("Unexpected end of the JSON document");
				char c = s[pos];
				if (c == '{') {
					pos++;
					System.Collections.Specialized.OrderedDictionary map = new System.Collections.Specialized.OrderedDictionary();
					Skip();
					if (s[pos] == '}') { pos++; return map; }
					while (true) {
						Skip();
						string key = String();
						Skip();
						Expect(':');
						map[key] = Value();
						Skip();
						if (s[pos] == ',') { pos++; continue; }
						Expect('}');
						return map;
					}
				}
				if (c == '[') {
					pos++;
					ArrayList list = new ArrayList();
					Skip();
					if (s[pos] == ']') { pos++; return list; }
					while (true) {
						list.Add(Value());
						Skip();
						if (s[pos] == ',') { pos++; continue; }
						Expect(']');
						return list;
					}
				}
				if (c == '"') return String();
				if (Word("true")) return true;
				if (Word("false")) return false;
				if (Word("null")) return null;
				int start = pos;
				while (pos < s.Length && "+-0123456789.eE".IndexOf(s[pos]) >= 0) pos++;
				if (pos == start) throw new FormatException("Unexpected character '" + c + "' in the JSON document at " + pos);
				return new Number(s.Substring(start, pos - start));
			}

			/// <summary>A JSON number, kept as its text.</summary>
			private sealed class Number {
				private readonly string text;
				public Number(string text) { this.text = text; }
				public override string ToString() { return text; }
			}

			private bool Word(string w) {
				if (string.CompareOrdinal(s, pos, w, 0, w.Length) != 0) return false;
				pos += w.Length;
				return true;
			}

			private void Expect(char c) {
				if (pos >= s.Length || s[pos] != c) throw new FormatException("Expected '" + c + "' in the JSON document at " + pos);
				pos++;
			}

			private string String() {
				Expect('"');
				StringBuilder sb = new StringBuilder();
				while (pos < s.Length && s[pos] != '"') {
					char c = s[pos++];
					if (c != '\\') { sb.Append(c); continue; }
					char e = s[pos++];
					switch (e) {
						case 'b': sb.Append('\b'); break;
						case 'f': sb.Append('\f'); break;
						case 'n': sb.Append('\n'); break;
						case 'r': sb.Append('\r'); break;
						case 't': sb.Append('\t'); break;
						case 'u': sb.Append((char)int.Parse(s.Substring(pos, 4), NumberStyles.HexNumber)); pos += 4; break;
						default: sb.Append(e); break;
					}
				}
				Expect('"');
				return sb.ToString();
			}

			/// <summary>Writes a parsed value back as JSON text.</summary>
			public static string Write(object v) {
				StringBuilder sb = new StringBuilder();
				Write(v, sb);
				return sb.ToString();
			}

			private static void Write(object v, StringBuilder sb) {
				IDictionary map = v as IDictionary;
				IList list = v as IList;
				if (map != null) {
					sb.Append('{');
					bool first = true;
					foreach (DictionaryEntry e in map) {
						if (!first) sb.Append(',');
						first = false;
						Quote((string)e.Key, sb);
						sb.Append(':');
						Write(e.Value, sb);
					}
					sb.Append('}');
				} else if (list != null) {
					sb.Append('[');
					for (int i = 0; i < list.Count; i++) { if (i > 0) sb.Append(','); Write(list[i], sb); }
					sb.Append(']');
				} else if (v == null) sb.Append("null");
				else if (v is bool) sb.Append((bool)v ? "true" : "false");
				else if (v is string) Quote((string)v, sb);
				else sb.Append(v);
			}

			private static void Quote(string v, StringBuilder sb) {
				sb.Append('"');
				foreach (char c in v) {
					if (c == '"' || c == '\\') sb.Append('\\').Append(c);
					else if (c < ' ') sb.Append("\\u").Append(((int)c).ToString("x4"));
					else sb.Append(c);
				}
				sb.Append('"');
			}
		}
	}
}

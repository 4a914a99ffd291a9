using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Web.Script.Serialization;

namespace GoogleSheets {
	/// <summary>A component stream read as a framework stream (the JSON component reads its input through it).</summary>
	internal sealed class ComponentStream : Stream {
		private readonly IStream source;
		public ComponentStream(IStream source) { this.source = source; }
		public override bool CanRead { get { return true; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return false; } }
		public override long Length { get { return source.ro(); } }
		public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
		public override int Read(byte[] buffer, int offset, int count) {
			if (offset == 0 && count == buffer.Length) return source.ro(buffer);
			byte[] part = new byte[count];
			int read = source.ro(part);
			if (read > 0) Array.Copy(part, 0, buffer, offset, read);
			return read;
		}
		public override void Flush() { }
		public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
		public override void SetLength(long value) { throw new NotSupportedException(); }
		public override void Write(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
	}

	/// <summary>What the JSON component's engine tells its owner as it reads: an object or array starts or ends, a name, a value.</summary>
	internal interface IStructuredWriter {
		void ForwardStart(string text);
		void ForwardEnd(string text);
		void ForwardName(string text);
		void ForwardValue(string text);
	}

	/// <summary>The owner of a JSON component, told of its messages (H), the names (Y) and values (a) read, the starts (V) and ends (i) of objects and arrays, and the text written (N). Each does nothing unless a subclass takes it.</summary>
	internal class ContentHandler {
		public virtual void H(int code, string message) { }
		public virtual void a(string text) { }
		public virtual void Y(string text) { }
		public virtual void V(string text) { }
		public virtual void i(string text) { }
		public virtual void N(string text) { }
	}

	/// <summary>A child of the current JSON element: its name (I) and text (m).</summary>
	internal sealed class JsonNode {
		private readonly string name;
		private readonly string text;
		public JsonNode(string name, string text) { this.name = name; this.text = text; }
		public string I() { return name; }
		public string m() { return text; }
	}

	/// <summary>The steps of the current path: q their names, C their indexes (from 1; 0 for a member), d their number.</summary>
	internal sealed class PathTable {
		private readonly List<string> names = new List<string>();
		private readonly List<int> indexes = new List<int>();
		public void Add(string name, int index) { names.Add(name); indexes.Add(index); }
		public string q(int index) { return names[index]; }
		public int C(int index) { return indexes[index]; }
		public int d() { return names.Count; }
	}

	/// <summary>
	/// The engine of the JSON component (StructuredWriter): it reads a document given in pieces
	/// (B) or whole (FY), telling its owner of each start, end, name and value, and keeps it to be
	/// walked by path ("/json/files/[2]/name": Fb sets it, FQ moves to it when it is there): XElement qS, XParent qr,
	/// XSubTree qm, XText qJ, XChildren qa, the path's steps qd. Its options (cache the content, raw
	/// strings, extra characters, events on brackets, zero-based paths, the name stack, the input
	/// format, the string options, the record delimiters, the path notation, events for XML) are kept
	/// for the owner to read back; the document is always kept.
	/// </summary>
	internal sealed class ParserEngine {
		private readonly IStructuredWriter owner;
		private readonly StringBuilder pending = new StringBuilder();
		private object root;
		private bool loaded;
		private readonly List<KeyValuePair<string, object>> trail = new List<KeyValuePair<string, object>>();
		private string path = "/json";

		private bool buildDom = true, cacheContent = true, rawString, ignoreExtra, bracketEvents, zeroBased, nameStack, endBeforeUpdate, textForComplex, xmlEvents;
		private int stringMode, inputFormat, notation;
		private string recordStart = "", recordEnd = "";

		public ParserEngine(object owner, object syncRoot) { this.owner = owner as IStructuredWriter; }

		public bool B() { return buildDom; }
		public void E(bool value) { buildDom = value; }
		public bool qP() { return cacheContent; }
		public void O(bool value) { cacheContent = value; }
		public bool u() { return rawString; }
		public void v(bool value) { rawString = value; }
		public bool h() { return ignoreExtra; }
		public void C(bool value) { ignoreExtra = value; }
		public bool O() { return bracketEvents; }
		public void p(bool value) { bracketEvents = value; }
		public bool z() { return zeroBased; }
		public void m(bool value) { zeroBased = value; }
		public bool K() { return nameStack; }
		public void h(bool value) { nameStack = value; }
		public bool qX() { return endBeforeUpdate; }
		public void n(bool value) { endBeforeUpdate = value; }
		public bool qq() { return textForComplex; }
		public void I(bool value) { textForComplex = value; }
		public bool qc() { return xmlEvents; }
		public void FA(bool value) { xmlEvents = value; }
		public int I() { return stringMode; }
		public void s(int value) { stringMode = value; }
		public int n() { return inputFormat; }
		public void A(int value) { inputFormat = value; }
		public int y() { return notation; }
		public void g(int value) { notation = value; }
		public string m() { return recordStart; }
		public void F(string value) { recordStart = value ?? ""; }
		public string d() { return recordEnd; }
		public void d(string value) { recordEnd = value ?? ""; }

		/// <summary>Forgets the document.</summary>
		public void q() { pending.Length = 0; root = null; loaded = false; trail.Clear(); path = "/json"; }
		public void Dispose() { q(); }

		/// <summary>0 before a document is read, 2 once one is.</summary>
		public int qn() { return loaded ? 2 : 0; }

		/// <summary>A piece of the document; it is read once it is whole.</summary>
		public void B(char[] text, int offset, int count) {
			pending.Append(text, offset, count);
			string all = pending.ToString().Trim();
			if (all.Length > 0 && Balanced(all)) { pending.Length = 0; FY(all); }
		}

		/// <summary>Reads a whole document.</summary>
		public void FY(string text) {
			try {
				root = new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(text ?? "");
			} catch (ArgumentException e) {
				throw new ComponentException(603, "Invalid JSON: " + e.Message);
			}
			loaded = true;
			trail.Clear();
			path = "/json";
			Events(null, root);
		}

		public string ql() { return path; }
		public void Fb(string value) {
			List<KeyValuePair<string, object>> found = Resolve(value);
			if (found == null) throw new ComponentException(602, "XPath not found: " + value + ".");
			trail.Clear();
			trail.AddRange(found);
			path = PathOf(trail);
		}
		/// <summary>Moves to the path when it names an element (true), else stays (false).</summary>
		public bool FQ(string value) {
			List<KeyValuePair<string, object>> found = Resolve(value);
			if (found == null) return false;
			trail.Clear();
			trail.AddRange(found);
			path = PathOf(trail);
			return true;
		}
		public bool FF(string value) { return FQ(value); }

		/// <summary>The current element's name, its parent's, its JSON, its text.</summary>
		public string qS() { return trail.Count == 0 ? "json" : trail[trail.Count - 1].Key; }
		public string qr() { return trail.Count <= 1 ? (trail.Count == 1 ? "json" : "") : trail[trail.Count - 2].Key; }
		public string qm() { return Serialize(Current()); }
		public string qJ() { return Text(Current()); }

		public ItemList qa() {
			ItemList children = new ItemList();
			foreach (KeyValuePair<string, object> child in JsonReader.Members(Current())) children.Add(new JsonNode(child.Key, Text(child.Value)));
			return children;
		}

		public PathTable qd() {
			PathTable table = new PathTable();
			foreach (KeyValuePair<string, object> step in trail) table.Add(step.Key.StartsWith("[") ? "" : step.Key, step.Key.StartsWith("[") ? int.Parse(step.Key.Trim('[', ']'), CultureInfo.InvariantCulture) : 0);
			return table;
		}

		private object Current() {
			if (!loaded) throw new ComponentException(602, "No JSON document has been read.");
			return trail.Count == 0 ? root : trail[trail.Count - 1].Value;
		}

		private List<KeyValuePair<string, object>> Resolve(string value) {
			if (!loaded || value == null) return null;
			List<KeyValuePair<string, object>> steps = new List<KeyValuePair<string, object>>();
			string[] parts = value.Split('/');
			int first = 0;
			if (value.StartsWith("/")) {
				if (parts.Length < 2 || parts[1] != "json") return null;
				first = 2;
			} else {
				steps.AddRange(trail);
			}
			for (int i = first; i < parts.Length; i++) {
				string step = parts[i];
				if (step.Length == 0 || step == ".") continue;
				if (step == "..") { if (steps.Count > 0) steps.RemoveAt(steps.Count - 1); continue; }
				object node = steps.Count == 0 ? root : steps[steps.Count - 1].Value;
				KeyValuePair<string, object>? child = Child(node, step);
				if (child == null) return null;
				steps.Add(child.Value);
			}
			return steps;
		}

		private KeyValuePair<string, object>? Child(object node, string step) {
			if (step.StartsWith("[") && step.EndsWith("]")) {
				int n;
				if (!int.TryParse(step.Substring(1, step.Length - 2), NumberStyles.Integer, CultureInfo.InvariantCulture, out n)) return null;
				if (zeroBased) n++;
				List<KeyValuePair<string, object>> members = JsonReader.Members(node);
				if (n < 1 || n > members.Count) return null;
				return members[n - 1];
			}
			IDictionary<string, object> map = node as IDictionary<string, object>;
			object value;
			if (map == null || !map.TryGetValue(step, out value)) return null;
			return new KeyValuePair<string, object>(step, value);
		}


		private static string PathOf(List<KeyValuePair<string, object>> steps) {
			StringBuilder text = new StringBuilder("/json");
			foreach (KeyValuePair<string, object> step in steps) text.Append('/').Append(step.Key);
			return text.ToString();
		}

		private string Text(object value) {
			if (value == null) return "null";
			if (value is string) return rawString ? Serialize(value) : (string)value;
			if (value is bool) return (bool)value ? "true" : "false";
			if (value is IDictionary || value is object[]) return textForComplex ? Serialize(value) : "";
			return Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		private static string Serialize(object value) { return new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Serialize(value); }

		private void Events(string name, object value) {
			if (owner == null) return;
			if (name != null) owner.ForwardName(name);
			IDictionary<string, object> map = value as IDictionary<string, object>;
			object[] items = value as object[];
			if (map != null) {
				owner.ForwardStart("{");
				foreach (KeyValuePair<string, object> member in map) Events(member.Key, member.Value);
				owner.ForwardEnd("}");
			} else if (items != null) {
				owner.ForwardStart("[");
				foreach (object item in items) Events(null, item);
				owner.ForwardEnd("]");
			} else {
				owner.ForwardValue(Text(value));
			}
		}

		/// <summary>Whether the text is a whole JSON document (its brackets closed, outside strings).</summary>
		private static bool Balanced(string text) {
			int depth = 0;
			bool inString = false, escaped = false;
			foreach (char c in text) {
				if (inString) {
					if (escaped) escaped = false;
					else if (c == '\\') escaped = true;
					else if (c == '"') inString = false;
					continue;
				}
				if (c == '"') inString = true;
				else if (c == '{' || c == '[') depth++;
				else if (c == '}' || c == ']') depth--;
			}
			return depth == 0 && !inString;
		}
	}
}

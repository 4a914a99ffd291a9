using System;
using System.Text;
using System.Text.RegularExpressions;

namespace ceo190K {
	/// <summary>
	/// A node of the JSON document the path writer JsonPathWriter builds: a name, a value and a kind (w a string,
	/// F a literal written as given, akk an object, Q an array), with its child nodes in order. K
	/// writes the node: objects as {"name": value, ...}, arrays as [value, ...] (the names of an
	/// array's entries are left out), strings quoted and escaped, literals as they are.
	/// </summary>
	internal class JsonNode {
		public static readonly int w = 1;
		public static readonly int F = 2;
		public static readonly int akk = 3;
		public static readonly int Q = 4;

		private string name;
		private string value;
		private int kind;
		private ObjectList children = new ObjectList();

		public JsonNode(string name, string value) : this(name, value, w) { }

		public JsonNode(string name, string value, int kind) {
			this.name = name;
			this.value = value;
			this.kind = kind;
		}

		public JsonNode(string name, int kind, ObjectList children) : this(name, "", kind) {
			this.children = children;
		}

		public string T() { return name; }
		public void L(string newName) { name = newName; }
		public string G() { return value; }
		public void G(string newValue) { value = newValue; }
		public int m() { return kind; }
		public void f(int newKind) { kind = newKind; }
		public ObjectList E() { return children; }
		public JsonNode Y(int index) { return (JsonNode)children.Get(index); }
		public void D(JsonNode child) { children.Add(child); }
		public void r() { children = new ObjectList(); }

		/// <summary>Writes the node's value (its name is written by the object that holds it).</summary>
		public void K(string indent, TextBuilder builder, bool pretty) {
			bool container = kind == akk || kind == Q || children.Size() > 0;
			if (!container) {
				if (value == null) {
					builder.Append("null");
				} else if (kind == F) {
					// A literal list is built with a comma after every entry (GraphSendMailProcedure): the comma before its closing bracket goes.
					builder.Append(Regex.Replace(value, @",\s*([\]}])\s*$", "$1"));
				} else {
					builder.Append("\"").Append(AL.EscapeJson(value)).Append("\"");
				}
				return;
			}
			bool array = kind == Q;
			string inner = indent + "  ";
			builder.Append(array ? "[" : "{");
			for (int i = 0; i < children.Size(); i++) {
				JsonNode child = Y(i);
				builder.Append(i > 0 ? "," : "");
				if (pretty) {
					builder.Append("\n").Append(inner);
				}
				if (!array) {
					builder.Append("\"").Append(AL.EscapeJson(child.T())).Append("\":").Append(pretty ? " " : "");
				}
				child.K(inner, builder, pretty);
			}
			if (pretty && children.Size() > 0) {
				builder.Append("\n").Append(indent);
			}
			builder.Append(array ? "]" : "}");
		}
	}
}

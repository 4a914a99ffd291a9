using System;
using System.Text;
using System.Text.RegularExpressions;

namespace ceo190K {
	/// <summary>
	/// A node of the JSON document the path writer JsonPathWriter builds: a name, a value and a kind (StringKind a string,
	/// LiteralKind a literal written as given, ObjectKind an object, ArrayKind an array), with its child nodes in order. Write
	/// writes the node: objects as {"name": value, ...}, arrays as [value, ...] (the names of an
	/// array's entries are left out), strings quoted and escaped, literals as they are.
	/// </summary>
	internal class JsonNode {
		public static readonly int StringKind = 1;
		public static readonly int LiteralKind = 2;
		public static readonly int ObjectKind = 3;
		public static readonly int ArrayKind = 4;

		private string name;
		private string value;
		private int kind;
		private ObjectList children = new ObjectList();

		public JsonNode(string name, string value) : this(name, value, StringKind) { }

		public JsonNode(string name, string value, int kind) {
			this.name = name;
			this.value = value;
			this.kind = kind;
		}

		public JsonNode(string name, int kind, ObjectList children) : this(name, "", kind) {
			this.children = children;
		}

		public string GetName() { return name; }
		public void SetName(string newName) { name = newName; }
		public string GetValue() { return value; }
		public void SetValue(string newValue) { value = newValue; }
		public int GetKind() { return kind; }
		public void SetKind(int newKind) { kind = newKind; }
		public ObjectList GetChildren() { return children; }
		public JsonNode GetChild(int index) { return (JsonNode)children.Get(index); }
		public void AddChild(JsonNode child) { children.Add(child); }
		public void ClearChildren() { children = new ObjectList(); }

		/// <summary>Writes the node's value (its name is written by the object that holds it).</summary>
		public void Write(string indent, TextBuilder builder, bool pretty) {
			bool container = kind == ObjectKind || kind == ArrayKind || children.Size() > 0;
			if (!container) {
				if (value == null) {
					builder.Append("null");
				} else if (kind == LiteralKind) {
					// A literal list is built with a comma after every entry (GraphSendMailProcedure): the comma before its closing bracket goes.
					builder.Append(Regex.Replace(value, @",\s*([\]}])\s*$", "$1"));
				} else {
					builder.Append("\"").Append(AL.EscapeJson(value)).Append("\"");
				}
				return;
			}
			bool array = kind == ArrayKind;
			string inner = indent + "  ";
			builder.Append(array ? "[" : "{");
			for (int i = 0; i < children.Size(); i++) {
				JsonNode child = GetChild(i);
				builder.Append(i > 0 ? "," : "");
				if (pretty) {
					builder.Append("\n").Append(inner);
				}
				if (!array) {
					builder.Append("\"").Append(AL.EscapeJson(child.GetName())).Append("\":").Append(pretty ? " " : "");
				}
				child.Write(inner, builder, pretty);
			}
			if (pretty && children.Size() > 0) {
				builder.Append("\n").Append(indent);
			}
			builder.Append(array ? "]" : "}");
		}
	}
}

using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Linq;

namespace FacebookConnector
{
	/// <summary>The kind of a value a nested part is written with (XmlEmitter.c): a string is quoted, the others are written as they read.</summary>
	internal enum SerializerKind
	{
		String,
		Number,
		Boolean,
		Null,
		/// <summary>A value that is JSON text already, written as it reads.</summary>
		Raw
	}

	/// <summary>The default value of a type (ajt).</summary>
	internal static class TypeDefaults<T>
	{
		public static readonly T ajt = default(T);
	}

	/// <summary>Takes the rows the XML-to-JSON writer builds: one context at a time (T) or a batch of rows (n).</summary>
	internal interface NodeSink
	{
		void T(IRequestContext context);
		void n(ResultList<IParameterBag> rows);
	}

	/// <summary>
	/// The steps of a path a nested part is written under: /a/b[1]/c@d reads as element a, the
	/// second b, c, and attribute d of it (a step without an index has -1).
	/// </summary>
	internal static class NestedPath
	{
		public static List<KeyValuePair<string, int>> Steps(string path, out string attribute)
		{
			attribute = null;
			int at = path.IndexOf('@');
			if (at >= 0)
			{
				attribute = path.Substring(at + 1);
				path = path.Substring(0, at);
			}
			List<KeyValuePair<string, int>> steps = new List<KeyValuePair<string, int>>();
			foreach (string part in path.Split('/'))
			{
				if (part.Length == 0) continue;
				int bracket = part.IndexOf('[');
				int index = -1;
				string name = part;
				if (bracket > 0 && part.EndsWith("]"))
				{
					int.TryParse(part.Substring(bracket + 1, part.Length - bracket - 2), out index);
					name = part.Substring(0, bracket);
				}
				steps.Add(new KeyValuePair<string, int>(name, index));
			}
			return steps;
		}
	}

	/// <summary>
	/// Writes a nested part as XML text, the writer's xml format (the name is the writer's): b puts a
	/// value at a path (an element's text, or an attribute after '@'), x starts over, q whether the
	/// XML declaration is written, KeepRoot whether the first step's element is written around the
	/// rest (else only what it holds); ToString gives the text.
	/// </summary>
	internal class JsonEmitter
	{
		private XElement root;
		private bool declaration;
		protected bool KeepRoot = true;

		public void x() { root = null; }
		public void q(bool writeDeclaration) { declaration = writeDeclaration; }

		public void b(string path, string value)
		{
			string attribute;
			List<KeyValuePair<string, int>> steps = NestedPath.Steps(path, out attribute);
			if (steps.Count == 0) return;
			if (root == null) root = new XElement(XmlConvert.EncodeLocalName(steps[0].Key));
			XElement at = root;
			for (int i = 1; i < steps.Count; i++)
			{
				XName name = XmlConvert.EncodeLocalName(steps[i].Key);
				List<XElement> same = new List<XElement>(at.Elements(name));
				int index = Math.Max(0, steps[i].Value);
				while (same.Count <= index)
				{
					XElement child = new XElement(name);
					at.Add(child);
					same.Add(child);
				}
				at = same[index];
			}
			if (attribute != null) at.SetAttributeValue(XmlConvert.EncodeLocalName(attribute), value);
			else at.Value = value ?? "";
		}

		public override string ToString()
		{
			if (root == null) return "";
			string text = KeepRoot ? root.ToString(SaveOptions.DisableFormatting) : string.Concat(root.Nodes());
			return (declaration ? "<?xml version=\"1.0\" encoding=\"utf-8\"?>" : "") + text;
		}

		private static class XmlConvert
		{
			public static string EncodeLocalName(string name) { return System.Xml.XmlConvert.EncodeLocalName(name); }
		}
	}

	/// <summary>
	/// Writes a nested part as JSON text, the writer's json format (the name is the writer's): c
	/// puts a value of a kind at a path (a member, or an "@name" member for an attribute; a step
	/// written with an index becomes an array), j starts over, M whether the text is written without
	/// spaces (else indented), KeepRoot whether the first step is written as a member around the
	/// rest (else only its value); ToString gives the text.
	/// </summary>
	internal class XmlEmitter
	{
		protected bool KeepRoot = true;

		private sealed class Node
		{
			public readonly List<KeyValuePair<string, object>> Members = new List<KeyValuePair<string, object>>();
			public string Text;
			public SerializerKind Kind;

			public object Get(string name)
			{
				foreach (KeyValuePair<string, object> member in Members) if (member.Key == name) return member.Value;
				return null;
			}
		}

		private Node root;
		private string rootName;
		private bool compact;

		public void j() { root = null; rootName = null; }
		public void M(bool withoutSpaces) { compact = withoutSpaces; }

		public void c(string path, string value, SerializerKind kind)
		{
			string attribute;
			List<KeyValuePair<string, int>> steps = NestedPath.Steps(path, out attribute);
			if (steps.Count == 0) return;
			if (root == null) { root = new Node(); rootName = steps[0].Key; }
			Node at = root;
			for (int i = 1; i < steps.Count; i++)
			{
				string name = steps[i].Key;
				object existing = at.Get(name);
				if (steps[i].Value >= 0 || existing is List<Node>)
				{
					List<Node> items = existing as List<Node>;
					if (items == null)
					{
						items = new List<Node>();
						if (existing != null) items.Add((Node)existing);
						Replace(at, name, items);
					}
					int index = Math.Max(0, steps[i].Value);
					while (items.Count <= index) items.Add(new Node());
					at = items[index];
				}
				else
				{
					if (existing == null)
					{
						existing = new Node();
						at.Members.Add(new KeyValuePair<string, object>(name, existing));
					}
					at = (Node)existing;
				}
			}
			if (attribute != null)
			{
				Node leaf = new Node { Text = value, Kind = kind };
				Replace(at, "@" + attribute, leaf);
			}
			else
			{
				at.Text = value;
				at.Kind = kind;
			}
		}

		private static void Replace(Node node, string name, object value)
		{
			for (int i = 0; i < node.Members.Count; i++)
			{
				if (node.Members[i].Key == name)
				{
					node.Members[i] = new KeyValuePair<string, object>(name, value);
					return;
				}
			}
			node.Members.Add(new KeyValuePair<string, object>(name, value));
		}

		public override string ToString()
		{
			if (root == null) return "";
			StringBuilder text = new StringBuilder();
			if (!KeepRoot)
			{
				WriteValue(text, root, 0);
				return text.ToString();
			}
			text.Append('{');
			Write(text, rootName, root, 1);
			return text.Append(compact ? "}" : "\n}").ToString();
		}

		private void Write(StringBuilder text, string name, object value, int depth)
		{
			if (!compact) text.Append('\n').Append(' ', depth * 2);
			text.Append(Quote(name)).Append(compact ? ":" : ": ");
			WriteValue(text, value, depth);
		}

		private void WriteValue(StringBuilder text, object value, int depth)
		{
			List<Node> items = value as List<Node>;
			if (items != null)
			{
				text.Append('[');
				for (int i = 0; i < items.Count; i++)
				{
					if (i > 0) text.Append(',');
					WriteValue(text, items[i], depth + 1);
				}
				text.Append(']');
				return;
			}
			Node node = (Node)value;
			if (node.Members.Count == 0)
			{
				text.Append(Scalar(node));
				return;
			}
			text.Append('{');
			bool first = true;
			if (node.Text != null)
			{
				Write(text, "#text", new Node { Text = node.Text, Kind = node.Kind }, depth + 1);
				first = false;
			}
			foreach (KeyValuePair<string, object> member in node.Members)
			{
				if (!first) text.Append(',');
				Write(text, member.Key, member.Value, depth + 1);
				first = false;
			}
			if (!compact) text.Append('\n').Append(' ', depth * 2);
			text.Append('}');
		}

		private static string Scalar(Node node)
		{
			if (node.Text == null || node.Kind == SerializerKind.Null) return "null";
			if (node.Kind == SerializerKind.Raw) return node.Text.Length == 0 ? "null" : node.Text;
			return node.Kind == SerializerKind.String ? Quote(node.Text) : node.Text;
		}

		internal static string Quote(string s)
		{
			StringBuilder b = new StringBuilder("\"");
			foreach (char c in s)
			{
				if (c == '"' || c == '\\') b.Append('\\').Append(c);
				else if (c < ' ') b.Append("\\u").Append(((int)c).ToString("x4"));
				else b.Append(c);
			}
			return b.Append('"').ToString();
		}
	}
}

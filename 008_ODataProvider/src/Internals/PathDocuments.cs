using System;
using System.Collections.Generic;
using System.Security;
using System.Text;

namespace ODataProvider
{
	/// <summary>
	/// A document built from paths and values, as the XML reader collects a nested fragment:
	/// "/a/b" gives element b under a, "/a/b[1]" the second b, "/a@id" the attribute id of a.
	/// </summary>
	internal class PathDocument
	{
		/// <summary>An element: its name, attributes, child elements and text.</summary>
		protected sealed class Node
		{
			public readonly string Name;
			public readonly List<KeyValuePair<string, string>> Attributes = new List<KeyValuePair<string, string>>();
			public readonly List<Node> Children = new List<Node>();
			public string Text;

			public Node(string name) { Name = name; }
		}

		protected readonly Node root = new Node(null);

		/// <summary>Sets the value the path names (an element's text or an attribute).</summary>
		protected void Put(string path, string value)
		{
			string attribute = null;
			int at = path.IndexOf('@');
			if (at >= 0)
			{
				attribute = path.Substring(at + 1);
				path = path.Substring(0, at);
			}
			Node node = root;
			foreach (string segment in path.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
			{
				string name = segment;
				int occurrence = 0;
				int bracket = segment.IndexOf('[');
				if (bracket > 0)
				{
					name = segment.Substring(0, bracket);
					occurrence = int.Parse(segment.Substring(bracket + 1, segment.IndexOf(']') - bracket - 1));
				}
				node = Child(node, name, occurrence);
			}
			if (attribute != null) node.Attributes.Add(new KeyValuePair<string, string>(attribute, value));
			else node.Text = value;
		}

		/// <summary>The child of that name at the occurrence (0 is the first), made with the ones before it when missing.</summary>
		private static Node Child(Node parent, string name, int occurrence)
		{
			Node found = null;
			int seen = 0;
			foreach (Node child in parent.Children)
			{
				if (child.Name != name) continue;
				found = child;
				if (seen++ == occurrence) return child;
			}
			for (; seen <= occurrence; seen++)
			{
				found = new Node(name);
				parent.Children.Add(found);
			}
			return found;
		}

		/// <summary>Starts a new document.</summary>
		protected void Clear()
		{
			root.Children.Clear();
		}
	}

	/// <summary>The nested fragment written as XML.</summary>
	internal sealed class JsonObjectBuilder : PathDocument
	{
		private bool declaration;

		/// <summary>Starts a new fragment.</summary>
		public void N() { Clear(); }

		/// <summary>Whether the XML declaration is written before the fragment.</summary>
		public void Y(bool value) { declaration = value; }

		/// <summary>Adds the value under the path.</summary>
		public void e(string path, string value) { Put(path, value); }

		public override string ToString()
		{
			StringBuilder xml = new StringBuilder();
			if (declaration) xml.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
			foreach (Node child in root.Children) Write(child, xml);
			return xml.ToString();
		}

		private static void Write(Node node, StringBuilder xml)
		{
			xml.Append('<').Append(node.Name);
			foreach (KeyValuePair<string, string> attribute in node.Attributes)
			{
				xml.Append(' ').Append(attribute.Key).Append("=\"").Append(SecurityElement.Escape(attribute.Value ?? "")).Append('"');
			}
			if (node.Children.Count == 0 && node.Text == null)
			{
				xml.Append("/>");
				return;
			}
			xml.Append('>').Append(SecurityElement.Escape(node.Text ?? ""));
			foreach (Node child in node.Children) Write(child, xml);
			xml.Append("</").Append(node.Name).Append('>');
		}
	}

	/// <summary>
	/// The nested fragment written as JSON: an element with only text is a string, others are
	/// objects ("@name" for attributes, "#text" for their own text); elements of one name under
	/// one parent are an array when repeats are kept as arrays, else the last one stands.
	/// </summary>
	internal sealed class JsonArrayBuilder : PathDocument
	{
		private bool arrays = true;

		/// <summary>Starts a new fragment.</summary>
		public void m() { Clear(); }

		/// <summary>Whether repeated elements are written as an array.</summary>
		public void s(bool value) { arrays = value; }

		/// <summary>Adds the value under the path, of the kind given (text).</summary>
		public void i(string path, string value, OptionSet<OutputMode> kind) { Put(path, value); }

		public override string ToString()
		{
			StringBuilder json = new StringBuilder();
			WriteMembers(root, json);
			return json.ToString();
		}

		private void WriteMembers(Node node, StringBuilder json)
		{
			json.Append('{');
			bool first = true;
			foreach (KeyValuePair<string, string> attribute in node.Attributes)
			{
				Member(json, ref first, "@" + attribute.Key);
				Text(attribute.Value, json);
			}
			if (!string.IsNullOrEmpty(node.Text) && (node.Attributes.Count > 0 || node.Children.Count > 0))
			{
				Member(json, ref first, "#text");
				Text(node.Text, json);
			}
			List<string> names = new List<string>();
			foreach (Node child in node.Children) if (!names.Contains(child.Name)) names.Add(child.Name);
			foreach (string name in names)
			{
				List<Node> same = node.Children.FindAll(child => child.Name == name);
				Member(json, ref first, name);
				if (arrays && same.Count > 1)
				{
					json.Append('[');
					for (int index = 0; index < same.Count; index++)
					{
						if (index > 0) json.Append(',');
						Value(same[index], json);
					}
					json.Append(']');
				}
				else
				{
					Value(same[same.Count - 1], json);
				}
			}
			json.Append('}');
		}

		private void Value(Node node, StringBuilder json)
		{
			if (node.Attributes.Count == 0 && node.Children.Count == 0) Text(node.Text, json);
			else WriteMembers(node, json);
		}

		private static void Member(StringBuilder json, ref bool first, string name)
		{
			if (!first) json.Append(',');
			first = false;
			Text(name, json);
			json.Append(':');
		}

		private static void Text(string value, StringBuilder json)
		{
			if (value == null)
			{
				json.Append("null");
				return;
			}
			json.Append('"');
			foreach (char c in value)
			{
				switch (c)
				{
					case '"': json.Append("\\\""); break;
					case '\\': json.Append("\\\\"); break;
					case '\n': json.Append("\\n"); break;
					case '\r': json.Append("\\r"); break;
					case '\t': json.Append("\\t"); break;
					default:
						if (c < ' ') json.Append("\\u").Append(((int)c).ToString("x4"));
						else json.Append(c);
						break;
				}
			}
			json.Append('"');
		}
	}

	/// <summary>The kinds a value is written as; ajl: as text.</summary>
	internal sealed class OptionSet<T>
	{
		public static readonly OptionSet<T> ajl = new OptionSet<T>();
	}

	/// <summary>The output of a value in a JSON fragment (the kind OptionSet names).</summary>
	internal sealed class OutputMode
	{
	}
}

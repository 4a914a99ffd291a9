using System;
using System.Collections.Generic;
using System.Text;

namespace ODataProvider
{
	/// <summary>
	/// A JSON document read whole and walked by path: "/" is the document (named "json"), "/[2]"
	/// its second child, "/name" its first child of that name; the current element's name, text and
	/// children are read at the path set.
	/// </summary>
	internal sealed class ContentCursor
	{
		private sealed class Node
		{
			public string Name;
			public string Text;
			public int Type;
			public Node Parent;
			public readonly List<Node> Children = new List<Node>();
		}

		private Node root;
		private Node current;
		private string path = "/";
		private readonly JsonTokenReader events;
		private readonly StringBuilder pending = new StringBuilder();

		public ContentCursor() { }

		/// <summary>A cursor that reports the document it is given (D, then k) as element events to the handler, as JsonTokenReader does.</summary>
		public ContentCursor(IEventHandler handler) { this.events = new JsonTokenReader(handler); }

		/// <summary>Takes the next part of the document.</summary>
		public void D(string data) { this.pending.Append(data); }

		/// <summary>Hands the part taken to the reader, which reports the document's elements once it is complete.</summary>
		public void k()
		{
			string text = this.pending.ToString();
			this.pending.Length = 0;
			if (text.Length > 0) this.events.Parse(text.ToCharArray(), 0, text.Length);
		}

		/// <summary>Reads the document.</summary>
		public void n(string text)
		{
			int position = 0;
			this.root = Read(text ?? "", ref position, "json", null);
			this.current = this.root;
			this.path = "/";
		}

		/// <summary>Sets the path of the current element.</summary>
		public void Y(string value)
		{
			if (this.root == null) throw new CompileException("JsonPath", "No JSON document was read.");
			Node node = this.root;
			foreach (string segment in (value ?? "/").Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
			{
				Node next = null;
				if (segment.StartsWith("[") && segment.EndsWith("]"))
				{
					int index = int.Parse(segment.Substring(1, segment.Length - 2));
					if (index < 0) index = node.Children.Count + 1 + index;
					if (index >= 1 && index <= node.Children.Count) next = node.Children[index - 1];
				}
				else
				{
					foreach (Node child in node.Children) if (child.Name == segment) { next = child; break; }
				}
				if (next == null) throw new CompileException("JsonPath", "The path " + value + " names no element.");
				node = next;
			}
			this.current = node;
			this.path = value;
		}

		/// <summary>Drops the document read.</summary>
		public void V()
		{
			this.root = this.current = null;
			this.path = "/";
		}

		/// <summary>Whether the document is kept to be walked (it always is).</summary>
		public void M(bool value) { }

		/// <summary>A setting of the reader ("name=value"); none changes how it reads.</summary>
		public string V(string setting) { return ""; }

		/// <summary>The path segment of the current element's child at the index (0 is the first).</summary>
		public string a(int index) { return "[" + (index + 1) + "]"; }

		/// <summary>The type of the current element's value: OBJECT, ARRAY, STRING, NUMBER, NULL or BOOLEAN.</summary>
		public string W()
		{
			switch (this.current.Type)
			{
				case 1: return "OBJECT";
				case 2: return "ARRAY";
				case 3: return "STRING";
				case 5: return "NULL";
				case 6: return "BOOLEAN";
				default: return "NUMBER";
			}
		}

		/// <summary>Whether the path names an element of the document.</summary>
		public bool R(string value)
		{
			Node keep = this.current;
			string keepPath = this.path;
			try
			{
				this.Y(value);
				return true;
			}
			catch (CompileException) { return false; }
			finally
			{
				this.current = keep;
				this.path = keepPath;
			}
		}

		/// <summary>The type code of the current element's value (JsonValueType: 1 object, 2 array, 3 string, 4 number, 5 null, 6 boolean).</summary>
		public int b() { return this.current.Type; }

		/// <summary>The path of the current element.</summary>
		public string E() { return this.path; }

		/// <summary>The name of the current element.</summary>
		public string G() { return this.current.Name; }

		/// <summary>The text of the current element (a string without its quotes; an object or array as JSON).</summary>
		public string x() { return this.current.Text; }

		/// <summary>How many children the current element has.</summary>
		public int f() { return this.current.Children.Count; }

		/// <summary>The text of the first element of that name (or of its "value"), searched depth first, or null.</summary>
		public string Find(string name)
		{
			return Find(this.root, name);
		}

		private static string Find(Node node, string name)
		{
			if (node == null) return null;
			if (node.Name == name)
			{
				if (node.Children.Count == 0) return node.Text;
				foreach (Node child in node.Children) if (child.Name == "value" && child.Children.Count == 0) return child.Text;
			}
			foreach (Node child in node.Children)
			{
				string found = Find(child, name);
				if (found != null) return found;
			}
			return null;
		}

		private Node Read(string text, ref int position, string name, Node parent)
		{
			SkipSpace(text, ref position);
			Node node = new Node { Name = name, Parent = parent };
			if (position >= text.Length) throw new CompileException("JsonParse", "Unexpected end of the JSON document.");
			int start = position;
			char c = text[position];
			if (c == '{')
			{
				node.Type = 1;
				position++;
				SkipSpace(text, ref position);
				if (text[position] == '}') position++;
				else
				{
					while (true)
					{
						SkipSpace(text, ref position);
						string key = ReadString(text, ref position);
						SkipSpace(text, ref position);
						Expect(text, ref position, ':');
						node.Children.Add(Read(text, ref position, key, node));
						SkipSpace(text, ref position);
						if (text[position] == ',') { position++; continue; }
						Expect(text, ref position, '}');
						break;
					}
				}
				node.Text = text.Substring(start, position - start);
			}
			else if (c == '[')
			{
				node.Type = 2;
				position++;
				SkipSpace(text, ref position);
				if (text[position] == ']') position++;
				else
				{
					while (true)
					{
						node.Children.Add(Read(text, ref position, "", node));
						SkipSpace(text, ref position);
						if (text[position] == ',') { position++; continue; }
						Expect(text, ref position, ']');
						break;
					}
				}
				node.Text = text.Substring(start, position - start);
			}
			else if (c == '"')
			{
				node.Type = 3;
				node.Text = ReadString(text, ref position);
			}
			else
			{
				while (position < text.Length && ",}] \t\r\n".IndexOf(text[position]) < 0) position++;
				node.Text = text.Substring(start, position - start);
				node.Type = node.Text == "null" ? 5 : node.Text == "true" || node.Text == "false" ? 6 : 4;
			}
			return node;
		}

		private static string ReadString(string text, ref int position) { return JsonTokenReader.ReadString(text, ref position); }

		private static void Expect(string text, ref int position, char c) { JsonTokenReader.Expect(text, ref position, c); }

		private static void SkipSpace(string text, ref int position) { JsonTokenReader.SkipSpace(text, ref position); }
	}
}

namespace ODataProvider
{
	/// <summary>The type codes of JSON values the cursor gives (b).</summary>
	internal static class JsonValueType
	{
		/// <summary>null.</summary>
		public const int Null = 5;
	}

	/// <summary>The states of the elements open while a document is read: l pushes, V reads the top, a pops, Y counts.</summary>
	internal sealed class ElementStack
	{
		private readonly System.Collections.Generic.List<object> items = new System.Collections.Generic.List<object>();

		public void l(object state) { this.items.Add(state); }
		public object V() { return this.items[this.items.Count - 1]; }
		public object a()
		{
			object top = this.V();
			this.items.RemoveAt(this.items.Count - 1);
			return top;
		}
		public int Y() { return this.items.Count; }
	}

	/// <summary>Takes each entry a SharePoint REST reply holds (SoapResponseParser).</summary>
	internal interface IParseListener
	{
		void tH(ParsedEntry entry);
	}

	/// <summary>A handler of a parser's XML or JSON element events (no caller calls a member through it).</summary>
	internal interface IXmlHandler
	{
	}
}

/*
 * Builds a tree of OutputMode nodes from object, array and pair events, then renders it as text.
 * current marks the innermost open node. BeginObject and BeginArray attach a new node beneath it
 * and move into that node, AddPair adds a leaf to it, and MoveUp or MoveDown step back through
 * X(). complete is false while a node is open and becomes true when a step back finds no node
 * above.
 */
namespace ODataProvider
{
using ODataProvider;
	internal sealed class ParseFrame
	{
		public static int LevelArray = 0;
		public static int LevelRoot = 1;
		public static int LevelLeaf = 2;
		private string text = "";
		private int level = LevelRoot;
		private OutputMode current = null;
		private bool complete = true;
		private bool quoteValues = true;
		private bool omitEmpty = true;
		public ParseFrame(string a, bool b, bool c)
		{
			text = a;
			quoteValues = b;
			omitEmpty = c;
		}
		public string GetText()
		{
			string a;
			a = text;
			return a;
		}
		public bool IsComplete()
		{
			bool a;
			a = complete;
			return a;
		}
		public override string ToString()
		{
			CamlStringBuilder a;

			a = new CamlStringBuilder();
			// Rendering starts from current, so BeginObject or BeginArray must run first; when
			// omitEmpty is set, a two-character result of [] or {} becomes the empty string.
			current.r("", a, quoteValues);

			string b;
			if (omitEmpty && a.X() == 2)
			{
				if (a.Y(0) == '[' && a.Y(1) == ']')
				{
					b = "";
				}
				else if (a.Y(0) == '{' && a.Y(1) == '}')
				{
					b = "";
				}
				else
				{
					b = a.ToString();
				}
			}
			else
			{
				b = a.ToString();
			}
			return b;
		}
		public void Close()
		{
			current.s();
		}
		public void BeginObject(string a)
		{
			OutputMode b;
			if (current == null)
			{
				current = new OutputMode(NodeKind.M);
				this.level = LevelRoot;
			}
			else
			{
				b = new OutputMode(NodeKind.M);
				b.V(current);
				current.Y(b);
				current = b;
			}
			current.h(a);
			complete = false;
		}
		public void MoveUp()
		{
			if (current.X() != null)
			{
				current = current.X();
			}
			else
			{
				complete = true;
			}
		}
		public void BeginArray(string a)
		{
			OutputMode b;
			if (current == null)
			{
				current = new OutputMode(NodeKind.n);
				this.level = LevelArray;
			}
			else
			{
				// An array opened directly inside a root object sets level to LevelLeaf.
				if (current.X() == null && current.b() == NodeKind.M)
				{
					this.level = LevelLeaf;
				}
				b = new OutputMode(NodeKind.n);
				b.V(current);
				current.Y(b);
				current = b;
			}
			current.h(a);
			complete = false;
		}
		public void MoveDown()
		{
			if (current.X() != null)
			{
				current = current.X();
			}
			else
			{
				complete = true;
			}
		}
		public void AddPair(string a, string b)
		{
			OutputMode c = new OutputMode(NodeKind.E, a, b);
			current.Y(c);
		}
	}
}

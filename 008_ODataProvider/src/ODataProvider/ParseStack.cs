/*
 * Keeps a stack of ParseFrame objects indexed by top, which is -1 when the stack is empty. Each
 * All method sends the same event to every frame from 0 to top, so every frame builds the
 * structure seen since it was pushed. The queries read only the top frame and need a non-empty
 * stack.
 */
namespace ODataProvider
{
using ODataProvider;
	internal class ParseStack
	{
		private ItemCollection<ParseFrame> frames;
		private int top;
		private bool quoteValues = true;
		private bool omitEmpty = true;
		public ParseStack()
		{
			frames = new ItemCollection<ParseFrame>();
			this.top = -1;
		}
		public bool IsEmpty()
		{
			bool a;
			a = this.top < 0;
			return a;
		}
		public int GetLevel()
		{
			int a;
			a = this.top + 1;
			return a;
		}
		public void Push(string a)
		{
			frames.Add(new ParseFrame(a, quoteValues, omitEmpty));
			this.top++;
		}
		public void Pop()
		{
			// The top frame is closed before it leaves the collection, and top then drops by one.
			frames.K(this.top).Close();
			frames.q(this.top);
			this.top--;
		}
		public bool IsCurrentOpen()
		{
			bool a;
			// Returns the top frame's complete flag, which is true once that frame's outermost
			// node has been stepped out of.
			a = frames.K(this.top).IsComplete();
			return a;
		}
		public string CurrentText()
		{
			string a;
			a = frames.K(this.top).GetText();
			return a;
		}
		public string CurrentValue()
		{
			string a;
			a = frames.K(this.top).ToString();
			return a;
		}
		public void SetAllValue(string a)
		{
			for (int b = 0; b <= this.top; b++)
			{
				frames.K(b).BeginObject(a);
			}
		}
		public void MoveAllUp()
		{
			for (int a = 0; a <= this.top; a++)
			{
				frames.K(a).MoveUp();
			}
		}
		public void AppendAll(string a)
		{
			for (int b = 0; b <= this.top; b++)
			{
				frames.K(b).BeginArray(a);
			}
		}
		public void AdvanceAll()
		{
			for (int a = 0; a <= this.top; a++)
			{
				frames.K(a).MoveDown();
			}
		}
		public void AddAllPairs(string a, string b)
		{
			for (int e = 0; e <= this.top; e++)
			{
				frames.K(e).AddPair(a, b);
			}
		}
	}
}

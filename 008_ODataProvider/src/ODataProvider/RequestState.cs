using System;
using System.Security.Cryptography;

using ODataProvider;

namespace ODataProvider
{
	internal sealed class RequestState
	{
		public RequestState()
		{
			index = 0;
		}
		public string ReadFirstText()
		{
			string c = firstText.l();
			return c;
		}
		public string ReadSecondText()
		{
			string c = secondText.l();
			return c;
		}
		public string ReadThirdText()
		{
			string c = thirdText.l();
			return c;
		}
		public string ReadFourthText()
		{
			string c = fourthText.l();
			return c;
		}
		public string ReadFifthText()
		{
			string c = fifthText.l();
			return c;
		}
		public int ReadIndex()
		{
			int c = index;
			return c;
		}
		public void WriteFirstText(string c)
		{
			firstText.O(c);
		}
		public void WriteSecondText(string c)
		{
			secondText.O(c);
		}
		public void WritePendingText(string c)
		{
			pendingText.O(c);
		}
		public void WriteThirdText(string c)
		{
			thirdText.O(c);
		}
		public void WriteFourthText(string c)
		{
			fourthText.O(c);
		}
		public void WriteFifthText(string c)
		{
			fifthText.O(c);
		}
		public void WriteIndex(int c)
		{
			index = c;
		}
		private int index;
		private ByteBuffer firstText = new ByteBuffer();
		private ByteBuffer secondText = new ByteBuffer();
		private ByteBuffer pendingText = new ByteBuffer();
		private ByteBuffer thirdText = new ByteBuffer();
		private ByteBuffer fourthText = new ByteBuffer();
		private ByteBuffer fifthText = new ByteBuffer();
	}
	internal sealed class FieldRecord : System.ICloneable
	{
		public FieldRecord()
		{
			cursor = 0;
		}
		public int CountFields()
		{
			int c = names.G();
			return c;
		}
		public string GetName()
		{
			string c = names.K(cursor);
			return c;
		}
		public string GetValue()
		{
			string c = this.values.K(cursor);
			return c;
		}
		public string GetAlias()
		{
			string c = aliases.K(cursor);
			return c;
		}
		public void ResizeLists(int c)
		{
			names.V(c);
			this.values.V(c);
			this.aliases.V(c);
		}
		public void SetCursor(int c)
		{
			cursor = c;
		}
		public void SetName(string c)
		{
			names.b(cursor, c);
		}
		public void SetValue(string c)
		{
			this.values.b(cursor, c);
		}
		public void AppendSlot()
		{
			ResizeLists(CountFields() + 1);
			cursor = CountFields() - 1;
		}
		private int cursor;
		private StringList names = new StringList();
		private StringList values = new StringList();
		private StringList aliases = new StringList();
		public object Clone()
		{
			object c = this.MemberwiseClone();
			return c;
		}
	}
}

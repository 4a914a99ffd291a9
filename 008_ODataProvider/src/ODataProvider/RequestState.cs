/*
 * Two holders of request data. RequestState keeps an int index and six ByteBuffer fields; each
 * read method returns l() of its buffer, and each write method passes the string to O on its
 * buffer. FieldRecord keeps three StringList fields (names, values and aliases) that are read and
 * written at one shared cursor. The cursor is 0 at construction and picks the slot that every get
 * and set method uses.
 */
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
			return firstText.l();
		}
		public string ReadSecondText()
		{
			return secondText.l();
		}
		public string ReadThirdText()
		{
			return thirdText.l();
		}
		public string ReadFourthText()
		{
			return fourthText.l();
		}
		public string ReadFifthText()
		{
			return fifthText.l();
		}
		public int ReadIndex()
		{
			return index;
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
			return names.G();
		}
		public string GetName()
		{
			return names.K(cursor);
		}
		public string GetValue()
		{
			return this.values.K(cursor);
		}
		public string GetAlias()
		{
			return aliases.K(cursor);
		}
		/// <summary>
		/// Passes the same count to V on all three lists, so names, values and aliases keep
		/// matching positions for one cursor.
		/// </summary>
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
		/// <summary>
		/// Resizes to one more than the current count, then moves the cursor to the last slot: if
		/// CountFields gives 3 before and 4 after, the cursor becomes 3.
		/// </summary>
		public void AppendSlot()
		{
			ResizeLists(CountFields() + 1);
			cursor = CountFields() - 1;
		}
		private int cursor;
		private StringList names = new StringList();
		private StringList values = new StringList();
		private StringList aliases = new StringList();
		/// <summary>
		/// MemberwiseClone copies fields shallowly. The clone gets its own cursor but shares the
		/// same three StringList objects with the original, so SetName or SetValue through either
		/// one changes both.
		/// </summary>
		public object Clone()
		{
			return this.MemberwiseClone();
		}
	}
}

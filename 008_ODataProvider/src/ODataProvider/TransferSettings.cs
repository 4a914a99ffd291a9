/*
 * Holds five string values, a byte count and an enabled flag behind plain getters and setters,
 * with no checks or links between them. The constructor sets the count to 0 and the flag to false,
 * and the string buffers are created along with the object.
 */
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Security.Cryptography;
using System.Data.Common;

using ODataProvider;

namespace ODataProvider
{
	internal sealed class TransferSettings
	{
		public TransferSettings()
		{
			this.byteCount = 0L;
			enabled = false;
		}
		public string GetFirstValue()
		{
			return firstValue.l();
		}
		public string GetSecondValue()
		{
			return secondValue.l();
		}
		public string GetThirdValue()
		{
			return this.thirdValue.l();
		}
		public string GetFourthValue()
		{
			return this.fourthValue.l();
		}
		public string GetFifthValue()
		{
			return fifthValue.l();
		}
		public long GetByteCount()
		{
			return this.byteCount;
		}
		public bool IsEnabled()
		{
			return enabled;
		}
		public void SetFirstValue(string b)
		{
			firstValue.O(b);
		}
		public void SetSecondValue(string b)
		{
			secondValue.O(b);
		}
		public void SetThirdValue(string b)
		{
			this.thirdValue.O(b);
		}
		public void SetFourthValue(string b)
		{
			fourthValue.O(b);
		}
		public void SetFifthValue(string b)
		{
			fifthValue.O(b);
		}
		public void SetByteCount(long b)
		{
			this.byteCount = b;
		}
		public void SetEnabled(bool b)
		{
			enabled = b;
		}
		/// <summary>
		/// Any long is accepted, including negative values; nothing here checks it.
		/// </summary>
		private long byteCount;
		private bool enabled;
		/// <summary>
		/// Each buffer is created once here and never replaced, so the getters never find a null
		/// field.
		/// </summary>
		private ByteBuffer firstValue = new ByteBuffer();
		private ByteBuffer secondValue = new ByteBuffer();
		private ByteBuffer thirdValue = new ByteBuffer();
		private ByteBuffer fifthValue = new ByteBuffer();
		private ByteBuffer fourthValue = new ByteBuffer();
	}

}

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
			string b = firstValue.l();
			return b;
		}
		public string GetSecondValue()
		{
			string b = secondValue.l();
			return b;
		}
		public string GetThirdValue()
		{
			string b = this.thirdValue.l();
			return b;
		}
		public string GetFourthValue()
		{
			string b = this.fourthValue.l();
			return b;
		}
		public string GetFifthValue()
		{
			string b = fifthValue.l();
			return b;
		}
		public long GetByteCount()
		{
			long b = this.byteCount;
			return b;
		}
		public bool IsEnabled()
		{
			bool b = enabled;
			return b;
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
			fifthValue.O(b);
		}
		public void SetFifthValue(string b)
		{
			fourthValue.O(b);
		}
		public void SetByteCount(long b)
		{
			this.byteCount = b;
		}
		public void SetEnabled(bool b)
		{
			enabled = b;
		}
		private long byteCount;
		private bool enabled;
		private ByteBuffer firstValue = new ByteBuffer();
		private ByteBuffer secondValue = new ByteBuffer();
		private ByteBuffer thirdValue = new ByteBuffer();
		private ByteBuffer fifthValue = new ByteBuffer();
		private ByteBuffer fourthValue = new ByteBuffer();
	}

}

using System;
using System.Text;

namespace ODataProvider
{
	/// <summary>
	/// Encodes or decodes a block of data in a chosen format: set the direction (P), the data (s or
	/// F), the format (W), run it (a) and take the result (F()). Format 9 is HTML entities.
	/// </summary>
	internal sealed class PartWriter : MimeContext
	{
		private bool encode = true;
		private byte[] input = MimeContext.l;
		private byte[] output = MimeContext.l;
		private int format;

		public PartWriter(object owner, object options) : base(owner, options) { }

		/// <summary>Sets the direction: true encodes, false decodes.</summary>
		public void P(bool value) { this.encode = value; }

		/// <summary>Sets the data.</summary>
		public void s(byte[] data, int offset, int count) { this.input = ByteUtils.a(data, offset, count); }

		/// <summary>Sets the data.</summary>
		public void F(byte[] data) { this.input = data ?? MimeContext.l; }

		/// <summary>Sets the format.</summary>
		public void W(int value) { this.format = value; }

		/// <summary>The result.</summary>
		public byte[] F() { return this.output; }

		/// <summary>Encodes or decodes the data.</summary>
		public void a()
		{
			if (this.format != 9) throw new DirectoryException(202, "Unsupported format: " + this.format);
			Encoding encoding = this.v.GetEncoding();
			string text = encoding.GetString(this.input);
			text = this.encode ? System.Net.WebUtility.HtmlEncode(text) : System.Net.WebUtility.HtmlDecode(text);
			this.output = encoding.GetBytes(text);
		}
	}
}

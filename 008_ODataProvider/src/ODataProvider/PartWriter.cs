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
		private byte[] input = MimeContext.EmptyBytes;
		private byte[] output = MimeContext.EmptyBytes;
		private int format;

		public PartWriter(object owner, object options) : base(owner, options) { }

		/// <summary>Sets the direction: true encodes, false decodes.</summary>
		public void P(bool value) { this.encode = value; }

		/// <summary>Sets the data.</summary>
		public void s(byte[] data, int offset, int count) { this.input = ByteUtils.CopyRange(data, offset, count); }

		/// <summary>Sets the data.</summary>
		public void F(byte[] data) { this.input = data ?? MimeContext.EmptyBytes; }

		/// <summary>Sets the format.</summary>
		public void W(int value) { this.format = value; }

		/// <summary>The result.</summary>
		public byte[] F() { return this.output; }

		/// <summary>The stream a MIME part is read from and the stream it is written to.</summary>
		public ByteStream t;
		public ByteStream eqa;
		private bool uudecode;

		private byte[] ReadAll()
		{
			var all = new System.IO.MemoryStream();
			byte[] buffer = new byte[65536];
			int count;
			while ((count = this.t.Read(buffer)) > 0) all.Write(buffer, 0, count);
			return all.ToArray();
		}

		private void WriteAll(byte[] data) { this.eqa.gI(data, 0, data.Length); }

		/// <summary>Decodes quoted-printable from t into eqa (an invalid escape is kept as it is when ignored, else refused).</summary>
		public void Ps(bool ignoreInvalid)
		{
			byte[] data = ReadAll();
			var output = new System.IO.MemoryStream();
			for (int i = 0; i < data.Length; i++)
			{
				if (data[i] != (byte)'=') { output.WriteByte(data[i]); continue; }
				if (i + 1 < data.Length && data[i + 1] == (byte)'\n') { i += 1; continue; }
				if (i + 2 < data.Length && data[i + 1] == (byte)'\r' && data[i + 2] == (byte)'\n') { i += 2; continue; }
				int value;
				if (i + 2 < data.Length && int.TryParse(Encoding.ASCII.GetString(data, i + 1, 2), System.Globalization.NumberStyles.HexNumber, null, out value)) { output.WriteByte((byte)value); i += 2; continue; }
				if (!ignoreInvalid) throw new DirectoryException(305, "Invalid quoted-printable encoding.");
				output.WriteByte(data[i]);
			}
			WriteAll(output.ToArray());
		}

		/// <summary>Decodes base64 from t into eqa (line breaks and spaces skipped).</summary>
		public void Nm()
		{
			string text = System.Text.RegularExpressions.Regex.Replace(Encoding.ASCII.GetString(ReadAll()), "[^A-Za-z0-9+/=]", "");
			WriteAll(Convert.FromBase64String(text));
		}

		/// <summary>Sets uudecoding for Np.</summary>
		public void NU() { this.uudecode = true; }

		/// <summary>Decodes t into eqa: uuencode ("begin" ... "end" lines) after NU.</summary>
		public void Np()
		{
			if (!this.uudecode) { WriteAll(ReadAll()); return; }
			var output = new System.IO.MemoryStream();
			foreach (string line in Encoding.ASCII.GetString(ReadAll()).Split('\n'))
			{
				string l = line.TrimEnd('\r');
				if (l.Length == 0 || l.StartsWith("begin ") || l == "end") continue;
				int length = (l[0] - 32) & 63;
				for (int i = 1, written = 0; written < length && i + 3 < l.Length + 1; i += 4)
				{
					int[] c = new int[4];
					for (int k = 0; k < 4; k++) c[k] = i + k < l.Length ? (l[i + k] - 32) & 63 : 0;
					byte[] b = { (byte)(c[0] << 2 | c[1] >> 4), (byte)(c[1] << 4 | c[2] >> 2), (byte)(c[2] << 6 | c[3]) };
					for (int k = 0; k < 3 && written < length; k++, written++) output.WriteByte(b[k]);
				}
			}
			WriteAll(output.ToArray());
		}

		/// <summary>Encodes t into eqa as quoted-printable (lines of at most 76 characters).</summary>
		public void Nr()
		{
			byte[] data = ReadAll();
			var text = new StringBuilder();
			int column = 0;
			for (int i = 0; i < data.Length; i++)
			{
				byte b = data[i];
				if (b == (byte)'\r' && i + 1 < data.Length && data[i + 1] == (byte)'\n') { text.Append("\r\n"); i++; column = 0; continue; }
				string piece = (b >= 33 && b <= 126 && b != (byte)'=') || b == (byte)' ' ? ((char)b).ToString() : "=" + b.ToString("X2");
				if (column + piece.Length > 75) { text.Append("=\r\n"); column = 0; }
				text.Append(piece);
				column += piece.Length;
			}
			WriteAll(Encoding.ASCII.GetBytes(text.ToString()));
		}

		/// <summary>Encodes t into eqa as base64 in lines of 76 characters.</summary>
		public void Nc()
		{
			WriteAll(Encoding.ASCII.GetBytes(Convert.ToBase64String(ReadAll(), Base64FormattingOptions.InsertLineBreaks)));
		}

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

using System;
using System.Text;
using System.Text.RegularExpressions;

namespace ODataProvider
{
	/// <summary>
	/// One part of a MIME message: its headers, the fields read from them (content type, boundary,
	/// charset, transfer encoding, file name), and where its body is: an offset and length in the
	/// message source (elk, n), bytes (E), a stream (Ma) or a file (nh).
	/// </summary>
	internal sealed class MimePart
	{
		private readonly ObjectList2 headers = new ObjectList2();
		private readonly MimeMessage owner;
		private string contentType = "";
		private string boundary = "";
		private string transferEncoding = "";
		private string fileName = "";
		private ByteStream stream = null;

		/// <summary>The offset and the length of the body in the message source.</summary>
		public long elk;
		public long n;
		/// <summary>The body bytes.</summary>
		public byte[] E = MimeContext.EmptyBytes;
		/// <summary>The body, decoded from the message source on first use.</summary>
		public byte[] GetContent()
		{
			if (E.Length == 0 && n > 0 && owner != null) owner.WritePart(this, false);
			return E;
		}

		/// <summary>The charset of the content type.</summary>
		public string elf = "";

		public MimePart(bool encoded, MimeMessage owner) { this.owner = owner; }

		/// <summary>The boundary.</summary>
		public string Y() { return boundary; }
		public void b(string value) { boundary = value ?? ""; }

		/// <summary>The content type (without its parameters).</summary>
		public string u() { return contentType; }
		public void m(string value) { contentType = value ?? ""; }

		/// <summary>The transfer encoding.</summary>
		public string W() { return transferEncoding; }
		public void qg(string value) { transferEncoding = value ?? ""; }

		/// <summary>The value of the Content-Type field: the type with its charset and boundary.</summary>
		public string nq()
		{
			string value = contentType;
			if (elf.Length > 0) value += "; charset=\"" + elf + "\"";
			if (boundary.Length > 0) value += owner != null && owner.GetDontQuoteBoundary() ? "; boundary=" + boundary : "; boundary=\"" + boundary + "\"";
			return value;
		}

		/// <summary>The charset of the part.</summary>
		public void qa(string value) { elf = value ?? ""; }

		/// <summary>The transfer encoding as the part writer's code: 1 quoted-printable, 2 base64, 5 uuencode, 0 none.</summary>
		public int G()
		{
			string value = transferEncoding.Trim().ToLowerInvariant();
			if (value == "quoted-printable") return 1;
			if (value == "base64") return 2;
			if (value == "x-uuencode" || value == "uuencode" || value == "x-uue") return 5;
			return 0;
		}

		/// <summary>The file the body was decoded into.</summary>
		public void qH(string path) { fileName = path ?? ""; }
		public string nh() { return fileName; }

		/// <summary>The stream the body is read from.</summary>
		public ByteStream Ma() { return stream; }

		/// <summary>The size of the body to write.</summary>
		public int nW()
		{
			if (stream != null) return (int)(stream.stream.Length - stream.stream.Position);
			if (fileName.Length > 0) return (int)new FileProbe(fileName).q();
			return E.Length;
		}

		/// <summary>The headers, with Content-Type and Content-Transfer-Encoding from the fields (one list, kept).</summary>
		public ObjectList2 nV()
		{
			Set("Content-Type", nq());
			Set("Content-Transfer-Encoding", transferEncoding);
			return headers;
		}

		private void Set(string name, string value)
		{
			for (int i = 0; i < headers.Count; i++)
			{
				if (((MimeHeader)headers[i]).l(name))
				{
					if (value.Length == 0) headers.RemoveAt(i); else ((MimeHeader)headers[i]).Y(value);
					return;
				}
			}
			if (value.Length > 0) headers.Add(new MimeHeader(name, value));
		}

		/// <summary>Takes the headers read for the part (replacing the old ones) and the fields they give.</summary>
		public void q(ObjectList2 list, bool replace, bool isRoot)
		{
			if (replace) headers.Clear();
			foreach (MimeHeader header in list)
			{
				headers.Add(header);
				if (header.l("Content-Type"))
				{
					string[] items = header.G().Split(';');
					contentType = items[0].Trim();
					for (int i = 1; i < items.Length; i++)
					{
						int eq = items[i].IndexOf('=');
						if (eq < 0) continue;
						string name = items[i].Substring(0, eq).Trim().ToLowerInvariant();
						string value = items[i].Substring(eq + 1).Trim().Trim('"');
						if (name == "charset") elf = value;
						else if (name == "boundary") boundary = value;
						else if (name == "name" && fileName.Length == 0) fileName = value;
					}
				}
				else if (header.l("Content-Transfer-Encoding")) transferEncoding = header.G().Trim();
				else if (header.l("Content-Disposition"))
				{
					Match match = Regex.Match(header.G(), "filename=\"?([^\";]*)\"?", RegexOptions.IgnoreCase);
					if (match.Success) fileName = match.Groups[1].Value;
				}
			}
		}
	}

	/// <summary>The owner a MIME message reports to: each header read (gt) and the progress (oz).</summary>
	internal interface IMimeHost
	{
		void gt(int partIndex, string name, byte[] value);
		void oz(int percent);
	}

	/// <summary>A header of a MIME part: its name (s) and value (G, Y).</summary>
	internal sealed class MimeHeader
	{
		private readonly string name;
		private string value;

		public MimeHeader(string name, string value) { this.name = name; this.value = value ?? ""; }

		public string s() { return name; }
		public string G() { return value; }
		public void Y(string value) { this.value = value ?? ""; }
		/// <summary>Whether the header has the name (case ignored).</summary>
		public bool l(string other) { return string.Equals(name, other, StringComparison.OrdinalIgnoreCase); }
	}

	/// <summary>The header list helpers of the MIME message.</summary>
	internal static class HeaderUtil
	{
		/// <summary>Whether the list holds a header of the name.</summary>
		public static bool r(ObjectList2 headers, string name)
		{
			foreach (MimeHeader header in headers) if (header.l(name)) return true;
			return false;
		}

		/// <summary>Reads a header block (folded lines joined) into the list.</summary>
		public static void l(ObjectList2 headers, string text)
		{
			foreach (string line in Regex.Split(Regex.Replace(text, "\r?\n[ \t]+", " "), "\r?\n"))
			{
				int colon = line.IndexOf(':');
				if (colon > 0) headers.Add(new MimeHeader(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim()));
			}
		}
	}

	/// <summary>A byte stream over another (the file streams the MIME message reads and writes).</summary>
	internal class StreamWrapper : ByteStream
	{
		public StreamWrapper(ByteStream inner) : base(inner.stream) { }
	}

	internal sealed class FileWriterStream : StreamWrapper
	{
		public FileWriterStream(ByteStream inner) : base(inner) { }
	}
}

using System;
using System.Text;

namespace ODataProvider
{
	/// <summary>
	/// The base of the part's protocol components (the XML parser, the HTTP and SOAP clients):
	/// text encoding, configuration settings by name, the error held until the operation ends, and
	/// small text helpers.
	/// </summary>
	internal class MimeContext : IDisposable
	{
		/// <summary>No bytes.</summary>
		public static readonly byte[] EmptyBytes = new byte[0];

		/// <summary>A line break, and the blank line that ends a header block.</summary>
		public static readonly byte[] CrLf = Encoding.ASCII.GetBytes("\r\n");
		public static readonly byte[] CrLfCrLf = Encoding.ASCII.GetBytes("\r\n\r\n");

		/// <summary>The error raised during the current operation, thrown when it ends.</summary>
		protected internal DirectoryException C;

		/// <summary>The owner the component reports to, and its options.</summary>
		protected internal object owner;
		protected internal object options;

		/// <summary>The lock held while an operation changes the component's state.</summary>
		protected internal object dxf = new object();

		/// <summary>The charset the component's text is read and written in.</summary>
		protected internal CharsetSetting v = new CharsetSetting();

		private Encoding encoding = Encoding.UTF8;

		public MimeContext() { }

		public MimeContext(object options) { this.options = options; }

		public MimeContext(object owner, object options)
		{
			this.owner = owner;
			this.options = options;
		}

		/// <summary>The name of the charset the component's text is in.</summary>
		public string GetCharset() { return this.v.GetName(); }

		/// <summary>The options the component was made with.</summary>
		public object GetContext() { return this.options; }

		/// <summary>Sets the text encoding by name.</summary>
		public void h(string encodingName)
		{
			try { this.encoding = Encoding.GetEncoding(encodingName); }
			catch (ArgumentException) { throw new DirectoryException(202, "Unknown encoding: " + encodingName); }
		}

		/// <summary>The text encoding.</summary>
		public Encoding GetTextEncoding() { return this.encoding; }

		/// <summary>The name of the text encoding.</summary>
		public string GetEncoding() { return this.encoding.WebName; }

		/// <summary>Whether the components use only FIPS-compliant algorithms (the UseFIPSCompliantAPI setting, for every component).</summary>
		protected internal static bool dxd;

		/// <summary>Reads or writes a setting by name: UseFIPSCompliantAPI; others answer "".</summary>
		protected internal virtual string GetOption(IParameterSource setting)
		{
			if (setting.r("UseFIPSCompliantAPI"))
			{
				if (setting.m()) return dxd + "";
				dxd = setting.s();
			}
			return "";
		}

		/// <summary>Reads or writes a setting given as "Name" or "Name=value".</summary>
		public string Config(string setting) { return this.GetOption(new IParameterSource(setting)); }

		/// <summary>Clears the component's state.</summary>
		public virtual void Reset(bool finalizing) { this.C = null; }

		/// <summary>Reports a recoverable error; the base ignores it.</summary>
		public virtual void ReportError(int code, string message) { }

		/// <summary>Holds the error until the operation ends.</summary>
		public void N(Exception error)
		{
			if (error == null) { this.C = null; return; }
			if (this.C == null) this.C = error as DirectoryException ?? new DirectoryException(error);
		}

		/// <summary>Throws the held error, if any.</summary>
		public void qq()
		{
			DirectoryException error = this.C;
			this.C = null;
			if (error != null) throw error;
		}

		/// <summary>The text as an integer, 0 when it is none.</summary>
		public int m(string text)
		{
			int value;
			return int.TryParse((text ?? "").Trim(), out value) ? value : 0;
		}

		/// <summary>Compares two texts, case ignored (0 when equal).</summary>
		public int Y(string first, string second) { return string.Compare(first ?? "", second ?? "", StringComparison.OrdinalIgnoreCase); }

		/// <summary>Compares two texts, case ignored (0 when equal).</summary>
		public int a(string first, string second) { return this.Y(first, second); }

		/// <summary>The length of the text, 0 for null.</summary>
		public int r(string text) { return text == null ? 0 : text.Length; }

		public void Dispose() { this.Dispose(true); }

		public virtual void Dispose(bool disposing) { }
	}

	/// <summary>Decodes bytes to text.</summary>
	internal interface ITextDecoder
	{
		string l(byte[] data);
	}

	/// <summary>A charset by name.</summary>
	internal sealed class CharsetSetting : ITextDecoder
	{
		private string name = "UTF-8";

		/// <summary>Sets the charset.</summary>
		public void Y(string value) { this.name = string.IsNullOrEmpty(value) ? "UTF-8" : value; }

		/// <summary>The charset's name.</summary>
		public string GetName() { return this.name; }

		/// <summary>The charset's encoding.</summary>
		public Encoding GetEncoding() { return Encoding.GetEncoding(this.name); }

		/// <summary>The bytes as text in the charset.</summary>
		public string l(byte[] data) { return this.GetEncoding().GetString(data); }

		/// <summary>A header line (name and value), folded at white space so that its lines stay within the width.</summary>
		public string O(string name, string value, int width)
		{
			StringBuilder text = new StringBuilder(name);
			int column = name.Length;
			string[] words = (value ?? "").Split(' ');
			for (int i = 0; i < words.Length; i++)
			{
				if (i > 0)
				{
					if (column + 1 + words[i].Length > width) { text.Append("\r\n"); column = 0; }
					text.Append(' ');
					column++;
				}
				text.Append(words[i]);
				column += words[i].Length;
			}
			return text.ToString();
		}

		/// <summary>The charset names are given in (file names and paths as bytes).</summary>
		public string b() { return this.name; }

		/// <summary>A header value with its encoded words (=?charset?B|Q?text?=) decoded.</summary>
		public string u(string value)
		{
			return System.Text.RegularExpressions.Regex.Replace(value ?? "", @"=\?([^?]+)\?([BbQq])\?([^?]*)\?=", m =>
			{
				try
				{
					Encoding encoding = Encoding.GetEncoding(m.Groups[1].Value);
					if (m.Groups[2].Value.ToUpperInvariant() == "B") return encoding.GetString(Convert.FromBase64String(m.Groups[3].Value));
					string text = m.Groups[3].Value.Replace('_', ' ');
					var bytes = new System.Collections.Generic.List<byte>();
					for (int i = 0; i < text.Length; i++)
					{
						if (text[i] == '=' && i + 2 < text.Length) { bytes.Add(Convert.ToByte(text.Substring(i + 1, 2), 16)); i += 2; }
						else bytes.Add((byte)text[i]);
					}
					return encoding.GetString(bytes.ToArray());
				}
				catch (Exception) { return m.Value; }
			});
		}
	}
}

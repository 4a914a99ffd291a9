using System;
using System.Collections.Generic;
using System.Text;

namespace ODataProvider
{
	/// <summary>Byte and text helpers of the protocol components.</summary>
	internal static class ByteUtils
	{
		/// <summary>Whether two texts are equal, case ignored.</summary>
		public static bool EqualsIgnoreCase(string first, string second) { return string.Equals(first, second, StringComparison.OrdinalIgnoreCase); }

		/// <summary>Whether the text is null or empty.</summary>
		public static bool IsNullOrEmpty(string text) { return string.IsNullOrEmpty(text); }

		/// <summary>UTF-8 bytes as text.</summary>
		public static string ToText(byte[] bytes) { return bytes == null ? "" : Encoding.UTF8.GetString(bytes); }

		/// <summary>The text as it is.</summary>
		public static string ToText(string text) { return text ?? ""; }

		/// <summary>The text as UTF-8 bytes.</summary>
		public static byte[] ToBytes(string text) { return text == null ? MimeContext.EmptyBytes : Encoding.UTF8.GetBytes(text); }

		/// <summary>The text as UTF-8 bytes.</summary>
		public static byte[] GetBytes(string text) { return ToBytes(text); }

		/// <summary>The text encoding the components use.</summary>
		public static Encoding GetEncoding() { return Encoding.UTF8; }

		/// <summary>The text in the named encoding.</summary>
		public static byte[] DeriveBytes(string text, string encodingName)
		{
			Encoding encoding = string.IsNullOrEmpty(encodingName) ? Encoding.UTF8 : Encoding.GetEncoding(encodingName);
			return encoding.GetBytes(text ?? "");
		}

		/// <summary>The UTF-8 bytes of a setting given as text (a certificate store's path or content).</summary>
		public static byte[] DecodeString(string text) { return ToBytes(text); }

		/// <summary>Bytes as text in a charset, and text as bytes in a charset.</summary>
		public static string ToText(byte[] bytes, string charset) { return bytes == null ? "" : Encoding.GetEncoding(charset).GetString(bytes); }
		public static byte[] ToBytes(string text, string charset) { return text == null ? MimeContext.EmptyBytes : Encoding.GetEncoding(charset).GetBytes(text); }

		/// <summary>The text split at the separator (trimmed if asked).</summary>
		public static string[] Split(string text, string separator, bool trim) { return Split(text, separator, trim, false); }

		/// <summary>The number's decimal digits as bytes.</summary>
		public static byte[] ToDecimalBytes(int value) { return Encoding.ASCII.GetBytes(value.ToString(System.Globalization.CultureInfo.InvariantCulture)); }

		/// <summary>A digest of the bytes (1: MD5) as hex, in ASCII bytes.</summary>
		public static byte[] HexDigest(int kind, byte[] bytes)
		{
			if (kind != 1) throw new DirectoryException(101, "Unsupported digest " + kind + ".");
			using (var md5 = System.Security.Cryptography.MD5.Create()) { byte[] hash = md5.ComputeHash(bytes); return Encode(8, hash, 0, hash.Length, false); }
		}

		/// <summary>Bytes as ASCII text.</summary>
		public static string ToAsciiText(byte[] bytes) { return bytes == null ? "" : Encoding.ASCII.GetString(bytes); }

		/// <summary>The part of the bytes encoded (8: hex, upper or lower case), as ASCII bytes.</summary>
		public static byte[] Encode(int encoding, byte[] bytes, int offset, int count, bool upperCase)
		{
			if (encoding != 8) throw new DirectoryException(101, "Unsupported encoding " + encoding + ".");
			string hex = BitConverter.ToString(bytes, offset, count).Replace("-", "");
			return Encoding.ASCII.GetBytes(upperCase ? hex : hex.ToLowerInvariant());
		}

		/// <summary>The count bytes from the offset encoded (8: hex, upper case), as ASCII bytes.</summary>
		public static byte[] EncodeUpperCase(int encoding, byte[] bytes, int count, int offset) { return Encode(encoding, bytes, offset, count, true); }

		/// <summary>Encoded ASCII bytes decoded (8: hex).</summary>
		public static byte[] Decode(int encoding, byte[] encoded)
		{
			if (encoding != 8) throw new DirectoryException(101, "Unsupported encoding " + encoding + ".");
			string hex = Encoding.ASCII.GetString(encoded);
			byte[] result = new byte[hex.Length / 2];
			for (int i = 0; i < result.Length; i++) result[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
			return result;
		}

		/// <summary>A copy of count bytes from offset.</summary>
		public static byte[] CopyRange(byte[] bytes, int offset, int count)
		{
			byte[] result = new byte[count];
			Array.Copy(bytes, offset, result, 0, count);
			return result;
		}

		/// <summary>A hexadecimal number's value.</summary>
		public static int ParseHex(string hex) { return Convert.ToInt32(hex, 16); }

		/// <summary>The text from start up to end.</summary>
		public static string Substring(string text, int start, int end) { return text.Substring(start, end - start); }

		/// <summary>Splits the text at the separator, trimming the parts and dropping empty ones as asked.</summary>
		public static string[] Split(string text, string separator, bool trim, bool removeEmpty)
		{
			List<string> parts = new List<string>();
			foreach (string part in (text ?? "").Split(new string[] { separator }, StringSplitOptions.None))
			{
				string value = trim ? part.Trim() : part;
				if (removeEmpty && value.Length == 0) continue;
				parts.Add(value);
			}
			return parts.ToArray();
		}

		/// <summary>Trims the characters from both ends.</summary>
		public static string TrimChars(string text, char[] chars) { return (text ?? "").Trim(chars); }

		/// <summary>A new GUID as text.</summary>
		public static string NewGuid() { return Guid.NewGuid().ToString(); }
	}
}

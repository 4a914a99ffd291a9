using System;
using System.Collections.Generic;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace GoogleSheets {
	/// <summary>An error of the protocol components (XMPP, digest, crypto, archive): a numeric code and a message.</summary>
	internal class ComponentException : Exception {
		private readonly int code;
		public ComponentException(int code, string message) : base(message) { this.code = code; }
		public ComponentException(Exception inner, int code, string message) : base(message, inner) { this.code = code; }
		/// <summary>An I/O failure as a protocol error (code 611).</summary>
		public ComponentException(Exception inner) : base(inner == null ? "" : inner.Message, inner) { this.code = 611; }
		public int GetCode() { return code; }
		public int L() { return code; }
		public string GetMessageText() { return Message; }
		/// <summary>The message of an exception.</summary>
		public static string GetMessage(Exception e) { return e == null ? "" : e.Message; }
		/// <summary>The code of an error: its own code, 2001 for a cipher text that does not decrypt, else 0.</summary>
		public static int CodeOf(Exception e) {
			if (e is ComponentException) return ((ComponentException)e).GetCode();
			return e is System.Security.Cryptography.CryptographicException ? 2001 : 0;
		}
	}

	/// <summary>
	/// Text and byte helpers of the digest authenticators (TextCodec; ByteUtils is its other name
	/// there): splitting, substrings, case-insensitive equality, text in an encoding, and the
	/// transforms by number: 1 base64, 6 MD5, 7 SHA-1, 8 lower-case hex.
	/// </summary>
	internal static class TextCodec {
		public static string[] h(string text, string separator, bool trim) {
			List<string> parts = new List<string>();
			foreach (string part in (text ?? "").Split(new string[] { separator }, StringSplitOptions.None)) parts.Add(trim ? part.Trim() : part);
			return parts.ToArray();
		}
		public static string cu(string text, int start) { return text.Substring(start); }
		public static string K(string text, int start, int end) { return text.Substring(start, end - start); }
		public static bool cx(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }

		public static byte[] RK(string text) { return Encoding.UTF8.GetBytes(text ?? ""); }
		public static string Ro(byte[] data) { return Encoding.UTF8.GetString(data ?? new byte[0]); }
		public static byte[] cm(string text, string encoding) { return Encoding.GetEncoding(encoding).GetBytes(text ?? ""); }
		public static string cf(byte[] data, string encoding) { return Encoding.GetEncoding(encoding).GetString(data); }

		/// <summary>The number as so many bytes, most significant first.</summary>
		public static byte[] t(int value, int length) {
			byte[] bytes = new byte[length];
			for (int i = length - 1; i >= 0; i--, value >>= 8) bytes[i] = (byte)value;
			return bytes;
		}
		public static byte[] cY(int value, int length) { return t(value, length); }

		/// <summary>Applies a transform (1 base64, 6 MD5, 7 SHA-1, 8 hex) to the bytes.</summary>
		public static byte[] g(int transform, byte[] data) {
			switch (transform) {
				case 1: return Encoding.ASCII.GetBytes(Convert.ToBase64String(data));
				case 6: using (MD5 md5 = MD5.Create()) return md5.ComputeHash(data);
				case 7: using (SHA1 sha1 = SHA1.Create()) return sha1.ComputeHash(data);
				case 8: {
					StringBuilder hex = new StringBuilder(data.Length * 2);
					foreach (byte b in data) hex.Append(b.ToString("x2", CultureInfo.InvariantCulture));
					return Encoding.ASCII.GetBytes(hex.ToString());
				}
				default: throw new ComponentException(101, "Unsupported transform " + transform + ".");
			}
		}

		/// <summary>Whether an encoding of that name is known.</summary>
		/// <summary>Bytes as text, one character a byte (a raw log).</summary>
		public static string RA(byte[] data) {
			StringBuilder text = new StringBuilder();
			foreach (byte b in data ?? new byte[0]) text.Append((char)b);
			return text.ToString();
		}

		public static bool RV(string name) {
			try { Encoding.GetEncoding(name); return true; } catch (ArgumentException) { return false; }
		}

		/// <summary>Undoes a transform (m; Undo).</summary>
		public static byte[] m(int transform, byte[] data) { return Undo(transform, data); }

		/// <summary>Undoes a transform that can be undone (1 base64, 8 hex).</summary>
		public static byte[] Undo(int transform, byte[] data) {
			string text = Encoding.ASCII.GetString(data);
			switch (transform) {
				case 1: return Convert.FromBase64String(text);
				case 8: {
					byte[] bytes = new byte[text.Length / 2];
					for (int i = 0; i < bytes.Length; i++) bytes[i] = byte.Parse(text.Substring(2 * i, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
					return bytes;
				}
				default: throw new ComponentException(101, "Transform " + transform + " cannot be undone.");
			}
		}

		/// <summary>The text with a transform applied (its UTF-8 bytes).</summary>
		public static string W(int transform, string text) { return Ro(g(transform, RK(text))); }

		/// <summary>The readable names of the XMPP client: the same helpers, and URL encoding as transform 3 of text.</summary>
		public static bool EqualsIgnoreCase(string a, string b) { return cx(a, b); }
		public static string[] Split(string text, string separator, bool trim) { return h(text, separator, trim); }
		public static string Join(string[] parts, string separator) { return string.Join(separator, parts); }
		public static string Substring(string text, int start, int end) { return K(text, start, end); }
		public static byte[] IntToBytes(int value) { return t(value, 4); }
		public static string BytesToString(byte[] data) { return Ro(data); }
		public static byte[] StringToBytes(string text) { return RK(text); }
		public static byte[] EncodeBytes(int transform, byte[] data) { return g(transform, data); }
		public static string EncodeText(int transform, string text) { return W(transform, text); }
		public static string Encode(int transform, string text) { return transform == 3 ? Uri.EscapeDataString(text ?? "") : W(transform, text); }
		public static string Decode(int transform, string text) { return Ro(Undo(transform, Encoding.ASCII.GetBytes(text ?? ""))); }
		public static byte[] DecodeBase64(string text) { return Convert.FromBase64String(text ?? ""); }
		public static byte[] Base64Encode(byte[] data, int offset, int count, bool lineBreaks) {
			return Encoding.ASCII.GetBytes(Convert.ToBase64String(data, offset, count, lineBreaks ? Base64FormattingOptions.InsertLineBreaks : Base64FormattingOptions.None));
		}
		public static long ParseLong(string text) { long value; return long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : 0L; }
	}

	/// <summary>A fresh random value as hex text (client nonces).</summary>
	internal static class BinaryUtil {
		public static void A(byte[] source, int sourceIndex, byte[] target, int targetIndex, int length) { XmppHashUtil.m(source, sourceIndex, target, targetIndex, length); }
		public static string F() {
			byte[] bytes = new byte[16];
			using (RandomNumberGenerator random = RandomNumberGenerator.Create()) random.GetBytes(bytes);
			return TextCodec.Ro(TextCodec.g(8, bytes));
		}
	}

	/// <summary>
	/// A transform engine (the SASL digest authenticator): v(n) picks the transform, C and s encode
	/// bytes (u gives the result), E and L decode (v() gives the result).
	/// </summary>
	internal class DigestEngine {
		private int transform;
		private byte[] input = new byte[0];
		private byte[] output = new byte[0];
		public DigestEngine(object owner, object context) { }
		public void qq(bool value) { }
		public void v(int transform) { this.transform = transform; }
		public void C(byte[] data) { input = data; }
		public void s() { output = TextCodec.g(transform, input); }
		public byte[] u() { return output; }
		public void E(byte[] data) { input = data; }
		public void L() { output = TextCodec.Undo(transform, input); }
		public byte[] v() { return output; }
	}

	/// <summary>Bytes built from text (in a charset, u) and bytes: m and d append text, s bytes; B and W start over with text or bytes; E and j give the bytes or text.</summary>
	internal sealed class DigestBuffer {
		private readonly List<byte> bytes = new List<byte>();
		private Encoding encoding = Encoding.UTF8;
		public void u(string charset) { encoding = Encoding.GetEncoding(charset); }
		public DigestBuffer m(string text) { bytes.AddRange(encoding.GetBytes(text ?? "")); return this; }
		public DigestBuffer d(string text) { return m(text); }
		public DigestBuffer s(byte[] data) { bytes.AddRange(data); return this; }
		public void B(string text) { bytes.Clear(); m(text); }
		public void W(byte[] data) { bytes.Clear(); s(data); }
		public byte[] E() { return bytes.ToArray(); }
		public string j() { return encoding.GetString(bytes.ToArray()); }
	}

	/// <summary>Wakes the threads that wait on a component's lock (after an action ran).</summary>
	internal static class XmppHashUtil {
		public static void p(object syncRoot) { System.Threading.Monitor.PulseAll(syncRoot); }
		public static void PulseAll(object syncRoot) { p(syncRoot); }
		/// <summary>A reader of a component stream's text in an encoding.</summary>
		public static System.IO.TextReader n(IStream stream, Encoding encoding) { return new System.IO.StreamReader(new ComponentStream(stream), encoding); }

		/// <summary>Copies bytes (m; BinaryUtil.A is its other name).</summary>
		public static void m(byte[] source, int sourceIndex, byte[] target, int targetIndex, int length) { Array.Copy(source, sourceIndex, target, targetIndex, length); }
		/// <summary>Sets a value in a table.</summary>
		public static void Put(System.Collections.Hashtable table, object key, object value) { table[key] = value; }
	}

	/// <summary>The component an ActionDispatcher runs queued actions on: text and data writes, completions and resets, under its lock (dny).</summary>
	internal abstract class ProtocolHandler {
		internal readonly object dny = new object();
		internal abstract void RU(string text);
		internal abstract void C(byte[] data, string first, string second, string text, bool[] options);
		internal abstract void t(ComponentException error, object first, object second);
		internal abstract void Rx(ComponentException error);
		internal abstract void RR(ComponentException error);
		internal abstract void y(string name, ComponentException error);
		internal abstract void Ry(ComponentException error);
	}
}

using System;
using System.Collections;
using System.Text;
using System.Threading;

namespace SshTransport
{
	/// <summary>
	/// Text, list and byte helpers of the SSH layer: name lists (SplitNonEmpty, Split, SplitList
	/// split; Join, V, JoinRange join), case-insensitive names (EqualsIgnoreCase), big-endian numbers
	/// (ReadBigEndian, ReadInt32 read; WriteBigEndian, GetInt32Bytes, GetInt64Bytes write), array
	/// ranges (CopyRange), hex (ToHex), base64 (FromBase64, ToBase64), UTF-8 (GetUtf8Bytes,
	/// GetUtf8String), digests (Digest) and the clock (NowMillis).
	/// </summary>
	internal static partial class ByteUtil
	{
		public static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
		public static bool IsNullOrEmpty(string value) { return string.IsNullOrEmpty(value); }

		/// <summary>Splits a name list at the separator; an empty text gives no names.</summary>
		public static string[] SplitList(string value, string separator)
		{
			if (string.IsNullOrEmpty(value)) return new string[0];
			return value.Split(new string[] { separator }, StringSplitOptions.None);
		}

		/// <summary>Splits at the separator, trimming each part when asked; empty parts are dropped.</summary>
		public static string[] SplitNonEmpty(string value, string separator, bool trim) { return Split(value, separator, trim, true); }

		public static string[] Split(string value, string separator, bool trim, bool dropEmpty)
		{
			if (value == null) return new string[0];
			string[] parts = value.Split(new string[] { separator }, StringSplitOptions.None);
			ArrayList result = new ArrayList();
			foreach (string part in parts)
			{
				string item = trim ? part.Trim() : part;
				if (dropEmpty && item.Length == 0) continue;
				result.Add(item);
			}
			return (string[])result.ToArray(typeof(string));
		}

		public static string Join(string[] values, string separator) { return values == null ? "" : string.Join(separator, values); }
		public static string V(string separator, string[] values) { return Join(values, separator); }

		/// <summary>Joins count parts from start with the separator.</summary>
		public static string JoinRange(string separator, string[] values, int start, int count)
		{
			return string.Join(separator, values, start, Math.Min(count, values.Length - start));
		}

		/// <summary>True when the list holds the name.</summary>
		public static bool ContainsIgnoreCase(string[] values, string name)
		{
			foreach (string value in values) if (EqualsIgnoreCase(value, name)) return true;
			return false;
		}

		public static string D(string value, int start, int end) { return value.Substring(start, end - start); }
		public static string SubstringFrom(string value, int start) { return value.Substring(start); }
		public static long z(string value) { return long.Parse(value.Trim()); }

		public static byte[] CopyRange(byte[] data, int offset, int count)
		{
			byte[] result = new byte[count];
			Array.Copy(data, offset, result, 0, count);
			return result;
		}

		/// <summary>Bytes of a text in the given code (8: UTF-8, as GetUtf8Bytes gives them).</summary>
		public static byte[] K(int code, byte[] data) { return (byte[])data.Clone(); }

		/// <summary>Kind 1 gives the MD5 digest of the bytes; kind 8 (UTF-8 text) gives them as they are.</summary>
		public static byte[] Digest(int kind, byte[] data)
		{
			if (kind == 1)
			{
				using (var md5 = System.Security.Cryptography.MD5.Create()) return md5.ComputeHash(data);
			}
			return (byte[])data.Clone();
		}

		/// <summary>Milliseconds since 1970 (UTC).</summary>
		public static long NowMillis() { return (DateTime.UtcNow.Ticks - 621355968000000000L) / TimeSpan.TicksPerMillisecond; }

		public static string GetUtf8String(byte[] data) { return Encoding.UTF8.GetString(data); }
		public static string ToBase64(byte[] data) { return Convert.ToBase64String(data); }
		public static byte[] FromBase64(string text) { return Convert.FromBase64String(text); }

		public static bool BytesEqual(byte[] a, byte[] b)
		{
			if (a == null || b == null || a.Length != b.Length) return a == b;
			for (int i = 0; i < a.Length; i++) if (a[i] != b[i]) return false;
			return true;
		}

		/// <summary>Reads a big-endian number of count bytes.</summary>
		public static int ReadBigEndian(byte[] data, int offset, int count)
		{
			int value = 0;
			for (int i = 0; i < count; i++) value = (value << 8) | data[offset + i];
			return value;
		}

		public static int ReadInt32(byte[] data, int offset) { return ReadBigEndian(data, offset, 4); }

		/// <summary>Writes the value big-endian into count bytes.</summary>
		public static void WriteBigEndian(long value, byte[] data, int offset, int count)
		{
			for (int i = count - 1; i >= 0; i--)
			{
				data[offset + i] = (byte)value;
				value >>= 8;
			}
		}

		/// <summary>The value rounded up to a whole number of blocks.</summary>
		public static int RoundUpToBlock(int value, int block) { return (value + block - 1) / block * block; }

		public static byte[] GetInt32Bytes(int value) { byte[] result = new byte[4]; WriteBigEndian(value, result, 0, 4); return result; }
		public static byte[] GetInt64Bytes(long value) { byte[] result = new byte[8]; WriteBigEndian(value, result, 0, 8); return result; }

		/// <summary>Hex of the value in count bytes, upper case when asked.</summary>
		public static string ToHex(long value, int count, bool upper)
		{
			string text = value.ToString(upper ? "X" : "x").PadLeft(count * 2, '0');
			return text.Length > count * 2 ? text.Substring(text.Length - count * 2) : text;
		}
	}

	/// <summary>
	/// Hashtable and lock helpers: Put puts, Get gets, GetKeys walks the keys, Enumerate walks a
	/// collection; PulseAll wakes the threads waiting on a lock the caller holds.
	/// </summary>
	internal static class CollectionUtil
	{
		public static void Put(Hashtable table, object key, object value) { table[key] = value; }
		public static object Get(Hashtable table, object key) { return key == null ? null : table[key]; }
		public static IEnumerator GetKeys(Hashtable table) { return new ArrayList(table.Keys).GetEnumerator(); }
		public static IEnumerator Enumerate(ICollection values) { return new ArrayList(values).GetEnumerator(); }
		public static void PulseAll(object syncRoot) { Monitor.PulseAll(syncRoot); }
	}

	/// <summary>Array copy (Copy) and the millisecond clock (UnixTimeMillis).</summary>
	internal static class BufferCopy
	{
		public static void Copy(Array source, int sourceIndex, Array target, int targetIndex, int count) { Array.Copy(source, sourceIndex, target, targetIndex, count); }
		public static long UnixTimeMillis() { return ByteUtil.NowMillis(); }
	}

	/// <summary>
	/// Constants of the SSH layer: k the empty array, dnr the line end, X whether FIPS mode is on,
	/// L whether GSSAPI (Kerberos) sign-in can be had (it needs Windows SSPI, so not here).
	/// </summary>
	internal static class SshConstants
	{
		public static readonly byte[] k = new byte[0];
		public static readonly byte[] dnr = new byte[] { 13, 10 };
		public static bool X = false;
		public static bool L = false;
	}

	/// <summary>Wildcard match: Matches(value, pattern) where '*' stands for any text and '?' for one character.</summary>
	internal static class WildcardMatcher
	{
		public static bool Matches(string value, string pattern) { return SecurityHelpers.MatchesWildcard(pattern, value); }
	}

	/// <summary>
	/// Error of the SSH layer with its code (GetErrorCode); GetCode and GetMessage give the code and message of
	/// any exception.
	/// </summary>
	internal class SshException : Exception
	{
		private readonly int code;

		public SshException(int code, string message) : base(message) { this.code = code; }
		public SshException(Exception cause) : this(cause, GetCode(cause), GetMessage(cause)) { }
		public SshException(Exception cause, int code, string message) : base(message, cause) { this.code = code; }

		public int GetErrorCode() { return code; }

		public static int GetCode(Exception error) { return error is SshException ? ((SshException)error).code : 1000; }
		public static string GetMessage(Exception error) { return error == null ? "" : error.Message; }
	}

	/// <summary>
	/// Untyped list: Add adds, GetCount counts, GetAt reads at an index, RemoveAt removes at an index.
	/// </summary>
	internal class PacketQueue : PacketQueue<object>
	{
		public Array ToArray(Type type)
		{
			Array result = Array.CreateInstance(type, Count);
			for (int index = 0; index < Count; index++) result.SetValue(this[index], index);
			return result;
		}
	}

	/// <summary>
	/// One "Name=Value" configuration setting as the SSH classes read it: Matches(name) matches the name
	/// (without an index in brackets), IsQuery() tells a query (no '=') from a setting, GetValue gives the
	/// value, GetBool as true/false, GetInt as a number, GetLong as a long, GetIndex the index in brackets.
	/// </summary>
	internal interface IConnectionOptions
	{
		bool Matches(string name);
		bool IsQuery();
		string GetValue();
		bool GetBool();
		int GetInt();
		long GetLong();
		string GetIndex();
	}

	internal sealed class ConnectionOption : IConnectionOptions
	{
		private readonly string name;
		private readonly string index = "";
		private readonly string value;

		public ConnectionOption(string text)
		{
			int equals = text.IndexOf('=');
			string key = (equals < 0 ? text : text.Substring(0, equals)).Trim();
			value = equals < 0 ? null : text.Substring(equals + 1);
			int bracket = key.IndexOf('[');
			if (bracket > 0 && key.EndsWith("]"))
			{
				index = key.Substring(bracket + 1, key.Length - bracket - 2);
				key = key.Substring(0, bracket);
			}
			name = key;
		}

		public bool Matches(string optionName) { return string.Equals(name, optionName, StringComparison.OrdinalIgnoreCase); }
		public bool IsQuery() { return value == null; }
		public string GetValue() { return value ?? ""; }
		public bool GetBool() { return SecurityHelpers.ParseBool(value, false); }
		public int GetInt() { return SecurityHelpers.ParseInt(value, 0); }
		public long GetLong() { long result; return long.TryParse(GetValue().Trim(), out result) ? result : 0; }
		public string GetIndex() { return index; }
	}

	/// <summary>
	/// A point in time with its offset, read from "yyyyMMddHHmmss+hh:mm": A adds seconds, X formats
	/// it (in UTC).
	/// </summary>
	internal sealed class TimeStamp
	{
		private readonly DateTimeOffset time;

		public TimeStamp(string text)
		{
			time = DateTimeOffset.ParseExact(text, "yyyyMMddHHmmsszzz", System.Globalization.CultureInfo.InvariantCulture);
		}

		private TimeStamp(DateTimeOffset time) { this.time = time; }

		public TimeStamp A(int seconds) { return new TimeStamp(time.AddSeconds(seconds)); }
		public string X(string format) { return time.UtcDateTime.ToString(format, System.Globalization.CultureInfo.InvariantCulture); }
	}

	/// <summary>The empty data of an SSH message without a body.</summary>
	internal class EmptyData
	{
		public static readonly byte[] o = new byte[0];
	}

	/// <summary>Base of the channel objects a session holds.</summary>
	internal abstract class ChannelBase
	{
		public abstract object Clone();
	}

	/// <summary>
	/// Events of an SSH session: disconnected, debug text, closed, error, channel opened, closed,
	/// end of data; channel data; channel requests; channel ready to send; a channel the server
	/// opens.
	/// </summary>
	internal interface ISshEventSink
	{
		void OnDisconnected(int code, string description);
		void OnDebugMessage(string message, int level, string data);
		void OnClosed(int code, string description);
		void OnError(int code, string message);
		void OnChannelOpened(string channelId);
		void OnChannelClosed(string channelId);
		void OnChannelEof(string channelId);
		void OnChannelData(string channelId, byte[] data);
		void OnChannelRequest(string channelId, string requestType, byte[] data, bool[] handled);
		void OnUnknownRequest(string channelId, string requestType, byte[] data);
		void OnChannelWritable(string channelId);
		void OnChannelOpenRequest(string channelType, string originator, byte[] data, bool[] accept);
	}

	/// <summary>
	/// Sign-in events of an SSH session: the methods the server offers, the server's host key
	/// to accept or refuse, a status text, a keyboard-interactive prompt.
	/// </summary>
	internal interface ISshAuthListener
	{
		void OnAuthMethods(string[] methods);
		void OnHostKeyVerify(byte[] hostKey, string fingerprint, string keyAlgorithm, string certSubject, string certIssuer, string status, bool[] accept);
		void OnLog(string message);
		void OnPrompt(string name, string instruction, string prompt, string[] response, bool echo);
	}
}

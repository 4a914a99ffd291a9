using System;
using System.Text;
using System.Threading;

namespace SshTransport
{
	/// <summary>
	/// String, lock and exception helpers of the MySQL layer.
	/// </summary>
	internal static class SecurityHelpers
	{
		public static bool IsNullOrEmpty(string value) { return string.IsNullOrEmpty(value); }
		public static string S(string value, bool keepNull) { return value == null ? (keepNull ? null : "") : value; }

		/// <summary>Connection property key of a setting name: lower case, without blanks ("Use SSL" gives "usessl").</summary>
		public static string Normalize(string name) { return name == null ? null : name.Replace(" ", "").ToLowerInvariant(); }

		public static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
		public static bool AreEqual(string a, string b) { return EqualsIgnoreCase(a, b); }

		public static byte[] GetBytes(string text, string encodingName) { return Encoding.GetEncoding(encodingName).GetBytes(text ?? ""); }

		public static bool ParseBool(string value, bool defaultValue)
		{
			if (value == null) return defaultValue;
			value = value.Trim();
			if (EqualsIgnoreCase(value, "true") || EqualsIgnoreCase(value, "yes") || value == "1") return true;
			if (EqualsIgnoreCase(value, "false") || EqualsIgnoreCase(value, "no") || value == "0") return false;
			return defaultValue;
		}

		public static int ParseInt(string value, int defaultValue)
		{
			int result;
			return (value != null && int.TryParse(value.Trim(), out result)) ? result : defaultValue;
		}

		/// <summary>The parts of a text between separators, trimmed; null for null text.</summary>
		public static string[] SplitTrimmed(string value, string separator)
		{
			if (value == null) return null;
			string[] parts = value.Split(new string[] { separator }, StringSplitOptions.None);
			for (int i = 0; i < parts.Length; i++) parts[i] = parts[i].Trim();
			return parts;
		}

		/// <summary>Formats a template with {0}-style placeholders.</summary>
		public static string FormatTemplate(string template, string[] args) { return args == null ? template : string.Format(template, args); }

		/// <summary>Whether a LIKE pattern holds a wildcard ('%' or '_' not escaped by '\'); if not, its plain text goes to the buffer.</summary>
		public static bool HasLikeWildcard(string pattern, TextBuffer buffer)
		{
			if (pattern == null) return false;
			StringBuilder text = new StringBuilder();
			for (int i = 0; i < pattern.Length; i++)
			{
				char c = pattern[i];
				if (c == '\\' && i + 1 < pattern.Length) { text.Append(pattern[++i]); continue; }
				if (c == '%' || c == '_') return true;
				text.Append(c);
			}
			if (buffer != null) { buffer.SetLength(0); buffer.Append(text.ToString()); }
			return false;
		}

		/// <summary>The regular expression of a LIKE pattern ('%' any text, '_' one character, '\' escapes).</summary>
		public static string LikeToRegex(string pattern)
		{
			StringBuilder regex = new StringBuilder("^");
			for (int i = 0; i < pattern.Length; i++)
			{
				char c = pattern[i];
				if (c == '\\' && i + 1 < pattern.Length) regex.Append(System.Text.RegularExpressions.Regex.Escape(pattern[++i].ToString()));
				else if (c == '%') regex.Append(".*");
				else if (c == '_') regex.Append('.');
				else regex.Append(System.Text.RegularExpressions.Regex.Escape(c.ToString()));
			}
			return regex.Append('$').ToString();
		}

		public static string[] Split(string value, char separator) { return value == null ? new string[0] : value.Split(separator); }
		public static string ToInvariantString(object value) { return value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture); }

		public static string GetMessage(Exception ex) { return ex == null ? "" : ex.Message; }

		/// <summary>Stack trace of an exception.</summary>
		public static string GetStackTrace(Exception ex) { return ex == null ? "" : ex.StackTrace; }

		/// <summary>Waits on the lock (held by the caller) for the given seconds, or until pulsed; 0 waits until pulsed.</summary>
		public static void Wait(object syncRoot, int timeout)
		{
			if (timeout > 0) Monitor.Wait(syncRoot, timeout * 1000);
			else Monitor.Wait(syncRoot);
		}

		/// <summary>Wakes every thread waiting on the lock (held by the caller).</summary>
		public static void PulseAll(object syncRoot) { Monitor.PulseAll(syncRoot); }

		/// <summary>Bytes of a certificate setting: the file's bytes when it names a file, else the text's.</summary>
		public static byte[] ReadSettingBytes(string value)
		{
			if (string.IsNullOrEmpty(value)) return null;
			if (System.IO.File.Exists(value)) return System.IO.File.ReadAllBytes(value);
			return Encoding.ASCII.GetBytes(value);
		}

		/// <summary>True when name matches the pattern, where '*' stands for any text and '?' for one character.</summary>
		public static bool MatchesWildcard(string pattern, string name)
		{
			if (name == null) return false;
			string regex = "^" + System.Text.RegularExpressions.Regex.Escape(pattern).Replace("\\*", ".*").Replace("\\?", ".") + "$";
			return System.Text.RegularExpressions.Regex.IsMatch(name, regex, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
		}
	}

	/// <summary>
	/// Substring and comparison helpers: SubstringBetween takes [start, end), SubstringFrom the
	/// rest from start, EqualsIgnoreCase compares ignoring case.
	/// </summary>
	internal static class PathHelpers
	{
		public static string SubstringBetween(string value, int start, int end) { return value.Substring(start, end - start); }
		public static string SubstringFrom(string value, int start) { return value.Substring(start); }
		public static bool EqualsIgnoreCase(string a, string b) { return string.Equals(a, b, StringComparison.OrdinalIgnoreCase); }
	}

	/// <summary>
	/// Copy copies array ranges; NowMillis gives the current time in milliseconds.
	/// </summary>
	internal static class ArrayUtil
	{
		public static void Copy(byte[] source, int sourceIndex, byte[] target, int targetIndex, int count) { Array.Copy(source, sourceIndex, target, targetIndex, count); }
		public static long NowMillis() { return DateTime.UtcNow.Ticks / TimeSpan.TicksPerMillisecond; }
	}

	internal static partial class CryptoUtil
	{
		/// <summary>Random bytes from the framework's generator.</summary>
		public static byte[] RandomBytes(int count)
		{
			byte[] result = new byte[count];
			using (var rng = System.Security.Cryptography.RandomNumberGenerator.Create()) rng.GetBytes(result);
			return result;
		}
	}

	/// <summary>An error of the key and certificate layer, with its code (271 bad store data, 272 not found, 702 not available).</summary>
	internal class CryptoWrapException : ConnectionException
	{
		public CryptoWrapException(string message) : this(null, 271, message) { }
		public CryptoWrapException(int code, string message) : this(null, code, message) { }
		public CryptoWrapException(Exception inner) : this(inner, 271, GetMessage(inner)) { }
		public CryptoWrapException(Exception inner, int code, string message) : base(inner, code, message) { }

		public new int y() { return Code; }

		/// <summary>The socket error code of a SocketException (else 0).</summary>
		public static int c(Exception ex) { return ex is System.Net.Sockets.SocketException ? ((System.Net.Sockets.SocketException)ex).ErrorCode : 0; }
	}

	/// <summary>
	/// Error of the socket layer (the firewall client and its engine): O the code, y the
	/// description. CryptoWrapException is the same error as the rest of the part raises it.
	/// </summary>
	internal class ConnectionException : Exception
	{
		public readonly int Code;

		public ConnectionException(int code, string message) : this(null, code, message) { }
		public ConnectionException(Exception inner, int code, string message) : base(message, inner) { Code = code; }

		public int O() { return Code; }
		public string y() { return Message; }

		/// <summary>Message of an exception, as shown in logs and errors.</summary>
		public static string GetMessage(Exception ex) { return ex == null ? "" : ex.Message; }
	}

	/// <summary>Log levels passed to ILogger.Log.</summary>
	internal static class LogLevel
	{
		public const int Error = 0;
		public const int Information = 1;
		public const int Verbose = 3;
		public const int Detailed = 4;
	}

	/// <summary>
	/// Appends log entries to a file; P opens the sink for a file name, G writes one entry.
	/// </summary>
	internal class LogFileSink
	{
		private string path;

		public static LogFileSink P(string path, int level, string target)
		{
			if (string.IsNullOrEmpty(path)) return null;
			LogFileSink sink = new LogFileSink();
			sink.path = path;
			return sink;
		}

		public void G(int level, string body)
		{
			System.IO.File.AppendAllText(path, DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fff") + "\t" + level + "\t" + body + Environment.NewLine);
		}
	}

	/// <summary>
	/// Error raised by the MySQL layer: a context (where it happened) and the message.
	/// </summary>
	internal class SerializationException : Exception
	{
		private string context;

		public SerializationException(string context, string message) : base(message)
		{
			this.context = context;
		}

		public SerializationException(string context, string message, Exception inner) : base(message, inner)
		{
			this.context = context;
		}

		public string GetContext() { return context; }
	}

	/// <summary>
	/// Error 1053 from the server (server shutdown in progress).
	/// </summary>
	internal class ServerException : SerializationException
	{
		public ServerException(string context, string message) : base(context, message) { }
	}

	/// <summary>
	/// Base of the message catalogs: Translate gives the text for a language.
	/// </summary>
	internal abstract class MessageCatalogBase
	{
	}

	/// <summary>
	/// Language of the messages. H is the language the catalogs hold translations for; the current
	/// language is set by LoadSqlParser.
	/// </summary>
	internal static class LocalizationSetup
	{
		public static string H = "ja";
		private static string language = "en";

		public static void LoadSqlParser(string lang) { language = lang; }

		public static string V(LocalizedMessages catalog, string key, object[] args)
		{
			string text = catalog.Translate(language, key);
			return (args == null || args.Length == 0) ? text : string.Format(text, args);
		}

		public static SerializationException W(LocalizedMessages catalog, string key, string message, object[] args)
		{
			return new SerializationException(key, V(catalog, message, args));
		}
	}

	internal enum CapabilityFlags
	{
		ConnectWithDb = 8,
		Ssl = 2048,
	}

	/// <summary>
	/// Field types. UNDEFINED..BLOB are the MySQL column types a bound parameter is sent as (a
	/// value of an undefined type goes as quoted text); String and Int32 are the ColumnInfo data
	/// types asked of a result set's GetValue.
	/// </summary>
	internal static class FieldType
	{
		public const int UNDEFINED = 253;
		public const int BIT = 16;
		public const int BYTE = 1;
		public const int SMALLINT = 2;
		public const int INT = 3;
		public const int BIGINT = 8;
		public const int BLOB = 252;
		public const int String = 16;
		public const int Int32 = 11;
	}

	/// <summary>Certificate store types of the SSL and SSH client-certificate settings, numbered as the key-file reader (CertificateStore) reads them.</summary>
	internal static class CertStoreType
	{
		public const int User = 0;
		public const int Machine = 1;
		public const int PfxFile = 2;
		public const int PfxBlob = 3;
		public const int JksFile = 4;
		public const int JksBlob = 5;
		public const int PemKeyFile = 6;
		public const int PemKeyBlob = 7;
		public const int PublicKeyFile = 8;
		public const int PublicKeyBlob = 9;
		public const int SshPublicKeyBlob = 10;
		public const int P7bFile = 11;
		public const int SshPublicKeyFile = 13;
		public const int PpkFile = 14;
		public const int XmlFile = 16;
		public const int XmlBlob = 17;
	}
}

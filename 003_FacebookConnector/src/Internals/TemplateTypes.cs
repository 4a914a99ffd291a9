using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace FacebookConnector
{
	// The context, items and helpers that the template language's tags and the response writers
	// (AtomFeedWriter, JsonFeedWriter, EntryWriterBase, ServiceDocumentWriter, OdataSchemaWriter)
	// run on, with the members those files call.

	/// <summary>
	/// The context the template language's elements and writers run in: its scope (aqf), the stream
	/// a response is written to (aqn), the current item (f) and the items by name (p; "" is the
	/// response's headers, "_response" its status).
	/// </summary>
	internal class ExecutionContext
	{
		public ScriptScope aqf = new ScriptScope();
		public ByteStream aqn;
		private ResultRow current = new ResultRow();
		private readonly Dictionary<string, ResultRow> items = new Dictionary<string, ResultRow>(StringComparer.OrdinalIgnoreCase);

		/// <summary>The current item (f).</summary>
		public ResultRow f()
		{
			return current;
		}

		/// <summary>The item of a name, made on first use (p).</summary>
		public ResultRow p(string name)
		{
			ResultRow item;
			if (!items.TryGetValue(name ?? "", out item))
			{
				item = new ResultRow();
				items[name ?? ""] = item;
			}
			return item;
		}
	}

	/// <summary>
	/// The scope of a context: the scripts being run (g, the innermost last), the entity metadata
	/// by operation name (V), the pending writer (F) and the scope's settings (Settings).
	/// </summary>
	internal sealed class ScriptScope
	{
		public ScriptStack g = new ScriptStack();
		public CaseInsensitiveMap V = new CaseInsensitiveMap();
		public object F;
		public readonly CaseInsensitiveMap Settings = new CaseInsensitiveMap();
	}

	/// <summary>The scripts being run: J counts them, i gives the innermost.</summary>
	internal sealed class ScriptStack : List<object>
	{
		public int J()
		{
			return Count;
		}

		public object i()
		{
			return Count == 0 ? null : this[Count - 1];
		}
	}

	/// <summary>A script of the template language: D gives the metadata of the entity set it serves.</summary>
	internal class Script
	{
		private EntityMetadata metadata;

		public Script(EntityMetadata metadata)
		{
			this.metadata = metadata;
		}

		public EntityMetadata D()
		{
			return metadata;
		}
	}

	/// <summary>
	/// The metadata of an entity set: its output columns (apo), its properties (app) and the feed
	/// elements it adds to a feed's header (U).
	/// </summary>
	internal class EntityMetadata
	{
		public ElementList apo = new ElementList();
		public ElementList app = new ElementList();
		public string HeaderElements = "";

		public string U()
		{
			return HeaderElements;
		}
	}

	/// <summary>A property of an entity set: its name (j), its alias (L) and its type (g).</summary>
	internal sealed class PropertyDescriptor
	{
		public string j;
		public string L;
		public string g;
	}

	/// <summary>A list of elements: y counts them, X gives one.</summary>
	internal class ElementList : List<object>
	{
		public int y()
		{
			return Count;
		}

		public object X(int index)
		{
			return this[index];
		}

		public object V(int index)
		{
			return this[index];
		}
	}

	/// <summary>
	/// A map keyed by name without case (the HTTP components' headers, cookies and parameters, the
	/// writers' property maps): y puts, t gets, b counts, C walks the keys.
	/// </summary>
	internal class CaseInsensitiveMap : Dictionary<string, object>
	{
		public CaseInsensitiveMap() : base(StringComparer.OrdinalIgnoreCase)
		{
		}

		public void y(string key, object value)
		{
			this[key] = value;
		}

		/// <summary>The value of a key given as an object (a key a walk gave).</summary>
		public object t(object key)
		{
			return t(Convert.ToString(key, System.Globalization.CultureInfo.InvariantCulture));
		}

		public object t(string key)
		{
			object value;
			return key != null && TryGetValue(key, out value) ? value : null;
		}

		/// <summary>Removes a key (k).</summary>
		public void k(string key)
		{
			Remove(key);
		}

		public int b()
		{
			return Count;
		}

		public KeyEnumerator C()
		{
			return new KeyEnumerator(new List<string>(Keys));
		}
	}

	/// <summary>Walks keys: Fu moves to the next, Fm gives it.</summary>
	internal sealed class KeyEnumerator
	{
		private readonly IList<string> keys;
		private int index = -1;

		public KeyEnumerator(IList<string> keys)
		{
			this.keys = keys;
		}

		public bool Fu()
		{
			return ++index < keys.Count;
		}

		public object Fm()
		{
			return keys[index];
		}
	}

	/// <summary>A text builder: Append appends, X sets the length.</summary>
	internal sealed class StringAppender
	{
		private readonly StringBuilder text;

		public StringAppender()
		{
			text = new StringBuilder();
		}

		public StringAppender(int capacity)
		{
			text = new StringBuilder(capacity);
		}

		public StringAppender(string value)
		{
			text = new StringBuilder(value);
		}

		public StringAppender Append(string value)
		{
			text.Append(value);
			return this;
		}

		/// <summary>Appends a value's text (a number, a character, another builder).</summary>
		public StringAppender Append(object value)
		{
			text.Append(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
			return this;
		}

		/// <summary>The character at an index (R).</summary>
		public char R(int index)
		{
			return text[index];
		}

		/// <summary>The length set (N), as X.</summary>
		public void N(int length)
		{
			X(length);
		}

		public void X(int length)
		{
			text.Length = length;
		}

		/// <summary>The length (D); V removes the characters from start to end.</summary>
		public int D()
		{
			return text.Length;
		}

		public void V(int start, int end)
		{
			text.Remove(start, end - start);
		}

		internal char CharAt(int index)
		{
			return text[index];
		}

		public override string ToString()
		{
			return text.ToString();
		}
	}

	/// <summary>A date of the older classes: W and J parse one, A gives its ticks, SB formats it.</summary>
	internal sealed class FacebookDate
	{
		private readonly DateTime value;

		public FacebookDate(DateTime value)
		{
			this.value = value;
		}

		public static FacebookDate W(string text)
		{
			return J(text, false, CultureInfo.InvariantCulture);
		}

		public static FacebookDate J(string text, bool local, IFormatProvider culture)
		{
			return new FacebookDate(DateTime.Parse(text, culture, local ? DateTimeStyles.AssumeLocal : DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal));
		}

		public long A()
		{
			return value.Ticks;
		}

		public string SB(string format)
		{
			return value.ToString(format, CultureInfo.InvariantCulture);
		}
	}

	/// <summary>The response of the web request being served: J gives its status (g reads, m sets).</summary>
	internal sealed class HttpResponse
	{
		private readonly ResponseStatus status = new ResponseStatus();

		public ResponseStatus J()
		{
			return status;
		}
	}

	internal sealed class ResponseStatus
	{
		private int code = 200;

		public int g()
		{
			return code;
		}

		public void m(int value)
		{
			code = value;
		}
	}

	/// <summary>
	/// The web request being served (GetResponse gives its response). The providers run in a client program,
	/// not in a web server, so there is none.
	/// </summary>
	internal static class CurrentWebRequest
	{
		public static HttpResponse GetResponse()
		{
			return null;
		}
	}

	/// <summary>The base of the response writers.</summary>
	internal abstract class ResponseWriterBase
	{
	}

	/// <summary>A response writer: every one writes an error into its response (WriteError).</summary>
	internal interface IResponseWriter
	{
		void WriteError(ExecutionContext context, DateException error);
	}

	/// <summary>Text helpers of the writers: EscapeXml escapes for XML, IsNullOrEmpty tells null or empty, IsFlagSet reads a flag of a scope, UtcNow gives the time now.</summary>
	internal static class PathUtil
	{
		public static string EscapeXml(string value)
		{
			return value == null ? "" : System.Security.SecurityElement.Escape(value);
		}

		public static bool IsNullOrEmpty(string value)
		{
			return string.IsNullOrEmpty(value);
		}

		public static bool IsFlagSet(string name, ScriptScope scope)
		{
			return scope != null && Strings.xj(scope.Settings.t(name) as string, false);
		}

		public static string UtcNow()
		{
			return DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture);
		}
	}

	/// <summary>String helpers: Substring(start, end), Substring(start), EqualsIgnoreCase is equality without case.</summary>
	internal static class StringOps
	{
		public static string Substring(string value, int start, int end)
		{
			return value.Substring(start, end - start);
		}

		public static string Substring(string value, int start)
		{
			return value.Substring(start);
		}

		public static bool EqualsIgnoreCase(string a, string b)
		{
			return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>A text split at each separator (Split).</summary>
		public static string[] Split(string value, string separator)
		{
			return value.Split(new string[] { separator }, StringSplitOptions.None);
		}

		/// <summary>The character at a place of a text builder, as a string (CharAt).</summary>
		public static string CharAt(StringAppender text, int index)
		{
			return text.CharAt(index).ToString();
		}
	}

	/// <summary>The message of an error (MessageOf).</summary>
	internal static class ErrorUtil
	{
		public static string MessageOf(Exception e)
		{
			return e == null ? "" : e.Message;
		}
	}

	/// <summary>The UTF-8 bytes of a text (Utf8Bytes).</summary>
	internal static class BytesUtil
	{
		public static byte[] Utf8Bytes(string value)
		{
			return Encoding.UTF8.GetBytes(value ?? "");
		}
	}
}

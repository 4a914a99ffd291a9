using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using EvdeFen.Sql;

namespace ODataProvider
{
	internal static partial class StringHelper
	{
		/// <summary>The place of the name in the names, letter case aside; -1 when it is not there.</summary>
		public static int IndexOfIgnoreCase(string[] names, string name)
		{
			if (names == null) return -1;
			for (int i = 0; i < names.Length; i++) if (string.Equals(names[i], name, StringComparison.OrdinalIgnoreCase)) return i;
			return -1;
		}

		/// <summary>The message of an error ("" for none).</summary>
		public static string GetExceptionMessage(Exception error) { return GetMessage(error); }

		/// <summary>The text split at the separator, each part trimmed when asked; empty parts left out.</summary>
		public static string[] Split(string text, bool trim, char separator)
		{
			List<string> parts = new List<string>();
			if (text == null) return parts.ToArray();
			foreach (string part in text.Split(separator))
			{
				string value = trim ? part.Trim() : part;
				if (value.Length > 0) parts.Add(value);
			}
			return parts.ToArray();
		}

		/// <summary>A yes/no text (true, yes, on, 1 and their opposites), else the default.</summary>
		public static bool ParseBool(string text, bool defaultValue) { return ToBool(text, defaultValue); }
	}

	internal static class ValueListReadExtensions
	{
		public static T Get<T>(this ValueList<T> list, int index) { return list[index]; }

		public static T GetItem<T>(this ValueList<T> list, int index) { return list[index]; }

		public static int GetCount<T>(this ValueList<T> list) { return list.Count; }

		public static T[] ToArray<T>(this ValueList<T> list, Type type) { return list.ToArray(); }

		public static void Put<TKey, TValue>(this StringDictionary<TKey, TValue> map, TKey key, TValue value) { map[key] = value; }

		/// <summary>Adds the tables at the end of the list.</summary>
		public static void AddRange(this TableInfoList list, TableInfo[] tables) { list.m(tables); }
	}

	/// <summary>
	/// A statement run on a connection for the engine's own use (a view's query, a rewritten query):
	/// the connection, parsed query, command type and fetch mode are set one by one, then it is
	/// prepared and run; Close lets its result go.
	/// </summary>
	internal class CachedCommand : StatementExecutor
	{
		/// <summary>The result as the statement gives it back (its subclasses name this step TransformResult).</summary>
		protected internal override IResultSet ApplyResult(IResultSet result) { return TransformResult(result); }

		protected internal virtual IResultSet TransformResult(IResultSet result) { return result; }

		/// <summary>The statement's result as the executor runs it.</summary>
		protected internal IResultSet ExecuteDefault() { return base.EB(); }

		public void SetConnection(SharePointConnection2 connection) { SetSource(connection); }

		public void SetQuery(SqlParser query) { SetParsedSQL(query); }

		public void SetCommandType(int commandType) { SetType(commandType); }

		public void SetFetchMode(int mode) { SetCommandBehavior(mode); }

		public void Close() { Dispose(); }
	}

	/// <summary>Receives decoded characters.</summary>
	internal interface ITextSink
	{
		void OnCharacters(char[] buffer, int offset, int count);
	}

	/// <summary>Receives the elements of a JSON document: a key opens an element of its name, its text value is the element's text.</summary>
	internal interface IEventHandler
	{
		void OnStartElement(string name);
		void AppendText(string value);
		void EndElement(string name);
		void OnWarning(int code, string message);
		void OnDoctype(string value);
		void OnEntity(string name);
	}

	/// <summary>Decodes bytes in an encoding, as they arrive, and hands the characters to the sink.</summary>
	internal sealed class TextDecoder
	{
		private readonly Decoder decoder;
		private readonly ITextSink sink;

		public TextDecoder(string encoding, ITextSink sink)
		{
			// "UTF8" is the Java name of UTF-8, which the encoding table does not hold.
			this.decoder = (string.Equals(encoding, "UTF8", StringComparison.OrdinalIgnoreCase) ? Encoding.UTF8 : Encoding.GetEncoding(encoding)).GetDecoder();
			this.sink = sink;
		}

		public void s(byte[] buffer, int offset, int count) { Write(buffer, offset, count); }

		public void Write(byte[] buffer, int offset, int count)
		{
			char[] chars = new char[decoder.GetCharCount(buffer, offset, count)];
			int n = decoder.GetChars(buffer, offset, count, chars, 0);
			if (n > 0) sink.OnCharacters(chars, 0, n);
		}
	}

	/// <summary>
	/// Reads a JSON document given in pieces and reports it as elements: the document is the element
	/// "json", each key of an object an element of that name, each item of an array an element
	/// "array"; string, number and literal values are the text of their element.
	/// </summary>
	internal sealed class JsonTokenReader
	{
		private IEventHandler handler;
		private readonly StringBuilder pending = new StringBuilder();
		private string options = "";
		private bool flag = true;

		public JsonTokenReader(IEventHandler handler)
		{
			this.handler = handler;
		}

		// The forms the tables feed reader calls: made without a handler, then given one (n); a flag
		// it turns off as it does the XML reader's (M); settings (V); the next characters (q); the end
		// of a piece of input (k); a reset (V()).
		public JsonTokenReader() { }

		public void n(IEventHandler handler) { this.handler = handler; }

		public void M(bool value) { this.flag = value; }

		public void V(string setting) { Configure(setting); }

		public void q(char[] buffer, int offset, int count) { Parse(buffer, offset, count); }

		/// <summary>Reads what has arrived (a complete document is reported).</summary>
		public void k() { Parse(new char[0], 0, 0); }

		/// <summary>Drops what was read of an unfinished document.</summary>
		public void V() { pending.Length = 0; }

		/// <summary>Takes the reader's settings (name=value).</summary>
		public void Configure(string setting) { options = setting; }

		/// <summary>Takes the next characters; the document is read once it is complete.</summary>
		public void Parse(char[] buffer, int offset, int count)
		{
			pending.Append(buffer, offset, count);
			string text = pending.ToString();
			if (!IsComplete(text)) return;
			pending.Length = 0;
			int position = 0;
			SkipSpace(text, ref position);
			handler.OnStartElement("json");
			ReadValue(text, ref position);
			handler.EndElement("json");
		}

		private static bool IsComplete(string text)
		{
			int depth = 0;
			bool inString = false, started = false;
			for (int i = 0; i < text.Length; i++)
			{
				char c = text[i];
				if (inString)
				{
					if (c == '\\') i++;
					else if (c == '"') inString = false;
				}
				else if (c == '"') inString = true;
				else if (c == '{' || c == '[') { depth++; started = true; }
				else if (c == '}' || c == ']') depth--;
			}
			return started && depth == 0 && !inString;
		}

		private void ReadValue(string text, ref int position)
		{
			SkipSpace(text, ref position);
			if (position >= text.Length) throw new CompileException("JsonParse", "Unexpected end of the JSON document.");
			char c = text[position];
			if (c == '{')
			{
				position++;
				SkipSpace(text, ref position);
				if (text[position] == '}') { position++; return; }
				while (true)
				{
					SkipSpace(text, ref position);
					string name = ReadString(text, ref position);
					SkipSpace(text, ref position);
					Expect(text, ref position, ':');
					handler.OnStartElement(name);
					ReadValue(text, ref position);
					handler.EndElement(name);
					SkipSpace(text, ref position);
					if (text[position] == ',') { position++; continue; }
					Expect(text, ref position, '}');
					return;
				}
			}
			if (c == '[')
			{
				position++;
				SkipSpace(text, ref position);
				if (text[position] == ']') { position++; return; }
				while (true)
				{
					handler.OnStartElement("array");
					ReadValue(text, ref position);
					handler.EndElement("array");
					SkipSpace(text, ref position);
					if (text[position] == ',') { position++; continue; }
					Expect(text, ref position, ']');
					return;
				}
			}
			if (c == '"')
			{
				handler.AppendText(ReadString(text, ref position));
				return;
			}
			int start = position;
			while (position < text.Length && ",}] \t\r\n".IndexOf(text[position]) < 0) position++;
			string literal = text.Substring(start, position - start);
			if (literal != "null") handler.AppendText(literal);
		}

		internal static string ReadString(string text, ref int position)
		{
			Expect(text, ref position, '"');
			StringBuilder value = new StringBuilder();
			while (text[position] != '"')
			{
				char c = text[position++];
				if (c != '\\') { value.Append(c); continue; }
				char e = text[position++];
				switch (e)
				{
					case 'n': value.Append('\n'); break;
					case 'r': value.Append('\r'); break;
					case 't': value.Append('\t'); break;
					case 'b': value.Append('\b'); break;
					case 'f': value.Append('\f'); break;
					case 'u': value.Append((char)Convert.ToInt32(text.Substring(position, 4), 16)); position += 4; break;
					default: value.Append(e); break;
				}
			}
			position++;
			return value.ToString();
		}

		internal static void Expect(string text, ref int position, char c)
		{
			if (position >= text.Length || text[position] != c) throw new CompileException("JsonParse", "Expected '" + c + "' at " + position + " of the JSON document.");
			position++;
		}

		internal static void SkipSpace(string text, ref int position)
		{
			while (position < text.Length && char.IsWhiteSpace(text[position])) position++;
		}
	}

	/// <summary>A file read as bytes.</summary>
	internal sealed class FileSource
	{
		private readonly FileStream stream;

		public FileSource(string fileName)
		{
			stream = new FileStream(fileName, FileMode.Open, FileAccess.Read);
		}

		public int Read(byte[] buffer, int offset, int count) { return stream.Read(buffer, offset, count); }

		public void Close() { stream.Dispose(); }
	}

	/// <summary>Receives the events of the XML reader (MetadataReader) as it reads a document.</summary>
	internal interface IXmlEventHandler : ISessionHandler
	{
	}

	/// <summary>The server refused or dropped the connection; K is the error code.</summary>
	internal class ConnectionRefusedException : DirectoryException
	{
		public ConnectionRefusedException(Exception inner) : base(inner) { }

		public ConnectionRefusedException(int code, string message) : base(code, message) { }

		public int K() { return G(); }
	}

	/// <summary>An operation of a component failed; K is the error code.</summary>
	internal class OperationFailedException : DirectoryException
	{
		public OperationFailedException(Exception inner) : base(inner) { }

		public int K() { return G(); }
	}

	/// <summary>An error the server reported with its own code.</summary>
	internal class SPOSException : Exception
	{
		private readonly int serverCode;

		public SPOSException(int serverCode, string message) : base(message) { this.serverCode = serverCode; }

		public int GetServerCode() { return serverCode; }
	}

	/// <summary>An error of the connection to a server of a cluster (failover).</summary>
	internal class ClusterException : CompileException
	{
		public ClusterException(string code, string message) : base(code, message) { }
	}

	/// <summary>The reader of the XML nodes, namespaces and attributes the XML reader gives.</summary>
	internal static class XmlDomReadExtensions
	{
		public static string GetPrefix(this NamespaceEntry entry) { return entry.W(); }
		public static string GetUri(this NamespaceEntry entry) { return entry.O(); }
		public static string GetName(this AttributeEntry entry) { return entry.X(); }
		public static string GetValue(this AttributeEntry entry) { return entry.d(); }
		public static string GetNamespace(this AttributeEntry entry) { return entry.b(); }
		public static string GetPrefix(this AttributeEntry entry) { return entry.a(); }
		public static string GetName(this XmlNode node) { return node.a(); }
		public static string GetValue(this XmlNode node) { return node.na(); }
		public static string GetNamespace(this XmlNode node) { return node.Y(); }
		public static string GetPrefix(this XmlNode node) { return node.V(); }
	}
}

namespace ODataProvider
{
	/// <summary>Message texts the provider's errors are looked up by.</summary>
	internal static class Strings
	{
		public const string Parameters_ = "The parameters do not match the parameters of the statement.";
	}

	internal static class XmlTextParserExtensions
	{
		/// <summary>Reads or writes a setting of the parser given as "Name" or "Name=value" (MetadataReader.ConvertValue).</summary>
		public static string ResolveValue(this XmlTextParser parser, string setting) { return parser.Config(setting); }
	}
}

namespace ODataProvider
{
	internal static class BuilderListExtensions
	{
		/// <summary>Adds the entries at the end of the list.</summary>
		public static void W<T>(this ValueList<T> list, IEnumerable<T> entries) { if (entries != null) list.AddRange(entries); }
	}
}

namespace ODataProvider
{
	/// <summary>A batch manager's options: SetBatchSize(1, n) sets the insert options, (2, n) the update options.</summary>
	internal interface IBatchSizeOptions
	{
		void SetBatchSize(int kind, int options);
	}

	/// <summary>
	/// The layer of the data access chain that evaluates what the source cannot (SupportEnhancedSQL:
	/// joins, aggregates and functions on the rows the next layer gives); MockQueries makes the
	/// statements run be written to the console.
	/// </summary>
	internal class WrappedDataAccess : ProxyIDataAccess
	{
		public static bool MockQueries = false;

		public WrappedDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next)
		{
		}
	}
}

namespace EvdeFen.Sql.Metadata
{
	/// <summary>The formulas and constants of a statement's select list by alias (FormulaRegistry).</summary>
	internal interface IFormulaLookup
	{
		EvdeFen.Sql.IFormula FindFormula(string name);
		EvdeFen.Sql.SqlValue FindConstant(string name);
	}
}

namespace ODataProvider
{
	internal static class EngineValueExtensions
	{
		/// <summary>The value as a number, or the default when it is none.</summary>
		public static decimal GetValueAsNumber(this SqlValue value, decimal defaultValue)
		{
			try { return value.GetValueType() == SqlValueType.NULL ? defaultValue : value.GetValueAsNumber(); }
			catch (FormatException) { return defaultValue; }
		}

		/// <summary>Whether the map holds the key.</summary>
		public static bool ContainsKey<TKey, TValue>(this StringDictionary<TKey, TValue> map, object key) { return key is TKey && map.ContainsKey((TKey)key); }
	}
}

namespace ODataProvider
{
	internal static class StringDictionaryCountExtensions
	{
		/// <summary>The number of entries.</summary>
		public static int q<TKey, TValue>(this StringDictionary<TKey, TValue> map) { return map.Count; }
	}
}

namespace ODataProvider
{
	/// <summary>The kinds of objects the metadata cache keeps and the states of its entries.</summary>
	internal static class CacheEnums
	{
		public enum ObjectKind { catalogs, schemas, tables, views, sps }

		/// <summary>live: the entry was read and stands; lock_Renamed: it is held and no later state replaces it.</summary>
		public enum CacheState { live, lock_Renamed }
	}
}

namespace ODataProvider
{
	/// <summary>A value the metadata cache keeps (r) with the time it was stored in milliseconds (w).</summary>
	internal sealed class CacheEntry
	{
		public object r;
		public long w;

		/// <summary>Whether more than the seconds have passed since the value was stored.</summary>
		public bool IsExpired(int seconds) { return ArrayHelper.CurrentTimeMillis() - w > seconds * 1000L; }
	}
}

namespace ODataProvider
{
	internal static class ObjectMapExtensions
	{
		/// <summary>The keys of the map.</summary>
		public static KeyEnumerator i(this StringDictionary<string, object> map) { return new KeyEnumerator(map.Keys); }

		/// <summary>The value under the key, or null.</summary>
		public static object r(this StringDictionary<string, object> map, object key)
		{
			object value;
			return key is string && map.TryGetValue((string)key, out value) ? value : null;
		}
	}

	internal static partial class StringHelper
	{
		/// <summary>Whether the text begins with the prefix (case ignored when asked).</summary>
		public static bool StartsWith(string text, string prefix, bool ignoreCase)
		{
			return text != null && prefix != null && text.StartsWith(prefix, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal);
		}

		/// <summary>The format with the value put in.</summary>
		public static string Ui(string format, string value) { return string.Format(format, value); }

		/// <summary>Whether the path fits the pattern, whose wildcard marker (%) stands for any run of characters.</summary>
		public static bool es(string pattern, string path)
		{
			string regex = "^" + System.Text.RegularExpressions.Regex.Escape(pattern).Replace(JsonPathBuilder.WildcardMarker, ".*") + "$";
			return path != null && System.Text.RegularExpressions.Regex.IsMatch(path, regex);
		}

		/// <summary>A text of its own with the same characters.</summary>
		public static string bq(string value) { return value == null ? null : new string(value.ToCharArray()); }
	}

	/// <summary>The page provider a row stream reports to (registered as PAGEPROVIDER): Ln sets the title of the page.</summary>
	internal interface PageProvider
	{
		void Ln(string title);
	}
}

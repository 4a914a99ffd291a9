using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;
using EvdeFen.Sql;

namespace System.Data.CData.Facebook
{
	/// <summary>What kind of failure a FacebookException reports (its Kind).</summary>
	public enum ExceptionKind
	{
		OtherError,
		ConfigurationError,
		AuthenticationError,
		SqlSyntaxError,
		NetworkError,
		PermissionsError,
		ApiLimitError
	}

	/// <summary>Gives the schema scripts of tables that the application defines itself (FacebookConnection.SetSchemaDefinition).</summary>
	public interface ISchemaDefinition
	{
		/// <summary>The names of the tables the definition holds.</summary>
		object ListSchemas();
		/// <summary>The schema script of one table.</summary>
		string GetSchema(string table);
	}

	public delegate void SyncTransformEventHandler(object sender, EventArgs e);
}

namespace FacebookConnector
{
	/// <summary>
	/// The provider's map: k puts, H reads (null when absent), E removes, Contains and ContainsKey
	/// test a key, M walks the keys.
	/// </summary>
	internal class CountingMap<TKey, TValue> : IEnumerable<KeyValuePair<TKey, TValue>>
	{
		private readonly Dictionary<TKey, TValue> items = new Dictionary<TKey, TValue>();

		public int Count
		{
			get { return items.Count; }
		}

		/// <summary>The number of keys.</summary>
		public int C()
		{
			return items.Count;
		}

		public TValue this[TKey key]
		{
			get { return H(key); }
			set { items[key] = value; }
		}

		public void k(TKey key, TValue value)
		{
			items[key] = value;
		}

		public TValue H(TKey key)
		{
			TValue value;
			return key != null && items.TryGetValue(key, out value) ? value : default(TValue);
		}

		public bool ContainsKey(object key)
		{
			return key is TKey && items.ContainsKey((TKey)key);
		}

		public bool Contains(object key)
		{
			return ContainsKey(key);
		}

		public void E(TKey key)
		{
			items.Remove(key);
		}

		public void Clear()
		{
			items.Clear();
		}

		public KeyCursor M()
		{
			ArrayList keys = new ArrayList();
			foreach (TKey key in items.Keys)
			{
				keys.Add(key);
			}
			return new KeyCursor(keys);
		}

		public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator()
		{
			return items.GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return items.GetEnumerator();
		}
	}

	/// <summary>Walks the keys of a map (CountingMap.M).</summary>
	internal sealed class KeyCursor : IEnumerator
	{
		private readonly ArrayList keys;
		private int index = -1;

		public KeyCursor(ArrayList keys)
		{
			this.keys = keys;
		}

		public object Current
		{
			get { return keys[index]; }
		}

		public bool MoveNext()
		{
			index++;
			return index < keys.Count;
		}

		public void Reset()
		{
			index = -1;
		}

		/// <summary>Moves to the next key.</summary>
		public bool wD()
		{
			return MoveNext();
		}

		/// <summary>The current key.</summary>
		public object wf()
		{
			return Current;
		}
	}

	/// <summary>Where the application's own table definitions come from (SchemaDefinitionAdapter).</summary>
	internal interface SchemaSource
	{
		ResultList<string> ListSchemaNames();
		string GetSchemaDefinition(string tables);
	}

	/// <summary>
	/// An error with a kind (FacebookException.Kind) and a code, raised inside the provider.
	/// </summary>
	internal class ErrorCodedException : Exception
	{
		private readonly string code;
		private readonly int kind;

		public ErrorCodedException(string code, string message, int kind, Exception inner) : base(message, inner)
		{
			this.code = code;
			this.kind = kind;
		}

		/// <summary>The kind (ExceptionKind).</summary>
		public int F()
		{
			return kind;
		}

		public string GetCode()
		{
			return code;
		}
	}

	/// <summary>An error raised by an operation or by the connector's own code.</summary>
	internal class ConnectorException : ErrorCodedException
	{
		public ConnectorException(string code, string message) : base(code, message, 0, null)
		{
		}

		public ConnectorException(string code, string message, Exception inner) : base(code, message, inner is ErrorCodedException ? ((ErrorCodedException)inner).F() : 0, inner)
		{
		}

		public ConnectorException(string message) : base("", message, 0, null)
		{
		}

		/// <summary>Wraps an error, keeping its message, code and kind.</summary>
		public ConnectorException(Exception inner) : base(inner is ErrorCodedException ? ((ErrorCodedException)inner).GetCode() : "", inner.Message, inner is ErrorCodedException ? ((ErrorCodedException)inner).F() : 0, inner)
		{
		}
	}

	/// <summary>Formats messages and makes the errors named by a code.</summary>
	internal static class MessageFormatter
	{
		public static string Format(string format, object[] args)
		{
			return args == null || args.Length == 0 ? format : string.Format(CultureInfo.InvariantCulture, format, args);
		}

		public static string H(string format, object[] args)
		{
			return Format(format, args);
		}

		/// <summary>An error of the given code with the formatted message.</summary>
		public static ConnectorException ti(string code, string format, params object[] args)
		{
			return new ConnectorException(code, Format(format, args));
		}

		/// <summary>An error of the given code with the formatted message and its cause.</summary>
		public static ConnectorException y(string code, string format, Exception inner, params object[] args)
		{
			return new ConnectorException(code, Format(format, args), inner);
		}
	}

	/// <summary>An error of a filter or request, with its code (u).</summary>
	internal class FilterException : ConnectorException
	{
		public FilterException(string code, string message) : base(code, message)
		{
		}

		public FilterException(string code, string message, Exception inner) : base(code, message, inner)
		{
		}

		/// <summary>The code.</summary>
		public string u()
		{
			return GetCode();
		}

		/// <summary>The message.</summary>
		public string W()
		{
			return Message;
		}
	}

	/// <summary>The text of an error for messages.</summary>
	internal static class ErrorTextHelper
	{
		public static string MessageOf(Exception e)
		{
			return e == null ? "" : e.Message;
		}
	}

	/// <summary>Formats messages (the transaction's errors).</summary>
	internal static class ErrorFactory
	{
		public static string Format(string format, object[] args)
		{
			return MessageFormatter.Format(format, args);
		}
	}

	/// <summary>The base of a message table: the language messages are given in.</summary>
	internal class BaseMessages
	{
	}

	/// <summary>The language of the provider's messages.</summary>
	internal static class Localization
	{
		/// <summary>The language the message tables translate into.</summary>
		internal static readonly string apu = "ja";

		/// <summary>The language of the messages (FacebookConnection sets it).</summary>
		private static string language = "en";

		public static void SetLanguage(string value)
		{
			language = value;
		}

		/// <summary>The language of the messages.</summary>
		public static string GetLanguage()
		{
			return language;
		}

		/// <summary>An error of the given code with the message translated by the table and formatted.</summary>
		public static FilterException U(MessageLocalizer messages, string code, string format, object[] args)
		{
			string text = messages == null ? format : messages.LocalizeMessage(language, format);
			return new FilterException(code, MessageFormatter.Format(text, args));
		}

		/// <summary>Formats a message after the table's translation into the current language.</summary>
		public static string x(ErrorMessages messages, string key, object[] args)
		{
			string text = messages == null ? key : messages.Localize(language, key);
			return MessageFormatter.Format(text, args);
		}
	}

	/// <summary>The custom SQL functions registered with FacebookConnection.RegisterFunction.</summary>
	internal static class FunctionRegistry
	{
		private static readonly Dictionary<string, IFunction> functions = new Dictionary<string, IFunction>(StringComparer.OrdinalIgnoreCase);
		public static readonly IFunctionResolver Resolver = new RegisteredFunctions();

		public static void Register(IFunction function)
		{
			lock (functions)
			{
				functions[function.GetName()] = function;
			}
		}

		private sealed class RegisteredFunctions : IFunctionResolver
		{
			public IFunction ResolveFunction(SqlFormulaColumn formula)
			{
				return GetRegisteredFunction(formula.GetColumnName(), 0);
			}

			public IFunction GetRegisteredFunction(string name, int searchOptions)
			{
				IFunction function;
				lock (functions)
				{
					return name != null && functions.TryGetValue(name, out function) ? function : null;
				}
			}

			public void Register(IFunction function)
			{
				FunctionRegistry.Register(function);
			}

			public bool IsServerSideFunction(string tableName, SqlFormulaColumn formula)
			{
				return false;
			}
		}
	}

	/// <summary>A stream value of a parameter or column (a binary value read as a stream).</summary>
	internal sealed class BinaryStreamWrapper
	{
		private readonly Stream stream;

		public BinaryStreamWrapper(Stream stream)
		{
			this.stream = stream;
		}

		public Stream GetStream()
		{
			return stream;
		}
	}
}

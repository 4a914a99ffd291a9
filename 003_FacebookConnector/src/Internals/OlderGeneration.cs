using System;
using System.Collections.Generic;

namespace FacebookConnector
{
	/// <summary>An error of the older operation classes, with its code and message.</summary>
	internal class DateException : ConnectorException
	{
		public DateException(string code, string message) : base(code, message)
		{
		}

		/// <summary>The message (k).</summary>
		public string k() { return Message; }
	}

	/// <summary>The list the older operation, cache and replication classes keep their rows, columns and names in.</summary>
	internal class ColumnList<T> : List<T>
	{
		public ColumnList()
		{
		}

		public ColumnList(int capacity) : base(capacity)
		{
		}

		/// <summary>The count (i), the item at an index (i(n)), a walk over the items (k).</summary>
		public int i()
		{
			return Count;
		}

		public T i(int index)
		{
			return this[index];
		}

		public Cursor<T> k()
		{
			return new Cursor<T>(this);
		}
	}
}

namespace FacebookConnector
{
	/// <summary>An error of a native engine: x gives its message, u its code.</summary>
	internal class EngineException : Exception
	{
		private readonly int code;

		public EngineException(int code, string message) : base(message)
		{
			this.code = code;
		}

		public string x() { return Message; }
		public int u() { return code; }
	}

	/// <summary>A map of the older classes: o puts, t gets (null for a missing key).</summary>
	internal class ConnectionDictionary<TKey, TValue> : Dictionary<TKey, TValue>
	{
		public void o(TKey key, TValue value)
		{
			this[key] = value;
		}

		public TValue t(TKey key)
		{
			TValue value;
			return key != null && TryGetValue(key, out value) ? value : default(TValue);
		}

		public bool Contains(TKey key)
		{
			return key != null && ContainsKey(key);
		}

		/// <summary>The number of entries (y) and a walk over the keys (i).</summary>
		public int y()
		{
			return Count;
		}

		public KeyEnumerator i()
		{
			List<string> keys = new List<string>();
			foreach (TKey key in Keys)
			{
				keys.Add(Convert.ToString(key));
			}
			return new KeyEnumerator(keys);
		}
	}

	/// <summary>The base of the older classes' message tables (BaseMessages under their name).</summary>
	internal class ErrorResources : BaseMessages
	{
	}

	/// <summary>
	/// The messages of the older classes in the current language: S is the language the tables
	/// translate into, X formats a message after its translation, s makes the error of a code.
	/// </summary>
	internal static class ResourceLocale
	{
		internal static readonly string S = Localization.apu;

		public static string X(OAuthMessages messages, string format, object[] args)
		{
			string text = messages == null ? format : messages.Localize(Localization.GetLanguage(), format);
			return MessageFormatter.Format(text, args);
		}

		public static DateException s(OAuthMessages messages, string code, string format, object[] args)
		{
			return new DateException(code, X(messages, format, args));
		}
	}

	/// <summary>The second half of StackTracker: the stack of pending steps and what happens when it is full.</summary>
	internal partial class StackTracker
	{
		/// <summary>A step to run later.</summary>
		internal delegate void Continuation();

		internal sealed class StackEntry
		{
			public int Token;
			public int Offset;
			public Continuation Continuation;
		}

		internal sealed class CallStack
		{
			public int Depth;
			public readonly StackEntry[] Entries = new StackEntry[100];
		}

		/// <summary>A full stack takes no more entries: the step is not kept but run now, and the depth goes back.</summary>
		private static void HandleOverflow(CallStack stack, Continuation continuation)
		{
			stack.Depth--;
			if (continuation != null)
			{
				continuation();
			}
		}
	}
}

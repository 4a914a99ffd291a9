using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

namespace GoogleSheets {
	/// <summary>Takes text in pieces (CsvParser, FixedWidthParser).</summary>
	internal interface CharSink {
		void Write(char[] chars);
		void WriteSpan(char[] chars, int offset, int count);
		void Reset();
		void Finish();
	}

	/// <summary>A parser of delimited text that takes whole strings and may have an escape character.</summary>
	internal interface IEncodingSink {
		bool HasTrimChar();
		void WriteText(string text);
	}

	/// <summary>Header lines, in order (HeaderParser): W adds one, u is the last, g counts them, d gives one by index.</summary>
	internal sealed class HeaderCollection : ArrayList {
		public void W(HeaderEntry entry) { Add(entry); }
		public object u() { return Count == 0 ? null : this[Count - 1]; }
		public int g() { return Count; }
		public object d(int index) { return this[index]; }
	}

	/// <summary>One header: its name and value (s sets the value, d matches the name without case).</summary>
	internal sealed class HeaderEntry {
		private readonly string name;
		private string value;
		public HeaderEntry(string name, string value) { this.name = name; this.value = value; }
		public void s(string value) { this.value = value; }
		public string GetValue() { return value; }
		public bool d(string name) { return string.Equals(this.name, name, StringComparison.OrdinalIgnoreCase); }
	}

	/// <summary>Name=value parameters (a digest challenge): h splits them at the separator outside quotes, p gives a value unquoted ("" when absent).</summary>
	internal static class ParamParser {
		public static HeaderCollection h(string text, char separator) {
			HeaderCollection parameters = new HeaderCollection();
			StringBuilder part = new StringBuilder();
			bool quoted = false;
			foreach (char c in (text ?? "") + separator) {
				if (c == '"') quoted = !quoted;
				if (c == separator && !quoted) {
					string item = part.ToString().Trim();
					part.Length = 0;
					int eq = item.IndexOf('=');
					if (eq > 0) parameters.W(new HeaderEntry(item.Substring(0, eq).Trim(), item.Substring(eq + 1).Trim().Trim('"')));
					continue;
				}
				part.Append(c);
			}
			return parameters;
		}
		public static string p(HeaderCollection parameters, string name) {
			HeaderEntry entry = HeaderParser.FindHeader(parameters, name);
			return entry == null ? "" : entry.GetValue();
		}
	}

	/// <summary>Changes a column name from a header row into a simple name (letters, digits and '_').</summary>
	internal sealed class NameNormalizer {
		public string Y(string name) { return ErrorContext.fH(name); }
	}

	/// <summary>The base of a set of mode constants that a subclass assigns (ModeConstants).</summary>
	internal abstract class ConstantBase {
		protected static int c;
		protected static int P;
		protected static int l;
	}

	/// <summary>Orders items and gives the key an item is grouped by (RowComparer).</summary>
	internal abstract class KeyedComparerBase<T> : IComparer<T> {
		public abstract int Compare(T left, T right);
		protected internal abstract string GetKey(T item);
	}

	internal static partial class ErrorContext {
		/// <summary>Values as one comma-separated list, each as a CSV field.</summary>
		public static string al(string[] values) {
			StringBuilder text = new StringBuilder();
			foreach (string value in values) {
				if (text.Length > 0) text.Append(',');
				text.Append(aZ(value));
			}
			return text.ToString();
		}
	}
}

namespace GoogleSheets {
	/// <summary>
	/// The base of the JSON component (StructuredWriter) and of the level constants a subclass
	/// assigns (LevelConstants): the component's options go to GetOptionValue, its messages to
	/// OnMessage.
	/// </summary>
	internal abstract class LevelConstantsBase : ApiClientBase {
		protected static int c;
		protected static int d;
		protected static int u;

		protected LevelConstantsBase() { }
		protected LevelConstantsBase(object context) : base(context) { }

		protected internal virtual string GetOptionValue(RequestArguments args) { return ApplySetting(args); }
		public virtual void Dispose(bool disposing) { }
		public virtual void OnMessage(int code, string message) { ReportMessage(code, message); }
	}
}

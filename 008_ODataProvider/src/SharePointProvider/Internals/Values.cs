// Lineage B's value helpers, written from their callers (ValueConverter, the SQL functions,
// DirectoryObjectData): the date value, the text-to-type formatter, the function base, the error
// factory and the text holders, with only the members those files use.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

namespace SharePointProvider
{
	/// <summary>A date value (lineage A's DateTimeParser holds it; a default one is now).</summary>
	internal sealed class DateTimeParser
	{
		private readonly ODataProvider.DateTimeParser value;

		public DateTimeParser() { value = new ODataProvider.DateTimeParser(); }

		public DateTimeParser(long ticks) { value = new ODataProvider.DateTimeParser(ticks); }

		public DateTimeParser(DateTime value) { this.value = new ODataProvider.DateTimeParser(value); }

		/// <summary>Reads a date from text (invariant culture).</summary>
		public static DateTimeParser n(string text)
		{
			return new DateTimeParser(DateTime.Parse(text, CultureInfo.InvariantCulture));
		}

		/// <summary>The ticks.</summary>
		public long R() { return value.GetValue().Ticks; }

		/// <summary>The year (as a long, the YEAR function's type 12).</summary>
		public object e() { return (long)value.GetValue().Year; }

		public override string ToString() { return value.Z("yyyy-MM-dd HH:mm:ss"); }
	}

	/// <summary>Converts text to a value of a type code and values back to text (invariant culture).</summary>
	internal sealed class ValueFormatter
	{
		/// <summary>The formatter the value converter uses.</summary>
		public static readonly ValueFormatter ValueConverter = new ValueFormatter();

		/// <summary>The text as a value of the type code: 3 bool, 8 double, 11 int, 12 long, 15 single; other codes keep the text.</summary>
		public object D(string text, int type, int scale)
		{
			switch (type)
			{
				case 3: return bool.Parse(text.Trim());
				case 8: return double.Parse(text, CultureInfo.InvariantCulture);
				case 11: return int.Parse(text, CultureInfo.InvariantCulture);
				case 12: return long.Parse(text, CultureInfo.InvariantCulture);
				case 15: return float.Parse(text, CultureInfo.InvariantCulture);
				default: return text;
			}
		}

		/// <summary>The value as text.</summary>
		public string s(object value)
		{
			return Convert.ToString(value, CultureInfo.InvariantCulture);
		}
	}

	/// <summary>
	/// A function with its name, result type and argument counts: lineage A's DynamicFunction, under
	/// the name lineage B's functions give it. X converts their argument values.
	/// </summary>
	internal abstract class FunctionBase : ODataProvider.DynamicFunction
	{
		public static readonly ValueConverter X = new ValueConverter();

		protected FunctionBase(string name, int returnType, int minArgs, int maxArgs) : base(name, returnType, minArgs, maxArgs) { }

		/// <summary>No result binding: the value's type is the function's return type.</summary>
		public override EvdeFen.Sql.IFunctionArg Prepare(EvdeFen.Sql.IFunctionArg[] args) { return null; }

		/// <summary>Refuses a call with fewer or more arguments than the function takes.</summary>
		protected void G(object[] args)
		{
			int count = args == null ? 0 : args.Length;
			if (count < GetMinArgs() || count > GetMaxArgs())
				throw FunctionErrors.b("Function", FunctionErrors.h("The function {0} takes {1} to {2} arguments; {3} given.", GetName(), GetMinArgs(), GetMaxArgs(), count));
		}
	}

	/// <summary>The errors the functions raise: a source and a formatted message.</summary>
	internal static class FunctionErrors
	{
		public static Exception b(string source, string message)
		{
			return new Exception(source + ": " + message);
		}

		public static string h(string format, params object[] args)
		{
			return string.Format(CultureInfo.InvariantCulture, format, args);
		}
	}

	/// <summary>A list of values (the untyped form of the engine's ValueList).</summary>
	internal class ValueList : ODataProvider.ValueList<object>
	{
	}

	/// <summary>Text helpers of lineage B.</summary>
	internal static partial class CamlHelpers
	{
		/// <summary>Whether the text is null or empty.</summary>
		public static bool kn(string text) { return string.IsNullOrEmpty(text); }

		/// <summary>The message of an error.</summary>
		public static string Yk(Exception ex) { return ex == null ? "" : ex.Message; }

		/// <summary>The values (a nested list counts with its own values) joined by the delimiter.</summary>
		public static string A(IList values, string delimiter, bool unused)
		{
			List<string> parts = new List<string>();
			foreach (object value in values)
			{
				if (value is IList)
				{
					foreach (object inner in (IList)value) parts.Add(Convert.ToString(inner, CultureInfo.InvariantCulture));
				}
				else parts.Add(Convert.ToString(value, CultureInfo.InvariantCulture));
			}
			return string.Join(delimiter, parts.ToArray());
		}
	}

	/// <summary>A text value (lineage A's ByteBuffer holds it): e() reads it, e(text) sets it.</summary>
	internal sealed class PathBuilder
	{
		private readonly ODataProvider.ByteBuffer buffer = new ODataProvider.ByteBuffer();

		public string e() { return buffer.l(); }

		public void e(string text) { buffer.O(text); }
	}

	/// <summary>A list of entries read by position (the clients' ListFieldCollection): D() counts, q(i) reads, u() empties.</summary>
	internal sealed class StringList : ListFieldCollection
	{
		public int D() { return GetCount(); }

		public object q(int index) { return GetItem(index); }

		public void u() { Clear(); }
	}
}

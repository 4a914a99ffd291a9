using System;
using System.Globalization;

namespace ODataProvider
{
	/// <summary>A date and time value the part reads from text and writes in a chosen format.</summary>
	internal sealed class DateTimeParser
	{
		private DateTime value;

		public DateTimeParser() { this.value = DateTime.Now; }

		public DateTimeParser(DateTime value) { this.value = value; }

		/// <summary>A value from ticks (a time span passed as a parameter).</summary>
		public DateTimeParser(long ticks) { this.value = new DateTime(ticks); }

		/// <summary>Reads a date and time; a value that carries no zone is taken as UTC when asked.</summary>
		public static DateTimeParser N(string text, bool local, bool assumeUtc)
		{
			DateTimeStyles styles = assumeUtc ? DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal : DateTimeStyles.AssumeLocal;
			DateTime parsed;
			if (!DateTime.TryParse(text, CultureInfo.InvariantCulture, styles, out parsed))
			{
				throw new FormatException("Cannot read the date and time: " + text);
			}
			return new DateTimeParser(parsed);
		}

		/// <summary>Reads a date and time given in UTC (the server's) as the time in the zone (a zone id; as read when empty).</summary>
		public static DateTimeParser xy(string text, string timeZone)
		{
			DateTimeParser parsed = N(text, false, true);
			if (string.IsNullOrEmpty(timeZone)) return parsed;
			return new DateTimeParser(TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(parsed.value, DateTimeKind.Utc), TimeZoneInfo.FindSystemTimeZoneById(timeZone)));
		}

		/// <summary>The value.</summary>
		public DateTime GetValue() { return this.value; }

		/// <summary>A date and time read from the text (a value with no zone taken as local).</summary>
		public DateTimeParser s(string text) { return N(text, true, false); }

		/// <summary>A date and time read from the text; a key value (a date only) is taken as UTC.</summary>
		public DateTimeParser xJ(string text, bool isKey) { return N(text, !isKey, isKey); }

		/// <summary>The value in the format (the custom format when one is given), in UTC when asked.</summary>
		public string k(string format, bool utc, CultureInfo culture, string customFormat)
		{
			DateTime written = utc ? this.value.ToUniversalTime() : this.value;
			return written.ToString(StringHelper.IsNullOrEmpty(customFormat) ? format : customFormat, culture);
		}

		/// <summary>The value in the format, in UTC when asked.</summary>
		public string xf(string format, bool utc) { return this.k(format, utc, CultureInfo.InvariantCulture, null); }

		// The names the online cookie operation (SharePointCookieActivity) calls: a UTC date and time read, and its milliseconds since 1970.
		public static DateTimeParser parse(string text) { return N(text, false, true); }
		public long getTime() { return (long)(this.value.ToUniversalTime() - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds; }

		/// <summary>Reads the text in the format given (Java-style quoted literals allowed).</summary>
		public static DateTimeParser xv(string text, string format)
		{
			return new DateTimeParser(DateTime.ParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces));
		}

		/// <summary>The value in universal time.</summary>
		public DateTimeParser F() { return new DateTimeParser(this.value.ToUniversalTime()); }

		/// <summary>The value in the format (custom .NET format).</summary>
		public string Z(string format) { return this.value.ToString(format, CultureInfo.InvariantCulture); }

		/// <summary>The value as the statement's date values are written (a parameter's value read as text).</summary>
		public override string ToString() { return new EvdeFen.Sql.SqlValue(EvdeFen.Sql.ColumnInfo.DATA_TYPE_TIMESTAMP, this.value).GetValueAsString(); }
	}

	/// <summary>Reads booleans from text.</summary>
	internal static class BooleanParser
	{
		/// <summary>The text as a whole number, 0 when it is empty or not a number.</summary>
		public static long ParseLong(string text)
		{
			double value;
			return double.TryParse((text ?? "").Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out value) ? (long)value : 0;
		}

		/// <summary>Whether the text means true ("true", "1", "yes", "on"; case ignored).</summary>
		public static bool IsTrue(string text) { return StringHelper.ToBool(text, false); }

		/// <summary>The text as a whole number (an error when it is none).</summary>
		public static int ParseInt(string text) { return int.Parse(text.Trim(), System.Globalization.CultureInfo.InvariantCulture); }
	}
}

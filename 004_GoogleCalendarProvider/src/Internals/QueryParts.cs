using System;
using System.Globalization;

namespace GoogleCalendarProvider {
	/// <summary>
	/// One request parameter: its name (w, also the placeholder it fills in a URL template; N is
	/// the same name) and its value (Y).
	/// </summary>
	internal class QueryParam {
		public string w;
		public string N;
		public string Y;

		public QueryParam(string name, string value) {
			w = name;
			N = name;
			Y = value;
		}
	}

	/// <summary>
	/// A point in time with its offset from UTC. v reads it from text (a value without an offset
	/// is taken as local time), ss moves it by seconds, sd writes it in a format, by default as
	/// RFC 3339 (2019-01-01T00:00:00+00:00).
	/// </summary>
	internal class TimeStamp {
		private const string DefaultFormat = "yyyy-MM-dd'T'HH:mm:sszzz";
		private DateTimeOffset value;

		public TimeStamp(DateTime dateTime) { value = new DateTimeOffset(dateTime); }
		public TimeStamp(long ticks) { value = new DateTimeOffset(new DateTime(ticks, DateTimeKind.Utc)); }
		private TimeStamp(DateTimeOffset value) { this.value = value; }

		/// <summary>Reads a date or date and time; the flags are kept for the callers' signature.</summary>
		public static TimeStamp v(string text, bool dateOnly, bool lenient) {
			DateTimeOffset parsed;
			if (!DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces | DateTimeStyles.AssumeLocal, out parsed))
				throw new KeywordException("mirorel:StrFormat", "Error parsing date value [" + text + "]");
			return new TimeStamp(parsed);
		}

		/// <summary>Moves the time by the given number of seconds.</summary>
		public void ss(int seconds) { value = value.AddSeconds(seconds); }

		public string sd(string format) {
			return value.ToString(string.IsNullOrEmpty(format) ? DefaultFormat : format, CultureInfo.InvariantCulture);
		}

		public DateTime ToDateTime() { return value.UtcDateTime; }

		/// <summary>Below zero when this time is earlier than the other, zero when equal, above when later.</summary>
		public int sA(TimeStamp other) { return value.CompareTo(other.value); }
		public override string ToString() { return sd(""); }
	}
}

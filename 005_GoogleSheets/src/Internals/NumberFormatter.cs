using System;
using System.Globalization;

namespace GoogleSheets {
	/// <summary>
	/// A date and time read from text with a format (q); fS, fX and fK give its hour, minute and
	/// second. The formatter library and the SQL date functions also read its other parts, add
	/// to them in place (Ms years ... p milliseconds) and compare two dates.
	/// </summary>
	internal sealed class NumberFormatter {
		private DateTime value;

		public NumberFormatter() : this(DateTime.MinValue) { }
		public NumberFormatter(DateTime value) { this.value = value; }
		public NumberFormatter(int year, int month, int day) : this(new DateTime(year, month, day)) { }
		public NumberFormatter(int year, int month, int day, int hour, int minute, int second) : this(new DateTime(year, month, day, hour, minute, second)) { }
		public NumberFormatter(int year, int month, int day, int hour, int minute, int second, int millisecond) : this(new DateTime(year, month, day, hour, minute, second, millisecond)) { }

		/// <summary>The current date and time.</summary>
		public static NumberFormatter R() { return new NumberFormatter(DateTime.Now); }
		/// <summary>Reads a date in any form (m, as local time); it throws when the text does not read.</summary>
		public static NumberFormatter d(string text) { return m(text, true, false); }
		public static NumberFormatter ParseDate(string text) { return d(text); }
		public string Format(string format) { return Mv(format); }
		/// <summary>Reads a date in the format, or in any form when no format is given.</summary>
		public static NumberFormatter K(string text, string format) {
			return string.IsNullOrEmpty(format) ? d(text) : new NumberFormatter().q(text, format, true, true, true, CultureInfo.InvariantCulture, true);
		}

		/// <summary>
		/// Reads a date in the format (a .NET date format such as yyyy-MM-dd HH:mm); white space
		/// around the parts is allowed when trim is set, and the text must match the format
		/// otherwise. It throws when the text does not read.
		/// </summary>
		public NumberFormatter q(string text, string format, bool exact, bool trim, bool assumeLocal, CultureInfo culture, bool strict) {
			DateTimeStyles styles = (trim ? DateTimeStyles.AllowWhiteSpaces : DateTimeStyles.None) | (assumeLocal ? DateTimeStyles.AssumeLocal : DateTimeStyles.None);
			return new NumberFormatter(DateTime.ParseExact(text, format, culture ?? CultureInfo.InvariantCulture, styles));
		}

		/// <summary>
		/// Reads a date in any form the invariant culture reads (ISO 8601 among them); a date
		/// without a zone is taken as local time when assumeLocal is set, and the date is turned
		/// into UTC when toUniversal is set. It throws when the text does not read.
		/// </summary>
		public static NumberFormatter m(string text, bool assumeLocal, bool toUniversal) {
			DateTimeStyles styles = (assumeLocal ? DateTimeStyles.AssumeLocal : DateTimeStyles.AssumeUniversal) | (toUniversal ? DateTimeStyles.AdjustToUniversal : DateTimeStyles.None);
			return new NumberFormatter(DateTime.Parse(text, CultureInfo.InvariantCulture, styles));
		}

		/// <summary>The date of a Unix time (milliseconds when inMilliseconds is set, else seconds), in UTC.</summary>
		public static NumberFormatter m(long time, bool inMilliseconds) {
			DateTime epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
			return new NumberFormatter(inMilliseconds ? epoch.AddMilliseconds(time) : epoch.AddSeconds(time));
		}

		/// <summary>The date in a format whose quoted parts are literal ('T'); a trailing Z stands for UTC; "file" gives the Windows file time.</summary>
		public string Mv(string format) {
			if (format == "file") return value.ToFileTime().ToString(CultureInfo.InvariantCulture);
			return value.ToString(format, CultureInfo.InvariantCulture);
		}
		public override string ToString() { return Mv(null); }
		/// <summary>The date alone (DATEFROMPARTS).</summary>
		public string g() { return Mv("yyyy-MM-dd"); }

		public void Ms(int years) { value = value.AddYears(years); }
		public void B(int months) { value = value.AddMonths(months); }
		public void u(int days) { value = value.AddDays(days); }
		public void n(int hours) { value = value.AddHours(hours); }
		public void E(int minutes) { value = value.AddMinutes(minutes); }
		public void Md(int seconds) { value = value.AddSeconds(seconds); }
		public void p(int milliseconds) { value = value.AddMilliseconds(milliseconds); }

		public int j() { return value.Year; }
		public int O() { return value.Month; }
		public int p() { return value.Day; }
		public int fY() { return value.DayOfYear; }
		/// <summary>The day of the week, 0 for Sunday.</summary>
		public int W() { return (int)value.DayOfWeek; }
		public int fE() { return value.Millisecond; }
		public DateTime fi() { return value; }

		/// <summary>-1, 0 or 1 as this date is before, at or after the other.</summary>
		public int Mf(NumberFormatter other) { return Math.Sign(value.CompareTo(other.value)); }
		/// <summary>This date less the other, in whole days (0), hours (1), minutes (2), seconds (3) or milliseconds (4).</summary>
		public long p(NumberFormatter other, int unit) {
			TimeSpan span = value - other.value;
			switch (unit) {
				case 0: return (long)span.TotalDays;
				case 1: return (long)span.TotalHours;
				case 2: return (long)span.TotalMinutes;
				case 3: return (long)span.TotalSeconds;
				case 4: return (long)span.TotalMilliseconds;
				default: throw new ArgumentException("Wrong interval specified.");
			}
		}

		public int fS() { return value.Hour; }
		public int fX() { return value.Minute; }
		public int fK() { return value.Second; }
		public DateTime GetValue() { return value; }
	}
}

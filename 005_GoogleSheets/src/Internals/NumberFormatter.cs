using System;
using System.Globalization;

namespace GoogleSheets {
	/// <summary>
	/// A date and time read from text with a format (q); fS, fX and fK give its hour, minute and
	/// second.
	/// </summary>
	internal sealed class NumberFormatter {
		private readonly DateTime value;

		public NumberFormatter() : this(DateTime.MinValue) { }
		private NumberFormatter(DateTime value) { this.value = value; }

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

		/// <summary>The date in a format whose quoted parts are literal ('T'); a trailing Z stands for UTC.</summary>
		public string Mv(string format) { return value.ToString(format, CultureInfo.InvariantCulture); }

		public int fS() { return value.Hour; }
		public int fX() { return value.Minute; }
		public int fK() { return value.Second; }
		public DateTime GetValue() { return value; }
	}
}

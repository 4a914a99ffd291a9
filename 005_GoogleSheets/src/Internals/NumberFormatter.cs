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

		public int fS() { return value.Hour; }
		public int fX() { return value.Minute; }
		public int fK() { return value.Second; }
		public DateTime GetValue() { return value; }
	}
}

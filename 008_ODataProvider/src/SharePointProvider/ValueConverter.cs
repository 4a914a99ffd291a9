/*
 * Converts loosely typed values into double, float, int, long, bool, DateTimeParser and text. The
 * numeric and boolean methods return the default for null, parse strings through one shared
 * ValueFormatter with a fixed type code, turn DateTimeParser, DateTime and TimeSpan values into
 * tick counts, and hand anything else to System.Convert. ToNumber goes the other way, building a
 * DateTimeParser from strings, numbers, ticks or dates and raising a function error for other
 * types.
 */
using System;

namespace SharePointProvider {
	internal class ValueConverter {
		/// <summary>
		/// Fills the static field on first use and returns the same formatter afterwards.
		/// </summary>
		private static ValueFormatter GetFormatter() {
			if (formatter == null) {
				formatter = ValueFormatter.ValueConverter;
			}
			return formatter;
		}
		public double ToDouble(Object value, double defaultValue) {
			if (value == null) {
				return defaultValue;
			}
			if (value is string) {
				string text = value.ToString();
				return(double) GetFormatter().D(text, 8, 0);
			}
			if (value is DateTimeParser) {
				long ticks = ((DateTimeParser) value).R();
				return(double) ticks;
			}
			// Dates and time spans are converted by tick count, so one second gives 10,000,000.
			if (value is System.DateTime) {
				return Convert.ToDouble(((System.DateTime) value).Ticks);
			}
			if (value is System.TimeSpan) {
				return Convert.ToDouble(((System.TimeSpan) value).Ticks);
			}
			return Convert.ToDouble(value);
		}

		public System.Single ToSingle(Object value, System.Single defaultValue) {
			if (value == null) {
				return defaultValue;
			}
			if (value is string) {
				string text = value.ToString();
				return (System.Single)GetFormatter().D(text, 15, 0);
			}
			if (value is DateTimeParser) {
				long ticks = ((DateTimeParser)value).R();
				return (System.Single)ticks;
			}
			if (value is System.DateTime) {
				return Convert.ToSingle(((System.DateTime)value).Ticks);
			}
			if (value is System.TimeSpan) {
				return Convert.ToSingle(((System.TimeSpan)value).Ticks);
			}
			return Convert.ToSingle(value);
		}

		public int ToInt32(Object value, int defaultValue) {
			if (value == null) {
				return defaultValue;
			}
			if (value is string) {
				string text = value.ToString();
				return (System.Int32)GetFormatter().D(text, 11, 0);
			}
			if (value is DateTimeParser) {
				long ticks = ((DateTimeParser)value).R();
				return (System.Int32)ticks;
			}
			// Convert.ToInt32 throws OverflowException past Int32 range, which covers any tick
			// count above about 214.7 seconds.
			if (value is System.DateTime) {
				return Convert.ToInt32(((System.DateTime)value).Ticks);
			}
			if (value is System.TimeSpan) {
				return Convert.ToInt32(((System.TimeSpan)value).Ticks);
			}
			return Convert.ToInt32(value);
		}
		public long ToInt64(Object value, long defaultValue) {
			if (value == null) {
				return defaultValue;
			}
			if (value is string) {
				string text = value.ToString();
				return (long) GetFormatter().D(text, 12, 0);
			}
			if (value is DateTimeParser) {
				long ticks = ((DateTimeParser) value).R();
				return (long) ticks;
			}
			if (value is System.DateTime) {
				return Convert.ToInt64(((System.DateTime) value).Ticks);
			}
			if (value is System.TimeSpan) {
				return Convert.ToInt64(((System.TimeSpan) value).Ticks);
			}
			return Convert.ToInt64(value);
		}
		public bool ToBoolean(Object value, bool defaultValue) {
			if (value == null) {
				return defaultValue;
			}
			if (value is string) {
				string text = value.ToString();
				return (bool) GetFormatter().D(text, 3, 0);
			}
			if (value is DateTimeParser) {
				// Any nonzero tick count is true.
				long ticks = ((DateTimeParser) value).R();
				return ticks != 0;
			}
			if (value is System.DateTime) {
				// Convert.ToBoolean on ticks is true for any nonzero count.
				return Convert.ToBoolean(((System.DateTime) value).Ticks);
			}
			if (value is System.TimeSpan) {
				return Convert.ToBoolean(((System.TimeSpan) value).Ticks);
			}
			return Convert.ToBoolean(value);
		}
		public DateTimeParser ToNumber(Object value, DateTimeParser defaultValue) {
			if (value == null) {
				return defaultValue;
			}
			if (value is string) {
				return DateTimeParser.n(this.ToText(value, ""));
			}
			if (value is DateTimeParser) {
				return (DateTimeParser) value;
			}
			// Numbers become tick counts through ToInt64, so 1.7 gives 2 ticks by Convert's
			// rounding; decimal and other unlisted types reach the error below.
			if (value is float || (value is double) || (value is int) || (value is short) || (value is byte) || (value is
				long)) {
				long ticks = this.ToInt64(value, 0L);
				return new DateTimeParser(ticks);
			}
			if (value is System.TimeSpan) {
				return new DateTimeParser(((System.TimeSpan) value).Ticks);
			}
			if (value is System.DateTime) {
				return new DateTimeParser((System.DateTime) value);
			}
			throw FunctionErrors.b("Function", FunctionErrors.h("It doesn't support to convert the '{0}' to '{1}'.", value.GetType
				().ToString(), "Date"));
		}
		public string ToText(Object value, string defaultValue) {
			// Returns an empty string for null whatever defaultValue is.
			if (value == null) {
				return "";
			}
			return GetFormatter().s(value);
		}

		public ValueConverter() {
		}

		static ValueFormatter formatter = null;
	}
}

using System;
using System.Globalization;

namespace ceo190K {
	/// <summary>
	/// A date and time read from text (Parse), moved by whole days (AddDays), written in the ISO form the
	/// services take (ToString) or in a given format (Format).
	/// </summary>
	internal class ServiceDateTime {
		private DateTimeOffset value;

		public ServiceDateTime() : this(DateTimeOffset.Now) { }
		private ServiceDateTime(DateTimeOffset value) { this.value = value; }

		public static ServiceDateTime Parse(string text) {
			return new ServiceDateTime(DateTimeOffset.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal));
		}
		/// <summary>Reads a date; with local set a value without offset is taken as local time, else as UTC.</summary>
		public static ServiceDateTime Parse(string text, bool local, bool lenient) {
			DateTimeStyles styles = local ? DateTimeStyles.AssumeLocal : DateTimeStyles.AssumeUniversal;
			DateTimeOffset parsed;
			if (DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture, styles, out parsed)) {
				return new ServiceDateTime(parsed);
			}
			if (lenient && DateTimeOffset.TryParse(text, CultureInfo.CurrentCulture, styles, out parsed)) {
				return new ServiceDateTime(parsed);
			}
			throw new FormatException("Invalid date value [" + text + "].");
		}
		public void AddDays(int days) {
			value = value.AddDays(days);
		}
		/// <summary>Writes the value in a format; an empty format gives the ISO form.</summary>
		public string Format(string format) {
			if (AL.IsNullOrEmpty(format)) {
				return ToString();
			}
			return value.UtcDateTime.ToString(format.Replace("'T'", "\\T").Replace("Z", "\\Z"), CultureInfo.InvariantCulture);
		}
		public override string ToString() {
			return value.UtcDateTime.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture);
		}
	}

	/// <summary>
	/// The input descriptions shared by the operations of one kind of connection, put into their
	/// info text.
	/// </summary>
	internal static class OperationInputInfo {
		public static string SettingsInput(string kind) {
			return "<input name='" + kind + ":*' desc='The connection settings of the " + kind + " operations.' />";
		}
		public static string GroupSettingsInput(string kind, string group) {
			return "<input name='" + kind + ":" + group + "*' desc='The " + group + " settings of the " + kind + " operations.' />";
		}
	}
}

using System;
using System.Globalization;

namespace SshTransport
{
	/// <summary>
	/// Turns the text of a column value into the .NET value of a ColumnInfo data type; b takes the
	/// text, the type and the column's decimals.
	/// </summary>
	internal interface IValueConverter
	{
		void SetCulture(string name);
		object Convert(string value, int type, int scale);

		class Factory
		{
			public static IValueConverter Create() { return new TextValueConverter(); }
		}
	}

	/// <summary>
	/// The converter of the MySQL text protocol: numbers and dates are read in the invariant
	/// format the server sends.
	/// </summary>
	internal sealed class TextValueConverter : IValueConverter
	{
		private CultureInfo culture = CultureInfo.InvariantCulture;

		public void SetCulture(string name)
		{
			try { culture = string.IsNullOrEmpty(name) ? CultureInfo.InvariantCulture : new CultureInfo(name); }
			catch (Exception) { culture = CultureInfo.InvariantCulture; }
		}

		public object Convert(string value, int type, int scale)
		{
			if (value == null) return null;
			CultureInfo inv = CultureInfo.InvariantCulture;
			switch (type)
			{
				case 2: return sbyte.Parse(value, inv);
				case 3: return value == "1" || value.Equals("true", StringComparison.OrdinalIgnoreCase) || (value != "0" && value.Length > 0 && !value.Equals("false", StringComparison.OrdinalIgnoreCase));
				case 5:
				case 6:
					return DateTime.Parse(value, inv, DateTimeStyles.None);
				case 7: return decimal.Parse(value, NumberStyles.Float, inv);
				case 8: return double.Parse(value, NumberStyles.Float, inv);
				case 10: return short.Parse(value, inv);
				case 11: return int.Parse(value, inv);
				case 12: return long.Parse(value, inv);
				case 15: return float.Parse(value, NumberStyles.Float, inv);
				default: return value;
			}
		}
	}

	/// <summary>
	/// A calendar date read from a DATE or YEAR column; ToDateTime gives it as a DateTime.
	/// </summary>
	internal sealed class DateTimeHelper
	{
		private readonly DateTime value;

		public DateTimeHelper(int year, int month, int day)
		{
			value = new DateTime(year, month, day);
		}

		/// <summary>Reads a date in the given format ("yyyy" for a YEAR column).</summary>
		public static DateTimeHelper ParseExact(string text, string format)
		{
			DateTime parsed = DateTime.ParseExact(text, format, CultureInfo.InvariantCulture);
			return new DateTimeHelper(parsed.Year, parsed.Month, parsed.Day);
		}

		private DateTimeHelper(DateTime value)
		{
			this.value = value;
		}

		/// <summary>Reads a date and time in any of the invariant forms (ISO "2020-01-02 03:04:05" among them).</summary>
		public static DateTimeHelper Parse(string text)
		{
			return new DateTimeHelper(DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.None));
		}

		/// <summary>The value written in the given format.</summary>
		public string Format(string format)
		{
			return value.ToString(format, CultureInfo.InvariantCulture);
		}

		public DateTime ToDateTime() { return value; }

		public override string ToString() { return value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture); }
	}
}

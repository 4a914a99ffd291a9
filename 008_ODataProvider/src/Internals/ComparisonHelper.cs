using System;
using System.Collections;
using System.Globalization;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// Compares two values of a row as a comparison of the query asks: numbers as numbers, dates as
	/// dates, booleans as booleans, text without regard to letter case; LIKE with % and _, IN and NOT
	/// IN against a list, CONTAINS as a part of the text, IS and IS NOT against null.
	/// </summary>
	internal sealed class ComparisonHelper
	{
		public object Compare(object left, object right, ComparisonType op)
		{
			switch (op)
			{
				case ComparisonType.IS: return left == null;
				case ComparisonType.IS_NOT: return left != null;
				case ComparisonType.IN: return Contains(right, left);
				case ComparisonType.NOT_IN: return !Contains(right, left);
			}
			if (left == null || right == null) return false;
			switch (op)
			{
				case ComparisonType.EQUAL: return Order(left, right) == 0;
				case ComparisonType.NOT_EQUAL: return Order(left, right) != 0;
				case ComparisonType.BIGGER: return Order(left, right) > 0;
				case ComparisonType.BIGGER_EQUAL: return Order(left, right) >= 0;
				case ComparisonType.SMALLER: return Order(left, right) < 0;
				case ComparisonType.SMALLER_EQUAL: return Order(left, right) <= 0;
				case ComparisonType.LIKE: return PatternMatcher.G(Text(left), StringHelper.GA(Text(right)));
				case ComparisonType.CONTAINS: return Text(left).IndexOf(Text(right), StringComparison.OrdinalIgnoreCase) >= 0;
			}
			throw ErrorFactory2.Create("ComparisonException", "The comparison {0} is not supported.", op);
		}

		private bool Contains(object list, object value)
		{
			if (value == null) return false;
			IEnumerable items = list as IEnumerable;
			if (items == null || list is string) return list != null && Order(value, list) == 0;
			foreach (object item in items) if (item != null && Order(value, item) == 0) return true;
			return false;
		}

		private static string Text(object value)
		{
			return Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		/// <summary>The order of two values: as numbers, dates or booleans when both read as such, else as text (case ignored).</summary>
		public static int Order(object left, object right)
		{
			decimal a, b;
			if (TryNumber(left, out a) && TryNumber(right, out b)) return a.CompareTo(b);
			DateTime x, y;
			if (TryDate(left, out x) && TryDate(right, out y)) return x.CompareTo(y);
			if (left is bool || right is bool)
			{
				bool p = StringHelper.ToBool(Text(left), false), q = StringHelper.ToBool(Text(right), false);
				return p.CompareTo(q);
			}
			return string.Compare(Text(left), Text(right), StringComparison.OrdinalIgnoreCase);
		}

		internal static bool TryNumber(object value, out decimal number)
		{
			if (value is IConvertible && !(value is string) && !(value is bool) && !(value is DateTime))
			{
				number = Convert.ToDecimal(value, CultureInfo.InvariantCulture);
				return true;
			}
			return decimal.TryParse(value as string, NumberStyles.Float, CultureInfo.InvariantCulture, out number);
		}

		private static bool TryDate(object value, out DateTime date)
		{
			if (value is DateTime) { date = (DateTime)value; return true; }
			return DateTime.TryParse(value as string, CultureInfo.InvariantCulture, DateTimeStyles.None, out date) && ((string)value).IndexOfAny(new[] { '-', '/', ':' }) > 0;
		}
	}
}

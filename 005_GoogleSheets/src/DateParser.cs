/*
 * Converts date strings to DateTime through a chain of fallbacks. ParseDate first tries
 * DateTime.Parse with the given provider, then the same parse with a parenthesised comment
 * removed, then rewrites UTC and UT to GMT and calls TryParseKnownFormats. That method swaps a
 * trailing zone abbreviation for a numeric offset and tries an exact match against the cached
 * pattern list, then a current-culture parse; its results are converted to UTC. If every stage
 * fails, the first exception is rethrown.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.CompilerServices;

namespace GoogleSheets
{
	internal class DateParser
	{
		/// <summary>
		/// Builds the pattern array on first use and caches it in formats; later calls return the
		/// cached array while its length is above zero.
		/// </summary>
		[SpecialName]
		private static string[] GetFormats()
		{
			string[] result;
			if (DateParser.formats.Length <= 0)
			{
				List<string> list = new List<string>();
				// The day-name patterns vary year width, day width, fraction digits up to seven
				// and offset width, followed by ISO round-trip forms and the invariant
				// universal-sortable and sortable patterns; TryParseExact succeeds if any one of
				// them matches.
				list.AddRange(new string[]
				{
					"ddd',' dd MMM yyyy HH':'mm':'ss'.'fffffff zzzz",
					"ddd',' dd MMM yyyy HH':'mm':'ss'.'ffffff zzzz",
					"ddd',' dd MMM yyyy HH':'mm':'ss'.'fffff zzzz",
					"ddd',' dd MMM yyyy HH':'mm':'ss'.'ffff zzzz",
					"ddd',' dd MMM yyyy HH':'mm':'ss'.'fff zzzz",
					"ddd',' dd MMM yyyy HH':'mm':'ss'.'ff zzzz",
					"ddd',' dd MMM yyyy HH':'mm':'ss'.'f zzzz",
					"ddd',' dd MMM yyyy HH':'mm':'ss zzzz",
					"ddd',' dd MMM yyyy HH':'mm':'ss zzz",
					"ddd',' dd MMM yyyy HH':'mm':'ss zz",
					"ddd',' dd MMM yy HH':'mm':'ss'.'fffffff zzzz",
					"ddd',' dd MMM yy HH':'mm':'ss'.'ffffff zzzz",
					"ddd',' dd MMM yy HH':'mm':'ss'.'fffff zzzz",
					"ddd',' dd MMM yy HH':'mm':'ss'.'fff zzzz",
					"ddd',' dd MMM yy HH':'mm':'ss'.'ff zzzz",
					"ddd',' dd MMM yy HH':'mm':'ss'.'f zzzz",
					"ddd',' dd MMM yy HH':'mm':'ss zzzz",
					"ddd',' dd MMM yy HH':'mm':'ss zzz",
					"ddd',' dd MMM yy HH':'mm':'ss zz",
					"ddd',' d MMM yyyy HH':'mm':'ss'.'fffffff zzzz",
					"ddd',' d MMM yyyy HH':'mm':'ss'.'ffffff zzzz",
					"ddd',' d MMM yyyy HH':'mm':'ss'.'fffff zzzz",
					"ddd',' d MMM yyyy HH':'mm':'ss'.'ffff zzzz",
					"ddd',' d MMM yyyy HH':'mm':'ss'.'fff zzzz",
					"ddd',' d MMM yyyy HH':'mm':'ss'.'ff zzzz",
					"ddd',' d MMM yyyy HH':'mm':'ss'.'f zzzz",
					"ddd',' d MMM yyyy HH':'mm':'ss zzzz",
					"ddd',' d MMM yyyy HH':'mm':'ss zzz",
					"ddd',' d MMM yyyy HH':'mm':'ss zz",
					"ddd',' d MMM yy HH':'mm':'ss'.'fffffff zzzz",
					"ddd',' d MMM yy HH':'mm':'ss'.'ffffff zzzz",
					"ddd',' d MMM yy HH':'mm':'ss'.'fffff zzzz",
					"ddd',' d MMM yy HH':'mm':'ss'.'ffff zzzz",
					"ddd',' d MMM yy HH':'mm':'ss'.'fff zzzz",
					"ddd',' d MMM yy HH':'mm':'ss'.'ff zzzz",
					"ddd',' d MMM yy HH':'mm':'ss'.'f zzzz",
					"ddd',' d MMM yy HH':'mm':'ss zzzz",
					"ddd',' d MMM yy HH':'mm':'ss zzz",
					"ddd',' d MMM yy HH':'mm':'ss zz",
					"yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffK",
					"yyyy'-'MM'-'dd'T'HH':'mm':'ss",
					DateTimeFormatInfo.InvariantInfo.UniversalSortableDateTimePattern,
					DateTimeFormatInfo.InvariantInfo.SortableDateTimePattern
				});
				DateParser.formats = list.ToArray();
				result = DateParser.formats;
			}
			else
			{
				result = DateParser.formats;
			}
			return result;
		}

		public static DateTime ParseDate(string value, IFormatProvider provider)
		{
			DateTime result;
			try
			{
				result = DateTime.Parse(value, provider);
			}
			catch (Exception)
			{
				bool flag;
				DateTime dateTime = DateParser.TryParseWithoutComment(value, provider, out flag);
				if (flag)
				{
					result = dateTime;
				}
				else
				{
					// UTC is rewritten before UT so that UTC becomes GMT rather than GMTC. Both
					// replacements are case-sensitive and apply anywhere in the string.
					value = value.Replace("UTC", "GMT").Replace("UT", "GMT");
					DateTime dateTime2;
					if (DateParser.TryParseKnownFormats(value, out dateTime2))
					{
						result = dateTime2;
					}
					else
					{
						// throw; rethrows the exception from the first DateTime.Parse, since the
						// later stages only report failure through their results.
						throw;
					}
				}
			}
			return result;
		}

		private static DateTime TryParseWithoutComment(string value, IFormatProvider provider, out bool success)
		{
			success = false;
			DateTime result = default(DateTime);
			string stripped = DateParser.StripComment(value);
			try
			{
				result = DateTime.Parse(stripped, provider);
				success = true;
			}
			catch (Exception)
			{
				success = false;
			}
			return result;
		}

		private static string StripComment(string value)
		{
			string text = value;
			checked
			{
				// Everything from the first '(' is removed, plus at most one space before it:
				// 10:00:00 +0000 (UTC) becomes 10:00:00 +0000.
				if (value.IndexOf('(') > -1)
				{
					text = value.Remove(value.IndexOf('('));
					if (text.EndsWith(" "))
					{
						text = text.Substring(0, text.Length - 1);
					}
				}
				return text;
			}
		}

		private static string ApplyZoneOffset(string value)
		{
			string text = string.Empty;
			checked
			{
				string result;
				// The first matching suffix, compared case-insensitively, is cut after its leading
				// space and replaced by a fixed offset: 10:00:00 EST becomes 10:00:00 -05:00.
				// Single-letter suffixes Z, A, M, N and Y take the offsets in their branches; text
				// with none of these suffixes is returned unchanged.
				if (value.EndsWith(" UT", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" UT") + 1) + "+00:00";
					result = text;
				}
				else if (value.EndsWith(" GMT", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" GMT") + 1) + "+00:00";
					result = text;
				}
				else if (value.EndsWith(" EST", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" EST") + 1) + "-05:00";
					result = text;
				}
				else if (value.EndsWith(" EDT", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" EDT") + 1) + "-04:00";
					result = text;
				}
				else if (value.EndsWith(" CST", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" CST") + 1) + "-06:00";
					result = text;
				}
				else if (value.EndsWith(" CDT", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" CDT") + 1) + "-05:00";
					result = text;
				}
				else if (value.EndsWith(" MST", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" MST") + 1) + "-07:00";
					result = text;
				}
				else if (value.EndsWith(" MDT", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" MDT") + 1) + "-06:00";
					result = text;
				}
				else if (value.EndsWith(" PST", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" PST") + 1) + "-08:00";
					result = text;
				}
				else if (value.EndsWith(" PDT", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" PDT") + 1) + "-07:00";
					result = text;
				}
				else if (value.EndsWith(" Z", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" Z") + 1) + "+00:00";
					result = text;
				}
				else if (value.EndsWith(" A", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" A") + 1) + "-01:00";
					result = text;
				}
				else if (value.EndsWith(" M", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" M") + 1) + "-12:00";
					result = text;
				}
				else if (value.EndsWith(" N", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" N") + 1) + "+01:00";
					result = text;
				}
				else if (value.EndsWith(" Y", StringComparison.OrdinalIgnoreCase))
				{
					text = value.Substring(0, value.LastIndexOf(" Y") + 1) + "+12:00";
					result = text;
				}
				else
				{
					text = value;
					result = text;
				}
				return result;
			}
		}

		private static bool TryParseKnownFormats(string value, out DateTime parsed)
		{
			bool result = false;
			parsed = DateTime.MinValue;
			// Null or empty input returns false with parsed left at DateTime.MinValue.
			if (!string.IsNullOrEmpty(value))
			{
				string adjusted = DateParser.ApplyZoneOffset(value);
				DateTime t;
				// AdjustToUniversal converts a parsed offset to UTC and SpecifyKind then marks the
				// result Utc; the fallback parses the same adjusted text with the current culture.
				if (DateTime.TryParseExact(DateParser.ApplyZoneOffset(value), DateParser.GetFormats(), DateTimeFormatInfo.InvariantInfo, DateTimeStyles.AdjustToUniversal, out t))
				{
					parsed = DateTime.SpecifyKind(t, DateTimeKind.Utc);
					result = true;
				}
				else if (!result && DateTime.TryParse(adjusted, DateTimeFormatInfo.CurrentInfo, DateTimeStyles.AdjustToUniversal, out t))
				{
					parsed = DateTime.SpecifyKind(t, DateTimeKind.Utc);
					result = true;
				}
			}
			return result;
		}

		public DateParser()
		{
		}

		/// <summary>
		/// Starts empty so that GetFormats knows to build the list.
		/// </summary>
		private static string[] formats = new string[0];
	}
}

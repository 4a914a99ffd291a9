/*
 * Turns trimmed text into int, long or bool values. Null yields 0 or false, and unreadable text
 * raises a KeywordException quoting the input.
 */
using System;

namespace GoogleCalendarProvider {
	internal class ValueParser {

		public static int ParseInt(string a)  {
			if (a==null) return 0;
			try {
				return int.Parse(a.Trim());
			} catch (System.Exception) {
				// Overflow lands here too; for example, "3000000000" is too large for an int.
				throw new KeywordException("mirorel:StrFormat", "Error parsing integer value [" + a + "]");
			}
			
		}
		
		public static long ParseLong(string a)  {
			if (a==null) return 0;
			try {
				return long.Parse(a.Trim());
			} catch (System.Exception) {
				throw new KeywordException("mirorel:StrFormat", "Error parsing long value [" + a + "]");
			}
			
		}
		
		
		/// <summary>
		/// The words are matched case-insensitively, so " Yes " gives true, while "2" throws.
		/// </summary>
		public static bool ParseBool(string a) {
			if (a==null) return false;
			a = a.Trim();
			if (a.Equals("1") || a.ToLower().Equals("yes") || a.ToLower().Equals("true")) return true;
			if (a.Equals("0") || a.ToLower().Equals("no") || a.ToLower().Equals("false")) return false;
			
			throw new KeywordException("mirorel:StrFormat", "Error parsing boolean value [" + a + "]");
		}
		
		
	}
}

/*
 * Gives the ordering and pattern tests that condition evaluation applies to SqlValue pairs.
 * Compare tries numeric, then date, then boolean comparison, each only when one side has that kind
 * and both texts parse, and ends with a case-insensitive text comparison. Like turns a LIKE
 * pattern into an anchored regular expression.
 */
using System;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace EvdeFen.Sql
{
    /// <summary>Compares two values by their kind: numbers as numbers, dates as dates, text without case.</summary>
    internal static class SqlValueComparer
    {
        public static int Compare(SqlValue a, SqlValue b)
        {
            // NULL sorts before every non-null value, and two NULLs compare equal.
            if (a.IsNull() || b.IsNull())
                return a.IsNull() == b.IsNull() ? 0 : (a.IsNull() ? -1 : 1);
            decimal x, y;
            // Numeric comparison needs only one side to be NUMBER, but both texts must parse: "10"
            // versus "9" gives 1, where the text comparison would say "10" comes first.
            if ((a.GetValueType() == SqlValueType.NUMBER || b.GetValueType() == SqlValueType.NUMBER)
                && decimal.TryParse(a.GetValueAsString(), NumberStyles.Float, CultureInfo.InvariantCulture, out x)
                && decimal.TryParse(b.GetValueAsString(), NumberStyles.Float, CultureInfo.InvariantCulture, out y))
                return x.CompareTo(y);
            DateTime d1, d2;
            if ((a.GetValueType() == SqlValueType.DATETIME || b.GetValueType() == SqlValueType.DATETIME)
                && DateTime.TryParse(a.GetValueAsString(), CultureInfo.InvariantCulture, DateTimeStyles.None, out d1)
                && DateTime.TryParse(b.GetValueAsString(), CultureInfo.InvariantCulture, DateTimeStyles.None, out d2))
                return d1.CompareTo(d2);
            // Reached only when the number and date tests fail; the texts are compared as
            // booleans, so "yes" sorts after "0".
            if (a.GetValueType() == SqlValueType.BOOLEAN || b.GetValueType() == SqlValueType.BOOLEAN)
                return a.GetValueAsBool().CompareTo(b.GetValueAsBool());
            return string.Compare(a.GetValueAsString(), b.GetValueAsString(), StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>LIKE with % and _ wildcards, without regard to case.</summary>
        public static bool Like(string value, string pattern, string escape)
        {
            StringBuilder regex = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                // The escape character makes the next character literal. An escape character at
                // the end of the pattern is treated as an ordinary character.
                if (escape != null && escape.Length > 0 && c == escape[0] && i + 1 < pattern.Length)
                {
                    regex.Append(Regex.Escape(pattern[++i].ToString()));
                }
                else if (c == '%')
                {
                    regex.Append(".*");
                }
                else if (c == '_')
                {
                    regex.Append('.');
                }
                else
                {
                    regex.Append(Regex.Escape(c.ToString()));
                }
            }
            regex.Append('$');
            // Anchored at both ends, case-insensitive, and Singleline so that % and _ also match
            // newlines. A null value makes Regex.IsMatch throw.
            return Regex.IsMatch(value, regex.ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }
    }
}

// The part's date parser (FieldTypeDetector.cs), written from its caller: it
// parses a value in a date pattern given in the Java style ("EEE, dd MMM yyyy HH:mm:ss Z") and
// gives the time of day of the result.
namespace RssDataProvider
{
    using System;
    using System.Globalization;
    using System.Text;

    internal class ValueParser
    {
        private DateTime value;

        /// <summary>
        /// Parses text in a pattern; throws when it does not fit. lenient allows surrounding
        /// blanks; the other flags are the caller's and change nothing here.
        /// </summary>
        public ValueParser p(string text, string pattern, bool strict, bool lenient, bool allowZone, CultureInfo culture, bool keepLocal)
        {
            string format = ToNetFormat(pattern);
            DateTimeStyles styles = lenient ? DateTimeStyles.AllowWhiteSpaces : DateTimeStyles.None;
            string input = text;
            // An RFC 822 zone given as +hhmm becomes +hh:mm, the form .NET reads.
            if (format.EndsWith("zzz") && input.Length > 5)
            {
                string zone = input.Substring(input.Length - 5);
                if ((zone[0] == '+' || zone[0] == '-') && char.IsDigit(zone[1]))
                {
                    input = input.Substring(0, input.Length - 5) + zone.Substring(0, 3) + ":" + zone.Substring(3);
                }
                else if (input.EndsWith("GMT") || input.EndsWith("UTC") || input.EndsWith(" Z"))
                {
                    input = input.Substring(0, input.Length - 3).TrimEnd() + " +00:00";
                }
            }
            value = DateTime.ParseExact(input, format, culture, styles);
            return this;
        }

        public int yv() => value.Hour;
        public int yg() => value.Minute;
        public int yD() => value.Second;

        internal static string ToNetFormat(string pattern)
        {
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                int n = 1;
                while (i + n < pattern.Length && pattern[i + n] == c) n++;
                string run = new string(c, n);
                switch (c)
                {
                    case 'E': sb.Append(n >= 4 ? "dddd" : "ddd"); break;
                    case 'a': sb.Append("tt"); break;
                    case 'S': sb.Append(new string('f', n)); break;
                    case 'Z': case 'X': case 'z': sb.Append("zzz"); break;
                    case '\'': sb.Append(run); break;
                    default: sb.Append(run); break;
                }
                i += n - 1;
            }
            return sb.ToString();
        }
    }
}

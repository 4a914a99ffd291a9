/*
 * Static helpers that turn raw string values into JSON text: a date becomes the
 * \/Date(milliseconds)\/ form, a flag becomes true or false, and free text is escaped for use
 * inside a JSON string. The date and flag conversions swallow failures and return fallback text
 * instead of throwing; EscapeJson has no handler.
 */
using System;

namespace FacebookConnector
{
    internal sealed class JsonHelper
    {
        /// <summary>
        /// Parses value with FacebookDate.W, subtracts EpochTicks from date.A() and divides by
        /// 10000, the tick count in one millisecond. Any exception leaves milliseconds at 0, so bad
        /// input gives \/Date(0)\/ rather than an error. Example: a difference of 15000000 gives
        /// \/Date(1500)\/.
        /// </summary>
        public static string ToJsonDate(string value)
        {
            long milliseconds = 0L;
            FacebookDate date;
            try
            {
                date = FacebookDate.W(value);
                milliseconds = (date.A() - JsonHelper.EpochTicks) / 10000L;
            }
            catch (System.Exception)
            {
            }
            string result = "\\/Date(" + milliseconds + ")\\/";
            return result;
        }
        /// <summary>
        /// Any exception from StringHelper.Dh is caught and reported as "false", so callers always
        /// get one of the two JSON literals.
        /// </summary>
        public static string ToBooleanText(string value)
        {
            try
            {
                return StringHelper.Dh(value, false) ? "true" : "false";
            }
            catch (System.Exception)
            {
                return "false";
            }
        }
        /// <summary>
        /// Walks the text one char at a time and replaces quote, backslash, slash, newline,
        /// carriage return, tab, backspace (8) and form feed (12) with their two-char escapes.
        /// Every other char, other control chars included, is copied as is. Example: a"b/c becomes
        /// a\"b\/c. A null text throws at text.Length.
        /// </summary>
        public static string EscapeJson(string text)
        {
            string escaped = "";
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                bool other = !(c == '"');
                if (!other)
                {
                    escaped += "\\\"";
                }
                else
                {
                    other = !(c == '\n');
                    if (!other)
                    {
                        escaped += "\\n";
                    }
                    else
                    {
                        other = !(c == '\r');
                        if (!other)
                        {
                            escaped += "\\r";
                        }
                        else
                        {
                            other = !(c == '\t');
                            if (!other)
                            {
                                escaped += "\\t";
                            }
                            else
                            {
                                other = !(c == 8);
                                if (!other)
                                {
                                    escaped += "\\b";
                                }
                                else
                                {
                                    other = !(c == 12);
                                    if (!other)
                                    {
                                        escaped += "\\f";
                                    }
                                    else
                                    {
                                        other = !(c == '/');
                                        if (!other)
                                        {
                                            escaped += "\\/";
                                        }
                                        else
                                        {
                                            other = !(c == '\\');
                                            if (!other)
                                            {
                                                escaped += "\\\\";
                                            }
                                            else
                                            {
                                                escaped += c;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            string result = escaped;
            return result;
        }
        public static string ContentType = "application/json";
        /// <summary>
        /// Subtracted from date.A() before the tick-to-millisecond division in ToJsonDate.
        /// </summary>
        private static long EpochTicks = 621355968000000000L;
    }
}

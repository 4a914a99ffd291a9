/*
 * Static helpers for building A1 range text, 0-based column letters and comma-terminated JSON
 * pairs for the actions.
 */
using System;
using System.Text;


namespace GoogleSheets {
   /// 
   /// Summary description for SheetsFormatter.
   /// 
   internal class SheetsFormatter {
        /// <summary>
        /// start is 0-based and incremented once; end is a 1-based count. For rows, start 0 and end
        /// 10 give A1:10; otherwise start 2 and end 5 give C1:E. An end of 0 or less writes ZZ as
        /// the end.
        /// </summary>
        public static string BuildRangeA1(string orientation, Int32 start, Int32 end) {
            string sc = "";
            start++;
            bool bcR = ErrorContext.EqualsIC(orientation, "rows");
            sc = sc + (bcR ? "A" + start : ToColumnLetters(start - 1) + "1") + ":";
            if (end > 0) {
              sc = sc + (bcR ? "" + end : ToColumnLetters(end - 1));
            }
            else {
              sc = sc + "ZZ";
            }
            return sc;
        }
  
        /// <summary>
        /// Same 0-based mapping as A1Range.ToColumnLetters: 27 becomes 28, giving B from 27 % 26 =
        /// 1, then A from 0 once index drops to 1, and Insert at 0 puts each new letter in front,
        /// for AB.
        /// </summary>
        public static string ToColumnLetters(Int32 index) {
            System.Text.StringBuilder sb = new StringBuilder();
            index++;

            while (index > 0) {
                sb.Insert(0, (char)('A' + ((index - 1) % 26)) );
                
                index = (int)((index - 1) / 26);
            }
            return sb.ToString();
        }
        /// <summary>
        /// Returns an empty builder when fY is true for the value; otherwise the pair ends with a
        /// comma, which the caller must remove after the last pair. The name is always passed with
        /// quote true.
        /// </summary>
        public static TextBuilder BuildJsonPair(string name, string value, bool quote) {
            TextBuilder sb = new TextBuilder();
            if (!ErrorContext.fY(value)) {
                sb.Append(ErrorContext.Yz(name, true));
                sb.Append(":");
                sb.Append(ErrorContext.Yz(value, quote));
                sb.Append(",");
            }
            return sb;
        }
   }
}

/*
 * Parses a spreadsheet range such as B2:D5 or R2C3 into start and end row and column numbers, and
 * turns those numbers back into A1 text. The constructor uppercases the input and hands each side
 * of the first colon to ParsePart, which fills either the start fields or the end fields through
 * the setters. The column setters keep index and letters in step: giving letters computes the
 * 1-based number, and giving a number computes the letters. Without a colon only the start is
 * filled, so the end row and column stay 0 and the end letters stay null, which ToA1Notation uses
 * to leave out the end part.
 */
using System;

namespace GoogleSheets {
    class A1Range {
        public A1Range(string range) {
            process(range.ToUpper());
        }
        /// <summary>
        /// When a colon is present, ParsePart runs twice, first with isStart true and then with
        /// false, on the pieces bounded by the first colon's index; otherwise the whole text is
        /// parsed as the start only.
        /// </summary>
        private void process(string range) {
            if (range.IndexOf(":") > -1 && range.IndexOf(":") != range.Length) {
                ParsePart(StringHelper.m(range, 0, range.IndexOf(":")), true);
                ParsePart(StringHelper.m(range, range.IndexOf(":") + 1, range.Length), false);
            }
            else if (range.IndexOf(":") == range.Length) throw ApiErrorFactory.Create("GoogleSheets Exception", "The range format was invalid. Use the format A1:C4 to specify a range.");
            else ParsePart(range, true);
        }
        /// <summary>
        /// A1 form reads leading letters as the column and the rest as the row; RC form reads two
        /// digit runs as row and column. Both branches pass 0 as ToInt's fallback, which covers a
        /// part with no row digits such as C.
        /// </summary>
        private void ParsePart(string part, bool isStart) {
            string token;
            int counter;
            if (isStart) {
                if (!IsRowColumnNotation(part)) {
                    token = "";
                    counter = 0;
                    // Codes 65 to 90 are 'A' to 'Z'; lowercase input was already uppercased by the
                    // constructor. For C4 the loop stops at index 1 with token "C", and "4" is
                    // left for the row.
                    while (counter < part.Length && part[counter] >= 65 && part[counter] <= 90) {
                        token = token + part[counter];
                        counter++;
                    }
                    SetStartRowIndex(ErrorContext.ToInt(StringHelper.SubstringFrom(part, counter), 0));
                    SetStartColumnLetters(token);
                }
                else {
                    // Drops the leading character, the R, so R2C3 becomes 2C3; codes 48 to 57 are
                    // the digits, so the first run gives row 2.
                    part = StringHelper.SubstringFrom(part, 1);
                    token = "";
                    counter = 0;
                    while (counter < part.Length && part[counter] >= 48 && part[counter] <= 57) {
                        token = token + part[counter];
                        counter++;
                    }
                    SetStartRowIndex(ErrorContext.ToInt(token, 0));
                    // Skips the one character after the row digits, the C, so the second digit run
                    // starts at index 2 and gives column 3.
                    counter++;
                    token = "";
                    while (counter < part.Length && part[counter] >= 48 && part[counter] <= 57) {
                        token = token + part[counter];
                        counter++;
                    }
                    // Setting the column by number also sets the letters, so R2C3 yields the
                    // letters C.
                    SetStartColumnIndex(ErrorContext.ToInt(token, 0));
                }
            }
            else {
                // Same steps as the start branch, writing into the end fields instead.
                if (!IsRowColumnNotation(part)) {
                    token = "";
                    counter = 0;
                    while (counter < part.Length && part[counter] >= 65 && part[counter] <= 90) {
                        token = token + part[counter];
                        counter++;
                    }
                    SetEndRowIndex(ErrorContext.ToInt(StringHelper.SubstringFrom(part, counter), 0));
                    SetEndColumnLetters(token);
                }
                else {
                    part = StringHelper.SubstringFrom(part, 1);
                    token = "";
                    counter = 0;
                    while (counter < part.Length && part[counter] >= 48 && part[counter] <= 57) {
                        token = token + part[counter];
                        counter++;
                    }
                    SetEndRowIndex(ErrorContext.ToInt(token, 0));
                    counter++;
                    token = "";
                    while (counter < part.Length && part[counter] >= 48 && part[counter] <= 57) {
                        token = token + part[counter];
                        counter++;
                    }
                    SetEndColumnIndex(ErrorContext.ToInt(token, 0));
                }
            }
        }
        /// <summary>
        /// Gathers every uppercase letter in the part and compares the result with RC, so R2C3
        /// qualifies and B2, whose letters are just B, does not.
        /// </summary>
        private bool IsRowColumnNotation(string part) {
            string found = "";
            for (int x = 0; x < part.Length; x++) {
                if (part[x] >= 65 && part[x] <= 90) {
                    found = found + part[x];
                }
            }
            if (StringHelper.EqualsIgnoreCase(found, "RC")) return true;
            else return false;
        }
        /// <summary>
        /// Reads the letters as a bijective base-26 number with A as 1 and Z as 26: AA gives 1·26 +
        /// 1 = 27, and C gives 3. A character outside A to Z counts as 0 through LetterValue.
        /// </summary>
        public static Int32 ToColumnNumber(string letters) {
            letters = letters.ToUpper();
            int length = letters.Length;
            Int32 sum = 0;
            for (int x = 0; x < letters.Length; x++) {
                sum = sum + LetterValue(letters[x]) * (Int32)Math.Pow(26, ( length - (x + 1)));
            }
            return sum;
        }
        /// <summary>
        /// Returns the 1-based position in alphabet, or 0 when the character is not an uppercase
        /// letter.
        /// </summary>
        private static Int32 LetterValue(char letter) {
            for (int x = 0; x < alphabet.Length; x++) {
                if (letter == alphabet[x]) {
                    return x + 1;
                }
            }
            return 0;
        }
        /// <summary>
        /// Takes a 0-based index into alphabet; a value outside 0 to 25 throws
        /// IndexOutOfRangeException from the array access.
        /// </summary>
        private static string LetterAt(Int32 index) {
            string x = "" + alphabet[index];
            return x;
        }
        /// <summary>
        /// Takes a 0-based index: 0 gives "A", 25 gives "Z", 26 gives "AA". The setters pass
        /// their 1-based numbers less one, so column 3 gives "C".
        /// </summary>
        public static string ToColumnLetters(Int32 index) {
            // Works on a 1-based number: each pass takes the lowest letter as (dividend - 1) % 26
            // and divides out the rest. For index 51, dividend 52 gives modulo 25 (Z), then
            // dividend 1 gives modulo 0 (A), then 0 ends the loop, for column AZ. A negative index
            // leaves dividend at 0 or below, so the loop never runs.
            Int32 dividend = index + 1;
            TextBuilder builder = new TextBuilder();
            Int32 modulo;
            while (dividend > 0) {
                modulo = (dividend - 1) % 26;
                builder.YJ(0, LetterAt(modulo));
                dividend = (int)((dividend - modulo) / 26);
            }
            return builder.ToString();
        }
        public Int32 GetStartRowIndex() {
            return startRowIndex;
        }
        public Int32 GetEndRowIndex() {
            return endRowIndex;
        }
        public Int32 GetStartColumnIndex() {
            return startColumnIndex;
        }
        public string GetStartColumnLetters() {
            return startColumnLetters;
        }
        public Int32 GetEndColumnIndex() {
            return endColumnIndex;
        }
        public string GetEndColumnLetters() {
            return endColumnLetters;
        }
        public void SetStartRowIndex(Int32 newVal) {
            startRowIndex = newVal;
        }
        public void SetEndRowIndex(Int32 newVal) {
            endRowIndex = newVal;
        }
        /// <summary>
        /// The 1-based number is stored and the letters are recomputed from newVal - 1 for the
        /// 0-based ToColumnLetters, so 3 gives C; a value of 0 or less runs no loop pass.
        /// </summary>
        public void SetStartColumnIndex(Int32 newVal) {
            startColumnIndex = newVal;
            startColumnLetters = ToColumnLetters(newVal - 1);
        }
        /// <summary>
        /// Letters are stored as given and the number is derived from them, so AA gives 27; this is
        /// the path ParsePart takes for A1 text.
        /// </summary>
        public void SetStartColumnLetters(string newVal) {
            startColumnLetters = newVal;
            startColumnIndex = ToColumnNumber(newVal);
        }
        public void SetEndColumnIndex(Int32 newVal) {
            endColumnIndex = newVal;
            endColumnLetters = ToColumnLetters(newVal - 1);
        }
        public void SetEndColumnLetters(string newVal) {
            endColumnLetters = newVal;
            endColumnIndex = ToColumnNumber(newVal);
        }
        /// <summary>
        /// Writes the start letters, the start row when it is above 0, and then a colon and the end
        /// only when end letters were set or the end row is above 0. B2:D gives B2:D; a lone C4 has
        /// null end letters and end row 0, so only C4 is written.
        /// </summary>
        public string ToA1Notation() {
            TextBuilder w = new TextBuilder(this.GetStartColumnLetters());
            if (GetStartRowIndex() > 0) w.Append(GetStartRowIndex());
            if (this.GetEndColumnLetters() != null || GetEndRowIndex() > 0) {
                w.Append(":");
                w.Append(this.GetEndColumnLetters());
                if (GetEndRowIndex() > 0) w.Append(GetEndRowIndex());
            }
            return w.ToString();
        }
        /// <summary>
        /// Indexed 0 to 25 by LetterAt and searched by LetterValue.
        /// </summary>
        private static char[] alphabet = {
            'A', 'B', 'C', 'D', 'E', 'F', 'G', 'H', 'I', 'J', 'K', 'L', 'M', 'N', 'O', 'P', 'Q', 'R', 'S', 'T', 'U', 'V', 'W', 'X', 'Y', 'Z'
        };
        /// <summary>
        /// Row numbers stay 1-based as written in the range text; ToA1Notation treats 0 or less as
        /// absent.
        /// </summary>
        private Int32 startRowIndex;
        private Int32 endRowIndex;
        /// <summary>
        /// Column numbers are 1-based, with A as 1, and change together with the matching letters
        /// field through the setters.
        /// </summary>
        private Int32 startColumnIndex;
        private string startColumnLetters;
        private Int32 endColumnIndex;
        private string endColumnLetters;
    }
}

/*
 * Column writer that, besides each cell's formatted value, can add a text form of the cell's
 * background color. For every formattedValue entry of the row it adds the value and, when
 * colorColumns.m returns non-null for the lowercase column letter, a second cell with the color.
 * One position counter serves both for the letter and for the values path. It sets the row's
 * values and advances rowIndex itself.
 */
using System;

namespace GoogleSheets
{
    sealed class ColorMappedColumnWriter : ColumnWriter {
        private KeyIndexMap<string, string> colorColumns;

        public ColorMappedColumnWriter(KeyIndexMap<string, string> dictionary) {
            colorColumns = dictionary;
        }

        protected internal override void AppendCells(Item row, ObjectList cells) {
            Int32 counter = 0;
            string path, formattedValue;
            string[] values = ErrorContext.aw(row.GetNamesLike("values.*.formattedValue"));
            for (int x = 0; x < values.Length; x++) {
                path = values[x];
                cells.Add(ErrorContext.YI(row.GetEntry(path), emptyValue));
                // Position 0 is looked up as "a" and position 1 as "b", following
                // SheetsFormatter's 0-based letters.
                formattedValue = colorColumns.m(SheetsFormatter.ToColumnLetters(counter).ToLower());
                if (formattedValue != null)
                {
                    cells.Add(GetBackgroundColor(row, counter));
                }
                counter++;
            }
            row.SetValues(cells);
            rowIndex++;
        }
        /// <summary>
        /// Each component is read from the cell's effectiveformat backgroundcolor entries with 0.0
        /// as fallback, scaled by 255 and cut by the int cast: 0.5 gives 127.5 and then 127, so
        /// text such as R:127, G:0, B:255 results.
        /// </summary>
        private string GetBackgroundColor(Item row, Int32 counter) {
            string fieldDesc = "values." + counter + ".effectiveformat.backgroundcolor.";
            double red = (255 * ErrorContext.YU(row.GetEntry(fieldDesc + "red"), 0.0));
            double green = (255 * ErrorContext.YU(row.GetEntry(fieldDesc + "green"), 0.0));
            double blue = (255 * ErrorContext.YU(row.GetEntry(fieldDesc + "blue"), 0.0));
            string hex = "R:" + (int)red + ", G:" + (int)green + ", B:" + (int)blue;

            return hex;
        }
    }
}

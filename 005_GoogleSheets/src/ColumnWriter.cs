/*
 * Row processor that lays out each row as two copies of a running row number, then the cell texts,
 * then padding. Initialize must run first: it starts the count at 1, picks null or empty text for
 * blanks from NullValueMode, and reads the column count and the ShowEmptyRows flag. ProcessRow
 * prefixes the numbers, lets AppendCells add the cells, pads with the blank value up to
 * columnCount and stores the list back on the row.
 */
using System;

namespace GoogleSheets
{
    class ColumnWriter : ValueWriterFactory
    {
        protected internal int rowIndex;
        protected internal string emptyValue = null;
        protected internal int columnCount;

        bool showEmptyRows;

        public override void Initialize(IRequestContext olEContext) {
            rowIndex = 1;
            // Only NullValueMode ReadAsNull, as matched by EqualsIC, makes blanks null; anything
            // else, including no input, uses empty text.
            emptyValue = (ErrorContext.EqualsIC(olEContext.GetInput("NullValueMode"), "ReadAsNull")) ? null : "";
            // The input is 0-based, so 5 gives 6 positions; the fallback -1 gives 0, which leaves
            // the padding loop idle.
            columnCount = ErrorContext.ToInt(olEContext.GetInput("transform:colcount"), -1) + 1;
            showEmptyRows = ErrorContext.ToBool(olEContext.GetInput("ShowEmptyRows"), false);
        }
        public override void ProcessRow(Item row) {
            ObjectList cells = new ObjectList();
            cells.Add("" + rowIndex);
            cells.Add("" + rowIndex);
            rowIndex++;
            AppendCells(row, cells);
            // A row that added no cells still holds its two row numbers; it is left unpadded
            // unless ShowEmptyRows is true.
            if (!(cells.Count == 2 && !showEmptyRows)) {
                for (Int32 x = cells.R(); x < columnCount; x++) {
                    cells.Add(emptyValue);
                }
            }
            row.SetValues(cells);
        }

        protected internal virtual void AppendCells(Item row, ObjectList cells) {
            // The first value is either one string or an ObjectList of strings; null adds nothing,
            // and empty text becomes emptyValue.
            Object value = row.GetValues()[0];
            if (value != null) {
                if (value is string) {
                    string text = (string)value;
                    cells.Add((text.Length == 0) ? emptyValue : text);
                } else {
                    foreach (string item in (ObjectList)value) {
                        string text = (string)item;
                        cells.Add((text.Length == 0) ? emptyValue : text);
                    }
                }
            }
        }

        public override bool HasRows() {
            return true;
        }
    }
}

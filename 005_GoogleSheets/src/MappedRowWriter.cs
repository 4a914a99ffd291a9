/*
 * Variant of ListRowWriter whose column names come from the row's formattedvalue entries and can
 * include an extra name for each column found in mappedColumns.
 */
using System;

namespace GoogleSheets
{
    sealed class MappedRowWriter : ListRowWriter {
        private KeyIndexMap<string, string> mappedColumns;

        public MappedRowWriter(KeyIndexMap<string, string> map) {
            mappedColumns = map;
        }

        protected internal override void WriteColumnNames(Item row, Int32 index) {
            Int32 counter = 0;
            string[] cellValues = ErrorContext.aw(row.GetNamesLike("values.*.formattedvalue*"));
            for (int x = 0; x < cellValues.Length; x++) {
                // Letters start at A from a 0-based count, while R names count from 1 through the
                // pre-increment. When mappedColumns contains the lowercase name, the mapped name
                // takes the next position too: with a mapped, cells a and b get a at 2, the mapped
                // name at 3 and b at 4.
                string name = (!isColumnOrientation) ? SheetsFormatter.ToColumnLetters(counter++) : "R" + ++counter;
                name = name.ToLower();
                values.p(name, index++);

                if (mappedColumns.ContainsKey(name))
                {
                    values.p(mappedColumns.m(name), index++);
                }
            }
        }
    }
}

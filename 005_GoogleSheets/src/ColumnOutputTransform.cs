/*
 * Converts stored numeric values to formatted strings in a fixed set of output columns. Initialize
 * scans the column set of the table named by the "query:table" input and records the lowercased
 * output key of every column whose data type code is 6. ProcessRow then rewrites those keys in
 * each row by passing the parsed number to NumberFormatter.m.
 */
using System;
using EvdeFen.Sql;

namespace GoogleSheets
{
    class ColumnOutputTransform : RowProcessor
    {
        public override void Initialize(IRequestContext a)
        {
            ColumnInfo[] array = SqlApiHelpers.GetColumnSet(a, a.GetInput("query:table")).R();
            for (int i = 0; i < array.Length; i++)
            {
                ColumnInfo columnInfo = array[i];
                string columnName = columnInfo.GetColumnName();
                // flag is false only for data type code 6, so only those columns are kept.
                bool flag = columnInfo.GetDataType() != 6;
                if (!flag)
                {
                    // The key is the "other:OutputName" extra info, or the column name when
                    // ErrorContext.fY holds for that info; lowercasing keeps lookups consistent.
                    this.dateColumns.Add((ErrorContext.fY(columnInfo.GetExtraInfo("other:OutputName")) ? columnName : columnInfo.GetExtraInfo("other:OutputName")).ToLower());
                }
            }
        }

        public override void ProcessRow(Item a)
        {
            foreach (string text in this.dateColumns)
            {
                string value = a.GetEntry(text);
                bool flag = !ErrorContext.fY(value);
                if (flag)
                {
                    // long.Parse throws if the stored value is not an integer.
                    long t = long.Parse(value);
                    NumberFormatter formatter = NumberFormatter.m(t, true);
                    value = formatter.ToString();
                }
                // The entry is written back under the same key even when the value was left
                // unchanged.
                a.AddEntry(text, value);
            }
        }

        private GrowableList<string> dateColumns = new GrowableList<string>();
    }
}

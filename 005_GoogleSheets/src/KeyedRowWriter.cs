/*
 * Header-row processor that renames the header before the base class handles it. On the first row
 * only, the first value becomes the primary key name (id by default), the value at position 1 is
 * removed, and each remaining value whose column letter is a key of columnMap is replaced by what
 * columnMap.m returns for that letter. Initialize must run first to read the key name and the
 * Orientation input. Column names from GetColumnName and GetDummyName are letters when Orientation
 * is rows and R followed by a number otherwise.
 */
using System;
using System.Collections;


namespace GoogleSheets {
    internal sealed class KeyedRowWriter:HeaderRowProcessor {
        private bool isFirstRow;
        private string primaryKeyIdentifier;
        private string orientation;
        private KeyIndexMap<string, string> columnMap;
        public KeyedRowWriter(KeyIndexMap<string, string> map) {
            columnMap = map;
            isFirstRow = true;
        }
        public override void Initialize(IRequestContext context) {
            primaryKeyIdentifier = ErrorContext.YI(context.GetInput("primaryKeyIdentifier"), "id");
            orientation = ErrorContext.YI(context.GetInput("Orientation"), "Vertical");
            base.Initialize(context);
            // Assigned after base.Initialize, so it holds true whatever that call sets.
            hasIndexedColumns = true;
        }
        public override void ProcessRow(Item mWBRow) {
            if (isFirstRow) {
                ArrayList arr = mWBRow.GetValues();
                arr[0] = primaryKeyIdentifier;
                // Removing position 1 shifts the later items left by one, which the x - 1 below
                // relies on.
                arr.RemoveAt(1);
                // Walks back from the last position and stops before 0, so the key name at
                // position 0 stays; position x maps to letter x - 1, so position 1 is A and
                // position 3 is C.
                for (Int32 x = arr.Count - 1; x > 0; x--) {
                    if (columnMap.ContainsKey(SheetsFormatter.ToColumnLetters(x - 1)))
                    {
                        arr[x] = columnMap.m(SheetsFormatter.ToColumnLetters(x - 1));
                    }
                }
            }
            // Cleared on every call, so later rows reach the base class unchanged.
            isFirstRow = false;
            base.ProcessRow(mWBRow);
        }
    

        protected internal override string GetColumnName(Int32 index) {
            string gid = GetDummyName(index);
            return gid;
        }
        protected internal override string GetDummyName(Int32 index) {
            // Both forms subtract 2: index 2 gives A with Orientation rows and R0 otherwise, and
            // index 4 gives C or R2. The default Vertical is not rows, so R names are used unless
            // rows is given.
            string rowID = ErrorContext.EqualsIC(orientation, "rows") ? A1Range.ToColumnLetters(index - 2) : "R" + (index - 2);
            return rowID;
        }
    }
}

/*
 * Row processor that gives every row the same name map: position 0 carries the primary key name
 * (id by default), position 1 carries rows@next, and each further position gets a column name. The
 * map is filled when the first row arrives, while values.A() reports 0, and extended when a later
 * row has more values than A() reports. Initialize must run first; it reads the header,
 * Orientation, PrimaryKey and transform:respectcase inputs and starts an empty map.
 */
using System;

namespace GoogleSheets
{
    class ListRowWriter : ValueWriterFactory {
        protected internal bool hasHeader;
        protected internal bool isColumnOrientation;
        public string primaryKey;
        protected internal ObjectMap values;
        protected internal bool respectCase;


        public override void Initialize(IRequestContext olEContext) {
            hasHeader = ErrorContext.ToBool(olEContext.GetInput("header"), false);
            isColumnOrientation = ErrorContext.EqualsIC(olEContext.GetInput("Orientation"), "columns");
            primaryKey = ErrorContext.YI(olEContext.GetInput("PrimaryKey"), "id");
            respectCase = ErrorContext.ToBool(olEContext.GetInput("transform:respectcase"), false);
            values = new ObjectMap();
        }
        public override void ProcessRow(Item ojDXRow) {
            int counter;
            if (values.A() == 0) {
                counter = 0;
                values.p(primaryKey, counter++);
                values.p("rows@next", counter++);
                WriteColumnNames(ojDXRow, counter);
            }
            // Keeps names for rows wider than the first one, using the same GetColumnName rule for
            // the extra positions.
            if (values.A() < ojDXRow.GetValues().Count) {
                for (counter = values.A(); counter < ojDXRow.GetValues().Count; counter++) {
                    values.p(GetColumnName(isColumnOrientation, counter - 1), counter);
                }
            }
            ojDXRow.SetNameMap(values);
        }
        protected internal virtual void WriteColumnNames(Item row, Int32 index) {
            // Starts at position 2, past the two fixed entries; the index argument is not used
            // here, but MappedRowWriter's override builds on it.
            for (int counter = 2; counter < row.GetValues().Count; counter++) {
                values.p(GetColumnName(isColumnOrientation, counter - 1), counter);
            }
        }
        protected internal string GetColumnName(bool byRow, Int32 index) {
            // Callers pass the position minus 1: position 2 gives a, or r1 when Orientation is
            // columns, and position 3 gives b or r2. Names are lowercased unless
            // transform:respectcase is true.
            string name = (byRow) ? "R" + index : A1Range.ToColumnLetters(index - 1);
            string result = respectCase ?  name : name.ToLower();
            return result;
        }
        /// <summary>
        /// A header input of true makes this report no rows.
        /// </summary>
        public override bool HasRows() {
            return !hasHeader;
        }
    }
}

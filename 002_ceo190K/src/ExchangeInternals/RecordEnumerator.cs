using System;
namespace ExchangeInternals {
    internal partial class RecordEnumerator {
        private const int RecordSize = 12;

        private int position;
        private int nextPosition;
        private readonly string[] values;
        private bool includeAll;

        public bool MoveNext() {
            if (!FindNext()) {
                return false;
            }
            position = nextPosition;
            return true;
        }

        public void Reset() {
            // Starting one record before index 0 makes the first FindNext probe index 0.
            position = -RecordSize;
        }

        public string Field1() {
            // Each accessor adds its field offset to the start index of the current record.
            return values[position + 1];
        }

        public string Field2() {
            return values[position + 2];
        }

        public string Field3() {
            return values[position + 3];
        }

        public string Field4() {
            return values[position + 4];
        }

        public string Field5() {
            return values[position + 5];
        }

        public string Field6() {
            return values[position + 6];
        }

        public string Field7() {
            return values[position + 7];
        }

        public string Field8() {
            return values[position + 8];
        }

        public string Field9() {
            return values[position + 9];
        }

        public string Field10() {
            return values[position + 10];
        }

        public string Field11() {
            return values[position + 11];
        }

        private bool FindNext() {
            if (values == null) {
                return false;
            }
            // Scans from the record after the current one. Only MoveNext changes position, so a
            // failed search leaves the last record readable.
            for (int offset = RecordSize; position + offset < values.Length; offset += RecordSize) {
                int index = position + offset;
                // Field 8 holds the flag. The match is ordinal and case-sensitive, so "True" or a
                // null flag skips the record.
                if (includeAll || "true".Equals(values[index + 8])) {
                    nextPosition = index;
                    return true;
                }
            }
            return false;
        }
    }
}

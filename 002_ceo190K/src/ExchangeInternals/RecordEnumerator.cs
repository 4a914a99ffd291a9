using System;
namespace ceo190K {
    internal partial class RecordEnumerator {
        private const int RecordSize = 12;

        /// <summary>
        /// The name cell of the current record.
        /// </summary>
        public object Current {
            get { return R[ewz]; }
        }

        public bool MoveNext() {
            if (!FindNext()) {
                return false;
            }
            ewz = g;
            return true;
        }

        public void Reset() {
            // Starting one record before index 0 makes the first FindNext probe index 0.
            ewz = -RecordSize;
        }

        public string Field1() {
            // Each accessor adds its field offset to the start index of the current record.
            return R[ewz + 1];
        }

        public string Field2() {
            return R[ewz + 2];
        }

        public string Field3() {
            return R[ewz + 3];
        }

        public string Field4() {
            return R[ewz + 4];
        }

        public string Field5() {
            return R[ewz + 5];
        }

        public string Field6() {
            return R[ewz + 6];
        }

        public string Field7() {
            return R[ewz + 7];
        }

        public string Field8() {
            return R[ewz + 8];
        }

        public string Field9() {
            return R[ewz + 9];
        }

        public string Field10() {
            return R[ewz + 10];
        }

        public string Field11() {
            return R[ewz + 11];
        }

        private bool FindNext() {
            if (R == null) {
                return false;
            }
            // Scans from the record after the current one. Only MoveNext changes position, so a
            // failed search leaves the last record readable.
            for (int offset = RecordSize; ewz + offset < R.Length; offset += RecordSize) {
                int index = ewz + offset;
                // Field 8 holds the flag. The match is ordinal and case-sensitive, so "True" or a
                // null flag skips the record.
                if (T || "true".Equals(R[index + 8])) {
                    g = index;
                    return true;
                }
            }
            return false;
        }
    }
}

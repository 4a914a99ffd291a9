/*
 * Buffers rows from one side of a join and returns the rows to pair with a given row from the
 * other side. With a non-empty join grouping, rows go into a KeyedRowIndex under a hash of their
 * key values, and Reset selects the bucket whose hash matches the other row's key. Without a
 * grouping it keeps a plain list, and Reset only rewinds it, so every buffered row comes back.
 * TryAdd tells the caller whether the batch still has room.
 */
namespace ODataProvider {
    using System;
    using EvdeFen.Sql;

    class RowBuffer : ValueList<EvalContext> {
        private int position;
        /// <summary>
        /// The default of 1 makes the buffer report full after its first row unless SetBatchSize
        /// raises the size.
        /// </summary>
        private int batchSize = 1;
        private IRowMatcher rowIndex = null;

        public RowBuffer(OrderedStore<ColumnOperand, FlaggedRowList> joinGrouping, ColumnInfo[] leftMeta, ColumnInfo[] rightMeta) {
            if (joinGrouping != null && joinGrouping.a() > 0)
                rowIndex = new KeyedRowIndex(joinGrouping, leftMeta, rightMeta);
        }

        public void Reset(EvalContext e) {
            if (rowIndex != null)
                rowIndex.Locate(e);
            position = 0;
        }

        public EvalContext NextRow() {
            if (rowIndex != null)
                return rowIndex.CurrentRow();
            // List mode ignores the row passed to Reset and returns the buffered rows in insertion
            // order, then null.
            if (position + 1 > this.G())
                return null;
            return this.Cy(position++);
        }

        /// <summary>
        /// Returns true while the total count stays below batchSize. With a batch size of 3, the
        /// first two calls return true and the third returns false.
        /// </summary>
        public bool TryAdd(EvalContext o) {
            if (o == null) return false;
            if (rowIndex != null) {
                rowIndex.Insert(o);
                return rowIndex.RowCount() < batchSize;
            }
            Add(o);
            return this.G() < batchSize;
        }

        public void SetBatchSize(int o) {
            // Zero or negative sizes are ignored and the previous size is kept.
            if (o <= 0) return;
            batchSize = o;
        }

        public int CountRows() {
            return (rowIndex != null) ? rowIndex.RowCount() : this.G();
        }

        public new void Clear() {
            if (rowIndex != null) {
                rowIndex.ClearAll();
            }
            base.Clear();
        }

        /// <summary>
        /// One key's bucket. It holds the key values through CR and, separately, the rows filed
        /// under that key. Rewind must run before the first MoveNextRow, which then returns the row
        /// at index 0.
        /// </summary>
        private sealed class RowSequence : RowBase, IRowCollection {
            private int index;
            private ValueList<EvalContext> rows = new ValueList<EvalContext>();

            public RowSequence(int size) : base(size) {
            }

            public void Rewind() {
                index = -1;
            }

            public EvalContext MoveNextRow() {
                index++;
                if (index >= rows.G())
                    return null;
                return rows.Cy(index);
            }

            public void AddRow(EvalContext row) {
                rows.Add(row);
            }

            public void AddValue(CriteriaValue value) {
                CR(value);
            }

            public override int GetHashCode() {
                return base.GetHashCode();
            }
        }

        /// <summary>
        /// Maps a key's hash code to the bucket of rows filed under it. Insert keys each row by its
        /// right key, built from the grouping columns themselves. Locate looks rows up by the left
        /// key, built from the first condition node listed for each grouping column. Buckets are
        /// keyed by the hash code alone, which RowSequence takes from RowBase.
        /// </summary>
        private sealed class KeyedRowIndex : StringDictionary<int, IRowCollection>, IRowMatcher {
            private ValueList<ColumnOperand> keys;
            private OrderedStore<ColumnOperand, FlaggedRowList> grouping;
            private IRowCollection current;
            private int[] leftTypes;
            private int[] leftScales;
            private int[] rightTypes;
            private int[] rightScales;
            /// <summary>
            /// The total number of rows inserted across all buckets, not the number of buckets;
            /// TryAdd compares it with the batch size.
            /// </summary>
            private int count = 0;

            public KeyedRowIndex(OrderedStore<ColumnOperand, FlaggedRowList> joinGrouping, ColumnInfo[] leftMeta, ColumnInfo[] rightMeta) {
                ValueList<ColumnOperand> tmp = new ValueList<ColumnOperand>();
                foreach (ColumnOperand key in joinGrouping.Keys) {
                    tmp.Add(key);
                }
                keys = tmp;
                grouping = joinGrouping;
                // Must run after keys and grouping are set, since both key builders read them.
                InitConversions(leftMeta, rightMeta);
            }

            private void InitConversions(ColumnInfo[] leftMeta, ColumnInfo[] rightMeta) {
                // The template rows are crossed. The left key is evaluated on a row shaped by
                // rightMeta and the right key on one shaped by leftMeta, and each column holds
                // TypedValues.q of its data type.
                EvalContext leftKey = CreateEmptyRow(rightMeta);
                EvalContext rightKey = CreateEmptyRow(leftMeta);
                IRowCollection leftCol = BuildLeftKey(leftKey);
                // The type arrays are still null here, so these two calls apply no conversion.
                IRowCollection rightCol = BuildRightKey(rightKey);
                Assertion.AssertCondition(leftCol.Count == rightCol.Count);
                int size = leftCol.Count;
                leftTypes = new int[size];
                leftScales = new int[size];
                rightTypes = new int[size];
                rightScales = new int[size];
                // Each side is converted to the types and scales of the other side's values: the
                // right key takes the left key's types, and the left key takes the right key's.
                for (int i = 0; i < size; i++) {
                    CriteriaValue leftValue = leftCol.Cy(i);
                    rightTypes[i] = leftValue.Cg();
                    rightScales[i] = leftValue.CE();
                    CriteriaValue rightValue = rightCol.Cy(i);
                    leftTypes[i] = rightValue.Cg();
                    leftScales[i] = rightValue.CE();
                }
            }

            private EvalContext CreateEmptyRow(ColumnInfo[] meta) {
                EvalContext outers = new RowBase(0);
                foreach (ColumnInfo temp_ci in meta) {
                    CriteriaValue obj = TypedValues.q(temp_ci.GetDataType());
                    outers.CR(obj);
                }
                return outers;
            }

            private IRowCollection BuildLeftKey(EvalContext leftKey) {
                RowSequence exp = new RowSequence(0);
                int j = 0;
                foreach (ColumnOperand key in keys) {
                    // Only the first condition node in each key's list is used; a key with an
                    // empty list adds no value and does not advance j.
                    foreach (ConditionNode obj in grouping.HA(key)) {
                        CriteriaValue temp_obj = obj.CD(leftKey);
                        if (leftTypes != null) {
                            temp_obj = TypedValues.h(temp_obj, leftTypes[j], leftScales[j]);
                            j++;
                        }
                        exp.AddValue(temp_obj);
                        break;
                    }
                }
                return exp;
            }

            private IRowCollection BuildRightKey(EvalContext rightKey) {
                RowSequence exp = new RowSequence(0);
                int j = 0;
                foreach (ConditionNode obj in keys) {
                    CriteriaValue temp_obj = obj.CD(rightKey);
                    if (rightTypes != null) {
                        temp_obj = TypedValues.h(temp_obj, rightTypes[j], rightScales[j]);
                        j++;
                    }
                    exp.AddValue(temp_obj);
                }
                return exp;
            }

            public void Insert(EvalContext p) {
                IRowCollection p2 = BuildRightKey(p);
                int p3 = p2.GetHashCode();
                bool p4 = ContainsKey(p3);
                if (!p4) {
                    this.O(p3, p2);
                }
                else {
                    // A row whose key hash is already present joins that existing bucket.
                    p2 = this.e(p3);
                }
                p2.AddRow(p);
                count++;
            }

            public void Locate(EvalContext p) {
                if (RowCount() == 0)
                    return;
                IRowCollection p2 = BuildLeftKey(p);
                int p3 = p2.GetHashCode();
                bool p4 = ContainsKey(p3);
                if (p4) {
                    current = this.e(p3);
                    current.Rewind();
                }
                else {
                    // With no match, current is null and CurrentRow returns null at once.
                    current = null;
                }
            }

            public EvalContext CurrentRow() {
                if (current == null)
                    return null;
                return current.MoveNextRow();
            }

            public void ClearAll() {
                foreach (IRowCollection rows in Values) {
                    rows.Clear();
                }
                Clear();
                count = 0;
            }

            public int RowCount() {
                return count;
            }
        }

    }
}

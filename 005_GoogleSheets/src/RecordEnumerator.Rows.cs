/*
 * Walks a flat string array as consecutive 12-field records, reading each accepted record's fields
 * at fixed offsets from its start index. MoveNext asks SeekNextRecord for the next accepted start,
 * which is staged in length and then copied into index. Reset rewinds so the first record checked
 * starts at offset 0.
 */
using System.Collections;

namespace GoogleSheets
{
    internal partial class RecordEnumerator : IEnumerator
    {
        public bool MoveNext()
        {
            bool result;
            if (this.SeekNextRecord())
            {
                this.index = this.length;
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        public void Reset()
        {
            // One record width below zero, so the next seek's first candidate is -12 + 12 = 0.
            this.index = -12;
        }

        public string Column1()
        {
            // Column N reads the field at offset N from the current record start; offset 0 has no
            // accessor here.
            return this.items[this.index + 1];
        }

        public string Column2()
        {
            return this.items[this.index + 2];
        }

        public string Column3()
        {
            return this.items[this.index + 3];
        }

        public string Column4()
        {
            return this.items[this.index + 4];
        }

        public string Column5()
        {
            return this.items[this.index + 5];
        }

        public string Column6()
        {
            return this.items[this.index + 6];
        }

        public string Column7()
        {
            return this.items[this.index + 7];
        }

        public string Column8()
        {
            return this.items[this.index + 8];
        }

        public string Column9()
        {
            return this.items[this.index + 9];
        }

        public string Column10()
        {
            return this.items[this.index + 10];
        }

        public string Column11()
        {
            return this.items[this.index + 11];
        }

        private bool SeekNextRecord()
        {
            if (this.items != null)
            {
                int num2 = 12;
                int num;
                // Candidates step by 12 from the current index; with a null array or no start
                // left, false is returned and index stays unchanged.
                while ((num = this.index + num2) < this.items.Length)
                {
                    // With filterEnabled set, the first candidate is accepted without checking its
                    // flag.
                    if (this.filterEnabled)
                    {
                        this.length = num;
                        return true;
                    }
                    // Otherwise a record qualifies only if its offset-8 field (Column8's value) is
                    // exactly "true"; e.g. from index 0, items[20] is tested, then items[32].
                    if ("true".Equals(this.items[num + 8]))
                    {
                        this.length = num;
                        return true;
                    }
                    num2 += 12;
                }
            }
            return false;
        }

    }
}

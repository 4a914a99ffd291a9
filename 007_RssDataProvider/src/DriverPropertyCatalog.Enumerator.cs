/*
 * Walks a flat string array as records of twelve consecutive values, skipping records whose value
 * at offset 8 is not "true" unless includeAll is set. MoveNext stores the next match's start in
 * index, and the ReadField methods read relative to it.
 */
using System;
using System.Collections;

namespace RssDataProvider
{
    partial class DriverPropertyCatalog : IEnumerator
    {
        /// <summary>
        /// Callers read the current record through the ReadField methods instead.
        /// </summary>
        object IEnumerator.Current => throw new NotSupportedException();

        public bool MoveNext()
        {
            bool result;
            bool notFound = !FindNextRecord();
            if (!notFound)
            {
                // FindNextRecord leaves the match's start in count; it becomes current only here.
                index = this.count;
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
            // Minus twelve makes the first candidate position 0, because FindNextRecord adds
            // twelve before checking.
            index = -12;
        }

        public string ReadField1()
        {
            return sourceValues[index + 1];
        }

        public string ReadField2()
        {
            return sourceValues[index + 2];
        }

        public string ReadField3()
        {
            return sourceValues[index + 3];
        }

        public string ReadField4()
        {
            return sourceValues[index + 4];
        }

        public string ReadField5()
        {
            return sourceValues[index + 5];
        }

        public string ReadField6()
        {
            return sourceValues[index + 6];
        }

        public string ReadField7()
        {
            return sourceValues[index + 7];
        }

        public string ReadField8()
        {
            return sourceValues[index + 8];
        }

        public string ReadField9()
        {
            return sourceValues[index + 9];
        }

        public string ReadField10()
        {
            return sourceValues[index + 10];
        }

        public string ReadField11()
        {
            return sourceValues[index + 11];
        }

        private bool FindNextRecord()
        {
            if (sourceValues == null)
            {
                return false;
            }

            int position;
            // Example: with index 0, position 12 is tried first; if its value at 20 is not "true",
            // position 24 follows.
            for (int offset = 12; (position = index + offset) < sourceValues.Length; offset += 12)
            {
                // The match is case-sensitive, so "True" or a null value fails.
                if (includeAll || "true".Equals(sourceValues[position + 8]))
                {
                    this.count = position;
                    return true;
                }
            }
            return false;
        }
    }
}

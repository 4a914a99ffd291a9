using System;
using System.Collections;

namespace RssDataProvider
{
    partial class DriverPropertyCatalog : IEnumerator
    {
        /// <summary>
        /// Only the strongly typed field readers are supported; non-generic enumeration of records
        /// is refused.
        /// </summary>
        object IEnumerator.Current => throw new NotSupportedException();

        public bool MoveNext()
        {
            bool result;
            bool notFound = !FindNextRecord();
            if (!notFound)
            {
                // The match start is staged in count by FindNextRecord and becomes the current
                // record only on success, so a failed search leaves index unchanged.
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
            // Starting one record before zero means the first step of 12 in FindNextRecord lands
            // on position 0.
            index = -12;
        }

        public string ReadField1()
        {
            // Field 0 is the record start itself and has no reader here.
            string value = sourceValues[index + 1];
            return value;
        }

        public string ReadField2()
        {
            string value = sourceValues[index + 2];
            return value;
        }

        public string ReadField3()
        {
            string value = sourceValues[index + 3];
            return value;
        }

        public string ReadField4()
        {
            string value = sourceValues[index + 4];
            return value;
        }

        public string ReadField5()
        {
            string value = sourceValues[index + 5];
            return value;
        }

        public string ReadField6()
        {
            string value = sourceValues[index + 6];
            return value;
        }

        public string ReadField7()
        {
            string value = sourceValues[index + 7];
            return value;
        }

        public string ReadField8()
        {
            string value = sourceValues[index + 8];
            return value;
        }

        public string ReadField9()
        {
            string value = sourceValues[index + 9];
            return value;
        }

        public string ReadField10()
        {
            string value = sourceValues[index + 10];
            return value;
        }

        public string ReadField11()
        {
            string value = sourceValues[index + 11];
            return value;
        }

        private bool FindNextRecord()
        {
            if (sourceValues == null)
            {
                return false;
            }

            int position;
            // Records are 12 values wide; a trailing partial record still passes this bound, so
            // field reads past the array end would throw.
            for (int offset = 12; (position = index + offset) < sourceValues.Length; offset += 12)
            {
                // Field 8 is the flag; the literal comparison is case-sensitive and tolerates a
                // null value.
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

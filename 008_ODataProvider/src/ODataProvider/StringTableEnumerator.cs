/*
 * Holds only the fields of an enumerator over strings: five exposed string arrays, plus a private
 * entry array, current entry, position, count and finished flag.
 */
namespace ODataProvider {
    using System.Collections;
    internal partial class StringTableEnumerator : System.Collections.IEnumerator {
        /// <summary>
        /// Readonly fixes only which array each field refers to; the elements can still change.
        /// </summary>
        internal readonly string[] Keys;
        internal readonly string[] Values;
        internal readonly string[] Labels;
        internal readonly string[] Tags;
        internal readonly string[] Notes;
        private string currentEntry;
        private int position;
        private int count;
        private readonly string[] entries;
        private bool finished;
    }
}

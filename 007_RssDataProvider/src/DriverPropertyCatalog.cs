/*
 * Holds the state of a partial class that implements System.Collections.IEnumerator over strings:
 * five readonly string arrays, a cursor index, a count, the current value and a flag.
 */
namespace RssDataProvider {
    internal partial class DriverPropertyCatalog : System.Collections.IEnumerator {
        internal readonly string[] FirstSet;
        internal readonly string[] LastSet;
        internal readonly string[] KeySet;
        internal readonly string[] SourceSet;
        internal readonly string[] ExtraSet;
        private string currentValue;
        private int index;
        private int count;
        private readonly string[] sourceValues;
        private bool includeAll;
    }
}

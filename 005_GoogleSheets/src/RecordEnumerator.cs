namespace GoogleSheets
{
    internal partial class RecordEnumerator : System.Collections.IEnumerator
    {
        /// <summary>
        /// Readonly fixes these array references after construction, but their elements can still
        /// be changed in place.
        /// </summary>
        internal readonly string[] Sources;
        internal readonly string[] Targets;
        internal readonly string[] Prefixes;
        internal readonly string[] Suffixes;
        internal readonly string[] Categories;
        private string current;
        private int index;
        private int length;
        private readonly string[] items;
        private bool filterEnabled;

        /// <summary>The first value of the current row (its name; Column1... give the others).</summary>
        public object Current { get { return this.items[this.index]; } }
    }
}

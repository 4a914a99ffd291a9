/*
 * Declares the fields of a non-generic enumerator class: five readonly string arrays, a private
 * items array, and mutable current-item, position, length and started fields.
 */
namespace GoogleCalendarProvider {
    internal partial class ProviderSettingsCursor : System.Collections.IEnumerator {
        internal readonly string[] Words;
        internal readonly string[] Prefixes;
        internal readonly string[] Suffixes;
        internal readonly string[] Separators;
        internal readonly string[] Tokens;
        private string currentItem;
        private int position;
        private int length;
        /// <summary>
        /// Readonly fixes only the array reference, so its elements can still be changed.
        /// </summary>
        private readonly string[] items;
        private bool isStarted;
    }
}

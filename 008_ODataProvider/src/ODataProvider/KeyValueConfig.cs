/*
 * Stores a separator defaulting to "=" and empty text; nothing else.
 */
namespace ODataProvider {
    internal class KeyValueConfig {
        private string separator = "=";
        private string text = "";
        internal KeyValueConfig() {
        }
    }
}

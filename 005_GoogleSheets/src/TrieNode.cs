/*
 * Node holding an optional name, a string-to-int KeyIndexMap and a growable list of TrieEntry
 * items.
 */
namespace GoogleSheets
{
	internal sealed class TrieNode
	{
		public TrieNode(string name)
		{
			this.name = name;
		}

		private string name = null;

		private KeyIndexMap<string, int> childIndex = new KeyIndexMap<string, int>();

		private GrowableList<TrieEntry> entries = new GrowableList<TrieEntry>();
	}
}

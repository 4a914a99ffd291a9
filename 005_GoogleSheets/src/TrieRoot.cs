/*
 * Seeds a list of TrieNode objects with one unnamed node, registered under the empty string in a
 * string-to-int KeyIndexMap.
 */
namespace GoogleSheets
{
	internal class TrieRoot
	{
		public TrieRoot()
		{
			checked
			{
				this.nodeIndex.R(string.Empty, this.nodes.m());
				this.nodes.Add(new TrieNode(null));
			}
		}

		private KeyIndexMap<string, int> nodeIndex = new KeyIndexMap<string, int>();

		private GrowableList<TrieNode> nodes = new GrowableList<TrieNode>();
	}
}

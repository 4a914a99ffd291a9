/*
 * Plain record of an Index, Name and Type, starting as 0 or null.
 */
using System;

namespace GoogleSheets
{
	internal sealed class TrieEntry
	{
		public TrieEntry()
		{
		}

		public int Index = 0;

		public string Name = null;

		public string Type = null;
	}
}

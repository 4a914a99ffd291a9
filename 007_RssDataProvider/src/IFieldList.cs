/*
 * Declares an IItem list with indexed fetch, adding at either end, bulk append from another
 * IFieldList, and Clone, which returns the same interface type. It also has four int getters.
 */
using System.Collections;
using System.Collections.Generic;

namespace RssDataProvider
{
	internal interface IFieldList : System.Collections.Generic.IList<IItem>, System.Collections.Generic.ICollection<IItem>, System.Collections.Generic.IEnumerable<IItem>, System.Collections.IEnumerable {
		int CountItems();
		int GetDepthLevel();
		int GetCapacity();
		IItem FetchAt(int index);
		void Append(IItem item);
		void Prepend(IItem item);
		IFieldList Clone();
		int GetOrdinal();
		void AppendAll(IFieldList items);
	}
}

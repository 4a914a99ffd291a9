/*
 * Declares a list of IItem that is itself an IItem, so a list can sit inside another list. It adds
 * counting, indexed access, Push and comparison with another list returning an int.
 */
using System.Collections;
using System.Collections.Generic;

namespace RssDataProvider
{
	internal interface IExpressionList : System.Collections.Generic.IList<IItem>, System.Collections.Generic.ICollection<IItem>, System.Collections.Generic.IEnumerable<IItem>, System.Collections.IEnumerable, IItem {
		int CountMatches();
		IItem ValueAt(int index);
		void Push(IItem item);
		int Compare(IExpressionList other);
	}
}

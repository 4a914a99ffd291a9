/*
 * Extends IExpressionList with an emptiness check and WithFlag. WithFlag returns
 * IOrderedExpressionList again, so calls on the result can be chained.
 */
using System.Collections;
using System.Collections.Generic;

namespace RssDataProvider
{
	internal interface IOrderedExpressionList : IExpressionList, System.Collections.Generic.IList<IItem>, System.Collections.Generic.ICollection<IItem>, System.Collections.Generic.IEnumerable<IItem>, System.Collections.IEnumerable, IItem {
		bool IsEmpty();
		IOrderedExpressionList WithFlag(bool flag);
	}
}

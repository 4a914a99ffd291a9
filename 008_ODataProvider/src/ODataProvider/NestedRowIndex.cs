/*
 * Indexes evaluation contexts by nesting level, holding each row at most once per level. The row
 * key combines a row id and a source id. GetAllNodes flattens every level into one list.
 */
using System.Collections.Generic;
namespace ODataProvider
{
	internal class NestedRowIndex : Dictionary<int, Dictionary<int, EvalContext>>
	{
		public void AddNode(int level, EvalContext node)
		{
			// The source id is scaled by 10,000,000 and added to the row id, so row 5 of source 2
			// gets key 20000005.
			int key = node.GetRowId() + node.GetSourceId() * 10000000;
			Dictionary<int, EvalContext> dictionary;
			if (base.ContainsKey(level))
			{
				dictionary = base[level];
				if (dictionary.ContainsKey(key))
				{
					// A row already present at this level is ignored, so the first node added for
					// a key is the one kept.
					return;
				}
			}
			else
			{
				dictionary = new Dictionary<int, EvalContext>();
				base.Add(level, dictionary);
			}
			dictionary.Add(key, node);
		}

		/// <summary>
		/// Nodes come out level by level, in each dictionary's own enumeration order.
		/// </summary>
		public ValueList<EvalContext> GetAllNodes()
		{
			ValueList<EvalContext> nodes = new ValueList<EvalContext>();
			using (Dictionary<int, Dictionary<int, EvalContext>>.ValueCollection.Enumerator enumerator = this.Values.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					Dictionary<int, EvalContext> current = enumerator.Current;
					using (Dictionary<int, EvalContext>.ValueCollection.Enumerator enumerator2 = current.Values.GetEnumerator())
					{
						while (enumerator2.MoveNext())
						{
							EvalContext current2 = enumerator2.Current;
							nodes.Add(current2);
						}
					}
				}
			}
			return nodes;
		}
	}
}

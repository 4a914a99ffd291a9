/*
 * A row with a fixed number of value slots that also records the group key it belongs to and a
 * mark flag. The flag starts at whatever the constructor was given and can only be cleared
 * afterwards.
 */
using System.Collections;
using System.Collections.Generic;
using EvdeFen.Sql;
namespace ODataProvider
{
	internal class GroupedRow : RowBase, IGroupRow, EvalContext, IList<CriteriaValue>, ICollection<CriteriaValue>, IEnumerable<CriteriaValue>, IEnumerable
	{
		private bool marked;

		private IGroupKey owner;

		public GroupedRow(int size, bool isMarked, IGroupKey groupOwner) : base(size)
		{
			this.marked = isMarked;
			this.owner = groupOwner;
		}

		public bool IsMarked()
		{
			return this.marked;
		}

		/// <summary>
		/// Nothing here sets the mark again, so a cleared row stays unmarked.
		/// </summary>
		public void ClearMark()
		{
			this.marked = false;
		}

		public IGroupKey GetOwner()
		{
			return this.owner;
		}
	}
}

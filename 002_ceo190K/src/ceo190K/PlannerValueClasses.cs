/*
 * Defines a three-state constant type with two rules for combining such values, and list-valued
 * planner values whose items are visited in order by cursors. The lists match, compare, copy and
 * describe themselves item by item, and most owner-related flags are taken from the owner
 * expression. Fq pads the weight arrays to the list size, and Fz reads one entry per position from
 * them, so Fq should run before Fz whenever the arrays are shorter than the list.
 * ExpandingValueList can also yield rows through be, which takes true to start and then false for
 * each further row, with currentRow as the shared cursor.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace ceo190K
{
	internal class TruthValue : PlannerConstant
	{
		/// <summary>
		/// Returns K when either side equals K, P only when both sides equal P, and g otherwise.
		/// For example, (K, g) gives K, (P, g) gives g, and (P, P) gives P.
		/// </summary>
		public static TruthValue j(IPlannerValue left, IPlannerValue right)
		{
			TruthValue result;
			if (left.Equals(TruthValue.K) || right.Equals(TruthValue.K))
			{
				result = TruthValue.K;
			}
			else if (left.Equals(TruthValue.P) && right.Equals(TruthValue.P))
			{
				result = TruthValue.P;
			}
			else
			{
				result = TruthValue.g;
			}
			return result;
		}

		/// <summary>
		/// Mirror of j: returns K only when both sides equal K, P when either side equals P, and g
		/// otherwise. For example, (K, P) gives P and (K, g) gives g.
		/// </summary>
		public static TruthValue r(IPlannerValue left, IPlannerValue right)
		{
			TruthValue result;
			if (left.Equals(TruthValue.K) && right.Equals(TruthValue.K))
			{
				result = TruthValue.K;
			}
			else if (left.Equals(TruthValue.P) || right.Equals(TruthValue.P))
			{
				result = TruthValue.P;
			}
			else
			{
				result = TruthValue.g;
			}
			return result;
		}

		/// <summary>
		/// Creates the unset state used for g. Both constructors are private, so new instances come
		/// only from the static fields and from bF.
		/// </summary>
		private TruthValue() : base(null, null)
		{
		}

		private TruthValue(bool value) : base(value, value ? "true" : "false")
		{
		}

		public override string ToString()
		{
			// An instance with no value prints as PlannerConstant.Y rather than through the base
			// text.
			return (this.Fe() == null) ? PlannerConstant.Y.ToString() : base.ToString();
		}

		public override IPlannerValue bF()
		{
			// Always builds a new instance holding the same state, even when called on one of the
			// shared static fields.
			return (this.Fe() == null) ? new TruthValue() : new TruthValue((bool)this.Fe());
		}

		public override int GetHashCode()
		{
			// The three states get distinct hashes: -int.MaxValue when unset, int.MaxValue for
			// true and 0 for false.
			return (this.Fe() == null) ? -int.MaxValue : ((bool)this.Fe() ? int.MaxValue : 0);
		}

		public static TruthValue K = new TruthValue(true);

		public static TruthValue P = new TruthValue(false);

		public static TruthValue g = new TruthValue();
	}

	internal abstract class PlannerValueList : PlannerListBase, IPlannerElement, IPlannerExpression, IValueMatcher, IPlannerValueList, IList<IPlannerValue>, ICollection<IPlannerValue>, IEnumerable<IPlannerValue>, IEnumerable, IPlannerValue
	{
		public static ExpandingValueList Y(bool ignoreSize, string name, IPlannerExpression owner, int[] weights, int[] nullWeights)
		{
			return new ExpandingValueList(ignoreSize, name, owner, weights, nullWeights);
		}

		/// <summary>
		/// Each construction takes the next value of the static counter and hands it to the base
		/// constructor.
		/// </summary>
		protected PlannerValueList(string name, IPlannerExpression owner, bool ignoreSize, int[] weights, int[] nullWeights) : base(PlannerValueList.counter++)
		{
			this.owner = owner;
			this.ignoreSize = ignoreSize;
			this.name = name;
			this.weights = weights;
			this.nullWeights = nullWeights;
		}

		protected PlannerValueList(string name, IPlannerExpression owner) : this(name, owner, false, null, null)
		{
		}

		/// <summary>
		/// Returns the array unchanged when it already has at least Size() entries. Otherwise it
		/// builds a new array of Size() entries, copies what exists and fills the rest with 1. For
		/// example, {3} on a three-item list becomes {3, 1, 1}, and null becomes all ones.
		/// </summary>
		private int[] PadWithOnes(int[] values)
		{
			int[] result;
			if (values != null && values.Length >= this.Size())
			{
				result = values;
			}
			else
			{
				int[] array = new int[this.Size()];
				for (int i = 0; i < ((values != null) ? values.Length : 0); i++)
				{
					array[i] = values[i];
				}
				int j = (values != null) ? values.Length : 0;
				while (j < array.Length)
				{
					array[j] = 1;
					j++;
				}
				result = array;
			}
			return result;
		}

		protected bool x()
		{
			return this.ignoreSize;
		}

		protected int[] r()
		{
			return this.weights;
		}

		protected int[] I()
		{
			return this.nullWeights;
		}

		public void FU(object value)
		{
		}

		public bool Fy(object value)
		{
			bool result;
			// A null value never matches. Any other value matches when at least one item, taken as
			// an IValueMatcher, matches it.
			if (value == null)
			{
				result = false;
			}
			else
			{
				using (ICursor<IPlannerElement> itE = this.FF().GetCursor())
				{
					while (itE.MoveNext())
					{
						IPlannerElement ine = itE.Current;
						if (((IValueMatcher)ine).Fy(value))
						{
							return true;
						}
					}
				}
				result = false;
			}
			return result;
		}

		/// <summary>
		/// True as soon as any single value in the list matches under Fy(object).
		/// </summary>
		public bool Fy(SimpleList<object> values)
		{
			bool result;
			if (values == null)
			{
				result = false;
			}
			else
			{
				using (ICursor<object> itE = values.GetCursor())
				{
					while (itE.MoveNext())
					{
						if (this.Fy(itE.Current))
						{
							return true;
						}
					}
				}
				result = false;
			}
			return result;
		}

		public IPlannerExpression Fy()
		{
			return this.owner;
		}

		public virtual void tw(IPlannerElement oldItem, IPlannerElement newItem)
		{
			// A null oldItem appends newItem. Otherwise the item is found by reference, not by
			// Equals, and newItem is inserted at that same index. If nothing matches, the list is
			// left unchanged.
			if (oldItem == null)
			{
				this.Add(newItem);
			}
			else
			{
				int num = 0;
				using (ICursor<IPlannerValue> itE = this.GetCursor())
				{
					while (itE.MoveNext())
					{
						IPlannerValue item = itE.Current;
						if ((object)item == oldItem)
						{
							this.Remove(oldItem);
							this.Insert(num, newItem);
							break;
						}
						num++;
					}
				}
			}
		}

		/// <summary>
		/// True only when every item reports true, so an empty list gives true.
		/// </summary>
		public bool Fb()
		{
			using (ICursor<IPlannerValue> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					if (!((IPlannerExpression)itE.Current).Fb())
					{
						return false;
					}
				}
			}
			return true;
		}

		public bool Fh()
		{
			return false;
		}

		public bool Fq()
		{
			return false;
		}

		public bool Fn()
		{
			return false;
		}

		public bool Fl()
		{
			return false;
		}

		/// <summary>
		/// This and the next two flags come from the owner and are false when there is no owner.
		/// </summary>
		public bool Fw()
		{
			return this.Fy() != null && this.Fy().Fw();
		}

		public bool Fd()
		{
			return this.Fy() != null && this.Fy().Fd();
		}

		public virtual bool FM()
		{
			return this.Fy() != null && this.Fy().FM();
		}

		public virtual void FF(IPlannerRows rows)
		{
		}

		public void Fq(IPlannerPrepareContext context)
		{
			// Pads both arrays before the items are prepared, so Fz has a weight and a null weight
			// for every position.
			this.weights = this.PadWithOnes(this.weights);
			this.nullWeights = this.PadWithOnes(this.nullWeights);
			using (ICursor<IPlannerValue> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					IPlannerElement ine = (IPlannerElement)itE.Current;
					((IPlannerExpression)ine).Fq(context);
				}
			}
		}

		public IPlannerValue Fn(IPlannerCopyContext context)
		{
			// The deep copy has no owner, keeps this list's ignoreSize and the same weight array
			// instances, and holds each item's own Fn copy.
			IPlannerValueList inm = PlannerValueList.Y(this.ignoreSize, this.name, null, this.weights, this.nullWeights);
			using (ICursor<IPlannerValue> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					IPlannerElement ine = (IPlannerElement)itE.Current;
					IPlannerValue idr = ((IPlannerExpression)ine).Fn(context);
					inm.FR(idr);
				}
			}
			return inm;
		}

		public IPlannerValue Fl(IPlannerCopyContext context)
		{
			return this;
		}

		public IPlannerValue N(IPlannerCopyContext context)
		{
			// Unlike Fn, ignoreSize is reset to false, so the copy's Fz also compares lengths, and
			// each item is copied through Fl instead of Fn.
			IPlannerValueList inm = PlannerValueList.Y(false, this.name, null, this.weights, this.nullWeights);
			using (ICursor<IPlannerValue> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					IPlannerElement ine = (IPlannerElement)itE.Current;
					inm.FR(((IPlannerExpression)ine).Fl(context));
				}
			}
			return inm;
		}

		public void Fc(object value)
		{
		}

		public void Ft(object value)
		{
		}

		public bool Fc()
		{
			using (ICursor<IPlannerValue> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					if (!itE.Current.Fc())
					{
						return false;
					}
				}
			}
			return true;
		}

		public int Fi(IPlannerValue other)
		{
			// Orders by the difference of hash codes, and a null other always ranks as
			// int.MaxValue.
			return (other == null) ? int.MaxValue : (this.GetHashCode() - other.GetHashCode());
		}

		public int Fz(IPlannerValueList other)
		{
			int result;
			if (other == null)
			{
				result = int.MaxValue;
			}
			else if (this == other)
			{
				result = 0;
			}
			else
			{
				// Positions are read from both lists up to the shorter list's length.
				for (int i = 0; i < this.Size() && i < other.bc(); i++)
				{
					IPlannerValue idr = this.Get(i);
					IPlannerValue y = other.Get(i);
					int num = idr.Fi(y);
					if (num != 0)
					{
						// The first position that differs decides the result. It is scaled by that
						// position's weight, and again by the null weight if either item reports
						// Fc. For example, an item difference of 2, weight 3 and null weight 5
						// gives 30.
						num *= this.weights[i];
						if (y.Fc() || idr.Fc())
						{
							num *= this.nullWeights[i];
						}
						return num;
					}
				}
				// When all shared positions compare equal, ignoreSize makes the lists equal.
				// Otherwise a list of 4 against one of 2 gives 2.
				result = (this.ignoreSize ? 0 : (this.bc() - other.bc()));
			}
			return result;
		}

		public int Ft()
		{
			return PlannerTypeTable.vv.L.G();
		}

		public int Fi()
		{
			return -99;
		}

		public SimpleList<IPlannerElement> FF()
		{
			// Builds a new list each call, so changing the result does not change this list.
			SimpleList<IPlannerElement> inb = new SimpleList<IPlannerElement>();
			using (ICursor<IPlannerValue> itE = this.GetCursor())
			{
				while (itE.MoveNext())
				{
					inb.Add((IPlannerElement)itE.Current);
				}
			}
			return inb;
		}

		public string Fg()
		{
			return null;
		}

		public string Fa()
		{
			return null;
		}

		public int Fs()
		{
			return this.position;
		}

		public void Fh(int value)
		{
			this.position = value;
		}

		public void Fb(int value)
		{
		}

		public int FX()
		{
			return int.MaxValue;
		}

		public EvdeFen.Sql.ColumnInfo td(int ordinal, int index)
		{
			EvdeFen.Sql.ColumnInfo result;
			// An index inside the list returns that item's own column info (requested with index
			// 0). Any other index describes the whole list, using its name and Size().
			if (index >= 0 && index < this.Size())
			{
				result = ((IPlannerElement)this.Get(index)).td(ordinal, 0);
			}
			else
			{
				string text = this.Fa();
				if (text == null)
				{
					text = "";
				}
				result = new EvdeFen.Sql.MetaInfo(ordinal, "", "", text, text, this.FU(), this.Fg(), 13, 0, this.Size(), 0, 0, false, false, false, true, true, false, false, null, null, null);
			}
			return result;
		}

		public string FU()
		{
			return this.name;
		}

		public IPlannerExpression[] FJ()
		{
			SimpleList<IPlannerExpression> inb = new SimpleList<IPlannerExpression>();
			using (ICursor<IPlannerElement> itE = this.FF().GetCursor())
			{
				while (itE.MoveNext())
				{
					IPlannerElement ine = itE.Current;
					// Flattens the FJ arrays of all items, in item order, into one array.
					foreach (IPlannerExpression item in ine.FJ())
					{
						inb.Add(item);
					}
				}
			}
			return inb.ToArray(typeof(IPlannerExpression));
		}

		public bool Fw(IPlannerExpression other)
		{
			// Needs the names to be equal ignoring case and the PlannerValueEquality check to
			// pass.
			return AL.EqualsIgnoreCase(this.FU(), other.FU()) && PlannerValueEquality.j(this, other);
		}

		public void Fd(IPlannerValue value)
		{
		}

		public IPlannerValue FP()
		{
			return null;
		}

		public bool FR()
		{
			return false;
		}

		public bool Fv()
		{
			return false;
		}

		/// <summary>
		/// Replaces both arrays without padding; padding happens only in Fq.
		/// </summary>
		public void r(int[] weights, int[] nullWeights)
		{
			this.weights = weights;
			this.nullWeights = nullWeights;
		}

		public virtual void bO(IPlannerRows rows)
		{
		}

		private IPlannerExpression owner;

		private bool ignoreSize;

		private string name;

		private int[] weights;

		private int[] nullWeights;

		/// <summary>
		/// Holds -1 until Fh assigns a position.
		/// </summary>
		private int position = -1;

		private static int counter = 0;
	}

	internal sealed class FunctionValueList : PlannerValueList
	{
		public FunctionValueList(string name, IPlannerExpression owner) : base(name, owner)
		{
		}

		public static string y = "VALUEOFFUNC";
	}

	internal sealed class SimpleValueList : PlannerValueList
	{
		public SimpleValueList(string name, IPlannerExpression owner) : base(name, owner)
		{
		}
	}

	internal class ExpandingValueList : PlannerValueList, IPlannerRow, IPlannerValueList, IList<IPlannerValue>, ICollection<IPlannerValue>, IEnumerable<IPlannerValue>, IEnumerable, IPlannerValue
	{
		public ExpandingValueList(bool ignoreSize, string name, IPlannerExpression owner, int[] weights, int[] nullWeights) : base(name, owner, ignoreSize, weights, nullWeights)
		{
		}

		protected ExpandingValueList(string name, IPlannerExpression owner) : base(name, owner)
		{
		}

		public override void FR(IPlannerValue item)
		{
			base.FR(item);
			if (item is IExpandingValue)
			{
				// Adding an IExpandingValue item marks the list as expanding, and the row count becomes the
				// largest hk value among such items, so shorter items are asked for rows past
				// their own count.
				this.expands = true;
				int num = ((IExpandingValue)item).hk();
				if (this.rowCount < num)
				{
					this.rowCount = num;
				}
			}
		}

		public override void tw(IPlannerElement oldItem, IPlannerElement newItem)
		{
			base.tw(oldItem, newItem);
			// A replacement that is IExpandingElement also switches the list to expanding; expansion is never
			// switched off here.
			this.expands = (this.expands || newItem is IExpandingElement);
		}

		public override bool FM()
		{
			// Unlike the base class, this ignores the owner and reports only this list's own
			// expands flag.
			return this.expands;
		}

		public IPlannerRow be(bool restart)
		{
			// A list that does not expand is a single row: itself on restart, then null.
			if (!this.FM())
			{
				return restart ? this : null;
			}
			if (restart)
			{
				this.currentRow = 0;
			}
			if (this.currentRow >= this.rowCount)
			{
				return null;
			}
			// With more than one row, each row is built in a fresh list with the same settings.
			// With a single row, the list itself is returned, and its items are not replaced.
			bool flag = this.rowCount > 1;
			ExpandingValueList iny = flag ? PlannerValueList.Y(this.x(), this.FU(), this.Fy(), this.r(), this.I()) : this;
			ExpandingValueList result;
			do
			{
				result = iny;
				if (flag)
				{
					result.Clear();
				}
				using (ICursor<IPlannerValue> itE = this.GetCursor())
				{
					while (itE.MoveNext())
					{
						IPlannerValue idr = itE.Current;
						IPlannerValue idr2 = idr;
						if (idr is IExpandingValue)
						{
							IExpandingValue ica = (IExpandingValue)idr;
							// Each expanding item gives its value for the current row. If hz()
							// then holds, the row is dropped and the loop moves on. For example,
							// with rowCount 3, if row 1 is dropped the second call returns row 2,
							// and the next call returns null.
							idr2 = ica.hw(this.currentRow);
							if (ica.hz())
							{
								result = null;
								break;
							}
						}
						if (flag)
						{
							result.FR(idr2);
						}
					}
				}
				this.currentRow++;
			}
			while (this.currentRow < this.rowCount && result == null);
			return result;
		}

		public override void bO(IPlannerRows rows)
		{
			// A row is passed to rows.hy(...).hd() once, as soon as any of its expanding values
			// reports hz(), and the remaining values of that row are not checked.
			if (rows != null && this.FM())
			{
				using (IEnumerator<IPlannerRow> enumerator = rows.hn().GetEnumerator())
				{
					while (enumerator.MoveNext())
					{
						IPlannerRow inh = enumerator.Current;
						using (IEnumerator<IPlannerValue> enumerator2 = inh.GetEnumerator())
						{
							while (enumerator2.MoveNext())
							{
								IPlannerValue idr = enumerator2.Current;
								if (idr is IExpandingValue && ((IExpandingValue)idr).hz())
								{
									rows.hy(inh).hd();
									break;
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Set by FR or tw once an expanding item is added, and never cleared.
		/// </summary>
		private bool expands;

		/// <summary>
		/// The largest hk() among the added expanding items; be yields rows 0 to rowCount - 1.
		/// </summary>
		private int rowCount = 0;

		/// <summary>
		/// The next row index for be. It is reset only when restart is true.
		/// </summary>
		private int currentRow = 0;
	}
}

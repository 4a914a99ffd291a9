/*
 * Computes medians of lists of CriteriaValue without fully sorting large inputs. SelectNth finds
 * the value at a given zero-based rank by partitioning around a pivot. The pivot comes from
 * PivotMedian, a median of medians over groups of nine, which calls SelectMedian and so recurses
 * back into SelectNth. ComputeScaledMedian is the public entry point and converts its result to
 * decimal or double.
 */
using System;
using System.Collections.Generic;
using System.Resources;
namespace ODataProvider
{
	internal class MedianCalculator
	{
		public sealed class ValueComparer : IComparer<CriteriaValue>
		{
			public int Compare(CriteriaValue a, CriteriaValue c)
			{
				return a.CompareTo(c);
			}
		}

		/// <summary>
		/// The group size used by Partition, and also the cut-off below which PivotMedian simply
		/// sorts the list.
		/// </summary>
		private static int groupSize = 9;

		private MedianCalculator.ValueComparer comparer = new MedianCalculator.ValueComparer();

		/// <summary>
		/// Sorts an array copy of the values and takes the middle element. For an even count it
		/// averages the two middle elements, so [1,2,3,4] gives array[1]=2 and array[2]=3, and the
		/// result is (2+3)/2.
		/// </summary>
		private CriteriaValue SortedMedian(ValueList<CriteriaValue> values)
		{
			int num = values.Size();
			CriteriaValue[] array = values.ToArray(typeof(CriteriaValue));
			Array.Sort<CriteriaValue>(array, this.comparer);
			CriteriaValue upper = array[num / 2];
			CriteriaValue result;
			if (num % 2 == 1)
			{
				result = upper;
			}
			else
			{
				CriteriaValue lower = array[num / 2 - 1];
				result = ValueMath.Divide(ValueMath.Add(lower, upper), 2L);
			}
			return result;
		}

		/// <summary>
		/// Picks a pivot for SelectNth. Fewer than nine values are sorted directly. Otherwise the
		/// median of each group of nine is collected, so 20 values give groups of 9, 9 and 2, which
		/// yields three medians, and the median of those is taken.
		/// </summary>
		private CriteriaValue PivotMedian(ValueList<CriteriaValue> values)
		{
			int num = values.Size();
			CriteriaValue result;
			if (num < MedianCalculator.groupSize)
			{
				result = this.SortedMedian(values);
			}
			else
			{
				ValueList<ValueList<CriteriaValue>> groups = this.Partition(values, MedianCalculator.groupSize);
				ValueList<CriteriaValue> medians = new ValueList<CriteriaValue>();
				using (ColumnEnumerator<ValueList<CriteriaValue>> enumerator = groups.Enumerate())
				{
					while (enumerator.MoveNext())
					{
						ValueList<CriteriaValue> current = enumerator.Current;
						medians.Add(this.SortedMedian(current));
					}
				}
				result = this.SelectMedian(medians);
			}
			return result;
		}

		/// <summary>
		/// Splits the values into consecutive runs of the given size. Only the last run can be
		/// shorter, so 20 values with size 9 give runs of 9, 9 and 2.
		/// </summary>
		private ValueList<ValueList<CriteriaValue>> Partition(ValueList<CriteriaValue> values, int size)
		{
			ValueList<ValueList<CriteriaValue>> groups = new ValueList<ValueList<CriteriaValue>>();
			for (int i = 0; i < values.Size(); i += size)
			{
				ValueList<CriteriaValue> group = new ValueList<CriteriaValue>();
				for (int j = 0; j < size; j++)
				{
					int num = i + j;
					if (num < values.Size())
					{
						group.Add(values.Get(num));
					}
				}
				groups.Add(group);
			}
			return groups;
		}

		/// <summary>
		/// Quickselect: the values are split into lower, equal and higher lists around the pivot,
		/// and the search recurses only into the list that holds the requested rank.
		/// </summary>
		private CriteriaValue SelectNth(ValueList<CriteriaValue> values, int index)
		{
			CriteriaValue result;
			if (values.Size() == 1)
			{
				result = values.Get(0);
			}
			else
			{
				CriteriaValue pivot = this.PivotMedian(values);
				ValueList<CriteriaValue> lower = new ValueList<CriteriaValue>();
				ValueList<CriteriaValue> higher = new ValueList<CriteriaValue>();
				ValueList<CriteriaValue> equal = new ValueList<CriteriaValue>();
				using (ColumnEnumerator<CriteriaValue> enumerator = values.Enumerate())
				{
					while (enumerator.MoveNext())
					{
						CriteriaValue current = enumerator.Current;
						int num = current.CompareTo(pivot);
						if (num < 0)
						{
							lower.Add(current);
						}
						else
						{
							if (num > 0)
							{
								higher.Add(current);
							}
							else
							{
								equal.Add(current);
							}
						}
					}
				}
				// For example, with 3 lower and 2 equal values, index 4 falls in the equal block
				// and returns the pivot value. Index 6 continues in the higher list at rank
				// 6-3-2=1.
				int num2 = lower.Size();
				if (index < num2)
				{
					result = this.SelectNth(lower, index);
				}
				else
				{
					int num3 = equal.Size();
					if (index < num2 + num3)
					{
						result = equal.Get(0);
					}
					else
					{
						result = this.SelectNth(higher, index - num2 - num3);
					}
				}
			}
			return result;
		}

		private static CriteriaValue Coerce(CriteriaValue value, int dataType)
		{
			// Adding the value to zero converts it to decimal when the data type is decimal, and to
			// double otherwise.
			return ValueMath.Add(new EvaluatedResult((dataType == EvdeFen.Sql.ColumnInfo.DATA_TYPE_DECIMAL) ? (object)0m : (object)0d), value);
		}

		/// <summary>
		/// Median by selection rather than sorting. An odd count takes the element at rank n/2, and
		/// an even count averages ranks n/2-1 and n/2.
		/// </summary>
		private CriteriaValue SelectMedian(ValueList<CriteriaValue> values)
		{
			int num = values.Size();
			CriteriaValue result = this.SelectNth(values, num / 2);
			CriteriaValue result2;
			if (num % 2 == 1)
			{
				result2 = result;
			}
			else
			{
				CriteriaValue lower = this.SelectNth(values, num / 2 - 1);
				CriteriaValue average = ValueMath.Divide(ValueMath.Add(lower, result), 2L);
				result2 = average;
			}
			return result2;
		}

		/// <summary>
		/// Works like SelectMedian, but both middle values are coerced before they are added, so
		/// the average is taken on decimal or double values. The quotient is coerced again so the
		/// result has the same type as the inputs to the division.
		/// </summary>
		public CriteriaValue ComputeScaledMedian(ValueList<CriteriaValue> values, int dataType)
		{
			int num = values.Size();
			CriteriaValue result = this.SelectNth(values, num / 2);
			result = MedianCalculator.Coerce(result, dataType);
			CriteriaValue result3;
			if (num % 2 == 1)
			{
				result3 = result;
			}
			else
			{
				CriteriaValue lower = this.SelectNth(values, num / 2 - 1);
				lower = MedianCalculator.Coerce(lower, dataType);
				CriteriaValue result2 = ValueMath.Divide(ValueMath.Add(lower, result), 2L);
				result2 = MedianCalculator.Coerce(result2, dataType);
				result3 = result2;
			}
			return result3;
		}
	}
}

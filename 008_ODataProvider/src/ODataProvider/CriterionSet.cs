/*
 * Holds a list of criteria treated as alternatives and combines such sets. And pairs every
 * criterion of one set with every criterion of the other, while Or merges pairs where Criterion.Or
 * allows it. AndAll negates the whole set by De Morgan's rule, negating each criterion and joining
 * the results with AND. OrAll folds the list into one combined criterion, which IsUnknown, IsFalse
 * and IsExact read, so OrAll must run before those three.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	internal class CriterionSet
	{
		public CriterionSet(ValueList<Criterion> conditions)
		{
			this.criteria = conditions;
		}

		public CriterionSet(bool isOr, String condition, bool? knownResult)
			: this(new Criterion(isOr, condition, knownResult, false))
		{
		}

		private CriterionSet(Criterion condition)
		{
			this.criteria = new ValueList<Criterion>();
			this.criteria.Add(condition);
		}

		public CriterionSet And(CriterionSet other)
		{
			ValueList<Criterion> combined = new ValueList<Criterion>();
			// Cross product: sets of 2 and 3 criteria yield 6 conjunctions, one per pair.
			using (ItemEnumerator<Criterion> outer = this.criteria.b())
			{
				while (outer.MoveNext())
				{
					Criterion left = outer.Current;
					using (ItemEnumerator<Criterion> inner = other.criteria.b())
					{
						while (inner.MoveNext())
						{
							Criterion right = inner.Current;
							Criterion joined = left.And(right);
							combined.Add(joined);
						}
					}
				}
			}
			return new CriterionSet(combined);
		}

		public CriterionSet Or(CriterionSet other)
		{
			// The HashSet drops duplicates by reference. These occur when Or returns an operand
			// unchanged, or when a restricted operand is added for several pairs. Its enumeration
			// order is not guaranteed, so the order of the resulting list may vary.
			HashSet<Criterion> hashSet = new HashSet<Criterion>();
			using (ItemEnumerator<Criterion> outer = this.criteria.b())
			{
				while (outer.MoveNext())
				{
					Criterion left = outer.Current;
					using (ItemEnumerator<Criterion> inner = other.criteria.b())
					{
						while (inner.MoveNext())
						{
							Criterion right = inner.Current;
							Criterion joined = left.Or(right, false);
							if (joined == null)
							{
								// A refused OR keeps both sides as separate alternatives instead
								// of one joined criterion.
								hashSet.Add(left);
								hashSet.Add(right);
							}
							else
							{
								hashSet.Add(joined);
							}
						}
					}
				}
			}
			ValueList<Criterion> list = new ValueList<Criterion>();
			foreach (Criterion criterion in hashSet)
			{
				list.Add(criterion);
			}
			return new CriterionSet(list);
		}

		public CriterionSet AndAll()
		{
			// Not negates each criterion in place, so this set's own criteria are changed by the
			// call.
			Criterion result = this.criteria.Cy(0).Not();
			int index = 1;
			while (index < this.criteria.G())
			{
				result = result.And(this.criteria.Cy(index).Not());
				index++;
			}
			return new CriterionSet(result);
		}

		public void OrAll()
		{
			Criterion result = this.criteria.Cy(0);
			int index = 1;
			while (index < this.criteria.G())
			{
				// Forced, so a restricted operand can't make Or return null here.
				result = result.Or(this.criteria.Cy(index), true);
				index++;
			}
			this.combined = result;
		}

		public bool IsUnknown()
		{
			// combined is set only by OrAll; before that it is null and these three calls fail on
			// it.
			return this.combined.IsUnknown();
		}

		public bool IsFalse()
		{
			return this.combined.IsFalse();
		}

		public bool IsExact()
		{
			return this.combined.IsExact();
		}

		public bool HasMultiple()
		{
			return this.criteria.G() > 1;
		}

		public ValueList<Criterion> GetCriteria()
		{
			return this.criteria;
		}

		private ValueList<Criterion> criteria;

		private Criterion combined;
	}
}

/*
 * Models one SQL filter condition as text plus a three-valued known result (true, false or
 * unknown), with flags for exactness and restriction. And and Or build new criteria whose text
 * wraps both operands in parentheses and whose result follows three-valued logic. When one side is
 * known true (for And) or known false (for Or) and the other is unknown, they return the unknown
 * operand itself. Not rewrites the instance in place.
 */
using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	internal class Criterion
	{
		public Criterion(bool exact, string text, bool? value, bool restricted)
		{
			this.exact = exact;
			this.text = text;
			if (TextHelper.IsNullOrEmpty(this.text))
			{
				// When TextHelper.IsNullOrEmpty accepts the text, it becomes the always-true
				// condition 1=1, so And and Or never produce an empty operand such as "( AND x)".
				this.text = "1=1";
			}
			this.value = value;
			this.restricted = restricted;
		}

		public bool? GetValue()
		{
			return this.value;
		}

		public string GetText()
		{
			return this.text;
		}

		public bool IsExact()
		{
			return this.exact;
		}

		public bool IsUnknown()
		{
			return !this.value.HasValue;
		}

		public bool IsFalse()
		{
			return this.value.HasValue && this.value.Equals(false);
		}

		public bool IsTrue()
		{
			return this.value.HasValue && this.value.Equals(true);
		}

		public Criterion And(Criterion other)
		{
			// Stays null (unknown) when no side decides the result, e.g. unknown AND unknown.
			bool? result = default(bool?);
			if (this.IsTrue())
			{
				if (other.IsUnknown())
				{
					// TRUE AND unknown equals the unknown side, so that operand is returned
					// unchanged, keeping its own text without the redundant conjunct.
					return other;
				}
				result = other.value;
			}
			else if (other.IsTrue())
			{
				if (this.IsUnknown())
				{
					return this;
				}
				result = this.value;
			}
			else if (this.IsFalse() || other.IsFalse())
			{
				result = new bool?(false);
			}
			// The result is exact only if both sides are, and restricted if either side is.
			bool exactResult = this.IsExact() && other.IsExact();
			bool restrictedResult = this.restricted || other.restricted;
			string[] array = new string[5];
			array[0] = "(";
			array[1] = this.GetText();
			array[2] = " AND ";
			array[3] = other.GetText();
			array[4] = ")";
			return new Criterion(exactResult, string.Concat(array), result, restrictedResult);
		}

		public Criterion Or(Criterion other, bool force)
		{
			// Unless forced, OR with a restricted criterion is refused by returning null;
			// CriterionSet.Or then keeps both operands as separate alternatives.
			if (!force)
			{
				if (this.restricted || other.restricted)
				{
					return null;
				}
			}
			bool? result = default(bool?);
			if (this.IsFalse())
			{
				if (other.IsUnknown())
				{
					return other;
				}
				result = other.GetValue();
			}
			else if (other.IsFalse())
			{
				if (this.IsUnknown())
				{
					return this;
				}
				result = this.GetValue();
			}
			else if (this.IsTrue() || other.IsTrue())
			{
				result = new bool?(true);
			}
			bool exactResult = this.IsExact() && other.IsExact();
			string[] array = new string[5];
			array[0] = "(";
			array[1] = this.GetText();
			array[2] = " OR ";
			array[3] = other.GetText();
			array[4] = ")";
			// An OR result is never restricted, whatever its operands were.
			return new Criterion(exactResult, string.Concat(array), result, false);
		}

		public Criterion Not()
		{
			string negated;
			negated = ((this.text != null) ? ("NOT (" + this.text + ")") : null);
			// Not changes this instance and returns it, so every holder of the reference sees the
			// negated text and value; an unknown value stays unknown.
			this.text = negated;
			if (!this.IsTrue())
			{
				if (this.IsFalse())
				{
					this.value = new bool?(true);
				}
			}
			else
			{
				this.value = new bool?(false);
			}
			return this;
		}

		private string text;

		private bool? value;

		private bool exact;

		private bool restricted;
	}
}

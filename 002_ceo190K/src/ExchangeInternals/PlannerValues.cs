using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>A value of the query planner: whether it is null (Fc) and how it compares with another (Fi).</summary>
	internal interface IPlannerValue {
		bool Fc();
		int Fi(IPlannerValue other);
	}

	/// <summary>A planner element that gives its column (td) and the expressions it holds (FJ).</summary>
	internal interface IPlannerElement : IPlannerValue {
		ColumnInfo td(int ordinal, int index);
		IPlannerExpression[] FJ();
	}

	/// <summary>
	/// A planner expression: whether it can be evaluated (Fb), prepared in a context (Fq), copied
	/// (Fn) or reduced (Fl) in one, whether its owner is a where (Fw), a distinct (Fd) or expands
	/// (FM) part, and its name (FU).
	/// </summary>
	internal interface IPlannerExpression {
		bool Fb();
		void Fq(IPlannerPrepareContext context);
		IPlannerValue Fn(IPlannerCopyContext context);
		IPlannerValue Fl(IPlannerCopyContext context);
		bool Fw();
		bool Fd();
		bool FM();
		string FU();
	}

	/// <summary>Whether an element stands for a value.</summary>
	internal interface IValueMatcher {
		bool Fy(object value);
	}

	/// <summary>A list of values: FR adds, Get reads one, bc counts.</summary>
	internal interface IPlannerValueList : IPlannerValue {
		void FR(IPlannerValue item);
		IPlannerValue Get(int index);
		int bc();
	}

	/// <summary>A row of values.</summary>
	internal interface IPlannerRow : IEnumerable<IPlannerValue> {
	}

	/// <summary>The rows of a result: hn lists them, hy selects one, hd drops the selected.</summary>
	internal interface IPlannerRows {
		IEnumerable<IPlannerRow> hn();
		IPlannerRows hy(IPlannerRow row);
		void hd();
	}

	/// <summary>A value that expands into rows: hk of them, hw gives the one of a row, hz says that row is dropped.</summary>
	internal interface IExpandingValue {
		int hk();
		IPlannerValue hw(int row);
		bool hz();
	}

	/// <summary>An element that makes its list expand.</summary>
	internal interface IExpandingElement {
	}

	/// <summary>The context a planner expression is copied or reduced in.</summary>
	internal interface IPlannerCopyContext {
	}

	/// <summary>The context a planner expression is prepared in.</summary>
	internal interface IPlannerPrepareContext {
	}

	/// <summary>
	/// A constant of the planner: its value (Fe) and text; it is null when its value is; two
	/// constants compare by value. Y is the unknown (null) constant.
	/// </summary>
	internal class PlannerConstant : IPlannerValue {
		private readonly object value;
		private readonly string text;

		public PlannerConstant(object value, string text) {
			this.value = value;
			this.text = text;
		}

		public static readonly PlannerConstant Y = new PlannerConstant(null, "NULL");

		public object Fe() { return value; }

		public virtual IPlannerValue bF() { return new PlannerConstant(value, text); }

		public bool Fc() { return value == null; }

		public int Fi(IPlannerValue other) {
			PlannerConstant constant = other as PlannerConstant;
			if (constant == null) {
				return other == null ? int.MaxValue : GetHashCode() - other.GetHashCode();
			}
			if (value == null || constant.value == null) {
				return (value == null ? 0 : 1) - (constant.value == null ? 0 : 1);
			}
			IComparable comparable = value as IComparable;
			return comparable != null && value.GetType() == constant.value.GetType() ? comparable.CompareTo(constant.value) : string.CompareOrdinal(ToString(), constant.ToString());
		}

		public override string ToString() { return text ?? Convert.ToString(value); }
	}

	/// <summary>The list base of the planner's value lists: its id, FR adds a value, bc counts.</summary>
	internal class PlannerListBase : SimpleList<IPlannerValue> {
		protected readonly int id;

		public PlannerListBase(int id) { this.id = id; }

		public virtual void FR(IPlannerValue item) { Add(item); }

		public int bc() { return Count; }
	}

	/// <summary>The planner's type table: vv the value kinds, L the list kind, whose data type G gives (13, as a list column is typed).</summary>
	internal sealed class PlannerTypeTable {
		public static readonly PlannerTypeTable vv = new PlannerTypeTable();
		public readonly PlannerDataType L = new PlannerDataType(13);
	}

	internal sealed class PlannerDataType {
		private readonly int code;
		public PlannerDataType(int code) { this.code = code; }
		public int G() { return code; }
	}

	/// <summary>Whether two expressions hold the same values (lists: the same count, each pair comparing equal).</summary>
	internal static class PlannerValueEquality {
		public static bool j(IPlannerExpression first, IPlannerExpression second) {
			IPlannerValueList a = first as IPlannerValueList;
			IPlannerValueList b = second as IPlannerValueList;
			if (a == null || b == null) {
				return ReferenceEquals(first, second);
			}
			if (a.bc() != b.bc()) {
				return false;
			}
			for (int i = 0; i < a.bc(); i++) {
				if (a.Get(i).Fi(b.Get(i)) != 0) {
					return false;
				}
			}
			return true;
		}
	}
}

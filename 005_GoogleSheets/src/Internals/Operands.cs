using System;
using System.Collections.Generic;
using System.Globalization;

namespace GoogleSheets {
	/// <summary>
	/// A value of the expression library (ValueOperand, ConstantValue, the aggregate states, the
	/// computed columns): its value, whether it is null and the code of its data type.
	/// </summary>
	internal interface IOperand {
		object GetValue();
		bool IsNull();
		int GetDataTypeCode();
	}

	/// <summary>The operands of one row or window (ExpressionSet): the aggregate states stand at their index.</summary>
	internal interface IOperandList : IEnumerable<IOperand> {
		int Count { get; }
		IOperand ItemAt(int index);
		int GetHash();
	}

	/// <summary>A column that an expression reads from (a source column or another expression).</summary>
	internal interface IColumnSource {
		EvdeFen.Sql.ColumnInfo GetColumnInfo(int index, int mode);
		string GetTextName();
	}

	/// <summary>A column expression of a select list (ColumnExpressionBase and its subclasses).</summary>
	internal interface IColumnExpression {
		ExpressionList<IColumnSource> GetSources();
		bool MatchesExpression(IColumnExpression other);
		string GetAlias();
		bool IsResolved();
		void Prepare(IParameterSink sink);
		IOperand GetOperand(IOperandList operands);
		IOperand Finish(IOperandList operands);
		bool IsNullable();
		bool IsStatic();
		bool IsDistinct();
		bool IsAggregating();
		bool IsOrdered();
		bool IsDescending();
		bool IsSorted();
	}

	/// <summary>Marks a node of a column expression tree.</summary>
	internal interface IExpressionNode {
	}

	/// <summary>Marks an aggregate function column (AggregateColumn).</summary>
	internal interface IAggregateFunction {
	}

	/// <summary>What a column expression's parameters are prepared into (handed on to the sources).</summary>
	internal interface IParameterSink {
	}

	/// <summary>The query a column expression is bound to.</summary>
	internal interface IQueryContext {
	}

	/// <summary>The names of the aggregate functions that AggregateColumn takes.</summary>
	internal static class AggregateNames {
		public const string Count = "COUNT";
		public const string CountBig = "COUNT_BIG";
		public const string Avg = "AVG";
		public const string Var = "VAR";
		public const string VarP = "VARP";
		public const string StDev = "STDEV";
		public const string StDevP = "STDEVP";
		public const string Min = "MIN";
		public const string Max = "MAX";
		public const string Sum = "SUM";
		public const string FirstValue = "FIRST_VALUE";
	}

	/// <summary>
	/// The value of an operand and the arithmetic on operands: numbers are added, subtracted and
	/// divided in the widest type of the two (decimal, else double, else long), compared as numbers,
	/// anything else as text.
	/// </summary>
	internal class OperandOps : IOperand {
		/// <summary>The data type codes of operand values (the engine's ColumnInfo data types).</summary>
		internal sealed class DataType {
			public static readonly DataType Byte = new DataType(EvdeFen.Sql.ColumnInfo.DATA_TYPE_TINYINT);
			public static readonly DataType Short = new DataType(EvdeFen.Sql.ColumnInfo.DATA_TYPE_SMALLINT);
			public static readonly DataType Int = new DataType(EvdeFen.Sql.ColumnInfo.DATA_TYPE_INTEGER);
			public static readonly DataType Long = new DataType(EvdeFen.Sql.ColumnInfo.DATA_TYPE_BIGINT);
			public static readonly DataType Float = new DataType(EvdeFen.Sql.ColumnInfo.DATA_TYPE_FLOAT);
			public static readonly DataType Double = new DataType(EvdeFen.Sql.ColumnInfo.DATA_TYPE_DOUBLE);
			public static readonly DataType Decimal = new DataType(EvdeFen.Sql.ColumnInfo.DATA_TYPE_DECIMAL);
			private readonly int code;
			private DataType(int code) { this.code = code; }
			public int GetCode() { return code; }
		}

		private object value;

		public OperandOps(object value) { this.value = value is IOperand ? ((IOperand)value).GetValue() : value; }

		public object GetValue() { return value; }
		public bool IsNull() { return value == null; }

		/// <summary>Sets the value (the value of an operand when given one).</summary>
		public virtual void ReadOnlySet(object value) { this.value = value is IOperand ? ((IOperand)value).GetValue() : value; }
		public virtual void SetValue(object value) { ReadOnlySet(value); }

		/// <summary>The data type code the operand was given; -99 when none.</summary>
		public virtual int ReadValue() { return -99; }

		/// <summary>The given data type code, else the code of the value's type.</summary>
		public int GetDataTypeCode() {
			int code = ReadValue();
			if (code != -99) return code;
			if (value is byte) return DataType.Byte.GetCode();
			if (value is short) return DataType.Short.GetCode();
			if (value is int) return DataType.Int.GetCode();
			if (value is long) return DataType.Long.GetCode();
			if (value is float) return DataType.Float.GetCode();
			if (value is double) return DataType.Double.GetCode();
			if (value is decimal) return DataType.Decimal.GetCode();
			if (value is bool) return EvdeFen.Sql.ColumnInfo.DATA_TYPE_BOOLEAN;
			if (value is DateTime) return EvdeFen.Sql.ColumnInfo.DATA_TYPE_TIMESTAMP;
			return value == null ? -99 : EvdeFen.Sql.ColumnInfo.DATA_TYPE_VARCHAR;
		}

		/// <summary>Orders two operands: numbers by value, others as text; null first.</summary>
		public int CompareTo(IOperand other) {
			object a = value, b = other == null ? null : other.GetValue();
			if (a == null || b == null) return a == null ? (b == null ? 0 : -1) : 1;
			if (IsNumber(a) && IsNumber(b)) {
				if (a is double || a is float || b is double || b is float) return Convert.ToDouble(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(b, CultureInfo.InvariantCulture));
				return Convert.ToDecimal(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(b, CultureInfo.InvariantCulture));
			}
			if (a.GetType() == b.GetType() && a is IComparable) return ((IComparable)a).CompareTo(b);
			return string.CompareOrdinal(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture));
		}

		public override string ToString() { return value == null ? "<null>" : Convert.ToString(value, CultureInfo.InvariantCulture); }

		private static bool IsNumber(object v) { return v is byte || v is short || v is int || v is long || v is float || v is double || v is decimal; }

		private static IOperand Arithmetic(object a, object b, char op) {
			if (a == null || b == null) return new ValueOperand(null);
			if (a is decimal || b is decimal) {
				decimal x = Convert.ToDecimal(a, CultureInfo.InvariantCulture), y = Convert.ToDecimal(b, CultureInfo.InvariantCulture);
				return new ValueOperand(op == '+' ? x + y : op == '-' ? x - y : x / y);
			}
			if (op == '/' || a is double || a is float || b is double || b is float) {
				double x = Convert.ToDouble(a, CultureInfo.InvariantCulture), y = Convert.ToDouble(b, CultureInfo.InvariantCulture);
				return new ValueOperand(op == '+' ? x + y : op == '-' ? x - y : x / y);
			}
			long l = Convert.ToInt64(a, CultureInfo.InvariantCulture), r = Convert.ToInt64(b, CultureInfo.InvariantCulture);
			return new ValueOperand(op == '+' ? l + r : l - r);
		}

		public static IOperand Add(IOperand a, IOperand b) { return Arithmetic(a.GetValue(), b.GetValue(), '+'); }
		public static IOperand Subtract(IOperand a, IOperand b) { return Arithmetic(a.GetValue(), b.GetValue(), '-'); }
		public static IOperand Divide(IOperand a, long divisor) { return Arithmetic(a.GetValue(), divisor, '/'); }
	}

	/// <summary>The running state of an aggregate: its value so far and the count of values taken.</summary>
	internal class AccumulatorState : ValueOperand {
		private long count;
		public AccumulatorState(object value) : base(value) { }
		public long GetCount() { return count; }
		public void Increment() { count++; }
	}

	/// <summary>An aggregate state whose data type is set when it is projected (FIRST_VALUE).</summary>
	internal sealed class TypedAccumulatorState : AccumulatorState {
		private int dataType = -99;
		public TypedAccumulatorState() : base(null) { }
		public void SetDataType(int dataType) { this.dataType = dataType; }
		public override int ReadValue() { return dataType; }
	}

	/// <summary>The state of a variance: the sum of squared deviations and the running mean (from 0).</summary>
	internal sealed class CountingAccumulatorState : AccumulatorState {
		private IOperand mean = new ValueOperand(0m);
		public CountingAccumulatorState(object value) : base(value) { }
		public IOperand GetMean() { return mean; }
		public void SetMean(IOperand mean) { this.mean = mean; }
	}
}

namespace GoogleSheets {
	/// <summary>The '*' of a select list (COUNT(*)): AggregateColumn puts a constant column in its place.</summary>
	internal sealed class StarColumn : IColumnSource {
		private readonly string name;
		public StarColumn(string name) { this.name = name; }
		public string GetName() { return name; }
		public string GetTextName() { return name; }
		public EvdeFen.Sql.ColumnInfo GetColumnInfo(int index, int mode) { return new EvdeFen.Sql.MetaInfo(index, "", "", "", "", name, name, -99, 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null); }
	}

	/// <summary>A column of one constant value (the 1 that COUNT(*) counts).</summary>
	internal sealed class ValueColumn : ComputedColumn {
		private readonly EvdeFen.Sql.SqlValueExpression value;
		public ValueColumn(EvdeFen.Sql.SqlValueExpression value, IColumnExpression inner, string alias) : base(alias, inner) { this.value = value; }
		protected override IOperand BuildOperand(IOperandList operands) { return new ConstantValue(value.GetValue().GetOriginalValue(), value.GetValueAsString()); }
		public override IOperand Finish(IOperandList operands) { return BuildOperand(operands); }
		protected override EvdeFen.Sql.ColumnInfo CreateColumnInfo(int index, int mode) { return BuildColumnInfo(index); }
		public override void ReplaceSource(IColumnSource oldSource, IColumnSource newSource) { }
		public override ExpressionList<IColumnSource> GetSources() { return null; }
		public override bool IsResolved() { return true; }
		public override void Prepare(IParameterSink sink) { }
		public override bool IsStatic() { return true; }
	}
}

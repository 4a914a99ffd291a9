using System;
using System.Collections;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// A value met while a query is evaluated on the client: a column value, a computed result or a
	/// truth value of a condition. Cx is the value, CU whether it is SQL NULL, CE(other) the
	/// ordering against another value, Cg() the column type code of the value (-99: none), CE()
	/// its scale (-99: none).
	/// </summary>
	internal interface CriteriaValue
	{
		object Cx();

		bool CU();

		int CE(CriteriaValue other);

		int Cg();

		int CE();
	}

	/// <summary>The names the condition files call CriteriaValue's members by.</summary>
	internal static class CriteriaValueNames
	{
		public static object GetValue(this CriteriaValue value) { return value.Cx(); }

		public static bool IsNull(this CriteriaValue value) { return value.CU(); }

		public static int CompareTo(this CriteriaValue value, CriteriaValue other) { return value.CE(other); }

		/// <summary>The type code of the value; the date types (DATE, TIME, TIMESTAMP) tell how a date is read.</summary>
		public static int GetDateKind(this CriteriaValue value) { return value.Cg(); }
	}

	/// <summary>
	/// A value with its column type code. NULL sorts before every other value; numbers compare as
	/// numbers, dates as dates, text ordinal ignoring case, booleans false before true; values of
	/// other kinds are compared by their text.
	/// </summary>
	internal class EvaluatedResult : CriteriaValue
	{
		private object value;

		private int dataType;

		private int scale;

		public EvaluatedResult(object value) : this(value, -99)
		{
		}

		public EvaluatedResult(object value, int dataType) : this(value, dataType, -99)
		{
		}

		public EvaluatedResult(object value, int dataType, int scale)
		{
			if (value is DateTimeParser) value = ((DateTimeParser)value).GetValue();
			this.value = (value is DBNull) ? null : value;
			this.dataType = dataType;
			this.scale = scale;
		}

		public virtual object Cx() { return this.value; }

		public virtual bool CU() { return this.value == null; }

		public virtual int Cg() { return this.dataType; }

		public virtual int CE() { return this.scale; }

		/// <summary>Equal values hash alike (numbers by their decimal value, text ignoring case).</summary>
		public override int GetHashCode()
		{
			if (this.value == null) return 0;
			if (IsNumber(this.value)) return (this.value is double || this.value is float) ? Convert.ToDouble(this.value).GetHashCode() : Convert.ToDecimal(this.value).GetHashCode();
			if (this.value is string) return ((string)this.value).ToLowerInvariant().GetHashCode();
			return this.value.GetHashCode();
		}

		public override bool Equals(object obj)
		{
			CriteriaValue other = obj as CriteriaValue;
			return other != null && this.CU() == other.CU() && this.CE(other) == 0;
		}

		public virtual int CE(CriteriaValue other)
		{
			return Compare(this.Cx(), other == null ? null : other.Cx());
		}

		public static bool IsNumber(object value)
		{
			return value is int || value is long || value is short || value is byte || value is sbyte || value is ushort
				|| value is uint || value is ulong || value is float || value is double || value is decimal;
		}

		internal static int Compare(object left, object right)
		{
			if (left == null) return right == null ? 0 : -1;
			if (right == null) return 1;
			if (IsNumber(left) && IsNumber(right))
			{
				if (left is double || left is float || right is double || right is float)
					return Convert.ToDouble(left).CompareTo(Convert.ToDouble(right));
				return Convert.ToDecimal(left).CompareTo(Convert.ToDecimal(right));
			}
			if (left is bool && right is bool) return ((bool)left).CompareTo((bool)right);
			if (left is DateTime && right is DateTime) return ((DateTime)left).CompareTo((DateTime)right);
			if (IsNumber(left) && right is string)
			{
				decimal number;
				if (decimal.TryParse((string)right, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out number))
					return Convert.ToDecimal(left).CompareTo(number);
			}
			if (left is string && IsNumber(right)) return -Compare(right, left);
			if (left is DateTime && right is string)
			{
				DateTime date;
				if (DateTime.TryParse((string)right, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out date))
					return ((DateTime)left).CompareTo(date);
			}
			if (left is string && right is DateTime) return -Compare(right, left);
			return string.Compare(Convert.ToString(left, System.Globalization.CultureInfo.InvariantCulture),
				Convert.ToString(right, System.Globalization.CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
		}

		public override string ToString() { return this.value == null ? "NULL" : Convert.ToString(this.value, System.Globalization.CultureInfo.InvariantCulture); }
	}

	/// <summary>
	/// The fixed outcomes: Null is the SQL NULL value, X the outcome that holds no value (a scalar
	/// subquery without rows, a value dropped as a duplicate); both are NULL to their readers.
	/// </summary>
	internal class CriteriaOutcome : EvaluatedResult
	{
		public static readonly CriteriaOutcome Null = new CriteriaOutcome(null, -99);

		public static readonly CriteriaOutcome X = new CriteriaOutcome(null, -99);

		protected CriteriaOutcome(object value, int dataType) : base(value, dataType)
		{
		}
	}

	/// <summary>
	/// The three truth values of a condition: True, False and Unknown (SQL NULL). True sorts after
	/// False, so CompareTo(True) == 0 tells a condition that holds.
	/// </summary>
	internal sealed class CriteriaResult : CriteriaOutcome
	{
		public static readonly CriteriaResult True = new CriteriaResult(true);

		public static readonly CriteriaResult False = new CriteriaResult(false);

		public static readonly CriteriaResult Unknown = new CriteriaResult(null);

		private CriteriaResult(object value) : base(value, ColumnInfo.DATA_TYPE_BOOLEAN)
		{
		}

		/// <summary>The truth value of a value: NULL is Unknown, a true boolean (or non-zero number) True.</summary>
		public static CriteriaResult Of(CriteriaValue value)
		{
			if (value == null || value.CU()) return Unknown;
			object v = value.Cx();
			if (v is bool) return (bool)v ? True : False;
			if (EvaluatedResult.IsNumber(v)) return Convert.ToDecimal(v) != 0m ? True : False;
			return StringHelper.ToBool(Convert.ToString(v), false) ? True : False;
		}
	}

	/// <summary>
	/// Arithmetic on values, as aggregates need it: a NULL operand gives NULL; integers stay
	/// integers, a decimal operand gives a decimal, a floating one a double.
	/// </summary>
	internal static class ValueMath
	{
		private static CriteriaValue Apply(CriteriaValue left, object right, Func<decimal, decimal, decimal> onDecimal, Func<double, double, double> onDouble, Func<long, long, long> onLong)
		{
			if (left == null || left.CU() || right == null) return CriteriaOutcome.Null;
			object l = left.Cx();
			if (!EvaluatedResult.IsNumber(l)) l = decimal.Parse(Convert.ToString(l, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
			if (!EvaluatedResult.IsNumber(right)) right = decimal.Parse(Convert.ToString(right, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture);
			if (l is double || l is float || right is double || right is float)
				return new EvaluatedResult(onDouble(Convert.ToDouble(l), Convert.ToDouble(right)), ColumnInfo.DATA_TYPE_DOUBLE);
			if (l is decimal || right is decimal || onLong == null)
				return new EvaluatedResult(onDecimal(Convert.ToDecimal(l), Convert.ToDecimal(right)), ColumnInfo.DATA_TYPE_DECIMAL);
			return new EvaluatedResult(onLong(Convert.ToInt64(l), Convert.ToInt64(right)), ColumnInfo.DATA_TYPE_BIGINT);
		}

		public static CriteriaValue Add(CriteriaValue left, CriteriaValue right)
		{
			if (right == null || right.CU()) return CriteriaOutcome.Null;
			return Apply(left, right.Cx(), (a, b) => a + b, (a, b) => a + b, (a, b) => a + b);
		}

		/// <summary>Division; two integers divide as decimals, so the mean of 1 and 2 is 1.5.</summary>
		public static CriteriaValue Divide(CriteriaValue left, long divisor)
		{
			return Apply(left, divisor, (a, b) => a / b, (a, b) => a / b, null);
		}
	}

	/// <summary>A key the group maps sort by.</summary>
	internal interface IComparableKey
	{
		int CompareKey(IComparableKey other);
	}

	/// <summary>The key of a group of rows.</summary>
	internal interface IGroupKey : IComparableKey
	{
	}

	/// <summary>The first row of a group; its mark says whether the group still waits to be given out.</summary>
	internal interface IGroupRow
	{
		bool IsMarked();

		void ClearMark();

		IGroupKey GetOwner();
	}

	/// <summary>A keyed store whose keys and values can be listed.</summary>
	internal interface IKeyedStore<TKey, TValue>
	{
		ICollection<TKey> GetKeys();

		ICollection<TValue> GetValues();
	}

	/// <summary>The groups of a GROUP BY: each key's first row.</summary>
	internal interface IGroupMap : IKeyedStore<IGroupKey, IGroupRow>
	{
		void AddIfAbsent(IGroupKey key, IGroupRow row);

		IGroupRow Find(IGroupKey key);

		void RemoveAll(ValueList<IGroupKey> keys);

		bool IsEmpty();
	}

	/// <summary>
	/// A named key: keys of one name are one key; a key sorts by its name (ordinal, case
	/// ignored) against other named keys and after keys of other kinds.
	/// </summary>
	internal class NamedNode : IGroupKey, ConditionNode
	{
		private string name;

		private ConditionNode parent;

		public NamedNode(string name, ConditionNode parent)
		{
			this.name = name;
			this.parent = parent;
		}

		public string GetName() { return this.name; }

		public ConditionNode GetParent() { return this.parent; }

		/// <summary>The alias of the table the node reads (null: none).</summary>
		public virtual string GetAlias2() { return null; }

		/// <summary>The node's value on a row; a bare named node has none (NULL).</summary>
		public virtual CriteriaValue CD(EvalContext row) { return CriteriaOutcome.Null; }

		/// <summary>A named node reads its value from the row, so it is not fixed.</summary>
		public virtual bool CI() { return false; }

		/// <summary>A named node has nothing to bind.</summary>
		public virtual void CQ(BindContext context) { }

		public virtual CriteriaValue Cv(EvalContext row) { return this.CD(row); }

		private int valueType = -99;

		public int GetValueType() { return this.valueType; }

		protected void SetValueType(int dataType) { this.valueType = dataType; }

		/// <summary>Whether the node stands on one operand (NOT).</summary>
		public virtual bool IsSingleOperand() { return false; }

		/// <summary>Whether the node must see every row of its table (no filter can be sent for it).</summary>
		public virtual bool NeedsFullScan() { return false; }

		/// <summary>Whether the node reads a table alias of a join.</summary>
		public virtual bool HasAlias() { return this.GetAlias2() != null; }

		public virtual int CompareKey(IComparableKey other)
		{
			if (other == null) return 1;
			NamedNode named = other as NamedNode;
			if (named == null) return 1;
			return string.Compare(this.name, named.name, StringComparison.OrdinalIgnoreCase);
		}

		public override bool Equals(object obj)
		{
			NamedNode named = obj as NamedNode;
			return named != null && string.Equals(this.name, named.name, StringComparison.OrdinalIgnoreCase);
		}

		public override int GetHashCode() { return this.name == null ? 0 : this.name.ToLowerInvariant().GetHashCode(); }
	}

	/// <summary>
	/// The row a condition is evaluated on: its values, its number among the rows read and the
	/// number of the source (table) it came from.
	/// </summary>
	internal interface EvalContext
	{
		int GetRowId();

		int GetSourceId();

		/// <summary>The row's number (the key rows of one group share).</summary>
		int IE();

		/// <summary>Adds a value at the end of the row.</summary>
		void CR(CriteriaValue value);

		/// <summary>The value at the position.</summary>
		CriteriaValue Cy(int index);
	}

	/// <summary>
	/// A row of values (the size is the room it starts with); rows of equal values hash alike, so
	/// a row of key values finds the rows of its key.
	/// </summary>
	internal class RowBase : List<CriteriaValue>, EvalContext
	{
		private static int rowCount;

		private int rowId;

		private int sourceId;

		public RowBase(int size) : this(size, 0)
		{
		}

		public RowBase(int size, int sourceId) : base(size)
		{
			this.rowId = System.Threading.Interlocked.Increment(ref rowCount);
			this.sourceId = sourceId;
		}

		public int GetRowId() { return this.rowId; }

		public int GetSourceId() { return this.sourceId; }

		public int IE() { return this.rowId; }

		public void CR(CriteriaValue value) { this.Add(value); }

		public CriteriaValue Cy(int index) { return this[index]; }

		public override int GetHashCode()
		{
			int hash = 17;
			foreach (CriteriaValue value in this) hash = hash * 31 + (value == null ? 0 : value.GetHashCode());
			return hash;
		}
	}

	/// <summary>
	/// Values made for a column type: q the NULL of a type, h a value converted to a type and
	/// scale (so the two sides of a join key compare alike).
	/// </summary>
	internal static class TypedValues
	{
		public static CriteriaValue q(int dataType) { return new EvaluatedResult(null, dataType); }

		public static CriteriaValue h(CriteriaValue value, int dataType, int scale)
		{
			if (value == null || value.CU()) return new EvaluatedResult(null, dataType, scale);
			object v = value.Cx();
			System.Globalization.CultureInfo invariant = System.Globalization.CultureInfo.InvariantCulture;
			try
			{
				switch (dataType)
				{
					case ColumnInfo.DATA_TYPE_BOOLEAN: v = v is bool ? v : (EvaluatedResult.IsNumber(v) ? (object)(Convert.ToDecimal(v) != 0m) : StringHelper.ToBool(Convert.ToString(v, invariant), false)); break;
					case ColumnInfo.DATA_TYPE_TINYINT:
					case ColumnInfo.DATA_TYPE_SMALLINT:
					case ColumnInfo.DATA_TYPE_INTEGER:
					case ColumnInfo.DATA_TYPE_BIGINT: v = Convert.ToInt64(v, invariant); break;
					case ColumnInfo.DATA_TYPE_DECIMAL: v = scale >= 0 ? Math.Round(Convert.ToDecimal(v, invariant), Math.Min(scale, 28)) : Convert.ToDecimal(v, invariant); break;
					case ColumnInfo.DATA_TYPE_DOUBLE:
					case ColumnInfo.DATA_TYPE_FLOAT: v = Convert.ToDouble(v, invariant); break;
					case ColumnInfo.DATA_TYPE_DATE:
					case ColumnInfo.DATA_TYPE_TIME:
					case ColumnInfo.DATA_TYPE_TIMESTAMP: v = v is DateTime ? v : Convert.ToDateTime(v, invariant); break;
					case ColumnInfo.DATA_TYPE_VARCHAR: v = Convert.ToString(v, invariant); break;
				}
			}
			catch (FormatException)
			{
			}
			catch (InvalidCastException)
			{
			}
			return new EvaluatedResult(v, dataType, scale);
		}
	}

	/// <summary>The rows of one join key: read from the start again with Rewind, one by one with MoveNextRow.</summary>
	internal interface IRowCollection
	{
		int Count { get; }

		CriteriaValue Cy(int index);

		void Clear();

		void Rewind();

		EvalContext MoveNextRow();

		void AddRow(EvalContext row);

		void AddValue(CriteriaValue value);
	}

	/// <summary>The rows of the inner side of a join by their key: Locate finds the rows of an outer row's key.</summary>
	internal interface IRowMatcher
	{
		void Insert(EvalContext row);

		void Locate(EvalContext row);

		EvalContext CurrentRow();

		void ClearAll();

		int RowCount();
	}

	/// <summary>A string-keyed (or other) map read by Get, written by Put, counted by Size.</summary>
	internal class KeyValueMap<TKey, TValue> : StringDictionary<TKey, TValue>
	{
		public int Size() { return this.Count; }

		public TValue Get(TKey key) { TValue value; return this.TryGetValue(key, out value) ? value : default(TValue); }

		public void Put(TKey key, TValue value) { this[key] = value; }
	}

	internal static class ValueListEnumeration
	{
		/// <summary>Steps through the list's entries.</summary>
		public static ColumnEnumerator<T> Enumerate<T>(this ValueList<T> list) { return new ColumnEnumerator<T>(list); }

		/// <summary>Puts the value at the index.</summary>
		public static void Set<T>(this ValueList<T> list, int index, T value) { list[index] = value; }
	}

	/// <summary>
	/// A node of the client-side evaluation: the name and table alias it is cached under, and its
	/// value on a row (CD).
	/// </summary>
	internal interface ConditionNode
	{
		string GetName();

		string GetAlias2();

		CriteriaValue CD(EvalContext row);

		/// <summary>Whether the node's value is fixed (the same on every row).</summary>
		bool CI();

		/// <summary>Binds the node to the statement's tables.</summary>
		void CQ(BindContext context);

		/// <summary>The node's value a group gives (the row's own value where nothing groups).</summary>
		CriteriaValue Cv(EvalContext row);

		/// <summary>The column type code of the node's value (-99: not known).</summary>
		int GetValueType();
	}

	/// <summary>A condition of the WHERE clause as the pushdown sees it.</summary>
	internal interface ConditionBase
	{
	}

	/// <summary>
	/// A column of a table as a node: its value on a row is the row's value at the column's
	/// position.
	/// </summary>
	internal class ColumnOperand : NamedNode
	{
		private SqlTable table;

		private int position;

		public ColumnOperand(string name, SqlTable table, int position) : base(name, null)
		{
			this.table = table;
			this.position = position;
		}

		public SqlTable GetTable() { return this.table; }

		public override string GetAlias2() { return this.table == null ? null : this.table.GetAlias(); }

		public override CriteriaValue CD(EvalContext row) { return row.Cy(this.position); }
	}
}

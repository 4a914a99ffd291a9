// Stands in for the query planner runtime that the part's source lacks: what the client-side
// join cursor (JoinCursorBase) works with. The plan, its expression nodes and the page source are
// the planner's own and are declared here as what the cursor calls on them (interfaces: nothing
// in this build plans a join); the rows, records, buffers and maps the cursor makes hold their
// data for real.
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	/// <summary>
	/// A row of a join: its values (tR a copy, Count, RemoveAt), its key (tX), a copy (tA); ym adds
	/// a value at the end, yn one at the start, yW the values of another row.
	/// </summary>
	internal interface IJoinRow
	{
		int Count { get; }
		void RemoveAt(int index);
		object[] tR();
		int tX();
		IJoinRow tA();
		void ym(object value);
		void yn(object value);
		void yW(IJoinRow other);
	}

	/// <summary>A row kept in the order buffer: whether it waits for more (qE) and its key (qO).</summary>
	internal interface IJoinRecord : IJoinRow
	{
		bool qE();
		IJoinKey qO();
	}

	/// <summary>A value a node gives for a row.</summary>
	internal interface IColumnAliasable
	{
	}

	/// <summary>A column of a plan.</summary>
	internal interface IColumnNode
	{
	}

	/// <summary>
	/// An expression node of a plan: its value for a row (yA, yX), what it is (yd a table's
	/// filter, yE a sort key, yO a limited one, yi an ORDER BY key, yb an aggregate slot), its table
	/// alias (yn), its parent (yX()), its children (ys), its parts (yF) and their columns (hi).
	/// </summary>
	internal interface IJoinNode
	{
		IColumnAliasable yA(IJoinRow row);
		object yX(IJoinRow row);
		IJoinNode yX();
		bool yd();
		bool yE();
		bool yO();
		bool yi();
		bool yb();
		void yP(IOrderBuffer buffer);
		void yh(ExecutionPlan plan);
		void yR(int position);
		string yn();
		object ym();
		SimpleList<IColumnScope> ys();
		IJoinNode[] yF();
		ColumnInfo hi(int position, int part);
		void hE(IColumnScope child, JoinTableBinder binder);
	}

	/// <summary>A node whose children a scope binds.</summary>
	internal interface IColumnScope : IJoinNode
	{
	}

	/// <summary>An aggregate slot node: it keeps its state in the buffer's store (RO); yj: it updates on flush.</summary>
	internal interface IJoinSlot
	{
		void RO(object store, int index, bool force);
		bool yj();
	}

	/// <summary>The values of an outer query a subquery's nodes take (T: any; x: one node's).</summary>
	internal interface IJoinScope
	{
		bool T();
		SqlValue x(IJoinNode node);
	}

	/// <summary>A sort or group key; yu walks its parts (true: from the first).</summary>
	internal interface IJoinKey
	{
		IJoinKey yu(bool first);
	}

	/// <summary>
	/// Rows waiting for their order: Ay keeps a record under a key, qP the aggregate store of a
	/// key, qb whether it is empty, qq the records in key order, qR lets the given keys go (null: all).
	/// </summary>
	internal interface IOrderBuffer
	{
		void Ay(IJoinKey key, IJoinRecord record);
		object qP(IJoinKey key);
		bool qb();
		IEnumerable<IJoinRecord> qq();
		void qR(SimpleList<IJoinKey> keys);
	}

	/// <summary>A join cursor.</summary>
	internal interface IJoinCursor
	{
	}

	/// <summary>A join cursor as the one before it in a chain drives it.</summary>
	internal interface IChainedJoin
	{
		void Initialize(ExecutionPlan plan, int outerColumnCount, ColumnInfo[] outerColumns);
		void SetLimits(int limit, int offset, int maxBatch, int pageSize);
		SimpleList<IJoinRow> JoinAll(SimpleList<IJoinRow> outerRows);
		SimpleList<IJoinRow> CollectRemaining();
		IJoinRow PadRow(IJoinRow row);
		bool HasPagingChain();
		bool CanFetchMore(bool fromStart);
		void ResetCursor(bool deep);
		void SetPageWatcher(INextPageWatcher watcher);
		void SetChain(IChainedJoin next);
	}

	/// <summary>The execution mode of a plan (qF).</summary>
	internal interface PlanMode
	{
		int qF();
	}

	/// <summary>
	/// The plan of a query as the cursor reads it: limits (hG), select, having and group nodes
	/// (tt, tb, tq, td), the outer scope (tm), the mode (tE), the join keys of a table (hF) and
	/// the registration of a table's columns (y).
	/// </summary>
	internal interface ExecutionPlan
	{
		void hG(int limit, int offset);
		SimpleList<IJoinNode> tt();
		int tb();
		SimpleList<IJoinNode> tq();
		SimpleList<IJoinNode> td();
		IJoinScope tm();
		PlanMode tE();
		JoinMap<IColumnNode, JoinRangeSpec> hF(SqlTable table, int outerColumnCount);
		void y(bool fromQuery, bool nested, SimpleList<SqlTable> tables, KeyedRows<string, SimpleList<ColumnInfo>> aliases, ColumnInfo[] columns, int outerColumnCount);
		void yC(bool value);
		IList<SqlTable> yk(int from);
	}

	/// <summary>The value range of a join column.</summary>
	internal sealed class JoinRangeSpec
	{
		public object Low;
		public object High;
	}

	/// <summary>The join columns of a table and their ranges.</summary>
	internal sealed class JoinMap<TKey, TValue> : KeyedRows<TKey, TValue>
	{
	}

	/// <summary>Asserts (f): a false condition is a fault of the plan.</summary>
	internal static class Check
	{
		public static void f(bool condition)
		{
			if (!condition) throw new InvalidOperationException("The join plan is inconsistent.");
		}
	}

	/// <summary>The true value of a condition node (H).</summary>
	internal sealed class JoinSentinel : IColumnAliasable
	{
		public static readonly JoinSentinel H = new JoinSentinel();

		private JoinSentinel() { }
	}

	/// <summary>A value of a column.</summary>
	internal sealed class NullColumnValue : IColumnAliasable
	{
		public readonly object Value;

		public NullColumnValue(object value) { Value = value; }
	}

	/// <summary>The value a missing side of an outer join is padded with (y: null).</summary>
	internal static class FillMode
	{
		public static readonly NullColumnValue y = new NullColumnValue(null);
	}

	/// <summary>A row of a join: the values read from a page, with its row number as its key.</summary>
	internal class PageRow : IJoinRow
	{
		private readonly List<object> values = new List<object>();
		private readonly int key;

		public PageRow(int rowNumber) { key = rowNumber; }

		public PageRow(object[] values)
		{
			this.values.AddRange(values);
			key = values.GetHashCode();
		}

		private PageRow(PageRow other)
		{
			values.AddRange(other.values);
			key = other.key;
		}

		public int Count { get { return values.Count; } }
		public object this[int index] { get { return values[index]; } }
		public void RemoveAt(int index) { values.RemoveAt(index); }
		public object[] tR() { return values.ToArray(); }
		public int tX() { return key; }
		public virtual IJoinRow tA() { return new PageRow(this); }
		public void ym(object value) { values.Add(value); }
		public void yn(object value) { values.Insert(0, value); }
		public void yW(IJoinRow other) { values.AddRange(other.tR()); }
	}

	/// <summary>A row kept in the order buffer under its key.</summary>
	internal sealed class JoinRecord : PageRow, IJoinRecord
	{
		private readonly bool pending;
		private readonly IJoinKey key;

		public JoinRecord(object[] values, bool pending, IJoinKey key) : base(values)
		{
			this.pending = pending;
			this.key = key;
		}

		public bool qE() { return pending; }
		public IJoinKey qO() { return key; }
	}

	/// <summary>Rows in key order (keys that compare; others in the order they came), with each key's aggregate store.</summary>
	internal sealed class OrderBuffer : IOrderBuffer
	{
		private readonly List<KeyValuePair<IJoinKey, IJoinRecord>> records = new List<KeyValuePair<IJoinKey, IJoinRecord>>();
		private readonly Dictionary<object, object> stores = new Dictionary<object, object>();
		private static readonly object noKey = new object();

		public void Ay(IJoinKey key, IJoinRecord record) { records.Add(new KeyValuePair<IJoinKey, IJoinRecord>(key, record)); }

		public object qP(IJoinKey key)
		{
			object k = (object)key ?? noKey;
			object store;
			if (!stores.TryGetValue(k, out store)) stores[k] = store = new Dictionary<int, object>();
			return store;
		}

		public bool qb() { return records.Count == 0; }

		public IEnumerable<IJoinRecord> qq()
		{
			List<KeyValuePair<IJoinKey, IJoinRecord>> ordered = new List<KeyValuePair<IJoinKey, IJoinRecord>>(records);
			bool comparable = ordered.TrueForAll(r => r.Key == null || r.Key is IComparable);
			if (comparable)
			{
				// A stable sort: records of equal keys keep the order they came in.
				List<int> index = new List<int>();
				for (int i = 0; i < ordered.Count; i++) index.Add(i);
				index.Sort((a, b) =>
				{
					IComparable ka = ordered[a].Key as IComparable;
					int c = ka == null ? (ordered[b].Key == null ? 0 : -1) : ka.CompareTo(ordered[b].Key);
					return c != 0 ? c : a.CompareTo(b);
				});
				List<IJoinRecord> sorted = new List<IJoinRecord>();
				foreach (int i in index) sorted.Add(ordered[i].Value);
				return sorted;
			}
			return ordered.ConvertAll(r => r.Value);
		}

		public void qR(SimpleList<IJoinKey> keys)
		{
			if (keys == null)
			{
				records.Clear();
				stores.Clear();
				return;
			}
			records.RemoveAll(r => keys.Contains(r.Key));
			foreach (IJoinKey key in keys) if (key != null) stores.Remove(key);
		}
	}

	/// <summary>The outer rows of a join that no inner row matched, by row key (M adds, Remove, qz lists).</summary>
	internal sealed class RowMap
	{
		private readonly KeyedRows<int, IJoinRow> rows = new KeyedRows<int, IJoinRow>();
		private readonly List<int> order = new List<int>();

		public void M(int key, IJoinRow row)
		{
			if (!rows.ContainsKey(key)) order.Add(key);
			rows[key] = row;
		}

		public void Remove(int key)
		{
			if (rows.Remove(key)) order.Remove(key);
		}

		public SimpleList<IJoinRow> qz()
		{
			SimpleList<IJoinRow> list = new SimpleList<IJoinRow>();
			foreach (int key in order) list.Add(rows[key]);
			return list;
		}
	}

	/// <summary>
	/// The inner rows of a join read ahead into memory: w sets how many it is to hold, I adds a
	/// row (false at the end of the source), x counts them, D starts a pass for an outer row, J
	/// gives the next row of the pass (null at its end).
	/// </summary>
	internal sealed class PrefetchBuffer
	{
		private readonly JoinMap<IColumnNode, JoinRangeSpec> joinMap;
		private readonly ColumnInfo[] columns;
		private readonly ColumnInfo[] outerColumns;
		private readonly List<IJoinRow> rows = new List<IJoinRow>();
		private int capacity;
		private int position;

		public PrefetchBuffer(JoinMap<IColumnNode, JoinRangeSpec> joinMap, ColumnInfo[] columns, ColumnInfo[] outerColumns)
		{
			this.joinMap = joinMap;
			this.columns = columns;
			this.outerColumns = outerColumns;
		}

		public void w(int capacity) { this.capacity = capacity; }

		public int x() { return rows.Count; }

		public bool I(IJoinRow row)
		{
			if (row == null) return false;
			rows.Add(row);
			return rows.Count < capacity;
		}

		public void D(IJoinRow outer) { position = 0; }

		public IJoinRow J() { return position < rows.Count ? rows[position++] : null; }

		public void Clear()
		{
			rows.Clear();
			position = 0;
		}
	}

	/// <summary>A group key of a GROUP BY.</summary>
	internal class JoinKeyValue
	{
	}

	/// <summary>The values of the group columns of a row, as a key.</summary>
	internal class KeyedRowSet : JoinKeyValue
	{
	}

	/// <summary>The rows of the groups: As puts a row in its group, qq gives one row a group.</summary>
	internal abstract class JoinGroupMap<TKey, TValue>
	{
		public abstract void As(TKey key, TValue row);
		public abstract IEnumerable<TValue> qq();
		public abstract void Clear();
	}

	/// <summary>The groups in the order they first came; a group keeps its last row (its aggregates are complete).</summary>
	internal sealed class JoinResultMap<TKey, TValue> : JoinGroupMap<TKey, TValue>
	{
		private readonly Dictionary<TKey, TValue> groups = new Dictionary<TKey, TValue>();
		private readonly List<TKey> order = new List<TKey>();

		public override void As(TKey key, TValue row)
		{
			if (!groups.ContainsKey(key)) order.Add(key);
			groups[key] = row;
		}

		public override IEnumerable<TValue> qq()
		{
			foreach (TKey key in order) yield return groups[key];
		}

		public override void Clear()
		{
			groups.Clear();
			order.Clear();
		}
	}

	/// <summary>A node that stands for a value the outer query gave: its expression, parent and place (ym); tG sets its table.</summary>
	internal sealed class JoinTableBinder
	{
		private readonly SqlValueExpression value;
		private readonly IJoinNode parent;
		private readonly object place;
		private SqlTable table;

		public JoinTableBinder(SqlValueExpression value, IJoinNode parent, object place)
		{
			this.value = value;
			this.parent = parent;
			this.place = place;
		}

		public void tG(SqlTable table) { this.table = table; }

		public SqlValueExpression GetValue() { return value; }
	}

	/// <summary>Compares names without case (c).</summary>
	internal static class FunctionNameComparer
	{
		public static int c(string a, string b) { return string.Compare(a, b, StringComparison.OrdinalIgnoreCase); }
		public static bool J(string a, string b) { return c(a, b) == 0; }
	}

	/// <summary>The tables a table stands for (g): the table itself, and those of its nested join.</summary>
	internal static class ColumnNameValidator
	{
		/// <summary>Whether a function name is a plain name (letters, digits, underscores).</summary>
		public static bool c(string name) { return name != null && System.Text.RegularExpressions.Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]*$"); }

		public static SimpleList<SqlTable> g(SqlTable table)
		{
			SimpleList<SqlTable> tables = new SimpleList<SqlTable>();
			for (SqlTable t = table; t != null; t = t.GetNestedJoin()) tables.Add(t);
			return tables;
		}
	}

	/// <summary>The join diagnostics log: off (c), so U writes nothing.</summary>
	internal static class DiagnosticsLog
	{
		public static bool c() { return false; }
		public static void U(string message) { }
		public static void Y(string message, int level) { }
	}
}

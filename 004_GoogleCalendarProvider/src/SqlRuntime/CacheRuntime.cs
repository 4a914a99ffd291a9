// Stands in for the SQL executor runtime that the part's source lacks: what the CACHE
// statement (CacheExecutor) runs on. The cache database is a data access over an ADO.NET
// provider (CacheProvider, CacheConnection) that writes a result into a table through the cache
// writers (RowCacheWriter: Upsert, Insert or TempTable); the result sets that wrap the rows to be
// cached, the run's progress id, the statement's settings and the column name transforms hold
// and pass their data for real.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Text;
using System.Text.RegularExpressions;
using EvdeFen.Sql;

namespace GoogleCalendarProvider
{
	/// <summary>A transform of the rows of a result: hu its columns, hk a row.</summary>
	internal interface ResultTransform
	{
		void hu(TransformEventArgs e);
		void hk(TransformEventArgs e);
	}

	/// <summary>A map whose string keys compare without case.</summary>
	internal class CaseInsensitiveMap<TKey, TValue> : KeyedRows<TKey, TValue>
	{
		public CaseInsensitiveMap() : base((IEqualityComparer<TKey>)StringComparer.OrdinalIgnoreCase) { }
	}

	/// <summary>A data access that writes a result into a table (V).</summary>
	internal interface IBulkTransfer
	{
		WriteResult V(IResultSet rows, SqlTable table, WriteOptions options);
	}

	/// <summary>A data access that runs a query.</summary>
	internal interface IQueryExecutor
	{
		IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int behavior);
	}

	/// <summary>What the connection allows.</summary>
	internal enum FeatureFlag
	{
		Cache
	}

	/// <summary>
	/// The cache settings of a connection: the staging table (bqf), schema handling (n alter the
	/// schema, F drop the table first, l empty it first), how rows are written (bpz insert only, a
	/// through a staging table, else replace by key), rows per batch (c) and per transaction (bqb),
	/// the command timeout (U), names kept as they are (h), the longest column name (bpt), one
	/// transaction (b) and the extra checks (bqe).
	/// </summary>
	internal sealed class CacheSourceOptions
	{
		public string bqf;
		public bool n;
		public bool F;
		public bool l;
		public bool bpp;
		public bool bpw;
		public bool bpz;
		public bool a;
		public int c = 50;
		public int bqb = -1;
		public int U;
		public bool h = true;
		public int bpt;
		public bool b;
		public int bqe;
	}

	/// <summary>The settings a statement is rewritten with before it runs (o, x, a); the CACHE statement keeps its form.</summary>
	internal sealed class StatementModifier
	{
		private object options;
		private object resolver;
		private int flags;

		public void o(object options) { this.options = options; }
		public void x(object resolver) { this.resolver = resolver; }
		public void a(int flags) { this.flags = flags; }

		public void Modify(SqlParser parser) { }
	}

	/// <summary>The time now, in milliseconds.</summary>
	internal static class DateValue
	{
		public static long p() { return DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(); }
	}

	/// <summary>The progress records of the cache runs, by id: B makes an id, U opens its record, H closes it.</summary>
	internal static class TransactionHelper
	{
		private static readonly Dictionary<string, WriteProgress> runs = new Dictionary<string, WriteProgress>();
		private static int last;

		public static string B(SqlExecutor executor, long now)
		{
			lock (runs) return "cache_" + now + "_" + (++last);
		}

		public static void U(string id, bool open)
		{
			lock (runs) if (open) runs[id] = new WriteProgress(); else runs.Remove(id);
		}

		public static void H(string id) { U(id, false); }

		public static WriteProgress Get(string id)
		{
			WriteProgress progress;
			lock (runs) return id != null && runs.TryGetValue(id, out progress) ? progress : null;
		}
	}

	/// <summary>A result whose rows stop after a number (the connection's MaxRows).</summary>
	internal sealed class LimitedResultSet : IResultSet
	{
		private readonly IResultSet source;
		private readonly int max;
		private int read;

		public LimitedResultSet(IResultSet source, int max)
		{
			this.source = source;
			this.max = max;
		}

		public bool Next()
		{
			if (read >= max) return false;
			if (!source.Next()) return false;
			read++;
			return true;
		}

		public bool Previous() { return false; }
		public bool Absolute(int row) { return false; }
		public void Close() { source.Close(); }
		public ColumnInfo[] GetMetadata() { return source.GetMetadata(); }
		public int GetColumnCount() { return source.GetColumnCount(); }
		public int GetRowsAffected() { return source.GetRowsAffected(); }
		public object GetValue(int colIndex) { return source.GetValue(colIndex); }
		public object GetValue(int colIndex, int dataType) { return source.GetValue(colIndex, dataType); }
		public void AddNextPageWatcher(INextPageWatcher watcher) { source.AddNextPageWatcher(watcher); }
	}

	/// <summary>
	/// The rows to be cached with the cache table's columns: a column the table has takes the
	/// table's description, one the statement redefines (REPLACE columns) its type.
	/// </summary>
	internal sealed class CachedRowsResultSet : IResultSet
	{
		private readonly IResultSet source;
		private readonly ColumnInfo[] metadata;

		public CachedRowsResultSet(IResultSet source, ColumnInfoCollection target, SqlCollection<SqlColumnDefinition> replaceColumns, int checks)
		{
			this.source = source;
			ColumnInfo[] columns = source.GetMetadata();
			metadata = new ColumnInfo[columns.Length];
			for (int i = 0; i < columns.Length; i++)
			{
				string name = columns[i].GetColumnAlias() ?? columns[i].GetColumnName();
				ColumnInfo column = target == null ? null : target.ContainsName(name);
				if (column == null && replaceColumns != null)
					foreach (SqlColumnDefinition d in replaceColumns)
						if (ConnectionStringUtil.EqualsIgnoreCase(d.ColumnName, name))
							column = new ColumnInfo(name, ColumnFilter.DataType(d.DataType), ConnectionStringUtil.WM(d.ColumnSize, columns[i].GetColumnSize()));
				metadata[i] = column == null ? columns[i] : MetaInfo.CreateFrom(i, columns[i].GetTableName(), columns[i].GetTableAlias(), name, name, column);
			}
		}

		public bool Next() { return source.Next(); }
		public bool Previous() { return source.Previous(); }
		public bool Absolute(int row) { return source.Absolute(row); }
		public void Close() { source.Close(); }
		public ColumnInfo[] GetMetadata() { return metadata; }
		public int GetColumnCount() { return metadata.Length; }
		public int GetRowsAffected() { return source.GetRowsAffected(); }
		public object GetValue(int colIndex) { return source.GetValue(colIndex, metadata[colIndex].GetDataType()); }
		public object GetValue(int colIndex, int dataType) { return source.GetValue(colIndex, dataType); }
		public void AddNextPageWatcher(INextPageWatcher watcher) { source.AddNextPageWatcher(watcher); }
	}

	/// <summary>A column's name made unique among the table's names and cut to a length (o).</summary>
	internal static class ColumnAliasResolver
	{
		public static string o(CaseInsensitiveMap<string, string> names, SqlTable table, string name, int maxLength, bool normalize)
		{
			string result = normalize ? Regex.Replace(name, "[^A-Za-z0-9_]", "_") : name;
			if (maxLength > 0 && result.Length > maxLength) result = result.Substring(0, maxLength);
			string candidate = result;
			for (int n = 1; names.ContainsKey(table.GetFullName() + "[" + ConnectionStringUtil.my(candidate) + "]"); n++)
			{
				string suffix = "_" + n;
				candidate = (maxLength > 0 && result.Length + suffix.Length > maxLength ? result.Substring(0, maxLength - suffix.Length) : result) + suffix;
			}
			return candidate;
		}
	}

	/// <summary>A column name made to fit the cache database's identifier pattern (a regular expression).</summary>
	internal sealed class ColumnNormalizer
	{
		private readonly Regex pattern;

		public ColumnNormalizer(string pattern) { this.pattern = new Regex(pattern); }

		public string o(string name)
		{
			if (pattern.IsMatch(name)) return name;
			StringBuilder sb = new StringBuilder();
			foreach (char c in name) sb.Append(pattern.IsMatch(c.ToString()) ? c : '_');
			string result = sb.ToString();
			return pattern.IsMatch(result) ? result : "_" + result;
		}
	}
}

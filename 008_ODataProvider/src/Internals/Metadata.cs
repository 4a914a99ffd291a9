using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>What a table listing asks for: A the tables, V the views.</summary>
	internal enum TableListKind
	{
		A,
		V
	}

	/// <summary>A data access that lists tables of the given types (the data connection's logging access, and the next one where it has it).</summary>
	internal interface ITableTypeLister
	{
		TableInfo[] ListTablesLogged(string catalog, string schema, string table, string[] tableTypes);
	}

	/// <summary>An error a data access raises for a metadata call it does not serve (the connection then falls back).</summary>
	internal class MetadataNotSupportedException : Exception
	{
		public MetadataNotSupportedException(string message) : base(message) { }
	}

	/// <summary>A list of foreign keys.</summary>
	internal sealed class ForeignKeyList
	{
		private readonly List<ForeignKeyInfo> keys = new List<ForeignKeyInfo>();

		/// <summary>Adds a key.</summary>
		public void Y(ForeignKeyInfo key) { this.keys.Add(key); }

		/// <summary>Adds the keys.</summary>
		public void m(ForeignKeyInfo[] items) { if (items != null) this.keys.AddRange(items); }

		/// <summary>The keys as an array.</summary>
		public ForeignKeyInfo[] m() { return this.keys.ToArray(); }
	}

	/// <summary>The indexes of tables (one entry per index column), filtered by restrictions like the other metadata lists.</summary>
	internal sealed class IndexCollection : ObjectListBase<IndexInfo>
	{
		public IndexCollection() : base(null) { }

		public IndexCollection(IndexInfo[] indexes) : base(indexes) { }

		/// <summary>The index entry at the position.</summary>
		public IndexInfo V(int index) { return this.h(index); }

		/// <summary>The entries as an array.</summary>
		public IndexInfo[] c() { return this.g.O(); }

		/// <summary>Keeps only the entries whose property matches the pattern (kind 5: a LIKE pattern).</summary>
		public void s(int kind, string pattern, string propertyName)
		{
			IndexInfo[] kept = this.Filter(kind, pattern, propertyName);
			this.g.Clear();
			this.g.AddRange(kept);
		}

		/// <summary>The position of the entry of the column in the table, -1 when there is none.</summary>
		public int r(string catalog, string schema, string table, string column)
		{
			for (int i = 0; i < this.g.Count; i++)
			{
				IndexInfo index = this.g[i];
				if (StringHelper.EqualsIgnoreCase(index.GetCatalogName() ?? "", catalog ?? "") && StringHelper.EqualsIgnoreCase(index.GetSchemaName() ?? "", schema ?? "")
					&& StringHelper.EqualsIgnoreCase(index.GetTableName(), table) && StringHelper.EqualsIgnoreCase(index.GetColumnName(), column)) return i;
			}
			return -1;
		}

		protected internal override string GetKey(IndexInfo item) { return item.GetIndexName(); }

		protected internal override string GetFieldValue(IndexInfo item, string propertyName)
		{
			if (StringHelper.EqualsIgnoreCase(propertyName, "CatalogName")) return item.GetCatalogName();
			if (StringHelper.EqualsIgnoreCase(propertyName, "SchemaName")) return item.GetSchemaName();
			if (StringHelper.EqualsIgnoreCase(propertyName, "TableName")) return item.GetTableName();
			if (StringHelper.EqualsIgnoreCase(propertyName, "ColumnName")) return item.GetColumnName();
			return item.GetIndexName();
		}
	}

	/// <summary>The key columns of a table (its primary keys and the columns that reference others).</summary>
	internal sealed class ColumnSetMarker : ColumnCollection
	{
		public ColumnSetMarker(ColumnInfo[] columns) : base(columns) { }

		/// <summary>Whether the column at the index is a key column.</summary>
		public bool gi(int index) { return this.h(index).GetIsKey(); }
	}
}

namespace ODataProvider
{
	/// <summary>A connection pool's entry: the settings builder of a connection string.</summary>
	internal sealed class ConnectionEntry
	{
		public System.Data.Common.DbConnectionStringBuilder bar;
	}

	/// <summary>
	/// The connection pools by raw connection string. The provider keeps no pools (nothing adds an
	/// entry), so no string has one and clearing has nothing to drop.
	/// </summary>
	internal sealed class ConnectionPoolManager
	{
		private static readonly ConnectionPoolManager instance = new ConnectionPoolManager();
		private readonly Dictionary<string, ConnectionEntry> pools = new Dictionary<string, ConnectionEntry>();

		/// <summary>The one manager.</summary>
		public static ConnectionPoolManager m() { return instance; }

		/// <summary>The pool entry of the connection string, or null.</summary>
		public ConnectionEntry O(string connectionString)
		{
			ConnectionEntry entry;
			lock (this.pools) return connectionString != null && this.pools.TryGetValue(connectionString, out entry) ? entry : null;
		}

		public void ClearPool(string connectionString) { lock (this.pools) if (connectionString != null) this.pools.Remove(connectionString); }

		public void ClearAll() { lock (this.pools) this.pools.Clear(); }
	}
}

namespace ODataProvider
{
	/// <summary>What the data source can do itself (the ProviderCapabilities setting turns each on or off by name).</summary>
	internal enum ProviderCapability
	{
		DDL,
		DELETE,
		EXECUTE,
		UPSERT
	}
}

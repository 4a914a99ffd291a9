using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace GoogleSheets {
	/// <summary>A data-access layer that can list the tables of some types (CachingDataAccess asks its next layer for them).</summary>
	internal interface ITypedTableSource {
		TableInfo[] GetTablesWithTypes(string catalog, string schema, string tableName, string[] types);
	}

	/// <summary>Which kinds of metadata a connection caches: O catalogs, I schemas, W tables, x views, r columns, q procedures, J procedure parameters, L indexes.</summary>
	internal sealed class CacheFlags {
		public bool O;
		public bool I;
		public bool W;
		public bool x;
		public bool r;
		public bool q;
		public bool J;
		public bool L;
	}

	/// <summary>
	/// The metadata one key of connection settings shares (CachingDataAccess): catalogs (L/h),
	/// schemas of a catalog (E/q), tables (F/h) and views (g/R) of a catalog and schema, procedures
	/// (p/u), columns (C/G) and indexes (A/B) of a table, parameters of a procedure (O/R). A list of
	/// all the tables, views or procedures is given back only once it was marked complete (C with
	/// CacheOperation.Complete); one of them by name is taken from what is kept. K gives the lock of
	/// one question, h the lock its answer is stored under. The entry forgets everything when its
	/// duration (seconds) has passed since it was filled (F, g) or when it is refreshed (q).
	/// </summary>
	internal sealed class MetadataCacheEntry {
		private readonly string catalogName;
		private readonly string schemaName;
		private readonly int duration;
		private DateTime filled = DateTime.UtcNow;
		private readonly Dictionary<string, object> locks = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
		private readonly Dictionary<string, CacheOperation> marks = new Dictionary<string, CacheOperation>(StringComparer.OrdinalIgnoreCase);
		private CatalogInfo[] catalogs;
		private readonly Dictionary<string, SchemaInfo[]> schemas = new Dictionary<string, SchemaInfo[]>(StringComparer.OrdinalIgnoreCase);
		private readonly Dictionary<string, TableInfo[]> tables = new Dictionary<string, TableInfo[]>(StringComparer.OrdinalIgnoreCase);
		private readonly Dictionary<string, TableInfo[]> views = new Dictionary<string, TableInfo[]>(StringComparer.OrdinalIgnoreCase);
		private readonly Dictionary<string, SpInfo[]> procedures = new Dictionary<string, SpInfo[]>(StringComparer.OrdinalIgnoreCase);
		private readonly Dictionary<string, ColumnInfo[]> columns = new Dictionary<string, ColumnInfo[]>(StringComparer.OrdinalIgnoreCase);
		private readonly Dictionary<string, IndexInfo[]> indexes = new Dictionary<string, IndexInfo[]>(StringComparer.OrdinalIgnoreCase);
		private readonly Dictionary<string, SpParameterInfo[]> parameters = new Dictionary<string, SpParameterInfo[]>(StringComparer.OrdinalIgnoreCase);

		public MetadataCacheEntry(string catalogName, string schemaName, int duration) {
			this.catalogName = catalogName;
			this.schemaName = schemaName;
			this.duration = duration;
		}

		/// <summary>The key of a catalog, schema and table.</summary>
		public static string m(string catalog, string schema, string table) { return (catalog ?? "") + "\u0001" + (schema ?? "") + "\u0001" + (table ?? ""); }

		private static string Key(MetadataKind kind, string a, string b, string c) { return kind + "\u0002" + m(a, b, c); }

		/// <summary>Forgets what the entry keeps once its duration has passed.</summary>
		public void F() {
			lock (this) if (duration >= 0 && (DateTime.UtcNow - filled).TotalSeconds > duration) Clear();
		}

		/// <summary>A connection takes the entry: it is checked for age as on every question.</summary>
		public void g() { F(); }

		/// <summary>Forgets what the entry keeps now.</summary>
		public void q() { lock (this) Clear(); }

		private void Clear() {
			catalogs = null;
			schemas.Clear();
			tables.Clear();
			views.Clear();
			procedures.Clear();
			columns.Clear();
			indexes.Clear();
			parameters.Clear();
			marks.Clear();
			filled = DateTime.UtcNow;
		}

		public object K(MetadataKind kind, string a, string b, string c) { return Lock("query\u0003" + Key(kind, a, b, c)); }
		public object h(MetadataKind kind, string a, string b, string c) { return Lock("store\u0003" + Key(kind, a, b, c)); }

		private object Lock(string key) {
			lock (locks) {
				object value;
				if (!locks.TryGetValue(key, out value)) locks[key] = value = new object();
				return value;
			}
		}

		/// <summary>Marks how much of a kind the entry holds for a catalog, schema and name.</summary>
		public void C(MetadataKind kind, string a, string b, CacheOperation operation) { lock (this) marks[Key(kind, a, b, null)] = operation; }

		private bool Complete(MetadataKind kind, string a, string b) {
			CacheOperation operation;
			return marks.TryGetValue(Key(kind, a, b, null), out operation) && operation == CacheOperation.Complete;
		}

		public CatalogInfo[] L() { lock (this) return catalogs; }
		public void h(CatalogInfo[] values) { lock (this) catalogs = values; }

		public SchemaInfo[] E(string catalog) {
			lock (this) {
				SchemaInfo[] found;
				return schemas.TryGetValue(catalog ?? "", out found) ? found : null;
			}
		}
		public void q(string catalog, SchemaInfo[] values) { lock (this) schemas[catalog ?? ""] = values; }

		public TableInfo[] F(string catalog, string schema, string table) { lock (this) return Named(tables, MetadataKind.Tables, catalog, schema, table); }
		public void h(string catalog, string schema, TableInfo[] values) { lock (this) Keep(tables, catalog, schema, values); }
		public TableInfo[] g(string catalog, string schema, string table) { lock (this) return Named(views, MetadataKind.Views, catalog, schema, table); }
		public void R(string catalog, string schema, TableInfo[] values) { lock (this) Keep(views, catalog, schema, values); }

		/// <summary>The tables of a catalog and schema once all were kept; one by name when it is kept (or, all being kept, is known not to be).</summary>
		private TableInfo[] Named(Dictionary<string, TableInfo[]> kept, MetadataKind kind, string catalog, string schema, string table) {
			TableInfo[] all;
			bool complete = Complete(kind, catalog, schema);
			if (!kept.TryGetValue(m(catalog, schema, null), out all)) return complete ? new TableInfo[0] : null;
			if (table == null) return complete ? all : null;
			TableInfo one = Array.Find(all, delegate(TableInfo t) { return ErrorContext.EqualsIC(t.GetTableName(), table); });
			return one != null ? new TableInfo[] { one } : complete ? new TableInfo[0] : null;
		}

		/// <summary>Adds tables to those kept for a catalog and schema (a table of the same name is replaced).</summary>
		private static void Keep(Dictionary<string, TableInfo[]> kept, string catalog, string schema, TableInfo[] values) {
			TableInfo[] old;
			List<TableInfo> all = new List<TableInfo>();
			if (kept.TryGetValue(m(catalog, schema, null), out old))
				foreach (TableInfo t in old)
					if (Array.Find(values, delegate(TableInfo v) { return ErrorContext.EqualsIC(v.GetTableName(), t.GetTableName()); }) == null) all.Add(t);
			all.AddRange(values);
			kept[m(catalog, schema, null)] = all.ToArray();
		}

		public SpInfo[] p(string catalog, string schema, string procedure) {
			lock (this) {
				SpInfo[] all;
				bool complete = Complete(MetadataKind.Procedures, catalog, schema);
				if (!procedures.TryGetValue(m(catalog, schema, null), out all)) return complete ? new SpInfo[0] : null;
				if (procedure == null) return complete ? all : null;
				SpInfo one = Array.Find(all, delegate(SpInfo s) { return ErrorContext.EqualsIC(s.GetProcedureName(), procedure); });
				return one != null ? new SpInfo[] { one } : complete ? new SpInfo[0] : null;
			}
		}

		public void u(string catalog, string schema, SpInfo[] values) {
			lock (this) {
				SpInfo[] old;
				List<SpInfo> all = new List<SpInfo>();
				if (procedures.TryGetValue(m(catalog, schema, null), out old))
					foreach (SpInfo s in old)
						if (Array.Find(values, delegate(SpInfo v) { return ErrorContext.EqualsIC(v.GetProcedureName(), s.GetProcedureName()); }) == null) all.Add(s);
				all.AddRange(values);
				procedures[m(catalog, schema, null)] = all.ToArray();
			}
		}

		public ColumnInfo[] C(string catalog, string schema, string table) { lock (this) return Get(columns, m(catalog, schema, table)); }
		public void G(string catalog, string schema, string table, ColumnInfo[] values) { lock (this) columns[m(catalog, schema, table)] = values; }
		public IndexInfo[] A(string catalog, string schema, string table) { lock (this) return Get(indexes, m(catalog, schema, table)); }
		public void B(string catalog, string schema, string table, IndexInfo[] values) { lock (this) indexes[m(catalog, schema, table)] = values; }
		public SpParameterInfo[] O(string catalog, string schema, string procedure) { lock (this) return Get(parameters, m(catalog, schema, procedure)); }
		public void R(string catalog, string schema, string procedure, SpParameterInfo[] values) { lock (this) parameters[m(catalog, schema, procedure)] = values; }

		private static T[] Get<T>(Dictionary<string, T[]> kept, string key) {
			T[] found;
			return kept.TryGetValue(key, out found) ? found : null;
		}
	}

	internal abstract partial class ConnectionHandle {
		private IDataAccess metadataAccess;

		/// <summary>A connector option as a flag.</summary>
		public bool xf(DbOptions option, bool defaultValue) { return ConnectorConfiguration.optionBuilder.GetConfigAsBoolean(option, defaultValue); }

		/// <summary>The connector's options.</summary>
		public DbOption qp() { return GetPoemOption(); }

		/// <summary>A setting as a whole number, or the default.</summary>
		public int K(string name, int defaultValue) { return GetConnectionPropertyAsInt(name, defaultValue); }

		/// <summary>A setting's value ("" when it has none).</summary>
		public object C(string name) { return GetConnectionProperty(name) ?? ""; }

		/// <summary>The settings of the connection as one text (name=value;...), the key the metadata cache shares entries by.</summary>
		public string L(bool includeSecrets) {
			System.Text.StringBuilder text = new System.Text.StringBuilder();
			List<string> secrets = new List<string>(ProviderSettings.GetSecretPropertyNames());
			foreach (string name in ListConnectionPropertyNames()) {
				if (!includeSecrets && secrets.Exists(delegate(string s) { return ErrorContext.EqualsIC(ErrorContext.SpacelessNormalize(s), name); })) continue;
				text.Append(name).Append('=').Append(GetConnectionProperty(name)).Append(';');
			}
			return text.ToString();
		}

		/// <summary>Forgets the shared metadata of these settings and the chain's own.</summary>
		public void ClearMetadataCache() {
			CachingDataAccess cache = Metadata() as CachingDataAccess;
			if (cache != null) cache.RefreshCacheEntry();
			GetDataAccess().Reset();
		}

		/// <summary>The metadata of the chain through the metadata cache the connections of the same settings share.</summary>
		private IDataAccess Metadata() {
			if (metadataAccess == null) metadataAccess = new CachingDataAccess(this, GetDataAccess());
			return metadataAccess;
		}
	}
}

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using EvdeFen.Sql;

namespace ceo190K {
	/// <summary>
	/// The base of the provider's connection: the connection string as given (k), the properties
	/// set before opening (avo), the data connection (w) and the log and sync-transform handlers.
	/// Open creates the data connection, runs the licence check (o) and opens it.
	/// </summary>
	public abstract partial class ConnectionBase : EvdeFen.ADO.NET.Exchange.BaseConnection {
		/// <summary>Receives the provider's log lines.</summary>
		public delegate void LogEventHandler(object sender, string message);

		internal string k = "";
		internal ExchangeDataConnection w;
		internal OrderedNameMap avo = new OrderedNameMap();
		internal LogEventHandler r;
		internal System.Data.CData.Exchange.SyncTransformEventHandler R;
		internal System.Data.CData.Exchange.SyncTransformEventHandler t;

		public event LogEventHandler Log {
			add { r += value; }
			remove { r -= value; }
		}

		internal abstract DbConnectionStringBuilder ConnString { get; }
		internal abstract void Initialize();
		/// <summary>The licence check, run on every open.</summary>
		internal abstract void o();

		/// <summary>Drops the data connection and the properties held for it (avo: those read from the old string and those set by SetConnectionProperty), so that a new connection string takes effect.</summary>
		internal void E() {
			if (w != null) {
				w.Close();
				w = null;
			}
			avo = new OrderedNameMap();
		}

		public override void Open() {
			if (w == null) {
				Initialize();
			}
			if (r != null) {
				w.SetLog(r);
			}
			o();
			w.Open();
			// The engine connection the commands' statements run on is open with it.
			GetConnection().Open();
		}

		public override void Close() {
			if (w != null) {
				w.Close();
				GetConnection().Close();
			}
		}

		/// <summary>A statement of the engine on this connection.</summary>
		internal Statement CreateStatement(int commandType, string commandText) {
			return GetStatementFactory().CreateStatement(GetConnection(), commandType, commandText);
		}

		/// <summary>Commits the work of a command run in a transaction.</summary>
		internal void Commit() {
			DataConnection.CommitTransaction();
		}

		internal void CommitTransaction() {
			DataConnection.CommitTransaction();
		}

		internal void RollbackTransaction() {
			DataConnection.RollbackTransaction();
		}

		/// <summary>The information of the last result, by name.</summary>
		internal Hashtable H() {
			return w == null ? new Hashtable() : new Hashtable(w.LastResult);
		}

		/// <summary>Tests the connection: opens it and runs the TESTCONNECTION procedure.</summary>
		internal void C() {
			if (State != ConnectionState.Open) {
				Open();
			}
			w.RunProcedure(new ExchangeTestConnectionProcedure(), null);
		}

		/// <summary>
		/// A schema collection as a table: "MetaDataCollections", "Tables" (TABLE_CATALOG,
		/// TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE) or "Columns"; restrictions filter on catalog,
		/// schema, table (and column).
		/// </summary>
		internal DataTable Q(string collection, string[] restrictions) {
			if (State != ConnectionState.Open) {
				Open();
			}
			string table = restrictions != null && restrictions.Length > 2 ? restrictions[2] : null;
			if (AL.EqualsIgnoreCase(collection, "Tables")) {
				DataTable result = new DataTable("Tables");
				result.Columns.Add("TABLE_CATALOG");
				result.Columns.Add("TABLE_SCHEMA");
				result.Columns.Add("TABLE_NAME");
				result.Columns.Add("TABLE_TYPE");
				foreach (TableInfo info in w.GetTables(null, null, table)) {
					result.Rows.Add(info.GetCatalogName(), info.GetSchemaName(), info.GetTableName(), "BASE TABLE");
				}
				return result;
			}
			if (AL.EqualsIgnoreCase(collection, "Columns")) {
				DataTable result = new DataTable("Columns");
				result.Columns.Add("TABLE_CATALOG");
				result.Columns.Add("TABLE_SCHEMA");
				result.Columns.Add("TABLE_NAME");
				result.Columns.Add("COLUMN_NAME");
				result.Columns.Add("ORDINAL_POSITION", typeof(int));
				result.Columns.Add("DATA_TYPE");
				result.Columns.Add("IS_NULLABLE", typeof(bool));
				result.Columns.Add("IS_READONLY", typeof(bool));
				string column = restrictions != null && restrictions.Length > 3 ? restrictions[3] : null;
				foreach (TableInfo info in w.GetTables(null, null, table)) {
					foreach (ColumnInfo c in w.GetColumns(null, null, info.GetTableName())) {
						if (AL.IsNullOrEmpty(column) || AL.EqualsIgnoreCase(column, c.GetColumnName())) {
							result.Rows.Add(info.GetCatalogName(), info.GetSchemaName(), info.GetTableName(), c.GetColumnName(), c.GetOrdinal(), c.GetDataTypeName(), c.GetIsNullable(), c.GetIsReadonly());
						}
					}
				}
				return result;
			}
			if (AL.EqualsIgnoreCase(collection, SchemaCollections.k)) {
				DataTable result = new DataTable(SchemaCollections.k);
				result.Columns.Add("CollectionName");
				result.Columns.Add("NumberOfRestrictions", typeof(int));
				result.Rows.Add(SchemaCollections.k, 0);
				result.Rows.Add("Tables", 3);
				result.Rows.Add("Columns", 4);
				return result;
			}
			throw new ArgumentException(XI.u("The schema collection [{0}] is not supported.", collection));
		}

		/// <summary>Reads or, given "name=value", sets one setting of the data connection; returns its value.</summary>
		internal string T(ConfigSetting config) {
			ExchangeDataConnection connection = DataConnection;
			if (config.Value != null) {
				connection.SetConnectionProperty(AL.PropertyKey(config.Name), config.Value);
			}
			return connection.GetConnectionProperty(AL.PropertyKey(config.Name));
		}
	}

	/// <summary>A configuration setting given as "name" or "name=value".</summary>
	internal sealed class ConfigSetting {
		internal readonly string Name;
		internal readonly string Value;

		public ConfigSetting(string config) {
			int eq = (config ?? "").IndexOf('=');
			Name = eq < 0 ? (config ?? "").Trim() : config.Substring(0, eq).Trim();
			Value = eq < 0 ? null : config.Substring(eq + 1).Trim();
		}
	}

	/// <summary>The names of the schema collections.</summary>
	internal static class SchemaCollections {
		internal const string k = "MetaDataCollections";
	}

	/// <summary>The connections' shared entries, by connection string: each keeps its settings (I).</summary>
	internal sealed class PoolEntry {
		internal DbConnectionStringBuilder I;
	}

	/// <summary>The pool of connection entries (I gives the one instance).</summary>
	internal sealed class ConnectionPool {
		private static readonly ConnectionPool instance = new ConnectionPool();
		private readonly Dictionary<string, PoolEntry> entries = new Dictionary<string, PoolEntry>();

		internal static ConnectionPool I() {
			return instance;
		}

		/// <summary>The entry of a connection string; null when none was made.</summary>
		internal PoolEntry I(string connectionString) {
			lock (entries) {
				PoolEntry entry;
				return connectionString != null && entries.TryGetValue(connectionString, out entry) ? entry : null;
			}
		}

		internal void ClearPool(string connectionString) {
			lock (entries) {
				entries.Remove(connectionString ?? "");
			}
		}

		internal void ClearAll() {
			lock (entries) {
				entries.Clear();
			}
		}
	}

	/// <summary>The language of the provider's messages.</summary>
	internal static class MessageLanguage {
		/// <summary>The language set with Y.</summary>
		internal static string asi = "en";

		internal static void Y(string language) {
			asi = language;
		}

		/// <summary>A coded error whose message the layer's table gives in the language set, formatted with its arguments.</summary>
		internal static OperationException B(IMessageTable messages, string code, string message, params object[] args) {
			string text = messages == null ? message : AL.DefaultIfEmpty(messages.v(asi, message), message);
			return OperationErrors.Create(code, text, args ?? new object[0]);
		}
	}

	/// <summary>The provider's error, as a DbException; L turns any error into one.</summary>
	internal sealed class ProviderException : DbException {
		private ProviderException(string message, Exception inner) : base(message, inner) { }

		internal static Exception L(Exception error) {
			if (error is DbException || error is ArgumentException) {
				return error;
			}
			return new ProviderException(error.Message, error);
		}
	}

	/// <summary>The functions registered for every connection.</summary>
	internal static class ConnectionFunctions {
		internal static readonly List<IFunction> functions = new List<IFunction>();

		internal static void C(IFunction function) {
			lock (functions) {
				functions.Add(function);
			}
		}
	}
}

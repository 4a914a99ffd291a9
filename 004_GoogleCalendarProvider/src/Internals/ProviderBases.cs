using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
	/// <summary>The columns, and for each row the values, of data being synchronized.</summary>
	public class TransformEventArgs : EventArgs {
		public object Query;
		public ColumnInfo[] Columns;
		public TransformRow Row;
		/// <summary>What a transform made of the row (null: the row as it is) and of the columns.</summary>
		public TransformRow[] TransformedRows;
		public ColumnInfo[] TransformedColumns;
		public TransformEventArgs(object query, ColumnInfo[] columns) { Query = query; Columns = columns; }
	}

	/// <summary>One row of data being synchronized.</summary>
	public class TransformRow {
		public object[] Values;
		public TransformRow(object[] values) { Values = values; }
	}

	public delegate void SyncTransformEventHandler(object sender, TransformEventArgs e);
}

namespace GoogleCalendarProvider {
	/// <summary>
	/// The base of the public connection: the raw connection string, the settings taken from it
	/// (connectionProperties), the native connection that runs the statements, opening, closing,
	/// the connection test, transactions and the schema collections (MetaDataCollections, Tables,
	/// Columns, Procedures, ProcedureParameters).
	/// </summary>
	public abstract class ProviderConnection : DbConnection {
		public delegate void LogEventHandler(object sender, string message);

		internal string rawConnectionString;
		internal NativeConnection2 nativeConnection;
		internal ObjectDictionary connectionProperties = new ObjectDictionary();
		internal LogEventHandler logHandler;
		internal Delegate _transformSchemaHandler;
		internal Delegate _transformRowHandler;

		internal abstract DbConnectionStringBuilder ConnString { get; }
		internal abstract NativeConnection2 DataConnection { get; }
		internal abstract void Initialize();

		internal NativeConnection2 GetInternalConnection() { return nativeConnection; }

		internal PlatformServices GetPlatformServices() { return DataConnection.GetPlatformServices(); }

		internal Statement CreateStatement(int commandType, string commandText) { return GetPlatformServices().CreateStatement(DataConnection, commandType, commandText); }

		public override void Open() {
			NativeConnection2 connection = DataConnection;
			if (logHandler != null) connection.SetLogSubscription(delegate (int level, string message) { LogEventHandler h = logHandler; if (h != null) h(this, message); });
			connection.Open();
		}

		public override void Close() {
			if (nativeConnection != null) nativeConnection.Close();
		}

		/// <summary>Drops the native connection and the settings, so the next use starts from the connection string again.</summary>
		internal void ResetConnection() {
			Close();
			nativeConnection = null;
			connectionProperties = new ObjectDictionary();
		}

		internal void CommitTransaction() { DataConnection.GetDataAccess().CommitTransaction(); }
		internal void RollbackTransaction() { DataConnection.GetDataAccess().RollbackTransaction(); }

		internal void RunConnectionTest() {
			if (State != ConnectionState.Open) Open();
			DataConnection.GetDataAccess().TestConnection();
		}

		/// <summary>The settings in force, by name.</summary>
		internal Hashtable FetchLastResult() {
			Hashtable result = new Hashtable();
			foreach (string name in DataConnection.ListConnectionPropertyNames()) result[name] = DataConnection.GetConnectionProperty(name);
			return result;
		}

		/// <summary>Sets the name=value pairs of a configuration text on the connection and returns them as set.</summary>
		internal string ApplyConfig(ConfigBuilder config) {
			ConnectionStringWriter written = new ConnectionStringWriter();
			foreach (KeyValuePair<string, string> pair in config.Pairs) {
				connectionProperties[ConnectionStringUtil.NormalizeKey(pair.Key)] = pair.Value;
				if (nativeConnection != null) nativeConnection.SetConnectionProperty(pair.Key, pair.Value);
				written.a(pair.Key, pair.Value);
			}
			return written.Q();
		}

		internal DataTable GetSchemaTable(string collection, string[] restrictions) {
			NativeConnection2 connection = DataConnection;
			string r0 = Restriction(restrictions, 0), r1 = Restriction(restrictions, 1), r2 = Restriction(restrictions, 2);
			DataTable table = new DataTable(collection);
			if (ConnectionStringUtil.EqualsIgnoreCase(collection, SchemaCollectionNames.MetaDataCollections)) {
				table.Columns.Add("CollectionName"); table.Columns.Add("NumberOfRestrictions", typeof(int)); table.Columns.Add("NumberOfIdentifierParts", typeof(int));
				foreach (string name in new string[] { SchemaCollectionNames.MetaDataCollections, SchemaCollectionNames.Tables, SchemaCollectionNames.Columns, SchemaCollectionNames.Procedures, SchemaCollectionNames.ProcedureParameters })
					table.Rows.Add(name, name == SchemaCollectionNames.MetaDataCollections ? 0 : 3, 3);
			} else if (ConnectionStringUtil.EqualsIgnoreCase(collection, SchemaCollectionNames.Tables)) {
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("TABLE_TYPE"); table.Columns.Add("DESCRIPTION");
				foreach (TableInfo t in connection.GetTables(r0, r1, r2)) table.Rows.Add(t.GetCatalogName(), t.GetSchemaName(), t.GetTableName(), t.GetTableType(), t.GetDescription());
			} else if (ConnectionStringUtil.EqualsIgnoreCase(collection, SchemaCollectionNames.Columns)) {
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("COLUMN_NAME");
				table.Columns.Add("DATA_TYPE"); table.Columns.Add("ORDINAL_POSITION", typeof(int)); table.Columns.Add("IS_NULLABLE", typeof(bool)); table.Columns.Add("IS_KEY", typeof(bool)); table.Columns.Add("DESCRIPTION");
				foreach (ColumnInfo c in connection.GetColumns(r0, r1, r2)) table.Rows.Add(c.GetCatalogName(), c.GetSchemaName(), c.GetTableName(), c.GetColumnName(), c.GetDataTypeName(), c.GetOrdinal(), c.GetIsNullable(), c.GetIsKey(), c.GetDescription());
			} else if (ConnectionStringUtil.EqualsIgnoreCase(collection, SchemaCollectionNames.Procedures)) {
				table.Columns.Add("SPECIFIC_CATALOG"); table.Columns.Add("SPECIFIC_SCHEMA"); table.Columns.Add("SPECIFIC_NAME");
				foreach (SpInfo p in connection.GetProcedures(r0, r1, r2)) table.Rows.Add(p.GetCatalogName(), p.GetSchemaName(), p.GetProcedureName());
			} else if (ConnectionStringUtil.EqualsIgnoreCase(collection, SchemaCollectionNames.ProcedureParameters)) {
				table.Columns.Add("PARAMETER_NAME"); table.Columns.Add("DATA_TYPE", typeof(Type)); table.Columns.Add("PARAMETER_MODE");
				foreach (SpParameterInfo p in connection.GetProcedureParameters(null, null, r0 ?? Restriction(restrictions, 2)))
					table.Rows.Add(p.GetParameterName(), typeof(string), p.GetParamType() == 2 ? "INOUT" : p.GetParamType() == 4 || p.GetParamType() == 5 ? "OUT" : "IN");
			} else {
				throw ExceptionMapper.Create(500, MessageFormatter.Format("The schema collection {0} is not supported.", collection));
			}
			return table;
		}

		private static string Restriction(string[] restrictions, int i) { return restrictions != null && i < restrictions.Length ? restrictions[i] : null; }
	}

	/// <summary>The base of the public command: the reader it gave last, and the statement's parser and parameters.</summary>
	public abstract class CommandBase : DbCommand {
		internal DbDataReader CurrentReader;
		internal abstract SqlParser GetSqlParser(string commandText);
		internal abstract QueryParameterCollection DeriveParameters();
	}

	/// <summary>The base of the public data adapter: its batch size and the connection of its commands.</summary>
	public abstract class DataAdapterBase : DbDataAdapter {
		private int batchSize = 1;
		protected abstract ProviderConnection GetConnection();
		internal int GetBatchSize() { return batchSize; }
		internal void SetBatchSize(int value) {
			if (value < 0) throw new ArgumentOutOfRangeException("value");
			batchSize = value;
		}
	}

	/// <summary>A connection pool's entry: the settings builder of a connection string.</summary>
	internal sealed class ConnectionInfo {
		public DbConnectionStringBuilder Builder;
	}

	/// <summary>
	/// The connection pools by raw connection string. The provider keeps no pools, so no string has
	/// an entry, and clearing has nothing to drop.
	/// </summary>
	internal sealed class ConnectionManager {
		private static readonly ConnectionManager instance = new ConnectionManager();
		private readonly Dictionary<string, ConnectionInfo> pools = new Dictionary<string, ConnectionInfo>();
		public static ConnectionManager GetInstance() { return instance; }
		public ConnectionInfo GetConnectionInfo(string raw) {
			ConnectionInfo info;
			lock (pools) return raw != null && pools.TryGetValue(raw, out info) ? info : null;
		}
		public void ClearPool(string raw) { lock (pools) if (raw != null) pools.Remove(raw); }
		public void ClearAll() { lock (pools) pools.Clear(); }
	}

	/// <summary>The name=value pairs of a configuration text (GoogleCalendarConnection.Config).</summary>
	internal sealed class ConfigBuilder {
		public readonly List<KeyValuePair<string, string>> Pairs = new List<KeyValuePair<string, string>>();
		public ConfigBuilder(string config) {
			ConnectionStringParser parser = new ConnectionStringParser(config);
			for (NameValueHint pair = parser.B(); pair != null; pair = parser.B()) Pairs.Add(new KeyValuePair<string, string>(pair.Name, pair.Hint));
		}
	}
}

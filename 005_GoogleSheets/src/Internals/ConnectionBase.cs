using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.CData.GoogleSheets;
using System.Data.Common;
using System.Globalization;
using EvdeFen.Sql;

namespace System.Data.CData.GoogleSheets {
	/// <summary>Receives the log lines of a connection.</summary>
	public delegate void LogEventHandler(object sender, string message);

	/// <summary>The columns, and for each row the values, of data being synchronized.</summary>
	public class TransformEventArgs : EventArgs {
		public object Query;
		public ColumnInfo[] Columns;
		public object[] Values;
		public TransformEventArgs(object query, ColumnInfo[] columns, object[] values) { Query = query; Columns = columns; Values = values; }
	}

	public delegate void SyncTransformEventHandler(object sender, TransformEventArgs e);
	public delegate void RowUpdatingEventHandler(object sender, RowUpdatingEventArgs e);
	public delegate void RowUpdatedEventHandler(object sender, RowUpdatedEventArgs e);

	/// <summary>Gives the names and the text of schema definitions the provider reads instead of its own.</summary>
	public interface ISchemaDefinition {
		List<string> ListSchemas();
		string GetSchema(string schemaName);
	}

	/// <summary>An error of the provider, with its code.</summary>
	[Serializable]
	public class GoogleSheetsException : DbException {
		private readonly string code;
		public GoogleSheetsException(string code, string message) : this(code, message, null) { }
		public GoogleSheetsException(string code, string message, Exception innerException) : base(message, innerException) { this.code = code; }
		public string Code { get { return code; } }
	}

	/// <summary>The About box editor of the components; the host's designer shows it, so it only hands the value back.</summary>
	public class AboutGoogleSheetsConnectionTypeEditor : System.Drawing.Design.UITypeEditor {
		public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) { return System.Drawing.Design.UITypeEditorEditStyle.None; }
		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value) { return value; }
	}
}

namespace GoogleSheets {
	/// <summary>
	/// The licence provider of the connection. At run time a key saved in the licence context
	/// becomes the connection's RuntimeLicense; otherwise the machine's key is looked up, which the
	/// licence checks here never find. The licence returned holds no key: the runtime check at Open
	/// (ValidateRuntimeLicense) decides.
	/// </summary>
	internal sealed class GoogleSheetsConnectionExtraValues : LicenseProvider {
		public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions) {
			if (context == null) return null;
			if (context.UsageMode == LicenseUsageMode.Runtime) {
				string saved = context.GetSavedLicenseKey(type, null);
				GoogleSheetsConnection connection = instance as GoogleSheetsConnection;
				if (saved != null && connection != null) {
					connection.RuntimeLicense = saved;
					return new ProviderLicense(saved);
				}
			}
			try {
				int daysLeft = 0;
				string key = RuntimeLicenseChecker.Read(14, type, ref daysLeft);
				if (key != null) context.SetSavedLicenseKey(type, key);
			} catch (Exception) { }
			return new ProviderLicense(null);
		}

		private sealed class ProviderLicense : License {
			private readonly string key;
			public ProviderLicense(string key) { this.key = key; }
			public override string LicenseKey { get { return key; } }
			public override void Dispose() { }
		}
	}

	/// <summary>Hands the connection's schema definitions to its data connection.</summary>
	internal sealed class SchemaDefinitionAdapter {
		private readonly ISchemaDefinition definition;
		public SchemaDefinitionAdapter(ISchemaDefinition definition) { this.definition = definition; }
		public List<string> ListSchemaNames() { return definition == null ? new List<string>() : definition.ListSchemas() ?? new List<string>(); }
		public string LoadSchema(string name) { return definition == null ? null : definition.GetSchema(name); }
	}

	/// <summary>Turns any error into the provider's GoogleSheetsException; a DbException stays as it is.</summary>
	internal static class ExceptionTranslator {
		public static Exception Translate(Exception e) {
			if (e is DbException) return e;
			ApiException api = e as ApiException;
			return new GoogleSheetsException(api != null ? api.GetCode() : "500", e.Message, e);
		}
	}

	/// <summary>The names of the schema collections the connection serves.</summary>
	internal static class SchemaCollections {
		public const string MetaDataCollections = "MetaDataCollections";
		public const string Tables = "Tables";
		public const string Views = "Views";
		public const string Columns = "Columns";
		public const string Procedures = "Procedures";
		public const string ProcedureParameters = "ProcedureParameters";
	}

	/// <summary>The name=value pairs of a configuration text (GoogleSheetsConnection.Config).</summary>
	internal sealed class ConfigRequest {
		public readonly List<KeyValuePair<string, string>> Pairs = new List<KeyValuePair<string, string>>();
		public ConfigRequest(string config) {
			ConnectionInfoParser parser = new ConnectionInfoParser(config);
			for (LicenseRecord pair = parser.Next(); pair != null; pair = parser.Next()) Pairs.Add(new KeyValuePair<string, string>(pair.Key, pair.Value));
		}
	}

	/// <summary>A connection pool's entry: the settings builder of a connection string.</summary>
	internal sealed class ConnectionStringResult {
		public DbConnectionStringBuilder Builder;
	}

	/// <summary>
	/// The connection pools by raw connection string. The provider keeps no pools (connections are
	/// made on each Open), so no string has an entry and clearing has nothing to drop.
	/// </summary>
	internal sealed class ConnectionPoolManager {
		private static readonly ConnectionPoolManager instance = new ConnectionPoolManager();
		private readonly Dictionary<string, ConnectionStringResult> pools = new Dictionary<string, ConnectionStringResult>();
		public static ConnectionPoolManager GetInstance() { return instance; }
		public ConnectionStringResult Lookup(string raw) {
			ConnectionStringResult result;
			lock (pools) return raw != null && pools.TryGetValue(raw, out result) ? result : null;
		}
		public void ClearPool(string raw) { lock (pools) if (raw != null) pools.Remove(raw); }
		public void ClearAll() { lock (pools) pools.Clear(); }
	}

	/// <summary>
	/// The base of the public connection: the raw connection string, the settings taken from it
	/// (connectionProperties), the data connection that runs the statements, opening (behind the
	/// runtime licence check), closing, the connection test, transactions, configuration and the
	/// schema collections.
	/// </summary>
	public abstract class ConnectionBase : DbConnection {
		internal string rawConnectionString;
		internal Hashtable connectionProperties = new Hashtable();
		internal ConnectionHandle connectionHandle;
		internal LogEventHandler logHandlers;
		internal Delegate syncTransformSchemaHandlers;
		internal Delegate syncTransformRowHandlers;

		internal abstract DbConnectionStringBuilder ConnString { get; }
		internal abstract ConnectionHandle DataConnection { get; }
		internal abstract void Initialize();

		/// <summary>Opens the data connection; the runtime licence is checked first.</summary>
		public override void Open() {
			ConnectionHandle handle = DataConnection;
			GoogleSheetsConnection self = this as GoogleSheetsConnection;
			if (self != null) self.ValidateRuntimeLicense();
			if (logHandlers != null) handle.Log(delegate (object sender, string message) { LogEventHandler h = logHandlers; if (h != null) h(this, message); });
			handle.Open();
		}

		public override void Close() {
			if (connectionHandle != null) connectionHandle.Close();
		}

		/// <summary>Drops the data connection, the settings and the parsed string, so the next use starts from the connection string again.</summary>
		internal void ReleaseConnection() {
			Close();
			connectionHandle = null;
			connectionProperties = new Hashtable();
			GoogleSheetsConnection self = this as GoogleSheetsConnection;
			if (self != null) self.connString = null;
		}

		internal void CommitTransaction() { DataConnection.Commit(); }
		internal void RollbackTransaction() { DataConnection.GetDataAccess().RollbackTransaction(); }

		internal void TestConnectionImpl() {
			if (State != ConnectionState.Open) Open();
			DataConnection.GetDataAccess().TestConnection();
		}

		/// <summary>The settings in force, by name.</summary>
		internal Hashtable LastResultTable() {
			Hashtable result = new Hashtable();
			foreach (string name in DataConnection.ListConnectionPropertyNames()) result[name] = DataConnection.GetConnectionProperty(name);
			return result;
		}

		/// <summary>Sets the name=value pairs of a configuration text on the connection and returns them as set.</summary>
		internal string ConfigImplementation(ConfigRequest request) {
			DbConnectionStringBuilder written = new DbConnectionStringBuilder();
			foreach (KeyValuePair<string, string> pair in request.Pairs) {
				connectionProperties[ErrorContext.SpacelessNormalize(pair.Key)] = pair.Value;
				if (connectionHandle != null) connectionHandle.SetConnectionProperty(ErrorContext.SpacelessNormalize(pair.Key), pair.Value);
				written[pair.Key] = pair.Value;
			}
			return written.ConnectionString;
		}

		/// <summary>MetaDataCollections, Tables, Views, Columns, Procedures and ProcedureParameters, from the data connection.</summary>
		internal DataTable GetSchemaImpl(string collection, string[] restrictions) {
			if (State != ConnectionState.Open) Open();
			ConnectionHandle connection = DataConnection;
			string r0 = Restriction(restrictions, 0), r1 = Restriction(restrictions, 1), r2 = Restriction(restrictions, 2);
			DataTable table = new DataTable(collection);
			if (ErrorContext.EqualsIC(collection, SchemaCollections.MetaDataCollections)) {
				table.Columns.Add("CollectionName"); table.Columns.Add("NumberOfRestrictions", typeof(int)); table.Columns.Add("NumberOfIdentifierParts", typeof(int));
				foreach (string name in new string[] { SchemaCollections.MetaDataCollections, SchemaCollections.Tables, SchemaCollections.Views, SchemaCollections.Columns, SchemaCollections.Procedures, SchemaCollections.ProcedureParameters })
					table.Rows.Add(name, name == SchemaCollections.MetaDataCollections ? 0 : 3, 3);
			} else if (ErrorContext.EqualsIC(collection, SchemaCollections.Tables) || ErrorContext.EqualsIC(collection, SchemaCollections.Views)) {
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("TABLE_TYPE"); table.Columns.Add("DESCRIPTION");
				TableInfo[] tables = ErrorContext.EqualsIC(collection, SchemaCollections.Tables) ? connection.GetTables(r0, r1, r2) : connection.GetViews(r0, r1, r2);
				// A table is listed as a BASE TABLE, as the schema collections name it (the add-in lists those).
				foreach (TableInfo t in tables ?? new TableInfo[0]) table.Rows.Add(t.GetCatalogName(), t.GetSchemaName(), t.GetTableName(), ErrorContext.EqualsIC(t.GetTableType(), "TABLE") ? "BASE TABLE" : t.GetTableType(), t.GetDescription());
			} else if (ErrorContext.EqualsIC(collection, SchemaCollections.Columns)) {
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("COLUMN_NAME");
				table.Columns.Add("DATA_TYPE"); table.Columns.Add("ORDINAL_POSITION", typeof(int)); table.Columns.Add("IS_NULLABLE", typeof(bool)); table.Columns.Add("IS_KEY", typeof(bool)); table.Columns.Add("DESCRIPTION");
				foreach (ColumnInfo c in connection.GetColumns(r0, r1, r2) ?? new ColumnInfo[0]) table.Rows.Add(c.GetCatalogName(), c.GetSchemaName(), c.GetTableName(), c.GetColumnName(), c.GetDataTypeName(), c.GetOrdinal(), c.GetIsNullable(), c.GetIsKey(), c.GetDescription());
			} else if (ErrorContext.EqualsIC(collection, SchemaCollections.Procedures)) {
				table.Columns.Add("SPECIFIC_CATALOG"); table.Columns.Add("SPECIFIC_SCHEMA"); table.Columns.Add("SPECIFIC_NAME");
				foreach (SpInfo p in connection.GetProcedures(r0, r1, r2) ?? new SpInfo[0]) table.Rows.Add(p.GetCatalogName(), p.GetSchemaName(), p.GetProcedureName());
			} else if (ErrorContext.EqualsIC(collection, SchemaCollections.ProcedureParameters)) {
				table.Columns.Add("SPECIFIC_NAME"); table.Columns.Add("PARAMETER_NAME"); table.Columns.Add("PARAMETER_MODE");
				foreach (SpParameterInfo p in connection.GetProcedureParameters(r0, r1, r2) ?? new SpParameterInfo[0]) table.Rows.Add(r2, p.GetParameterName(), p.GetParamType() == 2 ? "INOUT" : p.GetParamType() == 4 || p.GetParamType() == 5 ? "OUT" : "IN");
			} else {
				throw new ApiException("500", "The schema collection {0} is not supported.", collection);
			}
			return table;
		}

		private static string Restriction(string[] restrictions, int i) { return restrictions != null && i < restrictions.Length ? restrictions[i] : null; }
	}

	/// <summary>The base of the public data adapter: its batch size and the connection of its commands.</summary>
	public abstract class AdapterBase : DbDataAdapter {
		private int batchSize = 1;
		protected abstract ConnectionBase GetConnection();
		internal int _getUpdateBatchSize() { return batchSize; }
		internal void _setUpdateBatchSize(int value) {
			if (value < 0) throw new ArgumentOutOfRangeException("value");
			batchSize = value;
		}
	}
}

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace SshTransport
{
	/// <summary>
	/// Connection settings by normalized name (see SecurityHelpers.Normalize).
	/// </summary>
	internal sealed class ConnectionProperties
	{
		private readonly Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		public void Set(string name, object value) { values[SecurityHelpers.Normalize(name)] = value == null ? null : Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture); }
		public bool ContainsKey(string name) { return values.ContainsKey(SecurityHelpers.Normalize(name)); }
		public string Get(string name) { string v; return values.TryGetValue(SecurityHelpers.Normalize(name), out v) ? v : null; }
		public ICollection<string> Names { get { return values.Keys; } }

		public ConnectionProperties Clone()
		{
			ConnectionProperties copy = new ConnectionProperties();
			foreach (KeyValuePair<string, string> pair in values) copy.values[pair.Key] = pair.Value;
			return copy;
		}
	}

	/// <summary>
	/// Receives the provider's log lines and hands them to the connection's Log event.
	/// </summary>
	internal sealed class LogSink
	{
		private readonly System.Data.CData.MySQL.MySQLConnection owner;

		public LogSink(System.Data.CData.MySQL.MySQLConnection owner) { this.owner = owner; }

		public void Write(int level, string message)
		{
			DataConnectionBase.LogEventHandler handler = owner.dlg_Log;
			if (handler != null) handler(owner, new DataConnectionBase.LogEventArgs(level, message));
		}
	}

	/// <summary>
	/// Names of the schema collections GetSchema serves.
	/// </summary>
	internal static class SchemaCollections
	{
		public const string MetaDataCollections = "MetaDataCollections";
		public const string Databases = "Databases";
		public const string Tables = "Tables";
		public const string Views = "Views";
		public const string Columns = "Columns";
		public const string Procedures = "Procedures";
	}

	/// <summary>
	/// Turns any failure of the layers below into the provider's DbException.
	/// </summary>
	internal static class ExceptionTranslator
	{
		public static Exception Translate(Exception ex)
		{
			if (ex is System.Data.Common.DbException || ex is ArgumentException) return ex;
			return new System.Data.CData.MySQL.MySQLException(ex.Message, ex);
		}
	}

	/// <summary>
	/// A "name" or "name=value" configuration expression given to MySQLConnection.Config.
	/// </summary>
	internal sealed class ConfigParser
	{
		public readonly string Name;
		public readonly string Value;

		public ConfigParser(string expression)
		{
			int eq = expression == null ? -1 : expression.IndexOf('=');
			Name = (eq < 0 ? expression : expression.Substring(0, eq)) ?? "";
			Name = Name.Trim();
			Value = eq < 0 ? null : expression.Substring(eq + 1);
		}
	}

	/// <summary>
	/// Functions registered with MySQLConnection.RegisterFunction, offered to every connection.
	/// </summary>
	internal static class FunctionRegistry
	{
		private static readonly List<IFunction> functions = new List<IFunction>();

		public static void Register(IFunction function) { lock (functions) functions.Add(function); }
		public static IFunction[] GetAll() { lock (functions) return functions.ToArray(); }
	}

	/// <summary>
	/// A connection string that was opened, with the builder made from it.
	/// </summary>
	internal sealed class ConnectionInfo
	{
		public object Properties;
	}

	/// <summary>
	/// Connection strings already known to the provider, with their parsed settings.
	/// </summary>
	internal sealed class ConnectionManager
	{
		private static readonly ConnectionManager instance = new ConnectionManager();
		private readonly Dictionary<string, ConnectionInfo> providers = new Dictionary<string, ConnectionInfo>();

		public static ConnectionManager GetInstance() { return instance; }

		public ConnectionInfo GetProvider(string connectionString)
		{
			ConnectionInfo info;
			lock (providers) return (connectionString != null && providers.TryGetValue(connectionString, out info)) ? info : null;
		}

		public void Register(string connectionString, ConnectionInfo info)
		{
			lock (providers) providers[connectionString ?? ""] = info;
		}

		public void ClearPool(string connectionString)
		{
			lock (providers) providers.Remove(connectionString ?? "");
		}

		public void ClearAll()
		{
			lock (providers) providers.Clear();
		}
	}

	/// <summary>
	/// The base of MySQLConnection: holds the connection string, the settings and the connection
	/// handle, opens and closes the handle (after the licence check of MySQLConnection) and serves
	/// GetSchema.
	/// </summary>
	public abstract class DataConnectionBase : DbConnection
	{
		public delegate void LogEventHandler(object sender, LogEventArgs e);

		public class LogEventArgs : EventArgs
		{
			public readonly int Level;
			public readonly string Message;

			public LogEventArgs(int level, string message) { Level = level; Message = message; }
		}

		internal string connectionString;
		internal DataConnectionHandle _dataConnection;
		internal ConnectionProperties connectionProperties = new ConnectionProperties();
		internal LogEventHandler dlg_Log;
		internal System.Data.CData.MySQL.SyncTransformEventHandler dlg_SyncTransformSchema;
		internal System.Data.CData.MySQL.SyncTransformEventHandler dlg_SyncTransform;
		private Hashtable lastResult = new Hashtable();

		internal abstract DbConnectionStringBuilder ConnString { get; }
		internal abstract DataConnectionHandle DataConnection { get; }
		internal abstract void Initialize();

		protected void CheckConnectionOpen()
		{
			if (State == ConnectionState.Open)
			{
				throw new InvalidOperationException("The connection is already open.");
			}
		}

		public override void Open()
		{
			if (_dataConnection == null)
			{
				Initialize();
			}
			System.Data.CData.MySQL.MySQLConnection connection = this as System.Data.CData.MySQL.MySQLConnection;
			if (connection != null)
			{
				connection.connString = (System.Data.CData.MySQL.MySQLConnectionStringBuilder)ConnString;
				connection.CheckLicenseKey();
				if (connection.dlg_Log != null) _dataConnection.SetLogger(new LogSink(connection));
			}
			_dataConnection.Open();
		}

		public override void Close()
		{
			if (_dataConnection != null)
			{
				_dataConnection.Close();
			}
		}

		internal void OpenAndLoadConfig()
		{
			Open();
			_dataConnection.TestConnection();
		}

		internal Hashtable LastResult()
		{
			if (_dataConnection != null) lastResult["RowsAffected"] = _dataConnection.GetLastRowsAffected();
			return lastResult;
		}

		internal string ExecuteConfig(ConfigParser expression)
		{
			if (expression.Value != null)
			{
				connectionProperties.Set(expression.Name, expression.Value);
				if (_dataConnection != null) _dataConnection.SetConnectionProperty(SecurityHelpers.Normalize(expression.Name), expression.Value);
				return expression.Value;
			}
			return _dataConnection != null ? _dataConnection.GetConnectionProperty(SecurityHelpers.Normalize(expression.Name)) : connectionProperties.Get(expression.Name);
		}

		internal DataTable GetSchemaInternal(string collection, string[] restrictions)
		{
			if (State != ConnectionState.Open) Open();
			return _dataConnection.GetSchema(collection, restrictions);
		}
	}
}

/*
 * Forms the abstract base of the provider's connection: it keeps the connection string, a settings
 * bag and a handle created on first use, and passes Open, Close, configuration and schema requests
 * on to that handle. On first use Open creates the handle through Initialize. For the provider's
 * connection class it also applies the builder, runs CheckLicenseKey and wires the Log event
 * before opening the handle. GetSchemaInternal opens the connection when needed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace SshTransport
{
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
		/// <summary>
		/// Reused across calls; LastResult overwrites its RowsAffected entry each time, so callers
		/// see the latest count (-1 when the last query gave no result).
		/// </summary>
		private Hashtable lastResult = new Hashtable();

		internal abstract DbConnectionStringBuilder ConnString { get; }
		internal abstract DataConnectionHandle DataConnection { get; }
		internal abstract void Initialize();

		/// <summary>
		/// Throws only when State is Open, despite the method's name.
		/// </summary>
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
				// The lambda reads dlg_Log on each message, so handlers changed after Open still
				// apply; a sink is attached only if a handler existed when Open ran.
				if (connection.dlg_Log != null) _dataConnection.SetLogger(new LogSink((level, message) => { LogEventHandler handler = connection.dlg_Log; if (handler != null) handler(connection, new LogEventArgs(level, message)); }));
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

		/// <summary>
		/// With a value, stores it in the local bag and, when a handle exists, on the handle too,
		/// then returns it. Without a value, reads from the handle when one exists, else from the
		/// local bag.
		/// </summary>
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

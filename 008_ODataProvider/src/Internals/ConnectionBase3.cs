using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The base of the public connection: the raw connection string (avl), the option table (o) the
	/// connection fills from its settings, the data connection (g) made from them, the log and sync
	/// handlers (avj, avk, M), opening and closing, the connection test, transactions, the last
	/// result, configuration texts and the schema collections.
	/// </summary>
	public abstract class ConnectionBase3 : DbConnection
	{
		/// <summary>The handler of the connection's log lines.</summary>
		public delegate void qS(object sender, string message);

		internal string avl;
		internal StringDictionary<string, object> o = new StringDictionary<string, object>();
		internal SharePointConnection2 g;
		internal qS avj;
		internal Delegate avk;
		internal Delegate M;

		internal abstract DbConnectionStringBuilder ConnString { get; }
		internal abstract SharePointConnection2 DataConnection { get; }
		internal abstract void Initialize();

		/// <summary>The runtime licence check the commands run before they read the site.</summary>
		internal abstract void ValidateRuntimeKey();

		/// <summary>The data connection once made, or null.</summary>
		internal SharePointConnection2 GetConnectionSettings()
		{
			return g;
		}

		/// <summary>How the data connection makes the statements of a command.</summary>
		internal ExecutionTypes GetExecutionType()
		{
			return DataConnection.CreateProviderInfo();
		}

		internal StatementExecutor BuildStatement(int commandType, string commandText)
		{
			return GetExecutionType().GetStatement(DataConnection, commandType, commandText);
		}

		/// <summary>Opens the data connection with the options of the option table (again after a close, which drops them there).</summary>
		public override void Open()
		{
			SharePointConnection2 connection = DataConnection;
			connection.a(o);
			if (avj != null)
			{
				connection.SetLogSink(new LogHandlerSink(this));
			}
			connection.Open();
		}

		public override void Close()
		{
			if (g != null)
			{
				g.Close();
			}
		}

		/// <summary>The connection string changed: the data connection and the options taken from the old one go (the parsed settings stay until ConnString makes them again).</summary>
		internal void e()
		{
			Close();
			g = null;
			o = new StringDictionary<string, object>();
		}

		/// <summary>The settings in force on the data connection, by name (GetLastResult).</summary>
		internal Hashtable G()
		{
			Hashtable result = new Hashtable();
			SharePointConnection2 connection = DataConnection;
			foreach (string name in connection.ListConnectionPropertyNames())
			{
				result[name] = connection.GetRawConnectionProperty(name);
			}
			return result;
		}

		/// <summary>Opens when needed and lets the data connection reach the site.</summary>
		internal void X()
		{
			if (State != ConnectionState.Open)
			{
				Open();
			}
			g.TestConnection();
		}

		internal void CommitTransaction()
		{
			g.CommitTransaction();
		}

		internal void RollbackTransaction()
		{
			g.RollbackTransaction();
		}

		/// <summary>Sets the name=value pairs of a configuration text as options and returns them as set.</summary>
		internal string G(ConfigQuery config)
		{
			System.Text.StringBuilder written = new System.Text.StringBuilder();
			foreach (ParsedSettings pair in config.Pairs)
			{
				o.s(StringHelper.ToLowerCase(pair.E), pair.M);
				if (g != null)
				{
					g.SetConnectionValue(StringHelper.ToLowerCase(pair.E), pair.M);
				}
				written.Append(pair.E).Append('=').Append(pair.M).Append(';');
			}
			return written.ToString();
		}

		/// <summary>The schema collections (MetaDataCollections, Tables, Views, Columns, Procedures, ProcedureParameters), read behind the licence check as the commands are.</summary>
		internal DataTable G(string collection, string[] restrictions)
		{
			if (State != ConnectionState.Open)
			{
				Open();
			}
			ValidateRuntimeKey();
			SharePointConnection2 connection = g;
			string r0 = Restriction(restrictions, 0), r1 = Restriction(restrictions, 1), r2 = Restriction(restrictions, 2);
			DataTable table = new DataTable(collection);
			if (StringHelper.EqualsIgnoreCase(collection, SchemaCollections.X))
			{
				table.Columns.Add("CollectionName");
				table.Columns.Add("NumberOfRestrictions", typeof(int));
				table.Columns.Add("NumberOfIdentifierParts", typeof(int));
				foreach (string name in new string[] { SchemaCollections.X, "Tables", "Views", "Columns", "Procedures", SchemaCollections.ProcedureParameters })
				{
					table.Rows.Add(name, name == SchemaCollections.X ? 0 : 3, 3);
				}
			}
			else if (StringHelper.EqualsIgnoreCase(collection, "Tables") || StringHelper.EqualsIgnoreCase(collection, "Views"))
			{
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("TABLE_TYPE"); table.Columns.Add("DESCRIPTION");
				TableInfo[] tables = StringHelper.EqualsIgnoreCase(collection, "Views") ? connection.GetViews(r0, r1, r2) : connection.GetTables(r0, r1, r2);
				foreach (TableInfo t in tables)
				{
					table.Rows.Add(t.GetCatalogName(), t.GetSchemaName(), t.GetTableName(), t.GetTableType(), t.GetDescription());
				}
			}
			else if (StringHelper.EqualsIgnoreCase(collection, "Columns"))
			{
				table.Columns.Add("TABLE_CATALOG"); table.Columns.Add("TABLE_SCHEMA"); table.Columns.Add("TABLE_NAME"); table.Columns.Add("COLUMN_NAME");
				table.Columns.Add("DATA_TYPE"); table.Columns.Add("ORDINAL_POSITION", typeof(int)); table.Columns.Add("IS_NULLABLE", typeof(bool)); table.Columns.Add("IS_KEY", typeof(bool)); table.Columns.Add("DESCRIPTION");
				foreach (ColumnInfo c in connection.GetColumns(r0, r1, r2))
				{
					table.Rows.Add(c.GetCatalogName(), c.GetSchemaName(), c.GetTableName(), c.GetColumnName(), c.GetDataTypeName(), c.GetOrdinal(), c.GetIsNullable(), c.GetIsKey(), c.GetDescription());
				}
			}
			else if (StringHelper.EqualsIgnoreCase(collection, "Procedures"))
			{
				table.Columns.Add("SPECIFIC_CATALOG"); table.Columns.Add("SPECIFIC_SCHEMA"); table.Columns.Add("SPECIFIC_NAME");
				foreach (SpInfo p in connection.GetProcedures(r0, r1, r2))
				{
					table.Rows.Add(p.GetCatalogName(), p.GetSchemaName(), p.GetProcedureName());
				}
			}
			else if (StringHelper.EqualsIgnoreCase(collection, SchemaCollections.ProcedureParameters))
			{
				table.Columns.Add("PARAMETER_NAME"); table.Columns.Add("DATA_TYPE", typeof(Type)); table.Columns.Add("PARAMETER_MODE");
				foreach (SpParameterInfo p in connection.GetProcedureParameters(null, null, r0 ?? r2))
				{
					table.Rows.Add(p.GetParameterName(), typeof(string), p.GetParamType() == 2 ? "INOUT" : p.GetParamType() == 4 || p.GetParamType() == 5 ? "OUT" : "IN");
				}
			}
			else
			{
				throw ExceptionFactory.CreateExceptionWithText(500, ExceptionFactory.FormatMessage("The requested collection ({0}) is not defined.", collection));
			}
			return table;
		}

		private static string Restriction(string[] restrictions, int i)
		{
			return restrictions != null && restrictions.Length > i ? restrictions[i] : null;
		}

		/// <summary>Hands the data connection's log lines to the connection's Log handlers.</summary>
		private sealed class LogHandlerSink : ILogSink
		{
			private readonly ConnectionBase3 owner;

			public LogHandlerSink(ConnectionBase3 owner) { this.owner = owner; }

			public void Log(int level, string message)
			{
				qS handler = owner.avj;
				if (handler != null) handler(owner, message);
			}
		}
	}

	/// <summary>
	/// The base of the provider's data adapter. With an update batch size other than 1 the changed
	/// rows' commands are collected and run one after the other when the batch is executed.
	/// </summary>
	public abstract class DataAdapterBase : DbDataAdapter
	{
		private int batchSize = 1;
		private List<IDbCommand> batchCommands;
		private List<int> batchResults;
		private List<Exception> batchErrors;

		protected abstract ConnectionBase3 GetConnection();

		internal int GetUpdateBatchSize()
		{
			return batchSize;
		}

		internal void SetUpdateBatchSize(int value)
		{
			if (value < 0)
			{
				throw new ArgumentOutOfRangeException("value");
			}
			batchSize = value;
		}

		protected override void InitializeBatching()
		{
			batchCommands = new List<IDbCommand>();
			batchResults = new List<int>();
			batchErrors = new List<Exception>();
		}

		protected override int AddToBatch(IDbCommand command)
		{
			batchCommands.Add((IDbCommand)((ICloneable)command).Clone());
			return batchCommands.Count - 1;
		}

		protected override void ClearBatch()
		{
			batchCommands.Clear();
			batchResults.Clear();
			batchErrors.Clear();
		}

		protected override int ExecuteBatch()
		{
			int total = 0;
			Exception first = null;
			foreach (IDbCommand command in batchCommands)
			{
				try
				{
					int affected = command.ExecuteNonQuery();
					batchResults.Add(affected);
					batchErrors.Add(null);
					total += Math.Max(affected, 0);
				}
				catch (Exception ex)
				{
					batchResults.Add(0);
					batchErrors.Add(ex);
					if (first == null) first = ex;
				}
			}
			if (first != null) throw first;
			return total;
		}

		protected override void TerminateBatching()
		{
			batchCommands = null;
			batchResults = null;
			batchErrors = null;
		}

		protected override IDataParameter GetBatchedParameter(int commandIdentifier, int parameterIndex)
		{
			IDbCommand command = batchCommands[commandIdentifier];
			if (parameterIndex < 0 || parameterIndex >= command.Parameters.Count)
			{
				throw new ArgumentOutOfRangeException("parameterIndex");
			}
			return (IDataParameter)command.Parameters[parameterIndex];
		}

		protected override bool GetBatchedRecordsAffected(int commandIdentifier, out int recordsAffected, out Exception error)
		{
			recordsAffected = commandIdentifier < batchResults.Count ? batchResults[commandIdentifier] : 0;
			error = commandIdentifier < batchErrors.Count ? batchErrors[commandIdentifier] : null;
			return true;
		}
	}
}

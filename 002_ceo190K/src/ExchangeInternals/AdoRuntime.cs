using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using ceo190K;
using EvdeFen.Sql;

namespace EvdeFen.ADO.NET.Exchange {
	/// <summary>
	/// The part of the provider's connection that the engine's statement layer uses: the engine
	/// connection over the data connection (GetConnection) and its statement factory.
	/// </summary>
	public abstract class BaseConnection : DbConnection {
		private Connection connection;

		internal abstract ExchangeDataConnection DataConnection { get; }

		/// <summary>The data access the engine runs statements through.</summary>
		internal abstract IDataAccess GetDataAccess();

		/// <summary>The engine connection over this connection's data connection, made on first use.</summary>
		internal Connection GetConnection() {
			if (connection == null || connection.GetDataConnection() != DataConnection) {
				connection = new Connection(DataConnection, GetDataAccess(), TimeZoneOption.Default);
			}
			return connection;
		}

		internal StatementFactory GetStatementFactory() {
			return GetConnection().GetStatementFactory();
		}
	}

	/// <summary>
	/// The base of the provider's data adapter. With an update batch size other than 1 the changed
	/// rows' commands are collected and run one after the other when the batch is executed.
	/// </summary>
	public abstract class DataAdapterBase : DbDataAdapter {
		private int batchSize = 1;
		private List<IDbCommand> batchCommands;
		private List<int> batchResults;
		private List<Exception> batchErrors;

		protected abstract BaseConnection GetConnection();

		internal int GetUpdateBatchSize() {
			return batchSize;
		}

		internal void SetUpdateBatchSize(int value) {
			if (value < 0) {
				throw new ArgumentOutOfRangeException("value");
			}
			batchSize = value;
		}

		protected override void InitializeBatching() {
			batchCommands = new List<IDbCommand>();
			batchResults = new List<int>();
			batchErrors = new List<Exception>();
		}

		protected override int AddToBatch(IDbCommand command) {
			batchCommands.Add((IDbCommand)((ICloneable)command).Clone());
			return batchCommands.Count - 1;
		}

		protected override void ClearBatch() {
			batchCommands.Clear();
			batchResults.Clear();
			batchErrors.Clear();
		}

		protected override int ExecuteBatch() {
			int total = 0;
			Exception first = null;
			foreach (IDbCommand command in batchCommands) {
				try {
					int affected = command.ExecuteNonQuery();
					batchResults.Add(affected);
					batchErrors.Add(null);
					total += Math.Max(affected, 0);
				}
				catch (Exception ex) {
					batchResults.Add(0);
					batchErrors.Add(ex);
					if (first == null) {
						first = ex;
					}
				}
			}
			if (first != null) {
				throw first;
			}
			return total;
		}

		protected override void TerminateBatching() {
			batchCommands = null;
			batchResults = null;
			batchErrors = null;
		}

		protected override IDataParameter GetBatchedParameter(int commandIdentifier, int parameterIndex) {
			IDbCommand command = batchCommands[commandIdentifier];
			if (parameterIndex < 0 || parameterIndex >= command.Parameters.Count) {
				throw new ArgumentOutOfRangeException("parameterIndex");
			}
			return (IDataParameter)command.Parameters[parameterIndex];
		}

		protected override bool GetBatchedRecordsAffected(int commandIdentifier, out int recordsAffected, out Exception error) {
			recordsAffected = commandIdentifier < batchResults.Count ? batchResults[commandIdentifier] : 0;
			error = commandIdentifier < batchErrors.Count ? batchErrors[commandIdentifier] : null;
			return true;
		}
	}

	/// <summary>Formats the provider's messages.</summary>
	internal static class Messages {
		internal static string Format(string format, object[] args) {
			return string.Format(CultureInfo.InvariantCulture, format, args);
		}
	}
}

namespace ceo190K {
	/// <summary>
	/// The connection properties as rows (sys_connection_props): built from records of 11 strings
	/// (display name, description, type, values, default, category, required, value, session flag,
	/// sensitive flag, property name); B counts or adds rows, Y reads one, G sorts them by name,
	/// L gives them all.
	/// </summary>
	internal sealed class ConnectionPropertyRows {
		/// <summary>The marker for rows added after the table was built.</summary>
		internal const int U = 1;
		private static readonly string[] Columns = { "Name", "ShortDescription", "Type", "Values", "Default", "Category", "Required", "Value", "IsSessionProperty", "IsSensitive", "PropertyName" };
		private readonly SimpleList<OperationItem> rows = new SimpleList<OperationItem>();

		public ConnectionPropertyRows(string[] records) {
			for (int i = 0; i + Columns.Length <= records.Length; i += Columns.Length) {
				string[] record = new string[Columns.Length];
				Array.Copy(records, i, record, 0, Columns.Length);
				B(record, 0);
			}
		}

		internal int B() {
			return rows.Count;
		}

		internal void B(string[] record, int kind) {
			OperationItem row = new OperationItem();
			for (int i = 0; i < Columns.Length && i < record.Length; i++) {
				row.ReplaceAttribute(Columns[i], record[i]);
			}
			rows.Add(row);
		}

		internal OperationItem Y(int index) {
			return rows[index];
		}

		internal void G() {
			rows.Sort((a, b) => string.Compare(a.GetAttribute("Name"), b.GetAttribute("Name"), StringComparison.OrdinalIgnoreCase));
		}

		internal SimpleList<OperationItem> L() {
			return rows;
		}
	}

	/// <summary>The licence state of the provider: its text and the days left on a trial.</summary>
	internal sealed class tg {
		internal readonly string Text;
		internal readonly int DaysLeft;

		internal tg(string text, int daysLeft) {
			Text = text;
			DaysLeft = daysLeft;
		}
	}
}

/*
 * Adapts MySQLCommand objects to DbDataAdapter. The typed command properties read and write the
 * base class's slots, and the constructors build the select command from text plus either a
 * connection or a connection string.
 */
using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.MySQL
{
	/// <summary>
	/// Fills a DataSet from a MySQLCommand and writes changes back through its insert, update and
	/// delete commands.
	/// </summary>
	public class MySQLDataAdapter : DbDataAdapter, IDbDataAdapter, ICloneable
	{
		public MySQLDataAdapter() { }
		public MySQLDataAdapter(MySQLCommand selectCommand) { SelectCommand = selectCommand; }
		public MySQLDataAdapter(string selectCommandText, MySQLConnection connection) : this(new MySQLCommand(selectCommandText, connection)) { }
		/// <summary>
		/// The connection is created here and handed to the new select command; the adapter keeps
		/// no other reference to it.
		/// </summary>
		public MySQLDataAdapter(string selectCommandText, string connectionString) : this(new MySQLCommand(selectCommandText, new MySQLConnection(connectionString))) { }

		public new MySQLCommand SelectCommand { get { return (MySQLCommand)base.SelectCommand; } set { base.SelectCommand = value; } }
		public new MySQLCommand InsertCommand { get { return (MySQLCommand)base.InsertCommand; } set { base.InsertCommand = value; } }
		public new MySQLCommand UpdateCommand { get { return (MySQLCommand)base.UpdateCommand; } set { base.UpdateCommand = value; } }
		public new MySQLCommand DeleteCommand { get { return (MySQLCommand)base.DeleteCommand; } set { base.DeleteCommand = value; } }

		object ICloneable.Clone()
		{
			// Each non-null command is copied through the MySQLCommand copy constructor, so the
			// clone gets its own command objects; null commands stay null and no other adapter
			// setting is set on the copy.
			MySQLDataAdapter copy = new MySQLDataAdapter();
			if (SelectCommand != null) copy.SelectCommand = new MySQLCommand(SelectCommand);
			if (InsertCommand != null) copy.InsertCommand = new MySQLCommand(InsertCommand);
			if (UpdateCommand != null) copy.UpdateCommand = new MySQLCommand(UpdateCommand);
			if (DeleteCommand != null) copy.DeleteCommand = new MySQLCommand(DeleteCommand);
			return copy;
		}
	}
}

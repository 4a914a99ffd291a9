using System;
using System.Collections;
using System.Data.Common;

namespace System.Data.CData.MySQL
{
	/// <summary>Raised for a schema or row transformation of a synchronisation.</summary>
	public delegate void SyncTransformEventHandler(object sender, EventArgs e);

	/// <summary>
	/// Tells the provider which schema each table belongs to (MySQLConnection.SetSchemaDefinition).
	/// </summary>
	public interface ISchemaDefinition
	{
		IList ListSchemas();
		string GetSchema(string tableName);
	}

	/// <summary>An error reported by the provider or the server.</summary>
	public class MySQLException : DbException
	{
		public MySQLException(string message) : base(message) { }
		public MySQLException(string message, Exception inner) : base(message, inner) { }
	}
}

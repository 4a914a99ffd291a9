/*
 * Lets generic ADO.NET code create this provider's command, connection, connection string builder,
 * adapter and parameter, each as a new default instance.
 */
using System;
using System.Data.Common;

namespace System.Data.CData.MySQL
{
	/// <summary>
	/// Makes the provider's ADO.NET objects; Instance is the one factory.
	/// </summary>
	public sealed class MySQLProviderFactory : DbProviderFactory
	{
		/// <summary>
		/// Created once when the class initializes, and shared by all callers.
		/// </summary>
		public static readonly MySQLProviderFactory Instance = new MySQLProviderFactory();

		private MySQLProviderFactory() { }

		public override DbCommand CreateCommand() { return new MySQLCommand(); }
		public override DbConnection CreateConnection() { return new MySQLConnection(); }
		public override DbConnectionStringBuilder CreateConnectionStringBuilder() { return new MySQLConnectionStringBuilder(); }
		public override DbDataAdapter CreateDataAdapter() { return new MySQLDataAdapter(); }
		public override DbParameter CreateParameter() { return new MySQLParameter(); }
	}
}

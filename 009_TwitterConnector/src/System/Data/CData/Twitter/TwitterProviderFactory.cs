/*
 * Gives generic ADO.NET code the provider's concrete types (connection, command, builder,
 * parameter and adapter) through the shared Instance.
 */
using System;
using System.Data.Common;

namespace System.Data.CData.Twitter
{
    /// <summary>
    /// Creates the provider's classes, for DbProviderFactories.
    /// </summary>
    public class TwitterProviderFactory : DbProviderFactory
    {
        /// <summary>
        /// DbProviderFactories reads the factory from this public static field named Instance.
        /// </summary>
        public static readonly TwitterProviderFactory Instance = new TwitterProviderFactory();

        public override DbConnection CreateConnection() { return new TwitterConnection(); }
        public override DbCommand CreateCommand() { return new TwitterCommand(); }
        public override DbConnectionStringBuilder CreateConnectionStringBuilder() { return new TwitterConnectionStringBuilder(); }
        public override DbParameter CreateParameter() { return new TwitterParameter(); }
        public override DbDataAdapter CreateDataAdapter() { return new TwitterDataAdapter(); }
    }
}

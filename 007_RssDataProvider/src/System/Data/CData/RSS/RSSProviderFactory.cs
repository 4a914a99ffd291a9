/*
 * Provides the provider's factory singleton, which creates its command, connection, connection
 * string builder, data adapter and parameter objects. Also defines the provider's exception type,
 * whose Wrap helper decides which errors pass through unchanged.
 */
namespace System.Data.CData.RSS
{
    using System.Data.Common;

    /// <summary>Creates the provider's classes (DbProviderFactories).</summary>
    public sealed class RSSProviderFactory : DbProviderFactory
    {
        public static readonly RSSProviderFactory Instance = new RSSProviderFactory();

        /// <summary>
        /// The constructor is private, so the static Instance is the only factory.
        /// </summary>
        private RSSProviderFactory() { }

        public override DbCommand CreateCommand() => new RSSCommand();

        public override DbConnection CreateConnection() => new RSSConnection();

        public override DbConnectionStringBuilder CreateConnectionStringBuilder() => new RSSConnectionStringBuilder();

        public override DbDataAdapter CreateDataAdapter() => new RSSDataAdapter();

        public override DbParameter CreateParameter() => new RSSParameter();
    }

    /// <summary>An error of the provider; the cause, if any, is the inner exception.</summary>
    [Serializable]
    public class RSSException : DbException
    {
        public RSSException(string message) : base(message) { }

        public RSSException(string message, Exception inner) : base(message, inner) { }

        protected RSSException(Runtime.Serialization.SerializationInfo info, Runtime.Serialization.StreamingContext context) : base(info, context) { }

        /// <summary>
        /// DbException, ArgumentException, InvalidOperationException and NotSupportedException are
        /// returned as they are. Any other exception becomes an RSSException with the same message,
        /// holding the original as its inner exception.
        /// </summary>
        internal static Exception Wrap(Exception e)
        {
            if (e is DbException || e is ArgumentException || e is InvalidOperationException || e is NotSupportedException) return e;
            return new RSSException(e.Message, e);
        }
    }
}

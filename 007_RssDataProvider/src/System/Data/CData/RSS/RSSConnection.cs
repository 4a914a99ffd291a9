namespace System.Data.CData.RSS
{
    using System.ComponentModel;
    using System.Data.Common;
    using System.Reflection;
    using RssDataProvider;

    /// <summary>
    /// A connection to one RSS or Atom feed (URI, Format). The feed is one read-only table (a view)
    /// named after the feed's title; its items are the rows.
    /// </summary>
    [DefaultProperty("ConnectionString")]
    public class RSSConnection : DbConnection, ICloneable
    {
        private string rtk;
        private string connectionString = "";
        private RSSConnectionStringBuilder builder;
        private FeedConnection feed;
        private ConnectionState state = ConnectionState.Closed;

        public RSSConnection() : this("") { }

        public RSSConnection(string connectionString) : this(connectionString, null) { }

        public RSSConnection(string connectionString, string rtk)
        {
            this.connectionString = connectionString ?? "";
            this.rtk = rtk;
        }

        public RSSConnection(RSSConnectionStringBuilder settings) : this(settings.ConnectionString, null) { }

        public RSSConnection(RSSConnectionStringBuilder settings, string rtk) : this(settings.ConnectionString, rtk) { }

        /// <summary>The runtime license key. An empty value keeps the key held; "-" clears it.</summary>
        [DefaultValue("")]
        [Browsable(false)]
        [Description("Runtime license key.")]
        public string RuntimeLicense
        {
            get { return rtk ?? ""; }
            set
            {
                if (!string.IsNullOrEmpty(value)) rtk = value;
                if (value == "-") rtk = null;
            }
        }

        internal RSSConnectionStringBuilder ConnectionStringBuilder
        {
            get
            {
                if (builder == null) builder = new RSSConnectionStringBuilder(connectionString);
                return builder;
            }
        }

        public override string ConnectionString
        {
            get { return connectionString; }
            set
            {
                if (state == ConnectionState.Open) throw new InvalidOperationException("The connection is already open.");
                connectionString = value ?? "";
                builder = null;
            }
        }

        public override int ConnectionTimeout
        {
            get
            {
                int timeout;
                return int.TryParse(ConnectionStringBuilder.Timeout, out timeout) ? timeout : 60;
            }
        }

        public override string Database => "RSS";

        public override string DataSource => ConnectionStringBuilder.URI;

        public override string ServerVersion => typeof(RSSConnection).Assembly.GetName().Version.ToString();

        public override ConnectionState State => state;

        public RSSProviderFactory ProviderFactory => RSSProviderFactory.Instance;

        protected override DbProviderFactory DbProviderFactory => RSSProviderFactory.Instance;

        /// <summary>
        /// Opens the connection. The runtime license is checked first (the key given to the
        /// connection, else the RTK setting).
        /// </summary>
        public override void Open()
        {
            if (state == ConnectionState.Open) return;
            string key = !string.IsNullOrEmpty(rtk) ? rtk : ConnectionStringBuilder.RTK;
            RuntimeLicenseValidator.Validate(typeof(RSSConnection), key);
            OpenFeed();
        }

        /// <summary>What Open does once the license check has passed.</summary>
        internal void OpenFeed()
        {
            try
            {
                feed = new FeedConnection(ConnectionStringBuilder);
                feed.Start();
            }
            catch (Exception e)
            {
                throw RSSException.Wrap(e);
            }
            state = ConnectionState.Open;
            OnStateChange(new StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open));
        }

        public override void Close()
        {
            if (state == ConnectionState.Closed) return;
            // The queries the connection ran (sys_querystats) go with it.
            if (feed != null) QueryCache.Remove(feed.GetConnectionId());
            feed = null;
            state = ConnectionState.Closed;
            OnStateChange(new StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed));
        }

        /// <summary>The feed behind an open connection.</summary>
        internal FeedConnection Feed
        {
            get
            {
                if (state != ConnectionState.Open || feed == null) throw new InvalidOperationException("Cannot execute a command on a closed connection.");
                return feed;
            }
        }

        /// <summary>Fetches the feed once, to see that it can be reached.</summary>
        public void TestConnection()
        {
            try
            {
                Feed.Test();
            }
            catch (Exception e)
            {
                throw RSSException.Wrap(e);
            }
        }

        public new RSSCommand CreateCommand() => new RSSCommand("", this);

        protected override DbCommand CreateDbCommand() => CreateCommand();

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            throw new NotSupportedException("The feed is read-only: transactions are not supported.");
        }

        public override void ChangeDatabase(string databaseName)
        {
        }

        public object Clone() => new RSSConnection(connectionString, rtk);

        public override DataTable GetSchema() => GetSchema("MetaDataCollections", null);

        public override DataTable GetSchema(string collectionName) => GetSchema(collectionName, null);

        /// <summary>
        /// The schema collections: MetaDataCollections, Tables and Views (the feed, as a view),
        /// Columns (the feed's item and channel columns). Restrictions: catalog, schema, table name
        /// (and table type for Tables; column name for Columns).
        /// </summary>
        public override DataTable GetSchema(string collectionName, string[] restrictionValues)
        {
            try
            {
                return RSSSchema.Get(this, collectionName, restrictionValues);
            }
            catch (ArgumentException)
            {
                throw;
            }
            catch (Exception e)
            {
                throw RSSException.Wrap(e);
            }
        }
    }

    /// <summary>
    /// The runtime license check. The validator that decides on a key is not part of this build,
    /// so no key passes: every key, and no key, is refused.
    /// </summary>
    internal static class RuntimeLicenseValidator
    {
        internal static void Validate(Type type, string key)
        {
            throw new LicenseException(type, null, string.IsNullOrEmpty(key)
                ? "No runtime license key was given."
                : "The runtime license key is not valid.");
        }
    }
}

/*
 * Implements the ADO.NET connection. It keeps the raw connection string, builds a
 * connection-string builder from it lazily, and copies the builder's settings into a
 * ConnectionInfo that commands reach through DataConnection and GetDataAccess. The licence is
 * checked in two places. The constructor validates an explicit key or asks the LicenseManager, and
 * Open calls ApplyLicenseState, which validates unless a key has already passed. State moves only
 * between Closed and Open, each change raising StateChange. Assigning ConnectionString closes an
 * open connection and drops both cached objects, so they are rebuilt from the new text.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.Common;

using Twitter.Connector;

namespace System.Data.CData.Twitter
{
    /// <summary>
    /// A connection to Twitter. Opening it checks the licence: a runtime key (given to the
    /// constructor, set through RuntimeLicense or the RTK setting) must pass the key validator.
    /// </summary>
    [LicenseProvider(typeof(TwitterConnectionExtraValues))]
    public class TwitterConnection : DbConnection, ICloneable
    {
        /// <summary>
        /// Shared by all instances as the key passed to LockContext and UnlockContext.
        /// </summary>
        private static readonly object licenseManagerLock = new object();
        private string rtk;
        /// <summary>
        /// Set only after a validation returns without throwing; ApplyLicenseState then returns at
        /// once on every later Open.
        /// </summary>
        private bool rtk_pass;
        /// <summary>
        /// Passed by reference to ValidateRuntimeKey; stays -1 until a validation runs.
        /// </summary>
        private int daysLeft = -1;
        /// <summary>
        /// The licence from LicenseManager.Validate; it stays null when an explicit key is given or
        /// when the runtime-path call throws.
        /// </summary>
        private System.ComponentModel.License lob;
        private string rawConnectionString = "";
        /// <summary>
        /// Built on first use by ConnString and reset to null whenever ConnectionString is
        /// assigned.
        /// </summary>
        private TwitterConnectionStringBuilder connString;
        /// <summary>
        /// Built by Initialize and reset to null whenever ConnectionString is assigned.
        /// </summary>
        private ConnectionInfo dataConnection;
        private ConnectionState state = ConnectionState.Closed;
        /// <summary>
        /// Only the latest transaction from BeginTransaction is held, and Close disposes it.
        /// </summary>
        private TwitterTransaction transaction;

        public TwitterConnection() : this("") { }
        /// <summary>
        /// The builder's string is read once here, so later edits to the builder do not reach this
        /// connection.
        /// </summary>
        public TwitterConnection(TwitterConnectionStringBuilder settings) : this(settings.ConnectionString, null) { }
        public TwitterConnection(TwitterConnectionStringBuilder settings, string rtk) : this(settings.ConnectionString, rtk) { }
        public TwitterConnection(string connectionString) : this(connectionString, null) { }

        /// <summary>
        /// An explicit runtime key is validated at once (and throws when refused). Without one,
        /// at run time the LicenseManager is asked with the connection's licence provider; a
        /// refusal there is not raised here, Open checks again.
        /// </summary>
        public TwitterConnection(string connectionString, string rtk)
        {
            rawConnectionString = connectionString ?? "";
            if (rtk != null)
            {
                // The key is kept so that Clone, CheckRuntimeLicense and RuntimeLicense can reuse
                // it.
                this.rtk = rtk;
                LicenseKeyStore.ValidateRuntimeKey(13, typeof(TwitterConnection), rtk, ref daysLeft);
                // Reached only if validation did not throw, so ApplyLicenseState skips the check
                // on Open.
                rtk_pass = true;
            }
            else if (System.ComponentModel.LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime)
            {
                // Locking the LicenseManager type and its context keeps other threads from
                // changing the licence context during this validation.
                lock (typeof(System.ComponentModel.LicenseManager))
                {
                    try
                    {
                        System.ComponentModel.LicenseManager.LockContext(licenseManagerLock);
                        lob = System.ComponentModel.LicenseManager.Validate(typeof(TwitterConnection), this);
                    }
                    catch (Exception)
                    {
                    }
                    finally
                    {
                        System.ComponentModel.LicenseManager.UnlockContext(licenseManagerLock);
                    }
                }
            }
            else
            {
                // Outside run time, Validate runs without the lock, and a refusal propagates out
                // of the constructor.
                lob = System.ComponentModel.LicenseManager.Validate(typeof(TwitterConnection), this);
            }
        }

        /// <summary>The runtime licence key.</summary>
        [Browsable(false)]
        [DefaultValue("")]
        public string RuntimeLicense
        {
            get { return rtk ?? ""; }
            set
            {
                // Null and "" are ignored. Assigning "-" first stores "-" here and then the next
                // check sets rtk to null, so "-" is the only way to clear the key.
                if (!string.IsNullOrEmpty(value))
                    rtk = value;
                if (value == "-")
                    rtk = null;
            }
        }

        public bool CheckRuntimeLicense
        {
            // True when the key check returns 0; a null key is passed as it is.
            get { return LicenseKeyStore.CheckRuntimeKey(13, rtk) == 0; }
        }

        internal TwitterConnectionStringBuilder ConnString
        {
            get
            {
                // Created on first access, so a malformed string fails here rather than when
                // ConnectionString is assigned.
                if (connString == null)
                    connString = new TwitterConnectionStringBuilder(rawConnectionString);
                return connString;
            }
        }

        public override string ConnectionString
        {
            get { return ConnString.ConnectionString; }
            set
            {
                // An open connection is closed first, raising StateChange, before the cached
                // objects are dropped.
                if (state == ConnectionState.Open)
                    Close();
                connString = null;
                dataConnection = null;
                rawConnectionString = value ?? "";
            }
        }

        /// <summary>The connection the provider's operations run on, with the settings of the connection string.</summary>
        internal ConnectionInfo DataConnection
        {
            get
            {
                // Built on first access. Open also calls Initialize, replacing any earlier
                // instance together with its state store.
                if (dataConnection == null)
                    Initialize();
                return dataConnection;
            }
        }

        public override int ConnectionTimeout
        {
            // 60 is passed as the fallback when converting the Timeout setting.
            get { return StringHelper.ToInt(ConnString.Timeout, 60); }
        }

        /// <summary>
        /// There is no database concept: Database is null and ChangeDatabase does nothing.
        /// </summary>
        public override string Database { get { return null; } }

        public override string DataSource { get { return ProviderInfo.DataSourceName; } }

        public override string ServerVersion { get { return ProviderInfo.ProviderVersion; } }

        public override ConnectionState State { get { return state; } }

        protected override DbProviderFactory DbProviderFactory { get { return TwitterProviderFactory.Instance; } }

        public TwitterProviderFactory ProviderFactory { get { return TwitterProviderFactory.Instance; } }

        public override void ChangeDatabase(string databaseName)
        {
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            return BeginTransaction(isolationLevel);
        }

        public new TwitterTransaction BeginTransaction(IsolationLevel isolationLevel)
        {
            // A new transaction replaces the stored one without disposing it; Close disposes only
            // the latest one.
            transaction = new TwitterTransaction(this, isolationLevel);
            return transaction;
        }

        public new TwitterTransaction BeginTransaction()
        {
            return BeginTransaction(IsolationLevel.ReadCommitted);
        }

        protected override DbCommand CreateDbCommand()
        {
            return new TwitterCommand("", this);
        }

        public new TwitterCommand CreateCommand()
        {
            return new TwitterCommand("", this);
        }

        /// <summary>
        /// Opens the connection once the licence check passes; opening an open connection does
        /// nothing.
        /// </summary>
        public override void Open()
        {
            if (state == ConnectionState.Open)
                return;
            // Runs on every Open from Closed, so the properties are re-read from the connection
            // string and the state store starts empty.
            Initialize();
            // A refused key throws here, before the state changes, so the connection stays Closed
            // and no StateChange is raised.
            ApplyLicenseState();
            ConnectionState original = state;
            state = ConnectionState.Open;
            OnStateChange(new StateChangeEventArgs(original, state));
        }

        public override void Close()
        {
            // The held transaction is disposed even when the connection is already closed.
            if (transaction != null)
            {
                transaction.Dispose();
                transaction = null;
            }
            if (state == ConnectionState.Closed)
                return;
            state = ConnectionState.Closed;
            // Always reports Open to Closed, the only transition that can reach this line.
            OnStateChange(new StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed));
        }

        /// <summary>
        /// The settings of the connection string become the data connection's properties, under
        /// their names without spaces (OAuth Access Token: oauthaccesstoken).
        /// </summary>
        private void Initialize()
        {
            ConnectionInfo info = new ConnectionInfo();
            TwitterConnectionStringBuilder builder = ConnString;
            foreach (string key in builder.Keys)
            {
                object value;
                // Null values are skipped. Others are converted with the invariant culture, so a
                // bool is stored as True or False and a decimal number uses '.'.
                if (builder.TryGetValue(key, out value) && value != null)
                    info.SetConnectionProperty(key.Replace(" ", "").ToLowerInvariant(), Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
            }
            // Assigned only after every property is set.
            dataConnection = info;
        }

        /// <summary>
        /// Checked once per connection: a key held or named by the RTK setting must pass the
        /// validator.
        /// </summary>
        internal void ApplyLicenseState()
        {
            if (rtk_pass)
                return;
            // The RTK setting is used only when no key is held, so a key from the constructor or
            // RuntimeLicense takes precedence over it.
            if (!string.IsNullOrEmpty(ConnString.RTK) && string.IsNullOrEmpty(rtk))
                rtk = ConnString.RTK;
            // With no key at all, rtk is null and the validator decides; rtk_pass is set only if
            // the call returns.
            LicenseKeyStore.ValidateRuntimeKey(13, typeof(TwitterConnection), rtk, ref daysLeft);
            rtk_pass = true;
        }

        /// <summary>
        /// The data access chain of the connection (TwitterProviderSetup.CreateDataAccess);
        /// SupportEnhancedSQL chooses the chain with the expression layer.
        /// </summary>
        internal EvdeFen.Sql.IDataAccess GetDataAccess()
        {
            EvdeFen.Sql.DataAccessOptions options = ConnString.SupportEnhancedSQL ? EvdeFen.Sql.DataAccessOptions.EnhancedQuery : EvdeFen.Sql.DataAccessOptions.Default;
            // Each command execution calls this method, passing DataConnection and so its state
            // store.
            return TwitterProviderSetup.CreateDataAccess(DataConnection, options);
        }

        public object Clone()
        {
            // The clone gets the string as the builder formats it, starts Closed, and has any held
            // key validated again in its constructor.
            return new TwitterConnection(ConnectionString, rtk);
        }

        protected override void Dispose(bool disposing)
        {
            // Close runs only on an explicit Dispose, not from a finalizer.
            if (disposing)
                Close();
            base.Dispose(disposing);
        }
    }
}

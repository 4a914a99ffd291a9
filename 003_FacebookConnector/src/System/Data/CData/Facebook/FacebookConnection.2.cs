using FacebookConnector;
using System;
using System.Data;
using System.Data.Common;
using System.Configuration;
using System.Diagnostics.CodeAnalysis;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.Reflection;
using System.Security.Permissions;
using System.Transactions;
using System.Security;

namespace System.Data.CData.Facebook
{
	#region FacebookConnection class
	/// <summary>Provides the Connection object for FacebookProvider</summary>
	/// <remarks>
	/// <para>
	/// A FacebookConnection object extends the DbConnection from
	/// the .NET Framework.
	/// </para>
	/// <para>
	/// Use the FacebookConnection to connect to a Facebook data store, and then pass the FacebookConnection into
	/// a FacebookCommand.
	/// </para>
	/// <para>
	/// The FacebookConnection uses the ConnectionString property to connect to the remote data store.
	/// A FacebookConnection object is not bound to any particular FacebookCommand object. This allows a connection
	/// to be reused for multiple commands.
	/// </para>
	/// </remarks>
	[DesignerAttribute("System.Data.CData.Facebook.FacebookConnectionDesigner, System.Data.CData.Facebook.Designer, Version=15.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	[ToolboxItem("System.Data.CData.Facebook.FacebookConnectionToolboxItem, System.Data.CData.Facebook.Designer, Version=15.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
    [LicenseProvider(typeof(FacebookConnectionExtraValues))]
	public class FacebookConnection : ConnectionBase, IDbConnection, IDisposable, ICloneable
	{
		#region Fields
		/// <summary>
		/// Holds all connection settings. Open copies them into the handler one by one, so a
		/// setting that exists only here has no effect until it is passed on there.
		/// </summary>
		internal FacebookConnectionStringBuilder connString = new FacebookConnectionStringBuilder();
        private string rtk;
        /// <summary>
        /// True once a licence check has passed, or was skipped on Mono. CheckLicense then does
        /// nothing more.
        /// </summary>
        private bool rtk_pass = false;
        private object uiContext = null;
        /// <summary>
        /// Passed by reference to the validator, which can update it; -1 until it does.
        /// </summary>
        private int daysLeft = -1;
        /// <summary>
        /// Token used to lock and unlock the LicenseManager context. The same object must be used
        /// for both calls.
        /// </summary>
        private static readonly object licenseManagerLock = new object();

        private System.ComponentModel.License lob;
        private static bool IsAndroid = false;
        private static System.Reflection.Assembly UIAssembly = null;
		#endregion

		#region Properties

        [ParenthesizePropertyName(true)]
        [Editor(typeof(AboutFacebookConnectionTypeEditor), typeof(UITypeEditor))]
        [DefaultValue("CData ADO.NET Provider for Facebook 2015 - www.cdata.example")]
        [Description("Information about the component. Click to visit the product web page.")]
        public string About 
        { 
            // Fixed text; the setter ignores assignments so that designers can serialize the
            // property without error.
            get { return "CData ADO.NET Provider for Facebook 2015 [Build 6017]"; } 
            set { }
        }

		/// <summary>
		/// Builds the one-row DataSourceInformation collection returned by schema lookups. Column
		/// types and row values must stay consistent, because DataRow checks each value against its
		/// column type.
		/// </summary>
		internal override DataTable GetDataSourceInformationTable()
		{
			DataTable md = new DataTable();
			md.Columns.Add(ConnectionBase.CompositeIdentifierColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.IdentifierCaseColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.IdentifierOpenQuoteColumn, typeof(string));
			md.Columns.Add(ConnectionBase.IdentifierCloseQuoteColumn, typeof(string));
			md.Columns.Add(ConnectionBase.ParameterMarkerPatternColumn, typeof(string));
			md.Columns.Add(ConnectionBase.ParameterMarkerFormatColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.ParameterNameMaxLengthColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.NamedParametersColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.QuotedIdentifierCaseColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.StatementSeparatorColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.StringLiteralColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.JoinSupportColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.SchemaColumn, typeof(bool));
			md.Columns.Add(ConnectionBase.SupportedJoinOperatorsColumn, typeof(int));
			md.Columns.Add(ConnectionBase.IdentifierPatternColumn, typeof(string));
			md.Columns.Add(ConnectionBase.ParameterNamePatternColumn, typeof(string));
			md.Columns.Add(ConnectionBase.MaximumVersionColumn, typeof(int));
			md.Columns.Add(ConnectionBase.DataSourceProductNameColumn, typeof(string));
			md.Columns.Add(ConnectionBase.DataSourceProductVersionColumn, typeof(string));
			md.Columns.Add(DbMetaDataColumnNames.NumberOfIdentifierParts, typeof(int));
			md.Columns.Add(ConnectionBase.GroupByBehaviorColumn, typeof(int));

			DataRow dr = md.NewRow();
			dr[ConnectionBase.CompositeIdentifierColumn] = false;
			dr[ConnectionBase.IdentifierCaseColumn] = true;
			// Quote characters default to square brackets unless the provider settings override
			// them globally.
			dr[ConnectionBase.IdentifierOpenQuoteColumn] = OperationRegistry.ProviderSettings.GetGlobal("IdentifierOpenQuote", "[");
			dr[ConnectionBase.IdentifierCloseQuoteColumn] = OperationRegistry.ProviderSettings.GetGlobal("IdentifierCloseQuote", "]");
			dr[ConnectionBase.ParameterMarkerPatternColumn] = "@";
			dr[ConnectionBase.ParameterMarkerFormatColumn] = true;
			dr[ConnectionBase.ParameterNameMaxLengthColumn] = false;
			dr[ConnectionBase.NamedParametersColumn] = false;
			dr[ConnectionBase.QuotedIdentifierCaseColumn] = false;
			dr[ConnectionBase.StatementSeparatorColumn] = false;
			dr[ConnectionBase.StringLiteralColumn] = false;
			dr[ConnectionBase.JoinSupportColumn] = false;
			dr[ConnectionBase.SchemaColumn] = false;

			// Builds a bit flag set from each outer-join capability that is reported. For example,
			// LEFT and INNER together give LeftOuter | Inner.
			SupportedJoinOperators _jops = SupportedJoinOperators.None;
			if (CapabilityChecker.IsSupported("OJ_CAPABILITIES", "LEFT", true))
				_jops |= SupportedJoinOperators.LeftOuter;
			if (CapabilityChecker.IsSupported("OJ_CAPABILITIES", "RIGHT", true))
				_jops |= SupportedJoinOperators.RightOuter;
			if (CapabilityChecker.IsSupported("OJ_CAPABILITIES", "FULL", true))
				_jops |= SupportedJoinOperators.FullOuter;
			if (CapabilityChecker.IsSupported("OJ_CAPABILITIES", "INNER", true))
				_jops |= SupportedJoinOperators.Inner;
			// Stored as the enum value into an int column, which DataTable converts to its integer
			// value.
			dr[ConnectionBase.SupportedJoinOperatorsColumn] = _jops;

			// An identifier starts with a letter, underscore, @ or #. It continues with letters,
			// digits, fullwidth low line, underscore, @, # or $, and must be followed by
			// whitespace or end of text.
			dr[ConnectionBase.IdentifierPatternColumn] = "^[\\p{Lo}\\p{Lu}\\p{Ll}\\p{Lm}_@#][\\p{Lo}\\p{Lu}\\p{Ll}\\p{Lm}\\p{Nd}\\uff3f_@#\\$]*(?=\\s+|$)";
			// The handler may be null here, for example before it is created. In that case, and
			// when the setting is empty, the "{0}" pattern is used.
			string paramNamePattern = handler != null ? handler.GetSetting("DSIParameterNamePattern") : null;
			dr[ConnectionBase.ParameterNamePatternColumn] = String.IsNullOrEmpty(paramNamePattern) ? "{0}" : paramNamePattern;
			dr[ConnectionBase.MaximumVersionColumn] = 180;
			dr[ConnectionBase.DataSourceProductNameColumn] = "CData ADO.NET Provider for Facebook 2015";
			dr[ConnectionBase.DataSourceProductVersionColumn] = "15.0.6017.0";
			dr[DbMetaDataColumnNames.NumberOfIdentifierParts] = 1;
			// NotSupported is the zero value, so each capability found adds its flag to it.
			GroupByBehavior _gbb = GroupByBehavior.NotSupported;
			if (CapabilityChecker.IsSupported("GROUP_BY", "NO_RELATION", true))
				_gbb |= GroupByBehavior.Unrelated;
			if (CapabilityChecker.IsSupported("GROUP_BY", "EQUALS_SELECT", true))
				_gbb |= GroupByBehavior.ExactMatch;
			dr[ConnectionBase.GroupByBehaviorColumn] = _gbb;
			md.Rows.Add(dr);
			return md;
		}
		#endregion

		#region Helper Methods

        private static object GetHttpContextBase()
        {
            return null;
        }

        /// <summary>
        /// Any exception from the lookup is swallowed, and the result is treated as "no HTTP
        /// context".
        /// </summary>
        private static object GetHttpContext()
        {
            try
            {
                return GetHttpContextBase();
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Sets the resource locale once per process, before any connection is created.
        /// </summary>
        static FacebookConnection()
        {
            ResourceLocale.Init("en");
        }
		#endregion

		#region Constructors

		/// <summary>Initializes a new instance of the FacebookConnection class.</summary>
		/// <remarks>
		/// You can initialize the connection string later through the ConnectionString property.
		/// </remarks>
		/// <seealso cref="ConnectionString"/>
		public FacebookConnection() : this("")
        {
        }

        /// <summary>
        /// Releases the handler's resources when the object is collected. This relies on the
        /// handler being set at that point.
        /// </summary>
        ~FacebookConnection()
        {
            handler.Release();
        }

		/// <summary>Initializes a new instance of the FacebookConnection class with the given
		/// connection string.</summary>
        public FacebookConnection(string connectionString) : this(connectionString, null)
		{
		}

        /// <summary>
        /// Chooses how the licence is checked. On Mono the check is skipped. An explicit key is
        /// validated at once. In a web context at run time, validation runs inside a temporary
        /// runtime context. Otherwise the standard LicenseManager path is used.
        /// </summary>
        public FacebookConnection(string connectionString, string rtk)
		{
			// The connection string is set first, so the settings are in place before any licence
			// step runs.
			ConnectionString = connectionString;
            
            if (Type.GetType("Mono.Runtime") != null) // Don't do license validation if Mono
            {
                rtk_pass = true;
            }
            else if (rtk != null)
			{
                this.rtk = rtk;
                // Throws if the key does not validate, and the constructor then fails. rtk_pass is
                // set only after this call succeeds.
                LicenseValidator.ValidateKey(13, typeof(FacebookConnection), rtk, ref daysLeft);
                rtk_pass = true;
            }
			else if(GetHttpContext() != null && LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime)
			{
				// All threads share a single LicenseManager context, so swapping it is serialized
				// on the type.
				lock (typeof(LicenseManager))
				{
					LicenseContext context = LicenseManager.CurrentContext;
					try
					{
						// Validation runs against a fresh runtime context, so the caller's context
						// is not affected by this check.
						LicenseManager.CurrentContext = new RuntimeLicenseContext();
						LicenseManager.LockContext(licenseManagerLock);
						LicenseManager.Validate(typeof(FacebookConnection), this);
					}
					catch (Exception )
					{
					}
				
					finally
					{
						LicenseManager.UnlockContext(licenseManagerLock);
						// The previous context is restored in finally, so it comes back even when
						// Validate throws.
						LicenseManager.CurrentContext = context;
					}
				}
			}
            else
            {
                lob = LicenseManager.Validate(typeof(FacebookConnection), this);
            }
		}
		#endregion

		#region RuntimeLicense

		/// <summary>
		/// A license key necessary for a design-time component to create an instance at runtime.
		/// </summary>
		/// <remarks>
		/// This property is a runtime license for your component.
		/// You can also pass the key to the constructor that takes a connection string and a license key.
		/// </remarks>
		[Browsable(false), 
		Category("Facebook"), 
		DefaultValue(""),
		Description("Runtime license key (derived automatically from the development license).")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public string RuntimeLicense
		{
			// Returns the explicit key if one is set. Otherwise the getter tries to import one
			// from the installed licence and caches it in rtk. Any failure of the import gives "".
			get
			{
                string value;
				if (this.rtk != null && this.rtk.Length > 0)
				{
					value = this.rtk;
				} else {
                    int mLen = 0;
                    try
                    {
                        // The import result is stored in rtk, so later reads return it without
                        // importing again.
                        rtk = LicenseValidator.ImportLicense(13, typeof(FacebookConnection), ref mLen);
                    }
                    catch (Exception) { }
                    value = this.rtk == null ? "" : this.rtk;
				}
				return value;
			}
			
			// Empty or null values are ignored, so the setter cannot clear a key by assigning "".
			// The value "-" clears the key instead.
			set
			{
				if (value != null && value.Length > 0)
				{
					this.rtk = value;
				}
                if (value == "-")
                {
                    this.rtk = null;
                }
			}
		}

		#endregion

		#region Connection Properties

		/// <summary>
		/// The string used to connect to a Facebook Data Store.
		/// </summary>
		/// <remarks>
		/// <para>
		/// A FacebookConnection object uses its ConnectionString property to connect to a remote data store.
		/// </para>
		/// </remarks>
		public override string ConnectionString
		{
			get { return connString.ConnectionString; }

            set
			{
				// Called before the settings change, which lets it reject a change to a connection
				// that is in use.
				CheckConnection();
				connString.ConnectionString = value;
			}
		}

        /// <summary>Returns the configured ConnectionTimeout value.</summary>
        public override int ConnectionTimeout
		{
			// The value comes from the handler, not from the Timeout setting, until Open copies
			// that setting into the handler.
			get { return handler.GetTimeout(); }
        }

		/// <summary>
		/// Gets the name of the current database.
		/// </summary>
		public override string Database
		{
			get
			{
				return "";
			}
		}

		/// <summary>
		/// Gets the string identifying the data source for this connection.
		/// </summary>
        public override string DataSource
		{
			get
            {
                return "CData ADO.NET Provider for Facebook 2015";
            }
		}

		protected override DbProviderFactory DbProviderFactory
		{
			get
			{
				return ProviderFactory;
			}
		}

		public FacebookProviderFactory ProviderFactory
		{
			get { return FacebookProviderFactory.Instance; }
		}

        /// <summary>Gets the version of the provider.</summary>
		public override string ServerVersion
		{
            get { return "15.0.6017.0"; }
        }

        /// <summary>Retrieves the current state of the Connection object.</summary>
        /// <remarks>
        /// <para>The current state of the connection, as either Open or Closed.</para>
        /// </remarks>
        public override ConnectionState State
        {
            get
            {
                // Only Open and Closed are reported; intermediate states such as Connecting are
                // never returned.
                return handler.IsOpen() ? ConnectionState.Open : ConnectionState.Closed;
            }
        }
        #endregion

        #region IDbConnection methods

        protected override System.Data.Common.DbTransaction BeginDbTransaction(System.Data.IsolationLevel isolationLevel)
        {
            return BeginTransaction(isolationLevel);
        }

        /// <summary>Begins a transaction.</summary>
        /// <param name="isolationLevel">The current isolation level for the transaction.</param>
        /// <returns>An FacebookTransaction object.</returns>
        public FacebookTransaction BeginTransaction(System.Data.IsolationLevel isolationLevel)
        {
            // When transactions are not enabled in the provider settings, a transaction object is
            // still returned. Its Commit and Rollback then do nothing against the handler.
            if (OperationRegistry.ProviderSettings.GetFlag("SupportTransaction", false))
            {
                try
                {
                    // Opens the connection on demand, so BeginTransaction works on a closed
                    // connection.
                    if (this.State != ConnectionState.Open)
                        this.Open();
                    // The isolation level is set before the transaction begins, so that the
                    // handler starts the transaction with it.
                    handler.SetIsolationLevel((int)isolationLevel);
                    handler.BeginTransaction();
                }
                catch (Exception e) { throw ErrorFactory3.FromException(e); }
                // Returned only after the handler has started the transaction. A failure above
                // throws instead of returning an open transaction.
                return new FacebookTransaction(this, isolationLevel);
            }
            else
            {
                return new FacebookTransaction(this);
            }
        }

        /// <summary>Enlists in the specified transaction as a distributed transaction (not currently supported).</summary>
        /// <param name="transaction">A reference to an existing System.Transactions.Transaction in which to enlist.</param>
        public override void EnlistTransaction(System.Transactions.Transaction transaction)
        {
        }

        /// <summary>Changes the current database for an open Connection object.</summary>
        /// <param name="databaseName">The name of the database to use in place of the current database.</param>
        public override void ChangeDatabase(string databaseName)
        {
        }

        /// <summary>Closes the connection to the data source.</summary>
        /// <remarks>
        /// <para>An application can call Close more than one time. No exception is generated.</para>
        /// </remarks>
        public override void Close()
        {
            try
            {
                // The state is captured before closing, so StateChange fires only on a real
                // change. Closing an already closed connection raises no event.
                ConnectionState oldState = this.State;
                handler.Close();
                if (oldState != this.State)
                {
                    OnStateChange(new StateChangeEventArgs(oldState, this.State));
                }
            }
            catch (Exception e) { throw ErrorFactory3.FromException(e); }
        }

        protected override DbCommand CreateDbCommand()
		{
			return new FacebookCommand("", this);
		}
		
		/// <summary>Creates a FacebookCommand object.</summary>
		/// <returns>FacebookCommand</returns>
		/// <remarks>See the FacebookCommand class for details.</remarks>
		public FacebookCommand CreateCommand()
		{
			return new FacebookCommand("", this);
		}

        /// <summary>Opens the connection to the data source.</summary>
        /// <remarks> 
        /// <para>You must explicitly set the ConnectionString property before calling Open.</para>
        /// </remarks>
        /// <exception cref="ArgumentException">One or more values in the connection string are not valid.</exception>
        /// <exception cref="InvalidOperationException">The Connection is already Open.</exception>
        public override void Open()
        {
            // Opening an already open connection is an error and is never a silent no-op.
            if (handler.IsOpen())
                throw ErrorFactory3.FromCode(200);
            try
            {
                // Each setting is copied into the handler before it opens, because the handler
                // reads them at Open. A setting added to the builder must also be added here.
                handler.SetProperty("AggregateFormat", connString.AggregateFormat);
                handler.SetProperty("AuthenticateAsPage", connString.AuthenticateAsPage);
                handler.SetProperty("AutoCache", connString.AutoCache.ToString());
                handler.SetProperty("CacheConnection", connString.CacheConnection);
                handler.SetProperty("CacheLocation", connString.CacheLocation);
                handler.SetProperty("CacheMetadata", connString.CacheMetadata.ToString());
                handler.SetProperty("CacheProvider", connString.CacheProvider);
                handler.SetProperty("CallbackURL", connString.CallbackURL);
                handler.SetProperty("FirewallPassword", connString.FirewallPassword);
                handler.SetProperty("FirewallPort", connString.FirewallPort);
                handler.SetProperty("FirewallServer", connString.FirewallServer);
                handler.SetProperty("FirewallType", connString.FirewallType);
                handler.SetProperty("FirewallUser", connString.FirewallUser);
                handler.SetProperty("InitiateOAuth", connString.InitiateOAuth);
                handler.SetProperty("Location", connString.Location);
                handler.SetProperty("Logfile", connString.Logfile);
                handler.SetProperty("MaxLogFileSize", connString.MaxLogFileSize);
                handler.SetProperty("OAuthAccessToken", connString.OAuthAccessToken);
                handler.SetProperty("OAuthClientId", connString.OAuthClientId);
                handler.SetProperty("OAuthClientSecret", connString.OAuthClientSecret);
                handler.SetProperty("OAuthSettingsLocation", connString.OAuthSettingsLocation);
                handler.SetProperty("Offline", connString.Offline.ToString());
                handler.SetProperty("Other", connString.Other);
                handler.SetProperty("ProxyAuthScheme", connString.ProxyAuthScheme);
                handler.SetProperty("ProxyAutoDetect", connString.ProxyAutoDetect.ToString());
                handler.SetProperty("ProxyPassword", connString.ProxyPassword);
                handler.SetProperty("ProxyPort", connString.ProxyPort);
                handler.SetProperty("ProxyServer", connString.ProxyServer);
                handler.SetProperty("ProxySSLType", connString.ProxySSLType);
                handler.SetProperty("ProxyUser", connString.ProxyUser);
                handler.SetProperty("PseudoColumns", connString.PseudoColumns);
                handler.SetProperty("QueryCache", connString.QueryCache);
                handler.SetProperty("Readonly", connString.Readonly.ToString());
                handler.SetProperty("RTK", connString.RTK);
                handler.SetProperty("SearchTerms", connString.SearchTerms);
                handler.SetProperty("SSLServerCert", connString.SSLServerCert);
                handler.SetProperty("Tables", connString.Tables);
                handler.SetProperty("Target", connString.Target);
                handler.SetProperty("Timeout", connString.Timeout);
                handler.SetProperty("Verbosity", connString.Verbosity);
                handler.SetProperty("Version", connString.Version);

                // Properties not defined by the builder are copied last, so they can override a
                // same-named setting above.
                foreach (KeyValuePair<string, string> pair in connString.UndocumentedProperties)
                    handler.SetProperty(pair.Key, pair.Value);

                // Captured before opening so StateChange is raised only when the state actually
                // changed.
                ConnectionState oldState = this.State;
                handler.Open();
                if (oldState != State)
                {
                    OnStateChange(new StateChangeEventArgs(oldState, this.State));
                }
            }
            catch (ArgumentException) { throw; }
            catch (DbException) { throw; }
            catch (Exception e) { throw ErrorFactory3.FromException(e); }
        }
        #endregion


        #region Other methods and functions for the FacebookConnection class

		/// <summary>
		/// Validates the key at most once per connection. If no key came from the constructor, the
		/// RTK from the connection string is used. A failed validation leaves rtk_pass false, so
		/// the check runs again next time.
		/// </summary>
		internal void CheckLicense()
        {
            if (!rtk_pass)
            {
                if (!String.IsNullOrEmpty(connString.RTK) && String.IsNullOrEmpty(rtk))
                    rtk = connString.RTK;
                LicenseValidator.ValidateKey(13, typeof(FacebookConnection), rtk, ref daysLeft);
                rtk_pass = true;
            }
        }

        /// <summary>Returns the last cached result, handle, or fault code seen on the connection.</summary>
        /// <returns>
        /// A hashTable that contains result information about the last executed query. 
        /// </returns>
        public System.Collections.Hashtable GetLastResult()
        {
            return LastResult();
        }


        /// <summary>Determines if the Connection can be opened.</summary>
        public void TestConnection() { Test(); }
        #endregion

		#region Schema Information

		/// <summary>
		/// Overrides DbConnection.GetSchema.
		/// </summary>
		/// <returns>DataTable</returns>
		public override DataTable GetSchema()
		{
			// With no argument, the list of available collections is returned, as DbConnection
			// conventions expect.
			return GetSchema("MetaDataCollections");
		}

		/// <summary>
		/// Overrides DbConnection.GetSchema(String).
		/// Returns table that represents the base schema for the requested collection
		/// </summary>
		/// <param name="collection">The name of the collection for which to retrieve the specified schema</param>
		/// <returns>DataTable</returns>
		public override DataTable GetSchema(String collection)
		{
			return GetSchema(collection, null);
		}
		
		///<summary>
		/// Overrides DbConnection.GetSchema(String, String[]).
		/// Returns a table that represents the base schema for the collection
		/// </summary>
		/// <param name="collection">The name of the collection for which to retrieve the specified schema</param>
		/// <param name="restrictions">An array of values to use to limit results</param>
		/// <returns>DataTable</returns>
		public override DataTable GetSchema(String collection, String[] restrictions)
		{
			// Schema lookups need an open connection. Otherwise error 201 is thrown, the same code
			// that the transaction methods use for a closed connection.
			if(!handler.IsOpen())
				throw ErrorFactory3.FromCode(201);
			
			DataTable foo;

			try { foo = ProviderSchema(collection, restrictions); }
			catch(DbException) { throw; }
			catch(Exception e) { throw ErrorFactory3.FromException(e); }

			return foo;
		}

		/// <summary>
		/// Runs a metadata query with a single parameter and fills the table the caller supplies.
		/// </summary>
		internal override DataTable ExecuteMetaQuery(string sql, string pName, string pValue, System.Data.DataTable table)
		{
			FacebookCommand cmd = new FacebookCommand(sql, this);
			// The primary key is cleared first, so that Fill appends rows without merging or
			// rejecting rows with the same key.
			table.PrimaryKey = new DataColumn[0];
			cmd.Parameters.AddWithValue(pName, pValue);
			
			using (FacebookDataAdapter adapter = new FacebookDataAdapter(cmd))
			{
				adapter.Fill(table);
				return table;
			}
		}
		#endregion

		#region Transaction Methods
		///<summary>Commits the database transaction.</summary>
		public virtual void CommitTransaction()
		{
			// Does nothing when transactions are not enabled, so commit on such a connection
			// succeeds silently.
			if (OperationRegistry.ProviderSettings.GetFlag("SupportTransaction", false))
			{
				try
				{
					// Committing requires an open connection; it is not reopened here.
					if (this.State != ConnectionState.Open)
						throw ErrorFactory3.FromCode(201);
					handler.Commit();
				}
				catch(Exception e)
				{
					throw ErrorFactory3.FromException(e);
				}
			}
		}

		/// <summary>Rolls back a transaction from a pending state.</summary>
		public virtual void RollbackTransaction()
		{
			// Does nothing when transactions are not enabled, which matches CommitTransaction.
			if(OperationRegistry.ProviderSettings.GetFlag("SupportTransaction", false))
			{
				try
				{
					if(this.State != ConnectionState.Open)
						throw ErrorFactory3.FromCode(201);
					handler.Rollback();
				}
				catch(Exception e)
				{
					throw ErrorFactory3.FromException(e);
				}
			}
		}
		#endregion

		#region Misc. Methods

        /// <summary>
        /// Executes a provider configuration request.
        /// </summary>
        /// <param name="config">The configuration to execute.</param>
        /// <returns>The result of the configuration operation.</returns>
        public string Config(string config)
        {
            ConfigRequest l = new ConfigRequest(config);
            string r = handler.ExecuteConfig(l);
            return r;
        }
        #endregion

        #region ICloneable Members

        /// <summary>
        /// Creates a copy of the FacebookConnection object.
        /// </summary>
        /// <returns>A copy of the FacebookConnection object.</returns>
        public object Clone()
        {
            // The clone gets the same connection string and explicit key, and runs through the
            // licence checks again. It never shares the handler or the open state.
            return (object)new FacebookConnection(this.ConnectionString, this.rtk);
        }
        #endregion
    }
    #endregion FacebookConnection class

	#region FacebookConnectionExtraValues class
	/// <summary>
	/// Licence provider for FacebookConnection. At run time it uses a saved key. Otherwise it
	/// imports a key from the installed licence and saves it in the context.
	/// </summary>
	internal sealed class FacebookConnectionExtraValues : LicenseProvider
    {
        public override System.ComponentModel.License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions)
        {
            int mLength = 0;

            License mLicense = null;

            // A null context yields no licence.
            if (null == context)
                return null;


            if (context.UsageMode == LicenseUsageMode.Runtime)
            {
                string key = context.GetSavedLicenseKey(type, null);

                if (null != key)
                {
                    // The key is stored as bytes with a trailing NUL. The same key is also handed
                    // to the connection as its RuntimeLicense.
                    mLicense = new ByteLicense(System.Text.Encoding.Default.GetBytes(key + "\0"));
                    // The instance is cast without a check; this provider is meant only for
                    // FacebookConnection instances.
                    FacebookConnection crm = (FacebookConnection)instance;
                    crm.RuntimeLicense = key;
                }

                if (null != mLicense)
                    return mLicense;
            }


            // Reached at design time, or at run time when no key was saved. Import failures are
            // swallowed and leave mKey null.
            if (mLicense == null)
            {
                string mKey = null;
                try
                {
                    mKey = LicenseValidator.ImportLicense(13, type, ref mLength);
                }
                catch (Exception) { }
                if (null != mKey)
                {
                    // Saving the key in the context lets the runtime path find it later.
                    context.SetSavedLicenseKey(type, mKey);
                }
            }

            // A license object is always returned here, even when no key was found.
            return new ByteLicense(null);
        }
    }

    #endregion FacebookConnectionExtraValues class

    #region AboutFacebookConnectionTypeEditor
    [ComVisible(false)]
    public class AboutFacebookConnectionTypeEditor : AboutFacebookConnectionTypeEditor2
    {
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            return LaunchProductPage(0, context, provider, value);
        }
    }
    #endregion AboutFacebookConnectionTypeEditor
}

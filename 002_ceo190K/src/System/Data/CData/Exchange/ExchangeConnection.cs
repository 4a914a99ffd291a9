/*
 * Implements an ADO.NET connection for this provider. It holds the raw connection text in k and
 * runs a license check in the constructor, with a deferred one in o(). It creates the underlying
 * data connection w on first need and feeds it the property map avo, which InitializeProperties
 * fills from the connection-string builder. Opening, closing, transactions, schema queries and
 * configuration go to the base class or to w. ExchangeConnectionExtraValues answers LicenseManager
 * for this type, SchemaDefinitionAdapter wraps a caller's schema definition for w, and the type
 * editor backs the About property.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.ComponentModel;
using System.Security;
using System.Text;
using System.Threading;
using System.Transactions;
using System.Data.CData.Exchange;
using ceo190K;
using EvdeFen.ADO.NET.Exchange;
using System.ComponentModel.Design;
using System.Drawing.Design;
using EvdeFen.Sql;
using System.Runtime.InteropServices;
namespace System.Data.CData.Exchange {
	#region ExchangeConnection
	/// <summary>
	/// The LicenseProvider attribute makes every LicenseManager.Validate call for this type go to
	/// ExchangeConnectionExtraValues.GetLicense. The designer and toolbox types are named by
	/// string, so they resolve only when that assembly can be loaded.
	/// </summary>
	[LicenseProvider(typeof(ExchangeConnectionExtraValues))]
	[Designer("System.Data.CData.Exchange.ExchangeConnectionDesigner, System.Data.CData.Exchange.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	[ToolboxItem("System.Data.CData.Exchange.ExchangeConnectionToolboxItem, System.Data.CData.Exchange.Designer, Version=19.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
	public class ExchangeConnection : ConnectionBase, IDbConnection, IDisposable, ICloneable {
	
		/// <summary>
		/// Runtime key. It can come from the constructor argument, the RuntimeLicense setter, the
		/// RTK connection property in o(), or the lazy lookup in the RuntimeLicense getter.
		/// </summary>
		private string rtk;
		/// <summary>
		/// Only the latest transaction from BeginTransaction is tracked; Close disposes it and
		/// clears it.
		/// </summary>
		private ExchangeTransaction _transaction;

		/// <summary>
		/// Set only on the non-runtime path of the constructor, from the license
		/// LicenseManager.Validate returns.
		/// </summary>
		private License lob;
		/// <summary>
		/// Key for LicenseManager.LockContext and UnlockContext, so no other code can replace the
		/// temporary context while Validate runs.
		/// </summary>
		private static readonly object licenseManagerLock;

		[ParenthesizePropertyName(true), DefaultValue("CData ADO.NET Provider for Exchange 2019 - www.vendor.example")]
		[Editor(typeof(AboutExchangeConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
		[Description("Information about the component. Click to visit the product web page.")]
		public string About { 
			// Returns a fixed product string; the setter stores nothing, so an assigned value
			// never shows here.
			get {
				return "CData ADO.NET Provider for Exchange 2019 [Build 7285]";
			}
			set {	       
		
			}
		}

		/// <summary>
		/// Runs once before any instance exists, so licenseManagerLock is ready before a
		/// constructor can lock with it.
		/// </summary>
		static ExchangeConnection() {
			licenseManagerLock = new object();
			MessageLanguage.Y("en");
		}
		public ExchangeConnection() : this("") {}
		~ExchangeConnection(){}
		/// <summary>
		/// Only the builder's ConnectionString text is passed on; the builder object is not kept,
		/// so ConnString parses a new one later.
		/// </summary>
		public ExchangeConnection(ExchangeConnectionStringBuilder settings) : this(settings.ConnectionString, null) {
		}
		public ExchangeConnection(ExchangeConnectionStringBuilder settings, string rtk) : this(settings.ConnectionString, rtk) {
		}
		public ExchangeConnection(string connectionString) : this(connectionString, null) { }
	
		/// <summary>
		/// Cached builder, filled lazily by ConnString and reset to null whenever ConnectionString
		/// is assigned.
		/// </summary>
		internal ExchangeConnectionStringBuilder connString = null;
		/// <devdoc>Tracks whether the runtime license check has been performed.</devdoc>
		private bool rtk_pass = false;
		/// <devdoc>Stores the number of days left until the trial period is expired.</devdoc>
		private int daysLeft = -1;

		/// <summary>
		/// Tries three license paths in order and stops at the first that applies: an accepted
		/// OEMKey in the string, then an explicit runtime key, then LicenseManager validation. Only
		/// the first two set rtk_pass here.
		/// </summary>
		public ExchangeConnection(string connectionString, string rtk) {
			base.k = connectionString;
			try
			{
				// The IndexOf test matches "OEMKey" anywhere in the text, even inside another
				// value. The loop below confirms it as an entry name through AL.tS before using
				// its value.
				if (!AL.fM(connectionString) && connectionString.IndexOf("OEMKey", StringComparison.CurrentCultureIgnoreCase) > -1)
				{
					CL cL = new CL(connectionString);
					CC cC;
					// cL.K() returns parsed entries until null; cC.r is compared with the key name
					// and cC.E is taken as its value.
					while ((cC = cL.K()) != null)
					{
						if (AL.tS("OEMKey", cC.r))
						{
							string dQ = cC.E;
							if (dQ != null)
							{
								if (bEm.T(dQ))
								{
									this.rtk_pass = true;
									return;
								}
							}
							// Leaves after the first OEMKey entry whether or not its value passed,
							// so a later duplicate entry is never tried. Parsing errors are caught
							// below and fall through to the next path.
							break;
						}
					}
				}
			}
			catch (Exception _)
			{
			}
			// An explicit key skips LicenseManager. bEm.C gets daysLeft by reference and may
			// change it from its default of -1.
			if (rtk != null)
			{
				this.rtk = rtk;
				bEm.C(13, typeof(ExchangeConnection), rtk, ref this.daysLeft);
				this.rtk_pass = true;
				return;
			}
			// At runtime validation runs under a bEW context and returns without setting lob or
			// rtk_pass, leaving the deferred check in o() still to run.
			if (System.ComponentModel.LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime)
			{
				// LicenseManager.CurrentContext is process-wide, so swapping it is serialized with
				// any other code that locks on the same type object.
				lock (typeof(LicenseManager))
				{
					LicenseContext currentContext = LicenseManager.CurrentContext;
					try
					{
						try
						{
							// The context must be set before LockContext, because setting
							// CurrentContext while it is locked throws until UnlockContext is
							// called with the same key.
							LicenseManager.CurrentContext = new bEW();
							LicenseManager.LockContext(licenseManagerLock);
							LicenseManager.Validate(typeof(ExchangeConnection), this);
						}
						catch (Exception _)
						{
						}
						// This return runs after the finally block has restored the caller's
						// context.
						return;
					}
					finally
					{
						LicenseManager.UnlockContext(licenseManagerLock);
						// Unlocks first and then restores the previous context, so the temporary
						// context never outlives this constructor.
						LicenseManager.CurrentContext = currentContext;
					}
				}
			}
			// Design-time path: nothing catches exceptions from Validate here, so anything it
			// throws reaches the caller, unlike the runtime path.
			this.lob = LicenseManager.Validate(typeof(ExchangeConnection), this);
		}
		/// <summary>
		/// Handlers collect in r. When the last handler is removed and w exists, logging on w is
		/// turned off with SetLog(null); adding a handler does not touch w here.
		/// </summary>
		public new event ConnectionBase.LogEventHandler Log { 
			add { 
				r += value;
			} 
			remove {
				r -= value;
				if (r == null && w != null) {
					w.SetLog(null);
				}
			} 
		}
	
		/// <summary>
		/// Handlers collect in R through Delegate.Combine. Removing a handler that was never added
		/// leaves R unchanged.
		/// </summary>
		public event SyncTransformEventHandler SyncTransformSchema {
			add { 
				R = (SyncTransformEventHandler)Delegate.Combine(R, value); 
			} 
			remove { 
				R = (SyncTransformEventHandler)Delegate.Remove(R, value); 
			} 
		}
	
		/// <summary>
		/// Same pattern as SyncTransformSchema, using the field t.
		/// </summary>
		public event SyncTransformEventHandler SyncTransformRow {
			add { 
				t = (SyncTransformEventHandler)Delegate.Combine(t, value); 
			} 
			remove { 
				t = (SyncTransformEventHandler)Delegate.Remove(t, value); 
			} 
		}
		[DefaultValue("")]
	
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[Browsable(false)]
		[Description("Runtime license key (derived automatically from the development license).")]
		[Category("Exchange")]
		public string RuntimeLicense {
			// Returns a stored non-empty key as is. Otherwise it asks bEm.m, caches the answer in
			// rtk and ignores the out count. Failures are swallowed, and a null answer yields ""
			// so callers never get null.
			get {
				if (rtk != null && rtk.Length > 0) {
					return rtk;
				}
				try {
					int num = 0;
					rtk = bEm.m(13, typeof(ExchangeConnection), out num);
				}
				catch (Exception _) {}
				return (rtk == null) ? "" : rtk;
			}
			// Null or empty values keep the current key. "-" is non-empty, so it is first stored
			// and then cleared to null; it is the only way to erase the key through this setter.
			set {
				if (value != null && value.Length > 0) {
					rtk = value;
				}
				if (value == "-") {
					rtk = null;
				}
			}
		}

		/// <summary>
		/// True exactly when bEm.V returns 0 for rtk. It reads the field directly, without the
		/// getter's lazy lookup, so rtk may still be null here.
		/// </summary>
		public bool CheckRuntimeLicense {
			get {
				int num = bEm.V(13, rtk);
				if (num == 0) {
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// On first use it looks up the pool entry for the raw text k. If that entry holds a
		/// builder it is reused; otherwise k is parsed. The result is cached until the
		/// ConnectionString setter clears it.
		/// </summary>
		internal override System.Data.Common.DbConnectionStringBuilder ConnString {
			get {
				if (connString == null) {
					PoolEntry cX = ConnectionPool.I().I(k);
					if (cX != null && cX.I != null) {
						connString = (ExchangeConnectionStringBuilder) cX.I;
						return connString;
					}
					connString = new ExchangeConnectionStringBuilder(k);
					return connString;
				}
				return connString;
			}
		}
	
		/// <summary>
		/// The getter returns the builder's ConnectionString rather than k itself. The setter calls
		/// E() first, then replaces k and drops the cached builder, so the next ConnString
		/// reparses.
		/// </summary>
		public override string ConnectionString {
			get {
				return ((ExchangeConnectionStringBuilder)ConnString).ConnectionString;
			}
			set {
				E();
				k = value;
				connString = null;
			}
		}
	
		/// <summary>
		/// Creates w on first access through Initialize. ConnectionTimeout, Database and
		/// SetSchemaDefinition therefore build the data connection even if Open was never called.
		/// </summary>
		internal override ExchangeDataConnection DataConnection {
			get {
				if (w == null)
					Initialize();
				return w;
			}
		}

		
		public override int ConnectionTimeout {
			get {
				return DataConnection.Timeout();
			}
		}
	
		/// <summary>
		/// An empty catalog name comes back as null rather than "".
		/// </summary>
		public override string Database {
			get {
				string catalogName = DataConnection.GetCatalogName();
				if (!AL.IsNullOrEmpty(catalogName)) {
					return catalogName;
				}
				return null;
			}
		}
	
		public override string DataSource {
			get {
				return ProviderInfo.d;
			}
		}
	
		protected override DbProviderFactory DbProviderFactory {
			get {
				return ProviderFactory;
			}
		}
	
		public ExchangeProviderFactory ProviderFactory {
			get { return ExchangeProviderFactory.Instance; }
		}
	
		public override string ServerVersion {
			get {
				return "19.0.7285.0";
			}
		}
	
		/// <summary>
		/// Computed from w each time rather than stored; the connection reports Closed until w
		/// exists and says it is open.
		/// </summary>
		public override System.Data.ConnectionState State {
			get {
				if (w == null || !w.IsOpen()) {
					return ConnectionState.Closed;
				}
				return ConnectionState.Open;
			}
		}
	
		/// <summary>
		/// DbConnection.BeginTransaction lands here and returns the typed transaction.
		/// </summary>
		protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) {
			return BeginTransaction(isolationLevel);
		}

		public static void RegisterFunction(global::EvdeFen.Sql.IFunction function) {
			ConnectionFunctions.C(function);
		}
		/// <summary>
		/// When the SupportTransaction config is on (default false), it opens if needed, passes the
		/// isolation level to w as an int and begins there. Any failure is wrapped by
		/// ProviderException.L, so no transaction object is made. When the config is off, it
		/// returns a transaction object without opening or touching w.
		/// </summary>
		public new ExchangeTransaction BeginTransaction(IsolationLevel isolationLevel) {
			if (ExchangeProviderConfig.G.GetConfigAsBoolean(DbOptions.SupportTransaction, false)) {
				try {
					if (State != ConnectionState.Open) {
						Open();
					}

					w.SetIsolationLevel((int) isolationLevel);
					w.BeginTransaction();
				}
				catch (Exception ex) {
					throw ProviderException.L(ex);
				}
				_transaction = new ExchangeTransaction(this, isolationLevel);
			}
			else {
				_transaction = new ExchangeTransaction(this);
			}
			return _transaction;
		}
	
		public override void EnlistTransaction(Transaction transaction) {
			
		}
	
		public override void ChangeDatabase(string databaseName) {
		
		}
	
		/// <summary>
		/// Disposes the tracked transaction before closing. The state is compared before and after
		/// base.Close, so StateChange fires only on a real change; closing an already closed
		/// connection raises nothing.
		/// </summary>
		public override void Close() {
			try {
				if (_transaction != null) {
					_transaction.Dispose();
					_transaction = null;
				}

				ConnectionState state = State;
				base.Close();
				if (state != State) {
					OnStateChange(new StateChangeEventArgs(state, State));
				}
			}
			catch (Exception ex) {
				throw ProviderException.L(ex);
			}
		}
	
		/// <summary>
		/// Commands start with empty text and are bound to this connection; CreateCommand below
		/// does the same with the typed return.
		/// </summary>
		protected override DbCommand CreateDbCommand() {
			return new ExchangeCommand("", this);
		}
	
		public new ExchangeCommand CreateCommand() {
			return new ExchangeCommand("", this);
		}
	
		/// <summary>
		/// Does nothing when already open. The property map is filled here only when the pool has
		/// no entry for k. ArgumentException and DbException pass through unchanged; every other
		/// exception is wrapped by ProviderException.L.
		/// </summary>
		public override void Open() {
			if (State == ConnectionState.Open) {
				return;
			}
			try {
				PoolEntry cX = ConnectionPool.I().I(k);
				if (cX == null) {
					InitializeProperties();
				}
				ConnectionState state = State;
				base.Open();
				if (state != State) {
					OnStateChange(new StateChangeEventArgs(state, State));
				}
			}
			catch (ArgumentException _0) {
				throw;
			}
			catch (DbException _1) {
				throw;
			}
			catch (Exception ex) {
				throw ProviderException.L(ex);
			}
		}
	
		/// <summary>
		/// avo must be filled before Nu is built and handed the map, or w would get it incomplete.
		/// InitializeProperties adds only missing keys, so running it again after Open changes
		/// nothing already set.
		/// </summary>
		internal override void Initialize() {
			InitializeProperties();
			w = new Nu(ProviderInfo.s);
			w.SetProperties(avo);
		}
		/// <summary>
		/// Deferred license check, done at most once per instance through rtk_pass. It reads
		/// connString and w directly, so both must exist before it runs. An RTK from the connection
		/// string is used only when no key is held yet.
		/// </summary>
		internal override void o() {
			if (!rtk_pass)
			{
				if (!string.IsNullOrEmpty(connString.RTK) && string.IsNullOrEmpty(rtk))
				{
					rtk = connString.RTK;
				}
				// When bEC.K() is true, bEC.E sets daysLeft. For example, 12 days left sets w.awu
				// to 50, while 45 or -1 loads "TrialVersionRowsLimit", using the current w.awu as
				// the default.
				if (bEC.K())
				{
					bEC.E(13, typeof(ExchangeConnection), rtk, out daysLeft);
					if (daysLeft > 0 && daysLeft <= 30)
					{
						w.awu = 50;
					}
					else
					{
						w.awu = w.G("TrialVersionRowsLimit", w.awu);
					}
				}
				else
				{
					// Otherwise bEm.C runs unless an OEMKey is present and bEm.T accepts it.
					string oEMKey = w.GetConnectionProperty("OEMKey");
					if (!AL.fM(oEMKey))
					{
						if (!bEm.T(oEMKey))
						{
							bEm.C(13, typeof(ExchangeConnection), rtk, ref daysLeft);
						}
					}
					else
					{
						bEm.C(13, typeof(ExchangeConnection), rtk, ref daysLeft);
					}
				}
				this.rtk_pass = true;
			}
		}

		public Hashtable GetLastResult() {
			return H();
		}
	
		public void TestConnection() {
			C();
		}
	
		/// <summary>
		/// Always stores the value in avo under the normalized key. Only names starting with
		/// "_modify_" (case-sensitive) reach a live w, as text from string.Concat, which turns null
		/// into "". Values set before Open win over connection-string values, because
		/// InitializeProperties skips keys that already exist.
		/// </summary>
		public void SetConnectionProperty(string name, object value) {
			avo.Put(AL.PropertyKey(name), value);
			if (w != null && name.StartsWith("_modify_")) {
				w.SetConnectionProperty(AL.PropertyKey(name), string.Concat(value));
			}
		}
	
		/// <summary>
		/// Uses the SchemaCollections.k collection with no restrictions.
		/// </summary>
		public override DataTable GetSchema() {
			return GetSchema(SchemaCollections.k);
		}
	
		public override DataTable GetSchema(string collection) {
			return GetSchema(collection, null);
		}

		/// <summary>
		/// DbException passes through unchanged; every other exception is wrapped by
		/// ProviderException.L.
		/// </summary>
		public override DataTable GetSchema(string collection, string[] restrictions) {
			try
			{
				return Q(collection, restrictions);
			}
			catch (DbException _)
			{
				throw;
			}
			catch (Exception ex)
			{
				throw ProviderException.L(ex);
			}
		}

		/// <summary>
		/// Wraps the raw setting text in a ConfigSetting and returns the base T result for it.
		/// </summary>
		public string Config(string config) {
			ConfigSetting vvf = new ConfigSetting(config);
			return T(vvf);
		}

		/// <summary>
		/// Pools are keyed by the raw text k; a null connection does nothing.
		/// </summary>
		public static void ClearPool(ExchangeConnection connection) {
			if (connection != null) {
				ConnectionPool.I().ClearPool(connection.k);
			}
		}

		public static void ClearAllPools() {
			ConnectionPool.I().ClearAll();
		}

		/// <summary>
		/// Builds a new instance through the two-argument constructor with the builder's
		/// ConnectionString and rtk, so the clone goes through the constructor's license paths
		/// again.
		/// </summary>
		public object Clone()
		{
			return new ExchangeConnection(ConnectionString, rtk);
		}

		/// <summary>
		/// Goes through DataConnection, so it creates w if needed. Null clears the definition;
		/// anything else is wrapped in SchemaDefinitionAdapter.
		/// </summary>
		public void SetSchemaDefinition(ISchemaDefinition schemaDefinition) {
			if (schemaDefinition == null) {
				DataConnection.SetSchemaDefinition(null);
			}
			else {
				DataConnection.SetSchemaDefinition(new SchemaDefinitionAdapter(schemaDefinition));
			}
		}

		public List<SQLWarning> GetWarnings() {
			List<SQLWarning> list = null;
			return list;
		}

		public void ClearWarnings() {
		}

		/// <summary>
		/// Copies each listed builder property into avo as text, but only when its key is absent.
		/// This lets values set earlier through SetConnectionProperty survive.
		/// </summary>
		private void InitializeProperties()
		{
			ExchangeConnectionStringBuilder connectionStringBuilder = (ExchangeConnectionStringBuilder)ConnString;
			if (!avo.ContainsKey(AL.PropertyKey("AlwaysRequestTableDependencies")))
			{
				avo.Put(AL.PropertyKey("AlwaysRequestTableDependencies"), connectionStringBuilder.AlwaysRequestTableDependencies.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("AuthScheme")))
			{
				avo.Put(AL.PropertyKey("AuthScheme"), connectionStringBuilder.AuthScheme.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("AutoCache")))
			{
				avo.Put(AL.PropertyKey("AutoCache"), connectionStringBuilder.AutoCache.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("BodyType")))
			{
				avo.Put(AL.PropertyKey("BodyType"), connectionStringBuilder.BodyType.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("CacheConnection")))
			{
				avo.Put(AL.PropertyKey("CacheConnection"), connectionStringBuilder.CacheConnection.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("CacheLocation")))
			{
				avo.Put(AL.PropertyKey("CacheLocation"), connectionStringBuilder.CacheLocation.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("CacheMetadata")))
			{
				avo.Put(AL.PropertyKey("CacheMetadata"), connectionStringBuilder.CacheMetadata.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("CacheProvider")))
			{
				avo.Put(AL.PropertyKey("CacheProvider"), connectionStringBuilder.CacheProvider.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("CacheTolerance")))
			{
				avo.Put(AL.PropertyKey("CacheTolerance"), connectionStringBuilder.CacheTolerance.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ConnectionLifeTime")))
			{
				avo.Put(AL.PropertyKey("ConnectionLifeTime"), connectionStringBuilder.ConnectionLifeTime.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("DisableServerSideFiltering")))
			{
				avo.Put(AL.PropertyKey("DisableServerSideFiltering"), connectionStringBuilder.DisableServerSideFiltering.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("FirewallPassword")))
			{
				avo.Put(AL.PropertyKey("FirewallPassword"), connectionStringBuilder.FirewallPassword.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("FirewallPort")))
			{
				avo.Put(AL.PropertyKey("FirewallPort"), connectionStringBuilder.FirewallPort.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("FirewallServer")))
			{
				avo.Put(AL.PropertyKey("FirewallServer"), connectionStringBuilder.FirewallServer.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("FirewallType")))
			{
				avo.Put(AL.PropertyKey("FirewallType"), connectionStringBuilder.FirewallType.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("FirewallUser")))
			{
				avo.Put(AL.PropertyKey("FirewallUser"), connectionStringBuilder.FirewallUser.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("GroupId")))
			{
				avo.Put(AL.PropertyKey("GroupId"), connectionStringBuilder.GroupId.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ImpersonationType")))
			{
				avo.Put(AL.PropertyKey("ImpersonationType"), connectionStringBuilder.ImpersonationType.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ImpersonationUser")))
			{
				avo.Put(AL.PropertyKey("ImpersonationUser"), connectionStringBuilder.ImpersonationUser.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("IncludeContent")))
			{
				avo.Put(AL.PropertyKey("IncludeContent"), connectionStringBuilder.IncludeContent.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("InitiateOAuth")))
			{
				avo.Put(AL.PropertyKey("InitiateOAuth"), connectionStringBuilder.InitiateOAuth.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Location")))
			{
				avo.Put(AL.PropertyKey("Location"), connectionStringBuilder.Location.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Logfile")))
			{
				avo.Put(AL.PropertyKey("Logfile"), connectionStringBuilder.Logfile.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("MaxLogFileCount")))
			{
				avo.Put(AL.PropertyKey("MaxLogFileCount"), connectionStringBuilder.MaxLogFileCount.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("MaxLogFileSize")))
			{
				avo.Put(AL.PropertyKey("MaxLogFileSize"), connectionStringBuilder.MaxLogFileSize.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("MaxRows")))
			{
				avo.Put(AL.PropertyKey("MaxRows"), connectionStringBuilder.MaxRows.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("OAuthAccessToken")))
			{
				avo.Put(AL.PropertyKey("OAuthAccessToken"), connectionStringBuilder.OAuthAccessToken.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("OAuthClientId")))
			{
				avo.Put(AL.PropertyKey("OAuthClientId"), connectionStringBuilder.OAuthClientId.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("OAuthClientSecret")))
			{
				avo.Put(AL.PropertyKey("OAuthClientSecret"), connectionStringBuilder.OAuthClientSecret.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("OAuthGrantType")))
			{
				avo.Put(AL.PropertyKey("OAuthGrantType"), connectionStringBuilder.OAuthGrantType.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("OAuthSettingsLocation")))
			{
				avo.Put(AL.PropertyKey("OAuthSettingsLocation"), connectionStringBuilder.OAuthSettingsLocation.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("OAuthVerifier")))
			{
				avo.Put(AL.PropertyKey("OAuthVerifier"), connectionStringBuilder.OAuthVerifier.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Offline")))
			{
				avo.Put(AL.PropertyKey("Offline"), connectionStringBuilder.Offline.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Other")))
			{
				avo.Put(AL.PropertyKey("Other"), connectionStringBuilder.Other.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("PageSize")))
			{
				avo.Put(AL.PropertyKey("PageSize"), connectionStringBuilder.PageSize.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Password")))
			{
				avo.Put(AL.PropertyKey("Password"), connectionStringBuilder.Password.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Platform")))
			{
				avo.Put(AL.PropertyKey("Platform"), connectionStringBuilder.Platform.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("PoolIdleTimeout")))
			{
				avo.Put(AL.PropertyKey("PoolIdleTimeout"), connectionStringBuilder.PoolIdleTimeout.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("PoolMaxSize")))
			{
				avo.Put(AL.PropertyKey("PoolMaxSize"), connectionStringBuilder.PoolMaxSize.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("PoolMinSize")))
			{
				avo.Put(AL.PropertyKey("PoolMinSize"), connectionStringBuilder.PoolMinSize.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("PoolWaitTime")))
			{
				avo.Put(AL.PropertyKey("PoolWaitTime"), connectionStringBuilder.PoolWaitTime.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ProxyAuthScheme")))
			{
				avo.Put(AL.PropertyKey("ProxyAuthScheme"), connectionStringBuilder.ProxyAuthScheme.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ProxyAutoDetect")))
			{
				avo.Put(AL.PropertyKey("ProxyAutoDetect"), connectionStringBuilder.ProxyAutoDetect.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ProxyExceptions")))
			{
				avo.Put(AL.PropertyKey("ProxyExceptions"), connectionStringBuilder.ProxyExceptions.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ProxyPassword")))
			{
				avo.Put(AL.PropertyKey("ProxyPassword"), connectionStringBuilder.ProxyPassword.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ProxyPort")))
			{
				avo.Put(AL.PropertyKey("ProxyPort"), connectionStringBuilder.ProxyPort.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ProxyServer")))
			{
				avo.Put(AL.PropertyKey("ProxyServer"), connectionStringBuilder.ProxyServer.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ProxySSLType")))
			{
				avo.Put(AL.PropertyKey("ProxySSLType"), connectionStringBuilder.ProxySSLType.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("ProxyUser")))
			{
				avo.Put(AL.PropertyKey("ProxyUser"), connectionStringBuilder.ProxyUser.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("PseudoColumns")))
			{
				avo.Put(AL.PropertyKey("PseudoColumns"), connectionStringBuilder.PseudoColumns.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Readonly")))
			{
				avo.Put(AL.PropertyKey("Readonly"), connectionStringBuilder.Readonly.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("RTK")))
			{
				avo.Put(AL.PropertyKey("RTK"), connectionStringBuilder.RTK.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Schema")))
			{
				avo.Put(AL.PropertyKey("Schema"), connectionStringBuilder.Schema.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Server")))
			{
				avo.Put(AL.PropertyKey("Server"), connectionStringBuilder.Server.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("SSLServerCert")))
			{
				avo.Put(AL.PropertyKey("SSLServerCert"), connectionStringBuilder.SSLServerCert.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("SupportEnhancedSQL")))
			{
				avo.Put(AL.PropertyKey("SupportEnhancedSQL"), connectionStringBuilder.SupportEnhancedSQL.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Tables")))
			{
				avo.Put(AL.PropertyKey("Tables"), connectionStringBuilder.Tables.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Tenant")))
			{
				avo.Put(AL.PropertyKey("Tenant"), connectionStringBuilder.Tenant.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Timeout")))
			{
				avo.Put(AL.PropertyKey("Timeout"), connectionStringBuilder.Timeout.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("UseConnectionPooling")))
			{
				avo.Put(AL.PropertyKey("UseConnectionPooling"), connectionStringBuilder.UseConnectionPooling.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("User")))
			{
				avo.Put(AL.PropertyKey("User"), connectionStringBuilder.User.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("UserId")))
			{
				avo.Put(AL.PropertyKey("UserId"), connectionStringBuilder.UserId.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Verbosity")))
			{
				avo.Put(AL.PropertyKey("Verbosity"), connectionStringBuilder.Verbosity.ToString());
			}
			if (!avo.ContainsKey(AL.PropertyKey("Views")))
			{
				avo.Put(AL.PropertyKey("Views"), connectionStringBuilder.Views.ToString());
			}
			// Undocumented properties are written without the ContainsKey check, so they replace
			// any existing entry with the same key.
			foreach (KeyValuePair<string, string> undocumentedProperty in connectionStringBuilder.UndocumentedProperties)
			{
				avo.Put(AL.PropertyKey(undocumentedProperty.Key), undocumentedProperty.Value);
			}
		}
	}
	#endregion

	internal sealed class ExchangeConnectionExtraValues : LicenseProvider {

		/// <summary>
		/// A null context yields null. At runtime a saved key for the type is returned at once as a
		/// bEP and copied into the instance's RuntimeLicense; the cast requires the instance to be
		/// an ExchangeConnection.
		/// </summary>
		public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions)
		{
			int num = 0;
			bEP bEP = null;
			if (null == context) {
				return null;
			}
			if (context.UsageMode == LicenseUsageMode.Runtime) {
				string text = context.GetSavedLicenseKey(type, null);
				if (text != null) {
					// Encoded with Encoding.Default and given a trailing NUL character before it
					// is handed to bEP.
					byte[] provider = System.Text.Encoding.Default.GetBytes(text + "\0");
					bEP = new bEP(provider);
					((ExchangeConnection)(instance)).RuntimeLicense = text;
				}
				if (bEP != null) {
					return bEP;
				}
			}
			// With no saved key, it fetches one with code 1 through bEC.r when bEC.K() is true, or
			// bEm.m otherwise. A non-null key is saved into the context; lookup errors are
			// swallowed.
			if (bEP == null) {
				string a = null;
				try {
					if (bEC.K()) {
						a = bEC.r(1, type, out num);
					} else {
						a = bEm.m(1, type, out num);
					}
				}
				catch (Exception _) {}
				if (a != null) {
					context.SetSavedLicenseKey(type, a);
				}
			}
			// This path returns a bEP built from null bytes, so a license object is still returned
			// after the lookup.
			return new bEP((byte[])null);
		}
	}
}
#region Custom Type Editor
namespace System.Data.CData.Exchange
{
	/// <summary>
	/// Hidden from COM; the designer uses EditValue, which forwards to the base E with selector 0.
	/// </summary>
	[ComVisible(false)]
	public class AboutExchangeConnectionTypeEditor : PropertyEditorBase
	{
		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			return E(0, context, provider, value);
		}
	}
}
#endregion

#region Child Classes
namespace ceo190K
{
	/// <summary>
	/// Adapts a caller's ISchemaDefinition to the internal ISchemaDefinitionSource. With a null
	/// definition, Uz returns an empty list and Ua returns null.
	/// </summary>
	internal class SchemaDefinitionAdapter : ISchemaDefinitionSource
	{
		private System.Data.CData.Exchange.ISchemaDefinition schemaDefinition;

		public SchemaDefinitionAdapter(System.Data.CData.Exchange.ISchemaDefinition schemaDefinition)
		{
			this.schemaDefinition = schemaDefinition;
		}

		public SimpleList<string> Uz()
		{
			if (this.schemaDefinition == null)
			{
				return new SimpleList<string>();
			}
			// The cast requires ListSchemas to return a SimpleList<string>.
			return (SimpleList<string>)this.schemaDefinition.ListSchemas();
		}

		public string Ua(string schemaName)
		{
			if (this.schemaDefinition == null)
			{
				return null;
			}
			return this.schemaDefinition.GetSchema(schemaName);
		}
	}

}
#endregion

/*
 * Wraps an inner data access object so that metadata, transaction, connection and query calls
 * first pass an OAuth check. When an inner call throws AuthExpiredException and the InitiateOAuth
 * mode is non-zero, the wrapper passes expiresin=1 to the connection and retries. Authenticate
 * decides whether OAuth applies and loads persisted settings from a static in-process map or a
 * file, which may carry an AES prefix. It then classifies the token by age and lifetime, refreshes
 * or requests one through named execution plans, and saves the settings back. A static lock, a
 * path ending in .lock and a wait loop bounded by a lease time keep token updates from
 * overlapping; PageCache releases the oldest pages beyond a maximum count.
 */
using System;
using System.IO;
using EvdeFen.Sql;

namespace FacebookConnector {
	internal partial class OAuthConnection : QueryExecutorBase, EvdeFen.Sql.INextPageWatcher {
		/// <summary>
		/// Static object handed to Strings.q in the wait loops of Authenticate, so it is shared by
		/// every instance.
		/// </summary>
		private static object SleepLock = new object();

		/// <summary>
		/// Keys are the persisted property names; each value is the field name read from a token
		/// response and also the plain connection property that StoreTokens fills alongside the
		/// persisted one.
		/// </summary>
		protected internal CountingMap<string, string> PersistedSettings;
		public static CountingMap<string, string> MemorySettings = new CountingMap<string, string>();
		private string settingsLocation = null;
		/// <summary>
		/// Static, so the body of Authenticate runs for one instance at a time across the whole
		/// process.
		/// </summary>
		private static object AuthLock = new object();
		/// <summary>
		/// throwOnSettingsError decides whether failures while reading or writing settings surface
		/// as CredentialsException or are dropped; checkingOAuth marks that RequiresOAuth is
		/// running.
		/// </summary>
		private bool throwOnSettingsError = true, checkingOAuth = false;

		public OAuthConnection(EvdeFen.Sql.IDataConnection c, EvdeFen.Sql.IDataAccess e): base(c, e) {
			PersistedSettings = new CountingMap<string, string>();
			PersistedSettings.k("_persist_oauthrefreshtoken", "oauthrefreshtoken");
			PersistedSettings.k("_persist_oauthaccesstoken", "oauthaccesstoken");
			PersistedSettings.k("_persist_oauthexpiresin", "expiresin");
			PersistedSettings.k("_persist_oauthaccesstokensecret", "oauthaccesstokensecret");
			// Maps to itself: RequestToken stamps this property before each request, and if the
			// response has no field of that name the stamped value stays.
			PersistedSettings.k("_persist_token_timestamp", "_persist_token_timestamp");
			PersistedSettings.k("_persist_companyid", "companyid");
			PersistedSettings.k("_persist_instanceurl", "instanceurl");
			PersistedSettings.k("_persist_oauthserverurl", "oauthserverurl");
		}

		#region IDataAccess Members

		/// <summary>
		/// The retry pattern used by most methods below: authenticate, call the inner object, and
		/// on AuthExpiredException retry when the mode is non-zero. With expiresin at 1, the
		/// lifetime is 1000 ms, so GetTokenState always returns ExpiringSoon or Expired and the
		/// next Authenticate updates the token.
		/// </summary>
		public override bool GetAutoCommit() {
			Authenticate(AuthLevel.Metadata);
			try {
				return InnerDataAccess != null ? InnerDataAccess.GetAutoCommit() : true;
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					return this.GetAutoCommit();
				}
				// Mode 0 (InitiateOAuth off or empty) cannot obtain a new token, so the expiry
				// goes to the caller.
				throw;
			}
		}

		public override void SetAutoCommit(bool c) {
			Authenticate(AuthLevel.Metadata);
			try {
				if (InnerDataAccess != null)
					InnerDataAccess.SetAutoCommit(c);
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					this.SetAutoCommit(c);
				}
				else
					throw;
			}
		}

		public override void BeginTransaction() {
			Authenticate(AuthLevel.Metadata);
			try {
				if (InnerDataAccess != null)
					InnerDataAccess.BeginTransaction();
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					this.BeginTransaction();
				}
				else
					throw;
			}
		}

		public override void CommitTransaction() {
			Authenticate(AuthLevel.Metadata);
			try {
				if (InnerDataAccess != null)
					InnerDataAccess.CommitTransaction();
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					this.CommitTransaction();
				}
				else
					throw;
			}
		}

		public override void RollbackTransaction() {
			Authenticate(AuthLevel.Metadata);
			try {
				if (InnerDataAccess != null)
					InnerDataAccess.RollbackTransaction();
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					this.RollbackTransaction();
				}
				else
					throw;
			}
		}

		public override int GetIsolationLevel() {
			Authenticate(AuthLevel.Metadata);
			try {
				return InnerDataAccess != null ? InnerDataAccess.GetIsolationLevel() : -1;
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					return this.GetIsolationLevel();
				}
				throw;
			}
		}

		public override void SetIsolationLevel(int c) {
			Authenticate(AuthLevel.Metadata);
			try {
				if (InnerDataAccess != null)
					InnerDataAccess.SetIsolationLevel(c);
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					this.SetIsolationLevel(c);
				}
				else
					throw;
			}
		}

		public override void Reset() {
		}

		/// <summary>
		/// Unlike the other metadata calls, GetCatalogs and GetSchemas do not authenticate up
		/// front; they call EnsureAuthenticated only while checkingOAuth is set.
		/// </summary>
		public override CatalogInfo[] GetCatalogs() {
			if (checkingOAuth)
				EnsureAuthenticated();
			return InnerDataAccess != null ? InnerDataAccess.GetCatalogs() : new CatalogInfo[0];
		}

		public override SchemaInfo[] GetSchemas(string c) {
			if (checkingOAuth)
				EnsureAuthenticated();
			return InnerDataAccess != null ? InnerDataAccess.GetSchemas(c) : new SchemaInfo[0];
		}

		public override TableInfo[] GetTables(string c, string e, string o) {
			Authenticate(AuthLevel.Metadata);
			try {
				return InnerDataAccess != null ? InnerDataAccess.GetTables(c, e, o) : new TableInfo[0];
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					return this.GetTables(c, e, o);
				}
				throw;
			}
		}

		public override TableInfo[] GetViews(string c, string e, string o) {
			Authenticate(AuthLevel.Metadata);
			try {
				return InnerDataAccess != null ? InnerDataAccess.GetViews(c, e, o) : new TableInfo[0];
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					return this.GetViews(c, e, o);
				}
				throw;
			}
		}

		public override EvdeFen.Sql.ColumnInfo[] GetColumns(string c, string e, string o) {
			Authenticate(AuthLevel.Metadata);
			try {
				return InnerDataAccess != null ? InnerDataAccess.GetColumns(c, e, o) : new EvdeFen.Sql.ColumnInfo[0];
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					return this.GetColumns(c, e, o);
				}
				throw;
			}
		}

		public override IndexInfo[] GetIndexes(string c, string e, string o) {
			Authenticate(AuthLevel.Metadata);
			try {
				return InnerDataAccess != null ? InnerDataAccess.GetIndexes(c, e, o) : new IndexInfo[0];
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					return this.GetIndexes(c, e, o);
				}
				throw;
			}
		}

		public override SpInfo[] GetProcedures(string c, string e, string o) {
			Authenticate(AuthLevel.Metadata);
			try {
				return InnerDataAccess != null ? InnerDataAccess.GetProcedures(c, e, o) : new SpInfo[] { };
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					return this.GetProcedures(c, e, o);
				}
				throw;
			}
		}

		public override SpParameterInfo[] GetProcedureParameters(string c, string e, string o) {
			Authenticate(AuthLevel.Metadata);
			try {
				return InnerDataAccess != null ? InnerDataAccess.GetProcedureParameters(c, e, o) : new SpParameterInfo[] { };
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					return this.GetProcedureParameters(c, e, o);
				}
				throw;
			}
		}

		/// <summary>
		/// Queries authenticate at the Data level, not Metadata, and return null when there is no
		/// inner object.
		/// </summary>
		public override IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery c, QueryParameterCollection e, int o) {
			Authenticate(AuthLevel.Data);
			try {
				if (InnerDataAccess != null) {
					IResultSet p = InnerDataAccess.ExecuteQuery(c, e, o);
					// Registering as a watcher lets OnNextPage run the token check again between
					// pages of a long result.
					p.AddNextPageWatcher(this);
					return p;
				}
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					return this.ExecuteQuery(c, e, o);
				}
				throw;
			}
			return null;
		}

		public override void TestConnection() {
			Authenticate(AuthLevel.Data);
			try {
				if (InnerDataAccess != null)
					InnerDataAccess.TestConnection();
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					this.TestConnection();
				}
				else
					throw;
			}
		}

		/// <summary>
		/// Goes through RequiresOAuth first, then authenticates at the Data level via
		/// EnsureAuthenticated.
		/// </summary>
		public override void Connect() {
			this.EnsureOAuth();
			try {
				if (InnerDataAccess != null)
					InnerDataAccess.Connect();
			}
			catch (AuthExpiredException) {
				if (this.GetInitiateOAuthMode() != 0) {
					this.Connection.E("expiresin", "1");
					this.Connect();
				}
				else
					throw;
			}
		}

		public override void Disconnect() {
			if (InnerDataAccess != null)
				InnerDataAccess.Disconnect();
		}

		public void EnsureOAuth() {
			if (this.RequiresOAuth())
				EnsureAuthenticated();
		}

		#endregion

		/// <summary>
		/// Fetching each further page re-checks the token unless the _nextpage_ensureoauth property
		/// turns this off.
		/// </summary>
		public override void OnNextPage(object c) {
			base.OnNextPage(c);
			if (Strings.xj(GetProperty("_nextpage_ensureoauth"), true))
				EnsureAuthenticated();
		}

		#region INextPageWatcher Members
		public void OnPageEnd(EvdeFen.Sql.PageInfo c) {
			//Do nothing
		}
		#endregion

		#region Additional Implementation
		/// <summary>
		/// checkingOAuth makes nested calls during the check return false at once; the finally
		/// block clears it even when the check throws.
		/// </summary>
		private bool RequiresOAuth() {
			if (checkingOAuth)
				return false;
			try {
				checkingOAuth = true;
				string c = this.Connection.sM(EvdeFen.Sql.DbOptions.UseOAuth);
				// Only the UseOAuth values * and Always enable OAuth; anything else, including
				// empty, means no OAuth.
				if (!"*".Equals(c) && !"Always".Equals(c))
					return false;
				int e = this.GetInitiateOAuthMode();
				bool o = false;
				if (e == 0)
					o = false;
				else
					o = true;
				// With *, OAuth also requires that the session has a GetOAuthAccessToken.mirorel
				// plan; Always skips that test.
				if (o && !"Always".Equals(c)) {
					ExecutionPlan p = base.GetSession().G("GetOAuthAccessToken.mirorel");
					if (p == null)
						o = false;
				}
				return o;
			}
			finally {
				checkingOAuth = false;
			}
		}

		/// <summary>
		/// c is a one-element array used to return the encryption scheme of the file (AES256,
		/// AES256PK or AES256PKNEW); it stays null for plain or memory settings, which
		/// NeedsReencryption then treats as not AES256PKNEW.
		/// </summary>
		private void LoadSettings(string[] c) {
			settingsLocation = this.GetSettingsLocation();
			// Memory settings are parsed from the stored text, and each key=value pair is passed
			// to Connection.E.
			if (this.IsMemoryLocation(settingsLocation)) {
				string e = OAuthConnection.MemorySettings.H(settingsLocation);
				if (!(Strings.IsNullOrEmpty(e))) {
					CountingMap<string, string> o = ParseSettings(e);
					KeyCursor p = o.M();
					while (p.wD()) {
						string r = (string)p.wf();
						this.Connection.E(r, o.H(r));
					}
				}
			}
			else {
				this.settingsLocation = Strings.Dv(this.settingsLocation);
				if (this.settingsLocation.Length > 0) {
					string s = this.settingsLocation;
					ContentLengthParser t = new ContentLengthParser(s);
					EncryptionProvider z = null;
					// The file is opened only when t.E() holds for the settings path; otherwise
					// nothing is loaded.
					if (t.E()) {
						TextReader ab = null;
						try {
							ab = new StreamReader(s);
							string ac = ab.ReadLine();
							if (!Strings.IsNullOrEmpty(ac)) {
								// The first line's prefix chooses the scheme, but CreateEncryption
								// returns null without OAuthEncryptKey, so an encrypted file read
								// without a key falls to the encrypted: branch below and fails.
								if (ac.StartsWith("encrypted:AES256:")) {
									z = this.CreateEncryption("AES256");
									c[0] = "AES256";
								}
								else if (ac.StartsWith("encrypted:AES256PK:")) {
									z = this.CreateEncryption("AES256PK");
									c[0] = "AES256PK";
								}
								else if (ac.StartsWith("encrypted:AES256PKNEW:")) {
									z = this.CreateEncryption("AES256PKNEW");
									c[0] = "AES256PKNEW";
								}
								if (z != null) {
									TextBuilder ad = new TextBuilder();
									// Every line is appended without separators, so the encrypted
									// payload is rebuilt as one string.
									do {
										ad.Append(ac);
									}
									while (!((ac = ab.ReadLine()) == null));
									try {
										ab.Close();
										ab = null;
									}
									catch (Exception) {
										//Do nothing
									}
									string ah = ad.ToString().Substring("encrypted:".Length);
									int ai = ah.IndexOf(":");
									// SaveSettings writes encrypted:, then hv(), then a colon; for
									// such files, stripping encrypted: and this tag leaves only
									// the payload.
									if (ai > -1) {
										string al = StringHelper.u(ah, 0, ai);
										if (StringHelper.C(al, z.hv()))
											ah = StringHelper.V(ah, ai + 1);
									}
									string ap = z.eZ(ah);
									// A wrong key usually yields text with characters of 128 or
									// above and no _persist_ marker, which IsPlainSettings
									// rejects.
									if (!IsPlainSettings(ap))
										throw MessageFormatter.ti("CredentialsException", "Can't decrypt the OAuthSettings file correctly, please specify the valid encryption key.");
									ab = new StringReader(ap);
									ac = ab.ReadLine();
								}
								else if (Strings.DD(ac, "encrypted:", true)) {
									throw MessageFormatter.ti("CredentialsException", "Can't decrypt the OAuthSettings file correctly, please specify the valid encryption key.");
								}
							}
							// Each line splits at its first =, so values may contain = themselves;
							// lines without = are skipped.
							while (ac != null) {
								string ar = ac.Trim();
								int @as = ar.IndexOf("=");
								if (@as != -1) {
									string at = StringHelper.u(ar, 0, @as);
									string ay = StringHelper.V(ar, @as + 1);
									this.Connection.E(at, ay);
								}
								ac = ab.ReadLine();
							}
						}
						catch (Exception ba) {
							if (this.throwOnSettingsError)
								throw MessageFormatter.y("CredentialsException", "An error was encountered when reading the OAuthSettings: [{0}]", ba, new object[] { Strings.LT(ba) });
						}
						finally {
							if (z != null)
								z.he();
							if (ab != null) {
								try {
									ab.Close();
								}
								catch (Exception) {
									//Do nothing
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Does nothing until LoadSettings has recorded a non-empty location.
		/// </summary>
		private void SaveSettings() {
			if (Strings.IsNullOrEmpty(this.settingsLocation))
				return;
			if (this.IsMemoryLocation(this.settingsLocation)) {
				OAuthConnection.MemorySettings.k(this.settingsLocation, this.SerializeSettings());
			}
			else {
				ContentLengthParser c = new ContentLengthParser(this.settingsLocation);
				string e = c.q();
				ContentLengthParser o = new ContentLengthParser(e);
				if (!o.E())
					o.Ua();
				if (c.E())
					c.T();
				// Files are always written with AES256PKNEW when a key is set, which is the scheme
				// NeedsReencryption checks for; without a key the text is written plain.
				EncryptionProvider p = this.CreateEncryption("AES256PKNEW");
				try {
					string r = this.SerializeSettings();
					if (p != null)
						r = "encrypted:" + p.hv() + ":" + p.eY(r);
					// An empty serialization (no persisted property has a value) is not written.
					if (r.Length > 0) {
						Strings.S(r, this.settingsLocation);
					}
				}
				catch (Exception s) {
					if (this.throwOnSettingsError)
						throw MessageFormatter.y("CredentialsException", "An error was encountered when writing the OAuthSettings to disk: [{0}]", s, new object[] { Strings.LT(s) });
				}
				finally {
					if (p != null)
						p.he();
				}
			}
		}

		/// <summary>
		/// Only text ending in Environment.NewLine is parsed: for a\nb=2 without a final newline,
		/// b=2 is dropped. SerializeSettings ends every line with a newline, so its output parses
		/// in full.
		/// </summary>
		public static CountingMap<string, string> ParseSettings(string c) {
			string e = Environment.NewLine;
			CountingMap<string, string> o = new CountingMap<string, string>();
			int p = 0;
			int r = 0;
			while ((r = c.IndexOf(e, p)) != -1) {
				string s = StringHelper.u(c, p, r).Trim();
				int t = s.IndexOf("=");
				if (t != -1) {
					string z = StringHelper.u(s, 0, t);
					string ab = StringHelper.V(s, t + 1);
					o.k(z, ab);
				}
				p = r + e.Length;
			}
			return o;
		}

		/// <summary>
		/// Returns true for empty text and for pure ASCII; text with any character of 128 or above
		/// passes only if it contains _persist_.
		/// </summary>
		public static bool IsPlainSettings(string c) {
			if (Strings.IsNullOrEmpty(c))
				return true;
			bool e = false;
			for (int o = 0; o < c.Length; o++) {
				if (c[o] >= 128) {
					e = true;
					break;
				}
			}
			if (e) {
				return (c.IndexOf("_persist_") > -1);
			}
			else
				return true;
		}

		/// <summary>
		/// Emits key=value lines only for persisted keys whose property is non-empty, each followed
		/// by Environment.NewLine.
		/// </summary>
		private string SerializeSettings() {
			TextBuilder c = new TextBuilder();
			string e = Environment.NewLine;
			KeyCursor o = PersistedSettings.M();
			while (o.wD()) {
				string p = (string)o.wf();
				if (!(Strings.IsNullOrEmpty(this.GetProperty(p)))) {
					c.Append(p).Append("=").Append(this.GetProperty(p)).Append(e);
				}
			}
			string r = c.ToString();
			return r;
		}

		public void EnsureAuthenticated() {
			Authenticate(AuthLevel.Data);
		}

		/// <summary>
		/// Returns at once for AuthLevel.None or when RequiresOAuth is false.
		/// </summary>
		public void Authenticate(AuthLevel action) {
			if (action != AuthLevel.None && this.RequiresOAuth()) {
				bool e = Strings.xj(GetProperty("EnforceOAuth"), false);
				// Without EnforceOAuth, any XAuth property with a value skips OAuth entirely; with
				// it, user and password are cleared first.
				if (!e && HasXAuthValues())
					return;
				if (e) {
					this.Connection.SetConnectionProperty("user", "");
					this.Connection.SetConnectionProperty("password", "");
				}
				lock (AuthLock) {
					string[] o = new string[1];
					this.LoadSettings(o);
					// Mode 0 returns after loading settings but before the persisted values are
					// copied to the plain properties at the end.
					if (this.GetInitiateOAuthMode() == 0)
						return;
					string p = this.GetProperty("oauthclientid");
					string r = this.GetProperty("oauthclientsecret");
					bool s = !(Strings.IsNullOrEmpty(this.GetProperty("")));
					bool t = this.GetProperty("oauthgranttype") != null && GetProperty("oauthgranttype").Equals("PASSWORD");
					bool z = this.Connection.sl(EvdeFen.Sql.DbOptions.HasEmbeddedOAuthToken);

					// One of these must hold: client id and secret both set, an embedded token,
					// the property with the empty name set, or the PASSWORD grant type. Otherwise
					// a set XAuthProperties option ends the call quietly, and if it is not set the
					// call throws.
					if (!((p.Length > 0 && r.Length > 0) || z || s || t)) {
						bool ab = HasXAuthProperties();
						if (ab)
							return;
						throw MessageFormatter.ti("CredentialsException", "'OAuthClientId' and 'OAuthClientSecret' are needed to initiate OAuth.");
					}

					TokenState ad = this.GetTokenState();
					// A valid token is still processed when a key is set but the file was not
					// AES256PKNEW, so the settings get rewritten in the new scheme.
					if (ad != TokenState.Valid || NeedsReencryption(o)) {
						// File locations go through the .lock wait; memory or empty locations call
						// UpdateToken directly without it.
						if (!(IsMemoryLocation(settingsLocation) || !(settingsLocation.Length > 0))) {
							string ae = Strings.N(null, settingsLocation);
							try {
								long ah = Clock.CurrentMillis();
								// al is at least 2000 after the clamp, and ai is raised to at
								// least al; for example, ah() of 0 with a lease of 500 gives
								// al=2000 and ai=2000.
								int ai = this.Connection.ah() * 1000;
								int al = Strings.xY(GetProperty("OAuthTokenLeaseTime"), 2000);
								if (al < 2000)
									al = 2000;
								if (ai < al)
									ai = al;
								if (Strings.A(this.settingsLocation + ".lock") < (ah - ai))
									Strings.T(this.settingsLocation + ".lock");
								// Polls until Strings.N returns a non-empty value. Once ah+ai has
								// passed, ah is reset to now when the .lock path's A value is
								// later than ah; otherwise T is called on the .lock path.
								while (ae.Equals("")) {
									Strings.q(OAuthConnection.SleepLock, 50, true);
									if (Clock.CurrentMillis() > (ah + ai)) {
										if (Strings.A(this.settingsLocation + ".lock") > ah)
											ah = Clock.CurrentMillis();
										else
											Strings.T(this.settingsLocation + ".lock");
									}
									ae = Strings.N(null, this.settingsLocation);
								}
								// Reloaded after the wait because another connection may have
								// updated the settings meanwhile.
								this.LoadSettings(o);
								if (ad == TokenState.Valid && NeedsReencryption(o)) {
									this.SaveSettings();
								}
								else {
									ad = this.GetTokenState();
									// al is always positive after the clamp, so ExpiringSoon or
									// NoExpiry wait a full al milliseconds before updating.
									if ((ad == TokenState.ExpiringSoon || ad == TokenState.NoExpiry) && al > 0) {
										long ap = Clock.CurrentMillis();
										while ((Clock.CurrentMillis() - ap) < al)
											Strings.q(OAuthConnection.SleepLock, 50, true);
									}
									if (ad != TokenState.Valid) {
										UpdateToken(ad, s, t);
									}
								}
							}
							finally {
								Strings.T(ae);
							}
						}
						else
							UpdateToken(ad, s, t);
					}
					// Copies persisted values to their plain names, skipping empty ones.
					string ac = this.GetProperty("_persist_oauthaccesstoken");
					if (ac.Length > 0)
						this.Connection.E("oauthaccesstoken", ac);
					string ar = this.GetProperty("_persist_oauthaccesstokensecret");
					if (ar.Length > 0)
						this.Connection.E("oauthaccesstokensecret", ar);
					string @as = this.GetProperty("_persist_oauthserverurl");
					if (@as.Length > 0)
						this.Connection.E("oauthserverurl", @as);
					string at = this.GetProperty("_persist_companyid");
					if (at.Length > 0)
						this.Connection.E("companyid", at);
					string ay = this.GetProperty("_persist_instanceurl");
					if (ay.Length > 0)
						this.Connection.E("instanceurl", ay);
				}
			}
		}

		/// <summary>
		/// e is the empty-named property flag and o is the PASSWORD grant flag. NoExpiry without a
		/// refresh token returns without saving; every other path ends in SaveSettings.
		/// </summary>
		private void UpdateToken(TokenState c, bool e, bool o) {
			int p = this.GetInitiateOAuthMode();
			string r = this.GetRefreshToken();
			// NoToken or NoExpiry with a refresh token always tries a refresh first.
			if ((c == TokenState.NoToken || c == TokenState.NoExpiry) && r.Length > 0) {
				this.TryRefreshToken(p);
			}
			else if ((c == TokenState.NoToken && p == 1) || (p == 2 && !Strings.IsNullOrEmpty(this.GetProperty("OAuthVerifier")))) {
				this.RequestNewToken(e || o);
			}
			else if ((c == TokenState.Expired || c == TokenState.ExpiringSoon)) {
				if (e || o)
					this.RequestNewToken(true);
				else if (r.Length > 0)
					this.TryRefreshToken(p);
				else if (p == 1)
					this.RequestNewToken(false);
			}
			else if ((c == TokenState.NoExpiry)) {
				return;
			}
			SaveSettings();
		}

		/// <summary>
		/// In mode 1 a failed refresh is logged and replaced by a new-token request; in other modes
		/// the exception propagates.
		/// </summary>
		private void TryRefreshToken(int c) {
			try {
				this.RefreshAccessToken();
			}
			catch (Exception e) {
				if (c == 1) {
					this.Connection.tY(e, 1);
					this.Connection.tY("Failed refreshing access token, attempting to get a new token.", 1);
					this.RequestNewToken(false);
				}
				else
					throw;
			}
		}

		private string GetSettingsLocation() {
			string c = this.GetProperty("OAuthSettingsLocation");
			return c;
		}

		private string GetAccessToken() {
			string c = this.GetProperty("oauthaccesstoken");
			if (c.Length <= 0)
				c = this.GetProperty("_persist_oauthaccesstoken");
			string e = c;
			return e;
		}

		/// <summary>
		/// Falls back to the persisted lifetime and passes it on under expiresin; GetAccessToken
		/// falls back the same way without passing the value on.
		/// </summary>
		private string GetExpiresIn() {
			string c = this.GetProperty("expiresin");
			if (c.Length <= 0) {
				c = this.GetProperty("_persist_oauthexpiresin");
				this.Connection.E("expiresin", c);
			}
			string e = c;
			return e;
		}

		private string GetRefreshToken() {
			string c = this.GetProperty("oauthrefreshtoken");
			if (c.Length <= 0) {
				c = this.GetProperty("_persist_oauthrefreshtoken");
				this.Connection.E("oauthrefreshtoken", c);
			}
			string e = c;
			return e;
		}

		/// <summary>
		/// Empty or OFF gives 0, GETANDREFRESH gives 1 and REFRESH gives 2. Other values give 1
		/// when DataTypeConverter.W holds for them and 0 otherwise.
		/// </summary>
		private int GetInitiateOAuthMode() {
			string c = this.GetProperty("initiateoauth");
			if (Strings.IsNullOrEmpty(c) || StringHelper.C(c, "OFF"))
				return 0;
			if (StringHelper.C(c, "GETANDREFRESH"))
				return 1;
			if (StringHelper.C(c, "REFRESH"))
				return 2;
			if (DataTypeConverter.W(c))
				return 1;
			return 0;
		}

		private string GetVerifier() {
			string c = this.GetProperty("oauthverifier");
			return c;
		}

		/// <summary>
		/// Maps a missing property to "", so callers can use Length without null checks.
		/// </summary>
		private string GetProperty(string c) {
			string e = this.Connection.GetConnectionProperty(c);
			string o = e == null ? "" : e;
			return o;
		}

		private bool HasXAuthProperties() {
			string c = this.Connection.sM(EvdeFen.Sql.DbOptions.XAuthProperties);
			if (!(Strings.IsNullOrEmpty(c)))
				return true;
			return false;
		}

		/// <summary>
		/// True when any name listed in the XAuthProperties option, split on commas, has a value
		/// that is not blank.
		/// </summary>
		private bool HasXAuthValues() {
			string c = this.Connection.sM(EvdeFen.Sql.DbOptions.XAuthProperties);
			if (!(Strings.IsNullOrEmpty(c))) {
				string[] r = Strings.DN(c, true, ',');
				for (int s = 0; s < r.Length; s++) {
					string e = r[s];
					if (GetProperty(e).Trim().Length > 0)
						return true;
				}
			}
			return false;
		}

		/// <summary>
		/// c is true for the password grant or the empty-named property; those skip the noprompt
		/// refusal.
		/// </summary>
		private void RequestNewToken(bool c) {
			bool e = this.Connection.tp("CheckPromptMode", true);
			string o = Strings.xU(this.Connection.GetConnectionProperty("PromptMode"), "prompt");
			if (e && StringHelper.C(o, "noprompt") && !c)
				throw MessageFormatter.ti("ConnectionException", "The driver requires a user prompt for OAuth authentication which is not allowed by this application. Please use the DSN manager to authenticate before using the driver in this application.");
			this.RequestToken(1);
		}

		private void RefreshAccessToken() {
			this.RequestToken(0);
		}

		private void RequestToken(int c) {
			NameValueTable e = new NameValueTable();
			ResultList<IParameterBag> o = null;
			// Stamped before the request, so the token's age counts from the start of the request.
			this.Connection.SetConnectionProperty("_persist_token_timestamp", string.Concat(Clock.CurrentMillis()));
			switch (c) {
				// Mode 1 sends authmode WEB with the verifier when one is set, otherwise authmode
				// APP.
				case 1:
					if (!(Strings.IsNullOrEmpty(this.GetVerifier())))
					{
						e.O("authmode", "WEB");
						e.O("Verifier", this.GetVerifier());
					}
					else
						e.O("authmode", "APP");
					o = this.ExecuteAndCollect(null, null, 0, "GetOAuthAccessToken.mirorel", e, 0, AuthLevel.Data);
					break;
				case 0:
					e.O("oauthrefreshtoken", this.GetRefreshToken());
					o = this.ExecuteAndCollect(null, null, 0, "RefreshOAuthAccessToken.mirorel", e, 0, AuthLevel.Data);
					break;
			}
			// Only the first returned entry is stored.
			if (o.H() > 0) {
				IParameterBag p = o.RK(0);
				this.StoreTokens(p);
			}
		}

		/// <summary>
		/// For each persisted key, the response field named by its mapped value is read, for
		/// example oauthaccesstoken for _persist_oauthaccesstoken. A non-empty value is passed to
		/// Connection.E under both names.
		/// </summary>
		private void StoreTokens(IParameterBag c) {
			KeyCursor e = PersistedSettings.M();
			while (e.wD()) {
				string o = (string)e.wf();
				string p = PersistedSettings.H(o);
				string r = c.GetValue(p);
				if (!(Strings.IsNullOrEmpty(r))) {
					this.Connection.E(o, r);
					this.Connection.E(p, r);
				}
			}
		}

		/// <summary>
		/// No access token gives NoToken, and a missing lifetime or timestamp gives NoExpiry. An
		/// expiresin of -1 never expires, and a non-numeric value makes long.Parse throw.
		/// </summary>
		private TokenState GetTokenState() {
			if (this.GetAccessToken().Length <= 0)
				return TokenState.NoToken;
			string c = this.GetExpiresIn();
			string e = this.GetProperty("_persist_token_timestamp");
			if (c.Length <= 0 || e.Length <= 0)
				return TokenState.NoExpiry;
			long o = long.Parse(c);
			if (o == -1)
				return TokenState.Valid;
			long p = long.Parse(e);
			long r = Clock.CurrentMillis();
			long s = r - p;
			long t = o * 1000;
			// With expiresin 3600, t is 3,600,000 ms: an age of 3,000,000 is Valid, 3,300,000
			// (over 90%) is ExpiringSoon, and 3,700,000 (past t+2000) is Expired. With a lifetime
			// of 10 s or less, any non-negative age is at least ExpiringSoon.
			if (s > t * 0.9 || (t - s) < 10000) {
				if (s < t + 2000)
					return TokenState.ExpiringSoon;
				else
					return TokenState.Expired;
			}
			return TokenState.Valid;
		}

		/// <summary>
		/// Case-insensitive prefix test; null or empty is not a memory location.
		/// </summary>
		private bool IsMemoryLocation(string c) {
			bool e = !Strings.IsNullOrEmpty(c) && c.ToLower().StartsWith("memory://");
			return e;
		}

		/// <summary>
		/// True when OAuthEncryptKey is set and the loaded scheme is not AES256PKNEW, including
		/// plain files where c[0] is null.
		/// </summary>
		private bool NeedsReencryption(string[] c) {
			if (!Strings.EqualsIgnoreCase("AES256PKNEW", c[0]) && !Strings.IsNullOrEmpty(this.GetProperty("OAuthEncryptKey")))
				return true;
			return false;
		}

		/// <summary>
		/// Without OAuthEncryptKey, returns null, and callers then read or write plain text.
		/// </summary>
		private EncryptionProvider CreateEncryption(string c) {
			string e = this.GetProperty("OAuthEncryptKey");
			if (!(Strings.IsNullOrEmpty(e)))
				return EncryptionProvider.C(c, e);
			return null;
		}
		
		#endregion
	}

#region Other Class
	/// <summary>
	/// A unit held by PageCache; Release is called on it once it leaves the retained window.
	/// </summary>
	internal abstract class CachedPage {
		public abstract void Release();
		public abstract int GetSize();
	}

	internal sealed class PageCache {
		private ResultList<CachedPage> pages;
		private int maxPageCount, evictIndex;

		public PageCache() {
			// Reads MaxCachePageCount with 5 as the fallback argument.
			maxPageCount = ConnectorConfiguration.optionBuilder.GetConfigAsInteger(EvdeFen.Sql.DbOptions.MaxCachePageCount, 5);
			pages = new ResultList<CachedPage>();
			evictIndex = 0;
		}

		public int GetEvictIndex() {
			int b = evictIndex;
			return b;
		}

		/// <summary>
		/// Lowering the maximum releases pages at once; raising it does not bring back pages
		/// already released.
		/// </summary>
		public void SetMaxPageCount(int b) {
			maxPageCount = b;
			ReleaseExcessPages();
		}

		public int GetMaxPageCount() {
			int b = maxPageCount;
			return b;
		}

		public void AddPage(CachedPage b) {
			pages.Add(b);
			ReleaseExcessPages();
		}

		public CachedPage GetPage(int b) {
			CachedPage c = pages.RK(b);
			return c;
		}

		public int GetPageCount() {
			int b = pages.H();
			return b;
		}

		/// <summary>
		/// A maximum of zero or below disables eviction. Pages stay in the list and keep their
		/// indices; evictIndex marks the first unreleased page, so no page is released twice.
		/// </summary>
		private void ReleaseExcessPages() {
			if (maxPageCount <= 0)
				return;
			// With a maximum of 5, evictIndex 0 and 7 pages, pages 0 and 1 are released and
			// evictIndex becomes 2.
			for (int b = evictIndex; b < (GetPageCount() - maxPageCount); b++) {
				pages.RK(b).Release();
				evictIndex = (b + 1);
			}
		}
	}
#endregion
}

/*
 * Forwards metadata, transaction and query calls to the NextAccess data layer, first making sure
 * an OAuth access token is in place. When a forwarded call throws TokenExpiredException and an
 * OAuth mode is active, "expiresin" is forced to "1" and the call repeats, so the next token check
 * asks for a new token. Token work runs under one static monitor. It loads name=value pairs from a
 * settings file into the connection, then validates the stored expiry and timestamp. When the
 * token is not valid it refreshes or requests one through raw request scripts, guarded by a lock
 * file, and writes the persisted values back. A column-name comparer and a set of OAuth mode
 * constants sit alongside.
 */
using System;
using System.IO;

using EvdeFen.Sql;
using SharePointProvider;

#pragma warning disable 1591

namespace SharePointProvider
{
	/// <summary>
	/// Registered as a next-page watcher on every result set that ExecuteQuery returns, so
	/// OnNextPage can reacquire tokens between pages.
	/// </summary>
	internal class OAuthConnection : DataAccessBase, INextPageWatcher {

		public override void SetConnection(IDataConnection c) {
			base.SetConnection(c);
		}

		/// <summary>
		/// Each guarded member follows the same pattern: check tokens, then forward to NextAccess.
		/// On TokenExpiredException with mode 0 the exception is rethrown. With any other mode
		/// "expiresin" becomes "1" and the whole method runs again. GetOAuthExpiresIn reads that
		/// live value before the persisted one, so ValidateAccessToken sees a 1-second lifetime.
		/// For example, 1500 elapsed against 1000 gives EXPIREDTOKEN, and a refresh follows. With
		/// no NextAccess this returns true.
		/// </summary>
		public override bool GetAutoCommit() { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { return NextAccess==null?true:NextAccess.GetAutoCommit(); } catch(TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); return GetAutoCommit();} else {throw ex; } } }
		public override void SetAutoCommit(bool b) { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { if(NextAccess!=null) NextAccess.SetAutoCommit(b); } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); SetAutoCommit(b); } else { throw ex; } } }
		public override void BeginTransaction() { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { if(NextAccess!=null) NextAccess.BeginTransaction(); } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); BeginTransaction(); } else { throw ex; } } }
		public override void CommitTransaction() { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { if(NextAccess!=null) NextAccess.CommitTransaction(); } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); CommitTransaction(); } else { throw ex; } } }
		public override void RollbackTransaction() { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { if(NextAccess!=null) NextAccess.RollbackTransaction(); } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); RollbackTransaction(); } else { throw ex; } } }

		/// <summary>
		/// With no NextAccess the isolation level reported is -1.
		/// </summary>
		public override int GetIsolationLevel() { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { return NextAccess==null?-1:(int)NextAccess.GetIsolationLevel(); } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); return GetIsolationLevel(); } else { throw ex; } } }
		public override void SetIsolationLevel(int level) { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { if(NextAccess!=null) NextAccess.SetIsolationLevel(level); } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); SetIsolationLevel(level); } else { throw ex; } } }

		/// <summary>
		/// Catalogs and schemas go straight to NextAccess with no token check and no retry, and
		/// return empty arrays when it is null.
		/// </summary>
		public override string[] GetCatalogs() { return NextAccess==null? new string[0] : NextAccess.GetCatalogs() ; }
		public override SchemaInfo[] GetSchemas(string c) { return NextAccess==null? new SchemaInfo[0] : NextAccess.GetSchemas(c) ; }

		public override TableInfo[] GetTables(string c, string s) { PersistTokensIfDue(AuthAction.CXN_CONNECT); try {return NextAccess==null? new TableInfo[0]: NextAccess.GetTables(c,s) ; } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); return GetTables(c, s);} else { throw ex; }  } }
		public override TableInfo[] GetViews(string c, string s) { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { return NextAccess==null? new TableInfo[0]: NextAccess.GetViews(c,s) ; } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); return GetViews(c, s);} else { throw ex; }  } }
		public override ColumnInfo[] GetColumns(string c, string s, string t) { PersistTokensIfDue(AuthAction.CXN_CONNECT); try {return NextAccess==null? new ColumnInfo[0]: NextAccess.GetColumns(c,s,t) ; } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); return GetColumns(c, s, t);} else { throw ex; }  } }

		public override SpInfo[] GetProcedures(string c, string s) { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { return NextAccess==null? new SpInfo[0]: NextAccess.GetProcedures(c,s) ; } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); return GetProcedures(c, s);} else { throw ex; }  } }
		public override SpParameterInfo[] GetProcedureParameters(string c, string s, string p) { PersistTokensIfDue(AuthAction.CXN_CONNECT); try { return NextAccess==null? new SpParameterInfo[0]: NextAccess.GetProcedureParameters(c,s,p) ; } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); return GetProcedureParameters(c, s, p);} else { throw ex; }  } }

		/// <summary>
		/// The result set returned by NextAccess gets this instance as a next-page watcher before
		/// it is handed back. With no NextAccess the result is null.
		/// </summary>
		public override IResultSet ExecuteQuery(SQLQuery sqlq, ItemList<QueryParameter> parameterIndexToParameterNameMap, int QueryTimeOut)
{ PersistTokensIfDue(AuthAction.CXN_EXECUTE); try { if(NextAccess!=null) { var rs =  NextAccess.ExecuteQuery(sqlq, parameterIndexToParameterNameMap, QueryTimeOut); rs.AddNextPageWatcher(this); return rs;} return null; } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); return ExecuteQuery( sqlq,  parameterIndexToParameterNameMap,  QueryTimeOut);} else { throw ex; }  } }

		/// <summary>
		/// Uses the CXN_EXECUTE action, as ExecuteQuery does, so PersistTokensIfDue does not skip
		/// it.
		/// </summary>
		public override void TestConnection() {
			PersistTokensIfDue(AuthAction.CXN_EXECUTE); try { if(NextAccess!=null) NextAccess.TestConnection(); } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); TestConnection(); } else {throw ex; } }
		}
		public override void Connect() {
			// PersistConnectionState runs the token check without the action filter that
			// PersistTokensIfDue applies.
			PersistConnectionState();
			try { if(NextAccess!=null) NextAccess.Connect(); } catch (TokenExpiredException ex) { if (getCurrentInt() != 0) { Connection.SetRawConnectionProperty("expiresin", "1"); Connect(); } else { throw ex; } } }
		/// <summary>
		/// Disconnect forwards without any token check.
		/// </summary>
		public override void Disconnect() { if(NextAccess!=null) NextAccess.Disconnect(); }

		///////////////////////////////////////////////////////////////////
		//
		//   OAUTH/XAUTH
		//
		///////////////////////////////////////////////////////////////////

		public void PersistConnectionState() {
			// Acquires tokens only when NeedToGetAccessToken agrees, then logs the timestamp and
			// expiry with token values masked, at level 5.
			if(NeedToGetAccessToken()) {
				AcquireAccessToken();
				Connection.WriteLog("_persist_oauthaccesstoken: [*****], _persist_oauthaccesstokensecret: [*****], _persist_token_timestamp: [" + GetConnectionProperty("_persist_token_timestamp") + "], _persist_oauthexpiresin: [" + GetConnectionProperty("_persist_oauthexpiresin") + "], _persist_oauthrefreshtoken: [*****]", 5);
			}
		}

		public void OnNextPage() {
			// Tokens are reacquired before each further page when StringUtil.W accepts the
			// _nextpage_ensureoauth property, with true as its second argument.
			if(StringUtil.W(GetConnectionProperty("_nextpage_ensureoauth"), true))
				AcquireAccessToken();
		}

		public void PersistTokensIfDue(AuthAction action) {
			// CXN_DISCONNECT and CXN_CONNECT_OAUTH never trigger acquisition; every other action
			// does when NeedToGetAccessToken returns true.
			bool skip = action == AuthAction.CXN_DISCONNECT || action == AuthAction.CXN_CONNECT_OAUTH;
			if (!skip && NeedToGetAccessToken()) {
				AcquireAccessToken();
				Connection.WriteLog("_persist_oauthaccesstoken: [*****], _persist_oauthaccesstokensecret: [*****], _persist_token_timestamp: [" + GetConnectionProperty("_persist_token_timestamp") + "], _persist_oauthexpiresin: [" + GetConnectionProperty("_persist_oauthexpiresin") + "], _persist_oauthrefreshtoken: [*****]", 5);
			}
		}

		private bool NeedToGetAccessToken() {
			// needToSetupOAuthSettings is set while the check runs. A call that re-enters during
			// that time, for example through GetProcedureList, gets false at once instead of
			// recursing. The finally block clears the flag on every exit.
			if (needToSetupOAuthSettings)
				return false;

			try {
				needToSetupOAuthSettings = true;

				String useOauth = AppConfig.ConfigReader.GetConfigAsString(DbOptions.UseOAuth);
				// Only a UseOAuth configuration value of exactly "*" lets the check continue.
				if (!"*".Equals(useOauth))
					return false;
				int OAuthMode = getCurrentInt();
				Boolean ApplicationOAuth = false;
				if (OAuthMode == 0)
					ApplicationOAuth = false;
				else
					ApplicationOAuth = true;

				// A non-zero mode still yields false unless GetProcedureList finds a
				// "GetOAuthAccessToken" procedure, that is, unless k() on the list is not 0.
				if(ApplicationOAuth) {
					var GetOAuthAccessTokenProcedures = Connection.GetProcedureList(null, null, "GetOAuthAccessToken");
					if (GetOAuthAccessTokenProcedures.k() == 0) {
						ApplicationOAuth = false;
					}
				}
				return ApplicationOAuth;
			}
			finally {
				needToSetupOAuthSettings = false;
			}
		}

		/// <summary>
		/// Resolves the settings path from the OAuthSettingsLocation property. A leading %APPDATA%
		/// becomes SettingsParser.b(), and '/' becomes '\' when FileHandle.h() is "\".
		/// </summary>
		private void loadOAuthSettingsFromDisk() {
			oauthConfigFileLocation = determineOAuthSettingsLocation();

			if (oauthConfigFileLocation.StartsWith("%APPDATA%")) {
				oauthConfigFileLocation = oauthConfigFileLocation.Replace("%APPDATA%", SettingsParser.b());
			}
			if (oauthConfigFileLocation.Contains("/") && FileHandle.h() == "\\") {
				oauthConfigFileLocation = oauthConfigFileLocation.Replace("/", "\\");
			}
			// An empty location skips all file work. oauthConfigFileLocation stays empty, and
			// AcquireAccessToken then calls GetAccessSettings without a lock file.
			if (oauthConfigFileLocation.Length > 0) {
				String oAuthConfigFile = oauthConfigFileLocation;
				bool OAuthSettingsFileDeletable = false;
				// For the default path under SettingsParser.b(), a file named OAuthSettings.txt
				// under SettingsParser.C() is read instead when G() is false on the default. The
				// field keeps the default path, so later writes go to the default path. The
				// fallback file is passed to j() after reading.
				if (oauthConfigFileLocation.Equals(SettingsParser.b() + "\\EvdeFen\\SharePoint Data Provider\\OAuthSettings.txt")) {
					FileHandle oAuthSettingsFile = new FileHandle(oauthConfigFileLocation);
					if (!oAuthSettingsFile.G()) { //Default location, try to load in other locations, if they exist.
						FileHandle locationOne = new FileHandle(StringUtil.R(SettingsParser.C(), "OAuthSettings.txt"));
						if (locationOne.G()) {
							oAuthConfigFile = StringUtil.R(SettingsParser.C(), "OAuthSettings.txt");
							OAuthSettingsFileDeletable = true;
						}
					}
				} else {
					FileHandle checkDirectory = new FileHandle(oauthConfigFileLocation);
					// When G() is true and k() is false on the location, the field is replaced by
					// StringUtil.R of it and "OAuthSettings.txt". The write path and the lock file
					// then use that combined path.
					if (checkDirectory.G() && !checkDirectory.k()) {
						oauthConfigFileLocation = StringUtil.R(oauthConfigFileLocation, "OAuthSettings.txt");
						oAuthConfigFile = oauthConfigFileLocation;
					}
				}
				FileHandle oAuthConfigFileObj = new FileHandle(oAuthConfigFile);
				if (oAuthConfigFileObj.G()) {
					StreamReader reader = null;
					try {
						reader = new StreamReader(oAuthConfigFile);
						String line;
						// Each trimmed line is split at its first '=', so "a=b=c" sets property
						// "a" to "b=c". Lines without '=' are skipped. Values from the file
						// overwrite any same-named connection property.
						while ((line = reader.ReadLine()) != null) {
							line = line.Trim();
							int firstSep = line.IndexOf("=");
							if (firstSep != -1) {
								String configName = line.Substring(0, firstSep);
								String configValue = line.Substring(firstSep + 1);

								Connection.SetRawConnectionProperty(configName, configValue);
							}
						}
					} catch (Exception e) {
						// When disableAllExceptions is true, read errors are dropped and whatever
						// lines were read before the error stay applied.
						if (!disableAllExceptions) {
							throw ErrorFactory2.S("OauthException", "An error was encountered when reading the OAuthSettings: [{0}]", new object[] { StringUtil.GetExceptionMessage(e) });
						}
					} finally {
						if (reader != null) {
							try {
								reader.Close();
							} catch (Exception) {
							}
						}
						if (OAuthSettingsFileDeletable) {
							try {
								oAuthConfigFileObj.j();
							} catch (Exception) {
							}
						}
					}
				}
			}
		}

/// <summary>
/// Writes the persisted token values in the same name=value line format that
/// loadOAuthSettingsFromDisk reads, so the next load restores them under their _persist_ names.
/// Runs only when StringUtil.kn is false for the location. Beforehand, X() of the path is given to
/// e() when G() is false for it, and an existing file is given to j().
/// </summary>
private void loadOAuthSettingsToDisk() {
if (!StringUtil.kn(oauthConfigFileLocation)) {
FileHandle oauthConfigFileOBJ = new FileHandle(oauthConfigFileLocation);
String oAuthConfigFileDirectory = oauthConfigFileOBJ.X();
FileHandle fileDirectoryOBJ = new FileHandle(oAuthConfigFileDirectory);
if (!fileDirectoryOBJ.G()) {
fileDirectoryOBJ.e();
}
if (oauthConfigFileOBJ.G()) {
oauthConfigFileOBJ.j();
}

try {
TextBuffer persistOAuthStream = new TextBuffer();
String newline = System.Environment.NewLine;

// Keys are written in a fixed order, and each one is written only when StringUtil.kn is false for
// its value.
if (!StringUtil.kn(this.GetConnectionProperty("_persist_token_timestamp"))) {
persistOAuthStream.fV("_persist_token_timestamp").fV("=").fV(this.GetConnectionProperty("_persist_token_timestamp")).fV(newline);
}
if (!StringUtil.kn(this.GetConnectionProperty("_persist_oauthexpiresin"))) {
persistOAuthStream.fV("_persist_oauthexpiresin").fV("=").fV(this.GetConnectionProperty("_persist_oauthexpiresin")).fV(newline);
}
if (!StringUtil.kn(this.GetConnectionProperty("_persist_oauthaccesstoken"))) {
persistOAuthStream.fV("_persist_oauthaccesstoken").fV("=").fV(this.GetConnectionProperty("_persist_oauthaccesstoken")).fV(newline);
}

if (!StringUtil.kn(this.GetConnectionProperty("_persist_oauthrefreshtoken"))) {
persistOAuthStream.fV("_persist_oauthrefreshtoken").fV("=").fV(this.GetConnectionProperty("_persist_oauthrefreshtoken")).fV(newline);
}

if (!StringUtil.kn(this.GetConnectionProperty("_persist_oauthaccesstokensecret"))) {
persistOAuthStream.fV("_persist_oauthaccesstokensecret").fV("=").fV(this.GetConnectionProperty("_persist_oauthaccesstokensecret")).fV(newline);
}

if (!StringUtil.kn(this.GetConnectionProperty("_persist_oauthserverurl"))) {
persistOAuthStream.fV("_persist_oauthserverurl").fV("=").fV(this.GetConnectionProperty("_persist_oauthserverurl")).fV(newline);
}
if (!StringUtil.kn(this.GetConnectionProperty("_persist_companyid"))) {
persistOAuthStream.fV("_persist_companyid").fV("=").fV(this.GetConnectionProperty("_persist_companyid")).fV(newline);
}
if (!StringUtil.kn(this.GetConnectionProperty("_persist_instance_url"))) {
persistOAuthStream.fV("_persist_instance_url").fV("=").fV(this.GetConnectionProperty("_persist_instance_url")).fV(newline);
}

// StringUtil.I receives the whole text and the target path in one call.
StringUtil.I(persistOAuthStream.ToString(), oauthConfigFileLocation);
} catch (Exception e) {
if (!disableAllExceptions) {
throw ErrorFactory2.S("OauthException", "An error was encountered when writing the OAuthSettings to disk: [{0}]", new object[] { StringUtil.GetExceptionMessage(e) });
}
}
}
}

		/// <summary>
		/// Returns at once when any XAuth-named property has a value. Otherwise the static
		/// connectionLock serialises acquisition across every instance in the process.
		/// Monitor.Enter and Exit in try/finally behave like a lock statement.
		/// </summary>
		public void AcquireAccessToken() {
			if (HasXAuthProperties())
				return;

			object obj = connectionLock;
			System.Threading.Monitor.Enter(obj);
			try {
				// The file is loaded even in mode 0, so file values reach the connection before
				// that early return.
				loadOAuthSettingsFromDisk();
				if (getCurrentInt() == 0)
					return;
				String oauthClientId = this.GetConnectionProperty("oauthclientid");
				String oauthClientSecret = this.GetConnectionProperty("oauthclientsecret");
				bool applicationSpecificOAuthTokenFound = !StringUtil.kn(this.GetConnectionProperty(""));
				bool embeddedOAuthTokenFound = AppConfig.ConfigReader.GetConfigAsBoolean(DbOptions.HasEmbeddedOAuthToken);
				// Client id and secret must both be non-empty unless the embedded-token option or
				// the application-specific flag is set. If neither holds, a non-empty
				// XAuthProperties configuration ends the call quietly; otherwise OauthException is
				// thrown.
				if (!(oauthClientId.Length > 0 && oauthClientSecret.Length > 0) && !embeddedOAuthTokenFound && !applicationSpecificOAuthTokenFound) {
					bool credentialsInDSN = CredentialsIncludedInDSN();
					if (credentialsInDSN) return;
					throw ErrorFactory2.S("OauthException", "'OAuthClientId' and 'OAuthClientSecret' are needed to initiate OAuth.", new object[0]);
				}
				AuthState validate = ValidateAccessToken();
				if (validate != AuthState.VALID) {
					// With a settings file, refreshing happens only after StringUtil.P yields a
					// non-empty lock handle, so concurrent users of the same file take turns.
					if (this.oauthConfigFileLocation.Length > 0) {
						string lockFile = StringUtil.P(null, oauthConfigFileLocation);
						try {
							long start = Clock.e();
							// Timeout is multiplied by 1000, the lease is floored at 1000, and the
							// interval is raised to at least the lease. For example, timeout 0
							// with no lease property gives an interval of 1000; timeout 60 gives
							// 60000.
							long lockObtainInterval = Connection.GetTimeout() * 1000;
							int lockObtainLeaseTimeSeconds = StringUtil.b(this.GetConnectionProperty("OAuthTokenLeaseTime"), 1000);
							if (lockObtainLeaseTimeSeconds < 1000)
								lockObtainLeaseTimeSeconds = 1000;
							if (lockObtainInterval < lockObtainLeaseTimeSeconds)
								lockObtainInterval = lockObtainLeaseTimeSeconds;

							// L is called on the ".lock" path up front when M reports it lower
							// than start minus the interval.
							if (StringUtil.M(oauthConfigFileLocation + ".lock") < (start - lockObtainInterval))
								StringUtil.L(oauthConfigFileLocation + ".lock");
							// P is retried after each 50 nap through StringUtil.V until it returns
							// a non-empty string. After the interval, the window restarts when M
							// of ".lock" is above start; otherwise L is called on it.
							while (lockFile.Equals("")) {
								StringUtil.V(THREAD_NAP, 50, true);

								if (Clock.e() > start + lockObtainInterval)
								{
									if (StringUtil.M(oauthConfigFileLocation + ".lock") > start)
										start = Clock.e();
									else
										StringUtil.L(oauthConfigFileLocation + ".lock");
								}
								lockFile = StringUtil.P(null, oauthConfigFileLocation);
							}

							// Reloading and revalidating after the lock is held picks up tokens
							// another holder wrote while this one waited.
							loadOAuthSettingsFromDisk();
							validate = ValidateAccessToken();
							// An expired or timestamp-less token causes a busy wait of the lease
							// length, measured with Clock.e(), before the refresh.
							if ((validate == AuthState.EXPIREDTOKEN || validate == AuthState.EMPTYEXPIRYORTIMESTAMP) && lockObtainLeaseTimeSeconds > 0) {
								long nowStart = Clock.e();
								while ((Clock.e() - nowStart) < lockObtainLeaseTimeSeconds) {
									StringUtil.V(THREAD_NAP, 50, true);
								}
							}
							if (validate != AuthState.VALID)
								GetAccessSettings(validate, applicationSpecificOAuthTokenFound);
						} finally {
							// The lock handle is always released through L, even when the refresh
							// throws.
							StringUtil.L(lockFile);
						}
					} else
						GetAccessSettings(validate, applicationSpecificOAuthTokenFound);
				}

				// Copies each non-empty persisted value to its live property name, so NextAccess
				// sees current tokens. The "instance" property comes from _persist_instance_url.
				String accessToken = GetTokenResult();
				if (accessToken.Length > 0) Connection.SetRawConnectionProperty("oauthaccesstoken", accessToken);
				String accessTokenSecret = this.GetConnectionProperty("_persist_oauthaccesstokensecret");
				if (accessTokenSecret.Length > 0) Connection.SetRawConnectionProperty("oauthaccesstokensecret", accessTokenSecret);
				String oauthServerUrl = this.GetConnectionProperty("_persist_oauthserverurl");
				if (oauthServerUrl.Length > 0) Connection.SetRawConnectionProperty("oauthserverurl", oauthServerUrl);
				String companyId = this.GetConnectionProperty("_persist_companyid");
				if (companyId.Length > 0) Connection.SetRawConnectionProperty("companyid", companyId);
				String instance_url = this.GetConnectionProperty("_persist_instance_url");
				if (instance_url.Length > 0) Connection.SetRawConnectionProperty("instance", instance_url);
			} finally {
				System.Threading.Monitor.Exit(obj);
			}
		}

		/// <summary>
		/// Picks a refresh or a full request from the state and mode. NULLACCESSTOKEN in mode 1
		/// requests. INVALID or EXPIREDTOKEN requests when the application flag is set, refreshes
		/// when a refresh token exists, and otherwise requests only in mode 1. NULLACCESSTOKEN in
		/// other modes, or EMPTYEXPIRYORTIMESTAMP, refreshes when a refresh token exists. Mode 2
		/// with an expired token and no refresh token sends nothing. The file is written in every
		/// case.
		/// </summary>
		private void GetAccessSettings(AuthState validate, bool applicationSpecificOAuthTokenFound) {
			int OAuthMode = getCurrentInt();
			// GetRefreshToken also copies a persisted refresh token into the live property.
			String refreshToken = GetRefreshToken();

			if (validate == AuthState.NULLACCESSTOKEN && OAuthMode == 1) {
				ValidatePromptAndReinitiate(applicationSpecificOAuthTokenFound);
			} else if (validate == AuthState.INVALID || validate == AuthState.EXPIREDTOKEN) {
				if (applicationSpecificOAuthTokenFound)
					ValidatePromptAndReinitiate(applicationSpecificOAuthTokenFound);
				else if (refreshToken.Length > 0)
					RefreshAccessToken();
				else if (OAuthMode == 1)
					ValidatePromptAndReinitiate(applicationSpecificOAuthTokenFound);
			} else if ((validate == AuthState.NULLACCESSTOKEN || validate == AuthState.EMPTYEXPIRYORTIMESTAMP) && refreshToken.Length > 0) {
				RefreshAccessToken();
			}

			loadOAuthSettingsToDisk();
		}

		private string determineOAuthSettingsLocation() {
			string oauthConfigFileLocation = GetConnectionProperty("OAuthSettingsLocation");
			return oauthConfigFileLocation;
		}

		/// <summary>
		/// The live token wins; the persisted one is read only when the live one is empty, and it
		/// is not copied back.
		/// </summary>
		private String GetTokenResult() {
			String tokenResult = GetConnectionProperty("oauthaccesstoken");
			if (tokenResult.Length == 0) tokenResult = GetConnectionProperty("_persist_oauthaccesstoken");
			return tokenResult;
		}

		private String GetOAuthExpiresIn() {
			String expiresin = GetConnectionProperty("expiresin");
			// An empty live value is filled from the persisted one and stored, so later reads, and
			// the "1" forced by retries, take the live property.
			if (expiresin.Length == 0) {
				expiresin = GetConnectionProperty("_persist_oauthexpiresin");
				Connection.SetRawConnectionProperty("expiresin", expiresin);
			}
			return expiresin;
		}

		private String GetRefreshToken() {
			String refreshToken = GetConnectionProperty("oauthrefreshtoken");
			if (refreshToken.Length == 0) {
				refreshToken = GetConnectionProperty("_persist_oauthrefreshtoken");
				Connection.SetRawConnectionProperty("oauthrefreshtoken", refreshToken);
			}
			return refreshToken;
		}

		/// <summary>
		/// Maps initiateoauth to a mode number. An empty value or "OFF" gives 0, "GETANDREFRESH"
		/// gives 1 and "REFRESH" gives 2. Any other value gives 1 when SettingsParser.u accepts it
		/// and 0 otherwise. The numbers match AuthModeValues.
		/// </summary>
		private int getCurrentInt() {
			String initiateOAuth = GetConnectionProperty("initiateoauth");
			if (StringUtil.kn(initiateOAuth) || StringHelper.Compare2(initiateOAuth, "OFF")) {
				return 0;
			} else if (StringHelper.Compare2(initiateOAuth, "GETANDREFRESH")) {
				return 1;
			} else if (StringHelper.Compare2(initiateOAuth, "REFRESH")) {
				return 2;
			} else if (SettingsParser.u(initiateOAuth)) {
				return 1;
			} else {
				return 0;
			}
		}

		private String GetConnectionProperty(String strToRetrieve) {
			var connCreds = Connection.GetConnectionProperty(strToRetrieve);
			// Null properties become "", so callers can test Length without null checks.
			return connCreds == null ? "" : connCreds;
		}

		/// <summary>
		/// Looks only at whether the XAuthProperties configuration has a value, not at whether the
		/// named properties are set; HasXAuthProperties checks those.
		/// </summary>
		private bool CredentialsIncludedInDSN() {
			string XAuthPropValue = AppConfig.ConfigReader.GetConfigAsString(DbOptions.XAuthProperties);
			if (!StringUtil.kn(XAuthPropValue))
				return true;
			return false;
		}

		private bool HasXAuthProperties() {
			string XAuthPropValue = AppConfig.ConfigReader.GetConfigAsString(DbOptions.XAuthProperties);
			if (!StringUtil.kn(XAuthPropValue)) {
				// Each name that StringUtil.b returns from the configured value, with ',' as
				// separator, is looked up; the first non-empty property returns true.
				String[] XAuthPropNames = StringUtil.b(XAuthPropValue, true, ',');
				for (int i = 0; i < XAuthPropNames.Length; i++) {
					string credPropName = XAuthPropNames[i];
					if (GetConnectionProperty(credPropName).Length > 0) {
						return true;
					}
				}
			}
			return false;
		}

		private void ValidatePromptAndReinitiate(bool applicationSpecificOAuthTokenFound) {
			bool checkPromptMode = Connection.GetBooleanProperty("CheckPromptMode", true);
			// Throws ConnectionException when CheckPromptMode (default true) is on, P() of the
			// connection string builder is 0 and the application flag is off; otherwise a full
			// token request follows.
			if ( checkPromptMode && Connection.GetConnectionStringBuilder().P() == 0 && !applicationSpecificOAuthTokenFound ) {
				throw ErrorFactory2.S("ConnectionException", "The driver requires a user prompt for OAuth authentication which is not allowed by this application. Please use the DSN manager to authenticate before using the driver in this application.", new object[0]);
			}
			RetrieveAccessToken(1);
		}

		private void RefreshAccessToken() {
			RetrieveAccessToken(0);
		}

		/// <summary>
		/// valType 1 runs the GetOAuthAccessToken script with authmode APP, and 0 runs the refresh
		/// script with the current refresh token. Only these two values are passed in this class.
		/// </summary>
		private void RetrieveAccessToken(int valType) {
			ValueMap args = new ValueMap();
			ItemList<IDataNode2> results = null;

			// The timestamp is stored before the request, so elapsed time in ValidateAccessToken
			// counts from request start.
			Connection.SetConnectionProperty("_persist_token_timestamp", Clock.e().ToString());
			switch (valType) {
				case 1:
					args.W((object) "authmode", (object) "APP");
					results = ExecuteRawRequest("GetOAuthAccessToken.mirorel", args, 0, AuthAction.CXN_EXECUTE);
					break;
				case 0:
					args.W((object) "oauthrefreshtoken", (object) GetRefreshToken());
					results = ExecuteRawRequest("RefreshOAuthAccessToken.mirorel", args, 0, AuthAction.CXN_EXECUTE);
					break;
			}

			// When results.e() is above zero, fields are read from the node at cf(0). Each
			// non-empty field is stored under both its live name and its _persist_ name, so it
			// reaches both the connection and the next file write.
			if (results.e() > 0) {
				IDataNode2 result = results.cf(0);
				String tokenResult = result.FindText("oauthaccesstoken");
				if (!StringUtil.kn(tokenResult)) {
					Connection.SetRawConnectionProperty("oauthaccesstoken", tokenResult);
					Connection.SetRawConnectionProperty("_persist_oauthaccesstoken", tokenResult);
				}
				tokenResult = result.FindText("oauthaccesstokensecret");
				if (!StringUtil.kn(tokenResult)) {
					Connection.SetRawConnectionProperty("oauthaccesstokensecret", tokenResult);
					Connection.SetRawConnectionProperty("_persist_oauthaccesstokensecret", tokenResult);
				}
				tokenResult = result.FindText("oauthrefreshtoken");
				if (!StringUtil.kn(tokenResult)) {
					Connection.SetRawConnectionProperty("oauthrefreshtoken", tokenResult);
					Connection.SetRawConnectionProperty("_persist_oauthrefreshtoken", tokenResult);
				}
				tokenResult = result.FindText("expiresin");
				if (!StringUtil.kn(tokenResult)) {
					Connection.SetRawConnectionProperty("expiresin", tokenResult);
					Connection.SetRawConnectionProperty("_persist_oauthexpiresin", tokenResult);
				}
				tokenResult = result.FindText("companyid");
				if (!StringUtil.kn(tokenResult)) {
					Connection.SetRawConnectionProperty("companyid", tokenResult);
					Connection.SetRawConnectionProperty("_persist_companyid", tokenResult);
				}
				tokenResult = result.FindText("instance");
				if (!StringUtil.kn(tokenResult)) {
					Connection.SetRawConnectionProperty("instance", tokenResult);
					Connection.SetRawConnectionProperty("_persist_instance_url", tokenResult);
				}
			}
		}

		/// <summary>
		/// Checks run in this order: no token gives NULLACCESSTOKEN; a missing expiry or timestamp
		/// gives EMPTYEXPIRYORTIMESTAMP; expiry -1 gives VALID. long.Parse throws FormatException
		/// on non-numeric text.
		/// </summary>
		private AuthState ValidateAccessToken() {
			if (GetTokenResult().Length == 0) {
				return AuthState.NULLACCESSTOKEN;
			} else {
				String expiresInStr = GetOAuthExpiresIn();
				String timestamp = GetConnectionProperty("_persist_token_timestamp");
				if (expiresInStr.Length == 0 || timestamp.Length == 0) {
					return AuthState.EMPTYEXPIRYORTIMESTAMP;
				}
				long expiresIn = long.Parse(expiresInStr);
				if (expiresIn == -1) {
					return AuthState.VALID; //does not ever expire
				}
				long tokenTimestamp = long.Parse(timestamp);
				long currentTime = Clock.e();

				long currentExpiresIn = currentTime - tokenTimestamp;
				long expiresInMillis = expiresIn * 1000;

				// With expiresin 3600, the limit is 3,600,000. Elapsed up to 3,240,000 is VALID,
				// from there to 3,600,999 is EXPIREDTOKEN, and 3,601,000 or more is INVALID.
				if (currentExpiresIn > expiresInMillis * 0.9) {
					if (currentExpiresIn >= expiresInMillis + (1 * 1000))
						return AuthState.INVALID;
					else
						return AuthState.EXPIREDTOKEN;
				} else
					return AuthState.VALID;
			}
		}

		/// <summary>
		/// Passed with 50 to StringUtil.V at each wait step of the lock and lease loops.
		/// </summary>
		private static object THREAD_NAP = new object();
		/// <summary>
		/// Static, so one acquisition at a time across all instances in the process.
		/// </summary>
		private static object connectionLock = new object();

		/// <summary>
		/// True only while NeedToGetAccessToken runs; it blocks re-entry.
		/// </summary>
		private bool needToSetupOAuthSettings;
		/// <summary>
		/// Set by loadOAuthSettingsFromDisk, then used for writing and for the lock file.
		/// </summary>
		private string oauthConfigFileLocation;
		/// <summary>
		/// When true, settings read and write errors are dropped instead of thrown as
		/// OauthException.
		/// </summary>
		private bool disableAllExceptions;

/// <summary>
/// States returned by ValidateAccessToken and consumed by AcquireAccessToken and GetAccessSettings.
/// </summary>
public enum AuthState {
VALID = 0,
INVALID = 1,
EXPIREDTOKEN = 2,
EMPTYEXPIRYORTIMESTAMP = 3,
NULLACCESSTOKEN = 4
};

	}

	internal class ColumnNameComparer : ColumnGroup<IDataNode2> {
		/// <summary>
		/// Orders nodes by COLUMN_NAME using string.CompareTo. If either node is null, the result
		/// is 0, and a DataException leaves the result as computed so far.
		/// </summary>
		public override int Compare(IDataNode2 a, IDataNode2 b) {
			String[] uniqueColumns = { "COLUMN_NAME" };
			int result = 0;

			if ((a != null) && (b != null)) {
				try {
					for (int i = 0; i < uniqueColumns.Length; ++i) {
						String key1 = a.FindText(uniqueColumns[i]);
						String key2 = b.FindText(uniqueColumns[i]);
						result = key1.CompareTo(key2);
						if (result != 0) {
							break;
						}
					}
				} catch (DataException) {
					// Ignore group key on error
				}
			}
			return result;
		}

		/// <summary>
		/// A DataException yields the key "", so such nodes share one group.
		/// </summary>
		protected internal override string GetKey(IDataNode2 result) {
			try {
				return result.FindText("COLUMN_NAME");
			} catch (DataException) {
				return "";
			}
		}
	}

	/// <summary>
	/// Static constants with the same numbers getCurrentInt returns for each initiateoauth mode.
	/// </summary>
	internal sealed class AuthModeValues : AuthModeBase {
		internal static int OFF;
		internal static int GETANDREFRESH;
		internal static int REFRESH;

		static AuthModeValues() {
			OFF = 0;
			GETANDREFRESH = 1;
			REFRESH = 2;
		}
	}
    #pragma warning restore 1591
}

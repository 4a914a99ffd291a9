using System;
using System.IO;
using System.Text;
namespace FacebookConnector {
	internal partial class OAuthConnection2 : QueryExecutorBase, EvdeFen.Sql.INextPageWatcher
	{
		/// <summary>
		/// The overrides below share a pattern: EnsureSessionFor runs first, then the inner call.
		/// On AuthExpiredException, if SessionHelper.F holds, credentialsexpiresin is passed to the
		/// connection as "1" and the method re-enters itself; otherwise the exception propagates.
		/// ShouldSyncCredentials uses the same F check, so each re-entry syncs credentials before
		/// retrying.
		/// </summary>
		public override  bool GetAutoCommit() {
			EnsureSessionFor( AuthLevel.GET) ;
			 bool r;
			 try {
				if ( innerConnection != null) {
					r = innerConnection.GetAutoCommit();
					return r;
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					return GetAutoCommit();
				}
				throw;
			}
			// Without an inner connection, autocommit is reported as on.
			return true;
		} /* GetAutoCommit() */

		public override  void SetAutoCommit( bool v) {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					innerConnection.SetAutoCommit( v);
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					SetAutoCommit( v);
				} else {
					throw;
				}
			}
		} /* SetAutoCommit() */

		public override  void BeginTransaction() {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					innerConnection.BeginTransaction();
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					BeginTransaction();
				} else {
					throw;
				}
			}
		} /* BeginTransaction() */

		public override  void CommitTransaction() {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					innerConnection.CommitTransaction();
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					CommitTransaction();
				} else {
					throw;
				}
			}
		} /* CommitTransaction() */

		public override  void RollbackTransaction() {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					innerConnection.RollbackTransaction();
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					RollbackTransaction();
				} else {
					throw;
				}
			}
		} /* RollbackTransaction() */

		public override  int GetIsolationLevel() {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					return innerConnection.GetIsolationLevel();
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					return GetIsolationLevel();
				}
				throw;
			}
			// -1 is returned when there is no inner connection to ask.
			return -1;
		} /* GetIsolationLevel() */

		public override  void SetIsolationLevel( int isolationLevel) {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					innerConnection.SetIsolationLevel( isolationLevel);
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					SetIsolationLevel( isolationLevel);
				} else {
					throw;
				}
			}
		} /* SetIsolationLevel() */

		public override  void Reset() {
		} /* Reset() */

		/// <summary>
		/// Unlike the table-level metadata calls, catalogs and schemas have no expired-token retry.
		/// </summary>
		public override  EvdeFen.Sql.CatalogInfo[] GetCatalogs() {
			EnsureSessionFor( AuthLevel.GET) ;
			if ( innerConnection != null) {
				return innerConnection.GetCatalogs();
			} else {
				return new EvdeFen.Sql.CatalogInfo[0];
			}
		} /* GetCatalogs() */

		public override  EvdeFen.Sql.SchemaInfo[] GetSchemas( string catalog) {
			EnsureSessionFor( AuthLevel.GET) ;
			if ( innerConnection != null) {
				return innerConnection.GetSchemas( catalog);
			} else {
				return new EvdeFen.Sql.SchemaInfo[0];
			}
		} /* GetSchemas() */

		public override  EvdeFen.Sql.TableInfo[] GetTables( string catalogName, string schemaName, string tableName) {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					return innerConnection.GetTables( catalogName, schemaName, tableName);
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					return GetTables( catalogName, schemaName, tableName);
				}
				throw;
			}
			return new EvdeFen.Sql.TableInfo[0];
		} /* GetTables() */

		public override  EvdeFen.Sql.TableInfo[] GetViews( string catalogName, string schemaName, string viewName) {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					return innerConnection.GetViews( catalogName, schemaName, viewName);
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					return GetViews( catalogName, schemaName, viewName);
				}
				throw;
			}
			return new EvdeFen.Sql.TableInfo[0];
		} /* GetViews() */

		public override  EvdeFen.Sql.ColumnInfo[] GetColumns( string catalogName, string schemaName, string tableName) {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					return innerConnection.GetColumns( catalogName, schemaName, tableName);
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E("credentialsexpiresin", "1");
					return GetColumns( catalogName, schemaName, tableName);
				}
				throw;
			}
			return new EvdeFen.Sql.ColumnInfo[0];
		} /* GetColumns() */

		public override  EvdeFen.Sql.IndexInfo[] GetIndexes( string catalogName, string schemaName, string tableName) {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					return innerConnection.GetIndexes( catalogName, schemaName, tableName);
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					return GetIndexes( catalogName, schemaName, tableName);
				}
				throw;
			}
			return new EvdeFen.Sql.IndexInfo[0];
		} /* GetIndexes() */

		public override  EvdeFen.Sql.SpInfo[] GetProcedures( string catalogName, string schemaName, string procName) {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					return innerConnection.GetProcedures( catalogName, schemaName, procName);
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					return GetProcedures( catalogName, schemaName, procName);
				}
				throw;
			}
			return new EvdeFen.Sql.SpInfo[0];
		} /* GetProcedures() */
	
		public override  EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters( string catalogName, string schemaName, string procName) {
			EnsureSessionFor( AuthLevel.GET) ;
			 try {
				if ( innerConnection != null) {
					return innerConnection.GetProcedureParameters( catalogName, schemaName, procName);
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					return GetProcedureParameters( catalogName, schemaName, procName);
				}
				throw;
			}
			return new EvdeFen.Sql.SpParameterInfo[0];
		} /* GetProcedureParameters() */
	
		/// <summary>
		/// Queries require AuthLevel.QUERY. The result registers this object as its next-page
		/// watcher, so OnNextPage can re-sync credentials while paging.
		/// </summary>
		public override  EvdeFen.Sql.IResultSet ExecuteQuery( EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection queryParameters, int timeoutSecs) {
			EnsureSessionFor( AuthLevel.QUERY) ;
			EvdeFen.Sql.IResultSet result;
			 try {
				if ( innerConnection != null) {
					result = innerConnection.ExecuteQuery( query, queryParameters, timeoutSecs);
					result.AddNextPageWatcher( this);
					return result;
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					return ExecuteQuery( query, queryParameters, timeoutSecs);
				}
				throw;
			}
			// Null, not an empty result, when there is no inner connection.
			return null;
		} /* ExecuteQuery() */
	
		public override  void TestConnection() {
			EnsureSessionFor( AuthLevel.QUERY) ;
			 try {
				if ( innerConnection != null) {
					innerConnection.TestConnection();
				}
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E( "credentialsexpiresin", "1");
					TestConnection();
				} else {
					throw;
				}
			}
		} /* TestConnection() */
	
		/// <summary>
		/// Connect syncs only when ShouldSyncCredentials holds, through GetOrCreateSchema rather
		/// than EnsureSessionFor.
		/// </summary>
		public override  void Connect() {
			this.GetOrCreateSchema() ;
			 try {
				if ( innerConnection != null)
					innerConnection.Connect();
			} catch ( AuthExpiredException) {
				if ( SessionHelper.F( this.Connection)) {
					this.Connection.E("credentialsexpiresin", "1");
					Connect();
				} else {
					throw;
				}
			}
		} /* Connect() */

		public override  void Disconnect() {
			if ( innerConnection != null) {
				innerConnection.Disconnect();
			}
		} /* Disconnect() */

		public void GetOrCreateSchema() {
			if ( this.ShouldSyncCredentials()) {
				this.SyncCredentials() ;
			}
		} // GetOrCreateSchema

		/// <summary>
		/// After the base handling, credentials are synced again when SessionHelper.F holds, so a
		/// token that ages during paging is checked again.
		/// </summary>
		public override  void OnNextPage( object pageNextToken) {
			base.OnNextPage( pageNextToken);
			if ( SessionHelper.F( this.Connection)) {
				this.SyncCredentials() ;
			}
		} // OnNextPage

		public void OnPageEnd(EvdeFen.Sql.PageInfo n) {
		}

		/// <summary>
		/// AuthLevel.TEST forces a sync; other levels sync only when ShouldSyncCredentials holds.
		/// </summary>
		public void EnsureSessionFor( AuthLevel v) {
			if ( v == AuthLevel.TEST || this.ShouldSyncCredentials()) {
				this.SyncCredentials() ;
			}
		} // EnsureSessionFor

		private bool ShouldSyncCredentials() {
			 bool r=SessionHelper.F(this.Connection);
			return r;
		} // ShouldSyncCredentials

		/// <summary>
		/// Each stored name/value pair is passed to Connection.E. Memory locations are read from
		/// the static settingsCache. File locations are read line by line as name=value, after
		/// optional decryption of the whole file. The location is stored in credentialsFilePath,
		/// which SaveCredentials reuses.
		/// </summary>
		private void LoadCredentials() {
			credentialsFilePath=GetCredentialsFileLocation();
			if ( IsMemoryLocation(credentialsFilePath)) {
				string f=settingsCache.H(credentialsFilePath); // Look in-memory cache for a OAuthSettingsFile
				if(!Strings.IsNullOrEmpty(f)) {
					SqlParserCache<string, string> h = ParseKeyValueLines(f);
					KeyCursor i = h.M();
					while(i.wD()) {
						string g = (string)i.wf();
						this.Connection.E( g, h.H(g));
					}
				}
			} else {
				credentialsFilePath = Strings.Dv( credentialsFilePath);
				if (credentialsFilePath.Length>0)
				{
					string l = credentialsFilePath;
					ContentLengthParser n = new ContentLengthParser(l);
					EncryptionProvider w=null;
					if (n.E()){
						System.IO.TextReader d = null;
						try {
							d = new System.IO.StreamReader(l);
							string s=d.ReadLine();
							if(!Strings.IsNullOrEmpty(s)) {
								// The first line's header picks the provider. CreateEncryption
								// returns null when OAuthEncryptKey is empty, which leaves w null
								// even for an encrypted header.
								if(s.StartsWith("encrypted:AES256:")) {
									w=CreateEncryption("AES256");
								} else 	if(s.StartsWith("encrypted:AES256PK:")) {
									w=CreateEncryption("AES256PK");
								} else 	if(s.StartsWith("encrypted:AES256PKNEW:")) {
									w=CreateEncryption("AES256PKNEW");
								}
								if ( w!=null) {
									System.Text.StringBuilder o = new System.Text.StringBuilder();
									// The header line and all following lines are joined without
									// separators into one ciphertext string, and the file reader
									// is closed before decryption.
									do {
										o.Append(s);
									} while((s=d.ReadLine())!=null);
									try {
										d.Close();
										d=null;
									} catch(System.Exception) {}
									// After "encrypted:" is dropped, the text starts with the
									// header's own name, e.g. "AES256PKNEW:..." for an AES256PKNEW
									// file.
									s = o.ToString().Substring("encrypted:".Length);

									// Check if we can find a key Id before the colon
									int cidx = s.IndexOf(":");
									// The segment before the first colon is removed only when it
									// equals w.hv(), the same value SaveCredentials writes after
									// "encrypted:"; otherwise the whole remainder goes to eZ.
									if (cidx > -1) {
										string keyId = s.Substring(0, cidx);
										if (string.Equals(keyId, w.hv())) { // Only skip the key if it matches
											// Skip past the colon, we've used the name and know how to read
											s = s.Substring(cidx + 1);
										}
									}

									string z = w.eZ( s);
									if ( !IsPersistedText( z)) 
										throw MessageFormatter.ti("CredentialFileException", "Can't decrypt the OAuthSettings file correctly, please specify the valid encryption key.", new object[0] );
									// From here the decrypted text, not the file, supplies the
									// lines.
									d= new System.IO.StringReader(z);
									s=d.ReadLine();
								} else {
									// Without a provider, the DD check on the "encrypted:" marker
									// raises the same decrypt error.
									if(Strings.DD(s, "encrypted:", true)) {
										throw MessageFormatter.ti("CredentialFileException", "Can't decrypt the OAuthSettings file correctly, please specify the valid encryption key.", new object[0] );
									}
								}
							}
							// Each line is trimmed and split at its first '=', so values may
							// contain '='; lines without '=' are skipped.
							while(s!=null) {
								string u=s.Trim();
								int r=u.IndexOf("=");
								if(r!=(-1)) {
									string g = StringHelper.u(u, 0, r);
									string h = StringHelper.V(u, r+1);
									this.Connection.E( g, h);
								}
								s=d.ReadLine();
							}
						} catch(System.Exception m) {
							if(this.isLoggingEnabled) throw MessageFormatter.y("CredentialFileException", "An error was encountered when reading the credentials file: [{0}]", m, new object[]{Strings.LT(m)});
						} finally {
							// w.he() runs whenever a provider was created, even after a failure.
							if ( w!=null) w.he();
							if ( d!=null) {
								try {
									d.Close();
								} catch(System.Exception) {}
							}
						}
					}
				}
			}
		} // LoadCredentials

		/// <summary>
		/// Nothing is written when no location was loaded, since credentialsFilePath is set only by
		/// LoadCredentials.
		/// </summary>
		private void SaveCredentials() {
			if(Strings.IsNullOrEmpty(credentialsFilePath))
				return;
			if(IsMemoryLocation(credentialsFilePath)) {
				settingsCache.k(credentialsFilePath, SerializeCredentials());
			} else {
				ContentLengthParser n = new ContentLengthParser(credentialsFilePath);
				string j = n.q();
				ContentLengthParser k = new ContentLengthParser(j);
				if(!k.E()) {
					k.Ua();
				}
				if(n.E()) {
					n.T();
				}

				// When a key is set, files are always written with the AES256PKNEW provider as
				// "encrypted:" + hv() + ":" + ciphertext, the shape LoadCredentials parses.
				// Without OAuthEncryptKey the text is written plain.
				EncryptionProvider db=CreateEncryption("AES256PKNEW");
				try {
					string s = SerializeCredentials();
					if(db!=null) {
						s = "encrypted:"+db.hv()+":"+db.eY(s);
					}
					// An empty serialization, with no non-empty persisted property, writes
					// nothing.
					if(s.Length>0)
						Strings.S(s, credentialsFilePath);
				} catch(System.Exception e) {
					if(this.isLoggingEnabled) throw MessageFormatter.y("CredentialFileException", "An error was encountered when writing the credentials file to disk: [{0}]", e, new object[]{Strings.LT(e)});
				} finally {
					if ( db!=null) db.he();
				}
			}
		} // SaveCredentials

		/// <summary>
		/// Builds a key/value map, one entry per line split at the first '='. Only lines ending
		/// with Environment.NewLine are read: in "a=1" NL "b=2", b=2 is ignored.
		/// SerializeCredentials output avoids this by ending every entry with a newline.
		/// </summary>
		public static SqlParserCache<string, string> ParseKeyValueLines(string s)
		{
			string n=Environment.NewLine;
			SqlParserCache<string, string> h = new SqlParserCache<string, string>();
			int f=0;
			int i=0;
			while((i=s.IndexOf(n, f))!=-1) {
				string q=StringHelper.u( s, f, i).Trim();
				int d=q.IndexOf("=");
				if(d!=(-1)) {
					string g = StringHelper.u(q, 0, d);
					string j = StringHelper.V(q, d+1);
					h.k( g, j);
				}
				f=i+n.Length;
			}
			return h;
		} // ParseKeyValueLines

		/// <summary>
		/// Empty and pure ASCII text pass. Text with any character above 127 passes only if it
		/// contains "_persist_", so a decryption yielding high characters without persisted keys is
		/// rejected.
		/// </summary>
		public static bool IsPersistedText( string s) { // Try to determine if it's bad encryption
			if(Strings.IsNullOrEmpty(s))
				return true;
			bool d=false;
			for(int n=0; n<s.Length; n++) {
				if(s[n]>127) {
					d=true;
					break;
				}
			}
			if(d) {
				return (s.IndexOf("_persist_")>-1);
			}
			return true;
		} // IsPersistedText

		/// <summary>
		/// Emits key=value plus a newline for each persistedKeyMap key whose current property is
		/// non-empty; empty properties are left out and so are not reloaded later.
		/// </summary>
		private string SerializeCredentials() {
			StringBuilder p=new StringBuilder();
			string n=Environment.NewLine;
			KeyCursor i=persistedKeyMap.M();
			while(i.wD()) {
				var c=(string)i.wf();
				if(!Strings.IsNullOrEmpty(this.GetProperty( c)))
					p.Append( c).Append( "=").Append( this.GetProperty( c)).Append( n);
			}
			return p.ToString();
		} // SerializeCredentials

		/// <summary>
		/// Loads credentials and, when the token is not UNCHANGED, refreshes or requests one and
		/// saves it. The static sessionLock serializes this across all instances in the process.
		/// For file locations it waits on the .lock path, then reloads and recomputes the status,
		/// so a refresh already written to the file is seen.
		/// </summary>
		public void SyncCredentials() {
			lock(sessionLock) {
			LoadCredentials() ;
			 OAuthConnection2.TokenStatus v=GetTokenStatus() ;
			if(v!=TokenStatus.UNCHANGED) {
				if (!IsMemoryLocation(credentialsFilePath) && credentialsFilePath.Length > 0) { 
					string s=Strings.N((string)null, credentialsFilePath) ;
					 try {
						long f=Clock.CurrentMillis() ;
						// The lease l is the larger of ah()*1000 and n, where n is
						// CredentialFileLeaseTime (default 2000) raised to at least 2000. A
						// setting of 500 with ah() returning 1 gives n = 2000 and l = 2000.
						long l=this.Connection.ah()*1000 ;
						int n=Strings.xY(this.GetProperty("CredentialFileLeaseTime"), 2000) ;
						if(n<2000)
							n=2000 ;
						if(l<n)
							l=n ;
						if(Strings.A(credentialsFilePath+".lock")<f-l)
							Strings.T(credentialsFilePath+".lock") ;
						// Retries every 50 ms until N returns non-empty. Once more than l ms have
						// passed since f, f is reset when A for the .lock path exceeds f;
						// otherwise T is called on the .lock path.
						while(s.Equals("")) {
							Strings.q(fileLock, 50, true);
							if(Clock.CurrentMillis()>f+l) {
								if(Strings.A(credentialsFilePath+".lock")>f) {
									f=Clock.CurrentMillis() ;
								} else
									Strings.T(credentialsFilePath+".lock") ;
							}
							s=Strings.N((string)null, credentialsFilePath);
						}
						LoadCredentials() ;
						v=GetTokenStatus() ;
						// n is at least 2000 here, so for refreshable statuses the thread waits a
						// full n ms before acting.
						if((v==TokenStatus.REFRESHABLE || v==TokenStatus.NORESPONSEREFRESHABLE) && n>0) {
							long i=Clock.CurrentMillis() ;
							while(Clock.CurrentMillis()-i<n) {
								Strings.q(fileLock, 50, true);
							}
						}
						if(v!=TokenStatus.UNCHANGED) {
							this.ApplyTokenStatus( v) ;
						}
					} finally {
						// T runs on s even when loading or refreshing throws.
						Strings.T(s);
					}
				} else {
					// Memory and empty locations skip the lock path and apply the status directly.
					this.ApplyTokenStatus(v) ;
				} 
			}
			// Runs on every sync, changed or not. Each item DN returns for the token and ';' is
			// split at its first '=' and passed to the connection.
			string u=this.GetProperty("_persist_credentialstoken") ;
			if(u.Length>0) {
				string[] j = Strings.DN(u, true, ';');
				foreach(var item in j)
				{
					string k = StringHelper.u(item, 0, item.IndexOf('='));
					string n = StringHelper.V(item, item.IndexOf('=') + 1);
					this.Connection.E( k, n);
				}
			}
			}
		} // SyncCredentials

		/// <summary>
		/// REFRESHPROMPT requests a new token. REFRESHABLE and EXPIREDREFRESHABLE refresh when
		/// SessionHelper.C() yields a handler, and request a new token otherwise.
		/// NORESPONSEREFRESHABLE returns without saving, while every other status reaches
		/// SaveCredentials.
		/// </summary>
		private void ApplyTokenStatus(OAuthConnection2.TokenStatus v) {
			if(v==TokenStatus.REFRESHPROMPT) {
				RequestNewToken() ;
			} else if(v==TokenStatus.EXPIREDREFRESHABLE || v==TokenStatus.REFRESHABLE) {
				if(SessionHelper.C()!=null) {
					TryRefreshToken() ;
				} else {
					RequestNewToken() ;
				}
			} else if(v==TokenStatus.NORESPONSEREFRESHABLE) {
				return;
			}
			SaveCredentials() ;
		} // ApplyTokenStatus

		/// <summary>
		/// Any refresh failure is logged through tY and falls back to a full new-token request,
		/// whose own failures propagate.
		/// </summary>
		private void TryRefreshToken() {
			try {
				RefreshToken() ;
			} catch(System.Exception e) {
				this.Connection.tY( e, 1) ;
				this.Connection.tY( "Failed refreshing access token, attempting to get a new token.", 1) ;
				RequestNewToken() ;
			}
		} // TryRefreshToken

		private string GetCredentialsFileLocation() {
			var r=this.GetProperty("CredentialsFileLocation");
			return r;
		} // GetCredentialsFileLocation

		private string GetCredentialsToken() {
			var r=this.GetProperty("_persist_credentialstoken");
			return r;
		} // GetCredentialsToken

		/// <summary>
		/// Falls back to _persist_expiresin and passes it to the connection as
		/// credentialsexpiresin.
		/// </summary>
		private string GetExpiresIn() {
			var r=this.GetProperty("credentialsexpiresin");
			if(r.Length<=0) {
				r=this.GetProperty("_persist_expiresin");
				this.Connection.E("credentialsexpiresin", r);
			}
			return r;
		} // GetExpiresIn

		/// <summary>
		/// Missing properties become "" so callers can test Length instead of null.
		/// </summary>
		private string GetProperty( string s) {
			var r=this.Connection.GetConnectionProperty(s);
			r=r==null ? "" : r;return r;
		} // GetProperty

		private void RequestNewToken() {
			RequestToken(SessionHelper.b());
		} // RequestNewToken

		private void RefreshToken() {
			RequestToken(SessionHelper.C());
		} // RefreshToken

		private void RequestToken(IRequestHandler h) {
			ResultList<IParameterBag> v = null ;
			// The timestamp is recorded before the request, so GetTokenStatus measures token age
			// from the start of the request.
			this.Connection.SetConnectionProperty("_persist_credentials_timestamp", string.Concat(Clock.CurrentMillis()));
			v = ExecuteAndCollect( null, null, 0, h, new NameValueTable(), 0, AuthLevel.QUERY) ;
			if ( v.H()>0) {
				ApplyTokenResult( v.RK(0) );	// just use the first one, should only be 1
			}
		} // RequestToken

		/// <summary>
		/// For each persistedKeyMap entry, the response value under the mapped name i is passed to
		/// the connection under both the map key and i. For credentialstoken it is instead split
		/// into name=value pairs as in SyncCredentials. Empty values are skipped, keeping the
		/// earlier ones.
		/// </summary>
		private void ApplyTokenResult(IParameterBag h) {
			KeyCursor f=persistedKeyMap.M();
			while(f.wD()) {
				string o=(string)f.wf() ;
				string i=persistedKeyMap.H(o) ;
				string v = h.wf(i) ;
				if(!Strings.IsNullOrEmpty(v)) {
					this.Connection.E(o, v) ;
					if(!"credentialstoken".Equals(i)) {
						this.Connection.E(i, v);
					} else {
						string[] j = Strings.DN(v, true, ';');
						foreach(var item in j)
						{
							string k = StringHelper.u(item, 0, item.IndexOf('='));
							string n = StringHelper.V(item, item.IndexOf('=') + 1);
							this.Connection.E(k, n);
						}
					}
				}
			}
		} // ApplyTokenResult

		/// <summary>
		/// An empty token means REFRESHPROMPT, and a missing expiry or timestamp means
		/// NORESPONSEREFRESHABLE; an expiry of -1 never expires. Otherwise a token is due once its
		/// age passes 90% of its lifetime or less than 10 s remain. It counts as expired once its
		/// age reaches the lifetime plus 2 s.
		/// </summary>
		private OAuthConnection2.TokenStatus GetTokenStatus() {
			if(GetCredentialsToken().Length<=0) {
				return TokenStatus.REFRESHPROMPT;
			}
			var r=GetExpiresIn();
			var s=this.GetProperty("_persist_credentials_timestamp");
			if(r.Length<=0 || s.Length<=0) {
				return TokenStatus.NORESPONSEREFRESHABLE;
			}
			// Non-numeric expiry or timestamp text makes long.Parse throw.
			long i=long.Parse(r);
			if(i==(-1)) {
				return TokenStatus.UNCHANGED;
			}
			long l=long.Parse(s);
			long n=Clock.CurrentMillis();
			long v=n-l;
			long f=i*1000;
			// With expiresin 3600, f = 3,600,000 ms: due after 3,240,000 ms and REFRESHABLE until
			// 3,602,000 ms. With 60 the 10 s rule wins, due after 50,000 ms. With "1", f - v <
			// 10000 for any age, so the token is always due, and expired from 3000 ms.
			if(v>f*0.9 || f-v<10000) {
				 if(v<(f+2000))
					return TokenStatus.REFRESHABLE;
				 else
					return TokenStatus.EXPIREDREFRESHABLE;
			}
			return TokenStatus.UNCHANGED;
		} // GetTokenStatus

		private bool IsMemoryLocation(string s) {
			var r=!Strings.IsNullOrEmpty(s) && (s.ToLower()).StartsWith("memory://");
			return r;
		} // IsMemoryLocation

		/// <summary>
		/// Null means no encryption: either OAuthEncryptKey is empty or C returned no provider for
		/// the name.
		/// </summary>
		private EncryptionProvider CreateEncryption(string s) {
			var k=this.GetProperty("OAuthEncryptKey");
			if( !Strings.IsNullOrEmpty(k)) {
				EncryptionProvider n = EncryptionProvider.C( s, k);
				if ( n!=null) {
					return n;
				}
			}
			return null;
		} // CreateEncryption

		#region static 
			static private object fileLock = new object();
			static private SqlParserCache<string, string> settingsCache=new SqlParserCache<string, string>();
			static private object sessionLock=new object();
		#endregion

	} /* OAuthConnection2 */
} /* EOF */

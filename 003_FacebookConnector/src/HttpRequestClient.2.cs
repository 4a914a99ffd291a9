/*
 * Sends HTTP requests through an HttpRequest session configured from ColumnInfo settings and turns
 * each reply into text, lowercase-keyed headers and cookies. A constructor given a key prefix and
 * suffix shares one session per "prefix:suffix" key through a static cache guarded by a lock, and
 * entries idle for more than 20 minutes count as expired. Get, Post and Delete set the URL, run
 * Send and return the decoded text. Send either builds and sends the request or, when a test
 * setting is present, replays a scripted response whose steps are tracked by a static counter
 * shared by all instances. Session events reach the nested ForwardingEventListener, which forwards
 * them to an optional caller listener, records status and cookies on the owner and keeps the cache
 * entry's idle timer fresh.
 */
using System;
using System.Collections.Generic;

namespace FacebookConnector {
	internal class HttpRequestClient {
		/// <summary>
		/// Static step index for scripted test sequences, shared by every instance;
		/// SendFromTestFile advances it and sets it back to 0 when the last step of a sequence is
		/// served.
		/// </summary>
		private static Int32 requestCount = 0;

		/// <summary>
		/// Static cache of shared sessions keyed "prefix:suffix"; the constructor,
		/// RemoveCachedConnections and CloseCachedConnection lock on this object while reading or
		/// changing it.
		/// </summary>
		private static ConnectionDictionary<String, HttpRequestClient.CachedConnection> connectionCache = new ConnectionDictionary<String, HttpRequestClient.CachedConnection>();

		/// <summary>
		/// Created in every constructor and handed to the session, so events land in this instance
		/// even when the session comes from the cache.
		/// </summary>
		private HttpRequestClient.ForwardingEventListener eventListener = null;

        private HttpRequest request = null;

        /// <summary>
        /// Optional caller listener; each event is passed to it before this class updates its own
        /// state.
        /// </summary>
        private IConnectionListener listener = null;
			
		private String url;

		/// <summary>
		/// Key of this instance's cache entry, or null for a private session and after
		/// ReleaseConnection.
		/// </summary>
		private String cacheKey = null;

		/// <summary>
		/// Cache entry wrapping the shared session; Touch restarts its idle timer on each session
		/// event.
		/// </summary>
		private HttpRequestClient.CachedConnection cachedConnection = null;

		/// <summary>
		/// Encodes request bodies and boundary text, and decodes responses when the server names no
		/// charset or the named one throws; ConfigureGeneral can replace it.
		/// </summary>
		private String charset = "utf-8";

		private String postData = null;

		/// <summary>
		/// When not null this array is used as the request body instead of postData.
		/// </summary>
		private byte[] postDataBytes = null;

		/// <summary>
		/// Picks the POST branch in Send: "querystring" sends the form as a GET query,
		/// "multipartformdata" builds a multipart body, and any other value posts the raw or
		/// URL-encoded body.
		/// </summary>
		private String postMode = "URL";

		private String responseText = null;

		private byte[] responseBytes = null;

		/// <summary>
		/// Bytes placed after the form parts when Send runs with the "upload" method.
		/// </summary>
		private byte[] uploadData = new byte[0];

		private byte[] extraData = new byte[0];

		/// <summary>
		/// Multipart boundary text, made once by CreateBoundary and then reused by later requests
		/// from the same instance.
		/// </summary>
		private String boundary = null;

		private byte[] boundaryBytes = null;

		/// <summary>
		/// Extra request headers from the header:name and header:value settings, sent together as
		/// one block in Send.
		/// </summary>
		private CaseInsensitiveMap requestHeaders = new CaseInsensitiveMap();

		/// <summary>
		/// Form fields that Send turns into a query string, a URL-encoded body or multipart parts.
		/// </summary>
		private CaseInsensitiveMap formParameters = new CaseInsensitiveMap();

		/// <summary>
		/// Passed to the session through mw before GET requests.
		/// </summary>
		private String queryData = "";

		private String logFile = null;

		/// <summary>
		/// Request and response bodies are written to the log only while this is 1 or more.
		/// </summary>
		private Int32 verbosity = 1;

		/// <summary>
		/// When true, the log gets a redaction note in place of the request body.
		/// </summary>
		private Boolean hideRequestInLog = false;

		private String connectionId = null;

		private String testConfig = null;

		private String sslCert = null;

		/// <summary>
		/// True only for instances built with a cache key, until ReleaseConnection clears it.
		/// </summary>
		private Boolean usesCachedConnection = false;

		private String statusDescription = "";

		private String httpVersion = "1.1";

		/// <summary>
		/// Set by OnError, OnStatus and OnVersionStatus; the NTLM log note compares it with 401.
		/// </summary>
		private Int32 statusCode = 0;

		/// <summary>
		/// Cookie values by name; once a name arrives twice, its value becomes an ElementList
		/// holding every occurrence.
		/// </summary>
		private CaseInsensitiveMap cookies = new CaseInsensitiveMap();

		/// <summary>
		/// Response headers with lowercase names, filled by Send or by a test script's
		/// ResponseHeaders range; Set-Cookie lines are not stored here.
		/// </summary>
		private CaseInsensitiveMap responseHeaders = new CaseInsensitiveMap();
		/// <summary>
		/// Last data passed to ReceiveFile, kept with its name and info.
		/// </summary>
		private byte[] receivedData = null;
		private String receivedName = "";
		private String receivedInfo = "";

		/// <summary>
		/// Builds a client with a private session and no configuration; ApplyDefaults only runs
		/// through ConfigureNew, so none of its settings are applied here.
		/// </summary>
		public HttpRequestClient() : this(null) {
		}

		public HttpRequestClient(ColumnInfo config) : this(config, null, null) {
		}

		public HttpRequestClient(ColumnInfo config, String keyPrefix, String keySuffix) {
			eventListener = new HttpRequestClient.ForwardingEventListener(this);
			String key = null;
			// A key is built only when keyPrefix fails the Df check and keySuffix is not null,
			// e.g. prefix "acct" and suffix "42" give "acct:42".
			Boolean flag = StringHelper.Df(keyPrefix) || keySuffix == null;
			if (!flag) {
				String format = "{0}:{1}";
				String[] args = new String[2];
				args[0] = keyPrefix;
				args[1] = keySuffix;
				key = StringHelper.Dr(format, args);
			}

			flag = !StringHelper.Df(key);
			// Without a key the session is private to this instance and, when a config is given,
			// fully set up by ConfigureNew.
			if (!flag) {
				usesCachedConnection = false;
				cacheKey = null;
				this.request = new HttpRequest(eventListener);
				flag = config == null;
				if (!flag) {
					this.ConfigureNew(config);
				}
			} else {
				usesCachedConnection = true;
				cacheKey = key;
				// Lookup and insert share one lock, so two clients built with the same key at the
				// same time end up sharing a single entry.
				lock (connectionCache) {
					flag = !connectionCache.ContainsKey(key);
					if (!flag) {
						// A reused session keeps what ConfigureNew gave it earlier, so only URL,
						// headers and general settings are applied again; Refresh restarts the
						// idle timer and the session is passed this instance's eventListener
						// through o.
						cachedConnection = connectionCache.t(key);
						cachedConnection.Refresh();
						this.request = cachedConnection.session;
						this.request.o(eventListener);
						flag = config == null;
						if (!flag) {
							this.ConfigureCached(config);
						}
					} else {
						// A new shared session gets KeepAlive=True and is fully configured before
						// it is stored, while the lock is still held, so other clients waiting on
						// the lock find it ready.
						this.request = new HttpRequest(eventListener);
						this.request.mq("KeepAlive=True");
						cachedConnection = new HttpRequestClient.CachedConnection(this.request);
						flag = config == null;
						if (!flag) {
							this.ConfigureNew(config);
						}

						connectionCache.o(key, cachedConnection);
					}
				}
			}
		}

		public String Get(String requestUrl) {
			// The URL passed here replaces any url setting; if Send throws, nothing is returned,
			// but GetResponse still holds whatever text was decoded before the error.
			url = requestUrl;
			this.Send("get");
			String result = GetResponse();
			return result;
		}

		public String Post(String requestUrl) {
			// What is actually sent depends on postMode and on postData, postDataBytes and
			// formParameters; see Send.
			url = requestUrl;
			this.Send("post");
			String result = GetResponse();
			return result;
		}

		public String Delete(String requestUrl) {
			// DELETE requests are sent without a body.
			url = requestUrl;
			this.Send("delete");
			String result = GetResponse();
			return result;
		}

		/// <summary>
		/// Close a socket connection.
		/// </summary>
		public void Disconnect() {
			// Closes only a shared session; a private session is left to Release, which disposes
			// it.
			ReleaseConnection();
		}

		public void Release() {
			// Errors from Disconnect are logged at level 2 when a log file is set and then
			// swallowed, so the session is still disposed; after this the request field is null
			// and no method that uses the session may be called.
			try {
				this.Disconnect();
			} catch (Exception ex) {
				Boolean noLog = StringHelper.Df(logFile);
				if (!noLog) {
					LogManager log = LogManager.D(logFile);
					int level = 2;
					String format = "Dispose Error: {0}";
					String[] args = new String[1];
					args[0] = StringHelper.Tm(ex);
					log.D(level, format, args);
				}
			}

			this.request.Dispose();
			this.request = null;
		}

		public String GetResponse() {
			// Null right after a real send starts, the decoded body once it completes, or the
			// scripted text in test mode.
			String result = responseText;
			return result;
		}

		public String GetContentType() {
			// Send stores header names lowercased, so this key matches any casing the server used;
			// a missing or non-string value gives null.
			Object value = responseHeaders.t("content-type");
			String result;
			Boolean notString = !(value is String);
			if (!notString) {
				result = (String)value;
			} else {
				result = null;
			}

			return result;
		}

		public Boolean IsOpen() {
			// True when the session's E() value is 1; OnAuthChallenge uses this check before
			// clearing headers and cookies.
			Boolean result = this.request.E() == 1;
			return result;
		}

		public void SetPostDataFile(String data) {
			this.postData = data;
			Boolean notFile = StringHelper.Df(data) || !data.StartsWith("file://");
			if (!notFile) {
				this.postData = StringHelper.E(StringOps.Substring(data, "file://".Length));
			}
		}

		public void SetFollowRedirects(Boolean follow) {
			// Passes 1 to ml to follow redirects and 0 otherwise; ApplyDefaults starts new
			// sessions at 1.
			Boolean flag = !follow;
			if (!flag) {
				this.request.ml(1);
			} else {
				this.request.ml(0);
			}
		}

		public void SetListener(IConnectionListener value) {
			listener = value;
		}

		public void SetAuthorization(String authorization) {
			// A value that fails the Df check is wrapped in double quotes, e.g.
			// "Authorization=\"Bearer x\""; otherwise "Authorization=" is passed with no value.
			Boolean empty = StringHelper.Df(authorization);
			if (!empty) {
				this.request.mq("Authorization=\"" + authorization + "\"");
			} else {
				this.request.mq("Authorization=");
			}
		}

        public void SetContentType(String contentType) {
			this.request.q(contentType);
		}

		public Boolean IsConnectedState() {
			// Reports whether this instance is tied to a cache entry, not whether a socket is
			// open.
			Boolean result = usesCachedConnection;
			return result;
		}

		/// <summary>
		/// Gets the charset from the Content-Type HTTP Header from the response.
		/// </summary>
		/// <returns>The charset that is found in the Content-Type HTTP header or an empty string if no 
		/// charset is found or no Content-Type header is found.</returns>
		public static String ParseCharset(String contentType) {
			String result = "";
			// Null and "" both return "" without splitting.
			Boolean empty = contentType == null || !(contentType != "");
			if (!empty) {
				// Each ';' part is trimmed and checked case-insensitively for a "charset" prefix,
				// and the first one splitting into exactly two pieces on '=' wins: "text/html;
				// charset=ISO-8859-1" yields "ISO-8859-1", while "charset=a=b" splits into three
				// pieces and is skipped.
				String[] parts = StringOps.Split(contentType, ";");
				for (int i = 0; i < parts.Length; i++) {
					String part = parts[i].Trim();
					Boolean notCharset = !part.ToLower().StartsWith("charset");
					if (!notCharset) {
						String[] pair = StringOps.Split(part, "=");
						Boolean invalid = !(pair.Length == 2);
						if (!invalid) {
							result = pair[1].Trim();
							break;
						}
					}
				}
			}

			return result;
		}

		public static void RemoveCachedConnections(String prefix) {
			List<String> keysToRemove = new List<String>();
			// Collects every key that starts with prefix plus ':' and also every expired entry
			// under any prefix; prefix "acct" matches "acct:1" but not "acct2:1".
			lock (connectionCache) {
				KeyEnumerator keys = connectionCache.i();
				String keyPrefix = prefix + ":";
				while (keys.Fu()) {
					String key = (String)keys.Fm();
					HttpRequestClient.CachedConnection connection = connectionCache.t(key);
					Boolean keep = !key.StartsWith(keyPrefix) && !connection.IsExpired();
					if (!keep) {
						keysToRemove.Add(key);
					}
				}
			}

			// Entries are closed after enumeration ends because CloseCachedConnection removes them
			// from the dictionary being walked and takes the lock itself.
			foreach (var removeKey in keysToRemove) {
				CloseCachedConnection(removeKey);
			}
		}

		public static void ResetRequestCount() {
			// Makes the next scripted request start again at the first step of its sequence.
			requestCount = 0;
		}

		private void SetUrl(ColumnInfo config) {
			url = config.FP("url");
			Boolean valid = url == null || url.ToLower().StartsWith("http://") || url.ToLower().StartsWith("https://");
			if (!valid) {
				throw ErrorFactory2.t("HttpException", "The url must begin with http:// or https://", new Object[0]);
			}
		}

		/// <summary>
		/// Maps the scheme name, ignoring case, to the X code: basic 0, digest 1, none 3, ntlm 4,
		/// negotiate 5; any other name leaves the session's current scheme. Kerberos SPN and token
		/// are passed quoted, and user and password go to mc and me only when each is set.
		/// </summary>
		private void ConfigureAuthentication(ColumnInfo config) {

			String user = config.FP("user");
			String password = config.FP("password");
			String authScheme = config.FP("");
			String kerberosSpn = config.FP("kerberosspn");
			String kerberosRealm = config.FP("kerberosrealm");
			String kerberosKdc = config.FP("kerberoskdc");
			String kerberosToken = config.FP("kerberostoken");
			Boolean flag = StringHelper.Df(authScheme);
			if (!flag) {
				flag = !StringOps.EqualsIgnoreCase(authScheme, "basic");
				if (!flag) {
					this.request.X(0);
				} else {
					flag = !StringOps.EqualsIgnoreCase(authScheme, "digest");
					if (!flag) {
						this.request.X(1);
					} else {
						flag = !StringOps.EqualsIgnoreCase(authScheme, "none");
						if (!flag) {
							this.request.X(3);
						} else {
							flag = !StringOps.EqualsIgnoreCase(authScheme, "ntlm");
							if (!flag) {
								this.request.X(4);
							} else {
								flag = !StringOps.EqualsIgnoreCase(authScheme, "negotiate");
								if (!flag) {
									this.request.X(5);
								}

							}
						}
					}
				}
			}

			flag = StringHelper.Df(kerberosSpn);
			if (!flag) {
				this.request.mq("KerberosSPN=\"" + kerberosSpn + "\"");
			}

			flag = StringHelper.Df(kerberosToken);
			if (!flag) {
				this.request.mq("KerberosToken=\"" + kerberosToken + "\"");
			}

			flag = StringHelper.Df(user);
			if (!flag) {
				this.request.mc(user);
			}

			flag = StringHelper.Df(password);
			if (!flag) {
				this.request.me(password);
			}
		}

		private void ConfigureInternal(ColumnInfo config) {
			// Each internalconfig entry is passed to mq verbatim in index order; the named
			// settings below are passed after all of them.
			Boolean flag = config.FY("internalconfig") <= 0;
			if (!flag) {
				int count = config.FY("internalconfig");
				for (int i = 0; i < count; i++) {
					this.request.mq(config.FH("internalconfig", i));
				}
			}

			String recordFile = config.FP("recordtofile");
			flag = StringHelper.Df(recordFile);
			if (!flag) {
				this.request.mq("RecordToFile=\"" + recordFile + "\"");
			}

			flag = !StringHelper.Dh(config.FP("UseManagedSecurityAPI"), false);
			if (!flag) {
				this.request.mq("UseManagedSecurityAPI=true");
			}

			// UsePlatformHTTP also passes KeepAlive=True, even on a session that is not cached.
			flag = !StringHelper.Dh(config.FP("UsePlatformHTTP"), false);
			if (!flag) {
				this.request.mq("UsePlatformHTTPClient=true");
				this.request.mq("KeepAlive=True");
			}

			flag = StringHelper.Df(config.FP("SSLEnabledProtocols"));
			if (!flag) {
				this.request.mq("SSLEnabledProtocols=" + config.FP("SSLEnabledProtocols"));
			}
		}

		private void ConfigureHeaders(ColumnInfo config) {
			// Nothing is added when there is no header:name, even if values exist; otherwise names
			// and values pair by index and their counts must match, so two names with one value
			// throws.
			Boolean flag = config.FY("header:name") <= 0;
			if (!flag) {
				int nameCount = config.FY("header:name");
				int valueCount = config.FY("header:value");
				flag = nameCount == valueCount;
				if (!flag) {
					throw new HttpClientException("Mismatch between header:name and header:value parameters");
				}

				for (int i = 0; i < nameCount; i++) {
					String name = config.FH("header:name", i);
					String value = config.FH("header:value", i);
					requestHeaders.y(name, value);
				}
			}
		}

		/// <summary>
		/// Applies either explicit proxy settings or auto discovery, never both: "true" for
		/// proxy_auto, ignoring case, wins over any configured proxy_server.
		/// </summary>
		private void ConfigureProxy(ColumnInfo config) {
			String proxyServer = null;

			String proxyAuto = "false"; // contains the value "false" or "true" if the Proxy is using auto discovery
			int proxyPort = -1;

			// User credential variables
			String proxyUser = null;
			String proxyPassword = null;
			String proxyAuthScheme = null;

			// Authorization (Authorization header)
			String proxyAuthToken = null;

			String proxySslType = "auto";

			proxyServer = config.FP("proxy_server");
			proxyAuto = config.FP("proxy_auto");
			// A missing proxy_auto becomes "false"; any given value is lowercased so "TRUE" also
			// selects auto discovery.
			Boolean flag = !StringHelper.Df(proxyAuto);
			if (!flag) {
				proxyAuto = "false";
			} else {
				proxyAuto = proxyAuto.ToLower();
			}

			flag = StringHelper.Df(proxyServer) || proxyAuto.Equals("true");
			if (!flag) {
				String sslType;
				// proxy_port goes through StringHelper.i with 0 as its fallback argument, and
				// proxy_ssltype keeps the "auto" default when absent.
				proxyPort = StringHelper.i(config.FP("proxy_port"), 0);
				proxyUser = config.FP("proxy_user");
				proxyPassword = config.FP("proxy_password");
				proxyAuthToken = config.FP("proxy_authtoken");
				proxyAuthScheme = config.FP("proxy_authscheme");
				sslType = config.FP("proxy_ssltype");
				flag = sslType == null;
				if (!flag) {
					proxySslType = sslType;
				}
			}

			flag = StringHelper.Df(proxyServer) || proxyAuto.Equals("true");
			if (!flag) {
				// Scheme names map to mo codes: basic 0, digest 1, proprietary 2, none 3, ntlm 4,
				// negotiate 5; unknown names pass nothing.
				this.request.D(proxyServer, proxyPort);
				flag = StringHelper.Df(proxyAuthScheme);
				if (!flag) {
					flag = !StringOps.EqualsIgnoreCase(proxyAuthScheme, "basic");
					if (!flag) {
						this.request.mo(0);
					} else {
						flag = !StringOps.EqualsIgnoreCase(proxyAuthScheme, "digest");
						if (!flag) {
							this.request.mo(1);
						} else {
							flag = !StringOps.EqualsIgnoreCase(proxyAuthScheme, "proprietary");
							if (!flag) {
								this.request.mo(2);
							} else {
								flag = !StringOps.EqualsIgnoreCase(proxyAuthScheme, "none");
								if (!flag) {
									this.request.mo(3);
								} else {
									flag = !StringOps.EqualsIgnoreCase(proxyAuthScheme, "ntlm");
									if (!flag) {
										this.request.mo(4);
									} else {
										flag = !StringOps.EqualsIgnoreCase(proxyAuthScheme, "negotiate");
										if (!flag) {
											this.request.mo(5);
										}

									}
								}
							}
						}
					}
				}

				flag = StringHelper.Df(proxyUser);
				if (!flag) {
					this.request.md(proxyUser);
				}

				flag = StringHelper.Df(proxyPassword);
				if (!flag) {
					this.request.mX(proxyPassword);
				}

				flag = StringHelper.Df(proxyAuthToken);
				if (!flag) {
					// The token is passed without quotes, unlike the Kerberos and Authorization
					// settings.
					this.request.mq("ProxyAuthorization=" + proxyAuthToken);
				}

				// SSL type maps to mI: auto 0, always 1, never 2, tunnel 3; an unknown value
				// passes nothing.
				flag = !StringOps.EqualsIgnoreCase(proxySslType, "auto");
				if (!flag) {
					this.request.mI(0);
				} else {
					flag = !StringOps.EqualsIgnoreCase(proxySslType, "always");
					if (!flag) {
						this.request.mI(1);
					} else {
						flag = !StringOps.EqualsIgnoreCase(proxySslType, "never");
						if (!flag) {
							this.request.mI(2);
						} else {
							flag = !StringOps.EqualsIgnoreCase(proxySslType, "tunnel");
							if (!flag) {
								this.request.mI(3);
							}
						}
					}
				}
			}

			flag = !proxyAuto.Equals("true");
			// In auto mode proxy read errors are switched off and mb receives true.
			if (!flag) {
				this.request.mq("RaiseProxyReadErrors=false");
				this.request.mb(true);
			}
		}

		private void ConfigureFirewall(ColumnInfo config) {
			String firewallServer = config.FP("firewall_server");
			// Runs only when firewall_server is set; firewall_port uses StringHelper.i with 0 as
			// fallback and firewall_type goes through DT with "".
			Boolean flag = StringHelper.Df(firewallServer);
			if (!flag) {
				int firewallPort = StringHelper.i(config.FP("firewall_port"), 0);
				String firewallUser = config.FP("firewall_user");
				String firewallPassword = config.FP("firewall_password");
				String firewallType = StringHelper.DT(config.FP("firewall_type"), "");
				this.request.N();
				this.request.A(firewallServer);
				this.request.N(firewallPort);
				flag = StringHelper.Df(firewallUser);
				// The password is passed only together with a user, and whenever a user is set.
				if (!flag) {
					this.request.Z(firewallUser);
					this.request.y(firewallPassword);
				}

				// Type maps to t: none 0, tunnel 1, socks4 2, socks5 3; any other value passes
				// nothing.
				flag = !StringOps.EqualsIgnoreCase(firewallType, "none");
				if (!flag) {
					this.request.t(0);
				} else {
					flag = !StringOps.EqualsIgnoreCase(firewallType, "tunnel");
					if (!flag) {
						this.request.t(1);
					} else {
						flag = !StringOps.EqualsIgnoreCase(firewallType, "socks4");
						if (!flag) {
							this.request.t(2);
						} else {
							flag = !StringOps.EqualsIgnoreCase(firewallType, "socks5");
							if (!flag) {
								this.request.t(3);
							}

						}
					}
				}
			}
		}

		private void ConfigureGeneral(ColumnInfo config) {
			String configCharset = config.FP("charset");
			Boolean flag = StringHelper.Df(configCharset);
			if (!flag) {
				charset = configCharset;
			}

			// logfile, hiderequestfromlogfile and connectionid are read only when verbosity is
			// set, so a log file with no verbosity setting produces no logging.
			flag = StringHelper.Df(config.FP("verbosity"));
			if (!flag) {
				logFile = config.FP("logfile");
				verbosity = StringHelper.i(config.FP("verbosity"), 1);
				hideRequestInLog = StringHelper.Dh(config.FP("hiderequestfromlogfile"), false);
				connectionId = config.FP("connectionid");
			}

			testConfig = config.FP("");
			sslCert = config.FP("sslcert");
			flag = StringHelper.Df(config.FP("localhost"));
			if (!flag) {
				this.request.mF(config.FP("localhost"));
			}

			// The client certificate is used only when SSLClientCert is set; the password defaults
			// to "" and the subject to "*", and a type for which sT returns -1 throws before
			// anything is passed to the session.
			flag = StringHelper.Df(config.FP("SSLClientCert"));
			if (!flag) {
				int certType = StringHelper.sT(config.FP("SSLClientCertType"));
				String cert = config.FP("SSLClientCert");
				String certPassword = StringHelper.Df(config.FP("SSLClientCertPassword")) ? "" : config.FP("SSLClientCertPassword");
				String certSubject = StringHelper.Df(config.FP("SSLClientCertSubject")) ? "*" : config.FP("SSLClientCertSubject");
				flag = !(certType == -1);
				if (!flag) {
					throw new HttpClientException("The OAuthJWTCertType value '" + config.FP("SSLClientCertType") + "' is invalid.");
				}

				this.request.p(certType, cert, certPassword, certSubject);
			}
		}

		/// <summary>
		/// Runs first in ConfigureNew so that later config-driven calls win; for instance, the 60
		/// passed to mJ here is replaced by the timeout setting, whose fallback is also 60.
		/// </summary>
		private void ApplyDefaults() {
			//input and Output Settings
			this.request.mq("SynchronizeEvents=false");
			this.request.mq("OutBufferSize=0x10100");
			this.request.mq("InBufferSize=0x10100");

			//Workflow Options
			this.request.mq("SSLIncludeCertChain=True");

			this.request.mq("UserAgent=CData Data Provider Engine - www.provider-engine.example - Accepts: gzip");

			this.request.mq("HTTPVersion=1.1");

			this.request.b(true);

			this.request.ml(1);

			this.request.mJ(60);
		}

		private void ConfigureNew(ColumnInfo config) {
			// Order matters: defaults, then URL and authentication, cookies, headers, timeout,
			// proxy, firewall, raw internal settings, and finally charset, logging and client
			// certificate.
			ApplyDefaults();
			this.SetUrl(config);
			ConfigureAuthentication(config);
			// Cookie names start at index 7, after the seven-character "cookie:" prefix, so
			// "cookie:session" sends a cookie named "session".
			String[] cookieKeys = config.FH("cookie:*");
			Boolean flag = cookieKeys == null;
			if (!flag) {
				for (int i = 0; i < cookieKeys.Length; i++) {
					String cookieKey = cookieKeys[i];
					this.request.h(StringOps.Substring(cookieKey, 7), config.FP(cookieKey));
				}
			}

			this.ConfigureHeaders(config);
			this.request.mJ(StringHelper.i(config.FP("timeout"), 60));
			ConfigureProxy(config);
			this.ConfigureFirewall(config);
			ConfigureInternal(config);
			this.ConfigureGeneral(config);
		}

		private void ConfigureCached(ColumnInfo config) {
			// Only settings kept on this instance are reapplied; authentication, proxy, firewall
			// and internal settings remain as the first client set them on the shared session.
			this.SetUrl(config);
			this.ConfigureHeaders(config);
			this.ConfigureGeneral(config);
		}

		private void Send(String method) {
			// When testConfig passes the non-Df check nothing goes over the network and
			// SendFromTestFile supplies the response.
			Boolean flag = StringHelper.Df(testConfig);
			if (!flag) {
				this.SendFromTestFile(method);
			} else {
				// Response state is cleared first so that an error during sending cannot leave a
				// previous reply in place.
				responseText = null;
				cookies = new CaseInsensitiveMap();
				responseHeaders = new CaseInsensitiveMap();
				this.request.mr(url);
				flag = !StringOps.EqualsIgnoreCase(method, "post");
				// A POST in querystring mode is rewritten as a GET with the form appended to the
				// URL, e.g. fields a=1 and b=2 give "url?a=1&b=2"; later branches then see method
				// "get".
				if (!flag) {
					String mode = postMode;
					flag = StringHelper.Df(mode) || !StringOps.EqualsIgnoreCase(mode, "querystring");
					if (!flag) {
						method = "get";
						this.request.mr(url + "?" + BuildQueryString(formParameters));
					}
				}

				// Each header becomes "Name: value" joined by \r\n and passed as one block; a
				// value for which Df holds is sent as a pair of double quotes.
				flag = requestHeaders == null || !(requestHeaders.b() > 0);
				if (!flag) {
					StringAppender headers = new StringAppender();
					KeyEnumerator keys = requestHeaders.C();
					while (keys.Fu()) {
						String name = (String)keys.Fm();
						String value = (String)requestHeaders.t(name);
						headers.Fg(name);
						headers.Fg(": ");
						flag = !StringHelper.Df(value);
						if (!flag) {
							headers.Fg("\"\"");
						} else {
							headers.Fg(value);
						}

						headers.Fg("\r\n");
					}

					this.request.mP(headers.ToString().Substring(0, headers.D() - 2));
				}

				// postDataBytes takes precedence; otherwise postData is encoded with the current
				// charset.
				byte[] body = postDataBytes;
				flag = !(body == null);
				if (!flag) {
					body = StringHelper.Dm(this.postData, charset);
				}

				flag = !StringOps.EqualsIgnoreCase(method, "patch");
				if (!flag) {
					this.request.mm("PATCH");
					this.request.mg(body);
				} else {
					flag = !StringOps.EqualsIgnoreCase(method, "put");
					if (!flag) {
						this.request.mm("PUT");
						this.request.mg(body);
					} else {
						flag = !StringOps.EqualsIgnoreCase(method, "post");
						if (!flag) {
							String mode = postMode;
							flag = !StringOps.EqualsIgnoreCase(mode, "querystring");
							if (!flag) {
								this.request.mr(url + "?" + BuildQueryString(formParameters));
								this.request.mm("GET");
							} else {
								// The body is built as "--boundary", then one part per form field
								// from BuildMultipartBody, then two trailing bytes of value 45;
								// Resize grows the array and CopyInto fills each new section at
								// its offset.
								flag = !StringOps.EqualsIgnoreCase(mode, "multipartformdata");
								if (!flag) {
									flag = !StringHelper.Df(boundary);
									if (!flag) {
										CreateBoundary();
									}

									this.request.mm("POST");
									this.request.q("multipart/form-data; boundary=\"" + boundary + "\"");
									body = new byte[0];
									Int32 length = boundaryBytes.Length;
									// Example: a 40-byte boundary and 120 bytes of form parts give
									// a body of 40 + 120 + 2 = 162 bytes.
									body = Resize(body, length); // make blank box of the right size
									CopyInto(boundaryBytes, body, 0);
									flag = formParameters == null || !(formParameters.b() > 0);
									if (!flag) {
										byte[] formBytes = StringHelper.Dm(this.BuildMultipartBody(formParameters), charset);
										length = body.Length;
										body = Resize(body, body.Length + formBytes.Length); // make blank box of the right size
										CopyInto(formBytes, body, length); // add in additional stuff
									}

									length = body.Length;
									body = Resize(body, length + 2);
									body[length] = 45;
									body[(length + 1)] = 45;
									this.request.mg(body);
								} else {
									// An empty body is replaced by the URL-encoded form fields,
									// and the form content type is set only when the session's
									// current content type passes the Df check, so a type chosen
									// through SetContentType is kept.
									this.request.mm("POST");
									flag = body != null && body.Length != 0;
									if (!flag) {
										body = StringHelper.Dm(BuildQueryString(formParameters), charset);
									}

									String contentType = this.request.C();
									flag = !StringHelper.Df(contentType);
									if (!flag) {
										this.request.q("application/x-www-form-urlencoded");
									}

									this.request.mg(body);
								}
							}
						} else {
							flag = !StringOps.EqualsIgnoreCase(method, "get");
							if (!flag) {
								// GET also carries queryData and whatever body was prepared above.
								this.request.mw(queryData);
								this.request.mm("GET");
								this.request.mg(body);
							} else {
								flag = !StringOps.EqualsIgnoreCase(method, "delete");
								if (!flag) {
									this.request.mm("DELETE");
								} else {
									// "upload" lays out the body like multipart POST but places
									// uploadData after the form parts and before the trailing
									// bytes.
									flag = !StringOps.EqualsIgnoreCase(method, "upload");
									if (!flag) {
										flag = !StringHelper.Df(boundary);
										if (!flag) {
											CreateBoundary();
										}

										this.request.mm("POST");
										this.request.q("multipart/form-data; boundary=\"" + boundary + "\"");
										byte[] uploadBody = new byte[0];
										Int32 length = boundaryBytes.Length;
										uploadBody = Resize(uploadBody, length); // make blank box of the right size
										CopyInto(boundaryBytes, uploadBody, 0);
										flag = formParameters == null || !(formParameters.b() > 0);
										if (!flag) {
											byte[] formBytes = StringHelper.Dm(this.BuildMultipartBody(formParameters), charset);
											length = uploadBody.Length;
											uploadBody = Resize(uploadBody, uploadBody.Length + formBytes.Length); // make blank box of the right size
											CopyInto(formBytes, uploadBody, length); // add in additional stuff
										}

										flag = uploadData == null || !(uploadData.Length > 0);
										if (!flag) {
											length = uploadBody.Length;
											uploadBody = Resize(uploadBody, uploadBody.Length + uploadData.Length);
											CopyInto(uploadData, uploadBody, length); // add in additional stuff
										}

										length = uploadBody.Length;
										uploadBody = Resize(uploadBody, length + 2);
										uploadBody[length] = 45;
										uploadBody[(length + 1)] = 45;
										this.request.mg(uploadBody);
									}
								}
							}
						}
					}
				}

				try {
					// Logging the request is optional; the method and the session's current URL
					// are written at level 2.
					this.request.mK(0);
					flag = StringHelper.Df(logFile);
					if (!flag) {
						LogManager requestLog = LogManager.D(logFile);
						int level = 2;
						String format = "[Request] {0} {1}";
						string[] logArgs = new String[2];
						logArgs[0] = method.ToUpper();
						logArgs[1] = this.request.i();
						requestLog.D(level, format, logArgs);
					}

					// GET, HEAD and PUT each have their own call; every other method, including
					// PATCH, POST, DELETE and upload, goes through mv with the URL held by the
					// session.
					flag = !StringOps.EqualsIgnoreCase(method, "get");
					if (!flag) {
						this.request.mt(this.request.i());
					} else {
						flag = !StringOps.EqualsIgnoreCase(method, "head");
						if (!flag) {
							this.request.mA(this.request.i());
						} else {
							flag = !StringOps.EqualsIgnoreCase(method, "put");
							if (!flag) {
								this.request.my(this.request.i());
							} else {
								this.request.mv(this.request.i());
							}
						}
					}

					responseBytes = this.request.q();
					// Header lines without ": " are skipped; names are lowercased, e.g.
					// "Content-Type: text/html" is stored under "content-type", which
					// GetContentType relies on.
					String[] headerLines = StringHelper.DO(this.request.y(), "\r\n");
					for (int i = 0; i < headerLines.Length; i++) {
						String line = headerLines[i];
						flag = line.IndexOf(": ") <= -1;
						if (!flag) {
							String value = StringOps.Substring(line, line.IndexOf(": ") + 2);
							line = StringOps.Substring(line, 0, line.IndexOf(": "));
							flag = StringOps.EqualsIgnoreCase(line, "Set-Cookie");
							if (!flag) {
								responseHeaders.y(line.ToLower(), value);
							}
						}
					}

					// The server's charset is tried first; if decoding with it throws, the
					// configured charset is used, and with no charset in the header the configured
					// one is used directly.
					String responseCharset = ParseCharset(this.GetContentType());
					flag = StringHelper.Df(responseCharset);
					if (!flag) {
						try {
							responseText = StringHelper.DE(responseBytes, responseCharset);
						} catch (Exception) {
							responseText = StringHelper.DE(responseBytes, charset);
						}
					} else {
						responseText = StringHelper.DE(responseBytes, charset);
					}
				} catch (Exception ex) {
					// The partial body is decoded before the error is wrapped, so GetResponse can
					// still show what the server returned.
					responseText = StringHelper.DE(this.request.q(), charset);
					throw new HttpClientException(ex);
				} finally {
					// Logging runs whether or not the send failed, with a summary at level 2 and
					// full request and response entries at level 3.
					flag = StringHelper.Df(logFile);
					if (!flag) {
						LogManager responseLog = LogManager.D(logFile);
						int level = 2;
						String format = "[Response] {0}, {1} Bytes Transferred";
						string[] logArgs = new String[2];
						logArgs[0] = this.request.R();
						logArgs[1] = this.request.mq("BytesTransferred");
						responseLog.D(level, format, logArgs);
						StringAppender entry = new StringAppender();
						flag = StringHelper.Df(connectionId);
						if (!flag) {
							entry.Fg("[Connection: ").Fg(connectionId).Fg("]\t");
						}

						entry.Fg("[Request]\r\n[HTTP Headers]\r\n");
						entry.Fg("HTTP Auth Scheme: ").Fg((Object)this.request.V());
						entry.Fg("\r\nUser: ").Fg(this.request.t());
						entry.Fg("\r\nPassword: ").Fg(StringHelper.f(this.request.W(), ".", "*")).Fg("\r\n");
						// The NTLM notes are added only when V() is 4 and both t() and W() pass
						// the Df check; the second note appears only after a 401 status.
						flag = this.request.V() != 4 || !StringHelper.Df(this.request.t()) || !StringHelper.Df(this.request.W());
						if (!flag) {
							entry.Fg("NTLM: User and password were not specified, using credentials from the credential cache.\r\n");
							flag = !(statusCode == 401);
							if (!flag) {
								entry.Fg("NTLM: The server requested authentication but credentials were not specified and none were found in credential cache.\r\n");
							}
						}

						// Sent headers go through RedactAuthorizationHeaders so credentials do not
						// reach the log.
						entry.Fg(RedactAuthorizationHeaders(this.request.mq("SentHeaders")));
						flag = verbosity < 1;
						if (!flag) {
							byte[] sent = this.request.b();
							flag = sent == null;
							if (!flag) {
								flag = !hideRequestInLog;
								if (!flag) {
									entry.Fg("Request may contain sensitive data and has been redacted.");
								} else {
									entry.Fg(StringHelper.Tc(sent));
								}
							}
						}

						entry.Fg("\r\n");
						LogManager.D(logFile).h(3, entry.ToString());
						// The same appender is reused for the response entry after N(0).
						entry.N(0);
						flag = StringHelper.Df(connectionId);
						if (!flag) {
							entry.Fg("[Connection: " + connectionId + "]\t");
						}

						entry.Fg("[Response]\r\n[HTTP Headers]\r\n").Fg(this.request.R()).Fg("\r\n").Fg(this.request.y());
						flag = verbosity < 1;
						if (!flag) {
							byte[] received = this.request.q();
							flag = received == null;
							if (!flag) {
								entry.Fg(StringHelper.Tc(received));
							}
						}

						LogManager.D(logFile).h(3, entry.ToString());
					}
				}
			}
		}

		/// <summary>
		/// Lines whose name before the first ':' is Authorization or Proxy-Authorization, ignoring
		/// case, become e.g. "Authorization: [redacted]"; other lines and lines starting with ':'
		/// are kept, and null or "" is returned unchanged.
		/// </summary>
		private static String RedactAuthorizationHeaders(String headers) {
			if (String.IsNullOrEmpty(headers)) {
				return headers;
			}

			String[] lines = headers.Split(new String[] { "\r\n" }, StringSplitOptions.None);
			for (int i = 0; i < lines.Length; i++) {
				int colon = lines[i].IndexOf(':');
				if (colon > 0) {
					String name = lines[i].Substring(0, colon).Trim();
					if (name.Equals("Authorization", StringComparison.OrdinalIgnoreCase) || name.Equals("Proxy-Authorization", StringComparison.OrdinalIgnoreCase)) {
						lines[i] = name + ": [redacted]";
					}
				}
			}

			return String.Join("\r\n", lines);
		}

		private void CreateBoundary() {
			// The current time in ticks makes the boundary differ between instances built at
			// different moments; boundaryBytes adds the "--" prefix used before each part.
			boundary = "####MelmeTro.IHttpService."
					+ Convert.ToString(System.DateTime.Now.Ticks)
					+ ".MelmeTro.IHttpService####";
			boundaryBytes = StringHelper.Dm("--" + boundary, charset);
		}

		/// <summary>
		/// This method will read one output file, per invocation. This is 
		/// useful when the output that needs to be validated involves a 
		/// response over multiple requests. This method will maintain the 
		/// state in terms of what pieces have been tested and what pieces 
		/// remain, and validate accordingly.
		/// </summary>
		private void SendFromTestFile(String method) {
			// The newline style is taken from the content itself, preferring "\r\n", then "\n";
			// with neither, no directive line is read and no ranges are set.
			String content = StringHelper.E(testConfig);
			String newline = "\r\n";
			Boolean flag = content.IndexOf("\r\n") > -1;
			if (!flag) {
				flag = content.IndexOf("\n") > -1;
				if (!flag) {
					newline = "";
				} else {
					newline = "\n";
				}
			}

			String requestType = "xml";
			Int32 headersStart = -1;
			Int32 headersEnd = -1;

			Int32 requestStart = -1;
			Int32 requestEnd = -1;

			Int32 responseStart = -1;
			Int32 responseEnd = -1;

			Boolean caseSensitive = true;
			Boolean ignoreOrder = false;

			String[] lines = StringHelper.DO(content, newline);
			flag = newline.Length > 0;

			if (flag) {
				int lineIndex = 0;
				int step = 0;
				int nextData = -1;
				while (true) {
					flag = lineIndex < lines.Length;
					if (!flag) {
						throw new HttpClientException("The working line: " + lineIndex + " is greater than file lines.");
					}

					String[] settings = StringHelper.DO(lines[lineIndex], "|");
					for (int i = 0; i < settings.Length; i++) {
						settings[i] = settings[i].Trim();
						flag = !settings[i].ToLower().StartsWith("requestlines=");
						if (!flag) {
							settings[i] = settings[i].Substring(13);
							// A range such as RequestLines=3,5 gives start 3 and end 5, both
							// 1-based and inclusive; a value with no comma or starting with a
							// comma leaves the range unset.
							flag = settings[i].IndexOf(",") > 0 && settings[i].IndexOf(",") < settings[i].Length;
							if (flag) {
								requestStart = StringHelper.DX(settings[i].Substring(0, settings[i].IndexOf(",")));
								requestEnd = StringHelper.DX(settings[i].Substring(settings[i].IndexOf(",") + 1));
							}
						} else {
							flag = !settings[i].ToLower().StartsWith("responselines=");
							if (!flag) {
								settings[i] = settings[i].Substring(14);
								flag = settings[i].IndexOf(",") > 0 && settings[i].IndexOf(",") < settings[i].Length;
								if (flag) {
									responseStart = StringHelper.DX(settings[i].Substring(0, settings[i].IndexOf(",")));
									responseEnd = StringHelper.DX(settings[i].Substring(settings[i].IndexOf(",") + 1));
								}
							} else {
								flag = !settings[i].ToLower().StartsWith("responseheaders=");
								if (!flag) {
									settings[i] = settings[i].Substring(16);
									flag = settings[i].IndexOf(",") > 0 && settings[i].IndexOf(",") < settings[i].Length;
									if (flag) {
										headersStart = StringHelper.DX(settings[i].Substring(0, settings[i].IndexOf(",")));
										headersEnd = StringHelper.DX(settings[i].Substring(settings[i].IndexOf(",") + 1));
									}
								} else {
									flag = !settings[i].ToLower().StartsWith("validaterequest=");
									if (!flag) {
										requestType = settings[i].Substring(16);
									} else {
										flag = !settings[i].ToLower().Equals("caseinsensitive");
										if (!flag) {
											caseSensitive = false;
										} else {
											flag = !settings[i].ToLower().Equals("ignoreorder");
											if (!flag) {
												ignoreOrder = true;
											} else {
												flag = !settings[i].ToLower().StartsWith("nextdata=");
												if (!flag) {
													nextData = StringHelper.DX(settings[i].Substring(9));
												} else {
													flag = !settings[i].ToLower().StartsWith("validateurl=");
													if (!flag) {
														String expectedUrl = settings[i].Substring(12);
														// URL and method checks run on each directive line
														// the walk passes, and settings from earlier lines
														// carry over unless a later line sets them again.
														flag = expectedUrl.Equals(url);
														if (!flag) {
															throw new HttpClientException("The submitted url does not match the expected url.\r\nSubmitted " + url + ".\r\nExpected " + expectedUrl);
														}
													} else {
														flag = !settings[i].ToLower().StartsWith("validatehttpmethod=");
														if (!flag) {
															var expectedMethod = settings[i].Substring(19);
															flag = StringOps.EqualsIgnoreCase(expectedMethod, method);
															if (!flag) {
																throw new HttpClientException("The submitted method does not match the expected method. Submitted " + method + ". Expected " + expectedMethod + ".");
															}
														}
													}
												}
											}
										}
									}
								}
							}
						}
					}

					if (nextData == -1) {
						break;
					}

					if (step == requestCount) {
						requestCount++;
						break;
					}

					step++;
					// nextData is 1-based, so NextData=7 reads lines[6].
					lineIndex = nextData - 1;
					nextData = -1;
				}

				flag = !(nextData == -1);
				if (!flag) {
					ResetRequestCount();
				}
			}

			String expectedRequest = "";
			String response = "";
			flag = requestEnd > -1 || requestStart > -1;
			Boolean validateRequest = false;
			if (flag) {
				validateRequest = true;
				flag = requestEnd > requestStart - 1 && requestStart - 1 > -1 && requestEnd <= lines.Length;
				if (!flag) {
					throw new HttpClientException("There is a problem with the test. Please make sure the RequestLines are set properly.");
                }

				for (int i = requestStart - 1; i < requestEnd; i++) {
					expectedRequest += lines[i] + "\r\n";
				}
			}

			flag = headersEnd > -1 || headersStart > -1;
			if (flag) {
				// Each header line must contain ": "; otherwise Substring throws and a setup error
				// is reported instead.
				flag = headersEnd > headersStart - 1 && headersStart - 1 > -1 && headersEnd <= lines.Length;
				if (!flag) {
					throw new HttpClientException("There is a problem with the test. Please make sure the ResponseHeaders are set properly.");
				}
				for (int i = headersStart - 1; i < headersEnd; i++) {
					String headerLine = lines[i];
					try {
						String name = StringOps.Substring(headerLine, 0, headerLine.IndexOf(": "));
						String value = StringOps.Substring(headerLine, headerLine.IndexOf(": ") + 2);
						responseHeaders.y(name.ToLower(), value);
					} catch (Exception) {
						throw new HttpClientException("There is a problem with the test. Please make sure the ResponseHeaders are specified properly.");
					}
				}
			}

			flag = responseEnd > -1 || responseStart > -1;
			if (flag) {
				flag = responseEnd > responseStart - 1 && responseStart - 1 > -1 && responseEnd <= lines.Length;
				if (!flag) {
					throw new HttpClientException("There is a problem with the test. Please make sure the ResponseLines are set properly.");
				}

				for (int i = responseStart - 1; i < responseEnd; i++) {
					response += lines[i] + "\r\n";
				}
			}

			flag = !validateRequest;
			if (!flag) {
				// Validation needs post data; a postData that passes the Df check fails the test
				// at once.
				flag = !StringHelper.Df(postData);
				if (!flag) {
					throw new HttpClientException("Component failed to submit postdata when postdata was expected.");
				}

				// XML and JSON are compared structurally starting from the root; text is compared
				// after trimming both sides, and any other ValidateRequest type throws.
				flag = !requestType.ToLower().Equals("xml");
				if (!flag) {
					XmlDocumentWrapper actualXml = new XmlDocumentWrapper();
					XmlDocumentWrapper expectedXml = new XmlDocumentWrapper();
					actualXml.Resolve("ResolveXPathOnSet=false");
					expectedXml.Resolve("ResolveXPathOnSet=false");
					actualXml.Execute(postData);
					expectedXml.Execute(expectedRequest);
					actualXml.SetSql("/[1]");
					expectedXml.SetSql("/[1]");
					CompareXml(actualXml, expectedXml, caseSensitive, ignoreOrder);
				} else {
					flag = !requestType.ToLower().Equals("json");
					if (!flag) {
						JsonDocumentWrapper actualJson = new JsonDocumentWrapper();
						JsonDocumentWrapper expectedJson = new JsonDocumentWrapper();
						actualJson.SetText(postData);
						expectedJson.SetText(expectedRequest);
						actualJson.SetValue("/");
						expectedJson.SetValue("/");
						CompareJson(actualJson, expectedJson, caseSensitive, ignoreOrder);
					} else {
						flag = !requestType.ToLower().Equals("text");
						if (!flag) {
							flag = expectedRequest.Trim().Equals(postData.Trim());
							if (!flag) {
								throw new HttpClientException("The submitted request text does not match the expected request text.");
							}
						} else {
							throw new HttpClientException("Unable to validate a request of type " + requestType + ". Only XML, JSON, and TEXT are currently supported.");
						}
					}
				}
			}

			// The scripted text becomes both the response text and the bytes fed to the listener.
			responseText = response;
			responseBytes = StringHelper.Tf(response);
			flag = listener != null;
			if (flag) {
				// Bytes go to the listener in pieces of at most 1024, so 2500 bytes arrive as
				// 1024, 1024 and 452, each with direction 1 and percent 10.
				int chunkStart = 0;
				for (int position = 0; position < responseBytes.Length; ) {
					chunkStart = position;
					position += position + 1024 < responseBytes.Length ? 1024 : responseBytes.Length - position;
					byte[] chunk = new byte[position - chunkStart];
					for (int i = 0; i < chunk.Length; i++) {
						chunk[i] = responseBytes[chunkStart + i];
					}

					listener.OnData(1, (position - chunkStart), 10, chunk);
				}
			}
		}

		private void CompareXml(XmlDocumentWrapper actual, XmlDocumentWrapper expected, Boolean caseSensitive, Boolean ignoreOrder) {
			// Names and prefixes compare exactly when caseSensitive is true and after lowercasing
			// otherwise; attribute values always compare exactly.
			Boolean flag = (caseSensitive || expected.GetCursorName().ToLower().Equals(actual.GetCursorName().ToLower())) && (!caseSensitive || expected.GetCursorName().Equals(actual.GetCursorName()));
			if (!flag) {
				throw new HttpClientException("Element names do not match. Expected " + expected.GetCursorName() + " but found " + actual.GetCursorName());
			}

			flag = (caseSensitive || expected.GetTableName().ToLower().Equals(actual.GetTableName().ToLower())) && (!caseSensitive || expected.GetTableName().Equals(actual.GetTableName()));
			if (!flag) {
				throw new HttpClientException("Prefixes do not match. For element " + expected.GetCursorName() + " expected prefix " + expected.GetTableName() + " but found " + actual.GetTableName());
			}

			flag = expected.CountColumns() == actual.CountColumns();
			if (!flag) {
				throw new HttpClientException("Children count does not match for element " + expected.GetCursorName() + ".");
			}

			flag = expected.CountMembers() == actual.CountMembers();
			if (!flag) {
				throw new HttpClientException("Attribute count does not match for element " + expected.GetCursorName() + ".");
			}

			for (int i = 0; i < expected.CountMembers(); i++) {
				flag = (!caseSensitive || expected.GetMemberKey(i).Equals(actual.GetMemberKey(i))) && (caseSensitive || expected.GetMemberKey(i).ToLower().Equals(actual.GetMemberKey(i).ToLower()));
				if (!flag) {
					throw new HttpClientException("Attributes do not match for element " + expected.GetCursorName() + ". Expected attribute named " + expected.GetMemberKey(i) + " but instead found " + actual.GetMemberKey(i) + ".");
				}

				flag = (!caseSensitive || expected.GetMemberLabel(i).Equals(actual.GetMemberLabel(i))) && (caseSensitive || expected.GetMemberLabel(i).ToLower().Equals(actual.GetMemberLabel(i).ToLower()));
				if (!flag) {
					throw new HttpClientException("Attribute prefixes do not match for element " + expected.GetCursorName() + " attribute " + expected.GetMemberKey(i) + ". Expected prefix " + expected.GetMemberLabel(i) + " but instead found " + actual.GetMemberLabel(i) + ".");
				}

				flag = expected.GetMemberName(i).Equals(actual.GetMemberName(i));
				if (!flag) {
					throw new HttpClientException("Attribute values do not match for element " + expected.GetCursorName() + " attribute " + expected.GetMemberKey(i) + ". Expected value " + expected.GetMemberName(i) + " but instead found " + actual.GetMemberName(i) + ".");
				}
			}

			// An expected value of "*" matches any actual value.
			flag = !(expected.GetQualifier() != "*") || expected.GetQualifier().Equals(actual.GetQualifier());
			if (!flag) {
				throw new HttpClientException("Element values do not match. Expected element " + expected.GetCursorName() + " to have value " + expected.GetQualifier() + ", but instead found " + actual.GetQualifier() + ".");
			}

			// Both cursors move to child i+1 and return to the parent after the recursive call;
			// with ignoreOrder, when BytesUtil.b fails for that pair, actual's children are
			// searched for the first one for which it holds, and if none does the actual cursor is
			// left on the parent for the comparison.
			for (int i = 0; i < expected.CountColumns(); i++) {
				String path = expected.GetCatalog();
				expected.SetSql(path + "/[" + (i + 1) + "]");
				actual.SetSql(path + "/[" + (i + 1) + "]");
				flag = !ignoreOrder || BytesUtil.b(actual.GetCursorName(), expected.GetCursorName());
				if (!flag) {
					actual.SetSql(path);
					for (int j = 0; j < actual.CountColumns(); j++) {
						actual.SetSql(path + "/[" + (j + 1) + "]");
						flag = !BytesUtil.b(actual.GetCursorName(), expected.GetCursorName());
						if (!flag) {
							break;
						}

						actual.SetSql(path);
					}
				}

				CompareXml(actual, expected, caseSensitive, ignoreOrder);
				expected.SetSql(path);
				actual.SetSql(path);
			}
		}

		private void CompareJson(JsonDocumentWrapper actual, JsonDocumentWrapper expected, Boolean caseSensitive, Boolean ignoreOrder) {
			// Follows CompareXml over names, child counts and values; values always compare
			// exactly and there is no "*" wildcard here.
			Boolean flag = (caseSensitive || expected.GetValue().ToLower().Equals(actual.GetValue().ToLower())) && (!caseSensitive || expected.GetValue().Equals(actual.GetValue()));
			if (!flag) {
				throw new HttpClientException("Element names do not match. Expected " + expected.GetValue() + " but found " + actual.GetValue());
			}

			flag = expected.CountRows() == actual.CountRows();
			if (!flag) {
				throw new HttpClientException("Children count does not match for element " + expected.GetValue() + ".");
			}

			flag = expected.GetText().Equals(actual.GetText());
			if (!flag) {
				throw new HttpClientException("Element values do not match. Expected element " + expected.GetValue() + " to have value " + expected.GetText() + ", but instead found " + actual.GetText() + ".");
			}

			// Child paths are built from GetName, and ignoreOrder searches actual's children by
			// BytesUtil.b the same way CompareXml does.
			for (int i = 0; i < expected.CountRows(); i++) {
				String path = expected.GetName();
				expected.SetValue(path + "/[" + (i + 1) + "]");
				actual.SetValue(path + "/[" + (i + 1) + "]");
				flag = !ignoreOrder || BytesUtil.b(actual.GetValue(), expected.GetValue());
				if (!flag) {
					actual.SetValue(path);
					for (int j = 0; j < actual.CountRows(); j++) {
						actual.SetValue(path + "/[" + (j + 1) + "]");
						flag = !BytesUtil.b(actual.GetValue(), expected.GetValue());
						if (!flag) {
							break;
						}

						actual.SetValue(path);
					}
				}

				CompareJson(actual, expected, caseSensitive, ignoreOrder);
				expected.SetValue(path);
				actual.SetValue(path);
			}
		}

		/// <summary>
		/// Generates the actual multipart form post request that will be used to submit the POST.
		/// </summary>
		private String BuildMultipartBody(CaseInsensitiveMap parameters) {
			// Each field yields "\r\n", its Content-Disposition line with a blank line, the value
			// passed through Dc, "\r\n" and the boundary text; field a=1 gives
			// "\r\nContent-Disposition: form-data; name=\"a\"\r\n\r\n1\r\n--boundary".
			StringAppender body = new StringAppender();
			KeyEnumerator keys = parameters.C();
			while (keys.Fu()) {
				String name = (String)keys.Fm();
				String disposition = "Content-Disposition: form-data; name=\"" + name + "\"\r\n\r\n";
				Boolean flag = !StringHelper.Df(boundary);
				if (!flag) {
					CreateBoundary();
				}

				body.Fg("\r\n");
				body.Fg(disposition);
				body.Fg(StringHelper.Dc((String)parameters.t(name)));
				body.Fg("\r\n");
				body.Fg(StringHelper.DE(boundaryBytes, charset));
			}

			String result = body.ToString();
			return result;
		}

		private static void CloseCachedConnection(String key) {
			// The entry is removed under the lock, and its session's J(false) is then called
			// outside the lock with any exception swallowed, so one failing session cannot stop
			// the caller.
			if (key != null && connectionCache.ContainsKey(key)) {
				HttpRequestClient.CachedConnection connection = null;

				lock (connectionCache) {
					connection = connectionCache.t(key);
					connectionCache.k(key);
				}

				if (connection != null && connection.session != null) {
					try {
						connection.session.J(false);
					} catch (Exception) {
					}
				}
			}
		}

		/// <summary>
		/// For a shared session this closes and uncaches it; afterwards Touch no longer refreshes
		/// anything and IsConnectedState reports false. A private session is not affected because
		/// cacheKey is null.
		/// </summary>
		private void ReleaseConnection() {
			CloseCachedConnection(cacheKey);
			cacheKey = null;

			usesCachedConnection = false;
			cachedConnection = null;
		}

		/// <summary>
		/// This method assumes the data has already been URLEncoded.
		/// </summary>
		private static String BuildQueryString(CaseInsensitiveMap parameters) {
			// Fields are joined with '&' after the first; values pass through Dc, names do not, so
			// {a:"1", b:"2"} gives "a=1&b=2".
			StringAppender query = new StringAppender();
			KeyEnumerator keys = parameters.C();
			while (keys.Fu()) {
				String name = (String)keys.Fm();
				Boolean first = query.D() <= 0;
				if (!first) {
					query.Fg("&");
				}

				query.Fg(name);
				query.Fg("=");
				query.Fg(StringHelper.Dc((String)parameters.t(name)));
			}

			String result = query.ToString();
			return result;
		}

		/// <summary>
		/// Copies the first min(size, source.Length) bytes into a new zero-filled array: [1,2,3]
		/// resized to 5 gives [1,2,3,0,0] and to 2 gives [1,2].
		/// </summary>
		private static byte[] Resize(byte[] source, Int32 size) {
			byte[] result = new byte[size];
			Int32 count = size < source.Length ? size : source.Length;
			for (Int32 i = 0; i < count; i++) {
				result[i] = source[i]; // copies the stuff over from source.
			}

			return result;
		}

		private static void CopyInto(byte[] source, byte[] target, Int32 offset) {
			// Copies at most the room left after offset: a 5-byte target, offset 3 and a 4-byte
			// source copies only the first 2 bytes.
			Int32 count = target.Length - offset;
			count = count < source.Length ? count : source.Length;
			for (Int32 i = 0; i < count; i++) {
				target[offset + i] = source[i]; // copies the stuff over from source.
			}
		}

		/// <summary>
		/// Every callback first passes the event to the owner's listener when one is set, then
		/// updates owner state; all but OnResponseEnd end with Touch.
		/// </summary>
		internal sealed class ForwardingEventListener : IConnectionListener {

			private HttpRequestClient owner;

			public ForwardingEventListener(HttpRequestClient client) {
				owner = client;
			}

			public void OnError(Int32 code, String description) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnError(code, description);
				}

				// Errors overwrite the status code and description, replacing any reply status
				// recorded earlier.
				owner.statusCode = code;
				owner.statusDescription = description;
				Touch();
			}

			public void OnResponseBegin(String version, Int32 code, String description) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnResponseBegin(version, code, description);
				}

				Touch();
			}

			public void OnResponseEnd(Int32 code, String description) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnResponseEnd(code, description);
				}

				// The end of a response releases the owner's cache entry rather than refreshing
				// it.
				owner.ReleaseConnection();
			}

			public void OnRedirect(Int32 value) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnRedirect(value);
				}

				Touch();
			}

			public void OnStatus(Int32 code, String description) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnStatus(code, description);
				}

				// The owner's status is updated only when StringHelper.D() returns false.
				noListener = StringHelper.D();
				if (!noListener) {
					owner.statusCode = code;
					owner.statusDescription = description;
				}

				Touch();
			}

			public void OnHeader(String name, String value) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnHeader(name, value);
				}

				Touch();
			}

			public void OnAuthChallenge(String challenge, Boolean[] handled) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnAuthChallenge(challenge, handled);
				}

				// The challenge is marked handled only while the session is open, after the
				// caller's listener has seen it; stored headers and cookies are cleared so they
				// start empty for the retried request.
				noListener = !owner.IsOpen();
				if (!noListener) {
					handled[0] = true;

					owner.responseHeaders.Clear();

					// Clear the cookies
					owner.cookies.Clear();
				}

				Touch();
			}

			public void AddCookie(String name, String value, String expires, String domain, String path, Boolean secure) {
				Boolean flag = owner.listener == null;
				if (!flag) {
					owner.listener.AddCookie(name, value, expires, domain, path, secure);
				}

				// Attributes are appended in a fixed order, e.g. value "abc" with path "/" and
				// secure gives "abc; path=/; secure".
				String cookie = value;
				flag = StringHelper.Df(expires);
				if (!flag) {
					cookie = cookie + "; expires=" + expires;
				}

				flag = StringHelper.Df(domain);
				if (!flag) {
					cookie = cookie + "; domain=" + domain;
				}

				flag = StringHelper.Df(path);
				if (!flag) {
					cookie = cookie + "; path=" + path;
				}

				flag = !secure;
				if (!flag) {
					cookie += "; secure";
				}

				// A second cookie with the same name turns the stored string into an ElementList
				// holding both, and later ones are added to that list.
				flag = !owner.cookies.ContainsKey(name);
				if (!flag) {
					flag = !(owner.cookies.t(name) is ElementList);
					if (!flag) {
						((ElementList)owner.cookies.t(name)).Add(cookie);
					} else {
						ElementList values = new ElementList();
						values.Add((String)owner.cookies.t(name));
						values.Add(cookie);
						owner.cookies.k(name);
						owner.cookies.y(name, values);
					}
				} else {
					owner.cookies.y(name, cookie);
				}

				Touch();
			}

			public void OnVersionStatus(String version, Int32 code, String description) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnVersionStatus(version, code, description);
				}

				owner.httpVersion = version;
				owner.statusCode = code;
				owner.statusDescription = description;
				Touch();
			}

			public void OnProgress(Int32 value) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnProgress(value);
				}

				Touch();
			}

			public void OnData(Int32 direction, Int64 length, Int32 percent, byte[] data) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnData(direction, length, percent, data);
				}

				Touch();
			}

			public void OnMessage(String message) {
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.OnMessage(message);
				}

				Touch();
			}

			public void ReceiveFile(byte[] data, String info, String name, String detail, Boolean[] accept) {
				try {
					// The certificate decision comes from CertificateHelper.t with the configured
					// sslCert and log file, and any exception rejects it; the caller's listener
					// runs afterwards and can still change accept[0].
					accept[0] = CertificateHelper.t(owner.sslCert, owner.logFile, data, accept[0]); 
				} catch (Exception) {
					accept[0] = false;
				}
				Boolean noListener = owner.listener == null;
				if (!noListener) {
					owner.listener.ReceiveFile(data, info, name, detail, accept);
				}

				owner.receivedData = data;
				owner.receivedName = name;
				owner.receivedInfo = info;
				Touch();
			}

			/// <summary>
			/// Keeps a shared session from expiring while it is in use; does nothing for private
			/// sessions or after release.
			/// </summary>
			private void Touch() {
				Boolean notCached = owner.cachedConnection == null;
				if (!notCached) {
					owner.cachedConnection.Refresh();
				}
			}
		}

		/// <summary>
		/// Pairs a cached session with the time it was last used; RemoveCachedConnections evicts it
		/// once idle longer than timeoutMinutes.
		/// </summary>
		internal sealed class CachedConnection {

			public HttpRequest session;

			private System.DateTime lastUsed;

			private Int64 timeoutMinutes = 20;

			public CachedConnection(HttpRequest request) {
				session = request;
				this.Refresh();
			}

			public Boolean IsExpired() {
				// Expired only when idle strictly longer than 20 minutes: 21 minutes is expired,
				// exactly 20 is not.
				TimeSpan idle = System.DateTime.Now - lastUsed;
				Boolean result;
				Boolean fresh = !(idle.TotalMinutes > timeoutMinutes);
				if (!fresh) {
					result = true;
				} else {
					result = false;
				}

				return result;
			}

			public void Refresh() {
				lastUsed = System.DateTime.Now;
			}
		}

	}
}

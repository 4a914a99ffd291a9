/*
 * Builds and sends OAuth 1.0 and 2.0 requests: it signs OAuth 1.0 requests, builds authorization
 * URLs and headers, and posts token requests. One ordered list of OAuthParameter entries is shared
 * by every step. Setters and AddParamIfMissing fill that list, and the signing, URL and body
 * builders read it. Send2LeggedRequest then posts the request, and
 * ProcessOrAdd2LeggedResponseValues clears the list and refills it with the server's reply. Token
 * and TokenSecret are taken from that reply, so a token call must finish before
 * GetAuthorizationString or a later signed request uses them. NullOAuthEventHandler is attached to
 * every exchange so that HTTP events are ignored.
 */
using System;
using System.Text;

using System.Security;
using System.Security.Cryptography;

using System.Data;
using System.Data.CData.OAuthUtilities;
using ceo190K;

namespace System.Data.CData.OAuthUtilities {
#region OAuthUtils
	/// <summary>
	/// Keeps the OAuth client state for one connection. The fields persist across calls, so one
	/// instance carries a token from the request-token step through authorization to access-token
	/// requests.
	/// </summary>
	internal class OAuthUtils {

		private string CallbackURL;
		private string ConsumerKey;
		private string ConsumerSecret;
		private bool SendClientAuthInHeader;
		private string JwtAssertionParamName;
		private string Token;
		private string TokenSecret;
		private string JwtAssertion;
		private JsonTree JSObj;
		private XmlEventReader XMLObjHandler;
		private string Scope;
		private byte[] StrPrivateKey;
		private string CertStore;
		private string CertStoreType;
		private string CertStorePassword;
		private string CertSubject;
		private OperationItem m_Config;
		private string DataForm;
		private string FormContentType;
		private string m_Resp;
		private string m_Request;

		/// <summary>
		/// Holds request parameters, which are matched with IsRequestParameter() true, and parsed
		/// response values, added with false. Signing, URL building and body building read only the
		/// request entries. Each response parse clears the whole list.
		/// </summary>
		private ObjectList m_Hashtable = new ObjectList();

		private int SignatureMethod = HMAC_SHA1;

		private int OauthVersion = OAUTH_VERSION_1;

		private bool m_IsJWTGrant = false;

		private int AccessType = SIG_TYPE_HEADER;

		private int AccessTokenGrantType = AUTHORIZATIONCODE;

		private int TokenUseType = 0;

		// OAuth versions
		internal const int OAUTH_VERSION_1 = 1;
		internal const int OAUTH_VERSION_2 = 2;

		// Where the authorization is placed
		internal const int SIG_TYPE_HEADER = 0;
		internal const int SIG_TYPE_REQUEST = 1;

		// Signature methods
		internal const int HMAC_SHA1 = 0;
		internal const int RSA_SHA1 = 1;
		internal const int PLAINTEXT = 2;
		internal const int HMAC_SHA256 = 3;

		// Grant types
		internal const int AUTHORIZATIONCODE = 0;
		internal const int PASSWORD = 1;
		internal const int IMPLICIT = 2;
		internal const int CLIENT = 3;
		internal const int REFRESHTOKEN = 4;
		internal const int WEB_SERVER = 5;

		//Constructors
		public OAuthUtils(OperationContext aConnection) {
			JSObj = new JsonTree();
			XMLObjHandler = new XmlEventReader();
			if(aConnection != null) {
				m_Config = aConnection.NewItem();
				// Copies the connection's input attributes into a private item, so later
				// SetAttribute calls change only this copy.
				AL.CopyAttributes(aConnection.Input(), m_Config, false);
			}
			InitializeOAuth();
		}

		/// <summary>
		/// Does nothing without a connection, so the value is silently dropped.
		/// </summary>
		public void SetConfigValue(string key, string value) {
			if( m_Config != null) {
				m_Config.SetAttribute(key, value);
			}
		}

		//ClientId
		public string GetClientId() {
			return ConsumerKey;
		}
		public void SetClientId(string A) {
			ConsumerKey = A;
		}

		//ClientSecret
		public string GetClientSecret() {
			return ConsumerSecret;
		}
		public void SetClientSecret(string i) {
			ConsumerSecret = i;
		}

		//Parameters
		public ObjectList GetParams() {
			return m_Hashtable;
		}
		public int GetParamCount() {
			return m_Hashtable.Size();
		}
		/// <summary>
		/// Indexes the shared list directly, so response values as well as request parameters are
		/// counted and returned here.
		/// </summary>
		public string GetParamName(int index) {
			return ((OAuthParameter)m_Hashtable.Get(index)).GetName();
		}
		public string GetParamValue(int index) {
			return ((OAuthParameter)m_Hashtable.Get(index)).GetValue();
		}

		public string GetLastResponse() {
			return m_Resp;
		}
		public string GetLastRequest() {
			return m_Request;
		}

		//Signature method
		public string GetSignatureMethod() {
			// SetSignatureMethod accepts any int, so an unknown value only fails here, when
			// signing or building the default oauth_signature_method.
			switch (SignatureMethod) {
			case HMAC_SHA1:
				return "HMAC-SHA1";
			case HMAC_SHA256:
				return "HMAC-SHA256";
			case RSA_SHA1:
				return "RSA-SHA1";
			case PLAINTEXT:
				return "PLAINTEXT";
			default:
				throw new WrappedOperationException(OAuthErrors.Format("Unknown signature method.", new object[0]));
			}
		}
		public void SetSignatureMethod(int S) {
			SignatureMethod = S;
		}

		public byte[] GetPrivateKey() {
			return StrPrivateKey;
		}
		public void SetPrivateKey(byte[] k) {
			StrPrivateKey = k;
		}

		//Certificate used for RSA-SHA1
		public string GetCertStore() {
			return CertStore;
		}
		public void SetCertStore(string S) {
			CertStore = S;
		}
		public string GetCertStoreType() {
			return CertStoreType;
		}
		public void SetCertStoreType(string S) {
			CertStoreType = S;
		}
		public string GetCertStorePassword() {
			return CertStorePassword;
		}
		public void SetCertStorePassword(string S) {
			CertStorePassword = S;
		}
		public string GetCertSubject() {
			return CertSubject;
		}
		public void SetCertSubject(string S) {
			CertSubject = S;
		}

		//Token
		public string GetToken() {
			return Token;
		}
		public void SetToken(string S) {
			Token = S;
		}

		//Token secret
		public string GetTokenSecret() {
			return TokenSecret;
		}
		public void SetTokenSecret(string S) {
			TokenSecret = S;
		}

		//Version
		public string GetVersion() {
			// Any stored value other than OAUTH_VERSION_1 is reported as "2.0".
			return OauthVersion == OAUTH_VERSION_1 ? "1.0" : "2.0";
		}
		public void SetVersion(string A) {
			// Only a leading "1" selects OAuth 1.0. For example "1.0a" gives version 1, while "2",
			// "2.0" or an empty string give version 2.
			OauthVersion = A.StartsWith("1") ? OAUTH_VERSION_1 : OAUTH_VERSION_2;
		}

		/// <summary>
		/// When true, GetAccessToken sends the JWT bearer grant and ignores AccessTokenGrantType.
		/// </summary>
		public void SetJWTGrant(bool a) {
			m_IsJWTGrant = a;
		}

		public void SetJwtAssertion(string S) {
			JwtAssertion = S;
		}

		public void SetCallbackURL(string C) {
			CallbackURL = C;
		}

		//set OAuth grant type
		public void SetGrantType(string S) {
			// Matching ignores case, so "Refresh" selects REFRESHTOKEN. An unrecognised name
			// leaves the previous grant type unchanged.
			S = S.ToLower();
			if(S.Equals("code")) {
				AccessTokenGrantType = AUTHORIZATIONCODE;
			}else if(S.Equals("implicit")) {
				AccessTokenGrantType = IMPLICIT;
			}else if(S.Equals("password")) {
				AccessTokenGrantType = PASSWORD;
			}else if(S.Equals("client")) {
				AccessTokenGrantType = CLIENT;
			}else if(S.Equals("refresh")) {
				AccessTokenGrantType = REFRESHTOKEN;
			}else if(S.Equals("web_server")) {
				AccessTokenGrantType = WEB_SERVER;
			}
		}

		public void SetScope(string S) {
			Scope = S;
		}

		//logfile
		public void SetLogFile(string value) {
			// Failures while storing the attribute are swallowed, so logging settings never stop
			// authentication.
			if(m_Config != null) {
				try{
					m_Config.SetAttribute("logfile", value);
				}
				catch(Exception) {
				}
			}
		}
		//verbosity
		public void SetVerbosity(string value)
		{
			if(m_Config != null) {
				try{
					m_Config.SetAttribute("verbosity", value);
				}
				catch(Exception) {
				}
			}
		}
		//hiderequestfromlogfile
		public void SetHideRequestFromLogFile(bool value) {
			if(m_Config != null) {
				try{
					// The flag is stored as the strings "true" or "false" in the config item.
					m_Config.SetAttribute("hiderequestfromlogfile", (value?"true":"false") );
				}
				catch(Exception) {
				}
			}
		}

		/// <summary>
		/// Whole seconds since the Unix epoch in UTC; the fractional part is truncated by the cast.
		/// </summary>
		public long GenerateTimeStamp() {
			TimeSpan ts = DateTime.UtcNow - new DateTime(1970, 1, 1);
			return (long)ts.TotalSeconds;
		}

		/// <summary>
		/// Reflects the parameter list as it is now. Before BuildAuthorizationString has run, it
		/// lacks oauth_timestamp, oauth_nonce and the other defaults, so it then differs from the
		/// string that was signed.
		/// </summary>
		public string GetSignatureBaseString(string HttpMethod, string URL) {
			return BuildSignatureBaseString(HttpMethod, URL);
		}

		/// <summary>
		/// Resets the credentials, the parameter list and the modes. Scope, certificate settings,
		/// JWT settings and form data keep their values.
		/// </summary>
		private void InitializeOAuth() {

			CallbackURL = "";
			ConsumerKey = "";
			ConsumerSecret = "";
			m_Hashtable.Clear();
			SignatureMethod = HMAC_SHA1;
			Token = "";
			TokenSecret = "";
			OauthVersion = OAUTH_VERSION_1;
			AccessType = SIG_TYPE_HEADER;
			AccessTokenGrantType = AUTHORIZATIONCODE;
			TokenUseType = 0;

		}

		/// <summary>
		/// Returns the index of the first entry whose kind matches isURL and whose name equals the
		/// key, or -1. The key is lower-cased before a case-sensitive comparison, so only names
		/// stored in lower case can be found.
		/// </summary>
		private int ContainsKeyValue(string key, bool isURL)
		{
			key = key.ToLower();
			for(int i = 0; i < m_Hashtable.Size(); i++)
			{
				OAuthParameter h = (OAuthParameter)m_Hashtable.Get(i);
				if( (h.IsRequestParameter() == isURL) && (h.GetName().Equals(key)) ) {
					return i;
				}
			}
			return (-1);

		}

		/// <summary>
		/// Adding is skipped when a request parameter of that name exists or when the value is null
		/// or empty. The first value set therefore wins, and an empty Token means no oauth_token is
		/// sent.
		/// </summary>
		private void AddParamIfMissing(string key, string value)
		{
			if( ContainsKeyValue(key, true) < 0 && !AL.IsNullOrEmpty(value) ) {
				m_Hashtable.Add(new OAuthParameter(key,value));
			}
		}

		//sort key=value pairs by key, then by value
		private void SortParams(ObjectList list)
		{
			int count = list.Size();
			for (int i = 0; i < count; i++)
			{
				for (int j = count - 1; j > i; j--)
				{
					string LH = (string)list.Get(j - 1);
					string RH = (string)list.Get(j);
					string LHKey, LHValue, RHKey, RHValue;

					int lhIndex = LH.IndexOf('=');
					if(lhIndex != -1) {
						LHKey = StringHelpers.Substring(LH, 0, lhIndex);
						LHValue = StringHelpers.Substring(LH, lhIndex + 1);
					}
					else {
						LHKey = LH;
						LHValue = "";
					}

					int rhIndex = RH.IndexOf('=');
					if(rhIndex != -1) {
						RHKey = StringHelpers.Substring(RH, 0, rhIndex);
						RHValue = StringHelpers.Substring(RH, rhIndex + 1);
					}
					else {
						RHKey = RH;
						RHValue = "";
					}

					if(lhIndex == -1) {
						list.Set(LH + "=", j - 1);
					}
					if(rhIndex == -1) {
						list.Set(RH + "=", j);
					}

					bool isGreater;
					// Ordinal comparison orders by character code, so "B" sorts before "a".
					if(!LHKey.Equals(RHKey) ) {
						isGreater = (string.CompareOrdinal(LHKey, RHKey) > 0);
					} else {
						isGreater = ( string.CompareOrdinal(LHValue, RHValue) > 0 );
					}
					if (isGreater) {
						list.Set(RH, j - 1);
						list.Set(LH, j);
					}
				}
			}
		}

		/// <summary>
		/// Appends every piece that AL.Split returns; a null result adds nothing.
		/// </summary>
		private void ParseKeyValue(string text, string separator, ObjectList list)
		{
			string[] kvpairs = AL.Split(text, separator);
			if (kvpairs != null)
			{
				for(int i = 0; i < kvpairs.Length; i++) {
					list.Add(kvpairs[i]);
				}
			}
		}

		/*
		Method & URI Scheme + Host + Path & sorted parameters
		*/
		private string BuildSignatureBaseString(string HttpMethod, string URL)
		{
			int i;

			TextBuilder sb = new TextBuilder();

			sb.Append(HttpMethod.ToUpper());  //needs to be uppercase
			sb.Append('&');
			int index = URL.IndexOf("://");
			if (index < 0) {
				URL = "http://" + URL;
				index = 4;
			}
			index += 3;

			string URIScheme = StringHelpers.Substring(URL, 0, index).ToLower();
			// Only http and https are accepted; any other scheme throws.
			if ( (!URIScheme.Equals("http://")) && (!URIScheme.Equals("https://")) ) {
				throw OAuthErrors.Create("OAuthException", "Invalid URL.", new object[0]);
			}
			sb.Append(EncodeParam(URIScheme, OauthVersion));

			URL = StringHelpers.Substring( URL, index );
			// The host ends at the first '/', or else at the first '?', or else at the end of the
			// text.
			index = URL.IndexOf('/');
			if(index < 0){
				index = URL.IndexOf('?');
			}
			if (index < 0){
				index = URL.Length;
			}
			string Hostname = StringHelpers.Substring(URL, 0, index).ToLower();

			if (Hostname.Length < 1) {
				throw OAuthErrors.Create("OAuthException", "Invalid URL.", new object[0]);
			}

			// URL now holds the path and query that follow the host, or is empty.
			URL = (index < URL.Length) ? StringHelpers.Substring(URL, index) : "";
			// A port is removed only when it is the default for the scheme, such as ":80" with
			// http or ":443" with https. Other ports stay, for example "h:8080".
			index = Hostname.IndexOf(':');
			if (index > 0){
				if ((URIScheme.Equals("http://") && StringHelpers.Substring(Hostname, (index+1)).Equals("80")) || 
					(URIScheme.Equals("https://") && StringHelpers.Substring(Hostname, (index+1)).Equals("443")) ) {
						Hostname = StringHelpers.Substring(Hostname, 0, index);
				}
			}

			sb.Append(EncodeParam(Hostname, OauthVersion));
			string  Path = "";

			// The text after '?' is kept in Path, which here holds the query string that is merged
			// into the parameters below.
			if (URL.Length > 0)
			{
				index = URL.IndexOf('?');
				if (index < 0){
					sb.Append(EncodeParam(URL, OauthVersion));
				}else{
					sb.Append(EncodeParam(StringHelpers.Substring(URL, 0, index), OauthVersion));
					Path = StringHelpers.Substring(URL, (index+1));
				}
			}
			// This separator is appended even when no parameters follow, so the base string can
			// end with '&'.
			sb.Append('&');

			//Create a temporary list to encode
			ObjectList alEncode = new ObjectList();

			for (i=0; i<m_Hashtable.Size(); i++)
			{
				OAuthParameter h = (OAuthParameter)m_Hashtable.Get(i);
				// realm is kept out of the signature but is still sent in the header by
				// BuildAuthorizationString.
				if (h.IsRequestParameter() && (!h.GetName().Equals("realm")) ) {
					alEncode.Add(EncodeParam(h.GetName(), OauthVersion) + "=" + EncodeParam(h.GetValue(), OauthVersion) );
				}
			}
			// The form body is signed only when both it and its content type are set and the type
			// is application/x-www-form-urlencoded, compared without regard to case.
			if( !( (AL.IsNullOrEmpty(DataForm)) || AL.IsNullOrEmpty(FormContentType) )) {
				if(FormContentType.ToLower().Equals ("application/x-www-form-urlencoded")) {
					if(Path.Length > 0) {
						Path += "&";
					}
					Path += DataForm;
				}
			}
					
			// Query and form pairs are taken as already encoded and added unchanged. A pair
			// without '=' is given an empty value, so "flag" becomes "flag=".
			if( Path.Length > 0) {
				ObjectList form_hashtable = new ObjectList();

				ParseKeyValue(Path, "&", form_hashtable);
				ObjectList tempFormtable = new ObjectList();

				for (i=0; i<form_hashtable.Size(); i++)
				{
					tempFormtable.Clear();
					ParseKeyValue((string)form_hashtable.Get(i), "=", tempFormtable); 
					//these are already encoded
					if( tempFormtable.Size() >= 1 ) {
						alEncode.Add((string)tempFormtable.Get(0) + "=" + (tempFormtable.Size() < 2 ? "" : (string)tempFormtable.Get(1)));
					}
				}
			}
			if (alEncode.Size() > 0)
			{
				TextBuilder tempSB = new TextBuilder();
				SortParams(alEncode);
				for (i=0; i < alEncode.Size(); i++) {
					// A '+' from form encoding is rewritten as %20 before the joined list is
					// encoded again, so a space is signed the same way whichever form it arrived
					// in.
					tempSB.Append(AL.Replace((string)alEncode.Get(i), "+", "%20"));
					if (i != (alEncode.Size()-1)){
						tempSB.Append('&');
					}
				}
				sb.Append(EncodeParam(tempSB.ToString(), OauthVersion));
			}
			return sb.ToString();
		}

		/// <summary>
		/// Order matters here. The old signature is removed before the base string is built, so it
		/// is never signed. The timestamp and nonce are replaced on every call before signing, so
		/// each header is unique. The defaults are added only if missing.
		/// </summary>
		private string BuildAuthorizationString(string HttpMethod, string URL, int accesstype) {
			
			//Add any required data to our parameters; timestamp, nonce and signature are renewed
			//on every call
			int OldSignature = ContainsKeyValue("oauth_signature", true);
			if (OldSignature >= 0) {
				m_Hashtable.RemoveAt(OldSignature);
			}
			AddParamIfMissing("oauth_token", Token);
			AddParamIfMissing("oauth_version", GetVersion());
			AddParamIfMissing("oauth_signature_method", GetSignatureMethod());
			AddParamIfMissing("oauth_consumer_key", ConsumerKey);
			AddOrUpdateParam("oauth_timestamp", ""+GenerateTimeStamp());
			AddOrUpdateParam("oauth_nonce", AL.NewNonce());

			// '+' is turned into %2B before decoding, so a literal plus in the secret survives the
			// decode-and-encode cycle. For example "a+b" gives "a%2Bb", while "a%20b" decodes to
			// "a b" and is encoded again.
			string EncodedTokenSecret = AL.PercentEncode(AL.PercentDecode(TokenSecret.Replace("+", "%2B")), true);

			//Do different things depending upon our signature method
			if(SignatureMethod == PLAINTEXT) {
				// In PLAINTEXT the signature is the key itself: the consumer secret as stored,
				// '&', and the encoded token secret.
				AddParamIfMissing("oauth_signature", ConsumerSecret + "&" + EncodedTokenSecret);
			}
			else {
				byte[] HttpString = AL.Utf8Bytes(BuildSignatureBaseString(HttpMethod, URL));
				if(SignatureMethod == HMAC_SHA1){
	
					// The HMAC key is consumerSecret&tokenSecret. With an empty token secret it
					// ends in '&', as in "secret&".
					byte[] SignatureString = AL.Utf8Bytes(ConsumerSecret + "&" + EncodedTokenSecret);
	
					try{
						// The MAC of the UTF-8 base string is Base64-encoded. Any failure is
						// reported as unavailable cryptography.
						AddParamIfMissing("oauth_signature", AL.ToBase64(HmacSha1.ComputeMac(HashAlgorithm.Create("SHA1"), HmacSha1.PrepareKey(HashAlgorithm.Create("SHA1"), SignatureString), HttpString)));
					}
					catch(Exception) {
						throw OAuthErrors.Create("OAuthException", "Cryptographic packages not available, unable to compute HMAC.", new object[0]);
					}
				}
				else if(SignatureMethod == HMAC_SHA256) {
					byte[] SignatureString = AL.Utf8Bytes(ConsumerSecret + "&" + EncodedTokenSecret);
					try {
						// Same key and base string as HMAC-SHA1, but with SHA-256 as the hash.
						AddParamIfMissing("oauth_signature", AL.ToBase64(HmacSha1.ComputeMac(HashAlgorithm.Create("SHA-256"), HmacSha1.PrepareKey(HashAlgorithm.Create("SHA-256"), SignatureString), HttpString)));
					}
					catch(Exception) {
						throw OAuthErrors.Create("OAuthException", "Cryptographic packages not available, unable to compute HMAC.", new object[0]);
					}
				}    
				else if(SignatureMethod == RSA_SHA1){
					// Key bytes set (an RSA private key blob, as ExportCspBlob(true) gives) sign the
					// base string; with none, the signer signs it with a certificate from the store.
					byte[] Signature = null;
					if (StrPrivateKey != null) {
						using (RSACryptoServiceProvider Key = new RSACryptoServiceProvider()) {
							// ImportCspBlob expects the private-key blob format; any other byte
							// layout throws here, outside the try block below.
							Key.ImportCspBlob(StrPrivateKey);
							Signature = Key.SignData(HttpString, "SHA1");
						}
					}
					else {
						RsaSha1Signer Signer = new RsaSha1Signer();
						Signer.B(GetSignatureBaseString(HttpMethod, URL));
						Signer.H(0);
						Signer.T();
						Signer.T(CertStore);
						Signer.m(CertStoreType);
						Signer.r(CertStorePassword);
						Signer.V(AL.DefaultIfEmpty(CertSubject, "*"));
						Signer.j();
						Signature = Signer.p();
					}
					try {
						AddParamIfMissing("oauth_signature", AL.ToBase64(Signature));
					}
					catch(Exception) {
						throw OAuthErrors.Create("OAuthException", "Unable to set the oauth signature.", new object[0]);
					}
				}
			}

			// Header form gives OAuth name="value", pairs. Request form gives name=value& pairs
			// for a query string.
			TextBuilder sb = new TextBuilder();
			String dbl_q = "=\"";
			String coma = "\",";
			
			if(accesstype==SIG_TYPE_HEADER)
			{
				sb.Append("OAuth ");
			}
			else if(accesstype==SIG_TYPE_REQUEST)
			{
				dbl_q = "="; 
				coma = "&";
			}
			/*
			Finally build our authentication string */
			for (int i=0; i<m_Hashtable.Size(); i++)
			{
				OAuthParameter h = (OAuthParameter)m_Hashtable.Get(i);
				if(h.IsRequestParameter())
				{
					sb.Append(h.GetName());
					sb.Append(dbl_q);
					sb.Append(EncodeParam(h.GetValue(), OauthVersion));
					sb.Append(coma);
				}
			}

			/*
			Strip off the last character, then return */
			return StringHelpers.Substring(sb, 0, sb.Length()-1);
		}

		/// <summary>
		/// Posts to the URL. OAuth 1.0 adds a header signed for POST, while OAuth 2.0 relies on the
		/// body already set. An OperationException is held back until the response has been parsed,
		/// so token values in an error reply are still stored.
		/// </summary>
		private void Send2LeggedRequest(string URL, HttpRequestSettings HttpRequestObj, HttpExchange HttpPostData) {

			OperationException Error = null;
			string Resp = null;
			HttpRequestRunner respobj = new HttpRequestRunner();

			try{
				try{
					if(OauthVersion==OAUTH_VERSION_1)
					{
						HttpRequestObj.SetAuthorization(BuildAuthorizationString("POST", URL, SIG_TYPE_HEADER));
					}
					HttpRequestObj.SetUrl(URL);
					Resp = respobj.H(HttpPostData, "POST");
				}catch(OperationException ee){
					Error = ee;
				}
			}finally{
				// A null Resp is replaced from the runner in the finally block, so m_Resp is set
				// even when the POST threw.
				if (Resp == null)
				{
					Resp = respobj.T();
				}
				this.m_Resp = Resp;
			}
			ProcessOrAdd2LeggedResponseValues(Error, Resp);
		}

		/// <summary>
		/// Throws the held error at once only when there is no response text. Otherwise the
		/// response is parsed first and the error is thrown afterwards. Clearing the list also
		/// drops all request parameters, so each request builds its parameters again from the
		/// setters.
		/// </summary>
		private void ProcessOrAdd2LeggedResponseValues(OperationException Error, string strResp)
		{
			int index;
			if (Error != null && AL.IsNullOrEmpty(strResp)) {
				throw Error;
			}
			m_Hashtable.Clear();
			strResp=strResp.Trim();
			//JSON
			if (strResp.StartsWith("{"))
			{
				JSObj.Reset();
				JSObj.M(true);
				JSObj.H("StringProcessingOptions=3");
				JSObj.Parse(strResp);
				JSObj.Select("/");
				// Walks the members of the root object. The selection is reset to the root after
				// each member, so each path is built from "/". Members whose type is NULL are
				// skipped.
				for(int i = 0; i < JSObj.MemberCount(); i++)
				{
					JSObj.Select(JSObj.SelectedPath() + "/" + JSObj.MemberName(i));
					String Type = JSObj.NodeType();
					//skip nulls
					if(!AL.EqualsIgnoreCase(Type, "NULL")) {
						String Key = JSObj.NodeName();
						String Value = JSObj.NodeValue();
						m_Hashtable.Add(new OAuthParameter(Key,Value, false));
					}
					JSObj.Select("/");
				}

			//XML
			}else if (strResp.StartsWith("<"))
			{
				XMLObjHandler.Reset();
				XMLObjHandler.SetValidate(true);
				XMLObjHandler.SetConfig("StringProcessingOptions=1");
				XMLObjHandler.LoadDocument(strResp);
				XMLObjHandler.Select("/");

				// Each child of the root becomes one name/value entry, using the child's name and
				// text.
				for (int i = 0; i < XMLObjHandler.ChildCount(); i++) {
					String Key = XMLObjHandler.ChildName(i);
					String Value = XMLObjHandler.ChildText(i);
					m_Hashtable.Add(new OAuthParameter(Key,Value, false));
				}

			//Plain old form encoded
			}else{
				// The whole body is decoded before it is split on '&' and '=', so the stored
				// values are in decoded form.
				strResp = AL.PercentDecode(strResp);
				ObjectList HT = new ObjectList();
				ParseKeyValue(strResp, "&", HT);

				ObjectList TokenKVPairs = new ObjectList();
				for (index=0; index<HT.Size(); index++)
				{
					TokenKVPairs.Clear();
					string temp = (string)HT.Get(index);
					// The text is split at the first '=' only when both sides are non-empty, so
					// "a=b=c" gives "a" and "b=c". "a=", "=b" and "a" keep the whole text as the
					// name with an empty value. An empty segment gives an empty name and value.
					if((temp.IndexOf('=') > 0) && ( temp.IndexOf('=') < (temp.Length - 1) ) ) {
						String x = StringHelpers.Substring(temp, 0,temp.IndexOf('='));
						String y = StringHelpers.Substring(temp, temp.IndexOf('=')+1);
						TokenKVPairs.Add(x);
						TokenKVPairs.Add(y);
					}else {
						if(!AL.IsNullOrEmpty(temp))
						{
							TokenKVPairs.Add(temp);
							TokenKVPairs.Add("");
						}else{
							TokenKVPairs.Add("");
							TokenKVPairs.Add("");
						}
					}
					m_Hashtable.Add(new OAuthParameter((string)TokenKVPairs.Get(0),(string)TokenKVPairs.Get(1), false) );
				}//for
			}
			// Names are matched without case. oauth_token or access_token sets Token, and
			// oauth_token_secret sets TokenSecret. When a name repeats, the last one wins.
			for (int i = 0; i < m_Hashtable.Size(); i++) {
				OAuthParameter h = (OAuthParameter)m_Hashtable.Get(i);
				if(!h.IsRequestParameter()) {
					String x = h.GetName().ToLower();
					if(x.Equals("oauth_token") || x.Equals("access_token") ) {
						Token = h.GetValue();
					}else if (x.Equals("oauth_token_secret")) {
						TokenSecret = h.GetValue();
					}
				}
			}
			if( Error != null) {
				throw Error;
			}
		}

		/// <summary>
		/// Replaces the value of an existing request parameter, or appends a new one. This lets the
		/// timestamp and nonce be renewed without duplicates.
		/// </summary>
		public void AddOrUpdateParam(string key, string value) {
			int index = ContainsKeyValue(key, true);
			if (index >= 0) {
				((OAuthParameter)m_Hashtable.Get(index)).SetValue(value);
			}
			else {
				m_Hashtable.Add(new OAuthParameter(key, value));
			}
		}

		/// <summary>
		/// Returns the SHA-256 of the UTF-8 text as lowercase hex, 64 characters for any input. Any
		/// exception gives "".
		/// </summary>
		public static string SHA256(string randomString){
			byte[] bytes;
			try{
				System.Security.Cryptography.SHA256Managed crypt = new System.Security.Cryptography.SHA256Managed();
				bytes = crypt.ComputeHash(System.Text.Encoding.UTF8.GetBytes(randomString),0, System.Text.Encoding.UTF8.GetByteCount(randomString));
				TextBuilder SB = new TextBuilder();
				for(int i=0;i< bytes.Length;i++){
					string conv = bytes[i].ToString("x2");
					if(conv.Length==1)
						SB.Append('0');
					SB.Append(conv);
				}
				return SB.ToString();
			}catch(Exception){
				return "";
			}
		}

		/// <summary>
		/// Posts a token request. For OAuth 1.0 the parameters travel in the signed header, and any
		/// form data is sent as the body. For OAuth 2.0 a form body is built from the parameter
		/// list, ExtraParams and the grant rules. The reply sets Token and TokenSecret through
		/// Send2LeggedRequest.
		/// </summary>
		public void GetAccessToken(
			string AccessTokenURL, 
			string Verifier, 
			string RefreshToken, 
			bool UseHash, 
			bool UsingBasicAuth,
			bool SendClientCredentials,
			OrderedNameMap Headers, 
			OrderedNameMap OtherParams, 
			OrderedNameMap ExtraParams) {

			HttpRequestSettings HttpConfigObj = GetHTTPConfigObj(m_Config);
			HttpExchange HttpPostData = new HttpExchange(HttpConfigObj);

			if(UsingBasicAuth) {
				// The Authorization header is cleared after the request.
				HttpConfigObj.SetAuthorization("Basic " + AL.Utf8Base64(ConsumerKey + ":" + ConsumerSecret)); 
			}
			HttpPostData.SetListener((IResponseEvents)new NullOAuthEventHandler());
			// For OAuth 2.0 this body is replaced further down. For OAuth 1.0 it stays, and it is
			// signed when its type is form-urlencoded.
			if(!AL.IsNullOrEmpty(DataForm))
			{
				HttpPostData.SetBody(DataForm);
				HttpConfigObj.SetContentType(FormContentType);
			}
			// Headers are applied as given; a null map adds none.
			if (Headers != null) {
				KeyCursor HeaderKeys = Headers.GetKeyCursor();
				while (HeaderKeys.MoveNext()) {
					string Key = HeaderKeys.Key().ToString();
					HttpConfigObj.SetHeader(Key, Headers.Get(Key).ToString());
				}
			}

			if (AL.IsNullOrEmpty(AccessTokenURL)) {
				throw OAuthErrors.Create("OAuthException", "No access token URL specified.", new object[0]);
			}

			//1.0
			if(OauthVersion==OAUTH_VERSION_1)
			{
				// A verifier is added as oauth_verifier, and it is included in the signature
				// because it is a request parameter.
				if(!AL.IsNullOrEmpty(Verifier)) {
					AddParamIfMissing("oauth_verifier", Verifier);
				}
				if (AL.IsNullOrEmpty(ConsumerKey)) {
					throw OAuthErrors.Create("OAuthException", "No client Id specified in ClientId property.", new object[0]);
				}
				if (AL.IsNullOrEmpty(ConsumerSecret)) {
					throw OAuthErrors.Create("OAuthException", "No client secret specified in ClientSecret property.", new object[0]);
				}
			}
			//2.0
			else if(OauthVersion==OAUTH_VERSION_2)
			{
				TextBuilder sb = new TextBuilder();
				// The grant type is the JWT bearer URN, and the assertion goes under the name set
				// by SetJwtAssertionParamName. When SendClientAuthInHeader is true, client_id and
				// client_secret are added to the body parameters.
				if(m_IsJWTGrant) {
					AddParamIfMissing("grant_type","urn:ietf:params:oauth:grant-type:jwt-bearer");
					AddParamIfMissing(JwtAssertionParamName, JwtAssertion);
					if( SendClientAuthInHeader ) {
						AddParamIfMissing("client_id",ConsumerKey);
						AddParamIfMissing("client_secret",ConsumerSecret);
					}
				}
				else {

					//IMPLICIT cannot request a token
					if (AccessTokenGrantType == IMPLICIT) {
						throw OAuthErrors.Create("OAuthException", "Invalid authorization grant type.", new object[0]);
					}

					if(AccessTokenGrantType == AUTHORIZATIONCODE) {
						if (AL.IsNullOrEmpty(Verifier)) {
							throw OAuthErrors.Create("OAuthException", "No AuthorizationCode specified.", new object[0]);
						}
					}
	  
					// The credential and code block is skipped only when Basic auth is used with
					// the client grant. With Basic auth and any other grant, the code or refresh
					// token is still sent but client_id is not.
					if (!UsingBasicAuth || AccessTokenGrantType != CLIENT) {
						if(SendClientCredentials && !UsingBasicAuth){
							AddParamIfMissing("client_id", ConsumerKey);
							// With UseHash, a hex SHA-256 of "secret|verifier" replaces
							// client_secret. A refresh grant gets no hash here; it gets one from
							// the refresh token further down.
							if (UseHash) {
								if (AccessTokenGrantType != REFRESHTOKEN) {
									AddParamIfMissing("hash", SHA256(ConsumerSecret + "|" + Verifier));
								}
							} else {
								AddParamIfMissing("client_secret", ConsumerSecret);
							}
						}
						if (AccessTokenGrantType != REFRESHTOKEN) {
							// An empty Verifier adds no code, so password and client grants send
							// no code. redirect_uri falls back to the out-of-band URN when no
							// callback is set.
							AddParamIfMissing("code", Verifier);
							if (AL.IsNullOrEmpty(CallbackURL)) {
								AddParamIfMissing("redirect_uri", "urn:ietf:wg:oauth:2.0:oob");
							}else {
								AddParamIfMissing("redirect_uri", CallbackURL);
							}
						} else {
							if (AL.IsNullOrEmpty(RefreshToken)) {
								throw OAuthErrors.Create("OAuthException", "RefreshToken is required to refresh the access token.", new object[0]);
							}
							AddParamIfMissing("refresh_token", RefreshToken);
							if (UseHash && !UsingBasicAuth) {
								AddParamIfMissing("hash", SHA256(ConsumerSecret + "|" + RefreshToken));
							}
						}
					}

					switch (AccessTokenGrantType) {
					case AUTHORIZATIONCODE: AddParamIfMissing("grant_type", "authorization_code"); break;
					case PASSWORD: AddParamIfMissing("grant_type", "password"); break;
					case CLIENT: AddParamIfMissing("grant_type", "client_credentials"); break;
					case REFRESHTOKEN: AddParamIfMissing("grant_type", "refresh_token"); break;
					// WEB_SERVER sends type=web_server instead of a grant_type parameter.
					case WEB_SERVER: AddParamIfMissing("type", "web_server"); break;
					}
				}

				ODataList<string> alSkipList = new ODataList<string>();
				for (int i=0; i<m_Hashtable.Size(); i++)
				{
					OAuthParameter h = (OAuthParameter)m_Hashtable.Get(i);
					if(h.IsRequestParameter())
					{
						// An ExtraParams entry whose key equals an encoded parameter name replaces
						// that value verbatim, and the key is recorded so it is not written twice.
						string LHKey = EncodeParam(h.GetName(), OauthVersion);
						sb.Append(LHKey);
						sb.Append('=');
						string v; 
						if (ExtraParams.ContainsKey(LHKey)) {
							v = (String)ExtraParams.Get(LHKey);
							alSkipList.Add(LHKey);
						}
						else {
							v = EncodeParam(h.GetValue(), OauthVersion);
						}
						sb.Append(v);
						sb.Append('&');
					}
				}

				// The remaining ExtraParams are appended with their keys and values unchanged, so
				// they must already be encoded.
				KeyCursor dec = ExtraParams.GetKeyCursor();
				while( dec.MoveNext() ) {
					string key = (string)dec.Key();
					if(!alSkipList.Contains(key)) {
						sb.Append(key);
						sb.Append('=');
						sb.Append(ExtraParams.Get(key));
						sb.Append('&');
					}
				}

				// Removes the trailing '&'; with no pairs the body is empty.
				if (sb.Length() > 0) {
					HttpPostData.SetBody(StringHelpers.Substring(sb, 0, sb.Length() - 1));
				}else {
					HttpPostData.SetBody("");
				}

				// OAuth 2.0 bodies are always sent as form-urlencoded, whatever FormContentType
				// says.
				HttpConfigObj.SetContentType("application/x-www-form-urlencoded");

			} 
			try{
				Send2LeggedRequest(AccessTokenURL, HttpConfigObj, HttpPostData);
			}
			finally{
				// Runs whether or not the request succeeded. It records the exchange's
				// ResponseContentType in m_Request and releases the exchange.
				m_Request = HttpPostData.ResponseContentType();
				if( UsingBasicAuth) {
					HttpConfigObj.SetAuthorization("");
				}
				HttpPostData.Release();
			}
		}

		/// <summary>
		/// Builds what a caller attaches to a resource request. In request mode the URL is prefixed
		/// and followed by '?' or '&amp;'. OAuth 1.0 appends the signed parameters. For OAuth 2.0,
		/// request mode gives ".../p?x=1&amp;access_token=T". Header mode with TokenUseType 0 gives
		/// "Bearer T" on a new builder, without the URL. Any other TokenUseType in header mode
		/// returns "".
		/// </summary>
		public string GetAuthorizationString(string HttpMethod, string URL) {

			TextBuilder sb = new TextBuilder();
			if( (AccessType == SIG_TYPE_REQUEST) && !AL.IsNullOrEmpty(URL)) {
				sb.Append(URL);
				sb.Append(URL.IndexOf('?') < 0?'?':'&');
			}
			if (OauthVersion==OAUTH_VERSION_1)
			{
				// The URL passed here still holds its query, so those pairs are signed along with
				// the OAuth parameters.
				sb.Append(BuildAuthorizationString(HttpMethod, URL, AccessType));
			}
			else if (OauthVersion==OAUTH_VERSION_2)
			{
				if( AccessType == SIG_TYPE_REQUEST) {
					sb.Append("access_token=");
					sb.Append(EncodeParam(Token, OauthVersion));
				}
				else if(AccessType == SIG_TYPE_HEADER && TokenUseType == 0)
				{
					sb = new TextBuilder();
					sb.Append("Bearer ");
					sb.Append(Token);
				}
			}
			return sb.ToString(); 
		}

		/// <summary>
		/// Runs the OAuth 1.0 request-token step. The key, secret and URL are required, and
		/// oauth_callback falls back to "oob". The reply's oauth_token and oauth_token_secret
		/// become Token and TokenSecret.
		/// </summary>
		public void RequestToken(string RequestTokenURL) {

			if (AL.IsNullOrEmpty(ConsumerKey)) {
				throw OAuthErrors.Create("OAuthException", "No client Id specified in ClientId property.", new object[0]);
			}
			if (AL.IsNullOrEmpty(ConsumerSecret)) {
				throw OAuthErrors.Create("OAuthException", "No client secret specified in ClientSecret property.", new object[0]);
			}
			if (AL.IsNullOrEmpty(RequestTokenURL)) {
				throw OAuthErrors.Create("OAuthException", "No request token URL specified.", new object[0]);
			}

			if (AL.IsNullOrEmpty(CallbackURL)) {
				AddParamIfMissing("oauth_callback", "oob");
			}else{
				AddParamIfMissing("oauth_callback", CallbackURL);
			}

			HttpRequestSettings HttpConfigObj = GetHTTPConfigObj(m_Config);
			HttpExchange HttpPostData = new HttpExchange(HttpConfigObj);
			HttpPostData.SetListener((IResponseEvents)new NullOAuthEventHandler());
			try{
				Send2LeggedRequest(RequestTokenURL, HttpConfigObj, HttpPostData);
			} finally{
				m_Request = HttpPostData.ResponseContentType();
				HttpPostData.Release();
			}
		}

		/// <summary>
		/// Builds the URL the user visits. When extraParams has entries, only those are used: keys
		/// are written raw, values are encoded, and a "token" or "oauth_token" value of
		/// "fromresponse" is replaced with the current Token. Otherwise OAuth 1.0 appends
		/// oauth_token and OAuth 2.0 appends the request parameter list.
		/// </summary>
		public string GetAuthorizationURL(string authorizationURL, OrderedNameMap extraParams) {

			if (AL.IsNullOrEmpty(authorizationURL)) {
				throw OAuthErrors.Create("OAuthException", "No authorization URL specified.", new object[0]);
			}

			TextBuilder authURL = new TextBuilder();
			authURL.Append(authorizationURL);
			authURL.Append(authorizationURL.IndexOf('?') < 0?'?':'&');

			//oAuth 1.0 and 2.0
			if (extraParams.Size() > 0)
			{
				KeyCursor AKeys = extraParams.GetKeyCursor();
				while(AKeys.MoveNext()) {
					object Key = AKeys.Key();
					string Value = (string)extraParams.Get(Key);
					if((Key.Equals("token") || Key.Equals("oauth_token")) && Value.Equals("fromresponse")) {
						Value = Token;
					}
					authURL.Append(Key + "=");
					authURL.Append(EncodeParam(Value, OauthVersion));
					authURL.Append('&');
				}
			}
			else
			{
				if(OauthVersion==OAUTH_VERSION_1)
				{
					if (AL.IsNullOrEmpty(Token)) {
						throw OAuthErrors.Create("OAuthException", "No token specified in Token property.", new object[0]);
					}
					authURL.Append( "oauth_token=");
					authURL.Append(EncodeParam(Token, OauthVersion));
				}else if(OauthVersion==OAUTH_VERSION_2) {
					if (AL.IsNullOrEmpty(ConsumerKey)) {
						throw OAuthErrors.Create("OAuthException", "No client Id specified in ClientId property.", new object[0]);
					}
					// Only code, implicit and web_server grants can be sent to an authorization
					// URL.
					if( (AccessTokenGrantType != AUTHORIZATIONCODE) &&  (AccessTokenGrantType != IMPLICIT)  && 
						(AccessTokenGrantType != WEB_SERVER) ) {
						throw OAuthErrors.Create("OAuthException", "Invalid authorization grant type.", new object[0]);
					}
					AddParamIfMissing("client_id",ConsumerKey);
					// Only the code grant asks for response_type=code. Implicit and web_server
					// both ask for token.
					AddParamIfMissing("response_type",((AccessTokenGrantType == AUTHORIZATIONCODE)  ? "code" : "token"));
					if (AL.IsNullOrEmpty(CallbackURL)) {
						AddParamIfMissing("redirect_uri","urn:ietf:wg:oauth:2.0:oob");
					}else {
						AddParamIfMissing("redirect_uri",CallbackURL);
					}

					// Every request parameter is appended, including any added earlier such as
					// scope entries, in list order.
					for (int i=0; i<m_Hashtable.Size(); i++)
					{
						OAuthParameter h = (OAuthParameter)m_Hashtable.Get(i);
						if(h.IsRequestParameter())
						{
							authURL.Append(EncodeParam(h.GetName(), OauthVersion));
							authURL.Append('=');
							authURL.Append(EncodeParam(h.GetValue(), OauthVersion));
							authURL.Append('&');
						}
					}
				}
			}

			if (authURL.ToString().EndsWith("&")) {
				authURL.SetLength(authURL.Length() - 1);
			}
			return authURL.ToString();
		}

		/// <summary>
		/// Sends a resource-owner password grant with a body built directly, not from the parameter
		/// list. The user and password attributes are cleared on the shared config before the HTTP
		/// settings are built from it. The reply updates Token as in the other token calls.
		/// </summary>
		public void ROPCToken(string TokenURL, string UN, string PW, string scope, OrderedNameMap extraParams, bool UsingBasicAuth) {

			m_Config.SetAttribute("password", (string)null);
			m_Config.SetAttribute("user", (string)null);

			HttpRequestSettings HttpConfigObj = GetHTTPConfigObj(m_Config);
			HttpExchange HttpPostData = new HttpExchange(HttpConfigObj);

			TextBuilder sb = new TextBuilder();
			// Username, password and an optional scope are escaped with AL.EscapeUrl. For example
			// user "a b" gives "grant_type=password&username=" + escape("a b") + "&password=...".
			String data = ("grant_type=password&username=" + AL.EscapeUrl(UN)+"&password=" + AL.EscapeUrl(PW)+ ( (AL.IsNullOrEmpty(scope)) ? "" : ("&scope="+AL.EscapeUrl(scope))));
			sb.Append(data);

			// With Basic auth the client credentials go only in the header. Otherwise each
			// non-empty one is added to the body.
			if(UsingBasicAuth) {
				HttpConfigObj.SetAuthorization("Basic " + AL.Utf8Base64(this.ConsumerKey + ":" + this.ConsumerSecret));
			} else{
				if(!AL.IsNullOrEmpty(this.ConsumerKey)) {
					// client_id and client_secret are encoded like username, password and
					// scope.
					sb.Append("&client_id=").Append(AL.EscapeUrl(this.ConsumerKey));
				}
				if(!AL.IsNullOrEmpty(this.ConsumerSecret)) {
					sb.Append("&client_secret=").Append(AL.EscapeUrl(this.ConsumerSecret));
				}
			}

			KeyCursor Iter = extraParams.GetKeyCursor();
			while(Iter.MoveNext()) {
				String Key = (String)Iter.Key();
				// Keys of the extra parameters are written raw, and only their values are escaped.
				sb.Append("&" + Key + "=" + AL.EscapeUrl((string)extraParams.Get(Key)));
			}
			HttpPostData.SetBody(sb.ToString());
			HttpConfigObj.SetContentType("application/x-www-form-urlencoded");
			try{
				Send2LeggedRequest(TokenURL, HttpConfigObj, HttpPostData);
			} finally{
				m_Request = HttpPostData.ResponseContentType();
				HttpPostData.Release();
			}
		}

		//Form data posted with the token request
		public void SetFormData(string p)
		{
			// The form data is used in two places: BuildSignatureBaseString signs it, and
			// GetAccessToken sends it as the OAuth 1.0 body.
			DataForm = p;
		}
		public void SetFormContentType(string p)
		{
			FormContentType = p;
		}

		public void SetSendClientAuthInHeader(bool S)
		{
			this.SendClientAuthInHeader = S;
		}

		public void SetJwtAssertionParamName(string L) {
			JwtAssertionParamName = L;
		}

		/// <summary>
		/// Returns null for a null config. Each call builds new settings from the shared item, so
		/// attributes set on it earlier carry over.
		/// </summary>
		private static HttpRequestSettings GetHTTPConfigObj(OperationItem aConfig) {
			if (aConfig == null) {
				return null;
			}
			// Gives token requests the pool key "OAuthOputils" only when CountIndexed does not report a
			// positive value for connectionpoolkey.
			if (aConfig.CountIndexed("connectionpoolkey") <= 0) {
				aConfig.SetAttribute("connectionpoolkey", "OAuthOputils");
			}
			return new HttpRequestSettings(aConfig);
		}

		/// <summary>
		/// The current OauthVersion is passed at each call. OAuth 1.0 uses AL.PercentEncode and any
		/// other version uses AL.EscapeUrl, so the same value can encode differently after
		/// SetVersion.
		/// </summary>
		private static string EncodeParam(string value, int version) {
			if (version == OAUTH_VERSION_1) {
				return AL.PercentEncode(value);
			}
			return AL.EscapeUrl(value);
		}
	} //ends OAuthUtils

	/// <summary>
	/// Every callback has an empty body, so events raised by the token exchanges are discarded.
	/// </summary>
	internal sealed class NullOAuthEventHandler : IResponseEvents, IResponseLevelEnd {

		public void l(int code, string text) {
		}
		public void h(string name, int index, string value) {
		}
		public void w(int code, string text) {
		}
		public void q(int code) {
		}
		public void d(int code, string text) {
		}
		public void M(string name, string value) {
		}
		public void q(int code, string text, string value) {
		}
		public void g(string name, bool[] flags) {
		}
		public void t(string name, string uri, string url, string tokenName, string tokenValue, bool refresh) {
		}
		public void c(byte[] data, string name, string value, string text, bool[] accept) {
		}
		public void n(string text) {
		}
		public void l(int code) {
		}
		public void n(string name, int index, string value) {
		}
		public void c(int code, long position, int length, byte[] data) {
		}
	}
#endregion
}

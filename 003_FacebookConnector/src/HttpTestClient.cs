/*
 * Sends an HTTP request for the connector, either over the network or against a scripted test
 * file, and exposes the result through the base class's response accessors. Execute checks the
 * __httptestfile setting in requestContext. On the network path it configures a fresh HttpRequest
 * from the inherited fields (auth, proxy, firewall, headers, body by method), sends it with this
 * object as its IConnectionListener, and decodes the reply. Otherwise ValidateRequest reads
 * directives from the test file, checks the submitted URL, method and body against expected lines,
 * and loads scripted response lines and headers. Both paths leave the body text in accept2, its
 * bytes in fileData and headers in responseParams, which the accessor overrides read back.
 * Multipart bodies share one boundary, created lazily by CreateBoundary and reused by
 * BuildFormData, AddFormFile and Execute.
 */
using System;
using System.IO;
using System.Xml;
using System.Data;
using System.Net;
using System.ComponentModel;
using System.CodeDom.Compiler;
using System.Security.Cryptography.X509Certificates;

using DotNetXmlDocument = System.Xml.XmlDocument;

namespace FacebookConnector
{
	#pragma warning disable
	internal partial class HttpTestClient : OAuthHttpRequest, IConnectionListener
	{
		/// <summary>
		/// Returned by GetBanner and set as the UserAgent on each network request Execute builds.
		/// </summary>
		protected internal string ProviderBanner = "EvdeFen Data Provider Engine - www.provider-engine.example - Accepts: gzip";
		/// <summary>
		/// Holds the data from the most recent StoreBody callback.
		/// </summary>
		private byte[] mockResponseLines = null;
		/// <summary>
		/// Collects each header string passed to AddHeader, in arrival order.
		/// </summary>
		private ElementList mockResponseHeaders = new ElementList();
		/// <summary>
		/// The status-line parts are filled by OnStart, OnStatus and OnError and joined by
		/// ResponseText. Before any callback, the defaults yield "HTTP/1.1 0 " with a trailing
		/// space.
		/// </summary>
		private string responseMessage = "";
		private int responseCode = 0;
		private string responseVersion = "1.1";
		/// <summary>
		/// When set, each listener callback passes its arguments on to this object before or
		/// alongside the local bookkeeping, and ValidateRequest replays the scripted body to it in
		/// chunks.
		/// </summary>
		private IConnectionListener mockRequestCallback = null;
		public HttpTestClient() : base() {
		}
		
		/// <summary>
		/// The boundary token is stored in errorMessage and embeds DateTime.Now.Ticks, so
		/// boundaries from different calls differ. requestData receives the encoded delimiter line,
		/// the token prefixed by "--", which the multipart builders copy between parts. Every
		/// caller runs this only when StringHelper.Df reports errorMessage, so one token serves a
		/// whole body.
		/// </summary>
		private void CreateBoundary(){
			errorMessage = "####MelmeTro.IHttpService."+Convert.ToString(DateTime.Now.Ticks)+".MelmeTro.IHttpService####";
			requestData = StringHelper.Dm("--" + errorMessage,encodingName);
		}
		 
		/// <summary>
		/// Acts as the test-mode transport: it checks what Execute would have sent against the test
		/// file, then installs the scripted reply in accept2, fileData and responseParams. Any
		/// mismatch or malformed directive ends the call with an HttpClientException.
		/// </summary>
		public void ValidateRequest() {
			string testFile = StringHelper.E(this.requestContext.Bm("__httptestfile"));
			
			// The separator is taken from the file itself: CRLF if present, else LF, else the
			// empty string. With no separator the directive loop is skipped, so no ranges get set
			// and nothing is validated.
			string lineBreak = "\r\n";
			if (!(testFile.IndexOf("\r\n") <= -1)) {
			} else if ( !(testFile.IndexOf("\n") <= -1) ){
				lineBreak = "\n";
			}else {
				lineBreak = "";
			}
			
			// XML comparison is the default unless a ValidateRequest= directive names another
			// type.
			string validationType = "xml";
			
			// Each range stays -1 until a directive sets it; directive numbers count lines from 1.
			int headerNumberStart = -1;
			int headerNumberEnd = -1;
			int requestStart = -1;
			int requestEnd = -1;
			int responseStart = -1;
			int responseEnd = -1;
			bool caseSensitive = true;
			
			
			// lines is indexed from 0 while directive numbers count from 1, which is why every
			// range and jump below subtracts one.
			string[] lines = StringHelper.DO(testFile, lineBreak);
			if(lineBreak.Length > 0) {
				int indx = 0;
				int ctr = 0;
				while(true) {
					// A NextData target beyond the end of lines fails the test here.
					if( indx >= lines.Length) throw new HttpClientException("The working line: " + indx + " is greater than file lines.");
					
					int nextdata = -1;
					// Directives are read from the pieces in lineset. Each piece is trimmed and
					// its prefix matched case-insensitively, while the text after the prefix keeps
					// its case.
					string[] lineset = StringHelper.DL(lines[indx], '|');

					for(int li = 0; li < lineset.Length; li++) {
						lineset[li] = lineset[li].Trim();
						if (lineset[li].ToLower().StartsWith("requestlines=")) {
							// 13 is the length of "requestlines=", so only "start,end" remains. A
							// value with no comma, or one that begins with a comma, leaves the
							// range at -1. The same pattern uses 14 and 16 for the response
							// directives below.
							lineset[li] = lineset[li].Substring(13);
							if (lineset[li].IndexOf(",") > 0 && lineset[li].IndexOf(",") < lineset[li].Length) {
								requestStart = StringHelper.DX(lineset[li].Substring(0, lineset[li].IndexOf(",")));
								requestEnd = StringHelper.DX(lineset[li].Substring(lineset[li].IndexOf(",") + 1));
							}
						} else if (lineset[li].ToLower().StartsWith("responselines=")) {
							lineset[li] = lineset[li].Substring(14);
							if (lineset[li].IndexOf(",") > 0 && lineset[li].IndexOf(",") < lineset[li].Length) {
								responseStart = StringHelper.DX(lineset[li].Substring(0, lineset[li].IndexOf(",")));
								responseEnd = StringHelper.DX(lineset[li].Substring(lineset[li].IndexOf(",") + 1));
							}
						} else if (lineset[li].ToLower().StartsWith("responseheaders=")) {
							lineset[li] = lineset[li].Substring(16);
							if (lineset[li].IndexOf(",") > 0 && lineset[li].IndexOf(",") < lineset[li].Length) {
								headerNumberStart = StringHelper.DX(lineset[li].Substring(0, lineset[li].IndexOf(",")));
								headerNumberEnd = StringHelper.DX(lineset[li].Substring(lineset[li].IndexOf(",") + 1));
							}
						} else if (lineset[li].ToLower().StartsWith("validaterequest=")) {
							// 16 is the length of "validaterequest="; the value is lowercased only
							// when compared below.
							validationType = lineset[li].Substring(16);
						} else if (lineset[li].ToLower().Equals("caseinsensitive")) {
							// The piece must be exactly "caseinsensitive". It relaxes name, prefix
							// and attribute-name comparisons in CompareXml and CompareJson, but
							// never value comparisons.
							caseSensitive = false;
						}else if (lineset[li].ToLower().StartsWith("nextdata=")) {
							// NextData gives the 1-based line of the next directive block, which
							// the loop visits as index nextdata - 1.
							nextdata = StringHelper.DX(lineset[li].Substring(9));
						}else if (lineset[li].ToLower().StartsWith("validateurl=")) {
							string validurl = lineset[li].Substring(12);
							// The URL comparison is exact and case-sensitive. The method
							// comparison below goes through StringOps.EqualsIgnoreCase instead.
							if (!validurl.Equals(this.requestUrl)) {
								throw new HttpClientException("The submitted url does not match the expected url.\r\nSubmitted " + this.requestUrl + ".\r\nExpected " + validurl);
							}
						}else if (lineset[li].ToLower().StartsWith("validatehttpmethod=")) {
							string validmethod = lineset[li].Substring(19);
							if (!StringOps.EqualsIgnoreCase(validmethod, this.method)) {
								throw new HttpClientException("The submitted method does not match the expected method. Submitted " + this.method + ". Expected " + validmethod + ".");
							}
						}
					}
					// A visited line without NextData ends the chain without advancing DataLines,
					// so later calls keep reusing this last block.
					if(nextdata == -1 ) {
						break;
					}
					// Stopping at hop DataLines and incrementing it is what moves the next call
					// one block further along the chain.
					if (ctr == DataLines) {
						DataLines++;
						break;
					}
					ctr++;
					indx = nextdata - 1;
				}
			}

			// requests gathers the expected body and responses the scripted reply. populated
			// records that a RequestLines directive appeared, which alone turns body validation
			// on.
			string requests = "";
			string responses = "";
			bool populated = false;
			
			if(requestEnd > -1 || requestStart > -1){
				populated = true;
				// The range must satisfy 1 <= start <= end <= lines.Length. For RequestLines=5,7,
				// lines[4] through lines[6] are joined, each followed by CRLF regardless of the
				// file's own separator.
				if(requestEnd > requestStart -1 && requestStart -1 > -1 && requestEnd <= lines.Length ){
					for(int i = requestStart -1 ; i < requestEnd; i++){
						requests = requests + lines[i] + "\r\n";
					}
				}else{
					throw new HttpClientException("There is a problem with the test. Please make sure the RequestLines are set properly.");
				}
			}
			
			// ResponseHeaders lines are split at the first ": " and stored under the lowercased
			// name, the same form Execute uses for real replies. Any exception while splitting a
			// line is reported as a test-setup error. These headers do not turn on body
			// validation.
			if(headerNumberEnd > -1 || headerNumberStart > -1 ){
				if (headerNumberEnd > (headerNumberStart - 1) && (headerNumberStart - 1) > -1 && headerNumberEnd <= lines.Length ) {
					for (int i = headerNumberStart - 1 ; i < headerNumberEnd; i++) {
						string hval = lines[i];
						try {
							string hkey = StringOps.Substring(hval, 0, hval.IndexOf(": "));
							string hvalue = StringOps.Substring(hval, hval.IndexOf(": ") + 2);
							this.responseParams.y(hkey.ToLower(), hvalue);
						}
						catch (System.Exception ex) {
							throw new HttpClientException("There is a problem with the test. Please make sure the ResponseHeaders are specified properly.");
						}
					}
				} else {
					throw new HttpClientException("There is a problem with the test. Please make sure the ResponseHeaders are set properly.");
				}
			}
			
			// ResponseLines follow the same range rule as RequestLines and become the scripted
			// body, also CRLF-joined. With no range, responses stays empty.
			if(responseEnd > -1 || responseStart > -1){
				if(responseEnd > responseStart -1 && responseStart -1 > -1 && responseEnd <= lines.Length ){
					for(int i = responseStart -1 ; i < responseEnd ; i++){
						responses = responses + lines[i] + "\r\n";
					}
				}else{
					throw new HttpClientException("There is a problem with the test. Please make sure the ResponseLines are set properly.");
				}
			}
			
			if(populated){
				// filePath carries the submitted body, so an expected request paired with a body
				// that StringHelper.Df reports fails before any comparison.
				if (StringHelper.Df(this.filePath)) {
					throw new HttpClientException("Component failed to submit postdata when postdata was expected.");
				} else if (validationType.ToLower().Equals("xml")) {
					// Both documents are loaded from strings and positioned at /[1] before
					// CompareXml walks them in step. The actual body is passed first, matching
					// CompareXml's cmp, exp parameter order.
					XmlDocumentWrapper actualDoc = new XmlDocumentWrapper();
					XmlDocumentWrapper expectedDoc = new XmlDocumentWrapper();

					actualDoc.Resolve("ResolveXPathOnSet=false");
					expectedDoc.Resolve("ResolveXPathOnSet=false");
					
					actualDoc.Execute(this.filePath);
					expectedDoc.Execute(requests);
					
					actualDoc.SetSql("/[1]");
					expectedDoc.SetSql("/[1]");
					this.CompareXml(actualDoc, expectedDoc, caseSensitive);
				}else if (validationType.ToLower().Equals("json") ) {
					// JSON documents start at the root path "/", and CompareJson descends from
					// there with the same actual-then-expected order.
					JsonDocumentWrapper actualJson = new JsonDocumentWrapper();
					JsonDocumentWrapper expectedJson = new JsonDocumentWrapper();
					actualJson.SetText(filePath);
					expectedJson.SetText(requests);
					actualJson.SetValue("/");
					expectedJson.SetValue("/");
					CompareJson(actualJson, expectedJson, caseSensitive);					
				}else if( validationType.ToLower().Equals("text") ) {
					// Text mode ignores surrounding whitespace but is always case-sensitive,
					// whatever CaseInsensitive says.
					if (!requests.Trim().Equals(this.filePath.Trim())) {
						throw new HttpClientException("The submitted request text does not match the expected request text.");
					}
				}else {
					throw new HttpClientException("Unable to validate a request of type " + validationType + ". Only XML, JSON, and TEXT are currently supported.");
				}
			}
			
			
			// The scripted reply replaces any previous body, even when no ResponseLines were given
			// and responses is empty.
			this.accept2 = responses;
			
			this.fileData = StringHelper.Tf(responses);
			
			// The body is replayed in slices of at most 1024 bytes, reported as direction 1 with
			// percent 10. For 2500 bytes, start moves 0 to 1024 to 2048 to 2500, giving chunks of
			// 1024, 1024 and 452.
			if (this.mockRequestCallback != null) {
				int start = 0;

				while(start < fileData.Length) {
					int run = start;
					start += (start + 1024 < fileData.Length) ? 1024 : (fileData.Length - start);
					byte[] nextChunk = new byte[start - run];
					for(int p = 0; p < nextChunk.Length; p++) {
						nextChunk[p] = fileData[run + p];
					}
					this.mockRequestCallback.OnChunk(1, start - run, 10, nextChunk);
				}
			}
		}
		
		/// <summary>
		/// Walks the actual (cmp) and expected (exp) documents in step from their current
		/// positions. It checks name, prefix, child count, attribute count, each attribute by
		/// position, and then the element value, before recursing into children. The first
		/// difference throws, so the message names the earliest mismatch in document order.
		/// </summary>
		private void CompareXml(XmlDocumentWrapper cmp, XmlDocumentWrapper exp, bool caseSensitive) {
			//Check the name of the xml element here
			if (!((caseSensitive || exp.GetCursorName().ToLower().Equals(cmp.GetCursorName().ToLower())) && (!caseSensitive || exp.GetCursorName().Equals(cmp.GetCursorName())))) {
				throw new HttpClientException("Element names do not match. Expected " + exp.GetCursorName() + " but found " + cmp.GetCursorName());
			}
			//Check the prefix of the xml element here
			if (!((caseSensitive || exp.GetTableName().ToLower().Equals(cmp.GetTableName().ToLower())) && (!caseSensitive || exp.GetTableName().Equals(cmp.GetTableName())))) {
				throw new HttpClientException("Prefixes do not match. For element " + exp.GetCursorName() + " expected prefix " + exp.GetTableName() + " but found " + cmp.GetTableName());
			}
			
			//Check the number of child elements here
			if (!(exp.CountColumns() == cmp.CountColumns())) {
				throw new HttpClientException("Children count does not match for element " + exp.GetCursorName() + ".");
			}
			//Check the number of attributes here
			if(!(exp.CountMembers() == cmp.CountMembers())){
				throw new HttpClientException("Attribute count does not match for element " + exp.GetCursorName() + ".");
			}
			
			//Check the attributes, attribute prefixes, and attribute values here
			for(int i = 0; i < exp.CountMembers(); i++){
				//attribute name
				if (!((caseSensitive && exp.GetMemberKey(i).Equals(cmp.GetMemberKey(i)) ) || (!caseSensitive && exp.GetMemberKey(i).ToLower().Equals(cmp.GetMemberKey(i).ToLower())))) {
					throw new HttpClientException("Attributes do not match for element " + exp.GetCursorName() + ". Expected attribute named " + exp.GetMemberKey(i) + " but instead found " + cmp.GetMemberKey(i) + ".");
				}
				//attribute prefixes
				if(!((caseSensitive && exp.GetMemberLabel(i).Equals(cmp.GetMemberLabel(i)) ) || (!caseSensitive && exp.GetMemberLabel(i).ToLower().Equals(cmp.GetMemberLabel(i).ToLower())))) {
					throw new HttpClientException("Attribute prefixes do not match for element " + exp.GetCursorName() + " attribute " + exp.GetMemberKey(i) + ". Expected prefix " + exp.GetMemberLabel(i) + " but instead found " + cmp.GetMemberLabel(i) + ".");
				}
				//attribute value
				if (!exp.GetMemberName(i).Equals(cmp.GetMemberName(i))) {
					throw new HttpClientException("Attribute values do not match for element " + exp.GetCursorName() + " attribute " + exp.GetMemberKey(i) + ". Expected value " + exp.GetMemberName(i) + " but instead found " + cmp.GetMemberName(i) + ".");
				}
			}
			
			//check the element value is expected
			if (exp.GetQualifier() != "*" && !exp.GetQualifier().Equals(cmp.GetQualifier())) {
				throw new HttpClientException("Element values do not match. Expected element " + exp.GetCursorName() + " to have value " + exp.GetQualifier() + ", but instead found " + cmp.GetQualifier() + ".");
			}
			
			//For each child node call this function
			for(int i = 0; i < exp.CountColumns(); i++){
				string orignalwd = exp.GetCatalog();
				
				
				exp.SetSql(orignalwd + "/[" + (i+1) + "]");
				cmp.SetSql(orignalwd + "/[" + (i+1) + "]");
				
				this.CompareXml(cmp, exp, caseSensitive);
				
				exp.SetSql(orignalwd);
				cmp.SetSql(orignalwd);
			}
		}
		
		/// <summary>
		/// Applies the CompareXml scheme to JSON: name, child count, exact value, then children in
		/// order. There are no prefixes or attributes to check, and no "*" wildcard.
		/// </summary>
		private void CompareJson(JsonDocumentWrapper cmp, JsonDocumentWrapper exp, bool caseSensitive) {
			//Check the name of the json element here
			if (!((caseSensitive || exp.GetValue().ToLower().Equals(cmp.GetValue().ToLower())) && (!caseSensitive || exp.GetValue().Equals(cmp.GetValue())))) {
				throw new HttpClientException("Element names do not match. Expected " + exp.GetValue() + " but found " + cmp.GetValue());
			}
			
			//Check the number of child elements here
			if (!(exp.CountRows() == cmp.CountRows())) {
				throw new HttpClientException("Children count does not match for element " + exp.GetValue() + ".");
			}
			
			//check the element value is expected
			if (!exp.GetText().Equals(cmp.GetText()) ) {
				throw new HttpClientException("Element values do not match. Expected element " + exp.GetValue() + " to have value " + exp.GetText() + ", but instead found " + cmp.GetText() + ".");
			}
			
			//For each child node call this function
			for(int i = 0; i < exp.CountRows(); i++){
				
				// Both cursors move to child i+1 via the expected side's path and are restored to
				// it afterwards.
				string orignalwd = exp.GetName();
				
				
				exp.SetValue(orignalwd + "/[" + (i+1) + "]");
				cmp.SetValue(orignalwd + "/[" + (i+1) + "]");
				
				this.CompareJson(cmp, exp, caseSensitive);
				
				exp.SetValue(orignalwd);
				cmp.SetValue(orignalwd);
			}
		}

		/// <summary>
		/// Uses the network path when StringHelper.Df reports the __httptestfile setting in
		/// requestContext; otherwise it delegates to ValidateRequest. The HttpRequest is built
		/// fresh for each call, and it is disposed in the finally block whether the request
		/// succeeds or fails.
		/// </summary>
		protected internal override void Execute() {
			if (StringHelper.Df(this.requestContext.Bm("__httptestfile"))) {
			//  Normal data retrieval
			HttpRequest httpClient = new HttpRequest(this);
			
			httpClient.mq("OutBufferSize=0x10100");
			httpClient.mq("InBufferSize=0x10100");
			httpClient.mq("SynchronizeEvents=false");
			httpClient.mq("SSLIncludeCertChain=True");

			// UsePlatformHTTP is read from requestContext, and isSending adds the managed-security
			// setting; each only adds a setting to this new client.
			bool useplatform = StringHelper.Dh(this.requestContext.Bm("UsePlatformHTTP"), false);
			if (useplatform) {
				httpClient.mq("UsePlatformHTTPClient=true");
			}
			if (isSending ) {
				httpClient.mq("UseManagedSecurityAPI=true");
			}
			httpClient.b(true);
			httpClient.mq("UserAgent=" + GetBanner());
			// redirectLocation and redirectUrl are quoted before being placed into the
			// RecordToFile and Authorization settings.
			if (!StringHelper.Df(this.redirectLocation) ) {
				httpClient.mq("RecordToFile=\"" + redirectLocation + "\"");
			}
			
			if (!StringHelper.Df(this.redirectUrl)) {
				httpClient.mq("Authorization=\"" + this.redirectUrl + "\"");
			}
			
			// Each entry in fileNames is passed to mq unchanged, as an extra raw setting.
			if (fileNames != null && fileNames.Length > 0) {
				for(int i = 0; i < fileNames.Length; i++) {
					httpClient.mq(fileNames[i]);
				}
			}
			
			// The response state is cleared before sending, so nothing from an earlier call shows
			// through if this one fails early.
			accept2 = null;
			responseHeaders = new CaseInsensitiveMap();
			responseParams = new CaseInsensitiveMap();
			httpClient.mr(requestUrl);

			// The userAgent field is mapped to the code passed to httpClient.X: basic 0, digest 1,
			// none 3, ntlm 4, negotiate 5. Any other value makes no call.
			if (!StringHelper.Df(userAgent)) {
				if (StringOps.EqualsIgnoreCase(userAgent, "basic")) {
					httpClient.X(0);
				} else if (StringOps.EqualsIgnoreCase(userAgent, "digest")) {
					httpClient.X(1);
				}else if (StringOps.EqualsIgnoreCase(userAgent, "none")) {
					httpClient.X(3);
				}else if (StringOps.EqualsIgnoreCase(userAgent, "ntlm")) {
					httpClient.X(4);
				}else if (StringOps.EqualsIgnoreCase(userAgent, "negotiate")) {
					httpClient.X(5);
				}
			}
			
			if (!StringHelper.Df(referer)) {
				httpClient.mq("KerberosSPN=\"" + referer + "\"");
			}
			
			// A POST with requestKind "querystring" is turned into a GET here, with postParams
			// appended to the URL. Because this.method is overwritten, the later body and send
			// steps take their GET paths.
			if (StringOps.EqualsIgnoreCase(method, "post")) {
				if (!StringHelper.Df(requestKind) && StringOps.EqualsIgnoreCase(requestKind, "querystring")) {
					this.method = "get";
					httpClient.mr(requestUrl + "?" + base.BuildQueryString(this.postParams));
				}
			}
			httpClient.mq("HTTPVersion=" + this.httpVersion);
			
			// A failure opening the bearerToken stream is rethrown with only the original message.
			if (this.bearerToken != null) {
				Stream stream = null;
				
				try {
					stream = StringHelper.h(requestContext, this.bearerToken);
				}catch(Exception ex){
					throw new HttpClientException(ex.Message);
				}
				httpClient.mu(stream);
			}

			if (this.keepAlive) {
				httpClient.ml(1);
			} else {
				httpClient.ml(0);
			}
			
			//  Process any headers
			if (this.queryParams != null && this.queryParams.b() > 0) {
				KeyEnumerator keys = this.queryParams.C();
				while (keys.Fu()) {
					string key = (string) keys.Fm();
					httpClient.h(key, (string)this.queryParams.t(key));
				}
			}
			
			// Headers are joined as "name: value" lines separated by CRLF. A value that
			// StringHelper.Df reports is sent as two double quotes. The Substring end is
			// headerText.D() minus 2, the length of the trailing CRLF, so {A: 1, B: 2} becomes "A:
			// 1\r\nB: 2".
			if (this.headers != null && this.headers.b() > 0) {
				StringAppender headerText = new StringAppender();
				KeyEnumerator keys = this.headers.C();
				while (keys.Fu()) {
					string key = (string) keys.Fm();
					string value = (string)this.headers.t(key);
					headerText.Append(key);
					headerText.Append(": ");
					if (StringHelper.Df(value)) {
						headerText.Append("\"\"");
					} else {
						headerText.Append(value);
					}
					headerText.Append("\r\n");
				}
				
				httpClient.mP(headerText.ToString().Substring(0, headerText.D() - 2));
			}
			
			if (!StringHelper.Df(this.fileName)) {
				httpClient.mS(this.fileName);
			}
			
			httpClient.mJ(this.timeoutSeconds);
			
			if (!StringHelper.Df(this.jsonp)) {
				httpClient.mH(this.jsonp);
			}
			
			if (!StringHelper.Df(this.contentType)) {
				httpClient.mc(this.contentType);
			}
			
			if (!StringHelper.Df(this.contentEncoding)) {
				httpClient.me(this.contentEncoding);
			}
			
			// The comparison is exact, so only lowercase "true" enables this, and it also skips
			// the proxy block below.
			if(followRedirects.Equals("true")) {
				httpClient.mq("RaiseProxyReadErrors=false");
				httpClient.mb(true);
			}
			
			//  Handle the proxy
			if (!StringHelper.Df(charset) && !followRedirects.Equals("true")) {
				httpClient.D(charset, this.timeout);
				string proxyAuth = ProxyPassword();
				if (!StringHelper.Df(proxyAuth)) {
					if (StringOps.EqualsIgnoreCase(proxyAuth, "basic")) {
						httpClient.mo(0);
					} else if (StringOps.EqualsIgnoreCase(proxyAuth, "digest")) {
						httpClient.mo(1);
					}else if (StringOps.EqualsIgnoreCase(proxyAuth, "proprietary")) {
						httpClient.mo(2);
					}else if (StringOps.EqualsIgnoreCase(proxyAuth, "none")) {
						httpClient.mo(3);
					}else if (StringOps.EqualsIgnoreCase(proxyAuth, "ntlm")) {
						httpClient.mo(4);
					}else if (StringOps.EqualsIgnoreCase(proxyAuth, "negotiate")) {
						httpClient.mo(5);
					}
				}
					
				if (!StringHelper.Df(this.proxyHost)) {
					httpClient.md(this.proxyHost);
				}
			
				if (!StringHelper.Df(this.proxyUser)) {
					httpClient.mX(this.proxyUser);
				}
				
				string proxyAuthorization = CertPath();
				if (!StringHelper.Df(proxyAuthorization)) {
					httpClient.mq("ProxyAuthorization=" + proxyAuthorization);
				}
				
				// ProxyMode() is mapped to mI codes: auto 0, always 1, never 2, tunnel 3; other
				// values make no call.
				string proxySsl = ProxyMode();
				if (StringOps.EqualsIgnoreCase(proxySsl, "auto")) {
					httpClient.mI(0);
				} else if (StringOps.EqualsIgnoreCase(proxySsl, "always")) {
					httpClient.mI(1);
				}else if (StringOps.EqualsIgnoreCase(proxySsl, "never")) {
					httpClient.mI(2);
				}else if (StringOps.EqualsIgnoreCase(proxySsl, "tunnel")) {
					httpClient.mI(3);
				}
			}
			String firewallHost = CertPassword();
			
		
			// The firewall block runs when CertPassword() gives a value. The user and RetryUrl()
			// are passed only when ProxyServer() gives a user, and Boundary() is mapped to t
			// codes: none 0, tunnel 1, socks4 2, socks5 3.
			if (!StringHelper.Df(firewallHost)) {
				httpClient.N();
				httpClient.A(CertPassword());
				httpClient.N(this.Port());
				string firewallUser = ProxyServer();
				if (!StringHelper.Df(firewallUser)) {
					httpClient.Z(firewallUser);
					httpClient.y(this.RetryUrl());
				}
				
				string firewallType = Boundary();
				if (StringOps.EqualsIgnoreCase(firewallType, "none")) {
					httpClient.t(0);
				} else if (StringOps.EqualsIgnoreCase(firewallType, "tunnel")) {
					httpClient.t(1);
				}else if (StringOps.EqualsIgnoreCase(firewallType, "socks4")) {
					httpClient.t(2);
				}else if (StringOps.EqualsIgnoreCase(firewallType, "socks5")) {
					httpClient.t(3);
				}
			}

			// postData starts as filePath in encodingName and is sent as-is for PATCH, PUT and
			// plain POST; the multipart paths replace it.
			byte[] postData = StringHelper.Dm(this.filePath, this.encodingName);
			if (StringOps.EqualsIgnoreCase(this.method, "patch")) {
				httpClient.mm("PATCH");
				httpClient.q(this.outputFile);
				httpClient.mg(postData);
			}else if (StringOps.EqualsIgnoreCase(this.method, "put")) {
				httpClient.mm("PUT");
				httpClient.q(this.outputFile);
				httpClient.mg(postData);
			}else if (StringOps.EqualsIgnoreCase(method, "post")) {
				httpClient.q(this.outputFile);
				
				if (StringOps.EqualsIgnoreCase(this.requestKind, "querystring")) {
					httpClient.mr(requestUrl + "?" + base.BuildQueryString(this.postParams));
					httpClient.mm("GET");
				}else if ( StringOps.EqualsIgnoreCase(this.requestKind, "multipartformdata") ) {
					//Multipart form data for post
					if (StringHelper.Df(this.errorMessage)) {
						this.CreateBoundary();
					}

					httpClient.mm("POST");
					httpClient.q("multipart/form-data; boundary=\"" + this.errorMessage + "\"");

					postData = new byte[1];
					postData[0] = 10;
					int offset = postData.Length;
					// With a 40-byte delimiter, postData grows to 42 bytes: byte 0 is LF, bytes 1
					// to 40 are the delimiter, and byte 41 is LF.
					postData = this.ResizeBuffer(postData, postData.Length + this.requestData.Length + 1);
					this.CopyBytes(this.requestData, postData, offset);
					
					postData[postData.Length - 1] = 10;
					byte[] fields = StringHelper.Dm(this.BuildFormData(this.postParams), this.encodingName);
					offset = postData.Length;
					postData = this.ResizeBuffer(postData, postData.Length + fields.Length);
					this.CopyBytes(fields, postData, offset);
					postData = this.CloseBoundary(postData);

					httpClient.mg(postData);
				} else {
					httpClient.mm("POST");
					
					// An empty body falls back to postParams encoded as a query string.
					if(postData == null || postData.Length == 0) {
						postData = StringHelper.Dm(base.BuildQueryString(this.postParams), this.encodingName);
					}
					
					// The form-urlencoded type is applied only when the client reports no type
					// already set.
					string currentType = httpClient.C();
					if (StringHelper.Df(currentType)) {
						httpClient.q("application/x-www-form-urlencoded");
					}
					
					httpClient.mg(postData);
				}
			}else if (StringOps.EqualsIgnoreCase(this.method, "get")) {
				httpClient.mm("GET");
			}else if (StringOps.EqualsIgnoreCase(this.method, "delete")) {
				httpClient.mm("DELETE");
			}else if (StringOps.EqualsIgnoreCase(this.method, "upload")) {
				if (StringHelper.Df(this.errorMessage)) {
					this.CreateBoundary();
				}

				httpClient.mm("POST");
				httpClient.q("multipart/form-data; boundary=\"" + this.errorMessage + "\"");

				postData = new byte[0];
				postData = this.ResizeBuffer(postData, this.requestData.Length + 1);
				this.CopyBytes(this.requestData, postData, 0);
				
				postData[this.requestData.Length] = 10;

				// The postParams fields are appended only when responseData holds bytes.
				if (this.responseData != null && this.responseData.Length > 0) {
					int offset = postData.Length;
					byte[] fields = StringHelper.Dm(this.BuildFormData(this.postParams), this.encodingName);
					postData = this.ResizeBuffer(postData, postData.Length + fields.Length);
					this.CopyBytes(fields, postData, offset);
				}
				
				// body holds the file parts accumulated by AddFormFile, each already ending with a
				// delimiter line.
				if (this.body != null && this.body.Length > 0) {
					int offset = postData.Length;
					postData = this.ResizeBuffer(postData, postData.Length + this.body.Length);
					this.CopyBytes(this.body, postData ,offset);
				}
				postData = this.CloseBoundary(postData);
								
				httpClient.mg(postData);
			}

			try {
				httpClient.mK(0);
				
				if (!StringHelper.Df(this.requestTag)) {
					LogManager.D(this.requestTag).D(2, "[Request] {0} {1}", this.method.ToUpper(), httpClient.i());
				}

				// GET, HEAD and PUT each use their own send call; every other verb, including the
				// PATCH, DELETE and POST set above, goes through mv.
				if (StringOps.EqualsIgnoreCase(this.method, "get")) {
					httpClient.mt(httpClient.i());
				}else if (StringOps.EqualsIgnoreCase(this.method, "head")) {
					httpClient.mA(httpClient.i());
				}else if (StringOps.EqualsIgnoreCase(this.method, "put")) {
					httpClient.my(httpClient.i());
				}else {
					httpClient.mv(httpClient.i());
				}
				

				fileData = httpClient.q();
				
				// Reply headers are split at the first ": " and stored under lowercased names.
				// Set-Cookie lines are left out of responseParams.
				string[] headerLines = StringHelper.DO(httpClient.y(), "\r\n");
				for(int i = 0; i < headerLines.Length; i++) {
					string line = headerLines[i];

					if (line.IndexOf(": ") > -1) {
						string headerValue = StringOps.Substring(line, line.IndexOf(": ") + 2);
						line = StringOps.Substring(line, 0, line.IndexOf(": "));

						if (!StringOps.EqualsIgnoreCase(line, "Set-Cookie")) {
							responseParams.y(line.ToLower(), headerValue);
						}
					}
				}
		
				// The charset comes from the stored Content-Type. If decoding with it throws,
				// encodingName is used instead; encodingName is also used when no charset is
				// present.
				string charsetName = ExtractCharset(this.StatusText());

				if (!StringHelper.Df(charsetName)) {
					try {
						accept2 = StringHelper.DE(fileData, charsetName);
					}catch(Exception ex) {
						accept2 = StringHelper.DE(fileData, this.encodingName);
					}
				} else {
					accept2 = StringHelper.DE(fileData, this.encodingName);
				}
			}catch(Exception ex) {
				accept2 = StringHelper.DE(httpClient.q(), this.encodingName);
				throw new HttpClientException(ex);
			}finally {
				if (!StringHelper.Df(this.requestTag)) {
					LogManager.D(this.requestTag).D(2, "[Response] {0}", httpClient.R());
	
					StringAppender log = new StringAppender();
					log.Append(StringHelper.Df(this.cacheKey) ? "" : "\t[Connection: " + this.cacheKey + "]\t");
					log.Append("[Request]\r\n[HTTP Headers]\r\n");
					log.Append("HTTP Auth Scheme: ").Append(httpClient.V());
					log.Append("\r\nUser: ").Append(httpClient.t());
					log.Append("\r\nPassword: ").Append(StringHelper.f(httpClient.W(), ".", "*")).Append("\r\n");

					// V() code 4 is the ntlm value from the mapping above. The note is logged when
					// neither a user nor a password was given.
					if (httpClient.V() == 4 && StringHelper.Df(httpClient.t()) && StringHelper.Df(httpClient.W())) {
						log.Append("NTLM: User and password were not specified, using credentials from the credential cache.\r\n");
						if (this.responseCode == 401) {
							log.Append("NTLM: The server requested authentication but credentials were not specified and none were found in credential cache.\r\n");
						}
					}

					log.Append(httpClient.mq("SentHeaders"));
					// Raw body bytes are logged only when sendCookies is set or retryCount is at
					// least 4; headers are always logged.
					if (this.sendCookies || this.retryCount >= 4) {
						byte[] buffer = httpClient.b();
						if (buffer != null) {
							log.Append(StringHelper.Tc(buffer));
						}
					}
					log.Append("\r\n");
					LogManager.D(this.requestTag).h(3, log.ToString());
					// The same appender is reused for the response entry after log.N(0).
					log.N(0);
	
					log.Append(StringHelper.Df(this.cacheKey) ? "" : "\t[Connection: " + this.cacheKey + "]\t");
					log.Append("[Response]\r\n[HTTP Headers]\r\n").Append(httpClient.R()).Append("\r\n").Append(httpClient.y());
	
					if (this.sendCookies || this.retryCount >= 4) {
						byte[] buffer = httpClient.q();
						if (buffer != null) {
							log.Append(StringHelper.Tc(buffer));
						}
					}
					LogManager.D(this.requestTag).h(3, log.ToString());
				}
				
				httpClient.Dispose();
			}
		} else {
			ValidateRequest();
		}
		}
		
		//  Get the encoding based on the 'Content-Type' header parameter.
		public string ExtractCharset(string contentTypeValue) {
			string result = "";
			if (contentTypeValue != null && contentTypeValue != "") {
				// For "text/xml; Charset = ISO-8859-1", the part "Charset = ISO-8859-1" splits
				// into two pieces, giving "ISO-8859-1". The first qualifying part wins, and null
				// or empty input returns "".
				string[] parts = StringOps.Split(contentTypeValue, ";");

				for(int i = 0; i < parts.Length; i++) {
					string part = parts[i].Trim();
					if (part.ToLower().StartsWith("charset")) {
						string[] pair = StringOps.Split(part, "=");
						// A part with more than one "=" yields more than two pieces and is
						// skipped, so the search continues.
						if (pair.Length == 2) {
							result = pair[1].Trim();
							break;
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Builds the status line from the last OnStart, OnStatus or OnError values, for example
		/// "HTTP/1.1 200 OK".
		/// </summary>
		public override string ResponseText() {
			int code = this.responseCode;
			StringAppender status = new StringAppender();
			status.Append("HTTP/").Append(responseVersion).Append(" ").Append(code).Append(" ").Append(this.responseMessage);
			return status.ToString();
		}

		/// <summary>
		/// Returns the same status-line string as ResponseText.
		/// </summary>
		public override string ResponseUrl() {
			int code = this.responseCode;
			StringAppender status = new StringAppender();
			status.Append("HTTP/").Append(responseVersion).Append(" ").Append(code).Append(" ").Append(this.responseMessage);
			return status.ToString();
		}

		public override int StatusCode() {
			int code = this.responseCode;
			return code;
		}

		/// <summary>
		/// Reads the lowercased "content-type" header; the result is null when that header is
		/// absent or holds a non-string value.
		/// </summary>
		public override string StatusText() {
			object value = this.responseParams.t("content-type");
			return value is string ? (string) value : null;
		}
		
		public override string ResponseBody() {
			string body = this.accept2;
			return body;
		}

		public override byte[] ResponseBytes() {
			byte[] bytes = this.fileData;
			return bytes;
		}
		
		/// <summary>
		/// Re-encodes accept2 with encodingName, so if a different charset was used to decode the
		/// body, these bytes can differ from fileData.
		/// </summary>
		public override Stream ResponseStream() {
			return (this.accept2 != null) ? new MemoryStream(StringHelper.Dm(this.accept2, this.encodingName)) : null;
		}
		
		/// <summary>
		/// Builds one part per parameter: the Content-Disposition line and a blank line, the value
		/// passed through StringHelper.Dc, LF, then the delimiter and LF. Lines end in LF, not
		/// CRLF. An empty collection returns "" and creates no boundary.
		/// </summary>
		private string BuildFormData(CaseInsensitiveMap parameterCollection) {
			StringAppender retVal = new StringAppender();

			KeyEnumerator keys = parameterCollection.C();
			while(keys.Fu()) {
				string name = (string)keys.Fm();
				string disposition = "Content-Disposition: form-data; name=\"" + name + "\"\n\n";
				
				if(StringHelper.Df(this.errorMessage)) {
					this.CreateBoundary();
				}
				
				retVal.Append(disposition);
				retVal.Append(StringHelper.Dc((string)parameterCollection.t(name)));
				retVal.Append('\n');
				retVal.Append(StringHelper.DE(this.requestData, encodingName));
				retVal.Append('\n');
			}
			
			return retVal.ToString();
		}
		
		/// <summary>
		/// Appends one file part to body: the header with the name, file name and octet-stream
		/// type, then the file's bytes, then LF, the delimiter and LF. body must already be a
		/// non-null array, since its Length is read first.
		/// </summary>
		public override void AddFormFile(string name, string file) {

			
			string localFile = file;
			string fieldName = name;
			
			string header = "Content-Disposition: form-data; name=\"" + fieldName + "\"; filename=\"" + localFile + "\"\nContent-Type: application/octet-stream\n\n";
			
			int offset = this.body.Length;
			
			if(StringHelper.Df(this.errorMessage)) {
				this.CreateBoundary();
			}

			byte[] headerBytes = StringHelper.Dm(header, this.encodingName);
			
			this.body = this.ResizeBuffer(this.body, this.body.Length + headerBytes.Length);
			this.CopyBytes(headerBytes, this.body, offset);
			
			byte[] content = new byte[0];
			
			// A file that cannot be read still adds its header, with empty content.
			try {
				content = StringHelper.V(this.requestContext, localFile);
			}catch(Exception ex){
			}
			
			offset = this.body.Length;
			this.body = this.ResizeBuffer(this.body, this.body.Length + content.Length);
			this.CopyBytes(content, this.body, offset);
			
			// For a 40-byte delimiter at offset 100, body grows by 42 bytes: byte 100 is LF, bytes
			// 101 to 140 are the delimiter, and byte 141 is LF.
			offset = this.body.Length;
			this.body = this.ResizeBuffer(this.body, this.body.Length + this.requestData.Length + 2);
			this.body[offset] = 10;
			this.CopyBytes(this.requestData, this.body, offset + 1);
			this.body[this.requestData.Length + offset + 1] = 10;
		}
		public void OnStatus(int code, string message) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnStatus(code, message);
			}
			
			// These values feed ResponseText and StatusCode.
			this.responseCode = code;
			this.responseMessage = message;
		}

		public void OnHeaderLine(string text, int code, string message) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnHeaderLine(text, code, message);
			}
		}

		public void OnInfo(int code, string message) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnInfo(code, message);
			}
		}

		public void OnProgress(int percent) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnProgress(percent);
			}
		}

		public void OnError(int code, string message) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnError(code, message);
			}
			// The status is recorded from an error only when StringHelper.D() returns false.
			if (!StringHelper.D()) {
				responseCode = code;
				responseMessage = message;
			}
		}

		public void OnData(string name, string value) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnData(name, value);
			}
			return;
		}

		public void OnReset(string name, bool[] handled) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnReset(name, handled);
			}
			
			// With keepAlive, the reset is claimed through handled[0] and both response maps are
			// emptied so the next response starts clean.
			if (this.keepAlive) {
				handled[0] = true;
				this.responseParams.Clear();
				this.responseHeaders.Clear();
			}
		}

		/// <summary>
		/// Combines the cookie attributes into one string, for example "abc; domain=x; path=/;
		/// secure". The first cookie under a name is stored as a plain string; a second converts
		/// the entry into an ElementList holding both, and later ones are appended to it.
		/// </summary>
		public void AddCookie(string name, string value, string expires, string domain, string path, bool secure) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.AddCookie(name, value, expires, domain, path, secure);
			}
			string cookie = value;
			if (!StringHelper.Df(expires)) {
				cookie += "; expires=" + expires;
			}
			if (!StringHelper.Df(domain)) {
				cookie += "; domain=" + domain;
			}
			if (!StringHelper.Df(path)) {
				cookie += "; path=" + path;
			}
			if (secure) {
				cookie += "; secure";
			}

			if (this.responseHeaders.ContainsKey(name)) {
				if (this.responseHeaders.t(name) is ElementList) {
					((ElementList) this.responseHeaders.t(name)).Add(cookie);
				} else {
					ElementList cookies = new ElementList();

					cookies.Add((string) this.responseHeaders.t(name));
					cookies.Add(cookie);
					this.responseHeaders.k(name);
					this.responseHeaders.y(name, cookies);
				}
			}else {
				this.responseHeaders.y(name, cookie);
			}
		}

		public void OnStart(string version, int code, string message) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnStart(version, code, message);
			}
			
			// Overwrites all three status-line parts, so ResponseText reflects the most recent
			// call.
			this.responseVersion = version;
			this.responseCode = code;
			this.responseMessage = message;
		}

		public void OnFinish(int value) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnFinish(value);
			}
		}

		public void OnChunk(int direction, long length, int percent, byte[] data) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.OnChunk(direction, length, percent, data);
			}
		}

		public void AddHeader(string header) {
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.AddHeader(header);
			}
		
			this.mockResponseHeaders.Add(header);
		}

		/// <summary>
		/// accepted[0] is recomputed by CertificateHelper.E before forwarding, so the forwarded
		/// callback sees the updated flag. If E throws, the incoming value is kept.
		/// </summary>
		public void StoreBody(byte[] data, string message, string type, string info, bool[] accepted) {
			try {
				accepted[0] = CertificateHelper.E(this.requestContext, data, accepted[0]);
			}catch(Exception ex){
			}
			
			if (this.mockRequestCallback != null) {
				this.mockRequestCallback.StoreBody(data, message, type, info, accepted);
			}
			
			this.mockResponseLines = data;
			this.mimeType = type;
			this.statusMessage = message;
		}

		/// <summary>
		/// start is the new length. The old contents are copied up to whichever is shorter, so
		/// [1,2,3] resized to 5 gives [1,2,3,0,0] and resized to 2 gives [1,2].
		/// </summary>
		public byte[] ResizeBuffer(byte[] b, int start) {
			byte[] bytes = new byte[start];
			int copyto = (start < b.Length) ? start : b.Length;
			for(int i = 0; i < copyto; i++) {
				bytes[i] = b[i];
			}
			return bytes;
		}
		
		/// <summary>
		/// Copies b into t at start, clipped to the space left: with t of length 10, start 8 and b
		/// of length 5, only two bytes are copied. A start past the end of t copies nothing.
		/// </summary>
		public void CopyBytes(byte[] b, byte[] t, int start) {
			int copyto = t.Length - start;
			copyto = (copyto < b.Length) ? copyto : b.Length;
			for(int i = 0; i < copyto; i++) {
				t[start + i] = b[i];
			}
		}

		/// <summary>
		/// Turns the final boundary line, which ends in LF, into the closing marker "--" plus LF.
		/// </summary>
		private byte[] CloseBoundary(byte[] data) {
			// data must be non-empty, because its last byte is overwritten with the first "-".
			int end = data.Length - 1;
			data = this.ResizeBuffer(data, data.Length + 2);
			data[end] = 45;
			data[end + 1] = 45;
			data[end + 2] = 10;
			return data;
		}

		public string GetBanner() {
			string banner = this.ProviderBanner;
			return banner;
		}

		/// <summary>
		/// The value is static, so the directive-chain position is shared by every HttpTestClient
		/// instance and every ValidateRequest call in the process.
		/// </summary>
		private static int DataLines = 0;
	}
	#pragma warning restore
}

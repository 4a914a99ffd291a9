/*
 * Reads SharePoint connection settings from a CommandArguments object, builds HTTP requests for
 * the site's REST endpoint and runs them as GET or POST. Configure must run (or the setters be
 * called) before GetApiUrl, because it reads the stored site URL. ExecuteRequest registers the
 * connector as the request listener, so response chunks arrive in OnData, go into a shared buffer
 * and are forwarded to ResultSink. Errors the sink throws there are kept in pendingError and can
 * replace the exception ExecuteRequest sees. FieldTypeNames separately turns XML-encoded field
 * names and integer type codes into plain names.
 */
using System;
using System.Xml;
namespace ODataProvider{
	internal class SharePointConnector : IHeaderSink, IBodySink{
		protected internal CommandArguments Config;
		protected internal SoapResponseParser ResultSink;
		private string siteUrl;
		private string user;
		private string password;
		private string ssoDomain;
		private bool isOnline;
		private bool useSso;
		/// <summary>
		/// Set only by OnData when ResultSink.Write throws, so a later failure overwrites an
		/// earlier one; ExecuteRequest rethrows it only on status 400 when the caught exception's
		/// G() result is empty.
		/// </summary>
		private CompileException pendingError;
		/// <summary>
		/// One buffer per connector; OnData hands each incoming chunk to it before the sink is
		/// written.
		/// </summary>
		private ByteBuffer buffer = new ByteBuffer();
		public SharePointConnector(CommandArguments config, SoapResponseParser resultSink){
			this.ResultSink = resultSink;
			this.Config = config;
		}
		/// <summary>
		/// SiteURL, user and password are checked in that order and all three failures share one
		/// message, so the error does not say which value was missing.
		/// </summary>
		public void Configure(){
			string sITEURL = this.Config.GetVariable("SiteURL");
			bool isEmpty = StringHelper.IsNullOrEmpty(sITEURL);
			if (isEmpty){
				throw ErrorMessages.CreateError("SharePointBase", "The user, password, or site URL cannot be empty.", new object[0]);
			}else{
				this.SetSiteUrl(sITEURL);
			}
			string user = this.Config.GetVariable("user");
			isEmpty = StringHelper.IsNullOrEmpty(user);
			if (isEmpty){
				throw ErrorMessages.CreateError("SharePointBase", "The user, password, or site URL cannot be empty.", new object[0]);
			}else{
				this.SetUserName(user);
			}
			string password = this.Config.GetVariable("password");
			isEmpty = StringHelper.IsNullOrEmpty(password);
			if (isEmpty){
				throw ErrorMessages.CreateError("SharePointBase", "The user, password, or site URL cannot be empty.", new object[0]);
			}else{
				this.SetPassword(password);
			}
			string head = this.Config.GetVariable("SSODomain");
			isEmpty = StringHelper.IsNullOrEmpty(head);
			// SSODomain is optional; when it is empty the stored domain is left as it was.
			if (!isEmpty){
				this.SetSsoDomain(head);
			}
			string edition = this.Config.GetVariable("edition");
			// Equals is case-sensitive here, so "Online" or "SharePointOnline" leaves online mode
			// off.
			this.SetOnline(!StringHelper.IsNullOrEmpty(edition) && (edition.Equals("sharepointonline") || edition.Equals("online")));
			// UseSSO is parsed with false as the fallback value.
			bool sso = StringHelper.ToBool(this.Config.GetVariable("UseSSO"), false);
			this.SetUseSso(sso);
		}
		/// <summary>
		/// Only one trailing slash is removed, so a value ending in "//" is stored ending in "/".
		/// </summary>
		public void SetSiteUrl(string location){
			bool endsWith = !StringHelper.IsNullOrEmpty(location) && location.EndsWith("/");
			if (endsWith){
				this.siteUrl = TextHelper.Substring(location, 0, location.Length - 1);
			}else{
				this.siteUrl = location;
			}
		}
		public void SetUserName(string user){
			this.user = user;
		}
		public void SetPassword(string password){
			this.password = password;
		}
		public void SetSsoDomain(string ssoDomain){
			this.ssoDomain = ssoDomain;
		}
		public void SetOnline(bool isSPO){
			this.isOnline = isSPO;
		}
		public void SetUseSso(bool useSso){
			this.useSso = useSso;
		}
		/// <summary>
		/// That leftover slash is why the check is needed: a stored "x/" yields "x/_api/web" rather
		/// than "x//_api/web", and "x" yields "x/_api/web".
		/// </summary>
		public string GetApiUrl(){
			bool endsWith = this.siteUrl.EndsWith("/");
			string result;
			if (endsWith){
				result = this.siteUrl + "_api/web";
			}else{
				result = this.siteUrl + "/_api/web";
			}
			return result;
		}
		public void ExecuteRequest(CommandArguments args, string url, string method, string data){
			HttpRequest request = this.CreateRequest(args, url);
			HttpRequestHandler handler = new HttpRequestHandler(request);
			// Without this registration the handler would not call OnData, and no response data
			// would reach ResultSink.
			handler.SetListener(this);
			bool flag;
			try{
				// The method is matched without regard to case; GET passes the caller's string on,
				// while POST always sends the literal "POST" with data as the body.
				flag = StringHelper.EqualsIgnoreCase("GET", method);
				if (flag){
					handler.ExecuteMethod(method);
				}else{
					flag = StringHelper.EqualsIgnoreCase("POST", method);
					if (flag){
						handler.SetRequestBody(data);
						handler.ExecuteMethod("POST");
					}else{
						throw ErrorMessages.CreateError("SharePoint Exception", "The " + method + " method is not supported.", new object[0]);
					}
				}
			}catch (CompileException ex){
				// A 400 whose exception gives an empty G() result is replaced by the error stored
				// from the sink, if any; every other case rethrows the caught exception.
				flag = handler.GetStatusCode() == 400;
				if (flag){
					flag = StringHelper.IsNullOrEmpty(ex.G()) && this.pendingError != null;
					if (flag){
						throw this.pendingError;
					}
				}
				throw ex;
			}finally{
				// Runs after success and failure alike, so the handler is reset even when an
				// exception leaves the method.
				flag = handler != null;
				if (flag){
					handler.Reset();
				}
			}
		}
		/// <summary>
		/// Edits the given array in place and returns that same array; null is returned as null.
		/// Any "+" left after URL encoding becomes "%20".
		/// </summary>
		public string[] EncodePlusSigns(string[] paths){
			bool flag = paths != null;
			string[] result;
			if (flag){
				for (int i = 0; i < paths.Length; i++){
					paths[i] = StringHelper.Replace(StringHelper.UrlEncode(paths[i]), "+", "%20");
				}
				result = paths;
			}else{
				result = paths;
			}
			return result;
		}
		private HttpRequest CreateRequest(CommandArguments args, string url){
			HttpRequest result = new HttpRequest(args.GetVariables());
			result.lQ("SSLIncludeCertChain=True");
			// The scheme is lowercased and defaults to "none", so only "negotiate" or "forms", in
			// any case, add the extra settings below.
			string a = !StringHelper.IsNullOrEmpty(args.GetVariable("authscheme")) ? args.GetVariable("authscheme").ToLower() : "none";
			bool flag = a.Equals("negotiate");
			if (flag){
				result.lQ("AllowNTLMFallback=True");
				result.lQ("PreAuthenticate=True");
				result.lQ("RetryErrorCodes=415");
			}else{
				flag = a.Equals("forms");
				if (flag){
					result.lQ("FormBasedAuth=True");
				}
			}
			flag = !StringHelper.IsNullOrEmpty(args.GetVariable("accesstoken"));
			if (flag){
				result.lQ("Authorization=" + args.GetVariable("accesstoken"));
			}
			flag = !StringHelper.IsNullOrEmpty(args.GetVariable("kerberostoken"));
			if (flag){
				result.lQ("KerberosToken=" + args.GetVariable("kerberostoken"));
			}
			string text = args.GetVariable("kerberosspn");
			flag = !StringHelper.IsNullOrEmpty(text);
			if (flag){
				result.lQ("KerberosSPN=\"" + text + "\"");
			}
			string edition = args.GetVariable("edition");
			// Redirect following is turned on only when the edition is online and usesso parses as
			// true; either alone has no effect.
			flag = !StringHelper.IsNullOrEmpty(edition) && (edition.Equals("sharepointonline") || edition.Equals("online"));
			if (flag){
				bool sso = StringHelper.ToBool(args.GetVariable("usesso"), false);
				flag = sso;
				if (flag){
					result.lQ("FollowRedirects=1");
				}
			}
			string cookies = args.GetVariable("cookies");
			flag = !StringHelper.IsNullOrEmpty(cookies);
			if (flag){
				// A value of "*" is replaced by cookies derived from the siteurl variable; if
				// siteurl is empty, an empty string is parsed instead.
				flag = cookies.Equals("*");
				if (flag){
					cookies = SharePointConnector.GetSiteCookies(args.GetVariable("siteurl"));
				}
				CookieSet cookie = CookieSet.a(cookies);
				result.K(cookie.c(), cookie.m());
			}
			// Asks for the verbose OData JSON format.
			result.W("Accept", "application/json; odata=verbose");
			result.iO(url);
			return result;
		}
		/// <summary>
		/// Returns an empty string for a null or empty URL, so CookieFactory is never called
		/// without one.
		/// </summary>
		private static string GetSiteCookies(string urlParam){
			string result;
			if (StringHelper.IsNullOrEmpty(urlParam)){
				result = "";
			}else{
				result = CookieFactory.tH(urlParam);
			}
			return result;
		}
		/// <summary>
		/// Of all the listener callbacks only OnData has a body, so status, headers, redirects and
		/// cookies are ignored here.
		/// </summary>
		public void OnStatus(int code, string text){}
		public void OnInfo(string name, int code, string text){}
		public void OnWarning(int code, string text){}
		public void OnCompleted(int code){}
		public void OnErrorMessage(int code, string text){}
		public void OnHeader(string name, string value){}
		public void OnAuthentication(int code, string name, string value){}
		public void OnRedirect(string name, bool[] flags){}
		public void OnResponseStored(byte[] data, string name, string value, string extra, bool[] flags){}
		public void OnLogLine(string name){}
		public void OnCookie(string first, string second, string third, string fourth, string fifth, bool flag){}
		public void OnRequestStage(int id){}
		public void OnResponseStatus(string name, int index, string value){}
		/// <summary>
		/// Only chunks of kind 1 are handled. A sink error is caught and stored rather than thrown,
		/// so the transfer goes on and ExecuteRequest decides later whether to raise it.
		/// </summary>
		public void OnData(int kind, long position, int length, byte[] data){
			bool flag = kind == 1;
			if (flag){
				try{
					this.buffer.b(data);
					flag = this.ResultSink != null;
					if (flag){
						this.ResultSink.Write(this.buffer.W());
					}
				}catch (CompileException error){
					this.pendingError = error;
				}
			}
		}
	}
	internal class FieldTypeNames{
		/// <summary>
		/// XmlConvert.DecodeName turns escape sequences back into characters, for example
		/// "My_x0020_Field" becomes "My Field".
		/// </summary>
		public static string DecodeFieldName(string Value){
			return XmlConvert.DecodeName(Value);
		}
		/// <summary>
		/// Codes 0 to 33 each have a name; 0 and 2 both give "text", and any other value, including
		/// a negative one, falls back to "text".
		/// </summary>
		public static string GetFieldTypeName(int Type){
			string result;
			switch (Type){
			case 0:
				result = "text";
				break;
			case 1:
				result = "integer";
				break;
			case 2:
				result = "text";
				break;
			case 3:
				result = "note";
				break;
			case 4:
				result = "datetime";
				break;
			case 5:
				result = "counter";
				break;
			case 6:
				result = "choice";
				break;
			case 7:
				result = "lookup";
				break;
			case 8:
				result = "boolean";
				break;
			case 9:
				result = "number";
				break;
			case 10:
				result = "currency";
				break;
			case 11:
				result = "url";
				break;
			case 12:
				result = "computed";
				break;
			case 13:
				result = "threading";
				break;
			case 14:
				result = "guid";
				break;
			case 15:
				result = "multichoice";
				break;
			case 16:
				result = "gridchoice";
				break;
			case 17:
				result = "calculated";
				break;
			case 18:
				result = "file";
				break;
			case 19:
				result = "attachments";
				break;
			case 20:
				result = "user";
				break;
			case 21:
				result = "recurrence";
				break;
			case 22:
				result = "crossprojectlink";
				break;
			case 23:
				result = "modstat";
				break;
			case 24:
				result = "error";
				break;
			case 25:
				result = "contenttypeid";
				break;
			case 26:
				result = "pageseparator";
				break;
			case 27:
				result = "threadindex";
				break;
			case 28:
				result = "workflowstatus";
				break;
			case 29:
				result = "alldayevent";
				break;
			case 30:
				result = "workfloweventtype";
				break;
			case 31:
				result = "geolocation";
				break;
			case 32:
				result = "outcomechoice";
				break;
			case 33:
				result = "maxitems";
				break;
			default:
				result = "text";
				break;
			}
			return result;
		}
	}
}

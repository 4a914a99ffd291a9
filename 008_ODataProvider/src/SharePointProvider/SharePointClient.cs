/*
 * Acts as a SOAP client for SharePoint web services. It holds the site URL, the relative service
 * paths, the credentials and the cookie strings for two cookie-based login schemes, and it builds
 * SOAP envelopes and result paths for each call. Authenticate chooses the request URL from
 * SiteUrlOverride or from SiteUrl plus a service path. It then runs EnsureFormBasedCookies and
 * EnsureSpOnlineCookies, which log in through AuthenticateFormBased or AuthenticateOnline only
 * while the stored cookie string is empty. AuthenticateOnline exchanges credentials for a binary
 * token, either directly or through a federated realm lookup, and turns that token into cookies.
 * GetProperty acts as a named get/set switch over this state and leaves unknown names to the base
 * class.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
namespace SharePointProvider {
	internal partial class SharePointClient : ClientBase {
	/// <summary>
	/// HandleData forwards to the base class only when this is true. InitializeDefaults sets it, so
	/// data arriving before that point is ignored.
	/// </summary>
	protected internal bool Initialized;
	protected internal bool FormAuthEnabled;
	protected internal bool SpOnlineAuthEnabled;
	protected internal bool SpOnlineSsoEnabled;
	protected internal bool LoggingEnabled;
	/// <summary>
	/// Set to 4 in the constructor and otherwise only stored and returned through the
	/// SPOnlineADFSAuthScheme property.
	/// </summary>
	protected internal int AdfsAuthScheme;
	/// <summary>
	/// Stored and returned through the ParseCustomResponse property.
	/// </summary>
	private bool parseCustomResponse;
	/// <summary>
	/// Log buffers filled by AppendRequest and AppendResponseBytes. EnableLogging(true) resets
	/// both.
	/// </summary>
	protected internal PathBuilder RequestBuffer = new PathBuilder();
	protected internal PathBuilder ResponseBuffer = new PathBuilder();
	/// <summary>
	/// Token service address. It is the target of the final token request in AuthenticateOnline and
	/// is substituted for PARAM_STSENDPOINT. It can be replaced through the SPOnlineSTS property.
	/// </summary>
	protected internal PathBuilder StsEndpoint = new PathBuilder();
	/// <summary>
	/// When not empty, the SSO realm lookup sends "dummy@" followed by this domain instead of the
	/// real login name.
	/// </summary>
	protected internal PathBuilder SsoDomain = new PathBuilder();
	/// <summary>
	/// Collects one line per AppendRecord call. It is read back through the RecordToString
	/// property.
	/// </summary>
	protected internal PathBuilder RecordBuffer = new PathBuilder();
	private ParentClient parentClient = null;
	/// <summary>
	/// Comma-separated field list used by IsFieldIncluded and AppendViewFields. An empty list makes
	/// IsFieldIncluded accept every field.
	/// </summary>
	protected internal PathBuilder IncludedFields = new PathBuilder();
	/// <summary>
	/// Service paths are relative and carry no leading slash, because Authenticate appends them
	/// directly to SiteUrl.
	/// </summary>
	protected internal PathBuilder ListsServicePath = new PathBuilder();
	protected internal PathBuilder ViewsServicePath = new PathBuilder();
	protected internal PathBuilder WebsServicePath = new PathBuilder();
	protected internal PathBuilder UserGroupServicePath = new PathBuilder();
	protected internal PathBuilder AdminServicePath = new PathBuilder();
	protected internal PathBuilder WorkflowServicePath = new PathBuilder();
	protected internal PathBuilder SearchServicePath = new PathBuilder();
	protected internal PathBuilder SearchAsmxPath = new PathBuilder();
	protected internal PathBuilder CopyServicePath = new PathBuilder();
	protected internal PathBuilder VersionsServicePath = new PathBuilder();
	protected internal PathBuilder AuthenticationServicePath = new PathBuilder();
	/// <summary>
	/// UserName, Password and Authorization are pushed into the base client by ResetSession.
	/// BuildSoapEnvelope pushes the credentials again before every call.
	/// </summary>
	protected internal PathBuilder UserName = new PathBuilder();
	protected internal PathBuilder Password = new PathBuilder();
	protected internal PathBuilder Authorization = new PathBuilder();
	protected internal PathBuilder SiteUrl = new PathBuilder();
	/// <summary>
	/// When set through the SiteURL property, Authenticate uses it as the whole request URL and
	/// ignores the service path.
	/// </summary>
	protected internal PathBuilder SiteUrlOverride = new PathBuilder();
	/// <summary>
	/// Stored as name=value pairs joined by ";" and sent as an HttpCookies setting. Disabling the
	/// matching login mode clears it, which forces a fresh login on the next request.
	/// </summary>
	protected internal PathBuilder SpOnlineCookies = new PathBuilder();
	protected internal PathBuilder FormBasedCookies = new PathBuilder();
	/// <summary>
	/// Backs every X-prefixed property in GetProperty. Its XPath is set through the XPath property.
	/// </summary>
	private XPathHelper xpathHelper;
	/// <summary>
	/// Passed to DateFormatter.b to derive the Expires timestamp of the token requests.
	/// </summary>
	private int tokenExpiryOffset;
	public SharePointClient(object owner, object context) : base(owner, context) {
		// Any other owner type leaves parentClient null.
		if (owner is ParentClient) {
			parentClient = (ParentClient)owner;
		}
		WebsServicePath = new PathBuilder();
		ListsServicePath = new PathBuilder();
		try {
			this.InitializeDefaults();
			// SetAuthMode(4) turns off both cookie-based schemes, which also clears their cookie
			// strings, and then passes 4 to FD.
			SetAuthMode(4);
			AdfsAuthScheme = 4;
			parseCustomResponse = false;
			this.LoggingEnabled = false;
			FormAuthEnabled = false;
			xpathHelper = new XPathHelper(null, context);
			StsEndpoint.e("https://login.microsoftonline.com/rst2.srf");
			tokenExpiryOffset = 5;
		} catch (ClientException) {
		}
	}
	/// <summary>
	/// Marks the client as initialized, turns off all three online and form flags, and loads the
	/// default field list and service paths. ResetSession runs last, so the base client receives
	/// the credentials as they stand at that moment.
	/// </summary>
	public void InitializeDefaults() {
		Initialized = true;
		SpOnlineAuthEnabled = false;
		SpOnlineSsoEnabled = false;
		FormAuthEnabled = false;
		IncludedFields.e("Title,ID,Created");
		WebsServicePath.e("_vti_bin/Webs.asmx");
		ListsServicePath.e("_vti_bin/Lists.asmx");
		ViewsServicePath.e("_vti_bin/Views.asmx");
		UserGroupServicePath.e("_vti_bin/UserGroup.asmx");
		AdminServicePath.e("_vti_adm/Admin.asmx");
		WorkflowServicePath.e("_vti_bin/Workflow.asmx");
		SearchServicePath.e("_vti_bin/spsearch.asmx");
		SearchAsmxPath.e("_vti_bin/search.asmx");
		CopyServicePath.e("_vti_bin/copy.asmx");
		this.VersionsServicePath.e("_vti_bin/versions.asmx");
		AuthenticationServicePath.e("_vti_bin/authentication.asmx");
		this.PB("");
		SpOnlineCookies.a();
		FormBasedCookies.a();
		ResetSession();
		Fh("nsoftware IPWorks HTTPS Component - www.nsoftware.com");
		RecordBuffer.a();
		this.Pl(0);
	}
	/// <summary>
	/// After base.JY and PS(0), the current UserName goes through SetAgentString and Password
	/// through SetHeader. BuildSoapEnvelope uses the same pairing. Authorization goes to FN only
	/// when it is not empty.
	/// </summary>
	public void ResetSession() {
		base.JY();
		this.PS(0L);
		SetAgentString(UserName.e());
		this.SetHeader(Password.e());
		if (Authorization.q() > 0) {
			FN(Authorization.e());
		}
	}
	protected internal override void HandleData(HttpRequest request) {
		if (Initialized) {
			base.HandleData(request);
		}
	}
	/// <summary>
	/// Runs only when apply[0] is true. The form-based cookies are applied before the online
	/// cookies, each only when its flag is on and its string is not empty. Both sets are sent if
	/// both flags are on. SetAuthMode never produces that, but the FormBasedAuth and SPOnlineAuth
	/// properties can.
	/// </summary>
	public override void ApplyCookies(string url, bool[] apply) {
		CookieHeader cookie;
		if (apply[0]) {
			if (FormAuthEnabled && FormBasedCookies.q() > 0) {
				cookie = new CookieHeader("HttpCookies=" + FormBasedCookies.e());
				GetProperty(cookie);
			}
			if (SpOnlineAuthEnabled && SpOnlineCookies.q() > 0) {
				cookie = new CookieHeader("HttpCookies=" + SpOnlineCookies.e());
				GetProperty(cookie);
			}
		}
	}
	/// <summary>
	/// level and source are ignored. Each message is followed by CRLF, so RecordBuffer holds one
	/// line per record.
	/// </summary>
	public override void AppendRecord(int level, string message, string source) {
		RecordBuffer.a(message);
		RecordBuffer.a("\r\n");
	}
	public void SetUserName(string value) {
		UserName.e(value);
	}
	public void SetPassword(string value) {
		Password.e(value);
	}
	/// <summary>
	/// The "/" check keeps SiteUrl ready for direct concatenation with relative paths. For example,
	/// a site ending in "/sites/team" becomes "/sites/team/", and Authenticate then appends
	/// "_vti_bin/Lists.asmx" to it.
	/// </summary>
	public void SetSiteUrl(string url) {
		this.SiteUrl.e(url);
		if (!this.SiteUrl.ma("/")) {
			this.SiteUrl.a("/");
		}
	}
	/// <summary>
	/// Mode 6 turns on form-based login and mode 7 turns on the online login, each after switching
	/// the other off. Any other mode switches both off. Each disabling setter calls FD(4), so
	/// FD(mode) is the last call made. For example, SetAuthMode(7) calls FD(4) from
	/// SetFormBasedAuth(false) and then FD(0) from SetSpOnlineAuth(true).
	/// </summary>
	public void SetAuthMode(int mode) {
		if (mode == 6) {
			this.SetSpOnlineAuth(false);
			this.SetFormBasedAuth(true);
		} else if (mode == 7) {
			this.SetFormBasedAuth(false);
			this.SetSpOnlineAuth(true);
		} else {
			this.SetFormBasedAuth(false);
			this.SetSpOnlineAuth(false);
			FD(mode);
		}
	}
	protected internal void SetAgentString(string value) {
		FJ(value);
	}
	protected internal void SetHeader(string value) {
		Fr(value);
	}
	protected internal void SetRequestUrl(string url) {
		Fl(url);
	}
	/// <summary>
	/// Enabling only sets the flag and calls FD(0). The cookies are fetched lazily by
	/// EnsureSpOnlineCookies. Disabling also clears the stored cookies.
	/// </summary>
	protected internal void SetSpOnlineAuth(bool enabled) {
		if (enabled) {
			SpOnlineAuthEnabled = true;
			FD(0);
		} else {
			SpOnlineAuthEnabled = false;
			SpOnlineCookies.a();
			FD(4);
		}
	}
	/// <summary>
	/// Same pattern as SetSpOnlineAuth. Disabling clears FormBasedCookies, so re-enabling later
	/// triggers a new AuthenticateFormBased call.
	/// </summary>
	protected internal void SetFormBasedAuth(bool enabled) {
		if (enabled) {
			FormAuthEnabled = true;
			FD(0);
		} else {
			FormAuthEnabled = false;
			FormBasedCookies.a();
			FD(4);
		}
	}
	public string GetUserName() {
		return UserName.e();
	}
	public string GetPassword() {
		return Password.e();
	}
	public string GetSiteUrl() {
		return this.SiteUrl.e();
	}
	/// <summary>
	/// Mirrors SetAuthMode: 6 for form-based, 7 for online, and otherwise whatever FS reports. The
	/// form flag is checked first, so when both flags are on the result is 6.
	/// </summary>
	public int GetAuthMode() {
		if (FormAuthEnabled) {
			return 6;
		}
		if (SpOnlineAuthEnabled) {
			return 7;
		}
		return FS();
	}
	/// <summary>
	/// Turning logging on resets both buffers. Turning it off keeps their contents readable.
	/// </summary>
	public void EnableLogging(bool enabled) {
		this.LoggingEnabled = enabled;
		if (this.LoggingEnabled) {
			this.RequestBuffer.a();
			ResponseBuffer.a();
		}
	}
	public bool IsLogging() {
		return this.LoggingEnabled;
	}
	public void AppendRequest(string text) {
		this.RequestBuffer.a(text);
	}
	public void AppendResponseBytes(byte[] data, int length) {
		ResponseBuffer.a(TextCodec.EG(data));
	}
	public string GetRequest() {
		return this.RequestBuffer.e();
	}
	public int GetRequestLength() {
		return this.RequestBuffer.q();
	}
	public string GetResponse() {
		return ResponseBuffer.e();
	}
	public int GetResponseLength() {
		return ResponseBuffer.q();
	}
	/// <summary>
	/// Tokens come from CsvReader with the given delimiter. Each passes through item.T() and is
	/// added only when item.q() is above zero, so parts can end up with fewer entries than the text
	/// has delimiters. AuthenticateOnline uses this first on "," and then on "=".
	/// </summary>
	public void SplitDelimited(string text, string delimiter, StringList parts) {
		PathBuilder item = new PathBuilder();
		CsvReader tokenizer = new CsvReader();
		parts.u();
		tokenizer.L(text, delimiter);
		while (tokenizer.P()) {
			item.e(tokenizer.v());
			item.T();
			if (item.q() > 0) {
				parts.T(item.e());
			}
		}
	}
	/// <summary>
	/// Called first in Authenticate. Either URL source is enough to pass.
	/// </summary>
	protected internal void ValidateSiteUrl() {
		if (this.SiteUrl.q() == 0 && SiteUrlOverride.q() == 0) {
			throw new ClientException(905, "Please provide a URL for the SharePoint server.");
		}
	}
	/// <summary>
	/// Builds the path /soap:Envelope/soap:Body/{method}Response/{method}Result/Results/, adding
	/// "{listName}/" when a list name is given. For example, method GetListItems with no list gives
	/// .../GetListItemsResponse/GetListItemsResult/Results/. If that node exists, its children are
	/// probed from index 1, matching XPath numbering. The first child with an ErrorText node raises
	/// 909 carrying that text.
	/// </summary>
	protected internal void CheckSoapFault(string method, string listName) {
		PathBuilder list = new PathBuilder();
		list.e(listName);
		PathBuilder resultPath = new PathBuilder();
		resultPath.e("/soap:Envelope/soap:Body/");
		resultPath.a(method);
		resultPath.a("Response/");
		resultPath.a(method);
		resultPath.a("Result/Results/");
		if (list.q() != 0) {
			resultPath.a(listName);
			resultPath.a("/");
		}
		if (W(resultPath.e())) {
			PathBuilder errorPath = new PathBuilder();
			L(resultPath.e());
			int count = base.h();
			for (int index = 1; index <= count; index++) {
				errorPath.e(resultPath.e());
				errorPath.a("[");
				errorPath.I(index);
				errorPath.a("]/ErrorText");
				if (W(errorPath.e())) {
					L(errorPath.e());
					throw new ClientException(909, base.G());
				}
			}
		}
	}
	/// <summary>
	/// The six escapes here are the exact inverse of the table in EncodeFieldName. Any other
	/// sequence, such as _x0041_, goes to decoded as it arrived.
	/// </summary>
	protected internal void DecodeOdataEscapes(PathBuilder escape, PathBuilder decoded) {
		if (escape.O("_x0020_")) {
			decoded.e(" ");
		} else if (escape.O("_x0026_")) {
			decoded.e("&");
		} else if (escape.O("_x0027_")) {
			decoded.e("'");
		} else if (escape.O("_x002d_")) {
			decoded.e("-");
		} else if (escape.O("_x007b_")) {
			decoded.e("{");
		} else if (escape.O("_x007d_")) {
			decoded.e("}");
		} else {
			decoded.e(escape.e());
		}
	}
	/// <summary>
	/// Scans left to right with a small state machine. State 1 follows "_", state 2 follows "_x",
	/// state 3 follows one or more hex digits, and state 4 is reached on the closing "_". For
	/// example, "Due_x0020_Date" reaches state 4 at the second underscore, and the sequence is
	/// replaced by a space, giving "Due Date". State 3 accepts any number of hex digits, so "_x1_"
	/// also reaches state 4 and then passes through DecodeOdataEscapes unchanged.
	/// </summary>
	protected internal void DecodeFieldName(PathBuilder source, PathBuilder target) {
		target.a();
		PathBuilder pending = new PathBuilder();
		int state = 0;
		for (int position = 0; position < source.q(); position++) {
			char ch = source.mO(position);
			bool invalid = false;
			switch (state) {
			case 0:
				if (ch == '_') {
					pending.C(ch);
					state = 1;
				} else {
					target.C(ch);
				}
				break;
			case 1:
				if (ch == 'x') {
					pending.C(ch);
					state = 2;
				} else {
					invalid = true;
				}
				break;
			case 2:
				if ((ch >= '0' && ch <= '9') || (ch >= 'a' && ch <= 'f') || (ch >= 'A' && ch <= 'F')) {
					pending.C(ch);
					state = 3;
				} else {
					invalid = true;
				}
				break;
			case 3:
				if ((ch >= '0' && ch <= '9') || (ch >= 'a' && ch <= 'f') || (ch >= 'A' && ch <= 'F')) {
					pending.C(ch);
				} else if (ch == '_') {
					pending.C(ch);
					state = 4;
				} else {
					invalid = true;
				}
				break;
			}
			// A character that breaks a sequence is copied literally after the pending text, even
			// if it is "_". So "__x0020_" is not decoded: the second underscore resets to state 0,
			// and the rest is copied as plain text.
			if (invalid) {
				target.a(pending.e());
				pending.a();
				target.C(ch);
				state = 0;
			}
			if (state == 4) {
				PathBuilder decoded = new PathBuilder();
				DecodeOdataEscapes(pending, decoded);
				pending.a();
				target.a(decoded.e());
				state = 0;
			}
			// A sequence still open at the last character, such as a trailing "_x00", is flushed
			// unchanged. A sequence completed on the last character has already set state back to
			// 0 above.
			if (position == source.q() - 1 && state != 0) {
				target.a(pending.e());
				pending.a();
				state = 0;
			}
		}
		// The ows_ prefix check runs on the decoded name, so the prefix never reaches callers.
		if (target.mP("ows_")) {
			target.X(4);
		}
	}
	/// <summary>
	/// Escapes only six characters. Existing underscores are left alone, so a name that already
	/// contains text like "_x0020_" will not survive a decode round trip unchanged. For example,
	/// "Due Date" becomes "Due_x0020_Date".
	/// </summary>
	protected internal void EncodeFieldName(PathBuilder source, PathBuilder target) {
		target.a();
		for (int position = 0; position < source.q(); position++) {
			char ch = source.mO(position);
			if (ch == ' ') {
				target.a("_x0020_");
			} else if (ch == '&') {
				target.a("_x0026_");
			} else if (ch == '\'') {
				target.a("_x0027_");
			} else if (ch == '-') {
				target.a("_x002d_");
			} else if (ch == '{') {
				target.a("_x007b_");
			} else if (ch == '}') {
				target.a("_x007d_");
			} else {
				target.C(ch);
			}
		}
	}
	protected internal void BuildSoapRequest(string method, PathBuilder resultPath) {
		BuildSoapEnvelope(method, "", resultPath);
	}
	/// <summary>
	/// The method namespace is the SharePoint SOAP namespace plus namespaceSuffix, and the SOAP
	/// action adds the method name to that. resultPath ends at {method}Result with no "/Results"
	/// below it, unlike the path CheckSoapFault probes. The credentials are re-pushed here so that
	/// every call carries the current values.
	/// </summary>
	protected internal void BuildSoapEnvelope(string method, string namespaceSuffix, PathBuilder resultPath) {
		PathBuilder methodNamespace = new PathBuilder();
		PathBuilder soapAction = new PathBuilder();
		((IResponseReader)this).n("MethodNamespacePrefix=");
		this.G(method);
		methodNamespace.e("http://schemas.microsoft.com/sharepoint/soap/");
		methodNamespace.a(namespaceSuffix);
		this.SetHeader(GetPassword());
		SetAgentString(GetUserName());
		soapAction.e("http://schemas.microsoft.com/sharepoint/soap/");
		soapAction.a(namespaceSuffix);
		soapAction.a(method);
		n(methodNamespace.e());
		base.X(soapAction.e());
		resultPath.e("/soap:Envelope/soap:Body/");
		resultPath.a(method);
		resultPath.a("Response/");
		resultPath.a(method);
		resultPath.a("Result");
	}
	/// <summary>
	/// Logs in only while no cookies are stored, then re-checks, so a login that yields no cookies
	/// raises 909 instead of sending an unauthenticated request. The cookie string is then handed
	/// on as an HttpCookies setting.
	/// </summary>
	protected internal void EnsureSpOnlineCookies() {
		if (SpOnlineAuthEnabled) {
			if (SpOnlineCookies.q() == 0) {
				AuthenticateOnline();
			}
			if (SpOnlineCookies.q() == 0) {
				throw new ClientException(909, "Failed to get security cookies of SPOnline.");
			}
			CookieHeader cookie = new CookieHeader("HttpCookies=" + SpOnlineCookies.e());
			GetProperty(cookie);
		}
	}
	/// <summary>
	/// Same flow as EnsureSpOnlineCookies, using AuthenticateFormBased and FormBasedCookies.
	/// </summary>
	protected internal void EnsureFormBasedCookies() {
		if (FormAuthEnabled) {
			if (FormBasedCookies.q() == 0) {
				this.AuthenticateFormBased();
			}
			if (FormBasedCookies.q() == 0) {
				throw new ClientException(909, "Failed to get Form-based cookies.");
			}
			CookieHeader cookie = new CookieHeader("HttpCookies=" + FormBasedCookies.e());
			GetProperty(cookie);
		}
	}
	/// <summary>
	/// Reads up to 30720 bytes per pass until EH returns zero or less. Only the bytes actually read
	/// are passed on, through TextCodec.a(buffer, 0, read). Any IOException becomes error 901.
	/// </summary>
	protected internal void CopyStream(InputStream input, OutputStream output) {
		byte[] buffer = new byte[30720];
		try {
			int read = input.EH(buffer, 0, buffer.Length);
			while (read > 0) {
				output.dV(TextCodec.a(buffer, 0, read));
				buffer = new byte[30720];
				read = input.EH(buffer, 0, buffer.Length);
			}
		} catch (IOException) {
			throw new ClientException(901, "Could not read data from upload stream.");
		}
	}
	/// <summary>
	/// The loop is driven by the size from file.G(), not by how much each read returns. A
	/// 70000-byte file is passed on in chunks of 30720, 30720 and 8560. FileNotFoundException
	/// derives from IOException, so its catch must stay first to keep the "could not be found"
	/// message.
	/// </summary>
	protected internal void ReadFileToStream(string fileName, OutputStream output) {
		try {
			FileStream2 file = new FileStream2(fileName);
			StreamReader2 reader = new StreamReader2(file);
			long remaining = file.G();
			while (remaining > 0L) {
				int chunkSize = (int)(remaining > 30720L ? 30720L : remaining);
				byte[] chunk = new byte[chunkSize];
				reader.EH(chunk, 0, chunkSize);
				remaining -= chunkSize;
				output.dV(TextCodec.a(chunk, 0, chunkSize));
			}
			reader.xY();
		} catch (FileNotFoundException) {
			throw new ClientException(901, "The file " + fileName + " could not be found.");
		} catch (IOException) {
			throw new ClientException(901, "The file " + fileName + " could not be opened.");
		}
	}
	protected internal void Login(string servicePath) {
		this.Authenticate(servicePath, false);
	}
	/// <summary>
	/// The order matters. The URL must be set before the cookie steps, and both cookie steps run
	/// before s(1) and base.I(). The body is sent through FG only when sendBody is true. Errors
	/// from ValidateSiteUrl and from the login helpers pass through the same catch block.
	/// </summary>
	protected internal void Authenticate(string servicePath, bool sendBody) {
		PathBuilder requestUrl = new PathBuilder();
		PathBuilder responseText = new PathBuilder();
		PathBuilder message = new PathBuilder();
		try {
			ValidateSiteUrl();
			if (SiteUrlOverride.q() > 0) {
				SetRequestUrl(SiteUrlOverride.e());
			} else {
				requestUrl.e(this.SiteUrl.e());
				requestUrl.a(servicePath);
				SetRequestUrl(requestUrl.e());
			}
			EnsureFormBasedCookies();
			this.EnsureSpOnlineCookies();
			s(1);
			base.I();
			if (sendBody) {
				FG(IResponseReader.r);
			}
		} catch (ClientException ex) {
			responseText.e(this.Bk());
			// When the response text contains "xml", the error becomes 909. The message is built
			// from Nt, with NM appended in parentheses when present. A message equal to the
			// GUID-format text gets a hint to check the list name. An empty message is replaced by
			// NI followed by Nf in parentheses when both are present.
			if (responseText.mI("xml") > -1) {
				message.e(Nt());
				if (base.h(this.NM()) > 0) {
					message.a(" (");
					message.a(this.NM());
					message.a(")");
				} else if (message.W("Guid should contain 32 digits with 4 dashes (xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx).")) {
					message.a("  Please check the list name.");
				} else if (base.h(message.e()) == 0 && base.h(NI()) > 0 && base.h(this.Nf()) > 0) {
					message.e(NI());
					message.a(" (");
					message.a(this.Nf());
					message.a(")");
				}
				throw new ClientException(909, message.e());
			}
			// A non-XML reply with code 201 becomes 910. Every other error is rethrown as it was
			// caught.
			if (FY().Length > 0 && ex.j() == 201) {
				throw new ClientException(910, "The response did not contain valid XML.");
			}
			throw ex;
		}
	}
	protected internal string DecodeValue(string name) {
		string value = base.b(name);
		return value;
	}
	/// <summary>
	/// The value is compared through M against empty, "1" and "TRUE" in turn. Only a zero result
	/// against "1" or "TRUE" gives true. Every other value gives false.
	/// </summary>
	protected internal bool ParseBool(string name) {
		string value = DecodeValue(name);
		if (this.M(value, "") == 0) {
			return false;
		}
		if (this.M(value, "1") == 0) {
			return true;
		}
		if (this.M(value, "TRUE") == 0) {
			return true;
		}
		return false;
	}
	protected internal int ParseInt(string name) {
		string value = DecodeValue(name);
		return ((IResponseReader)this).L(value);
	}
	/// <summary>
	/// Escapes &amp;, ', ", &lt; and &gt;, but keeps the five predefined entities intact so already
	/// escaped text is not escaped twice. The bounds tests make sure the whole entity fits before
	/// its characters are read, for example position &lt; length - 4 for "&amp;amp;". Entity
	/// matching is case-sensitive. For example, "a &amp; b &amp;amp; &lt;c&gt;" becomes "a
	/// &amp;amp; b &amp;amp; &amp;lt;c&amp;gt;". The result replaces the contents of text through
	/// my.
	/// </summary>
	protected internal void EscapeXml(PathBuilder text) {
		PathBuilder escaped = new PathBuilder();
		for (int position = 0; position < text.q(); position++) {
			char ch = text.mO(position);
			if (ch == '&') {
				if (position < text.q() - 4 && text.mO(position + 1) == 'a' && text.mO(position + 2) == 'm' && text.mO(position + 3) == 'p' && text.mO(position + 4) == ';') {
					escaped.a("&amp;");
					position += 4;
				} else if (position < text.q() - 5 && text.mO(position + 1) == 'a' && text.mO(position + 2) == 'p' && text.mO(position + 3) == 'o' && text.mO(position + 4) == 's' && text.mO(position + 5) == ';') {
					escaped.a("&apos;");
					position += 5;
				} else if (position < text.q() - 5 && text.mO(position + 1) == 'q' && text.mO(position + 2) == 'u' && text.mO(position + 3) == 'o' && text.mO(position + 4) == 't' && text.mO(position + 5) == ';') {
					escaped.a("&quot;");
					position += 5;
				} else if (position < text.q() - 3 && text.mO(position + 1) == 'l' && text.mO(position + 2) == 't' && text.mO(position + 3) == ';') {
					escaped.a("&lt;");
					position += 3;
				} else if (position < text.q() - 3 && text.mO(position + 1) == 'g' && text.mO(position + 2) == 't' && text.mO(position + 3) == ';') {
					escaped.a("&gt;");
					position += 3;
				} else {
					escaped.a("&amp;");
				}
			} else if (ch == '\'') {
				escaped.a("&apos;");
			} else if (ch == '"') {
				escaped.a("&quot;");
			} else if (ch == '<') {
				escaped.a("&lt;");
			} else if (ch == '>') {
				escaped.a("&gt;");
			} else {
				escaped.C(ch);
			}
		}
		text.my(escaped);
	}
	/// <summary>
	/// AddEscapedField runs the value through EscapeXml first, while AddField passes it to v as
	/// given.
	/// </summary>
	protected internal void AddEscapedField(string name, string value) {
		PathBuilder escaped = new PathBuilder();
		escaped.e(value);
		this.EscapeXml(escaped);
		v(name, escaped.e());
	}
	protected internal void AddBinaryField(string name, byte[] data, int length) {
		W(name, data, length);
	}
	protected internal void AddField(string name, string value) {
		v(name, value);
	}
	/// <summary>
	/// includeAll or an empty IncludedFields accepts every field. Otherwise, both the requested
	/// name and each listed entry go through G() and lose a leading ows_ before X compares them. A
	/// zero result means a match. This lets "ows_Title" from a response match "Title" in the list.
	/// </summary>
	protected internal bool IsFieldIncluded(string fieldName, bool includeAll) {
		if (includeAll) {
			return true;
		}
		if (IncludedFields.q() == 0) {
			return true;
		}
		PathBuilder target = new PathBuilder();
		target.e(fieldName);
		target.G();
		if (target.mP("ows_")) {
			target.X(4);
		}
		CsvReader fields = new CsvReader();
		fields.L(IncludedFields.e(), ",");
		while (fields.P()) {
			PathBuilder candidate = new PathBuilder();
			candidate.e(fields.v());
			candidate.G();
			if (candidate.mP("ows_")) {
				candidate.X(4);
			}
			if (X(candidate.e(), target.e()) == 0) {
				return true;
			}
		}
		return false;
	}
	/// <summary>
	/// Emits one FieldRef per entry in IncludedFields. Unless rawNames is set, names are encoded
	/// first, so "Due Date" becomes &lt;FieldRef Name="Due_x0020_Date" /&gt;.
	/// </summary>
	protected internal void AppendViewFields(PathBuilder xml, bool rawNames) {
		CsvReader fields = new CsvReader();
		xml.a("<ViewFields>");
		fields.L(IncludedFields.e(), ",");
		while (fields.P()) {
			string fieldName = fields.v();
			PathBuilder encoded = new PathBuilder();
			if (!rawNames) {
				PathBuilder original = new PathBuilder();
				original.e(fieldName);
				EncodeFieldName(original, encoded);
				fieldName = encoded.e();
			}
			xml.a("<FieldRef Name=\"");
			xml.a(fieldName);
			xml.a("\" />");
		}
		xml.a("</ViewFields>");
	}
	/// <summary>
	/// Both timestamps use the same UTC pattern ending in 'Z'. The Expires value comes from a
	/// DateFormatter shifted by tokenExpiryOffset.
	/// </summary>
	private void BuildTimestamps(PathBuilder created, PathBuilder expires) {
		DateFormatter now = new DateFormatter();
		DateFormatter expiry = new DateFormatter().b(tokenExpiryOffset);
		string format = "yyyy-MM-dd'T'HH:mm:ss'Z'";
		created.e(now.k(format));
		expires.e(expiry.k(format));
	}
	/// <summary>
	/// Uses a separate helper client that shares this client's settings through JB. The first
	/// request to the site URL is expected to fail with 401. The www-authenticate header then
	/// provides the login type, the endpoint, the service target and the policy. Without SSO, one
	/// token request carrying the user name and password goes to StsEndpoint. With SSO, a realm
	/// lookup finds a federated token service, whose SAML assertion is then exchanged at
	/// StsEndpoint. Either way, the binary token is sent to the site endpoint, and the cookies it
	/// returns are stored.
	/// </summary>
	protected internal void AuthenticateOnline() {
		XPathHelper xml = new XPathHelper(null, new object());
		ForwardingTraceWriter http = new ForwardingTraceWriter(this, new object());
		string realmUrl = "https://login.microsoftonline.com/GetUserRealm.srf";
		PathBuilder baseUrl = new PathBuilder();
		PathBuilder cookieUrl = new PathBuilder();
		PathBuilder body = new PathBuilder();
		PathBuilder idcrlType = new PathBuilder();
		PathBuilder servicePolicy = new PathBuilder();
		PathBuilder serviceTarget = new PathBuilder();
		PathBuilder endpoint = new PathBuilder();
		PathBuilder created, expires;
		if (IsLogging()) {
			http.Fi(true);
		}
		http.JB(((IRequestHost)this).j());
		http.Fl(this.SiteUrl.e());
		http.PQ(1);
		baseUrl.e(this.SiteUrl.e());
		xml.Tu(true);
		// A successful request leaves all four values empty, so the check below raises 913.
		try {
			http.PB("X-IDCRL_ACCEPTED: t");
			http.v(this.SiteUrl.e());
		} catch (Exception) {
			PathBuilder status = new PathBuilder();
			status.e(http.Fl());
			if (status.mC("401")) {
				string authHeader = HeaderUtility.q(http.Fw(), "www-authenticate");
				StringList pairs = new StringList();
				// The header is split into comma-separated pairs, and each pair is split on "=".
				// Only pairs that split into exactly two pieces are read, so a value containing
				// "=" is skipped.
				SplitDelimited(authHeader, ",", pairs);
				if (pairs.D() > 0) {
					for (int index = 0; index < pairs.D(); index++) {
						StringList pair = new StringList();
						SplitDelimited(pairs.q(index), "=", pair);
						if (pair.D() == 2) {
							PathBuilder value = new PathBuilder();
							PathBuilder key = new PathBuilder();
							value.e(pair.q(1));
							value.mb('"');
							key.e(pair.q(0));
							if (key.O("IDCRL TYPE")) {
								idcrlType.a(value.e());
							} else if (key.O("ENDPOINT")) {
								endpoint.a(value.e());
							} else if (key.O("ROOTDOMAIN")) {
								serviceTarget.a(value.e());
							} else if (key.O("POLICY")) {
								servicePolicy.a(value.e());
							}
						}
					}
				}
			}
		}
		// All four values are required, and the type must be BPOSIDCRL. The error lists what was
		// found to help diagnose an unexpected header.
		if (!(idcrlType.O("BPOSIDCRL") && endpoint.q() != 0 && serviceTarget.q() != 0 && servicePolicy.q() != 0)) {
			PathBuilder error = new PathBuilder();
			string authHeader = HeaderUtility.q(http.Fw(), "www-authenticate");
			error.e("Cannot extract required information from IDCRL header. Header=");
			error.a(authHeader);
			error.a(", IdcrlType=");
			error.a(idcrlType.e());
			error.a(", ServicePolicy=");
			error.a(servicePolicy.e());
			error.a(", ServiceTarget=");
			error.a(serviceTarget.e());
			error.a(", Endpoint=");
			error.a(endpoint.e());
			throw new ClientException(913, error.e());
		}
		// When Ba() reports a path other than "/", the site URL is cut back at that path.
		// cookieUrl is then the resulting base joined with the endpoint from the header.
		if (base.h(http.Ba()) > 0 && X(http.Ba(), "/") != 0) {
			int pathIndex = baseUrl.mI(http.Ba());
			if (pathIndex != -1) {
				baseUrl.n(0, pathIndex);
			}
		}
		if (baseUrl.ma("/")) {
			baseUrl.mb('/');
		}
		cookieUrl.e(baseUrl.e());
		cookieUrl.a(endpoint.e());
		http.Fl("");
		// Cleared before the exchange, so a failed login leaves no stale cookies.
		// EnsureSpOnlineCookies then reports the failure.
		SpOnlineCookies.a();
		if (!SpOnlineSsoEnabled) {
			created = new PathBuilder();
			expires = new PathBuilder();
			BuildTimestamps(created, expires);
			body.a("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
			body.a("\r\n<S:Envelope xmlns:S=\"http://www.w3.org/2003/05/soap-envelope\" ");
			body.a("\r\n    xmlns:wsse=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd\" ");
			body.a("\r\n    xmlns:wsp=\"http://schemas.xmlsoap.org/ws/2004/09/policy\" ");
			body.a("\r\n    xmlns:wsu=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd\" ");
			body.a("\r\n    xmlns:wsa=\"http://www.w3.org/2005/08/addressing\" ");
			body.a("\r\n    xmlns:wst=\"http://schemas.xmlsoap.org/ws/2005/02/trust\">");
			body.a("\r\n  <S:Header>");
			body.a("\r\n    <wsa:Action S:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue</wsa:Action>");
			body.a("\r\n    <wsa:To S:mustUnderstand=\"1\">PARAM_STSENDPOINT</wsa:To>");
			body.a("\r\n    <ps:AuthInfo xmlns:ps=\"http://schemas.microsoft.com/LiveID/SoapServices/v1\" Id=\"PPAuthInfo\">");
			body.a("\r\n      <ps:BinaryVersion>5</ps:BinaryVersion>");
			body.a("\r\n      <ps:HostingApp>Managed IDCRL</ps:HostingApp>");
			body.a("\r\n    </ps:AuthInfo>");
			body.a("\r\n    <wsse:Security>");
			body.a("\r\n      <wsse:UsernameToken wsu:Id=\"user\">");
			body.a("\r\n         <wsse:Username>PARAM_USERNAME</wsse:Username>");
			body.a("\r\n         <wsse:Password>PARAM_PASSWORD</wsse:Password>");
			body.a("\r\n      </wsse:UsernameToken>");
			body.a("\r\n      <wsu:Timestamp Id=\"Timestamp\">");
			body.a("\r\n        <wsu:Created>PARAM_CREATEDTIME</wsu:Created>");
			body.a("\r\n        <wsu:Expires>PARAM_EXPIREDTIME</wsu:Expires>");
			body.a("\r\n      </wsu:Timestamp>");
			body.a("\r\n    </wsse:Security>");
			body.a("\r\n  </S:Header>");
			body.a("\r\n  <S:Body>");
			body.a("\r\n    <wst:RequestSecurityToken xmlns:wst=\"http://schemas.xmlsoap.org/ws/2005/02/trust\" Id=\"RST0\">");
			body.a("\r\n      <wst:RequestType>http://schemas.xmlsoap.org/ws/2005/02/trust/Issue</wst:RequestType>");
			body.a("\r\n      <wsp:AppliesTo>");
			body.a("\r\n        <wsa:EndpointReference>");
			body.a("\r\n          <wsa:Address>PARAM_IDCRL_SERVICE_TARGET</wsa:Address>");
			body.a("\r\n        </wsa:EndpointReference>");
			body.a("\r\n      </wsp:AppliesTo>");
			body.a("\r\n      <wsp:PolicyReference URI=\"PARAM_IDCRL_POLICY\"></wsp:PolicyReference>");
			body.a("\r\n    </wst:RequestSecurityToken>");
			body.a("\r\n  </S:Body>");
			body.a("\r\n</S:Envelope>");
			// The placeholders are filled after the template is complete. The user name and
			// password are inserted as given.
			body.s("PARAM_STSENDPOINT", StsEndpoint.e());
			body.s("PARAM_CREATEDTIME", created.e());
			body.s("PARAM_EXPIREDTIME", expires.e());
			body.s("PARAM_USERNAME", GetUserName());
			body.s("PARAM_PASSWORD", GetPassword());
			body.s("PARAM_IDCRL_SERVICE_TARGET", serviceTarget.e());
			body.s("PARAM_IDCRL_POLICY", servicePolicy.e());
			http.FD(0);
			http.Ft("application/soap+xml; charset=utf-8");
			http.FG(TextCodec.ER(body.e()));
			http.Fl(StsEndpoint.e());
			http.Fm(2);
		} else {
			PathBuilder loginName = new PathBuilder();
			// With no user name configured, the Windows user principal name is used as the login.
			// An empty result raises 913.
			if (base.h(GetUserName()) == 0) {
				PathBuilder principalName = new PathBuilder();
				GetCurrentUserPrincipalName(principalName);
				if (principalName.q() == 0) {
					throw new ClientException(913, "Username is empty, please check your credentials.");
				}
				loginName.my(principalName);
			} else {
				loginName.e(GetUserName());
			}
			body.a();
			body.a("login=");
			// The realm lookup posts login= with either the login name or "dummy@" plus SsoDomain,
			// sent through dP.
			if (base.h(SsoDomain.e()) == 0) {
				body.dP(loginName.e());
			} else {
				body.dP("dummy@");
				body.dP(SsoDomain.e());
			}
			body.a("");
			http.Ft("application/x-www-form-urlencoded");
			http.FG(TextCodec.ER(body.e()));
			http.G(realmUrl);
			xml.L();
			xml.Tj(TextCodec.EG(http.FY()));
			// The STSAuthURL node of the realm response is the federated token service that the
			// next request goes to.
			if (!xml.a("/RealmInfo/STSAuthURL/")) {
				throw new ClientException(913, "Unrecognized response when getting SharePoint online SSO authentication URL, please check your credentials.");
			}
			xml.To("/RealmInfo/STSAuthURL/");
			PathBuilder stsAuthUrl = new PathBuilder();
			stsAuthUrl.e(xml.UR());
			// With a user name but no password, a stored Windows credential for the token service
			// host is checked. If one exists for a different user, the login stops with 913
			// instead of authenticating as that other user.
			if (base.h(GetUserName()) != 0 && base.h(GetPassword()) == 0) {
				PathBuilder credentialTarget = new PathBuilder();
				PathBuilder storedUser = new PathBuilder();
				bool otherUser = false;
				http.Fl(stsAuthUrl.e());
				credentialTarget.e(http.BP());
				ReadStoredCredentialUser(credentialTarget.e(), storedUser);
				if (storedUser.q() != 0) {
					bool[] matches = new bool[1];
					matches[0] = false;
					MatchesCredentialUser(loginName.e(), storedUser.e(), matches);
					if (!matches[0]) {
						otherUser = true;
					}
				}
				if (otherUser) {
					throw new ClientException(913, "Found another user in credential manager, please check your credentials.");
				}
			}
			http.Ft("application/soap+xml");
			http.brl = brl;
			http.t = base.t;
			created = new PathBuilder();
			expires = new PathBuilder();
			BuildTimestamps(created, expires);
			body.a();
			body.a("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
			body.a("\r\n<s:Envelope xmlns:s=\"http://www.w3.org/2003/05/soap-envelope\" xmlns:a=\"http://www.w3.org/2005/08/addressing\" xmlns:u=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd\">");
			body.a("\r\n  <s:Header>");
			body.a("\r\n    <a:Action s:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue</a:Action>");
			body.a("\r\n    <a:ReplyTo>");
			body.a("\r\n      <a:Address>http://www.w3.org/2005/08/addressing/anonymous</a:Address>");
			body.a("\r\n    </a:ReplyTo>");
			body.a("\r\n    <a:To s:mustUnderstand=\"1\">TOURL</a:To>");
			body.a("\r\n    <o:Security s:mustUnderstand=\"1\" xmlns:o=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd\">");
			body.a("\r\n      <u:Timestamp Id=\"Timestamp\">");
			body.a("\r\n        <u:Created>PARAM_CREATEDTIME</u:Created>");
			body.a("\r\n        <u:Expires>PARAM_EXPIREDTIME</u:Expires>");
			body.a("\r\n      </u:Timestamp>");
			body.a("\r\n      <o:UsernameToken>");
			body.a("\r\n        <o:Username>USERNAME</o:Username>");
			body.a("\r\n        <o:Password>PASSWORD</o:Password>");
			body.a("\r\n      </o:UsernameToken>");
			body.a("\r\n    </o:Security>");
			body.a("\r\n  </s:Header>");
			body.a("\r\n  <s:Body>");
			body.a("\r\n    <t:RequestSecurityToken xmlns:t=\"http://schemas.xmlsoap.org/ws/2005/02/trust\">");
			body.a("\r\n      <wsp:AppliesTo xmlns:wsp=\"http://schemas.xmlsoap.org/ws/2004/09/policy\">");
			body.a("\r\n        <a:EndpointReference>");
			body.a("\r\n          <a:Address>urn:federation:MicrosoftOnline</a:Address>");
			body.a("\r\n        </a:EndpointReference>");
			body.a("\r\n      </wsp:AppliesTo>");
			body.a("\r\n      <t:KeyType>http://schemas.xmlsoap.org/ws/2005/05/identity/NoProofKey</t:KeyType>");
			body.a("\r\n      <t:RequestType>http://schemas.xmlsoap.org/ws/2005/02/trust/Issue</t:RequestType>");
			body.a("\r\n    </t:RequestSecurityToken>");
			body.a("\r\n  </s:Body>");
			body.a("\r\n</s:Envelope>");
			body.s("USERNAME", loginName.e());
			body.s("PASSWORD", GetPassword());
			body.s("TOURL", stsAuthUrl.e());
			body.s("PARAM_CREATEDTIME", created.e());
			body.s("PARAM_EXPIREDTIME", expires.e());
			http.FG(TextCodec.ER(body.e()));
			http.G(stsAuthUrl.e());
			xml.L();
			xml.Tj(TextCodec.EG(http.FY()));
			// The federated service must return a SAML assertion. Its subtree, read through UI(),
			// becomes the Security header of the second token request.
			if (!xml.TW("/Envelope/Body/RequestSecurityTokenResponse/RequestedSecurityToken/Assertion")) {
				throw new ClientException(913, "0 Unrecognized response when getting Federated Active Directory authentication, please check your credentials.");
			}
			xml.To("/Envelope/Body/RequestSecurityTokenResponse/RequestedSecurityToken/Assertion");
			body.a();
			body.a("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
			body.a("\r\n<S:Envelope xmlns:S=\"http://www.w3.org/2003/05/soap-envelope\" ");
			body.a("\r\n    xmlns:wsse=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd\" ");
			body.a("\r\n    xmlns:wsp=\"http://schemas.xmlsoap.org/ws/2004/09/policy\" ");
			body.a("\r\n    xmlns:wsu=\"http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd\" ");
			body.a("\r\n    xmlns:wsa=\"http://www.w3.org/2005/08/addressing\" ");
			body.a("\r\n    xmlns:wst=\"http://schemas.xmlsoap.org/ws/2005/02/trust\">");
			body.a("\r\n  <S:Header>");
			body.a("\r\n    <wsa:Action S:mustUnderstand=\"1\">http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue</wsa:Action>");
			body.a("\r\n    <wsa:To S:mustUnderstand=\"1\">PARAM_STSENDPOINT</wsa:To>");
			body.a("\r\n    <ps:AuthInfo xmlns:ps=\"http://schemas.microsoft.com/LiveID/SoapServices/v1\" Id=\"PPAuthInfo\">");
			body.a("\r\n      <ps:BinaryVersion>5</ps:BinaryVersion>");
			body.a("\r\n      <ps:HostingApp>Managed IDCRL</ps:HostingApp>");
			body.a("\r\n    </ps:AuthInfo>");
			body.a("\r\n    <wsse:Security>PARAM_ASSERTION</wsse:Security>");
			body.a("\r\n  </S:Header>");
			body.a("\r\n  <S:Body>");
			body.a("\r\n    <wst:RequestSecurityToken xmlns:wst=\"http://schemas.xmlsoap.org/ws/2005/02/trust\" Id=\"RST0\">");
			body.a("\r\n      <wst:RequestType>http://schemas.xmlsoap.org/ws/2005/02/trust/Issue</wst:RequestType>");
			body.a("\r\n      <wsp:AppliesTo>");
			body.a("\r\n        <wsa:EndpointReference>");
			body.a("\r\n          <wsa:Address>PARAM_IDCRL_SERVICE_TARGET</wsa:Address>");
			body.a("\r\n        </wsa:EndpointReference>");
			body.a("\r\n      </wsp:AppliesTo>");
			body.a("\r\n      <wsp:PolicyReference URI=\"PARAM_IDCRL_POLICY\"></wsp:PolicyReference>");
			body.a("\r\n      <wst:KeyType>http://schemas.xmlsoap.org/ws/2005/05/identity/NoProofKey</wst:KeyType>\r\n");
			body.a("\r\n      <wst:TokenType>urn:oasis:names:tc:SAML:1.0:assertion</wst:TokenType>\r\n");
			body.a("\r\n    </wst:RequestSecurityToken>");
			body.a("\r\n  </S:Body>");
			body.a("\r\n</S:Envelope>");
			body.s("PARAM_STSENDPOINT", StsEndpoint.e());
			body.s("PARAM_ASSERTION", xml.UI());
			body.s("PARAM_IDCRL_SERVICE_TARGET", serviceTarget.e());
			body.s("PARAM_IDCRL_POLICY", servicePolicy.e());
			http.FD(0);
			http.Ft("application/soap+xml; charset=utf-8");
			http.FG(TextCodec.ER(body.e()));
			http.Fl(StsEndpoint.e());
			http.Fm(2);
		}
		// Both branches end with a response that must contain BinarySecurityToken. Its value,
		// prefixed with "BPOSIDCRL ", becomes the Authorization header of a request to cookieUrl.
		xml.L();
		xml.Tj(TextCodec.EG(http.FY()));
		if (!xml.a("/Envelope/Body/RequestSecurityTokenResponse/RequestedSecurityToken/BinarySecurityToken/")) {
			throw new ClientException(913, "Unrecognized response when getting SharePoint online security cookies, please check your credentials.");
		}
		xml.To("/Envelope/Body/RequestSecurityTokenResponse/RequestedSecurityToken/BinarySecurityToken/");
		PathBuilder authorization = new PathBuilder();
		authorization.a("BPOSIDCRL ");
		authorization.a(xml.UO());
		http.Fm(4);
		http.Ft("");
		http.FN(authorization.e());
		http.Fl(cookieUrl.e());
		http.PQ(Ft());
		// Errors from the cookie request are caught and ignored. Whatever cookies the helper
		// client received are still collected.
		try {
			http.Fm(1);
		} catch (Exception) {
		}
		int cookieCount = http.Fk();
		// The cookies are joined as name=value pairs separated by ";". For example, two cookies A
		// and B give "A=1;B=2".
		for (int index = 0; index < cookieCount; index++) {
			string cookieName = http.Pa(index).v();
			string cookieValue = http.Pa(index).M();
			if (SpOnlineCookies.q() > 0) {
				SpOnlineCookies.a(";");
			}
			SpOnlineCookies.a(cookieName);
			SpOnlineCookies.a("=");
			SpOnlineCookies.a(cookieValue);
		}
	}
	private void MatchesCredentialUser(string loginName, string storedName, bool[] matches) {
		PathBuilder loginUser = new PathBuilder();
		PathBuilder loginDomain = new PathBuilder();
		PathBuilder storedUser = new PathBuilder();
		PathBuilder storedDomain = new PathBuilder();
		this.SplitUserName(loginName, loginDomain, loginUser);
		this.SplitUserName(storedName, storedDomain, storedUser);
		if (X(loginUser.e(), storedUser.e()) != 0) {
			matches[0] = false;
		} else {
			loginDomain.b();
			storedDomain.b();
			if (loginDomain.mI(storedDomain.e()) == -1) {
				matches[0] = false;
			} else {
				matches[0] = true;
			}
		}
	}
	/// <summary>
	/// "@" is checked before "\", so "DOM\a@b" splits into user "DOM\a" and domain "b". "jo@corp"
	/// gives user "jo" and domain "corp". "CORP\jo" gives domain "CORP" and user "jo". With neither
	/// separator, the whole string is the user and domain is left as passed in.
	/// </summary>
	private void SplitUserName(string fullName, PathBuilder domain, PathBuilder user) {
		PathBuilder name = new PathBuilder();
		name.e(fullName);
		int separator;
		if (name.mI("@") == -1 && name.mI("\\") == -1) {
			user.my(name);
		} else if (name.mI("@") != -1) {
			separator = name.mI("@");
			domain.my(name);
			user.my(name);
			user.n(0, separator);
			domain.X(separator + 1);
		} else {
			separator = name.mI("\\");
			domain.my(name);
			user.my(name);
			domain.n(0, separator);
			user.X(separator + 1);
		}
	}
	/// <summary>
	/// CredReadW looks up a Windows Credential Manager entry by target name and type. The pointer
	/// it returns must be released with CredFree.
	/// </summary>
	[DllImport("advapi32.dll", EntryPoint = "CredReadW", SetLastError = true, CharSet = CharSet.Unicode)]
	private static extern bool CredRead(string target, CredentialType type, int reservedFlag, out IntPtr credential);
	[DllImport("advapi32.dll", EntryPoint = "CredFree", SetLastError = true, CharSet = CharSet.Unicode)]
	private static extern void CredFree(IntPtr credential);
	/// <summary>
	/// GetUserNameEx fills the caller's buffer, takes the buffer size by reference and returns
	/// nonzero on success.
	/// </summary>
	[DllImport("secur32.dll", EntryPoint = "GetUserNameEx", CharSet = CharSet.Auto)]
	internal static extern int GetUserNameEx(int nameFormat, StringBuilder userName, ref int size);
	/// <summary>
	/// Must keep the field order and types of the native credential structure, because
	/// Marshal.PtrToStructure maps the fields by position. UserNameField holds the stored user
	/// name.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
	private struct CredentialInfo {
		public int Flags;
		public int CredentialType;
		[MarshalAs(UnmanagedType.LPWStr)]
		public string TargetName;
		[MarshalAs(UnmanagedType.LPWStr)]
		public string Comment;
		public System.Runtime.InteropServices.FILETIME LastWritten;
		public int CredentialBlobSize;
		public IntPtr CredentialBlob;
		public int Persist;
		public int AttributeCount;
		public IntPtr Attributes;
		[MarshalAs(UnmanagedType.LPWStr)]
		public string TargetAlias;
		[MarshalAs(UnmanagedType.LPWStr)]
		public string UserNameField;
	}
	/// <summary>
	/// When no credential is found, userName is left untouched. AuthenticateOnline treats an empty
	/// result as "no stored user".
	/// </summary>
	private void ReadStoredCredentialUser(string target, PathBuilder userName) {
		IntPtr credentialPtr;
		if (CredRead(target, CredentialType.DomainPassword, 0, out credentialPtr)) {
			CredentialInfo credential = (CredentialInfo)Marshal.PtrToStructure(credentialPtr, typeof(CredentialInfo));
			userName.e(credential.UserNameField);
			if (credentialPtr != IntPtr.Zero) {
				CredFree(credentialPtr);
			}
		}
	}
	/// <summary>
	/// Asks for name format 8 into a 512-character buffer. On failure, userName stays as it was,
	/// and the caller checks whether it is empty.
	/// </summary>
	private void GetCurrentUserPrincipalName(PathBuilder userName) {
		StringBuilder buffer = new StringBuilder(512);
		int size = 512;
		if (GetUserNameEx(8, buffer, ref size) != 0) {
			userName.e(buffer.ToString());
		}
	}
	/// <summary>
	/// Posts a Login SOAP envelope to the site URL plus AuthenticationServicePath. The user name
	/// and password are added through dP. This uses GetSiteUrl, so SiteUrlOverride plays no part.
	/// The reply is searched as plain text for the CookieName element.
	/// </summary>
	protected internal void AuthenticateFormBased() {
		ForwardingTraceWriter http = new ForwardingTraceWriter(this, new object());
		PathBuilder serviceUrl = new PathBuilder();
		PathBuilder envelope = new PathBuilder();
		PathBuilder responseText = new PathBuilder();
		http.JB(((IRequestHost)this).j());
		serviceUrl.a(GetSiteUrl());
		envelope.a("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
		envelope.a("<soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\">");
		envelope.a("<soap:Body><Login xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\">");
		envelope.a("<username>");
		envelope.dP(GetUserName());
		envelope.a("</username>");
		envelope.a("<password>");
		envelope.dP(GetPassword());
		envelope.a("</password>");
		envelope.a("</Login></soap:Body></soap:Envelope>");
		if (!serviceUrl.ma("/")) {
			serviceUrl.a("/");
		}
		serviceUrl.a(AuthenticationServicePath.e());
		http.Fl(serviceUrl.e());
		http.Ft("text/xml; charset='UTF-8'");
		http.PB("SOAPAction: \"http://schemas.microsoft.com/sharepoint/soap/Login\"");
		http.FG(envelope.n());
		http.G(serviceUrl.e());
		responseText.e(TextCodec.EG(http.FY()));
		int start = responseText.mI("<CookieName>");
		if (start == -1) {
			throw new ClientException(909, "Failed to get Form-based cookies.");
		}
		int end = responseText.u("</CookieName>", start);
		if (end == -1) {
			throw new ClientException(909, "Failed to get Form-based cookies.");
		}
		// responseText is narrowed to the text between the CookieName tags. Only a response cookie
		// that responseText.O matches is kept. The loop stops at the first match.
		responseText.n(start + base.h("<CookieName>"), end);
		int cookieCount = http.Fk();
		for (int index = 0; index < cookieCount; index++) {
			string cookieName = http.Pa(index).v();
			if (responseText.O(cookieName)) {
				string cookieValue = http.Pa(index).M();
				// Replaced only when a matching cookie is found. If none matches, FormBasedCookies
				// stays empty, and EnsureFormBasedCookies then raises 909.
				FormBasedCookies.a();
				FormBasedCookies.a(cookieName);
				FormBasedCookies.a("=");
				FormBasedCookies.a(cookieValue);
				break;
			}
		}
	}
	/// <summary>
	/// Returns empty when there is no SoapResponse. A path with "@" is split at the position mR
	/// reports, giving an element path and an attribute name. The element path is passed to L. The
	/// attribute is read through DecodeValue, or the element text through base.G() when no
	/// attribute was given.
	/// </summary>
	public string GetSoapResponseValue(string path) {
		PathBuilder soapResponse = new PathBuilder();
		PathBuilder attribute = new PathBuilder();
		PathBuilder elementPath = new PathBuilder();
		string result = "";
		soapResponse.e(((IResponseReader)this).n("SoapResponse"));
		if (soapResponse.q() > 0) {
			elementPath.e(path);
			int attributeIndex = elementPath.mR("@");
			if (attributeIndex != -1) {
				attribute.e(elementPath.e());
				attribute.X(attributeIndex + 1);
				elementPath.n(0, attributeIndex);
			}
			L(elementPath.e());
			if (!attribute.W("")) {
				result = DecodeValue(attribute.e());
			} else {
				result = base.G();
			}
		}
		return result;
	}
	/// <summary>
	/// Each branch returns a value when property.L() is true and otherwise applies the incoming
	/// value. A branch with no setter code does nothing on a write and returns "". Names not listed
	/// here go to base.GetProperty.
	/// </summary>
	protected internal override string GetProperty(CookieHeader property) {
		int index;
		if (property.n("SoapResponse")) {
			if (property.L()) {
				return u();
			}
		} else if (property.n("SoapRequest")) {
			if (property.L()) {
				return this.P();
			}
		} else if (property.n("TransferredHeaders")) {
			if (property.L()) {
				return Fw();
			}
		} else if (property.n("SiteURL")) {
			if (property.L()) {
				return SiteUrlOverride.e();
			}
			SiteUrlOverride.e(property.G());
		} else if (property.n("IncludedFields")) {
			if (property.L()) {
				return IncludedFields.e();
			}
			IncludedFields.e(property.G());
		} else if (property.n("FullRequest") && property.L()) {
			if (!BD()) {
				throw new ClientException(909, "You must set TransferredRequest to On first.");
			}
			return TextCodec.Eu(base.p) + TextCodec.Eu(ServerInfo.k());
		} else if (property.n("FullResponse") && property.L()) {
			return Fl() + "\r\n" + Fw() + "\r\n" + TextCodec.EG(FY());
		} else if (property.n("SPOnlineSecurityCookies")) {
			// Every read performs a full AuthenticateOnline exchange before returning the cookies.
			// It does not return the stored copy.
			if (property.L()) {
				AuthenticateOnline();
				return SpOnlineCookies.e();
			}
			SpOnlineCookies.e(property.q());
		} else if (property.n("OtherHeaders")) {
			if (property.L()) {
				return Fm();
			}
			this.PB(property.G());
		} else if (property.n("SPOnlineAuth")) {
			if (property.L()) {
				return SpOnlineAuthEnabled.ToString();
			}
			this.SetSpOnlineAuth(property.D());
		} else if (property.n("SPOnlineSSO")) {
			if (property.L()) {
				return SpOnlineSsoEnabled.ToString();
			}
			SpOnlineSsoEnabled = property.D();
		} else if (property.n("SPOnlineADFSAuthScheme")) {
			if (property.L()) {
				return AdfsAuthScheme.ToString();
			}
			AdfsAuthScheme = property.X();
		} else if (property.n("LogSPOnline")) {
			if (property.L()) {
				return IsLogging().ToString();
			}
			this.EnableLogging(property.D());
		} else if (property.n("SPOnlineRequest")) {
			if (property.L()) {
				return GetRequest();
			}
		} else if (property.n("SPOnlineResponse")) {
			if (property.L()) {
				return GetResponse();
			}
		} else if (property.n("ParseCustomResponse")) {
			if (property.L()) {
				return parseCustomResponse.ToString();
			}
			parseCustomResponse = property.D();
		} else if (property.n("XPath")) {
			if (property.L()) {
				return xpathHelper.UY();
			}
			xpathHelper.To(property.G());
		} else if (property.n("XText")) {
			if (property.L()) {
				return xpathHelper.UR();
			}
		} else if (property.n("XElement")) {
			if (property.L()) {
				return xpathHelper.Uw();
			}
		} else if (property.n("XNamespace")) {
			if (property.L()) {
				return xpathHelper.Un();
			}
		} else if (property.n("XParent")) {
			if (property.L()) {
				return xpathHelper.UA();
			}
		} else if (property.n("XPrefix")) {
			if (property.L()) {
				return xpathHelper.Uv();
			}
		} else if (property.n("XSubTree")) {
			if (property.L()) {
				return xpathHelper.UI();
			}
		} else if (property.n("XAttributesCount")) {
			if (property.L()) {
				return xpathHelper.M().C().ToString();
			}
		} else if (property.n("XAttributesName")) {
			if (property.L()) {
				index = property.b();
				return xpathHelper.W(index);
			}
		} else if (property.n("XAttributesValue")) {
			if (property.L()) {
				index = property.b();
				return xpathHelper.q(index);
			}
		} else if (property.n("XAttributesNamespace")) {
			if (property.L()) {
				index = property.b();
				return ((XmlAttribute)xpathHelper.M().L(index)).M();
			}
		} else if (property.n("XAttributesPrefix")) {
			if (property.L()) {
				index = property.b();
				return ((XmlAttribute)xpathHelper.M().L(index)).G();
			}
		} else if (property.n("XChildrenCount")) {
			if (property.L()) {
				return xpathHelper.UX().ToString();
			}
		} else if (property.n("XChildrenName")) {
			if (property.L()) {
				index = property.b();
				return ((XmlChild)xpathHelper.UH().L(index)).P();
			}
		} else if (property.n("XChildrenXText")) {
			if (property.L()) {
				index = property.b();
				return ((XmlChild)xpathHelper.UH().L(index)).G();
			}
		} else if (property.n("XChildrenNamespace")) {
			if (property.L()) {
				index = property.b();
				return ((XmlChild)xpathHelper.UH().L(index)).I();
			}
		} else if (property.n("XChildrenPrefix")) {
			if (property.L()) {
				index = property.b();
				return ((XmlChild)xpathHelper.UH().L(index)).M();
			}
		} else if (property.n("SPOnlineSTS")) {
			if (property.L()) {
				return StsEndpoint.e();
			}
			StsEndpoint.e(property.q());
		} else if (property.n("FormBasedAuth")) {
			if (property.L()) {
				return FormAuthEnabled.ToString();
			}
			this.SetFormBasedAuth(property.D());
		} else if (property.n("FormBasedCookies") && property.L()) {
			// Like SPOnlineSecurityCookies, every read runs a new form-based login.
			this.AuthenticateFormBased();
			return FormBasedCookies.e();
		} else if (property.n("Authorization")) {
			if (property.L()) {
				return Authorization.e();
			}
			Authorization.e(property.q());
		} else if (property.n("SSODomain")) {
			if (property.L()) {
				return SsoDomain.e();
			}
			SsoDomain.e(property.q());
		} else if (property.n("RecordToString")) {
			// The read uses RecordBuffer.ToString(), while the write goes through e.
			if (property.L()) {
				return RecordBuffer.ToString();
			}
			RecordBuffer.e(property.q());
		} else {
			return base.GetProperty(property);
		}
		return "";
	}
	}
}

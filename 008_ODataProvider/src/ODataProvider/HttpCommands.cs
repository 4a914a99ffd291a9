/*
 * Implements the HTTP get and post commands and the sign-in helper beside them. HttpRequestHelper
 * runs an OnlineSignIn against the site's base URL and returns the cookie the sign-in reports,
 * logging the raw exchange when a log file is set; ConfigureProxy copies the proxy, firewall and
 * server-certificate settings onto that sign-in. HttpSchema holds the schema text both commands
 * return from GetSchema, plus helpers that turn a response's cookies and headers into output
 * properties. Each command builds an HttpRequest through HttpSchema.GetConnection and sends it
 * through HttpRequestHandler and HttpExecutor. It then writes the status, content, cookies and
 * headers back onto the arguments before pushing a result.
 */
namespace ODataProvider {
using System;


internal class HttpRequestHelper {
	/// <summary>
	/// Same as SendRequestForDomain with an empty domain, so no SSODomain setting is sent.
	/// </summary>
	internal static string SendRequest(string user,string password,string url,BuilderState settings)
	{
		string cookie=SendRequestForDomain(user,password,url,"",settings);
		return cookie;
	}
	/// <summary>
	/// Returns the cookie read after Authenticate succeeds. If Authenticate throws, the exception
	/// leaves the method, but the finally block still writes the log first.
	/// </summary>
	internal static string SendRequestForDomain(string user,string password,string url,string domain,BuilderState settings)
	{
		string cookie="";
		OnlineSignIn request=new OnlineSignIn();
		ConfigureProxy(request,settings);
		string logFile=settings.GetValue("logfile");
		ValueList<string> sensitiveParams=null;
		if(url.LastIndexOf('/')>9)
		{
		url=TextHelper.Substring(url,0,TextHelper.Substring(url,9).IndexOf('/')+9);
		}
		request.Config("UserAgent=EvdeFen Data Provider Engine - www.provider-engine.example - Accepts: gzip");
		// User and password are XML-escaped before they are handed to the sign-in.
		request.SetUser(StringHelper.EscapeXml(user));
		request.SetPassword(StringHelper.EscapeXml(password));
		request.SetApplicationUrn(url);
		request.SetRealmType(0);
		// An empty or null domain leaves SSODomain unset.
		if(!StringHelper.IsNullOrEmpty(domain))
		{
		request.Config("SSODomain="+domain);
		}
		try
		{
		request.Authenticate();
		cookie=request.Config("SPOnlineCookie");
		}
		finally
		{
		// Logging sits in finally so a failed sign-in is recorded too. The raw request goes
		// through StringHelper.j with the names listed in sensitiveurlparams (an empty list when
		// that setting is empty), the raw response is logged as is, and both are written at level
		// 4.
		if(!StringHelper.IsNullOrEmpty(logFile))
		{
		sensitiveParams=null;
		string sensitive=settings.GetValue("sensitiveurlparams");
		if(!StringHelper.IsNullOrEmpty(sensitive))
		{
		sensitiveParams=new ValueList<string>();
		sensitiveParams.W(StringHelper.Us(sensitive,true));
		}
		if(sensitiveParams==null)
		{
		sensitiveParams=new ValueList<string>();
		}
		Logger.V(logFile).a(4,"[Request] {0}",new string[]{StringHelper.j(sensitiveParams,request.Config("rawrequest"),"xml",true)});
		Logger.V(logFile).a(4,"[Response] {0}",new string[]{request.Config("rawresponse")});
		}
		}
		string result=cookie;
		return result;
	}
	/// <summary>
	/// Each setting is applied only when non-empty, so absent settings leave the sign-in's own
	/// values. A non-empty proxy_server wins: proxy_auto is read only when proxy_server is empty.
	/// The firewall and sslcert settings apply in either case.
	/// </summary>
	internal static void ConfigureProxy(OnlineSignIn request,BuilderState settings)
	{
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("proxy_server")))
		{
		request.SetProxyServer(settings.GetValue("proxy_server"));
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("proxy_port")))
		{
		// StringHelper.ToInt is given 80 as its fallback for the port.
		request.SetProxyPort(StringHelper.ToInt(settings.GetValue("proxy_port"),80));
		}
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("proxy_user")))
		{
		request.SetProxyUser(settings.GetValue("proxy_user"));
		}
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("proxy_password")))
		{
		request.SetProxyPassword(settings.GetValue("proxy_password"));
		}
		// Compared after lowering, so case is ignored. Values other than basic, digest,
		// proprietary, none and ntlm set no scheme at all.
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("proxy_authscheme")))
		{
		string authScheme=settings.GetValue("proxy_authscheme").ToLower();
		if(authScheme.Equals("basic"))
		{
		request.SetProxyAuthScheme(0);
		}
		else
		{
		if(authScheme.Equals("digest"))
		{
		request.SetProxyAuthScheme(1);
		}
		else
		{
		if(authScheme.Equals("proprietary"))
		{
		request.SetProxyAuthScheme(2);
		}
		else
		{
		if(authScheme.Equals("none"))
		{
		request.SetProxyAuthScheme(3);
		}
		else
		{
		if(authScheme.Equals("ntlm"))
		{
		request.SetProxyAuthScheme(4);
		}
		}
		}
		}
		}
		}
		// Same pattern for the SSL type: always→1, auto→0, never→2, tunnel→3; any other value
		// changes nothing.
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("proxy_ssltype")))
		{
		string sslType=settings.GetValue("proxy_ssltype").ToLower();
		if(sslType.Equals("always"))
		{
		request.SetProxySSLType(1);
		}
		else
		{
		if(sslType.Equals("auto"))
		{
		request.SetProxySSLType(0);
		}
		else
		{
		if(sslType.Equals("never"))
		{
		request.SetProxySSLType(2);
		}
		else
		{
		if(sslType.Equals("tunnel"))
		{
		request.SetProxySSLType(3);
		}
		}
		}
		}
		}
		}
		else
		{
		// proxy_auto must be non-empty and read as true; because ToBool is given true as its
		// fallback, a value it cannot read also turns detection on. RaiseProxyReadErrors=false is
		// set before auto-detection is switched on.
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("proxy_auto"))&&StringHelper.ToBool(settings.GetValue("proxy_auto"),true))
		{
		request.Config("RaiseProxyReadErrors=false");
		request.SetAutoDetectProxy(true);
		}
		}
		// Firewall settings are passed as "Name=value" config strings, and port, user and password
		// only when non-empty.
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("firewall_server")))
		{
		request.Config("FirewallHost="+settings.GetValue("firewall_server"));
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("firewall_port")))
		{
		request.Config("FirewallPort="+settings.GetValue("firewall_port"));
		}
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("firewall_user")))
		{
		request.Config("FirewallUser="+settings.GetValue("firewall_user"));
		}
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("firewall_password")))
		{
		request.Config("FirewallPassword="+settings.GetValue("firewall_password"));
		}
		// Lowered and mapped none→0, tunnel→1, socks4→2, socks5→3; other values send no
		// FirewallType.
		if(!StringHelper.IsNullOrEmpty(settings.GetValue("firewall_type")))
		{
		string firewallType=settings.GetValue("firewall_type").ToLower();
		if(firewallType.Equals("none"))
		{
		request.Config(System.String.Concat("FirewallType=",0));
		}
		else
		{
		if(firewallType.Equals("tunnel"))
		{
		request.Config(System.String.Concat("FirewallType=",1));
		}
		else
		{
		if(firewallType.Equals("socks4"))
		{
		request.Config(System.String.Concat("FirewallType=",2));
		}
		else
		{
		if(firewallType.Equals("socks5"))
		{
		request.Config(System.String.Concat("FirewallType=",3));
		}
		}
		}
		}
		}
		}
		// "*" switches on AcceptAnyServerCert; any other non-empty value is passed to
		// AcceptServerCertificate as the one certificate to accept.
		string sslCert=settings.GetValue("sslcert");
		if(!StringHelper.IsNullOrEmpty(sslCert))
		{
		if(!sslCert.Equals("*"))
		{
		request.AcceptServerCertificate(settings.GetValue("sslcert"));
		}
		else
		{
		request.Config("AcceptAnyServerCert=true");
		}
		}
	}
}
internal class HttpOperationBase {
}
internal class DefaultValues {
	internal static DefaultValues Instance=new DefaultValues();
	internal string FirstValue;
	internal string SecondValue;
	internal string ThirdValue;
	/// <summary>
	/// Instance is built by its field initializer before this static constructor body runs, so
	/// these assignments land on that object.
	/// </summary>
	static DefaultValues()
	{
		Instance.FirstValue="a";
		Instance.SecondValue="b";
		Instance.ThirdValue="c";
	}
}
internal class ConnectionBase2 {
}
internal sealed class HttpSchema {
	internal static string OutputSchema;
	internal static string InputSchema;
	internal static string OAuthSchema;
	internal static string ParameterSchema;
	internal static string FullSchema;
	/// <summary>
	/// OutputSchema is assigned before FullSchema because FullSchema ends with it; in the other
	/// order, the null string would concatenate as empty and the outputs would be lost from
	/// FullSchema.
	/// </summary>
	static HttpSchema()
	{
		OutputSchema=("<output name=statuscode     desc='The HTTP status code returned from the request.' />"+"<output name=content        desc='The content of the HTTP response.' />"+"<output name=cookie:*       desc='The cookies returned with the response.' />"+"<output name=allcookies     desc='All of the cookies from the response, returned as a single string.' />"+"<output name=header:*       desc='The headers returned with the response.' />");
		InputSchema=("<input name=user            desc='The username to authenticate with if the authscheme parameter is set to something other than None.' />"+"<input name=password        desc='The password to authenticate with if the authscheme parameter is set to something other than None.' />"+"<input name=authscheme      desc='The authorization mechanism to use. Only relevant if user and password are provided. Valid values are BASIC, DIGEST, and NTLM. Defaults to BASIC.' values='NONE,BASIC,DIGEST,NTLM' default='BASIC' />");
		OAuthSchema=("<input name='version' values='Disabled,1.0,2.0' default='Disabled' desc='The OAuth version. Use OAuth to authorize the request. Default is Disabled.'/>"+"<input name='token' desc='The request token for OAuth.'/>"+"<input name='token_secret' desc='The request token secret. OAuth 1.0 only.'/>"+"<input name='sign_method' values='HMAC-SHA1,PLAINTEXT' default='HMAC-SHA1' desc='The signature method used to calculate the signature for OAuth 1.0.' />"+"<input name='client_id' desc='The client Id. OAuth 1.0 only.'/>"+"<input name='client_secret' desc='The client secret. OAuth 1.0 only.'/>");
		ParameterSchema=("<input name=paramname#  desc='The name for each parameter to pass with the request.'/>"+"<input name=paramvalue# desc='The value for each parameter to pass with the request.'/>");
		FullSchema=(DescriptionBuilder.CommonInputs("http")+DescriptionBuilder.CommonInputs("http","header")+DescriptionBuilder.CommonInputs("http","cookie")+"<ns prefix='ssl' name='http://www.feed-namespaces.example/ns?ssl/' />"+"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />"+"<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' />"+"<input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' />"+"<input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' />"+"<input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' />"+"<input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' />"+"<input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' />"+"<input name='proxy_authtoken'   desc='The proxy authentication token.' />"+"<input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>"+"<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' />"+"<input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' />"+"<input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' />"+"<input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' />"+"<input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>"+"<input name='kerberoskdc'       desc='The KDC setting of Kerberos, available when authscheme is Negotiate. '/>"+"<input name='kerberosrealm'     desc='The Realm setting of Kerberos, available when authscheme is Negotiate. '/>"+"<input name=internalconfig#     desc='Sets an internal configuration setting.'/>"+"<input name='charset'           desc='The charset of the exchanged/transferred data.' default='UTF-8'/>"+"<input name=httpversion      desc='Version of the HTTP protocol to use.' values='1.0,1.1' default='1.1' />"+"<input name=cookie:*         desc='Any cookies to add to the request.' />"+"<input name=followredirects  desc='Whether or not to follow HTTP redirects.' values='TRUE,FALSE' default='TRUE' />"+"<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>"+"<input name='sslclientcert'     desc='The name of the certificate store for the client certificate.' />"+"<input name='sslclientcerttype' desc='The store type of the client certificate.' values='USER,MACHINE,PFXFILE,PFXBLOB,JKSFILE,JKSBLOB,PEMKEY_FILE,PEMKEY_BLOB,PUBLIC_KEY_FILE,PUBLIC_KEY_BLOB,SSHPUBLIC_KEY_BLOB,P7BFILE,P7BBLOB,SSHPUBLIC_KEY_FILE,PPKFILE,PPKBLOB,XMLFILE,XMLBLOB' />"+"<input name='sslclientcertpassword' desc='The password of the client certificate.' />"+"<input name='sslclientcertsubject' desc='The subject of the client certificate. Using an asterisk will find the first certificate in the store.' />"+"<input name='logfile'           desc='The file where exchanged/transferred data is logged.'/>"+"<input name='verbosity'         desc='The detail level to use when logging the exchanged/transferred data to the file specified by the logfile input.'/>"+"<output name=ssl:issuer          desc='The issuer of the SSL certificate.' />"+"<output name=ssl:subject         desc='The subject of the SSL certificate.' />"+OutputSchema);
	}
	/// <summary>
	/// Keeps only '@', ASCII digits and ASCII letters, so "Set-Cookie" becomes "SetCookie" and
	/// "x_id" becomes "xid". A null name throws on name.Length.
	/// </summary>
	internal static string SanitizeName(string name)
	{
		string result="";
		int index=0;
		while(index<name.Length)
		{
		char c=name[index];
		if(c=='@'||(c>='0'&&c<='9')||(c>='A'&&c<='Z')||(c>='a'&&c<='z'))
		{
		result=result+c;
		}
		index++;
		}
		return result;
	}
	/// <summary>
	/// A single value becomes "cookie:&lt;sanitized name&gt;"; an EventQueue of values sets
	/// "cookie:&lt;sanitized name&gt;#" once per entry. allcookies joins every pair as
	/// "name=value;" using the unsanitized name. For a=1 and b=[2,3] it is "a=1;b=2;b=3;", in the
	/// store's enumeration order, and it is empty when there are no cookies.
	/// </summary>
	internal static void AppendCookies(CommandArguments args,NameValueStore cookies)
	{
		string allCookies="";
		KeyEnumerator keys=cookies.i();
		while(keys.Dn())
		{
		string name=((string)keys.DS());
		if(!(cookies.r(name) is EventQueue))
		{
		string value=((string)cookies.r(name));
		args.SetProperty("cookie:"+SanitizeName(name),value);
		allCookies=allCookies+name+"="+value+";";
		}
		else
		{
		EventQueue values=((EventQueue)cookies.r(name));
		int index=0;
		while(index<values.F())
		{
		string value=((string)values.vS(index));
		args.SetProperty("cookie:"+SanitizeName(name)+"#",value);
		allCookies=allCookies+name+"="+value+";";
		index++;
		}
		}
		}
		args.SetProperty("allcookies",allCookies);
	}
	/// <summary>
	/// Same split as AppendCookies: a single value gives "header:&lt;sanitized name&gt;", and a
	/// list sets "header:&lt;sanitized name&gt;#" per entry; no combined property is written.
	/// </summary>
	internal static void AppendHeaders(CommandArguments args,NameValueStore headers)
	{
		KeyEnumerator keys=headers.i();
		while(keys.Dn())
		{
		string name=((string)keys.DS());
		if(!(headers.r(name) is EventQueue))
		{
		args.SetProperty("header:"+SanitizeName(name),(string)headers.r(name));
		}
		else
		{
		EventQueue values=((EventQueue)headers.r(name));
		int index=0;
		while(index<values.F())
		{
		args.SetProperty("header:"+SanitizeName(name)+"#",(string)values.vS(index));
		index++;
		}
		}
		}
	}
	/// <summary>
	/// Base64 text of StringHelper.bI over the ASCII bytes of the content. ASCIIEncoding turns each
	/// non-ASCII character into '?', so contents differing only in such characters give the same
	/// input bytes.
	/// </summary>
	internal static string ComputeGuid(string content)
	{
		string guid=StringHelper.ToBase64(StringHelper.bI((new System.Text.ASCIIEncoding()).GetBytes(content)));
		return guid;
	}
	/// <summary>
	/// When the variables have no connectionpoolkey (index 0 or below), a new item is created,
	/// given the key "HttpOps" and then filled from the argument variables. Otherwise the argument
	/// variables are used directly.
	/// </summary>
	internal static HttpRequest GetConnection(CommandArguments args)
	{
		BuilderState settings=args.GetVariables();
		if(settings.GetIndex("connectionpoolkey")<=0)
		{
		settings=args.CreateItem();
		settings.PutValue("connectionpoolkey","HttpOps");
		settings.CopyFrom(args.GetVariables());
		}
		HttpRequest connection=new HttpRequest(settings);
		return connection;
	}
}
internal class HttpGetCommand:CertificateFilter, ConnectionCommandBase {
	public string GetSchema()
	{
		return "<mirorel:info desc='Get a document from the Web using the HTTP get method.'>"+HttpSchema.FullSchema+HttpSchema.InputSchema+HttpSchema.OAuthSchema+"<input name=header:name#            desc='The name for each custom header to pass with the request.' />"+"<input name=header:value#           desc='The value for each custom header to pass with the request.' />"+"<input name=url                 desc='The URL to retrieve.' default='' required='true'/>"+"<input name=ifmodifiedsince     desc='The if-modified-since date and time to use as a filter for the results retrieved (for example: Sat, 25 Feb 2006 04:11:47 GMT).' />"+"<input name=localfile           desc='If specified, the results of the get will be written to this file.' /></mirorel:info>";
	}
	public void Execute(CommandArguments args)
	{
		this.q(args);
	}
	/// <summary>
	/// Replaced by the handler's stores on every request, so they only ever hold the latest
	/// response.
	/// </summary>
	private NameValueStore cookies=new NameValueStore();
	private NameValueStore headers=new NameValueStore();
	protected override void ProcessRequest(CommandArguments args)
	{
		if(StringHelper.IsGoogleAppEngine())
		{
		StringHelper.ApplyCertificateFilter(args,new string[]{"localfile"});
		}
		N=args;
		HttpRequest connection=HttpSchema.GetConnection(args);
		string version=args.GetVariable("version");
		// Only versions "1.0" and "2.0" add an Authorization header, built by
		// OAuthFlow.BuildSignedUrl for GET over the connection's eY(). The default "Disabled", or
		// any other value, sends none.
		if(!StringHelper.IsNullOrEmpty(version)&&(version.Equals("1.0")||version.Equals("2.0")))
		{
		OAuthContext oauth=OAuthContext.CreateFromSettings(args);
		connection.W("Authorization",OAuthFlow.BuildSignedUrl(oauth,"GET",connection.eY()));
		}
		string localFile=args.GetVariable("localfile");
		// A localfile is resolved through args.DC and passed to the connection with lW before the
		// request is sent.
		if(!StringHelper.IsNullOrEmpty(localFile))
		{
		connection.lW(args.DC(localFile));
		}
		HttpRequestHandler handler=new HttpRequestHandler(connection);
		HttpExecutor executor=new HttpExecutor();
		executor.h(handler,"GET");
		cookies=handler.GetCookies();
		headers=handler.GetResponseHeaders();
		string content=executor.N();
		// The response is read and the cookies and headers are taken from the handler before any
		// output property is set.
		args.SetProperty("statuscode",handler.GetStatusLine());
		args.SetProperty("rss:guid",HttpSchema.ComputeGuid(content));
		// ssl:issuer and ssl:subject are written only when both handler values are non-empty.
		if(!(handler.GetResponseContentType().Equals("")||handler.GetResponseText().Equals("")))
		{
		args.SetProperty("ssl:issuer",handler.GetResponseContentType());
		args.SetProperty("ssl:subject",handler.GetResponseText());
		}
		HttpSchema.AppendCookies(args,cookies);
		HttpSchema.AppendHeaders(args,headers);
		args.SetProperty("content",content);
		args.PushResultWithMessage("Get "+args.GetVariable("url"),content);
	}
}
internal class HttpPostCommand:CertificateFilter, ConnectionCommandBase {
	public string GetSchema()
	{
		return "<mirorel:info desc='Post data to a URL using the HTTP post method.'>"+HttpSchema.FullSchema+HttpSchema.InputSchema+HttpSchema.OAuthSchema+"<input name=header:name#            desc='The name for each custom header to pass with the request.' />"+"<input name=header:value#           desc='The value for each custom header to pass with the request.' />"+HttpSchema.ParameterSchema+"<input name=url                 desc='The destination URL.' default='' required='true'/>"+"<input name=postdata            desc='Data to include in the post. Use file:// followed by a file path to post the contents of a file.' default='' />"+"<input name=contenttype         desc='The content type for the post. Default is application/x-www-form-urlencoded' />"+"<input name=formencoding        desc='When encoding paramname# and paramvalue#, the format to use.' values='URLENCODED,FORMDATA' default='URLENCODED'/>"+"<input name=method              desc='The HTTP Method.' default='POST' value='POST,PUT,PATCH' /></mirorel:info>";
	}
	public void Execute(CommandArguments args)
	{
		this.q(args);
	}
	/// <summary>
	/// Body source, by precedence: postdata, then putdata, then the paramname#/paramvalue# pairs.
	/// The body is set on the handler before OAuth signing, because signing reads it back through
	/// GetRequestBody.
	/// </summary>
	protected override void ProcessRequest(CommandArguments args)
	{
		string method=args.GetVariable("method");
		// The filter step runs only for POST under the platform check; PUT and PATCH skip it.
		if(StringHelper.EqualsIgnoreCase(method,"POST")&&StringHelper.IsGoogleAppEngine())
		{
		StringHelper.ApplyCertificateFilter(args,null);
		}
		N=args;
		HttpRequest connection=HttpSchema.GetConnection(args);
		HttpRequestHandler handler=new HttpRequestHandler(connection);
		string postData=args.GetVariable("postdata");
		if(StringHelper.IsNullOrEmpty(postData))
		{
		postData=args.GetVariable("putdata");
		}
		string contentType=args.GetVariable("contenttype");
		string version=args.GetVariable("version");
		CamlStringBuilder body=new CamlStringBuilder();
		// The pairs are read only when neither postdata nor putdata is given, and only when at
		// least one paramname exists.
		if(StringHelper.IsNullOrEmpty(postData))
		{
		if(args.GetVariableIndex("paramname")>0)
		{
		int nameCount=args.GetVariableIndex("paramname");
		int valueCount=args.GetVariableIndex("paramvalue");
		// Each name needs a value: 3 names with 2 values throws before anything is sent.
		if(nameCount!=valueCount)
		{
		throw new ClientException("Mismatch between the paramname and paramvalue parameters.");
		}
		bool formData=StringHelper.EqualsIgnoreCase(args.GetVariable("formencoding"),"FORMDATA");
		if(formData)
		{
		connection.lt("MULTIPARTFORMDATA");
		}
		int index=0;
		while(index<nameCount)
		{
		string name=args.GetVariableAt("paramname",index);
		string value=args.GetVariableAt("paramvalue",index);
		if(formData)
		{
		if(value.StartsWith("file:///"))
		{
		try
		{
		handler.AddFormFieldBytes(name,StringHelper.V(new FileSource(TextHelper.Substring(value,"file:///".Length))));
		}
		catch(System.Exception)
		{
		throw new ClientException("Unable to open the file.");
		}
		}
		else
		{
		handler.AddFormField(name,value);
		}
		}
		else
		{
		if(value.StartsWith("file:///"))
		{
		throw new ClientException("file:///filename is only supported for FORMDATA formencoding (URLENCODED,FORMDATA).");
		}
		// Pairs are joined with '&' and only the value is encoded: StringHelper.Gm for OAuth 1.0,
		// UrlEncode otherwise; names go in as given. Names a and b with values "x" and "1" give
		// "a=x&b=1" before encoding.
		if(index>0)
		{
		body.vQ("&");
		}
		body.vQ(name);
		body.vQ("=");
		if(!StringHelper.IsNullOrEmpty(version)&&version.Equals("1.0"))
		{
		body.vQ(StringHelper.Gm(value));
		}
		else
		{
		body.vQ(StringHelper.UrlEncode(value));
		}
		}
		index++;
		}
		}
		}
		else
		{
		if(postData.StartsWith("file://"))
		{
		if(StringHelper.IsNullOrEmpty(contentType))
		{
		contentType=GetContentType(TextHelper.Substring(postData,7));
		}
		body.vQ(postData);
		}
		else
		{
		// With no content type given, POST defaults to form URL encoding; PUT and PATCH default to
		// text/html.
		if(StringHelper.IsNullOrEmpty(contentType))
		{
		if(StringHelper.EqualsIgnoreCase(method,"POST"))
		{
		contentType="application/x-www-form-urlencoded";
		}
		else
		{
		contentType="text/html";
		}
		}
		// The whole postdata is encoded only for this exact, case-sensitive content type; any
		// other type sends it unchanged.
		if(contentType.Equals("application/x-www-form-urlencoded"))
		{
		if(!StringHelper.IsNullOrEmpty(version)&&version.Equals("1.0"))
		{
		body.vQ(StringHelper.Gm(postData));
		}
		else
		{
		body.vQ(StringHelper.UrlEncode(postData));
		}
		}
		else
		{
		body.vQ(postData);
		}
		}
		}
		// An empty body is never set; in FORMDATA mode the body stays empty and the fields travel
		// through the handler's form fields.
		if(body.X()>0)
		{
		handler.SetRequestBody(body.ToString());
		}
		// The post data is added to the OAuth context only when a body exists, and the content
		// type is given to it before the signature is built.
		if(!StringHelper.IsNullOrEmpty(version)&&(version.Equals("1.0")||version.Equals("2.0")))
		{
		OAuthContext oauth=OAuthContext.CreateFromSettings(args);
		oauth.SetDescription(contentType);
		if(body.X()>0)
		{
		oauth.SetPostData(handler.GetRequestBody());
		}
		connection.W("Authorization",OAuthFlow.BuildSignedUrl(oauth,method,connection.eY()));
		}
		connection.lJ(contentType);
		HttpExecutor executor=new HttpExecutor();
		// The method string given by the caller (POST, PUT or PATCH) is passed straight to the
		// executor.
		string content=executor.N(handler,method);
		args.SetProperty("statuscode",handler.GetStatusLine());
		args.SetProperty("rss:guid",HttpSchema.ComputeGuid(content));
		if(!(handler.GetResponseContentType().Equals("")||handler.GetResponseText().Equals("")))
		{
		args.SetProperty("ssl:issuer",handler.GetResponseContentType());
		args.SetProperty("ssl:subject",handler.GetResponseText());
		}
		NameValueStore cookies=handler.GetCookies();
		NameValueStore headers=handler.GetResponseHeaders();
		HttpSchema.AppendCookies(args,cookies);
		HttpSchema.AppendHeaders(args,headers);
		args.SetProperty("content",content);
		args.PushResultWithMessage(method+" to "+args.GetVariable("url"),content);
	}
	/// <summary>
	/// Maps the lowercased extension from StringHelper.h, with empty meaning no extension:
	/// "/tmp/a.JSON" gives application/json, and an unknown or missing extension gives
	/// application/octet-stream.
	/// </summary>
	private static string GetContentType(string path)
	{
		string extension=StringHelper.ToLowerCase(StringHelper.IfEmpty(StringHelper.h(path),""));
		string contentType;
		if(extension.Equals(".txt"))
		{
		contentType="text/plain";
		}
		else
		{
		if(extension.Equals(".xml"))
		{
		contentType="application/xml";
		}
		else
		{
		if(extension.Equals(".jpg")||extension.Equals(".jpeg"))
		{
		contentType="image/jpeg";
		}
		else
		{
		if(extension.Equals(".png"))
		{
		contentType="image/png";
		}
		else
		{
		if(extension.Equals(".json"))
		{
		contentType="application/json";
		}
		else
		{
		contentType="application/octet-stream";
		}
		}
		}
		}
		}
		return contentType;
	}
}
}

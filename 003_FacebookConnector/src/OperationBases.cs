/*
 * Builds Graph API requests for reading, deleting, unliking and form posting, sends them through
 * HttpRequest and HttpRequestWrapper, and hands the JSON text to GraphApiClient along with path
 * mappings. OperationBase supplies input checks and id helpers. ReadOperationBase builds the URL
 * (by one id, by comma-separated ids, or /me/), appends access_token and an optional
 * appsecret_proof, then calls InsightsOperationBase.ExecuteInsightsRequest, which sends the
 * request, records ad throttle headers and parses the body from jsonRoot. DeleteOperation and
 * UnlikeOperation send DELETE and accept only a {"success":true} body, while FormPostOperationBase
 * posts a form or byte body to a caller-built URL. State set through SetJsonRoot, AddFieldName and
 * AddNameMapping lives on the instance and must be in place before ExecuteInsightsRequest runs.
 */
using System;
using System.IO.Compression;
using System.Management;
using System.Net.Sockets;
using System.Net.Security;
using System.Windows;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Linq;
using EvdeFen.Sql;
using System.Data.CData.Facebook;
namespace FacebookConnector {
  class OperationBase : IOAuthProvider {

    /// <summary>
    /// Each Execute method, and also ExecuteInsightsRequest and ExecuteFormPost, stores the context
    /// it was called with here on entry.
    /// </summary>
    protected internal IRequestContext requestContext = null;
    
    private ValueList<IParameterBag> outputRows = new ValueList<IParameterBag>();

    /// <summary>
    /// XML fragment spliced into each GetDescription document. It declares the AccessToken and
    /// Version inputs, with Version defaulting to 2.2; the version fills the v{0} part of the Graph
    /// URLs built below.
    /// </summary>
    protected internal static string CommonInputs = @"<input name='AccessToken' desc='The OAUTH access token. If empty will use default token.' /><input name='Version' desc='The Graph API version to use.' default='2.2' />";
    
    /// <summary>
    /// Returns b unchanged when it parses as a long, for example "123456789". Any string that fails
    /// goes instead through ProviderDateTime.N(b,false,true).os(), and the result is made a string
    /// by concatenation. Failing strings include null (ArgumentNullException), text such as "me",
    /// and a number beyond long's range (OverflowException), since all of them are caught.
    /// </summary>
    public String NormalizeId(String b) {
			try {
	  		long.Parse(b);
	  		return b;
	  	} catch ( Exception ){
	  		return "" + ProviderDateTime.N(b,false,true).os();
	  	}
    }
    
    public String ReadIdFrom(ProviderDateTime b,String c){
    	ProviderDateTime x = b.l(c,false,true);
  		String xb = x.id("");
    	return xb;
    }
    
    /// <summary>
    /// Throws the CoreException built from the same English text as the matching entry in
    /// MessageLocalizer's table, with the input name as {0}, whenever the input is null or empty.
    /// Otherwise the input is read a second time for the return.
    /// </summary>
    public string GetRequiredInput(string b, IRequestContext c) {
      string ret;

      if( Strings.IsNullOrEmpty( c.GetInput( b ) ) ) {
        throw MessageLocalizer.CreateException( "CoreException","The input {0} is required for this operation.", b);
        

      }

      ret = c.GetInput(b); return  ret;
    }
    
    /// <summary>
    /// Adds whatever b.iL() returns to outputRows. InsightsOperationBase declares its own
    /// non-virtual CollectOutput with this signature, which hides this one rather than overriding
    /// it.
    /// </summary>
    public void CollectOutput(IRequestContext b){
    	outputRows.Add(b.iL());
    }
    
		public void OnBatch(ResultList<IParameterBag> b){}
  }

  
  abstract class ReadOperationBase : InsightsOperationBase {
  	
  	/// <summary>
  	/// A single id gives the versioned base followed by id + "/?". A comma means several ids, so
  	/// they go into an ids= parameter and jsonRoot switches to "/json", so the body is read from
  	/// the top level instead of the default "/json/data". For example, Version 2.2 and id "123" end
  	/// in "v2.2/123/?", followed by fields= only when the Fields input is set. The root change
  	/// stays on the instance until SetJsonRoot is called again, and it affects parsing only because
  	/// this runs before ExecuteInsightsRequest. id must not be null.
  	/// </summary>
  	public String BuildUrl (IRequestContext c,String id){
  		String urlGenerated = String.Format(@"https://graph.facebook.com/v{0}/",c.GetInput("Version"));
  		if ( id.IndexOf(",") == -1 ){
  			urlGenerated = urlGenerated + id + "/?";
  		}else {
  			urlGenerated = urlGenerated + "/?ids=" + Strings.vR(id) + "&";
  			SetJsonRoot("/json");
  		}
  		
  		String fields = GetFieldsParameter(c);
  		if (!Strings.IsNullOrEmpty(fields)) {
  			urlGenerated = urlGenerated + "fields=" + fields;
  		}
  		return urlGenerated;
  	}
  	
  	/// <summary>
  	/// Builds the /me/ URL with no query string, so ExecuteRead starts the access_token parameter
  	/// with "?".
  	/// </summary>
  	public String BuildMeUrl(IRequestContext c){
  		String urlGenerated = String.Format(@"https://graph.facebook.com/v{0}/me/",c.GetInput("Version"));
  		return urlGenerated;
  	}
  	
  	
		/// <summary>
		/// An explicit URL input wins; without one, c equal to "GET" builds from the required ID
		/// input and any other value targets /me/, and c must not be null. For example, with no
		/// URL, ID "123" and no Fields, the URL ends in "123/?", so the token follows as
		/// "&amp;access_token=...". The token is skipped when the URL already carries
		/// access_token=.
		/// </summary>
		public void ExecuteRead (IRequestContext b, string c) {
  		String versionUrl = b.GetInput("URL");
  		if (Strings.IsNullOrEmpty(versionUrl)){
  			if ( c.Equals("GET")){
  				versionUrl = BuildUrl(b,GetRequiredInput("ID", b));
  			}else { 
  				versionUrl = BuildMeUrl(b);
  			}
  		}
	    String token = b.GetInput("AccessToken");
	    String secret = b.GetInput("client_secret");
	    if ( !( versionUrl.IndexOf("access_token=") >= 0) && !Strings.IsNullOrEmpty(token)) {
	      versionUrl = versionUrl + (versionUrl.IndexOf('?') == -1 ? "?" : "&") + "access_token=" + Strings.vR(token);
	    }
	    // appsecret_proof is added only when a token and client_secret are both set and the
	    // UseAppsecretProof check, given true as its second argument, passes.
	    if ( !Strings.IsNullOrEmpty( token ) && !Strings.IsNullOrEmpty( secret ) && Strings.xj( b.GetInput("UseAppsecretProof"), true ) ) {
	      try {
	        // The proof is an HMAC-SHA256 computed from the token and client_secret, then passed
	        // through CryptoHelper.b and Strings.wy. Any failure is rethrown as a
	        // ConnectorException before a request is sent.
	        string proof = Strings.wy(global::CryptoHelper.b(CryptoHelper.ComputeHmacSha256(Strings.LA(token),Strings.LA(secret)),8));
	        versionUrl = versionUrl + (versionUrl.IndexOf('?') == -1 ? "?" : "&") + "appsecret_proof=" + Strings.vR(proof);
	      } catch (Exception e) {
	        throw new ConnectorException(e);
	      }
	    }
			// The HTTP method used there comes from the Method input, defaulting to GET, not from
			// c.
			ExecuteInsightsRequest(b,versionUrl);
			
			
  	}
  	
  	/// <summary>
  	/// Returns the Fields input after Strings.vR, or nothing when the input is unset; in that case
  	/// BuildUrl adds no fields= parameter.
  	/// </summary>
  	private string GetFieldsParameter (IRequestContext b) {
      string fields = "";
      if (!Strings.IsNullOrEmpty(b.GetInput("Fields"))) {
        fields = Strings.vR(b.GetInput("Fields"));
      }
      return fields;
    }
  }

  
  abstract class InsightsOperationBase : OperationBase , IOAuthProvider {
    /// <summary>
    /// Hold the name of the throttle header found on a response and the usage figure read from it;
    /// CollectOutput reports them only when a header name is set.
    /// </summary>
    private string throttleValue = "";
    private string throttleHeader = "";
    /// <summary>
    /// Parsing root: field names, aggregate paths and the first entity path are all built from it,
    /// and BuildUrl sets it to "/json" for multi-id requests.
    /// </summary>
    private string jsonRoot = "/json/data";
    private ResultList<string> entityPaths = new ResultList<string>();
    private ResultList<string> fieldNames = new ResultList<string>();
    private NameValueTable nameMappings = new NameValueTable();
    private NameValueTable extraMappings = new NameValueTable();
		
    public void SetJsonRoot(string b) {
    	jsonRoot = b;
    }
    
    public void AddEntityPath(string b) {
    	entityPaths.Add(b);
    }
    
    /// <summary>
    /// Names are stored as given and get jsonRoot prefixed inside ExecuteInsightsRequest. They
    /// should therefore be relative paths starting with "/", such as "/name", which becomes
    /// "/json/data/name" under the default root.
    /// </summary>
    public void AddFieldName(string b) {
    	fieldNames.Add(b);
    }
    
    /// <summary>
    /// These pairs reach the parser together with the fixed error and paging mappings that
    /// ExecuteInsightsRequest adds to the same table.
    /// </summary>
    public void AddNameMapping(string b ,string c){
    	nameMappings.O(b,c);
    }

    /// <summary>
    /// Order matters: the response is read first, then the throttle headers, then GraphApiClient
    /// gets its mappings, aggregate paths, field names and entity paths, and only then does data.y
    /// receive the body.
    /// </summary>
    public void ExecuteInsightsRequest(IRequestContext b, string c) {
    	requestContext = b;
    	
      HttpRequest reqbuilder = new HttpRequest(b.iK());
      reqbuilder.Pd(true);
      reqbuilder.GT(c);
      
      //Real connection with new request //////////////////////
      HttpRequestWrapper req = new HttpRequestWrapper(reqbuilder);
      String method = "GET";
      if (!Strings.IsNullOrEmpty(b.GetInput("Method"))) {
         method = b.GetInput("Method");
      }

      try {
        
      string jsonstring = new FormEncoder().d(req,method);

      // The ads insights header is checked first, so when a response carries both headers only
      // that one is read.
      if (req.s().Contains("x-fb-ads-insights-throttle")) {
        throttleHeader = "x-fb-ads-insights-throttle";
      }
      else if (req.s().Contains("x-ad-account-usage")) {
        throttleHeader = "x-ad-account-usage";
      }
      if (!Strings.IsNullOrEmpty(throttleHeader)) {
        string headerValue = (string)req.s().M(throttleHeader);
        if (headerValue != null) {
          // Both keys are searched as quoted text followed by a colon and a space. 19 is the
          // length of that text for either key, so index + 19 points at the number's first
          // character, and the end is four characters later. For example, "12.5" is read from
          // "app_id_util_pct": 12.5.
          int appIndexLoc = headerValue.IndexOf("\"app_id_util_pct\": ");
          int accountIndexLoc = headerValue.IndexOf("\"acc_id_util_pct\": ");
          // A key that is missing from the header leaves its value at 0.
          double app_value = 0;
          double account_value = 0;
          if (appIndexLoc > -1)
          {
            app_value = Strings.c(StringHelper.u(headerValue, appIndexLoc + 19, appIndexLoc + 19 + 4), 0,Strings.aqc);
          }
          if (accountIndexLoc > -1)
          {
            account_value = Strings.c(StringHelper.u(headerValue, accountIndexLoc + 19, accountIndexLoc + 19 + 4), 0,Strings.aqc);
          }
          // Keeps the larger figure as text, for example app 12.5 and account 40 give "40"; on a
          // tie the account value is used, which is the same number.
          throttleValue = app_value > account_value ? "" + app_value : "" + account_value;
        }
      }
      
      GraphApiClient data = new GraphApiClient(b);
      data.V(this);
		    // These mappings are added on every call and cover paging under both possible roots,
		    // /json/data and /json, so Nextpage is found whichever root BuildUrl chose.
		    nameMappings.O("/json/error/message","errormessage");
		    nameMappings.O("/json/data/paging/next","Nextpage");
            nameMappings.O("/json/paging/next","Nextpage");
      data.b(GraphApiClient.A);
      if ( !Strings.IsNullOrEmpty(b.GetInput("AggregateFormat"))){
      	data.I (b.GetInput("AggregateFormat"));
      }
      
      NameValueTable aggregatePaths = new NameValueTable();
  		// Reads RelativeAggregateXPaths and RelativeAggregateXPathName at the same index v, so
  		// both lists must line up by position. Each path is joined to jsonRoot with "/", so "id"
  		// under the default root becomes "/json/data/id".
  		for(int v=0; v<b.iZ("RelativeAggregateXPaths");v++){
  			aggregatePaths.O(jsonRoot + "/" + b.ew("RelativeAggregateXPaths",v),b.ew("RelativeAggregateXPathName",v));
  		}
  		
  		data.q(aggregatePaths);
  		data.d(extraMappings);
  		
  		// data.l is called only when field names were added; with none, the parser gets no field
  		// list.
  		if ( fieldNames.H() > 0 ){
  			for(int v=0;v<fieldNames.H();v++){
  				fieldNames.V(v,jsonRoot  + fieldNames.RK(v));
  			}
  			data.l(fieldNames);
  		}
  		
  		// Adds jsonRoot at the front when it is not in the list yet. If a caller already added it
  		// elsewhere, it stays where it is and is not added twice.
  		if ( !entityPaths.Contains(jsonRoot)){
  			entityPaths.Insert(0,jsonRoot);
  		}
  		
  		data.j(false);
  		data.y(jsonstring, nameMappings, entityPaths,true);
  		

      } finally { //Close the connection afterwards
        // The try begins right after the request is set up, so this runs whether sending, header
        // parsing or body parsing throws.
        req.B();
      }
    }
    
    /// <summary>
    /// Sets an output named after the throttle header, for example x-ad-account-usage with the
    /// larger usage figure, only when a header was found, then calls b.iU(). This hides
    /// OperationBase.CollectOutput, so a call through an OperationBase reference runs that one
    /// instead.
    /// </summary>
    public void CollectOutput(IRequestContext b){
    	if ( !Strings.IsNullOrEmpty(throttleHeader) ){
			b.SetOutput(throttleHeader,throttleValue);
		}
		b.iU();
    }
  }

  
  class DeleteOperation : OperationBase , IRequestHandler {
    /// <summary>
    /// Requires ID and AccessToken before building anything, then sends DELETE to the object's URL.
    /// Since that URL has no query string, the token starts it with "?" and appsecret_proof follows
    /// with "&amp;".
    /// </summary>
    public void Execute(IRequestContext b) {
      requestContext = b;

      GetRequiredInput("ID", b); //Required
      GetRequiredInput("AccessToken",b); //Required
      
      HttpRequest reqbuilder = new HttpRequest(b.iK());
      String url = String.Format(@"https://graph.facebook.com/v{0}/",b.GetInput("version")) + Strings.vR(b.GetInput("id"));
      
      String token = b.GetInput("AccessToken");
      String secret = b.GetInput("client_secret");
      
      if ( !( url.IndexOf("access_token=") >= 0) && !Strings.IsNullOrEmpty(token)) {
        url = url + "?access_token=" + Strings.vR(token);
      }
      if ( !Strings.IsNullOrEmpty(token) && !Strings.IsNullOrEmpty( secret ) && Strings.xj( b.GetInput("UseAppsecretProof"), true ) ) {
        try {
          String proof = Strings.wy(global::CryptoHelper.b(CryptoHelper.ComputeHmacSha256(Strings.LA(token),Strings.LA(secret)),8));
          url = url + "&appsecret_proof=" + Strings.vR(proof);
        } catch (Exception e) {
          throw new ConnectorException(e);
        }
      }
      reqbuilder.GT(url);
		  HttpRequestWrapper req = new HttpRequestWrapper(reqbuilder);
		  try {
		    string ret = new FormEncoder().d(req,"DELETE");
		    // Only a body that trims to exactly {"success":true} counts as success. Any other
		    // text, such as an error object, becomes a DeleteEntityException carrying the id and
		    // the raw body. The catch below then wraps that exception in a ConnectorException,
		    // like every other failure in this block.
		    if ( !ret.Trim().Equals("{\"success\":true}")){
		    	throw MessageLocalizer.CreateException("DeleteEntityException", "Error attempting to delete Id {0}. {1}",b.GetInput("id"),ret);
		    }

		  }catch (Exception e) {
	        throw new ConnectorException(e);
		  } finally { //Close the connection afterwards
		    req.B();
		  }

    }
    
    /// <summary>
    /// Returns a fixed XML document listing the inputs and the output, with CommonInputs spliced in
    /// right after the opening element.
    /// </summary>
    public string GetDescription() {
       var sb = new TextBuilder();
        sb.Append(@"<mirorel:info                    desc='Delete a given entity from Facebook.'>");
          sb.Append(OperationBase.CommonInputs);
    	  sb.Append(@"<input name='ID'             desc='The id of the object you are deleting. You may only delete entities created by your app.' required='true'/>");
    	  sb.Append(@"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
          sb.Append(@"<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
          sb.Append(@"<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
          sb.Append(@"<input name='logfile'           desc='The file where exchanged/transferred data is logged.'/>");
          sb.Append(@"<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>");
          sb.Append(@"<input name=internalconfig#     desc='Sets an internal configuration setting.'/>");
          sb.Append(@"");
    	  sb.Append(@"<output name='facebook:id'     desc='The id of the status update.' />");
        sb.Append(@"</mirorel:info>");
    		string ret = sb.ToString();return ret;
    }
  }

  class UnlikeOperation : OperationBase , IRequestHandler {
    /// <summary>
    /// Same flow as DeleteOperation but aimed at the Target's likes edge: Target and AccessToken
    /// are required, the token starts the query with "?" and the proof follows with "&amp;".
    /// </summary>
    public void Execute(IRequestContext b) {
      requestContext = b;
      GetRequiredInput("Target", b);
      GetRequiredInput("AccessToken",b);
      HttpRequest reqbuilder = new HttpRequest(b.iK());
      
	  String token = b.GetInput("AccessToken");
	  String secret = b.GetInput("client_secret");
      
      String url = String.Format(@"https://graph.facebook.com/v{0}/",b.GetInput("Version")) + Strings.vR(b.GetInput("Target"))+"/likes";
      //Add in the token
      if ( !( url.IndexOf("access_token=") >= 0) && !Strings.IsNullOrEmpty(token)) {
        url = url + "?access_token=" + Strings.vR(token);
      }
      // Stays null until the wrapper is built inside the try, so the finally only closes a wrapper
      // that exists, for example when the first call in the try throws.
      HttpRequestWrapper req = null;
      
      if ( !Strings.IsNullOrEmpty(token) && !Strings.IsNullOrEmpty( secret ) && Strings.xj( b.GetInput("UseAppsecretProof"), true ) ) {
        try {
          String proof = Strings.wy(global::CryptoHelper.b(CryptoHelper.ComputeHmacSha256(Strings.LA(token),Strings.LA(secret)),8));
          url = url + "&appsecret_proof=" + Strings.vR(proof);
        } catch (Exception e) {
          throw new ConnectorException(e);
        }
      }
      try {
      	reqbuilder.GT(url);
      	req = new HttpRequestWrapper(reqbuilder);
      	string ret = new FormEncoder().d(req,"DELETE");
      	// Same exact-match success test as DeleteOperation; the DeleteLikeException raised here is
      	// wrapped in a ConnectorException by the catch below.
      	if ( !ret.Trim().Equals("{\"success\":true}")){
      		throw MessageLocalizer.CreateException("DeleteLikeException", "Error attempting to unlike the target {0}. {1}",b.GetInput("target"),ret);
      	}
      } catch (Exception e) {
        throw new ConnectorException(e);
      } finally { //Close the connection afterwards
      	if ( req != null ){
        	req.B();
        }
      }

    }
    

    /// <summary>
    /// Describes the Target input and the id output in the same XML layout as DeleteOperation.
    /// </summary>
    public string GetDescription() {
       var sb = new TextBuilder();
        sb.Append(@"<mirorel:info                    desc='Unlikes a given id.'>");
          sb.Append(OperationBase.CommonInputs);
    	  sb.Append(@"<input name='Target'             desc='The target or username of the object you are attempting to like. This may be an album, checkin, comment, photo, post, or status update.' required='true'/>");
    	  sb.Append(@"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
          sb.Append(@"<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
          sb.Append(@"<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
          sb.Append(@"<input name='logfile'           desc='The file where exchanged/transferred data is logged.'/>");
          sb.Append(@"<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>");
          sb.Append(@"<input name=internalconfig#     desc='Sets an internal configuration setting.'/>");
          sb.Append(@"");
    	  sb.Append(@"<output name='facebook:id'     desc='The id of the object you are unliking.' />");
        sb.Append(@"</mirorel:info>");
    		string ret = sb.ToString();return ret;
    }
  }

  abstract class FormPostOperationBase : OperationBase {
    /// <summary>
    /// By default responses are parsed from "/json", the form body is empty, and results are
    /// parsed.
    /// </summary>
    private string resultRoot = "/json";
    private string postData = "";

    /// <summary>
    /// When set, these bytes are sent as the request body and postData is ignored.
    /// </summary>
    protected internal byte[] body = null;
    protected internal readonly string boundary = "----WebKitFormBoundary7MA4YWxkTrZu0gW";
    /// <summary>
    /// An empty value makes the request go out as application/x-www-form-urlencoded.
    /// </summary>
    protected internal string contentType = "";
    /// <summary>
    /// When false, ExecuteFormPost still sends the request and reads the response but parses
    /// nothing.
    /// </summary>
    protected internal bool aggregateResults = true;
    
    public abstract string GetDescription();
    
    public void SetResultRoot(string b) {
    	resultRoot = b;
    }
    
    /// <summary>
    /// Stores the form body text that ExecuteFormPost sends when body is null.
    /// </summary>
    public void SetObjectId(string b) {
    	postData = b;
    }
		  

    /// <summary>
    /// c must already contain a query string, since access_token and appsecret_proof are both
    /// appended with "&amp;". The token is skipped when c already has access_token=, and the proof
    /// needs a token, a client_secret and a passing UseAppsecretProof check.
    /// </summary>
    public void ExecuteFormPost(IRequestContext b, String c) {
    	requestContext = b;
		  String token = b.GetInput("AccessToken");
		  String secret = b.GetInput("client_secret");
	      if(!(c.IndexOf("access_token=") >= 0) && !Strings.IsNullOrEmpty(token)){
	        c = c + "&access_token=" + Strings.vR(token);
	      }
	      if ( !Strings.IsNullOrEmpty(token) && !Strings.IsNullOrEmpty( secret ) && Strings.xj( b.GetInput("UseAppsecretProof") , true ) ) {
	        try {
	          String proof = Strings.wy(global::CryptoHelper.b(CryptoHelper.ComputeHmacSha256(Strings.LA(token),Strings.LA(secret)),8));
	          c = c + "&appsecret_proof=" + Strings.vR(proof);
	        } catch (Exception e) {
	          throw new ConnectorException(e);
	        }
	      }
	      HttpRequest reqbuilder = new HttpRequest(b.iK());
	      reqbuilder.Pd(true);
	      if ( !Strings.IsNullOrEmpty(contentType)) {
	      	reqbuilder.Pn(contentType);
	      } else {
	      	reqbuilder.Pn("application/x-www-form-urlencoded");
	      }
	      
	      reqbuilder.GT(c);
	      
	      //Real connection with new request //////////////////////
	      HttpRequestWrapper req = new HttpRequestWrapper(reqbuilder);
	      if ( body != null) {
	        req.Y(body);
	      }else {
	        // Every "objectid" in the form text becomes "object_id", values included, so
	        // "objectid=5&message=hi" is sent as "object_id=5&message=hi".
	        req.A(postData.Replace("objectid","object_id"));
	      }
	      
	      String jsonstring = "";
	      try {
	        jsonstring = new FormEncoder().c(req);
	      } catch (Exception e) {
	        throw new ConnectorException(e);
	      } finally { //Close the connection afterwards
	        req.B();
	      }
	      // Parsing starts only after the connection is closed and works on the string already
	      // read, using only the error mapping. Aggregate paths are joined to resultRoot the same
	      // way ExecuteInsightsRequest joins them to jsonRoot, so "id" becomes "/json/id".
	      if ( aggregateResults ){
	      	GraphApiClient data = new GraphApiClient(b);
		    NameValueTable errorMappings = new NameValueTable();
	      	errorMappings.O("/json/error/message","errormessage");
	      	data.b(GraphApiClient.A);
	      	if ( !Strings.IsNullOrEmpty(b.GetInput("AggregateFormat"))){
	      		data.I (b.GetInput("AggregateFormat"));
	      	}
	      
	      	NameValueTable aggregatePaths = new NameValueTable();
	      	for(int v=0; v<b.iZ("RelativeAggregateXPaths");v++){
	      		aggregatePaths.O(resultRoot + "/" + b.ew("RelativeAggregateXPaths",v),b.ew("RelativeAggregateXPathName",v));
	      	}
	  		data.q(aggregatePaths);
	  		data.F(jsonstring, errorMappings, resultRoot, true);
	      }
    }
  }

} 

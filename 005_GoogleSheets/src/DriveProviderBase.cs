/*
 * Turns request inputs into Drive calls over one HTTP connection and turns the replies into output
 * rows. DriveProviderBase.Configure builds the connection from the inputs (token, timeout, proxy,
 * firewall, internal configs). Every operation's Execute calls Configure first, then sets draft,
 * permission or query state on that connection, sends one request between LogRequest and a
 * finally-guarded LogResponse, and adds outputs before PushOutput. List operations page by reading
 * NextPageToken, ResultsSoFar and OldPageToken from the inputs and writing them back on their last
 * row. DriveException supplies the errors thrown when the token or upload content is missing, with
 * per-locale text.
 */
using System;
using GoogleSheets;
using System.Text;

namespace GoogleSheets {
  internal class DriveProviderBase : SslValidator, IHttpCallbacks {
    /// <summary>
    /// Index of the draft or permission entry that operations fill in. Configure resets it to 0,
    /// and AddPermission later reads the created permission back at index 0, so both must move
    /// together if it changes.
    /// </summary>
    protected internal int itemIndex        = 0;
    /// <summary>
    /// Filled from MaximumRequestRetries by Configure, which passes 5 to ToInt as its second
    /// argument; RetryWaitSeconds does the same with RetryWaitTime and 2.
    /// </summary>
    protected internal int MaxRetries       = 0;
    protected internal int RetryWaitSeconds = 0;
    /// <summary>
    /// Target of the resource operations (delete, download, update, add, delete and list
    /// permissions). Configure takes the ResourceId input when fY reports false for it, else the Id
    /// input, else leaves it unset.
    /// </summary>
    protected internal string ResourceId;

    /*********************************************************************************
     * Initialization
     * 
     * This method sets up the properties of the http object from the connection 
     * and request properties.
     *********************************************************************************/
    public void Configure(IRequestContext context) {
      // Initialize the HTTP object
      Connection = new HttpConnection();
      // Registers this object as the event sink, so the empty IHttpCallbacks handlers below
      // receive the connection's events. Connection is null until this method runs, so every
      // Execute must call Configure before it touches Connection.
      Connection.SetEventSink(this);
      Config = context;

      // Set Http properties
      Connection.Config("UserAgent=EvdeFen Data Provider Engine - www.evdefen.com - Accepts: gzip");

      // Reset on every Configure so any entry written afterwards lands at index 0.
      itemIndex = 0;

      // Make sure the resource Id is set
      if(!ErrorContext.fY(Config.GetInput("ResourceId"))) {
        // ResourceId wins over Id when both are given; Id is consulted only when the fY check on
        // ResourceId is true.
        ResourceId = Config.GetInput("ResourceId");
      } else if(!ErrorContext.fY(Config.GetInput("Id"))) {
        ResourceId = Config.GetInput("Id");
      }

      // Set whether or not we are using team drives
      if(ErrorContext.EqualsIC(Config.GetInput("TeamDriveSupport"), "true")) {
        // Only ever set to true here; any value other than a case-insensitive "true" leaves the
        // field at its false initializer. ListResources reads it to add team-drive query values.
        TeamDriveSupport = true;
      }

      MaxRetries = ErrorContext.ToInt(Config.GetInput("MaximumRequestRetries"), 5);
      RetryWaitSeconds = ErrorContext.ToInt(Config.GetInput("RetryWaitTime"), 2);

      // OAuthAccessToken is preferred over authtoken. If fY is true for both, Configure stops with
      // a DriveException whose message is also a key in DriveException's translation map.
      if(!ErrorContext.fY(Config.GetInput("OAuthAccessToken"))) {
        AccessToken = Config.GetInput("OAuthAccessToken");
      } else
      if(!ErrorContext.fY(Config.GetInput("authtoken"))) {
        AccessToken = Config.GetInput("authtoken");
      } else {
        throw DriveException.Create("Google Drive Exception", "You must supply the OAuthAccessToken.");
      }
      // The bearer header is built only after the token is known, so it always carries whichever
      // of the two inputs was chosen.
      Connection.SetAuthorization("Bearer " + AccessToken);

      // With OfflineTestsTcl set to "true", requests go to a local host on the port from
      // RandomTclServerPort instead of the normal host.
      if(ErrorContext.EqualsIC(Config.GetInput("OfflineTestsTcl"), "true")) {
        Connection.Config("HostName=http://127.0.0.1:" + Config.GetInput("RandomTclServerPort"));
      }

      // Set the http timeout from the timeout property
      int n = BoolParser.ToInt(Config.GetInput("timeout"));
      // Zero, a negative number, or whatever BoolParser.ToInt returns for an unset timeout input
      // leaves the connection's own timeout untouched.
      if(n > 0) { Connection.SetTimeout(n); }

      // Detect proxy settings, if indicated
      if(ErrorContext.EqualsIC(Config.GetInput("proxy_auto"), "true")) {
        // Automatic proxy detection turns off RaiseProxyReadErrors before it is enabled.
        Connection.Config("RaiseProxyReadErrors=false");
        Connection.SetProxyAutoDetect(true);
      }

      // Set the proxy if indicated...
      if(!ErrorContext.fY(Config.GetInput("proxy_server")) && !Config.GetInput("proxy_auto").Equals("true")) {
        Connection.SetProxyServer(Config.GetInput("proxy_server"));
        if(!ErrorContext.fY(Config.GetInput("proxy_port"))) {
          // The port is set only when proxy_port is given, with 0 passed to ToInt as its second
          // argument.
          Connection.SetProxyPort(ErrorContext.ToInt(Config.GetInput("proxy_port"), 0));
        }

        // What kind of proxy authentication should we use?
        string authScheme = Config.GetInput("");
        if(!ErrorContext.fY(authScheme)) {
          // Scheme names map case-insensitively to codes: basic 0, digest 1, proprietary 2, none
          // 3, ntlm 4. Any other text sets no scheme.
          if(StringHelper.EqualsIgnoreCase(authScheme, "basic")) { Connection.SetProxyAuthScheme(0);
          } else if(StringHelper.EqualsIgnoreCase(authScheme, "digest")) { Connection.SetProxyAuthScheme(1);
          } else if(StringHelper.EqualsIgnoreCase(authScheme, "proprietary")) { Connection.SetProxyAuthScheme(2);
          } else if(StringHelper.EqualsIgnoreCase(authScheme, "none")) { Connection.SetProxyAuthScheme(3);
          } else if(StringHelper.EqualsIgnoreCase(authScheme, "ntlm")) { Connection.SetProxyAuthScheme(4);
          }
        }

        // Specify proxy credentials if indicated
        if(!ErrorContext.fY(Config.GetInput("proxy_user"))) {
          // User and password are set independently, each only when its own input is given.
          Connection.SetProxyUser(Config.GetInput("proxy_user"));
        }
        if(!ErrorContext.fY(Config.GetInput("proxy_password"))) {
          Connection.SetProxyPassword(Config.GetInput("proxy_password"));
        }

        // If a proxy authorization string was indicated, use that in the 
        // header instead of username/password.
        String proxyAuthorization = Config.GetInput("proxy_authtoken");
        if(!ErrorContext.fY(proxyAuthorization)) {
          // The raw token goes to the ProxyAuthorization config and sits alongside any proxy user
          // and password set above.
          Connection.Config("ProxyAuthorization=" + proxyAuthorization);
        }

        // What kind of SSL do we want to use?
        String sslType = Config.GetInput("proxy_ssltype");
        // Case-insensitive mapping: auto 0, always 1, never 2, tunnel 3. An unset or unknown
        // proxy_ssltype sets nothing.
        if(StringHelper.EqualsIgnoreCase(sslType,"auto")) { Connection.SetProxySsl(0);
        } else if(StringHelper.EqualsIgnoreCase(sslType,"always")) { Connection.SetProxySsl(1);
        } else if(StringHelper.EqualsIgnoreCase(sslType,"never")) { Connection.SetProxySsl(2);
        } else if(StringHelper.EqualsIgnoreCase(sslType,"tunnel")) { Connection.SetProxySsl(3);
        }
      }

      // Set a firewall, if indicated
      string firewallHost = Config.GetInput("firewall_server");
      if(!ErrorContext.fY(firewallHost)) {
        // The firewall is reset before host, port, credentials and type are applied. None of this
        // runs unless firewall_server is given.
        Connection.ResetFirewall();
        Connection.SetFirewallHost(firewallHost);
        Connection.SetFirewallPort(BoolParser.ToInt(Config.GetInput("firewall_port")));

        string firewallUser = Config.GetInput("firewall_user");
        if(!ErrorContext.fY(firewallUser)) {
          Connection.SetFirewallUser(firewallUser);
          // The password is applied only together with a firewall user; a password with no user is
          // ignored.
          Connection.SetFirewallPassword(Config.GetInput("firewall_password"));
        }

        String firewallType = Config.GetInput("firewall_type");
        // Case-insensitive mapping: none 0, tunnel 1, socks4 2, socks5 3; other values leave the
        // type unchanged.
        if(StringHelper.EqualsIgnoreCase(firewallType,"none")) { Connection.SetFirewallType(0);
        } else if(StringHelper.EqualsIgnoreCase(firewallType,"tunnel")) { Connection.SetFirewallType(1);
        } else if(StringHelper.EqualsIgnoreCase(firewallType,"socks4")) { Connection.SetFirewallType(2);
        } else if(StringHelper.EqualsIgnoreCase(firewallType,"socks5")) { Connection.SetFirewallType(3);
        }
      }

      // Set user-defined internal configs, if any were specified
      if(Config.GetInputCount("internalconfig") > 0) {
        // The loop count comes from GetInputItem().GetValueCount rather than GetInputCount. Each
        // value is passed to Connection.Config in input order, after the proxy and firewall
        // settings.
        int configCount = Config.GetInputItem().GetValueCount("internalconfig");
        for(int confx = 0; confx < configCount; confx++) {
          Connection.Config(Config.GetInput("internalconfig", confx));
        }
      }

      // Set whether or not we use keep-alive for HTTP connections.
      Connection.Config("KeepAlive=" + Config.GetInput("UseHTTPKeepAlive"));
    }

    /*********************************************************************************
     * Logging helper methods.
     *********************************************************************************/
    protected internal void LogRequest(string req) {
      // Indicate that this connection has a request/response stream 
      // that needs to get logged.
      Connection.Config("TransferredRequest=On");

      // The config flag is turned on before anything is logged so that LogResponse can read
      // TransferredRequest back. The request name itself goes to the log file at level 2, and only
      // when a logfile input is present.
      String logfile = ErrorContext.YI(Config.GetInput("logfile"),"");
      if(!ErrorContext.fY(logfile)) {
        LogWriter.ForFile(logfile).WriteFormat(2, "[Request] {0}", req);
      }
    }

    protected internal void LogResponse() {
      // Called from finally blocks, so it also runs when the request threw. The status line goes
      // out at level 2, then two level-3 blocks: the sent headers plus request body, and the
      // status line with response headers and data.
      String logfile = ErrorContext.YI(Config.GetInput("logfile"),"");
      if(!ErrorContext.fY(logfile)) {
        LogWriter.ForFile(logfile).WriteFormat(2, 
          "[Response] {0}", 
          Connection.Config("StatusLine")
          );

        TextBuilder t = new TextBuilder();
        t.Append("[Request]\r\n[HTTP Headers]\r\n");
        t.Append(Connection.Config("SentHeaders"));
        t.Append(Connection.Config("TransferredRequest"));
        LogWriter.ForFile(logfile).WriteLine(3, t.ToString());

        // The same builder is reused for the response block after F(0) is called on it.
        t.F(0);
        t.Append("[Response]\r\n[HTTP Headers]\r\n")
         .Append(Connection.Config("StatusLine")).Append("\r\n");
        t.Append(Connection.Config("TransferredHeaders"));
        t.Append(Connection.Config("TransferredData"));
        LogWriter.ForFile(logfile).WriteLine(3, t.ToString());
      }
    }

    /*********************************************************************************
     * Build Data Common Helper Objects
     *********************************************************************************/
    protected internal void WriteFileMetadata(int x) {
      // Writes one output row's columns for resource x of the connection's current listing.
      // Folders also gather their children's ids and links as semicolon-joined strings, for
      // example children a and b give "a;b".
      TextBuilder child_ids   = new TextBuilder(),
                         child_links = new TextBuilder();

      // Set values
      string id = Connection.GetResourceId(x);
      // A folder flag of 1 gives "TRUE"; every other value gives "FALSE".
      bool folder = (Connection.GetResourceFolderFlag(x) == 1);
      Config.AddOutput("Id",             id);
      Config.AddOutput("Name",           Connection.GetResourceName(x));
      Config.AddOutput("Description",    Connection.GetResourceDescription(x));
      Config.AddOutput("Extension",      Connection.GetResourceExtension(x));
      Config.AddOutput("MIMEType",       Connection.GetResourceMimeType(x));
      Config.AddOutput("CreatedTime",    Connection.GetResourceCreatedTime(x));
      Config.AddOutput("ModifiedTime",   Connection.GetResourceModifiedTime(x));
      Config.AddOutput("Size",           ErrorContext.ff(Connection.GetResourceSize(x)));
      Config.AddOutput("OwnerName",      Connection.GetResourceOwnerName(x));
      Config.AddOutput("OwnerEmail",     Connection.GetResourceOwnerEmail(x));
      Config.AddOutput("Folder",         folder ? "TRUE" : "FALSE");
      Config.AddOutput("Starred",        ErrorContext.fx(Connection.GetResourceStarred(x)));
      Config.AddOutput("Trashed",        ErrorContext.fx(Connection.GetResourceTrashed(x)));
      Config.AddOutput("Viewed",         ErrorContext.fx(Connection.GetResourceViewed(x)));
      Config.AddOutput("ParentIds",      Connection.GetResourceParentIds(x));
      Config.AddOutput("TeamDriveId",    Connection.GetResourceTeamDriveId(x));

      // Children are fetched only for folders, and only when skipChildren is unset or not true,
      // with false passed to ToBool as its second argument.
      if(folder && 
         !ErrorContext.ToBool(Config.GetInput("skipChildren"), false)
      ) {
        while(true) {
          // Each pass clears the connection's query values before adding its own filter. Query
          // values a list operation added earlier (q, orderBy, pageSize) are gone after the first
          // folder row is written.
          Connection.ClearQueryValues();
          // The child filter uses the parent resource's own MIME type, so only children of that
          // type are listed.
          Connection.AddQueryValue("q", "mimeType='" + Connection.GetResourceMimeType(x) + "'");
          Connection.ListChildren(id);

          for(int i = 0; i < Connection.GetChildCount(); i++) {
            child_ids.Append(i > 0 ? (";" + Connection.GetChildId(i)) : Connection.GetChildId(i));
            child_links.Append(i > 0 ? (";" + Connection.GetChildLink(i)) : Connection.GetChildLink(i));
          }

          // The loop exits once fY reports true for the children page token.
          string t = Connection.GetChildrenPageToken();
          if(ErrorContext.fY(t)) { break; }
        }
      }

      // ChildIds and ChildLinks are output as null rather than an empty builder string when fY
      // holds for them; this also covers non-folders and skipChildren.
      Config.AddOutput("ChildIds",   ErrorContext.fY(child_ids.ToString()) ? null : child_ids.ToString());
      Config.AddOutput("ChildLinks", ErrorContext.fY(child_links.ToString()) ? null : child_links.ToString());
    }

    internal void WriteTeamDriveMetadata(int x) {
      // Labels are indexed by bit position of the capabilities value: bit 0 (lowest) maps to the
      // first label, bit 13 to the last.
      string[] ulabels = {
        "User can add children to the team drive's folders.",
        "User can change the team drive's background image.",
        "User can comment on the team drive's files.",
        "User can copy files in the team drive.",
        "User can delete the team drive.",
        "User can download the team drive's files.",
        "User can edit the team drive's files.",
        "User can list the children of folders in the team drive.",
        "User can add, remove, and update team drive members.",
        "User can read revisions of the team drive's files.",
        "User can remove children from the team drive's folders.",
        "User can rename the team drive's files and folders.",
        "User can rename the team drive.",
        "User can share the team drive's files and folders."
      };

      int u = Connection.GetTeamDriveCapabilities(x);
      String cap = ToBinary(u);
      TextBuilder capList = new TextBuilder();
      // Scans the binary string from its last character (lowest bit) to its first (highest).
      // Example: u = 5 gives "101"; i = 2 adds label 0 and a newline, i = 1 is '0', and i = 0 adds
      // label 2 with no trailing newline. A value of 0 or less yields an empty Capabilities
      // column.
      for(int i = cap.Length - 1; i >= 0; i--) {
        if(cap[i] == '1') {
          // cap.Length - i - 1 converts a string position back to a bit number, so the label order
          // does not depend on how many bits the value has.
          capList.Append(ulabels[cap.Length - i - 1]);
          if(i != 0) {
            capList.Append("\n");
          }
        }
      }
      Config.AddOutput("Id",           Connection.GetTeamDriveId(x));
      Config.AddOutput("Name",         Connection.GetTeamDriveName(x));
      Config.AddOutput("Capabilities", capList.ToString());
      Config.AddOutput("CreatedTime",  Connection.GetTeamDriveCreatedTime(x));
    }

    /* Helper function to turn decimals into binary string format. */
    private string ToBinary(int u) {
      TextBuilder sb = new TextBuilder();
      // Digits are collected lowest first into buf and then appended in reverse, so the string
      // reads highest bit first. For example 6 is collected as 0,1,1 and returned as "110". Zero
      // and negative input never enter the loop and return an empty string.
      int[] buf = new int[40];
      int i = 0;
      while(u > 0) {
        buf[i++] = u % 2;
        u /= 2;
      }

      for(int n = i-1; n >= 0; n--) {
        sb.Append(buf[n]);
      }
      string ret = sb.ToString();
      return ret;
    }

    /*****************************
     * Http callback interface implementations
     *****************************/
    public void ApplyStatusOptions(String a, String b, bool c, String d, int e) {}
    /// <summary>
    /// This handler and the rest of the IHttpCallbacks handlers around it have empty bodies, so
    /// events the connection raises through the sink set in Configure do nothing here.
    /// </summary>
    public void ApplyRequestHeader(int a, String b) {}
    public void ApplyResponseHeader(int a, String b) {}
    public void ApplyAccessFlags(int a, int b, bool[] c) {}
    public void ApplyFileFilter(string a, int b, int c, String d, string e, bool f) {}
    public void ApplyUploadOptions(string a, string b, string c, string d, int e, string f, string g, string h, long i, bool j) {}
    public void ApplyDownloadOptions(string a, string b, string c, string d, string e, bool f) {}
    public void ApplyRetryOptions(string a, int b, string c) {}
    public void ApplyTimeoutOptions(string a, string b, string c, int d) {}
    public void ApplyChunkOptions(int a, long b, int c, byte[] d) {}

    /********************************************************************
     * Fields
     ********************************************************************/
    protected internal HttpConnection Connection = null;
    /// <summary>
    /// Holds whichever token Configure chose; it is also used to build the bearer Authorization
    /// header.
    /// </summary>
    protected internal string AccessToken = "";      // OAuth access token
    protected internal string SavedValue = null;
    /// <summary>
    /// When true, ListResources adds includeTeamDriveItems and a corpora value to its query.
    /// </summary>
    protected internal bool TeamDriveSupport = false;     // Team Drive support

    public static string SchemaNamespace = "<ns name='http://www.melmetro.com/ns?GoogleDriveOps/v1/' />";

    /// <summary>
    /// Common input definitions, built once from SchemaNamespace when the object is created and
    /// spliced into each operation's input schema after its info element.
    /// </summary>
    protected internal String SettingsSchema = SchemaNamespace +
      "<input name=OAuthAccessToken desc='The OAuth access token obtained by completing the GetOAuthAccessToken stored procedure.' />" +
      "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" +
      "<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' />" +
      "<input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' />" +
      "<input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' />" +
      "<input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' />" +
      "<input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' />" +
      "<input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' />" +
      "<input name='proxy_authtoken'   desc='The proxy authentication token.' />" +
      "<input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>" +
      "<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' />" +
      "<input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' />" +
      "<input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' />" +
      "<input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' />" +
      "<input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>" +
      "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" +
      "<input name=internalconfig#     desc='Sets an internal configuration setting.'/>" +
      "<input name='logfile'           desc='The file where exchanged/transferred data is logged.'/>" +
      "<input name='verbosity'         desc='The detail level to use when logging the exchanged/transferred data to the file specified by the logfile input.'/>";
  }

  /// <summary>
  /// Adds one permission to ResourceId. It fills a single permission entry, sends it with action 1,
  /// and reports success only when the reply yields a permission id.
  /// </summary>
  internal class AddPermissionOperation : DriveProviderBase, IApiMethod {

    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      String methodDef = "";

      return methodDef;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      // Must come first, because Configure creates the connection that every later call uses.
      Configure(context); // Initialize the session

      // Clears previous entries so that only the one built below at itemIndex is applied.
      Connection.ClearPermissionItems();

      string role  = ErrorContext.YI(context.GetInput("Role"),"");
      // Roles match case-insensitively: READER 0, WRITER 1, OWNER 2, COMMENTER 3, ORGANIZER 4.
      // OWNER also adds transferOwnership=true to the query. An unknown or missing role sets no
      // role.
      if(StringHelper.EqualsIgnoreCase(role,"READER")) {
        Connection.SetPermissionRole(itemIndex, 0);
      } else if(StringHelper.EqualsIgnoreCase(role,"WRITER")) {
        Connection.SetPermissionRole(itemIndex, 1);
      } else if(StringHelper.EqualsIgnoreCase(role,"OWNER")) {
        Connection.SetPermissionRole(itemIndex, 2);
        Connection.AddQueryValue("transferOwnership", "true");
      } else if(StringHelper.EqualsIgnoreCase(role,"COMMENTER")) {
        Connection.SetPermissionRole(itemIndex, 3);
      } else if(StringHelper.EqualsIgnoreCase(role,"ORGANIZER")) {
        Connection.SetPermissionRole(itemIndex, 4);
      }

      // Discovery is read before the type is chosen. It stays false unless the input is present
      // and matches "true", and it is applied only for DOMAIN and ANYONE types.
      bool discover = false;
      if(!ErrorContext.fY(context.GetInput("AllowFileDiscovery"))) {
        discover = ErrorContext.EqualsIC(context.GetInput("AllowFileDiscovery"), "true");
      }

      string ptype = ErrorContext.YI(context.GetInput("Type"), "");
      // Types match case-insensitively: USER 0, GROUP 1, DOMAIN 2, ANYONE 3; any other value sets
      // no type.
      if(StringHelper.EqualsIgnoreCase(ptype,"USER")) {
        Connection.SetPermissionType(itemIndex, 0);
      } else if(StringHelper.EqualsIgnoreCase(ptype,"GROUP")) {
        Connection.SetPermissionType(itemIndex, 1);
      } else if(StringHelper.EqualsIgnoreCase(ptype,"DOMAIN")) {
        Connection.SetPermissionType(itemIndex, 2);
        Connection.SetPermissionAllowFileDiscovery(itemIndex, discover);
      } else if(StringHelper.EqualsIgnoreCase(ptype,"ANYONE")) {
        Connection.SetPermissionType(itemIndex, 3);
        Connection.SetPermissionAllowFileDiscovery(itemIndex, discover);
      }

      if(!ErrorContext.fY(context.GetInput("EmailAddress"))) {
        // Email and domain are set independently whenever given, whatever the type.
        Connection.SetPermissionEmail(itemIndex, context.GetInput("EmailAddress"));
      }
      if(!ErrorContext.fY(context.GetInput("Domain"))) {
        Connection.SetPermissionDomain(itemIndex, context.GetInput("Domain"));
      }

      String id = "";
      try {
        LogRequest("AddPermission");
        // Action 1 is the value this operation sends for adding; DeletePermission sends 3 for the
        // same call.
        Connection.SetPermissionAction(itemIndex, 1);
        Connection.ApplyPermissions(this.ResourceId);
      } finally {
        this.LogResponse();
      }
      // Read only after LogResponse has run, and only if ApplyPermissions did not throw. Index 0
      // matches itemIndex after Configure.
      id = Connection.GetPermissionId(0);

      // On success the row carries the new PermissionId and the ResourceId it applies to;
      // otherwise only Success is output, as FALSE.
      if(!ErrorContext.fY(id)) {
        context.AddOutput("Success", "TRUE");
        context.AddOutput("PermissionId", id);
        context.AddOutput("ResourceId", this.ResourceId);
      } else {
        context.AddOutput("Success", "FALSE");
      }

       // Return the result
      context.PushOutput();
    }
  }


  /// <summary>
  /// Creates a team drive named by the Name input and outputs the id that CreateTeamDrive returns.
  /// </summary>
  internal class AddTeamDriveOperation : DriveProviderBase, IApiMethod {
    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      String methodDef = "";

      return methodDef;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      String id = "";
      try {
        LogRequest("AddTeamDrive");
        // The second argument is whatever ErrorContext.t() returns.
        id = Connection.CreateTeamDrive(context.GetInput("Name"), ErrorContext.t());
      } finally {
        this.LogResponse();
      }

      // Id is written exactly as returned, with no success check, unlike CreateFolder.
      context.AddOutput("Id", id);

       // Return the result
      context.PushOutput();
    }
  }

  /// <summary>
  /// Creates a folder from a draft entry at itemIndex carrying description and starred flag, under
  /// the parents given, and outputs its new id.
  /// </summary>
  internal class CreateFolderOperation : DriveProviderBase, IApiMethod {

    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      var mf = new TextBuilder();
      mf.Append("<mirorel:info desc='Creates a folder on a user&apos;s Google Drive.' >");
      mf.Append(SettingsSchema);
      mf.Append("<input  name=Name         desc='The name of the folder to be created. required='true' />");
      mf.Append("<input  name=Description   desc='A short description of the file or folder.' />");
      mf.Append("<input  name=Starred       desc='Whether or not the resource is starred.' default='FALSE' values='TRUE,FALSE' />");
      mf.Append("<input  name=Restricted    desc='Whether or not the resource is restricted.' default='FALSE' values='TRUE,FALSE' />");
      mf.Append("<input  name=Hidden        desc='Whether or not the resource is hidden.' default='FALSE' values='TRUE,FALSE' />");
      mf.Append("<input  name=Parents#      desc='A list of the parent Ids for the newly created folder.' />");
      mf.Append("<output name=Success       desc='Whether the operation was successful or not.' />");
      mf.Append("<output name=Id            desc='The Id of the newly created folder.' />");

      string md = mf.ToString();
      return md;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      // Drafts are cleared before this request's draft fields are set at itemIndex.
      Connection.ClearDrafts();
      // Set on the connection before the create call.
      Connection.Config("IncludeFolderProperties=true");

      if(!ErrorContext.fY(context.GetInput("Description"))) {
        Connection.SetDraftDescription(itemIndex, context.GetInput("Description"));
      }
      // Starred is always set, using ToBool with false as its second argument.
      Connection.SetDraftStarred(itemIndex, ErrorContext.ToBool(context.GetInput("Starred"), false));

      String parentIds = "";
      if(!ErrorContext.fY(context.GetInput("ParentIds"))) {
        // Parents are read from the ParentIds input and passed as one string to CreateFolder; an
        // unset input passes an empty string.
        parentIds = context.GetInput("ParentIds");
      }

      string newId = "";
      try {
        LogRequest("CreateFolder");
        newId = Connection.CreateFolder(context.GetInput("Name"), parentIds);
      } finally {
        this.LogResponse();
      }

      // Success is TRUE only when fY reports false for the returned id; otherwise no Id column is
      // written.
      if(!ErrorContext.fY(newId)) {
        context.AddOutput("Success", "TRUE");
        context.AddOutput("Id", newId);
      } else {
        context.AddOutput("Success", "FALSE");
      }

       // Return the result
      context.PushOutput();
    }
  }

  /// <summary>
  /// Creates an empty spreadsheet by creating a file with the spreadsheet MIME type, using draft
  /// fields for description, starred, restricted and parents.
  /// </summary>
  internal class CreateSpreadsheetOperation : DriveProviderBase, IApiMethod {
    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      var mf = new TextBuilder();
      mf.Append("<mirorel:info desc='Creates a folder on a user&apos;s Google Drive.' >");
      mf.Append(SettingsSchema);
      mf.Append("<input  name=Title         desc='The name of the spreadsheet to be created. required='true' />");
      mf.Append("<input  name=Description   desc='A short description of the spreadsheet.' />");
      mf.Append("<input  name=Starred       desc='Whether or not the resource is starred.' default='FALSE' values='TRUE,FALSE' />");
      mf.Append("<input  name=Restricted    desc='Whether or not the resource is restricted.' default='FALSE' values='TRUE,FALSE' />");
      mf.Append("<input  name=Hidden        desc='Whether or not the resource is hidden.' default='FALSE' values='TRUE,FALSE' />");
      mf.Append("<input  name=Parents       desc='The Ids of the parent folders for the created spreadsheet.' />");
      mf.Append("<output name=Success       desc='Whether the operation was successful or not.' />");
      mf.Append("<output name=Id            desc='The Id of the newly created folder.' />");

      string md = mf.ToString();
      return md;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      // Unlike CreateFolder, the config is set here before the drafts are cleared.
      Connection.Config("IncludeFolderProperties=true");

      Connection.ClearDrafts();

      if(!ErrorContext.fY(context.GetInput("Description"))) {
        Connection.SetDraftDescription(itemIndex, context.GetInput("Description"));
      }
      Connection.SetDraftStarred(itemIndex, ErrorContext.ToBool(context.GetInput("Starred"), false));
      // Restricted is always sent, using ToBool with false as its second argument; Hidden from the
      // schema is not read.
      Connection.SetDraftRestricted(itemIndex, ErrorContext.ToBool(context.GetInput("Restricted"), false));

      if(!ErrorContext.fY(context.GetInput("Parents"))) {
        // Parents are set on the draft only when the Parents input is given.
        Connection.SetDraftParents(itemIndex, context.GetInput("Parents"));
      }

      string newId = "";
      try {
        LogRequest("CreateSpreadsheet");
        // The Title input becomes the file name, and the fixed MIME type makes the service create
        // a spreadsheet.
        newId = Connection.CreateFile( 
                 context.GetInput("Title"),
                 "application/vnd.google-apps.spreadsheet"
                );
      } finally {
        this.LogResponse();
      }

      if(!ErrorContext.fY(newId)) {
        context.AddOutput("Success", "TRUE");
        context.AddOutput("Id", newId);
      } else {
        context.AddOutput("Success", "FALSE");
      }

       // Return the result
      context.PushOutput();
    }
  }

  /// <summary>
  /// Deletes one permission, given by PermissionId, from the resource chosen in Configure.
  /// </summary>
  internal class DeletePermissionOperation : DriveProviderBase, IApiMethod {
    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      var mf = new TextBuilder();
      mf.Append("<mirorel:info desc='Permanently deletes a permission applied to a resource on the user&apos;s Google Drive.' >");
      mf.Append(SettingsSchema);
      mf.Append("<input  name=PermissionId  desc='The Id of the permission to be deleted. required='true' />");
      mf.Append("<input  name=ResourceId    desc='The Id of the resource. required='true' />");
      mf.Append("<output name=Success       desc='Whether the operation was successful or not.' />");

      string md = mf.ToString();
      return md;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      Connection.ClearPermissionItems();
      // The permission id is set at itemIndex after the entries are cleared, so it is the only
      // entry sent.
      Connection.SetPermissionId(itemIndex, context.GetInput("PermissionId"));
      try {
        LogRequest("DeletePermission");
        // Action 3 is the value this operation sends for deleting, where AddPermission sends 1.
        Connection.SetPermissionAction(itemIndex, 3);
        Connection.ApplyPermissions(this.ResourceId);
      } finally {
        this.LogResponse();
      }

      // Success is written as TRUE whenever ApplyPermissions returns without throwing; a thrown
      // error skips the output entirely.
      context.AddOutput("Success", "TRUE");
      context.PushOutput();
    }
  }

  /// <summary>
  /// Deletes the resource chosen in Configure (ResourceId, else Id) and reports TRUE once the call
  /// returns.
  /// </summary>
  internal class DeleteResourceOperation : DriveProviderBase, IApiMethod {
    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      var mf = new TextBuilder();
      mf.Append("<mirorel:info desc='Permanently deletes a file or folder from the user&apos;s Google Drive. The resource is not moved to trash, and is perminately deleted.' >");
      mf.Append(SettingsSchema);
      mf.Append("<input  name=Id            desc='The Id of the resource to be deleted. required='true' />");
      mf.Append("<output name=Success       desc='Whether the operation was successful or not.' />");

      string md = mf.ToString();
      return md;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      try {
        LogRequest("DeleteResource");
        Connection.DeleteFile(this.ResourceId);
      } finally {
        this.LogResponse();
      }

      context.AddOutput("Success", "TRUE");
      context.PushOutput();
    }
  }

  /// <summary>
  /// Deletes a team drive. The id comes straight from the Id input rather than from ResourceId.
  /// </summary>
  internal class DeleteTeamDriveOperation : DriveProviderBase, IApiMethod {
    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      var mf = new TextBuilder();
      mf.Append("<mirorel:info desc='Permanently deletes a Team Drive.' >");
      mf.Append(SettingsSchema);
      mf.Append("<input  name=Id       desc='The Id of the Team Drive to be deleted. required='true' />");
      mf.Append("<output name=Success       desc='Whether the operation was successful or not.' />");

      string md = mf.ToString();
      return md;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      try {
        LogRequest("DeleteTeamDrive");
        Connection.DeleteTeamDrive(context.GetInput("Id"));
      } finally {
        this.LogResponse();
      }

      context.AddOutput("Success", "TRUE");
      context.PushOutput();
    }
  }

  /// <summary>
  /// Downloads the resource chosen in Configure, optionally to a local file, and can also return
  /// the content as FileData.
  /// </summary>
  internal class DownloadFileOperation : DriveProviderBase, IApiMethod {

    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      String methodDef = "";

      return methodDef;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      // The localfile input is passed through YI with null as its second argument.
      Connection.SetLocalFile(ErrorContext.YI(context.GetInput("localfile"), null));
      // Overwrite goes through ToBool with false as its second argument.
      Connection.SetOverwrite(ErrorContext.ToBool(context.GetInput("Overwrite"), false));

      try {
        LogRequest("DownloadFile");

        // An unset FileFormat is passed as "" via YI.
        Connection.DownloadFile(this.ResourceId, ErrorContext.YI(context.GetInput("FileFormat"),""));
      } finally {
        this.LogResponse();
      }

      // FileData is added only when content came back, and only for Encoding exactly "NONE" or
      // "BASE64" (case-sensitive). Any other encoding yields a row with Success alone.
      if(Connection.GetContent().Length > 0) {
        if(context.GetInput("Encoding").Equals("NONE")) {
          context.AddOutput("FileData", ErrorContext.aQ(Connection.GetContent()));
        } else if(context.GetInput("Encoding").Equals("BASE64")) {
          context.AddOutput("FileData", ErrorContext.aU(Connection.GetContent()));
        }
      }

      context.AddOutput("Success", "TRUE");
      context.PushOutput();
    }
  }

  /// <summary>
  /// Creates a new file from a local path or inline data, with draft description, starred flag and
  /// parents, and outputs the new id.
  /// </summary>
  internal class UploadFileOperation : DriveProviderBase, IApiMethod {
    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      string localFile = ErrorContext.YI(context.GetInput("LocalFile"), "");
      string fileData = ErrorContext.YI(context.GetInput("FileData"), "");
      // At least one content source is required. When fY is true for both, a DriveException is
      // thrown whose text is a translation key.
      if(ErrorContext.fY(localFile) && ErrorContext.fY(fileData)) {
        throw DriveException.Create("Google Drive Exception", "You must specify either the LocalFile path or FileData.");
      }
      // Content is set before the drafts are cleared and filled, and before the create call.
      SetContent(Connection, context);

      Connection.ClearDrafts();
      if(!ErrorContext.fY(context.GetInput("Description"))) {
        Connection.SetDraftDescription(itemIndex, context.GetInput("Description"));
      }
      Connection.SetDraftStarred(itemIndex, ErrorContext.ToBool(context.GetInput("Starred"), false));
      if(!ErrorContext.fY(context.GetInput("ParentIds"))) {
        // Parents come from the ParentIds input, as in CreateFolder.
        Connection.SetDraftParents(itemIndex, context.GetInput("ParentIds"));
      }

      string newId = "";
      try {
        LogRequest("UploadFile");
        // Name and MIMEType are passed as given, with no default MIME type.
        newId = Connection.CreateFile(context.GetInput("Name"), context.GetInput("MIMEType"));
      } finally {
        this.LogResponse();
      }

      if(!ErrorContext.fY(newId)) {
        context.AddOutput("Success", "TRUE");
        context.AddOutput("Id", newId);
      } else {
        context.AddOutput("Success", "FALSE");
      }
      context.PushOutput();
    }

    /* The content to upload: the LocalFile, else the FileData in its Encoding (NONE or BASE64). */
    internal static void SetContent(HttpConnection connection, IRequestContext context) {
      // LocalFile takes priority; FileData is read only when fY is true for LocalFile. The
      // Encoding check is case-insensitive, and any value other than NONE, including none at all,
      // sends FileData through DecodeBase64.
      if(!ErrorContext.fY(context.GetInput("LocalFile"))) {
        connection.SetLocalFile(context.GetInput("LocalFile"));
      } else if(!ErrorContext.fY(context.GetInput("FileData"))) {
        connection.SetContent(StringHelper.EqualsIgnoreCase(context.GetInput("Encoding"), "NONE") ? TextCodec.RK(context.GetInput("FileData")) : TextCodec.DecodeBase64(context.GetInput("FileData")));
      }
    }
  }

  /// <summary>
  /// Replaces the content and metadata of the resource chosen in Configure, reusing
  /// UploadFileOperation.SetContent for the new content.
  /// </summary>
  internal class UpdateResourceOperation : DriveProviderBase, IApiMethod {
    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      // Unlike UploadFile, there is no check that some content source was supplied; with neither
      // input, SetContent sets nothing.
      UploadFileOperation.SetContent(Connection, context);
      Connection.ClearDrafts();
      if(!ErrorContext.fY(context.GetInput("Description"))) {
        Connection.SetDraftDescription(itemIndex, context.GetInput("Description"));
      }
      Connection.SetDraftStarred(itemIndex, ErrorContext.ToBool(context.GetInput("Starred"), false));

      string id = "";
      try {
        LogRequest("UpdateResource");
        id = Connection.UpdateFile(this.ResourceId, context.GetInput("Name"), context.GetInput("MIMEType"));
      } finally {
        this.LogResponse();
      }

      // Success follows the id returned by UpdateFile, and the Id column is YI of that id and
      // this.ResourceId.
      context.AddOutput("Success", ErrorContext.fY(id) ? "FALSE" : "TRUE");
      context.AddOutput("Id", ErrorContext.YI(id, this.ResourceId));
      context.PushOutput();
    }
  }

  /// <summary>
  /// Error catalog for this provider. Create hands the shared Instance to
  /// CatalogMessageFormatter.C, and Localize swaps in a stored translation for the matching locale.
  /// </summary>
  internal class DriveException : ErrorCatalogBase {
    private KeyIndexMap<string, string> translations;
    protected internal DriveException() {
      this.translations = new KeyIndexMap<string, string>();
      // Keys must equal the English messages passed to Create exactly; if a message at a throw
      // site is edited without editing this key, that message stops being translated.
      this.translations.R("You must supply the OAuthAccessToken.", "OAuthAccessTokenを提供する必要があります。");
      this.translations.R("You must specify either the LocalFile path or FileData.", "LocalFileパスまたはFileDataのいずれかを指定する必要があります。");
    }

    public string Localize(string locale, string message) {
        string result = message;
        // Only the locale equal to CatalogMessageFormatter.m is translated. Other locales, or a
        // message with no translation, return the message unchanged.
        if (locale.Equals(CatalogMessageFormatter.m)) {
            string translated = this.translations.m(message);
            if (!ErrorContext.fY(translated)) {
                result = translated;
            }
        }
        return result;
    }

    public static ApiException Create(string title, string message, params Object[] args) {
        // Passes the catalog instance so that localized text can be looked up when the exception
        // is built.
        return CatalogMessageFormatter.C(Instance, title, message, args);
    }

    /// <summary>
    /// A single shared instance, created during static initialization, that Create hands to the
    /// formatter.
    /// </summary>
    public static DriveException Instance = new DriveException();
  }

  /// <summary>
  /// Lists the permissions on the resource chosen in Configure, one output row per permission, with
  /// paging handled through tokens and a running row count.
  /// </summary>
  internal class ListPermissionsOperation : DriveProviderBase, IApiMethod {
    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      String methodDef = null;


      return methodDef;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      if(!ErrorContext.fY(context.GetInput("NextPageToken"))) {
        // A token passed back from a previous call continues the listing from where that page
        // ended.
        Connection.SetPermissionsPageToken(context.GetInput("NextPageToken"));
      }

      // Limit defaults to -1, meaning no cap. pageSize is the limit when it is between 1 and 99,
      // otherwise 100. Example: Limit 250 with ResultsSoFar 200 requests 100 but stops after 50
      // rows.
      int limit = ErrorContext.ToInt(context.GetInput("Limit"), -1);
      int resultsSoFar = ErrorContext.ToInt(context.GetInput("ResultsSoFar"), 0);
      Connection.AddQueryValue("pageSize", "" + (0 < limit && limit < 100 ? limit : 100));

      try {
        LogRequest("ListPermissions");
        Connection.ListPermissions(this.ResourceId);
      } catch (RequestException e) {
          // A request error is swallowed when the text ar gives for it contains "not found". The
          // loop then reads whatever the connection holds, and every other error is rethrown.
          if(!ErrorContext.ar(e).Contains("not found")) {
            throw e;
          }
      } finally {
        this.LogResponse();
      }

      String nextPageToken = Connection.GetPermissionsPageToken();
      for(int x = 0; x < Connection.GetPermissionCount(); x++) {
        // Rows stop once the running count reaches the limit; a limit of -1 never stops them.
        if(resultsSoFar >= limit && limit != -1) { break; } //we have reached limit rows so we stop going further
        resultsSoFar += 1;

        // Get role
        string role = "";
        // Role and type codes are mapped back to the same names AddPermission accepts; an unknown
        // code yields an empty string.
        if(Connection.GetPermissionRole(x) == 0) { role = "READER";
        } else if(Connection.GetPermissionRole(x) == 1) { role = "WRITER";
        } else if(Connection.GetPermissionRole(x) == 2) { role = "OWNER";
        } else if(Connection.GetPermissionRole(x) == 3) { role = "COMMENTER";
        } else if(Connection.GetPermissionRole(x) == 4) { role = "ORGANIZER";
        }
        
        // Get type
        string type = "";
        if(Connection.GetPermissionType(x) == 0) { type = "USER";
        } else if(Connection.GetPermissionType(x) == 1) { type = "GROUP";
        } else if(Connection.GetPermissionType(x) == 2) { type = "DOMAIN";
        } else if(Connection.GetPermissionType(x) == 3) { type = "ANYONE";
        }

        // Get discovery
        String allow = null;
        // AllowFileDiscovery is output only for ANYONE and DOMAIN, and is null for other types.
        if(type.Equals("ANYONE") || type.Equals("DOMAIN")) {
          allow = Connection.GetPermissionAllowFileDiscovery(x) ? "true" : "false";
        }

        context.AddOutput("PermissionId",      Connection.GetPermissionId(x));
        context.AddOutput("ResourceId",        this.ResourceId);
        context.AddOutput("Role",              role);
        context.AddOutput("Type",              type);
        context.AddOutput("EmailAddress",      Connection.GetPermissionEmail(x));
        context.AddOutput("Domain",            Connection.GetPermissionDomain(x));
        context.AddOutput("AllowFileDiscovery",allow);

        // Paging columns go on the last permission row only, when a next token exists and differs
        // from OldPageToken. Returning it as OldPageToken lets the next call stop if the service
        // repeats the same token. Unlike the other list operations, this test does not check the
        // limit.
        if(x + 1 == Connection.GetPermissionCount() && !ErrorContext.fY(nextPageToken) && 
           !ErrorContext.EqualsIC(nextPageToken, context.GetInput("OldPageToken"))
        ) {
          context.AddOutput("NextPageToken",  nextPageToken);
          context.AddOutput("ResultsSoFar",   (resultsSoFar).ToString());
          context.AddOutput("OldPageToken",   nextPageToken);
        }

        // One row is pushed per permission, so an empty listing pushes nothing.
        context.PushOutput();
      }
    }
  }

  /// <summary>
  /// Lists resources, either all of them or those reached from an Id, filtered and ordered by the
  /// inputs, with one WriteFileMetadata row per resource and token-based paging.
  /// </summary>
  internal class ListResourcesOperation : DriveProviderBase, IApiMethod {

    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      String methodDef = "";

      return methodDef;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      if(!ErrorContext.fY(context.GetInput("IncludeFiles"))) {
        // IncludeFiles is passed to the connection config as given, and only when supplied.
        Connection.Config("IncludeFiles=" + context.GetInput("IncludeFiles"));
      }

      if(!ErrorContext.fY(context.GetInput("NextPageToken"))) {
        Connection.SetResourcesPageToken(context.GetInput("NextPageToken"));
      }

      if(!ErrorContext.fY(context.GetInput("Query"))) {
        Connection.AddQueryValue("q", context.GetInput("Query"));
      }

      if(!ErrorContext.fY(context.GetInput("OrderBy"))) {
        Connection.AddQueryValue("orderBy", context.GetInput("OrderBy"));
      }

      // With team drive support, team-drive items are included. A TeamDriveId narrows the search
      // to that drive; without one the search covers the user and all team drives.
      if(TeamDriveSupport) {
        Connection.AddQueryValue("includeTeamDriveItems", "true");
        if(!ErrorContext.fY(context.GetInput("TeamDriveId"))) {
          Connection.AddQueryValue("corpora", "teamDrive");
          Connection.AddQueryValue("teamDriveId", context.GetInput("TeamDriveId"));
        } else {
          Connection.AddQueryValue("corpora", "user,allTeamDrives");
        }
      }

      int limit = ErrorContext.ToInt(context.GetInput("Limit"), -1);
      int resultsSoFar = ErrorContext.ToInt(context.GetInput("ResultsSoFar"), 0);
      // Same limit rule as ListPermissions but capped at 1000. Example: Limit 1500 with
      // ResultsSoFar 1000 requests 1000 and writes at most 500 rows.
      Connection.AddQueryValue("pageSize", "" + (0 < limit && limit < 1000 ? limit : 1000));

      try {
        LogRequest("ListResources");
        // An Id input lists by that id; otherwise the general listing runs. ResourceId from
        // Configure is not used here.
        if(!ErrorContext.fY(context.GetInput("Id"))) {
          Connection.ListResourcesById(context.GetInput("Id"));
        } else {
          Connection.ListResources();
        }
      } catch (RequestException e) {
          // Errors whose ar text contains "not found" are swallowed, as in ListPermissions.
          if(!ErrorContext.ar(e).Contains("not found")) {
            throw e;
          }
      } finally {
        this.LogResponse();
      }

      String nextPageToken = Connection.GetResourcesPageToken();
      for(int x = 0; x < Connection.GetResourceCount(); x++) {
        if(resultsSoFar >= limit && limit != -1) { break; } //we have reached limit rows so we stop going further
        resultsSoFar += 1;
        // WriteFileMetadata clears query values for folder rows, so it must run after the listing
        // call, as here.
        WriteFileMetadata(x); // Add resource to table

        // The paging columns are also held back once the limit has been reached, so a capped
        // listing does not tell the caller to fetch more. Example: Limit 10 reached on the last
        // row gives no NextPageToken.
        if(x + 1 == Connection.GetResourceCount() && (!(resultsSoFar >= limit && limit != -1)) && !ErrorContext.fY(nextPageToken) && 
           !ErrorContext.EqualsIC(nextPageToken, context.GetInput("OldPageToken"))
        ) {
          context.AddOutput("NextPageToken",  nextPageToken);
          context.AddOutput("ResultsSoFar",   (resultsSoFar).ToString());
          context.AddOutput("OldPageToken",   nextPageToken);
        }

        context.PushOutput();
      }
    }
  }

  /// <summary>
  /// Lists team drives with optional query, ordering and domain-admin access, writing one
  /// WriteTeamDriveMetadata row per drive with the same token-and-count paging as ListResources.
  /// </summary>
  internal class ListTeamDrivesOperation : DriveProviderBase, IApiMethod {

    /***************************************************
     * Method Definition
     ***************************************************/
    public String GetInputSchema() {
      String methodDef = "";

      return methodDef;
    }

    /***************************************************
     * Execution Method
     ***************************************************/
    public void Execute(IRequestContext context) {
      Configure(context); // Initialize the session

      if(!ErrorContext.fY(context.GetInput("NextPageToken"))) {
        Connection.SetTeamDrivesPageToken(context.GetInput("NextPageToken"));
      }

      if(!ErrorContext.fY(context.GetInput("Query"))) {
        Connection.AddQueryValue("q", context.GetInput("Query"));
      }

      if(!ErrorContext.fY(context.GetInput("OrderBy"))) {
        Connection.AddQueryValue("orderBy", context.GetInput("OrderBy"));
      }

      if(!ErrorContext.fY(context.GetInput("DomainAdminAccess"))) {
        // The DomainAdminAccess input is passed through as the useDomainAdminAccess query value,
        // as given.
        Connection.AddQueryValue("useDomainAdminAccess", context.GetInput("DomainAdminAccess"));
      }

      int limit = ErrorContext.ToInt(context.GetInput("Limit"), -1);
      int resultsSoFar = ErrorContext.ToInt(context.GetInput("ResultsSoFar"), 0);
      // Capped at 100 per page, with the same limit and ResultsSoFar rules as the other list
      // operations.
      Connection.AddQueryValue("pageSize", "" + (0 < limit && limit < 100 ? limit : 100));

      try {
        LogRequest("ListTeamDrives");
        // No error is swallowed here; any failure propagates after LogResponse runs.
        Connection.ListTeamDrives();
      } finally {
        this.LogResponse();
      }

      String nextPageToken = Connection.GetTeamDrivesPageToken();
      for(int x = 0; x < Connection.GetTeamDriveCount(); x++) {
        if(resultsSoFar >= limit && limit != -1) { break; } //we have reached limit rows so we stop going further
        resultsSoFar += 1;
        WriteTeamDriveMetadata(x); // Add resource to table

        // Paging columns are written on the last drive row only when the limit has not been
        // reached, a next token exists, and it differs from OldPageToken.
        if(x + 1 == Connection.GetTeamDriveCount() && 
           (!(resultsSoFar >= limit && limit != -1)) && 
           !ErrorContext.fY(nextPageToken) && 
           !ErrorContext.EqualsIC(nextPageToken, context.GetInput("OldPageToken"))
        ) {
          context.AddOutput("NextPageToken",  nextPageToken);
          context.AddOutput("ResultsSoFar",   (resultsSoFar).ToString());
          context.AddOutput("OldPageToken",   nextPageToken);
        }

        context.PushOutput();
      }
    }
  }
}

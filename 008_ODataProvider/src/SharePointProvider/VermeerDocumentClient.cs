/*
 * Runs document-library operations against a SharePoint site. Most requests are form-encoded RPC
 * posts to author.dll; check-in and check-out can go through SOAP instead, and GetDocumentId,
 * GetVersions and ResolveLibraryName always use SOAP calls. Per-operation state lives in fields:
 * library name and its resolved URL, local file name, paging query, encryption settings, RPC
 * buffers and document lists. ResetState sets that state up, and GetProperty reads or writes it by
 * property name. The file operations other than GetDocumentId call EnsureLibrary first, which
 * resolves the library once and caches the URL. RPC replies then pass through CheckRpcResponse.
 * Download and upload can encrypt or decrypt through temporary files or wrapped streams, and
 * progress events are forwarded to an optional listener.
 */
using System;
using System.Security;
using System.Security.Cryptography;


namespace SharePointProvider {
  /// <summary>
  /// HTTP connection to a remote SharePoint server
  /// </summary>
  internal sealed class VermeerDocumentClient : SharePointClient {
    // fields
    IDocumentClientListener listener = null;

    /// <summary>
    /// Library name as set through SetLibraryName. EnsureLibrary and GetLibraryUrl turn it into
    /// libraryUrl, and GetDocumentId sends it unchanged as the SOAP listName.
    /// </summary>
    private PathBuilder libraryName = new PathBuilder();

    private PathBuilder rawEntry = new PathBuilder();

    private PathBuilder subfolder = new PathBuilder();

    /// <summary>
    /// Last paging id passed to AppendPagingId. AppendPagingId uses it together with pagingQuery.
    /// </summary>
    private PathBuilder pagingId = new PathBuilder();

    private PathBuilder scope = new PathBuilder();

    private PathBuilder docMetaInfo = new PathBuilder();

    private PathBuilder docComment = new PathBuilder();

    private PathBuilder rowLimit = new PathBuilder();

    /// <summary>
    /// Cached result of resolving libraryName. SetLibraryName clears it when the name changes, and
    /// the next EnsureLibrary or GetLibraryUrl call fills it again.
    /// </summary>
    private PathBuilder libraryUrl = new PathBuilder();

    private PathBuilder viewId = new PathBuilder();

    private PathBuilder lastModified = new PathBuilder();

    private PathBuilder query = new PathBuilder();

    /// <summary>
    /// Paging query string built by AppendPagingId around the "p_ID=" marker.
    /// </summary>
    private PathBuilder pagingQuery = new PathBuilder();

    private bool checkOutToLocal; // Check Out to local file

    private bool useSoap; // Use SOAP to check in/check out files

    private bool includeOrderById; // Include ordering field for getlistitems

    /// <summary>
    /// Flag exposed only through the IncludeFieldsWithViewId property. ResetState sets it to false.
    /// </summary>
    private bool includeFieldsWithViewId;

    /// <summary>
    /// CheckInWithSoap sends a CheckinType field only when this is not -1. It is set in the
    /// constructor and through the CheckInType property, and ResetState does not touch it.
    /// </summary>
    private int checkInType; // Checkin type, -1 if nothing specified (default)

    /// <summary>
    /// Chooses which per-document table the DocumentField* properties read. A negative value makes
    /// them read documentFieldTable instead of an entry of documentFields.
    /// </summary>
    private int documentIndex; // Selected document index, -1 if nothing was selected

    /// <summary>
    /// SetHeader sets this just before sending, and SendRpcRequest clears it at its end. The local
    /// file is therefore attached to one request only.
    /// </summary>
    private bool isUpload; // A file is being uploaded with the next request

    /// <summary>
    /// When false, ResolveLibraryName skips the GetListCollection lookup and only filters
    /// characters, and MoveOrCopyDocument uses a target folder as given.
    /// </summary>
    private bool resolveLibraryNames; // Resolve library name

    private bool reservedFlag;

    private bool storeDocumentList; // Store document result

    /// <summary>
    /// Values 0 to 9 select the key and IV sizes in GetKeyAndIv and the cipher class in
    /// CreateDecryptor. Any other value makes CreateDecryptor throw 2801.
    /// </summary>
    private int encryptionMethod; // Encryption Method

    /// <summary>
    /// Set by CheckRpcResponse from the status line of the last reply, or to 0 when the reply has
    /// no such line.
    /// </summary>
    private int rpcStatusCode; // RPC Status Code for the last RPC returned

    /// <summary>
    /// When above zero, DownloadDocument asks for the file from this byte offset with a Range
    /// header. Resuming an encrypted download then also requires DownloadTempFile.
    /// </summary>
    private long fileOffset; // FileOffset

    /// <summary>
    /// Filled by GetVersions with one ListSummary per version. GetUserName returns this collection.
    /// </summary>
    private ListFieldCollection versions = new ListFieldCollection();

    /// <summary>
    /// Per-document field tables, cast to DualStringTable and indexed by documentIndex when the
    /// DocumentField* properties are read.
    /// </summary>
    private ListFieldCollection documentFields = new ListFieldCollection();

    private PathBuilder rpcResponse = new PathBuilder();

    private PathBuilder rpcRequest = new PathBuilder();

    private PathBuilder rpcBody = new PathBuilder();

    private PathBuilder documentId = new PathBuilder();

    private PathBuilder localFileName = new PathBuilder();

    /// <summary>
    /// When set, DownloadDocument fetches this URL instead of building one from the library and
    /// file name, then clears it.
    /// </summary>
    private PathBuilder versionUrl = new PathBuilder();

    /// <summary>
    /// The next eight lists are read by the Document* properties at an index, and an index out of
    /// range yields an empty string. DocumentCount reports the size of documentFileNames.
    /// </summary>
    private StringList documentFileNames = new StringList();

    private StringList documentFileRefs = new StringList();

    private StringList documentCreated = new StringList();

    private StringList documentModified = new StringList();

    private StringList documentAuthors = new StringList();

    private StringList documentCheckedOutBy = new StringList();

    private StringList documentVersions = new StringList();

    private StringList documentIsFolder = new StringList();

    /// <summary>
    /// Field table used by the DocumentField* properties while documentIndex is negative.
    /// </summary>
    private DualStringTable documentFieldTable = new DualStringTable();

    /// <summary>
    /// Encryption key, IV and passphrase. A passphrase takes priority in TransformFile. Without
    /// one, upload needs both key and IV, while download decrypts as soon as any of the three is
    /// set.
    /// </summary>
    private PathBuilder encryptionKey = new PathBuilder();

    private PathBuilder encryptionIv = new PathBuilder();

    private PathBuilder encryptionPassphrase = new PathBuilder();

    /// <summary>
    /// Names a file whose contents ReadTempFileContents returns as the temporary file path used
    /// during encryption.
    /// </summary>
    private PathBuilder tempPath = new PathBuilder();

    /// <summary>
    /// Optional temporary file for encrypted downloads. DownloadDocument decrypts it into the local
    /// file after the transfer, deletes it and clears this field.
    /// </summary>
    private PathBuilder downloadTempFile = new PathBuilder();


    // Constructors
    public VermeerDocumentClient(object mockLinkServer, object settings) : base(mockLinkServer, settings) {
      // The first constructor argument is kept as the event listener only when it implements
      // IDocumentClientListener. The On* overrides check for null before forwarding.
      if (mockLinkServer is IDocumentClientListener) {
        listener = (IDocumentClientListener)mockLinkServer;
      }
      try {
        // ResetState runs first, and the defaults set after it survive later ResetState calls,
        // because ResetState never assigns resolveLibraryNames, checkOutToLocal, useSoap,
        // checkInType or storeDocumentList.
        ResetState();
        resolveLibraryNames = true;
        checkOutToLocal = false;
        this.useSoap = false;
        checkInType = -1;
        storeDocumentList = false;
      }
      catch (ClientException e) {
      }
    }

    /// <summary>
    /// Returns the versions collection that GetVersions filled. It holds nothing until GetVersions
    /// has run, and ResetState clears it.
    /// </summary>
    public ListFieldCollection GetUserName() {
      return versions;
    }

    public string GetLocalFileName() {
      return localFileName.e();
    }

    /// <summary>
    /// Returns the unresolved libraryName, which GetDocumentId uses as the SOAP listName.
    /// </summary>
    private string GetResponse() {
      return libraryName.e();
    }

    /// <summary>
    /// Same lazy resolution as EnsureLibrary but without the site and library checks. If resolution
    /// yields nothing, the raw library name is used as the URL.
    /// </summary>
    private string GetLibraryUrl() {
      if (libraryUrl.q() == 0) {
        ResolveLibraryName(libraryName.e(), libraryUrl);
        if (libraryUrl.q() == 0) {
          libraryUrl.e(libraryName.e());
        }
      }
      return libraryUrl.e();
    }

    public void SetLocalFileName(string value) {
      localFileName.e(value);
    }

    public int GetAuthMode(){
            return encryptionMethod;
    }

    public string GetRequest() {
      return this.encryptionKey.e();
    }

    /// <summary>
    /// Stores the value as the encryption key; the EncryptionKey property setter routes here.
    /// </summary>
    public void Login(string value) {
      this.encryptionKey.e(value);
    }

    public string IsLogging(){
            return this.encryptionIv.e();
    }

    /// <summary>
    /// Stores the encryption IV; the EncryptionIV property setter routes here.
    /// </summary>
    public void SetEncryptionIv(string value) {
      this.encryptionIv.e(value);
    }

    public string GetEncryptionPassphrase() {
      return this.encryptionPassphrase.e();
    }

    public string GetTempPath(){
            return this.tempPath.e();
    }

    /// <summary>
    /// Stores the value in tempPath; the TempPath property setter routes here.
    /// </summary>
    public void SetUserName(string value) {
      this.tempPath.e(value);
    }

    /// <summary>
    /// Sets the paging id
    /// </summary>
    public void AppendPagingId(string paging_id_value){
      // Three cases. When the new id is empty, pagingQuery.a() is called with no argument. When a
      // query already exists, it is rebuilt around the "p_ID=" marker, and the text from the next
      // '&' onward is taken from a copy kept in rest. Otherwise a new query "Paged=TRUE&p_ID="
      // followed by the id is built.
      pagingId.e(paging_id_value);
      PathBuilder rest;
      int start, end;
      if (pagingId.q() == 0){
        pagingQuery.a();

      } else if(pagingQuery.q() > 0){
        rest = new PathBuilder();
        // The 5 added here is the length of "p_ID=", so start points just past the marker.
        start = pagingQuery.mI("p_ID=") + 5;
        rest.e(pagingQuery.e());
        pagingQuery.n(0, start);
        pagingQuery.a(paging_id_value);
        end = rest.u("&", start);
        if (end > 0){
          rest.X(end);
          pagingQuery.a(rest.e());
        }
      } else{
        pagingQuery.a("Paged=TRUE&p_ID=");
        pagingQuery.a(paging_id_value);
      }
    }

    /// <summary>
    /// Resets the parameters
    /// </summary>
    public void ResetState(){
      // ResetState restores per-operation state. libraryUrl, docMetaInfo, docComment,
      // lastModified, rowLimit and fileOffset-independent flags such as useSoap are not listed
      // here, so they keep their values across a reset.
      localFileName.e("");
      documentId.e("");
      libraryName.e("");
      rawEntry.e("");
      this.subfolder.e("");
      pagingId.e("");
      scope.e("");
      this.versions.Clear();
      documentFields.Clear();
      this.documentFieldTable.ClearBoth();

      rpcResponse.e("");
      rpcRequest.e("");
      rpcBody.e("");
      viewId.e("");
      this.query.e("");
      this.encryptionKey.a();
      this.encryptionIv.a();
      this.encryptionPassphrase.a();
      this.tempPath.a();
      this.downloadTempFile.a();
      pagingQuery.a();
      // current definition of doc fields
      documentFileNames.u();
      documentFileRefs.u();
      this.documentCreated.u();
      this.documentModified.u();
      this.documentAuthors.u();
      documentCheckedOutBy.u();
      this.documentVersions.u();
      this.documentIsFolder.u();

      isUpload = false;
      // After a reset, includeOrderById is true and documentIndex is -1, so the DocumentField*
      // properties read documentFieldTable until an index is chosen.
      includeOrderById = true;
      this.reservedFlag = false;
      includeFieldsWithViewId = false;
      rpcStatusCode = 0;
      encryptionMethod = 0;
      fileOffset = 0L;
      documentIndex = -1;

      // The base defaults are applied before IncludedFields is set, so this seven-name field list
      // replaces whatever the base set.
      base.InitializeDefaults();

      IncludedFields.e("LinkFilename,Created Date,Last Modified,Editor,CheckoutUser," + "owshiddenversion,FSObjType");
    }

    /// <summary>
    /// Parses an RPC reply. It records the status code first and then throws with the text of a
    /// "msg=" line if there is one, so rpcStatusCode is already set when the exception is thrown.
    /// </summary>
    private void CheckRpcResponse(string response)
    {
      // This check runs before any parsing and throws 909 when the h call on the reply returns 0.
      if (((IResponseReader)this).h(response) == 0)
      {
        throw new ClientException(909, "Request error, empty http response.");
      }
      PathBuilder content = new PathBuilder();
      PathBuilder tmpcontent = new PathBuilder();

      content.dt(response);
      tmpcontent.my(content);
      // The 11 added below is the length of "<li>status="; the status value runs from there to the
      // next newline.
      int rpcresult = tmpcontent.mI("<li>status=");
      if (rpcresult > 0)
      {
        tmpcontent.n(rpcresult + 11, tmpcontent.I('\n', rpcresult));
        rpcStatusCode = tmpcontent.X();
      }
      else
      {
        // A reply without a status line resets the code to 0, so no value from an earlier request
        // is left behind.
        rpcStatusCode = 0;
      }

      // The 4 skipped below is the length of "msg="; the message text becomes the ClientException
      // text with code 909.
      int errormsg = content.mI("msg=");
      if (errormsg > 0)
      {
        content.n(errormsg + 4, content.I('\n', errormsg));
        throw new ClientException(909, content.e());
      }
    }

    /// <summary>
    /// Sends rpcBody-style content as a form-encoded post. It sets agent, credentials, content-type
    /// headers and cookies, attaches a file when one is due, picks the endpoint, sends the request
    /// and stores the reply in response.
    /// </summary>
    private void SendRpcRequest(PathBuilder request, PathBuilder response){
      base.GetUserName();
      PQ(1);
      SetAgentString(base.GetUserName());
      base.SetHeader(GetPassword());

      // The same content type goes both to Ft and to an extra X-Vermeer-Content-Type header.
      Ft("application/x-vermeer-urlencoded");
      PB("X-Vermeer-Content-Type: application/x-vermeer-urlencoded");

      PS(0L);
      EnsureFormBasedCookies();
      EnsureSpOnlineCookies();

      // A file is attached in two cases. The first: a local file name is set, no btn stream is set
      // and isUpload is true. The second: a btn stream is set and encryption material is present.
      // In both, encryption first writes the data to a temporary file and that file is attached
      // instead.
      bool encrypt = false;
      PathBuilder tmpLocalFile = new PathBuilder();
      if (localFileName.q() > 0 && base.btn == null && isUpload){
        // Upload encryption needs a passphrase, or both key and IV; a key without an IV sends the
        // file unencrypted.
        if (encryptionPassphrase.q() > 0 || (encryptionKey.q() > 0 && encryptionIv.q() > 0)){
          encrypt = true;
          ReadTempFileContents(tmpLocalFile);
          TransformFile(tmpLocalFile.e(), true);
          ((HeaderUtility)this).a(tmpLocalFile.e());
        }else{
          ((HeaderUtility)this).a(GetLocalFileName());
        }
      }else if (base.btn != null && (encryptionPassphrase.q() > 0 || (encryptionKey.q() > 0 && encryptionIv.q() > 0))){
        // The btn stream is encrypted into the temporary file, and then base.h is given null so
        // the stream itself is not sent as well.
        encrypt = true;
        ReadTempFileContents(tmpLocalFile);
        TransformFile(tmpLocalFile.e(), true, base.btn);
        base.h((InputStream)null);
        ((HeaderUtility)this).a(tmpLocalFile.e());
      }
      
      FG(request.n());
      // SiteUrlOverride, when set, replaces the default author.dll endpoint built from SiteUrl.
      if (SiteUrlOverride.q() > 0){
        SetRequestUrl(SiteUrlOverride.e());
        Fm(2);
      } else{
        PathBuilder authorUrl = new PathBuilder();
        authorUrl.e(SiteUrl.e());
        authorUrl.a("_vti_bin/_vti_aut/author.dll");
        SetRequestUrl(authorUrl.e());
        Fm(2);
      }

      // The encrypted temporary copy is removed only after the request has been sent. It stays
      // behind when Fm throws.
      if (encrypt){
        DeleteTempFile(tmpLocalFile.e());
      }
      response.y(FY());
      // Clearing isUpload means the next RPC sends no file unless SetHeader sets the flag again.
      isUpload = false;
    }

    /// <summary>
    /// Appends value to escaped with a backslash before each '[' or ']' that does not already
    /// follow a backslash. For example, a[1] becomes a\[1\], while a\[1 is left as it is. Callers
    /// pass a new builder because nothing is cleared here.
    /// </summary>
    private void EscapeBrackets(string value, PathBuilder escaped){
        int length = ((IResponseReader)this).h(value);
        int i = 0;

        while (i < length){
          char c = value[i];
          if (c == '[' || c == ']'){
            char prev = i > 0 ? value[i - 1] : '\0';
            if (prev != '\\'){
              escaped.C('\\');
            }
          }
          escaped.C(c);
          i++;
        }
    }

    /// <summary>
    /// Puts a file to the remote site
    /// </summary>
    /// <param name="remote_filename">The remote folder and filename to put</param>
    /// <exception cref="ClientException">A problem has occurred.</exception>
    public void SetHeader(string remote_filename)
    {
      // Uploads the local file or the btn stream with a "put document" RPC. The file is stored
      // under the library URL with overwrite, the docMetaInfo meta_info and the docComment
      // comment, and it is not left checked out.
      PathBuilder targetName = new PathBuilder();
      targetName.e(remote_filename);

      // The btn stream is set aside while EnsureLibrary runs and restored in finally, even if
      // EnsureLibrary throws.
      InputStream savedStream = base.btn;
      base.btn = null;
      try
      {
        EnsureLibrary();
      }
      finally
      {
        base.btn = savedStream;
      }
      // This throws 908 when the remote name is empty, or when the local name is empty and no btn
      // stream is set.
      ValidateFileNames(GetLocalFileName(), remote_filename);

      // Fallback target name taken from the local file name, cut after whichever separator comes
      // later, '\\' or '/'.
      if (targetName.q() == 0)
      {
        targetName.e(GetLocalFileName());
        int backslash = targetName.me('\\');
        int slash = targetName.me('/');
        if (backslash != -1 && backslash > slash)
        {
          targetName.dV(backslash + 1);
        }
        else if (slash != -1)
        {
          targetName.dV(slash + 1);
        }
      }

      // Setting isUpload here makes SendRpcRequest attach the file to this request.
      isUpload = true;
      
      PathBuilder escapedName = new PathBuilder();
      EscapeBrackets(targetName.e(), escapedName);

      // The library URL, target name, meta info and comment are added through dI, while the fixed
      // parts of the body are added with a.
      rpcBody.e("method=put+document%3a5%2e0%2e2%2e6738&service_name=&document=" +
      "[document_name=");
      rpcBody.dI(GetLibraryUrl());
      rpcBody.a("/");
      rpcBody.dI(escapedName.e());
      rpcBody.a(";meta_info=[");
      rpcBody.dI(docMetaInfo.e());
      rpcBody.a("]]&put_option=overwrite" + "&comment=");
      rpcBody.dI(this.docComment.e());
      rpcBody.a("&keep_checked_out=false\n");

      rpcRequest.e(rpcBody.e());
      SendRpcRequest(rpcRequest, rpcResponse);
      CheckRpcResponse(rpcResponse.e());
    }

    /// <summary>
    /// Creates one folder under the library with a "create url-directories" RPC, marking it
    /// browsable and scriptable in its meta_info. The name is bracket-escaped first, and an empty
    /// name throws 903.
    /// </summary>
    public void CreateFolder(string folder_name){
      EnsureLibrary();
      if (((IResponseReader)this).h(folder_name) <= 0){
        throw new ClientException(903, "The folder name you provided was invalid.");
      }

      PathBuilder escapedName = new PathBuilder();

      EscapeBrackets(folder_name, escapedName);

      // rpcBody still holds the previous request, so a() is called with no argument before the new
      // body is appended.
      rpcBody.a();
      rpcBody.a("method=create+url-directories%3a5%2e0%2e2%2e6738&urldirs=[[url=");
      rpcBody.dI(GetLibraryUrl());
      rpcBody.a("/");
      rpcBody.dI(escapedName.e());
      rpcBody.a(";meta_info=[vti_isbrowsable;BR|true;");
      rpcBody.a("vti_isscriptable;BR|true]]]");

      rpcRequest.e(rpcBody.e());
      SendRpcRequest(rpcRequest, rpcResponse);
      CheckRpcResponse(rpcResponse.e());
    }

    /// <summary>
    /// Checkins a file to remote site
    /// </summary>
    /// <param name="remote_filename">The remote folder and filename to put</param>
    /// <exception cref="ClientException">A problem has occurred.</exception>
    public void CheckInDocument(string remote_filename, string comments){
      // Throws 908 for a null or empty remote name. If a local file name is set, the file is
      // uploaded through SetHeader first, and then the check-in runs by SOAP or by RPC depending
      // on useSoap.
      EnsureLibrary();
      if (remote_filename == null || remote_filename.Length == 0){
        throw new ClientException(908, "The remote filename you provided is invalid.");
      }
      if (localFileName.q() > 0){
        SetHeader(remote_filename);
      }
      if (this.useSoap){
        CheckInWithSoap(remote_filename, comments, checkInType);
      } else{
        PathBuilder escapedName = new PathBuilder();
        EscapeBrackets(remote_filename, escapedName);

        rpcBody.e("method=checkin+document%3a5%2e0%2e2%2e6738&document_name=");
        rpcBody.dI(GetLibraryUrl());
        rpcBody.a("/");
        rpcBody.dI(escapedName.e());
        rpcBody.a("&comment=");
        rpcBody.dI(comments);
        rpcBody.a("&keep_checked_out=false\n");

        // The RPC path sends rpcBody directly, not a copy in rpcRequest.
        SendRpcRequest(rpcBody, rpcResponse);
        CheckRpcResponse(rpcResponse.e());
      }
    }

    /// <summary>
    /// Calls the SOAP CheckInFile operation. pageUrl is SiteUrl plus the library URL, "/" and the
    /// remote name, without bracket escaping. The reply text must satisfy W("true"), or 909 is
    /// thrown.
    /// </summary>
    private void CheckInWithSoap(string remote_filename, string comments, int checkin_type) {
      PathBuilder envelope = new PathBuilder();
      PathBuilder pageUrl = new PathBuilder();
      PathBuilder typeText = new PathBuilder();
      PathBuilder result = new PathBuilder();

      typeText.I(checkin_type);
      pageUrl.e(SiteUrl.e());
      pageUrl.dI(GetLibraryUrl());
      pageUrl.a("/");
      pageUrl.dI(remote_filename);

      // The session is reset before the envelope is built, so fields added by earlier SOAP calls
      // are not sent again.
      base.ResetSession();
      BuildSoapRequest("CheckInFile", envelope);
      AddEscapedField("pageUrl", pageUrl.e());
      AddEscapedField("comment", comments);
      // checkin_type -1 leaves the CheckinType field out, so the request carries no explicit type.
      if (checkin_type != -1){
        AddEscapedField("CheckinType", typeText.e());
      }

      base.Login(ListsServicePath.e());
      base.L(envelope.e());
      result.e(((ClientBase)this).G());
      result.G();
      if (!result.W("true")) {
        throw new ClientException(909, "Check in file failed.");
      }
    }

    /// <summary>
    /// Checks out a file from remote site
    /// </summary>
    /// <param name="remote_filename">The remote folder and filename to put</param>
    /// <exception cref="ClientException">A problem has occurred.</exception>
    public void CheckOutDocument(string remote_filename){
      // The SOAP path passes checkOutToLocal and the LastModified property value. The RPC path
      // sends a "checkout document" request with the bracket-escaped name under the library URL.
      EnsureLibrary();
      if (this.useSoap){
        CheckOutWithSoap(remote_filename, checkOutToLocal, this.lastModified.e());
      } else{
        PathBuilder escapedName = new PathBuilder();

        EscapeBrackets(remote_filename, escapedName);
        rpcBody.e("method=checkout+document%3a5%2e0%2e2%2e6738&document_name=");
        rpcBody.dI(GetLibraryUrl());
        rpcBody.a("/");
        rpcBody.dI(escapedName.e());

        SendRpcRequest(rpcBody, rpcResponse);
        CheckRpcResponse(rpcResponse.e());
      }
    }

    /// <summary>
    /// Calls the SOAP CheckOutFile operation with the full page URL, the checkoutToLocal flag as
    /// "true" or "false" and the lastmodified text. The reply must satisfy W("true"), or 909 is
    /// thrown.
    /// </summary>
    private void CheckOutWithSoap(string remote_filename, bool checkouttolocal, string lastmodified) {
      PathBuilder envelope = new PathBuilder();
      PathBuilder pageUrl = new PathBuilder();
      PathBuilder result = new PathBuilder();

      pageUrl.e(SiteUrl.e());
      pageUrl.dI(GetLibraryUrl());
      pageUrl.a("/");
      pageUrl.dI(remote_filename);

      base.ResetSession();
      BuildSoapRequest("CheckOutFile", envelope);
      AddEscapedField("pageUrl", pageUrl.e());
      AddEscapedField("checkoutToLocal", checkouttolocal ? "true" : "false");
      AddEscapedField("lastmodified", lastmodified);

      base.Login(ListsServicePath.e());
      base.L(envelope.e());
      
      result.e(((ClientBase)this).G());
      result.G();
      if (!result.W("true")) {
        throw new ClientException(909, "Check out file failed.");
      }
    }
    
    /// <summary>
    /// UndoCheckouts a file from remote site
    /// </summary>
    /// <param name="remote_filename">The remote folder and filename to put</param>
    /// <exception cref="ClientException">A problem has occurred.</exception>
    public void UndoCheckOut(string remote_filename){
      // Sends an "uncheckout document" RPC for the bracket-escaped name under the library URL. An
      // empty name throws 908.
      EnsureLibrary();
      if (remote_filename.Length == 0){
        throw new ClientException(908, "The remote filename you provided is invalid.");
      }

      PathBuilder escapedName = new PathBuilder();

      EscapeBrackets(remote_filename, escapedName);
      rpcBody.e("method=uncheckout+document%3a5%2e0%2e2%2e6738&rlsshortterm=false&" +
        "document_name=");
      rpcBody.dI(GetLibraryUrl());
      rpcBody.a("/");
      rpcBody.dI(escapedName.e());

      SendRpcRequest(rpcBody, rpcResponse);
      CheckRpcResponse(rpcResponse.e());
    }

    /// <summary>
    /// Deletes a file from remote site
    /// </summary>
    /// <param name="remote_filename">The remote folder and filename to put</param>
    /// <exception cref="ClientException">A problem has occurred.</exception>
    public override void DeleteDocument(string remote_filename){
      // Sends a "remove documents" RPC whose url_list holds the single library-relative path in
      // brackets. An empty name throws 908.
      EnsureLibrary();
      if (remote_filename.Length == 0){
        throw new ClientException(908, "The remote filename you provided is invalid.");
      }

      PathBuilder escapedName = new PathBuilder();

      EscapeBrackets(remote_filename, escapedName);
      rpcBody.e("method=remove+documents%3a5%2e0%2e2%2e6738&url_list=[");
      rpcBody.dI(GetLibraryUrl());
      rpcBody.a("/");
      rpcBody.dI(escapedName.e());
      rpcBody.a("]");

      SendRpcRequest(rpcBody, rpcResponse);
      CheckRpcResponse(rpcResponse.e());
    }
    
    /// <summary>
    /// Gets a file from remote site
    /// </summary>
    /// <param name="remote_filename">The remote folder and filename to put</param>
    /// <exception cref="ClientException">A problem has occurred.</exception>
    public void DownloadDocument(string remote_filename) {
      // The btq stream is cleared while EnsureLibrary runs and restored in finally, as in
      // SetHeader.
      InputStream savedStream = base.btq;
      base.btq = null;
      try {
        EnsureLibrary();
      }
      finally {
        base.btq = savedStream;
      }

      // A download needs either a local file name or a btq output stream, and an empty remote name
      // throws 908.
      if (localFileName.q() == 0 && base.btq == null){
        throw new ClientException(908, "The local filename you provided is invalid.");
      }

      if (remote_filename.Length == 0){
        throw new ClientException(908, "The remote filename you provided is invalid.");
      }

      base.GetUserName();

      PQ(1);
      SetAgentString(base.GetUserName());
      base.SetHeader(GetPassword());

      EnsureFormBasedCookies();
      EnsureSpOnlineCookies();

      PathBuilder headers = new PathBuilder();
      PathBuilder originalheaders = new PathBuilder();

      // The current headers are saved here so the finally block can put them back after a Range
      // header is added for this request.
      originalheaders.e(Fm());

      bool resume = false;
      // Example: with fileOffset 1024, the headers gain "Range: bytes=1024-\r\n". A CRLF is placed
      // before it when the existing headers do not end with one.
      if (fileOffset > 0) {
        headers.e(Fm());
        if (headers.q() > 0 && !headers.ma("\r\n")){
          headers.a("\r\n");
        }
        headers.a("Range: bytes=");
        headers.R(fileOffset);
        headers.a("-\r\n");
        resume = true;
      }

      // Decryption starts if any one of passphrase, IV or key is set. With a btq stream, the
      // stream is wrapped in a CryptoStream using CreateDecryptor. Otherwise the data is fetched
      // into a temporary file that is decrypted after the transfer.
      if (encryptionPassphrase.q() > 0 || encryptionIv.q() > 0 || encryptionKey.q() > 0){
        if (base.btq != null){
          CipherTransformBase dec = CreateDecryptor();
          CryptoStream dstream = new CryptoStream(base.btq, dec);
          base.Be(dstream);
        }else{
          if (downloadTempFile.q() == 0){
            // A resumed encrypted download must continue the same temporary file, so throw 914
            // here instead of creating a new one.
            if (fileOffset > 0){
              throw new ClientException(914, "DownloadTempFile must be specified when resuming download of an encrypted file.");
            }
            this.ReadTempFileContents(downloadTempFile); // For resume support, reuse the previously generated tmp file
          }
          ((HeaderUtility)this).X(downloadTempFile.e());
        }
      } else if (base.btq != null){
        // Without encryption, the data goes to the btq stream if one is set, or else to the local
        // file.
        base.Be(base.btq);
      } else if (localFileName.q() > 0){
        ((HeaderUtility)this).X(GetLocalFileName());
      }

      // The default URL is SiteUrl plus the library URL, "/" and the remote name, without bracket
      // escaping. A set versionUrl replaces it.
      if (versionUrl.q() == 0){
        rpcBody.e(SiteUrl.e());
        rpcBody.dI(GetLibraryUrl());
        rpcBody.a("/");
        rpcBody.dI(remote_filename);
      }else{
        rpcBody.my(versionUrl);
      }

      PB(headers.e());
      ((RpcStreamingBase)this).a(resume);
      SetRequestUrl(rpcBody.e());

      // The finally block restores the saved headers and turns resume mode off even if the
      // transfer fails. The cryptostream is finalized unless brz is set, and the stream is
      // detached.
      try {
        Fm(1);
      }
      finally {
        PB(originalheaders.e());
        ((RpcStreamingBase)this).a(false);

        // A failure while finalizing the CryptoStream is reported as ClientException 2801.
        if (base.btq != null && base.btq is CryptoStream && !brz) {
          try {
            base.btq.xw();
          }
          catch (Exception ex) {
            throw new ClientException(2801, "Error during decryption.");
          }
        }
        base.Be((InputStream)null);
      }

      // versionUrl applies to one download only and is cleared after it.
      if (versionUrl.q() > 0) {
        versionUrl.a();
      }

      // For the temporary-file path, the encrypted data is decrypted into the local file by
      // TransformFile with encrypt false, and then the temporary file is deleted and its name
      // cleared.
      if (downloadTempFile.q() > 0) {
        TransformFile(downloadTempFile.e(), false);
        DeleteTempFile(downloadTempFile.e());
        downloadTempFile.a();
      }
    }

    /// <summary>
    /// An empty local name is accepted when a btn stream supplies the data. An empty remote name
    /// always throws 908.
    /// </summary>
    private void ValidateFileNames(string lf, string rf) {
      if (lf.Length == 0 && base.btn == null){
        throw new ClientException(908, "The local filename you provided is invalid.");
      }

      if (rf.Length == 0) {
        throw new ClientException(908, "The remote filename you provided is invalid.");
      }
    }

    /// <summary>
    /// Precondition for most operations: the site URL must validate and a library name must be set,
    /// or 904 is thrown. The library URL is resolved only while libraryUrl is empty, so later calls
    /// reuse the cached value.
    /// </summary>
    private void EnsureLibrary() {
      base.ValidateSiteUrl();
      if (libraryName.q() == 0) {
        throw new ClientException(904, "No Library has been specified.");
      }

      if (libraryUrl.q() == 0){
        ResolveLibraryName(libraryName.e(), libraryUrl);
        // When resolution finds nothing, the raw library name is used as the URL.
        if (libraryUrl.q() == 0){
          libraryUrl.e(libraryName.e());
        }
      }
    }

    public void SetLibraryName(string name){
      // The cached URL is cleared only when X(name, current) is nonzero, so setting the same name
      // again keeps the resolved URL.
      if (X(name, libraryName.e()) != 0){
        libraryUrl.a();
        libraryName.e(name);
      }
    }

    public void MoveDocument(string remote_document_name, string remote_folder, string new_remote_name){
      // Passes true for do_copy, so the request sent carries docopy=true.
      MoveOrCopyDocument(remote_document_name, remote_folder, new_remote_name, true);
    }

    /// <summary>
    /// Looks up a document ID through SOAP GetListItems, matching LinkFilename to the given file
    /// name. The name is XML-escaped with SecurityElement.Escape before it goes into the CAML
    /// query. It throws 909 when no ID is found.
    /// </summary>
    public string GetDocumentId(string filename){
      PathBuilder envelope = new PathBuilder();
      PathBuilder queryText = new PathBuilder();
      PathBuilder metaInfo = new PathBuilder();
      PathBuilder line = new PathBuilder();

      // documentId is cleared first so that an ID from an earlier call cannot satisfy the final
      // check.
      documentId.e("");
      queryText.e("<Query><Where><Eq><FieldRef Name='LinkFilename'/><Value Type='Text'>");
      queryText.a(SecurityElement.Escape(filename));
      queryText.a("</Value></Eq></Where></Query>");

      base.ResetSession();
      BuildSoapRequest("GetListItems", envelope);
      AddEscapedField("listName", GetResponse());
      AddField("query", queryText.e());
      base.Login(ListsServicePath.e());

      envelope.a("/listitems/rs:data");
      // Rows are read only when ItemCount is not "0", and then only the first z:row is used.
      if (X(DecodeValue("ItemCount"), "0") != 0) {
        envelope.a("/z:row");
        base.L(envelope.e());
        // The ID is taken from the first ows_MetaInfo line marked "_dlc_DocId:". Without MetaInfo,
        // the second comma-separated field of ows__dlc_DocIdUrl is used.
        metaInfo.e(DecodeValue("ows_MetaInfo"));
        if (metaInfo.q() > 0) {
          CsvReader metaReader = new CsvReader();
          metaReader.L(metaInfo.e(), "\r\n");
          while (metaReader.P())
          {
            line.e(metaReader.v());
            if (line.mP("_dlc_DocId:"))
            {
              line.X(14);
              documentId.my(line);
              break; // found it, do not continue
            }
          }
        }else{
          metaInfo.e(DecodeValue("ows__dlc_DocIdUrl"));
          if (metaInfo.q() > 0) {
            CsvReader idReader = new CsvReader();
            int index = 0;
            idReader.L(metaInfo.e(), ",");
            while (idReader.P()){
              line.e(idReader.v());
              // The first comma field is skipped and the second one is taken as the ID.
              if (index > 0) {
                line.I();
                documentId.my(line);
                break; // found it, do not continue
              }
              index++;
            }
          }
        }
      }

      if (documentId.q() == 0){
        throw new ClientException(909, "Cannot retrieve the Document ID. Please make sure the Document ID Service has been properly configured.");
      }

      string result = documentId.e();
      return result;
    }

    /// <summary>
    /// Fetches the version history of a library file through the Versions SOAP service. It fills
    /// versions with one ListSummary per result and reports each one through NotifyVersionInfo.
    /// </summary>
    public void GetVersions(string filename){
      PathBuilder envelope = new PathBuilder();
      PathBuilder fileUrl = new PathBuilder();
      PathBuilder resultPath = new PathBuilder();

      EnsureLibrary();
      versions.Clear();

      base.ResetSession();
      BuildSoapRequest("GetVersions", envelope);
      // The file URL is the library URL with a "/" added only when it does not already end with
      // one, followed by the file name.
      fileUrl.e(GetLibraryUrl());
      if (!fileUrl.ma("/")){
        fileUrl.a("/");
      }
      fileUrl.dI(filename);
      AddEscapedField("fileName", fileUrl.e());
      base.Login(base.VersionsServicePath.e());
      envelope.a("/results");
      base.L(envelope.e());

      int count = ((ClientBase)this).h() - 3;

      // Results are addressed one-based, so the first pass reads "/results/result[1]".
      for (int i = 0; i < count; i++) {
        ListSummary version = new ListSummary();
        resultPath.e(envelope.e());
        resultPath.a("/result[");
        resultPath.I(i + 1);
        resultPath.a("]");
        base.L(resultPath.e());
        // The response fields are stored in ListSummary setters whose names do not match them:
        // version goes to ListUrl, url to ListViewUrl, createdBy to ListTitle, comments to ListId,
        // created to ListDescription and size to ItemIndex.
        version.SetListUrl(DecodeValue("version"));
        version.SetListViewUrl(DecodeValue("url"));
        version.SetListTitle(DecodeValue("createdBy"));
        version.SetListId(DecodeValue("comments"));
        version.SetListDescription(DecodeValue("created"));
        version.SetItemIndex(((IResponseReader)this).L(DecodeValue("size")));
        versions.Add(version);
        // The arguments are passed in the order ListId, ListTitle, ListDescription, ItemIndex,
        // ListViewUrl, ListUrl, so comments arrive as docid and version as comments.
        NotifyVersionInfo(version.GetListId(), version.GetListTitle(), version.GetListDescription(), version.GetItemIndex(), version.GetListViewUrl(), version.GetListUrl());
      }
      ((IResponseReader)this).a();
    }

    /// <summary>
    /// Gets metainfo about the document
    /// </summary>
    /// <param name="remote_document_name">Remote document name</param>
    /// <exception cref="ClientException">A problem has occurred.</exception>
    public void GetDocsMetaInfo(string remote_document_name){
      // Sends a getDocsMetaInfo RPC. Its url_list holds only the bracket-escaped name, without the
      // library URL prefix that the other RPCs add. An empty name throws 908.
      EnsureLibrary();
      PathBuilder escapedName = new PathBuilder();

      if (((IResponseReader)this).h(remote_document_name) == 0){
        throw new ClientException(908, "The document name you provided is invalid.");
      }

      EscapeBrackets(remote_document_name, escapedName);

      rpcBody.e("method=getDocsMetaInfo:");
      rpcBody.a("&url_list=[");
      rpcBody.a(escapedName.e());
      rpcBody.a("]");
      rpcBody.a("&listHiddenDocs=true&listLinkInfo=true");
      rpcBody.a("\n");

      rpcRequest.e(rpcBody.e());
      SendRpcRequest(rpcRequest, rpcResponse);

      CheckRpcResponse(rpcResponse.e());
    }

    /// <summary>
    /// Sends a "get document" RPC for the library-relative path with get_option=none. An empty name
    /// throws 908, and the reply stays in rpcResponse without being passed through
    /// CheckRpcResponse.
    /// </summary>
    public void GetDocument(string remote_document_name) {
      EnsureLibrary();
      PathBuilder escapedName = new PathBuilder();

      if (((IResponseReader)this).h(remote_document_name) == 0) {
        throw new ClientException(908, "The document name you provided is invalid.");
      }

      EscapeBrackets(remote_document_name, escapedName);

      rpcBody.e("method=get document:");
      rpcBody.a("&service_name=/");
      rpcBody.a("&document_name=");
      rpcBody.dI(GetLibraryUrl());
      rpcBody.a("/");
      rpcBody.dI(escapedName.e());
      rpcBody.a("&get_option=none");
      rpcBody.a("\n");

      rpcRequest.e(rpcBody.e());
      SendRpcRequest(rpcRequest, rpcResponse);
    }

    /// <summary>
    /// Sends a "move document" RPC from the library path to a new path, with findbacklinks renaming
    /// and docopy set from do_copy. An empty source or new name throws 908.
    /// </summary>
    private void MoveOrCopyDocument(string remote_document_name, string remote_folder, string new_remote_name, bool do_copy){
      EnsureLibrary();
      PathBuilder oldUrl = new PathBuilder();
      PathBuilder newUrl = new PathBuilder();
      PathBuilder escapedName = new PathBuilder();
      PathBuilder escapedNewName = new PathBuilder();

      if(((IResponseReader)this).h(remote_document_name) == 0) {
        throw new ClientException(908, "The document name you provided is invalid.");
      }

      if(((IResponseReader)this).h(new_remote_name) == 0) {
        throw new ClientException(908, "The new document name you provided is invalid.");
      }

      EscapeBrackets(remote_document_name, escapedName);
      oldUrl.e(GetLibraryUrl());
      oldUrl.a("/");
      oldUrl.dI(escapedName.e());

      // Target folder: the library URL when none is given, the folder as given when
      // resolveLibraryNames is false, or else the folder resolved the same way as a library name.
      if(remote_folder == null || remote_folder.Length == 0){
        newUrl.e(GetLibraryUrl());
      } else if(!resolveLibraryNames){
        newUrl.e(remote_folder);
      } else{
        PathBuilder resolvedFolder = new PathBuilder();
        ResolveLibraryName(remote_folder, resolvedFolder);
        newUrl.e(resolvedFolder.e());
      }
      EscapeBrackets(new_remote_name, escapedNewName);
      newUrl.a("/");
      newUrl.dI(escapedNewName.e());

      rpcBody.e("method=move+document%3a5%2e0%2e2%2e6738&service_name=&oldUrl=");
      rpcBody.a(oldUrl.e());
      rpcBody.a("&newUrl=");
      rpcBody.a(newUrl.e());
      rpcBody.a("&url_list=[]&rename_option=findbacklinks&docopy=");
      rpcBody.a(do_copy ? "true" : "false");
      rpcBody.a("\n");

      rpcRequest.e(rpcBody.e());
      SendRpcRequest(rpcRequest, rpcResponse);
      CheckRpcResponse(rpcResponse.e());
    }

    /// <summary>
    /// Maps a library title or folder name to its URL folder. Only the part before the first "/" is
    /// matched, and the rest of the path is appended afterwards unchanged.
    /// </summary>
    private void ResolveLibraryName(string original, PathBuilder resolved_value){
      if (resolveLibraryNames){
        PathBuilder loutermost_element = new PathBuilder();
        PathBuilder lbackup_element = new PathBuilder();
        PathBuilder lvalue = new PathBuilder();
        PathBuilder lmatcher = new PathBuilder();
        PathBuilder loriginal = new PathBuilder();
        PathBuilder lrest_of_url = new PathBuilder();

        loriginal.e(original);
        // For "Docs/Sub/file", only "Docs" is matched against the list collection, and "/Sub/file"
        // is appended to the result.
        int ldirsep = loriginal.mI("/");
        if (ldirsep != -1){
          lrest_of_url.e(original);
          loriginal.n(0, ldirsep);
          lrest_of_url.X(ldirsep);
        }

        // One SOAP GetListCollection call is made, and then each list is examined through a
        // one-based "/Lists/[n]" path.
        base.ResetSession();
        BuildSoapRequest("GetListCollection", loutermost_element);
        base.Login(ListsServicePath.e());
        lbackup_element.e(loutermost_element.e());

        lbackup_element.a("/Lists");
        base.L(lbackup_element.e());

        int llist_count = ((ClientBase)this).h();

        for (int index = 0; index < llist_count; index++){
          lbackup_element.e(loutermost_element.e());
          lbackup_element.a("/Lists/[");
          lbackup_element.I(index + 1);
          lbackup_element.a("]");

          base.L(lbackup_element.e());
          lmatcher.e(DecodeValue("DefaultViewUrl"));
          lvalue.e(DecodeValue("Title"));

          // A list counts as a candidate only if its DefaultViewUrl contains "/Forms/". It matches
          // when its Title or the derived folder name satisfies W against the first segment.
          if (lmatcher.mI("/Forms/") > 0){
            lmatcher.n(0, lmatcher.mR("/Forms/"));
            lmatcher.X(lmatcher.mR("/") + 1);
          }else{
            lmatcher.a();
          }
          // The first matching list wins. When none matches, resolved_value keeps what it held,
          // which callers start out empty.
          if (lmatcher.q() > 0 && (lvalue.W(loriginal.e()) || lmatcher.W(loriginal.e()))){
            resolved_value.e(lmatcher.e());
            break;
          }
        }

        if (lrest_of_url.q() > 0){
          resolved_value.a(lrest_of_url.e());
        }
      } else{
        // Without resolution, the name is copied keeping only characters whose code lies in 1 to
        // 0x80. Every other character is dropped.
        PathBuilder cresolved_valuew = new PathBuilder();

        resolved_value.a();
        cresolved_valuew.e(original);
        int index = 0;
        while (index < cresolved_valuew.q()){
          char lch = cresolved_valuew.mO(index);
          if (lch > '\x0000' && lch <= '\x0080'){
            resolved_value.C(lch);
          }
          index++;
        }
      }
    }

    private void TransformFile(string local_filename, bool encrypt){
      TransformFile(local_filename, encrypt, (InputStream)null);
    }

    /// <summary>
    /// Encrypts or decrypts through a DocumentUploadRequest. In the encrypt branches the source is
    /// either source_stream or the local file, and the output goes to local_filename. The decrypt
    /// branch swaps the two names passed to lmr.R and lmr.e.
    /// </summary>
    private void TransformFile(string local_filename, bool encrypt, InputStream source_stream) {
      DocumentUploadRequest lmr = new DocumentUploadRequest(null, ((IResponseReader)this).V);

      if (encrypt) {
        if (source_stream != null){
          lmr.KG(brz);
          lmr.KD(source_stream);
          lmr.e(local_filename);
        } else{
          lmr.R(GetLocalFileName());
          lmr.e(local_filename);
        }
      }else {
        lmr.v(true);
        lmr.R(local_filename);
        lmr.e(GetLocalFileName());
      }
 
      // The algorithm comes from GetAuthMode, which returns encryptionMethod.
      lmr.L(GetAuthMode());
      // A passphrase, when set, is used and any key or IV is ignored. Otherwise both are converted
      // through EncodeBytes first.
      if (encryptionPassphrase.q() > 0){
        lmr.Kb(GetEncryptionPassphrase());
      } else {
        PathBuilder loutKey = new PathBuilder();

        PathBuilder loutIV = new PathBuilder();

        EncodeBytes(encryptionKey.n(), loutKey);
        EncodeBytes(encryptionIv.n(), loutIV);

        lmr.b(loutKey.n());
        lmr.L(loutIV.n());
      }

      if (encrypt){
        ((MultipartRequestBase)lmr).n();
      }
      else{
        lmr.s();
      }

      lmr.v(false);
    }

    /// <summary>
    /// Null or empty paths are ignored. Any exception from opening or removing the file is caught
    /// and discarded, so cleanup does not throw to the caller.
    /// </summary>
    public void DeleteTempFile(string path){
      if (path == null || path.Length == 0) {
        return;
      }
      try {
        FileStream2 file = new FileStream2(path);
        file.R();
      }
      catch (System.Exception e) {
      }
    }

    /// <summary>
    /// Converts the raw bytes through a CipherTask set up with s(false) and a(8), writing the
    /// result into encoded. It returns 0 on every path, and callers ignore the value.
    /// </summary>
    private int EncodeBytes(byte[] source, PathBuilder encoded) {
      int lretval = 0;

      CipherTask encoder = new CipherTask(null, new Object());

      encoder.s(false);
      encoder.b(source);

      encoder.a(8);

      try {
        encoder.T();
      }
      catch (ClientException e) {
        encoded.y(IResponseReader.r);
      }

      encoded.y(encoder.y());

      return lretval;
    }

    /// <summary>
    /// Getter and setter in one. For each known name, the current value is returned when
    /// property.L() is true, and otherwise the field is updated and "" is returned. Unknown names
    /// go to the base class.
    /// </summary>
    protected internal override string GetProperty(CookieHeader property) {
      if (property.n("RowLimit")) {
        if (property.L()) {
          return rowLimit.e();
        }
        rowLimit.e(property.G());

      }else if (property.n("RawEntry")) {
        if (property.L()) {
          return rawEntry.e();
        }
        rawEntry.e(property.G());

      }else if (property.n("Subfolder")){
        if (property.L()) {
          return subfolder.e();
        }
        subfolder.e(property.G());

      }else if (property.n("DocMetaInfo")){
        if (property.L()){
          return docMetaInfo.e();
        }
        docMetaInfo.e(property.G());

      }else if (property.n("DocComment")){
        if (property.L()){
          return docComment.e();
        }
        docComment.e(property.G());

      }else if (property.n("PagingId")){
        if (property.L()){
          return pagingId.e();
        }
        AppendPagingId(property.G());

      }else if (property.n("Scope")){
        if (property.L()){
          return this.scope.e();
        }
        this.scope.e(property.G());

      }else if (property.n("VersionURL")){
        if (property.L()){
          return versionUrl.e();
        }
        // VersionURL is stored from property.q(), while most other text properties use
        // property.G().
        versionUrl.e(property.q());

      }else if (property.n("ResolveLibraryNames")){
        if (property.L()){
          return resolveLibraryNames.ToString();
        }
        resolveLibraryNames = property.D();

      }else if (property.n("LibraryName")){
        // Reading LibraryName runs EnsureLibrary and returns the resolved URL, not the name that
        // was set, so it can throw 904 or trigger a SOAP lookup.
        if (property.L()){
          EnsureLibrary();
          return libraryUrl.e();
        }
        // Setting LibraryName stores the name, and its URL is resolved on first use.
        SetLibraryName(property.q());

      }else if (property.n("ViewId")){
        if (property.L()){
          return viewId.e();
        }
        viewId.e(property.G());

      }else if (property.n("UseSOAP")){
        if (property.L()){
          return this.useSoap.ToString();
        }
        this.useSoap = property.D();

      }else if (property.n("CheckInType")){
        if (property.L()){
          return checkInType.ToString();
        }
        checkInType = property.X();
 
      }else if (property.n("CheckOutToLocal")){
        if (property.L()){
          return checkOutToLocal.ToString();
        }
        checkOutToLocal = property.D();
      
      }else if (property.n("LastModified")){
        if (property.L()){
          return lastModified.e() ?? "";
        }
        lastModified.e(property.q());

      }else if (property.n("StoreDocumentList")){
        if (property.L()){
          return storeDocumentList.ToString();
        }
        storeDocumentList = property.D();
 
      }else if (property.n("DocumentCount")){
        // DocumentCount, RPCStatusCode and the Document* entries below only return values; writing
        // them changes nothing and returns "".
        if (property.L()){
          return this.documentFileNames.D().ToString();
        }
      
      }else if(property.n("DocumentIndex")){
        if (property.L()){
          return documentIndex.ToString();
        }
        // The index is stored without a range check. DocumentFieldCount falls back to "0" and
        // DocumentFieldName to "" when no table exists at that index.
        int ldex = property.X();
        documentIndex = ldex;
 
      }else if (property.n("DocumentFileName")){
        // The Document* getters take the index from property.b() and return "" when it is outside
        // their list.
        if (property.L()){
          int ldex = property.b();
          if (ldex < 0 || ldex >= documentFileNames.D()) {
            return "";
          }
          return documentFileNames.q(ldex);
        }
      
      }else if (property.n("DocumentFileReference")){
        if (property.L()){
          int ldex = property.b();
          if (ldex < 0 || ldex >= documentFileRefs.D()) {
            return "";
          }
          return documentFileRefs.q(ldex);
        }
      
      }else if (property.n("DocumentCreated")){
        if (property.L()){
          int ldex = property.b();
          if (ldex < 0 || ldex >= this.documentCreated.D()) {
            return "";
          }
          return this.documentCreated.q(ldex);
        }
      
      }else if (property.n("DocumentModified")){
        if (property.L()){
          int ldex = property.b();
          if (ldex < 0 || ldex >= this.documentModified.D()) {
            return "";
          }
          return this.documentModified.q(ldex);
        }
      
      }else if (property.n("DocumentAuthor")){
        if (property.L()){
          int ldex = property.b();
          if (ldex < 0 || ldex >= this.documentAuthors.D()) {
            return "";
          }
          return this.documentAuthors.q(ldex);
        }
      
      }else if (property.n("DocumentCheckedOutBy")){
        if (property.L()){
          int ldex = property.b();
          if (ldex < 0 || ldex >= documentCheckedOutBy.D()) {
            return "";
          }
          return documentCheckedOutBy.q(ldex);
        }
      
      }else if (property.n("DocumentSourceControlVersion")){
        if (property.L()){
          int ldex = property.b();
          if (ldex < 0 || ldex >= this.documentVersions.D()) {
            return "";
          }
          return this.documentVersions.q(ldex);
        }
      
      }else if (property.n("DocumentIsFolder")){
        if (property.L()){
          int ldex = property.b();
          if (ldex < 0 || ldex >= this.documentIsFolder.D()) {
            return "";
          }
          return this.documentIsFolder.q(ldex);
        }
      
      }else if (property.n("IncludeOrderById")){
        if (property.L()){
          return includeOrderById.ToString();
        }
        includeOrderById = property.D();

      } else if (property.n("DocumentFieldCount")){
        if (property.L()){
          if (documentIndex < 0){
            return this.documentFieldTable.GetLeftCount().ToString();
          }
          if (documentFields.C() > documentIndex){
            return ((DualStringTable)documentFields.L(documentIndex)).GetLeftCount().ToString();
          }
          return "0";
        }
      
      } else if (property.n("DocumentFieldName")){
        if (property.L()){
          if (documentIndex < 0){
            return this.documentFieldTable.GetLeftItem(property.b());
          }
          if (documentFields.C() > documentIndex){
            DualStringTable table = (DualStringTable)documentFields.L(documentIndex);
            return table.GetLeftItem(property.b());
          }
          return "";
        }
      
      } else if (property.n("DocumentFieldValue")){
        // This branch returns a value on every call, with no property.L() check. It picks
        // documentFieldTable or the documentFields entry by documentIndex.
        if (documentIndex < 0){
          return this.documentFieldTable.GetRightItem(property.b());
        }
        if (documentFields.C() > documentIndex){
          DualStringTable table = (DualStringTable)documentFields.L(documentIndex);
          return table.GetRightItem(property.b());
        }
        return "";
        
      } else if (property.n("Query")){
        if (property.L()){
          return query.e();
        }
        query.e(property.q());

      } else if (property.n("EncryptionKey")){
        if (property.L()){
          return GetRequest();
        }
        Login(property.q());

      }else if (property.n("EncryptionIV")){
        if (property.L()){
          return IsLogging();
        }
        SetEncryptionIv(property.q());

      }else if (property.n("TempPath")){
        if (property.L()){
          return GetTempPath();
        }
        SetUserName(property.q());

      }else if (property.n("RPCStatusCode")){
        if (property.L()){
          return rpcStatusCode.ToString();
        }

      }else if (property.n("DownloadTempFile")){
        if (property.L()){
          return downloadTempFile.e();
        }
        downloadTempFile.e(property.q());

      }else if (property.n("GetDocsMetaInfo")){
        // Writing GetDocsMetaInfo or GetDocument runs that RPC with the written value as the
        // document name, while reading them returns "".
        if (property.L()){
          return "";
        }
        this.GetDocsMetaInfo(property.q());

      }else if (property.n("GetDocument")){
        if (property.L()){
          return "";
        }
        this.GetDocument(property.q());

      } else if (property.n("IncludeFieldsWithViewId")){
        if (property.L()){
          return includeFieldsWithViewId.ToString();
        }
        includeFieldsWithViewId = property.D();

      } else{
        return base.GetProperty(property);
      }
      // Setters and read-only names that were written end up here and return an empty string.
      return "";
    }

    /// <summary>
    /// Each event override calls the base handler first and then forwards to the listener when one
    /// was given to the constructor.
    /// </summary>
    public override void OnMessage(int column, string message){
      base.OnMessage(column, message);
      if (listener != null){
        listener.mB(column, message);
      }
    }

    public override void OnWarning(int column, string message){
      base.OnWarning(column, message);
      if (listener != null){
        listener.mf(column, message);
      }
    }

    public override void OnProgressChanged(int column){
      base.OnProgressChanged(column);
      if (listener != null){
        listener.JN(column);
      }
    }

    public override void OnErrorMessage(int column, string message){
      base.OnErrorMessage(column, message);
      if (listener != null){
        listener.mA(column, message);
      }
    }

    public override void OnStepChanged(int column){
      base.OnStepChanged(column);
      if (listener != null){
        listener.Jg(column);
      }
    }

    /// <summary>
    /// The block length comes from btr[column].b(offset) before the call goes on to
    /// OnBlockReceived, so the listener sees both paths through one handler.
    /// </summary>
    public override void OnBlockRead(int column, long offset, byte[] buf) {
      OnBlockReceived(column, offset, btr[column].b(offset), buf);
    }
    
    public override void OnBlockReceived(int column, long offset, int length, byte[] buf) {
      base.OnBlockReceived(column, offset, length, buf);
      if (listener != null){
        listener.o(column, offset, length, buf);
      }
    }

    public override void OnFileNameReceived(string status) {
      base.OnFileNameReceived(status);
      if (listener != null) {
        ((IDownloadEvents)listener).E(status);
      }
    }

    public override void OnDocumentInfoReceived(byte[] bytes, string hdr_mimetype,
      string hdr_content_location, string hdr_via, bool[] is_chunked) {
      base.OnDocumentInfoReceived(bytes, hdr_mimetype, hdr_content_location, hdr_via, is_chunked);
      if (listener != null) {
       ((IDownloadEvents)listener).E(bytes, hdr_mimetype, hdr_content_location, hdr_via, is_chunked);
      }
    }

    /// <summary>
    /// Forwards one version entry to the listener. Without a listener it does nothing.
    /// </summary>
    public void NotifyVersionInfo(string docid, string servername, string documentpath,
      long size, string editor, string comments)
    {
      if (listener != null) {
        listener.A(docid, servername, documentpath, size, editor, comments);
      }
    }

    /// <summary>
    /// Opens the file named by tempPath, and the text from file.s() becomes the temporary file name
    /// written into tempfile. An empty tempPath is not checked here.
    /// </summary>
    public void ReadTempFileContents(PathBuilder tempfile){
      FileStream2 file = FileStream2.W(tempPath.e());
      string tmpfile = file.s();
      file.R();
      tempfile.e(tmpfile);
    }

    /// <summary>
    /// Produces key and IV bytes. If both key and IV are set, they are converted with EncodeBytes.
    /// Otherwise KeyMaterialGenerator derives them from the passphrase, with buffer sizes chosen by
    /// encryptionMethod.
    /// </summary>
    private void GetKeyAndIv(PathBuilder keychar, PathBuilder ivchar){
      KeyMaterialGenerator rm = new KeyMaterialGenerator();
      byte[] key = null;
      byte[] iv = null;

      if (encryptionKey.q() > 0 && encryptionIv.q() > 0){
        EncodeBytes(encryptionKey.n(), keychar);
        EncodeBytes(encryptionIv.n(), ivchar);
      }else{
        rm.v(encryptionPassphrase.e());
        // Key and IV lengths in bytes: method 0 is 32 and 16, 1 is 56 and 8, 2 is 16 and 8, 3 is 8
        // and 8, 4, 5 and 7 are 16 and 8, 6 is 128 and 0, 8 is 24 and 8, and 9 is 32 and 16.
        if (this.encryptionMethod == 0){
          key = new byte[32];
          iv = new byte[16];
        }else if(this.encryptionMethod == 1){
          key = new byte[56];
          iv = new byte[8];
        }else if(this.encryptionMethod == 2){
          key = new byte[16];
          iv = new byte[8];
        }else if(this.encryptionMethod == 3){
          key = new byte[8];
          iv = new byte[8];
        }else if(this.encryptionMethod == 4){
          key = new byte[16];
          iv = new byte[8];
        }else if(this.encryptionMethod == 5){
          key = new byte[16];
          iv = new byte[8];
        }else if(this.encryptionMethod == 6){
          key = new byte[128];
          iv = new byte[0];
        }else if(this.encryptionMethod == 7){
          key = new byte[16];
          iv = new byte[8];
        }else if(this.encryptionMethod == 8){
          key = new byte[24];
          iv = new byte[8];
        }else if(this.encryptionMethod == 9){
          key = new byte[32];
          iv = new byte[16];
        }
        // A method outside 0 to 9 leaves key and iv null. Any exception during derivation,
        // including that case, becomes ClientException 2801.
        try{
          rm.S(10, key, iv, false);
          keychar.y(key);
          ivchar.y(iv);
        } catch (System.Exception ex){
          throw new ClientException(2801, "Error when get key and iv.");
        }
      }
    }

    /// <summary>
    /// Builds the decryptor for DownloadDocument. The cipher class follows encryptionMethod, every
    /// case uses CBC mode with PKCS7 padding, and method 7 passes an extra argument of 64.
    /// </summary>
    private CipherTransformBase CreateDecryptor() {
      PathBuilder lkeychar = new PathBuilder();
      PathBuilder livchar = new PathBuilder();

      GetKeyAndIv(lkeychar, livchar);

      CipherTransformBase decriptor;
      if (encryptionMethod == 0) {
        decriptor = new Aes256Cipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7);
      } else if(encryptionMethod == 1) {
        decriptor = new TripleDesCipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7);
      } else if(encryptionMethod == 2) {
        decriptor = new DesCipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7);
      } else if(encryptionMethod == 3) {
        decriptor = new Rc2Cipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7);
      } else if(encryptionMethod == 4) {
        decriptor = new RijndaelCipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7);
      } else if(encryptionMethod == 5) {
        decriptor = new Aes128Cipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7);
      } else if(encryptionMethod == 6) {
        decriptor = new BlowfishCipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7);
      } else if(encryptionMethod == 7) {
        decriptor = new SkipjackCipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7, 64);
      } else if(encryptionMethod == 8) {
        decriptor = new TwofishCipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7);
      } else if(encryptionMethod == 9) {
        decriptor = new IdeaCipher(lkeychar.n(), livchar.n(), CipherMode.CBC, PaddingMode.PKCS7);
      } else {
        // Values outside 0 to 9 throw 2801 here, after GetKeyAndIv has already run.
        throw new ClientException(2801, "Error when get decryptor.");
      }

      return decriptor;
    }
  }
}

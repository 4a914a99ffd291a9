/*
 * Talks to an OData service. Each public operation reads its settings from the OperationContext
 * inputs and builds a URL (mostly through T). It then adds headers derived from Format,
 * ODataVersion and UseIdUrl, and sends everything through SendRequest, which signs, sends and maps
 * errors. Responses go to reader objects that publish rows, or the operation writes outputs such
 * as id, etag, count or error_message straight into the context. ServiceRoot, Format, Charset,
 * ODataVersion, Properties and the cached metadata live on the instance and carry from one call to
 * the next. Set SetODataVersion and SetFormat before the request methods, because header values
 * and URL syntax ($links or $ref, $inlinecount or $count) depend on them.
 */
using System;
using System.Xml.XPath;
using System.Text.RegularExpressions;
using System.Collections.Generic;
using System.Data.Common;
using System.Globalization;
using System.Security.Cryptography.X509Certificates;
using System.Net;
using System.Windows.Forms;
using System.Transactions;
using System.Management;
using System.Collections.ObjectModel;
using System.Security;

namespace ceo190K {
            internal class ODataService
            {
                /// <summary>
                /// Every request method reads its inputs from Context and writes its outputs back
                /// into it. The parameterless constructor leaves Context null, so it must be
                /// assigned before any operation runs.
                /// </summary>
                protected internal OperationContext Context;
                /// <summary>
                /// Keyed by property name and filled by A from the propertyname, propertyvalue and
                /// propertytype inputs. A dotted name becomes a nested entry in its parent's T
                /// table. A only adds or replaces entries, so values from earlier calls on the same
                /// instance stay in the table.
                /// </summary>
                protected internal TypedHashtable<string, ODataColumn> Properties = new TypedHashtable<string, ODataColumn>();
                /// <summary>
                /// Handed to the response stream handler in SendRequest. SetCharset replaces it
                /// only when a non-empty charset input is given, so the last non-empty value
                /// persists across calls.
                /// </summary>
                protected internal string Charset = "utf-8";
                /// <summary>
                /// Empty means the url input is used instead. Get and ReadServiceDocument may fill
                /// it in, and later Insert, Batch and T calls then build on that root.
                /// </summary>
                protected internal string ServiceRoot = "";
                /// <summary>
                /// The rest of the class compares this with the exact strings "ATOM", "XML" and
                /// "JSON". Any other value, including lower case, matches none of those branches.
                /// </summary>
                protected internal string Format = "";
                protected internal string DateFormat = "yyyy-MM-dd";
                protected internal string DateTimeFormat = "yyyy-MM-dd'T'HH:mm:ss"; //Edm.DateTime date time format
                protected internal string DateTimeOffsetFormat = "yyyy-MM-dd'T'HH:mm:ss.fffzzz"; //Edm.DateTimeOffset date time format with milliseconds and Offset
                /// <summary>
                /// Null means no conversion. It is passed unchanged to the payload builder in
                /// Insert and Q.
                /// </summary>
                protected internal string ConvertToTimezone = null;
                /// <summary>
                /// -1 stands for "auto". Thresholds of 2, 3 and 4 elsewhere choose the version
                /// headers, PATCH versus MERGE, $links versus $ref and $inlinecount versus
                /// $count=true.
                /// </summary>
                protected internal double ODataVersion = -1;
                protected internal ServiceDateTime DateTimes = new ServiceDateTime();
                /// <summary>
                /// When true, AddAcceptHeader adds odata.metadata=full (version 4 and up) or
                /// odata=verbose (below 4) to a JSON accept header.
                /// </summary>
                protected internal bool UseIdUrl = false;
                /// <summary>
                /// Filled only when LoadMetadata fetches $metadata over HTTP. On the _metadatafile
                /// path it is left unchanged.
                /// </summary>
                private EdmModel metadata = null;
                private static byte[] utf8Bom = new byte[] {0xEF,0xBB,0xBF}; //Byte order mark UTF8
                public ODataService() {
                }
                /// <summary>
                /// Each format or flag input overrides its field default only when it is non-empty.
                /// Absent inputs leave the defaults declared above in place.
                /// </summary>
                public ODataService(OperationContext options) {
                    Context = options;
                    
                    //Use Custom Date Format if Specified
                    if (!AL.IsNullOrEmpty(Context.GetInput("DateTimeFormat"))) {
                        DateTimeFormat = Context.GetInput("DateTimeFormat");
                    }
                    if (!AL.IsNullOrEmpty(Context.GetInput("DateFormat"))) {
                        DateFormat = Context.GetInput("DateFormat");
                    }
                    if (!AL.IsNullOrEmpty(Context.GetInput("DateTimeOffsetFormat"))) {
                        DateTimeOffsetFormat = Context.GetInput("DateTimeOffsetFormat");
                    }
                    if (!AL.IsNullOrEmpty(Context.GetInput("ConvertToTimezone"))) {
                        ConvertToTimezone = Context.GetInput("ConvertToTimezone");
                    }
                    if (!AL.IsNullOrEmpty(Context.GetInput("useidurl"))) {
                        // The current value of UseIdUrl is passed as the fallback argument for the
                        // parse.
                        UseIdUrl = AL.ParseBool(Context.GetInput("useidurl"), UseIdUrl);
                    }
                }
                /// <summary>
                /// Reads entities or a count. For the modes search, id and entityhref, T builds the
                /// URL from ServiceRoot when it is set, or otherwise from the url argument. Any
                /// other mode sends the url argument exactly as given, after the http/https check.
                /// The HTTP method defaults to GET and is upper-cased. Only PUT sends postdata as
                /// the body, and verbs other than GET, POST and PUT are tunnelled as POST.
                /// </summary>
                public void Get(string url, string mode, string method) {
                    SetCharset(Context.GetInput("charset"));

                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());

                    if(AL.IsNullOrEmpty(method)) {
                        method = "GET";
                    }else{
                        method = method.ToUpper();
                    }

                    // The count input is read here and acted on at two later points: it decides
                    // whether an accept header is added, and whether the raw body is published as
                    // a count.
                    string count = Context.GetInput("count");

                    // For these modes T also adds every query option. For the other modes the
                    // caller must pass a complete URL.
                    if(mode.Equals("search") || mode.Equals("id") || mode.Equals("entityhref")) {
                        if(!AL.IsNullOrEmpty(ServiceRoot)) {
                            url = T(ServiceRoot,mode);
                        }else{
                            url = T(url,mode);
                        }
                    }else{
                        url = ValidateUrl(url);
                    }

                    ODataResponseReader reader = new ODataResponseReader(Context);
                    // baseurl is applied only after the URL has been built, so it affects
                    // ServiceRoot as it is stored for later calls, not this request.
                    if(AL.IsNullOrEmpty(ServiceRoot) && !AL.IsNullOrEmpty(Context.GetInput("baseurl"))) {
                        ServiceRoot = Context.GetInput("baseurl");
                    }
                    // Gives the stored root a trailing slash so that later string joins on
                    // ServiceRoot produce a path separator.
                    if(!ServiceRoot.EndsWith("/")) {
                        ServiceRoot = ServiceRoot = ServiceRoot + "/";
                    }

                    // Both flags here and the collection and navigation settings below configure
                    // the reader before the request, because it consumes the response while the
                    // response is being received.
                    if(mode.Equals("id")) {
                        reader.dgp = true;
                    }
                    if("Singleton".Equals(Context.GetInput("kind"))) {
                        reader.Y = true;
                    }
                    if(!AL.IsNullOrEmpty(Context.GetInput("collectionformat"))) {
                        reader.dgq = Context.GetInput("collectionformat").ToLower();
                    }
                    if(!AL.IsNullOrEmpty(Context.GetInput("pushOnNavigation"))) {
                        reader.f = Context.GetInput("pushOnNavigation");
                    }
                    // With count=countonly, T targets the /$count segment, which answers with
                    // plain text. That is why no format-specific accept header is sent in that
                    // case.
                    if(AL.IsNullOrEmpty(count) || !count.ToLower().Equals("countonly")) {
                        AddAcceptHeader(request);
                    }

                    AddVersionHeaders(request);

                    // Turns any "&apos;" in the URL back into a literal apostrophe. A filter
                    // written as Name eq &apos;A&apos; is sent as Name eq 'A'.
                    url = AL.Replace(url,"&apos;","'");

                    string postData = Context.GetInput("postdata");
                    if(AL.IsNullOrEmpty(postData)) {
                        postData = "";
                    }

                    SentRequest response = null;
                    // POST sends an empty body here, and only PUT carries postdata.
                    if(method.Equals("POST")) {
                        response = SendRequest(url,"",request,reader,method,false,mode);
                    }else if(method.Equals("GET")) {
                        response = SendRequest(url,"",request,reader,"GET",false,mode);
                    }else if(method.Equals("PUT")) {
                        response = SendRequest(url,postData,request,reader,"PUT",false,mode);
                    }else{
                        // For example, method "merge" becomes "MERGE" and is sent as a POST with
                        // the header x-http-method: MERGE.
                        request.SetHeader("x-http-method",method);
                        response = SendRequest(url,"",request,reader,"POST",false,mode);
                    }
                    // SendRequest fills g with the raw response bytes only when count is
                    // countonly. Otherwise the reader has already consumed the stream, and body is
                    // not read.
                    byte[] body = response.g;

                    if(!AL.IsNullOrEmpty(count) && count.ToLower().Equals("countonly")) {
                        int offset = 0;
                        // Skips a leading UTF-8 byte order mark. A five-byte body that starts with
                        // the mark gives offset 3, and only the last two bytes are decoded as the
                        // count text.
                        if(response.g.Length >= 3) {
                            if(body [ 0 ] == utf8Bom [ 0 ] && body [ 1 ] == utf8Bom [ 1 ] && body [ 2 ] == utf8Bom [ 2 ] ) {
                                offset = 3;
                            }
                        } 
                        // Publishes one positional output item whose only attribute is count.
                        Context.Output().SetPositional(true);
                        Context.Output().SetAttribute("count", AL.Utf8Text(body,offset,body.Length - offset));
                        Context.Publish();
                    }
                }
                /// <summary>
                /// Returns the model that the last HTTP metadata load cached, or null if none has
                /// been loaded or ClearMetadata was called.
                /// </summary>
                public virtual EdmModel Metadata() {
                    return metadata;
                }
                public virtual void ClearMetadata() {
                    metadata = null;
                }
                /// <summary>
                /// Forces Format to "XML", and that value stays on the instance for later calls.
                /// option is forwarded to the parser's SetIncludeEntityTypes. When _metadatafile is
                /// set, the parser reads that file and completes itself without any request.
                /// </summary>
                public void LoadMetadata(bool option) {
                    Format = "XML";
                    SetCharset(Context.GetInput("charset"));

                    ODataMetadataParser parser = new ODataMetadataParser(Context);
                    parser.SetODataVersion(ODataVersion.ToString());
                    parser.SetFormat(Format);
                    parser.SetIncludeEntityTypes(option);

                    if(!AL.IsNullOrEmpty(Context.GetInput("_metadatafile"))) {
                        parser.ac(Context.GetInput("_metadatafile"));
                        parser.CompleteMetadata();
                    }else{
                        string url = "";
                        // The URL source is tried in this order: _odataserviceurl, then
                        // ServiceRoot, then the url input. T appends $metadata and any
                        // customurlparams.
                        if(!AL.IsNullOrEmpty(Context.GetInput("_odataserviceurl"))) {
                            url = T(Context.GetInput("_odataserviceurl"),"metadata");
                        }else if(!AL.IsNullOrEmpty(ServiceRoot)) {
                            url = T(ServiceRoot,"metadata");
                        }else{
                            url = T(Context.GetInput("url"),"metadata");
                        }

                        HttpRequestSettings request = new HttpRequestSettings(Context.Input());
                        // Only version headers are added, not AddAcceptHeader.
                        AddVersionHeaders(request);

                        // Removes any "accept" entry that request.Cy holds from the inputs, so the
                        // $metadata request goes out without one.
                        if(request.Cy().Contains("accept")) {
                            request.Cy().Remove("accept");
                        }

                        SendRequest(url,"",request,parser,"GET",false,"");
                        // The model is captured before the parser's ClearMetadata call, and only
                        // after that does the parser complete.
                        metadata = parser.Metadata();
                        parser.ClearMetadata();
                        parser.CompleteMetadata();
                    }
                }
                /// <summary>
                /// Passes true as the parser option that ReadServiceDocument hands to
                /// TablesFeedReader.G.
                /// </summary>
                public void GetServiceDocument() {
                    this.ReadServiceDocument(true);
                }
                /// <summary>
                /// Fetches the service document with a TablesFeedReader and publishes its collected
                /// data as _odatatablefeeddata when the data is non-empty. With allowresourceurl
                /// set, it can retry against the parent path when the first URL turns out to be a
                /// resource rather than the service root.
                /// </summary>
                private void ReadServiceDocument(bool option) {
                    SetCharset(Context.GetInput("charset"));

                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());

                    string serviceUrl = "";
                    // Unlike the other sources, _odataserviceurl is used without the http/https
                    // check.
                    if(!AL.IsNullOrEmpty(Context.GetInput("_odataserviceurl"))) {
                        serviceUrl = Context.GetInput("_odataserviceurl");
                    }else if(!AL.IsNullOrEmpty(ServiceRoot)) {
                        serviceUrl = ValidateUrl(ServiceRoot);
                    }else{
                        serviceUrl = ValidateUrl(Context.GetInput("url"));
                    }

                    // On the first call this fixes ServiceRoot for the instance, so later searches
                    // and inserts build on the same root.
                    if(AL.IsNullOrEmpty(ServiceRoot)) {
                        ServiceRoot = serviceUrl;
                    }

                    if(Format.Equals("ATOM") || Format.Equals("XML")) {
                        request.SetHeader("accept","application/atom+xml,application/atomsvc+xml,application/xml");
                    }else if(Format.Equals("JSON")) {
                        request.Cy().Put("accept","application/json");
                    }

                    AddVersionHeaders(request);

                    bool allowResourceUrl = AL.ParseBool(Context.GetInput("allowresourceurl"), false);

                    TablesFeedReader parser = new TablesFeedReader(Context);
                    parser.G(option);
                    // The parser root always gets a trailing slash, and serviceUrl itself is left
                    // as it is.
                    parser.ServiceRoot = serviceUrl;

                    if(!parser.ServiceRoot.EndsWith("/")) {
                        parser.ServiceRoot = parser.ServiceRoot + "/";
                    }

                    // customurlparams is appended after the parser root was set, so the query
                    // string reaches only the request URL.
                    if(!AL.IsNullOrEmpty(Context.GetInput("customurlparams"))) {
                        serviceUrl = serviceUrl + "?" + Context.GetInput("customurlparams");
                    }
                    SendRequest(serviceUrl,"",request,parser,"GET",false,"");

                    bool isResource = false;
                    // When the parser's u check reports a resource URL, the URL is cut back to its
                    // last slash and sent again. For example, .../svc/Products becomes .../svc/,
                    // and on success that parent URL is published as _odataserviceurl.
                    if(allowResourceUrl) {
                        isResource = parser.u();
                        if(isResource) {
                            parser.Y(parser.I(),parser.Format);
                            parser.gM();
                            serviceUrl = StringHelpers.Substring(serviceUrl,0,serviceUrl.LastIndexOf('/') + 1);
                            // Any failure during the retry is swallowed. The method then goes on
                            // with what the parser gathered from the first request, and
                            // _odataserviceurl is not set.
                            try{
                                parser.ServiceRoot = serviceUrl;
                                if(!parser.ServiceRoot.EndsWith("/")) {
                                    parser.ServiceRoot = parser.ServiceRoot + "/";
                                }
                                parser.T();
                                SendRequest(serviceUrl,"",request,parser,"GET",false,"");
                                Context.SetOutput("_odataserviceurl",serviceUrl);
                            }catch(System.Exception) {}
                        }
                    }
                    parser.gM();
                    // Only a non-empty result is published, so an empty service document produces
                    // no output item.
                    if(parser.o().Length > 0) {
                        Context.SetOutput("_odatatablefeeddata",parser.o());
                        Context.Publish();
                    }
                }
                /// <summary>
                /// Creates an entity. Format defaults to "XML" and the method to POST, and the URL
                /// is the root joined with the escaped entityset plus any customurlparams. When
                /// postdata is empty, the body is generated from Properties. Afterwards the etag
                /// response header and, for 204 responses, the odata-entityid header are copied to
                /// the output.
                /// </summary>
                public void Insert(string method) {
                    SetCharset(Context.GetInput("charset"));
                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());
                    if(Format.Equals("")) {
                        Format = "XML";
                    }
                    if(AL.IsNullOrEmpty(method)) {
                        method = "POST";
                    }else{
                        method = method.ToUpper();
                    }
                    string url = "";
                    if(!AL.IsNullOrEmpty(ServiceRoot)) {
                        url = T(ServiceRoot,"insert");
                    }else{
                        url = T(Context.GetInput("url"),"insert");
                    }
                    // Done before any other headers are set, and only has an effect for the URL
                    // pattern that AddRequestDigest recognises.
                    this.AddRequestDigest(request,url);

                    // Must run before the body is generated, because the payload builder reads
                    // Properties.
                    this.A();

                    string postData = Context.GetInput("postdata");
                    // Only null is replaced here. An empty postdata still leads to the generated
                    // body below.
                    if(postData == null) {
                        postData = "";
                    }

                    AddAcceptHeader(request);
                    AddVersionHeaders(request);

                    string link = GetLink(Context);
                    if(Format.Equals("ATOM") || Format.Equals("XML")) {
                        request.SetContentType("application/atom+xml");
                    }else{
                        request.SetContentType("application/json");
                    }

                    if(AL.IsNullOrEmpty(postData)) {
                        if(Format.Equals("ATOM") || Format.Equals("XML")) {
                            // The XML and JSON overloads differ only in the excludeType flag,
                            // which only the JSON form receives.
                            postData = ODataLiterals.Y("",link,"",Context.GetInput("schemanamespace") , Context.GetInput("entityname") , this.Properties, ODataVersion, DateFormat, DateTimeFormat, DateTimeOffsetFormat, this.ConvertToTimezone, "insert");
                        }else{
                            postData = ODataLiterals.Y("",link,"",Context.GetInput("schemanamespace") , Context.GetInput("entityname") , this.Properties, ODataVersion, DateFormat, DateTimeFormat, DateTimeOffsetFormat, AL.ParseBool(Context.GetInput("excludeType"), false), this.ConvertToTimezone, "insert");
                        }
                    }

                    ODataResponseReader reader = new ODataResponseReader(Context);
                    reader.dgp = true;
                    if(!AL.IsNullOrEmpty(Context.GetInput("collectionformat"))) {
                        reader.dgq = Context.GetInput("collectionformat").ToLower();
                    }
                    
                    SentRequest response = null;
                    // Same verb routing as Get, except that every branch sends the body: PUT and
                    // POST directly, and any other verb as a POST with x-http-method.
                    if(method.Equals("POST")) {
                        response = SendRequest(url,postData,request,reader,"POST",false,"");
                    }else if(method.Equals("PUT")) {
                        response = SendRequest(url,postData,request,reader,"PUT",false,"");
                    }else{
                        request.SetHeader("x-http-method",method);
                        response = SendRequest(url,postData,request,reader,"POST",false,"");
                    }
                    // L holds the HttpExchange that SendRequest built for this call. If the
                    // response carries an etag, it is published as entry:entry_etag.
                    HttpExchange http = response.L;
                    if(http.ResponseHeaders().ContainsKey("etag")) {
                        Context.SetOutput("entry:entry_etag",(string)http.ResponseHeaders().Get("etag"));
                    }

                    // A 204 has no body for the reader to turn into output, so the entity id is
                    // taken from the odata-entityid header and the item is published here.
                    if(http.W() == 204) {
                        if(http.ResponseHeaders().ContainsKey("odata-entityid")) {
                            Context.SetOutput("id",(string)http.ResponseHeaders().Get("odata-entityid"));
                        }
                        Context.Publish();
                    }
                }
                /// <summary>
                /// Updates the entity whose URL is given in the id input. With no method given,
                /// version 3 or higher uses PATCH and anything lower uses MERGE. For example,
                /// ODataVersion 2 or the auto value -1 gives MERGE, which is not POST, PATCH or PUT
                /// and so goes out as a POST with x-http-method: MERGE.
                /// </summary>
                public void Q(string method) {
                    SetCharset(Context.GetInput("charset"));
                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());

                    if(Format.Equals("")) {
                        Format = "XML";
                    }

                    if(AL.IsNullOrEmpty(method)) {
                        if(ODataVersion >= 3) {
                            method = "PATCH";
                        }else{
                            method = "MERGE";
                        }
                    }else{
                        method = method.ToUpper();
                    }

                    string url = "";
                    // The id input must be a full http or https entity URL, and a missing id
                    // throws before any request is made.
                    if(!AL.IsNullOrEmpty(Context.GetInput("id"))) {
                        url = ValidateUrl(Context.GetInput("id"));
                    }else{
                        throw new WrappedOperationException("You must specify the id in order to perform an update operation.");
                    }

                    if(!AL.IsNullOrEmpty(Context.GetInput("customurlparams"))) {
                        url = url + "?" + Context.GetInput("customurlparams");
                    }
                    this.AddRequestDigest(request,url);

                    AddAcceptHeader(request);
                    AddVersionHeaders(request);

                    // This content type is set again after the Format check further down, so the
                    // value sent is application/atom+xml or application/json.
                    if(Format.Equals("JSON")) {
                        request.SetContentType("application/json");
                    }else{
                        request.SetContentType("application/xml");
                    }

                    // Etags are on by default. If-Match carries the etag input when given, or "*",
                    // which under HTTP matches any current version. With useetags set to a false
                    // value, no If-Match header is sent at all.
                    bool useEtags = true;
                    if(!AL.IsNullOrEmpty(Context.GetInput("useetags"))) {
                        useEtags = YesNoSetting.Parse(Context.GetInput("useetags"));
                    }
                    if(useEtags) {
                        if(!AL.IsNullOrEmpty(Context.GetInput("etag"))) {
                            request.SetHeader("If-Match",Context.GetInput("etag"));
                        }else{
                            request.SetHeader("If-Match","*");
                        }
                    }

                    this.A();

                    string postData = Context.GetInput("postdata");
                    if(postData == null) {
                        postData = "";
                    }

                    string link = GetLink(Context);

                    if(Format.Equals("ATOM") || Format.Equals("XML")) {
                        request.SetContentType("application/atom+xml");
                    }else{
                        request.SetContentType("application/json");
                    }
                    if(AL.IsNullOrEmpty(postData)) {
                        if(Format.Equals("ATOM") || Format.Equals("XML")) {
                            // The XML body is generated with the entity URL and the "update" mode.
                            postData = ODataLiterals.Y(url,link,"",Context.GetInput("schemanamespace") , Context.GetInput("entityname") , this.Properties, ODataVersion, DateFormat, DateTimeFormat, DateTimeOffsetFormat, this.ConvertToTimezone, "update");
                        }else{
                            postData = ODataLiterals.Y("",link,"",Context.GetInput("schemanamespace") , Context.GetInput("entityname") , this.Properties, ODataVersion, DateFormat, DateTimeFormat, DateTimeOffsetFormat, AL.ParseBool(Context.GetInput("excludeType"), false), this.ConvertToTimezone, "insert");
                        }
                    }

                    // No reader is passed, so the response body is not parsed. Once SendRequest
                    // returns without throwing, success and the input id are published. The "id"
                    // mode turns a 404 into EntityNotFoundException.
                    if(method.Equals("POST") || method.Equals("PATCH") || method.Equals("PUT")) {
                        SendRequest(url,postData,request,null,method,false,"id");
                    }else{
                        request.SetHeader("x-http-method",method);
                        SendRequest(url,postData,request,null,"POST",false,"id");
                    }
                    Context.SetOutput("success","true");
                    Context.SetOutput("id",Context.GetInput("id"));
                    Context.Publish();
                }
                /// <summary>
                /// Deletes the entity at the id URL, with the same If-Match rules as Q. No accept
                /// header is added and nothing is published on success. DELETE and POST are sent as
                /// is, and any other verb is tunnelled as POST with x-http-method.
                /// </summary>
                public void Delete(string method) {
                    SetCharset(Context.GetInput("charset"));
                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());

                    string url = "";
                    if(AL.IsNullOrEmpty(method)) {
                        method = "DELETE";
                    }else{
                        method = method.ToUpper();
                    }
                    if(!AL.IsNullOrEmpty(Context.GetInput("id"))) {
                        url = ValidateUrl(Context.GetInput("id"));
                    }else{
                        throw new WrappedOperationException("You must specify the id in order to perform a delete operation.");
                    }

                    if(!AL.IsNullOrEmpty(Context.GetInput("customurlparams"))) {
                        url = url + "?" + Context.GetInput("customurlparams");
                    }

                    this.AddRequestDigest(request,url);

                    AddVersionHeaders(request);

                    bool useEtags = true;
                    if(!AL.IsNullOrEmpty(Context.GetInput("useetags"))) {
                        useEtags = YesNoSetting.Parse(Context.GetInput("useetags"));
                    }
                    if(useEtags) {
                        if(!AL.IsNullOrEmpty(Context.GetInput("etag"))) {
                            request.SetHeader("If-Match",Context.GetInput("etag"));
                        }else{
                            request.SetHeader("If-Match","*");
                        }
                    }

                    if(method.Equals("POST")) {
                        SendRequest(url,"",request,null,"POST",false,"id");
                    }else if(method.Equals("DELETE")) {
                        SendRequest(url,"",request,null,"DELETE",false,"id");
                    }else{
                        request.SetHeader("x-http-method",method);
                        SendRequest(url,"",request,null,"POST",false,"id");
                    }
                }
                /// <summary>
                /// Sends postdata to the service's $batch endpoint and reads the multipart reply as
                /// text. Each part's body goes through error detection. Error parts are published
                /// or thrown, depending on continueonerror. Empty parts publish success, and the
                /// other parts go to a fresh reader.
                /// </summary>
                public void Batch() {
                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());

                    string url = "";
                    if(!AL.IsNullOrEmpty(ServiceRoot)) {
                        // Adds a slash only when one is missing, so both .../svc and .../svc/
                        // become .../svc/$batch.
                        url = ServiceRoot + (ServiceRoot.EndsWith("/") ? "" : "/") + "$batch";
                    }else{
                        url = Context.GetInput("url") + (Context.GetInput("url").EndsWith("/") ? "" : "/") + "$batch";
                    }

                    if(!AL.IsNullOrEmpty(Context.GetInput("customurlparams"))) {
                        url = url + "?" + Context.GetInput("customurlparams");
                    }

                    bool continueOnError = false;
                    if(!AL.IsNullOrEmpty(Context.GetInput("continueonerror"))) {
                        continueOnError = AL.ParseBool(Context.GetInput("continueonerror"),false);
                    }

                    AddVersionHeaders(request);

                    // The Prefer header is sent only for version 4 and up. For older versions
                    // continueOnError still controls how error parts are handled below.
                    if(ODataVersion >= 4 && continueOnError) {
                        request.SetHeader("Prefer","odata.continue-on-error=\"true\"");
                    }

                    string postData = Context.GetInput("postdata");

                    string batchId = Context.GetInput("batchid");
                    // The boundary is "batch_" followed by the batchid input, so the multipart
                    // postdata must be built with the same boundary.
                    request.SetContentType("multipart/mixed; boundary=batch_" + batchId);

                    // readText true makes SendRequest return the decoded body in F instead of
                    // streaming it to a reader.
                    SentRequest response = SendRequest(url,postData,request,null,"POST",true,"");
                    string body = response.F;
                    MultipartParts parts = new MultipartParts();
                    parts.SetBody(body);
                    parts.Split();

                    string format = "";
                    ObjectList contents = new ObjectList();

                    for(int index = 0; index < parts.Count(); index++) {
                        string part = AL.TrimLineBreaks(parts.GetPart(index));
                        string[] lines = AL.Split(part,"\r\n");
                        for(int line = 0; line < lines.Length; line++) {
                            // The first Content-Type line found in any part fixes the format for
                            // the whole batch. The json test runs after the xml test, so a line
                            // that mentions both ends as JSON.
                            if (format.Equals("") &&  lines[line].ToLower().StartsWith("content-type:")) {
                                if(lines[line].IndexOf("atom") > 0 || lines[line].IndexOf("xml") > 0){
                                    format = "XML";
                                }
                                if(lines[line].IndexOf("json") > 0){
                                    format = "JSON";
                                }
                            }
                        }
                        // A part's content starts two characters after the blank-line separator,
                        // so it keeps one leading CRLF: "headers\r\n\r\nbody" gives "\r\nbody". A
                        // part with no blank line adds nothing.
                        if(part.IndexOf("\r\n\r\n") > -1) {
                            contents.Add(StringHelpers.Substring(part,part.IndexOf("\r\n\r\n") + 2));
                        }
                    }

                    for(int index = 0; index < contents.Size(); index++) {
                        ODataResponseReader reader = new ODataResponseReader(Context);
                        reader.SetFormat(format);
                        string content = (string)contents.Get(index);
                        // A non-empty result is the error text found in the content, using the
                        // ODataErrorPaths path lists for the batch format.
                        string error = ResponseErrors.l(content,format,"","", AL.JoinPaths(ODataErrorPaths.r), AL.JoinPaths(ODataErrorPaths.g), null);

                        // With continueOnError, each error becomes a published error_message item
                        // and the loop goes on. Without it, the first error throws and later parts
                        // are not processed.
                        if(!AL.IsNullOrEmpty(error) && continueOnError) {
                            Context.SetOutput("error_message",error);
                            Context.Publish();
                        } else if (!AL.IsNullOrEmpty(error)) {
                            throw new WrappedOperationException(error);
                        } else if (AL.IsNullOrEmpty(content) || content.Equals("\r\n")) {
                            Context.SetOutput("success", "true");
                            Context.Publish();
                        } else {
                            reader.Y = true;
                            reader.ReadText(content);
                            reader.Finish();
                        }
                    }
                }
                /// <summary>
                /// Sends postdata to the given URL using the httpmethod input as the verb, with a
                /// content type chosen by Format and a reader attached. As in Get, "&amp;apos;" in
                /// the URL is turned back into an apostrophe. No accept header is added.
                /// </summary>
                public void Invoke(string url) {
                    SetCharset(Context.GetInput("charset"));
                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());

                    string method = Context.GetInput("httpmethod");
                    ODataResponseReader reader = new ODataResponseReader(Context);

                    AddVersionHeaders(request);

                    url = AL.Replace(url,"&apos;","'");

                    string postData = Context.GetInput("postdata");
                    if(AL.IsNullOrEmpty(postData)) {
                        postData = "";
                    }

                    if(Format.Equals("ATOM") || Format.Equals("XML")) {
                        request.SetContentType("application/atom+xml");
                    }else{
                        request.SetContentType("application/json");
                    }
                    SendRequest(url,postData,request,reader,method,false,"");
                }
                /// <summary>
                /// Lists the links of a navigation property. Below version 4 the URL is
                /// url/$links/navigation, and from version 4 it is url/navigation/$ref/. For
                /// example, .../Orders(1) and Customer give .../Orders(1)/$links/Customer or
                /// .../Orders(1)/Customer/$ref/. The body is read as text and parsed according to
                /// the response content type.
                /// </summary>
                public void GetLinks(string url, string navigation) {
                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());
                    if(!url.EndsWith("/")) {
                        url = url + "/";
                    }
                    string linksUrl = url + "$links/" + navigation;
                    if(ODataVersion >= 4) {
                        linksUrl = url + navigation + "/$ref/";
                    }
                    SentRequest response = SendRequest(linksUrl,"",request,null,"GET",true,"");

                    string contentType = response.L.ResponseContentType();

                    SimpleList<string> repeatPaths = new SimpleList<string>();
                    OrderedNameMap columns = new OrderedNameMap();

                    // Maps the version 3 "url" member and the version 4 "@odata.id" member, at the
                    // top level or inside the value array, to one uri column.
                    if(contentType.Contains("json")) {
                        JsonRowReader jsonReader = new JsonRowReader(Context);
                        repeatPaths.Add("/json");
                        repeatPaths.Add("/json/value");
                        columns.Put("/json/url","uri");
                        columns.Put("/json/value/url","uri");
                        columns.Put("/json/[@odata.id]","uri");
                        columns.Put("/json/value/[@odata.id]","uri");

                        jsonReader.V(false);
                        jsonReader.ch(columns);
                        jsonReader.L(contentType);
                        jsonReader.G(repeatPaths);
                        jsonReader.N(response.F);
                        jsonReader.x();
                    }else if(contentType.Contains("xml")) {
                        // Maps version 3 uri elements and the id attribute of version 4 ref
                        // elements, bare or inside links or feed, to the same uri column. A
                        // content type that contains neither json nor xml produces no rows.
                        XmlRowReader xmlReader = new XmlRowReader(Context);
                        repeatPaths.Add("/uri");
                        repeatPaths.Add("/links/uri");
                        repeatPaths.Add("/feed/ref");
                        repeatPaths.Add("/ref");

                        columns.Put("/links/uri","uri");
                        columns.Put("/uri","uri");
                        columns.Put("/ref@id","uri");
                        columns.Put("/feed/ref@id","uri");

                        xmlReader.C(false);
                        xmlReader.cg(columns);
                        xmlReader.V(contentType);
                        xmlReader.cM(repeatPaths);
                        xmlReader.I(response.F);
                        xmlReader.ev();
                    }
                }
                public void AddLink(string url, string target, string navigation) {
                    SetCharset(Context.GetInput("charset"));
                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());

                    request.SetContentType("application/xml");
                    string linksUrl = url + "$links/" + navigation;
                    if(ODataVersion >= 4) {
                        linksUrl = url + navigation + "/$ref/";
                    }

                    string method = "POST";
                    if(!AL.IsNullOrEmpty(Context.GetInput("method"))) {
                        method = Context.GetInput("method");
                    }

                    // Format is overwritten with the lower-cased format input, and that value
                    // stays on the instance. If the value contains neither json nor xml, an empty
                    // body is sent with the application/xml type set at the top.
                    Format = Context.GetInput("format").ToLower();
                    string body = "";
                    if(Format.Contains("json")) {
                        request.SetContentType("application/json");
                        if(ODataVersion < 4) {
                            body = "{ \"url\": \"" + target + "\" }";
                        }else{
                            body = "{ \"@odata.id\": \"" + target + "\" }";
                        }
                    }else if(Format.Contains("xml")) {
                        request.SetContentType("application/xml");
                        if(ODataVersion < 4) {
                            body = "<uri xmlns=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">" + target + "</uri>";
                        }else{
                            body = "<ref xmlns=\"http://docs.oasis-open.org/odata/ns/metadata\" id=\"" + target + "\"/>";
                        }
                    }
                    SendRequest(linksUrl,body,request,null,method,false,"");
                }
                /// <summary>
                /// Removes a link. Below version 4 the URL is url/$links/target. From version 4 it
                /// is url plus the destinationentityset input plus /$ref, with ?$id=target added
                /// only when target is non-empty.
                /// </summary>
                public void DeleteLink(string url, string target) {
                    SetCharset(Context.GetInput("charset"));
                    HttpRequestSettings request = new HttpRequestSettings(Context.Input());

                    if(!url.EndsWith("/")) {
                        url = url + "/";
                    }
                    string linksUrl = url + "$links/" + target;
                    if(ODataVersion >= 4) {
                        linksUrl = url + Context.GetInput("destinationentityset") + "/$ref" + (AL.IsNullOrEmpty(target)?"":"?$id=" + target);
                    }
                    request.SetUrl(linksUrl);
                    SendRequest(linksUrl,"",request,null,"DELETE",false,"");
                }
                private string ValidateUrl(string url) {
                    if(url.ToLower().IndexOf("https://") == -1 && url.ToLower().IndexOf("http://") == -1) {
                        throw new WrappedOperationException("The url must be a valid http or https url.");
                    }
                    return url;
                }
                /// <summary>
                /// Builds the request URL for a mode. "metadata" appends $metadata. "insert"
                /// appends the escaped entityset. search, id and entityhref build a query URL. Any
                /// other mode returns "". No slash is added in id and entityhref modes, because
                /// those URLs already point at one entity.
                /// </summary>
                public string T(string url, string mode) {
                    url = ValidateUrl(url);
                    string result = "";

                    if(!url.EndsWith("/") && !mode.Equals("id") && !mode.Equals("entityhref")) {
                        url = url + "/";
                    }

                    if(mode.Equals("metadata")) {
                        result = url + "$metadata";
                        if(!AL.IsNullOrEmpty(Context.GetInput("customurlparams"))) {
                            result = result + "?" + Context.GetInput("customurlparams");
                        }
                    }else if(mode.Equals("insert")) {
                        result = url + AL.EscapeUrl(Context.GetInput("entityset"));
                        if(!AL.IsNullOrEmpty(Context.GetInput("customurlparams"))) {
                            result = result + "?" + Context.GetInput("customurlparams");
                        }
                    }else if(mode.Equals("search") || mode.Equals("id") || mode.Equals("entityhref")) {
                        // A non-empty directurl input is returned as is, after the scheme check,
                        // and skips every query option below.
                        if(!AL.IsNullOrEmpty(Context.GetInput("directurl"))) {
                            return ValidateUrl(Context.GetInput("directurl"));
                        }
                        string query = "";
                        string expand = "";

                        if(!AL.IsNullOrEmpty(Context.GetInput("expand"))) {
                            expand = Context.GetInput("expand");
                            // Drops the first six characters, the length of "Inline", and every
                            // ",Inline", so "InlineA,InlineB" ends as "A,B".
                            if(expand.StartsWith("Inline")) {
                                expand = StringHelpers.Substring(expand,6,expand.Length);
                                expand = AL.Replace(expand,",Inline","");
                            }
                        }

                        string count = Context.GetInput("count");

                        // The id mode only gets "?" here and then receives just expand, custom
                        // options and skiptoken. The filters, paging and count options in the else
                        // branch do not apply to it.
                        if(mode.Equals("id")) {
                            query = url + "?";
                        }else{
                            if(mode.Equals("entityhref")) {
                                query = url;
                            }else{
                                if(AL.IsNullOrEmpty(Context.GetInput("entityset"))) {
                                    throw new WrappedOperationException("Either specify a directurl, or enter the entityset and url to the Odata services file.");
                                }
                                query = url + AL.EscapeUrl(Context.GetInput("entityset"));
                            }
                            // With countonly the target becomes entityset/$count?. Filter, select
                            // and apply still apply, while orderby, skip, top and expand are left
                            // out further down.
                            if(!AL.IsNullOrEmpty(count) && count.ToLower().Equals("countonly")) {
                                query = query + "/$count?";
                            }else{
                                query = query + "?";
                            }
                            // The inline count option is spelled $count=true from version 4 and
                            // $inlinecount=allpages below it.
                            if(!AL.IsNullOrEmpty(count) && count.ToLower().Equals("inlinecount")) {
                                if(ODataVersion >= 4) {
                                    query = query + "$count=true&";
                                }else{
                                    query = query + "$inlinecount=allpages&";
                                }
                            }
                            if(!AL.IsNullOrEmpty(Context.GetInput("apply"))) {
                                query = query + "$apply=" + Context.GetInput("apply") + "&";
                            }
                            if(!AL.IsNullOrEmpty(Context.GetInput("select"))) {
                                // $select is added only when it is shorter than maxselectlength,
                                // with 1000 passed as the fallback. A longer value is left out
                                // entirely rather than cut. Spaces are removed before escaping, so
                                // "Id, Name" is sent as the escaped form of "Id,Name".
                                if(Context.GetInput("select").Length < AL.ParseInt(Context.GetInput("maxselectlength"),1000)) {
                                    query = query + "$select=" + AL.EscapeUrl(AL.Replace(Context.GetInput("select")," ","")) + "&";
                                }
                            }
                            if(!AL.IsNullOrEmpty(Context.GetInput("filter"))) {
                                query = query + "$filter=" + AL.EscapeUrl(Context.GetInput("filter")) + "&";
                            }

                            if(!AL.IsNullOrEmpty(Context.GetInput("orderby")) && !count.ToLower().Equals("countonly")) {
                                query = query + "$orderby=" + AL.EscapeUrl(Context.GetInput("orderby")) + "&";
                            }

                            if(!AL.IsNullOrEmpty(Context.GetInput("skip")) && !count.ToLower().Equals("countonly")) {
                                query = query + "$skip=" + AL.EscapeUrl(AL.Replace(Context.GetInput("skip")," ","")) + "&";
                            }

                            if(!AL.IsNullOrEmpty(Context.GetInput("top")) && !count.ToLower().Equals("countonly")) {
                                query = query + "$top=" + AL.EscapeUrl(AL.Replace(Context.GetInput("top")," ","")) + "&";
                            }
                        }

                        if(!AL.IsNullOrEmpty(expand) && !count.ToLower().Equals("countonly")) {
                            query = query + "$expand=" + AL.EscapeUrl(expand) + "&";
                        }

                        // A leading "&" is removed from customqueryoptions. customurlparams and
                        // skiptoken are appended raw with no separator, so they must carry their
                        // own "&" when other options come before them.
                        if(!AL.IsNullOrEmpty(Context.GetInput("customqueryoptions"))) {
                            string options = Context.GetInput("customqueryoptions");
                            if(options.StartsWith("&")) {
                                options = StringHelpers.Substring(options,1,options.Length - 1);
                            }
                            query = query + options;
                        }

                        if(!AL.IsNullOrEmpty(Context.GetInput("customurlparams"))) {
                            query = query + Context.GetInput("customurlparams");
                        }

                        if(!AL.IsNullOrEmpty(Context.GetInput("skiptoken"))) {
                            query = query + Context.GetInput("skiptoken");
                        }

                        // Removes the trailing "&" that every option adds. For example,
                        // ...Products?$top=5& becomes ...Products?$top=5, while a URL with no
                        // options keeps its bare "?".
                        if(query.EndsWith("&")) {
                            query = StringHelpers.Substring(query,0,query.Length - 1);
                        }

                        result = query;
                    }

                    return result;
                }
                /// <summary>
                /// Runs only when usesponlineauth is true and the URL contains /_api/. It posts to
                /// the /_api/contextinfo address at the same prefix, so .../site/_api/web/lists
                /// uses .../site/_api/contextinfo. If the reply has a FormDigestValue element, its
                /// text is set as the X-RequestDigest header on the real request.
                /// </summary>
                private void AddRequestDigest(HttpRequestSettings request, string url) {
                    if(AL.ParseBool(Context.GetInput("usesponlineauth"), false) && url.IndexOf("/_api/") > -1) {
                        url = StringHelpers.Substring(url,0,url.IndexOf("/_api/") + 6);
                        string originalUrl = request.sz();
                        request.SetUrl(url + "contextinfo");
                        // The exchange is created while the settings point at contextinfo, and the
                        // URL is reset before the call runs, so later uses of request keep the
                        // original address.
                        HttpExchange contextRequest = new HttpExchange(request);
                        request.SetUrl(originalUrl);
                        string contextInfo = new HttpRequestRunner().m(contextRequest);
                        XmlEventReader xml = new XmlEventReader();
                        xml.LoadDocument(contextInfo);
                        if(xml.HasPath("/GetContextWebInformation/FormDigestValue")) {
                            xml.Select("/GetContextWebInformation/FormDigestValue");
                            request.SetHeader("X-RequestDigest",xml.SelectedText());
                        }
                    }
                }
                /// <summary>
                /// Every request passes through here. It adds an OAuth Authorization header when a
                /// token input is present, sets the URL, and picks one of three send modes: raw
                /// bytes into g for countonly, decoded text into F when readText is true, or
                /// streaming to the listener and reader otherwise. It maps failures to not-found or
                /// wrapped exceptions and always releases the exchange.
                /// </summary>
                private SentRequest SendRequest(string url, string body, HttpRequestSettings request, IResponseReader reader, string method, bool readText, string mode) {

                    SentRequest result = new SentRequest();
                    HttpExchange http = null;
                    ResponseStreamHandler handler = null;
                    try {
                        // The inputs are copied into a new item, which is signed and turned into
                        // OAuth settings. The header is first signed for POST. Only GET requests
                        // are signed again with their own verb, so PUT, DELETE and PATCH keep the
                        // POST signature.
                        if(!AL.IsNullOrEmpty(Context.GetInput("token")) || !AL.IsNullOrEmpty(Context.GetInput("oauthaccesstoken"))) {
                            OperationItem settings = Context.NewItem();
                            AL.CopyAttributes(Context.Input(),settings,false);
                            OAuthSigner.I(settings);
                            OAuthRequestSettings oauth = OAuthRequestSettings.jk(settings);
                            oauth.jN(Context);
                            request.SetHeader("Authorization",OAuthSigner.V(oauth,"POST",url));
                            if (method.Equals("GET")) {
                                bool lowerCase = AL.ParseBool(Context.GetInput("UseLowerCaseForBearerToken"), false);
                                string authorization = OAuthSigner.V(oauth,"GET",url);
                                // Lower-cases only the first letter, so "Bearer abc" becomes
                                // "bearer abc". Nothing changes unless UseLowerCaseForBearerToken
                                // is true.
                                if (lowerCase && authorization.StartsWith("Bearer")) {
                                    authorization = "b" + StringHelpers.Substring(authorization,1);
                                }
                                request.SetHeader("Authorization",authorization);
                            }
                        }
                        request.SetUrl(url);
                        result.L = http = new HttpExchange(request);
                        http.SetBody(body);

                        if(reader != null) {
                            // Response headers and the URL are given to the reader only when
                            // addHeadersToOutput is true.
                            if(AL.ParseBool(Context.GetInput("addHeadersToOutput"),false)) {
                                reader.SetAddHeaders(true);
                                reader.SetResponse(http);
                                reader.SetUrl(url);
                            }
                            handler = new ResponseStreamHandler(reader,http,Context.GetInput("requireheader"));
                            handler.x(Charset);
                        }

                        string count = Context.GetInput("count");
                        // This checks the count input itself, so the byte mode applies to every
                        // caller that sends while count is countonly, not only Get.
                        if(!AL.IsNullOrEmpty(count) && count.ToLower().Equals("countonly")) {
                            HttpRequestRunner client = new HttpRequestRunner();
                            result.g = client.T(http,method);
                        }else if(readText) {
                            HttpRequestRunner client = new HttpRequestRunner();
                            result.F = client.B(http,method,Context.GetInput("charset"));
                        }else{
                            http.SendToListener(method);
                        }
                    }catch(OperationException ex) {
                        // A 404 in "id" mode, or an error text that contains any non-empty
                        // keynotfoundmessage input, is raised as EntityNotFoundException. Every
                        // other OperationException is rethrown unchanged.
                        if(http.W() == 404 && "id".Equals(mode)) { 
                            throw new EntityNotFoundException(AL.ErrorMessage(ex));
                        }
                        for(int index = 0; index < Context.CountInput("keynotfoundmessage"); index++) {
                            string message = Context.GetInputAt("keynotfoundmessage",index);
                            if(!AL.IsNullOrEmpty(message) && AL.Contains(AL.ErrorMessage(ex),message,true)) {
                                throw new EntityNotFoundException(AL.ErrorMessage(ex));
                            }
                        }
                        throw ex;
                    }catch(System.Exception ex) {
                        // Other exceptions are wrapped with their message. The one exception is an
                        // error whose message is exactly "Interrupted.", which is swallowed, so
                        // the method returns whatever result was filled in.
                        string error = AL.ErrorMessage(ex);
                        if(!error.Equals("Interrupted.")) {
                            throw new WrappedOperationException(error);
                        }
                    }finally {
                        // The exchange is released whether the send succeeded, threw or was
                        // interrupted.
                        if(http != null) {
                            http.Release();
                        }
                    }

                    // A non-null handler.v is thrown only after the exchange has been released and
                    // no other exception has left the method.
                    if(handler != null && handler.v != null) {
                      throw handler.v;
                    }

                    return result;
                }
                private void SetCharset(string charset) {
                    if(!AL.IsNullOrEmpty(charset)) {
                        Charset = charset;
                    }
                }
                /// <summary>
                /// Returns the link input, or "" when it is null or empty, so the payload builders
                /// never receive null for it.
                /// </summary>
                private string GetLink(OperationContext options) {
                    string link;
                    if(!AL.IsNullOrEmpty(options.GetInput("link"))) {
                        link = options.GetInput("link");
                    }else{
                        link = "";
                    }
                    return link;
                }
                /// <summary>
                /// Builds Properties from the parallel propertyname, propertyvalue and propertytype
                /// inputs, which must have equal counts. Types starting with "#Collection(" are
                /// stored as given. A non-Edm type with a dotted name becomes a nested entry. A
                /// type containing "Edm." after a prefix is split at ".Edm.", and S is set.
                /// Anything else is stored with its name and type unchanged.
                /// </summary>
                protected internal void A() {
                    int nameCount = Context.CountInput("propertyname");
                    int valueCount = Context.CountInput("propertyvalue");
                    int typeCount = Context.CountInput("propertytype");
                    // On unequal counts the three numbers are appended to the message with no
                    // separators. For example, 3 names, 2 values and 2 types read "...equal. 322".
                    if(!(nameCount != valueCount || valueCount != typeCount)) {
                        for(int index = 0; index < nameCount; index++) {
                            ODataColumn property = new ODataColumn();
                            string name = Context.GetInputAt("propertyname",index);
                            string type = Context.GetInputAt("propertytype",index);
                            property.k = Context.GetInputAt("propertyvalue",index);
                            
                            if(type.IndexOf("#Collection(") == 0) {
                                property.f = name;
                                property.h = type;
                                Properties.Put(property.f,property);
                            }else if (type.IndexOf("Edm.") != 0 && name.IndexOf('.') > 0) {
                                // The type is split on '|' and the name on '.', and depth is the
                                // smaller part count. Name "Address.City" with type
                                // "NS.Address|Edm.String" gives depth 2, an Address entry of type
                                // NS.Address, and a City child of type Edm.String.
                                string[] typeParts = AL.Split(type,true,'|');
                                string[] nameParts = AL.Split(name,true,'.');
                                int depth = typeParts.Length < nameParts.Length ? typeParts.Length : nameParts.Length;
                                ODataColumn parent = null;
                                for(int level = 0; level < depth - 1; level++) {
                                    string part = nameParts [ level ];
                                    // The first level is looked up in the top-level Properties,
                                    // and deeper levels in the current parent's T table. Inputs
                                    // that share a prefix, such as Address.City and Address.Zip,
                                    // therefore end up under one Address entry.
                                    if(parent == null && Properties.ContainsKey(part)) {
                                        parent = Properties.Get(part);
                                    }else if(parent == null) {
                                        parent = new ODataColumn();
                                        parent.f = part;
                                        parent.h = typeParts [ level ];
                                        parent.T = new TypedHashtable<string,ODataColumn>();
                                        Properties.Put(parent.f,parent);
                                    }else{
                                        if(parent.T.ContainsKey(part)) {
                                            parent = parent.T.Get(part);
                                        }else{
                                            ODataColumn child = new ODataColumn();
                                            child.f = part;
                                            child.h = typeParts [ level ];
                                            child.T = new TypedHashtable<string,ODataColumn>();
                                            parent.T.Put(child.f,child);
                                            parent = child;
                                        }
                                    }
                                }
                                // When depth is 1, for example a type with no '|', the loop never
                                // sets a parent and this property is not stored.
                                if(parent != null) {
                                    string lastType = typeParts [ depth - 1 ];
                                    property.f = nameParts [ depth - 1 ];
                                    // For the leaf, anything before "Edm." is dropped, so
                                    // "x.Edm.Int32" becomes "Edm.Int32".
                                    if(lastType.IndexOf("Edm.") > -1) {
                                        property.h = StringHelpers.Substring(lastType,lastType.IndexOf("Edm."));
                                    }else{
                                        property.h = lastType;
                                    }
                                    parent.T.Put(property.f,property);
                                }
                            }else if(type.IndexOf("Edm.") != 0 && type.IndexOf("Edm.") > -1) {
                                if(Format.Equals("JSON")) {
                                    property.k = Context.GetInputAt("propertyvalue",index);
                                }
                                property.f = name;
                                property.h = StringHelpers.Substring(type,0,type.IndexOf(".Edm."));
                                property.S = true;
                                Properties.Put(property.f,property);
                            }else{
                                property.f = Context.GetInputAt("propertyname",index);
                                property.h = Context.GetInputAt("propertytype",index);
                                Properties.Put(property.f,property);
                            }
                        }
                    }else{
                        string[] messageParts = new string[4];
                        messageParts[0]="The number of property names, values, and types are not equal. ";
                        messageParts[1]=nameCount.ToString();
                        messageParts[2]=valueCount.ToString();
                        messageParts[3]=typeCount.ToString();
                        
                        throw new WrappedOperationException(messageParts[0]+messageParts[1]+messageParts[2]+messageParts[3]);
                    }
                }
                /// <summary>
                /// Adds an accept header unless appendAcceptHeader is false. ATOM and XML ask for
                /// Atom, service and plain XML. JSON adds a metadata parameter only when UseIdUrl
                /// is true, with the parameter name depending on the version. Any other Format
                /// value gets no header.
                /// </summary>
                private void AddAcceptHeader(HttpRequestSettings request) {
                    if(AL.ParseBool(Context.GetInput("appendAcceptHeader"),true)) {
                        if(Format.Equals("ATOM") || Format.Equals("XML")) {
                            request.SetHeader("accept","application/atom+xml,application/atomsvc+xml,application/xml");
                        }else if(Format.Equals("JSON") && ODataVersion >= 4) {
                            request.SetHeader("accept","application/json" + (UseIdUrl ? ";odata.metadata=full" : ""));
                        } else if(Format.Equals("JSON")) {
                            request.SetHeader("accept","application/json" + (UseIdUrl ? ";odata=verbose" : ""));
                        }
                    }
                }
                /// <summary>
                /// Version 4 and up sends OData-MaxVersion 4.0. Versions from 2 up to 4 send the
                /// Max and Min DataServiceVersion headers with the same value. Below 2, including
                /// the auto value -1, no version header is sent.
                /// </summary>
                private void AddVersionHeaders(HttpRequestSettings request) {
                    if(ODataVersion >= 4) {
                        request.SetHeader("OData-MaxVersion","4.0");
                    }else if(ODataVersion >= 2 && ODataVersion < 4) {
                        request.SetHeader("MaxDataServiceVersion",VersionHeaderValue(ODataVersion));
                        request.SetHeader("MinDataServiceVersion",VersionHeaderValue(ODataVersion));
                    }
                }
                /// <summary>
                /// The argument is compared only against 4. The lower tiers read the ODataVersion
                /// field, so with ODataVersion 2.5 the result is "2.0", and a field value below 1
                /// gives "auto".
                /// </summary>
                public string VersionHeaderValue(double version) {
                    string result = "4.0";
                    if(version >= 4) {
                        result = "4.0";
                    }else if(ODataVersion >= 3 && ODataVersion < 4) {
                        result = "3.0";
                    }else if(ODataVersion >= 2 && ODataVersion < 3) {
                        result = "2.0";
                    }else if(ODataVersion >= 1) {
                        result = "1.0";
                    }else{
                        result = "auto";
                    }

                    return result;
                }
                /// <summary>
                /// Whatever follows the first ';' is dropped, so "3.0;NetFx" becomes "3.0",
                /// although a leading ';' is kept. "auto" in any case sets -1, and other text is
                /// parsed with the en-US culture. Empty input leaves the version unchanged, and the
                /// result is logged at level 8.
                /// </summary>
                public void SetODataVersion(string version) {
                    if(!AL.IsNullOrEmpty(version)) {
                        if(version.IndexOf(';') > 0) {
                            version = StringHelpers.Substring(version,0,version.IndexOf(';'));
                        }
                        if(StringHelpers.EqualsIgnoreCase(version,"auto")) {
                            ODataVersion = -1d;
                        }else{
                            ODataVersion = AL.ParseRounded(version,3,CultureInfo.GetCultureInfo("en-US"));
                        }
                        Log(8, "Detected ODataVersion set to: " + (ODataVersion == -1 ? "Auto" : ODataVersion.ToString()));
                    }
                }
                /// <summary>
                /// "json" and "xml" are accepted in any case but stored exactly as passed, and only
                /// "JSON" and "XML" in upper case match the exact comparisons elsewhere. "ATOM" is
                /// recognised only in upper case and stored as "XML". Any other value leaves Format
                /// unchanged.
                /// </summary>
                public void SetFormat(string format) {
                    if(format.ToUpper().Equals("JSON") || format.ToUpper().Equals("XML")) {
                        Format = format;
                    }else if(format.Equals("ATOM")) {
                        Format = "XML";
                    }
                }
                /// <summary>
                /// Writes only when both logfile and verbosity are set and the verbosity is at
                /// least the level. With verbosity 8 the version message is logged, and with
                /// verbosity 3 it is not. The file is opened again on each call.
                /// </summary>
                protected internal void Log(int level, string message) {
                    if(!AL.IsNullOrEmpty(Context.GetInput("logfile")) && !AL.IsNullOrEmpty(Context.GetInput("verbosity")) && AL.ParseInt(Context.GetInput("verbosity"),1) >= level) {
                        LogFile.Open(Context.GetInput("logfile")).Write(AL.ParseInt(Context.GetInput("verbosity"),1),message);
                    }
                }
            }
}

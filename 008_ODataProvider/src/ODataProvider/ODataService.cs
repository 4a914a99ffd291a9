/*
 * Runs the HTTP exchanges with an OData service: entity reads, metadata loading, service-document
 * discovery, insert, update and delete, batch requests, generic operations and link management.
 * Each public operation reads its settings from the CommandArguments held in Context. It then
 * forms a URL with BuildUrl or ValidateURL, prepares an HttpRequest with version, accept and
 * authorization values, and passes it to sendRequest together with an optional sink that consumes
 * the reply. Results return through SetProperty and PushResult on Context. ServiceRoot,
 * PayloadFormat, ODataVersion and Charset are shared instance state that setEncoding,
 * SetODataVersion, SetPayloadFormat, LoadMetadata, ReadServiceDocument and ExecuteRequest change,
 * and later calls build different headers, URLs and bodies from them, so the setters belong before
 * the request methods.
 */
using System;
using System.Net;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Globalization;
using System.Dynamic;
using System.Security.Cryptography.X509Certificates;
using System.Net.Security;

namespace ODataProvider {
	/// <summary>
	/// Summary description for odataconnector
	/// </summary>
	class ODataService {
		/// <summary>
		/// Source of every setting read through GetVariable and the target of SetProperty and
		/// PushResult; only the CommandArguments constructor assigns it, so after the parameterless
		/// constructor it stays null.
		/// </summary>
		protected internal CommandArguments Context;
		/// <summary>
		/// ParseProperties fills this, with dotted names producing nested entries under
		/// NavigationTargets; the dictionary is created once per instance and never replaced here,
		/// and insert and update both pass it to the ODataFormatter builders.
		/// </summary>
		protected internal StringDictionary<string, ColumnMetadata> PropertyDefinitions = new StringDictionary<string, ColumnMetadata>();
		/// <summary>
		/// setEncoding overwrites this only with a non-empty charset variable, and sendRequest
		/// hands it to the HttpResponseHandler.
		/// </summary>
		protected internal string Charset = "utf-8";
		/// <summary>
		/// Empty until ExecuteRequest copies baseurl or ReadServiceDocument stores the resolved
		/// service URL; once non-empty it takes priority over the url variable when building
		/// search, insert, metadata and batch URLs.
		/// </summary>
		protected internal string ServiceRoot = "";
		/// <summary>
		/// Compared mostly against "XML", "ATOM" and "JSON"; while empty, AddResponseHeader adds no
		/// accept value, and insert and update switch it to "XML".
		/// </summary>
		protected internal string PayloadFormat = "";
		/// <summary>
		/// These patterns keep their defaults unless the constructor finds non-empty DateFormat,
		/// DateTimeFormat or DateTimeOffsetFormat variables; they are passed to ODataFormatter
		/// whenever an entry body is generated.
		/// </summary>
		protected internal string DateFormat = "yyyy-MM-dd";
		protected internal string DateTimeFormat = "yyyy-MM-dd'T'HH:mm:ss";
		protected internal string DateTimeOffsetFormat = "yyyy-MM-dd'T'HH:mm:ss.fffzzz";
		/// <summary>
		/// Null unless ConvertToTimezone is set; it is passed unchanged to the entry builders.
		/// </summary>
		protected internal string TimezoneConversion = null;
		protected internal double ODataVersion = -1;
		protected internal DateTimeParser Options = new DateTimeParser();
		/// <summary>
		/// When true, AddResponseHeader appends ;odata.metadata=full (version 4 or later) or
		/// ;odata=verbose (earlier versions) to the JSON accept type.
		/// </summary>
		protected internal bool UseIdUrl = false;
		/// <summary>
		/// Holds what the parser returned after the last metadata load over HTTP; a load from
		/// _metadatafile leaves it unchanged, and ClearMetadata resets it to null.
		/// </summary>
		private QueryNode _metaData = null;

		public ODataService() { }

		/// <param name="con"></param>
		public ODataService(CommandArguments con) {
			// Each override applies only when its variable is non-empty, so an empty value keeps
			// the default; useidurl goes through ToBool with the current UseIdUrl as the fallback
			// argument.
			this.Context = con;
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("DateTimeFormat"))) {
				this.DateTimeFormat = Context.GetVariable("DateTimeFormat");
			}
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("DateFormat"))) {
				DateFormat = Context.GetVariable("DateFormat");
			}
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("DateTimeOffsetFormat"))) {
				this.DateTimeOffsetFormat = Context.GetVariable("DateTimeOffsetFormat");
			}
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("ConvertToTimezone"))) {
				TimezoneConversion = Context.GetVariable("ConvertToTimezone");
			}
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("useidurl"))) {
				UseIdUrl = StringHelper.ToBool(Context.GetVariable("useidurl"), UseIdUrl);
			}
		}

		/// <param name="outputTables"></param>
		/// <param name="queryType"></param>
		public void ExecuteRequest(string outputTables, string queryType, string httpmethod) {
			// Reads entities. For search, id and entityhref the URL comes from BuildUrl, with
			// ServiceRoot preferred over the passed value; other query types only check that the
			// passed value is http(s). The ODataResponseReader consumes the reply inside
			// sendRequest, and only the countonly branch reads the returned bytes here.
			setEncoding(Context.GetVariable("charset"));
			HttpRequest rText = new HttpRequest(Context.GetVariables());
			string count = Context.GetVariable("count");

			// An empty method defaults to GET; any other method is upper-cased so that the
			// comparisons below match regardless of case.
			if (StringHelper.IsNullOrEmpty(httpmethod)) {
				httpmethod = "GET";
			} else {
				httpmethod = httpmethod.ToUpper();
			}
			
			//Now we will actually pull down the resource
			//add header information
			
			if (queryType.Equals("search") 
				|| queryType.Equals("id") 
				|| queryType.Equals("entityhref")) {
				if (!StringHelper.IsNullOrEmpty(this.ServiceRoot)) {
					outputTables = BuildUrl(this.ServiceRoot, queryType);
				} else {
					outputTables = BuildUrl(outputTables, queryType);
				}
			} else {
				outputTables = ValidateURL(outputTables);
			}

			ODataResponseReader rlog = new ODataResponseReader(Context);

			// baseurl is copied only after the URL has been built, so on a first call it affects
			// later requests, not this one.
			if (StringHelper.IsNullOrEmpty(this.ServiceRoot) && !StringHelper.IsNullOrEmpty(Context.GetVariable("baseurl"))) {
				this.ServiceRoot = Context.GetVariable("baseurl");
			}

			if (!this.ServiceRoot.EndsWith("/")) {
				this.ServiceRoot = this.ServiceRoot = this.ServiceRoot + "/";
			}

			// Id lookups enable the reader; sendRequest also uses the "id" query type to turn a
			// 404 into a ConnectorFaultException.
			if (queryType.Equals("id")) {
				rlog.Enabled = true;
			}

			if ("Singleton".Equals(Context.GetVariable("kind"))) {
				rlog.IsStreaming = true;
			}

			// collectionformat is lower-cased before it is given to the reader.
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("collectionformat"))) {
				rlog.CollectionFormat = Context.GetVariable("collectionformat").ToLower();
			}

			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("pushOnNavigation"))) {
				rlog.PushOnNavigation = Context.GetVariable("pushOnNavigation");
			}

			//add accept header
			if (!(!StringHelper.IsNullOrEmpty(count) && count.ToLower().Equals("countonly"))) {
				// Count-only requests skip AddResponseHeader; their $count body is read below as
				// raw bytes, not through a format reader.
				AddResponseHeader(rText);
			}
			AddODataVersion(rText);
			// Encoded apostrophes in the URL, for example inside a key predicate, are turned back
			// into literal quotes before sending.
			outputTables = StringHelper.Replace(outputTables, "&apos;", "'");
			string pd = Context.GetVariable("postdata");
			if (StringHelper.IsNullOrEmpty(pd))
				pd = "";

			// GET and POST send no body and PUT sends postdata; any other verb goes out as a POST,
			// with x-http-method and that verb passed to W, so DELETE arrives here as a POST
			// carrying DELETE.
			ResponseBuffer r = null;
			if (httpmethod.Equals("POST")) {
				r = sendRequest(outputTables, "", rText, rlog, httpmethod, false, queryType);
			} else if (httpmethod.Equals("GET")) {
				r = sendRequest(outputTables, "", rText, rlog, "GET", false, queryType);
			} else if (httpmethod.Equals("PUT")) {
				r = sendRequest(outputTables, pd, rText, rlog, "PUT", false, queryType);
			} else {
				rText.W("x-http-method", httpmethod);
				r = sendRequest(outputTables, "", rText, rlog, "POST", false, queryType);
			}

			byte[] b = r.Payload;

			//check to see if we are only supposed to return the count:
			if (!StringHelper.IsNullOrEmpty(count) && count.ToLower().Equals("countonly")) {
				int skipCount = 0;
				if (r.Payload.Length >= 3) {
					if (b[0] == bytes[0] && b[1] == bytes[1] && b[2] == bytes[2]) {
						//We are dropping the byte order mark
						skipCount = 3;
					}
				}
				Context.GetWorkItem().SetReadOnly(true);
				Context.GetWorkItem().PutValue("count", StringHelper.jP(b, skipCount, b.Length - skipCount));
				//Build the response columns.			
				Context.PushResult();
				return;
			}
		}

		/// <summary>
		/// Returns null until LoadMetadata has fetched metadata over HTTP, and again after
		/// ClearMetadata.
		/// </summary>
		public virtual QueryNode GetMetadata()
		{
			return _metaData;
		}

		public virtual void ClearMetadata()
		{
			_metaData = null;
		}

		/// <param name="success"></param>
		public void LoadMetadata(bool success) {
			// Sets PayloadFormat to XML for this call and every later call on the instance. The
			// parser receives the version as text, so auto arrives as "-1". A _metadatafile
			// variable goes to OnValueChanged and the model is finalized without any request.
			this.PayloadFormat = "XML";
			setEncoding(Context.GetVariable("charset"));
			ODataMetadataParser r = new ODataMetadataParser(Context);
			r.SetODataVersion("" + this.ODataVersion);
			r.SetPayloadFormat(this.PayloadFormat);
			r.SetResolveTargets(success);

			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("_metadatafile"))) {
				r.OnValueChanged(Context.GetVariable("_metadatafile"));
				r.FinalizeModel();
			} else {
				//set the url for the metadata endpoint
				string murl = "";
				// URL priority is _odataserviceurl, then ServiceRoot, then url; BuildUrl appends
				// $metadata and any customurlparams to each.
				if (!StringHelper.IsNullOrEmpty(Context.GetVariable("_odataserviceurl"))) {
					murl = BuildUrl(Context.GetVariable("_odataserviceurl"), "metadata");
				} else if (!StringHelper.IsNullOrEmpty(this.ServiceRoot)) {
					murl = BuildUrl(this.ServiceRoot, "metadata");
				} else {
					murl = BuildUrl(Context.GetVariable("url"), "metadata");
				}

				HttpRequest rText = new HttpRequest(Context.GetVariables());
				AddODataVersion(rText);
				// Any accept entry in the request's MQ collection is removed before the metadata
				// fetch.
				if (rText.MQ().Contains("accept")) {
					rText.MQ().Remove("accept");
				}

				// The parser serves as the response sink; its metadata is read into _metaData
				// before ClearMetadata is called on it, and only then is the model finalized.
				sendRequest(murl, "", rText, r, "GET", false, "");
				_metaData = r.GetMetadata();

				r.ClearMetadata();
				r.FinalizeModel();
			}
		}

		public void ReadServiceDocument() {
			ReadServiceDocument(true);
		}

		/// <summary>
		/// Fetches the service document through a TablesFeedReader and stores the buffered feed
		/// data in the _odatatablefeeddata property. getMetaData decides whether the reader
		/// processes entries, and the public overload passes true.
		/// </summary>
		private void ReadServiceDocument(bool getMetaData) {
			setEncoding(Context.GetVariable("charset"));
			HttpRequest rText = new HttpRequest(Context.GetVariables());
			
			//Lets make sure the full URL is specified
			string outputTables = "";
			// _odataserviceurl is used as given, while ServiceRoot and url first pass through
			// ValidateURL.
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("_odataserviceurl"))) {
				outputTables = Context.GetVariable("_odataserviceurl");
			} else if (!StringHelper.IsNullOrEmpty(this.ServiceRoot)) {
				outputTables = ValidateURL(this.ServiceRoot);
			} else {
				outputTables = ValidateURL(Context.GetVariable("url"));
			}

			//Update the odataserviceurl in case user didnt use baseurl
			if (StringHelper.IsNullOrEmpty(ServiceRoot)) {
				this.ServiceRoot = outputTables;
			}

			//Now add the headers
			if (this.PayloadFormat.Equals("ATOM") || this.PayloadFormat.Equals("XML")) {
				rText.W("accept", "application/atom+xml,application/atomsvc+xml,application/xml");
			} else if (this.PayloadFormat.Equals("JSON")) {
				rText.MQ().s("accept", "application/json");
			}
			this.AddODataVersion(rText);

			// allowresourceurl defaults to false, which skips the second request below.
			bool allowResourceUrl = StringHelper.ToBool(Context.GetVariable("allowresourceurl"), false);

			TablesFeedReader rlog = new TablesFeedReader(Context);
			rlog.SetProcessEntries(getMetaData);
			rlog.ServiceRoot = outputTables;

			// The reader's root always ends with a slash, while the request URL is left exactly as
			// given.
			if (!rlog.ServiceRoot.EndsWith("/")) {
				rlog.ServiceRoot = rlog.ServiceRoot + "/";
			}

			string orig_url = "";

			// customurlparams is appended after the reader's root was fixed, so the query string
			// never becomes part of that root.
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("customurlparams"))) {
				outputTables = outputTables + "?" + Context.GetVariable("customurlparams");
			}

			sendRequest(outputTables, "", rText, rlog, "GET", false, "");

			bool servicefound = false;
			// When allowresourceurl is true and HasDepth reports true, the first reply is read as
			// a feed and flushed. The URL is then cut after its last slash and fetched again with
			// a reset reader; for example, .../Service.svc/Products becomes .../Service.svc/. A
			// failure of that second request is swallowed, and the first result stands.
			if (allowResourceUrl) {

				servicefound = rlog.HasDepth();

				if (servicefound) {
					rlog.ReadFeed(rlog.GetFeedMarkup(), rlog.PayloadFormat);
					rlog.FlushEntries();

					//Get the last index of the "/"
					orig_url = TextHelper.Substring(outputTables, 0, outputTables.LastIndexOf('/') + 1);
					try {
						//Now pull the information
						rlog.ServiceRoot = orig_url;
						if (!rlog.ServiceRoot.EndsWith("/")) {
							rlog.ServiceRoot = rlog.ServiceRoot + "/";
						}

						rlog.Reset();

						sendRequest(orig_url, "", rText, rlog, "GET", false, "");
						// Only a successful second request stores the trimmed URL as the
						// _odataserviceurl property.
						Context.SetProperty("_odataserviceurl", orig_url);
					} catch (Exception) {
						//if we couldn't detect the service root we just take the original url that was specified and run with it.
					}
				}
			}
			rlog.FlushEntries();

			// A result is pushed only when the reader buffered feed data; an empty buffer produces
			// no row.
			if (rlog.GetBuffer().Length > 0) {
				Context.SetProperty("_odatatablefeeddata", rlog.GetBuffer());
				Context.PushResult();
			}
		}

		/// <param name="httpmethod"></param>
		public void InsertEntity(string httpmethod) {
			// Creates an entity with POST by default, PUT, or another verb sent as POST with
			// x-http-method. An empty PayloadFormat is set to XML here, and that choice persists
			// for later calls.
			setEncoding(Context.GetVariable("charset"));
			HttpRequest rText = new HttpRequest(Context.GetVariables());
			if (this.PayloadFormat.Equals("")) {
				this.PayloadFormat = "XML";
			}
			
			//reset httpmethod if it is null
			if (StringHelper.IsNullOrEmpty(httpmethod)) {
				httpmethod = "POST";
			} else {
				httpmethod = httpmethod.ToUpper();
			}

			//Construct the url
			string outputTables = "";
			if (!StringHelper.IsNullOrEmpty(this.ServiceRoot)) {

				// The insert query type appends the URL-encoded entityset and any customurlparams.
				outputTables = BuildUrl(this.ServiceRoot, "insert");
			} else {
				outputTables = BuildUrl(Context.GetVariable("url"), "insert");
			}

			//add auth
			AddAuthHeader(rText, outputTables);
			// Must run before the body is built, because the builders read PropertyDefinitions; it
			// throws when the propertyname, propertyvalue and propertytype counts differ.
			this.ParseProperties();

			string pd = Context.GetVariable("postdata");
			if (pd == null) {
				pd = "";
			}

			AddResponseHeader(rText);
			AddODataVersion(rText);

			// The insert body is built from the parsed properties when no "postdata" is given.
			string prefix = GetLink(Context);
			//Add the headers, create the response and return it
			if (this.PayloadFormat.Equals("ATOM") || this.PayloadFormat.Equals("XML")) {
				rText.lJ("application/atom+xml");
			} else {
				rText.lJ("application/json");
			}

			// A non-empty postdata is sent verbatim. Otherwise the body is generated from
			// PropertyDefinitions with the date patterns and timezone, and JSON bodies also
			// receive excludeType, which defaults to false.
			if (StringHelper.IsNullOrEmpty(pd)) {
				if (this.PayloadFormat.Equals("ATOM") || this.PayloadFormat.Equals("XML")) {
					pd = ODataFormatter.BuildEntryXml("", prefix, "", Context.GetVariable("schemanamespace"), Context.GetVariable("entityname"), PropertyDefinitions, ODataVersion, DateFormat, DateTimeFormat, DateTimeOffsetFormat, TimezoneConversion, "insert");
				} else {
					pd = ODataFormatter.BuildJsonEntry("", prefix, "", Context.GetVariable("schemanamespace"), Context.GetVariable("entityname"), PropertyDefinitions, ODataVersion, DateFormat, DateTimeFormat, DateTimeOffsetFormat, StringHelper.ToBool(Context.GetVariable("excludeType"), false), TimezoneConversion, "insert");
				}
			}
			
			// The reader is enabled in the same way as for id lookups in ExecuteRequest.
			ODataResponseReader rlog = new ODataResponseReader(Context);
			rlog.Enabled = true;

			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("collectionformat"))) {
				rlog.CollectionFormat = Context.GetVariable("collectionformat").ToLower();
			}

			ResponseBuffer r = null;
			if (httpmethod.Equals("POST")) {
				r = sendRequest(outputTables, pd, rText, rlog, "POST", false, "");
			} else if (httpmethod.Equals("PUT")) {
				r = sendRequest(outputTables, pd, rText, rlog, "PUT", false, "");
			} else {
				rText.W("x-http-method", httpmethod);
				r = sendRequest(outputTables, pd, rText, rlog, "POST", false, "");
			}

			// Status and headers are read from the handler that sendRequest stored in the returned
			// buffer.
			HttpRequestHandler bot = r.Context;

			// An etag header in the reply is copied to the entry:entry_etag property.
			if (bot.GetResponseHeaders().ContainsKey("etag")) {
				Context.SetProperty("entry:entry_etag", (string)bot.GetResponseHeaders().r("etag"));
			}

			// A 204 reply gives the reader no body, so a row is pushed here explicitly, carrying
			// odata-entityid as id when that header is present.
			if (bot.GetStatusCode() == 204) {
				if (bot.GetResponseHeaders().ContainsKey("odata-entityid")) {
					Context.SetProperty("id", (string)bot.GetResponseHeaders().r("odata-entityid"));
				}
				Context.PushResult();
			}
		}
		
		/// <param name="httpmethod"></param>
		public void UpdateEntity(string httpmethod) {
			setEncoding(Context.GetVariable("charset"));
			HttpRequest rText = new HttpRequest(Context.GetVariables());
			
			//reset dataformat if it is null
			if (this.PayloadFormat.Equals("")) {
				this.PayloadFormat = "XML";
			}
			
			//reset httpmethod if it is null
			if (StringHelper.IsNullOrEmpty(httpmethod)) {
				if (this.ODataVersion >= 3) {
					httpmethod = "PATCH";
				} else {
					httpmethod = "MERGE";
				}
				
			} else {
				httpmethod = httpmethod.ToUpper();
			}

			//Construct the url
			string outputTables = "";
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("id"))) {
				outputTables = ValidateURL(Context.GetVariable("id"));
			} else {
				throw new ClientException("You must specify the id in order to perform an update operation.");
			}

			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("customurlparams"))) {
				outputTables = outputTables + "?" + Context.GetVariable("customurlparams");
			}
			//add auth
			AddAuthHeader(rText, outputTables);
			AddResponseHeader(rText);
			AddODataVersion(rText);
			//Add the headers, create the response and return it
			if (this.PayloadFormat.Equals("JSON")) {
				rText.lJ("application/json");
			} else {
				rText.lJ("application/xml");
			}

			// Concurrency checking is on unless useetags parses as false. The etag variable, or *
			// when it is empty, is passed to W as If-Match, and under HTTP rules * matches any
			// current version.
			bool useeTags = true;

			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("useetags"))) {
				useeTags = BooleanParser.IsTrue(Context.GetVariable("useetags"));
			}

			if (useeTags) {
				if (!StringHelper.IsNullOrEmpty(Context.GetVariable("etag"))) {
					rText.W("If-Match", Context.GetVariable("etag"));
				} else {
					rText.W("If-Match", "*");
				}
			}
			
			this.ParseProperties();
			
			string pd = Context.GetVariable("postdata");
			if (pd == null) {
				pd = "";
			}

			string link = this.GetLink(Context);
			//Add the headers, create the response and return it
			if (this.PayloadFormat.Equals("ATOM") || this.PayloadFormat.Equals("XML")) {
				rText.lJ("application/atom+xml");
			} else {
				rText.lJ("application/json");
			}
			
			//Construct the post data or content (when none is given)
			if (StringHelper.IsNullOrEmpty(pd)) {
				if (this.PayloadFormat.Equals("ATOM") || this.PayloadFormat.Equals("XML")) {
					pd = ODataFormatter.BuildEntryXml(outputTables, link, "", Context.GetVariable("schemanamespace"), Context.GetVariable("entityname"), PropertyDefinitions, ODataVersion, DateFormat, DateTimeFormat, DateTimeOffsetFormat, TimezoneConversion, "update");
				} else {
					pd = ODataFormatter.BuildJsonEntry("", link, "", Context.GetVariable("schemanamespace"), Context.GetVariable("entityname"), PropertyDefinitions, ODataVersion, DateFormat, DateTimeFormat, DateTimeOffsetFormat, StringHelper.ToBool(Context.GetVariable("excludeType"), false), TimezoneConversion, "insert");
				}
			}

			// POST, PATCH and PUT go out unchanged, and MERGE or any other verb is sent as POST
			// with x-http-method. No sink is passed, so the reply is not parsed, and the "id" key
			// output turns a 404 into a ConnectorFaultException.
			if (httpmethod.Equals("POST") || httpmethod.Equals("PATCH") || httpmethod.Equals("PUT")) {
				sendRequest(outputTables, pd, rText, null, httpmethod, false, "id");	
			} else {
				rText.W("x-http-method", httpmethod);
				sendRequest(outputTables, pd, rText, null, "POST", false, "id");	
			}

			//Else send the message to print the response columns.
			Context.SetProperty("success", "true");
			Context.SetProperty("id", Context.GetVariable("id"));
			Context.PushResult();
		}
		
		/// <param name="httpmethod"></param>
		public void DeleteEntity(string httpmethod) {
			// Deletes the entity at the id URL, using DELETE by default; POST stays POST and other
			// verbs go out as POST with x-http-method. The If-Match rules are the same as in
			// UpdateEntity, and no result row is pushed.
			setEncoding(Context.GetVariable("charset"));
			HttpRequest rText = new HttpRequest(Context.GetVariables());
			string outputTables = "";
			
			//reset httpmethod if it is null
			if (StringHelper.IsNullOrEmpty(httpmethod)) {
				httpmethod = "DELETE";
			} else {
				httpmethod = httpmethod.ToUpper();
			}
			
			//Construct the url
			
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("id"))) {
				outputTables = ValidateURL(Context.GetVariable("id"));
			} else {
				throw new ClientException("You must specify the id in order to perform a delete operation.");
			}
			
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("customurlparams"))) {
				outputTables = outputTables + "?" + Context.GetVariable("customurlparams");
			}

			AddAuthHeader(rText, outputTables);

			AddODataVersion(rText);

			bool useeTags = true;

			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("useetags"))) {
				useeTags = BooleanParser.IsTrue(Context.GetVariable("useetags"));
			}

			if (useeTags) {
				if (!StringHelper.IsNullOrEmpty(Context.GetVariable("etag"))) {
					rText.W("If-Match", Context.GetVariable("etag"));
				} else {
					rText.W("If-Match", "*");
				}
			}

			if (httpmethod.Equals("POST")) {
				sendRequest(outputTables, "", rText, null, "POST", false, "id");	
			} else if (httpmethod.Equals("DELETE")) {
				sendRequest(outputTables, "", rText, null, "DELETE", false, "id");	
			} else {
				rText.W("x-http-method", httpmethod);
				sendRequest(outputTables, "", rText, null, "POST", false, "id");	
			}
		}

		public void ExecuteBatch() {
			// Sends postdata as one multipart request to the $batch path under ServiceRoot or url.
			// The body is not built here, so its boundary has to match batch_ followed by batchid.
			HttpRequest rText = new HttpRequest(Context.GetVariables());
			string outputTables = "";

			//Construct the url - Ex: http://foo.example/Northwind.svc/$batch?customurlparams
			if (!StringHelper.IsNullOrEmpty(this.ServiceRoot)) {
				outputTables = this.ServiceRoot + (this.ServiceRoot.EndsWith("/") ? "" : "/") + "$batch";
			} else {
				outputTables = Context.GetVariable("url") + (Context.GetVariable("url").EndsWith("/") ? "" : "/") + "$batch";
			}

			//Add additional URL parameters here like $format
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("customurlparams"))) {
				outputTables = outputTables + "?" + Context.GetVariable("customurlparams");
			}

			// continueonerror adds the Prefer value only from version 4 upward, and below it
			// decides whether a failing part is pushed as a row or thrown.
			bool continueOnError = false;
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("continueonerror"))) {
				continueOnError = StringHelper.ToBool(Context.GetVariable("continueonerror"), false);
			}

			AddODataVersion(rText);

			if (ODataVersion >= 4 && continueOnError) {
				rText.W("Prefer", "odata.continue-on-error=\"true\"");
			}

			string batchPostData = Context.GetVariable("postdata");
			
			string batchId = Context.GetVariable("batchid");

			//Add a batch specific content-type
			rText.lJ("multipart/mixed; boundary=batch_" + batchId);

			// outputAsString is true and no sink is passed, so the reply comes back in the
			// buffer's Text.
			ResponseBuffer rtnHash = sendRequest(outputTables, batchPostData, rText, null, "POST", true, "");

			//parse out the response
			string responseBody = rtnHash.Text;
			// The whole reply body is wrapped in a ResultCollection, and each item is scanned for
			// a content type and a payload.
			ResultCollection tokenHash = new ResultCollection();
			tokenHash.AddItem(responseBody);
			tokenHash.CommitItems();

			string odatatype = "";
			EventQueue responses = new EventQueue();

			for (int i = 0; i < tokenHash.GetCount(); i++) {
				//We will look for the content type to see if it is ATOM, check for XML, if it has xml include it in the response list - END
				string s = StringHelper.Wq(tokenHash.GetItemBytes(i));
				string[] responseLines = StringHelper.sZ(s, "\r\n");
				for (int x = 0; x < responseLines.Length; x++) {
					// odatatype is fixed by the first content-type line only; json is tested after
					// atom and xml, so it wins when both appear on that line.
					if (odatatype.Equals("") && responseLines[x].ToLower().StartsWith("content-type:")) { //just look for the first instance
						if (responseLines[x].IndexOf("atom") > 0 || responseLines[x].IndexOf("xml") > 0) {
							odatatype = "XML";
						}
						if (responseLines[x].IndexOf("json") > 0) {
							odatatype = "JSON";
						}
					}
				}

				// Everything after the first blank line is kept, starting from its second CRLF;
				// for example, "HTTP/1.1 200 OK\r\n\r\nbody" keeps "\r\nbody".
				if (s.IndexOf("\r\n\r\n") > -1) {
					responses.Add(TextHelper.Substring(s, s.IndexOf("\r\n\r\n") + 2));
				}
			}

			// Each kept part goes through BuildErrorMessage with the error XPaths. An error
			// becomes an error_message row under continueOnError and is thrown otherwise; an empty
			// part or a lone CRLF reports success, and anything else is streamed through a fresh
			// reader.
			for (int i = 0; i < responses.F(); i++) {
				ODataResponseReader rlog = new ODataResponseReader(Context);
				rlog.SetPayloadFormat(odatatype);
				string response = (string)responses.vJ(i);

				string cex = DocumentMapper.BuildErrorMessage(response, odatatype, "", "", StringHelper.Wf(ErrorXPaths.MessageXPaths), StringHelper.Wf(ErrorXPaths.CodeXPaths), null);

				if (!StringHelper.IsNullOrEmpty(cex) && continueOnError) {
					Context.SetProperty("error_message", cex);
					Context.PushResult();
				} else {
					if (!StringHelper.IsNullOrEmpty(cex)) {
						throw new ClientException(cex);
					}
					if (StringHelper.IsNullOrEmpty(response) || response.Equals("\r\n")) {
						Context.SetProperty("success", "true");
						Context.PushResult();
					} else {
						rlog.IsStreaming = true;
						rlog.ProcessText(response);
						rlog.Finish();
					}
				}
			}
		}

		/// <summary>
		/// Generic get call to a specified URL
		/// </summary>
		/// <param name="url"></param>
		public void InvokeOperation(string url) {
			// Sends the given URL with the httpmethod variable and postdata and lets an
			// ODataResponseReader parse the reply. Only the version values and a content type
			// chosen by PayloadFormat are added; no accept value or digest header is set.
			setEncoding(Context.GetVariable("charset"));
			HttpRequest rText = new HttpRequest(Context.GetVariables());
			string httpmethod = Context.GetVariable("httpmethod");

			//Now we will actually pull down the resource
			//add header information
			ODataResponseReader rlog = new ODataResponseReader(Context);

			AddODataVersion(rText);

			//And POST DATA
			url = StringHelper.Replace(url, "&apos;", "'");
			string pd = Context.GetVariable("postdata");
			if (StringHelper.IsNullOrEmpty(pd))
				pd = "";

			if (this.PayloadFormat.Equals("ATOM") || this.PayloadFormat.Equals("XML")) {
				rText.lJ("application/atom+xml");
			} else {
				rText.lJ("application/json");
			}
			
			sendRequest(url, pd, rText, rlog, httpmethod, false, "");
		}
		
		/// <summary>
		/// This method will post a request for an associated listing (aka navigation set)
		/// </summary>
		/// <param name="url"></param>
		/// <param name="navigationset"></param>
		public void LoadLinks(string url, string navigationset) {
			// Lists the links of a navigation property: below version 4 it requests
			// url/$links/name, and from version 4 url/name/$ref/. The text reply is parsed by
			// content type with path maps that emit each link's URL as uri; any other content type
			// produces nothing.
			HttpRequest rText = new HttpRequest(Context.GetVariables());
			
			if (!url.EndsWith("/")) {
				url = url + "/";
			}
			string nextURL = url + "$links/" + navigationset;
			if (ODataVersion >= 4) {
				nextURL = url + navigationset + "/$ref/";
			}

			ResponseBuffer r = this.sendRequest(nextURL, "", rText, null, "GET", true, "");

			string contentType = r.Context.GetContentTypeHeader();
			
			ValueList<string> links = new ValueList<string>();
			NameValueStore idpaths = new NameValueStore();

			if (contentType.Contains("json")) {
				JsonToXmlWriter jsonParser = new JsonToXmlWriter(Context);
				links.Add("/json"); // for case of link being on the same JSON path
				links.Add("/json/value"); // OData 4 values
				idpaths.s("/json/url", "uri");
				idpaths.s("/json/value/url", "uri");
				idpaths.s("/json/[@odata.id]", "uri");
				idpaths.s("/json/value/[@odata.id]", "uri");

				jsonParser.SetWriteValues(false);
				jsonParser.SetNameMap(idpaths);
				jsonParser.SetContentType(contentType);
				jsonParser.SetPaths(links);
				jsonParser.ParseString(r.Text);

				jsonParser.Flush();
			} else if (contentType.Contains("xml")) {
				XmlStreamConverter xmlParser = new XmlStreamConverter(Context);
				links.Add("/uri");
				links.Add("/links/uri");
				links.Add("/feed/ref"); //sharepoint non-standard
				links.Add("/ref");
				idpaths.s("/links/uri", "uri");
				idpaths.s("/uri", "uri");
				idpaths.s("/ref@id", "uri");
				idpaths.s("/feed/ref@id", "uri");

				xmlParser.SetEmitValues(false);
				xmlParser.SetPathMap(idpaths);
				xmlParser.SetContentType(contentType);
				xmlParser.InitializePaths(links);
				xmlParser.ParseMarkup(r.Text);
				xmlParser.EndDocument(); 
			}
		}

		/// <summary>
		/// Links url to resourceurl. Unlike LoadLinks and DeleteLink, url is not given a trailing
		/// slash here, so it must already end with one.
		/// </summary>
		public void AddLink(string url, string resourceurl, string resourcename) {
			setEncoding(Context.GetVariable("charset"));
			HttpRequest rText = new HttpRequest(Context.GetVariables());
			rText.lJ("application/xml");

			string uri = url + "$links/" + resourcename;
			if (ODataVersion >= 4) {
				uri = url + resourcename + "/$ref/";
			}
			string httpmethod = "POST";
			if (!StringHelper.IsNullOrEmpty(Context.GetVariable("method"))) {
				httpmethod = Context.GetVariable("method");
			}

			// PayloadFormat is overwritten with the lower-cased format variable, and that value
			// persists for later calls.
			PayloadFormat = Context.GetVariable("format").ToLower();
			string postdata = "";
			// Below version 4 the body uses a url property or a uri element; from version 4 it
			// uses @odata.id or a ref element with an id attribute. A format containing neither
			// json nor xml sends an empty body.
			if (PayloadFormat.Contains("json")) {
				rText.lJ("application/json");
				if (ODataVersion < 4) {
					postdata = "{ \"url\": \"" + resourceurl + "\" }";
				} else {
					postdata = "{ \"@odata.id\": \"" + resourceurl + "\" }";
				}
			} else if (PayloadFormat.Contains("xml")) {
				rText.lJ("application/xml");
				if (ODataVersion < 4) {
					postdata = "<uri xmlns=\"http://schemas.microsoft.com/ado/2007/08/dataservices\">" +
						  resourceurl + "</uri>";
				} else {
					postdata = "<ref xmlns=\"http://docs.oasis-open.org/odata/ns/metadata\" id=\"" +
						  resourceurl + "\"/>";
				}
			}
			
			sendRequest(uri, postdata, rText, null, httpmethod, false, "");
		}

		public void DeleteLink(string url, string resourcename) {
			setEncoding(Context.GetVariable("charset"));
			HttpRequest rText = new HttpRequest(Context.GetVariables());

			if (!url.EndsWith("/")) {
				url = url + "/";
			}

			// Example for version 4: url .../Orders(1)/, destinationentityset Items and
			// resourcename X give .../Orders(1)/Items/$ref?$id=X; with an empty resourcename the
			// ?$id part is dropped.
			string uri = url + "$links/" + resourcename;
			if (ODataVersion >= 4) {
				uri = url + Context.GetVariable("destinationentityset") + "/$ref" + (StringHelper.IsNullOrEmpty(resourcename) ? "" : "?$id=" + resourcename);
			}

			rText.iO(uri);
			sendRequest(uri, "", rText, null, "DELETE", false, "");
		}
		
		#region Utility methods

		/// <param name="url"></param>
		/// <returns></returns>
		private string ValidateURL(string url) {
			//check for http or https in the url - if it exists return the url else throw ClientException
			string outputTables;
			if (!(url.ToLower().IndexOf("https://") != -1 || url.ToLower().IndexOf("http://") != -1)) {
				throw new ClientException("The url must be a valid http or https url.");
			} else {
				outputTables = url;
			}
			return outputTables;
		}

		/// <param name="url"></param>
		/// <param name="querytype"></param>
		/// <returns></returns>
		public string BuildUrl(string url, string querytype) {
			// Builds the request URL for a query type: metadata appends $metadata, insert appends
			// the encoded entityset, and search, id and entityhref produce a query string; any
			// other type returns an empty string. A trailing slash is added except for id and
			// entityhref, whose URL is used as given.
			string outputTables = this.ValidateURL(url);

			string queryString = "";
			
			if (!outputTables.EndsWith("/") && (!querytype.Equals("id") && !querytype.Equals("entityhref"))) {
				outputTables += "/";
			}

			if (querytype.Equals("metadata")) {
				queryString = outputTables + "$metadata";
				if (!StringHelper.IsNullOrEmpty(Context.GetVariable("customurlparams"))) {
					queryString = queryString + "?" + Context.GetVariable("customurlparams");
				}
			} else if (querytype.Equals("insert")) {
				queryString = outputTables + StringHelper.UrlEncode(Context.GetVariable("entityset"));
				if (!StringHelper.IsNullOrEmpty(Context.GetVariable("customurlparams"))) {
					queryString = queryString + "?" + Context.GetVariable("customurlparams");
				}
			} else if (querytype.Equals("search") || querytype.Equals("id") || querytype.Equals("entityhref")) {

				//If direct url is specified - return it
				if (!StringHelper.IsNullOrEmpty(Context.GetVariable("directurl"))) {
					// directurl bypasses every query option below.
					queryString = this.ValidateURL(Context.GetVariable("directurl"));
				} else {
					string prefix = "";
					string expandClause = "";
					if (!StringHelper.IsNullOrEmpty(Context.GetVariable("expand"))) {
						expandClause = Context.GetVariable("expand");
						if (expandClause.StartsWith("Inline")) {
							//Don't need the first term in the expand clause - it has already been checked
							expandClause = TextHelper.Substring(expandClause, 6, expandClause.Length);
							expandClause = StringHelper.Replace(expandClause, ",Inline", "");
						}
					}

					string count = Context.GetVariable("count");

					// id URLs receive only ? plus expand and the custom options. entityhref and
					// search also receive the count, $apply, $select, $filter, $orderby, $skip and
					// $top options, each followed by &.
					if (querytype.Equals("id")) {
						prefix = outputTables + "?";
					} else {
						if (querytype.Equals("entityhref")) {
							prefix = outputTables;
						} else {
							//Here we will get the entityset and key:value pairs - this defines our query
							if (StringHelper.IsNullOrEmpty(Context.GetVariable("entityset"))) {
								throw new ClientException("Either specify a directurl, or enter the entityset and url to the Odata services file.");
							}

							prefix = outputTables + StringHelper.UrlEncode(Context.GetVariable("entityset"));
						}

						// countonly targets /$count and later suppresses orderby, skip, top and
						// expand. inlinecount adds $count=true from version 4 upward and
						// $inlinecount=allpages before that.
						if (!StringHelper.IsNullOrEmpty(count) && count.ToLower().Equals("countonly")) {
							//In this case I need to hardcode this for a count only request
							prefix += "/$count?";
						} else {
							prefix += "?";
						}

						if (!StringHelper.IsNullOrEmpty(count) && count.ToLower().Equals("inlinecount")) {
							if (ODataVersion >= 4) {
								prefix += "$count=true&";
							} else {
								prefix += "$inlinecount=allpages&";
							}
						}

						//BEGIN PROTOCOL PARAMS
						//if apply was set and is not null
						if (!StringHelper.IsNullOrEmpty(Context.GetVariable("apply"))) {
							// $apply is appended without URL encoding, while select, filter,
							// orderby, skip, top and expand are encoded.
							prefix = prefix + "$apply=" + Context.GetVariable("apply") + "&";
						}

						//if select was set and is not null
						if (!StringHelper.IsNullOrEmpty(Context.GetVariable("select"))) {
							//This is a workaround to address the limitations of having long URLs
							if (Context.GetVariable("select").Length < StringHelper.ToInt(Context.GetVariable("maxselectlength"), 1000)) {
								prefix = prefix + "$select=" + StringHelper.UrlEncode(StringHelper.Replace(Context.GetVariable("select"), " ", "")) + "&";
							}
						}

						//if filter was set and is not null
						if (!StringHelper.IsNullOrEmpty(Context.GetVariable("filter"))) {
							prefix = prefix + "$filter=" + StringHelper.UrlEncode(Context.GetVariable("filter")) + "&";
						}

						//if orderby was set and is not null
						if (!StringHelper.IsNullOrEmpty(Context.GetVariable("orderby")) && !count.ToLower().Equals("countonly")) {
							prefix = prefix + "$orderby=" + StringHelper.UrlEncode(Context.GetVariable("orderby")) + "&";
						}

						//if skip was set and is not null
						if (!StringHelper.IsNullOrEmpty(Context.GetVariable("skip")) && !count.ToLower().Equals("countonly")) {
							prefix = prefix + "$skip=" + StringHelper.UrlEncode(StringHelper.Replace(Context.GetVariable("skip"), " ", "")) + "&";
						}

						//if top was set and is not null
						if (!StringHelper.IsNullOrEmpty(Context.GetVariable("top")) && !count.ToLower().Equals("countonly")) {
							prefix = prefix + "$top=" + StringHelper.UrlEncode(StringHelper.Replace(Context.GetVariable("top"), " ", "")) + "&";
						}
					}
					//Expand clause valid even if using idtype search method
					if (!StringHelper.IsNullOrEmpty(expandClause) && !count.ToLower().Equals("countonly")) {
						prefix = prefix + "$expand=" + StringHelper.UrlEncode(expandClause) + "&";
					}

					//Other URL params if needed - make sure it starts with a &
					if (!StringHelper.IsNullOrEmpty(Context.GetVariable("customqueryoptions"))) {
						// customqueryoptions loses one leading & because prefix already ends with
						// & or ?; customurlparams and skiptoken are appended raw, so they must
						// carry their own separators.
						string custom = Context.GetVariable("customqueryoptions");
						if (custom.StartsWith("&")) {
							custom = TextHelper.Substring(custom, 1, custom.Length - 1);
						}
						prefix += custom;
					}

					if (!StringHelper.IsNullOrEmpty(Context.GetVariable("customurlparams"))) {
						prefix += Context.GetVariable("customurlparams");
					}

					if (!StringHelper.IsNullOrEmpty(Context.GetVariable("skiptoken"))) {
						prefix += Context.GetVariable("skiptoken");
					}

					// Example: entityset Products with top 5 yields root/Products?$top=5&, and
					// this trims the final &.
					if (prefix.EndsWith("&")) {
						prefix = TextHelper.Substring(prefix, 0, prefix.Length - 1);
					}

					queryString = prefix;
				}

			}
			return queryString;
		}

		private void AddAuthHeader(HttpRequest rText, string url) {
			// Applies only when usesponlineauth is true and the URL contains /_api/. For
			// .../sites/a/_api/web/lists, cutIndex ends at /_api/ and the contextinfo request goes
			// to .../sites/a/_api/contextinfo. A FormDigestValue found in that reply is passed to
			// W as X-RequestDigest.
			if (StringHelper.ToBool(Context.GetVariable("usesponlineauth"), false) && url.IndexOf("/_api/") > -1) {				
				string cutIndex = TextHelper.Substring(url, 0, url.IndexOf("/_api/") + 6);
				string origUrl = rText.eY();
				rText.iO(cutIndex + "contextinfo");
				HttpRequestHandler contextInfo = new HttpRequestHandler(rText);
				rText.iO(origUrl);
				HttpExecutor executor = new HttpExecutor();
				string bot = executor.P(contextInfo);
				MetadataReader reader = new MetadataReader();
				reader.SetValue(bot);

				if (reader.CheckValue("/GetContextWebInformation/FormDigestValue")) {
					reader.SetStringValue("/GetContextWebInformation/FormDigestValue");
					rText.W("X-RequestDigest", reader.GetStringJq());
				}
			}
		}
		
		/// <summary>
		/// The single sender used by every operation. It adds OAuth authorization when token or
		/// oauthaccesstoken is set, builds an HttpRequestHandler with the body and keeps it in the
		/// returned buffer's Context, and connects an HttpResponseHandler to the sink when one is
		/// given. countonly fills Payload, outputAsString fills Text, and otherwise ExecuteMethod
		/// runs and the sink receives the output.
		/// </summary>
		private ResponseBuffer sendRequest(string oDataConnectionString, string postdata, HttpRequest rText, IMetadataContentSink rlog, string restVerb, bool outputAsString, string keyoutput) {
			ResponseBuffer rtnBot = new ResponseBuffer();
			HttpRequestHandler bot = null;
			
			HttpResponseHandler dmxp = null;
			try {
				bool hasToken = !StringHelper.IsNullOrEmpty(Context.GetVariable("token")) || !StringHelper.IsNullOrEmpty(Context.GetVariable("oauthaccesstoken"));
				if (hasToken) {
					BuilderState attributes = this.Context.CreateItem();
					StringHelper.jL(Context.GetVariables(), attributes, false);
					OAuthFlow.LoadOAuthSettings(attributes);
					OAuthContext rauto = OAuthContext.CreateFromParameters(attributes);
					rauto.SetSettings(Context);
					// A POST-signed value is always passed as Authorization, and for GET a
					// GET-signed value follows under the same name. With
					// UseLowerCaseForBearerToken, a value starting with Bearer gets a lower-case
					// first letter, so "Bearer abc" becomes "bearer abc".
					rText.W("Authorization", OAuthFlow.BuildSignedUrl(rauto, "POST", oDataConnectionString));
					if (restVerb.Equals("GET")) {
						bool tokenToLower = StringHelper.ToBool(Context.GetVariable("UseLowerCaseForBearerToken"), false);
						string tokenString = OAuthFlow.BuildSignedUrl(rauto, "GET", oDataConnectionString);
						if (tokenToLower && tokenString.StartsWith("Bearer")) {
							tokenString = "b" + TextHelper.Substring(tokenString, 1);
						}
						rText.W("Authorization", tokenString);
					}
				}
				rText.iO(oDataConnectionString);
				bot = rtnBot.Context = new HttpRequestHandler(rText);

				bot.SetRequestBody(postdata);
				
				if (rlog != null) {
					if (StringHelper.ToBool(Context.GetVariable("addHeadersToOutput"), false)) {
						//add the header information to the connection's output
						rlog.tv(true);
						rlog.tJ(bot);
						rlog.tD(oDataConnectionString);
					}
					//now create the output
					dmxp = new HttpResponseHandler(rlog, bot, this.Context.GetVariable("requireheader"));					
					dmxp.SetEncoding(Charset);
				}
				string count = this.Context.GetVariable("count");

				//check to see if we are only supposed to return the count:
				if (!StringHelper.IsNullOrEmpty(count) && count.ToLower().Equals("countonly")) {
					HttpExecutor cGX = new HttpExecutor();
					rtnBot.Payload = cGX.h(bot, restVerb);
				} else if (outputAsString) {
					HttpExecutor cGX = new HttpExecutor();
					rtnBot.Text = cGX.m(bot, restVerb, Context.GetVariable("charset"));
				} else {
					bot.ExecuteMethod(restVerb);
				}

			} catch (CompileException ex) {
				// A CompileException becomes a ConnectorFaultException when an id request returned
				// 404 or when its message matches any keynotfoundmessage entry through jW;
				// otherwise it is rethrown.
				if (bot != null && bot.GetStatusCode() == 404 && "id".Equals(keyoutput)) {
					throw new ConnectorFaultException(StringHelper.GetMessage(ex));
				}
				//search for other keyNotFoundExceptions
				for (int k = 0; k < this.Context.GetVariableIndex("keynotfoundmessage"); k++) {
					string msg = Context.GetVariableAt("keynotfoundmessage", k);
					if (!StringHelper.IsNullOrEmpty(msg) && StringHelper.jW(StringHelper.GetMessage(ex), msg, true)) {
						throw new ConnectorFaultException(StringHelper.GetMessage(ex));
					}
				}
				throw ex;
				
			} catch (System.Exception e) {
				// Any other exception is wrapped in a ClientException carrying its message, except
				// "Interrupted.", which is swallowed and lets the method return the partly filled
				// buffer.
				string exmsg = StringHelper.GetMessage(e);
				 
				if (!exmsg.Equals("Interrupted.")) {
					throw new ClientException(exmsg);
				}
			} finally {
				// Reset runs on the handler whether the request succeeded or threw.
				if (bot != null) {
					bot.Reset();
				}
			}
			
			// An error recorded by the response handler during parsing is raised only after the
			// request has finished and the handler has been reset.
			if (dmxp != null && dmxp.LastError != null) {
				throw dmxp.LastError;
			}
			
			return rtnBot;
		}

		/// <summary>
		/// Sets the encoding to override the default utf-8
		/// </summary>
		/// <param name="ge"></param>
		private void setEncoding(string ge) {
			// Charset changes only for a non-empty value, so an earlier override persists across
			// calls.
			if (!StringHelper.IsNullOrEmpty(ge)) {
				this.Charset = ge;
			}
		}

		/// <param name="con"></param>
		/// <returns></returns>
		private string GetLink(CommandArguments con) {
			// Returns the link variable, or an empty string when it is null or empty.
			return (!StringHelper.IsNullOrEmpty(con.GetVariable("link")) ? con.GetVariable("link") : "");
		}
		#endregion

		#region OData specific methods

		/// <summary>
		/// Gets the name values for each of the properties and values in the connection
		/// </summary>
		protected internal void ParseProperties() {
			// The three variable lists are parallel by index, and entry i of each describes one
			// property. There are four cases by type: a #Collection( type, a dotted name with a
			// type not starting Edm. (a nested path), a type containing .Edm. that does not start
			// with Edm. (an enumeration), and everything else, stored as given.
			int propertyname = Context.GetVariableIndex("propertyname");
			int propertyvalue = Context.GetVariableIndex("propertyvalue");
			int propertytype = Context.GetVariableIndex("propertytype");
			// Unequal counts throw, and the message appends the three counts without separators,
			// so counts 2, 2 and 1 give 221.
			if (propertyname == propertyvalue && propertyvalue == propertytype) {
				for (int i = 0; i < propertyname; i++) {
					ColumnMetadata p = new ColumnMetadata();
					string key = Context.GetVariableAt("propertyname", i);
					string type = Context.GetVariableAt("propertytype", i);
					p.Caption = Context.GetVariableAt("propertyvalue", i);
					
					// Collection types are stored flat under the full name, even when that name
					// contains dots.
					if (type.IndexOf("#Collection(") == 0) {
						p.InternalColumnName = key;
						p.InternalDataType = type;
						this.PropertyDefinitions.O(p.InternalColumnName, p);
					} else if (type.IndexOf("Edm.") != 0 && key.IndexOf('.') > 0) {
						//process the list of properties with their types
						string[] t1 = StringHelper.jC(type, true, '|');
						
						//now lets process the names
						string[] n2 = StringHelper.jC(key, true, '.');

						// With t1 holding, for instance, [Model.Address, Edm.String] and n2
						// holding [Address, City], end is 2. The loop finds or creates the
						// top-level Address entry typed Model.Address, and City is attached to its
						// NavigationTargets. When either array has one element, the loop is
						// skipped, prevProp stays null and the property is not stored.
						int end= t1.Length < n2.Length ? t1.Length : n2.Length;
						//Store the last property in this
						ColumnMetadata prevProp = null;
						int j;
						for (j = 0; j < end-1; j++){
							string ps = n2[j];
							//If already in the hashtable - take it
							if (prevProp == null && this.PropertyDefinitions.ContainsKey(ps)) {
								prevProp = this.PropertyDefinitions.e(ps);
							} else if (prevProp == null) {
								//make a new ODataProperty
								prevProp = new ColumnMetadata();
								prevProp.InternalColumnName = ps;
								prevProp.InternalDataType = t1[j];
								prevProp.NavigationTargets = new StringDictionary<string, ColumnMetadata>();
								this.PropertyDefinitions.O(prevProp.InternalColumnName, prevProp);
							} else if (prevProp.NavigationTargets.ContainsKey(ps)){
								prevProp = prevProp.NavigationTargets.e(ps);
							} else {
								ColumnMetadata nextProp = new ColumnMetadata();
								nextProp.InternalColumnName = ps;
								nextProp.InternalDataType = t1[j];
								nextProp.NavigationTargets = new StringDictionary<string, ColumnMetadata>(); //hashtable to store the future property value
								
								prevProp.NavigationTargets.O(nextProp.InternalColumnName, nextProp);
								prevProp = nextProp;
							}
						}

						//Now set the last one back on the existing object
						if (prevProp != null) {
							// After the loop j equals end-1, so the last used type and name
							// describe the leaf. A type containing Edm. is cut to start there, so
							// Model.X.Edm.Int32 becomes Edm.Int32.
							string tpe = t1[j];

							//type could have the rest of the schema in it if its complexName
							if (tpe.IndexOf("Edm.") > -1) {
								//we have the entity type and then Edm.<primtitivetype> - we just need the primitivetype
								p.InternalDataType = TextHelper.Substring(tpe, tpe.IndexOf("Edm."));
							} else {
								p.InternalDataType = tpe;
							}

							p.InternalColumnName = n2[j];
							prevProp.NavigationTargets.O(p.InternalColumnName, p);
						}
					} else if (type.IndexOf("Edm.") != 0 && type.IndexOf("Edm.") > -1) {
						//Special case for OData 3.0 and higher handling null type properties in JSON output
						if(PayloadFormat.Equals("JSON")) {
							p.Caption = Context.GetVariableAt("propertyvalue", i);
						}
						// For a type such as Model.Color.Edm.Int32, the part before .Edm.
						// (Model.Color) is kept as the type and the entry is flagged as an
						// enumeration.
						p.InternalColumnName = key;
						p.InternalDataType = TextHelper.Substring(type, 0, type.IndexOf(".Edm."));
						p.IsEnumeration = true;
						this.PropertyDefinitions.O(p.InternalColumnName, p); //add the name corresponding to the value type in case it is null						
					} else {
						p.InternalColumnName = Context.GetVariableAt("propertyname", i);
						p.InternalDataType = Context.GetVariableAt("propertytype", i);
						this.PropertyDefinitions.O(p.InternalColumnName, p);
					}
				}
			} else {
				throw new ClientException("The number of property names, values, and types are not equal. " + propertyname + propertyvalue + propertytype);
			}
		}

		/// <param name="rText"></param>
		private void AddResponseHeader(HttpRequest rText) {
			// appendAcceptHeader defaults to true, and false skips every accept value here. XML
			// requests atom, atomsvc and xml; JSON uses plain application/json from version 4
			// upward, with the UseIdUrl suffix when set. An empty PayloadFormat adds nothing.
			if (StringHelper.ToBool(Context.GetVariable("appendAcceptHeader"), true)) {
				if (this.PayloadFormat.Equals("ATOM") || this.PayloadFormat.Equals("XML")) {
					rText.W("accept", "application/atom+xml,application/atomsvc+xml,application/xml");
				} else {
					if (this.PayloadFormat.Equals("JSON") && ODataVersion >= 4.0) { // JSON light is default in v4
						rText.W("accept", "application/json" + (UseIdUrl ? ";odata.metadata=full" : ""));
					} else if (this.PayloadFormat.Equals("JSON")) {
						rText.W("accept", "application/json" + (UseIdUrl ? ";odata=verbose" : ""));
					}
				}
			}
		}

		/// <param name="rText"></param>
		private void AddODataVersion(HttpRequest rText) {
			// Example: version 3.0 sends Max and MinDataServiceVersion 3.0, version 4 sends
			// OData-MaxVersion 4.0, and 1.0 or -1 (auto) sends nothing.
			if (ODataVersion >= 4) {
				rText.W("OData-MaxVersion", "4.0");
			} else if (ODataVersion >= 2 && ODataVersion < 4) {
				rText.W("MaxDataServiceVersion", GetVersionString(ODataVersion));
				rText.W("MinDataServiceVersion", GetVersionString(ODataVersion));
			}
		}

		/// <param name="odataVersion"></param>
		/// <returns></returns>
		public string GetVersionString(double odataVersion) {
			// Maps a version to 4.0, 3.0, 2.0, 1.0 or auto; AddODataVersion passes the field
			// itself, so 2.5 yields 2.0.
			string v = "4.0";

			if (odataVersion >= 4) {
				v = "4.0";
			} else if (ODataVersion >= 3 && ODataVersion < 4) {
				v = "3.0";
			} else if (ODataVersion >= 2 && ODataVersion < 3) {
				v = "2.0";
			} else if (ODataVersion >= 1) {
				v = "1.0";
			} else {
				v = "auto";
			}

			return v;
			
		}

		public void SetODataVersion(string oVersion) {
			if (!StringHelper.IsNullOrEmpty(oVersion)) {
				// Text after the first ; is dropped, so 3.0;NetFx is cut to 3.0 before it goes to
				// q with the en-US culture. auto in any case sets -1, and empty input leaves the
				// version untouched and logs nothing.
				if (oVersion.IndexOf(';') > 0) {
					oVersion = TextHelper.Substring(oVersion, 0, oVersion.IndexOf(';'));
				}
				if (TextHelper.EqualsIgnoreCase(oVersion, "auto")) {
					this.ODataVersion = -1;
				} else {
					this.ODataVersion = StringHelper.q(oVersion, 3, CultureInfo.GetCultureInfo("en-US"));
				}
				WriteLog(8, "Detected ODataVersion set to: " + (this.ODataVersion == -1 ? "Auto" : "" + this.ODataVersion));
			}
		}

		public void SetPayloadFormat(string format) {
			// JSON and XML are accepted in any case and stored with the casing given; only exactly
			// ATOM maps to XML, and any other value leaves PayloadFormat unchanged. A null format
			// throws from ToUpper.
			if (format.ToUpper().Equals("JSON") || format.ToUpper().Equals("XML")) {
				this.PayloadFormat = format;
			} else if (format.Equals("ATOM")) {
				this.PayloadFormat = "XML";
			}
		}

		protected internal void WriteLog(int logLevel, string message) {
			// Returns early unless logfile and verbosity are both set and verbosity (1 when it is
			// not numeric) is at least logLevel, so verbosity 3 drops the level-8 version message.
			if (StringHelper.IsNullOrEmpty(Context.GetVariable("logfile")) || StringHelper.IsNullOrEmpty(Context.GetVariable("verbosity")) || StringHelper.ToInt(Context.GetVariable("verbosity"), 1) < logLevel) {
				return;
			}
			Logger nlog = Logger.V(Context.GetVariable("logfile"));
			nlog.a(StringHelper.ToInt(Context.GetVariable("verbosity"), 1), message);

		}


		//UTF-8 byte order mark
		private static byte[] bytes = new byte[] { 239, 187, 191 };
		#endregion
	}
}

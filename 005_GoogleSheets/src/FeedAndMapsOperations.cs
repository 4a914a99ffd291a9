/*
 * Implements request-context operations that call Google services. UpdateEntry rewrites an Atom
 * feed entry through its edit link. Directions and DistanceMatrix call the Maps web services over
 * HTTP GET and flatten the XML replies into repeated output rows. DocsServiceBase gives its
 * subclasses a Docs title lookup and builders for Atom entry bodies. Each Execute follows the same
 * order: the ErrorContext.s() and OU step, storing the context in agt, building and sending the
 * request, reading the reply, and only then calling AddOutput. Each BuildDescription returns the
 * matching mirorel:info descriptor of inputs and outputs.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Linq.Expressions;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;


using GoogleSheets;

namespace GoogleSheets
{
	/// <summary>
	/// The update operation is used to change an existing entry of a Google
	/// service feed.  The entry is addressed by its edit link.
    /// The new entry can be given in two different ways. The first is to use the
    /// optional input 'entry'. The value of this input should
    /// be the entire Atom XML definition. The second is to use the
    /// specific inputs (title, content, subtitle), which replace the matching
    /// values of the current entry.
	/// </summary>
	internal class UpdateEntry : FeedEntryOperationBase, IApiMethod
    {
        #region IApiMethod Members
        /// <summary>
        /// This execute method is called when the update operation is
        /// requested.  This operation will update an existing Atom entry.
        /// </summary>
		/// <param name="currentOperationState">
        /// The request context used by this operation.
        /// </param>
        public void Execute(IRequestContext currentOperationState) 
        {
            // keyValuePairList carries the XML body for the update request. insertURL carries
            // response XML: first the fetched entry on the edit path, then the reply to the
            // update.
            string keyValuePairList;
			string serviceKey;
            string insertURL;
            int numLinks;
            int i;

			// When ErrorContext.s() returns true, OU receives the context before any input is read
			// or any request is made.
			bool doorExpression = ErrorContext.s();
			if (doorExpression)
				ErrorContext.OU(currentOperationState, null);
			
			this.agt = currentOperationState;

            // The token is taken once from the 'service' input and reused for both the fetch and
            // the update, so both requests go out with the same token.
            serviceKey = this.GetAuthToken(currentOperationState, currentOperationState.GetInput("service")); 

            keyValuePairList = null;
            insertURL = null;
            // When fY returns false for the 'entry' input, that text is sent unchanged as the
            // update body and the title, content and subtitle inputs are never read. Otherwise the
            // current entry is fetched and edited in place.
            doorExpression = ErrorContext.fY(currentOperationState.GetInput("entry"));
			if (!doorExpression)
			{
				keyValuePairList = currentOperationState.GetInput("entry");
			}
			else
			{
				// fetch the current entry through its edit link
				try
				{
					// A GET on the edit link returns the current entry XML. That XML is the
					// template for the body, so fields without a matching input keep their fetched
					// values.
					insertURL = this.SendRequest(GoogleServiceBase.GetAction, null, 
						serviceKey, currentOperationState.GetInput("editlink"));
				}
				catch (ApiException e)
				{
					// An ApiException from the fetch is rethrown as ParameterMissingException. It
					// is built from insertURL or from the caught exception, depending on what fY
					// returns for insertURL. insertURL still holds what it had before the failed
					// call.
					doorExpression = ErrorContext.fY(insertURL);
					if (!doorExpression)
					{
						throw new ParameterMissingException(insertURL);
					}
					else
					{
						throw new ParameterMissingException(e);
					}
				}
			
                // The fetched XML is handed to FeedCacheSettings. The loop below then walks
                // numLinks items, comparing oi(i) with element names and using oH(i) as the text
                // to replace.
                FeedCacheSettings links = new FeedCacheSettings();
                links.oc(true);
                links.ow("CacheContent=true");
                links.oT(insertURL);
                links.ob("/");
                numLinks = links.E();

                // The comparison uses the lowercased oi(i), so 'Title' and 'TITLE' both select the
                // title branch. Items that match none of content, title or subtitle are passed
                // over.
                for (i = 0; i < numLinks; i++)
                {
                    doorExpression = links.oi(i).ToLower().Equals("content");
                    if (doorExpression)
                    {
                        // When fY returns true for the content input, the fetched content text is
                        // left as it is.
                        doorExpression = ErrorContext.fY(currentOperationState.GetInput("content"));
                        if (!doorExpression)
                        {
                            // String.Replace swaps every occurrence of oH(i) followed directly by
                            // '</content>', not just the first. The new text goes through
                            // EscapeXml so markup characters in the input do not break the body.
                            // Example: if oH(i) is 'Draft' and the content input is 'Final', each
                            // 'Draft</content>' becomes the EscapeXml form of 'Final' followed by
                            // '</content>'.
                            insertURL = insertURL.Replace(links.oH(i) + "</content>", 
                                ErrorContext.EscapeXml(currentOperationState.GetInput("content")) + "</content>");
                        }
                    }
                    else
                    {
                        doorExpression = links.oi(i).ToLower().Equals("title");
                        if (doorExpression)
                        {
                            doorExpression = ErrorContext.fY(currentOperationState.GetInput("title"));
                            if (!doorExpression)
                            {
                                // The title is substituted the same way. Because the match
                                // includes the closing tag, the same text elsewhere in the entry
                                // without '</title>' after it stays unchanged.
                                insertURL = insertURL.Replace(links.oH(i) + "</title>", 
                                    ErrorContext.EscapeXml(currentOperationState.GetInput("title")) + "</title>");
                            }
                        }
                        else
                        {
                            doorExpression = links.oi(i).ToLower().Equals("subtitle");
                            if (doorExpression)
                            {
                                doorExpression = ErrorContext.fY(currentOperationState.GetInput("subtitle"));
                                if (!doorExpression)
                                {
                                    // The subtitle follows the same rule. A subtitle input has no
                                    // effect when no item's oi(i) equals 'subtitle', since
                                    // replacement happens only inside this branch.
                                    insertURL = insertURL.Replace(links.oH(i) + "</subtitle>", 
                                       ErrorContext.EscapeXml(currentOperationState.GetInput("subtitle")) + "</subtitle>");   
                                }
                            }
                        }
                    }
                }
				// The edited XML becomes the update body.
				keyValuePairList = insertURL;
			}
			// Clearing insertURL means the catch below tests only what the update call produced,
			// not the entry XML left over from the fetch branch.
			insertURL = null;
			try
			{
				// UpdateAction sends the body to the same edit link the fetch used. The reply XML
				// is kept in insertURL for the outputs.
				insertURL = this.SendRequest(GoogleServiceBase.UpdateAction, keyValuePairList, 
					serviceKey, currentOperationState.GetInput("editlink"));
			}
			catch (ApiException e)
			{
				doorExpression = ErrorContext.fY(insertURL);
				if (!doorExpression)
				{
					throw new ParameterMissingException(insertURL);
				}
				else
				{
					throw new ParameterMissingException(e);
				}
			}

			// 'success' is added only after the update has returned without an ApiException.
			// WriteFeedOutputs then receives the reply XML together with the message 'Entry
			// updated'.
			currentOperationState.AddOutput("success", "true");
			this.WriteFeedOutputs(currentOperationState, "Entry updated", null, insertURL);    
		}

        /// <summary>
        /// This method returns a string of the input and output definitions
        /// used by this operation.
        /// </summary>
		/// <returns>
		/// A string defining the Input and Output elements for this operation.
		/// </returns>
        public string BuildDescription()
        {
            // The descriptor starts with the shared fragments from both base classes, then adds
            // this operation's own input and output elements, all inside one mirorel:info element.
            TextBuilder info = new TextBuilder();
           
            info.Append("<mirorel:info desc='Update an existing entry.'>"); 
			info.Append(GoogleServiceBase.NamespaceDeclarationXml);
			info.Append(FeedEntryOperationBase.ServiceInput);
			info.Append(GoogleServiceBase.AuthTokenInputXml);
			info.Append(GoogleServiceBase.EmailInputXml);
            info.Append(GoogleServiceBase.PasswordInputXml);
            info.Append(GoogleServiceBase.ETagInputXml);
            info.Append(FeedEntryOperationBase.IdOutput);
            info.Append(FeedEntryOperationBase.TitleOutput);
            info.Append(FeedEntryOperationBase.UpdatedOutput);
			info.Append(FeedEntryOperationBase.EditLinkOutput);
            info.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            info.Append("<input  name=authorname     desc='The name of the author of the entry. Note that not all Google services support this.' />");
            // The apostrophe is written as &apos; because desc values are quoted with single
            // quotes. A literal apostrophe would end the attribute early.
            info.Append("<input  name=authoremail    desc='The author&apos;s email address. Note that not all Google services support this.' />");
            // editlink is the only input marked required. Execute uses it for both the fetch and
            // the update request.
            info.Append("<input  name=editlink       desc='The edit link of the entry to update. This can be obtained from the googleDataSearch operation.' required='true' />");
            info.Append("<input  name=title          desc='The title of the entry.' />");
            info.Append("<input  name=content        desc='The content of the entry.' />");
            info.Append("<input  name=contenttype    desc='The type of the content (TEXT, HTML, or XHTML).' values='TEXT,HTML,XHTML' default='TEXT' />");
            info.Append("<input  name=subtitle       desc='The subtitle of the entry.'  />");
            // This matches Execute: when 'entry' is used, the title, content and subtitle inputs
            // are not read.
            info.Append("<input  name=entry          desc='The atom entry to insert. If this is provided the other entry elements are ignored.' />");
            info.Append("<output name=author_name    desc='The entry author&apos;s name.' />");
            info.Append("<output name=author_email   desc='The entry author&apos;s email.' />");
            info.Append("<output name=content        desc='The content for this entry.' />");
            info.Append("<output name=title          desc='The title for this entry.' />");
            info.Append("<output name=success        desc='Boolean indication of successful insert.' />");
            info.Append("<output name=updated        desc='The date and time this entry was last updated.' />");
            info.Append("<output name=*              desc='Other output is determined by the service being accessed.' />");
			info.Append("</mirorel:info>");

            string retBuff = info.ToString();
            return retBuff;
        }
		#endregion
	}
}

namespace GoogleSheets
{
	/// <summary>
	/// The directions operation is used to calculate directions
    /// between locations.  This data is retrieved from the Google Maps 
	/// Directions API.
	/// </summary>
	internal class Directions : GoogleServiceBase, IApiMethod
	{
        #region Members

        internal IRequestContext currentContext = null;

        #endregion

        #region Constants

        internal static string DirectionServiceName = "direction";

		#endregion

		#region IApiMethod Members
		/// <summary>
		/// This execute method is called when the directions operation is
		/// requested.  Each step of each route leg is returned as one result.
		/// </summary>
		/// <param name="currentOperationState">
		/// The request context used by this operation.
		/// </param>
		public void Execute(IRequestContext currentOperationState)
        {
            HttpClientSettings response;
            HttpRequest request;
            TextBuilder serviceUrl;
            string tmpResult;
            RssDataQuery utils;
            string duration;
            string distance;
            string start_address;
            string end_address;
            string start_location;
            string end_location;
            string step_duration;
            string step_distance;
            string step_start_location;
            string step_end_location;
            string html_instructions;
            string mode;

            int i;
            int j;
            int k;
            int m;
            int n;
            int stepCount;
            int step;

            bool condition;

			// When ErrorContext.s() returns true, OU receives the context first, as in the other
			// operations.
			condition = ErrorContext.s();
			if (condition)
				ErrorContext.OU(currentOperationState, null);

			this.agt = currentOperationState;

            // The URL is built in a fixed order: the base with sensor=false, then the required
            // origin and destination, then each optional parameter. An optional parameter is
            // appended only when fY returns false for its input, so skipped inputs add nothing to
            // the query.
            serviceUrl = new TextBuilder();
            serviceUrl.Append("http://maps.googleapis.com/maps/api/directions/xml?sensor=false");

			//Required
			condition = ErrorContext.fY(currentOperationState.GetInput("origin")) || ErrorContext.fY(currentOperationState.GetInput("destination"));
			// If fY returns true for either origin or destination, DirectionsException is thrown
			// before any request is made. Both values are URL-encoded but keep their case, unlike
			// the optional parameters below.
			if (!condition)
			{
				serviceUrl.Append("&origin=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("origin")));
				serviceUrl.Append("&destination=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("destination")));
			}
			else
				throw ApiErrorFactory.Create("DirectionsException", "The origins and the destinations must be specified.", new object[0]);
			
			//Optional
			mode = currentOperationState.GetInput("mode");
			// 'DRIVING' is used only as the travel_mode output; the URL then carries no mode
			// parameter. A given mode is sent lowercased, while travel_mode repeats it as entered.
			// Example: input 'Walking' sends mode=walking and outputs 'Walking'.
			condition = ErrorContext.fY(mode);
			if (!condition)
			{
				serviceUrl.Append("&mode=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("mode").ToLower()));
			}
			else
				mode = "DRIVING";
            
			// The optimize prefix is written unencoded, ahead of the encoded waypoint list. It is
			// added only when waypoints_optimize equals 'true' exactly, so 'TRUE' or 'yes' leaves
			// it out. Example: waypoints 'A|B' with optimize 'true' appends
			// '&waypoints=optimize:true|' and then the encoded lowercase 'a|b'.
			condition = ErrorContext.fY(currentOperationState.GetInput("waypoints"));
			if(!condition)
			{
				serviceUrl.Append("&waypoints=");
				condition = ErrorContext.fY(currentOperationState.GetInput("waypoints_optimize")) || !currentOperationState.GetInput("waypoints_optimize").Equals("true");
				if(!condition)
				{
					serviceUrl.Append("optimize:true|");
				}
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("waypoints").ToLower()));
			}    
			
            // alternatives, avoid, units, region and language all follow one pattern: the input is
            // lowercased, URL-encoded and appended under the parameter of the same name.
            condition = ErrorContext.fY(currentOperationState.GetInput("alternatives"));
			if (!condition)
			{
				serviceUrl.Append("&alternatives=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("alternatives").ToLower()));
			}
			
            condition = ErrorContext.fY(currentOperationState.GetInput("avoid"));
			if (!condition)
			{
				serviceUrl.Append("&avoid=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("avoid").ToLower()));
			}
           
			condition = ErrorContext.fY(currentOperationState.GetInput("units"));
			if (!condition)
			{
				serviceUrl.Append("&units=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("units").ToLower()));
			}
            
			condition = ErrorContext.fY(currentOperationState.GetInput("region"));
			if (!condition)
			{
				serviceUrl.Append("&region=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("region").ToLower()));
			}
			
			condition = ErrorContext.fY(currentOperationState.GetInput("language"));
			if (!condition)
			{
				serviceUrl.Append("&language=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("language").ToLower()));
			}

            // HttpClientSettings is built from the context's input item and wrapped by the
            // HttpRequest. The URL is set on the settings after the request object exists but
            // before the GET is sent.
            response = new HttpClientSettings(currentOperationState.GetInputItem());
            request = new HttpRequest(response);
            response.SetUrl(serviceUrl.ToString());

            // request.t() sits in finally, so it runs whether the GET returns or throws.
            try
            {
                tmpResult = new HttpExecutor().R(request, "GET");
            }
            finally
            {
                request.t();
            }

            // The reply is parsed once. Every later value is read by path with 1-based indexes, so
            // each loop runs from 1 up to and including its count.
            utils = new RssDataQuery(currentOperationState, tmpResult);

            // The status is checked before any output, so a call with one of the listed error
            // statuses writes no rows at all.
            this.ThrowOnStatus(utils.GetValue("/DirectionsResponse/status", null));
            // Routes (m), legs (n) and steps (stepCount) are nested, and rows are emitted only at
            // step level. A leg with no step elements therefore adds nothing to the output.
            m = utils.CountPaths("/DirectionsResponse/route");
            j = 0;
            for (i = 1; i <= m; i++)
            {
                n = utils.CountPaths("/DirectionsResponse/route[" + i + "]/leg");
                for (k = 1; k <= n; k++)
                {
                    // Leg-level values are read once per leg and repeated on every step row of
                    // that leg. Locations are lat and lng joined by a comma; for example, lat 1.5
                    // and lng 2.5 give '1.5,2.5'.
                    duration = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/duration/text", null);
                    distance = utils.GetValue("/DirectionsResponse/route[" + i +"]/leg[" + k + "]/distance/text", null);
                    start_address = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/start_address", null);
                    end_address = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/end_address", null);
                    start_location = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/start_location/lat", null) + 
                        "," + utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/start_location/lng", null);
                    end_location = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/end_location/lat", null) +
                        "," + utils.GetValue("/DirectionsResponse/route[" + i +"]/leg[" + k + "]/end_location/lng", null);
                    
					stepCount = utils.CountPaths("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/step");
                    for (step = 1; step <= stepCount; step++)
                    {
                        // Every step adds the same keys exactly once, so the values for one step
                        // stay together as one result.
                        currentOperationState.AddOutput("duration", duration);
                        currentOperationState.AddOutput("distance", distance);
                        currentOperationState.AddOutput("start_address", start_address);
                        currentOperationState.AddOutput("end_address", end_address);
                        currentOperationState.AddOutput("start_location", start_location);
                        currentOperationState.AddOutput("end_location", end_location);
                        currentOperationState.AddOutput("travel_mode", mode);

                        html_instructions = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/step[" + step + "]/html_instructions", null);
                        step_distance = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/step[" + step + "]/distance/text", null);
                        step_duration = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/step[" + step + "]/duration/text", null);
                        step_start_location = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/step[" + step + "]/start_location/lat", null) + 
                            "," + utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/step[" + step + "]/start_location/lng", null);
                        step_end_location = utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/step[" + step + "]/end_location/lat", null) +
                            "," + utils.GetValue("/DirectionsResponse/route[" + i + "]/leg[" + k + "]/step[" + step + "]/end_location/lng", null);

                        currentOperationState.AddOutput("step_html_instructions", html_instructions);
                        currentOperationState.AddOutput("step_distance", step_distance);
                        currentOperationState.AddOutput("step_duration", step_duration);
                        currentOperationState.AddOutput("step_start_location", step_start_location);
                        currentOperationState.AddOutput("step_end_location", step_end_location);

                        // j counts steps across all routes and legs and is never reset. Example:
                        // legs with 3 and 2 steps give j = 1 through 5, with the second leg
                        // starting at j = 4.
                        j += 1;
                        currentOperationState.AddOutput("Id", ErrorContext.fP(j));

                        // The log label uses only the leg and step indexes, not the route index.
                        // The same label can repeat when the reply holds several routes.
                        currentOperationState.Log("Leg" + k + " Step" + step, null);
                    }
                }
            }
        }
        #endregion

        #region Methods 
        /// <summary>
        /// The descriptor marks origin and destination as required, which mirrors the check at the
        /// start of Execute. The values attributes are upper case, while Execute lowercases the
        /// inputs before sending them.
        /// </summary>
        public string BuildDescription()
        {
            TextBuilder info = new TextBuilder();

            info.Append("<mirorel:info desc='Calculates directions between locations.'>");
			info.Append(GoogleServiceBase.NamespaceDeclarationXml);
			info.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            info.Append("<input name=origin desc='The address or textual latitude/longitude value from which you wish to calculate directions.' required='true'/>");
            info.Append("<input name=destination desc='The address or textual latitude/longitude value from which you wish to calculate directions.' required='true'/>");
            info.Append("<input name=mode desc='specifies what mode of transport to use when calculating directions.' values='DRIVING,WALKING,BICYCLING'/>");
            info.Append("<input name=waypoints desc='Waypoints alter a route by routing it through the specified location(s). A waypoint is specified as either a latitude/longitude coordinate or as an address which will be geocoded. e.g. Barossa Valley,SA|Clare,SA|Connawarra,SA|McLaren Vale' />");
            info.Append("<input name=waypoints_optimize desc='If set to true, allow the Directions service to optimize the provided route by rearranging the waypoints in a more efficient order.' />");
            info.Append("<input name=alternatives desc='If set to true, specifies that the Directions service may provide more than one route alternative in the response.' />");
            info.Append("<input name=avoid desc='Indicates that the calculated route(s) should avoid the indicated features: tolls - indicates that the calculated route should avoid toll roads/bridges; highways - indicates that the calculated route should avoid highways.' values='TOLLS,HIGHWAYS'/>");
            info.Append("<input name=units desc='Specifies what unit system to use when displaying results.' values='METRIC,IMPERIAL'/>");
            info.Append("<input name=region desc='The region code, specified as a ccTLD (\"top-level domain\") two-character value.'/>");
            info.Append("<input name=language desc='The language in which to return results.'/>");

            info.Append("<output name=Id desc='The Id of the current step.' />");
            info.Append("<output name=duration desc='The total duration of this leg.' />");
            info.Append("<output name=distance desc='The total distance covered by this leg.' />");
            info.Append("<output name=start_location desc='Contains the latitude/longitude coordinates of the origin of this leg.' />");
            info.Append("<output name=end_location desc='contains the latitude/longitude coordinates of the given destination of this leg.' />");
            info.Append("<output name=start_address desc='Contains the human-readable address (typically a street address) reflecting the start_location of this leg.' />");
            info.Append("<output name=end_address desc='Contains the human-readable address (typically a street address) reflecting the end_location of this leg.' />");
            info.Append("<output name=travel_mode desc='Mode of transport to use when calculating directions..' />");
            info.Append("<output name=step_html_instructions desc='Contains formatted instructions for this step, presented as an HTML text string.' />");
            info.Append("<output name=step_distance desc='Contains the distance covered by this step until the next step.' />");
            info.Append("<output name=step_duration desc='Contains the typical time required to perform the step, until the next step.' />");
            info.Append("<output name=step_start_location desc='Contains the location of the starting point of this step, as a single set of lat and lng fields.' />");
            info.Append("<output name=step_end_location desc='Contains the location of the starting point of this step, as a single set of lat and lng fields.' />");
	
			info.Append("</mirorel:info>");

            string retBuff = info.ToString();

            return retBuff;
        }

        /// <summary>
        /// Only the seven listed statuses throw; any other value, such as 'OK', returns normally
        /// and Execute goes on to read routes. Comparisons are exact and case-sensitive, and each
        /// message puts the status in place of {0}.
        /// </summary>
        public void ThrowOnStatus(string status)
        {
            if (status.Equals("NOT_FOUND"))
                throw ApiErrorFactory.Create("DirectionsException",
                    "{0}: At least one of the locations specified in the request's origin, destination, or waypoints could not be geocoded.", new object[] { status });
            if (status.Equals("ZERO_RESULTS"))
                throw ApiErrorFactory.Create("DirectionsException", 
                    "{0}: No route could be found between the origin and destination.", new object[] { status });
            if (status.Equals("MAX_WAYPOINTS_EXCEEDED"))
                throw ApiErrorFactory.Create("DirectionsException",
                    "{0}: Too many waypoints were provided in the request. The maximum allowed waypoints is 8 plus the origin and destination.", new object[] { status }); 
            if (status.Equals("INVALID_REQUEST"))
                throw ApiErrorFactory.Create("DirectionsException", 
                    "{0}: The request is invalid.", new object[] { status });
            if (status.Equals("OVER_QUERY_LIMIT"))
                throw ApiErrorFactory.Create("DirectionsException",  
                    "{0}: The service has received too many requests from your application within the allowed time period.", new object[] { status });
            if (status.Equals("REQUEST_DENIED"))
                throw ApiErrorFactory.Create("DirectionsException",  
                    "{0}: The service denied use of the directions service by your application.", new object[] { status });
            if (status.Equals("UNKNOWN_ERROR"))
                throw ApiErrorFactory.Create("DirectionsException", 
                    "{0}: A directions request could not be processed due to a server error. The request may succeed if you try again.", new object[] { status });
        }
        #endregion
    }
}

namespace GoogleSheets
{
	/// <summary>
	/// The distance operation is used to calculate distances
    /// between addresses or geopoints.  This data is retrieved from the 
	/// Google Maps Distance Matrix API.
	/// </summary>
	internal class DistanceMatrix : GoogleServiceBase, IApiMethod
	{
        #region Members

        internal IRequestContext activeContext = null;

        #endregion

        #region Constants

        internal static string DistanceServiceName = "distance";

		#endregion

		#region IApiMethod Members
		/// <summary>
		/// This execute method is called when the distance operation is
		/// requested.  Each origin and destination pair is returned as one result.
		/// </summary>
		/// <param name="currentOperationState">
		/// The request context used by this operation.
		/// </param>
		public void Execute(IRequestContext currentOperationState)
        {
            HttpRequest request;
            HttpClientSettings response;
            TextBuilder serviceUrl;
            string tmpResult;
            RssDataQuery utils;
            string origin_address;
            string destination_address;
            string mode;

            int i;
            int j;
            int n;
            int m;

            bool condition;

            // When ErrorContext.s() returns true, OU receives the context before the context is
            // stored and the request is built.
            condition = ErrorContext.s();
			if (condition)
				ErrorContext.OU(currentOperationState, null);

			this.agt = currentOperationState;

            // Here the request objects are created before the URL is built. The URL is set on the
            // settings at the end, just before the GET.
            response = new HttpClientSettings(currentOperationState.GetInputItem());
            request = new HttpRequest(response);

            serviceUrl = new TextBuilder();
            serviceUrl.Append("http://maps.googleapis.com/maps/api/distancematrix/xml?sensor=false");
			
			//Required
			condition = ErrorContext.fY(currentOperationState.GetInput("origins")) || ErrorContext.fY(currentOperationState.GetInput("destinations"));
			// If fY returns true for either origins or destinations, DistanceException is thrown
			// before any request is made. Both values are encoded as entered, so several places in
			// one input reach the service together.
			if (!condition)
			{
				serviceUrl.Append("&origins=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("origins")));
				serviceUrl.Append("&destinations=");
				serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("destinations")));
			}
			else
				throw ApiErrorFactory.Create("DistanceException", "The origins and the destinations must be specified.", new object[0]);

			//Optional
            mode = currentOperationState.GetInput("mode");
			// Unlike Directions, there is no default mode: with no mode input, no mode parameter
			// is sent. Only mode is lowercased; avoid, units and language go out as entered.
			condition = ErrorContext.fY(mode);
			if (!condition)
			{
                serviceUrl.Append("&mode=");
                serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("mode").ToLower()));
			}
            
            condition = ErrorContext.fY(currentOperationState.GetInput("avoid"));
			if (!condition)
			{
                serviceUrl.Append("&avoid=");
                serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("avoid")));
			}

            condition = ErrorContext.fY(currentOperationState.GetInput("units"));
			if (!condition)
			{
                serviceUrl.Append("&units=");
                serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("units")));
			}
            
			condition = ErrorContext.fY(currentOperationState.GetInput("language"));
			if (!condition)
			{
                serviceUrl.Append("&language=");
                serviceUrl.Append(ErrorContext.UrlEncode(currentOperationState.GetInput("language")));
			}
            
            response.SetUrl(serviceUrl.ToString());
            
            tmpResult = new HttpExecutor().R(request, "GET");

            // The reply XML is parsed once, and its status is checked before any row is written.
            utils = new RssDataQuery(currentOperationState, tmpResult);

            // Only the five listed top-level statuses throw; other values continue to the loop.
            // The status of each element is not read, so every element yields a row holding
            // whatever GetValue returns for its duration and distance paths.
            this.ThrowOnStatus(utils.GetValue("/DistanceMatrixResponse/status", null));

            // Row i pairs with origin_address[i] and element j with destination_address[j].
            // Example: 2 origins and 3 destinations give 2 × 3 = 6 results, ordered origin 1 to
            // destinations 1 to 3, then origin 2 to destinations 1 to 3.
            n = utils.CountPaths("/DistanceMatrixResponse/row");
            for (i = 1; i <= n; i++)
            {
              m = utils.CountPaths("/DistanceMatrixResponse/row[" + i + "]/element");
              for (j = 1; j <= m; j++)
              {
                  // The addresses are read from the reply as the service returned them, not copied
                  // from the inputs.
                  origin_address = utils.GetValue("/DistanceMatrixResponse/origin_address[" + i + "]", null);
                  destination_address = utils.GetValue("/DistanceMatrixResponse/destination_address[" + j + "]", null);
                  
                  currentOperationState.AddOutput("origin_address", origin_address);
                  currentOperationState.AddOutput("destination_address", destination_address);
                  currentOperationState.AddOutput("duration", utils.GetValue("/DistanceMatrixResponse/row[" + i + "]/element[" + j + "]/duration/text", null));
                  currentOperationState.AddOutput("distance", utils.GetValue("/DistanceMatrixResponse/row[" + i + "]/element[" + j + "]/distance/text", null));
			
                  currentOperationState.Log("Distance of " + origin_address + " to " + destination_address, null); 
              }
            }
        }
        #endregion

        #region Methods
        /// <summary>
        /// This method returns a string of the input and output definitions
        /// used by this operation.
        /// </summary>
		/// <returns>
		/// A string defining the Input and Output elements for this operation.
		/// </returns>
        public string BuildDescription()
        {
            // The descriptor inputs take pipe-separated places. Its values lists mix cases, while
            // Execute lowercases only mode.
            TextBuilder info = new TextBuilder();

            info.Append("<mirorel:info desc='Calculates distance between locations.'>");
			info.Append(GoogleServiceBase.NamespaceDeclarationXml);
			info.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            info.Append("<input name=origins desc='One or more addresses and/or textual latitude/longitude values, separated with the pipe (|) character, from which to calculate distance and time.' required='true'/>");
            info.Append("<input name=destinations desc='One or more addresses and/or textual latitude/longitude values, separated with the pipe (|) character, to which to calculate distance and time.' required='true'/>");
            info.Append("<input name=mode desc='Specifies what mode of transport to use when calculating distance.' values='Driving,Walking,Bicycling'/>");
            info.Append("<input name=avoid desc='Indicates that the calculated route(s) should avoid the indicated features: tolls - indicates that the calculated route should avoid toll roads/bridges; highways - indicates that the calculated route should avoid highways.' values='tolls,highways'/>");
            info.Append("<input name=units desc='Specifies what unit system to use when displaying results.' values='metric,imperial'/>");
            info.Append("<input name=language desc='The language in which to return results.'/>");
	
            info.Append("<output name=origin_address desc='The origin address.' />");
            info.Append("<output name=destination_address desc='The destination address.' />");
            info.Append("<output name=duration desc='The duration of this route.' />");
            info.Append("<output name=distance desc='The total distance of this route.' />");
	
			info.Append("</mirorel:info>");

            string retBuff = info.ToString();

            return retBuff;
        }

        /// <summary>
        /// This follows the same pattern as the Directions check with its own set of statuses.
        /// MAX_ELEMENTS_EXCEEDED is checked here; NOT_FOUND, ZERO_RESULTS and
        /// MAX_WAYPOINTS_EXCEEDED are not.
        /// </summary>
        public void ThrowOnStatus(string status)
        {
            if (status.Equals("MAX_ELEMENTS_EXCEEDED"))
                throw ApiErrorFactory.Create("DistanceException", 
                    "{0}: The directions from the given origins and destinations exceeds the per query limit.", new object[] { status });
            if (status.Equals("INVALID_REQUEST"))
                throw ApiErrorFactory.Create("DistanceException", 
                    "{0}: The request is invalid.", new object[] { status });
            if (status.Equals("OVER_QUERY_LIMIT"))
                throw ApiErrorFactory.Create("DistanceException", 
                    "{0}: The service has received too many requests from your application within the allowed time period.", new object[] { status });
            if (status.Equals("REQUEST_DENIED"))
                throw ApiErrorFactory.Create("DistanceException", 
                    "{0}: The service denied use of the directions service by your application.", new object[] { status });
            if (status.Equals("UNKNOWN_ERROR"))
                throw ApiErrorFactory.Create("DistanceException", 
                    "{0}: A directions request could not be processed due to a server error. The request may succeed if you try again.", new object[] { status });    
        }
        #endregion
    }
}

namespace GoogleSheets
{
    /// <summary>
    /// Base class of the Google Docs operations.  It looks up the resource id
    /// of a document by its title and builds the Atom entries sent to the service.
    /// </summary>
	internal class DocsServiceBase : GoogleServiceBase
    {
        /// <summary>
        /// These are shared output elements for operation descriptors.
        /// </summary>
        public static string IdOutputElement = "<output name=id desc='The identifier of the entry.'/>";
        public static string TitleOutputElement = "<output name=title desc='The title of the entry.'/>";
        /// <summary>
        /// Passed as the service name to GetAuthToken when FindEntryId searches by title.
        /// </summary>
        public static string DocumentKindTerm = "writely";
        /// <summary>
        /// The base feed for title lookups. FindEntryId appends a title query or the folder
        /// category path to it.
        /// </summary>
        public static string DefaultFeedUrl = "https://docs.google.com/feeds/default/private/full";
        /// <summary>
        /// These namespace and scheme URIs are written into the entry bodies built below. Each
        /// prefix used in a body is declared from one of them.
        /// </summary>
        public static string AtomNamespace = "http://www.w3.org/2005/Atom";
        public static string DocsNamespace = "http://schemas.google.com/docs/2007";
        public static string GdNamespace = "http://schemas.google.com/g/2005";
        public static string KindSchemeUri = "http://schemas.google.com/g/2005#kind";
        public static string GAclNamespace = "http://schemas.google.com/acl/2007";
        public static string AccessRuleSchemeUri = "http://schemas.google.com/acl/2007#accessRule";

        /// <summary>
        /// Returns the resource id given by the 'id' input, or else the id of
        /// the entry whose title equals the given name.
        /// </summary>
        protected internal string FindEntryId(IRequestContext currentOperationState, string name, bool isCollection)
        {
            RssDataQuery atom;
            string resultXml;
            string editlink;
            string serviceUrl;
            string entryPath;
            int i;
            int count;
            bool doorExpression = false;
            string key;
            string id;
            // An 'id' input takes precedence over name: no request is made and isCollection is
            // ignored. SubstringFrom receives LastIndexOf('/') + 1. For 'a/b/c' that is 4, the
            // position of 'c'; with no '/' it is -1 + 1 = 0. The result is then passed through fi.
            doorExpression = ErrorContext.fY(currentOperationState.GetInput("id"));
            if (!doorExpression)
            {
                id = currentOperationState.GetInput("id");
                editlink = ErrorContext.fi(StringHelper.SubstringFrom(id, id.LastIndexOf("/") + 1));
                return editlink;
            }
            // The token is fetched only when a title search is needed.
            key = GetAuthToken(currentOperationState, DocumentKindTerm);

            // Documents are searched by title on the default feed, and collections on the folder
            // category feed with showfolders=true. title-exact=true is added in both cases; both
            // URLs already contain '?', so '&' is the right separator.
            serviceUrl = DefaultFeedUrl + "?title=" + ErrorContext.UrlEncode(name);
            if (isCollection)
            {
                serviceUrl = DefaultFeedUrl + "/-/folder?showfolders=true&title=" + ErrorContext.UrlEncode(name);
            }
            serviceUrl += "&title-exact=true";    
            resultXml = "";
            try
            {
                // The lookup sends an empty body and asks for protocol version '3.0'.
                resultXml = SendRequestWithVersion(GoogleServiceBase.GetAction, "", key, serviceUrl, "3.0");            
            }
            catch (ApiException e)
            { 
                // Failures are rethrown as ParameterMissingException. It is built from resultXml
                // or from the caught exception, as chosen by fY; resultXml was set to empty just
                // before the call.
                doorExpression = ErrorContext.fY(resultXml); 
                if (!doorExpression) 
                {
                    throw new ParameterMissingException(resultXml);
                }
                else 
                {
                    throw new ParameterMissingException(e);
                }
            }
            atom = new RssDataQuery(currentOperationState, resultXml);
            entryPath = "/feed/entry";
            count = atom.CountPaths(entryPath);
            // Even with title-exact, titles are compared again ignoring case, and the first match
            // wins. For example, name 'Budget' matches an entry titled 'BUDGET'. When several
            // entries match, the feed's order decides which gd:resourceId is returned.
            for (i = 1; i <= count; i++)
            {
                doorExpression = !atom.GetValue(entryPath + "[" + i + "]/title", null).ToLower().Equals(name.ToLower()); 
                if (!doorExpression)
                {
                    editlink = atom.GetValue(entryPath + "[" + i + "]/gd:resourceId", null); 
                    return editlink;
                }
            }
            // Reached when the feed has no entries or none whose title matches. The name is placed
            // in the message.
            throw ApiErrorFactory.Create("DocsCoreException", "{0} is invalid or does not exist.", new object[] { name });
        }

        /// <summary>
        /// Builds a new Atom entry of the given kind with the given title.
        /// </summary>
        protected internal string BuildEntryXml(string kind, string title)
        {
            // kind is written raw into the single-quoted term attribute, while title is escaped.
            // kind therefore must not contain a single quote.
            TextBuilder entry = new TextBuilder();
            entry.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            entry.Append("<entry xmlns='" + AtomNamespace + "' xmlns:docs='" + DocsNamespace + "' >");
            entry.Append("<category scheme='" + KindSchemeUri + "' term='" + kind + "'></category>");
            entry.Append("<title>" + ErrorContext.EscapeXml(title) + "</title>");
            entry.Append("</entry>");
            return entry.ToString();
        }

        /// <summary>
        /// Builds an Atom entry carrying the given etag and title.
        /// </summary>
        protected internal string BuildEntryWithEtagXml(string etag, string title)
        {
            // The etag goes raw into a single-quoted gd:etag attribute. xmlns:gd is declared here
            // because that attribute uses the gd prefix; without it the entry would not be
            // namespace-well-formed. Unlike BuildEntryXml, no category is written.
            TextBuilder entry = new TextBuilder();
            entry.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            entry.Append("<entry xmlns='" + AtomNamespace + "' xmlns:docs='" + DocsNamespace + "' xmlns:gd='" + GdNamespace + "' gd:etag='" + etag + "'>");
            entry.Append("<title>" + ErrorContext.EscapeXml(title) + "</title>");
            entry.Append("</entry>");
            return entry.ToString();
        }

        /// <summary>
        /// Builds an access rule entry for the given role and scope.
        /// </summary>
        protected internal string BuildAclEntryXml(string role, string scopeValue, string scopeType)
        {
            // role and scopeType are written unescaped; only scopeValue passes through EscapeXml.
            // The xmlns:gAcl declaration binds the prefix used by the role and scope elements.
            TextBuilder entry = new TextBuilder();
            entry.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            entry.Append("<entry xmlns='" + AtomNamespace + "' xmlns:gAcl='" + GAclNamespace + "' >");
            entry.Append("<category scheme='" + KindSchemeUri + "' term='" + AccessRuleSchemeUri + "'></category>");
            entry.Append("<gAcl:role value='" + role + "'/>");
            // scopeType must equal 'default' exactly to get the scope without a value; scopeValue
            // is then ignored. 'Default' takes the other branch and writes type='Default' with the
            // escaped value.
            if (scopeType.Equals("default"))
            {
                entry.Append("<gAcl:scope type='default'/>");
            }
            else
            {
                entry.Append("<gAcl:scope type='" + scopeType + "' value='" + ErrorContext.EscapeXml(scopeValue) + "'/>");
            }
            entry.Append("</entry>");
            return entry.ToString();
        }
    }
}

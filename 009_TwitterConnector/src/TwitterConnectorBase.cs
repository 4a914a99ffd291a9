/*
 * Shared plumbing for the Twitter commands: authentication setup, request execution, JSON row
 * reading with paging and error checks, ads account id lookup, and the XML fragments that describe
 * each command's inputs and outputs. A command sets Connection, calls ConfigureAuthentication to
 * build Requester, sends its call through ExecuteRequest, and passes the body to RunJsonQuery,
 * RunPagedQuery or RunQuery, all of which end in RunMappedQuery. Connection and Requester are the
 * only instance state, and most instance methods read Connection, so it must be set first. The
 * schema methods and static strings only build text for GetMirorelInfo output.
 */
using System;
using System.Text;

namespace Twitter.Connector
{
	/// <summary>
	/// Has no constructor logic; subclasses assign Connection themselves before calling any helper
	/// that reads inputs.
	/// </summary>
	internal class TwitterConnectorBase {

		protected internal string ExecuteRequest(RequestBuilder builder, RequestInfo info, ExecutionContext2 executionContext, string method, string url, ItemBag parameters, string body) {
			// Forwards to Requester together with the stored Connection and fixed flag values;
			// Requester stays null until ConfigureAuthentication runs, so that call has to come
			// first.
			string response = Requester.ExecuteRequest(builder, info, executionContext, method, url, parameters, Connection, false, body, true);
			return response;
		}
		
		/// <summary>
		/// Each schema method returns a run of output elements whose names start with the given
		/// prefix, so one field list can label objects at different levels; with prefix "sender_"
		/// the id field here is named sender_id.
		/// </summary>
		protected internal static string DirectMessageSchema(string prefix) {
			return "<output name='" + prefix + "created_at' desc='The date the direct message was created.'/>" +
				"<output name='" + prefix + "id' desc='The id of the direct message.'/>" +
				"<output name='" + prefix + "text' desc='The text of the direct message.'/>";
		}

		/// <summary>
		/// Builds the user field list; the caller's prefix decides whether the fields describe a
		/// top-level user or one embedded under a prefixed name.
		/// </summary>
		protected internal static string UserSchema(string prefix) {
			return "<output name='" + prefix + "location' desc='The location of the user.'/>" +
				"<output name='" + prefix + "description' desc='The description of the user.'/>" +
				"<output name='" + prefix + "id' desc='The id of the user.'/>" +
				"<output name='" + prefix + "name' desc='The user name of the user.'/>" +
				"<output name='" + prefix + "screen_name' desc='The screen name of the user.'/>" +
				"<output name='" + prefix + "url' desc='A url to the user's website.'/>" +
				"<output name='" + prefix + "profile_url' desc='A url to the user page on twitter.'/>" +
				"<output name='" + prefix + "protected' desc='The protection (privacy) flag of the user.'/>" +
				"<output name='" + prefix + "contributors_enabled' desc='Whether or not the user has contributors enabled.'/>" +
				"<output name='" + prefix + "created_at' desc='When the users profile was created.'/>" +
				"<output name='" + prefix + "default_profile' desc='Boolean indicating if the user is using the default profile design/theme.'/>" +
				"<output name='" + prefix + "default_profile_image' desc='Boolean indicating if the user is using the default Twitter profile image.'/>" +
				"<output name='" + prefix + "favourites_count' desc='The number of favorites for the user.'/>" +
				"<output name='" + prefix + "follow_request_sent' desc='If the authenticated user is a protected user, indicates if this user has sent a follow request to the authenticated user.'/>" +
				"<output name='" + prefix + "followers_count' desc='The number of followers the user has.'/>" +
				"<output name='" + prefix + "following' desc='Boolean indicating if the authenticated user is following the user.'/>" +
				"<output name='" + prefix + "friends_count' desc='The number of friends the user has.'/>" +
				"<output name='" + prefix + "geo_enabled' desc='Boolean indicating if the user has enabled geotagging to be performed on their tweets.'/>" +
				"<output name='" + prefix + "is_translator' desc='Boolean indicating if the user contributes in translating Twitter in other languages.'/>" +
				"<output name='" + prefix + "lang' desc='Default language for the user.'/>" +
				"<output name='" + prefix + "listed_count' desc='The number of lists the user is a member of.'/>" +
				"<output name='" + prefix + "notifications' desc='Boolean indicating if the authenticated user is set to receive the users tweets as SMS notifications.'/>" +
				"<output name='" + prefix + "profile_background_color' desc='Background color for the users theme.'/>" +
				"<output name='" + prefix + "profile_background_image_url' desc='Http url for the users background image in their theme settings.'/>" +
				"<output name='" + prefix + "profile_background_image_url_https' desc='Https url for the users background image in their theme settings.'/>" +
				"<output name='" + prefix + "profile_background_tile' desc='Boolean indicating if the user has used the Tile Background checkbox in their theme settings.'/>" +
				"<output name='" + prefix + "profile_image_url' desc='Http url for the users profile image.'/>" +
				"<output name='" + prefix + "profile_image_url_https' desc='Https url for the users profile image.'/>" +
				"<output name='" + prefix + "profile_link_color' desc='Hexadecimal color code for the users links.'/>" +
				"<output name='" + prefix + "profile_sidebar_border_color' desc='The sidebar border color for the user.'/>" +
				"<output name='" + prefix + "profile_sidebar_fill_color' desc='The sidebar fill color for the user.'/>" +
				"<output name='" + prefix + "profile_text_color' desc='The hexadecimal color code for text in the users settings.'/>" +
				"<output name='" + prefix + "profile_use_background_image' desc='Boolean indicating if the user is using the background image.'/>" +
				"<output name='" + prefix + "show_all_inline_media' desc='Boolean indicating if the user has enabled viewing all inline media (pictures, videos, etc).'/>" +
				"<output name='" + prefix + "statuses_count' desc='The number of tweets the user has made.'/>" +
				"<output name='" + prefix + "time_zone' desc='The time zone of the user.'/>" +
				"<output name='" + prefix + "utc_offset' desc='UTC offset for the user.'/>" +
				"<output name='" + prefix + "verified' desc='Boolean inicating if the user has a verified account.'/>";
		}

		/// <summary>
		/// Only the three entity collections are listed here, each behind the same prefix as its
		/// parent.
		/// </summary>
		protected internal static string EntitiesSchema(string prefix) {
			return "<output name='" + prefix + "user_mentions' desc='When include_entities is set to true, Tweet text can potentially mention users.'/>" +
			"<output name='" + prefix + "hashtags' desc='When include_entities is set to true, Tweet text can potentially mention hashtags.'/>" +
			"<output name='" + prefix + "urls' desc='When include_entities is set to true, Tweet text can potentially mention URLs.'/>";
		}

		/// <summary>
		/// Status fields, including the reply, withheld and coordinate fields, all prefixed the
		/// same way as the other builders.
		/// </summary>
		protected internal static string StatusSchema(string prefix) {
			return "<output name='" + prefix + "created_at' desc='The date the status message was created.'/>" +
				"<output name='" + prefix + "id' desc='The id of the status message.'/>" +
				"<output name='" + prefix + "text' desc='The text of the status message.'/>" +
				"<output name='" + prefix + "source' desc='The delivery source of the message (txt, web, etc).'/>" +
				"<output name='" + prefix + "favorited' desc='Boolean indicating if this Tweet has been favorited by the authenticated user.'/>" +
				"<output name='" + prefix + "retweet_count' desc='The number of times this Tweet has been retweeted.'/>" +
				"<output name='" + prefix + "retweeted' desc='Boolean indicating if this Tweet has been retweeted by the authenticated user.'/>" +
				"<output name='" + prefix + "truncated' desc='Boolean indicating whether the value of the text parameter was truncated, for example, as a result of a retweet exceeding the 140 character Tweet length. In general, this will be false for new tweets due to the fact that Twitter no longer truncates Tweets that are too long and instead rejects them.'/>" +
				"<output name='" + prefix + "filter_level' desc='Indicates the maximum value of the filter_level parameter which may be used and still stream this Tweet.'/>" +
				"<output name='" + prefix + "possibly_sensitive' desc='This field only surfaces when a tweet contains a link. The meaning of the field doesn't pertain to the tweet content itself, but instead it is an indicator that the URL contained in the tweet may contain content or media identified as sensitive content.'/>" +
				"<output name='" + prefix + "withheld_copyright' desc='When present and set to true, it indicates that this piece of content has been withheld due to a DMCA complaint.'/>" +
				"<output name='" + prefix + "withheld_scope' desc='When present, indicates whether the content being withheld is the status or a user.'/>" +
				"<output name='" + prefix + "withheld_in_countries' desc='A list of uppercase two-letter country codes this content is withheld from.'/>" +
				"<output name='" + prefix + "contributors' desc='An xml collection of user objects (usually only one) indicating users who contributed to the authorship of the tweet, on behalf of the official tweet author.'/>" +
				"<output name='" + prefix + "coordinates_longitude' desc='The longitude coordinate of this tweet.'/>" +
				"<output name='" + prefix + "coordinates_latitude' desc='The latitude coordinate of this tweet.'/>" +
				"<output name='" + prefix + "coordinate_type' desc='The type of coordinate if applicable.'/>" +
				"<output name='" + prefix + "current_user_retweet_id' desc='Details the Tweet ID of the authenticated users own retweet (if it exists) of this Tweet.'/>" +
				"<output name='" + prefix + "scopes' desc='A set of key-value pairs indicating the intended contextual delivery of the containing Tweet. Currently used by Twitters Promoted Products.'/>" +
				"<output name='" + prefix + "in_reply_to_screen_name' desc='Represents the screen name of the original author if this Tweet is in reply to another.'/>" +
				"<output name='" + prefix + "in_reply_to_status_id' desc='Represents the id of the original status if this Tweet is in reply to another.'/>" +
				"<output name='" + prefix + "in_reply_to_user_id' desc='Represents the id of the original author if this Tweet is in reply to another.'/>" +
				"<output name='" + prefix + "to_user_id' desc='Represents the id of the original author if this Tweet is in reply to another.'/>" +
				"<output name='" + prefix + "to_user_screen_name' desc='Represents the id of the original author if this Tweet is in reply to another.'/>";
		}

		/// <summary>
		/// Place fields, including latitude, longitude and bounding box parts, each behind the
		/// caller's prefix.
		/// </summary>
		protected internal static string PlaceSchema(string prefix) {
			return "<output name='" + prefix + "name' desc='Name of this place.'/>" +
				"<output name='" + prefix + "country' desc='Country name.'/>" +
				"<output name='" + prefix + "country_code' desc='Country code'/>" +
				"<output name='" + prefix + "id' desc='Place id'/>" +
				"<output name='" + prefix + "full_name' desc='Full name of this place.'/>" +
				"<output name='" + prefix + "place_type' desc='The type of this place.'/>" +
				"<output name='" + prefix + "url' desc='A url for additional metadata for this place.'/>" +
				"<output name='" + prefix + "lat' desc='The latitude of the place.'/>" +
				"<output name='" + prefix + "long' desc='The longitude of the place.'/>" +
				"<output name='" + prefix + "attributes' desc='Contains an xml aggregate of variant information about the place.'/>" +
				"<output name='" + prefix + "bounding_box_coordinates' desc='A bounding box of coordinates which encloses this place.'/>" +
				"<output name='" + prefix + "bounding_box_type' desc='The type of bounding box used to enclose the coordinate.'/>";
		}

		/// <summary>
		/// List fields for a Twitter list, prefixed the same way.
		/// </summary>
		protected internal static string ListSchema(string prefix) {
			return "<output name='" + prefix + "id' desc='The id of the list.'/>" +
				"<output name='" + prefix + "name' desc='The name of the list.'/>" +
				"<output name='" + prefix + "full_name' desc='The full name of the list.'/>" +
				"<output name='" + prefix + "slug' desc='The slug of the list. A slug is a URI safe identifier assigned by Twitter for each list based on the name.'/>" +
				"<output name='" + prefix + "description' desc='The description of the lust.'/>" +
				"<output name='" + prefix + "subscriber_count' desc='The number of subscribers to the list.'/>" +
				"<output name='" + prefix + "member_count' desc='The number of members in the list.'/>" +
				"<output name='" + prefix + "created_at' desc='When the list was created.'/>" +
				"<output name='" + prefix + "following' desc='Boolean indicating if the authenticated user is following the list.'/>" +
				"<output name='" + prefix + "mode' desc='The mode of the list. Either public or private.'/>" +
				"<output name='" + prefix + "uri' desc='A uri to the list which can be appended to http://twitter.com to navigate to the list.'/>";
		}

		/// <summary>
		/// Unlike the other schema builders, these names are capitalized, and the spaces padding
		/// them before desc sit between XML attributes, so they do not change the values.
		/// </summary>
		protected internal static string AccountSettingsSchema(string prefix) {
			return "<output name='" + prefix + "ScreenName'                    desc='The screen name of the currently authenticated user.' />" +
				"<output name='" + prefix + "Always_Use_Https'              desc='A boolean indicating if the user has specified in their user settings to always use https urls.'/> " +
				"<output name='" + prefix + "Discoverable_By_Email'         desc='A boolean indicating if the user can be found by email. This is the let others find me by my email address checkbox.'/> " +
				"<output name='" + prefix + "Discoverable_By_Mobile'        desc='A boolean indicating if the user can be found by their mobile number.'/> " +
				"<output name='" + prefix + "Geo_Enabled'                   desc='A boolean indicating if the user has enabled adding locations to their tweets.'/> " +
				"<output name='" + prefix + "Language'                      desc='The default language code for the user. For example: en.'/> " +
				"<output name='" + prefix + "Protected'                     desc='A boolean indicating if the user has selected the Protect my Tweets setting.'/> " +
				"<output name='" + prefix + "Show_All_Inline_Media'         desc='A boolean indicating if the user has enabled all media to be displayed in tweets.'/> " +
				"<output name='" + prefix + "Sleep_Time_Enabled'            desc='A boolean indicating if the user has selected to turn off updates during certain hours if they have added a Mobile phone to their account.'/> " +
				"<output name='" + prefix + "Sleep_Time_Start_Time'         desc='The start time for the range when Twitter updates will not be submitted to the users mobile phone.'/> " +
				"<output name='" + prefix + "Sleep_Time_End_Time'           desc='An ending time for the range when Twitter updates will not be submitted to the users mobile phone.'/> " +
				"<output name='" + prefix + "Time_Zone_Name'                desc='The name of the timezone where the user is located in.'/> " +
				"<output name='" + prefix + "Time_Zone_TZInfo_Name'         desc='A more specific location in the timezone the user is located in.'/> " +
				"<output name='" + prefix + "Time_Zone_Utc_Offset'          desc='The utc offset in seconds from GMT.'/> " +
				"<output name='" + prefix + "Trend_Location'                desc='An xml aggregate of trending locations for the user.'/>";
		}

		/// <summary>
		/// Returns the JSON at key with surrounding double quotes removed when it is a string, and
		/// any other value, such as 12 or true, exactly as written. A missing key yields the
		/// literal text "null", not a null reference.
		/// </summary>
		protected internal string ReadUnquotedValue(string key, JsonExtractor extractor) {
			string value = "null";
	
			if(extractor.HasPath(key)) {
				try {
					extractor.SetXPath(key);
					
					string text = extractor.GetJson();
					
					// Only text that both starts and ends with a quote is treated as a JSON string
					// and trimmed.
					if(text.StartsWith("\"") && text.EndsWith("\"")) {
						value = StringHelper2.Substring(text, 1, text.Length - 1);
					}
					else {
						// Non-string JSON returns here directly, skipping the default assignment
						// below.
						return text;
					}
				}
				catch(Exception ) {
						// Any extractor failure is swallowed and reported as the string "null",
						// the same as a missing key.
						value = "null";
				}
			}
			
			return value;
		}
		
		/// <summary>
		/// Set by each command's Execute before any helper runs; inputs, outputs and the state
		/// store are all reached through it.
		/// </summary>
		protected internal IOperationContext Connection = null;
		/// <summary>
		/// Built in ConfigureAuthentication, used by ExecuteRequest, and cast to OAuthSettings for
		/// the xAuth token call.
		/// </summary>
		protected internal TwitterConnector Requester = null;

		/// <summary>
		/// Decides between supplied token credentials and the user/password path, building
		/// Requester in either case and failing before any request when neither set is usable.
		/// </summary>
		protected internal void ConfigureAuthentication() {
			string token = Connection.GetInput("token");
			string secretKey = Connection.GetInput("secret_key");
			String user = Connection.GetInput("user");
			String password = Connection.GetInput("password");
			bool appOnly = false;
			// use_app_only_authentication is parsed only when present, with false passed as the
			// fallback, so an absent input leaves app-only mode off.
			bool check = StringHelper.IsNullOrEmpty(Connection.GetInput("use_app_only_authentication"));
			if(!check) {
				appOnly = StringHelper.ParseBoolean(Connection.GetInput("use_app_only_authentication"), false);
			}
			
			Requester = new TwitterConnector(Connection);
			 
			// Token credentials are accepted when token and secret_key are both set without
			// app-only mode, or when app-only mode is on and a token is set, in which case
			// secret_key may be empty; app-only mode with no token, or a token without a secret,
			// goes to the user/password path.
			check = (!StringHelper.IsNullOrEmpty(token) && !StringHelper.IsNullOrEmpty(secretKey) || appOnly) && (!StringHelper.IsNullOrEmpty(token) || !appOnly);
			
			if (!check) {
				// Without usable token credentials, both user and password must be present,
				// otherwise a Core error is thrown.
				check = !StringHelper.IsNullOrEmpty(user) && !StringHelper.IsNullOrEmpty(password);
				if (!check) {
					throw ErrorMessages.CreateException("Core", "Either user/password or oauth access token/secret must be specified.", new object[0]);
				}

				// The Requester is cast to OAuthSettings and passed with Connection to
				// OAuthFlow.GetXAuthToken; this call happens only on the user/password path.
				OAuthFlow.GetXAuthToken((OAuthSettings)Requester, Connection, true);
			} else{
				Requester = new TwitterConnector(Connection);
			}
			
		}
		
		/// <summary>
		/// Throws a Core error when the named input is empty or absent; the name is passed as the
		/// only argument for the {0} placeholder, so for "count" the message reads The 'count'
		/// attribute must be specified.
		/// </summary>
		protected internal void RequireAttribute(string name) {
			bool missing = StringHelper.IsNullOrEmpty(Connection.GetInput(name));
			if (missing) {
				string area = "Core";
				string message = "The '{0}' attribute must be specified.";
				object[] args = new object[1];
				args[0] = name;
				throw ErrorMessages.CreateException(area, message, args);
			}
		}
		
		/// <summary>
		/// Called when no rows were read: the raw body goes into an HttpClientRequest marked as
		/// JSON, and a ConnectorException with code 500 is thrown when GetError reports something.
		/// A body with no reported error passes silently, so an empty result is not itself a
		/// failure.
		/// </summary>
		protected internal void VerifyResponse(string source, string response) {
			HttpClientRequest request = new HttpClientRequest(source, new RequestInfo(Connection.GetExecutionContext()));
			request.SetIsJson(true);
			// SetContent takes bytes, so the response string is converted to UTF-8 first.
			request.SetContent(StringHelper.GetUtf8Bytes(response));
			
			bool empty = StringHelper.IsNullOrEmpty(request.GetError());
			
			if(!empty) {
				throw new ConnectorException("500", request.GetError());
			}			
		}
		
		/// <summary>
		/// Passes null as the resumable, so the reader has no object registered for further pages.
		/// </summary>
		protected internal void RunJsonQuery(string response, string path, string source) {
			RunPagedQuery(response, path, source, null);
		}

		protected internal void RunPagedQuery(string response, string path, string source, IResumable resumable) {
			ItemBag paging = new ItemBag();
			// ispremiumtwitter is compared to "true" ignoring case; that maps /json/next to next,
			// while any other value, including a missing one, maps /json/next_cursor to nextpage.
			bool notPremium = !StringHelper.EqualsIgnoreCase(Connection.GetInput("ispremiumtwitter"), "true");
			if (!notPremium) {
				paging.Add("/json/next", "next");
			} else {
				paging.Add("/json/next_cursor", "nextpage");
			}
			RunMappedQuery(response, path, source, resumable, paging, false);
		}

		/// <summary>
		/// Like RunPagedQuery but with a caller-supplied paging map in place of the premium or
		/// cursor choice.
		/// </summary>
		protected internal void RunQuery(string response, string path, string source, IResumable resumable, ItemBag paging) {
			RunMappedQuery(response, path, source, resumable, paging, false);
		}
		
		/// <summary>
		/// Configures a JsonReader from connection inputs, reads rows from response under path,
		/// then checks for errors. With zero rows the whole body goes through VerifyResponse;
		/// otherwise a non-empty errors_message on the first row is thrown as a 500
		/// ConnectorException.
		/// </summary>
		protected internal void RunMappedQuery(string response, string path, string source, IResumable resumable, ItemBag paging, bool extended) {
			JsonReader reader = new JsonReader(Connection);
			ItemBag aggregates = new ItemBag();
		
			// aggregatexpaths and aggregatenames are parallel lists read by index, with the count
			// taken from the paths list; each relative path is prefixed with path, so /json/data
			// and /items give the key /json/data/items.
			for (int index = 0; index < Connection.Count("aggregatexpaths"); index++) {
				aggregates.Add(path + Connection.Get("aggregatexpaths", index), Connection.Get("aggregatenames", index));
			}
			
			ItemBag elementMap = new ItemBag();
		
			// Same pairing for element mappings, again counted from the paths list and prefixed
			// with path.
			for (int index = 0; index < Connection.Count("elementmapxpaths"); index++) {
				elementMap.Add(path + Connection.Get("elementmapxpaths", index), Connection.Get("elementmapnames", index));
			}
			reader.SetSourceUrl(source);
			reader.SetAggregationList(aggregates);
			reader.SetElementMap(elementMap);
			// aggregateformat is applied only when set; otherwise its setter is never called.
			bool flag = StringHelper.IsNullOrEmpty(Connection.GetInput("aggregateformat"));
			
			if (!flag) {
				reader.SetAggregateFormat(Connection.GetInput("aggregateformat"));
			}

			reader.SetMode(JsonReader.JSON);
			
			// extended switches on three extra reader options; RunPagedQuery and RunQuery both
			// pass false, so through them these stay off.
			flag = !extended;
			if (!flag) {
				reader.V(true);
				reader.l(true);
				reader.G(true);
			}
			
			// resumable may be null, as RunJsonQuery passes it.
			reader.Register(resumable);
			reader.ReadRows(response, paging, path, true);

			// Only the first row is inspected for errors_message; later rows are not checked.
			flag = !(reader.RowCount() == 0);
			if (!flag) {
				VerifyResponse(source, response);
			}
			else {
				flag = StringHelper.IsNullOrEmpty(reader.GetRows().Get(0).GetValue("errors_message"));
				
				if(!flag) {
				   throw new ConnectorException("500", reader.GetRows().Get(0).GetValue("errors_message"));
				}
			}
		}
		
		/// <summary>
		/// Resolves the ads account id in three steps: an explicit accountId input wins, then a
		/// value cached in the connection's state store, and last a run of AdsAccountsConnector
		/// whose first row supplies the id, which is then cached so later calls on the same
		/// connection skip the lookup.
		/// </summary>
		protected internal string GetAccountId(IOperationContext context) {
			string accountId;
			
			bool missing = StringHelper.IsNullOrEmpty(context.GetInput("accountId"));
			if (!missing) {
				accountId = context.GetInput("accountId");
			} else {
				// The context object stored under "connection" must be a ConnectionInfo, or the
				// cast throws an InvalidCastException.
				IStateStore store = ((ConnectionInfo)context.GetObject("connection")).GetStateStore();

				IValueHolder cached = store.Get("accountId");
				
				// Only a ValueHolder counts as a cached hit; a null result or any other holder
				// type leads to a fresh lookup.
				bool isHolder = cached is ValueHolder;
				if (isHolder) {
					accountId = (string)((ValueHolder)cached).GetValue();
				} else {
					// Runs the accounts command as a nested operation and collects its rows.
					ExecutionContext2[] accounts = context.RunForRows(new AdsAccountsConnector(), Connection.GetExecutionContext());

					bool none = accounts.Length == 0;
					if (none) {
						// With no accountId input, no cached value and no accounts returned, the
						// caller is told to supply the id.
						throw ErrorMessages.CreateException("500", "You must specify the AccountID connection property.", new object[0]);
					}

					// When several accounts come back, only the first is used: rows with ids A and
					// B yield A.
					ExecutionContext2 first = accounts[0];
					string id = first.GetValue("id");
					
					// Stored as a ValueHolder to match the type test above, so the next call finds
					// it.
					store.Set("accountId", new ValueHolder(id));
					
					accountId = id;
				}
			}
			
			return accountId;
		}

		public static string NamespaceDeclaration = "<ns prefix=twitter name=http://www.ns-vendor.example/ns?TwitterOps/v1/>";
		protected internal static string ProviderName = "twitter";
		public static string UserInputs = "<input name='user' desc='The user name to authenticate with.' source='twitter_user'/>";
		public static string PasswordInput = "<input name='password' style='password' desc='The password to authenticate with.' source='twitter_password' />";
		/// <summary>
		/// AuthInputs lists every credential input that ConfigureAuthentication reads, plus the
		/// client id and secret inputs, which that method does not read.
		/// </summary>
		public static string AuthInputs = "<input name='user' desc='The user name to authenticate with. Either user/password or token/secret_key must be specified.' source='twitter_user'/>" +
			"<input name='password' style='password' desc='The password to authenticate with. Either user/password or token/secret_key must be specified.' source='twitter_password' />" +
			"<input name='use_app_only_authentication' desc='Boolean determining if you are using app only authentication or not.'  source='twitter_use_app_only_authentication'/>" +
			"<input name='token' desc='The OAuth Access Token. Get from Auth Ops. Either user/password or token/secret_key must be specified.'  source='twitter_token'/>" +
			"<input name='secret_key' desc='The OAuth Access Token Secret. Get from Auth Ops. Either user/password or token/secret_key must be specified.'  source='twitter_secretkey'/>" +
			"<input name='oauth_client_id' desc='The consumer key for your twitter app.'/>" +
			"<input name='oauth_client_secret' desc='The consumer secret key for your twitter app.'/>";
		
		/// <summary>
		/// Describes token and secret_key as outputs; nothing in this class writes them.
		/// </summary>
		protected internal static string AuthOutputs = "<output name='token' desc='The XAuth/OAuth Token.' />" +
			"<output name='secret_key' desc='The XAuth/OAuth Secret Key.' />";

		/// <summary>
		/// Connection-level options for timeout, proxy, firewall, certificate and logging;
		/// AccountSettingsConnector appends this after AuthInputs.
		/// </summary>
		protected internal static string CommonInputs = "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" +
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
			"<input name='verbosity'      desc='An integer describing the level of logging detail to use.'/>";
		
		/// <summary>
		/// Percent-encodes the UTF-8 bytes of value, leaving only ASCII letters, digits and -_.~
		/// unescaped. Every other byte becomes % followed by two uppercase hex digits, so a space
		/// gives %20 and é, bytes C3 A9, gives %C3%A9. A null value throws from
		/// Encoding.UTF8.GetBytes.
		/// </summary>
		public static string UrlEncode(string value) {
			byte[] bytes = null;
	
			bytes = Encoding.UTF8.GetBytes(value);
			TextBuilder builder = new TextBuilder();
			int index = 0;
			while (index < bytes.Length) {
				byte current = bytes[index];
				// Casting a byte to char maps it into U+0000 to U+00FF, so bytes from multi-byte
				// characters never match the unreserved set and are escaped one by one.
				char ch = (char)current;
				bool reserved = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.~".IndexOf(ch) < 0;
				if (!reserved) {
					builder.Append(ch);
				} else {
					// PadLeft keeps values below 16 at two digits: byte 10, a newline, becomes
					// %0A.
					builder.Append("%" + Convert.ToString(current > 0 ? current : current + 256, 16).ToUpper().PadLeft(2, '0'));
				}
				index++;
			}
			string result = builder.ToString();
			return result;
		}
	}

}

/*
 * Fetches a Graph API relationship listing for a target. Execute first picks the JSON paths from
 * RelationType, with separate layouts for 'stats' and 'conversions'. It then uses the URL value as
 * it stands, or builds one from Version and Target (falling back to 'me') and lets
 * BuildRelationUrl add the edge name and query. The access token is appended last, and the
 * inherited SendRequest performs the call. GetInputDescription returns a fixed descriptor.
 */
using System;

namespace FacebookConnector {
	internal class RelationSearch : JsonDataRequest, IOperation {
		public void Execute(ActionContext request) {
			this.Context = request;
			// if you are calling ?type=conversions, the json data structure is different from other results. It needs its own path.
			if (request.Bm("RelationType").Equals("stats")) {
				SetBasePath("/json");
			} else if (request.Bm("RelationType").Equals("conversions")) {
				// Conversions use /json/values as the base with /conversions as the aggregate
				// path. start_time and end_time from the same element are added through
				// AddParameter under those names.
				SetBasePath("/json/values");

				SetAggregatePath("/conversions");
				AddParameter("/json/values/start_time", "start_time");
				AddParameter("/json/values/end_time", "end_time");
			} else {
				SetBasePath("/json/data");
			}

			// Construct the base url
			var URL = request.Bm("URL");
			if (StringHelper.Df(URL)) {
				// A Target gives .../vV/123/, and without one the path is .../vV/me/. Target is
				// therefore optional here, unlike in the insights searches.
				if (!(StringHelper.Df(request.Bm("Target")))) {
					URL = (string.Format("https://graph.facebook.com/v{0}/", request.Bm("Version")) + request.Bm("Target") + "/");
				} else {
					URL = (string.Format("https://graph.facebook.com/v{0}/me/", request.Bm("Version")));
				}
				URL = BuildRelationUrl(request, URL);
			}

			// The token joins with '&' onto the '?' that BuildRelationUrl writes for built URLs.
			// It is skipped when the URL already contains access_token= or StringHelper.Df holds
			// for AccessToken.
			if (!(URL.IndexOf("access_token=") >= 0 || StringHelper.Df(request.Bm("AccessToken"))))
				URL += "&access_token=" + StringHelper.Dc(request.Bm("AccessToken"));

			this.SendRequest(request, URL);
		}

		/// <summary>
		/// The RelationType value becomes the path segment right after str, followed by '?', and
		/// every parameter is then appended as '&amp;name=value'.
		/// </summary>
		public string BuildRelationUrl(ActionContext request, string str) {
			var t = request.Bm("RelationType");
			// 'videosuploaded' is the only value rewritten, to the two-segment path
			// 'videos/uploaded'. For example, Target '123' then gives
			// .../123/videos/uploaded?&limit=50.
			bool notVideosUploaded = !(t.Equals("videosuploaded"));
			if (!notVideosUploaded) {
				t = "videos/uploaded";
			}

			str += t + "?";

			// This uses the same cap as the insights search. An unparseable or Df Limit keeps 50,
			// '10' gives &limit=10 and '75' gives &limit=50.
			int limit = 50;
			if (!(StringHelper.Df(request.Bm("Limit")))) {
				try {
					limit = int.Parse(request.Bm("Limit"));
				} catch (Exception) {
				}
			}
			if ((limit < 50)) {
				str = str + "&limit=" + limit;
			} else {
				str += "&limit=50";
			}

			// since, until and offset each pass through the inherited ToUnixTime, while among the
			// query keys only Fields goes through StringHelper.Dc.
			if (!(StringHelper.Df(request.Bm("Fromdatetime")))) str = (str + "&since=" + ToUnixTime(request.Bm("Fromdatetime")));
			if (!(StringHelper.Df(request.Bm("ToDateTime")))) str = (str + "&until=" + ToUnixTime(request.Bm("ToDateTime")));
			if (!(StringHelper.Df(request.Bm("Offset")))) str = (str + "&offset=" + ToUnixTime(request.Bm("Offset")));

			if (!(StringHelper.Df(request.Bm("Fields")))) str = (str + "&fields=" + StringHelper.Dc(request.Bm("Fields")));

			// ExtraUrlParameters is appended last and verbatim, with a '&' inserted only if it
			// does not already begin with one.
			if (!(StringHelper.Df(request.Bm("ExtraUrlParameters")))) {
				if (!(request.Bm("ExtraUrlParameters").StartsWith("&"))) {
					str = (str + "&");
				}
				str = (str + request.Bm("ExtraUrlParameters"));
			}

			return str;
		}

		/// <summary>
		/// The result is sb.ToString() after the Fg calls. Target carries no required attribute
		/// here, in line with the 'me' fallback in Execute, while RelationType is marked required.
		/// </summary>
		public string GetInputDescription() {
			var sb = new StringAppender();
			sb.Fg("<mirorel:info                    desc='Performs a generic search on a given type.'>");
			sb.Fg("<input name='URL'            desc='Setting a URL will cause the search to ignore all other inputs. A search will be performed exclusively with the passed URL. For example, a url returned as nextpage or prevpage could be used here.' />");
			sb.Fg("<input name='RelationType'   desc='The type of relationships to return. For instance: accounts, activities, albums, books, checkins, comments, conversations, events, feed, friends, games, groups, inbox, insights, interests, likes, links, locations, messages, movies, music, notes, notifications, outbox, permissions, photos, posts, statuses, tagged, tags, television, videos, videouploads' required='true' />");
			sb.Fg("<input name='Target'         desc='The id or username of the object you are getting a relationship for.' />");
			sb.Fg("<input name='Limit'          desc='The maximum number of results to return per page.' default='50' />");
			sb.Fg("<input name='Fields'         desc='The fields to request from facebook.' />");
			sb.Fg("<input name='Fromdatetime'   desc='A beginning datetime in a unix timestamp. Generally used for paging. Only results after this date will return.' />");
			sb.Fg("<input name='ToDateTime'     desc='An ending datetime in a unix timestamp. Generally used for paging. Only results before this date will return.' />");
			sb.Fg("<input name='Offset'         desc='An offset for the results. Not commonly used now that since and until are available.' />");
			sb.Fg("<input name='ExtraUrlParameters' desc='Any other extra url parameters to include that are not generally available except for very specific relationships.' />");
			sb.Fg(FacebookRequestBase.DateRangeInputs);
			sb.Fg(FacebookRequestBase.CommonInputs);
			sb.Fg("<input name='RelativeAggregateXPaths#'     desc='A list of relative xpaths to aggregates that should be pushed. These are relative to the actual xpath which is determined by the operation.' /><input name='RelativeAggregateXPathName#'      desc='A list of names to output for the aggregates.' /><input name='AggregateFormat'      desc='The format for aggregate columns.' default='json' />");
			sb.Fg("<input name='timeout'           desc='Timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
			sb.Fg("<input name='proxy_server'      desc='IP Address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not Proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='Port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='User ID used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='Password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The proxy server's authentication scheme.'  values='BASIC, DIGEST, PROPRIETARY, NONE, NTLM' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The proxy server's SSL type.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
			sb.Fg("<input name='firewall_server'   desc='IP Address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='Port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='User ID used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='Password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
			sb.Fg("<input name='logfile'           desc='The connector will log the exchange/transferred data to this file.'/>");
			sb.Fg("<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thunbprint or the SHA1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>");
			sb.Fg("<input name=internalconfig#     desc='Sets a configuration setting on component.'/>");
			sb.Fg("");
			sb.Fg("<output name='facebook:*'     desc='Output will be dependent upon the search.' />");
			sb.Fg("</mirorel:info>");
			string ti = sb.ToString();
			return ti;
		}
	}
}

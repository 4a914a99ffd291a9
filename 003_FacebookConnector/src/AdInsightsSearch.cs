/*
 * Builds and sends a Graph API insights request. Execute sets the request context and the JSON
 * base path, then registers any extra paths. It either uses the URL value as it stands or composes
 * one from Version and Target, which BuildInsightsUrl extends with query parameters. The access
 * token is appended last, and the inherited SendRequest performs the call. GetInputDescription
 * returns a fixed descriptor and shares no state with Execute.
 */
using System;

namespace FacebookConnector {
	internal class AdInsightsSearch : JsonDataRequest, IOperation {
		public void Execute(ActionContext request) {
			// Context is assigned before any inherited call, so every later step of the request
			// runs with it set.
			this.Context = request;

			// The base path is set before AddPath runs for the extra paths below.
			SetBasePath("/json/data");

			var extraXPaths = request.Bm("ExtraXPaths");
			// When StringHelper.Df is false for ExtraXPaths, each item that StringHelper.p yields
			// from it (called with true and a comma) is registered through AddPath.
			if (!(StringHelper.Df(extraXPaths))) {
				foreach (string item in StringHelper.p(extraXPaths, true, ",")) {
					AddPath(item);
				}
			}

			var URL = request.Bm("URL");
			// A URL value for which StringHelper.Df is false is sent as it stands and
			// BuildInsightsUrl is skipped. Limit, Fields, the date keys and the other query keys
			// then have no effect, and only the token step below can still change the URL.
			if (StringHelper.Df(URL)) {
				URL = (string.Format("https://graph.facebook.com/v{0}/", request.Bm("Version")) + request.Bm("Target") + "/");
				URL = BuildInsightsUrl(request, URL);
			}

			// The token is appended only if the URL lacks access_token= and StringHelper.Df is
			// false for the AccessToken value, which passes through StringHelper.Dc. The '&' joins
			// onto the '?' that BuildInsightsUrl writes for built URLs.
			if (!(URL.IndexOf("access_token=") >= 0 || StringHelper.Df(request.Bm("AccessToken"))))
				URL += "&access_token=" + StringHelper.Dc(request.Bm("AccessToken"));
			this.SendRequest(request, URL);
		}

		/// <summary>
		/// Appends 'insights?' and then each parameter as '&amp;name=value', so every built query
		/// starts 'insights?&amp;limit=...'. str is expected to end in '/', as Execute's base does.
		/// </summary>
		public string BuildInsightsUrl(ActionContext request, string str) {
			str += "insights?";

			// 50 is both the default and the ceiling for the page size.
			int limit = 50;
			if (!(StringHelper.Df(request.Bm("Limit")))) {
				// int.Parse throws on text such as 'abc' or on numbers beyond int range. The empty
				// catch then leaves limit at 50.
				try {
					limit = int.Parse(request.Bm("Limit"));
				} catch (Exception) {
				}
			}

			// Values under 50 pass through unchanged, and anything from 50 up is written as 50.
			// For example, Limit '20' gives &limit=20 and Limit '200' gives &limit=50.
			if ((limit < 50)) {
				str = str + "&limit=" + limit;
			} else {
				str += "&limit=50";
			}

			// Breakdowns and Level are appended as they stand, without the StringHelper.Dc call
			// applied to Fields and the time keys.
			if (!(StringHelper.Df(request.Bm("Breakdowns")))) str = (str + "&breakdowns=" + request.Bm("Breakdowns"));
			if (!(StringHelper.Df(request.Bm("Level")))) str = (str + "&level=" + request.Bm("Level"));

			// Fromdatetime, ToDateTime and Offset each pass through the inherited ToUnixTime
			// before being written as since, until and offset.
			if (!(StringHelper.Df(request.Bm("Fromdatetime")))) str = (str + "&since=" + ToUnixTime(request.Bm("Fromdatetime")));
			if (!(StringHelper.Df(request.Bm("ToDateTime")))) str = (str + "&until=" + ToUnixTime(request.Bm("ToDateTime")));
			if (!(StringHelper.Df(request.Bm("Offset")))) str = (str + "&offset=" + ToUnixTime(request.Bm("Offset")));

			if (!(StringHelper.Df(request.Bm("Fields")))) str = (str + "&fields=" + StringHelper.Dc(request.Bm("Fields")));

			// time_range, time_increment and date_preset are each written whenever set. Nothing
			// here chooses between a preset and an explicit range, so every one given reaches the
			// server.
			if (!(StringHelper.Df(request.Bm("TimeInterval")))) str = (str + "&time_range=" + StringHelper.Dc(request.Bm("TimeInterval")));
			if (!(StringHelper.Df(request.Bm("TimeIncrement")))) str = (str + "&time_increment=" + StringHelper.Dc(request.Bm("TimeIncrement")));
			if (!(StringHelper.Df(request.Bm("DatePreset")))) str = (str + "&date_preset=" + StringHelper.Dc(request.Bm("DatePreset")));

			// ExtraUrlParameters is added last and verbatim, with '&' inserted only when it lacks
			// one. For example, 'a=1' and '&a=1' both end as '...&a=1'.
			if (!(StringHelper.Df(request.Bm("ExtraUrlParameters")))) {
				if (!(request.Bm("ExtraUrlParameters").StartsWith("&"))) {
					str = (str + "&");
				}
				str = (str + request.Bm("ExtraUrlParameters"));
			}

			return str;
		}
		/// <summary>
		/// The result is sb.ToString() after the series of Fg calls with the descriptor fragments.
		/// The shared DateRangeInputs and CommonInputs from FacebookRequestBase come after the
		/// entries specific to this operation. Execute and BuildInsightsUrl read their keys
		/// directly and never consult this text.
		/// </summary>
		public string GetInputDescription() {
			var sb = new StringAppender();
			sb.Fg("<mirorel:info                    desc='Performs a generic search on a given type.'>");
			sb.Fg("<input name='URL'            desc='Setting a URL will cause the search to ignore all other inputs. A search will be performed exclusively with the passed URL. For example, a url returned as nextpage or prevpage could be used here.' />");
			sb.Fg("<input name='RelationType'   desc='The type of relationships to return. For instance: accounts, activities, albums, books, checkins, comments, conversations, events, feed, friends, games, groups, inbox, insights, interests, likes, links, locations, messages, movies, music, notes, notifications, outbox, permissions, photos, posts, statuses, tagged, tags, television, videos, videouploads' required='true' />");
			sb.Fg("<input name='Target'         desc='The id or username of the object you are getting a relationship for.' required='true'/>");
			sb.Fg("<input name='Limit'          desc='The maximum number of results to return per page.' default='50' />");
			sb.Fg("<input name='ReportRunId'  desc='The report run use when retrieve data. This acts as an override for other inputs since all filters and response columns will already be specified when the report is run.' />");
			sb.Fg("<input name='Fields'         desc='The fields to request from facebook.' />");
			sb.Fg("<input name='Fromdatetime'   desc='A beginning datetime in a unix timestamp. Generally used for paging. Only results after this date will return.' />");
			sb.Fg("<input name='ToDateTime'     desc='An ending datetime in a unix timestamp. Generally used for paging. Only results before this date will return.' />");
			sb.Fg("<input name='Offset'         desc='An offset for the results. Not commonly used now that since and until are available.' />");
			sb.Fg("<input name='ExtraUrlParameters' desc='Any other extra url parameters to include that are not generally available except for very specific relationships.' />");
			sb.Fg("<input name='TimeInterval'   desc='A timestamp object in the format {time_start, time_stop} or date object {day_start, day_stop}.' />");
			sb.Fg("<input name='TimeIncrement'  desc='The number of days of data aggregation. An int (1-90) or one of monthly or all_days. Defaults to 1 if not set.' />");
			sb.Fg("<input name='ExtraXPaths'    desc='Extra xpaths to specify in the event that there are sibling values to the standard XPath we also need to specify.' />");
			sb.Fg("<input name='DatePreset'     desc='An alternative to specifying the DateStart and DateEnd. A date range will automatically be calculated based on the specified preset value.'  values='today,yesterday,this_week,last_week,last_7_days,last_14_days,last_28_days,last_30_days,last_90_days,this_month,last_month,last_3_months'/>");
			sb.Fg("<input name='Breakdowns'     desc='The breakdowns to use for further breaking down the response data. Available values are age, country, gender, impression_device, placement, region, product_id, hourly_stats_aggregated_by_advertiser_time_zone, hourly_stats_aggregated_by_audience_time_zone.'/>");
			sb.Fg("<input name='Level'          desc='The level to represent the results at.' values='ad,adset,campaign,account'/>");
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

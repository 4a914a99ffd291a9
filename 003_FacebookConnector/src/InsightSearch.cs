/*
 * Fetches Graph API insight data. When the URL value is Df, Execute builds a URL from ID, or from
 * Target, InsightName and the IsApp flag, plus an optional period, since and until query. It then
 * appends the access token, picks the JSON paths according to IsApp, and sends through the
 * inherited SendRequest. BuildQueryString serializes the collected parameter map for that query,
 * and GetInputDescription returns a fixed descriptor.
 */
using System;

namespace FacebookConnector {
	internal class InsightSearch : JsonDataRequest, IOperation {
		public string GetInputDescription() {
			var sb = new StringAppender();
			sb.Fg("<mirorel:info                    desc='Performs a generic search on a given type.'>");
			sb.Fg(FacebookRequestBase.CommonInputs);
			sb.Fg("<input name='URL'            desc='Setting a URL will cause the search to ignore all other inputs. A search will be performed exclusively with the passed URL. For example, a url returned as nextpage or prevpage could be used here.' />");
			sb.Fg("<input name='ID'             desc='The unique identifier for an entity.' />");
			sb.Fg("<input name='Period'         desc='The period of the insight - in case no id is specified.' />");
			sb.Fg("<input name='Target'         desc='The target of the insight - in case no id is specified.' />");
			sb.Fg("<input name='InsightName'    desc='The name of the insight - in case no id is specified.' />");
			sb.Fg("<input name='IsApp'          desc='A boolean indicating if the target is an app.' default='false' />");
			sb.Fg("<input name='Limit'          desc='The maximum number of results to return per page.' default='100' />");
			sb.Fg(FacebookRequestBase.DateRangeInputs);
			sb.Fg("<input name='timeout'           desc='Timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
			sb.Fg("<input name='proxy_server'      desc='IP Address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not Proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='Port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='User ID used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='Password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The proxy server's authentication scheme.'  values='BASIC, DIGEST, PROPRIETARY, NONE, NTLM' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The proxy server's SSL type.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
			sb.Fg("<input name='firewall_server'   desc='IP Address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='Port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='User ID used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='Password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
			sb.Fg("<input name='logfile'           desc='The connector will log the exchange/transferred data to this file.'/>");
			sb.Fg("<input name=internalconfig#     desc='Sets a configuration setting on component.'/>");
			sb.Fg("");
			sb.Fg("<output name='facebook:*'     desc='Output will be dependent upon the search.' />");
			sb.Fg("</mirorel:info>");
			string ti = sb.ToString();
			return ti;
		}
		public void Execute(ActionContext request) {
			this.Context = request;

			// StringHelper.Dh with false as its second argument yields isApp. The flag steers both
			// the path segment built below and the result paths chosen before sending.
			bool isApp = StringHelper.Dh(request.Bm("IsApp"), false);
			// Construct the base url
			var URL = request.Bm("URL");
			if (StringHelper.Df(URL)) {
				var id = request.Bm("ID");
				if (StringHelper.Df(id)) {
					// Without ID, all three of Target, Period and InsightName are needed. If
					// StringHelper.Df holds for any one of them, an error is thrown before any
					// request is made.
					if (StringHelper.Df(request.Bm("Target")) || StringHelper.Df(request.Bm("Period")) || StringHelper.Df(request.Bm("InsightName")))
						throw ErrorMessages.CreateError("GetInsightException", "To retrieve an insights, the Id or the URL is required. Or, you can specify the target, insight name, or period, from which the URL can be generated.");
					// Example: Target '123' and InsightName 'views' give '123/insights/views' with
					// isApp false, and '123/app_insights/views' with isApp true.
					id = request.Bm("Target") + (isApp ? "/app_insights/" : "/insights/") + request.Bm("InsightName");
				}

				// parameters.y is called only for keys where StringHelper.Df is false. Period is
				// added here even when ID was given, so it still reaches the query.
				var parameters = new CaseInsensitiveMap();
				if (!StringHelper.Df(request.Bm("Period"))) parameters.y("period", request.Bm("Period"));
				if (!StringHelper.Df(request.Bm("Fromdatetime"))) parameters.y("since", ToUnixTime(request.Bm("Fromdatetime")));
				if (!StringHelper.Df(request.Bm("ToDateTime"))) parameters.y("until", ToUnixTime(request.Bm("ToDateTime")));
				// With parameters.b() above 0, the URL takes the form
				// .../vV/{id}/?period=day&since=X. Otherwise it ends at the id with no '?'.
				if (parameters.b() > 0) {
					URL = string.Format("https://graph.facebook.com/v{0}/", request.Bm("Version")) + id + "/?" + BuildQueryString(parameters);
				} else {
					URL = (string.Format("https://graph.facebook.com/v{0}/", request.Bm("Version")) + id);
				}
			}
			// Unlike the other searches, the separator is chosen here: '?' for the bare-id form
			// that has none yet, and '&' otherwise.
			if (!(URL.IndexOf("access_token=") >= 0 || StringHelper.Df(request.Bm("AccessToken"))))
				URL += (URL.IndexOf("?") == -1 ? "?" : "&") + "access_token=" + StringHelper.Dc(request.Bm("AccessToken"));

			// App insights use /json/data as the base. Other insights use /json/data/values and
			// register the parent element's id, name, period, title and description through
			// AddAggregateParameter as ID, Name, Period, Title and Description.
			if (isApp) {
				SetBasePath("/json/data");
			} else {
				SetBasePath("/json/data/values");
				AddAggregateParameter("/json/data/id", "ID");
				AddAggregateParameter("/json/data/name", "Name");
				AddAggregateParameter("/json/data/period", "Period");
				AddAggregateParameter("/json/data/title", "Title");
				AddAggregateParameter("/json/data/description", "Description");
			}

			this.SendRequest(request, URL);
		}

		/// <summary>
		/// For each key reached through keys.Fu and keys.Fm, the key, '=', parameters.t(key) and
		/// '&amp;' go to builder.Fg. Values are not passed through StringHelper.Dc. Execute calls
		/// this only when parameters.b() &gt; 0, so there is always a trailing '&amp;' to remove.
		/// </summary>
		string BuildQueryString(CaseInsensitiveMap parameters) {
			var builder = new StringAppender();
			var keys = parameters.C();
			while (keys.Fu()) {
				var key = (string)keys.Fm();
				builder.Fg(key);
				builder.Fg("=");
				builder.Fg(parameters.t(key));
				builder.Fg("&");
			}
			// Keeping builder.D() - 1 characters drops the final '&', so 'period=day&since=X&'
			// becomes 'period=day&since=X'.
			var value = builder.ToString().Substring(0, builder.D() - 1);
			return value;
		}

		protected internal string PrefixText = "";
		protected internal string SuffixText = "";
		protected internal bool IsEnabled = false;
	}
}

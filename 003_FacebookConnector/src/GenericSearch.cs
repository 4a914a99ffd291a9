/*
 * Runs one Graph operation chosen from the request: a lookup by ID, a lookup by user name, or a
 * search by Type. Execute stores the context and the search type, then each branch sets the base
 * path that rows are read from and passes a mode string to ExecuteOperation. GetGraphEndpoint is
 * separate from this path and returns the XML text that describes the accepted inputs and the
 * output.
 */
namespace FacebookConnector {
	/// <summary>
	/// Chooses between a lookup by ID, a lookup by user name, and a search by Type, and sets where
	/// rows are read from for each case.
	/// </summary>
	internal class GenericSearch : FacebookGraphRequest, IOperation {
		/// <summary>
		/// The context and the Type input are stored before the branch is chosen, so Type is set
		/// even when the request turns out to be an ID or user-name lookup.
		/// </summary>
		public void Execute(ActionContext request) {
			this.Context = request;
			this.SetSearchType(request.Bm("Type"));

			var id = request.Bm("ID");
			// ID takes priority over UserName, and a plain search runs only when both are empty.
			if (!(StringHelper.Df(id))) {
				// Single-object lookups return one object at the root, while a search returns a
				// list under data.
				SetBasePath("/json");
				// ExecuteOperation gets the whole request in every branch; the branches differ
				// only in the base path and in the mode string "GET", "GETUSER" or "SEARCH".
				ExecuteOperation(request, "GET");
			} else {
				// UserName is read only after the ID check fails, so a request that carries both
				// ID and UserName becomes an ID lookup.
				var userName = request.Bm("UserName");
				if (!(StringHelper.Df(userName))) {
					SetBasePath("/json");
					ExecuteOperation(request, "GETUSER");
				} else {
					SetBasePath("/json/data");
					ExecuteOperation(request, "SEARCH");
				}
			}
		}

		/// <summary>
		/// The description is built by appending fragments in order, and the shared CommonInputs,
		/// DateRangeInputs and LocationInputs blocks sit between the operation's own inputs, so
		/// their place in the returned text follows this sequence.
		/// </summary>
		public override string GetGraphEndpoint() {
			var sb = new StringAppender();
			sb.Fg("<mirorel:info                    desc='Performs a generic search on a given type.'>");
			sb.Fg("<input name='Type'           desc='The type of object to search. Possible values include: events, groups, pages, places, posts, users.' required='true' values='events,groups,pages,places,posts,users' default='posts' />");
			sb.Fg(FacebookRequestBase.CommonInputs);
			sb.Fg("<input name='URL'            desc='Setting a URL will cause the search to ignore all other inputs. A search will be performed exclusively with the passed URL. For example, a url returned as nextpage or prevpage could be used here.' />");
			sb.Fg("<input name='ID'             desc='The unique identifier for an entity.' />");
			sb.Fg("<input name='UserName'       desc='The username of a person or page.' />");
			sb.Fg("<input name='SearchTerms'    desc='A space separated list of words to search for.' />");
			sb.Fg("<input name='Limit'          desc='The maximum number of results to return per page.' default='100' />");
			sb.Fg("<input name='Fields'         desc='Specific fields to select from Facebook.' />");
			sb.Fg("<input name='LocationLongitude'        desc='An optional input for specifying the longitude of a location when searching places.' />");
			sb.Fg("<input name='LocationLatitude'         desc='An optional input for specifying the latitude of a location when seraching places.' />");
			sb.Fg("<input name='Distance'                 desc='The distance in meters from the point specified by the longitude and latitude when searching places.' />");
			sb.Fg(FacebookRequestBase.DateRangeInputs);
			sb.Fg(FacebookRequestBase.LocationInputs);
			sb.Fg("<input name='timeout'           desc='Timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
			// The proxy settings are appended as one long fragment that holds several input
			// elements; the firewall line below does the same for the firewall settings.
			sb.Fg("<input name='proxy_server'      desc='IP Address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not Proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='Port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='User ID used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='Password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The proxy server's authentication scheme.'  values='BASIC, DIGEST, PROPRIETARY, NONE, NTLM' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The proxy server's SSL type.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
			sb.Fg("<input name='firewall_server'   desc='IP Address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='Port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='User ID used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='Password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
			sb.Fg("<input name='logfile'           desc='The connector will log the exchange/transferred data to this file.'/>");
			sb.Fg("<input name=internalconfig#     desc='Sets a configuration setting on component.'/>");
			sb.Fg("");
			// The output is declared with a wildcard because the returned columns depend on the
			// kind of object that is looked up or searched.
			sb.Fg("<output name='facebook:*'     desc='Output will be dependent upon the search.' />");
			sb.Fg("</mirorel:info>");
			string ti = sb.ToString();
			return ti;
		}
	}
}

/*
 * Builds and runs a Facebook Graph API insights request from the request context's inputs.
 * GetDescription returns the descriptor text listing the accepted inputs and the output pattern.
 * Execute uses an explicit URL input as given; otherwise it assembles one from ID, or from Target
 * plus an endpoint suffix, and adds a query string from the metric, period and date inputs. It
 * then appends the access token and, when enabled, an appsecret_proof parameter. Last, it sets the
 * JSON root (and, for non-app targets, a field name) before handing the URL to
 * ExecuteInsightsRequest. BuildQueryString joins the query table into key=value pairs for that
 * URL.
 */
using System;
using System.Security.Cryptography;
using System.Xml.XPath;

namespace FacebookConnector {
    class InsightsConnector : InsightsOperationBase, IRequestHandler {
      /// <summary>
      /// Returns the operation's descriptor as one string: the common inputs from OperationBase,
      /// the insight-specific inputs with their defaults, the timeout, proxy, firewall and logging
      /// inputs, and a wildcard facebook:* output.
      /// </summary>
      public string GetDescription() {
          TextBuilder builder = new TextBuilder();
          builder.Append("<mirorel:info                    desc='Performs a generic search on a given type.'>");
            builder.Append(OperationBase.CommonInputs);
            builder.Append("<input name='URL'            desc='Setting a URL will cause the search to ignore all other inputs. A search will be performed exclusively with the passed URL. For example, a url returned as nextpage or prevpage could be used here.' />");
            builder.Append("<input name='ID'             desc='The unique identifier for an entity.' />");
            builder.Append("<input name='Period'         desc='The period of the insight - in case no id is specified.' />");
            builder.Append("<input name='Target'         desc='The target of the insight - in case no id is specified.' />");
            builder.Append("<input name='InsightName'    desc='The name of the insight - in case no id is specified.' />");
            builder.Append("<input name='IsApp'          desc='A boolean indicating if the target is an app.' default='false' />");
            builder.Append("<input name='Limit'          desc='The maximum number of results to return per page.' default='100' />");
          builder.Append($"<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
          builder.Append("<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
          builder.Append("<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
          builder.Append("<input name='logfile'           desc='The file where exchanged/transferred data is logged.'/>");
          builder.Append("<input name=internalconfig#     desc='Sets an internal configuration setting.'/>");
          builder.Append("");
            builder.Append("<output name='facebook:*'     desc='Output will be dependent upon the search.' />");
          builder.Append("</mirorel:info>");
          return builder.ToString();
      }
      protected internal string DateFormat = "";
      protected internal string ApiVersion = "";
      protected internal bool IncludeVideo = false;
      /// <summary>
      /// Stores the context first so base-class members can reach it, then builds the request URL
      /// and, at the end, starts the request through ExecuteInsightsRequest.
      /// </summary>
      public void Execute(IRequestContext pLstInputs) {
            this.requestContext = pLstInputs;
            var isAppConnection = Strings.xj(pLstInputs.GetInput("IsApp"), false);
            var isVideo = Strings.xj(pLstInputs.GetInput("IsVideo"), false);
            
            // A non-empty URL input skips all URL building, so a nextpage or prevpage URL from an
            // earlier response is reused as is.
            var s = pLstInputs.GetInput("URL");
            if(Strings.IsNullOrEmpty(s)){
              string id = pLstInputs.GetInput("ID");
              if(Strings.IsNullOrEmpty(id)){
                // Target, Period and InsightName are all required only when neither URL nor ID is
                // given; an ID on its own is enough.
                if(Strings.IsNullOrEmpty(pLstInputs.GetInput("Target")) || Strings.IsNullOrEmpty(pLstInputs.GetInput("Period")) || Strings.IsNullOrEmpty(pLstInputs.GetInput("InsightName"))){
                  throw MessageLocalizer.CreateException("GetInsightException", "To retrieve an insights, you must specify the target, insight name, and period.", new object[0]);
                }
                // The IsApp check comes first, so if both IsApp and IsVideo are true the path is
                // /app_insights.
                string pth = "/insights";
                if(isAppConnection){
                  pth = "/app_insights";
                }else if(isVideo){
                  pth = "/video_insights";
                }
                // For example, Target "123" with IsApp true gives the id "123/app_insights".
                id = pLstInputs.GetInput("Target") + pth;
              }
              // Each optional input is added only when it is non-empty, so the query holds between
              // zero and four entries.
              var query = new NameValueTable();
              if(!Strings.IsNullOrEmpty(pLstInputs.GetInput("InsightName"))){
                query.O("metric",pLstInputs.GetInput("InsightName"));
              }
              if(!Strings.IsNullOrEmpty(pLstInputs.GetInput("Period"))){
                query.O("period",pLstInputs.GetInput("Period"));
              }
              if(!Strings.IsNullOrEmpty(pLstInputs.GetInput("Fromdatetime"))){
                query.O("since", NormalizeId(pLstInputs.GetInput("Fromdatetime")));
                
              }
              if(!Strings.IsNullOrEmpty(pLstInputs.GetInput("ToDateTime"))){
                query.O("until", NormalizeId(pLstInputs.GetInput("ToDateTime")));
                
              }
              if(query.G() > 0){
                s = string.Format("https://graph.facebook.com/v{0}/", pLstInputs.GetInput("Version")) + id + "/?" + BuildQueryString(query);
              }else {
                s = string.Format("https://graph.facebook.com/v{0}/", pLstInputs.GetInput("Version")) + id;
              }
            }
            String accessToken = pLstInputs.GetInput("AccessToken");
            String secret = pLstInputs.GetInput("client_secret");
            // The token is added only if the URL does not already carry access_token=, so a paging
            // URL that holds a token is left alone; "?" or "&" is chosen by whether a query
            // already exists.
            if(s.IndexOf("access_token=") < 0 && !Strings.IsNullOrEmpty(accessToken)){
              s += (s.IndexOf("?") == -1 ? "?" : "&");
              s = s + "access_token=" + Strings.vR(accessToken);
            }
            
            // Only runs when the access token and client secret are both present and
            // UseAppsecretProof passes the Strings.xj check with a default of true.
            if(!Strings.IsNullOrEmpty(accessToken) && !Strings.IsNullOrEmpty(secret) && Strings.xj(pLstInputs.GetInput("UseAppsecretProof"),true)){
                try{//Proof
                    // The proof is an HMAC-SHA256 computed from the access token and the client
                    // secret and then converted to text; any failure is rethrown wrapped in
                    // ConnectorException.
                    var appsecret_proof = Strings.wy(global::CryptoHelper.b(CryptoHelper.ComputeHmacSha256(Strings.LA(accessToken),Strings.LA(secret)), 8));
                    // A plain "&" works here because the access token condition above guarantees
                    // the URL already has a query part.
                    s = s + "&appsecret_proof=" + Strings.vR(appsecret_proof);
                }catch(Exception e){
                    throw new ConnectorException(e);
                }
            }
            
            // Both branches use the same JSON root; only non-app targets also register "/values"
            // as a field name, and it is added before the root is set.
            if(isAppConnection) {
              SetJsonRoot("/json/data");
            }else {
              AddFieldName("/values");
              SetJsonRoot("/json/data");
            }
            
            ExecuteInsightsRequest(pLstInputs, s);
      }
      
      /// <summary>
      /// Writes every entry as key=value followed by "&amp;", then cuts the last character to drop
      /// the trailing "&amp;". For example, metric=x and period=day give "metric=x&amp;period=day".
      /// Values are appended as stored, with no encoding here.
      /// </summary>
      private String BuildQueryString(NameValueTable pNameValueCollection){
        TextBuilder sbStr = new TextBuilder();
        var enu = pNameValueCollection.y();
        while(enu.wD()){
          String key = (String)enu.wf();
          sbStr.Append(key);
          sbStr.Append("=");
          sbStr.Append(pNameValueCollection.M(key));
          sbStr.Append("&");
        }
        String result = sbStr.ToString().Substring(0,sbStr.W() - 1);
        return result;
      }
    }

}

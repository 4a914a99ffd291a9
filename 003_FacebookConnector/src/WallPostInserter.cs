/*
 * Posts form fields to a Graph API edge of a target. Execute checks the FieldName, Fieldvalue and
 * FieldType lists and builds the URL from Version, Target and RelationType. It writes each field
 * as name=value into the post data, reformatting date and datetime values, and sends through the
 * inherited SendWithAccessToken. GetEndpoint, an override, returns a fixed descriptor.
 */
using System;

namespace FacebookConnector {
	internal class WallPostInserter : AccessTokenRequest, IOperation {
		public void Execute(ActionContext request) {
			this.Context = request;
			var relationType = request.Bm("RelationType");
			// Unless RelationType is 'likes', request.BO must return equal results for FieldName,
			// Fieldvalue and FieldType, and at least 1 for FieldName. For example, 2, 2 and 1 is
			// rejected, and so is 0, 0, 0. For 'likes' this check is skipped entirely.
			if (!(relationType.Equals("likes")) && (request.BO("FieldName") != request.BO("Fieldvalue") || request.BO("Fieldvalue") != request.BO("FieldType") || request.BO("FieldName") < 1)) {
				throw ErrorMessages.CreateError("InsertEntityException", "An invalid insert was attempted. Make sure that at least one writable field is specified in the insert.");
			}
			SetApiPath("/json");

			var URL = "";
			var target = request.Bm("Target");
			// The URL ends in '/?' with no query, for example .../vV/123/feed/?, because the
			// fields travel in the post body instead.
			URL = string.Format("https://graph.facebook.com/v{0}/", request.Bm("Version")) + target + "/" + relationType + "/?";

			// One FacebookDate instance is shared by every FormatDate call in the loop.
			FacebookDate raw_json = new FacebookDate();
			try {
				var data = "";
				// The loop bound is BO's result for FieldName. Index i reads the matching entry of
				// each of the three lists through Bw.
				for (int i = 0; i < request.BO("FieldName"); i++) {
					var fName = request.Bw("FieldName", i);
					var fType = request.Bw("FieldType", i);
					var fValue = request.Bw("Fieldvalue", i);
					// Only 'date' or 'datetime' triggers FormatDate, and the match is
					// case-sensitive, so type 'Date' leaves the value untouched.
					if (fType.Equals("date") || fType.Equals("datetime")) {
						fValue = FormatDate(raw_json, fValue);
					}

					// '&' goes between pairs and never before the first, so two fields give
					// 'a=1&b=2'. Names are lower-cased before StringHelper.Dc, so 'Message' is
					// sent as 'message'.
					if (i > 0) {
						data += "&";
					}
					data += StringHelper.Dc(fName.ToLower()) + "=" + StringHelper.Dc(fValue);
				}
				SetPostData(data);
			} catch (Exception ex) {
				throw new HttpClientException(ex);
			}

			this.SendWithAccessToken(request, URL);
		}
		/// <summary>
		/// The result is sb.ToString() after the Fg calls. The FieldName#, Fieldvalue# and
		/// FieldType# entries name the three lists that Execute compares through BO before posting.
		/// </summary>
		public override string GetEndpoint() {
			var sb = new StringAppender();
			sb.Fg("<mirorel:info                    desc='Posts a message to the wall of an object.'>");
			sb.Fg(FacebookRequestBase.CommonInputs);
			sb.Fg("<input name='Target'             desc='The id or username of the object the status update is being posted to. Possible id's include an event, group, or user.' required='true'/>");
			sb.Fg("<input name='RelationType'       desc='The relationship being used for the insert.'/>");
			sb.Fg("<input name='FieldName#'         desc='The name of the field used when inserting.'/>");
			sb.Fg("<input name='Fieldvalue#'        desc='The value to specify for the field when inserting.'/>");
			sb.Fg("<input name='FieldType#'         desc='The type of field being inserted.' values='string,double,integer,boolean,date,datetime'/>");
			sb.Fg("<input name='timeout'           desc='Timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");
			sb.Fg("<input name='proxy_server'      desc='IP Address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not Proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='Port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='User ID used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='Password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The proxy server's authentication scheme.'  values='BASIC, DIGEST, PROPRIETARY, NONE, NTLM' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The proxy server's SSL type.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
			sb.Fg("<input name='firewall_server'   desc='IP Address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='Port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='User ID used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='Password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");
			sb.Fg("<input name='logfile'           desc='The connector will log the exchange/transferred data to this file.'/>");
			sb.Fg("<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thunbprint or the SHA1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>");
			sb.Fg("<input name=internalconfig#     desc='Sets a configuration setting on component.'/>");
			sb.Fg("");
			sb.Fg("<output name='facebook:id'     desc='The id of the status update.' />");
			sb.Fg("</mirorel:info>");
			string ti = sb.ToString();
			return ti;
		}
	}
}

/*
 * Turns numbered field name, value and type inputs from the action context into a form-encoded
 * body and posts it with an access token to a Graph API URL built from the context's Version,
 * Target and ID. Insert stores the context, checks the field inputs line up, formats date values,
 * sets the path and post data, and then sends. GetEndpoint returns a fixed text description of the
 * inputs and the facebook:id output.
 */
using System;


namespace FacebookConnector {
	internal class WallPostCommand : AccessTokenRequest, IOperation {
		public void Insert(ActionContext oCmd) {
			this.Context = oCmd;

			// Requires the BO results for FieldName, Fieldvalue and FieldType to be equal, and the
			// FieldName one to be at least 1, because the loop below reads every index of all
			// three up to that bound; otherwise the insert is rejected before any request is
			// built.
			if (!(oCmd.BO("FieldName") == oCmd.BO("Fieldvalue") && oCmd.BO("Fieldvalue") == oCmd.BO("FieldType") && oCmd.BO("FieldName") >= 1)) {
				throw ErrorMessages.CreateError("UpdateEntityException", "An invalid insert was attempted. Make sure that at least one writable field is specified in the insert.", new object[0]);
			}

			SetApiPath("/json");
			string requestUrl = "";

			string target = oCmd.Bm("Target");

			requestUrl = "https://graph.facebook.com/v" + oCmd.Bm("Version") + "/" + target + "/" + oCmd.Bm("ID") + "/?";

			string ret = "";
			FacebookDate dateParser = new FacebookDate();

			int i;
			string colValue;
			string colName;
			string dataType;

			try {
				for (i = 0; i < oCmd.BO("FieldName"); i++) {
					colName = oCmd.Bw("FieldName", i);
					dataType = oCmd.Bw("FieldType", i);
					colValue = oCmd.Bw("Fieldvalue", i);
					// Only date and datetime values pass through FormatDate, and the comparison is
					// case sensitive, so "Date" is sent unformatted.
					if (dataType.Equals("date") || dataType.Equals("datetime")) {
						colValue = FormatDate(dateParser, colValue);
					}
					// Separators go only between pairs, so fields Message/hi and Link/x yield
					// message=hi&link=x, with names lowercased and both sides passed through
					// StringHelper.Dc.
					if (i > 0) {
						ret += "&";
					}
					ret += StringHelper.Dc(colName.ToLower()) + "=" + StringHelper.Dc(colValue);
				}
			} catch (Exception ex) {
				throw new HttpClientException(ex);
			}

			// The body has to be set here because SendWithAccessToken receives only the context
			// and the URL.
			SetPostData(ret);
			UseAggregation = false;

			SendWithAccessToken(oCmd, requestUrl);
		}

		/// <summary>
		/// Reads no Context, so it works whether or not Insert has run.
		/// </summary>
		public override String GetEndpoint() {
			StringAppender oFDoc = new StringAppender();

			oFDoc.Fg("<mirorel:info                    desc='Posts a message to the wall of an object.'>");
			oFDoc.Fg(FacebookRequestBase.CommonInputs);

			oFDoc.Fg("<input name='ID'                    desc='The id of the object being updated.' required='true'/>");
			oFDoc.Fg("<input name='FieldName#'            desc='The name of the field used when inserting.'/>");
			oFDoc.Fg("<input name='Fieldvalue#'           desc='The value to specify for the field when inserting.'/>");
			oFDoc.Fg("<input name='FieldType#'            desc='The type of field being inserted.' values='string,double,integer,boolean,date,datetime'/>");

			oFDoc.Fg("<input name='timeout'           desc='Timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");

			oFDoc.Fg("<input name='proxy_server'      desc='IP Address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not Proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='Port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='User ID used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='Password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The proxy server's authentication scheme.'  values='BASIC, DIGEST, PROPRIETARY, NONE, NTLM' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The proxy server's SSL type.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");
			oFDoc.Fg("<input name='firewall_server'   desc='IP Address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='Port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='User ID used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='Password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");

			oFDoc.Fg("<input name='logfile'           desc='The connector will log the exchange/transferred data to this file.'/>");
			oFDoc.Fg("<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thunbprint or the SHA1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>");
			oFDoc.Fg("<input name=internalconfig#     desc='Sets a configuration setting on component.'/>"); 

			oFDoc.Fg("");
			oFDoc.Fg("<output name='facebook:id'     desc='The id of the status update.' />");
			oFDoc.Fg("</mirorel:info>");

			string sRet = oFDoc.ToString();
			return sRet;
		}

	}



}

/*
 * Updates a Graph API object by posting a url-encoded body of field pairs to the path formed from
 * Target and ID. Execute checks that the FieldName, Fieldvalue and FieldType lists line up, builds
 * the body pair by pair, hands it to SetObjectId and posts it through ExecuteFormPost.
 * GetDescription returns the markup text that describes the accepted inputs and the id output.
 */
using System;







namespace FacebookConnector

{
	internal class FacebookObjectUpdater : FormPostOperationBase, IRequestHandler

	{

		public void Execute(IRequestContext context)

		{

			requestContext = context;

			// The three iZ results must be equal and the FieldName one at least 1, because the
			// loop reads all three lists at the same index; otherwise the update is refused with
			// an exception.
			if (context.iZ("FieldName") == context.iZ("Fieldvalue") && context.iZ("Fieldvalue") == context.iZ("FieldType") && context.iZ("FieldName") >= 1)

			{

			}

			else

			{

				throw MessageLocalizer.CreateException("UpdateEntityException", "An invalid insert was attempted. Make sure that at least one writable field is specified in the insert.");

			}

			SetResultRoot("/json");

			string url = "";

			string @object = context.GetInput("Target");

			// Example: Version "N", Target "X" and ID "42" give vN/X/42/? with nothing after the
			// '?'.
			url = string.Format("https://graph.facebook.com/v{0}/", context.GetInput("Version")) + @object + "/" + context.GetInput("ID") + "/?";

			string postdata = "";

			// A single ProviderDateTime is reused for every date or datetime field.
			ProviderDateTime df = new ProviderDateTime();

			try

			{

				for (int fieldcounter = 0;fieldcounter < context.iZ("FieldName");fieldcounter++)

				{

					string field = context.ew("FieldName", fieldcounter);

					string type = context.ew("FieldType", fieldcounter);

					string value = context.ew("Fieldvalue", fieldcounter);

					// Type names are compared case-sensitively, so a type of "Date" is sent
					// unconverted.
					if (type.Equals("date") || type.Equals("datetime"))

					{

						value = ReadIdFrom(df, value);

					}

					// Pairs are joined by '&' from the second one on, so the body never starts
					// with it. Field names are lowercased before passing through Strings.vR.
					if (fieldcounter > 0)

					{

						postdata += "&";

					}

					postdata = postdata + Strings.vR(field.ToLower()) + "=" + Strings.vR(value);

				}

			}

			catch (Exception e)

			{

				// Any failure while building pairs, including one in ReadIdFrom, surfaces as a
				// ConnectorException that wraps the original.
				throw new ConnectorException(e);

			}

			SetObjectId(postdata);

			// aggregateResults is turned off for this post before ExecuteFormPost runs.
			aggregateResults = false;

			ExecuteFormPost(context, url);

		}

		public override string GetDescription()

		{

			// The returned text lists the common inputs, the numbered field inputs, timeout,
			// proxy, firewall, logging, certificate and internal settings, then the facebook:id
			// output, all inside one mirorel:info element.
			TextBuilder n = new TextBuilder();

			n.Append("<mirorel:info                    desc='Posts a message to the wall of an object.'>");

			n.Append(OperationBase.CommonInputs);

			n.Append("<input name='ID'                    desc='The id of the object being updated.' required='true'/>");

			n.Append("<input name='FieldName#'            desc='The name of the field used when inserting.'/>");

			n.Append("<input name='Fieldvalue#'           desc='The value to specify for the field when inserting.'/>");

			n.Append("<input name='FieldType#'            desc='The type of field being inserted.' values='string,double,integer,boolean,date,datetime'/>");

			n.Append("<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />");

			n.Append("<input name='proxy_server'      desc='The IP address or host name of the proxy server used for the request.' source='proxy_server' /><input name='proxy_auto'        desc='Whether or not the proxy should be detected from Windows system settings. This takes precedence over other proxy settings and is not available in Java.' source='proxy_auto' value='TRUE,FALSE' default='FALSE' /><input name='proxy_port'        desc='The port number of the proxy server.' source='proxy_port' /><input name='proxy_user'        desc='The user Id used to authenticate with the proxy server.' source='proxy_user' /><input name='proxy_password'    desc='The password used to authenticate with the proxy server.' source='proxy_password' /><input name='proxy_authscheme'  desc='The authentication scheme of the proxy server.'  values='BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE' def='BASIC' /><input name='proxy_authtoken'   desc='The proxy authentication token.' /><input name='proxy_ssltype'     desc='The SSL type of the proxy server.'  values='AUTO, ALWAYS, NEVER, TUNNEL' def='AUTO'/>");

			n.Append("<input name='firewall_server'   desc='The IP address or host name of the firewall.' source='firewall_host' /><input name='firewall_port'     desc='The port number of the firewall.' source='firewall_port' /><input name='firewall_user'     desc='The user Id used to authenticate with the firewall.' source='firewall_user' /><input name='firewall_password' desc='The password used to authenticate with the firewall.' source='firewall_password' /><input name='firewall_type'     desc='The type of the firewall.' values='NONE,TUNNEL,SOCKS4,SOCKS5' source='firewall_type' default='NONE'/>");

			n.Append("<input name='logfile'           desc='The file where exchanged/transferred data is logged.'/>");

			n.Append("<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>");

			n.Append("<input name=internalconfig#     desc='Sets an internal configuration setting.'/>");

			n.Append("");

			n.Append("<output name='facebook:id'     desc='The id of the status update.' />");

			n.Append("</mirorel:info>");

			string info = n.ToString();

			return info;

		}

	}

}

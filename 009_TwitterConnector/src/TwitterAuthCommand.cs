/*
 * Runs the Twitter OAuth exchange and outputs access_token and secret_key. Execute requires
 * oauth_client_id and oauth_client_secret and accepts authmode APP or WEB, defaulting to WEB. One
 * of three paths configures a TwitterConnector and calls OAuthFlow.RunExchange on it. With
 * use_app_only_authentication it uses OAuth 2.0 client credentials. Otherwise APP sets a return
 * location, and WEB needs an auth token or user and password. The tokens are then read back from
 * the same connector, so it carries both settings and results.
 */
using EvdeFen.CLR.Communication.XmlClient;
using EvdeFen.CLR.Entry.ServiceBase;
using EvdeFen.CLR.ServiceInterface.Entry;
using EvdeFen.Twitter.Schema;
using System;
namespace Twitter.Connector {
internal class TwitterAuthCommand : ICommand
{
    /// <summary>
    /// Builds the metadata XML: the user and password inputs, the callback, token, client and mode
    /// inputs, the common inputs and the auth outputs.
    /// </summary>
    public string Describe() {
        TextBuilder stringBuilder = new TextBuilder();
        stringBuilder.Append("<mirorel:info desc=\'Authenticate to Twitter service. Gets the XAuth Token and Secret key associated with the User and Password provided.\'>");
        stringBuilder.Append(TwitterConnectorBase.UserInputs);
        stringBuilder.Append(TwitterConnectorBase.PasswordInput);
        stringBuilder.Append("<input name=\'callbackurl\' desc=\'The url Twitter should return to after going through the authorization prompt\'/>");
        stringBuilder.Append("<input name=\'verifier\' desc=\'The verifier code. Only available for OAUTH v1.0.\'/>");
        stringBuilder.Append("<input name=\'authtoken\' desc=\'The request token. Only available for OAUTH v1.0.\'/>");
        stringBuilder.Append("<input name=\'secret_key\' desc=\'The request token secret. Only available for OAUTH v1.0.\'/>");
        stringBuilder.Append("<input name=\'oauth_client_id\' desc=\'The consumer key for your twitter app.\'/>");
        stringBuilder.Append("<input name=\'oauth_client_secret\' desc=\'The consumer secret key for your twitter app.\'/>");
        stringBuilder.Append("<input name=\'authmode\' desc=\'Enter either APP or WEB. The mode to get auth request. If you choose the App mode, you do not need specify the verifier, token, secret_key both. It will launch your browser and auth your account. Only available for OAUTH v1.0.\' def=\'APP\'/>");
        stringBuilder.Append("<input name=\'use_app_only_authentication\' desc=\'Boolean indicating if you retrieving a token for an Application Only Login.\' default=\'false\'/>");
        stringBuilder.Append(TwitterConnectorBase.CommonInputs);
        stringBuilder.Append(TwitterConnectorBase.AuthOutputs);
        stringBuilder.Append("</mirorel:info>");
        return stringBuilder.ToString();
    }

    public void Execute(IOperationContext context) {
        TwitterConnector connector = new TwitterConnector(context);
        // Both client credentials are needed for every path; if either is empty the call fails
        // with the final error below.
        if (!StringHelper.IsNullOrEmpty(context.GetInput("oauth_client_id")) && !StringHelper.IsNullOrEmpty(context.GetInput("oauth_client_secret")))
        {
            // The default and the input are upper-cased before comparison, so "app" selects APP
            // and an empty input selects WEB.
            String strVal = StringHelper.IfEmpty(context.GetInput("authmode"), "Web").ToUpper();
            if (strVal.Equals("APP") || strVal.Equals("WEB"))
            {
                connector.SuccessMessage("Twitter Authorization Successful!");
                connector.FailureMessage("Twitter Authorization Failed!");
                // An empty or unparsable use_app_only_authentication counts as false, selecting
                // the APP or WEB path.
                if (!StringHelper.ParseBoolean(context.GetInput("use_app_only_authentication"), false))
                {
                    if (strVal.Equals("APP"))
                    {
                        if (!StringHelper.IsNullOrEmpty(context.GetInput("callbackurl")))
                        {
                            connector.Location(context.GetInput("callbackurl"));
                        }
                        else
                        {
                            // Without a callbackurl input, a fixed local address on port 33333 is
                            // used as the location.
                            connector.Location("http://localhost:33333/");
                        }

                        try
                        {
                            // This path passes 1 as the last argument, where the WEB and
                            // client-credentials paths pass 0.
                            OAuthFlow.RunExchange((OAuthSettings)connector, context, true, 1);
                        }
                        catch (ConnectorException)
                        {
                            if (connector.Status().StartsWith("<?xml"))
                            {
                                XmlReader xmlReader = new XmlReader(context);
                                xmlReader.ReadRows(connector.Status(), "/errors");
                                throw new ConnectorException(xmlReader.GetRows().Get(0).GetValue("error@code"), xmlReader.GetRows().Get(0).GetValue("error"));
                            }
                            JsonReader jsonReader = new JsonReader(context);
                            jsonReader.ReadRows(connector.Status(), "/errors");
                            throw new ConnectorException(jsonReader.GetRows().Get(0).GetValue("code"), jsonReader.GetRows().Get(0).GetValue("message"));
                        }
                    }
                    else
                    {
                        if (StringHelper.IsNullOrEmpty(context.GetInput("authtoken")))
                        {
                            // The check uses &&, so this error is raised only when the auth token,
                            // the user and the password are all empty.
                            if (StringHelper.IsNullOrEmpty(context.GetInput("user")) && StringHelper.IsNullOrEmpty(context.GetInput("password")))
                            {
                                throw ErrorMessages.CreateException("Auth", "Either user/password or oauth access token/secret must be specified.", new Object[0]);
                            }

                        }

                        // The authtoken input, possibly empty, is handed to the connector through
                        // Callback before the exchange.
                        connector.Callback(context.GetInput("authtoken"));
                        OAuthFlow.RunExchange((OAuthSettings)connector, context, true, 0);
                    }
                }
                else
                {
                    connector.OAuthVersion("2.0");
                    // OAuth 2.0 is selected and the token endpoint URL is set through ConsumerKey.
                    connector.ConsumerKey("https://api.twitter.com/oauth2/token");
                    // grant_type is added to the connector's existing extra parameters and the bag
                    // is written back.
                    ItemBag parameters = connector.ExtraParameters();
                    parameters.Add("grant_type", "client_credentials");
                    connector.ExtraParameters(parameters);
                    // The value stored through LastError marks this path; the output step below
                    // compares against it to choose URL decoding.
                    connector.LastError("client_credentials");
                    OAuthFlow.RunExchange((OAuthSettings)connector, context, true, 0);
                }

                // Client-credentials tokens are passed through StringHelper.UrlDecode before they are
                // returned.
                if (connector.LastError().Equals("client_credentials"))
                {
                    context.SetOutput("access_token", StringHelper.UrlDecode(connector.Callback()));
                }
                else
                {
                    context.SetOutput("access_token", connector.Callback());
                }

                // In every path, secret_key is taken from the connector's Source value.
                context.SetOutput("secret_key", connector.Source());
                context.Next();
            }
            else
            {
                throw ErrorMessages.CreateException("Auth", "Invalid AuthMode. Set AuthMode to \'Web\' or \'App\'.", new Object[0]);
            }

        }
        else
        {
            throw ErrorMessages.CreateException("Auth", "The OAuthClientId and OAuthClientSecret connection properties must be specified.", new Object[0]);
        }

    }

    public TwitterAuthCommand() {
    }
}
}

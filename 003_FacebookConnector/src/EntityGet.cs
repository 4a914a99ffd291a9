/*
 * Reads Facebook Graph entities through the shared read machinery of ReadOperationBase, choosing
 * where the result sits in the JSON response before the read runs. Execute stores the context,
 * picks the JSON root and request method according to whether an ID input is present, and then
 * calls ExecuteRead. GetDescription returns the XML metadata listing the accepted inputs,
 * including the shared CommonInputs block and the proxy and firewall settings, and declares a
 * wildcard output.
 */
using System.Xml.XPath;


namespace FacebookConnector
{
    /// <summary>
    ///  searches an entity by the unique id.
    /// </summary>
    internal class EntityGet : ReadOperationBase, IRequestHandler {

        public void Execute(IRequestContext context) {
            // Assigned before any other step so the inherited field already holds this request's
            // context when SetJsonRoot and ExecuteRead run.
            requestContext = context;
            // With a non-empty ID the response is read from the /json root using the GET method;
            // without one the result is taken from /json/data and an empty method string is
            // passed. For example ID=12345 selects /json and GET, while an empty or missing ID
            // selects /json/data and the empty method.
            bool noId = Strings.IsNullOrEmpty(context.GetInput("ID"));
            if (!noId) {
                SetJsonRoot("/json");
                ExecuteRead(context, "GET");
            } else {
                SetJsonRoot("/json/data");
                ExecuteRead(context, "");
            }
        }

        /// <summary>
        /// The XML is assembled by plain concatenation in a fixed order: the info element, the
        /// shared inputs, this operation's own inputs, the connection settings and finally the
        /// output, so the closing info tag has to stay last.
        /// </summary>
        public string GetDescription() {
            TextBuilder builder = new TextBuilder();
            builder.Append("<mirorel:info\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Performs\x20a\x20generic\x20search\x20on\x20a\x20given\x20type.\'>");
            builder.Append(OperationBase.CommonInputs);
            // Defaults and value lists in these attributes, such as Limit 100 and timeout 60 where
            // 0 means no timeout, are only declared here; Execute itself reads nothing but the ID
            // input.
            builder.Append("<input\x20name=\'URL\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Setting\x20a\x20URL\x20will\x20cause\x20the\x20search\x20to\x20ignore\x20all\x20other\x20inputs.\x20A\x20search\x20will\x20be\x20performed\x20exclusively\x20with\x20the\x20passed\x20URL.\x20For\x20example,\x20a\x20url\x20returned\x20as\x20nextpage\x20or\x20prevpage\x20could\x20be\x20used\x20here.\'\x20/>");
            builder.Append("<input\x20name=\'ID\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20unique\x20identifier\x20for\x20an\x20entity.\'\x20/>");
            builder.Append("<input\x20name=\'Limit\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20maximum\x20number\x20of\x20results\x20to\x20return\x20per\x20page.\'\x20default=\'100\'\x20/>");
            builder.Append("<input\x20name=\'Fields\'\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Specific\x20fields\x20to\x20select\x20from\x20Facebook.\'\x20/>");
            builder.Append("<input\x20name=\'timeout\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20timeout,\x20in\x20seconds,\x20for\x20the\x20operation\x20to\x20complete.\x20Zero\x20(0)\x20means\x20no\x20timeout.\'\x20default=\'60\'\x20/>");
            // The proxy and firewall inputs carry source attributes naming the setting each one
            // maps to, such as firewall_server mapping to firewall_host.
            builder.Append("<input\x20name=\'proxy_server\'\x20\x20\x20\x20\x20\x20desc=\'The\x20IP\x20address\x20or\x20host\x20name\x20of\x20the\x20proxy\x20server\x20used\x20for\x20the\x20request.\'\x20source=\'proxy_server\'\x20/><input\x20name=\'proxy_auto\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Whether\x20or\x20not\x20the\x20proxy\x20should\x20be\x20detected\x20from\x20Windows\x20system\x20settings.\x20This\x20takes\x20precedence\x20over\x20other\x20proxy\x20settings\x20and\x20is\x20not\x20available\x20in\x20Java.\'\x20source=\'proxy_auto\'\x20value=\'TRUE,FALSE\'\x20default=\'FALSE\'\x20/><input\x20name=\'proxy_port\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20port\x20number\x20of\x20the\x20proxy\x20server.\'\x20source=\'proxy_port\'\x20/><input\x20name=\'proxy_user\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20user\x20Id\x20used\x20to\x20authenticate\x20with\x20the\x20proxy\x20server.\'\x20source=\'proxy_user\'\x20/><input\x20name=\'proxy_password\'\x20\x20\x20\x20desc=\'The\x20password\x20used\x20to\x20authenticate\x20with\x20the\x20proxy\x20server.\'\x20source=\'proxy_password\'\x20/><input\x20name=\'proxy_authscheme\'\x20\x20desc=\'The\x20authentication\x20scheme\x20of\x20the\x20proxy\x20server.\'\x20\x20values=\'BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE\'\x20def=\'BASIC\'\x20/><input\x20name=\'proxy_authtoken\'\x20\x20\x20desc=\'The\x20proxy\x20authentication\x20token.\'\x20/><input\x20name=\'proxy_ssltype\'\x20\x20\x20\x20\x20desc=\'The\x20SSL\x20type\x20of\x20the\x20proxy\x20server.\'\x20\x20values=\'AUTO,\x20ALWAYS,\x20NEVER,\x20TUNNEL\'\x20def=\'AUTO\'/>");
            builder.Append("<input\x20name=\'firewall_server\'\x20\x20\x20desc=\'The\x20IP\x20address\x20or\x20host\x20name\x20of\x20the\x20firewall.\'\x20source=\'firewall_host\'\x20/><input\x20name=\'firewall_port\'\x20\x20\x20\x20\x20desc=\'The\x20port\x20number\x20of\x20the\x20firewall.\'\x20source=\'firewall_port\'\x20/><input\x20name=\'firewall_user\'\x20\x20\x20\x20\x20desc=\'The\x20user\x20Id\x20used\x20to\x20authenticate\x20with\x20the\x20firewall.\'\x20source=\'firewall_user\'\x20/><input\x20name=\'firewall_password\'\x20desc=\'The\x20password\x20used\x20to\x20authenticate\x20with\x20the\x20firewall.\'\x20source=\'firewall_password\'\x20/><input\x20name=\'firewall_type\'\x20\x20\x20\x20\x20desc=\'The\x20type\x20of\x20the\x20firewall.\'\x20values=\'NONE,TUNNEL,SOCKS4,SOCKS5\'\x20source=\'firewall_type\'\x20default=\'NONE\'/>");
            builder.Append("<input\x20name=\'logfile\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20file\x20where\x20exchanged/transferred\x20data\x20is\x20logged.\'/>");
            builder.Append("<input\x20name=internalconfig#\x20\x20\x20\x20\x20desc=\'Sets\x20an\x20internal\x20configuration\x20setting.\'/>");
            builder.Append("");
            // A wildcard output name is declared instead of fixed columns because, as its text
            // says, the output depends on the search.
            builder.Append("<output\x20name=\'facebook:*\'\x20\x20\x20\x20\x20desc=\'Output\x20will\x20be\x20dependent\x20upon\x20the\x20search.\'\x20/>");
            builder.Append("</mirorel:info>");
            string description = builder.ToString();
            return description;
        }

    }

}

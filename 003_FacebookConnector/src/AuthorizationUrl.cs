/*
 * Produces the address of the Facebook OAuth dialog used for user authorization and returns it as
 * the url output. Execute builds a request object from the context with OAuthRequest.yx, passes it
 * to BuildAuthorizationUrl, writes the returned string as url and then calls iU on the context.
 * BuildAuthorizationUrl fills in the dialog endpoint and the optional query values, and AuthFlow.A
 * then turns the request into the final string.
 */
using System.Xml.XPath;


namespace FacebookConnector
{
    /// <summary>
    ///  generates a user authorization url.
    /// </summary>
    internal class AuthorizationUrl : IRequestHandler {

        public string GetDescription() {
            TextBuilder builder = new TextBuilder();
            builder.Append("<mirorel:info\x20desc=\'Generate\x20user\x20authorization\x20url.\'>");
            builder.Append("<input\x20name=\'Scope\'\x20\x20\x20\x20desc=\'The\x20specific\x20permissions\x20request\x20from\x20the\x20user.\'/>");
            builder.Append("<input\x20name=\'Auth_Type\'\x20\x20desc=\'An\x20optional\x20parameter\x20to\x20pass\x20Facebook.\x20Set\x20the\x20value\x20to\x20rerequest\x20to\x20request\x20the\x20same\x20permissions\x20again\x20if\x20the\x20user\x20declined\x20some\x20of\x20them.\'/>");
            builder.Append("<input\x20name=\'client_id\'\x20\x20\x20required=\'true\'\x20desc=\'The\x20client\x20id.\'/>");
            builder.Append("<input\x20name=\'callback_url\'\x20desc=\'The\x20callback\x20URL.\'/>");
            builder.Append("<input\x20name=\'grant_type\'\x20\x20\x20values=\'Code,Implicit\'\x20default=\'Code\'\x20desc=\'Authorization\x20grant\x20type.\x20Only\x20available\x20for\x20OAUTH\x20v2.0.\'/>");
            builder.Append("<output\x20name=\'url\'\x20desc=\'The\x20URL\x20used\x20to\x20be\x20user\x20authorization.\'/>");
            builder.Append("</mirorel:info>");
            string description = builder.ToString();
            return description;
        }

        public void Execute(IRequestContext context) {
            OAuthRequest request = OAuthRequest.yx(context);
            context.SetOutput("url", BuildAuthorizationUrl(request, context));
            context.iU();
        }

        public static string BuildAuthorizationUrl(OAuthRequest request, IRequestContext context) {
            request.V("2.0");
            // An absent or empty version input falls back to 2.2, so the endpoint path starts with
            // v2.2; a version input of 3.1 gives v3.1 instead.
            string version = !Strings.IsNullOrEmpty(context.GetInput("version")) ? context.GetInput("version") : "2.2";
            request.l("https://www.facebook.com/v" + version + "/dialog/oauth");
            // Scope, Auth_Type and state are each added only when their input is non-empty, so
            // unset inputs never appear as empty parameters.
            bool skip = Strings.IsNullOrEmpty(context.GetInput("Scope"));
            if (!skip) {
                request.rc().O("scope", context.GetInput("Scope"));
            }
            skip = Strings.IsNullOrEmpty(context.GetInput("Auth_Type"));
            if (!skip) {
                request.rc().O("auth_type", context.GetInput("Auth_Type"));
            }
            skip = Strings.IsNullOrEmpty(context.GetInput("state"));
            if (!skip) {
                request.rc().O("state", context.GetInput("state"));
            }
            // The true argument is passed to AuthFlow.A unchanged, and whatever string it returns
            // becomes the url output.
            string result = AuthFlow.A(request, context, true);
            return result;
        }

    }

}

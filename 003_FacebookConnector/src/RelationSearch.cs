/*
 * Searches a Facebook Graph edge of a target object, or of me when no target is given, and hands
 * the finished URL to InsightsOperationBase for execution. Execute first configures how the JSON
 * response is read, picking a root and extra field names or name mappings for the stats,
 * conversions and leads relations, then adds any static mappings and sub-repeat paths. It then
 * uses the URL input as given or builds one through BuildRelationUrl, and appends the access token
 * and optional appsecret proof in the same way as the insights search. GetDescription returns the
 * matching XML metadata.
 */
using System;
using System.Xml.XPath;


namespace FacebookConnector
{
    /// <summary>
    ///  performs a generic search on a edge
    /// </summary>
    internal class RelationSearch : InsightsOperationBase, IRequestHandler {

        public void Execute(IRequestContext context) {
            // Assigned first so the inherited field holds this request's context before the
            // inherited setup calls below.
            requestContext = context;
            // RelationType comparisons are exact and case-sensitive: stats reads from /json;
            // conversions reads from /json/values with a /conversions field and its start_time and
            // end_time mapped to output names; leads reads from /json/data with a /field_data
            // field.
            bool isStats = context.GetInput("RelationType").Equals("stats");
            if (isStats) {
                SetJsonRoot("/json");
            } else if (context.GetInput("RelationType").Equals("conversions")) {
                SetJsonRoot("/json/values");
                AddFieldName("/conversions");
                AddNameMapping("/json/values/start_time", "start_time");
                AddNameMapping("/json/values/end_time", "end_time");
            } else if (context.GetInput("RelationType").Equals("leads")) {
                SetJsonRoot("/json/data");
                AddFieldName("/field_data");
            } else {
                // For any other relation a non-empty ItemXPath overrides the default /json/data
                // root.
                bool noItemXPath = Strings.IsNullOrEmpty(context.GetInput("ItemXPath"));
                if (!noItemXPath) {
                    SetJsonRoot(context.GetInput("ItemXPath"));
                } else {
                    SetJsonRoot("/json/data");
                }
            }
            // StaticXPath and StaticName are paired by index, so entry 0 of each forms one
            // mapping, and the loop bound is taken from iZ for StaticXPath on every pass.
            bool hasStaticXPaths = context.iZ("StaticXPath") > 0;
            if (hasStaticXPaths) {
                int index = 0;
                while (index < context.iZ("StaticXPath")) {
                    {
                        AddNameMapping(context.ew("StaticXPath", index), context.ew("StaticName", index));
                        index = index + 1;
                    }
                }
            }
            // Sub-repeat paths are added as field names under the same rule as the insights
            // search: only when iZ is positive for SubRepeatPath and RelationType is not exactly
            // accounts, with the count read once.
            bool hasSubRepeatPaths = context.iZ("SubRepeatPath") > 0 && !context.GetInput("RelationType").Equals("accounts");
            if (hasSubRepeatPaths) {
                int count = context.iZ("SubRepeatPath");
                int index = 0;
                while (index < count) {
                    {
                        AddFieldName(context.ew("SubRepeatPath", index));
                        index = index + 1;
                    }
                }
            }
            // A non-empty URL input, such as a next or previous page URL, bypasses
            // BuildRelationUrl entirely, so Limit, Fields and the other query inputs are then
            // ignored.
            string url = context.GetInput("URL");
            bool hasUrl = !Strings.IsNullOrEmpty(url);
            if (!hasUrl) {
                bool noTarget = Strings.IsNullOrEmpty(context.GetInput("Target"));
                // Without a Target the request is made against me, which is why Target is not
                // marked required in this operation's metadata.
                if (!noTarget) {
                    url = string.Format("https://graph.facebook.com/v{0}/", (object)context.GetInput("Version")) + context.GetInput("Target") + "/";
                } else {
                    url = string.Format("https://graph.facebook.com/v{0}/me/", (object)context.GetInput("Version"));
                }
                url = this.BuildRelationUrl(context, url);
            }
            string accessToken = context.GetInput("AccessToken");
            string clientSecret = context.GetInput("client_secret");
            // The token is appended only if the URL does not already contain access_token= and an
            // AccessToken input is set, so a paging URL carrying its own token keeps just that
            // one.
            bool skipToken = url.IndexOf("access_token=") >= 0 || Strings.IsNullOrEmpty(accessToken);
            if (!skipToken) {
                url = url + "&access_token=" + Strings.vR(accessToken);
            }
            // The proof needs a token, a client_secret and a true result from Strings.xj on
            // UseAppsecretProof; it is an HMAC-SHA256 computed from the Strings.LA forms of both,
            // passed through CryptoHelper.b with 8 and Strings.wy, and any exception is wrapped in
            // a ConnectorException.
            bool skipProof = Strings.IsNullOrEmpty(accessToken) || Strings.IsNullOrEmpty(clientSecret) || !Strings.xj(context.GetInput("UseAppsecretProof"), true);
            if (!skipProof) {
                {
                    try {
                        string proof = Strings.wy(global::CryptoHelper.b(CryptoHelper.ComputeHmacSha256(Strings.LA(accessToken), Strings.LA(clientSecret)), 8));
                        url = url + "&appsecret_proof=" + Strings.vR(proof);
                    } catch (Exception ex) {
                        throw new ConnectorException(ex);
                    }
                }
            }
            // The finished URL goes to the inherited request method together with the context.
            ExecuteInsightsRequest(context, url);
        }

        public string BuildRelationUrl(IRequestContext context, string url) {
            string relationType = context.GetInput("RelationType");
            // The relation name videosuploaded is rewritten to the two-segment path
            // videos/uploaded; every other name is used as given.
            bool isUploadedVideos = relationType.Equals("videosuploaded");
            if (isUploadedVideos) {
                relationType = "videos/uploaded";
            }
            // Every parameter below starts with an ampersand, so the query begins with ?& and, for
            // example, Target 123 with RelationType feed and no other inputs gives
            // 123/feed?&limit=50.
            url = url + relationType + "?";
            // Limit starts at 50, and int.Parse failures are swallowed, keeping 50 for input such
            // as abc or a value beyond int range.
            int limit = 50;
            bool noLimit = Strings.IsNullOrEmpty(context.GetInput("Limit"));
            if (!noLimit) {
                {
                    try {
                        limit = int.Parse(context.GetInput("Limit"));
                    } catch (Exception) {
                    }
                }
            }
            // Only negative limits are replaced by 50; zero and large values are passed on with no
            // upper cap, so Limit=200 gives &limit=200, Limit=0 gives &limit=0 and Limit=-1 gives
            // &limit=50.
            bool negativeLimit = limit < 0;
            if (!negativeLimit) {
                url = url + "&limit=" + limit;
            } else {
                url = url + "&limit=50";
            }
            bool noFrom = Strings.IsNullOrEmpty(context.GetInput("Fromdatetime"));
            if (!noFrom) {
                url = url + "&since=" + NormalizeId(context.GetInput("Fromdatetime"));
            }
            bool noTo = Strings.IsNullOrEmpty(context.GetInput("ToDateTime"));
            if (!noTo) {
                // ToDateTime is normally sent as until, but as from when the URL built so far
                // contains video_insights anywhere, for example in the RelationType or the Target.
                bool isVideoInsights = !(url.IndexOf("video_insights") == -1);
                if (!isVideoInsights) {
                    url = url + "&until=" + NormalizeId(context.GetInput("ToDateTime"));
                } else {
                    url = url + "&from=" + NormalizeId(context.GetInput("ToDateTime"));
                }
            }
            // UpdatedSince, like Fromdatetime and Offset, goes through the inherited NormalizeId
            // before being added.
            bool noUpdatedSince = Strings.IsNullOrEmpty(context.GetInput("UpdatedSince"));
            if (!noUpdatedSince) {
                url = url + "&updated_since=" + NormalizeId(context.GetInput("UpdatedSince"));
            }
            bool noOffset = Strings.IsNullOrEmpty(context.GetInput("Offset"));
            if (!noOffset) {
                url = url + "&offset=" + NormalizeId(context.GetInput("Offset"));
            }
            // Fields and Summary pass through Strings.vR, while ExtraUrlParameters below is
            // appended verbatim.
            bool noFields = Strings.IsNullOrEmpty(context.GetInput("Fields"));
            if (!noFields) {
                url = url + "&fields=" + Strings.vR(context.GetInput("Fields"));
            }
            bool noSummary = Strings.IsNullOrEmpty(context.GetInput("Summary"));
            if (!noSummary) {
                url = url + "&summary=" + Strings.vR(context.GetInput("Summary"));
            }
            bool noExtraParameters = Strings.IsNullOrEmpty(context.GetInput("ExtraUrlParameters"));
            // A missing leading ampersand is added, so both b=2 and &b=2 end the query as &b=2.
            if (!noExtraParameters) {
                bool startsWithAmpersand = context.GetInput("ExtraUrlParameters").StartsWith("&");
                if (!startsWithAmpersand) {
                    url = url + "&";
                }
                url = url + context.GetInput("ExtraUrlParameters");
            }
            string result = url;
            return result;
        }

        /// <summary>
        /// The metadata is concatenated in a fixed order and closed last; its Limit default of 50
        /// matches the starting value in BuildRelationUrl.
        /// </summary>
        public string GetDescription() {
            TextBuilder builder = new TextBuilder();
            builder.Append("<mirorel:info\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Performs\x20a\x20generic\x20search\x20on\x20a\x20given\x20type.\'>");
            builder.Append("<input\x20name=\'URL\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Setting\x20a\x20URL\x20will\x20cause\x20the\x20search\x20to\x20ignore\x20all\x20other\x20inputs.\x20A\x20search\x20will\x20be\x20performed\x20exclusively\x20with\x20the\x20passed\x20URL.\x20For\x20example,\x20a\x20url\x20returned\x20as\x20nextpage\x20or\x20prevpage\x20could\x20be\x20used\x20here.\'\x20/>");
            builder.Append("<input\x20name=\'RelationType\'\x20\x20\x20desc=\'The\x20type\x20of\x20relationships\x20to\x20return.\x20For\x20instance:\x20accounts,\x20activities,\x20albums,\x20books,\x20checkins,\x20comments,\x20conversations,\x20events,\x20feed,\x20friends,\x20games,\x20groups,\x20inbox,\x20insights,\x20interests,\x20likes,\x20links,\x20locations,\x20messages,\x20movies,\x20music,\x20notes,\x20notifications,\x20outbox,\x20permissions,\x20photos,\x20posts,\x20statuses,\x20tagged,\x20tags,\x20television,\x20videos,\x20videouploads\'\x20required=\'true\'\x20/>");
            builder.Append("<input\x20name=\'Target\'\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20id\x20or\x20username\x20of\x20the\x20object\x20you\x20are\x20getting\x20a\x20relationship\x20for.\'\x20/>");
            builder.Append("<input\x20name=\'Limit\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20maximum\x20number\x20of\x20results\x20to\x20return\x20per\x20page.\'\x20default=\'50\'\x20/>");
            builder.Append("<input\x20name=\'Fields\'\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20fields\x20to\x20request\x20from\x20facebook.\'\x20/>");
            builder.Append("<input\x20name=\'Fromdatetime\'\x20\x20\x20desc=\'A\x20beginning\x20datetime\x20in\x20a\x20unix\x20timestamp.\x20Generally\x20used\x20for\x20paging.\x20Only\x20results\x20after\x20this\x20date\x20will\x20return.\'\x20/>");
            builder.Append("<input\x20name=\'ToDateTime\'\x20\x20\x20\x20\x20desc=\'An\x20ending\x20datetime\x20in\x20a\x20unix\x20timestamp.\x20Generally\x20used\x20for\x20paging.\x20Only\x20results\x20before\x20this\x20date\x20will\x20return.\'\x20/>");
            builder.Append("<input\x20name=\'Offset\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'An\x20offset\x20for\x20the\x20results.\x20Not\x20commonly\x20used\x20now\x20that\x20since\x20and\x20until\x20are\x20available.\'\x20/>");
            builder.Append("<input\x20name=\'ExtraUrlParameters\'\x20desc=\'Any\x20other\x20extra\x20url\x20parameters\x20to\x20include\x20that\x20are\x20not\x20generally\x20available\x20except\x20for\x20very\x20specific\x20relationships.\'\x20/>");
            builder.Append(OperationBase.CommonInputs);
            // The aggregate and AggregateFormat inputs declared here are not read by this class's
            // own methods.
            builder.Append("<input\x20name=\'RelativeAggregateXPaths#\'\x20\x20\x20\x20\x20desc=\'A\x20list\x20of\x20relative\x20xpaths\x20to\x20aggregates\x20that\x20should\x20be\x20pushed.\x20These\x20are\x20relative\x20to\x20the\x20actual\x20xpath\x20which\x20is\x20determined\x20by\x20the\x20operation.\'\x20/><input\x20name=\'RelativeAggregateXPathName#\'\x20\x20\x20\x20\x20\x20desc=\'A\x20list\x20of\x20names\x20to\x20output\x20for\x20the\x20aggregates.\'\x20/><input\x20name=\'AggregateFormat\'\x20\x20\x20\x20\x20\x20desc=\'The\x20format\x20for\x20aggregate\x20columns.\'\x20default=\'json\'\x20/>");
            builder.Append("<input\x20name=\'timeout\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20timeout,\x20in\x20seconds,\x20for\x20the\x20operation\x20to\x20complete.\x20Zero\x20(0)\x20means\x20no\x20timeout.\'\x20default=\'60\'\x20/>");
            builder.Append("<input\x20name=\'proxy_server\'\x20\x20\x20\x20\x20\x20desc=\'The\x20IP\x20address\x20or\x20host\x20name\x20of\x20the\x20proxy\x20server\x20used\x20for\x20the\x20request.\'\x20source=\'proxy_server\'\x20/><input\x20name=\'proxy_auto\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Whether\x20or\x20not\x20the\x20proxy\x20should\x20be\x20detected\x20from\x20Windows\x20system\x20settings.\x20This\x20takes\x20precedence\x20over\x20other\x20proxy\x20settings\x20and\x20is\x20not\x20available\x20in\x20Java.\'\x20source=\'proxy_auto\'\x20value=\'TRUE,FALSE\'\x20default=\'FALSE\'\x20/><input\x20name=\'proxy_port\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20port\x20number\x20of\x20the\x20proxy\x20server.\'\x20source=\'proxy_port\'\x20/><input\x20name=\'proxy_user\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20user\x20Id\x20used\x20to\x20authenticate\x20with\x20the\x20proxy\x20server.\'\x20source=\'proxy_user\'\x20/><input\x20name=\'proxy_password\'\x20\x20\x20\x20desc=\'The\x20password\x20used\x20to\x20authenticate\x20with\x20the\x20proxy\x20server.\'\x20source=\'proxy_password\'\x20/><input\x20name=\'proxy_authscheme\'\x20\x20desc=\'The\x20authentication\x20scheme\x20of\x20the\x20proxy\x20server.\'\x20\x20values=\'BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE\'\x20def=\'BASIC\'\x20/><input\x20name=\'proxy_authtoken\'\x20\x20\x20desc=\'The\x20proxy\x20authentication\x20token.\'\x20/><input\x20name=\'proxy_ssltype\'\x20\x20\x20\x20\x20desc=\'The\x20SSL\x20type\x20of\x20the\x20proxy\x20server.\'\x20\x20values=\'AUTO,\x20ALWAYS,\x20NEVER,\x20TUNNEL\'\x20def=\'AUTO\'/>");
            builder.Append("<input\x20name=\'firewall_server\'\x20\x20\x20desc=\'The\x20IP\x20address\x20or\x20host\x20name\x20of\x20the\x20firewall.\'\x20source=\'firewall_host\'\x20/><input\x20name=\'firewall_port\'\x20\x20\x20\x20\x20desc=\'The\x20port\x20number\x20of\x20the\x20firewall.\'\x20source=\'firewall_port\'\x20/><input\x20name=\'firewall_user\'\x20\x20\x20\x20\x20desc=\'The\x20user\x20Id\x20used\x20to\x20authenticate\x20with\x20the\x20firewall.\'\x20source=\'firewall_user\'\x20/><input\x20name=\'firewall_password\'\x20desc=\'The\x20password\x20used\x20to\x20authenticate\x20with\x20the\x20firewall.\'\x20source=\'firewall_password\'\x20/><input\x20name=\'firewall_type\'\x20\x20\x20\x20\x20desc=\'The\x20type\x20of\x20the\x20firewall.\'\x20values=\'NONE,TUNNEL,SOCKS4,SOCKS5\'\x20source=\'firewall_type\'\x20default=\'NONE\'/>");
            builder.Append("<input\x20name=\'logfile\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20file\x20where\x20exchanged/transferred\x20data\x20is\x20logged.\'/>");
            builder.Append("<input\x20name=sslcert\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20SSL\x20certificate\x20to\x20be\x20accepted\x20from\x20the\x20server.\x20Any\x20other\x20certificate\x20will\x20be\x20rejected.\x20This\x20can\x20take\x20the\x20form\x20of\x20a\x20full\x20PEM\x20certificate,\x20the\x20path\x20to\x20a\x20file\x20containing\x20the\x20certificate,\x20the\x20public\x20key,\x20the\x20MD5\x20thumbprint,\x20or\x20the\x20SHA-1\x20thumbprint.\x20If\x20not\x20specified\x20any\x20valid\x20certificate\x20will\x20be\x20accepted.\'\x20def=\'TRUSTED\'/>");
            builder.Append("<input\x20name=internalconfig#\x20\x20\x20\x20\x20desc=\'Sets\x20an\x20internal\x20configuration\x20setting.\'/>");
            builder.Append("");
            // A wildcard output is declared because the columns depend on the relation being
            // searched.
            builder.Append("<output\x20name=\'facebook:*\'\x20\x20\x20\x20\x20desc=\'Output\x20will\x20be\x20dependent\x20upon\x20the\x20search.\'\x20/>");
            builder.Append("</mirorel:info>");
            string description = builder.ToString();
            return description;
        }

    }

}

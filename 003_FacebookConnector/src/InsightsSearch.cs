/*
 * Builds a Graph API insights request for a target object or an existing report run, then hands
 * the finished URL to InsightsOperationBase for execution. Execute first fixes the JSON root and
 * any extra entity paths and field names, then either takes the URL input as given or builds one
 * from Version, ReportRunId or Target and AppendInsightsParameters, and finally adds the access
 * token and an optional appsecret proof. AppendInsightsParameters turns the filtering, paging and
 * date inputs into query parameters, but adds none when a report run id is present. GetDescription
 * returns the XML metadata for these inputs.
 */
using System;
using System.Xml.XPath;


namespace FacebookConnector
{
    /// <summary>
    ///  performs a report search on insights.
    /// </summary>
    internal class InsightsSearch : InsightsOperationBase, IRequestHandler {

        public void Execute(IRequestContext context) {
            // Assigned first so the inherited field holds this request's context before any
            // inherited member below runs.
            requestContext = context;
            string method = context.GetInput("Method");
            // Only the exact, case-sensitive value POST selects the /json root and skips the extra
            // paths and field names; an empty Method or a value such as post takes the /json/data
            // branch.
            bool skip = Strings.IsNullOrEmpty(method) || !method.Equals("POST");
            if (!skip) {
                SetJsonRoot("/json");
            } else {
                SetJsonRoot("/json/data");
                bool noExtraXPaths = Strings.IsNullOrEmpty(context.GetInput("ExtraXPaths"));
                if (!noExtraXPaths) {
                    // Each string that Strings.Dc returns for ExtraXPaths, called with true and a
                    // comma, is registered with AddEntityPath in array order.
                    string[] extraXPaths = Strings.Dc(context.GetInput("ExtraXPaths"), true, ",");
                    foreach (string extraXPath in extraXPaths) {
                        AddEntityPath(extraXPath);
                    }
                }
                // Sub-repeat paths are registered only when iZ gives a positive value for
                // SubRepeatPath and RelationType is not exactly accounts; the count is read once,
                // and entries 0 through count-1 are each added as a field name through ew.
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
            }
            // A non-empty ReportRunId takes the place of Target in the path, so ReportRunId=555
            // with Target=act_1 gives a path segment of 555 and Target is ignored.
            string target = context.GetInput("ReportRunId");
            skip = !Strings.IsNullOrEmpty(target);
            if (!skip) {
                target = context.GetInput("Target");
            }
            // A non-empty URL input, such as a next or previous page URL, is used as it stands and
            // skips both the base address and AppendInsightsParameters; otherwise Version is
            // formatted into the base address and the target plus a slash are appended.
            string url = context.GetInput("URL");
            skip = !Strings.IsNullOrEmpty(url);
            if (!skip) {
                // With Version 2.5, Target act_1 and Limit 20 the built URL ends in
                // v2.5/act_1/insights?&limit=20, because every parameter is written with a leading
                // ampersand.
                url = string.Format("https://graph.facebook.com/v{0}/", (object)context.GetInput("Version")) + target + "/";
                url = this.AppendInsightsParameters(context, url);
            }
            string accessToken = context.GetInput("AccessToken");
            string clientSecret = context.GetInput("client_secret");
            // The token is appended only if the URL does not already contain access_token=, which
            // keeps a paging URL that carries its own token from getting a second one, and only if
            // an AccessToken input is set; it passes through Strings.vR first.
            skip = url.IndexOf("access_token=") >= 0 || Strings.IsNullOrEmpty(accessToken);
            if (!skip) {
                url = url + "&access_token=" + Strings.vR(accessToken);
            }
            // The appsecret proof needs a non-empty token, a non-empty client_secret and a true
            // result from Strings.xj on UseAppsecretProof with true as second argument; unlike the
            // token step it does not look at what the URL already holds.
            skip = Strings.IsNullOrEmpty(accessToken) || Strings.IsNullOrEmpty(clientSecret) || !Strings.xj(context.GetInput("UseAppsecretProof"), true);
            if (!skip) {
                {
                    try {
                        // The proof is an HMAC-SHA256 computed from the Strings.LA forms of the
                        // token and secret, then passed through CryptoHelper.b with 8 and
                        // Strings.wy; any exception in this chain is rethrown wrapped in a
                        // ConnectorException.
                        string proof = Strings.wy(global::CryptoHelper.b(CryptoHelper.ComputeHmacSha256(Strings.LA(accessToken), Strings.LA(clientSecret)), 8));
                        url = url + "&appsecret_proof=" + Strings.vR(proof);
                    } catch (Exception ex) {
                        throw new ConnectorException(ex);
                    }
                }
            }
            // The completed URL, including any token and proof, is handed to the inherited request
            // method together with the context.
            ExecuteInsightsRequest(context, url);
        }

        public string AppendInsightsParameters(IRequestContext context, string url) {
            // insights? is always appended, so with a ReportRunId the URL ends in insights? and
            // only the token and proof follow it.
            url = url + "insights?";
            bool skip = !Strings.IsNullOrEmpty(context.GetInput("ReportRunId"));
            if (!skip) {
                // The limit starts at 50, and int.Parse failures, such as abc or a value beyond
                // int range, are swallowed so that default stays in force.
                int limit = 50;
                skip = Strings.IsNullOrEmpty(context.GetInput("Limit"));
                if (!skip) {
                    {
                        try {
                            limit = int.Parse(context.GetInput("Limit"));
                        } catch (Exception) {
                        }
                    }
                }
                // Values of 50 or more are clamped to 50 while smaller ones pass through
                // unchanged, so Limit=20 gives &limit=20, Limit=200 gives &limit=50 and Limit=-5
                // gives &limit=-5.
                skip = limit >= 50;
                if (!skip) {
                    url = url + "&limit=" + limit;
                } else {
                    url = url + "&limit=50";
                }
                // Breakdowns, ActionBreakdowns, Level and ActionAttributionWindows are copied
                // verbatim into the query, whereas Fields, Filter, TimeInterval, TimeIncrement and
                // DatePreset go through Strings.vR first.
                skip = Strings.IsNullOrEmpty(context.GetInput("Breakdowns"));
                if (!skip) {
                    url = url + "&breakdowns=" + context.GetInput("Breakdowns");
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("ActionBreakdowns"));
                if (!skip) {
                    url = url + "&action_breakdowns=" + context.GetInput("ActionBreakdowns");
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("Level"));
                if (!skip) {
                    url = url + "&level=" + context.GetInput("Level");
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("ActionAttributionWindows"));
                if (!skip) {
                    url = url + "&action_attribution_windows=" + context.GetInput("ActionAttributionWindows");
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("Fromdatetime"));
                if (!skip) {
                    // Fromdatetime, ToDateTime and Offset pass through the inherited NormalizeId
                    // before becoming since, until and offset.
                    url = url + "&since=" + NormalizeId(context.GetInput("Fromdatetime"));
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("ToDateTime"));
                if (!skip) {
                    url = url + "&until=" + NormalizeId(context.GetInput("ToDateTime"));
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("Offset"));
                if (!skip) {
                    url = url + "&offset=" + NormalizeId(context.GetInput("Offset"));
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("Fields"));
                if (!skip) {
                    url = url + "&fields=" + Strings.vR(context.GetInput("Fields"));
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("Filter"));
                if (!skip) {
                    // The Filter input is sent under the parameter name filtering.
                    url = url + "&filtering=" + Strings.vR(context.GetInput("Filter"));
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("TimeInterval"));
                if (!skip) {
                    url = url + "&time_range=" + Strings.vR(context.GetInput("TimeInterval"));
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("TimeIncrement"));
                if (!skip) {
                    url = url + "&time_increment=" + Strings.vR(context.GetInput("TimeIncrement"));
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("DatePreset"));
                if (!skip) {
                    url = url + "&date_preset=" + Strings.vR(context.GetInput("DatePreset"));
                }
                skip = Strings.IsNullOrEmpty(context.GetInput("ExtraUrlParameters"));
                if (!skip) {
                    // ExtraUrlParameters gets a separating ampersand only when it lacks one, so
                    // a=1 and &a=1 both end up as &a=1 at the end of the query.
                    skip = context.GetInput("ExtraUrlParameters").StartsWith("&");
                    if (!skip) {
                        url = url + "&";
                    }
                    url = url + context.GetInput("ExtraUrlParameters");
                }
            }
            string result = url;
            return result;
        }

        /// <summary>
        /// The metadata is concatenated in a fixed order and closed last; its Limit default of 50
        /// matches the starting value in AppendInsightsParameters.
        /// </summary>
        public string GetDescription() {
            TextBuilder builder = new TextBuilder();
            builder.Append("<mirorel:info\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Performs\x20a\x20generic\x20search\x20on\x20a\x20given\x20type.\'>");
            builder.Append("<input\x20name=\'URL\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Setting\x20a\x20URL\x20will\x20cause\x20the\x20search\x20to\x20ignore\x20all\x20other\x20inputs.\x20A\x20search\x20will\x20be\x20performed\x20exclusively\x20with\x20the\x20passed\x20URL.\x20For\x20example,\x20a\x20url\x20returned\x20as\x20nextpage\x20or\x20prevpage\x20could\x20be\x20used\x20here.\'\x20/>");
            builder.Append("<input\x20name=\'RelationType\'\x20\x20\x20desc=\'The\x20type\x20of\x20relationships\x20to\x20return.\x20For\x20instance:\x20accounts,\x20activities,\x20albums,\x20books,\x20checkins,\x20comments,\x20conversations,\x20events,\x20feed,\x20friends,\x20games,\x20groups,\x20inbox,\x20insights,\x20interests,\x20likes,\x20links,\x20locations,\x20messages,\x20movies,\x20music,\x20notes,\x20notifications,\x20outbox,\x20permissions,\x20photos,\x20posts,\x20statuses,\x20tagged,\x20tags,\x20television,\x20videos,\x20videouploads\'\x20required=\'true\'\x20/>");
            builder.Append("<input\x20name=\'Target\'\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20id\x20or\x20username\x20of\x20the\x20object\x20you\x20are\x20getting\x20a\x20relationship\x20for.\'\x20required=\'true\'/>");
            builder.Append("<input\x20name=\'Limit\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20maximum\x20number\x20of\x20results\x20to\x20return\x20per\x20page.\'\x20default=\'50\'\x20/>");
            // This text describes the override that AppendInsightsParameters enforces by adding no
            // query parameters when ReportRunId is set.
            builder.Append("<input\x20name=\'ReportRunId\'\x20\x20desc=\'The\x20report\x20run\x20use\x20when\x20retrieve\x20data.\x20This\x20acts\x20as\x20an\x20override\x20for\x20other\x20inputs\x20since\x20all\x20filters\x20and\x20response\x20columns\x20will\x20already\x20be\x20specified\x20when\x20the\x20report\x20is\x20run.\'\x20/>");
            builder.Append("<input\x20name=\'Fields\'\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20fields\x20to\x20request\x20from\x20facebook.\'\x20/>");
            builder.Append("<input\x20name=\'Fromdatetime\'\x20\x20\x20desc=\'A\x20beginning\x20datetime\x20in\x20a\x20unix\x20timestamp.\x20Generally\x20used\x20for\x20paging.\x20Only\x20results\x20after\x20this\x20date\x20will\x20return.\'\x20/>");
            builder.Append("<input\x20name=\'ToDateTime\'\x20\x20\x20\x20\x20desc=\'An\x20ending\x20datetime\x20in\x20a\x20unix\x20timestamp.\x20Generally\x20used\x20for\x20paging.\x20Only\x20results\x20before\x20this\x20date\x20will\x20return.\'\x20/>");
            builder.Append("<input\x20name=\'Offset\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'An\x20offset\x20for\x20the\x20results.\x20Not\x20commonly\x20used\x20now\x20that\x20since\x20and\x20until\x20are\x20available.\'\x20/>");
            builder.Append("<input\x20name=\'ExtraUrlParameters\'\x20desc=\'Any\x20other\x20extra\x20url\x20parameters\x20to\x20include\x20that\x20are\x20not\x20generally\x20available\x20except\x20for\x20very\x20specific\x20relationships.\'\x20/>");
            builder.Append("<input\x20name=\'TimeInterval\'\x20\x20\x20desc=\'A\x20timestamp\x20object\x20in\x20the\x20format\x20{time_start,\x20time_stop}\x20or\x20date\x20object\x20{day_start,\x20day_stop}.\'\x20/>");
            builder.Append("<input\x20name=\'TimeIncrement\'\x20\x20desc=\'The\x20number\x20of\x20days\x20of\x20data\x20aggregation.\x20An\x20int\x20(1-90)\x20or\x20one\x20of\x20monthly\x20or\x20all_days.\x20Defaults\x20to\x201\x20if\x20not\x20set.\'\x20/>");
            builder.Append("<input\x20name=\'ExtraXPaths\'\x20\x20\x20\x20desc=\'Extra\x20xpaths\x20to\x20specify\x20in\x20the\x20event\x20that\x20there\x20are\x20sibling\x20values\x20to\x20the\x20standard\x20XPath\x20we\x20also\x20need\x20to\x20specify.\'\x20/>");
            builder.Append("<input\x20name=\'DatePreset\'\x20\x20\x20\x20\x20desc=\'An\x20alternative\x20to\x20specifying\x20the\x20DateStart\x20and\x20DateEnd.\x20A\x20date\x20range\x20will\x20automatically\x20be\x20calculated\x20based\x20on\x20the\x20specified\x20preset\x20value.\'/>");
            builder.Append("<input\x20name=\'Breakdowns\'\x20\x20\x20\x20\x20desc=\'The\x20breakdowns\x20to\x20use\x20for\x20further\x20breaking\x20down\x20the\x20response\x20data.\x20Available\x20values\x20are\x20age,\x20country,\x20gender,\x20impression_device,\x20placement,\x20region,\x20product_id,\x20hourly_stats_aggregated_by_advertiser_time_zone,\x20hourly_stats_aggregated_by_audience_time_zone.\'/>");
            builder.Append("<input\x20name=\'Level\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20level\x20to\x20represent\x20the\x20results\x20at.\'\x20values=\'ad,adset,campaign,account\'/>");
            builder.Append(OperationBase.CommonInputs);
            // The aggregate and AggregateFormat inputs are only declared here and are not read by
            // this class's own methods.
            builder.Append("<input\x20name=\'RelativeAggregateXPaths#\'\x20\x20\x20\x20\x20desc=\'A\x20list\x20of\x20relative\x20xpaths\x20to\x20aggregates\x20that\x20should\x20be\x20pushed.\x20These\x20are\x20relative\x20to\x20the\x20actual\x20xpath\x20which\x20is\x20determined\x20by\x20the\x20operation.\'\x20/><input\x20name=\'RelativeAggregateXPathName#\'\x20\x20\x20\x20\x20\x20desc=\'A\x20list\x20of\x20names\x20to\x20output\x20for\x20the\x20aggregates.\'\x20/><input\x20name=\'AggregateFormat\'\x20\x20\x20\x20\x20\x20desc=\'The\x20format\x20for\x20aggregate\x20columns.\'\x20default=\'json\'\x20/>");
            builder.Append("<input\x20name=\'timeout\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20timeout,\x20in\x20seconds,\x20for\x20the\x20operation\x20to\x20complete.\x20Zero\x20(0)\x20means\x20no\x20timeout.\'\x20default=\'60\'\x20/>");
            builder.Append("<input\x20name=\'proxy_server\'\x20\x20\x20\x20\x20\x20desc=\'The\x20IP\x20address\x20or\x20host\x20name\x20of\x20the\x20proxy\x20server\x20used\x20for\x20the\x20request.\'\x20source=\'proxy_server\'\x20/><input\x20name=\'proxy_auto\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'Whether\x20or\x20not\x20the\x20proxy\x20should\x20be\x20detected\x20from\x20Windows\x20system\x20settings.\x20This\x20takes\x20precedence\x20over\x20other\x20proxy\x20settings\x20and\x20is\x20not\x20available\x20in\x20Java.\'\x20source=\'proxy_auto\'\x20value=\'TRUE,FALSE\'\x20default=\'FALSE\'\x20/><input\x20name=\'proxy_port\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20port\x20number\x20of\x20the\x20proxy\x20server.\'\x20source=\'proxy_port\'\x20/><input\x20name=\'proxy_user\'\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20user\x20Id\x20used\x20to\x20authenticate\x20with\x20the\x20proxy\x20server.\'\x20source=\'proxy_user\'\x20/><input\x20name=\'proxy_password\'\x20\x20\x20\x20desc=\'The\x20password\x20used\x20to\x20authenticate\x20with\x20the\x20proxy\x20server.\'\x20source=\'proxy_password\'\x20/><input\x20name=\'proxy_authscheme\'\x20\x20desc=\'The\x20authentication\x20scheme\x20of\x20the\x20proxy\x20server.\'\x20\x20values=\'BASIC,DIGEST,PROPRIETARY,NONE,NTLM,NEGOTIATE\'\x20def=\'BASIC\'\x20/><input\x20name=\'proxy_authtoken\'\x20\x20\x20desc=\'The\x20proxy\x20authentication\x20token.\'\x20/><input\x20name=\'proxy_ssltype\'\x20\x20\x20\x20\x20desc=\'The\x20SSL\x20type\x20of\x20the\x20proxy\x20server.\'\x20\x20values=\'AUTO,\x20ALWAYS,\x20NEVER,\x20TUNNEL\'\x20def=\'AUTO\'/>");
            builder.Append("<input\x20name=\'firewall_server\'\x20\x20\x20desc=\'The\x20IP\x20address\x20or\x20host\x20name\x20of\x20the\x20firewall.\'\x20source=\'firewall_host\'\x20/><input\x20name=\'firewall_port\'\x20\x20\x20\x20\x20desc=\'The\x20port\x20number\x20of\x20the\x20firewall.\'\x20source=\'firewall_port\'\x20/><input\x20name=\'firewall_user\'\x20\x20\x20\x20\x20desc=\'The\x20user\x20Id\x20used\x20to\x20authenticate\x20with\x20the\x20firewall.\'\x20source=\'firewall_user\'\x20/><input\x20name=\'firewall_password\'\x20desc=\'The\x20password\x20used\x20to\x20authenticate\x20with\x20the\x20firewall.\'\x20source=\'firewall_password\'\x20/><input\x20name=\'firewall_type\'\x20\x20\x20\x20\x20desc=\'The\x20type\x20of\x20the\x20firewall.\'\x20values=\'NONE,TUNNEL,SOCKS4,SOCKS5\'\x20source=\'firewall_type\'\x20default=\'NONE\'/>");
            builder.Append("<input\x20name=\'logfile\'\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20file\x20where\x20exchanged/transferred\x20data\x20is\x20logged.\'/>");
            // The sslcert entry declares TRUSTED as its default and lists the accepted forms of a
            // pinned certificate.
            builder.Append("<input\x20name=sslcert\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20\x20desc=\'The\x20SSL\x20certificate\x20to\x20be\x20accepted\x20from\x20the\x20server.\x20Any\x20other\x20certificate\x20will\x20be\x20rejected.\x20This\x20can\x20take\x20the\x20form\x20of\x20a\x20full\x20PEM\x20certificate,\x20the\x20path\x20to\x20a\x20file\x20containing\x20the\x20certificate,\x20the\x20public\x20key,\x20the\x20MD5\x20thumbprint,\x20or\x20the\x20SHA-1\x20thumbprint.\x20If\x20not\x20specified\x20any\x20valid\x20certificate\x20will\x20be\x20accepted.\'\x20def=\'TRUSTED\'/>");
            builder.Append("<input\x20name=internalconfig#\x20\x20\x20\x20\x20desc=\'Sets\x20an\x20internal\x20configuration\x20setting.\'/>");
            builder.Append("");
            // The wildcard output name reflects that the columns depend on the search rather than
            // on a fixed schema.
            builder.Append("<output\x20name=\'facebook:*\'\x20\x20\x20\x20\x20desc=\'Output\x20will\x20be\x20dependent\x20upon\x20the\x20search.\'\x20/>");
            builder.Append("</mirorel:info>");
            string description = builder.ToString();
            return description;
        }

    }

}

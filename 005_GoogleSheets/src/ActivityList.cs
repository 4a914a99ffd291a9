/*
 * Lists one page of a user's public activities and flattens each activity into outputs, pushing
 * one result per activity. Execute checks userid, builds a query URL with optional maxResults and
 * pageToken, and sends a GET with the authtoken input. It reads nextPageToken once and then walks
 * /json/items element by element. For each element it uses the same JsonReader descent and
 * "#"-suffix naming as the single-activity method. Before each push it also writes the page token,
 * so a caller can ask for the next page by passing it back as pagetoken. GetDescription returns
 * the fixed metadata string for these inputs and outputs.
 */
using System;
using System.Diagnostics;

namespace GoogleSheets
{
	/// <summary>
	/// Implements IApiMethod through Execute and GetDescription; Config, Json, BaseUrl,
	/// SendRequest, GetJsonValue and HandleError are inherited members.
	/// </summary>
	internal class ActivityList : GooglePlusServiceBase, IApiMethod
	{
        /// <summary>
        /// Validates userid and the "me"/authtoken pairing before anything is sent, then pushes one
        /// result per returned item. When the reply has no items, no result is pushed and
        /// nextpagetoken is never written.
        /// </summary>
        public void Execute(IRequestContext k)
        {
            // Inputs are traced before validation, so they are logged even when a check below
            // throws.
            if (ErrorContext.IsTraceEnabled())
                ErrorContext.TraceInputs(k, null);

            Config = k;
            String l = BaseUrl + "people/";
            String o = k.GetInput("userid");
            if (ErrorContext.IsNullOrEmpty(o))
                throw ApiErrorFactory.Create("PlusActivityListException", "The UserId parameter must be specified.", new object[0]);
            // The path already carries "?alt=json", so every optional parameter below is appended
            // with "&". For example, userid "me" and maxresults "10" give BaseUrl +
            // "people/me/activities/public?alt=json&maxResults=10".
            l = l + ErrorContext.UrlEncode(o) + "/activities/public?alt=json";

            String v = k.GetInput("authtoken");
            // The comparison uses the raw, case-sensitive input, so only the exact value "me"
            // needs a token. Other user ids may be sent with a null or empty authtoken.
            if (o.Equals("me") && ErrorContext.IsNullOrEmpty(v))
                throw ApiErrorFactory.Create("PlusActivityListException", "The OAuth authtoken must be specified if the user Id is 'me'.", new object[0]);

            String z = k.GetInput("maxresults");
            // An empty maxresults adds no parameter at all; the default listed in GetDescription
            // is not inserted here.
            if (!ErrorContext.IsNullOrEmpty(z))
                l = l + "&maxResults=" + ErrorContext.UrlEncode(z);

            String aa = k.GetInput("pagetoken");
            // Passing back the nextpagetoken output of an earlier call here continues the listing
            // from where that page ended.
            if (!ErrorContext.IsNullOrEmpty(aa))
                l = l + "&pageToken=" + ErrorContext.UrlEncode(aa);

            // Get the current results
            String ab = "";
            // An ApiException goes to HandleError unless ab already holds text, in which case that
            // text is thrown as a ParameterMissingException.
            try
            {
                // Unlike the single-activity method, the authtoken input is forwarded as the third
                // argument.
                ab = SendRequest(GoogleServiceBase.GetAction, null, v, l);
            }
            catch (ApiException eq)
            {
                if (!ErrorContext.IsNullOrEmpty(ab))
                    throw new ParameterMissingException(ab);
                else
                    HandleError(eq);
            }

            // Process and return
            Json = new JsonReader();
            // Reset and both settings are applied to the new reader before Load, so they govern
            // this parse.
            Json.Reset(true);
            Json.SetConfig("CacheContent=true");
            Json.SetConfig("ReturnRawString=false");
            Json.Load(ab);
            // Read with an absolute path before the cursor moves into items, so the later relative
            // paths do not affect it.
            String ad = GetJsonValue("/json/nextPageToken/");
            // From here the cursor sits on the items array; each element is entered with "./[i]"
            // and left with "..".
            Json.SetPath("/json/items");
            int ae = Json.GetChildCount();

            // Element paths are 1-based, so i runs from 1 to the count inclusive. GetChildName and
            // GetChildValue use 0-based indexes.
            for (int i = 1; i <= ae; i++)
            {
                Json.SetPath("./[" + i + "]");
                for (int j = 0; j < Json.GetChildCount(); j++)
                {
                    String ah = Json.GetChildName(j);
                    String ai = Json.GetChildValue(j);

                    // Only these four objects are flattened one level with their name as a prefix.
                    // Plain properties such as verb go out under their own name.
                    if (ah.Equals("actor") || ah.Equals("object") || ah.Equals("provider") || ah.Equals("access"))
                    {
                        Json.SetPath("./" + ah);
                        for (int k2 = 0; k2 < Json.GetChildCount(); k2++)
                        {
                            String ak = Json.GetChildName(k2);
                            String al = Json.GetChildValue(k2);

                            // Array fields get a "#" suffix, so access.items[n].type becomes
                            // "accessitemstype#" and is written once per access entry.
                            if (ak.Equals("items"))
                            {
                                Json.SetPath("./" + ak);
                                for (int l2 = 1; l2 <= Json.GetChildCount(); l2++)
                                {
                                    Json.SetPath("./[" + l2 + "]");
                                    for (int m = 0; m < Json.GetChildCount(); m++)
                                    {
                                        String ao = Json.GetChildName(m);
                                        String ap = Json.GetChildValue(m);

                                        k.SetOutput(ah + ak + ao + "#", ap);
                                    }
                                    Json.SetPath("..");
                                }
                                Json.SetPath("..");
                            }
                            else if (ak.Equals("name") || ak.Equals("image") || ak.Equals("actor") || ak.Equals("replies") || ak.Equals("plusoners") || ak.Equals("resharers"))
                            {
                                Json.SetPath("./" + ak);
                                for (int l3 = 0; l3 < Json.GetChildCount(); l3++)
                                {
                                    String ao2 = Json.GetChildName(l3);
                                    String ap2 = Json.GetChildValue(l3);

                                    // Only a child named "image" goes one level deeper, so
                                    // object.actor.image.url becomes "objectactorimageurl". Other
                                    // children are written whole.
                                    if (ao2.Equals("image"))
                                    {
                                        Json.SetPath("./" + ao2);
                                        for (int m2 = 0; m2 < Json.GetChildCount(); m2++)
                                        {
                                            String aq = Json.GetChildName(m2);
                                            String ar = Json.GetChildValue(m2);

                                            k.SetOutput(ah + ak + ao2 + aq, ar);
                                        }
                                        Json.SetPath("..");
                                    }
                                    else
                                        k.SetOutput(ah + ak + ao2, ap2);
                                }
                                Json.SetPath("..");
                            }
                            else if (ak.Equals("attachments"))
                            {
                                Json.SetPath("./" + ak);
                                for (int j2 = 1; j2 <= Json.GetChildCount(); j2++)
                                {
                                    Json.SetPath("./[" + j2 + "]");
                                    for (int n = 0; n < Json.GetChildCount(); n++)
                                    {
                                        String ao3 = Json.GetChildName(n);
                                        String ap3 = Json.GetChildValue(n);

                                        if (ao3.Equals("image") || ao3.Equals("fullImage") || ao3.Equals("embed"))
                                        {
                                            Json.SetPath("./" + ao3);
                                            for (int o2 = 0; o2 < Json.GetChildCount(); o2++)
                                            {
                                                String aq2 = Json.GetChildName(o2);
                                                String ar2 = Json.GetChildValue(o2);

                                                k.SetOutput(ah + ak + ao3 + aq2 + "#", ar2);
                                            }
                                            Json.SetPath("..");
                                        }
                                        else
                                            k.SetOutput(ah + ak + ao3 + "#", ap3);
                                    }
                                    Json.SetPath("..");
                                }
                                Json.SetPath("..");
                            }
                            else
                                k.SetOutput(ah + ak, al);
                        }
                        // Returns from the flattened object to the current item, so the next child
                        // of that item is read at the right level.
                        Json.SetPath("..");
                    }
                    else
                        k.SetOutput(ah, ai);
                }

                // The same page-level token is written before every push, so each item result
                // carries it.
                k.SetOutput("nextpagetoken", ad);
                // Labels count up from 1 in the order of the items array, for example "Activity 1"
                // and "Activity 2".
                k.PushResult("Activity " + i, null);
                // Climbs from the item back to the items array; without this the next "./[i+1]"
                // would be resolved inside the current item.
                Json.SetPath("..");
            }
        }

        /// <summary>
        /// Returns a fixed metadata string from literals and shared GoogleServiceBase fragments; it
        /// reads no request inputs.
        /// </summary>
        public string GetDescription()
		{
            TextBuilder m = new TextBuilder();
			// The desc values are single-quoted, so apostrophes inside them are written as &apos;,
			// and double quotes use C# escapes.
			m.Append("<mirorel:info desc='List all of the activities in the specified collection for a particular user.'>");
			m.Append(GoogleServiceBase.NamespaceDeclarationXml);
			m.Append(GoogleServiceBase.AuthTokenInputXml);
			m.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			m.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			m.Append(GoogleServiceBase.ApiKeyInputXml);
			// Marked required to match the check in Execute. The "me" case also needs authtoken,
			// which Execute enforces, not this metadata.
			m.Append("<input name=userid                               desc='The ID of the user to get activities for. The special value \"me\" can be used to indicate the authenticated user.' required='true'/>");
			// The def value here is metadata only; Execute appends maxResults only when the input
			// is non-empty.
			m.Append("<input name=maxresults                           desc='The maximum number of activities to include in the response, used for paging. For any response, the actual number returned may be less than the specified maxResults. Acceptable values are 1 to 100, inclusive. (Default: 20)' def='20'/>");
			// Expected to be the nextpagetoken value output by an earlier call, encoded into the
			// pageToken query parameter.
			m.Append("<input name=pagetoken                            desc='The continuation token, used to page through large result sets.'/>");
			m.Append("<output name=kind                                desc='Identifies this resource as an activity. Value: \"plus#activity\".'/>");
			m.Append("<output name=placeholder                         desc='True if this activity is a placeholder.'/>");
			m.Append("<output name=title                               desc='Title of this activity.'/>");
			m.Append("<output name=published                           desc='The time at which this activity was initially published.'/>");
			m.Append("<output name=updated                             desc='The time at which this activity was last updated.'/>");
			m.Append("<output name=id                                  desc='The ID of this activity.'/>");
			m.Append("<output name=url                                 desc='The link to this activity.'/>");
			m.Append("<output name=actorid                             desc='The ID of the actor&apos;s person resource.'/>");
			m.Append("<output name=actordisplayname                    desc='The name of the actor, suitable for display.'/>");
			m.Append("<output name=actornamefamilyname                 desc='The family name (last name) of the actor.'/>");
			m.Append("<output name=actornamegivenname                  desc='The given name (first name) of the actor.'/>");
			m.Append("<output name=actorurl                            desc='The link to the actor&apos;s Google profile.'/>");
			m.Append("<output name=actorimageurl                       desc='The URL of the actor&apos;s profile photo. To re-size the image and crop it to a square, append the query string ?sz=x, where x is the dimension in pixels of each side.'/>");
			m.Append("<output name=verb                                desc='This activity&apos;s verb, indicating what action was performed.'/>");
			m.Append("<output name=objectobjecttype                    desc='The type of the object.'/>");
			m.Append("<output name=objectid                            desc='The ID of the object. When resharing an activity, this is the ID of the activity being reshared.'/>");
			m.Append("<output name=objectactorid                       desc='ID of the original actor.'/>");
			m.Append("<output name=objectactordisplayname              desc='The original actor&apos;s name, suitable for display.'/>");
			m.Append("<output name=objectactorurl                      desc='A link to the original actor&apos;s Google profile.'/>");
			m.Append("<output name=objectactorimageurl                 desc='A URL that points to a thumbnail photo of the original actor.'/>");
			m.Append("<output name=objectcontent                       desc='The HTML-formatted content, suitable for display.'/>");
			m.Append("<output name=objectoriginalcontent               desc='The content (text) as provided by the author, stored without any HTML formatting.'/>");
			m.Append("<output name=objecturl                           desc='The URL that points to the linked resource.'/>");
			m.Append("<output name=objectrepliestotalitems             desc='Total number of comments on this activity.'/>");
			m.Append("<output name=objectrepliesselflink               desc='The URL for the collection of comments in reply to this activity.'/>");
			m.Append("<output name=objectplusonerstotalitems           desc='Total number of people who +1&apos;d this activity.'/>");
			m.Append("<output name=objectplusonersselflink             desc='The URL for the collection of people who +1&apos;d this activity.'/>");
			m.Append("<output name=objectresharerstotalitems           desc='Total number of people who reshared this activity.'/>");
			m.Append("<output name=objectresharersselflink             desc='The URL for the collection of resharers.'/>");
			// Names ending in "#" mark outputs that Execute writes once per array element within
			// each activity.
			m.Append("<output name=objectattachmentsobjecttype#        desc='The type of media object.'/>");
			m.Append("<output name=objectattachmentsdisplayname#       desc='The title of the attachment (such as a photo caption or an article title).'/>");
			m.Append("<output name=objectattachmentsid#                desc='The ID of the media object&apos;s resource.'/>");
			m.Append("<output name=objectattachmentscontent#           desc='If the attachment is an article, this property contains a snippet of text from the article.'/>");
			m.Append("<output name=objectattachmentsurl#               desc='The link to the attachment, should be of type text/html.'/>");
			m.Append("<output name=objectattachmentsimageurl#          desc='URL of the link.'/>");
			m.Append("<output name=objectattachmentsimagetype#         desc='Media type of the link.'/>");
			m.Append("<output name=objectattachmentsimageheight#       desc='The height, in pixels, of the linked resource.'/>");
			m.Append("<output name=objectattachmentsimagewidth#        desc='The width, in pixels, of the linked resource.'/>");
			m.Append("<output name=objectattachmentsfullimageurl#      desc='URL of the link.'/>");
			m.Append("<output name=objectattachmentsfullimagetype#     desc='Media type of the link.'/>");
			m.Append("<output name=objectattachmentsfullimageheight#   desc='The height, in pixels, of the linked resource.'/>");
			m.Append("<output name=objectattachmentsfullimagewidth#    desc='The width, in pixels, of the linked resource.'/>");
			m.Append("<output name=objectattachmentsembed#             desc='If the attachment is a video, the embeddable link.'/>");
			m.Append("<output name=objectattachmentsembedurl#          desc='URL of the link.'/>");
			m.Append("<output name=objectattachmentsembedtype#         desc='Media type of the link.'/>");
			m.Append("<output name=annotation                          desc='Additional content added by the person who shared this activity, applicable only when resharing an activity.'/>");
			m.Append("<output name=crosspostsource                     desc='If this activity is a crosspost from another system, this property specifies the ID of the original activity.'/>");
			m.Append("<output name=providertitle                       desc='Name of the service provider.'/>");
			m.Append("<output name=accesskind                          desc='Identifies this resource as a collection of access controls. Value: \"plus#acl\".'/>");
			m.Append("<output name=accessdescription                   desc='Description of the access granted, suitable for display.'/>");
			m.Append("<output name=accessitemstype#                    desc='The type of entry describing to whom access is granted.'/>");
			m.Append("<output name=accessitemsid#                      desc='The ID of the entry. For entries of type \"person\" or \"circle\", this is the ID of the resource. For other types, this property is not set.'/>");
			m.Append("<output name=geocode                             desc='Latitude and longitude where this activity occurred. Format is latitude followed by longitude, space separated.'/>");
			m.Append("<output name=address                             desc='Street address where this activity occurred.'/>");
			m.Append("<output name=radius                              desc='Radius, in meters, of the region where this activity occurred, centered at the latitude and longitude identified in geocode.'/>");
			m.Append("<output name=placeId                             desc='ID of the place where this activity occurred.'/>");
			m.Append("<output name=placeName                           desc='Name of the place where this activity occurred.'/>");
			m.Append("<output name=etag                                desc='ETag of this response for caching purposes.'/>");
			m.Append("</mirorel:info>");
			String _RSBINFO_FIELD = m.ToString();
			return _RSBINFO_FIELD;
		}
	}
}

/*
 * Fetches one activity by id and flattens its JSON reply into named outputs on the request
 * context, then pushes a single result. Execute checks the id, sends a GET through the inherited
 * SendRequest, and parses the reply with a JsonReader. It walks the parsed tree by moving the
 * reader's current path down with relative SetPath calls and back up with "..". Each output name
 * joins the property names along the walk, and values taken from array elements get a trailing
 * "#". GetDescription returns a fixed metadata string that lists the inputs and the output names.
 */
using System;
using System.Diagnostics;

namespace GoogleSheets
{
	/// <summary>
	/// Implements IApiMethod through Execute and GetDescription; Config, Json, BaseUrl, SendRequest
	/// and HandleError are inherited members.
	/// </summary>
	internal class ActivityGet : GooglePlusServiceBase, IApiMethod
	{
        /// <summary>
        /// Builds the URL from BaseUrl plus the encoded id, sends the request, and writes every
        /// property it meets as an output. Only one PushResult is made, labelled with the raw id,
        /// at the very end. A missing id throws before any request is made.
        /// </summary>
        public void Execute(IRequestContext k)
        {
            // Inputs are traced before validation, so they are logged even when the id check below
            // throws.
            if (ErrorContext.IsTraceEnabled())
                ErrorContext.TraceInputs(k, null);

            // The inherited Config member is given this call's context before the request is sent.
            Config = k;
            String l = BaseUrl + "activities/";
            // The id is read raw here; it is encoded only where it goes into the URL, and the
            // unencoded value is reused in the result label.
            String o = k.GetInput("id");
            // A null or empty id stops the call here, so no request goes out without a path
            // segment after "activities/".
            if (ErrorContext.IsNullOrEmpty(o))
                throw ApiErrorFactory.Create("PlusActivityGetException", "The Id must be specified.", new object[0]);
            // Encoding keeps characters such as "/" or "?" in the id from changing the URL's path
            // or query.
            l += ErrorContext.UrlEncode(o);

            // Get the current results
            String v = "";
            // An ApiException from SendRequest goes to HandleError unless v already holds text, in
            // which case that text is thrown as a ParameterMissingException.
            try
            {
                // The second and third arguments are null, so unlike the list method this call
                // forwards no authtoken input.
                v = SendRequest(GoogleServiceBase.GetAction, null, null, l);
            }
            catch (ApiException eq)
            {
                if (!ErrorContext.IsNullOrEmpty(v))
                    throw new ParameterMissingException(v);
                else
                    HandleError(eq);
            }

            // Process and return
            Json = new JsonReader();
            // A new reader is created and reset on each call, and both settings are applied before
            // Load so they take effect for this parse.
            Json.Reset(true);
            Json.SetConfig("CacheContent=true");
            Json.SetConfig("ReturnRawString=false");
            Json.Load(v);
            // The root set here is the base for every relative path below. Each SetPath("./name")
            // further down is paired with exactly one SetPath(".."), so the cursor is back at the
            // root before the next top-level child is read.
            Json.SetPath("/json/");
            // The root count is read once. The inner loops call GetChildCount on every pass, which
            // gives stable bounds only because each descent climbs back before the next iteration.
            int az = Json.GetChildCount();

            for (int i = 0; i < az; i++)
            {
                String ay = Json.GetChildName(i);
                String ac = Json.GetChildValue(i);

                // Only these four objects are flattened, with their own name as a prefix. Any
                // other top-level property is output under its plain name, so a "title" property
                // becomes the output "title".
                if (ay.Equals("actor") || ay.Equals("object") || ay.Equals("provider") || ay.Equals("access"))
                {
                    Json.SetPath("./" + ay);
                    for (int j = 0; j < Json.GetChildCount(); j++)
                    {
                        String ab = Json.GetChildName(j);
                        String ae = Json.GetChildValue(j);

                        // Array elements are reached with 1-based "[n]" paths, while GetChildName
                        // and GetChildValue take 0-based indexes, which is why the loop bounds
                        // differ. Every field of every element is written with a "#" suffix, so
                        // access.items[1].id and access.items[2].id both go to "accessitemsid#",
                        // once per element.
                        if (ab.Equals("items"))
                        {
                            Json.SetPath("./" + ab);
                            for (int l2 = 1; l2 <= Json.GetChildCount(); l2++)
                            {
                                Json.SetPath("./[" + l2 + "]");
                                for (int m = 0; m < Json.GetChildCount(); m++)
                                {
                                    String aa = Json.GetChildName(m);
                                    String ad = Json.GetChildValue(m);

                                    k.SetOutput(ay + ab + aa + "#", ad);
                                }
                                Json.SetPath("..");
                            }
                            Json.SetPath("..");
                        }
                        else if (ab.Equals("name") || ab.Equals("image") || ab.Equals("actor") || ab.Equals("replies") || ab.Equals("plusoners") || ab.Equals("resharers"))
                        {
                            Json.SetPath("./" + ab);
                            for (int l3 = 0; l3 < Json.GetChildCount(); l3++)
                            {
                                String aa2 = Json.GetChildName(l3);
                                String ad2 = Json.GetChildValue(l3);

                                // Only a child named "image" gets one level deeper, so
                                // object.actor.image.url gives "objectactorimageurl". Any other
                                // child, including one that is itself an object, is written whole
                                // through GetChildValue.
                                if (aa2.Equals("image"))
                                {
                                    Json.SetPath("./" + aa2);
                                    for (int m2 = 0; m2 < Json.GetChildCount(); m2++)
                                    {
                                        String al = Json.GetChildName(m2);
                                        String ai = Json.GetChildValue(m2);

                                        k.SetOutput(ay + ab + aa2 + al, ai);
                                    }
                                    Json.SetPath("..");
                                }
                                else
                                    k.SetOutput(ay + ab + aa2, ad2);
                            }
                            Json.SetPath("..");
                        }
                        else if (ab.Equals("attachments"))
                        {
                            Json.SetPath("./" + ab);
                            for (int j2 = 1; j2 <= Json.GetChildCount(); j2++)
                            {
                                Json.SetPath("./[" + j2 + "]");
                                for (int n = 0; n < Json.GetChildCount(); n++)
                                {
                                    String aa3 = Json.GetChildName(n);
                                    String ad3 = Json.GetChildValue(n);

                                    if (aa3.Equals("image") || aa3.Equals("fullImage") || aa3.Equals("embed"))
                                    {
                                        Json.SetPath("./" + aa3);
                                        for (int o2 = 0; o2 < Json.GetChildCount(); o2++)
                                        {
                                            String al2 = Json.GetChildName(o2);
                                            String ai2 = Json.GetChildValue(o2);

                                            k.SetOutput(ay + ab + aa3 + al2 + "#", ai2);
                                        }
                                        Json.SetPath("..");
                                    }
                                    else
                                        k.SetOutput(ay + ab + aa3 + "#", ad3);
                                }
                                // Climbs from the attachment element back to the attachments array
                                // before the next element is addressed by index.
                                Json.SetPath("..");
                            }
                            Json.SetPath("..");
                        }
                        else
                            k.SetOutput(ay + ab, ae);
                    }
                    // Returns from the actor, object, provider or access node to the root, so the
                    // next GetChildName(i) reads a top-level property.
                    Json.SetPath("..");
                }
                else
                    k.SetOutput(ay, ac);
            }

            //  Done...
            k.PushResult("Get activity " + o, null);
        }

        /// <summary>
        /// Returns a fixed metadata string built only from literals and shared GoogleServiceBase
        /// fragments; it reads no request inputs, so it does not depend on Execute having run.
        /// </summary>
        public string GetDescription()
		{
            TextBuilder m = new TextBuilder();
			// The desc values are single-quoted, so apostrophes inside them are written as &apos;.
			// A bare apostrophe would end the attribute early. Double quotes use C# escapes
			// instead.
			m.Append("<mirorel:info desc='Get an activity.'>");
			// The shared namespace, auth token, proxy, shared-token and API key fragments come
			// first, followed by this method's own input and outputs.
			m.Append(GoogleServiceBase.NamespaceDeclarationXml);
			m.Append(GoogleServiceBase.AuthTokenInputXml);
			m.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
			m.Append(GoogleServiceBase.ShareAuthTokenInputXml);
			m.Append(GoogleServiceBase.ApiKeyInputXml);
			// Marked required to match Execute, which throws when id is null or empty.
			m.Append("<input name=id                                   desc='The ID of the activity to get.' required='true'/>");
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
			// Names ending in "#" mark outputs that Execute writes once for each array element.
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

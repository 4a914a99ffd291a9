/*
 * Three request commands for Google+ data share one pattern. Each reads inputs from the
 * IRequestContext, builds a request path onto GooglePlusServiceBase.p, fetches it with
 * SendRequest, and then walks the JSON reply, adding key/value outputs back to the same context. A
 * key is the JSON member names of each nesting level joined without separators, and a trailing '#'
 * marks values taken from array elements, which can therefore repeat. ActivitySearch and
 * ActivityCommentList emit one group of outputs per item and call p.Log after each group, while
 * PersonGet emits a single profile and logs once at the end. Each class also builds a description
 * string whose input names match the GetInput keys and whose output names match the keys Execute
 * builds, apart from letter case.
 */
namespace GoogleSheets
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Serialization;

#pragma warning disable 0219
    /// <summary>
    /// Searches activities and, for each item in the reply, adds one output per member, going one
    /// to three levels deeper into actor, object, provider and access.
    /// </summary>
    internal class ActivitySearch : GooglePlusServiceBase, IApiMethod
    {
      /// <summary>
      /// Init is called when a command is initialized.
      /// </summary>
      public void Execute(IRequestContext p)
      {
        // Every Execute in this file opens with this ErrorContext.s()/OU pair and the agt
        // assignment before it reads any input, so the three commands start the same way.
        if (!ErrorContext.s())
           ErrorContext.OU(p, null);

        agt = p;
				// The request path is built by string concatenation onto GooglePlusServiceBase.p,
				// and each user-supplied value here is passed through ErrorContext.UrlEncode
				// before it is appended.
				string Gh = GooglePlusServiceBase.p + "activities";

				// Search query
				string serchquery = p.GetInput("query");
                // query is appended without the check the other inputs get, so it always supplies
                // the '?' that every later parameter relies on, since those start with '&'. With
                // query 'cats', language 'en' and orderby 'Recent', Gh ends in
                // 'activities?query=cats&language=en&orderBy=recent'.
                Gh += "?query=" + ErrorContext.UrlEncode(serchquery);

				// Restrict results to a specified language. Use any ISO 2-letter language code
				string language = p.GetInput("language");
                // An optional input is added only when ErrorContext.fY returns false for it;
                // otherwise that parameter is left out of the URL entirely.
                if (!ErrorContext.fY(language))
					Gh += "&language=" + ErrorContext.UrlEncode(language);
				
                // The maximum number of activities to include in the response
				string maxresults = p.GetInput("maxresults");
                if (!ErrorContext.fY(maxresults))
					Gh += "&maxResults=" + ErrorContext.UrlEncode(maxresults);
				
                // Specifies how to order search results (recent or best)
				string orderby = p.GetInput("orderby");
                // orderby is lower-cased before encoding, so 'Best' and 'BEST' are both sent as
                // 'best'.
                if (!ErrorContext.fY(orderby))
					Gh += "&orderBy=" + ErrorContext.UrlEncode(orderby.ToLower());
				
                // Token for specifying the next page in the list
				string ytoken = p.GetInput("pagetoken");
                // pagetoken carries the nextpagetoken output of an earlier call back into the
                // query, so a caller pages by feeding one run's token into the next run.
                if (!ErrorContext.fY(ytoken))
					Gh += "&pageToken=" + ErrorContext.UrlEncode(ytoken);

				// Unlike the other two commands, this call sits in no try block, so any exception
				// from SendRequest ends Execute before any output is added.
				string output = SendRequest(GoogleServiceBase.GetAction, null, null, Gh);
            // A new JsonReader is created on every run and held in this.h. The four calls that
            // follow run in the same order in all three commands and come before C or J is called
            // with any path.
            this.h = new JsonReader();
            this.h.m(true);
            this.h.F("CacheContent=true");
            this.h.F("ReturnRawString=false");
            this.h.m(output);

            //get the nextpagetoken output
            string ytokenout = C("/json/nextPageToken/");

            //navigate to the items
            this.h.J("/json/items");
            // cnt is taken once, at /json/items and before any J into an element. The inner loops
            // call k() again on every pass instead.
            int cnt = this.h.k();
            // Element paths use 1-based indices ('./[1]', './[2]', ...), so this loop runs from 1
            // to cnt inclusive, while the loops that read children by position run from 0 below
            // k(). With cnt 0 the body never runs, and neither activity outputs nor nextpagetoken
            // are added.
            for (int i = 1; i <= cnt; i++)
            {
              this.h.J("./[" + i + "]");
              
              // Children of one activity are read by position: the result of g(k) becomes part of
              // the output key and the result of h(k) becomes the output value.
              for (int k = 0; k < this.h.k(); k++)
              {
                string childpath = this.h.g(k);
                string childval = this.h.h(k);

                // Only these four members are descended into. Any other top-level member goes to
                // the final else and is output once under its bare name, such as 'verb' or
                // 'title'.
                if (childpath.Equals("actor") || childpath.Equals("object") || childpath.Equals("provider") || childpath.Equals("access"))
                {
                  // Every J('./' + name) at any depth is matched by a J('..') after its loop. Keep
                  // that pairing when adding branches, because each relative path below depends on
                  // it.
                  this.h.J("./" + childpath);
                  for (int j = 0; j < this.h.k(); j++)
                  {
                    string childpath2 = this.h.g(j);
                    string childval2 = this.h.h(j);
                    
                    //items can occur multiple times include an array indicator for these nodes
                    if (childpath2.Equals("items"))
                    {
                      this.h.J("./" + childpath2);
                      // z runs from 1 to k() inclusive to match the 1-based element paths, so each
                      // element of an items array contributes its own set of '#' keys.
                      for (int z = 1; z <= this.h.k(); z++)
                      {
                        this.h.J("./[" + z + "]");
                        for (int y = 0; y < this.h.k(); y++)
                        {
                          string childpath3 = this.h.g(y);
                          string childval3 = this.h.h(y);
                          // Three name levels are joined with no separator, and '#' is added:
                          // access.items[2].id gives 'accessitemsid#', the same key as for element
                          // 1.
                          p.AddOutput(childpath + childpath2 + childpath3 + "#", childval3);
                        }
                        this.h.J("..");
                      }
                      this.h.J("..");
                    }
                      //urls of images are sometimes also returned as child nodes
                    else if (childpath2.Equals("name") || childpath2.Equals("image") || childpath2.Equals("actor") || childpath2.Equals("replies") || childpath2.Equals("plusoners") || childpath2.Equals("resharers"))
                    {
                      // These single objects are walked one level deeper. object, replies and
                      // totalItems give 'objectrepliestotalItems', which matches the described
                      // 'objectrepliestotalitems' apart from letter case.
                      this.h.J("./" + childpath2);
                      for (int c = 0; c < this.h.k(); c++)
                      {
                        string childpath4 = this.h.g(c);
                        string childval4 = this.h.h(c);
                        
                        // An image one more level down, such as object.actor.image.url, yields the
                        // four-part key 'objectactorimageurl'. Keys from this branch carry no '#'.
                        if (childpath4.Equals("image"))
                        {
                          this.h.J("./" + childpath4);
                          for (int gb = 0; gb < this.h.k(); gb++)
                          {
                            string childpath5 = this.h.g(gb);
                            string childval5 = this.h.h(gb);
                            p.AddOutput(childpath + childpath2 + childpath4 + childpath5, childval5);
                          }
                          this.h.J("..");
                        }
                        else
                        {
                          // Other children give three-part keys, e.g. actor.name.givenName becomes
                          // 'actornamegivenName'.
                          p.AddOutput(childpath + childpath2 + childpath4, childval4);
                        }
                      }
                      this.h.J("..");
                    }
                    //attachments can occur multiple times include an array indicator for these nodes
                    else if (childpath2.Equals("attachments"))
                    {
                      // attachments uses the same 1-based element loop as items, and every key
                      // from it ends in '#', so each attachment contributes its own repeated set.
                      this.h.J("./" + childpath2);
                      for (int ai = 1; ai <= this.h.k(); ai++)
                      {
                        this.h.J("./[" + ai + "]");
                        
                        for (int rd = 0; rd < this.h.k(); rd++)
                        {
                          string childpath5 = this.h.g(rd);
                          string childval5 = this.h.h(rd);

                          //attachments can occur multiple types
                          if (childpath5.Equals("image") || childpath5.Equals("fullImage") || childpath5.Equals("embed"))
                          {
                            // image, fullImage and embed inside an attachment are walked one level
                            // further, giving four-part keys such as
                            // 'objectattachmentsfullImageurl#'.
                            this.h.J("./" + childpath5);
                            // The local int h and the field this.h coexist inside this loop, so
                            // the field must stay qualified with 'this.' here; a bare h would mean
                            // the loop counter.
                            for (int h = 0; h < this.h.k(); h++)
                            {
                              string cpath6 = this.h.g(h);
                              string cval6 = this.h.h(h);

                              p.AddOutput(childpath + childpath2 + childpath5 + cpath6 + "#", cval6);
                            }
                            this.h.J("..");
                          }
                            //otherwise, just make the call to output the value found
                          else
                          {
                            // Other attachment members give three-part keys such as
                            // 'objectattachmentsurl#' or 'objectattachmentsdisplayName#'.
                            p.AddOutput(childpath + childpath2 + childpath5 + "#", childval5);
                          }
                        }
                        this.h.J("..");
                      }
                      this.h.J("..");
                    }
                      //otherwise, just set the value as output
                    else
                    {
                      // Any other member of actor, object, provider or access gives a two-part
                      // key, e.g. actor.id becomes 'actorid' and provider.title becomes
                      // 'providertitle'.
                      p.AddOutput(childpath + childpath2, childval2);
                    }
                  }
                  this.h.J("..");
                }
                  //otherwise, just set the value as output
                else
                {
                  // Top-level members outside the four descended ones keep their own name as the
                  // key, e.g. 'kind', 'id' or 'published'.
                  p.AddOutput(childpath, childval);
                }
              }
              // nextpagetoken is added inside the per-item loop, so every activity group carries
              // the same token value.
              p.AddOutput("nextpagetoken", ytokenout);
              //store the data in the result set
              p.Log("Activity " + i, null);
              // This J('..') balances the J into './[i]' at the top of the loop, so the next index
              // is resolved from the same place as the first.
              this.h.J("..");
            }
      }

      /// <summary>
      /// Describe returns the command attributes.
      /// </summary>
      public string GetDescription()
      {
        // Builds the description as one markup string: the opening info element, the shared
        // GoogleServiceBase fragments, this command's inputs and outputs, then the closing tag.
        TextBuilder j = new TextBuilder();
        
        // Attribute values are single-quoted, so apostrophes in the texts below are written as
        // &apos; and double quotes are escaped; a raw apostrophe would end the value early.
        j.Append("<mirorel:info desc='Search public activities.'>");
        j.Append(GoogleServiceBase.NamespaceDeclarationXml);
        j.Append(GoogleServiceBase.AuthTokenInputXml);
        j.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
        j.Append(GoogleServiceBase.ShareAuthTokenInputXml);
        j.Append(GoogleServiceBase.ApiKeyInputXml);

        // These input names are the keys Execute passes to GetInput (query, language, maxresults,
        // orderby, pagetoken). Renaming one on only one side leaves that input unread.
        j.Append("<input name=query                                desc='Full-text search query string.' required='true'/>");
				j.Append("<input name=language                             desc='Specify the preferred language to search with. See search language codes for available values.'/>");
				// The default of 10 and the 1 to 20 range are stated only here. Execute forwards
				// whatever maxresults text it receives.
				j.Append("<input name=maxresults                           desc='The maximum number of activities to include in the response, used for paging. For any response, the actual number returned may be less than the specified maxResults. Acceptable values are 1 to 20, inclusive. (Default: 10)' def='10'/>");
				j.Append("<input name=orderby                              desc='Specifies how to order search results. Acceptable values are: \"best\" - Sort activities by relevance to the user, most relevant first. \"recent\" - Sort activities by published date, most recent first. (default)' values='recent,best'/>");
				j.Append("<input name=pagetoken                            desc='The continuation token, used to page through large result sets.'/>");

        // Output names are the lower-cased forms of the keys Execute joins from JSON member names.
        // For example, actorimageurl corresponds to actor.image.url.
        j.Append("<output name=kind                                desc='Identifies this resource as an activity. Value: \"plus#activity\".'/>");
        j.Append("<output name=placeholder                         desc='True if this activity is a placeholder.'/>");
        j.Append("<output name=title                               desc='Title of this activity.'/>");
        j.Append("<output name=published                           desc='The time at which this activity was initially published.'/>");
        j.Append("<output name=updated                             desc='The time at which this activity was last updated.'/>");
        j.Append("<output name=id                                  desc='The ID of this activity.'/>");
        j.Append("<output name=url                                 desc='The link to this activity.'/>");
        j.Append("<output name=actorid                             desc='The ID of the actor&apos;s person resource.'/>");
        j.Append("<output name=actordisplayname                    desc='The name of the actor, suitable for display.'/>");
        j.Append("<output name=actornamefamilyname                 desc='The family name (last name) of the actor.'/>");
        j.Append("<output name=actornamegivenname                  desc='The given name (first name) of the actor.'/>");
        j.Append("<output name=actorurl                            desc='The link to the actor&apos;s Google profile.'/>");
        j.Append("<output name=actorimageurl                       desc='The URL of the actor&apos;s profile photo. To re-size the image and crop it to a square, append the query string ?sz=x, where x is the dimension in pixels of each side.'/>");
        j.Append("<output name=verb                                desc='This activity&apos;s verb, indicating what action was performed.'/>");
        j.Append("<output name=objectobjecttype                    desc='The type of the object.'/>");
				j.Append("<output name=objectid                            desc='The ID of the object. When resharing an activity, this is the ID of the activity being reshared.'/>");
				j.Append("<output name=objectactorid                       desc='ID of the original actor.'/>");
				j.Append("<output name=objectactordisplayname              desc='The original actor&apos;s name, suitable for display.'/>");
				j.Append("<output name=objectactorurl                      desc='A link to the original actor&apos;s Google profile.'/>");
				j.Append("<output name=objectactorimageurl                 desc='A URL that points to a thumbnail photo of the original actor.'/>");
				j.Append("<output name=objectcontent                       desc='The HTML-formatted content, suitable for display.'/>");
				j.Append("<output name=objectoriginalcontent               desc='The content (text) as provided by the author, stored without any HTML formatting.'/>");
				j.Append("<output name=objecturl                           desc='The URL that points to the linked resource.'/>");
				j.Append("<output name=objectrepliestotalitems             desc='Total number of comments on this activity.'/>");
				j.Append("<output name=objectrepliesselflink               desc='The URL for the collection of comments in reply to this activity.'/>");
				j.Append("<output name=objectplusonerstotalitems           desc='Total number of people who +1&apos;d this activity.'/>");
				j.Append("<output name=objectplusonersselflink             desc='The URL for the collection of people who +1&apos;d this activity.'/>");
				j.Append("<output name=objectresharerstotalitems           desc='Total number of people who reshared this activity.'/>");
				j.Append("<output name=objectresharersselflink             desc='The URL for the collection of resharers.'/>");
				// Names ending in '#' come from the attachments and access.items arrays, so within
				// one activity they can occur once per element.
				j.Append("<output name=objectattachmentsobjecttype#        desc='The type of media object.'/>");
				j.Append("<output name=objectattachmentsdisplayname#       desc='The title of the attachment (such as a photo caption or an article title).'/>");
				j.Append("<output name=objectattachmentsid#                desc='The ID of the media object&apos;s resource.'/>");
				j.Append("<output name=objectattachmentscontent#           desc='If the attachment is an article, this property contains a snippet of text from the article.'/>");
				j.Append("<output name=objectattachmentsurl#               desc='The link to the attachment, should be of type text/html.'/>");
				j.Append("<output name=objectattachmentsimageurl#          desc='URL of the link.'/>");
				j.Append("<output name=objectattachmentsimagetype#         desc='Media type of the link.'/>");
				j.Append("<output name=objectattachmentsimageheight#       desc='The height, in pixels, of the linked resource.'/>");
				j.Append("<output name=objectattachmentsimagewidth#        desc='The width, in pixels, of the linked resource.'/>");
				j.Append("<output name=objectattachmentsfullimageurl#      desc='URL of the link.'/>");
				j.Append("<output name=objectattachmentsfullimagetype#     desc='Media type of the link.'/>");
				j.Append("<output name=objectattachmentsfullimageheight#   desc='The height, in pixels, of the linked resource.'/>");
				j.Append("<output name=objectattachmentsfullimagewidth#    desc='The width, in pixels, of the linked resource.'/>");
				j.Append("<output name=objectattachmentsembed#             desc='If the attachment is a video, the embeddable link.'/>");
				j.Append("<output name=objectattachmentsembedurl#          desc='URL of the link.'/>");
				j.Append("<output name=objectattachmentsembedtype#         desc='Media type of the link.'/>");
				j.Append("<output name=annotation                          desc='Additional content added by the person who shared this activity, applicable only when resharing an activity.'/>");
				j.Append("<output name=crosspostsource                     desc='If this activity is a crosspost from another system, this property specifies the ID of the original activity.'/>");
				j.Append("<output name=providertitle                       desc='Name of the service provider.'/>");
				j.Append("<output name=accesskind                          desc='Identifies this resource as a collection of access controls. Value: \"plus#acl\".'/>");
				j.Append("<output name=accessdescription                   desc='Description of the access granted, suitable for display.'/>");
				j.Append("<output name=accessitemstype#                    desc='The type of entry describing to whom access is granted.'/>");
				j.Append("<output name=accessitemsid#                      desc='The ID of the entry. For entries of type \"person\" or \"circle\", this is the ID of the resource. For other types, this property is not set.'/>");
				// geocode, address, radius, placeId and placeName are not among the four descended
				// members, so Execute emits them through its final else under their bare names.
				j.Append("<output name=geocode                             desc='Latitude and longitude where this activity occurred. Format is latitude followed by longitude, space separated.'/>");
				j.Append("<output name=address                             desc='Street address where this activity occurred.'/>");
				j.Append("<output name=radius                              desc='Radius, in meters, of the region where this activity occurred, centered at the latitude and longitude identified in geocode.'/>");
				j.Append("<output name=placeId                             desc='ID of the place where this activity occurred.'/>");
				j.Append("<output name=placeName                           desc='Name of the place where this activity occurred.'/>");
				j.Append("<output name=etag                                desc='ETag of this response for caching purposes.'/>");

        j.Append("</mirorel:info>");

        return j.ToString();
      }
    }

    /// <summary>
    /// Lists the comments on one activity. For each comment it adds one output per member, going
    /// deeper into actor (and its image) and into the inReplyTo array.
    /// </summary>
    internal class ActivityCommentList : GooglePlusServiceBase, IApiMethod
    {
      /// <summary>
      /// Init is called when a command is initialized.
      /// </summary>
      public void Execute(IRequestContext p)
      {
        if (!ErrorContext.s())
           ErrorContext.OU(p, null);

        agt = p;
				// The path is GooglePlusServiceBase.p, then 'activities/', the encoded activity ID
				// and '/comments?alt=json'.
				string Gh = GooglePlusServiceBase.p + "activities/";

				// retrieve the Id of the activity to get comments for
				string activityId = p.GetInput("activityid");
                // The ID is checked before the path goes any further. When ErrorContext.fY returns
                // true for it, a PlusCommentListException is thrown and no request is sent.
                if (ErrorContext.fY(activityId))
					throw ApiErrorFactory.Create("PlusCommentListException", "The ActivityId parameter must be specified.", new object[0]);

				// alt=json supplies the '?', so every later option begins with '&'. With
				// activityid 'z12' and sortorder 'Descending', the path ends in
				// 'activities/z12/comments?alt=json&sortOrder=descending'.
				Gh += ErrorContext.UrlEncode(activityId) + "/comments?alt=json";
				
                // The maximum number of comments to include in the response
				string maxresults = p.GetInput("maxresults");
                // The 0 to 100 range and the default of 20 appear only in the description; the
                // text is forwarded as given.
                if (!ErrorContext.fY(maxresults))
					Gh += "&maxResults=" + ErrorContext.UrlEncode(maxresults);
				
                // Specifies the order of the comments (ascending or descending)
				string sortorder = p.GetInput("sortorder");
                if (!ErrorContext.fY(sortorder))
					Gh += "&sortOrder=" + ErrorContext.UrlEncode(sortorder.ToLower());

				// Token for specifying the next page in the list
				string ytoken = p.GetInput("pagetoken");
                if (!ErrorContext.fY(ytoken))
					Gh += "&pageToken=" + ErrorContext.UrlEncode(ytoken);

				// output is assigned before the try because the catch block reads it, and C#
				// requires it to be definitely assigned there.
				string output = "";

				// Attempt to make the request and retrieve the data
				try
				{
                // The third argument is null here; of the three commands, only PersonGet passes an
                // auth token in that position.
                output =SendRequest(GoogleServiceBase.GetAction, null, null, Gh);
				}
				catch (ApiException e)
				{
                  if (!ErrorContext.fY(output))
                    throw new ParameterMissingException(output);

					// otherwise throw another exception
                  q(e);
				}

				// At this point, we have a JSON response in a string to parse
            this.h = new JsonReader();
            this.h.m(true);
            this.h.F("CacheContent=true");
            this.h.F("ReturnRawString=false");
            this.h.m(output);

            //get the nextpagetoken output
            string ytokenout = C("/json/nextPageToken/");
            // The token is read before the move into /json/items and is repeated in each comment's
            // group below, as in ActivitySearch.
            this.h.J("/json/items");

            // With no comments cnt is 0, the loop never runs, and neither comment outputs nor
            // nextpagetoken are added.
            int cnt = this.h.k();
            for (int i = 1; i <= cnt; i++)
            {
              // The element path is 1-based, so i runs from 1 to cnt inclusive.
              this.h.J("./[" + i + "]");

              for (int j = 0; j < this.h.k(); j++)
              {
                string childpath = this.h.g(j);
                string childval = this.h.h(j);

                // actor's image child goes one level deeper, giving 'actorimageurl', while other
                // actor members give two-part keys such as 'actordisplayName'.
                if (childpath.Equals("actor"))
                {
                  this.h.J("./" + childpath);

                  for (int z = 0; z < this.h.k(); z++)
                  {
                    string childpath2 = this.h.g(z);
                    string childval2 = this.h.h(z);

                    //test if the child path is an image nested within another node
                    if (childpath2.Equals("image"))
                    {
                      this.h.J("./" + childpath2);
                      for (int i2 = 0; i2 < this.h.k(); i2++)
                      {
                        string childpath3 = this.h.g(i2);
                        string childval3 = this.h.h(i2);

                        p.AddOutput(childpath + childpath2 + childpath3, childval3);
                      }
                      this.h.J("..");
                    }
                    else
                    {
                      p.AddOutput(childpath + childpath2, childval2);
                    }
                  }
                  this.h.J("..");
                }
                //test if the child path is an array of media for a specific node
                else if (childpath.Equals("inReplyTo"))
                {
                  // inReplyTo is walked as an array with 1-based indices, and each member gets a
                  // '#' key: inReplyTo[1].id gives 'inReplyToid#' and inReplyTo[1].url gives
                  // 'inReplyTourl#'.
                  this.h.J("./" + childpath);
                  for (int k = 1; k <= this.h.k(); k++)
                  {
                    this.h.J("./[" + k + "]");

                    for (int z = 0; z < this.h.k(); z++)
                    {
                      string childpath2 = this.h.g(z);
                      string childval2 = this.h.h(z);

                      p.AddOutput(childpath + childpath2 + "#", childval2);
                    }
                    this.h.J("..");
                  }
                  this.h.J("..");
                }
                else
                {
                  // Other members, such as kind, id, published or verb, are output once under
                  // their bare names.
                  p.AddOutput(childpath, childval);
                }
              }
              // The same token value is repeated in every comment's group.
              p.AddOutput("nextpagetoken", ytokenout);
              // Log is called once per comment, after its outputs, with the labels 'Comment 1',
              // 'Comment 2' and so on.
              p.Log("Comment " + i, null);
              // This J('..') balances the J into './[i]' at the top of the loop, so the next index
              // starts from the same place.
              this.h.J("..");
            }
      }

      /// <summary>
      /// Describe returns the command attributes.
      /// </summary>
      public string GetCommentListDescription()
      {
        // Builds the comment-list description in the same layout as ActivitySearch.GetDescription.
        // The input names must match the GetInput keys activityid, maxresults, pagetoken and
        // sortorder.
        TextBuilder j = new TextBuilder();

        j.Append("<mirorel:info desc='List all of the comments for an activity.'>");
        j.Append(GoogleServiceBase.NamespaceDeclarationXml);
        j.Append(GoogleServiceBase.AuthTokenInputXml);
        j.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
        j.Append(GoogleServiceBase.ShareAuthTokenInputXml);
        j.Append(GoogleServiceBase.ApiKeyInputXml);

        j.Append("<input name=activityid             desc='The ID of the activity to get comments for.' required='true'/>");
				j.Append("<input name=maxresults             desc='The maximum number of activities to include in the response, used for paging. For any response, the actual number returned may be less than the specified maxResults. Acceptable values are 0 to 100, inclusive. (Default: 20)' def='20'/>");
				j.Append("<input name=pagetoken              desc='The continuation token, used to page through large result sets.'/>");
				j.Append("<input name=sortorder              desc='The order in which to sort the list of comments. Acceptable values are: \"ascending\" - Sort oldest comments first. (default) \"descending\" - Sort newest comments first.' values='ascending,descending'/>");
				j.Append("<output name=kind                  desc='Identifies this resource as a comment. Value: \"plus#comment\".'/>");
				j.Append("<output name=id                    desc='The ID of this comment.'/>");
				j.Append("<output name=published             desc='The time at which this comment was initially published.'/>");
				j.Append("<output name=updated               desc='The time at which this comment was last updated.'/>");
				j.Append("<output name=actorid               desc='The ID of the actor.'/>");
				j.Append("<output name=actordisplayname      desc='The name of this actor, suitable for display.'/>");
				j.Append("<output name=actorurl              desc='A link to the person resource for this actor.'/>");
				j.Append("<output name=actorimageurl         desc='The URL of the actor&apos;s profile photo. To re-size the image and crop it to a square, append the query string ?sz=x, where x is the dimension in pixels of each side.'/>");
				j.Append("<output name=verb                  desc='This comment&apos;s verb, indicating what action was performed.'/>");
				j.Append("<output name=objectobjecttype      desc='The object type of this comment.'/>");
				j.Append("<output name=objectcontent         desc='The content of this comment.'/>");
				j.Append("<output name=selflink              desc='Link to this comment resource.'/>");
				// These two '#' outputs come from the inReplyTo array, one pair per element.
				j.Append("<output name=inreplytoid#          desc='The id of the activity.'/>");
				j.Append("<output name=inreplytourl#         desc='The url of the activity.'/>");
				j.Append("<output name=etag                  desc='ETag of this response for caching purposes.'/>");
  
        j.Append("</mirorel:info>");

        return j.ToString();
      }
    }

    /// <summary>
    /// Fetches one person's profile and flattens it: the top-level members, one nested level for
    /// name and image, the emails, urls, organizations and placesLived arrays, and the
    /// languagesSpoken entries.
    /// </summary>
    internal class PersonGet : GooglePlusServiceBase, IApiMethod
    {
      /// <summary>
      /// Init is called when a command is initialized.
      /// </summary>
      public void Execute(IRequestContext p)
      {
        if (!ErrorContext.s())
           ErrorContext.OU(p, null);

        agt = p;
        //start the query by getting all the profile information for the specified user
				string Gh = GooglePlusServiceBase.p + "people/";

				// retrieve the Id of the person to get users for
				string userId = p.GetInput("userid");
                // userid is mandatory. When ErrorContext.fY returns true for it, a
                // PlusPeopleGetException is thrown before the path is extended or any request is
                // made.
                if (ErrorContext.fY(userId))
					throw ApiErrorFactory.Create("PlusPeopleGetException", "The UserId parameter must be specified.", new object[0]);

                // The path has no query string; it is 'people/' plus the encoded ID, e.g.
                // 'people/me'.
                Gh += ErrorContext.UrlEncode(userId);
				
				string authToken = p.GetInput("authtoken");
                // The comparison uses string.Equals, so it is exact and case-sensitive: only
                // lower-case 'me' with an authtoken for which fY returns true triggers this
                // exception.
                if (userId.Equals("me") && ErrorContext.fY(authToken))
					throw ApiErrorFactory.Create("PlusPeopleGetException", "The OAuth authtoken must be specified if the user Id is 'me'.", new object[0]);

				string output = "";

				// Attempt to make the request and retrieve the data
				try
				{
                // Only this command passes the authtoken input to SendRequest; the other two pass
                // null in that position.
                output = SendRequest(GoogleServiceBase.GetAction, null, authToken, Gh);
				}
				catch (ApiException e)
				{
                  if (!ErrorContext.fY(output))
                    throw new ParameterMissingException(output);

					// otherwise throw another exception
                  q(e);
				}

				// At this point, we have a JSON response in a string to parse
            this.h = new JsonReader();
            this.h.m(true);
            this.h.F("CacheContent=true");
            this.h.F("ReturnRawString=false");
            this.h.m(output);

            //navigate to the root
            this.h.J("/json/");
            // Here the JSON root is a single profile, so this loop runs 0-based over its members
            // rather than over 1-based elements, and no nextpagetoken is read.
            int cnt = this.h.k();
            for (int i = 0; i < cnt; i++)
            {
              string childpath = this.h.g(i);
              string childval = this.h.h(i);

              // name and image are walked one level down without '#', giving keys such as
              // 'namefamilyName' and 'imageurl'.
              if (childpath.Equals("name") || childpath.Equals("image"))
              {
                this.h.J("./" + childpath);

                for (int k = 0; k < this.h.k(); k++)
                {
                  string childpath2 = this.h.g(k);
                  string childval2 = this.h.h(k);

                  p.AddOutput(childpath + childpath2, childval2);
                }
                this.h.J("..");
              }
                //test if the child path is an array of media for a specific node
              else if (childpath.Equals("emails") || childpath.Equals("urls") || childpath.Equals("organizations") || childpath.Equals("placesLived"))
              {
                // Each element of these four arrays gets '#' keys: emails[1].value and
                // emails[2].value both give 'emailsvalue#', and organizations[1].startDate gives
                // 'organizationsstartDate#'.
                this.h.J("./" + childpath);

                for (int j = 1; j <= this.h.k(); j++)
                {
                  this.h.J("./[" + j + "]");

                  for (int z = 0; z < this.h.k(); z++)
                  {
                    string childpath2 = this.h.g(z);
                    string childval2 = this.h.h(z);

                    p.AddOutput(childpath + childpath2 + "#", childval2);
                  }
                  this.h.J("..");
                }
                this.h.J("..");
              }
              else if (childpath.Equals("languagesSpoken"))
              {
                // Only h(i2) is read here and no name level is added, so every entry goes under
                // the fixed key 'languagesspoken#', which is already lower case unlike the joined
                // keys.
                this.h.J("./" + childpath);

                for (int i2 = 0; i2 < this.h.k(); i2++)
                {
                  string childpath2 = this.h.h(i2);
                  p.AddOutput("languagesspoken#", childpath2);
                }
                
                this.h.J("..");

              }
              else
              {
                // Other top-level members, such as id, displayName, gender or tagline, are output
                // once under their own names.
                p.AddOutput(childpath, childval);
              }
            }

            //store the data in the result set
            p.Log("Get person " + userId, null);
      }

      /// <summary>
      /// Describe returns the command attributes.
      /// </summary>
      public string GetPersonDescription()
      {
        // Builds the person description. userid is the only command-specific input, and its text
        // states the same 'me' plus authtoken rule that Execute enforces.
        TextBuilder j = new TextBuilder();
        
        j.Append("<mirorel:info desc='Get a person&apos;s profile.'>");
        j.Append(GoogleServiceBase.NamespaceDeclarationXml);
        j.Append(GoogleServiceBase.AuthTokenInputXml);
        j.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
        j.Append(GoogleServiceBase.ShareAuthTokenInputXml);
        j.Append(GoogleServiceBase.ApiKeyInputXml);

        j.Append("<input name=userid                       desc='The ID of the person to get the profile for. The special value \"me\" can be used to indicate the authenticated user, then you should specify the OAuth authtoken.' required='true'/>");

				j.Append("<output name=kind                        desc='The type of the resource. Value: \"plus#person\".'/>");
				j.Append("<output name=id                          desc='The ID of this person.'/>");
				j.Append("<output name=displayname                 desc='The name of this person, suitable for display.'/>");
				j.Append("<output name=nameformatted               desc='The full name of this person, including middle names, suffixes, etc.'/>");
				j.Append("<output name=namefamilyname              desc='The family name (last name) of this person.'/>");
				j.Append("<output name=namegivenname               desc='The given name (first name) of this person.'/>");
				j.Append("<output name=namemiddlename              desc='The middle name of this person.'/>");
				j.Append("<output name=namehonorificprefix         desc='The honorific prefixes (such as \"Dr.\" or \"Mrs.\") for this person.'/>");
				j.Append("<output name=namehonorificsuffix         desc='The honorific suffixes (such as \"Jr.\") for this person.'/>");
				j.Append("<output name=nickname                    desc='The nickname of this person.'/>");
				j.Append("<output name=birthday                    desc='The person&apos;s date of birth, represented as YYYY-MM-DD.'/>");
				j.Append("<output name=gender                      desc='The person&apos;s gender. Possible values are:\"male\" - Male gender. \"female\" - Female gender. \"other\" - Other.'/>");
				j.Append("<output name=currentlocation             desc='The current location for this person.'/>");
				j.Append("<output name=url                         desc='The URL of this person&apos;s profile.'/>");
				j.Append("<output name=imageurl                    desc='The URL of the person&apos;s profile photo. To re-size the image and crop it to a square, append the query string ?sz=x, where x is the dimension in pixels of each side.'/>");
				j.Append("<output name=hasapp                      desc='If \"true\", indicates that the person has installed the app that is making the request and has chosen to expose this install state to the caller. A value of \"false\" indicates that the install state cannot be determined (it is either not installed or the person has chosen to keep this information private).'/>");
				j.Append("<output name=aboutme                     desc='A short biography for this person.'/>");
				j.Append("<output name=relationshipstatus          desc='The person&apos;s relationship status.'/>");
				// Outputs ending in '#' correspond to Execute's array branches (urls,
				// organizations, placesLived, emails), so each can appear once per element.
				j.Append("<output name=urlsvalue#                  desc='The URL value.'/>");
				j.Append("<output name=urlstype#                   desc='The type of URL.'/>");
				j.Append("<output name=urlsprimary#                desc='If \"true\", this URL is the person&apos;s primary URL.'/>");
				j.Append("<output name=organizationsname#          desc='The name of the organization.'/>");
				j.Append("<output name=organizationsdepartment#    desc='The department within the organization.'/>");
				j.Append("<output name=organizationstitle#         desc='The person&apos;s job title or role within the organization.'/>");
				j.Append("<output name=organizationstype#          desc='The type of organization.'/>");
				j.Append("<output name=organizationsstartdate#     desc='The date the person joined this organization.'/>");
				j.Append("<output name=organizationsenddate#       desc='The date the person left this organization.'/>");
				j.Append("<output name=organizationslocation#      desc='The location of this organization.'/>");
				j.Append("<output name=organizationsdescription#   desc='A short description of the person&apos;s role in this organization.'/>");
				j.Append("<output name=organizationsprimary#       desc='If \"true\", indicates this organization is the person&apos;s primary one (typically interpreted as current one).'/>");
				j.Append("<output name=placeslivedvalue#           desc='A place where this person has lived. For example: \"Seattle, WA\", \"Near Toronto\".'/>");
				j.Append("<output name=placeslivedprimary#         desc='If \"true\", this place of residence is this person&apos;s primary residence.'/>");
				j.Append("<output name=tagline                     desc='The brief description (tagline) of this person.'/>");
				j.Append("<output name=emailsvalue#                desc='The email address.'/>");
				j.Append("<output name=emailstype#                 desc='The type of address.'/>");
				j.Append("<output name=emailsprimary#              desc='If \"true\", indicates this email address is the person&apos;s primary one.'/>");
				j.Append("<output name=objecttype                  desc='Type of person within Google+. '/>");
				j.Append("<output name=etag                        desc='ETag of this response for caching purposes.'/>");
        j.Append("</mirorel:info>");

        return j.ToString();
      }
    }
}

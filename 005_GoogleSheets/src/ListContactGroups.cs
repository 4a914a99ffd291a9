/*
 * Lists contact groups from the default groups feed, optionally filtered and paged. Execute turns
 * each supplied input into a query parameter (max-results, start-index, updated-min, updated-max,
 * showdeleted) and appends them to the feed address with BuildQueryUrl. It then sends a GET with
 * version "3.0", loads the reply into Reader and passes it to ParseFeed as a feed of group
 * entries. Dates go through FormatDate, and a failure there becomes an API error that quotes the
 * rejected text. DescribeOperation declares these inputs along with the paging outputs.
 */
using System;

namespace GoogleSheets
{
  class ListContactGroups : ContactsFeedClient,IApiMethod
  {
    // members
    string authToken="";
    string response="";

    public   void Execute(IRequestContext context)
    {
      // The address starts as the default groups feed. Unlike ListContacts there is no domain
      // input, so this address only gains a query string.
      string feedUrl=ContactsFeedClient.DefaultGroupsFeedUrl;

      if(ErrorContext.s())
        ErrorContext.OU(context,null);

      // parse input
      agt=context;
      authToken=GetAuthToken(context,ContactsFeedClient.ContactsProjection);

      ObjectMap queryParams=new ObjectMap();
      string maxResults=context.GetInput("maxresults");
      if(!ErrorContext.fY(maxResults))
      {
        // The input is passed through BoolParser.ToInt and the result is turned back into text before
        // it is sent.
        queryParams.p("max-results",(""+BoolParser.ToInt(maxResults)));
      }

      string startIndex=context.GetInput("startindex");
      if(!ErrorContext.fY(startIndex))
      {
        // The description calls start-index 1-based: with maxresults 25, a startindex of 26 asks
        // for the second page.
        queryParams.p("start-index",(""+BoolParser.ToInt(startIndex)));
      }
      
      string startModifiedDate=context.GetInput("startmodifieddate");
      if(!ErrorContext.fY(startModifiedDate))
      {
        string formattedDate;
        // Any exception from FormatDate is replaced with a ContactGroupListException that quotes
        // the original input, so the caller sees the text they sent rather than the underlying
        // exception.
        try
        {
          formattedDate=FormatDate(startModifiedDate);
        }
        catch(Exception)
        {
          throw ApiErrorFactory.Create("ContactGroupListException","The date [{0}] cannot be parsed.",startModifiedDate);
        }
        queryParams.p("updated-min",formattedDate);
      }

      string endModifiedDate=context.GetInput("endmodifieddate");
      if(!ErrorContext.fY(endModifiedDate))
      {
        // The end date gets the same handling as the start date but is written to updated-max.
        string formattedDate;
        try
        {
          formattedDate=FormatDate(endModifiedDate);
        }
        catch(Exception)
        {
          throw ApiErrorFactory.Create("ContactGroupListException","The date [{0}] cannot be parsed.",endModifiedDate);
        }
        queryParams.p("updated-max",formattedDate);
      }

      string showDeleted=context.GetInput("showdeleted");
      if(!ErrorContext.fY(showDeleted))
      {
        // The value is normalized through BoolParser.IsTrue before it goes into the query.
        queryParams.p("showdeleted",(""+BoolParser.IsTrue(showDeleted)));
      }

      // append the query params to the feed url
      feedUrl=BuildQueryUrl(feedUrl,queryParams);

      // The GET carries no body; all filtering travels in the query string built from queryParams
      // above.
      response=SendRequestWithVersion(GoogleServiceBase.GetAction,null,authToken,feedUrl,"3.0");

      if(ErrorContext.fY(response))
        throw ApiErrorFactory.Create("ContactGroupListException","No results were returned.");

      // Reader is replaced by a new instance for this reply. The true flag passed to ParseFeed,
      // unlike GetContactGroup's false, matches a reply that is a feed of many groups with the
      // paging outputs declared below.
      Reader=new FeedCacheSettings();
      Reader.oc(true);
      Reader.ow("CacheContent=true");
      Reader.oT(response);

      // process the stream
      ParseFeed(context,ContactsFeedClient.KindGroup,true);
    }

    public   string DescribeOperation()
    {
        TextBuilder builder=new TextBuilder();
      builder.Append("<mirorel:info desc='Lists Google contact groups.'>");

      builder.Append(GoogleServiceBase.NamespaceDeclarationXml);

      builder.Append(GoogleServiceBase.AuthTokenInputXml);
      builder.Append(GoogleServiceBase.EmailInputXml);
      builder.Append(GoogleServiceBase.PasswordInputXml);
      // MaxResultsInputXml supplies the maxresults input read in Execute; the remaining inputs are
      // written inline.
      builder.Append(GoogleServiceBase.MaxResultsInputXml);
      builder.Append("<input  name=startindex                  desc='The 1-based index of the first result to be retrieved.' />");
      builder.Append("<input  name=extendedproperties          desc='Comma separated list of the extended properties to return. Use &apos;ALL&apos; to fetch all extended properties.'  def='ALL'/>");
      builder.Append("<input  name=startmodifieddate           desc='The lower bound on entry update dates.(yyyy-MM-dd)' />");
      builder.Append("<input  name=endmodifieddate             desc='The upper bound on entry update dates.(yyyy-MM-dd)' />");
      builder.Append("<input  name=showdeleted                 desc='Include deleted contact groups in the returned contacts feed'/>");

      builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);

      builder.Append("<output name=etag                        desc='Note, the quotation marks are part of the etag.' />");
      builder.Append("<output name=id                          desc='The id of the contact group.' />");
      builder.Append("<output name=updated                     desc='The last update time.' />");
      builder.Append("<output name=group                       desc='The title of the contact group.' />");
      builder.Append("<output name=systemgroup                 desc='Determines if this group is a system group.' />");
      builder.Append("<output name=selflink                    desc='The self link of the contact.' />");

      // Execute adds none of these paging outputs itself; only the parsing call can produce them.
      builder.Append("<output name=totalresults                desc='The total results returned by the query.' />");
      builder.Append("<output name=startindex                  desc='The index of the first result.' />");
      builder.Append("<output name=itemsperpage                desc='The items in one page.' />");
      builder.Append("<output name=nextindex                   desc='The next index to retrieve next page.' />");
      builder.Append("</mirorel:info>");
      string description=builder.ToString();
      return description;
    }
  }
}

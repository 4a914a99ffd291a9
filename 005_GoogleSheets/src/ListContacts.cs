/*
 * Lists contacts from either the default contacts feed or the feed for a named domain. Optional
 * inputs add paging, date, group, deleted-entry and full-text filters. Execute stores the auth
 * token, picks the feed address, collects the supplied filters into query parameters and appends
 * them with BuildQueryUrl. It sends a GET with version "3.0" and parses the reply from Reader as a
 * feed of contacts. DescribeOperation adds the shared per-contact outputs from
 * ContactsFeedClient.OutputSchema and the paging outputs.
 */
using System;

namespace GoogleSheets
{
  class ListContacts : ContactsFeedClient,IApiMethod
  {
    // members
    string authToken="";
    /// <summary>
    /// These are instance fields, so repeated Execute calls on the same instance overwrite the
    /// token and reply left by the previous call.
    /// </summary>
    string response="";

    public   void Execute(IRequestContext context)
    {
      string feedUrl;

      if(ErrorContext.s())
        ErrorContext.OU(context,null);

      // parse input
      agt=context;
      this.authToken=GetAuthToken(context,ContactsFeedClient.ContactsProjection);

      // Without a domain the default feed is used. A domain such as example.com is handed to
      // GetContactsFeedUrl, which builds the feed address for that domain; the input is read a
      // second time for that call.
      if(ErrorContext.fY(context.GetInput("domain")))
      {
        feedUrl=ContactsFeedClient.DefaultContactsFeedUrl;
      }
      else
      {
        feedUrl=ContactsFeedClient.GetContactsFeedUrl(context.GetInput("domain"));
      }

      ObjectMap queryParams=new ObjectMap();
      string maxResults=context.GetInput("maxresults");
      // Each filter is added only when its input is non-empty; paging values pass through
      // BoolParser.ToInt and are sent as text.
      if(!ErrorContext.fY(maxResults))
      {
        queryParams.p("max-results",(""+BoolParser.ToInt(maxResults)));
      }

      string startIndex=context.GetInput("startindex");
      if(!ErrorContext.fY(startIndex))
      {
        queryParams.p("start-index",(""+BoolParser.ToInt(startIndex)));
      }
      
      string startModifiedDate=context.GetInput("startmodifieddate");
      if(!ErrorContext.fY(startModifiedDate))
      {
        string formattedDate;
        try
        {
          formattedDate=FormatDate(startModifiedDate);
        }
        catch(Exception)
        {
          // Date failures here raise ContactListException rather than the
          // ContactGroupListException used by ListContactGroups, and the message quotes the text
          // as the caller sent it.
          throw ApiErrorFactory.Create("ContactListException","The date [{0}] cannot be parsed.",startModifiedDate);
        }
        queryParams.p("updated-min",formattedDate);
      }

      string endModifiedDate=context.GetInput("endmodifieddate");
      if(!ErrorContext.fY(endModifiedDate))
      {
        string formattedDate;
        try
        {
          formattedDate=FormatDate(endModifiedDate);
        }
        catch(Exception)
        {
          throw ApiErrorFactory.Create("ContactListException","The date [{0}] cannot be parsed.",endModifiedDate);
        }
        queryParams.p("updated-max",formattedDate);
      }

      // The group value is sent as given, with no lookup from a group title to an id.
      string group=context.GetInput("group");
      if(!ErrorContext.fY(group))
      {
        queryParams.p("group",group);
      }

      string showDeleted=context.GetInput("showdeleted");
      if(!ErrorContext.fY(showDeleted))
      {
        queryParams.p("showdeleted",(""+BoolParser.IsTrue(showDeleted)));
      }

      // The full-text query goes into q unchanged. All filters share one request, so giving both
      // group and query sends both the group and q parameters.
      string query=context.GetInput("query");
      if(!ErrorContext.fY(query))
      {
        queryParams.p("q",query);
      }

      // append the query params to the feed url
      feedUrl=BuildQueryUrl(feedUrl,queryParams);

      // The request uses the token stored in this.authToken and the address with every collected
      // parameter appended.
      response=SendRequestWithVersion(GoogleServiceBase.GetAction,null,this.authToken,feedUrl,"3.0");

      if(ErrorContext.fY(response))
        throw ApiErrorFactory.Create("ContactListException","No results were returned.");

      // The reply is loaded into a new Reader because ParseFeed takes no response argument. The
      // true flag treats it as a feed of contacts with paging values.
      Reader=new FeedCacheSettings();
      Reader.oc(true);
      Reader.ow("CacheContent=true");
      Reader.oT(response);

      // process the stream
      ParseFeed(context,ContactsFeedClient.KindContact,true);
    }

    public   string DescribeOperation()
    {
        TextBuilder builder=new TextBuilder();
      builder.Append("<mirorel:info desc='Lists Google contacts.'>");

      builder.Append(GoogleServiceBase.NamespaceDeclarationXml);

      builder.Append(GoogleServiceBase.AuthTokenInputXml);
      builder.Append(GoogleServiceBase.EmailInputXml);
      builder.Append(GoogleServiceBase.PasswordInputXml);
      builder.Append(GoogleServiceBase.MaxResultsInputXml);
      builder.Append("<input  name=startindex                  desc='The 1-based index of the first result to be retrieved.' />");
      builder.Append("<input  name=startmodifieddate           desc='The lower bound on entry update dates.(yyyy-MM-dd)' />");
      builder.Append("<input  name=endmodifieddate             desc='The upper bound on entry update dates.(yyyy-MM-dd)' />");
      builder.Append("<input  name=showdeleted                 desc='Include deleted contacts in the returned contacts feed'/>");
      builder.Append("<input  name=group                       desc='The group id constrains the results to only the contacts belonging to the group specified.' />");
      builder.Append("<input  name=query                       desc='Fulltext query on all contacts data fields.' />");
      builder.Append("<input  name=domain                      desc='If specified, determines whether or not to list domain contacts. Ex: example.com' />");

      builder.Append("<input name=userdefinedfields            desc='Comma separated list of the user defined fields to return. Use &apos;ALL&apos; to fetch all user defined fields.'  def='ALL' />");
      builder.Append("<input name=extendedproperties           desc='Comma separated list of the extended properties to return. Use &apos;ALL&apos; to fetch all extended properties.'  def='ALL' />");

      builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);

      // OutputSchema supplies the per-contact output declarations; the paging outputs after it
      // match those in ListContactGroups.
      builder.Append(ContactsFeedClient.OutputSchema);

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

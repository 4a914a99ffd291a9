/*
 * Fetches one contact group by its self link and writes its fields to the request outputs. Execute
 * gets an auth token and sends a GET with version "3.0" to the selflink input. It throws when
 * ErrorContext.fY flags the response, and otherwise loads the reply into Reader and hands it to
 * ParseFeed as a group. DescribeOperation lists the matching inputs and outputs.
 */
namespace GoogleSheets
{
  class GetContactGroup : ContactsFeedClient,IApiMethod
  {
    // members
    string authToken="";
    string response="";

    public   void Execute(IRequestContext context)
    {
      if(ErrorContext.s())
        ErrorContext.OU(context,null);

      // parse input
      agt=context;
      authToken=GetAuthToken(context,ContactsFeedClient.ContactsProjection);
     
      // The selflink input is used as the whole request address, with no query parameters
      // appended.
      string selfLink=context.GetInput("selflink");

      response=SendRequestWithVersion(GoogleServiceBase.GetAction,null,authToken,selfLink,"3.0");
      if(ErrorContext.fY(response))
        throw ApiErrorFactory.Create("ContactGroupGetException","No results were returned.");

      // ParseFeed is given no response argument, so the reply has to be in Reader before it runs.
      // Its false flag differs from the true used by ListContactGroups and ListContacts, since
      // this reply is a single group fetched by its link.
      Reader=new FeedCacheSettings();
      Reader.oc(true);
      Reader.ow("CacheContent=true");
      Reader.oT(response);

      // process the stream
      ParseFeed(context,ContactsFeedClient.KindGroup,false);
    }

    public   string DescribeOperation()
    {
        TextBuilder builder=new TextBuilder();
      builder.Append("<mirorel:info desc='Gets a Google contact group.'>");

      builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
      
      builder.Append(GoogleServiceBase.AuthTokenInputXml);
      builder.Append(GoogleServiceBase.EmailInputXml);
      
      builder.Append(GoogleServiceBase.PasswordInputXml);

      builder.Append("<input name=selflink                     desc='The self link of the contact group to get.'  req=true/>");
      builder.Append("<input name=extendedproperties           desc='Comma separated list of the extended properties to return. Use &apos;ALL&apos; to fetch all extended properties.'  def='ALL'/>");

      builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
      
      builder.Append("<output name=etag                        desc='Note, the quotation marks are part of the etag.' />");
      builder.Append("<output name=id                          desc='The id of the contact group.' />");
      builder.Append("<output name=updated                     desc='The last update time.' />");
      builder.Append("<output name=group                       desc='The title of the contact group.' />");
      builder.Append("<output name=systemgroup                 desc='Determines if this group is a system group.' />");
      builder.Append("<output name=selflink                    desc='The self link of the contact group.' />");
      builder.Append("<output name=editlink                    desc='The self link of the contact group.' />");
      
      builder.Append("</mirorel:info>");
      string description=builder.ToString();
      return description;
    }
  }
}

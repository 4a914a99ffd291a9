/*
 * Updates an existing contact group by reading it, changing it and writing it back. Execute GETs
 * the entry at the editlink input, loads it into Reader and builds a ContactGroup from its /entry
 * element with ParseGroup. It then applies the optional new title and extended properties. The
 * changed XML is sent with an update action, an If-Match header and version "3.0" to the edit link
 * read from the fetched group. That reply is reloaded into Reader so ParseFeed can emit the
 * updated fields after the success output. The read must come first, because the write reuses the
 * fetched group and its edit link.
 */
using System.Collections.Generic;

namespace GoogleSheets
{
  class UpdateContactGroup : ContactsFeedClient,IApiMethod
  {

    public   void Execute(IRequestContext context)
    {
      int index;
      string propertyName,propertyValue;
      ExtendedPropertyType propertyType;
      if(ErrorContext.s())
         ErrorContext.OU(context,null);

      // parse input
      agt=context;
      string authToken=GetAuthToken(context,ContactsFeedClient.ContactsProjection);
      
      string editLink=context.GetInput("editlink");

      string response=SendRequestWithVersion(GoogleServiceBase.GetAction,null,authToken,editLink,"3.0");
      // A fetch that ErrorContext.fY flags stops the operation here, before any header or change
      // is built.
      if(ErrorContext.fY(response))
        throw ApiErrorFactory.Create("ContactGroupUpdateException","The contact group specified cannot be found.");

      Reader=new FeedCacheSettings();
      Reader.oc(true);
      Reader.ow("CacheContent=true");
      Reader.oT(response);

      // ParseGroup receives only the context and a path, so Reader has to hold the fetched entry
      // first, which is why the reply is loaded just above.
      ContactGroup group=ParseGroup(context,"/entry");

      string etag=context.GetInput("etag");
      ObjectMap headers=new ObjectMap();
      // With an etag the update is conditional, and the service can refuse it if the group changed
      // after that etag was read. Without one, "*" matches any current version, so the write goes
      // ahead regardless.
      if(!ErrorContext.fY(etag))
      {
        headers.p("If-Match",etag);
      }//if
      else
      {
        headers.p("If-Match","*");
      }

      string groupName=context.GetInput("group");
      // Only a missing input keeps the fetched title; any other value, an empty string included,
      // replaces it.
      if(groupName!=null)
      {
        group.SetTitle(groupName);
      }

      // extended property name and values
      int nameCount=context.GetInputCount("extendedpropertyname");
      int valueCount=context.GetInputCount("extendedpropertyvalue");
      int typeCount=context.GetInputCount("extendedpropertytype");
      // The count rule matches CreateContactGroup: names and values must pair up, while types may
      // be fewer and default to KeyValuePair.
      if(nameCount!=valueCount)
        throw ApiErrorFactory.Create("ContactGroupUpdateException","The ExtendedPropertyName count must equal the ExtendPropertyValue count.");

      for(index=0;index<nameCount;++index)
      {
        propertyName=context.GetInput("extendedpropertyname",index);
        propertyValue=context.GetInput("extendedpropertyvalue",index);
        propertyType= ((index<typeCount) ? ExtendedPropertyType.Parse(context.GetInput("extendedpropertytype",index)) : ExtendedPropertyType.KeyValuePair);
        // Removing the name first keeps one entry per name, so a property that already exists on
        // the fetched group takes the new value. Properties not named in the request are left as
        // fetched.
        group.RemoveItem(propertyName);
        group.AddItem(propertyName,propertyValue,propertyType);
      }//for
      // end extended property names and values
      
      response=SendRequestWithHeadersVersion(GoogleServiceBase.UpdateAction,group.ToXml(),authToken,group.GetEditLink(),headers,"3.0");
      // The update reply is loaded into the same Reader after the call to Reader.qb(), rather than
      // into a new instance as after the first request.
      Reader.qb();
      Reader.oc(true);
      Reader.ow("CacheContent=true");
      Reader.oT(response);

      // success
      context.AddOutput("success","true");

      // process the stream
      ParseFeed(context,ContactsFeedClient.KindGroup,false);
    }

    public   string DescribeOperation()
    {
        TextBuilder builder=new TextBuilder();
      builder.Append("<mirorel:info desc='Updates a Google contact group.'>");

      builder.Append(GoogleServiceBase.NamespaceDeclarationXml);

      builder.Append(GoogleServiceBase.AuthTokenInputXml);
      builder.Append(GoogleServiceBase.EmailInputXml);
      builder.Append(GoogleServiceBase.PasswordInputXml);
      
      // editlink is the only required input. The GET above uses it, while the update is sent to
      // the edit link taken from the fetched group.
      builder.Append("<input name=editlink                     desc='The editlink of the contact you want to update.' req=true />");
      builder.Append("<input name=group                        desc='The name of the contact group.' />");
      builder.Append("<input name=etag                         desc='Sets this tag to avoid overwriting other ones"+
              "\' modifications of the contact. Use the ContactGet operation to get the ETag of the contact.' />");

      builder.Append("<input name=extendedpropertytype"+
              "#        desc='The type of the extended property to associate with the group.'  values='KEYVALUEPAIR, XMLBLOB'  def='KEYVALUEPAIR' />");
      builder.Append("<input name=extendedpropertyname"+
              "#        desc='The name of the extended property to associate with the group. "+
              "Each group may have at most ten (10) extended properties associated.' />");
      builder.Append("<input name=extendedpropertyvalue#       desc='The value of the extended property to associate with the group. "+
              "Each group may have at most ten (10) extended properties associated.' />");

      builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
      
      builder.Append("<output name=success                     desc='True if the contact is updated successfully.' />");
      builder.Append("<output name=etag                        desc='Note, the quotation marks are part of the etag.' />");
      builder.Append("<output name=id                          desc='The id of the contact group.' />");
      builder.Append("<output name=updated                     desc='The last update time.' />");
      builder.Append("<output name=group                       desc='The title of the contact group.' />");
      builder.Append("<output name=systemgroup                 desc='Determines if this group is a system group.' />");
      builder.Append("<output name=selflink                    desc='The self link of the contact group.' />");
      builder.Append("<output name=editlink                    desc='The edit link of the contact group.' />");
      builder.Append("</mirorel:info>");
      string description=builder.ToString();
      return description;
    }
  }
}

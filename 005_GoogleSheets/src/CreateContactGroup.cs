/*
 * Creates a contact group from the request. It requires a group name and collects optional
 * extended properties from three parallel indexed inputs. It then posts the group's XML to the
 * default groups feed with an auth token and version "3.0". The reply is loaded into Reader, and
 * the href attributes of the entry's self and edit links are read from it into the selflink and
 * editlink outputs. DescribeOperation returns the matching inputs and outputs as one markup
 * string.
 */
using System;
using System.Collections.Generic;

namespace GoogleSheets
{
  class CreateContactGroup : ContactsFeedClient,IApiMethod
  {
    public   void Execute(IRequestContext context)
    {
      int nameCount,valueCount,typeCount,index;
      string propertyName,propertyValue;
      ExtendedPropertyType propertyType;
      string authToken,response,selfLinkPath,editLinkPath;
      string[] linkValue;
      if(ErrorContext.s())
         ErrorContext.OU(context,null);

      // parse input
      agt=context;
      string groupName=context.GetInput("group");
      // A null name and an empty string are both rejected before any request is made.
      if(groupName==null  ||  groupName.Equals(""))
        throw ApiErrorFactory.Create("ContactGroupCreate","The name of the group must be specified.");

      ContactGroup group=new ContactGroup();
      group.SetTitle(groupName);

      // extended property name and values
      nameCount=context.GetInputCount("extendedpropertyname");
      valueCount=context.GetInputCount("extendedpropertyvalue");
      typeCount=context.GetInputCount("extendedpropertytype");
      // Types are optional, but every name needs a value at the same index; two names with one
      // value fail here, before the loop reads the missing value.
      if(nameCount!=valueCount)
        throw ApiErrorFactory.Create("ContactGroupCreate","The ExtendedPropertyName count must equal the ExtendPropertyValue count.");

      for(index=0;index<nameCount;++index)
      {
        propertyName=context.GetInput("extendedpropertyname",index);
        propertyValue=context.GetInput("extendedpropertyvalue",index);
        // Missing types default to KeyValuePair. With 3 names, 3 values and 1 type, index 0 is
        // parsed from the input and indexes 1 and 2 use KeyValuePair; types beyond the name count
        // are never read.
        propertyType= ((index<typeCount) ? ExtendedPropertyType.Parse(context.GetInput("extendedpropertytype",index)) : ExtendedPropertyType.KeyValuePair);
        group.AddItem(propertyName,propertyValue,propertyType);
      }//for

      authToken=GetAuthToken(context,ContactsFeedClient.ContactsProjection);
      
      // The XML is built only after the loop, so it carries every property added above.
      response=SendRequestWithVersion(GoogleServiceBase.InsertAction,group.ToXml(),authToken,ContactsFeedClient.DefaultGroupsFeedUrl,"3.0");
      Reader=new FeedCacheSettings();
      Reader.oc(true);
      Reader.ow("CacheContent=true");
      Reader.oT(response);

      // success
      context.AddOutput("success","true");

      // set the links into the output column
      selfLinkPath="/entry/link[@rel=\"self\"]";
      editLinkPath="/entry/link[@rel=\"edit\"]";
      // The one-element array receives the value from TryReadFirstValue; the same array is passed
      // for both links, and each value goes to the output before the array is passed again.
      linkValue=new string[1];
      TryReadFirstValue(selfLinkPath,"href",linkValue);
      context.AddOutput("selflink",linkValue[0]);
      TryReadFirstValue(editLinkPath,"href",linkValue);
      context.AddOutput("editlink",linkValue[0]);

      j();
    }

    public   string DescribeOperation()
    {
        TextBuilder builder=new TextBuilder();
      builder.Append("<mirorel:info desc='Creates a Google contact group.'>");

      builder.Append(GoogleServiceBase.NamespaceDeclarationXml);

      builder.Append(GoogleServiceBase.AuthTokenInputXml);
      builder.Append(GoogleServiceBase.EmailInputXml);
      builder.Append(GoogleServiceBase.PasswordInputXml);

      builder.Append("<input name=group                  desc='The name of the group.'  req=true/>");
      builder.Append("<input name=extendedpropertytype"+
              "#  desc='The type of the extended property to associate with the group.'  values='KEYVALUEPAIR, XMLBLOB'  def='KEYVALUEPAIR' />");
      builder.Append("<input name=extendedpropertyname#  desc='The name of the extended property to associate with the group. "+
              "Each group may have at most ten (10) extended properties associated.' />");
      builder.Append("<input name=extendedpropertyvalue#"+
              " desc='The value of the extended property to associate with the group. "+
              "Each group may have at most ten (10) extended properties associated.' />");

      builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);

      builder.Append("<output name=success               desc='True if the contact is created successfully.' />");
      builder.Append("<output name=selflink              desc='The selflink of the contact.'/>");
      builder.Append("<output name=editlink              desc='The editlink of the contact.'/>");
      
      builder.Append("</mirorel:info>");
      string description=builder.ToString();
      return description;
    }
  }
}

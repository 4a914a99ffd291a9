/*
 * Execute passes the whole request to the inherited UpdateContact method, and DescribeOperation
 * declares a required editlink, an optional etag and a single success output.
 */
namespace GoogleSheets
{
  class DeleteContactGroup : ContactsFeedClient,IApiMethod
  {
    public   void Execute(IRequestContext context)
    {
      if(ErrorContext.s())
        ErrorContext.OU(context,null);

      // No inputs are read in this class, so any handling of editlink or etag takes place inside
      // UpdateContact.
      UpdateContact(context);
    }

    public   string DescribeOperation()
    {
        TextBuilder builder=new TextBuilder();
      builder.Append("<mirorel:info desc='Deletes a Google contact group.'>");

      builder.Append(GoogleServiceBase.NamespaceDeclarationXml);

      builder.Append(GoogleServiceBase.AuthTokenInputXml);
      builder.Append(GoogleServiceBase.EmailInputXml);
      builder.Append(GoogleServiceBase.PasswordInputXml);

      builder.Append("<input  name=editlink              desc='The editlink of the contact/contact group.'   req='true'/>");
      builder.Append("<input  name=etag                  desc='Before deleting the item checks if the item has been changed.' />");

      builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);

      builder.Append("<output name=success               desc='True if the contact group is deleted.' />");

      builder.Append("</mirorel:info>");
      string description=builder.ToString();
      return description;
    }
  }
}

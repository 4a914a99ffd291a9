namespace GoogleSheets
{
  /// <summary>
  /// Deletion is carried out by UpdateContact on the "editlink" input; the optional "etag" input is
  /// described as a change check before deleting.
  /// </summary>
  class DeleteContactGroup : ContactsFeedClient,IApiMethod
  {
    public   void Execute(IRequestContext context)
    {
      if(ErrorContext.s())
        ErrorContext.OU(context,null);

      UpdateContact(context);
    }

    public   string DescribeOperation()
    {
        TextBuilder builder=new TextBuilder();
      builder.bH("<mirorel:info desc='Deletes a Google contact group.'>");

      builder.bH(GoogleServiceBase.NamespaceDeclarationXml);

      builder.bH(GoogleServiceBase.AuthTokenInputXml);
      builder.bH(GoogleServiceBase.EmailInputXml);
      builder.bH(GoogleServiceBase.PasswordInputXml);

      builder.bH("<input  name=editlink              desc='The editlink of the contact/contact group.'   req='true'/>");
      builder.bH("<input  name=etag                  desc='Before deleting the item checks if the item has been changed.' />");

      builder.bH(GoogleServiceBase.ProxyAndFirewallInputXml);

      builder.bH("<output name=success               desc='True if the contact group is deleted.' />");

      builder.bH("</mirorel:info>");
      string description=builder.ToString();
      return description;
    }
  }
}

/*
 * Deletes a single task list, chosen by the required id input, through the Tasks service. Execute
 * checks the input, appends it to the lists URL and sends a delete request without a body, then
 * returns. Any ApiException goes either to ParameterMissingException or to ThrowApiError. Describe
 * builds the XML description of the accepted inputs and the declared output.
 */
using System;

namespace GoogleSheets
{
   /// <summary>
   /// Delete a task list in a Google account.
   /// </summary>
   internal class DeleteTaskListCommand : TasksApiBase, IApiMethod
   {
      public void Execute(IRequestContext context)
      {
         if (ErrorContext.s())
            ErrorContext.OU(context, null);
         
         // The context goes into the inherited field agt before GetAuthToken and SendRequest run,
         // so base-class code that reads agt during those calls sees this request.
         agt = context;
         
         String authToken = GetAuthToken(context, TasksApiBase.ServiceId);
         String url = TasksApiBase.TasksBaseUrl + "users/@me/lists/";
         String id = context.GetInput("id");

         // Input validation.
         if (ErrorContext.fY(id))
            throw new ParameterMissingException("The 'id' parameter must be specified.");
         
         // With id "abc" the request goes to TasksBaseUrl followed by "users/@me/lists/abc".
         url += id;

         String response = "";
         try {
            response = base.SendRequest(GoogleServiceBase.DeleteAction, null, authToken, url);
         }
         catch (ApiException ex) {
            if (!ErrorContext.fY(response)) {
               throw new ParameterMissingException(response);
            }

            ThrowApiError(ex);
         }
      }

      public String Describe()
      {
         TextBuilder builder = new TextBuilder();

         builder.Append("<mirorel:info desc='Delete a task list in a Google account.'>");
         builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
         builder.Append(GoogleServiceBase.AuthTokenInputXml);
         builder.Append(GoogleServiceBase.EmailInputXml);
         builder.Append(GoogleServiceBase.PasswordInputXml);
         builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
         builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
         builder.Append(GoogleServiceBase.ApiKeyInputXml);
         builder.Append("<input name=id              desc='The task list identifier.' required='true'/>");
         builder.Append("<output name=success        desc='Delete task list success or not.'/>");
         builder.Append("</mirorel:info>");
         
         String description = builder.ToString();
         return description;
      }
    }
}

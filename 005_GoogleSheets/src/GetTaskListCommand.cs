/*
 * Fetches one task list by its required id and returns each of its fields as an output. Execute
 * builds the URL the same way as the delete command and sends a get request. It then loads the
 * response text into a new JsonReader at "/json/" and copies every entry there into context
 * outputs, keeping the title for the log line. Describe lists the inputs and the fields expected
 * back.
 */
using System;

namespace GoogleSheets
{
   /// <summary>
   /// Get a task list in a Google account.
   /// </summary>
   internal class GetTaskListCommand : TasksApiBase, IApiMethod
   {
      public void Execute(IRequestContext context)
      {
         if (ErrorContext.s())
            ErrorContext.OU(context, null);
         
         // Set before GetAuthToken and SendRequest, so inherited code that reads agt during those
         // calls works on this request.
         agt = context;
         
         String authToken = GetAuthToken(context, TasksApiBase.ServiceId);
         String url = TasksApiBase.TasksBaseUrl + "users/@me/lists/";
         String id = context.GetInput("id");

         // Input validation.
         if (ErrorContext.fY(id))
            throw new ParameterMissingException("The 'id' parameter must be specified.");
         
         url += id;

         // The initial value keeps response definitely assigned where the catch block reads it.
         String response = "";
         try {
            response = base.SendRequest(GoogleServiceBase.GetAction, null, authToken, url);
         }
         catch (ApiException ex) {
            if (!ErrorContext.fY(response)) {
               throw new ParameterMissingException(response);
            }

            ThrowApiError(ex);
         }

         // A fresh reader is created on every call and stored in the inherited JsonReader member,
         // replacing any earlier one on this instance.
         this.JsonReader = new JsonReader();
         this.JsonReader.m(true);
         this.JsonReader.F("CacheContent=true");
         this.JsonReader.F("ReturnRawString=false"); 
         this.JsonReader.m(response);
         this.JsonReader.J("/json/");
         int count = this.JsonReader.k();
         
         String title = "";
         // Index i runs from 0 to count - 1. Each entry's value from h(i) becomes an output named
         // by g(i), so output names follow the keys the response itself uses.
         for (int i = 0; i < count; i++) {
            String value = this.JsonReader.h(i);
            context.AddOutput(this.JsonReader.g(i), value);

            // Equals is case-sensitive, so only an entry named exactly "title" is picked up. With
            // no such entry, title stays "" and the log reads "Get List ".
            if (this.JsonReader.g(i).Equals("title")) {
               title = value;
            }
         }

         context.Log("Get List " + title, null);
      }

      public String Describe()
      {
         TextBuilder builder = new TextBuilder();

         builder.Append("<mirorel:info desc='Get a task list in a Google account.'>");
         builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
         builder.Append(GoogleServiceBase.AuthTokenInputXml);
         builder.Append(GoogleServiceBase.EmailInputXml);
         builder.Append(GoogleServiceBase.PasswordInputXml);
         builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
         builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
         builder.Append(GoogleServiceBase.ApiKeyInputXml);
         builder.Append("<input name=id              desc='The task list identifier.' required='true'/>");
         builder.Append("<output name=kind           desc='The type of the resource.'/>");
         builder.Append("<output name=id             desc='The task list identifier.'/>");
         builder.Append("<output name=title          desc='The title of the task list.'/>");
         builder.Append("<output name=updated        desc='The last modification time of the task list.'/>");
         builder.Append("<output name=selflink       desc='The URL pointing to this task list. Used to retrieve, update, or delete this task list.'/>");
         builder.Append("<output name=etag           desc='The ETag of the resource.'/>");
         builder.Append("</mirorel:info>");
         
         String description = builder.ToString();
         return description;
      }
    }
}

/*
 * Updates a task list's title: the required id picks the list, and the optional title input is
 * sent as its new value. Execute builds a body with the title, when present, and the id,
 * serializes it and sends it with the update action to the same lists URL that the get and delete
 * commands use. The fields returned are copied into outputs, and the title read back is logged.
 */
using System;

namespace GoogleSheets
{
   /// <summary>
   /// Update a task list in a Google account.
   /// </summary>
   internal class UpdateTaskListCommand : TasksApiBase, IApiMethod
   {
      public void Execute(IRequestContext context)
      {
         if (ErrorContext.s())
            ErrorContext.OU(context, null);
         
         agt = context;
         
         String authToken = GetAuthToken(context, TasksApiBase.ServiceId);
         String url = TasksApiBase.TasksBaseUrl + "users/@me/lists/";
         String id = context.GetInput("id");

         // Input validation.
         if (ErrorContext.fY(id))
            throw new ParameterMissingException("The 'id' parameter must be specified.");
         
         // With id "abc" the target is TasksBaseUrl + "users/@me/lists/abc".
         url += id;
         String title = context.GetInput("title");
         ObjectMap body = new ObjectMap();
         // The title is checked against null, not with ErrorContext.fY, so an empty-string input
         // is still sent. Only a null input leaves it out of the body.
         if (title != null) {
            body.p((object)"title", (object)title);
         }
         
         // The id goes into the body as well as the URL. With no title input, the body carries
         // only the id.
         body.p((object)"id", (object)id);
         String json = SerializeJson(body);
         
         String response = "";
         try {
            // Sent through SendRequestWithBody with TasksApiBase.JsonMediaType, as in the task
            // update command.
            response = SendRequestWithBody(GoogleServiceBase.UpdateAction, json, authToken, url, null, null, TasksApiBase.JsonMediaType);
         }
         catch (ApiException ex) {
            if (!ErrorContext.fY(response)) {
               throw new ParameterMissingException(response);
            }

            ThrowApiError(ex);
         }

         this.JsonReader = new JsonReader();
         this.JsonReader.m(true);
         this.JsonReader.F("CacheContent=true");
         this.JsonReader.F("ReturnRawString=false"); 
         this.JsonReader.m(response);
         this.JsonReader.J("/json/");
         int count = this.JsonReader.k();
         
         // The input title is dropped here so the log reports the title read back from the
         // response. If no entry is named exactly "title", the log reads "Update List ".
         title = "";
         for (int i = 0; i < count; i++) {
            String value = this.JsonReader.h(i);
            context.AddOutput(this.JsonReader.g(i), value);

            if (this.JsonReader.g(i).Equals("title")) {
               title = value;
            }
         }
         
         context.Log("Update List " + title, null);
      }

      public String Describe()
      {
         TextBuilder builder = new TextBuilder();

         builder.Append("<mirorel:info desc='Update a task list in a Google account.'>");
         builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
         builder.Append(GoogleServiceBase.AuthTokenInputXml);
         builder.Append(GoogleServiceBase.EmailInputXml);
         builder.Append(GoogleServiceBase.PasswordInputXml);
         builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
         builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
         builder.Append(GoogleServiceBase.ApiKeyInputXml);
         builder.Append("<input name=id              desc='The task list identifier.' required='true'/>");
         builder.Append("<input name=title           desc='The task list title.' required='true'/>");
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

/*
 * Creates a new task list whose title comes from the required title input and returns the created
 * list's fields as outputs. Execute wraps the title in an ObjectMap, serializes it with
 * SerializeJson, and sends it with the insert action to the lists URL, which carries no id. The
 * response is read through a new JsonReader at "/json/", and each entry there is added as an
 * output.
 */
using System;

namespace GoogleSheets
{
   /// <summary>
   /// Insert a task list in a Google account.
   /// </summary>
   internal class InsertTaskListCommand : TasksApiBase, IApiMethod
   {
      public void Execute(IRequestContext context)
      {
         if (ErrorContext.s())
            ErrorContext.OU(context, null);
         
         agt = context;
         
         String authToken = GetAuthToken(context, TasksApiBase.ServiceId);
         String url = TasksApiBase.TasksBaseUrl + "users/@me/lists/";
         String title = context.GetInput("title");

         // Input validation.
         if (ErrorContext.fY(title))
            throw new ParameterMissingException("The 'title' parameter must be specified.");
         
         // The body holds only the title key: for title "Groceries" the map has the single pair
         // title → "Groceries".
         ObjectMap body = new ObjectMap();
         body.p((object)"title", (object)title);
         
         String json = SerializeJson(body);

         String response = "";
         try {
            // Unlike the get and delete commands, this call goes through SendRequestWithBody with
            // the serialized map and TasksApiBase.JsonMediaType. The two null arguments are passed
            // unset.
            response = SendRequestWithBody(GoogleServiceBase.InsertAction, json, authToken, url, null, null, TasksApiBase.JsonMediaType);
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
         
         // Every entry under "/json/" from index 0 to count - 1 becomes an output named g(i), so
         // callers see the fields the service sent back.
         for (int i = 0; i < count; i++) {
            String value = this.JsonReader.h(i);
            context.AddOutput(this.JsonReader.g(i), value);
         }
         
         // The log uses the input title, not a value read from the response.
         context.Log("Insert List " + title, null);
      }

      public String Describe()
      {
         TextBuilder builder = new TextBuilder();

         builder.Append("<mirorel:info desc='Insert a task list in a Google account.'>");
         builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
         builder.Append(GoogleServiceBase.AuthTokenInputXml);
         builder.Append(GoogleServiceBase.EmailInputXml);
         builder.Append(GoogleServiceBase.PasswordInputXml);
         builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
         builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
         builder.Append(GoogleServiceBase.ApiKeyInputXml);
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

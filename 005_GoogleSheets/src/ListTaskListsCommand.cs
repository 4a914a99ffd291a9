/*
 * Lists the account's task lists one page at a time. Execute optionally adds maxResults and
 * pageToken to the query and sends a get request. It reads nextPageToken once, then walks the
 * items array and emits every field of each list as outputs, followed by the page token. The
 * returned nextpagetoken can be passed back as the pagetoken input to get the following page.
 */
using System;

namespace GoogleSheets
{
   /// <summary>
   /// List all task lists in a Google account.
   /// </summary>
   internal class ListTaskListsCommand : TasksApiBase, IApiMethod
   {
      public void Execute(IRequestContext context)
      {
         if (ErrorContext.s())
            ErrorContext.OU(context, null);
         
         agt = context;
         
         String authToken = GetAuthToken(context, TasksApiBase.ServiceId);
         // There is no trailing slash here, because query parameters are appended directly to this
         // path.
         String url = TasksApiBase.TasksBaseUrl + "users/@me/lists";
         
         String maxResults = context.GetInput("maxresults");
         String pageToken = context.GetInput("pagetoken");
         
         if (!ErrorContext.fY(maxResults)) {
            url = url + "?maxResults=" + maxResults;
         }
         
         if (!ErrorContext.fY(pageToken)) {
            // The separator depends on whether maxResults was already added. With maxresults "10"
            // and pagetoken "T" the query is "?maxResults=10&pageToken=T"; without maxresults it
            // is "?pageToken=T".
            url = url + ((url.IndexOf("?") > 0) ? "&" : "?") + "pageToken=" + pageToken;
         }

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

         this.JsonReader = new JsonReader();
         this.JsonReader.m(true);
         this.JsonReader.F("CacheContent=true");
         this.JsonReader.F("ReturnRawString=false"); 
         this.JsonReader.m(response);

         // Extract the nextPageToken.
         String nextPageToken = base.ReadString("/json/nextPageToken/");

         // nextPageToken was read above by its own path from the response root, before this step
         // into items, and it is reused for every item below.
         this.JsonReader.J("/json/items");
         int count = this.JsonReader.k();
         
         // Items are addressed 1-based, as "[1]" through "[count]", while the fields inside each
         // item are indexed from 0.
         for (int i = 1; i <= count; i++) {
            this.JsonReader.J("/json/items/[" + i + "]");
            for (int j = 0; j < this.JsonReader.k(); j++) {
               String value = this.JsonReader.h(j);
               context.AddOutput(this.JsonReader.g(j), value);
            }

            // nextpagetoken is added once per item, after that item's fields. When items is empty
            // the loop body never runs, and no nextpagetoken output is produced.
            context.AddOutput("nextpagetoken", nextPageToken);
            context.Log("List " + i, null);
            this.JsonReader.J("/json/items/[" + i + "]");
         }
      }

      public String Describe()
      {
         TextBuilder builder = new TextBuilder();

         builder.Append("<mirorel:info desc='List all task lists in a Google account.'>");
         builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
         builder.Append(GoogleServiceBase.AuthTokenInputXml);
         builder.Append(GoogleServiceBase.EmailInputXml);
         builder.Append(GoogleServiceBase.PasswordInputXml);
         builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
         builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
         builder.Append(GoogleServiceBase.ApiKeyInputXml);
         builder.Append("<input name=maxresults      desc='The maximum number of elements to return with this request.'/>");
         builder.Append("<input name=pagetoken       desc='Token specifying the result page to return.'/>");
         builder.Append("<output name=kind           desc='The type of the resource.'/>");
         builder.Append("<output name=id             desc='The task list identifier.'/>");
         builder.Append("<output name=title          desc='The title of the task list.'/>");
         builder.Append("<output name=updated        desc='The last modification time of the task list.'/>");
         builder.Append("<output name=selflink       desc='The URL pointing to this task list. Used to retrieve, update, or delete this task list.'/>");
         builder.Append("<output name=nextpagetoken  desc='The token that can be used to request the next page of this result.'/>");
         builder.Append("</mirorel:info>");
         
         String description = builder.ToString();
         return description;
      }
    }
}

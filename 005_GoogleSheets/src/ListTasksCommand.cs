/*
 * Lists the tasks of one task list, chosen by the required tasklistid input, with optional paging
 * and filters. Execute builds a query string from three show flags that are always sent and seven
 * optional parameters that are sent only when given. It then sends a get request and walks the
 * items array the same way the task-list listing does, emitting every field of each task plus the
 * page token. Describe documents the filters and the task fields expected back.
 */
using System;

namespace GoogleSheets
{
   /// <summary>
   /// List all tasks in a Google account.
   /// </summary>
   internal class ListTasksCommand : TasksApiBase, IApiMethod
   {
      public void Execute(IRequestContext context)
      {
         if (ErrorContext.s())
            ErrorContext.OU(context, null);
         
         agt = context;
         
         String authToken = GetAuthToken(context, TasksApiBase.ServiceId);
         // Tasks sit under "lists/{tasklistid}/tasks" rather than under the "users/@me/lists" path
         // that the list commands use.
         String url = TasksApiBase.TasksBaseUrl + "lists/";
         String taskListId = context.GetInput("tasklistid");

         // Input validation.
         if (ErrorContext.fY(taskListId))
            throw new ParameterMissingException("The 'tasklistid' parameter must be specified.");
         
         // For tasklistid "L1" the path becomes TasksBaseUrl + "lists/L1/tasks" before the query
         // string is added.
         url = url + taskListId + "/tasks";
         
         String maxResults = context.GetInput("maxresults");
         String pageToken = context.GetInput("pagetoken");
         String completedMax = context.GetInput("completedmax");
         String completedMin = context.GetInput("completedmin");
         String dueMax = context.GetInput("duemax");
         String dueMin = context.GetInput("duemin");
         String updatedMin = context.GetInput("updatedmin");
         // The second arguments given to ToBool match the defaults Describe states: true for
         // showcompleted, false for showdeleted and showhidden.
         bool showCompleted = ErrorContext.ToBool(context.GetInput("showcompleted"), true);
         bool showDeleted = ErrorContext.ToBool(context.GetInput("showdeleted"), false);
         bool showHidden = ErrorContext.ToBool(context.GetInput("showhidden"), false);
         // showCompleted always opens the query with "?", so every later parameter, fixed or
         // optional, can be joined with "&" without checking what came before it.
         url = url + "?showCompleted=" + ErrorContext.fx(showCompleted);
         url = url + "&showDeleted=" + ErrorContext.fx(showDeleted);
         url = url + "&showHidden=" + ErrorContext.fx(showHidden);
         
         // The optional parameters follow in a fixed order. Each is appended, with its value as
         // read, only when ErrorContext.fY returns false for it. For maxresults "20" and pagetoken
         // "T", the query ends "&maxResults=20&pageToken=T".
         if (!ErrorContext.fY(maxResults)) {
            url = url + "&maxResults=" + maxResults;
         }
         
         if (!ErrorContext.fY(pageToken)) {
            // The query names are camel-cased even though the context inputs are all lower case,
            // so pagetoken is sent as pageToken.
            url = url + "&pageToken=" + pageToken;
         }
         
         if (!ErrorContext.fY(completedMax)) {
            url = url + "&completedMax=" + completedMax;
         }
         
         if (!ErrorContext.fY(completedMin)) {
            url = url + "&completedMin=" + completedMin;
         }
         
         if (!ErrorContext.fY(dueMax)) {
            url = url + "&dueMax=" + dueMax;
         }
         
         if (!ErrorContext.fY(dueMin)) {
            url = url + "&dueMin=" + dueMin;
         }
         
         if (!ErrorContext.fY(updatedMin)) {
            url = url + "&updatedMin=" + updatedMin;
         }

         // The initial value keeps response definitely assigned for the catch block that reads it.
         String response = "";
         try {
            // The filters travel only in the URL; the get request carries no body.
            response = base.SendRequest(GoogleServiceBase.GetAction, null, authToken, url);
         }
         catch (ApiException ex) {
            if (!ErrorContext.fY(response)) {
               throw new ParameterMissingException(response);
            }

            ThrowApiError(ex);
         }

         // Each call builds a new reader, so nothing from an earlier Execute on this instance
         // carries into this parse.
         this.JsonReader = new JsonReader();
         this.JsonReader.m(true);
         this.JsonReader.F("CacheContent=true");
         this.JsonReader.F("ReturnRawString=false"); 
         this.JsonReader.m(response);

         // Extract the nextPageToken.
         String nextPageToken = base.ReadString("/json/nextPageToken/");

         // The page token above was read by its own path from the response root; the paths from
         // here on all go into items.
         this.JsonReader.J("/json/items");
         int count = this.JsonReader.k();
         
         // Items are taken 1-based, as "[1]" through "[count]", while the inner loop over each
         // task's fields is 0-based. With two items, the log receives "Task 1" and then "Task 2".
         for (int i = 1; i <= count; i++) {
            this.JsonReader.J("/json/items/[" + i + "]");
            for (int j = 0; j < this.JsonReader.k(); j++) {
               String value = this.JsonReader.h(j);
               context.AddOutput(this.JsonReader.g(j), value);
            }

            // One nextpagetoken output follows each task's fields, so with three tasks it appears
            // three times. An empty items array produces none.
            context.AddOutput("nextpagetoken", nextPageToken);
            context.Log("Task " + i, null);
            this.JsonReader.J("/json/items/[" + i + "]");
         }
      }

      public String Describe()
      {
         TextBuilder builder = new TextBuilder();

         builder.Append("<mirorel:info desc='List all tasks in a Google account.'>");
         builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
         builder.Append(GoogleServiceBase.AuthTokenInputXml);
         builder.Append(GoogleServiceBase.EmailInputXml);
         builder.Append(GoogleServiceBase.PasswordInputXml);
         builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
         builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
         builder.Append(GoogleServiceBase.ApiKeyInputXml);
         builder.Append("<input name=tasklistid      desc='The task list identifier.' required='true'/>");
         builder.Append("<input name=maxresults      desc='The maximum number of elements to return with this request.'/>");
         builder.Append("<input name=pagetoken       desc='Token specifying the result page to return.'/>");
         builder.Append("<input name=completedmax    desc='Upper bound for a task's completion date (as a RFC 3339 timestamp) to filter by. For instance: 2010-10-15T11:03:47.681Z'/>");
         builder.Append("<input name=completedmin    desc='Lower bound for a task's completion date (as a RFC 3339 timestamp) to filter by. For instance: 2010-10-15T11:03:47.681Z'/>");
         builder.Append("<input name=dueMax          desc='Upper bound for a task's due date (as a RFC 3339 timestamp) to filter by. For instance: 2010-10-15T11:03:47.681Z'/>");
         builder.Append("<input name=dueMin          desc='Lower bound for a task's due date (as a RFC 3339 timestamp) to filter by. For instance: 2010-10-15T11:03:47.681Z'/>");
         builder.Append("<input name=showcompleted   desc='Flag indicating whether completed tasks are returned in the result. Optional. The default is True.' />");
         builder.Append("<input name=showdeleted     desc='Flag indicating whether deleted tasks are returned in the result. Optional. The default is False.' />");
         builder.Append("<input name=showhidden      desc='Flag indicating whether hidden tasks are returned in the result. Optional. The default is False.' />");
         builder.Append("<input name=updatedmin      desc='Lower bound for a task's last modification time (as a RFC 3339 timestamp) to filter by. For instance: 2010-10-15T11:03:47.681Z'/>");
         builder.Append("<output name=kind           desc='The type of the resource.'/>");
         builder.Append("<output name=id             desc='The task identifier.'/>");
         builder.Append("<output name=etag           desc='The ETag of the resource.'/>");
         builder.Append("<output name=title          desc='The title of the task.'/>");
         builder.Append("<output name=updated        desc='The last modification time of the task.'/>");
         builder.Append("<output name=selflink       desc='The URL pointing to this task. Used to retrieve, update, or delete this task.'/>");
         builder.Append("<output name=parent         desc='The parent task identifier. This field is omitted if it is a top-level task. This field is read-only.'/>");
         builder.Append("<output name=position       desc='String indicating the position of the task among its sibling tasks under the same parent task or at the top level.'/>");
         builder.Append("<output name=notes          desc='Notes describing the task.'/>");
         builder.Append("<output name=status         desc='Status of the task. This is either needsAction or completed.'/>");
         builder.Append("<output name=due            desc='Due date of the task (as an RFC 3339 timestamp).'/>");
         builder.Append("<output name=completed      desc='Completion date of the task (as an RFC 3339 timestamp).'/>");
         builder.Append("<output name=deleted        desc='Flag indicating whether the task has been deleted. The default is False.'/>");
         builder.Append("<output name=hidden         desc='Flag indicating whether the task is hidden.'/>");
         builder.Append("<output name=nextpagetoken  desc='The token that can be used to request the next page of this result.'/>");
         builder.Append("</mirorel:info>");
         
         String description = builder.ToString();
         return description;
      }
    }
}

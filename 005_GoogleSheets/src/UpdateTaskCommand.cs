/*
 * Updates one task, named by the required tasklistid and taskid inputs, and sends only the fields
 * the caller supplied. Execute gathers title, notes, due and status into an ObjectMap, adds the
 * task id, serializes the map with SerializeJson and sends it with the update action. The response
 * is then copied field by field into outputs. The logged title is the one read back from the
 * response, not the input.
 */
using System;

namespace GoogleSheets
{
   /// <summary>
   /// Update a task in a Google account.
   /// </summary>
   internal class UpdateTaskCommand : TasksApiBase, IApiMethod
   {
      public void Execute(IRequestContext context)
      {
         if (ErrorContext.s())
            ErrorContext.OU(context, null);
         
         agt = context;
         
         String authToken = GetAuthToken(context, TasksApiBase.ServiceId);
         String url = TasksApiBase.TasksBaseUrl + "lists/";

         String taskListId = context.GetInput("tasklistid");
         String taskId = context.GetInput("taskid");

         // Input validation.
         if (ErrorContext.fY(taskListId) || ErrorContext.fY(taskId))
            throw new ParameterMissingException("The 'tasklistid' and 'taskid' parameter must be specified.");
         
         // For tasklistid "L1" and taskid "T9" the target is TasksBaseUrl + "lists/L1/tasks/T9".
         // This line is reached only when both values passed the check above, and missing either
         // one raises the same message.
         url = url + taskListId + "/tasks/" + taskId;
         
         String title = context.GetInput("title");
         String notes = context.GetInput("notes");
         String due = context.GetInput("due");
         String status = context.GetInput("status");
         // Each optional field is tested against null rather than with ErrorContext.fY, so a field
         // is left out only when its input is null, and an input given as an empty string is still
         // placed in the body. With title "Pay rent" and status "completed" set and the others
         // null, the body holds title, status and id.
         ObjectMap body = new ObjectMap();
         if (title != null) {
            body.p((object)"title", (object)title);
         }
         
         if (notes != null) {
            body.p((object)"notes", (object)notes);
         }
         
         if (due != null) {
            body.p((object)"due", (object)due);
         }
         
         if (status != null) {
            body.p((object)"status", (object)status);
         }
         
         // The id is added whatever fields were supplied, so a call with no optional inputs sends
         // a body that contains only the id.
         body.p((object)"id", (object)taskId);
         String json = SerializeJson(body);
         
         String response = "";
         try {
            // The update action, URL and serialized body go through SendRequestWithBody with
            // TasksApiBase.JsonMediaType; the two null arguments are passed unset.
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
         // Outputs come from the top level of the response, indices 0 to count - 1, each named by
         // g(i).
         this.JsonReader.J("/json/");
         int count = this.JsonReader.k();
         
         // Reusing title for the logged value drops the input. It is reset so that the log shows
         // only a title found in the response, or "Update Task " alone when none is found.
         title = "";
         for (int i = 0; i < count; i++) {
            String value = this.JsonReader.h(i);
            context.AddOutput(this.JsonReader.g(i), value);

            // The match on "title" is case-sensitive.
            if (this.JsonReader.g(i).Equals("title")) {
               title = value;
            }
         }

         context.Log("Update Task " + title, null);
      }

      public String Describe()
      {
         TextBuilder builder = new TextBuilder();

         builder.Append("<mirorel:info desc='Update a task in a Google account.'>");
         builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
         builder.Append(GoogleServiceBase.AuthTokenInputXml);
         builder.Append(GoogleServiceBase.EmailInputXml);
         builder.Append(GoogleServiceBase.PasswordInputXml);
         builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
         builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
         builder.Append(GoogleServiceBase.ApiKeyInputXml);
         builder.Append("<input name=taskid          desc='The task identifier.' required='true'/>");
         builder.Append("<input name=tasklistid      desc='The task list identifier.' required='true'/>");
         builder.Append("<input name=title           desc='The title of the task.'/>");
         builder.Append("<input name=notes           desc='Notes describing the task.'/>");
         builder.Append("<input name=due             desc='Due date of the task (as an RFC 3339 timestamp). For instance: 2010-10-15T11:03:47.681Z'/>");
         builder.Append("<input name=status          desc='Status of the task. This is either needsAction or completed.' values='needsAction,completed'/>");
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
         builder.Append("</mirorel:info>");
         
         String description = builder.ToString();
         return description;
      }
    }
}

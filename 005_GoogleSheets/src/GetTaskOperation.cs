/*
 * Fetches one task from a Google Tasks list and copies each field of the JSON reply into an output
 * of the same name. Execute checks the tasklistid and taskid inputs and builds
 * lists/{tasklistid}/tasks/{taskid} under TasksApiBase.TasksBaseUrl. It sends a get request with
 * the token from GetAuthToken and loads the reply into a new reader stored in the inherited
 * JsonReader field, at path '/json/'. It then loops over k() entries, using g(index) as each
 * output name and h(index) as its value, and logs the title it saw.
 */
using System;
using System.Collections;
using GoogleSheets;

namespace GoogleSheets
{
	internal class GetTaskOperation : TasksApiBase, IApiMethod
    {
        public void Execute(IRequestContext context)
        {
            string authToken;
            string url;
            string taskListId;
            string taskId;
            string response;
            
            int count;
            string title;
            
            bool flag;

            // When ErrorContext.s() returns true, the context is handed to ErrorContext.OU first,
            // as in the other Tasks operations.
            flag = !ErrorContext.s();
            if (!flag) {
              ErrorContext.OU(context, null);
            }
            
            this.agt = context;
            authToken = this.GetAuthToken(context, TasksApiBase.ServiceId);
            url = TasksApiBase.TasksBaseUrl + "lists/";
            taskListId = context.GetInput("tasklistid");
            taskId = context.GetInput("taskid");
            // Both ids are required before any request is made. For example, tasklistid 'L1' and
            // taskid 'T9' produce TasksBaseUrl + 'lists/L1/tasks/T9'.
            flag = !ErrorContext.fY(taskListId) && !ErrorContext.fY(taskId);
            if (!flag)
            {
                throw new ParameterMissingException("The 'tasklistid' and 'taskid' parameter must be specified.");
            }
            url = url + taskListId + "/tasks/" + taskId;
            response = "";

            try {
              response = this.SendRequest(GoogleServiceBase.GetAction, null, authToken, url);
            }
            catch (ApiException ex)
            {
              // If ErrorContext.fY(response) is false, the response text is thrown as the message.
              // Otherwise ThrowApiError builds the exception, flattening a JSON error body when
              // the exception message is wrapped in braces.
              flag = ErrorContext.fY(response);
              if (!flag)
              {
                throw new ParameterMissingException(response);
              }
              else
              {
                this.ThrowApiError(ex);
              }
            }
            
            // A fresh reader replaces whatever an earlier call left in the shared JsonReader
            // field, which ThrowApiError and ReadString in TasksApiBase also use. The option
            // strings CacheContent=true and ReturnRawString=false are passed to F before the
            // response is handed to m and '/json/' to J.
            this.JsonReader = new JsonReader();
            this.JsonReader.m(true);
            this.JsonReader.F("CacheContent=true");
            this.JsonReader.F("ReturnRawString=false");
            this.JsonReader.m(response);
            this.JsonReader.J("/json/");

            count = this.JsonReader.k();

            // title stays empty if no entry is named 'title', and the log line then reads 'Get
            // Task '.
            title = "";

            // The outputs follow whatever fields the reply holds, not the list in GetDescription,
            // so an undeclared field is still output. The entry named 'title' is also kept, but
            // only for the log line.
            for (int index = 0; index < count; index ++) 
            {
              // Set the output parameters on the table.
              string value = this.JsonReader.h(index);
              
              context.AddOutput(this.JsonReader.g(index), value);
              flag = !this.JsonReader.g(index).Equals("title");
              if (!flag)
              {
                title = value;
              }
            }
            
            context.Log("Get Task " + title, (Hashtable) null);
        }
        
        /// <summary>
        /// Declares the shared GoogleServiceBase inputs (auth token, email, password,
        /// proxy/firewall, token sharing, API key), the two required ids, and the task fields
        /// expected in the reply.
        /// </summary>
        public string GetDescription()
        {
            TextBuilder builder = new TextBuilder();

            builder.Append("<mirorel:info desc='Get a task in a Google account.'>");
            
            builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
            builder.Append(GoogleServiceBase.AuthTokenInputXml);
            builder.Append(GoogleServiceBase.EmailInputXml);
            builder.Append(GoogleServiceBase.PasswordInputXml);
            builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
            builder.Append(GoogleServiceBase.ApiKeyInputXml);

            builder.Append("<input name=tasklistid      desc='The task list identifier.' required='true'/>");
            builder.Append("<input name=taskid          desc='The task identifier.' required='true'/>");
                        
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
            
            string getDescriptionXMLRetVal = builder.ToString();
             
            return getDescriptionXMLRetVal;
        }

	}
}

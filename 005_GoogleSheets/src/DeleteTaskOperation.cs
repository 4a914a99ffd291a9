/*
 * Deletes one task from a Google Tasks list. Execute reads the tasklistid and taskid inputs and
 * builds lists/{tasklistid}/tasks/{taskid} under TasksApiBase.TasksBaseUrl. It sends a delete
 * request with the token from GetAuthToken, then sets the success output by passing
 * ErrorContext.fx whether ResponseText equals the status line 'HTTP/1.1 204 No Content'.
 * GetDescription returns the XML that declares the shared auth inputs, the two required ids and
 * that single output.
 */
using System;
using System.Collections;
using GoogleSheets;

namespace GoogleSheets
{
	internal class DeleteTaskOperation : TasksApiBase, IApiMethod
    {
        
        public void Execute(IRequestContext context)
        {
            string authToken;
            string url;
            string taskListId;
            string taskId;
            string response;
            
            bool flag;

            // When ErrorContext.s() returns true, the context is handed to ErrorContext.OU before
            // anything else in this method runs.
            flag = !ErrorContext.s();
            if (!flag) {
              ErrorContext.OU(context, null);
            }

            this.agt = context;

            authToken = this.GetAuthToken(context, TasksApiBase.ServiceId);

            url = TasksApiBase.TasksBaseUrl + "lists/";
            taskListId = context.GetInput("tasklistid");
            taskId = context.GetInput("taskid");
            // Both ids are checked before any request is sent, so a missing one ends the call with
            // ParameterMissingException and no network traffic. For example, tasklistid 'L1' and
            // taskid 'T9' give TasksBaseUrl + 'lists/L1/tasks/T9'.
            flag = !ErrorContext.fY(taskListId) && !ErrorContext.fY(taskId);
            if (!flag)
            {
                throw new ParameterMissingException("The 'tasklistid' and 'taskid' parameter must be specified.");
            }
            url = url + taskListId + "/tasks/" + taskId;
            response = "";

            try {
              response = this.SendRequest(GoogleServiceBase.DeleteAction, null, authToken, url);
            }
            catch (ApiException ex)
            {
              // If ErrorContext.fY(response) is false, the response text itself becomes the
              // exception message. Otherwise ThrowApiError turns the caught exception into a
              // ParameterMissingException.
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
            
            // Set the output parameters on the table.
            context.AddOutput("success", ErrorContext.fx(this.ResponseText.Equals("HTTP/1.1 204 No Content")));
            
            // The log entry names the taskid input because this method parses no response body
            // that could supply a title.
            context.Log("Delete Task " + taskId, (Hashtable) null);
        }
        
        public string GetDescription()
        {
            TextBuilder builder = new TextBuilder();

            builder.Append("<mirorel:info desc='Delete a task in a Google account.'>");
            
            builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
            builder.Append(GoogleServiceBase.AuthTokenInputXml);
            builder.Append(GoogleServiceBase.EmailInputXml);
            builder.Append(GoogleServiceBase.PasswordInputXml);
            builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
            builder.Append(GoogleServiceBase.ApiKeyInputXml);

            builder.Append("<input name=taskid          desc='The task identifier.' required='true'/>");
            builder.Append("<input name=tasklistid      desc='The task list identifier.' required='true'/>");
                        
            builder.Append("<output name=success        desc='Delete task success or not.'/>");

            builder.Append("</mirorel:info>");
            
            string getDescriptionXMLRetVal = builder.ToString();
             
            return getDescriptionXMLRetVal;
        }
        
    }
}

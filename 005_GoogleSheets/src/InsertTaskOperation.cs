/*
 * Creates a task in a Google Tasks list. Execute requires tasklistid and title and builds
 * lists/{tasklistid}/tasks with optional parent and previous query parameters. It puts title, plus
 * notes and due when given, into an ObjectMap and turns that into a JSON body with
 * TasksApiBase.SerializeJson. SendRequestWithBody sends the body with the JSON media type. The
 * reply is read with the shared JsonReader at '/json/', and each of its fields becomes an output
 * of the same name. GetDescription declares these inputs and the task fields returned.
 */
using System;
using System.Collections;
using GoogleSheets;

namespace GoogleSheets
{
	internal class InsertTaskOperation : TasksApiBase, IApiMethod
    {
        public void Execute(IRequestContext context)
        {
            string authToken;
            string url;
            string taskListId;

            string parent;
            string previous;

            string title;
            ObjectMap task;
            
            string notes;
            string due;
            string body;
            
            string response;
            
            int count;
            int index;
            string value;

            bool flag;

            // When ErrorContext.s() returns true, the context is handed to ErrorContext.OU before
            // any input is read.
            flag = !ErrorContext.s();
            if (!flag)
            {
                ErrorContext.OU(context, null);
            }
            
            this.agt = context;
            authToken = this.GetAuthToken(context, TasksApiBase.ServiceId);
            url = TasksApiBase.TasksBaseUrl + "lists/";
            taskListId = context.GetInput("tasklistid");
            // tasklistid is checked before the URL is built. The title check comes after the query
            // string is assembled, but both checks happen before any request is sent.
            flag = !ErrorContext.fY(taskListId);
            if (!flag)
            {
                throw new ParameterMissingException("The 'tasklistid' parameter must be specified.");
            }
            url = url + taskListId + "/tasks";
            
            parent = context.GetInput("parent");
            previous = context.GetInput("previous");
            
            // Query parameters are appended in a fixed order, parent first and then previous. With
            // parent 'P' and previous 'Q' the URL ends in '/tasks?parent=P&previous=Q'. With only
            // previous 'Q' it ends in '/tasks?previous=Q'.
            flag = ErrorContext.fY(parent);
            if (!flag)
            {
                url = url + "?parent=" + parent;
            }

            flag = ErrorContext.fY(previous);
            if (!flag)
            {
                // '&' is chosen only when a '?' is already in the URL, which happens when the
                // parent step above added its parameter.
                url = url + (url.IndexOf("?") > 0 ? "&" : "?") + "previous=" + previous;
            }
            
            title = context.GetInput("title");
            flag = !ErrorContext.fY(title);
            if (!flag)
            {
                throw new ParameterMissingException("The 'title' parameter must be specified.");
            }
            
            // title is the only key always put into the map. notes and due are added only when fY
            // returns false for them, so otherwise they are absent from the JSON body entirely.
            task = new ObjectMap();
            task.p((object)"title", (object)title);

            notes = context.GetInput("notes");
            flag = ErrorContext.fY(notes);
            if (!flag)
            {
                task.p((object)"notes", (object)notes);
            }

            due = context.GetInput("due");
            flag = ErrorContext.fY(due);
            if (!flag)
            {
                task.p((object)"due", (object)due);
            }

            // With title 'Buy milk' and neither notes nor due, SerializeJson yields '{' +
            // fk('title') + ':' + fk('Buy milk') + '}'. With more keys, their order follows
            // ObjectMap's enumerator.
            body = SerializeJson(task);
            
            response = "";
            
            try {
              response = SendRequestWithBody(GoogleServiceBase.InsertAction, body, authToken, url, null, null, TasksApiBase.JsonMediaType);
            }
            catch (ApiException ex)
            {
              // A response with text becomes the exception message. Otherwise ThrowApiError turns
              // the exception into a ParameterMissingException.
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
            
            // The reply is read as in GetTaskOperation, replacing the shared JsonReader field.
            // Every field under '/json/' is emitted, and none is kept, so the log below uses the
            // title input rather than the server's value.
            this.JsonReader = new JsonReader();
            this.JsonReader.m(true);
            this.JsonReader.F("CacheContent=true");
            this.JsonReader.F("ReturnRawString=false");
            this.JsonReader.m(response);
            this.JsonReader.J("/json/");

            count = this.JsonReader.k();

            for (index = 0; index < count; index ++) 
            {
              // Set the output parameters on the table.
              value = this.JsonReader.h(index);
              
              context.AddOutput(this.JsonReader.g(index), value);
            }
            
            context.Log("Insert List " + title, (Hashtable) null);
        }
        
        /// <summary>
        /// tasklistid and title are declared required. notes and due map to body fields, and parent
        /// and previous to the query parameters built in Execute.
        /// </summary>
        public string GetDescription()
        {
            TextBuilder builder = new TextBuilder();

            builder.Append("<mirorel:info desc='Insert a task in a Google account.'>");
            
            builder.Append(GoogleServiceBase.NamespaceDeclarationXml);
            builder.Append(GoogleServiceBase.AuthTokenInputXml);
            builder.Append(GoogleServiceBase.EmailInputXml);
            builder.Append(GoogleServiceBase.PasswordInputXml);
            builder.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
            builder.Append(GoogleServiceBase.ShareAuthTokenInputXml);
            builder.Append(GoogleServiceBase.ApiKeyInputXml);

            builder.Append("<input name=tasklistid      desc='The task list identifier.' required='true'/>");
            builder.Append("<input name=title           desc='The task list title.' required='true'/>");
            builder.Append("<input name=notes           desc='The notes describing the task.'/>");
            builder.Append("<input name=due             desc='The due date of the task (as an RFC 3339 timestamp). For instance: 2010-10-15T11:03:47.681Z'/>");
            builder.Append("<input name=parent          desc='The parent task identifier. If the task is created at the top level, this parameter is omitted.'/>");
            builder.Append("<input name=previous        desc='The previous sibling task identifier. If the task is created at the first position among its siblings, this parameter is omitted.'/>");
            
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

/*
 * Runs the user and media operations against the Twitter REST API. Each endpoint class is an
 * ICommand: Execute stores the operation context in Connection, calls the subclass's Process with
 * that context's execution info, and rethrows any failure as an ApiException. Each Process calls
 * ConfigureAuthentication and builds an ItemBag of parameters from the named inputs. It sends them
 * through ExecuteRequest with a fresh RequestInfo and RequestBuilder, then passes the JSON
 * response to RunJsonQuery at a path. Followers and friends share ListUsers, which pages by
 * cursor. Media upload instead reads an id out of each response and writes its one output row
 * itself.
 */
using System;
using System.IO;

namespace Twitter.Connector
{
    /// <summary>
    /// The user operations that TwitterQueryBase.CreateOperation names: follow a user, list a
    /// user's followers or friends (cursor paging, /json/users), look users up; and the media
    /// upload that tweets and direct messages run first. Written like UserShow and
    /// ListSubscribersHandler.
    /// </summary>
    internal abstract class UserEndpointBase : TwitterConnectorBase, ICommand
    {
        public void Execute(IOperationContext context)
        {
            // Connection must be set before Process runs, because UserParameters, ListUsers and
            // the upload loop all read inputs and write output through it.
            Connection = context;
            try
            {
                Process(Connection.GetExecutionContext());
            }
            catch (Exception ex)
            {
                // Every exception, including the one UserParameters throws, is turned into an
                // ApiException built from the message text alone. The original exception object is
                // not passed on.
                throw new ApiException(StringHelper.GetMessage(ex));
            }
        }

        protected abstract void Process(ExecutionContext2 info);

        /// <summary>user_id and screen_name of the input, of which one must be given.</summary>
        protected ItemBag UserParameters(string operation)
        {
            string userId = Connection.GetInput("user_id");
            string screenName = Connection.GetInput("screen_name");
            // Both inputs may be given, and each non-empty one is sent. With user_id 12 and an
            // empty screen_name, only user_id=12 goes out.
            if (StringHelper.IsEmpty(userId) && StringHelper.IsEmpty(screenName))
                throw ErrorMessages.CreateException(operation, "The user_id or screen_name must be specified.", new object[0]);
            ItemBag parameters = new ItemBag();
            if (!StringHelper.IsEmpty(userId))
                parameters.Add("user_id", userId);
            if (!StringHelper.IsEmpty(screenName))
                parameters.Add("screen_name", screenName);
            return parameters;
        }

        /// <summary>Followers or friends of a user, 200 a page, paged by cursor.</summary>
        protected void ListUsers(ExecutionContext2 info, string url)
        {
            ConfigureAuthentication();
            ItemBag parameters = new ItemBag();
            if (!StringHelper.IsEmpty(Connection.GetInput("user_id")))
                parameters.Add("user_id", Connection.GetInput("user_id"));
            if (!StringHelper.IsEmpty(Connection.GetInput("screen_name")))
                parameters.Add("screen_name", Connection.GetInput("screen_name"));
            // An empty nextpagetoken starts at cursor -1, the first page. Otherwise the token is
            // sent as the cursor as it stands. Unlike UserParameters, this method sends the
            // request even when both user_id and screen_name are empty.
            parameters.Add("cursor", StringHelper.IsNullOrEmpty(Connection.GetInput("nextpagetoken")) ? "-1" : Connection.GetInput("nextpagetoken"));
            parameters.Add("count", "200");
            if (!StringHelper.IsNullOrEmpty(Connection.GetInput("skip_status")))
                parameters.Add("skip_status", Connection.GetInput("skip_status"));
            if (!StringHelper.IsNullOrEmpty(Connection.GetInput("include_entities")))
                parameters.Add("include_user_entities", Connection.GetInput("include_entities"));
            RequestInfo request = new RequestInfo(info);
            RequestBuilder builder = new RequestBuilder(request);
            string response = ExecuteRequest(builder, request, info, "GET", url, parameters, null);
            // Rows are taken from the /json/users array of the response, while the other endpoints
            // query /json.
            RunJsonQuery(response, "/json/users", builder.GetResultPath());
        }
    }

    /// <summary>Follows a user (friendships/create).</summary>
    internal class FollowUserEndpoint : UserEndpointBase
    {
        protected override void Process(ExecutionContext2 info)
        {
            ConfigureAuthentication();
            // The operation name labels the error that is thrown when neither user_id nor
            // screen_name is given.
            ItemBag parameters = UserParameters("User Follow");
            RequestInfo request = new RequestInfo(info);
            RequestBuilder builder = new RequestBuilder(request);
            string response = ExecuteRequest(builder, request, info, "POST", "https://api.twitter.com/1.1/friendships/create.json", parameters, null);
            RunJsonQuery(response, "/json", builder.GetResultPath());
        }
    }

    /// <summary>The followers of a user (followers/list).</summary>
    internal class FollowersEndpoint : UserEndpointBase
    {
        protected override void Process(ExecutionContext2 info)
        {
            ListUsers(info, "https://api.twitter.com/1.1/followers/list.json");
        }
    }

    /// <summary>The users a user follows (friends/list).</summary>
    internal class FriendsEndpoint : UserEndpointBase
    {
        protected override void Process(ExecutionContext2 info)
        {
            ListUsers(info, "https://api.twitter.com/1.1/friends/list.json");
        }
    }

    /// <summary>Users by id or screen name, comma-separated lists allowed (users/lookup).</summary>
    internal class UsersLookupEndpoint : UserEndpointBase
    {
        protected override void Process(ExecutionContext2 info)
        {
            ConfigureAuthentication();
            ItemBag parameters = UserParameters("User Lookup");
            if (parameters.ContainsKey("user_id"))
                parameters.Add("user_id", StringHelper.StripBrackets((string)parameters.Get("user_id")));
            if (!StringHelper.IsNullOrEmpty(Connection.GetInput("include_entities")))
                parameters.Add("include_entities", Connection.GetInput("include_entities"));
            RequestInfo request = new RequestInfo(info);
            RequestBuilder builder = new RequestBuilder(request);
            string response = ExecuteRequest(builder, request, info, "GET", "https://api.twitter.com/1.1/users/lookup.json", parameters, null);
            RunJsonQuery(response, "/json", builder.GetResultPath());
        }
    }

    /// <summary>
    /// Uploads each file named by the MediaFilePath inputs (media/upload, base64 form field) and
    /// emits one row whose MediaId values are the ids of the uploads, in order.
    /// </summary>
    internal class MediaUploadEndpoint : UserEndpointBase
    {
        protected override void Process(ExecutionContext2 info)
        {
            ConfigureAuthentication();
            // There is one slot for each MediaFilePath value. With none, no request is made, yet
            // Next still emits one row with no MediaId values.
            string[] ids = new string[Connection.Count("MediaFilePath")];
            for (int i = 0; i < ids.Length; i++)
            {
                ItemBag parameters = new ItemBag();
                // The whole file is read into memory and sent as base64 in media_data. A file that
                // can't be read throws before the later files are uploaded, and Execute turns that
                // into an ApiException.
                parameters.Add("media_data", Convert.ToBase64String(File.ReadAllBytes(Connection.Get("MediaFilePath", i))));
                RequestInfo request = new RequestInfo(info);
                RequestBuilder builder = new RequestBuilder(request);
                string response = ExecuteRequest(builder, request, info, "POST", "https://upload.twitter.com/1.1/media/upload.json", parameters, null);
                // The id is read from the string field media_id_string, so the order of ids
                // follows the inputs: files a then b give a's id then b's.
                ids[i] = JsonReader.ValueAt(JsonReader.Parse(response), "/json/media_id_string");
            }
            foreach (string id in ids)
                Connection.GetOutput().SetValue("MediaId#", id);
            Connection.Next();
        }
    }
}

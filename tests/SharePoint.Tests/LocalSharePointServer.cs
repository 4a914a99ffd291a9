/*
 * Runs an HttpListener on a free loopback port, serves it from one background thread and records
 * every request before answering it. Paths under /_api/ go to Rest, which answers in Atom or JSON.
 * All other paths are routed by their .asmx path and the last segment of the SOAPAction to a
 * handler that returns the inner result XML and sets a status. A 200 result is wrapped in a SOAP
 * envelope; any other result is sent as it is. Tests fill the public dictionaries, point a client
 * at Url and read Requests afterwards; several handlers change the stored data, so later requests
 * see those changes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace SharePoint.Tests
{
    /// <summary>
    /// A small SharePoint SOAP service on 127.0.0.1 for the tests: it holds lists (title, id, rows
    /// of fields) and answers Lists.asmx GetListCollection with them and GetListItems with the rows
    /// of the named list that match its CAML query; under _api, the same lists over OData (Atom) and
    /// the libraries' files. It
    /// records each request (path, SOAPAction, body, method, query, authorization).
    /// </summary>
    internal sealed class LocalSharePointServer : IDisposable
    {
        /// <summary>
        /// One recorded request. Method is the X-HTTP-Method header when one is sent, so a POST
        /// that carries MERGE or DELETE is recorded and handled as that verb. Query is the
        /// URL-unescaped query string.
        /// </summary>
        internal sealed class Request
        {
            public string Path;
            public string SoapAction;
            public string Body;
            public string Method;
            public string Query;
            public string Authorization;
        }

        private readonly HttpListener listener = new HttpListener();
        private readonly Thread thread;
        /// <summary>
        /// Filled on the listener thread under a lock; tests read it after their call has returned.
        /// </summary>
        public readonly List<Request> Requests = new List<Request>();
        /// <summary>
        /// The rows of each list, keyed by its title, each row a map from field name to value.
        /// Handlers that add rows parse every row's ID as an integer, and UpdateListItems finds
        /// rows by their ID.
        /// </summary>
        public readonly Dictionary<string, List<Dictionary<string, string>>> Lists = new Dictionary<string, List<Dictionary<string, string>>>();
        /// <summary>The fields of a list: XML attributes of its Field elements (Name, DisplayName, Type, Required, ...), and Default as its child.</summary>
        public readonly Dictionary<string, List<Dictionary<string, string>>> Fields = new Dictionary<string, List<Dictionary<string, string>>>();
        /// <summary>
        /// The site URL, ending in /sites/test/. Handlers append _api/ or Lists/... directly to it.
        /// </summary>
        public readonly string Url;
        /// <summary>The site's groups and their users: XML attributes of their User elements (ID, Name, LoginName, Email, ...).</summary>
        public readonly Dictionary<string, List<Dictionary<string, string>>> Groups = new Dictionary<string, List<Dictionary<string, string>>>();
        /// <summary>The permissions of each list (by its name) or of the web (""), each as the attributes of a Permission.</summary>
        public readonly Dictionary<string, List<Dictionary<string, string>>> Permissions = new Dictionary<string, List<Dictionary<string, string>>>();
        /// <summary>The attachment file names of a list item, under "list/itemid".</summary>
        public readonly Dictionary<string, List<string>> Attachments = new Dictionary<string, List<string>>();
        /// <summary>The views of a list: XML attributes of their View elements (Name, DisplayName, Type, Url, DefaultView).</summary>
        public readonly Dictionary<string, List<Dictionary<string, string>>> Views = new Dictionary<string, List<Dictionary<string, string>>>();
        /// <summary>The subsites: their titles and URLs.</summary>
        public readonly List<KeyValuePair<string, string>> Webs = new List<KeyValuePair<string, string>>();

        /// <summary>The versions of a document, under its path ("Library/file"), each as the attributes of a result (version, url, created, createdBy, size, comments).</summary>
        public readonly Dictionary<string, List<Dictionary<string, string>>> Versions = new Dictionary<string, List<Dictionary<string, string>>>();

        /// <summary>The files of the site's libraries, under their server-relative paths (/Library/file).</summary>
        public readonly Dictionary<string, string> Files = new Dictionary<string, string>();

        /// <summary>When set ("user:password"), requests must carry these Basic credentials, or get 401.</summary>
        public string BasicCredentials;

        public LocalSharePointServer()
        {
            // Binding to port 0 lets the system pick a free port. The probe is then released so
            // the HttpListener can take that port.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Url = "http://127.0.0.1:" + port + "/sites/test/";
            // The prefix is the port's root, not the site, so every path reaches Handle, and the
            // routing there answers unknown paths with 404.
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            // The thread runs in the background so a server that is never disposed does not keep
            // the test process alive.
            thread = new Thread(Serve) { IsBackground = true };
            thread.Start();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                // GetContext throws once Dispose stops the listener, and that ends the thread.
                try { context = listener.GetContext(); }
                catch (Exception) { return; }
                // Any handler exception is swallowed so the loop goes on to the next request.
                try { Handle(context); }
                catch (Exception) { }
            }
        }

        private void Handle(HttpListenerContext context)
        {
            string body;
            using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8)) body = reader.ReadToEnd();
            Request request = new Request { Path = context.Request.Url.AbsolutePath, SoapAction = context.Request.Headers["SOAPAction"], Body = body,
                Method = context.Request.Headers["X-HTTP-Method"] ?? context.Request.HttpMethod, Query = Uri.UnescapeDataString(context.Request.Url.Query), Authorization = context.Request.Headers["Authorization"] };
            // The request is recorded before the credential check, so a request answered with 401
            // still appears in Requests.
            lock (Requests) Requests.Add(request);
            if (BasicCredentials != null)
            {
                // The check compares exact text: the header must be "Basic " followed by the
                // base64 of the UTF-8 bytes of user:password. Any other header, such as an NTLM
                // one, fails.
                string expected = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(BasicCredentials));
                if (context.Request.Headers["Authorization"] != expected)
                {
                    // The refusal is an HTML page with a Basic challenge, not a SOAP fault.
                    context.Response.StatusCode = 401;
                    context.Response.AddHeader("WWW-Authenticate", "Basic realm=\"test\"");
                    context.Response.ContentType = "text/html";
                    byte[] denied = Encoding.UTF8.GetBytes("<html><body>401 UNAUTHORIZED</body></html>");
                    context.Response.OutputStream.Write(denied, 0, denied.Length);
                    context.Response.Close();
                    return;
                }
            }
            // _api paths are answered by Rest whatever SOAPAction they carry.
            if (request.Path.Contains("/_api/")) { Rest(context, request); return; }
            string action = (request.SoapAction ?? "").Trim('"');
            // The header is usually quoted. After trimming the quotes, the method is the text
            // after the last slash, so .../soap/GetListItems gives GetListItems. With no header
            // the method is empty, which leads to a 404 or the unknown-method fault.
            string method = action.Substring(action.LastIndexOf('/') + 1);
            string result;
            // Handlers set the status through their out parameter: 500, with a Fault envelope as
            // the result, when the named list, group, view or file is not stored.
            int status = 200;
            // Arguments are cut from the raw body by Between, not parsed, so they arrive as the
            // client escaped them. AddUsers and UpdateListItems decode embedded XML themselves,
            // while ListItems parses its query as it stands. Any path other than these services
            // and Lists.asmx is a 404 with an empty body.
            if (request.Path.EndsWith("/_vti_bin/UserGroup.asmx") && method.StartsWith("GetUserCollectionFrom")) result = Users(method, Between(body, "<groupName>", "</groupName>"), out status);
            else if (request.Path.EndsWith("/_vti_bin/UserGroup.asmx") && method == "AddUserCollectionToGroup") result = AddUsers(Between(body, "<groupName>", "</groupName>"), Between(body, "<usersInfoXml>", "</usersInfoXml>"), out status);
            else if (request.Path.EndsWith("/_vti_bin/UserGroup.asmx") && method.StartsWith("GetGroupCollectionFrom")) result = GroupCollection(method, Between(body, "<userLoginName>", "</userLoginName>"));
            else if (request.Path.EndsWith("/_vti_bin/permissions.asmx", StringComparison.OrdinalIgnoreCase) && method == "GetPermissionCollection") result = PermissionCollection(Between(body, "<objectName>", "</objectName>"), out status);
            else if (request.Path.EndsWith("/_vti_bin/Webs.asmx") && method == "GetWebCollection") result = "<Webs>" + string.Concat(Webs.Select(w => "<Web Title=\"" + Esc(w.Key) + "\" Url=\"" + Esc(w.Value) + "\" />")) + "</Webs>";
            else if (request.Path.EndsWith("/_vti_bin/Views.asmx") && method == "AddView") result = AddView(Between(body, "<listName>", "</listName>"), Between(body, "<viewName>", "</viewName>"), Between(body, "<type>", "</type>"), out status);
            else if (request.Path.EndsWith("/_vti_bin/Views.asmx") && method == "GetView") result = GetView(Between(body, "<listName>", "</listName>"), Between(body, "<viewName>", "</viewName>"), out status);
            else if (request.Path.EndsWith("/_vti_bin/Views.asmx") && method == "DeleteView") result = DeleteView(Between(body, "<listName>", "</listName>"), Between(body, "<viewName>", "</viewName>"), out status);
            else if (request.Path.EndsWith("/_vti_bin/Views.asmx") && method == "GetViewCollection") result = ViewCollection(Between(body, "<listName>", "</listName>"), out status);
            else if (request.Path.EndsWith("/_vti_bin/versions.asmx", StringComparison.OrdinalIgnoreCase) && method == "GetVersions") result = VersionResults(Between(body, "<fileName>", "</fileName>"), out status);
            else if (!request.Path.EndsWith("/_vti_bin/Lists.asmx")) { status = 404; result = ""; }
            else if (method == "GetListCollection") result = ListCollection();
            else if (method == "GetList") result = List(Between(body, "<listName>", "</listName>"), out status);
            else if (method == "GetListItems") result = ListItems(Between(body, "<listName>", "</listName>"), Between(body, "<query>", "</query>"), Between(body, "<rowLimit>", "</rowLimit>"), Between(body, "ListItemCollectionPositionNext=\"", "\""), out status);
            else if (method == "AddAttachment") result = AddAttachment(Between(body, "<listName>", "</listName>"), Between(body, "<listItemID>", "</listItemID>"), Between(body, "<fileName>", "</fileName>"));
            else if (method == "GetAttachmentCollection") result = AttachmentCollection(Between(body, "<listName>", "</listName>"), Between(body, "<listItemID>", "</listItemID>"), out status);
            else if (method == "UpdateListItems") result = UpdateListItems(Between(body, "<listName>", "</listName>"), Between(body, "<updates>", "</updates>"), out status);
            else { status = 500; result = Fault("Unknown method " + method); }
            // Only a 200 result is wrapped. For example, GetList answers GetListResponse
            // containing GetListResult containing the List element, inside an envelope. Faults
            // come already wrapped by Fault, and a 404 sends an empty body.
            byte[] data = Encoding.UTF8.GetBytes(status == 200 ? Envelope("<" + method + "Response xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\"><" + method + "Result>" + result + "</" + method + "Result></" + method + "Response>") : result);
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = data.Length;
            context.Response.OutputStream.Write(data, 0, data.Length);
            context.Response.Close();
        }

        /// <summary>
        /// The site's _api OData service, in Atom: the service document, the lists (lists), the
        /// metadata ($metadata), the items of a list (Web/Lists(guid'...')/Items) and a file's content.
        /// </summary>
        private void Rest(HttpListenerContext context, Request request)
        {
            // The segment after /_api/, such as Web/Lists(guid'...')/Items(2). The routes below
            // compare it case-sensitively.
            string api = request.Path.Substring(request.Path.IndexOf("/_api/") + 6);
            string result;
            int status = 200;
            string type = "application/atom+xml;charset=utf-8";
            // Matched once, both to route the request and to give Items the list and item groups.
            // A $filter that Filter cannot read throws InvalidOperationException, which becomes a
            // 400 JSON error. A segment that names neither a list's items nor a stored file is a
            // 404.
            System.Text.RegularExpressions.Match items = ItemsPath.Match(api);
            if (api == "") result = "<?xml version=\"1.0\" encoding=\"utf-8\"?><service xml:base=\"" + Url + "_api/\" xmlns=\"http://www.w3.org/2007/app\" xmlns:atom=\"http://www.w3.org/2005/Atom\"><workspace><atom:title>Default</atom:title><collection href=\"Lists\"><atom:title>Lists</atom:title></collection></workspace></service>";
            else if (api == "lists") result = Feed(Lists.Keys.Select(name => Entry("Web/Lists(guid'" + ListId(name) + "')", "SP.List",
                "<d:Title>" + Esc(name) + "</d:Title><d:ItemCount m:type=\"Edm.Int32\">" + Lists[name].Count + "</d:ItemCount><d:EntityTypeName>" + Esc(name) + "List</d:EntityTypeName><d:ListItemEntityTypeFullName>SP.Data." + Esc(name) + "ListItem</d:ListItemEntityTypeFullName>")));
            else if (api == "$metadata") { result = Metadata(); type = "application/xml;charset=utf-8"; }
            else if (items.Success) try { result = Items(items, request.Method, request.Body, context.Request.QueryString, out status); } catch (InvalidOperationException e) { status = 400; result = RestError(e.Message); }
            else if (Files.ContainsKey(FilePath.Match(Uri.UnescapeDataString(api)).Groups[1].Value)) { result = Files[FilePath.Match(Uri.UnescapeDataString(api)).Groups[1].Value]; type = "application/octet-stream"; }
            else { status = 404; result = RestError("Resource not found for the segment '" + api + "'."); }
            // Errors are JSON, so any result starting with { goes out as application/json,
            // whatever type the route chose. Empty 204 bodies keep the Atom type.
            if (result.StartsWith("{")) type = "application/json";
            byte[] data = Encoding.UTF8.GetBytes(result);
            context.Response.StatusCode = status;
            context.Response.ContentType = type;
            context.Response.OutputStream.Write(data, 0, data.Length);
            context.Response.Close();
        }

        /// <summary>
        /// The OData JSON error shape, with the message placed in error.message.value as given.
        /// </summary>
        private static string RestError(string message)
        {
            return "{\"error\":{\"code\":\"-1\",\"message\":{\"lang\":\"en-US\",\"value\":\"" + message + "\"}}}";
        }

        /// <summary>
        /// Group 1 is the server-relative path used as the key into Files, matched after the
        /// segment is URL-unescaped. Note the lower-case "web", unlike ItemsPath.
        /// </summary>
        private static readonly System.Text.RegularExpressions.Regex FilePath = new System.Text.RegularExpressions.Regex(@"^web/GetFileByServerRelativeUrl\('([^']+)'\)/\$value$");

        /// <summary>
        /// Group 1 is an id as ListId makes it, and group 2 is the item ID when one is given. For
        /// example, Web/Lists(guid'00000002-0000-0000-0000-000000000000')/Items(3) names item 3 of
        /// the second stored list.
        /// </summary>
        private static readonly System.Text.RegularExpressions.Regex ItemsPath = new System.Text.RegularExpressions.Regex(@"^Web/Lists\(guid'([^']+)'\)/Items(?:\((\d+)\))?$");

        /// <summary>
        /// The items of the list that $filter lets through, $top of them, with the $select fields
        /// (Id is the item's ID); one item by its ID; POST adds the item of the entry's properties
        /// with the next ID, MERGE or PATCH sets them, DELETE removes the item.
        /// </summary>
        private string Items(System.Text.RegularExpressions.Match path, string method, string body, System.Collections.Specialized.NameValueCollection query, out int status)
        {
            status = 200;
            // The list is found by recomputing ListId for each title, so the ids depend on the
            // order of Lists.
            string list = Lists.Keys.FirstOrDefault(name => ListId(name) == path.Groups[1].Value);
            Dictionary<string, string> item = list == null || !path.Groups[2].Success ? null : Lists[list].FirstOrDefault(row => row["ID"] == path.Groups[2].Value);
            // An unknown list, or an item ID that is not stored, gives 404. An item is looked up
            // only when the path names one.
            if (list == null || path.Groups[2].Success && item == null) { status = 404; return RestError("Item does not exist."); }
            string href = "Web/Lists(guid'" + path.Groups[1].Value + "')/Items";
            // Builds one Atom entry per row. ID is written as Id, the OData key. Given a select
            // array, only properties named in it are kept, matched exactly after that renaming, so
            // $select=Id,Title gives two properties.
            Func<Dictionary<string, string>, string[], string> entry = (row, select) => Entry(href + "(" + row["ID"] + ")", "SP.Data." + list + "ListItem",
                string.Concat(row.Select(f => new KeyValuePair<string, string>(f.Key == "ID" ? "Id" : f.Key, f.Value)).Where(f => select == null || select.Contains(f.Key)).Select(f => "<d:" + f.Key + ">" + Esc(f.Value) + "</d:" + f.Key + ">")));
            if (method == "DELETE") { Lists[list].Remove(item); status = 204; return ""; }
            if (method == "POST" || method == "MERGE" || method == "PATCH")
            {
                XNamespace d = "http://schemas.microsoft.com/ado/2007/08/dataservices";
                // A POST to the collection has no item, so the new row gets the highest ID plus 1
                // (1 on an empty list) and the answer is 201 with the entry. When the path names
                // an item, the request is an update answered with 204 and no body.
                if (item == null)
                {
                    item = new Dictionary<string, string> { { "ID", (Lists[list].Select(r => int.Parse(r["ID"])).DefaultIfEmpty(0).Max() + 1).ToString() } };
                    Lists[list].Add(item);
                    status = 201;
                }
                else status = 204;
                // Each body element in the data-services namespace sets the field named by its
                // local name, so a d:Title element sets Title. Fields absent from the body keep
                // their values.
                foreach (XElement value in XElement.Parse(body).Descendants().Where(e => e.Name.Namespace == d)) item[value.Name.LocalName] = value.Value;
                return status == 204 ? "" : Document(entry(item, null));
            }
            // $select is split on commas, without trimming.
            string[] fields = query["$select"] == null ? null : query["$select"].Split(',');
            if (item != null) return Document(entry(item, fields));
            // Only a filter that evaluates to true keeps a row; false and null both drop it. $top
            // applies after the filter, so $filter=Qty gt 1 with $top=1 returns the first match in
            // list order.
            IEnumerable<Dictionary<string, string>> rows = Lists[list].Where(row => query["$filter"] == null || Filter(query["$filter"], row) == true);
            if (query["$top"] != null) rows = rows.Take(int.Parse(query["$top"]));
            return Feed(rows.Select(row => entry(row, fields)));
        }

        /// <summary>
        /// Declares the Atom default namespace and the d and m prefixes used inside entries. Feed
        /// and Document put these on the root element.
        /// </summary>
        private const string AtomNamespaces = " xmlns=\"http://www.w3.org/2005/Atom\" xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\" xmlns:m=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\"";

        /// <summary>An entry as a document of its own.</summary>
        private string Document(string entry)
        {
            // Entry writes a bare entry tag because, inside a feed, the namespaces sit on the feed
            // element. A lone entry gets xml:base and the namespaces inserted into its start tag
            // so it parses on its own.
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + entry.Replace("<entry>", "<entry xml:base=\"" + Url + "_api/\"" + AtomNamespaces + ">");
        }

        /// <summary>
        /// Evaluates an OData $filter of comparisons (eq, ne, gt, ge, lt, le) joined by and/or (outside
        /// parentheses), and not, which binds tighter than the comparisons and so takes a parenthesized
        /// condition, on an item (Id is its ID). A comparison with a field the item lacks is null, which
        /// and, or and not keep, as OData's lifted operators; only a true filter takes the item.
        /// </summary>
        private static bool? Filter(string filter, Dictionary<string, string> row)
        {
            filter = filter.Trim();
            // or is tried before and, so or binds looser: "a and b or c" splits into (a and b) |
            // c. Only a join at parenthesis depth 0 splits, where depth counts the parentheses
            // before position i. Joins must be lower case, with a space on each side.
            foreach (string join in new[] { " or ", " and " })
                for (int i = 0, depth = 0; i < filter.Length; depth += filter[i] == '(' ? 1 : filter[i] == ')' ? -1 : 0, i++)
                    if (depth == 0 && string.CompareOrdinal(filter, i, join, 0, join.Length) == 0)
                        return join == " or " ? Filter(filter.Substring(0, i), row) | Filter(filter.Substring(i + 4), row) : Filter(filter.Substring(0, i), row) & Filter(filter.Substring(i + 5), row);
            // not must take a parenthesized operand, as in not (Price gt 6). Anything else is
            // rejected, and Rest turns that into a 400.
            if (filter.StartsWith("not ") && !(filter[4] == '(' && filter.EndsWith(")"))) throw new InvalidOperationException("The operand of not is not a Boolean: " + filter);
            // !null is null, so not over a comparison on a missing field stays unknown, and the
            // row is dropped.
            if (filter.StartsWith("not ")) return !Filter(filter.Substring(4), row);
            // Outer parentheses are stripped only after the joins have been tried, because "(a eq
            // 1) or (b eq 2)" also starts with ( and ends with ).
            if (filter.StartsWith("(") && filter.EndsWith(")")) return Filter(filter.Substring(1, filter.Length - 2), row);
            // A comparison is a word field, an operator, and either a quoted string or a number
            // with an optional d, m, L or f suffix. For example, "Price gt 6.5d" gives Price, gt
            // and 6.5.
            System.Text.RegularExpressions.Match c = System.Text.RegularExpressions.Regex.Match(filter.Trim('(', ')', ' '), @"^(\w+) (eq|ne|gt|ge|lt|le) (?:'(.*)'|([\d.]+)[dmLf]?)$");
            if (!c.Success) throw new InvalidOperationException("$filter " + filter);
            string actual;
            // Id in the filter stands for the stored ID field.
            row.TryGetValue(c.Groups[1].Value == "Id" ? "ID" : c.Groups[1].Value, out actual);
            // A field the row lacks makes the comparison null. An empty stored value is still
            // compared.
            if (actual == null) return null;
            string expected = c.Groups[3].Success ? c.Groups[3].Value : c.Groups[4].Value;
            double a, b;
            // Values compare as doubles only when the literal is unquoted and both sides parse;
            // otherwise they compare ordinally as text. A stored 10 is greater than 9 but less
            // than '9', because "1" sorts before "9".
            int order = !c.Groups[3].Success && double.TryParse(actual, out a) && double.TryParse(expected, out b) ? a.CompareTo(b) : string.CompareOrdinal(actual, expected);
            switch (c.Groups[2].Value)
            {
                case "eq": return order == 0;
                case "ne": return order != 0;
                case "gt": return order > 0;
                case "ge": return order >= 0;
                case "lt": return order < 0;
                default: return order <= 0;
            }
        }

        /// <summary>
        /// The id is the list's 1-based position among the keys, padded to eight digits, so the
        /// second list gets 00000002-0000-0000-0000-000000000000.
        /// </summary>
        private string ListId(string name) { return (Lists.Keys.ToList().IndexOf(name) + 1).ToString("D8") + "-0000-0000-0000-000000000000"; }

        private string Feed(IEnumerable<string> entries)
        {
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?><feed xml:base=\"" + Url + "_api/\"" + AtomNamespaces + "><id>" + Url + "_api/</id><title /><updated>2024-01-01T00:00:00Z</updated>" + string.Concat(entries) + "</feed>";
        }

        /// <summary>
        /// The id is absolute (Url + _api/ + href), while the edit link is the relative href,
        /// resolved against the xml:base that Feed or Document sets. Properties are inserted as
        /// given, so callers escape the values.
        /// </summary>
        private string Entry(string href, string category, string properties)
        {
            return "<entry><id>" + Url + "_api/" + href + "</id><category term=\"" + category + "\" scheme=\"http://schemas.microsoft.com/ado/2007/08/dataservices/scheme\" /><link rel=\"edit\" href=\"" + href + "\" /><title /><updated>2024-01-01T00:00:00Z</updated>"
                + "<author><name /></author><content type=\"application/xml\"><m:properties>" + properties + "</m:properties></content></entry>";
        }

        /// <summary>The service's metadata: an entity type a list (SP.Data.{list}ListItem) with its fields, keyed by Id, and an entity set of it.</summary>
        private string Metadata()
        {
            // Writes one entity type per stored list, named {list}ListItem and keyed by a
            // non-nullable Edm.Int32 Id. Counter fields are left out because Id already stands for
            // the counter, and a list without Fields gets Id alone. Each list also gets an entity
            // set named by its title.
            StringBuilder xml = new StringBuilder("<?xml version=\"1.0\" encoding=\"utf-8\"?><edmx:Edmx Version=\"1.0\" xmlns:edmx=\"http://schemas.microsoft.com/ado/2007/06/edmx\"><edmx:DataServices m:DataServiceVersion=\"3.0\" m:MaxDataServiceVersion=\"3.0\" xmlns:m=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\">"
                + "<Schema Namespace=\"SP.Data\" xmlns=\"http://schemas.microsoft.com/ado/2009/11/edm\">");
            foreach (string list in Lists.Keys)
            {
                xml.Append("<EntityType Name=\"" + Esc(list) + "ListItem\"><Key><PropertyRef Name=\"Id\" /></Key><Property Name=\"Id\" Type=\"Edm.Int32\" Nullable=\"false\" />");
                List<Dictionary<string, string>> fields;
                if (Fields.TryGetValue(list, out fields))
                    foreach (Dictionary<string, string> field in fields.Where(f => f["Type"] != "Counter"))
                        xml.Append("<Property Name=\"" + Esc(field["Name"]) + "\" Type=\"" + EdmType(field["Type"]) + "\" />");
                xml.Append("</EntityType>");
            }
            xml.Append("<EntityContainer Name=\"ListData\" m:IsDefaultEntityContainer=\"true\">");
            foreach (string list in Lists.Keys) xml.Append("<EntitySet Name=\"" + Esc(list) + "\" EntityType=\"SP.Data." + Esc(list) + "ListItem\" />");
            return xml.Append("</EntityContainer></Schema></edmx:DataServices></edmx:Edmx>").ToString();
        }

        /// <summary>
        /// Any type not listed here, such as Text, becomes Edm.String.
        /// </summary>
        private static string EdmType(string type)
        {
            switch (type)
            {
                case "Counter": case "Integer": return "Edm.Int32";
                case "Number": return "Edm.Double";
                case "DateTime": return "Edm.DateTime";
                case "Boolean": return "Edm.Boolean";
                default: return "Edm.String";
            }
        }

        /// <summary>The versions of the document (GetVersions): the list, versioning and settings entries, then a result a version.</summary>
        private string VersionResults(string fileName, out int status)
        {
            // The file name is the Versions key exactly as it stood in the body; an unknown name
            // is a fault. Each version's attributes are written in its dictionary's order.
            status = 200;
            List<Dictionary<string, string>> versions;
            if (!Versions.TryGetValue(fileName, out versions)) { status = 500; return Fault("The file " + fileName + " does not exist."); }
            return "<results xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\"><list id=\"{00000001-0000-0000-0000-000000000000}\" /><versioning enabled=\"1\" /><settings url=\"" + Url + "\" />"
                + string.Concat(versions.Select(v => "<result " + string.Concat(v.Select(a => a.Key + "=\"" + Esc(a.Value) + "\" ")) + "/>")) + "</results>";
        }

        private string ListCollection()
        {
            // n is a 1-based counter placed in each list's ID. All attributes except the title,
            // the default view URL and ItemCount (the number of stored rows) are fixed values.
            StringBuilder xml = new StringBuilder("<Lists>");
            int n = 0;
            foreach (KeyValuePair<string, List<Dictionary<string, string>>> list in Lists)
            {
                n++;
                xml.Append("<List DocTemplateUrl=\"\" DefaultViewUrl=\"/sites/test/Lists/" + Esc(list.Key) + "/AllItems.aspx\" ID=\"{0000000" + n + "-0000-0000-0000-000000000000}\" Title=\"" + Esc(list.Key)
                    + "\" Description=\"The " + Esc(list.Key) + " list\" ServerTemplate=\"100\" BaseType=\"0\" Created=\"20240101 10:00:00\" Modified=\"20240102 11:00:00\" ItemCount=\"" + list.Value.Count + "\" Hidden=\"False\" />");
            }
            return xml.Append("</Lists>").ToString();
        }

        /// <summary>The users of the group (GetUserCollectionFromGroup) or of all groups (GetUserCollectionFromSite).</summary>
        private string Users(string method, string groupName, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> users;
            // The site's users are every group's users, with duplicates by LoginName dropped and
            // the first kept, so a user in two groups is listed once; every user therefore needs a
            // LoginName. Any other method, or an unknown group, is a fault.
            if (method == "GetUserCollectionFromSite") users = Groups.Values.SelectMany(g => g).GroupBy(u => u["LoginName"]).Select(g => g.First()).ToList();
            else if (method != "GetUserCollectionFromGroup" || !Groups.TryGetValue(groupName, out users)) { status = 500; return Fault("Group cannot be found."); }
            StringBuilder xml = new StringBuilder("<" + method + " xmlns=\"http://schemas.microsoft.com/sharepoint/soap/directory/\"><Users>");
            foreach (Dictionary<string, string> user in users)
            {
                xml.Append("<User");
                foreach (KeyValuePair<string, string> attribute in user) xml.Append(" " + attribute.Key + "=\"" + Esc(attribute.Value) + "\"");
                xml.Append(" />");
            }
            return xml.Append("</Users></" + method + ">").ToString();
        }

        /// <summary>Adds the users of the XML (User elements: Name, LoginName, Email, Notes) to the group (AddUserCollectionToGroup).</summary>
        private string AddUsers(string groupName, string usersXml, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> users;
            if (!Groups.TryGetValue(groupName, out users)) { status = 500; return Fault("Group cannot be found."); }
            // usersInfoXml arrives escaped inside the SOAP body, so it is decoded once before
            // matching. Only self-closed User elements with single-quoted attributes are read, as
            // in User LoginName='x' Email='y', and each attribute value is decoded again.
            foreach (System.Text.RegularExpressions.Match user in System.Text.RegularExpressions.Regex.Matches(WebUtility.HtmlDecode(usersXml), "<User\\s([^>]*)/>"))
            {
                Dictionary<string, string> added = new Dictionary<string, string>();
                foreach (System.Text.RegularExpressions.Match attribute in System.Text.RegularExpressions.Regex.Matches(user.Groups[1].Value, "(\\w+)='([^']*)'")) added[attribute.Groups[1].Value] = WebUtility.HtmlDecode(attribute.Groups[2].Value);
                users.Add(added);
            }
            return "";
        }

        /// <summary>The groups of the site (GetGroupCollectionFromSite) or those the user is in (GetGroupCollectionFromUser), each with its place as ID.</summary>
        private string GroupCollection(string method, string loginName)
        {
            StringBuilder xml = new StringBuilder("<" + method + " xmlns=\"http://schemas.microsoft.com/sharepoint/soap/directory/\"><Groups>");
            // id counts every group before filtering, so a group has the same ID whether it is
            // listed for the site or for a user.
            int id = 0;
            foreach (KeyValuePair<string, List<Dictionary<string, string>>> group in Groups)
            {
                id++;
                // Only GetGroupCollectionFromUser filters, by exact LoginName. Every other method
                // routed here lists all groups.
                if (method == "GetGroupCollectionFromUser" && !group.Value.Any(u => u["LoginName"] == loginName)) continue;
                xml.Append("<Group ID=\"" + id + "\" Name=\"" + Esc(group.Key) + "\" Description=\"The " + Esc(group.Key) + " group\" OwnerID=\"1\" OwnerIsUser=\"True\" />");
            }
            return xml.Append("</Groups></" + method + ">").ToString();
        }

        /// <summary>The permissions of the list or web (GetPermissionCollection).</summary>
        private string PermissionCollection(string objectName, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> permissions;
            // An object name with no stored permissions is a fault.
            if (!Permissions.TryGetValue(objectName, out permissions)) { status = 500; return Fault("List does not exist."); }
            StringBuilder xml = new StringBuilder("<GetPermissionCollection xmlns=\"http://schemas.microsoft.com/sharepoint/soap/directory/\"><Permissions>");
            foreach (Dictionary<string, string> permission in permissions)
            {
                xml.Append("<Permission");
                foreach (KeyValuePair<string, string> attribute in permission) xml.Append(" " + attribute.Key + "=\"" + Esc(attribute.Value) + "\"");
                xml.Append(" />");
            }
            return xml.Append("</Permissions></GetPermissionCollection>").ToString();
        }

        /// <summary>The views of the list.</summary>
        /// <summary>Adds a view of the name and type to the list (AddView), its id the next {Vn}; answers the view.</summary>
        private string AddView(string listName, string viewName, string type, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> views;
            if (!Views.TryGetValue(listName, out views)) { status = 500; return Fault("List does not exist."); }
            // The view id is {V} plus the count after adding, so a list with two views gets {V3}.
            // The URL is built from the list and view names, and every attribute is escaped on
            // output.
            Dictionary<string, string> view = new Dictionary<string, string> { { "Name", "{V" + (views.Count + 1) + "}" }, { "DisplayName", viewName }, { "Type", type }, { "Url", "/sites/test/Lists/" + listName + "/" + viewName + ".aspx" }, { "DefaultView", "FALSE" } };
            views.Add(view);
            return "<View" + string.Concat(view.Select(a => " " + a.Key + "=\"" + Esc(a.Value) + "\"")) + " />";
        }

        /// <summary>The view of that id of the list (GetView).</summary>
        private string GetView(string listName, string viewId, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> views;
            // Views are matched by Name (the {Vn} id), not by DisplayName. An unknown list or id
            // is a fault.
            Dictionary<string, string> view = Views.TryGetValue(listName, out views) ? views.FirstOrDefault(v => v["Name"] == viewId) : null;
            if (view == null) { status = 500; return Fault("View does not exist."); }
            return "<View" + string.Concat(view.Select(a => " " + a.Key + "=\"" + Esc(a.Value) + "\"")) + " />";
        }

        /// <summary>Removes the view of that id from the list (DeleteView).</summary>
        private string DeleteView(string listName, string viewId, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> views;
            // RemoveAll returns 0 when no view has that id, so deleting the same view twice faults
            // the second time.
            if (!Views.TryGetValue(listName, out views) || views.RemoveAll(v => v["Name"] == viewId) == 0) { status = 500; return Fault("View does not exist."); }
            return "";
        }

        private string ViewCollection(string listName, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> views;
            if (!Views.TryGetValue(listName, out views)) { status = 500; return Fault("List does not exist."); }
            return "<Views>" + string.Concat(views.Select(v => "<View" + string.Concat(v.Select(a => " " + a.Key + "=\"" + Esc(a.Value) + "\"")) + " />")) + "</Views>";
        }

        /// <summary>The URLs of the item's attachments.</summary>
        private string AddAttachment(string listName, string itemId, string fileName)
        {
            // Attachments are keyed by list/itemid, and the entry is created on first use; neither
            // the list nor the item is checked. The answer is the relative URL of the attachment.
            string key = listName + "/" + itemId;
            if (!Attachments.ContainsKey(key)) Attachments[key] = new List<string>();
            Attachments[key].Add(fileName);
            return Esc("Lists/" + listName + "/Attachments/" + itemId + "/" + fileName);
        }

        private string AttachmentCollection(string listName, string itemId, out int status)
        {
            status = 200;
            List<string> files;
            // An item that never had an attachment added is a fault, even if its row exists. The
            // URLs here are absolute, built on Url.
            if (!Attachments.TryGetValue(listName + "/" + itemId, out files)) { status = 500; return Fault("Item does not exist."); }
            return "<Attachments>" + string.Concat(files.Select(f => "<Attachment>" + Esc(Url + "Lists/" + listName + "/Attachments/" + itemId + "/" + f) + "</Attachment>")) + "</Attachments>";
        }

        private string List(string listName, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> rows;
            if (!Lists.TryGetValue(listName, out rows)) { status = 500; return Fault("List does not exist."); }
            StringBuilder xml = new StringBuilder("<List Title=\"" + Esc(listName) + "\" ItemCount=\"" + rows.Count + "\"><Fields>");
            List<Dictionary<string, string>> fields;
            if (Fields.TryGetValue(listName, out fields))
            {
                foreach (Dictionary<string, string> field in fields)
                {
                    xml.Append("<Field");
                    // Each stored attribute except Default becomes an attribute of Field. Default
                    // becomes a child element, as with [today] for Due_x0020_Date, and a field
                    // without one is self-closed.
                    foreach (KeyValuePair<string, string> attribute in field) if (attribute.Key != "Default") xml.Append(" " + attribute.Key + "=\"" + Esc(attribute.Value) + "\"");
                    string value;
                    xml.Append(field.TryGetValue("Default", out value) ? "><Default>" + Esc(value) + "</Default></Field>" : " />");
                }
            }
            return xml.Append("</Fields></List>").ToString();
        }

        /// <summary>The rows of the list the CAML lets through, rowLimit at a time: a page that leaves rows gives the position to read on from (Paged=TRUE&amp;p_ID=n).</summary>
        private string ListItems(string listName, string query, string rowLimit, string position, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> rows;
            if (!Lists.TryGetValue(listName, out rows)) { status = 500; return Fault("List does not exist."); }
            StringBuilder xml = new StringBuilder("<listitems xmlns:s=\"uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882\" xmlns:dt=\"uuid:C2F41010-65B3-11d1-A29F-00AA00C14882\" xmlns:rs=\"urn:schemas-microsoft-com:rowset\" xmlns:z=\"#RowsetSchema\"><rs:data ItemCount=\"" + rows.Count + "\">");
            // The query is the raw text between the query tags, such as Query with Where and
            // OrderBy. Only Where is used, so rows come back in list order whatever OrderBy says.
            // A query without Where lets every row through.
            XElement where = query.Length == 0 ? null : XElement.Parse(query).Element("Where");
            List<Dictionary<string, string>> matching = rows.Where(row => where == null || Matches(where.Elements().First(), row)).ToList();
            // The position is cut from raw attribute text, so its &amp; is decoded first. The
            // number after the last = is how many matching rows to skip, not an item ID.
            position = WebUtility.HtmlDecode(position);
            int start = position.Length == 0 ? 0 : int.Parse(position.Substring(position.LastIndexOf('=') + 1));
            int limit = rowLimit.Length == 0 ? int.MaxValue : int.Parse(rowLimit);
            // With 5 matching rows and rowLimit 2: start 0 gives 2 rows and p_ID=2, start 2 gives
            // 2 rows and p_ID=4, and start 4 gives 1 row and no position, which ends the paging.
            List<Dictionary<string, string>> page = matching.Skip(start).Take(limit).ToList();
            // ItemCount was first written as the stored row count and is replaced here by the size
            // of this page.
            xml.Replace("ItemCount=\"" + rows.Count + "\"", "ItemCount=\"" + page.Count + "\"");
            if (start + page.Count < matching.Count) xml.Replace("<rs:data ", "<rs:data ListItemCollectionPositionNext=\"Paged=TRUE&amp;p_ID=" + (start + page.Count) + "\" ");
            foreach (Dictionary<string, string> row in page)
            {
                xml.Append("<z:row");
                foreach (KeyValuePair<string, string> field in row) xml.Append(" ows_" + field.Key + "=\"" + Esc(field.Value) + "\"");
                xml.Append(" />");
            }
            return xml.Append("</rs:data></listitems>").ToString();
        }

        /// <summary>
        /// Runs the methods of an UpdateListItems batch on the list's rows: New adds a row with the next
        /// ID, Update sets the fields of the row of the ID, Delete removes it. Each result carries its
        /// error code and the row as it stands after the method (ows_ fields).
        /// </summary>
        private string UpdateListItems(string listName, string updates, out int status)
        {
            status = 200;
            List<Dictionary<string, string>> rows;
            if (!Lists.TryGetValue(listName, out rows)) { status = 500; return Fault("List does not exist."); }
            // The batch may arrive escaped as text. It is decoded only when it starts with &lt;;
            // otherwise it is parsed as it is.
            if (updates.TrimStart().StartsWith("&lt;")) updates = WebUtility.HtmlDecode(updates);
            StringBuilder xml = new StringBuilder("<Results xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\">");
            foreach (XElement method in XElement.Parse(updates).Elements("Method"))
            {
                string cmd = (string)method.Attribute("Cmd");
                // Fields are keyed by their Name attribute, so the same Name twice in one Method
                // throws.
                Dictionary<string, string> fields = method.Elements("Field").ToDictionary(f => (string)f.Attribute("Name"), f => f.Value);
                string id;
                fields.TryGetValue("ID", out id);
                // The target row is the one whose ID equals the method's ID field; rows without an
                // ID are passed over.
                Dictionary<string, string> row = rows.FirstOrDefault(r => r.ContainsKey("ID") && r["ID"] == id);
                // Update or Delete on an ID with no row gets code 0x81020016 and no row. An
                // unknown Cmd on an existing row changes nothing and echoes the row with code
                // zero.
                string code = "0x00000000";
                if (cmd == "New")
                {
                    // New copies the method's fields and overwrites any given ID with the highest
                    // ID plus 1 (1 on an empty list).
                    row = new Dictionary<string, string>(fields);
                    row["ID"] = (rows.Select(r => int.Parse(r["ID"])).DefaultIfEmpty(0).Max() + 1).ToString();
                    rows.Add(row);
                }
                else if (row == null) code = "0x81020016";
                else if (cmd == "Update") foreach (KeyValuePair<string, string> field in fields) row[field.Key] = field.Value;
                else if (cmd == "Delete") rows.Remove(row);
                // The result ID is the method's ID and its command, such as 1,New. A deleted row
                // is not echoed.
                xml.Append("<Result ID=\"" + (string)method.Attribute("ID") + "," + cmd + "\"><ErrorCode>" + code + "</ErrorCode>");
                if (row != null && cmd != "Delete")
                {
                    xml.Append("<z:row xmlns:z=\"#RowsetSchema\"");
                    foreach (KeyValuePair<string, string> field in row) xml.Append(" ows_" + field.Key + "=\"" + Esc(field.Value) + "\"");
                    xml.Append(" />");
                }
                xml.Append("</Result>");
            }
            return xml.Append("</Results>").ToString();
        }

        /// <summary>Evaluates a CAML condition (And, Or, Eq, Neq, Gt, Geq, Lt, Leq, IsNull, IsNotNull, Contains, BeginsWith) on a row.</summary>
        private static bool Matches(XElement condition, Dictionary<string, string> row)
        {
            string op = condition.Name.LocalName;
            // And and Or take any number of children. There is no Not, so a comparison on a
            // missing field is simply false.
            if (op == "And") return condition.Elements().All(c => Matches(c, row));
            if (op == "Or") return condition.Elements().Any(c => Matches(c, row));
            string field = (string)condition.Element("FieldRef").Attribute("Name");
            string actual;
            row.TryGetValue(field, out actual);
            // IsNull is true for a missing or an empty field; IsNotNull is the opposite.
            if (op == "IsNull") return string.IsNullOrEmpty(actual);
            if (op == "IsNotNull") return !string.IsNullOrEmpty(actual);
            if (actual == null) return false;
            string expected = (string)condition.Element("Value");
            double a, b;
            // The Value's Type attribute is ignored. Both sides compare as doubles when both
            // parse, else ordinally as text. For example, Gt with Value 0.6 against a stored 0.9
            // is true.
            int order = double.TryParse(actual, out a) && double.TryParse(expected, out b) ? a.CompareTo(b) : string.CompareOrdinal(actual, expected);
            switch (op)
            {
                case "Eq": return order == 0;
                case "Neq": return order != 0;
                case "Gt": return order > 0;
                case "Geq": return order >= 0;
                case "Lt": return order < 0;
                case "Leq": return order <= 0;
                // Contains and BeginsWith are case-sensitive on the stored text.
                case "Contains": return actual.Contains(expected);
                case "BeginsWith": return actual.StartsWith(expected, StringComparison.Ordinal);
                // An unknown operator throws, and the serving loop swallows the exception.
                default: throw new InvalidOperationException("CAML operator " + op);
            }
        }

        private static string Envelope(string content)
        {
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"><soap:Body>" + content + "</soap:Body></soap:Envelope>";
        }

        private static string Fault(string message)
        {
            // Every fault has the same faultstring and errorcode 0x82000006; only errorstring
            // varies. Callers also set status 500, so Handle does not wrap the fault a second
            // time.
            return Envelope("<soap:Fault><faultcode>soap:Server</faultcode><faultstring>Exception of type 'Microsoft.SharePoint.SoapServer.SoapServerException' was thrown.</faultstring><detail><errorstring xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\">" + Esc(message) + "</errorstring><errorcode xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\">0x82000006</errorcode></detail></soap:Fault>");
        }

        private static string Between(string text, string start, string end)
        {
            // Returns the raw, unescaped text between the first start tag and the first end tag
            // after it. A missing start or end gives an empty result; for example, a body without
            // rowLimit gives no limit, which ListItems reads as all rows.
            int i = text.IndexOf(start, StringComparison.Ordinal);
            if (i < 0) return "";
            i += start.Length;
            int j = text.IndexOf(end, i, StringComparison.Ordinal);
            return j < 0 ? "" : text.Substring(i, j - i);
        }

        /// <summary>
        /// SecurityElement.Escape replaces &amp;, &lt;, &gt;, " and ', and null is written as
        /// empty.
        /// </summary>
        private static string Esc(string text) { return SecurityElement.Escape(text ?? ""); }

        public void Dispose()
        {
            // Stopping the listener makes GetContext in Serve throw, and the thread returns.
            // Errors raised while stopping are ignored.
            try { listener.Stop(); listener.Close(); } catch (Exception) { }
        }
    }
}

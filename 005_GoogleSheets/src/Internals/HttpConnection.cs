/*
 * Runs Google Drive v3 calls over HttpWebRequest and keeps their results for the caller to read by
 * index. Settings (the case-insensitive Config map, authorization, timeout, proxy, firewall,
 * certificate sink) and the AddQueryValue filters are shared by every request. Each call builds
 * its query pairs with Query and passes them to Send, which merges the filters, adds the settings,
 * records the exchange for Config to report, and throws RequestException on a status of 400 or
 * more. Json turns the answer into an XElement that SheetsHttp reads. List calls replace their
 * list and page token; drafts and permission items must be filled by index before CreateFile,
 * UpdateFile or ApplyPermissions.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml.Linq;

namespace GoogleSheets {
	/// <summary>The events a Drive connection (HttpConnection) may raise to the operation that runs it.</summary>
	internal interface IHttpCallbacks {
		void ApplyStatusOptions(string a, string b, bool c, string d, int e);
		void ApplyRequestHeader(int a, string b);
		void ApplyResponseHeader(int a, string b);
		void ApplyAccessFlags(int a, int b, bool[] c);
		void ApplyFileFilter(string a, int b, int c, string d, string e, bool f);
		void ApplyUploadOptions(string a, string b, string c, string d, int e, string f, string g, string h, long i, bool j);
		void ApplyDownloadOptions(string a, string b, string c, string d, string e, bool f);
		void ApplyRetryOptions(string a, int b, string c);
		void ApplyTimeoutOptions(string a, string b, string c, int d);
		void ApplyChunkOptions(int a, long b, int c, byte[] d);
	}

	/// <summary>An error status a Drive request was answered with (the status and the service's message).</summary>
	internal class RequestException : ApiException {
		/// <summary>
		/// The code is the HTTP status as text (such as "404"), "400" for arguments refused before
		/// anything is sent, "500" for an unusable firewall type, or "HTTP" when no response
		/// arrived.
		/// </summary>
		public RequestException(string code, string message) : base(code, message) { }
	}

	/// <summary>
	/// The Drive v3 connection the Drive operations (DriveProviderBase) run on: the settings of its
	/// requests (Config "Name=Value" or a value by name; the host is HostName, https://www.googleapis.com
	/// by default; SetAuthorization the Authorization header, SetTimeout the timeout, the proxy SetProxy*, the
	/// firewall ResetFirewall/SetFirewall*, SetEventSink the object its certificate checks go to), the query values of the
	/// next requests (AddQueryValue; a q value narrows the query a call makes, until ClearQueryValues forgets them) and the
	/// calls: files (ListResources list, ListResourcesById by id, ListChildren the files in folders, CreateFolder create a folder, CreateFile create a
	/// file, uploading the content of SetLocalFile or SetContent when there is one, UpdateFile update a file, DeleteFile delete, DownloadFile download or export), permissions (ListPermissions list, ApplyPermissions apply the items ClearPermissionItems/SetPermission*
	/// made) and team drives (ListTeamDrives list, CreateTeamDrive create, DeleteTeamDrive delete), each with the rows it read.
	/// </summary>
	internal class HttpConnection {
		/// <summary>
		/// A resource with this MIME type is flagged as a folder, is created by CreateFolder, and
		/// is refused by DownloadFile.
		/// </summary>
		private const string FolderType = "application/vnd.google-apps.folder";
		/// <summary>
		/// Only used for certificate checks, and only when the object is an SslValidator; any other
		/// object leaves the system's answer in place.
		/// </summary>
		private object events;
		/// <summary>
		/// Names are matched case-insensitively; values are kept exactly as written after '=',
		/// untrimmed.
		/// </summary>
		private readonly Dictionary<string, string> config = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		private string authorization;
		/// <summary>
		/// In seconds; Send multiplies it by 1000, and a value of 0 or less leaves the request's
		/// own default.
		/// </summary>
		private int timeout = 60;
		private bool proxyAuto;
		private string proxyServer;
		/// <summary>
		/// A port of 0 or less falls back to 80 when the proxy is built.
		/// </summary>
		private int proxyPort = 80;
		/// <summary>
		/// With scheme 3 the proxy gets no credentials even when a user is set.
		/// </summary>
		private int proxyAuthScheme;
		private string proxyUser;
		private string proxyPassword;
		private int proxySsl;
		private string firewallHost;
		private int firewallPort;
		private string firewallUser;
		private string firewallPassword;
		/// <summary>
		/// Proxy accepts only type 1 and throws on any other type once a firewall host is set.
		/// </summary>
		private int firewallType;
		/// <summary>
		/// Kept in the order added, duplicates included; applied to each request until
		/// ClearQueryValues.
		/// </summary>
		private readonly List<KeyValuePair<string, string>> filters = new List<KeyValuePair<string, string>>();

		/// <summary>
		/// Each list call replaces its list; an empty page token means the first page, and after a
		/// call the token holds the next page's token or "" when the service gave none.
		/// </summary>
		private readonly List<XElement> resources = new List<XElement>();
		private string resourcesPageToken = "";
		private readonly List<XElement> children = new List<XElement>();
		private string childrenPageToken = "";
		private readonly List<XElement> teamDrives = new List<XElement>();
		private string teamDrivesPageToken = "";
		/// <summary>
		/// Holds both the permissions ListPermissions read and the items to apply, so listing
		/// discards items not yet applied and ClearPermissionItems discards a listing.
		/// </summary>
		private readonly List<Permission> permissions = new List<Permission>();
		private string permissionsPageToken = "";
		/// <summary>
		/// Grown by the indexed setters, but CreateFolder, CreateFile and UpdateFile only read
		/// index 0.
		/// </summary>
		private readonly List<Draft> drafts = new List<Draft>();
		private string localFile;
		private bool overwrite;
		/// <summary>
		/// Never null, because SetContent maps null to an empty array; it also receives downloaded
		/// bytes when no local file is set.
		/// </summary>
		private byte[] content = new byte[0];

		/// <summary>
		/// Turned on only by Config("TransferredRequest=On"); any other value turns it off.
		/// </summary>
		private bool logRequest;
		/// <summary>
		/// These five fields describe the last Send and are read back through Config by name.
		/// </summary>
		private string statusLine = "";
		private string sentHeaders = "";
		private string transferredRequest = "";
		private string transferredHeaders = "";
		private string transferredData = "";

		/// <summary>A permission read or to be applied: SetPermissionAction's action 1 adds, 2 updates the role, 3 deletes.</summary>
		private sealed class Permission {
			public string Id;
			public int Role;
			public int Type;
			public bool AllowFileDiscovery;
			public string EmailAddress;
			public string Domain;
			public int Action;
		}

		/// <summary>The properties of a file or folder to be created.</summary>
		private sealed class Draft {
			public string Description;
			public bool Starred;
			public bool Restricted;
			public string Parents;
		}

		/// <summary>
		/// The position is the integer role or type used by Permission, e.g. role 1 is "writer" and
		/// type 2 is "domain"; reordering changes those meanings.
		/// </summary>
		private static readonly string[] Roles = { "reader", "writer", "owner", "commenter", "organizer" };
		private static readonly string[] Types = { "user", "group", "domain", "anyone" };
		/// <summary>
		/// Position i is bit i of GetTeamDriveCapabilities, so appending keeps earlier bits stable
		/// but reordering does not.
		/// </summary>
		private static readonly string[] Capabilities = { "canAddChildren", "canChangeTeamDriveBackground", "canComment", "canCopy", "canDeleteTeamDrive", "canDownload",
			"canEdit", "canListChildren", "canManageMembers", "canReadRevisions", "canRemoveChildren", "canRename", "canRenameTeamDrive", "canShare" };

		// Settings.
		public void SetEventSink(object sink) { events = sink; }

		/// <summary>
		/// Without '=' it reads: the five exchange names give the last request's record, any other
		/// name its stored value or "". With '=' it stores under the trimmed name and returns "". A
		/// stored name that equals one of the five exchange names can't be read back, because the
		/// switch is checked first.
		/// </summary>
		public string Config(string setting) {
			if (setting == null) return "";
			int eq = setting.IndexOf('=');
			if (eq < 0) {
				switch (setting.Trim().ToLowerInvariant()) {
					case "statusline": return statusLine;
					case "sentheaders": return sentHeaders;
					case "transferredrequest": return transferredRequest;
					case "transferredheaders": return transferredHeaders;
					case "transferreddata": return transferredData;
				}
				string value;
				return config.TryGetValue(setting.Trim(), out value) ? value : "";
			}
			string name = setting.Substring(0, eq).Trim();
			string text = setting.Substring(eq + 1);
			// "TransferredRequest=On" is both stored and switches body logging on for later
			// requests.
			if (StringHelper.EqualsIgnoreCase(name, "TransferredRequest")) logRequest = StringHelper.EqualsIgnoreCase(text.Trim(), "On");
			config[name] = text;
			return "";
		}

		public void SetAuthorization(string value) { authorization = value; }
		public void SetTimeout(int seconds) { timeout = seconds; }
		public void SetProxyAutoDetect(bool value) { proxyAuto = value; }
		public void SetProxyServer(string value) { proxyServer = value; }
		public void SetProxyPort(int value) { proxyPort = value; }
		public void SetProxyAuthScheme(int value) { proxyAuthScheme = value; }
		public void SetProxyUser(string value) { proxyUser = value; }
		public void SetProxyPassword(string value) { proxyPassword = value; }
		public void SetProxySsl(int value) { proxySsl = value; }

		/// <summary>Forgets the firewall.</summary>
		public void ResetFirewall() {
			firewallHost = null;
			firewallPort = 0;
			firewallUser = null;
			firewallPassword = null;
			firewallType = 0;
		}
		public void SetFirewallHost(string host) { firewallHost = host; }
		public void SetFirewallPort(int port) { firewallPort = port; }
		public void SetFirewallUser(string user) { firewallUser = user; }
		public void SetFirewallPassword(string password) { firewallPassword = password; }
		public void SetFirewallType(int type) { firewallType = type; }

		/// <summary>A query value of the next requests.</summary>
		public void AddQueryValue(string name, string value) { filters.Add(new KeyValuePair<string, string>(name, value)); }

		/// <summary>Forgets the query values.</summary>
		public void ClearQueryValues() { filters.Clear(); }

		// Files.
		public void SetResourcesPageToken(string token) { resourcesPageToken = token ?? ""; }
		public string GetResourcesPageToken() { return resourcesPageToken; }
		public int GetResourceCount() { return resources.Count; }

		public void ListResources() {
			// Filtered, so AddQueryValue values are merged in, with a q value becoming the whole
			// query filter here since the call sets no q.
			List<KeyValuePair<string, string>> query = Query("supportsTeamDrives", "true", "fields", "*");
			if (resourcesPageToken.Length > 0) query.Add(new KeyValuePair<string, string>("pageToken", resourcesPageToken));
			XElement root = Json(Send("GET", "/drive/v3/files", query, null, true));
			resources.Clear();
			resources.AddRange(SheetsHttp.Items(root, "files"));
			// On the last page the token becomes "", so calling again without setting a token
			// restarts at the first page.
			resourcesPageToken = SheetsHttp.Text(root, "nextPageToken") ?? "";
		}

		/// <summary>The files of the ids (comma separated).</summary>
		public void ListResourcesById(string ids) {
			// Results gather in a local list, so if any id fails the earlier resources are left
			// untouched.
			List<XElement> found = new List<XElement>();
			foreach (string id in ErrorContext.KY(ids ?? "", ",")) {
				if (ErrorContext.fY(id)) continue;
				// One GET per id, unfiltered: only the non-q query values are added. Blank ids,
				// e.g. in "a,,b", are skipped.
				found.Add(Json(Send("GET", "/drive/v3/files/" + Uri.EscapeDataString(id.Trim()), Query("supportsTeamDrives", "true", "fields", "*"), null, false)));
			}
			resources.Clear();
			resources.AddRange(found);
			// A lookup by id has no paging, so the token is cleared.
			resourcesPageToken = "";
		}

		/// <summary>The files in the folders of the ids (comma separated): GetChildCount counts them, GetChildId and GetChildLink give their id and link, GetChildrenPageToken the next page's token.</summary>
		public void ListChildren(string parentIds) {
			// For ids "a, b" this builds "'a' in parents or 'b' in parents"; Send may then wrap it
			// with a q filter as "(…) and (filter)".
			StringBuilder q = new StringBuilder();
			foreach (string id in ErrorContext.KY(parentIds ?? "", ",")) {
				if (ErrorContext.fY(id)) continue;
				if (q.Length > 0) q.Append(" or ");
				q.Append('\'').Append(id.Trim()).Append("' in parents");
			}
			// Thrown before any request when every id is blank or the argument is empty.
			if (q.Length == 0) throw new RequestException("400", "Must supply at least one folder Id when calling this method.");
			List<KeyValuePair<string, string>> query = Query("supportsTeamDrives", "true", "fields", "*", "q", q.ToString());
			if (childrenPageToken.Length > 0) query.Add(new KeyValuePair<string, string>("pageToken", childrenPageToken));
			XElement root = Json(Send("GET", "/drive/v3/files", query, null, true));
			children.Clear();
			children.AddRange(SheetsHttp.Items(root, "files"));
			childrenPageToken = SheetsHttp.Text(root, "nextPageToken") ?? "";
		}

		public int GetChildCount() { return children.Count; }
		/// <summary>
		/// Indexes are not checked here; an index outside the last listing makes the List indexer
		/// throw.
		/// </summary>
		public string GetChildId(int index) { return SheetsHttp.Text(children[index], "id"); }
		public string GetChildLink(int index) { return SheetsHttp.Text(children[index], "webViewLink"); }
		public string GetChildrenPageToken() { return childrenPageToken; }

		public string GetResourceId(int x) { return SheetsHttp.Text(resources[x], "id"); }
		/// <summary>
		/// 1 for a folder, 0 for anything else, including a resource with no mimeType.
		/// </summary>
		public int GetResourceFolderFlag(int x) { return GetResourceMimeType(x) == FolderType ? 1 : 0; }
		public string GetResourceName(int x) { return SheetsHttp.Text(resources[x], "name"); }
		public string GetResourceDescription(int x) { return SheetsHttp.Text(resources[x], "description"); }
		public string GetResourceExtension(int x) { return SheetsHttp.Text(resources[x], "fileExtension"); }
		public string GetResourceMimeType(int x) { return SheetsHttp.Text(resources[x], "mimeType"); }
		public string GetResourceCreatedTime(int x) { return SheetsHttp.Text(resources[x], "createdTime"); }
		public string GetResourceModifiedTime(int x) { return SheetsHttp.Text(resources[x], "modifiedTime"); }
		public long GetResourceSize(int x) { return ErrorContext.ToInt(SheetsHttp.Text(resources[x], "size"), 0); }
		public string GetResourceOwnerName(int x) { return Owner(x, "displayName"); }
		public string GetResourceOwnerEmail(int x) { return Owner(x, "emailAddress"); }
		public bool GetResourceStarred(int x) { return ErrorContext.ToBool(SheetsHttp.Text(resources[x], "starred"), false); }
		public bool GetResourceTrashed(int x) { return ErrorContext.ToBool(SheetsHttp.Text(resources[x], "trashed"), false); }
		public bool GetResourceViewed(int x) { return ErrorContext.ToBool(SheetsHttp.Text(resources[x], "viewedByMe"), false); }
		public string GetResourceTeamDriveId(int x) { return SheetsHttp.Text(resources[x], "teamDriveId"); }

		/// <summary>
		/// Gives the parent ids joined with commas, e.g. "p1,p2", or "" when the file lists none.
		/// </summary>
		public string GetResourceParentIds(int x) {
			List<string> ids = new List<string>();
			foreach (XElement parent in SheetsHttp.Items(resources[x], "parents")) ids.Add(parent.Value);
			return string.Join(",", ids.ToArray());
		}

		/// <summary>
		/// Reads only the first owner and gives null when the owners array is empty or missing.
		/// </summary>
		private string Owner(int x, string field) {
			foreach (XElement owner in SheetsHttp.Items(resources[x], "owners")) return SheetsHttp.Text(owner, field);
			return null;
		}

		/// <summary>Starts the properties of a new file or folder (SetDraftDescription description, SetDraftStarred starred, SetDraftRestricted restricted, SetDraftParents parents).</summary>
		public void ClearDrafts() { drafts.Clear(); }
		public void SetDraftDescription(int index, string value) { DraftAt(index).Description = value; }
		public void SetDraftStarred(int index, bool value) { DraftAt(index).Starred = value; }
		public void SetDraftRestricted(int index, bool value) { DraftAt(index).Restricted = value; }
		public void SetDraftParents(int index, string value) { DraftAt(index).Parents = value; }

		/// <summary>
		/// Grows the list with empty drafts so any index can be set; setting index 2 on an empty
		/// list creates three drafts.
		/// </summary>
		private Draft DraftAt(int index) {
			while (drafts.Count <= index) drafts.Add(new Draft());
			return drafts[index];
		}

		/// <summary>Creates a folder in the parents (comma separated) and gives its id.</summary>
		public string CreateFolder(string name, string parentIds) {
			if (ErrorContext.fY(name)) throw new RequestException("400", "Must specify a name when calling this method.");
			// Draft 0 is used only when the IncludeFolderProperties setting is "true" (any case),
			// and then only its description and starred flag; the parents come from the argument.
			Draft draft = StringHelper.EqualsIgnoreCase(Config("IncludeFolderProperties"), "true") && drafts.Count > 0 ? drafts[0] : null;
			BatchBuilder body = new BatchBuilder();
			body.h("/json/name", name, CategoryCatalog<CategoryKind>.G);
			body.h("/json/mimeType", FolderType, CategoryCatalog<CategoryKind>.G);
			Parents(body, parentIds);
			if (draft != null) {
				if (!ErrorContext.fY(draft.Description)) body.h("/json/description", draft.Description, CategoryCatalog<CategoryKind>.G);
				if (draft.Starred) body.h("/json/starred", "true", CategoryCatalog<CategoryKind>.y);
			}
			// Unfiltered POST; the new folder's id is read from the answer's "id".
			return SheetsHttp.Text(Json(Send("POST", "/drive/v3/files", Query("supportsTeamDrives", "true"), body.ToString(), false)), "id");
		}

		/// <summary>Creates a file of a type (a spreadsheet: application/vnd.google-apps.spreadsheet) with the properties of ClearDrafts and gives its id.</summary>
		public string CreateFile(string name, string mimeType) {
			if (ErrorContext.fY(name)) throw new RequestException("400", "Must specify a file name to use as the new resource name when calling this method.");
			// Without a draft the defaults apply: not starred, and viewersCanCopyContent true.
			Draft draft = drafts.Count > 0 ? drafts[0] : new Draft();
			BatchBuilder body = new BatchBuilder();
			body.h("/json/name", name, CategoryCatalog<CategoryKind>.G);
			if (!ErrorContext.fY(mimeType)) body.h("/json/mimeType", mimeType, CategoryCatalog<CategoryKind>.G);
			if (!ErrorContext.fY(draft.Description)) body.h("/json/description", draft.Description, CategoryCatalog<CategoryKind>.G);
			body.h("/json/starred", draft.Starred ? "true" : "false", CategoryCatalog<CategoryKind>.y);
			// Restricted is inverted: a restricted draft sends viewersCanCopyContent false.
			body.h("/json/viewersCanCopyContent", draft.Restricted ? "false" : "true", CategoryCatalog<CategoryKind>.y);
			Parents(body, draft.Parents);
			// With content the metadata goes through a resumable upload and the id comes from the
			// PUT's answer; without content the metadata alone is POSTed.
			byte[] media = Media();
			return SheetsHttp.Text(Json(media != null ? Upload("POST", null, body.ToString(), media) : Send("POST", "/drive/v3/files", Query("supportsTeamDrives", "true"), body.ToString(), false)), "id");
		}

		/// <summary>Updates a file: its name, the properties of ClearDrafts and, when there is content to upload, its type and content; gives its id.</summary>
		public string UpdateFile(string id, string name, string mimeType) {
			if (ErrorContext.fY(id)) throw new RequestException("400", "Must specify a resource Id when calling this method.");
			// Starred is always sent, so an update without a draft sets the file's starred flag to
			// false.
			Draft draft = drafts.Count > 0 ? drafts[0] : new Draft();
			byte[] media = Media();
			BatchBuilder body = new BatchBuilder();
			if (!ErrorContext.fY(name)) body.h("/json/name", name, CategoryCatalog<CategoryKind>.G);
			// The type is sent only together with new content; without content the mimeType
			// argument is ignored.
			if (media != null && !ErrorContext.fY(mimeType)) body.h("/json/mimeType", mimeType, CategoryCatalog<CategoryKind>.G);
			if (!ErrorContext.fY(draft.Description)) body.h("/json/description", draft.Description, CategoryCatalog<CategoryKind>.G);
			body.h("/json/starred", draft.Starred ? "true" : "false", CategoryCatalog<CategoryKind>.y);
			return SheetsHttp.Text(Json(media != null ? Upload("PATCH", id, body.ToString(), media) : Send("PATCH", "/drive/v3/files/" + Uri.EscapeDataString(id), Query("supportsTeamDrives", "true"), body.ToString(), false)), "id");
		}

		/// <summary>The content an upload sends: the local file SetLocalFile names, else the bytes SetContent was given; null when there is none.</summary>
		private byte[] Media() {
			// The local file wins over SetContent's bytes; environment variables are expanded,
			// e.g. "%TEMP%\data.csv". The same localFile is also DownloadFile's target.
			if (!ErrorContext.fY(localFile)) return File.ReadAllBytes(Environment.ExpandEnvironmentVariables(localFile));
			return content.Length > 0 ? content : null;
		}

		/// <summary>
		/// A resumable upload: the metadata starts an upload session (POST a new file, PATCH a file's
		/// under /upload), whose address the answer's Location header gives; the content is PUT there.
		/// </summary>
		private byte[] Upload(string method, string id, string metadata, byte[] media) {
			// The first request only opens the session; its response headers land in
			// transferredHeaders, so the Location read must follow it directly.
			Send(method, "/upload/drive/v3/files" + (ErrorContext.fY(id) ? "" : "/" + Uri.EscapeDataString(id)), Query("supportsTeamDrives", "true", "uploadType", "resumable"), metadata, false);
			// Matches a header line starting "Location:" in any case and keeps the URL up to the
			// first whitespace.
			string session = System.Text.RegularExpressions.Regex.Match(transferredHeaders, "^Location:\\s*(\\S+)", System.Text.RegularExpressions.RegexOptions.Multiline | System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups[1].Value;
			// The session URL is absolute, so Send uses it as it is; the empty query only gains
			// the non-q query values.
			return Send("PUT", session, new List<KeyValuePair<string, string>>(), media, "application/octet-stream", false);
		}

		private static void Parents(BatchBuilder body, string parentIds) {
			// The index counts only non-blank ids: "a,,b" gives parents[0]=a and parents[1]=b.
			int i = 0;
			foreach (string id in ErrorContext.KY(parentIds ?? "", ","))
				if (!ErrorContext.fY(id)) body.h("/json/parents[" + (i++) + "]", id.Trim(), CategoryCatalog<CategoryKind>.G);
		}

		public void DeleteFile(string id) {
			if (ErrorContext.fY(id)) throw new RequestException("400", "Must specify a resource Id when calling this method.");
			Send("DELETE", "/drive/v3/files/" + Uri.EscapeDataString(id), Query("supportsTeamDrives", "true"), null, false);
		}

		/// <summary>Where a download is written (none: it is kept, GetContent gives it) and whether a file there may be replaced.</summary>
		public void SetLocalFile(string file) { localFile = file; }
		public void SetOverwrite(bool value) { overwrite = value; }
		public byte[] GetContent() { return content; }
		public void SetContent(byte[] data) { content = data ?? new byte[0]; }

		/// <summary>
		/// Downloads a file; a Google document is exported in the format given (its Office
		/// format when none is given). A folder can't be downloaded.
		/// </summary>
		public void DownloadFile(string id, string format) {
			if (ErrorContext.fY(id)) throw new RequestException("400", "Must specify a resource Id when calling this method.");
			string path = "/drive/v3/files/" + Uri.EscapeDataString(id);
			// Reads the metadata first, because the MIME type decides between export and a plain
			// media download.
			string type = SheetsHttp.Text(Json(Send("GET", path, Query("supportsTeamDrives", "true", "fields", "*"), null, false)), "mimeType") ?? "";
			if (type == FolderType) throw new RequestException("400", "The specified resource is a folder and cannot be downloaded.");
			byte[] bytes;
			// Google-native documents have no stored bytes and are exported; every other type is
			// fetched with alt=media.
			if (type.StartsWith("application/vnd.google-apps.", StringComparison.Ordinal)) {
				if (ErrorContext.fY(format)) format = ExportFormat(type);
				bytes = Send("GET", path + "/export", Query("mimeType", format), null, false);
			} else {
				bytes = Send("GET", path, Query("alt", "media", "supportsTeamDrives", "true"), null, false);
			}
			content = bytes;
			// When a local file is set the bytes are written there and content is emptied; an
			// existing file is refused unless SetOverwrite(true) was called.
			if (!ErrorContext.fY(localFile)) {
				string file = Environment.ExpandEnvironmentVariables(localFile);
				if (File.Exists(file) && !overwrite) throw new RequestException("400", "The local file " + file + " already exists.");
				File.WriteAllBytes(file, bytes);
				content = new byte[0];
			}
		}

		/// <summary>
		/// Documents and presentations map to their Office formats and drawings to PNG; every other
		/// native type, spreadsheets included, maps to the xlsx type.
		/// </summary>
		private static string ExportFormat(string type) {
			switch (type) {
				case "application/vnd.google-apps.document": return "application/vnd.openxmlformats-officedocument.wordprocessingml.document";
				case "application/vnd.google-apps.presentation": return "application/vnd.openxmlformats-officedocument.presentationml.presentation";
				case "application/vnd.google-apps.drawing": return "image/png";
				default: return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet";
			}
		}

		// Permissions.
		public void SetPermissionsPageToken(string token) { permissionsPageToken = token ?? ""; }
		public string GetPermissionsPageToken() { return permissionsPageToken; }
		public int GetPermissionCount() { return permissions.Count; }

		public void ListPermissions(string id) {
			if (ErrorContext.fY(id)) throw new RequestException("400", "Must specify a file, folder, or team drive Id when calling this method.");
			List<KeyValuePair<string, string>> query = Query("supportsTeamDrives", "true", "fields", "*");
			if (permissionsPageToken.Length > 0) query.Add(new KeyValuePair<string, string>("pageToken", permissionsPageToken));
			// Filtered GET of one page of the file's permissions; the results replace any pending
			// permission items.
			XElement root = Json(Send("GET", "/drive/v3/files/" + Uri.EscapeDataString(id) + "/permissions", query, null, true));
			permissions.Clear();
			foreach (XElement item in SheetsHttp.Items(root, "permissions")) {
				Permission p = new Permission();
				p.Id = SheetsHttp.Text(item, "id");
				// Array.IndexOf gives -1 for a role or type missing from the tables.
				p.Role = Array.IndexOf(Roles, SheetsHttp.Text(item, "role"));
				p.Type = Array.IndexOf(Types, SheetsHttp.Text(item, "type"));
				p.AllowFileDiscovery = ErrorContext.ToBool(SheetsHttp.Text(item, "allowFileDiscovery"), false);
				p.EmailAddress = SheetsHttp.Text(item, "emailAddress");
				p.Domain = SheetsHttp.Text(item, "domain");
				permissions.Add(p);
			}
			permissionsPageToken = SheetsHttp.Text(root, "nextPageToken") ?? "";
		}

		/// <summary>
		/// The only permission getter that checks its index, giving null past the end.
		/// </summary>
		public string GetPermissionId(int x) { return x < permissions.Count ? permissions[x].Id : null; }
		public int GetPermissionRole(int x) { return permissions[x].Role; }
		public int GetPermissionType(int x) { return permissions[x].Type; }
		public bool GetPermissionAllowFileDiscovery(int x) { return permissions[x].AllowFileDiscovery; }
		public string GetPermissionEmail(int x) { return permissions[x].EmailAddress; }
		public string GetPermissionDomain(int x) { return permissions[x].Domain; }

		/// <summary>Starts the permission items to apply.</summary>
		public void ClearPermissionItems() { permissions.Clear(); }
		public void SetPermissionRole(int index, int role) { PermissionAt(index).Role = role; }
		public void SetPermissionType(int index, int type) { PermissionAt(index).Type = type; }
		public void SetPermissionAllowFileDiscovery(int index, bool allow) { PermissionAt(index).AllowFileDiscovery = allow; }
		public void SetPermissionEmail(int index, string email) { PermissionAt(index).EmailAddress = email; }
		public void SetPermissionDomain(int index, string domain) { PermissionAt(index).Domain = domain; }
		public void SetPermissionId(int index, string id) { PermissionAt(index).Id = id; }
		public void SetPermissionAction(int index, int action) { PermissionAt(index).Action = action; }

		private Permission PermissionAt(int index) {
			while (permissions.Count <= index) permissions.Add(new Permission());
			return permissions[index];
		}

		/// <summary>Applies each permission item to the file: an added one takes the id the service gives it.</summary>
		public void ApplyPermissions(string id) {
			if (ErrorContext.fY(id)) throw new RequestException("400", "Must specify a resource Id when calling this method.");
			string path = "/drive/v3/files/" + Uri.EscapeDataString(id) + "/permissions";
			for (int i = 0; i < permissions.Count; i++) {
				Permission p = permissions[i];
				if (p.Action == 0) continue;
				try {
					if (p.Action == 3) {
						Send("DELETE", path + "/" + Uri.EscapeDataString(p.Id ?? ""), Query("supportsTeamDrives", "true"), null, false);
					} else {
						BatchBuilder body = new BatchBuilder();
						body.h("/json/role", Roles[p.Role], CategoryCatalog<CategoryKind>.G);
						if (p.Action == 1) {
							body.h("/json/type", Types[p.Type], CategoryCatalog<CategoryKind>.G);
							// Types 0 and 1 (user, group) send an email address; type 2 (domain)
							// sends the domain, and types 2 and 3 send allowFileDiscovery.
							if (p.Type <= 1) body.h("/json/emailAddress", p.EmailAddress, CategoryCatalog<CategoryKind>.G);
							else {
								if (p.Type == 2) body.h("/json/domain", p.Domain, CategoryCatalog<CategoryKind>.G);
								body.h("/json/allowFileDiscovery", p.AllowFileDiscovery ? "true" : "false", CategoryCatalog<CategoryKind>.y);
							}
							p.Id = SheetsHttp.Text(Json(Send("POST", path, Query("supportsTeamDrives", "true"), body.ToString(), true)), "id");
						} else {
							Send("PATCH", path + "/" + Uri.EscapeDataString(p.Id ?? ""), Query("supportsTeamDrives", "true"), body.ToString(), true);
						}
					}
				} catch (ApiException e) {
					// The status code is kept and the index added; earlier items were already
					// applied and reset to action 0, so a repeat call only resends the failed and
					// later items.
					throw new RequestException(e.GetCode(), "The following error occurred while processing the Permission item at index " + i + ": " + e.Message);
				}
				p.Action = 0;
			}
		}

		// Team drives.
		public void SetTeamDrivesPageToken(string token) { teamDrivesPageToken = token ?? ""; }
		public string GetTeamDrivesPageToken() { return teamDrivesPageToken; }
		public int GetTeamDriveCount() { return teamDrives.Count; }

		public void ListTeamDrives() {
			// Unlike the file calls, no supportsTeamDrives value is sent here.
			List<KeyValuePair<string, string>> query = Query("fields", "*");
			if (teamDrivesPageToken.Length > 0) query.Add(new KeyValuePair<string, string>("pageToken", teamDrivesPageToken));
			XElement root = Json(Send("GET", "/drive/v3/teamdrives", query, null, true));
			teamDrives.Clear();
			teamDrives.AddRange(SheetsHttp.Items(root, "teamDrives"));
			teamDrivesPageToken = SheetsHttp.Text(root, "nextPageToken") ?? "";
		}

		public string GetTeamDriveId(int x) { return SheetsHttp.Text(teamDrives[x], "id"); }
		public string GetTeamDriveName(int x) { return SheetsHttp.Text(teamDrives[x], "name"); }
		public string GetTeamDriveCreatedTime(int x) { return SheetsHttp.Text(teamDrives[x], "createdTime"); }

		/// <summary>The capabilities of a team drive as bits, canAddChildren the lowest.</summary>
		public int GetTeamDriveCapabilities(int x) {
			// Each true capability sets its bit: canComment (bit 2) and canCopy (bit 3) give 4 | 8
			// = 12.
			int bits = 0;
			for (int i = 0; i < Capabilities.Length; i++)
				if (ErrorContext.ToBool(SheetsHttp.Text(teamDrives[x], "capabilities", Capabilities[i]), false)) bits |= 1 << i;
			return bits;
		}

		public string CreateTeamDrive(string name, string requestId) {
			if (ErrorContext.fY(name)) throw new RequestException("400", "Must specify a name when calling this method.");
			BatchBuilder body = new BatchBuilder();
			body.h("/json/name", name, CategoryCatalog<CategoryKind>.G);
			// The requestId is sent as a query value, and the new drive's id is read from the
			// answer.
			return SheetsHttp.Text(Json(Send("POST", "/drive/v3/teamdrives", Query("requestId", requestId), body.ToString(), false)), "id");
		}

		public void DeleteTeamDrive(string id) {
			if (ErrorContext.fY(id)) throw new RequestException("400", "Must specify a team drive Id when calling this method.");
			// Unfiltered with an empty query, so only the non-q query values are added.
			Send("DELETE", "/drive/v3/teamdrives/" + Uri.EscapeDataString(id), new List<KeyValuePair<string, string>>(), null, false);
		}

		// Requests.
		private static List<KeyValuePair<string, string>> Query(params string[] pairs) {
			List<KeyValuePair<string, string>> query = new List<KeyValuePair<string, string>>();
			// Pairs are read two at a time; a trailing name without a value is dropped, e.g.
			// ("a","1","b") gives only a=1.
			for (int i = 0; i + 1 < pairs.Length; i += 2) query.Add(new KeyValuePair<string, string>(pairs[i], pairs[i + 1]));
			return query;
		}

		private static XElement Json(byte[] body) {
			// An empty or missing body gives an empty root element, so field reads on a bodiless
			// answer, such as a DELETE's, still have something to work on.
			return body == null || body.Length == 0 ? new XElement("root") : SheetsHttp.Parse(Encoding.UTF8.GetString(body));
		}

		/// <summary>
		/// Sends a request to the host and gives the body of its answer. With filters, the query
		/// values of AddQueryValue join the call's own: a q value narrows the call's q ("(q) and (value)"), the
		/// others are added where the call sets none.
		/// </summary>
		private byte[] Send(string method, string path, List<KeyValuePair<string, string>> query, string body, bool filtered) {
			// A text body is sent as UTF-8 JSON; a null body sends no content.
			return Send(method, path, query, body == null ? null : Encoding.UTF8.GetBytes(body), "application/json; charset=UTF-8", filtered);
		}

		/// <summary>Sends a request whose body is the bytes given, of the content type given; a path that is an absolute URL (an upload session's) is sent as it is.</summary>
		private byte[] Send(string method, string path, List<KeyValuePair<string, string>> query, byte[] sent, string contentType, bool filtered) {
			// Filtered: a filter key the call lacks is added, and a non-empty q filter wraps the
			// call's q, e.g. "('a' in parents) and (trashed = false)"; other keys the call already
			// set keep their values.
			if (filtered) {
				foreach (KeyValuePair<string, string> filter in filters) {
					int at = query.FindIndex(delegate(KeyValuePair<string, string> e) { return e.Key == filter.Key; });
					if (at < 0) query.Add(filter);
					else if (filter.Key == "q" && !ErrorContext.fY(filter.Value)) query[at] = new KeyValuePair<string, string>("q", "(" + query[at].Value + ") and (" + filter.Value + ")");
				}
			} else {
				// Unfiltered: q filters are dropped and the other keys are added only where the
				// call has none.
				foreach (KeyValuePair<string, string> filter in filters)
					if (filter.Key != "q" && query.FindIndex(delegate(KeyValuePair<string, string> e) { return e.Key == filter.Key; }) < 0) query.Add(filter);
			}
			StringBuilder url = new StringBuilder(path.StartsWith("https://") || path.StartsWith("http://") ? "" : ErrorContext.YI(Config("HostName"), "https://www.googleapis.com").TrimEnd('/')).Append(path);
			// Each key and value is escaped with EscapeDataString, so "x in parents" becomes
			// "x%20in%20parents"; the first pair follows '?' and the rest follow '&'.
			for (int i = 0; i < query.Count; i++)
				url.Append(i == 0 ? '?' : '&').Append(Uri.EscapeDataString(query[i].Key)).Append('=').Append(Uri.EscapeDataString(query[i].Value ?? ""));

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url.ToString());
			request.Method = method;
			// 60 seconds becomes 60000 milliseconds.
			if (timeout > 0) request.Timeout = timeout * 1000;
			if (!ErrorContext.fY(Config("UserAgent"))) request.UserAgent = Config("UserAgent");
			// Only the text "false" (any case) turns keep-alive off.
			if (StringHelper.EqualsIgnoreCase(Config("KeepAlive"), "false")) request.KeepAlive = false;
			if (!ErrorContext.fY(authorization)) request.Headers[HttpRequestHeader.Authorization] = authorization;
			request.Proxy = Proxy();
			if (!ErrorContext.fY(Config("ProxyAuthorization"))) request.Headers["Proxy-Authorization"] = Config("ProxyAuthorization");
			// The callback is set per request, so a sink set with SetEventSink applies from the
			// next request on.
			request.ServerCertificateValidationCallback = Validate;
			if (sent != null) {
				request.ContentType = contentType;
				request.ContentLength = sent.Length;
			}
			// The body is recorded as UTF-8 text only when logging is on and there is a body;
			// otherwise it is cleared.
			transferredRequest = logRequest && sent != null ? Encoding.UTF8.GetString(sent) : "";
			// Recorded before the body is written, with the headers set at this point.
			sentHeaders = method + " " + url + "\r\n" + request.Headers;
			if (sent != null) using (Stream stream = request.GetRequestStream()) stream.Write(sent, 0, sent.Length);

			HttpWebResponse response;
			try {
				response = (HttpWebResponse)request.GetResponse();
			} catch (WebException e) {
				response = e.Response as HttpWebResponse;
				if (response == null) throw new RequestException("HTTP", e.Message);
			}
			byte[] answer;
			using (response) {
				// The whole body is read before the status check, so an error answer's JSON
				// message can be reported.
				using (Stream stream = response.GetResponseStream())
				using (MemoryStream copy = new MemoryStream()) {
					stream.CopyTo(copy);
					answer = copy.ToArray();
				}
				int status = (int)response.StatusCode;
				statusLine = "HTTP/" + response.ProtocolVersion + " " + status + " " + response.StatusDescription;
				transferredHeaders = response.Headers.ToString();
				// Every answer is recorded as text, binary downloads included.
				transferredData = Encoding.UTF8.GetString(answer);
				if (status >= 400) {
					string message = null;
					// A body that doesn't parse as JSON is ignored here, and the status
					// description is used instead.
					try { message = SheetsHttp.Text(Json(answer), "error", "message"); } catch (Exception) { }
					// The message starts with the status in brackets, e.g. "[404] " followed by
					// the service's message.
					throw new RequestException(status.ToString(CultureInfo.InvariantCulture), "[" + status + "] " + ErrorContext.YI(message, response.StatusDescription));
				}
			}
			return answer;
		}

		/// <summary>The proxy of a request: the system's (SetProxyAutoDetect), the proxy server, or a tunnelling firewall.</summary>
		private IWebProxy Proxy() {
			// Checked in order: system proxy detection, then the proxy server, then the firewall,
			// then the default proxy.
			if (proxyAuto) return WebRequest.GetSystemWebProxy();
			if (!ErrorContext.fY(proxyServer)) {
				WebProxy proxy = new WebProxy(proxyServer, proxyPort > 0 ? proxyPort : 80);
				if (!ErrorContext.fY(proxyUser) && proxyAuthScheme != 3) proxy.Credentials = new NetworkCredential(proxyUser, proxyPassword);
				return proxy;
			}
			if (!ErrorContext.fY(firewallHost)) {
				// Thrown on every request while a firewall host is set with a type other than 1.
				if (firewallType != 1) throw new RequestException("500", "Only a tunnelling firewall (FirewallType TUNNEL) can be used by this build.");
				WebProxy tunnel = new WebProxy(firewallHost, firewallPort > 0 ? firewallPort : 80);
				if (!ErrorContext.fY(firewallUser)) tunnel.Credentials = new NetworkCredential(firewallUser, firewallPassword);
				return tunnel;
			}
			return WebRequest.DefaultWebProxy;
		}

		/// <summary>The server's certificate is checked by the object the events go to (SslValidator), the system's answer as its default.</summary>
		private bool Validate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors) {
			// The array lets the validator change the answer; the default accepts only a chain
			// with no SSL policy errors.
			bool[] accept = { errors == SslPolicyErrors.None };
			SslValidator validator = events as SslValidator;
			// The validator is called only when a certificate was presented; it receives the raw
			// certificate, subject, issuer and the policy errors as text.
			if (validator != null && certificate != null)
				validator.ValidateCertificate(certificate.GetRawCertData(), certificate.Subject, certificate.Issuer, errors.ToString(), accept);
			return accept[0];
		}
	}
}

using System;
using System.Net;

namespace ODataProvider
{
	/// <summary>The error a client component raises: the code and message of its SOAP client's error (909: an item of a batch failed).</summary>
	internal class BatchException : Exception
	{
		private readonly int code;

		public BatchException(int code, string message, Exception inner) : base(message, inner) { this.code = code; }

		/// <summary>The error code.</summary>
		public int G() { return this.code; }
	}

	/// <summary>The error an operation raises over a client error or with its own message.</summary>
	internal class ClientException : CompileException
	{
		public ClientException(string message) : base("", message) { }

		public ClientException(Exception inner) : base("", inner == null ? "" : inner.Message, inner) { }
	}

	/// <summary>
	/// The client component an operation configures (URL, timeout, credentials, authentication
	/// scheme, free-form settings, firewall, proxy, client certificate) over one of the SOAP clients;
	/// each component names these steps as its callers do. The proxy and a TUNNEL firewall go to the
	/// transfer as a System.Net.WebProxy; the other settings go to the SOAP client as given.
	/// </summary>
	internal abstract class ClientComponent<T> where T : SharePointSoapClient
	{
		protected internal readonly T client;
		private string firewallHost = "", firewallUser = "", firewallPassword = "";
		private int firewallPort, firewallType;
		private string proxyServer = "", proxyUser = "", proxyPassword = "";
		private int proxyPort = 80, proxySsl, proxyScheme;
		private bool proxyAuto;

		protected ClientComponent(T client) { this.client = client; }

		protected void SetUrl(string url) { this.client.SetSiteUrl(url ?? ""); }
		protected void SetTimeout(int seconds) { this.client.bj(seconds); }
		protected void SetUser(string user) { this.client.SetMethodName(user ?? ""); }
		protected void SetPassword(string password) { this.client.SetMethodNamespace(password ?? ""); }
		protected void SetAuthScheme(int scheme) { this.client.SetState(scheme); }
		protected int GetAuthScheme() { return this.client.GetAuthenticationMode(); }

		/// <summary>Reads or writes a setting given as "Name" or "Name=value"; a client error becomes a BatchException.</summary>
		protected string Configure(string setting)
		{
			try { return this.client.Config(setting); }
			catch (DirectoryException ex) { throw new BatchException(ex.G(), ex.Message, ex); }
		}

		/// <summary>Runs a request of the SOAP client; its error becomes a BatchException.</summary>
		protected void Run(Action request)
		{
			try { request(); }
			catch (DirectoryException ex) { throw new BatchException(ex.G(), ex.Message, ex); }
		}

		protected void ResetFirewall() { this.firewallHost = this.firewallUser = this.firewallPassword = ""; this.firewallPort = this.firewallType = 0; ApplyProxy(); }
		protected void SetFirewallHost(string host) { this.firewallHost = host ?? ""; ApplyProxy(); }
		protected void SetFirewallPort(int port) { this.firewallPort = port; ApplyProxy(); }
		protected void SetFirewallUser(string user) { this.firewallUser = user ?? ""; ApplyProxy(); }
		protected void SetFirewallPassword(string password) { this.firewallPassword = password ?? ""; ApplyProxy(); }
		/// <summary>0 none, 1 tunnel, 2 SOCKS4, 3 SOCKS5.</summary>
		protected void SetFirewallType(int type) { this.firewallType = type; this.client.GD(new object[] { type, this.firewallHost, this.firewallPort }); ApplyProxy(); }

		protected void ResetProxy() { this.proxyServer = this.proxyUser = this.proxyPassword = ""; this.proxyPort = 80; this.proxyAuto = false; ApplyProxy(); }
		protected void SetProxyServer(string server) { this.proxyServer = server ?? ""; ApplyProxy(); }
		protected void SetProxyPort(int port) { this.proxyPort = port > 0 ? port : 80; ApplyProxy(); }
		protected void SetProxyUser(string user) { this.proxyUser = user ?? ""; ApplyProxy(); }
		protected void SetProxyPassword(string password) { this.proxyPassword = password ?? ""; ApplyProxy(); }
		/// <summary>0 auto, 1 always, 2 never, 3 tunnel.</summary>
		protected void SetProxySsl(int type) { this.proxySsl = type; }
		/// <summary>0 Basic, 1 Digest, 2 proprietary, 3 none, 4 NTLM, 5 Negotiate.</summary>
		protected void SetProxyAuthScheme(int scheme) { this.proxyScheme = scheme; ApplyProxy(); }
		protected void SetProxyAuto(bool auto) { this.proxyAuto = auto; ApplyProxy(); }

		/// <summary>The client certificate: its store type, store (file or name), password and subject.</summary>
		protected void SetClientCertificate(int type, string store, string password, string subject)
		{
			this.client.l(new object[] { type, store, password, subject });
		}

		/// <summary>The proxy the transfer goes through: the proxy server, else a TUNNEL firewall, else the system's when auto, else none set.</summary>
		private void ApplyProxy()
		{
			WebProxy proxy = null;
			if (this.proxyServer.Length > 0)
			{
				proxy = new WebProxy(this.proxyServer, this.proxyPort);
				if (this.proxyUser.Length > 0 && this.proxyScheme != 3) proxy.Credentials = new NetworkCredential(this.proxyUser, this.proxyPassword);
			}
			else if (this.firewallHost.Length > 0 && this.firewallType == 1)
			{
				proxy = new WebProxy(this.firewallHost, this.firewallPort > 0 ? this.firewallPort : 80);
				if (this.firewallUser.Length > 0) proxy.Credentials = new NetworkCredential(this.firewallUser, this.firewallPassword);
			}
			if (proxy != null) this.client.rN(proxy);
			else if (this.proxyAuto) this.client.rN(WebRequest.DefaultWebProxy);
		}
	}

	/// <summary>
	/// The list item component: the items of a list to add, update or delete in one
	/// UpdateListItems batch (each item its field slots, a name and a value each), over ListItemsClient.
	/// </summary>
	internal sealed class IOptionWriterPublic : ClientComponent<ListItemsClient>
	{
		public IOptionWriterPublic(object owner) : base(new ListItemsClient(owner, owner)) { }

		public void Pg(string url) { SetUrl(url); }
		public void Pi(int seconds) { SetTimeout(seconds); }
		public void PR(string user) { SetUser(user); }
		public void Pt(string password) { SetPassword(password); }
		public string Pe(string setting) { return Configure(setting); }
		public void P(int scheme) { SetAuthScheme(scheme); }
		public int a() { return GetAuthScheme(); }
		public void Y() { ResetFirewall(); }
		public void F(string host) { SetFirewallHost(host); }
		public void O(int port) { SetFirewallPort(port); }
		public void s(string user) { SetFirewallUser(user); }
		public void W(string password) { SetFirewallPassword(password); }
		public void m(int type) { SetFirewallType(type); }
		public void h() { ResetProxy(); }
		public void PA(string server) { SetProxyServer(server); }
		public void PW(int port) { SetProxyPort(port); }
		public void Ps(string user) { SetProxyUser(user); }
		public void PF(string password) { SetProxyPassword(password); }
		public void PO(int type) { SetProxySsl(type); }
		public void PP(int scheme) { SetProxyAuthScheme(scheme); }
		public void Pm(bool auto) { SetProxyAuto(auto); }
		public void c(int type, string store, string password, string subject) { SetClientCertificate(type, store, password, subject); }

		/// <summary>The list the items belong to.</summary>
		public void X(string list) { this.client.SetListName(list ?? ""); }

		// The names the list item listing (ListItemsActivity) calls: a setting, the list, the page
		// token, the CAML query, and the listing (GetListItems).
		public string setOptionalConnectionSetting(string setting) { return this.Pe(setting); }
		public void setListName(string list) { this.X(list); }
		/// <summary>The local file a download writes.</summary>
		public void Z(string localFile) { this.client.SetLocalFileName(localFile ?? ""); }
		/// <summary>Downloads the file (its URL or server path) into the local file.</summary>
		public void Py(string remoteFile) { Run(() => this.client.DownloadFile(remoteFile)); }
		public void setUserName(string user) { this.PR(user); }
		public void setUrl(string url) { this.Pg(url); }
		public void setPassword(string password) { this.Pt(password); }
		public void setItemMarker(string marker) { this.client.SetNextPageToken(marker ?? ""); }
		public void setFilter(string query) { this.client.SetQuery(query ?? ""); }
		public void listItems() { Run(this.client.GetListItems); }

		private FieldRecord Item(int item) { return (FieldRecord)this.client.GetResponseLength().O(item); }

		/// <summary>Adds an item (with no field slots).</summary>
		public void V() { this.client.GetResponseLength().Add(new FieldRecord()); }
		/// <summary>The number of items.</summary>
		public int q() { return this.client.GetResponseLength().a(); }
		/// <summary>Sets the number of field slots of the item.</summary>
		public void c(int item, int count) { Item(item).ResizeLists(count); }
		/// <summary>The number of field slots of the item.</summary>
		public int i(int item) { return Item(item).CountFields(); }
		/// <summary>Selects the field slot of the item that e and i name and fill.</summary>
		public void m(int item, int field) { Item(item).SetCursor(field); }
		/// <summary>Names the selected field of the item.</summary>
		public void e(int item, string name) { Item(item).SetName(name); }
		/// <summary>The name of the selected field of the item.</summary>
		public string e(int item) { return Item(item).GetName(); }
		/// <summary>Sets the value of the selected field of the item.</summary>
		public void i(int item, string value) { Item(item).SetValue(value); }
		/// <summary>The value of the selected field of the item.</summary>
		public string N(int item) { return Item(item).GetValue(); }
		/// <summary>The CAML query the listing sends.</summary>
		public void Ph(string query) { this.setFilter(query); }
		/// <summary>Lists the items of the list (GetListItems); each reaches the owner.</summary>
		public void G() { this.listItems(); }
		/// <summary>The versions of a field of the item (GetVersionCollection); each reaches the owner.</summary>
		public void O(string listId, string itemId, string field) { Run(() => this.client.GetVersionCollection(listId, itemId, field)); }
		/// <summary>The value at an XPath of the response (an attribute after '@'), read while an item is reported.</summary>
		public string PJ(string xpath) { return this.client.ExtractSoapValue(xpath); }

		/// <summary>The value of the field of the item the last request gave back (ows_ names), "" when it has none.</summary>
		public string G(int item, string field) { return this.client.FindMatchingValue(item, field); }

		/// <summary>Adds the items to the list (a batch of New methods).</summary>
		public void u() { Run(this.client.SendMessage); }
		/// <summary>Updates the items of the list (a batch of Update methods).</summary>
		public void na() { Run(this.client.GetCurrentNodeName); }
		/// <summary>Adds the file as an attachment of the item of the list (AddAttachment).</summary>
		public void u(string itemId, string file) { Run(() => this.client.AddAttachment(itemId, file)); }

		/// <summary>Deletes the attachment (its URL) of the item of the list (DeleteAttachment).</summary>
		public void DeleteAttachment(string itemId, string url) { Run(() => this.client.DeleteAttachment(itemId, url)); }
		/// <summary>Lists the attachments (their URLs) of the item of the list (GetAttachmentCollection); each reaches the owner.</summary>
		public void listAttachments(string itemId) { Run(() => this.client.GetAttachmentCollection(itemId)); }

		/// <summary>Deletes the items of the list (a batch of Delete methods).</summary>
		public void M() { Run(this.client.GetResponse); }
	}

	/// <summary>The document component (check-in, check-out, copy, upload), configured as its callers name it.</summary>
	internal sealed class DocumentBatch : ClientComponent<SharePointClient>
	{
		public DocumentBatch() : this(null) { }
		public DocumentBatch(object owner) : base(new SharePointClient(owner, owner)) { }

		/// <summary>The document library.</summary>
		public void s(string library) { this.client.SetLibraryName(library ?? ""); }
		/// <summary>The local file a download writes or an upload reads.</summary>
		public void N(string localFile) { this.client.HasNode(localFile ?? ""); }
		/// <summary>Checks the document in with the comment.</summary>
		public void P(string remoteName, string comment) { Run(() => this.client.CheckInDocument(remoteName, comment ?? "")); }
		/// <summary>Discards the check-out of the document.</summary>
		public void Ja(string remoteName) { Run(() => this.client.UndoCheckOut(remoteName)); }
		/// <summary>Downloads the document.</summary>
		public void JZ(string remoteName) { Run(() => this.client.DownloadFile(remoteName)); }
		/// <summary>Checks the document out.</summary>
		public void Ju(string remoteName) { Run(() => this.client.CheckOutDocument(remoteName)); }
		/// <summary>Copies the document to the folder under the name.</summary>
		public void X(string sourceName, string targetFolder, string targetName) { Run(() => this.client.CopyDocument(sourceName, targetFolder, targetName)); }
		/// <summary>Creates the folder in the library.</summary>
		public void Jm(string folderName) { Run(() => this.client.AppendRequest(folderName)); }
		/// <summary>The stream an upload reads from.</summary>
		public void sX(ByteStream content) { this.client.j(content); }
		/// <summary>Uploads the local file or the stream to the library under the name.</summary>
		public void JT(string remoteName) { Run(() => this.client.SetMethodName(remoteName)); }
		/// <summary>Looks the document up in the library by its name (GetListItems), its Document ID read.</summary>
		public void sr(string fileName) { Run(() => this.client.GetDocumentId(fileName)); }
		/// <summary>The value the path names in the last response (an element's path, then /@attribute).</summary>
		public string sJ(string path)
		{
			int at = path.LastIndexOf("/@", StringComparison.Ordinal);
			this.client.SelectNode(path.Substring(0, at));
			return this.client.GetResultString(path.Substring(at + 2));
		}

		/// <summary>Lists the versions of the file; each is read back by index.</summary>
		public void ss(string fileName) { Run(() => this.client.SetMethodNamespace(fileName)); }
		public int b() { return this.client.GetResponseText().a(); }
		private ListMetadata Version(int index) { return (ListMetadata)this.client.GetResponseText()[index]; }
		/// <summary>The comments, author, date, size, URL and label of the version at the index.</summary>
		public string Jb(int index) { return Version(index).GetName(); }
		public string Ji(int index) { return Version(index).GetPath(); }
		public string JY(int index) { return Version(index).GetLabel(); }
		public long Jc(int index) { return Version(index).GetCount(); }
		public string JN(int index) { return Version(index).GetCategory(); }
		public string JW(int index) { return Version(index).GetNotes(); }

		public void Js(string url) { SetUrl(url); }
		public void Jr(int seconds) { SetTimeout(seconds); }
		public void JX(string user) { SetUser(user); }
		public void W(string password) { SetPassword(password); }
		public string JP(string setting) { return Configure(setting); }
		public void r(int scheme) { SetAuthScheme(scheme); }
		public int r() { return GetAuthScheme(); }
		public void s() { ResetFirewall(); }
		public void b(string host) { SetFirewallHost(host); }
		public void Y(int port) { SetFirewallPort(port); }
		public void c(string user) { SetFirewallUser(user); }
		public void i(string password) { SetFirewallPassword(password); }
		public void X(int type) { SetFirewallType(type); }
		public void X() { ResetProxy(); }
		public void q(string server) { SetProxyServer(server); }
		public void P(int port) { SetProxyPort(port); }
		public void Z(string user) { SetProxyUser(user); }
		public void u(string password) { SetProxyPassword(password); }
		public void a(int type) { SetProxySsl(type); }
		public void T(int scheme) { SetProxyAuthScheme(scheme); }
		public void m(bool auto) { SetProxyAuto(auto); }
		public void u(int type, string store, string password, string subject) { SetClientCertificate(type, store, password, subject); }
	}

	/// <summary>The user and group component (UserGroup.asmx), configured as its callers name it.</summary>
	internal sealed class DirectoryBatch : ClientComponent<DirectoryClient>
	{
		public DirectoryBatch() : this(null) { }
		public DirectoryBatch(object owner) : base(new DirectoryClient(owner, owner)) { }

		/// <summary>Removes the group from the site (RemoveGroup).</summary>
		public void RemoveGroup(string group) { Run(() => this.client.RemoveGroup(group)); }
		/// <summary>Removes the role from the site (RemoveRole).</summary>
		public void RemoveRole(string role) { Run(() => this.client.SelectNode(role)); }
		/// <summary>Removes the user from the site (RemoveUserFromSite).</summary>
		public void RemoveUser(string loginName) { Run(() => this.client.AppendRequest(loginName)); }
		/// <summary>Removes the user from the group (RemoveUserFromGroup).</summary>
		public void RemoveUserFromGroup(string group, string loginName) { Run(() => this.client.RemoveUserFromGroup(group, loginName)); }
		/// <summary>Removes the user from the role (RemoveUserFromRole).</summary>
		public void RemoveUserFromRole(string role, string loginName) { Run(() => this.client.RemoveUserFromRole(role, loginName)); }
		/// <summary>Lists the users of the site, of the UserGroup or of the UserRole setting (GetUserCollection*); each reaches the owner.</summary>
		public void X() { Run(() => this.client.GetRequestLength()); }
		/// <summary>Lists the roles of the site (GetRolesAndPermissionsForSite).</summary>
		public void e() { Run(() => this.client.GetItemCount()); }
		/// <summary>Lists the roles of the user (GetRoleCollectionFromUser).</summary>
		public void pz(string loginName) { Run(() => this.client.LoadUserRoles(loginName)); }
		/// <summary>Lists the roles of the group (GetRoleCollectionFromGroup).</summary>
		public void pX(string group) { Run(() => this.client.LoadGroupRoles(group)); }
		/// <summary>Adds a user to the component's users (to add to a group or role, or to update).</summary>
		public void m() { this.client.GetSiteUrl().Add(new ListFieldInfo()); }
		private ListFieldInfo User(int index) { return (ListFieldInfo)this.client.GetSiteUrl().O(index); }
		/// <summary>The name, login name, email and notes of the user at the index.</summary>
		public void Y(int index, string name) { User(index).SetDescription(name); }
		public void X(int index, string loginName) { User(index).SetGroup(loginName); }
		public void j(int index, string email) { User(index).SetName(email); }
		public void m(int index, string notes) { User(index).SetDefaultValue(notes); }
		public string pE(int index) { return User(index).GetDescription(); }
		public string pk(int index) { return User(index).GetGroup(); }
		public string pH(int index) { return User(index).GetName(); }
		public string pt(int index) { return User(index).GetDefaultValue(); }
		/// <summary>Updates each of the users (UpdateUserInfo).</summary>
		public void oW() { Run(() => this.client.GetSoapVersion()); }
		/// <summary>Adds the users to the group (AddUserCollectionToGroup).</summary>
		public void pf(string group) { Run(() => this.client.ApplyNamespacePrefix(group)); }
		/// <summary>Adds the users to the role (AddUserCollectionToRole).</summary>
		public void pm(string role) { Run(() => this.client.AddUsersToRole(role)); }
		/// <summary>Clears the component's roles (to add or update); a role's values set at an index make the roles up to it.</summary>
		public void h() { this.client.GetRequest().Clear(); }
		private TransferSettings Role(int index)
		{
			while (this.client.GetRequest().Count <= index) this.client.GetRequest().Add(new TransferSettings());
			return (TransferSettings)this.client.GetRequest().O(index);
		}
		/// <summary>The name, description, permission mask and new name of the role at the index.</summary>
		public void c(int index, string name) { Role(index).SetThirdValue(name); }
		public void h(int index, string description) { Role(index).SetFirstValue(description); }
		public void P(int index, long permissions) { Role(index).SetByteCount(permissions); }
		public void b(int index, string newName) { Role(index).SetFifthValue(newName); }
		public string pg(int index) { return Role(index).GetThirdValue(); }
		public string pD(int index) { return Role(index).GetFirstValue(); }
		public long pa(int index) { return Role(index).GetByteCount(); }
		/// <summary>Adds each of the roles (AddRoleDef).</summary>
		public void j() { Run(() => this.client.GetParameterList()); }
		/// <summary>Updates each of the roles (UpdateRoleDefInfo).</summary>
		public void d() { Run(() => this.client.GetTransferredDataLimit()); }
		/// <summary>Adds a group to the component's groups (to add or update); its values set at an index make the groups up to it.</summary>
		public void Y() { this.client.GetGroupList().Add(new RequestState()); }
		private RequestState Group(int index)
		{
			while (this.client.GetGroupList().Count <= index) this.client.GetGroupList().Add(new RequestState());
			return (RequestState)this.client.GetGroupList().O(index);
		}
		/// <summary>The name, new name, description, owner login, default login and owner type (0 user, 1 group) of the group at the index.</summary>
		public void i(int index, string name) { Group(index).WriteThirdText(name); }
		public void e(int index, string newName) { Group(index).WriteFifthText(newName); }
		public void s(int index, string description) { Group(index).WriteSecondText(description); }
		public void O(int index, string ownerLogin) { Group(index).WriteFourthText(ownerLogin); }
		public void r(int index, string defaultLogin) { Group(index).WriteFirstText(defaultLogin); }
		public void u(int index, int ownerType) { Group(index).WriteIndex(ownerType); }
		public string r(int index) { return Group(index).ReadThirdText(); }
		public string m(int index) { return Group(index).ReadSecondText(); }
		public string c(int index) { return Group(index).ReadFourthText(); }
		public string l(int index) { return Group(index).ReadFirstText(); }
		public int i(int index) { return Group(index).ReadIndex(); }
		/// <summary>Lists the groups of the site (GetGroupCollectionFromSite); each reaches the owner and stands in the component's groups.</summary>
		public void G() { Run(() => this.client.GetResponseLength()); }
		/// <summary>Lists the groups of the user (GetGroupCollectionFromUser).</summary>
		public void pi(string loginName) { Run(() => this.client.LoadUserGroups(loginName)); }
		/// <summary>The number of the component's groups.</summary>
		public int N() { return this.client.GetGroupList().a(); }
		/// <summary>Adds each of the groups (AddGroup).</summary>
		public void r() { Run(() => this.client.AddGroups()); }
		/// <summary>Updates each of the groups (UpdateGroupInfo).</summary>
		public void l() { Run(() => this.client.UpdateGroups()); }

		public void pq(string url) { SetUrl(url); }
		public void pu(int seconds) { SetTimeout(seconds); }
		public void pl(string user) { SetUser(user); }
		public void X(string password) { SetPassword(password); }
		public string pv(string setting) { return Configure(setting); }
		public void O(int scheme) { SetAuthScheme(scheme); }
		public int W() { return GetAuthScheme(); }
		public void s() { ResetFirewall(); }
		public void Y(string host) { SetFirewallHost(host); }
		public void u(int port) { SetFirewallPort(port); }
		public void q(string user) { SetFirewallUser(user); }
		public void a(string password) { SetFirewallPassword(password); }
		public void W(int type) { SetFirewallType(type); }
		public void c() { ResetProxy(); }
		public void pn(string server) { SetProxyServer(server); }
		public void pW(int port) { SetProxyPort(port); }
		public void pY(string user) { SetProxyUser(user); }
		public void pS(string password) { SetProxyPassword(password); }
		public void pB(int type) { SetProxySsl(type); }
		public void pO(int scheme) { SetProxyAuthScheme(scheme); }
		public void pp(bool auto) { SetProxyAuto(auto); }
		public void O(int type, string store, string password, string subject) { SetClientCertificate(type, store, password, subject); }
	}

	/// <summary>The list component (Lists.asmx: lists and their columns), configured as its callers name it.</summary>
	internal sealed class IOptionWriterGc : ClientComponent<ListService>
	{
		public IOptionWriterGc(object owner) : base(new ListService(owner, owner)) { }

		/// <summary>Deletes the list (DeleteList).</summary>
		public void DeleteList(string list) { Run(() => this.client.SetSoapAction(list)); }
		/// <summary>Lists the subsites of the site (Webs.asmx GetWebCollection); each reaches the owner.</summary>
		public void W() { Run(() => this.client.GetSoapVersion()); }
		/// <summary>Lists the lists of the site (GetListCollection); each reaches the owner.</summary>
		public void u() { Run(() => this.client.SendMessage()); }
		/// <summary>The value at an XPath of the response (an attribute after '@'), read while a list is reported.</summary>
		public string GV(string xpath) { return this.client.ExtractSoapValue(xpath); }
		/// <summary>Lists the site's list templates (GetListTemplates); each reaches the owner.</summary>
		public void G() { Run(() => this.client.GetCurrentPath()); }
		/// <summary>Adds the list with its description and template (AddList).</summary>
		public void u(string list, string description, long templateId) { Run(() => this.client.CreateList(list, description, (int)templateId)); }
		/// <summary>Sets one property of the list (UpdateList with its listProperties).</summary>
		public void m(string list, string property, string value) { Run(() => this.client.UpdateListProperties(list, property, value)); }

		/// <summary>Deletes the column of the list (UpdateList with the field among its deleteFields).</summary>
		public void DeleteListColumn(string list, string column)
		{
			QueryOptions field = new QueryOptions();
			field.SetLabel(column);
			field.SetPageSize(1);
			this.client.GetCurrentNodeName().Clear();
			this.client.GetCurrentNodeName().Add(field);
			Run(() => this.client.SetMethodNamespace(list));
		}

		// The field rows of the list (GetList reads them; UpdateList sends those marked new,
		// update or delete). A row keeps what GetList gives: name, display name, type, required,
		// read-only, hidden, primary key, from-base-type, maximum length, filterable, default; the
		// UpdateList field XML carries name, type, read-only, primary key, display name,
		// from-base-type and hidden (not the default, maximum length or required).
		private QueryOptions Field(int row) { return (QueryOptions)this.client.GetCurrentNodeName()[row]; }

		/// <summary>Reads the columns of the list (GetList); each reaches the owner.</summary>
		public void Gx(string list) { Run(() => this.client.SetMethodName(list)); }
		/// <summary>Sends the field rows' changes to the list (UpdateList).</summary>
		public void Gs(string list) { Run(() => this.client.SetMethodNamespace(list)); }
		/// <summary>Adds an empty field row.</summary>
		public void Y() { this.client.GetCurrentNodeName().Add(new QueryOptions()); }
		/// <summary>The number of field rows.</summary>
		public int V() { return this.client.GetCurrentNodeName().Count; }
		/// <summary>Removes the field row.</summary>
		public void b(int row) { this.client.GetCurrentNodeName().RemoveAt(row); }
		/// <summary>What UpdateList does with the row: 0 new, 1 delete, 2 update.</summary>
		public void nE(int row, int method) { Field(row).SetPageSize(method); }
		public void h(int row, string name) { Field(row).SetLabel(name); }
		public void V(int row, string displayName) { Field(row).SetKey(displayName); }
		public void Y(int row, string defaultValue) { Field(row).SetOwner(defaultValue); }
		public void a(int row, string type) { Field(row).SetTitle(type); }
		public void q(int row, int maxLength) { Field(row).SetSortOrder(maxLength); }
		public void u(int row, bool primaryKey) { Field(row).SetIsActive(primaryKey); }
		public void W(int row, bool readOnly) { Field(row).SetIsLocked(readOnly); }
		public void G(int row, bool required) { Field(row).SetIsVisible(required); }
		public bool l(int row) { return Field(row).IsReadOnly(); }
		public bool V(int row) { return Field(row).IsActive(); }
		public bool s(int row) { return Field(row).IsLocked(); }
		public bool e(int row) { return Field(row).AllowEdits(); }
		public int c(int row) { return Field(row).SortOrder(); }
		public string a(int row) { return Field(row).Description(); }

		public void Gy(string url) { SetUrl(url); }
		public void GQ(int seconds) { SetTimeout(seconds); }
		public void Gt(string user) { SetUser(user); }
		public void GG(string password) { SetPassword(password); }
		public string Gc(string setting) { return Configure(setting); }
		public void G(int scheme) { SetAuthScheme(scheme); }
		public int a() { return GetAuthScheme(); }
		public void q() { ResetFirewall(); }
		public void j(string host) { SetFirewallHost(host); }
		public void Z(int port) { SetFirewallPort(port); }
		public void GH(string user) { SetFirewallUser(user); }
		public void N(string password) { SetFirewallPassword(password); }
		public void K(int type) { SetFirewallType(type); }
		public void h() { ResetProxy(); }
		public void Ge(string server) { SetProxyServer(server); }
		public void Gf(int port) { SetProxyPort(port); }
		public void Gw(string user) { SetProxyUser(user); }
		public void GR(string password) { SetProxyPassword(password); }
		public void Gl(int type) { SetProxySsl(type); }
		public void Gb(int scheme) { SetProxyAuthScheme(scheme); }
		public void Ga(bool auto) { SetProxyAuto(auto); }
		public void q(int type, string store, string password, string subject) { SetClientCertificate(type, store, password, subject); }
	}

	/// <summary>
	/// The view component (Views.asmx: a list's views, one view to get, add or update), configured
	/// as its callers name it; a component made without an owner holds one view's values.
	/// </summary>
	internal sealed class IOptionWriterBy : ClientComponent<ListViewOperations>
	{
		public IOptionWriterBy() : this(null) { }
		public IOptionWriterBy(object owner) : base(new ListViewOperations(owner, owner)) { }

		/// <summary>The list, view id, display name, fields, query, type and default flag of the view.</summary>
		public void Bg(string list) { this.client.GetAttributeValue(list ?? ""); }
		public void Bf(string viewId) { this.client.SetViewId(viewId ?? ""); }
		public void Bk(string name) { this.client.SetViewName(name ?? ""); }
		public void Bn(string fields) { this.client.SetViewFields(fields ?? ""); }
		public void BM(string query) { this.client.SetQuery(query ?? ""); }
		public void Bo(string type) { this.client.SetSoapAction(type ?? ""); }
		public void Bt(bool isDefault) { this.client.SetFormBasedAuth(isDefault); }
		public string P() { return this.client.GetResponseText(); }
		public string O() { return this.client.GetCurrentPath(); }
		public string T() { return this.client.GetSoapVersion(); }
		public string l() { return this.client.GetParameterList(); }
		public string m() { return this.client.SendMessage(); }
		public string q() { return this.client.GetCurrentNodeName(); }
		public bool W() { return this.client.GetRequestText(); }
		/// <summary>Adds the view (AddView).</summary>
		public void X() { Run(() => this.client.LoadRequestDocument()); }
		/// <summary>Reads the view of the view id (GetView).</summary>
		public void i() { Run(() => this.client.GetFaultCode()); }
		/// <summary>Lists the list's views (GetViewCollection); each reaches the owner.</summary>
		public void s() { Run(() => this.client.GetFaultString()); }
		/// <summary>Updates the view (UpdateView).</summary>
		public void d() { Run(() => this.client.GetFaultDetailCode()); }

		/// <summary>Deletes the view (DeleteView: the list and the view id).</summary>
		public void DeleteView() { Run(() => this.client.ReadResponse()); }

		public void BJ(string url) { SetUrl(url); }
		public void Bv(int seconds) { SetTimeout(seconds); }
		public void BS(string user) { SetUser(user); }
		public void BE(string password) { SetPassword(password); }
		public string By(string setting) { return Configure(setting); }
		public void RB(int scheme) { SetAuthScheme(scheme); }
		public int K() { return GetAuthScheme(); }
		public void a() { ResetFirewall(); }
		public void Rz(string host) { SetFirewallHost(host); }
		public void Bx(int port) { SetFirewallPort(port); }
		public void BU(string user) { SetFirewallUser(user); }
		public void Bw(string password) { SetFirewallPassword(password); }
		public void Rp(int type) { SetFirewallType(type); }
		public void c() { ResetProxy(); }
		public void BH(string server) { SetProxyServer(server); }
		public void BI(int port) { SetProxyPort(port); }
		public void BD(string user) { SetProxyUser(user); }
		public void BC(string password) { SetProxyPassword(password); }
		public void BQ(int type) { SetProxySsl(type); }
		public void BL(int scheme) { SetProxyAuthScheme(scheme); }
		public void BA(bool auto) { SetProxyAuto(auto); }
		public void r(int type, string store, string password, string subject) { SetClientCertificate(type, store, password, subject); }
	}

	/// <summary>The permissions component (Permissions.asmx), configured as its callers name it.</summary>
	internal sealed class IOptionWriterJs : ClientComponent<PermissionsClient>
	{
		public IOptionWriterJs(object owner) : base(new PermissionsClient(owner, owner)) { }

		/// <summary>Lists the permissions of the web or list (GetPermissionCollection); each reaches the owner.</summary>
		public void r(string objectName, string objectType) { Run(() => this.client.GetPermissionCollection(objectName, objectType)); }

		public void Z(string url) { SetUrl(url); }
		public void a(int seconds) { SetTimeout(seconds); }
		public void Jr(string user) { SetUser(user); }
		public void c(string password) { SetPassword(password); }
		public string Js(string setting) { return Configure(setting); }
		public void r(int scheme) { SetAuthScheme(scheme); }
		public int q() { return GetAuthScheme(); }
		public void m() { ResetFirewall(); }
		public void X(string host) { SetFirewallHost(host); }
		public void i(int port) { SetFirewallPort(port); }
		public void Y(string user) { SetFirewallUser(user); }
		public void b(string password) { SetFirewallPassword(password); }
		public void s(int type) { SetFirewallType(type); }
		public void c() { ResetProxy(); }
		public void u(string server) { SetProxyServer(server); }
		public void m(int port) { SetProxyPort(port); }
		public void q(string user) { SetProxyUser(user); }
		public void T(string password) { SetProxyPassword(password); }
		public void P(int type) { SetProxySsl(type); }
		public void N(int scheme) { SetProxyAuthScheme(scheme); }
		public void W(bool auto) { SetProxyAuto(auto); }
		public void m(int type, string store, string password, string subject) { SetClientCertificate(type, store, password, subject); }
	}
}

namespace ODataProvider
{
	/// <summary>Where a document or item stands: its site URL (q), its list or library (I) and its URL in it (a).</summary>
	internal sealed class DocumentLocation
	{
		public string q;
		public string I;
		public string a;

		public DocumentLocation() { }

		public DocumentLocation(string siteUrl, string listName, string itemUrl)
		{
			this.q = siteUrl;
			this.I = listName;
			this.a = itemUrl;
		}
	}
}

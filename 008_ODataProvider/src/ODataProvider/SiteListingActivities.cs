/*
 * Three command activities each run one request against a site and return its records as results.
 * Each Execute keeps the arguments, builds a client object that is given the activity itself as
 * its callback target, writes connection options and then makes the request inside a handler for
 * BatchException. Callbacks fill an EventQueue with holder objects, and after the request returns
 * Execute turns each queued holder into named properties and pushes one result. The certificate
 * callbacks share one pattern: a one-element bool array carries the accept decision in and out.
 * GetInfoXml returns the fixed schema of inputs and outputs for each activity.
 */
using System;
using System.Collections;
using System.Resources;
using System.Windows.Forms;
using System.Data.SqlTypes;
using System.Runtime.Remoting.Messaging;
using System.Security.Cryptography.X509Certificates;
namespace ODataProvider {
/// <summary>
/// Acts as its own IDirectoryListener, so the batch object calls back into xt and ApplyFileData.
/// The batch and context fields are set by Execute, and the callbacks read them, so Execute must
/// run before any callback can succeed.
/// </summary>
internal class ListGroupsActivity : ConnectionCommandBase, IDirectoryListener {
		/// <summary>
		/// Replaced on each Execute; xt reads owner and login data from its last entry.
		/// </summary>
		private DirectoryBatch batch;
		/// <summary>
		/// Kept so that WriteGroup and the certificate callback can reach the caller's arguments
		/// after Execute has handed control to the batch.
		/// </summary>
		private CommandArguments context;
		public void Execute(CommandArguments args) {
			context = args;
			// Passing this as the listener routes the batch's callbacks to this instance.
			this.batch = new DirectoryBatch((IDirectoryListener) this);
			SharePointConnectionBuilder.WriteOptionsPrefixed(args, this.batch);
			// The certificate filter and the UsePlatformHTTPClient option are applied together,
			// and only when the StringHelper platform check returns true; otherwise neither step
			// runs.
			bool skipPlatformClient = !StringHelper.IsGoogleAppEngine();
			if (!skipPlatformClient) {
				StringHelper.ApplyCertificateFilter(args, null);
				this.batch.pv("UsePlatformHTTPClient=true");
			}
			// Clearing first keeps groups gathered by an earlier Execute on the same instance from
			// being pushed a second time.
			groups.Clear();
			try {
				// A non-empty username calls pi with that name, and a null or empty one calls G,
				// which matches the two modes in the info text: groups of one user or all groups
				// on the site.
				bool noUserName = StringHelper.IsNullOrEmpty(args.GetVariable("username"));
				if (!noUserName) {
					this.batch.pi(args.GetVariable("username"));
				} else {
					this.batch.G();
				}
			}
			catch(BatchException ex) {
				// Diagnostics are logged with the exception before ThrowUnlessIgnorable decides
				// whether to rethrow. If it returns, Execute goes on and still pushes any groups
				// queued before the failure.
				SharePointConnectionBuilder.LogDiagnosticsPrefixedWithException(args, this.batch, (Exception) ex);
				SharePointConnectionBuilder.ThrowUnlessIgnorable((Exception) ex);
			}
			// Reached on success and after an ignored exception, so diagnostics are logged on both
			// paths.
			SharePointConnectionBuilder.LogDiagnosticsPrefixed(args, this.batch);
			int index;
			// F gives the queue count and vS the entry at an index. Each GroupInfo becomes one
			// pushed result, in queue order.
			for(index = 0; index < groups.F(); index++) {
				WriteGroup((GroupInfo) groups.vS(index));
			}
		}
		public string GetInfoXml() {
			// The output names in this schema are the property names WriteGroup sets, so a rename
			// here must be made there too.
			string info = "<mirorel:info desc='Lists all the groups on a SharePoint site or the groups associated with a specified user.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + "<input name=username            desc='The login name of the user to return groups for.'/><input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" + "<output name=defaultlogin \t    desc='The user name of the default user for the group. This value should be in the format: DOMAIN\\username.' />" + "<output name=description        desc='A description of the group.' />" + "<output name=id                 desc='A unique Id for the group. This is assigned by SharePoint and will be populated after calling the ListGroups method.' />" + "<output name=name               desc='The name of the group.' />" + "<output name=ownerlogin         desc='The user name of the owner of the group. This value should be in the format: DOMAIN\\username.' />" + "<output name=ownertype          desc='The type of owner. User or group.' />" + "</mirorel:info>";
			return info;
		}
		/// <summary>
		/// Sets the six output properties on the shared context, then pushes them as a single
		/// result.
		/// </summary>
		private void WriteGroup(GroupInfo group) {
			context.SetProperty("defaultlogin", group.DefaultLogin);
			context.SetProperty("description", group.Description);
			context.SetProperty("id", group.Id);
			context.SetProperty("name", group.Name);
			context.SetProperty("ownerlogin", group.OwnerLogin);
			// Only OwnerType 0 is reported as "User". Any other value gives "Group", including the
			// default -1 when no owner type was set. For example, 0 gives User, while 1 and -1
			// both give Group.
			bool isGroupOwner = !(group.OwnerType == 0);
			if (!isGroupOwner) {
				context.SetProperty("ownertype", "User");
			} else {
				context.SetProperty("ownertype", "Group");
			}
			context.PushResult();
		}
		/// <summary>
		/// Ignored callback; no code or message is recorded.
		/// </summary>
		public void IL(int code, string message) {
		}
		/// <summary>
		/// Any exception from the certificate filter is swallowed and the certificate is rejected.
		/// </summary>
		public void ApplyFileData(byte[] certificate, string subject, string issuer, string status, bool[] accept) {
			// accept[0] comes in holding the default decision, which is passed to
			// AcceptsCertificate and then replaced by its answer.
			try {
				accept[0] = CertificateFilter.AcceptsCertificate(context, certificate, accept[0]);
			}
			catch(System.Exception) {
				accept[0] = false;
			}
		}
		/// <summary>
		/// Messages from the batch are dropped.
		/// </summary>
		public void OnMessage(string message) {
		}
		/// <summary>
		/// Called once per group. Description, id and name come from the arguments, and value1 and
		/// value2 are unused. The login and owner fields are read from the batch's last entry at
		/// index N() minus one, so with N() of 3 index 2 is read.
		/// </summary>
		public void xt(string description, string id, string name, string value1, string value2) {
			GroupInfo group;
			group = new GroupInfo();
			group.Description = description;
			group.Id = id;
			group.Name = name;
			int last = this.batch.N() - 1;
			group.DefaultLogin = this.batch.l(last);
			group.OwnerLogin = this.batch.c(last);
			group.OwnerType = this.batch.i(last);
			groups.Add(group);
		}
		/// <summary>
		/// Ignored callback.
		/// </summary>
		public void J(string name, bool flag, string value1, string value2, long number, string value3) {
		}
		/// <summary>
		/// Ignored callback.
		/// </summary>
		public void U(string name, string type, bool flag1, bool flag2, string value1, string value2, string value3, string value4) {
		}
		/// <summary>
		/// Filled by xt during the request and drained by Execute afterwards. The field initializer
		/// creates it before any callback can run.
		/// </summary>
		private EventQueue groups = new EventQueue();
	}


/// <summary>
/// Holder for one group between the callback and WriteGroup. String fields default to empty so
/// unset values are written as empty text, and OwnerType defaults to -1, which WriteGroup reports
/// as Group.
/// </summary>
internal sealed class GroupInfo {
		public string DefaultLogin = "";
		public string Description = "";
		public string Id = "";
		public string Name = "";
		public string OwnerLogin = "";
		public int OwnerType = -1;
	}


/// <summary>
/// Implements IJsonBulkWriter so the writer calls back into WriteBulk for each list row. WriteBulk
/// filters the rows by the mask and listtype inputs before queuing them.
/// </summary>
internal class ListSiteListsActivity : ConnectionCommandBase, IJsonBulkWriter {
		private IOptionWriterGc writer;
		private CommandArguments context;
		/// <summary>
		/// Read from the mask input in Execute and matched against each list title in WriteBulk.
		/// </summary>
		private string mask;
		/// <summary>
		/// Read from the listtype input in Execute. "ALL" turns off template filtering, and any
		/// other value must equal the template name exactly.
		/// </summary>
		private string listType;
		/// <summary>
		/// Builds the schema from six parts. parts[3] ends inside the listtype values attribute,
		/// parts[4] supplies the template names and parts[5] appends ",ALL" before closing it. The
		/// allowed listtype values are therefore the template names plus ALL, with ALL as the
		/// default.
		/// </summary>
		public string GetInfoXml() {
			string info;
			string[] parts = new string[6];
			parts[0] = "<mirorel:info desc='Lists all the lists on a SharePoint site.'>";
			parts[1] = DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias);
			parts[2] = SharePointConnectionBuilder.FullInputsSchema;
			parts[3] = "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" + "<input name=mask                     desc='The mask for the name of the lists to returned.' def='*'/>" + "<input name=listtype                 desc='The type of lists to be listed. Select ALL to list all lists.'values='";
			parts[4] = SharePointConnectionBuilder.ListTemplateNames;
			parts[5] = ",ALL' def='ALL'/>" + "<output name=title                   desc='The title of the list.'/>" + "<output name=version                 desc='The version of the list.'/>" + "<output name=url                     desc='The default URL of the list.' />" + "<output name=description             desc='The description of the list.' />" + "<output name=emailalias              desc='The email alias of the list.' />" + "<output name=id                      desc='The ID of the list.' />" + "<output name=imageurl                desc='The image URL of the list.' />" + "<output name=itemcount               desc='The number of items in the list.' />" + "<output name=item_deleted            desc='The last time an item was deleted from this list.' />" + "<output name=item_modified           desc='The last time an item was modified from this list.' />" + "<output name=sendtourl               desc='The send-to URL of the list.' />" + "<output name=basetemplate            desc='The base-template of the list.' />" + "<output name=created                 desc='The time when the list was created.' />" + "<output name=allowdeletion           desc='Whether items can be deleted.' />" + "<output name=allowmultiresponses     desc='True to allow multiple responses to the survey.' />" + "<output name=direction               desc='A string that contains LTR if the reading order is left-to-right, RTL if it is right-to-left, or None.' />" + "<output name=enableassignedtoemail   desc='True to enable assigned-to e-mail for the issues list.' />" + "<output name=enableattachments       desc='True to enable attachments to items in the list. Does not apply to document libraries.' />" + "<output name=enablemoderation        desc='True to enable Content Approval for the list.' />" + "<output name=enableversioning        desc='True to enable versioning for the list.' />" + "<output name=hidden                  desc='True to hide the list so that it does not appear on the Documents and Lists page, Quick Launch bar, Modify Site Content page, or Add Column page as an option for lookup fields.' />" + "<output name=multipledatalist        desc='True to specify that the list in a Meeting Workspace site contains data for multiple meeting instances within the site.' />" + "<output name=ordered                 desc='True to specify that the option to allow users to reorder items in the list is available on the Edit View page for the list.' />" + "<output name=showuser                desc='True to specify that names of users are shown in the results of the survey.' />" + "<output name=defaultviewurl          desc='A url to the default view for the list or library.' />" + "</mirorel:info>";
			info = String.Concat(parts);
			return info;
		}
		public void Execute(CommandArguments args) {
			context = args;
			// Both filters are read before the writer is built, because WriteBulk uses them while
			// u() is running.
			this.mask = args.GetVariable("mask");
			this.listType = args.GetVariable("listtype");
			// The writer is given this instance as its bulk-writer callback target.
			this.writer = new IOptionWriterGc((IJsonBulkWriter) this);
			SharePointConnectionBuilder.WriteOptionsGc(args, this.writer);
			bool skipPlatformClient = !StringHelper.IsGoogleAppEngine();
			// The certificate filter and the UsePlatformHTTPClient option are applied only when
			// the StringHelper platform check returns true.
			if (!skipPlatformClient) {
				StringHelper.ApplyCertificateFilter(args, null);
				this.writer.Gc("UsePlatformHTTPClient=true");
			}
			// Written on every run, whatever the platform branch did.
			this.writer.Gc("IncludeHidden=true");
			// Clearing stops rows from an earlier run from being pushed again.
			lists.Clear();
			try {
				// Makes the request; WriteBulk and the certificate callback are the only callbacks
				// that do any work.
				writer.u();
			}
			catch(BatchException ex) {
				SharePointConnectionBuilder.LogDiagnosticsGcWithException(args, this.writer, (Exception) ex);
				// Unlike the other two activities, every BatchException is logged and then
				// rethrown wrapped in ClientException, so a failed run pushes no lists at all.
				throw new ClientException((Exception) ex);
			}
			SharePointConnectionBuilder.LogDiagnosticsGc(args, writer);
			int index;
			// Each queued ListInfo becomes one pushed result, in the order WriteBulk queued them.
			for(index = 0; index < lists.F(); index++) {
				WriteList((ListInfo) lists.vS(index));
			}
		}
		/// <summary>
		/// Ignored callback; only WriteBulk and the certificate callback act.
		/// </summary>
		public void WriteNumberedBulk(int number, string text) {
		}
		/// <summary>
		/// Any exception from the certificate filter is swallowed and the certificate is rejected.
		/// </summary>
		public void WriteBulkFlagged(byte[] certificate, string subject, string issuer, string status, bool[] accept) {
			// accept[0] comes in holding the default decision and leaves holding the filter's
			// answer.
			try {
				accept[0] = CertificateFilter.AcceptsCertificate(context, certificate, accept[0]);
			}
			catch(System.Exception) {
				accept[0] = false;
			}
		}
		/// <summary>
		/// Ignored callback.
		/// </summary>
		public void WriteBulkLabel(string label) {
		}
		/// <summary>
		/// Ignored row callback.
		/// </summary>
		public void WriteRowBulk(string value1, string value2, string value3, bool flag, string value4) {
		}
		/// <summary>
		/// Ignored row callback.
		/// </summary>
		public void WriteRowSet(string value1, string value2, string value3, string value4, string value5) {
		}
		/// <summary>
		/// Ignored row callback.
		/// </summary>
		public void WriteRowCounted(string value1, string value2, string value3, string value4, int count) {
		}
		/// <summary>
		/// Runs once per list row. templateId is turned into text with string.Concat, so 100
		/// becomes "100", and is looked up as a template name, which may be null.
		/// </summary>
		public void WriteBulk(string id, int templateId, int flags, string title, string description, string created, string modified, int itemCount, string extra) {
			string templateName = SharePointConnectionBuilder.GetListTemplateName(string.Concat(templateId));
			// A row is skipped when PatternMatcher.G rejects the title against the mask. It is
			// also skipped when listType is not exactly "ALL" and the template name is null or
			// differs from listType. With listType "ALL" only the mask decides. With another
			// listType, a row whose template is unknown is dropped.
			bool skip = !PatternMatcher.G(title, this.mask) || (!"ALL".Equals(this.listType) && (templateName == null || !templateName.Equals(this.listType)));
			if (!skip) {
				ListInfo info;
				// Values not passed as arguments are read from the writer with GV, using an XPath
				// attribute expression built for each name. They come from whatever the writer
				// holds while this callback runs. The DefaultViewUrl attribute fills both Url and
				// DefaultViewUrl. The deletion, modification and creation dates go through
				// NormalizeDateString, and the item count is stored as text.
				info = new ListInfo(title, this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("Version")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("DefaultViewUrl")), description, this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("EmailAlias")), id, this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("ImageUrl")), string.Concat(itemCount), SharePointConnectionBuilder.NormalizeDateString(this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("LastDeleted"))), SharePointConnectionBuilder.NormalizeDateString(modified), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("SendToLocation")), templateName, SharePointConnectionBuilder.NormalizeDateString(created), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("AllowDeletion")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("AllowMultiResponses")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("Direction")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("EnableAssignedToEmail")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("EnableAttachments")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("EnableModeration")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("EnableVersioning")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("Hidden")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("MultipleDataList")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("Ordered")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("ShowUser")), this.writer.GV(SharePointConnectionBuilder.BuildXPathAttribute("DefaultViewUrl")));
				lists.Add(info);
			}
		}
		public void WriteBulkPair(string name, string value) {
		}
		public void WriteBulkQuad(string value1, string value2, string value3, string value4) {
		}
		/// <summary>
		/// A null entry returns without pushing anything. Otherwise all the properties are set and
		/// exactly one result is pushed.
		/// </summary>
		private void WriteList(ListInfo info) {
			bool present = !(info == null);
			if (!present) {
				return ;
			} else {
				context.SetProperty("title", info.Title);
				context.SetProperty("version", info.Version);
				context.SetProperty("url", info.Url);
				// The same URL is written a second time under rss:link.
				context.SetProperty("rss:link", info.Url);
				context.SetProperty("description", info.Description);
				context.SetProperty("emailalias", info.EmailAlias);
				context.SetProperty("id", info.Id);
				context.SetProperty("imageurl", info.ImageUrl);
				context.SetProperty("itemcount", info.ItemCount);
				context.SetProperty("item_deleted", info.LastItemDeleted);
				context.SetProperty("item_modified", info.LastItemModified);
				context.SetProperty("sendtourl", info.SendToUrl);
				context.SetProperty("basetemplate", info.BaseTemplate);
				context.SetProperty("created", info.Created);
				context.SetProperty("allowdeletion", info.AllowDeletion);
				context.SetProperty("allowmultiresponses", info.AllowMultipleResponses);
				context.SetProperty("direction", info.Direction);
				context.SetProperty("enableassignedtoemail", info.EnableAssignedToEmail);
				context.SetProperty("enableattachments", info.EnableAttachments);
				context.SetProperty("enablemoderation", info.EnableModeration);
				context.SetProperty("enableversioning", info.EnableVersioning);
				context.SetProperty("hidden", info.Hidden);
				context.SetProperty("multipledatalist", info.MultipleDataList);
				context.SetProperty("ordered", info.Ordered);
				context.SetProperty("showuser", info.ShowUser);
				context.SetProperty("defaultviewurl", info.DefaultViewUrl);
				// PushResultWithMessage receives the title and the description of each list after all of its named
				// values have been set.
				context.PushResultWithMessage(info.Title, info.Description);
				return ;
			}
		}
		/// <summary>
		/// Filled by WriteBulk during the request and read by Execute after it.
		/// </summary>
		private EventQueue lists = new EventQueue();
	}


/// <summary>
/// Holder for one list row. Every field is text and defaults to empty, so the parameterless
/// constructor gives a row of empty values.
/// </summary>
internal sealed class ListInfo {
		public string Title = "";
		public string Version = "";
		public string Url = "";
		public string Description = "";
		public string EmailAlias = "";
		public string Id = "";
		public string ImageUrl = "";
		public string ItemCount = "";
		public string LastItemDeleted = "";
		public string LastItemModified = "";
		public string SendToUrl = "";
		public string BaseTemplate = "";
		public string Created = "";
		public string AllowDeletion = "";
		public string AllowMultipleResponses = "";
		public string Direction = "";
		public string EnableAssignedToEmail = "";
		public string EnableAttachments = "";
		public string EnableModeration = "";
		public string EnableVersioning = "";
		public string Hidden = "";
		public string MultipleDataList = "";
		public string Ordered = "";
		public string ShowUser = "";
		public string DefaultViewUrl = "";
		internal ListInfo() {
		}
		/// <summary>
		/// Assigns the fields by position. Because all 25 parameters are strings, swapping two
		/// arguments at the call site still compiles but writes values under the wrong output
		/// names.
		/// </summary>
		internal ListInfo(string title, string version, string url, string description, string emailAlias, string id, string imageUrl, string itemCount, string lastItemDeleted, string lastItemModified, string sendToUrl, string baseTemplate, string created, string allowDeletion, string allowMultipleResponses, string direction, string enableAssignedToEmail, string enableAttachments, string enableModeration, string enableVersioning, string hidden, string multipleDataList, string ordered, string showUser, string defaultViewUrl) {
			this.Title = title;
			this.Version = version;
			this.Url = url;
			this.Description = description;
			this.EmailAlias = emailAlias;
			this.Id = id;
			this.ImageUrl = imageUrl;
			this.ItemCount = itemCount;
			this.LastItemDeleted = lastItemDeleted;
			this.LastItemModified = lastItemModified;
			this.SendToUrl = sendToUrl;
			this.BaseTemplate = baseTemplate;
			this.Created = created;
			this.AllowDeletion = allowDeletion;
			this.AllowMultipleResponses = allowMultipleResponses;
			this.Direction = direction;
			this.EnableAssignedToEmail = enableAssignedToEmail;
			this.EnableAttachments = enableAttachments;
			this.EnableModeration = enableModeration;
			this.EnableVersioning = enableVersioning;
			this.Hidden = hidden;
			this.MultipleDataList = multipleDataList;
			this.Ordered = ordered;
			this.ShowUser = showUser;
			this.DefaultViewUrl = defaultViewUrl;
		}
	}


/// <summary>
/// Implements IPermissionCallback so the writer reports each permission through xk, which queues an
/// entry. Execute then writes the queued entries out as results.
/// </summary>
internal class ObjectPermissionsActivity : ConnectionCommandBase, IPermissionCallback {
		private IOptionWriterJs writer;
		private CommandArguments context;
		public string GetInfoXml() {
			// Describes objectname and objecttype as inputs and five permission fields as outputs.
			string info = "<mirorel:info desc='Lists the permissions on a SharePoint site for the specify the list or site.'>" + DescriptionBuilder.CommonInputs(SharePointConnectionBuilder.ProviderAlias) + SharePointConnectionBuilder.FullInputsSchema + "<input name='timeout'           desc='The timeout, in seconds, for the operation to complete. Zero (0) means no timeout.' default='60' />" + "<input name=sslcert             desc='The SSL certificate to be accepted from the server. Any other certificate will be rejected. This can take the form of a full PEM certificate, the path to a file containing the certificate, the public key, the MD5 thumbprint, or the SHA-1 thumbprint. If not specified any valid certificate will be accepted.' def='TRUSTED'/>" + "<input name=objectname            desc='A string that contains the name of the list or site.' />" + "<input name=objecttype            desc='A string that specifies either List or Web.' />" + "<output name=memberid             desc='The ID of the permission.' />" + "<output name=mask                 desc='A 32-bit integer in 0x00000000 format that represents a Microsoft.SharePoint.SPRights value and defines the permission. Use the pipe symbol (|) in C# or Or in Microsoft Visual Basic to delimit values when creating a custom permission mask that combines permissions.'/>" + "<output name=memberisuser         desc='Indicate whether it is the permission for user.' />" + "<output name=memberglobal       desc='Indicate whether it is the permission for group.' />" + "<output name=rolename             desc='A string that contains the name of the site group, the name of the cross-site group, or the user name (DOMAIN\\User_Alias) of the user to whom the permission applies.' />" + "</mirorel:info>";
			return info;
		}
		public void Execute(CommandArguments args) {
			this.context = args;
			string objectName = args.GetVariable("objectName");
			// Both variables are checked below before any request is made.
			string objectType = args.GetVariable("objectType");
			// objectType must match "web" or "list" according to EqualsIgnoreCase. Any other value, including an
			// empty one, fails before a writer is created.
			bool ok = StringHelper.EqualsIgnoreCase("web", objectType) || StringHelper.EqualsIgnoreCase("list", objectType);
			if (!ok) {
				throw ErrorMessages.CreateError("SharePointException", "An ObjectType value must be one of web/list.", new object[0]);
			}
			// A name is required only for lists. For example, type "List" with an empty name
			// fails, while type "WEB" with an empty name passes.
			ok = !StringHelper.IsNullOrEmpty(objectName) || !StringHelper.EqualsIgnoreCase("list", objectType);
			if (!ok) {
				throw ErrorMessages.CreateError("SharePointException", "An ObjectName must be specified when the ObjectType is list.", new object[0]);
			}
			// The writer is created only after both checks pass, so invalid input never reaches
			// the connection step.
			this.writer = new IOptionWriterJs((IPermissionCallback) this);
			SharePointConnectionBuilder.WriteOptionsJs(args, this.writer);
			try {
				// The name and type are passed on exactly as given, in their original case.
				writer.r(objectName, objectType);
			}
			catch(BatchException ex) {
				SharePointConnectionBuilder.LogDiagnosticsJsWithException(args, this.writer, (Exception) ex);
				// As in the group listing, ThrowUnlessIgnorable decides whether to rethrow. If it
				// returns, any entries already queued are still pushed below.
				SharePointConnectionBuilder.ThrowUnlessIgnorable((Exception) ex);
			}
			SharePointConnectionBuilder.LogDiagnosticsJs(args, this.writer);
			// Walks the queue by hand: each entry sets five properties and pushes one result. The
			// finally block disposes the enumerator when it implements IDisposable, just as
			// foreach would.
			IEnumerator enumerator = permissions.GetEnumerator();
			try {
				PermissionEntry entry;
				while(enumerator.MoveNext()) {
					entry = (ObjectPermissionsActivity.PermissionEntry) enumerator.Current;
					this.context.SetProperty("MemberID", entry.MemberId);
					// The mask is written in decimal through String.Concat, so 0x1F becomes "31".
					// The two flags below become "True" or "False".
					this.context.SetProperty("Mask", String.Concat(entry.Mask));
					this.context.SetProperty("MemberIsUser", String.Concat(entry.MemberIsUser));
					this.context.SetProperty("MemberGlobal", String.Concat(entry.MemberGlobal));
					this.context.SetProperty("RoleName", entry.RoleName);
					this.context.PushResult();
				}
			}
			finally {
				System.IDisposable disposable = enumerator as System.IDisposable;
				ok = disposable == null;
				if (!ok) {
					disposable.Dispose();
				}
			}
		}
		/// <summary>
		/// Ignored callback.
		/// </summary>
		public void IQ(int code, string message) {
		}
		/// <summary>
		/// Any exception from the certificate filter is swallowed and the certificate is rejected.
		/// </summary>
		public void ApplyFileData(byte[] certificate, string subject, string issuer, string status, bool[] accept) {
			try {
				// accept[0] comes in holding the default decision and leaves holding the filter's
				// answer.
				accept[0] = CertificateFilter.AcceptsCertificate(this.context, certificate, accept[0]);
			}
			catch(System.Exception) {
				accept[0] = false;
			}
		}
		/// <summary>
		/// Messages from the writer are dropped.
		/// </summary>
		public void OnMessage(string message) {
		}
		/// <summary>
		/// Called once per permission; each call appends one entry, so results keep the order of
		/// the callbacks.
		/// </summary>
		public void xk(string memberId, int mask, bool memberIsUser, bool memberGlobal, string roleName) {
			PermissionEntry entry;
			entry = new PermissionEntry();
			entry.MemberId = memberId;
			entry.Mask = mask;
			entry.MemberIsUser = memberIsUser;
			entry.MemberGlobal = memberGlobal;
			entry.RoleName = roleName;
			this.permissions.Add(entry);
		}
		/// <summary>
		/// Written by xk and read by Execute's enumeration.
		/// </summary>
		private EventQueue permissions = new EventQueue();
		/// <summary>
		/// Plain holder for one permission. Unlike the other holders, its string fields start as
		/// null rather than empty.
		/// </summary>
		internal sealed class PermissionEntry {
			public string MemberId;
			public int Mask;
			public bool MemberIsUser;
			public bool MemberGlobal;
			public string RoleName;
		}
	}


}

/*
 * Talks to a SOAP directory service that manages users, groups and roles, and holds the results in
 * three lists owned by DirectoryClient. Each load method clears one list, sends one request, walks
 * the response nodes by one-based position, fills one item per node and passes its fields to an
 * optional listener. Each add or update method walks a list and sends one request per item; the
 * first failure stops the loop and is rethrown with that item's index. A nonzero scope switches
 * site-level calls to their web-level variants, and the UserGroup and UserRole attributes pick
 * which user query runs. DirectoryLogForwarder sends log output to its owning client, while
 * QueryOptions and NameValueTable are value holders whose Clone makes shallow copies.
 */
using System;
using System.Security;

namespace ODataProvider
{
	/// <summary>
	/// Log sink bound to one SharePointSoapClient, with every write routed into that client's own
	/// request, response or record buffers.
	/// </summary>
	internal sealed class DirectoryLogForwarder:LogSinkBase
	{
		/// <summary>
		/// The owning client; the constructor sets it first because every later call in the
		/// constructor reads from it.
		/// </summary>
		private SharePointSoapClient client;

		/// <summary>
		/// The base is given a null first argument, and the settings are then copied from the
		/// owning client one call at a time.
		/// </summary>
		public DirectoryLogForwarder(SharePointSoapClient owner, object context)
			: base(null, context)
		{
			client=owner;
			this.GD(client.hV());
			rN(client.lt());
			l(client.T());
			bV(client.hd());

			// The forwarder gets a fresh ByteBuffer2 of its own only when the client has one, so a
			// client without that buffer yields a forwarder without it too.
			if(client.dxn==null)
			{
				dxn=null;
			}
			else
			{
				dxn=new ByteBuffer2();
			}

			bw(client.hE());
			bj(client.IO());
			rk(client.lp());
		}

		/// <summary>
		/// The text goes straight to the client with no check for logging being enabled, unlike the
		/// section and header writers below.
		/// </summary>
		public override void WriteText(string text)
		{
			client.x(text);
		}

		public override void WriteBytes(byte[] data, string first, string second, string third, bool[] flags)
		{
			client.x(data, first, second, third, flags);
		}

		/// <summary>
		/// Target 0 writes to the request log and target 1 to the response log; any other value
		/// writes nothing, and nothing is written when the client is missing or logging is off.
		/// </summary>
		public override void WriteSectionBreak(int target)
		{
			if(client!=null && client.IsLogEnabled())
			{
				string separator="\r\n==============================================================\r\n";
				byte[] separatorBytes=ByteUtils.ToBytes(separator);

				// The separator is added only when the chosen log already has content, so a log
				// never begins with a separator line.
				if(target==0 && client.GetRequestLength()>0)
				{
					client.AppendRequest(separator);
				}
				else if(target==1 && client.GetResponseLength()>0)
				{
					// The response side takes bytes plus an explicit length, so the separator is
					// converted once above and its array length passed along.
					client.AppendResponseBytes(separatorBytes, separatorBytes.Length);
				}							
			}
		}

		/// <summary>
		/// Target 0 writes the header text to the request log, while every other value, not only 1,
		/// writes the header bytes to the response log.
		/// </summary>
		public override void WriteHeader(int target)
		{
			if(client!=null && client.IsLogEnabled())
			{
				if(target==0)
				{
					client.AppendRequest(hF());
				}
				else
				{
					client.AppendResponseBytes(this.Im(), this.Im().Length);			 
				}
			}
		}

		/// <summary>
		/// The level and extra arguments are ignored; the text and a CRLF go as two separate
		/// appends into the client's RecordBuffer.
		/// </summary>
		public override void WriteLine(int level, string text, string extra)
		{
			client.RecordBuffer.K(text);
			client.RecordBuffer.K("\r\n");
		}

		protected internal override void SaveState()
		{
			// Preserve current context values.
			string sEnv=CallContext.G();
			string sGlobalEnv=CallContext.q();

			// Any change that base.SaveState makes to the two CallContext values is undone by the
			// two calls that follow.
			base.SaveState();

			// Restore context values.
			CallContext.G(sEnv);
			CallContext.q(sGlobalEnv);
		}
	}

	/// <summary>
	/// Client for the user and group directory service. Load results stay in groups, roles and
	/// users, and the add and update methods send what those same lists hold, so callers fill or
	/// edit a list before calling the matching write method.
	/// </summary>
	internal sealed class DirectoryClient : SharePointSoapClient
	{
		/// <summary>
		/// Holds RequestState items; GetResponseLength and LoadUserGroups clear and refill it, and
		/// AddGroups and UpdateGroups read it.
		/// </summary>
		private ObjectList2 groups=new ObjectList2();
		/// <summary>
		/// Holds TransferSettings items, refilled by GetItemCount, LoadUserRoles and
		/// LoadGroupRoles, and read by GetParameterList and GetTransferredDataLimit.
		/// </summary>
		private ObjectList2 roles=new ObjectList2();
		/// <summary>
		/// Holds ListFieldInfo items filled by GetRequestLength and sent by ApplyNamespacePrefix,
		/// AddUsersToRole and GetSoapVersion.
		/// </summary>
		private ObjectList2 users=new ObjectList2();

		private ByteBuffer scratch=new ByteBuffer();
		/// <summary>
		/// userGroup and userRole are set only through ResolveAttribute and decide which user query
		/// GetRequestLength sends.
		/// </summary>
		private ByteBuffer userGroup=new ByteBuffer();
		private ByteBuffer userRole=new ByteBuffer();

		/// <summary>
		/// 0 selects the Site form of each scoped call and any other value the Web form, so for
		/// example scope 1 makes AppendRequest send RemoveUserFromWeb.
		/// </summary>
		private int scope;

		/// <summary>
		/// Set only when the owner implements IDirectoryListener; while it is null the Notify
		/// methods and OnStringValue do nothing.
		/// </summary>
		internal IDirectoryListener listener=null;

		public DirectoryClient(object owner, object context):base(owner, context)
		{
			if(owner is IDirectoryListener)
			{
				this.listener=(IDirectoryListener)owner;
			}

			// A DirectoryException from Reset is swallowed, so construction still succeeds; any
			// other exception type still propagates.
			try
			{
				Reset();
			}
			catch(DirectoryException)
			{
				// Ignore errors.
			}
		}

		/// <summary>
		/// set as not 0 for subsites
		/// </summary>
		public void SetScope(int value)
		{
			scope=value;
		}

		public ObjectList2 GetGroupList()
		{
			return groups;
		}

		/// <summary>
		/// Returns the roles list despite the method's name, and GetSiteUrl returns the users list.
		/// </summary>
		public ObjectList2 GetRequest()
		{
			return roles;
		}

		public ObjectList2 GetSiteUrl()
		{
			return users;
		}

		/// <summary>
		/// Sends one AddGroup request per entry in groups. Each entry is checked before its request
		/// is built, so a bad entry stops the loop after earlier entries have already been sent.
		/// </summary>
		public void AddGroups()
		{
			ByteBuffer request=new ByteBuffer();
			ByteBuffer check=new ByteBuffer();

			for(int index=0; index<groups.a(); index++)
			{
				RequestState group=(RequestState)groups.O(index);

				// Owner login, default login and group name are checked in that order, and each
				// failure throws error 909 naming the field that failed.
				check.O(group.ReadFourthText());

				if(check.b()==0)
				{
					throw new DirectoryException(909, "The OwnerLogin provided is invalid.");
				}

				check.O(group.ReadFirstText());

				if(check.b()==0)
				{
					throw new DirectoryException(909, "The DefaultLogin provided is invalid.");
				}

				check.O(group.ReadThirdText());

				if(check.b()==0)
				{
					throw new DirectoryException(909, "The group name provided is invalid.");
				}

				// RestoreSession runs before every BuildSoapRequest, once for each item, and the
				// request buffer is reused across the iterations.
				RestoreSession();

				BuildSoapRequest("AddGroup", "directory/", request);
				this.AddEscapedParameter("groupName", group.ReadThirdText());
				this.AddEscapedParameter("ownerIdentifier", group.ReadFourthText());
				// An index of 0 means a user owner; any other value is sent as a group owner.
				this.AddEscapedParameter("ownerType", group.ReadIndex()==0 ? "User" : "Group");
				this.AddEscapedParameter("defaultUserLoginName", group.ReadFirstText());
				this.AddEscapedParameter("description", group.ReadSecondText());

				// With a failure on the third entry, the caller gets error 909 with the text
				// "Index: 2, Error: " followed by the service message, and qq() is not reached.
				try
				{
					ExecuteMethod(UserGroupService.l());
				}
				catch(DirectoryException e)
				{
					ByteBuffer message=new ByteBuffer();

					message.K("Index: ");
					message.P(index);
					message.K(", Error: ");
					message.K(e.Message);

					throw new DirectoryException(909, message.l());
				}
			}

			qq();
		}

		/// <summary>
		/// Sends one AddRoleDef request per entry in roles, using the same per-item error wrapping
		/// as AddGroups.
		/// </summary>
		public void GetParameterList()
		{
			ByteBuffer request=new ByteBuffer();

			for(int index=0; index<roles.a(); index++)
			{
				TransferSettings role=(TransferSettings)roles.O(index);

				RestoreSession();

				BuildSoapRequest("AddRoleDef", "directory/", request);

				this.AddEscapedParameter("roleName", role.GetThirdValue());
				this.AddEscapedParameter("description", role.GetFirstValue());

				// permissionMask is sent as text built from the role's stored number, the value
				// the role load methods put there (-1 for FullMask).
				ByteBuffer permissionMask=new ByteBuffer();
				permissionMask.l(role.GetByteCount());

				this.AddEscapedParameter("permissionMask", permissionMask.l());

				try
				{
					ExecuteMethod(UserGroupService.l());
				}
				catch(DirectoryException e)
				{
					ByteBuffer message=new ByteBuffer();

					message.K("Index: ");
					message.P(index);
					message.K(", Error: ");
					message.K(e.Message);
					throw new DirectoryException(909, message.l());
				}
			}

			qq();
		}

		/// <summary>
		/// Sends all entries of users to one group in a single AddUserCollectionToGroup call;
		/// unlike the loop methods, a failure here is not wrapped with an index.
		/// </summary>
		public void ApplyNamespacePrefix(string groupName)
		{
			ByteBuffer request=new ByteBuffer();
			ByteBuffer usersXml=new ByteBuffer();

			// Each user becomes a single-quoted attribute element, for example <User Name='Ann'
			// LoginName='dom\ann'  Email='a@x'  Notes=''/>.
			usersXml.K("<Users xmlns=''>");

			for(int index=0; index<users.a(); index++)
			{
				ListFieldInfo user=(ListFieldInfo)users.O(index);

				usersXml.K("<User Name='");
				// SecurityElement.Escape turns quotes, ampersands and angle brackets into
				// entities, so a value such as O'Neil cannot end the single-quoted attribute
				// early.
				usersXml.K(SecurityElement.Escape(user.GetDescription()));
				usersXml.K("'  LoginName='");
				usersXml.K(SecurityElement.Escape(user.GetGroup()));
				usersXml.K("'  Email='");
				usersXml.K(SecurityElement.Escape(user.GetName()));
				usersXml.K("'  Notes='");
				usersXml.K(SecurityElement.Escape(user.GetDefaultValue()));
				usersXml.K("'/>");
			}

			usersXml.K("</Users>");

			RestoreSession();

			BuildSoapRequest("AddUserCollectionToGroup", "directory/", request);

			this.AddEscapedParameter("groupName", groupName);
			// The XML is passed through AddParameter2 rather than AddEscapedParameter, because its
			// values were already escaped attribute by attribute above.
			this.AddParameter2("usersInfoXml", usersXml.l());

			ExecuteMethod(UserGroupService.l());
		}

		/// <summary>
		/// Sends the same user XML as ApplyNamespacePrefix, but to AddUserCollectionToRole and
		/// keyed by role name.
		/// </summary>
		public void AddUsersToRole(string roleName)
		{
			ByteBuffer request=new ByteBuffer();
			ByteBuffer usersXml=new ByteBuffer();

			usersXml.K("<Users xmlns=''>");

			for(int index=0; index<users.a(); index++)
			{
				ListFieldInfo user=(ListFieldInfo)users.O(index);

				usersXml.K("<User Name='");
				usersXml.K(SecurityElement.Escape(user.GetDescription()));
				usersXml.K("'  LoginName='");
				usersXml.K(SecurityElement.Escape(user.GetGroup()));
				usersXml.K("'  Email='");
				usersXml.K(SecurityElement.Escape(user.GetName()));
				usersXml.K("'  Notes='");
				usersXml.K(SecurityElement.Escape(user.GetDefaultValue()));
				usersXml.K("'/>");
			}

			usersXml.K("</Users>");

			RestoreSession();

			BuildSoapRequest("AddUserCollectionToRole", "directory/", request);

			this.AddEscapedParameter("roleName", roleName);
			this.AddParameter2("usersInfoXml", usersXml.l());

			ExecuteMethod(UserGroupService.l());
		}

		/// <summary>
		/// RemoveGroup, SelectNode and the removal methods below each send a single request with no
		/// loop and no index wrapping of errors.
		/// </summary>
		public void RemoveGroup(string groupName)
		{
			ByteBuffer request=new ByteBuffer();

			RestoreSession();

			BuildSoapRequest("RemoveGroup", "directory/", request);

			this.AddEscapedParameter("groupName", groupName);

			ExecuteMethod(UserGroupService.l());
		}

		public void SelectNode(string roleName)
		{
			ByteBuffer request=new ByteBuffer();

			RestoreSession();

			BuildSoapRequest("RemoveRole", "directory/", request);

			this.AddEscapedParameter("roleName", roleName);

			ExecuteMethod(UserGroupService.l());
		}

		public void AppendRequest(string loginName)
		{
			ByteBuffer request=new ByteBuffer();
			// The user is removed from the whole site when scope is 0 and from the web otherwise.
			string method=scope==0 ? "RemoveUserFromSite" : "RemoveUserFromWeb";

			RestoreSession();

			BuildSoapRequest(method, "directory/", request);

			this.AddEscapedParameter("userLoginName", loginName);

			ExecuteMethod(UserGroupService.l());
		}

		public void RemoveUserFromGroup(string groupName, string loginName)
		{
			ByteBuffer request=new ByteBuffer();

			RestoreSession();

			BuildSoapRequest("RemoveUserFromGroup", "directory/", request);

			this.AddEscapedParameter("groupName", groupName);
			this.AddEscapedParameter("userLoginName", loginName);

			ExecuteMethod(UserGroupService.l());
		}

		public void RemoveUserFromRole(string roleName, string loginName)
		{
			ByteBuffer request=new ByteBuffer();

			RestoreSession();

			BuildSoapRequest("RemoveUserFromRole", "directory/", request);

			this.AddEscapedParameter("roleName", roleName);
			this.AddEscapedParameter("userLoginName", loginName);

			ExecuteMethod(UserGroupService.l());
		}

		/// <summary>
		/// Loads the scoped group collection into groups, replacing what the list held before.
		/// </summary>
		public void GetResponseLength()
		{
			ByteBuffer resultPath=new ByteBuffer();
			ByteBuffer path=new ByteBuffer();

			string method=scope==0 ? "GetGroupCollectionFromSite" : "GetGroupCollectionFromWeb";

			RestoreSession();

			// The list is cleared before the request is sent, so a failed request leaves groups
			// empty rather than stale.
			groups.Clear();

			BuildSoapRequest(method, "directory/", resultPath);
			ExecuteMethod(UserGroupService.l());

			// resultPath is handed to BuildSoapRequest, and its text then serves as the prefix of
			// every node path, e.g. prefix + "/GetGroupCollectionFromSite/Groups".
			path.O(resultPath.l());
			path.K("/");
			path.K(method);
			path.K("/Groups");

			((SoapClientMessage)this).SelectNode(path.l());

			int count=((SoapClientMessage)this).GetItemCount();

			// Node positions are one-based, so index 0 selects "/Groups/[1]" and the last of count
			// items selects "/Groups/[count]".
			for(int index=0; index<count; index++)
			{
				path.O(resultPath.l());
				path.K("/");
				path.K(method);
				path.K("/Groups/[");
				path.P(index+1);
				path.K("]");

				((SoapClientMessage)this).SelectNode(path.l());

				RequestState item=new RequestState();

				groups.Add(item);

				RequestState group=(RequestState)groups.Y();

				group.WritePendingText(GetResultString("ID"));
				group.WriteThirdText(GetResultString("Name"));
				group.WriteSecondText(GetResultString("Description"));

				// The listener receives description, ID and name in that order, with two empty
				// strings for the remaining arguments.
				NotifyGroupLoaded(GetResultString("Description")
				  , GetResultString("ID")
				  , GetResultString("Name")
				  , ""
				  , "");
			}

			qq();
		}

		/// <summary>
		/// Loads the site's roles into roles, using the same clear, select and walk pattern as the
		/// group load.
		/// </summary>
		public void GetItemCount()
		{
			ByteBuffer resultPath=new ByteBuffer();
			ByteBuffer path=new ByteBuffer();

			RestoreSession();

			roles.Clear();

			BuildSoapRequest("GetRolesAndPermissionsForSite", "directory/", resultPath);

			ExecuteMethod(UserGroupService.l());


			path.O(resultPath.l());
			path.K("/Roles/");

			((SoapClientMessage)this).SelectNode(path.l());

			int count=((SoapClientMessage)this).GetItemCount();

			for(int index=0; index<count; index++)
			{
				path.O(resultPath.l());
				path.K("/Roles/[");
				path.P(index+1);
				path.K("]");
				((SoapClientMessage)this).SelectNode(path.l());

				TransferSettings item=new TransferSettings();

				roles.Add(item);

				TransferSettings role=(TransferSettings)roles.Y();

				ByteBuffer permissions=new ByteBuffer();

				role.SetSecondValue(GetResultString("ID"));
				role.SetThirdValue(GetResultString("Name"));
				role.SetFirstValue(GetResultString("Description"));
				// The enabled flag comes from comparing the Hidden attribute with "True" (a zero
				// result gives true), and NotifyRoleLoaded passes it as its hidden argument.
				role.SetEnabled(((MimeContext)this).Y("True", GetResultString("Hidden"))==0);
				role.SetFourthValue(GetResultString("Type"));
				permissions.O(GetResultString("BasePermissions"));
				// A BasePermissions value matched against "FullMask" is stored as -1; any other
				// text is turned into a number, and that number is what GetParameterList and
				// GetTransferredDataLimit later send as permissionMask.
				role.SetByteCount(permissions.X("FullMask") ? -1 : permissions.Y());

				//Notification event
				NotifyRoleLoaded(role.GetFirstValue()
				  , role.IsEnabled()
				  , role.GetSecondValue()
				  , role.GetThirdValue()
				  , role.GetByteCount()
				  , role.GetFourthValue());

			}

			qq();
		}

		/// <summary>
		/// Loads users into users and picks the query from the stored attributes: the group
		/// selection wins over the role selection, and with neither the scoped site or web
		/// collection is fetched.
		/// </summary>
		public void GetRequestLength()
		{
			ByteBuffer resultPath=new ByteBuffer();
			ByteBuffer path=new ByteBuffer();

			string method=null;

			RestoreSession();

			users.Clear();

			// The groupName or roleName parameter is added here, before BuildSoapRequest is called
			// for this method.
			if(userGroup.b()>0)
			{
				method="GetUserCollectionFromGroup";
				AddEscapedParameter("groupName", userGroup.l());
			}
			else if(userRole.b()>0)
			{
				method="GetUserCollectionFromRole";
				AddEscapedParameter("roleName", userRole.l());
			}
			else
			{
				method=scope==0 ? "GetUserCollectionFromSite" : "GetUserCollectionFromWeb";
			}

			BuildSoapRequest(method, "directory/", resultPath);
			ExecuteMethod(UserGroupService.l());

			path.O(resultPath.l());
			path.K("/");
			path.K(method);
			path.K("/Users"); 

			((SoapClientMessage)this).SelectNode(path.l());

			int count=((SoapClientMessage)this).GetItemCount();

			for(int index=0; index<count; index++)
			{
				path.O(resultPath.l());
				path.K("/");
				path.K(method);
				path.K("/Users/[");
				path.P(index+1);
				path.K("]"); 

				((SoapClientMessage)this).SelectNode(path.l());

				ListFieldInfo item=new ListFieldInfo();

				users.Add(item);

				ListFieldInfo user=(ListFieldInfo)users.Y();

				// Attribute mapping used throughout the class: ID to Type, Sid to Value, Name to
				// Description, LoginName to Group, Email to Name, Notes to DefaultValue.
				user.SetType(GetResultString("ID"));
				user.SetValue(GetResultString("Sid"));
				user.SetDescription(GetResultString("Name"));
				user.SetGroup(GetResultString("LoginName"));
				user.SetName(GetResultString("Email"));
				user.SetDefaultValue(GetResultString("Notes"));
				// IsSiteAdmin sets the enabled flag and IsDomainGroup sets the flagged flag, each
				// true only when its comparison with "True" returns 0.
				user.SetEnabled(((MimeContext)this).Y("True", GetResultString("IsSiteAdmin"))==0);
				user.SetFlagged(((MimeContext)this).Y("True", GetResultString("IsDomainGroup"))==0);

				NotifyUserLoaded(
				  user.GetName()
				  , user.GetType()
				  , user.IsFlagged()
				  , user.IsEnabled()
				  , user.GetGroup()
				  , user.GetDescription()
				  , user.GetDefaultValue()
				  , user.GetValue()
				  );
			}

			qq();
		}

		//
		// Edit
		//
		public void UpdateGroups()
		{
			// Sends one UpdateGroupInfo request per entry in groups, renaming a group when a new
			// name is present; failures are wrapped with the item index as in AddGroups.
			ByteBuffer request=new ByteBuffer();

			for(int index=0; index<groups.a(); index++)
			{
				RequestState group=(RequestState)groups.O(index);

				RestoreSession();

				BuildSoapRequest("UpdateGroupInfo", "directory/", request);

				this.AddEscapedParameter("oldGroupName", group.ReadThirdText());
				// oldGroupName always gets the third text, while groupName gets the third text
				// when r on the fifth text returns 0 and the fifth text otherwise, so a group with
				// no new name keeps its old one.
				this.AddEscapedParameter("groupName", ((MimeContext)this).r(group.ReadFifthText())==0 ? group.ReadThirdText() : group.ReadFifthText());
				this.AddEscapedParameter("ownerIdentifier", group.ReadFourthText());
				this.AddEscapedParameter("ownerType", group.ReadIndex()==0 ? "User" : "Group");
				this.AddEscapedParameter("description", group.ReadSecondText());

				try
				{
					ExecuteMethod(UserGroupService.l());
				}
				catch(DirectoryException e)
				{
					ByteBuffer message=new ByteBuffer();

					message.K("Index: ");
					message.P(index);
					message.K(", Error: ");
					message.K(e.Message);

					throw new DirectoryException(909, message.l());
				}
			}

			qq();
		}

		/// <summary>
		/// Sends one UpdateRoleDefInfo per entry in roles, choosing the new role name by the same
		/// rule as UpdateGroups and sending the stored permission number.
		/// </summary>
		public void GetTransferredDataLimit()
		{
			ByteBuffer request=new ByteBuffer();

			for(int index=0; index<roles.a(); index++)
			{
				TransferSettings role=(TransferSettings)roles.O(index);

				RestoreSession();

				BuildSoapRequest("UpdateRoleDefInfo", "directory/", request);

				this.AddEscapedParameter("oldRoleName", role.GetThirdValue());
				this.AddEscapedParameter("roleName", ((MimeContext)this).r(role.GetFifthValue())==0 ? role.GetThirdValue() : role.GetFifthValue());
				this.AddEscapedParameter("description", role.GetFirstValue());

				ByteBuffer permissionMask=new ByteBuffer();
				permissionMask.l(role.GetByteCount());

				this.AddEscapedParameter("permissionMask", permissionMask.l());

				try
				{
					ExecuteMethod(UserGroupService.l());
				}
				catch(DirectoryException e)
				{
					ByteBuffer message=new ByteBuffer();

					message.K("Index: ");
					message.P(index);
					message.K(", Error: ");
					message.K(e.Message);

					throw new DirectoryException(909, message.l());
				}
			}

			qq();
		}

		/// <summary>
		/// Sends one UpdateUserInfo per entry in users, keyed by login name, with name, email and
		/// notes taken from the fields filled by GetRequestLength.
		/// </summary>
		public void GetSoapVersion()
		{
			ByteBuffer request=new ByteBuffer();

			for(int index=0; index<users.a(); index++)
			{
				ListFieldInfo user=(ListFieldInfo)users.O(index);

				RestoreSession();

				BuildSoapRequest("UpdateUserInfo", "directory/", request);

				this.AddEscapedParameter("userLoginName", user.GetGroup());
				this.AddEscapedParameter("userName", user.GetDescription());
				this.AddEscapedParameter("userEmail", user.GetName());
				this.AddEscapedParameter("userNotes", user.GetDefaultValue());

				try
				{
					ExecuteMethod(UserGroupService.l());
				}
				catch(DirectoryException e)
				{
					ByteBuffer message=new ByteBuffer();

					message.K("Index: ");
					message.P(index);
					message.K(", Error: ");
					message.K(e.Message);

					throw new DirectoryException(909, message.l());
				}
			}

			qq();
		}

		/// <summary>
		/// Replaces groups with the groups of one user; node paths use the fixed method name, e.g.
		/// prefix + "/GetGroupCollectionFromUser/Groups/[1]".
		/// </summary>
		public void LoadUserGroups(string loginName)
		{
			ByteBuffer resultPath=new ByteBuffer();
			ByteBuffer path=new ByteBuffer();

			RestoreSession();

			groups.Clear();

			BuildSoapRequest("GetGroupCollectionFromUser", "directory/", resultPath);

			this.AddEscapedParameter("userLoginName", loginName);

			ExecuteMethod(UserGroupService.l());

			path.O(resultPath.l());

			path.K("/GetGroupCollectionFromUser/Groups/");

			((SoapClientMessage)this).SelectNode(path.l());

			int count=((SoapClientMessage)this).GetItemCount();

			for(int index=0; index<count; index++)
			{
				path.O(resultPath.l());
				path.K("/GetGroupCollectionFromUser/Groups/[");
				path.P(index+1);
				path.K("]");
				((SoapClientMessage)this).SelectNode(path.l());

				RequestState item=new RequestState();

				groups.Add(item);

				RequestState group=(RequestState)groups.Y();

				group.WritePendingText(GetResultString("ID"));
				group.WriteThirdText(GetResultString("Name"));
				group.WriteSecondText(GetResultString("Description"));

				NotifyGroupLoaded(GetResultString("Description")
				  , GetResultString("ID")
				  , GetResultString("Name")
				  , ""
				  , "");
			}

			qq();
		}

		/// <summary>
		/// Replaces roles with the roles held by one user, parsed the same way as GetItemCount,
		/// including the FullMask rule.
		/// </summary>
		public void LoadUserRoles(string loginName)
		{
			ByteBuffer resultPath=new ByteBuffer();
			ByteBuffer path=new ByteBuffer();

			RestoreSession();

			roles.Clear();

			BuildSoapRequest("GetRoleCollectionFromUser", "directory/", resultPath);

			this.AddEscapedParameter("userLoginName", loginName);

			ExecuteMethod(UserGroupService.l());

			path.O(resultPath.l());

			path.K("/GetRoleCollectionFromUser/Roles/");

			((SoapClientMessage)this).SelectNode(path.l());

			int count=((SoapClientMessage)this).GetItemCount();

			for(int index=0; index<count; index++)
			{
				path.O(resultPath.l());
				path.K("/GetRoleCollectionFromUser/Roles/[");
				path.P(index+1);
				path.K("]");

				((SoapClientMessage)this).SelectNode(path.l());

				TransferSettings item=new TransferSettings();

				roles.Add(item);

				TransferSettings role=(TransferSettings)roles.Y();

				ByteBuffer permissions=new ByteBuffer();

				role.SetSecondValue(GetResultString("ID"));
				role.SetThirdValue(GetResultString("Name"));
				role.SetFirstValue(GetResultString("Description"));
				role.SetEnabled(((MimeContext)this).Y("True", GetResultString("Hidden"))==0);
				role.SetFourthValue(GetResultString("Type"));
				permissions.O(GetResultString("BasePermissions"));
				role.SetByteCount(permissions.X("FullMask") ? -1 : permissions.Y());

				//Notification event
				NotifyRoleLoaded(role.GetFirstValue()
				  , role.IsEnabled()
				  , role.GetSecondValue()
				  , role.GetThirdValue()
				  , role.GetByteCount()
				  , role.GetFourthValue());

			}

			qq();
		}

		/// <summary>
		/// Replaces roles with the roles of one group, using the same parsing and notification as
		/// LoadUserRoles.
		/// </summary>
		public void LoadGroupRoles(string groupName)
		{
			ByteBuffer resultPath=new ByteBuffer();
			ByteBuffer path=new ByteBuffer();

			RestoreSession();

			roles.Clear();

			BuildSoapRequest("GetRoleCollectionFromGroup", "directory/", resultPath);

			this.AddEscapedParameter("groupName", groupName);

			ExecuteMethod(UserGroupService.l());

			path.O(resultPath.l());

			path.K("/GetRoleCollectionFromGroup/Roles/");

			((SoapClientMessage)this).SelectNode(path.l());

			int count=((SoapClientMessage)this).GetItemCount();

			for(int index=0; index<count; index++)
			{
				path.O(resultPath.l());
				path.K("/GetRoleCollectionFromGroup/Roles/[");
				path.P(index+1);
				path.K("]");

				((SoapClientMessage)this).SelectNode(path.l());

				TransferSettings item=new TransferSettings();

				roles.Add(item);

				TransferSettings role=(TransferSettings)roles.Y();

				ByteBuffer permissions=new ByteBuffer();

				role.SetSecondValue(GetResultString("ID"));
				role.SetThirdValue(GetResultString("Name"));
				role.SetFirstValue(GetResultString("Description"));
				role.SetEnabled(((MimeContext)this).Y("True", GetResultString("Hidden"))==0);
				role.SetFourthValue(GetResultString("Type"));
				permissions.O(GetResultString("BasePermissions"));
				role.SetByteCount(permissions.X("FullMask") ? -1 : permissions.Y());

				//Notification event
				NotifyRoleLoaded(role.GetFirstValue()
				  , role.IsEnabled()
				  , role.GetSecondValue()
				  , role.GetThirdValue()
				  , role.GetByteCount()
				  , role.GetFourthValue());

			}

			qq();
		}

		//
		// Notification event
		//

		public void NotifyGroupLoaded(string description, string id, string name, string extra1, string extra2)
		{
			// Every load of a group reaches the listener through here, so a caller without a
			// listener only gets results through the lists.
			if(listener!=null)
			{
				listener.xt(description, id, name, extra1, extra2);
			}
		}

		public void NotifyRoleLoaded(string description, bool hidden, string id, string name, long permissionMask, string type)
		{
			if(listener!=null)
			{
				// The arguments are passed on in the order this method receives them, so callers
				// must supply the hidden flag second and the mask fifth.
				listener.J(description
					, hidden
					, id
					, name
					, permissionMask
					, type);
			}
		}

		public void NotifyUserLoaded(string email, string id, bool isDomainGroup, bool isSiteAdmin, string loginName, string name, string notes, string sid)
		{
			if(listener!=null)
			{
				// The order starts with email then id, which differs from the order in which
				// GetRequestLength sets these fields.
				listener.U(email
					, id
					, isDomainGroup
					, isSiteAdmin
					, loginName
					, name
					, notes
					, sid);
			}
		}

		public override void OnStringValue(int code, string text)
		{
			// Codes and text from the base class are passed on to the listener unchanged, or
			// dropped when no listener is set.
			if(listener!=null)
			{
				listener.IL(code, text);
			}
		}

		/// <summary>
		/// Handles the UserGroup and UserRole attributes here and passes every other attribute to
		/// the base. When source.m() is true the stored text is returned; otherwise source.b() is
		/// stored and an empty string is returned.
		/// </summary>
		protected internal override string ResolveAttribute(IParameterSource source)
		{
			string result;

			if(source.r("UserGroup"))
			{
				if(source.m())
				{
					result=userGroup.l();
				}
				else
				{
					userGroup.O(source.b());
					result="";
				}
			}
			else if(source.r("UserRole"))
			{
				if(source.m())
				{
					result=userRole.l();
				}
				else
				{
					userRole.O(source.b());
					result="";
				}
			}
			else
			{
				result=base.ResolveAttribute(source);
			}

			return result;
		}
	}

	/// <summary>
	/// Holds one set of flags, texts and numbers, with every setter except SetEmail also marking
	/// the object dirty.
	/// </summary>
	internal sealed class QueryOptions:ICloneable
	{
		private bool dirty;
		private bool allowEdits;
		private bool isActive;
		private bool isLocked;
		private bool isVisible;
		private bool isReadOnly;
                                                                                     
		private bool overridden;

		private ByteBuffer name=new ByteBuffer();
		private ByteBuffer title=new ByteBuffer();
		private ByteBuffer key=new ByteBuffer();
		private ByteBuffer label=new ByteBuffer();
		private ByteBuffer extraText1=new ByteBuffer();
		private ByteBuffer email=new ByteBuffer();
		private ByteBuffer extraText2=new ByteBuffer();
		private ByteBuffer owner=new ByteBuffer();
		private ByteBuffer description=new ByteBuffer();

		private int sortOrder;
		private int pageSize;

		/// <summary>
		/// A new instance starts dirty and visible, with edits, active, locked, read-only and
		/// overridden all false and both numbers 0.
		/// </summary>
		public QueryOptions()
		{
			dirty=true;
			allowEdits=false;
			sortOrder=0;
			isActive=false;
			isLocked=false;
			isVisible=true;
			isReadOnly=false;
			pageSize=0;
			this.overridden=false;
		}

		//
		// Member accessors
		//

		public bool IsDirty()
		{
			bool result=dirty;

			return result;
		}

		public string Name()
		{
			string result=name.l();

			return result;
		}

		public string Title()
		{
			string result=title.l();

			return result;
		}

		public string Key()
		{
			string result=key.l();

			return result;
		}

		public bool AllowEdits()
		{
			bool result=allowEdits;

			return result;
		}

		public int SortOrder()
		{
			int result=sortOrder;

			return result;
		}

		public string Label()
		{
			string result=label.l();

			return result;
		}

		public bool IsActive()
		{
			bool result=isActive;

			return result;
		}

		public string Email()
		{
			string result=email.l();

			return result;
		}

		public bool IsLocked()
		{
			bool result=isLocked;

			return result;
		}

		public bool IsVisible()
		{
			bool result=isVisible;

			return result;
		}

		public bool IsReadOnly()
		{
			bool result=isReadOnly;

			return result;
		}

		public int PageSize()
		{
			int result=pageSize;

			return result;
		}

		//
		// whether the value has been set
		//
		public bool IsOverridden()
		{
			bool result=overridden;

			return result;
		}

		public string Description()
		{
			string result=description.l();

			return result;
		}

		//
		// Member mutators
		//
		public void SetName(string value)
		{
			dirty=true;

			name.O(value);
		}

		public void SetTitle(string value)
		{
			dirty=true;

			title.O(value);
		}

		public void SetKey(string value)
		{
			dirty=true;

			key.O(value);
		}

		public void SetAllowEdits(bool value)
		{
			dirty=true;

			allowEdits=value;
		}

		public void SetSortOrder(int value)
		{
			dirty=true;

			sortOrder=value;
		}

		public void SetLabel(string value)
		{
			dirty=true;

			label.O(value);
		}

		public void SetIsActive(bool value)
		{
			dirty=true;

			isActive=value;
		}

		public void SetEmail(string value)
		{
			dirty=MeasureLength(value)==0;
			email.O(value);
		}

		public void SetIsLocked(bool value)
		{
			dirty=true;

			isLocked=value;
		}

		public void SetIsReadOnly(bool value)
		{
			dirty=true;

			isReadOnly=value;
		}

		public void SetOverridden(bool value)
		{
			// Marks the read-only flag as explicitly set whatever value is given; the value itself
			// is stored through SetIsReadOnly, which also sets dirty.
			this.overridden=true;

			this.SetIsReadOnly(value);
		}

		public void SetIsVisible(bool value)
		{
			dirty=true;

			isVisible=value;
		}

		public void SetPageSize(int value)
		{
         dirty=true;

         pageSize =value;
		}
                    
		public void SetOwner(string value)
		{
			dirty=true;

			owner.O(value);
		}

		public void SetDescription(string value)
		{
			dirty=true;

			description.O(value);
		}

		/// <summary>
		/// Reads value.Length, so a null argument causes the runtime's NullReferenceException.
		/// </summary>
		public int MeasureLength(string value)
		{
			int length=value.Length;

			return length;
		}

      #region ICloneable Implementation
      
		/// <summary>
		/// MemberwiseClone copies reference fields by reference, so the copy and the original share
		/// the same ByteBuffer instances and a text change made through one is seen by the other.
		/// </summary>
		public object Clone()
		{
         object copy = this.MemberwiseClone();

         return copy;
		}

      #endregion
      
	}                 

	/// <summary>
	/// Two parallel string lists in which a name and a value with the same index belong together.
	/// </summary>
	internal sealed class NameValueTable:ICloneable
	{
		private StringList names=new StringList();
		private StringList values=new StringList();

		/// <summary>
		/// An index below zero, or not below the bound of the names list, returns an empty string
		/// instead of throwing.
		/// </summary>
		public string GetName(int index)
		{
			string result;

			if(index>-1 && index<names.G())
			{
				result=names.K(index);
			}
			else
			{
				result="";
			}

			return result;
		}

		public string GetValue(int index)
		{
			string result;

			if(index>-1 && index<values.G())
			{
				result=values.K(index);
			}
			else
			{
				result="";
			}

			return result;
		}

		/// <summary>
		/// Only the names list is counted, so the count matches the values list only while the two
		/// lists grow together.
		/// </summary>
		public int Count()
		{
			return names.G();
		}

		/// <summary>
		/// Both lists are cleared together to keep the names and values aligned.
		/// </summary>
		public void Clear()
		{
			names.b();
			values.b();
		}

      #region ICloneable Implementation
      
		/// <summary>
		/// The shallow copy shares both StringList instances, so clearing the copy also clears the
		/// original.
		/// </summary>
		public object Clone()
		{
         object copy = this.MemberwiseClone();

         return copy;
		}

      #endregion
	}                 
}

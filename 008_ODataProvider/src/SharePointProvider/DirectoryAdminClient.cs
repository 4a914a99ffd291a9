/*
 * Sends user, group and role requests to a directory web service for a site and keeps the results
 * in three collections that the load and save methods share. Each request method resets the
 * session, builds a SOAP envelope for one operation under "directory/", adds its fields and sends
 * it through base.Login with UserGroupServicePath. Load methods clear their collection, send one
 * request, then walk the response entries by position, fill one settings object per entry and
 * report it to the callback sink. Add and update methods send one request per collection entry, so
 * the collection is filled or loaded before they are called. siteScope and the UserGroup and
 * UserRole filters decide which operation the scope-dependent methods use.
 */
using System;
using System.Security;

namespace SharePointProvider
{

	#region DirectoryAdminClient 

    /// <summary>
    /// Manages the users, groups and roles of a site through the directory service.
    /// </summary>
    sealed internal class DirectoryAdminClient : SharePointClient
    {
        /// <summary>
        /// Defaults to 0, so the site-collection operations (the FromSite variants and
        /// RemoveUserFromSite) are used until SetSiteScope gives another value.
        /// </summary>
        private int siteScope;
        /// <summary>
        /// Filled by GetRequest and LoadGroupsForUser and read by GetSiteUrl and UpdateGroups; each
        /// ViewSettings entry keeps the name in ListName, the ID in FolderPath, the description in
        /// ViewFields, the owner in ItemId, the default login in QueryText, the owner type in
        /// PageIndex and a new name in Scope.
        /// </summary>
        private ListFieldCollection groups = new ListFieldCollection();
        /// <summary>
        /// Filled by LoadRolesFromSite and SetRequestUrl and read by SaveNewRoles and UpdateRoles;
        /// each ConnectionSettings entry keeps the ID in Url, the name in User, the description in
        /// Host, the Hidden flag in IsComplete, the type in Domain, the permission mask in Position
        /// and a new name in Password.
        /// </summary>
        private ListFieldCollection roles = new ListFieldCollection();
        /// <summary>
        /// Filled by LoadUsers and read by AddUsersToGroup, DecodeValue and UpdateUsers; each
        /// FieldSettings entry keeps the ID in InternalName, Sid in Description, the name in
        /// DisplayName, the login in TypeName, the email in ColumnName, notes in DefaultValue,
        /// IsSiteAdmin in Hidden and IsDomainGroup in Required.
        /// </summary>
        private ListFieldCollection users = new ListFieldCollection();
        /// <summary>
        /// Set through GetProperty with "UserGroup"; while it holds text, LoadUsers asks for that
        /// group's users and ignores both the role filter and the scope.
        /// </summary>
        private PathBuilder userGroupFilter = new PathBuilder();
        /// <summary>
        /// Set through GetProperty with "UserRole"; LoadUsers uses it only when the group filter is
        /// empty.
        /// </summary>
        private PathBuilder userRoleFilter = new PathBuilder();
        /// <summary>
        /// Stays null when the callback is not a DirectoryCallbackSink, and every Notify and
        /// Forward method then does nothing.
        /// </summary>
        internal DirectoryCallbackSink callbackTarget = null;

        /// <summary>
        /// Construction.
        /// </summary>
        /// <param name="callback">A callback sink that receives the loaded entries, or any other object.</param>
        /// <param name="context">Passed on to the base class.</param>
        public DirectoryAdminClient(object callback, object context) : base(callback, context)
        {
            // Any other callback object is still handed to the base class; only the sink cast is
            // skipped.
            if(callback is DirectoryCallbackSink) 
            {
                callbackTarget = (DirectoryCallbackSink)callback;
            }            
           
            try 
            {
                // A ClientException from InitializeDefaults is swallowed so construction still
                // succeeds; other exception types still propagate.
                InitializeDefaults();
            }catch(ClientException) 
            {
            }
        }

        /// <summary>
        /// Sets the scope; 0 addresses the site collection, any other value the web.
        /// </summary>
        public void SetSiteScope(int scope) 
        {
            // Read at the moment GetRequest, Login or LoadUsers runs; e.g. 0 picks
            // GetGroupCollectionFromSite and 2 picks GetGroupCollectionFromWeb.
            this.siteScope = scope;
        }

        /// <summary>
        /// Returns the group collection.
        /// </summary>
        public ListFieldCollection GetRequestLength() 
        {
            // Returns the field itself, not a copy, so callers fill it before GetSiteUrl or
            // UpdateGroups and see it cleared by the next group load.
            return this.groups;
        }

        /// <summary>
        /// Returns the role collection.
        /// </summary>
        public ListFieldCollection GetAuthMode() 
        {
            // The same role collection object that SaveNewRoles and UpdateRoles read and the role
            // loaders clear and refill.
            return this.roles;
        }

        /// <summary>
        /// Returns the user collection.
        /// </summary>
        public ListFieldCollection ResetSession()
        {
            // The same user collection object that the user add and update methods read and
            // LoadUsers clears and refills.
            return this.users;
        }

        /// <summary>
        /// Adds each group of the group collection to the website.
        /// </summary>
        public void GetSiteUrl()
        {
            // rootPath is handed to each BuildSoapEnvelope call; check is reused to test each
            // required field in turn.
            PathBuilder rootPath = new PathBuilder();
            PathBuilder check = new PathBuilder();

            int index = 0;

            for (; index < groups.C(); index++)
            {
                ViewSettings group = (ViewSettings)groups.L(index);
                // The three checks run per group just before its request, so an invalid entry
                // stops the loop after every earlier group was already sent; the messages cover
                // ItemId (OwnerLogin), QueryText (DefaultLogin) and ListName (group name).
                check.e(group.ItemId());
                if (check.q() == 0)
                    throw new ClientException(909, "The OwnerLogin provided is invalid.");
                check.e(group.QueryText());
                if (check.q() == 0)
                    throw new ClientException(909, "The DefaultLogin provided is invalid.");
                check.e(group.ListName());
                if (check.q() == 0)
                    throw new ClientException(909, "The group name provided is invalid.");

                // The base prefix is needed because this class declares its own ResetSession(),
                // which returns the user collection; likewise base.Login and base.DecodeValue,
                // since the Login(string) and DecodeValue(string) declared here would otherwise be
                // chosen by overload resolution.
                base.ResetSession();
                BuildSoapEnvelope("AddGroup", "directory/", rootPath);
                AddEscapedField("groupName", group.ListName());
                AddEscapedField("ownerIdentifier", group.ItemId());
                // PageIndex 0 sends ownerType "User"; any other value, such as 1, sends "Group".
                AddEscapedField("ownerType", group.PageIndex() == 0 ? "User" : "Group");
                AddEscapedField("defaultUserLoginName", group.QueryText());
                AddEscapedField("description", group.ViewFields());
                try
                {
                    base.Login(UserGroupServicePath.e());
                }
                catch (ClientException ex)
                {
                    // A failure is rethrown with code 909 and a message built from "Index: ", the
                    // index and ", Error: " plus the original message, so the caller learns which
                    // entry stopped the loop; groups before it stay sent.
                    PathBuilder message = new PathBuilder();
                    message.a("Index: ");
                    message.I(index);
                    message.a(", Error: " + ex.Message);
                    throw new ClientException(909, message.e());
                }
            }

            ((IResponseReader)this).a();
        }

        /// <summary>
        /// Adds each role of the role collection to the website as a role definition.
        /// </summary>
        public void SaveNewRoles()
        {
            PathBuilder rootPath = new PathBuilder();

            int index = 0;

            for (; index < roles.C(); index++)
            {
                // One AddRoleDef request per role, with User as the role name and Host as the
                // description.
                ConnectionSettings role = (ConnectionSettings)roles.L(index);

                base.ResetSession();
                BuildSoapEnvelope("AddRoleDef", "directory/", rootPath);
				AddEscapedField("roleName", role.User());
				AddEscapedField("description", role.Host());
		        PathBuilder mask = new PathBuilder();
                // Position holds the mask from the role loaders, where -1 stands for FullMask;
                // that value goes through mask before being sent as permissionMask.
                mask.R(role.Position());
				AddEscapedField("permissionMask", mask.e());
                try
                {
                    base.Login(UserGroupServicePath.e());
                }
                catch (ClientException ex)
                {
                    // Same wrapping as in GetSiteUrl: code 909 and the failing role's index in the
                    // message.
                    PathBuilder message = new PathBuilder();
                    message.a("Index: ");
                    message.I(index);
                    message.a(", Error: " + ex.Message);
                    throw new ClientException(909, message.e());
                }
            }

            ((IResponseReader)this).a();
        }

        /// <summary>
        /// Adds the users of the user collection to a group.
        /// </summary>
        /// <param name="groupName">group to add users to.</param>
        public void AddUsersToGroup(string groupName)
        {
            PathBuilder rootPath = new PathBuilder();
            PathBuilder usersXml = new PathBuilder();

            // One Users element with a User child per collection entry; an empty collection still
            // sends an empty Users element.
            usersXml.a("<Users xmlns=''>");

            for (int index = 0; index < users.C(); index++)
            {
                FieldSettings user = (FieldSettings)users.L(index);
                // SecurityElement.Escape turns quotes, apostrophes, ampersands and angle brackets
                // into entities, so a name like O'Neil cannot close the single-quoted attribute; a
                // null value escapes to null and concatenates as empty text.
                usersXml.a("<User Name='" + SecurityElement.Escape(user.GetDisplayName()) + "'");
                usersXml.a("  LoginName='" + SecurityElement.Escape(user.GetTypeName()) + "'");
                usersXml.a("  Email='" + SecurityElement.Escape(user.GetColumnName()) + "'");
                usersXml.a("  Notes='" + SecurityElement.Escape(user.GetDefaultValue()) + "'");
                usersXml.a("/>");
            }

            usersXml.a("</Users>");

            base.ResetSession();
            BuildSoapEnvelope("AddUserCollectionToGroup", "directory/", rootPath);
            AddEscapedField("groupName", groupName);
            // The built markup goes through AddField, while the group name goes through
            // AddEscapedField like the other parameters.
            AddField("usersInfoXml", usersXml.e());
            // There is no try/catch here, so a ClientException reaches the caller without the
            // index wrapping used by the loops.
            base.Login(UserGroupServicePath.e());
        }

        /// <summary>
        /// Adds the users of the user collection to a role.
        /// </summary>
        /// <param name="roleName">role to add users to.</param>
        public void DecodeValue(string roleName)
        {
            PathBuilder rootPath = new PathBuilder();
            PathBuilder usersXml = new PathBuilder();

            // Builds the same markup as AddUsersToGroup; only the operation and the roleName
            // parameter differ, so a change to the User element belongs in both.
            usersXml.a("<Users xmlns=''>");

            for (int index = 0; index < users.C(); index++)
            {
                FieldSettings user = (FieldSettings)users.L(index);
                usersXml.a("<User Name='" + SecurityElement.Escape(user.GetDisplayName()) + "'");
                usersXml.a("  LoginName='" + SecurityElement.Escape(user.GetTypeName()) + "'");
                usersXml.a("  Email='" + SecurityElement.Escape(user.GetColumnName()) + "'");
                usersXml.a("  Notes='" + SecurityElement.Escape(user.GetDefaultValue()) + "'");
                usersXml.a("/>");
            }

            usersXml.a("</Users>");

            base.ResetSession();
            BuildSoapEnvelope("AddUserCollectionToRole", "directory/", rootPath);
            AddEscapedField("roleName", roleName);
            AddField("usersInfoXml", usersXml.e());
            base.Login(UserGroupServicePath.e());
        }

        /// <summary>
        /// Removes a group from the group collection of the website. Each group is identified by its display name.
        /// </summary>
        /// <param name="groupName">name of the group to remove</param>
        public void SetAgentString(string groupName)
        {
            PathBuilder rootPath = new PathBuilder();

            base.ResetSession();
            BuildSoapEnvelope("RemoveGroup", "directory/", rootPath);
            // The group is matched by name only; the group collection is neither read nor changed.
            AddEscapedField("groupName", groupName);
            base.Login(UserGroupServicePath.e());
        }

        /// <summary>
        /// Removes a role from the role collection of the website. Each role is identified by its display name.
        /// </summary>
        /// <param name="roleName">name of the role to remove</param>
        public void SetUserName(string roleName)
        {
            PathBuilder rootPath = new PathBuilder();

            base.ResetSession();
            BuildSoapEnvelope("RemoveRole", "directory/", rootPath);
            AddEscapedField("roleName", roleName);
            base.Login(UserGroupServicePath.e());
        }

        /// <summary>
        /// Removes a user. With scope 0 the user is removed from the site collection, 
        /// otherwise from the users of the web.
        /// </summary>
        /// <param name="userLoginName">user login name in the form domain\username</param>
        public void Login(string userLoginName)
        {
            PathBuilder rootPath = new PathBuilder();
            // Scope 0 chooses RemoveUserFromSite; any other value, e.g. 1, chooses
            // RemoveUserFromWeb.
            string method = this.siteScope == 0 ? "RemoveUserFromSite" : "RemoveUserFromWeb";

            base.ResetSession();
            BuildSoapEnvelope(method, "directory/", rootPath);
            AddEscapedField("userLoginName", userLoginName);
            base.Login(UserGroupServicePath.e());
        }

        /// <summary>
        /// Removes a user from a group.
        /// </summary>
        /// <param name="groupName">name of the group</param>
        /// <param name="userLoginName">login name of the user to remove</param>
        public void RemoveUserFromGroup(string groupName, string userLoginName)
        {
            PathBuilder rootPath = new PathBuilder();

            base.ResetSession();
            BuildSoapEnvelope("RemoveUserFromGroup", "directory/", rootPath);
            AddEscapedField("groupName", groupName);
            AddEscapedField("userLoginName", userLoginName);
            base.Login(UserGroupServicePath.e());
        }

        /// <summary>
        /// Removes a user from a role.
        /// </summary>
        /// <param name="roleName">name of the role</param>
        /// <param name="userLoginName">login name of the user to remove</param>
        public void RemoveUserFromRole(string roleName, string userLoginName)
        {
            PathBuilder rootPath = new PathBuilder();

            base.ResetSession();
            BuildSoapEnvelope("RemoveUserFromRole", "directory/", rootPath);
            AddEscapedField("roleName", roleName);
            AddEscapedField("userLoginName", userLoginName);
            base.Login(UserGroupServicePath.e());
        }

        /// <summary>
        /// Loads the collection of groups of the website.
        /// </summary>
        public void GetRequest()
        {
            PathBuilder rootPath = new PathBuilder();
            PathBuilder path = new PathBuilder();
            // The method name also names the response element, so it is reused when the result
            // paths are built below.
            String method = this.siteScope == 0 ? "GetGroupCollectionFromSite" : "GetGroupCollectionFromWeb";

            base.ResetSession();
            // Cleared before the request, so if sending fails the collection is left empty rather
            // than holding the previous load.
            groups.Clear();

            BuildSoapEnvelope(method, "directory/", rootPath);
            base.Login(UserGroupServicePath.e());

            // The path is the root, the method name and Groups, e.g.
            // <root>/GetGroupCollectionFromWeb/Groups; the count read after L bounds the loop.
            path.e(rootPath.e());
            path.a("/");
            path.a(method);
            path.a("/Groups");
            L(path.e());
            int count = ((ClientBase)this).h();
            for (int position = 0; position < count; position++)
            {
                path.e(rootPath.e());
                path.a("/");
                path.a(method);
                // The path uses position + 1, so the first group (position 0) is addressed as [1]
                // and the last of 4 as [4].
                path.a("/Groups/[" + (position + 1) + "]");
                L(path.e());
                ViewSettings added = new ViewSettings();
                groups.Add(added);
                ViewSettings group = (ViewSettings)groups.I();
                // Only ID, Name and Description are taken from the response; the owner, default
                // login and owner type of the new ViewSettings are not set here.
                group.FolderPath(base.DecodeValue("ID"));
                group.ListName(base.DecodeValue("Name"));
                group.ViewFields(base.DecodeValue("Description"));

                // The callback gets description, ID and name followed by two empty extras, in the
                // parameter order of NotifyGroupChange.
                NotifyGroupChange(base.DecodeValue("Description"), base.DecodeValue("ID"), base.DecodeValue("Name"), "", "");
            }
            ((IResponseReader)this).a();
        }

        /// <summary>
        /// Loads the collection of roles and their associated permissions from the website.
        /// </summary>
        public void LoadRolesFromSite()
        {
            PathBuilder rootPath = new PathBuilder();
            PathBuilder path = new PathBuilder();

            base.ResetSession();
            roles.Clear();

            BuildSoapEnvelope("GetRolesAndPermissionsForSite", "directory/", rootPath);
            base.Login(UserGroupServicePath.e());

            path.e(rootPath.e());
            // Role paths carry no method segment, unlike the group and user loaders: <root>/Roles/
            // and <root>/Roles/[n].
            path.a("/Roles/");
            L(path.e());
            int count = ((ClientBase)this).h();
            for (int position = 0; position < count; position++)
            {
                path.e(rootPath.e());
                path.a("/Roles/[" + (position + 1) + "]");

                L(path.e());
                ConnectionSettings added = new ConnectionSettings();
                roles.Add(added);
                ConnectionSettings role = (ConnectionSettings)roles.I();
                PathBuilder permissions = new PathBuilder();

                role.Url(base.DecodeValue("ID"));
                role.User(base.DecodeValue("Name"));
                role.Host(base.DecodeValue("Description"));
                // The Hidden flag is set true only when M returns 0 for "True" against the
                // response text.
                role.IsComplete(M("True", base.DecodeValue("Hidden")) == 0);
                role.Domain(base.DecodeValue("Type"));
                permissions.e(base.DecodeValue("BasePermissions"));
                // When W reports "FullMask" in BasePermissions the mask is stored as -1; otherwise
                // the value from Z is stored.
                role.Position(permissions.W("FullMask") ? -1 : permissions.Z());

                // Arguments are passed as description, hidden, ID, name, mask and type, the order
                // NotifyRoleChange expects.
                NotifyRoleChange(role.Host(), role.IsComplete(), role.Url(), role.User(), role.Position(), role.Domain());
            }
            ((IResponseReader)this).a();
        }

        /// <summary>
        /// Loads the collection of users of a group, of a role, or of the whole website.
        /// </summary>
        public void LoadUsers()
        {
            PathBuilder rootPath = new PathBuilder();
            PathBuilder path = new PathBuilder();
            String method = null;
            base.ResetSession();
            this.users.Clear();

            // A non-empty group filter wins; the role filter is used only when the group filter is
            // empty, and the scope decides only when both are empty, e.g. scope 0 gives
            // GetUserCollectionFromSite.
            if (userGroupFilter.q() > 0)
            {
                method = "GetUserCollectionFromGroup";
                AddEscapedField("groupName", userGroupFilter.e());
            }
            else if (userRoleFilter.q() > 0)
            {
                method = "GetUserCollectionFromRole";
                AddEscapedField("roleName", userRoleFilter.e());
            }
            else
                method = this.siteScope == 0 ? "GetUserCollectionFromSite" : "GetUserCollectionFromWeb";

            BuildSoapEnvelope(method, "directory/", rootPath);
            base.Login(UserGroupServicePath.e());

            path.e(rootPath.e());
            path.a("/");
            path.a(method);
            path.a("/Users");
            L(path.e());
            int count = ((ClientBase)this).h();
            for (int position = 0; position < count; position++)
            {
                path.e(rootPath.e());
                path.a("/" + method);
                // Each user is addressed as <root>/<method>/Users/[position + 1].
                path.a("/Users/[" + (position + 1) + "]");
                L(path.e());
                FieldSettings added = new FieldSettings();
                this.users.Add(added);
                FieldSettings user = (FieldSettings)this.users.I();

                user.SetInternalName(base.DecodeValue("ID"));
                user.SetDescription(base.DecodeValue("Sid"));
                user.SetDisplayName(base.DecodeValue("Name"));
                user.SetTypeName(base.DecodeValue("LoginName"));
                user.SetColumnName(base.DecodeValue("Email"));
                user.SetDefaultValue(base.DecodeValue("Notes"));
                // IsSiteAdmin lands in Hidden and IsDomainGroup in Required; NotifyUserChange
                // below passes them back under their directory meaning.
                user.SetHidden(M("True", base.DecodeValue("IsSiteAdmin")) == 0);
                user.SetRequired(M("True", base.DecodeValue("IsDomainGroup")) == 0);

                // Argument order follows NotifyUserChange: email, ID, domain-group flag,
                // site-admin flag, login, name, notes, sid.
                NotifyUserChange(user.GetColumnName(), user.GetInternalName(), user.IsRequired(), user.IsHidden(), user.GetTypeName(), user.GetDisplayName(), user.GetDefaultValue(), user.GetDescription());
            }
            ((IResponseReader)this).a();
        }

        /// <summary>
        /// Updates group information for each group in the group collection.
        /// Each group is identified by its display name.
        /// </summary>
        public void UpdateGroups()
        {
            PathBuilder rootPath = new PathBuilder();

            for (int index = 0; index < groups.C(); index++)
            {
                ViewSettings group = (ViewSettings)groups.L(index);

                base.ResetSession();
                BuildSoapEnvelope("UpdateGroupInfo", "directory/", rootPath);
                // The current ListName identifies the group to the service as oldGroupName, so it
                // must still match the stored group name.
                AddEscapedField("oldGroupName", group.ListName());
                // When h returns 0 for Scope() the old name is sent again and the group keeps its
                // name; otherwise Scope() is the new name, e.g. ListName "Team" with Scope "Team
                // A" renames it.
                AddEscapedField("groupName", ((IResponseReader)this).h(group.Scope()) == 0 ? group.ListName() : group.Scope());
                AddEscapedField("ownerIdentifier", group.ItemId());
                AddEscapedField("ownerType", group.PageIndex() == 0 ? "User" : "Group");
                AddEscapedField("description", group.ViewFields());

                try
                {
                    base.Login(UserGroupServicePath.e());
                }
                catch (ClientException ex)
                {
                    PathBuilder message = new PathBuilder();
                    message.a("Index: ");
                    message.I(index);
                    message.a(", Error: " + ex.Message);
                    throw new ClientException(909, message.e());
                }
            }
            ((IResponseReader)this).a();
        }

        /// <summary>
        /// Updates the role definition of each role in the role collection.
        /// </summary>
        public void UpdateRoles()
        {
            PathBuilder rootPath = new PathBuilder();

            for (int index = 0; index < roles.C(); index++)
            {
                ConnectionSettings role = (ConnectionSettings)roles.L(index);

                base.ResetSession();
                BuildSoapEnvelope("UpdateRoleDefInfo", "directory/", rootPath);
                AddEscapedField("oldRoleName", role.User());
                // Same rename rule with Password as the new role name; when h returns 0 for it,
                // User is sent again.
                AddEscapedField("roleName", ((IResponseReader)this).h(role.Password()) == 0 ? role.User() : role.Password());
                AddEscapedField("description", role.Host());

                PathBuilder mask = new PathBuilder();
                // The mask from Position is sent again as permissionMask, so a role loaded with
                // FullMask goes back as -1 through mask.
                mask.R(role.Position());
                AddEscapedField("permissionMask", mask.e());
                try
                {
                    base.Login(UserGroupServicePath.e());
                }
                catch (ClientException ex)
                {
                    PathBuilder message = new PathBuilder();
                    message.a("Index: ");
                    message.I(index);
                    message.a(", Error: " + ex.Message);
                    throw new ClientException(909, message.e());
                }
            }
            ((IResponseReader)this).a();
        }

        /// <summary>
        /// Updates the information of each user in the user collection. The user is identified by its login name.
        /// </summary>
        public void UpdateUsers()
        {
            PathBuilder rootPath = new PathBuilder();

            for (int index = 0; index < users.C(); index++)
            {
                FieldSettings user = (FieldSettings)users.L(index);

                base.ResetSession();
                BuildSoapEnvelope("UpdateUserInfo", "directory/", rootPath);

                // The login name in TypeName identifies the user; the name, email and notes are
                // the values written.
                AddEscapedField("userLoginName", user.GetTypeName());
                AddEscapedField("userName", user.GetDisplayName());
                AddEscapedField("userEmail", user.GetColumnName());
                AddEscapedField("userNotes", user.GetDefaultValue());

                try
                {
                    base.Login(UserGroupServicePath.e());
                }
                catch (ClientException ex)
                {
                    PathBuilder message = new PathBuilder();
                    message.a("Index: ");
                    message.I(index);
                    message.a(", Error: " + ex.Message);
                    throw new ClientException(909, message.e());
                }
            }
            ((IResponseReader)this).a();
        }

        /// <summary>
        /// Loads all groups to which a user belongs. The user is identified by the user's login name.
        /// </summary>
        /// <param name="userLoginName">login name of the user in the domain\username form</param>
        public void LoadGroupsForUser(string userLoginName)
        {
            PathBuilder rootPath = new PathBuilder();
            PathBuilder path = new PathBuilder();

            base.ResetSession();
            // Cleared first, like GetRequest, so the result replaces an earlier group load instead
            // of adding to it.
            groups.Clear();

            BuildSoapEnvelope("GetGroupCollectionFromUser", "directory/", rootPath);
            AddEscapedField("userLoginName", userLoginName);
            base.Login(UserGroupServicePath.e());

            path.e(rootPath.e());
            // The response path is fixed to this operation, e.g.
            // <root>/GetGroupCollectionFromUser/Groups/[1] for the first group.
            path.a("/GetGroupCollectionFromUser/Groups/");
            L(path.e());
            int count = ((ClientBase)this).h();
            for (int position = 0; position < count; position++)
            {
                path.e(rootPath.e());
                path.a("/GetGroupCollectionFromUser/Groups/[" + (position + 1) + "]");
                L(path.e());
                ViewSettings added = new ViewSettings();
                groups.Add(added);
                ViewSettings group = (ViewSettings)groups.I();

                group.FolderPath(base.DecodeValue("ID"));
                group.ListName(base.DecodeValue("Name"));
                group.ViewFields(base.DecodeValue("Description"));

                NotifyGroupChange(base.DecodeValue("Description"), base.DecodeValue("ID"), base.DecodeValue("Name"), "", "");
            }
            ((IResponseReader)this).a();

        }

        /// <summary>
        /// Loads all roles to which the specified user belongs. 
        /// The user is identified by the user's login name.
        /// </summary>
        /// <param name="userLoginName">login name of the user in the domain\username form</param>
        public void SetRequestUrl(string userLoginName)
        {
            PathBuilder rootPath = new PathBuilder();
            PathBuilder path = new PathBuilder();

            base.ResetSession();
            // Replaces the role collection, so a later UpdateRoles or SaveNewRoles works on this
            // user's roles only.
            this.roles.Clear();

            BuildSoapEnvelope("GetRoleCollectionFromUser", "directory/", rootPath);
            AddEscapedField("userLoginName", userLoginName);

            base.Login(UserGroupServicePath.e());

            path.e(rootPath.e());
            path.a("/GetRoleCollectionFromUser/Roles/");
            L(path.e());
            int count = ((ClientBase)this).h();
            for (int position = 0; position < count; position++)
            {
                path.e(rootPath.e());
                path.a("/GetRoleCollectionFromUser/Roles/[" + (position + 1) + "]");

                L(path.e());
                ConnectionSettings added = new ConnectionSettings();
                roles.Add(added);
                ConnectionSettings role = (ConnectionSettings)roles.I();
                PathBuilder permissions = new PathBuilder();

                role.Url(base.DecodeValue("ID"));
                role.User(base.DecodeValue("Name"));
                role.Host(base.DecodeValue("Description"));
                role.IsComplete(M("True", base.DecodeValue("Hidden")) == 0);
                role.Domain(base.DecodeValue("Type"));
                permissions.e(base.DecodeValue("BasePermissions"));
                // Same FullMask rule as LoadRolesFromSite, with -1L as the stored mask.
                role.Position(permissions.W("FullMask") ? -1L : permissions.Z());

                NotifyRoleChange(role.Host(), role.IsComplete(), role.Url(), role.User(), role.Position(), role.Domain());
            }
            ((IResponseReader)this).a();
        }



        /// <summary>
        /// Passes a loaded group to the callback target.
        /// </summary>
        public void NotifyGroupChange(string description, string id, string name, string extra1, string extra2)
        {
            // Each Notify and Forward method checks callbackTarget because it stays null for
            // callbacks that are not sinks.
            if (callbackTarget != null)
            {
                callbackTarget.V(description, id, name, extra1, extra2);
            }
        }

        /// <summary>
        /// Passes a loaded role to the callback target.
        /// </summary>
        public void NotifyRoleChange(string description, bool hidden, string id, string name, long permissions, string type)
        {
            if (callbackTarget != null)
            {
                callbackTarget.f(description, hidden, id, name, permissions, type);
            }
        }

        /// <summary>
        /// Passes a loaded user to the callback target.
        /// </summary>
        public void NotifyUserChange(string email, string id, bool isDomainGroup, bool isSiteAdmin, string loginName, string name, string notes, string sid)
        {
            if (callbackTarget != null)
            {
                callbackTarget.i(email, id, isDomainGroup, isSiteAdmin, loginName, name, notes, sid);
            }
        }

        /// <summary>
        /// Passes a message to the callback target.
        /// </summary>
        public override void NotifyMessage(Int32 code, string message)
        {
            if (callbackTarget != null)
            {
                callbackTarget.mm(code, message);
            }
        }

        /// <summary>
        /// Forwards bytes to the callback target.
        /// </summary>
        public override void ForwardBytes(byte[] data, string name, string contentType, string encoding, bool[] flags)
        {
            if (callbackTarget != null)
            {
                ((IDownloadEvents)callbackTarget).E(data, name, contentType, encoding, flags);
            }
        }

        /// <summary>
        /// Forwards text to the callback target.
        /// </summary>
        public override void ForwardText(String text)
        {
            if (callbackTarget != null)
            {
                ((IDownloadEvents)callbackTarget).E(text);
            }
        }

        /// <summary>
        /// Reads or sets the UserGroup and UserRole filters; other properties go to the base class.
        /// </summary>
        protected internal override string GetProperty(CookieHeader property)
        {
            // Only UserGroup and UserRole are handled here; every other property goes on to the
            // base class.
            if(property.n("UserGroup")) 
            {
                // When property.L() holds, the filter's current text is returned; otherwise the
                // filter takes property.q() and an empty string is returned, and it stays in
                // effect for every later LoadUsers call until replaced.
                if(property.L()) 
                {
                    return userGroupFilter.e();
                }
               userGroupFilter.e(property.q());
               return "";
            } 
            else if(property.n("UserRole")) 
            {
                if(property.L()) 
                {
                    return userRoleFilter.e();
                }
                userRoleFilter.e(property.q());
                return "";
            }

            return base.GetProperty(property);
        }
    }
    #endregion 
}

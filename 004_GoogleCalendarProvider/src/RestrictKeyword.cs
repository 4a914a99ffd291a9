/*
 * Guards a block of script keywords behind an authorization check, or, as a childless top-level
 * declaration, contributes an initializer instead. The parse-node constructor turns the tag's
 * attributes into expressions and sets Phase to 1 when the node has children, otherwise requiring
 * a top-level position. At run time Process calls Authenticate, which tries the configured users,
 * roles and tokens, then optional configured lookup services, and on failure writes
 * WWW-Authenticate headers and a 401 or 403 status. The guarded children run only on success, and
 * an attached else keyword runs otherwise. Compile and EmitBlock serve Phase 1 while Render and
 * EmitInit serve Phase 0, and both pairs emit a constructor call with the same eight arguments.
 */
using System;

namespace GoogleCalendarProvider
{
    internal sealed class RestrictKeyword : KeywordBase, IKeywordHandler
    {
        /// <summary>
        /// Parse node whose children form the guarded block; it stays null when the three-string
        /// constructor is used, which also leaves Phase at 0.
        /// </summary>
        private ParseNode node;
        /// <summary>
        /// Set only by AttachElse; Process runs it in place of the children when Authenticate
        /// returns false.
        /// </summary>
        private KeywordBase elseKeyword;
        private string keywordName = null;
        /// <summary>
        /// Read in this class only as the sixth emitted constructor argument; visibility="local"
        /// sets it false, and any other visibility value sets it true.
        /// </summary>
        public bool LocalOnly = true;
        /// <summary>
        /// 0 is the top-level form, where Process does nothing and only Render may be used; 1 is
        /// the block form, where only Compile may be used.
        /// </summary>
        public int Phase = 0;
        private ValueExpression roleExpression = null;
        private ValueExpression userExpression = null;
        private ValueExpression authTokenExpression = null;
        private ValueExpression authSchemeExpression = null;
        /// <summary>
        /// message and detail are overwritten by every lookup call that returns at least one row,
        /// so after Authenticate they hold the values from the last such call.
        /// </summary>
        private string message = "";
        private string detail = "";
        /// <summary>
        /// Resource path sent to the lookup services after its root prefix is trimmed; SetBasePath
        /// can replace it.
        /// </summary>
        private string basePath = null;

        public RestrictKeyword(ParseNode parseNode)
        {
            node = parseNode;
            keywordName = Definition.p(parseNode);
            basePath = node.B.csg;
            elseKeyword = null;
            CallbackList children = node.N();
            // Any child at all switches the keyword to the block form; an empty or absent child
            // list keeps Phase 0.
            if (children != null && children.v() > 0)
            {
                Phase = 1;
            }
            if (Phase == 0)
            {
                ScriptChecker.o(parseNode.J());
                // A top-level restrict needs a TopLevelKeyword on the node reached through J();
                // otherwise construction fails here, before any attribute is read.
                if (!(parseNode.J().crg is TopLevelKeyword))
                {
                    throw new ScriptException(GetKeywordName(), GetKeywordName() + " can only appear at the top of the script.", parseNode);
                }
            }
            NodeEnumerator attributes = parseNode.cra.c();
            while (attributes.MoveNext())
            {
                ParseElement attribute = (ParseElement)attributes.GetCurrent();
                string name = attribute.S();
                string value = attribute.Y();
                // Any attribute name starting with "user" in any case, such as "users", feeds
                // userExpression; the other names must match exactly, ignoring case. A repeated
                // attribute overwrites the earlier one, and an unknown name aborts with a
                // ScriptException.
                if (name.ToLower().StartsWith("user"))
                {
                    userExpression = new ValueExpression(value, node);
                }
                else if (StringHelper2.EqualsIgnoreCase(name, "role"))
                {
                    roleExpression = new ValueExpression(value, node);
                }
                else if (StringHelper2.EqualsIgnoreCase(name, "authtoken"))
                {
                    authTokenExpression = new ValueExpression(value, node);
                }
                else if (StringHelper2.EqualsIgnoreCase(name, "visibility"))
                {
                    LocalOnly = !StringHelper2.EqualsIgnoreCase(value, "local");
                }
                else if (StringHelper2.EqualsIgnoreCase(name, "authscheme"))
                {
                    authSchemeExpression = new ValueExpression(value, node);
                }
                else
                {
                    throw new ScriptException(GetKeywordName(), "Unknown attribute " + name + ".", parseNode);
                }
            }
        }

        /// <summary>
        /// Builds a keyword from plain strings with no parse node, so Phase stays 0 and keywordName
        /// stays null. Each list becomes an expression only when StringHelper.e is false for it.
        /// </summary>
        public RestrictKeyword(string users, string roles, string path)
        {
            if (!StringHelper.e(users))
            {
                userExpression = new ValueExpression(users, null);
            }
            if (!StringHelper.e(roles))
            {
                roleExpression = new ValueExpression(roles, null);
            }
            basePath = path;
        }

        public void Process(RequestContext context)
        {
            // A Phase 0 keyword has no block to guard, so run-time processing is a no-op.
            if (Phase != 1)
            {
                return;
            }
            if (Authenticate(context))
            {
                // Children run in parse order with the same context, and a child carrying no
                // keyword is skipped.
                CallbackList children = node.N();
                NodeEnumerator enumerator = children.c();
                while (enumerator.MoveNext())
                {
                    ParseNode child = (ParseNode)enumerator.GetCurrent();
                    KeywordBase keyword = (KeywordBase)child.crg;
                    if (keyword != null)
                    {
                        keyword.Process(context);
                    }
                }
            }
            else if (elseKeyword != null)
            {
                elseKeyword.Process(context);
            }
        }

        public bool Authenticate(RequestContext context)
        {
            bool authorized = false;
            // The expressions are evaluated against the context on every call, so the allowed
            // users, roles and tokens can change from request to request.
            string users = userExpression == null ? null : userExpression.e(context);
            string roles = roleExpression == null ? null : roleExpression.e(context);
            string[] roleList = SplitNames(roles);
            // The token list is split on commas, semicolons, spaces, tabs and newlines, the same
            // separators SplitNames uses.
            string[] authTokens = authTokenExpression == null ? null : ConnectionStringUtil.M(authTokenExpression.e(context), true, new char[] { ',', ';', ' ', '\t', '\n' }, true, true);
            HttpRequest request = HttpContextAccessor.D();
            string user = null;
            string authToken = null;
            bool tokenInUrl = false;

            // The presented token is sought in several request sources in turn, and the first
            // non-null value wins; tokenInUrl records whether that value came from the URL forms.
            if (request != null)
            {
                user = request.E();
                authToken = request.w().N(AuthFields.m);
                if (authToken == null)
                {
                    authToken = request.w().N(AuthFields.P);
                }
                if (authToken == null)
                {
                    authToken = request.w().N(AuthFields.q);
                }
                if (authToken == null)
                {
                    authToken = request.w().J("@" + AuthFields.v);
                    // tokenInUrl becomes true only when "@" plus the AuthFields.v name appears
                    // past index 0 of the string returned by a().
                    tokenInUrl = request.w().a().IndexOf("@" + AuthFields.v) > 0;
                }
                if (authToken == null)
                {
                    // The next fallback is a path segment starting with '@', as read by
                    // GetUserFromPath.
                    authToken = GetUserFromPath(request);
                    if (authToken != null)
                    {
                        tokenInUrl = true;
                    }
                }
            }
            if (authToken == null)
            {
                // Without a request, or when every request source fails, the token comes from the
                // context.
                authToken = context.cff.byz;
            }

            // Local checks run in the order users, roles, tokens, and each later check runs only
            // when the earlier ones did not authorize. The user and role checks also need a user
            // for which StringHelper.e is false.
            if (users != null && !StringHelper.e(user))
            {
                authorized = ConnectionStringUtil.WS(user, SplitNames(users));
            }
            if (roleList != null && !authorized && !StringHelper.e(user))
            {
                for (int i = 0; i < roleList.Length; i++)
                {
                    // The first role accepted by request.I ends the loop; request is non-null
                    // here, because user can only be set when a request exists.
                    if (request.I(roleList[i]))
                    {
                        authorized = true;
                        break;
                    }
                }
            }
            if (authTokens != null && !authorized && !StringHelper.e(authToken))
            {
                for (int i = 0; i < authTokens.Length; i++)
                {
                    // Tokens are compared with exact, case-sensitive string equality against every
                    // entry in the configured list.
                    if (authToken.Equals(authTokens[i]))
                    {
                        authorized = true;
                        break;
                    }
                }
            }

            // Once the local checks fail, the configured lookup services decide, and they run on a
            // separate RequestContext built from this one.
            if (!authorized)
            {
                RequestContext lookupContext = context.o(context.T(), context.cfm, context.cfq);
                lookupContext.cff = NodeCloner.M(context.cff);
                lookupContext.cff.Q = null;
                HttpClientHelper source = new HttpRequestSender(lookupContext);
                string resourcePath = StringHelper.en(basePath);
                string rootPath = StringHelper.en(context.cff.N);
                // The root prefix is dropped when the root occurs in the resource path and is
                // shorter than it. For example, "/app/docs" with root "/app" gives "/docs"; equal
                // values are left untouched.
                if (resourcePath.IndexOf(rootPath) != -1 && rootPath.Length < resourcePath.Length)
                {
                    resourcePath = StringHelper2.Substring(resourcePath, rootPath.Length);
                }
                HttpHeaderSet[] results;
                HttpHeaderSet result;
                string success;

                // The first lookup runs only when ConfigFlags.cft is set, and it sends the user,
                // request data, resource path, token and the configured users and roles. Only the
                // first returned row is read, and its success value must equal "true", ignoring
                // case.
                if (!ConnectionStringUtil.IsNullOrEmpty(ConfigFlags.cft))
                {
                    HttpHeaderSet input = source.dF();
                    input.setValue(AuthFields.x, user);
                    input.setValue(AuthFields.k, "");
                    if (request != null)
                    {
                        input.setValue(AuthFields.e, request.w().j());
                        input.setValue(AuthFields.J, request.w().b());
                    }
                    else
                    {
                        input.setValue(AuthFields.e, context.N().K(""));
                    }
                    input.setValue(AuthFields.s, resourcePath);
                    input.setValue(AuthFields.v, authToken);
                    input.setValue(AuthFields.r, users);
                    input.setValue(AuthFields.U, roles);
                    results = source.ls(ConfigFlags.cft, input, source.getTableRow());
                    if (results != null && results.Length > 0)
                    {
                        result = results[0];
                        success = result.getValue(AuthFields.i);
                        message = result.getValue(AuthFields.W);
                        detail = result.getValue(AuthFields.A);
                        if (success != null && StringHelper2.EqualsIgnoreCase(success, "true"))
                        {
                            authorized = true;
                        }
                    }
                }

                // This is the second chance: credentials are taken from an Authorization header
                // and passed to the login service, then the cft lookup is repeated with the
                // possibly updated user.
                if (!authorized)
                {
                    string password = "";
                    string userName = user;
                    string scheme = "";
                    if (request != null)
                    {
                        HttpResponseWriter headers = context.S("");
                        string authorization = headers.K("Authorization");
                        if (authorization != null && authorization.Length > 0)
                        {
                            // The header is split on spaces, so "Basic abc" gives scheme "Basic"
                            // and credentials "abc". Only the Basic scheme is unpacked; other
                            // schemes keep userName as the request user and send an empty
                            // password.
                            string[] parts = StringHelper2.Split(authorization, " ");
                            if (parts.Length > 1)
                            {
                                scheme = parts[0];
                                string credentials = parts[1];
                                if (scheme.ToLower().Equals("basic"))
                                {
                                    userName = StringHelper.ew(credentials);
                                    // The split happens at the first colon, so a value "u:pa:ss"
                                    // gives user "u" and password "pa:ss"; without a colon the
                                    // whole value stays as the user name and the password stays
                                    // empty.
                                    int colon = userName.IndexOf(':');
                                    if (colon >= 0)
                                    {
                                        password = StringHelper2.Substring(userName, colon + 1);
                                        userName = StringHelper2.Substring(userName, 0, colon);
                                    }
                                }
                            }
                        }
                    }

                    // The login call is skipped when it is not configured, or when StringHelper.e
                    // holds for both userName and authToken.
                    if (!ConnectionStringUtil.IsNullOrEmpty(ConfigFlags.cfs) && !(StringHelper.e(userName) && StringHelper.e(authToken)))
                    {
                        HttpHeaderSet login = source.dF();
                        login.setValue(AuthFields.x, userName);
                        login.setValue(AuthFields.o, password);
                        login.setValue(AuthFields.B, scheme);
                        login.setValue(AuthFields.v, authToken);
                        // The boolean is sent as text, so the field carries "True" or "False".
                        login.setValue(AuthFields.c, "" + tokenInUrl);
                        results = source.ls(ConfigFlags.cfs, login, source.getTableRow());
                        if (results != null && results.Length > 0)
                        {
                            result = results[0];
                            success = result.getValue(AuthFields.i);
                            message = result.getValue(AuthFields.W);
                            detail = result.getValue(AuthFields.A);
                            // A successful login does not set authorized; it only refreshes user,
                            // from the request first and then from the result row. The cft lookup
                            // below then makes the actual decision.
                            if (success != null && StringHelper2.EqualsIgnoreCase(success, "true"))
                            {
                                if (request != null)
                                {
                                    user = request.E();
                                }
                                if (StringHelper.e(user))
                                {
                                    user = result.getValue(AuthFields.x);
                                }
                            }
                        }
                    }

                    // This repeats the first lookup with the refreshed user but without the token
                    // field; it is skipped when StringHelper.e holds for both user and authToken.
                    if (!ConnectionStringUtil.IsNullOrEmpty(ConfigFlags.cft) && !(StringHelper.e(user) && StringHelper.e(authToken)))
                    {
                        HttpHeaderSet input = source.dF();
                        input.setValue(AuthFields.x, user);
                        input.setValue(AuthFields.k, "");
                        if (request != null)
                        {
                            input.setValue(AuthFields.e, request.w().j());
                            input.setValue(AuthFields.J, request.w().b());
                        }
                        else
                        {
                            input.setValue(AuthFields.e, context.N().K(""));
                        }
                        input.setValue(AuthFields.s, resourcePath);
                        input.setValue(AuthFields.r, users);
                        input.setValue(AuthFields.U, roles);
                        results = source.ls(ConfigFlags.cft, input, source.getTableRow());
                        if (results != null && results.Length > 0)
                        {
                            result = results[0];
                            success = result.getValue(AuthFields.i);
                            message = result.getValue(AuthFields.W);
                            detail = result.getValue(AuthFields.A);
                            if (success != null && StringHelper2.EqualsIgnoreCase(success, "true"))
                            {
                                authorized = true;
                            }
                        }
                    }
                }
            }

            // An authorized user is recorded on the session object fetched from context.cfh, and
            // this happens only when StringHelper.e is false for that user.
            if (authorized && !StringHelper.e(user))
            {
                SessionValue session = (SessionValue)context.cfh.M("_mirorel");
                session.Y = user;
            }

            if (!authorized && request != null)
            {
                HttpResponseWriter headers = context.S("");
                // Without an authscheme attribute, only the Basic challenge is offered. Each
                // listed scheme that WA matches adds its own WWW-Authenticate header, in the fixed
                // order Basic, NTLM, Negotiate, Digest.
                string schemes = authSchemeExpression == null ? "Basic" : authSchemeExpression.e(context);
                if (ConnectionStringUtil.WA(schemes, "Basic"))
                {
                    headers.sR("WWW-Authenticate", "Basic realm=\"EvdeFen Web Server\"");
                }
                if (ConnectionStringUtil.WA(schemes, "NTLM"))
                {
                    headers.sR("WWW-Authenticate", "NTLM");
                }
                if (ConnectionStringUtil.WA(schemes, "Negotiate"))
                {
                    headers.sR("WWW-Authenticate", "Negotiate");
                }
                if (ConnectionStringUtil.WA(schemes, "Digest"))
                {
                    headers.sR("WWW-Authenticate", "Digest");
                }
                HttpResponseWriter response = context.S("_response");
                // 401 is sent when no user is known, so the client may retry with credentials; 403
                // is sent when a user is known but was refused.
                if (StringHelper.e(user))
                {
                    response.sR("statuscode", "401");
                    response.sR("statusdescription", "Unauthorized.");
                    request.g().B(401, "Unauthorized.");
                }
                else
                {
                    response.sR("statuscode", "403");
                    response.sR("statusdescription", "Forbidden.");
                    request.g().B(403, "Forbidden.");
                }
            }
            // Failures with no request still return false, but no headers or status are written.
            return authorized;
        }

        public string GetMessage()
        {
            return message;
        }

        public string GetDetail()
        {
            return detail;
        }

        /// <summary>
        /// Only an ElseKeyword node is accepted; any other node is ignored, leaving elseKeyword
        /// unchanged.
        /// </summary>
        public void AttachElse(ParseNode elseNode)
        {
            if (elseNode.crg is ElseKeyword)
            {
                node.x(elseNode);
                elseKeyword = (ElseKeyword)elseNode.crg;
            }
        }

        public static string GetUserFromPath(HttpRequest request)
        {
            if (request == null)
            {
                return null;
            }
            string user = null;
            string path = request.w().N();
            string root = request.w().F();
            string relative = StringHelper2.Substring(path, root.Length);
            if (relative.Length > 1)
            {
                string[] segments = StringHelper2.Split(relative, "/");
                foreach (string segment in segments)
                {
                    if (segment.StartsWith("@") && segment.Length > 1)
                    {
                        user = StringHelper2.Substring(segment, 1);
                        break;
                    }
                }
            }
            return user;
        }

        /// <summary>
        /// Null or empty input gives null, which turns the callers' membership checks off rather
        /// than denying.
        /// </summary>
        private static string[] SplitNames(string names)
        {
            if (ConnectionStringUtil.IsNullOrEmpty(names))
            {
                return null;
            }
            string[] plain = ConnectionStringUtil.M(names, true, new char[] { ',', ';', ' ', '\t', '\n' }, true, true);
            // Names without a backslash return the plain split as is.
            if (names.IndexOf('\\') < 0)
            {
                return plain;
            }
            // With a backslash, the plain split and the G split are interleaved pairwise, so two
            // names give [plain0, g0, plain1, g1], and both forms of each name take part in
            // matching.
            string[] stripped = ConnectionStringUtil.G(names, true, new char[] { ',', ';', ' ', '\t', '\n' }, true, true, true);
            string[] combined = new string[plain.Length + stripped.Length];
            for (int i = 0; i < plain.Length && i < stripped.Length; i++)
            {
                combined[i * 2] = plain[i];
                combined[i * 2 + 1] = stripped[i];
            }
            return combined;
        }

        public string GetKeywordName()
        {
            return keywordName;
        }

        /// <summary>
        /// The block form is compiled inline; an EmitContext receives generated code, and any other
        /// context is only handed the keyword name.
        /// </summary>
        public void Compile(CompileContext context)
        {
            if (Phase == 0)
            {
                throw new KeywordException(KeywordDefinition.Y(GetKeywordName(), "compile"), "The file MIRORELRestrictKeyWord only should be compiled via MIRORELRootKeyWord.");
            }
            if (context is EmitContext)
            {
                EmitBlock((EmitContext)context);
            }
            else
            {
                context.o(GetKeywordName());
            }
        }

        /// <summary>
        /// The generated code wraps the compiled children in an if over isAuthorized on a
        /// constructed MIRORELRestrictKeyWord. When an else keyword exists, its compiled body goes
        /// into an else branch, and the final closing brace ends either form.
        /// </summary>
        private void EmitBlock(EmitContext emitter)
        {
            if (node != null)
            {
                emitter.e(node).f();
            }
            emitter.J("if (");
            object[] args = new object[8];
            args[0] = GetKeywordName();
            args[1] = Phase;
            args[2] = userExpression;
            args[3] = roleExpression;
            args[4] = authTokenExpression;
            args[5] = LocalOnly;
            args[6] = authSchemeExpression;
            // This is passed as literal text, not as the result of a call made here.
            args[7] = "getFileBeingParsed()";
            emitter.B("MIRORELRestrictKeyWord", args).J(".isAuthorized(");
            emitter.T().J(")) {").f().M();
            CallbackList children = node.N();
            NodeEnumerator enumerator = children.c();
            while (enumerator.MoveNext())
            {
                ParseNode child = (ParseNode)enumerator.GetCurrent();
                KeywordBase keyword = (KeywordBase)child.crg;
                if (keyword != null)
                {
                    keyword.Compile(emitter);
                }
            }
            if (elseKeyword != null)
            {
                emitter.w().J("} else {").f().M();
                elseKeyword.Compile(emitter);
            }
            emitter.w().J("}").f();
        }

        /// <summary>
        /// The top-level form is rendered as initializer code; the result of emitter.L is returned
        /// for an EmitContext, and null for any other context.
        /// </summary>
        public string Render(CompileContext context)
        {
            if (Phase == 1)
            {
                throw new KeywordException(KeywordDefinition.Y(GetKeywordName(), "compile"), "The block MIRORELRestrictKeyWord only should not be compiled via compileInit.");
            }
            if (context is EmitContext)
            {
                return EmitInit((EmitContext)context);
            }
            context.o(GetKeywordName());
            return null;
        }

        private string EmitInit(EmitContext emitter)
        {
            if (node != null)
            {
                emitter.e(node).f();
            }
            // The argument order must stay the same as in EmitBlock, because both emit the same
            // constructor.
            object[] args = new object[8];
            args[0] = GetKeywordName();
            args[1] = Phase;
            args[2] = userExpression;
            args[3] = roleExpression;
            args[4] = authTokenExpression;
            args[5] = LocalOnly;
            args[6] = authSchemeExpression;
            args[7] = "getFileBeingParsed()";
            string result = emitter.L("MIRORELRestrictKeyWord", args);
            emitter.Y();
            return result;
        }

        public void SetBasePath(string path)
        {
            basePath = path;
        }

        /// <summary>
        /// Registers the keyword under "restrict" and its three prefixed aliases, with an empty
        /// string array as the final argument.
        /// </summary>
        internal static KeywordDefinition Definition = new KeywordDefinition("restrict", "mirorel:restrict", "api:restrict", "arc:restrict", new string[0]);
    }
}

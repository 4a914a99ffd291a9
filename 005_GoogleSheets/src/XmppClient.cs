/*
 * Implements an XMPP client session on top of a TCP connection base. Logging in opens an XML
 * stream and then negotiates SSL/TLS, authentication, compression, resource binding and the
 * session, after which it fetches the roster and announces presence. Outgoing stanzas are built as
 * strings and all go through SendXml. Incoming bytes are decompressed, decoded and parsed, and
 * ProcessIncomingXml hands each stanza to the presence, message, iq, feature and error handlers,
 * which report to an optional XmppEventSink. Request/response steps use SendAndWait, which records
 * the expected reply in shared fields and pumps DoEvents until ProcessIncomingXml clears the
 * waiting flag; the same dispatch also drives in-band file transfers.
 */
using System;
using System.IO;
using System.Collections;

namespace GoogleSheets
{
	// **************************************************************	
	// XMPPAgent Class Implementation
	// **************************************************************	
	
	internal sealed class XmppClient:TcpConnectionBase,IXmppSession
	{

		// Internal Declarations
		private static String StreamCloseTag;
		/// <summary>
		/// Empty expectation list. Passed to SendAndWait, it makes ProcessIncomingXml match replies
		/// by the id of the latest iq request instead of by element name.
		/// </summary>
		private static String[] NoElements;
		/// <summary>
		/// The element and namespace tables are read pairwise by index in ProcessIncomingXml, so
		/// each element array needs a namespace array of the same length.
		/// </summary>
		private static String[] SaslChallengeElements;
		private static String[] SaslChallengeNamespaces;
		private static String[] SaslResultElements;
		private static String[] SaslResultNamespaces;
		private static String[] NtlmElements;
		private static String[] NtlmNamespaces;
		private static String[] GssapiElements;
		private static String[] GssapiNamespaces;
		private static String[] StreamErrorElements;
		private static String[] StreamErrorNamespaces;
		/// <summary>
		/// Indexed by presence code. Entry N of PresenceShowValues pairs with entry N of
		/// PresenceStatusTexts, which supplies the default status text when a stanza carries none.
		/// </summary>
		private static String[] PresenceShowValues;
		private static String[] PresenceStatusTexts;
		/// <summary>
		/// Every method name the client can authenticate with. ParseAuthMethods maps user input
		/// onto these exact spellings.
		/// </summary>
		private static String[] AllAuthMethods;
		/// <summary>
		/// Indexed by subscription code. UpdateBuddy treats code 4, the "remove" entry, as a
		/// deletion.
		/// </summary>
		internal static String[] RosterSubscriptionNames;
		/// <summary>
		/// Indexed by message type code. HandleMessage treats code 4, the "error" entry, specially,
		/// and types it cannot find stay at 0.
		/// </summary>
		private static String[] MessageTypeNames;

		/// <summary>
		/// Turns a comma list into known method names. "*" returns the full table; otherwise each
		/// requested name is compared case-insensitively with every known name, and the table's own
		/// spelling is kept. For "sasl/plain,bogus" the result is {"SASL/PLAIN"}. Unknown names
		/// drop out silently, request order is kept, a repeated name is added again, and a list
		/// with no match yields an empty array.
		/// </summary>
		public static String[] ParseAuthMethods(String methods)
		{
			String[] requested;
			String[] result;
			if (!(methods.Equals("*")))
			{
				requested = TextCodec.Split(methods, ",", true);
				ItemList matches = new ItemList();
				for (int index = 0; index < requested.Length; index++)
				{
					String method = requested[index];
					for (int known = 0; known < AllAuthMethods.Length; known++)
					{
						if (TextCodec.EqualsIgnoreCase(method, AllAuthMethods[known]))
						{
							matches.Add(AllAuthMethods[known]);
						}
					}
				} // End For
				result = (String[]) matches.ToArray(typeof (String));
			}
			else
			{
				result = AllAuthMethods;
			} // End If
			return result;
		}

		/// <summary>
		/// Outgoing text passes through this parser before it is written. incomingStream is created
		/// with this instance as owner and parses what arrives.
		/// </summary>
		private OutgoingStream outgoingStream = null;
		private OutgoingStream incomingStream = null;
		/// <summary>
		/// Holds the DOM of the current stanza. Handlers move through it with SetXPath and mostly
		/// step back to the parent with "..", because later [n] lookups are relative to the current
		/// node.
		/// </summary>
		private OutgoingXml stanzaXml = null;
		private OutgoingXml htmlParser = null;
		/// <summary>
		/// streamOpen, streamHeaderReceived, streamVersion, bindSupported, sessionSupported,
		/// skipMechanisms and tlsSupported are per-stream state that ResetState clears.
		/// ignorePresence, retrieveRoster and useCompression are user options that survive a reset.
		/// </summary>
		private bool streamOpen = false;
		private bool streamHeaderReceived = false;
		private int streamVersion = 0;
		private bool bindSupported = false;
		private bool sessionSupported = false;
		private bool skipMechanisms = false;
		private bool ignorePresence = false;
		private bool retrieveRoster = true;
		private bool useCompression = false;
		private bool tlsSupported = false;
		private Jid jid = new Jid("", "", "");
		private String authorizationIdentity = "";
		private String localDomain = "";
		private String serverDomain = "";
		/// <summary>
		/// True only while serverDomain was filled in by SetServerHost. A later host change can
		/// then clear it without erasing a domain the caller set.
		/// </summary>
		private bool serverDomainAuto = false;
		private String jidDomain = "";
		private String password = "";
		private String digestServerAuth = "";
		private String streamId = "";
		/// <summary>
		/// Index into PresenceShowValues and PresenceStatusTexts; SetPresence changes it.
		/// </summary>
		private int presenceCode = 1;
		private String presenceStatus = PresenceStatusTexts[1];
		private bool isAvailable = false;
		private String[] authMethods = AllAuthMethods;
		private String[] defaultAuthMethods = new String[]{"AuthIQ/Digest", "AuthIQ/Plaintext"};
		/// <summary>
		/// Methods the server offered, in the same "SASL/..." or "AuthIQ/..." form as
		/// AllAuthMethods, so Authenticate can compare names directly.
		/// </summary>
		private ItemList serverAuthMethods = new ItemList();
		private ItemList compressionMethods = new ItemList();
		private Hashtable registrationFields = new Hashtable();
		private ItemList buddies = new ItemList();
		private StringBuilderWrapper messageExtraXml = new StringBuilderWrapper();
		private String messageThread = "";
		private String messageSubject = "";
		private String messageText = "";
		private String messageHtml = "";
		private String messageXml = "";
		private String messageDelayTimestamp = "";
		/// <summary>
		/// These buffers are non-null only while SetStatusText converts HTML. The static Append
		/// helpers skip a null buffer.
		/// </summary>
		private StringBuilderWrapper plainTextBuffer = null;
		private StringBuilderWrapper htmlBuffer = null;
		private bool parseHtml = false;
		private bool preformatted = false;
		/// <summary>
		/// Stored wrapped in commas, e.g. ",404,503,", so HandleMessage can test for ",404,"
		/// without matching part of another code.
		/// </summary>
		private String fireAsMessageCodes = "";
		private int messageType = 0;
		/// <summary>
		/// Counters behind NextIqId and NextMessageId. lastId keeps the most recent iq id so its
		/// reply can be recognised.
		/// </summary>
		private int iqSequence = 0;
		private int messageSequence = 0;
		private String lastId = "";
		private bool featuresReceived = false;
		/// <summary>
		/// Set by ExpectResponse and cleared by ProcessIncomingXml when a matching stanza arrives;
		/// SendAndWait spins on it.
		/// </summary>
		private bool waitingForResponse = false;
		private String[] expectedElements = null;
		private String[] expectedNamespaces = null;
		private bool sendSubscriptionResponse = true;
		/// <summary>
		/// Non-null once zlib compression has been negotiated. From then on every send and receive
		/// passes through it.
		/// </summary>
		private CompressionStream compressor = null;
		private XmppEventSink eventSink = null;
		private String accessToken = "";
		private String clientId = "";
		private bool escapeNameAndGroup = true;
		private String statusTextRaw = "";
		private String statusSubtextRaw = "";
		private IStream downloadStream = null;
		private bool overwrite = false;
		/// <summary>
		/// Active file transfers, looked up by iq id or session id. Adds and removes happen under
		/// SyncRoot.
		/// </summary>
		private ItemList transfers = new ItemList();
		private int blockSize = 4096;
		private bool deliveryReceipts = false;
		private String deliveryReceiptId = "";
		/// <summary>
		/// Filters status code 0 in OnStatusChanged. LoginSequence sets it to 1 when the connection
		/// starts with SSL and to 0 otherwise.
		/// </summary>
		private int connectState = 0;
	
		// Public declarations
		public XmppClient(Object owner, Object context):base(owner, context)
		{
			// The owner receives events only if it implements XmppEventSink. Otherwise eventSink
			// stays null and every Raise/On method does nothing until SetProtocolSettings supplies
			// a sink.
			if (owner is XmppEventSink)
			{
				eventSink = (XmppEventSink) owner;
			}
			// Both directions use UTF-8. OnBytesReceived and SendXml convert through this codec.
			this.Codec.SetInputEncoding("utf-8");
			this.Codec.SetOutputEncoding("utf-8");
			this.outgoingStream = new OutgoingStream(null, context);
			this.outgoingStream.SetStrict(false);
			// incomingStream and htmlParser get this instance as owner, while outgoingStream and
			// stanzaXml get none. All four run non-strict.
			this.incomingStream = new OutgoingStream(this, context);
			this.incomingStream.SetStrict(false);
			this.stanzaXml = new OutgoingXml(null, context);
			this.stanzaXml.SetStrict(false);
			this.htmlParser = new OutgoingXml(this, context);
			this.htmlParser.SetStrict(false);
			// Errors from applying the defaults are swallowed, so construction itself does not
			// fail because of them.
			try
			{
				this.Initialize();
			}
			catch (ComponentException)
			{
			}
		}

		public override void Reset()
		{
			// Clears only the per-stream negotiation and parser state; connection and user
			// settings are kept.
			this.ResetState();
			return ;
		}

		/// <summary>
		/// A settings object that is an event sink replaces the current sink before the base class
		/// sees it.
		/// </summary>
		public override void SetProtocolSettings(Object settings)
		{
			if (settings is XmppEventSink)
			{
				this.eventSink = (XmppEventSink) settings;
			}
			base.SetProtocolSettings(settings);
			return ;
		}

		/// <summary>
		/// Disposes each of the four parsers created in the constructor that is still set, then
		/// lets the base class release its own resources.
		/// </summary>
		public override void DisposeResources(bool disposing)
		{
			if (this.outgoingStream != null)
			{
				this.outgoingStream.Dispose();
			}
			if (this.incomingStream != null)
			{
				this.incomingStream.Dispose();
			}
			if (this.stanzaXml != null)
			{
				this.stanzaXml.Dispose();
			}
			if (this.htmlParser != null)
			{
				this.htmlParser.Dispose();
			}
			base.DisposeResources(disposing);
			return ;
		}

		public String GetAuthorizationIdentity()
		{
			return this.authorizationIdentity;
		}
		
		public void SetAuthorizationIdentity(String value)
		{
			this.authorizationIdentity = value;
			return ;
		}
		
		/// <summary>
		/// Builds user@domain for SASL PLAIN and EXTERNAL. An explicit jidDomain wins. Otherwise
		/// the user domain is used when it differs from the server domain, and the server domain is
		/// used when it differs from the host. With user "u", no jidDomain, user domain "d1" and
		/// server domain "d2", the result is "u@d1". An empty chosen domain, or no choice at all,
		/// leaves the bare user name.
		/// </summary>
		public String GetFullUserName()
		{
			String user = this.jid.User;
			String domain = "";
			if (this.jidDomain.Length > 0)
			{
				domain = this.jidDomain;
			}
			else
			{
				if (!TextCodec.EqualsIgnoreCase(this.localDomain, this.GetServerDomain()))
				{
					domain = this.localDomain;
				}
				else
				{
					if (!TextCodec.EqualsIgnoreCase(this.serverDomain, this.GetServerHost()))
					{
						domain = this.serverDomain;
					}
				} // End If
			} // End If

			if (domain.Length > 0)
			{
				user = user + "@" + domain;
			} // End If
			return user;
		}
		
		public String GetUser()
		{
			return this.jid.User;
		}
		
		public void SetUser(String user)
		{
			// Identity fields may only change while disconnected; otherwise error 602 is thrown.
			if (this.IsConnected())
			{
				throw new ComponentException(602, "Cannot change User while connected.");
			} // End If
			// Rebuilds the whole Jid, keeping the current jidDomain and resource.
			this.SetJid(user, this.GetJidDomain(), this.GetResource());
			return ;
		}
		
		/// <summary>
		/// Returns the user domain if one is set, else the Jid's domain. CreateJid and SetResource
		/// both pass this value on to Jid.
		/// </summary>
		public String GetEffectiveUserName()
		{
			String result;
			if (this.localDomain.Length > 0)
			{
				result = this.localDomain;
			}
			else
			{
				result = this.jid.Domain;
			} // End If
			return result;
		}
		
		public void SetUserDomain(String value)
		{
			this.localDomain = (value != null) ? value : "";
			return ;
		}
		
		/// <summary>
		/// Falls back to the connection host when no server domain is set. The result becomes the
		/// 'to' of the stream header and part of the DIGEST-MD5 URI.
		/// </summary>
		public String GetServerDomain()
		{
			String result;
			if (this.serverDomain.Length > 0)
			{
				result = this.serverDomain;
			}
			else
			{
				result = this.GetServerHost();
			} // End If
			return result;
		}
		
		public void SetServerHostRaw(string value)
		{
			this.serverDomain = (value != null) ? value : "";
			this.serverDomainAuto = false;
		}
		
		public String GetJidDomain()
		{
			return this.jidDomain;
		}
		
		public void SetJidDomain(String value)
		{
			this.jidDomain = (value != null) ? value : "";
			return ;
		}
		
		public String GetPassword()
		{
			return this.password;
		}
		
		public void SetPassword(String value)
		{
			this.password = value;
			return ;
		}
		
		public String GetResource()
		{
			return this.jid.Resource;
		}
		
		public void SetResource(String resource)
		{
			if (this.IsConnected())
			{
				throw new ComponentException(602, "Cannot change Resource while connected.");
			} // End If
			// The domain passed here is GetEffectiveUserName, whereas SetUser passes jidDomain.
			this.SetJid(this.GetUser(), this.GetEffectiveUserName(), resource);
			return ;
		}
		
		public Jid CreateJid(String address)
		{
			return new Jid(address, this.GetEffectiveUserName());
		}

		public String GetFullJid()
		{
			return this.jid.FullJid;
		}
		
		public void SetJid(String user, String domain, String resource)
		{
			this.jid.Clear();
			this.jid.Set(user, domain, resource);
			return ;
		}
		
		/// <summary>
		/// Sends presence only when connected and presence is not ignored. Going available sends a
		/// bare presence and then the stored show and status. Going unavailable sends a stanza only
		/// if the client had been marked available. The flag itself is stored in every case.
		/// </summary>
		public void SetAvailable(bool available)
		{
			if (this.IsConnected() && !(this.ignorePresence))
			{
				if (available)
				{
					this.SendXml("<presence/>");
					this.SetPresence(this.presenceCode, this.presenceStatus);
				}
				else
				{
					if (this.isAvailable)
					{
						this.SendXml("<presence type='unavailable'/>");
					} // End If
				} // End If
			} // End If
			this.isAvailable = available;
			return ;
		}
		
		/// <summary>
		/// Replaces the preference list that Authenticate walks. Unlike SetDefaultAuthMethods, a
		/// list with no known method is rejected with 202.
		/// </summary>
		public void SetAuthMethods(String methods)
		{
			this.authMethods = XmppClient.ParseAuthMethods(methods);
			if (this.authMethods.Length == 0)
			{
				String message = "Invalid argument: authentication method list contained no recognizable methods.";
				throw new ComponentException(202, message);
			} // End If
			return ;
		}
		
		public String GetDefaultAuthMethods()
		{
			return TextCodec.Join(this.defaultAuthMethods, ",");
		}
		
		public void SetDefaultAuthMethods(String methods)
		{
			this.defaultAuthMethods = XmppClient.ParseAuthMethods(methods);
			return ;
		}
		
		public String GetServerHost()
		{
			return this.GetRemoteHost();
		}
		
		/// <summary>
		/// Two known chat hosts imply a fixed server domain, recorded with serverDomainAuto set.
		/// Any other host clears the domain only if it was set that way, so a domain set through
		/// SetServerHostRaw survives a later host change.
		/// </summary>
		public void SetServerHost(String host)
		{
			this.SetRemoteHost(host);
			if (TextCodec.EqualsIgnoreCase(host, "talk.google.com") || TextCodec.EqualsIgnoreCase(host, "talkx.l.google.com"))
			{
				this.SetServerHostRaw("gmail.com");
				this.serverDomainAuto = true;
			}
			else
			{
				if (this.serverDomainAuto)
				{
					this.SetServerHostRaw("");
					this.serverDomainAuto = false;
				} // End If
			} // End If
			return ;
		}
		
		public void SetPort(int port)
		{
			this.SetRemotePort(port);
			return ;
		}
		
		/// <summary>
		/// Replaces messageExtraXml with the value, null becoming empty. SendMessage inserts it
		/// unescaped after the body and HTML parts and then clears it.
		/// </summary>
		public void SetMessageBody(String value)
		{
			lock (this.SyncRoot)
			{
				this.messageExtraXml.SetLength(0);
				this.messageExtraXml.Append(((value == null)?"":value));
			}
			return ;
		}

		/// <summary>
		/// Stores the value as messageType. SendMessage uses it as an index into MessageTypeNames,
		/// so it must be 0 to 4.
		/// </summary>
		public void SetMessageSequence(int value)
		{
			lock (this.SyncRoot)
			{
				this.messageType = value;
			}
			return ;
		}
		
		/// <summary>
		/// With parseHtml set, fresh buffers are created and the text is run through htmlParser.
		/// The Append callbacks below fill the HTML and plain-text buffers, which then become
		/// messageHtml and messageText. Without parseHtml the text is stored as HTML only, and
		/// messageText is left unchanged.
		/// </summary>
		public void SetStatusText(String text)
		{
			if (this.parseHtml)
			{
				this.htmlBuffer = new StringBuilderWrapper();
				this.plainTextBuffer = new StringBuilderWrapper();
				this.htmlParser.Input(text);
				this.messageHtml = this.htmlBuffer.GetString();
				this.messageText = this.plainTextBuffer.GetString();
			}
			else
			{
				this.messageHtml = text;
			} // End If
			return ;
		}
		
		/// <summary>
		/// Returns messageXml, which holds the raw stanza only while HandleMessage is raising the
		/// MessageIn event.
		/// </summary>
		public String GetMessageThread()
		{
			return this.messageXml;
		}
		
		public String GetTimestamp()
		{
			return this.messageDelayTimestamp;
		}
		
		public void SetStatusTextRaw(String value)
		{
			this.statusTextRaw = value;
			return ;
		}
		
		public void SetStatusSubtextRaw(String value)
		{
			this.statusSubtextRaw = value;
			return ;
		}
		
		public BuddyItem GetBuddy(int index)
		{
			this.EnsureBuddy(index);
			return (BuddyItem) this.buddies.GetItem(index);
		}
		
		private void SetBuddy(int index, BuddyItem buddy)
		{
			this.EnsureBuddy(index);
			this.buddies.SetItem(buddy, index);
			return ;
		}
		
		/// <summary>
		/// Buddy slots may be null. The index must lie within the list, or 202 is thrown, and a
		/// missing slot is filled with an empty BuddyItem so GetBuddy never returns null.
		/// </summary>
		private void EnsureBuddy(int index)
		{
			if (index < 0 || index >= this.buddies.GetCount())
			{
				throw new ComponentException(202, "Invalid XMPPBuddyIndex.");
			} // End If
			if (this.buddies.GetItem(index) == null)
			{
				this.buddies.SetItem(new BuddyItem(this), index);
			} // End If
			return ;
		}
		
		public ItemList GetBuddyList()
		{
			return this.buddies;
		}
		
		public int GetBuddyCount()
		{
			return this.buddies.GetCount();
		}
		
		/// <summary>
		/// Handles string-keyed configuration. Each branch returns the current value on a get, or
		/// stores the parsed argument on a set and then falls through to return an empty string.
		/// MessageXML, MessageDeliveryReceiptId and MessageDelayTimestamp ignore sets. Two settings
		/// answer to two names each, and any unknown name goes to the base class.
		/// </summary>
		protected internal override string GetPropertyOverride(RequestArguments args)
		{
			if (args.IsName("MessageXML"))
			{
				if (args.IsGet())
				{
					return this.GetMessageThread();
				} // End If
			}
			else if (args.IsName("ParseHTML"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.parseHtml);
				} // End If
				this.parseHtml = args.GetBool();
			}
			else if (args.IsName("AuthorizationIdentity"))
			{
				if (args.IsGet())
				{
					return this.GetAuthorizationIdentity();
				} // End If
				this.SetAuthorizationIdentity(args.GetString());
			}
			else if (args.IsName("DefaultAuthMethods"))
			{
				if (args.IsGet())
				{
					return this.GetDefaultAuthMethods();
				} // End If
				this.SetDefaultAuthMethods(args.GetString());
			}
			else if (args.IsName("IgnorePresence"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.ignorePresence);
				} // End If
				this.ignorePresence = args.GetBool();
			}
			else if (args.IsName("RetrieveRoster"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.retrieveRoster);
				} // End If
				this.retrieveRoster = args.GetBool();
			}
			else if (args.IsName("UseCompression"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.useCompression);
				} // End If
				this.useCompression = args.GetBool();
			}
			else if (args.IsName("SendSubscriptionResponse"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.sendSubscriptionResponse);
				} // End If
				this.sendSubscriptionResponse = args.GetBool();
			}
			else if (args.IsName("FireAsMessage"))
			{
				if (args.IsGet())
				{
					// Returns the stored list starting after its leading comma. An empty list is
					// returned as is.
					return ((this.fireAsMessageCodes.Length > 0)?TextCodec.Substring(this.fireAsMessageCodes, 1, this.fireAsMessageCodes.Length - 1):this.fireAsMessageCodes);
				} // End If
				// Wraps the list in commas so that each code, including the first and the last,
				// can be found as ",code,".
				this.fireAsMessageCodes = "," + args.GetString() + ",";
			}
			else if (args.IsName("FacebookAccessToken") || args.IsName("AccessToken"))
			{
				if (args.IsGet())
				{
					return this.accessToken;
				} // End If
				this.accessToken = args.GetString();
			}
			else if (args.IsName("FacebookAppId") || args.IsName("ClientId"))
			{
				if (args.IsGet())
				{
					return this.clientId;
				} // End If
				this.clientId = args.GetString();
			}
			else if (args.IsName("EscapeNameAndGroup"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.escapeNameAndGroup);
				} // End If
				this.escapeNameAndGroup = args.GetBool();
			}
			else if (args.IsName("Overwrite"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.overwrite);
				} // End If
				this.overwrite = args.GetBool();
			}
			else if (args.IsName("BlockSize"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.blockSize);
				} // End If
				this.blockSize = args.GetInt();
			}
			else if (args.IsName("EnableMessageDeliveryReceipts"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.deliveryReceipts);
				} // End If
				this.deliveryReceipts = args.GetBool();
			}
			else if (args.IsName("MessageDeliveryReceiptId"))
			{
				if (args.IsGet())
				{
					return this.deliveryReceiptId;
				} // End If
			}
			else if (args.IsName("MessageId"))
			{
				if (args.IsGet())
				{
					return Convert.ToString(this.messageSequence);
				} // End If
				this.messageSequence = args.GetInt();
			}
			else if (args.IsName("MessageDelayTimestamp"))
			{
				if (args.IsGet())
				{
					return this.GetTimestamp();
				} // End If
			}
			else
			{
				return base.GetPropertyOverride(args);
			} // End If
			return "";
		}
		
		/// <summary>
		/// Clears the Jid domain and applies the credentials before logging in; SetUser throws 602
		/// if already connected. On a ComponentException the partial session is torn down by
		/// LogoutSequence and the error is rethrown.
		/// </summary>
		public void ConnectAs(String user, String userPassword)
		{
			this.jid.Domain = "";
			this.SetUser(user);
			this.SetPassword(userPassword);
			this.BeginOperation();
			try
			{
				this.LoginSequence();
			}
			catch (ComponentException e)
			{
				this.LogoutSequence();
				throw e;
			}
			return ;
		}
		
		/// <summary>
		/// Applies the defaults: resource name, keep-alive, timeout 20, transfer mode 2, connect
		/// mode 3 and port 5222. The port matters to LoginSequence, where SSL start mode 0 means
		/// STARTTLS on 5222 and immediate SSL on any other port.
		/// </summary>
		private void Initialize()
		{
			this.SetResource("IP*Works! XMPP Agent");
			this.SetKeepAlive(true);
			this.SetTimeout(20);
			base.TransferMode = 2;
			this.SetServerHost("");
			this.SetConnectMode(3);
			this.SetPort(5222);
			this.ResetState();
			return ;
		}
		
		/// <summary>
		/// Returns the parsers and negotiation state to the start of a fresh stream. It runs before
		/// each login and after every stream restart (SASL success, STARTTLS, compression). The
		/// features the server sends on the new stream are therefore parsed into empty lists
		/// instead of being appended to the old ones.
		/// </summary>
		private void ResetState()
		{
			this.incomingStream.Reset();
			this.incomingStream.SetBuildDom(false);
			this.incomingStream.SetStreaming(true);
			this.outgoingStream.Reset();
			this.outgoingStream.SetBuildDom(false);
			this.outgoingStream.SetStreaming(true);
			this.stanzaXml.Reset();
			this.stanzaXml.SetIgnoreWhitespace(true);
			this.stanzaXml.SetBuildDom(true);
			this.streamId = "";
			this.streamVersion = 0;
			this.bindSupported = false;
			this.sessionSupported = false;
			this.tlsSupported = false;
			this.skipMechanisms = false;
			this.featuresReceived = false;
			this.iqSequence = 0;
			this.lastId = "";
			this.LastStanza = "";
			this.waitingForResponse = false;
			this.streamOpen = false;
			this.streamHeaderReceived = false;
			// Emptying these lists also ends the loop in StartCompression, which reads the count
			// again on each pass.
			this.serverAuthMethods.SetSize(0);
			this.compressionMethods.SetSize(0);
			return ;
		}
		
		/// <summary>
		/// Runs the whole login under SyncRoot in protocol order: connect, optional immediate SSL,
		/// stream open, STARTTLS, authentication, compression, bind, session, roster and presence.
		/// Each step relies on flags set while parsing the features of the stream before it.
		/// EndOperation runs whether the sequence finishes or throws.
		/// </summary>
		public void LoginSequence()
		{
			lock (this.SyncRoot)
			{
				try
				{
					bool implicitSsl;
					int sslMode;
					this.ResetState();
					this.State = 0;
					// Computed before connecting, only to seed connectState. Start mode 1, or mode
					// 0 on a port other than 5222, means SSL begins right after the TCP connect;
					// mode 0 on port 5223 gives immediate SSL, while mode 0 on 5222 leads to
					// STARTTLS below.
					implicitSsl = this.GetSslStartMode() == 1 || (this.GetSslStartMode() == 0 && this.GetRemotePort() != 5222);
					this.OnLog(2, "Connecting to server.");
					this.connectState = ((implicitSsl)?1:0);
					this.OpenConnection(true, true);
					sslMode = this.GetSslStartMode();
					if (sslMode == 1 || (sslMode == 0 && this.GetRemotePort() != 5222))
					{
						this.NegotiateSsl();
					} // End If
					this.OnLog(2, "Opening XML streams.");
					this.OpenXmlStreams();
					sslMode = this.GetSslStartMode();
					// Mode 2, or mode 0 on port 5222, requires STARTTLS. If the features did not
					// offer it, or the component cannot do TLS, login fails with 606.
					if (sslMode == 2 || (sslMode == 0 && this.GetRemotePort() == 5222))
					{
						if (this.tlsSupported)
						{
							this.StartTls();
						}
						else
						{
							throw new ComponentException(606, "User requires SSL, but the server does not support it.");
						} // End If
					} // End If
					this.Authenticate();
					// Compression is tried only after authentication, and only when the option is
					// on and the server listed at least one method.
					if (this.useCompression && this.compressionMethods.GetCount() > 0)
					{
						this.StartCompression();
					} // End If
					if (this.bindSupported)
					{
						this.OnLog(2, "Binding resource.");
						this.BindResource();
					} // End If
					if (this.sessionSupported)
					{
						this.OnLog(2, "Initiating IM session.");
						this.StartSession();
					} // End If
					if (this.retrieveRoster)
					{
						this.RequestRoster();
					} // End If
					this.OnLog(2, "Setting status to 'available'.");
					// Uses SetAvailable so that a bare presence goes out before the show and
					// status; ignorePresence suppresses both.
					this.SetAvailable(true);
					this.OnLog(2, "Login complete.");
				}
				finally
				{
					this.EndOperation();
				}
			}
			return ;
		}
		
		/// <summary>
		/// Does nothing unless a stream is open on a live connection. It aborts transfers and sends
		/// unavailable presence and the closing tag. Whatever happens there, the connection is
		/// closed and DoEvents is pumped until the base reports it disconnected, after which idle
		/// time is cleared.
		/// </summary>
		public void LogoutSequence()
		{
			lock (this.SyncRoot)
			{
				if (this.streamOpen && this.IsConnected())
				{
					try
					{
						this.BeginOperation();
						this.AbortTransfers();
						this.SetAvailable(false);
						this.CloseXmlStreams();
					}
					finally
					{
						this.CloseConnection();
						while (this.IsConnected())
						{
							this.DoEvents();
						} // End While
						this.IdleTime = 0L;
					}
				} // End If
			}
			return ;
		}
        
		/// <summary>
		/// Sends the stream header addressed to the server domain and blocks, pumping DoEvents,
		/// until the server's header and its features have both been seen. For a header without
		/// version 1.0, HandleStreamFeaturesOpen marks features received at once, so the wait ends
		/// on the header alone.
		/// </summary>
		public void OpenXmlStreams()
		{
			String header;
			header = "<?xml version='1.0'?><stream:stream to='" + this.GetServerDomain() + "' xmlns='jabber:client' xmlns:stream='http://etherx.jabber.org/streams' version='1.0'>";
			this.SendXml(header);
			this.streamOpen = true;
			lock (this.SyncRoot)
			{
				while (!(this.streamHeaderReceived && this.featuresReceived))
				{
					this.DoEvents();
				} // End While
			}
			return ;
		}
		
		/// <summary>
		/// Turns streaming off on both parsers before the closing tag is sent, then drops the
		/// compressor so later sends go out uncompressed. A second call, as HandleStreamClose may
		/// make, does nothing once streamOpen is false.
		/// </summary>
		public void CloseXmlStreams()
		{
			if (this.streamOpen)
			{
				this.outgoingStream.SetStreaming(false);
				this.incomingStream.SetStreaming(false);
				this.SendXml(StreamCloseTag);
				this.streamOpen = false;
				if (this.compressor != null)
				{
					this.compressor.Close();
					this.compressor = null;
				} // End If
			} // End If
			return ;
		}
		
		/// <summary>
		/// Collects the children of a jabber:iq:register query into registrationFields, keyed by
		/// element name, skipping instructions and a jabber:x:data form. Any parser error becomes
		/// 603 with the original message appended.
		/// </summary>
		private void ParseRegistrationFields()
		{
			int count;
			String name;
			try
			{
				this.registrationFields.Clear();
				this.stanzaXml.SetXPath("/iq/query");
				count = this.stanzaXml.GetChildren().GetCount();
				for (int index = 1; index <= count; index++)
				{
					this.stanzaXml.SetXPath("/iq/query/[" + index + "]");
					name = this.stanzaXml.GetElementName();
					if (!(TextCodec.EqualsIgnoreCase(name, "instructions") || this.IsElement("x", "jabber:x:data")))
					{
						XmppHashUtil.Put(this.registrationFields, name, new XmlFormData(name, this.stanzaXml.GetText()));
					} // End If
				} // End For
			}
			catch (ComponentException e)
			{
				String message = "XML data is invalid: " + ComponentException.GetMessage(e);
				throw new ComponentException(603, message);
			}
			return ;
		}
		
		/// <summary>
		/// Legacy iq authentication in two round trips. A get asks which fields the server wants,
		/// and a set echoes those fields filled in. The server must list digest or password,
		/// otherwise 607 is thrown. The reply walks the returned children in order, writing the
		/// resource, the username, and either the digest or the plain password depending on
		/// useDigest. Any other child with text is copied back unchanged; empty unknown children
		/// are left out.
		/// </summary>
		public void AuthenticateIq(bool useDigest, bool usePlaintext)
		{
			String request;
			bool serverDigest;
			bool serverPassword;
			String message;
			int count;
			StringBuilderWrapper reply;
			String name;
			String[] parts = new string[5];
			
			parts[0] = "<iq type='get' id='";
			parts[1] = this.NextIqId();
			parts[2] = "'><query xmlns='jabber:iq:auth'><username>";
			parts[3] = this.GetUser();
			parts[4] = "</username></query></iq>";
			request = string.Concat(parts);
			this.SendAndWaitForResult(request);
			this.stanzaXml.SetXPath("/iq/query/");
			serverDigest = this.stanzaXml.HasChild("digest");
			serverPassword = this.stanzaXml.HasChild("password");
			if (!(serverDigest || serverPassword))
			{
				message = "Cannot authenticate using known IQ authentication methods.";
				throw new ComponentException(607, message);
			} // End If
			if (!(usePlaintext || serverDigest))
			{
				message = "Cannot authenticate using digest IQ authentication.";
				throw new ComponentException(607, message);
			} // End If
			if (!(useDigest || serverPassword))
			{
				message = "Cannot authenticate using plaintext IQ authentication.";
				throw new ComponentException(607, message);
			} // End If
			// The XPath still points at the query of the first reply. Each child is visited with a
			// relative [n] step, and the loop returns to the query with "..".
			count = this.stanzaXml.GetChildren().GetCount();
			reply = new StringBuilderWrapper();
			reply.Append("<iq type='set' id='" + this.NextIqId() + "'>");
			reply.Append("<query xmlns='jabber:iq:auth'>");
			
			for (int index = 1; index <= count; index++)
			{
				this.stanzaXml.SetXPath("[" + index + "]");
				if (this.IsElement("resource"))
				{
					if (this.GetResource().Length > 0)
					{
						reply.Append("<resource>" + this.GetResource() + "</resource>");
					}
					else
					{
						reply.Append("<resource/>");
					} // End If
				}
				else if (this.IsElement("username"))
				{
					reply.Append("<username>" + this.GetUser() + "</username>");
				}
				else if (this.IsElement("digest") && useDigest)
				{
					// ComputeDigest mixes in the stream id from the server header, so the digest
					// is valid only for the current stream.
					reply.Append("<digest>" + this.ComputeDigest() + "</digest>");
				}
				else if (this.IsElement("password") && !(useDigest))
				{
					reply.Append("<password>" + this.GetPassword() + "</password>");
				}
				else if (this.stanzaXml.GetText().Length > 0)
				{
					name = this.stanzaXml.GetElementName();
					parts = new string[7];
					parts[0] = "<";
					parts[1] = name;
					parts[2] = ">";
					parts[3] = this.stanzaXml.GetText();
					parts[4] = "</";
					parts[5] = name;
					parts[6] = ">";
					reply.Append(string.Concat(parts));
				} // End If
				this.stanzaXml.SetXPath("..");
			} // End For
			reply.Append("</query>");
			reply.Append("</iq>");
			this.SendAndWaitForResult(reply.GetString());
			return ;
		}
		
		/// <summary>
		/// Runs one SASL exchange for the named mechanism and then checks the server's last reply.
		/// Failure gives 607, success restarts the stream with ResetState and OpenXmlStreams, and
		/// anything else gives 604. Every branch waits through SendAndWait, so stanzaXml holds the
		/// latest server stanza when the checks run.
		/// </summary>
		private void AuthenticateSasl(String method)
		{
			CredentialAuthenticator plain;
			String response;
			DigestAuthenticator digest;
			String challenge, token, spn;
			StringHolder encoder;
			this.OnLog(2, "Authenticating using " + method + ".");
			if (TextCodec.EqualsIgnoreCase(method, "SASL/PLAIN"))
			{
				plain = new CredentialAuthenticator();
				// The PLAIN response uses the full user name from GetFullUserName, while
				// DIGEST-MD5 below uses the bare user.
				response = TextCodec.EncodeText(1, plain.ComputeResponse(this.GetFullUserName(), this.GetPassword(), this.authorizationIdentity));
				this.SendAndWait("<auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='PLAIN'>" + response + "</auth>", SaslResultElements, SaslResultNamespaces, false);
			}
			else if (TextCodec.EqualsIgnoreCase(method, "SASL/DIGEST-MD5"))
			{
				// DIGEST-MD5 takes two server challenges. The first gives the parameters for the
				// computed response. The second carries the server's own proof, which is kept in
				// digestServerAuth and answered with an empty response.
				this.SendAndWaitFor("<auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='DIGEST-MD5'/>", "challenge", "urn:ietf:params:xml:ns:xmpp-sasl", false);
				digest = new DigestAuthenticator();
				digest.SetEncryptionKey(1);
				digest.SetDigestUri("xmpp/" + this.GetServerDomain());
				digest.ParseChallenge(this.stanzaXml.GetText());
				response = digest.ComputeResponse(this.GetUser(), this.GetPassword(), this.authorizationIdentity);
				// Line breaks are removed from the computed response before it is placed in the
				// XML element.
				this.SendAndWait("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'>" + response.Replace("\r\n", "") + "</response>", SaslChallengeElements, SaslChallengeNamespaces, false);
				if (this.IsElement("challenge", "urn:ietf:params:xml:ns:xmpp-sasl"))
				{
					digest.ParseChallenge(this.stanzaXml.GetText());
					this.digestServerAuth = digest.GetServerAuth();
					this.SendAndWait("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'/>", SaslResultElements, SaslResultNamespaces, false);
				} // End If
			}
			else if (TextCodec.EqualsIgnoreCase(method, "SASL/NTLM"))
			{
				this.SendAndWaitFor("<auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='NTLM'/>", "challenge", "urn:ietf:params:xml:ns:xmpp-sasl", false);
				// NTLM repeats until the server stops sending challenges. A challenge of "=" is
				// treated as empty before it is passed to GetAuthToken.
				while (this.IsElement("challenge", "urn:ietf:params:xml:ns:xmpp-sasl"))
				{
					challenge = this.stanzaXml.GetText();
					if (challenge.Equals("="))
					{
						challenge = "";
					} // End If
					token = this.GetAuthToken("NTLM", this.GetUser(), this.GetPassword(), this.GetServerDomain(), challenge);
					this.SendAndWait("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'>" + token + "</response>", NtlmElements, NtlmNamespaces, false);
				} // End While
			}
			else if (TextCodec.EqualsIgnoreCase(method, "SASL/GSSAPI"))
			{
				// When no Kerberos SPN is configured, "XMPP/" followed by the remote host is used.
				spn = this.GetKerberosSpn();
				if (spn == null || spn.Length == 0)
				{
					spn = "XMPP/" + this.GetRemoteHost();
				} // End If
				token = this.GetAuthToken("Kerberos", this.GetUser(), this.GetPassword(), spn, "");
				this.SendAndWaitFor("<auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='GSSAPI'>" + token + "</auth>", "challenge", "urn:ietf:params:xml:ns:xmpp-sasl", false);
				// The first GSSAPI challenge is answered with "=". A further challenge is
				// unwrapped by the base class, and the result is sent back.
				if (this.IsElement("challenge", "urn:ietf:params:xml:ns:xmpp-sasl"))
				{
					this.SendAndWait("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'>=</response>", GssapiElements, GssapiNamespaces, false);
					if (this.IsElement("challenge", "urn:ietf:params:xml:ns:xmpp-sasl"))
					{
						token = base.UnwrapKerberosToken(this.stanzaXml.GetText(), this.GetUser());
						this.SendAndWait("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'>" + token + "</response>", GssapiElements, GssapiNamespaces, false);
					} // End If
				} // End If
			}
			else if (TextCodec.EqualsIgnoreCase(method, "SASL/X-FACEBOOK-PLATFORM"))
			{
				// Decodes the server challenge, appends access_token and api_key parameters to it,
				// separated by '&' and each value encoded, and sends the encoded result as the
				// response.
				this.SendAndWaitFor("<auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='X-FACEBOOK-PLATFORM'/>", "challenge", "urn:ietf:params:xml:ns:xmpp-sasl", false);
				encoder = new StringHolder();
				encoder.Load(TextCodec.Decode(1, this.stanzaXml.GetText()));
				encoder.SetSeparator('&');
				encoder.AppendChar('&');
				encoder.AppendText("access_token=");
				encoder.AppendText(TextCodec.Encode(3, this.accessToken));
				encoder.AppendChar('&');
				encoder.AppendText("api_key=");
				encoder.AppendText(TextCodec.Encode(3, this.clientId));
				this.SendAndWait("<response xmlns='urn:ietf:params:xml:ns:xmpp-sasl'>" + TextCodec.Encode(1, encoder.GetText()) + "</response>", SaslResultElements, SaslResultNamespaces, false);
			}
			else if (TextCodec.EqualsIgnoreCase(method, "SASL/X-MESSENGER-OAUTH2"))
			{
				// The access token is placed in the auth element unchanged.
				this.SendAndWait("<auth xmlns=\"urn:ietf:params:xml:ns:xmpp-sasl\" mechanism=\"X-MESSENGER-OAUTH2\">" + this.accessToken + "</auth>", SaslResultElements, SaslResultNamespaces, false);
			}
			else if (TextCodec.EqualsIgnoreCase(method, "SASL/EXTERNAL"))
			{
				this.SendAndWait("<auth xmlns='urn:ietf:params:xml:ns:xmpp-sasl' mechanism='EXTERNAL'>" + TextCodec.EncodeText(1, this.GetFullUserName()) + "</auth>", SaslResultElements, SaslResultNamespaces, false);
			} // End If
			if (this.IsElement("failure", "urn:ietf:params:xml:ns:xmpp-sasl"))
			{
				throw new ComponentException(607, "SASL authentication failed.");
			} // End If
			// Success means a new stream is needed, so negotiation state is cleared and the header
			// is sent again. OpenXmlStreams then waits for the new features, which supply the bind
			// and session flags.
			if (this.IsElement("success", "urn:ietf:params:xml:ns:xmpp-sasl"))
			{
				this.OnLog(2, "SASL authentication succeeded. Reopening XML streams.");
				this.ResetState();
				this.OpenXmlStreams();
			}
			else
			{
				throw new ComponentException(604, "Invalid server response during SASL authentication.");
			} // End If
			return ;
		}
		
		/// <summary>
		/// Walks the client's methods in preference order and uses the first one the server also
		/// offered. Exactly one attempt is made, and its failure propagates. With authMethods
		/// {SASL/DIGEST-MD5, SASL/PLAIN} and an offer of {SASL/PLAIN}, PLAIN runs. If nothing
		/// matches, it falls back to iq authentication with whichever AuthIQ variants the client
		/// list allows, and throws 607 if it allows neither.
		/// </summary>
		private void Authenticate()
		{
			bool digestAllowed, plaintextAllowed;
			String message;
			
			for (int index = 0; index < this.authMethods.Length; index++)
			{
				String method = this.authMethods[index];
				for (int offered = 0; offered < this.serverAuthMethods.GetCount(); offered++)
				{
					if (TextCodec.EqualsIgnoreCase(method, (string) this.serverAuthMethods.GetItem(offered)))
					{
						if (TextCodec.EqualsIgnoreCase(method, "SASL/DIGEST-MD5") || TextCodec.EqualsIgnoreCase(method, "SASL/PLAIN") || TextCodec.EqualsIgnoreCase(method, "SASL/NTLM") || TextCodec.EqualsIgnoreCase(method, "SASL/GSSAPI") || TextCodec.EqualsIgnoreCase(method, "SASL/X-FACEBOOK-PLATFORM") || TextCodec.EqualsIgnoreCase(method, "SASL/X-MESSENGER-OAUTH2") || TextCodec.EqualsIgnoreCase(method, "SASL/EXTERNAL"))
						{
							this.AuthenticateSasl(method);
						}
						else
						{
							if (TextCodec.EqualsIgnoreCase(method, "AuthIQ/Digest") || TextCodec.EqualsIgnoreCase(method, "AuthIQ/Plaintext"))
							{
								// AuthIQ/Digest passes (true, false) and AuthIQ/Plaintext passes
								// (false, true).
								this.AuthenticateIq(TextCodec.EqualsIgnoreCase(method, "AuthIQ/Digest"), TextCodec.EqualsIgnoreCase(method, "AuthIQ/Plaintext"));
							} // End If
						} // End If
						return ;
					} // End If
				} // End For
			} // End For
			digestAllowed = false;
			plaintextAllowed = false;

			for (int index = 0; index < this.authMethods.Length; index++)
			{
				if (TextCodec.EqualsIgnoreCase(this.authMethods[index], "AuthIQ/Digest"))
				{
					digestAllowed = true;
				}
				else
				{
					if (TextCodec.EqualsIgnoreCase(this.authMethods[index], "AuthIQ/Plaintext"))
					{
						plaintextAllowed = true;
					} // End If
				} // End If
			} // End For
			if (!(digestAllowed || plaintextAllowed))
			{
				message = "Cannot authenticate using current AuthMethods.";
				throw new ComponentException(607, message);
			} // End If
			this.AuthenticateIq(digestAllowed, plaintextAllowed);
			return ;
		}
		
		/// <summary>
		/// Only zlib is requested. Once the server accepts, the compressor is installed before the
		/// stream is reopened, so the new stream header already goes out compressed. ResetState
		/// empties compressionMethods, which ends this loop after the first zlib entry.
		/// </summary>
		private void StartCompression()
		{
			for (int index = 0; index < this.compressionMethods.GetCount(); index++)
			{
				if (TextCodec.EqualsIgnoreCase("zlib", (string) this.compressionMethods.GetItem(index)))
				{
					this.SendAndWaitForResult("<compress xmlns='http://jabber.org/protocol/compress'><method>zlib</method></compress>");
					this.compressor = new CompressionStream();
					this.ResetState();
					this.OpenXmlStreams();
				} // End If
			} // End For
			return ;
		}

		/// <summary>
		/// Asks the server to bind the configured resource, or to choose one when it is empty.
		/// HandleIq's bind branch applies the returned jid before SendAndWait returns, because the
		/// handler runs before the wait is cleared.
		/// </summary>
		public void BindResource()
		{
			String head;
			String bind;
			String resource;
			String tail;
			head = "<iq type='set' id='" + this.NextIqId() + "'>";
			resource = this.GetResource();
			if (resource.Length > 0)
			{
				bind = "<bind xmlns='urn:ietf:params:xml:ns:xmpp-bind'><resource>" + resource + "</resource></bind>";
			}
			else
			{
				bind = "<bind xmlns='urn:ietf:params:xml:ns:xmpp-bind'/>";
			} // End If
			tail = "</iq>";
			this.SendAndWaitForResult(head + bind + tail);
			return ;
		}
		
		public void StartSession()
		{
			String request;
			request = "<iq type='set' id ='" + this.NextIqId() + "'><session xmlns='urn:ietf:params:xml:ns:xmpp-session'/></iq>";
			this.SendAndWaitForResult(request);
			return ;
		}
		
		/// <summary>
		/// The result is handled by HandleIq's roster branch, which replaces the buddy list and
		/// raises the sync event, all before this call returns.
		/// </summary>
		public void RequestRoster()
		{
			String request;
			this.OnLog(2, "Retrieving roster (buddy list).");
			request = "<iq id='" + this.NextIqId() + "' type='get'><query xmlns='jabber:iq:roster'/></iq>";
			this.SendAndWaitForResult(request);
			return ;
		}
		
		/// <summary>
		/// Builds a message stanza from the pending thread, subject, text, HTML and extra XML, and
		/// clears those fields before sending, so they are used once even if the send fails. When
		/// not connected it logs in, sends, pumps one round of events and logs out again. It
		/// returns the id "XMPPMessage" plus the next encoded message number, which a delivery
		/// receipt can later echo.
		/// </summary>
		public String SendMessage(string to)
		{
			String messageId;
			lock (this.SyncRoot)
			{
				bool autoConnect = !(this.IsConnected());
				String toAttribute = " to='" + this.EscapeXml(this.CreateJid(to).FullJid) + "'";
				String fromAttribute = " from='" + this.GetFullJid() + "'";
				// messageType indexes MessageTypeNames, so 1 gives type 'chat'. A value outside 0
				// to 4 throws here.
				String typeAttribute = " type='" + XmppClient.MessageTypeNames[this.messageType] + "'";
				String id = "XMPPMessage" + this.NextMessageId();
				String thread = "";
				String subject = "";
				String body = "";
				String receipt = "";
				if (this.messageThread.Length > 0)
				{
					thread = "<thread>" + this.messageThread + "</thread>";
				} // End If
				if (this.messageSubject.Length > 0)
				{
					subject = "<subject>" + this.messageSubject + "</subject>";
				} // End If
				// Plain text is escaped into the body. If only HTML is set, an empty body is sent
				// next to it. messageHtml and the extra XML are inserted verbatim, so they must
				// already be well-formed XML.
				if (this.messageText.Length > 0)
				{
					body = "<body>" + this.EscapeXml(this.messageText) + "</body>";
				}
				else
				{
					if (this.messageHtml.Length > 0)
					{
						body = "<body/>";
					} // End If
				} // End If
				if (this.deliveryReceipts)
				{
					receipt = "<request xmlns='urn:xmpp:receipts'/>";
				} // End If
				string[] parts = new string[14];
				parts[0] = "<message";
				parts[1] = toAttribute;
				parts[2] = fromAttribute;
				parts[3] = typeAttribute;
				parts[4] = " id='";
				parts[5] = id;
				parts[6] = "'>";
				parts[7] = thread;
				parts[8] = subject;
				parts[9] = body;
				parts[10] = this.messageHtml;
				parts[11] = this.messageExtraXml.GetString();
				parts[12] = receipt;
				parts[13] = "</message>";
				String xml = string.Concat(parts);
				this.messageText = this.messageHtml = this.messageSubject = this.messageThread = "";
				this.messageExtraXml.SetLength(0);
				try
				{
					if (autoConnect)
					{
						this.LoginSequence();
					} // End If
					this.SendXml(xml);
					if (autoConnect)
					{
						this.DoEvents();
					} // End If
				}
				finally
				{
					if (autoConnect)
					{
						this.LogoutSequence();
					} // End If
				}
				messageId = id;
			}
			return messageId;
		}
		
		/// <summary>
		/// Approves the subscription for the bare address, then sends directed presence so the new
		/// contact sees the current availability.
		/// </summary>
		public void SendSubscribed(string to)
		{
			to = this.EscapeXml(this.CreateJid(to).BareJid);
			this.SendXml("<presence to='" + to + "' type='subscribed'/>");
			this.SendXml("<presence to='" + to + "'/>");
			return ;
		}
		
		public void SendUnsubscribed(string to)
		{
			this.SendXml("<presence to='" + this.EscapeXml(this.CreateJid(to).BareJid) + "' type='unsubscribed'/>");
			return ;
		}
		
		/// <summary>
		/// Stores the code and status and sends them at once when connected. The code indexes
		/// PresenceShowValues, so it must be 0 to 4.
		/// </summary>
		public void SetPresence(int code, String status)
		{
			this.presenceCode = code;
			this.presenceStatus = status;
			if (this.IsConnected())
			{
				this.SendPresence();
			}
			return ;
		}

		/// <summary>
		/// Open transfers are aborted before the base class handles the disconnect.
		/// </summary>
		public override void OnDisconnect()
		{
			this.AbortTransfers();
			base.OnDisconnect();
			return ;
		}

		/// <summary>
		/// Aborts each transfer and then empties the list in one step.
		/// </summary>
		private void AbortTransfers()
		{
			for (int index = 0; index < this.transfers.GetCount(); index++)
			{
				((FileTransfer) this.transfers.ItemAt(index)).Abort(this.EmptyState);
			} // End For
			this.transfers.Clear();
			return ;
		}
		
		/// <summary>
		/// Records which reply SendAndWait is waiting for and begins an operation. It runs before
		/// the request is sent, so a reply processed during the send is still matched.
		/// </summary>
		private void ExpectResponse(String[] elements, String[] namespaces)
		{
			this.expectedElements = elements;
			this.expectedNamespaces = namespaces;
			this.waitingForResponse = true;
			this.BeginOperation();
			return ;
		}
		
		/// <summary>
		/// Throws the stanza error when the root of the current stanza is an iq of type error; any
		/// other stanza passes.
		/// </summary>
		private void CheckIqResult()
		{
			String type;
			
			this.stanzaXml.SetXPath("/");
			if (this.IsElement("iq"))
			{
				type = this.stanzaXml.GetAttribute("type");
				if (TextCodec.EqualsIgnoreCase(type, "error"))
				{
					this.ThrowIqError();
				} // End If
			} // End If
			return ;
		}
		
		/// <summary>
		/// Increments the counter, converts it to bytes and encodes them with TextCodec to form the
		/// id. The id is also kept in lastId, so ProcessIncomingXml can match the reply to the
		/// latest request. Every call advances the counter, including ids given to file transfer
		/// stanzas.
		/// </summary>
		private String NextIqId()
		{
			Byte[] data = TextCodec.IntToBytes(this.iqSequence = this.iqSequence + 1);
			String id = this.lastId = TextCodec.BytesToString(TextCodec.EncodeBytes(8, data));
			return id;
		}
		
		/// <summary>
		/// Like NextIqId but with its own counter and without touching lastId, so message ids never
		/// disturb iq reply matching. The MessageId property can set the counter.
		/// </summary>
		private String NextMessageId()
		{
			Byte[] data = TextCodec.IntToBytes(this.messageSequence = this.messageSequence + 1);
			String id = TextCodec.BytesToString(TextCodec.EncodeBytes(8, data));
			return id;
		}
		
		private void SendAndWaitFor(String xml, String element, String ns, bool tolerateDisconnect)
		{
			String[] elements = new String[]{element};
			String[] namespaces = new String[]{ns};
			this.SendAndWait(xml, elements, namespaces, tolerateDisconnect);
			return ;
		}
		
		/// <summary>
		/// Sends a request and pumps DoEvents under SyncRoot until ProcessIncomingXml sees the
		/// expected reply or the connection drops. The checks below run only after a disconnect. A
		/// final stream:error is raised, an iq error in the last stanza is thrown, and otherwise
		/// the state is reset when tolerateDisconnect is set, or 601 is thrown.
		/// </summary>
		private void SendAndWait(string xml, String[] elements, String[] namespaces, bool tolerateDisconnect)
		{
			lock (this.SyncRoot)
			{
				this.ExpectResponse(elements, namespaces);
				this.SendXml(xml);
				while (this.waitingForResponse && this.IsConnected())
				{
					this.DoEvents();
				} // End While
			}
			// The arrays are compared by reference, so only callers passing the static StreamError
			// arrays skip this block.
			if (!(this.IsConnected() || elements == StreamErrorElements || namespaces == StreamErrorNamespaces))
			{
				this.stanzaXml.SetXPath("/");
				if (this.IsElement("stream:error"))
				{
					this.HandleStreamError(true);
				}
				else
				{
					this.CheckIqResult();
				} // End If
				if (tolerateDisconnect)
				{
					this.ResetState();
				}
				else
				{
					throw new ComponentException(601, "Server disconnected.");
				} // End If
			} // End If
			// A completed round trip counts as activity, so idle time starts again from zero.
			this.IdleTime = 0L;
			return ;
		}
		
		/// <summary>
		/// NoElements switches ProcessIncomingXml to id matching. The reply must be an iq with the
		/// latest id and type result or error, and any non-iq stanza also ends the wait.
		/// </summary>
		private void SendAndWaitForResult(string xml)
		{
			this.SendAndWait(xml, NoElements, NoElements, false);
			return ;
		}
		
		/// <summary>
		/// Raises any pending error first, so a failure stored by the receive path surfaces on the
		/// next send. The text is fed through outgoingStream, which is reset even when parsing
		/// throws. Bytes are written only if connected, and are compressed when a compressor is
		/// active. Each sent stanza is logged at level 0, and LastStanza is cleared.
		/// </summary>
		private void SendXml(string xml)
		{
			this.ThrowIfError();
			lock (this.SyncRoot)
			{
				try
				{
					this.outgoingStream.Input(xml);
				}
				finally
				{
					this.outgoingStream.Reset();
				}
				if (this.IsConnected())
				{
					this.OnLog(0, xml);
					this.LastStanza = "";
					if (this.compressor != null)
					{
						this.SendBytes(this.compressor.Compress(this.Codec.GetBytes(xml)));
					}
					else
					{
						this.SendBytes(this.Codec.GetBytes(xml));
					} // End If
				} // End If
			}
			return ;
		}
		
		/// <summary>
		/// Builds the stanza from PresenceShowValues[presenceCode] and the stored status text as
		/// given.
		/// </summary>
		private void SendPresence()
		{
			String[] parts = new String[5];
			parts[0] = "<presence><show>";
			parts[1] = PresenceShowValues[this.presenceCode];
			parts[2] = "</show><status>";
			parts[3] = this.presenceStatus;
			parts[4] = "</status></presence>";
			this.SendXml(string.Concat(parts));
			return ;
		}
		
		/// <summary>
		/// Builds a 600 error from a stream:error element. The message becomes the first child's
		/// name, with the text of an str:text child appended after a colon; a first child named
		/// conflict with text 'replaced' gives 'conflict: replaced'. The error is stored as pending
		/// and reported, and with throwNow it is also thrown at once through ThrowIfError.
		/// </summary>
		private void HandleStreamError(bool throwNow)
		{
			String message;
			int code;
		
			code = 600;
			message = "XMPP protocol error.";
			this.stanzaXml.SetXPath("/");
			if (this.stanzaXml.GetChildren().GetCount() > 0)
			{
				this.stanzaXml.SetXPath("[1]");
				message = this.stanzaXml.GetElementName();
				this.stanzaXml.SetXPath("..");
			} // End If
			if (this.stanzaXml.HasChild("str:text"))
			{
				this.stanzaXml.SetXPath("str:text");
				message = ((message.Length > 0)?message + ": ":"") + this.stanzaXml.GetText();
				this.stanzaXml.SetXPath("..");
			} // End If
			this.SetPendingError(new ComponentException(code, message));
			this.ReportError(this.PendingError);
			if (throwNow)
			{
				this.ThrowIfError();
			} // End If
			return ;
		}
		
		private void ThrowIqError()
		{
			this.HandleStanzaError(true);
			return ;
		}
		
		/// <summary>
		/// Turns the error child of the current stanza into a message. A code attribute is shown in
		/// parentheses; without one, a cancel error with a single child shows that child's name.
		/// Text from a text child, or from the error element itself, follows a colon; without text,
		/// a period closes the message. Code 404 with no text gives 'XMPP protocol error (404).'. A
		/// parse failure becomes 603, and the result is either thrown or only reported, depending
		/// on throwError.
		/// </summary>
		private void HandleStanzaError(bool throwError)
		{
			String message;
			String code;
			String errorType;
			XmppErrorItem item;
			String text;

			message = "XMPP protocol error";
			ComponentException error = null;
			try
			{
				this.stanzaXml.SetXPath("error");
				code = this.stanzaXml.GetAttribute("code");
				errorType = this.stanzaXml.GetAttribute("type");
				if (code.Length > 0)
				{
					message = message + " (" + code + ")";
				}
				else
				{
					if (errorType.Equals("cancel") && this.stanzaXml.GetChildCount() == 1)
					{
						item = (XmppErrorItem) this.stanzaXml.GetChildren().ItemAt(0);
						message = message + " (" + item.GetName() + ")";
					} // End If
				} // End If
				if (this.stanzaXml.HasChild("text"))
				{
					this.stanzaXml.SetXPath("text");
				} // End If
				text = this.stanzaXml.GetText();
				if (text.Length > 0)
				{
					message = message + ": " + text;
				}
				else
				{
					message += ".";
				} // End If
				error = new ComponentException(600, message);
			}
			catch (ComponentException e)
			{
				message = "XML data is invalid: " + ComponentException.GetMessage(e);
				error = new ComponentException(e, 603, message);
			}
			if (throwError)
			{
				throw error;
			} // End If
			this.ReportError(error);
		}
		
		/// <summary>
		/// Fills the negotiation state from a stream:features element. Only version 1.0 streams are
		/// parsed, and featuresReceived is set in every case, which releases the wait in
		/// OpenXmlStreams. SASL mechanisms get a "SASL/" prefix to match the AllAuthMethods
		/// spelling, so PLAIN becomes "SASL/PLAIN". An iq-auth feature adds both AuthIQ variants.
		/// </summary>
		private void ParseStreamFeatures()
		{
			if (this.streamVersion >= 1)
			{
				for (int index = 1; index <= this.stanzaXml.GetChildren().GetCount(); index++)
				{
					this.stanzaXml.SetXPath("[" + index + "]");
					if (this.IsElement("mechanisms", "urn:ietf:params:xml:ns:xmpp-sasl"))
					{
						for (int mechanism = 1; mechanism <= this.stanzaXml.GetChildren().GetCount() && !(this.skipMechanisms); mechanism++)
						{
							this.stanzaXml.SetXPath("mechanism[" + mechanism + "]");
							this.serverAuthMethods.Add((object)("SASL/" + this.stanzaXml.GetText()));
							this.stanzaXml.SetXPath("..");
						} // End For
					}
					else if (this.IsElement("auth", "jabber:iq:auth"))
					{
						this.serverAuthMethods.Add((object)"AuthIQ/Plaintext");
						this.serverAuthMethods.Add((object)"AuthIQ/Digest");
					}
					else if (this.IsElement("bind", "urn:ietf:params:xml:ns:xmpp-bind"))
					{
						this.bindSupported = true;
					}
					else if (this.IsElement("session", "urn:ietf:params:xml:ns:xmpp-session"))
					{
						this.sessionSupported = true;
					}
					else if (this.IsElement("starttls", "urn:ietf:params:xml:ns:xmpp-tls"))
					{
						// A required STARTTLS fails at once with 605 when the component cannot do
						// TLS or SSL start mode 3 is set. Otherwise TLS is only noted as
						// available.
						if (this.stanzaXml.HasChild("required"))
						{
							if (this.SupportsTls() == false)
							{
								throw new ComponentException(605, "TLS required but component is operating in plaintext mode.");
							} // End If
							if (this.GetSslStartMode() == 3)
							{
								throw new ComponentException(605, "TLS required but SSL has been disabled.");
							} // End If
						} // End If
						if (this.SupportsTls())
						{
							this.tlsSupported = true;
						} // End If
					}
					else if (this.IsElement("compression", "http://jabber.org/features/compress"))
					{
						// Compression method names are kept as sent, and StartCompression looks
						// among them for zlib.
						for (int method = 1; method <= this.stanzaXml.GetChildren().GetCount(); method++)
						{
							this.stanzaXml.SetXPath("method[" + method + "]");
							this.compressionMethods.Add((object)this.stanzaXml.GetText());
							this.stanzaXml.SetXPath("..");
						} // End For
					} // End If
					this.stanzaXml.SetXPath("..");
				} // End For
			} // End If
			this.featuresReceived = true;
			return ;
		}
		
		private bool IsElement(string name)
		{
			return this.IsElement(name, "");
		}
		
		/// <summary>
		/// Tests the current stanzaXml node; an empty namespace matches any namespace. Names are
		/// compared case-sensitively, unlike most other comparisons in this class, so "IQ" does not
		/// match "iq".
		/// </summary>
		private bool IsElement(String name, String ns)
		{
			bool result;
			if (ns.Length > 0 && !this.stanzaXml.GetNamespace().Equals(ns))
			{
				result = false;
			}
			else
			{
				result = this.stanzaXml.GetElementName().Equals(name);
			} // End If
			return result;
		}
		
		private bool HasNamespace(String ns)
		{
			return this.stanzaXml.GetNamespace().Equals(ns);
		}
		
		/// <summary>
		/// Waits for proceed, upgrades the socket, then restarts the stream so that no feature
		/// flags from before TLS are reused. The new features list the authentication methods used
		/// next.
		/// </summary>
		private void StartTls()
		{
			this.SendAndWaitFor("<starttls xmlns='urn:ietf:params:xml:ns:xmpp-tls'/>", "proceed", "urn:ietf:params:xml:ns:xmpp-tls", false);
			this.OnLog(2, "Starting TLS negotiation.");
			this.NegotiateTls();
			this.OnLog(2, "TLS negotiation succeeded. Reopening XML streams.");
			this.ResetState();
			this.OpenXmlStreams();
			return ;
		}

		internal override void ResetHandlerState()
		{
			this.HandlerState = 3;
		}

		/// <summary>
		/// Presence errors are reported without throwing. When automatic responses are on,
		/// subscription requests go to the sink, which decides through accept[0] (false by default)
		/// whether subscribed or unsubscribed is returned. Other presence starts at code 1 with no
		/// type and at 0 otherwise. A show element picks its index in PresenceShowValues, and a
		/// missing status falls back to the table text: show 'away' gives 2 and 'Away.', while type
		/// unavailable gives 0 and 'Offline.'.
		/// </summary>
		private void HandlePresence()
		{
			String from = this.stanzaXml.GetAttribute("from");
			String type = this.stanzaXml.GetAttribute("type");
			if (TextCodec.EqualsIgnoreCase(type, "error"))
			{
				this.HandleStanzaError(false);
			}
			else if (TextCodec.EqualsIgnoreCase(type, "subscribe") && this.sendSubscriptionResponse)
			{
				bool[] accept = new bool[1];
				this.RaiseSubscriptionRequest(from, accept);
				if (accept[0])
				{
					this.SendSubscribed(from);
				}
				else
				{
					this.SendUnsubscribed(from);
				} // End If
			}
			else
			{
				int presence = (type.Length <= 0) ? 1 : 0;
				String status = "";
				int count = this.stanzaXml.GetChildren().GetCount();
				for (int index = 1; index <= count; index++)
				{
					this.stanzaXml.SetXPath("[" + index + "]");
					String name = this.stanzaXml.GetElementName();
					if (TextCodec.EqualsIgnoreCase(name, "show"))
					{
						String show = this.stanzaXml.GetText();
						for (int code = 0; code < PresenceShowValues.Length; code++)
						{
							if (TextCodec.EqualsIgnoreCase(show, PresenceShowValues[code]))
							{
								presence = code;
								if (status.Length == 0)
								{
									status = PresenceStatusTexts[code];
								} // End If
							} // End If
						} // End For
					}
					else
					{
						if (TextCodec.EqualsIgnoreCase(name, "status"))
						{
							status = this.stanzaXml.GetText();
						} // End If
					} // End If
					this.stanzaXml.SetXPath("..");
				} // End For
				if (status.Length == 0)
				{
					status = PresenceStatusTexts[presence];
				} // End If
				this.RaisePresence(from, presence, status);
			} // End If
			return ;
		}
		
		/// <summary>
		/// Maps the message type to a code; unknown types stay 0. Error messages (code 4) fire an
		/// Error event with the error code, or 700 when the code is not a number. They are passed
		/// on as messages only when that code is listed in FireAsMessage: with ",404," an error 404
		/// goes on, while error 503 stops here.
		/// </summary>
		private void HandleMessage()
		{
			String from = this.stanzaXml.GetAttribute("from");
			String to = this.stanzaXml.GetAttribute("to");
			String id = this.stanzaXml.GetAttribute("id");
			String type = this.stanzaXml.GetAttribute("type");
			int kind = 0;

			for (int index = 0; index < MessageTypeNames.Length; index++)
			{
				if (TextCodec.EqualsIgnoreCase(type, MessageTypeNames[index]))
				{
					kind = index;
					break;
				} // End If
			} // End For

			String errorKey = "";
			if (kind == 4)
			{
				this.stanzaXml.SetXPath("error");
				int code = 700;
				try
				{
					code = int.Parse(this.stanzaXml.GetAttribute("code"));
				}
				catch (FormatException)
				{
				}
				String text = this.stanzaXml.GetContentText();
				this.OnError(code, text);
				errorKey = "," + code + ",";
			} // End If
			
			if (!(kind == 4 && (errorKey.Length <= 0 || this.fireAsMessageCodes.IndexOf(errorKey) < 0)))
			{
				String subject = "";
				String thread = "";
				String body = "";
				String html = "";
				StringBuilderWrapper other = new StringBuilderWrapper();
				int count = this.stanzaXml.GetChildren().GetCount();

				// Walks the children by absolute path. Body, thread, subject and html fill their
				// values. With receipts enabled, receipt requests are answered at once and
				// received receipts are noted. A delay stamp is kept, and the inner XML of any
				// other child is gathered into 'other'.
				for (int index = 1; index <= count; index++)
				{
					this.stanzaXml.SetXPath("/message/[" + index + "]");
					String name = this.stanzaXml.GetElementName();
					if (TextCodec.EqualsIgnoreCase(name, "body"))
					{
						body = this.stanzaXml.GetText();
					}
					else if (TextCodec.EqualsIgnoreCase(name, "thread"))
					{
						thread = this.stanzaXml.GetText();
					}
					else if (TextCodec.EqualsIgnoreCase(name, "html"))
					{
						html = this.stanzaXml.GetInnerXml();
					}
					else if (TextCodec.EqualsIgnoreCase(name, "subject"))
					{
						subject = this.stanzaXml.GetText();
					}
					else if (this.deliveryReceipts && this.IsElement("received", "urn:xmpp:receipts"))
					{
						this.deliveryReceiptId = this.stanzaXml.GetAttribute("id");
					}
					else if (this.deliveryReceipts && this.IsElement("request", "urn:xmpp:receipts"))
					{
						// The receipt goes back to the sender, from the address the message was
						// sent to, and carries the incoming message id.
						string[] receipt = new string[]{"<message from='", this.EscapeXml(to), "' to='", this.EscapeXml(from), "' id='XMPPMessage", 
							this.NextMessageId(), "'><received xmlns='urn:xmpp:receipts' id='", this.EscapeXml(id), "'/></message>"};
						this.SendXml(string.Concat(receipt));
					}
					else if (this.IsElement("delay", "urn:xmpp:delay"))
					{
						this.messageDelayTimestamp = this.stanzaXml.GetAttribute("stamp");
					}
					else
					{
						other.Append(this.stanzaXml.GetInnerXml());
					} // End If
				} // End For
				// messageXml, the receipt id and the delay stamp are visible through properties
				// only while the MessageIn event runs; they are cleared right after.
				lock (this.SyncRoot)
				{
					this.messageXml = this.LastStanza;
					this.RaiseMessage(id, from, kind, subject, thread, body, html, other.GetString());
					this.messageXml = "";
					this.deliveryReceiptId = "";
					this.messageDelayTimestamp = "";
				}
			} // End If
			return ;
		}
		
		/// <summary>
		/// Offers each iq to the sink first; if the sink marks it processed, nothing else happens.
		/// An error iq closes the transfer whose last iq id matches and is then thrown. Otherwise
		/// the first child selects the handler. Afterwards a result acknowledges the next outgoing
		/// file block, and a set that no handler answered gets an empty result reply.
		/// </summary>
		private void HandleIq()
		{
			String id = this.stanzaXml.GetAttribute("id");
			String type = this.stanzaXml.GetAttribute("type");
			String from = this.stanzaXml.GetAttribute("from");
			bool answered;
			FileTransfer transfer;
			bool[] processed = new bool[1];
			this.RaiseIq(this.LastStanza, id, from, type, processed);
			if (!(processed[0]))
			{
				if (TextCodec.EqualsIgnoreCase(type, "error"))
				{
					this.CloseTransfer(this.FindTransfer(id, false, -1), from, false, false, false);
					this.ThrowIqError();
				} // End If
				answered = false;
				try
				{
					if (this.stanzaXml.GetChildren().GetCount() > 0)
					{
						this.stanzaXml.SetXPath("[1]");
						if (this.IsElement("query", "jabber:iq:roster"))
						{
							this.HandleRoster(type);
						}
						else if (this.IsElement("query", "jabber:iq:register"))
						{
							this.ParseRegistrationFields();
						}
						else if (this.IsElement("bind", "urn:ietf:params:xml:ns:xmpp-bind"))
						{
							// The full JID bound by the server becomes this session's identity.
							this.stanzaXml.SetXPath("jid");
							this.SetJid(this.stanzaXml.GetText(), "", "");
						}
						else if (this.IsElement("query", "http://jabber.org/protocol/disco#info"))
						{
							this.HandleDiscoInfo(id, type, from);
						}
						else if (this.IsElement("ping", "urn:xmpp:ping"))
						{
							answered = true;
							// Pings are answered at once with an empty result, addressed to the
							// server domain when the request has no from.
							string[] pong = new string[]{"<iq from='", this.GetFullJid(), "' to='", this.EscapeXml((from.Length > 0)?from:this.GetServerDomain()), "' id='", this.EscapeXml(id), "' type='result'/>"};
							this.SendXml(string.Concat(pong));
						}
						else if (this.IsElement("si", "http://jabber.org/protocol/si"))
						{
							answered = true;
							this.HandleStreamInitiation(id, type, from);
						}
						else if (this.HasNamespace("http://jabber.org/protocol/ibb"))
						{
							answered = true;
							this.HandleIbb(id, from);
						} // End If
					} // End If
				}
				catch (Exception)
				{
					// A failing handler turns a set request with an id into an error reply, and
					// the exception is not rethrown.
					if (TextCodec.EqualsIgnoreCase(type, "set") && id.Length > 0)
					{
						string[] reply = new string[]{"<iq from='", this.GetFullJid(), "' to='", this.GetServerDomain(), 
							"' id='", this.EscapeXml(id), "' type='error'/>"};
						this.SendXml(string.Concat(reply));
					} // End If
					return ;
				}
				// A result matching an outgoing transfer (direction 0) by iq id sends the next
				// block, so the transfer moves forward one block per acknowledgement.
				if (TextCodec.EqualsIgnoreCase(type, "result"))
				{
					if (!(answered))
					{
						transfer = this.FindTransfer(id, false, 0);
						if (transfer != null)
						{
							this.SendNextBlock(transfer, from);
						} // End If
					} // End If
				}
				else
				{
					if (!(answered) && TextCodec.EqualsIgnoreCase(type, "set") && id.Length > 0)
					{
						string[] reply = new string[]{"<iq from='", this.GetFullJid(), "' to='", this.GetServerDomain(), 
							"' id='", this.EscapeXml(id), "' type='result'/>"};
						this.SendXml(string.Concat(reply));
					} // End If
				} // End If
			} // End If
			return ;
		}
		
		/// <summary>
		/// Reads up to blockSize bytes and sends them as one base64 data iq with a fresh iq id,
		/// which the peer's result later matches. A zero read closes the transfer as successful.
		/// With blockSize 4096, a 10000-byte file sends 4096, 4096 and 1808 bytes, and the fourth
		/// acknowledgement finds nothing left. The sink may cancel through cancel[0]; a read error
		/// closes the transfer and raises error 611.
		/// </summary>
		private void SendNextBlock(FileTransfer transfer, String to)
		{
			byte[] buffer = new byte[this.blockSize];
			try
			{
				int read;
				bool[] cancel;
				String xml;

				read = transfer.ReadBlock(buffer);
				if (read > 0)
				{
					cancel = new bool[1];
					// Progress is reported before the block is sent, with an empty data array.
					this.RaiseFileData(transfer.Direction, transfer.SessionId, transfer.FileName, transfer.BytesTransferred, transfer.GetPercentComplete(), ApiClientBase.EmptyBytes, cancel);
					if (cancel[0])
					{
						this.CloseTransfer(transfer, to, false, true);
						return ;
					} // End If
					transfer.IqId = this.NextIqId();
					object[] parts = new object[13] {"<iq from='", this.GetFullJid(), "' to='", this.EscapeXml((to.Length > 0)?to:this.GetServerDomain()), "' id='",
											 transfer.IqId, "' type='set'><data xmlns='http://jabber.org/protocol/ibb' sid='", this.EscapeXml(transfer.SessionId), "' seq='",
											 transfer.Sequence, "'>", TextCodec.BytesToString(TextCodec.Base64Encode(buffer, 0, read, false)), "</data></iq>"
						 };
					xml = string.Concat(parts);
					// seq is written first and then advanced, so each block carries the next
					// number in order.
					transfer.Sequence++;
					this.SendXml(xml);
				}
				else
				{
					this.CloseTransfer(transfer, to, true, true);
				} // End If
			}
			catch(IOException e)
			{
				this.CloseTransfer(transfer, to, false, true);
				this.OnError(611, "Read file error: " + ComponentException.GetMessage(e));
			}
			return ;
		}
		
		/// <summary>
		/// Handles in-band data for incoming transfers found by session id. open prepares the
		/// output, data is decoded, reported and written, and close finishes the transfer as
		/// successful; each is acknowledged with a result. An unknown session, a failed open, a
		/// cancel or a write failure is answered with an iq error instead and returns early.
		/// </summary>
		private void HandleIbb(String id, String from)
		{
			FileTransfer transfer;
			byte[] data;
			bool[] cancel;

			if (!(from != null && from.Length > 0))
			{
				from = this.GetServerDomain();
			} // End If
			transfer = this.FindTransfer(this.stanzaXml.GetAttribute("sid"), true, 1);
			if (transfer == null)
			{
				this.OnError(612, "XMPP file transfer protocol error: Unknown file transfer session.");
				this.SendIqError(id, from, "item-not-found");
				return ;
			} // End If
			if (this.IsElement("open"))
			{
				try
				{
					transfer.Open(this.statusSubtextRaw, this.downloadStream, this.overwrite);
				}
				catch (ComponentException e)
				{
					this.SendIqError(id, from, "not-acceptable");
					this.CloseTransfer(transfer, from, false, false);
					this.OnError(e.GetCode(), e.GetMessageText());
					return ;
				}
			}
			else if (this.IsElement("data"))
			{
				data = TextCodec.DecodeBase64(this.stanzaXml.GetText());
				cancel = new bool[1];
				// The decoded bytes go to the sink only when the transfer has no output stream;
				// otherwise the sink gets an empty array, and the bytes go only to Write.
				this.RaiseFileData(transfer.Direction, transfer.SessionId, transfer.FileName, transfer.BytesTransferred + data.Length, ((TransferBase) transfer).GetPercentComplete(transfer.BytesTransferred + data.Length), ((transfer.OutputStream == null)?data:ApiClientBase.EmptyBytes), cancel);
				if (cancel[0])
				{
					this.SendIqError(id, from, "not-acceptable");
					this.CloseTransfer(transfer, from, false, false);
					return ;
				} // End If
				try
				{
					transfer.Write(data);
				}
				catch(IOException e)
				{
					this.SendIqError(id, from, "not-acceptable");
					this.CloseTransfer(transfer, from, false, false);
					this.OnError(611, "Write file error: " + ComponentException.GetMessage(e));
					return ;
				}
			}
			else if (this.IsElement("close"))
			{
				this.CloseTransfer(transfer, from, true, true);
			} // End If
			string[] reply = new string[]{"<iq from='", this.GetFullJid(), "' to='", this.EscapeXml(from), "' id='", this.EscapeXml(id), "' type='result'/>"};
			this.SendXml(string.Concat(reply));
			return ;
		}
		
		/// <summary>
		/// Always asks for the close stanza to be sent.
		/// </summary>
		private void CloseTransfer(FileTransfer transfer, String to, bool success, bool throwOnError)
		{
			this.CloseTransfer(transfer, to, success, throwOnError, true);
			return ;
		}
		
		/// <summary>
		/// A null transfer is ignored. An open transfer is marked closed and, when sendClose is
		/// set, a close iq with a fresh id is sent; failures while sending are ignored. The file is
		/// then closed. An I/O failure turns success off and is rethrown when throwOnError is set.
		/// In every case the end event fires and the transfer leaves the list. Success is reported
		/// only if all bytes arrived, so a 100-byte file with 60 bytes transferred reports failure
		/// even when success was passed.
		/// </summary>
		private void CloseTransfer(FileTransfer transfer, String to, bool success, bool throwOnError, bool sendClose)
		{
			String xml;
			if (transfer != null)
			{
				try
				{
					if (transfer.IsOpen)
					{
						transfer.IsOpen = false;
						transfer.IqId = this.NextIqId();
						if (sendClose)
						{
							string[] parts = new string[9] {"<iq from='", this.GetFullJid(), "' to='", this.EscapeXml((to.Length > 0)?to:this.GetServerDomain()), " id='",
												 transfer.IqId, "' type='set'><close xmlns='http://jabber.org/protocol/ibb' sid='", this.EscapeXml(transfer.SessionId), "'/></iq>"
												 };
							parts[4] = "' id='";
							xml = string.Concat(parts);
							this.SendXml(xml);
						} // End If
					} // End If
				}
				catch(ComponentException)
				{
				}
				try
				{
					try
					{
						transfer.Close(this.EmptyState);
					}
					catch(IOException e)
					{
						success = false;
						if (throwOnError)
						{
							throw new ComponentException(e);
						} // End If
					}
				}
				finally
				{
					this.RaiseTransferEnd(transfer.Direction, transfer.SessionId, transfer.FileName, success && !(transfer.BytesTransferred < transfer.FileSize));
					lock (this.SyncRoot)
					{
						if (this.transfers.Contains(transfer))
						{
							this.transfers.RemoveItem(transfer);
						} // End If
					}
				}
			} // End If
			return ;
		}
		
		/// <summary>
		/// Matches by iq id or, with bySession, by session id; direction -1 accepts either
		/// direction. Returns the first match, or null.
		/// </summary>
		private FileTransfer FindTransfer(String id, bool bySession, int direction)
		{
			for (int index = 0; index < this.transfers.GetCount(); index++)
			{
				FileTransfer candidate = (FileTransfer) this.transfers.ItemAt(index);
				bool directionMatches = direction == -1 || candidate.Direction == direction;
				if (!bySession && candidate.IqId.Equals(id) && directionMatches)
				{
					return candidate;
				} // End If
				if (bySession && candidate.SessionId.Equals(id) && directionMatches)
				{
					return candidate;
				} // End If
			} // End For
			return null;
		}
		
		/// <summary>
		/// A set is an incoming offer. It builds a direction 1 transfer from the file element,
		/// checks that the offer lists in-band bytestreams, and lets the sink accept, refuse or
		/// rename it. An accepted offer gets a result choosing in-band bytestreams and joins the
		/// list; missing elements or a refusal get an iq error. A result answers an offer made from
		/// this side: it finds the direction 0 transfer by iq id and sends the open request with
		/// the block size.
		/// </summary>
		private void HandleStreamInitiation(String id, String type, String from)
		{
			FileTransfer transfer;
			String xml;
			String[] fileName;
			bool[] accept;

			if (!(from != null && from.Length > 0))
			{
				from = this.GetServerDomain();
			} // End If
			if (TextCodec.EqualsIgnoreCase(type, "set"))
			{
				transfer = new FileTransfer(1);
				transfer.SessionId = this.stanzaXml.GetAttribute("id");
				if (!this.stanzaXml.TrySetXPath("/iq/si/file"))
				{
					this.SendIqError(id, from, "");
					return ;
				} // End If
				transfer.FileName = this.stanzaXml.GetAttribute("name");
				transfer.Date = this.stanzaXml.GetAttribute("date");
				transfer.IqId = id;
				transfer.FileSize = TextCodec.ParseLong(this.stanzaXml.GetAttribute("size"));
				if (!this.stanzaXml.TrySetXPath("/iq/si/feature/x/field"))
				{
					this.OnError(611, "XMPP file transfer protocol error: Miss field element.");
					this.SendIqError(id, from, "");
				}
				else if (this.stanzaXml.GetInnerXml().IndexOf("http://jabber.org/protocol/ibb") < 0)
				{
					this.OnError(611, "XMPP file transfer protocol error: Cannot found IBB protocol.");
					this.SendIqError(id, from, "service-unavailable");
				}
				else
				{
					fileName = new string[]{transfer.FileName};
					accept = new bool[]{true};
					this.RaiseFileTransferRequest(transfer.Direction, transfer.SessionId, from, fileName, transfer.Date, transfer.FileSize, accept);
					transfer.FileName = fileName[0];
					// A refused offer, or one the sink left without a file name, is rejected. An
					// empty name also raises 611 after the rejection has been sent.
					if (!(accept[0] && transfer.FileName != null && transfer.FileName.Length > 0))
					{
						this.SendIqError(id, from, "not-acceptable");
						this.CloseTransfer(transfer, from, false, false);
						if (transfer.FileName == null || transfer.FileName.Length <= 0)
						{
							throw new ComponentException(611, "Cannot send file: filename cannot be empty.");
						} // End If
					}
					else
					{
						string[] parts = new string[7] {"<iq type='result' id='", this.EscapeXml(id), "' to='", this.EscapeXml(from), "' from='", this.GetFullJid(),
							"'><si xmlns='http://jabber.org/protocol/si'><feature xmlns='http://jabber.org/protocol/feature-neg'><x xmlns='jabber:x:data' type='submit'><field var='stream-method'><value>http://jabber.org/protocol/ibb</value></field></x></feature></si></iq>"
							};
						xml = string.Concat(parts);
						this.SendXml(xml);
						lock (this.SyncRoot)
						{
							this.transfers.Add(transfer);
						}
					} // End If
				} // End If
			}
			else
			{
				if (TextCodec.EqualsIgnoreCase(type, "result"))
				{
					transfer = this.FindTransfer(id, false, 0);
					if (transfer == null)
					{
						this.OnError(612, "XMPP file transfer protocol error: Unknown file transfer session.");
						this.SendIqError(id, from, "item-not-found");
					}
					else
					{
						if (!this.stanzaXml.TrySetXPath("/iq/si/feature/x/field") || !(this.stanzaXml.GetInnerXml().IndexOf("http://jabber.org/protocol/ibb") >= 0))
						{
							this.SendIqError(id, from, "service-unavailable");
							this.OnError(611, "Unsupported file transfer protocol.");
							this.CloseTransfer(transfer, from, false, true);
						}
						else
						{
							transfer.IqId = this.NextIqId();
							object[] parts = new object[]{
							"<iq type='set' id='", transfer.IqId, "' to='", this.EscapeXml(from), "' from='", 
							this.GetFullJid(), "'><open xmlns='http://jabber.org/protocol/ibb' sid='", this.EscapeXml(transfer.SessionId), "' block-size='", 
							this.blockSize, "'/></iq>"
							};
							xml = string.Concat(parts);
							this.SendXml(xml);
							// The transfer is marked open only after the open request is sent, so
							// from now on CloseTransfer will send a close for it.
							transfer.IsOpen = true;
						} // End If
					} // End If
				} // End If
			} // End If
			return ;
		}
		
		/// <summary>
		/// Adds a cancel error element naming the condition only when a condition is given; an
		/// empty condition sends a bare error iq.
		/// </summary>
		private void SendIqError(String id, String to, String condition)
		{
			String xml;
			String[] parts = new String[]{"<iq from='", this.GetFullJid(), "' to='", this.EscapeXml(to), "' id='", this.EscapeXml(id), "' type='error'>"};
			xml = string.Concat(parts);
			if (condition != null && condition.Length > 0)
			{
				xml += "<error type='cancel'><" + condition + " xmlns='urn:ietf:params:xml:ns:xmpp-stanzas'/>";
				xml += "</error>";
			} // End If

			xml += "</iq>";
			this.SendXml(xml);
			return ;
		}
		
		/// <summary>
		/// Answers feature queries with a fixed list, adding receipts only when they are enabled.
		/// Other iq types are ignored.
		/// </summary>
		private void HandleDiscoInfo(String id, String type, String from)
		{
			String xml;
			if (TextCodec.EqualsIgnoreCase(type, "get"))
			{
				String[] parts = new String[]{"<iq type='result' id='", this.EscapeXml(id), "' to='", this.EscapeXml((from.Length > 0)?from:this.GetServerDomain()), "' from='", 
					this.GetFullJid(), "'><query xmlns='http://jabber.org/protocol/disco#info'><feature var='http://jabber.org/protocol/disco#info'/><feature var='http://jabber.org/protocol/si/profile/file-transfer'/><feature var='http://jabber.org/protocol/ibb'/><feature var='urn:xmpp:jingle:1'/>"};
				xml = string.Concat(parts);
				if (this.deliveryReceipts)
				{
					xml += "<feature var='urn:xmpp:receipts'/>";
				}
				xml += "</query></iq>";
				this.SendXml(xml);
			} // End If
			return ;
		}
		
		/// <summary>
		/// A result replaces the whole buddy list with the items received. A set updates or removes
		/// each item through UpdateBuddy. The sync event fires after either kind.
		/// </summary>
		private void HandleRoster(String type)
		{
			int count = this.stanzaXml.GetChildren().GetCount();
			BuddyItem buddy;

			if (TextCodec.EqualsIgnoreCase(type, "result"))
			{
				this.buddies.Clear();
			} // End If
			for (int index = 0; index < count; index++)
			{
				buddy = this.ParseRosterItem(index);
				if (TextCodec.EqualsIgnoreCase(type, "result"))
				{
					this.buddies.Add(buddy);
				}
				else
				{
					if (TextCodec.EqualsIgnoreCase(type, "set"))
					{
						this.UpdateBuddy(buddy);
					} // End If
				} // End If
			} // End For
			this.RaiseRosterComplete();
			return ;
		}
		
		/// <summary>
		/// Takes a zero-based index and reads item n+1 of the query, rejecting any other element
		/// with 603. The subscription name is mapped to its index in RosterSubscriptionNames and
		/// left at the BuddyItem default when unknown. Group children are appended to Group with
		/// commas between them. The XPath returns to the query before the method returns.
		/// </summary>
		private BuddyItem ParseRosterItem(int index)
		{
			BuddyItem buddy;
			String message;
			String subscription;
			int count;

			buddy = new BuddyItem(this);
			index = index + 1;
			this.stanzaXml.SetXPath("[" + index + "]");
			if (!this.IsElement("item"))
			{
				message = "XML data is invalid: expected \"item\" tag but found \"" + this.stanzaXml.GetElementName() + "\".";
				throw new ComponentException(603, message);
			} // End If

			buddy.Jid = this.CreateJid(this.stanzaXml.GetAttribute("jid"));
			buddy.Name = this.stanzaXml.GetAttribute("name");
			buddy.Ask = this.stanzaXml.GetAttribute("ask");
			buddy.Nickname = this.stanzaXml.GetAttribute("nickname");
			subscription = this.stanzaXml.GetAttribute("subscription");

			for (int code = 0; code < XmppClient.RosterSubscriptionNames.Length; code++)
			{
				if (TextCodec.EqualsIgnoreCase(subscription, XmppClient.RosterSubscriptionNames[code]))
				{
					buddy.Subscription = code;
				} // End If
			} // End For

			count = this.stanzaXml.GetChildren().GetCount();
			for (int group = 1; group <= count; group++)
			{
				this.stanzaXml.SetXPath("[" + group + "]");
				if (!this.IsElement("group"))
				{
					message = "XML data is invalid: expected \"group\" tag but found \"" + this.stanzaXml.GetElementName() + "\".";
					throw new ComponentException(603, message);
				} // End If
				buddy.Group = buddy.Group + ((group > 1)?",":"") + this.stanzaXml.GetText();
				this.stanzaXml.SetXPath("..");
			} // End For
			this.stanzaXml.SetXPath("..");
			return buddy;
		}
		
		/// <summary>
		/// Finds the buddy through Equals; an index equal to the count means not found. A
		/// non-remove item replaces its slot or is added at the end, and a change event fires. A
		/// remove item (code 4) for a known buddy is written into its slot, the change event fires
		/// while it is still there, and it is then removed. An unknown buddy being removed is
		/// ignored.
		/// </summary>
		private void UpdateBuddy(BuddyItem buddy)
		{
			int index;

			for (index = 0; index < this.GetBuddyCount(); index++)
			{
				if (this.GetBuddy(index).Equals((object) buddy))
				{
					break;
				} // End If
			} // End For
			if (buddy.Subscription != 4)
			{
				if (index == this.GetBuddyCount())
				{
					this.buddies.Add(new BuddyItem(this));
				} // End If
				this.SetBuddy(index, buddy);
				this.RaiseBuddyChanged(index);
			}
			else
			{
				if (index != this.buddies.GetCount())
				{
					this.SetBuddy(index, buddy);
					this.RaiseBuddyChanged(index);
					this.buddies.RemoveItemAt(index);
				} // End If
			} // End If
			return ;
		}
		
		/// <summary>
		/// Derives the iq-auth digest from the stream id and the password through two TextCodec
		/// encoding steps, so it changes with every stream.
		/// </summary>
		private String ComputeDigest()
		{
			Byte[] data;
			data = TextCodec.StringToBytes(this.streamId + this.password);
			data = TextCodec.EncodeBytes(7, data);
			data = TextCodec.EncodeBytes(8, data);
			return TextCodec.BytesToString(data);
		}

		/// <summary>
		/// Decompresses when compression is active, decodes with the UTF-8 codec and feeds the
		/// incoming parser. Parse errors are stored as pending instead of thrown, so they surface
		/// at the next send.
		/// </summary>
		public override void OnBytesReceived(Byte[] data, bool final)
		{
			try
			{
				if (this.compressor != null)
				{
					data = this.compressor.Decompress(data, 0, data.Length);
				} // End If
				this.incomingStream.Input(this.Codec.GetString(data));
			}
			catch (ComponentException e)
			{
				this.SetPendingError(e);
			}
			return ;
		}
		
		/// <summary>
		/// Reads the server's stream header and keeps its id for the iq-auth digest. A version
		/// other than '1.0' means no features element is parsed, so both AuthIQ methods are assumed
		/// and the features wait is released here.
		/// </summary>
		public void HandleStreamFeaturesOpen(String xml)
		{
			this.OnLog(1, xml);
			this.streamId = this.incomingStream.GetAttribute("id");
			String version = this.incomingStream.GetAttribute("version");
			if (version.Equals("1.0"))
			{
				this.streamVersion = 1;
			}
			else
			{
				this.serverAuthMethods.Add((object)"AuthIQ/Plaintext");
				this.serverAuthMethods.Add((object)"AuthIQ/Digest");
				this.featuresReceived = true;
			} // End If
			this.streamHeaderReceived = true;
			return ;
		}
		
		/// <summary>
		/// A closing tag from the server closes this side too.
		/// </summary>
		public void HandleStreamClose(String xml)
		{
			this.OnLog(1, xml);
			this.CloseXmlStreams();
			return ;
		}
		
		/// <summary>
		/// Central dispatch for each complete stanza. It stores and logs the stanza, parses it into
		/// stanzaXml, decides whether it is the reply SendAndWait awaits, and runs the matching
		/// handler. Finally it clears the wait and wakes any thread waiting on SyncRoot. A handler
		/// error for the awaited reply is stored as pending so the waiting request fails; other
		/// errors are only reported.
		/// </summary>
		public void ProcessIncomingXml(String xml)
		{
			String id;
			String type;
			String message;

			this.LastStanza = xml;
			this.OnLog(1, xml);
			this.stanzaXml.Parse(xml, true);
			String element = this.stanzaXml.GetElementName();
			String parent = this.stanzaXml.GetParentName();
			String ns = this.stanzaXml.GetNamespace();
			bool isResponse = false;
			if (this.waitingForResponse)
			{
				// With element lists, the reply must match a namespace and the element at the same
				// index; after a PLAIN auth, a success element in the SASL namespace matches index
				// 0 of SaslResultElements. With NoElements, an iq must carry lastId and type
				// result or error, and any non-iq stanza also counts.
				if ((this.expectedElements != null && this.expectedElements.Length > 0) || (this.expectedNamespaces != null && this.expectedNamespaces.Length > 0))
				{
					for (int index = 0; index < this.expectedNamespaces.Length && !(isResponse); index++)
					{
						if (TextCodec.EqualsIgnoreCase(ns, this.expectedNamespaces[index]))
						{
							isResponse = TextCodec.EqualsIgnoreCase(element, this.expectedElements[index]);
						} // End If
					} // End For
				}
				else
				{
					this.stanzaXml.SetXPath("/");
					if (this.IsElement("iq"))
					{
						id = this.stanzaXml.GetAttribute("id");
						type = this.stanzaXml.GetAttribute("type");
						isResponse = (TextCodec.EqualsIgnoreCase(id, this.lastId) && (TextCodec.EqualsIgnoreCase(type, "result") || TextCodec.EqualsIgnoreCase(type, "error")));
					}
					else
					{
						isResponse = true;
					} // End If
				} // End If
			} // End If
			try
			{
				if (TextCodec.EqualsIgnoreCase(element, "stream:features"))
				{
					this.ParseStreamFeatures();
				}
				else if (TextCodec.EqualsIgnoreCase(element, "presence"))
				{
					this.HandlePresence();
				}
				else if (TextCodec.EqualsIgnoreCase(element, "message"))
				{
					this.HandleMessage();
				}
				else if (TextCodec.EqualsIgnoreCase(element, "iq"))
				{
					this.HandleIq();
				}
				else if (TextCodec.EqualsIgnoreCase(element, "stream:error") && !(isResponse))
				{
					// A stream:error that is the awaited reply is not handled here and is left for
					// the waiting caller.
					this.HandleStreamError(false);
				}
				else if (TextCodec.EqualsIgnoreCase(parent, "stream:stream"))
				{
					// Any other element directly under the stream root is an unknown stanza and
					// becomes a pending 603 error.
					message = "XML data is invalid: encountered unknown root element tag \"" + this.stanzaXml.GetElementName() + "\".";
					this.SetPendingError(new ComponentException(603, message));
				} // End If
			}
			catch (ComponentException e)
			{
				if (isResponse)
				{
					this.SetPendingError(e);
				}
				else
				{
					this.ReportError(e);
				} // End If
			}
			if (this.waitingForResponse && isResponse)
			{
				this.expectedElements = this.expectedNamespaces = null;
				this.waitingForResponse = false;
			} // End If
			XmppHashUtil.PulseAll(this.SyncRoot);
			return ;
		}
		
		public void RaiseBuddyChanged(int index)
		{
			if (this.eventSink != null)
			{
				this.eventSink.FireBuddyUpdate(index);
			} // End If
			return ;
		}
		
		public override void OnProgress(String name, int percent, String text, String extra)
		{
			if (this.eventSink != null)
			{
				this.eventSink.FireProgress(name, percent, text);
			} // End If
			return ;
		}
		
		/// <summary>
		/// Filters status code 0 through connectState. Without immediate SSL the state starts at 0,
		/// so the first code 0 is passed on and later ones are dropped. With immediate SSL it
		/// starts at 1, so the first code 0 is dropped and the second is passed on. Other codes
		/// always reach the sink.
		/// </summary>
		public override void OnStatusChanged(int code, String description)
		{
			if (code == 0)
			{
				switch (this.connectState)
				{
					case 0 :
						this.connectState = 3;
						break;
					case 2 :
						this.connectState = 3;
						break;
					case 1 :
						this.connectState = 2;
						return ;
					case 3 :
						return ;
				} // End Select
			} // End If
			if (this.eventSink != null)
			{
				this.eventSink.FireStatusChanged(code, description);
			} // End If
			return ;
		}
		
		/// <summary>
		/// Drops the compressor so the next connection starts uncompressed, then reports the
		/// disconnect.
		/// </summary>
		public override void OnClosed(int code, string description)
		{
			if (this.compressor != null)
			{
				this.compressor.Close();
				this.compressor = null;
			} // End If
			if (this.eventSink != null)
			{
				this.eventSink.FireDisconnected(code, description);
			} // End If
			return ;
		}
		
		public override void OnConnected()
		{
			if (this.eventSink != null)
			{
				this.eventSink.FireConnected();
			} // End If
			return ;
		}
		
		public override void OnError(int code, String description)
		{
			if (this.eventSink != null)
			{
				this.eventSink.FireError(code, description);
			} // End If
			return ;
		}
		
		/// <summary>
		/// Splits the sender address into user, domain and resource for the event.
		/// </summary>
		public void RaiseMessage(String id, String from, int type, String subject, String thread, String body, String html, String other)
		{
			Jid sender;
			if (this.eventSink != null)
			{
				sender = new Jid(from);
				this.eventSink.FireMessageIn(id, sender.User, sender.Domain, sender.Resource, type, subject, thread, body, html, other);
			} // End If
			return ;
		}
		
		public override void OnLog(int level, String message)
		{
			if (this.eventSink != null)
			{
				this.eventSink.FireLog(level, message);
			} // End If
			return ;
		}
		
		/// <summary>
		/// The sink sets processed[0] to claim the iq. Without a sink it stays false, and HandleIq
		/// processes the iq itself.
		/// </summary>
		public void RaiseIq(String iq, String id, String from, String type, bool[] processed)
		{
			if (this.eventSink != null)
			{
				this.eventSink.FireIqIn(iq, id, from, type, processed);
			} // End If
			return ;
		}
		
		public void RaiseRosterComplete()
		{
			if (this.eventSink != null)
			{
				this.eventSink.FireSync();
			} // End If
			return ;
		}
		
		public void RaisePresence(String from, int presence, String status)
		{
			Jid sender;
			if (this.eventSink != null)
			{
				sender = new Jid(from);
				this.eventSink.FirePresence(sender.User, sender.Domain, sender.Resource, presence, status);
			} // End If
			return ;
		}
		
		/// <summary>
		/// accept[0] comes in false, so without a sink the request is refused.
		/// </summary>
		public void RaiseSubscriptionRequest(string from, bool[] accept)
		{
			Jid sender;
			if (this.eventSink != null)
			{
				sender = new Jid(from);
				this.eventSink.FireSubscriptionRequest(sender.User, sender.Domain, accept);
			} // End If
			return ;
		}
		
		public void RaiseFileTransferRequest(int direction, String sessionId, string from, String[] fileName, String date, long size, bool[] accept)
		{
			Jid sender;
			if (this.eventSink != null)
			{
				sender = new Jid(from);
				this.eventSink.FireFileTransferRequest(direction, sessionId, sender.User, sender.Domain, sender.Resource, fileName, date, size, accept);
			} // End If
			return ;
		}
		
		public void RaiseFileData(int direction, string sessionId, string fileName, long bytesTransferred, int percent, Byte[] data, bool[] cancel)
		{
			if (this.eventSink != null)
			{
				this.eventSink.FireFileData(direction, sessionId, fileName, bytesTransferred, percent, data, cancel);
			} // End If
			return ;
		}
		
		public void RaiseTransferEnd(int direction, string sessionId, string fileName, bool success)
		{
			if (this.eventSink != null)
			{
				this.eventSink.FireEndTransfer(direction, sessionId, fileName, success);
			} // End If
			return ;
		}
		
		/// <summary>
		/// Replaces the five XML special characters with entities and copies everything else, so
		/// "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c". It is used for addresses and ids placed
		/// in attributes and for plain body text.
		/// </summary>
		private String EscapeXml(String text)
		{
			StringBuilderWrapper result = new StringBuilderWrapper();
			for (int index = 0; index < text.Length; index++)
			{
				char current = text[index];
				switch (current)
				{
					case '<':
						result.Append("&lt;");
						break;
					case '>':
						result.Append("&gt;");
						break;
					case '\'':
						result.Append("&apos;");
						break;
					case '"':
						result.Append("&quot;");
						break;
					case '&':
						result.Append("&amp;");
						break;
					default:
						result.Append(current);
						break;
				} // End Select
			} // End For
			return result.GetString();
		}
	
  		/// <summary>
  		/// Skips a null buffer, so the HTML callbacks do nothing outside SetStatusText.
  		/// </summary>
  		private static void Append(StringBuilderWrapper buffer, String text)
		{
			if (buffer != null)
			{
				buffer.Append(text);
			}
			return ;
		}
		
		private static void Append(StringBuilderWrapper buffer, char value)
		{
			if (buffer != null)
			{
				buffer.Append(value);
			} // End If
			return ;
		}
		
		/// <summary>
		/// Adds parsed text to both buffers. Characters 1 to 5 are placeholders that
		/// ResolveHtmlEntity substitutes for lt, gt, amp, nbsp and quot: the HTML buffer gets the
		/// entity back, and the plain text gets the literal character. Outside a PRE block,
		/// whitespace is copied to the HTML but collapsed to one space in the plain text, so 'a',
		/// space, newline, space, 'b' becomes 'a b'.
		/// </summary>
		public void AppendHtmlText(String text)
		{
			bool lastWasSpace;
			char current;
			
			// The collapse state starts from the last character of the current messageText.
			lastWasSpace = false;
			if (this.messageText.Length > 0)
			{
				current = this.messageText[this.messageText.Length - 1];
				if (current == ' ' || current == '\n')
				{
					lastWasSpace = true;
				} // End If
			} // End If
			for (int index = 0; index < text.Length; index++)
			{
				current = text[index];
				switch (current)
				{
				case '\t':
				case '\n':
				case '\r':
				case ' ':
					Append(this.htmlBuffer, current);
					if (this.preformatted)
					{
						Append(this.plainTextBuffer, current);
					}
					else
					{
						if (lastWasSpace)
						{
							break;
						} // End If
						Append(this.plainTextBuffer, ' ');
					} // End If
					lastWasSpace = true;
					break;
				case '\u0001':
					Append(this.plainTextBuffer, '<');
					lastWasSpace = false;
					Append(this.htmlBuffer, "&lt;");
					break;
				case '\u0002':
					Append(this.plainTextBuffer, '>');
					lastWasSpace = false;
					Append(this.htmlBuffer, "&gt;");
					break;
				case '\u0003':
					Append(this.plainTextBuffer, '&');
					lastWasSpace = false;
					Append(this.htmlBuffer, "&amp;");
					break;
				case '\u0004':
					Append(this.plainTextBuffer, ' ');
					lastWasSpace = true;
					Append(this.htmlBuffer, "&nbsp;");
					break;
				case '\u0005':
					Append(this.plainTextBuffer, '"');
					lastWasSpace = false;
					Append(this.htmlBuffer, "&quot;");
					break;
				default:
					Append(this.plainTextBuffer, current);
					lastWasSpace = false;
					Append(this.htmlBuffer, current);
					break;
				}
			} // End For
			return ;
		}
		
		public void OnHtmlUnused(String name, String value)
		{
			return ;
		}
		
		public void OnHtmlSkipped(String text)
		{
			return ;
		}
		
		/// <summary>
		/// Copies raw markup to the HTML buffer. It adds a separating space to the plain text when
		/// messageText does not already end in a space or newline.
		/// </summary>
		public void AppendHtmlRaw(String text)
		{
			char last;
			
			if (this.messageText.Length > 0)
			{
				last = this.messageText[this.messageText.Length - 1];
				if (last != ' ' && last != '\n')
				{
					Append(this.plainTextBuffer, ' ');
				} // End If
			} // End If
			Append(this.htmlBuffer, text);
			return ;
		}
		
		/// <summary>
		/// Maps five entity names to placeholder characters, so the parser passes them on as text
		/// instead of markup. Other names leave value[0] unchanged.
		/// </summary>
		public void ResolveHtmlEntity(String name, String[] value)
		{
			if (TextCodec.EqualsIgnoreCase(name, "lt"))
			{
				value[0] = "\u0001";
			}
			else if (TextCodec.EqualsIgnoreCase(name, "gt"))
			{
				value[0] = "\u0002";
			}
			else if (TextCodec.EqualsIgnoreCase(name, "amp"))
			{
				value[0] = "\u0003";
			}
			else if (TextCodec.EqualsIgnoreCase(name, "nbsp"))
			{
				value[0] = "\u0004";
			}
			else if (TextCodec.EqualsIgnoreCase(name, "quot"))
			{
				value[0] = "\u0005";
			} // End If
			return ;
		}
		
		/// <summary>
		/// Writes the tag into the HTML buffer with its attributes, quoting a value with single
		/// quotes when it contains a double quote and restoring entity placeholders. For the plain
		/// text, P adds a blank line, block and list tags add a line break, and cells and list
		/// items add two spaces, so '&lt;li&gt;x' gives a line break, two spaces and 'x'. PRE turns
		/// whitespace collapsing off.
		/// </summary>
		public void AppendHtmlOpenTag(String ns, String prefix, String tag, bool empty)
		{
			HtmlAttribute attribute;
			String name;
			String value;
			char quote;
			char[] chars;
			
			Append(this.htmlBuffer, "<" + tag);
			if (TextCodec.EqualsIgnoreCase(tag, "PRE"))
			{
				this.preformatted = true;
			} // End If
			for (int index = 0; index < this.htmlParser.Attributes.GetCount(); index++)
			{
				attribute = (HtmlAttribute) this.htmlParser.Attributes.GetItem(index);
				name = attribute.GetName();
				value = attribute.GetValue();
				Append(this.htmlBuffer, " " + name);
				if (value.Length > 0)
				{
					quote = value.IndexOf("\"") >= 0?'\'':'"';

					Append(this.htmlBuffer, "=" + quote);
					chars = value.ToCharArray();
					for (int position = 0; position < chars.Length; position++)
					{
						switch (chars[position])
						{
							case '\u0001':
								Append(this.htmlBuffer, "&lt;");
								break;
							case '\u0002':
								Append(this.htmlBuffer, "&gt;");
								break;
							case '\u0003':
								Append(this.htmlBuffer, "&amp;");
								break;
							case '\u0004':
								Append(this.htmlBuffer, "&nbsp;");
								break;
							case '\u0005':
								Append(this.htmlBuffer, "&quot;");
								break;
							default:
								Append(this.htmlBuffer, chars[position]);
								break;
						} // End Select
					} // End For
					Append(this.htmlBuffer, quote);
				} // End If
			} // End For
			Append(this.htmlBuffer, ">");
			if (TextCodec.EqualsIgnoreCase(tag, "P"))
			{
				Append(this.plainTextBuffer, "\r\n\r\n");
			}
			else
			{
				if (TextCodec.EqualsIgnoreCase(tag, "BR") || TextCodec.EqualsIgnoreCase(tag, "LI") || TextCodec.EqualsIgnoreCase(tag, "DT") || TextCodec.EqualsIgnoreCase(tag, "DD") || TextCodec.EqualsIgnoreCase(tag, "UL") || TextCodec.EqualsIgnoreCase(tag, "H1") || TextCodec.EqualsIgnoreCase(tag, "H2") || TextCodec.EqualsIgnoreCase(tag, "H3") || TextCodec.EqualsIgnoreCase(tag, "H4") || TextCodec.EqualsIgnoreCase(tag, "H5") || TextCodec.EqualsIgnoreCase(tag, "H6") || TextCodec.EqualsIgnoreCase(tag, "H7") || TextCodec.EqualsIgnoreCase(tag, "H8") || TextCodec.EqualsIgnoreCase(tag, "H9") || TextCodec.EqualsIgnoreCase(tag, "DIV") || TextCodec.EqualsIgnoreCase(tag, "OL") || TextCodec.EqualsIgnoreCase(tag, "TR"))
				{
					Append(this.plainTextBuffer, "\r\n");
				} // End If
			} // End If
			if (TextCodec.EqualsIgnoreCase(tag, "TD") || TextCodec.EqualsIgnoreCase(tag, "TH") || TextCodec.EqualsIgnoreCase(tag, "LI") || TextCodec.EqualsIgnoreCase(tag, "DT") || TextCodec.EqualsIgnoreCase(tag, "DD"))
			{
				Append(this.plainTextBuffer, "  ");
			} // End If
			return ;
		}
		
		/// <summary>
		/// Leaving PRE turns whitespace collapsing back on.
		/// </summary>
		public void AppendHtmlCloseTag(String ns, String prefix, String tag, bool empty)
		{
			if (TextCodec.EqualsIgnoreCase(tag, "PRE"))
			{
				this.preformatted = false;
			} // End If
			Append(this.htmlBuffer, "</" + tag + ">");
			return ;
		}
		
		/// <summary>
		/// These remaining callbacks copy processing instructions, comments, marked sections and
		/// declarations into the HTML buffer only; none of them adds plain text.
		/// </summary>
		public void AppendProcessingInstruction(String text)
		{
			Append(this.htmlBuffer, "<?" + text + ">");
			return ;
		}
		
		public void AppendComment(String text)
		{
			Append(this.htmlBuffer, "<!--" + text + "-->");
			return ;
		}
		
		public void AppendEvdeFen(String name, String text)
		{
			Append(this.htmlBuffer, "<![ " + name + " [" + text + "]]>");
			return ;
		}
		
		public void AppendDeclaration(String text)
		{
			Append(this.htmlBuffer, "<!" + text + ">");
			return ;
		}

		/// <summary>
		/// Runs before any instance field initializer, which is why presenceStatus can start from
		/// PresenceStatusTexts[1].
		/// </summary>
		static XmppClient()
		{
			StreamCloseTag = "</stream:stream>";
			NoElements = new String[0];
			SaslChallengeElements = new String[]{"success", "challenge", "failure"};
			SaslChallengeNamespaces = new String[]{"urn:ietf:params:xml:ns:xmpp-sasl", "urn:ietf:params:xml:ns:xmpp-sasl", "urn:ietf:params:xml:ns:xmpp-sasl"};
			SaslResultElements = new String[]{"success", "failure"};
			SaslResultNamespaces = new String[]{"urn:ietf:params:xml:ns:xmpp-sasl", "urn:ietf:params:xml:ns:xmpp-sasl"};
			NtlmElements = new String[]{"success", "challenge", "failure"};
			NtlmNamespaces = new String[]{"urn:ietf:params:xml:ns:xmpp-sasl", "urn:ietf:params:xml:ns:xmpp-sasl", "urn:ietf:params:xml:ns:xmpp-sasl"};
			GssapiElements = new String[]{"success", "challenge", "failure"};
			GssapiNamespaces = new String[]{"urn:ietf:params:xml:ns:xmpp-sasl", "urn:ietf:params:xml:ns:xmpp-sasl", "urn:ietf:params:xml:ns:xmpp-sasl"};
			StreamErrorElements = new String[]{"stream:error"};
			StreamErrorNamespaces = new String[]{"http://etherx.jabber.org/streams"};
			PresenceShowValues = new String[]{"offline", "chat", "away", "xa", "dnd"};
			PresenceStatusTexts = new String[]{"Offline.", "Available for Chat.", "Away.", "Extended Away.", "Do Not Disturb."};
			// This order is the preference order Authenticate uses until an AuthMethods list is
			// set.
			AllAuthMethods = new String[]{"SASL/DIGEST-MD5", "AuthIQ/Digest", "SASL/PLAIN", "AuthIQ/Plaintext", "SASL/NTLM", "SASL/GSSAPI", "SASL/X-FACEBOOK-PLATFORM", "SASL/X-MESSENGER-OAUTH2", "SASL/EXTERNAL"};
			RosterSubscriptionNames = new String[]{"none", "to", "from", "both", "remove"};
			MessageTypeNames = new String[]{"normal", "chat", "groupchat", "headline", "error"};
		}
	} // End Class
} // End Namespace

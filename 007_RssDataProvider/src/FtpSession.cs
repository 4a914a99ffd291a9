/*
 * Drives an FTP/FTPS client session. Public setters and the Kd setting dispatcher store options in
 * fields, and each operation goes through DoCommand, which refuses overlapping work, connects on
 * demand, sends the control commands and waits on the dataInterface object for any data transfer.
 * SendCommand writes a command line, and HandleResponse reads replies until a final code, turning
 * 4xx/5xx and unknown replies into FtpException2 unless the code is listed as ignorable.
 * OpenDataConnection negotiates passive (PASV/EPSV) or active (PORT/EPRT) data channels, and
 * HandleEntry parses listing lines through MLSx facts, a user pattern, a DirEntryParser or
 * built-in regexes. Events raised on a thread other than X are queued in syncQueue, and the
 * raising thread blocks until the thread equal to X drains them in Kp, with shared state guarded
 * by locking dpk.
 */
using System;
using System.IO;
using System.Net.Sockets;

namespace RssDataProvider
{
internal sealed class FtpSession : FtpClientBase {
	/// <summary>
	/// Passed as the options argument to every ListRegex built in this class.
	/// </summary>
	private const int ListPatternFlags = 5;

	/// <summary>
	/// Action codes handed to DoCommand; activeAction holds the code of the running command, and
	/// any value other than ActionNone makes DoCommand refuse new work except abort and interrupt.
	/// </summary>
	private const int ActionNone = 0;
	private const int ActionInterrupt = 0;
	private const int ActionAbort = 1;
	private const int ActionConnect = 2;
	private const int ActionDisconnect = 3;
	private const int ActionDownload = 4;
	private const int ActionUpload = 5;
	private const int ActionDelete = 6;
	private const int ActionRename = 7;
	private const int ActionListNames = 8;
	private const int ActionListDirectory = 9;
	private const int ActionMakeDirectory = 10;
	private const int ActionRemoveDirectory = 11;
	private const int ActionAppend = 12;
	private const int ActionStoreUnique = 13;
	private const int ActionTypeAscii = 14;
	private const int ActionTypeBinary = 15;
	private const int ActionChangeDirectory = 16;
	private const int ActionCustom = 17;
	private const int ActionSize = 18;
	private const int ActionModTime = 19;
	private const int ActionModeZ = 20;
	private const int ActionModeS = 21;
	private const int ActionModeZLevel = 22;
	private const int ActionReset = 24;

	/// <summary>
	/// Values of transferType: 1 is sent as TYPE A and 2 as TYPE I; the reset value 0 makes a
	/// connect send no TYPE command at all.
	/// </summary>
	private const int TransferTypeAscii = 1;
	private const int TransferTypeBinary = 2;

	/// <summary>
	/// SSL start modes compared with GetSslStartMode(); StartConnect treats automatic mode on
	/// remote port 21 as explicit, and on other ports starts TLS at once.
	/// </summary>
	private const int SslAutomatic = 0;
	private const int SslImplicit = 1;
	private const int SslExplicit = 2;
	private const int SslNone = 3;

	/// <summary>
	/// Data modes passed to dataInterface.r; HandleEntry also receives 4 and 6 to choose bare name
	/// lines or machine-readable fact lines, and any other mode falls through to the pattern and
	/// regex parsers.
	/// </summary>
	private const int DataModeNone = 0;
	private const int DataModeReceive = 1;
	private const int DataModeSend = 2;
	private const int DataModeReceiveToStream = 3;
	private const int DataModeNameList = 4;
	private const int DataModeList = 5;
	private const int DataModeMachineList = 6;

	/// <summary>
	/// When true, the connect step sends CCC after login and PROT and then stops TLS on the control
	/// connection.
	/// </summary>
	private bool useClearControlChannel = false;
	/// <summary>
	/// When true, data channels run without SSL, and connect sends PROT C instead of PROT P.
	/// </summary>
	private bool useClearDataChannel = false;
	/// <summary>
	/// When true, explicit mode sends AUTH SSL instead of AUTH TLS and leaves login, HOST handling
	/// and PROT to the later connect step.
	/// </summary>
	private bool sslRequested = false;
	/// <summary>
	/// Consulted only at connect: with implicit SSL, or with automatic SSL on a port other than 21,
	/// it adds PBSZ 0 and PROT P after login.
	/// </summary>
	private bool useProtWhenImplicit = true;
	/// <summary>
	/// When true and dro equals 3, a disconnect stops TLS after QUIT and before the connection is
	/// dropped.
	/// </summary>
	private bool stopSslBeforeDisconnect = false;
	private bool disconnectWhenSslComplete = false;
	private bool reuseSslSession = true;
	private bool reusePiSslSession = true;
	private String customCommand = "";
	private DataInterface dataInterface = null;
	/// <summary>
	/// Code of the command DoCommand is executing; the final cleanup of DoCommand resets it to
	/// ActionNone, and an abort polls it while waiting for the command to finish.
	/// </summary>
	private int activeAction = 0;
	internal int transferType = 0;
	/// <summary>
	/// Kept as text and parsed as a long in each DoCommand; any value other than "0" or empty also
	/// sends REST with this text before RETR, STOR, APPE or STOU.
	/// </summary>
	private String startOffset = "0";
	/// <summary>
	/// Case-insensitive prefixes; HandleEntry drops listing lines that start with any of them.
	/// </summary>
	private String[] ignoreEntries = new String[0];
	/// <summary>
	/// Three-digit reply codes that HandleResponse accepts without throwing; DoCommand empties the
	/// list when each command ends, so a value set through IgnorableErrors covers only the next
	/// command.
	/// </summary>
	private String[] ignorableErrors = new String[0];
	private bool multilineBanner = false;
	private bool usePassiveMode = false;
	private String user = "";
	private String proxyUser = "";
	private String proxyPassword = "";
	private int proxyType = 0;
	private String password = "";
	private String account = "";
	/// <summary>
	/// Set by SendLogin; the connect step clears it first and logs in itself when StartConnect did
	/// not, for example after AUTH SSL or without SSL.
	/// </summary>
	private bool loggedIn = false;
	private String currentDirectory = "";
	private String remoteFile = "";
	private String renameTarget = "";
	/// <summary>
	/// Passed as acceptPreliminary for a custom command, so a 1xx reply ends the wait.
	/// </summary>
	private bool singleLineResponse = false;
	/// <summary>
	/// Set true once HandleResponse has consumed the reply to the last command and false when a new
	/// command is written; DoCommand reads a trailing reply only while it is false.
	/// </summary>
	private bool awaitingReply = false;
	/// <summary>
	/// Checked only for downloads: false refuses to replace an existing local file unless
	/// AppendToLocalFile is on.
	/// </summary>
	private bool overwrite = true;
	private bool appendToLocalFile = false;
	/// <summary>
	/// Selects EPSV instead of PASV; OpenDataConnection forces both this and EPRT on for IPv6.
	/// </summary>
	private bool useEpsv = false;
	private bool useEprt = false;
	/// <summary>
	/// With BlockConnectOnPASV, OpenDataConnection waits for the passive data connection before it
	/// returns.
	/// </summary>
	private bool blockConnectOnPasv = false;
	private bool useRemoteHostForPassive = false;
	/// <summary>
	/// Default true; makes FixPassiveIp choose the data host for PASV replies, and it takes
	/// precedence over useRemoteHostForPassive.
	/// </summary>
	private bool autoSelectDataIp = true;
	/// <summary>
	/// Fixed PORT/EPRT argument text; when empty, OpenDataConnection builds the argument from the
	/// data interface.
	/// </summary>
	private String activeModeAddress = "";
	/// <summary>
	/// -1 keeps every listing entry; a positive value caps entryList, and 0 or any other negative
	/// value stores none while DirEntry events still fire.
	/// </summary>
	private int maxDirEntries = -1;
	private String fileTimeFormat = "M/d/yyyy hh:mm:ss tt";
	/// <summary>
	/// Host used in built PORT/EPRT text in place of the value from dataInterface.KS().
	/// </summary>
	private String activeModeIp = "";
	private DirEntryParser dirEntryParser = null;
	private ListRegex dirEntryPatternParser = null;
	private String dirEntryPattern = "";
	/// <summary>
	/// Regex group numbers taken from DirEntryPattern; -1 leaves that field at its default in
	/// HandleEntry.
	/// </summary>
	private int sizeField = -1;
	private int dateField = -1;
	private int nameField = -1;
	private int typeField = -1;
	private String typeValue = "";
	/// <summary>
	/// Built-in listing formats tried last by HandleEntry, in this order: the first yields type
	/// letter, size, date and name as groups 1 to 4, the second yields date, size-or-&lt;DIR&gt;
	/// and name, and the third yields size, date and name.
	/// </summary>
	private ListRegex unixListRegex = new ListRegex("([dl\\-])(?:(?:[r\\-][w\\-][x\\-]){3})\\s+\\d*\\s+(?:\\S+\\s+){0,2}\\S+\\s+(\\d+)\\s+((?:(?:[ \\d]\\d\\s+[A-Z\\u00C0-\\u00ff][a-z\\u00C0-\\u00ff][a-z\\u00C0-\\u00ff])|(?:[A-Z\\u00C0-\\u00ff][a-z\\u00C0-\\u00ff][a-z\\u00C0-\\u00ff]\\s+[ \\d]\\d)|(?:\\d?\\d\\w\\s+[ \\d]\\d\\w))\\s+(?:(?:\\d\\d\\d\\d\\w?)|(?:\\d{1,2}:\\d\\d(?:\\s+(?:AM|PM))?)))\\s+(.*)", ListPatternFlags);
	private ListRegex dosListRegex = new ListRegex("(\\d\\d-\\d\\d-\\d\\d(?:\\d\\d)?\\s+\\d\\d:\\d\\d(?:AM|PM)?)\\s+(<DIR>|\\d+)\\s+(.*)", ListPatternFlags);
	private ListRegex otherListRegex = new ListRegex("[I-][AC-][R-][T-][E-][M-][U-][N-][P-]-(?:TCP|FTP)\\s+[A]\\s+[^\\s]+\\s+\\d+\\s+(\\d+)\\s+([A-Z][a-z][a-z]\\s?\\d\\d\\s+\\d\\d:\\d\\d)\\s+(.*)", ListPatternFlags);
	private FtpEventSink eventSink = null;
	/// <summary>
	/// Holds events raised off the X thread until Kp drains them; Reset recreates it.
	/// </summary>
	private SyncEventQueue syncQueue = null;
	private bool synchronizeEvents = true;
	/// <summary>
	/// Entries collected from listings; cleared before each listing and after each directory
	/// change.
	/// </summary>
	private EntryList entryList = new EntryList();
	private bool calculatePercentDone = true;
	private bool preserveFileTime = false;
	private bool useModeZ = false;
	/// <summary>
	/// Level sent with OPTS MODE Z LEVEL on connect when Mode Z is on, and whenever SetModeZLevel
	/// runs while connected.
	/// </summary>
	private int modeZLevel = 7;
	private bool useMlsd = false;
	private bool useMlst = false;
	/// <summary>
	/// When true, listing lines beginning with "total" in any case are skipped.
	/// </summary>
	private bool checkTotalEntry = true;
	/// <summary>
	/// Lines between the first and the closing line of the last multi-line reply, each ending in
	/// CRLF; it is cleared only when a new multi-line reply starts, and MLST reads its fact line
	/// from here.
	/// </summary>
	private String multilineResponse = "";
	private String virtualHostName = "";
	/// <summary>
	/// Passed to dataInterface.gy before each data connection.
	/// </summary>
	private int localPort = 0;
	/// <summary>
	/// KI runs before Reset, so an FtpEventSink client is captured first; Reset then builds the
	/// sync queue and data interface that every later call uses.
	/// </summary>
	public FtpSession(object client, object owner) : base(client, owner)
	{
		KI(client);
		Reset();
	} // constructor
	
	/// <summary>
	/// Keeps the client as the event sink when it implements FtpEventSink, so each Fire method can
	/// forward to it; any other client leaves the previous sink in place and is only handed to the
	/// base.
	/// </summary>
	public override void KI(object client)
	{
		if (client is FtpEventSink)
			eventSink = (FtpEventSink)client;
		base.KI(client);
	} // method setClient    
  
	/// <summary>
	/// Returns the session to its defaults. The old data interface is closed with force before a
	/// new one is made, the remote port goes back to 21, and InitVariables clears the remaining
	/// options. SetServer("") runs last; ParseUrl rejects the empty string, so the remote host ends
	/// up empty. Through Kq this path is refused while connected.
	/// </summary>
	private void Reset()
	{
		syncQueue = new SyncEventQueue(this, dpk);
		if (dataInterface != null)
		{
			dataInterface.KC(true);
			dataInterface = null;
		}
		dataInterface = new DataInterface(this, dpk);
		SetRemotePort(21);
		Li(FtpSettings.dpg);
		SetKeepAlive(true);
		activeAction = ActionNone;
		transferType = 0;
		usePassiveMode = false;
		overwrite = true;
		sslRequested = false;
		useProtWhenImplicit = true;
		useEpsv = useEprt = false;
		blockConnectOnPasv = false;
		autoSelectDataIp = true;
		useRemoteHostForPassive = false;
		loggedIn = false;
		singleLineResponse = false;
		InitVariables();
		SetServer("");
	} // method _reset

	/// <summary>
	/// Disposes the data interface first, then closes the base connection with the given force
	/// flag.
	/// </summary>
	public override void KC(bool force)
	{
		if (dataInterface != null)
			dataInterface.Dispose();
		base.KC(force);
	} // method close

	/// <summary>
	/// Returns "" for null or empty input; otherwise the value goes through UrlEncoder's Decode and
	/// the resulting text is returned. ParseUrl runs every URL part through it before storing.
	/// </summary>
	private String Encode(String value)
	{
		if (StringUtil.IsNullOrEmpty(value))
			return "";
		UrlEncoder encoder = new UrlEncoder();
		encoder.SetText(value);
		encoder.Decode();
		return encoder.GetText();
	} // method _getLocEncoding

	private bool ParseUrl(String url)
	{
		bool useSsl = false;
		bool isIpv6 = false;
		String userName = "";
		String userPassword = "";
		String host = "";
		int port = 21;
		String directory = "";
		String fileName = "";
		String typeCode = "";
		int index = 0;
		int bracketIndex = 0;
		
		try
		{
			url = url.Trim();
			if (url.StartsWith("ftp://"))
			{
				url = StringUtil.Substring(url, "ftp://".Length);
				port = 21;
			}
			else if (url.StartsWith("ftps://"))
			{
				url = StringUtil.Substring(url, "ftps://".Length);
				useSsl = true;
				port = 990;
			}
			else
			{
				return false;
			}

			// Credentials run up to the first "@": user:pass gives both, a bare user gives an
			// empty password, and a password containing ":" makes the URL invalid.
			if (url.Contains("@"))
			{
				index = url.IndexOf("@");
				String credentials = StringUtil.Substring(url, 0, index);
				url = StringUtil.Substring(url, index + 1).Trim();
				String[] credentialParts = StringUtil.Split(credentials, ":");
				if (credentialParts.Length != 2 && credentialParts.Length != 1)
				{
					return false;
				}
				userName = credentialParts[0];
				userPassword = credentialParts.Length > 1 ? credentialParts[1] : "";
			}

			// A host (and port) without a path names the root folder.
			if (!url.Contains("/"))
				url += "/";

			// hostPart is everything before the first "/", and url keeps the path with its leading
			// slash.
			if (url.Contains("/"))
			{
				index = url.IndexOf("/");
				String hostPart = StringUtil.Substring(url, 0, index);
				url = StringUtil.Substring(url, index);

				// A port is taken only from a ":" that comes after the last "]", so colons inside
				// a bracketed IPv6 literal stay in the host; host:2121 gives port 2121, while a
				// bracketed literal with no suffix keeps the scheme default. A non-numeric port
				// throws and the parse returns false.
				index = hostPart.LastIndexOf(":");
				bracketIndex = hostPart.LastIndexOf("]");
				if ((index > 0) && (index > bracketIndex))
				{
					String portText = StringUtil.Substring(hostPart, index + 1);
					hostPart = StringUtil.Substring(hostPart, 0, index);
					port = int.Parse(portText);
				}
				
				hostPart = hostPart.Trim();
				// Brackets are stripped, and IPv6 is switched on, only when the host is fully
				// enclosed in [ and ].
				if (hostPart.StartsWith("[") && hostPart.EndsWith("]"))
				{
					host = StringUtil.Substring(hostPart, 1, hostPart.Length - 1);
					isIpv6 = true;
				}
				else
				{
					host = hostPart;
				}
			}

			// A trailing ";type=X" is split off the path. Whitespace around "type" and "=" is
			// allowed, anything after "+" is dropped and the code is lower-cased, so ";type=I"
			// yields "i".
			if (url.Contains(";"))
			{
				index = url.LastIndexOf(";");
				typeCode = StringUtil.Substring(url, index + 1).Trim();
				url = StringUtil.Substring(url, 0, index).Trim();

				if (typeCode.StartsWith("type"))
				{
					typeCode = StringUtil.Substring(typeCode, 4).Trim();
				}
				else
				{
					return false;
				}
				if (typeCode.StartsWith("="))
				{
					typeCode = StringUtil.Substring(typeCode, 1).Trim();
				}
				else
				{
					return false;
				}
				index = typeCode.IndexOf("+");
				if (index >= 0)
				{
					typeCode = StringUtil.Substring(typeCode, 0, index);
				}
				typeCode = typeCode.ToLower();
			}

			// The path splits at its last "/": "/pub/a.txt" gives directory "/pub" and file
			// "a.txt", "/a.txt" gives "/" and "a.txt", and a bare "/" gives "/" and an empty file
			// name.
			index = url.LastIndexOf("/");
			if (index == 0)
			{
				directory = "/";
				fileName = StringUtil.Substring(url, 1);
			}
			else
			{
				directory = StringUtil.Substring(url, 0, index);
				fileName = StringUtil.Substring(url, index + 1);
			}
		}
		catch (System.Exception)
		{
			return false;
		}

		// Setter order matters: SetDirectory throws while a command is active and, when already
		// connected, sends CWD at once.
		SetUseIpv6(isIpv6);
		SetUseSsl(useSsl);
		SetUser(Encode(userName));
		SetPassword(Encode(userPassword));
		SetRemoteHost(Encode(host));
		SetRemotePort(port);
		SetDirectory(Encode(directory));
		SetRemoteFile(Encode(fileName));
		
		// Only type i changes the transfer type, to binary; any other code, or none, leaves the
		// current setting.
		if (typeCode.Equals("i"))
            SetTransferType(TransferTypeBinary);

		return true;
	} // method setURL

	public void SetServer(String url)
	{
		SetRemoteHost(url);
		ParseUrl(url);
	} // method setURL

	/// <summary>
	/// Enabling the clear channel also sets GracefullyShutDownSSL=true through o; disabling leaves
	/// that setting untouched.
	/// </summary>
	public void SetClearChannel(bool value)
	{
		useClearControlChannel = value;
		if (value)
		{
			o("GracefullyShutDownSSL=true");
		}
	} // method setClearChannel
  
	public bool GetClearChannel()
	{
		return useClearControlChannel;
	} // method getClearChannel()

	public void SetClearDataChannel(bool value)
	{
		useClearDataChannel = value;
	} // method setClearDataChannel
	
	public bool GetClearDataChannel()
	{
		return useClearDataChannel;
	} // method getClearDataChannel()

	public void SetImplicit(bool value)
	{
		sslRequested = value;
	} // method setImplicit

	public bool GetImplicit()
	{
		return sslRequested;
	} // method getImplicit()

	public bool GetDisconnectWhenSslComplete()
	{
		return disconnectWhenSslComplete;
	} // method getDisconnectSSLOnDIComplete
	
	public void SetDisconnectWhenSslComplete(bool value)
	{
		disconnectWhenSslComplete = value;
	} // method setDisconnectSSLOnDIComplete
	
	public bool GetReuseSslSession()
	{
		return reuseSslSession;
	} // method getReuseDataSSLSession()

	public void SetReuseSslSession(bool value)
	{
		reuseSslSession = value;
	} // method setReuseDataSSLSession

	public bool GetReusePiSslSession()
	{
		return reusePiSslSession;
	} // method getReusePISSLSessionInDI()

	public void SetReusePiSslSession(bool value)
	{
		reusePiSslSession = value;
	} // method setReusePISSLSessionInDI

	/// <summary>
	/// Goes through DoCommand, so the reset is refused while a command runs or while the session is
	/// connected.
	/// </summary>
	public override void Kq()
	{
		DoCommand(ActionReset);
	} // method resetMe()

	/// <summary>
	/// The delete action sends DELE with remoteFile, so the name is stored first; later operations
	/// also see this name.
	/// </summary>
	public void Delete(String fileName)
	{
		SetRemoteFile(fileName);
		DoCommand(ActionDelete);
	} // method delete

	public void Download()
	{
		DoCommand(ActionDownload);
	} // method get

	/// <summary>
	/// Same as KB: an interrupt request through DoCommand, which acts only when a command is
	/// running.
	/// </summary>
	public override void KC()
	{
	  KB();
	} // method interrupt()

	public void ListNames()
	{
		DoCommand(ActionListNames);
	} // method list

	public void ListDirectory()
	{
		DoCommand(ActionListDirectory);
	} // method listDirectory

	/// <summary>
	/// Reuses remoteFile to carry the directory name that the action sends with RMD.
	/// </summary>
	public void RemoveDirectory(String directory)
	{
		SetRemoteFile(directory);
		DoCommand(ActionRemoveDirectory);
	} // method removeDir

	public void Upload()
	{
		DoCommand(ActionUpload);
	} // method put

	/// <summary>
	/// A non-null stream clears dsm, so DoCommand builds no LocalFileInfo and a download writes to
	/// the stream returned by A instead of to a file.
	/// </summary>
	public void SetDownloadStream(IStreamBase stream)
	{
		k(stream);
		if (stream != null)
		{
			dsm = "";
		}
	}
	
	/// <summary>
	/// A non-null stream clears dsm, so the upload branch of DoCommand uses dsl instead of opening
	/// a local file, and it closes that stream afterwards only when H is true.
	/// </summary>
	public void SetUploadStream(IStreamBase stream)
	{
		E(stream);
		if (stream != null)
		{
			dsm = "";
		}
	}
	
	/// <summary>
	/// Handles named settings. For a query, each branch returns the current value as text;
	/// otherwise it parses and stores the new value and returns "". Unmatched names go to the base.
	/// Some settings accept two names, and the port range, linger, line length, real-time upload
	/// and transfer rate entries are forwarded to the data interface rather than stored here.
	/// </summary>
	protected internal override string Kd(SettingsReader setting)
	{
		if (setting.Matches("BlockConnectOnPASV") || setting.Matches("ConnectDIFirst"))
		{
			if (setting.IsQuery())
			{
				return ""+GetBlockConnectOnPasv();
			}
			SetBlockConnectOnPasv(setting.GetBool());
		}
		else if (setting.Matches("MultilineBanner"))
		{
			if (setting.IsQuery())
			{
				return ""+multilineBanner;
			}
			multilineBanner = setting.GetBool();
		}
		else if (setting.Matches("FTPProxyType"))
		{
			if (setting.IsQuery())
			{
				return ""+proxyType;
			}
			proxyType = setting.GetInt();
		}
		else if (setting.Matches("FTPProxyUser"))
		{
			if (setting.IsQuery())
			{
				return proxyUser;
			}
			proxyUser = setting.GetValue();
		}
		else if (setting.Matches("FTPProxyPassword"))
		{
			if (setting.IsQuery())
			{
				return proxyPassword;
			}
			proxyPassword = setting.GetValue();
		}
		else if (setting.Matches("PortRange"))
		{
			if (setting.IsQuery())
			{
				return dataInterface.s() ?? "";
			}
			dataInterface.Q(setting.GetValue());
		}
		else if (setting.Matches("PortRangeLastPort"))
		{
			if (setting.IsQuery())
			{
				return ""+dataInterface.M();
			}
			dataInterface.E(setting.GetInt());
		}
		else if (setting.Matches("UseRemoteHostAddressForPassive"))
		{
			if (setting.IsQuery())
			{
				return ""+useRemoteHostForPassive;
			}
			useRemoteHostForPassive = setting.GetBool();
		}
		else if (setting.Matches("ActiveModePORTAddress"))
		{
			if (setting.IsQuery())
			{
				return activeModeAddress != null ? activeModeAddress : "";
			}
			// Stored untrimmed; a non-empty value replaces the address OpenDataConnection would
			// build for PORT or EPRT.
			activeModeAddress = setting.GetUntrimmedValue();
		}
		else if (setting.Matches("MaxDirEntries"))
		{
			if (setting.IsQuery())
			{
				return ""+maxDirEntries;
			}
			maxDirEntries = setting.GetInt();
		}
		else if (setting.Matches("UseClearChannel") || setting.Matches("UseClearCommandChannel"))
		{
			if (setting.IsQuery())
			{
				return ""+GetClearChannel();
			}
			SetClearChannel(setting.GetBool());
		}
		else if (setting.Matches("UseClearDataChannel"))
		{
			if (setting.IsQuery())
			{
				return ""+GetClearDataChannel();
			}
			SetClearDataChannel(setting.GetBool());
		}
		else if (setting.Matches("IgnorableErrors"))
		{
			if (setting.IsQuery())
			{
				return StringUtil.Join(ignorableErrors, ",");
			}
			// Comma-separated reply codes; the list is emptied again when the next command
			// finishes.
			ignorableErrors = StringUtil.Split(setting.GetUntrimmedValue(), ",");
		}
		else if (setting.Matches("IgnoreDISSLHandshakeErrors"))
		{
			if (setting.IsQuery())
			{
				return ""+false;
			}
		}
		else if (setting.Matches("StopSSLBeforeDisconnecting"))
		{
			if (setting.IsQuery())
			{
				return ""+stopSslBeforeDisconnect;
			}
			stopSslBeforeDisconnect = setting.GetBool();
		}
		else if (setting.Matches(""))
		{
			if (setting.IsQuery())
			{
				return ""+GetImplicit();
			}
			SetImplicit(setting.GetBool());
		}
		else if (setting.Matches("DisconnectDIWhenSSLComplete"))
		{
			if (setting.IsQuery())
			{
				return ""+GetDisconnectWhenSslComplete();
			}
			SetDisconnectWhenSslComplete(setting.GetBool());
		}
		else if (setting.Matches("ReuseSSLSessionInDI"))
		{
			if (setting.IsQuery())
			{
				return ""+GetReuseSslSession();
			}
			SetReuseSslSession(setting.GetBool());
		}
		else if (setting.Matches("ReusePISSLSessionInDI"))
		{
			if (setting.IsQuery())
			{
				return ""+GetReusePiSslSession();
			}
			SetReusePiSslSession(setting.GetBool());
		}
		else if (setting.Matches("UseProtWhenImplicit"))
		{
			if (setting.IsQuery())
			{
				return ""+useProtWhenImplicit;
			}
			useProtWhenImplicit = setting.GetBool();
		}
		else if (setting.Matches("UseEPSV"))
		{
			if (setting.IsQuery())
			{
				return ""+useEpsv;
			}
			useEpsv = setting.GetBool();
		}
		else if (setting.Matches("UseEPRT"))
		{
			if (setting.IsQuery())
			{
				return ""+useEprt;
			}
			useEprt = setting.GetBool();
		}
		else if (setting.Matches("SingleLineCommandResponse"))
		{
			if (setting.IsQuery())
			{
				return ""+singleLineResponse;
			}
			singleLineResponse = setting.GetBool();
		}
		else if (setting.Matches("DirEntryFormat"))
		{
			if (setting.IsQuery())
			{
				return dirEntryParser != null ? dirEntryParser.GetFormat() : "";
			}
			// A new DirEntryParser replaces any previous one; HandleEntry uses it only when no
			// DirEntryPattern match was found.
			dirEntryParser = new DirEntryParser(setting.GetUntrimmedValue());
		}
		else if (setting.Matches("DirEntryPattern"))
		{
			if (setting.IsQuery())
			{
				return GetDirEntryPattern();
			}
			SetDirEntryPattern(setting.GetUntrimmedValue());
		}
		else if (setting.Matches("IgnoreEntries"))
		{
			if (setting.IsQuery())
			{
				return StringUtil.Join(ignoreEntries, ",");
			}
			ignoreEntries = StringUtil.Split(setting.GetUntrimmedValue(), ",", true, false);
		}
		else if (setting.Matches("CheckTotalEntry"))
		{
			if (setting.IsQuery())
			{
				return checkTotalEntry ? "True" : "False";
			}
			checkTotalEntry = setting.GetBool();
		}
		else if (setting.Matches("SynchronizeDIEvents"))
		{
			if (setting.IsQuery())
			{
				return ""+synchronizeEvents;
			}
			synchronizeEvents = setting.GetBool();
		}
		else if (setting.Matches("CalculatePercentDone"))
		{
			if (setting.IsQuery())
			{
				return ""+GetCalculatePercentDone();
			}
			SetCalculatePercentDone(setting.GetBool());
		}
		else if (setting.Matches("PreserveFileTime"))
		{
			if (setting.IsQuery())
			{
				return ""+GetPreserveFileTime();
			}
			SetPreserveFileTime(setting.GetBool());
		}
		else if (setting.Matches("FileTimeFormat"))
		{
			if (setting.IsQuery())
			{
				return fileTimeFormat;
			}
			fileTimeFormat = setting.GetUntrimmedValue();
		}
		else if (setting.Matches("UseModeZ"))
		{
			if (setting.IsQuery())
			{
				return ""+GetUseModeZ();
			}
			SetUseModeZ(setting.GetBool());
		}
		else if (setting.Matches("ModeZCompressionLevel"))
		{
			if (setting.IsQuery())
			{
				return ""+GetModeZLevel();
			}
			SetModeZLevel(setting.GetInt());
		}
		else if (setting.Matches("DILinger"))
		{
			if (setting.IsQuery())
			{
				return ""+dataInterface.iJ();
			}
			dataInterface.LK(setting.GetBool());
		}
		else if (setting.Matches("DILingerTime"))
		{
			if (setting.IsQuery())
			{
				return ""+dataInterface.it();
			}
			dataInterface.Lo(setting.GetInt());
		}
		else if (setting.Matches("DIMaxLineLength"))
		{
			if (setting.IsQuery())
			{
				return ""+dataInterface.ip();
			}
			dataInterface.LD(setting.GetInt());
		}
		else if (setting.Matches("RealTimeUpload"))
		{
			if (setting.IsQuery())
			{
				return ""+dataInterface.D();
			}
			dataInterface.x(setting.GetBool());
		}
		else if (setting.Matches("RealTimeUploadAgeLimit"))
		{
			if (setting.IsQuery())
			{
				return ""+dataInterface.c();
			}
			dataInterface.G(setting.GetInt());
		}
		else if (setting.Matches("MaxTransferRate"))
		{
			if (setting.IsQuery())
			{
				return ""+dataInterface.iV();
			}
			dataInterface.La(setting.GetLong());
		}
		else if (setting.Matches("AppendToLocalFile"))
		{
			if (setting.IsQuery())
			{
				return appendToLocalFile ? "True" : "False";
			}
			appendToLocalFile = setting.GetBool();
		}
		else if (setting.Matches("UseMLSD"))
		{
			if (setting.IsQuery())
			{
				return useMlsd ? "True" : "False";
			}
			useMlsd = setting.GetBool();
		}
		else if (setting.Matches("UseMLST"))
		{
			if (setting.IsQuery())
			{
				return useMlst ? "True" : "False";
			}
			useMlst = setting.GetBool();
		}
		else if (setting.Matches("ActiveModeIP"))
		{
			if (setting.IsQuery())
			{
				return activeModeIp != null ? activeModeIp : "";
			}
			activeModeIp = setting.GetUntrimmedValue();
		}
		else if (setting.Matches("DILocalPort"))
		{
			if (setting.IsQuery())
			{
				return ""+localPort;
			}
			localPort = setting.GetInt();
		}
		else if (setting.Matches("VirtualHostName"))
		{
			if (setting.IsQuery())
			{
				return virtualHostName;
			}
			virtualHostName = setting.GetUntrimmedValue();
		}
		else if (setting.Matches("AutoSelectDataIP"))
		{
			if (setting.IsQuery())
			{
				return autoSelectDataIp ? "True" : "False";
			}
			autoSelectDataIp = setting.GetBool();
		}
		else
		{
			return base.Kd(setting);
		}
		return "";
	} // method setProperty

	/// <summary>
	/// P stores the name; when dsm is then non-empty, dsl is cleared, so an upload reads from the
	/// file rather than from a stream set earlier.
	/// </summary>
	public void SetLocalFile(String fileName)
	{
		P(fileName);
		if (dsm.Length != 0)
		{
			dsl = null;
		}
	} // method setLocalFile

	public bool GetCalculatePercentDone()
	{
		return calculatePercentDone;
	} // method getCalculatePercentDone()

	public void SetCalculatePercentDone(bool value)
	{
		calculatePercentDone = value;
	} // method setCalculatePercentDone

	public bool GetPreserveFileTime()
	{
		return preserveFileTime;
	} // method getPreserveFileTime();

	public void SetPreserveFileTime(bool value)
	{
		preserveFileTime = value;
	} // method setPreserveFileTime()

	private bool GetBlockConnectOnPasv()
	{
		return blockConnectOnPasv;
	} // method getBlockConnectOnPASV()

	private void SetBlockConnectOnPasv(bool value)
	{
		blockConnectOnPasv = value;
	} // method setBlockConnectOnPASV()

	/// <summary>
	/// The buffer size goes to the data interface and to the base under one lock on dpk, so no
	/// command sees the two sides mid-change.
	/// </summary>
	public override void KF(int value)
	{
		lock(dpk)
		{
			if (dataInterface != null)
				dataInterface.KF(value);
			base.KF(value);
		}
	}

	/// <summary>
	/// Applies the timeout to the base and then to the data interface under the same lock.
	/// </summary>
	public override void gW(int timeout)
	{
		lock(dpk)
		{
			base.gW(timeout);
			dataInterface.gW(timeout);
		}
	} // method setConnectTimeout

	public override void gm(int timeout)
	{
		lock(dpk)
		{
			base.gm(timeout);
			dataInterface.gm(timeout);
		}
	} // method setTimeout

	/// <summary>
	/// Clears the per-session options and parsers; the listing regexes and entryList are rebuilt,
	/// so no custom state from before survives. Only Reset calls it.
	/// </summary>
	private void InitVariables()
	{
		user = password = account = dsm = currentDirectory = remoteFile = "";
		calculatePercentDone = true;
		preserveFileTime = false;
		useClearControlChannel = false;
		useClearDataChannel = false;
		stopSslBeforeDisconnect = false;
		disconnectWhenSslComplete = false;
		reuseSslSession = true;
		reusePiSslSession = true;
		customCommand = "";
		startOffset = "0";
		ignoreEntries = new String[0];
		ignorableErrors = new String[0];
		multilineBanner = false;
		proxyUser = "";
		proxyPassword = "";
		proxyType = 0;
		renameTarget = "";
		awaitingReply = false;
		appendToLocalFile = false;
		activeModeAddress = "";
		maxDirEntries = -1;
		fileTimeFormat = "M/d/yyyy hh:mm:ss tt";
		activeModeIp = "";
		dirEntryParser = null;
		dirEntryPatternParser = null;
		dirEntryPattern = "";
		sizeField = -1;
		dateField = -1;
		nameField = -1;
		typeField = -1;
		typeValue = "";
		unixListRegex = new ListRegex("([dl\\-])(?:(?:[r\\-][w\\-][x\\-]){3})\\s+\\d*\\s+(?:\\S+\\s+){0,2}\\S+\\s+(\\d+)\\s+((?:(?:[ \\d]\\d\\s+[A-Z\\u00C0-\\u00ff][a-z\\u00C0-\\u00ff][a-z\\u00C0-\\u00ff])|(?:[A-Z\\u00C0-\\u00ff][a-z\\u00C0-\\u00ff][a-z\\u00C0-\\u00ff]\\s+[ \\d]\\d)|(?:\\d?\\d\\w\\s+[ \\d]\\d\\w))\\s+(?:(?:\\d\\d\\d\\d\\w?)|(?:\\d{1,2}:\\d\\d(?:\\s+(?:AM|PM))?)))\\s+(.*)", ListPatternFlags);
		dosListRegex = new ListRegex("(\\d\\d-\\d\\d-\\d\\d(?:\\d\\d)?\\s+\\d\\d:\\d\\d(?:AM|PM)?)\\s+(<DIR>|\\d+)\\s+(.*)", ListPatternFlags);
		otherListRegex = new ListRegex("[I-][AC-][R-][T-][E-][M-][U-][N-][P-]-(?:TCP|FTP)\\s+[A]\\s+[^\\s]+\\s+\\d+\\s+(\\d+)\\s+([A-Z][a-z][a-z]\\s?\\d\\d\\s+\\d\\d:\\d\\d)\\s+(.*)", ListPatternFlags);
		synchronizeEvents = true;
		entryList = new EntryList();
		useModeZ = false;
		modeZLevel = 7;
		useMlsd = false;
		useMlst = false;
		checkTotalEntry = true;
		multilineResponse = "";
		virtualHostName = "";
		localPort = 0;
	} // method _initVariables

	public void SetOverwrite(bool value)
	{
		overwrite = value;
	} // method setOverwrite

	public String GetDirEntryPattern()
	{
		return dirEntryPattern;
	} // method getDirEntryPattern
	/// <summary>
	/// Pattern text is "name,size,date,type[=value]|regex". For example, "4,2,3,1=d|..." sets
	/// nameField 4, sizeField 2, dateField 3 and typeField 1 with typeValue "d", and compiles the
	/// part after the first "|". A null or empty pattern removes the compiled parser but keeps the
	/// old group numbers, which go unused without it. A missing field or a non-numeric index throws
	/// from int.Parse.
	/// </summary>
	public void SetDirEntryPattern(String pattern)
	{
		if (pattern == null || pattern.Length == 0)
		{
			dirEntryPatternParser = null;
		}
		else
		{
			int separator = pattern.IndexOf("|");
			String[] fields = StringUtil.Split(StringUtil.Substring(pattern, 0, separator), ",", true);
			nameField = int.Parse(fields[0]);
			sizeField = int.Parse(fields[1]);
			dateField = int.Parse(fields[2]);
			String[] typeParts = StringUtil.Split(fields[3], "=", true);
			typeField = int.Parse(typeParts[0]);
			typeValue = "";
			if (typeParts.Length > 1)
			{
				typeValue = typeParts[1];
			}
			dirEntryPatternParser = new ListRegex(StringUtil.Substring(pattern, separator + 1), ListPatternFlags);
		}
		dirEntryPattern = pattern;
	} // method setDirEntryPattern


	/// <summary>
	/// These short forms never treat a 1xx reply as final unless told to, and they always wait for
	/// the reply.
	/// </summary>
	private void IssueCommand(String command)
	{
		SendCommand(command, null, false, true);
	} // method _issueCommand

	private void IssueCommand(String command, String argument)
	{
		SendCommand(command, argument, false, true);
	} // method _issueCommand
	
	private void IssueCommand(String command, String argument, bool acceptPreliminary)
	{
		SendCommand(command, argument, acceptPreliminary, true);
	} // method _issueCommand
	
	/// <summary>
	/// Builds "command argument" and logs it at level 0, with a PASS argument replaced by one "*"
	/// per character. It clears awaitingReply and passes the line with CRLF to base.M; with
	/// waitForReply it then reads the reply, which may throw.
	/// </summary>
	private void SendCommand(String command, String argument, bool acceptPreliminary, bool waitForReply)
	{
		String line = command;
		if (argument != null && argument.Length > 0)
		{
			line += " " + argument;
		}
		String logLine = line;
		if (command.Equals("PASS"))
		{
			logLine = command + " ";
			for (int index = 0; argument != null && index < argument.Length; ++index)
			{
				logLine += "*";
			}
		}
		FireMessageLogged(0, logLine);
		awaitingReply = false;
		base.M(line + "\r" + "\n");
		if (waitForReply)
		{
			HandleResponse(acceptPreliminary);
		}
	} // method _issueCommand

    protected internal override String eA(byte[] buffer, int offset, int length) {
      return l.Decode(buffer, offset, length);
		}

	private void HandleResponse(bool acceptPreliminary)
	{
		HandleResponse(acceptPreliminary, true);
	} // method _handleResponse


	/// <summary>
	/// Reads reply lines until it finds a final reply. A first line with "-" after the code starts
	/// a multi-line reply; later lines are added to multilineResponse until one begins with the
	/// same three digits and a space, for example from "211-Features" through "211 End". The first
	/// digit then decides: 1xx calls dataInterface.E() and ends only with acceptPreliminary,
	/// otherwise another reply is read; 2xx and 3xx finish; 4xx and 5xx record an error; anything
	/// else is an unexpected-reply error.
	/// </summary>
	private void HandleResponse(bool acceptPreliminary, bool throwOnError)
	{
		char[] code = new char[5];
		bool done = false;
		FtpException2 error = null;
		while (true)
		{
			while (true)
			{
				ReadReply();
				FireMessageLogged(1, O);
				// Blank lines are skipped without affecting multi-line tracking.
				if (O.Length == 0)
				{
					continue;
				}
				if (code[0] == '\0')
				{
					if (O.Length > 3 && O[3] == '-')
					{
						code[0] = O[0];
						code[1] = O[1];
						code[2] = O[2];
						code[3] = ' ';
						code[4] = '\0';
						multilineResponse = "";
					}
					else
					{
						break;
					}
				}
				else
				{
					if (code[0] != O[0] || code[1] != O[1] || code[2] != O[2] || (O[3] != 0 && code[3] != O[3]))
					{
						multilineResponse = multilineResponse + O + "\r\n";
					}
					else
					{
						code[0] = '\0';
						break;
					}
				}
			}
				
			switch (O[0])
			{
			case '1':
				// With acceptPreliminary false, for example a 150 before RETR, the loop goes on to
				// read the completion reply such as 226.
				dataInterface.E();
				if (acceptPreliminary)
				{
					done = true;
				}
				break;
			
			case '2':
			case '3':
				done = true;
				break;
			
			case '4':
			case '5':
				// While dataInterface.im() is true it calls ME(), then N(false, false), and sets
				// DataModeNone unless ik() is true, all before the error is recorded.
				while (dataInterface.im())
				{
					dataInterface.ME();
				}
				dataInterface.N(false, false);
				if (dataInterface.ik() == false)
				{
					dataInterface.r(DataModeNone);
				}
				String replyCode = StringUtil.Substring(O, 0, 3);
				// Matching uses the first three characters only, so listing 550 suppresses every
				// 550 reply for this command.
				if (StringUtil.Contains(ignorableErrors, replyCode))
				{
					throwOnError = false;
				}
				if (throwOnError)
				{
					error = new FtpException2(141, "FTP protocol error: " + O);
				}
				done = true;
				break;

			default:
				if (throwOnError)
				{
					error = new FtpException2(141, "Unexpected server response: " + O);
				}
				done = true;
				break;
			}
				
			if (done)
			{
				break;
			}
		}

		// Set before throwing, so DoCommand knows the reply was consumed even when the command
		// failed.
		awaitingReply = true;
		if (throwOnError && error != null)
		{
			throw error;
		}
	} // method _handleResponse


	public void SetUser(String value)
	{
		user = (value != null) ? value : "";
	} // method setUser

	public void SetPassword(String value)
	{
		password = (value != null) ? value : "";
	} // method setPassword

	public void SetAccount(String value)
	{
		account = (value != null) ? value : "";
	} // method setAccount

	/// <summary>
	/// Refused while any command is running. The path is always stored; when connected it is
	/// applied at once with CWD, or with CDUP for "..", and otherwise the connect step applies it
	/// after login.
	/// </summary>
	public void SetDirectory(String directory)
	{
		if (activeAction != ActionNone)
		{
			throw new FtpException2(143, "Busy performing current action.");
		}
		if (directory == null)
		{
			directory = "";
		}
		currentDirectory = directory;
		if (IsConnected())
		{
			DoCommand(ActionChangeDirectory);
		}
	} // method setDirectory

	/// <summary>
	/// When connected, it sends PWD and returns the text between the first two double quotes, so
	/// 257 "/pub" is current gives /pub, and a reply with no quotes yields "". When not connected
	/// it returns the last stored path.
	/// </summary>
	public String GetDirectory()
	{
		if (IsConnected())
		{
			currentDirectory = "";
			IssueCommand("PWD");
			int start = 0;
			while (start < O.Length)
			{
				if (O[start++] == '"')
				{
					break;
				}
			}
			int end = start;
			while (end < O.Length)
			{
				if (O[end] == '"')
				{
					break;
				}
				end++;
			}
			currentDirectory = StringUtil.Substring(O, start, end);
		}
		return currentDirectory;
	} // method getDirectory

	public void SetRemoteFile(String fileName)
	{
		remoteFile = (fileName != null) ? fileName : "";
	} // method setFile

	public String GetRemoteFile()
	{
		return remoteFile;
	} // method getFile

	public void SetPassive(bool value)
	{
		usePassiveMode = value;
	} // method setPassive

	/// <summary>
	/// When connected, the TYPE command is sent first, and a server rejection throws before the
	/// field changes; the stored value is also sent on each connect. Values other than 1 and 2 are
	/// stored without sending a command.
	/// </summary>
	public void SetTransferType(int type)
	{
		if (IsConnected())
		{
			if (type == TransferTypeAscii)
			{
				DoCommand(ActionTypeAscii);
			}
			else if (type == TransferTypeBinary)
			{
				DoCommand(ActionTypeBinary);
			}
		}
		transferType = type;
	} // method setTransferType

	/// <summary>
	/// When connected, sends MODE Z or MODE S before storing the flag, so a rejection leaves the
	/// flag unchanged.
	/// </summary>
	public void SetUseModeZ(bool value)
	{
		if (IsConnected())
		{
			DoCommand(value ? ActionModeZ : ActionModeS);
		}
		useModeZ = value;
	} // method setUseModeZ

	public bool GetUseModeZ()
	{
		return useModeZ;
	} // method getUseModeZ

	/// <summary>
	/// The level is stored before the command because the action reads modeZLevel to build OPTS
	/// MODE Z LEVEL.
	/// </summary>
	public void SetModeZLevel(int level)
	{
		modeZLevel = level;
		if (IsConnected())
		{
			DoCommand(ActionModeZLevel);
		}
	} // method setModeZCompressionLevel

	public int GetModeZLevel()
	{
		return modeZLevel;
	} // method getModeZCompressionLevel

	/// <summary>
	/// Does nothing unless c() returns a non-empty string. The port comes from the passed value or,
	/// when an address is given, from the EPRT text (fourth field) or the PORT text (p1*256+p2, so
	/// ...,19,137 gives 5001); a short or unparsable address returns silently. The name passed to
	/// dataInterface.M has "_port_id" inserted before the last dot, so a.log becomes
	/// a_5001_&lt;id&gt;.log; when there is no dot after the first character, the suffix is
	/// appended.
	/// </summary>
	private void GenerateLocalFileName(int port, String address, bool extended)
	{
		if (c().Length > 0)
		{
			if (!StringUtil.IsNullOrEmpty(address))
			{
				if (extended)
				{
					String[] parts = StringUtil.Split(address, "|", true, true);
					if (parts.Length < 4)
					{
						return;
					}
					try
					{
						port = int.Parse(parts[3]);
					}
					catch (System.FormatException)
					{
						return;
					}
				}
				else
				{
					String[] parts = StringUtil.Split(address, ",", true);
					if (parts.Length < 6)
					{
						return;
					}
					try
					{
						for (int index = 0; index < 2; ++index)
						{
							port *= 256;
							port += int.Parse(parts[4 + index]);
						}
					}
					catch (System.FormatException)
					{
						return;
					}
				}
			}

			int dotIndex = c().LastIndexOf(".");
			if (dotIndex > 0)
			{
				dataInterface.M(c().Substring(0, dotIndex) + "_" + port + "_" + UniqueIdGenerator.NewId() + c().Substring(dotIndex));
			}
			else
			{
				dataInterface.M(c() + "_" + port + "_" + UniqueIdGenerator.NewId());
			}
		}
		return;
	} // method _generateLocalFilename

	/// <summary>
	/// Prepares the data interface and negotiates a data channel for the command that follows. The
	/// caller sets the data mode first and sends RETR, STOR, LIST or a similar command after this
	/// returns. Any failure resets the data mode and is rethrown as FtpException2.
	/// </summary>
	private void OpenDataConnection() {
		dataInterface.N(false, false);

		// Loops until dataInterface.iQ() is true, calling DoEvents and Kp(20) between checks.
		while (!dataInterface.iQ()) {
			DoEvents();
			dataInterface.Kp(20);
		}

		dataInterface.ko();

		// A plain data channel is used when the control connection has no SSL or
		// UseClearDataChannel is set; otherwise the data side is set to explicit SSL and receives
		// this session's SSL settings.
		if (GetSslStartMode() == SslNone || useClearDataChannel) {
			dataInterface.YK(SslNone);
		} else {
			dataInterface.YK(SslExplicit);
			dataInterface.YP(kr());
			dataInterface.Kg(Kd());
			dataInterface.Kt(KF());
			dataInterface.Ya(kC());
			dataInterface.KS(this.Kt());
			dataInterface.YD(this);
			dataInterface.o("SSLSecurityFlags=" + o("SSLSecurityFlags"));
			dataInterface.o("SSLAlgorithmList=" + o("SSLAlgorithmList"));

			dataInterface.u(Y());
			dataInterface.h(L());
			dataInterface.P(mk());
			((ISecureConnection)dataInterface).E(mi());
			dataInterface.w(mD());
			dataInterface.i(i());
		}

		dataInterface.Yn(true);
		dataInterface.Q(base.E());

		bool extendedPassive = useEpsv;
		bool extendedPort = useEprt;
		// IPv6 forces EPSV and EPRT, since PASV and PORT texts carry only four address bytes.
		if (GetUseIpv6()) {
			extendedPassive = extendedPort = true;
			dataInterface.b(true);
		}

		if (!StringUtil.IsNullOrEmpty(dpu)) {
			dataInterface.KZ(KS());
		}
		dataInterface.E(useModeZ, modeZLevel);

		dataInterface.gy(localPort);

		dataInterface.KF(GetBufferSize());

		try {
			if (usePassiveMode) { /* Passive = true */
				if (extendedPassive) {
					IssueCommand("EPSV");
				}
				else {
					IssueCommand("PASV");
				}

				// Only a reply starting with "22" (227 for PASV, 229 for EPSV) is parsed; any
				// other reply raises an error event without throwing, and no data connection is
				// made.
				if ((O[0] == '2') && (O[1] == '2')) {
					if (base.X == null) {
						dataInterface.Ys(null);
					}
					else {
						try {
							dataInterface.Ys((ConnectionContext)base.X.Clone());
						} catch (System.Exception) {
						}
					}

					// For PASV, the text between parentheses is used when present, otherwise the
					// text from column 4, trimmed to start and end on a digit; for "227 Entering
					// Passive Mode (h1,h2,h3,h4,19,137)" the span is the six numbers.
					int openIndex = O.IndexOf("(") + 1;
					int closeIndex = O.IndexOf(")", openIndex);
					if (extendedPassive == false) {
						if (openIndex == 0) {
							openIndex = 4;
						}
						if (closeIndex == -1) {
							closeIndex = O.Length;
						}
						while (openIndex < O.Length && !char.IsDigit(O[openIndex])) {
							openIndex++;
						}
						while (closeIndex > openIndex && !char.IsDigit(O[closeIndex - 1])) {
							closeIndex--;
						}
					}

					String address = StringUtil.Substring(O, openIndex, closeIndex);
					int dataPort = 0;
					String dataHost = "";

					// EPSV text such as |||6446| splits into fields where field 3 is the port; a
					// non-empty protocol field makes field 2 the host, otherwise the control host
					// is reused.
					if (extendedPassive) {
						String[] parts = StringUtil.Split(address, "|", true, true);
						if (parts.Length < 4) {
							String message = "FTP protocol error: invalid server response to EPSV command.";
							throw new FtpException2(141, message);
						}
						if (parts[1].Length > 0) {
							dataHost = parts[2];
						}
						else {
							dataHost = GetRemoteHost();
						}

						try {
							dataPort = int.Parse(parts[3]);
						} catch (System.FormatException formatEx) {
							String message = "FTP protocol error: cannot parse port ("
							 + FtpException2.T(formatEx) + ").";
							throw new FtpException2(141, message);
						}
					} else {
						// The port is p1*256+p2, so fields 19 and 137 give 19*256+137 = 5001.
						String[] parts = StringUtil.Split(address, ",", true);
						if (parts.Length < 6) {
							String message = "FTP protocol error: invalid server response to PASV command.";
							throw new FtpException2(141, message);
						}

						try {
							for (int index = 0; index < 2; ++index) {
								dataPort *= 256;
								dataPort += int.Parse(parts[4 + index]);
							}
						} catch (System.FormatException formatEx) {
							String message = "FTP protocol error: cannot parse port ("
							 + FtpException2.T(formatEx) + ").";
							throw new FtpException2(141, message);
						}

						// AutoSelectDataIP is checked before UseRemoteHostAddressForPassive; with
						// it on, a private-range address in the reply is replaced by the control
						// host.
						if (autoSelectDataIp) {
							dataHost = FixPassiveIp(GetRemoteHost(), StringUtil.Join(".", parts, 0, 4));
						}
						else if (useRemoteHostForPassive) {
							dataHost = GetRemoteHost();
						}
						else {
							dataHost = StringUtil.Join(".", parts, 0, 4);
						}
					}

					// When dataInterface.kp() is true and PI session reuse is on, a data host
					// equal to the control's remote address is swapped for the control host name,
					// provided the two differ.
					if (dataInterface.kp() && GetReusePiSslSession()) {
						if (dataHost.Equals(GetRemoteAddress()) && (GetRemoteHost().Equals(GetRemoteAddress()) == false)) {
							dataHost = GetRemoteHost();
						}
					}
					dataInterface.Yb(dataHost);
					dataInterface.YZ(dataPort);

					// In passive mode the port is already known, so no address text is passed.
					GenerateLocalFileName(dataPort, null, false);
					try {
						// If the first attempt throws FtpException2, an error event is raised,
						// KZ("") is applied and the connect is tried once more; a second failure
						// propagates.
						dataInterface.r();
					} catch (FtpException2 connectEx) {
						FireExceptionEvent(connectEx.V(), "Could not open a connection bound to a specific interface, trying INADDR_ANY.");
						dataInterface.KZ("");
						dataInterface.r();
					}

					// With BlockConnectOnPASV the call waits here until dataInterface.ik() is
					// true, before the transfer command is sent.
					if (blockConnectOnPasv) {
						while (dataInterface.ik() == false) {
							DoEvents();
						}
					}
				}
				else {
					FireExceptionEvent(141, "Unexpected server reply.");
				}
			}
			else { /* Nonpassive */
				// Active mode: unless ActiveModePORTAddress is set, the address text is built from
				// dataInterface.KI() as the port and from ActiveModeIP, or else KS(), as the host.
				dataInterface.gv(true);
				String address = activeModeAddress;
				if (address == null || address.Length == 0) {
					int dataPort = dataInterface.KI();
					String dataHost = StringUtil.IsNullOrEmpty(activeModeIp) ? dataInterface.KS() : activeModeIp;
					if (extendedPort) {
						// EPRT text is |proto|host|port| with proto 1, or 2 for IPv6, where a
						// %zone suffix is removed from the host.
						int protocol = 1;
						if (GetUseIpv6()) {
							protocol = 2;
							int zoneIndex = dataHost.IndexOf("%");
							if (zoneIndex > -1) {
								dataHost = StringUtil.Substring(dataHost, 0, zoneIndex);
							}
						}
						address = "|" + protocol + "|" + dataHost + "|" + dataPort + "|";
					} else {
						// PORT text turns the dotted host into commas and appends port/256 and
						// port%256, so port 5001 gives ,19,137 at the end.
						String[] octets = StringUtil.Split(dataHost, ".", true);
						address = StringUtil.Join(",", octets) + "," + dataPort / 256 + "," + dataPort % 256;
					}
				}

				GenerateLocalFileName(0, address, extendedPort);

				if (extendedPort) {
					IssueCommand("EPRT", address);
				} else {
					IssueCommand("PORT", address);
				}
			}
		}
		
		catch (System.Exception ex) {
			dataInterface.r(DataModeNone);
			throw new FtpException2(ex);
		}
	} // method _issuePortOrPassiveCmd

	/// <summary>
	/// After the base wait, even if it throws, events queued by other threads are delivered here
	/// when the caller is the thread equal to X.
	/// </summary>
	internal override void Kp(int timeout)
	{
		try
		{
			base.Kp(timeout);
		}
		finally
		{
	    if (LockHelper.CurrentThread() == ((IConnectionBase)this).X && !syncQueue.IsEmpty()) {
		    syncQueue.FireAll();
			}
		}
	}

	/// <summary>
	/// Called by a thread that queued an event. It wakes waiters on dpk and blocks, rechecking
	/// every 20 ms, until the queue is empty, so the queuing thread does not continue before its
	/// event has been delivered.
	/// </summary>
	private void WaitForEvent()
	{
		lock(dpk)
		{
			LockHelper.PulseAll(dpk);
			while (!syncQueue.IsEmpty())
			{
				LockHelper.Wait(dpk, 20);
			}
			LockHelper.PulseAll(dpk);
		}
	} // method _doEvent

	/// <summary>
	/// Returns the control host when the passive address matches it or lies in 10.x, 172.16 to
	/// 172.31, or 192.168.x; any other address is used as given. Only the first two octets are
	/// examined.
	/// </summary>
	private String FixPassiveIp(String hostAddress, String passiveAddress)
	{
		if (hostAddress.Equals(passiveAddress))
		{
			return hostAddress;
		}

		String[] octets = StringUtil.Split(passiveAddress, ".", true);
		int first = StringUtil.ToInt(octets[0]);
		int second = StringUtil.ToInt(octets[1]);
		
		if (first == 10 || (first == 172 && second > 15 && second < 32) ||
		 (first == 192 && second == 168)) {
			return hostAddress;
		}
		return passiveAddress;
	} // method _fixPASVIP

	internal override void KH()
	{
		drp = 3;
	} // resetConnectStateMachine

	/// <summary>
	/// Opens the control connection through base.P and performs the SSL start and the greeting.
	/// Automatic mode on port 21 becomes explicit: the greeting is read, AUTH TLS (or SSL when
	/// requested) is sent and TLS starts; for TLS, the HOST command, login and, unless the data
	/// channel is clear, PBSZ 0 and PROT P follow right away. Automatic mode on other ports and
	/// implicit mode start TLS before the greeting, and no SSL reads the greeting in clear. HOST is
	/// sent at most once, after the greeting.
	/// </summary>
	private void StartConnect()
	{
		base.P();

		bool greetingRead = false;
		bool hostSent = false;
		int sslStartMode = GetSslStartMode();
		if (sslStartMode == SslAutomatic && GetRemotePort() == 21) {
			sslStartMode = SslExplicit;
		}
		switch (sslStartMode) {
		case SslAutomatic:
			StartTls();
			break;

		case SslExplicit:
			HandleResponse(false);
			greetingRead = true;
			IssueCommand("AUTH", sslRequested ? "SSL" : "TLS");
			StartTls();
			if (sslRequested == false) {
				if (StringUtil.IsNullOrEmpty(virtualHostName) == false) {
					IssueCommand("HOST", virtualHostName);
					hostSent = true;
				}

				SendLogin();
				if (useClearDataChannel == false) {
					IssueCommand("PBSZ 0");
					IssueCommand("PROT P");
				}
			}
			break;
 
		case SslImplicit:
			StartTls();
			break;

		case SslNone:
			break;
		}

		if (greetingRead == false) {
			HandleResponse(false);
		}

		if (hostSent == false && StringUtil.IsNullOrEmpty(virtualHostName) == false) {
			IssueCommand("HOST", virtualHostName);
		}
	} // method _startConnect

	/// <summary>
	/// USER is written without waiting so the first reply line can be examined here. A "220-" line
	/// makes it resend USER with FTPProxyUser or the part of the user name before "@"; a multi-line
	/// reply is read out by HandleResponse; any other reply is treated as consumed. PASS follows
	/// when a password is set or the reply began with 331, proxy type 1 then sends the proxy USER
	/// and PASS, and ACCT goes out when an account is set. loggedIn is set even when no USER was
	/// sent.
	/// </summary>
	private void SendLogin()
	{
		if (user.Length > 0) {
			SendCommand("USER", user, false, false);

			// Empty lines are skipped, and with MultilineBanner so are lines that do not start
			// with a digit.
			do {
				ReadReply();
				LL(false);
				FireMessageLogged(1, O);
			} while (O.Length == 0 || (multilineBanner && !char.IsDigit(O[0])));

			if (O.StartsWith("220-")) {
				String loginUser = proxyUser;
				if (loginUser.Length == 0) {
					int atIndex = user.IndexOf("@");
					if (atIndex > -1) {
						loginUser = StringUtil.Substring(user, 0, atIndex);
					}
					else {
						loginUser = user;
					}
				}

				SendCommand("USER", loginUser, false, true);
			}
			else if (O[3] == '-') {
				HandleResponse(false);
			}
			else {
				awaitingReply = true;
			}
		}

		if (password.Length > 0 || O.StartsWith("331")) {
			IssueCommand("PASS", password);
		}

		if (proxyType == 1 && proxyUser.Length > 0) {
			SendCommand("USER", proxyUser, false, true);
			if (proxyPassword.Length > 0) {
				IssueCommand("PASS", proxyPassword);
			}
		}

		if (account.Length > 0) {
			IssueCommand("ACCT", account);
		}

		loggedIn = true;
	} // method _sendLogin

	/// <summary>
	/// Connecting does nothing when already connected, and SetConnected(true) is called before
	/// StartConnect. Disconnecting passes false to LX and then calls N(false, false) on the data
	/// interface.
	/// </summary>
	public void ConnectOrDisconnect(bool connect) {
    if (connect) {
			if (IsConnected() == false) {
				FireMessageLogged(2, "Connecting to FTP server at " + GetRemoteHost() + ":"
					+ GetRemotePort() + ".");

				SetConnected(true);
				StartConnect();
			}
		} else {
			LX(connect);
			dataInterface.N(false, false);
		}
	} // method connectOrDisconnect

	internal override void KB()
	{
		DoCommand(ActionInterrupt);
	} // method interrupt

	/// <summary>
	/// Runs one session command. Under the lock on dpk it handles abort and interrupt of a running
	/// command, refuses other work while busy, and handles reset. It then connects on demand,
	/// performs the action's command sequence, settles the data interface, closes streams it
	/// opened, preserves file time, reads a trailing reply and clears activeAction, and finally
	/// passes any error to KR. Errors from the action are collected rather than thrown at once, so
	/// the cleanup always runs.
	/// </summary>
	private void DoCommand(int action)
	{
		lock(dpk)
		{
			// Another command is running: only abort and interrupt are accepted, and this call
			// returns after handling them without becoming the active action.
			if (activeAction != ActionNone)
			{
				if (action != ActionAbort && action != ActionInterrupt)
				{
					throw new FtpException2(143, "Busy performing current action.");
				}

				bool isAbort = (action == ActionAbort);
				bool abortSent = false;
				// The byte sequence and ABOR are written without waiting for a reply; if writing
				// fails, an error event is raised and the request falls back to an interrupt.
				if (action == ActionAbort)
				{
					try
					{
						byte[] abortBytes = { 255, 244, 255, 242 };
						Ln(true);
						Lr(abortBytes);
						SendCommand("ABOR", null, false, false);
						abortSent = true;
					}
					catch (FtpException2 abortEx)
					{
						FireExceptionEvent(141, "Failed to send ABOR command: "
						 + FtpException2.T(abortEx));
						action = ActionInterrupt;
					}
				}

				if (action == ActionInterrupt)
				{
					base.KB();
					dataInterface.N(false, false);
				}

				// An abort then waits for the running command to reach its cleanup. The limit is
				// dpm*r when dpm is positive, otherwise 10000 ms, and the wait throws Timeout when
				// the limit passes.
				if (isAbort)
				{
					LockHelper.PulseAll(dpk);
					Stopwatch deadline = (new Stopwatch()).SetFromNow((dpm > 0)
					 ? (dpm * r) : 10000);
					while (activeAction != ActionNone)
					{
						if (deadline.GetRemaining(Stopwatch.NowMillis()) < 0)
						{
							throw new FtpException2(201, "Timeout.");
						}
						LockHelper.Wait(dpk, 20);
					}
				}

				// The ABOR reply is read only after the running command has cleared activeAction.
				if (abortSent) {
					HandleResponse(false);
				}
				return;
			}
			
			// With nothing running, abort and interrupt do nothing.
			if (action == ActionInterrupt || action == ActionAbort)
			{
				return;
			}
	
			if (action == ActionReset)
			{
				if (IsConnected())
				{
					throw new FtpException2(143, "Busy performing current action.");
				}
				Reset();
				return;
			}

			base.a();
		} // lock
		
		// Any action other than connect or disconnect first runs a full connect through a nested
		// DoCommand, which completes and clears activeAction before this action is set.
		if (!IsConnected()) {
			int requested = action;
			switch (requested)
			{
			case ActionConnect:
			case ActionDisconnect:
				break; // continue

			default:
				DoCommand(ActionConnect); // connect CC no matter what, and do command after
				break;
			}
		}

		activeAction = action;
		IStreamBase uploadStream = null;
		IStreamBase downloadStream = null;
		LocalFileInfo localFile = null;
		// A non-empty dsm is opened as a local file; when dsm is empty, the transfer uses the
		// stream fields instead.
		if (dsm.Length > 0)
		{
			localFile = new LocalFileInfo(dsm);
		}
		bool closeStreams = H;
		long startByte = 0L;
		String message;
		try
		{
			// A StartByte that is not a number fails with code 202 before any command is sent.
			if (startOffset != null && startOffset.Length > 0)
			{
				startByte = long.Parse(startOffset);
			}
		}
		catch (System.FormatException formatEx)
		{
			message = "Invalid StartByte: " + FtpException2.T(formatEx);
			throw new FtpException2(202, message);
		}
		dataInterface.V(startByte);

		FtpException2 error = null;
		try
		{
			lock(dpk)
			{
				switch (action)
				{
				case ActionConnect:
				{ // cmdConnectCC()
					// loggedIn is cleared, so login happens here if StartConnect did not do it.
					loggedIn = false;
					ConnectOrDisconnect(true);

					if (loggedIn == false)
					{
						SendLogin();
					}

					// A clear data channel sends PROT C; otherwise PROT P is added only with
					// UseProtWhenImplicit together with implicit SSL, or with automatic SSL on a
					// port other than 21.
					if (useClearDataChannel)
					{
						IssueCommand("PBSZ 0");
						IssueCommand("PROT C");
					}
					else
					{
						if (useProtWhenImplicit && (GetSslStartMode() == SslImplicit ||
						 (GetSslStartMode() == SslAutomatic && GetRemotePort() != 21)))
						{
							IssueCommand("PBSZ 0");
							IssueCommand("PROT P");
						}
					}

					// CCC comes after login and PROT, so those are sent over TLS; TLS is stopped
					// right after the CCC reply.
					if (useClearControlChannel)
					{
						IssueCommand("CCC");
						StopTls();
					}

					if (transferType == TransferTypeAscii)
					{ /* Type A */
						IssueCommand("TYPE", "A");
					}
					else if (transferType == TransferTypeBinary)
					{ /* Type I */
						IssueCommand("TYPE", "I");
					}
		
					if (useModeZ)
					{ /* mode Z */
						IssueCommand("MODE", "Z");
						IssueCommand("OPTS MODE Z LEVEL", "" + modeZLevel);
					}

					// The stored directory is applied after TYPE and MODE, and the cached listing
					// is cleared.
					if (currentDirectory.Length > 0)
					{ /* cwd */
						if (currentDirectory.Equals(".."))
						{
							IssueCommand("CDUP");
						}
						else
						{
							IssueCommand("CWD", currentDirectory);
						}
						entryList.Clear();
					}
					break;
				}
				case ActionChangeDirectory: { // cmdChdir()
					if (currentDirectory.Equals(".."))
					{
						IssueCommand("CDUP");
					}
					else
					{
						IssueCommand("CWD", currentDirectory);
					}
					entryList.Clear();
					break;
				}
				// QUIT errors are passed to KR, and the disconnect still happens in finally; with
				// StopSSLBeforeDisconnecting, TLS is stopped first only when dro equals 3.
				case ActionDisconnect: { // cmdDisconnectCC()
					if (IsConnected())
					{
						try
						{
							IssueCommand("QUIT");
						}
						catch (FtpException2 quitEx)
						{
							if (quitEx.V() == 301)
							{
								FireMessageLogged(2, "Forcing disconnection from FTP server.");
							}

							KR(quitEx);
						}
						finally
						{
							if (stopSslBeforeDisconnect && (dro == 3))
							{
								StopTls();
							}
							ConnectOrDisconnect(false);
						}
					}
					break;
				}		
				case ActionDownload: { // cmdGetFileCC()
					// Download checks: an existing local file needs Overwrite or
					// AppendToLocalFile, a remote file is required, and resuming (StartByte > 0)
					// or appending needs the local file to exist.
					if (overwrite == false && localFile != null && localFile.Exists()
					 && appendToLocalFile == false) {
						throw new FtpException2(148, "LocalFile already exists "
						 + "and Overwrite is False.");
					}
					if (remoteFile == null || remoteFile.Length == 0)
					{
						throw new FtpException2(146, "Please specify a remote " +
						  "file for download.");
					}
					if (localFile != null)
					{
						if ((startByte > 0) && localFile.Exists() == false)
						{
							throw new FtpException2(145, "Local file does not " +
							 "exist and StartByte > 0");
						}
						if (appendToLocalFile && localFile.Exists() == false)
						{
							throw new FtpException2(145, "Local file does not exist " +
							 "and AppendToLocalFile=True");
						}
						// This method opens the local file stream and the cleanup closes it; its
						// second argument is true when resuming or appending. With no local file,
						// the stream from A is used, and closeStreams keeps the value of H.
						downloadStream = new ThrottledStream(new LocalReadStream(localFile, ((startByte > 0) || appendToLocalFile)));
						closeStreams = true;
					}
					else
					{
						downloadStream = A;
					}
					// The percent total comes from SIZE by parsing the text after the
					// four-character reply prefix, so "213 1048576" gives 1048576; an FTP error
					// leaves it at 0.
					dso[1].Total = 0L;
					if (calculatePercentDone) {
				    try {
		        	IssueCommand("SIZE", remoteFile);
		        	dso[1].Total = long.Parse(StringUtil.Substring(O, 4));
						}
						catch (FtpException2)
						{
						}
					}

					// The data mode is set before OpenDataConnection, and the stream is attached
					// after it but before REST and RETR are sent.
					dataInterface.r((downloadStream != null) ? DataModeReceiveToStream : DataModeReceive);
					OpenDataConnection();

					dataInterface.D(downloadStream);

					if (startOffset.Length > 0 && startOffset.Equals("0") == false)
					{
						IssueCommand("REST", startOffset);
					}

					IssueCommand("RETR", remoteFile);

					// Waits until dataInterface.w() is non-zero, calling DoEvents so queued events
					// keep flowing.
					while (dataInterface.w() == 0)
					{
						DoEvents();
					}
					break;
				}
			case ActionUpload:
			case ActionAppend:
			case ActionStoreUnique: { // cmdPutFileCC()
				// STOU may omit the remote name, while STOR and APPE need one; a local file or a
				// dsl stream is required in every case.
				if ((action == ActionUpload || action == ActionAppend)
				 && (remoteFile == null || remoteFile.Length == 0))
				{
					throw new FtpException2(146, "Please specify a remote " +
					 "file for upload.");
				}
				if (localFile == null && dsl == null)
				{
					throw new FtpException2(145, "Please specify a local file " +
					 "for upload.");
				}

				uploadStream = dsl;
				dso[1].Total = 0L;
				// Without a stream, a file stream is opened and owned here, with the file length
				// as the percent total; otherwise the stream's length is used, and an IOException
				// leaves the previous total.
				if (uploadStream == null)
				{
					uploadStream = new ThrottledWriteStream(new FileReadStream(localFile));
					closeStreams = true;
			    if (calculatePercentDone) {
			      dso[0].Total = localFile.GetLength();
					}
				}
				else
				{
			    if (calculatePercentDone) {
  			    try {
  		        dso[0].Total = dsl.GetLength();
		      	}
						catch (System.IO.IOException)
						{
						}
					}
				}

				// The stream is moved to StartByte so the bytes sent line up with the REST offset.
				if (startByte != 0L)
				{
					uploadStream.Seek(startByte);
				}

				dataInterface.r(DataModeSend);
				OpenDataConnection();

				dataInterface.E(uploadStream);

				if (startOffset.Length > 0 && startOffset.Equals("0") == false)
				{
					IssueCommand("REST", startOffset);
				}

				switch (action)
				{
				case ActionUpload:
					IssueCommand("STOR", remoteFile);
					break;
				
				case ActionAppend:
					IssueCommand("APPE", remoteFile);
					break;

				case ActionStoreUnique:
					IssueCommand("STOU", remoteFile);
					break;
				}

				while (dataInterface.w() == 0)
				{
					DoEvents();
				}
				break;
			}
					
			case ActionDelete: { // cmdDeleteCC()
				IssueCommand("DELE", remoteFile);
				break;
			}
			case ActionRename: { // cmdRenameCC()
				IssueCommand("RNFR", remoteFile);
				IssueCommand("RNTO", renameTarget);
				break;
			}
			case ActionListNames: { // cmdListCC()
				entryList.Clear();
				// MLST without MLSD asks for a single entry over the control connection and parses
				// the fact line from the multi-line reply, dropping its leading space and trailing
				// CRLF; otherwise MLSD or NLST is read over a data connection.
				if (useMlst && useMlsd == false)
				{ /* MLST */
					IssueCommand("MLST", remoteFile);
		  		if (multilineResponse.Length > 3 && multilineResponse[0] == ' ') {
		    		HandleEntry(StringUtil.Substring(multilineResponse, 1, multilineResponse.Length - "\r\n".Length), DataModeMachineList);
		  		}
				}
				else
				{
					dataInterface.r((useMlsd) ? DataModeMachineList : DataModeNameList);
					OpenDataConnection();

					IssueCommand((useMlsd) ? "MLSD" : "NLST", remoteFile);
		
					while (dataInterface.w() == 0)
					{
						DoEvents();
					}
				}
				break;
			}
			case ActionListDirectory: { // cmdDirectoryCC()
				entryList.Clear();
				// Same flow as the name list, except that LIST replaces NLST, so each line goes
				// through the full set of listing parsers in HandleEntry.
				if (useMlst && useMlsd == false)
				{ /* MLST */
 					IssueCommand("MLST", remoteFile);
		  			if (multilineResponse.Length > 3 && multilineResponse[0] == ' ') {
		    			HandleEntry(StringUtil.Substring(multilineResponse, 1, multilineResponse.Length - "\r\n".Length), DataModeMachineList);
		  			}
				}
				else
				{
					dataInterface.r((useMlsd) ? DataModeMachineList : DataModeList);
					OpenDataConnection();
		
					IssueCommand((useMlsd) ? "MLSD" : "LIST", remoteFile);
		
					while (dataInterface.w() == 0)
					{
						DoEvents();
					}
				}
				break;
			}
			case ActionMakeDirectory: { // cmdMakeDirCC()
				IssueCommand("MKD", remoteFile);
				break;
			}
			case ActionRemoveDirectory: { // cmdDeleteDirCC()
				IssueCommand("RMD", remoteFile);
				break;
			}
			case ActionTypeAscii: { // cmdChangeToASCII()
				IssueCommand("TYPE", "A");
				transferType = TransferTypeAscii;
				break;
			}
			case ActionTypeBinary: { // cmdChangeToBinary()
				IssueCommand("TYPE", "I");
				transferType = TransferTypeBinary;
				break;
			}
			case ActionSize: { // cmdSize()
				IssueCommand("SIZE", remoteFile);
		  		break;
			}
			case ActionModTime: { // cmdModTime()
				IssueCommand("MDTM", remoteFile);
		  		break;
			}
			case ActionModeZ: { // cmdModeZ()
				IssueCommand("MODE", "Z");
				break;
			}
			case ActionModeS: { // cmdModeS()
				IssueCommand("MODE", "S");
				break;
			}
			case ActionModeZLevel: { // cmdModeZLevel()
				IssueCommand("OPTS MODE Z LEVEL", "" + modeZLevel);
				break;
			}
			case ActionCustom: { // cmdCustomCC()
				// A custom command is sent with SingleLineCommandResponse as acceptPreliminary; an
				// empty command just reads one more reply.
				if (customCommand != null && customCommand.Length > 0)
				{
					IssueCommand(customCommand, null, singleLineResponse);
 				}
				else
				{
					HandleResponse(singleLineResponse);
				}
				break;
			}
			} // switch
			} // lock
		}
			catch (System.IO.IOException ioEx)
			{
				// IO errors become code 303, FTP errors are copied, and anything else is wrapped
				// with code 0.
				message = "Could not open LocalFile: " + FtpException2.T(ioEx);
				error = new FtpException2(303, message);
			}
			catch (FtpException2 ftpEx)
			{
				error = new FtpException2(ftpEx);
			}
			catch (System.Exception otherEx)
			{
				message = "Unknown error: " + FtpException2.T(otherEx);
				error = new FtpException2(otherEx, 0, message);
			}

			// P() is consulted only when the action itself raised no error.
			if (error == null) {
				error = P();
			}

			KR(null);
			
			try
			{
				// Settles the data interface: it waits while im() is true, calls N(false, false)
				// and h(), then waits until w() is non-zero. A failure here is kept only when no
				// earlier error exists.
				lock(dpk) {
					while (dataInterface.im())
					{
						DoEvents();
					}

					dataInterface.N(false, false);
					dataInterface.h();

					while (dataInterface.w() == 0)
					{
						DoEvents();
					}
				} // lock
			}
			catch (System.Exception closeEx)
			{
				if (error == null) {
					error = new FtpException2(closeEx);
				}
			}
			
			finally
			{
				// Streams are closed only when owned (closeStreams), and close errors are ignored.
				if (downloadStream != null && closeStreams)
				{
					try
					{
						downloadStream.Close();
					}
					catch (System.IO.IOException)
					{
					}
					downloadStream = null;
				}

				try
				{
					if (uploadStream != null && closeStreams)
					{
						uploadStream.Close();
					}
					uploadStream = null;
				}
				catch (System.Exception)
				{
				}
			
				try
				{
					// With PreserveFileTime on a download, the MDTM text after the reply prefix is
					// split at ".". The 14-digit part is parsed as yyyyMMddHHmmss, and the digits
					// after the dot are added as milliseconds to the time counted from the Unix
					// epoch; a time part of any other length leaves the local file time unchanged.
					if (action == ActionDownload && localFile != null && preserveFileTime)
					{
						IssueCommand("MDTM", remoteFile);
						
			    String timeText = StringUtil.Substring(O, 4);
			    int dotIndex = timeText.IndexOf(".");
			    int fraction = 0;
			    if (dotIndex > 0) {
			      fraction = int.Parse(StringUtil.Substring(timeText, dotIndex + 1));
			      timeText = StringUtil.Substring(timeText, 0, dotIndex);
			    }
			    if (timeText.Length == 14) {
			      System.DateTime fileTime = System.DateTime.ParseExact(timeText, "yyyyMMddHHmmss", null);
			        
			  	  	long fileTimeMillis = (long)(fileTime.Subtract(new System.DateTime(1970, 1, 1, 0, 0, 0)).TotalMilliseconds + fraction);
				      localFile.SetLastWriteTime(fileTimeMillis);
			    }
					}
		
					// On upload, the local write time goes out with MFMT and a 1xx reply is
					// accepted. Any failure in either direction only raises an error event with
					// code 142.
					if (action == ActionUpload && localFile != null && preserveFileTime)
					{
						long fileTimeMillis = localFile.GetLastWriteTime();
						Stopwatch fileStamp = new Stopwatch(fileTimeMillis);
						String stampText = fileStamp.Format("");
						SendCommand("MFMT", stampText + " " + remoteFile, true, true);
					}
				}
				catch (System.Exception timeEx)
				{
					FireExceptionEvent(142, "Failed to preserve file time. Error: "
					 + FtpException2.T(timeEx));
				}
			}
		
			if (error != null) {
				// A failed download leaves no empty local file behind, and code 301 is reworded as
				// Interrupted while still connected, otherwise as Timeout.
				if (action == ActionDownload && localFile != null && localFile.GetLength() == 0L)
				{
					localFile.Delete();
				}
				if ((error.V() == 301))
				{
					message = IsConnected() ? "Interrupted." : "Timeout.";
			    error = new FtpException2(error, error.V(), message);
				}
			}

			if (error == null) {
				error = P();
			}
			KR(null);
			
			try
			{
				// The final transfer reply is read only when the last command's reply has not yet
				// been consumed, and it throws only when no error was recorded before.
				if (awaitingReply == false && IsConnected())
				{ // Not aborted on a timeout in Nowait mode or Thread Pool Mode
					HandleResponse(false, error == null);
				}
			}
			catch (System.Exception replyEx)
			{
				if (error == null) {
					error = new FtpException2(replyEx);
				}
			}
			
			finally
			{
		    // Always runs: ignorable error codes last for this command only, and activeAction
		    // returns to ActionNone so abort waiters and new commands can proceed.
		    mL();
        ignorableErrors = new String[0];
			  dataInterface.r(DataModeNone);
			  activeAction = ActionNone;
			}

			// A failed connect tears down the half-open control connection before the error goes
			// to KR.
			if (error != null && action == ActionConnect && IsConnected())
			{ // Connect failed
				ConnectOrDisconnect(false);
			}
			KR(error);
			x();
	} // method _doCommand

	public EntryList GetEntryList()
	{
		return entryList;
	} // method getDirListOrArray

	/// <summary>
	/// Turns one listing line into a DirEntry event. Lines that start with an IgnoreEntries prefix,
	/// or with "total" while CheckTotalEntry is on, are dropped. Name lists take the whole line,
	/// and machine lists parse facts; otherwise a DirEntryPattern match, a DirEntryParser, and then
	/// the Unix, DOS and third built-in regexes are tried in turn, and a line matching none still
	/// fires with an empty name. Any exception fires the raw line as the name with size 0.
	/// </summary>
	public void HandleEntry(String line, int mode)
	{
		int index = 0;
		while (index < ignoreEntries.Length) {
			if (line.ToLower().StartsWith(ignoreEntries[index].ToLower())) {
				return;
			}
			index++;
		}
		
		try
		{
			if (line.ToLower().StartsWith("total") && checkTotalEntry) {
				return;
			}
		    			
			String fileName = "";
			String fileTime = "";
			long fileSize = 0;
			bool isDirectory = false;
		    
			ListMatch match = null;
		    			
			if (mode == DataModeNameList) {
				fileName = line; /* the file or directory name */
			} else if (mode == DataModeMachineList) {
				String rest = line;
				int separator = -1;
				// Facts are name=value; pairs read until the rest starts with a space or has no
				// ";". For example, "type=file;size=42; a.txt" yields size 42 and name "a.txt"; a
				// type of dir marks a directory, and modify is kept as the time text. Fact values
				// are lower-cased.
				do {
					separator = rest.IndexOf(";");
					if (separator < 0 || rest[0] == ' ') {
						fileName = StringUtil.Substring(rest, 1);
						break;
					}
					String fact = StringUtil.Substring(rest, 0, separator);
					rest = StringUtil.Substring(rest, separator + 1);
					int equalsIndex = fact.IndexOf("=");
					if (equalsIndex > 0) {
						String factName = StringUtil.Substring(fact, 0, equalsIndex);
						String factValue = StringUtil.Substring(fact, equalsIndex + 1);
						factName = factName.ToLower();
						factValue = factValue.ToLower();

						if (factName.Equals("type")) {
							isDirectory = factValue.Equals("dir");
						}
						else if (factName.Equals("modify")) {
							fileTime = factValue;
						}
						else if (factName.Equals("size")) {
							fileSize = long.Parse(factValue);
						}
					}
				} while (separator >= 0);
			}
			else if (dirEntryPatternParser != null && (match = dirEntryPatternParser.Match(line)).Success()) {
				if (typeField != -1) {
					isDirectory = match.GetGroup(typeField).Equals(typeValue);
				}
				if (sizeField != -1) {
					String sizeText = match.GetGroup(sizeField);
					if ((sizeText != null) && (sizeText.Length > 0)) {
						// Commas are removed before parsing, so "1,024" gives 1024.
						fileSize = long.Parse(ListRegex.Replace(sizeText, ",", ""));
					}
				}
				if (dateField != -1) {
					fileTime = match.GetGroup(dateField);
				}
				if (nameField != -1) {
					fileName = match.GetGroup(nameField);
				}
			}
			else if (dirEntryParser != null) {
				dirEntryParser.Parse(line);
				isDirectory = dirEntryParser.IsDirectory();
				fileSize = dirEntryParser.GetSize();
				fileTime = dirEntryParser.GetTime();
				fileName = dirEntryParser.GetName();
			}
			else if ((match = unixListRegex.Match(line)).Success()) {
				isDirectory = StringUtil.EqualsOrdinal(match.GetGroup(1), "d");
				fileSize = long.Parse(match.GetGroup(2));
				fileTime = match.GetGroup(3);
				fileName = match.GetGroup(4);
			} 
			else if ((match = dosListRegex.Match(line)).Success()) {
				fileTime = match.GetGroup(1);
				// DOS listings show <DIR> in place of a size, so directories keep size 0.
				isDirectory = StringUtil.EqualsOrdinal(match.GetGroup(2), "<DIR>");
				if (isDirectory == false) {
					fileSize = long.Parse(ListRegex.Replace(match.GetGroup(2), ",", ""));
				}
				fileName = match.GetGroup(3);
			} 
			else if ((match = otherListRegex.Match(line)).Success()) {
				fileName = match.GetGroup(3);
				String sizeText = match.GetGroup(1);
				if ((sizeText != null) && (sizeText.Length > 0)) {
					fileSize = long.Parse(ListRegex.Replace(sizeText, ",", ""));
				}
				fileTime = match.GetGroup(2);
				isDirectory = false;
			}
			FireDirEntry(line, fileName, isDirectory, fileSize, fileTime);
		}
		catch (System.Exception) {
			FireDirEntry(line, line, false, 0L, "");
		}
	} // method _handleMsgEntry
	
	/// <summary>
	/// Forwards to the sink directly, never through the queue; extra is not passed on.
	/// </summary>
	public override void FireReplyCodeReceived(String command, int replyCode, String replyText, String extra)
	{
	    if (eventSink != null) {
	      eventSink.OnReply(command, replyCode, replyText);
	    }
	} // method fireReplyCodeReceived

	/// <summary>
	/// When SynchronizeDIEvents is on, X is set and the caller is another thread, the event is
	/// queued and the caller blocks in WaitForEvent until it is delivered; otherwise the sink is
	/// called directly. The progress, end and directory-entry events follow the same rule.
	/// </summary>
	public override void FireBeginTransferEvent(int direction)
	{
		if (synchronizeEvents && ((IConnectionBase)this).X != null && LockHelper.CurrentThread() != ((IConnectionBase)this).X)
		{
			syncQueue.AddTransferStarted(direction);
			WaitForEvent();
	    }
	    else{
		if (eventSink != null) {
		  eventSink.OnStartTransfer(direction);
		}
      }
	} // method fireBeginTransferEvent

	public override void FireTransferEvent(int direction, long bytesTransferred, byte[] text)
	{
		if (synchronizeEvents && ((IConnectionBase)this).X != null && LockHelper.CurrentThread() != ((IConnectionBase)this).X)
		{
			syncQueue.AddTransferProgress(direction, bytesTransferred, text);
			WaitForEvent();
    }
    else{
		if (eventSink != null) {
		  // The percent comes from dso[direction] only when CalculatePercentDone is on; otherwise
		  // it is 0.
		  eventSink.OnTransfer(direction, bytesTransferred, calculatePercentDone ? dso[direction].GetPercent(bytesTransferred) : 0, text);
		}
   }
	} // method fireTransferEvent

	public override void FireEndTransferEvent(int direction)
	{
		if (synchronizeEvents && ((IConnectionBase)this).X != null && LockHelper.CurrentThread() != ((IConnectionBase)this).X)
		{
			syncQueue.AddTransferEnded(direction);
			WaitForEvent();
	}
	else 
    {
		if (eventSink != null) {
		  eventSink.OnEndTransfer(direction);
		}
      }
	} // method fireEndTransferEvent

	/// <summary>
	/// Error and log events always go straight to the sink; the levels used in this class are 0 for
	/// sent commands, 1 for received lines and 2 for status text.
	/// </summary>
	public override void FireExceptionEvent(int code, String description)
	{
		if (eventSink != null) {
	    eventSink.OnError(code, description);
	  }
	} // method fireExceptionEvent

	public override void FireMessageLogged(int level, String message)
	{
		if (eventSink != null) {
	    eventSink.OnLog(level, message);
	  }
	} // method fireMessageLogged

	/// <summary>
	/// When delivered directly, the entry is added to entryList only under the MaxDirEntries rule
	/// (-1 unlimited, a positive value is a cap, anything else stores none), and the sink gets the
	/// event in every case.
	/// </summary>
	public void FireDirEntry(String entry, String fileName, bool isDirectory, long fileSize, String fileTime)
	{
		if (synchronizeEvents && ((IConnectionBase)this).X != null && LockHelper.CurrentThread() != ((IConnectionBase)this).X)
		{
			syncQueue.AddDirEntry(entry, fileName, isDirectory, fileSize, fileTime);
			WaitForEvent();
    }
    else {
	      if (maxDirEntries == -1 || (maxDirEntries > 0 && entryList.Size() < maxDirEntries)) {
					DirEntry dirEntry = new DirEntry(entry, fileName, isDirectory, fileSize, fileTime);
					entryList.AddEntry(dirEntry);
				}
	      if (eventSink != null) {
		      eventSink.OnDirEntry(entry, fileName, isDirectory, fileSize, fileTime);
	      }
	        
        }
        
	} // method fireDirEntryEvent
} // class FtpSession
} // namespace

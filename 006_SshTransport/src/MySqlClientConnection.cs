/*
 * Opens and prepares one MySQL client session. Connection details arrive through a constructor and
 * optional SetOption calls. ApplyConnectionSettings then pushes them into the MySqlMessenger,
 * opens the socket, runs the handshake and authentication exchange, and loads server variables,
 * collations and character sets before selecting the default database. The CharsetMap in the
 * session field holds the capability flags, the messenger, the variables and the charset mappings
 * that later statements rely on. The intended call order is constructor, then SetOption as needed,
 * then ApplyConnectionSettings, and finally Close, which sends a quit packet and drops the
 * session.
 */
using System;
using System.IO;
using System.Security;
using System.Windows.Forms;

using EvdeFen;
using EvdeFen.Sql;
using SshTransport;

namespace SshTransport {
  internal class MySqlClientConnection {
    /// <summary>
    /// Wrapper handed to the constructor. It supplies the value converter and the connection name,
    /// and it also receives connection events when it implements IConnectionListener.
    /// </summary>
    IDataConnection         connection;
    /// <summary>
    /// Per-connection state shared with SqlStatement and the result sets: capability flags, the
    /// messenger, server variables and charset maps. Close sets it to null, so a second Close call
    /// returns early.
    /// </summary>
    private CharsetMap      session;
    private MySqlMessenger  messenger;
    private int             port;
    private bool            useSsl;
    private bool            useSsh;
    private bool            zeroDatesToNull;
    private int             maxPacketSize;
    private string          sslClientCert;
    private string          sslClientCertPassword;
    private string          sslClientCertSubject;
    private int             sslClientCertType;
    private string          sslServerCert;
    private string          sshClientCert;
    private string          sshClientCertPassword;
    private string          sshClientCertSubject;
    private int             sshClientCertType;
    private int             firewallPort;
    private int             firewallType;
    private int             timeout;
    /// <summary>
    /// Text options are kept in SqlTextBuilder so that emptiness checks can use GetLength and
    /// option names can be compared case-insensitively. Initialize overwrites or clears every one
    /// of them.
    /// </summary>
    private SqlTextBuilder  server = new SqlTextBuilder();
    private SqlTextBuilder  database = new SqlTextBuilder();
    private SqlTextBuilder  user = new SqlTextBuilder();
    private SqlTextBuilder  password = new SqlTextBuilder();
    private SqlTextBuilder  characterSet = new SqlTextBuilder();
    private SqlTextBuilder  firewallHost = new SqlTextBuilder();
    private SqlTextBuilder  firewallUser = new SqlTextBuilder();
    private SqlTextBuilder  firewallPassword = new SqlTextBuilder();
    /// <summary>
    /// Procedure parameter lists already read from the server, searched linearly by
    /// GetProcedureParameters. Initialize resets this cache to empty.
    /// </summary>
    private ObjectList<TableParameters> parameterCache;
    private int             serverCharacterSet;
    /// <summary>
    /// Byte limits for the packet receiver. They are applied only at the end of
    /// ApplyConnectionSettings, so changes made through SetOption after that call have no effect on
    /// the open socket.
    /// </summary>
    private long            maxChunkBufferSize = PacketReceiver.maxQueueBytes;
    private int             maxBytesInFlight = PacketReceiver.defaultBufferBytes;
    /// <summary>
    /// A value of -1 means ApplyNetWriteTimeout sends no SET statement. Only a positive value set
    /// through SetOption changes the server setting.
    /// </summary>
    private int             netWriteTimeout = -1;
    /// <summary>
    /// Flag stored and returned unchanged by SetStateFlag and GetStateFlag. Nothing else in this
    /// class reads it.
    /// </summary>
    private bool            stateFlag = false;
    private bool            legacyMode = false;
    private SqlLogger       logger;
    private IValueConverter converter;
    private static object   syncRoot = new object();

    /// <summary>
    /// Chooses the value converter and connection-setting text based on the wrapper's runtime type,
    /// then hands everything to Initialize. A ConnectionHolder whose inner connection is not a
    /// DataConnectionHandle leaves the converter null and the setting at "0". Any other type gets a
    /// freshly created converter set to the current culture's name.
    /// </summary>
    public MySqlClientConnection(IDataConnection dataConnection, string serverName, int serverPort, string databaseName, string userName, string userPassword, bool useSshTunnel, string sshServer, int sshPort, string sshUser, string sshPassword, string sshFingerprint) {
      string                connectionSetting = "0";

      connection = dataConnection;

      if (connection is DataConnectionHandle) {
        converter = ((DataConnectionHandle)connection).GetValueConverter();
        connectionSetting = ((DataConnectionHandle)connection).GetSettingValue();
      } else if (connection is ConnectionHolder) {
        IDataConnection inner = ((ConnectionHolder)connection).GetConnection();
        if (inner is DataConnectionHandle) {
          converter = ((DataConnectionHandle)inner).GetValueConverter();
          connectionSetting = ((DataConnectionHandle)inner).GetSettingValue();
        }
      } else {
        converter = IValueConverter.Factory.Create();
        converter.SetCulture(System.Globalization.CultureInfo.CurrentCulture.Name);
      }

      // Initialize runs last, so connection is already assigned when it checks for
      // IConnectionListener.
      Initialize(serverName, serverPort, databaseName, userName, userPassword, useSshTunnel, sshServer, sshPort, sshUser, sshPassword, sshFingerprint, connectionSetting);
    }

    /// <summary>
    /// Same as the main constructor, but records legacy mode. The flag is assigned after the
    /// chained constructor and Initialize have finished, and only IsLegacyMode reads it.
    /// </summary>
    public MySqlClientConnection(IDataConnection dataConnection, string serverName, int serverPort, string databaseName, string userName, string userPassword, bool useSshTunnel, string sshServer, int sshPort, string sshUser, string sshPassword, string sshFingerprint, bool legacy) :
        this(dataConnection, serverName, serverPort, databaseName, userName, userPassword, useSshTunnel, sshServer, sshPort, sshUser, sshPassword, sshFingerprint) {
      legacyMode = legacy;
    }

    /// <summary>
    /// Resets every option to its default and builds a new CharsetMap, SqlLogger, MySqlMessenger
    /// and parameter cache. Any values set earlier through SetOption are therefore lost. The SSH
    /// tunnel settings are pushed into the messenger only when useSshTunnel is true; otherwise the
    /// messenger keeps its own defaults for them.
    /// </summary>
    public void Initialize(string serverName, int serverPort, string databaseName, string userName, string userPassword, bool useSshTunnel, string sshServer, int sshPort, string sshUser, string sshPassword, string sshFingerprint, string connectionSetting) {
      server.SetText(serverName);
      port = serverPort;
      database.SetText(databaseName);
      user.SetText(userName);
      password.SetText(userPassword);
      characterSet.Clear();
      zeroDatesToNull = false;
      // Starts at the protocol maximum. InitializeContext may lower it later, once the server's
      // max_allowed_packet value is known.
      maxPacketSize = (int)PacketParser.MaxPacketSize;
      sslClientCert = null;
      sslClientCertPassword = null;
      // A subject of "*" and a null certificate mean no client certificate is sent.
      // ParseCertStoreType(null) gives CertStoreType.User.
      sslClientCertSubject = "*";
      sslClientCertType = ParseCertStoreType(null);
      sslServerCert = "*";
      useSsl = false;
      useSsh = false;
      sshClientCert = null;
      sshClientCertPassword = null;
      sshClientCertSubject = "*";
      sshClientCertType = ParseCertStoreType(null);
      firewallHost.Clear();
      firewallUser.Clear();
      firewallPassword.Clear();
      firewallPort = 0;
      firewallType = 0;
      timeout = 30;
      session = new CharsetMap();
      // Client capability flags start from this fixed set. ApplyConnectionSettings ORs in the Ssl
      // and ConnectWithDb bits as needed, before the handshake reads them.
      session.SetClientCapabilities(763525);
      session.SetServerCapabilities(0);
      serverCharacterSet = 0;
      logger = new SqlLogger();
      // The messenger is created with the host and port known at this point.
      // ApplyConnectionSettings sets both again, so later "server" or "port" options still apply.
      messenger = new MySqlMessenger(server.GetText(), port);
      messenger.SetConnectionName(connectionSetting);

      if (connection is IConnectionListener) {
        messenger.SetConnectionHandler((IConnectionListener)connection);
      }

      // This parameter turns tunnelling on in the messenger. The separate useSsh field, set only
      // through SetOption, only controls whether an SSH client certificate is applied.
      if (useSshTunnel) {
        messenger.SetUseSsh(true);
        messenger.SetSshHost(sshServer);
        messenger.SetSshPort(sshPort);
        messenger.SetSshUser(sshUser);
        messenger.SetSshPassword(sshPassword);
        messenger.SetSshFingerprint(sshFingerprint);
      }

      parameterCache = new ObjectList<TableParameters>();
    }

    internal CharsetMap GetSession() {
      return session;
    }

    public IValueConverter GetConfig() {
      return converter;
    }

    public string GetDatabaseName() {
      return database.GetText();
    }

    /// <summary>
    /// Applies one named option. Names are matched case-insensitively and unknown names are ignored
    /// without error. Numeric values go through ParseInt, so text that does not parse (or null)
    /// falls back to the default shown in each branch; for example, "timeout" set to "abc" gives
    /// 30. Options take effect only if set before ApplyConnectionSettings.
    /// </summary>
    public void SetOption(string name, string value) {
      SqlTextBuilder option = new SqlTextBuilder();
      option.SetText(name);

      if (option.EqualsIgnoreCase("characterset")) {
        characterSet.SetText(value);
      } else if (option.EqualsIgnoreCase("ZeroDatesToNull")) {
        zeroDatesToNull = SecurityHelpers.ParseBool(value, false);
      } else if (option.EqualsIgnoreCase("SSLClientCert")) {
        sslClientCert = value;
      } else if (option.EqualsIgnoreCase("SSLClientCertPassword")) {
        sslClientCertPassword = value;
      } else if (option.EqualsIgnoreCase("SSLClientCertSubject")) {
        sslClientCertSubject = value;
      } else if (option.EqualsIgnoreCase("SSLClientCertType")) {
        sslClientCertType = ParseCertStoreType(value);
      } else if (option.EqualsIgnoreCase("SSLServerCert")) {
        sslServerCert = value;
      } else if (option.EqualsIgnoreCase("SSHClientCert")) {
        sshClientCert = value;
      } else if (option.EqualsIgnoreCase("SSHClientCertPassword")) {
        sshClientCertPassword = value;
      } else if (option.EqualsIgnoreCase("SSHClientCertSubject")) {
        sshClientCertSubject = value;
      } else if (option.EqualsIgnoreCase("SSHClientCertType")) {
        sshClientCertType = ParseCertStoreType(value);
      } else if (option.EqualsIgnoreCase("firewallserver")) {
        firewallHost.SetText(value);
      } else if (option.EqualsIgnoreCase("firewalluser")) {
        firewallUser.SetText(value);
      } else if (option.EqualsIgnoreCase("firewallpassword")) {
        firewallPassword.SetText(value);
      } else if (option.EqualsIgnoreCase("firewallport")) {
        firewallPort = ParseInt(value, 0);
      } else if (option.EqualsIgnoreCase("firewalltype")) {
        // Maps "none", "tunnel", "socks4" and "socks5" to 0 through 3, compared
        // case-insensitively. Any other text falls back to 0, the same as "none".
        SqlTextBuilder type = new SqlTextBuilder();
        type.SetText(value);

        if (type.EqualsIgnoreCase("none")) {
          firewallType = 0;
        } else if (type.EqualsIgnoreCase("tunnel")) {
          firewallType = 1;
        } else if (type.EqualsIgnoreCase("socks4")) {
          firewallType = 2;
        } else if (type.EqualsIgnoreCase("socks5")) {
          firewallType = 3;
        } else {
          firewallType = 0;
        }
      } else if (option.EqualsIgnoreCase("timeout")) {
        timeout = ParseInt(value, 30);
      } else if (option.EqualsIgnoreCase("max_chunk_buffer_size")) {
        // The value is given in MiB and widened to long before multiplying. For example, "512"
        // becomes 512 * 1024 * 1024 = 536870912 bytes.
        maxChunkBufferSize = (long)ParseInt(value, 512) * 1024 * 1024;
      } else if (option.EqualsIgnoreCase("max_bytes_in_flight")) {
        // Also given in MiB, but multiplied as int. For example, "384" becomes 402653184 bytes.
        maxBytesInFlight = ParseInt(value, 384) * 1024 * 1024;
      } else if (option.EqualsIgnoreCase("net_write_timeout")) {
        netWriteTimeout = ParseInt(value, 60);
      } else if (option.EqualsIgnoreCase("logfile")) {
        logger.AppendText(value);
      } else if (option.EqualsIgnoreCase("verbosity")) {
        logger.SetLevel(ParseInt(value, 0));
      } else if (option.EqualsIgnoreCase("maxlogfilesize")) {
        logger.SetLogTarget(value);
      } else if (option.EqualsIgnoreCase("user")) {
        user.SetText(value);
      } else if (option.EqualsIgnoreCase("password")) {
        password.SetText(value);
      } else if (option.EqualsIgnoreCase("database")) {
        database.SetText(value);
      } else if (option.EqualsIgnoreCase("port")) {
        port = ParseInt(value, 3306);
      } else if (option.EqualsIgnoreCase("useSSL")) {
        useSsl = SecurityHelpers.ParseBool(value, false);
      } else if (option.EqualsIgnoreCase("useSSH")) {
        useSsh = SecurityHelpers.ParseBool(value, false);
      } else if (option.EqualsIgnoreCase("server")) {
        server.SetText(value);
      } else if (option.EqualsIgnoreCase("IntegratedSecurity")) {
        if (SecurityHelpers.ParseBool(value, false)) {
          throw LocalizedMessages.CreateException("", "The option '{0}' is not supported.", "IntegratedSecurity");
        }
      }
    }

    /// <summary>
    /// Pushes the collected options into the messenger and sets capability bits, then connects. The
    /// steps after OpenSocket must run in order: the handshake reads the capability flags set here,
    /// LoadCharsets and InitializeContext read variables that LoadVariables stored, and the
    /// receiver limits use maxPacketSize after InitializeContext may have lowered it.
    /// </summary>
    public void ApplyConnectionSettings() {
      bool               	secure = useSsl;

      CharsetMap      currentSession;
      MySqlMessenger            existing;
      string                host;
      int              flags;

      currentSession = session;
      existing = currentSession.GetMessenger();

      // The session gets this instance's messenger only if it has none yet.
      if (existing == null) {
        session.SetMessenger(messenger);
      }

      host = server.GetText();

      // Any colon in the host is taken as an IPv6 literal. For example, "::1" turns on UseIPv6,
      // while "db.local" turns it off.
      if (host != null && host.IndexOf(":") > -1) {
        messenger.Config("UseIPv6=true");
      } else {
        messenger.Config("UseIPv6=false");
      }

      messenger.SetHost(server.GetText());
      messenger.SetPort(port);

      if (logger.IsLoggingEnabled()) {
        messenger.SetTracer(logger);
      } else {
        messenger.SetTracer(null);
      }

      // A timeout of zero or below, whether from the option or from a parse fallback, is replaced
      // with 30.
      messenger.SetTimeoutOption(timeout > 0 ? timeout : 30);

      // Giving a client certificate forces SSL on even when useSSL is false. The local secure flag
      // is updated so that the capability bit and the handshake both see the same decision.
      if (secure || !SecurityHelpers.IsNullOrEmpty(sslClientCert)) {
        secure = true;
        messenger.SetSslStartMode("EXPLICIT");

        if (!SecurityHelpers.IsNullOrEmpty(sslClientCert)) {
          messenger.SetSslClientCert(sslClientCertType, sslClientCert, sslClientCertPassword, sslClientCertSubject);
        }

        messenger.SetSslServerCert(sslServerCert);
      } else {
        messenger.SetSslStartMode("NONE");
      }

      // Firewall settings are applied only when a firewall host is set. Credentials are sent only
      // when a firewall user is set as well; the password alone is ignored.
      if (firewallHost.GetLength() > 0) {
        messenger.SetFirewallHost(firewallHost.GetText());
        messenger.SetFirewallPort(firewallPort);
        messenger.SetFirewallType(firewallType);

        if (firewallUser.GetLength() > 0) {
          messenger.SetFirewallUser(firewallUser.GetText());
          messenger.SetFirewallPassword(firewallPassword.GetText());
        }
      }

      // The Ssl capability bit must be present before PerformHandshake, which writes these flags
      // into the SSL request and the handshake response.
      if (secure) {
        flags = session.GetClientCapabilities();
        session.SetClientCapabilities(flags | (int)CapabilityFlags.Ssl);
      }

      // ConnectWithDb tells the server that the handshake response carries a database name.
      // UseDatabase still runs a USE statement later.
      if (database.GetLength() > 0) {
        flags = session.GetClientCapabilities();
        session.SetClientCapabilities(flags | (int)CapabilityFlags.ConnectWithDb);
      }

      if (useSsh) {
        if (!SecurityHelpers.IsNullOrEmpty(sshClientCert)) {
          messenger.SetSshClientCert(sshClientCertType, sshClientCert, sshClientCertPassword, sshClientCertSubject);
        }
      }

      // OpenSocket reads the server greeting that PerformHandshake parses. The variables loaded
      // next feed LoadCharsets and InitializeContext.
      OpenSocket();
      PerformHandshake(secure);
      LoadVariables();
      LoadCharsets();
      ApplyNetWriteTimeout();
      InitializeContext();

      if (database.GetLength() > 0) {
        UseDatabase(database.GetText());
      }

      // Receiver limits are set after the USE statement, using the possibly reduced maxPacketSize.
      messenger.GetReceiver().ConfigureBufferLimits(maxBytesInFlight);
      messenger.GetReceiver().ApplyLimits(maxPacketSize, maxChunkBufferSize);
    }

    /// <summary>
    /// Sends a quit command if a messenger is attached, then disconnects and resets the session. A
    /// failure while sending quit is logged and not rethrown, so the socket is still marked
    /// disconnected and its buffers released.
    /// </summary>
    public void Close() {
      logger.Log(2, "MySqlClientConnection", "Close");

      if (session == null) {
        return;
      }

      MySqlMessenger current = session.GetMessenger();

      if (current != null) {
        try {
          // The quit command starts a new command exchange, so it uses sequence number 0 and is
          // not flushed.
          PacketWriter            packet = new PacketWriter();
          ProtocolHelper.WriteQuitCommand(packet);
          SendPacket(current, packet, 0, false);
        } catch (Exception ex) {
          logger.Log(0, "Error", MySqlError.GetExceptionMessage(ex));
        }

        current.SetConnected(false);
        current.GetReceiver().ReleaseOwnerBuffers();
      }

      // Setting session to null makes repeated Close calls return at the null check above.
      session.Reset();
      session = null;
    }

    /// <summary>
    /// Builds the wire packet with the given sequence number in its header and hands it to the
    /// messenger. The flush flag is passed through to SendRequest.
    /// </summary>
    private static void SendPacket(MySqlMessenger target, PacketWriter packet, byte sequence, bool flush) {
      byte[]                    data = packet.BuildPacket(sequence);

      target.SendRequest(data, flush);
    }

    /// <summary>
    /// Runs SHOW CREATE for the given kind and backtick-quoted name, for example "SHOW CREATE
    /// PROCEDURE `db`.`p`", and fills the caller's list with the parameters parsed from the
    /// definition. The list is cleared first. No row, or an empty definition, throws the
    /// unknown-procedure error.
    /// </summary>
    private void LoadProcedureParameters(SqlTable table, string kind, ObjectList<StatementParameter> parameters) {
      SqlTextBuilder        sql = new SqlTextBuilder();
      sql.SetText("SHOW CREATE ");
      sql.Append(kind);
      sql.Append(" ");
      sql.Append(table.GetFullName('`'));

      parameters.Clear();

      SqlStatement statement = new SqlStatement();
      statement.Bind(session, sql.GetText(), GetActiveLogger());

      MySqlResultSet results = new MySqlResultSet(null, this);
      results.SetRawMode(zeroDatesToNull);

      statement.Execute(results);

      if (results.Next()) {
        // Column 2 of SHOW CREATE PROCEDURE or FUNCTION output holds the CREATE statement text.
        string definition = (string)results.GetValue(2, FieldType.String);

        if (SecurityHelpers.IsNullOrEmpty(definition)) {
          throw LocalizedMessages.CreateException("CallSP", "Unknown store procedure '{0}'.", table.GetFullName());
        }

        ParseParameters(definition, parameters);
      } else {
        throw LocalizedMessages.CreateException("CallSP", "Unknown store procedure '{0}'.", table.GetFullName());
      }
    }

    /// <summary>
    /// Returns cached parameters when an entry matches the table; otherwise it loads them from the
    /// server and caches them. If loading throws, nothing is added, so the next call tries again.
    /// Different kinds with a matching table share one entry, because the match ignores kind.
    /// </summary>
    public ObjectList<StatementParameter> GetProcedureParameters(SqlTable table, string kind) {
      int        index;

      for (index = 0; index < parameterCache.GetCount(); index++) {
        TableParameters             cached = parameterCache.GetAt(index);

        if (cached.MatchesTable(table)) {
          return cached.GetParameters();
        }
      }

      ObjectList<StatementParameter> parameters = new ObjectList<StatementParameter>();
      TableParameters entry = new TableParameters();

      LoadProcedureParameters(table, kind, parameters);
      entry.Initialize(table, parameters);
      parameterCache.Add(entry);

      // The entry just added is the last one in the list, so this returns the freshly loaded
      // parameters.
      return parameterCache.GetAt(parameterCache.GetCount() - 1).GetParameters();
    }

    public bool ShouldConvertZeroDates() {
      return zeroDatesToNull;
    }

    public void SetStateFlag(bool value) {
      stateFlag = value;
    }

    public bool GetStateFlag() {
      return stateFlag;
    }

    public bool IsLegacyMode() {
      return legacyMode;
    }

    /// <summary>
    /// Returns the logger only when logging is enabled, so callers can treat null as meaning no
    /// tracing.
    /// </summary>
    internal SqlLogger GetLoggerOrNull() {
      if (logger.IsLoggingEnabled()) {
        return logger;
      } else {
        return null;
      }
    }

    /// <summary>
    /// Marks the messenger connected and reads the first response, which is the server greeting
    /// that PerformHandshake takes from GetCurrentResponse.
    /// </summary>
    private void OpenSocket() {
      messenger.SetConnected(true);
      messenger.ReadResponse();
    }

    /// <summary>
    /// Runs the MySQL connection phase. It parses the server greeting, optionally upgrades to TLS,
    /// sends the handshake response, then follows any auth switch or extra-data packet until an OK
    /// or an error arrives. Every exception raised inside, including the ServerException thrown for
    /// error code 1053, leaves wrapped as a SerializationException.
    /// </summary>
    private void PerformHandshake(bool secure) {
      // The greeting used sequence 0, so the client's first packet is 1. With SSL, the SSL request
      // takes 1 and the handshake response goes out as 2.
      byte                 sequence = 1;

      byte[]               packet;

      int                length;

      logger.Log(2, "Connection", "Handshake");
      logger.Log(3, "Handshake", "Start");

      try {
        ResponsePackets                responses = messenger.GetCurrentResponse();

        packet = responses.ReadNext(false);
        length = packet.Length;

        logger.Log(3, "Handshake", "Initial handshake packet is received.");

        // The byte after the 4-byte header is the packet marker. The value 255 means the server
        // sent an error packet instead of a greeting.
        if (packet.Length > 5) {
          byte marker = packet[4];

          if (marker == 255) {
            ErrorPacket error = PacketParser.ReadErrorPacket(new ByteArrayReader(packet), session.GetServerCapabilities(), CharsetInfo.DefaultEncoding);

            if (error.GetErrorCode() == 1053) {
              throw new ServerException("Handshake", error.GetMessage());
            } else {
              logger.Log(3, "Handshake", error.GetMessage());
              throw LocalizedMessages.CreateException("Handshake", error.GetMessage());
            }
          }
        }

        HandshakePacket        handshake;
        PacketWriter           writer;

        handshake = new HandshakePacket();
        // Capabilities and the character-set collation id from the greeting are stored here.
        // LoadCharsets uses the id when no character set was configured.
        ProtocolHelper.ReadHandshakeV10(packet, length, handshake);

        session.SetServerCapabilities(handshake.GetCapabilities());
        serverCharacterSet = handshake.GetCharacterSet();

        // The SSL request must go out in plain text before StartSsl. The handshake response that
        // follows is then sent over TLS.
        if (secure) {
          writer = new PacketWriter();
          ProtocolHelper.WriteSslRequestPacket(session.GetClientCapabilities(), maxPacketSize, writer);
          logger.Log(3, "Handshake", "SSL request packet is sending.");
          SendPacket(messenger, writer, sequence++, false);
          logger.Log(3, "Handshake", "Switching SSL mode.");
          messenger.StartSsl();
          logger.Log(3, "Handshake", "SSL Mode ready.");
        }

        String         pluginName = handshake.GetAuthPluginName();
        Byte[]         scramble = handshake.GetScramble();
        int          serverFlags = session.GetServerCapabilities();
        int          clientFlags = session.GetClientCapabilities();
        writer = new PacketWriter();
        ProtocolHelper.WriteHandshakeResponse(pluginName, scramble, scramble.Length, serverFlags, clientFlags, maxPacketSize, user.GetText(), password.GetText(), database.GetText(), writer);
        logger.Log(3, "Handshake", "Handshake response packet is sending.");
        SendPacket(messenger, writer, sequence, true);

        byte[]        response = messenger.GetCurrentResponse().ReadNext(true);
        // Later packets continue from the sequence number of the server's reply. For example, a
        // reply numbered 2 makes the next client packet 3.
        sequence = (byte)(PacketParser.GetSequenceNumber(response) + 1);
        int        packetType = PacketParser.GetPacketType(response);

        // Marker 254 is an auth switch request. If the plugin-auth capability bit (524288 here) is
        // missing from either side, the old password scramble is sent instead of reading a plugin
        // name.
        if (packetType == 254) {
          bool        usesOldAuth = (clientFlags & serverFlags & 524288) == 0;

          if (usesOldAuth) {
            response = AuthenticateOld(password.GetText(), scramble, sequence);
          } else {
            ByteArrayReader         reader = new ByteArrayReader(response);
            String          switchPlugin;

            // Skips the 4-byte header and the 254 marker. The rest of the packet is a plugin name
            // followed by the new scramble.
            reader.Skip(5);

            switchPlugin = PacketParser.ReadString(reader, CharsetInfo.DefaultEncoding, 1);
            // The final byte is the scramble's terminating zero, so it is left out.
            scramble = reader.ReadBytes(reader.GetRemainingLength() - 1);

            if (SecurityHelpers.EqualsIgnoreCase(PacketParser.OldPasswordPluginName, switchPlugin)) {
              response = AuthenticateOld(password.GetText(), scramble, sequence);
            } else if(SecurityHelpers.EqualsIgnoreCase(PacketParser.NativePasswordPluginName, switchPlugin)) {
              response = AuthenticateNative(password.GetText(), scramble, sequence);
            } else if(SecurityHelpers.EqualsIgnoreCase(PacketParser.CachingSha2PluginName, switchPlugin)) {
              response = AuthenticateCachingSha2(password.GetText(), scramble, sequence, 101, secure);
            } else {
              logger.Log(0, "Error", "The authentication plugin '{0}' is not supported.", switchPlugin);
              throw LocalizedMessages.CreateException("Handshake", "The authentication plugin '{0}' is not supported.", switchPlugin);
            }
          }
        } else if (packetType == 1) {
          // Marker 1 is extra auth data. For caching_sha2_password, its first payload byte is the
          // fast-auth status (3 or 4) that starts the state machine.
          if (SecurityHelpers.EqualsIgnoreCase(PacketParser.CachingSha2PluginName, pluginName)) {
            ByteArrayReader         reader = new ByteArrayReader(response);
            int          status;

            reader.Skip(5);

            status = reader.ReadByte();

            response = AuthenticateCachingSha2(password.GetText(), scramble, sequence, status, secure);
          } else {
            logger.Log(0, "Error", "The authentication plugin '{0}' is not supported.", pluginName);
            throw LocalizedMessages.CreateException("Handshake", "The authentication plugin '{0}' is not supported.", pluginName);
          }
        }

        // The response from whichever branch ran is checked once: 0 is OK, 255 is an error, and
        // anything else is rejected.
        packetType = PacketParser.GetPacketType(response);

        if (packetType == 0) {
          logger.Log(3, "Handshake", "Handshake OK.");
        } else if (packetType == 255) {
          ErrorPacket         error = PacketParser.ReadErrorPacket(new ByteArrayReader(response), session.GetServerCapabilities(), CharsetInfo.DefaultEncoding);
          String          message = error.GetMessage();

          logger.Log(0, "Error", message);

          // Error 1053 gets its own exception type. Other errors carry the SQL state in brackets
          // before the message.
          if (error.GetErrorCode() == 1053) {
            throw new ServerException("Handshake", message);
          }

          throw new SerializationException("Handshake", "[" + error.GetSqlState() + "] " + message);
        } else {
          String          message = "Response: Unexpected packet from server.";
          logger.Log(0, "Error", message);
          throw LocalizedMessages.CreateException("Handshake", "Invalid response packet from server.");
        }
      } catch (Exception ex) {
        throw new SerializationException("Handshake", MySqlError.GetExceptionMessage(ex));
      }
    }

    /// <summary>
    /// Sends the native-password scramble of a 20-byte seed and returns the server's reply. Any
    /// other seed length throws before anything is sent.
    /// </summary>
    private byte[] AuthenticateNative(string userPassword, byte[] seed, byte sequence) {
      if (seed.Length != 20) {
        logger.LogWithValue(0, "Error", "The authPluginData length should be 20, but found: ", seed.Length);
        throw LocalizedMessages.CreateException("native_password_authentication", "Invalid authentication switch request packet");
      }

      PacketWriter         writer = new PacketWriter();
      byte[]          response;

      writer.WriteBytes(ProtocolHelper.ScrambleNativePassword(seed, userPassword));
      SendPacket(messenger, writer, sequence++, true);
      response = messenger.GetCurrentResponse().ReadNext(true);

      return response;
    }

    /// <summary>
    /// Same flow as AuthenticateNative, but uses the old password scramble, which requires an
    /// 8-byte seed.
    /// </summary>
    private byte[] AuthenticateOld(string userPassword, byte[] seed, byte sequence) {
      if (seed.Length != 8) {
        logger.LogWithValue(0, "Error", "The authPluginData length should be 8, but found: ", seed.Length);
        throw LocalizedMessages.CreateException("old_password_authentication", "Invalid authentication switch request packet");
      }

      PacketWriter         writer = new PacketWriter();
      byte[]          response;

      writer.WriteBytes(ProtocolHelper.ScrambleOldPassword(seed, userPassword));
      SendPacket(messenger, writer, sequence++, true);
      response = messenger.GetCurrentResponse().ReadNext(true);

      return response;
    }

    /// <summary>
    /// State machine for caching_sha2_password. State 101 sends the SHA-256 scramble and takes the
    /// next state from the reply's marker. State 3 (fast auth succeeded) and the internal state 102
    /// read the final packet. State 4 sends the full password, and the internal state 103 requests
    /// the server's RSA public key before returning to state 4.
    /// </summary>
    private byte[] AuthenticateCachingSha2(string userPassword, byte[] seed, byte sequence, int state, bool secure) {
      byte[]                publicKey = null;
      byte[]                response = null;
      bool                  done = false;

      // The check uses post-decrement, so values 100 down to 0 all pass. The loop can run 101
      // times, and the 102nd pass throws.
      int               attempts = 100;

      while (done == false) {
        if (attempts-- < 0) {
          logger.Log(0, "Error", "Too many authentication plugin negotiations.");
          throw LocalizedMessages.CreateException("caching_sha2_password_authentication", "Too many authentication plugin negotiations.");
        }

        if (state == 101) {
          if (seed.Length != 20) {
            logger.LogWithValue(0, "Error", "The authPluginData length should be 20, but found: ", seed.Length);
            throw LocalizedMessages.CreateException("caching_sha2_password_authentication", "Invalid authentication switch request packet");
          }

          PacketWriter           writer = new PacketWriter();

          writer.WriteBytes(ProtocolHelper.ScrambleSha256Password(seed, userPassword));
          SendPacket(messenger, writer, sequence, true);
          response = messenger.GetCurrentResponse().ReadNext(true);
          sequence = (byte)(PacketParser.GetSequenceNumber(response) + 1);
          state = PacketParser.GetPacketType(response);
        } else if (state == 4) {
          byte[]            passwordBytes;
          byte[]            encrypted;

          passwordBytes = SecurityHelpers.GetBytes(userPassword, "UTF-8");

          PacketWriter           writer = new PacketWriter();

          if (secure == true) {
            writer.WriteBytes(passwordBytes);
            writer.WriteByte(0);
          } else {
            if(publicKey == null) {
              state = 103;
              continue;
            }

            encrypted = ProtocolHelper.EncryptPasswordWithRsa(passwordBytes, seed, publicKey);
            writer.WriteBytes(encrypted);
          }

          // After sending the password, state 102 reads the server's final OK or error packet.
          SendPacket(messenger, writer, sequence++, true);

          state = 102;
        } else if (state == 103) {
          PacketWriter           writer = new PacketWriter();

          writer.WriteByte(2);
          SendPacket(messenger, writer, sequence, true);

          response = messenger.GetCurrentResponse().ReadNext(true);

          ByteArrayReader        reader = new ByteArrayReader(response);
          reader.Skip(4);

          // Everything after the 4-byte header is kept as the key bytes, and the sequence
          // continues from the server's packet.
          publicKey = new byte[response.Length - 4];
          reader.ReadRaw(publicKey, 0, publicKey.Length);

          sequence = (byte)(PacketParser.GetSequenceNumber(response) + 1);
          state = 4;
        } else if (state == 3 || state == 102) {
          response = messenger.GetCurrentResponse().ReadNext(true);
          done = true;
        } else {
          logger.Log(0, "Error", "Invalid response packet from server.");
          throw LocalizedMessages.CreateException("caching_sha2_password_authentication", "Invalid response packet from server.");
        }
      }

      return response;
    }

    /// <summary>
    /// Runs SHOW VARIABLES and stores each name and value pair in the session map. Rows where
    /// either column is null are skipped. LoadCharsets and InitializeContext later read these
    /// values through MapJavaToDotNetName.
    /// </summary>
    private void LoadVariables() {
      CharsetMap      map = session;
      MySqlResultSet                 results;
      SqlStatement                 statement;
      String              name;
      String              value;

      logger.Log(2, "Connection", "Loading variables.");
      results = new MySqlResultSet(null, this);
      statement = new SqlStatement();

      statement.Bind(map, "SHOW VARIABLES", logger);
      statement.Execute(results);

      while (results.Next()) {
        name = (String)results.GetValue(0, FieldType.String);
        value = (String)results.GetValue(1, FieldType.String);

        if (name != null && value != null) {
          map.AddJavaCharsetMapping(name, value);
        }
      }
    }

    /// <summary>
    /// Runs SHOW COLLATION to map collation ids to charset names, then picks the session charset.
    /// It sends SET NAMES only when that charset differs from the server's client or connection
    /// charset, always sets character_set_results to NULL, and records the result and client
    /// charsets in the map.
    /// </summary>
    private void LoadCharsets() {
      CharsetMap      map = session;
      MySqlResultSet                 results;
      SqlStatement                 statement;
      int                 id;
      SqlTextBuilder                 charset;
      String              name, clientCharset, connectionCharset, systemCharset;

      logger.Log(2, "Connection", "Loading charset.");
      results = new MySqlResultSet(null, this);
      statement = new SqlStatement();

      statement.Bind(map, "SHOW COLLATION", logger);
      statement.Execute(results);

      while (results.Next()) {
        // In SHOW COLLATION output, column 1 is the charset name and column 2 is the numeric id. A
        // null id is stored as 0.
        id = (int)(results.GetValue(2, FieldType.Int32) ?? 0);
        name = (String)results.GetValue(1, FieldType.String);

        if (name != null) {
          map.AddCodePageMapping(id, name);
        }
      }

      charset = new SqlTextBuilder();
      charset.SetText(characterSet.GetText());

      // With no "characterset" option, the charset of the greeting's collation id is used. For
      // example, if the greeting reported id 33 and the SHOW COLLATION row for 33 named utf8, the
      // charset is utf8.
      if (charset.GetLength() == 0) {
        charset.SetText(map.GetCharsetNameForCodePage(serverCharacterSet));
      }

      clientCharset = map.MapJavaToDotNetName("character_set_client");
      connectionCharset = map.MapJavaToDotNetName("character_set_connection");
      systemCharset = map.MapJavaToDotNetName("character_set_system");

      if (charset.GetLength() > 0) {
        // A missing server variable counts as a match. SET NAMES is skipped only when both the
        // client and connection values are absent or equal to the chosen charset.
        if ((clientCharset == null || charset.IsSameText(clientCharset)) && (connectionCharset == null || charset.IsSameText(connectionCharset))) {
        } else {
          SqlStatement          setNames = new SqlStatement();
          SqlTextBuilder              sql = new SqlTextBuilder();
          sql.SetText("SET NAMES '");
          // Backslashes are doubled and single quotes repeated, so the name stays inside the
          // quoted literal.
          sql.Append(charset.GetText().Replace("\\", "\\\\").Replace("'", "''"));
          sql.Append("'");
          setNames.Bind(map, sql.GetText(), logger);

          setNames.ExecuteCore(null, false);
        }
      }

      SqlStatement         resultsStatement = new SqlStatement();
      SqlTextBuilder             resultsSql = new SqlTextBuilder();

      // Setting character_set_results to NULL asks the server to send results without converting
      // them. The chosen charset is then recorded below for decoding.
      resultsSql.SetText("SET character_set_results=NULL");

      resultsStatement.Bind(map, resultsSql.GetText(), logger);

      resultsStatement.ExecuteCore(null, false);

      map.SetResultCharset(charset.GetText());

      map.SetClientCharset(systemCharset);
    }

    /// <summary>
    /// Sends SET net_write_timeout only when a positive value was configured; the initial value of
    /// -1 sends nothing.
    /// </summary>
    private void ApplyNetWriteTimeout() {
      if (netWriteTimeout > 0) {
        SqlStatement          statement = new SqlStatement();
        statement.Bind(session, "set net_write_timeout=" + netWriteTimeout, logger);
        statement.ExecuteCore(null, false);
      }
    }

    private void InitializeContext() {
      logger.Log(2, "Connection", "Initializing context.");
      // The server's max_allowed_packet caps the packet size, and the result never exceeds
      // PacketParser.MaxPacketSize. A missing or unparsable value leaves the maximum in place.
      maxPacketSize = ParseInt(session.MapJavaToDotNetName("max_allowed_packet"), (int)PacketParser.MaxPacketSize);
      maxPacketSize = Math.Min((int)PacketParser.MaxPacketSize, maxPacketSize);
      session.SetSessionTimeZone(session.MapJavaToDotNetName("system_time_zone"));
    }

    /// <summary>
    /// Backtick-quotes the name if needed and runs USE. An empty name does nothing. The quoted name
    /// is then passed to AddTimeZoneAlias.
    /// </summary>
    private void UseDatabase(string name) {
      SqlStatement               statement = new SqlStatement();
      SqlTextBuilder               sql = new SqlTextBuilder();
      SqlTextBuilder               quoted = new SqlTextBuilder();
      quoted.SetText(name);

      if (quoted.GetLength() > 0) {
        ProtocolHelper.EnsureBacktickQuoted(quoted);
        sql.SetText("USE ");
        sql.Append(quoted.GetText());
        statement.Bind(session, sql.GetText(), logger);
        statement.ExecuteCore(null, false);
        session.AddTimeZoneAlias(quoted.GetText());
      }
    }

    /// <summary>
    /// Any parse failure, including a null value or overflow, returns the default instead of
    /// throwing.
    /// </summary>
    private int ParseInt(string value, int defaultValue) {
      try {
        return int.Parse(value);
      } catch (Exception) {
        return defaultValue;
      }
    }

    private SqlLogger GetActiveLogger() {
      if (logger.IsLoggingEnabled()) {
        return logger;
      }

      return null;
    }

    /// <summary>
    /// Wraps tokenizer failures as a SerializationException tagged "CallSP", so parse errors look
    /// the same as the other procedure-lookup errors.
    /// </summary>
    private SqlToken NextToken(SqlTokenizer tokenizer) {
      try {
        SqlToken           token = tokenizer.NextToken();
        return token;
      } catch (Exception ex) {
        throw new SerializationException("CallSP", MySqlError.GetExceptionMessage(ex));
      }
    }

    /// <summary>
    /// Reads parameter declarations from a CREATE definition. For "CREATE PROCEDURE p(IN a INT, b
    /// DECIMAL(10,2) UNSIGNED)" it yields a as IN INT, then b as IN DECIMAL with length and
    /// precision "10", scale "2" and unsigned set. No PROCEDURE or FUNCTION keyword throws. No
    /// opening parenthesis leaves the list empty.
    /// </summary>
    private void ParseParameters(string definition, ObjectList<StatementParameter> parameters) {
      SqlTokenizer        tokenizer = new SqlTokenizer(definition);
      SqlToken              token;

      bool               found = false;

      while (tokenizer.EOF() == false) {
        token = NextToken(tokenizer);

        // Everything before the keyword, such as CREATE and DEFINER clauses, is skipped.
        if (token.Equals("PROCEDURE") || token.Equals("FUNCTION")) {
          found = true;
          break;
        }
      }

      if (found == false) {
        throw LocalizedMessages.CreateException("CallSP", "No 'PROCEDURE' or 'FUNCTION' defines.");
      }

      found = false;

      while (tokenizer.EOF() == false) {
        token = NextToken(tokenizer);

        if (token.Equals("(")) {
          found = true;
          break;
        }
      }

      if (found == false) {
        return;
      }

      while (tokenizer.EOF() == false) {
        SqlTextBuilder                direction = new SqlTextBuilder();
        SqlTextBuilder                name = new SqlTextBuilder();
        SqlTextBuilder                typeName = new SqlTextBuilder();

        token = NextToken(tokenizer);

        // A missing direction keyword means IN. A ")" in this position ends an empty or finished
        // list.
        if (token.Equals("IN") || token.Equals("OUT") || token.Equals("INOUT")) {
          direction.SetText(token.Value);
          token = NextToken(tokenizer);
        } else if (token.Equals(")")) {
          break;
        } else {
          direction.SetText("IN");
        }

        name.SetText(token.Value);

        token = NextToken(tokenizer);
        typeName.SetText(token.Value);

        token = NextToken(tokenizer);

        String         length = null;
        String         precision = null;
        String         scale = null;

        // For "(10,2)": index 0 reads 10 as length and precision (VARCHAR or DECIMAL only), and
        // index 1 steps past the comma to read 2 as scale (DECIMAL only). The loop ends on ")",
        // and the token after it is fetched.
        if (token.Equals("(")) {
          int         index = -1;

          while (tokenizer.EOF() == false) {
            index++;

            token = NextToken(tokenizer);

            if (index == 0) {
              if (typeName.EqualsIgnoreCase("VARCHAR") || typeName.EqualsIgnoreCase("DECIMAL")) {
                length = token.Value;
                precision = length;
              }
            } else if (index == 1) {
              if (token.Equals(",")) {
                token = NextToken(tokenizer);
              }

              if (typeName.EqualsIgnoreCase("DECIMAL")) {
                scale = token.Value;
              }
            }

            if (token.Equals(")")) {
              break;
            }
          }

          token = NextToken(tokenizer);
        }

        bool               unsigned = false;

        if (token.Equals("UNSIGNED")) {
          unsigned = true;
          token = NextToken(tokenizer);
        }

        StatementParameter         parameter = new StatementParameter(name.GetText(), StatementParameter.ParseDirection(direction.GetText()), typeName.GetText(), unsigned, length, precision, scale);
        parameters.Add(parameter);

        // After a parameter, the current token is either "," (another parameter follows) or ")"
        // (end of the list).
        if (token.Equals(")")) {
          break;
        }
      }
    }

    /// <summary>
    /// Maps a store-type name, compared case-insensitively, to its CertStoreType value. Null or any
    /// unrecognised name gives CertStoreType.User.
    /// </summary>
    private static int ParseCertStoreType(string value) {
      if (value != null) {
        if (PathHelpers.EqualsIgnoreCase(value, "USER")) {
          return CertStoreType.User;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "MACHINE")) {
          return CertStoreType.Machine;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "PFXFILE")) {
          return CertStoreType.PfxFile;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "PFXBLOB")) {
          return CertStoreType.PfxBlob;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "JKSFILE")) {
          return CertStoreType.JksFile;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "JKSBLOB")) {
          return CertStoreType.JksBlob;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "PEMKEY_FILE")) {
          return CertStoreType.PemKeyFile;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "PEMKEY_BLOB")) {
          return CertStoreType.PemKeyBlob;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "PUBLIC_KEY_FILE")) {
          return CertStoreType.PublicKeyFile;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "PUBLIC_KEY_BLOB")) {
          return CertStoreType.PublicKeyBlob;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "SSHPUBLIC_KEY_FILE")) {
          return CertStoreType.SshPublicKeyFile;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "SSHPUBLIC_KEY_BLOB")) {
          return CertStoreType.SshPublicKeyBlob;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "P7BFILE")) {
          return CertStoreType.P7bFile;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "PPKFILE")) {
          return CertStoreType.PpkFile;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "XMLFILE")) {
          return CertStoreType.XmlFile;
        }

        if (PathHelpers.EqualsIgnoreCase(value, "XMLBLOB")) {
          return CertStoreType.XmlBlob;
        }
      }

      return CertStoreType.User;
    }
  }
}

// What FtpSession (the FTP/FTPS client behind ftp:// and ftps:// feed URIs) is built on, written from
// its calls: the control connection (FtpClientBase), the data connection (DataInterface), the
// event queue, the local file streams, the directory-listing parsers and the config reader. The
// sockets and TLS are the framework's (TcpClient, TcpListener, SslStream); a transfer runs on the
// calling thread when the server opens it (the 1xx reply), so its events come on that thread.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Net;
    using System.Net.Security;
    using System.Net.Sockets;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Threading;
    using System.Threading.Tasks;

    /// <summary>The events of an FTP session: reply, transfer start/progress/end, error, log, directory entry.</summary>
    internal interface FtpEventSink
    {
        void OnReply(string command, int replyCode, string replyText);
        void OnStartTransfer(int direction);
        void OnTransfer(int direction, long bytesTransferred, int percentDone, byte[] text);
        void OnEndTransfer(int direction);
        void OnError(int code, string description);
        void OnLog(int level, string message);
        void OnDirEntry(string entry, string fileName, bool isDirectory, long fileSize, string fileTime);
    }

    /// <summary>The component whose thread (X) takes its events.</summary>
    internal interface IConnectionBase
    {
        object X { get; }
    }

    /// <summary>A connection that takes a client certificate store (E).</summary>
    internal interface ISecureConnection
    {
        void E(string certificateStore);
    }

    /// <summary>The firewall a connection goes through, handed on to the data connection (nothing sets one here).</summary>
    internal sealed class ConnectionContext : ICloneable
    {
        public object Clone() => MemberwiseClone();
    }

    internal static class FtpSettings
    {
        /// <summary>The default timeout in seconds.</summary>
        public const int dpg = 60;
    }

    /// <summary>A config setting ("Name" to read it, "Name=Value" to set it): Matches its name, IsQuery whether it is a read, GetBool/GetInt/GetLong/GetValue/GetUntrimmedValue its value.</summary>
    internal sealed class SettingsReader
    {
        private readonly string name;
        private readonly string value;

        public SettingsReader(string config)
        {
            int at = config.IndexOf('=');
            name = (at < 0 ? config : config.Substring(0, at)).Trim();
            value = at < 0 ? null : config.Substring(at + 1);
        }

        public string Name => name;

        public bool Matches(string settingName) => string.Equals(name, settingName, StringComparison.OrdinalIgnoreCase);

        public bool IsQuery() => value == null;

        public bool GetBool() => value.Trim().Equals("true", StringComparison.OrdinalIgnoreCase) || value.Trim() == "1";

        public int GetInt() => int.Parse(value.Trim());

        public long GetLong() => long.Parse(value.Trim());

        public string GetValue() => value.Trim();

        public string GetUntrimmedValue() => value;
    }

    /// <summary>The bytes of a transfer against its size (Total): GetPercent the percent done.</summary>
    internal sealed class TransferProgress
    {
        public long Total;

        public int GetPercent(long bytes) => Total > 0 ? (int)Math.Min(100, bytes * 100 / Total) : 0;
    }

    /// <summary>Decodes the control connection's lines (UTF-8).</summary>
    internal sealed class LineDecoder
    {
        public string Decode(byte[] buffer, int offset, int length) => Encoding.UTF8.GetString(buffer, offset, length);
    }

    internal static class LockHelper
    {
        public static object CurrentThread() => Thread.CurrentThread;

        public static void PulseAll(object lockObject) => Monitor.PulseAll(lockObject);

        public static void Wait(object lockObject, int milliseconds) => Monitor.Wait(lockObject, milliseconds);
    }

    /// <summary>A point in time in milliseconds: SetFromNow sets it so far from now, GetRemaining the time left until it, Format its MFMT form.</summary>
    internal sealed class Stopwatch
    {
        private long time;

        public Stopwatch() { time = NowMillis(); }

        public Stopwatch(long milliseconds) { time = milliseconds; }

        public static long NowMillis() => (long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalMilliseconds;

        public Stopwatch SetFromNow(long milliseconds)
        {
            time = NowMillis() + milliseconds;
            return this;
        }

        public long GetRemaining(long now) => time - now;

        public string Format(string format)
        {
            DateTime at = new DateTime(1970, 1, 1).AddMilliseconds(time);
            return at.ToString(string.IsNullOrEmpty(format) ? "yyyyMMddHHmmss" : format);
        }
    }

    internal static class UniqueIdGenerator
    {
        public static string NewId() => Guid.NewGuid().ToString("N").Substring(0, 12);
    }

    /// <summary>Decodes the %-escapes of a URL part: SetText the text, Decode decodes, GetText the result.</summary>
    internal sealed class UrlEncoder
    {
        private string text = "";

        public void SetText(string value) => text = value;

        public void Decode() => text = Uri.UnescapeDataString(text);

        public string GetText() => text;
    }

    /// <summary>A local file: Exists, GetLength its length, GetLastWriteTime/SetLastWriteTime its time in milliseconds, Delete deletes it.</summary>
    internal sealed class LocalFileInfo
    {
        internal readonly string Path;

        public LocalFileInfo(string path) { Path = path; }

        public bool Exists() => File.Exists(Path);

        public long GetLength() => Exists() ? new FileInfo(Path).Length : 0L;

        public long GetLastWriteTime() => (long)(File.GetLastWriteTimeUtc(Path) - new DateTime(1970, 1, 1)).TotalMilliseconds;

        public void SetLastWriteTime(long milliseconds) => File.SetLastWriteTimeUtc(Path, new DateTime(1970, 1, 1).AddMilliseconds(milliseconds));

        public void Delete() => File.Delete(Path);
    }

    /// <summary>A stream a transfer reads from or writes to: Close closes, GetLength its length, Seek skips to an offset.</summary>
    internal interface IStreamBase
    {
        void Close();
        long GetLength();
        void Seek(long offset);
        int Read(byte[] buffer, int offset, int count);
        void Write(byte[] buffer, int offset, int count);
    }

    internal class StreamBase : IStreamBase
    {
        private readonly Stream stream;

        public StreamBase(Stream stream) { this.stream = stream; }

        public void Close() => stream.Close();

        public long GetLength() => stream.Length;

        public void Seek(long offset) => stream.Seek(offset, SeekOrigin.Begin);

        public int Read(byte[] buffer, int offset, int count) => stream.Read(buffer, offset, count);

        public void Write(byte[] buffer, int offset, int count) => stream.Write(buffer, offset, count);
    }

    /// <summary>The local file a download writes (appended to, or from its start).</summary>
    internal sealed class LocalReadStream : StreamBase
    {
        public LocalReadStream(LocalFileInfo file, bool append)
            : base(new System.IO.FileStream(file.Path, append ? FileMode.Append : FileMode.Create, FileAccess.Write)) { }
    }

    /// <summary>The local file an upload reads.</summary>
    internal sealed class FileReadStream : StreamBase
    {
        public FileReadStream(LocalFileInfo file) : base(new System.IO.FileStream(file.Path, FileMode.Open, FileAccess.Read)) { }
    }

    /// <summary>A stream handed on (the download side).</summary>
    internal class ThrottledStream : IStreamBase
    {
        private readonly IStreamBase inner;

        public ThrottledStream(IStreamBase inner) { this.inner = inner; }

        public void Close() => inner.Close();

        public long GetLength() => inner.GetLength();

        public void Seek(long offset) => inner.Seek(offset);

        public int Read(byte[] buffer, int offset, int count) => inner.Read(buffer, offset, count);

        public void Write(byte[] buffer, int offset, int count) => inner.Write(buffer, offset, count);
    }

    /// <summary>A stream handed on (the upload side).</summary>
    internal sealed class ThrottledWriteStream : ThrottledStream
    {
        public ThrottledWriteStream(IStreamBase inner) : base(inner) { }
    }

    /// <summary>A listing pattern: Match matches a line, Replace replaces text.</summary>
    internal sealed class ListRegex
    {
        private readonly Regex regex;

        /// <summary>The flags are Java's: 2 case-insensitive, 8 multi-line, 32 dot-all.</summary>
        public ListRegex(string pattern, int flags)
        {
            RegexOptions options = RegexOptions.None;
            if ((flags & 2) != 0) options |= RegexOptions.IgnoreCase;
            if ((flags & 8) != 0) options |= RegexOptions.Multiline;
            if ((flags & 32) != 0) options |= RegexOptions.Singleline;
            regex = new Regex(pattern, options);
        }

        public ListMatch Match(string line) => new ListMatch(regex.Match(line));

        public static string Replace(string text, string oldValue, string newValue) => text.Replace(oldValue, newValue);
    }

    internal sealed class ListMatch
    {
        private readonly Match match;

        public ListMatch(Match match) { this.match = match; }

        public bool Success() => match.Success;

        public string GetGroup(int group) => match.Groups[group].Value;
    }

    /// <summary>
    /// A directory entry format (DirEntryFormat): a pattern with the groups name, size, time and dir
    /// (dir matched when the entry is a directory). Parse reads a line; GetName, GetSize, GetTime, IsDirectory give its fields.
    /// </summary>
    internal sealed class DirEntryParser
    {
        private readonly string format;
        private readonly Regex regex;
        private Match match = Match.Empty;

        public DirEntryParser(string format)
        {
            this.format = format;
            regex = new Regex(format);
        }

        public string GetFormat() => format;

        public void Parse(string line) => match = regex.Match(line);

        public string GetName() => match.Groups["name"].Value;

        public long GetSize() => match.Groups["size"].Success && match.Groups["size"].Value.Length > 0 ? long.Parse(match.Groups["size"].Value.Replace(",", "")) : 0L;

        public string GetTime() => match.Groups["time"].Value;

        public bool IsDirectory() => match.Groups["dir"].Success && match.Groups["dir"].Value.Length > 0;
    }

    internal sealed class DirEntry
    {
        public readonly string Entry, FileName, FileTime;
        public readonly bool IsDirectory;
        public readonly long FileSize;

        public DirEntry(string entry, string fileName, bool isDirectory, long fileSize, string fileTime)
        {
            Entry = entry; FileName = fileName; IsDirectory = isDirectory; FileSize = fileSize; FileTime = fileTime;
        }
    }

    /// <summary>The entries of the last listing.</summary>
    internal sealed class EntryList : ItemList<DirEntry>
    {
        public void AddEntry(DirEntry entry) => Add(entry);
    }

    /// <summary>
    /// Events raised on another thread than the session's, kept until the session's thread takes
    /// them (FireAll): AddTransferStarted, AddTransferProgress, AddTransferEnded, AddDirEntry; IsEmpty whether none wait.
    /// </summary>
    internal sealed class SyncEventQueue
    {
        private readonly FtpSession owner;
        private readonly object lockObject;
        private readonly Queue<Action> events = new Queue<Action>();

        public SyncEventQueue(FtpSession owner, object lockObject)
        {
            this.owner = owner;
            this.lockObject = lockObject;
        }

        private void Add(Action action)
        {
            lock (lockObject)
            {
                events.Enqueue(action);
                Monitor.PulseAll(lockObject);
            }
        }

        public bool IsEmpty()
        {
            lock (lockObject)
            {
                return events.Count == 0;
            }
        }

        public void FireAll()
        {
            lock (lockObject)
            {
                while (events.Count > 0)
                {
                    events.Dequeue()();
                }
                Monitor.PulseAll(lockObject);
            }
        }

        public void AddTransferStarted(int direction) => Add(() => owner.FireBeginTransferEvent(direction));

        public void AddTransferProgress(int direction, long bytes, byte[] text) => Add(() => owner.FireTransferEvent(direction, bytes, text));

        public void AddTransferEnded(int direction) => Add(() => owner.FireEndTransferEvent(direction));

        public void AddDirEntry(string entry, string fileName, bool isDirectory, long fileSize, string fileTime)
            => Add(() => owner.FireDirEntry(entry, fileName, isDirectory, fileSize, fileTime));
    }

    /// <summary>
    /// The control connection of an FTP session: the server (SetRemoteHost, SetRemotePort), the TLS start mode (GetSslStartMode: 0
    /// automatic, 1 implicit, 2 explicit, 3 none), reply lines read into O (ReadReply) and commands sent (M),
    /// the local file or streams of a transfer, the error of the running action (KR, P, x) and the
    /// config settings (o). The session raises its events through the abstract members.
    /// </summary>
    internal abstract class FtpClientBase : IConnectionBase
    {
        protected internal const int r = 1000;

        protected internal readonly object dpk;

        protected internal string O = "";

        protected internal string dsm = "";

        protected internal IStreamBase dsl = null;

        protected internal IStreamBase A = null;

        protected internal TransferProgress[] dso = { new TransferProgress(), new TransferProgress() };

        protected internal int dpm = FtpSettings.dpg;

        protected internal int drp = 0;

        protected internal int dro = 0;

        protected internal string dpu = "";

        protected internal ConnectionContext X = null;

        protected internal bool H = true;

        protected internal LineDecoder l = new LineDecoder();

        private object client;
        private object owner;
        private TcpClient connection;
        private NetworkStream networkStream;
        private Stream stream;
        private string host = "";
        private int port = 21;
        private int sslStartMode = 0;
        private bool ipv6;
        private bool keepAlive;
        private bool urgent;
        private bool acceptData = true;
        private int connectTimeout = FtpSettings.dpg;
        private int bufferSize = 65536;
        private string lastCommand = "";
        private FtpException2 pending;
        private readonly Dictionary<string, string> settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        protected FtpClientBase(object client, object lockObject)
        {
            dpk = lockObject ?? new object();
            this.client = client;
        }

        object IConnectionBase.X => owner;

        public virtual void KI(object newClient) => client = newClient;

        public abstract void Kq();

        public abstract void KC();

        internal abstract void KH();

        protected internal abstract string eA(byte[] buffer, int offset, int length);

        public abstract void FireReplyCodeReceived(string command, int replyCode, string replyText, string extra);

        public abstract void FireExceptionEvent(int code, string description);

        public abstract void FireMessageLogged(int level, string message);

        public abstract void FireBeginTransferEvent(int direction);

        public abstract void FireTransferEvent(int direction, long bytesTransferred, byte[] text);

        public abstract void FireEndTransferEvent(int direction);

        /// <summary>Closes the connection.</summary>
        public virtual void KC(bool force) => SetConnected(false);

        /// <summary>Interrupts the running action by closing the connection.</summary>
        internal virtual void KB() => SetConnected(false);

        /// <summary>Waits for events: the lock is given up meanwhile.</summary>
        internal virtual void Kp(int timeout)
        {
            if (Monitor.IsEntered(dpk))
            {
                Monitor.Wait(dpk, timeout);
            }
            else
            {
                Thread.Sleep(timeout);
            }
        }

        /// <summary>Takes the events that wait.</summary>
        public void DoEvents() => Kp(0);

        public virtual void KF(int size) => bufferSize = size;

        public int GetBufferSize() => bufferSize;

        public virtual void gW(int timeout) => connectTimeout = timeout;

        public virtual void gm(int timeout) => dpm = timeout;

        public void Li(int timeout) => dpm = timeout;

        public void SetKeepAlive(bool value)
        {
            keepAlive = value;
            if (connection != null) connection.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, value);
        }

        public void SetRemoteHost(string remoteHost) => host = remoteHost ?? "";

        public string GetRemoteHost() => host;

        public void SetRemotePort(int remotePort) => port = remotePort;

        public int GetRemotePort() => port;

        /// <summary>The server's address, once connected.</summary>
        public string GetRemoteAddress() => connection != null && connection.Connected ? ((IPEndPoint)connection.Client.RemoteEndPoint).Address.ToString() : host;

        /// <summary>This side's address on the control connection.</summary>
        internal string LocalAddress() => ((IPEndPoint)connection.Client.LocalEndPoint).Address.ToString();

        public void SetUseIpv6(bool useIpv6) => ipv6 = useIpv6;

        public bool GetUseIpv6() => ipv6;

        public void SetUseSsl(bool useSsl) => sslStartMode = useSsl ? 1 : 3;

        public int GetSslStartMode() => sslStartMode;

        public bool IsConnected() => connection != null && connection.Connected;

        /// <summary>Connects to the server or disconnects.</summary>
        public void SetConnected(bool connect)
        {
            if (!connect)
            {
                if (stream != null) stream.Close();
                if (connection != null) connection.Close();
                connection = null;
                stream = networkStream = null;
                dro = 0;
                return;
            }
            KH();
            connection = new TcpClient(ipv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork);
            if (!string.IsNullOrEmpty(dpu)) connection.Client.Bind(new IPEndPoint(IPAddress.Parse(dpu), 0));
            connection.SendTimeout = connection.ReceiveTimeout = dpm * r;
            if (!connection.ConnectAsync(host, port).Wait(connectTimeout * r))
            {
                SetConnected(false);
                throw new FtpException2(301, "Timeout.");
            }
            if (keepAlive) connection.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, true);
            stream = networkStream = connection.GetStream();
        }

        public void LX(bool connect) => SetConnected(connect);

        /// <summary>Starts TLS on the control connection.</summary>
        public void StartTls()
        {
            SslStream ssl = new SslStream(networkStream, true);
            ssl.AuthenticateAsClient(host);
            stream = ssl;
            dro = 3;
        }

        /// <summary>Goes back to the clear control connection (CCC).</summary>
        public void StopTls()
        {
            stream = networkStream;
            dro = 0;
        }

        /// <summary>Reads a reply line into O.</summary>
        public void ReadReply()
        {
            if (stream == null) throw new FtpException2(301, "Not connected.");
            MemoryStream line = new MemoryStream();
            try
            {
                int c;
                while ((c = stream.ReadByte()) >= 0 && c != '\n')
                {
                    if (c != '\r') line.WriteByte((byte)c);
                }
                if (c < 0 && line.Length == 0) throw new FtpException2(301, "Connection closed by the server.");
            }
            catch (IOException e)
            {
                throw new FtpException2(301, "Timeout: " + e.Message);
            }
            byte[] bytes = line.ToArray();
            O = eA(bytes, 0, bytes.Length);
            int code;
            if (O.Length > 3 && O[3] == ' ' && int.TryParse(O.Substring(0, 3), out code))
            {
                FireReplyCodeReceived(lastCommand, code, O.Substring(4), "");
            }
        }

        /// <summary>Sends a command line.</summary>
        public void M(string text)
        {
            lastCommand = text.Trim().Split(' ')[0];
            Lr(Encoding.UTF8.GetBytes(text));
        }

        public void Ln(bool sendUrgent) => urgent = sendUrgent;

        /// <summary>Sends bytes, as urgent data when Ln asked for it.</summary>
        public void Lr(byte[] bytes)
        {
            if (urgent && stream == networkStream)
            {
                connection.Client.Send(bytes, SocketFlags.OutOfBand);
            }
            else
            {
                stream.Write(bytes, 0, bytes.Length);
                stream.Flush();
            }
            urgent = false;
        }

        public void LL(bool accept) => acceptData = accept;

        /// <summary>Begins an action on this thread.</summary>
        public void a()
        {
            owner = LockHelper.CurrentThread();
            pending = null;
        }

        /// <summary>Ends the action: its error is thrown.</summary>
        public void x()
        {
            FtpException2 error = pending;
            pending = null;
            if (error != null) throw error;
        }

        public void KR(FtpException2 error) => pending = error;

        public FtpException2 P() => pending;

        public void mL() => urgent = false;

        public void P(string localFile) => dsm = localFile ?? "";

        public string c() => dsm;

        public void k(IStreamBase downloadStream) => A = downloadStream;

        public void E(IStreamBase uploadStream) => dsl = uploadStream;

        public LineDecoder E() => l;

        public string KS() => dpu;

        /// <summary>Reads ("Name") or sets ("Name=Value") a config setting.</summary>
        public string o(string config) => Kd(new SettingsReader(config));

        /// <summary>The settings no subclass takes are kept here.</summary>
        protected internal virtual string Kd(SettingsReader setting)
        {
            if (setting.IsQuery())
            {
                string value;
                return settings.TryGetValue(setting.Name, out value) ? value : "";
            }
            settings[setting.Name] = setting.GetUntrimmedValue();
            return "";
        }

        private string Setting(string name) => o(name);

        // The TLS settings the data connection takes over.
        public string kr() => Setting("SSLCertStore");

        public string Kd() => Setting("SSLCertStorePassword");

        public string KF() => Setting("SSLCertSubject");

        public int kC() => StringUtil2.ToInt(Setting("SSLCertStoreType"), 0);

        public string Kt() => Setting("SSLProvider");

        public string Y() => Setting("SSLAcceptServerCert");

        public string L() => Setting("SSLEnabledProtocols");

        public string mk() => Setting("SSLCipherStrength");

        public string mi() => Setting("SSLCertStorePath");

        public string mD() => Setting("SSLServerName");

        public string i() => Setting("SSLContextProtocol");
    }

    /// <summary>
    /// The data connection of an FTP session: connects to the server's passive address (r()) or
    /// listens for it (gv), and when the server opens the transfer (E()) receives into the download
    /// stream (or the events), sends the upload stream, or reads a listing line by line into the
    /// session; w is 0 while a transfer waits.
    /// </summary>
    internal sealed class DataInterface : ISecureConnection, IDisposable
    {
        private const int DataModeNone = 0, DataModeReceive = 1, DataModeSend = 2, DataModeReceiveToStream = 3;

        private readonly FtpSession owner;
        private readonly object lockObject;
        private int mode;
        private int done = 1;
        private bool transferring;
        private TcpClient connection;
        private TcpListener listener;
        private string host = "", localHost = "", portRange = "", localFileName = "";
        private int port, localPort, lastPort, connectTimeout = FtpSettings.dpg, timeout = FtpSettings.dpg, bufferSize = 65536;
        private int sslStartMode = 3, lingerTime, maxLineLength = 2048, realTimeAgeLimit;
        private bool ipv6, linger, realTimeUpload, modeZ;
        private int modeZLevel;
        private long maxTransferRate, startByte, transferred;
        private IStreamBase download, upload;
        private LineDecoder decoder = new LineDecoder();
        private ConnectionContext firewall;
        private FtpClientBase parent;
        private readonly Dictionary<string, string> sslSettings = new Dictionary<string, string>();

        public DataInterface(FtpSession owner, object lockObject)
        {
            this.owner = owner;
            this.lockObject = lockObject;
        }

        public void r(int dataMode)
        {
            mode = dataMode;
            done = dataMode == DataModeNone ? 1 : 0;
        }

        /// <summary>Connects to the server's data port (passive mode).</summary>
        public void r()
        {
            done = 0;
            connection = new TcpClient(ipv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork);
            try
            {
                if (!string.IsNullOrEmpty(localHost) || localPort > 0)
                {
                    connection.Client.Bind(new IPEndPoint(string.IsNullOrEmpty(localHost) ? IPAddress.Any : IPAddress.Parse(localHost), localPort));
                }
                if (!connection.ConnectAsync(host, port).Wait(connectTimeout * 1000))
                {
                    throw new FtpException2(301, "Timeout.");
                }
            }
            catch (Exception e) when (!(e is FtpException2))
            {
                N(false, false);
                throw new FtpException2(e);
            }
        }

        /// <summary>Listens for the server's data connection (active mode).</summary>
        public void gv(bool listen)
        {
            if (!listen) return;
            IPAddress address = string.IsNullOrEmpty(localHost) ? IPAddress.Parse(owner.LocalAddress()) : IPAddress.Parse(localHost);
            listener = new TcpListener(address, localPort);
            listener.Start();
            done = 0;
        }

        /// <summary>The port this side listens on.</summary>
        public int KI() => ((IPEndPoint)listener.LocalEndpoint).Port;

        /// <summary>The address this side listens on.</summary>
        public string KS() => ((IPEndPoint)listener.LocalEndpoint).Address.ToString();

        /// <summary>The server opened the transfer: runs it to its end.</summary>
        public void E()
        {
            if (mode == DataModeNone || iQ()) return;
            transferring = true;
            try
            {
                if (connection == null && listener != null)
                {
                    Task<TcpClient> accept = listener.AcceptTcpClientAsync();
                    if (!accept.Wait(connectTimeout * 1000)) throw new FtpException2(301, "Timeout.");
                    connection = accept.Result;
                }
                if (connection == null) throw new FtpException2(141, "No data connection.");
                connection.ReceiveTimeout = connection.SendTimeout = timeout * 1000;
                Stream stream = connection.GetStream();
                if (sslStartMode != 3)
                {
                    SslStream ssl = new SslStream(stream, false);
                    ssl.AuthenticateAsClient(host);
                    stream = ssl;
                }
                int direction = mode == DataModeSend ? 0 : 1;
                owner.FireBeginTransferEvent(direction);
                byte[] buffer = new byte[bufferSize];
                int count;
                if (mode == DataModeSend)
                {
                    while ((count = upload.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        stream.Write(buffer, 0, count);
                        transferred += count;
                        byte[] chunk = new byte[count];
                        Array.Copy(buffer, chunk, count);
                        owner.FireTransferEvent(0, transferred, chunk);
                    }
                }
                else if (mode == DataModeReceive || mode == DataModeReceiveToStream)
                {
                    while ((count = stream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        if (download != null) download.Write(buffer, 0, count);
                        transferred += count;
                        byte[] chunk = new byte[count];
                        Array.Copy(buffer, chunk, count);
                        owner.FireTransferEvent(1, transferred, chunk);
                    }
                }
                else
                {
                    MemoryStream line = new MemoryStream();
                    while ((count = stream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        for (int i = 0; i < count; i++)
                        {
                            if (buffer[i] == '\n' || line.Length >= maxLineLength)
                            {
                                Entry(line);
                            }
                            if (buffer[i] != '\n' && buffer[i] != '\r') line.WriteByte(buffer[i]);
                        }
                    }
                    Entry(line);
                }
                stream.Close();
                owner.FireEndTransferEvent(direction);
            }
            finally
            {
                transferring = false;
                N(false, false);
            }
        }

        private void Entry(MemoryStream line)
        {
            if (line.Length > 0)
            {
                byte[] bytes = line.ToArray();
                owner.HandleEntry(decoder.Decode(bytes, 0, bytes.Length), mode);
            }
            line.SetLength(0);
        }

        /// <summary>Whether a transfer runs.</summary>
        public bool im() => transferring;

        /// <summary>Takes the events that wait (the transfer runs on the session's thread).</summary>
        public void ME() => Kp(0);

        public void Kp(int milliseconds) => Thread.Sleep(milliseconds);

        /// <summary>Closes the data connection.</summary>
        public void N(bool graceful, bool force)
        {
            if (connection != null) connection.Close();
            if (listener != null) listener.Stop();
            connection = null;
            listener = null;
            done = 1;
        }

        public void KC(bool force) => N(false, force);

        public void Dispose() => KC(true);

        public bool ik() => connection != null && connection.Connected;

        /// <summary>Whether no data connection is open or listening.</summary>
        public bool iQ() => connection == null && listener == null;

        public void ko() => transferred = 0;

        public int w() => done;

        /// <summary>Lets go of the transfer's streams.</summary>
        public void h()
        {
            download = null;
            upload = null;
        }

        public void D(IStreamBase stream) => download = stream;

        public void E(IStreamBase stream) => upload = stream;

        public void V(long offset) => startByte = offset;

        public void Q(LineDecoder lineDecoder) => decoder = lineDecoder;

        public void Q(string range) => portRange = range;

        public string s() => portRange;

        public void E(int port) => lastPort = port;

        public int M() => lastPort;

        public void M(string fileName) => localFileName = fileName;

        public void b(bool useIpv6) => ipv6 = useIpv6;

        public void KZ(string address) => localHost = address ?? "";

        public void gy(int port) => localPort = port;

        public void Ys(ConnectionContext context) => firewall = context;

        public void Yb(string remoteHost) => host = remoteHost;

        public void YZ(int remotePort) => port = remotePort;

        public void YK(int mode) => sslStartMode = mode;

        public bool kp() => sslStartMode != 3;

        public void KF(int size) => bufferSize = size;

        public void gW(int seconds) => connectTimeout = seconds;

        public void gm(int seconds) => timeout = seconds;

        public void E(bool useModeZ, int level)
        {
            modeZ = useModeZ;
            modeZLevel = level;
        }

        public bool iJ() => linger;

        public void LK(bool value) => linger = value;

        public int it() => lingerTime;

        public void Lo(int value) => lingerTime = value;

        public int ip() => maxLineLength;

        public void LD(int value) => maxLineLength = value;

        public bool D() => realTimeUpload;

        public void x(bool value) => realTimeUpload = value;

        public int c() => realTimeAgeLimit;

        public void G(int value) => realTimeAgeLimit = value;

        public long iV() => maxTransferRate;

        public void La(long value) => maxTransferRate = value;

        public void Yn(bool value) { }

        public void YD(FtpClientBase session) => parent = session;

        // The TLS settings taken over from the control connection.
        public void YP(string value) => sslSettings["SSLCertStore"] = value;

        public void Kg(string value) => sslSettings["SSLCertStorePassword"] = value;

        public void Kt(string value) => sslSettings["SSLCertSubject"] = value;

        public void Ya(int value) => sslSettings["SSLCertStoreType"] = value.ToString();

        public void KS(string value) => sslSettings["SSLProvider"] = value;

        public void u(string value) => sslSettings["SSLAcceptServerCert"] = value;

        public void h(string value) => sslSettings["SSLEnabledProtocols"] = value;

        public void P(string value) => sslSettings["SSLCipherStrength"] = value;

        void ISecureConnection.E(string value) => sslSettings["SSLCertStorePath"] = value;

        public void w(string value) => sslSettings["SSLServerName"] = value;

        public void i(string value) => sslSettings["SSLContextProtocol"] = value;

        public string o(string config)
        {
            SettingsReader setting = new SettingsReader(config);
            string value;
            if (setting.IsQuery()) return sslSettings.TryGetValue(setting.Name, out value) ? value : "";
            sslSettings[setting.Name] = setting.GetUntrimmedValue();
            return "";
        }
    }
}

/*
 * Defines three helpers around FirewallTcpClient. ForwardingConnection forwards each overridden
 * TcpConnection callback straight to one driver method. DigestAuthenticator holds the state of one
 * Digest authentication exchange: credentials and request details are set first, then
 * ParseChallenge reads the challenge, then BuildAuthorizationHeader produces the header text,
 * computing the response along the way. ActionDispatcher keeps one pending driver call with its
 * arguments and runs it later, under the driver's lock, when Execute is called.
 */
using System;

namespace SshTransport
{
    /// <summary>
    /// Holds no logic of its own. Each override calls exactly one driver method with the same
    /// arguments, so any behaviour change belongs in FirewallTcpClient.
    /// </summary>
    internal sealed class ForwardingConnection : TcpConnection
    {
        /// <summary>
        /// A typed copy of the driver passed to the base constructor, so the overrides can call
        /// FirewallTcpClient members directly.
        /// </summary>
        private FirewallTcpClient driver;

        public ForwardingConnection(FirewallTcpClient driver, System.Net.Sockets.Socket socket, object owner)
            : base(driver, socket, owner)
        {
            this.driver = driver;
        }

        public override void SendRequest(CryptoWrapException packet)
        {
            driver.OnConnectionCompleted(packet);
        }

        public override void ReceiveResponse(CryptoWrapException packet)
        {
            driver.OnConnectFailed(packet);
        }

        public override void WriteBuffer(byte[] buffer, bool firstPacketInStatement)
        {
            driver.ProcessIncomingData(buffer, firstPacketInStatement);
        }

        public override void CompleteRequest(CryptoWrapException packet)
        {
            driver.OnDisconnectError(packet);
        }

        public override void Disconnect()
        {
            driver.CheckHandshakeComplete();
        }

        public override void Flush()
        {
            driver.ResetPending();
        }

        public override void SendChunk(int count, byte[] buffer)
        {
            driver.OnRawEvent(count, buffer);
        }
    }

    /// <summary>
    /// Calls must follow this order: SetCredentials and SetRequestInfo, then ParseChallenge, then
    /// BuildAuthorizationHeader. The header is empty until both a username and a nonce are present.
    /// </summary>
    internal sealed class DigestAuthenticator
    {
        private string realm = "";
        private string qop = "";
        private string nonce = "";
        private string opaque = "";
        private string algorithm = "";
        private string cnonce = "";
        private int nc = 0;
        private string uid = "";
        private string pw = "";
        private string uri = "";
        private string method = "";
        private byte[] body = new byte[0];

        /// <summary>
        /// Clears only the challenge-derived state and restores the default algorithm. Credentials
        /// and request details survive, so a new challenge can reuse them.
        /// </summary>
        public void Reset()
        {
            realm = "";
            qop = "";
            nonce = "";
            opaque = "";
            algorithm = "MD5";
            cnonce = "";
            nc = 0;
        }

        /// <summary>
        /// Runs Reset first, then also clears credentials and request data. After construction the
        /// algorithm is therefore "MD5", not the empty field initializer.
        /// </summary>
        public void Initialize()
        {
            Reset();

            uid = "";
            pw = "";
            uri = "";
            method = "";
            body = new byte[0];
        }

        public DigestAuthenticator()
        {
            Initialize();
        }

        public void SetCredentials(string username, string password)
        {
            uid = username;
            pw = password;
        }

        public void SetRequestInfo(string method, string uri, byte[] body)
        {
            this.method = method;
            this.uri = uri;
            this.body = body;
            // A null body becomes an empty array, so auth-int hashing always has bytes to work on.
            if (this.body == null)
                this.body = new byte[0];
        }

        public void ParseChallenge(string challenge)
        {
            // Reset empties cnonce and zeroes nc, so each challenge starts a fresh nonce-count
            // sequence.
            Reset();

            qop = ExtractParameter(challenge, "qop");
            algorithm = ExtractParameter(challenge, "algorithm");
            if (algorithm.Length == 0)
                algorithm = "MD5";
            realm = ExtractParameter(challenge, "realm");
            nonce = ExtractParameter(challenge, "nonce");
            opaque = ExtractParameter(challenge, "opaque");

            // qop may list several options separated by commas. Only the first "auth" or
            // "auth-int" is kept. If neither appears, qop ends up empty and the header omits it.
            if (qop.Length > 0)
            {
                String[] items = StringHelper.r(qop, ",", true);
                qop = "";
                for (int i = 0; i < items.Length; i++)
                {
                    if (items[i].Equals("auth") || items[i].Equals("auth-int"))
                    {
                        qop = items[i];
                        break;
                    }
                }
            }

            if (qop.Length > 0 && !cnonce.StartsWith("*"))
            {
                // The client nonce is built from the challenge fields plus the current time in
                // milliseconds, then hashed. Two challenges parsed at different moments therefore
                // get different cnonces.
                cnonce = qop + algorithm + realm + nonce
                    + opaque + ArrayUtil.NowMillis();
                cnonce = HashHex(6, cnonce);
                nc = 0;
            }
        }

        public String ComputeResponse()
        {
            // Stays -1 when the algorithm does not start with "MD5". In that case a1 remains
            // empty.
            int digestType = -1;

            String a2 = cnonce;
            // A leading asterisk on cnonce is dropped before the value is used in the hash.
            if (a2.StartsWith("*"))
                a2 = PathHelpers.SubstringFrom(a2, 1);

            String a1 = "";

            if (algorithm.StartsWith("MD5"))
            {
                digestType = 6;

                a1 = this.uid + ":" + realm + ":" + this.pw;
                // For MD5-sess, a1 becomes the hash of user:realm:password joined with the nonce
                // and cnonce.
                if (algorithm.Equals("MD5-sess"))
                {
                    a1 = HashHex(digestType, a1) + ":" + nonce + ":" + a2;
                }
            }

            String a2_1 = method + ":" + uri;

            if (PathHelpers.EqualsIgnoreCase(qop, "auth-int"))
            {
                a2_1 = a2_1 + ":" + HashHex(digestType, StringHelper.D(body));
            }

            String x = nonce + ":";

            if (qop.Length > 0)
            {
                // Uses the current nc value. BuildAuthorizationHeader increments nc before calling
                // here, so the count in the response matches the nc written in the header.
                String nc = StringHelper.D(StringHelper.K(8, StringHelper.T(this.nc, 4)));
                x = x + nc + ":" + a2 + ":" + qop + ":";
            }

            x = x + HashHex(digestType, a2_1);
            // The result is the hash of "hash(a1):nonce:nc:cnonce:qop:hash(a2_1)". When qop is
            // empty it is the hash of "hash(a1):nonce:hash(a2_1)".
            x = HashPair(digestType, HashHex(digestType, a1), x);

            String digest = x;

            return digest;
        }

        public String BuildAuthorizationHeader()
        {
            if ((this.uid.Length == 0) || (this.nonce.Length == 0))
            {
                return "";
            }

            TextBuffer sb = new TextBuffer("Digest username=\"" + this.uid + "\"");
            sb.Append(", realm=\"" + realm + "\"");

            if (qop.Length > 0)
                sb.Append(", qop=\"" + qop + "\"");

            sb.Append(", algorithm=\"" + algorithm + "\"");
            sb.Append(", uri=\"" + uri + "\"");
            sb.Append(", nonce=\"" + nonce + "\"");

            // nc is incremented on every call, so a first header carries count 1 and a second
            // header for the same challenge carries count 2. The increment must stay before
            // ComputeResponse.
            byte[] ncBytes = StringHelper.K(8, StringHelper.T(this.nc = this.nc + 1, 4));
            sb.Append(", nc=" + StringHelper.D(ncBytes));

            String a2 = this.cnonce;
            if (a2.StartsWith("*"))
                a2 = PathHelpers.SubstringFrom(a2, 1);
            // cnonce is always written, even when qop is empty.
            sb.Append(", cnonce=\"" + a2 + "\"");

            sb.Append(", response=\"" + this.ComputeResponse() + "\"");

            if (this.opaque.Length > 0)
                sb.Append(", opaque=\"" + this.opaque + "\"");

            String header = sb.ToString();

            return header;
        }

        /// <summary>
        /// For example, with challenge realm="x", nonce="abc" and parameter "realm", offset moves
        /// past `realm="` and quote becomes 1. The closing quote drops quote to 0. The comma then
        /// sets endOffset to its index, and since the character before it is a quote, endOffset
        /// steps back onto that quote.
        /// </summary>
        private static String ExtractParameter(String challenge, String parameter)
        {
            int offset = 0;
            int endOffset = -1;
            int quote = 0;

            // Returns the first match only. A missing parameter yields an empty string.
            offset = challenge.IndexOf(parameter + "=");
            if (offset == -1)
                return "";

            offset += parameter.Length + 1;
            if (challenge[offset] == '"')
                offset += ++quote;

            for (int i = offset; i < challenge.Length; i++)
            {
                switch (challenge[i])
                {
                    case ',':
                        // A comma inside an open quote (quote above 0) does not end the value.
                        if (quote == 0)
                            endOffset = i;
                        if ((endOffset > 0) && (challenge[endOffset - 1] == '"'))
                            endOffset--;
                        break;
                    case '"':
                        quote--;
                        break;
                    default:
                        break;
                }

                if (endOffset != -1)
                    break;
            }
            if (endOffset == -1)
                endOffset = challenge[challenge.Length - 1] == '"' ? challenge.Length - 1 : challenge.Length;

            return PathHelpers.SubstringBetween(challenge, offset, endOffset);
        }

        private static String HashHex(int digestType, String value)
        {
            // The text goes through KK, then K with the digest type, then K with 8, and D turns
            // the resulting bytes back into a string.
            byte[] result = StringHelper.KK(value);
            result = StringHelper.K(digestType, result);
            result = StringHelper.K(8, result);
            String str = StringHelper.D(result);
            return str;
        }

        private static String HashPair(int digestType, String left, String right)
        {
            String str = HashHex(digestType, left + ":" + right);
            return str;
        }
    }

    /// <summary>
    /// Holds at most one pending action. Each Schedule call overwrites delayedType and the
    /// arguments it stores, so the latest one wins. Fields left from an earlier schedule stay in
    /// place until they are overwritten.
    /// </summary>
    internal sealed class ActionDispatcher
    {
        private FirewallTcpClient driver;
        private object sync;
        private int delayedType;

        private ConnectionException packet;
        private string line;
        private object v1;
        private object v2;
        private byte[] buffer;
        private string serverCharSet;
        private string host;
        private string schema;
        private bool[] attribs;

        internal ActionDispatcher(FirewallTcpClient driver)
        {
            this.driver = driver;
            // Shares the driver's bza object as its lock, so Execute runs in step with other code
            // that locks on it.
            sync = driver.bza;
        }

        internal void ScheduleSend(ConnectionException packet)
        {
            delayedType = 4;
            this.packet = packet;
        }

        internal void ScheduleCreate(string line, ConnectionException read)
        {
            delayedType = 7;
            this.line = line;
            this.packet = read;
        }

        internal void ScheduleReceive(ConnectionException packet)
        {
            delayedType = 5;
            this.packet = packet;
        }

        internal void ScheduleUpload(byte[] buffer, string serverCharSet, string host, string schema,
            bool[] attribs)
        {
            delayedType = 3;
            this.buffer = buffer;
            this.serverCharSet = serverCharSet;
            this.host = host;
            this.schema = schema;
            this.attribs = attribs;
        }

        internal void ScheduleRemove(string host)
        {
            delayedType = 2;
            this.host = host;
        }

        internal void ScheduleClose(ConnectionException p)
        {
            delayedType = 8;
            this.packet = p;
            v1 = null;
            v2 = null;
        }

        internal void Execute()
        {
            int savedDT;

            lock (sync)
            {
                savedDT = delayedType;
                // delayedType is cleared before dispatching, so IsIdle reports true while the
                // driver call runs. A Schedule call made from inside that call is kept for the
                // next Execute.
                delayedType = 0;

                switch (savedDT)
                {
                    case 2:
                        driver.NotifyEventInternal(host);
                        break;
                    case 3:
                        driver.SelectClientCertificate(buffer, serverCharSet, host, schema,
                           attribs);
                        break;
                    case 6:
                        driver.FinishSslClose(packet, v1, v2);
                        break;
                    case 8:
                        driver.OnSslHandshakeComplete(packet);
                        break;
                    case 4:
                        driver.OnConnectResult(packet);
                        break;
                    case 7:
                        driver.ReportStatus(line, packet);
                        break;
                    case 5:
                        driver.OnDisconnected(packet);
                        break;
                    // A delayedType of 0 (nothing scheduled) or any unmatched value does nothing.
                    // CollectionHelper.U is still called on the lock object.
                    default:
                        break;
                }

                CollectionHelper.U(sync);
            }
        }

        internal bool IsIdle()
        {
            // True only when nothing is scheduled, or after Execute has consumed the pending
            // action.
            bool fire = delayedType == 0;
            return fire;
        }
    }
}

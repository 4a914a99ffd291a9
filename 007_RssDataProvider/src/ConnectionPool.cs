/*
 * Hands out connections from per-key pools, caps how many connections each pool opens, and closes
 * idle ones on a timer; it also turns server error responses into error results and attaches a
 * channel sink and source to a host. Acquire finds or creates a pool with GetPool under a registry
 * lock. The pool's TakeConnection then either creates a connection while its open count is under
 * the limit, or waits on a semaphore for one that has been put back in its queue. Release
 * re-queues a connection with a fresh idle deadline, Return closes it and removes it from the
 * count, and connections without a key are simply closed. A timer created in the static
 * constructor runs CleanupIdle every two seconds, asking each pool to close expired or dead queued
 * connections, while ResponseParser picks a JSON or XML reader from the content type and collects
 * error text.
 */
using System;
using System.Collections;
using System.Threading;

namespace RssDataProvider {
    /// <summary>
    /// <para>
    /// Keeps one connection pool per key and periodically closes idle connections.
    /// </para>
    /// </summary>
    internal class ConnectionPoolRegistry {
        /// <summary>
        /// Milliseconds between cleanup sweeps; used as both the timer's first delay and its
        /// period.
        /// </summary>
        private static readonly int cleanupInterval;

        /// <summary>
        /// Per-pool cap on open connections, passed to each new ConnectionPool and used there as
        /// the semaphore ceiling.
        /// </summary>
        private static readonly int maxPoolSize;
        /// <summary>
        /// Idle time added to the current time when a connection is released, giving its expiry.
        /// </summary>
        private static long maxIdleTime;

        /// <summary>
        /// The single registry, created lazily by GetInstance; the static constructor creates it
        /// first so it can bind the timer callback.
        /// </summary>
        private static ConnectionPoolRegistry instance;
        private static object syncRoot;

        /// <summary>
        /// Held in a static field so the timer stays referenced and keeps firing instead of being
        /// collected.
        /// </summary>
        private static System.Threading.Timer cleanupTimer;
        /// <summary>
        /// Last id handed out by NextId; it starts at 0, so the first id is 1.
        /// </summary>
        private static int lastId;

        static ConnectionPoolRegistry() {
            cleanupInterval = 2000;

            maxPoolSize = 1000;
            maxIdleTime = /* 3 minutes in milli-seconds */180000;

            // Must be assigned before the timer line below, because GetInstance locks on it and
            // locking on a null object throws.
            syncRoot = new object();

            lastId = 0;
            // GetInstance runs here, so the registry exists before any caller asks for it. The
            // callback is bound to that instance's CleanupIdle and fires on a thread-pool thread
            // after 2000 ms, then every 2000 ms.
            cleanupTimer = new System.Threading.Timer(new System.Threading.TimerCallback(GetInstance().CleanupIdle), null, cleanupInterval, cleanupInterval);
        }

        /// <summary>
        /// Double-checked creation: the unlocked null test skips the lock once the instance exists,
        /// and the second test inside the lock stops two threads that both saw null from creating
        /// two registries.
        /// </summary>
        public static ConnectionPoolRegistry GetInstance() {
            if (instance == null) {
                lock (syncRoot) {
                    if (instance == null) {
                        instance = new ConnectionPoolRegistry();
                    }
                }
            }

            return instance;
        }

        /// <summary>
        /// Guards the pools map. It is held by GetPool and for a whole sweep in CleanupIdle, so
        /// pool lookups wait while a sweep runs.
        /// </summary>
        private readonly object poolLock = new object();
        private ColumnMap<string, ConnectionPool> pools = new ColumnMap<string, ConnectionPool>();

        private ConnectionPoolRegistry() {
        }

        public static string BuildKey(string url, string account, string contentCacheKey, string authContentCacheKey) {
            JsonBuilder builder = new JsonBuilder();
            builder.Append("U>");

            System.Uri uri = new System.Uri(url);
            builder.Append(uri.Scheme).Append("://").Append(uri.Host).Append(":").Append(uri.Port);
            if (account != null && account.Length > 0) {
                builder.Append("&A>").Append(account);
            }

            // Only the hash codes of the cache keys go into the key, not their text, so two cache
            // keys with equal hash codes share a pool.
            if (contentCacheKey != null && contentCacheKey.Length > 0) {
                builder.Append("&C>").Append((contentCacheKey.GetHashCode() + "").ToString());
            }

            if (authContentCacheKey != null && authContentCacheKey.Length > 0) {
                builder.Append("&CS>").Append(authContentCacheKey.GetHashCode());
            }

            return builder.ToString();
        }

        /// <summary>
        /// Thread-safe id source shared by pooled and unpooled connections, so ids are unique
        /// across all pools.
        /// </summary>
        public static int NextId() {
            return System.Threading.Interlocked.Increment(ref lastId);
        }

        /// <summary>
        /// <para>
        /// Gets a connection from the pool of the given key, or a new unpooled
        /// connection. Returns null if the pool has no connection available.
        /// </para>
        /// </summary>
        /// <returns>the connection</returns>
        public PooledConnection Acquire(string key, bool pooled) {
            // each provider has its own pool
            PooledConnection connection = null;
            // A pooled request may wait up to the pool's wait timeout inside TakeConnection and
            // still get null when the pool is at its limit.
            if (pooled) {
                ConnectionPool pool = GetPool(key);
                connection = pool.TakeConnection();
            } else {
                // Unpooled connections get a null key, which makes Release and Return close them
                // instead of handing them to a pool.
                connection = new PooledConnection(null, NextId());
            }

            if (connection != null) {
                connection.MarkInUse();
            }

            return connection;
        }

        /// <summary>
        /// <para>
        /// Returns a connection to its pool.
        /// </para>
        /// </summary>
        /// <param name="connection"></param>
        public void Release(PooledConnection connection) {
            // An empty or null key marks a connection from the unpooled branch of Acquire.
            string key = connection.GetKey();
            if (key == null || key.Length == 0) {
                connection.Close(); // don't put it in the pool -- just close it
            } else {
                ConnectionPool pool = GetPool(key);
                // ReturnConnection re-queues the connection with a fresh idle deadline. A closed
                // connection, or one whose URL no longer yields this pool's key, is closed there
                // instead.
                pool.ReturnConnection(connection);
            }
        }

        /// <summary>
        /// Unlike Release, this never re-queues: a keyed connection is closed through its pool,
        /// which also lowers the pool's open count so a new connection can be created in its place.
        /// </summary>
        public void Return(PooledConnection connection) {
            string key = connection.GetKey();
            if (key == null || key.Length == 0) {
                connection.Close();
                return;
            }

            ConnectionPool pool = GetPool(key);
            pool.DiscardConnection(connection);
        }

        /// <summary>
        /// Looks up or creates the pool for a key under poolLock, so two threads asking for a new
        /// key at the same time get the same pool. A new pool gets the registry's idle time and
        /// size cap.
        /// </summary>
        private ConnectionPool GetPool(string key) {
            ConnectionPool pool;

            lock (this.poolLock) {
                if (pools.ContainsKey(key)) {
                    pool = pools.Get(key);
                } else {
                    pool = new ConnectionPool(key, maxIdleTime, maxPoolSize);
                    pools.Put(key, pool);
                }
            }

            return pool;
        }

        /// <summary>
        /// <para>
        /// A timer task to close connections that have exceeded their max
        /// idle time.
        /// </para>
        /// </summary>
        public void CleanupIdle(object state) {
            // The lock spans every pool, so a slow EvictExpired on one pool delays the other
            // pools' sweeps and every GetPool call.
            lock (this.poolLock) {
                if (pools.Count == 0) {
                    return;
                }

                System.Collections.ICollection values = pools.Values;
                foreach (object value in values) {
                    ((ConnectionPool)value).EvictExpired();
                }
            }
        }
    }

    /// <summary>
    /// <para>
    /// A synchronized pool of connections with a fixed upper limit for
    /// connections to one server or provider.
    /// </para>
    /// </summary>
    internal sealed class ConnectionPool {
        /// <summary>
        /// <para>
        /// The queue of idle connections available for reuse.
        /// </para> 
        /// </summary>
        private readonly System.Collections.Generic.Queue<PooledConnection> queue = new System.Collections.Generic.Queue<PooledConnection>();

        /// <summary>
        /// <para>
        /// The key identifying this pool.
        /// </para>
        /// </summary>
        private string key;

        /// <summary>
        /// <para>
        /// Maximum idle connection time.
        /// </para>
        /// </summary>
        private long maxIdleTime;

        /// <summary>
        /// <para>
        /// Maximum number of connections to be opened to one server.
        /// </para>
        /// </summary>
        private int maxConnections;

        /// <summary>
        /// <para>
        /// Time (ms) to wait when trying to remove a connection from the pool.
        /// </para>
        /// </summary>
        private int waitTimeout;

        /// <summary>
        /// <para>
        /// Size of pool queue, aka number of connections idled out.
        /// </para>
        /// </summary>
        private int queuedCount;

        /// <summary>
        /// <para>
        /// Current number of connections in the pool. Sum of connections idled out and
        /// open connections.
        /// </para>
        /// </summary>
        private int openCount;

        /// <summary>
        /// <para>
        /// Counting semaphore, released when a connection is put back in the
        /// queue and acquired when a connection is taken from it.
        /// </para>
        /// </summary>
        private System.Threading.Semaphore available;

        /// <summary>
        /// Starts with no queued and no open connections; connections are made on demand by
        /// TakeConnection.
        /// </summary>
        public ConnectionPool(string key, long maxIdleTime, int maxConnections) {
            this.key = key;
            this.maxIdleTime = maxIdleTime;
            this.maxConnections = maxConnections;
            this.queuedCount = 0;
            openCount = 0;

            // An initial count of 0 means Poll blocks until PutBack releases a permit. Each permit
            // stands for one queued connection, with maxConnections as the ceiling.
            available = new System.Threading.Semaphore(0, maxConnections);
            // Milliseconds that TakeConnection waits in Poll when it cannot create a connection
            // right away.
            this.waitTimeout = 1000;
        }

        /// <summary>
        /// <para>
        /// Gets the key of this pool.
        /// </para>
        /// </summary>
        public string GetKey() {
            return this.key;
        }

        /// <summary>
        /// <para>
        /// Retrieves a connection from the pool if one is available, if not then
        /// it creates a new connection. Returns null if max connection size 
        /// is reached.
        /// </para>
        /// </summary>
        public PooledConnection TakeConnection() {
            // Tries, in order: create when the queue is empty and under the limit; otherwise wait
            // up to waitTimeout for a queued connection; drop it if it is no longer open; then try
            // creating again. With a limit of 2, two connections in use and none queued, the call
            // waits about 1000 ms in Poll and returns null if none comes back.
            PooledConnection connection = null;

            // get exising connection or create a new one.
            if (this.queuedCount == 0) {
                if (openCount < maxConnections) {
                    connection = Create();
                }
            }

            if (connection == null) {
                connection = Poll(this.waitTimeout);
            }

            if (connection != null) {
                // A queued connection can close while idle. Close also lowers openCount, which may
                // free room for the Create below.
                if (!connection.IsOpen()) {
                    Close(connection);
                    connection = null;
                }
            }

            if (connection == null) {
                if (openCount < maxConnections) {
                    connection = Create();
                }
            }

            return connection;
        }

        /// <summary>
        /// <para>
        /// Returns a previously retrieved connection after use to pool.
        /// </para>
        /// </summary>
        public void ReturnConnection(PooledConnection connection) {
            PutBack(connection, true);
        }

        /// <summary>
        /// <para>
        /// Closes the connection. This method is called when the connection
        /// is bad and we want to remove it from the pool.
        /// </para>
        /// </summary>
        public void DiscardConnection(PooledConnection connection) {
            Close(connection);
        }

        /// <summary>
        /// <para>
        /// A timer task which wakes up periodically and closes connections
        /// that have expired or are no longer usable.
        /// </para>
        /// </summary>
        public void EvictExpired() {
            // The count is fixed up front so each connection queued at the start is examined about
            // once. Those put back go to the tail and are not looked at again in this sweep.
            int count = this.queuedCount;
            for (int i = 0; i < count; i++) {
                if (this.queuedCount > 0) {
                    try {
                        // Waits at most 1 ms, so the sweep does not stall when another thread has
                        // taken the connection in the meantime.
                        PooledConnection connection = Poll(1);
                        if (connection != null) {
                            // Closed when its expiry is before now or it is no longer open; the
                            // rest are put back without a deadline computed from maxIdleTime.
                            if (connection.GetExpiry() < ArrayUtil.NowMillis() || !connection.IsOpen()) {
                                Close(connection);
                            } else {
                                PutBack(connection, false);
                            }
                        }
                    } catch (System.Exception) {
                        // ignore
                    }
                }
            }
        }

        /// <summary>
        /// Shared by ReturnConnection, which renews the expiry, and EvictExpired, which does not.
        /// </summary>
        private void PutBack(PooledConnection connection, bool renewExpiry) {
            // Puts back a connection to the queue; the connection gets closed
            // instead if it is no longer usable or cannot be reused.

            string url = connection.GetUrl();
            // With an idle time of 180000 ms and a current time of 1000000, the renewed expiry is
            // 1180000; without renewal, -1 is passed to MarkIdle.
            long expiry = renewExpiry ? ArrayUtil.NowMillis() + maxIdleTime : -1;

            // The open check comes before MarkIdle, so a dead connection is closed and counted out
            // rather than queued.
            if (!connection.IsOpen()) {
                Close(connection);
                return;
            }

            // reset keep alive time
            connection.MarkIdle(expiry);

            // make sure the underlying connection is reusable and if not
            // disconnect it.
            bool reusable = true;
            string poolKey;
            try {
                // Rebuilds a key from the connection's URL alone, with no account or cache parts,
                // and compares it with this pool's key through JsonText.b. A false result, or any
                // exception such as an unparsable URL, closes the connection.
                poolKey = ConnectionPoolRegistry.BuildKey(url, null, null, null);
                bool matches = JsonText.b(this.key, poolKey, true);
                if (!matches) {
                    reusable = false;
                }
            } catch (System.Exception) {
                reusable = false;
            }
            if (!reusable) {
                Close(connection);
                return;
            }

            // the connection is put at the end of the queue as the most
            // recently used connection.

            System.Collections.Generic.Queue<PooledConnection> queueLock;
            // Enqueue, count increment and permit release happen inside one lock, in that order. A
            // thread woken by the permit then always finds an item to dequeue, and queuedCount
            // tracks the queue.
            lock (queueLock = this.queue) {
                connection.SetUrl(url);
                queue.Enqueue(connection);
                System.Threading.Interlocked.Increment(ref this.queuedCount);
                available.Release();
            }
        }

        /// <summary>
        /// Claims a queued connection by first taking a semaphore permit, then dequeuing under the
        /// queue lock. A timeout of zero or less waits in 20 ms steps until a permit arrives; a
        /// positive timeout gives up and returns null once the deadline passes.
        /// </summary>
        private PooledConnection Poll(int timeout) {
            // return a connection if one is available in queue,
            // otherwise return null.

            bool acquired = false;
            PooledConnection connection = null;
            long deadline = timeout + ArrayUtil.NowMillis();

            // With timeout 1000 and no permit, the first WaitOne lasts 1000 ms, the deadline has
            // then passed, and the loop ends with acquired false. An interrupted wait is retried
            // until the deadline.
            while (timeout <= 0 || (timeout > 0 && deadline > ArrayUtil.NowMillis())) {
                try {
                    if (timeout <= 0) {
                        acquired = available.WaitOne(/*pollTimeOut=*/20);
                    } else {
                        acquired = available.WaitOne(timeout);
                    }

                    if (acquired) {
                        break;
                    }
                } catch (System.Threading.ThreadInterruptedException) {
                    // ignore
                }
            }

            // Dequeue happens only after a permit, because permits equal queued items and Dequeue
            // on an empty queue throws InvalidOperationException.
            if (acquired) {
                System.Collections.Generic.Queue<PooledConnection> queueLock;
                lock (queueLock = queue) {
                    System.Threading.Interlocked.Decrement(ref this.queuedCount);
                    connection = queue.Dequeue();
                }
            }

            return connection;
        }

        /// <summary>
        /// Used for both queued and checked-out connections. Lowering openCount lets TakeConnection
        /// create a replacement once the count drops below the limit.
        /// </summary>
        private void Close(PooledConnection connection) {
            // decrement the total reamining count
            System.Threading.Interlocked.Decrement(ref openCount);
            connection.Close();
        }

        /// <summary>
        /// <para>
        /// Creates a new connection and counts it as open.
        /// </para>
        /// </summary>
        /// <returns></returns>
        private PooledConnection Create() {
            // The connection is counted before it exists. Its id comes from the registry's shared
            // counter, and its key ties it back to this pool for Release.
            System.Threading.Interlocked.Increment(ref openCount);
            return new PooledConnection(this.GetKey(), ConnectionPoolRegistry.NextId());
        }
    }

    /// <summary>
    /// Parses error responses from the server into an error result.
    /// </summary>
    internal class ResponseParser {
        /// <summary>
        /// Paths whose values become the bracketed code prefix of the message; set by LoadOptions.
        /// </summary>
        protected internal ColumnList<string> PrimaryNames;
        /// <summary>
        /// Paths whose values are appended to the message as sentences.
        /// </summary>
        protected internal ColumnList<string> SecondaryNames;
        /// <summary>
        /// Configured error responses, each with a path, a code and a match mode, tried in order;
        /// the first match wins.
        /// </summary>
        protected internal ColumnList<ErrorResult> Responses;

        private string charset = "utf-8";
        private XmlReaderWrapper xmlReader = null;
        private JsonNavigator jsonNavigator = null;
        /// <summary>
        /// Last non-empty primary value found; kept across Parse calls, like message and
        /// seenMessages.
        /// </summary>
        private string errorCode = null;

        /// <summary>
        /// message and seenMessages are only ever added to, so repeated Parse calls on one parser
        /// add to the same message.
        /// </summary>
        private JsonBuilder message = new JsonBuilder();
        internal ColumnList<string> seenMessages = new ColumnList<string>();
        /// <summary>
        /// Chooses CollectText over FindFirstText when a secondary path has no direct value; starts
        /// false.
        /// </summary>
        private bool joinAll = false;

        /// <summary>
        /// A part of the content type that starts with charset and splits into exactly two pieces
        /// on = supplies the charset; otherwise utf-8 stays. The reader is chosen by substring,
        /// with json tested before xml; a type with neither leaves both readers null, so Parse
        /// returns null.
        /// </summary>
        public ResponseParser(string contentType, HttpRequestOptions options) {
            if (!JsonText.IsNullOrEmpty(contentType)) {
                string[] parts = JsonText.Split(contentType, true, ";");
                string value = null;
                for (int i = 0; i < parts.Length; i++) {
                    if (parts[i].StartsWith("charset")) {
                        string[] pair = JsonText.Split(parts[i], true, "=");
                        if (pair.Length == 2) {
                            value = pair[1];
                        }
                    }
                }

                if (!JsonText.IsNullOrEmpty(value)) {
                    this.charset = value;
                }

                if (contentType.IndexOf("json") > -1) {
                    this.jsonNavigator = new JsonNavigator();
                    this.jsonNavigator.D(true);
                    this.jsonNavigator.k("CacheContent=False");
                    this.jsonNavigator.k("Charset=" + this.charset);
                } else if (contentType.IndexOf("xml") > -1) {
                    this.xmlReader = new XmlReaderWrapper();
                    this.xmlReader.SetIgnoreComments(true);
                    this.xmlReader.ReadSetting("CacheContent=False");
                    this.xmlReader.ReadSetting("Charset=" + this.charset);
                }
            }

            // Runs even for an empty content type, so the path lists are set before any
            // evaluation.
            this.LoadOptions(options);
        }

        public string GetMessage() {
            return this.message.ToString();
        }

        /// <summary>
        /// Decodes length bytes from offset with the charset, hands the text to whichever reader
        /// was chosen, then evaluates. Any exception while decoding, reading or evaluating yields
        /// null, as does having no reader.
        /// </summary>
        public ErrorResult Parse(byte[] data, int offset, int length) {
            try {
                string text = JsonText.GetString(data, offset, length, this.charset);
                if (this.jsonNavigator != null) {
                    this.jsonNavigator.B(text);
                } else if (this.xmlReader != null) {
                    this.xmlReader.StartElement(text);
                } else {
                    return null;
                }
                return Evaluate();
            } catch (System.Exception) {
                // ignore
            }

            return null;
        }

        /// <summary>
        /// Maps only 429, 502, 503, 504 and 524 to a result whose code is the status as text; any
        /// other status returns null.
        /// </summary>
        public ErrorResult CreateStatusError(int statusCode) {
            ErrorResult error = null;
            if (statusCode == 429) {
                error = new ErrorResult(System.Convert.ToString(429), "Too many requests");
            } else if (statusCode == 502) {
                error = new ErrorResult(System.Convert.ToString(502), "Bad Gateway");
            } else if (statusCode == 503) {
                error = new ErrorResult(System.Convert.ToString(503), "Service Unavailable");
            } else if (statusCode == 504) {
                error = new ErrorResult(System.Convert.ToString(504), "Gateway Timeout");
            } else if (statusCode == 524) { // cloudflare timeout error code
                error = new ErrorResult(System.Convert.ToString(524), "A Timeout Occurred");
            }

            return error;
        }

        private ErrorResult Evaluate() {
            if (this.jsonNavigator != null) {
                return EvaluateJson();
            } else if (this.xmlReader != null) {
                return EvaluateXml();
            }

            return null;
        }

        /// <summary>
        /// Makes three passes over the current document: find the first configured response whose
        /// path value matches its code, prefix primary values, then append secondary values. A
        /// result is built only when a response matched. Its code is the last primary value, or the
        /// matched response's code when none was found, and its message is all text gathered so
        /// far.
        /// </summary>
        private ErrorResult EvaluateJson() {
            ErrorResult match = null;
            for (int i = 0; i < Responses.Size(); i++) {
                ErrorResult response = Responses.Get(i);
                if (this.jsonNavigator.v(response.GetPath())) {
                    this.jsonNavigator.N(response.GetPath());
                    string value = JsonText.Trim(this.jsonNavigator.p(), true);
                    // Mode CONTAINS, compared ignoring case, tests for a substring; any other mode
                    // requires the trimmed value to equal the code exactly.
                    if (JsonText.EqualsIgnoreCase(response.GetMode(), "CONTAINS")) {
                        if (value.Contains(response.GetCode())) {
                            match = response;
                            break;
                        }
                    } else {
                        if (value.Equals(response.GetCode())) {
                            match = response;
                            break;
                        }
                    }
                }
            }
            for (int i = 0; i < PrimaryNames.Size(); i++) {
                string path = PrimaryNames.Get(i);
                if (this.jsonNavigator.v(path)) {
                    this.jsonNavigator.N(path);
                    // When t() returns 5, the value is taken as null and the path adds nothing.
                    string value = this.jsonNavigator.t() == 5 ? null : JsonText.Trim(this.jsonNavigator.p(), true);
                    if (!JsonText.IsNullOrEmpty(value)) {
                        // Each later primary value goes in front: values E1 then E2 give [E2] [E1]
                        // and leave errorCode as E2.
                        if (this.message.Length() > 0) {
                            this.message.Insert(0, "[" + value + "] ");
                        } else {
                            this.message.Append("[" + value + "] ");
                        }

                        errorCode = value;
                    }
                }
            }
            for (int i = 0; i < SecondaryNames.Size(); i++) {
                string path = SecondaryNames.Get(i);
                if (this.jsonNavigator.v(path)) {
                    this.jsonNavigator.N(path);
                    string value = JsonText.Trim(this.jsonNavigator.p(), true);
                    if (JsonText.IsNullOrEmpty(value)) {
                        // When the direct value is empty, text is looked for below the path
                        // instead.
                        value = joinAll ? CollectText(this.jsonNavigator) : FindFirstText(this.jsonNavigator);
                    }

                    // Duplicates are skipped through seenMessages. A value already ending in a
                    // period gets only a space; others get a period and a space.
                    if (!JsonText.IsNullOrEmpty(value) && !seenMessages.Contains(value)) {
                        this.message.Append(value + (value.EndsWith(".") ? " " : ". "));
                        seenMessages.Add(value);
                    }
                }
            }

            if (match != null) {
                string code = errorCode;
                if (JsonText.IsNullOrEmpty(code)) {
                    code = match.GetCode();
                }

                ErrorResult result = new ErrorResult(code, this.message.ToString());
                result.SetMatched(match);
                return result;
            }

            return null;
        }

        /// <summary>
        /// Visits indexes 1 to R() below the saved c() path in order, taking the first non-empty
        /// p() text and recursing where p() is empty. N is called with the saved path before
        /// returning, so the caller continues from the same path; returns null if nothing is found.
        /// </summary>
        private static string FindFirstText(JsonNavigator navigator) {
            string text = null;
            string path = navigator.c();
            for (int i = 0; i < navigator.R(); i++) {
                navigator.N(path + "/[" + (i + 1) + "]");
                if (!JsonText.IsNullOrEmpty(navigator.p())) {
                    text = navigator.p();
                } else {
                    text = FindFirstText(navigator);
                }

                if (!JsonText.IsNullOrEmpty(text)) {
                    break;
                }
            }

            navigator.N(path);
            return text;
        }

        /// <summary>
        /// Follows the same walk as FindFirstText, but joins every non-empty text with a trailing
        /// space instead of stopping at the first; texts at one level come out in index order.
        /// </summary>
        private static string CollectText(JsonNavigator navigator) {
            JsonBuilder builder = new JsonBuilder();
            string path = navigator.c();
            int count = navigator.R();
            for (int i = 0; i < count; i++) {
                navigator.N(path + "/[" + (i + 1) + "]");
                if (!JsonText.IsNullOrEmpty(navigator.p())) {
                    builder.Append(navigator.p()).Append(" ");
                } else {
                    builder.Append(CollectText(navigator));
                }
            }

            navigator.N(path);
            return builder.ToString();
        }

        /// <summary>
        /// Follows the same three passes as EvaluateJson, but returns the matched configured
        /// response itself rather than a new result, so the collected message is only available
        /// through GetMessage.
        /// </summary>
        private ErrorResult EvaluateXml() {
            ErrorResult match = null;
            for (int i = 0; i < Responses.Size(); i++) {
                ErrorResult response = Responses.Get(i);
                if (this.xmlReader.HasFeature(response.GetPath())) {
                    this.xmlReader.SetCurrentBaseUri(response.GetPath());
                    string value = JsonText.Trim(this.xmlReader.GetValueText(), true);
                    if (JsonText.EqualsIgnoreCase(response.GetMode(), "CONTAINS")) {
                        if (value.Contains(response.GetCode())) {
                            match = response;
                            break;
                        }
                    } else {
                        if (value.Equals(response.GetCode())) {
                            match = response;
                            break;
                        }
                    }
                }
            }

            for (int i = 0; i < PrimaryNames.Size(); i++) {
                string path = PrimaryNames.Get(i);
                string element = path;
                string attribute = null;
                // A path such as error@code splits into element error and attribute code; an @ at
                // the very end, as in error@, leaves the whole path as the element.
                if (path.IndexOf('@') > -1 && path.IndexOf('@') < path.Length - 1) {
                    element = StringHelper.Substring(path, 0, path.IndexOf('@'));
                    attribute = StringHelper.Substring(path, path.IndexOf('@') + 1);
                }

                if (this.xmlReader.HasFeature(element)) {
                    this.xmlReader.SetCurrentBaseUri(element);
                    string value = "";
                    if (attribute != null) {
                        value = JsonText.CheckNull(this.xmlReader.ResolveNamespace(attribute));
                    } else {
                        value = JsonText.CheckNull(this.xmlReader.GetValueText());
                    }

                    if (!JsonText.IsNullOrEmpty(value)) {
                        if (this.message.Length() > 0) {
                            this.message.Insert(0, "[" + value + "] ");
                        } else {
                            this.message.Append("[" + value + "] ");
                        }

                        errorCode = value;
                    }
                }
            }
            for (int i = 0; i < SecondaryNames.Size(); i++) {
                string path = SecondaryNames.Get(i);
                // Secondary paths are first tested whole with HasFeature, then again by element,
                // so both tests must pass before a value is read.
                if (this.xmlReader.HasFeature(path)) {
                    string element = path;
                    string attribute = null;
                    if (path.IndexOf('@') > -1 && path.IndexOf('@') < path.Length - 1) {
                        element = StringHelper.Substring(path, 0, path.IndexOf('@'));
                        attribute = StringHelper.Substring(path, path.IndexOf('@') + 1);
                    }

                    if (this.xmlReader.HasFeature(element)) {
                        this.xmlReader.SetCurrentBaseUri(element);
                        string value = "";
                        if (attribute != null) {
                            value = JsonText.CheckNull(this.xmlReader.ResolveNamespace(attribute));
                        } else {
                            value = JsonText.CheckNull(this.xmlReader.GetValueText());
                        }

                        if (!JsonText.IsNullOrEmpty(value) && !seenMessages.Contains(value)) {
                            this.message.Append(value + (value.EndsWith(".") ? " " : ". "));
                            seenMessages.Add(value);
                        }
                    }
                }
            }
            return match;
        }

        /// <summary>
        /// Reads the three path and response lists from the options; the constructor calls it once.
        /// </summary>
        private void LoadOptions(HttpRequestOptions options) {
            PrimaryNames = options.GetErrorMessagePaths();
            SecondaryNames = options.GetSecondaryErrorMessagePaths();
            Responses = options.GetErrorResponses();
        }

        protected internal static readonly string InternalErrorCode = "500";
    }

    internal class AttachedSink : ChannelBase,IContentSink,IByteSink {
        /// <summary>
        /// Registers this sink as the host's low-level HTTP event listener; Detach passes null to
        /// the same method.
        /// </summary>
        protected internal override void Attach(ChannelHost host) {
            host.AddLowLevelHttpEventListener(this);
        }

        protected internal override void Detach(ChannelHost host) {
            host.AddLowLevelHttpEventListener(null);
        }

        /// <summary>
        /// Keeps each chunk whole, from index 0 over data.Length, whatever the position or flags.
        /// </summary>
        public virtual void OnDataChunk(int channel, long position, int flags, byte[] data) {
            base.KeepChunk(channel, data, 0, data.Length);
        }
    }

    internal class AttachedSource : ChannelBase,IAttachable {
        /// <summary>
        /// Makes this object the host's input source; Detach casts null to IAttachable to pick that
        /// overload.
        /// </summary>
        protected internal override void Attach(ChannelHost host) {
            host.SetInputSource(this);
        }

        protected internal override void Detach(ChannelHost host) {
            host.SetInputSource((IAttachable)null);
        }
    }

    internal class Marker {
    }
}

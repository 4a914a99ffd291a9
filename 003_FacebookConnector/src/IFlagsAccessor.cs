/*
 * Settings and state contract for one connection-like object. Owner, name, host, port, timeout,
 * position and many boolean switches and int sizes come as getter and setter pairs; a byte buffer
 * with length, append and write calls, an attached IStreamReader, and three ProviderException
 * callbacks for error, close and timeout complete it.
 */
namespace FacebookConnector
{
    internal interface IFlagsAccessor
    {
        object GetOwner();
        void SetOwner(object obj);
        string GetName();
        void SetName(string str);
        int GetPort();
        void SetPort(int i);
        string GetHost();
        void SetHost(string str);
        int GetTimeout();
        void SetTimeout(int i);
        /// <summary>
        /// IsConnected has no setter here, so this contract only reports connection state and never
        /// assigns it.
        /// </summary>
        bool IsConnected();
        bool IsKeepAlive();
        void SetKeepAlive(bool z);
        bool IsCompressed();
        void SetCompressed(bool z);
        long GetPosition();
        void SetPosition(long j);
        bool IsEncrypted();
        void SetEncrypted(bool z);
        bool IsBuffered();
        void SetBuffered(bool z);
        bool IsBlocking();
        void SetBlocking(bool z);
        bool IsChunked();
        void SetChunked(bool z);
        int GetBufferSize();
        void SetBufferSize(int i);
        bool IsLinger();
        void SetLinger(bool z);
        bool IsReuseAddress();
        void SetReuseAddress(bool z);
        int GetRetries();
        void SetRetries(int i);
        bool IsNoDelay();
        void SetNoDelay(bool z);
        bool IsReadOnly();
        void SetReadOnly(bool z);
        bool IsAsync();
        void SetAsync(bool z);
        int GetReceiveSize();
        void SetReceiveSize(int i);
        int GetSendSize();
        void SetSendSize(int i);
        int GetMaxLength();
        void SetMaxLength(int i);
        int GetStatus();
        void SetStatus(int i);
        byte[] GetBuffer();
        void SetBuffer(byte[] bArr);
        int GetLength();
        void SetLength(int i);
        bool IsComplete();
        void SetComplete(bool z);
        void SetPending(bool z);
        bool IsSecure();
        void SetSecure(bool z);
        bool IsValidated();
        void SetValidated(bool z);
        bool IsAborted();
        void SetAborted(bool z);
        void Abort();
        void SetLogging(bool z);

        void SetFlags(bool z, bool z2);
        /// <summary>
        /// Append has three overloads: a whole array, an array with two ints, and an array with
        /// three ints.
        /// </summary>
        void Append(byte[] bArr);
        void Append(byte[] bArr, int i, int i2);
        void Append(byte[] bArr, int i, int i2, int i3);
        int GetAvailable();
        void SetData(byte[] bArr);
        void Reset();
        /// <summary>
        /// The attached IStreamReader has its own SetBuffered, SetCompressed, SetEncrypted and
        /// SetTimeout, separate from the same-named switches on this contract.
        /// </summary>
        void SetStream(IStreamReader stream);
        IStreamReader GetStream();
        void Close();
        /// <summary>
        /// OnError, OnClose and OnTimeout each take a ProviderException, so one exception type
        /// flows through all three paths.
        /// </summary>
        void OnError(ProviderException error);
        void OnClose(ProviderException error);
        /// <summary>
        /// Write comes in two forms: bytes followed by a flag, or an int followed by bytes.
        /// </summary>
        void Write(byte[] bArr, bool z);
        void OnTimeout(ProviderException error);
        void Flush();
        void Write(int i, byte[] bArr);
    }
}

// The part's exceptions, written from their callers.
namespace RssDataProvider
{
    using System;

    /// <summary>An operation's failure: the operation (or code) that failed and the message.</summary>
    internal class CacheException : Exception
    {
        private readonly string operation;

        public CacheException(string operation, string message) : this(operation, message, null) { }

        public CacheException(string operation, string message, Exception inner) : base(message, inner)
        {
            this.operation = operation;
        }

        public string GetOperation() => operation;
    }

    /// <summary>A failed request (transfer or its inputs).</summary>
    internal class RequestException : CacheException
    {
        public RequestException(string message) : base("Request", message) { }

        public RequestException(Exception inner) : base("Request", inner.Message, inner) { }
    }

    /// <summary>An error of the XML parser or writer, with its code.</summary>
    internal class XmlWriterException : Exception
    {
        private readonly int code;

        public XmlWriterException(int code, string message) : base(message) { this.code = code; }

        public XmlWriterException(Exception inner) : base(inner.Message, inner) { }

        public int GetCode() => code;
    }

    /// <summary>An XML parser or writer error, as the XML operations report it.</summary>
    internal class XmlOperationException : CacheException
    {
        public XmlOperationException(Exception inner) : base("XmlOps", inner.Message, inner) { }
    }
}

// The part's XML writing support, written from its callers (XmlStreamWriter, XmlWriterWrapper,
// XmlHandles): the writer base and its options, the open-element stack, and the output streams.
namespace RssDataProvider
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Text;

    /// <summary>Receives the writer's errors.</summary>
    internal interface ErrorSink
    {
        void ReportStatus(int pNum, string warningMessage);
    }

    /// <summary>Receives the writer's warnings.</summary>
    internal interface XmlWriterSource
    {
        void t(int code, string message);
    }

    /// <summary>A setting read ("Name") or set ("Name=Value") on a writer.</summary>
    internal class XmlWriterOption
    {
        private readonly string name;
        private readonly string value;

        public XmlWriterOption(string setting)
        {
            int eq = setting.IndexOf('=');
            name = eq < 0 ? setting.Trim() : setting.Substring(0, eq).Trim();
            value = eq < 0 ? null : setting.Substring(eq + 1);
        }

        /// <summary>Whether the option has this name.</summary>
        public bool Matches(string other) => StringUtil2.EqualsIgnoreCase(name, other);
        /// <summary>Whether the option only asks for the value.</summary>
        public bool IsQuery() => value == null;
        public bool GetBool() => StringUtil2.ToBoolean(value, false);
        public string GetValue() => value;
    }

    /// <summary>Turns text into bytes in the writer's charset.</summary>
    internal class TextEncoder
    {
        private readonly Encoding encoding;
        public TextEncoder(string charset) { encoding = Encoding.GetEncoding(charset); }
        public byte[] GetBytes(string s) => encoding.GetBytes(s);
        public string GetName() => encoding.WebName;
    }

    /// <summary>The base of the XML writer: its charset and options.</summary>
    internal abstract class XmlWriterBase : IDisposable
    {
        protected internal TextEncoder Encoder;
        private readonly object events;

        protected XmlWriterBase(object events) { this.events = events; }

        /// <summary>Sets the charset.</summary>
        public void SetCharset(string charset) { Encoder = new TextEncoder(charset); }

        /// <summary>Reads or sets a setting: Charset is known here, the rest to the writer.</summary>
        protected internal virtual string ApplyOption(XmlWriterOption option)
        {
            if (option.Matches("Charset"))
            {
                if (option.IsQuery()) return Encoder.GetName();
                SetCharset(option.GetValue());
                return "";
            }
            throw new XmlWriterException(301, "Unknown configuration setting.");
        }

        public string Config(string setting) => ApplyOption(new XmlWriterOption(setting));

        public abstract void ReportError(int code, string message);

        public virtual void Dispose() { }
    }

    /// <summary>An element being written: its prefix (Prefix), name, namespace, whether it has content (HasContent), its declarations (Declarations).</summary>
    internal class OpenElement
    {
        public string Prefix;
        public bool HasContent;
        public readonly DeclarationList Declarations = new DeclarationList();
        private readonly string localName;
        private readonly string ns;

        public OpenElement(string prefix, string localName, string ns)
        {
            Prefix = prefix;
            this.localName = localName;
            this.ns = ns;
        }

        /// <summary>The element's qualified name.</summary>
        public string GetQualifiedName() => string.IsNullOrEmpty(Prefix) ? localName : Prefix + ":" + localName;

        /// <summary>Declares a prefix on the element.</summary>
        public NamespaceDeclaration Declare(string prefix, string uri)
        {
            NamespaceDeclaration d = new NamespaceDeclaration(prefix, uri);
            Declarations.Add(d);
            return d;
        }

        /// <summary>The element's declaration of a prefix, or null.</summary>
        public NamespaceDeclaration FindDeclaration(string prefix)
        {
            for (int n = 0; n < Declarations.GetCount(); n++)
            {
                NamespaceDeclaration d = (NamespaceDeclaration)Declarations.GetAt(n);
                if (d.GetName() == prefix) return d;
            }
            return null;
        }
    }

    /// <summary>The namespace declarations of an element.</summary>
    internal class DeclarationList : List<NamespaceDeclaration>
    {
        public int GetCount() => Count;
        public object GetAt(int i) => this[i];
    }

    /// <summary>The open elements, innermost on top.</summary>
    internal class ElementStack
    {
        private readonly List<object> items = new List<object>();
        public bool IsEmpty() => items.Count == 0;
        public object Peek() => items[items.Count - 1];
        public void Push(object item) => items.Add(item);
        public object Pop() { object o = Peek(); items.RemoveAt(items.Count - 1); return o; }
        public int GetCount() => items.Count;
        /// <summary>The element at a depth from the top (0 the innermost).</summary>
        public object PeekAt(int i) => items[items.Count - 1 - i];
        public void Clear() => items.Clear();
    }

    /// <summary>Keeps the bytes written while no output is set.</summary>
    internal class ByteBufferWriter
    {
        private readonly MemoryStream data = new MemoryStream();
        public void Write(byte[] bytes) => data.Write(bytes, 0, bytes.Length);
        public void Clear() => data.SetLength(0);
        public byte[] ToArray() => data.ToArray();
        public void WriteByte(byte b) => data.WriteByte(b);
        public byte[] o() => data.ToArray();
        /// <summary>Whether two byte arrays hold the same bytes (two nulls are equal).</summary>
        public static bool BytesEqual(byte[] a, byte[] b) => a == null || b == null ? a == b : System.Linq.Enumerable.SequenceEqual(a, b);
    }

    /// <summary>A stream written to: el writes bytes, gX closes.</summary>
    internal class OutputStream : Stream
    {
        private readonly Stream inner;
        public OutputStream(Stream inner) { this.inner = inner; }
        public void el(byte[] bytes, int offset, int count) => Write(bytes, offset, count);
        public void gX() => Close();
        public override bool CanRead => inner.CanRead;
        public override bool CanSeek => inner.CanSeek;
        public override bool CanWrite => inner.CanWrite;
        public override long Length => inner.Length;
        public override long Position { get => inner.Position; set => inner.Position = value; }
        public override void Flush() => inner.Flush();
        public override int Read(byte[] buffer, int offset, int count) => inner.Read(buffer, offset, count);
        public override long Seek(long offset, SeekOrigin origin) => inner.Seek(offset, origin);
        public override void SetLength(long value) => inner.SetLength(value);
        public override void Write(byte[] buffer, int offset, int count) => inner.Write(buffer, offset, count);
        public override void Close() { inner.Close(); base.Close(); }
    }

    /// <summary>A file written from its start.</summary>
    internal class FileStream : OutputStream
    {
        public FileStream(string path) : base(new System.IO.FileStream(path, FileMode.Create, FileAccess.Write)) { }
    }

    /// <summary>A buffered output.</summary>
    internal class BufferedOutputStream : OutputStream
    {
        public BufferedOutputStream(Stream inner) : base(new BufferedStream(inner)) { }
    }

    /// <summary>Name cutting for the writer (Java-style substring).</summary>
    internal static class BinaryHelper
    {
        public static string Substring(string s, int start, int end) => s.Substring(start, end - start);
        public static string SubstringFrom(string s, int start) => s.Substring(start);
        /// <summary>A copy of the bytes (null stays null).</summary>
        public static byte[] CloneBytes(byte[] b) => b == null ? null : (byte[])b.Clone();
    }
}

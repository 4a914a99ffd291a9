// The DER reader and writer and the ASN.1 element classes that the key files (Rsa*, Dsa*, Ec*,
// EdDsa*) and the PKCS#12 structures (Pkcs12.cs) are built on, written from their callers.
namespace RssDataProvider
{
    using System;
    using System.IO;
    using System.Text;

    /// <summary>
    /// Reads DER elements one after another (EnterSequence enters a SEQUENCE, ReadContent reads the
    /// next element's content and GetTag gives its tag) and, made without data, writes them (Append
    /// appends, Wrap wraps what was written in a tag, ToArray gives the bytes).
    /// </summary>
    internal sealed class Asn1Writer
    {
        private byte[] data;
        private int pos;
        private int end;
        private int tag;
        private MemoryStream output;

        public Asn1Writer()
        {
            output = new MemoryStream();
        }

        public Asn1Writer(byte[] data)
        {
            this.data = data;
            pos = 0;
            end = data.Length;
        }

        /// <summary>Reads a tag and a DER length at an offset: the content's start and length.</summary>
        internal static int ReadHeader(byte[] a, int e, out int tag, out int length)
        {
            tag = a[e++] & 0xFF;
            int first = a[e++] & 0xFF;
            if (first < 0x80)
            {
                length = first;
            }
            else
            {
                int count = first & 0x7F;
                if (count == 0 || count > 4)
                {
                    throw new FtpException2(280, "Unsupported ASN.1 length.");
                }
                length = 0;
                for (int i = 0; i < count; i++)
                {
                    length = (length << 8) | (a[e++] & 0xFF);
                }
            }
            if (length < 0 || e + length > a.Length)
            {
                throw new FtpException2(280, "ASN.1 element is longer than its data.");
            }
            return e;
        }

        /// <summary>A tag, a DER length and the content.</summary>
        internal static byte[] Element(int tag, byte[] content)
        {
            MemoryStream stream = new MemoryStream();
            stream.WriteByte((byte)tag);
            int length = content.Length;
            if (length < 0x80)
            {
                stream.WriteByte((byte)length);
            }
            else
            {
                int count = length > 0xFFFFFF ? 4 : length > 0xFFFF ? 3 : length > 0xFF ? 2 : 1;
                stream.WriteByte((byte)(0x80 | count));
                for (int i = count - 1; i >= 0; i--)
                {
                    stream.WriteByte((byte)(length >> (8 * i)));
                }
            }
            stream.Write(content, 0, content.Length);
            return stream.ToArray();
        }

        /// <summary>Enters the SEQUENCE (or other constructed element) that comes next.</summary>
        public void EnterSequence()
        {
            int length;
            int start = ReadHeader(data, pos, out tag, out length);
            pos = start;
            end = start + length;
        }

        /// <summary>The content of the next element.</summary>
        public byte[] ReadContent()
        {
            if (pos >= end)
            {
                throw new FtpException2(280, "No more ASN.1 elements.");
            }
            int length;
            int start = ReadHeader(data, pos, out tag, out length);
            byte[] content = new byte[length];
            Array.Copy(data, start, content, 0, length);
            pos = start + length;
            return content;
        }

        /// <summary>The tag of the element read last.</summary>
        public int GetTag()
        {
            return tag;
        }

        /// <summary>The tag of the next element, which stays unread.</summary>
        public int PeekTag()
        {
            return pos < end ? data[pos] & 0xFF : -1;
        }

        /// <summary>Whether an element follows.</summary>
        public bool HasMore()
        {
            return pos < end;
        }

        /// <summary>Whether the elements are all read.</summary>
        public bool IsAtEnd()
        {
            return pos >= end;
        }

        /// <summary>The next element, an INTEGER, as a number.</summary>
        public int ReadInt()
        {
            byte[] content = ReadContent();
            int value = content.Length > 0 && (content[0] & 0x80) != 0 ? -1 : 0;
            for (int i = 0; i < content.Length; i++)
            {
                value = (value << 8) | (content[i] & 0xFF);
            }
            return value;
        }

        /// <summary>The next element, an OBJECT IDENTIFIER, in dotted form.</summary>
        public string ReadOid()
        {
            return DecodeOid(ReadContent());
        }

        /// <summary>Skips the next element (the parameters or the field type).</summary>
        public void Skip()
        {
            ReadContent();
        }

        public void pr()
        {
            ReadContent();
        }

        /// <summary>The next element, a BIT STRING, without its unused-bit count.</summary>
        public byte[] ReadBitString()
        {
            byte[] content = ReadContent();
            byte[] bits = new byte[Math.Max(content.Length - 1, 0)];
            Array.Copy(content, 1, bits, 0, bits.Length);
            return bits;
        }

        /// <summary>A reader over the content of the next element.</summary>
        public Asn1Writer ReadNested()
        {
            return new Asn1Writer(ReadContent());
        }

        /// <summary>Appends encoded bytes.</summary>
        public void Append(byte[] bytes)
        {
            output.Write(bytes, 0, bytes.Length);
        }

        /// <summary>Wraps what was written in an element of the tag.</summary>
        public void Wrap(int wrapTag)
        {
            byte[] element = Element(wrapTag, output.ToArray());
            output = new MemoryStream();
            output.Write(element, 0, element.Length);
        }

        /// <summary>Wraps what was written in a SEQUENCE.</summary>
        public void WrapSequence()
        {
            Wrap(0x30);
        }

        public byte[] ToArray()
        {
            return output.ToArray();
        }

        internal static string DecodeOid(byte[] content)
        {
            StringBuilder text = new StringBuilder();
            long value = 0;
            bool first = true;
            for (int i = 0; i < content.Length; i++)
            {
                value = (value << 7) | (long)(content[i] & 0x7F);
                if ((content[i] & 0x80) == 0)
                {
                    if (first)
                    {
                        long top = value < 80 ? value / 40 : 2;
                        text.Append(top).Append('.').Append(value - top * 40);
                        first = false;
                    }
                    else
                    {
                        text.Append('.').Append(value);
                    }
                    value = 0;
                }
            }
            return text.ToString();
        }

        internal static byte[] EncodeOid(string oid)
        {
            string[] parts = oid.Split('.');
            MemoryStream stream = new MemoryStream();
            for (int i = 1; i < parts.Length; i++)
            {
                long value = long.Parse(parts[i]);
                if (i == 1)
                {
                    value += long.Parse(parts[0]) * 40;
                }
                int groups = 1;
                while ((value >> (7 * groups)) != 0)
                {
                    groups++;
                }
                for (int g = groups - 1; g >= 0; g--)
                {
                    stream.WriteByte((byte)(((value >> (7 * g)) & 0x7F) | (g > 0 ? 0x80 : 0)));
                }
            }
            return stream.ToArray();
        }
    }

    /// <summary>
    /// One ASN.1 element of a structure: n its tag, Decode decodes it at an offset (and dor says whether
    /// it was there), IsPresent/SetPresent whether an optional element is present, EncodeTo writes it. A structure
    /// decodes its parts in DecodeFrom and ends with GetEnd, the offset after itself.
    /// </summary>
    internal abstract class Asn1Sequence
    {
        protected internal int n = 0;

        /// <summary>The content length of the element decoded last.</summary>
        protected internal int l = 0;

        protected internal bool dor = false;

        private int elementEnd = 0;

        private bool present = true;

        public bool IsPresent()
        {
            return present;
        }

        public void SetPresent(bool isPresent)
        {
            present = isPresent;
        }

        public void SetTag(int newTag)
        {
            n = newTag;
        }

        public abstract void EncodeTo(Asn1Writer a);

        /// <summary>Decodes the content that starts at e; gives the offset after the element.</summary>
        protected internal virtual int DecodeFrom(byte[] a, int e)
        {
            return GetEnd(a, e);
        }

        /// <summary>Decodes the element whose header is at e (of tag n, or any tag when n is 0).</summary>
        public int Decode(byte[] a, int e)
        {
            dor = false;
            if (e >= a.Length || (n != 0 && TagAt(a, e) != n))
            {
                return e;
            }
            int tag;
            int length;
            int start = Asn1Writer.ReadHeader(a, e, out tag, out length);
            l = length;
            elementEnd = start + length;
            OnHeader(tag, a, start, length);
            int next = DecodeFrom(a, start);
            dor = next == start + length;
            return next;
        }

        /// <summary>Lets an element keep its tag and content.</summary>
        protected internal virtual void OnHeader(int tag, byte[] a, int start, int length)
        {
        }

        /// <summary>The tag at an offset.</summary>
        protected internal int TagAt(byte[] a, int e)
        {
            return a[e] & 0xFF;
        }

        /// <summary>The offset after the element decoded.</summary>
        protected internal int GetEnd(byte[] a, int e)
        {
            return elementEnd;
        }
    }

    /// <summary>A SEQUENCE OF (or SET OF) elements that CreateItem makes, in R.</summary>
    internal abstract class Asn1SequenceOf : Asn1Sequence
    {
        protected internal ItemList<Asn1Sequence> R = new ItemList<Asn1Sequence>();

        protected internal abstract Asn1Sequence CreateItem();

        protected internal override int DecodeFrom(byte[] a, int e)
        {
            int end = e + l;
            R.Clear();
            while (e < end)
            {
                Asn1Sequence item = CreateItem();
                int next = item.Decode(a, e);
                if (!item.dor)
                {
                    return next;
                }
                R.Add(item);
                e = next;
            }
            return GetEnd(a, e);
        }
    }

    /// <summary>An element whose content is kept as read and written back as it is.</summary>
    internal class Asn1Value : Asn1Sequence
    {
        protected internal int valueTag = 0;

        protected internal byte[] value = new byte[0];

        protected internal override void OnHeader(int tag, byte[] a, int start, int length)
        {
            valueTag = tag;
            value = new byte[length];
            Array.Copy(a, start, value, 0, length);
        }

        public override void EncodeTo(Asn1Writer a)
        {
            a.Append(Asn1Writer.Element(n != 0 ? n : valueTag, value));
        }
    }

    internal class Asn1Integer : Asn1Value
    {
    }

    internal class Asn1Version : Asn1Value
    {
    }

    internal class Asn1OctetString : Asn1Value
    {
    }

    internal class Asn1Null : Asn1Value
    {
    }

    internal class Asn1Data : Asn1Value
    {
    }

    internal class Asn1Algorithm : Asn1Value
    {
    }

    internal class EncryptedAlgorithm : Asn1Value
    {
    }

    internal class ContentInfo : Asn1Value
    {
    }

    internal class TaggedValue : Asn1Value
    {
    }

    /// <summary>The attribute type of a PKCS#12 attribute.</summary>
    internal class AttributeTypeOid : Asn1ObjectIdentifier
    {
    }

    /// <summary>The attribute values of a PKCS#12 attribute.</summary>
    internal class AttributeValues : Asn1Value
    {
    }

    /// <summary>An OBJECT IDENTIFIER; B is its dotted form.</summary>
    internal class Asn1ObjectIdentifier : Asn1Value
    {
        protected internal string B = "";

        protected internal override void OnHeader(int tag, byte[] a, int start, int length)
        {
            base.OnHeader(tag, a, start, length);
            B = Asn1Writer.DecodeOid(value);
        }

        public override void EncodeTo(Asn1Writer a)
        {
            a.Append(Asn1Writer.Element(6, Asn1Writer.EncodeOid(B)));
        }
    }

    /// <summary>An explicitly tagged element; s decodes the element inside it as the given one.</summary>
    internal class ExplicitTaggedValue : Asn1Value
    {
        private Asn1Sequence inner;

        public ExplicitTaggedValue(int tag)
        {
            n = tag;
        }

        public int s(byte[] a, int e, Asn1Sequence content)
        {
            dor = false;
            if (e >= a.Length || TagAt(a, e) != n)
            {
                return e;
            }
            int tag;
            int length;
            int start = Asn1Writer.ReadHeader(a, e, out tag, out length);
            OnHeader(tag, a, start, length);
            inner = content;
            int next = content.Decode(a, start);
            dor = content.dor && next == start + length;
            return start + length;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            if (inner == null)
            {
                base.EncodeTo(a);
                return;
            }
            Asn1Writer writer = new Asn1Writer();
            inner.EncodeTo(writer);
            writer.Wrap(n);
            a.Append(writer.ToArray());
        }
    }

    /// <summary>The certificate bags a security context holds.</summary>
    internal class CertificateBagList : ItemList<Asn1Sequence>
    {
    }
}

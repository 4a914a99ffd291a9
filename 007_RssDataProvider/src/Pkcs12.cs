/*
 * Encodes and decodes a tree of ASN.1 structures laid out along PKCS #12 lines: a top-level
 * document, authenticated-safe and safe-contents sequences, bags, certificate bags and attribute
 * sets. Each EncodeTo writes its fields in declaration order into a private Asn1Writer, wraps
 * those bytes under an outer tag (48 for SEQUENCE, 49 for SET) and appends the result to the
 * caller's writer. Each DecodeFrom reads the same fields in the same order from a byte array,
 * starting at an offset, and returns the offset it reached. It stops as soon as a field's dor flag
 * is false. Optional trailing fields are found by peeking at the next tag, and that peek happens
 * once per instance.
 */
using System;

namespace RssDataProvider
{
    /// <summary>
    /// Top-level structure: version, then authSafeInfo, then an optional macData. Encode and decode
    /// must keep this field order, because decoding is purely positional.
    /// </summary>
    internal sealed class PfxDocument : Asn1Sequence
    {
        internal Asn1Version version = new Asn1Version();

        internal ContentInfo authSafeInfo = new ContentInfo();

        internal AuthenticatedSafe macData = new AuthenticatedSafe();

        /// <summary>
        /// Once this is set, later decodes on the same instance skip the tag peek and reuse the
        /// presence decision already stored in macData.
        /// </summary>
        private bool macDataChecked = false;

        public PfxDocument()
        {
            // 48 is the DER tag for a constructed SEQUENCE; EncodeTo hands it to Wrap as the outer
            // tag.
            this.n = 48;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            // Children are collected in a fresh writer so the outer length can be computed before
            // anything reaches the caller's writer.
            Asn1Writer writer = new Asn1Writer();
            this.version.EncodeTo(writer);
            this.authSafeInfo.EncodeTo(writer);
            // macData is written only when its presence flag is set, so a document decoded without
            // a trailing sequence re-encodes without one.
            if (this.macData.IsPresent())
            {
                this.macData.EncodeTo(writer);
            }
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override int DecodeFrom(byte[] a, int e)
        {
            // Each step feeds the returned offset into the next step. For example, if version ends
            // at offset 5, authSafeInfo starts decoding at 5.
            e = this.version.Decode(a, e);
            int result;
            if (!this.version.dor)
            {
                result = e;
            }
            else
            {
                e = this.authSafeInfo.Decode(a, e);
                if (!this.authSafeInfo.dor)
                {
                    result = e;
                }
                else
                {
                    if (!this.macDataChecked)
                    {
                        // If the input ends right after authSafeInfo, the method returns here
                        // without calling GetEnd and leaves macData unprobed.
                        if (e >= a.Length)
                        {
                            result = e;
                            return result;
                        }
                        // The probe only reads the tag at e and does not advance the offset.
                        this.CheckMacData(a, e);
                    }
                    if (this.macData.IsPresent())
                    {
                        e = this.macData.Decode(a, e);
                    }
                    // The final offset comes from GetEnd and is not simply the end of the last
                    // field read.
                    e = this.GetEnd(a, e);
                    result = e;
                }
            }
            return result;
        }

        private void CheckMacData(byte[] a, int e)
        {
            // A next tag of 48 (SEQUENCE) marks the optional element as present. Any other tag
            // leaves its presence flag untouched.
            if (this.TagAt(a, e) == 48)
            {
                this.macData.SetPresent(true);
            }
            this.macDataChecked = true;
        }
    }

    /// <summary>
    /// Sequence of an integer, an octet string and an optional trailing null, decoded in that
    /// order. PfxDocument uses it for its macData field.
    /// </summary>
    internal sealed class AuthenticatedSafe : Asn1Sequence
    {
        internal Asn1Integer contentInfos = new Asn1Integer();

        internal Asn1OctetString dataInfo = new Asn1OctetString();

        internal Asn1Null encryptedInfo = new Asn1Null();

        /// <summary>
        /// Like macDataChecked, this caches the result of the one tag peek for the life of the
        /// instance.
        /// </summary>
        private bool encryptedInfoChecked = false;

        public AuthenticatedSafe()
        {
            this.n = 48;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            this.contentInfos.EncodeTo(writer);
            this.dataInfo.EncodeTo(writer);
            // The null is emitted only when marked present, which mirrors how decoding detects it.
            if (this.encryptedInfo.IsPresent())
            {
                this.encryptedInfo.EncodeTo(writer);
            }
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override int DecodeFrom(byte[] a, int e)
        {
            e = this.contentInfos.Decode(a, e);
            int result;
            if (!this.contentInfos.dor)
            {
                result = e;
            }
            else
            {
                e = this.dataInfo.Decode(a, e);
                if (!this.dataInfo.dor)
                {
                    result = e;
                }
                else
                {
                    if (!this.encryptedInfoChecked)
                    {
                        // Running out of input before the optional field counts as a finished
                        // decode without that field, and GetEnd is skipped.
                        if (e >= a.Length)
                        {
                            result = e;
                            return result;
                        }
                        this.CheckEncryptedInfo(a, e);
                    }
                    if (this.encryptedInfo.IsPresent())
                    {
                        e = this.encryptedInfo.Decode(a, e);
                    }
                    e = this.GetEnd(a, e);
                    result = e;
                }
            }
            return result;
        }

        private void CheckEncryptedInfo(byte[] a, int e)
        {
            // Unlike the PfxDocument probe, this sets presence in both directions: true only when
            // the next tag is 2 (INTEGER), false otherwise.
            this.encryptedInfo.SetPresent(this.TagAt(a, e) == 2);
            this.encryptedInfoChecked = true;
        }
    }

    /// <summary>
    /// SEQUENCE OF ContentInfo. R holds the elements, and CreateItem supplies a new ContentInfo for
    /// each one.
    /// </summary>
    internal sealed class ContentInfoSequence : Asn1SequenceOf
    {
        public ContentInfoSequence()
        {
            this.n = 48;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            // Each element is type-checked before it is written. If one is the wrong type, the
            // exception is thrown before anything is appended to a, so the caller's writer stays
            // unchanged.
            for (int i = 0; i < this.R.Size(); i++)
            {
                if (!(this.R.Get(i) is ContentInfo))
                {
                    throw new XmlWriterException(222, "Type validation error in ContentInfos.");
                }
                ((ContentInfo)this.R.Get(i)).EncodeTo(writer);
            }
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override Asn1Sequence CreateItem()
        {
            return new ContentInfo();
        }
    }

    /// <summary>
    /// Same pattern as ContentInfoSequence, but the elements are SafeContents.
    /// </summary>
    internal sealed class SafeContentsSequence : Asn1SequenceOf
    {
        public SafeContentsSequence()
        {
            this.n = 48;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            for (int i = 0; i < this.R.Size(); i++)
            {
                if (!(this.R.Get(i) is SafeContents))
                {
                    throw new XmlWriterException(222, "Type validation error in SafeContents.");
                }
                ((SafeContents)this.R.Get(i)).EncodeTo(writer);
            }
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override Asn1Sequence CreateItem()
        {
            return new SafeContents();
        }
    }

    /// <summary>
    /// A content-type OID, followed by explicitly tagged [0] content whose decoded type depends on
    /// that OID, and then an optional attribute SET.
    /// </summary>
    internal sealed class SafeContents : Asn1Sequence
    {
        internal SafeContentsOid contentType = new SafeContentsOid();

        /// <summary>
        /// 160 is the context-specific constructed tag [0].
        /// </summary>
        internal ExplicitTaggedValue content = new ExplicitTaggedValue(160);

        internal AttributeSet attributes = new AttributeSet();

        /// <summary>
        /// Caches the result of the attribute-set probe so it runs once per instance.
        /// </summary>
        private bool attributesChecked = false;

        public SafeContents()
        {
            this.n = 48;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            this.contentType.EncodeTo(writer);
            this.content.EncodeTo(writer);
            if (this.attributes.IsPresent())
            {
                // The tag is forced back to 49 (SET) right before encoding, whatever tag the
                // attribute set holds at this point.
                this.attributes.SetTag(49);
                this.attributes.EncodeTo(writer);
            }
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override int DecodeFrom(byte[] a, int b)
        {
            b = this.contentType.Decode(a, b);
            if (!this.contentType.dor)
            {
                return b;
            }
            // The OID string selects the object passed to content.s. The first identifier yields a
            // ShroudedKeyBag and the second a CertBagSet. For any other OID, content is not
            // decoded here.
            if (this.contentType.B.Equals("1.2.840.113549.1.12.10.1.2"))
            {
                b = this.content.s(a, b, new ShroudedKeyBag());
                if (!this.contentType.dor)
                {
                    return b;
                }
            }
            else if (this.contentType.B.Equals("1.2.840.113549.1.12.10.1.3"))
            {
                b = this.content.s(a, b, new CertBagSet());
                if (!this.contentType.dor)
                {
                    return b;
                }
            }
            // When the content already reaches the end of the input, the attribute probe is
            // skipped entirely. Decoding still ends with GetEnd, unlike the early returns in
            // PfxDocument.
            if (b < a.Length)
            {
                if (!this.attributesChecked)
                {
                    this.CheckAttributes(a, b);
                }
                if (this.attributes.IsPresent())
                {
                    b = this.attributes.Decode(a, b);
                }
            }
            b = this.GetEnd(a, b);
            return b;
        }

        private void CheckAttributes(byte[] a, int b)
        {
            // A next tag of 49 means an attribute SET follows. Any other tag explicitly clears
            // presence.
            if (this.TagAt(a, b) == 49)
            {
                this.attributes.SetPresent(true);
            }
            else
            {
                this.attributes.SetPresent(false);
            }
            this.attributesChecked = true;
        }
    }

    internal sealed class SafeContentsOid : Asn1ObjectIdentifier
    {
    }

    /// <summary>
    /// A pair made of an attribute-type OID and its values. The shared base class lets AttributeSet
    /// require the sealed AttributePair type.
    /// </summary>
    internal class AttributePairBase : Asn1Sequence
    {
        internal AttributeTypeOid first = new AttributeTypeOid();

        internal AttributeValues second = new AttributeValues();

        public AttributePairBase()
        {
            this.n = 48;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            this.first.EncodeTo(writer);
            this.second.EncodeTo(writer);
            // This wraps with WrapSequence instead of Wrap(n), so the outer tag written here does
            // not come from n.
            writer.WrapSequence();
            a.Append(writer.ToArray());
        }

        protected internal override int DecodeFrom(byte[] a, int b)
        {
            b = this.first.Decode(a, b);
            int result;
            if (!this.first.dor)
            {
                result = b;
            }
            else
            {
                b = this.second.Decode(a, b);
                if (!this.second.dor)
                {
                    result = b;
                }
                else
                {
                    b = this.GetEnd(a, b);
                    result = b;
                }
            }
            return result;
        }
    }

    internal sealed class AttributePair : AttributePairBase
    {
    }

    /// <summary>
    /// SET OF AttributePair: n is 49, so the outer tag written by EncodeTo is the SET tag.
    /// </summary>
    internal sealed class AttributeSet : Asn1SequenceOf
    {
        public AttributeSet()
        {
            this.n = 49;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            for (int i = 0; i < this.R.Size(); i++)
            {
                if (!(this.R.Get(i) is AttributePair))
                {
                    // A non-AttributePair element aborts encoding with code 222, and the caller's
                    // writer is left unchanged.
                    throw new XmlWriterException(222, "Type validation error in PKCS12AttrSet.");
                }
                ((AttributePair)this.R.Get(i)).EncodeTo(writer);
            }
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override Asn1Sequence CreateItem()
        {
            return new AttributePair();
        }
    }

    /// <summary>
    /// Holds three required fields (bagId, bagValue, bagAttributes) and an optional [0] bagExtra.
    /// </summary>
    internal sealed class SafeBag : Asn1Sequence
    {
        internal static char[] SpecialChars = null;

        internal Asn1Version bagId = new Asn1Version();

        internal Asn1Algorithm bagValue = new Asn1Algorithm();

        internal Asn1Data bagAttributes = new Asn1Data();

        internal TaggedValue bagExtra = new TaggedValue();

        private bool bagExtraChecked = false;

        public SafeBag()
        {
            this.n = 48;
            // bagExtra starts out marked absent, so CheckBagExtra only ever needs to switch it on.
            this.bagExtra.SetPresent(false);
            this.bagExtra.n = 160;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            this.bagId.EncodeTo(writer);
            this.bagValue.EncodeTo(writer);
            this.bagAttributes.EncodeTo(writer);
            if (this.bagExtra.IsPresent())
            {
                // The tag is reset to 160 ([0]) before writing, so the encoded tag does not depend
                // on any earlier SetTag call.
                this.bagExtra.SetTag(160);
                this.bagExtra.EncodeTo(writer);
            }
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override int DecodeFrom(byte[] a, int b)
        {
            // num is the offset where the required fields should end when nothing optional
            // follows. For example, with b = 10 and l = 20, num is 30.
            int num = b + this.l;
            b = this.bagId.Decode(a, b);
            int result;
            if (!this.bagId.dor)
            {
                result = b;
            }
            else
            {
                b = this.bagValue.Decode(a, b);
                if (!this.bagValue.dor)
                {
                    result = b;
                }
                else
                {
                    b = this.bagAttributes.Decode(a, b);
                    if (!this.bagAttributes.dor)
                    {
                        result = b;
                    }
                    else
                    {
                        // If the three required fields end exactly at num (30 in the example
                        // above), no optional element can follow, so the tag peek is skipped.
                        if (b == num)
                        {
                            b = this.GetEnd(a, b);
                            result = b;
                        }
                        else
                        {
                            if (!this.bagExtraChecked)
                            {
                                // Hitting the end of the input before the probe returns the
                                // current offset without calling GetEnd.
                                if (b >= a.Length)
                                {
                                    result = b;
                                    return result;
                                }
                                this.CheckBagExtra(a, b);
                            }
                            if (this.bagExtra.IsPresent())
                            {
                                b = this.bagExtra.Decode(a, b);
                            }
                            b = this.GetEnd(a, b);
                            result = b;
                        }
                    }
                }
            }
            return result;
        }

        private void CheckBagExtra(byte[] a, int b)
        {
            // Only a next tag of 160 turns bagExtra on. Because the constructor set it to absent,
            // any other tag keeps it absent.
            if (this.TagAt(a, b) == 160)
            {
                this.bagExtra.SetPresent(true);
            }
            this.bagExtraChecked = true;
        }
    }

    /// <summary>
    /// An algorithm identifier followed by an octet string, both required. If either one fails,
    /// decoding returns at that point.
    /// </summary>
    internal class ShroudedKeyPair : Asn1Sequence
    {
        internal EncryptedAlgorithm algorithm = new EncryptedAlgorithm();

        internal Asn1OctetString data = new Asn1OctetString();

        public ShroudedKeyPair()
        {
            this.n = 48;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            this.algorithm.EncodeTo(writer);
            this.data.EncodeTo(writer);
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override int DecodeFrom(byte[] a, int b)
        {
            b = this.algorithm.Decode(a, b);
            int result;
            if (!this.algorithm.dor)
            {
                result = b;
            }
            else
            {
                b = this.data.Decode(a, b);
                if (!this.data.dor)
                {
                    result = b;
                }
                else
                {
                    b = this.GetEnd(a, b);
                    result = b;
                }
            }
            return result;
        }
    }

    /// <summary>
    /// SafeContents passes a new instance of this type to content.s when it decodes the first
    /// recognised content OID.
    /// </summary>
    internal sealed class ShroudedKeyBag : ShroudedKeyPair
    {
    }

    /// <summary>
    /// An octet string followed by a null, both required. The layout is the same as ShroudedKeyPair
    /// apart from the field types.
    /// </summary>
    internal sealed class CertBag : Asn1Sequence
    {
        internal Asn1OctetString certId = new Asn1OctetString();

        internal Asn1Null certValue = new Asn1Null();

        public CertBag()
        {
            this.n = 48;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            this.certId.EncodeTo(writer);
            this.certValue.EncodeTo(writer);
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override int DecodeFrom(byte[] a, int b)
        {
            b = this.certId.Decode(a, b);
            int result;
            if (!this.certId.dor)
            {
                result = b;
            }
            else
            {
                b = this.certValue.Decode(a, b);
                if (!this.certValue.dor)
                {
                    result = b;
                }
                else
                {
                    b = this.GetEnd(a, b);
                    result = b;
                }
            }
            return result;
        }
    }

    /// <summary>
    /// A bag-type OID, followed by [0] content that is decoded only for one recognised OID.
    /// </summary>
    internal sealed class CertBagSet : Asn1Sequence
    {
        internal BagTypeOid bagTypeOid = new BagTypeOid();

        internal ExplicitTaggedValue bagValueSet = new ExplicitTaggedValue(160);

        public CertBagSet()
        {
            this.n = 48;
        }

        public override void EncodeTo(Asn1Writer a)
        {
            Asn1Writer writer = new Asn1Writer();
            this.bagTypeOid.EncodeTo(writer);
            this.bagValueSet.EncodeTo(writer);
            writer.Wrap(this.n);
            a.Append(writer.ToArray());
        }

        protected internal override int DecodeFrom(byte[] a, int e)
        {
            e = this.bagTypeOid.Decode(a, e);
            if (!this.bagTypeOid.dor)
            {
                return e;
            }
            // Only this identifier causes bagValueSet to be decoded, using a new SecretBag. For
            // any other OID, decoding goes straight to GetEnd.
            if (this.bagTypeOid.B.Equals("1.2.840.113549.1.9.22.1"))
            {
                e = this.bagValueSet.s(a, e, new SecretBag());
                // Unlike the checks in SafeContents, this one tests the flag of the tagged value
                // that was just decoded.
                if (!this.bagValueSet.dor)
                {
                    return e;
                }
            }
            e = this.GetEnd(a, e);
            return e;
        }
    }

    internal sealed class BagTypeOid : Asn1ObjectIdentifier
    {
    }

    internal sealed class SecretBag : Asn1OctetString
    {
    }
}

/*
 * Holds one security configuration: string settings, a key, an iteration count, an enabled flag
 * and a CertificateBagList, read and written through Get/Set pairs that do no validation. Every
 * string starts empty, the flag starts false and the key starts from CryptoSettings.dpc. SetKey
 * stores whatever BinaryHelper.CloneBytes returns for its argument. GetKey and GetBags hand out
 * the stored references themselves, so a caller that changes the returned array or list changes
 * this context. The iteration count and extra have setters but no getters in this class.
 */
using System.IO.Compression;
using System.Security.Cryptography;

namespace RssDataProvider
{
    internal sealed class SecurityContext
    {
        /// <summary>
        /// This is the default key, used until SetKey replaces it.
        /// </summary>
        private byte[] key = CryptoSettings.dpc;

        private int iterations = 0;

        private string issuer = "";

        private string serial = "";

        private string nonce = "";

        private string digest = "";

        private string owner = "";

        private string pattern = "";

        private string prefix = "";

        private string source = "";

        private string target = "";

        private string location = "";

        private string signature = "";

        private string extra = "";

        private string label = "";

        /// <summary>
        /// Starts false, and only SetIsEnabled changes it.
        /// </summary>
        private bool isEnabled = false;

        private string subject = "";

        private string alias = "";

        /// <summary>
        /// Each instance gets its own empty list. SetBags replaces the reference without a null
        /// check, so GetBags can later return null.
        /// </summary>
        private CertificateBagList bags = new CertificateBagList();

        /// <summary>
        /// The constructor is internal, so only this assembly creates contexts, and every field
        /// starts at the defaults above.
        /// </summary>
        internal SecurityContext()
        {
        }

        public string GetSubject()
        {
            return this.subject;
        }

        public void SetSubject(string b)
        {
            this.subject = b;
        }

        public string GetAlias()
        {
            return this.alias;
        }

        public void SetAlias(string b)
        {
            this.alias = b;
        }

        public byte[] GetKey()
        {
            // Returns the stored array itself, not the CloneBytes step that SetKey applies.
            return this.key;
        }

        public void SetKey(byte[] b)
        {
            // The key is stored only after passing through BinaryHelper.CloneBytes.
            this.key = BinaryHelper.CloneBytes(b);
        }

        public string GetIssuer()
        {
            return this.issuer;
        }

        public void SetIssuer(string b)
        {
            this.issuer = b;
        }

        public string GetSerial()
        {
            return this.serial;
        }

        public void SetSerial(string b)
        {
            this.serial = b;
        }

        public CertificateBagList GetBags()
        {
            return this.bags;
        }

        public void SetBags(CertificateBagList b)
        {
            this.bags = b;
        }

        public string GetNonce()
        {
            return this.nonce;
        }

        public void SetNonce(string b)
        {
            this.nonce = b;
        }

        public string GetDigest()
        {
            return this.digest;
        }

        public void SetDigest(string b)
        {
            this.digest = b;
        }

        public string GetOwner()
        {
            return this.owner;
        }

        public void SetOwner(string b)
        {
            this.owner = b;
        }

        public void SetIterations(int b)
        {
            this.iterations = b;
        }

        public string GetPattern()
        {
            return this.pattern;
        }

        public void SetPattern(string b)
        {
            this.pattern = b;
        }

        public string GetPrefix()
        {
            return this.prefix;
        }

        public void SetPrefix(string b)
        {
            this.prefix = b;
        }

        public string GetSource()
        {
            return this.source;
        }

        public void SetSource(string b)
        {
            this.source = b;
        }

        public string GetTarget()
        {
            return this.target;
        }

        public void SetTarget(string b)
        {
            this.target = b;
        }

        public string GetLocation()
        {
            return this.location;
        }

        public void SetLocation(string b)
        {
            this.location = b;
        }

        public string GetSignature()
        {
            return this.signature;
        }

        public void SetSignature(string b)
        {
            this.signature = b;
        }

        public string GetLabel()
        {
            return this.label;
        }

        public void SetLabel(string b)
        {
            this.label = b;
        }

        public void SetExtra(string b)
        {
            this.extra = b;
        }

        public bool GetIsEnabled()
        {
            return this.isEnabled;
        }

        public void SetIsEnabled(bool b)
        {
            this.isEnabled = b;
        }
    }
}

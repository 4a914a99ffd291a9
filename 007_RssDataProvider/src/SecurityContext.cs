using System.IO.Compression;
using System.Security.Cryptography;

namespace RssDataProvider
{
    internal sealed class SecurityContext
    {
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

        private bool isEnabled = false;

        private string subject = "";

        private string alias = "";

        private CertificateBagList bags = new CertificateBagList();

        internal SecurityContext()
        {
        }

        public string GetSubject()
        {
            string result = this.subject;
            return result;
        }

        public void SetSubject(string b)
        {
            this.subject = b;
        }

        public string GetAlias()
        {
            string result = this.alias;
            return result;
        }

        public void SetAlias(string b)
        {
            this.alias = b;
        }

        public byte[] GetKey()
        {
            byte[] result = this.key;
            return result;
        }

        public void SetKey(byte[] b)
        {
            this.key = BinaryHelper.k(b);
        }

        public string GetIssuer()
        {
            string result = this.issuer;
            return result;
        }

        public void SetIssuer(string b)
        {
            this.issuer = b;
        }

        public string GetSerial()
        {
            string result = this.serial;
            return result;
        }

        public void SetSerial(string b)
        {
            this.serial = b;
        }

        public CertificateBagList GetBags()
        {
            CertificateBagList result = this.bags;
            return result;
        }

        public void SetBags(CertificateBagList b)
        {
            this.bags = b;
        }

        public string GetNonce()
        {
            string result = this.nonce;
            return result;
        }

        public void SetNonce(string b)
        {
            this.nonce = b;
        }

        public string GetDigest()
        {
            string result = this.digest;
            return result;
        }

        public void SetDigest(string b)
        {
            this.digest = b;
        }

        public string GetOwner()
        {
            string result = this.owner;
            return result;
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
            string result = this.pattern;
            return result;
        }

        public void SetPattern(string b)
        {
            this.pattern = b;
        }

        public string GetPrefix()
        {
            string result = this.prefix;
            return result;
        }

        public void SetPrefix(string b)
        {
            this.prefix = b;
        }

        public string GetSource()
        {
            string result = this.source;
            return result;
        }

        public void SetSource(string b)
        {
            this.source = b;
        }

        public string GetTarget()
        {
            string result = this.target;
            return result;
        }

        public void SetTarget(string b)
        {
            this.target = b;
        }

        public string GetLocation()
        {
            string result = this.location;
            return result;
        }

        public void SetLocation(string b)
        {
            this.location = b;
        }

        public string GetSignature()
        {
            string result = this.signature;
            return result;
        }

        public void SetSignature(string b)
        {
            this.signature = b;
        }

        public string GetLabel()
        {
            string result = this.label;
            return result;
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
            bool result = this.isEnabled;
            return result;
        }

        public void SetIsEnabled(bool b)
        {
            this.isEnabled = b;
        }
    }
}

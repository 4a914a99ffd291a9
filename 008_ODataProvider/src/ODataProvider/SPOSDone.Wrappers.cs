using Microsoft.Win32;
using System;
using System.Data;
using System.Data.CData.SharePoint;
using System.Data.Common;

namespace ODataProvider
{
    /// <summary>
    /// Wraps a HashProcessor and passes its message and progress events on to the owner. Setters
    /// turn DirectoryException into OperationFailedException. Getters pass exceptions through
    /// unwrapped.
    /// </summary>
    internal class ProtocolChannel : IProgressListener, IDisposable
    {
        public ProtocolChannel()
            : this(null)
        {
        }

        public ProtocolChannel(IProtocolChannelOwner abase)
            : this(abase, null)
        {
        }

        private HashProcessor hashProcessor = null;
        private IProtocolChannelOwner owner = null;
        /// <summary>
        /// When ownerobj is null, this object is passed as the processor's owner object instead.
        /// </summary>
        public ProtocolChannel(IProtocolChannelOwner abase, Object ownerobj)
        {
            owner = abase;
            // Default settings are applied in order. A DirectoryException during setup is
            // swallowed, so construction always succeeds, keeping whatever settings were applied
            // before the failure.
            try
            {
                hashProcessor = new HashProcessor(this, ownerobj == null ? this : ownerobj);
                hashProcessor.SetAlgorithm(2);
                hashProcessor.SetResetRequired(true);
                hashProcessor.SetInputFile("");
                hashProcessor.SetInputData(new byte[0]);
                hashProcessor.SetKey(new byte[0]);
            }
            catch (DirectoryException)
            {
            }
        }

        /// <summary>
        /// Safe to call more than once, because the field is cleared after the first disposal. Any
        /// call after disposal that touches hashProcessor fails on the null field.
        /// </summary>
        public void Dispose()
        {
            if (hashProcessor != null)
            {
                hashProcessor.Dispose();
                hashProcessor = null;
            }
        }

        public void SetLevel(int level)
        {
            try
            {
                hashProcessor.SetAlgorithm(level);
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        public void SetFlag(bool flag)
        {
            try
            {
                hashProcessor.SetResetRequired(flag);
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        /// <summary>
        /// Returns the result of the most recent ComputeHash, so Flush must run first.
        /// </summary>
        public byte[] GetOutput()
        {
            byte[] keyArray = hashProcessor.GetResult();
            return keyArray;
        }

        /// <summary>
        /// Copies len bytes starting at offset and sets them as the processor's input. Each call
        /// replaces the previous input rather than adding to it.
        /// </summary>
        public void WriteBytes(byte[] barray, int offset, int len)
        {
            try
            {
                hashProcessor.SetInputData(ByteUtils.CopyRange(barray, offset, len));
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        /// <summary>
        /// Runs the hash over the input set by WriteBytes. Any failure is raised here, not at write
        /// time.
        /// </summary>
        public void Flush()
        {
            try
            {
                hashProcessor.ComputeHash();
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        /// <summary>
        /// Events are dropped silently when no owner was supplied.
        /// </summary>
        public virtual void NotifyMessage(int state, String message)
        {
            if (owner != null)
            {
                owner.OnMessage(state, message);
            }
        }

        public virtual void NotifyProgress(long received, int total)
        {
            if (owner != null)
            {
                owner.OnProgress(received, total);
            }
        }

    }

    /// <summary>
    /// Wraps an RsaProcessor with certificate-store settings and passes its events on to the owner.
    /// Setters turn DirectoryException into OperationFailedException.
    /// </summary>
    internal class CertificateStore : IOperationProgress, IDisposable
    {
        public CertificateStore()
            : this(null)
        {
        }

        public CertificateStore(ICertificateStoreOwner abase)
            : this(abase, null)
        {
        }

        private RsaProcessor rsaProcessor = null;
        private ICertificateStoreOwner owner = null;
        /// <summary>
        /// As with the other wrappers, this object stands in for a null ownerobj, and setup errors
        /// are swallowed.
        /// </summary>
        public CertificateStore(ICertificateStoreOwner abase, Object ownerobj)
        {
            owner = abase;
            try
            {
                rsaProcessor = new RsaProcessor(this, ownerobj == null ? this : ownerobj);
                rsaProcessor.SetHashAlgorithm(2);
                rsaProcessor.SetSignature(new byte[0]);
                rsaProcessor.SetInput(new byte[0]);
                rsaProcessor.SetInputFile("");
                rsaProcessor.SetMemoryInput(new byte[0]);
                rsaProcessor.SetOutputFile("");
                rsaProcessor.SetOverwrite(false);
                rsaProcessor.SetHashInput(false);
            }
            catch (DirectoryException)
            {
            }
        }

        public void Dispose()
        {
            if (rsaProcessor != null)
            {
                rsaProcessor.Dispose();
                rsaProcessor = null;
            }
        }

        /// <summary>
        /// Installs a fresh Certificate. The store setters below all act on the processor's current
        /// certificate, so settings made before this call are lost.
        /// </summary>
        public void ResetStore()
        {
            try
            {
                rsaProcessor.SetCertificate(new Certificate());
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        /// <summary>
        /// The string is decoded by ByteUtils.DecodeString before being set as store data.
        /// </summary>
        public void AddCertificate(String data)
        {
            try
            {
                rsaProcessor.GetCertificate().SetStoreData(ByteUtils.DecodeString(data));
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        public void SetPassword(String password)
        {
            try
            {
                rsaProcessor.GetCertificate().SetStorePassword(password);
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        public void SetStoreKind(int kind)
        {
            try
            {
                rsaProcessor.GetCertificate().SetStoreType(kind);
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        /// <summary>
        /// Matching ignores case because the name is upper-cased first. Known names map to store
        /// types 0 to 19. A null or unknown name raises DirectoryException, which is rethrown as
        /// OperationFailedException.
        /// </summary>
        public void SetStoreKindByName(String keytype)
        {
            try
            {
                if (keytype == null)
                {
                    throw new DirectoryException("The Enum string value can't be null.");
                }
                // ToUpper uses the current culture, so the matching depends on the thread culture
                // for non-ASCII input.
                switch (keytype.ToUpper())
                {
                    case "USER":
                        SetStoreKind(0);
                        break;
                    case "MACHINE":
                        SetStoreKind(1);
                        break;
                    case "PFXFILE":
                        SetStoreKind(2);
                        break;
                    case "PFXBLOB":
                        SetStoreKind(3);
                        break;
                    case "JKSFILE":
                        SetStoreKind(4);
                        break;
                    case "JKSBLOB":
                        SetStoreKind(5);
                        break;
                    case "PEMKEY_FILE":
                        SetStoreKind(6);
                        break;
                    case "PEMKEY_BLOB":
                        SetStoreKind(7);
                        break;
                    case "PUBLIC_KEY_FILE":
                        SetStoreKind(8);
                        break;
                    case "PUBLIC_KEY_BLOB":
                        SetStoreKind(9);
                        break;
                    case "SSHPUBLIC_KEY_BLOB":
                        SetStoreKind(10);
                        break;
                    case "P7BFILE":
                        SetStoreKind(11);
                        break;
                    case "P7BBLOB":
                        SetStoreKind(12);
                        break;
                    case "SSHPUBLIC_KEY_FILE":
                        SetStoreKind(13);
                        break;
                    case "PPKFILE":
                        SetStoreKind(14);
                        break;
                    case "PPKBLOB":
                        SetStoreKind(15);
                        break;
                    case "XMLFILE":
                        SetStoreKind(16);
                        break;
                    case "XMLBLOB":
                        SetStoreKind(17);
                        break;
                    case "JWKFILE":
                        SetStoreKind(18);
                        break;
                    case "JWKBLOB":
                        SetStoreKind(19);
                        break;
                    default:
                        throw new DirectoryException("The Enum string value '" + keytype + "' is invalid.");
                }
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        public void SetAlias(String alias)
        {
            try
            {
                rsaProcessor.GetCertificate().SetSubject(alias);
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        /// <summary>
        /// Despite the name, this sets the processor's hash algorithm.
        /// </summary>
        public void SetOptions(int options)
        {
            try
            {
                rsaProcessor.SetHashAlgorithm(options);
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        public byte[] GetCertificateData()
        {
            byte[] reData = rsaProcessor.GetOutput();
            return reData;
        }

        /// <summary>
        /// The string is converted to bytes using the processor's own encoding and becomes the
        /// memory input. It replaces any earlier input.
        /// </summary>
        public void SaveStore(String barray)
        {
            try
            {
                rsaProcessor.SetMemoryInput(CryptoHelper.DeriveBytes(barray, rsaProcessor.GetEncoding()));
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        /// <summary>
        /// Runs the processor with all settings made so far. Errors in earlier settings may only
        /// surface here.
        /// </summary>
        public void CloseStore()
        {
            try
            {
                rsaProcessor.Execute();
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        public virtual void NotifyMessage(int state, String message)
        {
            if (owner != null)
            {
                owner.OnMessage(state, message);
            }
        }

        public virtual void NotifyProgress(long received, int total)
        {
            if (owner != null)
            {
                owner.OnProgress(received, total);
            }
        }

    }

    /// <summary>
    /// Wraps a CipherProcessor and passes its message, entry and pair events on to the owner.
    /// DecryptValue rethrows DirectoryException as OperationFailedException.
    /// </summary>
    internal class EncryptionSettings : IEncryptionListener, IDisposable
    {
        public EncryptionSettings()
            : this(null)
        {
        }

        public EncryptionSettings(IEncryptionSettingsOwner abase)
            : this(abase, null)
        {
        }

        private CipherProcessor cipherProcessor = null;
        private IEncryptionSettingsOwner owner = null;
        /// <summary>
        /// Defaults are 3DES with padding, hex text and SHA256. As elsewhere, setup errors are
        /// swallowed.
        /// </summary>
        public EncryptionSettings(IEncryptionSettingsOwner abase, Object ownerobj)
        {
            owner = abase;
            try
            {
                cipherProcessor = new CipherProcessor(this, ownerobj == null ? this : ownerobj);
                cipherProcessor.SetUseHex(true);
                cipherProcessor.SetAlgorithm("3DES");
                cipherProcessor.SetUsePadding(true);
                cipherProcessor.SetOverwrite(false);
                cipherProcessor.SetKeyPassword("");
                cipherProcessor.SetKeyData(new byte[0]);
                cipherProcessor.SetInputFile("");
                cipherProcessor.SetOutputFile("");
                cipherProcessor.SetHashAlgorithm("SHA256");
            }
            catch (DirectoryException)
            {
            }
        }

        public void Dispose()
        {
            if (cipherProcessor != null)
            {
                cipherProcessor.Dispose();
                cipherProcessor = null;
            }
        }

        /// <summary>
        /// Not wrapped, so it throws whatever GetKey or GetName throws, including when no key is
        /// set.
        /// </summary>
        public String GetKeyName()
        {
            String reData = cipherProcessor.GetKey().GetName();
            return reData;
        }

        public String DecryptValue(String value)
        {
            try
            {
                return cipherProcessor.Decrypt(value);
            }
            catch (DirectoryException e)
            {
                throw new OperationFailedException(e);
            }
        }

        public virtual void NotifyMessage(int state, String message)
        {
            if (owner != null)
            {
                owner.OnMessage(state, message);
            }
        }

        public virtual void NotifyEntry(String first, String second, String third)
        {
            if (owner != null)
            {
                owner.OnEntry(first, second, third);
            }
        }

        public virtual void NotifyPair(String name, String value)
        {
            if (owner != null)
            {
                owner.OnPair(name, value);
            }
        }

    }

    /// <summary>
    /// Wraps a MimeMessage. Failures surface as ConnectionRefusedException rather than
    /// OperationFailedException.
    /// </summary>
    internal class ResultCollection : IMimeHost, IDisposable
    {
        public ResultCollection()
            : this(null)
        {
        }

        public ResultCollection(IResultCollectionOwner abase)
            : this(abase, null)
        {
        }

        private MimeMessage mimeMessage = null;
        private IResultCollectionOwner owner = null;
        public ResultCollection(IResultCollectionOwner abase, Object ownerobj)
        {
            owner = abase;
            try
            {
                mimeMessage = new MimeMessage(this, ownerobj == null ? this : ownerobj);
                mimeMessage.SetBoundary("");
                mimeMessage.SetContentType("");
                mimeMessage.SetTransferEncoding("");
                mimeMessage.SetPartEncoding("");
            }
            catch (DirectoryException)
            {
            }
        }

        public void Dispose()
        {
            if (mimeMessage != null)
            {
                mimeMessage.Dispose();
                mimeMessage = null;
            }
        }

        public void AddItem(String item)
        {
            try
            {
                // The text is encoded with the message's charset. Each call replaces the body; it
                // does not add another part.
                mimeMessage.SetBody(CryptoHelper.DeriveBytes(item, ((MimeContext)mimeMessage).GetCharset()));
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        /// <summary>
        /// Counts the parts held by the message, which may differ from the number of AddItem calls.
        /// </summary>
        public int GetCount()
        {
            int qsize = mimeMessage.GetParts().Count;
            return qsize;
        }

        /// <summary>
        /// i must be in the range 0 to GetCount()-1. Otherwise the list indexer throws, and the
        /// exception is not wrapped.
        /// </summary>
        public byte[] GetItemBytes(int i)
        {
            byte[] strData = ((MimePart)mimeMessage.GetParts()[i]).GetContent();
            return strData;
        }

        public void CommitItems()
        {
            try
            {
                mimeMessage.SaveAsStream();
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public virtual void NotifyMessage(int state, String message)
        {
            if (owner != null)
            {
                owner.OnMessage(state, message);
            }
        }

        public virtual void NotifyData(int state, String message, byte[] data)
        {
            if (owner != null)
            {
                owner.OnData(state, message, data);
            }
        }

        public virtual void NotifyCode(int state)
        {
            if (owner != null)
            {
                owner.OnCode(state);
            }
        }

    }

    /// <summary>
    /// Wraps a ListingParser and passes all its parse events on to the owner. Setters rethrow
    /// DirectoryException as ConnectionRefusedException. Indexed getters expect i in the range 0 to
    /// GetCount()-1.
    /// </summary>
    internal class ListingReader : IListingHost, IDisposable
    {
        public ListingReader()
            : this(null)
        {
        }

        public ListingReader(IListingReaderOwner abase)
            : this(abase, null)
        {
        }

        private ListingParser listingParser = null;
        private IListingReaderOwner owner = null;
        public ListingReader(IListingReaderOwner abase, Object ownerobj)
        {
            owner = abase;
            try
            {
                listingParser = new ListingParser(this, ownerobj == null ? this : ownerobj);
                listingParser.SetFlag(true);
                listingParser.SetName("");
                listingParser.SetPrefix("");
                listingParser.SetNamespace("");
                listingParser.SetPath("");
                listingParser.SetStrict(false);
                listingParser.SetValidate(true);
                listingParser.SetEncoding("");
                listingParser.SetBase("");
                listingParser.SetFilter("");
                listingParser.SetOrder("");
                listingParser.SetRoot("");
            }
            catch (DirectoryException)
            {
            }
        }

        public void Dispose()
        {
            if (listingParser != null)
            {
                listingParser.Dispose();
                listingParser = null;
            }
        }

        public void SetFlag(bool flag)
        {
            try
            {
                listingParser.SetFlag(flag);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public void SetName(String name)
        {
            try
            {
                listingParser.SetName(name);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public int GetCount()
        {
            int qsize = listingParser.GetAttributes().Count;
            return qsize;
        }

        public String GetFirstValue(int i)
        {
            // The first value is the attribute's name; GetSecondValue returns its prefix.
            String strData = ((AttributeEntry)listingParser.GetAttributes()[i]).GetName();
            return strData;
        }

        public String GetSecondValue(int i)
        {
            String strData = ((AttributeEntry)listingParser.GetAttributes()[i]).GetPrefix();
            return strData;
        }

        public String GetCurrentName()
        {
            String strData = listingParser.GetCurrentName();
            return strData;
        }

        public void SetFilter(String filter)
        {
            try
            {
                listingParser.SetFilter(filter);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public String GetFilter()
        {
            String strData = listingParser.GetFilter();
            return strData;
        }

        public void ResetReader()
        {
            try
            {
                listingParser.Reset();
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public virtual void OnCharacters(String text)
        {
            if (owner != null)
            {
                owner.OnCharacters(text);
            }
        }

        public virtual void OnComment(String text)
        {
            if (owner != null)
            {
                owner.OnComment(text);
            }
        }

        public virtual void OnEndElement(String ns, String element, String qname, bool isEmpty)
        {
            if (owner != null)
            {
                owner.OnEndElement(ns, element, qname, isEmpty);
            }
        }

        public virtual void OnEndPrefixMapping(String prefix)
        {
            if (owner != null)
            {
                owner.OnEndPrefixMapping(prefix);
            }
        }

        public virtual void OnError(int code, String description)
        {
            if (owner != null)
            {
                owner.OnError(code, description);
            }
        }

        public virtual void OnEvalEntity(String entity, String[] value)
        {
            if (owner != null)
            {
                owner.OnEvalEntity(entity, value);
            }
        }

        public virtual void OnIgnorableWhitespace(String text)
        {
            if (owner != null)
            {
                owner.OnIgnorableWhitespace(text);
            }
        }

        public virtual void OnMeta(String text)
        {
            if (owner != null)
            {
                owner.OnMeta(text);
            }
        }

        public virtual void OnProcessingInstruction(String text)
        {
            if (owner != null)
            {
                owner.OnProcessingInstruction(text);
            }
        }

        public virtual void OnSpecialSection(String sectionId, String text)
        {
            if (owner != null)
            {
                owner.OnSpecialSection(sectionId, text);
            }
        }

        public virtual void OnStartElement(String ns, String element, String qname, bool isEmpty)
        {
            if (owner != null)
            {
                owner.OnStartElement(ns, element, qname, isEmpty);
            }
        }

        public virtual void OnStartPrefixMapping(String prefix, String uri)
        {
            if (owner != null)
            {
                owner.OnStartPrefixMapping(prefix, uri);
            }
        }

        public virtual void OnMessage(String text)
        {
            if (owner != null)
            {
                owner.OnMessage(text);
            }
        }

    }

}

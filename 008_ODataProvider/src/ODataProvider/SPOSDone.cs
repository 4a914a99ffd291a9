using Microsoft.Win32;
using System;
using System.Data;
using System.Data.CData.SharePoint;
using System.Data.Common;

namespace ODataProvider
{
    /// <summary>
    /// Builds the provider's exceptions and resolves their messages through the Localizer. Message
    /// text doubles as the lookup key, so a string here only matches if it is identical to the one
    /// passed to ResolveMessage.
    /// </summary>
    internal class ExceptionFactory : LocalizableBase
    {
        private StringDictionary<string, string> languageStrings_ = null;
        public ExceptionFactory()
            : base()
        {
            // Each entry maps the English message to its text for Localizer.Language. Adding the
            // same key twice goes through StringDictionary.Add, so its duplicate handling applies.
            languageStrings_ = new StringDictionary<string, string>();
            languageStrings_.Add("More restrictions were provided than the requested schema ('{0}') supports.", "TBD");
            languageStrings_.Add("The command could not be executed within the specified timeout.", "TBD");
            languageStrings_.Add("The connection is already open.", "TBD");
            languageStrings_.Add("Cannot execute a command on a closed connection.", "TBD");
            languageStrings_.Add("You must specify a connection object before executing the command.", "TBD");
            languageStrings_.Add("Cannot read a closed data reader.", "TBD");
            languageStrings_.Add("Cannot access values on result set without calling Read() at least once.", "TBD");
            languageStrings_.Add("Cannot read past the last record in the result set.", "TBD");
            languageStrings_.Add("This method or property cannot be called on Null values.", "TBD");
            languageStrings_.Add("The specified command cannot be executed when offline.", "TBD");
            languageStrings_.Add(Strings.Parameters_, "TBD");
            languageStrings_.Add("A connection must be opened before it can be tested.", "TBD");
            languageStrings_.Add("Invalid attempt to call NextResult when reader is closed.", "TBD");
            languageStrings_.Add("The requested collection ({0}) is not defined.", "TBD");
            languageStrings_.Add("The provider does not support bytes type now.", "TBD");
            languageStrings_.Add("Invalid parameters.", "TBD");
        }

        /// <summary>
        /// Maps a provider error code to its fixed English text. Any code not listed, including
        /// 500, yields an empty string, so callers still get the code but no base text.
        /// </summary>
        private static string GetErrorMessage(int errcode)
        {
            switch (errcode)
            {
                case 101:
                    return "The command could not be executed within the specified timeout.";
                case 200:
                    return "The connection is already open.";
                case 201:
                    return "Cannot execute a command on a closed connection.";
                case 240:
                    return "You must specify a connection object before executing the command.";
                case 300:
                    return "Cannot read a closed data reader.";
                case 301:
                    return "Cannot access values on result set without calling Read() at least once.";
                case 302:
                    return "Cannot read past the last record in the result set.";
                case 401:
                    return "This method or property cannot be called on Null values.";
                case 450:
                    return "The specified command cannot be executed when offline.";
                case 500:
                    return "";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Turns any exception into a SharePointException with provider code 500, keeping the
        /// original as the inner exception. tgtException must not be null, because its Message is
        /// read below.
        /// </summary>
        public static Exception WrapException(Exception tgtException)
        {
            // Stays 0 when no SPOSException appears anywhere in the chain.
            int serverCode = 0;
            Exception innerException = tgtException;
            // Walks the InnerException chain from the outermost exception inward. The first
            // SPOSException found supplies the server code, and any deeper ones are ignored.
            do
            {
                if (innerException == null)
                {
                    break;
                }
                if (innerException is SPOSException)
                {
                    serverCode = ((SPOSException)innerException).GetServerCode();
                    break;
                }
                innerException = innerException.InnerException;
            } while (innerException != null);

            // The message is passed on unchanged. The SharePointException constructor adds the
            // "[500] " prefix.
            Exception convException = new System.Data.CData.SharePoint.SharePointException(
                 500, serverCode, tgtException.Message, tgtException);

            return convException;
        }

        /// <summary>
        /// Returns the localized text only when the requested language is the current Localizer
        /// language and a translation is registered. Otherwise the input string comes back
        /// unchanged, so a missing entry never produces null.
        /// </summary>
        public String ResolveMessage(String language, String rscstring)
        {
            String newstr = rscstring;
            if (language.Equals(Localizer.Language))
            {
                String tmp = languageStrings_.Get(rscstring);
                if (tmp != null)
                {
                    newstr = tmp;
                }
            }
            return newstr;
        }

        string LocalizableBase.Localize(string language, string key) { return ResolveMessage(language, key); }

        /// <summary>
        /// Formats through the shared instance_, so the localization table above is used for every
        /// static caller.
        /// </summary>
        public static String FormatMessage(String str, params Object[] args)
        {
            return Localizer.Format(instance_, str, args);
        }

        /// <summary>
        /// Only param[0] is considered, and only if it is an Exception; any other extra arguments
        /// are ignored. Example: errcode 301 with errmsg "x" gives "Cannot access values on result
        /// set without calling Read() at least once.--x". An unlisted code such as 999 gives "--x",
        /// which the exception turns into "[999] --x".
        /// </summary>
        public static DbException CreateDbException(int errcode, String errmsg, params Object[] param)
        {
            DbException exp = BuildException(errcode, GetErrorMessage(errcode) + "--" + errmsg,
                   (param != null && param.Length > 0) ? param[0] as Exception : null
                   );
            return exp;
        }

        /// <summary>
        /// The message is only the fixed text for errcode. For codes with no entry it is empty,
        /// leaving just the "[code] " prefix.
        /// </summary>
        public static System.Data.CData.SharePoint.SharePointException CreateException(int errcode)
        {
            System.Data.CData.SharePoint.SharePointException exp = BuildException(errcode, GetErrorMessage(errcode), null);
            return exp;
        }

        /// <summary>
        /// Uses errmsg as given, with no fixed text added, for codes whose wording comes from the
        /// caller.
        /// </summary>
        public static System.Data.CData.SharePoint.SharePointException CreateExceptionWithText(int errcode, String errmsg)
        {
            System.Data.CData.SharePoint.SharePointException exp = BuildException(errcode, errmsg, null);
            return exp;
        }

        /// <summary>
        /// Shared builder for the Create* methods. The server code is looked up in the same way as
        /// in WrapException. A null innerException is allowed and gives server code 0.
        /// </summary>
        public static System.Data.CData.SharePoint.SharePointException BuildException(int errcode, String errmsg, Exception innerException)
        {
            int serverCode = 0;
            Exception exception = innerException;
            // The null check comes before the type test, so a null inner exception exits at once
            // with serverCode still 0.
            do
            {
                if (exception == null)
                {
                    break;
                }
                if (exception is SPOSException)
                {
                    serverCode = ((SPOSException)exception).GetServerCode();
                    break;
                }
                exception = exception.InnerException;
            } while (exception != null);

            System.Data.CData.SharePoint.SharePointException exp =
                new System.Data.CData.SharePoint.SharePointException(errcode, serverCode, errmsg, innerException);
            return exp;
        }

        /// <summary>
        /// This is the single shared instance used by FormatMessage. It is created during static
        /// initialization, so the table above is filled before any static call can format.
        /// </summary>
        private static ExceptionFactory instance_ = new ExceptionFactory();

    }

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

    /// <summary>
    /// Wraps an XmlTextParser. Suffix A reads the namespaces, B the current element's attributes,
    /// and C the child nodes. Each group has its own count, and the index must stay below that
    /// count.
    /// </summary>
    internal class MetadataReader : ISessionHandler, IDisposable
    {
        public MetadataReader()
            : this(null)
        {
        }

        public MetadataReader(IXmlEventHandler abase)
            : this(abase, null)
        {
        }

        private XmlTextParser xmlParser = null;
        private IXmlEventHandler owner = null;
        /// <summary>
        /// By default the parser builds a DOM, normalizes newlines and checks element balance. As
        /// elsewhere, setup errors are swallowed.
        /// </summary>
        public MetadataReader(IXmlEventHandler abase, Object ownerobj)
        {
            owner = abase;
            try
            {
                xmlParser = new XmlTextParser(this, ownerobj == null ? this : ownerobj);
                xmlParser.SetBuildDom(true);
                xmlParser.SetNormalizeNewlines(true);
                xmlParser.SetCheckElementBalance(true);
                xmlParser.ValidateXPath("");
            }
            catch (DirectoryException)
            {
            }
        }

        public void Dispose()
        {
            if (xmlParser != null)
            {
                xmlParser.Dispose();
                xmlParser = null;
            }
        }

        /// <summary>
        /// The owner can be replaced at any time. Events raised after this go to the new handler,
        /// and null silences them.
        /// </summary>
        public void SetCallback(IXmlEventHandler mStream)
        {
            owner = mStream;
        }

        public void SetFlag(bool buildDom)
        {
            try
            {
                xmlParser.SetBuildDom(buildDom);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public int GetCountA()
        {
            int qsize = xmlParser.GetNamespaces().Count;
            return qsize;
        }

        public String GetNameA(int i)
        {
            String strData = ((NamespaceEntry)xmlParser.GetNamespaces()[i]).GetPrefix();
            return strData;
        }

        public String GetValueA(int i)
        {
            String strData = ((NamespaceEntry)xmlParser.GetNamespaces()[i]).GetUri();
            return strData;
        }

        public void SetOptionA(bool checkBalance)
        {
            try
            {
                xmlParser.SetCheckElementBalance(checkBalance);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public int GetCountB()
        {
            int qsize = xmlParser.GetCurrentAttributes().Count;
            return qsize;
        }

        public String GetNameB(int i)
        {
            String strData = ((AttributeEntry)xmlParser.GetCurrentAttributes()[i]).GetName();
            return strData;
        }

        public String GetValueB(int i)
        {
            String strData = ((AttributeEntry)xmlParser.GetCurrentAttributes()[i]).GetValue();
            return strData;
        }

        /// <summary>
        /// The "type" value is the attribute's namespace, and the description below is its prefix.
        /// </summary>
        public String GetTypeB(int i)
        {
            String strData = ((AttributeEntry)xmlParser.GetCurrentAttributes()[i]).GetNamespace();
            return strData;
        }

        public String GetDescriptionB(int i)
        {
            String strData = ((AttributeEntry)xmlParser.GetCurrentAttributes()[i]).GetPrefix();
            return strData;
        }

        public int GetCountC()
        {
            int qsize = xmlParser.GetChildNodes().Count;
            return qsize;
        }

        public String GetNameC(int i)
        {
            String strData = ((XmlNode)xmlParser.GetChildNodes()[i]).GetName();
            return strData;
        }

        public String GetValueC(int i)
        {
            String strData = ((XmlNode)xmlParser.GetChildNodes()[i]).GetValue();
            return strData;
        }

        public String GetTypeC(int i)
        {
            String strData = ((XmlNode)xmlParser.GetChildNodes()[i]).GetNamespace();
            return strData;
        }

        public String GetDescriptionC(int i)
        {
            String strData = ((XmlNode)xmlParser.GetChildNodes()[i]).GetPrefix();
            return strData;
        }

        public String GetStringH()
        {
            String strData = xmlParser.GetNodeLocalName();
            return strData;
        }

        public String GetStringM()
        {
            String strData = xmlParser.GetNodeNamespace();
            return strData;
        }

        public String GetStringX()
        {
            String strData = xmlParser.GetParentName();
            return strData;
        }

        public String GetStringB()
        {
            String strData = xmlParser.GetLastXPathValue();
            return strData;
        }

        public void SetStringValue(String xpath)
        {
            try
            {
                xmlParser.ValidateXPath(xpath);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public String GetStringZ()
        {
            String strData = xmlParser.GetNodePrefix();
            return strData;
        }

        public String GetStringJO()
        {
            String strData = xmlParser.GetNodeName();
            return strData;
        }

        public String GetStringJq()
        {
            String strData = xmlParser.GetNodeText();
            return strData;
        }

        /// <summary>
        /// Feeds characters into the parser in pieces. Events reach the owner while parsing, before
        /// ResetValues flushes.
        /// </summary>
        public void WriteChars(char[] ch, int offset, int len)
        {
            try
            {
                xmlParser.AppendChars(ch, offset, len);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public String ParseValue(String name)
        {
            try
            {
                return xmlParser.GetAttribute(name);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public String ConvertValue(String value)
        {
            try
            {
                return xmlParser.ResolveValue(value);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public bool CheckValue(String xpath)
        {
            try
            {
                return xmlParser.HasNode(xpath);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        public void SetValue(String text)
        {
            try
            {
                xmlParser.AppendText(text);
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        /// <summary>
        /// Flushes the parser, so any content still buffered is processed and its events are
        /// raised.
        /// </summary>
        public void ResetValues()
        {
            try
            {
                xmlParser.Flush();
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
    }

}

namespace System.Data.CData.SharePoint
{
    /// <summary>
    /// The provider's public exception type. The message always starts with "[code] ", for example
    /// code 201 gives "[201] Cannot execute a command on a closed connection.".
    /// </summary>
    [Serializable]
    public class SharePointException : DbException
    {
        internal int code;
        internal int kind;
        public SharePointException(int code, String message)
            : this(code, 0, message, null)
        {
        }
        public SharePointException(int code, String message, Exception innerException)
            : this(code, 0, message, innerException)
        {
        }

        public SharePointException(int code, int kind, String message, Exception innerException)
            : base("[" + code + "] " + message, innerException)
        {
            this.code = code;
            this.kind = kind;
            // Kind is also stored in Data, where callers holding only a DbException can read it.
            Data["ErrorKind"] = kind;
        }
        /// <summary>
        /// Values that are not defined in ExceptionKind, including the default 0 if it is not a
        /// member, are reported as OtherError rather than cast blindly.
        /// </summary>
        public ExceptionKind Kind
        {
            get
            {
                if (Enum.IsDefined(typeof(ExceptionKind), kind))
                    return (ExceptionKind)kind;
                return ExceptionKind.OtherError;
            }
        }

        /// <summary>
        /// Restores only "code", which is the only field GetObjectData writes.
        /// </summary>
        protected SharePointException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext ctxt)
            : base(info, ctxt)
        {
            code = (int)info.GetValue("code", typeof(int));
        }

        [System.Security.Permissions.SecurityPermissionAttribute(System.Security.Permissions.SecurityAction.LinkDemand, Flags = System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter)]
        public override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
        {
            info.AddValue("code", this.code);
            base.GetObjectData(info, context);
        }
    }
}

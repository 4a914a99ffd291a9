using Microsoft.Win32;
using System;
using System.Data;
using System.Data.CData.SharePoint;
using System.Data.Common;

namespace ODataProvider
{
    // The hash and RSA wrappers, moved out of ComponentWrappers.cs (whose other wrappers stay out).

    /// <summary>
    /// Wraps a HashProcessor and passes its message and progress events on to the owner. Setters
    /// turn DirectoryException into OperationFailedException. Getters pass exceptions through
    /// unwrapped.
    /// </summary>
    internal class ProtocolChannel : IProgressListener, IDisposable
    {
        void IProgressListener.HC(int state, string message) { NotifyMessage(state, message); }
        void IProgressListener.HI(long received, int total) { NotifyProgress(received, total); }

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
            return hashProcessor.GetResult();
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
        void IOperationProgress.HH(int state, string message) { NotifyMessage(state, message); }
        void IOperationProgress.HQ(long received, int total) { NotifyProgress(received, total); }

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
            return rsaProcessor.GetOutput();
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

    /// <summary>The owner the hash wrapper hands its messages and progress to.</summary>
    internal interface IProtocolChannelOwner
    {
        void OnMessage(int state, string message);
        void OnProgress(long received, int total);
    }

    /// <summary>The owner the RSA wrapper hands its messages and progress to.</summary>
    internal interface ICertificateStoreOwner
    {
        void OnMessage(int state, string message);
        void OnProgress(long received, int total);
    }

    /// <summary>The owner of the hash processor that takes its messages and progress.</summary>
    internal interface IProgressListener
    {
        void HC(int state, string message);
        void HI(long received, int total);
    }
}

using Microsoft.Win32;
using System;
using System.Data;
using System.Data.CData.SharePoint;
using System.Data.Common;

namespace ODataProvider
{
    // The MIME wrapper, moved out of ComponentWrappers.cs (whose other wrappers stay out).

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
            return mimeMessage.GetParts().Count;
        }

        /// <summary>
        /// i must be in the range 0 to GetCount()-1. Otherwise the list indexer throws, and the
        /// exception is not wrapped.
        /// </summary>
        public byte[] GetItemBytes(int i)
        {
            return ((MimePart)mimeMessage.GetParts()[i]).GetContent();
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

        void IMimeHost.gt(int partIndex, string name, byte[] value) { NotifyData(partIndex, name, value); }
        void IMimeHost.oz(int percent) { NotifyCode(percent); }

        public virtual void NotifyCode(int state)
        {
            if (owner != null)
            {
                owner.OnCode(state);
            }
        }

    }
}

namespace ODataProvider
{
    /// <summary>The owner a ResultCollection passes the message's events to.</summary>
    internal interface IResultCollectionOwner
    {
        void OnMessage(int state, string message);
        void OnData(int state, string message, byte[] data);
        void OnCode(int state);
    }
}

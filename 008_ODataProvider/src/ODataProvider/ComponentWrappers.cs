/*
 * Two adapters each own one engine object, a CipherProcessor or a ListingParser, set its defaults
 * in the constructor, expose a few of its calls, and relay its callbacks to an optional owner
 * interface. Each engine is created with its wrapper as the listener, so engine events flow
 * through the wrapper's virtual relay methods and reach the owner only when one was given. A
 * failure during setup is swallowed. The engine field is then null if construction threw, or set
 * but only partly configured if a setter threw. Dispose releases the engine and clears the field,
 * after which the forwarding calls throw NullReferenceException.
 */
using Microsoft.Win32;
using System;
using System.Data;
using System.Data.CData.SharePoint;
using System.Data.Common;

namespace ODataProvider
{
    /// <summary>
    /// Wraps a CipherProcessor and passes its message, entry and pair events on to the owner.
    /// DecryptValue rethrows DirectoryException as OperationFailedException.
    /// </summary>
    internal class EncryptionSettings : IEncryptionListener, IDisposable
    {
        /// <summary>
        /// Chains through the one-argument constructor with a null owner, so every Notify call does
        /// nothing.
        /// </summary>
        public EncryptionSettings()
            : this(null)
        {
        }

        /// <summary>
        /// Passing null as ownerobj makes the processor receive this wrapper as its second argument
        /// as well.
        /// </summary>
        public EncryptionSettings(IEncryptionSettingsOwner abase)
            : this(abase, null)
        {
        }

        /// <summary>
        /// The field is null before construction succeeds and after Dispose. GetKeyName and
        /// DecryptValue use it without a null check.
        /// </summary>
        private CipherProcessor cipherProcessor = null;
        /// <summary>
        /// Each Notify method checks this field, so a null owner drops events instead of failing.
        /// </summary>
        private IEncryptionSettingsOwner owner = null;
        /// <summary>
        /// Defaults are 3DES with padding, hex text and SHA256. As elsewhere, setup errors are
        /// swallowed.
        /// </summary>
        public EncryptionSettings(IEncryptionSettingsOwner abase, Object ownerobj)
        {
            // The owner is assigned before the processor exists, so events raised while the
            // setters run already reach it.
            owner = abase;
            try
            {
                // The wrapper is handed over as the listener, so processor events come back
                // through NotifyMessage, NotifyEntry and NotifyPair.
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
            // The null check makes a second Dispose a no-op. Clearing the field afterwards means
            // later calls fail with NullReferenceException rather than reaching a disposed
            // processor.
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
                // Only DirectoryException is translated. Any other exception type from Decrypt
                // passes through unchanged.
                return cipherProcessor.Decrypt(value);
            }
            catch (DirectoryException e)
            {
                // The caught DirectoryException is given to the new exception's constructor, so
                // callers catch OperationFailedException instead.
                throw new OperationFailedException(e);
            }
        }

        /// <summary>
        /// The method is virtual, so a subclass can intercept processor messages before or instead
        /// of the owner.
        /// </summary>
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

        /// <summary>
        /// Chains to the full constructor with ownerobj null, so the parser's second argument
        /// becomes this wrapper.
        /// </summary>
        public ListingReader(IListingReaderOwner abase)
            : this(abase, null)
        {
        }

        private ListingParser listingParser = null;
        /// <summary>
        /// When null, every relay method below returns without doing anything.
        /// </summary>
        private IListingReaderOwner owner = null;
        public ListingReader(IListingReaderOwner abase, Object ownerobj)
        {
            // The owner is set before the parser is built, so callbacks fired during setup are
            // already relayed.
            owner = abase;
            try
            {
                // The parser reports its events back through the On* methods of this wrapper.
                listingParser = new ListingParser(this, ownerobj == null ? this : ownerobj);
                // The defaults are flag on, strict off and validate on, with every text setting
                // empty.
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
            // Repeated calls are harmless, but every other member except the relays dereferences
            // the cleared field.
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
                // Like the other setters, this wraps the parser error so callers see
                // ConnectionRefusedException.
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
            // The attribute list is fetched again on each call, so the count reflects the parser's
            // state at that moment.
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
            // If the entry is not an AttributeEntry, the cast throws InvalidCastException. An
            // index outside 0 to GetCount()-1 throws from the list indexer.
            String strData = ((AttributeEntry)listingParser.GetAttributes()[i]).GetPrefix();
            return strData;
        }

        public String GetCurrentName()
        {
            // Unlike the setters, getters are not wrapped, so parser errors surface in their own
            // type.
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
            // This is the read side of SetFilter. Any DirectoryException here is not converted.
            String strData = listingParser.GetFilter();
            return strData;
        }

        public void ResetReader()
        {
            try
            {
                // Reset failures are converted to ConnectionRefusedException, the same as the
                // setters.
                listingParser.Reset();
            }
            catch (DirectoryException e)
            {
                throw new ConnectionRefusedException(e);
            }
        }

        /// <summary>
        /// All relay methods are virtual, so a subclass can override any of them to handle an event
        /// itself.
        /// </summary>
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

        /// <summary>
        /// The parser's error code and description are passed on unchanged. The wrapper itself
        /// throws nothing here.
        /// </summary>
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
                // The array reference is passed as is, so any element the owner writes is visible
                // to the parser.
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

        /// <summary>
        /// The isEmpty flag is forwarded with the start event, and the matching end event also
        /// carries it.
        /// </summary>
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

/*
 * Builds the provider's error objects and adapts an event-driven XML parser. ExceptionFactory maps
 * numeric error codes to English messages and finds a server code by walking an exception's
 * InnerException chain. It wraps the result in SharePointException, whose message starts with the
 * bracketed code. One static instance also acts as the localizer, swapping a message for its table
 * entry when the requested language matches the active one. MetadataReader owns an XmlTextParser,
 * registers itself as that parser's event handler and passes each parse event on to an optional
 * owner. It exposes the parser's namespaces, attributes and child nodes by index and rethrows
 * parser DirectoryExceptions as ConnectionRefusedException.
 */
using Microsoft.Win32;
using System;
using System.Data;
using System.Data.CData.SharePoint;
using System.Data.Common;

namespace ODataProvider
{
    /// <summary>
    /// Static helpers create every provider exception, and the single instance in instance_ answers
    /// localization lookups through LocalizableBase.
    /// </summary>
    internal class ExceptionFactory : LocalizableBase
    {
        /// <summary>
        /// Keyed by the exact English message text, so a lookup in ResolveMessage only hits when
        /// the whole string matches, including any {0} marker.
        /// </summary>
        private StringDictionary<string, string> languageStrings_ = null;
        public ExceptionFactory()
            : base()
        {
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
            // This key comes from Strings.Parameters_ rather than a literal, so lookups only match
            // while callers pass that same text.
            languageStrings_.Add(Strings.Parameters_, "TBD");
            languageStrings_.Add("A connection must be opened before it can be tested.", "TBD");
            languageStrings_.Add("Invalid attempt to call NextResult when reader is closed.", "TBD");
            languageStrings_.Add("The requested collection ({0}) is not defined.", "TBD");
            languageStrings_.Add("The provider does not support bytes type now.", "TBD");
            languageStrings_.Add("Invalid parameters.", "TBD");
        }

        /// <summary>
        /// Gives the English text for a known error code, for example 302 gives the
        /// past-last-record message. Codes with no case, and 500, get the same result as the
        /// default branch, so callers must supply the text themselves.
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
                // 500 is the code WrapException uses, and its text comes from the wrapped
                // exception's own message.
                case 500:
                    return "";
                default:
                    return "";
            }
        }

        /// <summary>
        /// Turns any exception into a SharePointException with code 500, keeping the original as
        /// the inner exception and reusing its message.
        /// </summary>
        public static Exception WrapException(Exception tgtException)
        {
            int serverCode = 0;
            Exception innerException = tgtException;
            // Stops at the outermost SPOSException in the chain. If none is found, serverCode
            // stays 0, and that value becomes the new exception's kind.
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

            Exception convException = new System.Data.CData.SharePoint.SharePointException(
                 500, serverCode, tgtException.Message, tgtException);

            return convException;
        }

        /// <summary>
        /// Returns the table's text for rscstring only when language equals Localizer.Language and
        /// the lookup gives a non-null value; otherwise the key itself is returned unchanged.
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

        /// <summary>
        /// Explicit interface member, so it can only be reached through a LocalizableBase
        /// reference; it delegates to ResolveMessage.
        /// </summary>
        string LocalizableBase.Localize(string language, string key) { return ResolveMessage(language, key); }

        /// <summary>
        /// Formats through the shared instance_, so the text can be localized by ResolveMessage
        /// before args are applied.
        /// </summary>
        public static String FormatMessage(String str, params Object[] args)
        {
            return Localizer.Format(instance_, str, args);
        }

        /// <summary>
        /// Joins the code's fixed text and errmsg with "--". For example, code 300 with "x" gives
        /// "[300] Cannot read a closed data reader.--x". Only param[0] is used, and only as the
        /// inner exception if it is an Exception; anything else gives no inner exception.
        /// </summary>
        public static DbException CreateDbException(int errcode, String errmsg, params Object[] param)
        {
            DbException exp = BuildException(errcode, GetErrorMessage(errcode) + "--" + errmsg,
                   (param != null && param.Length > 0) ? param[0] as Exception : null
                   );
            return exp;
        }

        /// <summary>
        /// Uses only the code's fixed text, so codes without a case in GetErrorMessage get no
        /// descriptive text after the bracketed code.
        /// </summary>
        public static System.Data.CData.SharePoint.SharePointException CreateException(int errcode)
        {
            return BuildException(errcode, GetErrorMessage(errcode), null);
        }

        /// <summary>
        /// Uses the caller's text in place of the code's fixed message.
        /// </summary>
        public static System.Data.CData.SharePoint.SharePointException CreateExceptionWithText(int errcode, String errmsg)
        {
            return BuildException(errcode, errmsg, null);
        }

        /// <summary>
        /// The shared builder: it takes the server code from the first SPOSException found in
        /// innerException's chain, or 0 if there is none. That value becomes the kind, which the
        /// Kind property maps onto ExceptionKind.
        /// </summary>
        public static System.Data.CData.SharePoint.SharePointException BuildException(int errcode, String errmsg, Exception innerException)
        {
            int serverCode = 0;
            Exception exception = innerException;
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
        /// The one localizer instance. Its constructor fills the message table when the class is
        /// first initialized.
        /// </summary>
        private static ExceptionFactory instance_ = new ExceptionFactory();

    }

    /// <summary>
    /// Wraps an XmlTextParser and acts as its event sink. Methods ending in A, B and C read the
    /// parser's namespaces, current attributes and child nodes, where i indexes the same list that
    /// the matching count method measures.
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
        /// Sets up the parser to build a DOM, normalize newlines and check element balance. abase
        /// becomes the owner that receives forwarded events.
        /// </summary>
        public MetadataReader(IXmlEventHandler abase, Object ownerobj)
        {
            owner = abase;
            try
            {
                // When ownerobj is null, the reader itself is passed as the parser's second
                // argument.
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

        /// <summary>
        /// Clears the field, so a second Dispose does nothing. Any other member called afterwards
        /// reaches a null parser.
        /// </summary>
        public void Dispose()
        {
            if (xmlParser != null)
            {
                xmlParser.Dispose();
                xmlParser = null;
            }
        }

        /// <summary>
        /// Replaces the event target. Later events go to mStream, and a null value makes every On*
        /// method do nothing.
        /// </summary>
        public void SetCallback(IXmlEventHandler mStream)
        {
            owner = mStream;
        }

        /// <summary>
        /// Parser setters and queries rethrow DirectoryException as ConnectionRefusedException, so
        /// callers only see that one type.
        /// </summary>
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

        /// <summary>
        /// Namespace entries, read through their prefix and URI.
        /// </summary>
        public int GetCountA()
        {
            return xmlParser.GetNamespaces().Count;
        }

        public String GetNameA(int i)
        {
            return ((NamespaceEntry)xmlParser.GetNamespaces()[i]).GetPrefix();
        }

        public String GetValueA(int i)
        {
            return ((NamespaceEntry)xmlParser.GetNamespaces()[i]).GetUri();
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

        /// <summary>
        /// Attribute entries of the node the parser is on.
        /// </summary>
        public int GetCountB()
        {
            return xmlParser.GetCurrentAttributes().Count;
        }

        public String GetNameB(int i)
        {
            return ((AttributeEntry)xmlParser.GetCurrentAttributes()[i]).GetName();
        }

        public String GetValueB(int i)
        {
            return ((AttributeEntry)xmlParser.GetCurrentAttributes()[i]).GetValue();
        }

        /// <summary>
        /// The "type" value is the attribute's namespace, and the description below is its value.
        /// </summary>
        public String GetTypeB(int i)
        {
            return ((AttributeEntry)xmlParser.GetCurrentAttributes()[i]).GetNamespace();
        }

        /// <summary>
        /// Returns the attribute value, the same result as GetValueB.
        /// </summary>
        public String GetDescriptionB(int i)
        {
            return ((AttributeEntry)xmlParser.GetCurrentAttributes()[i]).GetValue();
        }

        /// <summary>
        /// Child nodes are read by name, value, namespace and, in GetDescriptionC, prefix.
        /// </summary>
        public int GetCountC()
        {
            return xmlParser.GetChildNodes().Count;
        }

        public String GetNameC(int i)
        {
            return ((XmlNode)xmlParser.GetChildNodes()[i]).GetName();
        }

        public String GetValueC(int i)
        {
            return ((XmlNode)xmlParser.GetChildNodes()[i]).GetValue();
        }

        public String GetTypeC(int i)
        {
            return ((XmlNode)xmlParser.GetChildNodes()[i]).GetNamespace();
        }

        public String GetDescriptionC(int i)
        {
            return ((XmlNode)xmlParser.GetChildNodes()[i]).GetPrefix();
        }

        /// <summary>
        /// These accessors report the node the parser is positioned on: local name, namespace,
        /// parent name, prefix, full name and text.
        /// </summary>
        public String GetStringH()
        {
            return xmlParser.GetNodeLocalName();
        }

        public String GetStringM()
        {
            return xmlParser.GetNodeNamespace();
        }

        public String GetStringX()
        {
            return xmlParser.GetParentName();
        }

        /// <summary>
        /// Returns the result of the XPath last set through SetStringValue or the constructor.
        /// </summary>
        public String GetStringB()
        {
            return xmlParser.GetLastXPathValue();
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
            return xmlParser.GetNodePrefix();
        }

        public String GetStringJO()
        {
            return xmlParser.GetNodeName();
        }

        public String GetStringJq()
        {
            return xmlParser.GetNodeText();
        }

        /// <summary>
        /// Pushes len characters starting at offset into the parser.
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

        /// <summary>
        /// Tells whether the xpath matches a node in the parsed document.
        /// </summary>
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
        /// Flushes the parser's pending input.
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

        /// <summary>
        /// Each On* handler forwards its arguments unchanged to the owner, or drops the event when
        /// no owner is set. They are virtual so subclasses can intercept events.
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
    /// The provider's exception type. code is the provider error number, and kind is the server
    /// code found while the exception was built.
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

        /// <summary>
        /// Prefixes the message with the code. For example, 201 gives "[201] Cannot execute a
        /// command on a closed connection.". kind is also stored in Data under "ErrorKind".
        /// </summary>
        public SharePointException(int code, int kind, String message, Exception innerException)
            : base("[" + code + "] " + message, innerException)
        {
            this.code = code;
            this.kind = kind;
            Data["ErrorKind"] = kind;
        }
        /// <summary>
        /// Casts kind to ExceptionKind only when the enum defines that value. Any other number,
        /// such as an unknown server code, reports OtherError.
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
        /// Reads back the value stored under "code" by GetObjectData, so both methods must use the
        /// same name.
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

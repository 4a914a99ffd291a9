/*
 * Writes XML as encoded bytes. Output goes to a file opened from outputPath, to a caller-supplied
 * base stream, or, when neither is set, into the in-memory ByteBufferWriter. Every write method
 * first calls BeginAction with a code: 1 start tag, 2 end tag, 3 attribute, 4 text, 5 comment, 6
 * CDATA, 7 declaration check, 8 raw. BeginAction opens output lazily, rejects actions illegal
 * after lastAction, closes a pending start tag and writes indentation. Open elements sit on an
 * ElementStack of OpenElement entries, and their pending namespace declarations are emitted as
 * xmlns attributes when the start tag closes. Reset and CloseAllElements release the output and
 * clear the element state.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography.X509Certificates;

namespace RssDataProvider
{
    internal sealed class XmlStreamWriter : XmlWriterBase
    {
        /// <summary>
        /// Set only when the constructor's first argument is an ErrorSink; otherwise ReportError
        /// drops reports.
        /// </summary>
        private ErrorSink errorSink;

        /// <summary>
        /// A non-empty path wins over baseStream in BeginAction, and each setter clears the other.
        /// </summary>
        private string outputPath = "";

        /// <summary>
        /// Written depth times after each newline by WriteIndent; an empty string turns indentation
        /// off.
        /// </summary>
        private string indentString = "\t";

        /// <summary>
        /// An empty string suppresses line breaks in WriteIndent.
        /// </summary>
        private string newLine = "\r\n";

        private OutputStream baseStream = null;

        /// <summary>
        /// Null until BeginAction opens or adopts a stream, and reset to null by CloseOutput. While
        /// it is null, WriteBytes sends bytes to the buffer.
        /// </summary>
        private OutputStream outputStream = null;

        /// <summary>
        /// Copied into ownsOutput when a base stream is adopted, so it decides whether CloseOutput
        /// calls gX on a caller's stream.
        /// </summary>
        private bool closeStream = true;

        /// <summary>
        /// True for files this writer opened itself.
        /// </summary>
        private bool ownsOutput = true;

        private ByteBufferWriter buffer = new ByteBufferWriter();

        private ElementStack elements = new ElementStack();

        /// <summary>
        /// Holds the code of the previous action, with 0 meaning none yet. A value of 1 or 3 means
        /// a start tag is still open and waits for "&gt;" or " /&gt;".
        /// </summary>
        private int lastAction = 0;

        /// <summary>
        /// The nesting level used for indentation; start tags raise it and end tags lower it.
        /// </summary>
        private int depth = 0;

        private char quoteChar = '"';

        /// <summary>
        /// Set by every byte write and cleared when output is opened or closed. WriteIndent checks
        /// it so a document never begins with a newline.
        /// </summary>
        private bool hasOutput = false;

        /// <summary>
        /// Argument e goes to the base class, and d is kept only if it is an ErrorSink. The charset
        /// is set to "utf-8" before any caller options apply.
        /// </summary>
        public XmlStreamWriter(object d, object e) : base(e)
        {
            if (d is ErrorSink)
            {
                this.errorSink = (ErrorSink)d;
            }
            this.SetCharset("utf-8");
        }

        public void SetOutputPath(string d)
        {
            // The path takes effect only at the next BeginAction that finds no output stream open.
            this.outputPath = ((d == null) ? "" : d);
            if (this.outputPath.Length > 0)
            {
                this.baseStream = null;
            }
        }

        public string GetIndentString()
        {
            return this.indentString;
        }

        public void SetIndentString(string d)
        {
            this.indentString = ((d == null) ? "" : d);
        }

        public string GetNewLine()
        {
            return this.newLine;
        }

        public void SetNewLine(string d)
        {
            this.newLine = ((d == null) ? "" : d);
        }

        public bool GetCloseStream()
        {
            return this.closeStream;
        }

        public void SetCloseStream(bool d)
        {
            this.closeStream = d;
        }

        public char GetQuoteChar()
        {
            return this.quoteChar;
        }

        public void SetQuoteChar(char d)
        {
            this.quoteChar = d;
        }

        protected internal override string ApplyOption(XmlWriterOption d)
        {
            string result;
            if (d.Matches("CloseStream"))
            {
                if (d.IsQuery())
                {
                    // Queries return the current value as text, for example "True"; setting an
                    // option returns "".
                    result = string.Concat(this.GetCloseStream());
                    return result;
                }
                this.SetCloseStream(d.GetBool());
            }
            else if (d.Matches("QuoteChar"))
            {
                if (d.IsQuery())
                {
                    result = string.Concat(this.GetQuoteChar());
                    return result;
                }
                // Only the first character of the option value is used.
                this.SetQuoteChar(d.GetValue()[0]);
            }
            else
            {
                // Unrecognised option names fall through to the base class, and its result is
                // returned unchanged.
                result = base.ApplyOption(d);
                return result;
            }
            result = "";
            return result;
        }

        /// <summary>
        /// Closes the output while ignoring XmlWriterException, then clears the buffered bytes and
        /// the element state so a new document can start. CloseOutput drops baseStream but keeps
        /// outputPath, so the next write reopens that file.
        /// </summary>
        public void Reset()
        {
            try
            {
                this.CloseOutput();
            }
            catch (XmlWriterException)
            {
            }
            this.buffer.Clear();
            this.elements.Clear();
            this.lastAction = 0;
            this.depth = 0;
            this.hasOutput = false;
        }

        /// <summary>
        /// Ends open elements until the stack is empty or an end tag fails. Output is then closed
        /// and the state reset regardless, and the caught error, if any, is rethrown afterwards.
        /// </summary>
        public void CloseAllElements()
        {
            XmlWriterException error = null;
            try
            {
                while (this.elements.GetCount() > 0)
                {
                    this.WriteEndElement();
                }
            }
            catch (XmlWriterException ex)
            {
                error = ex;
            }
            this.CloseOutput();
            this.elements.Clear();
            this.lastAction = 0;
            this.depth = 0;
            if (error != null)
            {
                throw error;
            }
        }

        /// <summary>
        /// A non-null stream clears outputPath. It is adopted at the next BeginAction only if no
        /// output stream is open.
        /// </summary>
        public void SetBaseStream(OutputStream d)
        {
            this.baseStream = d;
            if (this.baseStream != null)
            {
                this.outputPath = "";
            }
        }

        /// <summary>
        /// Argument d is the qualified name and e the namespace URI. SplitName validates d before
        /// anything is written. BeginAction must run before Push, so any pending start tag it
        /// closes belongs to the parent, whose xmlns declarations are then written.
        /// </summary>
        public void WriteStartElement(string d, string e)
        {
            string[] array = new string[1];
            string[] array2 = new string[1];
            this.SplitName(d, array2, array);
            this.BeginAction(1);
            OpenElement openElement = new OpenElement(array2[0], array[0], e);
            if (this.elements.IsEmpty())
            {
                // The root gets an empty-prefix-to-"" declaration already marked written, so it
                // serves as the outermost default and is never emitted.
                openElement.Declare("", "").SetWritten(true);
            }
            this.elements.Push(openElement);
            // With aa true, a prefix already mapped elsewhere to a different URI is not an error;
            // the element simply declares its own mapping.
            if (this.FindNamespace(array2[0], e, true) == null)
            {
                openElement.Declare(array2[0], e);
            }
            // Only "<name" is written here; attributes and xmlns declarations follow until a later
            // action closes the tag.
            this.WriteText("<" + d);
        }

        public void WriteEndElement()
        {
            this.BeginAction(2);
            // The pop comes after BeginAction(2), which needs the top element to write its closing
            // tag name.
            this.elements.Pop();
        }

        public void WriteElementString(string d, string e, string aa)
        {
            // Null or empty text writes nothing, so the element collapses to a self-closing tag
            // such as <a />.
            this.WriteStartElement(d, e);
            this.WriteString(aa);
            this.WriteEndElement();
        }

        public void WriteAttributeString(string d, string e, string aa)
        {
            string[] array = new string[1];
            string[] array2 = new string[1];
            this.SplitName(d, array2, array);
            // BeginAction(3) throws unless the previous action was a start tag or another
            // attribute.
            this.BeginAction(3);
            // Attributes with the xml prefix, such as xml:lang, are written as given with no
            // namespace bookkeeping.
            if (this.IsXmlPrefix(array2[0], array[0]))
            {
                this.WriteText(" " + d + "=");
                this.WriteQuoted(aa);
            }
            else if (this.IsNamespaceDeclaration(array2, array))
            {
                // An xmlns or xmlns:p attribute is not written here. It becomes a declaration on
                // the current element, emitted when the tag closes, and is skipped if an open
                // element already maps that prefix to the same URI.
                if (this.FindNamespace(array[0], aa, true) == null)
                {
                    ((OpenElement)this.elements.Peek()).Declare(array[0], aa);
                }
            }
            else
            {
                this.WriteText(" " + d + "=");
                this.WriteQuoted(aa);
                // A prefixed attribute, or an unprefixed one given a URI, needs its prefix mapped.
                // An unprefixed one borrows the element's prefix.
                if (!this.IsEmpty(array2[0]) || !this.IsEmpty(e))
                {
                    if (this.IsEmpty(array2[0]))
                    {
                        array2[0] = ((OpenElement)this.elements.Peek()).Prefix;
                    }
                    // With aa false, a conflicting mapping on the element at PeekAt(0) throws
                    // error 401 instead of redeclaring.
                    if (this.FindNamespace(array2[0], e, false) == null)
                    {
                        ((OpenElement)this.elements.Peek()).Declare(array2[0], e);
                    }
                }
            }
        }

        public void WriteString(string d)
        {
            // Null or empty text is ignored and does not change lastAction.
            if (d != null && d.Length > 0)
            {
                this.BeginAction(4);
                this.Write(d, true);
            }
        }

        /// <summary>
        /// Raw text is not escaped and, unlike WriteString, is allowed outside any element.
        /// </summary>
        public void WriteRaw(string d)
        {
            if (d != null && d.Length > 0)
            {
                this.BeginAction(8);
                this.Write(d, false);
            }
        }

        public void WriteComment(string d)
        {
            if (d != null && d.Length > 0)
            {
                this.BeginAction(5);
                this.WriteText("<!-- ");
                // The comment body is escaped like text, so "a<b" is written as "a&lt;b".
                this.Write(d, true);
                this.WriteText(" -->");
            }
        }

        public void WriteCData(string d)
        {
            if (d != null && d.Length > 0)
            {
                this.BeginAction(6);
                // CDATA content goes out unescaped between the markers.
                this.Write("<![CDATA[" + d + "]]>", false);
            }
        }

        private bool IsEmpty(string d)
        {
            return d == null || d.Length == 0;
        }

        /// <summary>
        /// Results come back through one-element arrays: e[0] gets the prefix ("" if there is none)
        /// and aa[0] the local name. A colon at index 0 leaves flag false, so ":a" is rejected.
        /// "a:b:c" splits into "a" and "b:c", and fails because ':' is not a name character.
        /// </summary>
        private void SplitName(string d, string[] e, string[] aa)
        {
            e[0] = "";
            aa[0] = d;
            bool flag = false;
            int num = d.IndexOf(':');
            if (num > 0)
            {
                e[0] = BinaryHelper.Substring(d, 0, num);
                aa[0] = BinaryHelper.SubstringFrom(d, num + 1);
                flag = this.IsValidName(e[0]);
                flag = (flag && this.IsValidName(aa[0]));
            }
            else if (num < 0)
            {
                flag = this.IsValidName(aa[0]);
            }
            if (!flag)
            {
                throw new XmlWriterException(402, "Invalid XML name: \"" + d + "\".");
            }
        }

        /// <summary>
        /// A name is valid when it is non-empty and its first character passes IsNameStartChar.
        /// Later characters may also be '-', '.', ASCII digits, '·' or any char.IsLetter letter.
        /// </summary>
        private bool IsValidName(string d)
        {
            bool result;
            if (d.Length == 0)
            {
                result = false;
            }
            else if (!this.IsNameStartChar(d[0]))
            {
                result = false;
            }
            else
            {
                int num = 1;
                while (num < d.Length)
                {
                    char c = d[num];
                    if (!this.IsNameStartChar(c))
                    {
                        if (c != '-' && c != '.')
                        {
                            if (c < '0' || c > '9')
                            {
                                if (c != '·')
                                {
                                    if (!char.IsLetter(c))
                                    {
                                        result = false;
                                        return result;
                                    }
                                }
                            }
                        }
                    }
                    num++;
                }
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Only ASCII letters and '_' qualify, so non-ASCII letters are accepted only after the
        /// first position.
        /// </summary>
        private bool IsNameStartChar(char d)
        {
            bool result;
            if (d >= 'A' && d <= 'Z')
            {
                result = true;
            }
            else if (d >= 'a' && d <= 'z')
            {
                result = true;
            }
            else if (d == '_')
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// For "xmlns:p", the local part p is the declared prefix. For a bare "xmlns", e[0] is
        /// cleared to mean the default namespace.
        /// </summary>
        private bool IsNamespaceDeclaration(string[] d, string[] e)
        {
            bool result;
            if (d[0].Equals("xmlns"))
            {
                result = true;
            }
            else if (d[0].Length == 0 && e[0].Equals("xmlns"))
            {
                e[0] = "";
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        private bool IsXmlPrefix(string d, string e)
        {
            return d.Equals("xml");
        }

        /// <summary>
        /// Opens output lazily. A non-empty path gets a new buffered FileStream owned by this
        /// writer; otherwise a base stream is adopted, with ownership taken from closeStream. With
        /// neither, bytes collect in the buffer.
        /// </summary>
        private void BeginAction(int d)
        {
            if (this.outputStream == null)
            {
                if (this.outputPath.Length > 0)
                {
                    try
                    {
                        this.outputStream = new BufferedOutputStream(new FileStream(this.outputPath));
                        this.ownsOutput = true;
                        this.hasOutput = false;
                    }
                    catch (IOException)
                    {
                        string str = "Cannot open file \"" + this.outputPath + "\".";
                        // A failure to open the file surfaces as error 306 naming the path.
                        throw new XmlWriterException(306, str);
                    }
                }
                else if (this.baseStream != null)
                {
                    this.outputStream = this.baseStream;
                    this.ownsOutput = this.closeStream;
                    this.hasOutput = false;
                }
            }
            // This is the innermost open element, or null at top level. For action 2 it is the
            // element being closed, because the pop happens after this call.
            OpenElement openElement = this.elements.IsEmpty() ? null : ((OpenElement)this.elements.Peek());
            switch (d)
            {
                case 1:
                    // A pending parent start tag is closed with ">" first. The new tag is then
                    // indented at the parent's depth before depth grows.
                    if (this.lastAction == 1 || this.lastAction == 3)
                    {
                        this.CloseStartTag(false);
                    }
                    this.WriteIndent();
                    this.depth++;
                    break;
                case 2:
                    if (this.elements.IsEmpty())
                    {
                        throw new XmlWriterException(401, "No elements are currently open.");
                    }
                    // A start tag still open means the element has no children, so it becomes "
                    // />". Otherwise depth drops first and the closing tag goes on its own
                    // indented line.
                    if (this.lastAction == 1 || this.lastAction == 3)
                    {
                        this.CloseStartTag(true);
                        this.depth--;
                    }
                    else
                    {
                        this.depth--;
                        this.WriteIndent();
                        this.WriteText("</" + openElement.GetQualifiedName() + ">");
                    }
                    break;
                case 3:
                    if (this.lastAction != 1 && this.lastAction != 3)
                    {
                        throw new XmlWriterException(401, "Attributes cannot be written at this time.");
                    }
                    break;
                // Text requires an open element. Setting HasContent makes WriteIndent add no
                // whitespace, so <a>x</a> stays on one line.
                case 4:
                    if (this.elements.IsEmpty())
                    {
                        throw new XmlWriterException(401, "Can't write content text here.");
                    }
                    if (this.lastAction == 1 || this.lastAction == 3)
                    {
                        this.CloseStartTag(false);
                    }
                    openElement.HasContent = true;
                    break;
                case 5:
                    if (this.lastAction == 1 || this.lastAction == 3)
                    {
                        this.CloseStartTag(false);
                    }
                    this.WriteIndent();
                    break;
                case 6:
                    if (this.lastAction == 1 || this.lastAction == 3)
                    {
                        this.CloseStartTag(false);
                    }
                    // Unlike text, CDATA does not check for an open element before using
                    // openElement.
                    openElement.HasContent = true;
                    break;
                case 7:
                    // A declaration is allowed only before any action or right after an end tag.
                    if (this.lastAction != 0 && this.lastAction != 2)
                    {
                        throw new XmlWriterException(401, "Cannot write an XML declaration at this time.");
                    }
                    break;
                case 8:
                    if (this.lastAction == 1 || this.lastAction == 3)
                    {
                        this.CloseStartTag(false);
                    }
                    // Raw output may appear at top level, so HasContent is set only inside an
                    // element.
                    if (openElement != null)
                    {
                        openElement.HasContent = true;
                    }
                    break;
            }
            // Recorded last, so the checks above always compare against the previous action.
            this.lastAction = d;
        }

        /// <summary>
        /// Writes each not-yet-written declaration of the top element as xmlns or xmlns:name and
        /// marks it written so it appears once. It then ends the tag with " /&gt;" if d is true and
        /// "&gt;" otherwise.
        /// </summary>
        private void CloseStartTag(bool d)
        {
            OpenElement openElement = (OpenElement)this.elements.Peek();
            int num = 0;
            while (num < openElement.Declarations.GetCount())
            {
                NamespaceDeclaration declaration = (NamespaceDeclaration)openElement.Declarations.GetAt(num);
                if (!declaration.IsWritten())
                {
                    declaration.SetWritten(true);
                    this.WriteText(" xmlns");
                    if (declaration.GetName().Length > 0)
                    {
                        this.WriteText(":" + declaration.GetName());
                    }
                    this.WriteText("=");
                    this.WriteQuoted(declaration.GetValue());
                }
                num++;
            }
            this.WriteText(d ? " />" : ">");
        }

        /// <summary>
        /// Looks for the nearest declaration of prefix d, starting at PeekAt(0), and returns it
        /// only when it maps to URI e. A nearer mapping to a different URI hides outer ones and
        /// returns null. On the element at index 0 with aa false, it throws instead.
        /// </summary>
        private NamespaceDeclaration FindNamespace(string d, string e, bool aa)
        {
            int num = 0;
            while (num < this.elements.GetCount())
            {
                OpenElement openElement = (OpenElement)this.elements.PeekAt(num);
                NamespaceDeclaration declaration = openElement.FindDeclaration(d);
                if (declaration != null)
                {
                    if (declaration.HasUri(e))
                    {
                        return declaration;
                    }
                    if (num == 0 && !aa)
                    {
                        string value = "The prefix \"" + d + "\" cannot be mapped to namespace \"" + e + "\" because it has already been mapped to \"" + declaration.GetValue() + "\".";
                        throw new XmlWriterException(401, value);
                    }
                    return null;
                }
                num++;
            }
            return null;
        }

        private void WriteIndent()
        {
            // No newline is written before the first output. None is written inside an element
            // that already holds text either, so mixed content keeps its exact whitespace.
            if (this.hasOutput)
            {
                if (!this.elements.IsEmpty())
                {
                    OpenElement openElement = (OpenElement)this.elements.Peek();
                    if (openElement.HasContent)
                    {
                        return;
                    }
                }
                if (this.newLine.Length > 0)
                {
                    this.WriteText(this.newLine);
                }
                if (this.indentString.Length > 0)
                {
                    int num = 0;
                    // At depth 2 with the default settings this writes "\r\n\t\t".
                    while (num < this.depth)
                    {
                        this.WriteText(this.indentString);
                        num++;
                    }
                }
            }
        }

        private void WriteQuoted(string d)
        {
            // Escape encodes both quote characters, so either quoteChar choice gives a well-formed
            // value.
            this.WriteText(string.Concat(this.quoteChar, this.Escape(d), this.quoteChar));
        }

        private void WriteText(string d)
        {
            this.Write(d, false);
        }

        private void Write(string d, bool e)
        {
            if (d != null && d.Length > 0)
            {
                // Argument e selects escaping, and the resulting string is encoded with the base
                // class Encoder.
                string @string = e ? this.Escape(d) : d;
                this.WriteBytes(this.Encoder.GetBytes(@string));
            }
        }

        private void WriteBytes(byte[] d)
        {
            // Set even when the bytes go to the in-memory buffer instead of a stream.
            this.hasOutput = true;
            if (this.outputStream != null)
            {
                try
                {
                    this.outputStream.el(d, 0, d.Length);
                    return;
                }
                catch (IOException e)
                {
                    // An IOException from outputStream.el is rethrown wrapped in
                    // XmlWriterException.
                    throw new XmlWriterException(e);
                }
            }
            this.buffer.Write(d);
        }

        private void CloseOutput()
        {
            // gX is called only on a stream this writer owns, and IOException from it is ignored.
            if (this.ownsOutput && this.outputStream != null)
            {
                try
                {
                    this.outputStream.gX();
                }
                catch (IOException)
                {
                }
            }
            // Both references are dropped either way, so a base stream must be set again before
            // the writer is reused.
            this.outputStream = null;
            this.baseStream = null;
            this.hasOutput = false;
        }

        private string Escape(string d)
        {
            // '&' is replaced first so later entities are not escaped twice: "<" becomes "&lt;",
            // not "&amp;lt;".
            d = d.Replace("&", "&amp;");
            d = d.Replace("<", "&lt;");
            d = d.Replace(">", "&gt;");
            d = d.Replace("\"", "&quot;");
            d = d.Replace("'", "&apos;");
            return d;
        }

        public override void ReportError(int d, string e)
        {
            // Reports are forwarded only when the constructor received an ErrorSink.
            if (this.errorSink != null)
            {
                this.errorSink.ReportStatus(d, e);
            }
        }
    }
}

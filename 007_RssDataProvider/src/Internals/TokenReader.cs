// The XML tokenizer that the view definition reader (ViewDefinitionHandler.DefinitionLoader) feeds
// characters to, written from its calls: it raises element starts and ends and the text between
// them on an IRowSink as the characters arrive.
namespace RssDataProvider
{
    using System.Net;
    using System.Text;

    /// <summary>The events of an XML document read by TokenReader (the characters come in through AppendCharacters).</summary>
    internal interface IRowSink
    {
        void OnStartDocument(string message);
        void OnEndDocument(string message);
        void StartElement(string name);
        void EndElement(string name);
        void AppendText(string s);
        void OnWarning(int error, string message);
        void AppendCharacters(char[] ch, int start, int length);
    }

    /// <summary>
    /// Reads XML pieces as they come (Process): elements (an empty element is a start and an end),
    /// the text between tags with its entities decoded; declarations, comments, processing
    /// instructions and doctypes are skipped, CDATA is text. Attributes are not reported.
    /// </summary>
    internal sealed class TokenReader
    {
        private readonly IRowSink handler;
        private readonly StringBuilder text = new StringBuilder();
        private readonly StringBuilder markup = new StringBuilder();
        private bool inMarkup;
        private bool started;
        private int depth;
        private string option = "";

        public TokenReader(IRowSink handler)
        {
            this.handler = handler;
        }

        /// <summary>A reader option ("Name=Value"); kept, none changes how the text is read.</summary>
        public void SetOption(string setting)
        {
            option = setting;
        }

        public void Process(char[] ch, int start, int length)
        {
            for (int i = start; i < start + length; i++)
            {
                char c = ch[i];
                if (!inMarkup)
                {
                    if (c == '<')
                    {
                        FlushText();
                        inMarkup = true;
                        markup.Length = 0;
                    }
                    else
                    {
                        text.Append(c);
                    }
                    continue;
                }
                markup.Append(c);
                if (c == '>' && MarkupEnds())
                {
                    inMarkup = false;
                    Markup(markup.ToString(0, markup.Length - 1));
                }
            }
        }

        /// <summary>Whether a '>' ends the markup (comments and CDATA end on their own closers).</summary>
        private bool MarkupEnds()
        {
            string m = markup.ToString();
            if (m.StartsWith("!--")) return m.Length >= 6 && m.EndsWith("-->");
            if (m.StartsWith("![CDATA[")) return m.EndsWith("]]>");
            return true;
        }

        private void Markup(string m)
        {
            if (m.StartsWith("![CDATA["))
            {
                handler.AppendText(m.Substring(8, m.Length - 10));
                return;
            }
            if (m.StartsWith("?") || m.StartsWith("!"))
            {
                return;
            }
            if (!started)
            {
                started = true;
                handler.OnStartDocument("");
            }
            if (m.StartsWith("/"))
            {
                handler.EndElement(Name(m.Substring(1)));
                End();
                return;
            }
            bool empty = m.EndsWith("/");
            string name = Name(empty ? m.Substring(0, m.Length - 1) : m);
            depth++;
            handler.StartElement(name);
            if (empty)
            {
                handler.EndElement(name);
                End();
            }
        }

        private void End()
        {
            if (--depth == 0)
            {
                handler.OnEndDocument("");
            }
        }

        private static string Name(string tag)
        {
            tag = tag.Trim();
            int end = 0;
            while (end < tag.Length && !char.IsWhiteSpace(tag[end])) end++;
            return tag.Substring(0, end);
        }

        private void FlushText()
        {
            if (text.Length > 0)
            {
                if (depth > 0) handler.AppendText(WebUtility.HtmlDecode(text.ToString()));
                text.Length = 0;
            }
        }
    }
}

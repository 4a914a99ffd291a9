/*
 * Writes an Atom publishing service document that lists one collection per row under a single
 * workspace. Initialize sets the Content-Type and DataServiceVersion headers. Whichever of
 * WriteCollections, WriteError or CloseDocument runs first writes the document header from
 * context.f(), and CloseDocument adds the closing tags. Each call flushes what it wrote, so the
 * document reaches the stream piece by piece. The content type, version and element writers are
 * virtual so a subclass can change them.
 */
using System;

namespace FacebookConnector
{
  internal class ServiceDocumentWriter : ResponseWriterBase, IResponseWriter
  {
    /// <summary>
    /// Set by StartDocument so the header is written once; CloseDocument, WriteError and
    /// WriteCollections check it first.
    /// </summary>
    private bool started = false;

    protected internal StringAppender Output = new StringAppender();
    /// <summary>
    /// When set, FlushResponse writes here in preference to context.aqn.
    /// </summary>
    public ByteStream ResponseStream = null;

    private static string Indent = "  ";
    private static string Indent2 = Indent + Indent;
    private static string Indent3 = Indent2 + Indent;
    private static string Indent4 = Indent3 + Indent;
    private static string Indent5 = Indent4 + Indent;

    public void CloseDocument(ExecutionContext context)
    {
      if (!started)
        this.StartDocument(context);

      this.WriteServiceFooter();
      this.FlushResponse(context);
    }

    /// <summary>
    /// If nothing has been written yet, rss:title and rss:description are set on the context.f()
    /// row and the header is written, so the ecode and emessage elements follow it. Code and
    /// message are XML-escaped.
    /// </summary>
    public void WriteError(ExecutionContext context, DateException error)
    {
      ResultRow row = null;
      string message = "";

      message += error.k ();

      if (!started)
      {
        if (context != null && row == null)
          row = context.f();

        if (row != null)
        {
          row.Set ("rss:title", "Error code: " + error.k ());
          row.Set ("rss:description", "Error : " + error.k ());
        }

        this.StartDocument(context);
        started = true;
      }

      Output.Append("<mirorel:ecode>" + PathUtil.EscapeXml(error.GetCode()) + "</mirorel:ecode>");
      Output.Append("<mirorel:emessage>" + PathUtil.EscapeXml(message) + "</mirorel:emessage>");

      FlushResponse (context);
    }
 
    public void Initialize(ExecutionContext context)
    { 
      // DataServiceVersion gets a trailing semicolon, giving "1.0;" by default.
      if (context.p("") != null)
      {
        context.p("").Set("Content-Type", GetContentType());
        context.p("").Set("DataServiceVersion", GetDataServiceVersion() + ";");
      }
    }

    public void WriteCollections(ExecutionContext context, ResultRow row)
    { 
      if (!started)
        this.StartDocument(context);

      bool found = false;

      string key = "";
      string prefix = "";

      // Finds the first key whose part after any ':' equals "title" without case; for "atom:title"
      // the prefix is "atom" and the value is read back with the full "atom:title" key. A row
      // without such a key writes no collection but still flushes.
      if (row != null)
      {
        ElementList keys = row.Bx (null, false);

        for (int i = 0; i < keys.y(); i++)
        {
          key = (string) keys.V(i);
          prefix = "";

          int pos = key.IndexOf (':');

          if (pos != -1)
          {
            prefix = StringOps.Substring (key, 0, pos);

            key = StringOps.Substring (key, pos + 1);
          }

          if (StringOps.EqualsIgnoreCase (key, "title"))
          {
            found = true;
            break;
          }
        }

        if (found)
          WriteCollection (row.GetValue (prefix.Length > 0 ? prefix + ":" + key : key));
      }

      this.FlushResponse(context);
    }

    protected internal virtual void WriteServiceHeader(string title, string baseUrl)
    {
      Output.Append("<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?>\r\n");
      Output.Append("<service xml:base=\"");

      // A null title becomes "Default" before it is written into the workspace title.
      if (title == null)
        title = "Default";

      Output.Append(baseUrl);
      Output.Append("\" ");
      Output.Append("xmlns:atom=\"http://www.w3.org/2005/Atom\" ");
      Output.Append("xmlns:app=\"http://www.w3.org/2007/app\" ");
      Output.Append("xmlns=\"http://www.w3.org/2007/app\">\r\n");

      Output.Append(Indent + "<workspace>\r\n");
      Output.Append(Indent2 + "<atom:title>" + title + "</atom:title>\r\n");
    }

    /// <summary>
    /// The same escaped name is used for both the collection href and its title.
    /// </summary>
    protected internal virtual void WriteCollection (string name)
    { 
      Output.Append(Indent2 + "<collection href=\"");
      Output.Append(PathUtil.EscapeXml(name));
      Output.Append("\">\r\n");

      Output.Append(Indent3 + "<atom:title>");
      Output.Append(PathUtil.EscapeXml(name));
      Output.Append("</atom:title>\r\n");

      Output.Append(Indent2 + "</collection>\r\n");
    }

    protected internal virtual void WriteServiceFooter()
    { 
      Output.Append(Indent + "</workspace>\r\n</service>\r\n");
    }

    protected internal virtual string GetContentType()
    {
      string t = "application/xml;charset=utf-8";
      return t;
    }

    protected internal virtual string GetDataServiceVersion()
    {
      string t = "1.0";
      return t;
    }

    /// <summary>
    /// ResponseStream is used if set, else context.aqn; Output is then replaced by a new
    /// StringAppender. Any failure is rethrown as a DateException.
    /// </summary>
    private void FlushResponse(ExecutionContext context)
    {
      try
      {
        byte[] bytes = null;

        ByteStream stream = ResponseStream;

        bytes = BytesUtil.Utf8Bytes(Output.ToString());

        if (stream == null && context.aqn != null)
          stream = context.aqn;

        if (stream != null)
        {
          stream.Bv(bytes);
          stream.FY();
        }

        Output = new StringAppender();
      }
      catch (System.Exception ex)
      {
        throw new DateException("mirorel:atom_repsonse", "Unable to write an ATOM feed to the response stream." + 
                                  "The write failed because of the following error." + ErrorUtil.MessageOf(ex));
      }
    }

   /// <summary>
   /// The title is odata:title when present, otherwise title. The link is odata:link cut after
   /// ".rsc" with a slash added, otherwise rss:link. The header is flushed at once.
   /// </summary>
   private void StartDocument(ExecutionContext context)
   {
     started = true;

     ResultRow row = context.f();

     string title = row != null ? row.GetValue ("title") : null;
     string link = row != null ? row.GetValue ("rss:link") : null;

     if (row != null && row.GetValue ("odata:title") != null)
       title = row.GetValue ("odata:title");

     if (row != null && row.GetValue ("odata:link") != null)
     {
       link = row.GetValue ("odata:link");

       if (link == null)
        link = "";

       int pos = link.IndexOf (".rsc");

       if (pos > -1)
        link = StringOps.Substring (link, 0, pos + 4) + "/";
     }

     WriteServiceHeader (title, link);

     this.FlushResponse (context);
   }
  }
}

/*
 * Turns query result rows into an XML feed for an HTTP response. Text is buffered in a
 * StringAppender and written to context.aqn in chunks. Initialize reads the title and container
 * from context.f() and picks an EntityMetadata. WriteEntry writes the XML declaration and a root
 * element named after the title once, then one element per row. CloseFeed closes the root and
 * sends what is left with status 200 or 204, while WriteError sends an error document with status
 * 400.
 */
using System;

namespace FacebookConnector
{
  internal sealed class AtomFeedWriter : ResponseWriterBase , IResponseWriter
  {
    /// <summary>
    /// Holds text not yet written to the stream; FlushResponse encodes it as UTF-8, writes it, then
    /// calls buffer.X(0).
    /// </summary>
    private StringAppender buffer = new StringAppender();
    /// <summary>
    /// Set by the first WriteEntry so the XML declaration and root start tag are written once, and
    /// checked by CloseFeed so the root end tag is written only if the root was opened.
    /// </summary>
    private bool started = false;
    private EntityMetadata metadata = null;
    private string title = "";
    private string container = "";
    /// <summary>
    /// Rows buffered since the last flush; WriteEntry flushes once this exceeds 150.
    /// </summary>
    private int pendingRows = 0;

    public AtomFeedWriter()
    {
    }

    private static string Indent = "  ";
    private static string Indent2 = Indent + Indent;

    /// <summary>
    /// Any exception, including one raised by FlushResponse, is caught and discarded, so WriteError
    /// never throws.
    /// </summary>
    public void WriteError(ExecutionContext dt, DateException e)
    {
      try
      {
        dt.p("").Set("Content-Type", "application/xml;charset=utf-8");

        buffer.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r\n");
        buffer.Append("<error xmlns=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\">\r\n");
        buffer.Append(Indent + "<code>" + PathUtil.EscapeXml(e.GetCode()) + "</code>\r\n");
        buffer.Append(Indent + "<message xml:lang=\"en-US\">" + PathUtil.EscapeXml(e.k()) + "</message>\r\n");
        buffer.Append ("</error>");

        FlushResponse(dt, 400);

      }
      catch (Exception) { }
    }

    public void CloseFeed(ExecutionContext context)
    { 
      if (started)
        buffer.Append("</" + title + ">");

      // When metadata.apo.y() is zero or less the buffer is flushed with status 204, otherwise
      // with 200 through CompleteResponse.
      if (metadata.apo.y() <= 0)
        FlushResponse (context, 204);
      else
        CompleteResponse(context);
    }

    /// <summary>
    /// Fields keep their defaults unless context.f() returns a row with odata:title. Metadata comes
    /// from the Script given by context.aqf.g.i() when context.aqf.g.J() is positive, otherwise
    /// from context.aqf.V looked up by the row's _opname value.
    /// </summary>
    public void Initialize(ExecutionContext context)
    { 
      ResultRow ci = context.f();

      if (ci != null && ci.GetValue("odata:title") != null)
      {
        title = ci.GetValue("odata:title");
        container = ci.GetValue("odata:container");

        if (context.aqf.g.J() > 0)
        {
          Script script = (Script)context.aqf.g.i();

          if (script != null)
            metadata = script.D();
        }
        else
        {
          string spName = ci.BS("_opname", false);

          if (spName != null)
            metadata = (EntityMetadata)context.aqf.V.t(spName);
        }
      }
    }

    public void WriteEntry(ExecutionContext context, ResultRow ci)
    { 
      if (!started)
      {
        buffer.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r\n");
        buffer.Append("<" + title + " xmlns=\"http://www.w3.org/2005/Atom\" ");
        buffer.Append("xmlns:m=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\" >\r\n");

        started = true;
      }

      // For container "Main" and title "People" this gives the quoted type
      // "InternalMainSchema.PeopleOutput".
      string ctype = "\"Internal" + container + "Schema." + title + "Output\"";
      buffer.Append(Indent + "<element m:type=" + ctype + ">\r\n");

      // One child per entry of metadata.apo, named by its j value; a row without that value gets
      // an empty element with m:null="true", so every row carries the same child names.
      for (int i = 0; i < metadata.apo.y(); i++)
      {
        PropertyDescriptor prop = (PropertyDescriptor)metadata.apo.X(i);

        string name = prop.j;
        string nval = ci.GetValue(name);

        if (nval != null)
        {
          buffer.Append(Indent2 + "<" + name + ">");
          buffer.Append(PathUtil.EscapeXml(nval));
          buffer.Append("</" + name + ">\r\n");
        }
        else
          buffer.Append(Indent2 + "<" + name + " m:null=\"true\"/>\r\n");
      }

      buffer.Append(Indent + "</element>\r\n");

      // On the 151st row since the last flush the buffer is sent with status 200 and the count
      // restarts, so large results leave in pieces.
      pendingRows++;

      if (pendingRows > 150)
      {
        CompleteResponse(context);
        pendingRows = 0;
      }
    }

    protected internal void CompleteResponse(ExecutionContext context)
    {
      FlushResponse (context, 200);
    }

    /// <summary>
    /// The status is set to stat only while r.J().g() is below 400, so an earlier error status
    /// stays. buffer.X(0) runs after the write even when context.aqn is null. Any failure is
    /// rethrown as a DateException that carries the original message.
    /// </summary>
    protected internal void FlushResponse(ExecutionContext context, int stat)
    {
      try
      {
        HttpResponse r = CurrentWebRequest.GetResponse();

        if (r != null)
        {
          if (r.J().g() < 400)
            r.J().m(stat);
        }

        byte[] bytes = null;

        ByteStream resp = context.aqn;

        bytes = BytesUtil.Utf8Bytes(buffer.ToString());

        if (resp != null)
        {
          resp.Bv(bytes);
          resp.FY();
        }

        buffer.X(0);
      }
      catch (System.Exception ex)
      {
        throw new DateException("mirorel:ds_response", "Unable to write an ATOM feed to the response stream." + 
                                  "The write failed because of the following error." + ErrorUtil.MessageOf(ex));
      }
    }
  }
}

/*
 * Turns result rows into a JSON object of the form { "d": { "results": [ ... ] } } for an HTTP
 * response, writing every property value as a JSON string or null. Initialize takes the metadata
 * and names from context.f(), and WriteEntry opens the wrapper on the first row and adds one
 * object per row. CloseFeed closes the wrapper and sends the rest with status 200 or 204, and
 * WriteError sends an error object with status 400. Text is buffered and written to context.aqn in
 * pieces.
 */
using System;

namespace FacebookConnector
{
  internal sealed class JsonFeedWriter : ResponseWriterBase, IResponseWriter
  {
    private static string Indent = "  ";
    private static string Indent2 = Indent + Indent;
    private static string Indent3 = Indent2 + Indent;

    private StringAppender buffer = new StringAppender();

    /// <summary>
    /// Set by the first WriteEntry; CloseFeed writes the closing brackets only when it is set.
    /// </summary>
    private bool started = false;
    private EntityMetadata metadata = null;
    private string title = "";
    private string container = "";

    public JsonFeedWriter()
    {
    }

    /// <summary>
    /// pendingRows drives flushing and returns to 0 after each 151 rows, while entryCount decides
    /// the comma before each object and is never reset.
    /// </summary>
    private int pendingRows = 0;
    private int entryCount = 0;

    /// <summary>
    /// No Content-Type is set here, and an exception from FlushResponse is not caught.
    /// </summary>
    public void WriteError(ExecutionContext context, DateException error)
    {
      string ecode = JsonHelper.EscapeJson(error.GetCode());
      string emsg = JsonHelper.EscapeJson(error.k());

      buffer.Append("{ \"error\": { \"code\":\"" + ecode + "\", \"message\":{ \"lang\":\"en-US\", \"value\":\"" + emsg + "\" } } }");

      FlushResponse (context, 400);
    }

    public void CloseFeed(ExecutionContext context)
    {
      if (started)
        buffer.Append("\r\n" + Indent2 + "]\r\n" + Indent + "}\r\n}");

      // Zero or less from metadata.apo.y() gives status 204, otherwise 200.
      if (metadata.apo.y() <= 0)
        FlushResponse (context, 204);
      else
        CompleteResponse(context);
    }

    public void Initialize(ExecutionContext context)
    { 
      ResultRow row = context.f();

      if (row != null && row.GetValue("odata:title") != null)
      {
        title = row.GetValue("odata:title");
        container = row.GetValue("odata:container");

        if (context.aqf.g.J() > 0)
        {
          Script script = (Script)context.aqf.g.i();

          if (script != null)
            metadata = script.D();
        }
        else
        {
          string spName = row.BS("_opname", false);

          if (spName != null)
            metadata = (EntityMetadata)context.aqf.V.t(spName);
        }
      }
    }

    public void WriteEntry(ExecutionContext context, ResultRow row)
    { 
        if (!started)
        {
            buffer.Append("{\r\n");
            buffer.Append(Indent + "\"d\" : {\r\n");
            buffer.Append(Indent2 + "\"results\": [\r\n");

            started = true;
        }

      // Container "Main" and title "People" give the type "InternalMainSchema.PeopleOutput".
      string ctype = "\"Internal" + container + "Schema." + title + "Output\"";

      if (entryCount > 0)
        buffer.Append(",\r\n");

      buffer.Append(Indent3 + "{ ");
      buffer.Append("\"__metadata\":{ \"type\":" + ctype + " }");

      // Each entry of metadata.apo adds a member named by its j value; values are escaped by
      // JsonHelper.EscapeJson and quoted whatever their type.
      for (int i = 0; i < metadata.apo.y(); i++)
      {
        PropertyDescriptor prop = (PropertyDescriptor)metadata.apo.X(i);

        string name = prop.j;
        string nval = row.GetValue(name);
        buffer.Append(", \"" + name + "\":");

        if (nval != null)
          buffer.Append("\"" + JsonHelper.EscapeJson(nval) + "\"");
        else
          buffer.Append("null");
      }

      buffer.Append(" }");

      entryCount++;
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
    /// The status is set only while response.J().g() is below 400. After writing to context.aqn,
    /// buffer.X(0) is called, and any failure is rethrown as a DateException.
    /// </summary>
    protected internal void FlushResponse(ExecutionContext context, int status)
    {
      try
      {
        HttpResponse response = CurrentWebRequest.GetResponse();

        if (response != null)
        {
          if (response.J().g() < 400)
            response.J().m(status);
        }

        byte[] bytes = null;

        ByteStream stream = context.aqn;

        bytes = BytesUtil.Utf8Bytes(buffer.ToString());

        if (stream != null)
        {
          stream.Bv(bytes);
          stream.FY();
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

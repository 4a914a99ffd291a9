using System;

namespace FacebookConnector
{
  internal sealed class JsonEntryWriter : EntryWriterBase
  {
    private string version;

    private string entityType = null;
    private string entityUri = null;
    private int entryCount;

    public JsonEntryWriter()
    {
      entryCount = 0;

      version = "2.0";
    }

    public override void Initialize(ExecutionContext context)
    { 
      context.aqf.F = null;

      base.Initialize(context);

      string co = RequestParams.GetValue ("odata:container");
      string ti = RequestParams.GetValue ("odata:title");

      entityType = "Internal" + co + "Schema." + ti;
      entityUri = BaseUri + base.EntityName;
    }

    protected internal override void WriteErrorBody(ExecutionContext context, DateException error)
    {
      string c = JsonHelper.EscapeJson (error.GetCode ());
      string e = JsonHelper.EscapeJson (error.k ());

      Output.Fg("{\r\n");
      Output.Fg("\"error\": {\r\n");
      WriteProperty("code", EntryWriterBase.EdmString, c);
      WriteSeparator();
      Output.Fg("\"message\": {\r\n");
      WriteProperty("lang", EntryWriterBase.EdmString, "en-US");
      WriteSeparator();
      WriteProperty("value", EntryWriterBase.EdmString, e);
      Output.Fg("\r\n}");
      Output.Fg("\r\n}");
      Output.Fg("\r\n}");
    }

    protected internal override void WriteFeedHeader(ExecutionContext context, ResultRow row)
    {
      string callback = GetCallback ();

      if (callback != null)
      {
        Output.Fg(callback).Fg("(");
      }

      if (!version.Equals("1.0"))
      {
        Output.Fg("{\r\n");
        Output.Fg("");
        Output.Fg("\"results\": ");
      }
      else
      {
        Output.Fg("{\r\n");
        Output.Fg("");
      }

      Output.Fg("[");
    }

    protected internal override void AppendEntry(ExecutionContext context, ResultRow row)
    { 
      RowIndex++;

      WriteKeyPredicate (row);

      SetLocationHeader (context, KeyBuffer.ToString ());

      if (entryCount > 0)
        Output.Fg(", ");

      Output.Fg("\r\n{");
      WriteMetadata(entityUri, entityType);

      KeyEnumerator iter = this.PropertyMap.C();

      while (iter.Fu()) 
      {
        string name = (string) iter.Fm();

        if (this.SelectedProperties.b() <= 0 || this.SelectedProperties.ContainsKey (name))
        {
          string edmval = ResolveEdmType (name);

          if (edmval.Length > 0)
          {
            string val = row.GetValue (name);

            WriteSeparator();
            name = MapPropertyName (name);
            WriteProperty(name, edmval, val);
          }
        }
      }

      Output.Fg("\r\n}");
      EntriesWritten++;

      if (EntriesWritten > 150)
      {
        FlushResponse (context);
        EntriesWritten = 0;
      }

      entryCount++;
    }

    protected internal override void WriteFooter(ExecutionContext context)
    {
      Output.Fg("\r\n]");

      if (version.Equals("1.0"))
      {
        Output.Fg("}");
      }
      else
      {
        string nextUrl = context.f().GetValue ("odata:nexturl");

        if (nextUrl != null)
        {
          Output.Fg(", \"__next\": \"" + nextUrl + "\"\r\n");
        }

        string totalCount = RequestParams.BS ("odata:count", true);

        if (!PathUtil.IsNullOrEmpty (totalCount))
        {
          Output.Fg(", \"__count\": \"" + totalCount + "\"\r\n");
        }
        else
        {
          Output.Fg("\r\n");
        }

        Output.Fg("}\r\n");
        Output.Fg("}");
      }

      string cb = GetCallback ();

      if (cb != null)
      {
        Output.Fg(");");
      }

      FlushResponse(context);
    }

    private void WriteMetadata (string uri, string type)
    {
      Output.Fg("\r\n\"").Fg (MetadataKey).Fg("\": {\r\n");

      if (uri != null)
        Output.Fg ("\"").Fg (UriKey).Fg("\": \"").Fg(uri).Fg (KeyBuffer.ToString ()).Fg("\"");

      if (type != null)
      {
        if (uri != null)
        {
          WriteSeparator();
        }

        Output.Fg("\"").Fg (TypeKey).Fg("\": \"").Fg(type).Fg ("\"\r\n");
      }

      Output.Fg("}");
    }

    private void WriteSeparator()
    {
      Output.Fg(", ");
    }

    private string GetCallback()
    {
      string callback = RequestParams.BS ("odata:callback", true);

      if (PathUtil.IsNullOrEmpty (callback))
        return null;

      foreach (char ch in callback)
      {
        if (!char.IsLetterOrDigit(ch) && ch != '_' && ch != '$' && ch != '.')
          return null;
      }

      return callback;
    }

    private void WriteProperty(string name, string edmType, string value)
    {
      if (name != null && edmType != null)
      {
        Output.Fg("\"").Fg(name).Fg("\": ");

        if (value == null)
          Output.Fg("null");
        else if (edmType.Equals(EntryWriterBase.EdmString) || edmType.Equals(EntryWriterBase.EdmDouble))
          Output.Fg("\"").Fg(JsonHelper.EscapeJson(value)).Fg("\" ");
        else if (edmType.Equals(EntryWriterBase.EdmDateTime))
          Output.Fg("\"").Fg(JsonHelper.ToJsonDate(value)).Fg("\"");
        else if (edmType.Equals(EntryWriterBase.EdmInt32))
          Output.Fg(value);
        else if (edmType.Equals(EntryWriterBase.EdmBoolean))
          Output.Fg (JsonHelper.ToBooleanText (value));
        else if (edmType.Equals(EntryWriterBase.EdmDecimal))
          Output.Fg(JsonHelper.EscapeJson(value));
      }
    }

    public static string MetadataKey = "__metadata";
    public static string UriKey = "uri";
    public static string TypeKey = "type";
  }
}

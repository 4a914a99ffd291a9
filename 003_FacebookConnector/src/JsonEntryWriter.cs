/*
 * Reuses the entry flow of EntryWriterBase but writes JSON instead of Atom. WriteFeedHeader opens
 * an object with a "results" array, optionally inside a callback call, and AppendEntry writes one
 * object per row with a __metadata member and typed property values. WriteFooter closes the array,
 * adds paging members and flushes. Property names and types come from the PropertyMap filled by
 * the base Initialize.
 */
using System;

namespace FacebookConnector
{
  internal sealed class JsonEntryWriter : EntryWriterBase
  {
    /// <summary>
    /// Only the constructor assigns this, so it is always "2.0" and the results wrapper and the
    /// __next and __count members are always used.
    /// </summary>
    private string version;

    private string entityType = null;
    private string entityUri = null;
    private int entryCount;

    public JsonEntryWriter()
    {
      entryCount = 0;

      version = "2.0";
    }

    /// <summary>
    /// entityType and entityUri are built after base.Initialize because BaseUri and EntityName are
    /// only set there; container "Main" and title "People" give "InternalMainSchema.People".
    /// </summary>
    public override void Initialize(ExecutionContext context)
    { 
      context.aqf.F = null;

      base.Initialize(context);

      string co = RequestParams.GetValue ("odata:container");
      string ti = RequestParams.GetValue ("odata:title");

      entityType = "Internal" + co + "Schema." + ti;
      entityUri = BaseUri + base.EntityName;
    }

    /// <summary>
    /// Unlike the base version this neither sets Content-Type nor flushes, so the error object
    /// stays in Output until the next FlushResponse.
    /// </summary>
    protected internal override void WriteErrorBody(ExecutionContext context, DateException error)
    {
      string c = JsonHelper.EscapeJson (error.GetCode ());
      string e = JsonHelper.EscapeJson (error.k ());

      Output.Append("{\r\n");
      Output.Append("\"error\": {\r\n");
      WriteProperty("code", EntryWriterBase.EdmString, c);
      WriteSeparator();
      Output.Append("\"message\": {\r\n");
      WriteProperty("lang", EntryWriterBase.EdmString, "en-US");
      WriteSeparator();
      WriteProperty("value", EntryWriterBase.EdmString, e);
      Output.Append("\r\n}");
      Output.Append("\r\n}");
      Output.Append("\r\n}");
    }

    protected internal override void WriteFeedHeader(ExecutionContext context, ResultRow row)
    {
      string callback = GetCallback ();

      if (callback != null)
      {
        Output.Append(callback).Append("(");
      }

      if (!version.Equals("1.0"))
      {
        Output.Append("{\r\n");
        Output.Append("");
        Output.Append("\"results\": ");
      }
      else
      {
        Output.Append("{\r\n");
        Output.Append("");
      }

      Output.Append("[");
    }

    /// <summary>
    /// Replaces the base AppendEntry, so the single-row check of entry mode does not apply here.
    /// WriteKeyPredicate must run first because both the Location header and the __metadata uri
    /// read KeyBuffer.
    /// </summary>
    protected internal override void AppendEntry(ExecutionContext context, ResultRow row)
    { 
      RowIndex++;

      WriteKeyPredicate (row);

      SetLocationHeader (context, KeyBuffer.ToString ());

      // A comma precedes every object except the first; entryCount, unlike EntriesWritten, is
      // never reset by a flush.
      if (entryCount > 0)
        Output.Append(", ");

      Output.Append("\r\n{");
      WriteMetadata(entityUri, entityType);

      KeyEnumerator iter = this.PropertyMap.C();

      while (iter.Fu()) 
      {
        string name = (string) iter.Fm();

        if (this.SelectedProperties.b() <= 0 || this.SelectedProperties.ContainsKey (name))
        {
          string edmval = ResolveEdmType (name);

          // Properties whose type ResolveEdmType cannot map are left out entirely; each written
          // one is preceded by ", " because __metadata always comes first.
          if (edmval.Length > 0)
          {
            string val = row.GetValue (name);

            WriteSeparator();
            name = MapPropertyName (name);
            WriteProperty(name, edmval, val);
          }
        }
      }

      Output.Append("\r\n}");
      EntriesWritten++;

      if (EntriesWritten > 150)
      {
        FlushResponse (context);
        EntriesWritten = 0;
      }

      entryCount++;
    }

    /// <summary>
    /// The array is followed by __next and __count only when those values exist, and the callback
    /// is closed only if GetCallback again returns a name.
    /// </summary>
    protected internal override void WriteFooter(ExecutionContext context)
    {
      Output.Append("\r\n]");

      if (version.Equals("1.0"))
      {
        Output.Append("}");
      }
      else
      {
        string nextUrl = context.f().GetValue ("odata:nexturl");

        if (nextUrl != null)
        {
          Output.Append(", \"__next\": \"" + nextUrl + "\"\r\n");
        }

        string totalCount = RequestParams.BS ("odata:count", true);

        if (!PathUtil.IsNullOrEmpty (totalCount))
        {
          Output.Append(", \"__count\": \"" + totalCount + "\"\r\n");
        }
        else
        {
          Output.Append("\r\n");
        }

        Output.Append("}\r\n");
        Output.Append("}");
      }

      string cb = GetCallback ();

      if (cb != null)
      {
        Output.Append(");");
      }

      FlushResponse(context);
    }

    /// <summary>
    /// Example: uri "a/b.rsc/People" with KeyBuffer "(42)" gives "uri": "a/b.rsc/People(42)"; the
    /// separator appears only when both uri and type are given.
    /// </summary>
    private void WriteMetadata (string uri, string type)
    {
      Output.Append("\r\n\"").Append (MetadataKey).Append("\": {\r\n");

      if (uri != null)
        Output.Append ("\"").Append (UriKey).Append("\": \"").Append(uri).Append (KeyBuffer.ToString ()).Append("\"");

      if (type != null)
      {
        if (uri != null)
        {
          WriteSeparator();
        }

        Output.Append("\"").Append (TypeKey).Append("\": \"").Append(type).Append ("\"\r\n");
      }

      Output.Append("}");
    }

    private void WriteSeparator()
    {
      Output.Append(", ");
    }

    /// <summary>
    /// Only names made of letters, digits, '_', '$' and '.' are accepted; anything else, such as
    /// "a(b", gives null and the output is not wrapped.
    /// </summary>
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

    /// <summary>
    /// Edm.String and Edm.Double become quoted escaped strings, Edm.DateTime goes through
    /// JsonHelper.ToJsonDate and is quoted, Edm.Int32 is written raw, Edm.Boolean through
    /// JsonHelper.ToBooleanText, and Edm.Decimal escaped without quotes; a null value becomes null.
    /// Nothing is written if name or edmType is null.
    /// </summary>
    private void WriteProperty(string name, string edmType, string value)
    {
      if (name != null && edmType != null)
      {
        Output.Append("\"").Append(name).Append("\": ");

        if (value == null)
          Output.Append("null");
        else if (edmType.Equals(EntryWriterBase.EdmString) || edmType.Equals(EntryWriterBase.EdmDouble))
          Output.Append("\"").Append(JsonHelper.EscapeJson(value)).Append("\" ");
        else if (edmType.Equals(EntryWriterBase.EdmDateTime))
          Output.Append("\"").Append(JsonHelper.ToJsonDate(value)).Append("\"");
        else if (edmType.Equals(EntryWriterBase.EdmInt32))
          Output.Append(value);
        else if (edmType.Equals(EntryWriterBase.EdmBoolean))
          Output.Append (JsonHelper.ToBooleanText (value));
        else if (edmType.Equals(EntryWriterBase.EdmDecimal))
          Output.Append(JsonHelper.EscapeJson(value));
      }
    }

    public static string MetadataKey = "__metadata";
    public static string UriKey = "uri";
    public static string TypeKey = "type";
  }
}

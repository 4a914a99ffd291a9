/*
 * Builds an Atom feed, or a single Atom entry, from result rows and writes it to a byte stream in
 * chunks. JsonEntryWriter overrides the header, entry, footer and error hooks to reuse the same
 * flow for JSON. Initialize must run first: it reads the request parameters, fills PropertyMap
 * from EntityMetadata, and records the key column, select list and base URI. WriteRow writes the
 * feed header once and appends each row through AppendEntry, Complete finishes with WriteFooter,
 * and WriteError sets a status and writes an error body. In FormatAsEntry mode no feed wrapper is
 * written and a second row raises a DateException.
 */
using System;

namespace FacebookConnector
{
  internal class EntryWriterBase : ResponseWriterBase, IResponseWriter
  {
    /// <summary>
    /// Text pending for the response; subclasses append to it directly, and FlushResponse writes it
    /// and then calls Output.X(0).
    /// </summary>
    protected internal StringAppender Output = new StringAppender();
    /// <summary>
    /// Set before the header is attempted, so a header that fails is not retried on the next row.
    /// </summary>
    private bool headerWritten = false;
    /// <summary>
    /// In entry mode, true once the first row has been composed into singleEntry.
    /// </summary>
    private bool entryCaptured = false;
    /// <summary>
    /// Set when a second row arrives in entry mode, which makes WriteError choose status 500
    /// instead of 400.
    /// </summary>
    private bool multipleEntries = false;
    /// <summary>
    /// When non-null, FlushResponse writes here in preference to context.aqn.
    /// </summary>
    public ByteStream ResponseStream = null;
    protected internal ResultRow RequestParams = null;
    /// <summary>
    /// Entry-mode output held back until WriteFooter, since only then is it known that no second
    /// row followed.
    /// </summary>
    private string singleEntry = "";
    protected internal string BaseUri = "";
    protected internal string EntityName = "";
    private bool formatAsEntry = false;
    private EntityMetadata metadata = null;
    private string method = null;
    /// <summary>
    /// Maps lowercased names from odata:select to the names as given. When SelectedProperties.b()
    /// is positive, only properties whose PropertyMap key it contains are written.
    /// </summary>
    protected internal CaseInsensitiveMap SelectedProperties = new CaseInsensitiveMap ();
    private StringAppender entryBuffer = new StringAppender();
    /// <summary>
    /// Namespace and xml:base attributes built once in Initialize and copied into the entry's start
    /// tag in entry mode.
    /// </summary>
    private StringAppender entryAttributes = new StringAppender();
    /// <summary>
    /// Parenthesised key predicate such as "(42)" or "('abc')", rebuilt for each row by
    /// WriteKeyPredicate; KeyValue holds the bare value used as the entry title.
    /// </summary>
    protected internal StringAppender KeyBuffer = new StringAppender();
    internal string KeyValue = "";

    /// <summary>
    /// Pairs a property name with its type name from the metadata; stored in PropertyMap under the
    /// lowercased name.
    /// </summary>
    protected internal sealed class PropertyMapping
    {
      public string Name;
      public string TypeName;

      public PropertyMapping (string name, string typeName)
      {
        Name = name;
        TypeName = typeName;
      }
    }

    /// <summary>
    /// Lowercased property name to PropertyMapping; its keys decide which properties each Atom or
    /// JSON entry can contain.
    /// </summary>
    protected internal CaseInsensitiveMap PropertyMap = new CaseInsensitiveMap();
    private string keyName = null;
    /// <summary>
    /// Entries appended since the last flush; reset to 0 by the flush that follows the 151st.
    /// </summary>
    protected internal int EntriesWritten = 0;
    private string container = "";
    /// <summary>
    /// Rows seen so far, incremented before each entry is built so the first row is 1; it serves as
    /// the key when a row has no key value.
    /// </summary>
    protected internal int RowIndex = 0;

    public EntryWriterBase()
    {
    }

    /// <summary>
    /// A DateException raised by the header is passed to WriteError rather than thrown.
    /// </summary>
    private void EnsureHeader (ExecutionContext context, ResultRow row)
    {
      headerWritten = true;

      try
      {
			  WriteFeedHeader (context, row);
      }
      catch (DateException e)
      {
        WriteError (context, e);
      }
    }

  	/// <summary>
  	/// Example: keyName "id" of type "string" with row value 42 gives "('42')", an int type gives
  	/// "(42)", and with no key name or an empty value the third row gives "(3)". The type is looked
  	/// up with the lowercased key name because PropertyMap keys are lowercase.
  	/// </summary>
  	protected internal void WriteKeyPredicate(ResultRow row)
    {
      KeyBuffer.X(0);
      KeyBuffer.Append("(");

      if (keyName != null && !PathUtil.IsNullOrEmpty(row.GetValue(keyName)))
        KeyValue = PathUtil.EscapeXml(row.GetValue(keyName));
      else
        KeyValue = string.Concat(RowIndex);

      string type = (keyName != null ? MapPropertyType(keyName.ToLower()) : "");

      if (type.ToLower().Equals("string"))
        KeyBuffer.Append("'" + PathUtil.EscapeXml(KeyValue) + "'");
      else
        KeyBuffer.Append(KeyValue);

      KeyBuffer.Append(")");
    }

    /// <summary>
    /// With no rows and not in entry mode, the feed header is still written so an empty result
    /// still gets a header before the footer.
    /// </summary>
    public void Complete(ExecutionContext context)
    {
      if (!headerWritten && !formatAsEntry)
        EnsureHeader(context, null);

      WriteFooter(context);
    }

    /// <summary>
    /// The status is changed only while response.J().g() is below 400, so an earlier error status
    /// stays; a second row in entry mode gives 500, anything else 400. Failures while setting the
    /// status are ignored and the body is still written.
    /// </summary>
    public void WriteError(ExecutionContext context, DateException error)
    {
      HttpResponse response = CurrentWebRequest.GetResponse();

      if (response != null)
      {
        try
        {
          if (response.J().g() < 400)
          {
            if (multipleEntries)
              response.J().m(500);
            else
              response.J().m(400);
          }
        }
        catch (Exception) { }
      }

      WriteErrorBody(context, error);
    }

    /// <summary>
    /// Virtual so JsonEntryWriter can do its own step first and then extend the base setup.
    /// </summary>
    public virtual void Initialize(ExecutionContext context)
    {
      if (PathUtil.IsFlagSet("FormatAsEntry", context.aqf))
        formatAsEntry = true;

      // RequestParams may already be assigned; only when it is null is context.f() used.
      if (RequestParams == null)
        RequestParams = context.f();

      // Read with an empty key; SetLocationHeader compares this value with "post".
      method = RequestParams.GetValue("");

      if (context.aqf.g.J() > 0)
      {
        Script script = (Script)context.aqf.g.i();

        if (script != null)
          metadata = script.D();
      }
      else
      {
        string opName = RequestParams.BS("_opname", false);

        if (opName != null)
          metadata = (EntityMetadata)context.aqf.V.t(opName);
      }

      if (RequestParams != null && RequestParams.GetValue("odata:title") != null)
      {
        EntityName = RequestParams.GetValue("odata:title");
        BaseUri = RequestParams.GetValue("odata:link");

        if (BaseUri == null)
          BaseUri = "";

        // Everything after ".rsc" is cut and a slash added, so "a/b.rsc/People" becomes
        // "a/b.rsc/".
        int pos = BaseUri.IndexOf(".rsc");

        if (pos > -1)
          BaseUri = StringOps.Substring(BaseUri, 0, pos + 4) + "/";
      }

      if (formatAsEntry && entryAttributes != null)
      {
        entryAttributes.Append(" xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\"");
        entryAttributes.Append("").Append("http://www.w3.org/2005/Atom").Append("\"");
        entryAttributes.Append("").Append("http://schemas.microsoft.com/ado/2007/08/dataservices/metadata").Append("\"");
        entryAttributes.Append("").Append("http://www.vendor.example/ns?Ops/v2/").Append("\"");
        entryAttributes.Append(" xml:base=\"").Append(BaseUri).Append("\"");
      }

      // Each name from StringHelper.Da is stored under its lowercased form, matching the lowercase
      // PropertyMap keys it is checked against.
      string select = RequestParams.BS("odata:select", true);

      if (!PathUtil.IsNullOrEmpty(select))
      {
        string[] names = StringHelper.Da(select, true);

        for (int i = 0; i < names.Length; i++)
          SelectedProperties.y(names[i].ToLower(), names[i]);
      }

      if (metadata != null)
      {
        // A descriptor's L value names the property; when StringHelper.Df(prop.L) is true, prop.j
        // is used instead.
        for (int i = 0; i < metadata.app.y(); i++)
        {
          PropertyDescriptor prop = (PropertyDescriptor)metadata.app.X(i);

          string name = prop.L;

          if (StringHelper.Df(name))
            name = prop.j;

          string type = prop.g;

          PropertyMap.y(name.ToLower(), new PropertyMapping(name, type));
        }
      }

      // A prefixed key such as "ns:id" is reduced to "id".
      keyName = RequestParams.GetValue("odata:key");

      if (keyName != null && keyName.IndexOf(':') > -1)
        keyName = StringOps.Substring(keyName, keyName.IndexOf(':') + 1);

      container = RequestParams.GetValue("odata:container");
    }

    public void WriteRow(ExecutionContext context, ResultRow row)
    {
      if (!headerWritten && !formatAsEntry)
        EnsureHeader(context, row);

      AppendEntry(context, row);
    }

    /// <summary>
    /// Format for Edm.DateTime values in Atom entries, with no fraction of a second and no
    /// time-zone suffix.
    /// </summary>
    public static string DateTimeFormat = "yyyy-MM-ddTHH:mm:ss";

    public static string EdmString = "Edm.String";
    public static string EdmDateTime = "Edm.DateTime";
    public static string EdmInt32 = "Edm.Int32";
    public static string EdmBoolean = "Edm.Boolean";
    public static string EdmDouble = "Edm.Double";
    public static string EdmDecimal = "Edm.Decimal";

    private static string Indent = "  ";
    private static string Indent2 = Indent + Indent;

    private static string Indent3 = Indent2 + Indent;
    private static string Indent4 = Indent3 + Indent;
    private static string Indent5 = Indent4 + Indent;

    /// <summary>
    /// Maps the metadata type name, compared without case: "date" or "datetime" to Edm.DateTime,
    /// "int" or "integer" to Edm.Int32, "bool" or "boolean" to Edm.Boolean, "double" and "decimal"
    /// to their Edm names, "string" or a null type name to Edm.String. Any other type, and any name
    /// missing from PropertyMap (for which MapPropertyType returns ""), gives "", which callers
    /// treat as untyped.
    /// </summary>
    protected internal string ResolveEdmType(string name)
    {
      string t = MapPropertyType(name);

      if (t != null && !t.ToLower().Equals ("string"))
      {
        if (t.ToLower().Equals("datetime") || t.ToLower().Equals("date"))
          return EntryWriterBase.EdmDateTime;
        else if (t.ToLower().Equals("int") || t.ToLower().Equals("integer"))
          return EntryWriterBase.EdmInt32;
        else if (t.ToLower().Equals("bool") || t.ToLower().Equals("boolean"))
          return EntryWriterBase.EdmBoolean;
        else if (t.ToLower().Equals("double"))
          return EntryWriterBase.EdmDouble;
        else if (t.ToLower().Equals("decimal"))
          return EntryWriterBase.EdmDecimal;
      }
      else
      {
        return EntryWriterBase.EdmString;
      }

      return "";
    }

    /// <summary>
    /// ResponseStream is preferred over context.aqn and no HTTP status is set. After the write
    /// Output.X(0) is called, and any failure is rethrown as a DateException with the original
    /// message.
    /// </summary>
    protected internal void FlushResponse(ExecutionContext context)
    {
      try
      {
        byte[] bytes = null;

        ByteStream resp = ResponseStream;

        bytes = BytesUtil.Utf8Bytes(Output.ToString());

        if (resp == null && context.aqn != null)
          resp = context.aqn;

        if (resp != null)
        {
          resp.Bv(bytes);
          resp.FY();
        }

        Output.X (0);
      }
      catch (System.Exception ex)
      {
        throw new DateException("mirorel:ds_response", "Unable to write an ATOM feed to the response stream." + 
                                  "The write failed because of the following error." + ErrorUtil.MessageOf(ex));
      }
    }

    /// <summary>
    /// Only when the method parameter is "post", compared without case: sets Location to base URI,
    /// entity name and key, as in "a/b.rsc/People(42)", and sets statuscode 201 through
    /// context.p("_response").
    /// </summary>
    protected internal void SetLocationHeader (ExecutionContext context, string key)
    {
      if (method != null && StringOps.EqualsIgnoreCase (method, "post"))
      {
        if (context.p("") != null)
        {
          context.p ("").Set ("Location", BaseUri + EntityName + key);
          context.p ("_response").Set ("statuscode", "201");
        }
      }
    }

    /// <summary>
    /// After flushing, formatAsEntry is set, so later Complete and WriteRow calls no longer write a
    /// feed header or "&lt;/feed&gt;". Any exception is discarded.
    /// </summary>
    protected internal virtual void WriteErrorBody(ExecutionContext context, DateException error)
    {
      try
      {
        context.p("").Set("Content-Type", "application/xml;charset=utf-8");

        Output.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r\n");
        Output.Append("<error xmlns=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\">\r\n");
        Output.Append("<code>" + PathUtil.EscapeXml(error.GetCode()) + "</code>\r\n");
        Output.Append("<message>" + PathUtil.EscapeXml(error.k()) + "</message>\r\n");
        Output.Append ("</error>");

        FlushResponse(context);

        formatAsEntry = true;
      }
      catch (Exception) { }
    }

    protected internal virtual void WriteFeedHeader(ExecutionContext context, ResultRow row)
    {
      Output.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r\n");
      Output.Append("<feed xmlns=\"http://www.w3.org/2005/Atom\" ");
      Output.Append("xml:base=\"" + BaseUri + "\" ");
      Output.Append("xmlns:m=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\" ");
      Output.Append("xmlns:info=\"http://www.vendor.example/ns?Ops/v2/\" ");
      Output.Append("xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\"");
      Output.Append(">\r\n");
      Output.Append(Indent + "<title type=\"text\">");
      Output.Append(EntityName);
      Output.Append("</title>\r\n");
      Output.Append(Indent + "<id>" + BaseUri + EntityName + "/</id>\r\n");

      Output.Append(Indent + "<updated>");

      // The atom:updated parameter, when present, replaces the current UTC time.
      if (RequestParams.BS("atom:updated", true) == null)
        Output.Append(PathUtil.UtcNow());
      else
        Output.Append(RequestParams.BS("atom:updated", true));

      Output.Append("</updated>\r\n");

      // The text from metadata.U() is inserted as it is, right after the updated element.
      if (metadata != null)
        Output.Append(metadata.U());

      Output.Append(Indent + "<link rel=\"self\" title=\"" + EntityName + "\" href=\"" + EntityName + "\" />\r\n");

      // The m:count element appears only when odata:count is non-empty.
      string nCount = RequestParams.BS("odata:count", true);

      if (!PathUtil.IsNullOrEmpty(nCount))
        Output.Append(Indent + "<m:count>" + nCount + "</m:count>");
    }

    /// <summary>
    /// RowIndex is incremented first so the key predicate built inside ComposeEntry sees this row's
    /// number.
    /// </summary>
    protected internal virtual void AppendEntry(ExecutionContext context, ResultRow row)
    {
      RowIndex++;

      if (formatAsEntry)
      {
        if (!entryCaptured)
        {
          singleEntry = "<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?>";
          singleEntry += ComposeEntry(context, row);

          entryCaptured = true;
        }
        else
        {
          // Set before throwing so a later WriteError reports 500 rather than 400.
          multipleEntries = true;
          throw new DateException("mirorel:dataservices", "Multiple entries found for key-based query.");
        }
      }
      else
      {
        Output.Append (ComposeEntry (context, row));

        EntriesWritten++;

        // Feed mode flushes after every 151 entries; entry mode keeps its only entry in
        // singleEntry until the footer.
        if (EntriesWritten > 150)
        {
          FlushResponse (context);
          EntriesWritten = 0;
        }
      }
    }

    protected internal virtual void WriteFooter(ExecutionContext context)
    {
      // Feed mode adds an optional next link and closes the feed; entry mode writes only the
      // captured entry, and nothing at all when no row arrived.
      if (!formatAsEntry)
      {
        // Ampersands in the next link are escaped as &amp; so the query string fits inside the XML
        // href attribute.
        string nextUrl = context.f ().GetValue ("odata:nexturl");

        if (nextUrl != null)
          Output.Append("<link rel=\"next\" href=\"").Append(nextUrl.Replace("&", "&amp;")).Append ("\" />\r\n");

        Output.Append ("</feed>\r\n");
        FlushResponse (context);
      }
      else if (entryCaptured)
      {
        Output.Append (singleEntry);
        FlushResponse(context);
      }
    }

    /// <summary>
    /// Works in entryBuffer, reset on each call, plus the KeyBuffer and KeyValue that
    /// WriteKeyPredicate sets from this row. In entry mode the start tag carries entryAttributes
    /// and the Location header is set.
    /// </summary>
    private string ComposeEntry (ExecutionContext context, ResultRow row)
    {
      entryBuffer.X (0);

      WriteKeyPredicate (row);

      if (!formatAsEntry)
        entryBuffer.Append ("<entry>\n");
      else
      {
        entryBuffer.Append ("<entry");
        entryBuffer.Append (entryAttributes.ToString ());
        entryBuffer.Append (">\n");

        SetLocationHeader(context, KeyBuffer.ToString());
      }

      entryBuffer.Append("<title>").Append(KeyValue).Append ("</title>");
      entryBuffer.Append("<id>").Append(PathUtil.EscapeXml (BaseUri) + PathUtil.EscapeXml (EntityName) + KeyBuffer.ToString ()).Append("</id>");

      // Container "Main" and entity "People" give the category term "InternalMainSchema.People".
      if (container != null && container.Length > 0)
        entryBuffer.Append("<category term=\"Internal" + container + "Schema." + EntityName + "\" scheme=\"http://schemas.microsoft.com/ado/2007/08/dataservices/scheme\" />");

      // The edit link is added only when the row has its own key value, not when the key falls
      // back to the row index.
      if (keyName != null && !StringHelper.Df (row.GetValue (keyName)))
        entryBuffer.Append ("<link rel=\"edit\" title=\"").Append(EntityName).Append("\" href=\"").Append(EntityName).Append(KeyBuffer.ToString()).Append ("\"/>");

      entryBuffer.Append("<content type=\"application/xml\">\n").Append("\t\t<m:properties>\n");

      // The value is read with the lowercase PropertyMap key, while the element name comes from
      // MapPropertyName, which returns the spelling stored from the metadata.
      KeyEnumerator iter = this.PropertyMap.C();

      while (iter.Fu ())
      {
        string name = (string)iter.Fm();

        if (this.SelectedProperties.b() <= 0 || this.SelectedProperties.ContainsKey (name))
        {
          string val = row.GetValue (name);

          string edmval = ResolveEdmType (name);
          name = MapPropertyName (name);

          entryBuffer.Append("<d:").Append(name);

          // A property with an empty Edm type gets no m:type and keeps its raw text. Dates are
          // parsed with the invariant culture and reformatted with DateTimeFormat, and booleans
          // become "true" or "false" from StringHelper.Dh.
          if (!PathUtil.IsNullOrEmpty (edmval))
          {
            entryBuffer.Append(" m:type=\"").Append(edmval).Append("\"");

            if (val == null)
              entryBuffer.Append (" m:null=\"true\"");
            else if (edmval.Equals (EdmDateTime))
            {
              FacebookDate dateVal = FacebookDate.J (val, false, System.Globalization.CultureInfo.InvariantCulture);

              val = dateVal.SB(DateTimeFormat);
            }
            else if (edmval.Equals (EdmBoolean))
            {
              val = StringHelper.Dh (val, false) ? "true" : "false";
            }
          }

          // A null value gives an empty element, which also carries m:null="true" when typed.
          if (val == null)
            entryBuffer.Append ("/>");
          else
            entryBuffer.Append(">").Append(PathUtil.EscapeXml(val)).Append("</d:").Append(name).Append(">");
        }
      }

     entryBuffer.Append ("\t\t</m:properties>\n");
     entryBuffer.Append ("</content>\n");
     entryBuffer.Append ("</entry>");

     string ret = entryBuffer.ToString();
     return ret;
    }

    /// <summary>
    /// Returns "" for an empty name or one absent from PropertyMap, otherwise the stored Name.
    /// </summary>
    protected internal string MapPropertyName (string name)
    {
      bool missing = PathUtil.IsNullOrEmpty (name) || !PropertyMap.ContainsKey (name);

      string ret;

      if (missing)
        ret = "";
      else
      {
        PropertyMapping mapping = (PropertyMapping) PropertyMap.t (name);
        ret = mapping.Name;
      }

      return ret;
    }

    /// <summary>
    /// Returns "" for an empty name or one absent from PropertyMap, otherwise the stored TypeName.
    /// </summary>
    protected internal string MapPropertyType (string name)
    {
      bool missing = PathUtil.IsNullOrEmpty (name) || !PropertyMap.ContainsKey (name);

      string ret;

      if (missing)
        ret = "";
      else
      {
        PropertyMapping mapping = (PropertyMapping)PropertyMap.t (name);
        ret = mapping.TypeName;
      }

      return ret;
    }
  }
}

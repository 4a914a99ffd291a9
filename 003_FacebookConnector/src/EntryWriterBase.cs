using System;

namespace FacebookConnector
{
  internal class EntryWriterBase : ResponseWriterBase, IResponseWriter
  {
    protected internal StringAppender Output = new StringAppender();
    private bool headerWritten = false;
    private bool entryCaptured = false;
    private bool multipleEntries = false;
    public ByteStream ResponseStream = null;
    protected internal ResultRow RequestParams = null;
    private string singleEntry = "";
    protected internal string BaseUri = "";
    protected internal string EntityName = "";
    private bool formatAsEntry = false;
    private EntityMetadata metadata = null;
    private string method = null;
    protected internal CaseInsensitiveMap SelectedProperties = new CaseInsensitiveMap ();
    private StringAppender entryBuffer = new StringAppender();
    private StringAppender entryAttributes = new StringAppender();
    protected internal StringAppender KeyBuffer = new StringAppender();
    internal string KeyValue = "";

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

    protected internal CaseInsensitiveMap PropertyMap = new CaseInsensitiveMap();
    private string keyName = null;
    protected internal int EntriesWritten = 0;
    private string container = "";
    protected internal int RowIndex = 0;

    public EntryWriterBase()
    {
    }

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

  	protected internal void WriteKeyPredicate(ResultRow row)
    {
      KeyBuffer.X(0);
      KeyBuffer.Fg("(");

      if (keyName != null && !PathUtil.IsNullOrEmpty(row.GetValue(keyName)))
        KeyValue = PathUtil.EscapeXml(row.GetValue(keyName));
      else
        KeyValue = string.Concat(RowIndex);

      string type = (keyName != null ? MapPropertyType(keyName.ToLower()) : "");

      if (type.ToLower().Equals("string"))
        KeyBuffer.Fg("'" + PathUtil.EscapeXml(KeyValue) + "'");
      else
        KeyBuffer.Fg(KeyValue);

      KeyBuffer.Fg(")");
    }

    public void Complete(ExecutionContext context)
    {
      if (!headerWritten && !formatAsEntry)
        EnsureHeader(context, null);

      WriteFooter(context);
    }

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

    public virtual void Initialize(ExecutionContext context)
    {
      if (PathUtil.IsFlagSet("FormatAsEntry", context.aqf))
        formatAsEntry = true;

      if (RequestParams == null)
        RequestParams = context.f();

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

        int pos = BaseUri.IndexOf(".rsc");

        if (pos > -1)
          BaseUri = StringOps.Substring(BaseUri, 0, pos + 4) + "/";
      }

      if (formatAsEntry && entryAttributes != null)
      {
        entryAttributes.Fg(" xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\"");
        entryAttributes.Fg("").Fg("http://www.w3.org/2005/Atom").Fg("\"");
        entryAttributes.Fg("").Fg("http://schemas.microsoft.com/ado/2007/08/dataservices/metadata").Fg("\"");
        entryAttributes.Fg("").Fg("http://www.vendor.example/ns?Ops/v2/").Fg("\"");
        entryAttributes.Fg(" xml:base=\"").Fg(BaseUri).Fg("\"");
      }

      string select = RequestParams.BS("odata:select", true);

      if (!PathUtil.IsNullOrEmpty(select))
      {
        string[] names = StringHelper.Da(select, true);

        for (int i = 0; i < names.Length; i++)
          SelectedProperties.y(names[i].ToLower(), names[i]);
      }

      if (metadata != null)
      {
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

    protected internal virtual void WriteErrorBody(ExecutionContext context, DateException error)
    {
      try
      {
        context.p("").Set("Content-Type", "application/xml;charset=utf-8");

        Output.Fg("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r\n");
        Output.Fg("<error xmlns=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\">\r\n");
        Output.Fg("<code>" + PathUtil.EscapeXml(error.GetCode()) + "</code>\r\n");
        Output.Fg("<message>" + PathUtil.EscapeXml(error.k()) + "</message>\r\n");
        Output.Fg ("</error>");

        FlushResponse(context);

        formatAsEntry = true;
      }
      catch (Exception) { }
    }

    protected internal virtual void WriteFeedHeader(ExecutionContext context, ResultRow row)
    {
      Output.Fg("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r\n");
      Output.Fg("<feed xmlns=\"http://www.w3.org/2005/Atom\" ");
      Output.Fg("xml:base=\"" + BaseUri + "\" ");
      Output.Fg("xmlns:m=\"http://schemas.microsoft.com/ado/2007/08/dataservices/metadata\" ");
      Output.Fg("xmlns:info=\"http://www.vendor.example/ns?Ops/v2/\" ");
      Output.Fg("xmlns:d=\"http://schemas.microsoft.com/ado/2007/08/dataservices\"");
      Output.Fg(">\r\n");
      Output.Fg(Indent + "<title type=\"text\">");
      Output.Fg(EntityName);
      Output.Fg("</title>\r\n");
      Output.Fg(Indent + "<id>" + BaseUri + EntityName + "/</id>\r\n");

      Output.Fg(Indent + "<updated>");

      if (RequestParams.BS("atom:updated", true) == null)
        Output.Fg(PathUtil.UtcNow());
      else
        Output.Fg(RequestParams.BS("atom:updated", true));

      Output.Fg("</updated>\r\n");

      if (metadata != null)
        Output.Fg(metadata.U());

      Output.Fg(Indent + "<link rel=\"self\" title=\"" + EntityName + "\" href=\"" + EntityName + "\" />\r\n");

      string nCount = RequestParams.BS("odata:count", true);

      if (!PathUtil.IsNullOrEmpty(nCount))
        Output.Fg(Indent + "<m:count>" + nCount + "</m:count>");
    }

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
          multipleEntries = true;
          throw new DateException("mirorel:dataservices", "Multiple entries found for key-based query.");
        }
      }
      else
      {
        Output.Fg (ComposeEntry (context, row));

        EntriesWritten++;

        if (EntriesWritten > 150)
        {
          FlushResponse (context);
          EntriesWritten = 0;
        }
      }
    }

    protected internal virtual void WriteFooter(ExecutionContext context)
    {
      if (!formatAsEntry)
      {
        string nextUrl = context.f ().GetValue ("odata:nexturl");

        if (nextUrl != null)
          Output.Fg("<link rel=\"next\" href=\"").Fg(nextUrl.Replace("&", "&amp;")).Fg ("\" />\r\n");

        Output.Fg ("</feed>\r\n");
        FlushResponse (context);
      }
      else if (entryCaptured)
      {
        Output.Fg (singleEntry);
        FlushResponse(context);
      }
    }

    private string ComposeEntry (ExecutionContext context, ResultRow row)
    {
      entryBuffer.X (0);

      WriteKeyPredicate (row);

      if (!formatAsEntry)
        entryBuffer.Fg ("<entry>\n");
      else
      {
        entryBuffer.Fg ("<entry");
        entryBuffer.Fg (entryAttributes.ToString ());
        entryBuffer.Fg (">\n");

        SetLocationHeader(context, KeyBuffer.ToString());
      }

      entryBuffer.Fg("<title>").Fg(KeyValue).Fg ("</title>");
      entryBuffer.Fg("<id>").Fg(PathUtil.EscapeXml (BaseUri) + PathUtil.EscapeXml (EntityName) + KeyBuffer.ToString ()).Fg("</id>");

      if (container != null && container.Length > 0)
        entryBuffer.Fg("<category term=\"Internal" + container + "Schema." + EntityName + "\" scheme=\"http://schemas.microsoft.com/ado/2007/08/dataservices/scheme\" />");

      if (keyName != null && !StringHelper.Df (row.GetValue (keyName)))
        entryBuffer.Fg ("<link rel=\"edit\" title=\"").Fg(EntityName).Fg("\" href=\"").Fg(EntityName).Fg(KeyBuffer.ToString()).Fg ("\"/>");

      entryBuffer.Fg("<content type=\"application/xml\">\n").Fg("\t\t<m:properties>\n");

      KeyEnumerator iter = this.PropertyMap.C();

      while (iter.Fu ())
      {
        string name = (string)iter.Fm();

        if (this.SelectedProperties.b() <= 0 || this.SelectedProperties.ContainsKey (name))
        {
          string val = row.GetValue (name);

          string edmval = ResolveEdmType (name);
          name = MapPropertyName (name);

          entryBuffer.Fg("<d:").Fg(name);

          if (!PathUtil.IsNullOrEmpty (edmval))
          {
            entryBuffer.Fg(" m:type=\"").Fg(edmval).Fg("\"");

            if (val == null)
              entryBuffer.Fg (" m:null=\"true\"");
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

          if (val == null)
            entryBuffer.Fg ("/>");
          else
            entryBuffer.Fg(">").Fg(PathUtil.EscapeXml(val)).Fg("</d:").Fg(name).Fg(">");
        }
      }

     entryBuffer.Fg ("\t\t</m:properties>\n");
     entryBuffer.Fg ("</content>\n");
     entryBuffer.Fg ("</entry>");

     string ret = entryBuffer.ToString();
     return ret;
    }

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

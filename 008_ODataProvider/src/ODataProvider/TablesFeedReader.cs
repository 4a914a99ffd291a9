/*
 * Reads an OData service response and turns it into rows pushed to the command context. The
 * response can be a service document listing collections, singletons and function imports, or a
 * feed or single entry. Text arrives in chunks through Write, which routes it to an XML or JSON
 * parser picked from the content type; the parsers call back into the On* methods, which track the
 * open element path in xmlcurrentpath and collect TableEntry items. When the root is a feed or
 * entry, raw markup is buffered instead for GetFeedMarkup, and IsDone turns true once that root
 * closes. A callback's exception is stored and stops later work; FlushEntries rethrows it, or else
 * sorts the entries by name and pushes one row per entry.
 */
using System;

namespace ODataProvider
{
   internal class TablesFeedReader : ODataService, IMetadataContentSink, IXmlEventHandler, IEventHandler
   {
      private MetadataReader xmlreader = null;
      private JsonTokenReader jsonreader = null;
      /// <summary>
      /// Slash-separated path of the open elements, e.g. "/service/workspace/collection"; while it
      /// is empty, OnStartElement is looking at the root element.
      /// </summary>
      private string xmlcurrentpath = "";
      /// <summary>
      /// First error caught in any callback or row write; once set, most callbacks do nothing and
      /// FlushEntries rethrows it.
      /// </summary>
      private Exception exception = null;
      private ItemCollection<TableEntry> tables = new ItemCollection<TableEntry>();
      /// <summary>
      /// Character data gathered since the last end event; OnEndElement and OnJsonValue read it and
      /// then reset it to empty.
      /// </summary>
      private string text = "";
      /// <summary>
      /// -1 until the root is known, 0 while a feed or entry root is being buffered, 1 once that
      /// root has closed (IsDone).
      /// </summary>
      private int reader_format = -1;
      /// <summary>
      /// 0 for a service document, 1 when the root is feed, 2 when it is entry; any nonzero value
      /// stops table collection and text gathering.
      /// </summary>
      private int table_format = 0;
      /// <summary>
      /// Entry for the feed itself, made by ReadFeed; FlushEntries adds it unless a
      /// service-document table with the same Url cleared it.
      /// </summary>
      private TableEntry tablex = null;
      /// <summary>
      /// When true, the first row FlushEntries pushes carries the response headers and cookies from
      /// credentials; the flag is cleared after that row.
      /// </summary>
      private bool fetchcredentials = false;
      private HttpRequestHandler credentials = null;
      private CamlStringBuilder bulk_builder = new CamlStringBuilder();
      /// <summary>
      /// When false, FlushEntries still rethrows errors but pushes no rows.
      /// </summary>
      private bool bulk = true;

      public TablesFeedReader(CommandArguments container)
         : base()
      {
         this.Context = container;
         xmlreader = new MetadataReader();
         // Makes this object the XML parser's event target, so parsing drives OnStartElement and
         // the other On* methods.
         xmlreader.SetCallback(this);
         xmlreader.SetFlag(false);
         xmlreader.SetOptionA(false);
         xmlreader.ConvertValue("CacheContent=false");

         jsonreader = new JsonTokenReader();
         jsonreader.n(this);
         jsonreader.M(false);
         jsonreader.V("CacheContent=false");
      }

      #region IEventHandler Members

      public void SetCharset(string charset)
      {
         xmlreader.ConvertValue("Charset=" + charset);
         jsonreader.V("Charset=" + charset);
      }

      public void SetContentType(string contenttype)
      {
         // "json" is matched case-insensitively, "xml" and "atom" case-sensitively; any other
         // value is kept as it is, and Write then records an error, e.g. for "text/html".
         if (!StringHelper.IsNullOrEmpty(contenttype) && contenttype.ToLower().Contains("json"))
         {
            this.PayloadFormat = "JSON";
            return;
         }
         if (!StringHelper.IsNullOrEmpty(contenttype) && (contenttype.Contains("xml") || contenttype.Contains("atom")))
         {
            this.PayloadFormat = "XML";
            return;
         }

         this.PayloadFormat = contenttype;
      }

      public void SetUseHeaders(bool fetchcredentials)
      {
         this.fetchcredentials = fetchcredentials;
      }

      public void SetHeaderSource(HttpRequestHandler cookies)
      {
         this.credentials = cookies;
      }

      public void SetMetadataUri(string uri)
      {
      }

      public void Write(char[] text, int index, int count)
      {
         // Once an error is stored, later chunks are dropped unparsed.
         if (exception != null)
            return;

         if (this.PayloadFormat.Equals("JSON"))
         {
            jsonreader.q(text, index, count);
            jsonreader.k();
            return;
         }

         if (this.PayloadFormat.Equals("XML"))
         {
            // While a feed or entry root is open, each chunk is kept raw as well as parsed; once
            // reader_format is 1, chunks are neither parsed nor buffered.
            if (this.reader_format == 0)
            {
               bulk_builder.vQ(new string(text, index, count));
               xmlreader.WriteChars(text, index, count);
            }
            else if (this.reader_format == -1)
            {
               xmlreader.WriteChars(text, index, count);
               // Checked again after WriteChars: the chunk is buffered only if the parser callbacks
               // it fires found the root feed or entry (reader_format moved off -1), even when the
               // closing tag is in the same chunk.
               if (this.reader_format != -1)
                  bulk_builder.vQ(new string(text, index, count));
            }

            return;
         }

         // Reached when PayloadFormat is neither JSON nor XML; the error only surfaces when
         // FlushEntries runs.
         exception = ErrorFactory2.Create("500", "Invalid markup. Expected xml or json, but instead found [{0}].", this.PayloadFormat);
      }

      public string GetFeedMarkup()
      {
         string s = "";
         // Cuts the buffer just after the first "</entry>" (8 characters long), so at most one
         // entry is kept as a sample. With no "</entry>" the buffer is kept whole.
         int entryEnd = bulk_builder.h("</entry>");
         if (entryEnd != -1 && bulk_builder.X() > (entryEnd + 8))
            bulk_builder.V(entryEnd + 8);

         // Markup with no feed root, such as a lone entry, is wrapped in a bare feed element so
         // the result is always a feed document.
         if (bulk_builder.h("<feed") == -1)
            s = "<feed>" + bulk_builder + "</feed>";
         else
            s = bulk_builder.ToString();
         return s;
      }

      public string GetBuffer()
      {
         return bulk_builder.ToString();
      }

      public void AppendText(string value)
      {
         // Receives the OData version through the content sink, not document text; it only records
         // the version.
         this.SetODataVersion(value);
      }

      public void SetProcessEntries(bool b)
      {
         this.bulk = b;
      }

      public void SetPrefix(string ws)
      {
      }

      public bool IsDone()
      {
         // A service document never reaches reader_format 1, so for one this stays false for the
         // whole stream.
         return this.reader_format == 1;
      }

      #endregion

      #region BaseReader_Containership Member

      public void Reset()
      {
         reader_format = -1;
         table_format = 0;
         tables.Clear();
         tablex = null;
         xmlreader.ResetValues();
         jsonreader.V();
      }

      public void FlushEntries()
      {
         // A stored error stops the flush before any row is pushed; errors other than
         // CompileException are wrapped with their message.
         if (exception != null)
         {
            if (exception is CompileException)
            {
               throw (CompileException)exception;
            }
            throw new CompileException("TablesReader", StringHelper.GetMessage(exception));
         }

         // The feed's own entry joins the list before sorting, so it lands in name order with the
         // rest.
         if (tablex != null)
            tables.Add(this.tablex);

         if (this.bulk)
         {
            // Run multiple passes through so order of tables can be sorted
            // for bulk read.
            this.tables = this.SortTables(this.tables);

            int i = 0;
            while (i < tables.r())
            {
               KeyEnumerator enumerator_r = tables.h(i).Attributes.i();
               while (enumerator_r.Dn())
               {
                  string key_l = (string)enumerator_r.DS();
                  string value_l = (string)tables.h(i).Attributes.r(key_l);
                  // Each XML attribute of the service-document element is pushed as a property
                  // under its own name, ahead of the fixed href, name, title, kind and contenttype
                  // values.
                  AddValue(key_l, value_l);
               }
               AddValue("href", tables.h(i).Url);
               AddValue("name", tables.h(i).Name);
               AddValue("title", tables.h(i).Title);
               AddValue("kind", tables.h(i).Kind);
               AddValue("contenttype", this.PayloadFormat);

               // if fetching cookies
               NameValueStore headers = null;
               NameValueStore cookies = null;
               if (fetchcredentials)
               {
                  headers = credentials.GetResponseHeaders();
                  cookies = credentials.GetCookies();
                  // Clearing the flag inside the loop means only the first row gets headers and
                  // cookies.
                  fetchcredentials = false;
               }

               // Header pairs are numbered from 1 and cookies take the next index as one pair
               // named "cookies", e.g. two headers give indexes 1 and 2, and the cookies get 3.
               int count = 0;
               if (headers != null)
               {
                  KeyEnumerator enumerator = headers.i();
                  while (enumerator.Dn())
                  {
                     count++;
                     string name = (string)enumerator.DS();
                     AddIndexedValue("odata:header_name", name, count);
                     AddIndexedValue("odata:header_value", (string)headers.r(name), count);
                  }
               }

               if (cookies != null)
               {
                  CamlStringBuilder vc = new CamlStringBuilder();
                  KeyEnumerator enumerator = cookies.i();
                  while (enumerator.Dn())
                  {
                     string name = (string)enumerator.DS();
                     // Joins the cookies as name=value pairs separated by "; ", e.g. "a=1; b=2".
                     vc.vQ((vc.X() > 0 ? "; " : "")).vQ(name).vQ("=").vQ(cookies.r(name));
                  }
                  count++;
                  AddIndexedValue("odata:header_name", "cookies", count);
                  AddIndexedValue("odata:header_value", vc.ToString(), count);
               }

               FlushRow();
               i++;
            }

            // AddValue, AddIndexedValue and FlushRow store errors instead of throwing, so an error
            // raised while pushing rows is thrown here, after the loop.
            if (exception != null)
            {
               if (exception is CompileException)
               {
                  throw (CompileException)exception;
               }
               throw new CompileException("TablesReader", StringHelper.GetMessage(exception));
            }
         }
      }

      public bool HasDepth()
      {
         // True when the response was a feed or entry rather than a service document.
         return this.table_format != 0;
      }

      public void ReadFeed(string text, string contenttype)
      {
         // Any content type that doesn't mention json is read as XML, including an empty one.
         if (!StringHelper.IsNullOrEmpty(contenttype) && contenttype.ToLower().Contains("json"))
            this.PayloadFormat = "JSON";
         else
            this.PayloadFormat = "XML";

         if (this.PayloadFormat.Equals("XML"))
         {
            XmlItemReader reader = new XmlItemReader(this.Context);
            NameValueStore pmcr = new NameValueStore();
            pmcr.s("/feed/title", "name");
            reader.SetRootPath(pmcr, "/feed", false);
            reader.FeedString(text);

            ValueList<BuilderState> rcr = reader.GetItems();

            this.tablex = new TableEntry();
            // With no item read from the feed, the name falls back to the last path segment of
            // ServiceRoot, e.g. a root ending in "/People" gives "People".
            this.tablex.Name = rcr.G() == 0 ? TextHelper.Substring(this.ServiceRoot, this.ServiceRoot.LastIndexOf('/') + 1) : rcr.Cy(0).GetValue("name");
            this.tablex.Url = (this.ServiceRoot.EndsWith("/") ? TextHelper.Substring(this.ServiceRoot, 0, this.ServiceRoot.Length - 1) : this.ServiceRoot);
            // Uses the root type seen by the streamed parse: Singleton only when that root was an
            // entry, otherwise EntitySet.
            this.tablex.Kind = (this.table_format == 2 ? "Singleton" : "EntitySet");
         }
         else
         {
            // JSON
            throw new CompileException("OdataTablesReader", "JSON format is not supported for reading table data from feed.");
         }
      }

      public void OnCharacters(string s)
      {
         try
         {
            // Text is gathered only for service documents; in buffering mode the raw markup
            // already holds it.
            if (this.table_format != 0)
               return;
            if (this.exception == null)
               this.text += s;
         }
         catch (Exception ex)
         {
            this.text = "";
            this.exception = ex;
         }
      }

      public void OnComment(string s)
      {

      }

      public void OnDocType(string s)
      {
      }

      public void OnError(int n, string s)
      {
      }

      public void OnEvalEntity(string s, string[] values)
      {
      }

      public void OnMeta(string s)
      {
      }

      public void OnProcessingInstruction(string s)
      {
      }

      public void OnIgnorableWhitespace(string s)
      {
      }

      public void OnStartPrefixMapping(string s1, string s2)
      {
      }

      public void OnSpecialSection(string s1, string s2)
      {
      }

      public void OnStartElement(string n1, string n2, string n3, bool n4)
      {
         try
         {
            if (this.exception == null)
            {
               // After the feed or entry root has closed, further elements are ignored.
               if (this.reader_format == 1)
               {
                  return;
               }

               n3 = GetLocalName(n3);

               if (this.reader_format == -1)
               {
                  // Only the first element, at the empty path, can switch the reader into
                  // buffering mode; after that the path is no longer tracked.
                  if (xmlcurrentpath.Equals("") && (n3.Equals("feed") || n3.Equals("entry")))
                  {
                     if (n3.Equals("feed"))
                        this.table_format = 1;
                     else
                        this.table_format = 2;
                     reader_format = 0;
                  }
               }

               if (this.table_format != 0)
                  return;

               xmlcurrentpath = xmlcurrentpath + "/" + n3;
               string xp = xmlcurrentpath.ToLower();

               // Paths use local names and are compared in lower case, so
               // "app:service/app:workspace/app:collection" matches the first form.
               if (xp.Equals("/service/workspace/collection") || xp.Equals("/service/workspace/singleton") || xp.Equals("/service/workspace/function-import"))
               {
                  TableEntry tbl = new TableEntry();
                  int n = 0;
                  while (n < xmlreader.GetCountB())
                  {
                     string ka = xmlreader.GetNameB(n);
                     string va = xmlreader.GetDescriptionB(n);
                     tbl.Attributes.s(ka, va);
                     n++;
                  }
                  // A relative href is appended to ServiceRoot with no separator added, e.g.
                  // "Products" with a root ending in "/svc/" gives ".../svc/Products"; a value
                  // starting with http is kept as it is.
                  string href = xmlreader.ParseValue("href");
                  if (!href.StartsWith("http"))
                     href = ServiceRoot + href;
                  tbl.Url = href;
                  tbl.Name = xmlreader.ParseValue("name");
                  if (n3.ToLower().Equals("collection"))
                     tbl.Kind = "EntitySet";
                  else if (n3.ToLower().Equals("singleton"))
                     tbl.Kind = "Singleton";
                  else if (n3.ToLower().Equals("function-import"))
                     tbl.Kind = "FunctionImport";

                  tables.Add(tbl);

                  // A service-document table with the feed entry's Url replaces that entry, so
                  // FlushEntries doesn't push the same table twice.
                  if (this.tablex != null)
                     if (this.tablex.Url.Equals(tbl.Url))
                        this.tablex = null;
               }
            }
         }
         catch (Exception ex)
         {
            this.exception = ex;
         }
      }

      public void OnEndElement(string n1, string n2, string n3, bool n4)
      {
         try
         {
            // In buffering mode, the only effect is that a closing feed or entry tag sets
            // reader_format to 1.
            if (this.table_format != 0)
            {
               if (this.reader_format != 1 && (n3.Equals("feed") || n3.Equals("entry")))
                  this.reader_format = 1;
               return;
            }

            string xp = xmlcurrentpath.ToLower();
            // A title child gives the table its Title, and also its Name when the name attribute
            // was missing or empty.
            if (xp.Equals("/service/workspace/collection/title") || xp.Equals("/service/workspace/singleton/title") || xp.Equals("/service/workspace/function-import/title"))
            {
               TableEntry tbl = tables.s();
               if (StringHelper.IsNullOrEmpty(tbl.Name))
                  tbl.Name = this.text;
               tbl.Title = this.text;
            }

            if (this.exception == null)
            {
               // Pops the segment pushed in OnStartElement, so the path keeps matching the open
               // elements.
               xmlcurrentpath = TextHelper.Substring(xmlcurrentpath, 0, xmlcurrentpath.LastIndexOf('/'));
            }
         }
         catch (Exception ex)
         {
            this.exception = ex;
         }
         // Cleared after every end tag, so a title holds only the text since the previous end tag.
         this.text = "";
      }

      public void OnJsonName(string n)
      {
         try
         {
            if (exception == null)
            {
               // An empty name stands for an array item and adds no path segment.
               if (!n.Equals(""))
                  xmlcurrentpath = xmlcurrentpath + "/" + n;

               // Each array item under value, d/EntitySets or EntitySets starts a new entry, e.g.
               // a value array of two objects gives two entries.
               if ((xmlcurrentpath.ToLower().Equals("/json/value") ||
                  xmlcurrentpath.ToLower().Equals("/json/d/entitysets") ||
                  xmlcurrentpath.ToLower().Equals("/json/entitysets")) && n.Equals(""))
               {
                  TableEntry tbl = new TableEntry();
                  tables.Add(tbl);
               }
            }
         }
         catch (Exception ex)
         {
            this.exception = ex;
         }
      }

      public void OnJsonValue(string s)
      {
         try
         {
            // Properties of a value item fill the newest entry from the gathered text; url is
            // resolved against ServiceRoot the same way as the XML href.
            if (xmlcurrentpath.ToLower().StartsWith("/json/value/"))
            {
               TableEntry tbl = tables.s();
               if (xmlcurrentpath.ToLower().Equals("/json/value/name") || xmlcurrentpath.ToLower().Equals("/json/value/tablename"))
               {
                  tbl.Name = StringHelper.DecodeXmlReferences(this.text, true);
               }
               else if (xmlcurrentpath.ToLower().Equals("/json/value/title"))
               {
                  tbl.Title = StringHelper.DecodeXmlReferences(this.text, true);
               }
               else if (xmlcurrentpath.ToLower().Equals("/json/value/kind"))
               {
                  tbl.Kind = StringHelper.DecodeXmlReferences(this.text, true);
               }
               else if (xmlcurrentpath.ToLower().Equals("/json/value/url"))
               {
                  string href = StringHelper.DecodeXmlReferences(this.text, true);
                  if (!href.StartsWith("http"))
                     href = ServiceRoot + href;
                  tbl.Url = StringHelper.DecodeXmlReferences(href, true);
               }
            }
            else if ((xmlcurrentpath.ToLower().Equals("/json/d/entitysets") ||
                  xmlcurrentpath.ToLower().Equals("/json/entitysets")) && s.Equals(""))
            {
               TableEntry tbl = tables.s();
               tbl.Name = StringHelper.DecodeXmlReferences(this.text, true);
               tbl.Url = this.ServiceRoot + tbl.Name;
            }

            // An array item pushed no segment in OnJsonName, so none is popped when it ends.
            if (this.exception == null && !s.Equals(""))
            {
               xmlcurrentpath = TextHelper.Substring(xmlcurrentpath, 0, xmlcurrentpath.LastIndexOf('/'));
            }
         }
         catch (Exception ex)
         {
            this.exception = ex;
         }
         this.text = "";
      }
      #endregion

      private void AddValue(string s1, string s2)
      {
         try
         {
            if (exception == null)
            {
               // Entities are decoded before storing; after the first error, later calls store
               // nothing.
               s2 = StringHelper.DecodeXmlEntities(s2);
               this.Context.SetProperty(s1, s2);
            }
         }
         catch (Exception ex)
         {
            this.exception = ex;
         }
      }

      private void AddIndexedValue(string s1, string s2, int cnt)
      {
         try
         {
            if (exception == null)
            {
               s2 = StringHelper.DecodeXmlEntities(s2);
               this.Context.Ug(s1, s2, cnt);
            }
         }
         catch (Exception ex)
         {
            this.exception = ex;
         }
      }

      private void FlushRow()
      {
         try
         {
            if (exception == null)
            {
               // Pushes the properties set so far as one result row.
               this.Context.PushResult();
            }
         }
         catch (Exception ex)
         {
            this.exception = ex;
         }
      }

      // Sort tables by name.
      private ItemCollection<TableEntry> SortTables(ItemCollection<TableEntry> tlist)
      {
         // Each table goes before the first placed table with a greater name (string.CompareTo),
         // or at the end; equal names keep their input order, e.g. B, A, C gives A, B, C.
         ItemCollection<TableEntry> newlist = new ItemCollection<TableEntry>();
         for (int i = 0; i < tlist.r(); i++)
         {
            TableEntry thisTable = tlist.h(i);
            string thisTableName = thisTable.Name;
            bool added_table = false;
            for (int j = 0; j < newlist.r(); j++)
            {
               TableEntry addedTable = newlist.h(j);

               if (thisTableName.CompareTo(addedTable.Name) < 0)
               {
                  newlist.r(thisTable, j);
                  added_table = true;
                  break;
               }
            }

            if (!added_table)
            {
               newlist.Add(thisTable);
            }
         }

         return newlist;
      }

      // ------------------------------------------------------
      private string GetLocalName(string ptagname)
      // Get element tag name without namespace prefix.
      {
         // e.g. "app:collection" gives "collection"; a name without a colon is returned unchanged.
         string tagname = ptagname;
         if (ptagname.IndexOf(':') != -1)
            tagname = TextHelper.Substring(ptagname, ptagname.IndexOf(':') + 1);
         return tagname;
      }

      public void OnEndPrefixMapping(string s)
      {
      }

      public void OnDocumentEnd()
      {

      }
   
		// The elements the JSON token reader reports (IEventHandler): an array item ("array") is the unnamed element.
		void IEventHandler.OnStartElement(string name) { OnJsonName(name == "array" ? "" : name); }
		/// <summary>
		/// JSON text goes through OnCharacters, so it gathers in text like XML character data.
		/// </summary>
		void IEventHandler.AppendText(string value) { OnCharacters(value); }
		void IEventHandler.EndElement(string name) { OnJsonValue(name == "array" ? "" : name); }
		void IEventHandler.OnWarning(int code, string message) { OnError(code, message); }
		void IEventHandler.OnDoctype(string value) { OnDocType(value); }
		void IEventHandler.OnEntity(string name) { OnEvalEntity(name, new string[0]); }

		// The content sink the REST response handler feeds (IMetadataContentSink), under this reader's names.
		void IMetadataContentSink.tD(string url) { SetMetadataUri(url); }
		void IMetadataContentSink.tv(bool value) { SetUseHeaders(value); }
		void IMetadataContentSink.tJ(HttpRequestHandler handler) { SetHeaderSource(handler); }
		void IMetadataContentSink.tn(string charset) { SetCharset(charset); }
		void IMetadataContentSink.tf(string contentType) { SetContentType(contentType); }
		void IMetadataContentSink.tt(string version) { AppendText(version); }
		void IMetadataContentSink.gx(char[] buffer, int offset, int count) { Write(buffer, offset, count); }
		bool IMetadataContentSink.fy() { return IsDone(); }
		void IMetadataContentSink.fo() { FlushEntries(); }
}

}

/*
 * Turns a stream of provider records into OData-style responses: Atom XML feeds or single entries,
 * their JSON and JSONP forms, JSON function results, and Atom or JSON service documents that list
 * entity sets. Each writer is driven through the overrides shown here. Bi reads request settings
 * into fields, Ec handles one record and writes the header lazily before the first one, and BE
 * finishes the output. Fields such as baseUrl, entitySetName, keyBuffer, columnMap, keyColumns and
 * selectedColumns are filled in Bi and read by every later step, so Bi has to run before any
 * record. Body text goes out through app.fV, and status codes and a Location value are set on
 * records obtained from p.y.
 */
using System;

namespace SharePointProvider {
  /// <summary>
  /// Atom writer with two modes that share the same code. In feed mode the header is written before
  /// the first record, entries are added as they arrive and a footer closes the feed. In entry mode
  /// (formatAsEntry) one record is captured in entryXml and only emitted by the footer, and a
  /// second record raises an error.
  /// </summary>
  internal class FeedWriter : ResponseWriter {
    /// <summary>
    /// The header is still written here when no record has forced it, so an empty result in feed
    /// mode gives a feed with a header and footer but no entries. In entry mode no header is
    /// written at all.
    /// </summary>
    public override void BE(SessionSettings p) {
      bool skip = apq || formatAsEntry;
      if (!skip) {
        EnsureHeader(p, null);
      }
      WriteFeedFooter(p);
    }
    public override void Bi(SessionSettings p) {
      base.Bi(p);
      ResourceItem resource;
      string opName;
      int rscIndex;
      string scope, selectList;
      string[] selectedNames;
      ParseOptions column;
      string columnName, alias, columnType;
      int keyCount;
      string keyName;
      // When AliasResolver.n reports FormatAsEntry for p.atx, entry mode is switched on. Nothing
      // in this method turns it back off.
      bool skip = !AliasResolver.n("FormatAsEntry", p.atx);
      if (!skip) {
        formatAsEntry = true;
      }
      // requestInfo is only taken from p.b() when it is still null, so a value assigned before Bi
      // runs is kept.
      skip = !(requestInfo == null);
      if (!skip) {
        requestInfo = p.b();
      }
      httpMethod = requestInfo.s("data:httpmethod");
      // The model l comes from the ResourceItem in p.atx.d when p.atx.d.s() is positive. Otherwise
      // it is looked up in p.atx.q by the _opname request value, and l is left unchanged when
      // _opname is absent.
      skip = p.atx.d.s() <= 0;
      if (!skip) {
        resource = (ResourceItem)p.atx.d.O();
        skip = resource == null;
        if (!skip) {
          base.l = resource.W();
        }
      } else {
        opName = requestInfo.Kt("_opname", false);
        skip = opName == null;
        if (!skip) {
          base.l = (ServiceModel)p.atx.q.q((object)opName);
        }
      }
      // baseUrl and entitySetName are set only when odata:title exists; otherwise both stay "".
      // The link is passed to SplitHelper.k with the position just past the four characters of
      // .rsc (a marker at index 10 gives 14), and a slash is added. "@scope/" is appended unless
      // CamlHelpers.kn holds for the scope.
      skip = requestInfo == null || requestInfo.s("odata:title") == null;
      if (!skip) {
        entitySetName = requestInfo.s("odata:title");
        baseUrl = requestInfo.s("odata:link");
        skip = !(baseUrl == null);
        if (!skip) {
          baseUrl = "";
        }
        rscIndex = baseUrl.IndexOf(".rsc");
        skip = rscIndex <= -1;
        if (!skip) {
          baseUrl = SplitHelper.k(baseUrl, 0, rscIndex + 4) + "/";
        }
        scope = ScopeHelper.j(SessionProvider.e());
        skip = CamlHelpers.kn(scope);
        if (!skip) {
          baseUrl = baseUrl + "@" + scope + "/";
        }
      }
      // The namespace text is built only in entry mode, because only BuildEntry's entry-mode
      // branch puts it into the opening entry tag.
      skip = !formatAsEntry || namespaceBuffer == null;
      if (!skip) {
        namespaceBuffer.fV("").fV(P()).fV("\"");
        namespaceBuffer.fV("").fV("http://www.w3.org/2005/Atom").fV("\"");
        namespaceBuffer.fV("").fV(a()).fV("\"");
        namespaceBuffer.fV("").fV("http://www.ops.example/ns/v2/").fV("\"");
        namespaceBuffer.fV("").fV(baseUrl).fV("\"");
      }
      // selectedColumns maps each lowercased name returned by CamlHelpers.mK to its original
      // spelling. The entry builders test it against lowercased aliases, so selection ignores
      // case, and "*" is kept as a key of its own.
      selectList = requestInfo.Kt("odata:select", true);
      skip = AliasResolver.P(selectList);
      if (!skip) {
        selectedNames = CamlHelpers.mK(selectList, true);
        for (int i = 0; i < selectedNames.Length; i++) {
          selectedColumns.W((object)selectedNames[i].ToLower(), (object)selectedNames[i]);
        }
      }
      // There are two column sources. When a model exists and ResponseWriter.I(l) is false,
      // columnMap and keyColumns come from l.ath. Otherwise entries use whatever columns each
      // record carries, and key names come from the numbered odata:key values.
      useRecordColumns = ResponseWriter.I(base.l);
      skip = base.l == null || useRecordColumns;
      if (!skip) {
        for (int i = 0; i < base.l.ath.e(); i++) {
          column = (ParseOptions)base.l.ath.s(i);
          columnName = column.rootName;
          alias = column.delimiter;
          // A column whose alias fails CamlHelpers.kn falls back to its own name. Map keys are
          // lowercased, so later lookups only match lowercased names.
          skip = !CamlHelpers.kn(alias);
          if (!skip) {
            alias = columnName;
          }
          columnType = column.nullText;
          columnMap.W((object)columnName.ToLower(), (object)new FeedWriter.FieldMapping(alias, columnType));
          // allowAll columns become key columns in model order, and that order sets the order of
          // the parts in the key.
          skip = !column.allowAll;
          if (!skip) {
            keyColumns.Add((object)columnName);
          }
        }
      } else {
        skip = requestInfo.W("odata:key") <= 0;
        if (!skip) {
          keyCount = requestInfo.W("odata:key");
          // odata:key values are read with indexes 1 to keyCount inclusive, so the first key is at
          // index 1.
          for (int i = 1; i <= keyCount; i++) {
            keyColumns.Add((object)requestInfo.G("odata:key", i));
          }
        }
      }
      // A key name containing a colon is replaced in place by SplitHelper.O, starting one past the
      // first colon (a colon at index 3 gives 4). BuildKey then reads record values under the
      // replaced name.
      for (int i = 0; i < keyColumns.F(); i++) {
        keyName = keyColumns.a(i);
        skip = keyName == null || !(keyName.IndexOf(':') > -1);
        if (!skip) {
          keyColumns.W(SplitHelper.O(keyName, keyName.IndexOf(':') + 1), i);
        }
      }
      // CamlHelpers.b is given -1 as its default. Only the value 0 has an effect: Ec then writes
      // no entries, while the header and footer still appear in feed mode.
      topCount = CamlHelpers.b(requestInfo.s("odata:top"), -1);
    }
    /// <summary>
    /// EnsureHeader sets apq, so in feed mode the header is written only before the first record.
    /// </summary>
    public override void Ec(SessionSettings p, DataRecord record) {
      bool writeEntry;
      bool skip = apq || formatAsEntry;
      if (!skip) {
        EnsureHeader(p, record);
      }
      writeEntry = true;
      skip = !(topCount == 0);
      if (!skip) {
        writeEntry = false;
      }
      // A record that carries odata:return_count is not written as an entry.
      skip = CamlHelpers.kn(record.s("odata:return_count"));
      if (!skip) {
        writeEntry = false;
      }
      skip = !writeEntry;
      if (!skip) {
        WriteEntry(p, record);
      }
    }
    /// <summary>
    /// Rebuilds keyBuffer as the parenthesised key used in ids, edit links, Location and __metadata
    /// uri, and keyText as the comma-joined values used for titles. Non-null key names are counted
    /// first because the name= prefix is only written when there is more than one. A missing value
    /// falls back to rowCount, which numbers rows from 1 because WriteEntry increments it first.
    /// One int key with value 5 gives (5); no key columns on the third row gives (3).
    /// </summary>
    protected internal void BuildKey(DataRecord p) {
      keyBuffer.n(0);
      keyBuffer.fV("(");
      keyText = "";
      int keyCount = 0;
      string keyName, value, columnType;
      bool skip;
      for (int i = 0; i < keyColumns.F(); i++) {
        skip = keyColumns.a(i) == null;
        if (!skip) {
          keyCount++;
        }
      }
      skip = keyCount <= 0;
      if (!skip) {
        for (int i = 0; i < keyColumns.F(); i++) {
          keyName = keyColumns.a(i);
          skip = keyName == null;
          if (!skip) {
            value = p.s(keyName);
            skip = !(value == null);
            if (!skip) {
              value = string.Concat((object)rowCount);
            }
            skip = AliasResolver.P(keyText);
            if (!skip) {
              keyText += ",";
              keyBuffer.fV(",");
            }
            keyText += value;
            columnType = GetColumnType(keyName.ToLower());
            // The value is quoted, after AliasResolver.C, when AliasResolver.P(columnType) holds
            // or the type equals "string" ignoring case; other types are written bare. Two string
            // keys A and B, with plain values x and y, give (A='x',B='y') and keyText x,y.
            skip = !AliasResolver.P(columnType) && !columnType.ToLower().Equals("string");
            if (!skip) {
              skip = keyCount <= 1;
              if (!skip) {
                keyBuffer.fV(keyName).fV("=");
              }
              keyBuffer.fV("'" + AliasResolver.C(value) + "'");
            } else {
              keyBuffer.fV(value);
            }
          }
        }
      } else {
        keyText = string.Concat((object)rowCount);
        keyBuffer.fV(keyText);
      }
      keyBuffer.fV(")");
    }
    /// <summary>
    /// Maps the type stored in columnMap, compared case-insensitively, to one of two constants
    /// chosen by c &lt; K. Null, "string", any unrecognised text and the "" returned for an unknown
    /// name all share the J/S pair. date/datetime, int/integer, bool/boolean, double and decimal
    /// each have their own pair. p is looked up as given.
    /// </summary>
    protected internal string GetEdmType(string p) {
      string columnType = GetColumnType(p);
      string edmType;
      bool isTyped = columnType != null && !columnType.ToLower().Equals("string");
      if (!isTyped) {
        edmType = base.c < ResponseWriter.K ? ResponseWriter.J : ResponseWriter.S;
      } else {
        columnType = columnType.ToLower();
        isTyped = !columnType.Equals("datetime") && !columnType.Equals("date");
        if (!isTyped) {
          edmType = base.c < ResponseWriter.K ? ResponseWriter.apk : ResponseWriter.apn;
        } else {
          isTyped = !columnType.Equals("int") && !columnType.Equals("integer");
          if (!isTyped) {
            edmType = base.c < ResponseWriter.K ? ResponseWriter.apl : ResponseWriter.N;
          } else {
            isTyped = !columnType.Equals("bool") && !columnType.Equals("boolean");
            if (!isTyped) {
              edmType = base.c < ResponseWriter.K ? ResponseWriter.L : ResponseWriter.o;
            } else {
              isTyped = !columnType.Equals("double");
              if (!isTyped) {
                edmType = base.c < ResponseWriter.K ? ResponseWriter.apm : ResponseWriter.B;
              } else {
                isTyped = !columnType.Equals("decimal");
                if (!isTyped) {
                  edmType = base.c < ResponseWriter.K ? ResponseWriter.t : ResponseWriter.m;
                } else {
                  edmType = base.c < ResponseWriter.K ? ResponseWriter.J : ResponseWriter.S;
                }
              }
            }
          }
        }
      }
      return edmType;
    }
    /// <summary>
    /// The success status is set only on the first Bc call, which with batching can be the flush
    /// after the 151st entry. Because Km also sets statusSet, a later Bc cannot overwrite a 400.
    /// </summary>
    protected internal override void Bc(SessionSettings p) {
      bool skip = statusSet;
      if (!skip) {
        SetSuccessStatus(p);
        statusSet = true;
      }
      base.Bc(p);
    }
    protected internal void SetSuccessStatus(SessionSettings p) {
      SetStatus(p, false);
    }
    /// <summary>
    /// Failure sets 400 on p.y("_response"). Success depends on httpMethod as matched by
    /// CamlHelpers.md, and any method other than post, put, patch, merge or delete leaves the
    /// status untouched. Post gives 201, plus a Location of baseUrl + entitySetName + keyBuffer
    /// when keyBuffer.b() is positive. Put, patch and merge act only when c equals K: 200 when
    /// app.b() is positive, else 204. Delete gives 204. Each success case requires p.y("") to be
    /// non-null.
    /// </summary>
    protected internal virtual void SetStatus(SessionSettings p, bool failed) {
      bool skip = !failed;
      if (!skip) {
        p.y("_response").cE("statuscode", "400");
      } else {
        skip = !CamlHelpers.md(httpMethod, "post");
        if (!skip) {
          skip = p.y("") == null;
          if (!skip) {
            skip = keyBuffer == null || !(keyBuffer.b() > 0);
            if (!skip) {
              p.y("").cE("Location", string.Concat((object)baseUrl, (object)entitySetName, (object)keyBuffer));
            }
            p.y("_response").cE("statuscode", "201");
          }
        } else {
          skip = !CamlHelpers.md(httpMethod, "put") && !CamlHelpers.md(httpMethod, "patch") && !CamlHelpers.md(httpMethod, "merge");
          if (!skip) {
            skip = p.y("") == null;
            if (!skip) {
              skip = !(base.c == ResponseWriter.K);
              if (!skip) {
                skip = app == null || !(app.b() > 0);
                if (!skip) {
                  p.y("_response").cE("statuscode", "200");
                } else {
                  p.y("_response").cE("statuscode", "204");
                }
              }
            }
          } else {
            skip = !CamlHelpers.md(httpMethod, "delete");
            if (!skip) {
              skip = p.y("") == null;
              if (!skip) {
                p.y("_response").cE("statuscode", "204");
              }
            }
          }
        }
      }
    }
    /// <summary>
    /// Any exception while setting the 400 is swallowed so that base.Km still runs. Setting
    /// formatAsEntry afterwards makes WriteFeedFooter skip the feed closing and next link, and emit
    /// only an entry that was already captured, if any.
    /// </summary>
    protected internal override void Km(SessionSettings p, ProviderException error) {
      try {
        bool skip = statusSet;
        if (!skip) {
          SetStatus(p, true);
          statusSet = true;
        }
      }
      catch (System.Exception) {
      }
      base.Km(p, error);
      formatAsEntry = true;
    }
    /// <summary>
    /// Writes the XML declaration, the opening feed element, a title, an id of baseUrl +
    /// entitySetName + "/", and updated (atom:updated, else AliasResolver.P()). It then writes
    /// l.b() when a model exists, a self link, and an m:count when odata:return_count is set. It
    /// runs once through EnsureHeader, which hands a ProviderException from here to Kc.
    /// </summary>
    protected internal virtual void WriteFeedHeader(SessionSettings p, DataRecord record) {
      app.fV("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r\n");
      app.fV("<feed xmlns=\"http://www.w3.org/2005/Atom\" ");
      app.fV("xml:base=\"" + baseUrl + "\" ");
      app.fV("xmlns:m=\"" + a() + "\" ");
      app.fV("xmlns:info=\"http://www.ops.example/ns/v2/\" ");
      app.fV("").fV(P()).fV("\"");
      app.fV(">\r\n");
      app.fV(ResponseWriter.Q + "<title type=\"text\">");
      app.fV(entitySetName);
      app.fV("</title>\r\n");
      SqlTextBuilder2 idOutput = app;
      string returnCount;
      string[] parts = new string[5];
      parts[0] = ResponseWriter.Q;
      parts[1] = "<id>";
      parts[2] = baseUrl;
      parts[3] = entitySetName;
      parts[4] = "/</id>\r\n";
      idOutput.fV(string.Concat(parts));
      app.fV(ResponseWriter.Q + "<updated>");
      bool skip = !(requestInfo.Kt("atom:updated", true) == null);
      if (!skip) {
        app.fV(AliasResolver.P());
      } else {
        app.fV(requestInfo.Kt("atom:updated", true));
      }
      app.fV("</updated>\r\n");
      skip = base.l == null;
      if (!skip) {
        app.fV(base.l.b());
      }
      SqlTextBuilder2 linkOutput = app;
      parts = new string[6];
      parts[0] = ResponseWriter.Q;
      parts[1] = "<link rel=\"self\" title=\"";
      parts[2] = entitySetName;
      parts[3] = "\" href=\"";
      parts[4] = entitySetName;
      parts[5] = "\" />\r\n";
      linkOutput.fV(string.Concat(parts));
      returnCount = requestInfo.Kt("odata:return_count", true);
      skip = AliasResolver.P(returnCount);
      if (!skip) {
        app.fV(ResponseWriter.Q + "<m:count>" + returnCount + "</m:count>");
      }
    }
    /// <summary>
    /// rowCount is incremented before the entry is built so BuildKey's fallback numbers rows from
    /// 1. In entry mode the first record gets its own XML declaration and is held until the footer;
    /// a second record sets apr and throws. In feed mode, Bc runs once batchCount passes 150, that
    /// is after the 151st entry, and the counter then restarts at 0.
    /// </summary>
    protected internal virtual void WriteEntry(SessionSettings p, DataRecord record) {
      rowCount++;
      bool skip = !formatAsEntry;
      if (!skip) {
        skip = entryWritten;
        if (!skip) {
          entryXml = "<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?>";
          entryXml += BuildEntry(p, record);
          entryWritten = true;
        } else {
          apr = true;
          throw new ProviderException("mirorel:dataservices", "Multiple entries found for key-based query.");
        }
      } else {
        app.fV(BuildEntry(p, record));
        batchCount++;
        skip = batchCount <= 150;
        if (!skip) {
          this.Bc(p);
          batchCount = 0;
        }
      }
    }
    /// <summary>
    /// In feed mode a next link is added when GetNextLink returns one, with &amp; escaped as
    /// &amp;amp; for the XML attribute. In entry mode only the captured entry is written; when none
    /// was captured, nothing is written and Bc is not called.
    /// </summary>
    protected internal virtual void WriteFeedFooter(SessionSettings p) {
      string nextLink;
      bool skip = formatAsEntry;
      if (!skip) {
        nextLink = GetNextLink(p);
        skip = nextLink == null;
        if (!skip) {
          app.fV("<link rel=\"next\" href=\"").fV(nextLink.Replace("&", "&amp;")).fV("\" />\r\n");
        }
        app.fV("</feed>\r\n");
        this.Bc(p);
      } else {
        skip = !entryWritten;
        if (!skip) {
          app.fV(entryXml);
          this.Bc(p);
        }
      }
    }
    /// <summary>
    /// Returns a link only when odata:serverpagingsize is positive and prov:count shows a full
    /// page; CamlHelpers.b defaults each value to 0. Page size 100, odata:skip 200 and 100 rows
    /// give $skip=300. Only 40 rows gives null, which ends paging.
    /// </summary>
    protected internal string GetNextLink(SessionSettings p) {
      int pageSize = CamlHelpers.b(p.b().Kt("odata:serverpagingsize", true), 0);
      int skipCount, rowsReturned;
      string nextLink = null;
      bool skip = pageSize <= 0;
      if (!skip) {
        skipCount = CamlHelpers.b(p.b().Kt("odata:skip", true), 0);
        rowsReturned = CamlHelpers.b(p.b().Kt("prov:count", true), 0);
        skip = rowsReturned < pageSize;
        if (!skip) {
          nextLink = BuildUrlWithParam("$skip", string.Concat((object)(skipCount + rowsReturned)));
        }
      }
      return nextLink;
    }
    /// <summary>
    /// Looks up p as given against the lowercased keys stored in Bi, and returns "" when
    /// AliasResolver.P(p) holds or no mapping exists.
    /// </summary>
    protected internal string GetAlias(string p) {
      FeedWriter.FieldMapping mapping;
      string alias;
      bool found = !AliasResolver.P(p) && columnMap.ContainsKey((object)p);
      if (!found) {
        alias = "";
      } else {
        mapping = (FeedWriter.FieldMapping)columnMap.q((object)p);
        alias = mapping.Alias;
      }
      return alias;
    }
    /// <summary>
    /// Same lookup as GetAlias, but returns the stored type text or "".
    /// </summary>
    protected internal string GetColumnType(string p) {
      FeedWriter.FieldMapping mapping;
      string columnType;
      bool found = !AliasResolver.P(p) && columnMap.ContainsKey((object)p);
      if (!found) {
        columnType = "";
      } else {
        mapping = (FeedWriter.FieldMapping)columnMap.q((object)p);
        columnType = mapping.Type;
      }
      return columnType;
    }
    /// <summary>
    /// apq is set before writing so the header is attempted only once even if it fails. A
    /// ProviderException goes to Kc instead of reaching Ec or BE.
    /// </summary>
    private void EnsureHeader(SessionSettings p, DataRecord record) {
      apq = true;
      try {
        WriteFeedHeader(p, record);
      }
      catch (ProviderException error) {
        Kc(p, error);
      }
    }
    /// <summary>
    /// Builds on AliasResolver.C(baseUrl) + AliasResolver.C(entitySetName). An occurrence of name
    /// found past index 0 is dropped: the text before it is kept, plus the text from the next
    /// "&amp;;" when one follows. The result then gets "&amp;;" when it already contains '?', else
    /// "?", followed by name=value.
    /// </summary>
    private string BuildUrlWithParam(string name, string value) {
      SqlTextBuilder2 url = new SqlTextBuilder2();
      string current = AliasResolver.C(baseUrl) + AliasResolver.C(entitySetName);
      int paramIndex = current.IndexOf(name);
      int nextIndex;
      string result;
      bool skip = paramIndex <= 0;
      if (!skip) {
        nextIndex = current.IndexOf("&;", paramIndex + 1);
        url.fV(SplitHelper.k(current, 0, paramIndex - 1));
        skip = nextIndex <= paramIndex;
        if (!skip) {
          url.fV(SplitHelper.O(current, nextIndex));
        }
      } else {
        url.fV(current);
      }
      skip = url.ToString().IndexOf('?') <= -1;
      if (!skip) {
        url.fV("&;");
      } else {
        url.fV("?");
      }
      url.fV(name).fV("=").fV(value);
      result = url.ToString();
      return result;
    }
    /// <summary>
    /// Builds one Atom entry in entryBuffer after refreshing the key: a title from keyText, an id
    /// from baseUrl + entitySetName + keyBuffer, a category when r has length, and then the
    /// properties. The edit link is written only when some key column has a value in this record
    /// that AliasResolver.P does not flag.
    /// </summary>
    private string BuildEntry(SessionSettings p, DataRecord record) {
      entryBuffer.n(0);
      BuildKey(record);
      bool hasKey;
      KeyEnumerator columns;
      string columnName, alias, entry;
      bool skip = !formatAsEntry;
      if (!skip) {
        entryBuffer.fV("<entry");
        entryBuffer.fV(namespaceBuffer.ToString());
        entryBuffer.fV(">\n");
      } else {
        entryBuffer.fV("<entry>\n");
      }
      entryBuffer.fV("<title>").fV(keyText).fV("</title>");
      entryBuffer.fV("<id>").fV(AliasResolver.C(baseUrl) + AliasResolver.C(entitySetName) + keyBuffer.ToString()).fV("</id>");
      skip = r == null || !(r.Length > 0);
      if (!skip) {
        SqlTextBuilder2 categoryOutput = entryBuffer;
        string[] parts = new string[5];
        parts[0] = "<category term=\"";
        parts[1] = r;
        parts[2] = ".";
        parts[3] = entitySetName;
        parts[4] = "\" scheme=\"";
        categoryOutput.fV(string.Concat(parts)).fV(this.I()).fV("\" />");
      }
      hasKey = false;
      for (int i = 0; i < keyColumns.F() && !hasKey; i++) {
        hasKey = !AliasResolver.P(keyColumns.a(i)) && !AliasResolver.P(record.s(keyColumns.a(i)));
      }
      skip = !hasKey;
      if (!skip) {
        entryBuffer.fV("<link rel=\"edit\" title=\"").fV(entitySetName).fV("\" href=\"").fV(entitySetName).fV(keyBuffer.ToString()).fV("\"/>");
      }
      entryBuffer.fV("<content type=\"application/xml\">\n").fV("\t\t<m:properties>\n");
      skip = !useRecordColumns;
      // With record columns, the columns and their order come from the record. Otherwise they come
      // from columnMap's lowercased keys.
      if (!skip) {
        columns = record.e(null).a();
      } else {
        columns = columnMap.q();
      }
      while (columns.fo()) {
        columnName = (string)columns.fQ();
        // With no odata:select, or with "*", every column is written. Otherwise a column is
        // written only when its lowercased alias is among the selected names.
        skip = selectedColumns.W() <= 0;
        if (!skip) {
          alias = GetAlias(columnName).ToLower();
          skip = !selectedColumns.ContainsKey((object)"*");
          if (!skip) {
            WriteProperty(record, columnName);
          } else {
            skip = !selectedColumns.ContainsKey((object)alias);
            if (!skip) {
              WriteProperty(record, columnName);
            }
          }
        } else {
          WriteProperty(record, columnName);
        }
      }
      entryBuffer.fV("\t\t</m:properties>\n");
      entryBuffer.fV("</content>\n");
      entryBuffer.fV("</entry>");
      entry = entryBuffer.ToString();
      return entry;
    }
    /// <summary>
    /// The element name is the mapped alias unless record columns are used, while the type comes
    /// from GetEdmType under the original name. When AliasResolver.P(edmType) is false, an empty
    /// value of any type other than the J/S pair becomes null and is marked m:null="true". Dates
    /// are reparsed with the invariant culture and reformatted, and booleans become true or false
    /// through CamlHelpers.W. A null value gives a self-closing element; any other value is written
    /// through AliasResolver.C.
    /// </summary>
    private void WriteProperty(DataRecord p, string name) {
      string value = p.s(name);
      string edmType = GetEdmType(name);
      DateTimeParser parsedDate;
      bool skip = useRecordColumns;
      if (!skip) {
        name = GetAlias(name);
      }
      entryBuffer.fV("<d:").fV(name);
      skip = AliasResolver.P(edmType);
      if (!skip) {
        skip = !"".Equals(value) || edmType.Equals(base.c < ResponseWriter.K ? ResponseWriter.J : ResponseWriter.S);
        if (!skip) {
          value = null;
        }
        entryBuffer.fV(" m:type=\"").fV(edmType).fV("\"");
        skip = !(value == null);
        if (!skip) {
          entryBuffer.fV(" m:null=\"true\"");
        } else {
          skip = !edmType.Equals(base.c < ResponseWriter.K ? ResponseWriter.apk : ResponseWriter.apn);
          if (!skip) {
            parsedDate = DateTimeParser.X(value, false, System.Globalization.CultureInfo.InvariantCulture);
            value = parsedDate.nn("");
          } else {
            skip = !edmType.Equals(base.c < ResponseWriter.K ? ResponseWriter.L : ResponseWriter.o);
            if (!skip) {
              value = CamlHelpers.W(value, false) ? "true" : "false";
            }
          }
        }
      }
      skip = !(value == null);
      if (!skip) {
        entryBuffer.fV("/>");
      } else {
        entryBuffer.fV(">").fV(AliasResolver.C(value)).fV("</d:").fV(name).fV(">");
      }
    }
    /// <summary>
    /// Set once entry mode has captured its record; a second record then throws.
    /// </summary>
    private bool entryWritten = false;
    protected internal DataRecord requestInfo = null;
    private string entryXml = "";
    protected internal string baseUrl = "";
    protected internal string entitySetName = "";
    protected internal bool formatAsEntry = false;
    private string httpMethod = null;
    protected internal RequestParameters selectedColumns = new RequestParameters();
    private SqlTextBuilder2 entryBuffer = new SqlTextBuilder2();
    private SqlTextBuilder2 namespaceBuffer = new SqlTextBuilder2();
    protected internal SqlTextBuilder2 keyBuffer = new SqlTextBuilder2();
    internal string keyText = "";
    protected internal RequestParameters columnMap = new RequestParameters();
    /// <summary>
    /// May hold null names, which BuildKey and BuildEntry skip.
    /// </summary>
    private ItemCursor<string> keyColumns = new ItemCursor<string>();
    /// <summary>
    /// Entries since the last batch Bc call; reset to 0 after each batch.
    /// </summary>
    protected internal int batchCount = 0;
    /// <summary>
    /// Entries handled so far, also used as the fallback key value.
    /// </summary>
    protected internal int rowCount = 0;
    protected internal int topCount = -1;
    /// <summary>
    /// Ensures the status is set once, whether by Bc for success or by Km for failure.
    /// </summary>
    protected internal bool statusSet = false;
    protected internal bool useRecordColumns = false;
    /// <summary>
    /// Value stored in columnMap: the output alias, plus the type text read by GetColumnType.
    /// </summary>
    protected internal sealed class FieldMapping {
      public string Alias;
      public string Type;
      public FieldMapping(string alias, string type) {
        Alias = alias;
        this.Type = type;
      }
    }
  }
  /// <summary>
  /// JSON form of FeedWriter that reuses its Bi, key building, paging and status rules. When
  /// odata:callback is given, the output is wrapped as callback(...).
  /// </summary>
  internal class JsonFeedWriter : FeedWriter {
    public override void Bi(SessionSettings p) {
      base.Bi(p);
      // Fixed right after base.Bi. A subclass that renames entitySetName later leaves entityUri on
      // the earlier name.
      entityTypeName = "Internal" + r + "Schema." + base.X;
      entityUri = baseUrl + entitySetName;
    }
    protected internal override bool Br() {
      bool result = true;
      return result;
    }
    /// <summary>
    /// hasError makes WriteFeedFooter write nothing at all, not even the callback closing or Bc.
    /// </summary>
    protected internal override void Km(SessionSettings p, ProviderException error) {
      base.Km(p, error);
      hasError = true;
    }
    protected internal override void WriteFeedHeader(SessionSettings p, DataRecord record) {
      string callback = GetCallback();
      string returnCount;
      bool skip = AliasResolver.P(callback);
      if (!skip) {
        app.fV(callback).fV("(");
      }
      skip = !(base.c >= ResponseWriter.i);
      if (!skip) {
        skip = !(base.c >= ResponseWriter.K);
        if (!skip) {
          app.fV("{\"@odata.context\":\"");
        } else {
          app.fV("{\"odata.metadata\":\"");
        }
        app.fV(baseUrl).fV("$metadata#").fV(entitySetName).fV("\",");
        returnCount = requestInfo.Kt("odata:return_count", true);
        skip = AliasResolver.P(returnCount);
        if (!skip) {
          skip = !(base.c >= ResponseWriter.K);
          if (!skip) {
            app.fV("\"@odata.count\":" + returnCount + ",");
          } else {
            app.fV("\"odata.count\":" + returnCount + ",");
          }
        }
        app.fV("\"value\":[");
      } else {
        skip = !(base.c == ResponseWriter.U);
        if (!skip) {
          app.fV("{\r\n");
          app.fV("");
        } else {
          app.fV("{\r\n");
          app.fV("");
          app.fV("\"results\": ");
        }
        app.fV("[");
      }
    }
    /// <summary>
    /// The key is built first so WriteMetadata uses this row's key. In entry mode the header is
    /// skipped, so each entry writes the callback prefix itself. Entries after the first are
    /// preceded by ", ".
    /// </summary>
    protected internal override void WriteEntry(SessionSettings p, DataRecord record) {
      rowCount++;
      BuildKey(record);
      string callback;
      bool wroteProperty;
      KeyEnumerator columns;
      string columnName, alias, value, columnType;
      bool skip = !formatAsEntry;
      if (!skip) {
        callback = GetCallback();
        skip = AliasResolver.P(callback);
        if (!skip) {
          app.fV(callback).fV("(");
        }
      }
      skip = entryCount <= 0;
      if (!skip) {
        app.fV(", ");
      }
      app.fV("{");
      skip = !formatAsEntry;
      if (!skip) {
        skip = !(base.c >= ResponseWriter.i);
        if (!skip) {
          skip = !(base.c >= ResponseWriter.K);
          if (!skip) {
            // The context suffix is /$entity when c is at least K and /@Element otherwise.
            app.fV("\"@odata.context\":\"").fV(baseUrl).fV("$metadata#").fV(entitySetName).fV("/$entity\"");
          } else {
            app.fV("\"odata.metadata\":\"").fV(baseUrl).fV("$metadata#").fV(entitySetName).fV("/@Element\"");
          }
          e();
        } else {
          app.fV("");
        }
      }
      // Below i, every entry starts with a __metadata block.
      skip = !(base.c < ResponseWriter.i);
      if (!skip) {
        WriteMetadata(entityUri, entityTypeName);
      }
      wroteProperty = false;
      skip = !useRecordColumns;
      if (!skip) {
        columns = record.Kz(null, false).a();
      } else {
        columns = columnMap.q();
      }
      while (columns.fo()) {
        columnName = (string)columns.fQ();
        alias = GetAlias(columnName).ToLower();
        // Same selection rule as BuildEntry, written as one test. When c is at least i, e() is
        // skipped before the first written property only; below i it is called before every
        // property.
        skip = !(selectedColumns.W() <= 0 || selectedColumns.ContainsKey((object)"*") || selectedColumns.ContainsKey((object)alias));
        if (!skip) {
          value = record.s(columnName);
          skip = !(base.c < ResponseWriter.i) && !wroteProperty;
          if (!skip) {
            e();
          }
          columnType = GetColumnType(columnName);
          skip = useRecordColumns;
          if (!skip) {
            columnName = GetAlias(columnName);
          }
          // The alias replaces the name only when record columns are not in use. The type passed
          // along was looked up under the original name.
          V(columnName, columnType, value);
          wroteProperty = true;
        }
      }
      // In entry mode, an extra closing brace is written when c is at most E.
      skip = !formatAsEntry || !(base.c <= ResponseWriter.E);
      if (!skip) {
        app.fV("}");
      }
      app.fV("}");
      batchCount++;
      skip = batchCount <= 150;
      if (!skip) {
        this.Bc(p);
        batchCount = 0;
      }
      entryCount++;
    }
    /// <summary>
    /// Below i, and unless c equals U, __next (odata:nexturl, else GetNextLink) and __count
    /// (odata:count, else odata:return_count) are added after the array. ");" closes a callback in
    /// every mode, and then Bc runs.
    /// </summary>
    protected internal override void WriteFeedFooter(SessionSettings p) {
      string nextLink, count, callback;
      bool skip = hasError;
      if (!skip) {
        skip = formatAsEntry;
        if (!skip) {
          skip = !(base.c >= ResponseWriter.i);
          if (!skip) {
            nextLink = GetNextLink(p);
            // When GetNextLink gives a value for which AliasResolver.P is false, the array is
            // closed and followed by a nextLink member instead of closing the object at once.
            skip = !AliasResolver.P(nextLink);
            if (!skip) {
              app.fV("]}");
            } else {
              app.fV("],\r\n");
              skip = !(base.c >= ResponseWriter.K);
              if (!skip) {
                app.fV("\"@odata.nextLink\":\"");
              } else {
                app.fV("\"odata.nextLink\":\"");
              }
              app.fV(nextLink).fV("\"\r\n}");
            }
          } else {
            app.fV("\r\n]");
            skip = !(base.c == ResponseWriter.U);
            if (!skip) {
              app.fV("}");
            } else {
              nextLink = p.b().s("odata:nexturl");
              skip = !AliasResolver.P(nextLink);
              if (!skip) {
                nextLink = GetNextLink(p);
              }
              skip = AliasResolver.P(nextLink);
              if (!skip) {
                app.fV(",\r\n\"__next\": \"").fV(nextLink).fV("\"");
              }
              count = requestInfo.Kt("odata:count", true);
              skip = !AliasResolver.P(count);
              if (!skip) {
                count = requestInfo.Kt("odata:return_count", true);
              }
              skip = AliasResolver.P(count);
              if (!skip) {
                app.fV(",\r\n\"__count\": \"").fV(count).fV("\"");
              }
              app.fV("\r\n}\r\n");
              app.fV("}");
            }
          }
        }
        callback = GetCallback();
        skip = AliasResolver.P(callback);
        if (!skip) {
          app.fV(");");
        }
        this.Bc(p);
      }
    }
    /// <summary>
    /// Returns odata:callback unchanged, or throws when it is set and fails IsCallbackName. In
    /// WriteFeedHeader, EnsureHeader's catch covers the throw; in WriteEntry and WriteFeedFooter it
    /// propagates.
    /// </summary>
    private string GetCallback() {
      string callback = requestInfo.Kt("odata:callback", true);
      if (!AliasResolver.P(callback) && !IsCallbackName(callback)) {
        throw new ProviderException("mirorel:dataservices", "Invalid callback function name.");
      }
      return callback;
    }
    /// <summary>
    /// Accepts a dotted path of identifiers: each part must be non-empty, must not start with a
    /// digit, and may contain only letters or digits (as char.IsLetterOrDigit defines them), '_' or
    /// '$'. "app.done_1" passes, while "1cb", "a..b" and "cb()" fail.
    /// </summary>
    private static bool IsCallbackName(string name) {
      foreach (string part in name.Split('.')) {
        if (part.Length == 0 || char.IsDigit(part[0])) {
          return false;
        }
        foreach (char ch in part) {
          if (!char.IsLetterOrDigit(ch) && ch != '_' && ch != '$') {
            return false;
          }
        }
      }
      return true;
    }
    /// <summary>
    /// The uri is uri + keyBuffer for the current row. e() is called between the two members only
    /// when both are written.
    /// </summary>
    private void WriteMetadata(string uri, string typeName) {
      app.fV("\r\n\"").fV(MetadataKey).fV("\": {\r\n");
      bool skip = uri == null;
      if (!skip) {
        app.fV("\"").fV(UriKey).fV("\": \"").fV(uri).fV(keyBuffer.ToString()).fV("\"");
      }
      skip = typeName == null;
      if (!skip) {
        skip = uri == null;
        if (!skip) {
          e();
        }
        app.fV("\"").fV(TypeKey).fV("\": \"").fV(typeName).fV("\"\r\n");
      }
      app.fV("}");
    }
    private int entryCount = 0;
    private string entityTypeName = null;
    private string entityUri = null;
    private bool hasError = false;
    /// <summary>
    /// Static and not readonly, so assigning any of these changes the member names in the
    /// __metadata blocks of every JsonFeedWriter.
    /// </summary>
    public static string MetadataKey = "__metadata";
    public static string UriKey = "uri";
    public static string TypeKey = "type";
  }
  /// <summary>
  /// JSON function output: feed mode is forced, the set is named Collection(r.XOutput), and columns
  /// come from l.atg. A request with nothing to return gets a bare 204, and every success gets 200.
  /// </summary>
  internal sealed class FunctionOutputWriter : JsonFeedWriter {
    public override void Bi(SessionSettings p) {
      base.Bi(p);
      formatAsEntry = false;
      ParseOptions column;
      string columnName, alias, columnType;
      string[] parts = new string[5];
      parts[0] = "Collection(";
      parts[1] = r;
      parts[2] = ".";
      parts[3] = X;
      parts[4] = "Output)";
      entitySetName = string.Concat(parts);
      bool skip = base.l == null;
      if (!skip) {
        // Only columnMap is rebuilt from l.atg. The keyColumns that FeedWriter.Bi built from l.ath
        // are kept.
        columnMap.Clear();
        for (int i = 0; i < base.l.atg.e(); i++) {
          column = (ParseOptions)base.l.atg.s(i);
          columnName = column.rootName;
          alias = column.delimiter;
          skip = !CamlHelpers.kn(alias);
          if (!skip) {
            alias = column.rootName;
          }
          columnType = column.nullText;
          columnMap.W((object)columnName.ToLower(), (object)new FeedWriter.FieldMapping(alias, columnType));
        }
      }
    }
    public override void BE(SessionSettings p) {
      DataRecord response;
      // The 204 path runs only when no status is set yet, a model exists whose atg is null or
      // gives 0 from e(), and no row was written. That path writes no body and calls neither
      // base.BE nor Bc.
      bool skip = statusSet || base.l == null || base.l.atg != null && base.l.atg.e() != 0 || rowCount > 0;
      if (!skip) {
        response = p.y("_response");
        skip = response == null;
        if (!skip) {
          response.cE("statuscode", string.Concat(204));
        }
      } else {
        base.BE(p);
      }
    }
    /// <summary>
    /// Replaces the method-based rules: 400 on failure, 200 for any success, and nothing when
    /// p.y("_response") is null.
    /// </summary>
    protected internal override void SetStatus(SessionSettings p, bool failed) {
      DataRecord response = p.y("_response");
      bool skip = response == null;
      if (!skip) {
        skip = !failed;
        if (!skip) {
          response.cE("statuscode", "400");
        } else {
          response.cE("statuscode", "200");
        }
      }
    }
  }
  /// <summary>
  /// Atom service document. Initialize runs on the first Ec or in BE and opens service and
  /// workspace. Each entity-set record becomes a collection element, singletons appear only when c
  /// is at least K, and BE closes the document. Bc follows the header, every record and the footer.
  /// </summary>
  internal class ServiceDocumentWriter : ResponseWriter {
    public override void BE(SessionSettings p) {
      bool skip = apq;
      if (!skip) {
        Initialize(p);
      }
      WriteFooter();
      this.Bc(p);
    }
    public override void Ec(SessionSettings p, DataRecord record) {
      bool skip = apq;
      if (!skip) {
        Initialize(p);
      }
      // Records lacking a kind or name per CamlHelpers.kn are ignored, and the kind is compared
      // lowercased. Any other kind writes nothing, but Bc still runs.
      skip = record == null || CamlHelpers.kn(record.s("odata:kind")) || CamlHelpers.kn(record.s("odata:name")) || !record.s("odata:kind").ToLower().Equals("entityset");
      if (!skip) {
        WriteCollection(record.s("odata:name"));
      } else {
        skip = record == null || CamlHelpers.kn(record.s("odata:kind")) || CamlHelpers.kn(record.s("odata:name")) || !record.s("odata:kind").ToLower().Equals("singleton") || !(c >= ResponseWriter.K);
        if (!skip) {
          WriteElement("metadata:singleton", record.s("odata:name"));
        }
      }
      this.Bc(p);
    }
    /// <summary>
    /// When the title is null it becomes "Default", and it is written without AliasResolver.C. The
    /// metadata namespace and context attributes are added only when c is at least K.
    /// </summary>
    protected internal virtual void WriteHeader(string title) {
      app.fV("<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?>\r\n");
      app.fV("<service xml:base=\"");
      bool skip = !(title == null);
      if (!skip) {
        title = "Default";
      }
      app.fV(serviceRoot);
      app.fV("\" ");
      app.fV("xmlns:atom=\"http://www.w3.org/2005/Atom\" ");
      app.fV("xmlns:app=\"http://www.w3.org/2007/app\" ");
      skip = !(c >= ResponseWriter.K);
      if (!skip) {
        app.fV("xmlns:metadata=\"").fV("http://docs.oasis-open.org/odata/ns/metadata").fV("\" ");
        app.fV("metadata:context=\"$metadata\" ");
      }
      app.fV("xmlns=\"http://www.w3.org/2007/app\">\r\n");
      app.fV(ResponseWriter.Q + "<workspace>\r\n");
      app.fV(ResponseWriter.y + "<atom:title>" + title + "</atom:title>\r\n");
    }
    protected internal virtual void WriteCollection(string name) {
      WriteElement("collection", name);
    }
    /// <summary>
    /// href and title both carry AliasResolver.C(name).
    /// </summary>
    protected internal virtual void WriteElement(string elementName, string name) {
      app.fV(ResponseWriter.y + "<" + elementName + " href=\"");
      app.fV(AliasResolver.C(name));
      app.fV("\">\r\n");
      app.fV(ResponseWriter.apo + "<atom:title>");
      app.fV(AliasResolver.C(name));
      app.fV("</atom:title>\r\n");
      app.fV(ResponseWriter.y + "</" + elementName + ">\r\n");
    }
    protected internal virtual void WriteFooter() {
      app.fV(ResponseWriter.Q + "</workspace>\r\n</service>\r\n");
    }
    /// <summary>
    /// apq is set first so Ec and BE run this only once. serviceRoot starts as rss:link, or null
    /// when p.b() is null, and is replaced by odata:link when present, with the same .rsc and scope
    /// handling as FeedWriter.Bi. The header is written with X as its title, and Bc runs right
    /// away.
    /// </summary>
    protected internal void Initialize(SessionSettings p) {
      apq = true;
      DataRecord info = p.b();
      serviceRoot = info != null ? info.s("rss:link") : null;
      int rscIndex;
      string scope;
      bool skip = info == null || info.s("odata:link") == null;
      if (!skip) {
        serviceRoot = info.s("odata:link");
        skip = !(serviceRoot == null);
        if (!skip) {
          serviceRoot = "";
        }
        rscIndex = serviceRoot.IndexOf(".rsc");
        skip = rscIndex <= -1;
        if (!skip) {
          serviceRoot = SplitHelper.k(serviceRoot, 0, rscIndex + 4) + "/";
        }
        scope = ScopeHelper.j(SessionProvider.e());
        skip = CamlHelpers.kn(scope);
        if (!skip) {
          serviceRoot = serviceRoot + "@" + scope + "/";
        }
      }
      this.WriteHeader(X);
      this.Bc(p);
    }
    /// <summary>
    /// When AliasResolver.P(format) holds, the Accept value decides: a mention of application/xml
    /// or application/atom+xml gives application/xml. Otherwise SplitHelper.D must match "xml" or
    /// the atom type for application/xml. Every other case gives application/atomsvc+xml.
    /// </summary>
    protected internal override string BK(SessionSettings p) {
      DataRecord info = p.b();
      string format = info.s("odata:format");
      string accept, contentType;
      bool skip = !AliasResolver.P(format);
      if (!skip) {
        accept = p.y("").s("Accept");
        skip = AliasResolver.P(accept);
        if (!skip) {
          skip = accept.IndexOf("application/xml") <= -1 && !(accept.IndexOf("application/atom+xml") > -1);
          if (!skip) {
            contentType = "application/xml;charset=utf-8";
          } else {
            contentType = "application/atomsvc+xml;charset=utf-8";
          }
        } else {
          contentType = "application/atomsvc+xml;charset=utf-8";
        }
      } else {
        skip = !SplitHelper.D(format, "xml") && !SplitHelper.D(format, "application/atom+xml");
        if (!skip) {
          contentType = "application/xml;charset=utf-8";
        } else {
          contentType = "application/atomsvc+xml;charset=utf-8";
        }
      }
      return contentType;
    }
    protected internal string serviceRoot = "";
  }
  /// <summary>
  /// JSON service document that reuses Initialize and BE. Unlike the Atom version, it lists every
  /// named record except those AliasResolver.v matches against FunctionImport, whatever their kind.
  /// </summary>
  internal sealed class JsonServiceDocumentWriter : ServiceDocumentWriter {
    public override void Ec(SessionSettings p, DataRecord record) {
      bool skip = apq;
      if (!skip) {
        Initialize(p);
      }
      skip = record == null || CamlHelpers.kn(record.s("odata:name")) || AliasResolver.v(record.s("odata:kind"), "FunctionImport");
      if (!skip) {
        skip = entryCount <= 0;
        if (!skip) {
          app.fV(",");
        }
        // Above i, each item is an object with name, kind and url; above E, an object with name
        // and url; otherwise a bare quoted name. Each value passes through JsonTextHelper.P.
        skip = !(c > ResponseWriter.i);
        string[] parts;
        if (!skip) {
          SqlTextBuilder2 fullOutput = app;
          parts = new string[7];
          parts[0] = "{\"name\":\"";
          parts[1] = JsonTextHelper.P(record.s("odata:name"));
          parts[2] = "\",\"kind\":\"";
          parts[3] = JsonTextHelper.P(record.s("odata:kind"));
          parts[4] = "\",\"url\":\"";
          parts[5] = JsonTextHelper.P(record.s("odata:name"));
          parts[6] = "\"}";
          fullOutput.fV(string.Concat(parts));
        } else {
          skip = !(c > ResponseWriter.E);
          if (!skip) {
            SqlTextBuilder2 shortOutput = app;
            parts = new string[5];
            parts[0] = "{\"name\":\"";
            parts[1] = JsonTextHelper.P(record.s("odata:name"));
            parts[2] = "\",\"url\":\"";
            parts[3] = JsonTextHelper.P(record.s("odata:name"));
            parts[4] = "\"}";
            shortOutput.fV(string.Concat(parts));
          } else {
            app.fV("\"").fV(JsonTextHelper.P(record.s("odata:name"))).fV("\"");
          }
        }
        entryCount++;
      }
      this.Bc(p);
    }
    protected internal override bool Br() {
      bool result = true;
      return result;
    }
    /// <summary>
    /// Always JSON, whatever the Accept header or odata:format.
    /// </summary>
    protected internal override string BK(SessionSettings p) {
      string contentType = "application/json;charset=utf-8";
      return contentType;
    }
    protected internal override void WriteHeader(string title) {
      bool skip = !(c >= ResponseWriter.K);
      if (!skip) {
        app.fV("{\"@odata.context\":\"" + serviceRoot + "$metadata\",\"value\":[");
      } else {
        skip = !(c > ResponseWriter.E);
        if (!skip) {
          app.fV("{\"odata.metadata\":\"" + serviceRoot + "$metadata\",\"value\":[");
        } else {
          app.fV("{\r\n");
          app.fV("");
          app.fV("\"EntitySets\" : [\r\n");
        }
      }
    }
    /// <summary>
    /// Tests only c against E; above E, "]}" closes the array and object that both URL forms of the
    /// header opened.
    /// </summary>
    protected internal override void WriteFooter() {
      bool skip = !(c > ResponseWriter.E);
      if (!skip) {
        app.fV("]}");
      } else {
        app.fV("\r\n]");
        app.fV("\r\n}");
        app.fV("\r\n}");
      }
    }
    /// <summary>
    /// Counts listed records so commas go only between items.
    /// </summary>
    private int entryCount = 0;
  }
}

/*
 * Performs one bearer-authenticated HTTP request and streams its JSON body into rows. body() feeds
 * bytes through a UTF-8 decoder into character(), which passes the text to a JsonRowDecoder, and
 * the decoder calls onRow for each repeat element. onRow applies the limit and marks the last row
 * of a page with rows@next. If no rows were decoded, Execute parses the captured body text again
 * to read nextPageToken and sets the flag that HasNextPage returns.
 */
using System;
using EvdeFen.Sql;

namespace GoogleCalendarProvider {
  internal class PagedRequestExecutor : Document, IRowCallback, AuthScheme, IRequestCallback, ICharacterSink {
    private CharsetDecoder _OutputStream;
    /// <summary>
    /// Set true only when a response decoded no rows through onRow; onRow sets it back to false.
    /// </summary>
    private bool _ResponseCompleted;
    public void Execute(HttpClientHelper requestProtocol) {
      _OutputStream = new CharsetDecoder("UTF8", this);
      String sAccessToken = requestProtocol.getValue("oauthaccesstoken");
      if (ConnectionStringUtil.isNullOrEmpty(sAccessToken)) {
        throw ProviderErrors.CreateException("500",
          "You must provide the OAuth access token. Refer to the help documentation to obtain the access token.");
      }
      // -1 means no limit. resultssofar counts rows already returned on earlier pages, so the
      // limit spans pages.
      nLimit = ConnectionStringUtil.isNullOrEmpty(requestProtocol.getValue("limit")) ? -1 :
        ConnectionStringUtil.toInt(requestProtocol.getValue("limit"));
      nResultsSoFar = ConnectionStringUtil.isNullOrEmpty(requestProtocol.getValue("resultssofar")) ? 0 :
        ConnectionStringUtil.toInt(requestProtocol.getValue("resultssofar"));
      RequestConfig config = new RequestConfig(requestProtocol.getUri());
      config.SetAuthType("Bearer " + sAccessToken);
      config.SetContentType("application/json");
      // A verbosity below 3 sets the transfer data limit to 10000.
      if (ConnectionStringUtil.toInt(requestProtocol.getValue("verbosity"), 0) < 3) {
        config.SetTransferDataLimitValue(10000);
      }
      _http = new HttpTransfer(config);
      _http.setContents(requestProtocol.getValue("postdata"));
      _http.setCallback(this);
      _ExtraDecode = new JsonRowDecoder(requestProtocol);
      _ExtraDecode.setRowCallback(this);
      _ExtraDecode.setExtraXml(true);
      _ExtraDecode.setValueSeparator("|");
      _ExtraDecode.setMode(JsonRowDecoder.DefaultMode);
      this.setUpDecodeColumns(requestProtocol);
      // The connection is closed even when the request throws. A 404 whose captured body contains
      // "Not Found" becomes a NotFoundException, and any other KeywordException is rethrown.
      try {
        try {
          _http.executeRequest(requestProtocol.getValue("requesttype"));
        } catch (KeywordException ex) {
          if (this.is404NotFound()) {
            throw new NotFoundException("A row with that key was not found");
          }
          throw ex;
        }
      } finally {
        _http.close();
      }
      // Exceptions caught inside body() are stored and thrown here, after the connection is
      // closed.
      if (_DownloadException != null) {
        throw _DownloadException;
      }
      _ExtraDecode.finish();
      // When streaming produced no rows, the captured body text is decoded again at /json without
      // a row callback, so nextpagetoken can be read from the first decoded element.
      if (_ExtraDecode.getRowCount() == 0) {
        _ResponseCompleted = true;
        _ExtraDecode.setRowCallback(null);
        _ExtraDecode.decodeText(this._Output.getText(), "/json");
        if (_ExtraDecode.getDecodedRows().size() > 0) {
          HttpHeaderSet xmlElement = _ExtraDecode.getDecodedRows().get(0);
          sToken = xmlElement.getValue("nextpagetoken");
        }
      }
      else {
        _ResponseCompleted = false;
      }
    }
    private void setUpDecodeColumns(HttpClientHelper requestProtocol) {
      ObjectDictionary oExtraXML = new ObjectDictionary();
      ObjectDictionary oAggregates = new ObjectDictionary();
      int i;
      for(i=0; i<requestProtocol.getValueCount("aggregatexpaths"); i++) {
          oAggregates.put(requestProtocol.getValue("aggregatexpaths", i), requestProtocol.getValue("aggregatenames", i));
      }
      _ExtraDecode.setColumns(oAggregates);
      _ExtraDecode.setStripNullNamespaces(true);
      SimpleList<String> lstRepeatElements = new SimpleList<String>();
      for(i=0; i<requestProtocol.getValueCount("repeatElementXPath"); i++) {
          lstRepeatElements.Add(requestProtocol.getValue("repeatElementXPath", i));
      }
      // nextPageToken is exposed on each row as the _nextPageToken_ column, which onRow uses to
      // build the rows@next marker.
      oExtraXML.put("/json/nextPageToken", "_nextPageToken_");
      _ExtraDecode.setXPaths(oExtraXML, lstRepeatElements, true);
    }
    private bool is404NotFound() {
      String sContents = this._Output.getText();
      if ((_http.getStatusCode() == 404) && (sContents != null) && (sContents.Contains("Not Found"))) {
        return true;
      }
      return false;
    }
    public String GetRootElement() {
      return "";
    }
    /// <summary>
    /// nCount is read from the decoder on the first row. A row is passed on only within the limit:
    /// with limit 10 and resultsSoFar 4, rows 1 to 6 pass. On the response's last row, unless that
    /// row exactly reaches the limit, "total|token" is added, for example "6|abc" for a first page
    /// of 6 rows.
    /// </summary>
    public void onRow(HttpClientHelper context) {
      nRecordsForLimit++;
      HttpHeaderSet row = context.getTableRow();
      if (nCount == 0) {
        nCount = _ExtraDecode.getRowCount();
      }
      if (nLimit == -1 || nLimit >= nRecordsForLimit + nResultsSoFar) {
        if (nRecordsForLimit == nCount && nLimit != nRecordsForLimit + nResultsSoFar) {
          String sNextPageToken = row.getValue("_nextPageToken_");
          if (!ConnectionStringUtil.isNullOrEmpty(sNextPageToken)) {
            context.addColumn("rows@next", (nRecordsForLimit + nResultsSoFar) + "|" + sNextPageToken);
          }
        }
        _ResponseCompleted = false;
        context.next();
      }
    }
    public String GetNextPageToken() {
      return sToken;
    }
    public void onRows(SimpleList<HttpHeaderSet> rows) {
    }
    public void response(int status, string url) {
    }
    public void response(string name, int length, string type) {
    }
    public void eol(int number, string str) {
    }
    public void eol(int i) {
    }
    public void redirect(int code, string location) {
    }
    /// <summary>
    /// The response content type is handed to the decoder through setMimeType.
    /// </summary>
    public void header(string name, string data) {
      if (name.ToLower().Equals("content-type")) {
        _ExtraDecode.setMimeType(data);
      }
    }
    public void header(int number, string name, string val) {
    }
    public void status(string key, bool[] valid) {
    }
    public void success(string mime, string url, string path, string fileName, string charset, bool exists) {
    }
    public void success(byte[] buffer, string mime, string url, string path, bool[] success) {
    }
    public void reset(string url) {
    }
    public void index(int i) {
    }
    public void entry(string name, int number, string data) {
    }
    /// <summary>
    /// Only code 1 chunks are handled. Each chunk is streamed to the decoder, and while fewer than
    /// 1024 characters are captured, it is also kept for the 404 check and the page-token fallback.
    /// </summary>
    public void body(int code, long length, int bufferSize, byte[] buffer) {
      if (code == 1) {
        try {
          if (this._Output.length() < 1024) {
            this._Output.append(buffer);
          }
          this._OutputStream.write(buffer, 0, buffer.Length);
        } catch (Exception e) {
          _DownloadException = e;
        }
      }
    }
    public bool HasNextPage() {
      return this._ResponseCompleted;
    }
    public void character(char[] buffer, int start, int end) {
      _ExtraDecode.data(new String(buffer, start, end));
    }
    private JsonRowDecoder _ExtraDecode = null;
    private Exception _DownloadException = null;
    private int nLimit = -1;
    private int nCount = 0;
    private int nRecordsForLimit = 0;
    private int nResultsSoFar = 0;
    private OptionSet _Output = new OptionSet();
    private String sToken = "";
    private HttpTransfer _http = null;
  }
}

/*
 * Reads a block of cells from a worksheet. Execute turns the inputs into a row window
 * (minrow/maxrow), an A1-style range or, when neither is given, a whole-sheet query. It then
 * resolves the worksheet's cells feed URL and appends the matching query string. Response bytes
 * reach OnDataReceived, which buffers them and passes the decodable part to the FeedClient.
 * ProcessCellEntry turns a cell entry into an R{row}C{col} key and a value for CellRegistry,
 * widening LastRow and LastColumn when HasRowFilter is set. After the request, Execute walks the
 * grid row by row and adds one output per column, named by column letters.
 */
using System;
namespace GoogleSheets {
  internal class RangeOperation : GoogleSheetsBase, IApiMethod, IEntryListener, IResponseHandler, ICallbackHandler {

    // global fields used throughout
    protected internal ObjectMap CellRegistry = new ObjectMap();
    /// <summary>
    /// Set from the showformula input in Execute and read by ProcessCellEntry to choose between a
    /// cell's input value and its displayed content.
    /// </summary>
    protected internal bool ShowFormula = false;
    /// <summary>
    /// When true, ProcessCellEntry raises LastRow and LastColumn to the largest row and column it
    /// sees, so the output grid covers every cell received; it is set for whole-sheet and row
    /// queries.
    /// </summary>
    protected internal bool HasRowFilter = false;
    /// <summary>
    /// Inclusive upper bounds of the output grid; -1 means not yet known, and while LastRow is -1
    /// the output loops in Execute add nothing.
    /// </summary>
    protected internal int LastRow = -1;
    protected internal int LastColumn = -1; 

    /// <summary>
    /// responseBuffer and atomWriter are created by Execute just before the request; lastBatchError
    /// carries a failure out of OnDataReceived back to Execute.
    /// </summary>
    private Utf8ByteBuffer responseBuffer = null; 
    private FeedClient atomWriter = null;
    private ApiException lastBatchError = null;

    // execute the Get Range operation
    public void Execute(IRequestContext xml) {
      // setup
      
      if (ErrorContext.s()) ErrorContext.OU(xml, null);
      agt = xml;
      string connName = ((GoogleServiceBase)this).GetAuthToken(xml, GoogleSheetsBase.ServiceName);

      // get op specific inputs
      string range       = xml.GetInput("range");
      string minRow      = xml.GetInput("minrow");
      string maxRow      = xml.GetInput("maxrow");
      int firstRow       = 1;
      int firstCell       = 1;
      bool rowCellFlag    = false;
      ShowFormula     = ErrorContext.ToBool(xml.GetInput("showformula"), false);

      // Row inputs take precedence: when either minrow or maxrow is given, range plays no part in
      // the query. A missing minrow falls back to 1, and a missing maxrow leaves LastRow at -1 for
      // the received cells to set.
      if (!ErrorContext.fY(maxRow) || !ErrorContext.fY(minRow)) {
        // do a row query
        rowCellFlag = true;
        firstRow = ErrorContext.ToInt(minRow, 1);
        LastRow = ErrorContext.ToInt(maxRow, -1);
      } else {
        if (!ErrorContext.fY(range)) {
          // range was specified
          if (range.IndexOf(':') > -1) {
            // they are specifying the ends
            string[] colSpan = range.Split(':');
            char[] colSpan1 = colSpan[0].ToUpper().ToCharArray();
            char[] colSpan2 = colSpan[1].ToUpper().ToCharArray();

            // Both ends are validated before any parsing, so a malformed end throws
            // GetRangeException before ParseRowNumber or ColumnLettersToIndex run.
            ValidateRange(colSpan1);
            ValidateRange(colSpan2);

            firstRow = ParseRowNumber(colSpan1);
            firstCell = ColumnLettersToIndex(colSpan1);
            LastRow = ParseRowNumber(colSpan2);
            LastColumn = ColumnLettersToIndex(colSpan2);
          } else {
            // there's only a single cell specified
            ValidateRange(range.ToCharArray());

            firstRow = ParseRowNumber(range.ToCharArray());
            firstCell = ColumnLettersToIndex(range.ToCharArray());
            LastRow = firstRow;
            LastColumn = firstCell;
          }
        } else {
          // range empty - do an All Cells Query
          HasRowFilter = true;
        }
            
      }

      string Out = "";
      string id = xml.GetInput("id");
      string name = xml.GetInput("name");
      string sheetName = xml.GetInput("sheetname");
      string cellsFeed = xml.GetInput("cellsfeed");
      string feedLink = xml.GetInput("feedlink");

      // first step of command logic: determine the cell range we need to get
      // 1. Cells feed URL
      //  Output = cellsfeed url
      bool isCellsFeedSpecified = !ErrorContext.fY(cellsFeed);
      // The cells feed URL is resolved in priority order: a cellsfeed input, then a worksheet id,
      // then a lookup by sheet and spreadsheet.
      if (isCellsFeedSpecified) {
        Out = cellsFeed;
      } else {
        // 2. Worksheet ID
        //  Output = cellsfeed url from the id
        bool isWorkSheetIdSpecified = !ErrorContext.fY(id);
        if (isWorkSheetIdSpecified) {
          // A worksheet id ending in .../worksheets/k/w becomes .../cells/k/w/private/full.
          Out = id.Replace("/worksheets/", "/cells/") + "/private/full";
        } else {
          // 3. Spreadsheet Name & SheetName OR SheetName & Feedlink
          //  Output = cellsfeed url from id obtained from the name and sheetname
          bool isCellGetWhole = ErrorContext.fY(sheetName) || (ErrorContext.fY(name) && ErrorContext.fY(feedLink));
          // Throws unless sheetname is given together with name or feedlink.
          if (isCellGetWhole) {
            throw ApiErrorFactory.Create("GetRangeException", "You must specify (a) Id, (b) sheetname and name,  or (c) sheetname and feedlink.");
          } else {
            Out = LoadWorksheetInfo(xml, connName);
            bool isGetSheetFeedLinkFailed = ErrorContext.fY(Out);
            if (isGetSheetFeedLinkFailed)
              throw ApiErrorFactory.Create("GetRangeException", "The specified spreadsheet or worksheet cannot be found.");
          }
        }
      }

      if (rowCellFlag) {
        // Caps maxrow at the sheet's RowCount; for example, maxrow 500 with RowCount 100 sends
        // max-row=100 and sets LastRow to 100.
        if (!ErrorContext.fY(RowCount) && ErrorContext.ToInt(maxRow, 0) > ErrorContext.ToInt(RowCount, 0)) {
          maxRow = RowCount;
          LastRow = ErrorContext.ToInt(maxRow, -1);
        }

        bool isMinRowSpecified  = !ErrorContext.fY(minRow);
        bool isMaxRowSpecified  = !ErrorContext.fY(maxRow);
        // Builds '?min-row=2&max-row=10', '?min-row=2' or '?max-row=10', depending on which bounds
        // remain.
        if (isMinRowSpecified && isMaxRowSpecified) {
          Out = Out + "?min-row=" + minRow + "&max-row=" + maxRow;
        } else {
          if (isMinRowSpecified) {
            Out = Out + "?min-row=" + minRow;
          } else {
            Out = Out + "?max-row=" + maxRow;
          }
        }
        // Set here as well because no input gives LastColumn a value in row mode; received cells
        // must set it, and LastRow too when maxrow is absent.
        HasRowFilter = true;
      } else {
        if (!ErrorContext.fY(range)) {
          // For a whole-sheet query no query string is added.
          Out = Out + "?range=" + ErrorContext.UrlEncode(range);
        }
      }

      // initialize the ATOM writer
      atomWriter = new FeedClient(xml);
      atomWriter.n(this); // our own implementation for feeds
      atomWriter.h((ObjectMap)null, "/feed/entry/", true);
      atomWriter.K(true);

      // OnDataReceived writes into responseBuffer and atomWriter, so both exist before the request
      // that passes this object as its handler.
      responseBuffer = new Utf8ByteBuffer();
      string xmlResponse = null;

      // perform the query
      try {
        xmlResponse = SendRequestWithProgress(GoogleServiceBase.GetAction, null, connName, Out, "3.0", this);
      } catch (ApiException ex) {
        // The request failure is rethrown wrapped in ParameterMissingException, carrying the
        // response text when there is one and otherwise the original exception.
        if (!ErrorContext.fY(xmlResponse))
        {
          throw new ParameterMissingException(xmlResponse);
        }
        throw new ParameterMissingException(ex);
      }

      // OnDataReceived stores errors instead of throwing them; rethrowing here surfaces the most
      // recent one once the request has returned.
      if (lastBatchError != null) throw lastBatchError;
      atomWriter.t();

      // iterate through our stored cells to return the values
      int i, j;
      // Bounds are inclusive, and a cell with no stored value yields an empty string, so every
      // column in the window produces an output. For firstRow 2, LastRow 3, firstCell 2 and
      // LastColumn 3, the keys read are R2C2, R2C3, R3C2 and R3C3.
      for (i = firstRow; i <= LastRow; i++) {
        for (j = firstCell; j <= LastColumn; j++) {
          string colName = "R" + i + "C" + j;
          object cellValue = CellRegistry.O(colName);
          // ColumnIndexToLetters receives j - 1, one less than the 1-based column number used in
          // the key.
          xml.AddOutput(ColumnIndexToLetters(j - 1), (cellValue == null) ? "" : cellValue.ToString());
        }
        xml.Log("row: " + i, null);
      }
    }

    public void OnFeedReceived(ExpressionList<Item> openTag) {

    }

    /// <summary>
    /// Takes the request context's current output item as one cell entry and reads its row and
    /// column from the gs:cell attributes.
    /// </summary>
    public void ProcessCellEntry(IRequestContext xml) {
      
        Item xmlTag = xml.GetOutputItem();
        string rowNum = xmlTag.GetEntry("gs:cell@row");
        string colNum = xmlTag.GetEntry("gs:cell@col");
      
        if (HasRowFilter) {
          // needs to be set if we're doing a sheet query
          int nRowNum = ErrorContext.PM(rowNum);
          int nColNum = ErrorContext.PM(colNum);
          LastRow = (nRowNum > LastRow) ? nRowNum : LastRow;
          LastColumn = (nColNum > LastColumn) ? nColNum : LastColumn;
        }

        // The key must follow the same format Execute reads back, e.g. row 4, column 2 gives R4C2.
        string cellName = "R" + rowNum + "C" + colNum;
        string cellValue = "";
        
        // With showformula on and an inputValue that passes the fY test, the input value is
        // stored. With showformula off, the gs:cell content is stored. With showformula on and no
        // such inputValue, the stored value stays empty.
        if (!ErrorContext.fY(xmlTag.GetEntry("gs:cell@inputValue")) && ShowFormula) {
          // note: check the showFormula - because if this is false
          // we want it to fall through to the numeric or text cell value
          cellValue = xmlTag.GetEntry("gs:cell@inputValue");
        } else {
          // not a formula or was a formula but they didn't want the formula back
          if (!ShowFormula) 
            cellValue = xmlTag.GetEntry("gs:cell");
        }
        CellRegistry.p((object)cellName, (object)cellValue);

        xmlTag.Remove("*");
    }

    /// <summary>
    /// Accepts letters followed by digits: letters are allowed until the first digit, and only
    /// digits after it. 'AB12' passes, while 'A1B' throws at B. A string of only letters, only
    /// digits, or no characters passes.
    /// </summary>
    private void ValidateRange(char[] range) {
      bool validateLetter = true;

      int count = 0;
      while (count < range.Length) {
        char c = range[count];

        if (validateLetter) {
          if (char.IsDigit(c)) 
            validateLetter = false;
          else {
            if (!char.IsLetter(c)) {
              throw ApiErrorFactory.Create("GetRangeException", "The range format was invalid. Use the format A1:C4 to specify a range.");
            }
          }
        } else {
          if (!char.IsDigit(c)) {
            throw ApiErrorFactory.Create("GetRangeException", "The range format was invalid. Use the format A1:C4 to specify a range.");
          }
        }

        count++;
      }
    }

    // noop method to enable interface
    public void OnMessage(string string_0, int int_0, string string_1) { }

    public void OnCode(int int_0) { }
    
    public void OnIndexedMessage(int int_0, string string_0) { }

    public void OnFinish(int int_0) { }

    public void OnNamedCount(string string_0, int int_0, string string_1) { }
    
    public void OnIndexedPair(int int_0, string string_0, string string_1) { }

    public void AddError(int int_0, string string_0) { }

    // noop method to enable interface
    public void OnDetail(string string_0, string string_1) { }

    public void OnCodeMessage(int int_0, string string_0) { }

    // noop method to enable interface
    public void OnFlagsList(string string_0, bool[] bool_0) { }

    public void ValidateCertificate(byte[] bytes, string openTag, string localName, string attrs, bool[] queued) { }

    /// <summary>
    /// Only code 1 carries feed bytes. The buffer holds back an incomplete trailing character so
    /// that a multibyte character split across chunks is not decoded half at a time.
    /// </summary>
    public void OnDataReceived(int int_0, long long_0, int int_1, byte[] byte_0) {
      if (int_0 == 1) {
        try {
          responseBuffer.AppendBytes(byte_0);
          atomWriter.B(responseBuffer.TrimIncompleteCharacter());
        } catch (ApiException ex) {
          // Storing the error keeps it out of the transfer callback. A later failure overwrites an
          // earlier one, so only the latest is kept.
          lastBatchError = ex;
        }
      }
    }

    public void AddStatus(string string_0) { }

    public void OnRecordFields(string string_0, string string_1, string string_2, string string_3, string string_4, bool bool_0) { }
    

    // NOTE: key = "sheetrange"
    public static string OperationName = "sheetrange";


    /// <summary>
    /// Lists name, sheetname, id, cellsfeed, range, minrow, maxrow and showformula as inputs, and a
    /// wildcard output for the column-named cell values.
    /// </summary>
    public string Describe()
    {
      TextBuilder xmlOutput = new TextBuilder();
      xmlOutput.Append("<mirorel:info desc='Get a specified range of cells from a Google worksheet.'>");
      xmlOutput.Append(GoogleServiceBase.NamespaceDeclarationXml);
      xmlOutput.Append(GoogleServiceBase.AuthTokenInputXml);
      xmlOutput.Append(GoogleServiceBase.EmailInputXml);
      xmlOutput.Append(GoogleServiceBase.PasswordInputXml);
      xmlOutput.Append(GoogleServiceBase.ProxyAndFirewallInputXml);
      xmlOutput.Append("<input name=name        desc='The spreadsheet name.' />");
      xmlOutput.Append("<input name=sheetname   desc='The worksheet name.' default='sheet1' />");
      xmlOutput.Append("<input name=id          desc='The ID of this worksheet. This can be obtained from the googleSheetListWorksheets operation. If you know the ID, enter it to avoid the extra requests to the server. If left empty, the spreadsheet and worksheet names are required.' />");
      xmlOutput.Append("<input name=cellsfeed   desc='The cells feed of the worksheet. This can be obtained from the googleSheetListWorksheets operation. If you know the cellsfeed, enter it to avoid the extra requests to the server. If left empty, the &apos;name&apos; and &apos;sheetname&apos; or id are required.'/>");
      xmlOutput.Append("<input name=range       desc='The cell range you want to get (i.e. &apos;A1:C4&apos;, &apos;A1&apos). If the range is not specified, all cells will be returned.' />");
      xmlOutput.Append("<input name=minrow      desc='Specifies a minumum row number to return.'/>");
      xmlOutput.Append("<input name=maxrow      desc='Specifies a maximum row number to return.'/>");
      xmlOutput.Append("<input name=showformula desc='Whether to return the formula in a cell, or the cell's value.' ");
      xmlOutput.Append(GoogleServiceBase.ShareAuthTokenInputXml);
      xmlOutput.Append("<output name=*          desc='Values of the cells within the specified range. Names of the output parameters will be the columns (i.e. a,b,c...aa,ab,ab...).' />");
      xmlOutput.Append("</mirorel:info>");

      string returnStr = xmlOutput.ToString();
      return returnStr;
    }
  }
}

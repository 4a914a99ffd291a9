/*
 * Applies formatting to a cell range with a Sheets API batchUpdate repeatCell request. Execute
 * requires a spreadsheet id and a range, turns the A1 range into the zero-based start and
 * exclusive end indexes the request uses, and adds the optional background color, font size, font
 * family and bold values. It also sets a fields mask that names only what was sent. The context is
 * kept in a field so OnResponse can replace the output with Success set to true, and
 * ToColorFraction converts each 0 to 255 color part to the 0 to 1 scale with at most two decimals.
 */
using System;

namespace GoogleSheets {
   ///
   /// Summary description for FormatRangeAction.
   /// 
   internal class FormatRangeAction:IApiMethod, IDescribed	{
      private IRequestContext olEContext;
								
      public string GetDescription() {	 string W=null;
	return W;
	}

		 public void Execute(IRequestContext olEContext) 	{ //main 
            this.olEContext = olEContext;
            Item ojDCxt = olEContext.NewItem();

            ErrorContext.az(olEContext.GetInputItem(), ojDCxt, false);

            string sSpreadsheetid = olEContext.GetInput("spreadsheetid"); 
            if (ErrorContext.fY(sSpreadsheetid)) {
                throw new ApiException("500", "[{0}] parameter is required to perform this operation.", "SpreadsheetId");
            }
            string sSheetid = olEContext.GetInput("Sheetid");
            // A negative value, or text for which ToInt returns its -1 fallback, is rejected; 0
            // and any positive id pass.
            if (!ErrorContext.fY(sSheetid) && (ErrorContext.ToInt(sSheetid, -1) < 0)) {
                throw new ApiException("500", "[{0}] parameter must be an integer greater than 0", "SheetId");
            }
            string sRange = olEContext.GetInput("Range");
            if (ErrorContext.fY(sRange)) {
                throw new ApiException("500", "[{0}] parameter is required to perform this operation.", "Range");
            }

            // Start values drop by 1 to become 0-based; end values stay as they are and act as
            // exclusive bounds. For B2:D5, rows become 1 and 5 and columns 1 and 4, covering rows
            // 2 to 5 and columns B to D. A single cell such as C4 leaves both end values at 0.
            A1Range bcR = new A1Range(sRange);
            string sStartRow = ErrorContext.fP(bcR.GetStartRowIndex() - 1);
            string sEndRow = ErrorContext.fP(bcR.GetEndRowIndex());
            string sStartCol = ErrorContext.fP(bcR.GetStartColumnIndex() - 1);
            string sEndCol = ErrorContext.fP(bcR.GetEndColumnIndex());
            string scolor = olEContext.GetInput("BackgroundColor");
            string backgroundBlue = "", backgroundGreen = "", backgroundRed = "";
            // The first three items taken from BackgroundColor with StringHelper.m and a comma are
            // read as red, green and blue on the 0 to 255 scale, each converted on its own.
            if (!ErrorContext.fY(scolor)) {
                backgroundRed = ToColorFraction(StringHelper.m(scolor, ",")[0]);
                backgroundGreen =  ToColorFraction(StringHelper.m(scolor, ",")[1]);
                backgroundBlue = ToColorFraction(StringHelper.m(scolor, ",")[2]);                
            }
            string sBold = olEContext.GetInput("Bold");
            string sFontSize = olEContext.GetInput("FontSize");
            string sFontFamily = olEContext.GetInput("FontFamily");
            BatchBuilder json = new BatchBuilder();
            json.h("/JSON/requests[0]/repeatCell/range/sheetId", sSheetid, CategoryCatalog<CategoryKind>.akf);
            json.h("/JSON/requests[0]/repeatCell/range/startRowIndex", sStartRow, CategoryCatalog<CategoryKind>.akf);
            json.h("/JSON/requests[0]/repeatCell/range/endRowIndex", sEndRow, CategoryCatalog<CategoryKind>.akf);
            json.h("/JSON/requests[0]/repeatCell/range/startColumnIndex", sStartCol, CategoryCatalog<CategoryKind>.akf);
            json.h("/JSON/requests[0]/repeatCell/range/endColumnIndex", sEndCol, CategoryCatalog<CategoryKind>.akf);
            if (!ErrorContext.fY(scolor)) {
                json.h("/JSON/requests[0]/repeatCell/cell/userEnteredFormat/backgroundColor/red", backgroundRed, CategoryCatalog<CategoryKind>.akf);
                json.h("/JSON/requests[0]/repeatCell/cell/userEnteredFormat/backgroundColor/green", backgroundGreen, CategoryCatalog<CategoryKind>.akf);
                json.h("/JSON/requests[0]/repeatCell/cell/userEnteredFormat/backgroundColor/blue", backgroundBlue, CategoryCatalog<CategoryKind>.akf);
            }
            if (!ErrorContext.fY(sFontSize)) {
                json.h("/JSON/requests[0]/repeatCell/cell/userEnteredFormat/textFormat/fontSize", sFontSize, CategoryCatalog<CategoryKind>.akf);
            }
            if (!ErrorContext.fY(sFontFamily)) {
                json.h("/JSON/requests[0]/repeatCell/cell/userEnteredFormat/textFormat/fontFamily", sFontFamily, CategoryCatalog<CategoryKind>.G);
            }
            if (!ErrorContext.fY(sBold)) {
                json.h("/JSON/requests[0]/repeatCell/cell/userEnteredFormat/textFormat/bold", sBold, CategoryCatalog<CategoryKind>.y);
            }
            // The mask covers only the parts sent in this request, so other existing formatting is
            // kept; when none is sent, backgroundColor and textFormat are reset.
            string fields = "";
            if (!ErrorContext.fY(scolor)) {
                fields += "userEnteredFormat.backgroundColor,";
            }
            if (!ErrorContext.fY(sFontSize)) {
                fields += "userEnteredFormat.textFormat.fontSize,";
            }
            if (!ErrorContext.fY(sFontFamily)) {
                fields += "userEnteredFormat.textFormat.fontFamily,";
            }
            if (!ErrorContext.fY(sBold)) {
                fields += "userEnteredFormat.textFormat.bold,";
            }
            // Each part keeps its trailing comma until the last one is trimmed: with only FontSize
            // and Bold given, the mask becomes
            // userEnteredFormat.textFormat.fontSize,userEnteredFormat.textFormat.bold.
            fields = (fields.Length == 0) ? "userEnteredFormat(backgroundColor,textFormat)" : fields.TrimEnd(',');

            json.h("/JSON/requests[0]/repeatCell/fields", fields, CategoryCatalog<CategoryKind>.G);

            // Posts to the spreadsheet's batchUpdate endpoint.
            string tempEl = ErrorContext.KM("https://sheets.googleapis.com/v4/spreadsheets/{0}:batchUpdate", sSpreadsheetid);
            ojDCxt.AddEntry("url", tempEl);
            ojDCxt.AddEntry("requesttype", "POST");
            ojDCxt.AddEntry("postdata", json.ToString());

            olEContext.RunWithListener(new ResultStep(), ojDCxt, this);
         }
      

      public void OnResponse(Item oDResultOfFirstNode) {
            this.olEContext.GetOutputItem().Remove("*");
            this.olEContext.AddOutput("Success", "true");
            this.olEContext.PushOutput();
         }

        /// <summary>
        /// double.Parse throws a FormatException for text it cannot read as a number. 128 gives 128
        /// / 255 = 0.50196..., and text such as 0.50196 is cut to 0.50; digits are truncated, not
        /// rounded, so 0.509 also gives 0.50. Text without a dot is returned whole.
        /// </summary>
        public string ToColorFraction(string rgbValue) {
            double newColor = double.Parse(rgbValue);
            double convertedValue = (newColor / 255);
            string preStr = ErrorContext.fa(convertedValue);
            if (preStr.Contains(".")) {
                // Takes the dot and up to two digits after it.
                preStr = StringHelper.m(preStr, 0, Math.Min(preStr.Length, preStr.IndexOf(".") + 3));
            }

            return preStr;
        }
        

   }
}

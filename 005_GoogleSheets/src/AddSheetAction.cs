/*
 * Sends a Sheets API batchUpdate request that adds one sheet, built from the caller's inputs.
 * Execute checks the inputs, writes an addSheet JSON body with BuildJsonPair, and runs it through
 * ResultStep with itself as listener. The context is saved in a field during Execute because
 * OnResponse has no context parameter and writes the output through it, so Execute has to run
 * before OnResponse. On response the output ends up holding Success set to true.
 */
using System;

namespace GoogleSheets {
   ///
   /// Summary description for AddSheetAction.
   /// 
   internal class AddSheetAction:IApiMethod, IDescribed	{
      /// <summary>
      /// Set in Execute and read by OnResponse.
      /// </summary>
      private IRequestContext OlEobj_caller;

		
      /// <summary>
      /// Returns null; no description text is supplied.
      /// </summary>
      public string GetDescription() {	 string W=null;
	return W;
	}

		 public void Execute(IRequestContext olEContext) 	{ //main 
         OlEobj_caller = olEContext;
		 Item ojDcxt = olEContext.NewItem();

         ErrorContext.az(olEContext.GetInputItem(), ojDcxt, false);

         string sTitle = olEContext.GetInput("title");
         // The three flags default to false and are turned into the literal text true or false, so
         // each flag always has a value to write.
         string sHideGridlines = ErrorContext.ToBool(olEContext.GetInput("hideGridlines"), false) ? "true" : "false";
         string sRDirection = ErrorContext.ToBool(olEContext.GetInput("rightToLeft"), false) ? "true" : "false";
         string sHidden = ErrorContext.ToBool(olEContext.GetInput("hidden"), false) ? "true" : "false";

         // Unlike the inputs below, the spreadsheet id is checked with no guard; it ends up in the
         // endpoint URL.
         string sSpreadsheetId = olEContext.GetInput("spreadsheetid"); 
         if (ErrorContext.fY(sSpreadsheetId)) {
            throw new ApiException("500", "[{0}] parameter is required to perform this operation.", "SpreadsheetId");
         }
         string sSheetId = olEContext.GetInput("Sheetid");
         // Each optional number is checked only when fY is false for it, with -1 as ToInt's
         // fallback so unreadable text fails too. Sheet id, row and column counts and both frozen
         // counts must be above 0; index alone accepts 0.
         if (!ErrorContext.fY(sSheetId) && ErrorContext.ToInt(sSheetId, -1) <= 0) {
            throw new ApiException("500", "[{0}] parameter must be an integer greater than 0", "SheetId");
         }
         string sIndex = olEContext.GetInput("index");
         if (!ErrorContext.fY(sIndex) && ErrorContext.ToInt(sIndex, -1) < 0) {
            throw new ApiException("500", "[{0}] parameter must be an integer greater than or equal to 0", "Index");
         }
         string sRowCount = olEContext.GetInput("rowCount");
         if (!ErrorContext.fY(sRowCount) && ErrorContext.ToInt(sRowCount, -1) <= 0) {
            throw new ApiException("500", "[{0}] parameter must be an integer greater than 0", "RowCount");
         }
         string sColumnCount = olEContext.GetInput("columnCount");
         if (!ErrorContext.fY(sColumnCount) && ErrorContext.ToInt(sColumnCount, -1) <= 0) {
            throw new ApiException("500", "[{0}] parameter must be an integer greater than 0", "ColumnCount");
         }
         string sFrozenRowCount = olEContext.GetInput("frozenRowCount");
         if (!ErrorContext.fY(sFrozenRowCount) && ErrorContext.ToInt(sFrozenRowCount, -1) <= 0) {
            throw new ApiException("500", "[{0}] parameter must be an integer greater than 0", "FrozenRowCount");
         }
         string sFrozenColumnCount = olEContext.GetInput("frozenColumnCount");
         if (!ErrorContext.fY(sFrozenColumnCount) && ErrorContext.ToInt(sFrozenColumnCount, -1) <= 0) {
            throw new ApiException("500", "[{0}] parameter must be an integer greater than 0", "FrozenColumnCount");
         }
         string sSheetType = olEContext.GetInput("sheetType");
         // Matching is done by StringHelper.EqualsIgnoreCase and the matched value is then written out as GRID or
         // OBJECT; any other text is rejected.
         if (!ErrorContext.fY(sSheetType)) {
            if (StringHelper.EqualsIgnoreCase(sSheetType, "GRID")) {
               sSheetType = "GRID";
            } else if (StringHelper.EqualsIgnoreCase(sSheetType, "OBJECT")) {
               sSheetType = "OBJECT";
            }
            else {
              throw new ApiException("500", "SheetType parameter value must be GRID or OBJECT");
            }
         }

         // The body is built by plain concatenation. Each BuildJsonPair result ends with a comma,
         // which lets the pairs follow one another and lets gridProperties come right after
         // hidden.
         TextBuilder sb = new TextBuilder();
         sb.Append("{\"requests\":[{\"addSheet\":{\"properties\":{");
         sb.Append(SheetsFormatter.BuildJsonPair("title", sTitle, true));
         sb.Append(SheetsFormatter.BuildJsonPair("sheetId", sSheetId, false));
         sb.Append(SheetsFormatter.BuildJsonPair("index", sIndex, false));
         sb.Append(SheetsFormatter.BuildJsonPair("sheetType", sSheetType, true));
         sb.Append(SheetsFormatter.BuildJsonPair("rightToLeft", sRDirection, true));
         sb.Append(SheetsFormatter.BuildJsonPair("hidden", sHidden, true));
         sb.Append("\"gridProperties\": {");
         sb.Append(SheetsFormatter.BuildJsonPair("rowCount", sRowCount, false));
         sb.Append(SheetsFormatter.BuildJsonPair("columnCount", sColumnCount, false));
         sb.Append(SheetsFormatter.BuildJsonPair("frozenRowCount", sFrozenRowCount, false));
         sb.Append(SheetsFormatter.BuildJsonPair("frozenColumnCount", sFrozenColumnCount, false));
         sb.Append(SheetsFormatter.BuildJsonPair("hideGridlines", sHideGridlines, false));
         sb.t(sb.K() - 1); //removes the extra comma
         sb.Append("}");
         // Closes properties, addSheet, the request, the requests array and the root object, in
         // that order.
         sb.Append("}}}]}");

         // Targets the spreadsheet's batchUpdate endpoint as a POST carrying the JSON body.
         string sEndpoint = ErrorContext.KM("https://sheets.googleapis.com/v4/spreadsheets/{0}:batchUpdate", sSpreadsheetId);
         ojDcxt.AddEntry("url", sEndpoint);
         ojDcxt.AddEntry("requesttype", "POST");
         ojDcxt.AddEntry("postdata", sb.ToString());
         ojDcxt.AddEntry("repeatelementxpath", "/json");

         // Passes itself as listener; OnResponse then writes the result.
         olEContext.RunWithListener(new ResultStep(), ojDcxt, this);
      }

      public void OnResponse(Item oDResultOfFirstNode) {
         // Removes entries matching "*" before adding Success true and pushing the output.
         OlEobj_caller.GetOutputItem().Remove("*");
         OlEobj_caller.AddOutput("Success", "true");
         OlEobj_caller.PushOutput();
      }
   }
}

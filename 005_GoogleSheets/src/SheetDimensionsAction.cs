/*
 * Sets a sheet's grid row and column counts through a batchUpdate updateSheetProperties request.
 * Execute reads the ids, the counts and Orientation, writes both counts into the request, and runs
 * it through ResultStep. Dispatch lets other code start the same action by building a request item
 * with the spreadsheet id, sheet id and both counts.
 */
namespace GoogleSheets {
   ///
   /// Summary description for SheetDimensionsAction.
   /// 
   internal class SheetDimensionsAction:IApiMethod	{

		
      public string GetDescription() {	 string W=null;
	return W;
	}

		 public void Execute(IRequestContext olEContext) 	{ //main 
            string sOrientation = olEContext.GetInput("Orientation");
            string sSpreadsheetId = olEContext.GetInput("SpreadSheetId");
            string sSheetId = olEContext.GetInput("SheetId");
            string sColumnCount = olEContext.GetInput("ColumnCount");
            string sRowCount = olEContext.GetInput("RowCount");

            BatchBuilder json = new BatchBuilder();
            json.p("/json/requests[0]/updateSheetProperties/properties/sheetId", sSheetId);
            // The mask names both counts, so each request updates them together.
            json.h("/json/requests[0]/updateSheetProperties/fields", "gridProperties.columnCount,gridProperties.rowCount", CategoryCatalog<CategoryKind>.G);
            // With ROWS, matched through EqualsIC, the counts go straight through; for any other
            // orientation they swap, so RowCount 10 and ColumnCount 3 give columnCount 10 and
            // rowCount 3.
            if (ErrorContext.EqualsIC(sOrientation, "ROWS")) {
                json.p("/json/requests[0]/updateSheetProperties/properties/gridProperties/columnCount", sColumnCount);
                json.p("/json/requests[0]/updateSheetProperties/properties/gridProperties/rowCount", sRowCount);
            } else {
                json.p("/json/requests[0]/updateSheetProperties/properties/gridProperties/columnCount", sRowCount);
                json.p("/json/requests[0]/updateSheetProperties/properties/gridProperties/rowCount", sColumnCount);
            }

            Item ojDCxt = olEContext.NewItem();
            ErrorContext.az(olEContext.GetInputItem(), ojDCxt, false);
            ojDCxt.AddEntry("url", "https://sheets.googleapis.com/v4/spreadsheets/" + sSpreadsheetId + ":batchUpdate");
            ojDCxt.AddEntry("postdata", json.ToString());
            ojDCxt.AddEntry("requesttype", "post");
            olEContext.Run(new ResultStep(), ojDCxt);
        }

        /// <summary>
        /// Passes ojDcxt and a new item to az, then adds the four entries and runs a new
        /// SheetDimensionsAction on it; no Orientation entry is added here.
        /// </summary>
        public static void Dispatch(IRequestContext ctx, Item ojDcxt, string spreadsheetID, string sheetId, string columnCount, string rowCount) {
            Item o = ctx.NewItem();
            ErrorContext.az(ojDcxt, o, false);
            o.AddEntry("SpreadSheetId", spreadsheetID);
            o.AddEntry("SheetId", sheetId);
            o.AddEntry("ColumnCount", columnCount);
            o.AddEntry("RowCount", rowCount);
            ctx.Run(new SheetDimensionsAction(), o);

        }

    }
}

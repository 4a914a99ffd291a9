/*
 * Copies one sheet into another spreadsheet through the Sheets API copyTo endpoint and reports the
 * new sheet id. The three ids are first passed to OV with their required-parameter messages; then
 * the request runs for rows with ResultStep and the sheetid of the first returned row is read. If
 * an id came back and a sheetname input was given, RenameSheetAction runs with the same request
 * item to give the copy that title. The outcome is written to a fresh indexed item and copied into
 * the output item before it is pushed.
 */
namespace GoogleSheets {
   ///
   /// Summary description for CopySheetAction.
   /// 
   internal class CopySheetAction:IApiMethod {

		private IRequestContext OlEobj_caller;
								
							
      public string GetDescription() {	 string W=null;
	return W;
	}

		 public void Execute(IRequestContext olEContext) 	{ //main 
            OlEobj_caller = olEContext;
			Item ojDcxt = olEContext.NewItem();

			ErrorContext.az(olEContext.GetInputItem(), ojDcxt, false);

            string sSpreadSheetId = olEContext.GetInput("SpreadsheetId");
            string sSheetId = olEContext.GetInput("SheetId");
            string destSpreadsheetId = olEContext.GetInput("DestinationSpreadsheetId");

            ErrorContext.OV(sSpreadSheetId, ErrorContext.Kw("[{0}] parameter is required to perform this operation.", "SpreadSheetId"));
            ErrorContext.OV(sSheetId, ErrorContext.Kw("[{0}] parameter is required to perform this operation.", "SheetId"));
            ErrorContext.OV(destSpreadsheetId, ErrorContext.Kw("[{0}] parameter is required to perform this operation.", "DestinationSpreadsheetId"));

            TextBuilder sb = new TextBuilder();
            // The body is a single JSON object whose destinationSpreadsheetId value is placed
            // between quotes as given.
            sb.Append("{\r\n\"destinationSpreadsheetId\": \"" + destSpreadsheetId + "\"\r\n}");


            // Both the source spreadsheet id and the sheet id go into the URL path.
            string sEndpoint = ErrorContext.KM("https://sheets.googleapis.com/v4/spreadsheets/{0}/sheets/{1}:copyTo", sSpreadSheetId, sSheetId);
            ojDcxt.AddEntry("url", sEndpoint);
            ojDcxt.AddEntry("requesttype", "post");
            ojDcxt.AddEntry("postdata", sb.ToString());
            ojDcxt.AddEntry("isstoredprocedure", "true");


            // Invoke the API 
            Item[] nodes = OlEobj_caller.RunForRows(new ResultStep(), ojDcxt);

            Item tempXojC = OlEobj_caller.NewItem();


            // Set the values to return
            tempXojC.SetIndexed(true);
            // Only the first returned row is read for the new sheet's id.
            string newSheetId = nodes[0].GetEntry("sheetid");
            if (!ErrorContext.fY(newSheetId)) {
                tempXojC.AddEntry("SheetId", newSheetId);

                // Check if a title was specified
                if (!ErrorContext.fY(olEContext.GetInput("sheetname"))) {
                    // The new id is added to the request item before it is handed to
                    // RenameSheetAction, which names a sheet by sheetid within
                    // DestinationSpreadsheetId.
                    ojDcxt.AddEntry("SheetId", newSheetId);
                    olEContext.RunForRows(new RenameSheetAction(), ojDcxt);
                }
                    // Success depends only on whether a sheet id came back; the rename's result is
                    // not checked.
                    tempXojC.AddEntry("Success", "true");
            } else
                tempXojC.AddEntry("Success", "false");

            ConnectionHelpers.CopyParameters(tempXojC, OlEobj_caller.GetOutputItem());

            OlEobj_caller.PushOutput();


         }
   }
}

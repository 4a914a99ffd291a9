/*
 * Deletes one sheet from a spreadsheet with a Sheets API batchUpdate request. Execute checks the
 * sheet id and then the spreadsheet id, builds a deleteSheet body and runs it through ResultStep
 * with itself as listener. The context is stored so that OnResponse can replace the output with
 * Success set to true, which makes Execute a precondition for OnResponse.
 */
namespace GoogleSheets {
   ///
   /// Summary description for DeleteSheetAction.
   /// 
   internal class DeleteSheetAction:IApiMethod, IDescribed	{
      private IRequestContext OlE_caller;
								
      public string GetDescription() {	 string W=null;
	return W;
	}

		 public void Execute(IRequestContext olEcontext) 	{ //main 
            OlE_caller = olEcontext;
			Item ojDcxt = olEcontext.NewItem();

			ErrorContext.az(olEcontext.GetInputItem(), ojDcxt, false);

            // The sheet id is checked first, so when both checks would fail the error names
            // SheetId.
            string sSheetId = olEcontext.GetInput("Sheetid");
            if (ErrorContext.fY(sSheetId)) {
               throw new ApiException("500", "[{0}] parameter is required to perform this operation.", "SheetId");
            }

            string sSpreadsheetid =  olEcontext.GetInput("spreadsheetid");       
            if (ErrorContext.fY(sSpreadsheetid)) {
               throw new ApiException("500", "[{0}] parameter is required to perform this operation.", "SpreadsheetId");
            }



             //ok - build the request 
            TextBuilder sb = new TextBuilder();
            sb.Append("{\"requests\": [{\"deleteSheet\": {");
            // The id is passed unquoted, so its text lands in the body as a JSON number.
            sb.Append(SheetsFormatter.BuildJsonPair("sheetId", sSheetId, false));
            sb.Append("}}]}");


            // Targets the spreadsheet's batchUpdate endpoint, sent as a POST.
            string sEndpoint = ErrorContext.KM("https://sheets.googleapis.com/v4/spreadsheets/{0}:batchUpdate", sSpreadsheetid);
            ojDcxt.AddEntry("url", sEndpoint);
            ojDcxt.AddEntry("requesttype", "POST");
            ojDcxt.AddEntry("postdata", sb.ToString());
            ojDcxt.AddEntry("isstoredprocedure", "true");

            olEcontext.RunWithListener(new ResultStep(), ojDcxt, this);

         }
      

      public void OnResponse(Item oDResultOfFirstNode) {
            OlE_caller.GetOutputItem().Remove("*");
            OlE_caller.AddOutput("Success", "true");
            OlE_caller.PushOutput();
         }
   }

}

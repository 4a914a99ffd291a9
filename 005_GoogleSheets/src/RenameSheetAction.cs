/*
 * Renames a sheet with an updateSheetProperties batchUpdate request whose fields mask names only
 * the title. The spreadsheet comes from the DestinationSpreadsheetId input, the sheet from sheetid
 * and the new title from sheetname, which suits a sheet that was just copied. The request runs
 * through ResultStep with Run, and no output is written here.
 */
namespace GoogleSheets {
	/// 
	/// Summary description for RenameSheetAction.
	/// 
	internal class RenameSheetAction : SheetsConnection, IApiMethod {
	private IRequestContext oEContext;
          public string GetDescription() {	 string W=null;
	return W;
	}
		public void Execute(IRequestContext context) 	{ //main 
			this.oEContext = context;
			Item request = context.NewItem();
			ErrorContext.az(context.GetInputItem(), request, false);

            // Url is the property from SheetsConnection; it is set here and then copied into the
            // request item.
            Url = "https://sheets.googleapis.com/v4/spreadsheets/" + context.GetInput("DestinationSpreadsheetId") + ":batchUpdate";

            BatchBuilder json = new BatchBuilder();
            // Asks the API not to send back the whole spreadsheet in its reply.
            json.h("/json/includeSpreadsheetInResponse", "false", CategoryCatalog<CategoryKind>.y);
            json.h("/json/requests[0]/updateSheetProperties/properties/title", context.GetInput("sheetname"), CategoryCatalog<CategoryKind>.G);
            json.h("/json/requests[0]/updateSheetProperties/properties/sheetId", context.GetInput("sheetid"), CategoryCatalog<CategoryKind>.G);
            json.h("/json/requests[0]/updateSheetProperties//fields", "title", CategoryCatalog<CategoryKind>.G);


            request.AddEntry("url", Url);
            request.AddEntry("requesttype", "post");
            request.AddEntry("postdata", json.ToString());

            oEContext.Run(new ResultStep(), request);

            
        }//main


	}

}

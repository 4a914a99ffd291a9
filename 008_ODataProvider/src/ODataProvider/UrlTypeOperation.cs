/*
 * Runs an OData command that builds an ODataService with the common settings and passes the url,
 * urltype and httpmethod variables to ExecuteRequest.
 */
using System;


namespace ODataProvider
{
    internal class UrlTypeOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.ExecuteRequest(args.GetVariable("url"), args.GetVariable("urltype"), args.GetVariable("httpmethod"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

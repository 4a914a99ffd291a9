/*
 * Runs an OData command that builds an ODataService with the common settings and passes the url
 * variable to InvokeOperation.
 */
using System;


namespace ODataProvider
{
    internal class UrlOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.InvokeOperation(args.GetVariable("url"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

/*
 * Runs an OData command that builds an ODataService, applies the common settings, then calls
 * ReadServiceDocument.
 */
using System;


namespace ODataProvider
{
    internal class ClearOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.ReadServiceDocument();
        }

        public String Describe()
		{
		return "";
		}

    }
}

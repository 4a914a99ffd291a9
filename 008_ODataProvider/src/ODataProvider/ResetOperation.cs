/*
 * Runs an OData command that builds an ODataService with the common settings, then calls
 * ExecuteBatch.
 */
using System;


namespace ODataProvider
{
    internal class ResetOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.ExecuteBatch();
        }

        public String Describe()
		{
		return "";
		}

    }
}

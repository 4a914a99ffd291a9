/*
 * Runs an OData command that builds an ODataService with the common settings, then calls
 * LoadMetadata(true).
 */
using System;


namespace ODataProvider
{
    internal class EnableOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.LoadMetadata(true);
        }

        public String Describe()
		{
		return "";
		}

    }
}

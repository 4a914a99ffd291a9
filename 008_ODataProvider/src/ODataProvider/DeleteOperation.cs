/*
 * Runs an OData command that builds an ODataService with the common settings and passes the
 * httpmethod variable to UpdateEntity.
 */
using System;


namespace ODataProvider
{
    internal class DeleteOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.UpdateEntity(args.GetVariable("httpmethod"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

/*
 * Runs an OData command that builds an ODataService with the common settings and passes sourceid
 * and destinationid to DeleteLink.
 */
using System;


namespace ODataProvider
{
    internal class RelateOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.DeleteLink(args.GetVariable("sourceid"), args.GetVariable("destinationid"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

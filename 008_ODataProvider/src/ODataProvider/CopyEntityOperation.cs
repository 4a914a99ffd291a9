/*
 * Runs an OData command that builds an ODataService with the common settings and passes sourceid,
 * destinationid and destinationentityset to AddLink.
 */
using System;


namespace ODataProvider
{
    internal class CopyEntityOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.AddLink(args.GetVariable("sourceid"), args.GetVariable("destinationid"), args.GetVariable("destinationentityset"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

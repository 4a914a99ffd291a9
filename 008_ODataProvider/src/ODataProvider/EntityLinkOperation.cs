/*
 * Runs an OData command that builds an ODataService with the common settings and passes sourceid
 * and destinationentityset to LoadLinks.
 */
using System;


namespace ODataProvider
{
    internal class EntityLinkOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.LoadLinks(args.GetVariable("sourceid"), args.GetVariable("destinationentityset"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

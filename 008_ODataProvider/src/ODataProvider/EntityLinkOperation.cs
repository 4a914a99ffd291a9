using System;


namespace ODataProvider
{
    internal class EntityLinkOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.LoadLinks(args.DL("sourceid"), args.DL("destinationentityset"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

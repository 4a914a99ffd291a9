using System;


namespace ODataProvider
{
    internal class CopyEntityOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.AddLink(args.DL("sourceid"), args.DL("destinationid"), args.DL("destinationentityset"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

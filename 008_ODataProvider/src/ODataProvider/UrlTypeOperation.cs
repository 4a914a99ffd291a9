using System;


namespace ODataProvider
{
    internal class UrlTypeOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.ExecuteRequest(args.DL("url"), args.DL("urltype"), args.DL(""));
        }

        public String Describe()
		{
		return "";
		}

    }
}

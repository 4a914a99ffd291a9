using System;


namespace ODataProvider
{
    internal class ItemOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.InsertEntity(args.GetVariable("httpmethod"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

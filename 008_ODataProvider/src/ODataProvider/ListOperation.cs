using System;


namespace ODataProvider
{
    internal class ListOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.DeleteEntity(args.GetVariable("httpmethod"));
        }

        public String Describe()
		{
		return "";
		}

    }
}

using System;


namespace ODataProvider
{
    internal class ListOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.DeleteEntity(args.GetVariable(""));
        }

        public String Describe()
		{
		return "";
		}

    }
}

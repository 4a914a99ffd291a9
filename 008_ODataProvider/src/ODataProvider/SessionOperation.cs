/*
 * Runs an OData command that loads metadata through a new ODataService; GetSession returns that
 * service's metadata, or null before Execute has created the service.
 */
using System;


namespace ODataProvider
{
    internal class SessionOperation : OperationBase, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            this.helper = new ODataService(args);
            this.ApplyCommonSettings(args);
            this.helper.LoadMetadata(true);
        }

        public QueryNode GetSession()
        {
            return (helper != null) ? helper.GetMetadata() : null;
        }

        public String Describe()
		{
		return "";
		}

    }
}

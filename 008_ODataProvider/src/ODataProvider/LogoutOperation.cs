using System;

namespace ODataProvider
{
    internal class LogoutOperation : JsonRequestSender, ConnectionCommandBase 
    {

        public void Execute(CommandArguments args)
        {
            string url = args.GetVariable("url");
            if (url != null)
            {
                if (!(url.EndsWith("/")))
                {
                    url += "/";
                }
            }
            url += "Logout";
            this.SendRequest(args, "", "POST", url, null, false, false);
        }

        public String GetResponseBody()
		{
		return "";
		}

    }
}

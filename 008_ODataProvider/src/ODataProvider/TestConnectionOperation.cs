/*
 * Tests a connection by sending one request through a ClearOperation, with this object as the
 * callback. ProcessTablesResponse must set tablesFound during that call, or the test throws. Run
 * calls Initialize before ExecuteTestRequest. The URL variant also sets an SSO cookie and points
 * the request at ServiceUrl plus "_api/".
 */
using EvdeFen.Sql;

namespace ODataProvider{
	internal class TestConnectionOperation : ODataRequestBuilder, ConnectionCommandBase, ScriptSource {
		protected internal bool tablesFound = false;

		public void Run(CommandArguments j)
		{
    Initialize(j);
    ExecuteTestRequest(j);
}

		public void ExecuteTestRequest(CommandArguments j)
		{
			bool flag = Connection.GetBoolProperty("AllowResourceUrl", false);
			RequestData.PutValue("allowresourceurl", string.Concat(flag));
			RequestData.PutValue("addHeadersToOutput", "true");
			// Asks for a CSRF token only when tokens are in use and none is stored yet.
			// ReadSessionHeaders later picks it up from the response.
			bool flag3 = UseCsrfToken && StringHelper.IsNullOrEmpty(Connection.GetConnectionProperty("_sapcsrftoken"));
			if (flag3)
			{
				RequestData.AddValue("header:name", "X-CSRF-Token");
				RequestData.AddValue("header:value", "Fetch");
			}
			j.CallWithCallback(new ClearOperation(), RequestData, this);
			// Checked after the call returns, so a response that never reaches
			// ProcessTablesResponse also fails here.
			bool flag4 = !tablesFound;
			if (flag4)
			{
				throw LocalizedMessages.CreateError("Test Connection", "Unrecognized response from the server.", new object[0]);
			}
		}

		public virtual void ProcessTablesResponse(BuilderState j)
		{
			// Once tablesFound is true, later responses pass even with a zero "href" index.
			bool flag = j.GetIndex("href") != 0 || tablesFound;
			if (flag)
			{
				tablesFound = true;
				ODataRequestBuilder.ReadSessionHeaders(UseCsrfToken, Connection, j);
				return;
			}
			throw LocalizedMessages.CreateError("Test Connection", "The server did not return any tables.", new object[0]);
		}

		public string GetDescriptor()
		{
			CamlStringBuilder crP = new CamlStringBuilder();
			crP.vQ("<mirorel:info                     desc='Test the connection to see if we can communicate with QuickBooks.'>");
			crP.vQ("<input name='*'               desc='All inputs are available.' />");
			crP.vQ("<output name='success'        desc='Whether the test was successful or not.' />");
			crP.vQ("</mirorel:info>");
			return crP.ToString();
		}
	}

	internal class TestConnectionWithUrlOperation : TestConnectionOperation, ConnectionCommandBase {
		/// <summary>
		/// Because new hides the base Run, a call through a TestConnectionOperation-typed reference
		/// runs the base version, without the cookie or url.
		/// </summary>
		public new void Run(CommandArguments j)
		{
			Initialize(j);
			SsoAuthenticator.ConfigureSsoCookie(Connection, j, RequestData);
			RequestData.PutValue("url", ServiceUrl + "_api/");
			ExecuteTestRequest(j);
		}

		public new string GetDescriptor()
		{
			return "";
		}
	}
}

/*
 * Probes a Microsoft Graph connection by putting an access token on the input and sending one JSON
 * request with that bearer token. Run finishes normally when the exchange completes, and any
 * exception from the send passes to the caller.
 */
namespace ceo190K
{
    using System;
    using EvdeFen;
    using System.Data.Common;
    using System.Windows.Forms;

    /// <summary>
    /// Tests the connection to Microsoft Graph.
    /// </summary>
    internal class GraphTestConnectionProcedure : ODataTestConnectionOperation, IOperation
    {
        /// <summary>
        /// Authenticates and sends a test request to Microsoft Graph.
        /// </summary>
        public void Run(OperationContext connectionProperties)
        {
            base.Initialize(connectionProperties);
            this.OperationODataVersion = "4.0";
            GraphHelpers.SetAccessToken(this.Input);

            String uri = GraphHelpers.GraphRoot(this.Connection) + "me";
            // Under application sign-in, the probe asks for at most one user from the users list
            // instead of reading "me".
            if (GraphSignIn.IsApplication(this.Connection))
            {
                uri = GraphHelpers.GraphRoot(this.Connection) + "users?$top=1";
            }

            // The settings are built from Input, which SetAccessToken has just filled, so the
            // oauthaccesstoken attribute read below is present.
            HttpRequestSettings r1 = new HttpRequestSettings(this.Input);
            HttpExchange pingD = new HttpExchange(r1);
            r1.SetAccept("application/json");
            r1.SetAuthorization("Bearer " + this.Input.GetAttribute("oauthaccesstoken"));
            r1.SetContentType("application/json");
            r1.SetUrl(uri);
            // The response text is discarded, so a probe succeeds only by not throwing. The
            // finally block releases the exchange even when the send fails.
            try
            {
                pingD.SendForText();
            }
            finally
            {
                pingD.Release();
            }
        }

        public String Describe()
        {
            String psXV = null;

            return psXV;
        }
    }
}

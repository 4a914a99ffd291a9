/*
 * Tests a connection by running the service-document operation with this object as the item sink;
 * Receive checks each response for href entries and sets a flag that K then requires.
 */
namespace ceo190K {
	internal class ODataTestConnectionOperation : ODataRequestBuilder, IOperation, IItemSink {
		public void Run(OperationContext context) {
			this.Initialize(context);
			K(context);
		}
		public void K(OperationContext context) {
			bool allowResourceUrl = Connection.BoolProperty("AllowResourceUrl", false);
			Input.SetAttribute("allowresourceurl", allowResourceUrl.ToString());
			Input.SetAttribute("addHeadersToOutput", "true");
			// A CSRF token is fetched only when tokens are in use and none is stored yet under
			// _sapcsrftoken.
			bool check = !UseCsrfToken || !AL.IsNullOrEmpty(Connection.GetConnectionProperty("_sapcsrftoken"));
			if (!check) {
				Input.AddIndexed("header:name", "X-CSRF-Token");
				Input.AddIndexed("header:value", "Fetch");
			}

			context.Run(new ODataServiceDocumentOperation(), Input, this);
			// m stays false unless Receive accepted a response, so a reply with no items fails the
			// test.
			check = m;
			if (!check) {
				throw ODataErrors.V("Test Connection", "Unrecognized response from the server.", new object[0]);
			}
		}
		public string Describe() {
			TextBuilder info = new TextBuilder();
			info.Append("<mirorel:info                     desc='Test the connection to see if we can communicate with QuickBooks.'>");
			info.Append("<input name='*'               desc='All inputs are available.' />");
			info.Append("<output name='success'        desc='Whether the test was successful or not.' />");
			info.Append("</mirorel:info>");
			return info.ToString();
		}
		public virtual void Receive(OperationItem response) {
			// Once one response has been accepted, later responses without href entries also pass.
			bool check = response.CountIndexed("href") != 0 || m;
			if (!check) {
				throw ODataErrors.V("Test Connection", "The server did not return any tables.", new object[0]);
			}

			m = true;
			ODataRequestBuilder.S(UseCsrfToken, Connection, response);
		}
		protected internal bool m = false;
	}
}

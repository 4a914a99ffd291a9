/*
 * Fetches a URL with HTTP GET and maps the response onto the operation's outputs. Describe
 * assembles metadata XML from the shared fragments in HttpOperationHelpers plus the GET-specific
 * inputs. Run hands the context to the base method A, and the request itself is built in ct. The
 * request settings come with a connection pool key, may be OAuth-signed, and may be written to a
 * local file. The status, an MD5 guid of the body, certificate details, cookies, headers and
 * content are then published.
 */
namespace ceo190K {
	using System;
	internal class HttpGetOperation : HttpOperationBase, IOperation {
		public string Describe() {
			string info;
			string[] parts = new string[5];
			parts[0] = "<mirorel:info desc='Get a document from the Web using the HTTP get method.'>";
			parts[1] = HttpOperationHelpers.g;
			parts[2] = HttpOperationHelpers.e;
			parts[3] = HttpOperationHelpers.w;
			parts[4] = "<input name=header:name#            desc='The name for each custom header to pass with the request.' /><input name=header:value#           desc='The value for each custom header to pass with the request.' /><input name=url                 desc='The URL to retrieve.' default='' required='true'/><input name=ifmodifiedsince     desc='The if-modified-since date and time to use as a filter for the results retrieved (for example: Sat, 25 Feb 2006 04:11:47 GMT).' /><input name=localfile           desc='If specified, the results of the get will be written to this file.' /></mirorel:info>";
			info = string.Concat(parts);
			return info;
		}
		public void Run(OperationContext context) {
			this.A(context);
		}
		protected override void ct(OperationContext context) {
			// On macOS the platform HTTP client is selected, with the localfile input passed by
			// name.
			bool check = !AL.IsMacOS();
			if (!check) {
				string[] names = new string[1];
				names[0] = "localfile";
				AL.UsePlatformHttpClient(context, names);
			}

			this.u = context;
			HttpRequestSettings request = HttpOperationHelpers.r(context);
			string version = context.GetInput("version");
			// OAuth signing happens only when version is exactly "1.0" or "2.0". Empty, "Disabled"
			// or any other value sends the request unsigned.
			check = AL.IsNullOrEmpty(version) || !version.Equals("1.0") && !version.Equals("2.0");
			if (!check) {
				OAuthRequestSettings oauth = OAuthRequestSettings.js(context);
				request.SetHeader("Authorization", OAuthSigner.V(oauth, "GET", request.sz()));
			}

			string localFile = context.GetInput("localfile");
			check = AL.IsNullOrEmpty(localFile);
			if (!check) {
				// A relative localfile is resolved through the context before being handed to the
				// request.
				request.SetLocalFile(context.FullPath(localFile));
			}

			HttpExchange client = new HttpExchange(request);
			HttpRequestRunner reader = new HttpRequestRunner();
			reader.T(client, "GET");
			// The cookies and headers are kept in fields as well as being published below.
			cookies = client.Cookies();
			headers = client.ResponseHeaders();
			string content = reader.T();
			context.SetOutput("statuscode", client.StatusLine());
			context.SetOutput("rss:guid", HttpOperationHelpers.x(content));
			// The ssl outputs are set only when both issuer and subject are non-empty.
			check = client.Issuer().Equals("") || client.Subject().Equals("");
			if (!check) {
				context.SetOutput("ssl:issuer", client.Issuer());
				context.SetOutput("ssl:subject", client.Subject());
			}

			HttpOperationHelpers.u(context, cookies);
			HttpOperationHelpers.x(context, headers);
			context.SetOutput("content", content);
			context.LogTransfer("Get " + context.GetInput("url"), content);
		}
		private OrderedNameMap cookies = new OrderedNameMap();
		private OrderedNameMap headers = new OrderedNameMap();
	}
}

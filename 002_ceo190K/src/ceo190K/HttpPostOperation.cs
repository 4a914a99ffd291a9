/*
 * Sends data to a URL with POST, PUT or PATCH and maps the response onto outputs in the same way
 * as the GET operation. ct chooses the body from postdata, putdata, or paramname/paramvalue pairs.
 * It encodes that body by form encoding and OAuth version, and picks a content type when none is
 * given. It signs the request when version is "1.0" or "2.0", runs it, and publishes status, guid,
 * certificate details, cookies, headers and content.
 */
namespace ceo190K {
	using System;
	internal class HttpPostOperation : HttpOperationBase, IOperation {
		public string Describe() {
			string info;
			string[] parts = new string[7];
			parts[0] = "<mirorel:info desc='Post data to a URL using the HTTP post method.'>";
			parts[1] = HttpOperationHelpers.g;
			parts[2] = HttpOperationHelpers.e;
			parts[3] = HttpOperationHelpers.w;
			parts[4] = "<input name=header:name#            desc='The name for each custom header to pass with the request.' /><input name=header:value#           desc='The value for each custom header to pass with the request.' />";
			parts[5] = HttpOperationHelpers.y;
			parts[6] = "<input name=url                 desc='The destination URL.' default='' required='true'/><input name=postdata            desc='Data to include in the post. Use file:// followed by a file path to post the contents of a file.' default='' /><input name=contenttype         desc='The content type for the post. Default is application/x-www-form-urlencoded' /><input name=formencoding        desc='When encoding paramname# and paramvalue#, the format to use.' values='URLENCODED,FORMDATA' default='URLENCODED'/><input name=method              desc='The HTTP Method.' default='POST' value='POST,PUT,PATCH' /></mirorel:info>";
			info = string.Concat(parts);
			return info;
		}
		public void Run(OperationContext context) {
			this.A(context);
		}
		protected override void ct(OperationContext context) {
			string method = context.GetInput("method");
			// The platform HTTP client is selected only for a POST on macOS.
			bool check = !AL.EqualsIgnoreCase(method, "POST") || !AL.IsMacOS();
			if (!check) {
				AL.UsePlatformHttpClient(context, null);
			}

			this.u = context;
			HttpRequestSettings request = HttpOperationHelpers.r(context);
			HttpExchange client = new HttpExchange(request);
			string postData = context.GetInput("postdata");
			check = !AL.IsNullOrEmpty(postData);
			// putdata is consulted only when postdata is empty.
			if (!check) {
				postData = context.GetInput("putdata");
			}

			string contentType = context.GetInput("contenttype");
			string version = context.GetInput("version");
			TextBuilder body = new TextBuilder();
			check = !AL.IsNullOrEmpty(postData);
			if (!check) {
				// With no postdata or putdata and no paramname inputs, the body stays empty and no
				// body is set.
				check = context.CountInput("paramname") <= 0;
				if (!check) {
					int nameCount = context.CountInput("paramname");
					int valueCount = context.CountInput("paramvalue");
					check = nameCount == valueCount;
					if (!check) {
						// Each name is paired with the value at the same position, so the two
						// counts must match.
						throw new WrappedOperationException("Mismatch between the paramname and paramvalue parameters.");
					}

					bool formData = AL.EqualsIgnoreCase(context.GetInput("formencoding"), "FORMDATA");
					check = !formData;
					if (!check) {
						request.SetFormEncoding("MULTIPARTFORMDATA");
					}

					for (int index = 0; index < nameCount; index++) {
						string name = context.GetInputAt("paramname", index);
						string value = context.GetInputAt("paramvalue", index);
						check = !formData;
						if (!check) {
							check = !value.StartsWith("file:///");
							if (!check) {
								try {
									client.AddFormBytes(name, AL.ReadAllBytes((IByteSource)new FileByteSource(StringHelpers.Substring(value, "file:///".Length))));
								}
								catch (Exception ) {
									throw new WrappedOperationException("Unable to open the file.");
								}
							}
							else {
								client.AddFormField(name, value);
							}
						}
						else {
							check = !value.StartsWith("file:///");
							if (!check) {
								throw new WrappedOperationException("file:///filename is only supported for FORMDATA formencoding (URLENCODED,FORMDATA).");
							}

							// URL-encoded pairs are joined with "&"; for names a,b and values 1,2
							// the body is "a=1&b=2", with each value encoded.
							check = index <= 0;
							if (!check) {
								body.Append("&");
							}

							body.Append(name);
							body.Append("=");
							// OAuth 1.0 uses percent-encoding for values; every other version
							// setting uses EscapeUrl.
							check = AL.IsNullOrEmpty(version) || !version.Equals("1.0");
							if (!check) {
								body.Append(AL.PercentEncode(value));
							}
							else {
								body.Append(AL.EscapeUrl(value));
							}
						}
					}
				}
			}
			else {
				check = !postData.StartsWith("file://");
				if (!check) {
					check = !AL.IsNullOrEmpty(contentType);
					if (!check) {
						contentType = GuessContentType(StringHelpers.Substring(postData, 7));
					}

					body.Append(postData);
				}
				else {
					// Without a content type, POST defaults to form-urlencoded and PUT or PATCH to
					// text/html. Only a form-urlencoded body is encoded.
					check = !AL.IsNullOrEmpty(contentType);
					if (!check) {
						check = !AL.EqualsIgnoreCase(method, "POST");
						if (!check) {
							contentType = "application/x-www-form-urlencoded";
						}
						else {
							contentType = "text/html";
						}
					}

					check = !contentType.Equals("application/x-www-form-urlencoded");
					if (!check) {
						check = AL.IsNullOrEmpty(version) || !version.Equals("1.0");
						if (!check) {
							body.Append(AL.PercentEncode(postData));
						}
						else {
							body.Append(AL.EscapeUrl(postData));
						}
					}
					else {
						body.Append(postData);
					}
				}
			}

			// An empty body is never set on the exchange.
			check = body.Length() <= 0;
			if (!check) {
				client.SetBody(body.ToString());
			}

			check = AL.IsNullOrEmpty(version) || !version.Equals("1.0") && !version.Equals("2.0");
			if (!check) {
				OAuthRequestSettings oauth = OAuthRequestSettings.js(context);
				// The content type and the body are passed into the OAuth settings before the
				// signature is computed, so the signature reflects them.
				oauth.Pw(contentType);
				check = body.Length() <= 0;
				if (!check) {
					oauth.Pt(client.Body());
				}

				request.SetHeader("Authorization", OAuthSigner.V(oauth, method, request.sz()));
			}

			request.SetContentType(contentType);
			string content = new HttpRequestRunner().H(client, method);
			context.SetOutput("statuscode", client.StatusLine());
			context.SetOutput("rss:guid", HttpOperationHelpers.x(content));
			check = client.Issuer().Equals("") || client.Subject().Equals("");
			if (!check) {
				context.SetOutput("ssl:issuer", client.Issuer());
				context.SetOutput("ssl:subject", client.Subject());
			}

			OrderedNameMap cookies = client.Cookies();
			OrderedNameMap headers = client.ResponseHeaders();
			HttpOperationHelpers.u(context, cookies);
			HttpOperationHelpers.x(context, headers);
			context.SetOutput("content", content);
			context.LogTransfer(method + " to " + context.GetInput("url"), content);
		}
		/// <summary>
		/// The extension is lowercased first, so "photo.JPG" maps to image/jpeg. Anything not
		/// listed, including no extension, falls back to application/octet-stream.
		/// </summary>
		private static string GuessContentType(string path) {
			string extension = AL.ToLower(AL.DefaultIfEmpty(AL.FileExtension(path), ""));
			string type;
			bool check = !extension.Equals(".txt");
			if (!check) {
				type = "text/plain";
			}
			else {
				check = !extension.Equals(".xml");
				if (!check) {
					type = "application/xml";
				}
				else {
					check = !extension.Equals(".jpg") && !extension.Equals(".jpeg");
					if (!check) {
						type = "image/jpeg";
					}
					else {
						check = !extension.Equals(".png");
						if (!check) {
							type = "image/png";
						}
						else {
							check = !extension.Equals(".json");
							if (!check) {
								type = "application/json";
							}
							else {
								type = "application/octet-stream";
							}
						}
					}
				}
			}

			return type;
		}
	}
}

using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;

namespace GoogleSheets {
	/// <summary>
	/// The base of the feed operations of the other version (the spreadsheet, document, ACL, contact
	/// and task feeds): the auth token an operation runs with (the authtoken input), the HTTP request
	/// with its action, body, headers, GData version and content type, the response's status line,
	/// headers and text, and the input descriptions the operations' help is built from.
	/// </summary>
	internal class GoogleServiceBase {
		public static string GetAction = "GET";
		public static string InsertAction = "POST";
		public static string UpdateAction = "PUT";
		public static string DeleteAction = "DELETE";

		public static string NamespaceDeclarationXml = "<ns prefix='gdata' name='http://schemas.google.com/g/2005' />";
		public static string AuthTokenInputXml = "<input name='authtoken' desc='The authentication token (an OAuth access token) the request is made with.' required='true' />";
		public static string EmailInputXml = "<input name='email' desc='The account email address.' />";
		public static string PasswordInputXml = "<input name='password' desc='The account password.' />";
		public static string ShareAuthTokenInputXml = "<input name='shareauthtoken' desc='Whether the auth token is kept for the other operations of the connection.' />";
		public static string ProxyAndFirewallInputXml = "<input name='proxy*' desc='The proxy and firewall settings of the connection.' />";
		public static string ApiKeyInputXml = "<input name='apikey' desc='The API key sent with the request.' />";
		public static string MaxResultsInputXml = "<input name='maxresults' desc='The largest number of results to return.' />";
		public static string ETagInputXml = "<input name='etag' desc='The ETag the entry must still have (If-Match).' />";

		/// <summary>The context of the running operation (agt; Config is the other name the operations set it by).</summary>
		protected internal IRequestContext agt;
		protected internal IRequestContext Config { get { return agt; } set { agt = value; } }
		protected internal IRequestContext Context { get { return agt; } set { agt = value; } }

		/// <summary>Pushes the output values as a row (FinishRow; j in the group operations).</summary>
		protected internal void FinishRow() { agt.PushOutput(); }
		protected internal void j() { FinishRow(); }

		private bool useSharedAuth;

		/// <summary>The status code, the status line and the headers (lower-case names) of the last response.</summary>
		protected internal int StatusCode;
		protected internal string ResponseText = "";
		protected internal ObjectMap ResponseHeaders = new ObjectMap();

		protected internal void SetUseSharedAuth(bool value) { useSharedAuth = value; }

		/// <summary>
		/// The auth token of the operation: the authtoken input, else (with a shared token) the one an
		/// earlier operation of the connection kept for the service; refused when there is none.
		/// </summary>
		protected internal string GetAuthToken(IRequestContext context, string service) {
			string token = context.GetInput("authtoken");
			string key = "authtoken:" + service;
			if (ErrorContext.fY(token) && (useSharedAuth || ErrorContext.ToBool(context.GetInput("shareauthtoken"), false))) token = context.GetObject(key) as string;
			if (ErrorContext.fY(token)) throw new ParameterMissingException("The authtoken must be specified.");
			if (useSharedAuth || ErrorContext.ToBool(context.GetInput("shareauthtoken"), false)) context.SetObject(key, token);
			return token;
		}

		protected internal string SendRequest(string action, string body, string token, string url) {
			return SendRequestFull(action, body, token, url, null, "", null, null);
		}
		protected internal string SendRequestWithVersion(string action, string body, string token, string url, string version) {
			return SendRequestFull(action, body, token, url, null, "", null, version);
		}
		protected internal string SendRequestWithHeaders(string action, string body, string token, string url, ObjectMap headers) {
			return SendRequestFull(action, body, token, url, headers, "", null, null);
		}
		protected internal string SendRequestWithHeadersVersion(string action, string body, string token, string url, ObjectMap headers, string version) {
			return SendRequestFull(action, body, token, url, headers, "", null, version);
		}
		protected internal string SendRequestWithBody(string action, string body, string token, string url, ObjectMap headers, string version, string contentType) {
			return SendRequestFull(action, body, token, url, headers, "", contentType, version);
		}

		/// <summary>
		/// Sends the request (the body, or the local file's bytes when one is named) with the token as
		/// a Bearer authorization and the GData version, and gives the response text; a status of
		/// 400 or more throws with the response text.
		/// </summary>
		protected internal string SendRequestFull(string action, string body, string token, string url, ObjectMap headers, string localFile, string contentType, string version) {
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
			request.Method = action;
			if (!ErrorContext.fY(token)) request.Headers["Authorization"] = "Bearer " + token;
			if (!ErrorContext.fY(version)) request.Headers["GData-Version"] = version;
			if (headers != null) foreach (DictionaryEntry header in headers) {
				string name = Convert.ToString(header.Key, CultureInfo.InvariantCulture);
				string value = Convert.ToString(header.Value, CultureInfo.InvariantCulture);
				if (ErrorContext.EqualsIC(name, "Content-Type")) contentType = value;
				else request.Headers[name] = value;
			}
			byte[] data = !ErrorContext.fY(localFile) ? File.ReadAllBytes(localFile) : ErrorContext.fY(body) ? null : Encoding.UTF8.GetBytes(body);
			if (data != null) {
				request.ContentType = contentType ?? "application/atom+xml";
				request.ContentLength = data.Length;
				using (Stream stream = request.GetRequestStream()) stream.Write(data, 0, data.Length);
			}
			HttpWebResponse response = Respond(request);
			using (response) {
				StatusCode = (int)response.StatusCode;
				ResponseText = "HTTP/" + response.ProtocolVersion + " " + StatusCode + " " + response.StatusDescription;
				ResponseHeaders = new ObjectMap();
				foreach (string name in response.Headers.AllKeys) ResponseHeaders.Put(name.ToLowerInvariant(), response.Headers[name]);
				string text;
				using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8)) text = reader.ReadToEnd();
				if (StatusCode >= 400) throw new ApiException(ErrorContext.fP(StatusCode), text);
				return text;
			}
		}

		/// <summary>The response, also one with an error status; a failure without one throws.</summary>
		private static HttpWebResponse Respond(HttpWebRequest request) {
			try {
				return (HttpWebResponse)request.GetResponse();
			} catch (WebException e) {
				HttpWebResponse response = e.Response as HttpWebResponse;
				if (response == null) throw new ApiException("500", e.Message);
				return response;
			}
		}

		/// <summary>
		/// Sends the request as SendRequestFull does and hands the response body to the listener in
		/// chunks as it arrives (kind 1), then gives the status line; a status of 400 or more throws
		/// with the response text.
		/// </summary>
		protected internal string SendRequestWithProgress(string action, string body, string token, string url, string version, ICallbackHandler listener) {
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
			request.Method = action;
			if (!ErrorContext.fY(token)) request.Headers["Authorization"] = "Bearer " + token;
			if (!ErrorContext.fY(version)) request.Headers["GData-Version"] = version;
			if (!ErrorContext.fY(body)) {
				byte[] data = Encoding.UTF8.GetBytes(body);
				request.ContentType = "application/atom+xml";
				using (Stream stream = request.GetRequestStream()) stream.Write(data, 0, data.Length);
			}
			HttpWebResponse response = Respond(request);
			using (response) {
				StatusCode = (int)response.StatusCode;
				ResponseText = "HTTP/" + response.ProtocolVersion + " " + StatusCode + " " + response.StatusDescription;
				using (Stream stream = response.GetResponseStream()) {
					if (StatusCode >= 400) throw new ApiException(ErrorContext.fP(StatusCode), new StreamReader(stream, Encoding.UTF8).ReadToEnd());
					byte[] buffer = new byte[8192];
					long offset = 0;
					for (int read; (read = stream.Read(buffer, 0, buffer.Length)) > 0; offset += read) {
						byte[] chunk = new byte[read];
						Array.Copy(buffer, chunk, read);
						listener.OnDataReceived(1, offset, read, chunk);
					}
				}
				return ResponseText;
			}
		}

		/// <summary>Keeps a result under a title (the operation's log; I is its other name).</summary>
		protected internal void Publish(string title, object details) { agt.Log(title, details); }
		protected internal void I(string title, object details) { Publish(title, details); }

		/// <summary>A feed date (RFC 3339) as the sortable local form; text that does not read stays as it is.</summary>
		protected internal static string FormatDate(string text) {
			DateTime date;
			if (ErrorContext.fY(text) || !DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out date)) return text;
			return date.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture);
		}
	}

	/// <summary>The readable names the feed operations call the request context by.</summary>
	internal static class RequestContextNames {
		public static string GetInput(this IRequestContext context, string name) { return context.GetInput(name); }
		public static void SetOutput(this IRequestContext context, string name, string value) { context.AddOutput(name, value); }
		public static void AddValue(this IRequestContext context, string name, string value) { context.AddOutput(name, value); }
		public static void Push(this IRequestContext context, string title, object details) { context.Log(title, details); }
		public static void PushResult(this IRequestContext context, string title, object details) { context.Log(title, details); }
		public static void Flush(this IRequestContext context) { context.PushOutput(); }
		/// <summary>An object the context holds under a name (a service such as file.service).</summary>
		public static object GetService(this IRequestContext context, string name) { return context.GetObject(name); }
	}

	/// <summary>The file service an upload reads a local file's name through.</summary>
	internal interface IFileService {
		string GetFileName(string path);
	}

	internal static partial class ErrorContext {
		/// <summary>
		/// Whether the operations run traced on a restricted hosted platform (s, IsTraceEnabled,
		/// IsInitialized), and tracing their inputs there (OU, TraceInputs, Initialize): never here.
		/// </summary>
		public static bool s() { return false; }
		public static void OU(IRequestContext context, string title) { }
		public static bool IsTraceEnabled() { return s(); }
		public static void TraceInputs(IRequestContext context, string title) { OU(context, title); }
		public static bool IsInitialized() { return s(); }
		public static void Initialize(IRequestContext context, string title) { OU(context, title); }

		/// <summary>Text escaped for a URL path or query.</summary>
		public static string fi(string text) { return Uri.EscapeDataString(text ?? ""); }
		/// <summary>Text as a quoted JSON string.</summary>
		public static string fk(string text) { return Yz(text, true); }
		/// <summary>An XML name as an output name (':' becomes '_').</summary>
		public static string fl(string name) { return name == null ? null : name.Replace(':', '_'); }
		/// <summary>The bytes of a response read as Latin-1 (one byte a character).</summary>
		public static byte[] ak(string text) { return Encoding.GetEncoding("ISO-8859-1").GetBytes(text ?? ""); }
		/// <summary>Writes data to a local file.</summary>
		public static void E(IRequestContext context, byte[] data, string file) { File.WriteAllBytes(file, data); }
	}
}

namespace GoogleSheets {
	/// <summary>An entry of the contact feeds that holds extended properties (a contact, a group): the feed reader adds each one read.</summary>
	internal abstract class ExtendedPropertyHolder {
		public abstract void AddItem(string name, string value, ExtendedPropertyType type);
	}
}

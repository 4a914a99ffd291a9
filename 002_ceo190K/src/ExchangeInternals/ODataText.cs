using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Web.Script.Serialization;

namespace ceo190K {
	/// <summary>The string and number helpers of the OData layer.</summary>
	internal static partial class AL {
		/// <summary>A JSON string's text with its escapes read (decode), else as it is.</summary>
		public static string JsonUnescape(string text, bool decode) {
			if (!decode || text == null || text.IndexOf('\\') < 0) {
				return text;
			}
			StringBuilder result = new StringBuilder(text.Length);
			for (int i = 0; i < text.Length; i++) {
				char c = text[i];
				if (c != '\\' || i + 1 >= text.Length) {
					result.Append(c);
					continue;
				}
				char e = text[++i];
				switch (e) {
					case 'n': result.Append('\n'); break;
					case 'r': result.Append('\r'); break;
					case 't': result.Append('\t'); break;
					case 'b': result.Append('\b'); break;
					case 'f': result.Append('\f'); break;
					case 'u':
						if (i + 4 < text.Length) {
							result.Append((char)int.Parse(text.Substring(i + 1, 4), NumberStyles.HexNumber));
							i += 4;
						}
						break;
					default: result.Append(e); break;
				}
			}
			return result.ToString();
		}

		/// <summary>A comma list as its items (trimmed when asked).</summary>
		public static string[] SplitCommaList(string list, bool trim) {
			return Split(list ?? "", trim, ',');
		}

		/// <summary>A text with its XML entities read.</summary>
		public static string DecodeXmlEntities(string value) {
			return value == null ? null : WebUtility.HtmlDecode(value);
		}

		/// <summary>A number, or the default when the text is not one.</summary>
		public static double ParseDouble(string value, double defaultValue, IFormatProvider culture) {
			double result;
			return double.TryParse(value, NumberStyles.Float, culture, out result) ? result : defaultValue;
		}

		/// <summary>A number with at most the given decimals.</summary>
		public static double ParseRounded(string value, int decimals, IFormatProvider culture) {
			return Math.Round(double.Parse(value.Trim(), NumberStyles.Float, culture), decimals);
		}

		/// <summary>Paths as one comma list.</summary>
		public static string JoinPaths(string[] paths) {
			return string.Join(",", paths ?? new string[0]);
		}

		/// <summary>Whether a text holds another (ignoring case when asked).</summary>
		public static bool Contains(string text, string part, bool ignoreCase) {
			if (text == null || part == null) {
				return false;
			}
			return text.IndexOf(part, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal) >= 0;
		}

		/// <summary>A part of a multipart body without its leading and trailing line breaks.</summary>
		public static string TrimLineBreaks(string part) {
			return (part ?? "").Trim('\r', '\n');
		}

		/// <summary>Bytes as UTF-8 text.</summary>
		public static string Utf8Text(byte[] bytes, int offset, int count) {
			return Encoding.UTF8.GetString(bytes, offset, count);
		}
	}

	internal static partial class AL {
		/// <summary>A qualified name's last part.</summary>
		public static string LastNamePart(string name) {
			int dot = Math.Max(name.LastIndexOf('.'), name.LastIndexOf('/'));
			return dot < 0 ? name : name.Substring(dot + 1);
		}

		/// <summary>Whether a text is a whole number.</summary>
		public static bool IsWholeNumber(string value) {
			long number;
			return long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out number);
		}

		/// <summary>Gives a request the paths where a response carries its error message and code (messagepath#, codepath#).</summary>
		public static void SetErrorPaths(OperationItem input, string[] messagePaths, string[] codePaths) {
			if (input.CountIndexed("messagepath") > 0) {
				return;
			}
			foreach (string path in messagePaths) input.AddIndexed("messagepath", path);
			foreach (string path in codePaths) input.AddIndexed("codepath", path);
		}
	}

	/// <summary>Reads a yes/no setting: true, yes, on or 1.</summary>
	internal static class YesNoSetting {
		public static bool Parse(string value) {
			return AL.ParseBool(value, false);
		}
	}

	/// <summary>A log file: Open opens it, Write appends a message of a verbosity level.</summary>
	internal sealed class LogFile {
		private readonly string path;
		private LogFile(string path) { this.path = path; }
		public static LogFile Open(string path) { return new LogFile(path); }
		public void Write(int level, string message) {
			File.AppendAllText(path, DateTime.Now.ToString("s", CultureInfo.InvariantCulture) + " [" + level + "] " + message + Environment.NewLine);
		}
	}

	/// <summary>The entity a key or id names is not there.</summary>
	internal class EntityNotFoundException : OperationException {
		public EntityNotFoundException(string message) : base("404", message) { }
	}

	/// <summary>The return type of a function or action: its entity set (m), entity set path (g) and type (l).</summary>
	internal class EdmReturnType {
		public string m = "";
		public string g = "";
		public string l = "";
	}

	/// <summary>The parts of a multipart (batch) response: SetBody takes the body, Split splits it, Count counts, GetPart gives a part.</summary>
	internal class MultipartParts {
		private string body = "";
		private readonly List<string> parts = new List<string>();

		public void SetBody(string text) { body = text ?? ""; }

		public void Split() {
			parts.Clear();
			int lineEnd = body.IndexOf("\r\n", StringComparison.Ordinal);
			string first = (lineEnd < 0 ? body : body.Substring(0, lineEnd)).Trim();
			if (!first.StartsWith("--")) {
				return;
			}
			foreach (string part in body.Split(new string[] { first }, StringSplitOptions.None)) {
				if (part.Trim().Length == 0 || part.StartsWith("--")) {
					continue;
				}
				string text = part;
				// A changeset inside the batch holds the responses as its own parts.
				int nested = text.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase);
				if (nested >= 0 && text.IndexOf("multipart/mixed", StringComparison.OrdinalIgnoreCase) >= 0) {
					int start = text.IndexOf("\r\n\r\n", StringComparison.Ordinal);
					MultipartParts inner = new MultipartParts();
					inner.SetBody(start < 0 ? "" : text.Substring(start + 4));
					inner.Split();
					parts.AddRange(inner.parts);
					continue;
				}
				parts.Add(text);
			}
		}

		public int Count() { return parts.Count; }
		public string GetPart(int index) { return parts[index]; }
	}

	/// <summary>
	/// Finds the error a response body carries: the first of the message paths (a comma list) that
	/// is in the JSON (/json/...) or XML body, with the code of the first code path present.
	/// </summary>
	internal static class ResponseErrors {
		public static string l(string content, string format, string messagePrefix, string codePrefix, string messagePaths, string codePaths, string status) {
			Dictionary<string, string> values = Values(content, format);
			string message = First(values, messagePaths);
			if (AL.IsNullOrEmpty(message)) {
				return "";
			}
			string code = First(values, codePaths);
			return (AL.IsNullOrEmpty(code) ? "" : code + ": ") + message;
		}

		private static string First(Dictionary<string, string> values, string paths) {
			string value;
			foreach (string path in AL.SplitCommaList(paths, true)) {
				if (values.TryGetValue(path, out value) && !AL.IsNullOrEmpty(value)) {
					return value;
				}
			}
			return null;
		}

		private static Dictionary<string, string> Values(string content, string format) {
			Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			if (AL.IsNullOrEmpty(content)) {
				return values;
			}
			if (AL.EqualsIgnoreCase(format, "JSON") || content.TrimStart().StartsWith("{")) {
				try {
					Walk(new JavaScriptSerializer().DeserializeObject(content), "/json", values);
				} catch (ArgumentException) {
				}
			} else {
				XmlEventReader xml = new XmlEventReader();
				xml.LoadDocument(content);
				foreach (string path in new string[] { "/error/message", "/error/innererror/message", "/entry/content/properties/error/message", "/entry/content/properties/error/innererror/message", "/feed/error/message", "/feed/error/innererror/message", "/error/code", "/error/innererror/code", "/error/error_code" }) {
					if (xml.HasPath(path)) {
						xml.Select(path);
						values[path] = xml.SelectedText();
					}
				}
			}
			return values;
		}

		private static void Walk(object node, string path, Dictionary<string, string> values) {
			IDictionary<string, object> map = node as IDictionary<string, object>;
			if (map != null) {
				foreach (KeyValuePair<string, object> entry in map) {
					Walk(entry.Value, path + "/" + entry.Key, values);
				}
			} else if (node != null && !(node is object[])) {
				values[path] = Convert.ToString(node, CultureInfo.InvariantCulture);
			}
		}
	}

	/// <summary>
	/// The OAuth settings of a request: the access token (and secret), the client (consumer) id and
	/// secret, the OAuth version, and for a 1.0 signature the content type and body sent.
	/// </summary>
	internal class OAuthRequestSettings {
		internal string version = "2.0";
		internal string token = "";
		internal string tokenSecret = "";
		internal string clientId = "";
		internal string clientSecret = "";
		internal string contentType = "";
		internal string body = "";

		/// <summary>The OAuth settings of an input item.</summary>
		public static OAuthRequestSettings jk(OperationItem settings) {
			OAuthRequestSettings oauth = new OAuthRequestSettings();
			oauth.version = AL.DefaultIfEmpty(settings.GetAttribute("oauthversion"), AL.DefaultIfEmpty(settings.GetAttribute("version"), "2.0"));
			oauth.token = AL.DefaultIfEmpty(settings.GetAttribute("oauthaccesstoken"), settings.GetAttribute("token"));
			oauth.tokenSecret = AL.DefaultIfEmpty(settings.GetAttribute("oauthaccesstokensecret"), settings.GetAttribute("tokensecret"));
			oauth.clientId = AL.DefaultIfEmpty(settings.GetAttribute("oauthclientid"), settings.GetAttribute("client_id"));
			oauth.clientSecret = AL.DefaultIfEmpty(settings.GetAttribute("oauthclientsecret"), settings.GetAttribute("client_secret"));
			return oauth;
		}

		/// <summary>The OAuth settings of an operation's input.</summary>
		public static OAuthRequestSettings js(OperationContext context) {
			return jk(context.Input());
		}

		/// <summary>Takes a token the context holds when the settings gave none.</summary>
		public void jN(OperationContext context) {
			if (AL.IsNullOrEmpty(token)) {
				token = AL.DefaultIfEmpty(context.GetInput("oauthaccesstoken"), context.GetInput("token"));
			}
		}

		public void Pw(string type) { contentType = type ?? ""; }
		public void Pt(string text) { body = text ?? ""; }
	}

	/// <summary>
	/// OAuth request signing: I names the token of the settings under oauthaccesstoken; V gives the
	/// Authorization value of a request: "Bearer token" for OAuth 2.0, an HMAC-SHA1 signed OAuth
	/// header for 1.0 (over the method, the URL, its query and a form body).
	/// </summary>
	internal static class OAuthSigner {
		public static void I(OperationItem settings) {
			if (AL.IsNullOrEmpty(settings.GetAttribute("oauthaccesstoken")) && !AL.IsNullOrEmpty(settings.GetAttribute("token"))) {
				settings.ReplaceAttribute("oauthaccesstoken", settings.GetAttribute("token"));
			}
		}

		public static string V(OAuthRequestSettings oauth, string method, string url) {
			if (!oauth.version.StartsWith("1")) {
				return "Bearer " + oauth.token;
			}
			SortedDictionary<string, string> parameters = new SortedDictionary<string, string>(StringComparer.Ordinal);
			parameters["oauth_consumer_key"] = oauth.clientId;
			parameters["oauth_nonce"] = Guid.NewGuid().ToString("N");
			parameters["oauth_signature_method"] = "HMAC-SHA1";
			parameters["oauth_timestamp"] = ((long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds).ToString(CultureInfo.InvariantCulture);
			parameters["oauth_version"] = "1.0";
			if (!AL.IsNullOrEmpty(oauth.token)) {
				parameters["oauth_token"] = oauth.token;
			}
			Uri uri = new Uri(url);
			List<string> pairs = new List<string>();
			if (uri.Query.Length > 1) {
				pairs.AddRange(uri.Query.Substring(1).Split('&'));
			}
			if (AL.EqualsIgnoreCase(oauth.contentType, "application/x-www-form-urlencoded") && !AL.IsNullOrEmpty(oauth.body)) {
				pairs.AddRange(oauth.body.Split('&'));
			}
			List<string> all = new List<string>();
			foreach (KeyValuePair<string, string> p in parameters) {
				all.Add(Escape(p.Key) + "=" + Escape(p.Value));
			}
			foreach (string pair in pairs) {
				int eq = pair.IndexOf('=');
				string name = Uri.UnescapeDataString(eq < 0 ? pair : pair.Substring(0, eq));
				string value = eq < 0 ? "" : Uri.UnescapeDataString(pair.Substring(eq + 1).Replace('+', ' '));
				all.Add(Escape(name) + "=" + Escape(value));
			}
			all.Sort(StringComparer.Ordinal);
			string baseUrl = uri.GetLeftPart(UriPartial.Path);
			string signatureBase = method.ToUpperInvariant() + "&" + Escape(baseUrl) + "&" + Escape(string.Join("&", all.ToArray()));
			using (HMACSHA1 hmac = new HMACSHA1(Encoding.ASCII.GetBytes(Escape(oauth.clientSecret) + "&" + Escape(oauth.tokenSecret)))) {
				parameters["oauth_signature"] = Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(signatureBase)));
			}
			StringBuilder header = new StringBuilder("OAuth ");
			foreach (KeyValuePair<string, string> p in parameters) {
				header.Append(header.Length > 6 ? ", " : "").Append(Escape(p.Key)).Append("=\"").Append(Escape(p.Value)).Append('"');
			}
			return header.ToString();
		}

		private static string Escape(string value) {
			return Uri.EscapeDataString(value ?? "");
		}
	}
}

namespace ceo190K {
	using System;
	using System.IO;
	using System.Security.Cryptography;

	/// <summary>
	/// The HTTP operations' base (GET and POST of HttpOperationHelpers's kind): A runs the operation (ct) and
	/// publishes the one item it fills; u is the context it runs in.
	/// </summary>
	internal abstract class HttpOperationBase {
		protected internal OperationContext u;

		protected abstract void ct(OperationContext context);

		protected internal void A(OperationContext context) {
			ct(context);
			context.Publish();
		}
	}

	internal static partial class AL {
		/// <summary>A value percent-encoded as OAuth 1.0 signs it (RFC 3986).</summary>
		public static string PercentEncode(string value) {
			return Uri.EscapeDataString(value ?? "");
		}

		/// <summary>The extension of a file path.</summary>
		public static string FileExtension(string path) {
			return Path.GetExtension(path ?? "");
		}

		/// <summary>A text in lower case.</summary>
		public static string ToLower(string value) {
			return (value ?? "").ToLowerInvariant();
		}

		/// <summary>The MD5 hash of bytes.</summary>
		public static byte[] Md5(byte[] bytes) {
			using (MD5 md5 = MD5.Create()) {
				return md5.ComputeHash(bytes);
			}
		}
	}
}

using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;

namespace FacebookConnector
{
	/// <summary>
	/// A request to build: its URL (GT), content type (Pn) and whether the whole answer is read
	/// (Pd), with the connection settings an operation got (proxy_server, proxy_port, proxy_user,
	/// proxy_password, timeout).
	/// </summary>
	internal sealed partial class HttpRequest
	{
		internal readonly IParameterBag Settings;
		internal string Url;
		internal string ContentType;
		internal bool ReadAll;

		public HttpRequest(IParameterBag settings)
		{
			Settings = settings ?? new ResultRow();
		}

		public void GT(string url)
		{
			Url = url;
		}

		public void Pn(string contentType)
		{
			ContentType = contentType;
		}

		public void Pd(bool readAll)
		{
			ReadAll = readAll;
		}
	}

	/// <summary>
	/// Sends a request over HTTP: A sets a form body, Y a raw body, f fetches the URL, s gives the
	/// answer's headers, B closes the answer. The proxy and the timeout come from the request's
	/// settings.
	/// </summary>
	internal sealed class HttpRequestWrapper
	{
		private readonly HttpRequest request;
		private byte[] body;
		private NameValueTable headers = new NameValueTable();
		private HttpWebResponse response;
		private IMediaCallback handler;
		internal int StatusCode;
		internal string ResponseText;

		public HttpRequestWrapper(HttpRequest request)
		{
			this.request = request;
		}

		public void A(string postData)
		{
			body = Encoding.UTF8.GetBytes(postData ?? "");
		}

		public void Y(byte[] data)
		{
			body = data;
		}

		public void H(IMediaCallback callback)
		{
			handler = callback;
		}

		/// <summary>The answer's headers by name.</summary>
		public NameValueTable s()
		{
			return headers;
		}

		/// <summary>Fetches the URL (GET); the callback is told the answer's first bytes.</summary>
		public void f()
		{
			Send("GET");
			if (handler != null)
			{
				byte[] data = Encoding.UTF8.GetBytes(ResponseText ?? "");
				handler.OnFileHeaderBytes(1, 0, data.Length, data);
			}
		}

		/// <summary>Ends a fetch started by f.</summary>
		public void y()
		{
			B();
		}

		public void B()
		{
			if (response != null)
			{
				response.Close();
				response = null;
			}
		}

		/// <summary>Sends the request with the method and reads the answer's text.</summary>
		internal string Send(string method)
		{
			HttpWebRequest web = (HttpWebRequest)WebRequest.Create(request.Url);
			web.Method = method;
			web.UserAgent = "FacebookConnector";
			int timeout = Strings.xY(request.Settings.GetValue("timeout"), 60);
			if (timeout > 0)
			{
				web.Timeout = timeout * 1000;
				web.ReadWriteTimeout = timeout * 1000;
			}
			string serverCert = request.Settings.GetValue("sslcert");
			if (!Strings.IsNullOrEmpty(serverCert))
			{
				// SSLServerCert: only the certificate with this thumbprint is accepted.
				web.ServerCertificateValidationCallback = (sender, certificate, chain, errors) => certificate != null && string.Equals(new System.Security.Cryptography.X509Certificates.X509Certificate2(certificate).Thumbprint, serverCert.Replace(" ", "").Replace(":", ""), StringComparison.OrdinalIgnoreCase);
			}
			string proxyServer = request.Settings.GetValue("proxy_server");
			if (!Strings.IsNullOrEmpty(proxyServer))
			{
				WebProxy proxy = new WebProxy(proxyServer, Strings.xY(request.Settings.GetValue("proxy_port"), 80));
				if (!Strings.IsNullOrEmpty(request.Settings.GetValue("proxy_user")))
				{
					proxy.Credentials = new NetworkCredential(request.Settings.GetValue("proxy_user"), request.Settings.GetValue("proxy_password"));
				}
				web.Proxy = proxy;
			}
			if (body != null && method != "GET" && method != "DELETE")
			{
				web.ContentType = request.ContentType ?? "application/x-www-form-urlencoded";
				web.ContentLength = body.Length;
				using (Stream stream = web.GetRequestStream())
				{
					stream.Write(body, 0, body.Length);
				}
			}
			try
			{
				response = (HttpWebResponse)web.GetResponse();
			}
			catch (WebException e)
			{
				response = e.Response as HttpWebResponse;
				if (response == null)
				{
					throw new FilterException("", e.Message, e);
				}
			}
			StatusCode = (int)response.StatusCode;
			headers = new NameValueTable();
			foreach (string name in response.Headers.AllKeys)
			{
				headers.O(name.ToLowerInvariant(), response.Headers[name]);
			}
			using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
			{
				ResponseText = reader.ReadToEnd();
			}
			if (StatusCode >= 400 && !ResponseText.TrimStart().StartsWith("{"))
			{
				throw new FilterException(StatusCode.ToString(CultureInfo.InvariantCulture), response.StatusDescription);
			}
			return ResponseText;
		}
	}

	/// <summary>Sends a built request: d with a method, c as a form post; both give the answer's text.</summary>
	internal sealed class FormEncoder
	{
		public string d(HttpRequestWrapper request, string method)
		{
			return request.Send(method);
		}

		public string c(HttpRequestWrapper request)
		{
			return request.Send("POST");
		}
	}

	/// <summary>
	/// Reads a Graph API answer (JSON) into rows. The document is the path /json; its objects are
	/// read as paths (/json/data, /json/paging/next). Each entity found at the entity paths becomes
	/// one row: its fields by name, nested objects as name_field, arrays as repeated values, the
	/// name mappings (a path to a name) added; the error paths raise the service's error. The
	/// owner's CollectOutput pushes each row.
	/// </summary>
	internal sealed class GraphApiClient
	{
		/// <summary>The mode in which entities are read as rows.</summary>
		public const int A = 1;

		private readonly IRequestContext context;
		private IOAuthProvider owner;
		private int mode = A;
		private string aggregateFormat = "JSON";
		private NameValueTable aggregatePaths = new NameValueTable();
		private NameValueTable extraMappings = new NameValueTable();
		private ResultList<string> fieldPaths = new ResultList<string>();
		private bool flattenArrays;

		public GraphApiClient(IRequestContext context)
		{
			this.context = context;
		}

		public void V(IOAuthProvider owner)
		{
			this.owner = owner;
		}

		public void b(int mode)
		{
			this.mode = mode;
		}

		public void I(string format)
		{
			aggregateFormat = format;
		}

		public void q(NameValueTable paths)
		{
			aggregatePaths = paths;
		}

		public void d(NameValueTable mappings)
		{
			extraMappings = mappings;
		}

		public void l(ResultList<string> paths)
		{
			fieldPaths = paths;
		}

		public void j(bool flatten)
		{
			flattenArrays = flatten;
		}

		/// <summary>Reads the entities at the entity paths (the first is the root of the rows).</summary>
		public void y(string json, NameValueTable nameMappings, ResultList<string> entityPaths, bool raiseErrors)
		{
			object document = Parse(json);
			if (raiseErrors)
			{
				RaiseError(document);
			}
			List<object> entities = new List<object>();
			foreach (string path in entityPaths)
			{
				object node = Find(document, path);
				if (node is ArrayList)
				{
					entities.AddRange(((ArrayList)node).ToArray());
				}
				else if (node is IDictionary)
				{
					entities.Add(node);
				}
				if (entities.Count > 0)
				{
					break;
				}
			}
			foreach (object entity in entities)
			{
				EmitRow(document, entity, nameMappings);
			}
		}

		/// <summary>Reads the one entity at the root path (the answer of a post).</summary>
		public void F(string json, NameValueTable nameMappings, string root, bool raiseErrors)
		{
			ResultList<string> paths = new ResultList<string>();
			paths.Add(root);
			y(json, nameMappings, paths, raiseErrors);
		}

		private void EmitRow(object document, object entity, NameValueTable nameMappings)
		{
			IParameterBag row = context.iX();
			IDictionary fields = entity as IDictionary;
			if (fields != null)
			{
				foreach (DictionaryEntry field in fields)
				{
					Flatten((string)field.Key, field.Value, row);
				}
			}
			foreach (KeyValuePair<string, object> mapping in nameMappings)
			{
				object value = Find(document, mapping.Key);
				if (value != null && !(value is IDictionary) && !(value is ArrayList))
				{
					row.Set(Convert.ToString(mapping.Value, CultureInfo.InvariantCulture), Text(value));
				}
			}
			foreach (KeyValuePair<string, object> aggregate in aggregatePaths)
			{
				object value = Find(document, aggregate.Key);
				if (value != null)
				{
					row.Set(Convert.ToString(aggregate.Value, CultureInfo.InvariantCulture), new JavaScriptSerializer().Serialize(value));
				}
			}
			if (owner != null)
			{
				owner.CollectOutput(context);
			}
			else
			{
				context.iU();
			}
		}

		/// <summary>Puts a field: a value under its name, an object's fields as name_field, an array's items as repeated values.</summary>
		private void Flatten(string name, object value, IParameterBag row)
		{
			if (value is IDictionary)
			{
				foreach (DictionaryEntry field in (IDictionary)value)
				{
					Flatten(name + "_" + field.Key, field.Value, row);
				}
			}
			else if (value is ArrayList)
			{
				foreach (object item in (ArrayList)value)
				{
					if (item is IDictionary)
					{
						foreach (DictionaryEntry field in (IDictionary)item)
						{
							if (!(field.Value is IDictionary) && !(field.Value is ArrayList))
							{
								row.mQ(name + "_" + field.Key, Text(field.Value), row.GetValueCount(name + "_" + field.Key));
							}
						}
					}
					else
					{
						row.mQ(name, Text(item), row.GetValueCount(name));
					}
				}
			}
			else if (value != null)
			{
				row.Set(name, Text(value));
			}
		}

		/// <summary>Throws the service's error when the answer carries one (/json/error/message).</summary>
		private void RaiseError(object document)
		{
			object message = Find(document, "/json/error/message");
			if (message != null)
			{
				object code = Find(document, "/json/error/code");
				throw new FilterException(code == null ? "" : Text(code), Text(message));
			}
		}

		private static object Parse(string json)
		{
			JavaScriptSerializer serializer = new JavaScriptSerializer();
			serializer.MaxJsonLength = int.MaxValue;
			object value = string.IsNullOrEmpty(json) ? null : serializer.DeserializeObject(json);
			return Normalize(value);
		}

		/// <summary>Objects as ordered maps, arrays as lists.</summary>
		private static object Normalize(object value)
		{
			IDictionary<string, object> map = value as IDictionary<string, object>;
			if (map != null)
			{
				System.Collections.Specialized.OrderedDictionary result = new System.Collections.Specialized.OrderedDictionary();
				foreach (KeyValuePair<string, object> pair in map)
				{
					result[pair.Key] = Normalize(pair.Value);
				}
				return result;
			}
			object[] array = value as object[];
			if (array != null)
			{
				ArrayList list = new ArrayList();
				foreach (object item in array)
				{
					list.Add(Normalize(item));
				}
				return list;
			}
			return value;
		}

		/// <summary>The node at a path (/json/a/b) of the document.</summary>
		private static object Find(object document, string path)
		{
			if (path == null || !path.StartsWith("/json", StringComparison.OrdinalIgnoreCase))
			{
				return null;
			}
			object node = document;
			foreach (string part in path.Substring(5).Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
			{
				IDictionary map = node as IDictionary;
				if (map == null || !map.Contains(part))
				{
					return null;
				}
				node = map[part];
			}
			return node;
		}

		private static string Text(object value)
		{
			if (value is bool)
			{
				return (bool)value ? "true" : "false";
			}
			return Convert.ToString(value, CultureInfo.InvariantCulture);
		}
	}
}

/// <summary>Encodes bytes as hexadecimal text (the app secret proof).</summary>
internal static class CryptoHelper
{
	/// <summary>The bytes as lower-case hexadecimal digits, as ASCII bytes.</summary>
	public static byte[] b(byte[] data, int width)
	{
		StringBuilder text = new StringBuilder(data.Length * 2);
		foreach (byte d in data)
		{
			text.Append(d.ToString("x2", CultureInfo.InvariantCulture));
		}
		return Encoding.ASCII.GetBytes(text.ToString());
	}
}

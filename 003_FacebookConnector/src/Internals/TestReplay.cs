using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace FacebookConnector
{
	/// <summary>
	/// The listener's slots, in the component's event order (connected, connection status, disconnected,
	/// end of transfer, error, header, redirect, cookie, server certificate, TLS status, start of transfer,
	/// status line, transfer), under the names HttpTestClient gives them.
	/// </summary>
	internal partial class HttpTestClient
	{
		void IConnectionListener.OnHeader(string str, int i, string str2) { OnHeaderLine(str, i, str2); }
		void IConnectionListener.OnError(int i, string str) { OnInfo(i, str); }
		void IConnectionListener.OnLog(int i, string str) { OnError(i, str); }
		void IConnectionListener.OnRedirect(string str, string str2) { OnData(str, str2); }
		void IConnectionListener.OnCertificate(string str, bool[] zArr) { OnReset(str, zArr); }
		void IConnectionListener.OnConnected(string str, string str2, string str3, string str4, string str5, bool z) { AddCookie(str, str2, str3, str4, str5, z); }
		void IConnectionListener.OnConnected(byte[] bArr, string str, string str2, string str3, bool[] zArr) { StoreBody(bArr, str, str2, str3, zArr); }
		void IConnectionListener.OnDisconnected(string str) { AddHeader(str); }
		void IConnectionListener.OnTransfer(int i) { OnFinish(i); }
		void IConnectionListener.OnStartTransfer(string str, int i, string str2) { OnStart(str, i, str2); }
		void IConnectionListener.OnData(int i, long j, int i2, byte[] bArr) { OnChunk(i, j, i2, bArr); }
	}

	/// <summary>The listener's slots under the names HttpTestClient calls them by on another listener.</summary>
	internal static class ConnectionListenerForms
	{
		public static void OnHeaderLine(this IConnectionListener l, string a, int b, string c) { l.OnHeader(a, b, c); }
		public static void OnInfo(this IConnectionListener l, int a, string b) { l.OnError(a, b); }
		public static void OnData(this IConnectionListener l, string a, string b) { l.OnRedirect(a, b); }
		public static void OnReset(this IConnectionListener l, string a, bool[] b) { l.OnCertificate(a, b); }
		public static void AddCookie(this IConnectionListener l, string a, string b, string c, string d, string e, bool f) { l.OnConnected(a, b, c, d, e, f); }
		public static void StoreBody(this IConnectionListener l, byte[] a, string b, string c, string d, bool[] e) { l.OnConnected(a, b, c, d, e); }
		public static void AddHeader(this IConnectionListener l, string a) { l.OnDisconnected(a); }
		public static void OnFinish(this IConnectionListener l, int a) { l.OnTransfer(a); }
		public static void OnStart(this IConnectionListener l, string a, int b, string c) { l.OnStartTransfer(a, b, c); }
		public static void OnChunk(this IConnectionListener l, int a, long b, int c, byte[] d) { l.OnData(a, b, c, d); }
	}

	/// <summary>An error of a component wrapper, around the component's own error.</summary>
	internal class ProviderWrapperException : ConnectorException
	{
		public ProviderWrapperException(ProviderException inner) : base("", inner.Message, inner)
		{
		}
	}

	/// <summary>The owners the document cores report to (JsonDocumentWrapper, XmlDocumentWrapper); no caller here listens to their events.</summary>
	internal interface IJsonDocumentOwner
	{
	}

	internal interface IXmlDocumentOwner
	{
	}

	/// <summary>What a JsonDocumentWrapper hands its events to.</summary>
	internal interface IJsonDocumentListener
	{
		void b(byte[] data);
		void b(int code, string message);
		void h(string name, int code, string message);
		void C(int code, string message);
		void C(string message);
		void f(int code, string message);
		void r(string name, string value);
		void f(string message);
		void i(string name, bool[] flags);
		void h(string value1, string value2, string value3, string value4, string value5, bool flag);
		void r(string name);
		void D(string name, int code, string message);
	}

	/// <summary>What a XmlDocumentWrapper hands its events to.</summary>
	internal interface IXmlDocumentListener
	{
		void Ye(byte[] data);
		void Yd(string text);
		void c(string value1, string value2, string value3, bool flag);
		void Yl(string message);
		void Fx(int code, string message);
		void FI(string name, string[] values);
		void Yw(string name);
		void Ya(string name);
		void Yn(string name);
		void Fz(string name, string value);
		void e(string value1, string value2, string value3, bool flag);
		void PK(string name, string value);
	}

	/// <summary>
	/// A JSON document with a cursor (the JsonDocumentWrapper's core): M reads the text, R moves the cursor to
	/// a path ("/" the root, "/[2]" its second child, a name its first child of that name), i gives the
	/// path, E the name of the element there (the root is "json", an array item takes its array's name),
	/// W its value as written (strings without quotes; "" for an object or array), q its children.
	/// The other setters keep settings no caller reads.
	/// </summary>
	internal sealed class JsonDocumentCore : IDisposable
	{
		private readonly Hashtable settings = new Hashtable();
		private JsonNode root;
		private JsonNode current;
		private string path = "";

		public JsonDocumentCore(IJsonDocumentOwner owner, IJsonDocumentOwner events)
		{
		}

		public void Gz(string value) { settings["Gz"] = value; }
		public void GY(string value) { settings["GY"] = value; }
		public void GH(int value) { settings["GH"] = value; }
		public void h(bool value) { settings["h"] = value; }
		public void Id(int value) { settings["Id"] = value; }
		public void D(string value) { settings["D"] = value; }
		public void GM(string value) { settings["GM"] = value; }
		public void Hw(int value) { settings["Hw"] = value; }
		public void IX(long value) { settings["IX"] = value; }
		public void GB(string value) { settings["GB"] = value; }
		public void GP(string value) { settings["GP"] = value; }
		public void X(string value) { settings["X"] = value; }

		public void M(string text)
		{
			int position = 0;
			root = JsonNode.Parse(text ?? "", ref position, "json");
			current = root;
			path = "/";
		}

		public void R(string value)
		{
			path = value;
			if (root == null || string.IsNullOrEmpty(value))
			{
				current = root;
				return;
			}
			current = (JsonNode)DocumentPath.Walk(root, value, n => ((JsonNode)n).Children, n => ((JsonNode)n).Name);
		}

		public string i() { return path; }
		public string E() { return Current().Name; }
		public string W() { return Current().Value; }
		public IList q() { return Current().Children; }

		public void Dispose()
		{
			root = current = null;
		}

		private JsonNode Current()
		{
			if (current == null) throw new ProviderException("", "No JSON document has been read.");
			return current;
		}
	}

	/// <summary>An element of a JSON document: its name, its value as written, its children.</summary>
	internal sealed class JsonNode
	{
		internal string Name;
		internal string Value = "";
		internal readonly ArrayList Children = new ArrayList();

		internal static JsonNode Parse(string text, ref int position, string name)
		{
			JsonNode node = new JsonNode { Name = name };
			Skip(text, ref position);
			if (position >= text.Length) throw Bad(position);
			char c = text[position];
			if (c == '{')
			{
				position++;
				Skip(text, ref position);
				if (Peek(text, position) == '}') { position++; return node; }
				while (true)
				{
					Skip(text, ref position);
					string key = ReadString(text, ref position);
					Skip(text, ref position);
					if (Peek(text, position) != ':') throw Bad(position);
					position++;
					node.Children.Add(Parse(text, ref position, key));
					Skip(text, ref position);
					char next = Peek(text, position++);
					if (next == '}') return node;
					if (next != ',') throw Bad(position - 1);
				}
			}
			if (c == '[')
			{
				position++;
				Skip(text, ref position);
				if (Peek(text, position) == ']') { position++; return node; }
				while (true)
				{
					node.Children.Add(Parse(text, ref position, name));
					Skip(text, ref position);
					char next = Peek(text, position++);
					if (next == ']') return node;
					if (next != ',') throw Bad(position - 1);
				}
			}
			if (c == '"')
			{
				node.Value = ReadString(text, ref position);
				return node;
			}
			int start = position;
			while (position < text.Length && ",}] \t\r\n".IndexOf(text[position]) < 0) position++;
			if (position == start) throw Bad(position);
			node.Value = text.Substring(start, position - start);
			return node;
		}

		private static string ReadString(string text, ref int position)
		{
			if (Peek(text, position) != '"') throw Bad(position);
			StringBuilder value = new StringBuilder();
			position++;
			while (position < text.Length && text[position] != '"')
			{
				char c = text[position++];
				if (c == '\\' && position < text.Length)
				{
					char e = text[position++];
					switch (e)
					{
						case 'n': value.Append('\n'); break;
						case 'r': value.Append('\r'); break;
						case 't': value.Append('\t'); break;
						case 'b': value.Append('\b'); break;
						case 'f': value.Append('\f'); break;
						case 'u':
							value.Append((char)int.Parse(text.Substring(position, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture));
							position += 4;
							break;
						default: value.Append(e); break;
					}
				}
				else
				{
					value.Append(c);
				}
			}
			if (position >= text.Length) throw Bad(position);
			position++;
			return value.ToString();
		}

		private static void Skip(string text, ref int position)
		{
			while (position < text.Length && char.IsWhiteSpace(text[position])) position++;
		}

		private static char Peek(string text, int position)
		{
			return position < text.Length ? text[position] : '\0';
		}

		private static ProviderException Bad(int position)
		{
			return new ProviderException("", "Invalid JSON at position " + position + ".");
		}
	}

	/// <summary>Follows a cursor path ("/[2]/name/name[3]") from a document's top.</summary>
	internal static class DocumentPath
	{
		internal static object Walk(object top, string path, Func<object, IList> children, Func<object, string> name)
		{
			object node = top;
			foreach (string step in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
			{
				string stepName = step;
				int index = 1;
				int bracket = step.IndexOf('[');
				if (bracket >= 0 && step.EndsWith("]"))
				{
					stepName = step.Substring(0, bracket);
					index = int.Parse(step.Substring(bracket + 1, step.Length - bracket - 2), CultureInfo.InvariantCulture);
				}
				object found = null;
				int seen = 0;
				foreach (object child in children(node))
				{
					if (stepName.Length == 0 || stepName == name(child))
					{
						if (++seen == index) { found = child; break; }
					}
				}
				if (found == null) throw new ProviderException("", "The path " + path + " does not name an element.");
				node = found;
			}
			return node;
		}
	}

	/// <summary>An item of the namespace list of an XML element: prefix (C) and URI (V).</summary>
	internal sealed class ItemRecord
	{
		private readonly string prefix, uri;
		internal ItemRecord(string prefix, string uri) { this.prefix = prefix; this.uri = uri; }
		public string C() { return prefix; }
		public string V() { return uri; }
	}

	/// <summary>An attribute of an XML element: name (V), namespace URI (t), prefix (y), value (f).</summary>
	internal sealed class MemberRecord
	{
		private readonly XmlAttribute attribute;
		internal MemberRecord(XmlAttribute attribute) { this.attribute = attribute; }
		public string V() { return attribute.LocalName; }
		public string t() { return attribute.NamespaceURI; }
		public string y() { return attribute.Prefix; }
		public string f() { return attribute.Value; }
	}

	/// <summary>A child element of an XML element: name (h), namespace URI (D), prefix (s), text (p).</summary>
	internal sealed class ColumnRecord
	{
		private readonly XmlElement element;
		internal ColumnRecord(XmlElement element) { this.element = element; }
		public string h() { return element.LocalName; }
		public string D() { return element.NamespaceURI; }
		public string s() { return element.Prefix; }
		public string p() { return XmlDocumentCore.TextOf(element); }
	}

	/// <summary>
	/// An XML document with a cursor (the XmlDocumentWrapper's core): V reads the text, Dh moves the cursor to
	/// a path ("/[1]" the top element, then "/[n]" the n-th child element or a name), So gives the path;
	/// at the cursor N is the element's local name, SS its prefix, SV its namespace URI, Sa its own text,
	/// G its XML, Z the path of its parent; M its attributes, U its child elements, L the namespaces
	/// declared on it. W reads or sets a setting ("Name" or "Name=value"); h forgets the document.
	/// </summary>
	internal sealed class XmlDocumentCore : IDisposable
	{
		private readonly Hashtable settings = new Hashtable(StringComparer.OrdinalIgnoreCase);
		private bool enabled = true;
		private XmlDocument document;
		private XmlElement current;
		private string path = "";

		public XmlDocumentCore(IXmlDocumentOwner owner, IXmlDocumentOwner events)
		{
		}

		public void f(bool value) { enabled = value; }
		public void L(bool value) { settings["L"] = value; }
		public void p(bool value) { settings["p"] = value; }

		public void V(string text)
		{
			if (!enabled) throw new ProviderException("", "The parser is not enabled.");
			document = new XmlDocument { PreserveWhitespace = false };
			document.LoadXml(text ?? "");
			current = document.DocumentElement;
			path = "/[1]";
		}

		public void Dh(string value)
		{
			path = value ?? "";
			if (document == null || path.Length == 0) return;
			current = (XmlElement)DocumentPath.Walk(document, path, ElementsOf, n => ((XmlElement)n).LocalName);
		}

		public string So() { return path; }
		public string N() { return Current().LocalName; }
		public string SS() { return Current().Prefix; }
		public string SV() { return Current().NamespaceURI; }
		public string Sa() { return TextOf(Current()); }
		public string G() { return Current().OuterXml; }

		public string Z()
		{
			int last = path.LastIndexOf('/');
			return last <= 0 ? "/" : path.Substring(0, last);
		}

		public IList M()
		{
			ArrayList list = new ArrayList();
			foreach (XmlAttribute attribute in Current().Attributes)
			{
				if (attribute.Prefix != "xmlns" && attribute.Name != "xmlns") list.Add(new MemberRecord(attribute));
			}
			return list;
		}

		public IList U()
		{
			ArrayList list = new ArrayList();
			foreach (object child in ElementsOf(Current())) list.Add(new ColumnRecord((XmlElement)child));
			return list;
		}

		public IList L()
		{
			ArrayList list = new ArrayList();
			foreach (XmlAttribute attribute in Current().Attributes)
			{
				if (attribute.Prefix == "xmlns") list.Add(new ItemRecord(attribute.LocalName, attribute.Value));
				else if (attribute.Name == "xmlns") list.Add(new ItemRecord("", attribute.Value));
			}
			return list;
		}

		public string W(string setting)
		{
			int equals = setting.IndexOf('=');
			if (equals < 0) return settings[setting] as string ?? "";
			settings[setting.Substring(0, equals).Trim()] = setting.Substring(equals + 1).Trim();
			return "";
		}

		public void h()
		{
			document = null;
			current = null;
			path = "";
		}

		public void Dispose()
		{
			h();
		}

		internal static string TextOf(XmlElement element)
		{
			StringBuilder text = new StringBuilder();
			foreach (XmlNode node in element.ChildNodes)
			{
				if (node is XmlText || node is XmlCDataSection || node is XmlSignificantWhitespace) text.Append(node.Value);
			}
			return text.ToString();
		}

		private static IList ElementsOf(object node)
		{
			ArrayList list = new ArrayList();
			foreach (XmlNode child in ((XmlNode)node).ChildNodes)
			{
				if (child is XmlElement) list.Add(child);
			}
			return list;
		}

		private XmlElement Current()
		{
			if (current == null) throw new ProviderException("", "No XML document has been read.");
			return current;
		}
	}

	/// <summary>The log file of a request tag: D writes a formatted line, h a text, each with the time.</summary>
	internal sealed class LogManager
	{
		private readonly string file;

		private LogManager(string file)
		{
			this.file = file;
		}

		public static LogManager D(string file)
		{
			return new LogManager(file);
		}

		public void D(int level, string format, params object[] args)
		{
			h(level, string.Format(CultureInfo.InvariantCulture, format, args));
		}

		public void h(int level, string text)
		{
			lock (typeof(LogManager))
			{
				File.AppendAllText(file, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "\t" + level + "\t" + text + Environment.NewLine);
			}
		}
	}

	/// <summary>
	/// Decides whether a server certificate is accepted (E): without an sslcert setting the component's
	/// own decision stands; "*" accepts any; otherwise the certificate must match it, given as a PEM or
	/// base64 certificate, a file holding one, its public key, or its MD5 or SHA-1 thumbprint.
	/// </summary>
	internal static class CertificateHelper
	{
		public static bool E(ActionContext context, byte[] certificate, bool accepted)
		{
			string wanted = context == null ? null : context.Bm("sslcert");
			if (StringHelper.Df(wanted)) return accepted;
			wanted = wanted.Trim();
			if (wanted == "*") return true;
			if (certificate == null) return false;
			if (File.Exists(wanted)) wanted = File.ReadAllText(wanted).Trim();
			string print = wanted.Replace(" ", "").Replace(":", "");
			using (SHA1 sha1 = SHA1.Create())
			using (MD5 md5 = MD5.Create())
			{
				if (string.Equals(print, Hex(sha1.ComputeHash(certificate)), StringComparison.OrdinalIgnoreCase)) return true;
				if (string.Equals(print, Hex(md5.ComputeHash(certificate)), StringComparison.OrdinalIgnoreCase)) return true;
			}
			string body = Regex.Replace(wanted, "-----[^-]+-----|\\s", "");
			if (body.Length == 0) return false;
			byte[] given;
			try { given = Convert.FromBase64String(body); } catch (FormatException) { return false; }
			X509Certificate2 cert = new X509Certificate2(certificate);
			return Same(given, certificate) || Same(given, cert.GetPublicKey()) || Same(given, cert.PublicKey.EncodedKeyValue.RawData);
		}

		private static string Hex(byte[] bytes)
		{
			return BitConverter.ToString(bytes).Replace("-", "");
		}

		private static bool Same(byte[] a, byte[] b)
		{
			if (a.Length != b.Length) return false;
			for (int i = 0; i < a.Length; i++) if (a[i] != b[i]) return false;
			return true;
		}
	}

	/// <summary>The helpers the request client calls.</summary>
	internal static partial class StringHelper
	{
		/// <summary>Whether the error event leaves the status it reports unrecorded (D); nothing sets it here.</summary>
		internal static bool ErrorsLeaveStatus;

		public static bool D()
		{
			return ErrorsLeaveStatus;
		}

		/// <summary>A text's bytes in an encoding (Dm) and bytes as text (DE); UTF-8 when none is named.</summary>
		public static byte[] Dm(string value, string encoding)
		{
			return EncodingOf(encoding).GetBytes(value ?? "");
		}

		public static string DE(byte[] value, string encoding)
		{
			return value == null ? null : EncodingOf(encoding).GetString(value);
		}

		/// <summary>Bytes as UTF-8 text, for the log (Tc).</summary>
		public static string Tc(byte[] value)
		{
			return Encoding.UTF8.GetString(value);
		}

		/// <summary>A text split at each separator (DO, DL), empty parts kept.</summary>
		public static string[] DO(string value, string separator)
		{
			return string.IsNullOrEmpty(separator) ? new[] { value } : value.Split(new[] { separator }, StringSplitOptions.None);
		}

		public static string[] DL(string value, char separator)
		{
			return value.Split(separator);
		}

		/// <summary>An integer text (DX).</summary>
		public static int DX(string value)
		{
			return int.Parse(value.Trim(), CultureInfo.InvariantCulture);
		}

		/// <summary>Each match of a pattern replaced (f).</summary>
		public static string f(string value, string pattern, string replacement)
		{
			return Regex.Replace(value ?? "", pattern, replacement);
		}

		/// <summary>The stream the context holds under a name, or the file of that path (h).</summary>
		public static Stream h(ActionContext context, string name)
		{
			object value = context.GetObject(name);
			if (value is Stream) return (Stream)value;
			if (value is byte[]) return new MemoryStream((byte[])value);
			return File.OpenRead(name);
		}

		/// <summary>The bytes the context holds under a name, or of the file of that path (V).</summary>
		public static byte[] V(ActionContext context, string name)
		{
			object value = context.GetObject(name);
			if (value is byte[]) return (byte[])value;
			if (value is Stream)
			{
				MemoryStream copy = new MemoryStream();
				((Stream)value).CopyTo(copy);
				return copy.ToArray();
			}
			return File.ReadAllBytes(name);
		}

		private static Encoding EncodingOf(string name)
		{
			return string.IsNullOrEmpty(name) ? new UTF8Encoding(false) : Encoding.GetEncoding(name);
		}
	}
}

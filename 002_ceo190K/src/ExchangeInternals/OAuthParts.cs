using System;
using System.Collections.Generic;
using System.Globalization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Web.Script.Serialization;

namespace ceo190K {
	/// <summary>
	/// A JSON document as a tree (the OAuth utilities' JSON object): Parse reads it, Select selects a path
	/// ("/" the root, "/name" a member), MemberCount counts the selected node's members, MemberName names one,
	/// SelectedPath is the selected path, NodeType its type (OBJECT, ARRAY, STRING, NUMBER, BOOLEAN, NULL),
	/// NodeName its name and NodeValue its value; Reset starts over.
	/// </summary>
	internal class JsonTree {
		private object root;
		private object node;
		private string path = "";

		public void Reset() { root = node = null; path = ""; }
		/// <summary>Whether to keep the text as it is, and a "Name=Value" setting: values are read as text either way.</summary>
		public void M(bool value) { }
		public void H(string setting) { }
		public void Parse(string text) {
			root = node = new JavaScriptSerializer().DeserializeObject(text);
			path = "";
		}
		public void Select(string xpath) {
			path = xpath == "/" ? "" : xpath.TrimEnd('/');
			node = root;
			foreach (string part in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries)) {
				IDictionary<string, object> map = node as IDictionary<string, object>;
				object child;
				node = map != null && map.TryGetValue(part, out child) ? child : null;
			}
		}
		public int MemberCount() {
			IDictionary<string, object> map = node as IDictionary<string, object>;
			return map == null ? 0 : map.Count;
		}
		public string SelectedPath() { return path; }
		public string MemberName(int index) {
			int i = 0;
			foreach (string key in ((IDictionary<string, object>)node).Keys) {
				if (i++ == index) return key;
			}
			return null;
		}
		public string NodeType() {
			if (node == null) return "NULL";
			if (node is IDictionary<string, object>) return "OBJECT";
			if (node is object[]) return "ARRAY";
			if (node is bool) return "BOOLEAN";
			if (node is string) return "STRING";
			return "NUMBER";
		}
		public string NodeName() { return path.Substring(path.LastIndexOf('/') + 1); }
		public string NodeValue() {
			if (node is string) return (string)node;
			if (node is bool) return (bool)node ? "true" : "false";
			if (node is IDictionary<string, object> || node is object[]) return new JavaScriptSerializer().Serialize(node);
			return Convert.ToString(node, CultureInfo.InvariantCulture);
		}
	}
}

namespace ceo190K {
	/// <summary>An OAuth parameter: its name, value and whether it goes with the request.</summary>
	internal class OAuthParameter {
		private readonly string name;
		private string value;
		private readonly bool request;

		public OAuthParameter(string name, string value) : this(name, value, true) { }
		public OAuthParameter(string name, string value, bool request) {
			this.name = name;
			this.value = value;
			this.request = request;
		}
		public string GetName() { return name; }
		public string GetValue() { return value; }
		public void SetValue(string newValue) { value = newValue; }
		public bool IsRequestParameter() { return request; }
	}

	/// <summary>HMAC: PrepareKey gives the key of a hash (hashed when longer than a block), ComputeMac the MAC of data under it.</summary>
	internal static class HmacSha1 {
		public static byte[] PrepareKey(HashAlgorithm hash, byte[] key) {
			return key.Length > 64 ? hash.ComputeHash(key) : key;
		}
		public static byte[] ComputeMac(HashAlgorithm hash, byte[] key, byte[] data) {
			using (HMAC mac = hash is SHA256 ? (HMAC)new HMACSHA256(key) : new HMACSHA1(key)) {
				return mac.ComputeHash(data);
			}
		}
	}

	/// <summary>
	/// Signs text with the RSA key of a certificate (RSA-SHA1): B the text, H the hash (0 SHA-1),
	/// T the store (a PFX file or a system store name), m its type, r its password, V the subject
	/// ("*" the first with a private key); j signs, p gives the signature. T() starts over.
	/// </summary>
	internal class RsaSha1Signer {
		private string data = "";
		private string store = "MY";
		private string storeType = "USER";
		private string password = "";
		private string subject = "*";
		private byte[] signature;

		public void B(string text) { data = text ?? ""; }
		/// <summary>The hash of the signature: 0, SHA-1, the one RSA-SHA1 signs with.</summary>
		public void H(int hash) { }
		public void T() { data = ""; signature = null; }
		public void T(string name) { store = AL.DefaultIfEmpty(name, "MY"); }
		public void m(string type) { storeType = AL.DefaultIfEmpty(type, "USER"); }
		public void r(string secret) { password = secret ?? ""; }
		public void V(string name) { subject = AL.DefaultIfEmpty(name, "*"); }

		public void j() {
			X509Certificate2 certificate = Certificate();
			if (certificate == null) {
				throw OAuthErrors.Create("OAuthException", "The certificate {0} was not found in {1}.", subject, store);
			}
			RSA key = certificate.GetRSAPrivateKey();
			signature = key.SignData(Encoding.UTF8.GetBytes(data), HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1);
		}

		public byte[] p() { return signature; }

		private X509Certificate2 Certificate() {
			if (storeType.StartsWith("PFX", StringComparison.OrdinalIgnoreCase)) {
				return storeType.Equals("PFXBLOB", StringComparison.OrdinalIgnoreCase)
					? new X509Certificate2(Convert.FromBase64String(store), password, X509KeyStorageFlags.Exportable)
					: new X509Certificate2(store, password, X509KeyStorageFlags.Exportable);
			}
			X509Store system = new X509Store(store, storeType.Equals("MACHINE", StringComparison.OrdinalIgnoreCase) ? StoreLocation.LocalMachine : StoreLocation.CurrentUser);
			system.Open(OpenFlags.ReadOnly);
			try {
				foreach (X509Certificate2 certificate in system.Certificates) {
					if (certificate.HasPrivateKey && (subject == "*" || certificate.Subject.IndexOf(subject, StringComparison.OrdinalIgnoreCase) >= 0)) {
						return certificate;
					}
				}
			} finally {
				system.Close();
			}
			return null;
		}
	}

	internal static partial class AL {
		/// <summary>A one-time value for a request (a GUID without dashes).</summary>
		public static string NewNonce() { return Guid.NewGuid().ToString("N"); }

		/// <summary>Percent-encodes a value (RFC 3986), with upper-case hex when asked.</summary>
		public static string PercentEncode(string value, bool upper) {
			string encoded = Uri.EscapeDataString(value ?? "");
			return upper ? encoded : System.Text.RegularExpressions.Regex.Replace(encoded, "%[0-9A-F]{2}", m => m.Value.ToLowerInvariant());
		}

		/// <summary>A percent-encoded value read back.</summary>
		public static string PercentDecode(string value) { return Uri.UnescapeDataString(value ?? ""); }

		/// <summary>Text as UTF-8 bytes.</summary>
		public static byte[] Utf8Bytes(string value) { return Encoding.UTF8.GetBytes(value ?? ""); }

		/// <summary>Text as base64 (of its UTF-8 bytes).</summary>
		public static string Utf8Base64(string value) { return Convert.ToBase64String(Utf8Bytes(value)); }
	}
}

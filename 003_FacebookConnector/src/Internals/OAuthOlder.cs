using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace FacebookConnector
{
	/// <summary>The base of the older HTTP request classes (OAuthHttpRequest).</summary>
	internal abstract class RequestBase
	{
	}

	/// <summary>An error of the older HTTP request classes.</summary>
	internal class HttpClientException : Exception
	{
		public HttpClientException(string message) : base(message)
		{
		}

		public HttpClientException(Exception inner) : base(inner.Message, inner)
		{
		}
	}

	/// <summary>
	/// Signs data with the private key of a certificate (the JWT assertion): h sets the hash
	/// (2: SHA-256, 1: SHA-1), X the key, D the data; s signs and p gives the signature.
	/// </summary>
	internal sealed class JwtSigner
	{
		private int hash = 2;
		private SigningKey key;
		private byte[] data;
		private byte[] signature;

		public JwtSigner(object owner, object context)
		{
		}

		public void h(int value) { hash = value; }
		public void X(SigningKey value) { key = value; }
		public void D(byte[] value) { data = value; }
		public byte[] p() { return signature; }

		public void s()
		{
			using (RSA rsa = key.Certificate().GetRSAPrivateKey())
			{
				if (rsa == null)
				{
					throw new HttpClientException("The certificate has no RSA private key.");
				}
				signature = rsa.SignData(data, hash == 1 ? HashAlgorithmName.SHA1 : HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
			}
		}
	}

	/// <summary>
	/// A key in a certificate store: the store type (as StringHelper.sT numbers them: 0 the user's
	/// store, 1 the machine's, 2 a PFX file, 3 a PFX blob in base64), the store, its password and the
	/// subject of the certificate ("*" the first one).
	/// </summary>
	internal class SigningKey
	{
		private readonly int storeType;
		private readonly string store;
		private readonly string password;
		private readonly string subject;

		public SigningKey(int storeType, string store, string password, string subject)
		{
			this.storeType = storeType;
			this.store = store;
			this.password = password;
			this.subject = subject;
		}

		/// <summary>The certificate with its private key.</summary>
		public X509Certificate2 Certificate()
		{
			X509Certificate2Collection certificates = new X509Certificate2Collection();
			switch (storeType)
			{
				case 0:
				case 1:
					X509Store x509 = new X509Store(store, storeType == 0 ? StoreLocation.CurrentUser : StoreLocation.LocalMachine);
					x509.Open(OpenFlags.ReadOnly);
					certificates.AddRange(x509.Certificates);
					x509.Close();
					break;
				case 2:
					certificates.Import(store, password, X509KeyStorageFlags.Exportable);
					break;
				case 3:
					certificates.Import(Convert.FromBase64String(store), password, X509KeyStorageFlags.Exportable);
					break;
				default:
					throw new HttpClientException("The certificate store type " + storeType + " is not supported for signing.");
			}
			foreach (X509Certificate2 certificate in certificates)
			{
				if (subject == "*" || certificate.Subject.IndexOf(subject, StringComparison.OrdinalIgnoreCase) >= 0)
				{
					return certificate;
				}
			}
			throw new HttpClientException("No certificate with the subject '" + subject + "' is in the store.");
		}
	}

	/// <summary>The helpers of the older OAuth classes.</summary>
	internal static partial class StringHelper
	{
		private static readonly string[] StoreTypes = { "USER", "MACHINE", "PFXFILE", "PFXBLOB", "JKSFILE", "JKSBLOB", "PEMKEY_FILE", "PEMKEY_BLOB", "PUBLIC_KEY_FILE", "PUBLIC_KEY_BLOB", "SSHPUBLIC_KEY_BLOB", "P7BFILE", "P7BBLOB", "SSHPUBLIC_KEY_FILE", "PPKFILE", "PPKBLOB", "XMLFILE", "XMLBLOB", "JWKFILE", "JWKBLOB" };

		/// <summary>The number of a certificate store type name, as KeyStoreWrapper numbers them; -1 for another name (sT).</summary>
		public static int sT(string name)
		{
			return name == null ? -1 : Array.IndexOf(StoreTypes, name.Trim().ToUpperInvariant());
		}

		/// <summary>The UTF-8 bytes of a text (Tf).</summary>
		public static byte[] Tf(string value)
		{
			return Encoding.UTF8.GetBytes(value ?? "");
		}

		/// <summary>Base64url without padding: of a text's UTF-8 bytes (TB), of bytes (TQ).</summary>
		public static string TB(string value)
		{
			return TQ(Tf(value));
		}

		public static string TQ(byte[] bytes)
		{
			return Convert.ToBase64String(bytes).TrimEnd('=').Replace('+', '-').Replace('/', '_');
		}

		/// <summary>A text escaped for a JSON string (DX); with quote set, also in quotes.</summary>
		public static string DX(string value, bool quote)
		{
			string quoted = XmlEmitter.Quote(value ?? "");
			return quote ? quoted : quoted.Substring(1, quoted.Length - 2);
		}

		/// <summary>An integer text, or the default (i).</summary>
		public static int i(string value, int defaultValue)
		{
			return Strings.xY(value, defaultValue);
		}

		/// <summary>URL encoding (Dc).</summary>
		public static string Dc(string value)
		{
			return Uri.EscapeDataString(value ?? "");
		}

		/// <summary>The text of a file (E): every caller passes a path (a file:// body, the test script, the runtime settings).</summary>
		public static string E(string path)
		{
			return System.IO.File.ReadAllText(path);
		}

		/// <summary>The values of the names of a row that fit a pattern with a * (Tj), keyed by the part the * stands for.</summary>
		public static CaseInsensitiveMap Tj(ColumnInfo row, string pattern)
		{
			CaseInsensitiveMap values = new CaseInsensitiveMap();
			int star = pattern.IndexOf('*');
			string prefix = star < 0 ? pattern : pattern.Substring(0, star);
			if (row != null)
			{
				foreach (string name in row.GetNames())
				{
					if (star < 0 ? Strings.EqualsIgnoreCase(name, pattern) : name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
					{
						values.y(name.Substring(prefix.Length), row.GetValue(name));
					}
				}
			}
			return values;
		}
	}

	/// <summary>The OAuth steps of the older operations: s writes the authorization URL of the settings (as AuthFlow.A does).</summary>
	internal static class OAuthExchange
	{
		public static string s(OAuthSettings settings, ActionContext context, bool withClient)
		{
			OAuthRequest request = new OAuthRequest();
			request.ClientId = settings.ClientId();
			request.Callback = settings.CallbackUrl();
			request.l(settings.authorizeUrl2());
			request.V(settings.Version());
			foreach (KeyValuePair<string, object> pair in settings.Params())
			{
				request.rc().O(pair.Key, pair.Value);
			}
			return AuthFlow.A(request, null, withClient);
		}
	}
}

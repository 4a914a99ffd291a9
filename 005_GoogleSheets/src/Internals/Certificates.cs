using System;
using System.Globalization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;

namespace GoogleSheets {
	/// <summary>Takes the certificates a certificate reader finds (AddCertificate), with its progress and messages.</summary>
	internal interface ICertificateSink {
		void OnCertificateReceived(byte[] certificate, string subject, string issuer, string status, int depth, int result);
		void AddCertificate(byte[] certificate, string subject, string issuer, string status, bool accepted);
		void OnProgress(int code, string message);
		void OnEvent(string name, int code, string message, int flags);
		void OnText(string text);
	}

	/// <summary>
	/// Reads certificates (SslValidator): S loads one from its bytes and gives its dates (m from, a
	/// to), issuer (Q), serial number (c), subject (o) and thumbprints (B SHA-1, V MD5, as hex); w or
	/// i give the data of a run (DER or PKCS#7 bytes, PEM text) that d reads, handing each
	/// certificate (or each PEM block that is no certificate, such as a public key) to the sink (A);
	/// N sets the kind of the data; k forgets the loaded certificate and the data.
	/// </summary>
	internal sealed class CertificateParser {
		private static readonly Regex Pem = new Regex("-----BEGIN ([A-Z0-9 ]+)-----(.*?)-----END \\1-----", RegexOptions.Singleline);
		private ICertificateSink sink;
		private X509Certificate2 certificate;
		private byte[] data;
		private string text;
		private int format;

		public CertificateParser() { }
		public CertificateParser(ICertificateSink sink) { this.sink = sink; }

		public void A(ICertificateSink value) { sink = value; }
		public void N(int value) { format = value; }
		public void w(byte[] value) { data = value; text = null; }
		public void i(string value) { text = value; data = null; }

		public void k() {
			certificate = null;
			data = null;
			text = null;
		}

		public void S(byte[] value) { certificate = new X509Certificate2(value); }

		public string m() { return certificate == null ? null : certificate.NotBefore.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture); }
		public string a() { return certificate == null ? null : certificate.NotAfter.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture); }
		public string Q() { return certificate == null ? null : certificate.Issuer; }
		public string c() { return certificate == null ? null : certificate.SerialNumber; }
		public string o() { return certificate == null ? null : certificate.Subject; }
		public string B() { return certificate == null ? null : certificate.Thumbprint; }

		public string V() {
			if (certificate == null) return null;
			using (MD5 md5 = MD5.Create()) return Hex(md5.ComputeHash(certificate.RawData));
		}

		/// <summary>Reads the data of the run: each certificate or PEM block goes to the sink.</summary>
		public void d() {
			if (text != null) {
				foreach (Match block in Pem.Matches(text)) {
					byte[] bytes = Convert.FromBase64String(Regex.Replace(block.Groups[2].Value, "\\s", ""));
					if (block.Groups[1].Value == "CERTIFICATE") Add(new X509Certificate2(bytes));
					else if (sink != null) sink.AddCertificate(bytes, "", "", "", true);
				}
				return;
			}
			if (data == null) return;
			X509Certificate2Collection chain = new X509Certificate2Collection();
			chain.Import(data);
			foreach (X509Certificate2 one in chain) Add(one);
		}

		private void Add(X509Certificate2 one) {
			if (sink != null) sink.AddCertificate(one.RawData, one.Subject, one.Issuer, "", true);
		}

		private static string Hex(byte[] bytes) {
			StringBuilder hex = new StringBuilder(bytes.Length * 2);
			foreach (byte b in bytes) hex.Append(b.ToString("X2", CultureInfo.InvariantCulture));
			return hex.ToString();
		}
	}
}

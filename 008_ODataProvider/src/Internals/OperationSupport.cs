using System;
using System.Collections.Generic;
using System.Security.Cryptography;

namespace ODataProvider
{
	internal static partial class StringHelper
	{
		private static readonly string[] certificateStoreTypes = { "USER", "MACHINE", "PFXFILE", "PFXBLOB", "JKSFILE", "JKSBLOB", "PEMKEY_FILE", "PEMKEY_BLOB", "PUBLIC_KEY_FILE", "PUBLIC_KEY_BLOB", "SSHPUBLIC_KEY_BLOB", "P7BFILE", "P7BBLOB", "SSHPUBLIC_KEY_FILE", "PPKFILE", "PPKBLOB", "XMLFILE", "XMLBLOB" };

		/// <summary>The number of a client certificate store type by name (USER 0, MACHINE 1, PFXFILE 2 ...); none given is USER, an unknown name -1.</summary>
		public static int WY(string name)
		{
			if (IsNullOrEmpty(name)) return 0;
			return Array.IndexOf(certificateStoreTypes, name.Trim().ToUpperInvariant());
		}

		/// <summary>The text as the log writes it: line breaks kept, other control characters left out.</summary>
		public static string WV(string text)
		{
			if (text == null) return "";
			System.Text.StringBuilder result = new System.Text.StringBuilder(text.Length);
			foreach (char c in text) if (!char.IsControl(c) || c == '\r' || c == '\n' || c == '\t') result.Append(c);
			return result.ToString();
		}

		/// <summary>The URL-encoded text decoded.</summary>
		public static string UrlDecode(string text) { return text == null ? null : Uri.UnescapeDataString(text.Replace("+", " ")); }

		/// <summary>The text as an integer, 0 when it is not one.</summary>
		public static int ToInt(string text) { return (int)BooleanParser.ParseLong(text); }

		/// <summary>
		/// Whether the provider runs on Google App Engine, where the operations must send through the
		/// platform's HTTP client and the file operations are refused (as their messages say). It doesn't.
		/// </summary>
		public static bool IsGoogleAppEngine() { return false; }

		// The names the list item listing (ListItemsActivity) calls these by.
		public static bool usePlatformHttpClient() { return IsGoogleAppEngine(); }
		public static void preparePlatformHttpClient(CommandArguments args, object listener) { ApplyCertificateFilter(args, listener); }
		public static string toText(string value) { return value ?? ""; }
		public static int toInt(string value) { return ToInt(value); }
		public static string format(string text, string[] values) { return Format(text, values); }
		public static bool toBoolean(string value, bool defaultValue) { return ToBool(value, defaultValue); }
		public static string valueOf(string value) { return value; }

		/// <summary>
		/// Prepares the framework's HTTP client for the operation: the server certificate is checked
		/// against the operation's sslcert input (CertificateFilter) for the requests that follow.
		/// </summary>
		public static void ApplyCertificateFilter(CommandArguments args, object listener)
		{
			string accepted = args == null ? null : args.GetVariable("sslcert");
			if (IsNullOrEmpty(accepted)) return;
			System.Net.ServicePointManager.ServerCertificateValidationCallback = (sender, certificate, chain, errors) =>
				CertificateFilter.AcceptsCertificate(args, certificate == null ? null : certificate.GetRawCertData(), errors == System.Net.Security.SslPolicyErrors.None);
		}
	}

	/// <summary>
	/// The server certificate check of an operation: its sslcert input names the certificate to take.
	/// Also the base of the HTTP operations (HttpGetCommand, HttpPostCommand): q runs the request
	/// (ProcessRequest) on the arguments, kept in N.
	/// </summary>
	internal abstract class CertificateFilter
	{
		/// <summary>The arguments of the running request.</summary>
		protected internal CommandArguments N;

		/// <summary>Runs the request on the arguments.</summary>
		public void q(CommandArguments args) { this.ProcessRequest(args); }

		protected abstract void ProcessRequest(CommandArguments args);

		/// <summary>
		/// Whether the server certificate is taken: "*" takes any; TRUSTED (or none) keeps the
		/// platform's answer; else the certificate must be the one given as PEM or base64, or match
		/// its SHA-1 or MD5 thumbprint (hex, colons or spaces allowed).
		/// </summary>
		public static bool AcceptsCertificate(CommandArguments args, byte[] certificate, bool accepted)
		{
			return AcceptsCertificate(args == null ? null : args.GetVariable("sslcert"), null, certificate, accepted);
		}

		/// <summary>AcceptsCertificate under the name the list item listing (ListItemsActivity) calls.</summary>
		public static bool displayimage(CommandArguments args, byte[] certificate, bool accepted) { return AcceptsCertificate(args, certificate, accepted); }

		/// <summary>The same check against the certificate setting given (the log file is not written).</summary>
		public static bool AcceptsCertificate(string wanted, string logFile, byte[] certificate, bool accepted)
		{
			if (StringHelper.IsNullOrEmpty(wanted) || string.Equals(wanted.Trim(), "TRUSTED", StringComparison.OrdinalIgnoreCase)) return accepted;
			if (wanted.Trim() == "*") return true;
			if (certificate == null) return false;
			string body = wanted.Replace("-----BEGIN CERTIFICATE-----", "").Replace("-----END CERTIFICATE-----", "").Replace("\r", "").Replace("\n", "").Trim();
			try { if (Convert.ToBase64String(certificate) == body) return true; } catch (FormatException) { }
			string hex = wanted.Replace(":", "").Replace(" ", "").Trim();
			using (SHA1 sha1 = SHA1.Create()) if (string.Equals(BitConverter.ToString(sha1.ComputeHash(certificate)).Replace("-", ""), hex, StringComparison.OrdinalIgnoreCase)) return true;
			using (MD5 md5 = MD5.Create()) if (string.Equals(BitConverter.ToString(md5.ComputeHash(certificate)).Replace("-", ""), hex, StringComparison.OrdinalIgnoreCase)) return true;
			return false;
		}
	}

	/// <summary>The inputs every operation of a provider alias takes, for its description.</summary>
	internal static class DescriptionBuilder
	{
		/// <summary>The description elements of the inputs common to the alias's operations (none beyond the schemas the operations add).</summary>
		public static string CommonInputs(string alias) { return ""; }

		/// <summary>The description elements of a part of the alias's inputs (header:*, cookie:*): none beyond the schemas the operations add.</summary>
		public static string CommonInputs(string alias, string part) { return ""; }

		public static string build(string alias) { return CommonInputs(alias); }
	}

	/// <summary>The SharePoint Online security cookies kept per site by the online sign-in.</summary>
	internal static class CookieFactory
	{
		private static readonly Dictionary<string, string> cookies = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		/// <summary>The cookies kept for the site, "" when it has none (no online sign-in reached it).</summary>
		public static string tH(string siteUrl)
		{
			lock (cookies)
			{
				string value;
				return cookies.TryGetValue(siteUrl ?? "", out value) ? value : "";
			}
		}
	}

	/// <summary>
	/// Runs a request script of the operations and keeps its result item or its error. The script
	/// runtime is not part of this provider, so every request ends in an error that says so.
	/// </summary>
	internal sealed class QueryRunner
	{
		private Exception error;
		private BuilderState result = new BuilderState();

		public void r(string request)
		{
			this.result = new BuilderState();
			this.error = new ClientException("The request cannot be run: there is no script runtime. " + request);
		}

		/// <summary>The error of the last request, or null.</summary>
		public Exception b() { return this.error; }

		/// <summary>The result item of the last request.</summary>
		public BuilderState q() { return this.result; }
	}
}

using System;
using System.Globalization;

namespace GoogleSheets {
	/// <summary>The language the messages are given in (the connection sets "en").</summary>
	internal static class MessageResources {
		private static string language = "en";
		public static void SetLanguage(string value) { language = value; }
		public static string GetLanguage() { return language; }
	}

	/// <summary>A catalog of message translations (ErrorMessages, DriveException).</summary>
	internal abstract class ErrorCatalogBase {
	}

	/// <summary>
	/// Formats the messages of a catalog and makes its errors. m is the language the catalogs
	/// hold translations for; messages are given in the language set, so they are formatted as
	/// written.
	/// </summary>
	internal static class CatalogMessageFormatter {
		public static readonly string m = "ja";

		public static string e(ErrorCatalogBase catalog, string format, params object[] args) {
			return args == null || args.Length == 0 ? format : string.Format(CultureInfo.InvariantCulture, format, args);
		}

		public static ApiException C(ErrorCatalogBase catalog, string code, string format, params object[] args) {
			return new ApiException(code, e(catalog, format, args));
		}
	}

	/// <summary>Formats messages and makes the provider's errors from them.</summary>
	internal static class MessageFormatter {
		public static string Format(string format, params object[] args) {
			return args == null || args.Length == 0 ? format : string.Format(CultureInfo.InvariantCulture, format, args);
		}
		public static ApiException CreateError(string code, string format, params object[] args) { return new ApiException(code, Format(format, args)); }
	}

	/// <summary>Formats a message given to a public class.</summary>
	internal static class Localizer {
		public static string Format(string format, params object[] args) { return MessageFormatter.Format(format, args); }
	}

	/// <summary>A request that cannot be made: a parameter is missing or the service refused it.</summary>
	internal class ParameterMissingException : ApiException {
		public ParameterMissingException(string message) : base("ParameterMissing", message) { }
		public ParameterMissingException(Exception inner) : base("ParameterMissing", inner == null ? null : inner.Message, inner) { }
	}
}

using System;

namespace ODataProvider
{
	/// <summary>A table of translated messages, keyed by the English text.</summary>
	internal interface LocalizableBase
	{
		/// <summary>The message in the language, or the key when it has no translation.</summary>
		string Localize(string language, string key);
	}

	/// <summary>
	/// The language messages are given in ("en" unless set) and the formatting of localized
	/// messages and errors. The tables translate to Japanese (C).
	/// </summary>
	internal static class Localizer
	{
		/// <summary>The language the message tables translate to.</summary>
		public const string C = "ja";

		/// <summary>The language the message tables translate to.</summary>
		public const string Language = C;

		private static string current = "en";

		/// <summary>Sets the language messages are given in.</summary>
		public static void G(string language) { current = string.IsNullOrEmpty(language) ? "en" : language; }

		/// <summary>Sets the language messages are given in.</summary>
		public static void b(string language) { G(language); }

		/// <summary>The message in the current language with its {n} places filled.</summary>
		public static string r(LocalizableBase table, string key, params object[] properties)
		{
			string message = table == null ? key : table.Localize(current, key);
			return properties == null || properties.Length == 0 ? message : string.Format(message, properties);
		}

		/// <summary>The message in the current language with its {n} places filled.</summary>
		public static string Format(LocalizableBase table, string key, params object[] properties) { return r(table, key, properties); }

		/// <summary>An error with the code and the localized message.</summary>
		public static CompileException H(LocalizableBase table, string code, string message, params object[] properties)
		{
			return new CompileException(code, r(table, message, properties));
		}
	}

	/// <summary>An error of an operation or of the part's own logic: a code and a description.</summary>
	internal class CompileException : Exception
	{
		private string code;

		public CompileException(string code, string message) : base(message)
		{
			this.code = code ?? "";
		}

		public CompileException(string code, string message, Exception cause) : base(message, cause)
		{
			this.code = code ?? "";
		}

		/// <summary>The code.</summary>
		public string G() { return this.code; }

		/// <summary>The code.</summary>
		public string a() { return this.code; }

		/// <summary>The code.</summary>
		public string GetCode() { return this.code; }

		/// <summary>The description.</summary>
		public string GetDescription() { return this.Message; }

		/// <summary>The error this one was raised over, or null.</summary>
		public Exception GetDetails() { return this.InnerException; }
	}
}

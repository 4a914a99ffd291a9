using System;

namespace GoogleCalendarProvider {
	/// <summary>
	/// An error raised by the part's operations and parsers: a code naming where it arose (such as
	/// "mirorel:StrFormat") and a message.
	/// </summary>
	internal class KeywordException : Exception {
		private readonly string code;
		public KeywordException(string code, string message) : base(message) { this.code = code; }
		public KeywordException(string code, string message, Exception inner) : base(message, inner) { this.code = code; }
		public string Code { get { return code; } }
		/// <summary>The message.</summary>
		public string w() { return Message; }
	}
}

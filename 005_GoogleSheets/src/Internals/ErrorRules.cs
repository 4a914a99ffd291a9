using System;

namespace GoogleSheets {
	/// <summary>The base of the readers of a service's error responses (ErrorResponseParser).</summary>
	internal abstract class ErrorHandlerBase {
	}

	/// <summary>
	/// An error response that is to be retried (the service's rate limit, 429): the rule that
	/// matched it (the response path, the value there, EQUALS or CONTAINS) and how often and after
	/// how long to retry. ListTablesOperation retries a request while this error comes back.
	/// </summary>
	internal class NotFoundError : ApiException {
		private string path;
		private string value;
		private string match = "EQUALS";
		private int maxRetries = -1;
		private int waitTime = -1;

		public NotFoundError(string message) : base("429", message) { }

		public void u(string value) { path = value; }
		public string h() { return path; }
		public void y(string value) { this.value = value; }
		public string E() { return value; }
		public void B(string value) { match = value; }
		public string GetMatch() { return match; }
		public void s(int value) { maxRetries = value; }
		public int GetMaxRetries() { return maxRetries; }
		public void F(int value) { waitTime = value; }
		public int GetWaitTime() { return waitTime; }

		public override string Message { get { return "[" + value + "] The service asked to retry the request (" + path + ")."; } }
	}
}

namespace GoogleCalendarProvider {
	/// <summary>
	/// What the part's operations share: the context they run in (b, also called
	/// oQueryResponseProtocol), where they write their rows, and the request settings (dqz, also
	/// called qspRequestVariables) they hand to the request executor: a copy of the context's
	/// input, so the connection's settings (token, proxy, certificate) reach the request.
	/// </summary>
	internal abstract partial class OperationBase {
		protected HttpClientHelper b;
		protected HttpHeaderSet dqz;

		protected HttpClientHelper oQueryResponseProtocol { get { return b; } }
		protected HttpHeaderSet qspRequestVariables { get { return dqz; } }

		/// <summary>Takes the context and copies its input into the request settings.</summary>
		protected void g(HttpClientHelper context) {
			b = context;
			dqz = context.getUri().copy();
		}

		protected void initialize(HttpClientHelper context) { g(context); }
	}
}

// Stands in for the schema-script runtime that the part's source lacks: a request's session is
// the part's operation context (HttpClientHelper). It runs an operation on a record (Xi), gives
// its input record as a writable row (dn) and its values as a command's parameters (U); a
// script procedure (bR) would need the script interpreter and is refused.
using System;

namespace GoogleCalendarProvider
{
	internal partial class HttpClientHelper : CommandSource
	{
		/// <summary>A context whose finished rows go to the handler.</summary>
		public HttpClientHelper(HttpHeaderSet input, IResultHandler handler) : this(input, handler, null, new ObjectDictionary()) { }

		/// <summary>Runs the operation with the record as its input.</summary>
		public void Xi(Document document, HttpHeaderSet record)
		{
			executeDocument(document, record);
		}

		/// <summary>The input record as a row that writes through to it.</summary>
		public HttpHeaderSet dn()
		{
			return new ExecutionGate(new HttpResponseWriter("", new MetadataRowSource(true, input.getColumnMap(), input.getValues(), null)), false);
		}

		/// <summary>Runs a script procedure: refused, the script interpreter isn't in this build.</summary>
		public void bR(string script)
		{
			throw new ApiException("CoreException", MessageFormatter.Format("The script [{0}] can't be run: the schema-script runtime is not part of this build.", script));
		}

		/// <summary>The input's values as named parameters.</summary>
		public ParameterSet U()
		{
			ParameterSet parameters = new ParameterSet();
			foreach (string name in input.getNames()) parameters[name] = input.getValue(name);
			return parameters;
		}
	}

	internal sealed partial class ExecutionGate
	{
		private bool writing;

		/// <summary>Marks the row as being written (true) or done (false).</summary>
		public void I(bool value) { writing = value; }

		public bool IsWriting() { return writing; }
	}
}

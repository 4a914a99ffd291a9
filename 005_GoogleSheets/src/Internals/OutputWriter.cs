using System;

namespace GoogleSheets {
	/// <summary>
	/// The base of the writers an HTTP response is handed to (ResponseWriter, AggregateDataHandler,
	/// CsvDataHandler, ...): the response handler makes one for the request (Request), calls
	/// Initialize, Attach with its listener, PostInitialize and CreateReader, then hands over the
	/// response headers (ProcessHeader) and the body text (WriteChars) and ends with Finish.
	/// LoadOpSettings reads the paths the response is read at from the request's settings item:
	/// the repeat and sub-repeat elements, the element map (path to column name) and the aggregate
	/// map; CreateReader makes the reader of the error responses (Reader) from the error paths.
	/// </summary>
	internal abstract class OutputWriter {
		protected internal IRequestContext Request;
		protected internal object Reader;
		protected internal int Mode;
		protected internal ExpressionList<string> RepeatElements = new ExpressionList<string>();
		protected internal ExpressionList<string> SubRepeatElements = new ExpressionList<string>();
		protected internal ObjectMap ElementMap = new ObjectMap();
		protected internal ObjectMap AggregateMap = new ObjectMap();
		/// <summary>The paths whose values are kept delimited (the feed readers map them as the element map).</summary>
		protected internal ObjectMap DelimitedMap = new ObjectMap();

		protected OutputWriter() { }

		/// <summary>A writer made for a request is initialized with it at once (its reader parts exist before the handler registers on them).</summary>
		protected OutputWriter(IRequestContext request) { Request = request; Initialize(request); }

		public abstract void ProcessHeader(string header);
		public abstract void Initialize(IRequestContext request);
		public abstract void Attach(object listener);
		public abstract void PostInitialize();
		public abstract void WriteChars(char[] text, int offset, int count);
		public abstract void Finish();

		public virtual void CreateReader() {
			Reader = new ErrorResponseParser(Request);
		}

		protected internal void LoadOpSettings(IRequestContext request) {
			if (Request == null) Request = request;
			RequestSettings settings = new RequestSettings();
			settings.LoadSettings(request.GetInputItem());
			RepeatElements.AddRange(settings.GetRepeatElements());
			SubRepeatElements.AddRange(settings.GetSubRepeatElements());
			Copy(settings.GetElementPaths(), ElementMap);
			Copy(settings.GetAggregatePaths(), AggregateMap);
		}

		private static void Copy(KeyIndexMap<string, string> paths, ObjectMap map) {
			foreach (System.Collections.Generic.KeyValuePair<string, string> path in paths) map.p(path.Key, path.Value);
		}
	}
}

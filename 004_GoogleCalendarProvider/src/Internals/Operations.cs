using System;
using System.Collections;

namespace GoogleCalendarProvider {
	/// <summary>
	/// An operation of the part: it runs against a context, reads its inputs there and hands each
	/// row it makes to the context.
	/// </summary>
	internal interface Document {
		string GetRootElement();
		void Execute(HttpClientHelper context);
	}

	/// <summary>
	/// Takes each row that an operation run through HttpClientHelper.executeDocument hands on.
	/// </summary>
	internal interface IResultHandler {
		void HandleRecord(HttpHeaderSet record);
	}

	/// <summary>
	/// Told of each row a response decoder completes; the row stands in the context's table row.
	/// </summary>
	internal interface IRowCallback {
		void onRow(HttpClientHelper context);
		void onRows(SimpleList<HttpHeaderSet> rows);
	}

	/// <summary>
	/// Told of the response of an HTTP transfer: its headers, then its body in pieces (code 1).
	/// </summary>
	internal interface IRequestCallback {
		void header(string name, string data);
		void body(int code, long length, int bufferSize, byte[] buffer);
	}

	/// <summary>
	/// Takes the characters that a CharsetDecoder decodes.
	/// </summary>
	internal interface ICharacterSink {
		void character(char[] buffer, int start, int end);
	}

	/// <summary>
	/// The context an operation runs in: its input record (the request settings), the row being
	/// filled, and where a finished row goes. An operation started with executeDocument fills the
	/// row of the context that started it; with a handler, each finished row is handed to the
	/// handler as that context's current row (the handler may change it and push it, or keep it),
	/// else the row goes to the starting context's rows. A context started by nobody keeps its
	/// rows in its own list.
	/// </summary>
	internal partial class HttpClientHelper {
		private HttpHeaderSet input;
		private HttpHeaderSet tableRow = new HttpHeaderSet();
		private readonly IResultHandler handler;
		private readonly HttpClientHelper parent;
		private readonly RecordList<HttpHeaderSet> rows = new RecordList<HttpHeaderSet>();
		private readonly ObjectDictionary objects;

		public HttpClientHelper(HttpHeaderSet input) : this(input, null, null, new ObjectDictionary()) { }

		private HttpClientHelper(HttpHeaderSet input, IResultHandler handler, HttpClientHelper parent, ObjectDictionary objects) {
			this.input = input ?? new HttpHeaderSet();
			this.handler = handler;
			this.parent = parent;
			this.objects = objects;
		}

		/// <summary>The input record; the HTTP settings of a request are read from it.</summary>
		public HttpHeaderSet getUri() { return input; }
		public HttpHeaderSet GetInputSet() { return input; }
		public string getValue(string name) { return input.getValue(name); }
		public string getValue(string name, int i) { return input.getValue(name, i); }
		public int getValueCount(string name) { return input.getValueCount(name); }

		/// <summary>The row being filled.</summary>
		public HttpHeaderSet getTableRow() { return parent != null ? parent.getTableRow() : tableRow; }
		public void setTableRow(HttpHeaderSet row) { if (parent != null) parent.setTableRow(row); else tableRow = row; }
		public void addColumn(string name, string value) { getTableRow().setValue(name, value); }
		public HttpHeaderSet newRow() { return new HttpHeaderSet(); }

		/// <summary>Hands the row on and starts a new one.</summary>
		public void next() {
			HttpHeaderSet row = getTableRow();
			if (handler != null) {
				handler.HandleRecord(row);
				if (getTableRow() == row) setTableRow(NextRow(row));
			} else if (parent != null) {
				parent.next();
			} else {
				tableRow = NextRow(row);
				rows.Add(row);
			}
		}

		/// <summary>A new row with the column map of the row before it.</summary>
		private static HttpHeaderSet NextRow(HttpHeaderSet row) {
			HttpHeaderSet next = new HttpHeaderSet();
			next.setColumnMap(row.getColumnMap());
			return next;
		}

		/// <summary>The rows this context kept.</summary>
		public RecordList<HttpHeaderSet> getRows() { return rows; }

		public object GetObject(string name) { return objects[name]; }
		public void SetObject(string name, object value) { objects[name] = value; }

		/// <summary>
		/// Runs an operation on the given input; the rows it finishes go to the handler, or without
		/// one to this context.
		/// </summary>
		public void executeDocument(Document document, HttpHeaderSet variables) { executeDocument(document, variables, null); }

		public void executeDocument(Document document, HttpHeaderSet variables, IResultHandler resultHandler) {
			HttpClientHelper child = new HttpClientHelper(variables, resultHandler, this, objects);
			document.Execute(child);
		}

		// The procedure-style names the operations use for the same members.
		public string GetInput(string name) { return getValue(name); }
		public void SetOutput(string name, string value) { addColumn(name, value); }
		public void PushOutput() { next(); }
		public HttpHeaderSet NewRecord() { return newRow(); }
	}
}

using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

namespace ceo190K {
	/// <summary>
	/// The OData layer's list: the part's list (SimpleList) with the members its callers use: V counts,
	/// H and j read an entry, W the last entry, Y inserts at a place, Sort takes an untyped comparer.
	/// </summary>
	internal class ODataList<T> : SimpleList<T> {
		public ODataList() { }
		public ODataList(int capacity) { Capacity = capacity; }
		public int V() { return Count; }
		public T H(int index) { return this[index]; }
		public T j(int index) { return this[index]; }
		public T W() { return Count == 0 ? default(T) : this[Count - 1]; }
		public void Y(T item, int index) { Insert(index, item); }
		public void Sort(IComparer comparer) { Sort((a, b) => comparer.Compare(a, b)); }
	}

	/// <summary>
	/// A property of an entity or complex type in a service's metadata: name (u), EDM type (e),
	/// nullable (T), max length (w), scale (x), precision (U), other attributes (M), whether it is
	/// in the key (D), required (a), a collection (P), its enum members (E), its complex or enum
	/// type (t) and the navigation that refers to it (d). As a comparer it orders by name.
	/// </summary>
	internal class EdmProperty : IComparer {
		public string u = "";
		public string e = "";
		public bool T = true;
		public string w = "";
		public int x = -1;
		public int U = -1;
		public TypedHashtable<string, string> M = new TypedHashtable<string, string>();
		public bool D = false;
		public bool a = false;
		public bool P = false;
		public ODataList<EdmAnnotation> E = null;
		public EdmComplexType t = null;
		public EdmNavigationProperty d = null;

		public int Compare(object first, object second) {
			return String.Compare(((EdmProperty)first).u, ((EdmProperty)second).u, StringComparison.OrdinalIgnoreCase);
		}
	}

	/// <summary>
	/// A referential constraint of a navigation or association: the principal and dependent roles
	/// (C, M), their names (J, u), the property and the property it refers to (p, F), and the
	/// association it belongs to (Q).
	/// </summary>
	internal class EdmReferentialConstraint {
		public string C = "";
		public string M = "";
		public string J = "";
		public string u = "";
		public string p = "";
		public string F = "";
		public EdmAssociation Q = null;

		public EdmReferentialConstraint() { }
		public EdmReferentialConstraint(EdmAssociation association) { Q = association; }
	}

	/// <summary>The message table of a layer: v gives a message in a language.</summary>
	internal interface IMessageTable {
		string v(string language, string message);
	}

	/// <summary>The events of an HTTP response: its headers (M) and its body as byte chunks (c, type 1).</summary>
	internal interface IResponseEvents {
		void M(string name, string value);
		void c(int type, long position, int length, byte[] buffer);
	}

	/// <summary>The end of a level of the response; level 1 ends a record.</summary>
	internal interface IResponseLevelEnd {
		void q(int index);
	}

	/// <summary>Takes decoded characters (from CharsetDecoder).</summary>
	internal interface ICharSink {
		void s(char[] buffer, int start, int length);
	}

	/// <summary>
	/// A response reader of the OData layer: takes the charset (SetCharset), content type (SetContentType), protocol
	/// version (SetProtocolVersion), whether to add the headers to the output (SetAddHeaders) from which response (SetResponse) and URL
	/// (SetUrl), the text in chunks (ReadChars); HasReadEnough tells whether it has read all it wants, Finish finishes a record.
	/// </summary>
	internal interface IResponseReader {
		void SetCharset(string charset);
		void SetContentType(string contentType);
		void SetProtocolVersion(string version);
		void SetAddHeaders(bool value);
		void SetResponse(HttpExchange response);
		void SetUrl(string url);
		bool HasReadEnough();
		void Finish();
		void ReadChars(char[] buffer, int offset, int count);
	}

	/// <summary>Decodes bytes of a charset into characters and hands them on (Decode), keeping a split character for the next chunk.</summary>
	internal class CharsetDecoder {
		private readonly Decoder decoder;
		private readonly ICharSink sink;

		public CharsetDecoder(string charset, ICharSink sink) {
			Encoding encoding;
			try {
				encoding = Encoding.GetEncoding(AL.IsNullOrEmpty(charset) ? "utf-8" : charset.Trim('"'));
			} catch (ArgumentException) {
				encoding = Encoding.UTF8;
			}
			decoder = encoding.GetDecoder();
			this.sink = sink;
		}

		public void Decode(byte[] buffer, int offset, int count) {
			char[] chars = new char[decoder.GetCharCount(buffer, offset, count)];
			int length = decoder.GetChars(buffer, offset, count, chars, 0);
			if (length > 0) {
				sink.s(chars, 0, length);
			}
		}
	}

	/// <summary>
	/// An operation of a session-based service: n sends a body to a URL with the connection's
	/// settings; T keeps the last response, whose cookies (T.k()) later calls read.
	/// </summary>
	internal class SessionOperationBase {
		protected internal HttpExchange T = null;

		protected internal string n(OperationContext context, string body, string method, string url, string contentType, bool readHeaders, bool readCookies) {
			HttpRequestSettings request = new HttpRequestSettings(context.Input());
			request.SetUrl(url);
			request.Method(method);
			request.SetContentType(AL.DefaultIfEmpty(contentType, "application/json"));
			request.SetAccept("application/json");
			if (!AL.IsNullOrEmpty(context.GetInput("cookies"))) {
				request.SetHeader("Cookie", context.GetInput("cookies").Replace("\r\n", "; "));
			}
			T = new HttpExchange(request);
			T.SetBody(body);
			return new HttpRequestRunner().m(T);
		}
	}

	/// <summary>
	/// What a service's metadata says it supports: its OData version (ODataVersion), $apply with aggregate (SupportsAggregate),
	/// filter (SupportsFilter) and groupby (SupportsGroupBy) transformations, and search (SupportsSearch).
	/// </summary>
	internal class ODataCapabilities {
		public string ODataVersion = null;
		public bool SupportsAggregate = false;
		public bool SupportsFilter = false;
		public bool SupportsGroupBy = false;
		public bool SupportsSearch = false;
	}

	/// <summary>A sent request: its HTTP exchange (L) and the body read as bytes (g) or as text (F).</summary>
	internal class SentRequest {
		public HttpExchange L = null;
		public byte[] g = null;
		public string F = null;
	}
}

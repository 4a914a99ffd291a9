using System;

namespace GoogleSheets {
	/// <summary>
	/// The rows of a JSON response (the stream and custom search handlers, the aggregate row step),
	/// read by the part's JSON stream (JsonStreamBase, or JsonStreamAggregates when aggregate paths
	/// are given) at the repeat paths with the element map; each row is kept (s) and handed to the
	/// paging handler, or pushed. The body comes in pieces (p, then m) or whole (A, u).
	/// </summary>
	internal sealed class ResultWriter : IWarningListener {
		private readonly IRequestContext context;
		private readonly ExpressionList<string> repeats = new ExpressionList<string>();
		private readonly ExpressionList<string> headers = new ExpressionList<string>();
		private readonly RowList rows = new RowList();
		private ObjectMap aggregates = new ObjectMap();
		private JsonStreamBase stream;
		private object reader;
		private IPagingHandler pager;

		public ResultWriter(IRequestContext context) { this.context = context; }

		/// <summary>Reader options (the rows always carry the values their paths name).</summary>
		public void u(bool value) { }
		public void dd(bool value) { }
		public void F(bool value) { }
		/// <summary>The format of the responses: JSON only.</summary>
		public void dc(string format) {
			if (!ErrorContext.EqualsIC(format, "json")) throw new ApiException("500", "Only JSON responses are read, not " + format + ".");
		}

		/// <summary>The reader of error responses, and the response headers.</summary>
		public void q(object errorReader) { reader = errorReader; }
		public void p(string header) { headers.Add(header); }

		public void X(string repeat) { if (!ErrorContext.fY(repeat)) repeats.Add(repeat); }
		public void s(ExpressionList<string> list) { for (int i = 0; i < list.GetCount(); i++) X(list.ItemAt(i)); }
		public void t(ObjectMap map) { if (map != null) aggregates = map; }
		/// <summary>The delimited paths: their values are read as the element map's.</summary>
		public void z(ObjectMap map) { }
		public void L(IPagingHandler handler) { pager = handler; }

		/// <summary>The element map with the repeat path(s): the stream is set up to read.</summary>
		public void d(ObjectMap map, string repeat, bool value) { X(repeat); Open(map); }
		public void u(ObjectMap map, ExpressionList<string> list, bool value) { s(list); Open(map); }

		public void p(char[] text, int offset, int count) { Stream().q(text, offset, count); }
		public int h() { return stream == null ? 0 : stream.GetRowCount(); }
		public void m() { Stream().q(); }

		/// <summary>Reads a whole response at a path (with an element map).</summary>
		public void A(string text, string path) { u(text, null, path, true); }
		public void u(string text, ObjectMap map, string path, bool value) {
			stream = null;
			repeats.Clear();
			X(path);
			Open(map);
			char[] chars = (text ?? "").ToCharArray();
			stream.q(chars, 0, chars.Length);
			stream.q();
		}

		/// <summary>The rows read so far.</summary>
		public RowList s() { return rows; }

		/// <summary>A row the stream made in the context's output row.</summary>
		public void xV(IRequestContext c) {
			rows.Add(c.GetOutputItem());
			if (pager != null) pager.AdvancePage(c);
			else c.PushOutput();
		}

		private void Open(ObjectMap map) {
			stream = aggregates.A() == 0 ? new JsonStreamBase(context) : new JsonStreamAggregates(context);
			if (aggregates.A() > 0) stream.xl(aggregates);
			stream.F(repeats);
			if (map != null) stream.xl(map);
			stream.R(this);
			stream.m(reader as ErrorHandlerBase);
			for (int i = 0; i < headers.GetCount(); i++) stream.y(headers.ItemAt(i));
		}

		private JsonStreamBase Stream() {
			if (stream == null) Open(null);
			return stream;
		}
	}

	/// <summary>The rows a ResultWriter read; d counts them.</summary>
	internal sealed class RowList : ExpressionList<Item> {
		public int d() { return GetCount(); }
	}

	/// <summary>A context of its own for a reader whose rows are only looked at (the aggregate row step): A gives it.</summary>
	internal sealed class DetachedContextFactory {
		public IRequestContext A() { return new RequestContext(new Item()); }
	}
}

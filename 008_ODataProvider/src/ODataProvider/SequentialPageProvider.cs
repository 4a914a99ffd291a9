/*
 * Fetches pages one at a time on the calling thread. FetchPage takes the next token from W and
 * runs the query with rows@next set to it. It then queues the token found on the last row, plus
 * any tokens the statestore holds, and records the head of W as the token GetNextToken reports.
 * HasMorePages clears the cached page so the next FetchPage runs a new query. Close sends any
 * tokens still queued to the result-set close query.
 */
using System;
using System.Linq;

namespace ODataProvider {
	internal sealed class SequentialPageProvider : ILinkSink, IPageProvider {
	private String pendingToken;
	private String lastToken;
	private bool closed;
	public SequentialPageProvider(ProviderFactory p0, SharePointConnection2 p1, CommandArguments p2, NameValueStore p3, EvdeFen.Sql.SQLQuery p4, Object p5, int p6) : base(p0, p1, p2, p3, p4, p5, p6) {
		closed = false;
	}
	protected internal override ValueList<BuilderState> FetchPage() {
		// Until HasMorePages clears bgx, repeated calls return the same page without running a
		// query.
		if (bgx != null) {
			return bgx;
		}
		String r = null;
		NameValueStore r1;
		if (W.Count > 0) 
			r = W.Dequeue();
		// Without a token, the properties in g are used as they are.
		if (StringHelper.GD(r) == false) {
			r1 = ILinkSink.V(g);
			r1.s("rows@next", r);
			this.lastToken = r;
		} else {
			r1 = g;
		}
		// f is zero only before the first fetch, which is also when l is reset.
		if (this.f == 0) {
			this.f = ArrayHelper.CurrentTimeMillis();
			l = 0;
		}
		var r2 = QueryFactory.a(q, o, r1);
		ILinkSink.a(R, r2);
		bgx = r2.Ln();
		l += bgx.G();
		if (bgx.G() > 0) {
			// Only the last row's rows@next is checked, and it is queued unless it equals the
			// token just used.
			var r3 = bgx.Cy(bgx.G() - 1);
			r = r3.Dk("rows@next");
			if (StringHelper.GD(r) == false && (StringHelper.GD(this.lastToken) == true || !this.lastToken.Equals(r))) {
				W.Enqueue(r);
			}
		}
		if (q.DD("statestore") != null) {
			var r4 = (BatchManager)q.DD("statestore");
			var r5 = (TokenList)r4.Lk("tokenlist");
			if (r5 != null) {
				var r6 = r5.TakeTokens();
				for (var n = 0; n < r6.Length; ++n)
					W.Enqueue(r6[n]);
			}
		}
		if (W.Count > 0) {
			this.pendingToken = W.Peek();
		} else {
			this.pendingToken = null;
		}
		ReportPage(r, bgx.G());
		f = ArrayHelper.CurrentTimeMillis();
		return bgx;
	}
	public override String GetNextToken() {
		var r = pendingToken;
		return r;
	}
	public override bool HasMorePages() {
		// When ConnectionModes.a or ConnectionModes.Y returns true for A, only one page is read.
		if (ConnectionModes.a(A) || ConnectionModes.Y(A)) {
			return false;
		}
		if (W.Count > 0) {
			bgx = null;
			return true;
		} else {
			return false;
		}
	}
	public override void Close() {
		if (closed == true)
			return;
		ColumnProvider.O(R, C.GetQuery(), 0, l, M);
		base.Close();
		var r = new NameValueStore();
		ValueList<String> r1 = null;
		if (W.Count > 0) {
			var r2 = W.ToArray();
			for (var n = 0; n < r2.Length; ++n) {
				if (r1 == null)
					r1 = new ValueList<String>();
				r1.Add(r2[n]);
			}
		}
		if (r1 != null)
			r.s("pagetoken", r1);
		var r3 = QueryRequest.l("sys_resultset_close.rsd", r);
		var r4 = QueryFactory.s();
		var r5 = r4.m((string)r3.i());
		if (r5 != null) {
			var r6 = r4.c(r3, null);
			r4.e(r6, r5);
		}
		closed = true;
	}
	public override void AddNextToken(String p) {
		if (StringHelper.GD(p))
			return;
		if ((StringHelper.GD(lastToken) == false) && (lastToken.Equals(p)))
			return;
		W.Enqueue(p);
		this.lastToken = p;
	}
	private void ReportPage(String p, int r) {
		ColumnProvider.p(R, p, r, f);
	}
	} // SequentialPageProvider
}

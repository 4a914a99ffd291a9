/*
 * Reads pages concurrently through a fixed ring of PageSlot objects, one for each thread allowed
 * by MaxThreads. Continuation tokens from AddNextToken, from row callbacks in HandleNextToken and
 * from the statestore token list are queued in W under SyncLock. The background RunWorker thread
 * dequeues each one, marks it in flight, and SchedulePage starts its query on the next slot in
 * round-robin order. The reader walks the same ring: HasMorePages advances readIndex and waits for
 * that slot to be running, then FetchPage reads it. slotSemaphore, which has ThreadCount permits,
 * is taken when a slot starts and released after the slot is read.
 */
using System;
using System.Collections.Generic;

namespace ODataProvider {
	internal sealed class ParallelPageProvider : ILinkSink {
	protected internal int ThreadCount;
	protected internal LinkedList<string> InFlightTokens;
	/// <summary>
	/// State is 0 before a slot is first used, 1 while its query runs, and 2 once FetchPage has
	/// read it.
	/// </summary>
	internal sealed class PageSlot : IResponseHandler, IRowsObserver {
	private ParallelPageProvider owner;
	public int State = 0;
	public QueryExecutor Job = null;
	public QueryReader Reader = null;
	public ValueList<BuilderState> Results = new ValueList<BuilderState>();
	public String NextToken = null;
	public String Token = null;
	public int Index = 0;
	public long StartTime = 0;
	public long EndTime = 0;
	public PageSlot(ParallelPageProvider p0) {
		owner = p0;
	}
	/// <summary>
	/// Each row callback is forwarded, so a rows@next token is queued while its page is still being
	/// read.
	/// </summary>
	public void OnRowsFetched(ExecutionContext p, PropertyBag s) {
		owner.HandleNextToken(this, s);
	}
	public void OnStateChanged(int p) {
		// EndTime is set when the callback reports 3, and LogPage shows EndTime minus StartTime.
		if (p == 3)
			EndTime = ArrayHelper.CurrentTimeMillis();
	}
	} // PageSlot
	private PageSlot[] slots;
	protected internal object SyncLock = new Object();
	private bool closing;
	private bool closed = false;
	/// <summary>
	/// Both indexes start at 0 and are incremented before use. With 5 slots, the first scheduled
	/// token goes to slot 1 and the reader's first HasMorePages also moves to slot 1. Index 5 wraps
	/// back to slot 0, which the first FetchPage filled with the untokened query.
	/// </summary>
	private int readIndex;
	private int scheduleIndex;
	private int timeoutSeconds;
	private System.Threading.Semaphore slotSemaphore = null;
	private String lastToken = null;
	private System.Threading.Thread workerThread = null;
	public ParallelPageProvider(ProviderFactory p0, SharePointConnection2 p1, CommandArguments p2, NameValueStore p3, EvdeFen.Sql.SQLQuery p4, Object p5, int p6) : base(p0, p1, p2, p3, p4, p5, p6) {
		readIndex = 0;
		scheduleIndex = 0;
		ThreadCount = p1.GetIntProperty("MaxThreads", 5);
		slots = new PageSlot[ThreadCount];
		var b = R.GetTimeout();
		timeoutSeconds = b > 0 ? b : 30;
		InFlightTokens = new LinkedList<String>();
		slotSemaphore = new System.Threading.Semaphore(ThreadCount, ThreadCount);
		for ( var n = 0; n < ThreadCount; n++ ) {
			slots[n] = new PageSlot(this);
			slots[n].Index = n;
		}
		if (workerThread == null) {
			workerThread = new System.Threading.Thread(new System.Threading.ThreadStart(this.RunWorker));
			workerThread.IsBackground = true;
			workerThread.Start();
		}
	}
	protected internal override ValueList<BuilderState> FetchPage() {
		int n = readIndex % slots.Length;
		var r1 = slots[n];
		ValueList<BuilderState> r2;
		lock ( r1 ) {
			// On the first call slot 0 is still unused, so the base query starts here without a
			// token and is read at once.
			if ( r1.State == 0 ) {
				slotSemaphore.WaitOne();
				r1.NextToken = null;
				r1.StartTime = ArrayHelper.CurrentTimeMillis();
				var r4 = QueryFactory.o(q, o, C, g, r1);
				r1.Reader = new QueryReader(R, r4);
				r1.Reader.m();
				r1.Job = r4;
				r1.State = 1;
			} else if (r1.State == 2) {
				var t = timeoutSeconds * 1000 + ArrayHelper.CurrentTimeMillis();
				while ( (r1.State == 2) && (ArrayHelper.CurrentTimeMillis() < t) )
					MonitorHelper.P(r1, 20);
				if (r1.State == 2)
					return null;
			}
			try {
				r1.Results = h(r1.Reader);
				r2 = r1.Results;
				// Tokens that a job left in the statestore are queued after each page.
				LoadStateTokens();
			} catch (ConnectorFaultException) {
				r1.State = 2;
				throw;
			} finally {
				if (!StringHelper.GD(r1.Token))
					RemoveInFlight(r1.Token);
				r1.State = 2;
				slotSemaphore.Release(1);
			}
			CountPage(r1);
			r1.Results = null;
		}
		return r2;
	}
	public override String GetNextToken() {
		int n = readIndex;
		int n1 = n % slots.Length;
		PageSlot r = this.slots[n1];
		String r1 = r.NextToken;
		return r1;
	}
	public override bool HasMorePages() {
		int n;
		lock ( SyncLock ) {
			// Paging ends only when no token waits in W and none is in flight. DequeueToken moves
			// a token between the two under this same lock, so a token is never missed in between.
			if ( (W.Count == 0) && (InFlightTokens.Count == 0) )
				return false;
		}
		n = 0;
		System.Threading.Interlocked.Increment(ref readIndex);
		n = readIndex;
		int n1 = n % slots.Length;
		PageSlot r = this.slots[n1];
		// The reader waits until the slot scheduled for this turn has its query running.
		while ( r.State != 1 ) {
			lock ( r )
				MonitorHelper.P(r, 20);
		}
		bgx = null;
		return true;
	}
	public override void Close() {
		int n;
		if (closed == true) 
			return;
		// closing is set first so that RunWorker, SchedulePage, AddNextToken and HandleNextToken
		// stop taking new work.
		this.closing = true;
		lock ( SyncLock ) {
			try {
				for ( n = 0; n < slots.Length; n++ ) {
					if (slots[n].State == 1) {
						try {
							slots[n].Job.Ln();
						} catch (Exception) {
						}
					}
				}
				ResultSetManager.Y(R, C.GetQueryId());
				this.CloseResultSet();
				base.Close();
			} finally {
				// closed is set in a finally block, so a later Close returns at once even if a
				// step above threw.
				closed = true;
			}
		}
	}
	public override void AddNextToken(String p) {
		if (closing == true)
			return;
		// Empty tokens are dropped, and so is a repeat of the last accepted token.
		if (StringHelper.GD(p) || (lastToken != null && lastToken.Equals(p)))
			return;
		EnqueueToken(p);
		lastToken = p;
	}
	/// <summary>
	/// Only the tokens of slots that are still running are sent as pagetoken. The close query runs
	/// only when r3.m returns a value for it.
	/// </summary>
	private void CloseResultSet() {
		ValueList<String> r = null;
		for ( var n = 0; n < slots.Length; n++ ) {
			if (this.slots[n].State == 1) {
				if (r == null)
					r = new ValueList<String>();
				r.Add(this.slots[n].Token);
			}
		}
		var r1 = new NameValueStore();
		if (r != null)
			r1.s("pagetoken", r);
		var r2 = ResultSetManager.q(R);
		if (r2 != null)
			r1.s("iteratorid", r2);
		var r5 = QueryRequest.l("sys_resultset_close.rsd", r1);
		var r3 = QueryFactory.s();
		var r4 = r3.m((string)r5.i());
		if (r4 != null) {
			var r6 = r3.c(r5, null);
			r3.e(r6, r4);
		}
	}
	protected internal void EnqueueToken(String p) {
		lock ( SyncLock ) {
			W.Enqueue(p);
			MonitorHelper.O(SyncLock);
		}
	}
	protected internal void EnqueueTokens(String[] p) {
		lock ( SyncLock ) {
			foreach ( var n in p )
				W.Enqueue(n);
			MonitorHelper.O(SyncLock);
		}
	}
	protected internal void LoadStateTokens() {
		if (q.DD("statestore") != null) {
			var r = (BatchManager)q.DD("statestore");
			var r1 = (TokenList)r.Lk("tokenlist");
			if (r1 != null) {
				var r2 = r1.TakeTokens();
				EnqueueTokens(r2);
			}
		}
	}
	protected internal void HandleNextToken(PageSlot p, PropertyBag r) {
		// When ConnectionModes.a or ConnectionModes.Y returns true for A, tokens from callbacks
		// are ignored.
		if (ConnectionModes.a(A) || ConnectionModes.Y(A))
			return;
		var r1 = r.Ly("rows@next", false);
		if ( (StringHelper.GD(r1)) || (closing == true) )
			return;
		// A token is queued only if it differs from both lastToken and this slot's NextToken, so
		// repeated callbacks for one page add it once.
		if ( (StringHelper.GD(lastToken) == true) || (!lastToken.Equals(r1)) ) {
			if ( (p.NextToken == null) || (!p.NextToken.Equals(r1)) ) {
				p.NextToken = r1;
				lastToken = r1;
				EnqueueToken(r1);
			}
		}
	}
	private void RemoveInFlight(String p) {
		lock ( SyncLock )
			InFlightTokens.Remove(p);
	}
	private String DequeueToken() {
		String r = null;
		lock ( SyncLock ) {
			if (W.Count > 0) {
				r = W.Dequeue();
				// The dequeue and the in-flight insert happen under one lock, so HasMorePages
				// never sees a token in neither collection.
				InFlightTokens.AddFirst(r);
			}
		}
		return r;
	}
	private void SchedulePage(String p) {
		if (StringHelper.GD(p))
			return;
		try {
			// Locking slots serializes scheduling. The permit is taken before waiting for the
			// chosen slot to finish its current run.
			lock ( slots ) {
				var n = System.Threading.Interlocked.Increment(ref scheduleIndex);
				var r = this.slots[n % this.slots.Length];
				slotSemaphore.WaitOne();
				while ( (r.State == 1) && (closing == false) ) {
					lock ( r )
						MonitorHelper.P(r, 20);
				}
				if (closing == true)
					return;
				lock ( r ) {
					f = ArrayHelper.CurrentTimeMillis();
					var r1 = ILinkSink.V(g);
					r1.s("rows@next", p);
					r.NextToken = null;
					r.Token = p;
					r.StartTime = ArrayHelper.CurrentTimeMillis();
					var r4 = QueryFactory.o(q, o, C, r1, r);
					r.Reader = new QueryReader(R, r4);
					r.Reader.m();
					r.Job = r4;
					r.State = 1;
				}
			}
		} catch (Exception r2) {
			RemoveInFlight(p);
			LogError(r2);
			throw new CompileException("", ErrorFormatter.GetMessage(r2), r2);
		}
	}
	private void LogError(Exception p) {
		R.WriteLog("Error: " + StringHelper.GetMessage(p), 0);
	}
	private void CountPage(PageSlot p) {
		// A page with no next token, read while M is positive, is logged but not added to l.
		if ((StringHelper.GD(p.NextToken) == true) && (M > 0)) {
			LogPage(R, p);
			return;
		}
		l += p.Results.G();
		LogPage(R, p);
	}
	private static void LogPage(SharePointConnection2 p, PageSlot r) {
		var r1 = new CamlStringBuilder();
		// The message looks like "Page successful: 100 results (250 ms).".
		r1.vQ(MessageFormatter2.O("Page successful: {0} results ({1} ms).", r.Results.G(), r.EndTime - r.StartTime));
		if (r.NextToken != null)
			r1.vQ(" ").vQ(MessageFormatter2.O("NextPage: [{0}].", r.NextToken));
		p.WriteLog(r1.ToString(), 2);
	}
	private void RunWorker() {
		try {
			while ( true ) {
				lock ( SyncLock ) {
					while ( (closing == false) && (W.Count == 0) )
						MonitorHelper.P(SyncLock, 200);
				}
				if (this.closing == true)
					break;
				SchedulePage(DequeueToken());
			}
		} catch (Exception r) {
			// Any exception sets closing, so later AddNextToken and HandleNextToken calls are
			// ignored.
			closing = true;
			LogError(r);
		}
	}
	} // ParallelPageProvider
}

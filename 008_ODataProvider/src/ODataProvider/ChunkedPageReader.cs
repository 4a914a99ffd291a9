/*
 * Reads result pages that a pool of parallel row jobs produces from continuation tokens. Tokens
 * given to AddNextToken become RowsJob items. The first FetchPage runs the base query for the
 * first page and, if jobs exist, starts a WorkerPool, registers a PageBuffer in the statestore and
 * enqueues the jobs. HasMorePages then polls the buffer until a page arrives, completedJobs
 * reaches jobs.G(), or a stored error is rethrown. Pool callbacks and the reading thread share
 * error and completedJobs.
 */
using EvdeFen;
using EvdeFen.Sql;
using System;


namespace ODataProvider {
internal class ChunkedPageReader : ILinkSink, IParallelPageSource {
	private int readRows;
	private int degree;
	private int pageBufferSize;
	private ValueList<IWorkItem> jobs;
	private PageBuffer buffer;
	private Exception error;
	private WorkerPool pool;
	private EvdeFen.Sql.QueryParameterCollection parameters;
	public static String ChunkBufferKey = "chunkbuffer";
	private Object waitLock = new Object();
	private int completedJobs = 0;
	/// <summary>
	/// s becomes the degree copied into each job's context, and n supplies the parameters that
	/// ConfigureJob gives every job.
	/// </summary>
	public ChunkedPageReader(ProviderFactory b, SharePointConnection2 c, CommandArguments d, NameValueStore j, EvdeFen.Sql.SQLQuery k, EvdeFen.Sql.QueryParameterCollection n, Object p, int r, int s) : base(b, c, d, j, k, p, r) {
		readRows = 0;
		this.degree = s;
		parameters = n;
	}
	public override bool HasMorePages() {
		// pool stays null until FetchPage runs StartJobs, and also when no token was ever added,
		// so in that case only the first page exists.
		if (pool == null) {
			return false;
		} 
		if (error != null) {
			throw error;
		} 
		var r = false;
		if (R != null) {
			var r1 = buffer.a();
			var r2 = new CamlStringBuilder();
			// These values are for the log only: with r1 = 120 and pageBufferSize 50, the message
			// reads "[120, 20/2]".
			var r3 = r1 % pageBufferSize;
			var r4 = r1 / pageBufferSize;
			r2.vQ("[Read] prepare read page [").vQ(r1).vQ(", ").vQ(r3).vQ("/").vQ(r4).vQ("].");
			R.WriteLog(r2.ToString(), 2);
		}
		var r5 = ArrayHelper.CurrentTimeMillis();
		while ( true ) {
			bgx = buffer.r(r5);
			if (bgx == null) {
				if (error != null) {
					throw error;
				}
				// The loop ends in one of three ways: with a page in bgx, in this
				// all-jobs-completed case, or by throwing a stored job error.
				if (completedJobs == jobs.G()) {
					R.WriteLog("All the query job completed. Jobs count [" + jobs.G() + "]", 2);
					r = true;
					break;
				}
				lock ( waitLock )
					MonitorHelper.P(waitLock, 20);
			}
			if (bgx != null) {
				readRows += bgx.G();
				break;
			}
		}
		// Reaching here with no page means every job reported completion, so the pool is shut down
		// and paging ends.
		if (bgx == null) {
			if (r) {
				pool.Shutdown();
			}
			return false;
		}
		return true;
	}
	public override String GetNextToken() {
		var r = StringHelper.Gj(readRows);
		return r;
	}
	/// <summary>
	/// Calls run in the order FetchPage, HasMorePages, FetchPage. bgx holds the first page from
	/// StartJobs and later each page that HasMorePages took from the buffer.
	/// </summary>
	protected internal override ValueList<BuilderState> FetchPage() {
		if (pool == null) {
			StartJobs();
		}
		return bgx;
	}
	/// <summary>
	/// Each token gets its own property set with rows@next set to it. An exception is kept in error
	/// and rethrown by HasMorePages, not thrown here.
	/// </summary>
	public override void AddNextToken(String p) {
		try {
			var r = q.Qo();
			StringHelper.jL(q.Qt(), r, false);
			r.AI("rows@next", p);
			var r1 = new RowsJob(p, r);
			AddJob(r1);
		} catch (Exception r2) {
			error = r2;
		}
	}
	public void AddJob(RowsJob p) {
		if (jobs == null) {
			jobs = new ValueList<IWorkItem>();
		}
		jobs.Add(p);
	}
	public override void Close() {
		if (pool != null) {
			pool.Shutdown();
			pool = null;
		}
		if (buffer != null) {
			buffer.Aw();
			buffer = null;
			R.WriteLog("Parallel page provider closed.", 2);
		}
	}
	/// <summary>
	/// Tokens must be added before this runs, because jobs are handed to the pool only by the loop
	/// below.
	/// </summary>
	private void StartJobs() {
		if (f == 0) {
			f = ArrayHelper.CurrentTimeMillis();
		}
		var r = QueryFactory.a(q, o, g);
		ILinkSink.a(R, r);
		bgx = r.Ln();
		if (jobs != null) {
			pageBufferSize = StringHelper.ToInt(R.GetConnectionProperty("PageBufferSize"), 50);
			var n = StringHelper.ToInt(R.GetConnectionProperty("ParallelLevel"), R.GetDbOptionIntOr(DbOptions.ParallelLevel, 2));
			// s is 2 unless the select has at least one ORDER BY item, in which case it is 1; it
			// is passed to PageBuffer.
			var s = 2;
			var r2 = (BatchManager)q.DD("statestore");
			var r3 = C.GetQuery().GetSelect();
			if (r3 != null && r3.GetOrderBy().Size() > 0) {
				s = 1;
			}
			pool = new WorkerPool(this, n);
			buffer = new PageBuffer(pageBufferSize, s, R);
			// The buffer is registered before any job is enqueued, so it is in place when a job
			// runs.
			r2.US(ChunkBufferKey, buffer);
			for (var n1 = 0; n1 < jobs.G(); ++n1) {
				pool.Enqueue(jobs.Cy(n1));
			}
		}
	}
	public void ConfigureJob(IJsonHolder p) {
		var r = new JobContext();
		r.Owner = o;
		r.Query = C;
		r.Parameters = parameters;
		r.Mode = A;
		r.Degree = this.degree;
		r.Kind = JobKind.Job;
		r.Session = QueryFactory.s();
		// A CompileException leaves Runner unset and is kept in error; the context is still
		// attached to p.
		try {
			var r1 = new QueryRequest(r.Query, r.Parameters, r.Mode, r.Owner, r.Degree, r.Kind, null);
			r.Runner = r.Session.c(r1, null);
			r.Runner.Lf("statestore", q.DD("statestore"));
			r.Runner.Lf("pageprovider", this);
		} catch (CompileException r2) {
			error = r2;
		}
		p.SetHeld(r);
	}
	public void OnBatchStart(IJsonHolder p) {
	}
	public void OnBatchEnd(IJsonHolder p) {
	}
	public void OnJobScheduled(IJsonHolder p, IWorkItem r) {
		if (r is RowsJob)
			((RowsJob)r).K(R);
	}
	public void OnJobCompleted(IJsonHolder p, IWorkItem r) {
		R.WriteLog("Job [" + r.Ag() + "] completed.", 2);
		// The increment is atomic because pool callbacks update the count while HasMorePages
		// compares it on the reading thread.
		System.Threading.Interlocked.Increment(ref completedJobs);
	}
	public void OnJobFailed(IJsonHolder p, IWorkItem r, Exception p1) {
		// Only the latest failure is kept, and the next HasMorePages call rethrows it.
		error = p1;
	}
	internal sealed class JobContext {
		internal Object Owner;
		internal int Mode;
		internal int Degree;
		internal EvdeFen.Sql.SQLQuery Query;
		internal JobKind Kind;
		internal CommandArguments Runner;
		internal QueryHandle Session;
		internal EvdeFen.Sql.QueryParameterCollection Parameters;
	}
}
}

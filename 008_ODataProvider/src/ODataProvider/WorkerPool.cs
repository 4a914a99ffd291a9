/*
 * Runs IWorkItem objects on a bounded set of dedicated threads. Enqueue hands an item to a new
 * PoolWorker thread while fewer than max_thread_count_ have been started, and otherwise appends it
 * to a queue guarded by dataLock. Each worker runs its first item, then takes queued items,
 * waiting on dataLock when the queue is empty. The optional page source is told when a worker is
 * created, starts and stops, and before, after and on failure of each item. Shutdown stops
 * accepting work, empties the queue and aborts each worker.
 */
namespace ODataProvider
{
	using System;
	using System.Collections.Generic;
	using System.Threading;
	
	internal sealed class WorkerPool
	{
		private int max_thread_count_;
		/// <summary>
		/// 0 before any worker runs, 1 once one has, 2 after Shutdown; Enqueue and addToQueue
		/// accept work only at 1 or below.
		/// </summary>
		private volatile int state_;
		private volatile int thread_count_;
		private ValueList<WorkerPool.PoolWorker> th_worker_;
		private ValueList<IWorkItem> q_worker_;
		private IParallelPageSource page_source_;
		private object dataLock = new object();
		private object workerLock = new object();
		
		internal WorkerPool(IParallelPageSource pageSource, int maxThreadCount)
		{
			this.page_source_ = pageSource;
			this.max_thread_count_ = maxThreadCount;
			this.thread_count_ = 0;
			this.state_ = 0;
			this.th_worker_ = new ValueList<WorkerPool.PoolWorker>();
			this.q_worker_ = new ValueList<IWorkItem>();
		}
		
		public void Enqueue(IWorkItem parameter)
		{
			WorkerPool.PoolWorker worker = null;
			// Below the thread limit the item goes straight to a new worker thread; otherwise it
			// is queued for a running worker to take.
			if (thread_count_ < max_thread_count_)
			{
				if (state_ <= 1)
				{
					worker = startWorker(parameter);
				}
			}
			// Items arriving after Shutdown are dropped without notice.
			if (worker == null && state_ <= 1)
			{
				addToQueue(parameter);
				if (IsVerbose())
				{
					trace("add {0}", parameter.Ag());
				}
			}
		}
		
		public void Shutdown()
		{
			if (IsVerbose())
			{
				trace("begin shutdown", "");
			}
			
			// Set before the queue is cleared, so nothing new is queued while the workers are
			// being stopped.
			state_ = 2;
			
			lock (dataLock) {
				q_worker_.Clear();
			}

			lock (workerLock) {
				using (ColumnEnumerator<WorkerPool.PoolWorker> iterator = th_worker_.b()) {
					while (iterator.MoveNext()) {
						WorkerPool.PoolWorker worker = iterator.get_Current();
						// Aborts and joins each worker in turn while holding workerLock, so
						// startWorker blocks until all have ended.
						worker.Interrupt();
					}
				}

				th_worker_.Clear();
			}

			if (IsVerbose())
			{
				trace("end shutdown", "");
			}
		}
		
		internal bool IsVerbose()
		{
			// Always false, so every trace branch is skipped and nothing reaches the console.
			return false;
		}
		
		private IParallelPageSource getPageSource()
		{
			IParallelPageSource source = page_source_;
			return source;
		}
		
		private void addToQueue(IWorkItem r)
		{
			lock (dataLock) {
				if (state_ <= 1) {
					this.q_worker_.Add(r);
					// Wakes one waiting worker per added item; Monitor.Pulse is valid here because
					// dataLock is held.
					WorkerPool.MonitorHelper.PulseWaiters(dataLock);
				}
			}
		}
		
		private IWorkItem takeNext(WorkerPool.PoolWorker worker)
		{
			IWorkItem param;
			lock (dataLock) {
				if (this.q_worker_.G() <= 0) {
					if (IsVerbose()) {
						trace("[{0}] {1}", worker.GetThreadTag(), " <wait> ");
					}

					// Waits only once: if the queue is still empty on waking, null ends the
					// worker's loop and its thread exits.
					WorkerPool.MonitorHelper.WaitOnMonitor(dataLock);
				}

				if (this.q_worker_.G() <= 0) {
					return null;
				}
				// Items are taken first in, first out.
				param = this.q_worker_.Cy(0);
				this.q_worker_.Remove(param);

				if (IsVerbose())
				{
					trace("[{0}] {1}", worker.GetThreadTag(), " <get> ");
				}

				return param;
			}
		}
		
		private WorkerPool.PoolWorker startWorker(IWorkItem parameter)
		{
			lock (workerLock) {
				WorkerPool.PoolWorker worker = new WorkerPool.PoolWorker(this, parameter);
				System.Threading.Thread th = new System.Threading.Thread(new System.Threading.ThreadStart(worker.Run));
				// The thread is attached before the worker starts, since both Start and the tag
				// use it.
				worker.SetThread(th);
				
				th_worker_.Add(worker);

				thread_count_++;
				worker.Start();
				
				if (IsVerbose())
				{
					trace("add worker {0} with {1}", worker.GetThreadTag(), parameter.Ag());
				}
				
				return worker;
			}
		}
		
		private void trace(string message, string param1)
		{
			System.Console.Out.WriteLine(StringHelper.Format(message, new string[] { param1 }));
		}
		
		private void trace(string message, string param1, string param2)
		{
			System.Console.Out.WriteLine(StringHelper.Format(message, new string[] { param1, param2 }));
		}
		
		/** Internal Worker */
		internal sealed class PoolWorker : IJsonHolder
		{
			private System.Threading.Thread th;
			private IWorkItem param;
			private WorkerPool dispatcher_;
			private IParallelPageSource pageSource_;
			private Object oc_;
			private bool verbose;
			private string name;
			private Object rv_ = new Object();
			
			/// <summary>
			/// The first item, the pool's page source and the verbose flag are fixed when the
			/// worker is created.
			/// </summary>
			public PoolWorker(WorkerPool dispatcher, IWorkItem parameter)
			{
				this.dispatcher_ = dispatcher;
				this.param = parameter;
				
				this.pageSource_ = dispatcher_.getPageSource();
				this.verbose = dispatcher_.IsVerbose();
			}
			
			public void Start() {
				// The page source hears of the worker on the enqueuing thread, before the worker's
				// own thread runs.
				notifyCreated();
				th.Start();
			}

			public void SetThread(System.Threading.Thread th) {
				this.th = th;
				// A new Thread has no name, so the tag is "[]" unless a name is set before this
				// call.
				this.name = "[" + this.th.Name + "]";
			}

			public string GetThreadTag() {
				string h = name;
				return h;
			}

			/** run */
			public void Run()
			{
				// Marks the pool as running, from the worker's own thread.
				dispatcher_.state_ = 1;
				notifyStarted();

				// Runs the first item, then keeps taking queued ones until takeNext returns null.
				while (param != null)
				{
					if(verbose) {
						dispatcher_.trace("[{0}] <begin> {1}", name, param.Ag());
					}
					execute(this, param);
					
					if(verbose) {
						dispatcher_.trace("[{0}] <end> {1}", name, param.Ag());
					}
					this.param = dispatcher_.takeNext(this);
				}
				notifyStopped();
				
				if (verbose)
				{
					dispatcher_.trace("[{0}] <exit>", name);
				}
			}
			
			public void Interrupt()
			{
				try
				{
					// Join blocks until the aborted thread ends; any exception from either call is
					// swallowed.
					th.Abort();
					th.Join();
					if (dispatcher_.IsVerbose())
					{
						dispatcher_.trace("[{0}] interrupt", name);
					}
				}
				catch (Exception)
				{
				}
			}

			/// <summary>
			/// A per-worker object slot that stays set across all the items the same worker runs.
			/// </summary>
			public Object GetHeld() {
				return oc_;
			}

			public void SetHeld(Object oc) {
				this.oc_ = oc;
			}

			private void execute(IJsonHolder holder, IWorkItem parameter) {
				// The page source sees startWork before the item runs and closeWork after it, even
				// when it throws; an exception goes to occurError instead of ending the worker.
				lock (rv_) {
					startWork(parameter);
					try {
						if (dispatcher_.IsVerbose()) {
							dispatcher_.trace("[{0}] <exe> {1}", name, param.Ag());
						}
						
						parameter.AU(this);
					}
					catch (System.Exception exc) {
						occurError(parameter, exc);
					}
					finally {
						closeWork(parameter);
					}
				}
			}
			
			private void notifyCreated() {
				// Every notification is skipped when the pool was built without a page source.
				if (pageSource_ != null)
				{
	    			pageSource_.Lz(this);
	    		}
			}
			
			private void notifyStarted() {
				if (pageSource_ != null)
				{
	    			pageSource_.Aw(this);
	    		}
			}
			
			private void notifyStopped() {
				if (pageSource_ != null)
				{
	    			pageSource_.Ax(this);
	    		}
			}

			private void startWork(IWorkItem r) {
				if (pageSource_ != null)
				{
	    			pageSource_.Uk(this, r);
	    		}
			}

			private void closeWork(IWorkItem r) {
				if (pageSource_ != null)
				{
	    			pageSource_.UM(this, r);
	    		}
			}

			private void occurError(IWorkItem r, Exception ex) {
				if (pageSource_ != null)
				{
	    			pageSource_.xD(this, r, ex);
	    		}
			}
		}
		
		internal static class MonitorHelper
		{
			public static void PulseWaiters(object target)
			{
				System.Threading.Monitor.Pulse(target);
			}
			
			public static void WaitOnMonitor(object target)
			{
				try
				{
					// Releases dataLock while waiting and takes it back before returning; an
					// interrupt is swallowed, so takeNext goes on to check the queue as after a
					// normal wake.
					System.Threading.Monitor.Wait(target);
				}
				catch (System.Threading.ThreadInterruptedException)
				{
				}
			}
		}
	}
}

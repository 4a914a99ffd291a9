/*
 * Queues events from callers and runs an EventDispatcher on one background thread, which is
 * started on demand. Publishing adds the entry under the queue lock, sets published and starts a
 * worker if none is alive. The worker repeats ProcessEvents until a whole run ends with no new
 * publish, and then clears its own reference. Stop only sets the dispatcher's flag under the same
 * lock.
 */
using System;
using System.Threading;

namespace ODataProvider {

	sealed class EventPublisher {
		public ScriptHost Host = null;
		private EventDispatcher dispatcher = null;
		private EventQueue queue = null;
		private Thread worker = null;
		private bool published = false;
		public EventPublisher(ScriptHost host) {
			this.Host = host;
			queue = new EventQueue();
			dispatcher = new EventDispatcher(host, queue);
		}

		public void Stop() {
			Monitor.Enter(queue);
			try {
				dispatcher.StopRequested = true;
			} finally {
				Monitor.Exit(queue);
			}
		}

		private void RunDispatcher() {
			bool again = true;
			while (again) {
				Monitor.Enter(queue);
				try {
					// Published is reset before each run so that a publish arriving during the run
					// can be seen afterwards.
					published = false;
				} finally {
					Monitor.Exit(queue);
				}
				dispatcher.ProcessEvents();
				Monitor.Enter(queue);
				try {
					// A publish may see a worker that is still alive but about to exit; the
					// published flag makes that worker run again rather than leave the entry
					// unhandled.
					again = published;
					if (!again && worker == Thread.CurrentThread) {
						worker = null;
					}
				} finally {
					Monitor.Exit(queue);
				}
			}
		}

		public void Publish(string eventName, PropertyBag data, ScriptSource source) {
			PublishDetailed(eventName, data, source, null, null);
		}

		public void PublishDetailed(string eventName, PropertyBag data, ScriptSource source, PropertyBag parameters, PropertyBag metadata) {
			PublishDetailed(eventName, data, source, parameters, metadata, null);
		}

		public void PublishDetailed(string eventName, PropertyBag data, ScriptSource source, PropertyBag parameters, PropertyBag metadata, EventOptions options) {
			// When ScriptHelper.V() returns true, nothing is queued.
			bool o = !ScriptHelper.V();
			if (!o) {
			} else {
				try {
					// An empty or null name, or a missing host, drops the event without any error.
					o = eventName != null && eventName.Length >= 1 && this.Host != null;
					if (!o) {
						return;
					}
					EventEntry entry;
					entry = new EventEntry(eventName, data, source, parameters, metadata, options);
					Monitor.Enter(queue);
					try {
						queue.Add(entry);
						published = true;
						o = worker != null && worker.IsAlive;
						if (!o) {
							worker = new Thread(RunDispatcher);
							// A background thread does not keep the process alive.
							worker.IsBackground = true;
							worker.Start();
						}
						MonitorHelper.O(queue);
					} finally {
						Monitor.Exit(queue);
					}
				} catch (Exception ex) {
					bool skip;
					// Same guard as the dispatcher: an error is reported through Publish unless
					// ScriptHost.bya is empty or the failing event is that error event.
					skip = StringHelper.IsNullOrEmpty(ScriptHost.bya) || eventName.ToLower().Equals(ScriptHost.bya.ToLower());
					if (!skip) {
						PropertyBag error = new PropertyBag();
						error.AU("message", "Exception caused when trying to execute the event " + eventName + ".\n" + ErrorFormatter.GetMessage(ex));
						error.AU("script", eventName);
						error.AU("type", "error");
						error.AU("timestamp", TimeHelper.e());
						Publish(ScriptHost.bya, error, source);
					}
				}
			}
		}
	}
}

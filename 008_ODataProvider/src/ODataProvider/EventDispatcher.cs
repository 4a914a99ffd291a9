/*
 * Runs queued events on a worker thread and turns each failure into an error event that goes back
 * onto the same queue. The queue object is also the lock it shares with EventPublisher, and it is
 * held only while an entry is taken or added. The loop ends when StopRequested is set or after
 * twenty empty rounds in a row. While host.q() returns null it sleeps half a second instead of
 * touching the queue.
 */
using System;
using System.Threading;

namespace ODataProvider {

	sealed class EventDispatcher {
		private ScriptHost host;
		private EventQueue queue = null;
		public bool StopRequested = false;
		public EventDispatcher(ScriptHost scriptHost, EventQueue eventQueue) {
			host = scriptHost;
			queue = eventQueue;
		}

		public void ProcessEvents() {
			int idleRounds = 0;
			// Sleeps taken while host.q() is null do not count toward the twenty idle rounds; only
			// empty queue checks do.
			while (!this.StopRequested && idleRounds < 20) {
				EventEntry entry = null;
				bool t = !(host.q() == null);
				if (!t) {
					try {
						Thread.Sleep(500);
					} catch (Exception) {
						// Any exception from the sleep, such as an interrupt, ends processing at
						// once.
						return;
					}
				} else {
					Monitor.Enter(queue);
					try {
						t = queue.F() <= 0;
						if (!t) {
							entry = (EventEntry)queue.vS(0);
							queue.vf(0);
						} else {
							idleRounds++;
							MonitorHelper.P(queue, 100);
						}
						MonitorHelper.O(queue);
					} finally {
						Monitor.Exit(queue);
					}
					// A null entry means the queue was empty this round, so the loop goes back to
					// check the stop flag and idle count.
					t = !(entry == null);
					if (!t) {
						continue;
					}
					idleRounds = 0;
					try {
						// The event runs outside the lock, so publishers are not blocked while it
						// executes.
						CommandArguments arguments = host.F(null, null, null, entry.Options, 8);
						arguments.Q(entry.EventName, entry.Data == null ? null : new ArgumentWrapper(entry.Data), entry.Source, entry.Params == null ? null : new ArgumentWrapper(entry.Params), entry.Metadata == null ? null : new ArgumentWrapper(entry.Metadata));
					} catch (Exception e) {
						// No error event is queued when ScriptHost.bya is empty or when the
						// failing event is the error event itself (compared case-insensitively),
						// so a failing error handler cannot requeue itself forever.
						t = StringHelper.IsNullOrEmpty(ScriptHost.bya) || entry.EventName.ToLower().Equals(ScriptHost.bya.ToLower());
						if (!t) {
							PropertyBag error = new PropertyBag();
							error.AU("message", "Exception caused when trying to execute the event " + entry.EventName + ".\n" + ErrorFormatter.GetMessage(e));
							error.AU("script", entry.EventName);
							error.AU("type", "error");
							error.AU("timestamp", TimeHelper.e());
							EventEntry errorEntry = new EventEntry(ScriptHost.bya, error, null, null, null);
							Monitor.Enter(queue);
							try {
								queue.Add(errorEntry);
								MonitorHelper.O(queue);
							} finally {
								Monitor.Exit(queue);
							}
						}
					}
				}
			}
		}
	}
}

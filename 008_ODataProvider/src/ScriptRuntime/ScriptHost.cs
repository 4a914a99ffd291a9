// Stands in for the script runtime, which isn't part of this provider: the host that runs the
// event scripts the event publisher queues. It holds its context and makes the arguments an
// event runs with; running an event's script (script text) is refused, as no interpreter is here.
using System;
using System.Threading;

namespace ODataProvider
{
	/// <summary>The settings an event script runs with.</summary>
	internal sealed class EventOptions
	{
	}

	/// <summary>The host of the scripts: its context and the arguments an event script runs with.</summary>
	internal sealed class ScriptHost
	{
		/// <summary>The name of the event raised when an event script fails ("" none).</summary>
		public static string bya = "";

		private readonly ExecutionContext context;

		public ScriptHost(ExecutionContext context) { this.context = context; }

		/// <summary>The host's context, null while it has none.</summary>
		public ExecutionContext q() { return context; }

		/// <summary>The arguments an event runs with: a child of the host's context on the given items.</summary>
		public CommandArguments F(PropertyBag input, PropertyBag output, IResponseHandler handler, EventOptions options, int flags)
		{
			return new BusItemCaller(new ExecutionContext(input, handler ?? (context == null ? null : context.GetResponseHandler())));
		}
	}

	/// <summary>Waits on and wakes the threads of a queue.</summary>
	internal static class MonitorHelper
	{
		/// <summary>Waits up to the milliseconds for a pulse (the caller holds the lock).</summary>
		public static void P(object target, int milliseconds) { Monitor.Wait(target, milliseconds); }

		/// <summary>Wakes every thread waiting on the target (the caller holds the lock).</summary>
		public static void O(object target) { Monitor.PulseAll(target); }
	}

	/// <summary>The time as the events stamp it.</summary>
	internal static class TimeHelper
	{
		/// <summary>Now, in UTC, as an ISO 8601 text.</summary>
		public static string e() { return DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", System.Globalization.CultureInfo.InvariantCulture); }
	}
}

using System;
using System.Collections.Generic;

namespace GoogleCalendarProvider {
	/// <summary>
	/// One query a connection ran or runs (sys_querystats): its id, connection id, SQL, whether it
	/// still runs, its start and the rows it affected.
	/// </summary>
	internal sealed class QueryStatEntry {
		public string Id;
		public string ConnectionId;
		public string Sql;
		public bool IsRunning;
		public TimeStamp StartTime;
		public long AffectedRows;
	}

	/// <summary>
	/// Keeps the queries the connections run: Start registers one, End marks it done with its row
	/// count, g lists them for a connection id and a query id (null for any).
	/// </summary>
	internal static class ProgressTracker {
		private static readonly List<QueryStatEntry> queries = new List<QueryStatEntry>();
		private static int lastId;

		public static QueryStatEntry Start(string connectionId, string sql) {
			QueryStatEntry q = new QueryStatEntry();
			lock (queries) {
				q.Id = (++lastId).ToString();
				q.ConnectionId = connectionId;
				q.Sql = sql;
				q.IsRunning = true;
				q.StartTime = new TimeStamp(DateTime.Now);
				queries.Add(q);
			}
			return q;
		}

		public static void End(QueryStatEntry query, long affectedRows) {
			lock (queries) {
				query.IsRunning = false;
				query.AffectedRows = affectedRows;
			}
		}

		/// <summary>Whether a write may go on (it was not stopped).</summary>
		public static bool c(string id) { WriteProgress progress = TransactionHelper.Get(id); return progress == null || !progress.Cancelled; }

		/// <summary>Counts rows written.</summary>
		public static void K(string id, long rows) { WriteProgress progress = TransactionHelper.Get(id); if (progress != null) progress.Rows += rows; }

		public static QueryStatEntry[] g(string connectionId, string queryId) {
			lock (queries) {
				return queries.FindAll(q => (connectionId == null || q.ConnectionId == connectionId) && (queryId == null || q.Id == queryId)).ToArray();
			}
		}
	}
}

using System;
using System.Collections.Generic;

namespace GoogleCalendarProvider {
	/// <summary>
	/// One query a connection ran or runs (sys_querystats): its id (o), connection id (E), SQL
	/// (Q), whether it still runs (B), its start (D) and the rows it affected (C).
	/// </summary>
	internal sealed class QueryStatEntry {
		public string o;
		public string E;
		public string Q;
		public bool B;
		public TimeStamp D;
		public long C;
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
				q.o = (++lastId).ToString();
				q.E = connectionId;
				q.Q = sql;
				q.B = true;
				q.D = new TimeStamp(DateTime.Now);
				queries.Add(q);
			}
			return q;
		}

		public static void End(QueryStatEntry query, long affectedRows) {
			lock (queries) {
				query.B = false;
				query.C = affectedRows;
			}
		}

		/// <summary>Whether a write may go on (it was not stopped).</summary>
		public static bool c(string id) { WriteProgress progress = TransactionHelper.Get(id); return progress == null || !progress.Cancelled; }

		/// <summary>Counts rows written.</summary>
		public static void K(string id, long rows) { WriteProgress progress = TransactionHelper.Get(id); if (progress != null) progress.Rows += rows; }

		public static QueryStatEntry[] g(string connectionId, string queryId) {
			lock (queries) {
				return queries.FindAll(q => (connectionId == null || q.E == connectionId) && (queryId == null || q.o == queryId)).ToArray();
			}
		}
	}
}

/*
 * Holds a cached value and reports it expired once Stopwatch.e() passes Timestamp by seconds×1000.
 */
using EvdeFen.Sql;
namespace SharePointProvider {
	internal sealed class CacheEntry {
		public long Timestamp;
		public object Value;
		public bool IsExpired(int seconds) {
			long elapsed=Stopwatch.e()-this.Timestamp;
			bool expired=elapsed>seconds*1000;
			return expired;
		}
	}
}

/*
 * Callback contract for replication logging: BeginReplicationLog and EndReplicationLog calls, plus
 * update, insert and delete calls that each carry a string and a CacheCommand.
 */
namespace FacebookConnector
{
	internal interface ChangeListener
	{
        void BeginReplicationLog(string str, TableSchema schema, bool z);
		void EndReplicationLog(string str, bool z);
		void ReplicateUpdate(string str, CacheCommand command);
		void ReplicateInsert(string str, CacheCommand command);
		void ReplicateDelete(string str, CacheCommand command);
		void WriteInfoLine(int i, string str);
	}
}

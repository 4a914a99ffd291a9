/*
 * Declares the members of a query context: open status, three item lists, tables by index, options
 * and snapshots, column groups found by name, a start-and-count range, a timeout, and revision,
 * slot and depth values. BuildQuery and GetParameters each take a SqlTable and yield a
 * SqlQueryStatement and a QueryParameterCollection. ExecuteQuery receives the tables, a name-keyed
 * map of ColumnInfo lists and a ColumnInfo array in one call.
 */
namespace RssDataProvider
{
	internal interface IQueryContext {
		bool IsOpen();
		ItemList<EvdeFen.Sql.SqlTable> GetTable(int index);
		ItemList<IListItem> GetPrimaryItems();
		ItemList<IListItem> GetSecondaryItems();
		ItemList<IListItem> GetAllItems();
		int GetItemCount();
		IQueryOptions GetState();
		ItemList<IColumnGroup> FindColumnGroup(string name);
		void SetRange(int start, int count);
		IKeyValueMap<IColumnGroup, IRowSet> CreateCursor(EvdeFen.Sql.SqlTable table, int index);
		EvdeFen.Sql.SqlQueryStatement BuildQuery(bool flag, EvdeFen.Sql.SqlTable table, bool option, EvdeFen.Sql.IDataConnection connection);
		EvdeFen.Sql.QueryParameterCollection GetParameters(EvdeFen.Sql.SqlTable table);
		void SetRowBatch(int index, ItemList<EvdeFen.Sql.SqlTable> tables);
		void SetDirty(bool dirty);
		void ApplyState(IQueryOptions options, ISnapshot snapshot);
		void SetOptions(IKeyValueMap<string, IOptionValue> options, bool replace);
		void ExecuteQuery(bool flag, bool dirty, ItemList<EvdeFen.Sql.SqlTable> tables, ColumnMap<string, ItemList<EvdeFen.Sql.ColumnInfo>> columns, EvdeFen.Sql.ColumnInfo[] columnInfos, int index);
		void SetTimeout(int timeout);
		int GetRevision();
		void SetSlot(int index);
		int GetDepth();
		bool HasColumns(EvdeFen.Sql.SqlTable table);
		ISnapshot GetSnapshot();
	}
}

/*
 * Extends StreamOpener with record operations addressed by table and key strings: insert, replace,
 * update, delete, existence check, and value or row lookup. It also declares a QuoteName helper.
 */
namespace RssDataProvider
{
	internal interface IRecordStatements : StreamOpener {
		void InsertRecord(string table, string key, string value);
		void DeleteRecord(string table, string key);
		void UpdateRecord(string table, string key);
		IRecordRow[] FindRecords(string table, string key, string value);
		bool RecordExists(string table, string key);
		string GetRecordValue(string table, string key);
		string QuoteName(string name);
		void ReplaceRecord(string table, string key, string value);
	}
}

using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	/// <summary>
	/// The data connection as the query code sees it (SharePointConnection2, and FailoverConnection,
	/// which hands each call to the connection of its current server): the statement engine's
	/// IDataConnection with the data access, the cache data access, typed settings and options, the
	/// value formats, extension objects and query evaluation.
	/// </summary>
	internal interface ConnectionBase : IDataConnection
	{
		IDataAccess GetDataAccess();
		IDataAccess CreateCacheDataAccess(bool primary);
		bool GetBoolProperty(string name, bool defaultValue);
		string GetDbOptionStringOr(DbOptions option, string defaultValue);
		bool GetDbOptionBoolOr(DbOptions option, bool defaultValue);
		EvaluationOptions GetPrimaryCache();
		EvaluationOptions GetSecondaryCache();
		object GetExtensionObject(Type extensionType);
		IQueryEvaluation CreateQueryEvaluation();
		MetadataStore GetSchemaCache();
	}
}

using System;

namespace ODataProvider
{
	/// <summary>
	/// The schema definitions set on the connection (SharePointConnection.SetSchemaDefinition): the
	/// names of the schemas it gives and the text of each, read instead of the provider's own.
	/// The data connection holds one (SetRowFilter/GetRowFilter).
	/// </summary>
	internal interface RowFilter
	{
		ValueList<string> ListSchemaNames();
		string GetSchemaDefinition(string schemaName);
	}
}

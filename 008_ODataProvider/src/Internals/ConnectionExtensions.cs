using System;

namespace ODataProvider
{
	/// <summary>
	/// Capabilities customized per table (the CustomizedCapabilities option names a type of it,
	/// which the data connection creates): the keywords a statement on a table may batch, or null
	/// for the process-wide list.
	/// </summary>
	internal interface ITableCapabilities
	{
		string[] xQ(string catalog, string schema, string table);
	}

	/// <summary>
	/// The bulk information columns of a provider (the ExternalBulkInfoColumns option names a type of
	/// it, which the data connection creates and hands out as an extension object by this type).
	/// </summary>
	internal interface IBulkInfoColumns
	{
	}
}

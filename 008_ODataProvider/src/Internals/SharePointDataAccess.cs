using System;
using EvdeFen.Sql;

namespace ODataProvider
{
	internal static partial class ConfigAccess
	{
		/// <summary>The data access chain of a data connection: the site's lists and their items.</summary>
		public static IDataAccess l(SharePointConnection2 connection, DataAccessOptions options)
		{
			return new SharePointDataAccess(connection, options);
		}
	}

	/// <summary>
	/// The data access of a SharePoint site: the Lists view (GetListCollection of Lists.asmx) and
	/// every list as a table (GetListItems with the CAML of the query's WHERE and ORDER BY).
	/// </summary>
	internal sealed class SharePointDataAccess : ProxyIDataAccess
	{
		private readonly SharePointConnection2 connection;
		private readonly DataAccessOptions options;

		public SharePointDataAccess(SharePointConnection2 connection, DataAccessOptions options) : base(connection, null)
		{
			this.connection = connection;
			this.options = options;
		}
	}
}

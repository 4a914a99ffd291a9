using EvdeFen.Sql;

namespace GoogleSheets {
	/// <summary>
	/// The rest of the key-filter layer (FilteredDataAccess.cs): the connection whose settings it
	/// reads (w), the equality filters of the running query by lower-cased column name (U), whether
	/// only AND branches are followed (b), and the key of a table that a query on it must be
	/// narrowed by (KeyInfo).
	/// </summary>
	internal partial class FilteredDataAccess {
		protected internal ConnectionHandle w;
		protected internal KeyIndexMap<string, FilterEntry> U = new KeyIndexMap<string, FilterEntry>();
		protected internal bool b = true;

		public FilteredDataAccess(IDataConnection connection, IDataAccess next) : base(connection, next) {
			w = connection as ConnectionHandle;
		}

		/// <summary>
		/// A key a table is read by: its column U, the related table R and column t its values come
		/// from (with N after the sub-select), or the connection setting X, or the fixed values r.
		/// </summary>
		internal class KeyInfo {
			public string U;
			public string R;
			public string t;
			public string N;
			public string X;
			public string[] r;
		}
	}
}

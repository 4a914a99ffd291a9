namespace ceo190K {
	/// <summary>
	/// Represents a json or atom extracted entity (table)
	/// </summary>
	internal sealed class FeedTableEntry {
		/// <summary>
		/// Defaults to "EntitySet"; a service element other than collection, singleton or
		/// function-import keeps it.
		/// </summary>
		public string O = "EntitySet";
		public string P = "";
		public string G = "";
		public string N = "";
		/// <summary>
		/// Holds every attribute of the source element; gM() writes them out as extra columns.
		/// </summary>
		public OrderedNameMap p = new OrderedNameMap();
	}
}

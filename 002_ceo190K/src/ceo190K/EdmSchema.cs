namespace ceo190K {
	/// <summary>
	/// Groups string-keyed lookups and two lists, each created empty so callers can add without
	/// null checks.
	/// </summary>
	internal class EdmSchema {

		public string I = "";

		public string C = "";

		public TypedHashtable<string, EdmEntityType> B = new TypedHashtable<string, EdmEntityType>();

		public TypedHashtable<string, EdmEntitySet> Y = new TypedHashtable<string, EdmEntitySet>();

		public TypedHashtable<string, EdmComplexType> i = new TypedHashtable<string, EdmComplexType>();

		public ODataList<EdmFunction> K = new ODataList<EdmFunction>();

		public TypedHashtable<string, EdmAssociation> dhg = new TypedHashtable<string, EdmAssociation>();

		public ODataList<EdmEntitySet> O = new ODataList<EdmEntitySet>();
	}
}

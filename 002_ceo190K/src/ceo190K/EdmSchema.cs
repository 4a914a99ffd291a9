namespace ceo190K {
	/// <summary>
	/// Groups string-keyed lookups and two lists, each created empty so callers can add without
	/// null checks.
	/// </summary>
	internal class EdmSchema {

		public string I = "";

		public string C = "";

		public INq<string, EdmEntityType> B = new INq<string, EdmEntityType>();

		public INq<string, EdmEntitySet> Y = new INq<string, EdmEntitySet>();

		public INq<string, EdmComplexType> i = new INq<string, EdmComplexType>();

		public ODataList<EdmFunction> K = new ODataList<EdmFunction>();

		public INq<string, EdmAssociation> dhg = new INq<string, EdmAssociation>();

		public ODataList<EdmEntitySet> O = new ODataList<EdmEntitySet>();
	}
}

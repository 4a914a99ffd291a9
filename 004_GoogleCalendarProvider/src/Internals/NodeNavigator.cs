namespace GoogleCalendarProvider {
	/// <summary>
	/// The XML parser component as XPathNavigatorWrapper reads it: the attributes of the current
	/// element by index (count T, name N, prefix r, local name J, value v) and its values (count H,
	/// raw sp, typed sT, shown sI, formatted sf, key T, tag I), the element's text (J), node text (r),
	/// root name (a), base URI (N), document (e) and namespace name (U), its path (To) and index (o);
	/// sN sets the namespace, sJ sets a configuration entry ("HasXPath=...") and answers it.
	/// </summary>
	internal interface NodeNavigator {
		int T();
		string N(int index);
		string r(int index);
		string J(int index);
		string v(int index);
		int H();
		string sp(int index);
		string sT(int index);
		string sI(int index);
		string sf(int index);
		string J();
		string r();
		string a();
		string N();
		void sN(string value);
		string sJ(string setting);
		string e();
		string U();
		string To();
		string T(int index);
		int o();
		string I(int index);
	}
}

using System;
using EvdeFen;
using EvdeFen.Sql;


namespace ODataProvider {
/// <summary>
/// Query collector chain.
/// </summary>
	internal sealed class QueryChain : IPageProvider, PageProvider {
	private int index;
	private SQLQuery[] queries;
	private IPageProvider current;
	private ProviderFactory factory;
	private QueryParameterCollection parameters;
	private int firstValue;
	private int secondValue;
	private String label;
	private NameValueStore values;
	public QueryChain(ProviderFactory p0, EvdeFen.Sql.SQLQuery[] p1, QueryParameterCollection p2, int p3, int p4, String p5, NameValueStore p6) {
		index = 0;
		label = p5;
		queries = p1;
		factory = p0;
		firstValue = p3;
		secondValue = p4;
		values = p6;
		parameters = p2;
		current = factory.f(queries[index], parameters, firstValue, secondValue, label, values);
	}

	public ValueList<BuilderState> ReadPage() {
		ValueList<BuilderState> r;
		try {
			r = current.ReadPage();
		} catch (ConnectorFaultException) {
			// A connector fault is rethrown unless ThrowsKeyNotFound is false. Otherwise the chain
			// moves on to the next page or query, or returns an empty list when none is left.
			if ( factory.v.GetBoolProperty("ThrowsKeyNotFound", false) == false )
				throw;
			if (HasMorePages() == true)
				r = ReadPage();
			else
				r = new ValueList<BuilderState>();
		}
		// Empty or null pages are skipped while more pages or queries remain, so callers get no
		// empty page in the middle of a result.
		while ( (r == null || r.G() == 0) && HasMorePages() == true ) {
			r = current.ReadPage();
		}
		return r;
	}
	public String GetNextToken() {
		var r = current.GetNextToken();
		return r;
	}
	public ValueList<BuilderState> GetRows() {
		var r = current.GetRows();
		return r;
	}
	public ColumnResolver GetRowValues() {
		var r = current.GetRowValues();
		return r;
	}
	public bool HasMorePages() {
		if (current.HasMorePages()) 
			return true;
		// When the last query has no more pages, the chain ends. Otherwise the next query replaces
		// the current provider.
		if (index + 1 >= queries.Length)
			return false;
		++index;
		SQLQuery r = queries[index];
		current = factory.f(r, parameters, firstValue, secondValue, label, values);
		return true;
	}
	public void Close() {
		current.Close();
	}
	public void AddNextToken(String r) {
		if (current is ILinkSink) {
			((ILinkSink)current).AddNextToken(r);
		} else if (current is ITokenReceiver) {
			((ITokenReceiver)current).Ln(r);
		}
	}
	} // QueryChain
}

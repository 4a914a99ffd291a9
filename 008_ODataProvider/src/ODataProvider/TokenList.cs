/*
 * Holds tokens for the statestore. TakeTokens returns them and clears the list, so each token is
 * handed out once.
 */
using System;
using EvdeFen;
using EvdeFen.Sql;


namespace ODataProvider {
	//statestore data object
	internal class TokenList : TokenStoreBase {
	private ValueList<String> tokens = new ValueList<String>();
	public String[] TakeTokens() {
		var r = tokens.O();
		tokens.Clear();
		return r;
	}
	public void ClearTokens() {
		tokens.Clear();
	}
	} // TokenList
}

namespace ODataProvider
{
	/// <summary>
	/// A state object a query keeps in its state store between pages (the continuation tokens, the
	/// rows pushed, the page buffer): Aw releases what it holds when the store is cleared, nothing by default.
	/// </summary>
	internal class TokenStoreBase
	{
		public virtual void Aw()
		{
		}
	}

	/// <summary>
	/// The state store the paging operations read as the "statestore" context property: state
	/// objects by name, read (Lk), put (US) and all released at once (Ax). TaskRegistry holds them.
	/// </summary>
	internal abstract class BatchManager
	{
		/// <summary>The state object under the name, or null.</summary>
		public TokenStoreBase Lk(string name) { return this.Find(name); }

		/// <summary>Puts the state object under the name.</summary>
		public void US(string name, TokenStoreBase value) { this.Register(name, value); }

		/// <summary>Releases every state object and empties the store.</summary>
		public void Ax() { this.RunAll(); }

		public abstract TokenStoreBase Find(string a);

		public abstract void Register(string a, TokenStoreBase b);

		public abstract void RunAll();
	}
}

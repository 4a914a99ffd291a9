namespace ODataProvider
{
	/// <summary>
	/// A sync block holds its items in order. Header is the item currently being filled while
	/// parsing.
	/// </summary>
	internal class SyncBlock
	{
		public int GetItemCount() {
			int s = this.J.G();
			return s;
		}

		public SyncItem GetItem(int index) {
			SyncItem d = this.J.Cy(index);
			return d;
		}

		public SyncItem AddItem() {
			SyncItem tq = new SyncItem();
			this.J.Add(tq);
			
			SyncItem n = tq;
			return n;
		}
		
		private ValueList<SyncItem> J = new ValueList<SyncItem>();
		public SyncItem Header = null;
	}
}

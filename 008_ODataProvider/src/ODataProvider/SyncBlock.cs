/*
 * Holds the SyncItem entries of one sync block in insertion order, with count, indexed access and
 * an append that returns the new item; Header is a public slot for one of those items, set and
 * cleared by callers.
 */
namespace ODataProvider
{
	internal class SyncBlock
	{
		public int GetItemCount() {
			return this.J.G();
		}

		public SyncItem GetItem(int index) {
			return this.J.Cy(index);
		}

		public SyncItem AddItem() {
			SyncItem tq = new SyncItem();
			this.J.Add(tq);
			
			return tq;
		}
		
		private ValueList<SyncItem> J = new ValueList<SyncItem>();
		public SyncItem Header = null;
	}
}

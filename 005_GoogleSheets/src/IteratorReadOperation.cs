/*
 * Serves a large read in pages from one background iterator kept in the StateStore under ITERATOR.
 * Later calls continue where the previous page stopped instead of starting a new request.
 */
using EvdeFen.Sql;

namespace GoogleSheets {
	internal abstract class IteratorReadOperation :PagedReadOperation{
		protected internal IApiMethod processor=null;
		protected internal IteratorState iterator;
		private int iteratorPageSize;
		public override void Send() {
			iteratorPageSize=ErrorContext.ToInt(InputItem.GetEntry("PageSize"),1000);
			StateStore store=(StateStore)Context.GetObject("StateStore");
			iterator=(IteratorState)store.Get("ITERATOR");
			// Stops without output when an iterator is stored and fY holds for rows@next.
			if(!(iterator==null||!ErrorContext.fY(Context.GetInput("rows@next")))) {
				return;
			}
			if(iterator!=null) {
				IterateRows();
			} else {
				GetSpreadsheetId();
				if(processor==null) {
					processor=ResponseStep;
				}
				iterator=new IteratorState();
				Context.SetObject("OpSettings",Settings);
				iterator.Rows=Context.RunAsIterator(processor,InputItem);
				int timeout=ErrorContext.ToInt(Context.GetInput("Timeout"),300);
				// The timeout is at least 300, so 120 becomes 300 and 600 stays 600. Capacity is
				// five pages, e.g. 5000 for the default page size of 1000.
				iterator.Rows.SetTimeout(timeout>300?timeout:300);
				iterator.Rows.SetCapacity(iteratorPageSize*5);
				iterator.Rows.SetThreads(1);
				store.Set("ITERATOR",iterator);
				IterateRows();
			}
		}

		public virtual void IterateRows() {
			for(int index=0;iterator.Rows.MoveNext()&&index<iteratorPageSize;index+=1) {
				iterator.Rows.PushRow(this.Context);
			}
		}
	}
}

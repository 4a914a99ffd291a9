namespace GoogleSheets {
	/// <summary>
	/// The next page of a paged read, shared in the run's objects as "PageProvider": the row step
	/// of a page (PagedUrlTransform) gives it the URL of the next page with aT; it is empty while
	/// there is none.
	/// </summary>
	internal class PageProvider {
		private string next;

		public void aT(string nextPage) { next = nextPage; }
	}
}

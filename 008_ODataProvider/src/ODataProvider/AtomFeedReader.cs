/*
 * Reads Atom feed XML through XmlItemReader. As elements start, it catches rel="next" links, and
 * it turns empty values of elements flagged null="true" into nulls. OnStartElement stores each
 * link in nextPageLinks when inside a repeat group, or in NextLink when outside one. WriteNextLink
 * then merges both into a single "meta:nextpage" value on the current row, records SavedCount and
 * finishes the row.
 */
using System;


namespace ODataProvider
{
	internal class AtomFeedReader : XmlItemReader, IXmlEventHandler
	{

		private CamlStringBuilder nextPageLinks = new CamlStringBuilder();
		public string NextLink = null;
		public int SavedCount = 0;
		private bool nullAfterLastNextLink = false;

		public AtomFeedReader(CommandArguments sm)
			: base(sm)
		{

		}

		public new void WriteNextLink()
		{

			if ((nextPageLinks.X() > 0 || NextLink != null) && this.resultRows.F() > 0)
			{
				nextPageLinks.vQ((nextPageLinks.X() > 0 && NextLink != null) ? "|" + NextLink : (NextLink != null) ? NextLink : "");

				for (int t = ((EventQueue)this.resultRows.b()).F(); t < this.elementIndexes.e(); ++t)
					((EventQueue)this.resultRows.b()).Add(null);
				this.elementIndexes.s("meta:nextpage", this.elementIndexes.e());
				((EventQueue)this.resultRows.b()).Add(nextPageLinks.ToString());
			}
			// SavedCount is taken before FinishRow, whether or not a next-page value was written.
			this.SavedCount = this.resultRows.F();
			this.FinishRow();
		}

		/// <summary>
		/// The new modifier hides the base method, so a call made through an XmlItemReader-typed
		/// reference runs the base version instead of this one.
		/// </summary>
		public new void OnStartElement(string namespaceURI, string localName, string qName, bool attrs)
		{
			if (localName.Equals("link"))
			{
				string rel = this.ReadXmlValue("rel");
				string href = this.ReadXmlValue("href");

				// The rel test is case-sensitive and only "next" counts; a link with an empty href
				// is dropped.
				if (!StringHelper.IsNullOrEmpty(rel) && rel.Equals("next") && !StringHelper.IsNullOrEmpty(href))
				{
					if (this.inRepeatGroup == true)
						nextPageLinks.vQ(nextPageLinks.X() > 0 ? "|" : "rabbithole=").vQ(href);
					else
						NextLink = href;
				}
			}

			// Each start element resets the flag from its own null attribute, and only the exact
			// text "true" sets it, so the flag reflects the most recent element; it is set before
			// the base handler runs.
			string tmpsn = this.ReadXmlValue("null");
			if ((!StringHelper.IsNullOrEmpty(tmpsn) && tmpsn.Equals("true")))
			{
				nullAfterLastNextLink = true;
			}
			else
			{
				nullAfterLastNextLink = false;
			}

			base.OnStartElement(namespaceURI, localName, qName, attrs);
		}

		protected internal override void AddValue(string nodeName, string nodeValue)
		{
			// Only an empty string becomes null; non-empty text under a null-flagged element
			// passes through unchanged.
			if (nullAfterLastNextLink && "".Equals(nodeValue))
			{
				nodeValue = null;
			}

			base.AddValue(nodeName, nodeValue);
		}

	}
}

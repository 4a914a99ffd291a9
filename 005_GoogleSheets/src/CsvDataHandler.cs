/*
 * Maps the OutputWriter lifecycle onto an XmlStreamIndexed writer. Initialize always creates a new
 * writer and then loads operation settings. PostInitialize appends the sub-repeat elements to the
 * repeat list and passes the aggregate map, the element map and the repeat elements to the writer.
 * Header text and each character chunk, turned into a string, are forwarded, and Finish flushes
 * what is pending. As an IWarningListener, xV advances Mode and pushes the current output row.
 */
using System.Collections.Generic;

namespace GoogleSheets
{
	internal class CsvDataHandler : OutputWriter, IWarningListener
	{
		public XmlStreamIndexed writer;
		public CsvDataHandler()
		{
		}

		public CsvDataHandler(IRequestContext c)
			: base(c)
		{
		}

		public override void ProcessHeader(string a)
		{
			this.writer.q(a);
		}

		public override void Initialize(IRequestContext c)
		{
			this.writer = new XmlStreamIndexed(c);
			this.LoadOpSettings(c);
		}

		public override void Attach(object a)
		{
			if (a != null && a is IWarningListener)
			{
				this.writer.g((IWarningListener)a);
			}
		}

		public override void PostInitialize()
		{
			this.RepeatElements.AddRange(this.SubRepeatElements);
			this.writer.IndexPaths(this.AggregateMap);
			this.writer.LoadValueMap(this.ElementMap);
			// Exactly one repeat element takes the single-path call; zero or several go to
			// ResetValueMap as the whole list.
			if (this.RepeatElements.GetCount() == 1)
			{
				this.writer.L(this.RepeatElements.ItemAt(0));
			}
			else
			{
				this.writer.ResetValueMap(this.RepeatElements);
			}
		}

		public override void WriteChars(char[] a, int b, int c)
		{
			this.writer.F(new string(a, b, c));
		}

		public override void Finish()
		{
			if (this.writer != null)
			{
				this.writer.FlushPending();
			}
		}

		/// <summary>
		/// Called after a read.
		/// </summary>
		/// <param name="c"></param>
		public void xV(IRequestContext c)
		{
			// Each call raises Mode by one and then emits the output row as it currently stands.
			this.Mode++;
			c.PushOutput();
		}
	}
}

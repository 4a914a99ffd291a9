/*
 * Maps the OutputWriter lifecycle onto a FlattenStreamBase writer. Initialize loads settings,
 * appends the sub-repeat elements to the repeat list and creates a writer only when none was
 * assigned, so a subclass can set its own first. PostInitialize passes the repeat elements and the
 * element map. Headers and chunks are forwarded, and Finish closes the writer out through xU when
 * one exists.
 */
using System.Collections.Generic;

namespace GoogleSheets
{
	internal class XmlDataHandler : OutputWriter
	{
		public FlattenStreamBase writer;

		public XmlDataHandler()
		{
		}

		public override void CreateReader()
		{
			base.CreateReader();
		}

		public override void ProcessHeader(string a)
		{
			this.writer.q(a);
		}

		public override void Initialize(IRequestContext c)
		{
			this.LoadOpSettings(c);
			this.RepeatElements.AddRange(this.SubRepeatElements);
			if (this.writer == null)
			{
				writer = new FlattenStreamBase(c);
			}
		}

		public override void Attach(object a)
		{
			if (a != null && a is IPagingHandler)
			{
				writer.g((IWarningListener)a);
			}
		}

		public override void PostInitialize()
		{
			writer.xS(this.RepeatElements);
			writer.xr(this.ElementMap);
		}

		public override void WriteChars(char[] a, int b, int c)
		{
			this.writer.q(a, b, c);
		}

		public override void Finish()
		{
			if (this.writer != null)
			{
				writer.xU();
			}
		}
	}
}

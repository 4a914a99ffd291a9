/*
 * Maps the OutputWriter lifecycle onto a JsonStreamBase processor. Initialize loads settings and
 * keeps a preassigned processor (as ExtendedDataHandler provides). Otherwise it creates a
 * JsonStreamBase when AggregateMap.A() is zero and a JsonStreamAggregates when it is not. It then
 * appends the sub-repeat elements to the repeat list and passes AggregateMap through xl when A()
 * is positive. PostInitialize passes the repeat elements and then the element map. The reader,
 * headers, chunks and end of input are forwarded, and the processor must exist before any of them.
 */
using System.Collections.Generic;

namespace GoogleSheets
{
	internal class SimpleDataHandler : OutputWriter
	{
		public JsonStreamBase processor = null;

		public SimpleDataHandler()
		{
		}

		public SimpleDataHandler(IRequestContext c)
			: base(c)
		{
		}

		public override void CreateReader()
		{
			base.CreateReader();
			this.processor.m((ErrorHandlerBase)Reader);
		}

		public override void ProcessHeader(string a)
		{
			this.processor.y(a);
		}

		public override void Initialize(IRequestContext c)
		{
			this.LoadOpSettings(c);
			if (this.processor == null)
			{
				this.processor = this.AggregateMap.A() == 0 ? new JsonStreamBase(c) : new JsonStreamAggregates(c);
			}

			this.RepeatElements.AddRange(this.SubRepeatElements);
			if (this.AggregateMap.A() > 0)
			{
				this.processor.xl(this.AggregateMap);
			}
		}

		public override void Attach(object a)
		{
			if (a != null && a is IPagingHandler)
			{
				this.processor.R((IWarningListener)a);
			}
		}

		public override void PostInitialize()
		{
			this.processor.F(this.RepeatElements);
			this.processor.xl(this.ElementMap);
		}

		public override void WriteChars(char[] a, int c, int d)
		{
			this.processor.q(a, c, d);
		}

		public override void Finish()
		{
			if (this.processor != null)
			{
				this.processor.q();
			}
		}
	}
}

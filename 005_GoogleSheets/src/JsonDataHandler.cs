/*
 * Maps the OutputWriter lifecycle onto a FeedClient. Initialize creates the client, sets two flags
 * on it and loads settings. It then passes the sub-repeat elements (a single-element call when
 * there is exactly one), the aggregate map and the delimited map. PostInitialize passes the
 * element map with the repeat elements in the same way. Only IEntryListener objects are attached.
 * Finish stores the client's q() result in Mode before calling t().
 */
using System;

namespace GoogleSheets
{
	internal class JsonDataHandler : OutputWriter
	{
		public FeedClient writer;
		public JsonDataHandler()
		{
		}

		public JsonDataHandler(IRequestContext c)
			: base(c)
		{
		}

		public override void Initialize(IRequestContext c)
		{
			writer = new FeedClient(c);
			writer.R(true);
			writer.d(false);
			this.LoadOpSettings(c);
			if (this.SubRepeatElements.GetCount() == 1)
			{
				writer.h(this.SubRepeatElements.ItemAt(0));
			}
			else
			{
				writer.q(this.SubRepeatElements);
			}

			writer.s(this.AggregateMap);
			writer.X(this.DelimitedMap);
		}

		public override void Attach(object a)
		{
			if (a != null && a is IEntryListener)
			{
				writer.n((IEntryListener)a);
			}
		}

		public override void ProcessHeader(string a)
		{
			writer.C(a);
		}

		public override void PostInitialize()
		{
			if (this.RepeatElements.GetCount() == 1)
			{
				writer.h(this.ElementMap, this.RepeatElements.ItemAt(0), true);
			}
			else
			{
				writer.s(this.ElementMap, this.RepeatElements, true);
			}
		}

		public override void WriteChars(char[] a, int b, int c)
		{
			string res = new String(a, b, c);
			writer.B(res);
		}

		public override void Finish()
		{
			this.Mode = writer.q();

			if (this.writer != null)
			{
				writer.t();
			}
		}
	}
}

/*
 * Maps the OutputWriter lifecycle onto a ResultWriter. Initialize keeps a preassigned writer or
 * creates one, sets two flags on it and loads settings. It then passes the sub-repeat elements (a
 * single-element call when there is exactly one), the aggregate map and the delimited map.
 * PostInitialize passes the element map with the repeat elements in the same way. CreateReader
 * hands the base reader to the writer, and only IPagingHandler objects are attached. Finish stores
 * the writer's h() result in Mode before calling m().
 */
namespace GoogleSheets
{
	internal class StreamDataHandler : OutputWriter
	{
		public ResultWriter writer;

		public StreamDataHandler()
		{
		}

		public StreamDataHandler(IRequestContext c)
			: base(c)
		{
		}
		public override void CreateReader()
		{
			base.CreateReader();
			this.writer.q(Reader);
		}

		public override void ProcessHeader(string a)
		{
			this.writer.p(a);
		}

		public override void Initialize(IRequestContext c)
		{
			if (this.writer == null)
			{
				writer = new ResultWriter(c);
			}

			this.writer.u(true);
			this.writer.dd(false);
			this.LoadOpSettings(c);
			if (this.SubRepeatElements.GetCount() == 1)
			{
				this.writer.X(this.SubRepeatElements.ItemAt(0));
			}
			else
			{
				this.writer.s(this.SubRepeatElements);
			}

			this.writer.t(this.AggregateMap);
			this.writer.z(this.DelimitedMap);
		}

		public override void Attach(object a)
		{
			if (a != null && a is IPagingHandler)
			{
				this.writer.L((IPagingHandler)a);
			}
		}

		public override void PostInitialize()
		{
			if (this.RepeatElements.GetCount() == 1)
			{
				this.writer.d(this.ElementMap, this.RepeatElements.ItemAt(0), true);
			}
			else
			{
				this.writer.u(this.ElementMap, this.RepeatElements, true);
			}
		}

		public override void WriteChars(char[] a, int b, int c)
		{
			this.writer.p(a, b, c);

		}

		public override void Finish()
		{
			this.Mode = this.writer.h();

			if (this.writer != null)
			{
				this.writer.m();
			}
		}
	}
}

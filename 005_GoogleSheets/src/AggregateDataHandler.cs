/*
 * Feeds a response stream through a JsonStreamAggregates instance by mapping the OutputWriter
 * lifecycle onto it. Initialize loads operation settings, creates the aggregator only when none
 * was assigned, and appends SubRepeatElements to RepeatElements. PostInitialize hands the repeat
 * elements to the aggregator, adds AggregateMap's entries into ElementMap and initializes the
 * aggregator with that map. CreateReader, ProcessHeader and WriteChars forward the reader, header
 * text and character chunks to the aggregator, so they need Initialize to have run first.
 */
using System.Collections.Generic;

namespace GoogleSheets
{
    internal class AggregateDataHandler : OutputWriter
    {
        /// <summary>
        /// Null until Initialize; if a caller assigns one beforehand, Initialize keeps it instead
        /// of creating another.
        /// </summary>
        public JsonStreamAggregates aggregator = null;

        public AggregateDataHandler()
        {
        }

        public AggregateDataHandler(IRequestContext c)
            : base(c)
        {
        }

        public override void CreateReader()
        {
			base.CreateReader();
            this.aggregator.m((ErrorHandlerBase)Reader);
        }

        public override void ProcessHeader(string a)
        {
            this.aggregator.y(a);
        }

        public override void Initialize(IRequestContext c)
        {
			this.LoadOpSettings(c);
            if (this.aggregator == null)
            {
                this.aggregator = new JsonStreamAggregates(c);
            }

            this.RepeatElements.AddRange(this.SubRepeatElements);
        }

        public override void Attach(object a)
        {
            // Only IPagingHandler objects are attached; null or any other object is ignored.
            if (a != null && a is IPagingHandler)
            {
                this.aggregator.R((IWarningListener)a);
            }
        }

        public override void PostInitialize()
        {
            this.aggregator.F(this.RepeatElements);
            // Aggregate entries go into ElementMap before the aggregator is initialized, so the
            // one map given to Initialize carries them as well.
            if (this.AggregateMap.A() > 0)
            {
                KeyEnumerator e = this.AggregateMap.F();
                while (e.HasMoreElements())
                {
                    string key = (string)e.NextElement();
                    string value = (string)this.AggregateMap.O(key);
                    this.ElementMap.p(key, value);
                }
            }

            this.aggregator.Initialize(this.ElementMap);
        }

        public override void WriteChars(char[] a, int b, int c)
        {
            this.aggregator.q(a, b, c);
        }

        public override void Finish()
        {
            // The null check lets Finish run on a handler that was never initialized.
            if (this.aggregator != null)
            {
                this.aggregator.q();
            }
        }
    }
}

/*
 * Runs an inner operation, collects the records it reports through AddRecord, and writes them
 * after a row that carries the affected-row count. Execute hands the input item and a new tracker
 * item to ErrorContext.az and marks the tracker with FromRecordsAffected=true. It then runs the
 * inner operation with this instance as listener and emits @affectedrows, followed by one output
 * row per record.
 */
using System;

namespace GoogleSheets
{

	internal class RecordSetExecutor : IApiMethod, IDescribed
    {
      private readonly bool defaultToOne;

      private IApiMethod innerOperation;

      private ExpressionList<Item> records;

      /// <summary>
      /// Runs the inner operation and writes the affected row count and the collected records.
      /// </summary>
      /// <param name="a"/>
      /// <exception cref="ApiException"/>
      public void Execute(IRequestContext a)
        {
            Item oTracker = ApiRequestFactory.K();
            ErrorContext.az(a.GetInputItem(), oTracker, false);
            oTracker.AddEntry("FromRecordsAffected", "true");
            a.RunWithListener(this.innerOperation, oTracker, this);
            // With defaultToOne set and nothing collected, the count reported is 1 instead of 0;
            // otherwise it is the number of records. Example: defaultToOne true gives 1 for no
            // records and 3 for three records.
            if (!(this.defaultToOne && this.records.GetCount() == 0))
            {
                RecordSetExecutor.WriteAffectedRows(a, this.records.GetCount());
            }
            else
            {
                RecordSetExecutor.WriteAffectedRows(a, 1);
            }
            // Records follow the count row, in the order AddRecord received them.
            RecordSetExecutor.WriteRecords(a, this.records);
        }

      public static void WriteRecords(IRequestContext a, ExpressionList<Item> b)
        {
            var oL = b.CreateEnumerator();
            try
            {
                while (oL.MoveNext())
                {
                    Item itr = oL.Current;
                    // Each record's parameters are copied onto the shared output item before that
                    // item is pushed.
                    ConnectionHelpers.CopyParameters(itr, a.GetOutputItem());
                    a.PushOutput();
                }
            }

            finally
            {
                if (oL != null)
                {
                    ((IDisposable)oL).Dispose();
                }
            }
        }

      public static void WriteAffectedRows(IRequestContext context, int count)
        {
            Item header = context.GetOutputItem();
            header.AddEntry("@affectedrows", "" + count);
            context.PushOutput();
        }

        public string GetSourceName()
        {
            return null;
        }

        public void AddRecord(Item a)
        {
            this.records.Add(a);
        }
	}
}

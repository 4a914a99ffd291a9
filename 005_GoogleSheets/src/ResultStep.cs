/*
 * Response handler that the actions in these files hand to the context when they run their
 * requests. CreateWriter builds an AggregateDataHandler on the current Request, passes this
 * handler to R on that handler's aggregator, and returns the AggregateDataHandler as the writer.
 */
namespace GoogleSheets {
   ///
   /// Summary description for ResultStep.
   /// 
   internal class ResultStep:HttpResponseHandler {
      public override OutputWriter CreateWriter() {
         AggregateDataHandler xQLocalPostParseHandler;
         xQLocalPostParseHandler = new AggregateDataHandler(Request);
         JsonStreamBase xGPostParseEventHandler = xQLocalPostParseHandler.aggregator;

                  // Register your event handler functions here.
                  xGPostParseEventHandler.R(this);
               return xQLocalPostParseHandler;
      }
   }
}

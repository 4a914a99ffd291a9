/*
 * Writes the JSON result of a service operation as a collection feed. InitializeEntry runs the
 * base setup, switches to multi-row framing, sets the context path to a "Collection(...Output)"
 * form and, when an Operation is present, replaces Columns with the operation's output arguments.
 * WriteResponseBody answers with status 204 and no body when the operation declares no outputs and
 * nothing was written; otherwise it defers to the base writer. SetStatusCode sets 400 for empty
 * results and 200 otherwise.
 */
using System;

namespace Twitter.Connector
{
    /// <summary>
    /// REST response wrapper for the results of a service operation
    /// </summary>
    internal sealed class CollectionResultWriter : JsonPayloadWriter
    {

        public override void InitializeEntry(ExecutionContext pResultset)
        {
            base.InitializeEntry(pResultset);

            // Forces feed framing, so the base writer emits an array wrapper rather than a single
            // object.
            this.SingleEntry = false;

            // Example: namespace "Twitter" and set "Search" give
            // "Collection(Twitter.SearchOutput)".
            this.SetPath = "Collection(" + SchemaNamespace + "." + EntitySetName + "Output)";

            if (Operation != null)
            {
                // Columns are keyed by the lowercased argument name, with the alias as display
                // name falling back to the name; Name "Id" with an empty alias gives key "id" and
                // column "Id".
                Columns.Clear();
                for (int o = 0; o < Operation.Outputs.Count(); o++)
                {
                    OperationArgument MT = (OperationArgument)Operation.Outputs.Get(o);
                    string param = MT.Name;
                    string paramValue = MT.Alias;
                    if (StringHelper.IsNullOrEmpty(paramValue))
                    {
                        paramValue = MT.Name;
                    }
                    string paramType = MT.Type;

                    Columns.Add(param.ToLower(), new ODataFeedWriter.FeedColumn(paramValue, paramType));
                }
            }
        }

        public override void WriteResponseBody(ExecutionContext pResultset)
        {
            // 204 is set only when no error was written, the operation has no outputs and no rows
            // were written; the base body is then not written.
            if (!this.ErrorWritten && Operation != null && (Operation.Outputs == null || Operation.Outputs.Count() == 0) && this.RowsWritten <= 0)
            {
                Item output = pResultset.GetItem("_response");
                if (output != null)
                {
                    output.SetAttribute("statuscode", "" + 204);
                }
            }
            else
            {
                base.WriteResponseBody(pResultset);
            }
        }

        protected internal override void SetStatusCode(ExecutionContext pResultset, bool pIsEmpty)
        {
            Item output = pResultset.GetItem("_response");
            if (output != null)
            {
                // Unlike the 204 case above, an empty result reported here is treated as status
                // 400.
                if (pIsEmpty)
                {
                    output.SetAttribute("statuscode", "400");
                }
                else
                {
                    output.SetAttribute("statuscode", "200");
                }
            }
        }

    }
}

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

            this.W = false;

            this.bmx = "Collection(" + bmu + "." + bmv + "Output)";

            if (bmw != null)
            {
                bna.Clear();
                for (int o = 0; o < bmw.bqx.Count(); o++)
                {
                    OperationArgument MT = (OperationArgument)bmw.bqx.Get(o);
                    string param = MT.Name;
                    string paramValue = MT.Alias;
                    if (StringHelper.IsNullOrEmpty(paramValue))
                    {
                        paramValue = MT.Name;
                    }
                    string paramType = MT.Type;

                    bna.Add(param.ToLower(), new ODataFeedWriter.FeedColumn(paramValue, paramType));
                }
            }
        }

        public override void WriteResponseBody(ExecutionContext pResultset)
        {
            if (!this.l && bmw != null && (bmw.bqx == null || bmw.bqx.Count() == 0) && this.q <= 0)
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

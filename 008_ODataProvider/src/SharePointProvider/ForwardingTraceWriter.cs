using System;


namespace SharePointProvider
{

	#region ForwardingTraceWriter 

    /// <summary>
    /// Forwards stream callbacks to a client and writes the client's trace buffers.
    /// </summary>
    sealed internal class ForwardingTraceWriter: RpcStreamingBase
    {
        private const int RequestTrace = 0;
        private const int ResponseTrace = 1;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="source">The client whose settings are taken over.</param>
        /// <param name="context">Passed on to the base class.</param>
        public ForwardingTraceWriter(SharePointClient source, Object context) : base(null, context)
        {
            client = source;

            // Takes over the settings of the source client, so a trace written here lands in the
            // same buffers and follows the same logging state as the client.
            Fu(client.Bv());
            MM(client.Xn());
            ((IRequestHost)this).u(((IRequestHost)client).e());
            this.PQ(client.Ft());

            // Only whether the client has a result filter carries over; a non-null filter becomes
            // a fresh ResultFilter, not a shared reference.
            if(client.bqt == null) 
            {
                bqt = null;

            }    else   {
                bqt = new ResultFilter();
            }

            Fh(client.Fa());
            Pl(client.Fx());
        }

        /// <summary>
        /// Forwards text to the client.
        /// </summary>
        public override void WriteText(String text)
        {
            client.ForwardText(text);
        }

        /// <summary>
        /// Forwards bytes to the client.
        /// </summary>
        public override void WriteBytes(byte[] data, string name, string contentType, string encoding, bool[] flags)
        {
            client.ForwardBytes(data, name, contentType, encoding, flags);
        }

        /// <summary>
        /// Writes a separator line into the request or response trace when that trace already holds data.
        /// </summary>
        /// <param name="traceType">0 for the request trace, 1 for the response trace.</param>
        public override void WriteSeparator(int traceType)
        {
            if(client != null && client.IsLogging())
            {
                String separator = "\r\n==============================================================\r\n";
                byte[] separatorBytes = TextCodec.ET(separator);

                // A separator goes in only when the trace already holds data, so an empty trace
                // never starts with a separator line.
                if(traceType == RequestTrace && client.GetRequestLength() > 0)
                {
                    client.AppendRequest(separator);
                }    
                else if(traceType == ResponseTrace && client.GetResponseLength() > 0)
                {
                    // The response trace takes bytes, so the separator goes through TextCodec
                    // first; the request trace takes the string as it is.
                    client.AppendResponseBytes(separatorBytes, separatorBytes.Length);
                }

            }
        }

        /// <summary>
        /// Writes the local buffer into the request or response trace.
        /// </summary>
        /// <param name="traceType">0 for the request trace, any other value for the response trace.</param>
        public override void WriteSummary(Int32 traceType)
        {
            if(client != null && client.IsLogging())
            {
                // Any value other than 0 counts as the response trace here, unlike WriteSeparator,
                // which ignores values other than 0 and 1.
                if(traceType == RequestTrace)
                {
                    client.AppendRequest(Bh());
                }
                else
                {
                    client.AppendResponseBytes(FY(), FY().Length);
                }
            }
        }

        /// <summary>
        /// Appends the given text as a line to the client's record buffer.
        /// </summary>
        public override void WriteEntry(Int32 code, string text, string detail)
        {
            // Code and detail are dropped; each entry becomes one CRLF-ended line of text.
            client.RecordBuffer.a(text);
            client.RecordBuffer.a("\r\n");
        }


        private SharePointClient client;
    }
    #endregion 

}

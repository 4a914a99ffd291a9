using System;

namespace Twitter.Connector
{
    /// <summary>
	/// OData JSON services file outputter
	/// </summary>
	internal sealed class JsonServiceDocumentWriter : AtomServiceDocumentWriter
	{
        private int entryCount = 0;

		/// <summary>
		/// outputs a single record from the metadata
		/// </summary>
		public override void WriteResourceEntry(ExecutionContext pResult, Item pRow)
		{
			if (!bms)
				InitializeService(pResult);

			bool continueOn = pRow == null || StringHelper.IsNullOrEmpty(pRow.h("odata:name"))
                || Helpers.p(pRow.h("odata:kind"), "FunctionImport");
			if (!continueOn)
			{
				// output comma 
				if (entryCount > 0)
				{
					F.Ft(",");
				}

				if (this.ODataVersion > Version3)
				{
					F.Ft("{\"name\":\"").Ft(JsonEscaper.X(pRow.h("odata:name"))).Ft("\",\"kind\":\"").Ft(JsonEscaper.X(pRow.h("odata:kind"))).Ft("\",\"url\":\"").Ft(JsonEscaper.X(StringHelper.StripBrackets(pRow.h("odata:name")))).Ft("\"}");
				}
				else if (this.ODataVersion > Version2)
				{
					F.Ft("{\"name\":\"").Ft(JsonEscaper.X(pRow.h("odata:name"))).Ft("\",\"url\":\"").Ft(JsonEscaper.X(StringHelper.StripBrackets(pRow.h("odata:name")))).Ft("\"}");
				}
				else
				{
					F.Ft("\"").Ft(JsonEscaper.X(StringHelper.StripBrackets(pRow.h("odata:name")))).Ft("\"");
				}
				entryCount++;

            }
            WW(pResult);
        }

		protected internal override bool CanWriteFlat()
		{
			bool returnCode = true;

			return returnCode;
		}

        protected internal override string GetContentType(ExecutionContext pResult)
        {
            string contentType = "application/json;charset=utf-8";
            return contentType;
        }

        // Write the service definition
		protected internal override void WriteServiceHeader(String pDefaultName)
		{
			if (this.ODataVersion >= ServiceDocumentWriter.Version4)
			{
				F.Ft("{\"@odata.context\":\""+this.BaseUri+"$metadata\",\"value\":[");
			}
			else if (this.ODataVersion > ServiceDocumentWriter.Version2)
			{
				F.Ft("{\"odata.metadata\":\""+this.BaseUri+"$metadata\",\"value\":[");			
			}
			else
			{
				F.Ft("{\r\n");
				F.Ft("");
				F.Ft("\"EntitySets\" : [\r\n");
			}
		}

		protected internal override void WriteWorkspaceEnd()
		{
			if (this.ODataVersion > ServiceDocumentWriter.Version2)
			{
				F.Ft("]}");
			}
			else
			{
				F.Ft("\r\n]");
				F.Ft("\r\n}");
				F.Ft("\r\n}");
			}
		}
	}
}

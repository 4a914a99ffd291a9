/*
 * Writes the service document as JSON, reusing the Atom base's InitializeService (BaseUri and
 * HeaderWritten) and overriding the header, entry and closing steps. Version 4 lists objects with
 * name, kind and url, version 3 objects with name and url, and versions 1 and 2 plain name strings
 * under "EntitySets". entryCount places commas between entries, and the content type is always
 * JSON regardless of request headers.
 */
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
			if (!HeaderWritten)
				InitializeService(pResult);

			// Rows that are null, have no name or have kind FunctionImport (case-insensitive) are
			// skipped; every other kind is listed, including singletons at any version, unlike the
			// Atom writer.
			bool continueOn = pRow == null || StringHelper.IsNullOrEmpty(pRow.GetValue("odata:name"))
                || Helpers.EqualsIgnoreCase(pRow.GetValue("odata:kind"), "FunctionImport");
			if (!continueOn)
			{
				// output comma 
				if (entryCount > 0)
				{
					OutputText.Append(",");
				}

				if (this.ODataVersion > Version3)
				{
					// Name and kind are JSON-escaped; the url is the name after StripBrackets,
					// also escaped.
					OutputText.Append("{\"name\":\"").Append(JsonEscaper.Escape(pRow.GetValue("odata:name"))).Append("\",\"kind\":\"").Append(JsonEscaper.Escape(pRow.GetValue("odata:kind"))).Append("\",\"url\":\"").Append(JsonEscaper.Escape(StringHelper.StripBrackets(pRow.GetValue("odata:name")))).Append("\"}");
				}
				else if (this.ODataVersion > Version2)
				{
					OutputText.Append("{\"name\":\"").Append(JsonEscaper.Escape(pRow.GetValue("odata:name"))).Append("\",\"url\":\"").Append(JsonEscaper.Escape(StringHelper.StripBrackets(pRow.GetValue("odata:name")))).Append("\"}");
				}
				else
				{
					OutputText.Append("\"").Append(JsonEscaper.Escape(StringHelper.StripBrackets(pRow.GetValue("odata:name")))).Append("\"");
				}
				entryCount++;

            }
            WriteText(pResult);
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
				// BaseUri was already settled by InitializeService, which calls this method only
				// after computing it.
				OutputText.Append("{\"@odata.context\":\""+this.BaseUri+"$metadata\",\"value\":[");
			}
			else if (this.ODataVersion > ServiceDocumentWriter.Version2)
			{
				OutputText.Append("{\"odata.metadata\":\""+this.BaseUri+"$metadata\",\"value\":[");			
			}
			else
			{
				// Versions 1 and 2 open an object holding the "EntitySets" array;
				// WriteWorkspaceEnd closes it.
				OutputText.Append("{\r\n");
				OutputText.Append("");
				OutputText.Append("\"EntitySets\" : [\r\n");
			}
		}

		protected internal override void WriteWorkspaceEnd()
		{
			// Version 3 and later close with "]}"; versions 1 and 2 close the array and then write
			// two closing braces.
			if (this.ODataVersion > ServiceDocumentWriter.Version2)
			{
				OutputText.Append("]}");
			}
			else
			{
				OutputText.Append("\r\n]");
				OutputText.Append("\r\n}");
				OutputText.Append("\r\n}");
			}
		}
	}
}

/*
 * Builds an AtomPub service document as text in OutputText: an XML header with the base URI and
 * namespaces and an open workspace, then one element per metadata row, then the closing tags.
 * Whichever of WriteResourceEntry or WriteServiceDocument runs first calls InitializeService once,
 * guarded by HeaderWritten; it settles BaseUri before the header is written. After each step the
 * accumulated text is passed to WriteText. GetContentType chooses between application/xml and
 * application/atomsvc+xml from the odata:format value or the Accept header. The JSON service
 * writer subclass reuses this flow by overriding the header, entry and end methods.
 */
using System;

namespace Twitter.Connector
{
    /// <summary>
	/// Base class for OData services file
	/// </summary>
	internal class AtomServiceDocumentWriter : ServiceDocumentWriter
	{
		/// <summary>
		/// Writes last part of results
		/// </summary>
		public override void WriteServiceDocument(ExecutionContext pResult)
		{
            // The header is written here too, so a service with no rows still gets an opening
            // before the closing tags.
            if (!HeaderWritten)
                InitializeService(pResult);
            WriteWorkspaceEnd();
            WriteText(pResult);
		}


		/// <summary>
		/// Writes one object containing the results
		/// </summary>
		public override void WriteResourceEntry(ExecutionContext pResult, Item pRow)
		{
			if (!HeaderWritten)
				InitializeService(pResult);

            // Only rows with a non-empty kind and name are written, and the kind is compared after
            // ToLower, so "EntitySet" and "entityset" both produce a collection element; other
            // rows are skipped, but the text is still passed to WriteText.
            if (pRow != null && !StringHelper.IsNullOrEmpty(pRow.GetValue("odata:kind")) && !StringHelper.IsNullOrEmpty(pRow.GetValue("odata:name")) && pRow.GetValue("odata:kind").ToLower().Equals("entityset"))
            {
				this.WriteCollectionEntry(pRow.GetValue("odata:name"));
            }
            else if (pRow != null && !StringHelper.IsNullOrEmpty(pRow.GetValue("odata:kind")) && !StringHelper.IsNullOrEmpty(pRow.GetValue("odata:name")) 
				&& pRow.GetValue("odata:kind").ToLower().Equals("singleton") && this.ODataVersion >= Version4)
            {
				// The metadata: prefix is only declared in the header for version 4 and later,
				// which is why singletons need that version.
				this.WriteWorkspaceItem("metadata:singleton", pRow.GetValue("odata:name"));
            }

	        WriteText(pResult);
		}

        protected internal virtual void WriteServiceHeader(string pDefaultName)	
        {
            OutputText.Append("<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\"?>\r\n");
            OutputText.Append("<service xml:base=\"");
            // A null name becomes "Default" and is used only for the workspace title.
            if (pDefaultName == null)
            {
                pDefaultName = "Default";
            }
            // BaseUri must already be set by InitializeService, because it becomes the xml:base
            // attribute.
            OutputText.Append(this.BaseUri);
            OutputText.Append("\" ");
            OutputText.Append("xmlns:atom=\"http://www.w3.org/2005/Atom\" ");
            OutputText.Append("xmlns:app=\"http://www.w3.org/2007/app\" ");
            if (this.ODataVersion >= Version4)
            {
                OutputText.Append("xmlns:metadata=\"").Append("http://docs.oasis-open.org/odata/ns/metadata").Append("\" ");
                OutputText.Append("metadata:context=\"$metadata\" ");
            }
            OutputText.Append("xmlns=\"http://www.w3.org/2007/app\">\r\n");
            OutputText.Append(SingleIndent + "<workspace>\r\n");
            OutputText.Append(DoubleIndent + "<atom:title>" + pDefaultName + "</atom:title>\r\n");
        }

        protected internal virtual void WriteCollectionEntry(string pCollection)
		{
			WriteWorkspaceItem("collection", pCollection);
		}

        protected internal virtual void WriteWorkspaceItem(string pType, string pCollection)
		{
            // pType becomes the element name as given (both callers here pass literal names),
            // while the collection name goes through Helpers.EscapeXml for both the href and the
            // title.
            OutputText.Append(DoubleIndent+"<"+pType+" href=\"");
            OutputText.Append(Helpers.EscapeXml(pCollection));
            OutputText.Append("\">\r\n");
            OutputText.Append(TripleIndent + "<atom:title>");
            OutputText.Append(Helpers.EscapeXml(pCollection));
            OutputText.Append("</atom:title>\r\n");
            OutputText.Append(DoubleIndent + "</" + pType + ">\r\n");
		}

        protected internal virtual void WriteWorkspaceEnd()
		{
			OutputText.Append(SingleIndent+"</workspace>\r\n</service>\r\n");
		}

        protected internal void InitializeService(ExecutionContext pResult)
        {
            // Setting the flag before writing means later entry calls skip initialization.
            HeaderWritten = true;
            Item data = pResult.PeekOutput();
            // BaseUri starts as the rss:link of the current output item and is replaced by
            // odata:link when that value is present.
            this.BaseUri = data != null ? data.GetValue("rss:link") : null;
            if (data != null && data.GetValue("odata:link") != null)
            {
                this.BaseUri = data.GetValue("odata:link");
                if (this.BaseUri == null)
                {
                    this.BaseUri = "";
                }
                int x1 = this.BaseUri.IndexOf(".rsc");
                if (x1 > -1)
                {
                    this.BaseUri = StringHelper2.Substring(this.BaseUri, 0, x1 + 4) + "/";
                }

				string db = RequestDatabase.GetDatabase(SessionFactory.GetCurrent());
				if (!StringHelper.IsNullOrEmpty(db))
				{
					this.BaseUri = this.BaseUri + "@" + db + "/";
				}
            }

            WriteServiceHeader(ServiceName);
            WriteText(pResult);
        }

        protected internal override string GetContentType(ExecutionContext pResult)
        {
            Item output = pResult.PeekOutput();
            string fo = output.GetValue("odata:format");
            string contentType;
            // An explicit odata:format takes precedence over the Accept header; only "xml" or
            // "application/atom+xml" (case-insensitive) give application/xml, any other format
            // gives atomsvc.
            if (Helpers.IsNullOrEmpty(fo))
            {
                String accept = pResult.GetItem("").GetValue("Accept");
                if (!Helpers.IsNullOrEmpty(accept))
                {
                    // The Accept check is a substring search, so "text/html,
                    // application/xml;q=0.9" selects application/xml.
                    if (accept.IndexOf("application/xml") > -1 || accept.IndexOf("application/atom+xml") > -1)
                    {
                        contentType = "application/xml;charset=utf-8";
                    }
                    else
                    {
                        contentType = "application/atomsvc+xml;charset=utf-8";
                    }

                }
                else
                {
                    contentType = "application/atomsvc+xml;charset=utf-8";
                }
            }
            else
            {
                if (StringHelper2.EqualsIgnoreCase(fo, "xml") || StringHelper2.EqualsIgnoreCase(fo, "application/atom+xml"))
                {
                    contentType = "application/xml;charset=utf-8";
                }
                else
                {
                    contentType = "application/atomsvc+xml;charset=utf-8";
                }
            }
            return contentType;
        }

        /// <summary>
        /// Shared with the JSON subclass, which writes it into its context URL.
        /// </summary>
        protected internal String BaseUri = "";
	}
}

/*
 * Writes OData JSON feeds and single entries into OutputText, shaped by version: version 1 opens
 * an object and a bare array, version 2 nests the array under "results", version 3 adds
 * odata.metadata and version 4 @odata.context before "value". The expected order is
 * InitializeEntry for the type name and URI, WriteFeedStart to open the output with an optional
 * JSONP callback, WriteEntry per row to emit relationship properties and then columns, and
 * WriteFeedEnd to close with the next link, count and callback. rowCount places commas between
 * rows, RowsSinceFlush triggers periodic WriteText calls, and hasError, set by BeginEntry, makes
 * WriteFeedEnd write nothing.
 */
using System;
using System.Data.Common;
using System.Runtime.InteropServices;

namespace Twitter.Connector
{
    /// <summary>
	/// REST response wrapper for OData JSON
	/// </summary>
	internal class JsonPayloadWriter : ODataFeedWriter
	{
        /// <summary>
        /// Key names of the version 1 and 2 "__metadata" object written by WriteMetadata.
        /// </summary>
        public static string MetadataKey = "__metadata";
        public static string UriPropertyName = "uri";
        public static string TypePropertyName = "type";
        /// <summary>
        /// Counts entries written by this instance; every entry after the first is preceded by ",
        /// ".
        /// </summary>
        private int rowCount = 0;

        private string entityTypeName = null;
        private string entityUri = null;

		/// <summary>
		/// Prepare the object for initial use
		/// </summary>
		public override void InitializeEntry(ExecutionContext pResultset)
		{
			base.InitializeEntry(pResultset);

			// When CollectionResultWriter is the caller, this runs before it assigns its own
			// SetPath, so entityUri uses the SetPath in effect at this point.
			entityTypeName = SchemaNamespace + "."+EntitySetName;
			entityUri = base.BaseAddress+SetPath;
		}

		protected internal override bool CanWriteNested()
		{
			bool returnCode = true;

			return returnCode;
		}

		/// <summary>
		/// Keeps the feed from being closed after an error
		/// </summary>
		protected internal override void BeginEntry(ExecutionContext pResultset, ConnectorException pError)
		{
			base.BeginEntry(pResultset, pError);
            // With the flag set, WriteFeedEnd returns at once: no closing brackets, callback close
            // or flush are appended.
            hasError = true;
			
		}

		/// <summary>
		/// Writes start of the feed
		/// </summary>
		protected internal override void WriteFeedStart(ExecutionContext pResultset, Item pRow)
		{
			String callback = GetCallback();
			// GetCallback returns null for names with disallowed characters, so no JSONP wrapper
			// is written for them.
			if (!Helpers.IsNullOrEmpty(callback))
			{
				OutputText.Append(callback).Append("(");
			}

			if (this.ODataVersion >= ODataFeedWriter.Version3)
			{
				if (this.ODataVersion >= ODataFeedWriter.Version4)
				{
					OutputText.Append("{\"@odata.context\":\"");
				}
				else
				{
					OutputText.Append("{\"odata.metadata\":\"");
				}
				OutputText.Append(base.BaseAddress).Append("$metadata#").Append(StringHelper.StripBrackets(SetPath)).Append("\",");
				
				string inlinecount = "";
				string count = RequestInput.GetAttribute("odata:return_count", true);
				// Version 3 writes a count only when odata:inlinecount is exactly "allpages";
				// version 4 writes one when odata:count parses as true or return_count is set. A
				// missing count is written as 0, and return_count "42" gives "@odata.count":42,.
				if (this.ODataVersion < ODataFeedWriter.Version4)
				{
					String rtcount = RequestInput.GetAttribute("odata:inlinecount", true);
					if (StringHelper.EqualsOrdinal(rtcount, "allpages"))
					{
						inlinecount = "\"odata.count\":" + (count == null ? "0" : count) + ",";
					}
				}
				else
				{
					if (StringHelper.ParseBoolean(RequestInput.GetAttribute("odata:count", true), false) || !StringHelper.IsNullOrEmpty(RequestInput.GetAttribute("odata:return_count", false)))
					{
						inlinecount = "\"@odata.count\":" + (count == null ? "0" : count) + ",";
					}
				}
				if (!StringHelper.IsNullOrEmpty(inlinecount))
				{
					OutputText.Append(inlinecount);
				}
				OutputText.Append("\"value\":[");
			}
            else
            {
                // The arrays opened here are closed in WriteFeedEnd, which mirrors the version 1
                // and version 2 shapes.
                if (this.ODataVersion == ODataFeedWriter.Version1)
                {
                    OutputText.Append("{\r\n");
                    OutputText.Append("");
                }
                else
                {
                    OutputText.Append("{\r\n");
                    OutputText.Append("");
                    OutputText.Append("\"results\": ");
                }
                OutputText.Append("[");
            }

		}

		/// <summary>
		/// Writes a row
		/// </summary>
		protected internal override void WriteEntry(ExecutionContext pResultset, Item pRow)
		{
			// RowsWritten feeds CollectionResultWriter's 204 check; SetEntryKey runs first because
			// WriteMetadata falls back to EntryKey for the uri.
			RowsWritten++;
            SetEntryKey(pRow);

            if (SingleEntry)
            {
                String callback = GetCallback();
                if (!Helpers.IsNullOrEmpty(callback))
                {
                    OutputText.Append(callback).Append("(");
                }
            }
            if (this.rowCount > 0)
            {
                OutputText.Append(", ");
            }
            OutputText.Append("{");

            if (SingleEntry)
            {
                // Version 4 ends the context with "/$entity", version 3 with "/@Element"; versions
                // 1 and 2 write no context.
                if (this.ODataVersion >= ODataFeedWriter.Version3)
                {
                    if (this.ODataVersion >= ODataFeedWriter.Version4)
                    {
                        OutputText.Append("\"@odata.context\":\"").Append(base.BaseAddress).Append("$metadata#").Append(StringHelper.StripBrackets(SetPath)).Append("/$entity\"");
                    }
                    else
                    {
                        OutputText.Append("\"odata.metadata\":\"").Append(base.BaseAddress).Append("$metadata#").Append(StringHelper.StripBrackets(SetPath)).Append("/@Element\"");
                    }
                    this.WriteSeparator();
                }
                else
                {
                    OutputText.Append("");
                }
            }

            // Below version 3 each entry starts with a __metadata object whose uri is entityUri
            // plus the entry key.
            if (this.ODataVersion < ODataFeedWriter.Version3)
            {
                WriteMetadata(entityUri, entityTypeName, "");
            }

			Item metadata = pResultset.PeekOutput();
			// Loop through relationship elements and add to output
			string relname;
			string tablename;
			string reltable;
			string reltype;
			// Relationship values are read by 1-based position, from 1 up to the number of
			// relationship:name values.
			for (int r = 1; r <= pRow.CountValues("relationship:name"); r++)
			{
                relname = pRow.GetValueAt("relationship:name", r);
				tablename = StringHelper.ToLower(relname);
				reltable = pRow.GetValueAt("relationship:table", r);

				// find the metadata fields
				reltype = pRow.GetValueAt("relationship:type", r);
				
				// Find out what fields we should output for this type
                ItemList mdfields = (ItemList)metadata.GetNames(tablename + ":*");
                // Fields come from metadata names matching "table:*"; a relationship with no such
                // fields emits no property at all.
                if (mdfields.Count() <= 0)
                {
                    continue; // no need; nothing to do
                }

                // Filter out non select fields
                StringCollection<String> selectFields = (StringCollection<String>)ExpandedFields.Get(tablename);

                // The item count comes from "<table>_count", defaulting to 0; a relationship type
                // of 1 always writes exactly one item.
                int count = StringHelper.ToInt(pRow.GetValue(tablename + "_count"), 0);
                if (StringHelper.ToInt(reltype) == 1) {
                    // is one
                    count = 1;
                }
                if (this.ODataVersion < ODataFeedWriter.Version3)
                {
                    this.WriteSeparator();
                }

                OutputText.Append("\"").Append(relname).Append("\": ");
                bool canbeempty = true;
                TextBuilder bm = new TextBuilder();
                // Loop through one or many
                String[] columns = new String[mdfields.Count()];
                String[] values = new String[mdfields.Count()];
                String[] types = new String[mdfields.Count()];
                for (int m = 0; m < mdfields.Count(); m++)
                {
					string fullname = mdfields.Get(m).ToString();
                    if (selectFields != null && !selectFields.Contains(fullname))
                    {
                        continue;
                    }

					// verify the metadata field we are about to loop through belongs to this table
					if (!fullname.StartsWith(tablename + ":"))
					{
						continue;
					}
					columns[m] = fullname;
					values[m] = metadata.GetAttribute(fullname, true);
					// The type key joins table and field name with underscores: table "user" and
					// field "user:name" read "user_name_type".
					types[m] = metadata.GetValue(tablename + "_" + StringHelper2.Substring(fullname, tablename.Length + 1) + "_type");
                }

                // Item values are read with a 0-based suffix, e.g. "user:name_0", while keys below
                // use the 1-based position c + 1.
                for (int c = 0; c < count; c++)
                {
                    bm.Append("{");

                    if (this.ODataVersion < ODataFeedWriter.Version3)
                    {
                        // Version 1 and 2 nested items carry a key in their uri: key 5 gives
                        // "(5)", and a key typed "string" such as abc gives "('abc')".
                        string key = pRow.GetValueAt(tablename + "_key", (c + 1));
                        if (!StringHelper.IsNullOrEmpty(key))
                        {
                            if (StringHelper.EqualsIgnoreCase(pRow.GetValueAt(tablename + "_key_type", (c + 1)), "string"))
                            {
                                key = "'" + key + "'";
                            }
                            key = "(" + key + ")";
                        }

                        WriteMetadata(base.BaseAddress + reltable, SchemaNamespace + "."+reltable,key, bm);
                        AppendSeparator(bm);
                    }

					// Despite its name, this flag becomes true once a property has been written,
					// so a separator precedes every property after the first.
					bool first = false;
					for (int a = 0; a < mdfields.Count(); a++)
					{
						// Check if we should output this column
						if (null == columns[a])
						{
							continue;
						}

						// get a column value		
						string value = pRow.GetValue(columns[a] + "_" + c);
                        // If every value is null or empty, canbeempty stays true and the built
                        // text is discarded in favour of [] or null.
                        if (canbeempty && !StringHelper.IsNullOrEmpty(value)) {
                            canbeempty = false;
                        }

                        if (first)
						{
							AppendSeparator(bm);
						}
						WriteProperty(values[a], types[a], value, bm);
						first = true;
					}

                    bm.Append("}");
                    if (c < (count - 1))
                    {
                        AppendSeparator(bm);
                    }
                }

                if (!canbeempty)
                {
                    // Relationship type 0 wraps the items in an array; any other type writes the
                    // object text as is.
                    if (StringHelper.ToInt(reltype) == 0)
                    {
                        OutputText.Append("[" ).Append(bm).Append("]");
                    }
                    else
                    {
                        OutputText.Append(bm);
                    }
                }
                else
				{
                    if (StringHelper.ToInt(reltype) == 0)
                    {
                        OutputText.Append("[]" );
                    }
                    else 
                    {
                        OutputText.Append("null");
                    }
				}
				// From version 3 on the separator follows each relationship; below version 3 it
				// precedes it, after the __metadata object.
				if (this.ODataVersion > ODataFeedWriter.Version2)
				{
					this.WriteSeparator();
				}
			}
			
			bool foundOne = false;
			ItemList srsrow = null;
			// With AllColumns every name in the row is written under its own key; otherwise the
			// configured Columns are written under their display names.
			Cursor i = (AllColumns) ? pRow.GetNames(null, false).GetCursor() : Columns.GetCursor();
			while (i.MoveNext())
			{
				string key = (string)i.GetCurrent();
				ODataFeedWriter.FeedColumn kv = GetColumn(key);

				string tableName = StringHelper.ToLower(kv.Name);
				// When expansions are requested without "*", only columns whose lowercased display
				// name is an expanded table are written.
				if (base.ExpandedTables.Count() > 0 && !base.ExpandedTables.ContainsKey("*") && !base.ExpandedTables.ContainsKey(tableName))
				{
					// ignore this pair because it's not something that the user has requested
					// AND, the user has not asked for everything;
					continue;
				}

				// get the key
				srsrow = pRow.GetValues(key, true); // user query table name
				if (null == srsrow)
				{
					srsrow = pRow.GetValues(tableName, true); // metadata table name
				}

				// Below version 3 every property needs a leading separator because __metadata
				// always comes first.
				if (this.ODataVersion < ODataFeedWriter.Version3 || foundOne)
				{
					this.WriteSeparator();
				}

				string type = kv.Type;
				if (!AllColumns)
				{
					key = kv.Name;
				}
				this.WriteProperty(key, type, (srsrow == null ? null : (string)srsrow.Get(0)));

				foundOne = true;
			}

			if (!foundOne)
			{
				RemoveTrailingComma(OutputText); // clear out the last comma 
			}

			// Single entries in version 2 or lower get one more closing brace than feed rows.
			if (SingleEntry && this.ODataVersion <= ODataFeedWriter.Version2)
			{
				OutputText.Append("}");
			}
			OutputText.Append("}");

            // Check to see if we need to flush
            this.RowsSinceFlush++;
            // Text is passed to WriteText on the 151st row since the last flush, and the counter
            // restarts at 0.
            if (this.RowsSinceFlush > 150)
            {
                WriteText(pResultset);
                RowsSinceFlush = 0;
            }
            rowCount++;
		}

		/// <summary>
		/// Writes last part of output
		/// </summary>
		protected internal override void WriteFeedEnd(ExecutionContext pResultset)
		{
            if (hasError)
                return;
			if (!SingleEntry)
			{
				if (this.ODataVersion >= ODataFeedWriter.Version3)
				{
					// From version 3 on, the next link follows the array as odata.nextLink or
					// @odata.nextLink.
					string nexturl = GetNextLink(pResultset);
					if (Helpers.IsNullOrEmpty(nexturl))
					{
						OutputText.Append("]}");
					}
					else
					{
						OutputText.Append("],\r\n");
						if (this.ODataVersion >= ODataFeedWriter.Version4)
						{
							OutputText.Append("\"@odata.nextLink\":\"");
						}
						else
						{
							OutputText.Append("\"odata.nextLink\":\"");
						}
						OutputText.Append(nexturl).Append("\"\r\n}");
					}
				}
				else
				{
					OutputText.Append("\r\n]");
					if (this.ODataVersion == ODataFeedWriter.Version1)
					{
						OutputText.Append("}");
					}
					else
					{
						// Version 2 prefers the output item's odata:nexturl over GetNextLink, and
						// writes __count as a string from odata:count or else return_count.
						string nexturl = pResultset.PeekOutput().GetValue("odata:nexturl");
						if (Helpers.IsNullOrEmpty(nexturl))
						{
							nexturl = GetNextLink(pResultset);
						}
						if (!Helpers.IsNullOrEmpty(nexturl))
						{
							OutputText.Append(",\r\n\"__next\": \"").Append(nexturl).Append("\"");
						}

						string count = RequestInput.GetAttribute("odata:count", true);
						if (Helpers.IsNullOrEmpty(count))
						{
							count = RequestInput.GetAttribute("odata:return_count", true);
						}

						if (!Helpers.IsNullOrEmpty(count))
						{
							OutputText.Append(",\r\n\"__count\": \"").Append(count).Append("\"");
						}

						OutputText.Append("\r\n}\r\n");
						OutputText.Append("}");
					}
				}

			}
			
			String callback = GetCallback();
			if (!Helpers.IsNullOrEmpty(callback))
			{
				OutputText.Append(");");
			}

            WriteText(pResultset);
		}

		private string GetCallback()
		{
			// Only letters, digits, '_', '$' and '.' are allowed: "cb.done" is kept, "cb(1)"
			// returns null; null or empty input is returned unchanged.
			string callback = RequestInput.GetAttribute("odata:callback", true);
			if (Helpers.IsNullOrEmpty(callback))
			{
				return callback;
			}
			foreach (char ch in callback)
			{
				if (!(char.IsLetterOrDigit(ch) || ch == '_' || ch == '$' || ch == '.'))
				{
					return null;
				}
			}
			return callback;
		}

		private void WriteMetadata(string name, string type, string uri)
		{
			WriteMetadata(name, type, uri, this.OutputText);
		}

		/// <summary>
		/// Writes "__metadata": {"uri": name + uri, "type": type}, using EntryKey when uri is empty
		/// and leaving out whichever part is null.
		/// </summary>
		private void WriteMetadata(String name, String type, String uri, TextBuilder output)
		{
			output.Append("\r\n\"").Append(JsonPayloadWriter.MetadataKey).Append("\": {\r\n");

			if (null != name)
			{
				if (StringHelper.IsNullOrEmpty(uri))
				{
					uri = EntryKey.ToString();
				}
				output.Append("\"").Append(JsonPayloadWriter.UriPropertyName).Append("\": \"").Append(name).Append(uri).Append("\"");
			}

			if (null != type)
			{
				if (null != name)
				{
					AppendSeparator(output);
				}
				output.Append("\"").Append(JsonPayloadWriter.TypePropertyName).Append("\": \"").Append(type).Append("\"\r\n");
			}

			output.Append("}");
		}

		private void RemoveTrailingComma(TextBuilder SC)
		{
			// Removal happens only when the last two characters are exactly ", ".
			if (StringHelper.EqualsOrdinal(", ", StringHelper2.Substring(SC, SC.Length() - ", ".Length)))
			{
				SC.Remove(SC.Length() - ", ".Length, SC.Length());
			}
		}

        private bool hasError = false;
	}		
}

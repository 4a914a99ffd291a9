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
        public static string MetadataKey = "__metadata";
        public static string UriPropertyName = "uri";
        public static string TypePropertyName = "type";
        private int rowCount = 0;

        private string entityTypeName = null;
        private string entityUri = null;

		/// <summary>
		/// Prepare the object for initial use
		/// </summary>
		public override void InitializeEntry(ExecutionContext pResultset)
		{
			base.InitializeEntry(pResultset);

			entityTypeName = bmu + "."+bmv;
			entityUri = base.R+bmx;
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
            hasError = true;
			
		}

		/// <summary>
		/// Writes start of the feed
		/// </summary>
		protected internal override void WriteFeedStart(ExecutionContext pResultset, Item pRow)
		{
			String callback = GetCallback();
			if (!Helpers.X(callback))
			{
				F.Ft(callback).Ft("(");
			}

			if (this.ODataVersion >= ODataFeedWriter.Version3)
			{
				if (this.ODataVersion >= ODataFeedWriter.Version4)
				{
					F.Ft("{\"@odata.context\":\"");
				}
				else
				{
					F.Ft("{\"odata.metadata\":\"");
				}
				F.Ft(base.R).Ft("$metadata#").Ft(StringHelper.StripBrackets(bmx)).Ft("\",");
				
				string inlinecount = "";
				string count = RequestInput.yO("odata:return_count", true);
				if (this.ODataVersion < ODataFeedWriter.Version4)
				{
					String rtcount = RequestInput.yO("odata:inlinecount", true);
					if (StringHelper.EqualsOrdinal(rtcount, "allpages"))
					{
						inlinecount = "\"odata.count\":" + (count == null ? "0" : count) + ",";
					}
				}
				else
				{
					if (StringHelper.ParseBoolean(RequestInput.yO("odata:count", true), false) || !StringHelper.IsNullOrEmpty(RequestInput.yO("odata:return_count", false)))
					{
						inlinecount = "\"@odata.count\":" + (count == null ? "0" : count) + ",";
					}
				}
				if (!StringHelper.IsNullOrEmpty(inlinecount))
				{
					F.Ft(inlinecount);
				}
				F.Ft("\"value\":[");
			}
            else
            {
                if (this.ODataVersion == ODataFeedWriter.Version1)
                {
                    F.Ft("{\r\n");
                    F.Ft("");
                }
                else
                {
                    F.Ft("{\r\n");
                    F.Ft("");
                    F.Ft("\"results\": ");
                }
                F.Ft("[");
            }

		}

		/// <summary>
		/// Writes a row
		/// </summary>
		protected internal override void WriteEntry(ExecutionContext pResultset, Item pRow)
		{
			q++;
            M(pRow);

            if (W)
            {
                String callback = GetCallback();
                if (!Helpers.X(callback))
                {
                    F.Ft(callback).Ft("(");
                }
            }
            if (this.rowCount > 0)
            {
                F.Ft(", ");
            }
            F.Ft("{");

            if (W)
            {
                if (this.ODataVersion >= ODataFeedWriter.Version3)
                {
                    if (this.ODataVersion >= ODataFeedWriter.Version4)
                    {
                        F.Ft("\"@odata.context\":\"").Ft(base.R).Ft("$metadata#").Ft(StringHelper.StripBrackets(bmx)).Ft("/$entity\"");
                    }
                    else
                    {
                        F.Ft("\"odata.metadata\":\"").Ft(base.R).Ft("$metadata#").Ft(StringHelper.StripBrackets(bmx)).Ft("/@Element\"");
                    }
                    this.q();
                }
                else
                {
                    F.Ft("");
                }
            }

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
			for (int r = 1; r <= pRow.i("relationship:name"); r++)
			{
                relname = pRow.l("relationship:name", r);
				tablename = StringHelper.ToLower(relname);
				reltable = pRow.l("relationship:table", r);

				// find the metadata fields
				reltype = pRow.l("relationship:type", r);
				
				// Find out what fields we should output for this type
                ItemList mdfields = (ItemList)metadata.M(tablename + ":*");
                if (mdfields.G() <= 0)
                {
                    continue; // no need; nothing to do
                }

                // Filter out non select fields
                StringCollection<String> selectFields = (StringCollection<String>)A.Get(tablename);

                int count = StringHelper.ToInt(pRow.h(tablename + "_count"), 0);
                if (StringHelper.ToInt(reltype) == 1) {
                    // is one
                    count = 1;
                }
                if (this.ODataVersion < ODataFeedWriter.Version3)
                {
                    this.q();
                }

                F.Ft("\"").Ft(relname).Ft("\": ");
                bool canbeempty = true;
                TextBuilder bm = new TextBuilder();
                // Loop through one or many
                String[] columns = new String[mdfields.G()];
                String[] values = new String[mdfields.G()];
                String[] types = new String[mdfields.G()];
                for (int m = 0; m < mdfields.G(); m++)
                {
					string fullname = mdfields.h(m).ToString();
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
					values[m] = metadata.yO(fullname, true);
					types[m] = metadata.h(tablename + "_" + StringHelper2.Substring(fullname, tablename.Length + 1) + "_type");
                }

                for (int c = 0; c < count; c++)
                {
                    bm.Ft("{");

                    if (this.ODataVersion < ODataFeedWriter.Version3)
                    {
                        string key = pRow.l(tablename + "_key", (c + 1));
                        if (!StringHelper.IsNullOrEmpty(key))
                        {
                            if (StringHelper.EqualsIgnoreCase(pRow.l(tablename + "_key_type", (c + 1)), "string"))
                            {
                                key = "'" + key + "'";
                            }
                            key = "(" + key + ")";
                        }

                        WriteMetadata(base.R + reltable, bmu + "."+reltable,key, bm);
                        U(bm);
                    }

					bool first = false;
					for (int a = 0; a < mdfields.G(); a++)
					{
						// Check if we should output this column
						if (null == columns[a])
						{
							continue;
						}

						// get a column value		
						string value = pRow.h(columns[a] + "_" + c);
                        if (canbeempty && !StringHelper.IsNullOrEmpty(value)) {
                            canbeempty = false;
                        }

                        if (first)
						{
							U(bm);
						}
						f(values[a], types[a], value, bm);
						first = true;
					}

                    bm.Ft("}");
                    if (c < (count - 1))
                    {
                        U(bm);
                    }
                }

                if (!canbeempty)
                {
                    if (StringHelper.ToInt(reltype) == 0)
                    {
                        F.Ft("[" ).Ft(bm).Ft("]");
                    }
                    else
                    {
                        F.Ft(bm);
                    }
                }
                else
				{
                    if (StringHelper.ToInt(reltype) == 0)
                    {
                        F.Ft("[]" );
                    }
                    else 
                    {
                        F.Ft("null");
                    }
				}
				if (this.ODataVersion > ODataFeedWriter.Version2)
				{
					this.q();
				}
			}
			
			bool foundOne = false;
			ItemList srsrow = null;
			Cursor i = (bnc) ? pRow.yZ(null, false).Y() : bna.GetCursor();
			while (i.MoveNext())
			{
				string key = (string)i.GetCurrent();
				ODataFeedWriter.FeedColumn kv = p(key);

				string tableName = StringHelper.ToLower(kv.Y);
				if (base.D.Count() > 0 && !base.D.ContainsKey("*") && !base.D.ContainsKey(tableName))
				{
					// ignore this pair because it's not something that the user has requested
					// AND, the user has not asked for everything;
					continue;
				}

				// get the key
				srsrow = pRow.yQ(key, true); // user query table name
				if (null == srsrow)
				{
					srsrow = pRow.yQ(tableName, true); // metadata table name
				}

				if (this.ODataVersion < ODataFeedWriter.Version3 || foundOne)
				{
					this.q();
				}

				string type = kv.o;
				if (!bnc)
				{
					key = kv.Y;
				}
				this.q(key, type, (srsrow == null ? null : (string)srsrow.V(0)));

				foundOne = true;
			}

			if (!foundOne)
			{
				RemoveTrailingComma(F); // clear out the last comma 
			}

			if (W && this.ODataVersion <= ODataFeedWriter.Version2)
			{
				F.Ft("}");
			}
			F.Ft("}");

            // Check to see if we need to flush
            this.j++;
            if (this.j > 150)
            {
                WW(pResultset);
                j = 0;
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
			if (!W)
			{
				if (this.ODataVersion >= ODataFeedWriter.Version3)
				{
					string nexturl = U(pResultset);
					if (Helpers.X(nexturl))
					{
						F.Ft("]}");
					}
					else
					{
						F.Ft("],\r\n");
						if (this.ODataVersion >= ODataFeedWriter.Version4)
						{
							F.Ft("\"@odata.nextLink\":\"");
						}
						else
						{
							F.Ft("\"odata.nextLink\":\"");
						}
						F.Ft(nexturl).Ft("\"\r\n}");
					}
				}
				else
				{
					F.Ft("\r\n]");
					if (this.ODataVersion == ODataFeedWriter.Version1)
					{
						F.Ft("}");
					}
					else
					{
						string nexturl = pResultset.PeekOutput().h("odata:nexturl");
						if (Helpers.X(nexturl))
						{
							nexturl = U(pResultset);
						}
						if (!Helpers.X(nexturl))
						{
							F.Ft(",\r\n\"__next\": \"").Ft(nexturl).Ft("\"");
						}

						string count = RequestInput.yO("odata:count", true);
						if (Helpers.X(count))
						{
							count = RequestInput.yO("odata:return_count", true);
						}

						if (!Helpers.X(count))
						{
							F.Ft(",\r\n\"__count\": \"").Ft(count).Ft("\"");
						}

						F.Ft("\r\n}\r\n");
						F.Ft("}");
					}
				}

			}
			
			String callback = GetCallback();
			if (!Helpers.X(callback))
			{
				F.Ft(");");
			}

            WW(pResultset);
		}

		private string GetCallback()
		{
			string callback = RequestInput.yO("odata:callback", true);
			if (Helpers.X(callback))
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
			WriteMetadata(name, type, uri, this.F);
		}

		private void WriteMetadata(String name, String type, String uri, TextBuilder output)
		{
			output.Ft("\r\n\"").Ft(JsonPayloadWriter.MetadataKey).Ft("\": {\r\n");

			if (null != name)
			{
				if (StringHelper.IsNullOrEmpty(uri))
				{
					uri = C.ToString();
				}
				output.Ft("\"").Ft(JsonPayloadWriter.UriPropertyName).Ft("\": \"").Ft(name).Ft(uri).Ft("\"");
			}

			if (null != type)
			{
				if (null != name)
				{
					U(output);
				}
				output.Ft("\"").Ft(JsonPayloadWriter.TypePropertyName).Ft("\": \"").Ft(type).Ft("\"\r\n");
			}

			output.Ft("}");
		}

		private void RemoveTrailingComma(TextBuilder SC)
		{
			if (StringHelper.EqualsOrdinal(", ", StringHelper2.Substring(SC, SC.q() - ", ".Length)))
			{
				SC.q(SC.q() - ", ".Length, SC.q());
			}
		}

        private bool hasError = false;
	}		
}

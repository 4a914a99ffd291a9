/*
 * Fetches an XML feed through the inherited request code, flattens repeated elements into rows,
 * and turns the columns found in those rows into schema rows. Execute reads the settings and
 * configures a DataPusher with this object as its receiver, along with the repeat, sub-repeat and
 * result-check paths. It then calls ExecuteRequest. PushRows consumes the rows: it fixes
 * ColumnNames from the first record and feeds every value to TypeMapper and DelimitedColumns.
 * After the request returns and its result code or error path has been checked, schemaReset writes
 * one schema row per column from the state PushRows built.
 */
using System;
using System.Runtime.Remoting.Messaging;

namespace RssDataProvider
{
	/// <summary>Retrieve data from an XML document.</summary>
	internal class XmlGetOperation : FeedRequestBase, IOperation, IConfigurable
	{
		/// <summary>
		/// Single character that joins element names into column paths. Execute replaces it with
		/// only the first character of the pathdelimiter setting, so '::' becomes ':' and an empty
		/// value gives '|'. safeColName and cleanPath split on it.
		/// </summary>
		internal string PathDelimiter = "|";
		/// <summary>
		/// Maximum number of rows PushRows inspects before cancelling; zero or less disables the
		/// limit. Execute sets it from RowScanDepth, with a default of 100.
		/// </summary>
		internal int RowScanDepth = 0;
		internal FieldTypeCache TypeMapper = new FieldTypeCache(true);
		/// <summary>
		/// Columns that held more than one value in some row, each mapped to its column index;
		/// schemaReset marks these as delimited.
		/// </summary>
		internal TypeMap<string, int> DelimitedColumns = new TypeMap<string, int>();
		/// <summary>
		/// Rows seen so far across every PushRows call. It is never reset, so it counts against
		/// RowScanDepth for the whole request.
		/// </summary>
		internal int RowCount = 0;
		/// <summary>
		/// Column names by column index, built from the first pushed record. Null means no row has
		/// arrived, and schemaReset then writes nothing.
		/// </summary>
		internal string[] ColumnNames = null;

		/// <summary>Return the info about this method</summary>
		/// <returns>The info about this method</returns>
		public string GetDescription()
		{
			string info =

				"<mirorel:info desc='Get, put, or post an XML file using the specified URI.'> " +
				FeedRequestBase.NamespaceDeclaration +
				FeedRequestBase.ConnectionInputs +
				FeedRequestBase.OAuthInputs +
				FeedRequestBase.UriInput +
				FeedRequestBase.TextInput +
				FeedRequestBase.CharsetInput +
				"<input name=user                     desc='The username used for authentication.' />" + 
				"<input name=password                 desc='The password used for authentication.' />" + 
				"<input name=kerberostoken            desc='The Kerberos token used for authentication.' />" + 
				"<input name=paramname#               desc='The name for each parameter to pass with the request.'/>" + 
				"<input name=paramvalue#              desc='The value for each parameter to pass with the request.'/>" + 
				"<input name=cookie:*                 desc='Any cookies that should be added to the request.' />" + 
				"<input name=method                   desc='The HTTP method to use.' values='GET, POST, PUT, DELETE, MERGE' default='GET'/>" + 
				"<input name=data                     desc='Data to include in the PUT or the POST. To post a file use a file:// URI.' default='' />" + 
				"<input name=contenttype              desc='The content type of the POST. Relevant only if data is specified.' default='' />" + 
				"<input name=pathdelimiter              desc='The delimiter to use when creating attributes to replace xpath and index chars (/ and [).'/>" + 
				"<input name=repeatelement#           desc='The XPath to an element that is repeated in the document (for example, /rss/channel/item).' default='/' />" +
				"<input name=subrepeatelement#        desc='The XPath of the sub-repeat element.'/>" + 
				"<input name=indexparentnodes         desc='Multiple occurrences of the same element will be indexed if this is set to true.  If set to false, multiple occurrences will be combined into an array.' default='TRUE' values='TRUE, FALSE'/>" +
				"<input name=resultcodexpath          desc='The XPath of the result code element in the response.'/>" +
				"<input name=resultsuccesscode        desc='The success code of the value located at resultcodexpath that is used to verify and identify the request as being successful.'/>" +
				"<input name=errormsgxpath            desc='The XPath of the error message returned in the response.'/>" +
				"<input name=decoding                 desc='Specifies how to decode the response data.  This is useful if response data is encoded.'  default='NONE' values='NONE,BASE64,HTML,XML'/>" +
				"<input name=sorttablecolumns         desc='Specifies whether to sort table columns alphabetically or to maintain the order they are listed in the XML.'/>" +
				"<output name='*'                     desc='The elements and the attributes found within each item element.' />" +
				"</mirorel:info>";

			return info;
		}

		public void Execute(ConfigSource p)
		{
			// Page size is the smaller of RowScanDepth and PageSize. The defaults 100 and 1000
			// give 100, while a RowScanDepth of 0 gives a page size of 0.
			RowScanDepth = StringUtil2.ToInt(p.Get("RowScanDepth"), 100);
			int limit = StringUtil2.ToInt(p.Get("PageSize"), 1000);

			if (RowScanDepth < limit)
			{
				limit = RowScanDepth;
			}

			//set up the path delimiter
			this.PathDelimiter = StringUtil2.IfEmpty(p.Get("pathdelimiter"), "|").Substring(0, 1);

			// The decoding setting is upper-cased. decodeContent is false only for HTML or XML,
			// and true for NONE, BASE64 or any other value.
			encodingMode = StringUtil2.IfEmpty(p.Get("decoding"), "NONE").ToUpper();

			if (StringUtil.EqualsIgnoreCase(encodingMode, "HTML") || StringUtil.EqualsIgnoreCase(encodingMode, "XML"))
			{
				decodeContent = false;
			}
			else
			{
				decodeContent = true;
			}


			// The pusher reads its settings from p and has this object as receiver. Values are
			// trimmed, attributes are read, empty values are kept, and column paths are joined
			// with PathDelimiter.
			Handler = new DataPusher(p);
			Handler.SetReceiver(this);
			Handler.SetPageSize(limit);
			Handler.SetVectorItems(true);
			Handler.SetSkipEmpty(false);
			Handler.SetRepeatOrder(false);
			Handler.SetTrimValues(true);
			Handler.SetPathDelimiter(this.PathDelimiter[0]);
			Handler.SetReadAttributes(true);


			//set the query, if present
			global::ColumnMap query = new global::ColumnMap();
			bool tempBool;

			// Each configured setting value is keyed to a fixed label, so after the request the
			// values found can be looked up by label in GetElementMapValues.
			tempBool = StringUtil2.IsNullOrEmpty(p.Get("resultcodexpath"));
			if (!tempBool)
			{
				query.Put(p.Get("resultcodexpath"), "resultcodexpath");
			}

			tempBool = StringUtil2.IsNullOrEmpty(p.Get("resultsuccesscode"));
			if (!tempBool)
			{
				query.Put(p.Get("resultsuccesscode"), "resultsuccesscode");
			}

			// The key passed to p.vI comes from nPX.iw; a non-empty value there is registered
			// under the errormsgxpath label.
			tempBool = StringUtil2.IsNullOrEmpty(p.vI(nPX.iw("\u3eb5\u1e86\u93de\udb99\ude52\u099f")));
			if (!tempBool)
			{
				query.Put(p.vI(nPX.iw("\u3eb5\u1e86\u93de\udb99\ude52\u099f")), "errormsgxpath");
			}


			global::ItemList<string> repeatelements = new global::ItemList<string>();

			// Each numbered repeatelement setting becomes one repeat path; with none the list
			// stays empty.
			for (int i = 0; i < p.GetSettings().Count("repeatelement"); i++)
			{
				repeatelements.Add(p.GetAt("repeatelement", i));
			}

			// indexparentnodes defaults to true when missing or unreadable.
			bool indexparentchildren = StringUtil2.ToBoolean(p.Get("indexparentnodes"), true);
			Handler.SetIndexParents(indexparentchildren);

			global::ItemList<string> subrepeatelements = new global::ItemList<string>();

			for (int i = 0; i < p.GetSettings().Count("subrepeatelement"); i++)
			{
				subrepeatelements.Add(p.GetAt("subrepeatelement", i));
			}

			Handler.SetSubRepeatPaths(subrepeatelements);

			// getallrepeatelementtags defaults to true. All paths must be set before
			// ExecuteRequest runs the request that produces the rows.
			Handler.SetPaths(query, repeatelements, StringUtil2.ToBoolean(p.Get("getallrepeatelementtags"), true));
			ExecuteRequest(p);


			// A failure recorded during the request is rethrown as is, before any result check or
			// schema output.
			if (LastError != null)
			{
				throw LastError;
			}


			TypeMap<string, StringList<string>> keywords = Handler.GetElementMapValues();

			// When a result code was found, its first value is compared case-insensitively with
			// resultsuccesscode, so 'OK' matches 'ok'. A mismatch throws CacheException with the
			// first value stored under the nPX.iw key. Without a result code, any value found
			// under errormsgxpath counts as an error.
			if (keywords.ContainsKey("resultcodexpath"))
			{
				if (!keywords.Get("resultcodexpath").Get(0).ToLower().Equals(p.Get("resultsuccesscode").ToLower()))
				{
					//There was an error on query return
					throw new CacheException("XMLGetOps", keywords.Get(nPX.iw("\u3eb5\u1e86\u93de\udb99\ude52\u099f")).Get(0));
				}
			}
			else if (keywords.ContainsKey("errormsgxpath"))
			{
				throw new CacheException("XMLGetOps", keywords.Get(nPX.iw("\u3eb5\u1e86\u93de\udb99\ude52\u099f")).Get(0));
			}

			// Schema rows are written only after the request has finished and passed the checks.
			this.schemaReset(p);
		}

		public void Prepare(ConfigSource p)
		{
		}

		public void PushRows(global::ItemList<ConfigReader> rows)
		{
			// Rows can arrive over several calls. The enumerator is disposed in finally, including
			// when Cancel causes an early return.
			RowEnumerator<ConfigReader> rowIt = rows.GetRowEnumerator();

			try
			{
				while (rowIt.MoveNext())
				{
					ConfigReader record = rowIt.Current;

					RowCount += 1;

					// With RowScanDepth 100, the 101st row triggers Cancel and is not typed; the
					// rows before it keep their effect.
					if (RowScanDepth > 0 && RowCount > RowScanDepth)
					{
						Cancel();

						return;
					}

					// The first record's column map (name to index) fills the array by index, so
					// later records are read by position under these names.
					if (ColumnNames == null)
					{
						ColumnNames = new string[record.GetColumnMap().Count];
						DictionaryCursor names = StringUtil2.GetCursor(record.GetColumnMap());

						while (names.MoveNext())
						{
							string columnName = (string) names.GetCurrent();
							int indexno = (int) record.GetColumnMap().Get(columnName);

							ColumnNames[indexno] = columnName;
						}
					}
					int i = 0;

					while (i < ColumnNames.Length)
					{
						// A column holding several values in one record is recorded once with its
						// index and forced to type string. Its first value is still passed to
						// Infer.
						if (record.Count(i) > 1)
						{
							if (!DelimitedColumns.ContainsKey(ColumnNames[i]))
							{
								DelimitedColumns.Put(ColumnNames[i], i);
							}
							TypeMapper.SetDeclaredType(ColumnNames[i], "string");
						}

						TypeMapper.Infer(ColumnNames[i], record.GetAt(i, 0));
						i++;
					}
				}
			} finally
			{
				IDisposable dResource;

				dResource = rowIt;


				if (!(dResource == null))
				{
					dResource.Dispose();
				}
			}
		}

		/// <summary>
		/// Writes one schema row per discovered column to p's output, removing the wildcard output
		/// before the fields of each row are added.
		/// </summary>
		private void schemaReset(ConfigSource p)
		{
			if (ColumnNames == null)
			{
				return;
			}

			bool tempBool;

			// Columns are sorted unless sorttablecolumns is false.
			tempBool = StringUtil2.ToBoolean(p.Get("sorttablecolumns"), true);
			if (tempBool)
			{
				ColumnNames = StringUtil2.Sorted(ColumnNames);
			}

			for (int i = 0; i < ColumnNames.Length; i++)
			{
				p.GetOutput().Remove("*");
				p.Add("ColumnName", safeColName(ColumnNames[i]));
				// TableName is copied from the input setting into each schema row.
				p.Add("TableName", p.Get("TableName"));
				p.Add("IsKey", "false");
				p.Add("DataTypeName", TypeMapper.GetTypeName(ColumnNames[i]));
				p.Add("ColumnSize", TypeMapper.GetFieldSize(ColumnNames[i]) + "");
				p.Add("Required", "false");
				p.Add("IsReadOnly", "false");
				p.Add("Description", "This is a generated column, no description is available.");
				// The xPath field holds the slash form of the column path, while ColumnName holds
				// the underscore form.
				p.Add("other:xPath", cleanPath(ColumnNames[i]));

				// Columns that had several values in one row get valueFormat 'delimited'.
				tempBool = DelimitedColumns.ContainsKey(ColumnNames[i]);
				if (tempBool)
				{
					p.Add("other:valueFormat", "delimited");
				}

				p.Add("@isschema", "true");
				p.PushRow();
			}
		}

		/// <summary>Converts a column name into an XPath compliant string.</summary>
		private string safeColName(string colname)
		{
			string col;

			bool tempBool;

			// With delimiter '|', the name '|channel|title' loses its leading delimiter, becomes
			// 'channel_title', and is then passed through ToColumnName.
			tempBool = colname.StartsWith(PathDelimiter);
			if (tempBool)
			{
				colname = colname.Substring(PathDelimiter.Length);
			}

			//replace all delimiters with underscores
			colname = StringUtil2.Replace(colname, PathDelimiter, "_");

			col = StringUtil2.ToColumnName(colname);

			return col;
		}

		/// <summary>Converts a delimited path into a standard XPath path.</summary>
		private string cleanPath(string path)
		{
			string retPath;

			bool tempBool;

			// With delimiter '|', the path '|channel|title' becomes 'channel/title'. The leading
			// delimiter is dropped, so the result has no leading slash.
			tempBool = path.StartsWith(PathDelimiter);
			if (tempBool)
			{
				path = path.Substring(PathDelimiter.Length);
			}

			retPath = StringUtil2.Replace(path, PathDelimiter, "/");

			return retPath;
		}
	}

}
